' Adds, deletes and edits categories. On first load one categories dataset is bound to four
' dropdowns, one for each action's choices. Each button handler converts the selected values to
' Integer, passes them to DataProvider and removes the cache entry under the DJLINK_CATLIST key.
' It then redirects to the same URL, so the next load is a first request and all four dropdowns
' are bound again from current data.
Imports System.Web.UI.WebControls

Public Class admin_categories
    Inherits System.Web.UI.UserControl

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents txtAddCatName As System.Web.UI.WebControls.TextBox
    Protected WithEvents AddButton As System.Web.UI.WebControls.Button
    Protected WithEvents ddlAddCategories As System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddlDeleteCategories As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DeleteButton As System.Web.UI.WebControls.Button
    Protected WithEvents ddlNewSubCat As System.Web.UI.WebControls.DropDownList
    Protected WithEvents UpdateButton As System.Web.UI.WebControls.Button
    Protected WithEvents ddlEditCategory As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtNewCatName As System.Web.UI.WebControls.TextBox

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
        'Put user code to initialize the category filling here
        If Not Page.IsPostBack Then
            Dim obj As New DataProvider()
            Dim ds As DataSet = obj.GetCategories()
            ' A Home item with value 0 is appended after binding, and only to ddlAddCategories and
            ' ddlNewSubCat. It is preselected, so unless the user picks otherwise those handlers
            ' pass 0. The one instance is shared by both lists.
            Dim defItem As New ListItem("Home", 0)
            defItem.Selected = True
            ddlAddCategories.DataSource = ds
            ddlAddCategories.DataBind()
            ddlAddCategories.Items.Add(defItem)
            ddlDeleteCategories.DataSource = ds
            ddlDeleteCategories.DataBind()
            ddlEditCategory.DataSource = ds
            ddlEditCategory.DataBind()
            ddlNewSubCat.DataSource = ds
            ddlNewSubCat.DataBind()
            ddlNewSubCat.Items.Add(defItem)
        End If

    End Sub

    Private Sub AddButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles AddButton.Click
        Dim dp As New DataProvider
        ' The category name comes from the text box and the second argument is the id chosen in
        ' ddlAddCategories, 0 when Home is left selected.
        dp.AddCategory(txtAddCatName.Text, CType(ddlAddCategories.SelectedValue, Integer))
        Cache.Remove("DJLINK_CATLIST")

        Response.Redirect(Request.Url.ToString())
    End Sub

    Private Sub DeleteButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles DeleteButton.Click
        Dim dp As New DataProvider
        ' The delete list has no Home item, so only ids that came back from GetCategories can be
        ' passed here.
        dp.DeleteCategory(CType(ddlDeleteCategories.SelectedValue, Integer))
        Cache.Remove("DJLINK_CATLIST")
        Response.Redirect(Request.Url.ToString())
    End Sub

    Private Sub UpdateButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles UpdateButton.Click
        Dim dp As New DataProvider()
        ' One call takes the edited category's id, the new name and the id chosen in ddlNewSubCat,
        ' which is 0 for Home.
        dp.EditCategory(CType(ddlEditCategory.SelectedValue, Integer), txtNewCatName.Text, CType(ddlNewSubCat.SelectedValue, Integer))
        Cache.Remove("DJLINK_CATLIST")
        Response.Redirect(Request.Url.ToString())
    End Sub

End Class
