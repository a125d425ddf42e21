<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Default.aspx.vb" Inherits="WebTEDEF._Default" %>
<!DOCTYPE html>
<html>
<head>
    <title>TEDEF</title>
</head>
<body>
    <form id="form1" runat="server">
    </form>
</body>
</html>
