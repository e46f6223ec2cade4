' Stand-in for the sign-in service: asks for a user ID, with no password and no user table, keeps it in
' Session("UserID") and returns to ReturnUrl. The role check of each page stays the gate.
Public Class LogonHandler
    Implements IHttpHandler, IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim returnUrl As String = context.Request("ReturnUrl")
        If returnUrl = "" Then returnUrl = "/add.aspx"
        If context.Request("UserID") <> "" Then
            context.Session("UserID") = context.Request("UserID")
            context.Response.Redirect(returnUrl)
        Else
            context.Response.Write("<!DOCTYPE html><html><head><title>Sign In</title></head><body><form method=""post"">" &
                "<input type=""hidden"" name=""ReturnUrl"" value=""" & HttpUtility.HtmlAttributeEncode(returnUrl) & """ />" &
                "User ID <input name=""UserID"" autofocus /> <input type=""submit"" value=""Sign In"" /></form></body></html>")
        End If
    End Sub

End Class
