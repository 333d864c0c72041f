' Stand-in for System.Data.OleDb off Windows (see OleDbConnection.vb): runs the SQL that the library
' writes for SQL Server on SQLite, turning the few SQL Server forms it uses into SQLite's.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb
    Public Class OleDbCommand
        Implements IDisposable

        Public Property CommandText As String
        Public Property Connection As OleDbConnection
        Public Property Transaction As OleDbTransaction
        Public Property CommandTimeout As Integer = 30
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Sub New(ByVal p_CommandText As String, ByVal p_Connection As OleDbConnection, Optional ByVal p_Transaction As OleDbTransaction = Nothing)
            CommandText = p_CommandText
            Connection = p_Connection
            Transaction = p_Transaction
        End Sub

        Public Function ExecuteNonQuery() As Integer
            ' Unlike the real OleDbCommand, which sends this statement to the provider, the stub
            ' runs nothing: it records the order on the connection and returns -1.
            Dim setting As Match = Regex.Match(CommandText, "^\s*set\s+dateformat\s+(\w+)\s*$", RegexOptions.IgnoreCase)
            If setting.Success Then
                Connection.DateFormat = setting.Groups(1).Value.ToLower
                Return -1
            End If
            Return Run(Function(c) c.ExecuteNonQuery())
        End Function

        Public Function ExecuteScalar() As Object
            Return Run(Function(c) c.ExecuteScalar())
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader With {.Inner = Run(Function(c) c.ExecuteReader())}
        End Function

        Private Function Run(Of T)(ByVal p_Work As Func(Of SqliteCommand, T)) As T
            Try
                Return p_Work(ToSqlite())
            Catch ex As SqliteException
                Throw New OleDbException(ex.Message, ex)
            End Try
        End Function

        Friend Function ToSqlite() As SqliteCommand
            Dim cmd As SqliteCommand = Connection.Inner.CreateCommand()
            cmd.CommandText = Translate(CommandText)
            cmd.CommandTimeout = CommandTimeout
            If Transaction IsNot Nothing Then cmd.Transaction = Transaction.Inner
            For Each value As Object In Parameters.Values
                cmd.Parameters.Add(New SqliteParameter With {.Value = value})
            Next
            Return cmd
        End Function

        Private Function Translate(ByVal sql As String) As String
            ' The real command passes CommandText to the provider unchanged; the stub rewrites TOP
            ' n, isnull and @@identity into SQLite's forms.
            sql = Regex.Replace(sql, "^(\s*select\s+)top\s+(\d+)\s+(.*)$", "$1$3 limit $2", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            sql = Regex.Replace(sql, "\bisnull\s*\(", "ifnull(", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "@@identity", "last_insert_rowid()", RegexOptions.IgnoreCase)
            ' Date literals are read in the order "set dateformat" gave and stored as ISO text.
            Dim order As String = If(Connection.DateFormat = "dmy", "d/M/yyyy", "M/d/yyyy")
            Return Regex.Replace(sql, "'(\d{1,2}/\d{1,2}/\d{4}(?: \d{1,2}:\d{2}(?::\d{2})?)?)'",
                Function(m)
                    Dim value As Date
                    If Not Date.TryParseExact(m.Groups(1).Value, {order, order & " H:mm", order & " H:mm:ss"}, CultureInfo.InvariantCulture, DateTimeStyles.None, value) Then Return m.Value
                    Return value.ToString("\'yyyy-MM-dd HH:mm:ss\'", CultureInfo.InvariantCulture)
                End Function)
        End Function

        ''' <summary>
        ''' Dispose is empty in this stub, whereas the real OleDbCommand releases its resources.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Friend ReadOnly Values As New Generic.List(Of Object)

        ' OLE DB binds the "?" markers by position; the name is not used.
        Public Sub AddWithValue(ByVal parameterName As String, ByVal value As Object)
            Values.Add(value)
        End Sub
    End Class

    Public Class OleDbException
        Inherits Exception

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class
End Namespace
