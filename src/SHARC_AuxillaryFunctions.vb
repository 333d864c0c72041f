' Holds shared SQL text, string-based date reshaping, URL trimming, hard-coded caption
' translations and language selection, plus two page bases derived from SHARC_Page. The date
' helpers use the first separator found among slash, dash and dot. They split on its first two
' occurrences and rebuild the string without checking that it is a real date. Listing pages build
' on CurrentQuery or a full query, and BindTableData appends a where clause, runs it through
' sharcExecute and then data-binds the whole page. Edit pages in edit mode inject a client
' confirmation script unless DeleteConfirmation is turned off before Load.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports WELMERIA.Web.Structures
Imports WELMERIA.Web.Structures.WELMERIAStructures
Public Module SHARC_AuxillaryFunctions

    ''' <summary>
    ''' The CASE maps role codes A, S and C to display names in a Designation column; any other code
    ''' gets a NULL Designation because the CASE has no ELSE.
    ''' </summary>
    Public BasicQuery_Users As String = "select *, case Role  when 'A' then 'Administrator' when 'S' then 'SurveyAdministrator' when 'C' then 'Contestor' end as Designation from [User]"
    Public BasicQuery_Survey As String = " select * from viewsurveylist"
    Public BasicQuery_LibraryMessages As String = "select * from LangauageMessages"

    Public TableName_Users As String = "[User]"
    Public IdField_Users As String = "User_ID"

    ''' <summary>
    ''' Kept as text and converted with CType in GetformattedURLPATH; it is the number of trailing
    ''' path segments kept, so it must parse as an integer.
    ''' </summary>
    Public Trans_GETURLPATH_level As String = "2"

    ''' <summary>
    ''' Swaps the first two fields and keeps the input's own separator, with no padding and no
    ''' empty-input guard. Example: "ab/cd/efgh" gives Index1=3 and Index2=6, and returns
    ''' "cd/ab/efgh". Anything after the year, such as a time, stays attached because the last Mid
    ''' reads to the end.
    ''' </summary>
    Function ConvertDDMMYYYYtoMMDDYYYY(ByVal p_ddmmyyyy As String) As String
        Dim Mm As String
        Dim Index1 As Int16
        Dim Dd As String
        Dim Index2 As Int16

        Dim DateSeperator As String = ""
        If InStr(p_ddmmyyyy, "/") > 0 Then
            DateSeperator = "/"
        ElseIf InStr(p_ddmmyyyy, "-") > 0 Then
            DateSeperator = "-"
        ElseIf InStr(p_ddmmyyyy, ".") > 0 Then
            DateSeperator = "."
        End If

        Index1 = InStr(p_ddmmyyyy, DateSeperator)
        Index2 = InStr(Index1 + 1, p_ddmmyyyy, DateSeperator)
        Mm = Mid(p_ddmmyyyy, 1, Index1 - 1)
        Dd = Mid(p_ddmmyyyy, Index1 + 1, Index2 - Index1 - 1)
        Dim Yyyy As String = Mid(p_ddmmyyyy, Index2 + 1)

        ConvertDDMMYYYYtoMMDDYYYY = Dd & DateSeperator & Mm & DateSeperator & Yyyy
    End Function


    ''' <summary>
    ''' Returns "" for empty input. Dotted input comes back as its first 10 trimmed characters,
    ''' unswapped. Otherwise the first two fields are swapped, padded to two digits and always
    ''' joined with "/". Example: "1-5-abcd 10:00" gives Mm="01", Dd="05" and Yyyy="abcd", so the
    ''' result is "05/01/abcd".
    ''' </summary>
    Function ConvertMMDDYYYYtoDDMMYYYY(ByVal p_mmddyyyy As String) As String
        Dim Dd, Mm As String
        Dim Index1 As Int16
        Dim Yyyy As String
        Dim Index2 As Int16
        Dim DateSeperator As String = ""
        Dim TimeStartsAt As Int16
        Dim Noon As String

        If p_mmddyyyy = "" Then
            ConvertMMDDYYYYtoDDMMYYYY = ""
            Exit Function
        End If

        If InStr(p_mmddyyyy, "/") > 0 Then
            DateSeperator = "/"
        ElseIf InStr(p_mmddyyyy, "-") > 0 Then
            DateSeperator = "-"
        ElseIf InStr(p_mmddyyyy, ".") > 0 Then
            DateSeperator = "."
            ConvertMMDDYYYYtoDDMMYYYY = Left(Trim(p_mmddyyyy), 10)
            Exit Function
        End If
        Index1 = InStr(p_mmddyyyy, DateSeperator)
        Index2 = InStr(Index1 + 1, p_mmddyyyy, DateSeperator)

        Mm = Mid(p_mmddyyyy, 1, Index1 - 1)
        Dd = Mid(p_mmddyyyy, Index1 + 1, Index2 - Index1 - 1)

        If Len(Mm) = 1 Then Mm = "0" & Mm
        If Len(Dd) = 1 Then Dd = "0" & Dd

        ' The search starts at the second separator so that only a space after the date part marks
        ' a time; the year length TimeStartsAt - Index2 includes that space, hence the Trim.
        TimeStartsAt = InStr(Index2, p_mmddyyyy, " ", vbTextCompare)

        If TimeStartsAt = 0 Then
            Yyyy = Trim(Mid(p_mmddyyyy, Index2 + 1))
        Else
            Yyyy = Trim(Mid(p_mmddyyyy, Index2 + 1, TimeStartsAt - Index2))
            Noon = Mid(p_mmddyyyy, InStr(Index2, p_mmddyyyy, " ", vbTextCompare) + 1)
        End If

        ConvertMMDDYYYYtoDDMMYYYY = Dd & "/" & Mm & "/" & Yyyy & ""
    End Function


    ''' <summary>
    ''' Same parsing as ConvertMMDDYYYYtoDDMMYYYY, but the fields stay in their input order. Each is
    ''' padded to two digits, any time after the first space is dropped, and "/" is always the
    ''' output separator. Example: "3-7-abcd 08:15" returns "03/07/abcd".
    ''' </summary>
    Function removeTimeFromDate(ByVal p_datetime As String) As String
        Dim mm, dd As String
        Dim Index1 As Int16
        Dim yyyy As String
        Dim Index2 As Int16
        Dim DateSeperator As String = ""
        Dim TimeStartsAt As Int16
        Dim Noon As String

        If p_datetime = "" Then
            removeTimeFromDate = ""
            Exit Function
        End If

        If InStr(p_datetime, "/") > 0 Then
            DateSeperator = "/"
        ElseIf InStr(p_datetime, "-") > 0 Then
            DateSeperator = "-"
        ElseIf InStr(p_datetime, ".") > 0 Then
            DateSeperator = "."
            removeTimeFromDate = Left(Trim(p_datetime), 10)
            Exit Function
        End If
        Index1 = InStr(p_datetime, DateSeperator)
        Index2 = InStr(Index1 + 1, p_datetime, DateSeperator)

        mm = Mid(p_datetime, 1, Index1 - 1).PadLeft(2, "0"c)
        dd = Mid(p_datetime, Index1 + 1, Index2 - Index1 - 1).PadLeft(2, "0"c)

        TimeStartsAt = InStr(Index2, p_datetime, " ", vbTextCompare)

        If TimeStartsAt = 0 Then
            yyyy = Trim(Mid(p_datetime, Index2 + 1))
        Else
            yyyy = Trim(Mid(p_datetime, Index2 + 1, TimeStartsAt - Index2))
            Noon = Mid(p_datetime, InStr(Index2, p_datetime, " ", vbTextCompare) + 1)
        End If

        removeTimeFromDate = mm & "/" & dd & "/" & yyyy
    End Function

    ''' <summary>
    ''' Despite the name, the result matches removeTimeFromDate: fields stay in order, are padded
    ''' and joined with "/", and any time part is dropped. Empty input returns "", and dotted input
    ''' returns its first 10 trimmed characters.
    ''' </summary>
    Function ConvertDDMMYYYYtoDDMMYYYY(ByVal p_mmddyyyy As String) As String
        Dim Dd, Mm As String
        Dim Index1 As Int16
        Dim Yyyy As String
        Dim Index2 As Int16
        Dim DateSeperator As String = ""
        Dim TimeStartsAt As Int16
        Dim Noon As String

        If p_mmddyyyy = "" Then
            ConvertDDMMYYYYtoDDMMYYYY = ""
            Exit Function
        End If

        If InStr(p_mmddyyyy, "/") > 0 Then
            DateSeperator = "/"
        ElseIf InStr(p_mmddyyyy, "-") > 0 Then
            DateSeperator = "-"
        ElseIf InStr(p_mmddyyyy, ".") > 0 Then
            DateSeperator = "."
            ConvertDDMMYYYYtoDDMMYYYY = Left(Trim(p_mmddyyyy), 10)
            Exit Function
        End If
        Index1 = InStr(p_mmddyyyy, DateSeperator)
        Index2 = InStr(Index1 + 1, p_mmddyyyy, DateSeperator)

        Mm = Mid(p_mmddyyyy, 1, Index1 - 1).PadLeft(2, "0"c)
        Dd = Mid(p_mmddyyyy, Index1 + 1, Index2 - Index1 - 1).PadLeft(2, "0"c)

        TimeStartsAt = InStr(Index2, p_mmddyyyy, " ", vbTextCompare)

        If TimeStartsAt = 0 Then
            Yyyy = Trim(Mid(p_mmddyyyy, Index2 + 1))
        Else
            Yyyy = Trim(Mid(p_mmddyyyy, Index2 + 1, TimeStartsAt - Index2))
            Noon = Mid(p_mmddyyyy, InStr(Index2, p_mmddyyyy, " ", vbTextCompare) + 1)
        End If

        ConvertDDMMYYYYtoDDMMYYYY = Mm & "/" & Dd & "/" & Yyyy & ""
    End Function

    ''' <summary>
    ''' The control still renders and posts back; the inline style only hides it in the browser.
    ''' </summary>
    Sub MakeServerControlHidden(ByVal p_ObjControl As WebControl)
        p_ObjControl.Attributes.Add("style", "display:none")
    End Sub

    Function getTranslationSourcePage(ByVal p_StrPageName As String) As String
        Return GetformattedURLPATH(p_StrPageName)
    End Function

    ''' <summary>
    ''' Drops any query string, then walks back one "/" per level and keeps what follows. Example
    ''' with level 2: "/app/admin/page.aspx" (length 20) finds "/" at 11, then at 5, and returns
    ''' "admin/page.aspx". With no "/", InStrRev gives 0, the loop exits and the whole name is
    ''' returned.
    ''' </summary>
    Function GetformattedURLPATH(ByVal sPageName As String) As String
        If InStr(sPageName, "?") > 0 Then
            sPageName = Mid(sPageName, 1, InStr(sPageName, "?") - 1)
        End If
        Dim intLen As Integer = sPageName.Length
        For i As Integer = 1 To CType(Trans_GETURLPATH_level, Integer)
            If intLen <= 1 Then Exit For
            intLen = InStrRev(sPageName, "/", intLen - 1)
        Next
        Return Mid(sPageName, intLen + 1, sPageName.Length)
    End Function

    Sub GetTranslation(ByVal p_Input As String)
    End Sub

    ''' <summary>
    ''' Both key and language are lower-cased, so matching ignores case; any other key or language
    ''' returns "".
    ''' </summary>
    Public Function getResourceTranslation(ByVal p_Key As String, ByVal p_Language As String) As String

        p_Language = LCase(p_Language)

        Select Case LCase(p_Key)

            ' All four supported languages return the same English message.
            Case Is = LCase("bo_cdp_budgetcodenotunique")
                Select Case p_Language
                    Case Is = "fr"
                        Return "Budget Code is Invalid,Should be unique"
                    Case Is = "en"
                        Return "Budget Code is Invalid,Should be unique"
                    Case Is = "nl"
                        Return "Budget Code is Invalid,Should be unique"
                    Case Is = "de"
                        Return "Budget Code is Invalid,Should be unique"
                    Case Else
                        Return ""
                End Select

            Case Else
                Return ""
        End Select

    End Function

    ''' <summary>
    ''' Any key containing "deletecaption" or "editcaption" anywhere, ignoring case, collapses to
    ''' that bare key. If both appear, editcaption wins because it is checked second. An unknown key
    ''' or language returns "".
    ''' </summary>
    Function GetStandardTranslation(ByVal p_Key As String, ByVal p_Language As String) As String
        If InStr(p_Key, "deletecaption", vbTextCompare) > 0 Then p_Key = "deletecaption"
        If InStr(p_Key, "editcaption", vbTextCompare) > 0 Then p_Key = "editcaption"
        Select Case LCase(p_Key)
            Case ("m:save/delete/ok")
                Select Case LCase(p_Language)
                    Case Is = "fr"
                        Return "Save/Delete/OK_fr"
                    Case Is = "en"
                        Return "Save/Delete/OK_en"
                    Case Is = "nl"
                        Return "Save/Delete/OK_nl"
                    Case Is = "de"
                        Return "Save/Delete/OK_de"
                    Case Else
                        Return ""
                End Select
            Case ("new")
                Select Case LCase(p_Language)
                    Case Is = "fr"
                        Return "Ajouter"
                    Case Is = "en"
                        Return "Add"
                    Case Is = "nl"
                        Return "Invoegen"
                    Case Is = "de"
                        Return "AddDE"
                    Case Else
                        Return ""
                End Select

            Case ("ok")
                Select Case LCase(p_Language)
                    Case Is = "fr"
                        Return "Ok_Fr"
                    Case Is = "en"
                        Return "Ok_en"
                    Case Is = "nl"
                        Return "Ok_nl"
                    Case Is = "de"
                        Return "Ok_de"
                    Case Else
                        Return ""
                End Select

            Case ("cancel")
                Select Case LCase(p_Language)
                    Case Is = "fr"
                        Return "Cancel_fr"
                    Case Is = "en"
                        Return "Cancel_en"
                    Case Is = "nl"
                        Return "Cancel_nl"
                    Case Is = "de"
                        Return "Cancel_de"
                    Case Else
                        Return ""
                End Select

            Case ("query")
                Select Case LCase(p_Language)
                    Case Is = "fr"
                        Return "Consulter"
                    Case Is = "en"
                        Return "Query"
                    Case Is = "nl"
                        Return "Wijzen"
                    Case Is = "de"
                        Return "QueryDE"
                    Case Else
                        Return ""
                End Select

            Case ("save")
                Select Case LCase(p_Language)
                    Case Is = "fr"
                        Return "Save_fr"
                    Case Is = "en"
                        Return "Save_en"
                    Case Is = "nl"
                        Return "Save_nl"
                    Case Is = "de"
                        Return "Save_de"
                    Case Else
                        Return ""
                End Select

            Case LCase("editcaption")
                Select Case LCase(p_Language)
                    Case Is = "fr"
                        Return "Modifier_fr"
                    Case Is = "en"
                        Return "Edit_en"
                    Case Is = "nl"
                        Return "Wijzingen_nl"
                    Case Is = "de"
                        Return "Edit_de"
                    Case Else
                        Return ""
                End Select

            Case LCase("deletecaption")
                Select Case LCase(p_Language)
                    Case Is = "fr"
                        Return "Delete_fr"
                    Case Is = "en"
                        Return "Delete_en"
                    Case Is = "nl"
                        Return "Delete_nl"
                    Case Is = "de"
                        Return "Delete_de"
                    Case Else
                        Return ""
                End Select


            ' Both the spaced and the joined spelling of the key reach the same captions.
            Case LCase("Remove Filter"), LCase("removefilter")
                Select Case LCase(p_Language)
                    Case Is = "fr"
                        Return "Annuler Filter"
                    Case Is = "en"
                        Return "Remove Filter"
                    Case Is = "nl"
                        Return "Annuleer filter"
                    Case Is = "de"
                        Return "Remove Fileter_de"
                    Case Else
                        Return ""
                End Select

            Case Else
                Return ""

        End Select
    End Function


    ''' <summary>
    ''' Lng is upper-cased, so "fr" and "Fr" are both accepted. An unsupported Lng leaves LangCode
    ''' unchanged unless it is empty, in which case it falls back to "FR".
    ''' </summary>
    Sub SetCurrentLanguage(ByVal Lng As String, ByRef LangCode As String)

        Lng = UCase(Lng)

        If Lng = "FR" Or Lng = "EN" Or Lng = "NL" Or Lng = "DE" Then
            LangCode = Lng
        ElseIf LangCode = "" Then
            LangCode = "FR"
        End If

    End Sub
