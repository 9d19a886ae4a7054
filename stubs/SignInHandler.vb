' Stand-in for the larger application's sign-in, which is not here: SignIn.axd copies the five
' session keys the print page reads (HoCode, UserCode, UserName, OutletCode, CounterCode) from the
' request into the session. It checks nothing.
Imports System.Web
Imports System.Web.SessionState

Public Class SignInHandler
    Implements IHttpHandler, IRequiresSessionState

    Private Shared ReadOnly Keys() As String = {"HoCode", "UserCode", "UserName", "OutletCode", "CounterCode"}

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        For Each key As String In Keys
            context.Session(key) = context.Request(key)
        Next
        context.Response.ContentType = "text/plain"
        context.Response.Write("Signed in as " & context.Request("UserName") & " (" & context.Request("UserCode") & ") at " & context.Request("HoCode"))
    End Sub
End Class
