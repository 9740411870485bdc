Imports System.Xml
Imports System.IO
Imports System.ComponentModel
Imports System.Resources
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' The primary class used by runtime applications to determine if they are licensed.
''' It verifies whether the application or component is currently licensed and installs
''' licenses and demos, activating them with the license servers.
''' </summary>
<System.Drawing.ToolboxBitmap(GetType(System.Drawing.Bitmap))> Public Class ClientLicense
    Inherits System.ComponentModel.Component

    ''' <summary>
    ''' The <see cref="DeferredInstallComplete">DeferredInstallComplete</see> event is raised
    ''' when an asynchronous license activation has completed.
    ''' </summary>
    ''' <param name="Sender">The object that raised the event</param>
    ''' <param name="e">Argument containing the result of the license install.</param>
    ''' <remarks>
    ''' The event is only raised for activations that run on the background thread.
    ''' </remarks>
    Public Event DeferredInstallComplete(ByVal Sender As Object, ByVal e As ClientLicenseEventArgs)


#Region " Component Designer generated code "

    Public Sub New(ByVal Container As System.ComponentModel.IContainer)
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        Container.Add(Me)
        Init()
    End Sub

    Public Sub New()
        Init()

        'This call is required by the Component Designer.
        InitializeComponent()
    End Sub

    'Component overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        '
        'ClientLicense
        '

    End Sub

#End Region

#Region " Constructors "

    ' Used from within the constructor automatically for consistant default property values
    Private Sub Init()
        m_ServerTimeout = DefaultServerTimeout
    End Sub

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="ApplicationName">Name of the licensed application.</param>
    ''' <param name="Password">Application password.</param>
    ''' <param name="PublicKey">Public key used to verify certificates.</param>
    ''' <remarks>
    ''' Creates an instance of the ClientLicense class, used at run time to verify the license.
    ''' </remarks>
    Public Sub New(ByVal ApplicationName As String, ByVal Password As String, _
           ByVal PublicKey As String)
        ' This constructor does not call Init, so the default server timeout is assigned here.
        m_ServerTimeout = DefaultServerTimeout


        ' WordPattern rejects anything but letters, digits and underscores. Names over 50
        ' characters and passwords over 12 are refused.
        If ApplicationName = "" OrElse Not WordPattern.IsMatch(ApplicationName) OrElse ApplicationName.Length > 50 Then
            Throw New ArgumentException(MachineLicenseException.GetLocalizedString("InvalidParameter"), "ApplicationName")
        End If

        If Password = "" OrElse Not WordPattern.IsMatch(Password) OrElse Password.Length > 12 Then
            Throw New ArgumentException(MachineLicenseException.GetLocalizedString("InvalidParameter"), "Password")
        End If


        ' The public key is only checked for being non-empty. A malformed key surfaces later
        ' when certificates are verified.
        If PublicKey = "" Then
            Throw New ArgumentException(MachineLicenseException.GetLocalizedString("InvalidParameter"), "PublicKey")
        End If

        m_ApplicationName = ApplicationName
        m_Password = Password
        m_PublicKey = PublicKey
    End Sub

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="ResourceName">Name of the resource holding the licensing information.</param>
    ''' <remarks>
    ''' Create a licensing component with a given resource name. This resource
    ''' name will be used to load licensing information for the calling assembly
    ''' from its embedded resources.
    ''' </remarks>
    Public Sub New(ByVal ResourceName As String)
        ' GetCallingAssembly is the assembly that invokes this constructor, so the resource
        ' must be embedded in that caller, not in this library.
        LoadResources(System.Reflection.Assembly.GetCallingAssembly, ResourceName)

    End Sub

#End Region


#Region " License Server Properties "

    Private m_LicenseServers() As String

    ''' <summary>
    ''' LicenseServers specifies the licensing servers to contact to 
    ''' complete the installation of a license on this machine.
    ''' </summary>
    ''' <value>An array of strings containing the URLs of the license servers.
    ''' </value>
    ''' <remarks>
    ''' <para>URLs that do not end with activator.asmx have it appended.</para>
    ''' <para>If multiple server names are specified, the system will attempt to contact each
    ''' in turn until one answers the activation request.</para>
    ''' </remarks>
    <Category("Licensing"), _
         Description("URL of license servers to use")> _
    Public Property LicenseServers() As String()
        Get
            Return m_LicenseServers
        End Get
        Set(ByVal Value As String())
            ' After a resource load, assigning Nothing is ignored, but a non-null array still
            ' replaces the servers.
            If m_ResourceLoaded AndAlso Value Is Nothing Then
                Return
            End If


            If m_AsyncInProgress Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
            End If

            ' Entries are rewritten in the caller's own array. For example, "host/lic" becomes
            ' "host/lic/activator.asmx", while "host/Activator.ASMX" is kept as it is. A null
            ' entry throws at ToLower.
            If Not value Is Nothing Then
                For i As Integer = 0 To value.Length - 1
                    Dim URL As String = value(i)
                    If Not URL.ToLower.EndsWith("activator.asmx") Then
                        If Not URL.EndsWith("/") Then
                            URL = URL & "/"
                        End If
                        URL = URL & "activator.asmx"
                        value(i) = URL
                    End If

                Next
            End If

            m_LicenseServers = Value
        End Set
    End Property

    Private m_ServerTimeout As Integer

    ''' <summary>
    ''' ServerTimeout specifies the timeout in milliseconds to use when
    ''' contacting license servers (LicenseServers above). The default
    ''' value is 7.5 seconds.
    ''' </summary>
    <Category("Licensing"), _
         Description("Timeout to use when contacting licensing servers"), _
         DefaultValue(7500)> _
    Public Property ServerTimeout() As Integer
        Get
            Return m_ServerTimeout
        End Get
        Set(ByVal Value As Integer)
            If m_AsyncInProgress Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
            End If

            m_ServerTimeout = Value
        End Set
    End Property

