' Test-only pages: a listing bound three ways, and an edit page that turns the delete
' confirmation off.
Public Class ListJobs
    Inherits SHARC_Page_Listing

    Protected grdRows As SHARCDataGrid

    Private Sub Bind(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' CurrentQuery is set on every request. The default job and the where job bind through it,
        ' while the other jobs pass their own query or data set.
        CurrentQuery = "select UserName from [User] where User_ID=1"
        Select Case Request("job")
            Case "query"
                ' An empty where text with its own query lists the email of user 1 instead of the
                ' user name.
                BindTableData(grdRows, "", "select Email from [User] where User_ID=1")
            Case "where"
                CurrentQuery = "select UserName from [User]"
                ' The where text is applied to CurrentQuery, so every user except admin is listed.
                BindTableData(grdRows, "User_ID<>1")
            Case "querywhere"
                BindTableData(grdRows, "User_ID=1", "select Email from [User]")
            Case "dataset"
                ' The data set is bound as given, so only its Role column shows.
                BindTableData(grdRows, CType(sharcExecute("select Role from [User] where User_ID=1", enum_SharcExecType.ExecDataSet), DataSet))
            Case Else
                BindTableData(grdRows)
        End Select
    End Sub
End Class

Public Class NoConfirmEdit
    Inherits SHARC_Page_Edit

    ''' <summary>
    ''' Set in the constructor so it is already off when the page renders. In mode 2 it leaves out
    ''' the deleteconfirm hook.
    ''' </summary>
    Public Sub New()
        DeleteConfirmation = False
    End Sub
End Class
