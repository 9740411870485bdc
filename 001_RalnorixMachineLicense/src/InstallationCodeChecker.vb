Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Checks an installation code: its serial, three groups of five letters or digits, then a
''' check part of eight hexadecimal digits that must agree with the serial and the password.
''' Groups are joined by "-", and case does not matter.
''' </summary>
Friend Class InstallationCodeChecker

    Private Shared CodePattern As New Regex("^(?<serial>[A-Z0-9]{5}(-[A-Z0-9]{5}){2})-(?<check>[0-9A-F]{8})$")

    Private m_IsValid As Boolean
    Private m_Serial As String

    Friend Sub New(ByVal code As String, ByVal password As String)
        Dim m As Match = CodePattern.Match(If(code, "").Trim.ToUpperInvariant)
        If Not m.Success Then
            Return
        End If

        m_Serial = m.Groups("serial").Value
        Using hmac As New HMACSHA256(CipherUtil.Transform(password))
            Dim check As Byte() = hmac.ComputeHash(Encoding.UTF8.GetBytes(m_Serial))
            m_IsValid = BitConverter.ToString(check, 0, 4).Replace("-", "") = m.Groups("check").Value
        End Using
    End Sub

    ''' <summary>
    ''' True when the code is well formed and its check part agrees with the password.
    ''' </summary>
    Friend ReadOnly Property IsValid() As Boolean
        Get
            Return m_IsValid
        End Get
    End Property

    ''' <summary>
    ''' The serial of a well formed code, kept in the certificate.
    ''' </summary>
    Friend ReadOnly Property Serial() As String
        Get
            Return m_Serial
        End Get
    End Property

End Class
