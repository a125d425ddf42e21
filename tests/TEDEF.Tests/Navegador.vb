Imports System.Text.RegularExpressions

''' <summary>
''' What a browser does against the started program: keeps the session cookie, sends the page's
''' hidden fields back on each post and follows redirects when asked to.
''' </summary>
Public Class Navegador
    Public Shared ReadOnly Base As String = If(Environment.GetEnvironmentVariable("TEDEF_URL"), "http://127.0.0.1:8080")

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
