' Runs an external executable, collects its standard output and reports the outcome as an
' SNMP_Data record through the CommandLineOutput event. The constructor only stores settings.
' StartProcess blocks until the process ends while DataConsole, called on output events, appends
' each line to the shared outPutLines buffer. Exit code 0 reports "Success" and 1 reports
' "Failed"; any exception, a timeout included, reports DataLoss 100 with Status False.
Imports System.Threading
Imports PelbeVel

Public Class CommandLineMonitorClass
    Dim outPutLines As New System.Text.StringBuilder
    Private _Timeout As Integer
    Private _CommandLine As String
    Private _snmpConf As SNMPMonitorConfiguration
    Private _StatTime As Long
    Private _TimeoutTimer As Threading.Timer
    Private _ResponseTime As Long
    Private p As Process
    Public Event CommandLineOutput(ByVal Data As SNMP_Data, ByVal ProcessOutput As String, snmpconf As SNMPMonitorConfiguration, ByVal stattime As Long)

    Public Sub New(ByVal CommandLine As String, ByVal Timeout As Integer, ByVal snmpconf As SNMPMonitorConfiguration, ByVal StatTime As Long)
        Try
            _CommandLine = CommandLine
            _Timeout = Timeout
            _snmpConf = snmpconf
            _StatTime = StatTime
        Catch ex As Exception

        End Try

    End Sub

    Public Sub StartProcess()

        Dim SW As New Stopwatch
        Dim Data As New SNMP_Data
        Try
            'run command and put outputlines into useroutputline
            SW.Reset()
            SW.Start()

            p = New Process()
            p.StartInfo.RedirectStandardOutput = True
            p.StartInfo.UseShellExecute = False
            ' ISO-8859-1 maps every byte to a character, so output bytes of any kind decode
            ' without error.
            p.StartInfo.StandardOutputEncoding = System.Text.Encoding.GetEncoding("iso-8859-1")
            p.StartInfo.FileName = _CommandLine
            AddHandler p.OutputDataReceived, AddressOf DataConsole

            p.Start()
            p.BeginOutputReadLine()
            ' The timeout is in milliseconds. On expiry the process is killed and the thrown
            ' exception is reported as a failure by the Catch block.
            If Not p.WaitForExit(_Timeout) Then
                p.Kill()
                Throw New TimeoutException("Command did not exit within the configured timeout.")
            End If
            ' The parameterless wait also waits for the asynchronous output stream to drain, so
            ' every line is in outPutLines before it is read.
            p.WaitForExit()
            SW.Stop()
            _ResponseTime = SW.ElapsedMilliseconds
            SW = Nothing

            Select Case p.ExitCode

                Case 0
                    Data.DataLoss = 0
                    Data.DataType = "String"
                    Data.OID = _snmpConf.OID
                    Data.ResponseTime = CInt(_ResponseTime)
                    Data.Status = True
                    Data.StatusText = outPutLines.ToString
                    Data.Value = "Success"
                    RaiseEvent CommandLineOutput(Data, outPutLines.ToString, _snmpConf, _StatTime)
                Case 1
                    Data.DataLoss = 0
                    Data.DataType = "String"
                    Data.OID = _snmpConf.OID
                    Data.ResponseTime = CInt(_ResponseTime)
                    ' Status stays True for exit code 1; only Value tells success from failure.
                    Data.Status = True
                    Data.StatusText = outPutLines.ToString
                    Data.Value = "Failed"
                    RaiseEvent CommandLineOutput(Data, outPutLines.ToString, _snmpConf, _StatTime)
            End Select


        Catch ex As Exception
            ' SW is Nothing when the exception came after timing finished, so the measured
            ' response time is kept.
            If Not IsNothing(SW) Then
                SW.Stop()
                _ResponseTime = SW.ElapsedMilliseconds
                SW = Nothing
            End If
            Data.DataLoss = 100
            Data.DataType = "String"
            Data.OID = _snmpConf.OID
            Data.ResponseTime = CInt(_ResponseTime)
            Data.Status = False
            Data.StatusText = ex.Message.ToString
            Data.Value = Nothing
            RaiseEvent CommandLineOutput(Data, ex.Message.ToString, _snmpConf, _StatTime)

        Finally
            p.Close()
            p.Dispose()
            ' Later appends in DataConsole then fail and are swallowed, so output is captured only
            ' on an instance's first run.
            outPutLines = Nothing
        End Try
    End Sub


    Private Sub DataConsole(ByVal sendingProcess As Object, ByVal outLine As DataReceivedEventArgs)

        Try

            ' Blank lines and the null Data that marks end of stream are skipped.
            If Not String.IsNullOrEmpty(outLine.Data) Then
                outPutLines.AppendLine(outLine.Data)
            End If

        Catch ex As Exception

        End Try

    End Sub

End Class
