' Adds (no mode), edits (mode 2) or deletes (mode 3) one [User] row.
Public Class UserEdit
    Inherits SHARC_Page_Edit

    Protected txtUserId As SHARCTextBox
    Protected ddlRole As SHARCDropDownList

    Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        IdField = IdField_Users
        MakeServerControlHidden(txtUserId)
        ' Filling the controls only on the first request keeps the values the user posted when the
        ' save button causes a postback.
        If Not IsPostBack Then
            PopulateDropDownList(ddlRole, FixedSetOfWords:="A;Administrator;S;SurveyAdministrator;C;Contestor")
            If Mode = shPageMode.shPageMode_Delete Then
                ' CInt turns IdValue into a number before it is joined into the SQL, so text in
                ' the idvalue query string fails the conversion instead of reaching the query.
                LoadDelete_SingleTable("select * from [User] where User_ID=" & CInt(IdValue), TableName_Users)
            Else
                LoadDataToScreen_FromDatabase("select * from [User] where User_ID=" & CInt(IdValue), TableName_Users)
            End If
        End If
    End Sub

    Protected Sub btnSave_Click(ByVal sender As Object, ByVal e As EventArgs)
        SaveTable_SingleRow(TableName_Users)
        Response.Redirect("UserList.aspx")
    End Sub
End Class
