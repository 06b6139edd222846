''' <summary>
''' Registers one automatically started Windows service for install tools, which find this class
''' through RunInstaller(True). The constructor's InitializeComponent nests the service installer
''' inside the process installer, then adds the process installer to this installer's own Installers
''' collection, so both run together during install and uninstall.
''' </summary>
<System.ComponentModel.RunInstaller(True)> Public Class ProjectInstaller
    Inherits System.Configuration.Install.Installer

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Holds the service installer in its Installers collection, so its account settings apply to
    ''' that service.
    ''' </summary>
    Friend WithEvents ScheduledEmailsInstaller As System.ServiceProcess.ServiceProcessInstaller
    Friend WithEvents CubeEmailingServiceInstaller As System.ServiceProcess.ServiceInstaller

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Runs in Finally so base cleanup still happens if disposing the components throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ScheduledEmailsInstaller = New System.ServiceProcess.ServiceProcessInstaller()
        Me.CubeEmailingServiceInstaller = New System.ServiceProcess.ServiceInstaller()
        '
        'ScheduledEmailsInstaller
        '
        Me.ScheduledEmailsInstaller.Installers.AddRange(New System.Configuration.Install.Installer() {Me.CubeEmailingServiceInstaller})
        Me.ScheduledEmailsInstaller.Password = Nothing
        Me.ScheduledEmailsInstaller.Username = Nothing
        '
        'CubeEmailingServiceInstaller
        '
        Me.CubeEmailingServiceInstaller.Description = "Emailing Service for all scheduled emails for CUBE"
        Me.CubeEmailingServiceInstaller.DisplayName = "Cube Emailing Service"
        Me.CubeEmailingServiceInstaller.ServiceName = "CubeEmailingService"
        Me.CubeEmailingServiceInstaller.StartType = System.ServiceProcess.ServiceStartMode.Automatic
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.ScheduledEmailsInstaller})

    End Sub

End Class
