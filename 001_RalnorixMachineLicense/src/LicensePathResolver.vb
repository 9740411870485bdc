Imports System.IO

''' <summary>
''' Locates the license file of an application.
''' </summary>
Friend NotInheritable Class LicensePathResolver

    ' The license file is "<application name>.dlsc" in the running program's own folder
    Friend Shared Function GetLicenseFilePath(ByVal applicationName As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, applicationName & ".dlsc")
    End Function

End Class
