Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports WELMERIA.Web.Structures
Imports WELMERIA.Web.ServerControls
Imports System.Web.UI.HtmlControls
Imports System.IO

Public Class SHARC_FileUpload
    '' Used to send a file (raw data) to the browser (with an optional
    '' content-disposition header
    Public Sub DeliverFile(ByVal Page As Page, ByVal Data As [Byte](), ByVal Type As [String], ByVal Length As Integer, Optional ByVal DownloadFileName As String = "")
        '' Render it as the correct filetype so the browser can work with it after download.

        '' Clear the response stream and write the bytes to the outputstream
        '' Set the correct ContentType.
        With Page.Response
            .Clear()
            .ContentType = Type
            If DownloadFileName <> "" Then
                '' Make the browser display the save-as dialog, including a suggested filename.
                Page.Response.AddHeader("content-disposition", "attachment; filename=" & DownloadFileName)
            End If

            .OutputStream.Write(Data, 0, Length)
            .End()
        End With
    End Sub

    '' Returns a byte array from the specified file, or an array with dimension 1 when no file
    '' has been selected.
    Public Function GetByteArrayFromFileField(ByVal FileField As HtmlInputFile) As [Byte]()
        If FileFieldSelected(FileField) Then
            Dim Data As [Byte]()

            '' Get the length in bytes.
            Dim Length As Integer = FileField.PostedFile.ContentLength

            '' Create a new array of that size.
            Data = New [Byte](Length - 1) {}

            '' Get the uploaded file's contents.
            Dim FileStream As Stream = FileField.PostedFile.InputStream
            FileStream.Read(Data, 0, Length)

            Return Data
        Else
            '' Provide a default array
            Return New [Byte](0) {}
        End If
    End Function

    '' Returns true when the specified file field has a file uploaded.
    Public Function FileFieldSelected(ByVal FileField As HtmlInputFile) As Boolean
        If FileField.PostedFile Is Nothing Then Return False
        If FileField.PostedFile.ContentLength = 0 Then Return False
        Return True
    End Function

    '' Returns the type of the uploaded file.
    Public Function FileFieldType(ByVal FileField As HtmlInputFile) As [String]
        If FileField.PostedFile IsNot Nothing Then
            Return FileField.PostedFile.ContentType
        Else
            Return ""
        End If
    End Function

    '' Returns the length of the uploaded file.
    Public Function FileFieldLength(ByVal FileField As HtmlInputFile) As Integer
        If FileField.PostedFile IsNot Nothing Then Return FileField.PostedFile.ContentLength
    End Function

    '' Returns the uploaded file's name.
    Public Function FileFieldFilename(ByVal FileField As HtmlInputFile) As [String]
        If FileField.PostedFile IsNot Nothing Then
            If InStr(1, FileField.PostedFile.FileName, "\") = 0 Then Return FileField.PostedFile.FileName
            Return Replace(FileField.PostedFile.FileName, StrReverse(Mid(StrReverse(FileField.PostedFile.FileName), InStr(1, StrReverse(FileField.PostedFile.FileName), "\"))), "")
        Else
            Return ""
        End If
    End Function

    Public Function GetByteArrayFromImageFile(ByVal strFilePath As String) As Byte()
        Dim fs As FileStream = New FileStream(strFilePath, FileMode.Open, FileAccess.Read)
        Dim br As BinaryReader = New BinaryReader(fs)
        Dim imageBinary As Byte() = br.ReadBytes(CType(fs.Length, Integer))

        br.Close()
        fs.Close()

        Return imageBinary
    End Function
End Class
