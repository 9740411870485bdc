Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' The cipher and text forms used by the certificates, the runtime keys and the licensing
''' resources.
''' </summary>
Friend NotInheritable Class CipherUtil

    ' Key bytes made from text: the SHA-256 hash of its UTF-8 bytes
    Friend Shared Function Transform(ByVal text As String) As Byte()
        Using sha As SHA256 = SHA256.Create()
            Return sha.ComputeHash(Encoding.UTF8.GetBytes(text))
        End Using
    End Function

    ' The text form of bytes is base64, which never holds a comma
    Friend Shared Function Transform(ByVal data As Byte()) As String
        Return Convert.ToBase64String(data)
    End Function

    ' The data is combined by XOR with a key stream of SHA-256 hashes of the key and a block
    ' number, so transforming twice with the same key gives the data back.
    Friend Shared Function Transform(ByVal data As Byte(), ByVal key As Byte()) As Byte()
        Dim result(data.Length - 1) As Byte
        Dim block As Byte() = Nothing
        Dim seed(key.Length + 3) As Byte
        key.CopyTo(seed, 0)

        Using sha As SHA256 = SHA256.Create()
            For i As Integer = 0 To data.Length - 1
                If i Mod 32 = 0 Then
                    BitConverter.GetBytes(i \ 32).CopyTo(seed, key.Length)
                    block = sha.ComputeHash(seed)
                End If
                result(i) = data(i) Xor block(i Mod 32)
            Next
        End Using
        Return result
    End Function

End Class
