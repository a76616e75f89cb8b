' Per-agent session record holding the name, agent address, device and session identifiers, and
' login and last-access times.
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Http
Imports VB = Microsoft.VisualBasic

Imports torrafen.Evtelin.Agent.Contracts
Imports System.ServiceModel
Public Class LocalDevice
    Public Name As String

    Public AgentIP As String
    Public DeviceID As String
    Public LoginTime As Date
    Public LastAccess As Date
    Public SessionID As String
    ''' <summary>
    ''' Typed by the agent contracts' callback interface, so whoever holds this record can call back
    ''' to that agent through it.
    ''' </summary>
    Public _Callback As torrafen.Evtelin.Agent.Contracts.ICallBackEvtelinAgent


End Class
