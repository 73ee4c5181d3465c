Imports System.Xml
Imports System.Net
Imports CommonLib


''' <summary>
''' One instance carries state between calls (iTxnRefNum, objclsDBUpdate and the sql/objDal scratch
''' fields), so the order of calls inside RequesXmlTransformation matters for the header reference
''' numbers it writes.
''' </summary>
Public Class clsXMLtransformation

    ''' <summary>
    ''' Text of the next stored-procedure call. GetErrorDescByRespCode,
    ''' CreateBankRequestForL3Creation and GenerateSenderRefNumber each overwrite it just before
    ''' executing, so no value carries over from one call to the next.
    ''' </summary>
    Dim sql As String
    ''' <summary>
    ''' Data access object that each database helper replaces with a new NewDal immediately before
    ''' its query instead of keeping one across calls.
    ''' </summary>
    Dim objDal As NewDal
    ''' <summary>
    ''' Reference written into every header's TxnRefNum and into each FINITM TxnRef.
    ''' RequesXmlTransformation sets it to the incoming request id before building anything;
    ''' GenerateBankCreateionXMLByL3CreationXML replaces it with the id of the extra bank request,
    ''' and that value stays in the field after the call returns.
    ''' </summary>
    Private iTxnRefNum As Integer
    ''' <summary>
    ''' Writes request status times and stored request/reply XML. It is replaced with a fresh
    ''' instance at the start of RequesXmlTransformation and then reused by the mode 0 branch of
    ''' GetResponseFromRENVOLINByInterfaceName.
    ''' </summary>
    Private objclsDBUpdate As New clsDBUpdate

    Enum DeploymentMode
        Stub = 0
        Testing = 1
        Production = 2
    End Enum

    ''' <summary>
    ''' The member values are the interface modes that the Select Case blocks over iInterface_Mode
    ''' switch on, so 61, 62 and 63 are fund transfer, exchange rate and charge message generation.
    ''' Supporting a new interface takes a case in the request-builder switch, the reply switch,
    ''' GetServiceIdByInterface_Mode and CreateRootElementForIntegraResponse.
    ''' </summary>
    Enum Interface_Name
        L3Creatation = 0
        BankCreation = 1
        Currency = 2
        AccountBalance = 3
        AccountHold = 4
        AccountUnHold = 5
        AccountBalanceTransfer = 6
        FundTransfer = 61
        ExchangeRate = 62
        ChargeMessageGeneration = 63
    End Enum

#Region "Request Section"

    ''' <summary>
    ''' Runs one request end to end: marks the request row as started, builds the host request for
    ''' the given mode, saves it, sends it and converts the reply, then marks the row complete and
    ''' saves the converted reply. Send and conversion failures are already turned into Status F
    ''' documents further down, so in those cases this method still records completion and returns
    ''' that error document.
    ''' </summary>
    Public Function RequesXmlTransformation(ByVal xmlDocIntegraRequest As System.Xml.XmlDocument, ByVal iInterface_Mode As Integer, ByVal iRequest_Id As Integer) As System.Xml.XmlDocument
        Try

            objclsDBUpdate = New clsDBUpdate
            ' The started status and its timestamp are written before any XML is built, so a
            ' request that fails during building still shows as started in the database.
            objclsDBUpdate.UpdateRequestStatusByReqId(iRequest_Id, 2, "Request_ProcessTime")

            Dim xmlDocRENVOLINRequest As New System.Xml.XmlDocument
            Dim xmlDocRENVOLINResponse As New System.Xml.XmlDocument
            Dim xmlElementRoot As System.Xml.XmlElement
            Dim xmlElementHead As System.Xml.XmlElement
            Dim xmlElementDataBlock As System.Xml.XmlElement

            ' Builds the fixed skeleton Request > Header, DataBlock. Header is prepended and
            ' DataBlock appended, so Header always comes first no matter which builder fills them.
            xmlElementRoot = xmlDocRENVOLINRequest.CreateElement("Request")
            xmlDocRENVOLINRequest.AppendChild(xmlElementRoot)

            xmlElementHead = xmlDocRENVOLINRequest.CreateElement("Header")
            xmlDocRENVOLINRequest.DocumentElement.PrependChild(xmlElementHead)

            xmlElementDataBlock = xmlDocRENVOLINRequest.CreateElement("DataBlock")
            xmlDocRENVOLINRequest.DocumentElement.AppendChild(xmlElementDataBlock)

            ' Must run before CreateRequestHeaderBockXml, which copies this field into TxnRefNum;
            ' for mode 6 the FINITM TxnRef elements read it as well.
            iTxnRefNum = iRequest_Id
            ' Every case writes the same header and then one mode-specific data block. A mode with
            ' no case leaves Header and DataBlock empty, and the reply switch then returns an
            ' empty document whose InnerXml is an empty string.
            Select Case iInterface_Mode

                Case Interface_Name.L3Creatation
                    CreateRequestHeaderBockXml(xmlDocRENVOLINRequest, xmlElementHead, xmlDocIntegraRequest, iInterface_Mode)
                    CreateRequestDataBlockL3CreatationXml(xmlDocRENVOLINRequest, xmlElementDataBlock, xmlDocIntegraRequest)

                Case Interface_Name.BankCreation
                    CreateRequestHeaderBockXml(xmlDocRENVOLINRequest, xmlElementHead, xmlDocIntegraRequest, iInterface_Mode)
                    CreateRequestDataBlockBankCreationXml(xmlDocRENVOLINRequest, xmlElementDataBlock, xmlDocIntegraRequest)

                Case Interface_Name.Currency
                    CreateRequestHeaderBockXml(xmlDocRENVOLINRequest, xmlElementHead, xmlDocIntegraRequest, iInterface_Mode)
                    CreateRequestDataBlockCurrencyXml(xmlDocRENVOLINRequest, xmlElementDataBlock, xmlDocIntegraRequest)

                Case Interface_Name.AccountBalance
                    CreateRequestHeaderBockXml(xmlDocRENVOLINRequest, xmlElementHead, xmlDocIntegraRequest, iInterface_Mode)
                    CreateRequestDataBlockAccountBalanceXml(xmlDocRENVOLINRequest, xmlElementDataBlock, xmlDocIntegraRequest)

                Case Interface_Name.AccountHold
                    CreateRequestHeaderBockXml(xmlDocRENVOLINRequest, xmlElementHead, xmlDocIntegraRequest, iInterface_Mode)
                    CreateRequestDataBlockAccountHoldXml(xmlDocRENVOLINRequest, xmlElementDataBlock, xmlDocIntegraRequest)

                Case Interface_Name.AccountUnHold
                    CreateRequestHeaderBockXml(xmlDocRENVOLINRequest, xmlElementHead, xmlDocIntegraRequest, iInterface_Mode)
                    CreateRequestDataBlockAccountUnHoldXml(xmlDocRENVOLINRequest, xmlElementDataBlock, xmlDocIntegraRequest)

                Case Interface_Name.AccountBalanceTransfer
                    CreateRequestHeaderBockXml(xmlDocRENVOLINRequest, xmlElementHead, xmlDocIntegraRequest, iInterface_Mode)
                    CreateRequestDataBlockAccountBalanceTransferXml(xmlDocRENVOLINRequest, xmlElementDataBlock, xmlDocIntegraRequest)

                Case Interface_Name.FundTransfer
                    CreateRequestHeaderBockXml(xmlDocRENVOLINRequest, xmlElementHead, xmlDocIntegraRequest, iInterface_Mode)
                    CreateRequestDataBlockFundTransfer(xmlDocRENVOLINRequest, xmlElementDataBlock, xmlDocIntegraRequest)

                Case Interface_Name.ExchangeRate
                    CreateRequestHeaderBockXml(xmlDocRENVOLINRequest, xmlElementHead, xmlDocIntegraRequest, iInterface_Mode)
                    CreateRequestDataBlockExchangeRateXml(xmlDocRENVOLINRequest, xmlElementDataBlock, xmlDocIntegraRequest)

                Case Interface_Name.ChargeMessageGeneration
                    CreateRequestHeaderBockXml(xmlDocRENVOLINRequest, xmlElementHead, xmlDocIntegraRequest, iInterface_Mode)
                    CreateRequestDataBlockMessageGenerationXml(xmlDocRENVOLINRequest, xmlElementDataBlock, xmlDocIntegraRequest)

            End Select

            ' Stores the outgoing request with code 2 before sending, so the exact XML sent is on
            ' record even when the host call then fails.
            objclsDBUpdate.SaveRequestResponseXML(iRequest_Id, 2, xmlDocRENVOLINRequest.InnerXml)

            ' Sends the request and converts the reply; exceptions raised while sending are caught
            ' inside this call and come back as an error document.
            xmlDocRENVOLINResponse = GetResponseFromRENVOLINByInterfaceName(xmlDocRENVOLINRequest, xmlDocIntegraRequest, iInterface_Mode, iRequest_Id)

            ' The completion status and the reply XML (code 1) are written only after conversion
            ' has finished, from the document that is returned to the caller.
            objclsDBUpdate.UpdateRequestStatusByReqId(iRequest_Id, 3, "Request_CompleteTime")
            objclsDBUpdate.SaveRequestResponseXML(iRequest_Id, 1, xmlDocRENVOLINResponse.InnerXml)

            Return xmlDocRENVOLINResponse
        Catch ex As Exception
            Throw ex
        End Try
    End Function


#Region "RENVOLIN Header XML of Request "

    ''' <summary>
    ''' Appends the fixed list of header fields in the order the host request expects. Country,
    ''' channel, version, branch and host user come from clsStaticParameterRENVOLIN; the caller's
    ''' user id, machine id and machine IP come from the incoming Header; date, time and reference
    ''' come from this machine and iTxnRefNum. Always returns True; any missing input node makes the
    ''' read throw, and the exception is passed up.
    ''' </summary>
    Private Function CreateRequestHeaderBockXml(ByVal xmlDocRENVOLINRequest As System.Xml.XmlDocument, ByVal parentNodeHeader As System.Xml.XmlElement, ByVal xmlComeFromIntegra As System.Xml.XmlDocument, ByVal iInterface_Mode As Integer) As Boolean
        Try
            Dim Country, Channelid As String
            Dim ChannelType, ChannelUserId, TxnDate, TxnTime, TxnRefNum As String
            Dim ServiceId, ModuleId, BrCode, HostUserId, MachineId, MachineRef As String
            Dim VersionNum, BatchId As String

            ' Read with the root-relative helper, so for a root named INT_Request_X the path
            ' evaluated is INT_Request_X/Header/AppUserId, and a missing element throws.
            ChannelUserId = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Header/AppUserId") 'Integra user_id
            Country = clsStaticParameterRENVOLIN.Country
            Channelid = clsStaticParameterRENVOLIN.ChannelId
            ChannelType = clsStaticParameterRENVOLIN.ChannelType
            VersionNum = clsStaticParameterRENVOLIN.VersionNum
            BrCode = clsStaticParameterRENVOLIN.BrCode

            HostUserId = clsStaticParameterRENVOLIN.HostUserId

            ' Taken from the field rather than a parameter, so the caller must set iTxnRefNum
            ' first; the extra bank request in mode 0 gets a different number because the field is
            ' reassigned before its header is built.
            TxnRefNum = Convert.ToString(iTxnRefNum)
            ' Day, month, four-digit year with no separators, and 24-hour hours, minutes, seconds,
            ' both from the local clock.
            TxnDate = Date.Now.ToString("ddMMyyyy")
            TxnTime = Date.Now.ToString("HHmmss")

            ' The service id decides the module id: ENQR gives CUIN, NFIN gives CUFU, FINP gives
            ' XFR and UTLN gives CUFU. A mode with no service mapping sends empty strings for
            ' both.
            ServiceId = GetServiceIdByInterface_Mode(iInterface_Mode)
            ModuleId = GetModuleIdByServiceId(ServiceId)

            MachineId = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Header/MachineId")

            ' An incoming machine id longer than 10 characters is not cut down; it is replaced by
            ' the first 10 characters of this server's host name. Ids of 10 characters or fewer
            ' pass through unchanged.
            If MachineId.Length > 10 Then
                MachineId = Strings.Left(Dns.GetHostName(), 10)
            End If

            MachineRef = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Header/MachineIP")

            ' BatchId is always sent as an empty element.
            BatchId = ""

            ' The host reads these by name, but the order of the AddXMLNode calls is the order of
            ' elements in the serialized header, so new fields should be placed where the host
            ' message layout puts them.
            AddXMLNode(xmlDocRENVOLINRequest, parentNodeHeader, "Country", Country) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, parentNodeHeader, "ChannelId", Channelid) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, parentNodeHeader, "ChannelUserId", ChannelUserId) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, parentNodeHeader, "TxnDate", TxnDate) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, parentNodeHeader, "TxnTime", TxnTime) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, parentNodeHeader, "TxnRefNum", TxnRefNum) 'OK

            AddXMLNode(xmlDocRENVOLINRequest, parentNodeHeader, "ServiceId", ServiceId) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, parentNodeHeader, "ChannelType", ChannelType) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, parentNodeHeader, "VersionNum", VersionNum) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, parentNodeHeader, "BrCode", BrCode) 'OK

            AddXMLNode(xmlDocRENVOLINRequest, parentNodeHeader, "HostUserId", HostUserId) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, parentNodeHeader, "MachineId", MachineId) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, parentNodeHeader, "MachineRef", MachineRef) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, parentNodeHeader, "ModuleId", ModuleId) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, parentNodeHeader, "BatchId", BatchId) 'OK

            ' These two flags come straight from static configuration and are the same for every
            ' request.
            AddXMLNode(xmlDocRENVOLINRequest, parentNodeHeader, "ContinueOnError", clsStaticParameterRENVOLIN.ContinueOnError)
            AddXMLNode(xmlDocRENVOLINRequest, parentNodeHeader, "IsOnline", clsStaticParameterRENVOLIN.IsOnline)

            Return True
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

#Region "Add RENVOLIN Data Block L3 Creation XML of Request"

    ''' <summary>
    ''' Builds the mode 0 customer-detail block CIFBD &gt; Data &gt; CustNum from the incoming
    ''' CustID. This method has no Try block, so a missing CustID throws straight to
    ''' RequesXmlTransformation.
    ''' </summary>
    Private Function CreateRequestDataBlockL3CreatationXml(ByVal xmlDocRENVOLINRequest As System.Xml.XmlDocument, ByVal parentNodeDataBlock As System.Xml.XmlElement, ByVal xmlComeFromIntegra As System.Xml.XmlDocument) As Boolean
        Dim custNum As String

        custNum = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/CustID")
        Dim CIFBD As System.Xml.XmlElement
        Dim DataElement As System.Xml.XmlElement

        CIFBD = AddXMLNode(xmlDocRENVOLINRequest, parentNodeDataBlock, "CIFBD", "")
        DataElement = AddXMLNode(xmlDocRENVOLINRequest, CIFBD, "Data", "")

        AddXMLNode(xmlDocRENVOLINRequest, DataElement, "CustNum", custNum) 'OK

        Return True
    End Function
#End Region

#Region "Add RENVOLIN Data Block Bank Creation XML of Request"

    ''' <summary>
    ''' Builds two sibling blocks for the mode 1 account lookup: ACEAS with the customer number and
    ''' the configured account category, and ACEAU with the customer number and an empty account
    ''' number. GenerateBankCreateionXMLByL3CreationXML also calls this to build the second request
    ''' of mode 0.
    ''' </summary>
    Private Function CreateRequestDataBlockBankCreationXml(ByVal xmlDocRENVOLINRequest As System.Xml.XmlDocument, ByVal parentNodeDataBlock As System.Xml.XmlElement, ByVal xmlComeFromIntegra As System.Xml.XmlDocument) As Boolean
        Try
            Dim custNum As String
            Dim acCat As String


            custNum = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/CustID")
            acCat = clsStaticParameterRENVOLIN.AcCategory

            Dim ACEAS As System.Xml.XmlElement
            Dim ACEAU As System.Xml.XmlElement
            Dim DataElementACEAS As System.Xml.XmlElement
            Dim DataElementACEAU As System.Xml.XmlElement

            ' Both block elements are appended to DataBlock before their Data children are
            ' created, so ACEAS always precedes ACEAU.
            ACEAS = AddXMLNode(xmlDocRENVOLINRequest, parentNodeDataBlock, "ACEAS", "")
            ACEAU = AddXMLNode(xmlDocRENVOLINRequest, parentNodeDataBlock, "ACEAU", "")

            DataElementACEAS = AddXMLNode(xmlDocRENVOLINRequest, ACEAS, "Data", "")
            DataElementACEAU = AddXMLNode(xmlDocRENVOLINRequest, ACEAU, "Data", "")

            AddXMLNode(xmlDocRENVOLINRequest, DataElementACEAS, "CustNum", custNum) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, DataElementACEAS, "AcCategory", acCat) 'OK

            AddXMLNode(xmlDocRENVOLINRequest, DataElementACEAU, "CustNum", custNum) 'OK
            ' Sent as an empty element; only the customer number identifies the customer in this
            ' block.
            AddXMLNode(xmlDocRENVOLINRequest, DataElementACEAU, "AcNum", "") 'OK

            Return True
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

