' Stand-in for the product's sign-in, which is not part of this code: the query string's
' SignInUserID becomes the session's UserID once the session is acquired. Nothing else.
Imports System.Web

Public Class SignInModule
    Implements IHttpModule

    Public Sub Init(ByVal context As HttpApplication) Implements IHttpModule.Init
        AddHandler context.PostAcquireRequestState, AddressOf SignIn
    End Sub

    Private Sub SignIn(ByVal sender As Object, ByVal e As EventArgs)
        Dim Context As HttpContext = CType(sender, HttpApplication).Context
        If Context.Session IsNot Nothing AndAlso Context.Request.QueryString("SignInUserID") IsNot Nothing Then
            Context.Session("UserID") = Context.Request.QueryString("SignInUserID")
        End If
    End Sub

    Public Sub Dispose() Implements IHttpModule.Dispose
    End Sub
End Class
