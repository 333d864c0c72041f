' Stand-in for System.Data.OleDb off Windows (see OleDbConnection.vb): a reader over SQLite's,
' enumerable so that it can be a list control's DataSource.
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb
    Public Class OleDbDataReader
        Implements IEnumerable

        Friend Inner As SqliteDataReader
        Private OnRow As Boolean

        Public Function Read() As Boolean
            OnRow = Inner.Read()
            Return OnRow
        End Function

        Public Function GetName(ByVal ordinal As Integer) As String
            Return Inner.GetName(ordinal)
        End Function

        ' As in OLE DB, values are read only from the row that Read moved to.
        Default Public ReadOnly Property Item(ByVal ordinal As Integer) As Object
            Get
                If Not OnRow Then Throw New InvalidOperationException("No data exists for the row/column.")
                Return Inner.GetValue(ordinal)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                If Not OnRow Then Throw New InvalidOperationException("No data exists for the row/column.")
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
