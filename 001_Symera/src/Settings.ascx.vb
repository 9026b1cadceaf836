Imports System.IO
Imports System.Configuration
Imports System.Web.UI.WebControls

''' <summary>
''' Settings page in the control panel
''' </summary>
''' <remarks>Handles all setting options exposed in the control panel</remarks>
Partial Class admin_Settings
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
        'Check whether this is a postback or not
        'If this is not a postback, load the DropDowns and Textboxes with their respective fields
        If Me.Page.IsPostBack = False Then
            'Declare a new settings provider
            Dim Settings As SettingsProvider
            Settings = New SettingsProvider
            txtLatestLinks.Text = Settings.LatestLinks
            BrowserStats.Checked = Settings.RecordBrowsers
            txtLinkPageSize.Text = Settings.LinkPageSize
            txtHotLimit.Text = Settings.HotLimit
            txtDirectoryName.Text = Settings.LinkDirectoryName
            txtLinkPrefix.Text = Settings.PreLink
            txtSmtpServer.Text = Settings.SmtpServer
            txtSmtpPort.Text = Settings.SmtpPort
            txtSmtpUsername.Text = Settings.SmtpUsername
            txtSmtpPassword.Text = Settings.SmtpPassword
            txtMailFrom.Text = Settings.MailFrom
            chkEmailNotify.Checked = Settings.EnableNotify
            chkEnableUpload.Checked = Settings.EnableFileUploads
            txtUploadPath.Text = Settings.UploadPath
            txtMaxFileSize.Text = Settings.MaxFileSize
            txtMaxLink.Text = Settings.UploadsPerLink
            ddlOpenLinksIn.SelectedValue = Settings.OpenLinksIn
            txtLinkOld.Text = Settings.LinkOld
            chkShowClicks.Checked = Settings.ShowClicks
            ddlUploadMode.SelectedValue = Settings.FileUploadMode
            ' The language list is filled only on the first request and is kept across postbacks
            ' by view state.
            LoadLanguages()

            'loop through our banned extensions and load them up in the textbox one by one
            Dim bIsFirstTime As Boolean = True
            Dim Ext As String
            For Each Ext In Settings.BannedExtensions
                ' This joins the banned extensions with commas, for example {"exe", "bat"} becomes
                ' "exe,bat", which is the form the save handler splits.
                If bIsFirstTime Then
                    txtBannedExtensions.Text = Ext
                    bIsFirstTime = False
                Else : txtBannedExtensions.Text &= "," & Ext
                End If
            Next
            ' These are the same SMTP fields that chkEmailNotify_CheckedChanged switches, and they
            ' must stay in step with it.
            If Settings.EnableNotify = False Then
                txtSmtpServer.Enabled = False
                txtSmtpPort.Enabled = False
                txtSmtpUsername.Enabled = False
                txtSmtpPassword.Enabled = False
                txtMailFrom.Enabled = False
            End If
            ' These are the same upload fields that chkEnableUpload_CheckedChanged switches.
            If Settings.EnableFileUploads = False Then
                txtUploadPath.Enabled = False
                txtMaxFileSize.Enabled = False
                txtMaxLink.Enabled = False
                txtBannedExtensions.Enabled = False
            End If
            ' This runs after the upload check, so with mode Disk the path box is enabled even when
            ' uploads are turned off.
            If CType(ddlUploadMode.SelectedValue, FileUploadMode) = FileUploadMode.Disk Then
                txtUploadPath.Enabled = True
            Else
                txtUploadPath.Enabled = False
            End If

        End If
    End Sub

    Private Sub SaveSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveSettings.Click
        'Declare a new data provider
        Dim DB As DataProvider
        Dim AppSettings As New ApplicationSettings
        DB = New DataProvider

        ' If any of these fields is not numeric, nothing is stored and the page is not redirected,
        ' so the operator keeps the typed values.
        If IsNumeric(txtLatestLinks.Text) = False Or _
        IsNumeric(txtLinkPageSize.Text) = False Or _
        IsNumeric(txtHotLimit.Text) = False Or _
        IsNumeric(txtSmtpPort.Text) = False Or _
        IsNumeric(txtMaxFileSize.Text) = False Or _
        IsNumeric(txtMaxLink.Text) = False Or _
        IsNumeric(txtLinkOld.Text) = False Then
            Response.Write("<script>alert('Data mismatch: You have entered non numeric values into either the Latest Links length field, the link page size field, smtp port field, Maximum file size field, Maximum uploads per link, link age or the Hot limit field.');</script>")
            Exit Sub
        End If
        'if the process gets this far it means the data entered is valid

        With AppSettings
            .LatestLinks = txtLatestLinks.Text
            .RecordBrowsers = BrowserStats.Checked
            .LinkPageSize = txtLinkPageSize.Text
            .HotLimit = txtHotLimit.Text
            .Language = ddlLanguages.SelectedValue
            .LinkDirectoryName = txtDirectoryName.Text
            .PreLink = txtLinkPrefix.Text
            .SmtpServer = txtSmtpServer.Text
            .SmtpPort = txtSmtpPort.Text
            .SmtpUsername = txtSmtpUsername.Text
            .SmtpPassword = txtSmtpPassword.Text
            .MailFrom = txtMailFrom.Text
            .EnableNotify = chkEmailNotify.Checked
            .EnableFileUploads = chkEnableUpload.Checked
            .UploadPath = txtUploadPath.Text
            .MaxFileSize = txtMaxFileSize.Text
            .UploadsPerLink = txtMaxLink.Text
            ' This is the reverse of the joining done on load: "exe,bat" gives {"exe", "bat"}.
            ' Spaces are kept, so "exe, bat" gives " bat".
            .BannedExtensions = (txtBannedExtensions.Text).Split(",")
            ' The list values must be numeric strings for this conversion to the enum.
            .OpenLinksIn = CType(ddlOpenLinksIn.SelectedValue, LinkOpenMethod)
            .ShowClicks = chkShowClicks.Checked
            .LinkOld = txtLinkOld.Text
            .FileUploadMode = CType(ddlUploadMode.SelectedValue, FileUploadMode)
        End With

        ' Store it in the database
        DB.ChangeSettings(AppSettings)
        ' The cached settings copy is removed only after the new values are stored, so the next
        ' read picks up the saved options.
        Cache.Remove(ConfigurationSettings.AppSettings("CacheKey"))
        ' This provider is created after the cache entry is removed, so the redirect uses the link
        ' prefix as it stands after saving.
        Dim s As New SettingsProvider
        Response.Redirect(s.PreLink + "ctrl=admin&task=index")
    End Sub

    Private Sub chkEmailNotify_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkEmailNotify.CheckedChanged
        If chkEmailNotify.Checked Then
            txtSmtpServer.Enabled = True
            txtSmtpPort.Enabled = True
            txtSmtpUsername.Enabled = True
            txtSmtpPassword.Enabled = True
            txtMailFrom.Enabled = True
        Else
            txtSmtpServer.Enabled = False
            txtSmtpPort.Enabled = False
            txtSmtpUsername.Enabled = False
            txtSmtpPassword.Enabled = False
            txtMailFrom.Enabled = False
        End If
    End Sub

    Private Sub chkEnableUpload_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkEnableUpload.CheckedChanged
        If chkEnableUpload.Checked Then
            txtUploadPath.Enabled = True
            txtMaxFileSize.Enabled = True
            txtMaxLink.Enabled = True
            txtBannedExtensions.Enabled = True
        Else
            txtUploadPath.Enabled = False
            txtMaxFileSize.Enabled = False
            txtMaxLink.Enabled = False
            txtBannedExtensions.Enabled = False
        End If
    End Sub

    Private Sub ddlUploadMode_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlUploadMode.SelectedIndexChanged
        If CType(ddlUploadMode.SelectedValue, FileUploadMode) = FileUploadMode.Disk Then
            txtUploadPath.Enabled = True
        Else
            txtUploadPath.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' loads all the language files within the languages directory into the Languages dropdownlist
    ''' </summary>
    ''' <remarks>Language files are stored in the Languages directory and are loaded in runtime</remarks>
    Private Sub LoadLanguages()
        Dim File As String
        Dim FileName As String
        ' Server.MapPath resolves "Languages" against the folder of the requested page.
        For Each File In Directory.GetFiles(Server.MapPath("Languages"))
            FileName = Path.GetFileName(File)
            ' The file name, including its extension, is both the text and the value, so the
            ' stored language must match one file name exactly.
            ddlLanguages.Items.Add(New ListItem(FileName, FileName))
        Next

        ' This has to come after the items are added, because the stored language can only be
        ' selected once it is in the list.
        ddlLanguages.SelectedValue = New SettingsProvider().Language

    End Sub
End Class
