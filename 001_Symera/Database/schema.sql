-- The link directory's database for PostgreSQL: the tables, one function for each stored
-- procedure that DataProvider calls, and the rows a fresh install needs.
-- Column order matters where DataProvider inserts without naming columns (categories,
-- user roles, ratings).

CREATE TABLE djLink_tblCategories (CatName text NOT NULL, SubCatId int NOT NULL DEFAULT 0, CatId serial PRIMARY KEY);
CREATE TABLE djLink_tblUsers (UserId serial PRIMARY KEY, UserName text NOT NULL UNIQUE, UserPassword text NOT NULL,
    UserRealName text NOT NULL, UserEmail text NOT NULL UNIQUE, Active boolean NOT NULL DEFAULT true);
CREATE TABLE djLink_tblRoles (RoleId serial PRIMARY KEY, RoleName text NOT NULL UNIQUE);
CREATE TABLE djLink_tblUserRoles (UserId int NOT NULL REFERENCES djLink_tblUsers ON DELETE CASCADE,
    RoleId int NOT NULL REFERENCES djLink_tblRoles ON DELETE CASCADE);
-- A link outlives its poster: UserId is not a reference, so UserStillExists can tell.
CREATE TABLE djLink_tblLinks (LinkId serial PRIMARY KEY, LinkName text NOT NULL, ShortDescription text NOT NULL,
    Description text NOT NULL DEFAULT '', Location text NOT NULL, UserId int NOT NULL DEFAULT 0,
    Updated timestamp NOT NULL DEFAULT now(), Clicks int NOT NULL DEFAULT 0, Moderated int NOT NULL DEFAULT 0);
CREATE TABLE djLink_tblLinkCat (LinkId int NOT NULL REFERENCES djLink_tblLinks ON DELETE CASCADE,
    CatId int NOT NULL REFERENCES djLink_tblCategories ON DELETE CASCADE);
CREATE TABLE djLink_tblAttachments (FileId serial PRIMARY KEY, LinkId int NOT NULL REFERENCES djLink_tblLinks ON DELETE CASCADE,
    FileName text NOT NULL, Path text, Data bytea, Clicks int NOT NULL DEFAULT 0);
CREATE TABLE djLink_tblReviews (ReviewId serial PRIMARY KEY, LinkId int NOT NULL REFERENCES djLink_tblLinks ON DELETE CASCADE,
    UserId int NOT NULL, Title text NOT NULL, Content text NOT NULL, PostDate timestamp NOT NULL DEFAULT now());
CREATE TABLE djLink_tblRatings (LinkId int NOT NULL REFERENCES djLink_tblLinks ON DELETE CASCADE, Rating int NOT NULL, UserId int NOT NULL);
CREATE TABLE djLink_tblReport (ReportId serial PRIMARY KEY, LinkId int NOT NULL REFERENCES djLink_tblLinks ON DELETE CASCADE,
    UserId int NOT NULL, Reason text NOT NULL, ReportDate timestamp NOT NULL DEFAULT now());
CREATE TABLE djLink_tblBrowsers (BrowserName text, Platform text, Javascript boolean, Cookies boolean, Crawler boolean,
    VBScript boolean, Frames boolean, Tables boolean, Recorded timestamp NOT NULL DEFAULT now());
CREATE TABLE djLink_tblSettings (LatestLinks int NOT NULL, RecordBrowsers boolean NOT NULL, LinkPageSize int NOT NULL,
    HotLimit int NOT NULL, Language text NOT NULL, LinkDirectoryName text NOT NULL, PreLink text NOT NULL,
    SmtpServer text NOT NULL, SmtpPort int NOT NULL, MailFrom text NOT NULL, SmtpUsername text, SmtpPassword text,
    EmailNotify boolean NOT NULL, EnableFileUploads boolean NOT NULL, UploadPath text NOT NULL, MaxFileSize int NOT NULL,
    UploadsPerLink int NOT NULL, BannedFileExtensions text NOT NULL, OpenLinksIn int NOT NULL, LinkOld int NOT NULL,
    ShowClicks boolean NOT NULL, FileUploadMode int NOT NULL, Activated int NOT NULL DEFAULT 0);

