' Stand-in for the hospital system's sign-in, which is not part of this page. Served at
' /Login.aspx (web.config): given HoCode and UserName it stores them in the session and returns
' to ReturnUrl when given; without them it shows a form asking for both. It checks no password.
Public Class LoginStub
    Implements IHttpHandler, System.Web.SessionState.IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim returnUrl As String = If(context.Request("ReturnUrl"), "")
        If context.Request("HoCode") <> "" Then
            context.Session("HoCode") = context.Request("HoCode")
            context.Session("UserName") = context.Request("UserName")
            If returnUrl <> "" Then context.Response.Redirect(returnUrl)
            context.Response.Write("Signed in to " & HttpUtility.HtmlEncode(context.Request("HoCode")))
        Else
            context.Response.Write("<form method='get'>Hospital <input name='HoCode' /> User <input name='UserName' />" &
                                   "<input type='hidden' name='ReturnUrl' value='" & HttpUtility.HtmlAttributeEncode(returnUrl) & "' />" &
                                   "<input type='submit' value='Sign in' /></form>")
        End If
    End Sub

End Class
