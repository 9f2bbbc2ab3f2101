' Stand-in for the product's sign-in, which is not part of this page (see README). Served by the
' site at SignIn.axd, where GenFunction.CheckSession sends a request with no signed-in user.
' Given UserCode and HoCode (the branch), it looks the user up in the users table, sets the
' session values the page reads and returns to ReturnUrl; an unknown user code is refused.
Imports System.Web.SessionState

Public Class SignInStub
    Implements IHttpHandler, IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim strUserCode As String = context.Request("UserCode")
        Dim strReturnUrl As String = If(context.Request("ReturnUrl"), "~/Assessment/PrintPreview.aspx?Page=NONE")
        If String.IsNullOrEmpty(strUserCode) Then
            context.Response.Write("<form method='get'>User code <input name='UserCode'/> Branch code <input name='HoCode'/>" &
                "<input type='hidden' name='ReturnUrl' value='" & HttpUtility.HtmlAttributeEncode(strReturnUrl) & "'/><input type='submit' value='Sign in'/></form>")
            Return
        End If
        Dim drUsers As DataRow() = New UserProfileBLL().GetDatatable().Select("[UserCode]='" & strUserCode.Replace("'", "''") & "'")
        If drUsers.Length = 0 Then
            context.Response.StatusCode = 403
            context.Response.Write("Unknown user code.")
            Return
        End If
        context.Session("UserCode") = strUserCode
        context.Session("UserName") = drUsers(0)("UserName")
        context.Session("HoCode") = context.Request("HoCode")
        context.Response.Redirect(strReturnUrl, False)
    End Sub
End Class
