<%@ Page Language="vb" MasterPageFile="~/Principal.Master" AutoEventWireup="false" CodeBehind="Principal.aspx.vb" Inherits="WebTEDEF.Principal1" %>
<asp:Content ID="Content1" ContentPlaceHolderID="cphPrincipal" runat="server">
    <asp:Label ID="Label1" runat="server" Text="Bienvenido a TEDEF. Elija una opción del menú." />
    <asp:Button ID="btnTempo" runat="server" Text="" Style="display: none" OnClick="btnTempo_Click" />
</asp:Content>
