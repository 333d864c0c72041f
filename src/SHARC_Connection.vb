Imports System.Configuration

Public Class SHARC_Connection
    Inherits SHARC_Page

    ''' <summary>
    ''' Builds the OLE DB connection string once per session and keeps it in the session under
    ''' "connectionstring". Later calls return the stored value, so configuration changes reach only
    ''' new sessions. The result is also left in the inherited conString.
    ''' </summary>
    Public Function BuildConnectionString() As String

        If Session.Contents.Item("connectionstring") = "" Then
            Dim _SqlUser As String
            Dim _SqlPWD As String
            Dim _SqlServer As String
            Dim _SqlInstance As String
            Dim _SqlDb As String

            ' shDevelopmentMode selects the _STAGING-suffixed app settings; otherwise the
            ' unsuffixed keys are read. The two branches differ only in which keys they read.
            If shDevelopmentMode = True Then

                _SqlUser = ConfigurationManager.AppSettings.Item("SQLUSERNAME_STAGING")
                _SqlPWD = ConfigurationManager.AppSettings.Item("SQLPASSWORD_STAGING")
                _SqlServer = ConfigurationManager.AppSettings.Item("SQLMACHINENAME_STAGING")
                _SqlInstance = ConfigurationManager.AppSettings.Item("SQLINSTANCENAME_STAGING")
                _SqlDb = ConfigurationManager.AppSettings.Item("SQLDATABASENAME_STAGING")
                ' The instance is appended after a backslash only when it is non-empty: server
                ' "srv" with instance "inst" gives Data Source=srv\inst, and with no instance just
                ' srv. The Workstation ID reuses the server name.
                conString = "Provider=SQLOLEDB.1;Password=" & _SqlPWD & ";Persist Security Info=True;User ID=" & _SqlUser & ";Initial Catalog=" & _SqlDb & ";Data Source=" & _SqlServer & IIf(_SqlInstance <> "", "\" & _SqlInstance, "") & ";Use Procedure for Prepare=1;Auto Translate=True;Packet Size=4096;Workstation ID=" & _SqlServer & ";Use Encryption for Data=False;Tag with column collation when possible=False"

            Else

                _SqlUser = ConfigurationManager.AppSettings.Item("SQLUSERNAME")
                _SqlPWD = ConfigurationManager.AppSettings.Item("SQLPASSWORD")
                _SqlServer = ConfigurationManager.AppSettings.Item("SQLMACHINENAME")
                _SqlInstance = ConfigurationManager.AppSettings.Item("SQLINSTANCENAME")
                _SqlDb = ConfigurationManager.AppSettings.Item("SQLDATABASENAME")
                conString = "Provider=SQLOLEDB.1;Password=" & _SqlPWD & ";Persist Security Info=True;User ID=" & _SqlUser & ";Initial Catalog=" & _SqlDb & ";Data Source=" & _SqlServer & IIf(_SqlInstance <> "", "\" & _SqlInstance, "") & ";Use Procedure for Prepare=1;Auto Translate=True;Packet Size=4096;Workstation ID=" & _SqlServer & ";Use Encryption for Data=False;Tag with column collation when possible=False"

            End If

            ' Caches the result so later calls in this session skip reading the configuration.
            Session.Contents.Item("connectionstring") = conString
        Else
            conString = Session.Contents.Item("connectionstring")
        End If

        Return conString

    End Function
End Class
