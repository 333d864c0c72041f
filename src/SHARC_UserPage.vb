Imports WELMERIA.Web.Libraries.SHARC_AuxillaryFunctions
Imports WELMERIA.Web.Structures.WELMERIAStructures
Imports WELMERIA.Web.ServerControls
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.Configuration
Imports System.Configuration
Imports System.Text.RegularExpressions

''' <summary>
''' Base user control that data-entry screens inherit from. Init opens the database connection and
''' caches the translation rows. Load applies the login rules, sets the page mode and display mode
''' from the query string, and translates captions. The save, search and load routines all rely on
''' BuildColumnNameValueCollection, which walks the control tree and pairs each bound control with
''' its column. A derived page therefore only sets FieldName, TableName and data type on its
''' controls and calls the routine that fits the current Mode.
''' </summary>
Public Class SHARC_UserPage
    Inherits System.Web.UI.UserControl

#Region "Page Constants and Enums"

#Region "Code Page Enums"
    Public Enum shPage
        PageDefault = 0
        CanalDistribution_Display = 1
        AgeLimit_Display = 2
        Periods_Display = 3
        OptionalCoverages = 4
        Products_Display = 5
        FrontOfficeInterface = 6
        Simulation = 7
    End Enum
    ''' <summary>
    ''' The query-string "displaymode" value "1" maps to MainFrame (0) and "2" to ChildFrame (1).
    ''' Page_Load keeps the chosen value in session, so postbacks and later pages without the
    ''' parameter reuse it.
    ''' </summary>
    Public Enum shPageDisplayMode
        shDisplayMode_MainFrame = 0
        shDisplayMode_ChildFrame = 1
    End Enum
#End Region


#End Region
    ''' <summary>
    ''' Holds one bound control's part in a save, search or translation pass: the control itself,
    ''' its column, its normalised data type, its current value as text, and an optional comparison
    ''' symbol, primary-key flag or translation key. Builders append these one at a time with ReDim
    ''' Preserve.
    ''' </summary>
    Public Structure shFieldonPage
        Public objReference As Object
        Public TableName As String
        Public ColumnName As String
        Public DataType As WELMERIA.Web.Structures.WELMERIAStructures.shDataType
        Public Length As Short
        Public Value As String
        Public IsPrimaryKeyColumn As Boolean
        Public TranslationKey As String
        Public ComparisionSymbol As String
    End Structure
    ''' <summary>
    ''' Page operation, read from the "mode" query parameter in Page_Load and set to Insert when
    ''' absent. Every save and load routine branches on it, so it must be set before they run.
    ''' </summary>
    Protected Mode As WELMERIA.Web.Structures.WELMERIAStructures.shPageMode
    Protected BaseTableName As String
    Protected ModuleName As String
    ''' <summary>
    ''' Key column name. Save routines upper-case it before comparing it with control column names,
    ''' and use it in the WHERE clause of updates and deletes.
    ''' </summary>
    Protected IdField As String
    ''' <summary>
    ''' Key value. It comes from the "idvalue" query parameter in Edit and Delete mode, or from
    ''' get_next_id on Insert when the "maxid" setting is configured.
    ''' </summary>
    Protected IdValue As String
    ''' <summary>
    ''' When True, Page_Load skips page translation and Page_PreRender skips collecting translation
    ''' keys.
    ''' </summary>
    Protected DoNoTranslate As Boolean
    ''' <summary>
    ''' Captured when the control is constructed, so it refers to the request that created this
    ''' instance. Page_Init stores the translation DataSet in its Items, and TranslateCurrentPage
    ''' reads it from there during the same request.
    ''' </summary>
    Protected CContext As HttpContext = HttpContext.Current
    Protected DisplayMode As shPageDisplayMode
    ''' <summary>
    ''' Backing store for shItemsPerPageInListing, filled from session in Page_Init.
    ''' </summary>
    Protected sshItemsPerPageInListing As Short
    Dim parameter As Object
    ''' <summary>
    ''' Hidden mirror of Mode, assigned in Page_Load after the mode is resolved.
    ''' </summary>
    Protected WithEvents txtmode As New System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDisplaymode As New System.Web.UI.WebControls.TextBox
    Dim _LangCode As String
    ''' <summary>
    ''' Connection string used to open DataLayer. It is taken from session when cached there,
    ''' otherwise built by GetConnectionString.
    ''' </summary>
    Public conString As String

#Region "Diclaration of Data Layer Reference"
    ''' <summary>
    ''' Replaced by a new instance at the start of Page_Init, before the connection is opened. Every
    ''' query in this class goes through it via sharcExecute.
    ''' </summary>
    Protected DataLayer As New OleDBDataLayer
#End Region

