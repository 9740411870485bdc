''' <summary>
''' Carries the result of a background activation to DeferredInstallComplete handlers.
''' </summary>
Public Class ClientLicenseEventArgs
    Inherits EventArgs

    Private m_InstallError As InstallErrorResults

    Public Sub New(ByVal InstallError As InstallErrorResults)
        m_InstallError = InstallError
    End Sub

    ''' <summary>
    ''' The result of the finished activation.
    ''' </summary>
    Public ReadOnly Property InstallError() As InstallErrorResults
        Get
            Return m_InstallError
        End Get
    End Property

End Class

''' <summary>
''' An additional system identifier signed into the certificate, with its values.
''' </summary>
Public Interface ISystemIdentifier
    ReadOnly Property Name() As String
    ReadOnly Property Values() As String()
End Interface
