Partial Public Class admin_Settings

    '''<summary>
    '''txtLatestLinks control.
    '''</summary>
    Protected WithEvents txtLatestLinks As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''BrowserStats control.
    '''</summary>
    Protected WithEvents BrowserStats As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''txtLinkPageSize control.
    '''</summary>
    Protected WithEvents txtLinkPageSize As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtHotLimit control.
    '''</summary>
    Protected WithEvents txtHotLimit As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtDirectoryName control.
    '''</summary>
    Protected WithEvents txtDirectoryName As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtLinkPrefix control.
    '''</summary>
    Protected WithEvents txtLinkPrefix As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''SaveSettings control.
    '''</summary>
    Protected WithEvents SaveSettings As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''txtSmtpServer control.
    '''</summary>
    Protected WithEvents txtSmtpServer As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtSmtpPort control.
    '''</summary>
    Protected WithEvents txtSmtpPort As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtSmtpUsername control.
    '''</summary>
    Protected WithEvents txtSmtpUsername As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtSmtpPassword control.
    '''</summary>
    Protected WithEvents txtSmtpPassword As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtMailFrom control.
    '''</summary>
    Protected WithEvents txtMailFrom As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''RequiredFieldValidator1 control.
    '''</summary>
    Protected WithEvents RequiredFieldValidator1 As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''RequiredFieldValidator2 control.
    '''</summary>
    Protected WithEvents RequiredFieldValidator2 As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''RequiredFieldValidator3 control.
    '''</summary>
    Protected WithEvents RequiredFieldValidator3 As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''RequiredFieldValidator5 control.
    '''</summary>
    Protected WithEvents RequiredFieldValidator5 As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''RequiredFieldValidator6 control.
    '''</summary>
    Protected WithEvents RequiredFieldValidator6 As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''RequiredFieldValidator7 control.
    '''</summary>
    Protected WithEvents RequiredFieldValidator7 As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''RequiredFieldValidator8 control.
    '''</summary>
    Protected WithEvents RequiredFieldValidator8 As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''RequiredFieldValidator11 control.
    '''</summary>
    Protected WithEvents RequiredFieldValidator11 As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''chkEmailNotify control.
    '''</summary>
    Protected WithEvents chkEmailNotify As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkEnableUpload control.
    '''</summary>
    Protected WithEvents chkEnableUpload As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''txtMaxFileSize control.
    '''</summary>
    Protected WithEvents txtMaxFileSize As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtMaxLink control.
    '''</summary>
    Protected WithEvents txtMaxLink As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtBannedExtensions control.
    '''</summary>
    Protected WithEvents txtBannedExtensions As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtUploadPath control.
    '''</summary>
    Protected WithEvents txtUploadPath As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ddlOpenLinksIn control.
    '''</summary>
    Protected WithEvents ddlOpenLinksIn As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''txtLinkOld control.
    '''</summary>
    Protected WithEvents txtLinkOld As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''chkShowClicks control.
    '''</summary>
    Protected WithEvents chkShowClicks As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''RequiredFieldValidator9 control.
    '''</summary>
    Protected WithEvents RequiredFieldValidator9 As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''RequiredFieldValidator10 control.
    '''</summary>
    Protected WithEvents RequiredFieldValidator10 As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''RequiredFieldValidator12 control.
    '''</summary>
    Protected WithEvents RequiredFieldValidator12 As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''RequiredFieldValidator13 control.
    '''</summary>
    Protected WithEvents RequiredFieldValidator13 As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''RequiredFieldValidator14 control.
    '''</summary>
    Protected WithEvents RequiredFieldValidator14 As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''ddlUploadMode control.
    '''</summary>
    Protected WithEvents ddlUploadMode As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''ddlLanguages control.
    '''</summary>
    Protected WithEvents ddlLanguages As Global.System.Web.UI.WebControls.DropDownList
End Class