-- Categories
CREATE FUNCTION djLink_sp_GetMainCats() RETURNS TABLE("CatName" text, "CatId" int) LANGUAGE sql AS
$$ SELECT CatName, CatId FROM djLink_tblCategories WHERE SubCatId = 0 ORDER BY CatName $$;
CREATE FUNCTION djLink_sp_GetSubCats(catid int) RETURNS TABLE("CatName" text, "CatId" int, "SubCatId" int) LANGUAGE sql AS
$$ SELECT CatName, CatId, SubCatId FROM djLink_tblCategories WHERE SubCatId = $1 ORDER BY CatName $$;
CREATE FUNCTION djLink_sp_GetTop3SubCategories(catid int) RETURNS TABLE("CatName" text, "CatId" int) LANGUAGE sql AS
$$ SELECT CatName, CatId FROM djLink_tblCategories WHERE SubCatId = $1 ORDER BY CatName LIMIT 3 $$;
CREATE FUNCTION djLink_sp_GetAdminCategories() RETURNS TABLE("CatId" int, "CatName" text, "SubCatId" int) LANGUAGE sql AS
$$ SELECT CatId, CatName, SubCatId FROM djLink_tblCategories WHERE SubCatId <> 0 ORDER BY CatName $$;
-- The categories from the top down to the given one.
CREATE FUNCTION djLink_sp_GetQuickNav(catid int) RETURNS TABLE("CatId" int, "CatName" text) LANGUAGE sql AS
$$ WITH RECURSIVE up(CatId, CatName, SubCatId, Depth) AS (
       SELECT CatId, CatName, SubCatId, 0 FROM djLink_tblCategories WHERE CatId = $1
       UNION ALL SELECT c.CatId, c.CatName, c.SubCatId, up.Depth + 1 FROM djLink_tblCategories c JOIN up ON c.CatId = up.SubCatId WHERE up.Depth < 50)
   SELECT CatId, CatName FROM up ORDER BY Depth DESC $$;
CREATE FUNCTION djLink_sp_GetQuickNavFromLink(linkid int) RETURNS TABLE("CatId" int, "CatName" text) LANGUAGE sql AS
$$ SELECT * FROM djLink_sp_GetQuickNav((SELECT min(CatId) FROM djLink_tblLinkCat WHERE LinkId = $1)) $$;
CREATE FUNCTION djLink_sp_EditCategory(catid int, catname text, newsubcat int) RETURNS void LANGUAGE sql AS
$$ UPDATE djLink_tblCategories SET CatName = $2, SubCatId = $3 WHERE CatId = $1 $$;
-- Moderated links in the category and all the categories below it.
CREATE FUNCTION djLink_sp_GetLinksInCategory(catid int) RETURNS TABLE("Sum" bigint) LANGUAGE sql AS
$$ WITH RECURSIVE down(CatId, Depth) AS (SELECT $1, 0
       UNION ALL SELECT c.CatId, down.Depth + 1 FROM djLink_tblCategories c JOIN down ON c.SubCatId = down.CatId WHERE down.Depth < 50)
   SELECT count(DISTINCT l.LinkId) FROM djLink_tblLinks l JOIN djLink_tblLinkCat lc ON lc.LinkId = l.LinkId
   WHERE lc.CatId IN (SELECT CatId FROM down) AND l.Moderated = 1 $$;
-- New links are those updated within the LinkOld setting's number of days.
CREATE FUNCTION djLink_sp_CategoryHasNewLinks(catid int) RETURNS TABLE("NewLinks" bigint) LANGUAGE sql AS
$$ SELECT count(*) FROM djLink_tblLinks l JOIN djLink_tblLinkCat lc ON lc.LinkId = l.LinkId
   WHERE lc.CatId = $1 AND l.Moderated = 1 AND l.Updated > now() - (SELECT LinkOld FROM djLink_tblSettings LIMIT 1) * interval '1 day' $$;
