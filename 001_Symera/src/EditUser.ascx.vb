' Edits one user picked by the UserId query value. On first load it fills the name, real name and
' e-mail boxes, sets the status button text from the Active column, and binds both role lists.
' Every handler works on that same UserID through a fresh DataProvider. Saving and toggling status
' both redirect, so the next load is a first request and the bound values are rebuilt. Adding or
' removing a role stays on the postback and calls LoadRoles to rebind.
Imports System.Web
Imports System.Web.UI.WebControls

Public Class admin_EditUser
    Inherits System.Web.UI.UserControl

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents StatusButton As System.Web.UI.WebControls.Button
    Protected WithEvents txtUsername As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtRealName As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtEmail As System.Web.UI.WebControls.TextBox
    Protected WithEvents SaveChanges As System.Web.UI.WebControls.Button
    Protected WithEvents lstRoles As System.Web.UI.WebControls.ListBox
    Protected WithEvents DeleteRole As System.Web.UI.WebControls.Button
    Protected WithEvents AddRole As System.Web.UI.WebControls.Button
    Protected WithEvents ddlRoles As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtPassword As System.Web.UI.WebControls.TextBox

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
    ''' Set when the control is constructed, so each request reads the query value once and every
    ''' handler below shares it.
    ''' </summary>
    Dim UserID As Integer = HttpContext.Current.Request.QueryString("UserId")
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Fields are filled only on the first request; on a postback the boxes keep what the user
        ' typed, which SaveChanges_Click then reads.
        If Not Page.IsPostBack Then
            Dim dp As New DataProvider()
            Dim row As DataRow

            ' Takes the first row of the first table, so a user id that returns no row throws
            ' here.
            row = dp.GetUser(UserID).Tables(0).Rows(0)
            Dim userActive As Boolean = CType(row("Active"), Boolean)

            If Not userActive Then
                StatusButton.Text = "User is suspended. Activate"
            Else
                StatusButton.Text = "User is active. Suspend"
            End If

            Call LoadRoles()

            txtUsername.Text = CType(row("UserName"), String)
            txtRealName.Text = CType(row("UserRealName"), String)
            txtEmail.Text = CType(row("UserEmail"), String)
        End If
    End Sub

    ''' <summary>
    ''' Binds the dropdown to every role and the list box to this user's roles, both showing
    ''' RoleName with RoleId as the value. It is called again after each role change because
    ''' Page_Load binds only once.
    ''' </summary>
    Public Sub LoadRoles()
        Dim dp As New DataProvider()

        ddlRoles.DataTextField = "RoleName"
        ddlRoles.DataValueField = "RoleId"
        ddlRoles.DataSource = dp.GetAllRoles()
        ddlRoles.DataBind()


        lstRoles.DataTextField = "RoleName"
        lstRoles.DataValueField = "RoleId"

        lstRoles.DataSource = dp.LoadUserRoles(UserID)
        lstRoles.DataBind()

    End Sub

    Private Sub SaveChanges_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SaveChanges.Click
        Dim obj As New DataProvider()
        obj.UpdateUser(UserID, txtUsername.Text, txtRealName.Text, txtEmail.Text)
        ' A blank password box leaves the stored password as it is.
        If txtPassword.Text <> "" Then obj.ChangePassword(UserID, txtPassword.Text)

        Response.Redirect(New SettingsProvider().PreLink + "ctrl=admin&task=users")
    End Sub

    Private Sub StatusButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles StatusButton.Click
        Dim dp As New DataProvider
        Dim row As DataRow
        row = dp.GetUser(UserID).Tables(0).Rows(0)

        ' Decides from the Active flag read fresh from the database, not from the button text, and
        ' writes its opposite.
        If CType(row("Active"), Boolean) Then
            dp.ChangeUserStatus(UserID, False)
        Else
            dp.ChangeUserStatus(UserID, True)
        End If

        ' Redirecting to the same URL makes the next load a first request, so the button text is
        ' rebuilt from the new status.
        Response.Redirect(Request.Url.ToString())
    End Sub

    Private Sub DeleteRole_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles DeleteRole.Click
        Dim li As ListItem = lstRoles.SelectedItem
        Dim dp As New DataProvider()
        ' With nothing selected the handler shows a browser alert and returns before touching the
        ' data.
        If IsNothing(li) Then
            Response.Write("<script>alert('Please select a role to delete');</script>")
            Exit Sub
        End If
        Dim RoleID As Integer = CType(li.Value, Integer)
        dp.DeleteUserFromRole(UserID, RoleID)
        LoadRoles()
    End Sub

    Private Sub AddRole_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles AddRole.Click
        Dim li As ListItem = ddlRoles.SelectedItem
        Dim dp As New DataProvider()
        Dim RoleID As Integer = CType(li.Value, Integer)
        dp.InsertRoleToUser(UserID, RoleID)
        LoadRoles()
    End Sub
End Class
