' STAND-IN: the message queue adapter that reaches the core-banking host's queue managers can't be
' had here, so this plain replacement keeps its queues as folders. A queue is the folder
' <MQQueueRootFolder>\<queue manager>\<queue> (MQQueueRootFolder is an App.config setting) and a
' message is one file in it. The host's reply is whatever message a user or a test puts in the
' response queue's folder.
Public Class MQInterator

    Private ReadOnly strRequestQueueFolder As String
    Private ReadOnly strResponseQueueFolder As String
    Private ReadOnly iResponseWaitInterval As Integer

    ''' <summary>
    ''' Requests go to queue strRequestQueueName of strRequestQMName; replies are read from queue
    ''' strResponseQueueName of strHostQMName. The wait interval is in milliseconds.
    ''' </summary>
    Public Sub New(ByVal strRequestQMName As String, ByVal strRequestQueueName As String, ByVal strHostQMName As String, ByVal strResponseQueueName As String, ByVal iWaitInterval As Integer)
        Dim strRoot As String = ConfigurationManager.AppSettings("MQQueueRootFolder")
        strRequestQueueFolder = Path.Combine(strRoot, strRequestQMName, strRequestQueueName)
        strResponseQueueFolder = Path.Combine(strRoot, strHostQMName, strResponseQueueName)
        iResponseWaitInterval = iWaitInterval
        Directory.CreateDirectory(strRequestQueueFolder)
        Directory.CreateDirectory(strResponseQueueFolder)
    End Sub

    ''' <summary>
    ''' Puts the message in the request queue as a new file whose name sorts in sending order. It is
    ''' written under a temporary name first, so a reader never sees half a message.
    ''' </summary>
    Public Sub SendRequest(ByVal strMessage As String)
        Dim strFile As String = Path.Combine(strRequestQueueFolder, Date.UtcNow.ToString("yyyyMMddHHmmssfffffff") & "_" & Guid.NewGuid().ToString("N") & ".xml")
        File.WriteAllText(strFile & ".tmp", strMessage)
        File.Move(strFile & ".tmp", strFile)
    End Sub

    ''' <summary>
    ''' Takes the oldest message of the response queue, waiting up to the wait interval for one, and
    ''' throws as a queue's "no message available" does when none came in time. A message is taken
    ''' by renaming its file first, so two readers never get the same one.
    ''' </summary>
    Public Function GetResponse() As String
        Dim dtGiveUp As Date = Date.UtcNow.AddMilliseconds(iResponseWaitInterval)
        Do
            Dim arrFiles() As FileInfo = New DirectoryInfo(strResponseQueueFolder).GetFiles()
            Array.Sort(arrFiles, Function(a, b) If(a.LastWriteTimeUtc = b.LastWriteTimeUtc, String.CompareOrdinal(a.Name, b.Name), a.LastWriteTimeUtc.CompareTo(b.LastWriteTimeUtc)))
            For Each objFile As FileInfo In arrFiles
                If objFile.Extension = ".tmp" OrElse objFile.Extension = ".taken" Then Continue For
                Dim strTaken As String = objFile.FullName & "." & Guid.NewGuid().ToString("N") & ".taken"
                Try
                    File.Move(objFile.FullName, strTaken)
                Catch ex As IOException
                    Continue For
                End Try
                Dim strMessage As String = File.ReadAllText(strTaken)
                File.Delete(strTaken)
                Return strMessage
            Next
            If Date.UtcNow >= dtGiveUp Then Throw New Exception("MQRC_NO_MSG_AVAILABLE (2033): no message in " & strResponseQueueFolder)
            Thread.Sleep(100)
        Loop
    End Function

End Class
