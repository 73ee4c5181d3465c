' Settings shared by the product's services, read from the running program's App.config the way
' clsStaticParameterRENVOLIN reads its own keys.
Public Class clsStaticParameter

    Public Shared ReadOnly Property DbConnectionStringMain() As String
        Get
            Return ConfigurationManager.AppSettings("DbConnectionStringMain")
        End Get
    End Property

    ''' <summary>
    ''' 0 Stub, 1 Testing, 2 Production, the numbers of the DeploymentMode enums of the callers.
    ''' </summary>
    Public Shared ReadOnly Property DeploymentMode() As Integer
        Get
            Return ConfigurationManager.AppSettings("DeploymentMode")
        End Get
    End Property

    ''' <summary>
    ''' Folder of the stub reply files; callers append the file name, so it ends with a separator.
    ''' </summary>
    Public Shared ReadOnly Property PathReqRespFolder_Stub() As String
        Get
            Return ConfigurationManager.AppSettings("PathReqRespFolder_Stub")
        End Get
    End Property

    Public Shared ReadOnly Property ErrorRespCodeXMLTransformation() As String
        Get
            Return ConfigurationManager.AppSettings("ErrorRespCodeXMLTransformation")
        End Get
    End Property

    Public Shared ReadOnly Property ErrorRespCodeCommunicationFailed() As String
        Get
            Return ConfigurationManager.AppSettings("ErrorRespCodeCommunicationFailed")
        End Get
    End Property

End Class
