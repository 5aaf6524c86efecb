<System.ComponentModel.RunInstaller(True)> Partial Class ProjectInstaller
    Inherits System.Configuration.Install.Installer

    'Installer overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ZALDETIA_ZoneDial_Scheduler_Service_Process = New System.ServiceProcess.ServiceProcessInstaller()
        Me.ZALDETIA_ZoneDial_Scheduler_Service = New System.ServiceProcess.ServiceInstaller()
        '
        'ZALDETIA_ZoneDial_Scheduler_Service_Process
        '
        Me.ZALDETIA_ZoneDial_Scheduler_Service_Process.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.ZALDETIA_ZoneDial_Scheduler_Service_Process.Password = Nothing
        Me.ZALDETIA_ZoneDial_Scheduler_Service_Process.Username = Nothing
        '
        'ZALDETIA_ZoneDial_Scheduler_Service
        '
        Me.ZALDETIA_ZoneDial_Scheduler_Service.DisplayName = "ZALDETIA_ZoneDial_Scheduler_Service"
        Me.ZALDETIA_ZoneDial_Scheduler_Service.ServiceName = "ZALDETIA_ZoneDial_Scheduler_Service"
        Me.ZALDETIA_ZoneDial_Scheduler_Service.StartType = System.ServiceProcess.ServiceStartMode.Automatic
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.ZALDETIA_ZoneDial_Scheduler_Service_Process, Me.ZALDETIA_ZoneDial_Scheduler_Service})

    End Sub
    Friend WithEvents ZALDETIA_ZoneDial_Scheduler_Service_Process As System.ServiceProcess.ServiceProcessInstaller
    Friend WithEvents ZALDETIA_ZoneDial_Scheduler_Service As System.ServiceProcess.ServiceInstaller

End Class
