Option Explicit On

Imports System.Web
Imports System.Web.Security
Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient
Imports System

''' <summary>
''' Class used to communicate with the SQL database
''' </summary>
Public Class DataProvider

#Region "Private vars"
    Private ConnectionString As String
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Constructor for this class
    ''' </summary>
    Public Sub New()
        ConnectionString = ConfigurationSettings.AppSettings("ConnectionString")
    End Sub

#End Region

#Region "Subs & Functions"
    ''' <summary>
    ''' Get categories with a subcategory of 0. (parent)
    ''' </summary>
    ''' <returns>LinkCategory[]</returns>
    Public Function GetMainCategories() As LinkCategory()
        Dim cats As New ArrayList
        ' Main categories:
        Dim MainCategoriesCmd As New SqlDataAdapter("EXEC djLink_sp_GetMainCats", ConnectionString)

        Dim LinkDataSet As New DataSet()
        ' Fill the SqlDataAdapter
        MainCategoriesCmd.Fill(LinkDataSet)
        Dim maxIndex As Integer = LinkDataSet.Tables(0).Rows.Count - 1
        Dim current As Integer
        For current = 0 To maxIndex
            Dim c As New LinkCategory
            c.CategoryName = LinkDataSet.Tables(0).Rows(current).Item("CatName")
            c.CategoryId = LinkDataSet.Tables(0).Rows(current).Item("CatId")
            c.SubCategory = 0
            cats.Add(c)
        Next
        Return cats.ToArray(GetType(LinkCategory))
    End Function

    ''' <summary>
    ''' Check if UserId reviewed LinkId
    ''' </summary>
    ''' <param name="LinkId">Link to be checked</param>
    ''' <param name="UserId">User to be checked</param>
    ''' <returns>Boolean</returns>
    Public Function UserHasReviewedLink(ByVal UserId As Integer, ByVal LinkId As Integer) As Boolean
        Dim db As New SqlDataAdapter( _
            "SELECT ReviewId From djLink_tblReviews WHERE LinkID=" & _
            LinkId & " AND UserID=" & UserId, _
            ConnectionString)
        Dim ds As New DataSet
        db.Fill(ds)
        Return ds.Tables(0).Rows.Count > 0
    End Function

    ''' <summary>
    ''' Check if Username posted LinkId
    ''' </summary>
    ''' <param name="LinkId">Link to be checked</param>
    ''' <param name="UserName">User to be checked</param>
    ''' <returns>Boolean</returns>
    Public Function UserOwnsLink(ByVal LinkId As Integer, ByVal UserName As String) As Boolean
        Dim UserId As Integer = GetUserIdFromName(UserName)
        Dim db As New SqlDataAdapter( _
            "SELECT LinkId FROM djLink_tblLinks WHERE LinkId=" & LinkId & _
            " AND UserId=" & UserId, _
            ConnectionString)
        Dim ds As New DataSet
        db.Fill(ds)
        Return ds.Tables(0).Rows.Count = 1
    End Function

    ''' <summary>
    ''' Check if the given category has new links
    ''' </summary>
    ''' <param name="CatId">Category to be checked</param>
    ''' <returns>Boolean</returns>
    Public Function CategoryHasNewLinks(ByVal CatId As Integer) As Boolean
        Dim db As New SqlDataAdapter( _
            "exec djLink_sp_CategoryHasNewLinks " & CatId, _
            ConnectionString)
        Dim ds As New DataSet
        db.Fill(ds)
        Return ds.Tables(0).Rows(0).Item("NewLinks") > 0
    End Function

    ''' <summary>
    ''' Get categories for slaves
    ''' </summary>
    ''' <returns>DataSet</returns>
    Public Function GetAdminCategories() As DataSet
        Dim adminCatsCmd As New SqlCommand
        Dim adminCatsConn As New SqlConnection(ConnectionString)
        Dim adminCatsDb As SqlDataAdapter
        Dim adminCatsDs As DataSet

        ' Prepare the command object
        adminCatsCmd.CommandType = CommandType.StoredProcedure
        adminCatsCmd.CommandText = "djLink_sp_GetAdminCategories"
        adminCatsConn.Open()

        ' Assign the connection object to the command object
        adminCatsCmd.Connection = adminCatsConn
        ' Run the command object and store old data in DS
        adminCatsDb = New SqlDataAdapter(adminCatsCmd)

        adminCatsDs = New DataSet()
        adminCatsDb.Fill(adminCatsDs)
        adminCatsConn.Close()
        adminCatsCmd.Dispose()
        adminCatsConn.Dispose()
        Return adminCatsDs
    End Function

    ''' <summary>
    ''' get a dataset with your links
    ''' </summary>
    ''' <returns>Dataset</returns>
    Public Function GetYourLinks() As DataSet
        Dim UserId As Integer = GetUserIdFromName(HttpContext.Current.User.Identity.Name)
        Dim LinksSql As String = "SELECT *, (SELECT Count(*) FROM djLink_tblAttachments WHERE djLink_tblAttachments.LinkId = djLink_tblLinks.LinkId) As Attachments FROM djLink_tblLinks WHERE UserId = " & UserId
        Dim LinksDb As New SqlDataAdapter(LinksSql, ConnectionString)
        Dim LinksDs As New DataSet()
        LinksDb.Fill(LinksDs)
        Return LinksDs
    End Function

    ''' <summary>
    ''' Delete an attachment
    ''' </summary>
    ''' <param name="FileId">Id of the file to be deleted</param>
    Public Sub DeleteAttachment(ByVal FileId As Integer)
        Dim afDb As New SqlDataAdapter("SELECT Path FROM djLink_tblAttachments WHERE FileID=" & FileId & "; DELETE FROM djLink_tblAttachments WHERE FileId=" & FileId, ConnectionString)
        Dim afDs As New DataSet
        afDb.Fill(afDs)
        ' Delete the file from the disk:
        If Not IsDBNull(afDs.Tables(0).Rows(0).Item("Path")) Then _
        System.IO.File.Delete(afDs.Tables(0).Rows(0).Item("Path"))
    End Sub

    ''' <summary>
    ''' Get all the roles in the database
    ''' </summary>
    ''' <returns>DataSet</returns>
    Public Function GetAllRoles() As DataSet
        Dim sql As String = "SELECT * FROM djLink_tblRoles"
        Dim db As New SqlDataAdapter(sql, ConnectionString)
        Dim ds As New DataSet
        db.Fill(ds)
        Return ds
    End Function

    ''' <summary>
    ''' Get database statistics
    ''' </summary>
    ''' <returns>DataSet</returns>
    Public Function GetStats() As DataSet
        Dim stDb As New SqlDataAdapter("EXEC djLink_sp_GetStats", ConnectionString)
        Dim stDs As New DataSet()
        stDb.Fill(stDs)
        Return stDs
    End Function

    ''' <summary>
    ''' Delete a role from an user
    ''' </summary>
    ''' <param name="UserId">User Id</param>
    ''' <param name="RoleId">Role Id</param>
    Public Sub DeleteUserFromRole(ByVal UserId As Integer, ByVal RoleId As Integer)
        Dim conn As New SqlConnection( _
            ConnectionString)

        Dim cmd As New SqlCommand()
        cmd.CommandText = "DELETE FROM djLink_tblUserRoles WHERE UserId = " & UserId & " AND RoleId = " & RoleId
        conn.Open()
        cmd.Connection = conn
        cmd.ExecuteNonQuery()
        conn.Close()
        conn.Dispose()
        cmd.Dispose()
    End Sub

    ''' <summary>
    ''' Get the link name for a given link id
    ''' </summary>
    ''' <param name="LinkId">Link Id to check</param>
    ''' <returns>String</returns>
    Public Function GetLinkNameFromId(ByVal LinkId As Integer) As String
        Dim uDb As New SqlDataAdapter( _
            "SELECT LinkName From djLink_tblLinks " & _
            "WHERE djLink_tblLinks.LinkId = " & LinkId, _
            ConnectionString)

        Dim uDs As New DataSet()
        uDb.Fill(uDs)

        Return uDs.Tables(0).Rows(0).Item("LinkName")
    End Function

    ''' <summary>
    ''' Get the username for a given link
    ''' </summary>
    ''' <param name="LinkId">LinkId to check username leaving link</param>
    ''' <returns>String: user name</returns>
    Public Function GetUsernameFromLink(ByVal LinkId As Integer) As String
        Dim uDb As New SqlDataAdapter( _
            "SELECT UserRealName From djLink_tblUsers, djLink_tblLinks " & _
            "WHERE djLink_tblLinks.LinkId = " & LinkId & " And " & _
            "djLink_tblUsers.UserId = djLink_tblLinks.UserId", _
            ConnectionString)

        Dim uDs As New DataSet()
        uDb.Fill(uDs)

        Return uDs.Tables(0).Rows(0).Item("UserRealName")
    End Function

    ''' <summary>
    ''' get hotest links
    ''' </summary>
    ''' <returns>DataSet</returns>
    Public Function HotestLinks() As DataSet
        Dim hDb As New SqlDataAdapter("EXEC djLink_sp_HotestLinks", ConnectionString)
        Dim hDs As New DataSet()
        hDb.Fill(hDs)
        Return hDs
    End Function

    ''' <summary>
    ''' Check if link has attachments
    ''' </summary>
    ''' <param name="LinkId">Link to be checked</param>
    ''' <returns>Boolean</returns>
    Public Function LinkHasAttachments(ByVal LinkId As Integer) As Boolean
        Dim uDb As New SqlDataAdapter( _
            "SELECT Count(LinkId) As Attachments From djLink_tblAttachments " & _
            "Where LinkId = " & LinkId, _
            ConnectionString)

        Dim uDs As New DataSet()
        uDb.Fill(uDs)

        Return uDs.Tables(0).Rows(0).Item("Attachments") > 0
    End Function

    ''' <summary>
    ''' Get all attachments from a given link
    ''' </summary>
    ''' <param name="LinkID">Link Id</param>
    ''' <returns>DataSet</returns>
    Public Function GetLinkAttachments(ByVal LinkID As Integer) As DataSet
        Dim ads As New SqlDataAdapter( _
            "SELECT Filename, FileId, Clicks FROM djLink_tblAttachments " & _
            "WHERE LinkId = " & LinkID, _
            ConnectionString)
        Dim adsds As New DataSet()
        ads.Fill(adsds)
        Return adsds
    End Function

    ''' <summary>
    ''' Retrieve a file from the database
    ''' </summary>
    ''' <param name="FileId">File Id to check</param>
    ''' <returns>String: file name</returns>
    Public Function GetFilePath(ByVal FileId As Integer) As String
        Dim fDb As New SqlDataAdapter( _
            "SELECT Path, FileName FROM djLink_tblAttachments " & _
            "WHERE FileId = " & FileId, _
            ConnectionString)

        Dim fDs As New DataSet()
        fDb.Fill(fDs)
        ' Check if the file is on disk or in SQL server..
        Dim path As String

        If Not IsDBNull(fDs.Tables(0).Rows(0).Item("Path")) Then
            path = fDs.Tables(0).Rows(0).Item("Path")
        Else
            path = fDs.Tables(0).Rows(0).Item("FileName")
        End If
        Return path
    End Function

    ''' <summary>
    ''' Check if selected file is stored as BLOB in SQL server
    ''' </summary>
    ''' <param name="FileId">File Id to be checked</param>
    ''' <returns>Boolean</returns>
    Public Function IsSqlAttachment(ByVal FileId As Integer) As Boolean
        Dim fDb As New SqlDataAdapter( _
                "SELECT Path FROM djLink_tblAttachments " & _
                "WHERE FileId = " & FileId, _
                ConnectionString)
        Dim fDs As New DataSet()
        fDb.Fill(fDs)
        ' Check if the file is on disk or in SQL server..
        Return IsDBNull(fDs.Tables(0).Rows(0).Item("Path"))
    End Function

    ''' <summary>
    ''' Check if a user is still registered
    ''' </summary>
    ''' <param name="LinkId">Link to check</param>
    ''' <returns>Boolean</returns>
    Public Function UserStillExists(ByVal LinkId As Integer) As Boolean
        Dim uDb As New SqlDataAdapter( _
            "SELECT UserRealName From djLink_tblUsers, djLink_tblLinks " & _
            "WHERE djLink_tblLinks.LinkId = " & LinkId & " And " & _
            "djLink_tblUsers.UserId = djLink_tblLinks.UserId", _
            ConnectionString)

        Dim uDs As New DataSet()
        uDb.Fill(uDs)

        Return uDs.Tables(0).Rows.Count > 0
    End Function

    ''' <summary>
    ''' Attach file to a link (Disk)
    ''' </summary>
    ''' <param name="LinkId">Link Id</param>
    ''' <param name="Filename">File name</param>
    ''' <param name="Path">Path</param>
    Public Sub AttachFile(ByVal LinkId As Integer, ByVal Filename As String, ByVal Path As String)
        Dim asConn As New SqlConnection( _
            ConnectionString)
        Dim asCmd As New SqlCommand
        asCmd.CommandType = CommandType.StoredProcedure
        asCmd.CommandText = "djLink_sp_AttachFile"

        With asCmd.Parameters
            .Add("@LinkId", LinkId)
            .Add("@Filename", Filename)
            .Add("@Path", Path)
        End With

        asCmd.Connection = asConn
        asConn.Open()
        asCmd.ExecuteNonQuery()
        asConn.Close()
    End Sub

    ''' <summary>
    ''' Attach file to a link (SQL Server)
    ''' </summary>
    ''' <param name="LinkId">Link Id</param>
    ''' <param name="Filename">File name</param>
    ''' <param name="f">File data</param>
    Public Sub AttachFile(ByVal LinkId As Integer, ByVal Filename As String, ByVal f As HttpPostedFile)
        Dim asConn As New SqlConnection(ConnectionString)
        Dim asCmd As New SqlCommand()
        Dim fileData As Byte() = New Byte(f.ContentLength - 1) {}
        f.InputStream.Read(fileData, 0, fileData.Length)

        asCmd.CommandType = CommandType.StoredProcedure
        asCmd.CommandText = "djLink_sp_AttachSqlFile"

        With asCmd.Parameters
            .Add("@LinkId", LinkId)
            .Add("@Filename", Filename)
            .Add("@Data", fileData)
        End With

        asCmd.Connection = asConn
        asConn.Open()
        asCmd.ExecuteNonQuery()
        asConn.Close()
    End Sub

    ''' <summary>
    ''' Add one click to the attachment count
    ''' </summary>
    ''' <param name="FileId">File Id</param>
    Public Sub DownloadAttachment(ByVal FileId As Integer)
        Dim cDb As New SqlDataAdapter( _
            "UPDATE djLink_tblAttachments SET Clicks = Clicks + 1 " & _
            "WHERE FileId = " & FileId, _
            ConnectionString)
        Dim cd As New DataSet()
        cDb.Fill(cd)
    End Sub

    ''' <summary>
    ''' get a filename by FileId
    ''' </summary>
    ''' <param name="FileID">File ID to lookup</param>
    ''' <returns>Filename or empty string</returns>
    Public Function GetAttachFileName(ByVal FileID As String) As String
        Dim anDb As New SqlDataAdapter("SELECT FileName FROM djLink_tblAttachments WHERE FileID = @FileID", ConnectionString)
        anDb.SelectCommand.Parameters.Add("@FileID", FileID)
        Dim anDs As New DataSet()

        anDb.Fill(anDs)

        Return anDs.Tables(0).Rows(0).Item("FileName")
    End Function

    ''' <summary>
    ''' Get attachment count
    ''' </summary>
    ''' <param name="LinkId">Link Id to fetch attachment count for</param>
    ''' <returns>Integer: number of attachments</returns>
    Public Function GetAttachCount(ByVal LinkId As Integer) As Integer
        Dim acDb As New SqlDataAdapter( _
            "SELECT Count(LinkId) As Attachments From djLink_tblAttachments " & _
            "Where LinkId = " & LinkId, _
            ConnectionString)

        Dim acDs As New DataSet()
        acDb.Fill(acDs)

        Return acDs.Tables(0).Rows(0).Item("Attachments")
    End Function

    ''' <summary>
    ''' Get email address to send email notification
    ''' </summary>
    ''' <param name="LinkId">Link to check email address for</param>
    ''' <returns>String: Email address</returns>
    Public Function GetUserEmailFromLink(ByVal LinkId As Integer) As String
        Dim uDb As New SqlDataAdapter( _
            "SELECT UserEmail From djLink_tblUsers, djLink_tblLinks " & _
            "WHERE djLink_tblLinks.LinkId = " & LinkId & " And " & _
            "djLink_tblUsers.UserId = djLink_tblLinks.UserId", _
            ConnectionString)

        Dim uDs As New DataSet()
        uDb.Fill(uDs)

        Return uDs.Tables(0).Rows(0).Item("UserEmail")
    End Function

    ''' <summary>
    ''' Get a file from the SQL server database
    ''' </summary>
    ''' <param name="FileId">File Id to retrieve</param>
    ''' <returns>Byte()</returns>
    Public Function GetFileFromSqlDatabase(ByVal FileId As Integer) As Byte()
        Dim fileconn As New SqlConnection( _
            ConnectionString)
        Dim filecmd As New SqlCommand()
        filecmd.CommandText = "SELECT Data FROM djLink_tblAttachments WHERE FileId=" & FileId
        filecmd.Connection = fileconn
        fileconn.Open()

        ' Create a DataReader and execute the SqlCommand.
        Dim dr As SqlDataReader = filecmd.ExecuteReader()
        Dim file As Byte()

        While dr.Read()
            file = dr("Data")
        End While
        dr.Close()
        fileconn.Close()

        Return file
    End Function

    ''' <summary>
    ''' Insert a role to an user
    ''' </summary>
    ''' <param name="UserId">User Id to attach role to</param>
    ''' <param name="RoleId">Role Id to attach</param>
    Public Sub InsertRoleToUser(ByVal UserId As Integer, ByVal RoleId As Integer)
        Dim conn As New SqlConnection( _
            ConnectionString)
        Dim cmd As New SqlCommand()
        cmd.CommandText = "INSERT INTO djLink_tblUserRoles VALUES (" & UserId & ", " & RoleId & ")"
        conn.Open()
        cmd.Connection = conn
        cmd.ExecuteNonQuery()
        conn.Close()
        conn.Dispose()
        cmd.Dispose()
    End Sub

    ''' <summary>
    ''' Load the roles for the given user
    ''' </summary>
    ''' <param name="UserId">User Id to check</param>
    ''' <returns>DataSet</returns>
    Public Function LoadUserRoles(ByVal UserId As Integer) As DataSet
        Dim sql As String = "SELECT RoleName, djLink_tblRoles.RoleId FROM djLink_tblRoles, djLink_tblUserRoles " & _
                            "WHERE djLink_tblUserRoles.UserId = " & UserId & _
                            " AND djLink_tblUserRoles.RoleId = djLink_tblRoles.RoleId"
        Dim db As New SqlDataAdapter(sql, ConnectionString)
        Dim ds As New DataSet
        db.Fill(ds)
        Return ds
    End Function

    ''' <summary>
    ''' Read all the categories for a given link
    ''' </summary>
    ''' <param name="LinkId">Linkid to check</param>
    ''' <returns>DataSet</returns>
    Public Function GetLinkCategories(ByVal LinkId As Integer) As DataSet
        Dim db As New SqlDataAdapter("exec djLink_sp_GetLinkCategories " & _
                                     LinkId, ConnectionString)
        Dim ds As New DataSet
        db.Fill(ds)
        For Each dr As DataRow In ds.Tables(0).Rows()
            dr.Item("CatName") = GetQuickNavFromCat(dr.Item("CatId"))
        Next
        Return ds
    End Function

    ''' <summary>
    ''' Rate a link
    ''' </summary>
    ''' <param name="LinkId">Link Id to be rated</param>
    ''' <param name="UserId">User Id that rated the link</param>
    ''' <param name="Rating">Rate</param>
    Public Sub RateLink(ByVal LinkId As Integer, ByVal UserId As Integer, ByVal Rating As Integer)
        Dim conn As New SqlConnection( _
            ConnectionString)
        Dim cmd As New SqlCommand()
        cmd.CommandText = "INSERT INTO djLink_tblRatings VALUES (" & LinkId & ", " & Rating & ", " & UserId & ")"

        conn.Open()
        cmd.Connection = conn
        cmd.ExecuteNonQuery()
        conn.Close()
    End Sub

    ''' <summary>
    ''' Check if link system is enabled
    ''' </summary>
    ''' <returns>Boolean</returns>
    Public Function GetStatus() As Boolean
        Dim db As New SqlDataAdapter("SELECT Activated FROM djLink_tblSettings", _
                                     ConnectionString)
        Dim gs As New DataSet()
        db.Fill(gs)
        Return CType(gs.Tables(0).Rows(0).Item("Activated"), Boolean)
    End Function

    ''' <summary>
    ''' Activate the link system
    ''' </summary>
    Public Sub Activate()
        Dim seConn As New SqlConnection( _
            ConnectionString)
        Dim seCmd As New SqlCommand
        seCmd.CommandText = "UPDATE djLink_tblSettings SET Activated = 1"
        seCmd.Connection = seConn
        seConn.Open()
        seCmd.ExecuteNonQuery()
        seConn.Close()
    End Sub

    ''' <summary>
    ''' Check if user is suspended
    ''' </summary>
    ''' <returns>Boolean</returns>
    Public Function AmISuspended() As Boolean
        Dim UserId As Integer = GetUserIdFromName(HttpContext.Current.User.Identity.Name)
        Dim sp As New SqlCommand( _
            "SELECT Active From djLink_tblUsers Where UserId = @UserId", _
            New SqlConnection( _
            ConnectionString) _
        )

        sp.Parameters.Add("@UserId", UserId)
        Dim sDb As New SqlDataAdapter(sp)
        Dim usDs As New DataSet
        sDb.Fill(usDs)

        Return Not usDs.Tables(0).Rows(0).Item("Active")
    End Function

    ''' <summary>
    ''' Delete a user from the database
    ''' </summary>
    ''' <param name="UserId">User Id to be deleted</param>
    Public Sub DeleteUser(ByVal UserId As Integer)
        Dim conn As New SqlConnection( _
            ConnectionString)
        Dim duCmd As New SqlCommand
        duCmd.CommandType = CommandType.StoredProcedure
        duCmd.CommandText = "djLink_sp_DeleteUser"
        duCmd.Parameters.Add("@UserId", UserId)
        conn.Open()
        duCmd.Connection = conn
        duCmd.ExecuteNonQuery()
        conn.Close()
    End Sub

    ''' <summary>
    ''' Read all the reviews for a given link
    ''' </summary>
    ''' <returns>DataSet</returns>
    Public Function ReadReviews() As DataSet
        Dim rDb As New SqlDataAdapter( _
            "SELECT *, UserName FROM djLink_tblReviews, djLink_tblUsers " & _
            "WHERE djLink_tblUsers.UserId = djLink_tblReviews.UserId " & _
            "And LinkId = " & CInt(HttpContext.Current.Request.QueryString("LinkId")) & _
            " ORDER BY PostDate DESC", ConnectionString)

        Dim rDs As New DataSet
        rDb.Fill(rDs)

        Return rDs
    End Function

    ''' <summary>
    ''' Insert Browser capabilities into the database
    ''' </summary>
    ''' <param name="BrowserName">Name of browser</param>
    ''' <param name="Platform">Name of platform</param>
    ''' <param name="Javascript">Supports javascript</param>
    ''' <param name="Cookies">Supports cookies</param>
    ''' <param name="Crawler">Crawler</param>
    ''' <param name="VBScript">Supports VBScript</param>
    ''' <param name="Frames">Supports Frames</param>
    ''' <param name="Tables">Supports tables</param>
    Public Sub InsertBrowser(ByVal BrowserName As String, ByVal Platform As String, _
                             ByVal Javascript As Boolean, ByVal Cookies As Boolean, _
                             ByVal Crawler As Boolean, ByVal VBScript As Boolean, ByVal Frames As Boolean, _
                             ByVal Tables As Boolean)
        Dim conn As New SqlConnection(ConnectionString)
        Dim cmd As New SqlCommand

        cmd.CommandText = "djLink_sp_InsertBrowsers"
        cmd.CommandType = CommandType.StoredProcedure

        With cmd.Parameters
            .Add("@BrowserName", BrowserName)
            .Add("@Platform", Platform)
            .Add("@Javascript", Javascript)
            .Add("@Cookies", Cookies)
            .Add("@Crawler", Crawler)
            .Add("@VBScript", VBScript)
            .Add("@Frames", Frames)
            .Add("@Tables", Tables)
        End With

        conn.Open()
        cmd.Connection = conn
        cmd.ExecuteNonQuery()
        conn.Close()
    End Sub

    ''' <summary>
    ''' update the password for an user
    ''' </summary>
    ''' <param name="UserId">User Id to change password for</param>
    ''' <param name="NewPassword">NewPassword (plaintext)</param>
    Public Sub ChangePassword(ByVal UserId As Integer, ByVal NewPassword As String)
        Dim conn As New SqlConnection(ConnectionString)
        Dim cmd As New SqlCommand
        NewPassword = FormsAuthentication.HashPasswordForStoringInConfigFile(NewPassword, "md5")

        cmd.CommandText = "djLink_sp_ChangeUserPassword"
        cmd.CommandType = CommandType.StoredProcedure

        With cmd.Parameters
            .Add("@UserId", UserId)
            .Add("@NewPassword", NewPassword)
        End With

        conn.Open()
        cmd.Connection = conn
        cmd.ExecuteNonQuery()
        conn.Close()
    End Sub

    ''' <summary>
    ''' (De)activate user
    ''' </summary>
    ''' <param name="UserId">User Id to (de)activate</param>
    ''' <param name="Active">(De)activate user</param>
    Public Sub ChangeUserStatus(ByVal UserId As Integer, ByVal Active As Boolean)
        Dim conn As New SqlConnection(ConnectionString)

        Dim cmd As New SqlCommand

        cmd.CommandText = "djLink_sp_ChangeUserStatus"
        cmd.CommandType = CommandType.StoredProcedure

        With cmd.Parameters
            .Add("@UserId", UserId)
            .Add("@Active", Active)
        End With

        conn.Open()
        cmd.Connection = conn
        cmd.ExecuteNonQuery()
        conn.Close()
    End Sub

    ''' <summary>
    ''' Update an user
    ''' </summary>
    ''' <param name="UserId">User Id to update</param>
    ''' <param name="UserName">New name of the user</param>
    ''' <param name="RealName">New real name of the user</param>
    ''' <param name="Email">New email address</param>
    Public Sub UpdateUser(ByVal UserId As Integer, ByVal UserName As String, _
                          ByVal RealName As String, ByVal Email As String)
        Dim conn As New SqlConnection(ConnectionString)
        Dim cmd As New SqlCommand

        cmd.CommandText = "djLink_sp_AdminUpdateUser"
        cmd.CommandType = CommandType.StoredProcedure

        With cmd.Parameters
            .Add("@UserId", UserId)
            .Add("@Username", UserName)
            .Add("@RealName", RealName)
            .Add("@Email", Email)
        End With

        conn.Open()
        cmd.Connection = conn
        cmd.ExecuteNonQuery()
        conn.Close()
    End Sub

    ''' <summary>
    ''' Fetch user details
    ''' </summary>
    ''' <param name="UserId">User Id</param>
    ''' <returns>DataSet</returns>
    Public Function GetUser(ByVal UserId As Integer) As DataSet
        Dim db As New SqlDataAdapter("SELECT * FROM djLink_tblUsers WHERE UserId = " & UserId, ConnectionString)
        Dim ds As New DataSet
        db.Fill(ds)
        Return ds
    End Function

    ''' <summary>
    ''' Fetch browsers from the database
    ''' </summary>
    ''' <returns>DataSet</returns>
    Public Function GetBrowsers() As DataSet
        Dim db As New SqlDataAdapter("EXEC djLink_sp_GetBrowserStats", ConnectionString)
        Dim ds As New DataSet
        db.Fill(ds)
        Return ds
    End Function

    ''' <summary>
    ''' Fetch browser capabilities from the database
    ''' </summary>
    ''' <returns>DataSet</returns>
    Public Function GetBrowserCaps() As DataSet
        Dim db As New SqlDataAdapter("EXEC djLink_sp_GetBrowserCapabilities", ConnectionString)
        Dim ds As New DataSet()
        db.Fill(ds)
        Return ds
    End Function

    ''' <summary>
    ''' Retrieve information for a latest feed
    ''' </summary>
    ''' <returns>DataSet</returns>
    Public Function LatestLinksFeed() As DataSet
        Dim LatestLinksDb As New SqlDataAdapter( _
            "EXEC djLink_sp_LatestLinksRssFeed", ConnectionString)

        Dim LatestLinksDs As New DataSet()
        LatestLinksDb.Fill(LatestLinksDs)

        Return LatestLinksDs
    End Function

    ''' <summary>
    ''' Retrieve information for hotest links rss feed
    ''' </summary>
    ''' <returns>DataSet</returns>
    Public Function HotestLinksFeed() As DataSet
        Dim HotestLinksDb As New SqlDataAdapter( _
            "EXEC djLink_sp_HotestLinksRssFeed", ConnectionString)

        Dim HotestLinksDs As New DataSet()
        HotestLinksDb.Fill(HotestLinksDs)

        Return HotestLinksDs
    End Function

    ''' <summary>
    ''' Get all reported links
    ''' </summary>
    ''' <returns>DataSet</returns>
    Public Function GetReportedLinks() As DataSet
        Dim RLDb As New SqlDataAdapter("EXEC djLink_sp_GetReportedLinks", ConnectionString)
        Dim RLds As New DataSet()
        RLDb.Fill(RLds)
        Return RLds
    End Function

    ''' <summary>
    ''' Report a link
    ''' </summary>
    ''' <param name="Reason">Reason to report</param>
    ''' <param name="UserId">User Id that reports the link</param>
    ''' <param name="LinkId">Link Id to be reported</param>
    Public Sub ReportLink(ByVal Reason As String, ByVal UserId As Integer, ByVal LinkId As Integer)
        Dim conn As New SqlConnection( _
            ConnectionString)
        Dim cmd As New SqlCommand
        cmd.CommandText = "djLink_sp_ReportLink"
        cmd.CommandType = CommandType.StoredProcedure

        With cmd.Parameters
            .Add("@Reason", HttpContext.Current.Server.HtmlEncode(Reason))
            .Add("@UserId", UserId)
            .Add("@LinkId", LinkId)
        End With

        conn.Open()
        cmd.Connection = conn
        cmd.ExecuteNonQuery()
        conn.Close()
    End Sub

    ''' <summary>
    ''' Delete a report
    ''' </summary>
    ''' <param name="ReportId">Report Id</param>
    Public Sub DeleteReport(ByVal ReportId As Integer)
        Dim conn As New SqlConnection(ConnectionString)
        Dim cmd As New SqlCommand
        cmd.CommandText = "DELETE FROM djLink_tblReport WHERE ReportId = " & ReportId
        conn.Open()
        cmd.Connection = conn
        cmd.ExecuteNonQuery()
        conn.Close()
    End Sub

    ''' <summary>
    ''' Retrieve number of unmoderated links
    ''' </summary>
    ''' <returns>Integer</returns>
    Public Function UnmoderatedLinks() As Integer
        Dim ulDb As New SqlDataAdapter( _
            "SELECT Count(*) As uml " & _
            "FROM djLink_tblLinks Where Moderated = 0; " & _
            "SELECT Count(*) As rpt FROM djLink_tblReport", _
            ConnectionString)

        Dim ulDs As New DataSet()
        ulDb.Fill(ulDs)
        Dim total As Integer = ulDs.Tables(0).Rows(0).Item("uml") + _
            ulDs.Tables(1).Rows(0).Item("rpt")
        Return total
    End Function

    ''' <summary>
    ''' Get all users from the database
    ''' </summary>
    ''' <returns>DataSet</returns>
    Public Function GetUsers() As DataSet
        Dim uDb As New SqlDataAdapter( _
                "SELECT * FROM djLink_tblUsers ORDER BY Active, UserName ASC", _
                ConnectionString)
        Dim uDs As New DataSet()
        uDb.Fill(uDs)
        Return uDs
    End Function

    ''' <summary>
    ''' Moderate a link
    ''' </summary>
    ''' <param name="LinkId">Link Id to accept</param>
    Public Sub AcceptLink(ByVal LinkId As Integer)
        Dim mlConn As New SqlConnection( _
            ConnectionString)
        Dim mlCmd As New SqlCommand()

        mlCmd.CommandText = "UPDATE djLink_tblLinks SET Moderated = 1 " & _
                            "WHERE LinkId = " & LinkId

        mlConn.Open()
        mlCmd.Connection = mlConn
        mlCmd.ExecuteNonQuery()
        mlConn.Close()
    End Sub

    ''' <summary>
    ''' Moderate a link
    ''' </summary>
    ''' <param name="LinkId">Link Id to moderate</param>
    Public Sub ModerateLink(ByVal LinkId As Integer)
        Dim ulConn As New SqlConnection( _
            ConnectionString)
        Dim ulCmd As New SqlCommand()

        ulCmd.CommandText = "UPDATE djLink_tblLinks SET Moderated = 0 " & _
                            "WHERE LinkId = " & LinkId
        ulConn.Open()
        ulCmd.Connection = ulConn
        ulCmd.ExecuteNonQuery()
        ulConn.Close()
        ' Send email if enabled
        If UserStillExists(LinkId) And New SettingsProvider().EnableNotify Then
            Dim mailkeywords As New ArrayList

            mailkeywords.Add(GetUsernameFromLink(LinkId))
            mailkeywords.Add(New SettingsProvider().LinkDirectoryName)
            mailkeywords.Add(GetLinkNameFromId(LinkId))
            Dim Mp As New MailProvider( _
                HttpContext.Current.Server.MapPath("EmailTemplates\LinkModerated.txt"), _
                GetUserEmailFromLink(LinkId), _
                mailkeywords.ToArray(GetType(String)))
            Mp.SendMessage()
        End If
    End Sub

    ''' <summary>
    ''' Update a link
    ''' </summary>
    ''' <param name="LinkId">Link Id to update</param>
    ''' <param name="LinkName">New link name</param>
    ''' <param name="ShortDescription">New short description</param>
    ''' <param name="Description">New description</param>
    ''' <param name="Location">New url</param>
    Public Sub UpdateLink(ByVal LinkId As Integer, ByVal LinkName As String, _
                          ByVal ShortDescription As String, ByVal Description As String, _
                          ByVal Location As String)

        Dim ubConn As New SqlConnection(ConnectionString)
        Dim ubCmd As New SqlCommand()

        ubCmd.CommandText = "djLink_sp_UpdateLink"
        ubCmd.CommandType = CommandType.StoredProcedure

        With ubCmd.Parameters
            .Add("@LinkId", LinkId)
            .Add("@LinkName", LinkName)
            .Add("@ShortDescription", ShortDescription)
            .Add("@Description", Description)
            .Add("@Location", Location)
        End With

        ubConn.Open()
        ubCmd.Connection = ubConn
        ubCmd.ExecuteNonQuery()
        ubConn.Close()

        ' Send email if enabled
        If UserStillExists(LinkId) And New SettingsProvider().EnableNotify Then
            Dim mailkeywords As New ArrayList

            mailkeywords.Add(GetUsernameFromLink(LinkId))
            mailkeywords.Add(New SettingsProvider().LinkDirectoryName)
            mailkeywords.Add(LinkName)
            Dim Mp As New MailProvider( _
                HttpContext.Current.Server.MapPath("EmailTemplates\LinkUpdated.txt"), _
                GetUserEmailFromLink(LinkId), _
                mailkeywords.ToArray(GetType(String)))
            Mp.SendMessage()
        End If
    End Sub

    ''' <summary>
    ''' Save new settings to database
    ''' </summary>
    ''' <param name="NewSettings">New settings</param>
    Public Sub ChangeSettings(ByVal NewSettings As ApplicationSettings)
        Dim conn As New SqlConnection( _
            ConnectionString)
        Dim cmd As New SqlCommand
        cmd.Connection = conn
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "djLink_sp_ChangeSettings"

        With cmd.Parameters
            .Add("@LatestLinks", NewSettings.LatestLinks)
            .Add("@RecordBrowsers", NewSettings.RecordBrowsers)
            .Add("@LinkPageSize", NewSettings.LinkPageSize)
            .Add("@HotLimit", NewSettings.HotLimit)
            .Add("@Language", NewSettings.Language)
            .Add("@LinkDirectoryName", NewSettings.LinkDirectoryName)
            .Add("@PreLink", NewSettings.PreLink)
            .Add("@SmtpServer", NewSettings.SmtpServer)
            .Add("@SmtpPort", NewSettings.SmtpPort)
            .Add("@MailFrom", NewSettings.MailFrom)
            .Add("@SmtpUsername", NewSettings.SmtpUsername)
            .Add("@SmtpPassword", NewSettings.SmtpPassword)
            .Add("@EmailNotify", NewSettings.EnableNotify)
            .Add("@EnableFileUploads", NewSettings.EnableFileUploads)
            .Add("@UploadPath", NewSettings.UploadPath)
            .Add("@MaxFileSize", NewSettings.MaxFileSize)
            .Add("@UploadsPerLink", NewSettings.UploadsPerLink)
            .Add("@FileUploadMode", CInt(NewSettings.FileUploadMode))

            Dim banned As String
            Dim ext As String
            For Each ext In NewSettings.BannedExtensions
                If banned Is Nothing Then
                    banned = ext
                Else
                    banned &= "," & ext
                End If
            Next

            .Add("@BannedFileExtensions", banned)
            .Add("@OpenLinksIn", CInt(NewSettings.OpenLinksIn))
            .Add("@LinkOld", NewSettings.LinkOld)
            .Add("@ShowClicks", NewSettings.ShowClicks)
        End With

        conn.Open()
        cmd.ExecuteNonQuery()
        conn.Close()
    End Sub

    ''' <summary>
    ''' Get Categories from the database
    ''' </summary>
    ''' <returns>DataSet</returns>
    Public Function GetCategories() As DataSet
        Dim ds As New DataSet
        If HttpContext.Current.Cache("DJLINK_CATLIST") Is Nothing Then
            Dim category As New SqlDataAdapter( _
                "SELECT CatId, CatName FROM djLink_tblCategories", _
                ConnectionString)
            category.Fill(ds)
            For Each dr As DataRow In ds.Tables(0).Rows()
                dr.Item("CatName") = GetQuickNavFromCat(dr.Item("CatId"))
            Next
            HttpContext.Current.Cache.Add("DJLINK_CATLIST", ds, Nothing, Date.MaxValue, New TimeSpan(0, 10, 0), System.Web.Caching.CacheItemPriority.Normal, Nothing)
        Else
            ds = HttpContext.Current.Cache("DJLINK_CATLIST")
        End If
        Return ds
    End Function

    ''' <summary>
    ''' Delete a link from the database
    ''' </summary>
    ''' <param name="LinkId">Link Id to delete</param>
    Public Sub DeleteLink(ByVal LinkId As Integer)
        Dim conn As New SqlConnection( _
            ConnectionString)
        Dim cmd As New SqlCommand()

        cmd.CommandText = "DELETE FROM djLink_tblLinks WHERE LinkId = " & LinkId

        conn.Open()
        cmd.Connection = conn
        cmd.ExecuteNonQuery()
        conn.Close()
    End Sub

    ''' <summary>
    ''' Fetch unmoderated links
    ''' </summary>
    ''' <returns>DataSet</returns>
    Public Function GetUnmoderatedLinks() As DataSet
        Dim ulDb As New SqlDataAdapter("EXEC djLink_sp_GetUnmoderatedLinks", ConnectionString)
        Dim ulDs As New DataSet()
        ulDb.Fill(ulDs)
        Return ulDs
    End Function

    ''' <summary>
    ''' get the location of the link
    ''' </summary>
    ''' <returns>String</returns>
    Public Function GetLinkLocation() As String
        Dim LinkId As Integer = HttpContext.Current.Request.QueryString("LinkId")
        Dim slDB As New SqlDataAdapter("SELECT Location FROM djLink_tblLinks WHERE LinkId = " & LinkId, ConnectionString)
        Dim slDs As New DataSet
        slDB.Fill(slDs)
        Dim redirect As String
        For Each sdr As DataRow In slDs.Tables(0).Rows()
            redirect = sdr.Item("location")
        Next
        Return redirect
    End Function

    ''' <summary>
    ''' Check if user voted for this link
    ''' </summary>
    ''' <param name="LinkId">Link Id to be checked</param>
    ''' <returns>Boolean</returns>
    Public Function HasUserRatedLink(ByVal LinkId As Integer) As Boolean
        If Not HttpContext.Current.User.Identity.IsAuthenticated Then Return True
        Dim uvDb As New SqlDataAdapter("EXEC djLink_sp_HasUserRatedLink " & LinkId & ", @UserName", ConnectionString)
        uvDb.SelectCommand.Parameters.Add("@UserName", HttpContext.Current.User.Identity.Name & "")
        Dim uvDs As New DataSet
        uvDb.Fill(uvDs)
        Return uvDs.Tables(0).Rows(0).Item("Rated")
    End Function

    ''' <summary>
    ''' Get subcategories from CatId in QueryString
    ''' </summary>
    ''' <returns>LinkCategory[]</returns>
    Public Function GetSubCategories() As LinkCategory()
        Dim cats As New ArrayList
        Dim queryId As Integer = HttpContext.Current.Request.QueryString("CatId")
        Dim SubCategoryCmd As New SqlDataAdapter("EXEC djLink_sp_GetSubCats " & queryId, ConnectionString)

        Dim LinkDataSet As New DataSet()
        ' Fill the SqlDataAdapter
        SubCategoryCmd.Fill(LinkDataSet)
        Dim maxIndex As Integer = LinkDataSet.Tables(0).Rows.Count - 1
        Dim current As Integer
        For current = 0 To maxIndex
            Dim c As New LinkCategory
            c.CategoryName = LinkDataSet.Tables(0).Rows(current).Item("CatName")
            c.CategoryId = LinkDataSet.Tables(0).Rows(current).Item("CatId")
            c.SubCategory = LinkDataSet.Tables(0).Rows(current).Item("SubCatId")
            cats.Add(c)
        Next
        Return cats.ToArray(GetType(LinkCategory))
    End Function

    ''' <summary>
    ''' Load settings from database
    ''' </summary>
    ''' <returns>ApplicationSettings</returns>
    Public Function LoadSettings() As ApplicationSettings
        Dim tempSettings As New ApplicationSettings

        Dim objSettingsCmd As New SqlDataAdapter( _
                "SELECT TOP 1 * FROM djLink_tblSettings", _
                ConnectionString)

        ' Get the application settings:
        Dim LinkDataSet As New DataSet()
        ' Fill the SqlDataAdapter
        objSettingsCmd.Fill(LinkDataSet)
        For Each r As DataRow In LinkDataSet.Tables(0).Rows()
            tempSettings.LatestLinks = r.Item("LatestLinks")
            tempSettings.RecordBrowsers = r.Item("RecordBrowsers")
            tempSettings.LinkPageSize = r.Item("LinkPageSize")
            tempSettings.HotLimit = r.Item("HotLimit")
            tempSettings.Language = r.Item("Language")
            tempSettings.LinkDirectoryName = r.Item("LinkDirectoryName")
            tempSettings.PreLink = r.Item("PreLink")
            tempSettings.SmtpServer = r.Item("SmtpServer")
            tempSettings.SmtpPort = r.Item("SmtpPort")
            tempSettings.MailFrom = r.Item("MailFrom")
            If Not IsDBNull(r.Item("SmtpUsername")) Then
                tempSettings.SmtpUsername = r.Item("SmtpUsername")
            End If
            If Not IsDBNull(r.Item("SmtpPassword")) Then
                tempSettings.SmtpPassword = r.Item("SmtpPassword")
            End If

            tempSettings.EnableNotify = r.Item("EmailNotify")

            tempSettings.EnableFileUploads = r.Item("EnableFileUploads")
            tempSettings.UploadPath = r.Item("UploadPath")
            tempSettings.MaxFileSize = r.Item("MaxFileSize")
            tempSettings.UploadsPerLink = r.Item("UploadsPerLink")
            tempSettings.BannedExtensions = CStr(r.Item("BannedFileExtensions")).Split(","c)
            tempSettings.OpenLinksIn = r.Item("OpenLinksIn")

            tempSettings.LinkOld = r.Item("LinkOld")
            tempSettings.ShowClicks = r.Item("ShowClicks")

            tempSettings.FileUploadMode = r.Item("FileUploadMode")
        Next
        Return tempSettings
    End Function

    ''' <summary>
    ''' Get subcategories from CatId in QueryString
    ''' </summary>
    ''' <returns>LinkCategory[]</returns>
    ''' <param name="ParentCategorie">Category to get subcategories from</param>
    Public Function GetTopThreeSubCategories(ByVal ParentCategorie As LinkCategory) As LinkCategory()
        Dim cats As New ArrayList
        Dim SubCategoryCmd As New SqlDataAdapter("EXEC djLink_sp_GetTop3SubCategories " & ParentCategorie.CategoryId, ConnectionString)

        Dim LinkDataSet As New DataSet()
        ' Fill the SqlDataAdapter
        SubCategoryCmd.Fill(LinkDataSet)
        Dim maxIndex As Integer = LinkDataSet.Tables(0).Rows.Count - 1
        Dim current As Integer
        For current = 0 To maxIndex
            Dim c As New LinkCategory
            c.CategoryName = LinkDataSet.Tables(0).Rows(current).Item("CatName")
            c.CategoryId = LinkDataSet.Tables(0).Rows(current).Item("CatId")
            cats.Add(c)
        Next
        Return cats.ToArray(GetType(LinkCategory))
    End Function

    ''' <summary>
    ''' GetQuickNav
    ''' </summary>
    ''' <returns>DataSet</returns>
    Public Function GetQuickNav() As DataSet
        Dim catid As Integer = HttpContext.Current.Request.QueryString("CatId")
        Dim qnCmd As New SqlDataAdapter("EXEC djLink_sp_GetQuickNav " & catid, ConnectionString)

        Dim qnds As New DataSet
        qnCmd.Fill(qnds)
        Return qnds
    End Function

    ''' <summary>
    ''' GetQuickNav
    ''' </summary>
    ''' <param name="CatId">int: Category Id</param>
    ''' <returns>String</returns>
    Public Function GetQuickNavFromCat(ByVal CatId As Integer) As String
        Dim qnCmd As New SqlDataAdapter("EXEC djLink_sp_GetQuickNav " & CatId, _
                                        ConnectionString)

        Dim qnds As New DataSet
        qnCmd.Fill(qnds)
        Dim qn As String = "Home"
        For Each qndr As DataRow In qnds.Tables(0).Rows
            qn += " > " & qndr.Item("CatName")
        Next
        Return qn
    End Function

    ''' <summary>
    ''' Get number of links in a category
    ''' </summary>
    ''' <param name="c">LinkCategory instance to retrieve the number of links for</param>
    ''' <returns>Integer</returns>
    Public Function GetLinksInCategory(ByVal c As LinkCategory) As Integer
        Dim gctCmd As New SqlDataAdapter("EXEC djLink_sp_GetLinksInCategory " & c.CategoryId, ConnectionString)
        Dim gctDs As New DataSet

        gctCmd.Fill(gctDs)
        Return gctDs.Tables(0).Rows(0).Item("Sum")
    End Function

    ''' <summary>
    ''' Authenticates user
    ''' </summary>
    ''' <param name="Username">Username to check</param>
    ''' <param name="Password">Password to check</param>
    ''' <returns>boolean: authenticatiion succeeded</returns>
    Public Function LoginUser(ByVal Username As String, ByVal Password As String) As Boolean
        Dim conn As New SqlConnection( _
            ConnectionString)
        Dim cmd As New SqlCommand
        Dim hash As String = FormsAuthentication.HashPasswordForStoringInConfigFile(Password, "md5")

        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "djLink_sp_Login"

        With cmd.Parameters
            .Add("@Username", Username)
            .Add("@UserPassword", hash)
        End With

        conn.Open()
        cmd.Connection = conn
        Dim dr As SqlDataReader = cmd.ExecuteReader()
        Dim success As Boolean
        While dr.Read()
            success = dr("Success")
        End While
        conn.Close()
        dr.Close()
        Return success
    End Function

    ''' <summary>
    ''' Get a string with a list of roles for the currently loggenin User
    ''' </summary>
    ''' <returns>String Array (string[])</returns>
    Public Function GetUserRoles() As String()
        Dim conn As New SqlConnection(ConnectionString)
        Dim cmd As New SqlCommand
        Dim ar As New ArrayList

        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "djLink_sp_GetUserRoles"

        cmd.Parameters.Add("@Username", HttpContext.Current.User.Identity.Name)

        conn.Open()
        cmd.Connection = conn
        Dim dr As SqlDataReader = cmd.ExecuteReader()

        While dr.Read()
            ar.Add(dr("RoleName"))
        End While
        conn.Close()
        dr.Close()
        Return ar.ToArray(GetType(String))
    End Function

    ''' <summary>
    ''' Check if given user is admin
    ''' </summary>
    ''' <param name="UserId">UserId</param>
    ''' <returns>Integer</returns>
    Public Function GetAdmins(ByVal UserId As Integer) As Integer
        Dim coreDb As New SqlDataAdapter( _
                "SELECT * FROM djLink_tblUserRoles WHERE RoleId=1; " & _
                "SELECT RoleId FROM djLink_tblUserRoles WHERE UserId = " & UserId, _
                ConnectionString)
        Dim coreDs As New DataSet
        coreDb.Fill(coreDs)
        Dim isMasterAdmin As Boolean
        For Each dr As DataRow In coreDs.Tables(1).Rows()
            If dr.Item("RoleId") = 1 Then
                isMasterAdmin = True
                Exit For
            End If
        Next

        ' Does the current user have the master role?
        If isMasterAdmin Then
            Return coreDs.Tables(0).Rows.Count
        Else
            Return 2
        End If
    End Function

    ''' <summary>
    ''' Get Links from given category
    ''' </summary>
    ''' <param name="OrderBy">Order links by this column</param>
    ''' <param name="SortBy">asc or desc</param>
    ''' <returns>DataSet</returns>
    Public Function GetLinksFromCategory(ByVal OrderBy As String, ByVal SortBy As String) As DataSet
        Dim CatId As Integer = HttpContext.Current.Request.QueryString("CatId")

        Dim LinkDb As New SqlDataAdapter( _
            "exec djLink_sp_Getlinks " & _
            CatId.ToString() & ", @OrderBy, @SortBy", ConnectionString)
        LinkDb.SelectCommand.Parameters.Add("@OrderBy", OrderBy & "")
        LinkDb.SelectCommand.Parameters.Add("@SortBy", SortBy & "")
        Dim LinkDs As New DataSet
        LinkDb.Fill(LinkDs)
        Return LinkDs
    End Function

    ''' <summary>
    ''' Get the latest links
    ''' </summary>
    ''' <returns>DataSet</returns>
    Public Function GetLatestLinks() As DataSet
        Dim lllimit As Integer = New SettingsProvider().LatestLinks

        Dim LatestLinksCmd As New SqlDataAdapter( _
                "Select Distinct TOP (@Limit) LinkName, Updated, LinkId " & _
                "From djLink_tblLinks Where Moderated = 1 " & _
                "Order By Updated Desc", _
                ConnectionString)
        LatestLinksCmd.SelectCommand.Parameters.Add("@Limit", lllimit)

        Dim LinkDataSet As New DataSet()
        ' Fill the SqlDataAdapter
        LatestLinksCmd.Fill(LinkDataSet)
        Return LinkDataSet
    End Function

    ''' <summary>
    ''' get the category name by a given category id
    ''' </summary>
    ''' <returns>String</returns>
    Public Function GetCatNameFromId() As String
        Dim GetCatNameConn As New SqlConnection( _
            ConnectionString)
        Dim GetCatNameCmd As New SqlCommand
        GetCatNameCmd.CommandText = "Select CatName From djLink_tblCategories Where CatId = " & CInt(HttpContext.Current.Request.QueryString("CatId"))
        GetCatNameConn.Open()
        GetCatNameCmd.Connection = GetCatNameConn
        Dim GetCatNameDr As SqlDataReader = GetCatNameCmd.ExecuteReader()
        Dim CatName As String
        While GetCatNameDr.Read()
            CatName = GetCatNameDr("CatName")
        End While
        GetCatNameConn.Close()
        GetCatNameDr.Close()
        Return CatName
    End Function

    ''' <summary>
    ''' Get UserId
    ''' </summary>
    ''' <param name="Username">Username to get the Userid for</param>
    ''' <returns>Integer</returns>
    Public Function GetUserIdFromName(ByVal Username As String) As Integer
        Dim conn As New SqlConnection( _
            ConnectionString)
        Dim cmd As New SqlCommand
        Dim UserId As Integer

        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "djLink_sp_GetUserIdFromName"

        cmd.Parameters.Add("@Username", Username)

        conn.Open()
        cmd.Connection = conn
        Dim dr As SqlDataReader = cmd.ExecuteReader()

        While dr.Read()
            UserId = dr("UserId")
        End While
        conn.Close()
        dr.Close()
        Return UserId
    End Function

    ''' <summary>
    ''' Get given link from database and fetch a dataset
    ''' </summary>
    ''' <param name="LinkId">Link ID</param>
    ''' <returns>DataSet</returns>
    Public Function SelectLink(ByVal LinkId As Integer) As DataView
        Dim SelectLinkCmd As New SqlDataAdapter( _
            "EXEC djLInk_sp_GetLink " & LinkId, ConnectionString)

        Dim LinkDs As New DataSet
        SelectLinkCmd.Fill(LinkDs)
        Return LinkDs.Tables(0).DefaultView
    End Function

    ''' <summary>
    ''' Get the link from database and fetch a LinkDirectoryLink struct
    ''' </summary>
    ''' <returns>LinkDirectoryLink</returns>
    Public Function GetLink(Optional ByVal LinkId As Integer = 0) As LinkDirectoryLink
        Dim conn As New SqlConnection( _
            ConnectionString)
        Dim cmd As New SqlCommand

        'Declare the RETURN value of a function

        Dim l As New LinkDirectoryLink

        ' I can now expect the SP to handle this call by accepting an LinkId parameter.. 
        If LinkId = 0 Then
            LinkId = HttpContext.Current.Request.QueryString("LinkId")
        End If

        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "djLink_sp_GetLink"

        cmd.Parameters.Add("@LinkId", LinkId)

        conn.Open()
        cmd.Connection = conn
        Dim dr As SqlDataReader = cmd.ExecuteReader()

        While dr.Read()
            ' just cast it to our object
            l.LinkId = dr("LinkId")
            l.LinkName = dr("LinkName")
            l.Updated = CDate(dr("Updated"))
            l.ShortDescription = dr("ShortDescription")
            l.Description = dr("Description")
            l.Clicks = dr("Clicks")
            l.Location = dr("Location")
        End While
        conn.Close()
        dr.Close()

        Return l
    End Function

    ''' <summary>
    ''' Clear link from all categories
    ''' </summary>
    ''' <param name="LinkID">Link ID to clear</param>
    Public Sub ClearLinkCategories(ByVal LinkID As Integer)
        Dim cc As New SqlConnection( _
            ConnectionString)
        Dim cm As New SqlCommand( _
            "DELETE FROM djLink_tblLinkCat WHERE LinkId = " & LinkID, cc)
        cc.Open()
        cm.ExecuteNonQuery()
        cc.Close()
    End Sub

    ''' <summary>
    ''' Get link for moderation
    ''' </summary>
    ''' <returns>LinkDirectoryLink</returns>
    Public Function GetModerateLink() As LinkDirectoryLink
        Dim mlDb As New SqlDataAdapter( _
            "SELECT * FROM djLink_tblLinks WHERE LinkId = " & _
            CInt(HttpContext.Current.Request.QueryString("LinkId")), ConnectionString)

        Dim mlDs As New DataSet
        mlDb.Fill(mlDs)

        Dim l As New LinkDirectoryLink
        With mlDs.Tables(0).Rows(0)
            l.LinkId = .Item("LinkId")
            l.LinkName = .Item("LinkName")
            l.ShortDescription = .Item("ShortDescription")
            l.Description = .Item("Description")
            l.Updated = CDate(.Item("Updated"))
            l.Location = .Item("Location")
        End With
        Return l
    End Function

    ''' <summary>
    ''' Write a review
    ''' </summary>
    ''' <param name="LinkId">Link Id</param>
    ''' <param name="UserId">User Id</param>
    ''' <param name="Content">Content</param>
    ''' <param name="Title">Title</param>
    Public Sub WriteReview(ByVal LinkId As Integer, ByVal UserId As Integer, _
                           ByVal Content As String, ByVal Title As String)
        Dim conn As New SqlConnection(ConnectionString)
        Dim wrCmd As New SqlCommand()

        wrCmd.CommandType = CommandType.StoredProcedure
        wrCmd.CommandText = "djLink_sp_WriteReview"

        wrCmd.Parameters.Add("@LinkId", LinkId)
        wrCmd.Parameters.Add("@UserId", UserId)
        wrCmd.Parameters.Add("@Content", Content)
        wrCmd.Parameters.Add("@Title", Title)

        conn.Open()
        wrCmd.Connection = conn
        wrCmd.ExecuteNonQuery()
        conn.Close()
    End Sub

    ''' <summary>
    ''' Create a user and add to db
    ''' </summary>
    ''' <param name="UserName">Username</param>
    ''' <param name="UserPassword">Password</param>
    ''' <param name="UserRealName">User real name</param>
    ''' <param name="UserEmail">User Email</param>
    ''' <returns>RegistrationResults</returns>
    Public Function CreateUser(ByVal UserName As String, ByVal UserPassword As String, _
                               ByVal UserRealName As String, ByVal UserEmail As String) As RegistrationResults
        Dim conn As New SqlConnection( _
            ConnectionString)
        Dim cmd As New SqlCommand
        Dim r As New RegistrationResults

        Dim hash As String = FormsAuthentication.HashPasswordForStoringInConfigFile(UserPassword, "md5")

        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "djLink_sp_CreateUser"

        With cmd.Parameters
            .Add("@UserName", UserName)
            .Add("@UserPassword", hash)
            .Add("@UserRealName", UserRealName)
            .Add("@UserEmail", UserEmail)
        End With

        conn.Open()
        cmd.Connection = conn
        Dim dr As SqlDataReader = cmd.ExecuteReader()
        While dr.Read()
            r.Success = dr("Success")
            r.UserExists = dr("UserExists")
            r.EmailExists = dr("EmailExists")
        End While
        conn.Close()
        dr.Close()

        Return r
    End Function

    ''' <summary>
    ''' Add category to the database
    ''' </summary>
    ''' <param name="CatName">Name of the category</param>
    ''' <param name="SubCatId">ParentCategorie</param>
    Public Sub AddCategory(ByVal CatName As String, ByVal SubCatId As Integer)
        Dim conn As New SqlConnection( _
            ConnectionString)
        Dim cmd As New SqlCommand
        CatName = CatName.Replace("'", "''")
        cmd.CommandText = "INSERT INTO djLink_tblCategories VALUES('" & CatName & "', " & SubCatId.ToString() & ")"
        conn.Open()
        cmd.Connection = conn
        cmd.ExecuteNonQuery()
        conn.Close()
    End Sub

    ''' <summary>
    ''' Edit a Category
    ''' </summary>
    ''' <param name="CatId">Category Id</param>
    ''' <param name="CatName">New Category Name</param>
    ''' <param name="SubCatId">New SubCategory Id</param>
    Public Sub EditCategory(ByVal CatId As Integer, ByVal CatName As String, ByVal SubCatId As Integer)
        Dim conn As New SqlConnection( _
            ConnectionString)
        Dim cmd As New SqlCommand
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "djLink_sp_EditCategory"

        cmd.Parameters.Add("@CatId", CatId)
        cmd.Parameters.Add("@CatName", CatName)
        cmd.Parameters.Add("@NewSubCat", SubCatId)

        conn.Open()
        cmd.Connection = conn
        cmd.ExecuteNonQuery()
        conn.Close()
    End Sub

    ''' <summary>
    ''' Delete a Category
    ''' </summary>
    ''' <param name="CatId">Category Id to delete</param>
    Public Sub DeleteCategory(ByVal CatId As Integer)
        Dim conn As New SqlConnection(ConnectionString)
        Dim cmd As New SqlCommand()

        cmd.CommandText = "DELETE FROM djLink_tblCategories WHERE CatId = " & _
            CatId

        conn.Open()
        cmd.Connection = conn
        cmd.ExecuteNonQuery()
        conn.Close()
    End Sub

    ''' <summary>
    ''' GetQuickNav
    ''' </summary>
    ''' <returns>DataSet</returns>
    Public Function GetQuickNavFromLink()
        Dim qnCmd As New SqlDataAdapter( _
            "EXEC djLink_sp_GetQuickNavFromLink " & _
            CInt(HttpContext.Current.Request.QueryString("LinkId")) _
                                         , ConnectionString)
        Dim qnds As New DataSet
        qnCmd.Fill(qnds)
        Return qnds
    End Function

    ''' <summary>
    ''' Get the rating for a given link
    ''' </summary>
    ''' <param name="LinkId">Link Id to be checked</param>
    ''' <returns>Integer: Stars</returns>
    Public Function GetLinkRating(ByVal LinkId As Integer) As Integer
        Dim conn As New SqlConnection( _
            ConnectionString)
        Dim cmd As New SqlCommand
        Dim rating As Integer

        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "djLink_sp_GetLinkRating"

        cmd.Parameters.Add("@LinkId", LinkId)
        conn.Open()
        cmd.Connection = conn
        Dim dr As SqlDataReader = cmd.ExecuteReader()

        While dr.Read()
            If IsDBNull(dr("Rating")) Then
                rating = 1
            Else
                rating = dr("Rating")
            End If
        End While

        conn.Close()
        dr.Close()

        Return rating
    End Function

    ''' <summary>
    ''' Click a link
    ''' </summary>
    Public Sub ClickLink()
        Dim conn As New SqlConnection( _
            ConnectionString)
        Dim cmd As New SqlCommand
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "djLink_sp_ClickLink"
        cmd.Parameters.Add("@LinkId", CInt(HttpContext.Current.Request.QueryString("LinkId")))
        conn.Open()
        cmd.Connection = conn
        cmd.ExecuteNonQuery()
        conn.Close()
    End Sub

    ''' <summary>
    ''' Add Link to the database
    ''' </summary>
    ''' <param name="Name">Link name</param>
    ''' <param name="SDesc">Link Short Description</param>
    ''' <param name="LDesc">Link Long Desc</param>
    ''' <param name="Url">Link location</param>
    ''' <returns>int: Returns LinkId</returns>
    Public Function AddLink(ByVal Name As String, ByVal SDesc As String, ByVal LDesc As String, ByVal Url As String) As Integer
        Dim conn As New SqlConnection( _
            ConnectionString)
        Dim cmd As New SqlCommand

        Dim svr As HttpServerUtility = HttpContext.Current.Server

        Dim str As New HtmlStripper(LDesc)

        Dim LinkId As Integer
        Dim UserId As Integer = GetUserIdFromName(HttpContext.Current.User.Identity.Name)

        Name = svr.HtmlEncode(Name)
        SDesc = svr.HtmlEncode(SDesc)
        str.RemoveCommonTags()
        LDesc = str.ToString()

        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "djLink_sp_AddLink"

        With cmd.Parameters
            .Add("@LinkName", Name)
            .Add("@ShortDescription", SDesc)
            .Add("@LongDescription", LDesc)
            .Add("@Location", Url)
            .Add("@UserId", UserId)
        End With

        conn.Open()
        cmd.Connection = conn
        Dim dr As SqlDataReader = cmd.ExecuteReader()
        While dr.Read()
            LinkId = dr("LinkId")
        End While
        conn.Close()
        dr.Close()

        Return LinkId
    End Function

    ''' <summary>
    ''' Add Link To Category (Many to Many table)
    ''' </summary>
    ''' <param name="LinkId">LinkId</param>
    ''' <param name="CatID">CategoryId</param>
    Public Sub AddLinkToCategory(ByVal LinkId As Integer, ByVal CatID As Integer)
        Dim conn As New SqlConnection( _
            ConnectionString)
        Dim cmd As New SqlCommand

        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "djLink_sp_AddLinkToCategory"
        cmd.Connection = conn
        cmd.Parameters.Add("@LinkId", LinkId)
        cmd.Parameters.Add("@CatId", CatID)
        conn.Open()
        cmd.ExecuteNonQuery()
        conn.Close()
    End Sub

    ''' <summary>
    ''' Search for links
    ''' </summary>
    ''' <param name="Term">Serach Term</param>
    ''' <returns>DataSet</returns>
    Public Function SearchLinks(ByVal Term As String) As DataSet
        Dim Results As New DataSet()

        Dim sconn As New SqlConnection( _
            ConnectionString)
        Dim scmd As New SqlCommand

        scmd.CommandType = CommandType.StoredProcedure
        scmd.CommandText = "djLink_sp_SearchForLinks"
        scmd.Parameters.Add("@terms", Term)

        sconn.Open()
        scmd.Connection = sconn
        Dim sResults As New SqlDataAdapter(scmd)
        sResults.Fill(Results)
        sconn.Close()

        Return Results
    End Function

    ''' <summary>
    ''' Search for categories
    ''' </summary>
    ''' <param name="Term">Term</param>
    ''' <returns>Dataset</returns>
    Public Function SearchCategories(ByVal Term As String) As DataSet
        Dim Results As New DataSet()
        Dim row() As String

        Results.Tables.Add()
        Results.Tables(0).Columns.Add("CatId")
        Results.Tables(0).Columns.Add("CatName")

        Dim sconn As New SqlConnection( _
            ConnectionString)
        Dim scmd As New SqlCommand

        scmd.CommandType = CommandType.StoredProcedure
        scmd.CommandText = "djLink_sp_SearchForCategories"
        scmd.Parameters.Add("@Term", Term)

        sconn.Open()
        scmd.Connection = sconn
        Dim sResults As SqlDataReader = scmd.ExecuteReader()
        While sResults.Read()
            row = New String() {sResults.Item("CatId"), _
                sResults.Item("CatName")}
            Results.Tables(0).Rows.Add(row)
        End While
        sconn.Close()
        sResults.Close()
        Return Results
    End Function

#End Region

End Class
