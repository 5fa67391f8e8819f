' Sign-in stand-in (replaces the portal's login, which is not part of this program): fills the
' Session keys that the pages read for the one account named in Web.config's appSettings
' (SignIn.<key>), then sends the browser back to the page it came from.
Imports System.Configuration
Imports System.Web
Imports System.Web.SessionState

Public Class SignInStandIn
    Implements IHttpHandler, IRequiresSessionState

    Private Shared ReadOnly Keys As String() = {"Default_Year", "Default_Month", "Default_UnitNo", "Default_UnitName", "Default_UserNo", "Default_UserName",
                                                "Default_RankNo", "Default_TeamNo", "Login_UnitNo", "Login_UnitName", "Login_UserNo", "Login_UserName"}

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
        For Each k In Keys
            context.Session(k) = ConfigurationManager.AppSettings("SignIn." & k)
        Next
        Dim back = context.Request.QueryString("ReturnUrl") & ""
        If Not back.StartsWith("/") OrElse back.StartsWith("//") Then back = "./"
        context.Response.Redirect(back, False)
    End Sub
End Class