CREATE FUNCTION djLink_sp_GetLinkCategories(linkid int) RETURNS TABLE("CatId" int, "CatName" text) LANGUAGE sql AS
$$ SELECT c.CatId, c.CatName FROM djLink_tblCategories c JOIN djLink_tblLinkCat lc ON lc.CatId = c.CatId WHERE lc.LinkId = $1 $$;
CREATE FUNCTION djLink_sp_SearchForCategories(term text) RETURNS TABLE("CatId" int, "CatName" text) LANGUAGE sql AS
$$ SELECT CatId, CatName FROM djLink_tblCategories WHERE CatName ILIKE '%' || $1 || '%' ORDER BY CatName $$;

-- Links
CREATE FUNCTION djLink_sp_GetLink(linkid int) RETURNS SETOF djLink_tblLinks LANGUAGE sql AS
$$ SELECT * FROM djLink_tblLinks WHERE LinkId = $1 $$;
-- The sort column is checked against the table's columns, never spliced as given.
CREATE FUNCTION djLink_sp_Getlinks(catid int, orderby text, sortby text) RETURNS SETOF djLink_tblLinks LANGUAGE plpgsql AS
$$ DECLARE col text;
BEGIN
    SELECT column_name INTO col FROM information_schema.columns
    WHERE table_name = 'djlink_tbllinks' AND column_name = lower($2);
    RETURN QUERY EXECUTE format('SELECT l.* FROM djLink_tblLinks l JOIN djLink_tblLinkCat lc ON lc.LinkId = l.LinkId
        WHERE lc.CatId = $1 AND l.Moderated = 1 ORDER BY %I %s', coalesce(col, 'linkname'),
        CASE WHEN lower($3) = 'desc' THEN 'DESC' ELSE 'ASC' END) USING $1;
END $$;
CREATE FUNCTION djLink_sp_HotestLinks() RETURNS TABLE("LinkId" int, "LinkName" text, "Clicks" int) LANGUAGE sql AS
$$ SELECT LinkId, LinkName, Clicks FROM djLink_tblLinks WHERE Moderated = 1 ORDER BY Clicks DESC, LinkId
   LIMIT (SELECT HotLimit FROM djLink_tblSettings LIMIT 1) $$;
CREATE FUNCTION djLink_sp_LatestLinksRssFeed() RETURNS TABLE("LinkId" int, "LinkName" text, "ShortDescription" text, "Location" text, "Updated" timestamp) LANGUAGE sql AS
$$ SELECT LinkId, LinkName, ShortDescription, Location, Updated FROM djLink_tblLinks WHERE Moderated = 1
   ORDER BY Updated DESC, LinkId DESC LIMIT (SELECT LatestLinks FROM djLink_tblSettings LIMIT 1) $$;
CREATE FUNCTION djLink_sp_HotestLinksRssFeed() RETURNS TABLE("LinkId" int, "LinkName" text, "ShortDescription" text, "Location" text, "Clicks" int) LANGUAGE sql AS
$$ SELECT LinkId, LinkName, ShortDescription, Location, Clicks FROM djLink_tblLinks WHERE Moderated = 1
   ORDER BY Clicks DESC, LinkId LIMIT (SELECT HotLimit FROM djLink_tblSettings LIMIT 1) $$;
CREATE FUNCTION djLink_sp_GetUnmoderatedLinks() RETURNS TABLE("LinkId" int, "LinkName" text, "ShortDescription" text, "Location" text, "UserName" text, "Updated" timestamp) LANGUAGE sql AS
$$ SELECT l.LinkId, l.LinkName, l.ShortDescription, l.Location, u.UserName, l.Updated
   FROM djLink_tblLinks l LEFT JOIN djLink_tblUsers u ON u.UserId = l.UserId WHERE l.Moderated = 0 ORDER BY l.LinkId $$;
