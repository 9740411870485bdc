Imports System.IO
Imports System.Net.Sockets
Imports System.Threading
Imports Ralnorix.MachineLicense
Imports Xunit

' Activation with the license-server stand-in, which refuses every application
Public Class ActivationTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance of this class for each test, so each test gets its own listener;
    ''' Start(0) takes a free loopback port, and the listener's background thread answers every
    ''' Activate request with NoSuchApplication and no certificate.
    ''' </summary>
    Private server As TcpListener = LicenseServerStandIn.LicenseServerStandIn.Start(0)
    Private license As ClientLicense = NewLicense()

    Public Sub New()
        ' A demo installation needs days to run; ClientLicenseTests shows that a DemoExpiration of
        ' 0 makes InstallDemo throw InvalidDemoRequest.
        license.DemoExpiration = 30
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stopping the listener makes its pending AcceptTcpClient throw a SocketException, which
        ' ends the serving thread's loop.
        server.Stop()
    End Sub

    Private Function ServerUrl(ByVal port As Integer) As String
        ' The server only logs the request line, so the path after the port is not checked.
        Return "http://127.0.0.1:" & port & "/DlsServer"
    End Function

    <Fact>
    Public Sub RequiredActivationIsRefusedAndWritesNoLicense()
        license.LicenseServers = New String() {ServerUrl(PortOf(server))}
        ' The server's refusal comes back unchanged as NoSuchApplication, and a refused required
        ' activation leaves no license file behind.
        Assert.Equal(InstallErrorResults.NoSuchApplication, license.InstallDemo(InstallationModes.SyncActivationRequired))
        Assert.False(File.Exists(license.LicenseFilePath))
    End Sub

    <Fact>
    Public Sub BackgroundActivationReportsTheRefusal()
        Dim result As InstallErrorResults = InstallErrorResults.NoOperationCalled
        Dim done As New ManualResetEvent(False)
        ' The handler runs on another thread, so the event lets the test wait up to 30 seconds
        ' before it reads result.
        AddHandler license.DeferredInstallComplete, Sub(sender As Object, e As ClientLicenseEventArgs)
                                                        result = e.InstallError
                                                        done.Set()
                                                    End Sub
        license.LicenseServers = New String() {ServerUrl(PortOf(server))}

        ' The call returns AsyncRequestStarted at once; the refusal arrives only later, through
        ' DeferredInstallComplete.
        Assert.Equal(InstallErrorResults.AsyncRequestStarted, license.InstallDemo(InstallationModes.AsyncAllowDeferred))
        Assert.True(done.WaitOne(30000))
        Assert.Equal(InstallErrorResults.NoSuchApplication, result)
    End Sub

    <Fact>
    Public Sub NextServerAnswersWhenTheFirstDoesNot()
        ' The first URL's port has no listener, so the test expects the refusal of the second
        ' server to be returned.
        license.LicenseServers = New String() {ServerUrl(ClosedPort()), ServerUrl(PortOf(server))}
        Assert.Equal(InstallErrorResults.NoSuchApplication, license.InstallDemo(InstallationModes.SyncActivationRequired))
    End Sub

    <Fact>
    Public Sub UnreachableServersGiveNoLicenseServers()
        license.LicenseServers = New String() {ServerUrl(ClosedPort())}
        ' When no server answers at all, the result is NoLicenseServers rather than a refusal
        ' code.
        Assert.Equal(InstallErrorResults.NoLicenseServers, license.InstallDemo(InstallationModes.SyncActivationRequired))
    End Sub

End Class
