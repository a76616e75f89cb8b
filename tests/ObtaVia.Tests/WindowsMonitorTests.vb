''' <summary>
''' The command-line monitor runs its program on the server itself, through CommandLineMonitorClass,
''' and reports the program's exit and output (the WMI and PowerShell monitors need a Windows host).
''' </summary>
Public Class WindowsMonitorTests

    <Theory>
    <InlineData("/bin/uname", "Success", "Linux")>
    <InlineData("/bin/false", "Failed", "")>
    Public Sub CommandLineMonitorReportsTheProgramsExitAndOutput(Program As String, State As String, Output As String)
        ' The program path travels as the monitor's OID, and the same value is passed as the
        ' command. The 30000 is the timeout; the timeout test below relies on this argument.
        Dim Monitor As New SNMPMonitorConfiguration With {.OID = Program, .Active = True}
        Dim Result As SNMP_Data = Nothing
        Dim Text As String = Nothing
        Dim Command As New CommandLineMonitorClass(Monitor.OID, 30000, Monitor, 0)
        ' The handler only captures the event's data. The asserts read Result right after
        ' StartProcess returns, so they depend on the event having been raised by then; otherwise
        ' Result is Nothing and the test throws.
        AddHandler Command.CommandLineOutput, Sub(Data, ProcessOutput, Conf, StatTime)
                                                  Result = Data
                                                  Text = ProcessOutput
                                              End Sub
        Command.StartProcess()
        ' Status is expected True for /bin/false as well, so a non-zero exit shows up only in
        ' Value. An expected output of "" passes Contains for any non-null text.
        Assert.True(Result.Status)
        Assert.Equal(State, Result.Value)
        Assert.Contains(Output, Text)
    End Sub

    <Fact>
    Public Sub CommandLineMonitorStopsAProgramPastItsTimeout()
        Dim Script As String = Path.Combine(Path.GetTempPath(), "obtatests-hang-" & Guid.NewGuid.ToString("N") & ".sh")
        ' exec makes sleep replace the shell, so the process that runs 60 s is the one the monitor
        ' started.
        File.WriteAllText(Script, "#!/bin/sh" & vbLf & "exec sleep 60" & vbLf)
        Process.Start("chmod", "+x " & Script).WaitForExit()
        Try
            Dim Monitor As New SNMPMonitorConfiguration With {.OID = Script, .Active = True}
            Dim Result As SNMP_Data = Nothing
            Dim Command As New CommandLineMonitorClass(Monitor.OID, 2000, Monitor, 0)
            AddHandler Command.CommandLineOutput, Sub(Data, ProcessOutput, Conf, StatTime) Result = Data
            Dim Watch As Stopwatch = Stopwatch.StartNew()
            Command.StartProcess()
            ' The bound of 30 s is well below the script's 60 s sleep, so passing shows the
            ' process was stopped rather than waited for.
            Assert.InRange(Watch.ElapsedMilliseconds, 0, 30000)
            Assert.False(Result.Status)
        Finally
            ' Finally removes the temporary script even when an assertion fails.
            File.Delete(Script)
        End Try
    End Sub
End Class
