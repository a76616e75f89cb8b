' Runs on-demand WMI and PowerShell remoting queries against one monitored device, and moves that
' device into and out of maintenance and managed states. The WMI wrappers share a single WMIAgent
' field: the first call that has a WMI credential creates it, wires its events and connects, and
' later calls reuse it and reconnect it when needed. PowerShell queries use the same WMI
' credential, and their result objects are flattened into a one-table DataSet. Scheduled
' maintenance arms a one-shot System.Threading.Timer held in MaintenanceTimer, whose callback
' either re-arms itself or ends maintenance. Every state change is written to DeviceConfiguration,
' saved, and recorded as an audit event.
Imports System.ComponentModel
Imports System.Net
Imports System.Threading
Imports PelbeVel
Imports PelbeVel.SNMP_FUNC
Imports FGServerCommGeneral
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.Windows.Forms
Imports System.ServiceProcess
Imports NSSWRemoteFileGenerel.DirectoryBrowser
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports NSWMI
Imports nsvmware
Imports NSSnmpInfo
Imports NSSnmpInfo.NSSnmpInfo
Imports System.Collections.Concurrent
Imports System.Management
Imports PelbeVel.SNMP_FUNC.SNMP_MIB_SYSTEM
Imports System.Net.NetworkInformation
Imports System.Management.Automation
Imports System.Management.Automation.Host
Imports System.Management.Automation.Remoting
Imports System.Management.Automation.Runspaces
Imports edtFTPnet
Imports System.Configuration.Install
Imports System.DirectoryServices
Imports NSMSTeams
Imports NSslackClient
Imports System.Net.Mail
Imports FGReport
Imports System.Linq
Imports System.ServiceModel
Imports nswcf
Imports FGSchedule
Imports NSPIXActions

Partial Public Class SyslogHost