#Region "Add RENVOLIN Data Block Currency XML of Request"

    ''' <summary>
    ''' Builds EXRATE with two Data entries in document order: the first carries the incoming
    ''' FromCurrency and the second the ToCurrency, both trimmed. RENVOLINRespToIntegraResCurrency
    ''' reads the reply's EXRATE Data entries by position 0 and 1.
    ''' </summary>
    Private Function CreateRequestDataBlockCurrencyXml(ByVal xmlDocRENVOLINRequest As System.Xml.XmlDocument, ByVal parentNodeDataBlock As System.Xml.XmlElement, ByVal xmlComeFromIntegra As System.Xml.XmlDocument) As Boolean
        Dim FromCurrency, ToCurrency As String

        FromCurrency = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/FromCurrency")
        ToCurrency = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/ToCurrency")

        Dim EXRATE As System.Xml.XmlElement
        Dim DataElementTo As System.Xml.XmlElement
        Dim DataElementFrom As System.Xml.XmlElement

        EXRATE = AddXMLNode(xmlDocRENVOLINRequest, parentNodeDataBlock, "EXRATE", "")
        DataElementFrom = AddXMLNode(xmlDocRENVOLINRequest, EXRATE, "Data", "")
        DataElementTo = AddXMLNode(xmlDocRENVOLINRequest, EXRATE, "Data", "")

        AddXMLNode(xmlDocRENVOLINRequest, DataElementFrom, "TxnCur", FromCurrency.Trim()) 'OK
        AddXMLNode(xmlDocRENVOLINRequest, DataElementTo, "TxnCur", ToCurrency.Trim()) 'OK

        Return True
    End Function
#End Region


#Region "Add RENVOLIN Data Block Account Balance XML of Request"

    ''' <summary>
    ''' Builds the mode 3 balance enquiry block ACEBD for one account. Only the account number comes
    ''' from the input; document number, recon reference and transaction type are sent empty and the
    ''' amount as the string 0.
    ''' </summary>
    Private Function CreateRequestDataBlockAccountBalanceXml(ByVal xmlDocRENVOLINRequest As System.Xml.XmlDocument, ByVal parentNodeDataBlock As System.Xml.XmlElement, ByVal xmlComeFromIntegra As System.Xml.XmlDocument) As Boolean
        Try
            Dim AcNum, DocNum, VerifyReconRef As String
            Dim TxnAmount, TxnType As String

            AcNum = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/AccountNo")

            DocNum = ""
            VerifyReconRef = ""

            TxnAmount = "0"
            TxnType = ""

            Dim ACEBD As System.Xml.XmlElement
            Dim DataElementACEBD As System.Xml.XmlElement

            ACEBD = AddXMLNode(xmlDocRENVOLINRequest, parentNodeDataBlock, "ACEBD", "")
            DataElementACEBD = AddXMLNode(xmlDocRENVOLINRequest, ACEBD, "Data", "")

            AddXMLNode(xmlDocRENVOLINRequest, DataElementACEBD, "AcNum", AcNum) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, DataElementACEBD, "DocNum", DocNum) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, DataElementACEBD, "VerifyReconRef", VerifyReconRef) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, DataElementACEBD, "TxnAmount", TxnAmount) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, DataElementACEBD, "TxnType", TxnType) 'OK

            Return True
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

#Region "Add RENVOLIN Data Block Account Hold XML of Request"

    ''' <summary>
    ''' Builds the mode 4 hold block HOLDU. Account, currency, two description lines, expiry date
    ''' and amount come from the input; option, department and reason codes come from fixed values
    ''' and configuration; start date is today. The host returns the hold reference, which
    ''' RENVOLINRespToIntegraResAccountHold passes back as RefNo.
    ''' </summary>
    Private Function CreateRequestDataBlockAccountHoldXml(ByVal xmlDocRENVOLINRequest As System.Xml.XmlDocument, ByVal parentNodeDataBlock As System.Xml.XmlElement, ByVal xmlComeFromIntegra As System.Xml.XmlDocument) As Boolean
        Try
            Dim AcNum, HoldRefNum, Option2, AcCur, HoldDeptCode, HoldRsnCode, Desc1, Desc2, Desc3, Desc4 As String
            Dim StartDate, ExpiryDate, HoldAmount, ReceivingAc As String

            AcNum = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/AccountNo")
            HoldRefNum = ""
            ' Option is always the letter A for this request.
            Option2 = "A"
            AcCur = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/AccCurr")
            HoldDeptCode = clsStaticParameterRENVOLIN.HoldDeptCode
            HoldRsnCode = clsStaticParameterRENVOLIN.HoldRsnCode

            Desc1 = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/RefDesc1")
            Desc2 = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/RefDesc2")
            Desc3 = ""
            Desc4 = ""

            ' The hold starts on the server's current date in ddMMyyyy form, while ExpiryDate is
            ' passed through exactly as the caller wrote it, with no reformatting.
            StartDate = Date.Now.ToString("ddMMyyyy")
            ExpiryDate = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/HoldExpiryDate")
            HoldAmount = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/Amount")

            ' Left-padded with zeros to 20 characters and the decimal point kept, so 2500.75
            ' becomes thirteen zeros followed by 2500.75. Input already 20 or more characters long
            ' is left as it is.
            HoldAmount = ChangeAmount20Digit(HoldAmount)
            ReceivingAc = ""

            Dim DataElementHOLDU As System.Xml.XmlElement
            'HOLDU
            DataElementHOLDU = AddXMLNode(xmlDocRENVOLINRequest, parentNodeDataBlock, "HOLDU", "")
            ' The variable is reused: it first holds the HOLDU element and after this line holds
            ' its Data child, which is where all the fields below are added.
            DataElementHOLDU = AddXMLNode(xmlDocRENVOLINRequest, DataElementHOLDU, "Data", "")

            AddXMLNode(xmlDocRENVOLINRequest, DataElementHOLDU, "AcNum", AcNum) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, DataElementHOLDU, "HoldRefNum", HoldRefNum) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, DataElementHOLDU, "Option", Option2) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, DataElementHOLDU, "AcCur", AcCur.Trim()) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, DataElementHOLDU, "HoldDeptCode", HoldDeptCode) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, DataElementHOLDU, "HoldRsnCode", HoldRsnCode) 'OK

            'Added New for HOLDU
            AddXMLNode(xmlDocRENVOLINRequest, DataElementHOLDU, "Desc1", Desc1) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, DataElementHOLDU, "Desc2", Desc2) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, DataElementHOLDU, "Desc3", Desc3) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, DataElementHOLDU, "Desc4", Desc4) 'OK

            AddXMLNode(xmlDocRENVOLINRequest, DataElementHOLDU, "StartDate", StartDate) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, DataElementHOLDU, "ExpiryDate", ExpiryDate) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, DataElementHOLDU, "HoldAmount", HoldAmount) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, DataElementHOLDU, "ReceivingAc", ReceivingAc) 'OK

            Return True
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

#Region "Add RENVOLIN Data Block Account UnHold XML of Request"

    ''' <summary>
    ''' Builds the mode 5 release block HOLDD from the account number and the incoming RefNo, which
    ''' is the same value the hold reply returned as RefNo.
    ''' </summary>
    Private Function CreateRequestDataBlockAccountUnHoldXml(ByVal xmlDocRENVOLINRequest As System.Xml.XmlDocument, ByVal parentNodeDataBlock As System.Xml.XmlElement, ByVal xmlComeFromIntegra As System.Xml.XmlDocument) As Boolean
        Try
            Dim AcNum, HoldRefNum As String

            AcNum = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/AccountNo")
            HoldRefNum = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/RefNo")


            Dim HOLDD As System.Xml.XmlElement
            Dim DataElementHOLDD As System.Xml.XmlElement

            HOLDD = AddXMLNode(xmlDocRENVOLINRequest, parentNodeDataBlock, "HOLDD", "")
            DataElementHOLDD = AddXMLNode(xmlDocRENVOLINRequest, HOLDD, "Data", "")

            AddXMLNode(xmlDocRENVOLINRequest, DataElementHOLDD, "AcNum", AcNum) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, DataElementHOLDD, "HoldRefNum", HoldRefNum) 'OK

            Return True
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

