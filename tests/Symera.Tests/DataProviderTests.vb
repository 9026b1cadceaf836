Imports System.Data.SqlClient
Imports Symera

''' <summary>
''' DataProvider's public calls against the SQL Server stand-in and PostgreSQL, one test for each
''' purpose, then the rules they rest on.
''' </summary>
Public Class DataProviderTests
    ''' <summary>Registers the user, makes the next request theirs and returns their id.</summary>
    Private Shared Function SignIn(ByVal Name As String, Optional ByVal Query As String = "") As Integer
        Dim UserId As Integer = WebTests.NewUser(Name)
        Hosted.Request(Query, Name)
        Return UserId
    End Function

    Private Shared Function AddLink(ByVal dp As DataProvider, ByVal Name As String, ByVal CatId As Integer) As Integer
        ' The long description holds a tag, which GetLink returns stripped. The location holds an
        ' ampersand, so a test can check it comes back unchanged. Accepting the link is what lets
        ' it show in listings, latest links and search.
        Dim LinkId As Integer = dp.AddLink(Name, "short " & Name, "<b>long</b> " & Name, "http://example.org/" & Name & "?a=1&b=2")
        dp.AddLinkToCategory(LinkId, CatId)
        dp.AcceptLink(LinkId)
        Return LinkId
    End Function

    ''' <summary>
    ''' The id is found again by searching for the name. Every caller's name ends in the test's
    ''' unique suffix, so the first row found is this category. Parent 0 makes a main category.
    ''' </summary>
    Friend Shared Function AddCategory(ByVal dp As DataProvider, ByVal Name As String, ByVal Parent As Integer) As Integer
        dp.AddCategory(Name, Parent)
        Return CInt(dp.SearchCategories(Name).Tables(0).Rows(0)("CatId"))
    End Function

    ''' <summary>
    ''' Values come back in row order, so an assert can check ordering as well as content.
    ''' </summary>
    Private Shared Function Column(ByVal ds As DataSet, ByVal Name As String) As Object()
        Return ds.Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) r(Name)).ToArray()
    End Function

    <Test> Public Sub BrowseCategories()
        If Hosted.Forward() Then Return
        Dim dp As New DataProvider, n As String = Hosted.Unique()
        SignIn("browse" & n)
        Dim Main As Integer = AddCategory(dp, "Main" & n, 0)
        Dim SubCat As Integer = AddCategory(dp, "Sub" & n, Main)
        ' The link is filed under the subcategory only, so it reaches the main category only
        ' through its child.
        Dim LinkId As Integer = AddLink(dp, "Link" & n, SubCat)

        Assert.That(dp.GetMainCategories().Select(Function(c) c.CategoryName), Has.Member("Main" & n))
        ' From here the category comes from the CatId in the current request's query rather than
        ' from an argument.
        Hosted.Request("CatId=" & Main)
        Dim Subs As LinkCategory() = dp.GetSubCategories()
        Assert.AreEqual({"Sub" & n}, Subs.Select(Function(c) c.CategoryName).ToArray())
        Assert.AreEqual(Main, Subs(0).SubCategory)
        Assert.AreEqual(SubCat, dp.GetTopThreeSubCategories(New LinkCategory With {.CategoryId = Main})(0).CategoryId)
        Assert.AreEqual(1, dp.GetLinksInCategory(New LinkCategory With {.CategoryId = Main}), "links below count too")
        Assert.AreEqual("Main" & n, dp.GetCatNameFromId())
        ' The list of admin categories holds the new subcategory but not its parent.
        Assert.That(Column(dp.GetAdminCategories(), "CatId"), Has.Member(SubCat).And.No.Member(Main))

        ' Quick navigation runs from the top down: Main then Sub, as rows, as a Home path and as
        ' ids found from the link.
        Hosted.Request("CatId=" & SubCat & "&LinkId=" & LinkId)
        Assert.AreEqual({"Main" & n, "Sub" & n}, Column(dp.GetQuickNav(), "CatName"))
        Assert.AreEqual("Home > Main" & n & " > Sub" & n, dp.GetQuickNavFromCat(SubCat))
        Assert.AreEqual({Main, SubCat}, Column(dp.GetQuickNavFromLink(), "CatId"))
        ' Only the category that holds the new link counts as having new links, not its parent.
        Assert.IsTrue(dp.CategoryHasNewLinks(SubCat))
        Assert.IsFalse(dp.CategoryHasNewLinks(Main))
        Assert.AreEqual({LinkId}, Column(dp.GetLinksFromCategory("LinkName", "asc"), "LinkId"))
        ' The category list is removed from the cache first, so GetCategories rebuilds it and
        ' includes the categories made above.
        HttpRuntime.Cache.Remove("DJLINK_CATLIST")
        Assert.That(Column(dp.GetCategories(), "CatName"), Has.Member("Home > Main" & n & " > Sub" & n))
    End Sub

    <Test> Public Sub Links()
        If Hosted.Forward() Then Return
        Dim dp As New DataProvider, n As String = Hosted.Unique()
        SignIn("links" & n)
        Dim Cat As Integer = AddCategory(dp, "Links" & n, 0)
        Dim A As Integer = AddLink(dp, "A" & n, Cat), B As Integer = AddLink(dp, "B" & n, Cat)
        ' This link is neither accepted nor filed, so it stays out of listings but counts among
        ' the user's own links.
        Dim Waiting As Integer = dp.AddLink("C" & n, "short", "long", "http://example.org/c")

        Dim l As LinkDirectoryLink = dp.GetLink(A)
        ' Description returns as long plus the name, without the tag that AddLink put in it.
        Assert.AreEqual({"A" & n, "short A" & n, "long A" & n, "http://example.org/A" & n & "?a=1&b=2"}, {l.LinkName, l.ShortDescription, l.Description, l.Location})
        ' The request names B and the category, and it runs as the owner. The calls without
        ' arguments below act on B.
        Hosted.Request("LinkId=" & B & "&CatId=" & Cat, "links" & n)
        dp.ClickLink()
        dp.ClickLink()
        Assert.AreEqual(2, dp.GetLink().Clicks)
        Assert.AreEqual("http://example.org/B" & n & "?a=1&b=2", dp.GetLinkLocation())
        Assert.AreEqual("B" & n, dp.GetModerateLink().LinkName)
        Assert.AreEqual("B" & n, dp.SelectLink(B)(0)("LinkName"))
        ' B has two clicks and A none, so descending by clicks puts B first. Ascending by name
        ' gives A, B.
        Assert.AreEqual({B, A}, Column(dp.GetLinksFromCategory("Clicks", "desc"), "LinkId"))
        Assert.AreEqual({A, B}, Column(dp.GetLinksFromCategory("LinkName", "asc"), "LinkId"))
        Assert.That(Column(dp.HotestLinks(), "LinkId"), Has.Member(B))
        Assert.That(Column(dp.GetLatestLinks(), "LinkName"), Has.Member("A" & n).And.No.Member("C" & n))
        ' The count is three: A, B and the waiting link, all added by this user.
        Assert.AreEqual(3, dp.GetYourLinks().Tables(0).Rows.Count)
        Assert.IsTrue(dp.UserOwnsLink(A, "links" & n))
        Assert.IsFalse(dp.UserOwnsLink(A, "admin"))
        ' The owner's real name is the one given when the account was made, Real followed by the
        ' user name.
        Assert.AreEqual("Real links" & n, dp.GetUsernameFromLink(A))
        Assert.AreEqual("links" & n & "@example.org", dp.GetUserEmailFromLink(A))

        ' A link in no category, waiting for moderation until accepted.
        Assert.AreEqual(0, dp.GetLinkCategories(Waiting).Tables(0).Rows.Count)
        Assert.That(Column(dp.GetUnmoderatedLinks(), "LinkId"), Has.Member(Waiting))
        ' Editing an accepted link and then moderating it returns it to the moderation queue.
        dp.UpdateLink(A, "A2" & n, "s", "d", "http://example.org/a2")
        dp.ModerateLink(A)
        Assert.That(Column(dp.GetUnmoderatedLinks(), "LinkId"), Has.Member(A))
        dp.ClearLinkCategories(B)
        Assert.AreEqual(0, dp.GetLinkCategories(B).Tables(0).Rows.Count)
        dp.DeleteLink(A)
        Assert.IsFalse(dp.UserStillExists(A))
    End Sub

    <Test> Public Sub SortColumnIsCheckedNotSpliced()
        If Hosted.Forward() Then Return
        Dim dp As New DataProvider, n As String = Hosted.Unique()
        SignIn("sort" & n)
        Dim Cat As Integer = AddCategory(dp, "Sort" & n, 0)
        Dim A As Integer = AddLink(dp, "A" & n, Cat), B As Integer = AddLink(dp, "B" & n, Cat)
        Hosted.Request("CatId=" & Cat)
        ' The direction is accepted in capitals too.
        Assert.AreEqual({B, A}, Column(dp.GetLinksFromCategory("LinkName", "DESC"), "LinkId"))
        ' Sort text that carries extra SQL is not used as given. The order comes back A before B,
        ' the opposite of descending by name, and the count below still finds both links.
        Assert.AreEqual({A, B}, Column(dp.GetLinksFromCategory("LinkName; DELETE FROM djLink_tblLinks", "desc; --"), "LinkId"))
        Assert.AreEqual(2, dp.GetLinksInCategory(New LinkCategory With {.CategoryId = Cat}))
    End Sub

    <Test> Public Sub Search()
        If Hosted.Forward() Then Return
        Dim dp As New DataProvider, n As String = Hosted.Unique()
        SignIn("search" & n)
        Dim Cat As Integer = AddCategory(dp, "Found" & n, 0)
        Dim LinkId As Integer = AddLink(dp, "Found" & n, Cat)
        dp.AddLink("Found waiting " & n, "s", "d", "http://example.org/w")
        ' A lower-case query finds the capitalised name, so the search ignores case. The
        ' unaccepted link is not returned.
        Assert.AreEqual({LinkId}, Column(dp.SearchLinks("found" & n), "LinkId"))
        Assert.AreEqual({"Found" & n}, Column(dp.SearchCategories("found" & n), "CatName"))
        Assert.AreEqual(0, dp.SearchLinks("nothing" & n).Tables(0).Rows.Count)
    End Sub

    <Test> Public Sub Attachments()
        If Hosted.Forward() Then Return
        Dim dp As New DataProvider, n As String = Hosted.Unique()
        SignIn("attach" & n)
        Dim LinkId As Integer = AddLink(dp, "Attach" & n, AddCategory(dp, "Attach" & n, 0))

        ' On disk: the database keeps the path, and deleting removes the file.
        Dim OnDisk As String = IO.Path.GetTempFileName()
        ' Given a path, the attachment is kept on disk, and the database holds that path.
        dp.AttachFile(LinkId, "disk.txt", OnDisk)
        Dim DiskId As Integer = CInt(Column(dp.GetLinkAttachments(LinkId), "FileId")(0))
        Assert.IsFalse(dp.IsSqlAttachment(DiskId))
        Assert.AreEqual(OnDisk, dp.GetFilePath(DiskId))
        Assert.AreEqual("disk.txt", dp.GetAttachFileName(DiskId.ToString()))
        ' Each download adds one click to the attachment's count.
        dp.DownloadAttachment(DiskId)
        Assert.AreEqual({1}, Column(dp.GetLinkAttachments(LinkId), "Clicks"))

        ' In the database: the bytes themselves, larger than one TDS packet.
        Dim Data(9000) As Byte
        Call New Random(1).NextBytes(Data)
        ' HttpPostedFile has no public constructor, so the first non-public instance constructor
        ' is invoked. It is given name, content type, stream, offset 0 and length, in that order.
        Dim Ctor As Reflection.ConstructorInfo = GetType(HttpPostedFile).GetConstructors(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)(0)
        Dim Posted As HttpPostedFile = Ctor.Invoke(New Object() {"db.bin", "application/octet-stream", New IO.MemoryStream(Data), 0L, CLng(Data.Length)})
        dp.AttachFile(LinkId, "db.bin", Posted)
        Assert.AreEqual(2, dp.GetAttachCount(LinkId))
        Assert.IsTrue(dp.LinkHasAttachments(LinkId))
        ' The row is picked by file name, since the order of attachments is not relied on.
        Dim DbId As Integer = CInt(dp.GetLinkAttachments(LinkId).Tables(0).Select("Filename = 'db.bin'")(0)("FileId"))
        Assert.IsTrue(dp.IsSqlAttachment(DbId))
        ' For an attachment held in the database, GetFilePath answers the file name alone.
        Assert.AreEqual("db.bin", dp.GetFilePath(DbId))
        Assert.AreEqual(Data, dp.GetFileFromSqlDatabase(DbId))

        dp.DeleteAttachment(DiskId)
        ' Deleting a disk attachment also removes its file.
        Assert.IsFalse(IO.File.Exists(OnDisk))
        dp.DeleteAttachment(DbId)
        Assert.IsFalse(dp.LinkHasAttachments(LinkId))
    End Sub

    <Test> Public Sub ReviewsAndRatings()
        If Hosted.Forward() Then Return
        Dim dp As New DataProvider, n As String = Hosted.Unique()
        Dim UserId As Integer = SignIn("review" & n)
        Dim LinkId As Integer = AddLink(dp, "Review" & n, AddCategory(dp, "Review" & n, 0))
        Assert.AreEqual(1, dp.GetLinkRating(LinkId), "an unrated link shows one star")
        Assert.IsFalse(dp.HasUserRatedLink(LinkId))
        Assert.IsFalse(dp.UserHasReviewedLink(UserId, LinkId))

        dp.WriteReview(LinkId, UserId, "Worth a visit", "Good")
        ' The user rates 4 and admin rates 2, and the link's rating is their mean, 3.
        dp.RateLink(LinkId, UserId, 4)
        dp.RateLink(LinkId, dp.GetUserIdFromName("admin"), 2)
        Assert.AreEqual(3, dp.GetLinkRating(LinkId))
        Assert.IsTrue(dp.HasUserRatedLink(LinkId))
        Assert.IsTrue(dp.UserHasReviewedLink(UserId, LinkId))
        ' No user is passed, so this request is anonymous.
        Hosted.Request("LinkId=" & LinkId)
        Assert.IsTrue(dp.HasUserRatedLink(LinkId), "an anonymous visitor may not rate")
        Dim Review As DataRow = dp.ReadReviews().Tables(0).Rows(0)
        ' WriteReview takes the content before the title, which is why Good comes back as the
        ' title.
        Assert.AreEqual({"Good", "Worth a visit", "review" & n}, {Review("Title"), Review("Content"), Review("UserName")})
    End Sub

    <Test> Public Sub Reports()
        If Hosted.Forward() Then Return
        Dim dp As New DataProvider, n As String = Hosted.Unique()
        Dim UserId As Integer = SignIn("report" & n)
        Dim LinkId As Integer = AddLink(dp, "Report" & n, AddCategory(dp, "Report" & n, 0))
        ' The count is read first because rows from other tests stay in the database. A report
        ' raises it by one, and deleting the report lowers it again.
        Dim Before As Integer = dp.UnmoderatedLinks()
        dp.ReportLink("<b>spam</b>", UserId, LinkId)
        Assert.AreEqual(Before + 1, dp.UnmoderatedLinks())
        Dim Report As DataRow = dp.GetReportedLinks().Tables(0).Select("LinkId = " & LinkId)(0)
        ' The reason is stored HTML-encoded.
        Assert.AreEqual("&lt;b&gt;spam&lt;/b&gt;", Report("Reason"))
        dp.DeleteReport(CInt(Report("ReportId")))
        Assert.AreEqual(Before, dp.UnmoderatedLinks())
    End Sub

    <Test> Public Sub Accounts()
        If Hosted.Forward() Then Return
        Dim dp As New DataProvider, n As String = Hosted.Unique()
        Dim UserId As Integer = SignIn("user" & n)
        ' Same name with a new email sets only UserExists. A new name with a taken email sets only
        ' EmailExists.
        Dim Again As RegistrationResults = dp.CreateUser("user" & n, "x", "x", "other" & n & "@example.org")
        Assert.AreEqual({False, True, False}, {Again.Success, Again.UserExists, Again.EmailExists})
        Again = dp.CreateUser("other" & n, "x", "x", "user" & n & "@example.org")
        Assert.AreEqual({False, False, True}, {Again.Success, Again.UserExists, Again.EmailExists})

        Assert.IsTrue(dp.LoginUser("user" & n, "secret"))
        Assert.IsFalse(dp.LoginUser("user" & n, "wrong"))
        ' GetUserRoles reads the roles of the current request's user. Role id 2 is mod here.
        Assert.IsEmpty(dp.GetUserRoles())
        dp.InsertRoleToUser(UserId, 2)
        Assert.AreEqual({"mod"}, dp.GetUserRoles())
        Assert.AreEqual({"mod"}, Column(dp.LoadUserRoles(UserId), "RoleName"))
        Assert.That(Column(dp.GetAllRoles(), "RoleName"), [Is].EquivalentTo({"admin", "mod"}))
        dp.DeleteUserFromRole(UserId, 2)
        Assert.IsEmpty(dp.GetUserRoles())

        Assert.IsFalse(dp.AmISuspended())
        ' False suspends the account, and AmISuspended then answers for the signed-in user.
        dp.ChangeUserStatus(UserId, False)
        Assert.IsTrue(dp.AmISuspended())
        dp.UpdateUser(UserId, "user" & n, "Renamed", "new" & n & "@example.org")
        dp.ChangePassword(UserId, "changed")
        Assert.IsTrue(dp.LoginUser("user" & n, "changed"))
        Dim Row As DataRow = dp.GetUser(UserId).Tables(0).Rows(0)
        Assert.AreEqual({"Renamed", "new" & n & "@example.org"}, {Row("UserRealName"), Row("UserEmail")})
        Assert.That(Column(dp.GetUsers(), "UserId"), Has.Member(UserId))

        Assert.AreEqual(2, dp.GetAdmins(UserId), "not a master admin")
        Assert.AreEqual(1, dp.GetAdmins(dp.GetUserIdFromName("admin")), "the one master admin")
        dp.DeleteUser(UserId)
        ' Looking up a deleted user's name gives 0.
        Assert.AreEqual(0, dp.GetUserIdFromName("user" & n))
    End Sub

    <Test> Public Sub DatabaseErrorReachesTheCaller()
        If Hosted.Forward() Then Return
        Dim dp As New DataProvider
        ' Role 999 does not exist, so the insert fails in the database. The SqlException reaches
        ' the caller unwrapped, and its message names the user-roles table.
        Dim e As SqlException = Assert.Throws(Of SqlException)(Sub() dp.InsertRoleToUser(1, 999))
        StringAssert.Contains("djlink_tbluserroles", e.Message.ToLowerInvariant())
    End Sub

    <Test> Public Sub StatisticsAndFeeds()
        If Hosted.Forward() Then Return
        Dim dp As New DataProvider, n As String = Hosted.Unique()
        SignIn("stats" & n)
        Dim LinkId As Integer = AddLink(dp, "Stats" & n, AddCategory(dp, "Stats" & n, 0))
        ' Rows from earlier runs stay, so the JavaScript count is taken before the insert. One new
        ' browser with JavaScript support raises it by exactly one.
        Dim Before As Long = CLng(dp.GetBrowserCaps().Tables(0).Rows(0)("Javascript"))
        dp.InsertBrowser("Browser" & n, "Linux", True, True, False, False, True, True)
        Assert.AreEqual(Before + 1, dp.GetBrowserCaps().Tables(0).Rows(0)("Javascript"))
        ' A browser name seen once has one visit.
        Assert.AreEqual(1, dp.GetBrowsers().Tables(0).Select("BrowserName = 'Browser" & n & "'")(0)("Visits"))
        Assert.That(CLng(dp.GetStats().Tables(0).Rows(0)("Links")), [Is].GreaterThan(0))
        Assert.That(Column(dp.LatestLinksFeed(), "LinkId"), Has.Member(LinkId))
        Hosted.Request("LinkId=" & LinkId)
        ' Fifty clicks raise the link's count enough for it to appear in the hottest-links feed.
        For i As Integer = 1 To 50
            dp.ClickLink()
        Next
        Assert.That(Column(dp.HotestLinksFeed(), "LinkId"), Has.Member(LinkId))
    End Sub

    <Test> Public Sub SettingsAndActivation()
        If Hosted.Forward() Then Return
        Dim dp As New DataProvider, n As String = Hosted.Unique()
        Hosted.Request("")
        Dim s As ApplicationSettings = dp.LoadSettings()
        Assert.AreEqual("Default.aspx?", s.PreLink)
        ' SettingsProvider is built before the change, so the cache holds the old directory name.
        Dim Before As String = New SettingsProvider().LinkDirectoryName
        s.LinkDirectoryName = "Directory " & n
        s.BannedExtensions = {"exe", "com"}
        s.FileUploadMode = FileUploadMode.Database
        dp.ChangeSettings(s)
        Dim Saved As ApplicationSettings = dp.LoadSettings()
        ' The extensions come back as the same list in order, and the upload mode comes back as
        ' the enum value, not its number.
        Assert.AreEqual({"Directory " & n, "exe,com", "Database"}, {Saved.LinkDirectoryName, String.Join(",", Saved.BannedExtensions), Saved.FileUploadMode.ToString()})
        Assert.AreEqual(Before, New SettingsProvider().LinkDirectoryName, "read from the cache until it is removed")
        ' After the entry is removed, the next SettingsProvider loads the saved row.
        HttpRuntime.Cache.Remove(Configuration.ConfigurationManager.AppSettings("CacheKey"))
        Assert.AreEqual("Directory " & n, New SettingsProvider().LinkDirectoryName)

        Assert.IsFalse(New ActivationProvider().Activate("AAAA-BBBB-CCCC-DDDD-EEEE").Success, "the licence server refuses")
        ' A refused key leaves GetStatus False.
        Assert.IsFalse(dp.GetStatus())
    End Sub
End Class
