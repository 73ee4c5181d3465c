' Data access through System.Data.SqlClient. The command texts are run as their callers wrote them;
' ExecQuiery and ExecScalerQuiery open their own connection to clsStaticParameter.DbConnectionStringMain.
Public Class NewDal

    ''' <summary>
    ''' Fills a DataSet with every result set of the command on the given connection: the first
    ''' table takes strTableName, the next ones strTableName1, strTableName2 and so on. A timeout of 0
    ''' waits without limit.
    ''' </summary>
    Public Function GetDataSetBySqlQueryTimer(ByVal strSql As String, ByVal strTableName As String, ByVal objSqlConnection As SqlConnection, ByVal iTimeOut As Integer) As DataSet
        Dim ds As New DataSet
        Using objCommand As New SqlCommand(strSql, objSqlConnection), objAdapter As New SqlDataAdapter(objCommand)
            objCommand.CommandTimeout = iTimeOut
            objAdapter.Fill(ds, strTableName)
        End Using
        Return ds
    End Function

    ''' <summary>
    ''' Runs the command and returns the number of rows it changed.
    ''' </summary>
    Public Function ExecQuiery(ByVal strSql As String) As Integer
        Using objSqlConnection As New SqlConnection(clsStaticParameter.DbConnectionStringMain), objCommand As New SqlCommand(strSql, objSqlConnection)
            objSqlConnection.Open()
            Return objCommand.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>
    ''' Returns the first column of the first row as text, or an empty string when there is none.
    ''' </summary>
    Public Function ExecScalerQuiery(ByVal strSql As String) As String
        Using objSqlConnection As New SqlConnection(clsStaticParameter.DbConnectionStringMain), objCommand As New SqlCommand(strSql, objSqlConnection)
            objSqlConnection.Open()
            Return Convert.ToString(objCommand.ExecuteScalar())
        End Using
    End Function

End Class
