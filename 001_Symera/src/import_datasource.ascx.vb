''' <summary>
''' Admin form for importing from an outside source: a type choice, an upload box, and server,
''' username, password and table fields, each in its own panel.
''' </summary>
Public Class admin_ImportDatasource
    Inherits System.Web.UI.UserControl

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents lblTitle As System.Web.UI.WebControls.Label
    Protected WithEvents ddlType As System.Web.UI.WebControls.DropDownList
    Protected WithEvents pnlDatasource As System.Web.UI.WebControls.Panel
    ''' <summary>
    ''' A browser only posts the file's content when the form is sent as multipart/form-data.
    ''' </summary>
    Protected WithEvents dsUpload As System.Web.UI.HtmlControls.HtmlInputFile
    Protected WithEvents pnlServer As System.Web.UI.WebControls.Panel
    Protected WithEvents txtServer As System.Web.UI.WebControls.TextBox
    Protected WithEvents pnlUsername As System.Web.UI.WebControls.Panel
    Protected WithEvents txtUsername As System.Web.UI.WebControls.TextBox
    Protected WithEvents pnlPassword As System.Web.UI.WebControls.Panel
    Protected WithEvents txtPassword As System.Web.UI.WebControls.TextBox
    Protected WithEvents pnlTable As System.Web.UI.WebControls.Panel
    Protected WithEvents txtTable As System.Web.UI.WebControls.TextBox
    Protected WithEvents SaveChanges As System.Web.UI.WebControls.Button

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

    End Sub

End Class
