<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Configuracion.aspx.vb" Inherits="ComanderaWeb.Configuracion" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>Configuración de la comandera</title>
    <link href="node_modules/bootstrap/dist/css/bootstrap.min.css" rel="stylesheet" />
    <link href="Comanderas.css" rel="stylesheet" />
    <script src="Comanderas.js"></script>
</head>
<body>
    <form id="Form1" runat="server" class="container">
        <h2>Configuración <small>Versión <%= laVersion %></small></h2>
        <div class="row well">
            <div class="col-sm-12 col-md-4 col-lg-4">
                <label>Configuraciones guardadas</label>
                <select name="configuracionesTipo" class="form-control">
                    <% If ConfiguracionesTipo IsNot Nothing Then %><%= String.Join("", ConfiguracionesTipo) %><% End If %>
                </select>
                <asp:Button ID="leerConfiguracionTipo" runat="server" Text="Cargar" CssClass="btn btn-default" />
            </div>
            <div class="col-sm-12 col-md-4 col-lg-4">
                <label>Guardar esta configuración como</label>
                <asp:TextBox ID="nombreConfiguracion" runat="server" CssClass="form-control" />
                <asp:Button ID="guardarConfiguracionTipo" runat="server" Text="Guardar como" CssClass="btn btn-default" />
            </div>
        </div>
        <div id="configuracion" runat="server">
            <h4 id="nombreMaquina" runat="server"></h4>
            <asp:Button ID="Guardar" runat="server" Text="Guardar" CssClass="btn btn-primary" />
            <a href="Default.aspx" class="btn btn-default">Comandera</a>
            <a href="ProductosNoMonitoreados.aspx" class="btn btn-default">Productos no monitoreados</a>
            <div class="row">
                <div class="col-sm-12 col-md-4 col-lg-4"><label>Intervalo de monitoreo (segundos)</label><asp:TextBox ID="tiempoActualizacion" runat="server" CssClass="form-control" /></div>
                <div class="col-sm-12 col-md-4 col-lg-4"><label>Tiempo para amarillo (segundos)</label><asp:TextBox ID="tiempoAmarillo" runat="server" CssClass="form-control" /></div>
                <div class="col-sm-12 col-md-4 col-lg-4"><label>Tiempo para rojo (segundos)</label><asp:TextBox ID="tiempoRojo" runat="server" CssClass="form-control" /></div>
            </div>
            <div class="row">
                <div class="col-sm-12 col-md-4 col-lg-4">
                    <div class="checkbox"><asp:CheckBox ID="despliegaMesa" runat="server" Text="Desplegar mesa" /></div>
                    <div class="checkbox"><asp:CheckBox ID="despliegaComanda" runat="server" Text="Desplegar comanda" /></div>
                    <div class="checkbox"><asp:CheckBox ID="despliegaMesero" runat="server" Text="Desplegar mesero" /></div>
                    <div class="checkbox"><asp:CheckBox ID="despliegaTiempo" runat="server" Text="Agrupar por tiempo" /></div>
                    <div class="checkbox"><asp:CheckBox ID="encabezadoCompacto" runat="server" Text="Encabezado compacto" /></div>
                </div>
                <div class="col-sm-12 col-md-4 col-lg-4">
                    <div class="checkbox"><asp:CheckBox ID="botonPreparacion" runat="server" Text="Mostrar botón A Producción" /></div>
                    <div class="checkbox"><asp:CheckBox ID="mesasPagadas" runat="server" Text="Comandas para llevar" /></div>
                    <div class="checkbox"><asp:CheckBox ID="avisosDeTiempos" runat="server" Text="Monitorear avisos" /></div>
                    <div class="checkbox"><asp:CheckBox ID="soloComandasImpresas" runat="server" Text="Solo comandas enviadas" /></div>
                    <div class="checkbox"><asp:CheckBox ID="soloComandasEnProduccion" runat="server" Text="Solo comandas en producción" /></div>
                    <div class="checkbox"><asp:CheckBox ID="noComandasEnProduccion" runat="server" Text="No mostrar comandas en producción" /></div>
                </div>
                <div class="col-sm-12 col-md-4 col-lg-4">
                    <div class="checkbox"><asp:CheckBox ID="productosServidos" runat="server" Text="Mostrar productos servidos" /></div>
                    <div class="checkbox"><asp:CheckBox ID="comandasTerminadas" runat="server" Text="Comandas terminadas" /></div>
                    <label>Retener comandas terminadas (horas)</label><asp:TextBox ID="tiempoRetener" runat="server" CssClass="form-control" />
                    <div class="checkbox"><asp:CheckBox ID="enviarMensaje" runat="server" Text="Enviar mensaje al cliente" /></div>
                    <div class="checkbox"><asp:CheckBox ID="comandasMismoTamanio" runat="server" Text="Comandas con la misma altura" /></div>
                    <label>Comandas por renglón</label><asp:TextBox ID="comandasPorRenglon" runat="server" CssClass="form-control" />
                    <div class="radio"><asp:RadioButton ID="OrdenDescendente" runat="server" GroupName="Orden" Text="Más recientes primero" /></div>
                    <div class="radio"><asp:RadioButton ID="OrdenAscendente" runat="server" GroupName="Orden" Text="Más antiguas primero" /></div>
                </div>
            </div>
            <h4>Productos servidos</h4>
            <div class="row">
                <div class="col-sm-12 col-md-3 col-lg-3"><label>Color de fondo</label><input type="color" class="form-control" data-campo="ParColorFondo" value="<%= ColorFondo %>" /></div>
                <div class="col-sm-12 col-md-3 col-lg-3"><label>Color del texto</label><input type="color" class="form-control" data-campo="ParColorTexto" value="<%= ColorTexto %>" /></div>
                <div class="col-sm-12 col-md-3 col-lg-3"><label>Tamaño del texto</label><input type="number" class="form-control" data-campo="ParPuntosTexto" value="<%= PuntosTexto %>" /></div>
                <div class="col-sm-12 col-md-3 col-lg-3"><table class="table"><tr class="servido"><td id="muestra" style="<%= EstiloServido %>">1 Producto servido</td></tr></table></div>
                <asp:HiddenField ID="ParColorFondo" runat="server" />
                <asp:HiddenField ID="ParColorTexto" runat="server" />
                <asp:HiddenField ID="ParPuntosTexto" runat="server" />
            </div>
            <h4>Cajas a monitorear</h4>
            <div id="Cajas" runat="server" class="row"></div>
            <h4>Grupos a monitorear</h4>
            <div id="Grupos" runat="server" class="row"></div>
            <div id="productosAMonitorear" runat="server">
                <h4>Productos a monitorear</h4>
                <div id="FiltraGrupos" runat="server" class="form-group"></div>
                <div id="Productos" runat="server" class="row"></div>
            </div>
        </div>
    </form>
    <script>
        filtraGrupos();
        // The colour and size inputs write the hidden fields that Guardar saves, and restyle the sample.
        var campos = document.querySelectorAll("[data-campo]");
        for (var i = 0; i < campos.length; i++) {
            campos[i].addEventListener("input", function () {
                document.getElementById(this.getAttribute("data-campo")).value = this.value;
                var muestra = document.getElementById("muestra").style;
                muestra.backgroundColor = document.getElementById("ParColorFondo").value;
                muestra.color = document.getElementById("ParColorTexto").value;
                muestra.fontSize = document.getElementById("ParPuntosTexto").value + "px";
            });
        }
    </script>
</body>
</html>
