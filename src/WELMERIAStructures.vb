Namespace Global.WELMERIA.Web.Structures
    Public Class WELMERIAStructures
        ''' <summary>
        ''' Chooses what sharcExecute returns, as DataLayerTests exercises each mode: a row count, a
        ''' reader, one value, a DataSet, a DataTable or one DataRow.
        ''' </summary>
        Public Enum enum_SharcExecType
            ExecNonQuery = 0
            ExecReader = 1
            ExecScalar = 2
            ExecDataSet = 3
            ExecDataTable = 4
            ExecDataRow = 5
        End Enum

        ''' <summary>
        ''' These numbers travel as text in the mode query string, as UserList builds it.
        ''' </summary>
        Public Enum shPageMode
            shPageMode_Insert = 1
            shPageMode_Edit = 2
            shPageMode_Delete = 3
            shPageMode_Search = 4
        End Enum

        ' The numeric types share one value: the save code writes numbers under sdtDecimal.
        Public Enum shDataType
            sdtString = 0
            sdtDecimal = 1
            ''' <summary>
            ''' Because the three numeric names share 1, a Select Case on DataType only ever reaches
            ''' the first case listed among them.
            ''' </summary>
            sdtLong = 1
            sdtInteger = 1
            sdtDate = 2
        End Enum

        Public Enum shRegisterJsScript
            ClientScript = 1
            ScriptManager = 2
        End Enum

        Public Enum NifCountries
            Portugal = 1
            Spain = 2
        End Enum

        Public Class WelmeriaFormat
            ' The text SQL Server reads after "set dateformat dmy".
            Public Shared Function ConvertDateTimeToDBString(ByVal p_Date As Date) As String
                ' HH gives a 24-hour clock and the invariant culture keeps "/" as the separator,
                ' so 25 Dec 2020 at 14:05 becomes 25/12/2020 14:05:00.
                Return p_Date.ToString("dd/MM/yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
            End Function
        End Class
    End Class
End Namespace

Public Class SHARC_Utility
    Public Enum FormMode
        Add
        Modify
    End Enum
End Class
