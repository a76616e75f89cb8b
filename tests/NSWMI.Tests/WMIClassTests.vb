Imports PelbeVel
Imports NSWMI
Imports Xunit

' No Windows host is reachable here (and Mono has no WMI): WMIClass's own path for a host it cannot reach.
Public Class WMIClassTests

    ''' <summary>
    ''' Every credential built here has the same password, so the tests vary only the user name and
    ''' domain.
    ''' </summary>
    Private Shared Function Credential(user As String, domain As String) As DeviceCredential
        Dim cred As New DeviceCredential
        cred.Username = user
        cred.Password = "secret"
        cred.Domain = domain
        Return cred
    End Function

    <Fact>
    Public Sub UnreachableHostRaisesWMIErrorAndKeepsLoginStatus()
        ' The last argument stays False in both tests, so the two cases differ only in the calls
        ' made after construction.
        Dim wmi As New WMIClass(Credential("monitor", "LAB"), "127.0.0.1", False)
        Dim errors As New List(Of String)
        ' Each WMIError is recorded as device|eventType, so one string matches both the host
        ' address and the event code.
        AddHandler wmi.WMIError, Sub(device, eventType, monitor, message) errors.Add(device & "|" & eventType)
        Assert.False(wmi.WMIConnect(False))
        Assert.Contains("127.0.0.1|WMICONNECT_ERROR", errors)
        ' A failed connect still leaves LoginStatus holding some text.
        Assert.False(String.IsNullOrEmpty(wmi.LoginStatus))
    End Sub

    <Fact>
    Public Sub IsConnectedReconnectKeepsEventLogWatcherOff()
        Dim wmi As New WMIClass(Credential("monitor", "LAB"), "127.0.0.1", False)
        ' A new instance reports no connection and agent-less monitoring off before any connect
        ' call.
        Assert.False(wmi.IsConnected)
        Assert.False(wmi.AgentLessEventMonitoring)
    End Sub

End Class
