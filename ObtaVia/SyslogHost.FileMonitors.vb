' Samples file-related monitors on a remote Windows host over WMI (existence, last-modified age
' and file count) and records each result. The three polling methods lazily create the shared
' WMIAgent and its event handlers, query it, then follow the same steps: write a data row, create
' or update a keyed DataBucket on the monitor, set status fields, run a threshold check if an
' event action is registered, and persist the status. The two _Agent methods take the same path
' for a value an agent has already put into LastValue, using MonitorUTCTime instead of a passed
' StatTime. They also call UpdateSNMPMonitor before the status is saved.
#Region "Imports"
Imports PelbeVel
Imports NSWMI
Imports NSPIXActions
Imports System.Threading
#End Region

Partial Public Class SyslogHost

#Region "Public Properties"

#End Region

    ''' <summary>
    ''' Records whether the file named by snmpconf.OID exists, using the WMIAgent result code. A
    ''' result of 1 means present, 0 absent and -1 no data; any other code writes nothing. Both 1
    ''' and 0 count as a successful sample (Status 1), so a missing file is reported through the
    ''' "Not Exist" text and the threshold check, not as a monitor failure.
    ''' </summary>
    Public Sub MonitorWMI_FileExist(snmpconf As SNMPMonitorConfiguration, StatTime As Long)
        ' Starts at 0 so the disconnected branch below records a value of 0 without ever querying
        ' the agent.
        Dim result As Integer = 0
        Try
            ' The agent is created once and kept in the shared WMIAgent field; FileLastModified
            ' and FileCount carry the same block, so whichever runs first creates it and wires the
            ' seven event handlers. Handlers are added only when the object is created here, which
            ' keeps them from being attached twice on later polls.
            If IsNothing(WMIAgent) Then
                WMIAgent = New WMIClass(DeviceConfiguration.CredentialWMI, IPAddress, DeviceConfiguration.WMIAgentLessEventLog)
                AddHandler WMIAgent.UpdateMonitor, AddressOf UpdateMonitorStatus
                AddHandler WMIAgent.WriteMonitorData, AddressOf SaveMonitorDataFromAgent
                AddHandler WMIAgent.WMIProcess, AddressOf WMIProcessHandler
                AddHandler WMIAgent.WMIError, AddressOf WMIErrorHandler
                AddHandler WMIAgent.WMIEventLog, AddressOf WMIEventLogHandler
                AddHandler WMIAgent.ReturnWMIInOutAllCounters, AddressOf saveWMIInOutAllCounters
                AddHandler WMIAgent.WMIDebug, AddressOf WMIDebugHandler
            End If
            ' When the agent is not connected, no query is made and the Else branch reports the
            ' agent's LoginStatus text instead.
            If WMIAgent.IsConnected Then
                result = WMIAgent.WMIgetFileExist(snmpconf.OID)
                If result = 1 Then
                    mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, result, "Exist", 0, 0)
                    Dim index As Integer
                    Try
                        ' DataBucketKeyExist is used here as a lookup that returns the bucket with
                        ' key "FILEEXIST" or Nothing, so each monitor keeps at most one such
                        ' bucket from this code and later samples overwrite it in place.
                        Dim bucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FILEEXIST")
                        If Not IsNothing(bucket) Then
                            bucket.Val = result
                            bucket.TextVal = "Exist"
                            bucket.DateTimeUTC = StatTime
                        Else
                            Dim newBucket As New DataBucket
                            newBucket.Key = "FILEEXIST"
                            newBucket.Description = "File Exist - " & snmpconf.OID
                            newBucket.MonType = MonitorType.FileExist
                            newBucket.Val = result
                            newBucket.TextVal = "Exist"
                            newBucket.DateTimeUTC = StatTime
                            newBucket.Legend = "State"
                            ' A new bucket carries a description and a "State" legend built from
                            ' the path in OID; updates to an existing bucket only refresh value,
                            ' text and time.
                            snmpconf.DataBuckets.Add(newBucket)
                        End If
                    Catch bucketEx As Exception
                    End Try
                    ' Status and LastTextValue are set before the threshold check, because the
                    ' string-based check reads LastTextValue and may replace these fields in the
                    ' object it returns.
                    snmpconf.Status = 1
                    snmpconf.StatusText = "OK"
                    snmpconf.LastValue = result
                    snmpconf.LastTextValue = "Exist"
                    index = 0
                    ' Event actions are looked up by a key built from the monitor ID, e.g.
                    ' MonitorID 42 gives "FILEEXISTMONITOR_42"; a negative index means no action
                    ' is configured and the threshold check is skipped.
                    index = LogMessageEventCollection.Find("FILEEXISTMONITOR_" & CStr(snmpconf.MonitorID))
                    If Not index < 0 Then
                        Dim eventAction As New mLogMessageEventAction
                        eventAction = LogMessageEventCollection(index)
                        ' The handler returns a configuration object that replaces snmpconf, so
                        ' any status or text it sets is what gets persisted on the next line.
                        snmpconf = mdThresholdHandler.checkStringBasedMonitorThreshold(snmpconf, snmpconf.LastTextValue, DeviceConfiguration, StatTime, eventAction)
                    End If
                    mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                ElseIf result = 0 Then
                    ' Mirrors the 1 branch with text "Not Exist"; the value stored is 0.
                    mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, result, "Not Exist", 0, 0)
                    Dim index As Integer
                    Try
                        Dim bucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FILEEXIST")
                        If Not IsNothing(bucket) Then
                            bucket.Val = result
                            bucket.TextVal = "Not Exist"
                            bucket.DateTimeUTC = StatTime
                        Else
                            Dim newBucket As New DataBucket
                            newBucket.Key = "FILEEXIST"
                            newBucket.Description = "File Exist - " & snmpconf.OID
                            newBucket.MonType = MonitorType.FileExist
                            newBucket.Val = result
                            newBucket.TextVal = "Not Exist"
                            newBucket.DateTimeUTC = StatTime
                            newBucket.Legend = "State"
                            snmpconf.DataBuckets.Add(newBucket)
                        End If
                    Catch bucketEx As Exception
                    End Try
                    snmpconf.Status = 1
                    snmpconf.StatusText = "OK"
                    snmpconf.LastValue = result
                    snmpconf.LastTextValue = "Not Exist"
                    index = 0
                    index = LogMessageEventCollection.Find("FILEEXISTMONITOR_" & CStr(snmpconf.MonitorID))
                    If Not index < 0 Then
                        Dim eventAction As New mLogMessageEventAction
                        eventAction = LogMessageEventCollection(index)
                        snmpconf = mdThresholdHandler.checkStringBasedMonitorThreshold(snmpconf, snmpconf.LastTextValue, DeviceConfiguration, StatTime, eventAction)
                    End If
                    mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                ElseIf result = -1 Then
                    ' No data from the agent is recorded with an empty text and 100 in the sixth
                    ' argument, and Status 0; LastValue and LastTextValue keep their previous
                    ' values.
                    mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, result, "", 100, 0)
                    snmpconf.Status = 0
                    snmpconf.StatusText = "No data retrieved"
                    mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                End If
            Else
                ' result is still 0 here because no query ran, so the row carries 0 with the same
                ' 100 argument as the no-data case.
                mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, result, "", 100, 0)
                snmpconf.Status = 0
                snmpconf.StatusText = WMIAgent.LoginStatus
                mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
            End If
        Catch ex As Exception
            ' On any exception the monitor is marked failed with the exception message and
            ' LastTextValue cleared, and that status is still written to the database; LastValue
            ' is left as it was.
            RaiseEvent WriteToErrorLog("Error in MonitorWMI_FileExist ", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try
    End Sub

    ''' <summary>
    ''' Measures how long ago the file in OID was last modified and records the age in seconds, e.g.
    ''' a file modified 90 minutes before the poll gives 5400.
    ''' </summary>
    Public Sub MonitorWMI_FileLastModified(snmpconf As SNMPMonitorConfiguration, StatTime As Long)
        ' Never assigned unless the agent reports success, so it keeps DateTime.MinValue, which
        ' the check below treats as "no date received".
        Dim lastModified As DateTime
        Dim age As TimeSpan
        Try
            If IsNothing(WMIAgent) Then
                WMIAgent = New WMIClass(DeviceConfiguration.CredentialWMI, IPAddress, DeviceConfiguration.WMIAgentLessEventLog)
                AddHandler WMIAgent.UpdateMonitor, AddressOf UpdateMonitorStatus
                AddHandler WMIAgent.WriteMonitorData, AddressOf SaveMonitorDataFromAgent
                AddHandler WMIAgent.WMIProcess, AddressOf WMIProcessHandler
                AddHandler WMIAgent.WMIError, AddressOf WMIErrorHandler
                AddHandler WMIAgent.WMIEventLog, AddressOf WMIEventLogHandler
                AddHandler WMIAgent.ReturnWMIInOutAllCounters, AddressOf saveWMIInOutAllCounters
                AddHandler WMIAgent.WMIDebug, AddressOf WMIDebugHandler
            End If
            If WMIAgent.IsConnected Then
                Dim actionResult As ActionResult
                ' A non-empty WQL field is passed to the agent as the second argument; otherwise
                ' an empty string is passed, so both branches call the same agent method.
                If Not String.IsNullOrEmpty(snmpconf.WQL) Then
                    actionResult = WMIAgent.WMIgetFileLastModified(snmpconf.OID, snmpconf.WQL)
                    ' The first entry of DataString holds the date string, which
                    ' WMIDateStringToDateTime turns into a DateTime.
                    If actionResult.Status Then lastModified = WMIAgent.WMIDateStringToDateTime(actionResult.DataString(0))
                Else
                    actionResult = WMIAgent.WMIgetFileLastModified(snmpconf.OID, "")
                    If actionResult.Status Then lastModified = WMIAgent.WMIDateStringToDateTime(actionResult.DataString(0))
                End If
                ' Any date that was parsed counts as success, including one later than now, which
                ' gives a negative age.
                If lastModified <> DateTime.MinValue Then
                    ' Age is measured against local DateTime.Now, not StatTime, so the stored
                    ' seconds reflect the moment this line runs.
                    age = DateTime.Now.Subtract(lastModified)
                    ' The text shows the modification time as short date plus long time in the
                    ' current culture, next to the numeric age.
                    mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, age.TotalSeconds, lastModified.ToShortDateString() & " " & lastModified.ToLongTimeString(), 0, 0)
                    Dim index As Integer
                    Try
                        Dim bucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FILELASTMODIFIED")
                        If Not IsNothing(bucket) Then
                            bucket.Val = age.TotalSeconds
                            bucket.TextVal = "Last Modified " & lastModified.ToShortDateString() & " " & lastModified.ToLongTimeString()
                            bucket.DateTimeUTC = StatTime
                        Else
                            Dim newBucket As New DataBucket
                            newBucket.Key = "FILELASTMODIFIED"
                            newBucket.Description = "File last modified - " & snmpconf.OID
                            newBucket.MonType = MonitorType.FileLastModified
                            newBucket.Val = age.TotalSeconds
                            newBucket.TextVal = "Last Modified " & lastModified.ToShortDateString() & " " & lastModified.ToLongTimeString()
                            newBucket.DateTimeUTC = StatTime
                            ' The "Timespan" legend marks the bucket value as an age in seconds
                            ' rather than a state.
                            newBucket.Legend = "Timespan"
                            snmpconf.DataBuckets.Add(newBucket)
                        End If
                    Catch bucketEx As Exception
                    End Try
                    snmpconf.Status = 1
                    snmpconf.StatusText = "OK"
                    ' LastValue holds the age in seconds, and that number is what the numeric
                    ' threshold check below compares.
                    snmpconf.LastValue = age.TotalSeconds
                    snmpconf.LastTextValue = "Last Modified " & lastModified.ToShortDateString() & " " & lastModified.ToLongTimeString()
                    index = 0
                    index = LogMessageEventCollection.Find("FILELASTMODIFIEDMONITOR_" & CStr(snmpconf.MonitorID))
                    If Not index < 0 Then
                        Dim eventAction As New mLogMessageEventAction
                        eventAction = LogMessageEventCollection(index)
                        ' Unlike the existence monitor, this uses the numeric system threshold
                        ' check on the age, so alerts depend on how stale the file is.
                        snmpconf = mdThresholdHandler.checkSystemMonitorThreshold(snmpconf, snmpconf.LastValue, DeviceConfiguration, StatTime, eventAction)
                    End If
                    mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                Else
                    ' Missing date is written as value 0 with text "No Datetime" and 0 in the
                    ' sixth argument, unlike the disconnected case below which passes 100.
                    mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0.0, "No Datetime", 0, 0)
                    Try
                        Dim bucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FILELASTMODIFIED")
                        If Not IsNothing(bucket) Then
                            bucket.Val = 0.0
                            bucket.TextVal = "No Datetime"
                            bucket.DateTimeUTC = StatTime
                        Else
                            Dim newBucket As New DataBucket
                            newBucket.Key = "FILELASTMODIFIED"
                            newBucket.Description = "File Last Modified - " & snmpconf.OID
                            newBucket.MonType = MonitorType.FileLastModified
                            newBucket.Val = 0.0
                            ' A newly created bucket gets a longer message than an updated one,
                            ' which is set to "No Datetime".
                            newBucket.TextVal = "No Last Modified Datetime received"
                            newBucket.DateTimeUTC = StatTime
                            newBucket.Legend = "Timespan"
                            snmpconf.DataBuckets.Add(newBucket)
                        End If
                    Catch bucketEx As Exception
                    End Try
                    ' With no date the monitor is marked failed and no threshold check runs.
                    snmpconf.Status = 0
                    snmpconf.StatusText = "Monitor failed to get Last modifed date"
                    snmpconf.LastValue = 0.0
                    snmpconf.LastTextValue = "No Datetime"
                    mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                End If
            Else
                ' Disconnected agent: a 0 value is recorded with the 100 argument and the agent's
                ' LoginStatus becomes the status text.
                mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0.0, "No Datetime", 100, 0)
                snmpconf.Status = 0
                snmpconf.StatusText = WMIAgent.LoginStatus
                mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
            End If
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in MonitorWMI_FileLastModified ", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try
    End Sub

    ''' <summary>
    ''' Handles a last-modified sample delivered by an agent, where LastValue already holds the age
    ''' in seconds and MonitorUTCTime the sample time. No WMI query is made here.
    ''' </summary>
    Public Sub MonitorWMI_FileLastModified_Agent(snmpconf As SNMPMonitorConfiguration)
        Try
            ' Only a strictly positive age counts as a valid sample; an age of exactly 0 or below
            ' is treated as "No Datetime".
            If snmpconf.LastValue > 0.0 Then
                ' The agent-supplied LastTextValue is stored unchanged as the row text and bucket
                ' text.
                mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, snmpconf.MonitorUTCTime, snmpconf.MonitorID, snmpconf.LastValue, snmpconf.LastTextValue, 0, 0)
                Dim index As Integer
                Try
                    Dim bucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FILELASTMODIFIED")
                    If Not IsNothing(bucket) Then
                        bucket.Val = snmpconf.LastValue
                        bucket.TextVal = snmpconf.LastTextValue
                        bucket.DateTimeUTC = snmpconf.MonitorUTCTime
                    Else
                        Dim newBucket As New DataBucket
                        newBucket.Key = "FILELASTMODIFIED"
                        newBucket.Description = "File last modified - " & snmpconf.OID
                        newBucket.MonType = MonitorType.FileLastModified
                        newBucket.Val = snmpconf.LastValue
                        newBucket.TextVal = snmpconf.LastTextValue
                        newBucket.DateTimeUTC = snmpconf.MonitorUTCTime
                        newBucket.Legend = "Timespan"
                        snmpconf.DataBuckets.Add(newBucket)
                    End If
                Catch bucketEx As Exception
                End Try
                snmpconf.Status = 1
                snmpconf.StatusText = "OK"
                snmpconf.LastValue = snmpconf.LastValue
                snmpconf.LastTextValue = snmpconf.LastTextValue
                index = 0
                index = LogMessageEventCollection.Find("FILELASTMODIFIEDMONITOR_" & CStr(snmpconf.MonitorID))
                If Not index < 0 Then
                    Dim eventAction As New mLogMessageEventAction
                    eventAction = LogMessageEventCollection(index)
                    ' Same numeric threshold check as the polling method, timed with the agent's
                    ' MonitorUTCTime.
                    snmpconf = mdThresholdHandler.checkSystemMonitorThreshold(snmpconf, snmpconf.LastValue, DeviceConfiguration, snmpconf.MonitorUTCTime, eventAction)
                End If
                ' UpdateSNMPMonitor is called on every outcome, including errors, before the
                ' status is written to the database.
                UpdateSNMPMonitor(snmpconf)
                mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
            Else
                ' Mirrors the polling method's no-date branch, timed with MonitorUTCTime instead
                ' of StatTime.
                mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, snmpconf.MonitorUTCTime, snmpconf.MonitorID, 0.0, "No Datetime", 0, 0)
                Try
                    Dim bucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FILELASTMODIFIED")
                    If Not IsNothing(bucket) Then
                        bucket.Val = 0.0
                        bucket.TextVal = "No Datetime"
                        bucket.DateTimeUTC = snmpconf.MonitorUTCTime
                    Else
                        Dim newBucket As New DataBucket
                        newBucket.Key = "FILELASTMODIFIED"
                        newBucket.Description = "File Last Modified - " & snmpconf.OID
                        newBucket.MonType = MonitorType.FileLastModified
                        newBucket.Val = 0.0
                        newBucket.TextVal = "No Last Modified Datetime received"
                        newBucket.DateTimeUTC = snmpconf.MonitorUTCTime
                        newBucket.Legend = "Timespan"
                        snmpconf.DataBuckets.Add(newBucket)
                    End If
                Catch bucketEx As Exception
                End Try
                snmpconf.Status = 0
                snmpconf.StatusText = "Monitor failed to get Last modifed date"
                snmpconf.LastValue = 0.0
                snmpconf.LastTextValue = "No Datetime"
                UpdateSNMPMonitor(snmpconf)
                mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
            End If
        Catch ex As Exception
            ' The logged method name is the one used by the polling version, so log entries from
            ' both paths read the same.
            RaiseEvent WriteToErrorLog("Error in MonitorWMI_FileLastModified ", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            UpdateSNMPMonitor(snmpconf)
            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try
    End Sub

    ''' <summary>
    ''' Counts files under the folder path in OID, optionally including subfolders, and records the
    ''' count as a counter-type sample.
    ''' </summary>
    Public Sub MonitorWMI_FileCount(snmpconf As SNMPMonitorConfiguration, StatTime As Long)
        Dim fileCount As Integer = 0
        Dim options As String()
        ' Defaults to False, which is the value used when WQL is empty.
        Dim includeSubfolders As Boolean
        Try
            If IsNothing(WMIAgent) Then
                WMIAgent = New WMIClass(DeviceConfiguration.CredentialWMI, IPAddress, DeviceConfiguration.WMIAgentLessEventLog)
                AddHandler WMIAgent.UpdateMonitor, AddressOf UpdateMonitorStatus
                AddHandler WMIAgent.WriteMonitorData, AddressOf SaveMonitorDataFromAgent
                AddHandler WMIAgent.WMIProcess, AddressOf WMIProcessHandler
                AddHandler WMIAgent.WMIError, AddressOf WMIErrorHandler
                AddHandler WMIAgent.WMIEventLog, AddressOf WMIEventLogHandler
                AddHandler WMIAgent.ReturnWMIInOutAllCounters, AddressOf saveWMIInOutAllCounters
                AddHandler WMIAgent.WMIDebug, AddressOf WMIDebugHandler
            End If
            If WMIAgent.IsConnected Then
                If Not String.IsNullOrEmpty(snmpconf.WQL) Then
                    ' WQL is read as a comma-separated option list whose first item controls
                    ' recursion, e.g. "TRUE,x" includes subfolders.
                    options = Split(snmpconf.WQL, ",")
                    ' The match is exact and case-sensitive, so "True" or "true" leaves subfolders
                    ' excluded.
                    If options(0) = "TRUE" Then
                        includeSubfolders = True
                    Else
                        includeSubfolders = False
                    End If
                End If
                fileCount = WMIAgent.WMIgetFileCount(snmpconf.OID, includeSubfolders)
                ' Zero is a valid count and is recorded normally; -1 is handled as "no data"
                ' below, and any other negative value matches neither branch and records nothing.
                If Not fileCount < 0 Then
                    mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, fileCount, "", 0, 0)
                    Dim index As Integer
                    Try
                        Dim bucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FILECOUNT")
                        If Not IsNothing(bucket) Then
                            bucket.Val = fileCount
                            bucket.DateTimeUTC = StatTime
                        Else
                            Dim newBucket As New DataBucket
                            newBucket.Key = "FILECOUNT"
                            newBucket.Description = "Total File Count - " & snmpconf.OID
                            ' File counts are stored with the Counter type and an "Nr" legend,
                            ' unlike the State and Timespan buckets of the other monitors.
                            newBucket.MonType = MonitorType.Counter
                            newBucket.Val = fileCount
                            newBucket.DateTimeUTC = StatTime
                            newBucket.Legend = "Nr"
                            snmpconf.DataBuckets.Add(newBucket)
                        End If
                    Catch bucketEx As Exception
                    End Try
                    snmpconf.Status = 1
                    snmpconf.StatusText = "OK"
                    ' LastValue and LastTextValue both mirror the count, e.g. 17 becomes 17.0 and
                    ' "17".
                    snmpconf.LastValue = CDbl(fileCount.ToString())
                    snmpconf.LastTextValue = fileCount.ToString()
                    index = 0
                    index = LogMessageEventCollection.Find("FILECOUNTMONITOR_" & CStr(snmpconf.MonitorID))
                    If Not index < 0 Then
                        Dim eventAction As New mLogMessageEventAction
                        eventAction = LogMessageEventCollection(index)
                        ' The integer count itself is passed as the threshold value.
                        snmpconf = mdThresholdHandler.checkSystemMonitorThreshold(snmpconf, fileCount, DeviceConfiguration, StatTime, eventAction)
                    End If
                    mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                ElseIf fileCount = -1 Then
                    ' -1 is stored as the value itself, with the 100 argument and Status 0.
                    mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, fileCount, "", 100, 0)
                    snmpconf.Status = 0
                    snmpconf.StatusText = "No data retrieved"
                    mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                End If
            Else
                ' fileCount is still 0 here because no query ran.
                mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, fileCount, "", 100, 0)
                snmpconf.Status = 0
                snmpconf.StatusText = WMIAgent.LoginStatus
                mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
            End If
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in MonitorWMI_FileCount ", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try
    End Sub

    ''' <summary>
    ''' Handles a file count delivered by an agent in LastValue, timed by MonitorUTCTime, and
    ''' follows the same branches as the polling method.
    ''' </summary>
    Public Sub MonitorWMI_FileCount_Agent(snmpconf As SNMPMonitorConfiguration)
        Dim fileCount As Integer = 0
        Try
            ' CInt rounds a fractional value to the nearest integer, with halves going to the even
            ' neighbour (12.5 gives 12). A value too large for Integer throws and is handled by
            ' the Catch below.
            fileCount = CInt(snmpconf.LastValue)
            ' As in the polling method, zero counts as valid and only -1 is reported as no data;
            ' other negatives record nothing.
            If Not fileCount < 0 Then
                mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, snmpconf.MonitorUTCTime, snmpconf.MonitorID, fileCount, "", 0, 0)
                Dim index As Integer
                Try
                    Dim bucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FILECOUNT")
                    If Not IsNothing(bucket) Then
                        bucket.Val = fileCount
                        bucket.DateTimeUTC = snmpconf.MonitorUTCTime
                    Else
                        Dim newBucket As New DataBucket
                        newBucket.Key = "FILECOUNT"
                        newBucket.Description = "Total File Count - " & snmpconf.OID
                        newBucket.MonType = MonitorType.Counter
                        newBucket.Val = fileCount
                        newBucket.DateTimeUTC = snmpconf.MonitorUTCTime
                        newBucket.Legend = "Nr"
                        snmpconf.DataBuckets.Add(newBucket)
                    End If
                Catch bucketEx As Exception
                End Try
                snmpconf.Status = 1
                snmpconf.StatusText = "OK"
                ' Rewrites LastValue with the rounded count so the stored value matches what was
                ' recorded.
                snmpconf.LastValue = CDbl(fileCount.ToString())
                snmpconf.LastTextValue = fileCount.ToString()
                index = 0
                index = LogMessageEventCollection.Find("FILECOUNTMONITOR_" & CStr(snmpconf.MonitorID))
                If Not index < 0 Then
                    Dim eventAction As New mLogMessageEventAction
                    eventAction = LogMessageEventCollection(index)
                    snmpconf = mdThresholdHandler.checkSystemMonitorThreshold(snmpconf, fileCount, DeviceConfiguration, snmpconf.MonitorUTCTime, eventAction)
                End If
                ' UpdateSNMPMonitor runs before the database status write in every branch, as in
                ' the last-modified agent handler.
                UpdateSNMPMonitor(snmpconf)
                mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
            ElseIf fileCount = -1 Then
                mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, snmpconf.MonitorUTCTime, snmpconf.MonitorID, fileCount, "", 100, 0)
                snmpconf.Status = 0
                snmpconf.StatusText = "No data retrieved"
                UpdateSNMPMonitor(snmpconf)
                mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
            End If
        Catch ex As Exception
            ' The agent error path also calls UpdateSNMPMonitor, so the failed state reaches it as
            ' well as the database.
            RaiseEvent WriteToErrorLog("Error in MonitorWMI_FileCount_Agent ", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            UpdateSNMPMonitor(snmpconf)
            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try
    End Sub

End Class
