' Stores a Date as a Base64 string by binary-serializing it and passing the bytes through
' CipherUtil.Transform, keyed from a second string, and reverses these steps to read it back;
' reading needs the same second string.
Option Explicit
Option Strict

Imports System.Security
Imports System.Security.Permissions
Imports System.Security.Cryptography
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary

Friend Class LicenseDateSerializer

    ' Serializes to a base64 string
    Friend Shared Function EncryptDate(ByVal e As Date, ByVal [as] As String) As String
        Dim [do] As New BinaryFormatter
        Dim gi As PermissionSet
        Dim gj As New MemoryStream

        gi = New PermissionSet(PermissionState.None)
        gi.AddPermission(New Security.Permissions.SecurityPermission(Security.Permissions.SecurityPermissionFlag.SerializationFormatter))
        ' Assert lets serialization run even when callers up the stack lack SerializationFormatter
        ' permission, and it stays in effect until this method returns.
        gi.Assert()


        [do].Serialize(gj, e)

        gj.Flush()

        ' The key is itself CipherUtil.Transform applied to [as].
        Dim by() As Byte = CipherUtil.Transform(gj.ToArray, CipherUtil.Transform([as]))

        gj.Close()

        Dim bw As String = Convert.ToBase64String(by)

        Return bw
    End Function

    Friend Shared Function DecryptDate(ByVal e As String, ByVal [as] As String) As Date
        Dim by As New BinaryFormatter
        by.Binder = New DateOnlyBinder
        ' Base64 decoding comes first here, then the same keyed transform, which is the reverse of
        ' EncryptDate's order.
        Dim [do]() As Byte = CipherUtil.Transform(Convert.FromBase64String(e), CipherUtil.Transform([as]))
        Dim gi As Date
        Dim gj As New MemoryStream([do])

        gi = CType(by.Deserialize(gj), Date)

        gj.Close()

        Return gi
    End Function

    ' Only lets a date be read back from the serialized data
    Private NotInheritable Class DateOnlyBinder
        Inherits SerializationBinder

        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            ' Only the type name is checked and assemblyName is ignored, so "System.DateTime"
            ' binds to Date whatever assembly name the data carries.
            If typeName <> GetType(Date).FullName Then
                Throw New SerializationException("Unexpected type in license data.")
            End If
            Return GetType(Date)
        End Function
    End Class

End Class
