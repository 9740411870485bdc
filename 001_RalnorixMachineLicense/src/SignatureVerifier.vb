Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml

''' <summary>
''' Checks license server signatures with the application's public key, and prepares a
''' certificate for a license server.
''' </summary>
Friend NotInheritable Class SignatureVerifier

    ''' <summary>
    ''' True when the signature, in base64, is an RSA signature (SHA-256, PKCS #1) of the
    ''' installation Guid made with the private half of the public key, a .NET RSA key in XML.
    ''' </summary>
    Friend Shared Function Verify(ByVal publicKey As String, ByVal signature As String, ByVal id As Guid) As Boolean
        Dim signatureBytes As Byte()
        Try
            signatureBytes = Convert.FromBase64String(signature)
        Catch ex As FormatException
            Return False
        End Try

        Using rsa As RSA = RSA.Create()
            rsa.FromXmlString(publicKey)
            Return rsa.VerifyData(id.ToByteArray, signatureBytes, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
        End Using
    End Function

    ''' <summary>
    ''' Returns the bytes of a certificate that are sent to a license server, or Nothing when
    ''' the document is not a complete certificate.
    ''' </summary>
    ''' <param name="signingBits">The block that the server signs and checks for reuse: the
    ''' installation Guid.</param>
    ''' <param name="codeReuseSignature">The key of the server's reply, made from the seal.</param>
    Friend Shared Function Verify(ByVal publicKey As String, ByVal certificate As XmlDocument, _
            ByRef signingBits As Byte(), ByRef codeReuseSignature As Byte()) As Byte()
        Dim root As XmlElement = certificate.DocumentElement
        If root Is Nothing OrElse root("Application") Is Nothing OrElse root("Installation") Is Nothing OrElse root("Seal") Is Nothing Then
            Return Nothing
        End If

        ' A malformed public key throws here
        RSA.Create().FromXmlString(publicKey)

        signingBits = New Guid(root("Installation").InnerText).ToByteArray
        codeReuseSignature = CipherUtil.Transform(root("Seal").InnerText)
        Return Encoding.UTF8.GetBytes(certificate.OuterXml)
    End Function

End Class
