' The service start: processes the pending requests again and again, PollIntervalSeconds apart,
' until the process is stopped.
Module RENVOLINService

    Sub Main()
        Dim objRequestProcess As New clsRequestProcess
        Do
            objRequestProcess.ProcessstStart()
            System.Threading.Thread.Sleep(Convert.ToInt32(clsStaticParameterRENVOLIN.PollIntervalSeconds) * 1000)
        Loop
    End Sub

End Module
