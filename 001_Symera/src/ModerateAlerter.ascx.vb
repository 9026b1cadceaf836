Public Class ModerateAlerter
    Inherits System.Web.UI.UserControl

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub


    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'see if we need to put the alert on

        Dim DB As New DataProvider
        Dim count As Integer = DB.UnmoderatedLinks
        ' And evaluates both sides. The alert appears only for users in the "mod" role when count
        ' is above 0.
        If count > 0 And Web.HttpContext.Current.User.IsInRole("mod") = True Then
            Dim link As String = New SettingsProvider().PreLink + "ctrl=mod"
            ' For example, a count of 3 reads "There are 3 items waiting to be moderated."
            lblModerateAlert.Text = "<a href=" + link + ">There are " + count.ToString + " items waiting to be moderated.</a>"
        End If
    End Sub
End Class
