' Stand-in for System.Data.OleDb off Windows (see OleDbConnection.vb): fills and updates through
' SQLite's data adapter and command builder.
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb
    Public Class OleDbDataAdapter
        Friend ReadOnly Inner As New SqliteDataAdapter

        Public Property SelectCommand As OleDbCommand

        Public Sub New()
        End Sub

        Public Sub New(ByVal p_SelectCommand As OleDbCommand)
            SelectCommand = p_SelectCommand
        End Sub

        Public Function Fill(ByVal p_DataSet As DataSet) As Integer
            Inner.SelectCommand = SelectCommand.ToSqlite()
            Return Inner.Fill(p_DataSet)
        End Function

        Public Function Fill(ByVal p_DataTable As DataTable) As Integer
            Inner.SelectCommand = SelectCommand.ToSqlite()
            Return Inner.Fill(p_DataTable)
        End Function

        Public Function Update(ByVal p_DataTable As DataTable) As Integer
            Inner.SelectCommand = SelectCommand.ToSqlite()
            Return Inner.Update(p_DataTable)
        End Function

        Public Function Update(ByVal p_Rows As DataRow()) As Integer
            Inner.SelectCommand = SelectCommand.ToSqlite()
            Return Inner.Update(p_Rows)
        End Function
    End Class

    ''' <summary>
    ''' Unlike the real OleDbCommandBuilder, this one has no members such as GetInsertCommand; it
    ''' only attaches SQLite's builder to the adapter.
    ''' </summary>
    Public Class OleDbCommandBuilder
        Private ReadOnly Inner As SqliteCommandBuilder

        Public Sub New(ByVal p_DataAdapter As OleDbDataAdapter)
            Inner = New SqliteCommandBuilder(p_DataAdapter.Inner)
        End Sub
    End Class
End Namespace
