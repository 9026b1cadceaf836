Public Class admin_index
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


    ''' <summary>
    ''' Builds an admin task link. For example, GetLink("users") gives PreLink &amp;
    ''' "ctrl=admin&amp;task=users", with task appended without encoding.
    ''' </summary>
    Public Function GetLink(ByVal task As String) As String
        Dim sprov As New SettingsProvider
        Return sprov.PreLink & "ctrl=admin&task=" & task
    End Function

End Class
