''' <summary>
''' Guards the main page: any load without a non-empty nidusuario session value, which the login
''' sets, redirects back to the login page.
''' </summary>
Public Class Principal1
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Session("nidusuario") Is Nothing OrElse Session("nidusuario").ToString = "" Then
            Response.Redirect("~/Login/Login.aspx")
        End If
    End Sub

    Protected Sub btnTempo_Click(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub
End Class
