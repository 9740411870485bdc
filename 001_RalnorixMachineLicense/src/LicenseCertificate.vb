Imports System.Collections.Specialized
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml

''' <summary>
''' Builds and verifies the XML license certificate of an installation on this machine. The
''' certificate holds the application name, the installation Guid, this machine's identity,
''' the additional identifiers, the custom data, and the serial of a license or the expiry of
''' a demo, all under a seal made with the password. A license server's registration is a
''' signature of the installation Guid, added beside the seal.
''' </summary>
Friend Class LicenseCertificate

    Private m_Code As InstallationCodeChecker
    Private m_ApplicationName As String
    Private m_Password As String
    Private m_Identifiers() As ISystemIdentifier

    ' Values signed into the certificate
    Friend CustomData As StringDictionary
    Friend DemoExpiration As Integer

    ' Results of VerifyCertificate
    Friend Validated As ValidationStatus = ValidationStatus.InvalidCertificate
    Friend Demo As Boolean
    Friend DemoExpired As Boolean
    Friend DemoDaysRemaining As Integer
    Friend InstallationSerial As String
    Friend RuntimeKey As String
    Friend RegistrationSuccess As Boolean

    ' Code is Nothing for a demo
    Friend Sub New(ByVal code As InstallationCodeChecker, ByVal applicationName As String, ByVal password As String)
        m_Code = code
        m_ApplicationName = applicationName
        m_Password = password
    End Sub

    Friend Sub SetAdditionalSystemIdentifiers(ByVal identifiers() As ISystemIdentifier)
        m_Identifiers = identifiers
    End Sub

    ''' <summary>
    ''' Writes a new certificate for this machine.
    ''' </summary>
    Friend Function BuildCertificate() As XmlDocument
        Dim doc As New XmlDocument
        doc.AppendChild(doc.CreateElement("Certificate"))
        AddElement(doc, "Application", m_ApplicationName)
        AddElement(doc, "Installation", Guid.NewGuid.ToString)
        AddIdentity(doc)

        If m_Code IsNot Nothing Then
            AddElement(doc, "Serial", m_Code.Serial)
        Else
            AddElement(doc, "Expires", LicenseDateSerializer.EncryptDate(Date.Today.AddDays(DemoExpiration), m_Password))
        End If

        AddElement(doc, "Seal", Seal(doc))
        Return doc
    End Function

    ''' <summary>
    ''' Verifies a certificate against the password, the application name, this machine and
    ''' the identifiers and custom data set now, and reads its demo, serial and registration.
    ''' </summary>
    ''' <param name="registeredOnly">True to accept only a certificate that a license server
    ''' has registered.</param>
    Friend Sub VerifyCertificate(ByVal doc As XmlDocument, ByVal publicKey As String, ByVal registeredOnly As Boolean)
        Validated = ValidationStatus.InvalidCertificate
        Dim root As XmlElement = doc.DocumentElement
        If root Is Nothing OrElse ElementText(root, "Seal") <> Seal(doc) OrElse ElementText(root, "Application") <> m_ApplicationName Then
            Return
        End If

        Dim current As New XmlDocument
        current.AppendChild(current.CreateElement("Certificate"))
        AddIdentity(current)
        If Content(doc, True) <> Content(current, True) Then
            Return
        End If

        Dim installation As New Guid(ElementText(root, "Installation"))
        Dim expires As String = ElementText(root, "Expires")
        Demo = expires IsNot Nothing
        If Demo Then
            DemoDaysRemaining = (LicenseDateSerializer.DecryptDate(expires, m_Password) - Date.Today).Days
            DemoExpired = DemoDaysRemaining <= 0
        Else
            InstallationSerial = ElementText(root, "Serial")
        End If

        Dim registration As String = ElementText(root, "Registration")
        RegistrationSuccess = registration IsNot Nothing AndAlso SignatureVerifier.Verify(publicKey, registration, installation)
        If RegistrationSuccess Then
            RuntimeKey = "S," & installation.ToString & "," & registration
        Else
            ' ClientLicense.VerifyRuntimeKey accepts this form with the password
            Dim key As Byte() = installation.ToByteArray
            RuntimeKey = "D," & CipherUtil.Transform(CipherUtil.Transform(key, CipherUtil.Transform(m_Password))) & "," & CipherUtil.Transform(key)
        End If

        If registeredOnly AndAlso Not RegistrationSuccess Then
            Return
        End If
        Validated = ValidationStatus.Success
    End Sub

    ' Appends this machine's name, the additional identifiers and the custom data, whose
    ' keys are sorted since a StringDictionary keeps no order
    Private Sub AddIdentity(ByVal doc As XmlDocument)
        AddElement(doc, "Machine", Environment.MachineName)

        If m_Identifiers IsNot Nothing Then
            For Each id As ISystemIdentifier In m_Identifiers
                AddElement(doc, "Identifier", String.Join(" ", id.Values)).SetAttribute("name", id.Name)
            Next
        End If

        If CustomData IsNot Nothing Then
            Dim keys(CustomData.Count - 1) As String
            CustomData.Keys.CopyTo(keys, 0)
            Array.Sort(keys, StringComparer.Ordinal)
            For Each key As String In keys
                AddElement(doc, "Data", CustomData(key)).SetAttribute("key", key)
            Next
        End If
    End Sub

    Private Shared Function AddElement(ByVal doc As XmlDocument, ByVal name As String, ByVal text As String) As XmlElement
        Dim element As XmlElement = doc.CreateElement(name)
        element.InnerText = text
        doc.DocumentElement.AppendChild(element)
        Return element
    End Function

    Private Shared Function ElementText(ByVal root As XmlElement, ByVal name As String) As String
        Dim element As XmlElement = root(name)
        If element Is Nothing Then
            Return Nothing
        End If
        Return element.InnerText
    End Function

    ' The markup of everything under the root but the seal and the registration, or of the
    ' identity alone
    Private Shared Function Content(ByVal doc As XmlDocument, ByVal identityOnly As Boolean) As String
        Dim text As New StringBuilder
        For Each node As XmlNode In doc.DocumentElement.ChildNodes
            Select Case node.Name
                Case "Seal", "Registration"
                Case "Machine", "Identifier", "Data"
                    text.Append(node.OuterXml)
                Case Else
                    If Not identityOnly Then
                        text.Append(node.OuterXml)
                    End If
            End Select
        Next
        Return text.ToString
    End Function

    Private Function Seal(ByVal doc As XmlDocument) As String
        Using hmac As New HMACSHA256(CipherUtil.Transform(m_Password))
            Return CipherUtil.Transform(hmac.ComputeHash(Encoding.UTF8.GetBytes(doc.DocumentElement.Name & Content(doc, False))))
        End Using
    End Function

End Class
