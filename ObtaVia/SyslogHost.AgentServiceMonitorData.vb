' Records the monitor results an agent reports for one device host, then writes them to the
' database and updates the monitor object. SaveMonitorDataFromAgent2 branches on the monitor type.
' In each branch it stores a sample through ServerDBlog, refreshes the monitor's keyed
' DataBuckets, runs a threshold check against the matching entry in LogMessageEventCollection, and
' then saves the status. The threshold call returns the monitor that is then saved, so it must
' come before SNMP_UpdateMonitorStatus. Process monitors keep their last known state in
' OldCounterStrValue from one call to the next. SaveMonitorNullDataFromAgent writes zero-valued
' rows when an agent report carries no data.
Imports System.Net.Sockets
Imports System.Threading
Imports System.Management
Imports System.IO
Imports ObtaVia.mdDefaults
Imports System.Data.SqlClient.SqlConnection
Imports PelbeVel
Imports System.ComponentModel
Imports System.Net.Dns
Imports System.Net.Mail
Imports NSWcfCommunication
Imports System.Management.Automation
Imports NSSWRemoteFileGenerel
Imports System.ServiceModel
Imports NSMSTeams
Imports System.Management.Automation.Runspaces
Imports NSPIXActions
Imports System.Security
Imports FGAlerter
Imports FGReport
Imports NSslackClient
Imports nsvmware
Imports NSSnmpInfo
Imports System.ServiceProcess
Imports RedFishApi
Imports NSWMI
Imports Newtonsoft.Json
Imports NSWMI.SunMWSService
Imports edtFTPnet

