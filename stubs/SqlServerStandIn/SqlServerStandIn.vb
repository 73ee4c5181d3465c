' STAND-IN: SQL Server can't be had here, so this plain replacement listens on ListenAddress and
' ListenPort (App.config) and speaks as much TDS as System.Data.SqlClient needs: pre-login without
' encryption, login, SQL batches of the form "ProcName @Name = 'value', ..." and procedure calls
' with parameters. Each call is handed on to the procedure of the same name in MariaDB (setting
' MariaDb), matching parameters by name, and every result set it returns is sent back: integers as
' integers, everything else as text of any length. A MariaDB error comes back as a SQL error.
Module SqlServerStandIn

    Private Const PacketSize As Integer = 4096

    Sub Main()
        Dim objListener As New TcpListener(IPAddress.Parse(ConfigurationManager.AppSettings("ListenAddress")), CInt(ConfigurationManager.AppSettings("ListenPort")))
        objListener.Start()
        Console.WriteLine("SQL Server stand-in listening on " & objListener.LocalEndpoint.ToString())
        Do
            Dim objThread As New Thread(AddressOf Serve)
            objThread.IsBackground = True
            objThread.Start(objListener.AcceptTcpClient())
        Loop
    End Sub

    Private Sub Serve(ByVal objState As Object)
        Try
            Using objClient As TcpClient = objState, objStream As NetworkStream = objClient.GetStream(), objDb As New MySqlConnection(ConfigurationManager.AppSettings("MariaDb"))
                objDb.Open()
                Do
                    Dim bType As Byte
                    Dim arrPayload As Byte() = ReadMessage(objStream, bType)
                    If arrPayload Is Nothing Then Exit Do
                    Select Case bType
                        Case &H12
                            Send(objStream, New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 11, 0, 12, &H38, 0, 0, 2, 0, 0})
                        Case &H10
                            ' The login is acknowledged for any user name and password; SQL Server
                            ' checks the credentials and refuses a login that fails.
                            Send(objStream, LoginReply())
                        Case &H1
                            Dim strText As String = Encoding.Unicode.GetString(arrPayload, BitConverter.ToInt32(arrPayload, 0), arrPayload.Length - BitConverter.ToInt32(arrPayload, 0))
                            Dim colArgs As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                            For Each objMatch As Match In Regex.Matches(strText, "@(\w+)\s*=\s*(?:'((?:[^']|'')*)'|([^,\s]+))")
                                colArgs(objMatch.Groups(1).Value) = If(objMatch.Groups(2).Success, objMatch.Groups(2).Value.Replace("''", "'"), objMatch.Groups(3).Value)
                            Next
                            ' SQL Server runs a batch's whole T-SQL text; here only the first name
                            ' of the batch is called as a procedure, with whatever @Name = value
                            ' pairs appear anywhere in the text, and any other statement in it is
                            ' not run.
                            Send(objStream, RunCall(objDb, Regex.Match(strText, "^\s*(?:exec(?:ute)?\s+)?\[?(\w+)", RegexOptions.IgnoreCase).Groups(1).Value, colArgs, &HFD))
                        Case &H3
                            Dim strName As String = ""
                            Dim colArgs As Dictionary(Of String, Object) = ReadRpc(arrPayload, strName)
                            Send(objStream, RunCall(objDb, strName, colArgs, &HFE))
                        Case &H6
                            Dim objOut As New BinaryWriter(New MemoryStream)
                            ' An attention is answered at once with an acknowledging DONE and
                            ' nothing is cancelled, because each call here has already finished
                            ' before the next message is read.
                            WriteDone(objOut, &HFD, &H20, 0)
                            Send(objStream, CType(objOut.BaseStream, MemoryStream).ToArray())
                    End Select
                Loop
            End Using
        Catch ex As Exception
            Console.WriteLine("Connection closed: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads packets until the one marked end-of-message and returns their joined payload, or
    ''' Nothing when the client has closed the connection.
    ''' </summary>
    Private Function ReadMessage(ByVal objStream As Stream, ByRef bType As Byte) As Byte()
        Dim objPayload As New MemoryStream
        Do
            Dim arrHeader As Byte() = ReadExactly(objStream, 8)
            If arrHeader Is Nothing Then Return Nothing
            bType = arrHeader(0)
            Dim arrBody As Byte() = ReadExactly(objStream, arrHeader(2) * 256 + arrHeader(3) - 8)
            If arrBody Is Nothing Then Return Nothing
            objPayload.Write(arrBody, 0, arrBody.Length)
            If (arrHeader(1) And 1) = 1 Then Return objPayload.ToArray()
        Loop
    End Function

    Private Function ReadExactly(ByVal objStream As Stream, ByVal iCount As Integer) As Byte()
        Dim arrBuffer(iCount - 1) As Byte
        Dim iRead As Integer = 0
        While iRead < iCount
            Dim iGot As Integer = objStream.Read(arrBuffer, iRead, iCount - iRead)
            If iGot = 0 Then Return Nothing
            iRead += iGot
        End While
        Return arrBuffer
    End Function

    ''' <summary>
    ''' Sends a reply as tabular-result packets of at most PacketSize bytes.
    ''' </summary>
    Private Sub Send(ByVal objStream As Stream, ByVal arrPayload As Byte())
        Dim iOffset As Integer = 0
        Dim bPacketId As Byte = 1
        Do
            Dim iLength As Integer = Math.Min(PacketSize - 8, arrPayload.Length - iOffset)
            Dim bLast As Byte = If(iOffset + iLength = arrPayload.Length, 1, 0)
            objStream.Write(New Byte() {4, bLast, CByte((iLength + 8) \ 256), CByte((iLength + 8) Mod 256), 0, 0, bPacketId, 0}, 0, 8)
            objStream.Write(arrPayload, iOffset, iLength)
            iOffset += iLength
            bPacketId = CByte((bPacketId + 1) Mod 256)
            If bLast = 1 Then Exit Do
        Loop
    End Sub

    ''' <summary>
    ''' The default collation (Latin1_General_CI_AS), the login acknowledgement for TDS 7.4 and DONE.
    ''' </summary>
    Private Function LoginReply() As Byte()
        Dim objOut As New BinaryWriter(New MemoryStream)
        objOut.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0})
        Dim arrName As Byte() = Encoding.Unicode.GetBytes("SqlServerStandIn")
        objOut.Write(CByte(&HAD))
        objOut.Write(CUShort(10 + arrName.Length))
        objOut.Write(New Byte() {1, &H74, 0, 0, 4, CByte(arrName.Length \ 2)})
        objOut.Write(arrName)
        objOut.Write(New Byte() {11, 0, 0, 0})
        WriteDone(objOut, &HFD, 0, 0)
        Return CType(objOut.BaseStream, MemoryStream).ToArray()
    End Function

    ''' <summary>
    ''' Reads a procedure call: ALL_HEADERS, the procedure name, the option flags, then each
    ''' parameter's name, status, type and value (integers and Unicode text, also of any length).
    ''' </summary>
    Private Function ReadRpc(ByVal arrPayload As Byte(), ByRef strName As String) As Dictionary(Of String, Object)
        Dim colArgs As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Dim objIn As New BinaryReader(New MemoryStream(arrPayload))
        objIn.BaseStream.Position = objIn.ReadInt32()
        strName = Encoding.Unicode.GetString(objIn.ReadBytes(objIn.ReadUInt16() * 2))
        objIn.ReadUInt16()
        While objIn.BaseStream.Position < arrPayload.Length
            Dim strParameter As String = Encoding.Unicode.GetString(objIn.ReadBytes(objIn.ReadByte() * 2)).TrimStart("@"c)
            objIn.ReadByte()
            Dim bType As Byte = objIn.ReadByte()
            Select Case bType
                Case &H26
                    objIn.ReadByte()
                    Select Case objIn.ReadByte()
                        Case 0 : colArgs(strParameter) = DBNull.Value
                        Case 1 : colArgs(strParameter) = objIn.ReadByte()
                        Case 2 : colArgs(strParameter) = objIn.ReadInt16()
                        Case 4 : colArgs(strParameter) = objIn.ReadInt32()
                        Case 8 : colArgs(strParameter) = objIn.ReadInt64()
                    End Select
                Case &HE7, &HEF
                    Dim iMaxLength As Integer = objIn.ReadUInt16()
                    objIn.ReadBytes(5)
                    If iMaxLength <> &HFFFF Then
                        Dim iLength As Integer = objIn.ReadUInt16()
                        colArgs(strParameter) = If(iLength = &HFFFF, DBNull.Value, Encoding.Unicode.GetString(objIn.ReadBytes(iLength)))
                    ElseIf objIn.ReadUInt64() = ULong.MaxValue Then
                        colArgs(strParameter) = DBNull.Value
                    Else
                        Dim objText As New MemoryStream
                        Dim iChunk As Integer = objIn.ReadInt32()
                        While iChunk > 0
                            objText.Write(objIn.ReadBytes(iChunk), 0, iChunk)
                            iChunk = objIn.ReadInt32()
                        End While
                        colArgs(strParameter) = Encoding.Unicode.GetString(objText.ToArray())
                    End If
                Case Else
                    ' SQL Server accepts parameters of every type, such as bit, decimal or
                    ' datetime; this stub takes only integers and Unicode text and fails the
                    ' connection on any other type.
                    Throw New NotSupportedException("Parameter type " & bType & " of " & strName)
            End Select
        End While
        Return colArgs
    End Function

    ''' <summary>
    ''' Calls the MariaDB procedure with the arguments in its own parameter order and returns the
    ''' tokens of every result set, ended by DONE (batch) or DONEPROC (procedure call).
    ''' </summary>
    Private Function RunCall(ByVal objDb As MySqlConnection, ByVal strName As String, ByVal colArgs As Dictionary(Of String, Object), ByVal bDoneToken As Byte) As Byte()
        Dim objOut As New BinaryWriter(New MemoryStream)
        Try
            Dim colNames As New List(Of String)
            Using objLookup As New MySqlCommand("SELECT PARAMETER_NAME FROM information_schema.PARAMETERS WHERE SPECIFIC_SCHEMA = DATABASE() AND SPECIFIC_NAME = @name AND ORDINAL_POSITION > 0 ORDER BY ORDINAL_POSITION", objDb)
                objLookup.Parameters.AddWithValue("@name", strName)
                Using objReader As MySqlDataReader = objLookup.ExecuteReader()
                    While objReader.Read()
                        colNames.Add(objReader.GetString(0))
                    End While
                End Using
            End Using
            Using objCommand As New MySqlCommand("", objDb)
                For i As Integer = 0 To colNames.Count - 1
                    ' A parameter of the MariaDB procedure that the call leaves out is passed as
                    ' NULL, and an argument whose name the procedure lacks is dropped. SQL Server
                    ' instead uses the parameter's default or raises an error for a missing
                    ' parameter, and it rejects an argument it does not know.
                    objCommand.Parameters.AddWithValue("@p" & i, If(colArgs.ContainsKey(colNames(i)), colArgs(colNames(i)), DBNull.Value))
                Next
                objCommand.CommandText = "CALL `" & strName.Replace("`", "") & "`(" & String.Join(", ", colNames.ConvertAll(Function(s) "@p" & colNames.IndexOf(s))) & ")"
                Using objReader As MySqlDataReader = objCommand.ExecuteReader()
                    Do
                        If objReader.FieldCount > 0 Then WriteResultSet(objOut, objReader)
                    Loop While objReader.NextResult()
                End Using
            End Using
            WriteDone(objOut, bDoneToken, 0, 0)
        Catch ex As Exception
            objOut = New BinaryWriter(New MemoryStream)
            Dim objError As New BinaryWriter(New MemoryStream)
            ' Every failure gets the same error number, state and class, with the MariaDB message
            ' as its text. SQL Server gives each error its own number, state and class.
            objError.Write(50000)
            objError.Write(New Byte() {1, 16})
            objError.Write(CUShort(ex.Message.Length))
            objError.Write(Encoding.Unicode.GetBytes(ex.Message))
            objError.Write(CByte(0))
            objError.Write(CByte(strName.Length))
            objError.Write(Encoding.Unicode.GetBytes(strName))
            objError.Write(0)
            objOut.Write(CByte(&HAA))
            objOut.Write(CUShort(objError.BaseStream.Length))
            objOut.Write(CType(objError.BaseStream, MemoryStream).ToArray())
            WriteDone(objOut, bDoneToken, 2, 0)
        End Try
        Return CType(objOut.BaseStream, MemoryStream).ToArray()
    End Function

    ''' <summary>
    ''' Column metadata, then one row token a row, then DONEINPROC with the row count. Integers of
    ''' up to 32 bits are int, wider ones bigint, the rest nvarchar(max).
    ''' </summary>
    Private Sub WriteResultSet(ByVal objOut As BinaryWriter, ByVal objReader As MySqlDataReader)
        Dim arrSizes(objReader.FieldCount - 1) As Byte
        objOut.Write(CByte(&H81))
        objOut.Write(CUShort(objReader.FieldCount))
        For i As Integer = 0 To objReader.FieldCount - 1
            Select Case Type.GetTypeCode(objReader.GetFieldType(i))
                Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32
                    arrSizes(i) = 4
                Case TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64
                    arrSizes(i) = 8
            End Select
            objOut.Write(0)
            objOut.Write(CUShort(1))
            If arrSizes(i) > 0 Then
                objOut.Write(New Byte() {&H26, arrSizes(i)})
            Else
                ' SQL Server sends decimal, date and bit columns in their own types. This stub
                ' sends them as text, so SqlClient and a filled DataSet see them as String, not
                ' Decimal, DateTime or Boolean.
                objOut.Write(New Byte() {&HE7, &HFF, &HFF, 9, 4, &HD0, 0, &H34})
            End If
            objOut.Write(CByte(objReader.GetName(i).Length))
            objOut.Write(Encoding.Unicode.GetBytes(objReader.GetName(i)))
        Next
        Dim lRows As Long = 0
        While objReader.Read()
            objOut.Write(CByte(&HD1))
            For i As Integer = 0 To objReader.FieldCount - 1
                If arrSizes(i) > 0 AndAlso objReader.IsDBNull(i) Then
                    objOut.Write(CByte(0))
                ElseIf arrSizes(i) = 4 Then
                    objOut.Write(CByte(4))
                    objOut.Write(Convert.ToInt32(objReader.GetValue(i)))
                ElseIf arrSizes(i) = 8 Then
                    objOut.Write(CByte(8))
                    objOut.Write(Convert.ToInt64(objReader.GetValue(i)))
                ElseIf objReader.IsDBNull(i) Then
                    objOut.Write(ULong.MaxValue)
                Else
                    Dim arrText As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(objReader.GetValue(i)))
                    objOut.Write(CULng(arrText.Length))
                    If arrText.Length > 0 Then
                        objOut.Write(arrText.Length)
                        objOut.Write(arrText)
                    End If
                    objOut.Write(0)
                End If
            Next
            lRows += 1
        End While
        WriteDone(objOut, &HFF, &H11, lRows)
    End Sub

    Private Sub WriteDone(ByVal objOut As BinaryWriter, ByVal bToken As Byte, ByVal iStatus As UShort, ByVal lRows As Long)
        objOut.Write(bToken)
        objOut.Write(iStatus)
        objOut.Write(CUShort(0))
        objOut.Write(lRows)
    End Sub

End Module
