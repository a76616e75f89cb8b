' Samples a named process and files or folders through WMI queries on the shared mgmtScope, and
' turns the results into monitor state or plain return values. The two process methods query the
' raw or formatted per-process performance class by the name in Monitor.OID. Each builds a
' WMI_ProcessData for the single-match, duplicate or missing case and hands it to a save routine.
' SaveWMIProcessData keeps the previous raw sample on the monitor, so CPU percent comes from the
' change between two calls for the same monitor. The file and folder methods query CIM_DataFile or
' Win32_Directory and report counts, existence or last-modified stamps. Failures are caught and
' reported through the WMIError or WMIProcess events rather than thrown.
Imports System.IO
Imports System.Management
Imports System.Net.Sockets
Imports System.Threading
Imports PelbeVel.General
Partial Public Class WMIClass


    ''' <summary>
    ''' Samples one process from the raw performance class and passes the result to
    ''' SaveWMIProcessData, which does the CPU delta math. The number of instances matching
    ''' Monitor.OID picks the outcome: one means running, and more than one or none means not
    ''' running with Loss 100. Exceptions are caught, saved as a not-running sample and reported
    ''' through WMIProcess.
    ''' </summary>
    Public Function WMIgetProcessData(ByVal Monitor As PelbeVel.SNMPMonitorConfiguration) As Boolean
        Try
            ' These locals stay at zero unless an instance is read, so the zero-match branch saves
            ' a sample with every usage figure at 0.
            Dim lProcessIdValue As Integer = 0
            Dim lProcessCPUTime As Double = 0
            Dim lProcessTimestamp_Sys100NS As Double = 0
            Dim lProcessWorkingMem As Long = 0
            Dim lProcessWorkingMemPercent As Integer = 0
            Dim lProcessVirtualMemBytes As Long = 0
            Dim lProcessVirtualMemPercent As Long = 0
            Dim lProcessPageFileBytes As Long = 0
            Dim lProcessPageFilePercent As Long = 0



            Dim lqueryCollection As ManagementObjectCollection

            ' The totals are read before the stopwatch starts, so ResponseTime covers only the
            ' process query. A total of zero makes the divisions below produce Infinity or NaN,
            ' and CInt or CLng then throw OverflowException, which lands in the Catch.
            Dim lTotalMemory As Long = WMIgetTotalMemory()
            Dim lTotalVirtualMemory As Long = WMIgetTotalVirtualMemory()
            Dim lTotalPageFile As Long = WMIgetTotalPageFile()

            Dim lWMIResponseCalc As New Stopwatch
            lWMIResponseCalc.Reset()
            lWMIResponseCalc.Start()

            ' Backslashes and single quotes in the OID are escaped so the name can sit inside a
            ' quoted WQL string; the match is on the performance instance name as given.
            Dim lquery As New ObjectQuery("SELECT * FROM Win32_PerfRawData_PerfProc_Process where Name = '" & Monitor.OID.Replace("\", "\\").Replace("'", "\'") & "'")
            Using search As New ManagementObjectSearcher(mgmtScope, lquery)

            lqueryCollection = search.Get()
            Using lqueryCollection

            ' With exactly one match the loop body runs once, and the stopwatch is stopped inside
            ' it, so ResponseTime also covers reading the properties.
            If lqueryCollection.Count = 1 Then
                '1 Process is working
                Dim lProcessData As PelbeVel.WMI_ProcessData = New PelbeVel.WMI_ProcessData
                Dim lProcess As ManagementObject
                For Each lProcess In lqueryCollection
                    ' In the raw class PercentProcessorTime and TimeStamp_Sys100NS are cumulative
                    ' counters, not a percentage. They are passed on unchanged so
                    ' SaveWMIProcessData can divide their change since the previous sample.
                    lProcessIdValue = lProcess("IDProcess")
                    lProcessTimestamp_Sys100NS = lProcess("TimeStamp_Sys100NS")
                    lProcessCPUTime = lProcess("PercentProcessorTime")
                    lProcessWorkingMem = lProcess("WorkingSet")
                    ' The percent is the ratio times 100, rounded by CInt; for example, a
                    ' WorkingSet of 300 against a total of 1200 gives 25.
                    lProcessWorkingMemPercent = CInt(((CDbl(lProcessWorkingMem) / lTotalMemory) * 100))
                    lProcessVirtualMemBytes = lProcess("VirtualBytes")
                    lProcessVirtualMemPercent = CLng(((CDbl(lProcessVirtualMemBytes) / lTotalVirtualMemory) * 100))
                    lProcessPageFileBytes = lProcess("PageFileBytes")
                    lProcessPageFilePercent = CLng(((CDbl(lProcessPageFileBytes) / lTotalPageFile) * 100))
                    ' The ID is stored as text; SaveWMIProcessData compares it with the stored ID
                    ' to detect a restart.
                    lProcessData.ProcessID = lProcessIdValue.ToString
                    lProcessData.Timestamp_Sys100NS = lProcessTimestamp_Sys100NS
                    lProcessData.CPUTime = lProcessCPUTime
                    lProcessData.MemUsage = lProcessWorkingMem
                    lProcessData.MemUsagePercent = lProcessWorkingMemPercent
                    lProcessData.VirtualMemUsage = lProcessVirtualMemBytes
                    lProcessData.VirtualMemUsagePercent = lProcessVirtualMemPercent
                    lProcessData.PageFileUsage = lProcessPageFileBytes
                    lProcessData.PageFileUsagePercent = lProcessPageFilePercent
                    lProcessData.ProcessName = Monitor.OID
                    lProcessData.ProcessRunning = True
                    lProcessData.Loss = 0
                    lWMIResponseCalc.Stop()
                    lProcessData.ResponseTime = lWMIResponseCalc.ElapsedMilliseconds

                    SaveWMIProcessData(Monitor, lProcessData)
                Next

            ElseIf lqueryCollection.Count > 1 Then
                Dim lProcessData As PelbeVel.WMI_ProcessData = New PelbeVel.WMI_ProcessData
                Dim lProcess As ManagementObject
                ' Each instance overwrites the same locals, so only the last one's figures survive
                ' the loop. ProcessID and the timestamp are never copied into lProcessData in this
                ' branch, so the saved sample carries neither.
                For Each lProcess In lqueryCollection
                    lProcessIdValue = lProcess("IDProcess")
                    lProcessTimestamp_Sys100NS = lProcess("TimeStamp_Sys100NS")
                    lProcessCPUTime = lProcess("PercentProcessorTime")
                    lProcessWorkingMem = lProcess("WorkingSet")
                    lProcessWorkingMemPercent = CInt(((CDbl(lProcessWorkingMem) / lTotalMemory) * 100))
                    lProcessVirtualMemBytes = lProcess("VirtualBytes")
                    lProcessVirtualMemPercent = CLng(((CDbl(lProcessVirtualMemBytes) / lTotalVirtualMemory) * 100))
                    lProcessPageFileBytes = lProcess("PageFileBytes")
                    lProcessPageFilePercent = CLng(((CDbl(lProcessPageFileBytes) / lTotalPageFile) * 100))

                Next
                'If there is more than one Process Running show an error
                lProcessData.CPUTime = lProcessCPUTime
                lProcessData.MemUsage = lProcessWorkingMem
                lProcessData.MemUsagePercent = lProcessWorkingMemPercent
                lProcessData.VirtualMemUsage = lProcessVirtualMemBytes
                lProcessData.VirtualMemUsagePercent = lProcessVirtualMemPercent
                lProcessData.PageFileUsage = lProcessPageFileBytes
                lProcessData.PageFileUsagePercent = lProcessPageFilePercent
                lProcessData.ProcessName = Monitor.OID
                ' Duplicate instances are saved the same way as a stopped process: not running,
                ' with Loss 100.
                lProcessData.ProcessRunning = False
                lProcessData.Loss = 100
                lWMIResponseCalc.Stop()
                lProcessData.ResponseTime = lWMIResponseCalc.ElapsedMilliseconds
                SaveWMIProcessData(Monitor, lProcessData)

            ElseIf lqueryCollection.Count = 0 Then
                'Process is Down
                Dim lProcessData As PelbeVel.WMI_ProcessData = New PelbeVel.WMI_ProcessData
                ' No instance was read, so every figure here is still the zero it was declared
                ' with.
                lProcessData.CPUTime = lProcessCPUTime
                lProcessData.MemUsage = lProcessWorkingMem
                lProcessData.MemUsagePercent = lProcessWorkingMemPercent
                lProcessData.VirtualMemUsage = lProcessVirtualMemBytes
                lProcessData.VirtualMemUsagePercent = lProcessVirtualMemPercent
                lProcessData.PageFileUsage = lProcessPageFileBytes
                lProcessData.PageFileUsagePercent = lProcessPageFilePercent
                lProcessData.ProcessName = Monitor.OID
                lProcessData.ProcessRunning = False
                lProcessData.Loss = 100
                lWMIResponseCalc.Stop()
                lProcessData.ResponseTime = lWMIResponseCalc.ElapsedMilliseconds
                SaveWMIProcessData(Monitor, lProcessData)
            End If
            End Using
            End Using
        Catch e As Exception
            ' A fresh WMI_ProcessData with only ProcessRunning set to False is saved, so the
            ' monitor moves to STOPPED even when the failure came from the query rather than the
            ' process.
            Dim ProcessData As New PelbeVel.WMI_ProcessData
            ProcessData.ProcessRunning = False
            SaveWMIProcessData(Monitor, ProcessData)
            RaiseEvent WMIProcess(mServer, "WMIgetProcessData - PROCESS_ERROR", Monitor, " Process Not Running - " & e.Message)
        End Try
    End Function
    ''' <summary>
    ''' Follows the same three-way outcome as WMIgetProcessData, but reads the formatted class,
    ''' where PercentProcessorTime is already a percentage. Each outcome is reported through
    ''' WMIError before the sample is saved through SaveWMIPerFormattedProcessData.
    ''' </summary>
    Public Function WMIgetPerFormattedProcessData(ByVal Monitor As PelbeVel.SNMPMonitorConfiguration) As Boolean
        Try
            ' The stopwatch starts before the totals are read, so ResponseTime here includes the
            ' three total lookups, unlike the raw method.
            Dim lWMIResponseCalc As New Stopwatch
            lWMIResponseCalc.Start()

            Dim lTotalMemory As Long = WMIgetTotalMemory()
            Dim lTotalVirtualMemory As Long = WMIgetTotalVirtualMemory()
            Dim lTotalPageFile As Long = WMIgetTotalPageFile()

            ' Uses the same escaping as the raw query, so an OID containing a quote or backslash
            ' still forms a valid WQL literal.
            Dim lquery As New ObjectQuery("SELECT * FROM Win32_PerfFormattedData_PerfProc_Process where Name = '" & Monitor.OID.Replace("\", "\\").Replace("'", "\'") & "'")
            Dim search As New ManagementObjectSearcher(mgmtScope, lquery)


            Dim lProcessId As Integer = 0
            Dim lProcessCPUPercent As Integer = 0
            Dim lProcessMemUsage As Long = 0
            Dim lProcessMemUsagePercent As Integer = 0
            Dim lProcessVirtMemUsage As Long = 0
            Dim lProcessVirtMemUsagePercent As Long = 0
            Dim lProcessPageMemUsage As Long = 0
            Dim lProcessPageMemUsagePercent As Long = 0


            Dim lProcess As ManagementObject
            Dim lqueryCollection As ManagementObjectCollection = search.Get()
            If lqueryCollection.Count = 1 Then
                'Process Found OK
                RaiseEvent WMIError(mServer, "PROCESS_RUNNING", Monitor, " Process Running")
                Dim lProcessData As PelbeVel.WMI_ProcessData = New PelbeVel.WMI_ProcessData
                For Each lProcess In lqueryCollection
                    lProcessId = lProcess("IDProcess")
                    lProcessCPUPercent = lProcess("PercentProcessorTime")
                    ' Byte counts are divided by 1024 and rounded by CLng, so 1536 bytes becomes 2
                    ' and 1024 becomes 1. The percentages below divide these reduced values by the
                    ' totals from WMIgetTotalMemory and its siblings.
                    lProcessMemUsage = CLng(CLng(lProcess("WorkingSet")) / 1024)
                    lProcessMemUsagePercent = CInt(((CDbl(lProcessMemUsage) / lTotalMemory) * 100))
                    lProcessVirtMemUsage = CLng(CLng(lProcess("VirtualBytes")) / 1024)
                    lProcessVirtMemUsagePercent = CLng(((CDbl(lProcessVirtMemUsage) / lTotalVirtualMemory) * 100))
                    lProcessPageMemUsage = CLng(CLng(lProcess("PageFileBytes")) / 1024)
                    lProcessPageMemUsagePercent = CLng(((CDbl(lProcessPageMemUsage) / lTotalPageFile) * 100))
                    lProcessData.ProcessID = lProcessId.ToString
                    lProcessData.CPUPercent = lProcessCPUPercent
                    lProcessData.MemUsage = lProcessMemUsage
                    lProcessData.MemUsagePercent = lProcessMemUsagePercent
                    lProcessData.VirtualMemUsage = lProcessVirtMemUsage
                    lProcessData.VirtualMemUsagePercent = lProcessVirtMemUsagePercent
                    lProcessData.PageFileUsage = lProcessPageMemUsage
                    lProcessData.PageFileUsagePercent = lProcessPageMemUsagePercent

                    lProcessData.ProcessName = Monitor.OID
                    lProcessData.ProcessRunning = True
                    lProcessData.Loss = 0
                    lWMIResponseCalc.Stop()
                    lProcessData.ResponseTime = lWMIResponseCalc.ElapsedMilliseconds
                    SaveWMIPerFormattedProcessData(Monitor, lProcessData)
                Next

            ElseIf lqueryCollection.Count > 1 Then
                'There is more than one instance of the Process Running
                RaiseEvent WMIError(mServer, "PROCESS_ERROR", Monitor, "More than one Process Instance is Running")
                Dim lProcessData As PelbeVel.WMI_ProcessData = New PelbeVel.WMI_ProcessData
                ' No instance is read in this branch, so all figures stay at their declared zero.
                lProcessData.CPUPercent = lProcessCPUPercent
                lProcessData.MemUsage = lProcessMemUsage
                lProcessData.MemUsagePercent = lProcessMemUsagePercent
                lProcessData.VirtualMemUsage = lProcessVirtMemUsage
                lProcessData.VirtualMemUsagePercent = lProcessVirtMemUsagePercent
                lProcessData.PageFileUsage = lProcessPageMemUsage
                lProcessData.PageFileUsagePercent = lProcessPageMemUsagePercent
                lProcessData.ProcessName = Monitor.OID
                lProcessData.ProcessRunning = False
                lProcessData.Loss = 100
                lWMIResponseCalc.Stop()
                lProcessData.ResponseTime = lWMIResponseCalc.ElapsedMilliseconds
                SaveWMIPerFormattedProcessData(Monitor, lProcessData)
            Else
                'Process Is down
                RaiseEvent WMIError(mServer, "PROCESS_DOWN", Monitor, "Process Down")
                Dim lProcessData As PelbeVel.WMI_ProcessData = New PelbeVel.WMI_ProcessData
                lProcessData.CPUPercent = lProcessCPUPercent
                lProcessData.MemUsage = lProcessMemUsage
                lProcessData.MemUsagePercent = lProcessMemUsagePercent
                lProcessData.VirtualMemUsage = lProcessVirtMemUsage
                lProcessData.VirtualMemUsagePercent = lProcessVirtMemUsagePercent
                lProcessData.PageFileUsage = lProcessPageMemUsage
                lProcessData.PageFileUsagePercent = lProcessPageMemUsagePercent
                lProcessData.ProcessName = Monitor.OID
                lProcessData.ProcessRunning = False
                lProcessData.Loss = 100
                lWMIResponseCalc.Stop()
                lProcessData.ResponseTime = lWMIResponseCalc.ElapsedMilliseconds
                SaveWMIPerFormattedProcessData(Monitor, lProcessData)
            End If
        Catch e As Exception
            ' The failure path saves through SaveWMIProcessData, not the formatted save routine,
            ' so the monitor goes through the raw state handling with a not-running sample.
            RaiseEvent WMIProcess(mServer, "PROCESS_ERROR", Monitor, "Error in WMIgetProcessData " & e.Message)
            Dim lProcessData As PelbeVel.WMI_ProcessData = New PelbeVel.WMI_ProcessData
            lProcessData.ProcessRunning = False
            SaveWMIProcessData(Monitor, lProcessData)
            RaiseEvent WMIProcess(mServer, "PROCESS_ERROR", Monitor, "Process Not Running")
        End Try
    End Function
    ''' <summary>
    ''' Counts CIM_DataFile entries under a folder given as a drive plus a path. For example,
    ''' "C:\logs\" splits into drive "C:" and path "\logs\", which is escaped to "\\logs\\". Returns
    ''' the count, or -1 when the collection is Nothing or anything throws.
    ''' </summary>
    Public Function WMIgetFileCount(ByVal Path As String, ByVal includesubdirectories As Boolean) As Integer
        Dim query As ObjectQuery
        Try
            Dim queryCollection As ManagementObjectCollection

            Dim Drive As String
            ' A Path shorter than two characters gives Right a negative length, which throws and
            ' returns -1 through the Catch.
            Drive = Left(Path, 2)
            Path = Right(Path, Path.Length - 2)
            Path = Path.Replace("\", "\\").Replace("'", "\'")
            ' With subdirectories, the path is a LIKE prefix, so "\\logs\\%" also matches files in
            ' "\logs\old\". Without subdirectories, only files whose path equals the folder
            ' exactly are counted.
            If includesubdirectories = True Then
                Dim lstring As String = "select name from cim_datafile where drive ='" & Drive & "' and path like '" & Path & "%'"
                query = New ObjectQuery(lstring)


            Else
                query = New ObjectQuery("select name from cim_datafile where drive ='" & Drive & "' and path ='" & Path & "'")
            End If
            Dim search As New ManagementObjectSearcher(mgmtScope, query)
            queryCollection = search.Get()
            If IsNothing(queryCollection) = False Then
                Return queryCollection.Count
            Else
                Return -1
            End If
        Catch e As Exception
            Console.WriteLine("Error in WMIgetFileCount " & e.Message)
            RaiseEvent WMIError(mServer, "WINDOWS_FILECOUNT_ERROR", Nothing, "Error in WMIgetFileCount " & e.Message)
            Return -1
        Finally
            query = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns how many CIM_DataFile entries have exactly this full name, such as "C:\data\a.txt":
    ''' 1 when the file exists, 0 when it does not, and -1 on a Nothing result or an exception.
    ''' </summary>
    Public Function WMIgetFileExist(ByVal Path As String) As Integer
        Dim query As ObjectQuery
        Try
            Dim queryCollection As ManagementObjectCollection

            Path = Path.Replace("\", "\\").Replace("'", "\'")
            Dim lstring As String = "select * from cim_datafile where name = '" & Path & "'"
            query = New ObjectQuery(lstring)
            Dim search As New ManagementObjectSearcher(mgmtScope, query)
            queryCollection = search.Get()
            If IsNothing(queryCollection) = False Then
                Return queryCollection.Count
            Else
                Return -1
            End If
        Catch e As Exception
            Console.WriteLine("Error in WMIgetFileExist " & e.Message)
            RaiseEvent WMIError(mServer, "WINDOWS_FILEEXIST_ERROR", Nothing, "Error in WMIgetFileExist " & e.Message)
            Return -1
        Finally
            query = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns a LastModified stamp, as the raw string WMI gives, in DataString of an ActionResult.
    ''' With "FOLDER" it looks at the files directly inside the folder and returns the newest stamp;
    ''' "FILE" and any other value look up one file by its full name.
    ''' </summary>
    Public Function WMIgetFileLastModified(ByVal Path As String, ByVal CheckType As String) As PelbeVel.ActionResult
        Dim query As ObjectQuery
        Dim queryCollection As ManagementObjectCollection
        Dim lActionResult As New PelbeVel.ActionResult
        Dim lstring As String
        Dim lDrive As String = ""
        Dim lPath As String = ""
        Try
            If CheckType = "FILE" Then
                lPath = Path.Replace("\", "\\").Replace("'", "\'")
                lstring = "select * from cim_datafile where name = '" & lPath & "'"
            ElseIf CheckType = "FOLDER" Then
                ' For FOLDER, the first two characters are the drive and the rest is the path, the
                ' same split as in WMIgetFileCount; the path is matched with '=', so files in
                ' subfolders are not included.
                lDrive = Path.Substring(0, 2).Replace("'", "\'")
                lPath = Path.Remove(0, 2)
                lPath = lPath.Replace("\", "\\").Replace("'", "\'")
                lstring = "select * from cim_datafile where drive = '" & lDrive & "' and path = '" & lPath & "'"
            Else
                lPath = Path.Replace("\", "\\").Replace("'", "\'")
                lstring = "select * from cim_datafile where name = '" & lPath & "'"
            End If

            query = New ObjectQuery(lstring)
            Dim search As New ManagementObjectSearcher(mgmtScope, query)
            queryCollection = search.Get()
            If IsNothing(queryCollection) = False Then
                If CheckType <> "FOLDER" Then
                    If queryCollection.Count = 1 Then
                        ' A single match adds its stamp to DataString with Status True. Callers
                        ' must still check DataString, because the many-files and empty-folder
                        ' cases also return Status True but add nothing.
                        Dim m As ManagementObject = queryCollection.Cast(Of ManagementObject)().First()
                        Dim lLastModified As String = m("LastModified")
                        lActionResult.Status = True
                        lActionResult.StatusText = ""
                        lActionResult.DataString.Add(lLastModified)
                        Return lActionResult
                    ElseIf queryCollection.Count > 1 Then
                        ' Several matches still report Status True, with the reason only in
                        ' StatusText and nothing added to DataString.
                        lActionResult.Status = True
                        lActionResult.StatusText = "Too many files found"
                        Return lActionResult
                    Else
                        lActionResult.Status = False
                        lActionResult.StatusText = "Could not find file " & Path
                        Return lActionResult
                    End If
                Else
                    If queryCollection.Count > 0 Then
                        ' lLastDate starts at the Date default, so the first parseable stamp
                        ' always replaces it, and '>=' lets a later file with an equal time win.
                        ' For example, files stamped 09:00 and 11:30 yield the 11:30 string in its
                        ' original WMI form.
                        Dim lDate As Date
                        Dim lDatestring As String
                        Dim lLastDate As Date
                        Dim lLastDateString As String
                        For Each m As ManagementObject In queryCollection
                            lDatestring = m("LastModified")
                            lDate = WMIDateStringToDateTime(lDatestring)
                            ' A stamp that WMIDateStringToDateTime turns into the default Date is
                            ' skipped. If none parse, lLastDateString stays Nothing, and Nothing
                            ' is what gets added to DataString.
                            If lDate <> Nothing Then
                                If lDate >= lLastDate Then
                                    lLastDate = lDate
                                    lLastDateString = lDatestring
                                End If
                            End If
                        Next
                        lActionResult.Status = True
                        lActionResult.StatusText = ""
                        lActionResult.DataString.Add(lLastDateString)
                        Return lActionResult
                    Else
                        ' An empty folder is not treated as a failure: the result is Status True,
                        ' with "No files found" as StatusText.
                        lActionResult.Status = True
                        lActionResult.StatusText = "No files found"
                        Return lActionResult
                    End If
                End If
            Else
                ' Only a Nothing collection gives Status False here; an empty result is handled in
                ' the branches above.
                lActionResult.Status = False
                lActionResult.StatusText = "No files found"
                Return lActionResult
            End If
        Catch e As Exception
            Console.WriteLine("Error in WMIgetFileLastModified " & e.Message)
            RaiseEvent WMIError(mServer, "WINDOWS_FILELASTMODIFIED_ERROR", Nothing, "Error in WMIgetFileLastModified " & e.Message)
            ' On an exception, StatusText carries the exception message and DataString stays
            ' empty.
            lActionResult.Status = False
            lActionResult.StatusText = e.Message.ToString
            Return lActionResult
        Finally
            query = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when exactly one Win32_Directory entry has the given name. Zero matches, a
    ''' Nothing result or an exception give False, and an exception is also raised as
    ''' WINDOWS_FOLDEREXIST_ERROR.
    ''' </summary>
    Public Function WMIgetFolderExist(ByVal Path As String) As Boolean
        Dim query As ObjectQuery
        Dim queryCollection As ManagementObjectCollection

        Try

            ' One trailing backslash is removed so that "C:\Temp\" and "C:\Temp" query the same
            ' name; a root such as "C:\" becomes "C:".
            If Path.EndsWith("\") Then
                Path = Path.Remove(Path.Length - 1, 1)
            End If
            Path = Path.Replace("\", "\\").Replace("'", "\'")
            query = New ObjectQuery("select name from win32_directory where name ='" & Path & "'")
            Dim search As New ManagementObjectSearcher(mgmtScope, query)
            queryCollection = search.Get()
            If IsNothing(queryCollection) = False Then
                If queryCollection.Count = 1 Then
                    Return True
                Else
                    Return False
                End If
            End If
            Return False
        Catch e As Exception
            Console.WriteLine("Error in WMIgetFolderExist " & e.Message)
            RaiseEvent WMIError(mServer, "WINDOWS_FOLDEREXIST_ERROR", Nothing, "Error in WMIgetFolderExist " & e.Message)
            Return False
        Finally
            query = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Keeps the per-monitor process state between samples. Monitor.RunFirstTime False means no
    ''' baseline is stored, and Monitor.ProcessMonitorData holds the previous raw counters. A
    ''' running sample with no baseline only stores counters and shows "calculating data". A running
    ''' sample with a baseline computes CPU percent from the deltas. A not-running sample clears the
    ''' baseline, so the next running sample starts over.
    ''' </summary>
    Public Sub SaveWMIProcessData(ByVal Monitor As PelbeVel.SNMPMonitorConfiguration, ByVal ProcessData As PelbeVel.WMI_ProcessData)
        Try
            If IsNothing(ProcessData) = False Then
                Dim lMonitorData As PelbeVel.WMI_ProcessData
                ' The stored object is reused, so the fields set below update the same instance
                ' that Monitor.ProcessMonitorData already points to.
                If IsNothing(Monitor.ProcessMonitorData) = True Then
                    lMonitorData = New PelbeVel.WMI_ProcessData
                Else
                    lMonitorData = Monitor.ProcessMonitorData
                End If
                ' Besides the first run, this branch is also reached after any stopped sample,
                ' because each stopped path sets RunFirstTime back to False.
                If Monitor.RunFirstTime = False Then
                    'First time the service is run or restarted
                    If ProcessData.ProcessRunning = True Then

                        RaiseEvent WMIProcess(Monitor.Device, "PROCESS_STARTED", Monitor, "Procces is Started ")
                        ' Only the counters, timestamp and ID are kept, because a single
                        ' cumulative sample gives no CPU percent; no WriteMonitorData is raised
                        ' until the next sample.
                        lMonitorData.Timestamp_Sys100NS = ProcessData.Timestamp_Sys100NS
                        lMonitorData.CPUTime = ProcessData.CPUTime
                        lMonitorData.ProcessID = ProcessData.ProcessID
                        lMonitorData.RunFirstTime = True
                        Monitor.RunFirstTime = True
                        Monitor.ProcessMonitorData = lMonitorData
                        Monitor.Status = 1
                        Monitor.StatusText = "RUNNING"
                        Monitor.LastTextValue = "Running : calculating data"
                        RaiseEvent UpdateMonitor(Monitor)
                    Else
                        'Process is not running
                        RaiseEvent WMIProcess(Monitor.Device, "PROCESS_NOTRUNNING", Monitor, "Procces is not running ")
                        lMonitorData.Loss = ProcessData.Loss
                        lMonitorData.ProcessRunning = ProcessData.ProcessRunning
                        lMonitorData.RunFirstTime = False
                        Monitor.RunFirstTime = False
                        ' The incoming sample itself replaces the stored data here, so the Loss
                        ' and ProcessRunning copied into lMonitorData just above are not what the
                        ' monitor keeps.
                        Monitor.ProcessMonitorData = ProcessData
                        Monitor.Status = 0
                        Monitor.StatusText = "STOPPED"
                        Monitor.LastTextValue = "Process is stopped"
                        RaiseEvent UpdateMonitor(Monitor)
                        RaiseEvent WriteMonitorData(Monitor)
                    End If
                ElseIf Monitor.RunFirstTime = True Then
                    If ProcessData.ProcessRunning = True Then
                        lMonitorData.RunFirstTime = True
                        Monitor.RunFirstTime = True
                        ' Restart detection runs only when both the new and the stored IDs are
                        ' above zero, so a sample saved without an ID never reports
                        ' PROCESS_RESTARTED.
                        If ProcessData.ProcessID > 0 And lMonitorData.ProcessID > 0 Then
                            If ProcessData.ProcessID <> lMonitorData.ProcessID Then
                                RaiseEvent WMIProcess(Monitor.Device, "PROCESS_RESTARTED", Monitor, "Process has been restarted : " & ProcessData.ProcessName)
                                lMonitorData.ProcessID = ProcessData.ProcessID
                            Else
                                RaiseEvent WMIProcess(Monitor.Device, "PROCESS_RUNNING", Monitor, "Process is running : " & ProcessData.ProcessName)
                            End If
                        End If
                        ' CPU percent is the change in processor time over the change in the 100
                        ' ns timestamp; for example, a counter going from 1,000,000 to 3,000,000
                        ' while the timestamp advances 10,000,000 gives 20. If the timestamp has
                        ' not moved, the division gives Infinity or NaN, CInt throws, and the
                        ' Catch reports PROCESS_ERROR after RunFirstTime has already been set to
                        ' True.
                        lMonitorData.CPUPercent = CInt((ProcessData.CPUTime - lMonitorData.CPUTime) / (ProcessData.Timestamp_Sys100NS - lMonitorData.Timestamp_Sys100NS) * 100)
                        ' A counter lower than the stored one, as after a restart under the same
                        ' name, gives a negative result, which is clamped to 0.
                        If lMonitorData.CPUPercent < 0 Then lMonitorData.CPUPercent = 0
                        lMonitorData.MemUsage = ProcessData.MemUsage
                        lMonitorData.MemUsagePercent = ProcessData.MemUsagePercent
                        lMonitorData.PageFileUsage = ProcessData.PageFileUsage
                        lMonitorData.PageFileUsagePercent = ProcessData.PageFileUsagePercent
                        lMonitorData.VirtualMemUsage = ProcessData.VirtualMemUsage
                        lMonitorData.VirtualMemUsagePercent = ProcessData.VirtualMemUsagePercent
                        lMonitorData.ResponseTime = ProcessData.ResponseTime
                        ' The current counters become the baseline for the next sample's delta.
                        lMonitorData.CPUTime = ProcessData.CPUTime
                        lMonitorData.Timestamp_Sys100NS = ProcessData.Timestamp_Sys100NS
                        lMonitorData.Loss = ProcessData.Loss
                        Monitor.ProcessMonitorData = lMonitorData
                        Monitor.Status = 1
                        Monitor.StatusText = "RUNNING"
                        Monitor.LastTextValue = "Running - [CPU : " & Monitor.ProcessMonitorData.CPUPercent & "%] [Mem : " & Monitor.ProcessMonitorData.MemUsagePercent & "%] [PageFile : " & Monitor.ProcessMonitorData.PageFileUsagePercent & "%]"
                        RaiseEvent UpdateMonitor(Monitor)
                        RaiseEvent WriteMonitorData(Monitor)
                    Else
                        'Process was Running on the last retrival
                        RaiseEvent WMIProcess(Monitor.Device, "PROCESS_STOPPED", Monitor, "Procces is stopped running : " & ProcessData.ProcessName)
                        lMonitorData.RunFirstTime = False
                        Monitor.RunFirstTime = False
                        ' The earlier CPU and memory figures are left in place and only
                        ' ResponseTime and Loss change, so the stored data shows the last running
                        ' values alongside the new Loss.
                        lMonitorData.ResponseTime = ProcessData.ResponseTime
                        lMonitorData.Loss = ProcessData.Loss
                        Monitor.ProcessMonitorData = lMonitorData
                        Monitor.Status = 0
                        Monitor.StatusText = "STOPPED"
                        Monitor.LastTextValue = "Process Stopped"
                        RaiseEvent UpdateMonitor(Monitor)
                        RaiseEvent WriteMonitorData(Monitor)
                    End If
                End If
            Else
                Dim lMonitorData As PelbeVel.WMI_ProcessData = New PelbeVel.WMI_ProcessData
                lMonitorData.Loss = ProcessData.Loss
                lMonitorData.ProcessRunning = ProcessData.ProcessRunning
                lMonitorData.RunFirstTime = False
                Monitor.RunFirstTime = False
                Monitor.ProcessMonitorData = lMonitorData
                Monitor.Status = 0
                Monitor.StatusText = "STOPPED"
                Monitor.LastTextValue = "Process Stopped"
                RaiseEvent UpdateMonitor(Monitor)
                RaiseEvent WriteMonitorData(Monitor)
            End If
        Catch e As Exception
            ' This error is raised with mServer rather than Monitor.Device, unlike the other
            ' events in this method.
            RaiseEvent WMIProcess(mServer, "PROCESS_ERROR", Monitor, "Error in SaveWMIProcessData " & e.Message)
        End Try
    End Sub

End Class
