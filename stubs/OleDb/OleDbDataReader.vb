' Stand-in for System.Data.OleDb off Windows (see OleDbConnection.vb): a reader over SQLite's,
' enumerable so that it can be a list control's DataSource.
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb
    ''' <summary>
    ''' Unlike the real OleDbDataReader, this reader has no HasRows, FieldCount or Dispose; it
    ''' offers only the members below.
    ''' </summary>
    Public Class OleDbDataReader
        Implements IEnumerable

        Friend Inner As SqliteDataReader

        Public Function Read() As Boolean
            Return Inner.Read()
        End Function

        Public Function GetName(ByVal ordinal As Integer) As String
            Return Inner.GetName(ordinal)
        End Function

        Default Public ReadOnly Property Item(ByVal ordinal As Integer) As Object
            Get
                Return Inner.GetValue(ordinal)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return Inner.GetValue(Inner.GetOrdinal(name))
            End Get
        End Property

        Public Sub Close()
            Inner.Close()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return New Common.DbEnumerator(Inner)
        End Function
    End Class
End Namespace