#Region "WMI Client Functions"
    ''' <summary>
    ''' Returns the device's processes with executable details through the shared WMIAgent. It gives
    ''' Nothing when no WMI credential ID is configured, when connecting fails, or when any
    ''' exception is swallowed by the empty Catch, because the function then falls off its end.
    ''' Callers must therefore treat Nothing as "no data" and not as an empty list.
    ''' </summary>
    Public Function WMIgetAllProcessWithExeFromDevice() As List(Of ProcessInfo)
        Try
            If Not IsNothing(WMIAgent) Then
                ' An existing agent gets one reconnect attempt. Success is judged by re-reading
                ' IsConnected afterwards, not by the value WMIConnect returns.
                If Not WMIAgent.IsConnected Then
                    WMIAgent.WMIConnect(True)
                    If Not WMIAgent.IsConnected Then
                        Return Nothing
                    End If
                End If
                Return WMIAgent.WMIgetAllProcessWithExe()
            Else
                ' Without a WMI credential ID no agent is created, and the function reaches its
                ' end and returns Nothing.
                If Not String.IsNullOrEmpty(DeviceConfiguration.CredentialWMI_ID) Then
                    WMIAgent = New WMIClass(DeviceConfiguration.CredentialWMI, IPAddress, DeviceConfiguration.WMIAgentLessEventLog)
                    ' Handlers are attached only when the agent is built. The agent also stays
                    ' assigned even if the connect below fails, so later calls take the reconnect
                    ' branch above and never attach a second copy of these handlers.
                    AddHandler WMIAgent.UpdateMonitor, AddressOf UpdateMonitorStatus
                    AddHandler WMIAgent.WriteMonitorData, AddressOf SaveMonitorDataFromAgent
                    AddHandler WMIAgent.WMIProcess, AddressOf WMIProcessHandler
                    AddHandler WMIAgent.WMIError, AddressOf WMIErrorHandler
                    AddHandler WMIAgent.WMIEventLog, AddressOf WMIEventLogHandler
                    AddHandler WMIAgent.ReturnWMIInOutAllCounters, AddressOf saveWMIInOutAllCounters
                    If WMIAgent.WMIConnect(True) Then
                        Return WMIAgent.WMIgetAllProcessWithExe()
                    Else
                        Return Nothing
                    End If
                End If
            End If

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Same lazy create-or-reconnect sequence as the process-with-exe query, but it asks the agent
    ''' for full process information. It has the same Nothing results on missing credential, failed
    ''' connect or exception.
    ''' </summary>
    Public Function WMIgetAllProcessInformationFromDevice() As List(Of ProcessInfo)
        Try
            If Not IsNothing(WMIAgent) Then
                If Not WMIAgent.IsConnected Then
                    WMIAgent.WMIConnect(True)
                    If Not WMIAgent.IsConnected Then
                        Return Nothing
                    End If
                End If
                Return WMIAgent.WMIgetAllProcessInformation()
            Else
                If Not String.IsNullOrEmpty(DeviceConfiguration.CredentialWMI_ID) Then
                    ' This path creates the agent that all the other WMI wrappers in this class
                    ' reuse, so the event wiring below must stay identical across them.
                    WMIAgent = New WMIClass(DeviceConfiguration.CredentialWMI, IPAddress, DeviceConfiguration.WMIAgentLessEventLog)
                    AddHandler WMIAgent.UpdateMonitor, AddressOf UpdateMonitorStatus
                    AddHandler WMIAgent.WriteMonitorData, AddressOf SaveMonitorDataFromAgent
                    AddHandler WMIAgent.WMIProcess, AddressOf WMIProcessHandler
                    AddHandler WMIAgent.WMIError, AddressOf WMIErrorHandler
                    AddHandler WMIAgent.WMIEventLog, AddressOf WMIEventLogHandler
                    AddHandler WMIAgent.ReturnWMIInOutAllCounters, AddressOf saveWMIInOutAllCounters
                    If WMIAgent.WMIConnect(True) Then
                        Return WMIAgent.WMIgetAllProcessInformation()
                    Else
                        Return Nothing
                    End If
                End If
            End If

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Lists Windows services through the shared agent, returned as an IList. Nothing means no
    ''' credential, a failed connection or a swallowed exception.
    ''' </summary>
    Public Function WMIgetAllWindowsServicesFromDevice() As IList(Of WindowsServiceInfo)
        Try
            If Not IsNothing(WMIAgent) Then
                If Not WMIAgent.IsConnected Then
                    WMIAgent.WMIConnect(True)
                    If Not WMIAgent.IsConnected Then
                        Return Nothing
                    End If
                End If
                Return WMIAgent.WMIgetAllServices()
            Else
                If Not String.IsNullOrEmpty(DeviceConfiguration.CredentialWMI_ID) Then
                    WMIAgent = New WMIClass(DeviceConfiguration.CredentialWMI, IPAddress, DeviceConfiguration.WMIAgentLessEventLog)
                    AddHandler WMIAgent.UpdateMonitor, AddressOf UpdateMonitorStatus
                    AddHandler WMIAgent.WriteMonitorData, AddressOf SaveMonitorDataFromAgent
                    AddHandler WMIAgent.WMIProcess, AddressOf WMIProcessHandler
                    AddHandler WMIAgent.WMIError, AddressOf WMIErrorHandler
                    AddHandler WMIAgent.WMIEventLog, AddressOf WMIEventLogHandler
                    AddHandler WMIAgent.ReturnWMIInOutAllCounters, AddressOf saveWMIInOutAllCounters
                    If WMIAgent.WMIConnect(True) Then
                        Return WMIAgent.WMIgetAllServices()
                    Else
                        Return Nothing
                    End If

                End If
            End If

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Lists installed software through the shared agent. It follows the same create, wire, connect
    ''' order, and Nothing means the query could not be made.
    ''' </summary>
    Public Function WMIgetAllInstalledSoftwareFromDevice() As List(Of InstalledSoftwareInfo)
        Try
            If Not IsNothing(WMIAgent) Then
                If Not WMIAgent.IsConnected Then
                    WMIAgent.WMIConnect(True)
                    If Not WMIAgent.IsConnected Then
                        Return Nothing
                    End If
                End If
                Return WMIAgent.WMIgetAllInstalledSoftware()
            Else
                If Not String.IsNullOrEmpty(DeviceConfiguration.CredentialWMI_ID) Then
                    WMIAgent = New WMIClass(DeviceConfiguration.CredentialWMI, IPAddress, DeviceConfiguration.WMIAgentLessEventLog)
                    AddHandler WMIAgent.UpdateMonitor, AddressOf UpdateMonitorStatus
                    AddHandler WMIAgent.WriteMonitorData, AddressOf SaveMonitorDataFromAgent
                    AddHandler WMIAgent.WMIProcess, AddressOf WMIProcessHandler
                    AddHandler WMIAgent.WMIError, AddressOf WMIErrorHandler
                    AddHandler WMIAgent.WMIEventLog, AddressOf WMIEventLogHandler
                    AddHandler WMIAgent.ReturnWMIInOutAllCounters, AddressOf saveWMIInOutAllCounters
                    If WMIAgent.WMIConnect(True) Then
                        Return WMIAgent.WMIgetAllInstalledSoftware()
                    Else
                        Return Nothing
                    End If

                End If
            End If

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Lists installed hotfixes through the shared agent with the same connect rules. A failed
    ''' reconnect of an existing agent returns Nothing rather than creating a new one.
    ''' </summary>
    Public Function WMIgetAllInstalledHotFixesFromDevice() As List(Of InstalledHotfixInfo)
        Try
            If Not IsNothing(WMIAgent) Then
                If Not WMIAgent.IsConnected Then
                    WMIAgent.WMIConnect(True)
                    If Not WMIAgent.IsConnected Then
                        Return Nothing
                    End If
                End If
                Return WMIAgent.WMIgetAllInstalledHotFixes()
            Else
                If Not String.IsNullOrEmpty(DeviceConfiguration.CredentialWMI_ID) Then
                    WMIAgent = New WMIClass(DeviceConfiguration.CredentialWMI, IPAddress, DeviceConfiguration.WMIAgentLessEventLog)
                    AddHandler WMIAgent.UpdateMonitor, AddressOf UpdateMonitorStatus
                    AddHandler WMIAgent.WriteMonitorData, AddressOf SaveMonitorDataFromAgent
                    AddHandler WMIAgent.WMIProcess, AddressOf WMIProcessHandler
                    AddHandler WMIAgent.WMIError, AddressOf WMIErrorHandler
                    AddHandler WMIAgent.WMIEventLog, AddressOf WMIEventLogHandler
                    AddHandler WMIAgent.ReturnWMIInOutAllCounters, AddressOf saveWMIInOutAllCounters
                    If WMIAgent.WMIConnect(True) Then
                        Return WMIAgent.WMIgetAllInstalledHotFixes()
                    Else
                        Return Nothing
                    End If

                End If
            End If

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Runs an arbitrary WMI query string on the device and returns the agent's DataSet. Unlike the
    ''' list wrappers, its Catch returns Nothing explicitly, though the result on failure is the
    ''' same.
    ''' </summary>
    Public Function WMIQuery(WMIQueryString As String) As DataSet
        Try
            If Not IsNothing(WMIAgent) Then
                If Not WMIAgent.IsConnected Then
                    WMIAgent.WMIConnect(True)
                    If Not WMIAgent.IsConnected Then
                        Return Nothing
                    End If
                End If
                ' The query string is passed through unchanged. Building and validating it is left
                ' to the caller and the agent.
                Return WMIAgent.WMIQuery(WMIQueryString)
            Else
                If Not String.IsNullOrEmpty(DeviceConfiguration.CredentialWMI_ID) Then
                    WMIAgent = New WMIClass(DeviceConfiguration.CredentialWMI, IPAddress, DeviceConfiguration.WMIAgentLessEventLog)
                    AddHandler WMIAgent.UpdateMonitor, AddressOf UpdateMonitorStatus
                    AddHandler WMIAgent.WriteMonitorData, AddressOf SaveMonitorDataFromAgent
                    AddHandler WMIAgent.WMIProcess, AddressOf WMIProcessHandler
                    AddHandler WMIAgent.WMIError, AddressOf WMIErrorHandler
                    AddHandler WMIAgent.WMIEventLog, AddressOf WMIEventLogHandler
                    AddHandler WMIAgent.ReturnWMIInOutAllCounters, AddressOf saveWMIInOutAllCounters

                    If WMIAgent.WMIConnect(True) Then
                        Return WMIAgent.WMIQuery(WMIQueryString)
                    Else
                        Return Nothing
                    End If

                End If

            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs a PowerShell script remotely with the device's WMI credential and wraps the outcome in
    ''' a DataSetData carrying status, message and elapsed milliseconds. When no WMI credential ID
    ''' is set, nothing is run and the function returns Nothing instead of a DataSetData.
    ''' </summary>
    Public Function PowerShellQuery(ByVal QueryString As String, ByVal Snapins As ArrayList, ByVal Authentication As String) As DataSetData
        Dim Username As String = "" 'username used to authenthicate with the device
        Dim Target As String = ""
        Dim PowershellData As Collection(Of PSObject) 'store data returned from the query
        Dim DataReport As New DataSetData 'object that will hold the result of the query and be returned to the caller
        Dim queryTimer As New Stopwatch 'used to measure the query time
        Try
            If Not String.IsNullOrEmpty(DeviceConfiguration.CredentialWMI_ID) Then
                ' A domain is prefixed in down-level form. For example, domain "CORP" and user
                ' "svc" give "CORP\svc"; with no domain, the bare username is used.
                If Not String.IsNullOrEmpty(DeviceConfiguration.CredentialWMI.Domain) Then
                    Username = DeviceConfiguration.CredentialWMI.Domain + "\" + DeviceConfiguration.CredentialWMI.Username
                Else
                    Username = DeviceConfiguration.CredentialWMI.Username
                End If
                ' Kerberos needs a name rather than an address, so only that mode targets
                ' HostName. "Basic", "Default" and any other value use the IP address.
                Select Case Authentication
                    Case "Basic"
                        Target = DeviceConfiguration.IPAddress
                    Case "Kerberos"
                        Target = DeviceConfiguration.HostName
                    Case "Default"
                        Target = DeviceConfiguration.IPAddress
                    Case Else
                        Target = DeviceConfiguration.IPAddress
                End Select
                Try
                    ' The stopwatch covers only the remote call, so QueryTimeElapsed excludes the
                    ' DataSet conversion that follows.
                    queryTimer.Start()
                    'call powershellmonitor to run the query
                    PowershellData = PowerShellMonitors.QueryPowerShell(Target, Username, DeviceConfiguration.CredentialWMI.Password, QueryString, Snapins, Authentication)
                    queryTimer.Stop()
                    ' A Nothing result is still reported as Status True with "No data in report".
                    ' A failed query is told apart only by Status False from the Catch below.
                    If Not IsNothing(PowershellData) Then
                        DataReport.Data = PowerShellObjectsToDataset(PowershellData)
                        DataReport.Status = True
                        DataReport.StatusText = "Report Created Succesfully"
                        DataReport.QueryTimeElapsed = queryTimer.ElapsedMilliseconds
                    Else
                        DataReport.Status = True
                        DataReport.StatusText = "No data in report"
                        DataReport.QueryTimeElapsed = queryTimer.ElapsedMilliseconds
                    End If
                Catch ex As Exception
                    queryTimer.Stop()
                    ' The stopwatch is stopped here too, so a failed query still reports how long
                    ' it ran before throwing.
                    DataReport.Status = False
                    DataReport.StatusText = ex.Message.ToString
                    DataReport.QueryTimeElapsed = queryTimer.ElapsedMilliseconds
                End Try
                Return DataReport

            End If

        Catch ex As Exception
            ' This outer handler catches failures outside the query itself, such as reading the
            ' credential. QueryTimeElapsed keeps its default here because it is never assigned on
            ' this path.
            DataReport.Status = False
            DataReport.StatusText = ex.Message.ToString
            Return DataReport
        End Try
    End Function
    ''' <summary>
    ''' Flattens PowerShell result objects into a DataSet with one table named "PowerShellTable",
    ''' one column per property and one row per non-Nothing object.
    ''' </summary>
    Private Function PowerShellObjectsToDataset(ByVal PowershellData As Collection(Of PSObject)) As DataSet 'Converts a storage object created by powershell query functions into a dataset
        Dim DataSet As New DataSet
        Try
            ' The table is created before any data is examined, so an empty collection still
            ' yields a DataSet with one table and no columns.
            DataSet.Tables.Add("PowerShellTable")
            'need to get column names
            'build table columns names
            If Not IsNothing(PowershellData) Then
                For Each item As PSObject In PowershellData
                    For Each _property As PSPropertyInfo In item.Properties
                        Try
                            ' Adding a column whose name already exists throws. The exception is
                            ' swallowed, so a repeated property name leaves only the first column.
                            DataSet.Tables(0).Columns.Add(_property.Name)
                        Catch ex As Exception

                        End Try
                    Next
                    ' The schema comes only from the first object. Later objects with extra
                    ' properties do not add columns.
                    Exit For                                ' <-- exit of the for loop, using only the first row
                Next
            End If


            'Add data to the table
            For Each item As PSObject In PowershellData
                ' A fresh row is taken from the table for each object. Nothing entries are skipped
                ' without adding a row.
                Dim datarow As DataRow = DataSet.Tables(0).NewRow
                If Not IsNothing(item) Then
                    For Each _property As PSPropertyInfo In item.Properties
                        Try
                            ' Assigning a property that has no matching column throws, and the
                            ' exception is swallowed. Such values are dropped while the rest of
                            ' the row is kept.
                            datarow.Item(_property.Name) = _property.Value
                        Catch ex As Exception

                        End Try
                    Next
                    DataSet.Tables(0).Rows.Add(datarow)
                End If
            Next

            Return DataSet
        Catch ex As Exception
            ' Any failure outside the per-property handlers discards the partial table. For
            ' example, a Nothing first element makes reading its Properties throw, so the result
            ' is Nothing.
            Return Nothing
        End Try
    End Function
#End Region

#Region "MaintenanceMode"
    ''' <summary>
    ''' Arms a one-shot timer that calls ExitScheduledMaintenanceMode when ScheduledDate arrives,
    ''' replacing any timer already armed. It returns False when the timer cannot be created.
    ''' </summary>
    Private Function StartMaintenanceSchedule(ScheduledDate As DateTime) As Boolean
        Try
            ServerDBlog.SendErrorMessage("StartMaintenanceSchedule", "StartMaintenanceSchedule Called for Device : " & DeviceConfiguration.IPAddress & " Schedule for " & ScheduledDate.ToString)
            ' Whole minutes from now to the end. For example, an end two hours away gives 120
            ' minutes, which is 7,200,000 ms. An end less than a minute away gives 0, so the timer
            ' fires at once.
            Dim Minutes_Until As Long = DateDiff(DateInterval.Minute, DateTime.Now, ScheduledDate)
            ' The clamp below caps the wait at 4,294,967,294 ms, about 49.7 days. Longer
            ' maintenance windows are covered by the callback re-arming.
            Dim tspan_Until As Long = Minutes_Until * 60000
            ' The timer cannot wait longer than this. A later end is re-armed by the callback.
            If tspan_Until > CLng(UInteger.MaxValue) - 1 Then tspan_Until = CLng(UInteger.MaxValue) - 1
            Dim cb_Until As New TimerCallback(AddressOf ExitScheduledMaintenanceMode)
            ' A period of 0 makes the timer fire once, on a thread pool thread. The state argument
            ' is ignored by the callback. A negative due time, from an end already in the past,
            ' throws, so the Catch returns False and nothing is armed.
            Dim NewMaintenanceTimer As New System.Threading.Timer(cb_Until, VariantType.Null, tspan_Until, 0)
            ' The new timer is built before the old one is disposed. If construction throws, the
            ' previously armed timer is left running.
            If Not IsNothing(MaintenanceTimer) Then MaintenanceTimer.Dispose()
            MaintenanceTimer = NewMaintenanceTimer
            Return True
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("StartMaintenanceSchedule", "StartMaintenanceSchedule Called for Device : " & DeviceConfiguration.IPAddress & " " & ex.Message.ToString)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Cancels a pending scheduled end of maintenance, if one is armed.
    ''' </summary>
    Private Sub StopMaintenanceTimer()
        If Not IsNothing(MaintenanceTimer) Then
            MaintenanceTimer.Dispose()
            MaintenanceTimer = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Puts the device into maintenance. With Scheduled set, it first arms the end timer and
    ''' changes nothing if that fails. Otherwise it cancels any armed end and behaves like immediate
    ''' maintenance. Both paths save the configuration and write a Warning audit event.
    ''' </summary>
    Public Function EnterMaintenanceModeScheduled(Scheduled As Boolean, Optional ByVal ScheduledDateTime As DateTime = Nothing, Optional ByVal Description As String = "", Optional ByVal Username As String = "") As Boolean
        Try
            ServerDBlog.SendErrorMessage("EnterMaintenanceModeScheduled", "EnterMaintenanceModeScheduled Called for Device : " & DeviceConfiguration.IPAddress)
            If Scheduled Then
                ' Configuration is changed only after the timer is armed. A past or invalid end
                ' date therefore returns False and leaves the device state untouched.
                If StartMaintenanceSchedule(ScheduledDateTime) Then
                    DeviceConfiguration.MaintenanceScheduled = True
                    DeviceConfiguration.MaintenanceScheduledDate = ScheduledDateTime
                    DeviceConfiguration.State = DeviceState.Maintenance
                    ' MaintenanceStartDateTime records when maintenance began.
                    ' MaintenanceScheduledDate holds the planned end that the timer callback
                    ' compares against.
                    DeviceConfiguration.MaintenanceStartDateTime = DateTime.Now
                    If Not String.IsNullOrEmpty(Description) Then
                        DeviceConfiguration.MaintenanceDescription = Description
                    Else
                        DeviceConfiguration.MaintenanceDescription = ""
                    End If
                Else
                    Return False
                End If
            Else
                ' Without a schedule, any pending timer is cancelled first, so an earlier
                ' scheduled end cannot take the device out of this maintenance.
                StopMaintenanceTimer()
                DeviceConfiguration.State = DeviceState.Maintenance
                DeviceConfiguration.MaintenanceScheduled = False
                DeviceConfiguration.MaintenanceStartDateTime = DateTime.Now
                If Not String.IsNullOrEmpty(Description) Then
                    DeviceConfiguration.MaintenanceDescription = Description
                Else
                    DeviceConfiguration.MaintenanceDescription = ""
                End If
            End If
            ' The configuration is saved before the audit text is built. Description is reused
            ' here only as the audit message, after its raw value was already stored.
            SaveDeviceConfiguration(DeviceConfiguration)
            If String.IsNullOrEmpty(Description) Then
                Description = "Entering Scheduled Maintenance Mode, until " & ScheduledDateTime.ToString
            Else
                Description = "Entering Scheduled Maintenance Mode, until " & ScheduledDateTime.ToString & " : " & Description
            End If
            CreateEvtelinMaintAuditEvent(DeviceConfiguration.IPAddress, DeviceConfiguration.DeviceID, Description, Username, SeverityTypes.Warning)
            Return True
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("EnterMaintenanceModeScheduled", "EnterMaintenanceModeScheduled Called for Device : " & DeviceConfiguration.IPAddress & " " & ex.Message.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Immediate, unscheduled maintenance. No timer is armed and a pending scheduled end is
    ''' cancelled, so only a call to ExitMaintenanceMode ends it.
    ''' </summary>
    Public Function EnterMaintenanceMode(Optional ByVal Description As String = "", Optional Username As String = "") As Boolean
        Try
            ServerDBlog.SendErrorMessage("EnterMaintenanceMode", "EnterMaintenanceMode Called for Device : " & DeviceConfiguration.IPAddress)
            ' Cancelling the timer before changing state keeps an earlier schedule from ending
            ' this open-ended maintenance.
            StopMaintenanceTimer()
            DeviceConfiguration.State = DeviceState.Maintenance
            DeviceConfiguration.MaintenanceScheduled = False
            DeviceConfiguration.MaintenanceStartDateTime = DateTime.Now
            If Not String.IsNullOrEmpty(Description) Then
                DeviceConfiguration.MaintenanceDescription = Description
            Else
                DeviceConfiguration.MaintenanceDescription = ""
            End If
            ' The bare description is what gets stored. Only the audit entry gets the "Entering
            ' Maintenance Mode" prefix.
            SaveDeviceConfiguration(DeviceConfiguration)
            If String.IsNullOrEmpty(Description) Then
                Description = "Entering Maintenance Mode"
            Else
                Description = "Entering Maintenance Mode : " & Description
            End If
            CreateEvtelinMaintAuditEvent(DeviceConfiguration.IPAddress, DeviceConfiguration.DeviceID, Description, Username, SeverityTypes.Warning)
            Return True
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("EnterMaintenanceMode", "EnterMaintenanceMode Called for Device : " & DeviceConfiguration.IPAddress & " " & ex.Message.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Timer callback for scheduled maintenance. It either re-arms for the remaining time or ends
    ''' maintenance. Exceptions are swallowed because nothing on the timer thread could receive
    ''' them.
    ''' </summary>
    Public Sub ExitScheduledMaintenanceMode()
        Try
            ' Re-arming covers windows longer than the timer's cap. For example, with an end 60
            ' days away, the first firing comes after about 49.7 days. About 10 days then remain,
            ' more than 0 minutes, so a new timer is armed. Less than a whole minute left counts
            ' as reached.
            If DeviceConfiguration.MaintenanceScheduled AndAlso DateDiff(DateInterval.Minute, DateTime.Now, DeviceConfiguration.MaintenanceScheduledDate) > 0 Then
                StartMaintenanceSchedule(DeviceConfiguration.MaintenanceScheduledDate)
                Return
            End If
            ' The fixed name "EVTELIN_SCHEDULER" is passed as the username, so the audit event
            ' shows the scheduler as the actor.
            ExitMaintenanceMode("EVTELIN_SCHEDULER")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns the device to Managed, cancels any armed end timer, clears the maintenance
    ''' description, saves, and writes a Warning audit event. It returns False if the device is
    ''' being deleted or a step throws.
    ''' </summary>
    Public Function ExitMaintenanceMode(Optional Username As String = "") As Boolean
        Try
            ServerDBlog.SendErrorMessage("ExitMaintenanceMode", "ExitMaintenanceMode Called for Device : " & DeviceConfiguration.IPAddress)
            ' A device in the Deleting state is never moved back to Managed. This also means a
            ' scheduled end firing during deletion does nothing.
            If DeviceConfiguration.State = DeviceState.Deleting Then Return False
            StopMaintenanceTimer()
            DeviceConfiguration.State = DeviceState.Managed
            ' Scheduled dates are cleared only for scheduled maintenance. After immediate
            ' maintenance, MaintenanceStartDateTime keeps its last value.
            If DeviceConfiguration.MaintenanceScheduled Then
                DeviceConfiguration.MaintenanceScheduled = False
                DeviceConfiguration.MaintenanceScheduledDate = Nothing
                DeviceConfiguration.MaintenanceStartDateTime = Nothing
            End If
            DeviceConfiguration.MaintenanceDescription = ""
            SaveDeviceConfiguration(DeviceConfiguration)
            CreateEvtelinMaintAuditEvent(DeviceConfiguration.IPAddress, DeviceConfiguration.DeviceID, "Exit Maintenance Mode", Username, SeverityTypes.Warning)
            Return True
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("ExitMaintenanceMode", "Error in ExitMaintenanceMode Called for Device : " & DeviceConfiguration.IPAddress & " " & ex.Message.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Moves the device to Managed with status Up and availability monitoring on. It reloads SNMP
    ''' interfaces and monitors and stores the configuration, returning False if any step throws.
    ''' </summary>
    Public Function EnterManagement() As Boolean
        Try
            ServerDBlog.SendErrorMessage("EnterManagement", "EnterManagement Called for Device : " & DeviceConfiguration.IPAddress)
            DeviceConfiguration.State = DeviceState.Managed
            DeviceConfiguration.Status = DeviceStatus.Up 'set status to normal
            DeviceConfiguration.AvailabilityMonitorEnable = True 'start availability monitors
            ' Interfaces are re-read from the device here, so the stored list is replaced by what
            ' the device currently reports.
            DeviceConfiguration.SNMPInterfaces = getAllSNMPInterfaces()

            getAllSNMPMonitors(mIPAddress)
            ' This method stores through UpdateDeviceConfiguration, whereas the maintenance
            ' methods above use SaveDeviceConfiguration.
            UpdateDeviceConfiguration(DeviceConfiguration)
            Return True
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("EnterManagement", "Error in EnterManagement : Device : " & DeviceConfiguration.IPAddress & " " & ex.Message.ToString)
            Return False
        End Try
    End Function
#End Region

End Class
    'End SyslogHost class