#Region "Add RENVOLIN Data Block Account Balance Transfer XML of Request"

    ''' <summary>
    ''' Builds one FINITM block per CrDr entry of the input for mode 6. Each leg carries its own
    ''' account, currency and amount, and shares the value date, narration and reference. The
    ''' transaction code comes from configuration: the debit code for Type Dr and the credit code
    ''' for any other Type.
    ''' </summary>
    Private Function CreateRequestDataBlockAccountBalanceTransferXml(ByVal xmlDocRENVOLINRequest As System.Xml.XmlDocument, ByVal parentNodeDataBlock As System.Xml.XmlElement, ByVal xmlComeFromIntegra As System.Xml.XmlDocument) As Boolean
        Try
            Dim AcNum, TxnCur As String
            Dim TxnAmount As String
            Dim TxnCode, Nar1, Nar2 As String
            Dim Nar3, Nar4, DocNum As String
            Dim TxnCode2 As String

            Dim ValueDate, Dbcr, IsForceDebit As String

            TxnAmount = ""
            IsForceDebit = "N"

            ValueDate = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/settlementdate")
            DocNum = ""

            TxnCode = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/TxnCode")
            ' The incoming TxnCode is trimmed and upper-cased only for this test, so dv and DV
            ' both take the Narration path.
            If TxnCode.Trim.ToUpper = "DV" Then
                Nar1 = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/Narration")
            Else
                ' For any other code the narration is built from the raw TxnCode and Orderno text,
                ' for example BUY and 1234 give BUY order number 1234; surrounding spaces in
                ' TxnCode are kept.
                Nar1 = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/TxnCode") + " order number " + GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/Orderno")
            End If

            Nar2 = ""
            Nar3 = ""
            Nar4 = ""

            ' Unlike the helper reads, this path is absolute and names the root, so an input whose
            ' root is not INT_Request_AccountBalanceTransfer matches no CrDr nodes and produces a
            ' DataBlock with no FINITM at all.
            Dim nodeList As XmlNodeList = xmlComeFromIntegra.SelectNodes("/INT_Request_AccountBalanceTransfer/Data/CrDr")
            Dim node As XmlNode

            For Each node In nodeList
                Dbcr = node("Type").InnerText
                ' The comparison is exact and case-sensitive: only Dr selects the debit code,
                ' while dr, DR or an empty Type all select the credit code.
                If Dbcr = "Dr" Then
                    TxnCode2 = clsStaticParameterRENVOLIN.DbTxnCode
                Else
                    TxnCode2 = clsStaticParameterRENVOLIN.CrTxnCode
                End If
                AcNum = node("AccountNo").InnerText
                TxnCur = node("TxnCurr").InnerText
                TxnAmount = node("TxnAmount").InnerText
                ' Padded to 20 characters with the decimal point kept, as for holds; fund
                ' transfers remove the point instead.
                TxnAmount = ChangeAmount20Digit(TxnAmount)

                Dim FINITM As System.Xml.XmlElement
                Dim DataFINITM As System.Xml.XmlElement

                ' A fresh FINITM is appended for every leg, so two CrDr entries give two sibling
                ' FINITM blocks in input order.
                FINITM = AddXMLNode(xmlDocRENVOLINRequest, parentNodeDataBlock, "FINITM", "")
                DataFINITM = AddXMLNode(xmlDocRENVOLINRequest, FINITM, "Data", "")

                AddXMLNode(xmlDocRENVOLINRequest, DataFINITM, "AcNum", AcNum) 'OK
                AddXMLNode(xmlDocRENVOLINRequest, DataFINITM, "TxnCode", TxnCode2) 'OK
                AddXMLNode(xmlDocRENVOLINRequest, DataFINITM, "TxnCur", TxnCur.Trim()) 'OK
                AddXMLNode(xmlDocRENVOLINRequest, DataFINITM, "TxnAmount", TxnAmount) 'OK
                AddXMLNode(xmlDocRENVOLINRequest, DataFINITM, "ValueDate", ValueDate) 'OK
                AddXMLNode(xmlDocRENVOLINRequest, DataFINITM, "DocNum", DocNum) 'OK

                AddXMLNode(xmlDocRENVOLINRequest, DataFINITM, "Nar1", Nar1) 'OK
                AddXMLNode(xmlDocRENVOLINRequest, DataFINITM, "Nar2", Nar2) 'OK
                AddXMLNode(xmlDocRENVOLINRequest, DataFINITM, "Nar3", Nar3) 'OK
                AddXMLNode(xmlDocRENVOLINRequest, DataFINITM, "Nar4", Nar4) 'OK

                ' The Integer field is converted to text for the element, so every leg carries the
                ' same request id as the header.
                AddXMLNode(xmlDocRENVOLINRequest, DataFINITM, "TxnRef", iTxnRefNum) 'OK
                AddXMLNode(xmlDocRENVOLINRequest, DataFINITM, "IsForceDebit", IsForceDebit) 'OK
            Next

            Return True
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Builds a single FINXFR transfer from fixed From/To fields instead of CrDr legs. The debit
    ''' leg uses the To account, currency and amount, the credit leg uses the From side, amounts are
    ''' padded with the point kept, and ExRate is sent empty. Nothing in this class calls it.
    ''' </summary>
    Private Function CreateRequestDataBlockAccountBalanceTransferXml_1(ByVal xmlDocRENVOLINRequest As System.Xml.XmlDocument, ByVal parentNodeDataBlock As System.Xml.XmlElement, ByVal xmlComeFromIntegra As System.Xml.XmlDocument) As Boolean
        Try
            Dim DbAcNum, CrAcNum, DocNum As String
            Dim DbTxnCur, CrTxnCur As String
            Dim ExRate, DbTxnAmount, CrTxnAmount As String
            Dim IsForceDebit As String
            Dim DbTxnCode, CrTxnCode As String
            Dim DbValueDate, CrValueDate As String
            Dim DbNar1, DbNar2, DbNar3, DbNar4 As String
            Dim CrNar1, CrNar2, CrNar3, CrNar4 As String

            ExRate = ""
            IsForceDebit = "N"

            'Dr Side
            DbAcNum = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/ToAccountNo")
            ' The To fields feed the debit leg here, the reverse of
            ' CreateRequestDataBlockFundTransfer, where From is debited.
            DbTxnCur = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/ToCurrency")

            DbTxnAmount = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/ToAmount")
            DbTxnAmount = ChangeAmount20Digit(DbTxnAmount)


            ' Transaction codes come from configuration, not from the incoming TxnCode, which is
            ' used only for the narration text below.
            DbTxnCode = clsStaticParameterRENVOLIN.DbTxnCode
            DbValueDate = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/settlementdate")

            DocNum = ""

            DbNar1 = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/TxnCode") + " order number " + GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/Orderno")
            DbNar2 = ""
            DbNar3 = ""
            DbNar4 = ""


            'Cr Side
            CrAcNum = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/FromAccountNo")
            CrTxnCur = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/FromCurrency")

            CrTxnAmount = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/FromAmount")
            CrTxnAmount = ChangeAmount20Digit(CrTxnAmount)


            CrTxnCode = clsStaticParameterRENVOLIN.CrTxnCode
            CrValueDate = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/settlementdate")

            DocNum = ""

            CrNar1 = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/TxnCode") + " order number " + GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/Orderno")
            CrNar2 = ""
            CrNar3 = ""
            CrNar4 = ""


            Dim FINXFR As System.Xml.XmlElement
            Dim DbTxn As System.Xml.XmlElement
            Dim CrTxn As System.Xml.XmlElement
            Dim DataElementFINXFR As System.Xml.XmlElement

            FINXFR = AddXMLNode(xmlDocRENVOLINRequest, parentNodeDataBlock, "FINXFR", "")
            DataElementFINXFR = AddXMLNode(xmlDocRENVOLINRequest, FINXFR, "Data", "")
            DbTxn = AddXMLNode(xmlDocRENVOLINRequest, DataElementFINXFR, "DbTxn", "")
            CrTxn = AddXMLNode(xmlDocRENVOLINRequest, DataElementFINXFR, "CrTxn", "")

            AddXMLNode(xmlDocRENVOLINRequest, DataElementFINXFR, "ExRate", ExRate) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, DataElementFINXFR, "IsForceDebit", IsForceDebit) 'OK


            'Dr Side
            AddXMLNode(xmlDocRENVOLINRequest, DbTxn, "AcNum", DbAcNum) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, DbTxn, "TxnCode", DbTxnCode) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, DbTxn, "TxnCur", DbTxnCur.Trim()) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, DbTxn, "TxnAmount", DbTxnAmount) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, DbTxn, "ValueDate", DbValueDate) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, DbTxn, "DocNum", DocNum) 'OK

            AddXMLNode(xmlDocRENVOLINRequest, DbTxn, "Nar1", DbNar1) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, DbTxn, "Nar2", DbNar2) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, DbTxn, "Nar3", DbNar3) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, DbTxn, "Nar4", DbNar4) 'OK

            AddXMLNode(xmlDocRENVOLINRequest, CrTxn, "AcNum", CrAcNum) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, CrTxn, "TxnCode", CrTxnCode) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, CrTxn, "TxnCur", CrTxnCur.Trim()) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, CrTxn, "TxnAmount", CrTxnAmount) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, CrTxn, "ValueDate", CrValueDate) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, CrTxn, "DocNum", DocNum) 'OK

            AddXMLNode(xmlDocRENVOLINRequest, CrTxn, "Nar1", CrNar1) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, CrTxn, "Nar2", CrNar2) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, CrTxn, "Nar3", CrNar3) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, CrTxn, "Nar4", CrNar4) 'OK

            Return True

        Catch ex As Exception
            Throw ex
        End Try
    End Function

#End Region

#Region "Add RENVOLIN Data Block Fund Transfer XML of Request"

    ''' <summary>
    ''' Builds the mode 61 FINXFR transfer: one Data entry debiting the From account and crediting
    ''' the To account, plus a second Data entry for charges when the input asks for it. Amounts and
    ''' the fixed rate are sent as digit strings without a decimal point, IsForceDebit is always Y,
    ''' and the customer number is attached to each Data entry.
    ''' </summary>
    Private Function CreateRequestDataBlockFundTransfer(ByVal xmlDocRENVOLINRequest As System.Xml.XmlDocument, ByVal parentNodeDataBlock As System.Xml.XmlElement, ByVal xmlComeFromIntegra As System.Xml.XmlDocument) As Boolean
        Try
            Dim DbAcNum, CrAcNum, DocNum As String
            Dim DbTxnCur, CrTxnCur As String
            Dim DbTxnAmount, CrTxnAmount, ExRate As String
            Dim IsForceDebit As String
            Dim DbTxnCode, CrTxnCode As String
            Dim DbValueDate, CrValueDate As String
            Dim DbNar1, DbNar2, DbNar3, DbNar4 As String
            Dim CrNar1, CrNar2, CrNar3, CrNar4 As String
            Dim ChargesAmount, ChargesIncomeAccount As String
            Dim CustId As String

            ' The fixed rate 1.000 is padded to 20 characters and then loses its point, giving
            ' fifteen zeros followed by 1000, 19 characters in all.
            ExRate = ChangeAmount20Digit("1.000").Replace(".", "")
            IsForceDebit = "Y"

            'Dr Side
            CustId = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/CustID")
            DbAcNum = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/FromAccountNo")
            DbTxnCur = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/FromCurrency")
            DbTxnAmount = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/FromAmount")
            ' Padding happens before the point is removed, so 1500.50 becomes thirteen zeros and
            ' 1500.50, then 0000000000000150050 (19 digits). An amount without a point stays at 20
            ' digits, so the length depends on the input format.
            DbTxnAmount = ChangeAmount20Digit(DbTxnAmount).Replace(".", "")

            ' Debit and credit transaction codes come from configuration; the charges leg below
            ' reuses the same two codes.
            DbTxnCode = clsStaticParameterRENVOLIN.DbTxnCode
            DbValueDate = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/settlementdate")

            DocNum = ""

            ' The four narration lines are read once per side from the same input elements, so
            ' debit and credit legs carry identical narrations; all four elements must be present
            ' or the read throws.
            DbNar1 = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/Narration1")
            DbNar2 = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/Narration2")
            DbNar3 = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/Narration3")
            DbNar4 = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/Narration4")


            'Cr Side
            CrAcNum = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/ToAccountNo")
            CrTxnCur = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/ToCurrency")
            CrTxnAmount = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/ToAmount")
            CrTxnAmount = ChangeAmount20Digit(CrTxnAmount).Replace(".", "")

            CrTxnCode = clsStaticParameterRENVOLIN.CrTxnCode
            CrValueDate = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/settlementdate")

            DocNum = ""

            CrNar1 = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/Narration1")
            CrNar2 = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/Narration2")
            CrNar3 = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/Narration3")
            CrNar4 = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/Narration4")

            Dim FINXFR As System.Xml.XmlElement
            Dim DbTxn As System.Xml.XmlElement
            Dim CrTxn As System.Xml.XmlElement
            Dim DataElementFINXFR As System.Xml.XmlElement

            ' DbTxn and CrTxn are appended before ExRate, IsForceDebit and CustNum, which fixes
            ' their order inside Data.
            FINXFR = AddXMLNode(xmlDocRENVOLINRequest, parentNodeDataBlock, "FINXFR", "")
            DataElementFINXFR = AddXMLNode(xmlDocRENVOLINRequest, FINXFR, "Data", "")

            DbTxn = AddXMLNode(xmlDocRENVOLINRequest, DataElementFINXFR, "DbTxn", "")
            CrTxn = AddXMLNode(xmlDocRENVOLINRequest, DataElementFINXFR, "CrTxn", "")

            AddXMLNode(xmlDocRENVOLINRequest, DataElementFINXFR, "ExRate", ExRate) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, DataElementFINXFR, "IsForceDebit", IsForceDebit) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, DataElementFINXFR, "CustNum", CustId) 'OK

            'Dr Side
            AddXMLNode(xmlDocRENVOLINRequest, DbTxn, "AcNum", DbAcNum) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, DbTxn, "TxnCode", DbTxnCode) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, DbTxn, "TxnCur", DbTxnCur.Trim()) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, DbTxn, "TxnAmount", DbTxnAmount) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, DbTxn, "ValueDate", DbValueDate) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, DbTxn, "DocNum", DocNum) 'OK

            AddXMLNode(xmlDocRENVOLINRequest, DbTxn, "Nar1", DbNar1) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, DbTxn, "Nar2", DbNar2) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, DbTxn, "Nar3", DbNar3) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, DbTxn, "Nar4", DbNar4) 'OK

            'Cr Side
            AddXMLNode(xmlDocRENVOLINRequest, CrTxn, "AcNum", CrAcNum) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, CrTxn, "TxnCode", CrTxnCode) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, CrTxn, "TxnCur", CrTxnCur.Trim()) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, CrTxn, "TxnAmount", CrTxnAmount) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, CrTxn, "ValueDate", CrValueDate) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, CrTxn, "DocNum", DocNum) 'OK

            AddXMLNode(xmlDocRENVOLINRequest, CrTxn, "Nar1", CrNar1) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, CrTxn, "Nar2", CrNar2) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, CrTxn, "Nar3", CrNar3) 'OK
            AddXMLNode(xmlDocRENVOLINRequest, CrTxn, "Nar4", CrNar4) 'OK

            ' This lookup uses its own relative path without the helper, so it finds the flag only
            ' when the input root is named INT_Request_FundTransfer; any other root, or no flag
            ' element, means no charges leg.
            Dim ndChargesCheck As XmlNode = xmlComeFromIntegra.SelectSingleNode("INT_Request_FundTransfer/Data/IsChargesApplicable")

            If Not ndChargesCheck Is Nothing Then
                ' Only the exact text 1 adds the charges leg; 0, an empty value or any other text
                ' skips it. When it is 1, ChargesAmount and ChargesIncomeAccount must both exist
                ' or the read throws.
                If ndChargesCheck.InnerText = "1" Then

                    ChargesAmount = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/ChargesAmount")
                    ChargesAmount = ChangeAmount20Digit(ChargesAmount).Replace(".", "")
                    ChargesIncomeAccount = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/ChargesIncomeAccount")
                    ' The charges go into a second Data entry under the same FINXFR, so the host
                    ' reply carries two legs, which RENVOLINRespToIntegraResFundTransfer numbers
                    ' Leg 1 and Leg 2 in its error text.
                    DataElementFINXFR = AddXMLNode(xmlDocRENVOLINRequest, FINXFR, "Data", "")

                    DbTxn = AddXMLNode(xmlDocRENVOLINRequest, DataElementFINXFR, "DbTxn", "")
                    CrTxn = AddXMLNode(xmlDocRENVOLINRequest, DataElementFINXFR, "CrTxn", "")

                    AddXMLNode(xmlDocRENVOLINRequest, DataElementFINXFR, "ExRate", ExRate) 'OK
                    AddXMLNode(xmlDocRENVOLINRequest, DataElementFINXFR, "IsForceDebit", IsForceDebit) 'OK
                    AddXMLNode(xmlDocRENVOLINRequest, DataElementFINXFR, "CustNum", CustId) 'OK

                    AddXMLNode(xmlDocRENVOLINRequest, DbTxn, "AcNum", DbAcNum) 'OK
                    AddXMLNode(xmlDocRENVOLINRequest, DbTxn, "TxnCode", DbTxnCode) 'OK
                    AddXMLNode(xmlDocRENVOLINRequest, DbTxn, "TxnCur", DbTxnCur.Trim()) 'OK
                    AddXMLNode(xmlDocRENVOLINRequest, DbTxn, "TxnAmount", ChargesAmount) 'OK
                    AddXMLNode(xmlDocRENVOLINRequest, DbTxn, "ValueDate", DbValueDate) 'OK
                    AddXMLNode(xmlDocRENVOLINRequest, DbTxn, "DocNum", DocNum) 'OK

                    AddXMLNode(xmlDocRENVOLINRequest, DbTxn, "Nar1", DbNar1) 'OK
                    AddXMLNode(xmlDocRENVOLINRequest, DbTxn, "Nar2", DbNar2) 'OK
                    AddXMLNode(xmlDocRENVOLINRequest, DbTxn, "Nar3", DbNar3) 'OK
                    AddXMLNode(xmlDocRENVOLINRequest, DbTxn, "Nar4", DbNar4) 'OK

                    ' The charge is debited from the customer's debit account and credited to the
                    ' income account, both in the debit currency, using the same transaction
                    ' codes, value dates and narrations as the main leg.
                    AddXMLNode(xmlDocRENVOLINRequest, CrTxn, "AcNum", ChargesIncomeAccount)
                    AddXMLNode(xmlDocRENVOLINRequest, CrTxn, "TxnCode", CrTxnCode)
                    AddXMLNode(xmlDocRENVOLINRequest, CrTxn, "TxnCur", DbTxnCur.Trim())
                    AddXMLNode(xmlDocRENVOLINRequest, CrTxn, "TxnAmount", ChargesAmount)
                    AddXMLNode(xmlDocRENVOLINRequest, CrTxn, "ValueDate", CrValueDate)
                    AddXMLNode(xmlDocRENVOLINRequest, CrTxn, "DocNum", DocNum)

                    AddXMLNode(xmlDocRENVOLINRequest, CrTxn, "Nar1", CrNar1) 'OK
                    AddXMLNode(xmlDocRENVOLINRequest, CrTxn, "Nar2", CrNar2) 'OK
                    AddXMLNode(xmlDocRENVOLINRequest, CrTxn, "Nar3", CrNar3) 'OK
                    AddXMLNode(xmlDocRENVOLINRequest, CrTxn, "Nar4", CrNar4) 'OK
                End If
            End If

            Return True

        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

#Region "Add RENVOLIN Data Block ExchangeRate XML of Request"

    ''' <summary>
    ''' Builds FXRATE for mode 62 by copying the incoming Data elements into it as they are, without
    ''' reading or checking their fields.
    ''' </summary>
    Private Function CreateRequestDataBlockExchangeRateXml(ByVal xmlDocRENVOLINRequest As System.Xml.XmlDocument, ByVal parentNodeDataBlock As System.Xml.XmlElement, ByVal xmlComeFromIntegra As System.Xml.XmlDocument) As Boolean
        Try

            Dim strDataContent As New System.Text.StringBuilder
            Dim FXRATE As System.Xml.XmlElement
            ' GetElementsByTagName collects every element named Data at any depth, in document
            ' order, and each one's full OuterXml is appended to the buffer.
            Dim nodeList As XmlNodeList = xmlComeFromIntegra.GetElementsByTagName("Data")

            For Each cnode As XmlElement In nodeList
                strDataContent.Append(cnode.OuterXml)
            Next

            FXRATE = AddXMLNode(xmlDocRENVOLINRequest, parentNodeDataBlock, "FXRATE", "")

            parentNodeDataBlock.AppendChild(FXRATE)
            ' Setting InnerXml parses the collected text into child nodes of FXRATE; text that is
            ' not well-formed XML fragments throws here.
            FXRATE.InnerXml = strDataContent.ToString()

            Return True

        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

#Region "Add RENVOLIN Data Block MessageGeneration XML of Request"

    ''' <summary>
    ''' Builds SWTGEN for mode 63 by copying the incoming Data elements, then replaces four of the
    ''' copied fields: SenderReference gets a database sequence appended, Branch takes the
    ''' configured branch code, PayingAmount becomes a 19- or 20-digit string without a point, and
    ''' NostroHostRef takes the configured value.
    ''' </summary>
    Private Function CreateRequestDataBlockMessageGenerationXml(ByVal xmlDocRENVOLINRequest As System.Xml.XmlDocument, ByVal parentNodeDataBlock As System.Xml.XmlElement, ByVal xmlComeFromIntegra As System.Xml.XmlDocument) As Boolean
        Try

            Dim strDataContent As New System.Text.StringBuilder
            Dim SwiftMsg As System.Xml.XmlElement
            Dim nodeList As XmlNodeList = xmlComeFromIntegra.GetElementsByTagName("Data")
            ' Both values are read from the input before copying, so the replacements below are
            ' built from the caller's original text.
            Dim custReference As String = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/SenderReference")
            Dim payingAmount As String = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/PayingAmount")

            ' Same padding and point removal as fund transfers: 250.00 becomes
            ' 0000000000000025000.
            payingAmount = ChangeAmount20Digit(payingAmount).Replace(".", "")
            For Each cnode As XmlElement In nodeList
                strDataContent.Append(cnode.OuterXml)
            Next

            SwiftMsg = AddXMLNode(xmlDocRENVOLINRequest, parentNodeDataBlock, "SWTGEN", "")

            parentNodeDataBlock.AppendChild(SwiftMsg)
            SwiftMsg.InnerXml = strDataContent.ToString()

            'Modification For SenderReference
            Dim NodeReplaceSenRef As XmlElement = xmlDocRENVOLINRequest.SelectSingleNode("Request/DataBlock/SWTGEN/Data/SenderReference")
            ' These lookups run against the newly built request and take the first SWTGEN Data.
            ' All seven elements must have been present in the incoming Data, because each is used
            ' below as the node to remove or as the anchor to insert before.
            Dim NodeReplaceBranch As XmlElement = xmlDocRENVOLINRequest.SelectSingleNode("Request/DataBlock/SWTGEN/Data/Branch")
            Dim NodeReplaceNostroHostRef As XmlElement = xmlDocRENVOLINRequest.SelectSingleNode("Request/DataBlock/SWTGEN/Data/NostroHostRef")
            Dim NodeReplaceAddInfo As XmlElement = xmlDocRENVOLINRequest.SelectSingleNode("Request/DataBlock/SWTGEN/Data/AddInfo")

            Dim NodeReplaceDebitAcNumber As XmlElement = xmlDocRENVOLINRequest.SelectSingleNode("Request/DataBlock/SWTGEN/Data/DebitAcNumber")
            Dim NodeReplacePayingAmount As XmlElement = xmlDocRENVOLINRequest.SelectSingleNode("Request/DataBlock/SWTGEN/Data/PayingAmount")
            Dim NodeReplaceOurChargeCur As XmlElement = xmlDocRENVOLINRequest.SelectSingleNode("Request/DataBlock/SWTGEN/Data/OurChargeCur")

            ' Parent under which every replacement is removed and re-inserted.
            Dim NodeInsertBefore As XmlElement = xmlDocRENVOLINRequest.SelectSingleNode("Request/DataBlock/SWTGEN/Data")
            Dim NodeNewElement As XmlElement

            ' Each replacement removes the old element and inserts the new one before the next
            ' field in the message. The steps must stay in this order because SenderReference is
            ' anchored on the old Branch element, which is removed only in the following step.
            NodeInsertBefore.RemoveChild(NodeReplaceSenRef)
            NodeNewElement = xmlDocRENVOLINRequest.CreateElement("SenderReference")
            ' The caller's reference and a number from usp_GetSenderRefnoforSwiftMesg joined by a
            ' slash, so REF1 and 77 give REF1/77.
            NodeNewElement.InnerText = custReference + "/" + GenerateSenderRefNumber()
            NodeInsertBefore.InsertBefore(NodeNewElement, NodeReplaceBranch)

            ' Branch is re-inserted before DebitAcNumber, so the copied Data must contain
            ' DebitAcNumber as the anchor.
            NodeInsertBefore.RemoveChild(NodeReplaceBranch)
            NodeNewElement = xmlDocRENVOLINRequest.CreateElement("Branch")
            NodeNewElement.InnerText = clsStaticParameterRENVOLIN.BrCode
            NodeInsertBefore.InsertBefore(NodeNewElement, NodeReplaceDebitAcNumber)

            ' The padded PayingAmount is inserted before OurChargeCur, keeping it in the same
            ' position.
            NodeInsertBefore.RemoveChild(NodeReplacePayingAmount)
            NodeNewElement = xmlDocRENVOLINRequest.CreateElement("PayingAmount")
            NodeNewElement.InnerText = payingAmount
            NodeInsertBefore.InsertBefore(NodeNewElement, NodeReplaceOurChargeCur)

            ' NostroHostRef is inserted before AddInfo with the configured value, whatever the
            ' caller sent.
            NodeInsertBefore.RemoveChild(NodeReplaceNostroHostRef)
            NodeNewElement = xmlDocRENVOLINRequest.CreateElement("NostroHostRef")
            NodeNewElement.InnerText = clsStaticParameterRENVOLIN.NostroHostRef
            NodeInsertBefore.InsertBefore(NodeNewElement, NodeReplaceAddInfo)

            Return True

        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region


#End Region

#Region "Response Section"

    ''' <summary>
    ''' Copies the children of the first DataHead element found anywhere in the host reply into a
    ''' new DataHead under the given parent. When the reply has no DataHead, nothing is added.
    ''' Always returns True.
    ''' </summary>
    Private Function AddDataHeadInIntegraResXML(ByVal xmlLDocForIntegraResponse As System.Xml.XmlDocument, ByVal xmlDocFWResponse As System.Xml.XmlDocument, ByVal rootNodeData As System.Xml.XmlElement) As Boolean

        If xmlDocFWResponse.GetElementsByTagName("DataHead").Count > 0 Then
            Dim nodeDataHead As XmlElement = AddXMLNode(xmlLDocForIntegraResponse, rootNodeData, "DataHead")
            nodeDataHead.InnerXml = xmlDocFWResponse.GetElementsByTagName("DataHead").Item(0).InnerXml
        End If

        Return True
    End Function

