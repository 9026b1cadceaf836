' Collects a five-part key from text boxes, checks it through ActivationProvider and, if it is
' accepted, shows the returned registrant and directory and enables the confirm box and the
' removal button. Removal happens on a later postback. It goes ahead only when the confirm box is
' ticked, calls the provider again and writes a script alert. That alert names the registrant from
' the label set during verification, so it relies on the label keeping that text.
Imports System
Imports System.ComponentModel
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Public Class admin_RemoveLinks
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

    Protected WithEvents txt1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txt2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txt3 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txt4 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txt5 As System.Web.UI.WebControls.TextBox
    Protected WithEvents VerifyButton As System.Web.UI.WebControls.Button
    Protected WithEvents pnlResults As System.Web.UI.WebControls.Panel
    Protected WithEvents lblRegistrant As System.Web.UI.WebControls.Label
    Protected WithEvents lblDirectory As System.Web.UI.WebControls.Label
    Protected WithEvents chkConfirm As System.Web.UI.WebControls.CheckBox
    Protected WithEvents RemoveLinks As System.Web.UI.WebControls.Button

    Private Sub VerifyButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles VerifyButton.Click
        Dim ap As New ActivationProvider
        Dim formatStr As String = "{0}-{1}-{2}-{3}-{4}"
        Dim chkbx As CheckBox
        Dim activationStr As String
        Dim lblDir As Label, lblReg As Label
        Dim result As ActivationResults
        Dim args(4) As Object

        args(0) = txt1.Text
        args(1) = txt2.Text
        args(2) = txt3.Text
        args(3) = txt4.Text
        args(4) = txt5.Text
        ' Joins the five box values with hyphens in order, e.g. "AB", "CD", "EF", "GH", "IJ"
        ' becomes "AB-CD-EF-GH-IJ"; empty boxes still leave their hyphens.
        activationStr = String.Format(formatStr, args)

        pnlResults.Visible = True
        ' Looks up the result controls inside the panel by ID, so the IDs must match the markup.
        lblReg = CType(pnlResults.FindControl("lblRegistrant"), Label)
        lblDir = CType(pnlResults.FindControl("lblDirectory"), Label)
        chkbx = CType(pnlResults.FindControl("chkConfirm"), CheckBox)
        result = ap.Activate(activationStr)

        ' A failed key disables both the removal button and the confirm box, so removal cannot be
        ' reached until a later check succeeds.
        If result.Success Then
            lblReg.Text = result.Registrant
            lblDir.Text = result.Directory
            RemoveLinks.Enabled = True
            chkbx.Enabled = True
        Else
            lblReg.Text = "Unknown (Invalid Key)"
            lblDir.Text = "Unknown (Invalid Key)"
            RemoveLinks.Enabled = False
            chkbx.Enabled = False
        End If
    End Sub

    Private Sub RemoveLinks_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RemoveLinks.Click
        ' The tick box guards the removal; without it only a reminder alert is written.
        If chkConfirm.Checked Then
            Dim ap As New ActivationProvider

            ap.Activate()

            ' Escapes the backslash first so the backslashes added for quotes are not doubled. The
            ' quote is escaped so it cannot end the script string, e.g. O'Brien becomes O\'Brien,
            ' and "<" becomes \x3c so the name cannot close the script tag.
            Dim registrantJs As String = lblRegistrant.Text.Replace("\", "\\").Replace("'", "\'").Replace("<", "\x3c")
            Response.Write("<script>alert('Congratulations " & registrantJs & ", the link backs have been removed.');</script>")
        Else
            Response.Write("<script>alert('Please confirm your identity and link directory location');</script>")
        End If
    End Sub

End Class