End Module

''' <summary>
''' Page base for entry screens that, in edit mode, attaches a browser confirmation before the save
''' button's postback.
''' </summary>
Public Class SHARC_Page_Edit
    Inherits SHARC_Page

    Protected Property DeleteConfirmation() As Boolean
        Get
            Return _DeleteConfirmation
        End Get
        Set(ByVal Value As Boolean)
            _DeleteConfirmation = Value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to True, so confirmation is on unless a derived page sets DeleteConfirmation to
    ''' False before the Load handler runs.
    ''' </summary>
    Private _DeleteConfirmation As Boolean = True


    Private Sub Page_Load1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Mode = shPageMode.shPageMode_Edit Then
            If _DeleteConfirmation Then
                ' The script looks up btnSave on the form named frmEntry and cancels the click
                ' through window.event.returnValue when the user declines. The key "aa" with the
                ' page type stops the script from being registered twice in one request.
                Page.ClientScript.RegisterStartupScript(Me.GetType, "aa", "<script language='javascript'>  function deleteconfirm() { if(confirm('Confirm Deletion')==false) { window.event.returnValue = false; } } window.frmEntry.btnSave.onclick=deleteconfirm; </script>")
            End If
        End If
    End Sub
End Class

''' <summary>
''' Page base for grid listings: holds the base and current query text, shows a one-shot saved
''' alert, and binds a DataGrid from a query or a DataSet.
''' </summary>
Public Class SHARC_Page_Listing
    Inherits SHARC_Page
    Protected Property BasicQuery() As String
        Get
            Return m_BasicQuery
        End Get
        Set(ByVal Value As String)
            m_BasicQuery = Value
        End Set
    End Property
    Private m_BasicQuery As String
    Protected Property CurrentQuery() As String
        Get
            Return m_CurrentQuery
        End Get
        Set(ByVal Value As String)
            m_CurrentQuery = Value
        End Set
    End Property
    Private m_CurrentQuery As String
    Private Sub Page_Load1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The alert shows only when the session value is exactly "True"; clearing it on every load
        ' makes the message appear on one request only.
        If Session.Contents("saved") = "True" Then
            Page.ClientScript.RegisterClientScriptBlock(Me.GetType, "SavedMessage", "<script language='javascript'>  window.alert('Data Saved'); </script>")
        End If
        Session.Contents("saved") = ""
    End Sub

    ''' <summary>
    ''' A non-empty condition is prefixed with " where " and appended to p_EntireQuery when given,
    ''' otherwise to CurrentQuery. The base query therefore must not already contain a WHERE.
    ''' DataBind is the page's own, so every control on the page is bound, not just the grid.
    ''' </summary>
    Protected Sub BindTableData(ByVal p_GrdListing As DataGrid, Optional ByVal p_Wherecondition As String = "", Optional ByVal p_EntireQuery As String = "")
        If p_Wherecondition <> "" Then p_Wherecondition = " where " & p_Wherecondition
        If p_EntireQuery = "" Then
            p_GrdListing.DataSource = sharcExecute(CurrentQuery & p_Wherecondition, enum_SharcExecType.ExecDataTable)
        Else
            p_GrdListing.DataSource = sharcExecute(p_EntireQuery & p_Wherecondition, enum_SharcExecType.ExecDataTable)
        End If
        DataBind()
    End Sub

    ''' <summary>
    ''' Skips the query step and binds the given DataSet; the page-wide DataBind still binds every
    ''' control.
    ''' </summary>
    Protected Sub BindTableData(ByVal p_GrdListing As DataGrid, ByVal p_DataSet As DataSet)
        p_GrdListing.DataSource = p_DataSet
        DataBind()
    End Sub
End Class
