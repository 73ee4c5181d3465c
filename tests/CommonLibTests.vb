' CommonLib's data access as the service uses it, through the SQL Server stand-in.
Public Class CommonLibTests

    <Fact>
    Public Sub PendingRowsComeWithTheirSourcesUntilMarkedComplete()
        Dim iId As Integer = InsertRequest(2, Input("INT_Request_CurrencyRate", ""))
        ' The connection is handed over closed; SqlDataAdapter.Fill opens it for the fill and
        ' closes it again.
        Dim ds As DataSet = New NewDal().GetDataSetBySqlQueryTimer("UspGetPendingRequest", "tblRequest", New SqlClient.SqlConnection(clsStaticParameter.DbConnectionStringMain), 0)
        Dim strSource As String = Convert.ToString(Scalar("SELECT Request_CreatedFrom FROM tblRequest WHERE ID = @p0", iId))
        Assert.Contains(ds.Tables(0).Rows.Cast(Of DataRow)(), Function(r) CInt(r("ID")) = iId AndAlso CInt(r("Interface_Mode")) = 2 AndAlso r("Request_XML").ToString().Contains("INT_Request_CurrencyRate"))
        ' Tables(1) is the procedure's second result set, named tblRequest1 by Fill. Exactly one
        ' of its rows must carry the new row's Request_CreatedFrom.
        Assert.Single(ds.Tables(1).Select("Request_CreatedFrom = '" & strSource & "'"))

        ' The method logs and returns False instead of throwing, so its result is ignored and the
        ' next assertion checks the row itself.
        Call New clsDBUpdate().UpdateRequestStatusByReqId(iId, 3, "Request_CompleteTime")
        Assert.Equal(1, Convert.ToInt32(Scalar("SELECT COUNT(*) FROM tblRequest WHERE ID = @p0 AND Request_Status = 3 AND Request_CompleteTime IS NOT NULL", iId)))
        ds = New NewDal().GetDataSetBySqlQueryTimer("UspGetPendingRequest", "tblRequest", New SqlClient.SqlConnection(clsStaticParameter.DbConnectionStringMain), 0)
        ' Once the row has status 3 and a complete time, the pending query must no longer return
        ' it.
        Assert.DoesNotContain(ds.Tables(0).Rows.Cast(Of DataRow)(), Function(r) CInt(r("ID")) = iId)
    End Sub

End Class
