<%@ Page Title="Comandas de una mesa" Language="vb" AutoEventWireup="false" MasterPageFile="~/Comanderas.Master" CodeBehind="ComandasDeUnaMesa.aspx.vb" Inherits="ComanderaWeb.ComandasDeUnaMesa" %>
<asp:Content ID="Mesa" ContentPlaceHolderID="Contenido" runat="server">
    <style>.servido td { <%= EstiloServido %> }</style>
    <div class="row">
        <div class="col-sm-12 col-md-4 col-lg-3">
            <asp:DropDownList ID="MesasList" runat="server" AutoPostBack="true" CssClass="form-control" />
        </div>
        <div class="col-sm-12 col-md-8 col-lg-9"><a href="Default.aspx" class="btn btn-default">Regresar a la comandera</a></div>
    </div>
    <div id="LasComandas" runat="server" class="row"></div>
    <script>mismaAltura(<%= comandasMismaAltura %>);</script>
</asp:Content>
