Imports System.Web
Imports System.Text
Imports System.Security.Cryptography

Public Class SHARC_Cryptography

    Public NotInheritable Class MD5Hash
        Public Shared Function HashIt(ByVal sSource As String) As String
            Dim nHash As Byte()

            ' convert source string to array of bytes
            Dim bSource() As Byte = System.Text.Encoding.ASCII.GetBytes(sSource)

            ' compute hash value based on source
            nHash = New System.Security.Cryptography.MD5CryptoServiceProvider().ComputeHash(bSource)

            ' hash value is always 16 bytes long
            Dim sHash As New StringBuilder(nHash.Length)

            Dim nLoop As Int16
            For nLoop = 0 To nHash.Length - 1
                ' API returns an upper case hex string
                sHash.Append(nHash(nLoop).ToString("X2"))
            Next nLoop

            Return sHash.ToString()
        End Function
    End Class
End Class
