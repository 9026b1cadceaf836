Imports System.Web.UI.WebControls
''' <summary>
''' Lists unmoderated links so checked rows can be approved or deleted in bulk, mailing each poster
''' when notification is enabled.
''' </summary>
Public Class Moderate
    Inherits System.Web.UI.UserControl

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        ' On a postback the grid comes back from view state with the boxes as they were checked.
        If Page.IsPostBack Then Exit Sub
        Dim DP As New DataProvider
        Dim ds As DataSet = DP.GetUnmoderatedLinks
        dgLinks.DataSource = ds
        dgLinks.DataBind()
    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub ApproveButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ApproveButton.Click
        Dim DB As New DataProvider
        For Each row As System.Web.UI.WebControls.DataGridItem In dgLinks.Items
            ' Rows made of a single cell are skipped; every other row must hold a chkAccept
            ' checkbox, or chk is Nothing.
            If row.Cells.Count <> 1 Then
                Dim chk As CheckBox = CType(row.Cells(0).FindControl("chkAccept"), CheckBox)
                If chk.Checked = True Then
                    ' DataKeys is indexed by ItemIndex, so the id matches the row as it was bound.
                    Dim LinkId As Integer = CType(dgLinks.DataKeys(row.ItemIndex), Integer)
                    DB.AcceptLink(LinkId)
                    ' And evaluates both sides, so UserStillExists runs even when notification is
                    ' off.
                    If DB.UserStillExists(LinkId) And New SettingsProvider().EnableNotify = True Then
                        'we need to send out an email to the poster of the link
                        Dim alv As New ArrayList
                        'to UserName linkmanagerurl linkname
                        alv.Add(DB.GetUsernameFromLink(LinkId))
                        ' The template values are positional: user name, directory name, link
                        ' name.
                        alv.Add(New SettingsProvider().LinkDirectoryName)
                        alv.Add(DB.GetLinkNameFromId(LinkId))
                        Dim M As New MailProvider(Me.Server.MapPath("EmailTemplates\LinkAccepted.txt"), DB.GetUserEmailFromLink(LinkId), CType(alv.ToArray(GetType(String)), String()))
                        M.SendMessage()
                    End If
                End If
            End If
        Next
        ' The "LLINKS" cache entry is dropped so the next read includes the links just accepted.
        Cache.Remove("LLINKS")
        ' Redirecting to the same URL reloads the grid without the handled rows and keeps a
        ' refresh from posting again.
        Response.Redirect(Request.Url.ToString)
    End Sub
    Public Function GetLink(ByVal Id) As Object
        Dim s As New SettingsProvider
        Return s.PreLink + "ctrl=modlink&LinkId=" & Id
    End Function

    Private Sub dgLinks_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgLinks.ItemCommand
        ' Any grid command opens the edit page for that row's link.
        Response.Redirect(GetLink(dgLinks.DataKeys(e.Item.ItemIndex)))
    End Sub

    Private Sub DeleteButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DeleteButton.Click

        Dim DB As New DataProvider
        For Each row As System.Web.UI.WebControls.DataGridItem In dgLinks.Items
            If row.Cells.Count <> 1 Then
                Dim chk As CheckBox = CType(row.Cells(0).FindControl("chkAccept"), CheckBox)
                If chk.Checked = True Then
                    Dim LinkId As Integer = CType(dgLinks.DataKeys(row.ItemIndex), Integer)
                    'check to see if we need to send an email.
                    If DB.UserStillExists(LinkId) And New SettingsProvider().EnableNotify = True Then
                        'we need to send out an email to the poster of the link
                        Dim alv As New ArrayList
                        'to UserName linkmanagerurl linkname
                        alv.Add(DB.GetUsernameFromLink(LinkId))
                        alv.Add(New SettingsProvider().LinkDirectoryName)
                        alv.Add(DB.GetLinkNameFromId(LinkId))
                        'send the mail.
                        Dim M As New MailProvider(Me.Server.MapPath("EmailTemplates/LinkDeleted.txt"), DB.GetUserEmailFromLink(LinkId), CType(alv.ToArray(GetType(String)), String()))
                        M.SendMessage()

                    End If
                    ' The link is deleted only after the mail, since the name and address lookups
                    ' above read it by this id.
                    DB.DeleteLink(LinkId)
                End If
            End If
        Next
        Response.Redirect(Request.Url.ToString)
    End Sub

    ''' <summary>
    ''' Selecting or deselecting only changes checkboxes; nothing is stored until Approve or Delete
    ''' is clicked.
    ''' </summary>
    Private Sub SelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SelectAll.Click
        For Each row As System.Web.UI.WebControls.DataGridItem In dgLinks.Items
            If row.Cells.Count <> 1 Then
                Dim chk As CheckBox = CType(row.Cells(0).FindControl("chkAccept"), CheckBox)
                chk.Checked = True
            End If
        Next
    End Sub

    Private Sub DeselectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DeselectAll.Click
        For Each row As System.Web.UI.WebControls.DataGridItem In dgLinks.Items
            If row.Cells.Count <> 1 Then
                Dim chk As CheckBox = CType(row.Cells(0).FindControl("chkAccept"), CheckBox)
                chk.Checked = False
            End If
        Next
    End Sub
End Class
