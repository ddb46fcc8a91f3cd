<System.ComponentModel.RunInstallerAttribute(True)> Public Class ProjectInstaller
    Inherits System.Configuration.Install.Installer

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add initialization code after the call to InitializeComponent

    End Sub

    'Installer overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    Friend WithEvents ServiceProcessInstaller1 As System.ServiceProcess.ServiceProcessInstaller
    Friend WithEvents ServiceInstaller1 As System.ServiceProcess.ServiceInstaller
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.ServiceProcessInstaller1 = New System.ServiceProcess.ServiceProcessInstaller
        Me.ServiceInstaller1 = New System.ServiceProcess.ServiceInstaller
        '
        'ServiceProcessInstaller1
        '
        Me.ServiceProcessInstaller1.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.ServiceProcessInstaller1.Password = Nothing
        Me.ServiceProcessInstaller1.Username = Nothing
        '
        'ServiceInstaller1
        '
        Me.ServiceInstaller1.DisplayName = "SolidAudit Terminal Server"
        Me.ServiceInstaller1.ServiceName = "SolidAuditTS"
        Me.ServiceInstaller1.StartType = System.ServiceProcess.ServiceStartMode.Automatic
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.ServiceProcessInstaller1, Me.ServiceInstaller1})

    End Sub
#Region " Service description and dependencies "
    Overrides Sub Install(ByVal stateSaver As System.Collections.IDictionary)
        Dim local As Microsoft.Win32.RegistryKey
        Dim currentcontrolset As Microsoft.Win32.RegistryKey
        Dim services As Microsoft.Win32.RegistryKey
        Dim service As Microsoft.Win32.RegistryKey
        Dim dependencies() As String
        ' The base install creates the service's registry key, so it must run before that key is
        ' opened below.
        MyBase.Install(stateSaver)
        '   Descriptie en dependencies toevoegen 
        local = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("System")
        currentcontrolset = local.OpenSubKey("CurrentControlSet")
        services = currentcontrolset.OpenSubKey("Services")
        ' Only this key is opened for writing, because it is the only one that takes values.
        service = services.OpenSubKey(Me.ServiceInstaller1.ServiceName, True)

        service.SetValue("Description", "Provides log and audit for terminal services.")
        ' A string array is stored as a multi-string value, which is the form the service manager
        ' reads for dependencies. With it the terminal service is started before this one.
        ReDim dependencies(0)
        dependencies(0) = "TermService"
        service.SetValue("DependOnService", dependencies)

        service.Close()
        services.Close()
        currentcontrolset.Close()
        local.Close()
    End Sub
#End Region

End Class