#End Region

#Region " Application Properties "

    Private m_ApplicationName As String
    Private m_Password As String

    ''' <summary>
    ''' Specifies the Application Name of the component or application 
    ''' being licensed.
    ''' </summary>
    ''' <remarks>
    ''' The Application Name may only contain letters, digits and underscores
    ''' and is limited to 50 characters.
    ''' </remarks>
    <Category("Licensing"), _
         Description("Identifies the application or component being licensed")> _
    Public Property ApplicationName() As String
        Get
            Return m_ApplicationName
        End Get
        Set(ByVal Value As String)
            ' After a resource load, the name is ignored silently. An empty value is also
            ' ignored rather than rejected.
            If m_ResourceLoaded Then
                Return
            End If

            If m_AsyncInProgress Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
            End If

            If Value = "" Then
                Return
            End If

            ' Make sure that the name is usable
            If Not WordPattern.IsMatch(Value) OrElse Value.Length > 50 Then
                Throw New ArgumentException(MachineLicenseException.GetLocalizedString("InvalidParameter"), _
                  "ApplicationName")
            End If

            m_ApplicationName = Value
        End Set
    End Property

    Private m_ResourceName As String

    ''' <summary>
    ''' Identifies the name of the resource containing licensing information.
    ''' </summary>
    ''' <remarks>
    ''' Outside the designer, setting this property loads the resource. The values loaded
    ''' from the resource can no longer be changed through the other properties.
    ''' </remarks>
    <Category("Licensing"), _
         Description("Identifies the name of the resource file containing licensing information")> _
    Public Property ResourceName() As String
        Get
            Return m_ResourceName
        End Get


        Set(ByVal Value As String)
            If m_AsyncInProgress Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
            End If

            m_ResourceName = Value

            If Not Me.DesignMode Then
                LoadResources(System.Reflection.Assembly.GetCallingAssembly, m_ResourceName)
                ' The loaded values take precedence over later property settings
                m_ResourceLoaded = True
            End If
        End Set
    End Property

    Private m_PublicKey As String

    ''' <summary>
    ''' Specifies the public key to use for validating the signature
    ''' on the license certificate. 
    ''' </summary>
    <Category("Licensing"), _
         Description("Specifies the public key for the licenesed application")> _
    Public Property PublicKey() As String
        Get
            Return m_PublicKey
        End Get
        Set(ByVal Value As String)
            ' After a resource load the key is ignored. Otherwise any value, including an
            ' empty one, is accepted without checks.
            If m_ResourceLoaded Then
                Return
            End If

            If m_AsyncInProgress Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
            End If

            m_PublicKey = Value
        End Set
    End Property

    ''' <summary>
    ''' Sets the application password.
    ''' </summary>
    ''' <value>Write only property for the password value. </value>
    ''' <remarks>
    ''' The password may only contain letters, digits and underscores and is limited
    ''' to 12 characters.
    ''' </remarks>
    Public WriteOnly Property ApplicationPassword() As String
        Set(ByVal Value As String)
            If m_AsyncInProgress Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
            End If

            ' Make sure that the password is usable.
            If value = "" OrElse Not WordPattern.IsMatch(Value) OrElse Value.Length > 12 Then
                Throw New ArgumentException(MachineLicenseException.GetLocalizedString("InvalidParameter"), "PasswordString")
            End If

            If m_ResourceLoaded Then
                Return
            End If

            m_Password = Value
        End Set
    End Property


    Private m_DemoExpiration As Integer


    ''' <summary>
    ''' DemoExpiration is 0 if the application does not support demo installs. Otherwise this is the
    ''' number of days that the demo install is valid for.
    ''' </summary>
    ''' <remarks>Valid values range from 0 to 365.</remarks>
    <Category("Licensing"), _
      Description("The number of days a demo installation is valid. Zero for no demo support"), _
      DefaultValue(0)> Public Property DemoExpiration() As Integer
        Get
            Return m_DemoExpiration
        End Get
        Set(ByVal Value As Integer)

            If m_ResourceLoaded Then
                Return
            End If

            If m_AsyncInProgress Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
            End If

            ' Values from 0 to 365 are accepted. Zero means demo installs are refused.
            If Value < 0 Or Value > 365 Then
                Throw New ArgumentOutOfRangeException("Days")
            End If

            m_DemoExpiration = Value
        End Set
    End Property

    Private m_LicenseFilePath As String

    ''' <summary>
    ''' LicenseFilePath allows the automatically generated location of the license file
    ''' to be overriden. This is usually not used.
    ''' </summary>
    ''' <remarks>
    ''' If no path is set, it is derived from the application name.
    ''' </remarks>
    <Browsable(False), _
      DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
     Public Property LicenseFilePath() As String
        Get
            If m_LicenseFilePath Is Nothing Then
                If m_ApplicationName = "" Then
                    Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoApplication)
                End If

                ' The path is computed once and cached. Changing ApplicationName, or loading a
                ' resource, after the first read does not move the license file.
                m_LicenseFilePath = LicensePathResolver.GetLicenseFilePath(m_ApplicationName)
            End If
            Return m_LicenseFilePath
        End Get
        Set(ByVal Value As String)
            If m_AsyncInProgress Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
            End If

            If Value = "" OrElse Value.IndexOfAny(Path.InvalidPathChars) >= 0 Then
                Throw New ArgumentException(MachineLicenseException.GetLocalizedString("InvalidParameter"), "LicenseFilePath")
            End If

            m_LicenseFilePath = Value
        End Set
    End Property

    Private m_AdditionalSystemIdentifiers() As ISystemIdentifier

    ''' <summary>
    ''' Lets you specify additional system identifiers that are signed into
    ''' the certificate and checked when the license is verified.
    ''' </summary>
    ''' <remarks>Names are limited to 50 characters and values to 64 characters,
    ''' using letters, digits, underscores and the characters / = +.</remarks>
    <Browsable(False), _
      DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Property AdditionalSystemIdentifiers() As ISystemIdentifier()
        Get
            Return m_AdditionalSystemIdentifiers
        End Get
        Set(ByVal Value As ISystemIdentifier())
            'Check for legality

            ' Regex allows base64 characters
            Dim keyPattern As New Regex("^(\w|[/=\+])+$")

            If m_AsyncInProgress Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
            End If

            Dim id As ISystemIdentifier
            ' The first invalid name or value rejects the whole array and leaves the previous
            ' identifiers in place. Names and values allow word characters plus "/", "=" and
            ' "+".
            For Each id In Value

                If id.Name = "" OrElse id.Name.Length > 50 OrElse Not keyPattern.IsMatch(id.Name) Then
                    Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidAdditionalKey, id.Name)
                End If

                Dim Key As String
                For Each Key In id.Values
                    If Key = "" OrElse Key.Length > 64 OrElse Not keyPattern.IsMatch(Key) Then
                        Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidAdditionalKey, id.Name & ":" & Key)
                    End If
                Next
            Next

            m_AdditionalSystemIdentifiers = Value
        End Set
    End Property

    Private m_CustomData As System.Collections.Specialized.StringDictionary

    ''' <summary>
    ''' Additional information to sign into a certificate during an installation.
    ''' </summary>
    ''' <value>An instance of the StringDictionary object containing a list of
    ''' custom data.
    ''' </value>
    ''' <remarks>
    ''' <para>
    ''' <b>Valid Keys</b> - Keys are limited to 64 characters and must be in the same
    ''' format as the application name (that is, letters, numbers and underline).
    ''' </para>
    ''' <para>
    ''' <b>Valid Values</b> - Any value must be 255 characters or less.
    ''' </para>
    ''' </remarks>
    <Browsable(False)> _
     Public Property CustomData() As System.Collections.Specialized.StringDictionary
        Get
            Return m_CustomData
        End Get
        Set(ByVal Value As System.Collections.Specialized.StringDictionary)
            If m_AsyncInProgress Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
            End If

            ' Check for legality
            If Value Is Nothing Then
                m_CustomData = Value
                Return

            End If

            Dim key As String

            ' StringDictionary stores its keys in lower case, so these checks apply to the
            ' lowered keys. Empty keys fail WordPattern.
            For Each key In Value.Keys
                If key.Length > 64 Then
                    Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidCustomData)
                End If

                If Not WordPattern.IsMatch(key) Then
                    Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidCustomData)
                End If

                If Value.Item(key).Length > 255 Then
                    Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidCustomData)
                End If
            Next

            ' The dictionary is kept by reference. Entries added to it afterwards are not
            ' validated.
            m_CustomData = Value
        End Set
    End Property

