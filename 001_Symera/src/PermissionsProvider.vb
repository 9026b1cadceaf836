''' <summary>
''' Tells whether the current user may see a row of Controls/Menu.xml: the access value "all" is
''' for everyone, any other value names the role that the user must hold.
''' </summary>
Public Class PermissionsProvider
    Public Const Everyone As String = "all"

    Public Function HasPermission(ByVal Access As String) As Boolean
        Return Access = Everyone OrElse System.Web.HttpContext.Current.User.IsInRole(Access)
    End Function
End Class
