' Runs TCP port checks for monitor configurations and records each outcome. MonitorTCPConnect
' performs the connection itself through TCPConnect, while MonitorTCPConnect_Agent receives an
' SNMP_Data result produced elsewhere. When the result is usable, both set the status text and
' write a data row valued 1 for "Up" and 0 for "Down". They then refresh or create the PORTSTATE
' and RESPONSETIME buckets, run the string threshold check if an event action keyed "TCPMONITOR_"
' plus the monitor ID exists, and persist the status. On an unusable result or an exception they
' set status 0, raise WriteToErrorLog and persist.
Imports PelbeVel
Imports PelbeVel.mdSyslogFunctions
Imports PelbeVel.[Shared]
Imports System.ServiceProcess
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports NSWMI
Imports System.Management
Imports System.Web.HttpUtility
Imports System.DirectoryServices.Protocols
Imports NSSnmpInfo
Imports NSMSTeams
Imports NSslackClient
Imports Newtonsoft.Json
Imports NSSWRemoteFileGenerel
Imports EdtFtpNET
Imports EdtFtpNET.FtpClient.FtpExceptions
Imports NSVmware
Imports NeoSecTransfer
Imports System.Data.OleDb
Imports NSPIXActions

Partial Public Class SyslogHost


#Region "TCPPorts"
	''' <summary>
	''' Connects to the target and records the result in one call. The host is the WQL text when it
	''' is non-empty, otherwise the Device value converted by INET_NTOA. The port comes from OID
	''' through CInt, and the third argument is a fixed 10.
	''' </summary>
	Public Sub MonitorTCPConnect(ByVal snmpconf As SNMPMonitorConfiguration, ByVal StatTime As Long)
		Dim newData As New SNMP_Data
		Try

			Dim TCP As TCPConnect
			' If OID is not numeric text, CInt throws here. The outer Catch then handles it, so
			' the monitor is saved with status 0 and the conversion error text.
			If Not String.IsNullOrEmpty(snmpconf.WQL) Then
				TCP = New TCPConnect(snmpconf.WQL, CInt(snmpconf.OID), 10)
			Else
				TCP = New TCPConnect(INET_NTOA(snmpconf.Device), CInt(snmpconf.OID), 10)
			End If

			' The returned SNMP_Data drives every branch below. MonitorStatus tells whether a
			' result exists at all, and Status splits a usable result into two branches.
			newData = TCP.Connect

			If newData.MonitorStatus Then
				' In this method both outcomes of newData.Status run identical steps, including
				' setting Status to 1. Only the MonitorStatus test decides between recording data
				' and reporting an error.
				If newData.Status Then
					snmpconf.Status = 1
					snmpconf.StatusText = newData.StatusText
					snmpconf.LastTextValue = newData.StatusText & " - Response Time : " & getPrettyTimeFromMilliSeconds(newData.ResponseTime)
					' Only the exact texts "Up" and "Down" write a data row. Any other value text
					' writes nothing, but still reaches the buckets and the threshold check. A
					' Nothing Value throws on ToString and lands in the outer Catch.
					Select Case newData.Value.ToString()
						Case "Up"
							ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, CDbl(1), newData.Value.ToString(), newData.DataLoss, newData.ResponseTime)
						Case "Down"
							ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, CDbl(0), newData.Value.ToString(), newData.DataLoss, newData.ResponseTime)
					End Select


					' Each bucket update has its own Try with an empty Catch. A failure here
					' therefore skips only that bucket, and the threshold check and status save
					' still run.
					Try
						Dim Bucket As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "PORTSTATE")
						If Not IsNothing(Bucket) Then
							' On an existing bucket, a value other than "Up" or "Down" leaves Val
							' at its previous number. TextVal and the timestamp are still
							' overwritten.
							Select Case newData.Value.ToString()
								Case "Up"
									Bucket.Val = CDbl(1)
								Case "Down"
									Bucket.Val = CDbl(0)
							End Select
							Bucket.TextVal = newData.Value.ToString()
							Bucket.DateTimeUTC = StatTime
						Else
							' The bucket is created only the first time the key is missing from
							' DataBuckets, so later runs update this same object rather than
							' adding duplicates.
							Dim newBucket As New DataBucket
							newBucket.Key = "PORTSTATE"
							newBucket.Description = "TCP Port State"
							newBucket.MonType = Monitortype.TCP
							Select Case newData.Value.ToString()
								Case "Up"
									newBucket.Val = CDbl(1)
								Case "Down"
									newBucket.Val = CDbl(0)
							End Select
							newBucket.TextVal = newData.Value.ToString()
							newBucket.DateTimeUTC = StatTime
							newBucket.Legend = "TCP Port State"
							snmpconf.DataBuckets.Add(newBucket)
						End If
					Catch ex As Exception

					End Try

					Try
						Dim Bucket As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "RESPONSETIME")
						If Not IsNothing(Bucket) Then
							' Val holds the raw response time in milliseconds for graphing.
							' TextVal holds the same number made readable by
							' getPrettyTimeFromMilliSeconds.
							Bucket.Val = newData.ResponseTime
							Bucket.TextVal = getPrettyTimeFromMilliSeconds(newData.ResponseTime)
							Bucket.DateTimeUTC = StatTime
						Else
							Dim newBucket As New DataBucket
							newBucket.Key = "RESPONSETIME"
							newBucket.Description = "TCP Port Responsetime"
							newBucket.MonType = Monitortype.TCP
							newBucket.Val = newData.ResponseTime
							newBucket.TextVal = getPrettyTimeFromMilliSeconds(newData.ResponseTime)
							newBucket.DateTimeUTC = StatTime
							newBucket.Legend = "TCP Port Responsetime"
							snmpconf.DataBuckets.Add(newBucket)
						End If
					Catch ex As Exception

					End Try


					Dim eventindex As Integer = 0
					' The event key is built from the monitor ID, for example MonitorID 42 gives
					' "TCPMONITOR_42". A negative index means no event action is configured, and
					' the threshold check is skipped.
					eventindex = LogMessageEventCollection.Find("TCPMONITOR_" & snmpconf.MonitorID)
					If eventindex >= 0 Then
						Dim alert As New mLogMessageEventAction
						' The freshly created action object is replaced at once by the
						' collection's entry, so only the stored action reaches the threshold
						' check.
						alert = LogMessageEventCollection.Item(eventindex)
						' The threshold check returns a configuration that replaces snmpconf.
						' Whatever it changes is therefore included in the status saved just
						' below.
						snmpconf = checkStringBasedMonitorThreshold(snmpconf, newData.Value.ToString(), DeviceConfiguration, StatTime, alert)
					End If

					' The status is saved last, so it reflects the data row, the buckets and any
					' threshold outcome from this run.
					ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
				Else
					' This branch repeats the path above step for step and also reports status 1.
					snmpconf.Status = 1
					snmpconf.StatusText = newData.StatusText
					snmpconf.LastTextValue = newData.StatusText & " - Response Time : " & getPrettyTimeFromMilliSeconds(newData.ResponseTime)
					Select Case newData.Value.ToString()
						Case "Up"
							ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, CDbl(1), newData.Value.ToString(), newData.DataLoss, newData.ResponseTime)
						Case "Down"
							ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, CDbl(0), newData.Value.ToString(), newData.DataLoss, newData.ResponseTime)
					End Select


					Try
						Dim Bucket As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "PORTSTATE")
						If Not IsNothing(Bucket) Then
							Select Case newData.Value.ToString()
								Case "Up"
									Bucket.Val = CDbl(1)
								Case "Down"
									Bucket.Val = CDbl(0)
							End Select
							Bucket.TextVal = newData.Value.ToString()
							Bucket.DateTimeUTC = StatTime
						Else
							Dim newBucket As New DataBucket
							newBucket.Key = "PORTSTATE"
							newBucket.Description = "TCP Port State"
							newBucket.MonType = Monitortype.TCP
							Select Case newData.Value.ToString()
								Case "Up"
									newBucket.Val = CDbl(1)
								Case "Down"
									newBucket.Val = CDbl(0)
							End Select
							newBucket.TextVal = newData.Value.ToString()
							newBucket.DateTimeUTC = StatTime
							newBucket.Legend = "TCP Port State"
							snmpconf.DataBuckets.Add(newBucket)
						End If
					Catch ex As Exception

					End Try

					Try
						Dim Bucket As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "RESPONSETIME")
						If Not IsNothing(Bucket) Then
							Bucket.Val = newData.ResponseTime
							Bucket.TextVal = getPrettyTimeFromMilliSeconds(newData.ResponseTime)
							Bucket.DateTimeUTC = StatTime
						Else
							Dim newBucket As New DataBucket
							newBucket.Key = "RESPONSETIME"
							newBucket.Description = "TCP Port Responsetime"
							newBucket.MonType = Monitortype.TCP
							newBucket.Val = newData.ResponseTime
							newBucket.TextVal = getPrettyTimeFromMilliSeconds(newData.ResponseTime)
							newBucket.DateTimeUTC = StatTime
							newBucket.Legend = "TCP Port Responsetime"
							snmpconf.DataBuckets.Add(newBucket)
						End If
					Catch ex As Exception

					End Try


					Dim eventindex As Integer = 0
					eventindex = LogMessageEventCollection.Find("TCPMONITOR_" & snmpconf.MonitorID)
					If eventindex >= 0 Then
						Dim alert As New mLogMessageEventAction
						alert = LogMessageEventCollection.Item(eventindex)
						snmpconf = checkStringBasedMonitorThreshold(snmpconf, newData.Value.ToString(), DeviceConfiguration, StatTime, alert)
					End If

					ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
				End If
			Else
				' A missing result records no data row and touches no buckets. Only the error log
				' and a status-0 save with the returned text happen.
				RaiseEvent WriteToErrorLog("Error in MonitorSNMP_TCPConnection", newData.StatusText)
				snmpconf.Status = 0
				snmpconf.StatusText = newData.StatusText
				snmpconf.LastTextValue = newData.StatusText
				ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
			End If
		Catch ex As Exception
			' Any exception in the steps above ends here, including a bad OID, a Nothing Value or
			' a database call failure. The monitor is saved with status 0 and the exception
			' message.
			RaiseEvent WriteToErrorLog("Error in MonitorSNMP_TCPConnection", ex.Message)
			snmpconf.Status = 0
			snmpconf.StatusText = ex.Message
			snmpconf.LastTextValue = ex.Message
			ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
		Finally
			' Only the local variable is cleared. The configuration changes made above remain on
			' snmpconf.
			newData = Nothing
		End Try
	End Sub
	''' <summary>
	''' Records a result that the caller has already obtained, so no connection is opened here.
	''' Because newData is passed ByVal, setting it to Nothing in Finally does not affect the
	''' caller's variable.
	''' </summary>
	Public Sub MonitorTCPConnect_Agent(ByVal snmpconf As SNMPMonitorConfiguration, ByVal StatTime As Long, newData As SNMP_Data)
		Try
			' A false MonitorStatus means the agent delivered no usable result, and only the error
			' path below runs.
			If newData.MonitorStatus Then
				If newData.Status Then
					snmpconf.Status = 1
					snmpconf.StatusText = newData.StatusText
					' The response time is appended in readable form, so LastTextValue holds the
					' status text followed by " - Response Time : " and the formatted time.
					snmpconf.LastTextValue = newData.StatusText & " - Response Time : " & getPrettyTimeFromMilliSeconds(newData.ResponseTime)
					Select Case newData.Value.ToString()
						Case "Up"
							ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, CDbl(1), newData.Value.ToString(), newData.DataLoss, newData.ResponseTime)
						Case "Down"
							ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, CDbl(0), newData.Value.ToString(), newData.DataLoss, newData.ResponseTime)
					End Select

					Try
						Dim Bucket As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "PORTSTATE")
						If Not IsNothing(Bucket) Then
							Select Case newData.Value.ToString()
								Case "Up"
									Bucket.Val = CDbl(1)
								Case "Down"
									Bucket.Val = CDbl(0)
							End Select
							Bucket.TextVal = newData.Value.ToString()
							Bucket.DateTimeUTC = StatTime
						Else
							Dim newBucket As New DataBucket
							newBucket.Key = "PORTSTATE"
							newBucket.Description = "TCP Port State"
							newBucket.MonType = Monitortype.TCP
							Select Case newData.Value.ToString()
								Case "Up"
									newBucket.Val = CDbl(1)
								Case "Down"
									newBucket.Val = CDbl(0)
							End Select
							newBucket.TextVal = newData.Value.ToString()
							newBucket.DateTimeUTC = StatTime
							newBucket.Legend = "TCP Port State"
							snmpconf.DataBuckets.Add(newBucket)
						End If
					Catch ex As Exception

					End Try

					Try
						Dim Bucket As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "RESPONSETIME")
						If Not IsNothing(Bucket) Then
							Bucket.Val = newData.ResponseTime
							Bucket.TextVal = getPrettyTimeFromMilliSeconds(newData.ResponseTime)
							Bucket.DateTimeUTC = StatTime
						Else
							Dim newBucket As New DataBucket
							newBucket.Key = "RESPONSETIME"
							newBucket.Description = "TCP Port Responsetime"
							newBucket.MonType = Monitortype.TCP
							newBucket.Val = newData.ResponseTime
							newBucket.TextVal = getPrettyTimeFromMilliSeconds(newData.ResponseTime)
							newBucket.DateTimeUTC = StatTime
							newBucket.Legend = "TCP Port Responsetime"
							snmpconf.DataBuckets.Add(newBucket)
						End If
					Catch ex As Exception

					End Try


					Dim eventindex As Integer = 0
					eventindex = LogMessageEventCollection.Find("TCPMONITOR_" & snmpconf.MonitorID)
					If eventindex >= 0 Then
						Dim alert As New mLogMessageEventAction
						alert = LogMessageEventCollection.Item(eventindex)
						snmpconf = checkStringBasedMonitorThreshold(snmpconf, newData.Value.ToString(), DeviceConfiguration, StatTime, alert)
					End If

					ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
					' After the database save, this method also passes the configuration to
					' UpdateSNMPMonitor, a step the direct-connect method does not take.
					Me.UpdateSNMPMonitor(snmpconf)
				Else
					' Unlike the direct-connect method, a false Status here sets status 0. The
					' data row, buckets, threshold check and both saves still run, so an
					' unsuccessful check keeps its history.
					snmpconf.Status = 0
					snmpconf.StatusText = newData.StatusText
					snmpconf.LastTextValue = newData.StatusText & " - Response Time : " & getPrettyTimeFromMilliSeconds(newData.ResponseTime)
					' The same "Up"/"Down" mapping applies even in this unsuccessful branch. A
					' "Down" result thus stores 0 both in the data row and in the PORTSTATE
					' bucket.
					Select Case newData.Value.ToString()
						Case "Up"
							ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, CDbl(1), newData.Value.ToString(), newData.DataLoss, newData.ResponseTime)
						Case "Down"
							ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, CDbl(0), newData.Value.ToString(), newData.DataLoss, newData.ResponseTime)
					End Select

					Try
						Dim Bucket As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "PORTSTATE")
						If Not IsNothing(Bucket) Then
							Select Case newData.Value.ToString()
								Case "Up"
									Bucket.Val = CDbl(1)
								Case "Down"
									Bucket.Val = CDbl(0)
							End Select
							Bucket.TextVal = newData.Value.ToString()
							Bucket.DateTimeUTC = StatTime
						Else
							Dim newBucket As New DataBucket
							newBucket.Key = "PORTSTATE"
							newBucket.Description = "TCP Port State"
							newBucket.MonType = Monitortype.TCP
							Select Case newData.Value.ToString()
								Case "Up"
									newBucket.Val = CDbl(1)
								Case "Down"
									newBucket.Val = CDbl(0)
							End Select
							newBucket.TextVal = newData.Value.ToString()
							newBucket.DateTimeUTC = StatTime
							newBucket.Legend = "TCP Port State"
							snmpconf.DataBuckets.Add(newBucket)
						End If
					Catch ex As Exception

					End Try

					Try
						Dim Bucket As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "RESPONSETIME")
						If Not IsNothing(Bucket) Then
							Bucket.Val = newData.ResponseTime
							Bucket.TextVal = getPrettyTimeFromMilliSeconds(newData.ResponseTime)
							Bucket.DateTimeUTC = StatTime
						Else
							Dim newBucket As New DataBucket
							newBucket.Key = "RESPONSETIME"
							newBucket.Description = "TCP Port Responsetime"
							newBucket.MonType = Monitortype.TCP
							newBucket.Val = newData.ResponseTime
							newBucket.TextVal = getPrettyTimeFromMilliSeconds(newData.ResponseTime)
							newBucket.DateTimeUTC = StatTime
							newBucket.Legend = "TCP Port Responsetime"
							snmpconf.DataBuckets.Add(newBucket)
						End If
					Catch ex As Exception

					End Try


					Dim eventindex As Integer = 0
					' The threshold check runs in this unsuccessful branch as well, so alerts
					' configured for "TCPMONITOR_" plus the monitor ID can fire on it.
					eventindex = LogMessageEventCollection.Find("TCPMONITOR_" & snmpconf.MonitorID)
					If eventindex >= 0 Then
						Dim alert As New mLogMessageEventAction
						alert = LogMessageEventCollection.Item(eventindex)
						snmpconf = checkStringBasedMonitorThreshold(snmpconf, newData.Value.ToString(), DeviceConfiguration, StatTime, alert)
					End If

					ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
					' UpdateSNMPMonitor runs here too, after the status save, in both outcomes of
					' a usable agent result.
					Me.UpdateSNMPMonitor(snmpconf)
				End If
			Else
				' On the error paths the configuration is saved to the database only.
				' UpdateSNMPMonitor is not called on either of them.
				RaiseEvent WriteToErrorLog("Error in MonitorSNMP_TCPConnection_Agent", newData.StatusText)
				snmpconf.Status = 0
				snmpconf.StatusText = newData.StatusText
				snmpconf.LastTextValue = newData.StatusText
				ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
			End If
		Catch ex As Exception
			' Exceptions from the database calls, the threshold check or a Nothing Value are
			' reported under the agent-specific log title.
			RaiseEvent WriteToErrorLog("Error in MonitorSNMP_TCPConnection_Agent", ex.Message)
			snmpconf.Status = 0
			snmpconf.StatusText = ex.Message
			snmpconf.LastTextValue = ex.Message
			ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
		Finally
			newData = Nothing
		End Try
	End Sub
#End Region

End Class
