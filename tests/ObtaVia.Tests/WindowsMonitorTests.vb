''' <summary>
''' The command-line monitor runs its program on the server itself, through CommandLineMonitorClass,
''' and reports the program's exit and output (the WMI and PowerShell monitors need a Windows host).
''' </summary>
Public Class WindowsMonitorTests

    <Theory>
    <InlineData("/bin/uname", "Success", "Linux")>
    <InlineData("/bin/false", "Failed", "")>
    Public Sub CommandLineMonitorReportsTheProgramsExitAndOutput(Program As String, State As String, Output As String)
        Dim Monitor As New SNMPMonitorConfiguration With {.OID = Program, .Active = True}
        Dim Result As SNMP_Data = Nothing
        Dim Text As String = Nothing
        Dim Command As New CommandLineMonitorClass(Monitor.OID, 30000, Monitor, 0)
        AddHandler Command.CommandLineOutput, Sub(Data, ProcessOutput, Conf, StatTime)
                                                  Result = Data
                                                  Text = ProcessOutput
                                              End Sub
        Command.StartProcess()
        Assert.True(Result.Status)
        Assert.Equal(State, Result.Value)
        Assert.Contains(Output, Text)
    End Sub
End Class
