' Writes error entries to the day's log file in the folder that the setting ErrorLogFolder names.
' Services call it from several threads at once, so each entry is written whole under one lock.
Public Class clsWriteErrorLog

    Private Shared ReadOnly objLogLock As New Object

    Public Shared Sub WriteLogFilethrd(ByVal strModuleName As String, ByVal strStackTrace As String, ByVal strErrorNumber As String, ByVal strErrorMessage As String, ByVal strUserId As String, ByVal strMachineId As String, ByVal strMachineIP As String)
        Dim strFolder As String = ConfigurationManager.AppSettings("ErrorLogFolder")
        Dim strEntry As String = Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " | " & strModuleName & " | Error No : " & strErrorNumber & " | " & strErrorMessage &
            " | User : " & strUserId & " | Machine : " & strMachineId & " " & strMachineIP & Environment.NewLine & strStackTrace & Environment.NewLine

        SyncLock objLogLock
            Directory.CreateDirectory(strFolder)
            File.AppendAllText(Path.Combine(strFolder, "ErrorLog_" & Date.Now.ToString("yyyyMMdd") & ".txt"), strEntry)
        End SyncLock
    End Sub

End Class