#Region "getResponseFromRENVOLINByInterfaceName"

    ''' <summary>
    ''' Sends the built request through clsRENVOLINConnector and passes the reply to the converter
    ''' for the same mode. Any exception thrown while sending or converting is caught here and
    ''' turned into a Status F document carrying the communication-failed code, so callers never see
    ''' the exception itself. A mode with no case returns an empty XmlDocument.
    ''' </summary>
    Private Function GetResponseFromRENVOLINByInterfaceName(ByVal xmlDocRENVOLINRequest As System.Xml.XmlDocument, ByVal xmlComeFromIntegra As System.Xml.XmlDocument, ByVal iInterface_Mode As Integer, ByVal iRequest_Id As Integer) As System.Xml.XmlDocument
        Dim xmlDocRENVOLINResponse As New System.Xml.XmlDocument
        Dim xmlDocRENVOLINResToIntegra As New System.Xml.XmlDocument
        Dim objclsRENVOLINConnector As New clsRENVOLINConnector
        Try
            Select Case iInterface_Mode
                Case Interface_Name.L3Creatation
                    Dim xmlDocBankCreatationNOBReq As New System.Xml.XmlDocument
                    Dim xmlDocBankCreatationNOBResp As New System.Xml.XmlDocument
                    Dim xmlDocL3CreatationNOBResp As New System.Xml.XmlDocument
                    ' Mode 0 needs both customer details and account details. Building the second
                    ' request creates a new request row and resets iTxnRefNum, after the first
                    ' request has already been built with the original id.
                    xmlDocBankCreatationNOBReq = GenerateBankCreateionXMLByL3CreationXML(xmlComeFromIntegra)

                    ' The mode 0 request is stored again with code 2 against the original request
                    ' id, just before sending.
                    objclsDBUpdate.SaveRequestResponseXML(iRequest_Id, 2, xmlDocRENVOLINRequest.InnerXml)

                    ' First call: the mode 0 request goes out with mode 0, and its reply is what
                    ' the converter reads for customer fields.
                    xmlDocL3CreatationNOBResp = objclsRENVOLINConnector.GetRENVOLINResponse(xmlDocRENVOLINRequest, xmlComeFromIntegra, iInterface_Mode, iRequest_Id)

                    ' The built bank request is stored with code 4 against the original request id
                    ' before it is sent.
                    objclsDBUpdate.SaveRequestResponseXML(iRequest_Id, 4, xmlDocBankCreatationNOBReq.InnerXml)

                    ' Second call: the bank request is sent as mode 1, and its reply is what the
                    ' converter reads for address fields.
                    xmlDocBankCreatationNOBResp = objclsRENVOLINConnector.GetRENVOLINResponse(xmlDocBankCreatationNOBReq, xmlComeFromIntegra, Interface_Name.BankCreation, iRequest_Id)
                    ' Arguments are passed as first reply, then second reply, matching the
                    ' converter's parameters for the customer-detail reply and the account reply.
                    xmlDocRENVOLINResToIntegra = RENVOLINRespToIntegraResL3Creatation(xmlDocL3CreatationNOBResp, xmlDocBankCreatationNOBResp, xmlComeFromIntegra, iInterface_Mode)

                    Exit Select
                Case Interface_Name.BankCreation
                    xmlDocRENVOLINResponse = objclsRENVOLINConnector.GetRENVOLINResponse(xmlDocRENVOLINRequest, xmlComeFromIntegra, iInterface_Mode, iRequest_Id)

                    xmlDocRENVOLINResToIntegra = RENVOLINRespToIntegraResBankCreation(xmlDocRENVOLINResponse, xmlComeFromIntegra, iInterface_Mode)
                    Exit Select
                Case Interface_Name.Currency
                    xmlDocRENVOLINResponse = objclsRENVOLINConnector.GetRENVOLINResponse(xmlDocRENVOLINRequest, xmlComeFromIntegra, iInterface_Mode, iRequest_Id)

                    xmlDocRENVOLINResToIntegra = RENVOLINRespToIntegraResCurrency(xmlDocRENVOLINResponse, xmlComeFromIntegra, iInterface_Mode)
                    Exit Select
                Case Interface_Name.AccountBalance
                    xmlDocRENVOLINResponse = objclsRENVOLINConnector.GetRENVOLINResponse(xmlDocRENVOLINRequest, xmlComeFromIntegra, iInterface_Mode, iRequest_Id)

                    xmlDocRENVOLINResToIntegra = RENVOLINRespToIntegraResAccountBalance(xmlDocRENVOLINResponse, xmlComeFromIntegra, iInterface_Mode)
                    Exit Select
                Case Interface_Name.AccountHold
                    xmlDocRENVOLINResponse = objclsRENVOLINConnector.GetRENVOLINResponse(xmlDocRENVOLINRequest, xmlComeFromIntegra, iInterface_Mode, iRequest_Id)

                    xmlDocRENVOLINResToIntegra = RENVOLINRespToIntegraResAccountHold(xmlDocRENVOLINResponse, xmlComeFromIntegra, iInterface_Mode)
                    Exit Select
                Case Interface_Name.AccountUnHold
                    xmlDocRENVOLINResponse = objclsRENVOLINConnector.GetRENVOLINResponse(xmlDocRENVOLINRequest, xmlComeFromIntegra, iInterface_Mode, iRequest_Id)

                    xmlDocRENVOLINResToIntegra = RENVOLINRespToIntegraResAccountUnHold(xmlDocRENVOLINResponse, xmlComeFromIntegra, iInterface_Mode)
                    Exit Select
                Case Interface_Name.AccountBalanceTransfer
                    xmlDocRENVOLINResponse = objclsRENVOLINConnector.GetRENVOLINResponse(xmlDocRENVOLINRequest, xmlComeFromIntegra, iInterface_Mode, iRequest_Id)

                    xmlDocRENVOLINResToIntegra = RENVOLINRespToIntegraResAccountBalanceTransfer(xmlDocRENVOLINResponse, xmlComeFromIntegra, iInterface_Mode)
                    Exit Select
                Case Interface_Name.FundTransfer
                    xmlDocRENVOLINResponse = objclsRENVOLINConnector.GetRENVOLINResponse(xmlDocRENVOLINRequest, xmlComeFromIntegra, iInterface_Mode, iRequest_Id)

                    xmlDocRENVOLINResToIntegra = RENVOLINRespToIntegraResFundTransfer(xmlDocRENVOLINResponse, xmlComeFromIntegra, iInterface_Mode)
                    Exit Select
                Case Interface_Name.ExchangeRate
                    xmlDocRENVOLINResponse = objclsRENVOLINConnector.GetRENVOLINResponse(xmlDocRENVOLINRequest, xmlComeFromIntegra, iInterface_Mode, iRequest_Id)

                    xmlDocRENVOLINResToIntegra = RENVOLINRespToIntegraResExchangeRate(xmlDocRENVOLINResponse, xmlComeFromIntegra, iInterface_Mode)
                    Exit Select
                Case Interface_Name.ChargeMessageGeneration
                    xmlDocRENVOLINResponse = objclsRENVOLINConnector.GetRENVOLINResponse(xmlDocRENVOLINRequest, xmlComeFromIntegra, iInterface_Mode, iRequest_Id)

                    xmlDocRENVOLINResToIntegra = RENVOLINRespToIntegraResMessageGeneration(xmlDocRENVOLINResponse, xmlComeFromIntegra, iInterface_Mode)
                    Exit Select
            End Select

            Return xmlDocRENVOLINResToIntegra

        Catch ex As Exception
            ' Sending failures and any other exception in this method are all reported with the
            ' communication-failed code; GenerateErrorXml prefixes the description with RENVOLIN
            ' when that code equals COMMUNICATIONFAILED.
            Dim strErrorMsg As String = clsStaticParameter.ErrorRespCodeCommunicationFailed
            Return GenerateErrorXml(iInterface_Mode, strErrorMsg)

        End Try


    End Function

#End Region

#Region "RENVOLINRespToIntegraResL3Creatation"

    ''' <summary>
    ''' Merges the two mode 0 replies. Each reply's header status goes through
    ''' GetStatusRENVOLINResponse and each response code through the error table. Only when both are
    ''' S does it return the customer fields from the first reply's CIFBD and the address fields
    ''' from the second reply's ACEAU; otherwise it returns Status F with the combined error text.
    ''' </summary>
    Private Function RENVOLINRespToIntegraResL3Creatation(ByVal xmlDocL3CreatationNOBResp As System.Xml.XmlDocument, ByVal xmlDocBankCreatationNOBResp As System.Xml.XmlDocument, ByVal xmlComeFromIntegra As System.Xml.XmlDocument, ByVal iInterface_Mode As Integer) As System.Xml.XmlDocument
        Dim xmlDocRENVOLINResToIntegra As New System.Xml.XmlDocument
        Dim nodeRoot As System.Xml.XmlElement
        Dim nodeHeader As System.Xml.XmlElement
        Dim nodeData As System.Xml.XmlElement
        Dim strRootElement As String

        Dim CustDetailError1 As String = ""
        Dim CustACreateError As String = ""

        Dim CustDetailStat1 As String
        Dim CustACreateStat As String



        Dim ErrorDesc As String

        Try


            ' The root name comes from the mode, so mode 0 produces
            ' INT_Response_GetCustomerDetails.
            strRootElement = CreateRootElementForIntegraResponse(xmlDocRENVOLINResToIntegra, iInterface_Mode)

            nodeRoot = xmlDocRENVOLINResToIntegra.CreateElement(strRootElement)
            xmlDocRENVOLINResToIntegra.AppendChild(nodeRoot)

            nodeHeader = AddXMLNode(xmlDocRENVOLINResToIntegra, nodeRoot, "Header", "")
            nodeData = AddXMLNode(xmlDocRENVOLINResToIntegra, nodeRoot, "Data", "")

            Dim HostResponseCode As String = ""
            Dim HostStatusNode As String = ""
            Dim HostStatus As String = ""
            Dim HostResCodeNode As String = ""

            Dim HostResponseCodeBank As String = ""
            Dim HostStatusNodeBank As String = ""
            Dim HostStatusBank As String = ""
            Dim HostResCodeNodeBank As String = ""

            'Get the statu and error desc for Bank creation
            HostStatusNodeBank = "/Header/HostStatus"
            HostResCodeNodeBank = "/Header/HostResponseCode"
            ' Both header reads use the root-relative helper; a reply missing HostStatus or
            ' HostResponseCode throws and ends in the catch below with the transformation error
            ' code.
            HostResponseCodeBank = GetSingleNodeTextbyNodePath(xmlDocBankCreatationNOBResp, HostResCodeNodeBank)
            HostStatusBank = GetSingleNodeTextbyNodePath(xmlDocBankCreatationNOBResp, HostStatusNodeBank)

            CustACreateStat = GetStatusRENVOLINResponse(HostStatusBank)
            CustACreateError = GetErrorDescByRespCode(HostResponseCodeBank)

            'Get the statu and error desc for Level3 creation
            HostStatusNode = "/Header/HostStatus"
            HostResCodeNode = "/Header/HostResponseCode"
            HostResponseCode = GetSingleNodeTextbyNodePath(xmlDocL3CreatationNOBResp, HostResCodeNode)
            HostStatus = GetSingleNodeTextbyNodePath(xmlDocL3CreatationNOBResp, HostStatusNode)

            CustDetailStat1 = GetStatusRENVOLINResponse(HostStatus)
            CustDetailError1 = GetErrorDescByRespCode(HostResponseCode)

            ErrorDesc = ""
            'Calulate message
            If (CustDetailStat1 <> "S" And CustACreateStat <> "S") Then
                ErrorDesc = CustDetailError1 + "  /n " + CustACreateError
            ElseIf (CustDetailStat1 <> "S") Then
                ErrorDesc = CustDetailError1
            ElseIf (CustACreateStat <> "S") Then
                ErrorDesc = CustACreateError
            End If

            ' The success branch reads every field below without checking whether it exists; one
            ' missing element in either reply throws, and the whole answer becomes the
            ' transformation error document instead of a partial one.
            If (CustDetailStat1 = "S" And CustACreateStat = "S") Then

                Dim CustNumNode As String = ""
                Dim CustNum As String = ""
                Dim BrCodeNode As String = ""
                Dim BrCode As String = ""
                Dim AcShortNameNode As String = ""
                Dim AcShortName As String = ""
                Dim GenderNode As String = ""
                Dim Gender As String = ""
                Dim DateofBirthNode As String = ""
                Dim DateofBirth As String = ""
                Dim PPExpDateNode As String = ""
                Dim PPExpDate As String = ""
                Dim NationalityNode As String = ""
                Dim Nationality As String = ""
                Dim Address1Node As String = ""
                Dim Address1 As String = ""
                Dim Address2Node As String = ""
                Dim Address2 As String = ""
                Dim Address3Node As String = ""
                Dim Address3 As String = ""
                Dim Address4Node As String = ""
                Dim Address4 As String = ""
                Dim Address5Node As String = ""
                Dim Address5 As String = ""
                Dim CountryCodeNode As String = ""
                Dim CountryCode As String = ""
                Dim SalutationNode, Salutation, CustName, CustNameNode, SurName, SurNameNode, PPNumNode, PPNum, IDNumNode, IDNum As String

                'CIFBD
                CustNumNode = "/DataBlock/CIFBD/Data/CustNum"
                ' Customer fields come only from the first reply, so CustID, name, identity and
                ' nationality data reflect the mode 0 call.
                CustNum = GetSingleNodeTextbyNodePath(xmlDocL3CreatationNOBResp, CustNumNode)

                BrCodeNode = "/DataBlock/CIFBD/Data/BranchCode"
                BrCode = GetSingleNodeTextbyNodePath(xmlDocL3CreatationNOBResp, BrCodeNode)

                SalutationNode = "/DataBlock/CIFBD/Data/Salutation"
                Salutation = GetSingleNodeTextbyNodePath(xmlDocL3CreatationNOBResp, SalutationNode)
                CustNameNode = "/DataBlock/CIFBD/Data/CustName"
                CustName = GetSingleNodeTextbyNodePath(xmlDocL3CreatationNOBResp, CustNameNode)
                SurNameNode = "/DataBlock/CIFBD/Data/SurName"
                SurName = GetSingleNodeTextbyNodePath(xmlDocL3CreatationNOBResp, SurNameNode)

                AcShortNameNode = "/DataBlock/CIFBD/Data/AcShortName"
                AcShortName = GetSingleNodeTextbyNodePath(xmlDocL3CreatationNOBResp, AcShortNameNode)

                GenderNode = "/DataBlock/CIFBD/Data/Gender"
                Gender = GetSingleNodeTextbyNodePath(xmlDocL3CreatationNOBResp, GenderNode)

                DateofBirthNode = "/DataBlock/CIFBD/Data/DateofBirth"
                DateofBirth = GetSingleNodeTextbyNodePath(xmlDocL3CreatationNOBResp, DateofBirthNode)

                PPNumNode = "/DataBlock/CIFBD/Data/PPNum"
                PPNum = GetSingleNodeTextbyNodePath(xmlDocL3CreatationNOBResp, PPNumNode)

                IDNumNode = "/DataBlock/CIFBD/Data/IDNum"
                IDNum = GetSingleNodeTextbyNodePath(xmlDocL3CreatationNOBResp, IDNumNode)

                PPExpDateNode = "/DataBlock/CIFBD/Data/PPExpDate"
                PPExpDate = GetSingleNodeTextbyNodePath(xmlDocL3CreatationNOBResp, PPExpDateNode)

                NationalityNode = "/DataBlock/CIFBD/Data/Nationality"
                Nationality = GetSingleNodeTextbyNodePath(xmlDocL3CreatationNOBResp, NationalityNode)

                'ACEAU
                Address1Node = "/DataBlock/ACEAU/Data/Address1"
                ' Address lines and country come only from the second reply's ACEAU block.
                Address1 = GetSingleNodeTextbyNodePath(xmlDocBankCreatationNOBResp, Address1Node)

                Address2Node = "/DataBlock/ACEAU/Data/Address2"
                Address2 = GetSingleNodeTextbyNodePath(xmlDocBankCreatationNOBResp, Address2Node)

                Address3Node = "/DataBlock/ACEAU/Data/Address3"
                Address3 = GetSingleNodeTextbyNodePath(xmlDocBankCreatationNOBResp, Address3Node)

                Address4Node = "/DataBlock/ACEAU/Data/Address4"
                Address4 = GetSingleNodeTextbyNodePath(xmlDocBankCreatationNOBResp, Address4Node)

                Address5Node = "/DataBlock/ACEAU/Data/Address5"
                Address5 = GetSingleNodeTextbyNodePath(xmlDocBankCreatationNOBResp, Address5Node)

                CountryCodeNode = "/DataBlock/ACEAU/Data/CountryCode"
                CountryCode = GetSingleNodeTextbyNodePath(xmlDocBankCreatationNOBResp, CountryCodeNode)

                'generate the response xml
                AddXMLNode(xmlDocRENVOLINResToIntegra, nodeData, "Status", "S")
                ' ErrorDesc is written even on success and holds an empty string in that case,
                ' since it is set only when a status is not S.
                AddXMLNode(xmlDocRENVOLINResToIntegra, nodeData, "ErrorDesc", ErrorDesc)
                AddXMLNode(xmlDocRENVOLINResToIntegra, nodeData, "CustID", CustNum)
                AddXMLNode(xmlDocRENVOLINResToIntegra, nodeData, "BranchCode", BrCode)
                AddXMLNode(xmlDocRENVOLINResToIntegra, nodeData, "Salutation", Salutation)
                AddXMLNode(xmlDocRENVOLINResToIntegra, nodeData, "CustName", CustName)
                AddXMLNode(xmlDocRENVOLINResToIntegra, nodeData, "SurName", SurName)
                AddXMLNode(xmlDocRENVOLINResToIntegra, nodeData, "AcShortName", AcShortName)
                AddXMLNode(xmlDocRENVOLINResToIntegra, nodeData, "Gender", Gender)
                AddXMLNode(xmlDocRENVOLINResToIntegra, nodeData, "DateofBirth", DateofBirth)
                AddXMLNode(xmlDocRENVOLINResToIntegra, nodeData, "PPNum", PPNum)
                AddXMLNode(xmlDocRENVOLINResToIntegra, nodeData, "IDNum", IDNum)
                AddXMLNode(xmlDocRENVOLINResToIntegra, nodeData, "PPExpDate", PPExpDate)
                AddXMLNode(xmlDocRENVOLINResToIntegra, nodeData, "Nationality", Nationality)
                AddXMLNode(xmlDocRENVOLINResToIntegra, nodeData, "Address1", Address1)
                AddXMLNode(xmlDocRENVOLINResToIntegra, nodeData, "Address2", Address2)
                AddXMLNode(xmlDocRENVOLINResToIntegra, nodeData, "Address3", Address3)

                AddXMLNode(xmlDocRENVOLINResToIntegra, nodeData, "Address4", Address4)
                AddXMLNode(xmlDocRENVOLINResToIntegra, nodeData, "Address5", Address5)
                AddXMLNode(xmlDocRENVOLINResToIntegra, nodeData, "Country", CountryCode)
            Else
                'Generate XMl for the Sys error
                AddXMLNode(xmlDocRENVOLINResToIntegra, nodeData, "Status", "F")
                ' The failure answer carries just Status and ErrorDesc, without any customer
                ' fields.
                AddXMLNode(xmlDocRENVOLINResToIntegra, nodeData, "ErrorDesc", ErrorDesc)
            End If

        Catch ex As Exception

            ' Any exception during conversion is reported with the transformation error code
            ' rather than the communication code used for send failures.
            Dim strErrorMsg As String = clsStaticParameter.ErrorRespCodeXMLTransformation
            Return GenerateErrorXml(iInterface_Mode, strErrorMsg)
        End Try
        Return xmlDocRENVOLINResToIntegra
    End Function

