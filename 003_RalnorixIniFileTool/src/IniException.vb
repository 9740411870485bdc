Option Strict On
Imports System.Runtime.Serialization

''' <summary>
''' INI file exception class.
''' </summary>
<Serializable()>
Public NotInheritable Class IniException
    Inherits ApplicationException

    ''' <summary>
    ''' Standard library exception constructor
    ''' </summary>
    Public Sub New(ByVal message As String)
        MyBase.New(LookupMessage(message))
    End Sub

    ''' <summary>
    ''' Standard library exception constructor
    ''' </summary>
    Public Sub New(ByVal message As String, ByVal innerexception As Exception)
        MyBase.New(LookupMessage(message), innerexception)
    End Sub

    ''' <summary>
    ''' Standard library exception constructor
    ''' </summary>
    Public Sub New()
        ' "Undefined" is looked up as a resource key, like every other message.
        MyBase.New(LookupMessage("Undefined"))
    End Sub

    ''' <summary>
    ''' Standard library exception constructor
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    ''' <summary>
    ''' Default factory constructor. 
    ''' </summary>
    Friend Shared Function CreateException(ByVal exceptiontype As IniExceptionTypes) As IniException
        Return CreateException(exceptiontype, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Factory constructor with message parameters.  
    ''' </summary>
    Friend Shared Function CreateException(ByVal exceptiontype As IniExceptionTypes, ByVal parameters() As String) As IniException
        Return CreateException(exceptiontype, Nothing, parameters)
    End Function

    ''' <summary>
    ''' Internal Exception factory.  Requires reflection-compatible enum.
    ''' </summary>
    ''' <param name="exceptiontype"></param>
    ''' <param name="innerexception"></param>
    ''' <param name="parameters"></param>
    ''' <returns>An IniException</returns>
    ''' <remarks>The exception text is the same as the enumeration name.
    ''' This allows for basic localization for a data-driven exception.</remarks>
    Friend Shared Function CreateException(ByVal exceptiontype As IniExceptionTypes, ByVal innerexception As Exception, ByVal parameters() As String) As IniException
        ' The enum member name is also the resource key, so renaming a member of
        ' IniExceptionTypes changes which message is looked up.
        Dim errortext As String = [Enum].GetName(GetType(IniExceptionTypes), exceptiontype)
        Dim errormessage As String = LookupMessage(errortext)
        ' When no message is found, LookupMessage returns the key itself, so equal text means
        ' no message was found.
        If (errortext = errormessage) Then
            errormessage = "Undefined error"
        End If

        ' With parameters, the looked-up message is formatted with them. A formatting failure
        ' is swallowed and leaves the unformatted message in place.
        If (Not parameters Is Nothing) Then
            Try
                errormessage = System.String.Format(System.Globalization.CultureInfo.CurrentCulture, errormessage, parameters)
            Catch
            End Try
        End If

        If (innerexception Is Nothing) Then
            ' The constructor passes the text through LookupMessage again, which keeps a text
            ' that is no resource key.
            Return New IniException(errormessage)
        Else
            Return New IniException(errormessage, innerexception)
        End If
    End Function

    Private Shared Function LookupMessage(ByVal msgId As String) As String
        ' Retrieve the error message or exception with the specified ID value.
        Dim msgText As String = msgId
        ' Any failure while loading resources is swallowed, so building an exception does not
        ' raise a second one. The caller then gets the key as the message, as for a key that
        ' has no message.
        Try
            ' Lock the access to the static field shared by all exception objects
            SyncLock s_resourceLock
                ' Lazily initialize the static ResourceManager object
                If (rm Is Nothing) Then
                    ' Messages must be embedded as an Errors resource under this class's
                    ' namespace, in this class's assembly.
                    Dim baseName As String = GetType(IniException).Namespace & ".Errors"

                    ' Create a ResourceManager instance able to load strings resources with the name [baseName].Errors.resources
                    ' Note: make resources "Embedded resource" for easier deployment/localization
                    rm = New System.Resources.ResourceManager(baseName, GetType(IniException).Assembly)
                End If

                ' From the ResourceManager, obtains a string message for the specified ID
                msgText = If(rm.GetString(msgId, Nothing), msgId)
            End SyncLock
        Catch
        End Try
        Return msgText
    End Function

    Private Shared rm As System.Resources.ResourceManager
    ''' <summary>
    ''' This one-element array serves only as a shared lock object, because rm starts out as
    ''' Nothing and cannot be locked on.
    ''' </summary>
    Private Shared s_resourceLock() As Integer = New Integer() {0}

    ''' <summary>
    ''' Member names are looked up as resource keys, so keep them in step with the Errors
    ''' resources.
    ''' </summary>
    Public Enum IniExceptionTypes
        OnlyPrivateAllowed
        InvalidSectionFormat
        MustHaveSection
        InvalidEntryFormat
        ExternalModification
        ValueToLong
        InvalidKeyFormat
        Undefined
    End Enum
End Class
