Imports System.Text.RegularExpressions
Imports Symera

''' <summary>
''' The screens over HTTP against the started site, as a browser uses them. Users and links are
''' made through DataProvider, since the site has no screen for them.
''' </summary>
Public Class WebTests
    ''' <summary>Registers a user whose password is "secret", with the roles given.</summary>
    Friend Shared Function NewUser(ByVal Name As String, ByVal ParamArray RoleIds As Integer()) As Integer
        Dim dp As New DataProvider
        ' Registration has to report success, or the test stops here before the id lookup below
        ' can return a wrong or missing user.
        Assert.IsTrue(dp.CreateUser(Name, "secret", "Real " & Name, Name & "@example.org").Success)
        ' The id is looked up again by name because only the Success flag of CreateUser is used;
        ' with no RoleIds the loop adds nothing and the user has no roles.
        Dim UserId As Integer = dp.GetUserIdFromName(Name)
        For Each RoleId As Integer In RoleIds
            dp.InsertRoleToUser(UserId, RoleId)
        Next
        Return UserId
    End Function

    ''' <summary>A link posted by the user into a new category, waiting for moderation.</summary>
    Private Shared Function NewLink(ByVal Owner As String, ByVal Name As String) As Integer
        Dim dp As New DataProvider
        ' Hosted.Request is called with Owner ahead of AddCategory and AddLink, and AddLink itself
        ' takes no owner argument.
        Hosted.Request("", Owner)
        Dim CatId As Integer = DataProviderTests.AddCategory(dp, "Category " & Name, 0)
        Dim LinkId As Integer = dp.AddLink(Name, "About " & Name, "", "http://example.org/" & Name)
        dp.AddLinkToCategory(LinkId, CatId)
        Return LinkId
    End Function

    ''' <summary>
    ''' Signs in with the admin/admin account whose Home, Moderate and Admin tabs
    ''' SignInGivesTheUserTheirRoles checks.
    ''' </summary>
    Private Shared Function Admin() As Browser
        Dim b As New Browser
        b.SignIn("admin", "admin")
        Return b
    End Function

    Private Shared Function Tabs(ByVal b As Browser) As String()
        ' Captures the text between each MenuLink anchor's closing bracket and the next tag, in
        ' page order; for example `<a class="MenuLink" href='...'>Home<` yields "Home".
        Return Regex.Matches(b.Html, "class=""MenuLink""[^>]*>([^<]*)<").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    ''' <summary>The mails that the SMTP stand-in received for the address.</summary>
    Private Shared Function MailsTo(ByVal Address As String) As String()
        ' Reads every file in the mail folder and keeps those whose text begins with the X-Rcpt-To
        ' header for the address; files from earlier tests stay there, so tests use unique user
        ' names to keep their counts their own.
        Return IO.Directory.GetFiles("/tmp/symera-run/mail").Select(Function(f) IO.File.ReadAllText(f)) _
            .Where(Function(m) m.StartsWith("X-Rcpt-To: " & Address)).ToArray()
    End Function

    ''' <summary>Turns notification on through the settings screen, as an admin would.</summary>
    Private Shared Sub EnableNotify()
        Dim b As Browser = Admin()
        b.Open("Default.aspx?ctrl=admin&task=settings")
        ' Returns without posting when the page already shows the box checked, so several tests
        ' can call this in any order.
        If b.Html.Contains("checked=""checked"" name=""ctl02$chkEmailNotify""") Then Return
        ' The first post raises the checkbox's own postback so the page redraws with the box set,
        ' and the second post stores the settings.
        b.Post("__EVENTTARGET", "chkEmailNotify", "chkEmailNotify", "on")
        b.Post("SaveSettings", "Save")
    End Sub

    <Test> Public Sub SignInGivesTheUserTheirRoles()
        ' Every test returns at once when Hosted.Forward() is true.
        If Hosted.Forward() Then Return
        Dim b As New Browser
        ' A wrong password shows the message and leaves the browser anonymous, which sees only the
        ' Home tab.
        b.SignIn("admin", "wrong")
        StringAssert.Contains("Wrong user name or password.", b.Html)
        b.Open("Default.aspx")
        Assert.AreEqual({"Home"}, Tabs(b))
        b.SignIn("admin", "admin")
        StringAssert.EndsWith("/Default.aspx", b.Url)
        Assert.AreEqual({"Home", "Moderate", "Admin"}, Tabs(b))
    End Sub

    <Test> Public Sub MenuShowsTheTabsThatTheUserMayUse()
        If Hosted.Forward() Then Return
        Dim n As String = Hosted.Unique()
        ' Role 2 is the one whose option is labelled mod in EditUserDetailsPasswordStatusAndRoles,
        ' and it gives the Moderate tab.
        NewUser("mod" & n, 2)
        Dim b As New Browser
        ' Asking for TabId=2 without signing in still shows only Home, and Home's link carries
        ' TabId=1.
        b.Open("Default.aspx?TabId=2")
        Assert.AreEqual({"Home"}, Tabs(b))
        StringAssert.Contains("class='Tab'><a class=""MenuLink"" href='Default.aspx?ctrl=main&TabId=1'>Home<", b.Html)
        b.SignIn("mod" & n, "secret")
        b.Open("Default.aspx?ctrl=main&TabId=2")
        Assert.AreEqual({"Home", "Moderate"}, Tabs(b))
        ' The current tab is marked with class SelectedTab instead of Tab, and its link opens
        ' ctrl=mod.
        StringAssert.Contains("class='SelectedTab'><a class=""MenuLink"" href='Default.aspx?ctrl=mod&TabId=2'>Moderate<", b.Html)
    End Sub

    <Test> Public Sub ModeratorSeesTheWaitingCount()
        If Hosted.Forward() Then Return
        Dim n As String = Hosted.Unique()
        NewUser("poster" & n)
        NewLink("poster" & n, "Waiting" & n)
        Dim b As New Browser
        b.SignIn("poster" & n, "secret")
        ' A poster with no roles must not see the waiting count at all.
        StringAssert.DoesNotContain("waiting to be moderated", b.Html)
        b = Admin()
        ' The expected count is read from the database when the assertion runs, because links from
        ' other tests may also be waiting, so the number is not fixed.
        StringAssert.Contains(">There are " & New DataProvider().UnmoderatedLinks() & " items waiting to be moderated.</a>", b.Html)
    End Sub

    <Test> Public Sub AdminIndexLinksToTheTasks()
        If Hosted.Forward() Then Return
        Dim b As Browser = Admin()
        b.Open("Default.aspx?ctrl=admin&task=index")
        For Each Task As String In {"categories", "settings", "removelinks", "import"}
            StringAssert.Contains("href='Default.aspx?ctrl=admin&task=" & Task & "'", b.Html)
        Next
        ' For task=users only the Administration heading is checked.
        b.Open("Default.aspx?ctrl=admin&task=users")
        StringAssert.Contains("<h2>Administration</h2>", b.Html)
    End Sub

    <Test> Public Sub CategoriesAreAddedRenamedMovedAndDeleted()
        If Hosted.Forward() Then Return
        Dim n As String = Hosted.Unique(), dp As New DataProvider
        Dim b As Browser = Admin()
        b.Open("Default.aspx?ctrl=admin&task=categories")
        ' Both categories are added from the same form, so the child starts at the top level,
        ' shown as "Home > Child…", until it is moved below.
        b.Post("txtAddCatName", "Parent" & n, "AddButton", "Add")
        b.Post("txtAddCatName", "Child" & n, "AddButton", "Add")
        ' Ids are found by the unique names just posted, taking the first matching row.
        Dim Parent As Integer = CInt(dp.SearchCategories("Parent" & n).Tables(0).Rows(0)("CatId"))
        Dim Child As Integer = CInt(dp.SearchCategories("Child" & n).Tables(0).Rows(0)("CatId"))
        StringAssert.Contains("<option value=""" & Child & """>Home &gt; Child" & n & "</option>", b.Html)

        ' Rename and move happen in one post: ddlEditCategory picks Child, and ddlNewSubCat sets
        ' Parent as its new parent, giving the path "Home > Parent… > Renamed…".
        b.Post("ddlEditCategory", Child, "txtNewCatName", "Renamed" & n, "ddlNewSubCat", Parent, "UpdateButton", "Save")
        Assert.AreEqual("Home > Parent" & n & " > Renamed" & n, dp.GetQuickNavFromCat(Child))
        ' In the page the same path appears HTML-encoded, with &gt; in place of >.
        StringAssert.Contains(">Home &gt; Parent" & n & " &gt; Renamed" & n & "</option>", b.Html)

        ' The category is deleted by its id and must be gone both from the database and from the
        ' page.
        b.Post("ddlDeleteCategories", Child, "DeleteButton", "Delete")
        Assert.AreEqual(0, dp.SearchCategories("Renamed" & n).Tables(0).Rows.Count)
        StringAssert.DoesNotContain("Renamed" & n, b.Html)
    End Sub

    <Test> Public Sub SettingsAreShownAndSaved()
        If Hosted.Forward() Then Return
        Dim n As String = Hosted.Unique()
        Dim b As Browser = Admin()
        b.Open("Default.aspx?ctrl=admin&task=settings")
        StringAssert.Contains("<option selected=""selected"" value=""English.xml"">English.xml</option>", b.Html)
        ' A successful save returns to the admin index, shown by its heading.
        b.Post("txtDirectoryName", "Directory " & n, "txtHotLimit", "12", "SaveSettings", "Save")
        StringAssert.Contains("<h2>Administration</h2>", b.Html)
        b.Open("Default.aspx?ctrl=admin&task=settings")
        ' The page is opened again so the fields show stored values, not the values just posted.
        Assert.AreEqual({"Directory " & n, "12"}, {b.Field("txtDirectoryName"), b.Field("txtHotLimit")})
        Assert.AreEqual("Directory " & n, New DataProvider().LoadSettings().LinkDirectoryName)

        ' "many" is not a number, so the whole save is rejected with an alert and the directory
        ' name posted with it is not stored either.
        b.Post("txtHotLimit", "many", "txtDirectoryName", "Not saved", "SaveSettings", "Save")
        StringAssert.Contains("alert('Data mismatch", b.Html)
        Assert.AreEqual("Directory " & n, New DataProvider().LoadSettings().LinkDirectoryName)
    End Sub

    <Test> Public Sub SettingsCheckBoxesSwitchTheirFields()
        If Hosted.Forward() Then Return
        Dim b As Browser = Admin()
        b.Open("Default.aspx?ctrl=admin&task=settings")
        ' The current state is read from the page, since other tests change the shared settings;
        ' Notify is true when the SMTP box is enabled.
        Dim Notify As Boolean = Not b.IsDisabled("txtSmtpServer")
        ' The box is cleared when Notify is true and checked otherwise, so afterwards the fields
        ' are disabled exactly when Notify was true.
        b.Post("__EVENTTARGET", "chkEmailNotify", "chkEmailNotify", If(Notify, Nothing, "on"))
        Assert.AreEqual(Notify, b.IsDisabled("txtSmtpServer"))
        Assert.AreEqual(Notify, b.IsDisabled("txtMailFrom"))
        b.Post("__EVENTTARGET", "chkEnableUpload", "chkEnableUpload", "on")
        Assert.IsFalse(b.IsDisabled("txtMaxFileSize"))
        ' Upload mode 1 disables the path box and mode 0 enables it again.
        b.Post("__EVENTTARGET", "ddlUploadMode", "ddlUploadMode", "1")
        Assert.IsTrue(b.IsDisabled("txtUploadPath"))
        b.Post("__EVENTTARGET", "ddlUploadMode", "ddlUploadMode", "0")
        Assert.IsFalse(b.IsDisabled("txtUploadPath"))
    End Sub

    <Test> Public Sub EditUserDetailsPasswordStatusAndRoles()
        If Hosted.Forward() Then Return
        Dim n As String = Hosted.Unique(), dp As New DataProvider
        Dim UserId As Integer = NewUser("edit" & n)
        ' The edit page is addressed by the new user's id, so both opens below load the same user.
        Dim b As Browser = Admin(), Page As String = "Default.aspx?ctrl=admin&task=edituser&UserId=" & UserId
        b.Open(Page)
        Assert.AreEqual("Real edit" & n, b.Field("txtRealName"))
        b.Post("txtRealName", "Edited" & n, "SaveChanges", "Save")
        StringAssert.Contains("<h2>Administration</h2>", b.Html)
        Assert.AreEqual("Edited" & n, dp.GetUser(UserId).Tables(0).Rows(0)("UserRealName"))
        Assert.IsTrue(dp.LoginUser("edit" & n, "secret"), "an empty password box keeps the password")
        b.Open(Page)
        ' A non-empty password box replaces the password, which LoginUser then accepts.
        b.Post("txtPassword", "changed", "SaveChanges", "Save")
        Assert.IsTrue(dp.LoginUser("edit" & n, "changed"))

        b.Open(Page)
        ' The status button is posted by its caption, which swaps between the active and suspended
        ' texts after each post.
        b.Post("StatusButton", "User is active. Suspend")
        Assert.IsFalse(CBool(dp.GetUser(UserId).Tables(0).Rows(0)("Active")))
        StringAssert.Contains("value=""User is suspended. Activate""", b.Html)
        b.Post("StatusButton", "User is suspended. Activate")
        Assert.IsTrue(CBool(dp.GetUser(UserId).Tables(0).Rows(0)("Active")))

        b.Post("ddlRoles", "2", "AddRole", "Add role")
        ' The match is narrowed to the lstRoles select, so option 2 in ddlRoles cannot satisfy the
        ' check.
        StringAssert.Contains("<option value=""2"">mod</option>", Regex.Match(b.Html, "<select[^>]*lstRoles.*?</select>", RegexOptions.Singleline).Value)
        ' Removing with nothing selected in lstRoles gives an alert instead of a removal.
        b.Post("DeleteRole", "Remove role")
        StringAssert.Contains("alert('Please select a role to delete')", b.Html)
        b.Post("lstRoles", "2", "DeleteRole", "Remove role")
        ' The new user started with no roles, so removing role 2 leaves zero rows.
        Assert.AreEqual(0, dp.LoadUserRoles(UserId).Tables(0).Rows.Count)
    End Sub

    <Test> Public Sub ModerationApprovesAndDeletesTheCheckedLinksAndMailsThePoster()
        If Hosted.Forward() Then Return
        ' Notification is turned on first so that approving and deleting send mail to the poster.
        EnableNotify()
        Dim n As String = Hosted.Unique(), dp As New DataProvider
        NewUser("poster" & n)
        Dim Kept As Integer = NewLink("poster" & n, "Kept" & n), Dropped As Integer = NewLink("poster" & n, "Dropped" & n)
        Dim b As Browser = Admin()
        b.Open("Default.aspx?ctrl=mod")
        ' Box returns the form name of the chkAccept checkbox in the row whose next cell starts
        ' with the given link name.
        Dim Box As Func(Of String, String) = Function(Name) Regex.Match(b.Html, "name=""([^""]*chkAccept)""[^<]*</td><td>" & Name).Groups(1).Value

        ' Checked gives, for each chkAccept input in page order, whether its tag contains
        ' "checked".
        Dim Checked As Func(Of Boolean()) = Function() Regex.Matches(b.Html, "<input[^>]*chkAccept[^>]*>").Cast(Of Match)().Select(Function(m) m.Value.Contains("checked")).ToArray()
        b.Post("SelectAll", "Select all")
        Assert.That(Checked(), Has.All.True)
        ' Has.All.True also passes on an empty array, so this check makes sure checkboxes were
        ' found.
        Assert.IsNotEmpty(Checked())
        b.Post("DeselectAll", "Deselect all")
        Assert.That(Checked(), Has.None.True)

        ' Only the Kept box is posted as on, so only that link leaves moderation.
        b.Post(Box("Kept" & n), "on", "ApproveButton", "Approve")
        Assert.That(dp.GetUnmoderatedLinks().Tables(0).Select("LinkId = " & Kept), [Is].Empty)
        Assert.That(dp.GetUnmoderatedLinks().Tables(0).Select("LinkId = " & Dropped), [Is].Not.Empty)
        b.Post(Box("Dropped" & n), "on", "DeleteButton", "Delete")
        ' Dropped's id is checked with UserStillExists after the delete.
        Assert.IsFalse(dp.UserStillExists(Dropped))

        Dim Mails As String() = MailsTo("poster" & n & "@example.org")
        ' The poster's name is unique to this test, so exactly the accept mail and the delete mail
        ' are expected; each is then picked out by a word in its text.
        Assert.AreEqual(2, Mails.Length)
        StringAssert.Contains("your link ""Kept" & n & """ has been accepted into " & dp.LoadSettings().LinkDirectoryName, Mails.First(Function(m) m.Contains("accepted")))
        StringAssert.Contains("Hello Real poster" & n & ",", Mails.First(Function(m) m.Contains("deleted")))
    End Sub

    <Test> Public Sub ModerationRowCommandOpensTheLink()
        If Hosted.Forward() Then Return
        Dim n As String = Hosted.Unique()
        NewUser("poster" & n)
        Dim LinkId As Integer = NewLink("poster" & n, "Open" & n)
        Dim b As Browser = Admin()
        b.Open("Default.aspx?ctrl=mod")
        ' Takes the first __doPostBack target after the link's name; &#39; is the encoded
        ' apostrophe, and the target is posted as __EVENTTARGET as the page's script would do.
        Dim Command As String = Regex.Match(b.Html, "Open" & n & "<.*?__doPostBack\(&#39;([^&]*)&#39;", RegexOptions.Singleline).Groups(1).Value
        b.Post("__EVENTTARGET", Command)
        StringAssert.EndsWith("ctrl=modlink&LinkId=" & LinkId, b.Url)
        Assert.AreEqual("Open" & n, b.Field("txtLinkName"))
    End Sub

    <Test> Public Sub EditLinkAsOwnerModeratorAndStranger()
        If Hosted.Forward() Then Return
        EnableNotify()
        Dim n As String = Hosted.Unique(), dp As New DataProvider
        NewUser("owner" & n)
        NewUser("stranger" & n)
        Dim LinkId As Integer = NewLink("owner" & n, "Edit" & n)
        ' The link is accepted first, so the owner's edit below has to send it back to moderation.
        dp.AcceptLink(LinkId)
        Dim Page As String = "Default.aspx?ctrl=modlink&LinkId=" & LinkId

        Dim b As New Browser
        b.SignIn("stranger" & n, "secret")
        b.Open(Page)
        ' A user who neither owns the link nor moderates is sent to ctrl=main.
        StringAssert.EndsWith("ctrl=main", b.Url)

        b = New Browser
        b.SignIn("owner" & n, "secret")
        b.Open(Page)
        Assert.AreEqual("http://example.org/Edit" & n, b.Field("txtUrl"))
        StringAssert.Contains(">Home &gt; Category Edit" & n & "</option>", b.Html)
        ' Removes the link's only category, picking its id from the matching option, so the Accept
        ' that follows must fail with the alert.
        b.Post("lstCategories", Regex.Match(b.Html, "<option value=""(\d+)"">Home &gt; Category Edit" & n).Groups(1).Value, "DeleteSelected", "Remove")
        b.Post("__EVENTTARGET", "Accept")
        StringAssert.Contains("alert('Please put this link into at least 1 category.')", b.Html)
        ' Add posts no explicit choice, so whatever ddlCategories has selected is added back; the
        ' link ends with exactly one category.
        b.Post("AddSelected", "Add")
        b.Post("txtLinkName", "Edited" & n, "__EVENTTARGET", "Accept")
        StringAssert.EndsWith("ctrl=main", b.Url)
        Assert.AreEqual("Edited" & n, dp.GetLink(LinkId).LinkName)
        ' An owner's edit returns the link to moderation and mails the owner.
        Assert.That(dp.GetUnmoderatedLinks().Tables(0).Select("LinkId = " & LinkId), [Is].Not.Empty, "back to moderation")
        Assert.AreEqual(1, dp.GetLinkCategories(LinkId).Tables(0).Rows.Count)
        Assert.That(MailsTo("owner" & n & "@example.org"), Has.Some.Contains("Subject: " & dp.LoadSettings().LinkDirectoryName & ": your link waits for moderation"))

        b = Admin()
        b.Open(Page)
        b.Post("__EVENTTARGET", "Accept")
        ' An admin's Accept leads to the moderation screen instead.
        StringAssert.EndsWith("ctrl=mod", b.Url)

        ' With every category deleted, the list to add from is empty and Add adds nothing.
        b.Open("Default.aspx?ctrl=admin&task=categories")
        ' Each Delete posts whatever ddlDeleteCategories has selected by default, and the loop
        ' ends only when that list has no option left.
        Do While Regex.IsMatch(b.Html, "ddlDeleteCategories""[^>]*>\s*<option")
            b.Post("DeleteButton", "Delete")
        Loop
        b.Open(Page)
        ' With no categories, the list to add from has no options, so Add leaves lstCategories
        ' empty too.
        StringAssert.DoesNotContain("<option", Regex.Match(b.Html, "ddlCategories.*?</select>", RegexOptions.Singleline).Value)
        b.Post("AddSelected", "Add")
        StringAssert.DoesNotContain("<option", Regex.Match(b.Html, "lstCategories.*?</select>", RegexOptions.Singleline).Value)
    End Sub

    <Test> Public Sub RemoveLinksStaysBehindTheLicenceCheck()
        If Hosted.Forward() Then Return
        Dim b As Browser = Admin()
        b.Open("Default.aspx?ctrl=admin&task=removelinks")
        Assert.IsTrue(b.IsDisabled("RemoveLinks"))
        ' Keys that are not valid leave both labels at "Unknown (Invalid Key)" and both controls
        ' disabled.
        b.Post("txt1", "AAAAA", "txt2", "BBBBB", "txt3", "CCCCC", "txt4", "DDDDD", "txt5", "EEEEE", "VerifyButton", "Verify")
        Assert.AreEqual({"Unknown (Invalid Key)", "Unknown (Invalid Key)"}, {b.Field("lblRegistrant"), b.Field("lblDirectory")})
        Assert.IsTrue(b.IsDisabled("RemoveLinks"))
        Assert.IsTrue(b.IsDisabled("chkConfirm"))
        ' Posting Remove anyway gives the alert asking for confirmation.
        b.Post("RemoveLinks", "Remove link-backs")
        StringAssert.Contains("alert('Please confirm your identity and link directory location')", b.Html)
    End Sub

    <Test> Public Sub ImportFormShowsItsFields()
        If Hosted.Forward() Then Return
        Dim b As Browser = Admin()
        b.Open("Default.aspx?ctrl=admin&task=import")
        ' The form has to post as multipart to carry the file field.
        StringAssert.Contains("enctype=""multipart/form-data""", b.Html)
        StringAssert.Contains("type=""file""", b.Html)
        For Each Id As String In {"ddlType", "txtServer", "txtUsername", "txtPassword", "txtTable", "SaveChanges"}
            ' Each id is matched after "$" and before the closing quote, so it must be the end of
            ' a control's name.
            StringAssert.Contains("$" & Id & """", b.Html)
        Next
    End Sub
End Class