CREATE FUNCTION djLink_sp_ClickLink(linkid int) RETURNS void LANGUAGE sql AS
$$ UPDATE djLink_tblLinks SET Clicks = Clicks + 1 WHERE LinkId = $1 $$;
-- A new link waits for moderation.
CREATE FUNCTION djLink_sp_AddLink(linkname text, shortdescription text, longdescription text, location text, userid int)
RETURNS TABLE("LinkId" int) LANGUAGE sql AS
$$ INSERT INTO djLink_tblLinks (LinkName, ShortDescription, Description, Location, UserId, Moderated)
   VALUES ($1, $2, $3, $4, $5, 0) RETURNING LinkId $$;
CREATE FUNCTION djLink_sp_AddLinkToCategory(linkid int, catid int) RETURNS void LANGUAGE sql AS
$$ INSERT INTO djLink_tblLinkCat (LinkId, CatId) VALUES ($1, $2) $$;
CREATE FUNCTION djLink_sp_UpdateLink(linkid int, linkname text, shortdescription text, description text, location text) RETURNS void LANGUAGE sql AS
$$ UPDATE djLink_tblLinks SET LinkName = $2, ShortDescription = $3, Description = $4, Location = $5, Updated = now() WHERE LinkId = $1 $$;
CREATE FUNCTION djLink_sp_SearchForLinks(terms text) RETURNS SETOF djLink_tblLinks LANGUAGE sql AS
$$ SELECT * FROM djLink_tblLinks WHERE Moderated = 1 AND (LinkName ILIKE '%' || $1 || '%'
   OR ShortDescription ILIKE '%' || $1 || '%' OR Description ILIKE '%' || $1 || '%') ORDER BY LinkName $$;

-- Attachments
CREATE FUNCTION djLink_sp_AttachFile(linkid int, filename text, path text) RETURNS void LANGUAGE sql AS
$$ INSERT INTO djLink_tblAttachments (LinkId, FileName, Path) VALUES ($1, $2, $3) $$;
CREATE FUNCTION djLink_sp_AttachSqlFile(linkid int, filename text, data bytea) RETURNS void LANGUAGE sql AS
$$ INSERT INTO djLink_tblAttachments (LinkId, FileName, Data) VALUES ($1, $2, $3) $$;

-- Reviews, ratings and reports
CREATE FUNCTION djLink_sp_WriteReview(linkid int, userid int, content text, title text) RETURNS void LANGUAGE sql AS
$$ INSERT INTO djLink_tblReviews (LinkId, UserId, Content, Title) VALUES ($1, $2, $3, $4) $$;
-- The average rating, NULL when the link is unrated.
CREATE FUNCTION djLink_sp_GetLinkRating(linkid int) RETURNS TABLE("Rating" int) LANGUAGE sql AS
$$ SELECT round(avg(Rating))::int FROM djLink_tblRatings WHERE LinkId = $1 $$;
CREATE FUNCTION djLink_sp_HasUserRatedLink(linkid int, username text) RETURNS TABLE("Rated" boolean) LANGUAGE sql AS
$$ SELECT EXISTS (SELECT 1 FROM djLink_tblRatings r JOIN djLink_tblUsers u ON u.UserId = r.UserId WHERE r.LinkId = $1 AND u.UserName = $2) $$;
CREATE FUNCTION djLink_sp_ReportLink(reason text, userid int, linkid int) RETURNS void LANGUAGE sql AS
$$ INSERT INTO djLink_tblReport (Reason, UserId, LinkId) VALUES ($1, $2, $3) $$;
CREATE FUNCTION djLink_sp_GetReportedLinks() RETURNS TABLE("ReportId" int, "LinkId" int, "LinkName" text, "Reason" text, "UserName" text, "ReportDate" timestamp) LANGUAGE sql AS
$$ SELECT r.ReportId, r.LinkId, l.LinkName, r.Reason, u.UserName, r.ReportDate FROM djLink_tblReport r
   JOIN djLink_tblLinks l ON l.LinkId = r.LinkId LEFT JOIN djLink_tblUsers u ON u.UserId = r.UserId ORDER BY r.ReportDate DESC $$;

