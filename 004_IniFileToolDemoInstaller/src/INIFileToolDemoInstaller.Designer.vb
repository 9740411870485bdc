Partial Class INIFileToolDemoInstaller
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents ClientLicense1 As Ralnorix.MachineLicense.ClientLicense

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.ClientLicense1 = New Ralnorix.MachineLicense.ClientLicense(Me.components)
        '
        'ClientLicense1
        '
        Me.ClientLicense1.ApplicationName = Nothing
        Me.ClientLicense1.CustomData = Nothing
        Me.ClientLicense1.DemoExpiration = 30
        Me.ClientLicense1.LicenseServers = Nothing
        Me.ClientLicense1.PublicKey = Nothing
        Me.ClientLicense1.ResourceName = "IniFileTool5MDemo10"
        '
        'INIFileToolDemoInstaller
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(292, 273)
        Me.Name = "INIFileToolDemoInstaller"
        Me.Text = "Ini File Tool Demo Installer"

    End Sub

End Class
