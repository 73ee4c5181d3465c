' Turns a request XML document into the core banking system's response XML, choosing the route by
' an integer interface mode. GetRENVOLINResponse sends each mode to one private handler per
' interface. Each handler checks the shared deployment mode and then does one of two things: it
' sends the request over the message queue through SendRequestToMQ, or it loads a fixed stub
' response file. On both routes the response text is saved against the request ID as XML type 3,
' through the shared clsDBUpdate instance, before the parsed document is returned.
Imports CommonLib
Imports System.Xml
Imports System.Data.SqlClient
Imports System.Text
Imports CustomLibraries.MQAdapter

Public Class clsRENVOLINConnector
    ''' <summary>
    ''' One instance per connector object, shared by every stub branch and by SendRequestToMQ to
    ''' store response text, so each successful handler call writes exactly one type 3 record.
    ''' </summary>
    Dim objclsDBUpdate As New clsDBUpdate

    ''' <summary>
    ''' Members take the default values 0, 1 and 2 in this order, the same numbers the enum in
    ''' clsRequestProcess sets explicitly. Each handler compares clsStaticParameter.DeploymentMode
    ''' against these members, so reordering them changes which branch runs for a given setting.
    ''' </summary>
    Enum DeploymentMode
        Stub
        Testing
        Production
    End Enum

    ''' <summary>
    ''' Values are the interface modes that GetRENVOLINResponse switches on. The transfer, exchange rate and
    ''' charge interfaces sit at 61 to 63 rather than following on from 6, so adding an interface
    ''' means adding a member here, a Case there and a handler below.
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

    ''' <summary>
    ''' Sends the request to the handler whose Case matches iInterface_Mode and returns that
    ''' handler's document. A mode matching none of the ten cases, for example 7 or 60, runs no
    ''' handler, so the new empty XmlDocument created first is returned. Exceptions from a handler
    ''' are rethrown to the caller without being logged here.
    ''' </summary>
    Public Function GetRENVOLINResponse(ByVal xmlDocRENVOLINRequest As XmlDocument, ByVal xmlComeFromIntegra As XmlDocument, ByVal iInterface_Mode As Integer, ByVal iRequest_Id As Integer) As XmlDocument
        Try
            Dim xmlDocResponse As New XmlDocument


            Select Case iInterface_Mode
                Case Interface_Name.L3Creatation
                    xmlDocResponse = L3CreatationResponse(xmlDocRENVOLINRequest, xmlComeFromIntegra, iRequest_Id)
                Case Interface_Name.BankCreation
                    xmlDocResponse = BankCreationResponse(xmlDocRENVOLINRequest, xmlComeFromIntegra, iRequest_Id)
                Case Interface_Name.Currency
                    xmlDocResponse = CurrencyResponse(xmlDocRENVOLINRequest, xmlComeFromIntegra, iRequest_Id)
                Case Interface_Name.AccountBalance
                    xmlDocResponse = AccountBalanceResponse(xmlDocRENVOLINRequest, xmlComeFromIntegra, iRequest_Id)
                Case Interface_Name.AccountHold
                    xmlDocResponse = AccountHoldResponse(xmlDocRENVOLINRequest, xmlComeFromIntegra, iRequest_Id)
                Case Interface_Name.AccountUnHold
                    xmlDocResponse = AccountUnHoldResponse(xmlDocRENVOLINRequest, xmlComeFromIntegra, iRequest_Id)
                Case Interface_Name.AccountBalanceTransfer
                    xmlDocResponse = AccountBalanceTransferResponse(xmlDocRENVOLINRequest, xmlComeFromIntegra, iRequest_Id)
                Case Interface_Name.FundTransfer
                    xmlDocResponse = FundTransferResponse(xmlDocRENVOLINRequest, xmlComeFromIntegra, iRequest_Id)
                Case Interface_Name.ExchangeRate
                    xmlDocResponse = ExchangeRateResponse(xmlDocRENVOLINRequest, xmlComeFromIntegra, iRequest_Id)
                Case Interface_Name.ChargeMessageGeneration
                    xmlDocResponse = ChargeMessageResponse(xmlDocRENVOLINRequest, xmlComeFromIntegra, iRequest_Id)

            End Select

            Return xmlDocResponse


        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Every handler follows this shape. In Production the response comes from the queue and
    ''' SendRequestToMQ has already stored it. In Stub a fixed file named for the interface is read
    ''' from the stub folder and stored here. Only the stub file name differs between handlers.
    ''' </summary>
    Private Function L3CreatationResponse(ByVal xmlDocRENVOLINRequest As XmlDocument, ByVal xmlComeFromIntegra As XmlDocument, ByVal iRequest_Id As Integer) As XmlDocument
        Dim xmlDocResponse As New XmlDocument
        If clsStaticParameter.DeploymentMode = DeploymentMode.Production Then
            xmlDocResponse = SendRequestToMQ(xmlDocRENVOLINRequest, iRequest_Id)
        ElseIf clsStaticParameter.DeploymentMode = DeploymentMode.Testing Then
        ElseIf clsStaticParameter.DeploymentMode = DeploymentMode.Stub Then
            ' The folder setting and the file name are joined by plain concatenation, so the
            ' folder value must end with a path separator. If the file is missing or is not
            ' well-formed XML, Load throws before anything is saved, and the exception reaches the
            ' caller through GetRENVOLINResponse.
            xmlDocResponse.Load(clsStaticParameter.PathReqRespFolder_Stub & "CIFBD-Response.xml")
            ' InnerXml serializes the document as parsed, so the stored text is the stub's XML
            ' content rather than the file's exact bytes.
            objclsDBUpdate.SaveRequestResponseXML(iRequest_Id, 3, xmlDocResponse.InnerXml)
        End If
        Return xmlDocResponse
    End Function

    Private Function BankCreationResponse(ByVal xmlDocRENVOLINRequest As XmlDocument, ByVal xmlComeFromIntegra As XmlDocument, ByVal iRequest_Id As Integer) As XmlDocument
        Dim xmlDocResponse As New XmlDocument

        If clsStaticParameter.DeploymentMode = DeploymentMode.Production Then
            xmlDocResponse = SendRequestToMQ(xmlDocRENVOLINRequest, iRequest_Id)
        ElseIf clsStaticParameter.DeploymentMode = DeploymentMode.Testing Then
        ElseIf clsStaticParameter.DeploymentMode = DeploymentMode.Stub Then
            xmlDocResponse.Load(clsStaticParameter.PathReqRespFolder_Stub & "ACEAS-ACEAU-Response.xml")
            objclsDBUpdate.SaveRequestResponseXML(iRequest_Id, 3, xmlDocResponse.InnerXml)
        End If

        Return xmlDocResponse
    End Function

    Private Function CurrencyResponse(ByVal xmlDocRENVOLINRequest As XmlDocument, ByVal xmlComeFromIntegra As XmlDocument, ByVal iRequest_Id As Integer) As XmlDocument
        Dim xmlDocResponse As New XmlDocument
        If clsStaticParameter.DeploymentMode = DeploymentMode.Production Then
            xmlDocResponse = SendRequestToMQ(xmlDocRENVOLINRequest, iRequest_Id)
        ElseIf clsStaticParameter.DeploymentMode = DeploymentMode.Testing Then
        ElseIf clsStaticParameter.DeploymentMode = DeploymentMode.Stub Then
            xmlDocResponse.Load(clsStaticParameter.PathReqRespFolder_Stub & "EXRATE-Response.xml")
            objclsDBUpdate.SaveRequestResponseXML(iRequest_Id, 3, xmlDocResponse.InnerXml)
        End If
        Return xmlDocResponse
    End Function

    Private Function AccountBalanceResponse(ByVal xmlDocRENVOLINRequest As XmlDocument, ByVal xmlComeFromIntegra As XmlDocument, ByVal iRequest_Id As Integer) As XmlDocument
        Dim xmlDocResponse As New XmlDocument
        If clsStaticParameter.DeploymentMode = DeploymentMode.Production Then
            xmlDocResponse = SendRequestToMQ(xmlDocRENVOLINRequest, iRequest_Id)
        ElseIf clsStaticParameter.DeploymentMode = DeploymentMode.Testing Then
        ElseIf clsStaticParameter.DeploymentMode = DeploymentMode.Stub Then
            xmlDocResponse.Load(clsStaticParameter.PathReqRespFolder_Stub & "ACEBD-RESPONSE.xml")
            objclsDBUpdate.SaveRequestResponseXML(iRequest_Id, 3, xmlDocResponse.InnerXml)
        End If
        Return xmlDocResponse
    End Function

    Private Function AccountHoldResponse(ByVal xmlDocRENVOLINRequest As XmlDocument, ByVal xmlComeFromIntegra As XmlDocument, ByVal iRequest_Id As Integer) As XmlDocument
        Dim xmlDocResponse As New XmlDocument
        If clsStaticParameter.DeploymentMode = DeploymentMode.Production Then
            xmlDocResponse = SendRequestToMQ(xmlDocRENVOLINRequest, iRequest_Id)
        ElseIf clsStaticParameter.DeploymentMode = DeploymentMode.Testing Then
        ElseIf clsStaticParameter.DeploymentMode = DeploymentMode.Stub Then
            xmlDocResponse.Load(clsStaticParameter.PathReqRespFolder_Stub & "HOLDU-Response.xml")
            objclsDBUpdate.SaveRequestResponseXML(iRequest_Id, 3, xmlDocResponse.InnerXml)
        End If
        Return xmlDocResponse
    End Function

    Private Function AccountUnHoldResponse(ByVal xmlDocRENVOLINRequest As XmlDocument, ByVal xmlComeFromIntegra As XmlDocument, ByVal iRequest_Id As Integer) As XmlDocument
        Dim xmlDocResponse As New XmlDocument
        If clsStaticParameter.DeploymentMode = DeploymentMode.Production Then
            xmlDocResponse = SendRequestToMQ(xmlDocRENVOLINRequest, iRequest_Id)
        ElseIf clsStaticParameter.DeploymentMode = DeploymentMode.Testing Then
        ElseIf clsStaticParameter.DeploymentMode = DeploymentMode.Stub Then
            xmlDocResponse.Load(clsStaticParameter.PathReqRespFolder_Stub & "HOLDD-Response.xml")
            objclsDBUpdate.SaveRequestResponseXML(iRequest_Id, 3, xmlDocResponse.InnerXml)
        End If
        Return xmlDocResponse
    End Function

    Private Function AccountBalanceTransferResponse(ByVal xmlDocRENVOLINRequest As XmlDocument, ByVal xmlComeFromIntegra As XmlDocument, ByVal iRequest_Id As Integer) As XmlDocument
        Dim xmlDocResponse As New XmlDocument
        If clsStaticParameter.DeploymentMode = DeploymentMode.Production Then
            xmlDocResponse = SendRequestToMQ(xmlDocRENVOLINRequest, iRequest_Id)
        ElseIf clsStaticParameter.DeploymentMode = DeploymentMode.Testing Then
        ElseIf clsStaticParameter.DeploymentMode = DeploymentMode.Stub Then
            ' Account balance transfer and fund transfer load this same stub file, so in Stub mode
            ' both interfaces return identical responses.
            xmlDocResponse.Load(clsStaticParameter.PathReqRespFolder_Stub & "FINXFR-Response.xml")
            objclsDBUpdate.SaveRequestResponseXML(iRequest_Id, 3, xmlDocResponse.InnerXml)
        End If
        Return xmlDocResponse
    End Function

    Private Function FundTransferResponse(ByVal xmlDocRENVOLINRequest As XmlDocument, ByVal xmlComeFromIntegra As XmlDocument, ByVal iRequest_Id As Integer) As XmlDocument
        Dim xmlDocResponse As New XmlDocument
        If clsStaticParameter.DeploymentMode = DeploymentMode.Production Then
            xmlDocResponse = SendRequestToMQ(xmlDocRENVOLINRequest, iRequest_Id)
        ElseIf clsStaticParameter.DeploymentMode = DeploymentMode.Testing Then
        ElseIf clsStaticParameter.DeploymentMode = DeploymentMode.Stub Then
            ' Same file as the account balance transfer stub; changing it affects both interfaces.
            xmlDocResponse.Load(clsStaticParameter.PathReqRespFolder_Stub & "FINXFR-Response.xml")
            objclsDBUpdate.SaveRequestResponseXML(iRequest_Id, 3, xmlDocResponse.InnerXml)
        End If
        Return xmlDocResponse
    End Function

    Private Function ExchangeRateResponse(ByVal xmlDocRENVOLINRequest As XmlDocument, ByVal xmlComeFromIntegra As XmlDocument, ByVal iRequest_Id As Integer) As XmlDocument
        Dim xmlDocResponse As New XmlDocument
        If clsStaticParameter.DeploymentMode = DeploymentMode.Production Then
            xmlDocResponse = SendRequestToMQ(xmlDocRENVOLINRequest, iRequest_Id)
        ElseIf clsStaticParameter.DeploymentMode = DeploymentMode.Testing Then
        ElseIf clsStaticParameter.DeploymentMode = DeploymentMode.Stub Then
            xmlDocResponse.Load(clsStaticParameter.PathReqRespFolder_Stub & "FXRATE-REQUEST_FUll-Response.xml")
            objclsDBUpdate.SaveRequestResponseXML(iRequest_Id, 3, xmlDocResponse.InnerXml)
        End If
        Return xmlDocResponse
    End Function

    Private Function ChargeMessageResponse(ByVal xmlDocRENVOLINRequest As XmlDocument, ByVal xmlComeFromIntegra As XmlDocument, ByVal iRequest_Id As Integer) As XmlDocument
        Dim xmlDocResponse As New XmlDocument
        If clsStaticParameter.DeploymentMode = DeploymentMode.Production Then
            xmlDocResponse = SendRequestToMQ(xmlDocRENVOLINRequest, iRequest_Id)
        ElseIf clsStaticParameter.DeploymentMode = DeploymentMode.Testing Then
        ElseIf clsStaticParameter.DeploymentMode = DeploymentMode.Stub Then
            xmlDocResponse.Load(clsStaticParameter.PathReqRespFolder_Stub & "SWTGEN_Response.xml")
            objclsDBUpdate.SaveRequestResponseXML(iRequest_Id, 3, xmlDocResponse.InnerXml)
        End If
        Return xmlDocResponse
    End Function

    ''' <summary>
    ''' Builds an adapter from five queue settings in clsStaticParameterRENVOLIN, sends the
    ''' request's InnerXml, reads the reply text, stores it and parses it. Any failure, whether from
    ''' the adapter, the save or the parse, is written to the error log and then rethrown, so the
    ''' caller still sees it.
    ''' </summary>
    Private Function SendRequestToMQ(ByVal xmlDocRENVOLINRequest As XmlDocument, ByVal iRequest_ID As Integer) As XmlDocument

        Dim xmlDocResponse As New XmlDocument
        Dim xmlstring As String

        Try

            Dim objMQAdapter As New MQInterator(clsStaticParameterRENVOLIN.RequestQMName, clsStaticParameterRENVOLIN.RequestQueueName, clsStaticParameterRENVOLIN.HostQMNName, clsStaticParameterRENVOLIN.ResponseQueueName, clsStaticParameterRENVOLIN.ResponseWaitInterval)
            objMQAdapter.SendRequest(xmlDocRENVOLINRequest.InnerXml)

            xmlstring = objMQAdapter.GetResponse()

            ' Saved before the declaration is stripped, so the stored record holds the reply
            ' exactly as the queue returned it. The record is kept even if LoadXml then fails.
            objclsDBUpdate.SaveRequestResponseXML(iRequest_ID, 3, xmlstring)
            ' Removes only this exact declaration text, with double quotes and upper-case UTF-8.
            ' A declaration written any other way, for example with single quotes, is left in the
            ' string that goes to LoadXml.
            xmlstring = xmlstring.Replace("<?xml version=""1.0"" encoding=""UTF-8""?>", "")


            xmlDocResponse.LoadXml(xmlstring)


        Catch ex As Exception
            clsWriteErrorLog.WriteLogFilethrd("Error - MQAdapter : ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source, "", "", "")
            Throw ex
        End Try

        Return xmlDocResponse

    End Function

    ''' <summary>
    ''' Calls the UspInserXMlResponse procedure with the three values written into the command text.
    ''' Single quotes in the XML are doubled so that it stays one string literal. Returns True on
    ''' success; on failure it logs the error and falls through, returning the Boolean default,
    ''' False.
    ''' </summary>
    Private Function SaveRequestResponseXM_OLDD(ByVal iRequest_ID As Integer, ByVal iRequest_XML_Type As Integer, ByVal strRequest_XML As String) As Boolean
        Try
            Dim objDal As New NewDal
            Dim strSql As String
            strSql = "UspInserXMlResponse @Request_ID = " & iRequest_ID & ", @Request_XML_Type = " & iRequest_XML_Type & ", @Request_XML = '" & Replace(strRequest_XML, "'", "''") & "'"
            objDal.ExecQuiery(strSql)
            Return True
        Catch ex As Exception
            clsWriteErrorLog.WriteLogFilethrd("Error - in update Save RENVOLIN REsponse : ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source, "", "", "")
        End Try
    End Function
End Class
