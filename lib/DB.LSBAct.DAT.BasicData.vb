Namespace DB.LSBAct.DAT

    Partial Public Class BasicData
        ' Without a signed-in user the request goes to the sign-in page, which sends it back afterwards.
        ' The third argument is always 1.
        Public Shared Sub CheckSession(ByVal parPage As System.Web.UI.Page, ByVal parUserName As Object, Optional ByVal parFlag As Integer = 1)
            If parUserName & "" = "" Then
                parPage.Response.Redirect("Login.aspx?ReturnUrl=" & HttpUtility.UrlEncode(parPage.Request.RawUrl), True)
            End If
        End Sub
    End Class
End Namespace