#End Region

#Region "RENVOLINRespToIntegraResBankCreationCurrency"

    ''' <summary>
    ''' Lists the customer's accounts from the ACEAS Data entries of a successful reply, one Data
    ''' element per account under the root, optionally filtered by the configured account type.
    ''' Unlike most converters there is no fixed Data element, so a success with no matching
    ''' accounts returns only the root and its empty Header.
    ''' </summary>
    Private Function RENVOLINRespToIntegraResBankCreation(ByVal xmlDocRENVOLINResponse As System.Xml.XmlDocument, ByVal xmlComeFromIntegra As System.Xml.XmlDocument, ByVal iInterface_Mode As Integer) As System.Xml.XmlDocument
        Dim xmlDocRENVOLINRespToIntegraRes As New System.Xml.XmlDocument
        Dim nodeRoot As System.Xml.XmlElement
        Dim nodeHeader As System.Xml.XmlElement
        Dim strRootElement As String
        Dim strErrorDesc As String = ""

        Dim strStatusNode As String
        Dim strErrorNode As String

        Dim strRespCode As String
        Dim strRespStatus As String

        Dim iRespStatus As Char

        'Response Variables
        Dim AcNum As String
        Dim CustName As String
        Dim AcType As String
        Dim Currency As String
        Dim BankPOA As String
        Dim AccountBalance As String
        Dim IsBlocked, IsInactive, IsDeceased, IsClosed, IsPrimary As String

        Try

            ' The root name for mode 1 is INT_Response_GetBankDetails.
            strRootElement = CreateRootElementForIntegraResponse(xmlDocRENVOLINRespToIntegraRes, iInterface_Mode)

            nodeRoot = xmlDocRENVOLINRespToIntegraRes.CreateElement(strRootElement)
            xmlDocRENVOLINRespToIntegraRes.AppendChild(nodeRoot)

            nodeHeader = AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeRoot, "Header", "")

            strErrorDesc = ""

            strStatusNode = "/Header/HostStatus"

            strErrorNode = "/Header/HostResponseCode"

            ' The overall result comes from the reply header; per-account response codes are read
            ' below, but each account's own element is written from the header-level status.
            strRespCode = GetSingleNodeTextbyNodePath(xmlDocRENVOLINResponse, strErrorNode)
            strErrorDesc = GetErrorDescByRespCode(strRespCode)

            strRespStatus = GetSingleNodeTextbyNodePath(xmlDocRENVOLINResponse, strStatusNode)
            iRespStatus = GetStatusRENVOLINResponse(strRespStatus)

            If (iRespStatus = "S") Then
                'ACEAS

                Dim nodeListACEAS As XmlNodeList = xmlDocRENVOLINResponse.SelectNodes("/Reply/DataBlock/ACEAS/Data")
                ' The path is absolute and names Reply, so a reply with a differently named root
                ' yields no accounts.
                Dim nodeACEAS As XmlNode
                For Each nodeACEAS In nodeListACEAS


                    ' An empty configured AcType keeps every account; otherwise only accounts
                    ' whose trimmed AcType equals it, ignoring case, are listed. An account entry
                    ' without an AcType element throws and the whole answer becomes the error
                    ' document.
                    If (clsStaticParameterRENVOLIN.AcType = "" Or clsStaticParameterRENVOLIN.AcType.ToUpper() = nodeACEAS("AcType").InnerText.Trim.ToUpper()) Then
                        Dim DataElementACEAS As System.Xml.XmlElement

                        ' A new Data element is created for each kept account, so the caller
                        ' receives repeated Data siblings in reply order.
                        DataElementACEAS = AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeRoot, "Data", "")

                        Dim AcRespCode, AcErrorDesc, AcRespStatus, AcStatus As String
                        ' RespCode and RespStatus must exist in every kept entry, because they are
                        ' read without a check.
                        AcRespCode = nodeACEAS("RespCode").InnerText.Trim()
                        AcErrorDesc = GetErrorDescByRespCode(AcRespCode)
                        AcRespStatus = nodeACEAS("RespStatus").InnerText.Trim()
                        AcStatus = GetStatusRENVOLINResponse(AcRespStatus)
                        If AcStatus = "S" Then

                            IsBlocked = nodeACEAS("IsBlocked").InnerText.Trim()
                            IsDeceased = nodeACEAS("IsDeceased").InnerText.Trim()
                            IsClosed = nodeACEAS("IsClosed").InnerText.Trim()
                            IsInactive = nodeACEAS("IsInactive").InnerText.Trim()

                            Dim isBankPOA As String = "N"

                            ' BankPOA is Y only when all four flags are exactly N after trimming;
                            ' the comparison is case-sensitive, so n counts as set and gives N.
                            If IsBlocked = "N" And IsInactive = "N" And IsDeceased = "N" And IsClosed = "N" Then
                                isBankPOA = "Y"
                            Else
                                isBankPOA = "N"
                            End If

                            AcNum = nodeACEAS("AcNum").InnerText
                            CustName = nodeACEAS("CustName").InnerText
                            AcType = nodeACEAS("AcType").InnerText
                            Currency = nodeACEAS("AcCur").InnerText

                            BankPOA = isBankPOA

                            ' The available balance is passed through as raw text, without the
                            ' decimal point insertion the balance enquiry applies.
                            AccountBalance = nodeACEAS("AvbBal").InnerText

                            IsPrimary = nodeACEAS("IsPrimaryAc").InnerText

                            'generate the response xml
                            AddXMLNode(xmlDocRENVOLINRespToIntegraRes, DataElementACEAS, "Status", "S")
                            AddXMLNode(xmlDocRENVOLINRespToIntegraRes, DataElementACEAS, "ErrorDesc", strErrorDesc)
                            AddXMLNode(xmlDocRENVOLINRespToIntegraRes, DataElementACEAS, "AccountNo", AcNum)
                            AddXMLNode(xmlDocRENVOLINRespToIntegraRes, DataElementACEAS, "ClientName", CustName)
                            AddXMLNode(xmlDocRENVOLINRespToIntegraRes, DataElementACEAS, "AcType", AcType)
                            AddXMLNode(xmlDocRENVOLINRespToIntegraRes, DataElementACEAS, "Currency", Currency)
                            AddXMLNode(xmlDocRENVOLINRespToIntegraRes, DataElementACEAS, "BankPOA", BankPOA)
                            AddXMLNode(xmlDocRENVOLINRespToIntegraRes, DataElementACEAS, "AccountBalance", AccountBalance)
                            AddXMLNode(xmlDocRENVOLINRespToIntegraRes, DataElementACEAS, "IsPrimary", IsPrimary)
                        Else
                            'Generate XMl for the Sys error
                            AddXMLNode(xmlDocRENVOLINRespToIntegraRes, DataElementACEAS, "Status", "F")
                            AddXMLNode(xmlDocRENVOLINRespToIntegraRes, DataElementACEAS, "ErrorDesc", AcErrorDesc)
                        End If

                    End If
                Next
            Else
                ' A failed reply header gives a single Data with Status F and the header error
                ' text.
                Dim DataElement As System.Xml.XmlElement

                DataElement = AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeRoot, "Data", "")
                AddXMLNode(xmlDocRENVOLINRespToIntegraRes, DataElement, "Status", "F")
                AddXMLNode(xmlDocRENVOLINRespToIntegraRes, DataElement, "ErrorDesc", strErrorDesc)
            End If

        Catch ex As Exception

            ' Exceptions during conversion, including missing elements in any account entry, give
            ' the transformation error document.
            Dim strErrorMsg As String = clsStaticParameter.ErrorRespCodeXMLTransformation
            Return GenerateErrorXml(iInterface_Mode, strErrorMsg)
        End Try
        Return xmlDocRENVOLINRespToIntegraRes
    End Function

#End Region

#Region "RENVOLINRespToIntegraResCurrency"

    ''' <summary>
    ''' Turns the two EXRATE entries of a successful reply into one cross rate. For transaction type
    ''' B it divides the first entry's StaffSellRate by the second entry's StaffBuyRate; for S it
    ''' divides the first entry's StaffBuyRate by the second entry's StaffSellRate; any other type
    ''' returns the rate 0.
    ''' </summary>
    Private Function RENVOLINRespToIntegraResCurrency(ByVal xmlDocRENVOLINResponse As System.Xml.XmlDocument, ByVal xmlComeFromIntegra As System.Xml.XmlDocument, ByVal iInterface_Mode As Integer) As System.Xml.XmlDocument
        Dim xmlDocRENVOLINRespToIntegraRes As New System.Xml.XmlDocument

        Dim nodeRoot As System.Xml.XmlElement
        Dim nodeData As System.Xml.XmlElement
        Dim nodeHeader As System.Xml.XmlElement
        Dim strRootElement As String
        Dim strErrorDesc As String = ""

        Dim strStatusNode As String
        Dim strErrorNode As String

        Dim tempStaffValue1, tempStaffValue2 As String
        Dim strRespCode As String
        Dim strRespStatus As String

        Dim iRespStatus As Char

        Dim ExRateRate As String

        Try

            strRootElement = CreateRootElementForIntegraResponse(xmlDocRENVOLINRespToIntegraRes, iInterface_Mode)

            nodeRoot = xmlDocRENVOLINRespToIntegraRes.CreateElement(strRootElement)
            xmlDocRENVOLINRespToIntegraRes.AppendChild(nodeRoot)

            nodeHeader = AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeRoot, "Header", "")
            nodeData = AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeRoot, "Data", "")

            strErrorDesc = ""

            strStatusNode = "/Header/HostStatus"

            strErrorNode = "/Header/HostResponseCode"

            strRespCode = GetSingleNodeTextbyNodePath(xmlDocRENVOLINResponse, strErrorNode)
            strErrorDesc = GetErrorDescByRespCode(strRespCode)

            strRespStatus = GetSingleNodeTextbyNodePath(xmlDocRENVOLINResponse, strStatusNode)
            iRespStatus = GetStatusRENVOLINResponse(strRespStatus)

            If (iRespStatus = "S") Then
                ' The entries are used by position in reply order, matching the request, which
                ' sent FromCurrency first and ToCurrency second.
                Dim nodeList As XmlNodeList = xmlDocRENVOLINResponse.SelectNodes("/Reply/DataBlock/EXRATE/Data")

                ExRateRate = "0"

                ' Compared after upper-casing, so b and s are accepted as well.
                Dim strTransType As String = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/TransactionType")

                ' Example: StaffSellRate 3.75 in the first entry and StaffBuyRate 1.25 in the
                ' second give 3.75 / 1.25 = 3, written as Rate 3.
                If strTransType.ToUpper = "B" Then

                    tempStaffValue1 = nodeList(0)("StaffSellRate").InnerText
                    tempStaffValue2 = nodeList(1)("StaffBuyRate").InnerText
                    ExRateRate = Convert.ToDouble(tempStaffValue1.Trim()) / Convert.ToDouble(tempStaffValue2.Trim())

                ElseIf strTransType.ToUpper = "S" Then

                    ' Same arithmetic for S with the buy and sell fields swapped: first entry's
                    ' buy rate over second entry's sell rate.
                    tempStaffValue1 = nodeList(0)("StaffBuyRate").InnerText
                    tempStaffValue2 = nodeList(1)("StaffSellRate").InnerText
                    ExRateRate = Convert.ToDouble(tempStaffValue1.Trim()) / Convert.ToDouble(tempStaffValue2.Trim())

                End If

                'generate the response xml
                AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeData, "Status", "S")
                AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeData, "ErrorDesc", strErrorDesc)
                ' Rate is written even when the type matched neither branch, in which case it
                ' stays 0.
                AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeData, "Rate", ExRateRate)

            Else
                'Generate XMl for the Sys error
                AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeData, "Status", "F")
                AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeData, "ErrorDesc", strErrorDesc)
            End If

        Catch ex As Exception

            Dim strErrorMsg As String = clsStaticParameter.ErrorRespCodeXMLTransformation
            Return GenerateErrorXml(iInterface_Mode, strErrorMsg)
        End Try
        Return xmlDocRENVOLINRespToIntegraRes
    End Function

#End Region

