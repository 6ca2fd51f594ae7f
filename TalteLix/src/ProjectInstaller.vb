Imports System.Configuration.Install
Imports System.ServiceProcess
Imports Microsoft.Win32

<System.ComponentModel.RunInstaller(True)> Public Class ProjectInstaller
    Inherits System.Configuration.Install.Installer

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents ServiceProcessInstaller1 As ServiceProcess.ServiceProcessInstaller
    Friend WithEvents ServiceInstaller1 As ServiceProcess.ServiceInstaller

    Sub New()

        ' This call is required by the Component Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        FixReg()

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

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.ServiceProcessInstaller1 = New ServiceProcess.ServiceProcessInstaller()
        Me.ServiceInstaller1 = New ServiceProcess.ServiceInstaller()
        '
        'ServiceProcessInstaller1
        '
        Me.ServiceProcessInstaller1.Account = ServiceProcess.ServiceAccount.LocalSystem
        Me.ServiceProcessInstaller1.Password = Nothing
        Me.ServiceProcessInstaller1.Username = Nothing
        '
        'ServiceInstaller1 
        '
        Me.ServiceInstaller1.ServiceName = "TalteLix"
        Me.ServiceInstaller1.ServicesDependedOn = New String() {"Remote Procedure Call (RPC)"}
        Me.ServiceInstaller1.StartType = ServiceProcess.ServiceStartMode.Automatic
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.ServiceProcessInstaller1, Me.ServiceInstaller1})

    End Sub

    ''' <summary>
    ''' Runs from the constructor, so it only changes something when the service key already exists;
    ''' otherwise it returns at once.
    ''' </summary>
    Private Sub FixReg()
        Dim recRootKey As RegistryKey = Registry.LocalMachine
        Dim recSubKey As RegistryKey = recRootKey.OpenSubKey("SYSTEM\CurrentControlSet\Services\TalteLix", True)
        If (recSubKey Is Nothing) Then Exit Sub
        ' A missing Type value compares equal to vbNullString and is left unset.
        If (recSubKey.GetValue("Type") = vbNullString) Then
            ' no need to set anything
        Else
            ' ORs in bit &H100 and keeps the existing type bits, so running it again leaves the
            ' value unchanged.
            recSubKey.SetValue("Type", recSubKey.GetValue("Type") Or &H100)
        End If
    End Sub

End Class
