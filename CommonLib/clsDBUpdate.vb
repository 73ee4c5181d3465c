' Stores request and reply XML and the request status through stored procedures, with every value
' passed as a parameter. A failure is written to the error log and the method returns False.
Public Class clsDBUpdate

    ''' <summary>
    ''' Stores one XML against the request: type 1 answer, 2 host request, 3 host reply, 4 the bank
    ''' request of mode 0.
    ''' </summary>
    Public Function SaveRequestResponseXML(ByVal iRequest_ID As Integer, ByVal iRequest_XML_Type As Integer, ByVal strRequest_XML As String) As Boolean
        Try
            ExecProcedure("UspInserXMlResponse", "@Request_ID", iRequest_ID, "@Request_XML_Type", iRequest_XML_Type, "@Request_XML", strRequest_XML)
            Return True
        Catch ex As Exception
            clsWriteErrorLog.WriteLogFilethrd("Error - in update Save RENVOLIN REsponse : ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source, "", "", "")
        End Try
    End Function

    ''' <summary>
    ''' Sets the request's status and stamps the named time column (Request_ProcessTime or
    ''' Request_CompleteTime) with the current time.
    ''' </summary>
    Public Function UpdateRequestStatusByReqId(ByVal iRequest_ID As Integer, ByVal iRequest_Status As Integer, ByVal strTimeColumnName As String) As Boolean
        Try
            ExecProcedure("UspUpdateRequestStatus", "@Request_ID", iRequest_ID, "@Request_Status", iRequest_Status, "@TimeColumnName", strTimeColumnName)
            Return True
        Catch ex As Exception
            clsWriteErrorLog.WriteLogFilethrd("Error - in update Request Status : ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source, "", "", "")
        End Try
    End Function

    Private Sub ExecProcedure(ByVal strProcedure As String, ByVal ParamArray arrNamesAndValues() As Object)
        Using objSqlConnection As New SqlConnection(clsStaticParameter.DbConnectionStringMain), objCommand As New SqlCommand(strProcedure, objSqlConnection)
            objCommand.CommandType = CommandType.StoredProcedure
            For i As Integer = 0 To arrNamesAndValues.Length - 1 Step 2
                objCommand.Parameters.AddWithValue(arrNamesAndValues(i), arrNamesAndValues(i + 1))
            Next
            objSqlConnection.Open()
            objCommand.ExecuteNonQuery()
        End Using
    End Sub

End Class
