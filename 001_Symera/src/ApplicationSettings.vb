''' <summary>
''' The application's settings, one row of djLink_tblSettings.
''' </summary>
Public Class ApplicationSettings
    ''' <summary>
    ''' Each public field is copied one by one into every SettingsProvider through reflection, so a
    ''' field added here reaches the cached settings without further copying code.
    ''' </summary>
    Public LatestLinks As Integer
    Public RecordBrowsers As Boolean
    Public LinkPageSize As Integer
    Public HotLimit As Integer
    Public Language As String
    Public LinkDirectoryName As String
    Public PreLink As String
    Public SmtpServer As String
    Public SmtpPort As Integer
    Public MailFrom As String
    Public SmtpUsername As String
    Public SmtpPassword As String
    Public EnableNotify As Boolean
    Public EnableFileUploads As Boolean
    Public UploadPath As String
    Public MaxFileSize As Integer
    Public UploadsPerLink As Integer
    ''' <summary>
    ''' Saving and reloading keeps the list in order; the settings test writes exe and com and reads
    ''' exe,com back.
    ''' </summary>
    Public BannedExtensions As String()
    Public OpenLinksIn As LinkOpenMethod
    Public LinkOld As Integer
    Public ShowClicks As Boolean
    Public FileUploadMode As FileUploadMode
End Class
