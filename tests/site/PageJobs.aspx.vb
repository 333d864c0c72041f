' Test-only page: runs the SHARC_Page job that ?job= names and writes what it sees into litOut.
Imports System.Configuration
Imports System.Globalization
Imports System.Web.UI.HtmlControls

Public Class PageJobs
    Inherits SHARC_Page

    ''' <summary>
    ''' Shared across every request in the application, so the unload handler of one request leaves
    ''' the state for the next start job to report.
    ''' </summary>
    Public Shared LastState As ConnectionState
    ''' <summary>
    ''' Each protected field is filled by ASP.NET from the markup control with the same ID.
    ''' </summary>
    Protected litOut As Literal
    Protected ddlFixed, ddlQuery, ddlReader, ddlRole As SHARCDropDownList
    Protected grdRows As SHARCDataGrid
    Protected pnlUser, pnlGrid As Panel
    Protected txtUserName, txtEmail, txtBirthDate, txtGroupId As SHARCTextBox
    Protected chkActive, chkName As SHARCCheckBox
    Protected rdoMail As SHARCRadioButton
    Protected fileUp As HtmlInputFile

    Private Sub Out(ByVal ParamArray values() As Object)
        litOut.Text &= "<pre id=""out"">" & HttpUtility.HtmlEncode(String.Join("|", values)) & "</pre>"
    End Sub

    Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Select Case Request("job")
            Case "start"
                Out(conString, DataLayer.sharcCommandTimeout, Session("sharc_listing_itemsperpage"), CInt(Mode), IdValue, LastState, CultureInfo.CurrentUICulture.DateTimeFormat.ShortDatePattern)
            Case "dbmode"
                ' The cached connection string is cleared so the next request rebuilds it for the
                ' new database mode.
                Session("DatabaseMode") = Request("staging")
                Session("connectionstring") = ""
            Case "savekeys"
                DoNoTranslate = False
            Case "keys"
                ' Lists the keys an earlier savekeys request left in the session, in the order
                ' they were stored.
                Out(String.Join(",", CType(Session("TranslationKeys"), shFieldonPage()).Select(Function(f) f.TranslationKey)))
            Case "dropdowns"
                PopulateDropDownList(ddlFixed, FixedSetOfWords:="A;Alpha;B;Beta", SelectedValue:="B")
                PopulateDropDownList(ddlQuery, "select User_ID, UserName from [User] order by User_ID", SelectedValue:=Request("id"))
                PopulateDropDownList(ddlReader, dr:=sharcExecute("select Role, UserName from [User] order by User_ID", enum_SharcExecType.ExecReader), SelectedText:="admin")
            Case "fillgrid"
                BaseTableName = Request("table")
                FillDataGrid(grdRows)
            Case "gridsave"
                ' Search mode is set before saving; under it the key in txtKey decides between
                ' update and insert.
                Mode = shPageMode.shPageMode_Search
                Try
                    SaveGridControlsToTable(pnlGrid, "[User]")
                    ' GIdentityValue holds the key of the row just inserted or updated.
                    Out(GIdentityValue)
                Catch ex As Exception
                    Out("error", ex.Message)
                End Try
            Case "multisave"
                IdField = "User_ID"
                SaveTable_MultipleRows("[User]")
            Case "groupsave"
                IdField = "User_ID"
                SaveTable_SingleRow("[User]", "grid", pnlGrid)
            Case "connection"
                Session("DatabaseMode") = Request("staging")
                Session("connectionstring") = Request("kept")
                ' The build runs before the session is read, so the second value shows whatever
                ' the build left in the session.
                Out(New SHARC_Connection().BuildConnectionString(), Session("connectionstring"))
                Session("DatabaseMode") = ""
                ' The mode and connection string are restored so later requests in the same
                ' session go back to the normal database.
                Session("connectionstring") = conString
            Case "newsave"
                Dim ds As New DataSet
                For Each table As String In {"FIN_CLIENT_DOCUMENT", "fin_client_document_detail"}
                    ' Each table is named after its database table before being added, and CInt
                    ' keeps the id numeric.
                    Dim dt As DataTable = sharcExecute("select * from " & table & " where Document_Id=" & CInt(Request("doc")), enum_SharcExecType.ExecDataTable)
                    dt.TableName = table
                    ds.Tables.Add(dt)
                Next
                ' A missing header is added as id 0, described as new. An existing header has its
                ' description changed so the update path is used.
                If ds.Tables(0).Rows.Count = 0 Then ds.Tables(0).Rows.Add(0, "new") Else ds.Tables(0).Rows(0)("Description") = "changed"
                ' Marks the first loaded detail row as deleted rather than removing it from the
                ' table.
                If Request("drop") <> "" Then ds.Tables(1).Rows(0).Delete()
                ds.Tables(1).Rows.Add(0, 0, Request("line"))
                ' fail adds a maxid table whose only row has a null table name. The test expects
                ' the whole save to report -1 and keep nothing.
                If Request("fail") <> "" Then ds.Tables.Add("maxid").Columns.Add("tablename")
                If Request("fail") <> "" Then ds.Tables("maxid").Rows.Add(DBNull.Value)
                Out(New SHARC_NewSave().Save(ds))
            Case "filter"
                Out(BuildWhereCondtionFromFilterForm(pnlUser, Request("text")).ToString)
            Case "setbo"
                SetBO(Me, "[User]", Request("field"))
                Out(strFieldName, ValueChecked)
            Case "enable"
                SetEnablePresentationLayer(pnlUser, "[User]", False)
            Case "disable"
                SetDisabledPresentationLayer(pnlUser, "[User]")
            Case "object"
                ' Long.MaxValue is expected to leave txtGroupId without a value. dbActive 1 is
                ' expected to check chkActive.
                Dim bo As New UserBO With {.dbUserName = "bo name", .dbBirthDate = New Date(2001, 2, 3), .dbGroupId = Long.MaxValue, .dbRole = "s", .dbActive = 1}
                If Request("nodate") <> "" Then bo.dbBirthDate = DBNull.Value
                ' Both load paths fill only the controls inside pnlUser.
                If Request("load") = "plain" Then LoadDataToScreen(bo, "[User]", True, pnlUser) Else LoadDataToScreen_FromObject(bo, "[User]", False, pnlUser)
            Case "query"
                LoadQuery()
            Case "dup"
                Out(Duplicationcheck("[User]", "User_ID", Request("id"), "UserName", Request("name")), DuplicationcheckCompany("[User]", "User_ID", Request("id"), "UserName", Request("name"), "7"))
            Case "log"
                ' Without a table name the row goes to the default log table. The later calls name
                ' Fin_Activity_Log or pass a company id.
                LogActivityToDB("Menu", "Screen", "Tab", "Content", "T", 0)
                LogActivityToDB("Menu", "Screen", "Tab", "Content", "U", 5, "Fin_Activity_Log")
                LogActivityToDBWithCompanyId("M", "S", "T", "C", "W", 0, 0)
                LogActivityToDBWithCompanyId("M", "S", "T", "C", "X", 6, 9)
            Case "scripts"
                WriteClientScriptToBrowser("k1", "<script language='javascript'>var a1=1;</script>")
                WriteClientScriptToBrowser("k2", "var a2=2;")
                DisplayAlertMessage("hello one")
                DisplayReturnAlertMessage("bye", "UserList.aspx")
                SetControlFocus("txtUserName")
                SetNoCacheForSharcPage()
                MakeServerControlHidden(txtGroupId)
                Out(RedirectUrl(Response, "Master"), ValidSession)
            Case "scriptmanager"
                ' The ScriptManager is put first in the form so it exists before the alert and
                ' script are registered through it.
                Form.Controls.AddAt(0, New ScriptManager)
                DisplayAlertMessage("hello two", shRegisterJsScript.ScriptManager)
                WriteClientScriptManagerToBrowser("k3", "<script language='javascript'>var a3=3;</script>")
            Case "popup"
                OpenPopupWindows("Popup.aspx")
            Case "transfer"
                TransferSessionFromAspx2Asp("old.asp")
            Case "mail"
                Out(Send_Mail_Welmeria("from@example.org", Request("to"), "cc@example.org", "bcc@example.org", "Subject " & Request("to"), "<b>Body</b>", Request("plain") <> ""))
            Case "mailfail"
                Dim server As String = ConfigurationManager.AppSettings("smtpserver")
                ' AppSettings is shared by the whole application, so the server value is saved
                ' first and put back after the send.
                ConfigurationManager.AppSettings.Set("smtpserver", "unreachable.invalid")
                Out(Send_Mail_Welmeria("from@example.org", "to@example.org"))
                ConfigurationManager.AppSettings.Set("smtpserver", server)
            Case "upload"
                Dim upload As New SHARC_FileUpload
                Dim data As Byte() = upload.GetByteArrayFromFileField(fileUp)
                ' Only the first FileFieldLength bytes are decoded; with no file that length is 0
                ' and the text is empty.
                Out(upload.FileFieldSelected(fileUp), upload.FileFieldFilename(fileUp), upload.FileFieldType(fileUp), upload.FileFieldLength(fileUp), Text.Encoding.ASCII.GetString(data, 0, upload.FileFieldLength(fileUp)))
            Case "deliver"
                Dim upload As New SHARC_FileUpload
                Dim data As Byte() = upload.GetByteArrayFromImageFile(Server.MapPath("~/web.config"))
                ' Only the first 20 bytes of web.config are sent, as XML, under the download name
                ' config.xml.
                upload.DeliverFile(Me, data, "text/xml", 20, "config.xml")
            Case "errorlog"
                ' Constructing the logger is enough: the test expects it to append the message
                ' line and the inner exception's line to error.log.
                Dim logged As New SHARC_ErrorLogger("PageJobs", "first", New Exception("inner"))
        End Select
    End Sub

    Private Sub Page_Unload2(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Unload
        ' Records the connection state after the page is done, for the next start job to report.
        LastState = DataLayer.CnGlobal.State
    End Sub
End Class

''' <summary>
''' Sample object for the load jobs; each db-prefixed property is shown in the form control of the
''' same field name, as the object and setbo tests expect.
''' </summary>
Public Class UserBO
    Public Property dbUSER_ID As Integer = 5
    Public Property dbUserName As String
    Public Property dbEmail As String
    Public Property dbBirthDate As Object
    Public Property dbGroupId As Long
    Public Property dbRole As String
    Public Property dbActive As Integer
End Class
