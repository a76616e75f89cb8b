' Runs the server's recurring jobs. Each schedule is a Scheduler object held in ScheduleList under
' its ID, and its ScheduleSettings are held in ScheduleSettingsList and saved as XML in
' schedules.xml under AppPath. StartScheduler must run first: it attaches the DebugError log
' handler, registers a built-in daily statistics reset, then loads the XML and starts every saved
' schedule whose status is not Notstarted. Every Scheduler raises ScheduleEvent into
' Scheduler_Event, which picks a job by action: clearing statistics, saving host settings, running
' reports prepared by InitSchReport, entering maintenance mode, rebooting devices, building
' service baselines or starting network scans. Add, Update, Stop and Delete keep the two
' collections in step and rewrite the XML afterwards.
Imports PelbeVel
Imports FGLogging.FGLogging
Imports NSSnmpInfo
Imports NSSnmpInfo.nsSnmpClass
Imports System.Xml.Serialization
Imports System.IO
Imports System.ServiceProcess
Imports NSMSTeams
Imports System.Runtime.Remoting.Messaging
Imports FGAlerter
Imports System.Reflection
Imports FGSchedule
Imports FGServerCom
Imports nsvmware
Imports System.Security.Cryptography
Imports System.Management
Imports System.Management.Automation
Imports System.Management.Instrumentation
Imports System.Threading.Timer

