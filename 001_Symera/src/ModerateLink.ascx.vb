Imports System.Web
Imports System.Web.UI.WebControls
''' <summary>
''' Edits a link's details and categories. Moderators return to the queue, and owners resubmit the
''' link for moderation.
''' </summary>
Public Class ModerateLink
    Inherits System.Web.UI.UserControl

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub


    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' check and see if a user is not a mod, and ownes this link.
        Dim DB As New DataProvider
        ' Non-moderators may only open links they own; anyone else is sent to the main control. A
        ' missing LinkId converts to 0.
        If Web.HttpContext.Current.User.IsInRole("mod") = False Then
            If DB.UserOwnsLink(CType(Request.QueryString("LinkId"), Integer), Web.HttpContext.Current.User.Identity.Name) = False Then
                Response.Redirect(New SettingsProvider().PreLink + "ctrl=main")
            End If
        End If
        If Page.IsPostBack = False Then
            'grab the link categories
            Dim CurrentLink As LinkDirectoryLink = DB.GetModerateLink
            lstCategories.DataSource = DB.GetLinkCategories(CurrentLink.LinkId)
            lstCategories.DataBind()
            ddlCategories.DataSource = DB.GetCategories
            ddlCategories.DataBind()

            txtLinkName.Text = CurrentLink.LinkName
            txtSDesc.Text = CurrentLink.ShortDescription
            txtLDesc.Text = CurrentLink.Description
            txtUrl.Text = CurrentLink.Location
            ' VisitLink gets a target only for absolute http or https locations. Relative paths,
            ' Nothing and other schemes such as mailto leave it empty.
            If IsWebLocation(CurrentLink.Location) Then
                VisitLink.NavigateUrl = CurrentLink.Location
            End If
            Cancel.NavigateUrl = New SettingsProvider().PreLink + "ctrl=mod"
        End If
    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Accept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Accept.Click
        ' At least one category is required before anything is saved.
        If lstCategories.Items.Count = 0 Then
            Response.Write("<script>alert('Please put this link into at least 1 category.');</script>")
            Exit Sub
        End If
        Dim DB As New DataProvider
        DB.UpdateLink(CType(Request.QueryString("LinkId"), Integer), txtLinkName.Text, txtSDesc.Text, txtLDesc.Text, txtUrl.Text)
        ' The category list replaces the stored set. AddSelected does not skip existing entries,
        ' so a category listed twice is added twice.
        DB.ClearLinkCategories(CType(Request.QueryString("LinkId"), Integer))
        For Each litem As ListItem In lstCategories.Items
            DB.AddLinkToCategory(CType(Request.QueryString("LinkId"), Integer), CType(litem.Value, Integer))
        Next
        'If they are a mod, send them back to the mod folder.
        If Web.HttpContext.Current.User.IsInRole("mod") = False Then
            ' Only non-moderators reach ModerateLink here.
            DB.ModerateLink(CType(Request.QueryString("LinkId"), Integer))
            'send them back to the home control
            Response.Redirect(New SettingsProvider().PreLink + "ctrl=main")
        Else
            'send them back to the moderator
            Response.Redirect(New SettingsProvider().PreLink + "ctrl=mod")
        End If
    End Sub

    Private Sub DeleteSelected_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DeleteSelected.Click
        If lstCategories.SelectedItem Is Nothing Then
            Response.Write("<script>alert('Please select a category to delete.');</script>")
        Else
            lstCategories.Items.Remove(lstCategories.SelectedItem)
        End If
    End Sub

    Private Sub AddSelected_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AddSelected.Click
        ' An empty category list leaves SelectedItem as Nothing, and nothing to add.
        If ddlCategories.SelectedItem Is Nothing Then Exit Sub
        Dim Name As String = ddlCategories.SelectedItem.Text
        Dim Id As Integer = CType(ddlCategories.SelectedValue, Integer)
        ' The Integer id becomes the item's string Value, which Accept_Click converts back to
        ' Integer.
        lstCategories.Items.Add(New ListItem(Name, Id))
    End Sub

    Private Shared Function IsWebLocation(ByVal location As String) As Boolean
        Dim u As Uri = Nothing
        If location Is Nothing OrElse Not Uri.TryCreate(location, UriKind.Absolute, u) Then
            Return False
        End If
        Return u.Scheme = Uri.UriSchemeHttp OrElse u.Scheme = Uri.UriSchemeHttps
    End Function
End Class
