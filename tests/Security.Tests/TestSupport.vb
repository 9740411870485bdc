Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports Ralnorix.MachineLicense

' The demo license file beside the tests is shared by several classes
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

Friend Module TestSupport

    ' A ClientLicense for a test application, with its license file in a new temporary folder,
    ' and the public half of the given key or of a new one
    Friend Function NewLicense(Optional ByVal password As String = "Secret42", Optional ByVal key As RSA = Nothing) As ClientLicense
        Dim license As New ClientLicense("TestApplication", password, If(key, New RSACryptoServiceProvider(1024)).ToXmlString(False))
        license.LicenseFilePath = Path.Combine(NewFolder(), "TestApplication.dlsc")
        Return license
    End Function

    Friend Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ' A loopback port on which nothing listens
    Friend Function ClosedPort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = PortOf(listener)
        listener.Stop()
        Return port
    End Function

    Friend Function PortOf(ByVal listener As TcpListener) As Integer
        Return CType(listener.LocalEndpoint, IPEndPoint).Port
    End Function

End Module

' The library's caller hands in its own additional identifiers
Friend Class SystemIdentifier
    Implements ISystemIdentifier

    Private m_Name As String
    Private m_Values() As String

    Friend Sub New(ByVal name As String, ByVal ParamArray values() As String)
        m_Name = name
        m_Values = values
    End Sub

    Public ReadOnly Property Name() As String Implements ISystemIdentifier.Name
        Get
            Return m_Name
        End Get
    End Property

    Public ReadOnly Property Values() As String() Implements ISystemIdentifier.Values
        Get
            Return m_Values
        End Get
    End Property

End Class
