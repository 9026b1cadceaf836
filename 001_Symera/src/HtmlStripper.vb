''' <summary>
''' Takes the HTML tags out of a text, such as a link's long description.
''' </summary>
Public Class HtmlStripper
    Private Text As String

    Public Sub New(ByVal Text As String)
        Me.Text = Text
    End Sub

    Public Sub RemoveCommonTags()
        Text = System.Text.RegularExpressions.Regex.Replace(Text & "", "<[^>]*>", "")
    End Sub

    Public Overrides Function ToString() As String
        Return Text
    End Function
End Class
