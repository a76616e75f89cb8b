' Records one monitor reading reported by an agent for this host, depending on the monitor type.
' CPU readings are logged as statistics and kept on the device configuration. Custom SNMP values
' and process statistics from syslog agents go to the database and are mirrored into keyed data
' buckets on the monitor. For CPU and custom SNMP monitors, an event action found in
' LogMessageEventCollection drives a threshold check whose result replaces the monitor before its
' status is saved. Inactive monitors and other types are skipped, and unexpected errors are
' reported through WriteToErrorLog with the host address.
Option Strict Off
Option Explicit On

Imports PelbeVel
Imports FGSchedule
Imports fgdblogging
Imports FGAlerter
Imports System.Net.Mail
Imports System.ServiceModel
Imports System.Threading
Imports fglogging
Imports NSslackClient
Imports NSMSTeams
Imports NSWMI
Imports System.DirectoryServices.Protocols
Imports FGReport
Imports System.Xml.Serialization
Imports fgServerCommGeneral
Imports nswcf
Imports System.Management.Automation
Imports NSSWRemoteFileGenerel
Imports nsvmware
Imports NSPIXActions
Imports RedFishApiStandard
Imports Newtonsoft.Json
Imports LiteDB


Partial Public Class SyslogHost

    ''' <summary>
    ''' Only CPU, CUSTOMSNMP and PROCESSSTATUS monitors are handled, and the last two only when the
    ''' agent type is SyslogAgent. Any other combination falls through the Select and the call
    ''' returns without writing anything.
    ''' </summary>
    Public Sub SaveMonitorDataFromAgent(ByVal Monitor As PelbeVel.SNMPMonitorConfiguration)
        Try
            If Monitor.Active = True Then
                Select Case Monitor.MonType
                    Case PelbeVel.MonitorType.CPU
                        ' CInt rounds to the nearest integer, with halves going to the even
                        ' number, so 57.6 becomes 58 and 42.5 becomes 42. A value CInt cannot
                        ' convert throws to the outer handler, so nothing is stored for that
                        ' reading.
                        Dim tmpLoad As Integer = CInt(Monitor.LastValue)
                        ' The integer load is kept on the device configuration before the database
                        ' write. It is therefore updated even if the later steps fail.
                        DeviceConfiguration.LastCPUUsedVal = tmpLoad
                        ' The statistics row is keyed by the reading's UTC time and by the host's
                        ' IPAddress passed through mdDefaults.INET_ATON.
                        mdDefaults.ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(Monitor.MonitorUTCTime, mdDefaults.INET_ATON(Me.IPAddress), tmpLoad)
                        ' Status is reset to OK on every CPU reading, before any threshold check
                        ' runs. A threshold check that finds nothing to change leaves the monitor
                        ' reporting OK.
                        Monitor.Status = 1
                        Monitor.StatusText = "OK"
                        ' The rounded value is written back, so LastValue and LastTextValue agree;
                        ' a reading of 57.6 ends up as 58 with the text "Used 58%".
                        Monitor.LastValue = tmpLoad
                        Monitor.LastTextValue = "Used " & CStr(tmpLoad) & "%"

                        Dim CPULoadEventAction As Integer = 0
                        ' Find returns a negative index when no event action matches, and the code
                        ' treats any value of zero or more as a hit. The key is the fixed
                        ' "CPUMONITOR", so every CPU monitor on this host shares one event action.
                        CPULoadEventAction = Me.LogMessageEventCollection.Find("CPUMONITOR")
                        If CPULoadEventAction >= 0 Then
                            Dim tmpScheduleEvent As New mLogMessageEventAction
                            ' The event action is taken from the collection at the index returned
                            ' by Find.
                            tmpScheduleEvent = Me.LogMessageEventCollection(CPULoadEventAction)

                            ' The threshold check receives the integer load and returns a monitor
                            ' that replaces the local reference. Because of this, the status saved
                            ' on the next line reflects the check's outcome.
                            Monitor = checkSystemMonitorThreshold(Monitor, tmpLoad, Me.DeviceConfiguration, Monitor.MonitorUTCTime, tmpScheduleEvent)
                        Else
                        End If
                        ' The CPU status is saved whether or not an event action was found.
                        mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(Monitor)

                    Case PelbeVel.MonitorType.CUSTOMSNMP
                        If Monitor.MonAgentType = PelbeVel.MonitorAgentType.SyslogAgent Then
                            ' The raw reading is stored in the database before the in-memory
                            ' buckets are touched. A failure while updating the buckets does not
                            ' undo this insert.
                            mdDefaults.ServerDBlog.SNMP_AddMonitorData(Monitor.Device, Monitor.MonitorUTCTime, Monitor.MonitorID, Monitor.LastValue, Monitor.LastTextValue, 0, Monitor.ResponseTime)
                            Try
                                ' DataBucketKeyExist yields the bucket with the given key, or
                                ' Nothing. A found bucket is updated in place and a missing one is
                                ' created, which keeps at most one "CUSTOMVALUE" bucket per
                                ' monitor as long as only this code adds it.
                                Dim tmpDatabucket As PelbeVel.DataBucket = mdSyslogFunctions.DataBucketKeyExist(Monitor.DataBuckets, "CUSTOMVALUE")
                                If Not IsNothing(tmpDatabucket) Then
                                    ' DataType is stored as 0 for Val, 1 for Txt and 2 for ValTxt.
                                    ' ValTxt copies only the numeric value into the bucket. Any
                                    ' other DataType leaves the bucket's values as they are, and
                                    ' only the timestamp on the next line changes.
                                    Select Case Monitor.DataType
                                        Case mDatatype.Val
                                            tmpDatabucket.Val = Monitor.LastValue
                                            tmpDatabucket.DataType = 0
                                        Case mDatatype.Txt
                                            ' If LastTextValue is Nothing, ToString throws and the
                                            ' surrounding Try swallows it. The timestamp is then
                                            ' not refreshed, and the reading still goes on to the
                                            ' threshold check below.
                                            tmpDatabucket.TextVal = Monitor.LastTextValue.ToString()
                                            tmpDatabucket.DataType = 1
                                        Case mDatatype.ValTxt
                                            tmpDatabucket.Val = Monitor.LastValue
                                            tmpDatabucket.DataType = 2

                                    End Select
                                    tmpDatabucket.DateTimeUTC = Monitor.MonitorUTCTime
                                Else
                                    ' A new bucket copies the monitor's Description and Legend. If
                                    ' building it throws, it is never added to DataBuckets.
                                    Dim newDataBucket As New PelbeVel.DataBucket
                                    newDataBucket.Key = "CUSTOMVALUE"
                                    newDataBucket.Description = Monitor.Description
                                    newDataBucket.MonType = PelbeVel.MonitorType.CUSTOMSNMP
                                    Select Case Monitor.DataType
                                        Case mDatatype.Val
                                            newDataBucket.Val = Monitor.LastValue
                                            newDataBucket.DataType = 0
                                        Case mDatatype.Txt
                                            newDataBucket.TextVal = Monitor.LastTextValue.ToString()
                                            newDataBucket.DataType = 1
                                        Case mDatatype.ValTxt
                                            newDataBucket.Val = Monitor.LastValue
                                            newDataBucket.DataType = 2
                                    End Select
                                    newDataBucket.DateTimeUTC = Monitor.MonitorUTCTime
                                    newDataBucket.Legend = Monitor.Legend
                                    Monitor.DataBuckets.Add(newDataBucket)
                                End If

                            Catch ex As Exception
                            End Try
                            ' The threshold check runs even when the bucket update above failed,
                            ' because that Try swallows its own exceptions.
                            Dim SNMPEventAction As Integer = 0
                            ' The event key is built per monitor, so MonitorID 17 looks for
                            ' "SNMPMONITOR_17". Each custom SNMP monitor therefore needs its own
                            ' event action to get threshold checking.
                            SNMPEventAction = Me.LogMessageEventCollection.Find("SNMPMONITOR_" & CStr(Monitor.MonitorID))
                            If SNMPEventAction >= 0 Then
                                Dim tmpEventAction As New mLogMessageEventAction
                                tmpEventAction = Me.LogMessageEventCollection(SNMPEventAction)
                                ' Unlike the CPU branch, LastValue is passed without rounding and
                                ' the status is not reset to OK first. The status carried in the
                                ' monitor is whatever it held before this reading.
                                Monitor = checkSystemMonitorThreshold(Monitor, Monitor.LastValue, Me.DeviceConfiguration, Monitor.MonitorUTCTime, tmpEventAction)
                            End If
                            ' The status is saved after the optional threshold check, and only for
                            ' syslog-agent readings.
                            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(Monitor)
                        End If
                    Case PelbeVel.MonitorType.PROCESSSTATUS
                        If Monitor.MonAgentType = PelbeVel.MonitorAgentType.SyslogAgent Then

                            ' The whole monitor is stored before ProcessMonitorData is checked.
                            ' The database write therefore happens even when no process details
                            ' came with the reading.
                            mdDefaults.ServerDBlog.SNMP_AddMonitorProcessData(Monitor)
                            ' Without process data no buckets change, and this branch never runs a
                            ' threshold check or a status update.
                            If Not IsNothing(Monitor.ProcessMonitorData) Then
                                Try
                                    ' Seven buckets are refreshed or created from
                                    ' ProcessMonitorData, each in its own Try so a failure in one
                                    ' does not stop the rest. None of them sets DataType, unlike
                                    ' the custom SNMP bucket.
                                    Dim tmpDatabucket As PelbeVel.DataBucket = mdSyslogFunctions.DataBucketKeyExist(Monitor.DataBuckets, "PROCESSCPUUSAGE")
                                    If Not IsNothing(tmpDatabucket) Then
                                        ' Only Val and the timestamp are refreshed on an existing
                                        ' bucket. Its description and legend stay as they were
                                        ' when it was created.
                                        tmpDatabucket.Val = Monitor.ProcessMonitorData.CPUPercent
                                        tmpDatabucket.DateTimeUTC = Monitor.MonitorUTCTime
                                    Else
                                        Dim newDataBucket As New PelbeVel.DataBucket
                                        newDataBucket.Key = "PROCESSCPUUSAGE"
                                        newDataBucket.Description = "Total CPU Usage in %"
                                        newDataBucket.MonType = PelbeVel.MonitorType.PROCESSSTATUS
                                        newDataBucket.Val = Monitor.ProcessMonitorData.CPUPercent
                                        newDataBucket.DateTimeUTC = Monitor.MonitorUTCTime
                                        newDataBucket.Legend = "%"

                                        Monitor.DataBuckets.Add(newDataBucket)
                                    End If
                                Catch ex As Exception
                                End Try
                                ' Memory use in bytes goes to "PROCESSUSEDMEMORY" with the legend
                                ' "Bytes".
                                Try
                                    Dim tmpDatabucket As PelbeVel.DataBucket = mdSyslogFunctions.DataBucketKeyExist(Monitor.DataBuckets, "PROCESSUSEDMEMORY")
                                    If Not IsNothing(tmpDatabucket) Then
                                        tmpDatabucket.Val = Monitor.ProcessMonitorData.MemUsage
                                        tmpDatabucket.DateTimeUTC = Monitor.MonitorUTCTime
                                    Else
                                        Dim newDataBucket As New PelbeVel.DataBucket
                                        newDataBucket.Key = "PROCESSUSEDMEMORY"
                                        newDataBucket.Description = "Process Memory Usage in Bytes"
                                        newDataBucket.MonType = PelbeVel.MonitorType.PROCESSSTATUS
                                        newDataBucket.Val = Monitor.ProcessMonitorData.MemUsage
                                        newDataBucket.DateTimeUTC = Monitor.MonitorUTCTime
                                        newDataBucket.Legend = "Bytes"

                                        Monitor.DataBuckets.Add(newDataBucket)
                                    End If
                                Catch ex As Exception
                                End Try
                                ' Memory use as a percentage goes to "PROCESSUSEDMEMORYPERCENT"
                                ' with the legend "%".
                                Try
                                    Dim tmpDatabucket As PelbeVel.DataBucket = mdSyslogFunctions.DataBucketKeyExist(Monitor.DataBuckets, "PROCESSUSEDMEMORYPERCENT")
                                    If Not IsNothing(tmpDatabucket) Then
                                        tmpDatabucket.Val = Monitor.ProcessMonitorData.MemUsagePercent
                                        tmpDatabucket.DateTimeUTC = Monitor.MonitorUTCTime
                                    Else
                                        Dim newDataBucket As New PelbeVel.DataBucket
                                        newDataBucket.Key = "PROCESSUSEDMEMORYPERCENT"
                                        newDataBucket.Description = "Process Memory Usage in %"
                                        newDataBucket.MonType = PelbeVel.MonitorType.PROCESSSTATUS
                                        newDataBucket.Val = Monitor.ProcessMonitorData.MemUsagePercent
                                        newDataBucket.DateTimeUTC = Monitor.MonitorUTCTime
                                        newDataBucket.Legend = "%"

                                        Monitor.DataBuckets.Add(newDataBucket)
                                    End If
                                Catch ex As Exception
                                End Try


                                ' Page file use in bytes goes to "PROCESSUSEDPAGEFILE" with the
                                ' legend "Bytes".
                                Try
                                    Dim tmpDatabucket As PelbeVel.DataBucket = mdSyslogFunctions.DataBucketKeyExist(Monitor.DataBuckets, "PROCESSUSEDPAGEFILE")
                                    If Not IsNothing(tmpDatabucket) Then
                                        tmpDatabucket.Val = Monitor.ProcessMonitorData.PageFileUsage
                                        tmpDatabucket.DateTimeUTC = Monitor.MonitorUTCTime
                                    Else
                                        Dim newDataBucket As New PelbeVel.DataBucket
                                        newDataBucket.Key = "PROCESSUSEDPAGEFILE"
                                        newDataBucket.Description = "Process Pagefile Usage in Bytes"
                                        newDataBucket.MonType = PelbeVel.MonitorType.PROCESSSTATUS
                                        newDataBucket.Val = Monitor.ProcessMonitorData.PageFileUsage
                                        newDataBucket.DateTimeUTC = Monitor.MonitorUTCTime
                                        newDataBucket.Legend = "Bytes"

                                        Monitor.DataBuckets.Add(newDataBucket)
                                    End If
                                Catch ex As Exception
                                End Try
                                ' Page file use as a percentage goes to
                                ' "PROCESSUSEDPAGEFILEPERCENT" with the legend "%".
                                Try
                                    Dim tmpDatabucket As PelbeVel.DataBucket = mdSyslogFunctions.DataBucketKeyExist(Monitor.DataBuckets, "PROCESSUSEDPAGEFILEPERCENT")
                                    If Not IsNothing(tmpDatabucket) Then
                                        tmpDatabucket.Val = Monitor.ProcessMonitorData.PageFileUsagePercent
                                        tmpDatabucket.DateTimeUTC = Monitor.MonitorUTCTime
                                    Else
                                        Dim newDataBucket As New PelbeVel.DataBucket
                                        newDataBucket.Key = "PROCESSUSEDPAGEFILEPERCENT"
                                        newDataBucket.Description = "Process Pagefile Usage in %"
                                        newDataBucket.MonType = PelbeVel.MonitorType.PROCESSSTATUS
                                        newDataBucket.Val = Monitor.ProcessMonitorData.PageFileUsagePercent
                                        newDataBucket.DateTimeUTC = Monitor.MonitorUTCTime
                                        newDataBucket.Legend = "%"

                                        Monitor.DataBuckets.Add(newDataBucket)
                                    End If
                                Catch ex As Exception
                                End Try

                                ' Virtual memory use in bytes goes to "PROCESSUSEDVIRTUALMEMORY"
                                ' with the legend "Bytes".
                                Try
                                    Dim tmpDatabucket As PelbeVel.DataBucket = mdSyslogFunctions.DataBucketKeyExist(Monitor.DataBuckets, "PROCESSUSEDVIRTUALMEMORY")
                                    If Not IsNothing(tmpDatabucket) Then
                                        tmpDatabucket.Val = Monitor.ProcessMonitorData.VirtualMemUsage
                                        tmpDatabucket.DateTimeUTC = Monitor.MonitorUTCTime
                                    Else
                                        Dim newDataBucket As New PelbeVel.DataBucket
                                        newDataBucket.Key = "PROCESSUSEDVIRTUALMEMORY"
                                        newDataBucket.Description = "Process Virtual Memory Usage in Bytes"
                                        newDataBucket.MonType = PelbeVel.MonitorType.PROCESSSTATUS
                                        newDataBucket.Val = Monitor.ProcessMonitorData.VirtualMemUsage
                                        newDataBucket.DateTimeUTC = Monitor.MonitorUTCTime
                                        newDataBucket.Legend = "Bytes"

                                        Monitor.DataBuckets.Add(newDataBucket)
                                    End If
                                Catch ex As Exception
                                End Try

                                ' Virtual memory use as a percentage goes to
                                ' "PROCESSUSEDVIRTUALMEMORYPERCENT" with the legend "%". This is
                                ' the last of the seven process buckets.
                                Try
                                    Dim tmpDatabucket As PelbeVel.DataBucket = mdSyslogFunctions.DataBucketKeyExist(Monitor.DataBuckets, "PROCESSUSEDVIRTUALMEMORYPERCENT")
                                    If Not IsNothing(tmpDatabucket) Then
                                        tmpDatabucket.Val = Monitor.ProcessMonitorData.VirtualMemUsagePercent
                                        tmpDatabucket.DateTimeUTC = Monitor.MonitorUTCTime
                                    Else
                                        Dim newDataBucket As New PelbeVel.DataBucket
                                        newDataBucket.Key = "PROCESSUSEDVIRTUALMEMORYPERCENT"
                                        newDataBucket.Description = "Process Virtual Memory Usage in %"
                                        newDataBucket.MonType = PelbeVel.MonitorType.PROCESSSTATUS
                                        newDataBucket.Val = Monitor.ProcessMonitorData.VirtualMemUsagePercent
                                        newDataBucket.DateTimeUTC = Monitor.MonitorUTCTime
                                        newDataBucket.Legend = "%"

                                        Monitor.DataBuckets.Add(newDataBucket)
                                    End If
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                End Select
            End If
        Catch ex As Exception
            ' Errors not caught by an inner Try end the whole call here. Only the host address and
            ' the exception message are passed on, so the stack trace is not recorded.
            RaiseEvent WriteToErrorLog("Error in SendMonitorData " & Me.IPAddress, ex.Message)
        End Try
    End Sub
End Class