#End Region

#Region " Function Return Properties "

    Private m_DemoVersion As Boolean


    ''' <summary>
    ''' True if the last operation determined that the user was running a demo version
    ''' of the application.
    ''' </summary>
    <Browsable(False)> Public ReadOnly Property DemoVersion() As Boolean
        Get
            Return m_DemoVersion
        End Get
    End Property

    Private m_Licensed As Boolean


    ''' <summary>
    ''' True if the last verification found a valid permanent license.
    ''' </summary>
    <Browsable(False)> Public ReadOnly Property Licensed() As Boolean
        Get
            Return m_Licensed
        End Get
    End Property


    Private m_DeferredLicense As Boolean


    ''' <summary>
    ''' DeferredLicense is true if the activation with the license servers has not
    ''' been completed yet or is running in the background.
    ''' </summary>
    <Browsable(False)> Public ReadOnly Property DeferredLicense() As Boolean
        Get
            Return m_DeferredLicense
        End Get
    End Property

    Private m_ActivationError As InstallErrorResults

    ''' <summary>
    ''' The result of the last activation attempt.
    ''' </summary>
    <Browsable(False)> Public ReadOnly Property InstallError() As InstallErrorResults
        Get
            Return m_ActivationError
        End Get
    End Property

    Private m_InstallThread As System.Threading.Thread

    ''' <summary>
    ''' The thread used to complete an asynchronous activation.
    ''' </summary>
    ''' <remarks>Joining this thread ensures that the pending activation is complete.
    ''' </remarks>
    <Browsable(False)> Public ReadOnly Property InstallThread() As Thread
        Get
            Return m_InstallThread
        End Get
    End Property

    Private m_DemoDaysRemaining As Integer

    ''' <summary>
    ''' DemoDaysRemaining specifies the number of days the demo version of the
    ''' license will remain valid, if DemoVersion is true.
    ''' </summary>
    <Browsable(False)> Public ReadOnly Property DemoDaysRemaining() As Integer
        Get
            Return m_DemoDaysRemaining
        End Get
    End Property

    Private m_InstallationSerial As String

    ''' <summary>
    ''' The installation serial read from a verified permanent license certificate.
    ''' </summary>
    <Browsable(False)> Public ReadOnly Property InstallationSerial() As String
        Get
            Return m_InstallationSerial
        End Get
    End Property

#End Region

#Region "Methods"

