' Stand-in for System.Data.OleDb (OLE DB to SQL Server) off Windows, where Mono's OleDb is not
' implemented: the connection opens the SQLite file that the connection string's Initial Catalog
' names, through Mono.Data.Sqlite. Only the members the library calls.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb
    Public Class OleDbConnection
        Friend Inner As SqliteConnection
        ' SQL Server's "set dateformat": the order in which date literals are read.
        Friend DateFormat As String = "mdy"

        Public Property ConnectionString As String

        Public Sub New()
        End Sub

        Public Sub New(ByVal p_ConnectionString As String)
            ConnectionString = p_ConnectionString
        End Sub

        Public Sub Open()
            Dim file As String = Regex.Match(ConnectionString, "Initial Catalog=([^;]*)", RegexOptions.IgnoreCase).Groups(1).Value
            file = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, file)
            Inner = New SqliteConnection("Data Source=" & file & ";Version=3;FailIfMissing=True")
            Inner.Open()
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                If Inner Is Nothing Then Return ConnectionState.Closed
                Return Inner.State
            End Get
        End Property

        Public Function CreateCommand() As OleDbCommand
            Return New OleDbCommand("", Me)
        End Function

        Public Function BeginTransaction() As OleDbTransaction
            Return New OleDbTransaction With {.Inner = Inner.BeginTransaction()}
        End Function

        Public Sub Close()
            If Inner IsNot Nothing Then Inner.Close()
        End Sub
    End Class

    Public Class OleDbTransaction
        Friend Inner As SqliteTransaction

        Public Sub Commit()
            Inner.Commit()
        End Sub

        Public Sub Rollback()
            Inner.Rollback()
        End Sub
    End Class
End Namespace
