Imports System.Data

Public Class ConsultarLoteFactura
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Public field filled from the "vruc" session value on each load; CargarGrilla reads the same
    ''' session value into its own local variable instead of using this field.
    ''' </summary>
    Public s_ruc As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' A request without a non-blank "nidusuario" in session goes to the login page, and
        ' passing True ends the response, so nothing below runs for it.
        If (Session("nidusuario") Is Nothing) OrElse (CStr(Session("nidusuario")).Trim = "") Then
            Response.Redirect("~/Login/Login.aspx", True)
        End If

        Dim sConnectionString As String = System.Configuration.ConfigurationManager.ConnectionStrings("Oracle").ConnectionString
        Dim pathLog As String = System.Configuration.ConfigurationManager.AppSettings("pathLog").ToString()
        Dim obj As New LogicaTEDEF.Liquidaciones(sConnectionString, pathLog)
        s_ruc = Session("vruc")

        ' Defaults are set only on the first request, so on postbacks the date and lot boxes keep
        ' what the user typed.
        If Not Me.Page.IsPostBack Then

            Dim F1, F2 As String
            ' Day and month get a "00" prefix and are then cut to their two rightmost characters,
            ' giving zero padding: day 7 becomes "007", then "07". The range runs from the 1st of
            ' the current month to today in DD/MM/YYYY, the format CargarGrilla's to_date calls
            ' expect.
            F1 = "00" & Microsoft.VisualBasic.Now.Day.ToString
            F2 = "00" & Microsoft.VisualBasic.Now.Month.ToString
            txtDesde.Text = "01/" & Microsoft.VisualBasic.Right(F2, 2) & "/" & Microsoft.VisualBasic.Now.Year.ToString
            txtHasta.Text = Microsoft.VisualBasic.Right(F1, 2) & "/" & Microsoft.VisualBasic.Right(F2, 2) & "/" & Microsoft.VisualBasic.Now.Year.ToString

            CargarGrilla()

        End If
    End Sub

    Protected Sub gvGrilla_RowCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs)
        ' Data rows get hover highlighting that saves the current background colour and restores
        ' it on mouseout, plus a pointer cursor because RowDataBound makes these rows clickable.
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes.Add("onmouseover", "this.originalstyle=this.style.backgroundColor;this.style.backgroundColor='#CFCFCF'")
            e.Row.Attributes.Add("onmouseout", "this.style.backgroundColor=this.originalstyle;")

            'click
            e.Row.Attributes.Add("style", "cursor:pointer;")
        End If
    End Sub

    Protected Sub gvGrilla_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gvGrilla.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            ' The onclick handler is added at data binding, when cell text is filled, and passes
            ' the text of the first and third cells to MostrarErrores. The blank placeholder row
            ' from CrearDT also gets this handler, with empty values.
            e.Row.Attributes.Add("onclick", "MostrarErrores('" & e.Row.Cells(0).Text & "','" & e.Row.Cells(2).Text & "')")
        End If
    End Sub

    Protected Sub gvError_RowCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs)
        ' Error rows get the same hover effect but no pointer cursor, since no click handler is
        ' added to them.
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes.Add("onmouseover", "this.originalstyle=this.style.backgroundColor;this.style.backgroundColor='#CFCFCF'")
            e.Row.Attributes.Add("onmouseout", "this.style.backgroundColor=this.originalstyle;")
        End If
    End Sub

    Protected Sub btnErrores_Click(sender As Object, e As EventArgs) Handles btnErrores.Click
        ' Single quotes are doubled so the value can sit inside an SQL string literal below.
        Dim lote As String = hdLote.Value.Replace("'", "''")
        Dim sConnectionString As String = System.Configuration.ConfigurationManager.ConnectionStrings("Oracle").ConnectionString
        Dim nidusuario As Long = Session("nidusuario")
        Dim sFiltro As String = ""
        Dim pathLog As String = System.Configuration.ConfigurationManager.AppSettings("pathLog").ToString()
        Dim obj As New LogicaTEDEF.Liquidaciones(sConnectionString, pathLog)
        ' Gets the highest item number for this user and file name. nvl turns "no match" into 0,
        ' so one row always comes back, and item 0 then yields an empty error result.
        Dim dtN As DataTable = obj.ListaDatos("select nvl(max(NITEM),0) from T_WEB_LOTES_X_USUARIO where NIDUSUARIO = " & nidusuario & " and VNOMBREARCHIVO='" & lote & "' ")
        Dim niditem As String = dtN.Rows(0).Item(0).ToString

        ' Joins the lot header to its error rows by user and item. The scalar subqueries fetch the
        ' error code and a composed description, and rownum<=20 caps the list at 20 rows.
        sFiltro = "select TO_CHAR(D.DFECHA,'DD/MM/YYYY HH24:MI:SS') FECHAREGISTRO" & _
            ", D.RUC" & _
            ", D.SEDE" & _
            "      , D.TIPO_DOCPAGO" & _
            ", D.NRO_DOCPAGO" & _
            "      , (SELECT VCODIGOERROR FROM MT_WEB_ERRORES_VALIDACION WHERE NIDERROR=D.NIDERROR) IDERROR" & _
            "      , (SELECT 'TABLA: ' || VTABLA || ', CAMPO:' || NCAMPO || ', DESCRIPCION: ' || VDESCRIPCION FROM MT_WEB_ERRORES_VALIDACION WHERE NIDERROR=D.NIDERROR) DESCRIPCION" & _
            "      , D.OBSERVACIONES" & _
            ", D.LINEA_DE_DATOS" & _
            ", D.FILA" & _
            ", D.CAMPO" & _
            ", D.DATO" & _
            " from T_WEB_LOTES_X_USUARIO C" & _
            ", T_WEB_LOTES_X_USUARIO_ERRORES D" & _
            " where c.NIDUSUARIO = d.NIDUSUARIO" & _
            " and c.NITEM = d.NITEMCAB " & _
            "  and c.NIDUSUARIO=" & nidusuario & _
            "  and c.NITEM=" & niditem & _
            "  and c.VNOMBREARCHIVO='" & lote & "' and rownum<=20"

        Dim dtErrores As DataTable = obj.ListaDatos(sFiltro)

        ' A null or empty result is replaced by one blank row with the same columns, so the grid
        ' still binds and renders.
        If dtErrores Is Nothing OrElse dtErrores.Rows.Count = 0 Then
            dtErrores = CrearDTError(True)
        End If
        gvError.DataSource = dtErrores
        gvError.DataBind()
    End Sub

    Protected Sub imgBuscar_Click(sender As Object, e As EventArgs)
        CargarGrilla()
    End Sub

    ''' <summary>
    ''' Rebuilds the file grid from the date range, the session value and the optional lot text,
    ''' newest first.
    ''' </summary>
    Public Sub CargarGrilla()
        Dim sConnectionString As String = System.Configuration.ConfigurationManager.ConnectionStrings("Oracle").ConnectionString
        Dim pathLog As String = System.Configuration.ConfigurationManager.AppSettings("pathLog").ToString()
        Dim obj As New LogicaTEDEF.Liquidaciones(sConnectionString, pathLog)

        Dim s_ruc As String = Session("vruc")


        ' fechacrea is turned into a date so the BETWEEN compares dates. Both text boxes must hold
        ' DD/MM/YYYY, or Oracle rejects the conversion. decode maps state '1' and '2' to labels
        ' and any other value to an empty string.
        Dim sFiltro As String = "select nombrefile" & _
                ", fechacrea" & _
                "      , decode(vc_estado, '1', 'Procesado correctamente', '2', 'Errores','') estado" & _
                " from archivosprocesados" & _
                " where to_date(fechacrea,'DD/MM/YYYY') between to_date('" & txtDesde.Text.Replace("'", "''") & "','DD/MM/YYYY') " & _
                "                                          and to_date('" & txtHasta.Text.Replace("'", "''") & "','DD/MM/YYYY')  " & _
                " and nombrefile like '%_" & Replace(s_ruc, "'", "''") & "_%' "

        ' The name filter is added only when the lot box is not blank.
        If Not txtLote.Text.Trim() = "" Then
            sFiltro += " and nombrefile like '%" & txtLote.Text.Trim().Replace("'", "''") & "%' "
        End If

        sFiltro += " order by idfile desc "


        Dim dt As DataTable = obj.ListaDatos(sFiltro)

        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            dt = CrearDT(True)
        End If

        gvGrilla.DataSource = dt
        gvGrilla.DataBind()
    End Sub

    ''' <summary>
    ''' Columns match the query's aliases as Oracle returns them unquoted in upper case, so the grid
    ''' binds the same fields whether data or the placeholder is shown. vacio adds one blank row.
    ''' </summary>
    Function CrearDT(vacio As Boolean) As DataTable
        Dim tablita As New DataTable()
        tablita.Columns.Add("NOMBREFILE", GetType(String))
        tablita.Columns.Add("FECHACREA", GetType(String))
        tablita.Columns.Add("ESTADO", GetType(String))

        If vacio = True Then
            Dim oRow As DataRow = tablita.NewRow()
            oRow("NOMBREFILE") = ""
            oRow("FECHACREA") = ""
            oRow("ESTADO") = ""
            tablita.Rows.Add(oRow)
        End If
        Return tablita
    End Function

    Function CrearDTError(vacio As Boolean) As DataTable
        Dim tablita As New DataTable()
        tablita.Columns.Add("FECHAREGISTRO", GetType(String))
        tablita.Columns.Add("RUC", GetType(String))
        tablita.Columns.Add("SEDE", GetType(String))
        tablita.Columns.Add("TIPO_DOCPAGO", GetType(String))
        tablita.Columns.Add("NRO_DOCPAGO", GetType(String))
        tablita.Columns.Add("IDERROR", GetType(String))
        tablita.Columns.Add("DESCRIPCION", GetType(String))
        tablita.Columns.Add("OBSERVACIONES", GetType(String))
        tablita.Columns.Add("LINEA_DE_DATOS", GetType(String))
        ' FILA and CAMPO are Integer, so the blank row stores DBNull in them because an empty
        ' string cannot convert.
        tablita.Columns.Add("FILA", GetType(Integer))
        tablita.Columns.Add("CAMPO", GetType(Integer))
        tablita.Columns.Add("DATO", GetType(String))

        If vacio = True Then
            Dim oRow As DataRow = tablita.NewRow()
            oRow("FECHAREGISTRO") = ""
            oRow("RUC") = ""
            oRow("SEDE") = ""
            oRow("TIPO_DOCPAGO") = ""
            oRow("NRO_DOCPAGO") = ""
            oRow("IDERROR") = ""
            oRow("DESCRIPCION") = ""
            oRow("OBSERVACIONES") = ""
            oRow("LINEA_DE_DATOS") = ""
            oRow("FILA") = DBNull.Value
            oRow("CAMPO") = DBNull.Value
            oRow("DATO") = ""
            tablita.Rows.Add(oRow)
        End If
        Return tablita
    End Function
End Class