#Region "RENVOLINRespToIntegraResAccountBalance"

    ''' <summary>
    ''' Answers a balance enquiry. Success or failure comes from RespStatus and RespCode inside the
    ''' ACEBD Data block rather than from the reply header. On success it returns customer id,
    ''' account, currency, the available balance with a decimal point inserted, and whether the
    ''' account is usable.
    ''' </summary>
    Private Function RENVOLINRespToIntegraResAccountBalance(ByVal xmlDocRENVOLINResponse As System.Xml.XmlDocument, ByVal xmlComeFromIntegra As System.Xml.XmlDocument, ByVal iInterface_Mode As Integer) As System.Xml.XmlDocument
        Dim xmlDocRENVOLINRespToIntegraRes As New System.Xml.XmlDocument
        Dim nodeRoot As System.Xml.XmlElement
        Dim nodeData As System.Xml.XmlElement
        Dim nodeHeader As System.Xml.XmlElement
        Dim strRootElement As String
        Dim strErrorDesc As String = ""

        Dim strStatusNode As String
        Dim strErrorNode As String

        Dim strRespCode As String
        Dim strRespStatus As String

        Dim iRespStatus As Char

        Try

            strRootElement = CreateRootElementForIntegraResponse(xmlDocRENVOLINRespToIntegraRes, iInterface_Mode)

            nodeRoot = xmlDocRENVOLINRespToIntegraRes.CreateElement(strRootElement)
            xmlDocRENVOLINRespToIntegraRes.AppendChild(nodeRoot)

            nodeHeader = AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeRoot, "Header", "")
            nodeData = AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeRoot, "Data", "")

            strErrorDesc = ""

            ' Status comes from the data block here, so a header marked failed but a block status
            ' of S or empty still counts as success.
            strStatusNode = "/DataBlock/ACEBD/Data/RespStatus"

            strErrorNode = "/DataBlock/ACEBD/Data/RespCode"

            strRespCode = GetSingleNodeTextbyNodePath(xmlDocRENVOLINResponse, strErrorNode)
            strErrorDesc = GetErrorDescByRespCode(strRespCode)

            strRespStatus = GetSingleNodeTextbyNodePath(xmlDocRENVOLINResponse, strStatusNode)
            iRespStatus = GetStatusRENVOLINResponse(strRespStatus)

            If (iRespStatus = "S") Then

                Dim AcNumNode As String = ""
                Dim AcNum As String = ""


                Dim CurrencyNode As String = ""
                Dim Currency As String = ""

                Dim CurCodeNode As String = ""
                Dim CurCode As String = ""

                Dim AvbBalNode As String = ""
                Dim AvbBal As String = ""

                Dim AccountUsable As String = ""

                Dim TxnAmount As Double = 0


                Dim CustIdNode As String = ""
                Dim CustId As String = ""

                CustIdNode = "/DataBlock/ACEBD/Data/CustId"
                CustId = GetSingleNodeTextbyNodePath(xmlDocRENVOLINResponse, CustIdNode)

                AcNumNode = "/DataBlock/ACEBD/Data/AcNum"
                CurrencyNode = "/DataBlock/ACEBD/Data/AcCur"
                AvbBalNode = "/DataBlock/ACEBD/Data/AvbBal"

                Currency = GetSingleNodeTextbyNodePath(xmlDocRENVOLINResponse, CurrencyNode)
                ' After trimming, a point is put before the last three characters, so
                ' 0000012345678 becomes 0000012345.678. A balance shorter than three characters
                ' makes Insert throw, which gives the transformation error document.
                AvbBal = GetSingleNodeTextbyNodePath(xmlDocRENVOLINResponse, AvbBalNode).Trim()
                AcNum = GetSingleNodeTextbyNodePath(xmlDocRENVOLINResponse, AcNumNode)

                'Modify avbalance
                AvbBal = AvbBal.Insert(Len(AvbBal) - 3, ".")

                AccountUsable = "N"

                Dim IsBlockedNode, IsDeceasedNode, IsInActiveNode, IsClosedNode As String
                Dim IsBlocked, IsDeceased, IsInActive, IsClosed As String

                IsBlockedNode = "/DataBlock/ACEBD/Data/IsBlocked"
                IsInActiveNode = "/DataBlock/ACEBD/Data/IsInactive"
                IsDeceasedNode = "/DataBlock/ACEBD/Data/IsDeceased"
                IsClosedNode = "/DataBlock/ACEBD/Data/IsClosed"

                IsBlocked = GetSingleNodeTextbyNodePath(xmlDocRENVOLINResponse, IsBlockedNode).ToUpper()
                IsInActive = GetSingleNodeTextbyNodePath(xmlDocRENVOLINResponse, IsInActiveNode).ToUpper()
                IsDeceased = GetSingleNodeTextbyNodePath(xmlDocRENVOLINResponse, IsDeceasedNode).ToUpper()
                IsClosed = GetSingleNodeTextbyNodePath(xmlDocRENVOLINResponse, IsClosedNode).ToUpper()

                ' AccountUsable is Y only when all four flags are N; the flags were upper-cased on
                ' reading, so n also counts as not set, unlike the account listing for mode 1.
                If IsBlocked = "N" And IsInActive = "N" And IsDeceased = "N" And IsClosed = "N" Then
                    AccountUsable = "Y"
                Else
                    AccountUsable = "N"
                End If

                'generate the response xml
                AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeData, "Status", "S")
                AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeData, "ErrorDesc", strErrorDesc)
                ' CustId, AcNum and AcCur are passed through untrimmed, exactly as the reply held
                ' them.
                AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeData, "CustID", CustId)
                AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeData, "AccountNo", AcNum)
                AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeData, "Currency", Currency)

                AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeData, "FreeBalance", AvbBal)
                AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeData, "AccountUsable", AccountUsable)
            Else
                'Generate XMl for the Sys error
                AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeData, "Status", "F")
                AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeData, "ErrorDesc", strErrorDesc)
            End If


        Catch ex As Exception

            Dim strErrorMsg As String = clsStaticParameter.ErrorRespCodeXMLTransformation
            Return GenerateErrorXml(iInterface_Mode, strErrorMsg)
        End Try
        Return xmlDocRENVOLINRespToIntegraRes
    End Function

#End Region

