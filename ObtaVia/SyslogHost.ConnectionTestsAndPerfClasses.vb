' Holds the connection tests and WMI queries that SyslogHost runs for a single device, plus the
' handler that turns one WMI storage sample into stored statistics, data buckets, threshold checks
' and monitor status. The WMI methods share the WMIAgent field. The first call that finds it
' Nothing, with usable credentials, creates the agent, attaches the same seven event handlers and
' connects. Later calls copy credentials onto that agent and reconnect only if needed. Most
' methods report failure by returning Nothing or a status object with Status False or 0, and log
' exceptions through the WriteToErrorLog event instead of throwing.
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports PelbeVel
Imports ObtaVia.mdSyslogThresholdHandling
Imports System.ComponentModel
Imports PelbeVel.mdCSV
Imports System.DirectoryServices
Imports PelbeVel.ServerPartner
Imports PelbeVel.mdSyslogFunctions
Imports ObtaVia.mdSysLogJSON

Partial Public Class SyslogHost


    ''' <summary>
    ''' Stores one storage sample for a WMI monitor, and loss chooses the path. A loss of 0 means
    ''' the sample is valid and updates everything. A loss of 100 records that there was no WMI
    ''' instance. Any other value matches no Case, so nothing is written and the monitor keeps its
    ''' previous status. Sizes arrive in bytes and the percentages arrive already computed as whole
    ''' numbers.
    ''' </summary>
    Sub MonitorWMI_Storage_Agent(snmpconf As SNMPMonitorConfiguration, StatTime As Long, TotalSize As Long, UsedStorage As Long, freeStorage As Long, percentfree As Long, percentused As Long, loss As Integer)
        Try
            Select Case loss
                Case 0
                    ' The statistics row is written first, keyed by the configured device IP
                    ' converted with INET_ATON, and the trailing 0 is the loss value for a good
                    ' sample.
                    ServerDBlog.WriteDataDeviceStorageUsageStatisticsToDB(StatTime, INET_ATON(DeviceConfiguration.IPAddress), snmpconf.MonitorID, TotalSize, UsedStorage, freeStorage, percentfree, percentused, 0)
                    ' Each of the five bucket blocks has its own Try with an empty Catch, so a
                    ' failure on one key does not stop the other keys or the status update that
                    ' follows. A bucket found by key is updated in place, and otherwise a new one
                    ' is appended. This means this method never adds a second bucket for a key
                    ' that DataBucketKeyExist already finds.
                    Try
                        Dim foundDataBucket As DataBucket
                        foundDataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "TOTALSIZESTORAGE")
                        If Not IsNothing(foundDataBucket) Then
                            foundDataBucket.Val = TotalSize
                            foundDataBucket.DateTimeUTC = StatTime
                        Else
                            Dim DB As New DataBucket
                            DB.Key = "TOTALSIZESTORAGE"
                            DB.Description = "Total Storage size in Bytes"
                            DB.MonType = MonitorType.Storage
                            DB.Val = TotalSize
                            DB.DateTimeUTC = StatTime
                            DB.Legend = "Bytes"
                            snmpconf.DataBuckets.Add(DB)
                        End If
                    Catch ex As Exception

                    End Try
                    Try
                        Dim foundDataBucket As DataBucket
                        foundDataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "FREESTORAGE")
                        If Not IsNothing(foundDataBucket) Then
                            foundDataBucket.Val = freeStorage
                            foundDataBucket.DateTimeUTC = StatTime
                        Else
                            Dim DB As New DataBucket
                            DB.Key = "FREESTORAGE"
                            DB.Description = "Free Storage in Bytes"
                            DB.MonType = MonitorType.Storage
                            DB.Val = freeStorage
                            DB.DateTimeUTC = StatTime
                            DB.Legend = "Bytes"
                            snmpconf.DataBuckets.Add(DB)
                        End If
                    Catch ex As Exception

                    End Try
                    ' The percent buckets use the legend "%" and hold the caller's whole-number
                    ' percentage, for example 37 for 37 percent free.
                    Try
                        Dim foundDataBucket As DataBucket
                        foundDataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "FREESTORAGEPERCENT")
                        If Not IsNothing(foundDataBucket) Then
                            foundDataBucket.Val = percentfree
                            foundDataBucket.DateTimeUTC = StatTime
                        Else
                            Dim DB As New DataBucket
                            DB.Key = "FREESTORAGEPERCENT"
                            DB.Description = "Free Storage in Percent"
                            DB.MonType = MonitorType.Storage
                            DB.Val = percentfree
                            DB.DateTimeUTC = StatTime
                            DB.Legend = "%"
                            snmpconf.DataBuckets.Add(DB)
                        End If
                    Catch ex As Exception

                    End Try
                    Try
                        Dim foundDataBucket As DataBucket
                        foundDataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "USEDSTORAGE")
                        If Not IsNothing(foundDataBucket) Then
                            foundDataBucket.Val = UsedStorage
                            foundDataBucket.DateTimeUTC = StatTime
                        Else
                            Dim DB As New DataBucket
                            DB.Key = "USEDSTORAGE"
                            DB.Description = "Used Storage in Bytes"
                            DB.MonType = MonitorType.Storage
                            DB.Val = UsedStorage
                            DB.DateTimeUTC = StatTime
                            DB.Legend = "Bytes"
                            snmpconf.DataBuckets.Add(DB)
                        End If
                    Catch ex As Exception

                    End Try
                    Try
                        Dim foundDataBucket As DataBucket
                        foundDataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "USEDSTORAGEPERCENT")
                        If Not IsNothing(foundDataBucket) Then
                            foundDataBucket.Val = percentused
                            foundDataBucket.DateTimeUTC = StatTime
                        Else
                            Dim DB As New DataBucket
                            DB.Key = "USEDSTORAGEPERCENT"
                            DB.Description = "Used Storage in Percent"
                            DB.MonType = MonitorType.Storage
                            DB.Val = percentused
                            DB.DateTimeUTC = StatTime
                            DB.Legend = "%"
                            snmpconf.DataBuckets.Add(DB)
                        End If
                    Catch ex As Exception

                    End Try

                    ' Status 1 with "OK" marks a good sample. LastValue holds the used percentage,
                    ' while the threshold check below compares free values.
                    snmpconf.Status = 1
                    snmpconf.StatusText = "OK"
                    ' With percentused 62, this reads "Used 62% - Free X of Y", where X and Y are
                    ' the CalcBytesShortSizeDescr forms of freeStorage and TotalSize.
                    snmpconf.LastTextValue = "Used " & percentused & "% - Free " & CalcBytesShortSizeDescr(freeStorage) & " of " & CalcBytesShortSizeDescr(TotalSize)
                    snmpconf.LastValue = percentused

                    'WMI Error Thresholds should be implemented here in the WMI Part
                    Dim iEventEntry As Integer = 0
                    ' The event action is looked up by monitor ID, so MonitorID 17 looks for
                    ' "STORAGEMONITOR_17". With no match (index below 0), no threshold check runs.
                    iEventEntry = LogMessageEventCollection.Find("STORAGEMONITOR_" & snmpconf.MonitorID)
                    If iEventEntry >= 0 Then
                        Dim eventAction As mLogMessageEventAction = New mLogMessageEventAction
                        eventAction = LogMessageEventCollection.Item(iEventEntry)

                        ' The monitor's legend decides which value is compared. Any legend not
                        ' listed here skips the check entirely, even when an event action exists.
                        Select Case snmpconf.Legend
                            Case "TBytes", "GBytes", "MBytes", "KBytes", "Bytes"
                                ' freeStorage goes in as raw bytes whatever unit the legend names,
                                ' so "GBytes" still receives the byte count and no conversion
                                ' happens at this call. The returned configuration replaces
                                ' snmpconf, so the saves below persist any status the check set.
                                snmpconf = checkSystemMonitorThreshold(snmpconf, freeStorage, Me.DeviceConfiguration, StatTime, eventAction)
                            Case "%"
                                snmpconf = checkSystemMonitorThreshold(snmpconf, percentfree, Me.DeviceConfiguration, StatTime, eventAction)

                        End Select
                    End If

                    ' The in-memory monitor is updated before the database status, and both
                    ' receive the same snmpconf object.
                    UpdateSNMPMonitor(snmpconf)
                    ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                Case 100
                    ' A row of zeros with loss 100 records the gap in the history. LastTextValue,
                    ' LastValue and the data buckets keep whatever they held before.
                    ServerDBlog.WriteDataDeviceStorageUsageStatisticsToDB(StatTime, INET_ATON(DeviceConfiguration.IPAddress), snmpconf.MonitorID, 0, 0, 0, 0, 0, 100)
                    snmpconf.Status = 0
                    snmpconf.StatusText = "No WMI Instance"

                    UpdateSNMPMonitor(snmpconf)
                    ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
            End Select
        Catch ex As Exception
            ' On any exception the monitor goes to status 0 with the exception text and an empty
            ' LastTextValue. It is still saved both in memory and in the database, so the stored
            ' status reflects the failure.
            RaiseEvent WriteToErrorLog("Error in MonitorWMI_Storage on " & INET_NTOA(snmpconf.Device), ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""

            UpdateSNMPMonitor(snmpconf)
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try
    End Sub

    ''' <summary>
    ''' Tests WMI connectivity and returns the result as an SNMP_Data, with Status True only when
    ''' WMIConnect succeeds. An existing agent is reconfigured with the passed values. A missing
    ''' agent is created only in two cases: both username and password are non-empty, or both are
    ''' empty with Domain ".".
    ''' </summary>
    Function WMITest(Username As String, Password As String, Domain As String, WMIAgentLessEventLogMonitor As Boolean) As SNMP_Data
        Dim R As New SNMP_Data
        Try
            ' The reused agent takes the passed credentials and the device IP. It is disconnected
            ' first when connected, so that WMIConnect opens a new session with those values.
            If Not IsNothing(WMIAgent) Then
                WMIAgent.Username = Username
                WMIAgent.Password = Password
                WMIAgent.Domain = Domain
                WMIAgent.Server = Me.DeviceConfiguration.IPAddress
                WMIAgent.AgentLessEventMonitoring = WMIAgentLessEventLogMonitor
                If WMIAgent.IsConnected Then WMIAgent.Disconnect()
                If WMIAgent.WMIConnect(True) Then
                    R.StatusText = "Connected to the server via WMI"
                    R.Status = True
                Else
                    R.StatusText = "Could Not Connect to the server via WMI"
                    R.Status = False
                End If
            Else
                ' The passed username and password only choose this branch; the constructor takes
                ' DeviceConfiguration.CredentialWMI, so the new agent is built from the stored
                ' credential. Both Length calls run, so a Nothing Username or Password throws and
                ' the Catch returns Status False.
                If Username.Length > 0 And Password.Length > 0 Then

                    ' The agent's seven events are wired to this host's handlers. The same seven
                    ' AddHandler lines appear at each of the six places in this class that create
                    ' WMIAgent, so a change to the set must be made at all of them. The reuse
                    ' branches add no handlers.
                    WMIAgent = New NSWMI.WMIClass(Me.DeviceConfiguration.CredentialWMI, IPAddress, DeviceConfiguration.WMIAgentLessEventLog)
                    AddHandler WMIAgent.UpdateMonitor, AddressOf UpdateMonitorStatus
                    AddHandler WMIAgent.WriteMonitorData, AddressOf SaveMonitorDataFromAgent
                    AddHandler WMIAgent.WMIProcess, AddressOf WMIProcessHandler
                    AddHandler WMIAgent.WMIError, AddressOf WMIErrorHandler
                    AddHandler WMIAgent.WMIEventLog, AddressOf WMIEventLogHandler
                    AddHandler WMIAgent.ReturnWMIInOutAllCounters, AddressOf saveWMIInOutAllCounters
                    AddHandler WMIAgent.WMIDebug, AddressOf WMIDebugHandler
                    If WMIAgent.WMIConnect(True) Then
                        R.StatusText = "Connected to the server via WMI"
                        R.Status = True
                    Else
                        R.StatusText = "Could Not Connect to the server via WMI"
                        R.Status = False
                    End If
                ElseIf Username.Length = 0 And Password.Length = 0 And Domain = "." Then
                    WMIAgent = New NSWMI.WMIClass(Me.DeviceConfiguration.CredentialWMI, IPAddress, DeviceConfiguration.WMIAgentLessEventLog)
                    AddHandler WMIAgent.UpdateMonitor, AddressOf UpdateMonitorStatus
                    AddHandler WMIAgent.WriteMonitorData, AddressOf SaveMonitorDataFromAgent
                    AddHandler WMIAgent.WMIProcess, AddressOf WMIProcessHandler
                    AddHandler WMIAgent.WMIError, AddressOf WMIErrorHandler
                    AddHandler WMIAgent.WMIEventLog, AddressOf WMIEventLogHandler
                    AddHandler WMIAgent.ReturnWMIInOutAllCounters, AddressOf saveWMIInOutAllCounters
                    AddHandler WMIAgent.WMIDebug, AddressOf WMIDebugHandler
                    If WMIAgent.WMIConnect(True) Then
                        R.StatusText = "Connected to the server via WMI"
                        R.Status = True
                    Else
                        R.StatusText = "Could Not Connect to the server via WMI"
                        R.Status = False
                    End If
                End If
            End If
            Return R
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("WMITest", ex.Message.ToString)
            R.Status = False
            R.StatusText = ex.Message
            Return R
        End Try
    End Function

    ''' <summary>
    ''' Queries one WMI class and instance for Monitor through a short-lived agent. The WMIAgent
    ''' field is left untouched and no handlers are attached, so events raised by this agent reach
    ''' no handler in this class.
    ''' </summary>
    Function WMITestgetDataFromClassAndInstanceReturnMonitor(Monitor As SNMPMonitorConfiguration) As SNMPMonitorConfiguration
        Dim R As New SNMP_Data
        Dim TmpWMIAgent As NSWMI.WMIClass

        Try

            ' When CredentialWMI_ID is Nothing or empty, no agent is built and Exit Function
            ' returns Nothing, the same value the Catch returns.
            If Not String.IsNullOrEmpty(DeviceConfiguration.CredentialWMI_ID) Then

                TmpWMIAgent = New NSWMI.WMIClass(DeviceConfiguration.CredentialWMI, Me.IPAddress, DeviceConfiguration.WMIAgentLessEventLog)
                If TmpWMIAgent.WMIConnect(True) Then
                    ' On success the monitor produced by the agent's query is returned as is. On a
                    ' failed connection the passed Monitor comes back with Status 0 and a fixed
                    ' message.
                    Return TmpWMIAgent.WMIgetDataFromClassAndInstanceReturnMonitor(Monitor)
                Else
                    Monitor.Status = 0
                    Monitor.StatusText = "Could Not Connect to the server via WMI"
                    Return Monitor
                End If
            End If
            Exit Function
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("WMITestgetDataFromClassAndInstanceReturnMonitor", ex.Message.ToString)
            Return Nothing
        Finally
            ' Finally runs after the return value has been computed and only drops the local
            ' reference; no Disconnect is called on the temporary agent.
            TmpWMIAgent = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Stores the given VMware credential on the device configuration and reports the VMware
    ''' agent's connection state and status message.
    ''' </summary>
    Function VMwareTest(Credentials As DeviceCredential) As SNMP_Data
        Dim R As New SNMP_Data
        Try
            ' Only when no VMAgent exists does InitVMAgent run, so only then is a connection built
            ' with the new credential. A Nothing Credentials throws on .ID and the Catch returns
            ' Status False.
            If IsNothing(Me.VMAgent) Then
                Me.DeviceConfiguration.CredentialVMware = Credentials
                Me.DeviceConfiguration.CredentialVMware_ID = Credentials.ID
                Me.InitVMAgent()
                If VMAgent.isConnected Then
                    R.Status = True
                    R.StatusText = VMAgent.StatusMessage
                Else
                    R.Status = False
                    R.StatusText = VMAgent.StatusMessage
                End If
            Else
                ' With an existing agent, the credential is only stored. The current connection
                ' state is reported as it is, with no reconnect using the new values.
                Me.DeviceConfiguration.CredentialVMware = Credentials
                Me.DeviceConfiguration.CredentialVMware_ID = Credentials.ID
                If VMAgent.isConnected Then
                    R.Status = True
                    R.StatusText = VMAgent.StatusMessage
                Else
                    R.Status = False
                    R.StatusText = VMAgent.StatusMessage
                End If
            End If
            Return R
        Catch ex As Exception
            R.Status = False
            R.StatusText = "Error in VMwareTest " & ex.Message
            Return R
        End Try
    End Function

    ''' <summary>
    ''' Returns the list of WMI class names from the device's agent. It returns Nothing when there
    ''' is no usable credential, when the connection fails, or when an exception occurs.
    ''' </summary>
    Function WMIgetPerformanceClasses() As List(Of String)
        Try

            If Not IsNothing(WMIAgent) Then
                ' Reusing the agent requires a stored CredentialWMI, whose username, password and
                ' domain are copied onto it before any connect.
                If Not IsNothing(DeviceConfiguration.CredentialWMI) Then
                    WMIAgent.Username = DeviceConfiguration.CredentialWMI.Username
                    WMIAgent.Password = DeviceConfiguration.CredentialWMI.Password
                    WMIAgent.Domain = DeviceConfiguration.CredentialWMI.Domain
                    WMIAgent.Server = DeviceConfiguration.IPAddress
                    ' A connect is tried only when the agent is not already connected. The result
                    ' is judged by IsConnected afterwards rather than by WMIConnect's return
                    ' value.
                    If WMIAgent.IsConnected = False Then
                        WMIAgent.WMIConnect(True)
                        If WMIAgent.IsConnected = False Then
                            Return Nothing
                        End If
                    End If
                Else
                    Return Nothing
                End If

                Return WMIAgent.WMIgetAllClasses
            Else
                ' Uses And, not AndAlso, so both Length calls always run. A Nothing field throws,
                ' and the Catch logs it and returns Nothing.
                If DeviceConfiguration.WMIUsername.Length > 0 And DeviceConfiguration.WMIPassword.Length > 0 Then
                    ' The gate checks DeviceConfiguration.WMIUsername and WMIPassword, but the
                    ' agent is built from CredentialWMI. When either length is 0 no agent is
                    ' created, and the function falls through to return Nothing.
                    WMIAgent = New NSWMI.WMIClass(DeviceConfiguration.CredentialWMI, IPAddress, DeviceConfiguration.WMIAgentLessEventLog)
                    AddHandler WMIAgent.UpdateMonitor, AddressOf UpdateMonitorStatus
                    AddHandler WMIAgent.WriteMonitorData, AddressOf SaveMonitorDataFromAgent
                    AddHandler WMIAgent.WMIProcess, AddressOf WMIProcessHandler
                    AddHandler WMIAgent.WMIError, AddressOf WMIErrorHandler
                    AddHandler WMIAgent.WMIEventLog, AddressOf WMIEventLogHandler
                    AddHandler WMIAgent.ReturnWMIInOutAllCounters, AddressOf saveWMIInOutAllCounters
                    AddHandler WMIAgent.WMIDebug, AddressOf WMIDebugHandler
                    If WMIAgent.WMIConnect(True) Then
                        Return WMIAgent.WMIgetAllClasses
                    Else
                        Return Nothing
                    End If
                End If
            End If

        Catch ex As Exception
            RaiseEvent WriteToErrorLog("WMIgetPerformanceClasses", ex.Message.ToString)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Does the same as WMIgetPerformanceClasses but returns WMIClassInformation entries. The Catch
    ''' has no Return, so an exception, like a failed credential gate, ends the function with the
    ''' default Nothing.
    ''' </summary>
    Function WMIgetPerformanceClassesAsWMIClassInformation() As List(Of WMIClassInformation)
        Try

            If Not IsNothing(WMIAgent) Then
                If Not IsNothing(DeviceConfiguration.CredentialWMI) Then
                    WMIAgent.Username = DeviceConfiguration.CredentialWMI.Username
                    WMIAgent.Password = DeviceConfiguration.CredentialWMI.Password
                    WMIAgent.Domain = DeviceConfiguration.CredentialWMI.Domain
                    WMIAgent.Server = DeviceConfiguration.IPAddress
                    If WMIAgent.IsConnected = False Then
                        WMIAgent.WMIConnect(True)
                        If WMIAgent.IsConnected = False Then
                            Return Nothing
                        End If
                    End If
                Else
                    Return Nothing
                End If

                Return WMIAgent.WMIgetAllClassesByListOfWMIClassInformation
            Else
                If DeviceConfiguration.WMIUsername.Length > 0 And DeviceConfiguration.WMIPassword.Length > 0 Then
                    WMIAgent = New NSWMI.WMIClass(DeviceConfiguration.CredentialWMI, IPAddress, DeviceConfiguration.WMIAgentLessEventLog)
                    AddHandler WMIAgent.UpdateMonitor, AddressOf UpdateMonitorStatus
                    AddHandler WMIAgent.WriteMonitorData, AddressOf SaveMonitorDataFromAgent
                    AddHandler WMIAgent.WMIProcess, AddressOf WMIProcessHandler
                    AddHandler WMIAgent.WMIError, AddressOf WMIErrorHandler
                    AddHandler WMIAgent.WMIEventLog, AddressOf WMIEventLogHandler
                    AddHandler WMIAgent.ReturnWMIInOutAllCounters, AddressOf saveWMIInOutAllCounters
                    AddHandler WMIAgent.WMIDebug, AddressOf WMIDebugHandler
                    If WMIAgent.WMIConnect(True) Then
                        Return WMIAgent.WMIgetAllClassesByListOfWMIClassInformation
                    Else
                        Return Nothing
                    End If
                End If
            End If

        Catch ex As Exception
            RaiseEvent WriteToErrorLog("WMIgetPerformanceClassesAsWMIClassInformation", ex.Message.ToString)
        End Try

    End Function


    ''' <summary>
    ''' Lists the counter names of one WMI class. Unlike the class lookups above, the reused agent
    ''' takes WMIUsername, WMIPassword and WMIDomain straight from the device configuration, with no
    ''' check on CredentialWMI.
    ''' </summary>
    Function WMIgetPerformanceCountersFromClass(WMIClass As String) As List(Of String)
        Try

            If Not IsNothing(WMIAgent) Then
                WMIAgent.Username = DeviceConfiguration.WMIUsername
                WMIAgent.Password = DeviceConfiguration.WMIPassword
                WMIAgent.Domain = DeviceConfiguration.WMIDomain
                WMIAgent.Server = DeviceConfiguration.IPAddress
                If WMIAgent.IsConnected = False Then
                    WMIAgent.WMIConnect(True)
                    If WMIAgent.IsConnected = False Then
                        Return Nothing
                    End If
                End If

                ' WMIClass is passed to the agent unchecked, so an empty or unknown name is left
                ' entirely to WMIgetAllCountersFromClass.
                Return WMIAgent.WMIgetAllCountersFromClass(WMIClass)
            Else
                If DeviceConfiguration.WMIUsername.Length > 0 And DeviceConfiguration.WMIPassword.Length > 0 Then
                    WMIAgent = New NSWMI.WMIClass(DeviceConfiguration.CredentialWMI, IPAddress, DeviceConfiguration.WMIAgentLessEventLog)
                    AddHandler WMIAgent.UpdateMonitor, AddressOf UpdateMonitorStatus
                    AddHandler WMIAgent.WriteMonitorData, AddressOf SaveMonitorDataFromAgent
                    AddHandler WMIAgent.WMIProcess, AddressOf WMIProcessHandler
                    AddHandler WMIAgent.WMIError, AddressOf WMIErrorHandler
                    AddHandler WMIAgent.WMIEventLog, AddressOf WMIEventLogHandler
                    AddHandler WMIAgent.ReturnWMIInOutAllCounters, AddressOf saveWMIInOutAllCounters
                    AddHandler WMIAgent.WMIDebug, AddressOf WMIDebugHandler
                    If WMIAgent.WMIConnect(True) Then
                        Return WMIAgent.WMIgetAllCountersFromClass(WMIClass)
                    Else
                        Return Nothing
                    End If
                End If
            End If

        Catch ex As Exception
            RaiseEvent WriteToErrorLog("WMIgetPerformanceCountersFromClass", ex.Message.ToString)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Does the same as WMIgetPerformanceCountersFromClass but returns WMICounterInformation
    ''' entries. As in the WMIClassInformation variant, the Catch only logs, so an exception yields
    ''' the default Nothing.
    ''' </summary>
    Function WMIgetPerformanceCountersFromClassAsWMICounterInformation(WMIClass As String) As List(Of WMICounterInformation)
        Try

            If Not IsNothing(WMIAgent) Then
                WMIAgent.Username = DeviceConfiguration.WMIUsername
                WMIAgent.Password = DeviceConfiguration.WMIPassword
                WMIAgent.Domain = DeviceConfiguration.WMIDomain
                WMIAgent.Server = DeviceConfiguration.IPAddress
                If WMIAgent.IsConnected = False Then
                    WMIAgent.WMIConnect(True)
                    If WMIAgent.IsConnected = False Then
                        Return Nothing
                    End If
                End If

                Return WMIAgent.WMIgetAllCountersFromClassAsList(WMIClass)
            Else
                If DeviceConfiguration.WMIUsername.Length > 0 And DeviceConfiguration.WMIPassword.Length > 0 Then
                    WMIAgent = New NSWMI.WMIClass(DeviceConfiguration.CredentialWMI, IPAddress, DeviceConfiguration.WMIAgentLessEventLog)
                    AddHandler WMIAgent.UpdateMonitor, AddressOf UpdateMonitorStatus
                    AddHandler WMIAgent.WriteMonitorData, AddressOf SaveMonitorDataFromAgent
                    AddHandler WMIAgent.WMIProcess, AddressOf WMIProcessHandler
                    AddHandler WMIAgent.WMIError, AddressOf WMIErrorHandler
                    AddHandler WMIAgent.WMIEventLog, AddressOf WMIEventLogHandler
                    AddHandler WMIAgent.ReturnWMIInOutAllCounters, AddressOf saveWMIInOutAllCounters
                    AddHandler WMIAgent.WMIDebug, AddressOf WMIDebugHandler
                    If WMIAgent.WMIConnect(True) Then
                        Return WMIAgent.WMIgetAllCountersFromClassAsList(WMIClass)
                    Else
                        Return Nothing
                    End If
                End If
            End If

        Catch ex As Exception
            RaiseEvent WriteToErrorLog("WMIgetPerformanceCountersFromClassAsWMICounterInformation", ex.Message.ToString)
        End Try

    End Function


End Class
