Option Explicit On
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.OleDb

Public Class SHARC_NewSave

#Region " Variables "
    Dim odbConn As OleDbConnection
    Dim strConstr As String
    Public lintRetcode As Integer = 0
    Dim modtTransaction As OleDbTransaction
#End Region

    Dim GStrConnenctionString As String

    Dim mIntnextid As Long
    Dim intSave As Int16

    Public Sub New()
        Dim objCon As New SHARC_Connection

        odbConn = New OleDbConnection
        odbConn.ConnectionString = objCon.BuildConnectionString

    End Sub

    Public Function Save(ByVal dstData As DataSet) As Integer
        ' ----------------------------------------------------------------
        ' Program       :   SHARC_NewSave.Save
        ' Description   :   Implementation of the Save module where
        '                   a DataSet is passed and the necessary
        '                   processing done, changes made to
        '                   the database tables    
        ' Returns       :   Positive if everything save successful.
        '                   Negative, if an unexpected condition occurs.
        ' Failure       :   Negative, if an unexpected condition occurs.
        ' Notes         :   The Application Developer can use this
        '                   module in the runtime objects
        ' Revision      :   1.0
        ' ----------------------------------------------------------------

        Try
            modtTransaction = Nothing
            ' Open the Database Connection
            odbConn.Open()

            modtTransaction = odbConn.BeginTransaction()

            ' Call the Save Procedure
            SaveData(dstData)

            ' If failed, return 0
            If lintRetcode = 1 Then
                odbConn.Close()
                Return 0
            End If

            ' Else commit and return 1
            modtTransaction.Commit()
            odbConn.Close()
            Return 1

        Catch
            ' Exception handling
            ' Rollback the changes
            If Not modtTransaction Is Nothing Then
                modtTransaction.Rollback()
            End If

            ' Close the Database connection
            odbConn.Close()

            ' Finally, return -1
            Return (-1)
        End Try

    End Function 'Save

    Protected Sub BeforeSave(ByRef Table As DataTable, ByVal FrmMode As SHARC_Utility.FormMode)
        ' ----------------------------------------------------------------
        ' Program       :   BeforeSave
        ' Description   :   Assigns the next Document_Id and
        '                   DocumentDetail_Id values to the rows of
        '                   the document tables before they are saved.
        ' Returns       :   No return value.
        ' Notes         :   
        ' Revision      :   1.0
        ' ----------------------------------------------------------------

        Dim lstrsql As String = ""
        Dim lIntnextid As Long = 0

        Try

            If Table.TableName.ToLower.Equals("fin_client_document") Then
                If FrmMode = SHARC_Utility.FormMode.Add Then
                    lstrsql = " SELECT ISNull(MAX(Document_Id),0) + 1 AS NextID " & _
                                "FROM FIN_CLIENT_DOCUMENT "

                    Dim cmdID As New OleDbCommand(lstrsql, odbConn, modtTransaction)
                    mIntnextid = Integer.Parse(cmdID.ExecuteScalar.ToString)

                    Table.Rows(0).Item("Document_Id") = mIntnextid

                Else 'Modify Mode
                    If Not Table.Rows(0).RowState = DataRowState.Deleted Then
                        mIntnextid = Integer.Parse(Table.Rows(0).Item("Document_Id").ToString)
                    End If
                End If
            End If

            If Table.TableName.ToLower.Equals("fin_client_document_detail") Then

                lstrsql = " SELECT ISNull(MAX(DocumentDetail_Id),0) + 1 AS NextID " & _
                                  "FROM fin_client_document_detail "

                lstrsql = lstrsql & " Where Document_Id=?"

                Dim cmdID As New OleDbCommand(lstrsql, odbConn, modtTransaction)
                cmdID.Parameters.AddWithValue("@Document_Id", mIntnextid)
                lIntnextid = Integer.Parse(cmdID.ExecuteScalar.ToString)

                Dim i As Integer
                For i = 0 To Table.Rows.Count - 1

                    If FrmMode = SHARC_Utility.FormMode.Add Then
                        If Not (Table.Rows(i).RowState = DataRowState.Deleted) Then
                            Table.Rows(i).Item("Document_Id") = mIntnextid
                            Table.Rows(i).Item("DocumentDetail_Id") = lIntnextid
                            lIntnextid = lIntnextid + 1L
                        End If
                    Else
                        If Table.Rows(i).RowState = DataRowState.Added Then
                            Table.Rows(i).Item("Document_Id") = mIntnextid
                            Table.Rows(i).Item("DocumentDetail_Id") = lIntnextid
                            lIntnextid = lIntnextid + 1L
                        End If
                    End If
                Next

            End If


        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    Public Function SaveData(ByVal dstData As DataSet) As Integer
        ' ----------------------------------------------------------------
        ' Program       :   SaveData
        ' Description   :   Implementation of the save module where
        '                   a DataSet is passed and the necessary
        '                   processing done, changes made to
        '                   the database tables    
        ' Returns       :   Positive if everything save successful.
        '                   Negative, if an unexpected condition occurs.
        ' Notes         :   Modification/Creation of a new save module by
        '                   the Application developer should use this 
        '                   module as the mandatory method to interact
        '                   with the database.
        ' ----------------------------------------------------------------

        Dim tbl As DataTable

        Try
            dstData.EnforceConstraints = False
            Dim i As Integer
            For i = 0 To dstData.Tables.Count - 1

                tbl = dstData.Tables(i)
                If tbl.Rows.Count > 0 Then BeforeSave(tbl, IIf(tbl.Rows(0).RowState = DataRowState.Added, SHARC_Utility.FormMode.Add, SHARC_Utility.FormMode.Modify))
            Next


            '---------------------------------------------------------------
            ' Iterate through the tables in the dataset and get the changes
            ' for each of the tables by Command.
            '---------------------------------------------------------------

            Dim ii As Integer
            For ii = 0 To dstData.Tables.Count - 1
                tbl = dstData.Tables(ii).GetChanges(DataRowState.Added)

                ' if there are any changes for the table
                If Not (tbl Is Nothing) Then

                    ' do an insert operation

                    Dim cmd As New OleDbCommand("SELECT * FROM " + tbl.TableName, odbConn, modtTransaction)
                    Dim da As New OleDbDataAdapter(cmd)
                    Dim scb As New OleDbCommandBuilder(da)

                    da.Update(tbl.GetChanges(DataRowState.Added))
                End If
            Next

            ' Next, process the update changes from all the tables
            Dim iii As Integer
            For iii = 0 To dstData.Tables.Count - 1

                ' get the changes
                tbl = dstData.Tables(iii).GetChanges(DataRowState.Modified)

                ' if changes found
                If Not (tbl Is Nothing) Then

                    Dim cmd As New OleDbCommand("SELECT * FROM " + tbl.TableName, odbConn, modtTransaction)
                    Dim da As New OleDbDataAdapter(cmd)
                    Dim scb As New OleDbCommandBuilder(da)

                    da.Update(tbl.GetChanges(DataRowState.Modified))

                End If

            Next

            ' Lastly, process the delete changes
            Dim iv As Integer
            For iv = 0 To dstData.Tables.Count - 1

                ' get the changes
                tbl = dstData.Tables(iv).GetChanges(DataRowState.Deleted)

                ' if changes found
                If Not (tbl Is Nothing) Then

                    Dim cmd As New OleDbCommand("SELECT * FROM " + tbl.TableName, odbConn, modtTransaction)
                    Dim da As New OleDbDataAdapter(cmd)
                    Dim scb As New OleDbCommandBuilder(da)

                    da.Update(tbl.GetChanges(DataRowState.Deleted))

                End If
            Next 'For Delete


            intSave = 1

        Catch ex As Exception
            intSave = 0
            Throw ex
        End Try

        Return intSave

    End Function ' SaveData

End Class
