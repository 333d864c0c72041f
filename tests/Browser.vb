Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

' A browser session against the example started by example/start (cookies kept, forms posted
' with their hidden fields), and the example's database read with sqlite3.
Public Class Browser
    Public Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../.."))
    Private ReadOnly client As HttpClient
    Private ReadOnly cookies As New CookieContainer
    Public Url As String
    Public Html As String
    Public Headers As String

    ' Port 8080 serves the example, 8081 the test-only pages of tests/site.
    Public Sub New(Optional ByVal port As Integer = 8080)
        client = New HttpClient(New HttpClientHandler With {.CookieContainer = cookies}) With {.BaseAddress = New Uri("http://127.0.0.1:" & port & "/")}
    End Sub

    Public Function Open(ByVal path As String) As String
        Return Take(client.GetAsync(path).Result)
    End Function

    ' Posts the last page's form back to path with its hidden fields and the given name/value pairs.
    Public Function Post(ByVal path As String, ByVal ParamArray nameValues() As String) As String
        Dim form As Dictionary(Of String, String) = HiddenFields()
        For i As Integer = 0 To nameValues.Length - 1 Step 2
            form(nameValues(i)) = nameValues(i + 1)
        Next
        Return Take(client.PostAsync(path, New FormUrlEncodedContent(form)).Result)
    End Function

    Public ReadOnly Property SessionId As String
        Get
            Return cookies.GetCookies(client.BaseAddress)("ASP.NET_SessionId").Value
        End Get
    End Property

    Private Function HiddenFields() As Dictionary(Of String, String)
        Dim form As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(If(Html, ""), "<input type=""hidden"" name=""([^""]+)"" id=""[^""]*"" value=""([^""]*)""")
            form(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        Return form
    End Function

    ' Posts the last page's form back with one file, as a browser does for an <input type="file">.
    Public Function PostFile(ByVal path As String, ByVal field As String, ByVal fileName As String, ByVal content As String) As String
        Dim body As New MultipartFormDataContent
        For Each hidden In HiddenFields()
            body.Add(New StringContent(hidden.Value), hidden.Key)
        Next
        Dim file As New ByteArrayContent(Text.Encoding.ASCII.GetBytes(content))
        file.Headers.ContentType = New Headers.MediaTypeHeaderValue("text/plain")
        body.Add(file, field, fileName)
        Return Take(client.PostAsync(path, body).Result)
    End Function

    Private Function Take(ByVal response As HttpResponseMessage) As String
        Url = response.RequestMessage.RequestUri.AbsolutePath
        Html = response.Content.ReadAsStringAsync().Result
        Headers = response.Content.Headers.ToString()
        Return Html
    End Function

    ' The page with its markup's white space between tags taken out.
    Public Function Tags() As String
        Return Regex.Replace(Html, ">\s+<", "><")
    End Function

    ' What the test pages write with Out().
    Public Function Out() As String
        Return WebUtility.HtmlDecode(Regex.Match(Html, "<pre id=""out"">(.*?)</pre>", RegexOptions.Singleline).Groups(1).Value)
    End Function

    Public Sub Login()
        Open("Login.aspx")
        Post("Login.aspx", "txtUserName", "admin", "txtPassword", "admin", "btnLogin", "Login")
    End Sub

    Public Shared Function Sql(ByVal query As String) As String
        Dim run As New ProcessStartInfo("sqlite3", Path.Combine(Root, "example/App_Data/example.db") & " """ & query & """") With {.RedirectStandardOutput = True, .UseShellExecute = False}
        Using p As Process = Process.Start(run)
            Dim result As String = p.StandardOutput.ReadToEnd().Trim()
            p.WaitForExit()
            Return result
        End Using
    End Function
End Class