#Region "Licensing"

    Dim m_RuntimeKey As String

    ''' <summary>
    ''' The <see cref="ClientLicense.RuntimeKey">RuntimeKey</see> property returns the key
    ''' of the last verified certificate. It can be checked later with VerifyRuntimeKey.
    ''' </summary>
    Public ReadOnly Property RuntimeKey() As String
        Get
            Return m_RuntimeKey
        End Get
    End Property

    ''' <summary>
    ''' VerifyRuntimeKey checks whether a runtime key is valid for this application.
    ''' </summary>
    ''' <param name="RuntimeKey">The runtime key to check.</param>
    ''' <returns>True if the runtime key is valid, false otherwise.</returns>
    Public Function VerifyRuntimeKey(ByVal runtimekey As String) As Boolean
        If runtimekey = "" Then
            Return False
        End If


        Try
            ' A key has exactly three comma-separated parts. Any exception, such as a
            ' malformed Guid or bad base64 text, yields False.
            Dim KeyTok() As String = runtimekey.Split(","c)
            If KeyTok.Length <> 3 Then
                Return False
            End If

            Dim keyver As String = KeyTok(0)
            If keyver = "S" Then
                Dim id As New Guid(KeyTok(1))

                Dim k As String = KeyTok(2)

                ' For "S" keys, the second part must parse as a Guid, and the third is checked
                ' against it with the public key.
                Return SignatureVerifier.Verify(m_PublicKey, k, id)
            ElseIf keyver = "D" Then
                Dim SignedKey As String = KeyTok(1)

                Dim key As Byte() = Convert.FromBase64String(KeyTok(2))

                ' For "D" keys, the third part is decoded and transformed with a value derived
                ' from the password. The result must equal the second part exactly.
                Dim encrkey As String = CipherUtil.Transform(CipherUtil.Transform(key, CipherUtil.Transform(m_Password)))

                If encrkey <> SignedKey Then
                    Return False
                End If

                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function

    Dim m_LicenseServerInstall As Boolean
    Dim m_LicenseDeferredInstall As Boolean
    Dim m_StoredCertificate As System.Xml.XmlDocument


    ''' <summary>
    ''' VerifyLicense verifies the stored license and resets all result properties.
    ''' If the certificate has not been registered with a license server yet, the
    ''' activation is attempted now or in the background.
    ''' </summary>
    ''' <param name="DeferredCheckInBackground">True to run the activation with the
    ''' license servers on a background thread.</param>
    ''' <returns>The result of the verification.</returns>
    Public Function VerifyLicense(ByVal DeferredCheckInBackground As Boolean) As ValidationStatus

        ' ClearState runs before the AsyncInProgress check. A call made during a background
        ' activation therefore resets DemoVersion, Licensed, DeferredLicense and InstallError
        ' before it throws.
        ClearState()

        If m_AsyncInProgress Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
        End If

        If m_ApplicationName = "" OrElse m_Password = "" OrElse m_PublicKey = "" Then
            ' Almost certainly forgot to call the resource loader in init
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoApplication)
        End If

        LoadLicense()

        ' A missing or unreadable license file ends here with all result properties still
        ' cleared.
        If m_StoredCertificate Is Nothing Then
            Return ValidationStatus.InvalidCertificate
        End If

        Dim cu As New LicenseCertificate(Nothing, m_ApplicationName, m_Password)
        cu.SetAdditionalSystemIdentifiers(Me.m_AdditionalSystemIdentifiers)
        cu.CustomData = m_CustomData

        cu.VerifyCertificate(m_StoredCertificate, m_PublicKey, False)

        ' Make sure the installation is legal for this application.
        If cu.Validated <> ValidationStatus.Success Then
            Return cu.Validated
        End If

        ' An expired demo
        If cu.Demo AndAlso cu.DemoExpired Then
            Return ValidationStatus.DemoExpired
        End If

        If cu.Demo Then
            m_DemoVersion = True
            m_DemoDaysRemaining = cu.DemoDaysRemaining
        Else
            Me.m_InstallationSerial = cu.InstallationSerial
            Me.m_Licensed = True
        End If

        ' RuntimeKey is taken from any certificate that verified, demo or permanent, whether
        ' or not a server has registered it yet.
        m_RuntimeKey = cu.RuntimeKey

        ' RegistrationSuccess means the certificate was already registered with a server
        If cu.RegistrationSuccess Then
            Return ValidationStatus.Success
        End If

        If cu.Demo Then
            m_DemoVersion = True
        Else
            m_Licensed = True
        End If

        ' The background path returns TempSuccess at once. The real server result arrives
        ' later through DeferredInstallComplete and InstallError.
        If DeferredCheckInBackground Then
            m_DeferredLicense = True
            StartActivateLicense()
            m_ActivationError = InstallErrorResults.AsyncRequestStarted
            Return ValidationStatus.TempSuccess
        Else
            m_ActivationError = ActivateLicense()

            ' CodeReuseWarning counts as a completed activation. Any other result still
            ' returns TempSuccess, because the local certificate has already verified.
            Select Case Me.m_ActivationError
                Case InstallErrorResults.NoError, InstallErrorResults.CodeReuseWarning
                    m_DeferredLicense = False
                    Return ValidationStatus.Success

                Case Else
                    m_DeferredLicense = True
                    Return ValidationStatus.TempSuccess
            End Select
        End If

    End Function

    ''' <summary>
    ''' InstallLicense attemps to install a license on this machine using an installation code.
    ''' </summary>
    ''' <param name="InstallationCode">The installation code provided to the customer.</param>
    ''' <param name="InstallMode">Determines whether the activation with a license server
    ''' is required, synchronous or may be deferred.</param>
    ''' <returns>An error code value resulting from the activation of the license.</returns>
    Public Function InstallLicense(ByVal InstallationCode As String, ByVal InstallMode As InstallationModes) As Ralnorix.MachineLicense.InstallErrorResults

        ClearState()
        EnsureBetaAuthorized()

        If m_AsyncInProgress Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
        End If


        If m_ApplicationName = "" OrElse m_Password = "" OrElse m_PublicKey = "" Then
            ' Almost certainly forgot to call the resource loader in the constructor
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoApplication)
        End If

        If InstallMode = InstallationModes.SyncActivationRequired Then
            If m_LicenseServers Is Nothing OrElse m_LicenseServers.Length = 0 Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoServers)
            End If
        End If

        ' Make sure installation code is a valid installation code.
        Dim cc As New InstallationCodeChecker(InstallationCode, m_Password)

        If Not cc.IsValid Then
            Return InstallErrorResults.InvalidCode
        End If

        ' The certificate is built from the checked code, the application name, the password,
        ' the additional identifiers and the custom data. Changing any of these later makes
        ' VerifyLicense see a different certificate.
        Dim cu As New LicenseCertificate(cc, m_ApplicationName, m_Password)
        cu.SetAdditionalSystemIdentifiers(Me.m_AdditionalSystemIdentifiers)
        cu.CustomData = m_CustomData
        m_StoredCertificate = cu.BuildCertificate()
        m_LicenseServerInstall = False

        ' An InstallMode outside these three cases falls out of the Select, and the function
        ' returns the enum's zero value.
        Select Case InstallMode
            Case InstallationModes.AsyncAllowDeferred
                ' Always Async
                SafeSaveCertificate(m_StoredCertificate, False)
                ' This must be set before StartActivateLicense, so that the thread deletes the
                ' saved certificate if the server rejects it.
                m_LicenseDeferredInstall = True
                m_DeferredLicense = True
                StartActivateLicense()
                Return InstallErrorResults.AsyncRequestStarted
            Case InstallationModes.SyncActivationRequired
                ' Always Synch
                Me.m_ActivationError = ActivateLicense()
                Return Me.m_ActivationError
            Case InstallationModes.SyncAllowDeferred
                ' Keep the certificate even if the activation fails
                SafeSaveCertificate(m_StoredCertificate, False)

                m_DeferredLicense = True

                m_LicenseDeferredInstall = True
                Me.m_ActivationError = ActivateLicense()
                Return Me.m_ActivationError
        End Select

    End Function

    ''' <summary>
    ''' InstallDemo installs a demo license on this machine.
    ''' </summary>
    ''' <param name="InstallMode">Determines whether the activation with a license server
    ''' is required, synchronous or may be deferred.</param>
    ''' <returns>An error code value resulting from the activation of the demo.</returns>
    ''' <remarks>
    ''' DemoExpiration must be greater than zero.
    ''' </remarks>
    Public Function InstallDemo(ByVal InstallMode As InstallationModes) As InstallErrorResults
        ClearState()
        EnsureBetaAuthorized()

        If m_AsyncInProgress Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
        End If

        ' OkayDemoNoServers lets a synchronous demo install proceed without any configured
        ' servers.
        If Not OkayDemoNoServers AndAlso InstallMode = InstallationModes.SyncActivationRequired Then
            If m_LicenseServers Is Nothing OrElse m_LicenseServers.Length = 0 Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoServers)
            End If
        End If

        If m_ApplicationName = "" OrElse m_Password = "" OrElse m_PublicKey = "" Then
            ' Almost certainly forgot to call the resource loader in init.
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoApplication)
        End If

        ' DemoExpiration defaults to 0, so it must be set, or loaded from a resource, before a
        ' demo can be installed.
        If m_DemoExpiration <= 0 Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidDemoRequest)
        End If

        Dim cu As New LicenseCertificate(Nothing, m_ApplicationName, m_Password)
        cu.SetAdditionalSystemIdentifiers(Me.m_AdditionalSystemIdentifiers)
        cu.CustomData = m_CustomData
        cu.DemoExpiration = m_DemoExpiration
        m_StoredCertificate = cu.BuildCertificate()

        ' In SyncActivationRequired mode the certificate stays in memory only, until
        ' ActivateLicense saves a server reply.
        If InstallMode <> InstallationModes.SyncActivationRequired Then
            ' No reason to write anything if go straight to activate in sync mode
            SafeSaveCertificate(m_StoredCertificate, False)
        End If

        m_LicenseServerInstall = True

        Select Case InstallMode
            Case InstallationModes.AsyncAllowDeferred
                ' Always Async
                SafeSaveCertificate(m_StoredCertificate, False)

                m_LicenseDeferredInstall = True
                m_DeferredLicense = True

                StartActivateLicense()
                Return InstallErrorResults.AsyncRequestStarted
            Case InstallationModes.SyncActivationRequired
                ' Always Synch
                Me.m_ActivationError = ActivateLicense()
                Return Me.m_ActivationError
            Case InstallationModes.SyncAllowDeferred
                ' Keep the certificate even if the activation fails
                SafeSaveCertificate(m_StoredCertificate, False)
                m_LicenseDeferredInstall = True
                m_DeferredLicense = True
                Me.m_ActivationError = ActivateLicense()
                Return Me.m_ActivationError
        End Select

    End Function

    ''' <summary>
    ''' VerifyInstallationCode checks the integrity of the installation
    ''' code against the password.
    ''' </summary>
    ''' <param name="InstallCode">The code to verify.</param>
    ''' <returns>True if the code has been entered correctly, false if
    ''' it is corrupted and needs to be reentered.</returns>
    ''' <remarks>InstallLicense automatically checks the validity of the
    ''' installation code.
    ''' </remarks>
    Public Function VerifyInstallationCode(ByVal InstallCode As String) As Boolean
        Dim ic As New InstallationCodeChecker(InstallCode, m_Password)
        Return ic.IsValid

    End Function

    Public Function GetResultDescription(ByVal ValidationResult As ValidationStatus) As String
        ' The enum member name is the resource key. An undefined value has no name, and no
        ' description is found for it.
        Dim resource As String = System.Enum.GetName(GetType(ValidationStatus), ValidationResult)
        Return (MachineLicenseException.GetLocalizedString(resource))
    End Function

    Public Function GetResultDescription(ByVal InstallationResult As InstallErrorResults) As String

        Dim resource As String = System.Enum.GetName(GetType(InstallErrorResults), InstallationResult)
        Return (MachineLicenseException.GetLocalizedString(resource))
    End Function


    ' Loads the licensing information from a resource of the given assembly
    Private Sub LoadResources(ByVal asm As System.Reflection.Assembly, ByVal ResourceName As String)
        If m_AsyncInProgress Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
        End If

        Dim keybytes As Byte() = Nothing
        Dim reader As ResourceReader = Nothing

        Dim stream As Stream = Nothing

        ' Every failure leaves as NoLicenseResource wrapping the original exception, including
        ' the NoLicenseResource exceptions thrown inside this block. The Finally block closes
        ' the reader and the stream on every path.
        Try
            Dim resourceList() As String = asm.GetManifestResourceNames
            If resourceList Is Nothing Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoLicenseResource, CType(Nothing, Exception), ResourceName)
            End If

            ' The match is a case-insensitive suffix match on "<name>.resources", so a
            ' namespace prefix is accepted. The first match wins. If nothing matches, the name
            ' is used unchanged and fails at GetManifestResourceStream.
            Dim finalname As String = (ResourceName & ".resources").ToLower
            For Each s As String In resourceList
                If s.ToLower.EndsWith(finalname) Then
                    ResourceName = s
                    Exit For
                End If
            Next

            stream = asm.GetManifestResourceStream(ResourceName)

            If stream Is Nothing Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoLicenseResource, ResourceName)
            End If

            reader = New ResourceReader(stream)
            Dim dic As IDictionaryEnumerator = reader.GetEnumerator

            ' Unknown keys are ignored. The password is derived after the loop from "b" and
            ' the application name, so the order of entries does not matter.
            While dic.MoveNext()
                Select Case dic.Key
                    Case "a"
                        m_DemoExpiration = CInt(dic.Value)

                    Case "b"
                        keybytes = CType(dic.Value, Byte())

                    Case "c"
                        m_PublicKey = dic.Value.ToString

                    Case "d"
                        m_ApplicationName = dic.Value.ToString

                    Case "DefaultHost"
                        ' DefaultHost replaces LicenseServers with a single URL. It bypasses
                        ' the property setter, so "activator.asmx" is not appended.
                        Me.m_LicenseServers = New String() {dic.Value.ToString}

                End Select
            End While

            ' Successful completion (if we got here...)
            m_Password = CipherUtil.Transform(CipherUtil.Transform(keybytes, CipherUtil.Transform(m_ApplicationName)))
            Return

        Catch e As Exception
            ' Not much we can do about this except let the errors flow up the chain
            ' At least we'll give it context
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoLicenseResource, e, ResourceName)

        Finally
            If reader IsNot Nothing Then reader.Close()
            If stream IsNot Nothing Then stream.Close()
        End Try

    End Sub

    ' Loads the stored certificate; a missing or corrupted file leaves no certificate
    Private Sub LoadLicense()
        Dim doc As New XmlDocument

        Try

            ' Failures here, including a NoApplication exception from LicenseFilePath, are
            ' swallowed and reported as a missing certificate.
            doc.Load(Me.LicenseFilePath)
            Me.m_StoredCertificate = doc
        Catch ex As Exception
            Trace.WriteLine(ex.Message)
            ' Ignore exceptions in load of filepath
            Me.m_StoredCertificate = Nothing
        End Try

    End Sub

    ' Save the certificate, changing the state as necessary. This function
    ' is called both within the thread and without.
    Private Sub SafeSaveCertificate(ByVal Cert As XmlDocument, ByVal IsDemo As Boolean)

        If Cert Is Nothing Then
            Return
        End If

        ' The in-memory certificate is replaced even when the save below fails or is skipped.
        ' VerifyLicense reloads from the file, so it will not see an unsaved certificate.
        m_StoredCertificate = Cert

        Try
            If IsDemo Then
                Dim fi As New FileInfo(Me.LicenseFilePath)
                ' With IsDemo True, an existing file is left in place and m_ActivationError is
                ' not changed.
                If fi.Exists Then
                    ' Do not overwrite an existing certificate with a demo certificate
                    Return
                End If

                ' This is only reached when no license file exists yet. The reported result
                ' then becomes the previously-registered variant.
                If m_ActivationError = InstallErrorResults.DemoInstallOnRegisteredSystem Then
                    m_ActivationError = InstallErrorResults.DemoInstallOnPrevRegisteredSystem
                End If
            End If

            Cert.Save(Me.LicenseFilePath)


        Catch ex As Exception
            m_ActivationError = Ralnorix.MachineLicense.InstallErrorResults.CertSaveError
        End Try

    End Sub

    Private Sub DeleteCertificate()
        Dim fi As New FileInfo(Me.LicenseFilePath)
        If fi.Exists Then
            fi.Delete()
        End If
    End Sub

    Private Function ActivateLicense() As InstallErrorResults
        Dim Response As Byte() = Nothing

        Dim overwriteDemo As Boolean

        Dim NewState As XmlDocument = Nothing
        Dim SignResult As SigningResults

        Dim SigningBits As Byte() = Nothing
        Dim CodeReuseSignature As Byte() = Nothing

        Dim ServerSuccess As Boolean
        Dim LicBytes As Byte()

        ' A certificate saved by a deferred install is deleted if the server rejects it
        Dim WriteErrors As Boolean = m_LicenseDeferredInstall
        m_LicenseDeferredInstall = False

        Try
            If Not OkayDemoNoServers _
                AndAlso (m_LicenseServers Is Nothing OrElse m_LicenseServers.Length = 0) Then
                ' Every early return still passes through the Finally block, so the completion
                ' event fires and m_AsyncInProgress is cleared on each path, including this
                ' one.
                m_ActivationError = Ralnorix.MachineLicense.InstallErrorResults.NoLicenseServers
                Return m_ActivationError
            End If

            Try
                LicBytes = SignatureVerifier.Verify(Me.m_PublicKey, Me.m_StoredCertificate, _
                            SigningBits, CodeReuseSignature)
                ' A null result or null SigningBits means the stored certificate failed
                ' verification, so no server is contacted.
                If LicBytes Is Nothing OrElse SigningBits Is Nothing Then
                    m_ActivationError = Ralnorix.MachineLicense.InstallErrorResults.InvalidCertificate
                    Return InstallErrorResults.InvalidCertificate
                End If
            Catch
                m_ActivationError = Ralnorix.MachineLicense.InstallErrorResults.InvalidCertificate
                Return InstallErrorResults.InvalidCertificate
            End Try


            ' With OkayDemoNoServers the certificate is still verified, but activation stops
            ' here with DeferServerError and no server call.
            If OkayDemoNoServers Then
                m_ActivationError = InstallErrorResults.DeferServerError
                Return InstallErrorResults.DeferServerError
            End If

            Dim cr As New ActivationCaller

            ' The timeout applies to each server request separately, in milliseconds. Three
            ' unreachable servers at the 7500 default can block for about 22.5 seconds.
            cr.Timeout = Me.m_ServerTimeout
            cr.AllowAutoRedirect = True

            ' Servers are tried in array order. ServerError and NoSuchApplication move on to
            ' the next one, and any other answer stops the loop. After the loop, SignResult
            ' and Response hold the last answer received, not necessarily one from the last
            ' server.
            For Each myserver As String In m_LicenseServers
                cr.Url = myserver
                Try
                    Response = cr.Activate(m_ApplicationName, LicBytes, SigningBits, SignResult)

                    If Response IsNot Nothing Then
                        ' The server reply is transformed with CodeReuseSignature before it is
                        ' parsed as XML. It is only loadable together with the values Verify
                        ' produced for this certificate.
                        Response = CipherUtil.Transform(Response, CodeReuseSignature)
                    End If

                    ServerSuccess = True

                    Select Case SignResult
                        Case SigningResults.ServerError, SigningResults.NoSuchApplication
                            ' next server
                            Continue For

                        Case Else

                            Exit For
                    End Select

                Catch
                    ' License server not available or failing
                End Try

            Next


            ' ServerSuccess stays False only when every server threw. In that case Response is
            ' Nothing, so no certificate is saved below.
            If Not ServerSuccess Then
                SignResult = SigningResults.NoLicenseServer
            End If

            If Not Response Is Nothing Then
                Dim lm As New MemoryStream(Response)

                NewState = New XmlDocument
                ' A reply that is not valid XML throws here and leaves through the outer Catch
                ' as ServerError, after the server result was already chosen.
                NewState.Load(lm)
            End If

            Select Case SignResult
                Case SigningResults.AlreadySigned
                    m_ActivationError = InstallErrorResults.InvalidCertificate

                Case SigningResults.CertInvalid
                    ' An invalid or corrupted certificate
                    m_ActivationError = InstallErrorResults.InvalidCertificate
                    If WriteErrors Then
                        ' DeleteCertificate can throw. The outer Catch then turns the result
                        ' into ServerError instead of the server's answer.
                        DeleteCertificate()
                    End If

                Case SigningResults.CodeReuseBlock
                    ' The signature block has been used to install a previous license
                    m_ActivationError = InstallErrorResults.CodeReuseBlocked
                    If WriteErrors Then
                        DeleteCertificate()
                    End If

                Case SigningResults.CodeReuseWarning
                    ' The signature block is identical to that used in a previous installation
                    m_ActivationError = InstallErrorResults.CodeReuseWarning

                Case SigningResults.DemoExpired
                    ' Demo period expired
                    m_ActivationError = Ralnorix.MachineLicense.InstallErrorResults.DemoExpired
                    If WriteErrors Then
                        DeleteCertificate()
                    End If

                Case SigningResults.DemoInstallOnRegisteredSystem
                    ' Demo already in use
                    If WriteErrors Then
                        m_ActivationError = InstallErrorResults.DemoInstallOnPrevRegisteredSystem
                    ElseIf m_DeferredLicense AndAlso m_DemoVersion Then
                        ' A demo verified earlier failed registration in the deferred check
                        m_ActivationError = InstallErrorResults.DemoInstallOnPrevRegisteredSystem
                    Else
                        m_ActivationError = InstallErrorResults.DemoInstallOnRegisteredSystem
                        ' overwriteDemo is passed as IsDemo to SafeSaveCertificate. There, an
                        ' existing license file is kept rather than replaced by the returned
                        ' demo certificate.
                        overwriteDemo = True
                    End If


                Case SigningResults.InvalidCode
                    m_ActivationError = InstallErrorResults.InvalidCode
                    If WriteErrors Then
                        DeleteCertificate()
                    End If

                Case SigningResults.NoSuchApplication
                    ' The application is not recognized on the server
                    m_ActivationError = Ralnorix.MachineLicense.InstallErrorResults.NoSuchApplication

                Case SigningResults.ServerError
                    ' The server encountered an unhandled error
                    m_ActivationError = InstallErrorResults.ServerError

                Case SigningResults.Success
                    m_ActivationError = InstallErrorResults.NoError

                Case SigningResults.NoLicenseServer
                    m_ActivationError = InstallErrorResults.NoLicenseServers

            End Select

            ' Save the file only if it is meaningful.
            If Not NewState Is Nothing Then
                ' If this save fails, SafeSaveCertificate sets CertSaveError. That value
                ' replaces the server result chosen above and is what gets returned.
                SafeSaveCertificate(NewState, overwriteDemo)
                m_DeferredLicense = True
            End If

            Return m_ActivationError

        Catch ex As Exception
            m_ActivationError = InstallErrorResults.ServerError
            Return m_ActivationError
        Finally
            ' The event fires only when StartActivateLicense set m_AsyncInProgress, so
            ' synchronous activations never raise it. It fires on the background thread before
            ' the flag is cleared. A handler that calls VerifyLicense, InstallLicense or any
            ' guarded setter therefore gets the AsyncInProgress exception.
            If m_AsyncInProgress Then
                RaiseEvent DeferredInstallComplete(Me, New ClientLicenseEventArgs(m_ActivationError))
            End If
            m_AsyncInProgress = False
        End Try

    End Function

    ''' <summary>
    ''' Starts the activation with the license servers on a background thread.
    ''' </summary>
    Private Function StartActivateLicense() As InstallErrorResults
        m_InstallThread = New Thread(AddressOf ActivateThread)
        m_InstallThread.Name = "InstallActivationThread"
        ' The flag must be set before Start. The thread's Finally block reads it to decide
        ' whether to raise DeferredInstallComplete, and setting it after Start could let a
        ' fast thread finish first.
        m_AsyncInProgress = True
        m_InstallThread.Start()

        Return InstallErrorResults.AsyncRequestStarted
    End Function

    Private Sub ActivateThread()
        ActivateLicense()
        ' This runs after ActivateLicense has already raised the completion event, so
        ' InstallThread is still set inside the handler. It becomes Nothing afterwards.
        m_InstallThread = Nothing
    End Sub

    ''' <summary>
    ''' RuntimeKey, InstallationSerial and DemoDaysRemaining are not reset here. They keep
    ''' values from an earlier successful verification.
    ''' </summary>
    Private Sub ClearState()
        m_DemoVersion = False
        m_Licensed = False
        m_DeferredLicense = False
        m_ActivationError = InstallErrorResults.NoOperationCalled

    End Sub

    Private Function IsNetworkAvailable() As Boolean
        Dim flags As Integer
        Dim buffer As New StringBuilder(128)
        Dim res As Boolean = InternetGetConnectedStateEx(flags, buffer, 127, 0)

        If res AndAlso (flags And INTERNET_CONNECTION_OFFLINE) <> 0 Then
            'No network available
        End If
    End Function


    Friend Sub EnsureBetaAuthorized()
        ' The check runs only while a debugger is attached. Otherwise installs proceed without
        ' it.
        If Not Debugger.IsAttached Then
            Return

        End If

        If s_BetaChecked Then
            Dim res As ValidationStatus

            If Not s_BetaValid Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidRuntimeKey, s_BetaError)
            End If

            If s_BetaLicense Is Nothing Then
                s_BetaLicense = New ClientLicense(BetaClientName)

            End If

            ' Locking the shared instance keeps concurrent callers from verifying it at the
            ' same time.
            SyncLock s_BetaLicense
                res = s_BetaLicense.VerifyLicense(True)
                s_BetaChecked = True

                Select Case res
                    Case ValidationStatus.Success, ValidationStatus.TempSuccess
                        s_BetaValid = True
                        Return
                    Case Else
                        s_BetaError = GetResultDescription(res)
                        Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidRuntimeKey, s_BetaError)
                End Select
            End SyncLock
        End If

    End Sub

