<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Ingreso.aspx.vb" Inherits="ComanderaWeb.Ingreso" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>Comandera - Ingreso</title>
    <link href="node_modules/bootstrap/dist/css/bootstrap.min.css" rel="stylesheet" />
    <link href="Comanderas.css" rel="stylesheet" />
</head>
<body>
    <form id="ingresar" runat="server" class="container" style="max-width: 400px; margin-top: 60px;">
        <h2>Comandera <small>Versión <%= laVersion %></small></h2>
        <div class="form-group">
            <label for="Password">Clave</label>
            <asp:TextBox ID="Password" runat="server" TextMode="Password" CssClass="form-control" />
        </div>
        <asp:Button ID="Adelante" runat="server" Text="Adelante" CssClass="btn btn-primary" />
        <p><asp:Label ID="Errores" runat="server" CssClass="text-danger" /></p>
    </form>
    <script>
        // The screen's id lives in localStorage; a new screen gets a new one.
        var WBUUID = localStorage.getItem("WBUUID");
        if (!WBUUID) {
            WBUUID = "P" + Date.now().toString(36) + Math.random().toString(36).substring(2, 10);
            localStorage.setItem("WBUUID", WBUUID);
        }
        document.getElementById("ingresar").addEventListener("submit", function () {
            document.cookie = "WBUUID=" + WBUUID + "; path=/";
        });
    </script>
</body>
</html>
