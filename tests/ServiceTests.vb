' The service's jobs, each from a pending row through the poll, the host request, the reply and the
' stored answer, in Stub deployment unless a test says otherwise.
Public Class ServiceTests

    ''' <summary>
    ''' Each case gives the mode passed to InsertRequest, the root element and data of the input,
    ''' and a fragment the stored answer must contain.
    ''' </summary>
    <Theory>
    <InlineData(0, "INT_Request_CustomerDetail", "<CustID>100200</CustID>", "<Address4>DUBAI</Address4>")>
    <InlineData(1, "INT_Request_BankDetails", "<CustID>100200</CustID>", "<AccountNo>0001100200001</AccountNo>")>
    <InlineData(2, "INT_Request_CurrencyRate", "<FromCurrency>USD</FromCurrency><ToCurrency>AED</ToCurrency><TransactionType>B</TransactionType>", "<Rate>3.675</Rate>")>
    <InlineData(3, "INT_Request_AccountBalance", "<AccountNo>0001100200001</AccountNo>", "1500.000")>
    <InlineData(4, "INT_Request_AccountHold", "<AccountNo>0001100200001</AccountNo><AccCurr>AED</AccCurr><RefDesc1>HOLD</RefDesc1><RefDesc2>TEST</RefDesc2><HoldExpiryDate>31122027</HoldExpiryDate><Amount>250.00</Amount>", "H000123")>
    <InlineData(5, "INT_Request_AccountUnHold", "<AccountNo>0001100200001</AccountNo><RefNo>H000123</RefNo>", "<Status>S</Status>")>
    <InlineData(6, "INT_Request_AccountBalanceTransfer", "<settlementdate>24122026</settlementdate><TxnCode>BUY</TxnCode><Orderno>77</Orderno><CrDr><Type>Dr</Type><AccountNo>0001100200001</AccountNo><TxnCurr>AED</TxnCurr><TxnAmount>100.00</TxnAmount></CrDr><CrDr><Type>Cr</Type><AccountNo>0001100200002</AccountNo><TxnCurr>AED</TxnCurr><TxnAmount>100.00</TxnAmount></CrDr>", "100001")>
    <InlineData(61, "INT_Request_FundTransfer", "<CustID>100200</CustID><FromAccountNo>0001100200001</FromAccountNo><FromCurrency>AED</FromCurrency><FromAmount>100.00</FromAmount><settlementdate>24122026</settlementdate><Narration1>N1</Narration1><Narration2>N2</Narration2><Narration3>N3</Narration3><Narration4>N4</Narration4><ToAccountNo>0001100200002</ToAccountNo><ToCurrency>AED</ToCurrency><ToAmount>100.00</ToAmount><IsChargesApplicable>0</IsChargesApplicable>", "FT000123")>
    <InlineData(62, "INT_Request_ExchangeRate", "<Currency>USD</Currency>", "<Rate>3.6750</Rate>")>
    <InlineData(63, "INT_Request_ChargeMessageGeneration", "<SenderReference>REF1</SenderReference><Branch>X</Branch><DebitAcNumber>0001100200001</DebitAcNumber><PayingAmount>250.00</PayingAmount><OurChargeCur>AED</OurChargeCur><NostroHostRef>X</NostroHostRef><AddInfo>CHARGES</AddInfo>", "100001")>
    Public Sub EachModeEndsCompleteWithItsAnswer(ByVal iMode As Integer, ByVal strRoot As String, ByVal strData As String, ByVal strExpected As String)
        Dim iId As Integer = InsertRequest(iMode, Input(strRoot, strData))
        ' The test fails unless ProcessUntil returns True for row iId and status 3.
        Assert.True(ProcessUntil(iId, 3))
        ' As in SaveRequestResponseXML, type 2 is the host request, 3 the host reply and 1 the
        ' answer. The request must be stored, the reply must contain <Reply>, and the answer must
        ' succeed and carry the mode's expected value.
        Assert.NotEqual("", StoredXml(iId, 2))
        Assert.Contains("<Reply>", StoredXml(iId, 3))
        Assert.Contains("<Status>S</Status>", StoredXml(iId, 1))
        Assert.Contains(strExpected, StoredXml(iId, 1))
    End Sub

    <Fact>
    Public Sub AFailedPollIsLogged()
        Scalar("RENAME TABLE tblRequest TO tblRequest_off")
        ' Finally puts the table back even when ProcessstStart throws; otherwise every later test
        ' would find no tblRequest.
        Try
            Call New clsRequestProcess().ProcessstStart()
        Finally
            Scalar("RENAME TABLE tblRequest_off TO tblRequest")
        End Try
        ' clsWriteErrorLog writes "Error No : " followed by the number and " | ". The doubled
        ' space before the bar therefore means the entry was written with an empty error number.
        Assert.Contains("ProcessstStart() | Error No :  | Table 'renvolin.tblRequest' doesn't exist", LogText())
    End Sub

    <Fact>
    Public Sub AnInputLackingAFieldStaysStartedAndIsLogged()
        ' An account balance input that carries CustID instead of AccountNo.
        Dim iId As Integer = InsertRequest(3, Input("INT_Request_AccountBalance", "<CustID>100200</CustID>"))
        Assert.True(ProcessUntil(iId, 2))
        ' The row is still at status 2 after the pause, so it must not move on later. No host
        ' request is stored for it either.
        Thread.Sleep(500)
        Assert.Equal(2, Convert.ToInt32(Scalar("SELECT Request_Status FROM tblRequest WHERE ID = @p0", iId)))
        Assert.Equal("", StoredXml(iId, 2))
        Assert.Contains("ProcessRequest", LogText())
    End Sub

    <Fact>
    Public Sub ARowThatFailsLeavesTheLaterRowsOfItsSourceToRun()
        ' A fresh source value means only these two rows share a source, so the malformed row can
        ' hold up nothing but the row inserted after it.
        Dim strSource As String = Guid.NewGuid().ToString("N")
        Dim iBadId As Integer = InsertRequest(3, "<INT_Request_AccountBalance><Data>", strSource)
        Try
            Dim iId As Integer = InsertRequest(3, Input("INT_Request_AccountBalance", "<AccountNo>0001100200001</AccountNo>"), strSource)
            Assert.True(ProcessUntil(iId, 3))
        Finally
            ' The malformed row is deleted whatever the outcome, so it does not stay in tblRequest
            ' while other tests run.
            Scalar("DELETE FROM tblRequest WHERE ID = @p0", iBadId)
        End Try
    End Sub

    <Fact>
    Public Sub AnAmpersandReachesTheHostEscapedOnce()
        ' The input's &amp; is the XML escape of one ampersand. The host request must hold ">HOLD
        ' &amp; CO<", not an escape of it again such as &amp;amp;.
        Dim iId As Integer = InsertRequest(4, Input("INT_Request_AccountHold", "<AccountNo>0001100200001</AccountNo><AccCurr>AED</AccCurr><RefDesc1>HOLD &amp; CO</RefDesc1><RefDesc2>TEST</RefDesc2><HoldExpiryDate>31122027</HoldExpiryDate><Amount>250.00</Amount>"))
        Assert.True(ProcessUntil(iId, 3))
        Assert.Contains(">HOLD &amp; CO<", StoredXml(iId, 2))
    End Sub

    ''' <summary>
    ''' Production: the request goes to the request queue folder, and the reply that the host (here
    ''' the test) puts in the response queue is stored as received and converted.
    ''' </summary>
    <Theory>
    <InlineData("S", "000", "<Status>S</Status><ErrorDesc>Success</ErrorDesc><Rate>3.675</Rate>")>
    <InlineData("R", "E001", "<Status>F</Status><ErrorDesc>Request rejected by the host</ErrorDesc>")>
    Public Sub ProductionAnswersFromTheQueue(ByVal strHostStatus As String, ByVal strCode As String, ByVal strExpected As String)
        ' The stub reply's success status and code are swapped for the case's values. For example,
        ' R with E001 must turn into an F answer saying the request was rejected by the host.
        Dim strReply As String = File.ReadAllText("Stub/EXRATE-Response.xml").Replace("<HostStatus>S</HostStatus><HostResponseCode>000</HostResponseCode>", "<HostStatus>" & strHostStatus & "</HostStatus><HostResponseCode>" & strCode & "</HostResponseCode>")
        QueueReply(strReply)
        Dim iId As Integer = InsertRequest(2, Input("INT_Request_CurrencyRate", "<FromCurrency>USD</FromCurrency><ToCurrency>AED</ToCurrency><TransactionType>B</TransactionType>"))
        Assert.True(ProcessUntil(iId, 3, True))
        ' The folder is <root>\INTQM\RENVOLIN.REQUEST as MQInterator builds it. Nothing removes
        ' request files, so files from earlier runs may remain there, and the test only needs one
        ' of them to match the stored host request.
        Assert.Contains(Directory.GetFiles(Path.Combine("Queues", "INTQM", "RENVOLIN.REQUEST")), Function(f) File.ReadAllText(f) = StoredXml(iId, 2))
        ' The host reply must be stored exactly as it was put in the queue.
        Assert.Equal(strReply, StoredXml(iId, 3))
        Assert.Contains(strExpected, StoredXml(iId, 1))
    End Sub

    ''' <summary>
    ''' A reply whose header succeeds but one of whose account or rate rows failed: that row is
    ''' answered F with its own error, the others S, under at most one DataHead.
    ''' </summary>
    <Theory>
    <InlineData(1, "INT_Request_BankDetails", "<CustID>100200</CustID>", "ACEAS-ACEAU-Response.xml", "//ACEAS/Data", "<Data><Status>F</Status><ErrorDesc>Request rejected by the host</ErrorDesc></Data>")>
    <InlineData(62, "INT_Request_ExchangeRate", "<Currency>USD</Currency>", "FXRATE-REQUEST_FUll-Response.xml", "//FXRATE/Data[2]", "<Rate>3.6750</Rate><Status>S</Status><ErrorDesc>Success</ErrorDesc></DataDetail><DataDetail><Status>F</Status><ErrorDesc>Request rejected by the host</ErrorDesc></DataDetail>")>
    Public Sub ProductionKeepsEachRowsOwnStatus(ByVal iMode As Integer, ByVal strRoot As String, ByVal strData As String, ByVal strStubFile As String, ByVal strFailedRow As String, ByVal strExpected As String)
        Dim xmlReply As New Xml.XmlDocument
        xmlReply.Load(Path.Combine("Stub", strStubFile))
        ' Only the row the XPath selects, for example //FXRATE/Data[2] as the second Data element,
        ' gets the failing status and code; the header and the other rows keep theirs.
        xmlReply.SelectSingleNode(strFailedRow & "/RespStatus").InnerText = "R"
        xmlReply.SelectSingleNode(strFailedRow & "/RespCode").InnerText = "E001"
        QueueReply(xmlReply.OuterXml)
        Dim iId As Integer = InsertRequest(iMode, Input(strRoot, strData))
        Assert.True(ProcessUntil(iId, 3, True))
        Dim strAnswer As String = StoredXml(iId, 1)
        Assert.Contains(strExpected, strAnswer)
        ' The first and last positions agree only when <DataHead> occurs at most once. When it is
        ' absent, both give -1.
        Assert.Equal(strAnswer.IndexOf("<DataHead>"), strAnswer.LastIndexOf("<DataHead>"))
    End Sub

    <Fact>
    Public Sub ProductionWithoutAReplyAnswersCommunicationFailed()
        ' No reply is queued, so GetResponse waits out its interval and throws its no-message
        ' exception. The answer must then report the communication failure, no host reply may be
        ' stored, and the log must name MQAdapter.
        Dim iId As Integer = InsertRequest(3, Input("INT_Request_AccountBalance", "<AccountNo>0001100200001</AccountNo>"))
        Assert.True(ProcessUntil(iId, 3, True))
        Assert.Equal("", StoredXml(iId, 3))
        Assert.Contains("<Status>F</Status><ErrorDesc>RENVOLIN Communication with the host failed</ErrorDesc>", StoredXml(iId, 1))
        Assert.Contains("MQAdapter", LogText())
    End Sub

End Class
