' Supplies the master page's date fields, option fields and menu HTML. Each load splits the
' current date into day, month name and year, fills the option string and width from a one-row
' table, and clears datos and desperfil. construirMenu and submenu build a nested <ul>/<li> menu
' from fixed in-memory DataTables. construirMenu opens each top-level item, and submenu appends
' that item's child list followed by its closing tags. The menu is returned as a string and is not
' written to the response here.
Imports LogicaTEDEF
Public Partial Class Principal
    Inherits System.Web.UI.MasterPage
    ''' <summary>
    ''' Public fields filled during Page_Load; fecha holds the '@'-separated date, and dia, mes and
    ''' anio hold its parts.
    ''' </summary>
    Public fecha As String
    Public dia As String
    Public mes As String
    Public anio As String
    Public desperfil As String
    Public datos As String
    Public opciones As String
    Public ancho As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Both setup calls fill their own fields only, so their order does not matter; the two
        ' clears run afterwards, which leaves datos and desperfil empty after every load.
        seteaFecha()
        seteaOpciones()
        datos = ""
        desperfil = ""

    End Sub

    Private Sub seteaFecha()
        Dim lDateTime As DateTime
        lDateTime = DateTime.Now
        ' The '@' separator lets Split yield index 0 as day, 1 as month and 2 as year, e.g. day 7
        ' of month 3 gives "07@03@" followed by the four-digit year.
        fecha = String.Format("{0:dd@MM@yyyy}", lDateTime)

        Dim cadena As String = fecha
        Dim subCadena As String() = cadena.Split("@"c)
        Dim numero As Integer = 0
        dia = ""
        mes = ""
        anio = ""
        ' A month part that fails to parse leaves numero at 0, and that 0 is still passed to
        ' sMesNombre.
        Try
            numero = Integer.Parse(subCadena(1))
        Catch ex As Exception
            numero = 0
        End Try
        Dim utilidad As New Util()
        mes = utilidad.sMesNombre(numero)
        dia = subCadena(0)
        If subCadena(1).Length = 1 Then
            dia = "0" & subCadena(0)
        End If
        anio = subCadena(2)
    End Sub

    ''' <summary>
    ''' Returns the menu markup built from a fixed one-row table, "Procesos", with child items taken
    ''' from submenu.
    ''' </summary>
    Public Function construirMenu() As String
        Dim cont As String = "<ul class='menu' id='menu'>"
        Dim dc As DataColumn
        Dim dr As DataRow
        Dim dt As New DataTable
        dc = Nothing
        ' Column order fixes the indexes read later by position: 0 modulo, 1 nodoPadre, 2 nombre,
        ' 3 url, 4 onclick, 7 funcion.
        dc = New DataColumn("modulo", Type.GetType("System.String"))
        dc.AllowDBNull = True
        dt.Columns.Add(dc)

        dc = Nothing
        dc = New DataColumn("nodoPadre", Type.GetType("System.Int32"))
        dc.AllowDBNull = True
        dt.Columns.Add(dc)

        dc = Nothing
        dc = New DataColumn("nombre", Type.GetType("System.String"))
        dc.AllowDBNull = True
        dt.Columns.Add(dc)

        dc = Nothing
        dc = New DataColumn("url", Type.GetType("System.String"))
        dc.AllowDBNull = True
        dt.Columns.Add(dc)

        dc = Nothing
        dc = New DataColumn("onclick", Type.GetType("System.String"))
        dc.AllowDBNull = True
        dt.Columns.Add(dc)

        dc = Nothing
        dc = New DataColumn("orden", Type.GetType("System.Int32"))
        dc.AllowDBNull = True
        dt.Columns.Add(dc)

        dc = Nothing
        dc = New DataColumn("modulopadre", Type.GetType("System.String"))
        dc.AllowDBNull = True
        dt.Columns.Add(dc)

        dc = Nothing
        dc = New DataColumn("funcion", Type.GetType("System.String"))
        dc.AllowDBNull = True
        dt.Columns.Add(dc)

        dc = Nothing
        dr = Nothing
        dr = dt.NewRow()
        ' "nodopadre" still resolves to column "nodoPadre" because name lookup falls back to a
        ' case-insensitive match; onclick gets the integer 2, stored as the string "2".
        dr("modulo") = "M001"
        dr("nodopadre") = 1
        dr("nombre") = "Procesos"
        dr("url") = ""
        dr("onclick") = 2
        dr("orden") = 1
        dr("modulopadre") = "M001"
        dr("funcion") = ""
        dt.Rows.Add(dr)
        dr = Nothing

        ' Each row opens an <li> holding its nombre, then appends submenu's output for its modulo
        ' code, which ends with "</ul></li>" and so closes that item.
        For i As Integer = 0 To dt.Rows.Count - 1 Step 1
            cont = cont & "<li><a href='#' class='menulink'>" & dt.Rows(i).Item(2).ToString & "</a>"
            cont &= submenu("", "", dt.Rows(i).Item(0).ToString)
        Next

        Return cont
    End Function

    ''' <summary>
    ''' Builds a child &lt;ul&gt; from a fixed two-row table; the rows do not depend on modulopadre,
    ''' and nidperfil and nidusuario are only passed on when it recurses.
    ''' </summary>
    Public Function submenu(ByVal nidperfil As String, ByVal nidusuario As String, ByVal modulopadre As String) As String
        Dim cont As String = "<ul>"
        Dim tieneClick As String = ""
        Dim clase As String = ""

        Dim cont1 As Integer = 0

        Dim dc As DataColumn
        Dim dr As DataRow
        Dim dt As New DataTable
        dc = Nothing
        dc = New DataColumn("modulo", Type.GetType("System.String"))
        dc.AllowDBNull = True
        dt.Columns.Add(dc)

        dc = Nothing
        dc = New DataColumn("nodoPadre", Type.GetType("System.Int32"))
        dc.AllowDBNull = True
        dt.Columns.Add(dc)

        dc = Nothing
        dc = New DataColumn("nombre", Type.GetType("System.String"))
        dc.AllowDBNull = True
        dt.Columns.Add(dc)

        dc = Nothing
        dc = New DataColumn("url", Type.GetType("System.String"))
        dc.AllowDBNull = True
        dt.Columns.Add(dc)

        dc = Nothing
        dc = New DataColumn("onclick", Type.GetType("System.String"))
        dc.AllowDBNull = True
        dt.Columns.Add(dc)

        dc = Nothing
        dc = New DataColumn("orden", Type.GetType("System.Int32"))
        dc.AllowDBNull = True
        dt.Columns.Add(dc)

        dc = Nothing
        dc = New DataColumn("modulopadre", Type.GetType("System.String"))
        dc.AllowDBNull = True
        dt.Columns.Add(dc)

        dc = Nothing
        dc = New DataColumn("funcion", Type.GetType("System.String"))
        dc.AllowDBNull = True
        dt.Columns.Add(dc)

        dc = Nothing
        dr = Nothing
        dr = dt.NewRow()
        dr("modulo") = "M002"
        dr("nodopadre") = 2
        dr("nombre") = "Cargar Lote"
        dr("url") = "../Procesos/CargarLoteFactura.aspx"
        dr("onclick") = 1
        dr("orden") = 1
        dr("modulopadre") = "M001"
        dr("funcion") = "ProcesosCargarLoteFactura"
        dt.Rows.Add(dr)

        dr = Nothing
        dr = dt.NewRow()
        dr("modulo") = "M003"
        dr("nodopadre") = 2
        dr("nombre") = "Consultar Lote"
        dr("url") = "../Procesos/ConsultarLoteFactura.aspx"
        dr("onclick") = 1
        dr("orden") = 1
        dr("modulopadre") = "M001"
        dr("funcion") = "ProcesosConsultarLoteFactura"
        dt.Rows.Add(dr)
        dr = Nothing

        For i As Integer = 0 To dt.Rows.Count - 1 Step 1
            tieneClick = ""
            cont1 = cont1 + 1
            ' For onclick "1" the handler calls funcion with url, e.g. M002 gives
            ' onclick='ProcesosCargarLoteFactura("../Procesos/CargarLoteFactura.aspx");'.
            If (dt.Rows(i).Item(4).ToString.Equals("1")) Then
                tieneClick = "onclick='" & dt.Rows(i).Item(7).ToString & "(""" & dt.Rows(i).Item(3).ToString & """);'"
            End If
            ' cont1 counts rows from 1, so only the first item gets the topline class.
            If (cont1 = 1) Then
                clase = " class='topline'"
            Else
                clase = ""
            End If
            ' A nodoPadre of 1 renders an expandable anchor with an arrow image and recurses for
            ' that row's module; both current rows hold 2, so they render as leaf items.
            If (dt.Rows(i).Item(1).ToString.Equals("1")) Then
                cont &= "<li><a href='#' " & dt.Rows(i).Item(4).ToString & " class='sub' id='ali'>" & dt.Rows(i).Item(2).ToString & "&nbsp;<img src='../img/right.gif' align='right'/></a>"
                cont &= submenu(nidperfil, nidusuario, dt.Rows(i).Item(0).ToString)
            Else
                cont &= "<li" & clase & "><a href='#' " & tieneClick & ">" & dt.Rows(i).Item(2).ToString & "</a></li>"
            End If
        Next
        ' Closes this list and the parent <li> left open by the caller.
        cont &= "</ul></li>"

        Return cont
    End Function

    ''' <summary>
    ''' Fills opciones and ancho from a one-row table: an 18-character string of "1"s and a total of
    ''' 0.
    ''' </summary>
    Private Sub seteaOpciones()
        Dim dc As DataColumn
        Dim dr As DataRow
        Dim dt As New DataTable
        dc = Nothing
        dc = New DataColumn("opciones", Type.GetType("System.String"))
        dc.AllowDBNull = True
        dt.Columns.Add(dc)

        dc = Nothing
        dc = New DataColumn("total", Type.GetType("System.Int32"))
        dc.AllowDBNull = True
        dt.Columns.Add(dc)

        dc = Nothing
        dr = Nothing
        dr = dt.NewRow()
        dr("opciones") = "111111111111111111"
        dr("total") = 0
        dt.Rows.Add(dr)
        dr = Nothing

        opciones = dt.Rows(0).Item(0).ToString
        ' Each unit of total adds 35 pixels: 0 gives "0px;", and 4 would give "140px;".
        ancho = "" & Int32.Parse(dt.Rows(0).Item(1).ToString) * 35 & "px;"
    End Sub
End Class