Module mdScheduler
    ''' <summary>
    ''' Running Scheduler objects keyed by the ID string that AddSchedule returns. Values are
    ''' untyped, so calls such as startscheduler, stopscheduler and Runnow on them are late-bound.
    ''' Hashtable.Add throws on a duplicate key, and every path that registers a Scheduler relies on
    ''' its own Try block to catch that.
    ''' </summary>
    Public ScheduleList As New Hashtable
    ''' <summary>
    ''' Stored definitions of user schedules, and the collection written to and read from
    ''' schedules.xml. The built-in midnight statistics schedule is never added here, so it is never
    ''' saved. LoadScheduleSettingsFromDisk replaces this instance as a whole.
    ''' </summary>
    Public ScheduleSettingsList As New ScheduleSettingsCollection
    ''' <summary>
    ''' Holds the result of the latest StartScheduler call made by AddScheduleToServer,
    ''' StartSchedule or LoadScheduleSettingsFromDisk. Each start overwrites it, so it only reflects
    ''' the last schedule started.
    ''' </summary>
    Public ScheduleStatus As String
    ''' <summary>
    ''' All logging in this module goes through this event. RaiseEvent with no handler attached does
    ''' nothing, so messages raised before StartScheduler has added its handler are lost.
    ''' </summary>
    Private Event DebugError(ByVal SubRoutine As String, ByVal ErrorMessage As String)

    ''' <summary>
    ''' The order of steps matters. The log handler is attached first, then the built-in schedule is
    ''' registered, and only then are saved schedules loaded. All of this sits in one Try block, so
    ''' a failure while registering the built-in schedule also skips loading the file.
    ''' </summary>
    Public Sub StartScheduler()
        Try
            ' Each call attaches one more handler. Call this method once so that each message is
            ' logged once.
            AddHandler DebugError, AddressOf ServerDBLogErrorHandler.ServerDBLog_ErrorHandler

            'run 00:00 clear statistics
            Dim SchedulerMainservice As New Scheduler
            ' Carries the built-in statistics reset. It goes into ScheduleList but not into
            ' ScheduleSettingsList, so it is rebuilt on every start and never read from
            ' schedules.xml.
            Dim Scheduler1 As New Scheduler
            AddHandler Scheduler1.ScheduleEvent, AddressOf Scheduler_Event
            AddHandler Scheduler1.ScheduleError, AddressOf Scheduler_Error

            ' Midnight of today, built from the date parts with the time forced to zero. A start
            ' at 14:30 gives 00:00:00 of that same day, matching the description below.
            Dim Sysdatetimenow As DateTime = New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day, 0, 0, 0)

            Dim CallSchedulerSettings1 As New ScheduleSettings
            CallSchedulerSettings1.Description = "Clear Statistics at 00:00:00"
            ' Scheduler_Event handles this action by clearing the statistics of every host, then
            ' the global statistics, then the syslog byte and message counters.
            CallSchedulerSettings1.Action = ScheduleActions.clearallstatistics
            CallSchedulerSettings1.EndDateTime = Nothing
            CallSchedulerSettings1.Every = 1
            CallSchedulerSettings1.Interval = ScheduleInterval.Daily
            CallSchedulerSettings1.ScheduleDatetimeType = ScheduleDateTimeType.ByDateTime
            CallSchedulerSettings1.StartdateTime = Sysdatetimenow


            Dim ScheduleID As String
            ScheduleID = Scheduler1.AddSchedule(CallSchedulerSettings1)
            Scheduler1.StartScheduler()
            ' Scheduler_Event looks schedules up in ScheduleList by the SchedulerID it receives,
            ' so this key must be the ID the Scheduler raises its events with.
            ScheduleList.Add(ScheduleID, Scheduler1)

            ' A missing file is only logged. It leaves ScheduleSettingsList as it was and is not
            ' treated as an exception.
            If File.Exists(mdSyslogfilesfolders.AppPath & "\schedules.xml") Then
                LoadScheduleSettingsFromDisk(mdSyslogfilesfolders.AppPath & "\schedules.xml")
            Else
                ServerDBlog.SendErrorMessage("Scheduler - StartScheduler", "No Schedules.xml file found")
            End If

        Catch ex As Exception
            ServerDBlog.SendErrorMessage("Scheduler - StartScheduler", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Registers a new user schedule and returns True on success. On any exception it logs through
    ''' DebugError and returns the default False. By that point the settings may already be in
    ''' ScheduleSettingsList without a running Scheduler or a saved file.
    ''' </summary>
    Public Function AddScheduleToServer(ByVal Schsettings As ScheduleSettings) As Boolean
        Try
            Dim Schedulerservice As New Scheduler
            ' Unlike LoadScheduleSettingsFromDisk, no ScheduleUpdate handler is attached here, so
            ' updates from this Scheduler do not reach Scheduler_Update.
            AddHandler Schedulerservice.ScheduleEvent, AddressOf Scheduler_Event
            AddHandler Schedulerservice.ScheduleError, AddressOf Scheduler_Error

            ' The new Scheduler's own ID is copied into the settings before they are stored and
            ' before AddSchedule runs. Scheduler_Event later finds the Scheduler by
            ' ScheduleSettingsID, and StartSchedule and DeleteSchedule use one string for both
            ' collections.
            Schsettings.ScheduleSettingsID = Schedulerservice.ScheduleID
            ScheduleSettingsList.Add(Schsettings)

            Dim ScheduleID As String = Schedulerservice.AddSchedule(Schsettings)
            ScheduleStatus = Schedulerservice.StartScheduler
            ' If ScheduleID is already present, Add throws. Control goes to the Catch below, and
            ' the settings stay in ScheduleSettingsList without being written to disk.
            ScheduleList.Add(ScheduleID, Schedulerservice)

            ' Rewrites the whole schedules.xml from ScheduleSettingsList. The forward slash used
            ' here and the backslash used elsewhere name the same file on Windows.
            SaveScheduleSettingsToDisk(mdSyslogfilesfolders.AppPath & "/schedules.xml", ScheduleSettingsList)
            Return True
        Catch ex As Exception
            RaiseEvent DebugError("Scheduler - AddSchedule", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Handler for the ScheduleEvent of every Scheduler. Action selects the job. For report,
    ''' maintenance, reboot, baseline and scan actions, the job's parameters come from
    ''' ScheduleData(0) of the settings owned by the Scheduler stored under SchedulerID. Actions not
    ''' listed do nothing. Exceptions outside the inner Try blocks reach the final Catch and are
    ''' discarded without a log line.
    ''' </summary>
    Public Sub Scheduler_Event(ByVal SchedulerID As String, ByVal datenow As Date, ByVal lastdate As Date, ByVal Description As String, ByVal Action As PelbeVel.ScheduleActions)
        ' Every firing is logged first, whatever the action, with both dates in long date form.
        RaiseEvent DebugError("Scheduler_Event", "Schedule Happened " & datenow.ToLongDateString & " Lasttime was at " & lastdate.ToLongDateString & " Description " & Description & " Action " & Action.ToString)
        ' Reused as the loop variable of both host loops. Enumerating mHostObject yields
        ' DictionaryEntry items.
        Dim NCTEntry As New DictionaryEntry
        Try
            Select Case Action
                Case PelbeVel.ScheduleActions.saveallsettings
                    RaiseEvent DebugError("Scheduler ", "SaveAllSettings Startet ")
                    Try
                        ' Each entry is looked up again by its Value's ipaddress, so the table
                        ' must be keyed by that address. The Try wraps the whole loop, so one host
                        ' that throws stops saving for every host after it.
                        For Each NCTEntry In mHostObject
                            mHostObject(NCTEntry.Value.ipaddress).saveeventconfiguration()
                        Next

                    Catch ex As Exception
                        RaiseEvent DebugError("Scheduler ", "SaveAllSettings Failed " & ex.Message)
                    End Try

                Case PelbeVel.ScheduleActions.GETPUBLICSERVERINFO
                    Try

                        Dim sIPAddress As String
                        sIPAddress = dnsClass.GetIPAddress
                    Catch ex As Exception

                    End Try
                Case PelbeVel.ScheduleActions.clearallstatistics
                    RaiseEvent DebugError("Scheduler ", "ClearAllStatistics Startet ")
                    Try


                        ' Host counters are cleared first, then the global statistics, then the
                        ' syslog server totals. All three steps share one Try, so a host that
                        ' throws also skips the global resets.
                        For Each NCTEntry In mHostObject
                            mHostObject(NCTEntry.Value.ipaddress).clearallstatistics()
                        Next

                        mStatistics.ClearAllStatistics()

                        'clear all counters for the ncts
                        AsyncSyslogServer.TotalByteCounts = 0
                        ' These shared syslog totals are zeroed here and nowhere else in this
                        ' module.
                        AsyncSyslogServer.TotalSyslogCounts = 0
                    Catch ex As Exception
                        RaiseEvent DebugError("Scheduler ", "ClearAllStatistics Failed " & ex.Message)
                    End Try

                ' Logs a start line, success or failure, and the duration. The Boolean from
                ' UpdateDServerStatistics only selects which message is logged.
                Case PelbeVel.ScheduleActions.getstatistics
                    Try
                        ' Start time for the duration in the log lines below. DateDiff with
                        ' DateInterval.Second gives whole seconds, so a run from 10:00:00 to
                        ' 10:00:07 logs 7.
                        Dim Start As Date = Date.Now

                        RaiseEvent DebugError("Scheduler ", "Update Server Statistics Startet ")
                        Try


                            If ServerDBlog.UpdateDServerStatistics Then
                                RaiseEvent DebugError("Scheduler ", "Update Server Statistics Success ")
                            Else
                                RaiseEvent DebugError("Scheduler ", "Update Server Statistics Failed ")
                            End If
                        Catch ex As Exception
                            ' On failure the duration is logged here. Execution then continues
                            ' past the inner Catch, so the Ended line below is logged as well.
                            Dim diff As Long = DateDiff(DateInterval.Second, Start, Date.Now)
                            RaiseEvent DebugError("Scheduler ", "Update Server Statistics Failed , took " & diff.ToString & " Seconds " & ex.Message)
                        End Try
                        Dim totalSeconds As Long = DateDiff(DateInterval.Second, Start, Date.Now)
                        RaiseEvent DebugError("Scheduler ", "Update Server Statistics Ended, took " & totalSeconds.ToString & " Seconds")
                    Catch ex As Exception
                        RaiseEvent DebugError("Scheduler_Event - Getstatistics", ex.Message)
                    End Try
                Case PelbeVel.ScheduleActions.CHECKSPACE
                    Try
                        Dim Start As Date = Date.Now

                        RaiseEvent DebugError("Scheduler ", "CheckSpace Startet ")

                        ' A False result from checkspace is logged but does not stop the Ended
                        ' line that follows.
                        If Not checkspace(3500) Then RaiseEvent DebugError("Scheduler_Event ", "Error when checking for space")
                        Dim diff As Long = DateDiff(DateInterval.Second, Start, Date.Now)
                        RaiseEvent DebugError("Scheduler ", "CheckSpace Ended, took " & diff.ToString & " Seconds")
                    Catch ex As Exception
                        RaiseEvent DebugError("Scheduler_Event - Checkspace", ex.Message)
                    End Try
                ' Runs one report. The ReportData gets a fresh time window, the cached internal
                ' net ranges and the NOCOUNT marker. InitSchReport then fills its SQL placeholders
                ' and getRemoteDatasetReport runs it. The outcome is only logged, and afterwards
                ' the settings are written back to schedules.xml.
                Case PelbeVel.ScheduleActions.InstantReport
                    Try
                        Dim Schedulerservice As Scheduler
                        ' ScheduleList values are untyped, so this assignment converts late-bound.
                        ' A missing ID gives Nothing, and the next line then throws into the
                        ' Catch.
                        Schedulerservice = ScheduleList.Item(SchedulerID)
                        RaiseEvent DebugError("Scheduler_Event - Instant Report Successful", "Action Started " & Schedulerservice.Description)
                        Dim ScheduleSettings As New ScheduleSettings
                        If Not IsNothing(Schedulerservice.ScheduleSettings) Then
                            ScheduleSettings = Schedulerservice.ScheduleSettings
                            ' The report definition comes from ScheduleData(0) only. Later entries
                            ' are not used by this case.
                            Dim ReportObject As ReportData = ScheduleSettings.ScheduleData(0)
                            Dim Createtime As New ReportTime
                            ' Date.MinValue is passed as the reference time. The returned
                            ' ReportTime supplies TimeFrom and TimeTo for the SQL placeholders and
                            ' text forms for the display fields.
                            Createtime = mdSyslogFunctions.SetPredefinedReportTime(ReportObject.PredefinedTime, Date.MinValue)
                            ReportObject.InternalIPnetRanges = mdChartCache.NetRanges.IPnetRanges
                            ReportObject.SQLToTime = Createtime.TimeTo
                            ReportObject.SQLFromTime = Createtime.TimeFrom
                            ReportObject.FromDateTime = Createtime.TimeFromText
                            ReportObject.ToDateTime = Createtime.TimeToText
                            ' InitSchReport forces NOCOUNT as well, so the count query passed to
                            ' the remote call is NOCOUNT either way.
                            ReportObject.SQLCountQuery = "NOCOUNT"
                            ' InitSchReport edits ReportObject in place, so its return value is
                            ' not kept. It must run after the times are set, because it copies
                            ' SQLFromTime and SQLToTime into the query text.
                            mdScheduler.InitSchReport(ReportObject)
                            Dim Report As New DataSetData

                            ' Every argument comes from the object InitSchReport just rewrote, and
                            ' that object is passed as well.
                            Report = mdRemoteReportCreator.getRemoteDatasetReport(ReportObject.SQLQuery, ReportObject.SQLPage, ReportObject.SQLPageSize, ReportObject.SQLCountQuery, "", ReportObject.SQLCreateQuery, ReportObject)
                            If Not IsNothing(Report) Then
                                If Report.Status Then
                                    RaiseEvent DebugError("Scheduler_Event - Instant Report Successful", "Data Returned " & Report.StatusText)
                                Else
                                    RaiseEvent DebugError("Scheduler_Event - Instant Report Failed", "No data returned " & Report.StatusText)
                                End If
                            Else
                                RaiseEvent DebugError("Scheduler_Event - Instant Report Failed", "No data returned")
                            End If

                            'here change, xml, copy report insert into xml
                            Schedulerservice = ScheduleList.Item(ScheduleSettings.ScheduleSettingsID)
                            ScheduleSettings = Schedulerservice.ScheduleSettings

                            ' When any entry is a ReportData, the data of the first entry is set
                            ' to Nothing before the save, so the XML written next does not carry
                            ' that field's contents.
                            If ScheduleSettings.ScheduleData.Count > 0 Then
                                For i As Integer = 0 To ScheduleSettings.ScheduleData.Count - 1
                                    If ScheduleSettings.ScheduleData(i).GetType Is GetType(ReportData) Then
                                        ScheduleSettings.ScheduleData(0).data = Nothing
                                    End If
                                Next
                            End If

                            ScheduleSettingsList.Save(ScheduleSettings)
                            ' The whole collection is rewritten, not only this schedule.
                            SaveScheduleSettingsToDisk(String.Concat(mdSyslogfilesfolders.AppPath, "\schedules.xml"), ScheduleSettingsList)

                            RaiseEvent DebugError("Scheduler_Event - Instant Report Successful", "Action Stopped " & Schedulerservice.Description)
                        End If
                    Catch ex As Exception
                        RaiseEvent DebugError("Scheduler_Event - Instant Report", ex.Message)
                    End Try

                ' Applies the same preparation as InstantReport to every ReportData in the
                ' header's ReportCollection, then sends them all to GetRemoteDataSetReports in one
                ' call. The returned header is only checked for Nothing.
                Case PelbeVel.ScheduleActions.ReportCollection
                    Try
                        Dim Schedulerservice As Scheduler
                        Schedulerservice = ScheduleList.Item(SchedulerID)
                        Dim ScheduleSettings As New ScheduleSettings

                        If Not IsNothing(Schedulerservice.ScheduleSettings) Then
                            ScheduleSettings = Schedulerservice.ScheduleSettings
                            ' ScheduleData(0) is converted to the header type. If it holds another
                            ' type, the conversion throws and the Catch logs it.
                            Dim Reportcollectionheader As ReportDataCollectionHeader = ScheduleSettings.ScheduleData(0)

                            ' With an empty ReportCollection the loop body never runs, and the
                            ' empty header is still sent.
                            For i As Integer = 0 To Reportcollectionheader.ReportCollection.Count - 1
                                Dim Createtime As New ReportTime
                                Createtime = mdSyslogFunctions.SetPredefinedReportTime(Reportcollectionheader.ReportCollection(i).PredefinedTime, Date.MinValue)
                                Reportcollectionheader.ReportCollection(i).InternalIPnetRanges = mdChartCache.NetRanges.IPnetRanges
                                Reportcollectionheader.ReportCollection(i).SQLToTime = Createtime.TimeTo
                                Reportcollectionheader.ReportCollection(i).SQLFromTime = Createtime.TimeFrom
                                Reportcollectionheader.ReportCollection(i).FromDateTime = Createtime.TimeFromText
                                Reportcollectionheader.ReportCollection(i).ToDateTime = Createtime.TimeToText
                                Reportcollectionheader.ReportCollection(i).SQLCountQuery = "NOCOUNT"
                                mdScheduler.InitSchReport(Reportcollectionheader.ReportCollection(i))
                            Next
                            Dim Returnreportcollectionheader As New ReportDataCollectionHeader
                            Returnreportcollectionheader = mdRemoteReportCreator.GetRemoteDataSetReports(Reportcollectionheader)
                            If Not IsNothing(Returnreportcollectionheader) Then
                                RaiseEvent DebugError("Scheduler_Event - Instant Collection Report Successful", "Data Returned ")
                            Else
                                RaiseEvent DebugError("Scheduler_Event - Instant Collection Report Failed", "No data returned")
                            End If


                            Schedulerservice = ScheduleList.Item(ScheduleSettings.ScheduleSettingsID)
                            ScheduleSettings = Schedulerservice.ScheduleSettings

                            If ScheduleSettings.ScheduleData.Count > 0 Then
                                For i As Integer = 0 To ScheduleSettings.ScheduleData.Count - 1
                                    If ScheduleSettings.ScheduleData(i).GetType Is GetType(ReportData) Then
                                        ScheduleSettings.ScheduleData(0).data = Nothing
                                    End If
                                Next
                            End If

                            ScheduleSettingsList.Save(ScheduleSettings)
                            SaveScheduleSettingsToDisk(String.Concat(mdSyslogfilesfolders.AppPath, "\schedules.xml"), ScheduleSettingsList)
                        End If
                    Catch ex As Exception
                        RaiseEvent DebugError("Scheduler_Event - ReportCollection", ex.Message)
                    End Try
                ' This case and the ones after it have no inner Try. A failed conversion or lookup
                ' ends in the outer Catch, and nothing is logged. The result of
                ' ScheduleMaintenanceMode only selects the log message.
                Case PelbeVel.ScheduleActions.MaintenanceMode
                    Dim Schedulerservice As Scheduler = ScheduleList.Item(SchedulerID)
                    If Not IsNothing(Schedulerservice.ScheduleSettings) Then
                        Dim ScheduleSettings As ScheduleSettings = Schedulerservice.ScheduleSettings

                        If Not IsNothing(ScheduleSettings.ScheduleData) Then
                            If ScheduleSettings.ScheduleData.Count > 0 Then
                                ' CType throws, rather than returning Nothing, when
                                ' ScheduleData(0) holds another type. The Nothing check below only
                                ' covers an empty slot.
                                Dim MaintenanceModeSettings As MaintenanceModeSettings = CType(ScheduleSettings.ScheduleData(0), MaintenanceModeSettings)

                                If Not IsNothing(MaintenanceModeSettings) Then
                                    If ScheduleMaintenanceMode(MaintenanceModeSettings) Then
                                        RaiseEvent DebugError("Scheduler_Event - Maintenance Mode", "Success")
                                    Else
                                        RaiseEvent DebugError("Scheduler_Event - Maintenance Mode", "Failed to Devices in Maintenance Mode")
                                    End If
                                End If
                            End If
                        End If
                    End If

                ' Builds one baseline for each WINDOWSAGENT device, whether named directly or
                ' through a device group. Other device types, and IDs that resolve to no device,
                ' are skipped. A device listed both directly and in a group is added twice.
                Case PelbeVel.ScheduleActions.ServicesBaseline
                    Dim Schedulerservice As Scheduler = ScheduleList.Item(SchedulerID)

                    If Not IsNothing(Schedulerservice.ScheduleSettings) Then
                        Dim ScheduleSettings As ScheduleSettings = Schedulerservice.ScheduleSettings
                        If Not IsNothing(ScheduleSettings.ScheduleData) Then
                            If ScheduleSettings.ScheduleData.Count > 0 Then
                                Dim Settings As SchWindowsServicesBaselineSettings = CType(ScheduleSettings.ScheduleData(0), SchWindowsServicesBaselineSettings)
                                If Not IsNothing(Settings) Then
                                    Dim Baselines As New List(Of WindowsServicesBaseline)
                                    ' Devices and DeviceGroups are each optional, and a list that
                                    ' is Nothing is skipped.
                                    If Not IsNothing(Settings.Devices) Then
                                        For Each DeviceID As String In Settings.Devices
                                            Dim Device As DeviceSettings = getDeviceSettingsByDeviceID(DeviceID)
                                            If Not IsNothing(Device) Then
                                                ' DeviceType is a string, so it is compared with the
                                                ' name of the enum member.
                                                If Device.DeviceType = PelbeVel.Devicetype.WINDOWSAGENT.ToString Then
                                                    Dim Baseline As WindowsServicesBaseline = WindowsServicesBaselineModule.CreateWindowsServicesBaselineByDeviceSettings(Device)
                                                    If Not IsNothing(Baseline) Then Baselines.Add(Baseline)
                                                End If
                                            End If
                                        Next
                                    End If
                                    If Not IsNothing(Settings.DeviceGroups) Then
                                        For Each DeviceGroupID As Integer In Settings.DeviceGroups
                                            Dim Devices As List(Of DeviceSettings) = getDeviceSettingsByDeviceGroup(DeviceGroupID)
                                            For Each GroupDevice As DeviceSettings In Devices.ToList
                                                If GroupDevice.DeviceType = PelbeVel.Devicetype.WINDOWSAGENT.ToString Then
                                                    Dim GroupBaseline As WindowsServicesBaseline = WindowsServicesBaselineModule.CreateWindowsServicesBaselineByDeviceSettings(GroupDevice)
                                                    If Not IsNothing(GroupBaseline) Then Baselines.Add(GroupBaseline)
                                                End If
                                            Next
                                        Next
                                    End If
                                End If
                            End If
                        End If
                    End If
                ' Only a DiscoverySettings object in ScheduleData(0) starts a scan. FinishedScan
                ' goes to saveNetworkScannerDeviceCollection, and the scanner is removed from
                ' NetworkScannerList by its ScanGUID.
                Case PelbeVel.ScheduleActions.NetworkScanning
                    Dim Schedulerservice As Scheduler = ScheduleList.Item(SchedulerID)

                    If Not IsNothing(Schedulerservice.ScheduleSettings) Then
                        Dim ScheduleSettings As ScheduleSettings = Schedulerservice.ScheduleSettings
                        If Not IsNothing(ScheduleSettings.ScheduleData) Then
                            If TypeOf ScheduleSettings.ScheduleData(0) Is DiscoverySettings Then
                                Dim Settings As DiscoverySettings = CType(ScheduleSettings.ScheduleData(0), DiscoverySettings)
                                If Not IsNothing(Settings) Then
                                    Dim netScanner As New netScannerClass
                                    netScanner.ScanSettings = Settings

                                    AddHandler netScanner.FinishedScan, AddressOf saveNetworkScannerDeviceCollection

                                    ' The scanner is kept in NetworkScannerList while it scans, so
                                    ' it counts as active until Scan has saved its results.
                                    SyncLock mdDefaults.NetworkScannerList
                                        mdDefaults.NetworkScannerList.Add(netScanner)
                                    End SyncLock

                                    netScanner.Scan()
                                    removeNetworkScannerFromList(netScanner.ScanGUID)
                                End If
                            End If
                        End If
                    End If
                ' ScheduleData(0) is converted implicitly to RebootDeviceMaintenanceModeSettings
                ' and throws on another type. ScheduleRebootDevice returns False when any reboot
                ' call fails, which selects the second log message.
                Case PelbeVel.ScheduleActions.RebootDevice
                    Dim Schedulerservice As Scheduler = ScheduleList.Item(SchedulerID)

                    If Not IsNothing(Schedulerservice.ScheduleSettings) Then
                        Dim ScheduleSettings As ScheduleSettings = Schedulerservice.ScheduleSettings
                        If Not IsNothing(ScheduleSettings.ScheduleData) Then
                            If ScheduleSettings.ScheduleData.Count > 0 Then
                                Dim Settings As RebootDeviceMaintenanceModeSettings = ScheduleSettings.ScheduleData(0)
                                If Not IsNothing(Settings) Then
                                    If ScheduleRebootDevice(Settings) Then
                                        RaiseEvent DebugError("Scheduler_Event - Reboot Devicve", "Success")
                                    Else
                                        RaiseEvent DebugError("Scheduler_Event - Reboot Device", "Failed to Reboot Devices")
                                    End If
                                End If
                            End If
                        End If
                    End If
            End Select
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Turns a ReportData's SQL templates into runnable text by replacing placeholders in SQLQuery
    ''' and SQLCreateQuery. It writes the results back into the same object and returns that object.
    ''' As a side effect it reloads mdChartCache.NetRanges from the database. On any exception it
    ''' returns Nothing, and the object may already hold the restored query.
    ''' </summary>
    Public Function InitSchReport(ByVal realtimereportdata As ReportData) As ReportData
        Try
            ' The first call copies the template into SQLQueryBackup, and later calls copy it back
            ' into SQLQuery. SQLQuery is overwritten with replaced text at the end, so without
            ' this restore a second run would find no placeholders and keep the first run's times.
            ' VB string comparison treats Nothing as empty, so the = test does not throw.
            If IsNothing(realtimereportdata.SQLQueryBackup) Or realtimereportdata.SQLQueryBackup = "" Then
                'no backup made, save backup
                realtimereportdata.SQLQueryBackup = realtimereportdata.SQLQuery
            ElseIf Not (realtimereportdata.SQLQueryBackup = "") Then
                'backup made, set query back to backup
                realtimereportdata.SQLQuery = realtimereportdata.SQLQueryBackup
            End If

            Dim SQL As String = realtimereportdata.SQLQuery
            ' SQLCreateQuery only gets the time, internal-net and device placeholders. It does not
            ' get the monitor-list, device-group, SNMP or predefined-time ones.
            Dim SQLFromTo As String = realtimereportdata.SQLCreateQuery
            Dim SQLCount As String = realtimereportdata.SQLCountQuery
            Dim ReportData As New DataSetData

            ' Replaces the shared cache on every call. If the database call throws, the method
            ' returns Nothing.
            mdChartCache.NetRanges = ServerDBlog.GetAllIPNetRanges

            SQL = Replace(SQL, "<VIEWSQLFROMTIME>", realtimereportdata.SQLFromTime)
            SQL = Replace(SQL, "<VIEWSQLTOTIME>", realtimereportdata.SQLToTime)
            ' The three predefined-time placeholders take numbers that helpers in
            ' mdSyslogFunctions derive from PredefinedTime.
            SQL = Replace(SQL, "<PREDEFINEDREPORTTIMEASSECONDS>", mdSyslogFunctions.setPredefinedReportTimeAsSeconds(realtimereportdata.PredefinedTime).ToString)
            SQL = Replace(SQL, "<PREDEFINEDREPORTTIMEASMILLISECONDS>", mdSyslogFunctions.setPredefinedReportTimeAsMilliSeconds(realtimereportdata.PredefinedTime).ToString)
            SQL = Replace(SQL, "<PREDEFINEDREPORTTIMEASSYSTEMUPTIME>", mdSyslogFunctions.setPredefinedReportTimeAsSystemUptime(realtimereportdata.PredefinedTime).ToString)

            SQLFromTo = Replace(SQLFromTo, "<VIEWSQLFROMTIME>", realtimereportdata.SQLFromTime)
            SQLFromTo = Replace(SQLFromTo, "<VIEWSQLTOTIME>", realtimereportdata.SQLToTime)
            Dim SrcInternalipnet As String = ""
            Dim NotSrcInternalipnet As String = ""
            Dim DestInternalipnet As String = ""
            Dim NotDestInternalipnet As String = ""
            Dim InternalipportID As String = realtimereportdata.SNMPInterface
            ' Never assigned anything else, so <SNMPINTERFACETRAFFICDEVICE> is always replaced
            ' with an empty string.
            Dim InternalipportTrafficDevice As String = ""
            ' Each of the four internal-net placeholders found in SQL gets its clause; those not
            ' found are later replaced with empty strings. SQLFromTo gets the same clause, but only
            ' if SQL contains the placeholder.
            If mdChartCache.NetRanges.IPnetRanges.Count > 0 Then
                ' With one range each clause is a bare condition. If INET_ATON gives 100 and 200
                ' for the range ends, the source clause is "and srcip between 100 and 200".
                If mdChartCache.NetRanges.IPnetRanges.Count = 1 Then
                    'if only one netrange else union more than one netrange
                    If InStr(SQL, "<NOTSRCIPINTERNALIPNET>") > 0 Then
                        NotSrcInternalipnet = "and srcip not between " & INET_ATON(mdChartCache.NetRanges.IPnetRanges(0).ipnetstart) & " and " & INET_ATON(mdChartCache.NetRanges.IPnetRanges(0).ipnetend)
                    End If
                    If InStr(SQL, "<SRCIPINTERNALIPNET>") > 0 Then
                        SrcInternalipnet = "and srcip between " & INET_ATON(mdChartCache.NetRanges.IPnetRanges(0).ipnetstart) & " and " & INET_ATON(mdChartCache.NetRanges.IPnetRanges(0).ipnetend)
                    End If
                    If InStr(SQL, "<NOTDSTIPINTERNALIPNET>") > 0 Then
                        NotDestInternalipnet = "and dstip not between " & INET_ATON(mdChartCache.NetRanges.IPnetRanges(0).ipnetstart) & " and " & INET_ATON(mdChartCache.NetRanges.IPnetRanges(0).ipnetend)
                    End If
                    If InStr(SQL, "<DSTIPINTERNALIPNET>") > 0 Then
                        DestInternalipnet = "and dstip between " & INET_ATON(mdChartCache.NetRanges.IPnetRanges(0).ipnetstart) & " and " & INET_ATON(mdChartCache.NetRanges.IPnetRanges(0).ipnetend)
                    End If
                ElseIf mdChartCache.NetRanges.IPnetRanges.Count > 1 Then
                    'here must be an union of more than one netranges
                    Dim Netrange As New ReportInternIPData
                    ' Shared index for the four loops. Each loop closes its parenthesis and exits
                    ' on the last range.
                    Dim invValue As Integer = 0
                    If InStr(SQL, "<NOTSRCIPINTERNALIPNET>") > 0 Then
                        NotSrcInternalipnet = "and ("
                        For invValue = 0 To mdChartCache.NetRanges.IPnetRanges.Count - 1
                            Netrange = mdChartCache.NetRanges.IPnetRanges(invValue)
                            NotSrcInternalipnet = NotSrcInternalipnet & "srcip not between " & INET_ATON(Netrange.IPnetStart) & " and " & INET_ATON(Netrange.IPnetEnd)
                            If invValue = mdChartCache.NetRanges.IPnetRanges.Count - 1 Then
                                NotSrcInternalipnet = NotSrcInternalipnet & ")"
                                Exit For
                            Else
                                NotSrcInternalipnet = NotSrcInternalipnet & " and "
                            End If
                        Next
                    End If
                    If InStr(SQL, "<SRCIPINTERNALIPNET>") > 0 Then
                        SrcInternalipnet = "and ("
                        For invValue = 0 To mdChartCache.NetRanges.IPnetRanges.Count - 1
                            Netrange = mdChartCache.NetRanges.IPnetRanges(invValue)
                            SrcInternalipnet = SrcInternalipnet & "srcip between " & INET_ATON(Netrange.IPnetStart) & " and " & INET_ATON(Netrange.IPnetEnd)
                            If invValue = mdChartCache.NetRanges.IPnetRanges.Count - 1 Then
                                SrcInternalipnet = SrcInternalipnet & ")"
                                Exit For
                            Else
                                SrcInternalipnet = SrcInternalipnet & " or "
                            End If
                        Next
                    End If
                    If InStr(SQL, "<NOTDSTIPINTERNALIPNET>") > 0 Then
                        NotDestInternalipnet = "and ("
                        For invValue = 0 To mdChartCache.NetRanges.IPnetRanges.Count - 1
                            Netrange = mdChartCache.NetRanges.IPnetRanges(invValue)
                            NotDestInternalipnet = NotDestInternalipnet & "dstip not between " & INET_ATON(Netrange.IPnetStart) & " and " & INET_ATON(Netrange.IPnetEnd)
                            If invValue = mdChartCache.NetRanges.IPnetRanges.Count - 1 Then
                                NotDestInternalipnet = NotDestInternalipnet & ")"
                                Exit For
                            Else
                                NotDestInternalipnet = NotDestInternalipnet & " and "
                            End If
                        Next
                    End If
                    If InStr(SQL, "<DSTIPINTERNALIPNET>") > 0 Then
                        DestInternalipnet = "and ("
                        For invValue = 0 To mdChartCache.NetRanges.IPnetRanges.Count - 1
                            Netrange = mdChartCache.NetRanges.IPnetRanges(invValue)
                            DestInternalipnet = DestInternalipnet & "dstip between " & INET_ATON(Netrange.IPnetStart) & " and " & INET_ATON(Netrange.IPnetEnd)
                            If invValue = mdChartCache.NetRanges.IPnetRanges.Count - 1 Then
                                DestInternalipnet = DestInternalipnet & ")"
                                Exit For
                            Else
                                DestInternalipnet = DestInternalipnet & " or "
                            End If
                        Next
                    End If
                End If
            End If
            Dim sqlmonitorlistquery As String = ""
            ' Monitor lists become OR-ed equality tests: IDs 3 and 7 give "and
            ' (monitorlist.monitorgroupid = 3 or monitorlist.monitorgroupid = 7)". A list that is
            ' Nothing or empty leaves the string empty, so <MONITORLIST> is simply removed.
            If Not IsNothing(realtimereportdata.MonitorLists) Then
                'Monitorlist used
                If realtimereportdata.MonitorLists.Count > 0 Then
                    sqlmonitorlistquery = "and ("
                    For iMonitorList As Integer = 0 To realtimereportdata.MonitorLists.Count - 1
                        sqlmonitorlistquery = sqlmonitorlistquery & "monitorlist.monitorgroupid = " & realtimereportdata.MonitorLists.Item(iMonitorList)
                        If iMonitorList = realtimereportdata.MonitorLists.Count - 1 Then
                            sqlmonitorlistquery = sqlmonitorlistquery & ")"
                            Exit For
                        Else
                            sqlmonitorlistquery = sqlmonitorlistquery & " or "
                        End If
                    Next
                End If
            End If

            Dim sqlDevicegroupquery As String = ""
            ' Device groups follow the same pattern on devicegroups.id. A single group 5 gives
            ' "and (devicegroups.id = 5)", and no groups remove <DEVICEGROUP>.
            If Not IsNothing(realtimereportdata.DeviceGroups) Then
                If realtimereportdata.DeviceGroups.Count > 0 Then
                    Dim grCount As Integer = 0
                    sqlDevicegroupquery = "and ("
                    For grCount = 0 To realtimereportdata.DeviceGroups.Count - 1
                        sqlDevicegroupquery = sqlDevicegroupquery & "devicegroups.id = " & realtimereportdata.DeviceGroups.Item(grCount)
                        If grCount = realtimereportdata.DeviceGroups.Count - 1 Then
                            sqlDevicegroupquery = sqlDevicegroupquery & ")"
                            Exit For
                        Else
                            sqlDevicegroupquery = sqlDevicegroupquery & " or "
                        End If
                    Next
                End If
            End If

            SQL = Replace(SQL, "<MONITORLIST>", sqlmonitorlistquery)
            SQL = Replace(SQL, "<DEVICEGROUP>", sqlDevicegroupquery)

            SQL = Replace(SQL, "<NOTSRCIPINTERNALIPNET>", NotSrcInternalipnet)
            SQL = Replace(SQL, "<SRCIPINTERNALIPNET>", SrcInternalipnet)
            SQL = Replace(SQL, "<NOTDSTIPINTERNALIPNET>", NotDestInternalipnet)
            SQL = Replace(SQL, "<DSTIPINTERNALIPNET>", DestInternalipnet)
            SQL = Replace(SQL, "<SNMPINTERFACEID>", InternalipportID)
            SQL = Replace(SQL, "<SNMPINTERFACETRAFFICDEVICE>", InternalipportTrafficDevice)

            SQLFromTo = Replace(SQLFromTo, "<NOTSRCIPINTERNALIPNET>", NotSrcInternalipnet)
            SQLFromTo = Replace(SQLFromTo, "<SRCIPINTERNALIPNET>", SrcInternalipnet)
            SQLFromTo = Replace(SQLFromTo, "<NOTDSTIPINTERNALIPNET>", NotDestInternalipnet)
            SQLFromTo = Replace(SQLFromTo, "<DSTIPINTERNALIPNET>", DestInternalipnet)

            SQL = Replace(SQL, "<VIEWSQLDEVICE>", realtimereportdata.DeviceSelection)

            ' CreateSQLDeviceArraySelection turns DeviceArray into the device selection, and the
            ' same text is inserted into both queries.
            SQL = Replace(SQL, "<VIEWSQLFROMDEVICES>", PelbeVel.GlobalReportFunctions.CreateSQLDeviceArraySelection(realtimereportdata.DeviceArray))

            SQLFromTo = Replace(SQLFromTo, "<VIEWSQLDEVICE>", realtimereportdata.DeviceSelection)
            SQLFromTo = Replace(SQLFromTo, "<VIEWSQLFROMDEVICES>", PelbeVel.GlobalReportFunctions.CreateSQLDeviceArraySelection(realtimereportdata.DeviceArray))

            ' On return the count query is always NOCOUNT, whatever was passed in.
            SQLCount = "NOCOUNT"
            realtimereportdata.SQLCreateQuery = SQLFromTo
            realtimereportdata.SQLQuery = SQL
            realtimereportdata.SQLCountQuery = SQLCount

            Return realtimereportdata
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Forwards a Scheduler's error text to the module log under a fixed subroutine name.
    ''' </summary>
    Public Sub Scheduler_Error(ByVal ErrorEvent As String)
        RaiseEvent DebugError("Scheduler Error", ErrorEvent)
    End Sub

    ''' <summary>
    ''' Attached only to Schedulers started by LoadScheduleSettingsFromDisk. It rewrites
    ''' schedules.xml from ScheduleSettingsList, and SaveScheduleSettingsToDisk already logs its own
    ''' failures.
    ''' </summary>
    Public Sub Scheduler_Update()
        Try
            SaveScheduleSettingsToDisk(mdSyslogfilesfolders.AppPath & "/schedules.xml", ScheduleSettingsList)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Writes ScheduleSettingsList to a fixed file at the root of drive C rather than to
    ''' schedules.xml. Errors are logged by SaveScheduleSettingsToDisk.
    ''' </summary>
    Public Sub getSchedules()
        Try
            SaveScheduleSettingsToDisk("c:\test.xml", ScheduleSettingsList)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Starts a schedule by ID. A Scheduler already in ScheduleList is started again, and True
    ''' means it reported StartScheduleStatus.Started. Otherwise its settings are taken from the
    ''' in-memory ScheduleSettingsList, and a new Scheduler is built and listed. In that case True
    ''' is returned whatever StartScheduler reports. Neither branch writes schedules.xml.
    ''' </summary>
    Public Function StartSchedule(ByVal ScheduleID As String) As Boolean
        Try
            RaiseEvent DebugError("StartSchedule", ScheduleID)
            'when start then add to list and save to disk
            If ScheduleList.ContainsKey(ScheduleID) Then
                'get schedule and start scheduler

                Dim StartSchedulerstatus As StartScheduleStatus = ScheduleList.Item(ScheduleID).startscheduler

                If StartSchedulerstatus = StartScheduleStatus.Started Then
                    RaiseEvent DebugError("StartSchedule - Successful", ScheduleID)
                    Return True
                Else
                    RaiseEvent DebugError("StartSchedule - Failed", ScheduleID)
                    Return False
                End If
            Else
                'not in list, get from db
                RaiseEvent DebugError("StartSchedule - Loading Schedule to schedulelist", ScheduleID)
                Dim ScheduleSettings As ScheduleSettings = ScheduleSettingsList.Item(ScheduleID)
                If Not IsNothing(ScheduleSettings) Then
                    Dim Scheduler As New Scheduler
                    ' The Scheduler's ID is set before AddSchedule, as in
                    ' LoadScheduleSettingsFromDisk. The ID that AddSchedule returns then replaces
                    ' the parameter and becomes the ScheduleList key.
                    Scheduler.ScheduleID = ScheduleSettings.ScheduleSettingsID
                    AddHandler Scheduler.ScheduleEvent, AddressOf Scheduler_Event
                    AddHandler Scheduler.ScheduleError, AddressOf Scheduler_Error
                    ScheduleID = Scheduler.AddSchedule(ScheduleSettings)
                    ScheduleStatus = Scheduler.StartScheduler()
                    ' A duplicate key makes Add throw. The Catch logs it and returns False after
                    ' the Scheduler has already been started.
                    ScheduleList.Add(ScheduleID, Scheduler)
                    RaiseEvent DebugError("StartSchedule - Loading Schedule to schedulelist - Successful", ScheduleID)
                    Return True
                Else
                    RaiseEvent DebugError("StartSchedule - Loading Schedule to schedulelist - Failed", ScheduleID)
                    Return False
                End If
            End If
        Catch ex As Exception

            RaiseEvent DebugError("Error in StartSchedule", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs a listed schedule at once through its Scheduler's late-bound Runnow. An ID missing from
    ''' ScheduleList, including one that exists only in ScheduleSettingsList, falls through without
    ''' a log line and returns the default False.
    ''' </summary>
    Public Function Runnow(ByVal ScheduleID As String) As Boolean
        'run scheduler now and add to misc output
        Try
            If ScheduleList.ContainsKey(ScheduleID) Then
                'get schedule and start scheduler
                Dim Runnowstatus As Boolean = ScheduleList.Item(ScheduleID).Runnow

                If Runnowstatus Then
                    RaiseEvent DebugError("Runnow Schedule - Successful", ScheduleID)
                    Return True
                Else
                    RaiseEvent DebugError("Runnow Schedule - Failed", ScheduleID)
                    Return False
                End If
            End If
        Catch ex As Exception
            RaiseEvent DebugError("Error in Runnow " & ScheduleID, ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces the stored settings found by Settings.ScheduleSettingsID, then applies them to the
    ''' running Scheduler found by the ScheduleID parameter, so both IDs are expected to name one
    ''' schedule. The replacement must come first: when no Scheduler is listed, StartSchedule builds
    ''' one from ScheduleSettingsList, which by then holds the new settings. Returns False when the
    ''' settings ID is unknown or anything throws.
    ''' </summary>
    Public Function UpdateScheduleSettings(ByVal Settings As ScheduleSettings, ByVal ScheduleID As String) As Boolean
        Try
            Dim ScheduleIndex As Integer = ScheduleSettingsList.Find(Settings.ScheduleSettingsID)
            If Not ScheduleIndex = -1 Then

                ScheduleSettingsList.Item(ScheduleIndex) = Settings


                ' Hashtable.Contains tests keys, just like ContainsKey. The Startscheduler result
                ' on the next lines is not checked.
                If ScheduleList.Contains(ScheduleID) Then
                    ScheduleList.Item(ScheduleID).Settings = Settings
                    ScheduleList.Item(ScheduleID).Startscheduler()
                Else
                    StartSchedule(ScheduleID)
                End If
                SaveScheduleSettingsToDisk(String.Concat(mdSyslogfilesfolders.AppPath, "/schedules.xml"), ScheduleSettingsList)
            Else
                Return False
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the stored settings for the ID. It returns Nothing when the collection has none or
    ''' the lookup throws.
    ''' </summary>
    Public Function getScheduleSettings(ByVal ScheduleID As String) As ScheduleSettings
        Try
            Dim Settings As ScheduleSettings = ScheduleSettingsList.Item(ScheduleID)
            If Not IsNothing(Settings) Then
                Return Settings
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Stops a listed Scheduler and rewrites schedules.xml, returning True whatever stopscheduler
    ''' reports. The Scheduler stays in ScheduleList, so StartSchedule can later start the same
    ''' object again. An unlisted ID returns the default False.
    ''' </summary>
    Public Function StopSchedule(ByVal ScheduleID As String) As Boolean
        'to start or stop a schedule
        Try
            If ScheduleList.ContainsKey(ScheduleID) Then
                'if startet then stop
                Dim Stopschedulerstatus As StopScheduleStatus = ScheduleList.Item(ScheduleID).stopscheduler

                SaveScheduleSettingsToDisk(mdSyslogfilesfolders.AppPath & "/schedules.xml", ScheduleSettingsList)
                RaiseEvent DebugError("StopSchedule - Successfull", ScheduleID)

                Return True
            End If
        Catch ex As Exception
            RaiseEvent DebugError("StopSchedule Error", ex.Message)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' A listed schedule is stopped and removed from both collections by ID. A schedule that only
    ''' has stored settings is removed by its index. Either way schedules.xml is rewritten. Returns
    ''' False when neither collection knows the ID, and the default False after a logged exception.
    ''' </summary>
    Public Function DeleteSchedule(ByVal ScheduleID As String) As Boolean
        Try
            If ScheduleList.ContainsKey(ScheduleID) Then

                Dim Stopschedulerstatus As StopScheduleStatus = ScheduleList.Item(ScheduleID).stopscheduler

                ScheduleList.Remove(ScheduleID)
                ScheduleSettingsList.Remove(ScheduleID)
                SaveScheduleSettingsToDisk(mdSyslogfilesfolders.AppPath & "/schedules.xml", ScheduleSettingsList)
                RaiseEvent DebugError("DeleteSchedule - Successfull", ScheduleID)
                Return True
            Else
                Dim Scheduleindex As Integer = ScheduleSettingsList.Find(ScheduleID)
                If Not Scheduleindex < 0 Then
                    ScheduleSettingsList.Remove(Scheduleindex)
                    SaveScheduleSettingsToDisk(mdSyslogfilesfolders.AppPath & "/schedules.xml", ScheduleSettingsList)
                    Return True
                Else
                    Return False
                End If
            End If

        Catch ex As Exception
            RaiseEvent DebugError("DeleteSchedule Error", ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' Serializes the whole collection with XmlSerializer. FileMode.Create truncates any existing
    ''' file, so the file is replaced with the current collection. Errors are logged, not rethrown,
    ''' and neither ByRef argument is reassigned.
    ''' </summary>
    Public Sub SaveScheduleSettingsToDisk(ByRef mypath As String, ByRef mySettings As ScheduleSettingsCollection)
        Try

            Dim serializer As XmlSerializer
            serializer = New XmlSerializer(GetType(ScheduleSettingsCollection))

            ' FileShare.ReadWrite lets other handles read or write the file while it is open here.
            Using myRecording As New FileStream(mypath, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
                serializer.Serialize(myRecording, mySettings)
            End Using
            serializer = Nothing

        Catch ex As System.Exception
            RaiseEvent DebugError("SaveScheduleSettingsToDisk", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces ScheduleSettingsList with the file's contents and starts a Scheduler for each entry
    ''' whose status is not Notstarted. Any exception, whether from reading or from starting, is
    ''' discarded. A duplicate ID makes Hashtable.Add throw, so the entries after it are not
    ''' started.
    ''' </summary>
    Public Sub LoadScheduleSettingsFromDisk(ByVal mypath As String)
        Try
            Dim serializer As XmlSerializer
            serializer = New XmlSerializer(GetType(ScheduleSettingsCollection))

            Using myRecording As New FileStream(mypath, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                Dim mySettings As ScheduleSettingsCollection = CType(serializer.Deserialize(myRecording), ScheduleSettingsCollection)
                ' The assignment happens only after Deserialize succeeds, so a file that fails to
                ' parse leaves the previous collection in place.
                ScheduleSettingsList = mySettings
            End Using
            serializer = Nothing

            If ScheduleSettingsList.Count > 0 Then
                For Each myscheduleSettings As ScheduleSettings In ScheduleSettingsList
                    If Not myscheduleSettings.status = PelbeVel.ScheduleStatus.Notstarted Then
                        'only start schedule if this schedule is to be startet
                        Dim Schedulerservice As New Scheduler
                        Schedulerservice.ScheduleID = myscheduleSettings.ScheduleSettingsID

                        AddHandler Schedulerservice.ScheduleEvent, AddressOf Scheduler_Event
                        AddHandler Schedulerservice.ScheduleError, AddressOf Scheduler_Error
                        ' Only Schedulers created here get ScheduleUpdate, so their updates
                        ' rewrite schedules.xml through Scheduler_Update.
                        AddHandler Schedulerservice.ScheduleUpdate, AddressOf Scheduler_Update

                        Dim ScheduleID As String = Schedulerservice.AddSchedule(myscheduleSettings)
                        ScheduleStatus = Schedulerservice.StartScheduler
                        ScheduleList.Add(ScheduleID, Schedulerservice)
                    End If


                Next
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Reads column index 5 of the single row returned by the user lookup. Zero or several rows, a
    ''' failed status or an exception all give an empty string. A lookup result of Nothing returns
    ''' Nothing, the default for String.
    ''' </summary>
    Public Function getEmailAddressFromUsername(ByVal Username As String) As String
        Try
            Dim DS As DataSetData = ServerDBlog.UsrMgmt_getUserByUsername(Username)
            If Not IsNothing(DS) Then
                If DS.Status Then
                    If DS.Data.Tables(0).Rows.Count = 1 Then
                        Return DS.Data.Tables(0).Rows(0).Item(5)
                    Else
                        Return ""
                    End If
                Else
                    Return ""
                End If
            End If
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Puts activated devices into maintenance mode. In the timed form, devices come from both
    ''' groups and the device list, and maintenance ends at TimeToDate. In the manual form only the
    ''' device list is used and no end time is passed. Returns True after all calls, and False after
    ''' a logged exception, which also skips the remaining devices. Returns the default False when
    ''' Settings is Nothing.
    ''' </summary>
    Public Function ScheduleMaintenanceMode(ByVal Settings As MaintenanceModeSettings) As Boolean
        ' Captured once, so every device in this run gets the same end time.
        Dim TimeNow As DateTime = DateTime.Now
        Try
            If Not IsNothing(Settings) Then
                If Not Settings.ManualMaintenanceMode Then
                    ' SetPredefinedTimeRange turns the configured range and the current time into
                    ' a ReportTime. Only its TimeToDate is used, as the end of maintenance.
                    Dim Report As ReportTime = SetPredefinedTimeRange(Settings.MaintenanceTimeRange, TimeNow)

                    If Not IsNothing(Settings.DeviceGroups) Then
                        For Each DeviceGroupID In Settings.DeviceGroups
                            Dim Devices As List(Of DeviceSettings) = getDeviceSettingsByDeviceGroup(DeviceGroupID)
                            If Not IsNothing(Devices) Then
                                For Each Device In Devices
                                    ' Devices in any other state are skipped. A device that is
                                    ' both in a group and in Devices is entered twice.
                                    If Device.State = DeviceState.Activated Then
                                        mHostObject(Device.IPAddress).EnterMaintenanceModeScheduled(True, Report.TimeToDate, Settings.Description, "EVTELIN_SCHEDULER")
                                    End If
                                Next
                            End If
                            Devices = Nothing
                        Next
                    End If

                    If Not IsNothing(Settings.Devices) Then
                        For Each DeviceID As String In Settings.Devices
                            Dim Device As DeviceSettings = getDeviceSettingsByDeviceID(DeviceID)
                            If Not IsNothing(Device) Then
                                If Device.State = DeviceState.Activated Then
                                    mHostObject(Device.IPAddress).EnterMaintenanceModeScheduled(True, Report.TimeToDate, Settings.Description, "EVTELIN_SCHEDULER")
                                End If
                            End If
                        Next
                    End If
                Else
                    If Not IsNothing(Settings.Devices) Then
                        For Each DeviceID As String In Settings.Devices
                            Dim Device As DeviceSettings = getDeviceSettingsByDeviceID(DeviceID)
                            If Not IsNothing(Device) Then
                                If Device.State = DeviceState.Activated Then
                                    mHostObject(Device.IPAddress).EnterMaintenanceMode(Settings.Description, "EVTELIN_SCHEDULER")
                                End If
                            End If
                        Next
                    End If
                End If
                Return True
            End If
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("ScheduleMaintenanceMode", ex.Message.ToString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' None reboots only. Manual enters open-ended maintenance mode first. Scheduled enters
    ''' maintenance until the computed TimeToDate first. Agent-enabled devices are rebooted through
    ''' AgentService, the others through mHostObject. Exceptions are discarded and return False.
    ''' </summary>
    Public Function ScheduleRebootDevice(ByVal Settings As RebootDeviceMaintenanceModeSettings) As Boolean
        ' Used only by the Scheduled branch, so all its devices get the same maintenance end.
        Dim TimeNow As DateTime = DateTime.Now
        ' Starts True and only ever changes to False. One failed reboot makes the result False,
        ' while the loops still try every remaining device.
        Dim Rebooted As Boolean = True
        Try
            If Not IsNothing(Settings) Then
                ' Any other mode value, like a Settings of Nothing, leaves the Try without a
                ' Return and yields the default False.
                Select Case Settings.RebootMaintenanceMode
                    Case MaintenanceMode.None
                        If Not IsNothing(Settings.DeviceGroups) Then
                            For Each DeviceGroupID In Settings.DeviceGroups
                                Dim Devices As List(Of DeviceSettings) = getDeviceSettingsByDeviceGroup(DeviceGroupID)
                                If Not IsNothing(Devices) Then
                                    For Each Device In Devices
                                        If Device.State = DeviceState.Activated Then
                                            ' Agent-enabled devices reboot by DeviceID and IP
                                            ' address. Both paths receive the description and the
                                            ' same numeric argument.
                                            If Device.AgentEnabled Then
                                                If Not AgentService.AgentServiceWMIRebootDevice(Device.DeviceID, Device.IPAddress, True, Settings.Description, 10) Then Rebooted = False
                                            Else
                                                If Not mHostObject(Device.IPAddress).WMIRebootDevice(True, Settings.Description, 10) Then Rebooted = False
                                            End If

                                        End If
                                    Next
                                End If
                                Devices = Nothing
                            Next
                        End If

                        If Not IsNothing(Settings.Devices) Then
                            For Each DeviceID As String In Settings.Devices
                                Dim Device As DeviceSettings = getDeviceSettingsByDeviceID(DeviceID)
                                If Not IsNothing(Device) Then
                                    If Device.State = DeviceState.Activated Then
                                        If Device.AgentEnabled Then
                                            If Not AgentService.AgentServiceWMIRebootDevice(Device.DeviceID, Device.IPAddress, True, Settings.Description, 10) Then Rebooted = False
                                        Else
                                            If Not mHostObject(Device.IPAddress).WMIRebootDevice(True, Settings.Description, 10) Then Rebooted = False
                                        End If
                                    End If
                                End If
                            Next
                        End If
                        ' Also reached when both lists are Nothing, in which case the result is
                        ' True.
                        Return Rebooted
                    Case MaintenanceMode.Manual
                        If Not IsNothing(Settings.DeviceGroups) Then
                            For Each DeviceGroupID In Settings.DeviceGroups
                                Dim Devices As List(Of DeviceSettings) = getDeviceSettingsByDeviceGroup(DeviceGroupID)
                                If Not IsNothing(Devices) Then
                                    For Each Device In Devices
                                        If Device.State = DeviceState.Activated Then
                                            mHostObject(Device.IPAddress).EnterMaintenanceMode(Settings.Description, "EVTELIN_SCHEDULER")
                                            If Device.AgentEnabled Then
                                                If Not AgentService.AgentServiceWMIRebootDevice(Device.DeviceID, Device.IPAddress, True, Settings.Description, 10) Then Rebooted = False
                                            Else
                                                If Not mHostObject(Device.IPAddress).WMIRebootDevice(True, Settings.Description, 10) Then Rebooted = False
                                            End If
                                        End If
                                    Next
                                End If
                                Devices = Nothing
                            Next
                        End If

                        If Not IsNothing(Settings.Devices) Then
                            For Each DeviceID As String In Settings.Devices
                                Dim Device As DeviceSettings = getDeviceSettingsByDeviceID(DeviceID)
                                If Not IsNothing(Device) Then
                                    If Device.State = DeviceState.Activated Then
                                        mHostObject(Device.IPAddress).EnterMaintenanceMode(Settings.Description, "EVTELIN_SCHEDULER")
                                        If Device.AgentEnabled Then
                                            If Not AgentService.AgentServiceWMIRebootDevice(Device.DeviceID, Device.IPAddress, True, Settings.Description, 10) Then Rebooted = False
                                        Else
                                            If Not mHostObject(Device.IPAddress).WMIRebootDevice(True, Settings.Description, 10) Then Rebooted = False
                                        End If
                                    End If
                                End If
                            Next
                        End If
                        Return Rebooted
                    Case MaintenanceMode.Scheduled
                        ' Computed once before the loops, so every device in this branch gets the
                        ' same TimeToDate as the end of maintenance.
                        Dim Report As ReportTime = SetPredefinedTimeRange(Settings.MaintenanceTimeRange, TimeNow)
                        If Not IsNothing(Settings.DeviceGroups) Then
                            For Each DeviceGroupID In Settings.DeviceGroups
                                Dim Devices As List(Of DeviceSettings) = getDeviceSettingsByDeviceGroup(DeviceGroupID)
                                If Not IsNothing(Devices) Then
                                    For Each Device In Devices
                                        If Device.State = DeviceState.Activated Then
                                            mHostObject(Device.IPAddress).EnterMaintenanceModeScheduled(True, Report.TimeToDate, Settings.Description, "EVTELIN_SCHEDULER")
                                            If Device.AgentEnabled Then
                                                If Not AgentService.AgentServiceWMIRebootDevice(Device.DeviceID, Device.IPAddress, True, Settings.Description, 10) Then Rebooted = False
                                            Else
                                                If Not mHostObject(Device.IPAddress).WMIRebootDevice(True, Settings.Description, 10) Then Rebooted = False
                                            End If
                                        End If
                                    Next
                                End If
                                Devices = Nothing
                            Next
                        End If

                        If Not IsNothing(Settings.Devices) Then
                            For Each DeviceID As String In Settings.Devices
                                Dim Device As DeviceSettings = getDeviceSettingsByDeviceID(DeviceID)
                                If Not IsNothing(Device) Then
                                    If Device.State = DeviceState.Activated Then
                                        mHostObject(Device.IPAddress).EnterMaintenanceModeScheduled(True, Report.TimeToDate, Settings.Description, "EVTELIN_SCHEDULER")
                                        If Device.AgentEnabled Then
                                            If Not AgentService.AgentServiceWMIRebootDevice(Device.DeviceID, Device.IPAddress, True, Settings.Description, 10) Then Rebooted = False
                                        Else
                                            If Not mHostObject(Device.IPAddress).WMIRebootDevice(True, Settings.Description, 10) Then Rebooted = False
                                        End If
                                    End If
                                End If
                            Next
                        End If
                        Return Rebooted
                End Select
            End If
        Catch ex As Exception

        End Try
    End Function
End Module
