<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ProductosNoMonitoreados.aspx.vb" Inherits="ComanderaWeb.ProductosNoMonitoreados" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>Productos no monitoreados</title>
    <link href="node_modules/bootstrap/dist/css/bootstrap.min.css" rel="stylesheet" />
    <link href="Comanderas.css" rel="stylesheet" />
    <script src="Comanderas.js"></script>
</head>
<body>
    <form id="Form1" runat="server" class="container">
        <h2>Productos no monitoreados</h2>
        <p>Los productos marcados se dan por servidos sin pasar por la comandera.</p>
        <div id="resultado" runat="server"></div>
        <div id="productosAMonitorear" runat="server">
            <div id="FiltraGrupos" runat="server" class="form-group"></div>
            <div id="Productos" runat="server" class="row"></div>
        </div>
        <asp:Button ID="GuardaPNM" runat="server" Text="Guardar" CssClass="btn btn-primary" />
        <a href="Configuracion.aspx" class="btn btn-default">Configuración</a>
    </form>
    <script>filtraGrupos();</script>
</body>
</html>
