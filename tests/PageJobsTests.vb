Imports System.IO
Imports Xunit

' SHARC_Page's jobs through the test-only page tests/site/PageJobs.aspx in the host.
<Collection("host")>
Public Class PageJobsTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own Browser aimed at the
    ''' port 8081 host.
    ''' </summary>
    Private ReadOnly web As New Browser(8081)
    ''' <summary>
    ''' SessionTransferRefNo=1 gets past the session guard, and the job value picks the branch of
    ''' PageJobs.Page_Load that runs.
    ''' </summary>
    Private Const Page As String = "PageJobs.aspx?SessionTransferRefNo=1&job="

    <Fact>
    Public Sub PageStartModeCultureAndUnload()
        web.Open(Page & "start&mode=2&idvalue=7")
        ' The fields are: connection string, command timeout, listing items per page, mode, id,
        ' connection state and short date pattern.
        Dim seen() As String = web.Out().Split("|"c)
        Assert.Contains("Initial Catalog=../../example/App_Data/example.db;Data Source=127.0.0.1;", seen(0))
        ' Closed is the state that PageJobs' unload handler recorded at the end of an earlier
        ' request. The date pattern shows the page runs with a day-first culture.
        Assert.Equal({"30", "10", "2", "7", "Closed", "dd/MM/yyyy"}, seen.Skip(1))
        Assert.Contains("var mode=2;", web.Html)
        web.Open(Page & "start")
        ' Fields 3 and 4 are mode and id. With neither in the query string, mode is 1 and the id
        ' is empty, which gives "1|".
        Assert.Equal("1|", String.Join("|", web.Out().Split("|"c).Skip(3).Take(2)))
        ' Clearing the cached connection string makes the next request build it again, now for the
        ' staging instance on the local server. The second dbmode call, with no staging value,
        ' switches back.
        web.Open(Page & "dbmode&staging=true")
        web.Open(Page & "start")
        Assert.Contains(";Data Source=127.0.0.1\SQLEXPRESS;", web.Out())
        web.Open(Page & "dbmode")
        web.Open(Page & "start")
        Assert.Contains(";Data Source=127.0.0.1;", web.Out())
    End Sub

    <Fact>
    Public Sub TranslationKeysAndDoNotTranslate()
        ' Saving the keys and reading them takes two requests, because the first request leaves
        ' them in the session for the second.
        web.Open(Page & "savekeys&translation=true")
        web.Open(Page & "keys&Lang=FR")
        ' Grid captions are keyed with the grid's name and ::. The test expects lblName to keep
        ' its literal text and to have no key.
        Assert.Equal("UsersTitle,Grid::DeleteCaption,Grid::EditCaption", web.Out())
        Assert.Contains("<span id=""lblName"">untranslated</span>", web.Html)
    End Sub

    <Fact>
    Public Sub ConnectionStringByDatabaseModeKeptInTheSession()
        web.Open(Page & "connection&staging=true")
        Dim staging As String() = web.Out().Split("|"c)
        Assert.Contains("Initial Catalog=../../example/App_Data/example.db;Data Source=127.0.0.1\SQLEXPRESS;", staging(0))
        ' The built string is also what the session holds afterwards, because Out evaluates the
        ' build before it reads the session value.
        Assert.Equal(staging(0), staging(1))
        web.Open(Page & "connection&staging=false")
        Assert.Contains(";Data Source=127.0.0.1;Use Procedure for Prepare=1;", web.Out())
        ' A connection string already in the session wins over building one: abc comes back
        ' unchanged.
        web.Open(Page & "connection&kept=abc")
        Assert.Equal("abc|abc", web.Out())
    End Sub

    <Fact>
    Public Sub NewSaveSavesTheDataSetInOneTransaction()
        ' doc=0 finds no header, so a new document and its first detail line are written. Out
        ' reports 1 on success.
        web.Open(Page & "newsave&doc=0&line=a")
        Assert.Equal("1", web.Out())
        Dim doc As String = Browser.Sql("select max(Document_Id) from FIN_CLIENT_DOCUMENT")
        Assert.Equal("1|a", Browser.Sql("select DocumentDetail_Id, Description from fin_client_document_detail where Document_Id=" & doc))
        web.Open(Page & "newsave&doc=" & doc & "&line=b")
        ' drop=1 deletes the first loaded detail (a), so after line b on the previous request and
        ' c here the details are numbered 2 and 3.
        web.Open(Page & "newsave&doc=" & doc & "&line=c&drop=1")
        Assert.Equal("1", web.Out())
        Assert.Equal("changed", Browser.Sql("select Description from FIN_CLIENT_DOCUMENT where Document_Id=" & doc))
        Assert.Equal("2|b" & vbLf & "3|c", Browser.Sql("select DocumentDetail_Id, Description from fin_client_document_detail where Document_Id=" & doc & " order by 1"))
        ' fail=1 adds a maxid row with no table name, which makes the save report -1. No new
        ' header and no detail z may remain, so the whole data set must have been rolled back.
        web.Open(Page & "newsave&doc=0&line=z&fail=1")
        Assert.Equal("-1", web.Out())
        Assert.Equal(doc, Browser.Sql("select max(Document_Id) from FIN_CLIENT_DOCUMENT"))
        Assert.Equal("0", Browser.Sql("select count(*) from fin_client_document_detail where Description='z'"))
    End Sub

    <Fact>
    Public Sub MultipleRowsSaveAndListings()
        ' The start job is opened first so the session already exists when the form is posted.
        web.Open(Page & "start")
        ' No chkActive is posted, so Active is stored as 0, and 2/3/2004 is read day first as
        ' 2004-03-02.
        web.Post(Page & "multisave", "txtUserId", "", "txtUserName", "multi", "txtEmail", "m@x", "txtGroupId", "3", "txtBirthDate", "2/3/2004")
        Dim id As String = Browser.Sql("select maxid from maxid where tablename='[User]'")
        Assert.Equal("multi|m@x|3|2004-03-02 00:00:00|0", Browser.Sql("select UserName, Email, GroupId, BirthDate, Active from [User] where User_ID=" & id))
        web.Open(Page & "start&mode=2&idvalue=" & id)
        ' An empty group field is stored as null and shows as an empty field, while chkActive=on
        ' stores 1.
        web.Post(Page & "multisave&mode=2&idvalue=" & id, "txtUserId", id, "txtUserName", "multi2", "txtGroupId", "", "chkActive", "on")
        Assert.Equal("multi2||1", Browser.Sql("select UserName, GroupId, Active from [User] where User_ID=" & id))
        ' The grid-prefixed controls inside pnlGrid are saved as a new row: txtValue fills
        ' UserName and 1/2/2003 becomes 2003-02-01.
        web.Post(Page & "groupsave", "txtValue", "grouped", "txtDate", "1/2/2003")
        Assert.Equal("grouped|2003-02-01 00:00:00", Browser.Sql("select UserName, BirthDate from [User] where User_ID=(select maxid from maxid where tablename='[User]')"))
        ' The saved message was left by the earlier save and shows on the next page opened.
        ' Without a job, the listing binds CurrentQuery, which selects the admin row.
        web.Open("ListJobs.aspx?SessionTransferRefNo=1")
        Assert.Contains("window.alert('Data Saved')", web.Html)
        Assert.Contains("<td>admin</td>", web.Html)
        ' Opening the page in mode 3 with a GET removes the row, and it queues the saved message
        ' again, which the query listing shows.
        web.Open(Page & "multisave&mode=3&idvalue=" & id)
        Assert.Equal("0", Browser.Sql("select count(*) from [User] where User_ID=" & id))
        web.Open("ListJobs.aspx?SessionTransferRefNo=1&job=query")
        Assert.Contains("<td>admin@example.org</td>", web.Html)
        Assert.Contains("window.alert('Data Saved')", web.Html)
        ' CurrentQuery lists all users, and the where text User_ID<>1 keeps admin out.
        web.Open("ListJobs.aspx?SessionTransferRefNo=1&job=where")
        Assert.Contains("<td>UserName</td>", web.Tags())
        Assert.DoesNotContain("<td>admin</td>", web.Html)
        web.Open("ListJobs.aspx?SessionTransferRefNo=1&job=querywhere")
        Assert.Contains("<td>admin@example.org</td>", web.Html)
        ' The message was used up by the previous listing, so it is absent here.
        web.Open("ListJobs.aspx?SessionTransferRefNo=1&job=dataset")
        Assert.Contains("<td>Role</td>", web.Tags())
        Assert.DoesNotContain("Data Saved", web.Html)
        ' With DeleteConfirmation turned off, mode 2 renders without the deleteconfirm hook.
        web.Open("NoConfirmEdit.aspx?SessionTransferRefNo=1&mode=2")
        Assert.Contains("var mode=2;", web.Html)
        Assert.DoesNotContain("deleteconfirm", web.Html)
    End Sub

    <Fact>
    Public Sub DropDownListsFromWordsQueryAndReader()
        web.Open(Page & "dropdowns&id=1")
        ' The fixed word list alternates value;text, so A;Alpha;B;Beta gives two options, and B is
        ' selected by value.
        Assert.Contains("<select name=""ddlFixed"" id=""ddlFixed""><option value=""A"">Alpha</option><option selected=""selected"" value=""B"">Beta</option></select>", web.Tags())
        ' Lists filled from a query or a reader start with an empty option. The query list selects
        ' by the id from the request, and the reader list selects by its text, admin.
        Assert.Contains("<select name=""ddlQuery"" id=""ddlQuery""><option value=""""></option><option selected=""selected"" value=""1"">admin</option>", web.Tags())
        Assert.Contains("<select name=""ddlReader"" id=""ddlReader""><option value=""""></option><option selected=""selected"" value=""A"">admin</option>", web.Tags())
    End Sub

    <Fact>
    Public Sub FillDataGridShowsTheBaseTable()
        web.Open(Page & "fillgrid&table=[User]")
        ' fillgrid binds the table named in the request, so the admin row (User_ID 1) shows.
        Assert.Contains("<td>1</td><td>admin</td>", web.Html)
    End Sub

    <Fact>
    Public Sub SaveGridControlsUpdatesOrInserts()
        web.Open(Page & "start")
        ' Key 9999 finds no row, so a new one is inserted and its key comes back. This posted date
        ' is read month first: 12/25/2020 is stored as 2020-12-25.
        web.Post(Page & "gridsave", "txtKey", "9999", "txtValue", "grid one", "txtDate", "12/25/2020")
        Dim id As String = web.Out()
        Assert.Equal("grid one|2020-12-25 00:00:00", Browser.Sql("select UserName, BirthDate from [User] where User_ID=" & id))
        ' An existing key updates that row in place, and an empty date field stores null.
        web.Post(Page & "gridsave", "txtKey", id, "txtValue", "grid two", "txtDate", "")
        Assert.Equal(id, web.Out())
        Assert.Equal("grid two|", Browser.Sql("select UserName, BirthDate from [User] where User_ID=" & id))
        Browser.Sql("delete from [User] where User_ID=" & id)
        ' The row was deleted just before, and with an empty key and no date the save throws. The
        ' page reports that as error| plus the message.
        web.Post(Page & "gridsave", "txtKey", "", "txtValue", "x")
        Assert.StartsWith("error|", web.Out())
    End Sub

    <Fact>
    Public Sub FilterGroupsJoinWithAndMembersWithOr()
        web.Open(Page & "start")
        web.Post(Page & "filter&text=ab", "txtUserName", "jo", "txtEmail", "x@y", "txtGroupId", "3", "chkActive", "on", "chkName", "on", "rdoMail", "rdoMail")
        ' Each filter group is parenthesised and groups are joined with " and ". The groups are
        ' sorted before comparison, so their order does not matter.
        Dim groups As String() = web.Out().Split({" and "}, StringSplitOptions.None)
        Assert.Equal({"([User].Active = 1)", "([User].GroupId = 3)", "([User].UserName like '%jo%' OR [User].Email like '%x@y%')", "(u.UserName like '%{1}%' OR {0}.Email like '%{1}%')"}, groups.OrderBy(Function(g) g))
    End Sub

    <Fact>
    Public Sub AssociatedLabelsAndPresentationLayer()
        ' SetBO exposes the field's label text and whether its value is checked. UserName gives
        ' False, Active gives True.
        web.Open(Page & "setbo&field=UserName")
        Assert.Equal("Name of the user|False", web.Out())
        web.Open(Page & "setbo&field=Active")
        Assert.Equal("Is active|True", web.Out())
        ' enable is called with False, so txtEmail renders disabled. disable renders txtEmail
        ' read-only and txtUserName disabled.
        web.Open(Page & "enable")
        Assert.Contains("name=""txtEmail"" disabled=""disabled""", web.Html)
        web.Open(Page & "disable")
        Assert.Contains("readonly=""ReadOnly"" name=""txtEmail""", web.Html)
        Assert.Contains("name=""txtUserName"" disabled=""disabled""", web.Html)
    End Sub

    <Fact>
    Public Sub LoadFromBusinessObjectAndClearQueryFields()
        ' The object's date of 3 February 2001 is shown day first. The group id Long.MaxValue
        ' leaves txtGroupId without a value, and Active 1 checks the box.
        web.Open(Page & "object&mode=2")
        Assert.Contains("value=""bo name"" name=""txtUserName""", web.Html)
        Assert.Contains("value=""03/02/2001"" name=""txtBirthDate""", web.Html)
        Assert.Contains("<input type=""text"" name=""txtGroupId""", web.Html)
        Assert.Contains("checked=""checked""", web.Html)
        ' The plain load shows the same date month first, as 02/03/2001, and renders the fields
        ' disabled. Without a date the field has no value.
        web.Open(Page & "object&mode=2&load=plain")
        Assert.Contains("value=""02/03/2001"" name=""txtBirthDate"" disabled=""disabled""", web.Html)
        web.Open(Page & "object&mode=2&load=plain&nodate=1")
        Assert.Contains("<input type=""text"" name=""txtBirthDate"" disabled=""disabled""", web.Html)
        ' In mode 4 the query field names take the txt_db_s_ prefix.
        web.Open(Page & "query&mode=4")
        Assert.Contains("<input type=""text"" name=""txt_db_s_UserName""", web.Html)
    End Sub

    <Fact>
    Public Sub DuplicatesAndActivityLog()
        ' Another row (admin, id 1) already holds the name, so the plain check reports 1. The
        ' company check reports 0. Checking the row against itself gives 0 for both.
        web.Open(Page & "dup&id=9&name=admin")
        Assert.Equal("1|0", web.Out())
        web.Open(Page & "dup&id=1&name=admin")
        Assert.Equal("0|0", web.Out())
        ' Each log row holds the client address and the menu, screen, tab and content joined with
        ' the action letter. The rows go to star_log_activity unless another table is named, and
        ' the company-id variant stores company 9 in its own column.
        web.Open(Page & "log")
        Assert.Contains("|127.0.0.1||MenuScreenTabContentT|", Browser.Sql("select * from star_log_activity"))
        Assert.Contains("5|127.0.0.1||MenuScreenTabContentU|", Browser.Sql("select * from Fin_Activity_Log"))
        Assert.Contains("6|127.0.0.1||MSTCX|", Browser.Sql("select * from Fin_Activity_Log where Company_Id=9"))
    End Sub

    <Fact>
    Public Sub ClientScripts()
        ' A script that carries its own tags, in any case, must not stand inside the //<![CDATA[ wrapper.
        Const Wrapped As String = "(?s)CDATA\[(?:(?!</script>).)*<script language=JavaScript>"
        ' Expected results: a script that brings its own tags is written as given, plain code gets
        ' wrapped, the return alert is followed by the redirect, the focus call is emitted, and
        ' the hidden control is styled display:none.
        web.Open(Page & "scripts")
        Assert.Contains("<script language='javascript'>var a1=1;</script>", web.Html)
        Assert.Contains("var a2=2;alert(""hello one"");", web.Html)
        Assert.Contains("alert('bye');" & vbCr & "window.location.href = 'UserList.aspx';", web.Html)
        Assert.DoesNotMatch(Wrapped, web.Html)
        Assert.Contains("document.getElementById('txtUserName').focus();", web.Html)
        Assert.Contains("name=""txtGroupId"" id=""txtGroupId"" style=""display:none""", web.Html)
        ' RedirectUrl turns Master into /Master.aspx, and the test expects ValidSession to be
        ' False here.
        Assert.Equal("/Master.aspx|False", web.Out())
        web.Open(Page & "popup")
        ' The popup opens with default features: location, status, scrollbars and a 100 by 100
        ' window.
        Assert.Contains("window.open('Popup.aspx','_blank','location=1,status=1,scrollbars=1,width=100,height=100');", web.Html)
        Assert.DoesNotMatch(Wrapped, web.Html)
        web.Open(Page & "scriptmanager")
        Assert.Contains("alert(""hello two"");", web.Html)
        Assert.Contains("<script language='javascript'>var a3=3;</script>", web.Html)
        ' The transfer job must end the request on SessionTransfer.aspx.
        web.Open(Page & "transfer")
        Assert.Equal("/SessionTransfer.aspx", web.Url)
    End Sub

    <Fact>
    Public Sub MailWithAttachmentReachesTheServer()
        ' A fresh address on every run lets Received find exactly one message, even when the mail
        ' folder still holds mail from earlier runs.
        Dim html As String = Guid.NewGuid().ToString("N") & "@example.org"
        web.Open(Page & "start")
        ' Only the file name is kept from a full Windows path, and the upload is stored under the
        ' session's own folder. The relative path in the second post is handled the same way.
        web.PostFile(Page & "mail&to=" & html, "attach", "C:\docs\note.txt", "attached text")
        Assert.Equal("True", web.Out())
        Assert.Contains("window.alert('Mail Succeeded')", web.Html)
        Dim mail As String = Received(html)
        Assert.Contains("From: from@example.org", mail)
        Assert.Contains("Cc: cc@example.org", mail)
        Assert.Contains("X-RcptTo: " & html & ", cc@example.org, bcc@example.org", mail)
        Assert.Contains("content-type: text/html", mail)
        Assert.Contains("name=note.txt", mail)
        Assert.True(File.Exists(Path.Combine(Browser.Root, "tests/site/frb/mails", web.SessionId, "note.txt")))
        web.PostFile(Page & "mail&to=" & html, "attach", "docs/other.txt", "other text")
        Assert.Equal("True", web.Out())
        Assert.True(File.Exists(Path.Combine(Browser.Root, "tests/site/frb/mails", web.SessionId, "other.txt")))
        Dim plain As String = Guid.NewGuid().ToString("N") & "@example.org"
        ' plain=1 sends a text/plain body instead of the HTML one.
        web.Open(Page & "mail&plain=1&to=" & plain)
        Assert.Contains("Content-Type: text/plain", Received(plain))
        ' With the mail server unreachable, the send reports False and the page alerts instead of
        ' failing.
        web.Open(Page & "mailfail")
        Assert.Equal("False", web.Out())
        Assert.Contains("window.alert('Message could not be sent.')", web.Html)
    End Sub

    Friend Shared Function Received(ByVal address As String) As String
        ' Reads every file in the mail folder and returns the one message whose text holds the
        ' subject for this address. Single throws when there is none or more than one.
        Return Directory.GetFiles(Path.Combine(Browser.Root, "example/App_Data/mail/new")).Select(Function(f) File.ReadAllText(f)).Single(Function(m) m.Contains("Subject " & address))
    End Function

    <Fact>
    Public Sub FileUploadAndDelivery()
        web.Open(Page & "start")
        ' The output lists: selected, file name without path, content type, length (5 for hello)
        ' and the text decoded from that many bytes.
        web.PostFile(Page & "upload", "fileUp", "C:\docs\in.txt", "hello")
        Assert.Equal("True|in.txt|text/plain|5|hello", web.Out())
        web.Open(Page & "upload")
        ' With no file posted, the fields are False, empty, empty, 0 and empty.
        Assert.Equal("False|||0|", web.Out())
        web.Open(Page & "deliver")
        ' DeliverFile sends only 20 bytes, which is exactly the length of <?xml version="1.0"?,
        ' the start of web.config.
        Assert.Equal("<?xml version=""1.0""?", web.Html)
        Assert.Contains("Content-Type: text/xml", web.Headers)
        Assert.Contains("filename=config.xml", web.Headers)
    End Sub

    <Fact>
    Public Sub ErrorLoggerAppendsLinesWithTheOffset()
        Dim log As String = Path.Combine(Browser.Root, "tests/site/error.log")
        ' Existing lines are counted first, so only the lines this request appends are checked.
        Dim before As Integer = If(File.Exists(log), File.ReadAllLines(log).Length, 0)
        web.Open(Page & "errorlog")
        Dim lines As String() = File.ReadAllLines(log).Skip(before).ToArray()
        Dim offset As Integer = TimeZoneInfo.Local.GetUtcOffset(Date.Now).Hours
        Assert.Equal(2, lines.Length)
        ' The offset is written with a + sign only when positive. A negative value carries its own
        ' minus sign, zero has no sign, and only whole hours are shown.
        Assert.Matches(":: WELMERIA:Erroron: PAGEJOBS:\d+\.\d+\.\d+ @ \d+:\d+:\d+ \(GMT " & If(offset > 0, "\+", "") & offset & "\): Error Message :: first ::", lines(0))
        ' The inner exception gets its own second line.
        Assert.EndsWith(":: inner ::", lines(1))
    End Sub
End Class
