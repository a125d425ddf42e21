Imports System.Configuration.ConfigurationManager


Public Class Login
    Inherits System.Web.UI.Page
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim pathLog As String
        Dim pathDefaul_log As String
        ' Requires a pathLog key in appSettings; the value is only checked for existence, and a
        ' missing directory switches to the application base directory.
        pathLog = System.Configuration.ConfigurationManager.AppSettings("pathLog").ToString
        pathDefaul_log = AppDomain.CurrentDomain.BaseDirectory
        If System.IO.Directory.Exists(pathLog) = False Then
            pathLog = pathDefaul_log
            ' The StreamWriter path constructor overwrites Login.txt, so the file holds only the
            ' latest fallback note rather than a history.
            Dim Filewriter As New System.IO.StreamWriter(System.IO.Path.Combine(pathLog, "Login.txt"))
            Filewriter.WriteLine("NOTA: No existe la ruta <pathLog> indicada en el archivo <Web.config>, en su cambio se usara la carpeta <" & pathDefaul_log & ">")
            Filewriter.Close()
            Filewriter = Nothing
        End If
        ' On the first, non-postback request the user values are blanked and the session
        ' abandoned, so opening the login page ends any earlier login that Principal.aspx would
        ' accept.
        If Page.IsPostBack = False Then
            Session("nidusuario") = ""
            Session("vusuario") = ""
            Session("vruc") = ""
            Session.Abandon()
        End If

    End Sub
    Protected Sub btnAceptar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAceptar.Click
        Dim oGeneral As New LogicaTEDEF.General
        Dim vusuario As String = txtUsuario.Text
        Dim vclave As String = txtClave.Text
        Dim vconex As String = ConnectionStrings("Oracle").ConnectionString
        Dim validacion As Integer
        ' Either field containing SELECT, AND with a space beside it, FROM or WHERE, in any letter
        ' case, stops the login before the database is called; for example "STANDARD" passes,
        ' while "x AND y" is refused.
        If vclave.ToUpper.Contains("SELECT") Or vclave.ToUpper.Contains(" AND") Or vclave.ToUpper.Contains("AND ") Or vclave.ToUpper.Contains(" AND ") Or vclave.ToUpper.Contains("FROM") Or vclave.ToUpper.Contains("WHERE") Or vusuario.ToUpper.Contains("SELECT") Or vusuario.ToUpper.Contains(" AND") Or vusuario.ToUpper.Contains("AND ") Or vusuario.ToUpper.Contains(" AND ") Or vusuario.ToUpper.Contains("FROM") Or vusuario.ToUpper.Contains("WHERE") Then
            lblMensaje.Text = "El password contiene caracteres o palabras incorrectas"
            Exit Sub
        End If
        validacion = oGeneral.ValidarLogin(vusuario, vclave, vconex)
        ' ValidarLogin's result picks the path: 0 means no match, values above 1 are reported as
        ' an error, and only what remains (1, or a negative value) reaches the session setup.
        If validacion = 0 Then
            lblMensaje.Text = "Los datos ingresados son incorrectos"
            Exit Sub
        End If
        If validacion > 1 Then
            lblMensaje.Text = "Ocurrio un error con la información registrada"
            Exit Sub
        End If

        Dim dtUsuarios As DataTable
        ' Single quotes are doubled so that a quote inside either value stays within its SQL
        ' string literal; all three selected columns return ruc.
        dtUsuarios = oGeneral.ListaDatos(vconex, "select ruc nidusuario, ruc vusuario, ruc from clinica where ruc='" & vusuario.Replace("'", "''") & "'   and clave='" & vclave.Replace("'", "''") & "' ")
        ' Rows(0) needs at least one row, and an empty result raises an exception here; all three
        ' session keys end up holding the same ruc value.
        Session("nidusuario") = dtUsuarios.Rows(0).Item(0).ToString
        Session("vusuario") = dtUsuarios.Rows(0).Item(1).ToString
        Session("vruc") = dtUsuarios.Rows(0).Item(2).ToString
        ' Passing False skips ending the response, so no ThreadAbortException is raised and the
        ' rest of the page lifecycle still runs.
        Response.Redirect("~/Login/Principal.aspx", False)


    End Sub
End Class