Partial Public Class SyslogHost

    ''' <summary>
    ''' Handles one agent report for an active monitor. Monitor types not matched by the Select, and
    ''' inactive monitors, are left untouched. Any exception not caught in a branch is logged with
    ''' the device IP through WriteToErrorLog and then swallowed, so the caller never sees a
    ''' failure.
    ''' </summary>
    Public Sub SaveMonitorDataFromAgent2(Monitor As SNMPMonitorConfiguration)
        Try

            If Monitor.Active = True Then

                Select Case Monitor.MonType


                    Case MonitorType.CPUMonitor

                        ' CInt rounds to the nearest integer and sends halves to the even
                        ' neighbour, so 42.5 becomes 42 and 43.5 becomes 44. A value that cannot
                        ' be converted throws to the outer Catch, and nothing is saved for this
                        ' report.
                        Dim intControlcpu As Integer = CInt(Monitor.LastValue)
                        ' Keeps the latest rounded CPU value on the device configuration, which is
                        ' also passed into the threshold check below.
                        Me.DeviceConfiguration.LastCPUUsedVal = intControlcpu

                        ' The sample is keyed by the report's UTC time and by the device IP
                        ' converted with INET_ATON, and it holds the whole-number percentage.
                        ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(Monitor.MonitorUTCTime, INET_ATON(Me.IPAddress), intControlcpu)

                        ' Status is reset to OK on every report, so the threshold check starts
                        ' from OK and only it can raise the status for this sample. LastTextValue
                        ' then reads, for example, "Used 42%".
                        Monitor.Status = MonitorStatus.OK
                        Monitor.StatusText = "OK"
                        Monitor.LastValue = intControlcpu
                        Monitor.LastTextValue = "Used " & intControlcpu & "%"

                        Dim iSEV As Integer = 0
                        ' Every CPU monitor uses the single key "CPUMONITOR". A negative index
                        ' means no event action is configured, and then the monitor is saved as OK
                        ' with no threshold evaluation.
                        iSEV = LogMessageEventCollection.Find("CPUMONITOR")

                        If iSEV >= 0 Then
                            Dim CurrentEventSev As mLogMessageEventAction
                            CurrentEventSev = New mLogMessageEventAction

                            ' The event action stored at the found index is what the threshold
                            ' check evaluates against.
                            CurrentEventSev = LogMessageEventCollection(iSEV)

                            ' The monitor returned by the check replaces the local one, so any
                            ' status it set is the one saved below.
                            Monitor = checkSystemMonitorThreshold(Monitor, intControlcpu, Me.DeviceConfiguration, Monitor.MonitorUTCTime, CurrentEventSev)
                        Else
                        End If

                        ' Saving after the threshold check keeps the stored status in line with
                        ' the check's result.
                        ServerDBlog.SNMP_UpdateMonitorStatus(Monitor)

                    Case MonitorType.CUSTOMMONITORIP

                        ' Only WSA agent reports are processed here. Custom monitors from other
                        ' agent types fall through without writing anything.
                        If Monitor.MonAgentType = MonitorAgentType.WSA Then
                            ' Stores the raw sample with its value, text and response time. The
                            ' sixth argument is 0 here, where the file-count no-data row uses 100.
                            ServerDBlog.SNMP_AddMonitorData(Monitor.Device, Monitor.MonitorUTCTime, Monitor.MonitorID, Monitor.LastValue, Monitor.LastTextValue, 0, Monitor.ResponseTime)
                            Try

                                ' DataBucketKeyExist yields the existing bucket with this key or
                                ' Nothing, which keeps one CUSTOMVALUE bucket per monitor that is
                                ' updated in place.
                                Dim DataBucketCUSTOMVALUE As DataBucket = mdSyslogFunctions.DataBucketKeyExist(Monitor.DataBuckets, "CUSTOMVALUE")

                                If (Not IsNothing(DataBucketCUSTOMVALUE)) Then

                                    ' The monitor's data type decides which field gets the new
                                    ' value. Val and ValTxt fill only Val, Txt fills only TextVal,
                                    ' and any other data type leaves the values as they were.
                                    Select Case Monitor.DataType
                                        Case (mDatatype.Val)
                                            DataBucketCUSTOMVALUE.Val = Monitor.LastValue
                                            DataBucketCUSTOMVALUE.DataType = MonitorDataType.ValueBased
                                        Case (mDatatype.Txt)
                                            DataBucketCUSTOMVALUE.TextVal = Monitor.LastTextValue.ToString
                                            DataBucketCUSTOMVALUE.DataType = MonitorDataType.TextBased
                                        Case (mDatatype.ValTxt)
                                            DataBucketCUSTOMVALUE.Val = Monitor.LastValue
                                            DataBucketCUSTOMVALUE.DataType = MonitorDataType.ValueTextBased

                                    End Select


                                    ' The timestamp is refreshed whichever data type branch ran,
                                    ' so the bucket shows the latest report time even when its
                                    ' values did not change.
                                    DataBucketCUSTOMVALUE.DateTimeUTC = Monitor.MonitorUTCTime
                                Else

                                    ' On the first report the bucket is built from the monitor.
                                    ' Its Description and Legend are copied only now and are not
                                    ' refreshed on later reports.
                                    Dim CustomValueDB As New DataBucket
                                    CustomValueDB.Key = "CUSTOMVALUE"
                                    CustomValueDB.Description = Monitor.Description
                                    CustomValueDB.MonType = MonitorType.CUSTOMMONITORIP


                                    Select Case Monitor.DataType
                                        Case (mDatatype.Val)
                                            CustomValueDB.Val = Monitor.LastValue
                                            CustomValueDB.DataType = MonitorDataType.ValueBased
                                        Case (mDatatype.Txt)
                                            CustomValueDB.TextVal = Monitor.LastTextValue.ToString
                                            CustomValueDB.DataType = MonitorDataType.TextBased
                                        Case (mDatatype.ValTxt)
                                            CustomValueDB.Val = Monitor.LastValue
                                            CustomValueDB.DataType = MonitorDataType.ValueTextBased
                                    End Select
                                    CustomValueDB.DateTimeUTC = Monitor.MonitorUTCTime

                                    CustomValueDB.Legend = Monitor.Legend

                                    ' Any error while building or updating the bucket is caught
                                    ' just below and ignored, so the threshold check and the
                                    ' status save still run.
                                    Monitor.DataBuckets.Add(CustomValueDB)


                                End If
                            Catch ex As Exception

                            End Try


                            Dim iSEV As Integer = 0
                            ' The event key is per monitor; monitor 17, for example, looks up
                            ' "SNMPMONITOR_17". Unlike the CPU branch, status is not reset to OK
                            ' first, so without a matching event the monitor keeps its earlier
                            ' status.
                            iSEV = LogMessageEventCollection.Find("SNMPMONITOR_" & Monitor.MonitorID)

                            If iSEV >= 0 Then
                                Dim CurrentEventSev As mLogMessageEventAction
                                CurrentEventSev = New mLogMessageEventAction

                                CurrentEventSev = LogMessageEventCollection(iSEV)

                                ' The check receives Monitor.LastValue unchanged, with no rounding
                                ' as in the CPU branch.
                                Monitor = checkSystemMonitorThreshold(Monitor, Monitor.LastValue, Me.DeviceConfiguration, Monitor.MonitorUTCTime, CurrentEventSev)
                            End If

                            ServerDBlog.SNMP_UpdateMonitorStatus(Monitor)

                            ' UpdateSNMPMonitor is called after the database save, with the
                            ' monitor as changed by the threshold check.
                            Me.UpdateSNMPMonitor(Monitor)

                        End If


                    Case MonitorType.PROCESSMONITOR
                        ' Process reports are also limited to WSA agents. The block below is a
                        ' small state machine, with OldCounterStrValue holding "Stopped",
                        ' "Running", "Restarted" or "" from the previous report.
                        If Monitor.MonAgentType = MonitorAgentType.WSA Then
                            If Not IsNothing(Monitor.ProcessMonitorData) Then
                                ' A stored state other than these four matches no Case, so status
                                ' and state stay unchanged for this report.
                                Select Case Monitor.OldCounterStrValue

                                    Case "Stopped"

                                        ' From Stopped, only PROCESS_RUNNING, PROCESS_RESTARTED or
                                        ' PROCESS_STARTED make the monitor OK again, and all three
                                        ' give "Running". So a PROCESS_RESTARTED after a stop is
                                        ' stored as "Running", not "Restarted". Any other event
                                        ' keeps it Critical.
                                        If Not (Monitor.ProcessMonitorData.ProcesEvent = "PROCESS_RUNNING" Or Monitor.ProcessMonitorData.ProcesEvent = "PROCESS_RESTARTED" Or Monitor.ProcessMonitorData.ProcesEvent = "PROCESS_STARTED") Then
                                            Console.WriteLine("Process Still Stopped - Avail = 0%/Loss = 100%")

                                            Monitor.Status = MonitorStatus.Critical
                                            Monitor.OldCounterStrValue = "Stopped"
                                        Else
                                            Console.WriteLine("Process Started - Avail = 100 %/Loss = 0% -> Raiseevent")

                                            Monitor.Status = MonitorStatus.OK

                                            Monitor.OldCounterStrValue = "Running"
                                        End If

                                    Case "Running"
                                        ' From Running or Restarted, PROCESS_STOPPED or
                                        ' PROCESS_NOTRUNNING turns the monitor Critical. Every
                                        ' other event text, known or not, is reported OK, and the
                                        ' state becomes "Running" unless the event is
                                        ' PROCESS_RESTARTED.
                                        If Monitor.ProcessMonitorData.ProcesEvent = "PROCESS_STOPPED" Or Monitor.ProcessMonitorData.ProcesEvent = "PROCESS_NOTRUNNING" Then
                                            Console.WriteLine("Process Stopped ' Avail = 0%/Loss = 100% -> Raiseevent ")

                                            Monitor.Status = MonitorStatus.Critical

                                            Monitor.OldCounterStrValue = "Stopped"
                                        ElseIf Monitor.ProcessMonitorData.ProcesEvent = "PROCESS_RESTARTED" Then
                                            Console.WriteLine("Process Running - Avail = 100%/Loss = 0%")

                                            Monitor.Status = MonitorStatus.OK
                                            Monitor.OldCounterStrValue = "Restarted"
                                        Else
                                            Console.WriteLine("Process Running - Avail = 100%/Loss = 0%")

                                            Monitor.Status = MonitorStatus.OK
                                            Monitor.OldCounterStrValue = "Running"
                                        End If

                                    ' Restarted handles events exactly as Running does: stop
                                    ' events give Critical and "Stopped", PROCESS_RESTARTED keeps
                                    ' "Restarted", and anything else gives OK and "Running".
                                    Case "Restarted"
                                        If Monitor.ProcessMonitorData.ProcesEvent = "PROCESS_STOPPED" Or Monitor.ProcessMonitorData.ProcesEvent = "PROCESS_NOTRUNNING" Then
                                            Console.WriteLine("Process Stopped ' Avail = 0%/Loss = 100% -> Raiseevent ")

                                            Monitor.Status = MonitorStatus.Critical
                                            Monitor.OldCounterStrValue = "Stopped"
                                        ElseIf Monitor.ProcessMonitorData.ProcesEvent = "PROCESS_RESTARTED" Then
                                            Console.WriteLine("Process Running - Avail = 100%/Loss = 0%")

                                            Monitor.Status = MonitorStatus.OK
                                            Monitor.OldCounterStrValue = "Restarted"
                                        Else
                                            Console.WriteLine("Process Running - Avail = 100%/Loss = 0%")

                                            Monitor.Status = MonitorStatus.OK
                                            Monitor.OldCounterStrValue = "Running"
                                        End If

                                    ' An empty state means this is the first report seen. The
                                    ' inner Select sets the state, and the If chain after it sets
                                    ' the same state again along with the status.
                                    Case ""
                                        Select Case Monitor.ProcessMonitorData.ProcesEvent
                                            Case "PROCESS_STOPPED"
                                                Monitor.OldCounterStrValue = "Stopped"
                                            Case "PROCESS_STARTED"
                                                Monitor.OldCounterStrValue = "Running"
                                            Case "PROCESS_RUNNING"
                                                Monitor.OldCounterStrValue = "Running"
                                            Case "PROCESS_RESTARTED"
                                                Monitor.OldCounterStrValue = "Restarted"
                                            Case "PROCESS_NOTRUNNING"
                                                Monitor.OldCounterStrValue = "Stopped"
                                        End Select

                                        ' An event text not among these five leaves the state
                                        ' empty and the status unchanged, so the next report is
                                        ' treated as a first report again. For example, a first
                                        ' PROCESS_NOTRUNNING gives "Stopped" and Critical.
                                        If Monitor.ProcessMonitorData.ProcesEvent = "PROCESS_STOPPED" Then
                                            Console.WriteLine("First Time Process Stopped ' Avail = 0%/Loss = 100%")

                                            Monitor.Status = MonitorStatus.Critical

                                            Monitor.OldCounterStrValue = "Stopped"
                                        ElseIf Monitor.ProcessMonitorData.ProcesEvent = "PROCESS_RUNNING" Then
                                            Console.WriteLine("First Time Process Running - Avail = 100%/Loss = 0%")

                                            Monitor.Status = MonitorStatus.OK
                                            Monitor.OldCounterStrValue = "Running"
                                        ElseIf Monitor.ProcessMonitorData.ProcesEvent = "PROCESS_STARTED" Then
                                            Console.WriteLine("First Time Process Running - Avail = 100%/Loss = 0%")

                                            Monitor.Status = MonitorStatus.OK
                                            Monitor.OldCounterStrValue = "Running"
                                        ElseIf Monitor.ProcessMonitorData.ProcesEvent = "PROCESS_RESTARTED" Then
                                            Console.WriteLine("First Time Process Running - Avail = 100%/Loss = 0%")

                                            Monitor.Status = MonitorStatus.OK
                                            Monitor.OldCounterStrValue = "Restarted"
                                        ElseIf Monitor.ProcessMonitorData.ProcesEvent = "PROCESS_NOTRUNNING" Then
                                            Console.WriteLine("First Time Process Stopped ' Avail = 0%/Loss = 100%")

                                            Monitor.Status = MonitorStatus.Critical

                                            Monitor.OldCounterStrValue = "Stopped"
                                        End If
                                End Select

                            End If

                            Dim iSEV As Integer = 0
                            ' The event key is "PROCESSMONITOR_" followed by the monitor ID.
                            ' Without a match, the status chosen by the state machine is saved as
                            ' it stands.
                            iSEV = LogMessageEventCollection.Find("PROCESSMONITOR_" & Monitor.MonitorID)

                            If iSEV >= 0 Then
                                Dim CurrentEventSev As mLogMessageEventAction
                                CurrentEventSev = New mLogMessageEventAction

                                CurrentEventSev = LogMessageEventCollection(iSEV)

                                ' The string threshold check compares the derived state text, such
                                ' as "Stopped", not the raw agent event name.
                                Monitor = checkStringBasedMonitorThreshold(Monitor, Monitor.OldCounterStrValue, Me.DeviceConfiguration, Monitor.MonitorUTCTime, CurrentEventSev)
                            End If

                            ServerDBlog.SNMP_UpdateMonitorStatus(Monitor)
                            Me.UpdateSNMPMonitor(Monitor)

                            ' The process data row is written after the status save. This call
                            ' runs whether or not the report carried ProcessMonitorData.
                            ServerDBlog.SNMP_AddMonitorProcessData(Monitor)

                            ' Seven process buckets are refreshed from the report. Each one sits
                            ' in its own Try, so a failure in one does not skip the ones after it.
                            If Not IsNothing(Monitor.ProcessMonitorData) Then
                                Try

                                    ' CPU usage bucket. It is found by key and updated in place,
                                    ' or created on the first report with a "%" legend.
                                    Dim DataBucketPROCESSCPUUSAGE As DataBucket = mdSyslogFunctions.DataBucketKeyExist(Monitor.DataBuckets, "PROCESSCPUUSAGE")

                                    If (Not IsNothing(DataBucketPROCESSCPUUSAGE)) Then

                                        DataBucketPROCESSCPUUSAGE.Val = Monitor.ProcessMonitorData.CPUPercent

                                        DataBucketPROCESSCPUUSAGE.DateTimeUTC = Monitor.MonitorUTCTime
                                    Else

                                        Dim CustomValueDB As New DataBucket
                                        CustomValueDB.Key = "PROCESSCPUUSAGE"
                                        CustomValueDB.Description = "Total CPU Usage in %"
                                        CustomValueDB.MonType = MonitorType.PROCESSMONITOR


                                        CustomValueDB.Val = Monitor.ProcessMonitorData.CPUPercent

                                        CustomValueDB.DateTimeUTC = Monitor.MonitorUTCTime

                                        CustomValueDB.Legend = "%"

                                        Monitor.DataBuckets.Add(CustomValueDB)


                                    End If
                                Catch ex As Exception
                                End Try

                                Try

                                    ' Resident memory usage in bytes, kept under the key
                                    ' PROCESSUSEDMEMORY.
                                    Dim DataBucketPROCESSUSEDMEMORY As DataBucket = mdSyslogFunctions.DataBucketKeyExist(Monitor.DataBuckets, "PROCESSUSEDMEMORY")

                                    If (Not IsNothing(DataBucketPROCESSUSEDMEMORY)) Then

                                        DataBucketPROCESSUSEDMEMORY.Val = Monitor.ProcessMonitorData.MemUsage

                                        DataBucketPROCESSUSEDMEMORY.DateTimeUTC = Monitor.MonitorUTCTime
                                    Else

                                        Dim CustomValueDB As New DataBucket
                                        CustomValueDB.Key = "PROCESSUSEDMEMORY"
                                        CustomValueDB.Description = "Process Memory Usage in Bytes"
                                        CustomValueDB.MonType = MonitorType.PROCESSMONITOR


                                        CustomValueDB.Val = Monitor.ProcessMonitorData.MemUsage

                                        CustomValueDB.DateTimeUTC = Monitor.MonitorUTCTime

                                        CustomValueDB.Legend = "Bytes"

                                        Monitor.DataBuckets.Add(CustomValueDB)


                                    End If
                                Catch ex As Exception
                                End Try


                                Try

                                    ' Memory usage as a percentage, kept in a bucket separate from
                                    ' the byte count.
                                    Dim DataBucketPROCESSUSEDMEMORYPERCENT As DataBucket = mdSyslogFunctions.DataBucketKeyExist(Monitor.DataBuckets, "PROCESSUSEDMEMORYPERCENT")

                                    If (Not IsNothing(DataBucketPROCESSUSEDMEMORYPERCENT)) Then

                                        DataBucketPROCESSUSEDMEMORYPERCENT.Val = Monitor.ProcessMonitorData.MemUsagePercent

                                        DataBucketPROCESSUSEDMEMORYPERCENT.DateTimeUTC = Monitor.MonitorUTCTime
                                    Else

                                        Dim CustomValueDB As New DataBucket
                                        CustomValueDB.Key = "PROCESSUSEDMEMORYPERCENT"
                                        CustomValueDB.Description = "Process Memory Usage in %"
                                        CustomValueDB.MonType = MonitorType.PROCESSMONITOR


                                        CustomValueDB.Val = Monitor.ProcessMonitorData.MemUsagePercent

                                        CustomValueDB.DateTimeUTC = Monitor.MonitorUTCTime

                                        CustomValueDB.Legend = "%"

                                        Monitor.DataBuckets.Add(CustomValueDB)


                                    End If
                                Catch ex As Exception
                                End Try

                                Try

                                    ' The local variable carries the memory name but maintains the
                                    ' PROCESSUSEDPAGEFILE bucket, filled from PageFileUsage in
                                    ' bytes.
                                    Dim DataBucketPROCESSUSEDMEMORY As DataBucket = mdSyslogFunctions.DataBucketKeyExist(Monitor.DataBuckets, "PROCESSUSEDPAGEFILE")

                                    If (Not IsNothing(DataBucketPROCESSUSEDMEMORY)) Then

                                        DataBucketPROCESSUSEDMEMORY.Val = Monitor.ProcessMonitorData.PageFileUsage

                                        DataBucketPROCESSUSEDMEMORY.DateTimeUTC = Monitor.MonitorUTCTime
                                    Else

                                        Dim CustomValueDB As New DataBucket
                                        CustomValueDB.Key = "PROCESSUSEDPAGEFILE"
                                        CustomValueDB.Description = "Process Pagefile Usage in Bytes"
                                        CustomValueDB.MonType = MonitorType.PROCESSMONITOR


                                        CustomValueDB.Val = Monitor.ProcessMonitorData.PageFileUsage

                                        CustomValueDB.DateTimeUTC = Monitor.MonitorUTCTime

                                        CustomValueDB.Legend = "Bytes"

                                        Monitor.DataBuckets.Add(CustomValueDB)


                                    End If
                                Catch ex As Exception
                                End Try

                                Try

                                    ' Pagefile usage as a percentage, with a "%" legend when the
                                    ' bucket is created.
                                    Dim DataBucketPROCESSUSEDPAGEFILEPERCENT As DataBucket = mdSyslogFunctions.DataBucketKeyExist(Monitor.DataBuckets, "PROCESSUSEDPAGEFILEPERCENT")

                                    If (Not IsNothing(DataBucketPROCESSUSEDPAGEFILEPERCENT)) Then

                                        DataBucketPROCESSUSEDPAGEFILEPERCENT.Val = Monitor.ProcessMonitorData.PageFileUsagePercent

                                        DataBucketPROCESSUSEDPAGEFILEPERCENT.DateTimeUTC = Monitor.MonitorUTCTime
                                    Else

                                        Dim CustomValueDB As New DataBucket
                                        CustomValueDB.Key = "PROCESSUSEDPAGEFILEPERCENT"
                                        CustomValueDB.Description = "Process Pagefile Usage in %"
                                        CustomValueDB.MonType = MonitorType.PROCESSMONITOR


                                        CustomValueDB.Val = Monitor.ProcessMonitorData.PageFileUsagePercent

                                        CustomValueDB.DateTimeUTC = Monitor.MonitorUTCTime

                                        CustomValueDB.Legend = "%"

                                        Monitor.DataBuckets.Add(CustomValueDB)


                                    End If
                                Catch ex As Exception
                                End Try

                                Try

                                    ' Virtual memory usage in bytes, from VirtualMemUsage.
                                    Dim DataBucketPROCESSUSEDVIRTUALMEMORY As DataBucket = mdSyslogFunctions.DataBucketKeyExist(Monitor.DataBuckets, "PROCESSUSEDVIRTUALMEMORY")

                                    If (Not IsNothing(DataBucketPROCESSUSEDVIRTUALMEMORY)) Then

                                        DataBucketPROCESSUSEDVIRTUALMEMORY.Val = Monitor.ProcessMonitorData.VirtualMemUsage

                                        DataBucketPROCESSUSEDVIRTUALMEMORY.DateTimeUTC = Monitor.MonitorUTCTime
                                    Else

                                        Dim CustomValueDB As New DataBucket
                                        CustomValueDB.Key = "PROCESSUSEDVIRTUALMEMORY"
                                        CustomValueDB.Description = "Process Virtual Memory Usage in Bytes"
                                        CustomValueDB.MonType = MonitorType.PROCESSMONITOR


                                        CustomValueDB.Val = Monitor.ProcessMonitorData.VirtualMemUsage

                                        CustomValueDB.DateTimeUTC = Monitor.MonitorUTCTime

                                        CustomValueDB.Legend = "Bytes"

                                        Monitor.DataBuckets.Add(CustomValueDB)


                                    End If
                                Catch ex As Exception
                                End Try

                                Try

                                    ' Virtual memory usage as a percentage, the last of the seven
                                    ' buckets.
                                    Dim DataBucketPROCESSUSEDVIRTUALMEMORYPERCENT As DataBucket = mdSyslogFunctions.DataBucketKeyExist(Monitor.DataBuckets, "PROCESSUSEDVIRTUALMEMORYPERCENT")

                                    If (Not IsNothing(DataBucketPROCESSUSEDVIRTUALMEMORYPERCENT)) Then

                                        DataBucketPROCESSUSEDVIRTUALMEMORYPERCENT.Val = Monitor.ProcessMonitorData.VirtualMemUsagePercent

                                        DataBucketPROCESSUSEDVIRTUALMEMORYPERCENT.DateTimeUTC = Monitor.MonitorUTCTime
                                    Else

                                        Dim CustomValueDB As New DataBucket
                                        CustomValueDB.Key = "PROCESSUSEDVIRTUALMEMORYPERCENT"
                                        CustomValueDB.Description = "Process Virtual Memory Usage in %"
                                        CustomValueDB.MonType = MonitorType.PROCESSMONITOR


                                        CustomValueDB.Val = Monitor.ProcessMonitorData.VirtualMemUsagePercent

                                        CustomValueDB.DateTimeUTC = Monitor.MonitorUTCTime

                                        CustomValueDB.Legend = "%"

                                        Monitor.DataBuckets.Add(CustomValueDB)

                                    End If
                                Catch ex As Exception
                                End Try


                            End If


                        End If


                    ' This branch is not limited to one agent type. LastValue is read as a file
                    ' count, where -1 means the agent retrieved nothing.
                    Case MonitorType.NTFILECOUNTFUNC

                        Dim iRetCount As Integer = 0

                        Try

                            ' A count that cannot be converted throws to the Catch below, which
                            ' marks the monitor Unknown with the exception message.
                            iRetCount = CInt(Monitor.LastValue)

                            ' Zero counts as a valid result, so an empty folder is stored and can
                            ' be checked against thresholds like any other count.
                            If iRetCount >= 0 Then

                                ServerDBlog.SNMP_AddMonitorData(Monitor.Device, Monitor.MonitorUTCTime, Monitor.MonitorID, iRetCount, "", 0, 0)
                                Try

                                    Dim DataBucketFILECOUNT As DataBucket = mdSyslogFunctions.DataBucketKeyExist(Monitor.DataBuckets, "FILECOUNT")

                                    If (Not IsNothing(DataBucketFILECOUNT)) Then

                                        DataBucketFILECOUNT.Val = iRetCount

                                        DataBucketFILECOUNT.DateTimeUTC = Monitor.MonitorUTCTime
                                    Else

                                        Dim CustomValueDB As New DataBucket
                                        CustomValueDB.Key = "FILECOUNT"
                                        CustomValueDB.Description = "Total File Count - " & Monitor.OID
                                        ' The bucket is tagged FILECOUNTMONITOR rather than the
                                        ' case's own type, and its description adds the monitor
                                        ' OID, giving "Total File Count - " followed by the OID.
                                        CustomValueDB.MonType = MonitorType.FILECOUNTMONITOR

                                        CustomValueDB.Val = iRetCount

                                        CustomValueDB.DateTimeUTC = Monitor.MonitorUTCTime

                                        CustomValueDB.Legend = "Nr"

                                        Monitor.DataBuckets.Add(CustomValueDB)

                                    End If
                                Catch ex As Exception
                                End Try


                                ' Status is reset to OK before the threshold check, as in the CPU
                                ' branch, so only the check can raise it.
                                Monitor.Status = MonitorStatus.OK
                                Monitor.StatusText = "OK"
                                ' Both LastValue and LastTextValue hold the count as text, so a
                                ' count of 5 is stored as "5" in both.
                                Monitor.LastValue = iRetCount.ToString
                                Monitor.LastTextValue = iRetCount.ToString

                                Dim iSEV As Integer = 0
                                ' The event key is "FILECOUNTMONITOR_" followed by the monitor ID,
                                ' and the integer count is what the check compares.
                                iSEV = LogMessageEventCollection.Find("FILECOUNTMONITOR_" & Monitor.MonitorID)

                                If iSEV >= 0 Then
                                    Dim CurrentEventSev As mLogMessageEventAction
                                    CurrentEventSev = New mLogMessageEventAction

                                    CurrentEventSev = LogMessageEventCollection(iSEV)

                                    Monitor = checkSystemMonitorThreshold(Monitor, iRetCount, Me.DeviceConfiguration, Monitor.MonitorUTCTime, CurrentEventSev)
                                Else
                                End If

                                ServerDBlog.SNMP_UpdateMonitorStatus(Monitor)

                            Else

                                ' Only -1 is handled. Other negative values, such as -2, write no
                                ' data and leave the status as it was.
                                If iRetCount = -1 Then
                                    ' The no-data row stores -1 with 100 in the sixth argument and
                                    ' empty text, and the monitor is then marked Unknown.
                                    ServerDBlog.SNMP_AddMonitorData(Monitor.Device, Monitor.MonitorUTCTime, Monitor.MonitorID, iRetCount, "", 100, 0)

                                    Monitor.Status = MonitorStatus.Unknown
                                    Monitor.StatusText = "No data retrieved"

                                    ServerDBlog.SNMP_UpdateMonitorStatus(Monitor)


                                End If

                            End If


                        Catch ex As Exception
                            ' The log label names MonitorWMI_ProcessCount, while the failure is
                            ' recorded on the monitor itself as Unknown with the exception text
                            ' and a cleared LastTextValue.
                            RaiseEvent WriteToErrorLog("Error in MonitorWMI_ProcessCount ", ex.Message)

                            Monitor.Status = MonitorStatus.Unknown
                            Monitor.StatusText = ex.Message
                            Monitor.LastTextValue = ""
                            ServerDBlog.SNMP_UpdateMonitorStatus(Monitor)


                        End Try


                End Select

            End If


        Catch ex As Exception
            ' Failures outside the file-count branch reach only the error log. In that case the
            ' monitor's status may not have been saved for this report.
            RaiseEvent WriteToErrorLog("Error in SendMonitorData " & Me.IPAddress, ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Writes placeholder rows for an active monitor whose agent report carried no data. Only WSA
    ''' custom monitors and WSA process monitors are handled. The monitor passed in is not changed,
    ''' and statuses and buckets are not touched.
    ''' </summary>
    Public Sub SaveMonitorNullDataFromAgent(Monitor As SNMPMonitorConfiguration)


        Try

            If Monitor.Active = True Then
                Select Case Monitor.MonType


                    Case MonitorType.CUSTOMMONITORIP
                        If Monitor.MonAgentType = MonitorAgentType.WSA Then

                            ' A zero value with empty text, a 0 sixth argument and a 0 response
                            ' time stands for the missing custom sample.
                            ServerDBlog.SNMP_AddMonitorData(Monitor.Device, Monitor.MonitorUTCTime, Monitor.MonitorID, 0, "", 0, 0)

                        End If

                    Case MonitorType.PROCESSMONITOR
                        If Monitor.MonAgentType = MonitorAgentType.WSA Then


                            ' A fresh configuration carrying only device, time and monitor ID is
                            ' what gets written. This keeps the caller's ProcessMonitorData and
                            ' state out of the null row.
                            Dim MonitorNULLDB As New SNMPMonitorConfiguration
                            MonitorNULLDB.Device = Monitor.Device
                            MonitorNULLDB.MonitorUTCTime = Monitor.MonitorUTCTime
                            MonitorNULLDB.MonitorID = Monitor.MonitorID

                            Dim ProcessDataDB As New WMI_ProcessData
                            ProcessDataDB.CPUPercent = 0
                            ' Loss is set to 100 while every usage figure is zero, so the row
                            ' records a sample with no data.
                            ProcessDataDB.Loss = 100
                            ProcessDataDB.MemUsage = 0
                            ProcessDataDB.MemUsagePercent = 0
                            ProcessDataDB.PageFileUsage = 0
                            ProcessDataDB.PageFileUsagePercent = 0
                            ' The process ID is stored as the string "0", since ProcessID is
                            ' filled with a converted string value.
                            ProcessDataDB.ProcessID = CStr(0)
                            ProcessDataDB.ProcessMonitorID = Monitor.MonitorID
                            ProcessDataDB.ResponseTime = 0
                            ProcessDataDB.TotalMemory = 0
                            ProcessDataDB.VirtualMemUsage = 0
                            ProcessDataDB.VirtualMemUsagePercent = 0

                            MonitorNULLDB.ProcessMonitorData = ProcessDataDB
                            ServerDBlog.SNMP_AddMonitorProcessData(MonitorNULLDB)
                        End If
                End Select
            End If


        Catch ex As Exception
            ' Errors are logged with the device IP and swallowed, so a failed null write does not
            ' reach the caller.
            RaiseEvent WriteToErrorLog("Error in SaveMonitorNullDataFromAgent " & Me.IPAddress, ex.Message)
        End Try


    End Sub

End Class
