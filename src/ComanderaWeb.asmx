<%@ WebService Language="vb" CodeBehind="ComanderaWeb.asmx.vb" Class="ComanderaWeb.Funciones" %>
