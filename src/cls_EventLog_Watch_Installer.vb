Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.ServiceProcess

''' <summary>
''' Found by installUtil evt-Watch.exe, which installs the service, and installUtil /u
''' evt-Watch.exe, which removes it.
''' </summary>
<RunInstaller(True)> _
Public Class cls_EventLog_Watch_Installer
    Inherits Installer

    Public Sub New()
        MyBase.New()

        ' The service runs as LocalSystem, which may read every event log.
        Dim o_Process_Installer As New ServiceProcessInstaller()
        o_Process_Installer.Account = ServiceAccount.LocalSystem

        ' The name is the one that cls_EventLog_Watch sets as its ServiceName.
        Dim o_Service_Installer As New ServiceInstaller()
        o_Service_Installer.ServiceName = "talvito_EventLog_Watch"

        Me.Installers.Add(o_Process_Installer)
        Me.Installers.Add(o_Service_Installer)
    End Sub

End Class
