<%@ Page Language="vb" MasterPageFile="~/Principal.Master" AutoEventWireup="false" CodeBehind="ConsultarLoteFactura.aspx.vb" Inherits="WebTEDEF.ConsultarLoteFactura" %>
<asp:Content ID="Content1" ContentPlaceHolderID="cphPrincipal" runat="server">
    <script type="text/javascript">
        function MostrarErrores(lote, estado) {
            document.getElementById('<%= hdLote.ClientID %>').value = lote;
            document.getElementById('<%= btnErrores.ClientID %>').click();
        }
    </script>
    <asp:Panel ID="Panel1" runat="server">
        <h2>Consultar Lote</h2>
        <asp:HiddenField ID="hdLote" runat="server" />
        <asp:Button ID="btnErrores" runat="server" Text="Errores" Style="display: none" />
        <p>
            Desde
            <asp:TextBox ID="txtDesde" runat="server" MaxLength="10" />
            <ajaxToolkit:CalendarExtender ID="CalendarExtender1" runat="server" TargetControlID="txtDesde" Format="dd/MM/yyyy" />
            Hasta
            <asp:TextBox ID="txtHasta" runat="server" MaxLength="10" />
            <ajaxToolkit:CalendarExtender ID="CalendarExtender2" runat="server" TargetControlID="txtHasta" Format="dd/MM/yyyy" />
            Lote
            <asp:TextBox ID="txtLote" runat="server" />
            <asp:ImageButton ID="imgBuscar" runat="server" ImageUrl="~/img/buscar.gif" AlternateText="Buscar" Width="24" Height="24" OnClick="imgBuscar_Click" />
        </p>
        <asp:UpdatePanel ID="updpanGrilla" runat="server">
            <ContentTemplate>
                <asp:GridView ID="gvGrilla" runat="server" AutoGenerateColumns="false" OnRowCreated="gvGrilla_RowCreated">
                    <Columns>
                        <asp:BoundField DataField="NOMBREFILE" HeaderText="Lote" />
                        <asp:BoundField DataField="FECHACREA" HeaderText="Fecha" />
                        <asp:BoundField DataField="ESTADO" HeaderText="Estado" />
                    </Columns>
                </asp:GridView>
            </ContentTemplate>
        </asp:UpdatePanel>
        <asp:UpdatePanel ID="UpdatePanel1" runat="server">
            <ContentTemplate>
                <asp:GridView ID="gvError" runat="server" AutoGenerateColumns="false" OnRowCreated="gvError_RowCreated">
                    <Columns>
                        <asp:BoundField DataField="FECHAREGISTRO" HeaderText="Fecha" />
                        <asp:BoundField DataField="RUC" HeaderText="RUC" />
                        <asp:BoundField DataField="SEDE" HeaderText="Sede" />
                        <asp:BoundField DataField="TIPO_DOCPAGO" HeaderText="Tipo Doc." />
                        <asp:BoundField DataField="NRO_DOCPAGO" HeaderText="Nro. Doc." />
                        <asp:BoundField DataField="IDERROR" HeaderText="Error" />
                        <asp:BoundField DataField="DESCRIPCION" HeaderText="Descripción" />
                        <asp:BoundField DataField="OBSERVACIONES" HeaderText="Observaciones" />
                        <asp:BoundField DataField="LINEA_DE_DATOS" HeaderText="Línea de datos" />
                        <asp:BoundField DataField="FILA" HeaderText="Fila" />
                        <asp:BoundField DataField="CAMPO" HeaderText="Campo" />
                        <asp:BoundField DataField="DATO" HeaderText="Dato" />
                    </Columns>
                </asp:GridView>
            </ContentTemplate>
        </asp:UpdatePanel>
    </asp:Panel>
</asp:Content>
