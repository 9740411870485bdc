''' <summary>
''' Holds a name/value pair that identifies a system, and declares the entry kinds, callback
''' delegate and interfaces used to report license data entry and to check whether identifier sets
''' match.
''' </summary>
Public Class SystemIdentifierInfo

    Dim m_Name As String

    Public Property Name() As String
        Get
            Name = m_Name
        End Get
        Set(ByVal Value As String)
            m_Name = Value
        End Set
    End Property

    Dim m_Value As String

    Public Property Value() As String
        Get
            Value = m_Value
        End Get
        Set(ByVal Value As String)
            m_Value = Value
        End Set
    End Property

    Public Sub New(ByVal siName As String, ByVal siValue As String)

        Name = siName
        Value = siValue

    End Sub

    ''' <summary>
    ''' Result defaults to False, so only equal Name and equal Value give True; ("CPU","A") against
    ''' ("CPU","B") gives False.
    ''' </summary>
    Public Function Equals(ByVal OtherIdentifier As SystemIdentifierInfo) As Boolean

        If (Name = OtherIdentifier.Name) And (Value = OtherIdentifier.Value) Then
            Equals = True
            Exit Function
        End If

    End Function

End Class

Public Enum DataEntryTypes
    ''' <summary>
    ''' First member, so it is 0 and the default of an unset variable.
    ''' </summary>
    NoEntry
    NewLicense
    NewDemo
    UpdatedCustomData
End Enum

Public Delegate Sub LicenseDataEnteredDelegate(ByVal UniqueInstallGUID As String, ByVal EntryType As DataEntryTypes)

Public Interface ILicenseDataEntry
    ''' <summary>
    ''' OneWay remoting calls return at once, so callers see no reply or exception.
    ''' </summary>
    <System.Runtime.Remoting.Messaging.OneWay()> _
    Sub LicenseDataEntered(ByVal UniqueInstallGUID As String, ByVal EntryType As DataEntryTypes)
End Interface

Public Interface ISystemMatch

    ''' <summary>
    ''' Whether identifiers match is decided by each implementation.
    ''' </summary>
    Function CheckInstallationMatch(ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean
    Function CheckDemoMatch(ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean
End Interface
