Imports System.Runtime.Serialization

''' <summary>
''' Licensing exception class.
''' </summary>
<Serializable()>
Public NotInheritable Class MachineLicenseException
    Inherits ApplicationException

    ''' <summary>
    ''' Standard library exception constructor
    ''' </summary>
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    ''' <summary>
    ''' Standard library exception constructor
    ''' </summary>
    Public Sub New(ByVal message As String, ByVal innerexception As Exception)
        MyBase.New(message, innerexception)
    End Sub

    ''' <summary>
    ''' Standard library exception constructor
    ''' </summary>
    Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    ''' <summary>
    ''' Default factory constructor.
    ''' </summary>
    Friend Shared Function CreateException(ByVal exceptiontype As MachineLicenseExceptionTypes) As MachineLicenseException
        Return CreateException(exceptiontype, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Factory constructor with a message parameter.
    ''' </summary>
    Friend Shared Function CreateException(ByVal exceptiontype As MachineLicenseExceptionTypes, ByVal parameter As String) As MachineLicenseException
        Return CreateException(exceptiontype, Nothing, parameter)
    End Function

    ''' <summary>
    ''' Internal Exception factory. The enumeration name is the resource key of the message,
    ''' and the parameter fills its {0}.
    ''' </summary>
    Friend Shared Function CreateException(ByVal exceptiontype As MachineLicenseExceptionTypes, ByVal innerexception As Exception, ByVal parameter As String) As MachineLicenseException
        Dim errortext As String = GetLocalizedString([Enum].GetName(GetType(MachineLicenseExceptionTypes), exceptiontype))
        Return New MachineLicenseException(String.Format(System.Globalization.CultureInfo.CurrentCulture, errortext, parameter), innerexception)
    End Function

    ''' <summary>
    ''' Returns the text of the Strings resource with the given key, or Nothing when there is none.
    ''' </summary>
    Public Shared Function GetLocalizedString(ByVal key As String) As String
        If key Is Nothing Then
            Return Nothing
        End If
        Return s_Resources.GetString(key, Nothing)
    End Function

    Private Shared s_Resources As New System.Resources.ResourceManager(GetType(MachineLicenseException).Namespace & ".Strings", GetType(MachineLicenseException).Assembly)

    ''' <summary>
    ''' Member names are looked up as resource keys, so keep them in step with the Strings
    ''' resource.
    ''' </summary>
    Public Enum MachineLicenseExceptionTypes
        AsyncInProgress
        NoApplication
        NoServers
        InvalidAdditionalKey
        InvalidCustomData
        NoLicenseResource
        InvalidDemoRequest
        InvalidRuntimeKey
    End Enum
End Class
