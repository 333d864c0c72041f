Imports System.IO
Imports WELMERIA.Web.Libraries
Imports WELMERIA.Web.Structures.WELMERIAStructures
Imports Xunit

Public Class DataLayerTests
    ' A new database file made from src/schema.sql, opened as SHARC_Page.GetConnectionString would.
    Friend Shared Function OpenNewDatabase() As OleDBDataLayer
        ' GetTempFileName creates an empty file, so the stub connection's FailIfMissing open
        ' succeeds and each test gets a database of its own.
        Dim dbFile As String = Path.GetTempFileName()
        Dim layer As New OleDBDataLayer
        ' The stub connection reads only Initial Catalog from this string; the other SQL Server
        ' parts are ignored.
        layer.OpenConnection("Provider=SQLOLEDB;Password=x;Persist Security Info=True;User ID=sa;Initial Catalog=" & dbFile & ";Data Source=127.0.0.1\SQLEXPRESS;Auto Translate=True")
        Dim schema As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../src/schema.sql"))
        ' Each piece between semicolons is cut at CREATE, so only CREATE statements run and any
        ' text before them in a piece is dropped.
        For Each statement As String In schema.Split(";"c)
            If statement.Contains("CREATE") Then layer.sharcExecute(statement.Substring(statement.IndexOf("CREATE")))
        Next
        Return layer
    End Function

    <Fact>
    Public Sub ExecuteInEveryMode()
        Dim layer = OpenNewDatabase()
        layer.sharcCommandTimeout = 5
        ' This -1 comes without running SQL, and it makes the literal 25/12/2020 below read day
        ' first, which the reader then returns as 25 Dec 2020.
        Assert.Equal(-1, layer.sharcExecute("set dateformat dmy"))
        Assert.Equal(1, layer.sharcExecute("insert into [User](User_ID,UserName,BirthDate) values (1,'ana','25/12/2020')", enum_SharcExecType.ExecNonQuery))
        layer.sharcExecute("insert into [User](User_ID,UserName) values (2,'rui')")
        Dim reader = layer.sharcExecute("select UserName, BirthDate from [User] order by User_ID", enum_SharcExecType.ExecReader)
        Assert.True(reader.Read())
        Assert.Equal("ana", reader("UserName"))
        Assert.Equal(New Date(2020, 12, 25), reader(1))
        reader.Close()
        ' SQLite returns count(*) as a Long, hence 2L rather than 2.
        Assert.Equal(2L, layer.sharcExecute("select count(*) from [User]", enum_SharcExecType.ExecScalar))
        ' top 1 becomes limit 1, so the highest User_ID, rui, is returned.
        Assert.Equal("rui", layer.sharcExecute("select top 1 UserName from [User] order by User_ID desc", enum_SharcExecType.ExecScalar))
        ' ISNull becomes ifnull; max over no rows is NULL, so 0 comes back, again as a Long.
        Assert.Equal(0L, layer.sharcExecute("select ISNull(max(maxid),0) from maxid", enum_SharcExecType.ExecScalar))
        Dim ds As DataSet = layer.sharcExecute("select * from [User]", enum_SharcExecType.ExecDataSet)
        Assert.Equal(2, ds.Tables(0).Rows.Count)
        Dim dt As DataTable = layer.sharcExecute("select * from [User] where User_ID='2'", enum_SharcExecType.ExecDataTable)
        Assert.Equal("rui", dt.Rows(0)("UserName"))
        Dim row As DataRow = layer.sharcExecute("select * from [User] where User_ID=1", enum_SharcExecType.ExecDataRow)
        Assert.Equal("ana", row("UserName"))
        Dim empty As DataRow = layer.sharcExecute("select * from [User] where User_ID=9", enum_SharcExecType.ExecDataRow)
        ' A query with no match still gives a DataRow, in the Detached state, rather than Nothing.
        Assert.Equal(DataRowState.Detached, empty.RowState)
        layer.CloseConnection()
        ' CloseConnection leaves CnGlobal reporting Closed.
        Assert.Equal(ConnectionState.Closed, layer.CnGlobal.State)
    End Sub

    <Fact>
    Public Sub RolledBackRowsAreGoneCommittedStay()
        Dim layer = OpenNewDatabase()
        layer.sharcBeginTransaction()
        layer.sharcExecute("insert into maxid(tablename,maxid) values ('a',1)")
        layer.sharcRollbackTransaction()
        layer.sharcBeginTransaction()
        layer.sharcExecute("insert into maxid(tablename,maxid) values ('b',1)")
        layer.sharcCommitTransaction()
        ' Only b remains: the rolled-back insert of a leaves nothing behind, and the count
        ' confirms a single row.
        Assert.Equal("b", layer.sharcExecute("select tablename from maxid", enum_SharcExecType.ExecScalar))
        Assert.Equal(1L, layer.sharcExecute("select count(*) from maxid", enum_SharcExecType.ExecScalar))
    End Sub

    <Fact>
    Public Sub DataTableChangesGoThroughTheCommandBuilder()
        Dim layer = OpenNewDatabase()
        layer.sharcExecute("insert into maxid(tablename,maxid) values ('a',1)")
        layer.sharcExecute("insert into maxid(tablename,maxid) values ('b',1)")
        Dim dt As DataTable = layer.sharcExecute("select * from maxid", enum_SharcExecType.ExecDataTable)
        dt.TableName = "maxid"
        dt.Rows(0)("maxid") = 5
        dt.Rows(1).Delete()
        dt.Rows.Add("c", 7)
        ' All three kinds of change are written: a goes from 1 to 5, b is deleted and c is
        ' inserted.
        layer.sharcExecuteDataSet(dt)
        Assert.Equal("a=5;c=7", Dump(layer))

        dt = layer.sharcExecute("select * from maxid", enum_SharcExecType.ExecDataTable)
        dt.TableName = "maxid"
        dt.Rows(0)("maxid") = 6
        dt.Rows(1).Delete()
        dt.Rows.Add("d", 8)
        ' Only the change to a takes effect here: c stays and d is not added, as the next check
        ' shows, so this call sends modified rows alone.
        layer.sharcExecuteUpdateDataSet(dt)
        Assert.Equal("a=6;c=7", Dump(layer))
        ' The sent rows are accepted, so a second call has nothing to send.
        Assert.Equal(DataRowState.Unchanged, dt.Rows(0).RowState)
        layer.sharcExecuteUpdateDataSet(dt)
        Assert.Equal("a=6;c=7", Dump(layer))
    End Sub

    Private Shared Function Dump(ByVal layer As OleDBDataLayer) As String
        ' Ordering by tablename keeps the joined text stable, for example a=6;c=7.
        Dim dt As DataTable = layer.sharcExecute("select * from maxid order by tablename", enum_SharcExecType.ExecDataTable)
        Return String.Join(";", dt.Rows.Cast(Of DataRow).Select(Function(r) r(0) & "=" & r(1)))
    End Function
End Class
