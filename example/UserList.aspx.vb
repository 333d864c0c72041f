' Lists the users; edit and delete open UserEdit.aspx in that mode.
Public Class UserList
    Inherits SHARC_Page_Listing

    Protected grdUsers As SHARCDataGrid

    Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        CurrentQuery = BasicQuery_Users
        If Not IsPostBack Then BindTableData(grdUsers)
    End Sub

    Protected Sub grdUsers_ItemCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs)
        ' Any command other than Delete opens the editor in edit mode; the mode goes into the URL
        ' as its number, 3 for delete and 2 for edit.
        Dim mode As shPageMode = If(e.CommandName = "Delete", shPageMode.shPageMode_Delete, shPageMode.shPageMode_Edit)
        ' DataKeys holds each grid row's key, picked here by the clicked item's index.
        Response.Redirect(BuildUrlWithQueryString("UserEdit.aspx", "mode", CInt(mode).ToString, "idvalue", grdUsers.DataKeys(e.Item.ItemIndex).ToString))
    End Sub

    Protected Sub btnAdd_Click(ByVal sender As Object, ByVal e As EventArgs)
        Response.Redirect("UserEdit.aspx")
    End Sub
End Class
