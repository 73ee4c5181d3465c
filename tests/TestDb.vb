' Test helpers: request rows are put into MariaDB directly (the stand-in passes on procedure calls
' only), the service then processes them through the SQL Server stand-in as when it runs.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module TestDb

    Private ReadOnly strMariaDb As String = ConfigurationManager.OpenMappedExeConfiguration(New ExeConfigurationFileMap With {.ExeConfigFilename = "SqlServerStandIn.config"}, ConfigurationUserLevel.None).AppSettings.Settings("MariaDb").Value

    Public Function Scalar(ByVal strSql As String, ByVal ParamArray arrValues() As Object) As Object
        Using objDb As New MySqlConnection(strMariaDb), objCommand As New MySqlCommand(strSql, objDb)
            For i As Integer = 0 To arrValues.Length - 1
                objCommand.Parameters.AddWithValue("@p" & i, arrValues(i))
            Next
            objDb.Open()
            Return objCommand.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Puts a pending request in, from the given source or else from a source of its own, and returns
    ''' its ID.
    ''' </summary>
    Public Function InsertRequest(ByVal iMode As Integer, ByVal strXml As String, Optional ByVal strSource As String = Nothing) As Integer
        Return Convert.ToInt32(Scalar("INSERT INTO tblRequest (Request_XML, Interface_Mode, Request_CreatedFrom) VALUES (@p0, @p1, @p2); SELECT LAST_INSERT_ID()", strXml, iMode, If(strSource, Guid.NewGuid().ToString("N"))))
    End Function

    ''' <summary>
    ''' Puts the host's reply in the response queue folder, for a Production poll to take.
    ''' </summary>
    Public Sub QueueReply(ByVal strReply As String)
        Dim strIn As String = Path.Combine("Queues", "HOSTQM", "RENVOLIN.RESPONSE")
        Directory.CreateDirectory(strIn)
        File.WriteAllText(Path.Combine(strIn, "reply.xml"), strReply)
    End Sub

    Public Function Input(ByVal strRoot As String, ByVal strData As String) As String
        Return "<" & strRoot & "><Header><AppUserId>user1</AppUserId><MachineId>PC01</MachineId><MachineIP>127.0.0.1</MachineIP></Header><Data>" & strData & "</Data></" & strRoot & ">"
    End Function

    ''' <summary>
    ''' Runs one poll of the service and waits until the row reaches the status (and, when complete,
    ''' its answer is stored). In Production the poll runs in an application domain whose App.config
    ''' sets DeploymentMode 2 and a one-second ResponseWaitInterval.
    ''' </summary>
    Public Function ProcessUntil(ByVal iRequestId As Integer, ByVal iStatus As Integer, Optional ByVal bProduction As Boolean = False) As Boolean
        Dim objDomain As AppDomain = Nothing
        Try
            If bProduction Then
                File.WriteAllText("Production.config", File.ReadAllText(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile).Replace("""DeploymentMode"" value=""0""", """DeploymentMode"" value=""2""").Replace("""ResponseWaitInterval"" value=""30000""", """ResponseWaitInterval"" value=""1000"""))
                objDomain = AppDomain.CreateDomain("Production", Nothing, New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory, .ConfigurationFile = Path.GetFullPath("Production.config")})
                objDomain.DoCallBack(AddressOf Poll)
            Else
                Poll()
            End If
            For i As Integer = 1 To 100
                If Convert.ToInt32(Scalar("SELECT COUNT(*) FROM tblRequest r WHERE ID = @p0 AND Request_Status = @p1 AND (@p1 <> 3 OR EXISTS (SELECT 1 FROM tblRequestXML WHERE Request_ID = r.ID AND Request_XML_Type = 1))", iRequestId, iStatus)) = 1 Then Return True
                Thread.Sleep(100)
            Next
            Return False
        Finally
            If objDomain IsNot Nothing Then AppDomain.Unload(objDomain)
        End Try
    End Function

    Private Sub Poll()
        Call New clsRequestProcess().ProcessstStart()
    End Sub

    Public Function StoredXml(ByVal iRequestId As Integer, ByVal iType As Integer) As String
        Return Convert.ToString(Scalar("SELECT Request_XML FROM tblRequestXML WHERE Request_ID = @p0 AND Request_XML_Type = @p1 ORDER BY ID DESC LIMIT 1", iRequestId, iType))
    End Function

    Public Function LogText() As String
        Dim strFolder As String = ConfigurationManager.AppSettings("ErrorLogFolder")
        If Not Directory.Exists(strFolder) Then Return ""
        Return String.Join("", Array.ConvertAll(Directory.GetFiles(strFolder), Function(f) File.ReadAllText(f)))
    End Function

End Module
