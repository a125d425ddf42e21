' Sends every request for the default page on to the login page when it loads.
Public Partial Class _Default
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Response.Redirect("~/Login/Login.aspx")
    End Sub

End Class
