Imports System.Collections.Specialized
Imports System.IO
Imports System.Security.Cryptography
Imports System.Xml
Imports Ralnorix.MachineLicense
Imports Xunit

Public Class ClientLicenseTests

    <Fact>
    Public Sub ConstructorRefusesEmptyOrBadNamePasswordOrKey()
        ' Without this check, an empty or missing resource text would let StartsWith pass for any
        ' message.
        Dim text As String = MachineLicenseException.GetLocalizedString("InvalidParameter")
        Assert.False(String.IsNullOrEmpty(text))
        ' The cases are an empty name, a name with a space, an empty password, the longer password
        ' "Secret4242424" and an empty public key, each expected to be refused with an
        ' ArgumentException.
        For Each args As String() In {({"", "Secret42", "<key/>"}), ({"Test Application", "Secret42", "<key/>"}), _
                                     ({"TestApplication", "", "<key/>"}), ({"TestApplication", "Secret4242424", "<key/>"}), _
                                     ({"TestApplication", "Secret42", ""})}
            Dim ex As ArgumentException = Assert.Throws(Of ArgumentException)(Function() New ClientLicense(args(0), args(1), args(2)))
            Assert.StartsWith(text, ex.Message)
        Next
    End Sub

    <Fact>
    Public Sub SettersRefuseBadCustomDataAndIdentifiers()
        Dim license As ClientLicense = NewLicense()
        Dim customDataText As String = MachineLicenseException.GetLocalizedString("InvalidCustomData")
        ' A key with a space and a value of 256 characters are each expected to be refused with
        ' the InvalidCustomData text unchanged.
        For Each pair As String() In {({"bad key", "value"}), ({"key", New String("x"c, 256)})}
            Dim data As New StringDictionary
            data.Add(pair(0), pair(1))
            Assert.Equal(customDataText, Assert.Throws(Of MachineLicenseException)(Sub() license.CustomData = data).Message)
        Next

        Dim keyText As String = MachineLicenseException.GetLocalizedString("InvalidAdditionalKey")
        Dim ex As MachineLicenseException = Assert.Throws(Of MachineLicenseException)( _
            Sub() license.AdditionalSystemIdentifiers = New ISystemIdentifier() {New SystemIdentifier("bad name", "v")})
        ' A bad identifier name fills the message's {0} on its own, while a bad value is reported
        ' as "name:value"; here the first value "ok" passes and "not ok" is the one reported.
        Assert.Equal(String.Format(keyText, "bad name"), ex.Message)
        ex = Assert.Throws(Of MachineLicenseException)( _
            Sub() license.AdditionalSystemIdentifiers = New ISystemIdentifier() {New SystemIdentifier("disk", "ok", "not ok")})
        Assert.Equal(String.Format(keyText, "disk:not ok"), ex.Message)
        ' The refused assignments leave the property Nothing, since none was ever accepted.
        Assert.Null(license.AdditionalSystemIdentifiers)
    End Sub

    <Fact>
    Public Sub ResultDescriptionsComeFromTheResource()
        Dim license As ClientLicense = NewLicense()
        ' These exact English texts depend on the neutral Strings resource.
        Assert.Equal("The license certificate is missing or invalid.", license.GetResultDescription(ValidationStatus.InvalidCertificate))
        Assert.Equal("The license server does not know this application.", license.GetResultDescription(InstallErrorResults.NoSuchApplication))
        ' Values with two names have a description under either name
        Assert.NotNull(license.GetResultDescription(ValidationStatus.FullLicense))
        Assert.NotNull(license.GetResultDescription(ValidationStatus.DemoLicense))
        Assert.NotNull(license.GetResultDescription(InstallErrorResults.Success))
    End Sub

    <Fact>
    Public Sub DemoInstalledWithoutServersVerifiesAsTemporary()
        Dim license As ClientLicense = NewLicense()
        license.DemoExpiration = 30
        ' Without servers, deferred installation still writes the certificate and reports
        ' NoLicenseServers.
        Assert.Equal(InstallErrorResults.NoLicenseServers, license.InstallDemo(InstallationModes.SyncAllowDeferred))
        Assert.True(File.Exists(license.LicenseFilePath))

        Assert.Equal(ValidationStatus.TempSuccess, license.VerifyLicense(False))
        Assert.True(license.DemoVersion)
        Assert.False(license.Licensed)
        ' Expires holds today plus 30 days, and VerifyCertificate subtracts today, so (today + 30
        ' − today).Days gives 30 when the test does not cross midnight.
        Assert.Equal(30, license.DemoDaysRemaining)
        Assert.True(license.DeferredLicense)
    End Sub

    <Fact>
    Public Sub ChangedCertificateOrCustomDataIsInvalid()
        Dim license As ClientLicense = NewLicense()
        license.DemoExpiration = 30
        license.CustomData = New StringDictionary From {{"customer", "Contoso"}}
        license.InstallDemo(InstallationModes.SyncAllowDeferred)
        Assert.Equal(ValidationStatus.TempSuccess, license.VerifyLicense(False))

        ' AddIdentity rebuilds the Data elements from the current CustomData, so "Fabrikam" no
        ' longer matches the "Contoso" signed into the file.
        license.CustomData = New StringDictionary From {{"customer", "Fabrikam"}}
        Assert.Equal(ValidationStatus.InvalidCertificate, license.VerifyLicense(False))

        license.CustomData = New StringDictionary From {{"customer", "Contoso"}}
        ' Changing the file's Data text alters the sealed content, so the seal no longer matches,
        ' and the asserts expect a failed verification to clear DemoVersion.
        File.WriteAllText(license.LicenseFilePath, File.ReadAllText(license.LicenseFilePath).Replace("Contoso", "Contoso2"))
        Assert.Equal(ValidationStatus.InvalidCertificate, license.VerifyLicense(False))
        Assert.False(license.DemoVersion)
    End Sub

    <Fact>
    Public Sub RuntimeKeyOfAVerifiedDemoIsAccepted()
        Dim license As ClientLicense = NewLicense()
        license.DemoExpiration = 10
        license.InstallDemo(InstallationModes.SyncAllowDeferred)
        license.VerifyLicense(False)
        Dim key As String = license.RuntimeKey
        ' An unregistered certificate gives a "D," key: the installation Guid's bytes transformed
        ' with a key made from the password, then the plain Guid bytes, both in base64.
        Assert.StartsWith("D,", key)
        Assert.True(license.VerifyRuntimeKey(key))

        Dim parts() As String = key.Split(","c)
        ' The replacement letter always differs from the original first character, so the first
        ' base64 part changes while the key keeps its three-part form.
        Dim altered As String = If(parts(1).StartsWith("A"), "B", "A") & parts(1).Substring(1)
        Assert.False(license.VerifyRuntimeKey(parts(0) & "," & altered & "," & parts(2)))
        ' An "S," key needs a valid RSA signature in its last part, and a fourth field is refused
        ' as well.
        Assert.False(license.VerifyRuntimeKey("S," & parts(1) & "," & parts(2)))
        Assert.False(license.VerifyRuntimeKey(key & ",x"))
        Assert.False(NewLicense("Other42").VerifyRuntimeKey(key))
    End Sub

    <Fact>
    Public Sub OnlyARegistrationSignedWithThePublicKeysPairCounts()
        Using rsa As New RSACryptoServiceProvider(1024)
            Dim license As ClientLicense = NewLicense(key:=rsa)
            license.DemoExpiration = 30
            license.InstallDemo(InstallationModes.SyncAllowDeferred)
            Dim certificate As New XmlDocument
            certificate.Load(license.LicenseFilePath)
            Dim installation As New Guid(certificate.DocumentElement("Installation").InnerText)
            ' Registration sits beside the Seal, and Content skips both, so adding it leaves the
            ' seal valid.
            Dim registration As XmlElement = certificate.CreateElement("Registration")
            certificate.DocumentElement.AppendChild(registration)

            Using other As New RSACryptoServiceProvider(1024)
                ' A signature from a different key pair fails SignatureVerifier.Verify, so the
                ' certificate stays valid but unregistered: TempSuccess with a "D," runtime key.
                registration.InnerText = Convert.ToBase64String(other.SignData(installation.ToByteArray, "SHA256"))
            End Using
            certificate.Save(license.LicenseFilePath)
            Assert.Equal(ValidationStatus.TempSuccess, license.VerifyLicense(False))
            Assert.StartsWith("D,", license.RuntimeKey)

            ' RSACryptoServiceProvider.SignData uses PKCS #1 v1.5 padding, the same padding Verify
            ' checks, so this signature matches the license's own key.
            registration.InnerText = Convert.ToBase64String(rsa.SignData(installation.ToByteArray, "SHA256"))
            certificate.Save(license.LicenseFilePath)
            ' A registered demo verifies as Success, yet DemoVersion stays true.
            Assert.Equal(ValidationStatus.Success, license.VerifyLicense(False))
            Assert.True(license.DemoVersion)
            Assert.Equal("S," & installation.ToString & "," & registration.InnerText, license.RuntimeKey)
            Assert.True(license.VerifyRuntimeKey(license.RuntimeKey))
        End Using
    End Sub

    <Fact>
    Public Sub MalformedInstallationCodesAreRefused()
        Dim license As ClientLicense = NewLicense()
        ' The codes are empty, one group, three groups with no check part, a "!" in a group, and a
        ' nine-digit check part; each fails the code pattern, so InstallLicense returns
        ' InvalidCode.
        For Each code As String In {"", "ABCDE", "ABCDE-FGHIJ-KLMNO", "ABCDE-FGHIJ-KLMN!-0123ABCD", "ABCDE-FGHIJ-KLMNO-0123ABCDE"}
            Assert.False(license.VerifyInstallationCode(code))
            Assert.Equal(InstallErrorResults.InvalidCode, license.InstallLicense(code, InstallationModes.SyncAllowDeferred))
        Next
        ' Well formed, with a check part that does not agree with the password
        Assert.False(license.VerifyInstallationCode("ABCDE-FGHIJ-KLMNO-00000000"))
        ' None of the refused installations wrote a license file.
        Assert.False(File.Exists(license.LicenseFilePath))
    End Sub

    <Fact>
    Public Sub RequiredActivationWithoutServersAndDemoWithoutDaysThrow()
        Dim license As ClientLicense = NewLicense()
        Dim noServers As String = MachineLicenseException.GetLocalizedString("NoServers")
        license.DemoExpiration = 30
        ' With no LicenseServers set, required activation throws NoServers, even for the malformed
        ' code "ABCDE", so the missing servers are reported before the code is checked.
        Assert.Equal(noServers, Assert.Throws(Of MachineLicenseException)(Function() license.InstallDemo(InstallationModes.SyncActivationRequired)).Message)
        Assert.Equal(noServers, Assert.Throws(Of MachineLicenseException)(Function() license.InstallLicense("ABCDE", InstallationModes.SyncActivationRequired)).Message)

        ' Zero demo days makes even a deferred demo installation throw InvalidDemoRequest.
        license.DemoExpiration = 0
        Assert.Equal(MachineLicenseException.GetLocalizedString("InvalidDemoRequest"), _
            Assert.Throws(Of MachineLicenseException)(Function() license.InstallDemo(InstallationModes.SyncAllowDeferred)).Message)
    End Sub

End Class
