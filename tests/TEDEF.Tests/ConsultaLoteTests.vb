Imports System.Text.RegularExpressions

''' <summary>
''' Looking up processed lots on Procesos/ConsultarLoteFactura.aspx, through the started program
''' over HTTP.
''' </summary>
Public Class ConsultaLoteTests
    ''' <summary>
    ''' Path relative to Navegador.Base. Opening it sets the Html and Direccion that Buscar and
    ''' VerErrores later post back to, hidden fields included.
    ''' </summary>
    Private Const Pagina As String = "/Procesos/ConsultarLoteFactura.aspx"

    ''' <summary>
    ''' The text of the cells of a grid's data rows, one string per row joined by "|".
    ''' </summary>
    Private Shared Function Filas(ByVal html As String, ByVal grilla As String) As String()
        ' Takes the first table whose id is the grid's client id under the ctl00_cphPrincipal_
        ' prefix. The lazy .*? with Singleline ends the match at the first </table> after it. With
        ' no matching table, Value is empty and the function returns an empty array.
        Dim tabla As String = Regex.Match(html, "<table[^>]*id=""ctl00_cphPrincipal_" & grilla & """.*?</table>", RegexOptions.Singleline).Value
        ' Skip(1) drops the header row. Each cell is HTML-decoded and ChrW(160), which &nbsp;
        ' decodes to, is removed, so a blank cell becomes an empty string and a row of three blank
        ' cells becomes "||".
        Return Regex.Matches(tabla, "<tr[^>]*>(.*?)</tr>", RegexOptions.Singleline).Cast(Of Match).Skip(1).
            Select(Function(m) String.Join("|", Regex.Matches(m.Groups(1).Value, "<td[^>]*>(.*?)</td>", RegexOptions.Singleline).Cast(Of Match).Select(Function(c) WebUtility.HtmlDecode(c.Groups(1).Value).Replace(ChrW(160), "")))).ToArray
    End Function

    ''' <summary>
    ''' Posts as a click on the imgBuscar image button, which ASP.NET recognizes from the name.x and
    ''' name.y coordinate fields, so both are sent with any values.
    ''' </summary>
    Private Shared Sub Buscar(ByVal n As Navegador, ByVal desde As String, ByVal hasta As String, ByVal lote As String)
        n.Enviar(New Dictionary(Of String, String) From {
            {"ctl00$cphPrincipal$txtDesde", desde}, {"ctl00$cphPrincipal$txtHasta", hasta}, {"ctl00$cphPrincipal$txtLote", lote},
            {"ctl00$cphPrincipal$imgBuscar.x", "3"}, {"ctl00$cphPrincipal$imgBuscar.y", "3"}})
    End Sub

    ''' <summary>
    ''' What MostrarErrores does in the browser: the lot's name into hdLote, then the hidden btnErrores.
    ''' </summary>
    Private Shared Sub VerErrores(ByVal n As Navegador, ByVal nombre As String)
        ' Enviar reuses the hidden fields of the last page loaded, so this must follow a load of
        ' the lot page; afterwards n.Html holds the page with the errors grid.
        n.Enviar(New Dictionary(Of String, String) From {{"ctl00$cphPrincipal$hdLote", nombre}, {"ctl00$cphPrincipal$btnErrores", "Errores"}})
    End Sub

    <Fact>
    Public Sub LaClinicaVeSusLotesLosFiltraYVeLosErroresDeUno()
        ' One lot is uploaded untouched and the other with a single bad field, giving one grid row
        ' per state.
        Dim procesado As String = NuevoLote()
        Dim conErrores As String = NuevoLote()
        Dim n As New Navegador
        n.Ingresar(Ruc, "clave123")
        n.SubirLote(NombreZip(procesado), Zip(procesado, Archivos("001-" & procesado)))
        Dim contenido As Dictionary(Of String, String) = Archivos("001-" & conErrores)
        ' Only field 20 of the DATE line changes, to a value that is not a valid AAAAMMDD date;
        ' the page is expected to report it as code 48 on field 20.
        contenido("DATE") = Date_("001-" & conErrores, New Dictionary(Of Integer, String) From {{20, "20261332"}})
        n.SubirLote(NombreZip(conErrores), Zip(conErrores, contenido))

        n.Abrir(Pagina)
        Dim hoy As String = Date.Today.ToString("dd/MM/yyyy")
        ' The range defaults to the first of the current month; with dd/MM/yyyy, putting "01" in
        ' place of the first two characters of today gives that day.
        Assert.Equal("01" & hoy.Substring(2), n.Caja("ctl00$cphPrincipal$txtDesde"))
        Assert.Equal(hoy, n.Caja("ctl00$cphPrincipal$txtHasta"))
        Dim lotes As String() = Filas(n.Html, "gvGrilla")
        ' Rows are name|date|state. The lot with errors, uploaded second, is found at i and the
        ' processed one at i + 1, so the grid is expected to list the newer lot first.
        Dim i As Integer = Array.IndexOf(lotes, NombreZip(conErrores) & "|" & hoy & "|Errores")
        Assert.True(i >= 0)
        Assert.Equal(NombreZip(procesado) & "|" & hoy & "|Procesado correctamente", lotes(i + 1))
        ' The quotes in the link's arguments are rendered as &#39;, so the expected text uses that
        ' encoded markup.
        Assert.Contains("onclick=""MostrarErrores(&#39;" & NombreZip(conErrores) & "&#39;,&#39;Errores&#39;)""", n.Html)
        Assert.Contains("function MostrarErrores(lote, estado)", n.Html)

        VerErrores(n, NombreZip(conErrores))
        Dim errores As String() = Filas(n.Html, "gvError")
        Assert.Single(errores)
        ' The expected text sits between pipes because other cells come before and after it in the
        ' same row.
        Assert.Contains("|48|TABLA: DATE, CAMPO:20, DESCRIPCION: La Fecha de Inicio de la Prestación no corresponde al Formato AAAAMMDD|", errores(0))
        VerErrores(n, NombreZip(procesado))
        ' A lot with no errors still renders one row of twelve empty cells, which is eleven
        ' separators.
        Assert.Equal({"|||||||||||"}, Filas(n.Html, "gvError"))

        ' The lot filter takes the bare lot number, not the zip name, and a wide date range leaves
        ' only that lot.
        Buscar(n, "01/01/2000", hoy, procesado)
        Assert.Equal({NombreZip(procesado) & "|" & hoy & "|Procesado correctamente"}, Filas(n.Html, "gvGrilla"))
        Buscar(n, "01/01/2000", "31/01/2000", "")
        ' A range with no lots gives one row of three empty cells, not an empty grid.
        Assert.Equal({"||"}, Filas(n.Html, "gvGrilla"))
    End Sub
End Class
