' Sign-in stand-in. The real sign-in belongs to the larger program and is not here: this page
' only sets Session("UserCode") and Session("UserName") from its request, with no password, and
' says who is signed in. It is built into Stubs.dll beside App.dll and served by the same
' application, so the pharmacy page sees the same session.
Public Class SignIn
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Session("UserCode") = Request("UserCode")
        Session("UserName") = Request("UserName")
        Response.Write("Signed in as " & HttpUtility.HtmlEncode(Request("UserCode")))
    End Sub
End Class
