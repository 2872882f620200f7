' Stand-in for the program's sign-in page: it signs in the user code given in the query
' (?UserCode=...) and says who is signed in. It checks no password.
Public Class Login
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs)
        If Len(Request("UserCode")) > 0 Then
            Session("UserCode") = Request("UserCode")
        End If
        If Len(Session("UserCode")) > 0 Then
            Response.Write("Signed in as " & System.Web.HttpUtility.HtmlEncode(Session("UserCode")))
        Else
            Response.Write("Nobody is signed in: open Login.aspx?UserCode=...")
        End If
    End Sub
End Class
