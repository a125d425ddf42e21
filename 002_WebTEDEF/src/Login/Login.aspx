<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Login.aspx.vb" Inherits="WebTEDEF.Login" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <meta charset="utf-8" />
    <title>TEDEF - Ingreso</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <h1>TEDEF</h1>
        <p>
            <label for="txtUsuario">RUC</label>
            <asp:TextBox ID="txtUsuario" runat="server" MaxLength="11" />
        </p>
        <p>
            <label for="txtClave">Clave</label>
            <asp:TextBox ID="txtClave" runat="server" TextMode="Password" />
        </p>
        <asp:UpdatePanel ID="UpdatePanelBoton" runat="server">
            <ContentTemplate>
                <div id="divMensaje" runat="server">
                    <asp:Button ID="btnAceptar" runat="server" Text="Aceptar" />
                </div>
            </ContentTemplate>
        </asp:UpdatePanel>
        <asp:UpdatePanel ID="UpdatePanel1" runat="server">
            <ContentTemplate>
                <asp:Label ID="lblMensaje" runat="server" ForeColor="Red" />
            </ContentTemplate>
        </asp:UpdatePanel>
    </form>
</body>
</html>
