Imports System.Management
Imports PelbeVel

Partial Public Class WMIClass

    ''' <summary>
    ''' Holds the one active log watcher; each call to StartEventWathcer replaces it, so at most one
    ''' watcher created here is started at a time.
    ''' </summary>
    Private EventWatcher As ManagementEventWatcher
    ''' <summary>
    ''' Watches the event logs of the connected machine: every new Win32_NTLogEvent reaches
    ''' watcher_EventArrived as TargetInstance and is raised as WMIEventLog.
    ''' </summary>
    Private Sub StartEventWathcer()
        Try
            ' Stops the earlier watcher before the field is overwritten, so the replaced watcher
            ' stops delivering log events alongside the new one.
            If Not IsNothing(EventWatcher) Then EventWatcher.Stop()
            ' The ten-second TimeSpan is the WQL WITHIN interval: WMI polls for new log entries at
            ' that rate, so an event can reach watcher_EventArrived up to about ten seconds after
            ' it is written.
            EventWatcher = New ManagementEventWatcher(mgmtScope, New WqlEventQuery("__InstanceCreationEvent", New TimeSpan(0, 0, 10), "TargetInstance ISA 'Win32_NTLogEvent'"))
            AddHandler EventWatcher.EventArrived, AddressOf watcher_EventArrived
            EventWatcher.Start()
        Catch ex As Exception
            ' Failures are reported through WMIError instead of being thrown, so callers of
            ' StartEventWathcer never see an exception and may be left without a running watcher.
            RaiseEvent WMIError(mServer, "WMI_EVENTWATCHER_ERROR", Nothing, "Error in StartEventWathcer " & ex.Message)
        End Try
    End Sub

    Function WMIgetAllProcessInformation() As List(Of ProcessInfo)
        ' Delegates entirely to WMIgetAllProcessWithExe, so both return the same list.
        Return WMIgetAllProcessWithExe()
    End Function

    ''' <summary>
    ''' Number of running processes with this name (Win32_Process, so with the extension, for
    ''' example notepad.exe); -1 when the query fails.
    ''' </summary>
    Public Function WMIgetProcessCount(ByVal ProcessName As String) As Integer
        Try
            ' Only ProcessId is selected because just the row count is used; a name with no
            ' running process yields 0.
            Using mso = New ManagementObjectSearcher(mgmtScope, New ObjectQuery("SELECT ProcessId FROM Win32_Process WHERE Name = '" & EscapeWqlString(ProcessName) & "'"))
                Return mso.Get().Count
            End Using
        Catch ex As Exception
            RaiseEvent WMIError(mServer, "WMI_ERROR", Nothing, "Error in WMIgetProcessCount " & ex.Message)
            ' Returning -1 keeps a failed query distinct from a real count of zero.
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Terminates the processes the WQL condition selects; True when at least one was found and
    ''' every Terminate returned 0.
    ''' </summary>
    Private Function WMITerminateProcesses(ByVal Condition As String) As Boolean
        Dim lFound As Boolean = False
        ' Condition is placed into the WQL text unchanged, so callers must build it safely; both
        ' callers pass either a converted number or an escaped, quoted name.
        Using mso = New ManagementObjectSearcher(mgmtScope, New ObjectQuery("SELECT * FROM Win32_Process WHERE " & Condition))
            For Each mo As ManagementObject In mso.Get()
                lFound = True
                ' Terminate returns a status code, and the first nonzero one ends the loop: with
                ' three matches where the second returns 2, the first is already ended, the third
                ' is never tried, and the result is False.
                If CInt(mo.InvokeMethod("Terminate", Nothing)) <> 0 Then Return False
            Next
        End Using
        ' No matching process leaves lFound False, so a missing process reports failure.
        Return lFound
    End Function

    Public Function WMIEndProcess(ByVal ProcessID As String) As Boolean
        Try
            ' CLng turns the ID into a number before it enters the query, so "1234" becomes
            ' "ProcessId = 1234", while non-numeric text throws and is caught below as False.
            Return WMITerminateProcesses("ProcessId = " & CLng(ProcessID))
        Catch ex As Exception
            RaiseEvent WMIError(mServer, "WMI_ERROR", Nothing, "Error in WMIEndProcess " & ex.Message)
            Return False
        End Try
    End Function

    Public Function WMIEndAllProcess(ByVal ProcessName As String) As Boolean
        Try
            ' Selects every process with that exact name, so all instances are terminated, not
            ' just one.
            Return WMITerminateProcesses("Name = '" & EscapeWqlString(ProcessName) & "'")
        Catch ex As Exception
            RaiseEvent WMIError(mServer, "WMI_ERROR", Nothing, "Error in WMIEndAllProcess " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Calls a method of Win32_OperatingSystem with its arguments; True when it returns 0.
    ''' Flags: 5 forced shutdown, 6 forced reboot.
    ''' </summary>
    Private Function WMIOperatingSystemMethod(ByVal Method As String, ByVal Args As Object()) As Boolean
        Using mso = New ManagementObjectSearcher(mgmtScope, New ObjectQuery("SELECT * FROM Win32_OperatingSystem"))
            For Each mo As ManagementObject In mso.Get()
                ' Returns from inside the loop, so only the first Win32_OperatingSystem instance
                ' is called.
                Return CInt(mo.InvokeMethod(Method, Args)) = 0
            Next
        End Using
        ' Reached only when the query returns no instance.
        Return False
    End Function

    ''' <summary>
    ''' Reboot with a shutdown-tracker entry: Comment is logged on the machine and Time is the
    ''' countdown in seconds.
    ''' </summary>
    Public Function WMIRebootDeviceEnhanced(ByVal Comment As String, ByVal Time As Integer) As Boolean
        Try
            ' Arguments follow Win32ShutdownTracker's order: timeout, comment, reason code, flags.
            ' A negative Time makes CUInt throw, which the Catch turns into False.
            Return WMIOperatingSystemMethod("Win32ShutdownTracker", New Object() {CUInt(Time), Comment, CUInt(0), 6})
        Catch ex As Exception
            RaiseEvent WMIError(mServer, "WMI_ERROR", Nothing, "Error in WMIRebootDeviceEnhanced " & ex.Message)
            Return False
        End Try
    End Function

    Public Function WMIRebootDeviceEnhanced2() As Boolean
        Try
            ' Win32Shutdown takes only the flags, so this reboot has no comment or countdown.
            Return WMIOperatingSystemMethod("Win32Shutdown", New Object() {6})
        Catch ex As Exception
            RaiseEvent WMIError(mServer, "WMI_ERROR", Nothing, "Error in WMIRebootDeviceEnhanced2 " & ex.Message)
            Return False
        End Try
    End Function

    Public Function WMIShutdownDeviceEnhanced(ByVal Comment As String, ByVal Time As Integer) As Boolean
        Try
            ' Same call as the enhanced reboot but with flag 5, so the countdown and comment apply
            ' to a shutdown.
            Return WMIOperatingSystemMethod("Win32ShutdownTracker", New Object() {CUInt(Time), Comment, CUInt(0), 5})
        Catch ex As Exception
            RaiseEvent WMIError(mServer, "WMI_ERROR", Nothing, "Error in WMIShutdownDeviceEnhanced " & ex.Message)
            Return False
        End Try
    End Function

    Public Function WMIShutdownDeviceEnhanced2() As Boolean
        Try
            ' Immediate forced shutdown with no delay or comment.
            Return WMIOperatingSystemMethod("Win32Shutdown", New Object() {5})
        Catch ex As Exception
            RaiseEvent WMIError(mServer, "WMI_ERROR", Nothing, "Error in WMIShutdownDeviceEnhanced2 " & ex.Message)
            Return False
        End Try
    End Function

    Public Function WMIgetAllInstalledSoftware() As List(Of InstalledSoftwareInfo)
        Try
            Dim returnList As New List(Of InstalledSoftwareInfo)
            Using mso = New ManagementObjectSearcher(mgmtScope, New ObjectQuery("SELECT Name, Version, Vendor, InstallDate FROM Win32_Product"))
                For Each mo As ManagementObject In mso.Get()
                    Dim sw As New InstalledSoftwareInfo
                    ' CStr of a missing WMI property gives Nothing, so fields can be Nothing;
                    ' InstallDate is kept as the raw string WMI returns.
                    sw.Name = CStr(mo("Name"))
                    sw.Version = CStr(mo("Version"))
                    sw.Vendor = CStr(mo("Vendor"))
                    sw.InstallDate = CStr(mo("InstallDate"))
                    returnList.Add(sw)
                Next
            End Using
            Return returnList
        Catch ex As Exception
            RaiseEvent WMIError(mServer, "WMI_ERROR", Nothing, "Error in WMIgetAllInstalledSoftware " & ex.Message)
            ' Nothing marks failure, while an empty list means the query worked and found nothing,
            ' so callers must test for Nothing.
            Return Nothing
        End Try
    End Function

    Public Function WMIgetAllInstalledHotFixes() As List(Of InstalledHotfixInfo)
        Try
            Dim returnList As New List(Of InstalledHotfixInfo)
            Using mso = New ManagementObjectSearcher(mgmtScope, New ObjectQuery("SELECT HotFixID, Description, InstalledOn FROM Win32_QuickFixEngineering"))
                For Each mo As ManagementObject In mso.Get()
                    Dim hf As New InstalledHotfixInfo
                    hf.HotFixID = CStr(mo("HotFixID"))
                    hf.Description = CStr(mo("Description"))
                    ' InstalledOn is copied as text without parsing, so its format is whatever WMI
                    ' reports.
                    hf.InstalledOn = CStr(mo("InstalledOn"))
                    returnList.Add(hf)
                Next
            End Using
            Return returnList
        Catch ex As Exception
            RaiseEvent WMIError(mServer, "WMI_ERROR", Nothing, "Error in WMIgetAllInstalledHotFixes " & ex.Message)
            ' As with software, Nothing signals an error rather than an empty result.
            Return Nothing
        End Try
    End Function

End Class
