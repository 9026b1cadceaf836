''' <summary>
''' A category as DataProvider reads it: its name, its id and the id of its parent (0 for a main
''' category).
''' </summary>
Public Structure LinkCategory
    Public CategoryName As String
    Public CategoryId As Integer
    Public SubCategory As Integer
End Structure

''' <summary>
''' One link of the directory.
''' </summary>
Public Structure LinkDirectoryLink
    Public LinkId As Integer
    Public LinkName As String
    Public Updated As Date
    Public ShortDescription As String
    Public Description As String
    Public Clicks As Integer
    Public Location As String
End Structure

''' <summary>
''' What djLink_sp_CreateUser answers.
''' </summary>
Public Structure RegistrationResults
    Public Success As Boolean
    Public UserExists As Boolean
    Public EmailExists As Boolean
End Structure

''' <summary>
''' What the licence server answers for an activation key.
''' </summary>
Public Structure ActivationResults
    Public Success As Boolean
    Public Registrant As String
    Public Directory As String
End Structure

''' <summary>
''' How a link opens; the values are the numbers stored in the settings table.
''' </summary>
Public Enum LinkOpenMethod
    SameWindow = 0
    NewWindow = 1
End Enum

''' <summary>
''' Where attachments are kept: 0 on disk under the upload path, 1 in the database.
''' </summary>
Public Enum FileUploadMode
    Disk = 0
    Database = 1
End Enum
