''' <summary>
''' The start page: the menu and the moderation alert on every request, and the control that the
''' query string names with ctrl and task.
''' </summary>
Public Class _Default
    Inherits System.Web.UI.Page
    Protected WithEvents Top As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents Main As System.Web.UI.WebControls.PlaceHolder

    ''' <summary>
    ''' The controls are loaded in Init, so that their view state and postback events reach them.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        Top.Controls.Add(LoadControl("Menu.ascx"))
        Top.Controls.Add(LoadControl("ModerateAlerter.ascx"))
        Dim Control As String = ControlFor(Request.QueryString("ctrl"), Request.QueryString("task"))
        If Control IsNot Nothing Then Main.Controls.Add(LoadControl(Control))
    End Sub

    ''' <summary>
    ''' Binds the data-binding expressions of the loaded control's markup, such as the admin index's
    ''' links.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not IsPostBack Then Main.DataBind()
    End Sub

    ''' <summary>
    ''' The control for ctrl and task; Nothing for ctrl=main or none, which shows the menu and the
    ''' alert alone. An admin task that is not listed shows the admin index.
    ''' </summary>
    Public Shared Function ControlFor(ByVal Ctrl As String, ByVal Task As String) As String
        Select Case Ctrl
            Case "mod" : Return "Moderate.ascx"
            Case "modlink" : Return "ModerateLink.ascx"
            Case "admin"
                Select Case Task
                    Case "categories" : Return "categories.ascx"
                    Case "settings" : Return "Settings.ascx"
                    Case "edituser" : Return "EditUser.ascx"
                    Case "removelinks" : Return "RemoveLinks.ascx"
                    Case "import" : Return "import_datasource.ascx"
                    Case Else : Return "index.ascx"
                End Select
        End Select
        Return Nothing
    End Function
End Class
