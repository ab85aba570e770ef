Imports System.ComponentModel
Imports System.Configuration.Install

''' <summary>
''' RunInstaller(True) lets installation tools such as InstallUtil find this installer.
''' </summary>
<RunInstaller(True)> Public Class ProjectInstaller
    Inherits Installer

    Public Sub New()
        MyBase.New()

        'This call is required by the Designer.
        InitializeComponent()

        'Add initialization code after the call to InitializeComponent

        For Each _installer As Installer In ServiceInstaller1.Installers
            ' ServiceInstaller adds its own EventLogInstaller, which is retargeted here to a
            ' custom log.
            If TypeOf _installer Is EventLogInstaller Then
                Dim _eventLogInstaller As EventLogInstaller = DirectCast(_installer, EventLogInstaller)
                _eventLogInstaller.Log = "BririFen Software"
                ' Must match the Source set in MyService.OnStart.
                _eventLogInstaller.Source = "VELLABEX Service"
            End If
        Next

    End Sub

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
    Private components As IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ServiceProcessInstaller1 = New System.ServiceProcess.ServiceProcessInstaller()
        Me.ServiceInstaller1 = New System.ServiceProcess.ServiceInstaller()
        '
        'ServiceProcessInstaller1
        '
        Me.ServiceProcessInstaller1.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.ServiceProcessInstaller1.Password = Nothing
        Me.ServiceProcessInstaller1.Username = Nothing
        '
        'ServiceInstaller1
        '
        Me.ServiceInstaller1.DelayedAutoStart = True
        Me.ServiceInstaller1.Description = "BririFen Software Background Service"
        Me.ServiceInstaller1.ServiceName = "VELLABEX Service"
        Me.ServiceInstaller1.StartType = System.ServiceProcess.ServiceStartMode.Automatic
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.ServiceProcessInstaller1, Me.ServiceInstaller1})

    End Sub

    ''' <summary>
    ''' The service runs as LocalSystem, so its file, registry and network access happen under that
    ''' account.
    ''' </summary>
    Friend WithEvents ServiceProcessInstaller1 As System.ServiceProcess.ServiceProcessInstaller
    Friend WithEvents ServiceInstaller1 As System.ServiceProcess.ServiceInstaller
End Class