#Region "RENVOLINRespToIntegraResAccountHold"

    ''' <summary>
    ''' Answers a hold request. The header status decides success; on success the hold reference the
    ''' host assigned in HOLDU is returned as RefNo, which the caller later sends back as RefNo to
    ''' release the hold.
    ''' </summary>
    Private Function RENVOLINRespToIntegraResAccountHold(ByVal xmlDocRENVOLINResponse As System.Xml.XmlDocument, ByVal xmlComeFromIntegra As System.Xml.XmlDocument, ByVal iInterface_Mode As Integer) As System.Xml.XmlDocument

        Dim xmlDocRENVOLINRespToIntegraRes As New System.Xml.XmlDocument
        Dim nodeRoot As System.Xml.XmlElement
        Dim nodeData As System.Xml.XmlElement
        Dim nodeHeader As System.Xml.XmlElement
        Dim strRootElement As String
        Dim strErrorDesc As String = ""

        Dim strStatusNode As String
        Dim strErrorNode As String

        Dim strRespCode As String
        Dim strRespStatus As String

        Dim iRespStatus As Char

        Try

            strRootElement = CreateRootElementForIntegraResponse(xmlDocRENVOLINRespToIntegraRes, iInterface_Mode)

            nodeRoot = xmlDocRENVOLINRespToIntegraRes.CreateElement(strRootElement)
            xmlDocRENVOLINRespToIntegraRes.AppendChild(nodeRoot)

            nodeHeader = AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeRoot, "Header", "")
            nodeData = AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeRoot, "Data", "")

            strErrorDesc = ""

            strStatusNode = "/Header/HostStatus"

            strErrorNode = "/Header/HostResponseCode"

            strRespCode = GetSingleNodeTextbyNodePath(xmlDocRENVOLINResponse, strErrorNode)
            strErrorDesc = GetErrorDescByRespCode(strRespCode)

            strRespStatus = GetSingleNodeTextbyNodePath(xmlDocRENVOLINResponse, strStatusNode)
            iRespStatus = GetStatusRENVOLINResponse(strRespStatus)

            If (iRespStatus = "S") Then

                Dim HoldRefNumNode As String = ""
                Dim HoldRefNum As String = ""

                ' The request sent HoldRefNum empty, so this value is the one assigned by the
                ' host.
                HoldRefNumNode = "/DataBlock/HOLDU/Data/HoldRefNum"
                HoldRefNum = GetSingleNodeTextbyNodePath(xmlDocRENVOLINResponse, HoldRefNumNode)

                'generate the response xml

                AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeData, "Status", "S")
                AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeData, "ErrorDesc", strErrorDesc)
                AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeData, "RefNo", HoldRefNum)

            Else
                'Generate XMl for the Sys error
                AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeData, "Status", "F")
                AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeData, "ErrorDesc", strErrorDesc)
            End If

        Catch ex As Exception

            Dim strErrorMsg As String = clsStaticParameter.ErrorRespCodeXMLTransformation
            Return GenerateErrorXml(iInterface_Mode, strErrorMsg)
        End Try
        Return xmlDocRENVOLINRespToIntegraRes
    End Function

#End Region

#Region "RENVOLINRespToIntegraResAccountUnHold"

    ''' <summary>
    ''' Answers a hold release using only the header status and response code; no data block field
    ''' is read, so success returns Status and ErrorDesc alone.
    ''' </summary>
    Private Function RENVOLINRespToIntegraResAccountUnHold(ByVal xmlDocRENVOLINResponse As System.Xml.XmlDocument, ByVal xmlComeFromIntegra As System.Xml.XmlDocument, ByVal iInterface_Mode As Integer) As System.Xml.XmlDocument

        Dim xmlDocRENVOLINRespToIntegraRes As New System.Xml.XmlDocument
        Dim nodeRoot As System.Xml.XmlElement
        Dim nodeData As System.Xml.XmlElement
        Dim nodeHeader As System.Xml.XmlElement
        Dim strRootElement As String
        Dim strErrorDesc As String = ""

        Dim strStatusNode As String
        Dim strErrorNode As String

        Dim strRespCode As String
        Dim strRespStatus As String

        Dim iRespStatus As Char

        Try

            strRootElement = CreateRootElementForIntegraResponse(xmlDocRENVOLINRespToIntegraRes, iInterface_Mode)

            nodeRoot = xmlDocRENVOLINRespToIntegraRes.CreateElement(strRootElement)
            xmlDocRENVOLINRespToIntegraRes.AppendChild(nodeRoot)

            nodeHeader = AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeRoot, "Header", "")
            nodeData = AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeRoot, "Data", "")

            strErrorDesc = ""

            strStatusNode = "/Header/HostStatus"

            strErrorNode = "/Header/HostResponseCode"

            strRespCode = GetSingleNodeTextbyNodePath(xmlDocRENVOLINResponse, strErrorNode)
            strErrorDesc = GetErrorDescByRespCode(strRespCode)

            strRespStatus = GetSingleNodeTextbyNodePath(xmlDocRENVOLINResponse, strStatusNode)
            iRespStatus = GetStatusRENVOLINResponse(strRespStatus)

            If (iRespStatus = "S") Then

                'generate the response xml

                AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeData, "Status", "S")
                AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeData, "ErrorDesc", strErrorDesc)
            Else
                'Generate XMl for the Sys error
                AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeData, "Status", "F")
                AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeData, "ErrorDesc", strErrorDesc)

            End If


        Catch ex As Exception

            Dim strErrorMsg As String = clsStaticParameter.ErrorRespCodeXMLTransformation
            Return GenerateErrorXml(iInterface_Mode, strErrorMsg)
        End Try
        Return xmlDocRENVOLINRespToIntegraRes
    End Function

#End Region

#Region "RENVOLINRespToIntegraResAccountBalanceTransfer"

    ''' <summary>
    ''' Answers a mode 6 transfer from the header status. On success it returns the header's
    ''' TxnRefNum as RefNo; individual FINITM legs are not inspected.
    ''' </summary>
    Private Function RENVOLINRespToIntegraResAccountBalanceTransfer(ByVal xmlDocRENVOLINResponse As System.Xml.XmlDocument, ByVal xmlComeFromIntegra As System.Xml.XmlDocument, ByVal iInterface_Mode As Integer) As System.Xml.XmlDocument
        Dim xmlDocRENVOLINRespToIntegraRes As New System.Xml.XmlDocument
        Dim nodeRoot As System.Xml.XmlElement
        Dim nodeData As System.Xml.XmlElement
        Dim nodeHeader As System.Xml.XmlElement
        Dim strRootElement As String
        Dim strErrorDesc As String = ""

        Dim strStatusNode As String
        Dim strErrorNode As String

        Dim strRespCode As String
        Dim strRespStatus As String

        Dim iRespStatus As Char


        Try

            strRootElement = CreateRootElementForIntegraResponse(xmlDocRENVOLINRespToIntegraRes, iInterface_Mode)

            nodeRoot = xmlDocRENVOLINRespToIntegraRes.CreateElement(strRootElement)
            xmlDocRENVOLINRespToIntegraRes.AppendChild(nodeRoot)

            nodeHeader = AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeRoot, "Header", "")
            nodeData = AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeRoot, "Data", "")

            strErrorDesc = ""

            strStatusNode = "/Header/HostStatus"

            strErrorNode = "/Header/HostResponseCode"

            strRespCode = GetSingleNodeTextbyNodePath(xmlDocRENVOLINResponse, strErrorNode)
            strErrorDesc = GetErrorDescByRespCode(strRespCode)

            strRespStatus = GetSingleNodeTextbyNodePath(xmlDocRENVOLINResponse, strStatusNode)
            iRespStatus = GetStatusRENVOLINResponse(strRespStatus)

            If (iRespStatus = "S") Then

                Dim RefNumNode As String = ""
                Dim RefNum As String = ""

                'Header Node Variables
                RefNumNode = "/Header/TxnRefNum"
                ' The reply header's reference is passed back, which need not be the same as any
                ' per-leg reference the host returns.
                RefNum = GetSingleNodeTextbyNodePath(xmlDocRENVOLINResponse, RefNumNode)

                'generate the response xml

                AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeData, "Status", "S")
                AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeData, "ErrorDesc", strErrorDesc)
                AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeData, "RefNo", RefNum)

            Else
                'Generate XMl for the Sys error
                AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeData, "Status", "F")
                AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeData, "ErrorDesc", strErrorDesc)
            End If


        Catch ex As Exception

            Dim strErrorMsg As String = clsStaticParameter.ErrorRespCodeXMLTransformation
            Return GenerateErrorXml(iInterface_Mode, strErrorMsg)
        End Try
        Return xmlDocRENVOLINRespToIntegraRes
    End Function

#End Region

#Region "RENVOLINRespToIntegraResAccountBalanceTransfer"

    ''' <summary>
    ''' Same as the mode 6 converter except that on success it returns FINXFR Data Tale SetTxnRef as
    ''' RefNo instead of the header reference. Nothing in this class calls it.
    ''' </summary>
    Private Function RENVOLINRespToIntegraResAccountBalanceTransfer_Old(ByVal xmlDocRENVOLINResponse As System.Xml.XmlDocument, ByVal xmlComeFromIntegra As System.Xml.XmlDocument, ByVal iInterface_Mode As Integer) As System.Xml.XmlDocument
        Dim xmlDocRENVOLINRespToIntegraRes As New System.Xml.XmlDocument
        Dim nodeRoot As System.Xml.XmlElement
        Dim nodeData As System.Xml.XmlElement
        Dim nodeHeader As System.Xml.XmlElement
        Dim strRootElement As String
        Dim strErrorDesc As String = ""

        Dim strStatusNode As String
        Dim strErrorNode As String

        Dim strRespCode As String
        Dim strRespStatus As String

        Dim iRespStatus As Char


        Try

            strRootElement = CreateRootElementForIntegraResponse(xmlDocRENVOLINRespToIntegraRes, iInterface_Mode)

            nodeRoot = xmlDocRENVOLINRespToIntegraRes.CreateElement(strRootElement)
            xmlDocRENVOLINRespToIntegraRes.AppendChild(nodeRoot)

            nodeHeader = AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeRoot, "Header", "")
            nodeData = AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeRoot, "Data", "")

            strErrorDesc = ""

            strStatusNode = "/Header/HostStatus"

            strErrorNode = "/Header/HostResponseCode"

            strRespCode = GetSingleNodeTextbyNodePath(xmlDocRENVOLINResponse, strErrorNode)
            strErrorDesc = GetErrorDescByRespCode(strRespCode)

            strRespStatus = GetSingleNodeTextbyNodePath(xmlDocRENVOLINResponse, strStatusNode)
            iRespStatus = GetStatusRENVOLINResponse(strRespStatus)

            If (iRespStatus = "S") Then

                Dim RefNumNode As String = ""
                Dim RefNum As String = ""

                ' Reads the first FINXFR Data entry only, so with several entries only the first
                ' reference is returned.
                RefNumNode = "/DataBlock/FINXFR/Data/Tale/SetTxnRef"
                RefNum = GetSingleNodeTextbyNodePath(xmlDocRENVOLINResponse, RefNumNode)

                'generate the response xml

                AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeData, "Status", "S")
                AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeData, "ErrorDesc", strErrorDesc)
                AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeData, "RefNo", RefNum)

            Else
                'Generate XMl for the Sys error
                AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeData, "Status", "F")
                AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeData, "ErrorDesc", strErrorDesc)
            End If


        Catch ex As Exception

            Dim strErrorMsg As String = clsStaticParameter.ErrorRespCodeXMLTransformation
            Return GenerateErrorXml(iInterface_Mode, strErrorMsg)
        End Try
        Return xmlDocRENVOLINRespToIntegraRes
    End Function

#End Region

#Region "RENVOLINRespToIntegraResFundTransfer"

    ''' <summary>
    ''' Answers a fund transfer by checking each FINXFR Data leg. A leg succeeds only when both its
    ''' debit and credit statuses map to S. If any leg fails, the answer is Status F with a
    ''' description per failed leg; if none fail, it is Status S with the SetTxnRef values of all
    ''' legs joined by commas.
    ''' </summary>
    Private Function RENVOLINRespToIntegraResFundTransfer(ByVal xmlDocRENVOLINResponse As System.Xml.XmlDocument, ByVal xmlComeFromIntegra As System.Xml.XmlDocument, ByVal iInterface_Mode As Integer) As System.Xml.XmlDocument
        Dim xmlDocRENVOLINRespToIntegraRes As New System.Xml.XmlDocument
        Dim innerNode As System.Xml.XmlNode


        Dim innerNodeList As System.Xml.XmlNodeList
        Dim nodeRoot As System.Xml.XmlElement
        Dim nodeData As System.Xml.XmlElement
        Dim nodeHeader As System.Xml.XmlElement
        Dim strRootElement As String
        Dim strErrorDesc As String = ""


        Dim strDbRespCode As String
        Dim strDbRespStatus As String
        Dim strDrRespCode As String
        Dim strDrRespStatus As String
        Dim iDbRespStatus As Char

        Dim strCrRespCode As String
        Dim strCrRespStatus As String
        Dim strCrRespCodeValue As String
        Dim strCrRespStatusValue As String
        Dim iCrRespStatus As Char

        Dim AcReferenceNumber As String = ""
        Dim AcErrorDesc As String = ""
        Dim TaleNode As String = ""
        Dim TaleName As String = ""
        Dim strDrErrorDesc As String = ""
        Dim strCrErrorDesc As String = ""
        Dim hasError As Boolean = False
        Dim iCount, iLast As Integer

        Try

            strRootElement = CreateRootElementForIntegraResponse(xmlDocRENVOLINRespToIntegraRes, iInterface_Mode)

            nodeRoot = xmlDocRENVOLINRespToIntegraRes.CreateElement(strRootElement)
            xmlDocRENVOLINRespToIntegraRes.AppendChild(nodeRoot)

            nodeHeader = AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeRoot, "Header", "")
            nodeData = AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeRoot, "Data", "")

            ' Path becomes the reply root name followed by /DataBlock/FINXFR/Data, and the result
            ' is one entry per leg in reply order.
            innerNodeList = GetNodeListByNodePath(xmlDocRENVOLINResponse, "/DataBlock/FINXFR/Data")

            ' These paths are relative and are evaluated against each leg node, not against the
            ' document.
            strDbRespStatus = "DbTxn/DbRespStatus"
            strDbRespCode = "DbTxn/DbRespCode"

            strCrRespStatus = "CrTxn/CrRespStatus"
            strCrRespCode = "CrTxn/CrRespCode"

            TaleNode = "Tale/SetTxnRef"

            Dim isSafe As Integer = 0
            Dim TaleNodeValue As String = ""
            Dim TaleNodeTempValue As String = ""


            ' SelectNodes returns an empty list when nothing matches; with zero legs the loop
            ' never runs, hasError stays False, and the answer is Status S with an empty RefNo.
            If Not (innerNodeList Is Nothing) Then

                iCount = 0
                iLast = innerNodeList.Count - 1


                For iCount = 0 To innerNodeList.Count - 1

                    innerNode = innerNodeList(iCount)

                    'Get the status code for Debit
                    strDrRespCode = GetSingleNodeTextbyNodePath(innerNode, strDbRespCode)
                    strDrErrorDesc = GetErrorDescByRespCode(strDrRespCode)

                    strDrRespStatus = GetSingleNodeTextbyNodePath(innerNode, strDbRespStatus)
                    iDbRespStatus = GetStatusRENVOLINResponse(strDrRespStatus)

                    'Get the status code for Credit
                    strCrRespCodeValue = GetSingleNodeTextbyNodePath(innerNode, strCrRespCode)
                    strCrErrorDesc = GetErrorDescByRespCode(strCrRespCodeValue)

                    strCrRespStatusValue = GetSingleNodeTextbyNodePath(innerNode, strCrRespStatus)
                    iCrRespStatus = GetStatusRENVOLINResponse(strCrRespStatusValue)

                    TaleNodeTempValue = GetSingleNodeTextbyNodePath(innerNode, TaleNode)

                    ' Both sides are read for every leg, so each leg needs DbTxn/DbRespStatus,
                    ' DbTxn/DbRespCode, CrTxn/CrRespStatus, CrTxn/CrRespCode and Tale/SetTxnRef
                    ' present, or the read throws and the answer becomes the transformation error
                    ' document.
                    If (iDbRespStatus = "S" And iCrRespStatus = "S") Then
                        isSafe = 0
                    Else
                        isSafe = 1
                    End If

                    If (isSafe = 1) Then
                        hasError = True

                        ' Legs are numbered from 1 in reply order, and only the failing side is
                        ' described. For example, if leg 2's credit fails the text gains Leg 2 /n
                        ' Cr-Error: description /n  /n, where /n is literal text, not a line
                        ' break.
                        strErrorDesc = strErrorDesc + "Leg " + (iCount + 1).ToString() + " /n "
                        If (iDbRespStatus <> "S") Then
                            strErrorDesc = strErrorDesc + " Dr-Error: " + strDrErrorDesc + " /n "
                        End If

                        If (iCrRespStatus <> "S") Then
                            strErrorDesc = strErrorDesc + " Cr-Error: " + strCrErrorDesc + " /n "
                        End If

                        strErrorDesc = strErrorDesc + " /n "
                    Else
                        ' References are collected only from successful legs; for legs with
                        ' references R1 and R2 the result is R1,R2. They are returned only when no
                        ' leg failed.
                        If Not (String.IsNullOrEmpty(TaleNodeValue)) Then
                            TaleNodeValue = TaleNodeValue + ","
                        End If
                        TaleNodeValue = TaleNodeValue + TaleNodeTempValue

                    End If

                Next

                ' A single failing leg makes the whole answer F, and the references of legs that
                ' succeeded are then not returned.
                If (hasError) Then

                    AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeData, "Status", "F")
                    AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeData, "ErrorDesc", strErrorDesc)
                Else
                    AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeData, "Status", "S")
                    AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeData, "ErrorDesc", "")
                    AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeData, "RefNo", TaleNodeValue)
                End If
            End If

        Catch ex As Exception

            Dim strErrorMsg As String = clsStaticParameter.ErrorRespCodeXMLTransformation
            Return GenerateErrorXml(iInterface_Mode, strErrorMsg)
        End Try
        Return xmlDocRENVOLINRespToIntegraRes
    End Function

#End Region

#Region "RENVOLINRespToIntegraResMession Generation"

    ''' <summary>
    ''' Answers a charge message request. Status and response code are read from the SWTGEN Data
    ''' block, and on success the reply header's TxnRefNum is returned as RefNo.
    ''' </summary>
    Private Function RENVOLINRespToIntegraResMessageGeneration(ByVal xmlDocRENVOLINResponse As System.Xml.XmlDocument, ByVal xmlComeFromIntegra As System.Xml.XmlDocument, ByVal iInterface_Mode As Integer) As System.Xml.XmlDocument
        Dim xmlDocRENVOLINRespToIntegraRes As New System.Xml.XmlDocument
        Dim nodeRoot As System.Xml.XmlElement
        Dim nodeData As System.Xml.XmlElement
        Dim nodeHeader As System.Xml.XmlElement
        Dim strRootElement As String
        Dim strErrorDesc As String = ""

        Dim strStatusNode As String
        Dim strErrorNode As String

        Dim strRespCode As String
        Dim strRespStatus As String

        Dim iRespStatus As Char

        Try

            strRootElement = CreateRootElementForIntegraResponse(xmlDocRENVOLINRespToIntegraRes, iInterface_Mode)

            nodeRoot = xmlDocRENVOLINRespToIntegraRes.CreateElement(strRootElement)
            xmlDocRENVOLINRespToIntegraRes.AppendChild(nodeRoot)

            nodeHeader = AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeRoot, "Header", "")
            nodeData = AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeRoot, "Data", "")

            strErrorDesc = ""

            ' As with the balance enquiry, the block status decides success, not the reply header.
            strStatusNode = "/DataBlock/SWTGEN/Data/RespStatus"

            strErrorNode = "/DataBlock/SWTGEN/Data/RespCode"

            strRespCode = GetSingleNodeTextbyNodePath(xmlDocRENVOLINResponse, strErrorNode)
            strErrorDesc = GetErrorDescByRespCode(strRespCode)

            strRespStatus = GetSingleNodeTextbyNodePath(xmlDocRENVOLINResponse, strStatusNode)
            iRespStatus = GetStatusRENVOLINResponse(strRespStatus)

            If (iRespStatus = "S") Then

                Dim RefNumNode As String = ""
                Dim RefNum As String = ""

                'Header Node Variables
                RefNumNode = "/Header/TxnRefNum"
                ' Returns the reference from the reply header, not the SenderReference built into
                ' the request.
                RefNum = GetSingleNodeTextbyNodePath(xmlDocRENVOLINResponse, RefNumNode)

                'generate the response xml

                AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeData, "Status", "S")
                AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeData, "ErrorDesc", strErrorDesc)
                AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeData, "RefNo", RefNum)

            Else
                'Generate XMl for the Sys error
                AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeData, "Status", "F")
                AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeData, "ErrorDesc", strErrorDesc)
            End If


        Catch ex As Exception

            Dim strErrorMsg As String = clsStaticParameter.ErrorRespCodeXMLTransformation
            Return GenerateErrorXml(iInterface_Mode, strErrorMsg)
        End Try
        Return xmlDocRENVOLINRespToIntegraRes
    End Function

#End Region

#Region "RENVOLINRespToIntegraResExchangeRate"

    ''' <summary>
    ''' Answers an exchange rate request with one Data element that holds a status, an error text,
    ''' the copied DataHead and one DataDetail per FXRATE entry of the reply. A failed reply header
    ''' gives a Data element with Status F only.
    ''' </summary>
    Private Function RENVOLINRespToIntegraResExchangeRate(ByVal xmlDocRENVOLINResponse As System.Xml.XmlDocument, ByVal xmlComeFromIntegra As System.Xml.XmlDocument, ByVal iInterface_Mode As Integer) As System.Xml.XmlDocument
        Dim xmlDocRENVOLINRespToIntegraRes As New System.Xml.XmlDocument
        Dim nodeRoot As System.Xml.XmlElement
        Dim nodeHeader As System.Xml.XmlElement
        Dim strRootElement As String
        Dim strErrorDesc As String = ""

        Dim strStatusNode As String
        Dim strErrorNode As String

        Dim strRespCode As String
        Dim strRespStatus As String

        Dim iRespStatus As Char

        Try

            strRootElement = CreateRootElementForIntegraResponse(xmlDocRENVOLINRespToIntegraRes, iInterface_Mode)

            nodeRoot = xmlDocRENVOLINRespToIntegraRes.CreateElement(strRootElement)
            xmlDocRENVOLINRespToIntegraRes.AppendChild(nodeRoot)

            nodeHeader = AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeRoot, "Header", "")

            strStatusNode = "/Header/HostStatus"

            strErrorNode = "/Header/HostResponseCode"

            strRespCode = GetSingleNodeTextbyNodePath(xmlDocRENVOLINResponse, strErrorNode)
            strErrorDesc = GetErrorDescByRespCode(strRespCode)

            strRespStatus = GetSingleNodeTextbyNodePath(xmlDocRENVOLINResponse, strStatusNode)
            iRespStatus = GetStatusRENVOLINResponse(strRespStatus)

            If (iRespStatus = "S") Then
                ' The path is absolute and expects the reply root to be named Reply; otherwise the
                ' list is empty and only the two status elements are returned.
                Dim nodeList As XmlNodeList = xmlDocRENVOLINResponse.SelectNodes("/Reply/DataBlock/FXRATE/Data")

                Dim nodeFXRATERateData As System.Xml.XmlElement
                Dim nodeResStatus As System.Xml.XmlElement
                Dim nodeERRORDESC As System.Xml.XmlElement

                nodeFXRATERateData = AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeRoot, "Data", "")

                ' ResStatus and ErrorDesc both receive the description looked up for the header
                ' response code, costing two database lookups for the same code.
                nodeResStatus = AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeFXRATERateData, "ResStatus", GetErrorDescByRespCode(strRespCode))
                nodeERRORDESC = AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeFXRATERateData, "ErrorDesc", GetErrorDescByRespCode(strRespCode))

                ' A single DataHead goes under Data; on every pass the output Header is overwritten
                ' with the children of the reply's first Header, so N rows give one Header.
                'generate the INT_response_Data XMl
                AddDataHeadInIntegraResXML(xmlDocRENVOLINRespToIntegraRes, xmlDocRENVOLINResponse, nodeFXRATERateData)

                For Each innerNode As XmlNode In nodeList

                    'generate the header tag
                    nodeHeader.InnerXml = xmlDocRENVOLINResponse.GetElementsByTagName("Header").Item(0).InnerXml


                    ' One DataDetail is appended per reply row, in reply order.
                    Dim nodeDataDetail As System.Xml.XmlElement
                    nodeDataDetail = AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeFXRATERateData, "DataDetail")

                    Dim strCurCode, strCurName, strCurRate As String
                    Dim strErrorCode As String
                    Dim strError As String
                    Dim cStatus As Char

                    strErrorCode = innerNode("RespCode").InnerText.Trim()
                    strError = GetErrorDescByRespCode(strErrorCode)

                    strRespStatus = innerNode("RespStatus").InnerText.Trim()
                    cStatus = GetStatusRENVOLINResponse(strRespStatus)

                    ' A row whose own status is S is written with Currency, CurrencyDesc,
                    ' RmtSellRate as Rate, and Status S, and must have those elements as well as
                    ' RespCode and RespStatus, or the whole answer becomes the error document.
                    If (cStatus = "S") Then


                        strCurCode = innerNode("Currency").InnerText.Trim()
                        strCurName = innerNode("CurrencyDesc").InnerText.Trim()
                        strCurRate = innerNode("RmtSellRate").InnerText.Trim()


                        'generate the response xml

                        AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeDataDetail, "Currency", strCurCode)
                        AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeDataDetail, "CurrencyDesc", strCurName)
                        AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeDataDetail, "Rate", strCurRate)


                        AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeDataDetail, "Status", "S")
                        AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeDataDetail, "ErrorDesc", strErrorDesc)

                    Else
                        'Generate XMl for the Sys error

                        AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeDataDetail, "Status", "F")
                        AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeDataDetail, "ErrorDesc", strError)
                    End If
                Next

            Else
                ' Failure at header level skips the rows entirely and returns only Status F with
                ' the header's error text.
                Dim DataElement As System.Xml.XmlElement

                DataElement = AddXMLNode(xmlDocRENVOLINRespToIntegraRes, nodeRoot, "Data", "")
                AddXMLNode(xmlDocRENVOLINRespToIntegraRes, DataElement, "Status", "F")
                AddXMLNode(xmlDocRENVOLINRespToIntegraRes, DataElement, "ErrorDesc", strErrorDesc)
            End If

        Catch ex As Exception

            Dim strErrorMsg As String = clsStaticParameter.ErrorRespCodeXMLTransformation
            Return GenerateErrorXml(iInterface_Mode, strErrorMsg)
        End Try
        Return xmlDocRENVOLINRespToIntegraRes
    End Function

