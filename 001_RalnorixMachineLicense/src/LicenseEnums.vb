''' <summary>
''' How InstallLicense and InstallDemo activate with the license servers.
''' </summary>
Public Enum InstallationModes
    AsyncAllowDeferred
    SyncActivationRequired
    SyncAllowDeferred
End Enum

''' <summary>
''' The result of verifying the license of this machine.
''' </summary>
Public Enum ValidationStatus
    Success
    TempSuccess
    InvalidCertificate
    DemoExpired
    LicenseFileDeleted
    FullLicense = Success
    DemoLicense = TempSuccess
End Enum

''' <summary>
''' The result of an installation or activation. Values from 100 up are refusals or
''' unusable certificates; those below leave a license usable or pending.
''' </summary>
Public Enum InstallErrorResults
    NoOperationCalled = 0
    NoError
    LicenseAlreadyPresent
    AsyncRequestStarted
    DeferServerError
    CodeReuseWarning
    NoLicenseServers
    ServerError
    InvalidCode = 100
    InvalidCertificate
    CodeReuseBlocked
    DemoExpired
    DemoInstallOnRegisteredSystem
    DemoInstallOnPrevRegisteredSystem
    NoSuchApplication
    CertSaveError
    Success = NoError
End Enum

''' <summary>
''' The answer of a license server to an activation request.
''' </summary>
Public Enum SigningResults
    Success
    AlreadySigned
    CertInvalid
    CodeReuseBlock
    CodeReuseWarning
    DemoExpired
    DemoInstallOnRegisteredSystem
    InvalidCode
    NoSuchApplication
    ServerError
    NoLicenseServer
End Enum
