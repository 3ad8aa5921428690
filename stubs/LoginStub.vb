' Stand-in for the hospital system's sign-in, not the real one: a plain form at ~/Login.aspx that puts the
' user code and hospital code into the session and returns to the address it was given (ReturnUrl).
Public Class LoginStub
    Implements IHttpHandler, IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        If context.Request.HttpMethod = "POST" Then
            context.Session("UserCode") = context.Request.Form("UserCode")
            context.Session("HoCode") = context.Request.Form("HoCode")
            context.Response.Redirect(If(context.Request.QueryString("ReturnUrl"), "~/PreOperativeChecklist.aspx"))
        Else
            context.Response.Write("<html><body><h3>Sign in (stand-in)</h3><form method=""post"">" &
                                   "User code <input name=""UserCode"" /> Hospital code <input name=""HoCode"" />" &
                                   " <input type=""submit"" value=""Sign in"" /></form></body></html>")
        End If
    End Sub
End Class
