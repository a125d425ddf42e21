''' <summary>
''' Logging in and the main page, through the started program over HTTP.
''' </summary>
Public Class IngresoTests
    ''' <summary>
    ''' Indexed by Month - 1. The expected page text spells the ninth month as Setiembre, so that
    ''' spelling must stay.
    ''' </summary>
    Private Shared ReadOnly Meses As String() = {"Enero", "Febrero", "Marzo", "Abril", "Mayo", "Junio", "Julio", "Agosto", "Setiembre", "Octubre", "Noviembre", "Diciembre"}

    <Fact>
    Public Sub LaRaizLlevaAlIngreso()
        ' With redirects off, the 302 and its Location header can be checked, instead of the login
        ' page they lead to.
        Dim r = New Navegador(False).Abrir("/")
        Assert.Equal(HttpStatusCode.Found, r.StatusCode)
        Assert.Equal("/Login/Login.aspx", r.Headers.Location.OriginalString)
    End Sub

    <Fact>
    Public Sub UnaClinicaIngresaALaPaginaPrincipalConSuMenuYLaFecha()
        Dim n As New Navegador
        n.Ingresar("20100000001", "clave123")
        Assert.Equal("/Login/Principal.aspx", n.Direccion.AbsolutePath)
        Dim hoy As Date = Date.Now
        ' The expected text is built as two-digit day, "de", month name, "de", year, from the test
        ' machine's clock.
        Assert.Contains(hoy.ToString("dd") & " de " & Meses(hoy.Month - 1) & " de " & hoy.Year, n.Html)
        Assert.Contains("onclick='ProcesosCargarLoteFactura(""../Procesos/CargarLoteFactura.aspx"");'>Cargar Lote</a>", n.Html)
        Assert.Contains("onclick='ProcesosConsultarLoteFactura(""../Procesos/ConsultarLoteFactura.aspx"");'>Consultar Lote</a>", n.Html)
        Assert.Contains("function ProcesosCargarLoteFactura(url)", n.Html)
        Assert.Contains("function ProcesosConsultarLoteFactura(url)", n.Html)
    End Sub

    <Fact>
    Public Sub UnaClaveEquivocadaNoIngresa()
        Dim n As New Navegador
        n.Ingresar("20100000001", "otra")
        Assert.Equal("/Login/Login.aspx", n.Direccion.AbsolutePath)
        Assert.Contains("Los datos ingresados son incorrectos", n.Html)
    End Sub

    <Fact>
    Public Sub UnaClaveConPalabrasDeSqlSeRechaza()
        Dim n As New Navegador
        ' A password carrying SQL words such as OR and FROM must come back to the login page with
        ' its own message, not the wrong-credentials one.
        n.Ingresar("20100000001", "1' OR 1=1 FROM clinica")
        Assert.Equal("/Login/Login.aspx", n.Direccion.AbsolutePath)
        Assert.Contains("El password contiene caracteres o palabras incorrectas", n.Html)
    End Sub

    <Fact>
    Public Sub LasPaginasGuardadasSinSesionLlevanAlIngreso()
        For Each pagina In {"/Login/Principal.aspx", "/Procesos/CargarLoteFactura.aspx", "/Procesos/ConsultarLoteFactura.aspx"}
            ' Each browser is new, so no session cookie is sent and each protected page must
            ' answer with a redirect to login rather than render.
            Dim r = New Navegador(False).Abrir(pagina)
            Assert.Equal(HttpStatusCode.Found, r.StatusCode)
            Assert.Equal("/Login/Login.aspx", r.Headers.Location.OriginalString)
        Next
    End Sub

    <Fact>
    Public Sub LaPaginaDeMantenimientoSeMuestra()
        Dim n As New Navegador
        Dim r = n.Abrir("/Mantenimiento.aspx")
        ' This browser follows redirects, so OK here means the maintenance page answered directly.
        Assert.Equal(HttpStatusCode.OK, r.StatusCode)
        Assert.Contains("mantenimiento", n.Html)
    End Sub

    <Fact>
    Public Sub UnaClinicaDeRucUnoIngresaALaPaginaPrincipal()
        ' Seeds a clinic whose RUC is a single digit. The Finally removes the row even when an
        ' assertion fails, so the insert can run again.
        Valor("insert into clinica (ruc, idclinica, nombreclinica, clave, cod_proveedor_lp, vsucursal) values ('1', 9, 'Clinica Uno', 'uno', 1, '9')")
        Try
            Dim n As New Navegador
            n.Ingresar("1", "uno")
            Assert.Equal("/Login/Principal.aspx", n.Direccion.AbsolutePath)
        Finally
            Valor("delete from clinica where ruc = '1'")
        End Try
    End Sub

    <Fact>
    Public Sub SinLaCarpetaDeLogElIngresoSeMuestra()
        ' Raiz resolves to the web root the running program serves, so renaming its Log folder
        ' aside changes what that program finds.
        Dim log As String = IO.Path.Combine(Navegador.Raiz, "Archivos_Tedef", "Log")
        IO.Directory.Move(log, log & "_")
        Try
            Assert.Equal(HttpStatusCode.OK, New Navegador().Abrir("/Login/Login.aspx").StatusCode)
        Finally
            ' The folder is restored under its own name, and Login.txt in the web root is deleted
            ' after the request.
            IO.Directory.Move(log & "_", log)
            IO.File.Delete(IO.Path.Combine(Navegador.Raiz, "Login.txt"))
        End Try
    End Sub
End Class
