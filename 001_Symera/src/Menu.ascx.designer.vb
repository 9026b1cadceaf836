Option Strict Off
Option Explicit On

Partial Public Class Menu

    '''<summary>
    '''repTabs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents repTabs As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''MainMenu control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MainMenu As Global.SimpleTabStrip.TabStrip
End Class
