' Stand-in for the larger program's sign-in: no password, it only puts the posted HoCode into
' Session("HoCode") and sends the browser back to ReturnUrl.
Public Class SignIn
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Len(Request.Form("HoCode")) > 0 Then
            Session("HoCode") = Request.Form("HoCode")
            Response.Redirect(If(Request("ReturnUrl"), "~/src/ip_dischargerequisition.aspx"))
        End If
    End Sub
End Class
