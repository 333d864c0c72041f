Imports System.Configuration
Imports System.IO
Imports System.Web

''' <summary>
''' An exception whose constructors write to the error log file as soon as it is created, whether or
''' not it is ever thrown.
''' </summary>
Public Class SHARC_ErrorLogger
    Inherits Exception

    ''' <summary>
    ''' Passes nothing to MyBase, so Message keeps the default text, while the log gets the fixed
    ''' text.
    ''' </summary>
    Public Sub New()
        LogError("General", "An unexpected error occurred.")
    End Sub

    Public Sub New(ByVal formname As String, ByVal message As String)
        MyBase.New(message)
        LogError(formname, message)
    End Sub

    ''' <summary>
    ''' Writes two log lines: the outer message first, then the inner exception's message.
    ''' </summary>
    Public Sub New(ByVal formname As String, ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
        LogError(formname, message)
        If Not innerException Is Nothing Then
            LogError(formname, innerException.Message)
        End If
    End Sub

    ''' <summary>
    ''' Needs HttpContext.Current, which exists only during a request, to map the ErrorLogFile app
    ''' setting to a physical path. Each call appends one line.
    ''' </summary>
    Public Shared Sub LogError(ByVal formname As String, ByVal message As String)
        Dim currentContext As HttpContext = HttpContext.Current

        Dim filePath As String = currentContext.Server.MapPath(ConfigurationManager.AppSettings.Item("ErrorLogFile"))
        Dim offset_from_GMT As Integer
        ' Keeps only whole hours, so an offset of +5:30 is shown as GMT +5. Negative offsets
        ' already carry their "-", and zero prints as "GMT 0".
        offset_from_GMT = TimeZoneInfo.Local.GetUtcOffset(Date.Now).Hours
        Dim offset_str As String
        If offset_from_GMT > 0 Then offset_str = "+" Else offset_str = ""
        ' Fields are not zero-padded, so 9:05:03 is written as 9:5:3.
        Dim currentTime As String = DateTime.Now.Year.ToString & "." & DateTime.Now.Month.ToString & "." & DateTime.Now.Day.ToString & " @ " & DateTime.Now.Hour.ToString & ":" & DateTime.Now.Minute.ToString & ":" & DateTime.Now.Second.ToString & " (GMT " & offset_str & offset_from_GMT.ToString & ")"

        Dim sw As StreamWriter

        Try
            ' True opens the file in append mode and creates it if it is missing.
            sw = New StreamWriter(filePath, True)
            sw.WriteLine(":: WELMERIA:Erroron: " & formname.ToUpper & ":" & currentTime & ": Error Message :: " & message & " ::")

            sw.Close()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
End Class