-- Accounts
CREATE FUNCTION djLink_sp_CreateUser(username text, userpassword text, userrealname text, useremail text)
RETURNS TABLE("Success" boolean, "UserExists" boolean, "EmailExists" boolean) LANGUAGE plpgsql AS
$$ DECLARE nameTaken boolean; mailTaken boolean;
BEGIN
    nameTaken := EXISTS (SELECT 1 FROM djLink_tblUsers WHERE lower(djLink_tblUsers.UserName) = lower($1));
    mailTaken := EXISTS (SELECT 1 FROM djLink_tblUsers WHERE lower(djLink_tblUsers.UserEmail) = lower($4));
    IF NOT nameTaken AND NOT mailTaken THEN
        INSERT INTO djLink_tblUsers (UserName, UserPassword, UserRealName, UserEmail) VALUES ($1, $2, $3, $4);
    END IF;
    RETURN QUERY SELECT NOT nameTaken AND NOT mailTaken, nameTaken, mailTaken;
END $$;
CREATE FUNCTION djLink_sp_Login(username text, userpassword text) RETURNS TABLE("Success" boolean) LANGUAGE sql AS
$$ SELECT EXISTS (SELECT 1 FROM djLink_tblUsers WHERE UserName = $1 AND upper(UserPassword) = upper($2)) $$;
CREATE FUNCTION djLink_sp_GetUserRoles(username text) RETURNS TABLE("RoleName" text) LANGUAGE sql AS
$$ SELECT r.RoleName FROM djLink_tblRoles r JOIN djLink_tblUserRoles ur ON ur.RoleId = r.RoleId
   JOIN djLink_tblUsers u ON u.UserId = ur.UserId WHERE u.UserName = $1 $$;
CREATE FUNCTION djLink_sp_GetUserIdFromName(username text) RETURNS TABLE("UserId" int) LANGUAGE sql AS
$$ SELECT UserId FROM djLink_tblUsers WHERE UserName = $1 $$;
CREATE FUNCTION djLink_sp_DeleteUser(userid int) RETURNS void LANGUAGE sql AS
$$ DELETE FROM djLink_tblUsers WHERE UserId = $1 $$;
CREATE FUNCTION djLink_sp_ChangeUserPassword(userid int, newpassword text) RETURNS void LANGUAGE sql AS
$$ UPDATE djLink_tblUsers SET UserPassword = $2 WHERE UserId = $1 $$;
CREATE FUNCTION djLink_sp_ChangeUserStatus(userid int, active boolean) RETURNS void LANGUAGE sql AS
$$ UPDATE djLink_tblUsers SET Active = $2 WHERE UserId = $1 $$;
CREATE FUNCTION djLink_sp_AdminUpdateUser(userid int, username text, realname text, email text) RETURNS void LANGUAGE sql AS
$$ UPDATE djLink_tblUsers SET UserName = $2, UserRealName = $3, UserEmail = $4 WHERE UserId = $1 $$;

-- Statistics
CREATE FUNCTION djLink_sp_InsertBrowsers(browsername text, platform text, javascript boolean, cookies boolean,
    crawler boolean, vbscript boolean, frames boolean, tables boolean) RETURNS void LANGUAGE sql AS
$$ INSERT INTO djLink_tblBrowsers (BrowserName, Platform, Javascript, Cookies, Crawler, VBScript, Frames, Tables)
   VALUES ($1, $2, $3, $4, $5, $6, $7, $8) $$;
CREATE FUNCTION djLink_sp_GetBrowserStats() RETURNS TABLE("BrowserName" text, "Platform" text, "Visits" bigint) LANGUAGE sql AS
$$ SELECT BrowserName, Platform, count(*) FROM djLink_tblBrowsers GROUP BY BrowserName, Platform ORDER BY count(*) DESC $$;
CREATE FUNCTION djLink_sp_GetBrowserCapabilities() RETURNS TABLE("Visits" bigint, "Javascript" bigint, "Cookies" bigint,
    "Crawler" bigint, "VBScript" bigint, "Frames" bigint, "Tables" bigint) LANGUAGE sql AS
