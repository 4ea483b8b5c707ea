' Stand-in for the Windows sign-in that the real site runs behind: the user name of an HTTP Basic
' Authorization header is taken as the signed-in user, with no password check.
Public Class BasicSignInModule
    Implements IHttpModule

    Public Sub Init(ByVal app As HttpApplication) Implements IHttpModule.Init
        AddHandler app.AuthenticateRequest, AddressOf Authenticate
    End Sub

    Private Sub Authenticate(ByVal sender As Object, ByVal e As EventArgs)
        Dim context As HttpContext = CType(sender, HttpApplication).Context
        Dim header As String = context.Request.Headers("Authorization")
        If header Is Nothing OrElse Not header.StartsWith("Basic ") Then
            context.Response.StatusCode = 401
            context.Response.AddHeader("WWW-Authenticate", "Basic realm=""site""")
            CType(sender, HttpApplication).CompleteRequest()
            Return
        End If
        Dim credentials As String = Text.Encoding.UTF8.GetString(Convert.FromBase64String(header.Substring(6)))
        context.User = New Security.Principal.GenericPrincipal(New Security.Principal.GenericIdentity(credentials.Split(":"c)(0), "Basic"), Nothing)
    End Sub

    Public Sub Dispose() Implements IHttpModule.Dispose
    End Sub
End Class
