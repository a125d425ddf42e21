Imports System.Text.RegularExpressions

''' <summary>
''' What a browser does against the started program: keeps the session cookie, sends the page's
''' hidden fields back on each post and follows redirects when asked to.
''' </summary>
Public Class Navegador
    Public Shared ReadOnly Base As String = If(Environment.GetEnvironmentVariable("TEDEF_URL"), "http://127.0.0.1:8080")
    ''' <summary>
    ''' The web root that the started program serves, in this checkout.
    ''' </summary>
    Public Shared ReadOnly Raiz As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "002_WebTEDEF", "src"))

    Private ReadOnly cliente As HttpClient
    Public Property Html As String = ""
    Public Property Direccion As Uri

    Public Sub New(Optional ByVal seguirRedirecciones As Boolean = True)
        cliente = New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer, .AllowAutoRedirect = seguirRedirecciones})
        cliente.Timeout = TimeSpan.FromMinutes(5)
    End Sub

    Public Function Abrir(ByVal ruta As String) As HttpResponseMessage
        Return Guardar(cliente.GetAsync(Base & ruta).Result)
    End Function

    ''' <summary>
    ''' Posts the form of the page last opened, with its hidden fields and the given fields.
    ''' </summary>
    Public Function Enviar(ByVal campos As Dictionary(Of String, String)) As HttpResponseMessage
        Dim datos As Dictionary(Of String, String) = CamposOcultos()
        For Each c In campos
            datos(c.Key) = c.Value
        Next
        Return Guardar(cliente.PostAsync(Direccion, New FormUrlEncodedContent(datos)).Result)
    End Function

    ''' <summary>
    ''' Posts the form with a file, as a multipart post.
    ''' </summary>
    Public Function EnviarArchivo(ByVal campos As Dictionary(Of String, String), ByVal campoArchivo As String, ByVal nombre As String, ByVal datos As Byte()) As HttpResponseMessage
        Dim contenido As New MultipartFormDataContent
        Dim todos As Dictionary(Of String, String) = CamposOcultos()
        For Each c In campos
            todos(c.Key) = c.Value
        Next
        For Each c In todos
            contenido.Add(New StringContent(c.Value), c.Key)
        Next
        contenido.Add(New ByteArrayContent(datos), campoArchivo, nombre)
        Return Guardar(cliente.PostAsync(Direccion, contenido).Result)
    End Function

    ''' <summary>
    ''' The value of a text box of the page last opened.
    ''' </summary>
    Public Function Caja(ByVal nombre As String) As String
        Dim m As Match = Regex.Match(Html, "<input[^>]*name=""" & Regex.Escape(nombre) & """[^>]*>")
        Dim v As Match = Regex.Match(m.Value, "value=""([^""]*)""")
        Return If(v.Success, WebUtility.HtmlDecode(v.Groups(1).Value), "")
    End Function

    ''' <summary>
    ''' On Procesos/CargarLoteFactura.aspx: chooses a ramo (the list posts back on change).
    ''' </summary>
    Public Function ElegirRamo(ByVal ramo As String) As HttpResponseMessage
        Return Enviar(New Dictionary(Of String, String) From {{"__EVENTTARGET", "ctl00$cphPrincipal$cboRamo"}, {"ctl00$cphPrincipal$cboRamo", ramo}})
    End Function

    ''' <summary>
    ''' Opens Procesos/CargarLoteFactura.aspx, chooses the ramo unless it is the first one (23), and
    ''' uploads the lot through fileLote and imgCarLot.
    ''' </summary>
    Public Function SubirLote(ByVal nombre As String, ByVal datos As Byte(), Optional ByVal ramo As String = "23") As HttpResponseMessage
        Abrir("/Procesos/CargarLoteFactura.aspx")
        If ramo <> "23" Then ElegirRamo(ramo)
        Return EnviarArchivo(New Dictionary(Of String, String) From {
            {"ctl00$cphPrincipal$cboRamo", ramo}, {"ctl00$cphPrincipal$txtSeccion", Caja("ctl00$cphPrincipal$txtSeccion")},
            {"ctl00$cphPrincipal$imgCarLot.x", "5"}, {"ctl00$cphPrincipal$imgCarLot.y", "5"}},
            "ctl00$cphPrincipal$fileLote", nombre, datos)
    End Function

    Public Function Ingresar(ByVal ruc As String, ByVal clave As String) As HttpResponseMessage
        Abrir("/Login/Login.aspx")
        Return Enviar(New Dictionary(Of String, String) From {{"txtUsuario", ruc}, {"txtClave", clave}, {"btnAceptar", "Aceptar"}})
    End Function

    Public Function CamposOcultos() As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(Html, "<input[^>]*type=""hidden""[^>]*>")
            Dim nombre As Match = Regex.Match(m.Value, "name=""([^""]*)""")
            Dim valor As Match = Regex.Match(m.Value, "value=""([^""]*)""")
            If nombre.Success Then d(nombre.Groups(1).Value) = If(valor.Success, WebUtility.HtmlDecode(valor.Groups(1).Value), "")
        Next
        Return d
    End Function

    Private Function Guardar(ByVal r As HttpResponseMessage) As HttpResponseMessage
        Html = Text.Encoding.UTF8.GetString(r.Content.ReadAsByteArrayAsync().Result)
        Direccion = r.RequestMessage.RequestUri
        Return r
    End Function
End Class
