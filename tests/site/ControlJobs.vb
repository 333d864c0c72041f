' Test-only user control: runs the SHARC_UserPage job that ?job= names on ControlJobs.aspx,
' whose page signs in the user that ?user= names.
Public Class ControlHost
    Inherits Page

    Private Sub SignIn(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' A non-empty user value is stored as the session's user id before the page's controls run
        ' their jobs.
        If Request("user") <> "" Then Session("Utilizador_Id") = Request("user")
    End Sub
End Class

Public Class ControlJobs
    Inherits SHARC_UserPage

    Protected litOut As Literal
    Protected ddlFixed, ddlQuery, ddlReader As SHARCDropDownList
    Protected grdRows As SHARCDataGrid
    Protected pnlGrid As Panel

    ''' <summary>
    ''' Each call appends one pre block holding the values joined with | and HTML-encoded, which the
    ''' tests read back and split.
    ''' </summary>
    Private Sub Out(ByVal ParamArray values() As Object)
        litOut.Text &= "<pre id=""out"">" & HttpUtility.HtmlEncode(String.Join("|", values)) & "</pre>"
    End Sub

    ''' <summary>
    ''' The key field, base table and module name are set before any job runs, because the save,
    ''' load and query jobs below work on them.
    ''' </summary>
    Private Sub RunJob(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        IdField = "User_ID"
        BaseTableName = "[User]"
        ModuleName = "users"
        ' The same sample object feeds both load jobs. With nodate it carries DBNull.Value, which
        ' is why the date property is typed Object.
        Dim bo As New UserBO With {.dbUserName = "bo name", .dbBirthDate = New Date(2001, 2, 3), .dbRole = "s", .dbActive = 1}
        If Request("nodate") <> "" Then bo.dbBirthDate = DBNull.Value
        Select Case Request("job")
            Case "start"
                ' The output lists: connection string, items per page, mode, id, display mode, the
                ' session's display mode, and the number of translation keys cached for the
                ' request.
                Out(conString, shItemsPerPageInListing, CInt(Mode), IdValue, CInt(DisplayMode), Session("displaymode"), CType(CContext.Items("dsTranslationKeys"), DataSet).Tables(0).Rows.Count)
            Case "single"
                SaveTable_SingleRow("[User]")
            Case "multi"
                SaveTable_MultipleRows("[User]")
            Case "groupsave"
                ' Only controls inside pnlGrid whose names carry the grid prefix are saved.
                SaveTable_SingleRow("[User]", "grid", pnlGrid)
            Case "notranslation"
                shTranslationEnabled = False
            Case "gridsave"
                Try
                    ' A save that throws is reported in the output instead of failing the whole
                    ' request.
                    SaveGridControlsToTable(pnlGrid, "[User]", "grid")
                Catch ex As Exception
                    Out("error", ex.Message)
                End Try
            Case "load"
                ' CInt fails the request unless the id converts to an integer, so only a number is
                ' placed into the query text.
                LoadDataToScreen_FromDatabase("select * from [User] where User_ID=" & CInt(IdValue), "[User]")
            Case "loaddelete"
                LoadDelete_SingleTable("select * from [User] where User_ID=" & CInt(IdValue), "[User]")
            Case "object"
                LoadDataToScreen_FromObject(bo, "[User]")
            Case "plain"
                LoadDataToScreen(bo, "[User]", True)
            Case "search"
                ' Saves the search form's filter, then writes back what was left in the session
                ' under query_where_users.
                SaveQuery_Session()
                Out(Session("query_where_users"))
            Case "query"
                LoadQuery()
            Case "dropdowns"
                PopulateDropDownList(ddlFixed, FixedSetOfWords:="A;Alpha;B;Beta", SelectedValue:="B")
                PopulateDropDownList(ddlQuery, "select User_ID, UserName from [User] order by User_ID")
                ' The reader's first column becomes the option value and its second the text; the
                ' selection is made by text.
                PopulateDropDownList(ddlReader, dr:=sharcExecute("select Role, UserName from [User] order by User_ID", enum_SharcExecType.ExecReader), SelectedText:="admin")
            Case "fillgrid"
                FillDataGrid(grdRows)
            Case "mail"
                ' The mail method's boolean result is written out.
                Out(Send_Mail_Welmeria("from@example.org", Request("to"), "", "", "Subject " & Request("to"), "plain body"))
            Case "scripts"
                DisplayAlertMessage("hi 'you'")
                DisplayReturnAlertMessage("bye", "List.aspx")
                SetFocus("txtUserName")
                SetNoCacheForSharcPage()
                ' Both isNumeric results and the quote doubling are written out alongside the
                ' redirect URL and the session flag.
                Out(RedirectUrl(Response, "Master"), ValidSession, isNumeric("1.5"), isNumeric("x"), ReplaceSingleQuotesToDouble("a'b"))
            Case "popup"
                OpenPopupWindows("Popup.aspx")
            Case "transfer"
                TransferSessionFromAspx2Asp("old.asp")
            Case "dup"
                ' The plain duplicate check and the company variant (company 7) both look for the
                ' name admin, with the request's id as the row to leave out.
                Out(Duplicationcheck("[User]", "User_ID", Request("id"), "UserName", "admin"), DuplicationcheckCompany("[User]", "User_ID", Request("id"), "UserName", "admin", "7"))
        End Select
    End Sub
End Class