#End Region

    ''' <summary>
    ''' Every case is empty, so the reply is returned unchanged for every mode.
    ''' </summary>
    Private Function CheckRENVOLINResponse(ByVal xmlRENVOLINResponse As System.Xml.XmlDocument, ByVal iInterface_Mode As Integer) As System.Xml.XmlDocument
        Select Case iInterface_Mode
            Case Interface_Name.L3Creatation

            Case Interface_Name.BankCreation

            Case Interface_Name.Currency

            Case Interface_Name.AccountBalance

            Case Interface_Name.AccountHold

            Case Interface_Name.AccountUnHold

            Case Interface_Name.AccountBalanceTransfer

        End Select

        Return xmlRENVOLINResponse
    End Function

    ''' <summary>
    ''' Builds a minimal answer for the given mode: the mode's root element, an empty Header, and
    ''' Data with Status F and the description looked up for the given code.
    ''' </summary>
    Private Function GenerateErrorXml(ByVal iInterface_Mode As Integer, ByVal ErrorRespCode As String) As System.Xml.XmlDocument
        Dim xmlErrorResp As New System.Xml.XmlDocument
        Dim nodeRoot As System.Xml.XmlElement
        Dim nodeData As System.Xml.XmlElement
        Dim nodeHeader As System.Xml.XmlElement
        Dim strRootElement, strErrorDesc As String

        strRootElement = CreateRootElementForIntegraResponse(xmlErrorResp, iInterface_Mode)
        nodeRoot = xmlErrorResp.CreateElement(strRootElement)
        xmlErrorResp.AppendChild(nodeRoot)
        nodeHeader = AddXMLNode(xmlErrorResp, nodeRoot, "Header", "")
        nodeData = AddXMLNode(xmlErrorResp, nodeRoot, "Data", "")

        strErrorDesc = GetErrorDescByRespCode(ErrorRespCode)

        ' Only a code equal to COMMUNICATIONFAILED, compared after upper-casing, gets the RENVOLIN
        ' prefix, marking the failure as on the host side; the transformation error code is
        ' returned without a prefix.
        If (ErrorRespCode.ToUpper = "COMMUNICATIONFAILED") Then
            strErrorDesc = "RENVOLIN " + strErrorDesc
        End If

        AddXMLNode(xmlErrorResp, nodeData, "Status", "F")
        AddXMLNode(xmlErrorResp, nodeData, "ErrorDesc", strErrorDesc)

        Return xmlErrorResp
    End Function

#End Region

#Region "RequestDataXMLTransFormation  Support Function"

    ''' <summary>
    ''' Builds the second request for mode 0: a complete mode 1 account request with its own header,
    ''' taken from the same incoming document. Creating it has a side effect, a new request row in
    ''' the database, whose id becomes this request's reference.
    ''' </summary>
    Private Function GenerateBankCreateionXMLByL3CreationXML(ByVal xmlComeFromIntegra As System.Xml.XmlDocument) As System.Xml.XmlDocument

        Dim xmlDocBankCreationFromL3Creation As New System.Xml.XmlDocument
        Dim xmlElementRoot As System.Xml.XmlElement
        Dim xmlElementHead As System.Xml.XmlElement
        Dim xmlElementDataBlock As System.Xml.XmlElement

        xmlElementRoot = xmlDocBankCreationFromL3Creation.CreateElement("Request")
        xmlDocBankCreationFromL3Creation.AppendChild(xmlElementRoot)

        xmlElementHead = xmlDocBankCreationFromL3Creation.CreateElement("Header")
        xmlDocBankCreationFromL3Creation.DocumentElement.PrependChild(xmlElementHead)

        xmlElementDataBlock = xmlDocBankCreationFromL3Creation.CreateElement("DataBlock")
        xmlDocBankCreationFromL3Creation.DocumentElement.AppendChild(xmlElementDataBlock)

        Dim iRequest_Id As Integer
        'Creating Request in tblRequest before sending request to renvolin

        iRequest_Id = CreateBankRequestForL3Creation()
        ' The field is overwritten before the header is built so the bank request carries the new
        ' id; the change remains after this method returns.
        iTxnRefNum = iRequest_Id
        ' Mode 1 is passed so the header's ServiceId and ModuleId are those of the account lookup,
        ' ENQR and CUIN.
        CreateRequestHeaderBockXml(xmlDocBankCreationFromL3Creation, xmlElementHead, xmlComeFromIntegra, 1) 'Last value is 1 for BankCreation
        CreateRequestDataBlockBankCreationXml(xmlDocBankCreationFromL3Creation, xmlElementDataBlock, xmlComeFromIntegra)

        Return xmlDocBankCreationFromL3Creation

    End Function

#End Region

#Region "RequestDataXMLTransFormation Support Function"

    ''' <summary>
    ''' Maps modes 0 to 6 to display names; any other mode, including 61 to 63, returns an empty
    ''' string. Nothing in this class calls it.
    ''' </summary>
    Private Function GetInterfaceNameByInterface_Mode(ByVal iInterface_Mode As Integer) As String
        Dim strInterfaceName As String = ""

        Select Case iInterface_Mode
            Case Interface_Name.L3Creatation
                strInterfaceName = "GetCustomerDetail"
            Case Interface_Name.BankCreation
                strInterfaceName = "GetBankDetails"
            Case Interface_Name.Currency
                strInterfaceName = "GetCurrencyRate"
            Case Interface_Name.AccountBalance
                strInterfaceName = "GetAccountBalance"
            Case Interface_Name.AccountHold
                strInterfaceName = "SetAccountHold"
            Case Interface_Name.AccountUnHold
                strInterfaceName = "SetAccountUnHold"
            Case Interface_Name.AccountBalanceTransfer
                strInterfaceName = "SetBalanceTransfer"
        End Select

        Return strInterfaceName
    End Function


    ''' <summary>
    ''' Enquiries (0, 1, 2, 3, 62) get ENQR, hold and release get NFIN, both transfers get FINP and
    ''' message generation gets UTLN. Any other mode gets an empty string, which
    ''' GetModuleIdByServiceId also turns into an empty module id.
    ''' </summary>
    Private Function GetServiceIdByInterface_Mode(ByVal iInterface_Mode As Integer) As String

        Dim strServiceId As String = ""

        'ENQR - Enquire
        'NFIN - Non Financial
        'FINP - Financial

        Select Case iInterface_Mode
            Case Interface_Name.L3Creatation
                strServiceId = "ENQR" ' Customer Detail
            Case Interface_Name.BankCreation
                strServiceId = "ENQR" ' Bank Detail
            Case Interface_Name.Currency
                strServiceId = "ENQR" ' Currency
            Case Interface_Name.ExchangeRate
                strServiceId = "ENQR" ' Currency
            Case Interface_Name.AccountBalance
                strServiceId = "ENQR" ' Account Balance
            Case Interface_Name.AccountHold
                strServiceId = "NFIN" ' Account Hold
            Case Interface_Name.AccountUnHold
                strServiceId = "NFIN" ' Account UnHold
            Case Interface_Name.AccountBalanceTransfer
                strServiceId = "FINP" ' Account BalanceTransfer
            Case Interface_Name.FundTransfer
                strServiceId = "FINP" ' Funds Transfer
            Case Interface_Name.ChargeMessageGeneration
                strServiceId = "UTLN" 'Message Generation

        End Select

        Return strServiceId
    End Function


    ''' <summary>
    ''' Translates a service id into the module id sent in the header. Any service id not in the
    ''' list, including an empty one, returns an empty string.
    ''' </summary>
    Private Function GetModuleIdByServiceId(ByVal strServiceId As String) As String

        Dim strModuleId As String = ""
        'ENQR - Enquire
        'NFIN - Non Financial
        'FINP - Financial

        'CUIN - Customer Information
        'CUFU - Customer Unit Fund
        'XFR - Auto eXFeR

        If (strServiceId = "ENQR") Then
            strModuleId = "CUIN" ' Customer Detail
        ElseIf (strServiceId = "NFIN") Then
            strModuleId = "CUFU" ' Account Hold
        ElseIf (strServiceId = "FINP") Then
            strModuleId = "XFR" ' Account BalanceTransfer
        ElseIf (strServiceId = "UTLN") Then
            strModuleId = "CUFU" 'MessageGeneration

        End If

        Return strModuleId
    End Function


    ''' <summary>
    ''' Reads the text of one element by a path that starts below the root. The root's local name is
    ''' put in front, so for a root named Reply the path /Header/HostStatus becomes
    ''' Reply/Header/HostStatus, which matches only the root's own Header child. The result is the
    ''' element's text, so escaped characters come back unescaped.
    ''' </summary>
    Private Function GetSingleNodeTextbyNodePath(ByVal xmlDocfromIntegra As System.Xml.XmlDocument, ByVal strNodePath As String) As String
        Dim strNodeText As String
        Dim brSingleNode As System.Xml.XmlNode

        ' The joined path is relative to the document node, so it works whatever the root is
        ' called, but a path passed without a leading slash would join to the root name and match
        ' nothing.
        strNodePath = xmlDocfromIntegra.DocumentElement.LocalName + strNodePath

        brSingleNode = xmlDocfromIntegra.SelectSingleNode(strNodePath)
        ' When no node matches, SelectSingleNode returns Nothing and this line throws, so every
        ' caller depends on the element being present or on its own catch.
        strNodeText = brSingleNode.InnerText

        Return strNodeText
    End Function

    ''' <summary>
    ''' Creates an element with the given name, appends it as the last child of the parent and puts
    ''' the text inside it. The text node is added even for an empty string, so the element
    ''' serializes with separate start and end tags rather than as an empty tag. The new element is
    ''' returned so callers can nest further elements under it.
    ''' </summary>
    Private Function AddXMLNode(ByVal xmlDoc As XmlDocument, ByVal parentNode As XmlElement, ByVal strNode As String, ByVal strNodeText As String) As XmlElement

        Dim nodeChild As XmlElement
        Dim nodeChildText As XmlText
        nodeChild = xmlDoc.CreateElement(strNode)
        nodeChildText = xmlDoc.CreateTextNode(strNodeText)

        parentNode.AppendChild(nodeChild)
        nodeChild.AppendChild(nodeChildText)

        Return nodeChild
    End Function

    ''' <summary>
    ''' Same as the four-argument version but without a text child, so the element serializes as an
    ''' empty tag until children or InnerXml are added.
    ''' </summary>
    Private Function AddXMLNode(ByVal xmlDoc As XmlDocument, ByVal parentNode As XmlElement, ByVal strNode As String) As XmlElement

        Dim nodeChild As XmlElement
        nodeChild = xmlDoc.CreateElement(strNode)
        parentNode.AppendChild(nodeChild)

        Return nodeChild
    End Function

    Private Function AddXMLSiblingsNode(ByVal xmlDoc As XmlDocument, ByVal parentNode As XmlElement, ByVal strNode As String, ByVal strNodeText As String) As XmlElement

        Dim nodeChild As XmlElement
        Dim nodeChildText As XmlText
        nodeChild = xmlDoc.CreateElement(strNode)
        nodeChildText = xmlDoc.CreateTextNode(strNodeText)

        parentNode.InsertAfter(nodeChild, parentNode)

        Return nodeChild
    End Function

    ''' <summary>
    ''' Selects all elements on a root-relative path, using the same root-name prefix as
    ''' GetSingleNodeTextbyNodePath; no match gives an empty list rather than an exception.
    ''' </summary>
    Private Function GetNodeListByNodePath(ByVal xmlDocfromIntegra As System.Xml.XmlDocument, ByVal strNodePath As String) As System.Xml.XmlNodeList
        Dim nodeChild As System.Xml.XmlNodeList

        strNodePath = xmlDocfromIntegra.DocumentElement.LocalName + strNodePath

        nodeChild = xmlDocfromIntegra.SelectNodes(strNodePath)

        Return nodeChild
    End Function

    ''' <summary>
    ''' Reads a path relative to the given node, with no root-name prefix, for the per-leg reads of
    ''' the fund transfer reply; a missing element throws in the same way.
    ''' </summary>
    Private Function GetSingleNodeTextbyNodePath(ByVal node As XmlNode, ByVal strNodePath As String) As String

        Dim nodeChild As XmlNode
        nodeChild = node.SelectSingleNode(strNodePath)

        Return nodeChild.InnerText
    End Function

#End Region

    ''' <summary>
    ''' Returns the root element name for the answer, INT_Response_ followed by a name chosen by
    ''' mode, for example INT_Response_SetFundTransfer for 61. The document argument is not
    ''' modified.
    ''' </summary>
    Private Function CreateRootElementForIntegraResponse(ByVal xmlDocRENVOLINRespToIntegraRes As System.Xml.XmlDocument, ByVal iInterface_Mode As Integer) As String
        Dim strRootNodeResponse As String = ""
        Dim stRecPath As String = ""

        Select Case iInterface_Mode
            Case Interface_Name.L3Creatation
                strRootNodeResponse = "GetCustomerDetails"
            Case Interface_Name.BankCreation
                strRootNodeResponse = "GetBankDetails"
            Case Interface_Name.Currency
                strRootNodeResponse = "GetCurrencyRate"
            Case Interface_Name.AccountBalance
                strRootNodeResponse = "GetAccountBalance"
            Case Interface_Name.AccountHold
                strRootNodeResponse = "SetAccountHold"
            Case Interface_Name.AccountUnHold
                strRootNodeResponse = "SetAccountUnHold"
            Case Interface_Name.AccountBalanceTransfer
                strRootNodeResponse = "SetBalanceTransfer"
            Case Interface_Name.FundTransfer
                strRootNodeResponse = "SetFundTransfer"
            Case Interface_Name.ExchangeRate
                strRootNodeResponse = "SetExchangeRate"
            Case Interface_Name.ChargeMessageGeneration
                strRootNodeResponse = "SetChargeMessageGeneration"
        End Select

        ' A mode with no case still gets a root name, just INT_Response_ with nothing after it.
        stRecPath = "INT_Response_" + strRootNodeResponse

        Return stRecPath
    End Function

    ''' <summary>
    ''' Reduces a host status letter to S or F. After trimming, S, W, Y and an empty status count as
    ''' success; R, E and anything else, including lower-case letters, count as failure.
    ''' </summary>
    Private Function GetStatusRENVOLINResponse(ByVal strResponseStatus As String) As Char
        Dim iResponseStatus As Char = "F"

        ' Because an empty or whitespace-only status maps to S, a reply that carries an empty
        ' status element is treated as successful.
        Select Case strResponseStatus.Trim
            Case "S"
                iResponseStatus = "S"
            Case "W"
                iResponseStatus = "S"
            Case "R"
                iResponseStatus = "F"
            Case "E"
                iResponseStatus = "F"
            Case ""
                iResponseStatus = "S"
            Case "Y"
                iResponseStatus = "S"
        End Select

        Return iResponseStatus
    End Function

    ''' <summary>
    ''' Looks up the description for a host response code through UspGetErrorDesc and returns
    ''' whatever ExecScalerQuiery returns. Every converter calls this even on success, so each
    ''' answer costs at least one database query.
    ''' </summary>
    Private Function GetErrorDescByRespCode(ByVal strRespCode As String) As String
        Dim strErrorDesc As String = ""

        ' The code is placed inside a quoted literal with every single quote doubled, so a code
        ' O'X is sent as 'O''X'.
        sql = "UspGetErrorDesc @RespCode = '" + Replace(strRespCode, "'", "''") + "'"
        objDal = New NewDal()

        strErrorDesc = objDal.ExecScalerQuiery(sql)


        Return strErrorDesc
    End Function

    ''' <summary>
    ''' Creates the extra request row needed by mode 0 and returns its id. The id is the scalar
    ''' result of UspCreateBankRequestL3Creation, converted to Integer; a failure is written to the
    ''' error log file and then thrown again to the caller.
    ''' </summary>
    Private Function CreateBankRequestForL3Creation() As Integer
        Dim iRequest_Id As Integer = 0
        Try
            objDal = New NewDal()
            sql = "UspCreateBankRequestL3Creation"
            iRequest_Id = Convert.ToInt32(objDal.ExecScalerQuiery(sql))
        Catch ex As Exception
            ' The log entry records the stack trace, error number, message and source before the
            ' exception is passed up, so the failure is on file even though
            ' GetResponseFromRENVOLINByInterfaceName later returns it only as a
            ' communication-failed answer.
            clsWriteErrorLog.WriteLogFilethrd("Error - Bank XML by System for L3Createion : ", ex.StackTrace, Err.Number, ex.Message + " Source : " + ex.Source, "", "", "")
            Throw ex
        End Try

        Return iRequest_Id
    End Function

    ''' <summary>
    ''' Left-pads the text with zeros to a width of 20 without touching any decimal point, so 12.5
    ''' becomes sixteen zeros and 12.5. Text of 20 characters or more is returned unchanged. Callers
    ''' that need digits only remove the point afterwards, leaving 19 characters when the input had
    ''' one point.
    ''' </summary>
    Private Function ChangeAmount20Digit(ByVal strAmount As String) As String
        Dim strNewAmount As String
        strNewAmount = strAmount.ToString().PadLeft(20, "0")

        Return strNewAmount
    End Function

    ''' <summary>
    ''' Fetches the next sender reference number from usp_GetSenderRefnoforSwiftMesg, which
    ''' CreateRequestDataBlockMessageGenerationXml appends after a slash to the caller's own
    ''' reference.
    ''' </summary>
    Private Function GenerateSenderRefNumber() As String
        Dim NewSenRefNum As String = ""

        ' The user code passed to the procedure is a fixed value, the same for every message
        ' regardless of which user sent the request.
        sql = "usp_GetSenderRefnoforSwiftMesg @UserCode = 'sa'"
        objDal = New NewDal()

        NewSenRefNum = objDal.ExecScalerQuiery(sql)

        Return NewSenRefNum
    End Function

End Class