#Region "Page Event Handlers- Load,Init,PreRender and Unload"

    ''' <summary>
    ''' Runs before Page_Load, which depends on what it prepares: an open connection, the
    ''' translation rows in CContext.Items and the listing page size. The translation lookup uses
    ''' the source page returned by getTranslationSourcePage rather than the raw path.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        Dim ds As DataSet
        Dim strsql As String
        DataLayer = New OleDBDataLayer
        Dim p_PageUrl As String
        p_PageUrl = Request.ServerVariables("PATH_INFO")
        If shTranslationEnabled Then
            p_PageUrl = getTranslationSourcePage(p_PageUrl)
        End If

        ' Session caches the connection string, so it is built once per session. Clearing the
        ' session, as the shDevelopmentMode setter does, forces a rebuild with the mode in force
        ' at that time.
        If Session.Contents("connectionstring") = "" Then
            conString = GetConnectionString()
            Session.Contents("connectionstring") = conString
        Else
            conString = Session.Contents("connectionstring")
        End If
        DataLayer.OpenConnection(conString)

        If shTranslationEnabled Then
            ' Single quotes are doubled so a path containing a quote stays inside the SQL literal;
            ' for example, /a'b.aspx becomes '/a''b.aspx'.
            strsql = "select * from sharc_translation where sourcepage='" & Replace(p_PageUrl, "'", "''") & "'"
            ds = sharcExecute(strsql, enum_SharcExecType.ExecDataSet)
            ' Kept in the per-request Items rather than in session, so each request reloads the
            ' keys for its own page.
            CContext.Items("dsTranslationKeys") = ds
        End If
        ' The config value is copied into session once; later requests read the page size from
        ' session.
        If Session.Contents("sharc_listing_itemsperpage") = "" Then
            Session.Contents("sharc_listing_itemsperpage") = ConfigurationManager.AppSettings("listing_itemsperpage")
        End If
        shItemsPerPageInListing = Session.Contents("sharc_listing_itemsperpage")

    End Sub
    ''' <summary>
    ''' Assembles an OLE DB connection string for SQL Server from five appSettings. Development mode
    ''' reads the keys with the _STAGING suffix; otherwise it reads the plain keys. A non-empty
    ''' instance name is appended after a backslash: machine DBSRV with instance SQL1 gives Data
    ''' Source=DBSRV\SQL1, while an empty instance leaves just DBSRV.
    ''' </summary>
    Protected Function GetConnectionString() As String
        Dim strConstring As String
        Dim strSQLPassword, strSQLUserName, strSQLMachineName, strSQLInstanceName, strSQLDatabaseName As String
        If shDevelopmentMode Then
            strSQLUserName = ConfigurationManager.AppSettings("SQLUSERNAME_STAGING")
            strSQLPassword = ConfigurationManager.AppSettings("SQLPASSWORD_STAGING")
            strSQLMachineName = ConfigurationManager.AppSettings("SQLMACHINENAME_STAGING")
            strSQLInstanceName = ConfigurationManager.AppSettings("SQLINSTANCENAME_STAGING")
            strSQLDatabaseName = ConfigurationManager.AppSettings("SQLDATABASENAME_STAGING")
            strConstring = "Provider=SQLOLEDB.1;Password=" & strSQLPassword & ";Persist Security Info=True;User ID=" & strSQLUserName & ";Initial Catalog=" & strSQLDatabaseName & ";Data Source=" & strSQLMachineName & _
                                                         IIf(strSQLInstanceName <> "", "\" & strSQLInstanceName, "") & ";Use Procedure for Prepare=1;Auto Translate=True;Packet Size=4096;Workstation ID=" & strSQLMachineName & _
                                                         ";Use Encryption for Data=False;Tag with column collation when possible=False"

        Else

            strSQLUserName = ConfigurationManager.AppSettings("SQLUSERNAME")
            strSQLPassword = ConfigurationManager.AppSettings("SQLPASSWORD")
            strSQLMachineName = ConfigurationManager.AppSettings("SQLMACHINENAME")
            strSQLInstanceName = ConfigurationManager.AppSettings("SQLINSTANCENAME")
            strSQLDatabaseName = ConfigurationManager.AppSettings("SQLDATABASENAME")
            strConstring = "Provider=SQLOLEDB.1;Password=" & strSQLPassword & ";Persist Security Info=True;User ID=" & strSQLUserName & ";Initial Catalog=" & strSQLDatabaseName & ";Data Source=" & strSQLMachineName & _
                                                         IIf(strSQLInstanceName <> "", "\" & strSQLInstanceName, "") & ";Use Procedure for Prepare=1;Auto Translate=True;Packet Size=4096;Workstation ID=" & strSQLMachineName & _
                                                         ";Use Encryption for Data=False;Tag with column collation when possible=False"
        End If

        Return strConstring


    End Function
    ''' <summary>
    ''' Applies only to URLs containing /ModuleAdministration, matched case-sensitively. Without a
    ''' non-empty bo_user_id in session, the request is sent to index.aspx. The exceptions are
    ''' index.aspx, Menu.aspx and Login.aspx, matched case-insensitively, so those pages stay
    ''' reachable without a redirect loop.
    ''' </summary>
    Private Sub SecurityCheckAndRedirect()
        Dim CurPage As String

        CurPage = Request.Url.ToString

        If (InStr(CurPage, "/ModuleAdministration", CompareMethod.Binary) > 0) Then
            If IsValidSessionVariable("bo_user_id") = False Then
                If InStr(CurPage, "/index.aspx", CompareMethod.Text) > 0 Or InStr(CurPage, "/Menu.aspx", CompareMethod.Text) > 0 Or _
                                   InStr(CurPage, "/Login.aspx", CompareMethod.Text) > 0 Then
                Else
                    Response.Redirect("index.aspx")
                End If

            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns True only when the key exists in session and its string form is non-empty. A missing
    ''' key and an empty string both give False.
    ''' </summary>
    Private Function IsValidSessionVariable(ByVal p_SessionVariableKey As String) As Boolean

        If Not (Session.Contents.Item((p_SessionVariableKey)) Is Nothing) Then
            If Not (Session.Contents((p_SessionVariableKey)).ToString = "") Then
                Return True
            End If
        End If
        Return False

    End Function
    ''' <summary>
    ''' Runs the login checks first, so a redirect ends the request before any mode handling or
    ''' translation.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim strcurrentpage As String
        Dim p_PageUrl As String
        Dim strTmpMode, strTmpDisplayMode As String
        p_PageUrl = Request.ServerVariables("PATH_INFO")
        SecurityCheckAndRedirect()

        ' The session transfer, login, session-expired and PendAppMail.aspx pages are exempt.
        ' Every other page needs a non-empty Utilizador_Id in session, or it is redirected to the
        ' LOGGEDOUTSCREEN setting, and Response.End stops further processing.
        If InStr(p_PageUrl, "/sessiontransfer.aspx", CompareMethod.Text) = 0 And InStr(p_PageUrl, "/login.aspx", CompareMethod.Text) = 0 And InStr(Request.ServerVariables("PATH_INFO"), "/Solbevel/sessionExpired.aspx", CompareMethod.Text) = 0 Then
            If InStr(p_PageUrl, "/PendAppMail.aspx", CompareMethod.Text) = 0 Then
                If Not Session.Contents("Utilizador_Id") Is Nothing Then
                    If Session.Contents("Utilizador_Id").ToString = "" Then
                        Response.Redirect(System.Configuration.ConfigurationManager.AppSettings("LOGGEDOUTSCREEN"))
                        Response.End()
                    End If
                Else
                    Response.Redirect(System.Configuration.ConfigurationManager.AppSettings("LOGGEDOUTSCREEN"))
                    Response.End()
                End If
            End If
        End If

        ' The language code comes from session. SetCurrentLanguage further down may replace it
        ' with the "Lang" query parameter.
        Me.LangCode = Session.Contents("langcode")
        strcurrentpage = Request.Url.GetLeftPart(UriPartial.Path)
        strcurrentpage = Microsoft.VisualBasic.Left(strcurrentpage, InStrRev(strcurrentpage, "/"))
        strTmpMode = Request.QueryString("mode")
        ' An absent mode defaults to Insert, so a page opened without parameters starts as a blank
        ' entry form.
        If strTmpMode = "" Then
            Mode = shPageMode.shPageMode_Insert
        Else
            ' The query value is converted to shPageMode, so it must be the numeric value of one
            ' of its members.
            Mode = Request.QueryString("mode")
        End If
        txtmode.Text = Mode

        ' Display mode is read from the query only on first load. "1" and "2" are saved to
        ' session, and an empty value takes the saved one. Any other value leaves DisplayMode at
        ' its default without saving it. Postbacks always use the session value.
        If IsPostBack = False Then
            strTmpDisplayMode = Request.QueryString("displaymode")
            If strTmpDisplayMode = "1" Then
                DisplayMode = shPageDisplayMode.shDisplayMode_MainFrame
                Session.Contents("displaymode") = DisplayMode
            ElseIf strTmpDisplayMode = "2" Then
                DisplayMode = shPageDisplayMode.shDisplayMode_ChildFrame
                Session.Contents("displaymode") = DisplayMode
            ElseIf strTmpDisplayMode = "" Then
                DisplayMode = Session.Contents("displaymode")
            End If
        Else
            DisplayMode = Session.Contents("displaymode")
        End If

        ' Only Edit and Delete work on an existing record, so only they read "idvalue". In Insert
        ' mode the id is produced during the save instead.
        Select Case Mode
            Case shPageMode.shPageMode_Edit, shPageMode.shPageMode_Delete
                IdValue = Request.QueryString("idvalue")
        End Select

        '------- Settings // Enabling Facility to enter date in DD/MM/YYYY Format--------
        sharcExecute("set dateformat dmy")

        ' Exposes the numeric mode to client script as a global "mode" variable; for example, "var
        ' mode=2;" for the member whose value is 2.
        Page.ClientScript.RegisterClientScriptBlock(Me.GetType, "mode", "<script language=javascript>" & vbCr & "var mode=" & Mode & ";" & vbCr & "</script>")
        ' Translation is skipped when the page runs with translation=true, because that request
        ' collects keys in Page_PreRender rather than showing translated text.
        If DoNoTranslate = False Then
            If Not Request.QueryString("translation") = "true" Then
                SHARC_AuxillaryFunctions.SetCurrentLanguage(Request.QueryString("Lang"), Me.LangCode)
                TranslateCurrentPage()
            End If
        End If

    End Sub
    ''' <summary>
    ''' With translation=true, gathers the translatable control keys after event handling has
    ''' finished. It stores the resulting array in session under TranslationKeys.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        Dim fldOnPage(-1) As shFieldonPage
        If LCase(Request.QueryString("translation")) = "true" And DoNoTranslate = False Then
            BuildObjectsToTranslateCollection(Me, fldOnPage)
            Session.Contents("TranslationKeys") = fldOnPage
        End If
    End Sub
    Private Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Unload

    End Sub

#End Region

#Region "Database related functionalities- Connection,Querying and Populating"
    ''' <summary>
    ''' Fills a drop-down from up to three sources in this order: fixed pairs, a SQL query, then a
    ''' reader passed in by the caller. Fixed words form a semicolon list of value;text pairs, so
    ''' "1;Yes;0;No" adds Yes (value 1) and No (value 0); the list needs an even number of entries.
    ''' Query and reader rows use column 0 as the value and column 1 as the text. SelectedText wins
    ''' over SelectedValue.
    ''' </summary>
    Public Sub PopulateDropDownList(ByVal objControl As DropDownList, Optional ByVal strQuery As String = "", Optional ByVal FixedSetOfWords As String = "", Optional ByVal SelectedText As String = "", Optional ByVal SelectedValue As String = "", Optional ByVal dr As OleDb.OleDbDataReader = Nothing, Optional ByVal FillBlankRow As Boolean = True)
        If FixedSetOfWords <> "" Then
            Dim strList() As String
            strList = Split(FixedSetOfWords, ";")

            Dim itemList(strList.Length / 2) As ListItem
            For i As Short = 0 To strList.Length - 1 Step 2
                itemList(i / 2) = New ListItem(strList(i + 1), strList(i))
                objControl.Items.Add(itemList(i / 2))
            Next
        End If


        If strQuery <> "" Then
            dr = sharcExecute(strQuery, enum_SharcExecType.ExecReader)
            ' When fixed words were already added, rows are appended item by item, because
            ' DataBind would replace the existing items.
            If FixedSetOfWords = "" Then
                objControl.DataSource = dr
                objControl.DataTextField = dr.GetName(1).ToString
                objControl.DataValueField = dr.GetName(0).ToString
                objControl.DataBind()
            Else
                While dr.Read()
                    objControl.Items.Add(New ListItem(dr(1), dr(0)))
                End While
            End If
            ' The reader is closed and cleared here, so the passed-reader block below is skipped
            ' after a query. The blank first row from FillBlankRow is therefore added only for a
            ' reader supplied by the caller.
            dr.Close()
            dr = Nothing
        End If


        If Not dr Is Nothing Then
            If FixedSetOfWords = "" Then
                objControl.DataSource = dr
                objControl.DataTextField = dr.GetName(1).ToString
                objControl.DataValueField = dr.GetName(0).ToString
                objControl.DataBind()
            Else
                While dr.Read()
                    objControl.Items.Add(New ListItem(dr(1), dr(0)))
                End While
            End If
            dr.Close()
            ' Inserted after binding so the blank entry ends up at index 0.
            If FillBlankRow = True Then objControl.Items.Insert(0, "")
        End If

        If SelectedText <> "" Then
            ' IndexOf on the FindByText result gives -1 for unknown text, which leaves nothing
            ' selected.
            objControl.SelectedIndex = objControl.Items.IndexOf(objControl.Items.FindByText(SelectedText))
        ElseIf SelectedValue <> "" Then
            objControl.SelectedValue = SelectedValue
        End If

    End Sub
    ''' <summary>
    ''' Pass-through to DataLayer, so every query shares the connection opened in Page_Init and any
    ''' transaction begun on it. The result depends on the exec type: a DataSet, an open reader the
    ''' caller must close, or a scalar. For the default NonQuery, SaveGridControlsToTable treats the
    ''' result as an affected-row count.
    ''' </summary>
    Public Function sharcExecute(ByVal SQL_Statement As String, Optional ByVal type As enum_SharcExecType = enum_SharcExecType.ExecNonQuery)
        Return DataLayer.sharcExecute(SQL_Statement, type)
    End Function

    ''' <summary>
    ''' Leaves text that parses as a Double under invariant culture unquoted; everything else is
    ''' quoted, with inner single quotes doubled. "12.5" and "-3" pass through bare. "12,5" is not
    ''' numeric under the Float style and becomes '12,5', and O'Neil becomes 'O''Neil'.
    ''' </summary>
    Private Function SqlNumber(ByVal p_Value As String) As String
        If isNumeric(p_Value) Then
            Return p_Value
        End If
        Return "'" & Replace(p_Value, "'", "''") & "'"
    End Function

    ''' <summary>
    ''' Reads the table's counter from the maxid table plus one and writes it back. With a stored
    ''' 41, the select gives 42, the update stores 42, and "42" is returned. When the scalar
    ''' compares equal to 0, a counter row starting at 1 is inserted and 1 is returned.
    ''' </summary>
    Private Function get_next_id(ByVal p_TableName As String) As String
        Dim maxid As String
        Dim str_Statement As String
        maxid = sharcExecute("select maxid+1 from maxid where tablename='" & p_TableName & "'", enum_SharcExecType.ExecScalar)
        If maxid = 0 Then
            str_Statement = "insert into maxid(tablename,maxid) values ('" & p_TableName & "',1)"
            sharcExecute(str_Statement)
            maxid = 1
        Else
            str_Statement = "Update maxid set maxid=" & maxid & " where tablename ='" & p_TableName & "'"
            sharcExecute(str_Statement)
        End If
        Return maxid
    End Function

    ''' <summary>
    ''' Begin and commit delegate to DataLayer, which owns the connection the transaction runs on.
    ''' </summary>
    Private Sub sharcBeginTransaction()
        DataLayer.sharcBeginTransaction()
    End Sub
    Public Sub sharcCommitTransaction()
        DataLayer.sharcCommitTransaction()
    End Sub
#End Region

#Region "Search Related Functionalities - Transfer Search Fields from Page to Session Object"
    ''' <summary>
    ''' Builds a WHERE clause from the search controls and keeps it in session under "query_where_"
    ''' plus ModuleName. Outside Search mode it stores an empty string there. Empty values and "-1",
    ''' the value of an unselected drop-down, add no criterion.
    ''' </summary>
    Protected Sub SaveQuery_Session()

        Dim CName, CData As String
        Dim where As String = ""
        Dim strCriteria As Object
        ' Starts with one blank entry, and the builder appends after it. The blank entry is
        ' skipped below because its value is empty.
        Dim fldOnPage(0) As shFieldonPage
        If Mode = shPageMode.shPageMode_Search Then
            BuildColumnNameValueCollection(Page, fldOnPage, "", shPageMode.shPageMode_Search)
            For Each strCriteria In fldOnPage
                CName = strCriteria.columnname
                CData = strCriteria.value
                If CData <> "" And CData <> "-1" Then
                    Select Case strCriteria.datatype
                        Case shDataType.sdtString
                            ' An "=" on a text field becomes a prefix match, so Ann with "="
                            ' yields NAME like 'Ann%'. Other symbols compare against the literal
                            ' directly.
                            If strCriteria.comparisionsymbol = "=" Then
                                where = where & " and " & CName & " like '" & Replace(CData, "'", "''") & "%'"
                            Else
                                where = where & " and " & CName & strCriteria.comparisionsymbol & "'" & Replace(CData, "'", "''") & "'"
                            End If
                        Case shDataType.sdtDecimal
                            ' A checkbox-style "on" counts as 1 for numeric columns.
                            If CData = "on" Then CData = 1
                            where = where & " and " & CName & strCriteria.comparisionsymbol & SqlNumber(CData)
                        Case shDataType.sdtDate
                            where = where & " and " & CName & strCriteria.comparisionsymbol & "'" & Replace(CData, "'", "''") & "'"
                        Case Else
                            where = ""
                    End Select
                End If
            Next
        End If
        ' Each criterion starts with " and ". Trimming and then cutting from position 4 drops the
        ' first "and", so " and A=1 and B=2" becomes " A=1 and B=2".
        If where <> "" Then where = Mid(Trim(where), 4)
        Session.Contents("query_where_" & ModuleName) = where


    End Sub

#End Region


#Region "Database Update Related functionalities- INSERT/UPDATE/DELETE"
    ''' <summary>
    ''' Inserts, updates or deletes one record of p_TableName from all page controls bound to it,
    ''' according to Mode, then sets session "saved" to "True". On Insert, the key column takes
    ''' IdValue and other empty values become NULL. For example, NAME O'Hara (string) and AGE 30
    ''' (decimal) give Insert into T(NAME,AGE) values ('O''Hara',30). In Edit they give Update T set
    ''' NAME='O''Hara' , AGE=30 where ID ='7'.
    ''' </summary>
    Public Sub SaveTable_MultipleRows(ByVal p_TableName As String)
        'Multiple Rows
        Dim CName As String = ""
        Dim CData As String = ""
        Dim strCriteria As Object
        Dim colnames As String = ""
        Dim strupdate As String = ""
        Dim values As String = ""
        Dim strinsert As String = ""
        Dim fldOnPage(-1) As shFieldonPage
        ' Upper-cased so the comparison with each column name below matches an upper-case
        ' FieldName.
        IdField = UCase(IdField)
        If Mode = shPageMode.shPageMode_Insert Or Mode = shPageMode.shPageMode_Edit Then
            If Mode = shPageMode.shPageMode_Insert Then
                If Not IdField = "" Then
                    ' Only the "maxid" setting generates ids here. With any other setting, IdValue
                    ' keeps whatever the page set, and the key column is written with that value.
                    If ConfigurationManager.AppSettings("Generation_Of_IdField_Values") = "maxid" Then
                        IdValue = get_next_id(p_TableName)
                    End If
                End If
            End If
            BuildColumnNameValueCollection(Page, fldOnPage, p_TableName, Mode)

            For Each strCriteria In fldOnPage
                CName = strCriteria.columnname
                CData = strCriteria.value
                If Mode = shPageMode.shPageMode_Insert And (CName = IdField) Then
                    CData = IdValue
                ElseIf CData = "" Then
                    CData = "NULL"
                End If
                colnames = colnames & "," & CName
                If Mode = shPageMode.shPageMode_Insert Then
                    If CData <> "NULL" Then
                        Select Case strCriteria.datatype
                            Case shDataType.sdtString
                                values = values & ",'" & Replace(CData, "'", "''") & "'"
                            Case shDataType.sdtDecimal
                                values = values & "," & SqlNumber(CData)
                            Case shDataType.sdtDate
                                values = values & ",'" & Replace(CData, "'", "''") & "'"
                        End Select
                    Else
                        values = values & ",NULL"
                    End If

                ElseIf Mode = shPageMode.shPageMode_Edit Then
                    If CData <> "NULL" Then
                        Select Case strCriteria.datatype
                            Case shDataType.sdtString
                                strupdate = strupdate & " , " & CName & "='" & Replace(CData, "'", "''") & "'"
                            Case shDataType.sdtDecimal
                                strupdate = strupdate & " , " & CName & "=" & SqlNumber(CData)
                            Case shDataType.sdtDate
                                strupdate = strupdate & " , " & CName & "='" & Replace(CData, "'", "''") & "'"
                        End Select
                    Else
                        strupdate = strupdate & " , " & CName & "=" & CData
                    End If
                End If
            Next
            If Mode = shPageMode.shPageMode_Insert Then
                If Not values = "" Then
                    ' Each piece was prefixed with a comma, so Mid(...,2) drops the leading one.
                    colnames = Mid(colnames, 2)
                    values = Mid(values, 2)
                    strinsert = "Insert into " & p_TableName & "(" & colnames & ") values (" & values & ")"
                End If
            ElseIf Mode = shPageMode.shPageMode_Edit Then
                If Not strupdate = "" Then
                    ' The update list starts with " , ", so Mid from 3 keeps " NAME=..." without
                    ' the comma. The key is compared as a quoted string.
                    strinsert = "Update " & p_TableName & " set " & Mid(strupdate, 3) & " where " & IdField & " ='" & Replace(IdValue, "'", "''") & "'"
                End If
            End If
            If Not strinsert = "" Then
                sharcExecute(strinsert)
            End If

        ElseIf Mode = shPageMode.shPageMode_Delete Then
            ' Delete quotes the key only when it is not numeric, via SqlNumber.
            sharcExecute("delete from " & p_TableName & " where " & IdField & " =" & SqlNumber(IdValue))
        End If
        ' Set in every mode, including when no statement ran.
        Session.Contents("saved") = "True"


    End Sub
    ''' <summary>
    ''' Follows the same flow as SaveTable_MultipleRows, with two additions: p_ParentObject limits
    ''' the controls to one container, and p_OperationGroup limits them to one group, so a page
    ''' holding several forms for the same table can save just one. In Edit mode, any type other
    ''' than decimal and date is written as quoted text.
    ''' </summary>
    Public Sub SaveTable_SingleRow(ByVal p_TableName As String, Optional ByVal p_OperationGroup As String = "", Optional ByVal p_ParentObject As Object = Nothing)

        Dim CName, CData As String
        Dim strCriteria As Object
        Dim colnames As String = ""
        Dim strupdate As String = ""
        Dim values As String = ""
        Dim strinsert As String = ""
        Dim fldOnPage(-1) As shFieldonPage

        IdField = UCase(IdField)
        If Mode = shPageMode.shPageMode_Insert Or Mode = shPageMode.shPageMode_Edit Then
            If Mode = shPageMode.shPageMode_Insert Then
                If Not IdField = "" Then
                    If ConfigurationManager.AppSettings("Generation_Of_IdField_Values") = "maxid" Then
                        IdValue = get_next_id(p_TableName)
                    End If
                End If
            End If

            ' Without a parent, the group filter is not passed on, so every control bound to the
            ' table anywhere on the page is included.
            If p_ParentObject Is Nothing Then
                BuildColumnNameValueCollection(Page, fldOnPage, p_TableName, Mode)
            Else
                BuildColumnNameValueCollection(p_ParentObject, fldOnPage, p_TableName, Mode, p_OperationGroup)
            End If

            For Each strCriteria In fldOnPage
                CName = strCriteria.columnname
                CData = strCriteria.value
                If Mode = shPageMode.shPageMode_Insert And (CName = IdField) Then
                    CData = IdValue
                ElseIf CData = "" Then
                    CData = "NULL"
                End If
                colnames = colnames & "," & CName
                If Mode = shPageMode.shPageMode_Insert Then
                    If CData <> "NULL" Then

                        Select Case strCriteria.datatype
                            Case shDataType.sdtString
                                values = values & ",'" & Replace(CData, "'", "''") & "'"
                            Case shDataType.sdtDecimal
                                values = values & "," & SqlNumber(CData)
                            Case shDataType.sdtDate
                                values = values & ",'" & Replace(CData, "'", "''") & "'"
                        End Select
                    Else
                        values = values & ",NULL"
                    End If

                ElseIf Mode = shPageMode.shPageMode_Edit Then
                    If CData <> "NULL" Then
                        Select Case strCriteria.datatype
                            Case shDataType.sdtDecimal
                                strupdate = strupdate & " , " & CName & "=" & SqlNumber(CData)
                            Case shDataType.sdtDate
                                strupdate = strupdate & " , " & CName & "='" & Replace(CData, "'", "''") & "'"
                            Case Else
                                strupdate = strupdate & " , " & CName & "='" & Replace(CData, "'", "''") & "'"
                        End Select
                    Else
                        strupdate = strupdate & " , " & CName & "=" & CData
                    End If
                End If
            Next
            If Mode = shPageMode.shPageMode_Insert Then
                If Not values = "" Then
                    colnames = Mid(colnames, 2)
                    values = Mid(values, 2)
                    strinsert = "Insert into " & p_TableName & "(" & colnames & ") values (" & values & ")"
                End If
            ElseIf Mode = shPageMode.shPageMode_Edit Then
                If Not strupdate = "" Then
                    strinsert = "Update " & p_TableName & " set " & Mid(strupdate, 3) & " where " & IdField & " ='" & Replace(IdValue, "'", "''") & "'"
                End If
            End If
            If Not strinsert = "" Then
                sharcExecute(strinsert)
            End If

        ElseIf Mode = shPageMode.shPageMode_Delete Then
            sharcExecute("delete from " & p_TableName & " where " & IdField & " =" & SqlNumber(IdValue))
        End If
        Session.Contents("saved") = "True"
    End Sub

    ''' <summary>
    ''' Upserts one row from the bound controls inside objControl, typically a grid item.
    ''' Primary-key columns form the WHERE clause, and every other column goes into the SET list.
    ''' The update runs first; when it reports 0 rows, the prepared insert of all columns, keys
    ''' included, runs instead. For example, key ID 5 and NAME Ann give Update T set NAME='Ann'
    ''' where ID=5, falling back to Insert into T(ID,NAME) values (5,'Ann').
    ''' </summary>
    Public Sub SaveGridControlsToTable(ByVal objControl As Object, ByVal p_TableName As String, Optional ByVal OperationGroup As String = "")
        '------Single row
        Dim cname As String = ""
        Dim cData As String = ""
        Dim strCriteria As Object
        Dim colnames As String = ""
        Dim strupdate As String = ""
        Dim values As String = ""
        Dim strinsert As String = ""
        Dim strupdate_where As String = ""
        Dim Objstr As String = ""
        Dim wherecondition As String = ""

        Dim collection() As shFieldonPage = Nothing
        BuildColumnNameValueCollection(objControl, collection, p_TableName, Mode, OperationGroup)

        ' Nothing when no control in the container matched the table and group.
        If collection Is Nothing Then 'Collection is Empty
            Exit Sub
        End If

        For Each strCriteria In collection
            cname = strCriteria.columnname
            cData = strCriteria.value
            If cData = "" Then cData = "NULL"
            colnames = colnames & "," & cname
            If strCriteria.IsPrimaryKeyColumn = False Then
                If cData <> "NULL" Then
                    Select Case strCriteria.datatype
                        Case shDataType.sdtString
                            strupdate = strupdate & " , " & cname & "='" & Replace(cData, "'", "''") & "'"
                            values = values & ",'" & Replace(cData, "'", "''") & "'"

                        Case shDataType.sdtDecimal
                            strupdate = strupdate & " , " & cname & "=" & SqlNumber(cData)
                            values = values & "," & SqlNumber(cData)
                        Case shDataType.sdtDate
                            strupdate = strupdate & " , " & cname & "='" & Replace(cData, "'", "''") & "'"
                            values = values & ",'" & Replace(cData, "'", "''") & "'"
                    End Select
                Else
                    values = values & ",NULL"
                    strupdate = strupdate & " , " & cname & "=" & cData
                End If
            Else 'Primary Key Column
                If cData <> "NULL" Then
                    Select Case strCriteria.datatype
                        Case shDataType.sdtString
                            strupdate_where = strupdate_where & " and " & cname & "='" & Replace(cData, "'", "''") & "'"
                            values = values & ",'" & Replace(cData, "'", "''") & "'"
                        Case shDataType.sdtDecimal
                            strupdate_where = strupdate_where & " and " & cname & "=" & SqlNumber(cData)
                            values = values & "," & SqlNumber(cData)
                        Case shDataType.sdtDate
                            strupdate_where = strupdate_where & " and " & cname & "='" & Replace(cData, "'", "''") & "'"
                            values = values & ",'" & Replace(cData, "'", "''") & "'"
                    End Select
                Else
                    ' A key column without a value cannot identify the row, so the save stops with
                    ' error 3232.
                    Err.Raise(3232, , "Primary Key is null")
                End If
            End If
        Next

        ' Without any key column the update would have no row condition, so this raises error 3232
        ' instead.
        If strupdate_where = "" Then 'Error Situation
            Err.Raise(3232, , "Invalid Data Grid Save Request, Where Condition is Empty")
        Else
            ' Drops the leading " and " (five characters) from the key conditions.
            wherecondition = Mid(strupdate_where, 5)
        End If

        If Not values = "" Then
            colnames = Mid(colnames, 2)
            values = Mid(values, 2)
            strinsert = "Insert into " & p_TableName & "(" & colnames & ") values (" & values & ")"
        End If

        '.......Update.......
        If Not strupdate = "" Then
            ' When every column is a key, there is no SET list, and neither statement runs.
            Objstr = "Update " & p_TableName & " set " & Mid(strupdate, 3) & " where " & wherecondition
            ' The NonQuery result is treated as the number of rows updated, and 0 triggers the
            ' insert.
            If sharcExecute(Objstr) = 0 Then sharcExecute(strinsert)
        End If
    End Sub
    Private Sub DetectForeignKeyValues(ByVal p_TableName As String)

        Dim str As String
        Dim dr As OleDb.OleDbDataReader

        str = "SELECT "
        str = str & " FK_Table  = FK.TABLE_NAME, "
        str = str & " FK_Column = CU.COLUMN_NAME, "
        str = str & " PK_Table  = PK.TABLE_NAME, "
        str = str & " PK_Column = PT.COLUMN_NAME, "
        str = str & " Constraint_Name = C.CONSTRAINT_NAME"
        str = str & " FROM()"
        str = str & " INFORMATION_SCHEMA.REFERENTIAL_CONSTRAINTS(C)"
        str = str & " INNER(Join)"
        str = str & " INFORMATION_SCHEMA.TABLE_CONSTRAINTS(FK)"
        str = str & " ON C.CONSTRAINT_NAME = FK.CONSTRAINT_NAME "
        str = str & " INNER(Join)"
        str = str & " INFORMATION_SCHEMA.TABLE_CONSTRAINTS(PK)"
        str = str & " ON C.UNIQUE_CONSTRAINT_NAME = PK.CONSTRAINT_NAME "
        str = str & " INNER(Join)"
        str = str & " INFORMATION_SCHEMA.KEY_COLUMN_USAGE(CU)"
        str = str & " ON C.CONSTRAINT_NAME = CU.CONSTRAINT_NAME "
        str = str & " INNER(Join)"
        str = str & " ( "
        str = str & " SELECT "
        str = str & " i1.TABLE_NAME(, i2.COLUMN_NAME)"
        str = str & " FROM()"
        str = str & " INFORMATION_SCHEMA.TABLE_CONSTRAINTS(i1)"
        str = str & " INNER(Join)"
        str = str & " INFORMATION_SCHEMA.KEY_COLUMN_USAGE(i2)"
        str = str & "             ON i1.CONSTRAINT_NAME = i2.CONSTRAINT_NAME "
        str = str & "             WHERE i1.CONSTRAINT_TYPE = 'PRIMARY KEY' "
        str = str & "     ) PT "
        str = str & " ON PT.TABLE_NAME = PK.TABLE_NAME "

        str = str & " where PK.TABLE_NAME='" & p_TableName & "'"
        dr = sharcExecute(str, enum_SharcExecType.ExecReader)
        While dr.Read()

        End While
    End Sub
#End Region

#Region "Transferring Value Pairs from Page to State Object"
    ''' <summary>
    ''' Recursively walks objControl and all its descendants, appending one entry per bound control.
    ''' A control qualifies when its runtime type name starts with the SHARC server-control prefix
    ''' or it is a DataGridItem, it exposes a FieldName member, and FieldName is non-empty. It must
    ''' also either be collected in Search mode, or have a TableName equal to p_TargetTableName
    ''' (ignoring case) and an OperationGroup that is empty or equal to p_OperationGroup. The array
    ''' may be Nothing on entry.
    ''' </summary>
    Protected Sub BuildColumnNameValueCollection(ByVal objControl As Object, ByRef p_ObjCollection() As shFieldonPage, ByVal p_TargetTableName As String, ByVal p_CollectionBuildMode As shPageMode, Optional ByVal p_OperationGroup As String = "")
        Dim ctrltype As String = ""
        Dim length As Short
        Dim datatype, cname, cData, tablename, strOperationGroup As String
        Dim value As String

        datatype = "" : value = "" : cname = "" : cData = "" : strOperationGroup = ""

        ctrltype = objControl.GetType.ToString

        ' Compares the first 33 characters, which are exactly the namespace plus "SHARC", so every
        ' type in that namespace whose name starts with SHARC is considered.
        If Left(ctrltype, 33) = "WELMERIA.Web.ServerControls.SHARC" Or ctrltype = "System.Web.UI.WebControls.DataGridItem" Then

            ' Members are accessed late-bound, so only types with a FieldName member are read.
            ' Other controls are only descended into.
            Dim mem As Array = objControl.GetType.GetMember("FieldName")
            If mem.Length = 1 Then
                cData = objControl.datatype
                cname = objControl.FieldName
                tablename = objControl.TableName
                strOperationGroup = objControl.OperationGroup.ToString

                ' Search mode ignores table and group, so criteria come from every bound control
                ' on the page.
                If (p_CollectionBuildMode = shPageMode.shPageMode_Search Or (tablename.ToString.ToUpper = p_TargetTableName.ToUpper AndAlso (strOperationGroup = "" Or p_OperationGroup = strOperationGroup))) And cname.ToString <> "" Then
                    If ctrltype = "WELMERIA.Web.ServerControls.SHARCDropDownList" Then
                        If Not objControl.selecteditem Is Nothing Then
                            value = objControl.selecteditem.value
                        Else
                            value = ""
                        End If
                    ElseIf ctrltype = "WELMERIA.Web.ServerControls.SHARCCheckBox" Then
                        ' Checkbox values follow the column type: "S"/"N" for text columns and
                        ' "1"/"0" for numeric ones. Any other type leaves the value empty.
                        Select Case cData
                            Case shDataType.sdtString
                                If objControl.checked = True Then
                                    value = "S"
                                Else
                                    value = "N"
                                End If
                            Case shDataType.sdtDecimal
                                If objControl.checked = True Then
                                    value = "1"
                                Else
                                    value = "0"
                                End If
                        End Select

                    ElseIf ctrltype = "WELMERIA.Web.ServerControls.SHARCCalendar" Then
                        ' No date gives the marker "NULL", which the save routines emit unquoted.
                        ' A set date is written as day/month/year without zero padding, so day 5
                        ' of month 3 starts "5/3/". This matches the dmy date format set in
                        ' Page_Load.
                        If objControl.SelectedDate Is Nothing Then
                            value = "NULL"
                        Else
                            value = objControl.SelectedDate.Day & "/" & objControl.SelectedDate.Month & "/" & objControl.SelectedDate.Year
                        End If
                    Else
                        value = objControl.text
                    End If

                    ' Appends at index Length, growing the array by one. A Nothing array starts at
                    ' index 0.
                    If p_ObjCollection Is Nothing Then
                        length = 0
                    Else
                        length = p_ObjCollection.Length
                    End If

                    ReDim Preserve p_ObjCollection(length)
                    p_ObjCollection(length).ColumnName = cname

                    ' Only decimal and date are kept as such; every other data type is recorded as
                    ' string.
                    Select Case LCase(cData)
                        Case shDataType.sdtDecimal
                            p_ObjCollection(length).DataType = shDataType.sdtDecimal
                        Case shDataType.sdtDate
                            p_ObjCollection(length).DataType = shDataType.sdtDate
                        Case Else
                            p_ObjCollection(length).DataType = shDataType.sdtString
                    End Select

                    p_ObjCollection(length).Value = value
                    p_ObjCollection(length).objReference = objControl

                    ' Comparison symbol and key flag are optional members, read only when the
                    ' control type declares them. Otherwise they stay at their structure defaults,
                    ' Nothing and False.
                    Dim mem1 As Array = objControl.GetType.GetMember("QueryComparisionSymbol")
                    If mem1.Length = 1 Then
                        p_ObjCollection(length).ComparisionSymbol = objControl.QueryComparisionSymbol
                    End If

                    Dim mem2 As Array = objControl.GetType.GetMember("PrimaryKeyColumn")
                    If mem2.Length = 1 Then
                        p_ObjCollection(length).IsPrimaryKeyColumn = objControl.PrimaryKeyColumn
                    End If
                End If

            End If
        End If

        'Members which can contain controls, explicity call subroutine
        If objControl.HasControls = True Then
            ' Descends into the children whether or not this control matched, so bound controls
            ' nested inside other bound controls are found too. The same ByRef array collects all
            ' of them.
            Dim strChildControl As Object
            Dim enumerator As IEnumerator
            enumerator = objControl.controls.getenumerator
            While enumerator.MoveNext()
                strChildControl = enumerator.Current
                BuildColumnNameValueCollection(strChildControl, p_ObjCollection, p_TargetTableName, p_CollectionBuildMode, p_OperationGroup)
            End While
        End If
    End Sub
    ''' <summary>
    ''' Recursively collects translation keys from labels, buttons, link buttons, links and data
    ''' grids, appending them to p_ObjCollection. Other control types add nothing but are still
    ''' descended into.
    ''' </summary>
    Private Sub BuildObjectsToTranslateCollection(ByVal objControl As Object, ByRef p_ObjCollection() As shFieldonPage)
        Dim strChildControl As Object
        Dim enumerator As IEnumerator
        Dim ControlId As String

        Dim length As Short
        Dim DisplayingKey As String
        If objControl.GetType.ToString = "WELMERIA.Web.ServerControls.SHARCLabel" Or _
           objControl.GetType.ToString = "WELMERIA.Web.ServerControls.SHARCButton" Or _
           objControl.GetType.ToString = "WELMERIA.Web.ServerControls.SHARCDataGrid" Or _
           objControl.GetType.ToString = "WELMERIA.Web.ServerControls.SHARCLinkButton" Or _
           objControl.GetType.ToString = "WELMERIA.Web.ServerControls.SHARCLINK" Then

            Select Case objControl.GetType.ToString
                Case "WELMERIA.Web.ServerControls.SHARCDataGrid"
                    ' Grid keys carry the "Grid:" prefix exactly once, whether or not the
                    ' control's own key already had it, so TranslateCurrentPage can recognise
                    ' them.
                    If Left(objControl.translationkey, 5) = "Grid:" Then
                        DisplayingKey = objControl.translationkey
                    Else
                        DisplayingKey = "Grid:" & objControl.translationkey
                    End If

                    If DisplayingKey <> "" Then
                        ControlId = objControl.ID
                        Dim gridColumn As System.Web.UI.WebControls.DataGridColumn
                        ' length tracks the last used index: -1 for an empty array, otherwise
                        ' Length-1. Each visible column with header text is appended, and the two
                        ' caption entries go after the last used index whether or not any column
                        ' was added. For example, an array of 3 with two titled columns puts
                        ' titles at 3 and 4, and the Delete and Edit captions at 5 and 6.
                        length = If(p_ObjCollection Is Nothing, -1, p_ObjCollection.Length - 1)
                        For Each gridColumn In objControl.columns
                            If gridColumn.Visible = True And gridColumn.HeaderText <> "" Then
                                If p_ObjCollection Is Nothing Then
                                    length = 0
                                Else
                                    length = p_ObjCollection.Length
                                End If
                                ReDim Preserve p_ObjCollection(length)
                                p_ObjCollection(length).objReference = objControl
                                ' The header text becomes part of the key, for example
                                ' Grid:Orders:ColumnTitle:Date. TranslateCurrentPage finds the
                                ' column again by that suffix.
                                p_ObjCollection(length).TranslationKey = DisplayingKey & ":ColumnTitle:" & gridColumn.HeaderText
                            End If
                        Next

                        length = length + 1
                        ReDim Preserve p_ObjCollection(length)
                        p_ObjCollection(length).TranslationKey = DisplayingKey & ":DeleteCaption"
                        p_ObjCollection(length).objReference = objControl

                        length = length + 1
                        ReDim Preserve p_ObjCollection(length)
                        p_ObjCollection(length).TranslationKey = DisplayingKey & ":EditCaption"
                        p_ObjCollection(length).objReference = objControl
                    End If
                Case "WELMERIA.Web.ServerControls.SHARCLabel", "WELMERIA.Web.ServerControls.SHARCButton", "WELMERIA.Web.ServerControls.SHARCLinkButton", "WELMERIA.Web.ServerControls.SHARCLINK"
                    DisplayingKey = objControl.translationkey
                    ' Controls without a key are not collected.
                    If Not DisplayingKey = "" Then
                        ControlId = objControl.ID
                        If p_ObjCollection Is Nothing Then
                            length = 0
                        Else
                            length = p_ObjCollection.Length
                        End If
                        ReDim Preserve p_ObjCollection(length)
                        p_ObjCollection(length).TranslationKey = DisplayingKey
                        p_ObjCollection(length).objReference = objControl
                    End If

            End Select
        End If

        'Members which can contain controls, explicity call subroutine
        If objControl.HasControls = True Then
            enumerator = objControl.controls.getenumerator
            While enumerator.MoveNext()
                strChildControl = enumerator.Current
                BuildObjectsToTranslateCollection(strChildControl, p_ObjCollection)
            End While
        End If
    End Sub

#End Region

#Region "Controls State Manipulation"

    ''' <summary>
    ''' Loads the record with every bound control disabled, so a delete confirmation shows the data
    ''' read-only.
    ''' </summary>
    Protected Sub LoadDelete_SingleTable(ByVal p_Query As String, ByVal p_TableName As String)
        LoadDataToScreen_FromDatabase(p_Query, p_TableName, True)

    End Sub
    ''' <summary>
    ''' Runs only in Edit or Delete mode. It executes p_Query, reads the first row and copies each
    ''' bound control's column from that row into the control. If the query returns no row, the
    ''' collection is never built, so no control changes. Every bound column must appear in the
    ''' query result, since values are read by column name.
    ''' </summary>
    Protected Overridable Sub LoadDataToScreen_FromDatabase(ByVal p_Query As String, ByVal p_TableName As String, Optional ByVal p_DisableControlsAfterDataIsLoaded As Boolean = False)
        Dim cname As String = ""
        Dim strCriteria As Object
        Dim fldOnPage(-1) As shFieldonPage
        'Now to enter the data of the Delete or Modify Type Operation
        Dim dr As OleDb.OleDbDataReader
        Dim datatype As String
        Dim data As String
        Dim ObjReference As Object
        Dim strdatatype As String


        If Mode = shPageMode.shPageMode_Edit Or Mode = shPageMode.shPageMode_Delete Then
            dr = sharcExecute(p_Query, enum_SharcExecType.ExecReader)
            If dr.Read() Then BuildColumnNameValueCollection(Page, fldOnPage, p_TableName, Mode)
            For Each strCriteria In fldOnPage
                cname = strCriteria.ColumnName
                datatype = strCriteria.datatype
                data = strCriteria.value
                ObjReference = strCriteria.objReference
                ' DB nulls become empty text. Calendars ignore empty values, keeping their current
                ' date.
                If IsDBNull(dr(cname)) Then
                    data = ""
                Else
                    data = dr(cname)
                End If

                ' Dates in text boxes are reformatted through ConvertMMDDYYYYtoDDMMYYYY from the
                ' raw column text; other types use the text as it is.
                If TypeOf (ObjReference) Is SHARCTextBox Then
                    strdatatype = datatype
                    Select Case strdatatype
                        Case shDataType.sdtDate
                            ObjReference.text = ConvertMMDDYYYYtoDDMMYYYY(dr(cname).ToString)
                        Case Else
                            ObjReference.text = data
                    End Select
                ElseIf TypeOf (ObjReference) Is SHARCDropDownList Then
                    ' Drop-downs select by value.
                    ObjReference.selectedvalue = data

                ElseIf TypeOf (ObjReference) Is System.Web.UI.WebControls.Calendar Then
                    If data <> "" Then
                        ObjReference.SelectedDate = data
                        ObjReference.VisibleDate = data
                    End If

                ElseIf TypeOf (ObjReference) Is SHARCCheckBox Then
                    Select Case datatype
                        Case shDataType.sdtString
                            ' Checkbox state mirrors how BuildColumnNameValueCollection saves it:
                            ' "S" for text columns, and "1" (or "True" from a bit column) for
                            ' numeric ones. Anything else unchecks the box.
                            If data = "S" Then
                                ObjReference.checked = True
                            Else
                                ObjReference.checked = False
                            End If
                        Case shDataType.sdtDecimal
                            If data = "1" Or data.ToString = "True" Then
                                ObjReference.checked = True
                            Else
                                ObjReference.checked = False
                            End If
                    End Select
                End If
                ' Disabling happens per loaded control, after its value is set.
                If p_DisableControlsAfterDataIsLoaded = True Then
                    ObjReference.enabled = False
                End If
            Next
            ' Closed only after all controls are filled, because values are read from the current
            ' row inside the loop.
            dr.Close()
        End If

    End Sub
    ''' <summary>
    ''' Works like LoadDataToScreen_FromDatabase, but values come from properties of a business
    ''' object. Column NAME is read from property dbNAME through late binding (CallByName), so each
    ''' bound column needs a matching db-prefixed property. Labels are filled as well as text boxes,
    ''' and p_ParentObject limits the controls to one container.
    ''' </summary>
    Protected Overridable Sub LoadDataToScreen_FromObject(ByVal p_ObjBusinessClass As Object, ByVal p_TableName As String, Optional ByVal p_DisableControlsAfterDataIsLoaded As Boolean = False, Optional ByVal p_ParentObject As Object = Nothing)

        Dim cname As String = ""
        Dim strCriteria As Object
        Dim fldOnPage(-1) As shFieldonPage

        'Now to enter the data of the Delete or Modify Type Operation

        Dim datatype As String
        Dim data As Object
        Dim ObjReference As Object
        Dim strdatatype As String

        If Mode = shPageMode.shPageMode_Edit Or Mode = shPageMode.shPageMode_Delete Then
            If p_ParentObject Is Nothing Then
                BuildColumnNameValueCollection(Page, fldOnPage, p_TableName, Mode)
            Else
                BuildColumnNameValueCollection(p_ParentObject, fldOnPage, p_TableName, Mode)
            End If
            For Each strCriteria In fldOnPage
                cname = strCriteria.ColumnName
                datatype = strCriteria.datatype
                ObjReference = strCriteria.objReference
                data = CallByName(p_ObjBusinessClass, "db" & cname, CallType.Get)
                ' Nothing and DBNull both become empty text; any other value goes through
                ' ToString.
                If IsDBNull(data) Or (data Is Nothing) Then
                    data = ""
                Else
                    data = data.ToString
                End If

                If TypeOf (ObjReference) Is SHARCTextBox Or TypeOf (ObjReference) Is SHARCLabel Then
                    strdatatype = datatype
                    Select Case strdatatype
                        Case shDataType.sdtDate
                            ObjReference.text = ConvertMMDDYYYYtoDDMMYYYY(data)
                        Case Else
                            ObjReference.text = data
                    End Select
                ElseIf TypeOf (ObjReference) Is SHARCDropDownList Then
                    ' Empty and "0" count as no selection and leave the drop-down as it is.
                    ' Otherwise the current selection is cleared first and the upper-cased value
                    ' is selected, so list values must be stored in upper case.
                    If data <> "" AndAlso data <> "0" Then
                        ObjReference.selectedindex = -1
                        ObjReference.selectedvalue = data.ToUpper
                    End If

                ElseIf TypeOf (ObjReference) Is System.Web.UI.WebControls.Calendar Then
                    If data <> "" Then
                        ObjReference.SelectedDate = data  'set date
                        ObjReference.VisibleDate = data   'show date
                    End If

                ElseIf TypeOf (ObjReference) Is SHARCCheckBox Then
                    Select Case datatype
                        Case shDataType.sdtString
                            If data = "S" Then
                                ObjReference.checked = True
                            Else
                                ObjReference.checked = False
                            End If
                        Case shDataType.sdtDecimal
                            If data = "1" Or data.ToString = "True" Then
                                ObjReference.checked = True
                            Else
                                ObjReference.checked = False
                            End If
                    End Select
                End If
                If p_DisableControlsAfterDataIsLoaded = True Then
                    ObjReference.enabled = False
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Same as LoadDataToScreen_FromObject except for dates. DateTime.MinValue, Nothing and DBNull
    ''' show as empty; other dates use the short date pattern from the
    ''' DATETIMEFORMATUSED-BusinessToPresentation setting.
    ''' </summary>
    Protected Overridable Sub LoadDataToScreen(ByVal p_ObjBusinessClass As Object, ByVal p_TableName As String, Optional ByVal p_DisableControlsAfterDataIsLoaded As Boolean = False, Optional ByVal p_ParentObject As Object = Nothing)

        Dim cname As String = ""
        Dim strCriteria As Object
        Dim fldOnPage(-1) As shFieldonPage
        'Now to enter the data of the Delete or Modify Type Operation
        Dim datatype As String
        Dim data As Object
        Dim ObjReference As Object
        Dim strdatatype As String

        If Mode = shPageMode.shPageMode_Edit Or Mode = shPageMode.shPageMode_Delete Then
            If p_ParentObject Is Nothing Then
                BuildColumnNameValueCollection(Page, fldOnPage, p_TableName, Mode)
            Else
                BuildColumnNameValueCollection(p_ParentObject, fldOnPage, p_TableName, Mode)
            End If
            For Each strCriteria In fldOnPage

                cname = strCriteria.ColumnName
                datatype = strCriteria.datatype
                ObjReference = strCriteria.objReference
                data = CallByName(p_ObjBusinessClass, "db" & cname, CallType.Get)
                If datatype = shDataType.sdtDate Then
                    ' OrElse stops before the MinValue comparison for null values, which could not
                    ' be compared with a date.
                    If IsDBNull(data) OrElse (data Is Nothing) OrElse data = System.DateTime.MinValue Then
                        data = ""
                    Else
                        Dim dtfi As New System.Globalization.DateTimeFormatInfo()
                        dtfi.ShortDatePattern = ConfigurationManager.AppSettings("DATETIMEFORMATUSED-BusinessToPresentation")
                        ' Convert.ToString with a DateTimeFormatInfo uses its general pattern,
                        ' short date followed by long time, so a time part is appended.
                        ' removeTimeFromDate is applied before a text box shows the result.
                        data = System.Convert.ToString(data, dtfi)
                    End If
                Else
                    If IsDBNull(data) Or (data Is Nothing) Then
                        data = ""
                    Else
                        data = data.ToString
                    End If
                End If

                If TypeOf (ObjReference) Is SHARCTextBox Or TypeOf (ObjReference) Is SHARCLabel Then
                    strdatatype = datatype
                    Select Case strdatatype
                        Case shDataType.sdtDate
                            ObjReference.text = removeTimeFromDate(data)
                        Case Else
                            ObjReference.text = data
                    End Select
                ElseIf TypeOf (ObjReference) Is SHARCDropDownList Then
                    If data <> "" AndAlso data <> "0" Then
                        ObjReference.selectedindex = -1
                        ObjReference.selectedvalue = data.ToUpper
                    End If

                ElseIf TypeOf (ObjReference) Is System.Web.UI.WebControls.Calendar Then
                    If data <> "" Then
                        ObjReference.SelectedDate = data  'set date
                        ObjReference.VisibleDate = data   'show date
                    End If

                ElseIf TypeOf (ObjReference) Is SHARCCheckBox Then
                    Select Case datatype
                        Case shDataType.sdtString
                            If data = "S" Then
                                ObjReference.checked = True
                            Else
                                ObjReference.checked = False
                            End If
                        Case shDataType.sdtDecimal
                            If data = "1" Or data.ToString = "True" Then
                                ObjReference.checked = True
                            Else
                                ObjReference.checked = False
                            End If
                    End Select
                End If
                If p_DisableControlsAfterDataIsLoaded = True Then
                    ObjReference.enabled = False
                End If
            Next
        End If

    End Sub
#End Region

#Region "Translation of Page into corresponding language selected"

    ''' <summary>
    ''' Runs only when a language code is set and translation is enabled. It collects the page's
    ''' keys, looks each one up in the rows cached by Page_Init, and writes the text from the column
    ''' "value_" plus the language code, for example value_en for "en". Keys with no matching row
    ''' leave the control unchanged.
    ''' </summary>
    Private Sub TranslateCurrentPage()

        If LangCode <> "" And shTranslationEnabled Then
            Dim ds As DataSet
            Dim dr As DataRow()
            Dim objColumn As Object
            Dim objGrid As System.Web.UI.WebControls.DataGrid
            ' Starts with one blank entry, so a length of 1 means nothing was collected and the
            ' loop below changes nothing.
            Dim fldOnPage(0) As shFieldonPage

            ds = CContext.Items("dsTranslationKeys")

            'To translate collection of obj.."source language"
            BuildObjectsToTranslateCollection(Me, fldOnPage)
            If Not fldOnPage Is Nothing Then
                Dim i As Short
                For i = 0 To fldOnPage.Length - 1
                    If Not fldOnPage.Length = 1 Then
                        ' Filters the cached rows with DataTable.Select; quotes are doubled so
                        ' keys containing apostrophes still match.
                        dr = ds.Tables(0).Select("translationkey='" & Replace(fldOnPage(i).TranslationKey, "'", "''") & "'")
                        If dr.Length > 0 Then
                            If Left(fldOnPage(i).TranslationKey, 5) = "Grid:" Then

                                ' Grid keys are dispatched by suffix. EditCaption sets the text of
                                ' every EditCommandColumn, and DeleteCaption sets that of each
                                ' ButtonColumn whose command is Delete. ColumnTitle renames the
                                ' column whose header matches the key's suffix, ignoring case.
                                If InStr(fldOnPage(i).TranslationKey, ":EditCaption") > 0 Then
                                    'Setting Edit Caption for Datagrid
                                    objGrid = fldOnPage(i).objReference
                                    For Each objColumn In objGrid.Columns
                                        If objColumn.GetType.ToString = "System.Web.UI.WebControls.EditCommandColumn" Then
                                            objColumn.EditText = dr(0).Item("value_" & Me.LangCode)
                                        End If
                                    Next
                                ElseIf InStr(fldOnPage(i).TranslationKey, ":DeleteCaption") > 0 Then
                                    'Setting Delete Caption for Datagrid
                                    objGrid = fldOnPage(i).objReference
                                    For Each objColumn In objGrid.Columns
                                        If objColumn.GetType.ToString = "System.Web.UI.WebControls.ButtonColumn" Then
                                            If objColumn.CommandName = "Delete" Then
                                                objColumn.Text = dr(0).Item("value_" & Me.LangCode)
                                            End If
                                        End If
                                    Next
                                ElseIf InStr(fldOnPage(i).TranslationKey, ":ColumnTitle") > 0 Then
                                    objGrid = fldOnPage(i).objReference
                                    For Each objColumn In objGrid.Columns
                                        ' Exit For stops at the first matching column, so each key
                                        ' renames only one column.
                                        If InStr(UCase(fldOnPage(i).TranslationKey), ":ColumnTitle:" & UCase(objColumn.HeaderText), CompareMethod.Text) > 0 Then
                                            objColumn.HeaderText = dr(0).Item("value_" & Me.LangCode)
                                            Exit For
                                        End If
                                    Next
                                End If
                            Else
                                ' "M:" keys share one translated value split by "/", and a control
                                ' shows only the part before the first slash; for example,
                                ' "Name/Surname" gives "Name". A value with no slash leaves the
                                ' control unchanged.
                                If Left(fldOnPage(i).TranslationKey, 2) = "M:" Then
                                    'Addtionaly to deal with multiple translation keys for single textbox
                                    If dr(0).Item("value_" & Me.LangCode) <> "" Then
                                        If InStr(dr(0).Item("value_" & Me.LangCode), "/") > 0 Then
                                            fldOnPage(i).objReference.Text = Mid(dr(0).Item("value_" & Me.LangCode), 1, InStr(dr(0).Item("value_" & Me.LangCode), "/") - 1)
                                        End If
                                    End If
                                Else
                                    If Not dr(0).Item("value_" & Me.LangCode).ToString() = "" Then
                                        fldOnPage(i).objReference.Text = dr(0).Item("value_" & Me.LangCode)
                                    Else
                                        ' An empty translation shows the key itself, which makes
                                        ' untranslated entries visible on screen.
                                        fldOnPage(i).objReference.Text = fldOnPage(i).TranslationKey
                                    End If
                                End If

                            End If
                        End If
                    Else
                        If Left(fldOnPage(i).TranslationKey, 5) = "Grid:" Then
                            ' Do nothing - key will not match
                        ElseIf Left(fldOnPage(i).TranslationKey, 2) = "M:" Then
                        End If
                    End If
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' For an "M:" key such as M:Given/Family, splits the key (after its prefix) and the translated
    ''' value at "/". It finds p_RequiredKey among the key parts, ignoring case, then shows and
    ''' returns the value part at the same position. With value "G/F" and required key "family", the
    ''' result is "F". It returns "" without a language code or when no part matches.
    ''' </summary>
    Private Function DecodeMultipleTranslation_Obselete(ByRef ObjControl As Object, ByVal p_RequiredKey As String) As String
        Dim strkeytagname(), strvalue() As String
        Dim i As Short
        Dim strkeyvalue, strval, strquery, sourcepage As String
        Dim strResult As String = ""
        'Read key and find out translated value of the whole
        If LangCode <> "" Then
            strkeyvalue = ObjControl.translationkey
            strkeyvalue = Mid(strkeyvalue, 3)
            strkeytagname = Split(strkeyvalue, "/")

            sourcepage = getTranslationSourcePage(Request.ServerVariables("PATH_INFO"))
            strquery = "select value_" & LangCode & " from sharc_translation where sourcepage='" & Replace(sourcepage, "'", "''") & "' and lower(translationkey)=lower('M:" & strkeyvalue & "')"
            strval = sharcExecute(strquery, enum_SharcExecType.ExecScalar)
            strvalue = Split(strval, "/")
            For i = 0 To strvalue.Length - 1
                If LCase(p_RequiredKey) = LCase(strkeytagname(i)) Then
                    ObjControl.text = strvalue(i)
                    strResult = strvalue(i)
                    Exit For
                End If
            Next
        End If

        Return strResult

    End Function

#End Region

#Region "Support for Query call"
    '************************
    'LoadQuery is called when go button of the sharc search control is pressed
    '************************

    Protected Sub LoadQuery()
        Dim ctlPage As System.Web.UI.Control
        Dim fldOnPage As Object
        Dim objtype, idpart, tablename, columnname, whereclause As String
        Dim lngPos As Long
        ' Runs only in Search mode. It clears text boxes and resets drop-downs that sit directly
        ' in the page's form and whose ID contains "_db_". Nested controls are not reached, since
        ' only the form's own children are scanned.
        If Mode = shPageMode.shPageMode_Search Then
            'foreach control of the form check id if contains _db_
            For Each ctlPage In Page.Controls
                If ctlPage.GetType.FullName = "System.Web.UI.HtmlControls.HtmlForm" Then
                    For Each fldOnPage In ctlPage.Controls
                        lngPos = InStr(1, fldOnPage.ID, "_db_")
                        If lngPos > 0 Then
                            lngPos = lngPos + 4
                            objtype = Mid(fldOnPage.ID, lngPos, 1)
                            columnname = Mid(fldOnPage.ID, lngPos + 2)
                            idpart = fldOnPage.ID
                            Dim value As String = ""
                            If TypeOf fldOnPage Is TextBox Then
                                fldOnPage.text = value
                            ElseIf TypeOf fldOnPage Is DropDownList Then
                                fldOnPage.selectedindex = -1
                            End If
                        End If
                    Next
                End If
            Next
        End If
    End Sub
#End Region

#Region "Utility and supporting functionality for sharc page functioning"

    ''' <summary>
    ''' Read straight from session. The setter also writes session, so a value set during Page_Load
    ''' is seen by every later read in the same session.
    ''' </summary>
    Protected Property LangCode() As String
        Get
            Return Session.Contents("langcode")
        End Get
        Set(ByVal Value As String)
            _LangCode = Value
            Session.Contents("langcode") = _LangCode
        End Set
    End Property
    ''' <summary>
    ''' Session overrides config: a DatabaseMode session entry decides when present. Otherwise a
    ''' DatabaseMode setting of "staging", in any case, means development.
    ''' </summary>
    Protected Property shDevelopmentMode() As Boolean
        Get
            If Session.Contents("DatabaseMode") = "" Then
                If LCase(ConfigurationManager.AppSettings("DatabaseMode")) = "staging" Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return Session.Contents("DatabaseMode")
            End If
        End Get
        Set(ByVal Value As Boolean)
            ' Clears the entire session before storing the new mode. This drops the cached
            ' connection string and the login entries, so the next Page_Init builds a connection
            ' string for the chosen database.
            Session.Contents.Clear()
            If Value = True Then
                Session.Contents("DatabaseMode") = "true"
            Else
                Session.Contents("DatabaseMode") = "false"
            End If
        End Set
    End Property

    ''' <summary>
    ''' Uses the same session-over-config rule as shDevelopmentMode, with SHARCTranslationEnabled
    ''' set to "true" meaning enabled. Setting it does not clear the session.
    ''' </summary>
    Protected Property shTranslationEnabled() As Boolean
        Get
            If Session.Contents("TranslationEnabled") = "" Then
                If LCase(ConfigurationManager.AppSettings("SHARCTranslationEnabled")) = "true" Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return Session.Contents("TranslationEnabled")
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                Session.Contents("TranslationEnabled") = "true"
            Else
                Session.Contents("TranslationEnabled") = "false"
            End If
        End Set
    End Property

    Protected Property shItemsPerPageInListing() As Short
        Get
            Return sshItemsPerPageInListing
        End Get
        Set(ByVal Value As Short)
            sshItemsPerPageInListing = Value
        End Set
    End Property

    ''' <summary>
    ''' Sends one message through the configured SMTP server, using credentials from settings, and
    ''' reports the outcome as a browser alert. Returns True on success and False on any failure.
    ''' MailformatType True sends plain text and False sends HTML. Every file uploaded with the
    ''' current request is saved under a folder named after the session id and then attached.
    ''' </summary>
    Protected Function Send_Mail_Welmeria(ByVal MailFrom As String, _
                                      ByVal MailTo As String, _
                                      Optional ByVal MailCC As String = "", _
                                      Optional ByVal MailBCC As String = "", _
                                      Optional ByVal MailSubject As String = "", _
                                      Optional ByVal MailBody As String = "", _
                               Optional ByVal MailformatType As Boolean = True, _
                               Optional ByVal AttachedFileCntl As Object = Nothing, _
                               Optional ByVal p_strMessage As String = "") As Object

        Dim objMailMessage As New System.Net.Mail.MailMessage
        Dim listItems As New System.Web.UI.WebControls.ListItemCollection

        Dim strcaptiontext, strFileName, ServerFileName As String


        Try
            Dim strSMTPUser, strSMTPPassword, strSMTPServer As String
            strSMTPUser = ConfigurationManager.AppSettings("SMTP_USER")
            strSMTPPassword = ConfigurationManager.AppSettings("SMTP_PASSWORD")
            strSMTPServer = ConfigurationManager.AppSettings("smtpserver")

            With objMailMessage
                .To.Add(New System.Net.Mail.MailAddress(MailTo.Trim))
                .From = New System.Net.Mail.MailAddress(MailFrom)
                If Not Trim(MailCC) = "" Then .CC.Add(New System.Net.Mail.MailAddress(MailCC.Trim))
                If Not Trim(MailBCC) = "" Then .Bcc.Add(New System.Net.Mail.MailAddress(MailBCC.Trim))
                .Subject = MailSubject
                .Body = MailBody
                .IsBodyHtml = IIf(MailformatType = True, False, True)
                .Priority = System.Net.Mail.MailPriority.Normal

                If Request.Files.Count > 0 Then
                    ' Saving attachments from the client to the server.
                    If Not System.IO.Directory.Exists(Server.MapPath("/frb\mails\") & Session.SessionID) Then
                        System.IO.Directory.CreateDirectory(Server.MapPath("/frb\mails\") & Session.SessionID)
                    End If
                    Dim uploadedFile As HttpPostedFile
                    Dim iCount As Short
                    For iCount = 0 To Request.Files.Count - 1
                        uploadedFile = Request.Files(iCount)
                        strFileName = uploadedFile.FileName
                        If Not strFileName = "" Then
                            ' Keeps only the part after the last backslash or slash, so a full
                            ' client path such as C:\docs\a.pdf becomes a.pdf.
                            ServerFileName = strFileName.Substring(strFileName.LastIndexOfAny(New Char() {"\"c, "/"c}) + 1)
                            uploadedFile.SaveAs(Server.MapPath("/frb\mails\") & Session.SessionID & "\" & ServerFileName)
                            .Attachments.Add(New System.Net.Mail.Attachment(Server.MapPath("/frb\mails\") & Session.SessionID & "\" & ServerFileName))
                        End If
                    Next
                End If

                Dim objSmtpClient As New System.Net.Mail.SmtpClient(strSMTPServer)
                objSmtpClient.Credentials = New System.Net.NetworkCredential(strSMTPUser, strSMTPPassword)
                objSmtpClient.Send(objMailMessage)

                If p_strMessage = "" Then
                    p_strMessage = "Mail Succeeded"
                End If

                ' The success and failure alerts both use the key "onload", so only the first
                ' alert registered under that key is written in a response.
                strcaptiontext = "<script language='javascript'>" & vbCrLf & "window.alert('" & EncodeJsString(p_strMessage) & "')" & vbCrLf & "</script>"
                Me.Page.ClientScript.RegisterClientScriptBlock(Me.GetType, "onload", strcaptiontext)
                Return True
            End With
        Catch
            ' Quotes are removed before encoding. The text comes from Err, which the Catch block
            ' fills from the caught exception.
            strcaptiontext = "<script language='javascript'>" & vbCrLf & "window.alert('" & EncodeJsString(Err.Description.Replace("'", "")) & "')" & vbCrLf & "</script>"
            Me.Page.ClientScript.RegisterClientScriptBlock(Me.GetType, "onload", strcaptiontext)
            Return False
        Finally
            ' Runs on both paths and also releases the attachments held by the message.
            objMailMessage.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Registrations are keyed by this control's type and p_Key, so a second script with the same
    ''' key in one request is not written.
    ''' </summary>
    Protected Sub WriteClientScriptToBrowser(ByVal p_Key As String, ByVal p_Script As String)
        Me.Page.ClientScript.RegisterClientScriptBlock(Me.GetType, p_Key, p_Script)
    End Sub
    Private Shared Function EncodeJsString(ByVal p_Value As String) As String
        If p_Value Is Nothing Then Return ""
        Dim sb As New System.Text.StringBuilder(p_Value.Length)
        For Each c As Char In p_Value
            If Char.IsLetterOrDigit(c) OrElse c = " "c OrElse c = "."c OrElse c = ","c OrElse c = "-"c OrElse c = "_"c Then
                sb.Append(c)
            Else
                sb.Append("\u").Append(AscW(c).ToString("x4"))
            End If
        Next
        Return sb.ToString()
    End Function
    Protected Sub DisplayAlertMessage(ByVal p_strMessage As String)
        Dim strscript As String
        strscript = "<script language='javascript'>"
        strscript = strscript & "alert('" & EncodeJsString(p_strMessage) & "');"
        strscript = strscript & " </script>"

        ' Every alert uses the key "anything", so only the first DisplayAlertMessage in a request
        ' is shown.
        WriteClientScriptToBrowser("anything", strscript)
    End Sub
    Protected Sub DisplayReturnAlertMessage(ByVal p_strMessage As String, ByVal p_URl As String)
        Dim strscript As String
        strscript = "<script language=JavaScript>"
        strscript = strscript & "alert('" & EncodeJsString(p_strMessage) & "');" & vbCr
        ' The URL is escaped the same way. The escapes resolve inside the string literal, so the
        ' browser navigates to the unchanged address.
        strscript = strscript & "window.location.href = '" & EncodeJsString(p_URl) & "';" & vbCr
        strscript = strscript & "<" & "/" & "script>"
        ' Shares the key "clientScript" with OpenPopupWindows, so only the first of the two
        ' registered in a request is written.
        WriteClientScriptToBrowser("clientScript", strscript)
    End Sub
    Protected Sub OpenPopupWindows(ByVal p_URl As String)
        Dim strscript As String
        strscript = "<script language=JavaScript>"
        strscript = strscript & "window.open('" & EncodeJsString(p_URl) & "',"
        strscript = strscript & "'_blank','location=1,status=1,scrollbars=1,width=100,height=100'"
        strscript = strscript & ");"
        strscript = strscript & "</script>"
        WriteClientScriptToBrowser("clientScript", strscript)
    End Sub

    ''' <summary>
    ''' Appends ".aspx" and lets ApplyAppPathModifier add the session id when sessions are
    ''' cookieless. "Main" gives "Main.aspx" or its session-qualified form.
    ''' </summary>
    Public Shared Function RedirectUrl(ByVal p_Response As System.Web.HttpResponse, ByVal p_MasterPage As String) As String
        Return p_Response.ApplyAppPathModifier(p_MasterPage & ".aspx")
    End Function
    ''' <summary>
    ''' Applies the same test as IsValidSessionVariable to the back-office user id: present and
    ''' non-empty.
    ''' </summary>
    Protected ReadOnly Property ValidSession() As Boolean
        Get
            If Not (Session("bo_User_Id") Is Nothing) Then
                If Not (Session("bo_user_id").ToString = "") Then
                    Return True
                End If
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Within this class, replaces the runtime's IsNumeric with an invariant-culture Double parse.
    ''' "1e3" and " 7 " count as numbers, but "1,000" does not.
    ''' </summary>
    Function isNumeric(ByVal strString As String) As Boolean
        Dim dblTemp As Double
        Return Double.TryParse(strString, System.Globalization.NumberStyles.Float, System.Globalization.NumberFormatInfo.InvariantInfo, dblTemp)
    End Function
    Function ReplaceSingleQuotesToDouble(ByVal strString As String) As String
        Return strString.Replace("'", "''")
    End Function

    ''' <summary>
    ''' return "1", if duplication
    ''' return "0", not duplication
    ''' </summary>
    Public Function Duplicationcheck(ByVal strTablename As String, ByVal strPrimaryid As String, ByVal strPrimaryValue As String, ByVal strUniqueField As String, ByVal strFieldValue As String) As Integer
        ' Counts rows other than the one identified by strPrimaryValue that already hold
        ' strFieldValue in strUniqueField. The count is returned as it is, so any value above 0
        ' means a clash. For example, saving id 7 with code A counts the rows where id<>7 and
        ' code='A'.
        Dim strSQL As String
        strSQL = " SELECT count(*) from " & strTablename & " where " & strPrimaryid & "<>" & SqlNumber(strPrimaryValue) & " and " & strUniqueField & "='" & Replace(strFieldValue, "'", "''") & "'"
        Return (sharcExecute(strSQL, enum_SharcExecType.ExecScalar))
    End Function
    Public Function DuplicationcheckCompany(ByVal strTablename As String, ByVal strPrimaryid As String, ByVal strPrimaryValue As String, ByVal strUniqueField As String, ByVal strFieldValue As String, ByVal strGroupId As String) As Integer
        Dim strSQL As String
        ' Returns the same count, restricted to rows with the given GroupId.
        strSQL = " SELECT count(*) from " & strTablename & " where " & strPrimaryid & "<>" & SqlNumber(strPrimaryValue) & " and " & strUniqueField & "='" & Replace(strFieldValue, "'", "''") & "' and GroupId=" & SqlNumber(strGroupId)
        Return (sharcExecute(strSQL, enum_SharcExecType.ExecScalar))
    End Function

    Public Sub SetFocus(ByVal p_ElementId As String)
        ' Startup scripts are written at the end of the form, after the element exists, so
        ' getElementById can find it.
        Me.Page.ClientScript.RegisterStartupScript(Me.GetType, "SetFocus", "<script language='javascript'>document.getElementById('" & EncodeJsString(p_ElementId) & "').focus();</script>")
    End Sub

#End Region

#Region "Development Helping Subs and Functions"
    ''' <summary>
    ''' Binds the first 10 rows of BaseTableName to the grid. It is Overridable, so a page can bind
    ''' its own data instead.
    ''' </summary>
    Protected Overridable Sub FillDataGrid(ByVal dgrGrid As System.Web.UI.WebControls.DataGrid)
        ''Use this sub to populate DataGrid. This rather concrete function could not be included in the Deafult Parent User control.
        Dim ds As DataSet
        ds = sharcExecute("Select top 10 * From " & BaseTableName, enum_SharcExecType.ExecDataSet)
        dgrGrid.DataSource = ds.Tables(0).DefaultView
        dgrGrid.DataBind()
    End Sub

#End Region

#Region "Session Utilities"
    ''' <summary>
    ''' Turns off caching of the response and keeps it out of browser history, so the Back button
    ''' does not show a stale data-entry page.
    ''' </summary>
    Public Sub SetNoCacheForSharcPage()
        Response.Cache.SetCacheability(System.Web.HttpCacheability.NoCache)
        Response.Cache.SetAllowResponseInBrowserHistory(False)
    End Sub
    Public Sub TransferSessionFromAspx2Asp(ByVal p_url As String)
        ' The target URL is encoded so its own query string arrives intact as the single "url"
        ' parameter.
        Response.Redirect("SessionTransfer.aspx?dir=2asp&url=" & HttpUtility.UrlEncode(p_url))
    End Sub
#End Region
    ''' <summary>
    ''' RefreshControl and LoadUserControl do nothing here. They are overridable entry points for
    ''' derived controls, with param passed through untyped.
    ''' </summary>
    Public Overridable Sub RefreshControl(ByVal param As Object)


    End Sub
    Public Overridable Sub LoadUserControl(ByVal param As Object)


    End Sub

    Dim _UCParameters As Object

    ''' <summary>
    ''' Personalizable keeps the value in web-parts personalization storage, and WebBrowsable lets
    ''' it be edited in a web-parts property editor.
    ''' </summary>
    <System.Web.UI.WebControls.WebParts.Personalizable, _
    System.Web.UI.WebControls.WebParts.WebBrowsable()> _
    Public Property UCParameters() As Object
        Get
            Return _UCParameters
        End Get
        Set(ByVal Value As Object)
            _UCParameters = Value
        End Set
    End Property
End Class
