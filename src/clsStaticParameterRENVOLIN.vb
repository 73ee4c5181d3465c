' Exposes application settings as shared read-only properties. Most of them go through
' GetConfigValue, which can cut a value to a fixed number of characters. The queue properties feed
' the adapter built in clsRENVOLINConnector.SendRequestToMQ. The client properties read
' AppSettings directly, and ExpiryDate is worked out from the current date on each read.
Imports System.Configuration
Imports CommonLib

Public Class clsStaticParameterRENVOLIN

    ''' <summary>
    ''' Cut to the first two characters. For example, a five-character value returns its first two,
    ''' while a value of two or fewer characters comes back whole.
    ''' </summary>
    Public Shared ReadOnly Property Country() As String
        Get
            Return GetConfigValue("Country", 2)
        End Get
    End Property

    Public Shared ReadOnly Property ChannelType() As String
        Get
            Return GetConfigValue("ChannelType", 2)
        End Get
    End Property

    ''' <summary>
    ''' Cut to four characters, as are VersionNum and ChannelId; HostUserId below is cut to fifteen.
    ''' </summary>
    Public Shared ReadOnly Property BrCode() As String
        Get
            Return GetConfigValue("BrCode", 4)
        End Get
    End Property

    Public Shared ReadOnly Property VersionNum() As String
        Get
            Return GetConfigValue("VersionNum", 4)
        End Get
    End Property

    Public Shared ReadOnly Property ChannelId() As String
        Get
            Return GetConfigValue("ChannelId", 4)
        End Get
    End Property


    Public Shared ReadOnly Property HostUserId() As String
        Get
            Return GetConfigValue("HostUserId", 15)
        End Get
    End Property


    ''' <summary>
    ''' Cut to a single character, as is IsOnline.
    ''' </summary>
    Public Shared ReadOnly Property ContinueOnError() As String
        Get
            Return GetConfigValue("ContinueOnError", 1)
        End Get
    End Property


    Public Shared ReadOnly Property IsOnline() As String
        Get
            Return GetConfigValue("IsOnline", 1)
        End Get
    End Property

    Public Shared ReadOnly Property HoldDeptCode() As String
        Get
            Return GetConfigValue("HoldDeptCode")
        End Get
    End Property

    Public Shared ReadOnly Property HoldRsnCode() As String
        Get
            Return GetConfigValue("HoldRsnCode")
        End Get
    End Property

    Public Shared ReadOnly Property AcCategory() As String
        Get
            Return GetConfigValue("AcCategory")
        End Get
    End Property

    ''' <summary>
    ''' Adds ExpiryAfterMonth months to the current local date and formats the result as day, month
    ''' and four-digit year with no separators. AddMonths moves to the last valid day when the
    ''' target month is shorter. A missing key gives Convert.ToInt32 a null string, which yields 0,
    ''' so the expiry is today. A non-numeric value throws from this getter.
    ''' </summary>
    Public Shared ReadOnly Property ExpiryDate() As String
        Get
            Return Date.Now.AddMonths(Convert.ToInt32(GetConfigValue("ExpiryAfterMonth"))).ToString("ddMMyyyy")
        End Get
    End Property

    Public Shared ReadOnly Property AcType() As String
        Get
            Return GetConfigValue("AcType")
        End Get
    End Property


    '=============Clients==================
    Public Shared ReadOnly Property mqManager() As String
        Get
            Return System.Configuration.ConfigurationManager.AppSettings("mqManager")
        End Get
    End Property
    Public Shared ReadOnly Property channel() As String
        Get
            Return System.Configuration.ConfigurationManager.AppSettings("channel")
        End Get
    End Property
    Public Shared ReadOnly Property ipAddress() As String
        Get
            Return System.Configuration.ConfigurationManager.AppSettings("ipAddress")
        End Get
    End Property
    Public Shared ReadOnly Property putQueue() As String
        Get
            Return System.Configuration.ConfigurationManager.AppSettings("putQueue")
        End Get
    End Property
    Public Shared ReadOnly Property getQueue() As String
        Get
            Return System.Configuration.ConfigurationManager.AppSettings("getQueue")
        End Get
    End Property
    ''' <summary>
    ''' The setting string is converted to Integer implicitly, so a non-numeric value throws here.
    ''' Unlike GetConfigValue, these direct reads log nothing. The same holds for timeout and
    ''' charSet.
    ''' </summary>
    Public Shared ReadOnly Property port() As Integer
        Get
            Return System.Configuration.ConfigurationManager.AppSettings("port")
        End Get
    End Property
    Public Shared ReadOnly Property timeout() As Integer
        Get
            Return System.Configuration.ConfigurationManager.AppSettings("timeout")
        End Get
    End Property
    Public Shared ReadOnly Property charSet() As Integer
        Get
            Return System.Configuration.ConfigurationManager.AppSettings("charSet")
        End Get
    End Property

    Public Shared ReadOnly Property DbTxnCode() As String
        Get
            Return GetConfigValue("DbTxnCode")
        End Get
    End Property

    Public Shared ReadOnly Property CrTxnCode() As String
        Get
            Return GetConfigValue("CrTxnCode")
        End Get
    End Property

    ''' <summary>
    ''' Passed, with the four properties after it and in that order, to the queue adapter built in
    ''' SendRequestToMQ.
    ''' </summary>
    Public Shared ReadOnly Property RequestQMName() As String
        Get
            Return GetConfigValue("RequestQMName")
        End Get
    End Property

    Public Shared ReadOnly Property RequestQueueName() As String
        Get
            Return GetConfigValue("RequestQueueName")
        End Get
    End Property

    Public Shared ReadOnly Property HostQMNName() As String
        Get
            Return GetConfigValue("HostQMNName")
        End Get
    End Property

    Public Shared ReadOnly Property ResponseQueueName() As String
        Get
            Return GetConfigValue("ResponseQueueName")
        End Get
    End Property

    ''' <summary>
    ''' Returned as uncut text and passed unchanged to the adapter's constructor.
    ''' </summary>
    Public Shared ReadOnly Property ResponseWaitInterval() As String
        Get
            Return GetConfigValue("ResponseWaitInterval")
        End Get
    End Property
    
    Public Shared ReadOnly Property NostroHostRef() As String
        Get
            Return GetConfigValue("NostroHostRef")
        End Get
    End Property

    ''' <summary>
    ''' Seconds the service waits between two polls for pending requests.
    ''' </summary>
    Public Shared ReadOnly Property PollIntervalSeconds() As String
        Get
            Return GetConfigValue("PollIntervalSeconds")
        End Get
    End Property

    ''' <summary>
    ''' Returns the AppSettings value for the key. When iValueLenth is not -1, Left keeps at most
    ''' that many characters. For example, BrCode with length 4 and a six-character value returns
    ''' the first four. If reading fails, the error is logged and the value read so far is returned
    ''' instead of an exception.
    ''' </summary>
    Public Shared Function GetConfigValue(ByVal strConfigKey As String, Optional ByVal iValueLenth As Integer = -1) As String
        Dim strConfigValue As String = ""
        Try

            strConfigValue = ConfigurationManager.AppSettings(strConfigKey)
            If iValueLenth <> -1 Then
                strConfigValue = Left(strConfigValue, iValueLenth)
            Else
                strConfigValue = ConfigurationManager.AppSettings(strConfigKey)
            End If

        Catch ex As Exception
            clsWriteErrorLog.WriteLogFilethrd("Error in Config File : ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source, "", "", "")
        End Try
        Return (strConfigValue)
    End Function

End Class
