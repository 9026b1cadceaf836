Option Strict Off
Option Explicit On

Partial Public Class ModerateAlerter

    '''<summary>
    '''lblModerateAlert control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblModerateAlert As Global.System.Web.UI.WebControls.Label
End Class
