<%@ Page Language="vb" MasterPageFile="~/Principal.Master" AutoEventWireup="false" CodeBehind="CargarLoteFactura.aspx.vb" Inherits="WebTEDEF.CargarLoteFactura" %>
<asp:Content ID="Content1" ContentPlaceHolderID="cphPrincipal" runat="server">
    <asp:Panel ID="Panel1" runat="server">
        <h2>Cargar Lote</h2>
        <asp:UpdatePanel ID="updpanDstb" runat="server">
            <ContentTemplate>
                Ramo
                <asp:DropDownList ID="cboRamo" runat="server" AutoPostBack="true">
                    <asp:ListItem Value="23" Text="23 - Asistencia Médica" />
                    <asp:ListItem Value="10" Text="10 - Accidentes Personales" />
                    <asp:ListItem Value="66" Text="66 - Oncológico" />
                </asp:DropDownList>
            </ContentTemplate>
        </asp:UpdatePanel>
        <asp:UpdatePanel ID="UpdatePanel1" runat="server">
            <ContentTemplate>
                Sección
                <asp:TextBox ID="txtSeccion" runat="server" ReadOnly="true" />
                <p><asp:Label ID="lblError" runat="server" ForeColor="Red" /></p>
                <p><asp:Label ID="lblErrordos" runat="server" ForeColor="Red" /></p>
            </ContentTemplate>
        </asp:UpdatePanel>
        <p>
            Lote (zip)
            <asp:FileUpload ID="fileLote" runat="server" />
            <asp:ImageButton ID="imgCarLot" runat="server" ImageUrl="~/img/cargar.gif" AlternateText="Cargar Lote" Width="24" Height="24" />
        </p>
        <asp:UpdatePanel ID="updpanGrilla" runat="server">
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