#End Region

#End Region

    ' Internet connection state
    <DllImport("wininet.dll", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Friend Shared Function InternetGetConnectedStateEx(ByRef lpdwFlags As Integer, _
         ByVal lpszConnectionName As StringBuilder, ByVal dwNameLen As Integer, _
         ByVal dwReserved As Integer) As Boolean
    End Function

    ' Names and passwords are limited to word characters
    Friend Shared WordPattern As New Regex("^\w+$")

    Private m_ResourceLoaded As Boolean
    Private m_AsyncInProgress As Boolean
    Private OkayDemoNoServers As Boolean
    Private m_DoNotDowngradeActivation As Boolean
    Private m_AutomationInstallChecked As Boolean

    Private Const DefaultServerTimeout As Integer = 7500   ' in milliseconds
    Friend Const BetaClientName As String = "DLSBeta10Client"

    Private Const INTERNET_CONNECTION_MODEM As Integer = 1
    Private Const INTERNET_CONNECTION_LAN As Integer = 2
    Private Const INTERNET_CONNECTION_PROXY As Integer = 4
    Private Const INTERNET_CONNECTION_MODEM_BUSY As Integer = 8
    Private Const INTERNET_RAS_INSTALLED As Integer = 16
    Private Const INTERNET_CONNECTION_OFFLINE As Integer = 32
    Private Const INTERNET_CONNECTION_CONFIGURED As Integer = 64

    Private Shared s_BetaLicense As ClientLicense
    Private Shared s_BetaChecked As Boolean
    Private Shared s_BetaValid As Boolean
    Private Shared s_BetaError As String

End Class
