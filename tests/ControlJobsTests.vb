Imports Xunit

' SHARC_UserPage's jobs through the test-only control tests/site/Jobs.ascx on ControlJobs.aspx.
<Collection("host")>
Public Class ControlJobsTests
    ''' <summary>
    ''' Port 8081 serves the test-only pages, and each test instance gets its own browser and
    ''' therefore its own cookies.
    ''' </summary>
    Private ReadOnly web As New Browser(8081)
    Private Const Page As String = "ControlJobs.aspx?job="

    ''' <summary>
    ''' Opening start with user=1 first means this browser is not sent to Login.aspx, which happens
    ''' to the stranger below, who skips that step.
    ''' </summary>
    Public Sub New()
        web.Open(Page & "start&user=1")
    End Sub

    <Fact>
    Public Sub ControlStartGuardModeAndDisplayMode()
        Dim stranger As New Browser(8081)
        stranger.Open(Page & "start")
        Assert.Equal("/Login.aspx", stranger.Url)
        web.Open(Page & "start&displaymode=2&mode=2&idvalue=4")
        ' The start job writes its values joined by |: index 0 holds the connection string, and
        ' indexes 1 to 5 hold the values checked next.
        Dim seen() As String = web.Out().Split("|"c)
        Assert.Contains("Initial Catalog=../../example/App_Data/example.db;Data Source=127.0.0.1;", seen(0))
        Assert.Equal({"10", "2", "4", "1", "shDisplayMode_ChildFrame"}, seen.Skip(1).Take(5))
        Assert.Contains("var mode=2;", web.Html)
        ' The post carries no mode or idvalue, so index 2 changes from 2 to 1 and index 3 becomes
        ' empty; the earlier GET's values are not kept.
        web.Post(Page & "start")
        Assert.Equal({"1", "", "1"}, web.Out().Split("|"c).Skip(2).Take(3))
        web.Open(Page & "start&displaymode=1")
        Assert.Equal("0", web.Out().Split("|"c)(4))
    End Sub

    <Fact>
    Public Sub SaveInsertsUpdatesAndDeletes()
        ' The check box posted as on is stored as 1, and 5/6/2007 is stored as 2007-06-05, so the
        ' date is read day first.
        web.Post(Page & "single", "jobs$txtUserName", "ctl one", "jobs$txtGroupId", "4", "jobs$txtBirthDate", "5/6/2007", "jobs$chkActive", "on")
        ' The row for [User] in the maxid table holds the key the insert used, which is how the
        ' new row is found.
        Dim id As String = Browser.Sql("select maxid from maxid where tablename='[User]'")
        Assert.Equal("ctl one|4|2007-06-05 00:00:00|1", Browser.Sql("select UserName, GroupId, BirthDate, Active from [User] where User_ID=" & id))
        web.Open(Page & "start&mode=2&idvalue=" & id)
        ' A box left empty stores NULL, which sqlite3 prints as nothing, and Active goes to 0
        ' because the unticked check box is not posted, as a browser does.
        web.Post(Page & "multi&mode=2&idvalue=" & id, "jobs$txtUserId", id, "jobs$txtUserName", "ctl two", "jobs$txtGroupId", "")
        Assert.Equal("ctl two||0", Browser.Sql("select UserName, GroupId, Active from [User] where User_ID=" & id))
        web.Post(Page & "groupsave&mode=2&idvalue=" & id, "jobs$txtKey", id, "jobs$txtValue", "ctl grouped")
        Assert.Equal("ctl grouped", Browser.Sql("select UserName from [User] where User_ID=" & id))
        ' Mode 3 deletes on a plain GET, with no postback needed.
        web.Open(Page & "single&mode=3&idvalue=" & id)
        Assert.Equal("0", Browser.Sql("select count(*) from [User] where User_ID=" & id))
        web.Open(Page & "start")
        ' Without mode or idvalue the multi job inserts, and the new key is again read from maxid.
        web.Post(Page & "multi", "jobs$txtUserName", "ctl three")
        id = Browser.Sql("select maxid from maxid where tablename='[User]'")
        Assert.Equal("ctl three", Browser.Sql("select UserName from [User] where User_ID=" & id))
        web.Open(Page & "multi&mode=3&idvalue=" & id)
        Assert.Equal("0", Browser.Sql("select count(*) from [User] where User_ID=" & id))
    End Sub

    <Fact>
    Public Sub GridSaveUpdatesInsertsAndNeedsAKey()
        ' The first post creates row 9001 from txtKey, and the second, without a mode, renames
        ' that same row, so the key decides which row is written.
        web.Post(Page & "gridsave&mode=4", "jobs$txtKey", "9001", "jobs$txtValue", "grid row")
        Assert.Equal("grid row", Browser.Sql("select UserName from [User] where User_ID=9001"))
        web.Post(Page & "gridsave", "jobs$txtKey", "9001", "jobs$txtValue", "grid row 2")
        Assert.Equal("grid row 2", Browser.Sql("select UserName from [User] where User_ID=9001"))
        ' Removed directly so the row does not stay in the shared example database.
        Browser.Sql("delete from [User] where User_ID=9001")
        web.Post(Page & "gridsave&mode=4", "jobs$txtKey", "", "jobs$txtValue", "x")
        ' An empty key gives this written error instead of a row.
        Assert.Equal("error|Primary Key is null", web.Out())
    End Sub

    <Fact>
    Public Sub LoadFromDatabaseAndBusinessObject()
        web.Open(Page & "load&mode=2&idvalue=1")
        Assert.Contains("value=""admin"" name=""jobs$txtUserName"" id", web.Html)
        Assert.Contains("name=""jobs$chkActive"" checked=""checked""", web.Html)
        web.Open(Page & "loaddelete&mode=3&idvalue=1")
        ' In delete mode the same values are shown, with the inputs disabled.
        Assert.Contains("value=""admin"" name=""jobs$txtUserName"" disabled=""disabled""", web.Html)
        web.Open(Page & "object&mode=2")
        Assert.Contains("value=""bo name"" name=""jobs$txtUserName"" id", web.Html)
        ' The object and plain jobs are pinned to different date texts, 03/02/2001 and 02/03/2001;
        ' the plain job also disables the box.
        Assert.Contains("value=""03/02/2001"" name=""jobs$txtBirthDate"" id", web.Html)
        web.Open(Page & "plain&mode=2")
        Assert.Contains("value=""02/03/2001"" name=""jobs$txtBirthDate"" disabled=""disabled""", web.Html)
        web.Open(Page & "plain&mode=2&nodate=1")
        ' With nodate=1 the box renders with no value attribute.
        Assert.Contains("<input type=""text"" name=""jobs$txtBirthDate"" disabled=""disabled""", web.Html)
    End Sub

    <Fact>
    Public Sub SearchWhereClauseAndQueryClearing()
        web.Post(Page & "search&mode=4", "jobs$txtUserName", "ad", "jobs$txtEmail", "x@y", "jobs$txtGroupId", "2", "jobs$txtBirthDate", "1/1/2000", "jobs$chkActive", "on")
        ' Each posted field becomes one condition joined by and, using like with a trailing %, <>,
        ' >, >= and =; the date stays as it was posted, the ticked box becomes 1, and the text
        ' starts with a space.
        Assert.Equal(" UserName like 'ad%' and Email<>'x@y' and GroupId>2 and BirthDate>='1/1/2000' and Active=1", web.Out())
        web.Open(Page & "query&mode=4")
        Assert.Contains("<input type=""text"" name=""txt_db_s_UserName""", web.Html)
    End Sub

    <Fact>
    Public Sub DropDownListsAndGrid()
        web.Open(Page & "dropdowns")
        ' Tags() removes the white space between tags, so the rendered options can be matched as
        ' one string.
        Assert.Contains("<option value=""A"">Alpha</option><option selected=""selected"" value=""B"">Beta</option></select>", web.Tags())
        Assert.Contains("id=""jobs_ddlQuery""><option value=""1"">admin</option>", web.Tags())
        ' The list filled from a reader begins with an empty option, unlike the list filled from a
        ' query above it.
        Assert.Contains("id=""jobs_ddlReader""><option value=""""></option><option selected=""selected"" value=""A"">admin</option>", web.Tags())
        web.Open(Page & "fillgrid")
        Assert.Contains("<td>admin</td>", web.Html)
    End Sub

    <Fact>
    Public Sub TranslationOfTheControl()
        web.Open(Page & "fillgrid&Lang=DE")
        Assert.Contains("<span id=""jobs_lblTitle"">Benutzer</span>", web.Html)
        Assert.Contains("value=""Neu"" id=""jobs_btnGo""", web.Html)
        Assert.Contains(">Zurueck</a>", web.Html)
        Assert.Contains("<a id=""jobs_lnkTo"">Speichern</a>", web.Html)
        Assert.Contains(">Bearbeiten</a>", web.Html)
        Assert.Contains(">Loeschen</a>", web.Html)
        ' The same fillgrid request then shows the untranslated title, so the notranslation job's
        ' effect lasts into this browser's later requests.
        web.Open(Page & "notranslation")
        web.Open(Page & "fillgrid&Lang=DE")
        Assert.Contains("<span id=""jobs_lblTitle"">untranslated</span>", web.Html)
    End Sub

    <Fact>
    Public Sub MailReachesTheServer()
        ' A new random address on each run keeps this message apart from earlier ones.
        Dim address As String = Guid.NewGuid().ToString("N") & "@example.org"
        web.PostFile(Page & "mail&to=" & address, "attach", "C:\docs\ctl.txt", "control file")
        Assert.Equal("True", web.Out())
        Assert.Contains("window.alert('Mail Succeeded')", web.Html)
        Dim mail As String = PageJobsTests.Received(address)
        Assert.Contains("From: from@example.org", mail)
        Assert.Contains("plain body", mail)
        Assert.Contains("ctl.txt", mail)
        ' This time the file name uses a forward-slash path, so both path styles are sent.
        web.PostFile(Page & "mail&to=" & address, "attach", "docs/ctl2.txt", "control file")
        Assert.Equal("True", web.Out())
    End Sub

    <Fact>
    Public Sub ScriptsAndChecks()
        web.Open(Page & "scripts")
        Assert.Contains("alert('hi \u0027you\u0027');", web.Html)
        Assert.Contains("alert('bye');" & vbCr & "window.location.href = 'List.aspx';", web.Html)
        Assert.Contains("document.getElementById('txtUserName').focus();", web.Html)
        ' The last of the five values shows a single quote doubled, as SQL text literals need.
        Assert.Equal("/Master.aspx|False|True|False|a''b", web.Out())
        web.Open(Page & "popup")
        Assert.Contains("window.open('Popup.aspx','_blank','location=1,status=1,scrollbars=1,width=100,height=100');", web.Html)
        web.Open(Page & "dup&id=9")
        Assert.Equal("1|0", web.Out())
        web.Open(Page & "transfer")
        ' Url holds the path of the last response, so it shows where the redirects ended.
        Assert.Equal("/SessionTransfer.aspx", web.Url)
    End Sub
End Class
