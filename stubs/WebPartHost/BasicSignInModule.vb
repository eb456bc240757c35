' Stand-in for the host's sign-in, which is not rebuilt: the user name comes from HTTP Basic
' credentials (for example DOMAIN\jsmith) and the password is not checked.
Imports System.Security.Principal
Imports System.Text
Imports System.Web

Public Class BasicSignInModule
    Implements IHttpModule

    Public Sub Init(ByVal app As HttpApplication) Implements IHttpModule.Init
        AddHandler app.AuthenticateRequest, AddressOf SignIn
    End Sub

    Private Sub SignIn(ByVal sender As Object, ByVal e As EventArgs)
        Dim app As HttpApplication = sender
        Dim header As String = app.Request.Headers("Authorization")
        If header IsNot Nothing AndAlso header.StartsWith("Basic ") Then
            Dim name As String = Encoding.UTF8.GetString(Convert.FromBase64String(header.Substring(6))).Split(":"c)(0)
            app.Context.User = New GenericPrincipal(New GenericIdentity(name, "Basic"), New String() {})
        Else
            app.Response.StatusCode = 401
            app.Response.AddHeader("WWW-Authenticate", "Basic realm=""IRWebParts""")
            app.CompleteRequest()
        End If
    End Sub

    Public Sub Dispose() Implements IHttpModule.Dispose
    End Sub
End Class
