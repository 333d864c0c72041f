' Signs a user in against [User]; the password is stored as its MD5 hash.
Public Class Login
    Inherits Page

    Protected txtUserName As TextBox
    Protected txtPassword As TextBox
    Protected lblError As Label

    Protected Sub btnLogin_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim layer As New OleDBDataLayer
        layer.OpenConnection(New SHARC_Connection().BuildConnectionString())
        Dim cmd = layer.CnGlobal.CreateCommand()
        ' OLE DB binds each ? by position, not by name, so the user name must be added before the
        ' password hash.
        cmd.CommandText = "select User_ID from [User] where UserName=? and Password=?"
        cmd.Parameters.AddWithValue("@UserName", txtUserName.Text)
        cmd.Parameters.AddWithValue("@Password", SHARC_Cryptography.MD5Hash.HashIt(txtPassword.Text))
        ' ExecuteScalar returns the first column of the first matching row, or Nothing when no row
        ' matches; the connection is closed before that result is checked.
        Dim userId As Object = cmd.ExecuteScalar()
        layer.CloseConnection()
        If userId Is Nothing Then
            lblError.Text = "Wrong user name or password."
        Else
            Session("Utilizador_Id") = userId.ToString
            Session("langcode") = "EN"
            Response.Redirect("UserList.aspx")
        End If
    End Sub
End Class
