Imports System.Data.OleDb
Imports WELMERIA.Web.Structures

''' <summary>
''' Wraps one OleDbConnection, one reusable command and at most one open transaction. OpenConnection
''' must run before any other member, because every command is created from CnGlobal.
''' </summary>
Public Class OleDBDataLayer
    Public CnGlobal As OleDbConnection
    ''' <summary>
    ''' The single command shared by sharcExecute and both update methods. It is created lazily and
    ''' set back to Nothing whenever a transaction begins or ends, so a command built outside a
    ''' transaction never carries a completed one.
    ''' </summary>
    Private cmdExec As OleDbCommand

    Private _TransactionObject As OleDbTransaction
    Private _TransactionAlive As Boolean
    ''' <summary>
    ''' Copied to CommandTimeout only in sharcExecute. The update methods leave the command's
    ''' timeout unchanged, and the default of 0 means no time limit in ADO.NET.
    ''' </summary>
    Private _sharcCommandTimeout As Integer

    Public Sub OpenConnection(ByVal p_ConnectionString As String)
        CnGlobal = New OleDbConnection(p_ConnectionString)
        CnGlobal.Open()
    End Sub


    Private Function sharcCreateCommand() As OleDbCommand
        Return CnGlobal.CreateCommand()
    End Function

    ''' <summary>
    ''' Does nothing while a transaction is already alive, so nesting is not supported: the next
    ''' commit or rollback ends the one transaction that exists.
    ''' </summary>
    Public Sub sharcBeginTransaction()
        If Not TransactionAlive Then
            TransactionObject = CnGlobal.BeginTransaction
            TransactionAlive = True
            ' Dropping the current command makes the next call create a fresh one and attach the
            ' new transaction to it.
            If Not (cmdExec Is Nothing) Then
                cmdExec.Dispose()
            End If
            cmdExec = Nothing
        End If
    End Sub

    Public Property TransactionObject() As OleDbTransaction
        Get
            Return _TransactionObject
        End Get
        Set(ByVal Value As OleDbTransaction)
            _TransactionObject = Value
        End Set
    End Property

    Public Property TransactionAlive() As Boolean
        Get
            Return _TransactionAlive
        End Get
        Set(ByVal Value As Boolean)
            _TransactionAlive = Value
        End Set
    End Property

    Public Property sharcCommandTimeout() As Integer
        Get
            Return _sharcCommandTimeout
        End Get
        Set(ByVal Value As Integer)
            _sharcCommandTimeout = Value
        End Set
    End Property

    Public Sub sharcRollbackTransaction()
        ' Outside a transaction this is a no-op. Afterwards TransactionAlive is False, so later
        ' commands run without a transaction.
        If TransactionAlive Then
            TransactionObject.Rollback()
            If Not (cmdExec Is Nothing) Then
                cmdExec.Dispose()
            End If
            cmdExec = Nothing
            TransactionAlive = False
        End If
    End Sub

    Public Sub sharcCommitTransaction()
        If TransactionAlive Then
            TransactionObject.Commit()
            If Not (cmdExec Is Nothing) Then
                cmdExec.Dispose()
            End If
            cmdExec = Nothing
            TransactionAlive = False
        End If
    End Sub

    ''' <summary>
    ''' Runs SQL_Statement on the shared command, enlisted in the live transaction if there is one.
    ''' The type argument picks how the result comes back, always boxed as Object, so the caller
    ''' must cast it.
    ''' </summary>
    Public Function sharcExecute( _
        ByVal SQL_Statement As String, _
        Optional ByVal type As WELMERIAStructures.enum_SharcExecType = WELMERIAStructures.enum_SharcExecType.ExecNonQuery) As Object


        If cmdExec Is Nothing Then
            cmdExec = CnGlobal.CreateCommand()
        End If


        If TransactionAlive Then
            cmdExec.Transaction = TransactionObject
        End If

        ' sharcCommandTimeout is reapplied on every call, so changing it affects the very next
        ' statement.
        cmdExec.CommandTimeout = sharcCommandTimeout
        cmdExec.CommandText = SQL_Statement


        Select Case type
            Case WELMERIAStructures.enum_SharcExecType.ExecNonQuery
                Return cmdExec.ExecuteNonQuery
            Case WELMERIAStructures.enum_SharcExecType.ExecReader
                Return cmdExec.ExecuteReader
            Case WELMERIAStructures.enum_SharcExecType.ExecScalar
                Return cmdExec.ExecuteScalar
            ' Fill runs the SelectCommand on the connection, which is already open, and leaves it
            ' open.
            Case WELMERIAStructures.enum_SharcExecType.ExecDataSet
                Dim da As New OleDbDataAdapter
                Dim ds As New DataSet
                da.SelectCommand = cmdExec
                da.Fill(ds)
                Return ds
            Case WELMERIAStructures.enum_SharcExecType.ExecDataTable
                Dim da As New OleDbDataAdapter
                Dim dt As New DataTable
                da.SelectCommand = cmdExec


                da.Fill(dt)

                Return dt

            ' Returns only the first row. If the query yields no rows, it returns a new detached
            ' row with the result's columns rather than Nothing, so callers can read fields
            ' without a null check.
            Case WELMERIAStructures.enum_SharcExecType.ExecDataRow
                Dim da As New OleDbDataAdapter
                Dim dt As New DataTable

                da.SelectCommand = cmdExec

                da.Fill(dt)


                If dt.Rows.Count = 0 Then
                    Return dt.NewRow
                Else
                    Return dt.Rows(0)
                End If

            ' Any other enum value is treated like the ExecNonQuery default.
            Case Else
                Return cmdExec.ExecuteNonQuery
        End Select

    End Function

    ''' <summary>
    ''' Writes the pending inserts, updates and deletes of p_DataTable back to the table of the same
    ''' name. The "Select * from" text lets OleDbCommandBuilder derive the change commands, so
    ''' TableName must match the database table and the select must return a key column.
    ''' </summary>
    Public Sub sharcExecuteDataSet(ByVal p_DataTable As DataTable)
        Dim da As OleDbDataAdapter
        Dim cb As OleDbCommandBuilder

        If cmdExec Is Nothing Then
            cmdExec = CnGlobal.CreateCommand()
        End If
        If TransactionAlive Then
            cmdExec.Transaction = TransactionObject
        End If

        cmdExec.CommandText = "Select * from " + p_DataTable.TableName
        da = New OleDbDataAdapter(cmdExec)
        ' Building cb attaches it to da, and that is what supplies the INSERT/UPDATE/DELETE
        ' commands Update uses, even though cb is not referenced again.
        cb = New OleDbCommandBuilder(da)

        da.Update(p_DataTable)

    End Sub

    ''' <summary>
    ''' Same as sharcExecuteDataSet, except that only rows in the Modified state are sent. For
    ''' example, with 2 added and 3 modified rows, only the 3 are written, and the added rows stay
    ''' pending in the table.
    ''' </summary>
    Public Sub sharcExecuteUpdateDataSet(ByVal p_DataTable As DataTable)
        Dim da As OleDbDataAdapter
        Dim cb As OleDbCommandBuilder

        If cmdExec Is Nothing Then
            cmdExec = CnGlobal.CreateCommand()
        End If

        Try

            If TransactionAlive Then
                cmdExec.Transaction = TransactionObject
            End If
            cmdExec.CommandText = "Select * from " + p_DataTable.TableName
            da = New OleDbDataAdapter(cmdExec)
            cb = New OleDbCommandBuilder(da)

            da.Update(p_DataTable.Select("", "", DataViewRowState.ModifiedCurrent))

        Catch oex As OleDbException
            Throw oex
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    Public Sub CloseConnection()
        ' Does not end an alive transaction or dispose cmdExec.
        CnGlobal.Close()
    End Sub
End Class
