''' <summary>
''' The licence check behind the link-back removal. The key is sent to the licence server named by
''' the appSettings key ActivationServer, which answers VALID, the registrant and the directory on
''' three lines, or INVALID.
''' </summary>
Public Class ActivationProvider
    Public Function Activate(ByVal Key As String) As ActivationResults
        Dim r As New ActivationResults
        Dim Server As String = System.Configuration.ConfigurationSettings.AppSettings("ActivationServer")
        Dim Answer As String() = New System.Net.WebClient().DownloadString(Server & "?key=" & Uri.EscapeDataString(Key)).Split(ControlChars.Lf)
        r.Success = Answer(0).Trim() = "VALID"
        If r.Success Then
            r.Registrant = Answer(1).Trim()
            r.Directory = Answer(2).Trim()
        End If
        Return r
    End Function

    ''' <summary>
    ''' Removes the link-backs.
    ''' </summary>
    Public Sub Activate()
        Dim DB As New DataProvider
        DB.Activate()
    End Sub
End Class
