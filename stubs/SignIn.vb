' Stand-in for the Windows sign-in that the real site runs behind: the user name of an HTTP Basic
' Authorization header is taken as the signed-in user, with no password check.
Public Class BasicSignInModule
    Implements IHttpModule

    Public Sub Init(ByVal app As HttpApplication) Implements IHttpModule.Init
        AddHandler app.AuthenticateRequest,
            Sub()
                Dim header As String = app.Request.Headers("Authorization")
                If header Is Nothing OrElse Not header.StartsWith("Basic ") Then
                    app.Response.StatusCode = 401
                    app.Response.AddHeader("WWW-Authenticate", "Basic realm=""site""")
                    app.CompleteRequest()
                Else
                    Dim name As String = Text.Encoding.UTF8.GetString(Convert.FromBase64String(header.Substring(6))).Split(":"c)(0)
                    app.Context.User = New Security.Principal.GenericPrincipal(New Security.Principal.GenericIdentity(name), Nothing)
                End If
            End Sub
    End Sub

    Public Sub Dispose() Implements IHttpModule.Dispose
    End Sub
End Class
