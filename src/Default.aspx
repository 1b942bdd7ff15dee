<%@ Page Title="Comandera" Language="vb" AutoEventWireup="false" MasterPageFile="~/Comanderas.Master" CodeBehind="Default.aspx.vb" Inherits="ComanderaWeb._Default" %>
<asp:Content ID="Comandas" ContentPlaceHolderID="Contenido" runat="server">
    <style>.servido td { <%= estiloServido %> }</style>
    <div id="LasComandas" runat="server" class="row"></div>
    <script>
        clicsDeLaComandera(document.getElementById("<%= LasComandas.ClientID %>"), parseInt("<%= retieneComandasTerminadas %>") || 0);
        mismaAltura(<%= comandasMismaAltura %>);
    </script>
</asp:Content>
