Imports System.Data
Imports System.IO
Imports System.Net.Mail
Imports System.Web
Imports System.Configuration
Imports System.Text
Imports System.Data.OleDb
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Text.RegularExpressions
Imports WELMERIA.Web.Structures.WELMERIAStructures
Imports WELMERIA.Web.ServerControls

''' <summary>
''' Base page for data-entry screens. Init opens one OLE DB connection per request and caches the
''' connection string and translation rows. Load checks the login and reads the page mode and record
''' id from the query string. The save and load helpers walk the control tree and use each control's
''' FieldName, TableName and datatype to build SQL or fill controls. Unload closes the connection.
''' Derived pages call these helpers between Load and Unload, while the connection is open.
''' </summary>
Public Class SHARC_Page
    Inherits System.Web.UI.Page

    'Custom Variables
    Protected Mode As shPageMode
    ''' <summary>
    ''' Table read by FillDataGrid. It is joined into the SQL text as it stands.
    ''' </summary>
    Protected BaseTableName As String
    Protected ModuleName As String
    ''' <summary>
    ''' Name of the key column. The save methods upper-case it, then compare it with each control's
    ''' FieldName to find the id column on insert and to build the WHERE on edit and delete.
    ''' </summary>
    Protected IdField As String
    ''' <summary>
    ''' Key of the record being edited or deleted, read from the "idvalue" query string in
    ''' Page_Load. On insert it is replaced by get_next_id when ids come from the maxid table.
    ''' </summary>
    Protected IdValue As String
    Protected DoNoTranslate As Boolean
    ''' <summary>
    ''' Captured when the page object is created, so it is the context of the request that built the
    ''' page. Page_Init stores the translation DataSet in its Items for TranslateCurrentPage.
    ''' </summary>
    Protected CContext As HttpContext = HttpContext.Current
    ''' <summary>
    ''' Backing field of shItemsPerPageInListing, filled in Page_Init from the session copy of the
    ''' listing_itemsperpage setting.
    ''' </summary>
    Protected sshItemsPerPageInListing As Short     'Number of items per page that will be displayed in the listing page.
    ''' <summary>
    ''' Its Text receives the numeric page mode in Page_Load.
    ''' </summary>
    Protected WithEvents txtmode As New TextBox
    Protected WithEvents txtDisplaymode As New TextBox
    Private _LangCode As String
    ''' <summary>
    ''' Owns the single connection used by every query of this page. Opened in Page_Init and closed
    ''' in Page_Unload.
    ''' </summary>
    Protected DataLayer As OleDBDataLayer
    ''' <summary>
    ''' Connection string for this request. It comes from the session after the first request of a
    ''' session.
    ''' </summary>
    Public conString As String

    Protected GIdentityValue As Integer
    ''' <summary>
    ''' Stop flag for the recursive search in SetBO. It is set when a match is found and is read
    ''' again at the start of every call.
    ''' </summary>
    Protected ValueFetched As Boolean
    Protected ValueChecked As Boolean = False
    ''' <summary>
    ''' Text found by SetBO for the matched field, from the associated label or from the check box
    ''' itself.
    ''' </summary>
    Protected strFieldName As String
    Protected lstrAssociateLableName As String
    Protected lstrFKTableName As String
    Protected lstrFKIdFieldName As String
    Protected lstrFKDescriptionFieldName As String

    ''' <summary>
    ''' Runs before Load and prepares what the rest of the page needs. It creates and opens the
    ''' connection and sets the command timeout. When translation is on, it loads this page's
    ''' translation rows. It also fixes the listing page size. Every later sharcExecute call needs
    ''' the connection opened here.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init
        Dim ds As DataSet
        Dim translationsql As String
        Dim spath As String
        ' The constructor already creates DataLayer, so this branch only runs if a derived class
        ' cleared it.
        If DataLayer Is Nothing Then
            DataLayer = New OleDBDataLayer
        End If
        ' PATH_INFO is the virtual path without the query string. With translation on, it is
        ' turned into the source-page key used in the sharc_translation table.
        spath = Request.ServerVariables("PATH_INFO")
        If shTranslationEnabled Then
            spath = SHARC_AuxillaryFunctions.getTranslationSourcePage(spath)
        End If
        ' In VB string comparison Nothing equals "", so a missing key and an empty value both lead
        ' to building a new connection string, which is then kept for the rest of the session.
        If Session.Contents("connectionstring") = "" Then
            conString = GetConnectionString()
            Session.Contents("connectionstring") = conString
        Else
            conString = Session.Contents("connectionstring")
        End If

        DataLayer.OpenConnection(conString)
        ' Val returns 0 for a missing or non-numeric setting, so for example "abc" or no entry
        ' gives 60 seconds, and "120" gives 120.
        If Val(ConfigurationManager.AppSettings("SHARC_CommandTimeOut")) > 0 Then
            DataLayer.sharcCommandTimeout = CInt(Val(ConfigurationManager.AppSettings("SHARC_CommandTimeOut")))
        Else
            DataLayer.sharcCommandTimeout = 60
        End If

        If shTranslationEnabled Then
            ' Single quotes in the path are doubled. One query fetches every key of this page, so
            ' TranslateCurrentPage can filter in memory instead of querying once per control.
            translationsql = "select * from sharc_translation where sourcepage='" & Replace(spath, "'", "''") & "'"
            ds = sharcExecute(translationsql, enum_SharcExecType.ExecDataSet)
            CContext.Items("dsTranslationKeys") = ds
        End If

        ' The configured page size is copied into the session on the first request only. Later
        ' requests in the same session keep that copy even if the setting changes.
        If Session.Contents("sharc_listing_itemsperpage") = "" Then
            Session.Contents("sharc_listing_itemsperpage") = ConfigurationManager.AppSettings("listing_itemsperpage")
        End If
        ' The session value is converted to Short when assigned, so the setting must hold a whole
        ' number in Short range.
        shItemsPerPageInListing = Session.Contents("sharc_listing_itemsperpage")

    End Sub

    ''' <summary>
    ''' ASP.NET calls this early in the page lifecycle, before Init, so the thread culture is in
    ''' place before any control parses or formats a value.
    ''' </summary>
    Protected Overrides Sub InitializeCulture()
        MyBase.InitializeCulture()
        SetMivarexCulture("en-US")
    End Sub

    ''' <summary>
    ''' Does nothing unless EnableGlobalization is exactly "1". A culture name stored in the session
    ''' overrides the argument.
    ''' </summary>
    Private Sub SetMivarexCulture(Optional ByVal culturename As String = "en-US")

        Dim cultureInfo As System.Globalization.CultureInfo
        Dim dateFormat As String
        Dim shouldGlobalizationSet As String
        shouldGlobalizationSet = ConfigurationManager.AppSettings.Get("EnableGlobalization")
        dateFormat = ConfigurationManager.AppSettings.Get("USER_DATE_FORMAT")

        If (Not Session("CurrentCulture") Is Nothing) Then
            culturename = Session("CurrentCulture").ToString()
        End If
        If String.IsNullOrEmpty(shouldGlobalizationSet) = False AndAlso shouldGlobalizationSet = "1" Then
            cultureInfo = New System.Globalization.CultureInfo(culturename)
            ' The same configured pattern is used for short and long dates. A culture name the
            ' runtime does not know makes the constructor throw, and a missing USER_DATE_FORMAT
            ' makes this assignment throw.
            cultureInfo.DateTimeFormat.ShortDatePattern = dateFormat
            cultureInfo.DateTimeFormat.LongDatePattern = dateFormat

            ' The formatting culture is always en-US, whatever name was chosen. Only the UI
            ' culture receives the configured culture and its date patterns.
            System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture("en-US")
            System.Threading.Thread.CurrentThread.CurrentUICulture = cultureInfo
        End If

    End Sub

    ''' <summary>
    ''' Builds a SQLOLEDB connection string from the staging or the production group of app
    ''' settings. shDevelopmentMode chooses the group, and the two branches differ only in the
    ''' setting names they read.
    ''' </summary>
    Protected Function GetConnectionString() As String
        Dim conString As String
        Dim dbuserid As String
        Dim dbpassword As String
        Dim dbmachine As String
        Dim dbinstance As String
        Dim dbname As String

        If shDevelopmentMode Then
            dbuserid = ConfigurationManager.AppSettings("SQLUSERNAME_STAGING")
            dbpassword = ConfigurationManager.AppSettings("SQLPASSWORD_STAGING")
            dbmachine = ConfigurationManager.AppSettings("SQLMACHINENAME_STAGING")
            dbinstance = ConfigurationManager.AppSettings("SQLINSTANCENAME_STAGING")
            dbname = ConfigurationManager.AppSettings("SQLDATABASENAME_STAGING")
            ' The instance name is added after a backslash only when it is not empty. For example,
            ' machine db01 with instance SQL1 gives "Data Source=db01\SQL1", and db01 with no
            ' instance gives "Data Source=db01".
            conString = "Provider=SQLOLEDB;Password=" & dbpassword & ";Persist Security Info=True;User ID=" & dbuserid & ";Initial Catalog=" & dbname & ";Data Source=" & dbmachine & IIf(dbinstance <> "", "\" & dbinstance, "") & ";Use Procedure for Prepare=1;Auto Translate=True;Packet Size=4096;Workstation ID=" & dbmachine & ";Use Encryption for Data=False;Tag with column collation when possible=False"
        Else
            dbuserid = ConfigurationManager.AppSettings("SQLUSERNAME")
            dbpassword = ConfigurationManager.AppSettings("SQLPASSWORD")
            dbmachine = ConfigurationManager.AppSettings("SQLMACHINENAME")
            dbinstance = ConfigurationManager.AppSettings("SQLINSTANCENAME")
            dbname = ConfigurationManager.AppSettings("SQLDATABASENAME")
            conString = "Provider=SQLOLEDB;Password=" & dbpassword & ";Persist Security Info=True;User ID=" & dbuserid & ";Initial Catalog=" & dbname & ";Data Source=" & dbmachine & IIf(dbinstance <> "", "\" & dbinstance, "") & ";Use Procedure for Prepare=1;Auto Translate=True;Packet Size=4096;Workstation ID=" & dbmachine & ";Use Encryption for Data=False;Tag with column collation when possible=False"
        End If
        Return conString
    End Function

    ''' <summary>
    ''' Applies only to URLs that contain "/ModuleAdministration". The match is case-sensitive
    ''' because InStr uses binary comparison by default.
    ''' </summary>
    Private Sub SecurityCheckAndRedirect()
        Dim spath As String
        spath = Request.Url.ToString
        'Condtion added for Administration page
        If InStr(spath, "/ModuleAdministration") > 0 Then
            'checks whether the user is already logged into the sytem. If not, the control is redirected back to index.aspx.
            If Not IsValidSessionVariable("bo_user_id") Then
                ' index, Menu and Login pages must stay reachable without a bo_user_id, otherwise
                ' the redirect target would itself redirect forever.
                If InStr(spath, "/index.aspx", CompareMethod.Text) > 0 Or InStr(spath, "/Menu.aspx", CompareMethod.Text) > 0 Or InStr(spath, "/Login.aspx", CompareMethod.Text) > 0 Then
                    'do not redirect, as this is the login page
                Else
                    ' The one-argument Redirect ends the response, so nothing after this call runs
                    ' for the request.
                    Response.Redirect("index.aspx")
                    'redirect back to login page
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' True only when the key exists and its string form is not empty, so both a missing key and an
    ''' empty string count as not logged in.
    ''' </summary>
    Private Function IsValidSessionVariable(ByVal p_SessionVariableKey As String) As Boolean
        Dim retvar As Boolean = False
        If Not Session.Contents(p_SessionVariableKey) Is Nothing Then
            If Session.Contents(p_SessionVariableKey).ToString <> "" Then
                retvar = True
            End If
        End If
        Return retvar
    End Function

    ''' <summary>
    ''' Runs the admin check, then the general login check, then reads the mode and id. It also sets
    ''' the connection's date format, exposes the mode to client script and translates the page. The
    ''' order matters: Mode and IdValue must be set before any save or load helper runs.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Dim strDoNotTranslate As String
        Dim FullUrlPath, PageUrlPath As String
        Dim QueryStringMode As String
        Dim spath As String
        spath = Request.ServerVariables("PATH_INFO")
        SecurityCheckAndRedirect()

        ' Login, session-transfer and session-expired pages are exempt. The "login" test matches
        ' any path that contains that word, in any case.
        If InStr(spath, "/sessiontransfer.aspx", CompareMethod.Text) = 0 And InStr(spath, "/login.aspx", CompareMethod.Text) = 0 And _
            InStr(spath, "login", CompareMethod.Text) = 0 And InStr(spath, "/Securelogin.aspx", CompareMethod.Text) = 0 And _
                        InStr(Request.ServerVariables("PATH_INFO"), "/Inofinance/sessionExpired.aspx", CompareMethod.Text) = 0 Then
            If InStr(spath, "/PendAppMail.aspx", CompareMethod.Text) = 0 Then
                ' When a SessionTransferRefNo is present the login check is skipped, so a transfer
                ' page can set up the session first.
                If Request.QueryString("SessionTransferRefNo") = Nothing Then
                    ' A missing Utilizador_Id and an empty one both send the user to the
                    ' LOGGEDOUTSCREEN address. Response.End stops the rest of the page.
                    If Not Session.Contents("Utilizador_Id") Is Nothing Then
                        If Session.Contents("Utilizador_Id").ToString = "" Then
                            Response.Redirect(ConfigurationManager.AppSettings("LOGGEDOUTSCREEN"))
                            Response.End()
                        End If
                    Else
                        Response.Redirect(ConfigurationManager.AppSettings("LOGGEDOUTSCREEN"))
                        Response.End()
                    End If
                End If
            End If
        End If
        ' Reads the session language and writes it back through the property setter, which also
        ' sets the private backing field.
        LangCode = Session.Contents("langcode")
        FullUrlPath = Request.Url.GetLeftPart(UriPartial.Path)
        PageUrlPath = Left(FullUrlPath, InStrRev(FullUrlPath, "/"))


#Region "Mode"
        ' @***Imp Note: Do not implicitly enforce values in mode textbox (txtMode). This done in Js for clientside. If you set this 
        'value in serverside javascripts wont work and validations wont be done properly.
        QueryStringMode = Request.QueryString("mode")

        ' With no mode in the query string the page opens in Insert mode. Otherwise the value must
        ' be numeric, because CInt throws on text such as "edit".
        If QueryStringMode = "" Then
            Mode = shPageMode.shPageMode_Insert
        Else
            Mode = CInt(Request.QueryString("mode"))
        End If

        ' Only the server copy of the mode is set here. The client-side mode variable is
        ' registered separately below.
        txtmode.Text = Mode
        Select Case Mode
            ' Only Edit and Delete read the record key. In Insert mode IdValue keeps whatever it
            ' held, until get_next_id fills it.
            Case shPageMode.shPageMode_Edit, shPageMode.shPageMode_Delete
                IdValue = Request.QueryString("idvalue")
        End Select
        ' SET DATEFORMAT lasts for the connection session in SQL Server, so every date literal
        ' sent later on this same connection is read as day/month/year, matching the d/m/y text
        ' the Calendar branch builds.
        sharcExecute("set dateformat dmy", enum_SharcExecType.ExecNonQuery)
#End Region
        ' Emits a global "var mode=N;" so client validation knows the mode. The key "mode" keeps
        ' it to one registration per request.
        Me.Page.ClientScript.RegisterStartupScript(Me.GetType, "mode", "<script language='javascript'>" & vbCr & "var mode=" & Mode & ";" & vbCr & "</script>")
        strDoNotTranslate = ConfigurationManager.AppSettings("DoNotTranslate")
        ' An empty or "1" setting turns translation off, and "0" turns it on. Any other value
        ' leaves DoNoTranslate at its default of False, which also means translation runs.
        If strDoNotTranslate = "" Or strDoNotTranslate = "1" Then
            DoNoTranslate = True
        ElseIf strDoNotTranslate = "0" Then
            DoNoTranslate = False
        End If
        ' A request with translation=true (lower case) skips live translation, so controls keep
        ' their original text while PreRender collects their keys.
        If DoNoTranslate = False And Request.QueryString("translation") <> "true" Then
            SHARC_AuxillaryFunctions.SetCurrentLanguage(Request.QueryString("Lang"), LangCode)
            TranslateCurrentPage()
        End If

    End Sub

    ''' <summary>
    ''' In translation mode, stores every translatable key on the page in the session under
    ''' TranslationKeys. The query value is lower-cased here but compared exactly in Page_Load, so
    ''' "True" both translates and collects.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
        Dim totalfields(-1) As shFieldonPage
        'if language is changed and the translation text is cleared from the cache.
        'previously the language is reset.
        If LCase(Request.QueryString("translation")) = "true" And Not DoNoTranslate Then
            BuildObjectsToTranslateCollection(Me, totalfields)
            Session.Contents("TranslationKeys") = totalfields
        End If
    End Sub

    ''' <summary>
    ''' Closes the connection only if it was created and is still open, so a failed Init or an early
    ''' close does not raise a second error here.
    ''' </summary>
    Private Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Unload
        If Not DataLayer Is Nothing Then
            If (Not DataLayer.CnGlobal Is Nothing AndAlso DataLayer.CnGlobal.State = ConnectionState.Open) Then
                DataLayer.CloseConnection()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills a drop-down from up to three sources, in this order: fixed word pairs, a SQL query, or
    ''' an open reader passed in. It then selects an item by text, or else by value. Each data row
    ''' must have the value in column 0 and the text in column 1.
    ''' </summary>
    Public Sub PopulateDropDownList(ByVal objControl As DropDownList, Optional ByVal strQuery As String = "", Optional ByVal FixedSetOfWords As String = "", Optional ByVal SelectedText As String = "", Optional ByVal SelectedValue As String = "", Optional ByVal dr As OleDbDataReader = Nothing, Optional ByVal FillBlankRow As Boolean = True)
        Dim strWords() As String
        Dim i As Short
        Dim listItem() As System.Web.UI.WebControls.ListItem
        ' FixedSetOfWords holds value;text pairs. For example "1;Yes;0;No" adds Yes with value 1,
        ' then No with value 0. The string needs an even number of parts, because strWords(i+1) is
        ' read for each even i.
        If FixedSetOfWords <> "" Then
            strWords = Split(FixedSetOfWords, ";")
            ReDim listItem(CInt(strWords.Length / 2))
            For i = 0 To strWords.Length - 1 Step 2
                listItem(CInt(i / 2)) = New ListItem(strWords(i + 1), strWords(i))
                objControl.Items.Add(listItem(CInt(i / 2)))
            Next i
        End If
        ' With a query and no fixed words, the reader is data-bound, which replaces the items.
        ' With fixed words, rows are appended after the pairs already added.
        If strQuery <> "" Then
            dr = sharcExecute(strQuery, enum_SharcExecType.ExecReader)
            If FixedSetOfWords = "" Then
                objControl.DataSource = dr
                ' DataBind uses the column names from the reader, so the query's second column
                ' becomes the text and its first column becomes the value.
                objControl.DataTextField = dr.GetName(1).ToString
                objControl.DataValueField = dr.GetName(0).ToString
                objControl.DataBind()
            Else
                While dr.Read
                    objControl.Items.Add(New ListItem(dr(1), dr(0)))
                End While
            End If
            dr.Close()
            ' Clearing dr here stops the block below from binding the same, now closed, reader a
            ' second time.
            dr = Nothing
            ' The blank item goes to index 0 after all data, so it is the first and default
            ' choice.
            If FillBlankRow = True Then
                objControl.Items.Insert(0, "")
            End If
        End If

        ' Runs only for a reader supplied by the caller with no query. If something is already
        ' selected, the items and selection are cleared first, so DataBind does not fail on a
        ' selected value that the new data lacks.
        If Not dr Is Nothing Then
            If FixedSetOfWords = "" Then
                If (Not (objControl.SelectedIndex = -1)) Then
                    objControl.Items.Clear()
                    objControl.SelectedValue = Nothing
                End If
                objControl.DataSource = dr
                objControl.DataTextField = dr.GetName(1).ToString
                objControl.DataValueField = dr.GetName(0).ToString
                objControl.DataBind()

            Else
                While dr.Read
                    objControl.Items.Add(New ListItem(dr(1), dr(0)))
                End While
            End If
            dr.Close()
            If FillBlankRow = True Then
                objControl.Items.Insert(0, "")
            End If
        End If

        ' Text wins over value. IndexOf of a text that is not found gives -1, which leaves nothing
        ' selected.
        If SelectedText <> "" Then
            objControl.SelectedIndex = objControl.Items.IndexOf(objControl.Items.FindByText(SelectedText))
        ElseIf SelectedValue <> "" Then
            objControl.SelectedValue = SelectedValue
        End If
    End Sub

    ''' <summary>
    ''' Passes the call to the data layer on the page's open connection. The return type depends on
    ''' the exec type: a reader, a DataSet, a scalar or a non-query result.
    ''' </summary>
    Public Function sharcExecute(ByVal SQL_Statement As String, Optional ByVal type As enum_SharcExecType = enum_SharcExecType.ExecNonQuery) As Object
        Return (DataLayer.sharcExecute(SQL_Statement, type))
    End Function

    ''' <summary>
    ''' Reserves the next id for a table through the maxid table: it reads maxid+1 and writes it
    ''' back, or creates the row with 1. For example, a stored maxid of 41 returns 42 and stores 42.
    ''' </summary>
    Private Function get_next_id(ByVal p_TableName As String) As String
        Dim maxid As String
        Dim sqlstring As String


        maxid = sharcExecute("select maxid+1 from maxid where tablename='" & p_TableName & "'", enum_SharcExecType.ExecScalar)

        ' A result equal to 0 is taken to mean the table has no row yet. The row is then created
        ' with 1, and 1 is returned.
        If maxid = 0 Then
            sqlstring = "insert into maxid(tablename,maxid) values ('" & p_TableName & "',1)"
            sharcExecute(sqlstring, enum_SharcExecType.ExecNonQuery)
            maxid = 1
        Else
            sqlstring = "Update maxid set maxid=" & maxid & " where tablename ='" & p_TableName & "'"
            sharcExecute(sqlstring, enum_SharcExecType.ExecNonQuery)
        End If
        Return (maxid)
    End Function

    Private Sub sharcBeginTransaction()
        DataLayer.sharcBeginTransaction()
    End Sub

    Public Sub sharcCommitTransaction()
        DataLayer.sharcCommitTransaction()
    End Sub

    ''' <summary>
    ''' Saves one record from every control on the page bound to p_TableName. Insert builds an
    ''' INSERT, Edit builds an UPDATE keyed on IdField = IdValue, and Delete deletes by that key.
    ''' Session "saved" is set to "True" afterwards in every mode, including modes that write
    ''' nothing.
    ''' </summary>
    Public Sub SaveTable_MultipleRows(ByVal p_TableName As String)
        'objBusinesslogic - If you have business validations (By business logic here we meant business flows dugesting to use more 
        'that 1table updations) - necessarily implement bl here rather than implementeing on/saveButtonEventandhanlerPage/. 
        'Writing b.l here gives you greater flexibility and lets you involve multiple objects (objects of diff module as well as
        ' non-module based tables code) rather that just current page module business object
        'If you do validations - check the speical privileges and then implement them on deletebuttonclick event
        'If you have master and detail table - Find the data type of the master id field - If it is string or identity type;  call recursively on the same function (tablename,parentid) - If the master id field type id maxid type pass the id value to the function 
        'Array of shFieldonPage through which we will be going through to create insert and update sqls
        Dim totalfields(-1) As shFieldonPage

        Dim ColumnName As String = ""
        Dim ColumnValue As String = ""

        Dim strInsertSql As String = ""
        Dim strUpdateSql As String = ""

        Dim strInsert_InnerColumn As String = ""
        Dim strInsert_InnerValue As String = ""
        Dim strUpdate_Inner As String = ""

        ' Upper-casing makes the id-column test below match only when the control's FieldName is
        ' also upper case.
        IdField = UCase(IdField)
        If Mode = shPageMode.shPageMode_Insert Or Mode = shPageMode.shPageMode_Edit Then
            If Mode = shPageMode.shPageMode_Insert Then
                'in maxIDfield insert max id value for key id field
                If IdField <> "" Then
                    ' The id is generated only when Generation_Of_IdField_Values is "maxid".
                    ' Otherwise IdValue keeps its previous value.
                    If ConfigurationManager.AppSettings("Generation_Of_IdField_Values") = "maxid" Then
                        IdValue = get_next_id(p_TableName)
                    End If
                End If
            End If

            ' Collects the controls under the whole page whose TableName matches and whose
            ' operation group is blank, in depth-first control order.
            BuildColumnNameValueCollection(Me.Page, totalfields, p_TableName, Mode)

            Dim NextField As Object
            For Each NextField In totalfields
                ColumnName = NextField.columnname
                ColumnValue = NextField.value

                'Making sure that append should always retrieve the current id value from appsetting
                If Mode = shPageMode.shPageMode_Insert And ColumnName = IdField Then
                    ' On insert the id column always takes IdValue, even if its control shows
                    ' something else. Any other empty value becomes the text NULL, so a control
                    ' holding the literal text NULL is also written as SQL NULL.
                    ColumnValue = IdValue
                ElseIf ColumnValue = "" Then
                    'handling of empty string by setting it to null
                    ColumnValue = "NULL"
                End If
                ' The column list grows in the same order as the values. Only string, date and
                ' decimal data types add a value in the Select below.
                strInsert_InnerColumn = strInsert_InnerColumn & "," & ColumnName
                If Mode = shPageMode.shPageMode_Insert Then
                    If ColumnValue <> "NULL" Then

                        ' Strings and dates are quoted with single quotes doubled. Decimals go
                        ' through FormatSqlNumber, which throws on text that is not a number. For
                        ' example, NAME O'Neil, AMOUNT 12.5 and an empty NOTE give
                        ' (NAME,AMOUNT,NOTE) values ('O''Neil',12.5,NULL).
                        Select Case CInt(NextField.datatype)
                            Case shDataType.sdtString, shDataType.sdtDate
                                strInsert_InnerValue = strInsert_InnerValue & ",'" & Replace(ColumnValue, "'", "''") & "'"
                            Case shDataType.sdtDecimal
                                strInsert_InnerValue = strInsert_InnerValue & "," & FormatSqlNumber(ColumnValue)
                        End Select
                    Else
                        'if column value is null in bo collection
                        strInsert_InnerValue = strInsert_InnerValue & ",NULL"
                    End If
                ElseIf Mode = shPageMode.shPageMode_Edit Then
                    If ColumnValue <> "NULL" Then

                        Select Case CInt(NextField.datatype)
                            Case shDataType.sdtString, shDataType.sdtDate
                                strUpdate_Inner = strUpdate_Inner & " , " & ColumnName & "='" & Replace(ColumnValue, "'", "''") & "'"
                            Case shDataType.sdtDecimal
                                strUpdate_Inner = strUpdate_Inner & " , " & ColumnName & "=" & FormatSqlNumber(ColumnValue)
                        End Select
                    Else
                        ' ColumnValue is the text NULL here, so this writes "column=NULL".
                        strUpdate_Inner = strUpdate_Inner & " , " & ColumnName & "=" & ColumnValue
                    End If
                End If
            Next
            If Mode = shPageMode.shPageMode_Insert Then
                If strInsert_InnerValue <> "" Then
                    ' Mid from position 2 drops the leading comma that every appended item
                    ' carries.
                    strInsert_InnerColumn = Mid(strInsert_InnerColumn, 2)
                    strInsert_InnerValue = Mid(strInsert_InnerValue, 2)
                    strInsertSql = "Insert into " & p_TableName & "(" & strInsert_InnerColumn & ") values (" & strInsert_InnerValue & ")"
                End If
            ElseIf Mode = shPageMode.shPageMode_Edit Then
                If strUpdate_Inner <> "" Then
                    ' Mid from position 3 drops the leading space and comma of " , ". The key
                    ' value is always quoted, so SQL Server converts it when the key column is
                    ' numeric.
                    strUpdateSql = "Update " & p_TableName & " set " & Mid(strUpdate_Inner, 3) & " where " & IdField & " ='" & Replace(IdValue, "'", "''") & "'"
                End If
            End If
            If strInsertSql <> "" Then
                sharcExecute(strInsertSql, enum_SharcExecType.ExecNonQuery)
            End If
            If strUpdateSql <> "" Then
                sharcExecute(strUpdateSql, enum_SharcExecType.ExecNonQuery)
            End If
        ElseIf Mode = shPageMode.shPageMode_Delete Then
            ' Delete ignores the controls and removes the rows whose IdField equals IdValue.
            sharcExecute("delete from " & p_TableName & " where " & IdField & " ='" & Replace(IdValue, "'", "''") & "'", enum_SharcExecType.ExecNonQuery)
        End If
        Session.Contents("saved") = "True"
    End Sub

    ''p_OperationGroup parameter added not to disturb other modules 
    Public Sub SaveTable_SingleRow(ByVal p_TableName As String, Optional ByVal p_OperationGroup As String = "", Optional ByVal p_ParentObject As Object = Nothing)
        'objBusinesslogic - If you have business validations (By business logic here we meant business flows dugesting to use more 
        'that 1table updations) - necessarily implement bl here rather than implementeing on/saveButtonEventandhanlerPage/. 
        'Writing b.l here gives you greater flexibility and lets you involve multiple objects (objects of diff module as well as
        ' non-module based tables code) rather that just current page module business object
        'If you do validations - check the speical privileges and then implement them on deletebuttonclick event
        'If you have master and detail table - Find the data type of the master id field - If it is string or identity type;  call recursively on the same function (tablename,parentid) - If the master id field type id maxid type pass the id value to the function 
        'Array of shFieldonPage through which we will be going through to create insert and update sqls
        Dim totalfields(-1) As shFieldonPage
        ' Same process as SaveTable_MultipleRows. It adds an optional parent control and operation
        ' group, so a part of the page can be saved on its own.
        Dim ColumnName As String
        Dim ColumnValue As String

        Dim strInsertSql As String = ""
        Dim strUpdateSql As String = ""

        Dim strInsert_InnerColumn As String = ""
        Dim strInsert_InnerValue As String = ""
        Dim strUpdate_Inner As String = ""

        IdField = UCase(IdField)
        If Mode = shPageMode.shPageMode_Insert Or Mode = shPageMode.shPageMode_Edit Then
            If Mode = shPageMode.shPageMode_Insert Then
                'in maxIDfield insert max id value for key id field
                If IdField <> "" Then
                    If ConfigurationManager.AppSettings("Generation_Of_IdField_Values") = "maxid" Then
                        IdValue = get_next_id(p_TableName)
                    End If
                End If
            End If

            ' With no parent, the whole page is scanned and only controls with a blank operation
            ' group match. With a parent, only that subtree is scanned, and controls whose group
            ' equals p_OperationGroup also match.
            If p_ParentObject Is Nothing Then 'Change for Simpler Grid
                BuildColumnNameValueCollection(Me.Page, totalfields, p_TableName, Mode)
            Else
                BuildColumnNameValueCollection(p_ParentObject, totalfields, p_TableName, Mode, p_OperationGroup)
            End If

            Dim NextField As Object
            For Each NextField In totalfields
                ColumnName = NextField.columnname
                ColumnValue = NextField.value

                'Making sure that append should always retrieve the current id value from appsetting
                If Mode = shPageMode.shPageMode_Insert And ColumnName = IdField Then
                    ColumnValue = IdValue
                ElseIf ColumnValue = "" Then
                    'handling of empty string by setting it to null
                    ColumnValue = "NULL"
                End If
                strInsert_InnerColumn = strInsert_InnerColumn & "," & ColumnName
                If Mode = shPageMode.shPageMode_Insert Then
                    If ColumnValue <> "NULL" Then

                        Select Case CInt(NextField.datatype)
                            Case shDataType.sdtString, shDataType.sdtDate
                                strInsert_InnerValue = strInsert_InnerValue & ",'" & Replace(ColumnValue, "'", "''") & "'"
                            Case shDataType.sdtDecimal
                                strInsert_InnerValue = strInsert_InnerValue & "," & FormatSqlNumber(ColumnValue)
                        End Select
                    Else
                        'if column value is null in bo collection
                        strInsert_InnerValue = strInsert_InnerValue & ",NULL"
                    End If
                ElseIf Mode = shPageMode.shPageMode_Edit Then
                    If ColumnValue <> "NULL" Then

                        Select Case CInt(NextField.datatype)
                            Case shDataType.sdtString, shDataType.sdtDate
                                strUpdate_Inner = strUpdate_Inner & " , " & ColumnName & "='" & Replace(ColumnValue, "'", "''") & "'"
                            Case shDataType.sdtDecimal
                                strUpdate_Inner = strUpdate_Inner & " , " & ColumnName & "=" & FormatSqlNumber(ColumnValue)
                        End Select
                    Else
                        strUpdate_Inner = strUpdate_Inner & " , " & ColumnName & "=" & ColumnValue
                    End If
                End If
            Next
            If Mode = shPageMode.shPageMode_Insert Then
                If strInsert_InnerValue <> "" Then
                    strInsert_InnerColumn = Mid(strInsert_InnerColumn, 2)
                    strInsert_InnerValue = Mid(strInsert_InnerValue, 2)
                    strInsertSql = "Insert into " & p_TableName & "(" & strInsert_InnerColumn & ") values (" & strInsert_InnerValue & ")"
                End If
            ElseIf Mode = shPageMode.shPageMode_Edit Then
                If strUpdate_Inner <> "" Then
                    strUpdateSql = "Update " & p_TableName & " set " & Mid(strUpdate_Inner, 3) & " where " & IdField & " ='" & Replace(IdValue, "'", "''") & "'"
                End If
            End If
            If strInsertSql <> "" Then
                sharcExecute(strInsertSql, enum_SharcExecType.ExecNonQuery)
            End If
            If strUpdateSql <> "" Then
                sharcExecute(strUpdateSql, enum_SharcExecType.ExecNonQuery)
            End If
        ElseIf Mode = shPageMode.shPageMode_Delete Then
            sharcExecute("delete from " & p_TableName & " where " & IdField & " ='" & Replace(IdValue, "'", "''") & "'", enum_SharcExecType.ExecNonQuery)
        End If
        Session.Contents("saved") = "True"
    End Sub

    ''' <summary>
    ''' Upserts one grid row. Primary-key controls form the WHERE clause, and the other controls
    ''' form both an UPDATE and an INSERT. The UPDATE runs first, and the INSERT runs only when the
    ''' UPDATE touched no row. Mode does not choose the statement here; it only takes part in which
    ''' controls are collected.
    ''' </summary>
    Public Sub SaveGridControlsToTable(ByVal objControl As Object, ByVal p_TableName As String, Optional ByVal OperationGroup As String = "")
        'Array of shFieldonPage through which we will be going through to create insert and update sqls
        Dim totalfields() As shFieldonPage
        Dim ColumnName As String
        Dim ColumnValue As Object

        Dim strInsertSql As String = ""
        Dim strUpdateSql As String = ""

        Dim strInsert_InnerColumn As String = ""
        Dim strInsert_InnerValue As String = ""
        Dim strUpdate_Inner As String = ""
        Dim strWhere_Inner As String = ""



        ' Starting from Nothing lets BuildColumnNameValueCollection start the array at index 0. If
        ' nothing matches it stays Nothing, and the method writes nothing.
        totalfields = Nothing
        BuildColumnNameValueCollection(objControl, totalfields, p_TableName, Mode, OperationGroup)
        If totalfields Is Nothing Then

        Else
            Dim NextField As Object
            For Each NextField In totalfields
                ColumnName = NextField.columnname
                ColumnValue = NextField.value

                If ColumnValue = "" Then
                    ColumnValue = "NULL"
                End If

                ' Key columns go only to the WHERE clause and never to the INSERT, so a fallback
                ' insert relies on the database to supply the key.
                If NextField.IsPrimaryKeyColumn = False Then
                    strInsert_InnerColumn = strInsert_InnerColumn & "," & ColumnName
                    If ColumnValue <> "NULL" Then
                        Select Case CInt(NextField.datatype)
                            Case shDataType.sdtString
                                strUpdate_Inner = strUpdate_Inner & " , " & ColumnName & "='" & Replace(ColumnValue, "'", "''") & "'"
                                strInsert_InnerValue = strInsert_InnerValue & ",'" & Replace(ColumnValue, "'", "''") & "'"
                            Case shDataType.sdtDecimal
                                strUpdate_Inner = strUpdate_Inner & " , " & ColumnName & "=" & FormatSqlNumber(ColumnValue)
                                strInsert_InnerValue = strInsert_InnerValue & "," & FormatSqlNumber(ColumnValue)
                            Case shDataType.sdtDate
                                ' Non-key dates are parsed with CDate and formatted by
                                ' ConvertDateTimeToDBString. Key dates are quoted as entered.
                                strUpdate_Inner = strUpdate_Inner & " , " & ColumnName & "='" & WelmeriaFormat.ConvertDateTimeToDBString(CDate(ColumnValue)) & "'"
                                strInsert_InnerValue = strInsert_InnerValue & ",'" & WelmeriaFormat.ConvertDateTimeToDBString(CDate(ColumnValue)) & "'"
                        End Select
                    Else
                        strInsert_InnerValue = strInsert_InnerValue & ",NULL"
                        strUpdate_Inner = strUpdate_Inner & " , " & ColumnName & "=" & ColumnValue
                    End If
                Else
                    If ColumnValue <> "NULL" Then
                        Select Case CInt(NextField.datatype)
                            Case shDataType.sdtString
                                strWhere_Inner = strWhere_Inner & " and " & ColumnName & "='" & Replace(ColumnValue, "'", "''") & "'"
                            Case shDataType.sdtDecimal
                                strWhere_Inner = strWhere_Inner & " and " & ColumnName & "=" & FormatSqlNumber(ColumnValue)
                            Case shDataType.sdtDate
                                strWhere_Inner = strWhere_Inner & " and " & ColumnName & "='" & Replace(ColumnValue, "'", "''") & "'"
                        End Select
                        ' Holds the key value, so after an update GIdentityValue is the last key
                        ' column visited.
                        GIdentityValue = ColumnValue
                    Else
                        ' A blank key value is an error: without it the row cannot be found.
                        Err.Raise(3232, Description:="Primary Key is null")
                    End If
                End If
            Next
            If strWhere_Inner = "" Then
                Err.Raise("Invalid Data Grid Save Request, Where Condition is Empty")
            Else
                ' Mid from position 5 drops the leading " and" of the first condition.
                strWhere_Inner = Mid(strWhere_Inner, 5)
            End If
            If strInsert_InnerValue <> "" Then
                strInsert_InnerColumn = Mid(strInsert_InnerColumn, 2)
                strInsert_InnerValue = Mid(strInsert_InnerValue, 2)
                strInsertSql = "Insert into " & p_TableName & "(" & strInsert_InnerColumn & ") values (" & strInsert_InnerValue & ")"
            End If
            If strUpdate_Inner <> "" Then
                strUpdateSql = "Update " & p_TableName & " set " & Mid(strUpdate_Inner, 3) & " where " & strWhere_Inner
                ' ExecNonQuery returns the number of rows affected, so 0 means no row matched the
                ' keys. The INSERT and the @@identity read then run on the same connection.
                If sharcExecute(strUpdateSql, enum_SharcExecType.ExecNonQuery) = 0 Then
                    sharcExecute(strInsertSql, enum_SharcExecType.ExecNonQuery)
                    GIdentityValue = sharcExecute("select @@identity", enum_SharcExecType.ExecScalar)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Walks a control and all its children, depth first, and appends an entry for each bound
    ''' control that passes the filter. An entry holds the column name, data type, current value,
    ''' control reference and optional comparison symbol and primary-key flag. The array is passed
    ''' ByRef and grows one element per match, so entries keep control-tree order.
    ''' </summary>
    Protected Sub BuildColumnNameValueCollection(ByVal objControl As Object, ByRef p_ObjCollection() As shFieldonPage, ByVal p_TargetTableName As String, ByVal p_CollectionBuildMode As shPageMode, Optional ByVal p_OperationGroup As String = "")
        Dim objCollection As IEnumerator
        Dim objObjectType As String
        Dim dtCurrentDatatype As String
        Dim strColumnName As String
        Dim strFormFieldName As String = ""
        Dim arrCollection As Array
        Dim intCount As Short
        objObjectType = objControl.GetType.ToString

        ' Only controls whose type name starts with the server-control namespace prefix, and
        ' DataGridItem rows, are examined. Every control is still recursed into below.
        If Left(objObjectType, 33) = "WELMERIA.Web.ServerControls.SHARC" Or objObjectType = "System.Web.UI.WebControls.DataGridItem" Then
            ' Reflection checks that the type has exactly one FieldName member before the
            ' late-bound reads of datatype, FieldName, TableName and OperationGroup.
            arrCollection = objControl.GetType.GetMember("FieldName")
            If arrCollection.Length = 1 Then

                'assign the form field name, datatype and its operation group to local variables
                dtCurrentDatatype = objControl.datatype
                strColumnName = objControl.FieldName
                Dim strTableName As String = objControl.TableName
                Dim strOperationGroup As String = objControl.OperationGroup.ToString

                'start collecting the form field if any of the below condition is matched. 
                'Condition 1: IF THE COLLECTION IS BUILT FOR DISPLAY PURPOSE. THIS IS USED FOR SAVEGRID            
                'Condition 2: ASSOCIATED TABLE NAME IS MATCHING WHAT IS PASSED THRU QUERY AND OPERATION GROUP MATCHES OR IS BLANK
                'IN BOTH CASES THE FIELDNAME MUST NOT BE BLANK
                If (p_CollectionBuildMode = shPageMode.shPageMode_Search Or (strTableName.ToString.ToUpper = p_TargetTableName.ToUpper AndAlso (strOperationGroup = "" Or (strOperationGroup <> "" AndAlso strOperationGroup = p_OperationGroup)))) And strColumnName.ToString <> "" Then
                    ' A control is collected if it has a FieldName and either the mode is Search
                    ' or its TableName matches the target, ignoring case. In the second case its
                    ' OperationGroup must also be blank or equal to p_OperationGroup.
                    Select Case objControl.GetType.ToString
                        Case "WELMERIA.Web.ServerControls.SHARCDropDownList"
                            If Not objControl.selecteditem Is Nothing Then
                                strFormFieldName = objControl.selecteditem.value
                            Else
                                strFormFieldName = ""
                            End If
                        ' A string column stores S or N and a decimal column stores 1 or 0. Any
                        ' other datatype leaves the value empty, which the save methods write as
                        ' NULL.
                        Case "WELMERIA.Web.ServerControls.SHARCCheckBox"
                            Select Case dtCurrentDatatype
                                Case shDataType.sdtString
                                    If objControl.checked = True Then
                                        strFormFieldName = "S"
                                    Else
                                        strFormFieldName = "N"
                                    End If
                                Case shDataType.sdtDecimal
                                    If objControl.checked = True Then
                                        strFormFieldName = "1"
                                    Else
                                        strFormFieldName = "0"
                                    End If
                            End Select
                        ' No date gives the text NULL. A date gives day/month/year without zero
                        ' padding, for example day 5 of month 3 becomes "5/3/" followed by the
                        ' year.
                        Case "WELMERIA.Web.ServerControls.SHARCCalendar"

                            If objControl.SelectedDate Is Nothing Then
                                strFormFieldName = "NULL"
                            Else
                                strFormFieldName = objControl.SelectedDate.Day & "/" & objControl.SelectedDate.Month & "/" & objControl.SelectedDate.Year
                            End If
                        Case Else
                            strFormFieldName = objControl.text
                    End Select
                    ' Callers that pass a one-element array get new entries from index 1. The
                    ' blank element at index 0 has a Nothing ColumnName, which the load loops
                    ' skip.
                    If p_ObjCollection Is Nothing Then
                        intCount = 0
                    Else
                        intCount = p_ObjCollection.Length
                    End If

                    ' ReDim Preserve copies the whole array each time, so building n entries
                    ' copies the array n times.
                    ReDim Preserve p_ObjCollection(intCount)
                    p_ObjCollection(intCount).ColumnName = strColumnName
                    'CHANGED FOR SIMPLER GRID
                    Select Case LCase(dtCurrentDatatype)
                        ' The control's datatype is lower-cased before it is matched, and a
                        ' datatype matching none of these four leaves the entry's default
                        ' DataType.
                        Case shDataType.sdtString
                            p_ObjCollection(intCount).DataType = shDataType.sdtString
                        Case shDataType.sdtDecimal
                            p_ObjCollection(intCount).DataType = shDataType.sdtDecimal
                        Case shDataType.sdtLong
                            p_ObjCollection(intCount).DataType = shDataType.sdtLong
                        Case shDataType.sdtDate
                            p_ObjCollection(intCount).DataType = shDataType.sdtDate
                    End Select
                    p_ObjCollection(intCount).Value = strFormFieldName
                    p_ObjCollection(intCount).objReference = objControl


                    'For primary key used only in Generating data grid, Query Search Page
                    arrCollection = objControl.GetType.GetMember("QueryComparisionSymbol")
                    ' Optional members are copied only when the control type declares them, so
                    ' plain controls keep the defaults.
                    If arrCollection.Length = 1 Then
                        p_ObjCollection(intCount).ComparisionSymbol = objControl.QueryComparisionSymbol
                    End If

                    arrCollection = objControl.GetType.GetMember("PrimaryKeyColumn")
                    If arrCollection.Length = 1 Then
                        p_ObjCollection(intCount).IsPrimaryKeyColumn = objControl.PrimaryKeyColumn
                    End If
                End If
            End If
        End If
        ' Recursion visits every child whether or not the parent matched, so bound controls nested
        ' in panels or grids are still found.
        If objControl.HasControls = True Then
            objCollection = objControl.controls.getenumerator
            Dim MyCollection As Object
            Do While objCollection.MoveNext
                MyCollection = objCollection.Current
                BuildColumnNameValueCollection(MyCollection, p_ObjCollection, p_TargetTableName, p_CollectionBuildMode, p_OperationGroup)
            Loop
        End If
    End Sub

    ''' <summary>
    ''' Walks the control tree and records one entry per translation key. Labels, buttons, link
    ''' buttons and links give one key each. A data grid gives one key per visible titled column
    ''' plus a delete-caption key and an edit-caption key. Controls with an empty key are skipped,
    ''' except grids.
    ''' </summary>
    Private Sub BuildObjectsToTranslateCollection(ByVal objControl As Object, ByRef p_ObjCollection() As shFieldonPage)
        Dim objCollection As IEnumerator
        Dim strid As String
        Dim dgcolnames As DataGridColumn
        Dim objObjectType As String
        Dim totalfields As Short
        Dim strtranslationkey As String
        If objControl.GetType.ToString = "WELMERIA.Web.ServerControls.SHARCLabel" Or objControl.GetType.ToString = "WELMERIA.Web.ServerControls.SHARCButton" Or objControl.GetType.ToString = "WELMERIA.Web.ServerControls.SHARCDataGrid" Or objControl.GetType.ToString = "WELMERIA.Web.ServerControls.SHARCLinkButton" Or objControl.GetType.ToString = "WELMERIA.Web.ServerControls.SHARCLINK" Then
            objObjectType = objControl.GetType.ToString
            If objObjectType = "WELMERIA.Web.ServerControls.SHARCDataGrid" Then
                ' Grid keys always carry the "Grid:" prefix. TranslateCurrentPage uses it to tell
                ' grid keys from plain ones. Because of the prefix, the non-empty test below is
                ' always true for grids.
                If Left(objControl.translationkey, 5) = "Grid:" Then
                    strtranslationkey = objControl.translationkey
                Else
                    strtranslationkey = "Grid:" & objControl.translationkey
                End If
                If strtranslationkey <> "" Then
                    strid = objControl.ID

                    'the columns below are especially for datagrid for which the text property should be translated
                    totalfields = If(p_ObjCollection Is Nothing, -1, p_ObjCollection.Length - 1)
                    ' For example, grid key Orders with a visible column titled Total gives
                    ' "Grid:Orders:ColumnTitle:Total". After the loop come
                    ' "Grid:Orders:DeleteCaption" and "Grid:Orders:EditCaption", all pointing at
                    ' the grid.
                    For Each dgcolnames In objControl.columns
                        If dgcolnames.Visible = True And dgcolnames.HeaderText <> "" Then
                            If p_ObjCollection Is Nothing Then
                                totalfields = 0
                            Else
                                totalfields = p_ObjCollection.Length
                            End If

                            ReDim Preserve p_ObjCollection(totalfields)
                            p_ObjCollection(totalfields).objReference = objControl
                            p_ObjCollection(totalfields).TranslationKey = strtranslationkey & ":ColumnTitle:" & dgcolnames.HeaderText
                        End If
                    Next
                    ' totalfields ends the loop as the last used index, or as Length-1 when no
                    ' column qualified, so adding 1 always points one past the end.
                    totalfields = totalfields + 1
                    ReDim Preserve p_ObjCollection(totalfields)
                    p_ObjCollection(totalfields).TranslationKey = strtranslationkey & ":DeleteCaption"
                    p_ObjCollection(totalfields).objReference = objControl

                    totalfields = totalfields + 1
                    ReDim Preserve p_ObjCollection(totalfields)
                    p_ObjCollection(totalfields).TranslationKey = strtranslationkey & ":EditCaption"
                    p_ObjCollection(totalfields).objReference = objControl
                End If
            ElseIf objObjectType = "WELMERIA.Web.ServerControls.SHARCLabel" OrElse objObjectType = "WELMERIA.Web.ServerControls.SHARCButton" OrElse objObjectType = "WELMERIA.Web.ServerControls.SHARCLinkButton" OrElse objObjectType = "WELMERIA.Web.ServerControls.SHARCLINK" Then
                ' Only controls with a non-empty key are recorded, and the key is stored exactly
                ' as set on the control.
                strtranslationkey = objControl.translationkey
                If strtranslationkey <> "" Then
                    strid = objControl.ID
                    If p_ObjCollection Is Nothing Then
                        totalfields = 0
                    Else
                        totalfields = p_ObjCollection.Length
                    End If
                    ReDim Preserve p_ObjCollection(totalfields)
                    p_ObjCollection(totalfields).TranslationKey = strtranslationkey
                    p_ObjCollection(totalfields).objReference = objControl
                End If
            End If

        End If
        ' Children are always visited, so translatable controls inside containers and grids are
        ' found.
        If objControl.HasControls = True Then
            objCollection = objControl.controls.getenumerator
            Dim MyCollection As Object
            Do While objCollection.MoveNext
                MyCollection = objCollection.Current
                BuildObjectsToTranslateCollection(MyCollection, p_ObjCollection)
            Loop
        End If
    End Sub

    ''' <summary>
    ''' Loads the record and disables every filled control, so the user sees the row to be deleted
    ''' but cannot edit it.
    ''' </summary>
    Protected Sub LoadDelete_SingleTable(ByVal p_Query As String, ByVal p_TableName As String)
        LoadDataToScreen_FromDatabase(p_Query, p_TableName, True)
    End Sub

    ''' <summary>
    ''' Fills the bound controls from the first row of p_Query. Only Edit and Delete modes do
    ''' anything. Each control reads the reader column named by its FieldName, so the query must
    ''' return a column for every bound control of p_TableName.
    ''' </summary>
    Protected Overridable Sub LoadDataToScreen_FromDatabase(ByVal p_Query As String, ByVal p_TableName As String, Optional ByVal p_DisableControlsAfterDataIsLoaded As Boolean = False)
        Dim totalfields(0) As shFieldonPage
        Dim dtrCurrentForm As OleDbDataReader
        Dim strCurrentDataType As String
        Dim strCurrentForm As String
        Dim strCurrentValue As String
        Dim objCurrentReference As Object
        If Mode = shPageMode.shPageMode_Edit Or Mode = shPageMode.shPageMode_Delete Then
            dtrCurrentForm = sharcExecute(p_Query, enum_SharcExecType.ExecReader)
            ' If the query returns no row the collection keeps only its blank first element, so
            ' the loop below changes no control.
            If dtrCurrentForm.Read() Then BuildColumnNameValueCollection(Me.Page, totalfields, p_TableName, Mode)
            Dim NextFormField As Object
            For Each NextFormField In totalfields
                ' Skips the blank element at index 0 left by the one-element array.
                If Not IsNothing(NextFormField.columnname) Then
                    strCurrentForm = NextFormField.ColumnName
                    strCurrentDataType = NextFormField.datatype
                    strCurrentValue = NextFormField.Value
                    objCurrentReference = NextFormField.objReference
                    ' A DBNull column becomes an empty string before it is shown.
                    If IsDBNull(dtrCurrentForm(strCurrentForm)) Then
                        strCurrentValue = ""
                    Else
                        strCurrentValue = dtrCurrentForm(strCurrentForm)
                    End If
                    If TypeOf (objCurrentReference) Is SHARCTextBox Then
                        Select Case strCurrentDataType
                            Case shDataType.sdtDate
                                ' Date text boxes show the raw column text turned from
                                ' month/day/year to day/month/year by ConvertMMDDYYYYtoDDMMYYYY.
                                objCurrentReference.text = SHARC_AuxillaryFunctions.ConvertMMDDYYYYtoDDMMYYYY(dtrCurrentForm(strCurrentForm).ToString())
                            Case Else
                                objCurrentReference.text = strCurrentValue
                        End Select
                    ElseIf TypeOf (objCurrentReference) Is SHARCDropDownList Then
                        objCurrentReference.selectedvalue = strCurrentValue
                    ElseIf TypeOf (objCurrentReference) Is Calendar Then
                        If strCurrentValue <> "" Then
                            objCurrentReference.SelectedDate = strCurrentValue
                            objCurrentReference.VisibleDate = strCurrentValue
                        End If
                    ElseIf TypeOf (objCurrentReference) Is SHARCCheckBox Then
                        Select Case strCurrentDataType
                            Case shDataType.sdtString
                                ' A string check box is ticked only for S, and a decimal one for 1
                                ' or True. Any other value clears it.
                                If strCurrentValue = "S" Then
                                    objCurrentReference.checked = True
                                Else
                                    objCurrentReference.checked = False
                                End If
                            Case shDataType.sdtDecimal
                                If strCurrentValue = "1" Or strCurrentValue.ToString = "True" Then
                                    objCurrentReference.checked = True
                                Else
                                    objCurrentReference.checked = False
                                End If
                        End Select
                    End If
                    ' Disabling happens per filled control, so controls not bound to p_TableName
                    ' stay enabled.
                    If p_DisableControlsAfterDataIsLoaded = True Then
                        objCurrentReference.enabled = False
                    End If
                End If
            Next
            dtrCurrentForm.Close()
        End If
    End Sub

    ''' <summary>
    ''' Like LoadDataToScreen_FromDatabase, but each value comes from a property of
    ''' p_ObjBusinessClass named "db" plus the column name, read through late binding. For example,
    ''' column CUSTOMER_ID is read from property dbCUSTOMER_ID. MaxValue sentinels of Date, Long and
    ''' Decimal mean no value and leave the control untouched.
    ''' </summary>
    Protected Overridable Sub LoadDataToScreen_FromObject(ByVal p_ObjBusinessClass As Object, ByVal p_TableName As String, Optional ByVal p_DisableControlsAfterDataIsLoaded As Boolean = False, Optional ByVal p_ParentObject As Object = Nothing)
        Dim totalfields(0) As shFieldonPage
        Dim strCurrentDataType As String
        Dim strCurrentForm As String
        Dim objCurrentValue As Object
        Dim objCurrentReference As Object
        If Mode = shPageMode.shPageMode_Edit Or Mode = shPageMode.shPageMode_Delete Then
            If p_ParentObject Is Nothing Then 'Change for Simpler Grid
                BuildColumnNameValueCollection(Me.Page, totalfields, p_TableName, Mode)
            Else
                BuildColumnNameValueCollection(p_ParentObject, totalfields, p_TableName, Mode)
            End If
            Dim NextFormField As Object

            For Each NextFormField In totalfields
                If Not IsNothing(NextFormField.columnname) Then
                    strCurrentForm = NextFormField.ColumnName
                    strCurrentDataType = NextFormField.datatype
                    objCurrentReference = NextFormField.objReference
                    objCurrentValue = CallByName(p_ObjBusinessClass, "db" & strCurrentForm, CallType.Get)
                    ' DateTime values stay as dates so the MaxValue test can compare them.
                    ' Everything else becomes a string, with Nothing and DBNull becoming "".
                    If objCurrentValue Is Nothing OrElse objCurrentValue.GetType.Name.ToLower <> "datetime" Then
                        If IsDBNull(objCurrentValue) Or objCurrentValue Is Nothing Then
                            objCurrentValue = ""
                        Else
                            objCurrentValue = objCurrentValue.ToString()
                        End If
                    End If
                    If TypeOf (objCurrentReference) Is SHARCTextBox Or TypeOf (objCurrentReference) Is SHARCLabel Then
                        Select Case strCurrentDataType
                            Case shDataType.sdtDate
                                ' DateTime.MaxValue marks an unset date, so the box keeps its
                                ' current text.
                                If CDate(objCurrentValue) <> DateTime.MaxValue Then
                                    objCurrentReference.text = SHARC_AuxillaryFunctions.ConvertMMDDYYYYtoDDMMYYYY(objCurrentValue)
                                End If
                            Case shDataType.sdtLong
                                If objCurrentValue <> "" AndAlso objCurrentValue <> Long.MaxValue Then
                                    objCurrentReference.text = objCurrentValue
                                End If
                            Case shDataType.sdtDecimal
                                If objCurrentValue <> "" AndAlso objCurrentValue <> Decimal.MaxValue Then
                                    objCurrentReference.text = objCurrentValue
                                End If
                            Case Else
                                objCurrentReference.text = objCurrentValue
                        End Select

                    ElseIf TypeOf (objCurrentReference) Is SHARCDropDownList Then
                        Select Case strCurrentDataType
                            Case shDataType.sdtString
                                If objCurrentValue <> "" AndAlso objCurrentValue <> "0" Then
                                    ' The selection is cleared before the value is set, so a value
                                    ' the list lacks does not leave an old item selected next to
                                    ' the new one. Values are upper-cased, so list values must be
                                    ' upper case to match. "" and "0" leave the list as it is.
                                    objCurrentReference.selectedindex = -1
                                    objCurrentReference.selectedvalue = objCurrentValue.ToUpper
                                End If
                            Case shDataType.sdtLong
                                If isNumeric(objCurrentValue) AndAlso objCurrentValue <> Long.MaxValue Then
                                    objCurrentReference.selectedindex = -1
                                    objCurrentReference.selectedvalue = objCurrentValue.ToUpper
                                End If
                            Case shDataType.sdtDecimal
                                If isNumeric(objCurrentValue) AndAlso objCurrentValue <> Decimal.MaxValue Then
                                    objCurrentReference.selectedindex = -1
                                    objCurrentReference.selectedvalue = objCurrentValue.ToUpper
                                End If
                        End Select
                    ElseIf TypeOf (objCurrentReference) Is Calendar Then
                        If objCurrentValue <> "" Then
                            objCurrentReference.SelectedDate = objCurrentValue
                            objCurrentReference.VisibleDate = objCurrentValue
                        End If
                    ElseIf TypeOf (objCurrentReference) Is SHARCCheckBox Then
                        Select Case strCurrentDataType
                            Case shDataType.sdtString
                                If objCurrentValue = "S" Then
                                    objCurrentReference.checked = True
                                Else
                                    objCurrentReference.checked = False
                                End If
                            Case shDataType.sdtDecimal
                                If objCurrentValue = "1" Or objCurrentValue.ToString = "True" Then
                                    objCurrentReference.checked = True
                                Else
                                    objCurrentReference.checked = False
                                End If
                        End Select

                    End If
                    If p_DisableControlsAfterDataIsLoaded = True Then
                        objCurrentReference.enabled = False
                    End If
                End If
            Next
        End If
    End Sub


    ''' <summary>
    ''' Same walk as LoadDataToScreen_FromObject, but dates are formatted with the
    ''' DATETIMEFORMATUSED-BusinessToPresentation pattern, and Date.MinValue, not MaxValue, means no
    ''' date. No MaxValue checks are made for numbers.
    ''' </summary>
    Protected Overridable Sub LoadDataToScreen(ByVal p_ObjBusinessClass As Object, ByVal p_TableName As String, Optional ByVal p_DisableControlsAfterDataIsLoaded As Boolean = False, Optional ByVal p_ParentObject As Object = Nothing)
        Dim totalfields(0) As shFieldonPage
        Dim strCurrentDataType As String
        Dim strCurrentForm As String
        Dim objCurrentValue As Object
        Dim objCurrentReference As Object

        Dim DF As System.Globalization.DateTimeFormatInfo

        If Mode = shPageMode.shPageMode_Edit Or Mode = shPageMode.shPageMode_Delete Then
            If p_ParentObject Is Nothing Then 'Change for Simpler Grid
                BuildColumnNameValueCollection(Me.Page, totalfields, p_TableName, Mode)
            Else
                BuildColumnNameValueCollection(p_ParentObject, totalfields, p_TableName, Mode)
            End If
            Dim NextFormField As Object

            For Each NextFormField In totalfields
                If Not IsNothing(NextFormField.columnname) Then
                    strCurrentForm = NextFormField.ColumnName
                    strCurrentDataType = NextFormField.datatype
                    objCurrentReference = NextFormField.objReference
                    objCurrentValue = CallByName(p_ObjBusinessClass, "db" & strCurrentForm, CallType.Get)
                    If strCurrentDataType = shDataType.sdtDate Then
                        ' Nothing, DBNull and Date.MinValue all show as an empty date.
                        If IsDBNull(objCurrentValue) OrElse objCurrentValue Is Nothing OrElse objCurrentValue = Date.MinValue Then
                            objCurrentValue = ""
                        Else
                            DF = New System.Globalization.DateTimeFormatInfo
                            DF.ShortDatePattern = ConfigurationManager.AppSettings("DATETIMEFORMATUSED-BusinessToPresentation")
                            ' Convert.ToString with a DateTimeFormatInfo uses the general "G"
                            ' format: the configured short date, a space, then the time in
                            ' HH:mm:ss. The text-box branch below removes the time with
                            ' removeTimeFromDate.
                            objCurrentValue = Convert.ToString(objCurrentValue, DF)
                        End If
                    Else
                        If IsDBNull(objCurrentValue) Or objCurrentValue Is Nothing Then
                            objCurrentValue = ""
                        Else
                            objCurrentValue = objCurrentValue.ToString()
                        End If
                    End If


                    If TypeOf (objCurrentReference) Is SHARCTextBox Or TypeOf (objCurrentReference) Is SHARCLabel Then
                        Select Case strCurrentDataType
                            Case shDataType.sdtDate
                                objCurrentReference.text = SHARC_AuxillaryFunctions.removeTimeFromDate(objCurrentValue)
                            Case Else
                                objCurrentReference.text = objCurrentValue
                        End Select

                    ElseIf TypeOf (objCurrentReference) Is SHARCDropDownList Then
                        ' "" and "0" leave the drop-down unchanged. Any other value is upper-cased
                        ' and selected after the old selection is cleared.
                        If objCurrentValue <> "" AndAlso objCurrentValue <> "0" Then
                            objCurrentReference.selectedindex = -1
                            objCurrentReference.selectedvalue = objCurrentValue.ToUpper
                        End If
                    ElseIf TypeOf (objCurrentReference) Is Calendar Then
                        If objCurrentValue <> "" Then
                            objCurrentReference.SelectedDate = objCurrentValue
                            objCurrentReference.VisibleDate = objCurrentValue
                        End If
                    ElseIf TypeOf (objCurrentReference) Is SHARCCheckBox Then
                        Select Case strCurrentDataType
                            Case shDataType.sdtString
                                If objCurrentValue = "S" Then
                                    objCurrentReference.checked = True
                                Else
                                    objCurrentReference.checked = False
                                End If
                            Case shDataType.sdtDecimal
                                If objCurrentValue = "1" Or objCurrentValue.ToString = "True" Then
                                    objCurrentReference.checked = True
                                Else
                                    objCurrentReference.checked = False
                                End If
                        End Select
                    End If
                    If p_DisableControlsAfterDataIsLoaded = True Then
                        objCurrentReference.enabled = False
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Replaces control texts with the current language's values. It uses the translation rows
    ''' cached by Page_Init and the keys gathered by BuildObjectsToTranslateCollection. The text for
    ''' language code xx comes from column value_xx, so every language in use needs a matching
    ''' column.
    ''' </summary>
    Private Sub TranslateCurrentPage()
        Dim dsTranslationKeys As DataSet = New DataSet
        Dim drTranslationKeys() As DataRow
        Dim i As Short
        Dim objColReference As DataGrid
        Dim ObjFieldsToTranslate() As shFieldonPage
        ' Needs a language and translation enabled. The DataSet comes from Page_Init of this same
        ' request.
        If LangCode <> "" And shTranslationEnabled Then
            dsTranslationKeys = CContext.Items("dsTranslationKeys")
            'Call the method that creates a collection of objects which should be translated by retrieving the object reference from their translationkeys
            BuildObjectsToTranslateCollection(Me, ObjFieldsToTranslate)
            'Loop through the collection of objects that needed to be translated
            If Not ObjFieldsToTranslate Is Nothing AndAlso Not IsNothing(ObjFieldsToTranslate(0).objReference) Then
                ' The loop runs only when the first key has a control reference, and every entry
                ' is then looked up in the cached rows.
                For i = 0 To ObjFieldsToTranslate.Length - 1
                    ' DataTable.Select filter text: single quotes in the key are doubled so the
                    ' key is read as one string literal. Keys with no row leave their control
                    ' unchanged.
                    drTranslationKeys = dsTranslationKeys.Tables(0).Select("translationkey='" & Replace(ObjFieldsToTranslate(i).TranslationKey, "'", "''") & "'")
                    If drTranslationKeys.Length > 0 Then
                        If Left(ObjFieldsToTranslate(i).TranslationKey, 5) = "Grid:" Then
                            ' The edit caption goes to every EditCommandColumn of the grid, and
                            ' the delete caption to every ButtonColumn whose CommandName is
                            ' Delete.
                            If InStr(ObjFieldsToTranslate(i).TranslationKey, ":EditCaption") > 0 Then
                                objColReference = ObjFieldsToTranslate(i).objReference
                                For Each Col As Object In objColReference.Columns
                                    If Col.GetType.ToString = "System.Web.UI.WebControls.EditCommandColumn" Then
                                        Col.EditText = drTranslationKeys(0)("value_" & LangCode)
                                    End If
                                Next
                            ElseIf InStr(ObjFieldsToTranslate(i).TranslationKey, ":DeleteCaption") > 0 Then
                                objColReference = ObjFieldsToTranslate(i).objReference
                                For Each Col As Object In objColReference.Columns
                                    If Col.GetType.ToString = "System.Web.UI.WebControls.ButtonColumn" Then
                                        If Col.CommandName = "Delete" Then
                                            Col.Text = drTranslationKeys(0)("value_" & LangCode)
                                        End If
                                    End If
                                Next

                            ElseIf InStr(ObjFieldsToTranslate(i).TranslationKey, ":ColumnTitle") > 0 Then
                                objColReference = ObjFieldsToTranslate(i).objReference
                                For Each Col As Object In objColReference.Columns
                                    ' Case-insensitive match of ":ColumnTitle:" plus the current
                                    ' header inside the key, and only the first matching column is
                                    ' renamed. Once renamed, a header no longer matches its old
                                    ' key.
                                    If InStr(UCase(ObjFieldsToTranslate(i).TranslationKey), ":ColumnTitle:" & UCase(Col.HeaderText), CompareMethod.Text) > 0 Then
                                        Col.HeaderText = drTranslationKeys(0)("value_" & LangCode)
                                        Exit For
                                    End If
                                Next
                            End If
                        Else
                            ' For "M:" keys only the text before the first "/" is used. A value
                            ' with no "/" changes nothing.
                            If Left(ObjFieldsToTranslate(i).TranslationKey, 2) = "M:" Then
                                If drTranslationKeys(0)("value_" & LangCode) <> "" Then
                                    If InStr(drTranslationKeys(0)("value_" & LangCode), "/") > 0 Then
                                        ObjFieldsToTranslate(i).objReference.Text = Mid(drTranslationKeys(0)("value_" & LangCode), 1, InStr(drTranslationKeys(0)("value_" & LangCode), "/") - 1)
                                    End If
                                End If
                            Else
                                ' An empty translation shows the key itself, so missing
                                ' translations are visible on the page.
                                If drTranslationKeys(0)("value_" & LangCode).ToString <> "" Then
                                    ObjFieldsToTranslate(i).objReference.Text = drTranslationKeys(0)("value_" & LangCode)
                                Else
                                    ObjFieldsToTranslate(i).objReference.Text = ObjFieldsToTranslate(i).TranslationKey
                                End If

                            End If
                        End If
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Takes the control's key, expected as "M:part1/part2/…", and fetches the matching translated
    ''' value for this page. It returns the term at the position where p_RequiredKey sits in the
    ''' key, comparing without case, and also sets the control's text to it. For example, key
    ''' "M:Yes/No", stored value "T1/T2" and required key "No" give "T2".
    ''' </summary>
    Private Function DecodeMultipleTranslation_Obselete(ByRef ObjControl As Object, ByVal p_RequiredKey As String) As String
        Dim arrTranslationKeys() As String
        Dim i As Short = 0
        Dim arrTranslationTerms() As String
        Dim strTranslationQuery As String
        Dim strCurrentPageFileName As String
        Dim strTranslatedText As String
        Dim retval As String = ""
        If LangCode <> "" Then
            strTranslationQuery = ObjControl.translationkey
            ' Mid from position 3 drops the "M:" prefix, and the part after it is split on "/"
            ' into the key names.
            strTranslationQuery = Mid(strTranslationQuery, 3)
            arrTranslationKeys = Split(strTranslationQuery, "/")

            strCurrentPageFileName = SHARC_AuxillaryFunctions.getTranslationSourcePage(Request.ServerVariables("PATH_INFO"))
            Dim selectquery As String
            selectquery = "select value_" & LangCode & " from sharc_translation where sourcepage='" & strCurrentPageFileName & "' and lower(translationkey)=lower('" & "M:" & strTranslationQuery & "')"
            strTranslatedText = sharcExecute(selectquery, enum_SharcExecType.ExecScalar)

            ' The loop runs over the translated terms, so the stored value needs at least as many
            ' parts as the key up to the required one.
            arrTranslationTerms = Split(strTranslatedText, "/")
            For i = 0 To arrTranslationTerms.Length - 1
                If LCase(p_RequiredKey) = LCase(arrTranslationKeys(i)) Then
                    ObjControl.text = arrTranslationTerms(i)
                    retval = arrTranslationTerms(i)
                    Exit For
                End If
            Next
        End If
        Return retval
    End Function

    ''' <summary>
    ''' In Search mode, empties every text box and clears every drop-down selection among the direct
    ''' children of the page's HtmlForm whose ID contains "_db_". Controls nested deeper in the form
    ''' are not reached.
    ''' </summary>
    Protected Sub LoadQuery()
        If Mode = shPageMode.shPageMode_Search Then
            Dim strFullControlId, strControlIdPurpose, strControlIdFieldName, strCurrentValue As String

            'Note: ControlId will follow <controlpurpose>_db_<databasefieldname>

            Dim objCurrentControl As Control
            Dim intFieldpos As Long
            For Each objCurrentControl In Me.Page.Controls
                If objCurrentControl.GetType.FullName = "System.Web.UI.HtmlControls.HtmlForm" Then
                    For Each objCurrentFormFields As Object In objCurrentControl.Controls
                        ' IDs follow purpose_db_p_field. For example, "q_db_s_NAME" has "_db_" at
                        ' position 2, so position 6 holds the purpose "s" and the field name
                        ' "NAME" starts at position 8.
                        intFieldpos = InStr(1, objCurrentFormFields.ID, "_db_")
                        If intFieldpos > 0 Then 'that is if _db_ value exists
                            intFieldpos += 4
                            strControlIdPurpose = Mid(objCurrentFormFields.ID, intFieldpos, 1)
                            strControlIdFieldName = Mid(objCurrentFormFields.ID, intFieldpos + 2)
                            strFullControlId = objCurrentFormFields.ID
                            strCurrentValue = ""

                            'TEXTBOX CLEARING
                            If TypeOf objCurrentFormFields Is TextBox Then
                                objCurrentFormFields.text = strCurrentValue
                                'DROPDOWN CLEARING
                            ElseIf TypeOf objCurrentFormFields Is DropDownList Then
                                objCurrentFormFields.selectedindex = -1
                            End If
                        End If
                    Next
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' The getter always reads the session, so the value is shared by every page of the session.
    ''' The setter writes both the private field and the session.
    ''' </summary>
    Protected Property LangCode() As String
        Get
            Return (Session.Contents("langcode"))
        End Get
        Set(ByVal Value As String)
            _LangCode = Value
            Session.Contents("langcode") = _LangCode
        End Set
    End Property

    ''' <summary>
    ''' A session value, once set, overrides the DatabaseMode app setting. The getter turns the
    ''' stored "true"/"false" text into a Boolean. The setter first empties the whole session,
    ''' including the cached connection string and login keys, so the next Page_Init rebuilds the
    ''' connection string for the chosen mode.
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
            'first emty out the session object
            Session.Contents.Clear()

            'then build connection string based on value settings
            If Value = True Then
                Session.Contents("DatabaseMode") = "true"
            Else
                Session.Contents("DatabaseMode") = "false"
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as shDevelopmentMode, but the setter keeps the rest of the session. Without a
    ''' session value, only SHARCTranslationEnabled "true", in any case, turns translation on.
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

    ''' <summary>
    ''' Listing page size for this request, set from the session in Page_Init.
    ''' </summary>
    Protected Property shItemsPerPageInListing() As Short
        Get
            Return sshItemsPerPageInListing
        End Get
        Set(ByVal Value As Short)
            sshItemsPerPageInListing = Value
        End Set
    End Property

    'Function to send mail
    Protected Function Send_Mail_Welmeria(ByVal MailFrom As String, ByVal MailTo As String, Optional ByVal MailCC As String = "", Optional ByVal MailBCC As String = "", _
                                       Optional ByVal MailSubject As String = "", Optional ByVal MailBody As String = "", Optional ByVal MailformatType As Boolean = True, _
                                       Optional ByVal AttachedFileCntl As Object = Nothing, _
                                       Optional ByVal MailMsg As Boolean = False, Optional ByVal p_strMessage As String = "") As Object

        ' Sends one message through the configured SMTP server with the configured credentials.
        ' Every file posted with the request is attached. The result is True on success and False
        ' on any exception, and each outcome is shown to the user through a client-side alert.
        Dim MyMail As New MailMessage
        Dim strJscript As String
        Dim FileName As String
        Dim disFileName As String
        Dim AttachmentCollection As New WebControls.ListItemCollection

        Try
            Dim userName As String = ConfigurationManager.AppSettings("SMTP_USER")
            Dim password As String = ConfigurationManager.AppSettings("SMTP_PASSWORD")
            Dim smtpServer As String = ConfigurationManager.AppSettings("smtpserver")
            With MyMail

                ' Each of To, CC and BCC takes one address. A list separated by commas or
                ' semicolons fails in MailAddress and ends in the catch branch.
                .To.Add(New MailAddress(MailTo.Trim))
                .From = New MailAddress(MailFrom)
                If Trim(MailCC) <> "" Then
                    .CC.Add(New MailAddress(MailCC.Trim))
                End If
                If Trim(MailBCC) <> "" Then
                    .Bcc.Add(New MailAddress(MailBCC))
                End If

                .Subject = MailSubject
                .Body = MailBody
                ' MailformatType True means plain text, and False means HTML.
                .IsBodyHtml = IIf(MailformatType, False, True)
                .Priority = MailPriority.Normal

                'multiple attachments
                If Request.Files.Count > 0 Then

                    ' Posted files are saved in a folder named after the session id under the
                    ' mapped mails path, so each session has its own folder.
                    If Not Directory.Exists((Server.MapPath("/frb\mails\") & Session.SessionID)) Then
                        ' Try to create the directory.
                        Directory.CreateDirectory((Server.MapPath("/frb\mails\") & Session.SessionID))
                    End If

                    Dim myFile As HttpPostedFile
                    For i As Short = 0 To Request.Files.Count - 1
                        myFile = Request.Files(i)
                        FileName = myFile.FileName

                        If FileName <> "" Then
                            ' Keeps only the part after the last backslash or slash. For example,
                            ' "C:\docs\a.pdf" becomes "a.pdf". A later file with the same name
                            ' overwrites the earlier one in the folder.
                            disFileName = FileName.Substring(FileName.LastIndexOfAny(New Char() {"\"c, "/"c}) + 1)
                            myFile.SaveAs(Server.MapPath("/frb\mails\") & Session.SessionID & "\" & disFileName)
                            MyMail.Attachments.Add(New Attachment(Server.MapPath("/frb\mails\") & Session.SessionID & "\" & disFileName))
                        End If
                    Next
                End If

                Dim objSmtpClient As SmtpClient

                objSmtpClient = New SmtpClient(smtpServer)
                Dim credentials As New System.Net.NetworkCredential()
                credentials.UserName = userName
                credentials.Password = password


                objSmtpClient.Credentials = credentials
                objSmtpClient.Send(MyMail)


                If p_strMessage = "" Then
                    p_strMessage = "Mail Succeeded"
                End If
                ' MailMsg True suppresses the success alert. Without a message, "Mail Succeeded"
                ' is shown.
                If Not MailMsg Then
                    strJscript = "<script language='javascript'>" & vbCrLf & "window.alert('" & p_strMessage & "')" & vbCrLf & "</script>"
                    Page.ClientScript.RegisterClientScriptBlock(Me.GetType, "onload", strJscript)
                End If
            End With
            Send_Mail_Welmeria = True


        Catch excp As Exception
            ' Single quotes are removed from the error text so it cannot end the JavaScript string
            ' early.
            strJscript = "<script language='javascript'>" & vbCrLf & "window.alert('" & Err.Description.Replace("'", "") & "')" & vbCrLf & "</script>"
            Page.ClientScript.RegisterClientScriptBlock(Me.GetType, "onload", strJscript)
            Send_Mail_Welmeria = False
        Finally
            ' Disposing the message also releases the attachment streams, so the saved files are
            ' no longer held open after the method returns.
            MyMail.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Description of WriteClientScriptToBrowser
    ''' Method Inserts Javascripts to browser 
    ''' The function is added to centralize Inserting Client Script at once.
    ''' Scripts written without the script tags are registered with the tags added by the ClientScriptManager.
    ''' </summary>
    Protected Sub WriteClientScriptToBrowser(ByVal p_Key As String, ByVal p_Script As String)
        ' Any occurrence of "javascript", ignoring case, is taken to mean the script already has
        ' its own script tags. Otherwise tags are added. So "alert('x');" is wrapped, while a bare
        ' script that merely contains the word is registered unwrapped.
        If p_Script.IndexOf("javascript", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Page.ClientScript.RegisterClientScriptBlock(Me.GetType, p_Key, p_Script)
        Else
            Page.ClientScript.RegisterClientScriptBlock(Me.GetType, p_Key, p_Script, True)
        End If

    End Sub

    ''' <summary>
    ''' Same test as WriteClientScriptToBrowser, but the block is registered through ScriptManager,
    ''' so it also reaches the page during partial postbacks.
    ''' </summary>
    Protected Sub WriteClientScriptManagerToBrowser(ByVal p_Key As String, ByVal p_Script As String)
        If p_Script.IndexOf("javascript", StringComparison.OrdinalIgnoreCase) >= 0 Then
            ScriptManager.RegisterClientScriptBlock(Me, Me.GetType, p_Key, p_Script, False)
        Else
            ScriptManager.RegisterClientScriptBlock(Me, Me.GetType, p_Key, p_Script, True)
        End If
    End Sub

    ''' <summary>
    ''' The message is placed between double quotes, so a double quote or line break inside it ends
    ''' the string. Both registration paths use the key "Anything Reg", and a second call with the
    ''' same key in one request is ignored.
    ''' </summary>
    Protected Sub DisplayAlertMessage(ByVal p_strMessage As String, Optional ByVal p_shRegisterJsScript As shRegisterJsScript = shRegisterJsScript.ClientScript)
        ' For example, message Saved becomes alert("Saved"); which has no "javascript", so tags
        ' are added when it is registered.
        p_strMessage = "alert(""" & p_strMessage & """);"
        If p_shRegisterJsScript = shRegisterJsScript.ClientScript Then
            WriteClientScriptToBrowser("Anything Reg", p_strMessage)
        ElseIf p_shRegisterJsScript = shRegisterJsScript.ScriptManager Then
            WriteClientScriptManagerToBrowser("Anything Reg", p_strMessage)
        End If
    End Sub

    ''' <summary>
    ''' Shows an alert and then sends the browser to p_URl. The message and URL go between single
    ''' quotes without escaping, so neither may contain a quote.
    ''' </summary>
    Protected Sub DisplayReturnAlertMessage(ByVal p_strMessage As String, ByVal p_URl As String)
        Dim lstrJSCode As String

        lstrJSCode = "<script language=JavaScript>"
        lstrJSCode += "alert('" & p_strMessage & "');" & vbCr
        lstrJSCode += "window.location.href = '" & p_URl & "';" & vbCr
        ' The closing tag is built from three pieces, and the tag text contains "JavaScript", so
        ' WriteClientScriptToBrowser registers it unwrapped.
        lstrJSCode += "<"
        lstrJSCode += "/"
        lstrJSCode += "script>"

        WriteClientScriptToBrowser("clientScript Reg", lstrJSCode)
    End Sub

    ''' <summary>
    ''' Opens p_URl in a new 100 by 100 window with location bar, status bar and scrollbars. It
    ''' shares the key "clientScript Reg" with DisplayReturnAlertMessage, so only the first of them
    ''' registered in a request is emitted.
    ''' </summary>
    Protected Sub OpenPopupWindows(ByVal p_URl As String)
        Dim lstrJSCode As String

        lstrJSCode = "<script language=JavaScript>"
        lstrJSCode += "window.open('" & p_URl & "',"
        lstrJSCode += "'_blank','location=1,status=1,scrollbars=1,width=100,height=100'"
        lstrJSCode += ");"
        lstrJSCode += "</script>"
        WriteClientScriptToBrowser("clientScript Reg", lstrJSCode)
    End Sub

    ''' <summary>
    ''' Appends ".aspx" and lets ApplyAppPathModifier add the session id to the path when cookieless
    ''' sessions are on.
    ''' </summary>
    Public Shared Function RedirectUrl(ByVal p_Response As HttpResponse, ByVal p_MasterPage As String) As String
        Return p_Response.ApplyAppPathModifier(p_MasterPage & ".aspx")
    End Function

    ''' <summary>
    ''' Creating the data layer here means Page_Init normally finds it set and only opens the
    ''' connection.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        DataLayer = New OleDBDataLayer
    End Sub

    ''' <summary>
    ''' ASP.NET session keys ignore case, so "bo_User_Id" and "bo_user_id" name the same entry. True
    ''' only when it is present and not empty.
    ''' </summary>
    Protected ReadOnly Property ValidSession() As Boolean
        Get
            If (Not Session("bo_User_Id") Is Nothing) Then
                If (Session("bo_user_id").ToString() <> "") Then
                    Return True
                End If
            End If
            Return (False)
        End Get
    End Property
    'this method used to validate Numeric value
    Public Function isNumeric(ByVal strString As String) As Boolean
        Dim strNumericValue As Double
        ' Parses with invariant culture and Float style: surrounding spaces, a sign, a decimal
        ' point and an exponent are accepted, thousands separators are not. For example, "1.5e3"
        ' is True and "1,5" is False. Calls to isNumeric inside this class resolve to this member.
        Return Double.TryParse(strString, Globalization.NumberStyles.Float, Globalization.NumberFormatInfo.InvariantInfo, strNumericValue)
    End Function
    'For Parsing String with single quotes
    Public Function ReplaceSingleQuotesToDouble(ByVal strString As String) As String
        ' Doubles each single quote so the text can sit inside a SQL string literal, for example
        ' O'Neil becomes O''Neil.
        Return strString.Replace("'", "''")
    End Function
    'Formats a numeric value as an invariant SQL number literal
    Private Function FormatSqlNumber(ByVal p_Value As Object) As String
        Dim decValue As Decimal
        ' Round-trips the value through Decimal in invariant culture, so only a plain number
        ' reaches the SQL text. For example, "12.50" stays "12.50", "1e2" becomes "100", and
        ' "1,000" or "abc" throws FormatException.
        If Not Decimal.TryParse(Convert.ToString(p_Value, Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Float, Globalization.NumberFormatInfo.InvariantInfo, decValue) Then
            Throw New FormatException("Invalid numeric value.")
        End If
        Return decValue.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function
    'To ckeck the Duplication
    Public Function Duplicationcheck(ByVal strTablename As String, ByVal strPrimaryid As String, ByVal strPrimaryValue As String, ByVal strUniqueField As String, ByVal strFieldValue As String) As Integer
        Dim strDuplicateCheckSql As String
        ' Counts rows that have the same unique value but a different key. The key value is placed
        ' without quotes, so it must be numeric. For example, with key 5 and name North, the
        ' result is the number of other rows named North; 0 means no duplicate.
        strDuplicateCheckSql = " SELECT count(*) from " & strTablename & " where " & strPrimaryid & "<>" & strPrimaryValue & " and " & strUniqueField & "='" & Replace(strFieldValue, "'", "''") & "'"
        Return (sharcExecute(strDuplicateCheckSql, enum_SharcExecType.ExecScalar))
    End Function
    ''' <summary>
    ''' Description of BuildURLWithQueryString
    ''' Method forms the parameterised Query string,attaches the query string to baseurl
    ''' </summary>
    ''' <param name="baseUrl"></param>
    ''' <param name="args"></param>
    ''' <returns></returns>
    Public Function BuildUrlWithQueryString(ByVal baseUrl As String, ByVal ParamArray args As String()) As String
        Dim i As Integer
        Dim paramsString As String = ""

        ' Arguments come in name,value pairs, so there must be an even count. Both parts are
        ' URL-encoded, so a space becomes "+". For example, ("p.aspx","mode","2","id","a b") gives
        ' "p.aspx?mode=2&id=a+b". With no pairs the result still ends in "?".
        For i = 0 To args.Length - 1 Step +2
            If paramsString.Length > 0 Then
                paramsString += "&"
            End If
            paramsString += HttpUtility.UrlEncode(args(i)) + "=" + HttpUtility.UrlEncode(args(i + 1))
        Next
        Return baseUrl + "?" + paramsString
    End Function
    Public Function DuplicationcheckCompany(ByVal strTablename As String, ByVal strPrimaryid As String, ByVal strPrimaryValue As String, ByVal strUniqueField As String, ByVal strFieldValue As String, ByVal strGroupId As String) As Integer
        'Code to be used incase of Company_Master_info table
        Dim strDuplicateCheckSql As String
        ' Same count as Duplicationcheck, also limited to one GroupId, which is placed without
        ' quotes and must be numeric.
        strDuplicateCheckSql = " SELECT count(*) from " & strTablename & " where " & strPrimaryid & "<>" & strPrimaryValue & " and " & strUniqueField & "='" & Replace(strFieldValue, "'", "''") & "' and GroupId=" & strGroupId
        Return (sharcExecute(strDuplicateCheckSql, enum_SharcExecType.ExecScalar))
    End Function
    'to focus a control
    Public Sub SetControlFocus(ByVal p_ElementId As String)
        ' Startup scripts run after the form is rendered, so the element exists when focus() is
        ' called. The fixed key lets only the first call in a request take effect.
        Page.ClientScript.RegisterStartupScript(Me.GetType, _
                    "SetFocus", _
                    "<script language='javascript'>document.getElementById('" & _
                      p_ElementId & "').focus();</script>")
    End Sub
    Protected Overridable Sub FillDataGrid(ByVal dgrGrid As DataGrid)
        Dim dsdata As DataSet
        ' TOP 10 without ORDER BY leaves the choice of rows to the database.
        dsdata = sharcExecute("Select top 10 * From " & BaseTableName, enum_SharcExecType.ExecDataSet)
        dgrGrid.DataSource = dsdata.Tables(0).DefaultView
        dgrGrid.DataBind()
    End Sub
    ''' <summary>
    '''  Method to avoid caching on the page
    ''' </summary>
    Public Sub SetNoCacheForSharcPage()
        ' Tells the browser and proxies not to cache the response and not to keep it in history.
        Response.Cache.SetCacheability(HttpCacheability.NoCache)
        Response.Cache.SetAllowResponseInBrowserHistory(False)
    End Sub
    ''' <summary>
    ''' Transfers the session from the aspx pages to the asp pages
    ''' </summary>
    ''' <param name="p_url"></param>
    ''' <remarks></remarks>
    Public Sub TransferSessionFromAspx2Asp(ByVal p_url As String)
        ' Hands the session over to SessionTransfer.aspx, passing direction 2asp and the encoded
        ' target URL. Page_Load exempts that page from the login check.
        Response.Redirect("SessionTransfer.aspx?dir=2asp&url=" & HttpUtility.UrlEncode(p_url))
    End Sub
    ''' <summary>
    ''' Searches the control tree for the first bound control whose FieldName equals p_Fieldname,
    ''' ignoring case. It stores that control's foreign-key names in the lstrFK fields and the
    ''' related display text in strFieldName. Matching is by field name alone.
    ''' </summary>
    Public Sub SetBO(ByVal objControl As Object, ByVal p_TargetTableName As String, ByVal p_Fieldname As String)
        Dim objCollection As IEnumerator
        Dim objObjectType As String
        Dim dtCurrentDatatype As String
        Dim strColumnName As String
        Dim arrCollection As Array
        Dim objFromControl As Object
        Dim strAssociatedLabelName As String = ""

        ' While ValueFetched is True the call returns at once, and this includes a True left over
        ' from an earlier search.
        If ValueFetched = True Then
            Exit Sub
        End If

        objObjectType = objControl.GetType.ToString


        If Left(objObjectType, 33) = "WELMERIA.Web.ServerControls.SHARC" Or objObjectType = "System.Web.UI.WebControls.DataGridItem" Then
            arrCollection = objControl.GetType.GetMember("FieldName")
            If arrCollection.Length = 1 Then

                'assign the form field name, datatype, its operation group and table to local variables
                dtCurrentDatatype = objControl.datatype
                strColumnName = Trim(objControl.FieldName)

                Dim strTableName As String = objControl.TableName
                Dim strOperationGroup As String = objControl.OperationGroup.ToString

                If UCase(strColumnName) = UCase(p_Fieldname) Then
                    Select Case objControl.GetType.ToString
                        Case "WELMERIA.Web.ServerControls.SHARCDropDownList"
                            lstrAssociateLableName = objControl.AssociatedLabel
                            lstrFKTableName = objControl.FKTableName
                            lstrFKIdFieldName = objControl.FKIdFieldName
                            lstrFKDescriptionFieldName = objControl.FKDescriptionFieldName
                            ' For a drop-down, the text comes from the label named in
                            ' AssociatedLabel, found by FindControl at page level.
                            objFromControl = Me.Page.FindControl(lstrAssociateLableName)
                            ValueFetched = True
                            strFieldName = objFromControl.Text
                            Exit Sub
                        Case "WELMERIA.Web.ServerControls.SHARCCheckBox"
                            ' A check box gives its own Text and also sets ValueChecked.
                            strFieldName = objControl.Text
                            ValueFetched = True
                            ValueChecked = True
                            Exit Sub
                        Case "WELMERIA.Web.ServerControls.SHARCTextBox"
                            strAssociatedLabelName = objControl.AssociatedLabel
                            lstrFKTableName = objControl.FKTableName
                            lstrFKIdFieldName = objControl.FKIdFieldName
                            lstrFKDescriptionFieldName = objControl.FKDescriptionFieldName
                            ' A text box counts as a match only when it names an associated label.
                            ' Otherwise the search goes on into its children and beyond.
                            If strAssociatedLabelName.Trim <> "" Then
                                objFromControl = Me.Page.FindControl(strAssociatedLabelName)
                                ValueFetched = True
                                strFieldName = objFromControl.Text
                                Exit Sub
                            End If
                    End Select
                End If

            End If
        End If
        If objControl.HasControls = True Then
            objCollection = objControl.controls.getenumerator
            Dim MyCollection As Object
            Do While objCollection.MoveNext
                MyCollection = objCollection.Current
                ' A child that found the field sets the flag. The next step of this loop clears it
                ' and stops only this level. An ancestor two or more levels up sees the flag
                ' cleared and keeps walking its other children.
                If ValueFetched = True Then
                    ValueFetched = False
                    Exit Do
                Else
                    SetBO(MyCollection, p_TargetTableName, p_Fieldname)
                End If
            Loop

        End If
    End Sub

    ''' <summary>
    ''' Sets Enabled to bEnable on every bound drop-down, check box, calendar and text box in the
    ''' subtree. Table name and operation group do not restrict it.
    ''' </summary>
    Public Sub SetEnablePresentationLayer(ByVal objControl As Object, ByVal p_TargetTableName As String, ByVal bEnable As Boolean)
        Dim objCollection As IEnumerator
        Dim objObjectType As String
        Dim dtCurrentDatatype As String
        Dim strColumnName As String
        Dim arrCollection As Array
        objObjectType = objControl.GetType.ToString
        If Left(objObjectType, 33) = "WELMERIA.Web.ServerControls.SHARC" Or objObjectType = "System.Web.UI.WebControls.DataGridItem" Then
            arrCollection = objControl.GetType.GetMember("FieldName")
            If arrCollection.Length = 1 Then

                'assign the form field name, datatype, its operation group and table to local variables
                dtCurrentDatatype = objControl.datatype
                strColumnName = Trim(objControl.FieldName)

                Dim strTableName As String = objControl.TableName
                Dim strOperationGroup As String = objControl.OperationGroup.ToString
                Select Case objObjectType
                    Case "WELMERIA.Web.ServerControls.SHARCDropDownList"
                        objControl.enabled = bEnable
                    Case "WELMERIA.Web.ServerControls.SHARCCheckBox"
                        objControl.enabled = bEnable
                    Case "WELMERIA.Web.ServerControls.SHARCCalendar"
                        objControl.enabled = bEnable
                    Case "WELMERIA.Web.ServerControls.SHARCTextBox"
                        objControl.enabled = bEnable
                End Select
            End If
        End If
        If objControl.HasControls = True Then
            objCollection = objControl.controls.getenumerator
            Dim MyCollection As Object
            Do While objCollection.MoveNext
                MyCollection = objCollection.Current
                SetEnablePresentationLayer(MyCollection, p_TargetTableName, bEnable)
            Loop
        End If
    End Sub

    ''' <summary>
    ''' Disables every bound drop-down, check box, calendar and text box in the subtree.
    ''' </summary>
    Public Sub SetDisabledPresentationLayer(ByVal objControl As Object, ByVal p_TargetTableName As String)
        Dim objCollection As IEnumerator
        Dim objObjectType As String
        Dim dtCurrentDatatype As String
        Dim strColumnName As String
        Dim arrCollection As Array
        objObjectType = objControl.GetType.ToString

        If Left(objObjectType, 33) = "WELMERIA.Web.ServerControls.SHARC" Or objObjectType = "System.Web.UI.WebControls.DataGridItem" Then
            arrCollection = objControl.GetType.GetMember("FieldName")
            If arrCollection.Length = 1 Then

                'assign the form field name, datatype, its operation group and table to local variables
                dtCurrentDatatype = objControl.datatype
                strColumnName = Trim(objControl.FieldName)

                Dim strTableName As String = objControl.TableName
                Dim strOperationGroup As String = objControl.OperationGroup.ToString
                Select Case objObjectType
                    Case "WELMERIA.Web.ServerControls.SHARCDropDownList"
                        objControl.enabled = False
                    Case "WELMERIA.Web.ServerControls.SHARCCheckBox"
                        objControl.enabled = False
                    Case "WELMERIA.Web.ServerControls.SHARCCalendar"
                        objControl.enabled = False
                    Case "WELMERIA.Web.ServerControls.SHARCTextBox"
                        ' Multi-line text boxes become read-only instead of disabled, so their
                        ' text can still be scrolled and is still posted back, which browsers do
                        ' not do for disabled fields.
                        If objControl.textmode = TextBoxMode.MultiLine Then
                            objControl.readonly = True
                        Else
                            objControl.enabled = False
                        End If

                End Select
            End If
        End If

        If objControl.HasControls = True Then
            objCollection = objControl.controls.getenumerator
            Dim MyCollection As Object
            Do While objCollection.MoveNext
                MyCollection = objCollection.Current
                SetDisabledPresentationLayer(MyCollection, p_TargetTableName)
            Loop
        End If
    End Sub

    ''' <summary>
    ''' Inserts one activity row with the client IP, request path, user agent and a detail text. The
    ''' user id column is written only when p_UserId is not 0. The log table name is placed in the
    ''' SQL as given.
    ''' </summary>
    Public Sub LogActivityToDB(ByVal p_MenuName As String, ByVal p_ScreenName As String, ByVal p_TabName As String, ByVal p_Content As String, ByVal p_Type As String, ByVal p_UserId As Long, Optional ByVal p_LogTableName As String = "star_log_activity")
        Dim strIp As String
        Dim strLogDetail As String
        Dim strUrl As String
        Dim strUserAgent As String
        Dim strQuery As String

        ' The five parts are joined with no separator. For example, "Menu", "Screen", "Tab", "x"
        ' and "View" give "MenuScreenTabxView".
        strLogDetail = p_MenuName + p_ScreenName + p_TabName + p_Content + p_Type
        strIp = Request.ServerVariables("REMOTE_ADDR")
        strUrl = Request.ServerVariables("PATH_INFO")
        strUserAgent = Request.ServerVariables("HTTP_USER_AGENT")
        If p_UserId = 0 Then
            strQuery = String.Format("INSERT INTO {4} (Ip,url,logdetail,os) VALUES('{0}','{1}','{2}','{3}')", Replace(strIp, "'", "''"), Replace(strUrl, "'", "''"), Replace(strLogDetail, "'", "''"), Replace(strUserAgent, "'", "''"), p_LogTableName)
        Else
            strQuery = String.Format("INSERT INTO {5} (userId,Ip,url,logdetail,os) VALUES({0},'{1}','{2}','{3}','{4}')", p_UserId, Replace(strIp, "'", "''"), Replace(strUrl, "'", "''"), Replace(strLogDetail, "'", "''"), Replace(strUserAgent, "'", "''"), p_LogTableName)
        End If
        DataLayer.sharcExecute(strQuery, enum_SharcExecType.ExecNonQuery)
    End Sub

    ''' <summary>
    ''' Same as LogActivityToDB, but it writes to Fin_Activity_Log, and Company_Id is stored only
    ''' together with a non-zero user id.
    ''' </summary>
    Public Sub LogActivityToDBWithCompanyId(ByVal p_MenuName As String, ByVal p_ScreenName As String, ByVal p_TabName As String, ByVal p_Content As String, ByVal p_Type As String, ByVal p_UserId As Long, ByVal p_CompanyId As Long)
        Dim strIp As String
        Dim strLogDetail As String
        Dim strUrl As String
        Dim strUserAgent As String
        Dim strQuery As String

        strLogDetail = p_MenuName + p_ScreenName + p_TabName + p_Content + p_Type
        strIp = Request.ServerVariables("REMOTE_ADDR")
        strUrl = Request.ServerVariables("PATH_INFO")
        strUserAgent = Request.ServerVariables("HTTP_USER_AGENT")
        If p_UserId = 0 Then
            strQuery = String.Format("insert into Fin_Activity_Log(Ip,url,logdetail,os) values('{0}','{1}','{2}','{3}')", Replace(strIp, "'", "''"), Replace(strUrl, "'", "''"), Replace(strLogDetail, "'", "''"), Replace(strUserAgent, "'", "''"))
        Else
            strQuery = String.Format("insert into Fin_Activity_Log(userId,Ip,url,logdetail,os, Company_Id) values({0},'{1}','{2}','{3}','{4}',{5})", p_UserId, Replace(strIp, "'", "''"), Replace(strUrl, "'", "''"), Replace(strLogDetail, "'", "''"), Replace(strUserAgent, "'", "''"), p_CompanyId)
        End If
        DataLayer.sharcExecute(strQuery, enum_SharcExecType.ExecNonQuery)
    End Sub

    ''' <summary>
    ''' Builds a WHERE fragment from filter controls. Conditions of one filter group are joined with
    ''' OR inside parentheses, and groups are joined with AND. For example, two name conditions in
    ''' one group and a code condition in another give "(A OR B) and (C)". Hashtable order is not
    ''' fixed, so the groups may appear in any order.
    ''' </summary>
    Public Function BuildWhereCondtionFromFilterForm(ByVal frmControl As Object, ByVal p_FilterText As String) As StringBuilder
        Dim hstQuery As New Hashtable
        Dim Query As StringBuilder = New StringBuilder
        BuildFilterString(frmControl, hstQuery, p_FilterText)
        Dim strQueryColl As String
        For Each strQueryColl In hstQuery.Values
            If Query.Length = 0 Then
                Query.Append("(" & strQueryColl & ")")
            Else
                Query.Append(" and (" & strQueryColl & ")")
            End If
        Next
        Return Query
    End Function
    ''' <summary>
    ''' Recursively adds one condition per filled filter control to the Hashtable, keyed by
    ''' filterGroupName. Controls of a group already present are added with OR.
    ''' </summary>
    Public Sub BuildFilterString(ByVal objControl As Object, ByRef hstQuery As Hashtable, ByVal p_FilterText As String)
        Dim objCollection As IEnumerator
        Dim objObjectType As String
        Dim dtCurrentDatatype As String
        Dim strColumnName As String
        Dim strTableName As String
        Dim strGroupName As String
        Dim arrCollection As Array
        Dim chkcurrentquery As String
        objObjectType = objControl.GetType.ToString
        If Left(objObjectType, 33) = "WELMERIA.Web.ServerControls.SHARC" Or objObjectType = "System.Web.UI.WebControls.DataGridItem" Then
            arrCollection = objControl.GetType.GetMember("FieldName")
            If arrCollection.Length = 1 Then
                'assign the form field name, datatype, its operation group and table to local variables
                dtCurrentDatatype = objControl.datatype
                strColumnName = Trim(objControl.FieldName)
                strTableName = objControl.TableName
                If strColumnName.Trim <> "" Then
                    strGroupName = objControl.filterGroupName
                    ' Without a table name, only a ticked check box or radio button adds a
                    ' condition. Its text keeps the literal placeholders {0} and {1}, which this
                    ' method does not fill.
                    If strGroupName <> "" AndAlso strColumnName <> "" AndAlso strTableName = "" Then
                        Dim firstpart As String
                        If (TypeOf objControl Is WELMERIA.Web.ServerControls.SHARCCheckBox OrElse TypeOf objControl Is WELMERIA.Web.ServerControls.SHARCRadioButton) AndAlso objControl.Checked = True Then
                            ' For a column such as "A.B", "A." is kept as the prefix and B as the
                            ' column. A column without a dot gets the "{0}." prefix.
                            If strColumnName.IndexOf(".") > -1 Then
                                firstpart = strColumnName.Substring(0, strColumnName.IndexOf(".")) + "."
                                strColumnName = strColumnName.Substring(strColumnName.IndexOf(".") + 1)
                            Else
                                firstpart = "{0}."
                            End If
                            If Not hstQuery.ContainsKey(strGroupName) Then
                                hstQuery.Add(strGroupName, firstpart & strColumnName & " like '%{1}%'")
                            Else
                                hstQuery(strGroupName) = hstQuery(strGroupName) & " OR " & firstpart & strColumnName & " like '%{1}%'"
                            End If
                        End If
                    ElseIf strGroupName <> "" AndAlso strColumnName <> "" AndAlso strTableName <> "" Then
                        ' With a table name, the control's value gives the comparison and is
                        ' appended to Table.Column. An empty comparison adds nothing.
                        chkcurrentquery = GetControlValue(objControl, p_FilterText)
                        If chkcurrentquery <> "" Then
                            If Not hstQuery.ContainsKey(strGroupName) Then
                                hstQuery.Add(strGroupName, strTableName & "." & strColumnName & chkcurrentquery)
                            Else
                                hstQuery(strGroupName) = hstQuery(strGroupName) & " OR " & strTableName & "." & strColumnName & chkcurrentquery
                            End If
                        End If
                    End If
                End If
            End If
        End If
        If objControl.HasControls = True Then
            objCollection = objControl.controls.getenumerator
            Dim MyCollection As Object
            Do While objCollection.MoveNext
                MyCollection = objCollection.Current
                BuildFilterString(MyCollection, hstQuery, p_FilterText)
            Loop
        End If
    End Sub
    ''' <summary>
    ''' Turns a filter control's state into an SQL comparison starting with an operator. Numeric
    ''' types give " = n" and string types give " like '%text%'". Unticked or empty controls, and
    ''' data types other than integer, long, decimal and string, give "".
    ''' </summary>
    Private Function GetControlValue(ByVal frmControl As Object, ByVal p_FilterText As String) As String
        Dim currentdatatype As String = frmControl.datatype
        If TypeOf frmControl Is WELMERIA.Web.ServerControls.SHARCCheckBox Then
            If frmControl.Checked = True Then
                ' A grouping-column check box matches the free filter text instead of its own
                ' state.
                If frmControl.IsGroupingColumn = False Then
                    Select Case currentdatatype
                        Case shDataType.sdtInteger, shDataType.sdtLong, shDataType.sdtDecimal
                            ' This branch runs only for a ticked box, so numeric columns get " =
                            ' 1" and string columns get " like '%1%'".
                            Return " = " & IIf(frmControl.checked = True, 1, 0)
                        Case shDataType.sdtString
                            Return " like '%" & IIf(frmControl.checked = True, 1, 0) & "%'"
                    End Select
                Else
                    Return " like '%" & Replace(p_FilterText, "'", "''") & "%'"
                End If
            Else
                Return ""
            End If
        ElseIf TypeOf frmControl Is WELMERIA.Web.ServerControls.SHARCDropDownList Then
            If Not frmControl.SelectedValue Is Nothing AndAlso frmControl.SelectedValue.ToString <> "" Then
                Select Case currentdatatype
                    Case shDataType.sdtInteger, shDataType.sdtLong, shDataType.sdtDecimal
                        ' Numeric selections pass through FormatSqlNumber, so a value that is not
                        ' a number throws instead of reaching the SQL.
                        Return " = " & FormatSqlNumber(frmControl.SelectedValue.ToString)
                    Case shDataType.sdtString
                        Return " like '%" & Replace(frmControl.SelectedValue.ToString, "'", "''") & "%'"
                End Select
            Else
                Return ""
            End If
        ElseIf TypeOf frmControl Is WELMERIA.Web.ServerControls.SHARCRadioButton Then
            If frmControl.Checked = True Then
                Select Case currentdatatype
                    Case shDataType.sdtInteger, shDataType.sdtLong, shDataType.sdtDecimal
                        Return " = " & IIf(frmControl.checked = True, 1, 0)
                    Case shDataType.sdtString
                        Return " like '%" & IIf(frmControl.checked = True, 1, 0) & "%'"
                End Select
            Else
                Return ""
            End If
        ElseIf frmControl.Text <> "" Then
            Select Case currentdatatype
                Case shDataType.sdtInteger, shDataType.sdtLong, shDataType.sdtDecimal
                    Return " = " & FormatSqlNumber(frmControl.Text)
                Case shDataType.sdtString
                    Return " like '%" & Replace(frmControl.Text, "'", "''") & "%'"
            End Select
        Else
            Return ""
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Picks the validation by country id: Portugal needs more than 7 characters and a passing
    ''' PTNifValidation, and Spain uses ESNIFValidation. Every other country id returns True without
    ''' any check.
    ''' </summary>
    Public Function NifValidation(ByVal pNif As String, ByVal pCountryId As Integer) As Boolean
        Select Case pCountryId
            Case NifCountries.Portugal
                If pNif.Length > 7 Then
                    Return (PTNifValidation(pNif))
                Else
                    Return False
                End If
            Case NifCountries.Spain
                Return (ESNIFValidation(pNif))
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Weights the first eight digits by 9 down to 2, then compares 11 minus the sum mod 11 (with
    ''' 10 and 11 turned into 0) against the last character. For example, "123456789" sums to 156,
    ''' 156 mod 11 is 2, 11-2 is 9, and the last digit is 9, so it is True.
    ''' </summary>
    Public Function PTNifValidation(ByVal pNif As String) As Boolean
        Try
            If isNumeric(pNif) Then
                Dim contador As Integer
                Dim sum As Integer = 0
                Dim multiplicadores() As Integer = {9, 8, 7, 6, 5, 4, 3, 2}
                ' Only the first eight characters are weighted, and the check uses the last
                ' character whatever the length.
                For contador = 0 To 7
                    sum += CInt(pNif.Substring(contador, 1)) * multiplicadores(contador)
                Next
                sum = 11 - sum Mod 11
                If sum > 9 Then
                    sum = 0
                End If
                If sum = CInt(pNif.Substring(pNif.Length - 1, 1)) Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch
            ' Input that passes isNumeric but is not all digits, such as "1.5e3", makes CInt fail
            ' on a character, and any such exception returns False.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Accepts exactly nine letters or digits whose first character is one of the allowed letters,
    ''' in either case. Characters at indexes 1, 3, 5 and 7 go through the impar table, those at 2,
    ''' 4 and 6 are added as they are, and the result is compared with the digit at index 8.
    ''' </summary>
    Public Function ESNIFValidation(ByVal pNIF As String) As Boolean
        Dim sumimpares As Integer
        Try
            Dim impar() As Integer = {0, 2, 4, 6, 8, 1, 3, 5, 7, 9}
            Dim NIF_Uppercase As String = pNIF.ToUpper
            Dim c As Integer = 2
            ' Rejects anything but nine letters or digits. The next test looks only at the first
            ' character.
            If Not Regex.IsMatch(NIF_Uppercase, "^[A-Za-z0-9]{9}$") Then
                Return False
            ElseIf Not Regex.IsMatch(NIF_Uppercase, "^[ABCDEFGHKLMNPQS]") Then
                Return False
            Else

                ' With c at 2, 4 and 6, index c-1 is read through impar and index c is added raw.
                ' So indexes 1 to 6 are summed, and the first character is never part of the sum.
                While c <= 6
                    sumimpares += impar(CInt(pNIF.Substring(c - 1, 1)))
                    sumimpares += CInt(pNIF.Substring(c, 1))
                    c += 2
                End While
                sumimpares += impar(CInt(pNIF.Substring(7, 1)))
                ' Ten minus the last digit of the sum, with 10 turned into 0. For example,
                ' "A12345670" sums 2+2+6+4+5+6+5 = 30, which gives 0 and matches the last digit,
                ' so it is True.
                sumimpares = 10 - sumimpares Mod 10
                If sumimpares = 10 Then
                    sumimpares = 0
                End If
                If sumimpares = CInt(pNIF.Substring(8, 1)) Then
                    Return True
                Else
                    Return False
                End If

            End If
        Catch
            ' A letter in any summed position or in the last position makes CInt throw, which
            ' returns False here.
            Return False
        End Try

    End Function

End Class
