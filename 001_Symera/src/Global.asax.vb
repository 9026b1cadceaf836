''' <summary>
''' Gives a signed-in user the roles that DataProvider.GetUserRoles reads, so that User.IsInRole
''' answers for the controls and PermissionsProvider.
''' </summary>
Public Class GlobalApplication
    Inherits System.Web.HttpApplication

    Private Sub GlobalApplication_PostAuthenticateRequest(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PostAuthenticateRequest
        If Request.IsAuthenticated Then
            Context.User = New System.Security.Principal.GenericPrincipal(Context.User.Identity, New DataProvider().GetUserRoles())
        End If
    End Sub
End Class
