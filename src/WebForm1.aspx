<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="WebForm1.aspx.vb" Inherits="ComanderaWeb.WebForm1" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title></title>
</head>
<body>
</body>
</html>
