<%@ Page Language="vb" MasterPageFile="~/Principal.Master" AutoEventWireup="false" CodeBehind="Mantenimiento.aspx.vb" Inherits="WebTEDEF.Mantenimiento" %>
<asp:Content ID="Content1" ContentPlaceHolderID="cphPrincipal" runat="server">
    <asp:Panel ID="Panel1" runat="server">
        El sitio se encuentra en mantenimiento. Vuelva a intentarlo más tarde.
    </asp:Panel>
</asp:Content>
