''' <summary>
''' Signs a user in with DataProvider.LoginUser and issues the forms authentication ticket.
''' </summary>
Public Class Login
    Inherits System.Web.UI.Page
    Protected WithEvents txtUsername As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPassword As System.Web.UI.WebControls.TextBox
    Protected WithEvents LoginButton As System.Web.UI.WebControls.Button
    Protected WithEvents lblMessage As System.Web.UI.WebControls.Label

    Private Sub LoginButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LoginButton.Click
        ' A wrong name and a wrong password both give False, so the message below cannot tell them
        ' apart. False makes the ticket cookie last only for the browser session.
        If New DataProvider().LoginUser(txtUsername.Text, txtPassword.Text) Then
            System.Web.Security.FormsAuthentication.RedirectFromLoginPage(txtUsername.Text, False)
        Else
            lblMessage.Text = "Wrong user name or password."
        End If
    End Sub
End Class
