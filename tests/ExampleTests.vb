Imports Xunit

' The SHARC_Page jobs as the example's users meet them (example/start must be running).
<Collection("host")>
Public Class ExampleTests
    ''' <summary>
    ''' xUnit never runs tests of one collection in parallel, so these tests and PageJobsTests take
    ''' turns on the shared running site and its database.
    ''' </summary>
    <Fact>
    Public Sub LoginChecksTheHashedPassword()
        Dim web As New Browser
        web.Open("Login.aspx")
        ' A wrong password keeps the user on the login form with the error text. Only the matching
        ' password moves the browser on to the user list.
        web.Post("Login.aspx", "txtUserName", "admin", "txtPassword", "wrong", "btnLogin", "Login")
        Assert.Contains("Wrong user name or password.", web.Html)
        web.Post("Login.aspx", "txtUserName", "admin", "txtPassword", "admin", "btnLogin", "Login")
        Assert.Equal("/UserList.aspx", web.Url)
    End Sub

    <Fact>
    Public Sub SessionGuardRedirectsToTheLoggedOutScreen()
        Dim web As New Browser
        ' With no session the guard ends the request on the login page. SessionTransferRefNo=1 in
        ' the query string is accepted in its place.
        web.Open("UserList.aspx")
        Assert.Equal("/Login.aspx", web.Url)
        web.Open("UserList.aspx?SessionTransferRefNo=1")
        Assert.Equal("/UserList.aspx", web.Url)
        ' On the second host, port 8081, the same parameter carries the admin page on to the
        ' module's index page instead.
        Dim admin As New Browser(8081)
        admin.Open("ModuleAdministration/Admin.aspx?SessionTransferRefNo=1")
        Assert.Equal("/ModuleAdministration/index.aspx", admin.Url)
    End Sub

    <Fact>
    Public Sub AddEditAndDeleteAUserFromTheForm()
        Dim web As New Browser
        web.Login()
        web.Open("UserEdit.aspx")
        ' The apostrophe in o'neil has to survive being quoted, and the birth date is read day
        ' first, so 25/12/1990 is stored as 1990-12-25.
        web.Post("UserEdit.aspx", "txtUserId", "", "txtUserName", "o'neil", "txtEmail", "o@x.org", "txtBirthDate", "25/12/1990", "ddlRole", "S", "chkActive", "on", "btnSave", "Save")
        Assert.Equal("/UserList.aspx", web.Url)
        ' The saved message appears once, on the page the form returns to, and is gone when that
        ' page is opened again.
        Assert.Contains("window.alert('Data Saved')", web.Html)
        web.Open("UserList.aspx")
        Assert.DoesNotContain("Data Saved", web.Html)
        Dim id As String = Browser.Sql("select User_ID from [User] where UserName='o''neil'")
        ' New keys come from the maxid table, so the inserted User_ID must equal that table's
        ' counter for [User].
        Assert.Equal(Browser.Sql("select maxid from maxid where tablename='[User]'"), id)
        Assert.Equal("o@x.org|1990-12-25 00:00:00|S|1", Browser.Sql("select Email, BirthDate, Role, Active from [User] where User_ID=" & id))

        web.Open("UserEdit.aspx?mode=2&idvalue=" & id)
        Assert.Contains("value=""25/12/1990"" name=""txtBirthDate""", web.Html)
        Assert.Contains("<option selected=""selected"" value=""S"">", web.Html)
        ' In mode 2 the page hooks the save button to the deleteconfirm script. NoConfirmEdit in
        ' PageJobsTests checks the opposite case.
        Assert.Contains("window.frmEntry.btnSave.onclick=deleteconfirm", web.Html)
        ' chkActive is left out of the post, so Active is stored as 0. The empty email is stored
        ' empty, and 1/2/1991 becomes 1991-02-01.
        web.Post("UserEdit.aspx?mode=2&idvalue=" & id, "txtUserId", id, "txtUserName", "oneil", "txtEmail", "", "txtBirthDate", "1/2/1991", "ddlRole", "C", "btnSave", "Save")
        Assert.Equal("oneil||1991-02-01 00:00:00|C|0", Browser.Sql("select UserName, Email, BirthDate, Role, Active from [User] where User_ID=" & id))

        web.Open("UserEdit.aspx?mode=3&idvalue=" & id)
        Assert.Contains("value=""oneil"" name=""txtUserName"" disabled=""disabled""", web.Html)
        ' Posting the read-only mode 3 form is what removes the row.
        web.Post("UserEdit.aspx?mode=3&idvalue=" & id, "btnSave", "Save")
        Assert.Equal("0", Browser.Sql("select count(*) from [User] where User_ID=" & id))
    End Sub

    <Fact>
    Public Sub CaptionsComeFromTheTranslationTable()
        Dim web As New Browser
        web.Login()
        web.Open("UserList.aspx?Lang=FR")
        Assert.Contains("<span id=""lblTitle"">Utilisateurs</span>", web.Html)
        Assert.Contains("value=""Ajouter"" id=""btnAdd""", web.Html)
        Assert.Contains("<td>Nom</td>", web.Html)
        Assert.Contains(">Modifier</a>", web.Html)
        Assert.Contains(">Supprimer</a>", web.Html)
        web.Open("UserEdit.aspx?Lang=nl")
        Assert.Contains("value=""Opslaan"" id=""btnSave""", web.Html)
        Assert.Contains(">Terug</a>", web.Html)
        ' An unknown code keeps the language chosen earlier in the same session, so the Dutch
        ' caption stays.
        web.Open("UserEdit.aspx?Lang=xx")
        Assert.Contains(">Terug</a>", web.Html)
        ' translation=true brings back the English caption.
        web.Open("UserEdit.aspx?translation=true")
        Assert.Contains(">Back</a>", web.Html)
    End Sub
End Class