$$ SELECT count(*), count(*) FILTER (WHERE Javascript), count(*) FILTER (WHERE Cookies), count(*) FILTER (WHERE Crawler),
   count(*) FILTER (WHERE VBScript), count(*) FILTER (WHERE Frames), count(*) FILTER (WHERE Tables) FROM djLink_tblBrowsers $$;
CREATE FUNCTION djLink_sp_GetStats() RETURNS TABLE("Links" bigint, "UnmoderatedLinks" bigint, "Categories" bigint,
    "Users" bigint, "Reviews" bigint, "Attachments" bigint, "Clicks" bigint) LANGUAGE sql AS
$$ SELECT (SELECT count(*) FROM djLink_tblLinks WHERE Moderated = 1), (SELECT count(*) FROM djLink_tblLinks WHERE Moderated = 0),
   (SELECT count(*) FROM djLink_tblCategories), (SELECT count(*) FROM djLink_tblUsers), (SELECT count(*) FROM djLink_tblReviews),
   (SELECT count(*) FROM djLink_tblAttachments), (SELECT coalesce(sum(Clicks), 0) FROM djLink_tblLinks) $$;

-- Settings
CREATE FUNCTION djLink_sp_ChangeSettings(latestlinks int, recordbrowsers boolean, linkpagesize int, hotlimit int,
    language text, linkdirectoryname text, prelink text, smtpserver text, smtpport int, mailfrom text,
    smtpusername text, smtppassword text, emailnotify boolean, enablefileuploads boolean, uploadpath text,
    maxfilesize int, uploadsperlink int, fileuploadmode int, bannedfileextensions text, openlinksin int,
    linkold int, showclicks boolean)
RETURNS void LANGUAGE sql AS
$$ UPDATE djLink_tblSettings SET LatestLinks = $1, RecordBrowsers = $2, LinkPageSize = $3, HotLimit = $4, Language = $5,
   LinkDirectoryName = $6, PreLink = $7, SmtpServer = $8, SmtpPort = $9, MailFrom = $10, SmtpUsername = $11,
   SmtpPassword = $12, EmailNotify = $13, EnableFileUploads = $14, UploadPath = $15, MaxFileSize = $16,
   UploadsPerLink = $17, FileUploadMode = $18, BannedFileExtensions = $19, OpenLinksIn = $20, LinkOld = $21, ShowClicks = $22 $$;

-- A fresh install: the settings row, the roles (1 is the master admin role) and one admin account,
-- whose password is "admin" (stored as FormsAuthentication's MD5 hash).
INSERT INTO djLink_tblSettings (LatestLinks, RecordBrowsers, LinkPageSize, HotLimit, Language, LinkDirectoryName, PreLink,
    SmtpServer, SmtpPort, MailFrom, EmailNotify, EnableFileUploads, UploadPath, MaxFileSize, UploadsPerLink,
    BannedFileExtensions, OpenLinksIn, LinkOld, ShowClicks, FileUploadMode)
VALUES (10, false, 10, 10, 'English.xml', 'Symera Link Directory', 'Default.aspx?', 'localhost', 2525, 'directory@localhost',
    false, false, 'uploads', 1024, 3, 'exe,bat', 0, 7, true, 0);
INSERT INTO djLink_tblRoles (RoleId, RoleName) VALUES (1, 'admin'), (2, 'mod');
SELECT setval('djlink_tblroles_roleid_seq', 2);
INSERT INTO djLink_tblUsers (UserName, UserPassword, UserRealName, UserEmail)
VALUES ('admin', '21232F297A57A5A743894A0E4A801FC3', 'Administrator', 'admin@localhost');
INSERT INTO djLink_tblUserRoles VALUES (1, 1), (1, 2);
