''' <summary>
''' Tab menu built from Controls/Menu.xml, keeping only the rows whose "access" value the current
''' user has permission for.
''' </summary>
Public Class Menu
    Inherits System.Web.UI.UserControl
    Dim SelectedTab As Integer = 1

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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load


        If Not Page.IsPostBack Then
            Dim PathToXML As String = Server.MapPath("Controls/Menu.xml")
            Dim ds As New DataSet
            Dim P As New PermissionsProvider
            ds.ReadXml(PathToXML)
            Dim al As New ArrayList
            'get a list of all the rows that we need to delete.
            For Each r As DataRow In ds.Tables(0).Rows
                If P.HasPermission(r.Item("access")) = False Then
                    al.Add(r)
                End If
            Next
            ' Rows are collected first and deleted after the loop, because deleting a freshly read
            ' row removes it from Rows and would break the For Each.
            Dim rowstodelete As DataRow() = al.ToArray(GetType(DataRow))
            For i As Integer = 0 To rowstodelete.Length - 1
                rowstodelete(i).Delete()
            Next
            ' A missing TabId converts to 0 and falls back to tab 1; a non-numeric TabId throws
            ' here.
            SelectedTab = CType(Request.QueryString("TabId"), Integer)
            If SelectedTab = 0 Then
                SelectedTab = 1
            End If
            repTabs.DataSource = ds
            repTabs.DataBind()
        End If
    End Sub
    Public Function GetLink(ByVal l As String) As String
        Dim s As New SettingsProvider
        Return s.PreLink + l
    End Function
    ''' <summary>
    ''' SelectedTab is only read on first load, so on postbacks it keeps its default of 1.
    ''' </summary>
    Public Function GetClass(ByVal TabId As Integer) As String
        If TabId = SelectedTab Then
            Return "SelectedTab"
        Else
            Return "Tab"
        End If
    End Function
End Class
