Imports PelbeVel
Imports torrafen.Evtelin.Agent.Contracts

Public Class AgentDevice
    Public Name As String
    Public AgentIP As String
    Public DeviceID As String
    Public LoginTime As Date
    Public LastAccess As Date
    Public LastStatus As String
    Public SessionID As String
    ''' <summary>
    ''' Agent's callback contract reference, kept with the device record so calls back to that agent
    ''' can be made through it.
    ''' </summary>
    Public _Callback As ICallBackEvtelinAgent
    Public State As AgentState
    Public AgentVersion As String
    Public AgentUpdateURL As String

End Class
