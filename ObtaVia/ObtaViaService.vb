' Runs the server as a Windows service. OnStart starts ServerBase.StartServer on its own MTA
' thread, and OnStop aborts that thread. OnPause does nothing.
Imports System
Imports System.Configuration.Install
Imports System.ServiceProcess
Imports System.Threading
Imports PelbeVel.MetallicsGeneral
Imports fgdblogging
Imports PelbeVel
Imports FGServerCommGeneral.ServerConfigClass
Imports NSSnmpInfo
Imports NSWMI
Imports System.Deployment.Internal.CodeSigning
Imports FGSchedule.FGSchedulerClass

Public Class ObtaViaService
    Private t As Thread
    Private NewServerBase As New ServerBase
    Public Sub New()
        Me.InitializeComponent()
    End Sub

    Protected Overrides Sub OnStart(ByVal args As String())
        t = New Thread(AddressOf NewServerBase.StartServer)
        t.SetApartmentState(ApartmentState.MTA)
        t.Priority = ThreadPriority.Normal
        ' Because this is a background thread, it does not keep the process running on its own.
        t.IsBackground = True
        t.Start()

    End Sub

    Protected Overrides Sub OnStop()
        ' The code that shuts down your server  
        t.Abort()
    End Sub

    Protected Overrides Sub OnPause()
    End Sub
End Class
