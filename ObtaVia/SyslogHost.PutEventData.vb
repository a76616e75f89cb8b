#Region "Imports"

Imports System
Imports System.Net
Imports System.Threading
Imports System.Data.SqlClient
Imports System.Management
Imports System.Collections.Generic
Imports System.Net.Mail
Imports PelbeVel
Imports PelbeVel.mdSyslogFunctions
Imports PelbeVel.datimeFunctions
Imports PelbeVel.getsrcdst
Imports PelbeVel.mdDefaults
Imports PelbeVel.mdDNS
Imports PelbeVel.mdSMTPmail
Imports PelbeVel.mdConfig
Imports PelbeVel.mdFileFunctions
Imports FGServerCommGeneral.mdServerMessage
Imports FGServerClassLibrary
Imports PelbeVel.SysEventLog
Imports PelbeVel.eventLogger
Imports FgLogging.LogFunction

#End Region

Partial Public Class SyslogHost

   ''' <summary>
   ''' PutEventData
   ''' </summary>
   ''' <param name="inDate"></param>
   ''' <param name="inSource"></param>
   ''' <param name="inEvent"></param>
   ''' <remarks></remarks>
   Public Sub PutEventData(ByVal UtcTime As Long, ByVal inDate As DateTime, ByVal inSource As String, ByVal inEvent As String,
                           Optional ByVal inEventQueueData As PelbeVel.DbQueueData = Nothing, Optional EvtProtocol As PelbeVel.EventProtocol = PelbeVel.EventProtocol.Syslog)
      ' Despite its name, method holds the daily log file name built from the server's current
      ' date. basefilename keeps the same digits without the extension, so the local file and the
      ' remote file of one day share a prefix.
      Dim method As String
      ' Facility and Severity stay Nothing when the PRI parse fails or getPri returns "LEA". They
      ' are passed on as they are to getKiwiPRI and into every queue record below, so those
      ' consumers see Nothing for such messages.
      Dim Facility As String = Nothing
      Dim Severity As String = Nothing
      ' Reused for two splits: first the parts of the getPri result, later the space-separated
      ' words of the message, which the PIX branches read by fixed position.
      Dim EventAnalyze() As String
      ' Starts empty, so device types without a tag parser leave it empty. Both the message count
      ' update and the event-collection check need a non-empty tag, so they are skipped for those
      ' types.
      Dim sEventTag As String = ""
      Dim remotelofilename As String
      Dim LogFileData As LogFileQueueData

      ' An empty or missing message leaves before any counter, file or queue is touched, so it
      ' never reaches the statistics.
      If String.IsNullOrEmpty(inEvent) Then
         Return
      End If

      ' Only trailing spaces are removed. Without this, a message ending in spaces would produce
      ' empty trailing entries in the later space split, which would change the Length checks used
      ' when reading the close reason of teardown messages.
      inEvent = RTrim(inEvent)

      ' Check if device type has been changed 
      If DeviceConfiguration.DeviceType <> mDeviceType Then
         ' The change is reported once, because mDeviceType takes the new value right after, so
         ' later messages of the same type pass without a log entry. The check runs per message,
         ' so a type changed in the configuration takes effect with the next message.
         RaiseEvent WriteToErrorLog("DeviceType Changed Old : " & mDeviceType & " New " & DeviceConfiguration.DeviceType, IPAddress)
         mDeviceType = DeviceConfiguration.DeviceType
      End If

      ' Remove illegal lines
      If InStr(inEvent, Chr(0)) > 0 Then inEvent = Replace(inEvent, Chr(0), "")

      ' Put correct time 
      UtcTime = DateToUTC(Month(inDate), Microsoft.VisualBasic.Day(inDate), inDate.ToLongTimeString, inDate.Year)

      ' Save last event timestamp 
      Statistics.mLastEvent = inDate

      ' Count total eventcounter
      Statistics.mtotalSyslogCounts += 1
      ' The counter is increased before the copy, so the configuration holds the count including
      ' this message (1 after the first). By this point UtcTime has already been recomputed from
      ' inDate, so every later use of UtcTime is the event time from inDate, not the value the
      ' caller passed.
      DeviceConfiguration.TotalSyslogCounts = (Statistics.mtotalSyslogCounts)

      ' Convert Today Date to a file name 
      method = Date.Today.ToShortDateString

      ' The name follows the server's current date, not inDate, so a late message goes into the
      ' file of the day it is processed. Only '-', '/' and '\' are removed; a short date pattern
      ' with another separator, such as '.', keeps that separator in the file name.
      method = Replace(method, "-", "")
      method = Replace(method, "/", "")
      method = Replace(method, "\", "")

      Dim basefilename As String

      ' Create base filename with date
      basefilename = method
      ' Add log file extention
      method = method & ".log"
      ' Built from the same digits: for digits D the local file is "D.log" and the remote copy is
      ' "D_remote.log".
      remotelofilename = basefilename & "_remote.log"

      ' Analyze severity and facility of the message and save it to statistics 
      Try
         Dim RetVal As String


         ' Split Facility and Severity

         RetVal = getPri(inEvent)

         ' getPri is expected to return facility and severity separated by one space, giving
         ' facility at index 0 and severity at index 1. A result with fewer than two parts leaves
         ' both Nothing.
         EventAnalyze = Split(RetVal, " ")

         ' A result of "LEA" is treated as carrying no facility or severity, so nothing is counted
         ' for it here.
         If RetVal <> "LEA" Then
            If UBound(EventAnalyze) > 0 Then
               Facility = Trim(EventAnalyze(0))

               ' Severity is converted with CInt and used as an index into SyslogEventsBySeverity.
               ' A non-numeric or out-of-range value throws, and the empty Catch below swallows
               ' it. Facility and Severity keep the values already assigned, but the severity
               ' counter is not increased.
               Severity = Trim(EventAnalyze(1))

               ' Save severiry statistics

               Statistics.SyslogEventsBySeverity(CInt(Severity)) += 1
            Else

            End If
         End If

      Catch e As Exception

      End Try

      ' For these types the message is cut to start at its first "%", and a fresh PRI header from
      ' getPriFac is put in front. Example: in "<13>host: %A-1-2 text", "%" sits at position 11 of
      ' 21 characters, so Right keeps 21 - 11 + 1 = 11 characters, "%A-1-2 text". Facility and
      ' Severity were read from the original header above, before this rewrite.
      If DeviceConfiguration.DeviceType = "PIX" Or DeviceConfiguration.DeviceType = "CISCOFTD" Then
         Dim tempStr As String
         Dim idx As Integer
         Dim retVal As String

         retVal = getPriFac(inEvent)

         ' InStr is 1-based and returns 0 when there is no "%". Right is then asked for Length + 1
         ' characters and returns the whole message, so the new header is put in front of the
         ' unchanged text, old header included.
         idx = InStr(inEvent, "%")

         inEvent = Microsoft.VisualBasic.Right(inEvent, inEvent.Length - idx + 1)
         tempStr = "<" & retVal & ">" & inEvent
         inEvent = tempStr
      End If

      If DeviceConfiguration.DeviceType = "MERAKIFW" Then
      End If
      If DeviceConfiguration.DeviceType = "MERAKIWIFI" Then
      End If
      If DeviceConfiguration.DeviceType = "MERAKISW" Then
      End If
      ' Inserting a PRI to make it able to remove FAC and append it again
      If DeviceConfiguration.DeviceType = "CISCOVPN" Then
         Dim tempStr As String
         Dim idx As Integer
         Dim retVal As String

         ' Same header rebuild as for PIX and CISCOFTD: everything before the first "%" is dropped
         ' and replaced by "<" & getPriFac result & ">".
         retVal = getPriFac(inEvent)

         idx = InStr(inEvent, "%")

         inEvent = Microsoft.VisualBasic.Right(inEvent, inEvent.Length - idx + 1)
         tempStr = "<" & retVal & ">" & inEvent
         inEvent = tempStr
      End If

      ' The text is cut to start at the first "%", but no new header is put in front. The
      ' IOSSWITCH case of the tag dispatch below applies removePriFac to the result after reading
      ' the tag.
      If DeviceConfiguration.DeviceType = "IOSSWITCH" Then
         Dim idx As Integer
         Dim retVal As String

         retVal = getPriFac(inEvent)

         idx = InStr(inEvent, "%")

         inEvent = Microsoft.VisualBasic.Right(inEvent, inEvent.Length - idx + 1)
      End If

      If DeviceConfiguration.DeviceType = "WINDOWSAGENT" Then
         Dim tempStr As String
         Dim idx As Integer
         Dim retVal As String

         ' Same header rebuild as for PIX and CISCOFTD; the tag parser for this type later reads
         ' the rebuilt text.
         retVal = getPriFac(inEvent)

         idx = InStr(inEvent, "%")

         inEvent = Microsoft.VisualBasic.Right(inEvent, inEvent.Length - idx + 1)
         tempStr = "<" & retVal & ">" & inEvent
         inEvent = tempStr
      End If


      ' Save to logfiles

      ' Check if Log to file is active 

      If DeviceConfiguration.SaveSyslogToFile = True Then


         ' Queued event-log records are written in their own layout, built from the record's
         ' fields rather than from inEvent. Plain syslog messages take the Else path and are
         ' written as they stand after the header rewrite above.
         If IsNothing(inEventQueueData) = False Then

            Dim eventString As String
            ' A new record is built for every message and handed off through the event, so no
            ' record object is shared between messages.
            LogFileData = New LogFileQueueData
            Try
               ' Save eventdata to db write
               LogFileData.Device = IPAddress

               ' Records from the event-log queue are counted by their own Severity only when the
               ' PRI parse above gave no severity, so each message is counted once in
               ' SyslogEventsBySeverity.
               If IsNothing(Severity) Then Statistics.SyslogEventsBySeverity(inEventQueueData.Severity) += 1

               ' Builds one bracketed line, "%EVTLOG [log source] [severity text] [event source]
               ' [category] [code] [user] message", with the severity number turned into text by
               ' getSeverityTypes.
               eventString = "%EVTLOG [" & inEventQueueData.LogSource & "] [" & getSeverityTypes(inEventQueueData.Severity) & "] [" & _
                                inEventQueueData.EventSource & "] [" & inEventQueueData.EventCategory & "] [" & inEventQueueData.EventCode & "] [" & _
                                inEventQueueData.EventUser & "] " & inEventQueueData.EventMessage

               ' Carriage returns and line feeds are removed and tabs become spaces, so the record
               ' stays on one line of the log file. For example, "a", CR, LF, "b", tab, "c"
               ' becomes "ab c".
               eventString = eventString.Replace(vbCr, "")
               eventString = eventString.Replace(vbLf, "")
               eventString = eventString.Replace(ControlChars.Tab, " ")

               ' Format event string and remove extra lines of text
               LogFileData.EventData = eventString


               LogFileData.LogFilePath = DeviceConfiguration.LogFileFolder
               LogFileData.LogfileName = method
               ' The date comes from the record's own UTCTime, converted back to a DateTime, not
               ' from inDate, so the file line shows when the record was created at its source.
               LogFileData.LogDate = getStdSyslogDatetime(UTCtoDateTime(inEventQueueData.UTCTime))
               ' Facility and Severity are the values parsed from inEvent above and may be
               ' Nothing.
               LogFileData.LogSeverityText = getKiwiPRI(Severity, Facility)

               LogFileData.PutToArchive = DeviceConfiguration.ArchiveLogfile

               ' ArchiveFolder is filled only when archiving is on, so a WriteToLog handler should
               ' read it only when PutToArchive is True.
               If LogFileData.PutToArchive = True Then
                  LogFileData.ArchiveFolder = DeviceConfiguration.Archivefolder
               End If


               ' The file write itself is done by whoever handles WriteToLog; this method only
               ' fills the record, and the Finally drops the local reference afterwards. An
               ' exception while filling the record is swallowed, and nothing is written for that
               ' message.
               RaiseEvent WriteToLog(LogFileData)

            Catch ex As Exception
            Finally
               LogFileData = Nothing
               eventString = Nothing
            End Try
         Else

            LogFileData = New LogFileQueueData
            Try
               ' Save eventdata to db write
               LogFileData.EventData = inEvent
               LogFileData.Device = IPAddress
               LogFileData.LogFilePath = DeviceConfiguration.LogFileFolder
               LogFileData.LogfileName = method
               ' Plain messages are dated from inDate through getStdSyslogDatetime, unlike queued
               ' records, which use their own UTCTime.
               LogFileData.LogDate = getStdSyslogDatetime(inDate)
               LogFileData.LogSeverityText = getKiwiPRI(Severity, Facility)
               LogFileData.PutToArchive = DeviceConfiguration.ArchiveLogfile

               If LogFileData.PutToArchive = True Then
                  LogFileData.ArchiveFolder = DeviceConfiguration.Archivefolder
               End If

               RaiseEvent WriteToLog(LogFileData)
               LogFileData = Nothing

            Catch ex As Exception
            Finally
               LogFileData = Nothing
            End Try
         End If

      End If


      ' Queued event-log records end here: after WindowsEventLogHandler.AnalyzeEventLog returns,
      ' Exit Sub skips the tag analysis and also the update of OldEventIdentity at the end. If
      ' AnalyzeEventLog throws, the exception is swallowed and the record falls through to the
      ' normal syslog path below.
      If IsNothing(inEventQueueData) = False Then
         Try
            inEventQueueData = WindowsEventLogHandler.AnalyzeEventLog(inDate, inEventQueueData, LogMessageEventCollection, DeviceConfiguration)
            Exit Sub
         Catch ex As Exception
            ' Do nothing yet 
         End Try
      End If

      ' Split on single spaces. The PIX branches below read fields by fixed index in this array,
      ' so two spaces in a row add an empty entry and shift every later index by one.
      EventAnalyze = Split(inEvent, " ")

      Select Case DeviceConfiguration.DeviceType
         Case "PIX", "CISCOFTD" ' PIX and CiscoFTD use same syslog format
            ' The tag comes from the first word only. After the header rebuild above, that word is
            ' the new PRI header followed by the part of the message starting at "%".
            sEventTag = getPixLogMessageType(EventAnalyze(0))
         Case "STDSYSLOG" ' Send atm analyze 
            ' STDSYSLOG has no message ids, so the severity number is used as the tag and the
            ' collection is searched by severity. The PRI header is then removed, so later steps
            ' store the text without it.
            sEventTag = Severity ' Store on severity
            inEvent = removePriFac(inEvent)
         Case "IOSROUTER" ' CiscoRouter
            sEventTag = getIosRouterLogMessageType(inEvent)
         Case "IOSSWITCH" ' CiscoSwitch
            ' The tag is read before removePriFac changes the text, so the parser sees the message
            ' with its header still in place.
            sEventTag = getIosRouterLogMessageType(inEvent)
            inEvent = removePriFac(inEvent)
         Case "SNORT" ' Snort
            ' call nothing yet 

         Case "CISCOVPN" ' CiscoVPN
            ' CISCOVPN and WINDOWSAGENT read the tag from the whole rebuilt message, not only from
            ' its first word.
            sEventTag = getCiscoVPNLogMessageType(inEvent)

         Case "EVTLOG" ' Eventlog Nt 

         Case "WINDOWSAGENT" ' Windows Agent
            sEventTag = getCiscoACSLogMessageType(inEvent)

         ' These types, like SNORT and EVTLOG above, set no tag, so sEventTag stays empty and the
         ' count update and event check below are skipped for them.
         Case "FIREWALL1"
         Case "MERAKIFW"
         Case "MERAKISW"
         Case "MERAKIWIFI"
      End Select

      ' Updtae sta for eventid 

      If Not String.IsNullOrEmpty(sEventTag) Then
         ' Counts the message under its tag. This runs for every tagged message, whether or not
         ' the tag is configured in LogMessageEventCollection.
         UpdateLogMessageCount(sEventTag)
      End If

      ' Analye Event Message and save it to the event table 
      If Not String.IsNullOrEmpty(sEventTag) Then
         Try
            Dim index As Integer
            ' Find returns the position of the configured event for this tag, or a negative value
            ' when none is configured; in that case the message is only counted.
            index = LogMessageEventCollection.Find(sEventTag)
            If index >= 0 Then
               ' Disabled events are skipped entirely: no check, no alert and no event row.
               If LogMessageEventCollection.Item(index).EventEnabled = True Then

                  Dim EventMessageSearchResult As LogMessageEventReturn

                  ' CheckEvent decides, for this date and text, whether the message matches
                  ' (Status), whether it is filtered (FilterEventStatus), and whether its alert is
                  ' new (CreateAlert) or already exists (HasAlertID). It also supplies the event
                  ' and alert counts copied into the queue records below.
                  EventMessageSearchResult = LogMessageEventCollection.Item(index).CheckEvent(inDate, inEvent)

                  If EventMessageSearchResult.Status = True Then
                     EventMessageSearchResult.DeviceIPAddress = DeviceConfiguration.IPAddress
                     EventMessageSearchResult.DeviceName = DeviceConfiguration.HostName

                     ' Unfiltered matches produce queue records. Filtered matches reach only the
                     ' ElseIf below, which stamps the time on the result and queues nothing.
                     If EventMessageSearchResult.FilterEventStatus = False Then
                        ' Push Event data to event table 

                        Dim inEventMessage As String
                        Dim severityNumber As PelbeVel.SeverityTypes
                        inEventMessage = inEvent

                        Try

                           ' With alerting on, notifications are raised and an alert is created or
                           ' updated. With alerting off, the Else branch queues a plain event row
                           ' only.
                           If LogMessageEventCollection.Item(index).AlertEnabled = True Then

                              Dim EventGuid As Guid
                              Dim nowUtcTime As Long

                              ' nowUtcTime is the processing time from the local clock, kept apart
                              ' from UtcTime, the event time from inDate. Alerts record both: the
                              ' creation time from now, and the first and last event times from
                              ' the message.
                              nowUtcTime = DateToUTC(Month(Date.Now), Microsoft.VisualBasic.Day(Date.Now), Date.Now.ToLongTimeString, Date.Today.Year)

                              ' Alert system is enabled
                              ' Insert or update eventdata

                              EventMessageSearchResult.UTCTime = nowUtcTime

                              If LogMessageEventCollection.Item(index).EventNotificationEnabled = True Then
                                 Dim i As Integer
                                 ' One AlertByNotification event is raised per entry of
                                 ' EventNotificationArray, each with the same message, result and
                                 ' severity.
                                 For i = 0 To LogMessageEventCollection.Item(index).EventNotificationArray.Count - 1
                                    ' Severity is the text parsed from the header, and only 1, 4
                                    ' and 6 are mapped. Any other value keeps the severityNumber
                                    ' from the previous pass, or the enum's default value on the
                                    ' first pass.
                                    Select Case Severity
                                       Case 1 : severityNumber = SeverityTypes.Alert
                                       Case 4 : severityNumber = SeverityTypes.Warning
                                       Case 6 : severityNumber = SeverityTypes.Info
                                    End Select

                                    ' Send notification events
                                    RaiseEvent AlertByNotification(LogMessageEventCollection.Item(index).EventNotificationArray.Item(i), inEvent, EventMessageSearchResult, severityNumber)
                                 Next
                              End If

                              ' A new alert gets a fresh EventID, which also becomes
                              ' EventIdentity, the shared ID that later src/dst records of this
                              ' call point to.
                              If EventMessageSearchResult.CreateAlert = True Then
                                 Dim DbQueueData As DbQueueData

                                 DbQueueData = New DbQueueData
                                 Try
                                    DbQueueData.Device = mIPAddress
                                    DbQueueData.EventTag = sEventTag
                                    DbQueueData.Alerdescription = EventMessageSearchResult.EventDescription
                                    DbQueueData.AlertSeverity = Severity
                                    DbQueueData.AlertResolution = 0
                                    DbQueueData.AlertTimeCreatedUtcTime = nowUtcTime

                                    ' For a new alert, the first and last event times are both the
                                    ' event time of this one message.
                                    DbQueueData.TimeFirstEventUtcTime = UtcTime
                                    DbQueueData.TimeLastEventUtcTime = UtcTime
                                    DbQueueData.UTCTime = UtcTime
                                    DbQueueData.Severity = Severity
                                    DbQueueData.Facility = Facility
                                    DbQueueData.EventMessage = CheckSQLStr(inEventMessage)
                                    DbQueueData.DeviceType = DeviceConfiguration.DeviceType
                                    DbQueueData.EventCount = EventMessageSearchResult.EventCount

                                    EventGuid = getAlertGuid()
                                    DbQueueData.AlertID = EventMessageSearchResult.AlertID
                                    DbQueueData.EventID = getAlertGuid.ToString
                                    ' EventIdentity is a class-level value shared with later steps
                                    ' and later calls. The forensic and statistics branches below
                                    ' use it as the EventID of their src/dst records.
                                    EventIdentity = DbQueueData.EventID

                                    DbQueueData.EventCount = EventMessageSearchResult.EventCount
                                    DbQueueData.AlertCount = EventMessageSearchResult.AlertCounts
                                    ' The alert ID from CheckEvent is mapped to this device and
                                    ' tag before the record is queued.
                                    Call mdAlertEventMapper.AddAlertEventMapping(EventMessageSearchResult.AlertID, DeviceConfiguration.IPAddress, sEventTag)
                                    DbQueueData.CreateAlert = True
                                    ' Both flags are set, so the queue consumer creates the alert
                                    ' and its first event row from this one record.
                                    DbQueueData.CreateEvent = True
                                    ServerDBlog.PutToDBQueue(DbQueueData)
                                 Catch ex As Exception
                                 Finally
                                    DbQueueData = Nothing
                                 End Try
                              ElseIf EventMessageSearchResult.HasAlertID = True Then
                                 ' An existing alert is updated rather than created. The record
                                 ' carries the alert ID and counts from CheckEvent and only the
                                 ' CreateUpdateAlert flag.
                                 Dim DbQueueData As DbQueueData
                                 DbQueueData = New DbQueueData

                                 Try
                                    DbQueueData.Alerdescription = EventMessageSearchResult.EventDescription
                                    DbQueueData.AlertSeverity = Severity
                                    DbQueueData.AlertResolution = 0
                                    DbQueueData.AlertTimeCreatedUtcTime = nowUtcTime
                                    DbQueueData.TimeFirstEventUtcTime = (UtcTime)
                                    DbQueueData.EventID = getAlertGuid.ToString
                                    ' Each update still gets a new EventID, and EventIdentity
                                    ' follows it.
                                    EventIdentity = DbQueueData.EventID
                                    DbQueueData.Device = mIPAddress
                                    DbQueueData.EventTag = sEventTag
                                    DbQueueData.UTCTime = UtcTime
                                    DbQueueData.Severity = Severity
                                    DbQueueData.Facility = Facility
                                    DbQueueData.EventMessage = CheckSQLStr(inEventMessage)
                                    DbQueueData.DeviceType = DeviceConfiguration.DeviceType
                                    DbQueueData.EventCount = EventMessageSearchResult.EventCount
                                    DbQueueData.AlertID = EventMessageSearchResult.AlertID
                                    DbQueueData.AlertCount = EventMessageSearchResult.AlertCounts

                                    ' UTCTime was set to the event time above; this later
                                    ' assignment wins, so the update record carries the processing
                                    ' time.
                                    DbQueueData.UTCTime = nowUtcTime

                                    DbQueueData.CreateUpdateAlert = True
                                    ServerDBlog.PutToDBQueue(DbQueueData)
                                 Catch ex As Exception
                                 Finally
                                    DbQueueData = Nothing
                                 End Try
                              End If
                           Else
                              ' Create event 
                              ' Send data to event SQL processor

                              Dim DbQueueData As DbQueueData

                              ' Without alerting only an event row is queued, and EventIdentity is
                              ' not changed here. If enabled, the forensic or statistics branch
                              ' below may therefore create its own event row.
                              DbQueueData = New DbQueueData
                              Try
                                 DbQueueData.TimeFirstEventUtcTime = (UtcTime)
                                 DbQueueData.EventID = getAlertGuid.ToString
                                 DbQueueData.UTCTime = UtcTime
                                 DbQueueData.Severity = Severity
                                 DbQueueData.Facility = Facility
                                 DbQueueData.EventTag = sEventTag
                                 ' CheckSQLStr is applied to every message text before it goes
                                 ' into a queue record.
                                 DbQueueData.EventMessage = CheckSQLStr(inEventMessage)
                                 DbQueueData.Device = mIPAddress
                                 DbQueueData.DeviceType = DeviceConfiguration.DeviceType
                                 DbQueueData.EventCount = EventMessageSearchResult.EventCount
                                 DbQueueData.UTCTime = UtcTime

                                 ' Insert into database

                                 DbQueueData.CreateEvent = True
                                 ServerDBlog.PutToDBQueue(DbQueueData)
                              Catch ex As Exception
                              Finally
                                 DbQueueData = Nothing
                              End Try
                           End If

                        Catch ex As Exception
                           ' Only failures while building the alert or event records are logged;
                           ' failures in the surrounding steps are swallowed by the outer Catch.
                           RaiseEvent WriteToErrorLog("PutEventData - add data to eventlog " & IPAddress & " ", ex.Message)

                        End Try

                     ElseIf EventMessageSearchResult.FilterEventStatus = True Then
                        Dim inEventMessage As String

                        ' Filtered matches queue nothing; only the result's UTCTime is set to the
                        ' processing time.
                        inEventMessage = inEvent

                        Try
                           If LogMessageEventCollection.Item(index).AlertEnabled = True Then
                              Dim nowUtcTime As Long
                              nowUtcTime = DateToUTC(Month(Date.Now), Microsoft.VisualBasic.Day(Date.Now), Date.Now.ToLongTimeString, Date.Today.Year)

                              ' Alert system is enabled
                              ' Insert or update eventdata

                              EventMessageSearchResult.UTCTime = nowUtcTime

                              ' # Section is removed for alert update

                              If EventMessageSearchResult.CreateAlert = True Then
                              ElseIf EventMessageSearchResult.HasAlertID = True Then
                                 ' Check if filterAlert is present 
                              End If
                           End If
                        Catch ex As Exception

                        Finally
                        End Try
                     End If
                  End If
               End If
            Else
               ' Sync event before normal handling
               ' Event not logged in collection 
            End If
         Catch ex As Exception

         End Try

      End If

      ' Statistics Analyze 

      ' Save Accesscontrollist events to table 'ACL_Events' 
      If DeviceConfiguration.DeviceType = "PIX" Or DeviceConfiguration.DeviceType = "CISCOFTD" Then
         ' For these tags the message is turned into a forensic src/dst record. Records are queued
         ' only when getsrcdst finds both a source and a destination address.
         Select Case sEventTag
            Case "106001", "106006", "106007", "106011", "106012", "106013", _
                  "106015", "106016", "106017", "106020", "106021", "106022", "106023", "305005", "710005", "710003"
               ' Save Acl eventdata to db write log 
               Dim Eventdata
               Dim DenySource As DenySourceClass
               ' getsrcdst returns an array read by position: source IP at 0, source port at 1,
               ' destination IP at 2 and destination port at 3.
               Eventdata = getsrcdst.getsrcdst(inEvent, PelbeVel.Devicetype.PIX, sEventTag)
               Try
                  ' An empty source or destination IP ends the handling of this tag with nothing
                  ' queued.
                  If Eventdata(0) = "" Or Eventdata(2) = "" Then
                  Else

                     ' Debug eventlogging  

                     ' Put denysource and protocol types into database for search dbqueue before checking complete to be ready for mangler



                     Try
                     Catch ex As Exception
                        RaiseEvent WriteToErrorLog("PutEventData - DenySource1 ", ex.Message)
                        DenySource = New DenySourceClass
                        DenySource.sourceip = Eventdata(0)
                        DenySource.sourceport = Eventdata(1)
                        DenySource.destip = Eventdata(2)
                        DenySource.destport = Eventdata(3)
                        DenySource.denycount = 1
                     End Try

                     ' When source event data is to be saved, an event row is created first, so
                     ' the src/dst record has an EventID to point to.
                     If DeviceConfiguration.ForensicsSaveSourceEventData Then
                        ' OldEventIdentity holds the value EventIdentity had at the end of the
                        ' previous call. Equality therefore means that no alert step in this call
                        ' produced a new EventID.
                        If EventIdentity = OldEventIdentity Or EventIdentity = Nothing Then
                           Dim DbQueueData As DbQueueData

                           DbQueueData = New DbQueueData
                           Try
                              DbQueueData.TimeFirstEventUtcTime = (UtcTime)
                              DbQueueData.EventID = getAlertGuid.ToString
                              ' The new ID replaces EventIdentity, so the src/dst record below
                              ' points to this row.
                              EventIdentity = DbQueueData.EventID
                              DbQueueData.UTCTime = UtcTime
                              DbQueueData.Severity = Severity
                              DbQueueData.Facility = Facility
                              DbQueueData.EventTag = sEventTag
                              DbQueueData.EventMessage = CheckSQLStr(inEvent)
                              DbQueueData.Device = mIPAddress
                              DbQueueData.DeviceType = DeviceConfiguration.DeviceType
                              DbQueueData.EventCount = 1
                              DbQueueData.UTCTime = UtcTime
                              ' Insert into database
                              DbQueueData.CreateEvent = True
                              ServerDBlog.PutToDBQueue(DbQueueData)


                           Catch ex As Exception

                           Finally
                              DbQueueData = Nothing

                           End Try

                        End If
                     End If

                     Dim DbQueueDataSrcDst As DbQueueData
                     DbQueueDataSrcDst = New DbQueueData

                     ' Points at the EventID made in this call when there is one, otherwise at the
                     ' last one kept from an earlier call. It may be Nothing or empty if no ID has
                     ' been made yet.
                     DbQueueDataSrcDst.EventID = EventIdentity
                     ' Each src/dst record gets its own GUID, separate from the event ID.
                     DbQueueDataSrcDst.SrcDstID = getAlertGuid.ToString
                     DbQueueDataSrcDst.UTCTime = UtcTime
                     DbQueueDataSrcDst.Device = mIPAddress
                     DbQueueDataSrcDst.EventTag = sEventTag
                     DbQueueDataSrcDst.EventMessage = CheckSQLStr(inEvent)
                     DbQueueDataSrcDst.DeviceType = DeviceConfiguration.DeviceType

                     DbQueueDataSrcDst.srcIP = Eventdata(0)
                     ' Ports arrive as text. An empty port is stored as 0 and a numeric one as its
                     ' value; a port name is first turned into a number by getPortNrFromPortDesc.
                     ' A name it cannot map makes CInt throw, which the Catch around this tag
                     ' logs, and the record is then not queued.
                     If Eventdata(1) = "" Then

                        DbQueueDataSrcDst.srcPort = 0
                     Else
                        If IsNumeric(Eventdata(1)) = False Then
                           Eventdata(1) = getPortNrFromPortDesc(Eventdata(1))
                        End If
                        DbQueueDataSrcDst.srcPort = CInt(Eventdata(1))
                     End If

                     DbQueueDataSrcDst.DstIP = Eventdata(2)

                     If Eventdata(3) = "" Then
                        DbQueueDataSrcDst.DstPort = 0
                     Else
                        If IsNumeric(Eventdata(3)) = False Then
                           Eventdata(3) = getPortNrFromPortDesc(Eventdata(3))
                        End If
                        DbQueueDataSrcDst.DstPort = CInt(Eventdata(3))
                     End If

                     ' The protocol is found by searching the upper-cased message in the order
                     ' TCP, UDP, ICMP, and the first match wins. A message containing both "tcp"
                     ' and "udp" is stored as TCP; a message with none of them leaves Protocol
                     ' unset.
                     If InStr(UCase(inEvent), "TCP") > 0 Then
                        DbQueueDataSrcDst.Protocol = "TCP"
                     ElseIf InStr(UCase(inEvent), "UDP") > 0 Then
                        DbQueueDataSrcDst.Protocol = "UDP"
                     ElseIf InStr(UCase(inEvent), "ICMP") > 0 Then
                        DbQueueDataSrcDst.Protocol = "ICMP"

                     End If

                     'Debug code 
                     Try
                        ' For this tag, a record whose text named no protocol is stored as ICMP.
                        If DbQueueDataSrcDst.EventTag = "106013" Then

                           If DbQueueDataSrcDst.Protocol = "" Then DbQueueDataSrcDst.Protocol = "ICMP"

                           If IsNumeric(DbQueueDataSrcDst.DstIP) = False Then

                           End If
                        End If

                     Catch Ex As Exception
                        RaiseEvent WriteToErrorLog("PutEventData - Fejl ved tjek af Protocol type ICMP " & IPAddress & " ", Ex.Message)
                     End Try

                     DbQueueDataSrcDst.CreateSrcDstForensics = True
                     Try

                        ' When local name lookup is configured, local source addresses are
                        ' resolved through LocalDNSCache, keyed by the numeric form from
                        ' INET_ATON.
                        If ServerConfiguration.getLocalIPDNS = True Then

                           If IsNothing(DbQueueDataSrcDst.srcIP) Then
                              RaiseEvent WriteToErrorLog("PutEventData - SrcDstForensics ", "SrcIP i NULL")
                           End If

                           If checkLocalIPaddress(DbQueueDataSrcDst.srcIP) = True Then

                              ' An address not yet cached is resolved once with getDNSName and
                              ' stored as a one-entry list. An address already cached is only
                              ' passed to checkForUpdate.
                              If LocalDNSCache.IPinDNSCache(INET_ATON(DbQueueDataSrcDst.srcIP)) = False Then
                                 Dim resolve As String
                                 Dim Records As ArrayList

                                 resolve = getDNSName(DbQueueDataSrcDst.srcIP)
                                 Records = New ArrayList
                                 Records.Add(resolve)
                                 LocalDNSCache.AddToCache(INET_ATON(DbQueueDataSrcDst.srcIP), Records)
                              Else
                                 LocalDNSCache.checkForUpdate(INET_ATON(DbQueueDataSrcDst.srcIP))
                              End If
                           End If

                           If checkLocalIPaddress(DbQueueDataSrcDst.DstIP) = True Then

                              ' Local Dns Cache has a 1 hour cache timer so local computer names is refreshed every hour

                           End If
                        End If
                     Catch ex As Exception

                     End Try

                     ' Queued after the DNS step. An exception in that step is swallowed, so the
                     ' record is still queued.
                     ServerDBlog.PutToDBQueue(DbQueueDataSrcDst)

                     ' The remote copy goes through the same WriteToLog event as the local file.
                     ' It differs in three ways: "_remote" is added to the device name, the remote
                     ' folder and file name are used, and the date is UtcTime as plain number
                     ' text.
                     If DeviceConfiguration.SaveSyslogToRemoteFile = True Then

                        Dim RemoteLogFileData As LogFileQueueData

                        RemoteLogFileData = New LogFileQueueData
                        Try
                           ' Save eventdata to db write
                           RemoteLogFileData.Device = IPAddress & "_remote"
                           RemoteLogFileData.EventData = inEvent
                           RemoteLogFileData.LogFilePath = DeviceConfiguration.LogRemoteFileFolder
                           RemoteLogFileData.LogfileName = remotelofilename
                           RemoteLogFileData.LogDate = UtcTime.ToString
                           RemoteLogFileData.LogSeverityText = getKiwiPRI(Severity, Facility)
                           RaiseEvent WriteToLog(RemoteLogFileData)

                        Catch ex As Exception

                        Finally
                           RemoteLogFileData = Nothing

                        End Try
                     End If
                  End If


               Catch ex As Exception
                  RaiseEvent WriteToErrorLog("PutEventData - DenySource2 " & IPAddress & " ", ex.Message)
               End Try


            ' Connection messages. Build messages register a connection number in PIXStats.
            ' Teardown messages look that number up and produce a statistics record with duration,
            ' bytes, endpoints and global address.
            Case "302001", 302002, 302005, 302006, 302013, 302014, 302015, 302016, 302021, 710002
               ' check if events should be saved to Ip Statistics
               'check if events should be saved to per session statistics 

               EventAnalyze = Split(inEvent, " ")
               Try
               Dim eventdata() As Object
               ' Same event-row creation as in the forensic branch, controlled by
               ' StatisticsSaveSourceEventData instead.
               If DeviceConfiguration.StatisticsSaveSourceEventData Then
                  If EventIdentity = OldEventIdentity Or EventIdentity = Nothing Then
                     Dim DbQueueData As DbQueueData

                     DbQueueData = New DbQueueData
                     Try
                        DbQueueData.TimeFirstEventUtcTime = (UtcTime)
                        DbQueueData.EventID = getAlertGuid.ToString
                        EventIdentity = DbQueueData.EventID
                        DbQueueData.UTCTime = UtcTime
                        DbQueueData.Severity = Severity
                        DbQueueData.Facility = Facility
                        DbQueueData.EventMessage = CheckSQLStr(inEvent)
                        DbQueueData.Device = mIPAddress
                        DbQueueData.DeviceType = DeviceConfiguration.DeviceType
                        DbQueueData.EventCount = 1
                        DbQueueData.EventTag = sEventTag
                        DbQueueData.UTCTime = UtcTime
                        ' Insert into database

                        DbQueueData.CreateEvent = True
                        ServerDBlog.PutToDBQueue(DbQueueData)
                     Catch ex As Exception

                     Finally
                        DbQueueData = Nothing
                     End Try

                  End If
               End If

               ' One statistics record is prepared for every tag of this group. Each case below
               ' fills the fields it can read and queues the record itself; the build cases leave
               ' it unqueued.
               Dim DbQueueDataSrcDst As DbQueueData

               ' Add Source dbaccess statistic
               DbQueueDataSrcDst = New DbQueueData
               If OldEventIdentity = EventIdentity Then

               End If
               ' As in the forensic branch, EventIdentity may come from this call or from an
               ' earlier one.
               DbQueueDataSrcDst.EventID = EventIdentity
               DbQueueDataSrcDst.SrcDstID = getAlertGuid.ToString
               DbQueueDataSrcDst.UTCTime = UtcTime
               DbQueueDataSrcDst.Device = mIPAddress
               DbQueueDataSrcDst.DeviceType = DeviceType
               DbQueueDataSrcDst.EventTag = sEventTag

               Select Case sEventTag
                  Case "302001" ' 302001: Built inbound TCP connection 19049 for faddr 172.22.1.20/4803 gaddr 192.168.4.32/119 laddr 192.168.4.32/119
                     Try
                        If DeviceConfiguration.SaveSyslogToRemoteFile = True Then

                           Dim RemoteLogFileData As LogFileQueueData

                           RemoteLogFileData = New LogFileQueueData
                           Try
                              ' Save eventdata to db write
                              RemoteLogFileData.Device = IPAddress & "_remote"
                              RemoteLogFileData.EventData = inEvent
                              RemoteLogFileData.LogFilePath = DeviceConfiguration.LogRemoteFileFolder
                              RemoteLogFileData.LogfileName = remotelofilename
                              RemoteLogFileData.LogDate = UtcTime.ToString
                              RemoteLogFileData.LogSeverityText = getKiwiPRI(Severity, Facility)
                              RaiseEvent WriteToLog(RemoteLogFileData)

                           Catch ex As Exception

                           Finally
                              RemoteLogFileData = Nothing

                           End Try
                        End If

                        ' Word positions follow the sample in the case comment: word 2 is
                        ' "inbound" or "outbound", and word 5 is the connection number. AddStats
                        ' stores that number for this device together with the direction, so the
                        ' matching teardown message can find it; no global string is stored for
                        ' these.
                        If EventAnalyze(2) = "inbound" Then
                           PIXStats.AddStats(EventAnalyze(5), PIXConnectionStatsClass.ProtocolType.TCP, PIXConnectionStatsClass.ConnectionDirection.Inbound, IPAddress, "")
                        ElseIf EventAnalyze(2) = "outbound" Then
                           PIXStats.AddStats(EventAnalyze(5), PIXConnectionStatsClass.ProtocolType.TCP, PIXConnectionStatsClass.ConnectionDirection.Outbound, IPAddress, "")
                        End If
                     Catch ex As Exception
                        RaiseEvent WriteToErrorLog("PutEventData - Event Tag 302001 " & IPAddress & " ", ex.Message)
                     End Try
                  ' Teardown of a connection registered by a build message. Without a PIXStats
                  ' entry for word 4, nothing is queued.
                  Case "302002"

                     Try
                        If DeviceConfiguration.SaveSyslogToRemoteFile = True Then

                           Dim RemoteLogFileData As LogFileQueueData

                           RemoteLogFileData = New LogFileQueueData
                           Try
                              ' Save eventdata to db write
                              RemoteLogFileData.Device = IPAddress & "_remote"
                              RemoteLogFileData.EventData = inEvent
                              RemoteLogFileData.LogFilePath = DeviceConfiguration.LogRemoteFileFolder
                              RemoteLogFileData.LogfileName = remotelofilename
                              RemoteLogFileData.LogDate = UtcTime.ToString
                              RemoteLogFileData.LogSeverityText = getKiwiPRI(Severity, Facility)
                              RaiseEvent WriteToLog(RemoteLogFileData)

                           Catch ex As Exception

                           Finally
                              RemoteLogFileData = Nothing

                           End Try
                        End If

                        Dim CiscoPixStatData As PIXStatsRecord

                        CiscoPixStatData = PIXStats.FindConnectionNr(EventAnalyze(4), IPAddress)

                        If CiscoPixStatData.ReturnState = True Then
                           ' getSrcDstTimeInSec reads the duration from word 12 of the message and
                           ' returns seconds. The start time is the event time minus this
                           ' duration, so an event at UtcTime 1000 with a 90-second duration gets
                           ' a start time of 910.
                           DbQueueDataSrcDst.StatTimeSec = getSrcDstTimeInSec(inEvent, " ", 12)
                           DbQueueDataSrcDst.StatStartTime = (UtcTime - DbQueueDataSrcDst.StatTimeSec)
                           DbQueueDataSrcDst.StatProtocol = "TCP"
                           ' The byte count is taken as text from word 14.
                           DbQueueDataSrcDst.StatTotalBytes = EventAnalyze(14)

                           ' The direction stored at build time decides which word is the source.
                           ' Inbound takes word 6 as source and word 10 as destination; outbound
                           ' swaps them.
                           If CiscoPixStatData.Direction = PIXConnectionStatsClass.ConnectionDirection.Inbound Then
                              eventdata = getIPandPort(EventAnalyze(6))
                              DbQueueDataSrcDst.StatSrcIP = CStr(eventdata(0))
                              DbQueueDataSrcDst.StatsrcPort = CInt(eventdata(1))

                              eventdata = getIPandPort(EventAnalyze(10))
                              DbQueueDataSrcDst.StatDstIP = CStr(eventdata(0))
                              DbQueueDataSrcDst.StatDstPort = CInt(eventdata(1))
                           ElseIf CiscoPixStatData.Direction = PIXConnectionStatsClass.ConnectionDirection.Outbound Then
                              eventdata = getIPandPort(EventAnalyze(10))
                              DbQueueDataSrcDst.StatSrcIP = CStr(eventdata(0))
                              DbQueueDataSrcDst.StatsrcPort = CInt(eventdata(1))

                              eventdata = getIPandPort(EventAnalyze(6))
                              DbQueueDataSrcDst.StatDstIP = CStr(eventdata(0))
                              DbQueueDataSrcDst.StatDstPort = CInt(eventdata(1))
                           End If
                           DbQueueDataSrcDst.CreateSrcDstStatistics = True


                           If ServerConfiguration.getLocalIPDNS = True Then
                              If checkLocalIPaddress(DbQueueDataSrcDst.srcIP) = True Then

                              End If
                           End If


                           ServerDBlog.PutToDBQueue(DbQueueDataSrcDst)

                        Else
                           ' Missing error 
                        End If
                     Catch ex As Exception
                        RaiseEvent WriteToErrorLog("PutEventData - Event Tag 302002 " & IPAddress & " ", ex.Message)
                     End Try
                  ' Handled like the first build message above: word 2 gives the direction, and
                  ' word 5 the connection number registered in PIXStats.
                  Case "302005"
                     Try
                        If DeviceConfiguration.SaveSyslogToRemoteFile = True Then

                           Dim RemoteLogFileData As LogFileQueueData

                           RemoteLogFileData = New LogFileQueueData
                           Try
                              ' Save eventdata to db write
                              RemoteLogFileData.Device = IPAddress & "_remote"
                              RemoteLogFileData.EventData = inEvent
                              RemoteLogFileData.LogFilePath = DeviceConfiguration.LogRemoteFileFolder
                              RemoteLogFileData.LogfileName = remotelofilename
                              RemoteLogFileData.LogDate = UtcTime.ToString
                              RemoteLogFileData.LogSeverityText = getKiwiPRI(Severity, Facility)
                              RaiseEvent WriteToLog(RemoteLogFileData)

                           Catch ex As Exception

                           Finally
                              RemoteLogFileData = Nothing

                           End Try
                        End If

                        If EventAnalyze(2) = "inbound" Then
                           PIXStats.AddStats(EventAnalyze(5), PIXConnectionStatsClass.ProtocolType.TCP, PIXConnectionStatsClass.ConnectionDirection.Inbound, IPAddress, "")
                        ElseIf EventAnalyze(2) = "outbound" Then
                           PIXStats.AddStats(EventAnalyze(5), PIXConnectionStatsClass.ProtocolType.TCP, PIXConnectionStatsClass.ConnectionDirection.Outbound, IPAddress, "")
                        End If

                     Catch ex As Exception
                        RaiseEvent WriteToErrorLog("PutEventData - Event Tag 302005 " & IPAddress & " ", ex.Message)
                     End Try
                  Case "302006"
                     ' Save only to UDP statistics information
                     Try
                        If DeviceConfiguration.SaveSyslogToRemoteFile = True Then

                           Dim RemoteLogFileData As LogFileQueueData

                           RemoteLogFileData = New LogFileQueueData
                           Try
                              ' Save eventdata to db write
                              RemoteLogFileData.Device = IPAddress & "_remote"
                              RemoteLogFileData.EventData = inEvent
                              RemoteLogFileData.LogFilePath = DeviceConfiguration.LogRemoteFileFolder
                              RemoteLogFileData.LogfileName = remotelofilename
                              RemoteLogFileData.LogDate = UtcTime.ToString
                              RemoteLogFileData.LogSeverityText = getKiwiPRI(Severity, Facility)
                              RaiseEvent WriteToLog(RemoteLogFileData)

                           Catch ex As Exception

                           Finally
                              RemoteLogFileData = Nothing
                           End Try
                        End If

                        ' No PIXStats lookup here. The source from word 6 and the destination from
                        ' word 10 are stored directly, with no duration or byte count.
                        DbQueueDataSrcDst.StatProtocol = "UDP"

                        eventdata = getIPandPort(EventAnalyze(6))
                        DbQueueDataSrcDst.StatSrcIP = eventdata(0)
                        DbQueueDataSrcDst.StatsrcPort = eventdata(1)

                        eventdata = getIPandPort(EventAnalyze(10))
                        DbQueueDataSrcDst.StatDstIP = eventdata(0)
                        DbQueueDataSrcDst.StatDstPort = eventdata(1)
                        DbQueueDataSrcDst.CreateSrcDstStatistics = True

                        If ServerConfiguration.getLocalIPDNS = True Then

                           If IsNothing(DbQueueDataSrcDst.srcIP) Then
                              RaiseEvent WriteToErrorLog("PutEventData - SrcDstStats 302006 ", "SrcIP i NULL")
                           End If

                           If checkLocalIPaddress(DbQueueDataSrcDst.srcIP) = True Then

                           End If
                        End If

                        ' Queued whenever the address parsing above did not throw.
                        ServerDBlog.PutToDBQueue(DbQueueDataSrcDst)

                     Catch ex As Exception
                        RaiseEvent WriteToErrorLog("PutEventData - Event Tag 302006 " & IPAddress & " ", ex.Message)
                     End Try

                  ' Registers the connection in PIXStats. When word 3 is "Probe", every later word
                  ' moves one place: the connection number is word 6 instead of 5, and the global
                  ' string is word 12 instead of 11.
                  Case "302013"
                     Try

                        If DeviceConfiguration.SaveSyslogToRemoteFile = True Then

                           Dim RemoteLogFileData As LogFileQueueData

                           RemoteLogFileData = New LogFileQueueData
                           Try
                              ' Save eventdata to db write
                              RemoteLogFileData.Device = IPAddress & "_remote"
                              RemoteLogFileData.EventData = inEvent
                              RemoteLogFileData.LogFilePath = DeviceConfiguration.LogRemoteFileFolder
                              RemoteLogFileData.LogfileName = remotelofilename
                              RemoteLogFileData.LogDate = UtcTime.ToString
                              RemoteLogFileData.LogSeverityText = getKiwiPRI(Severity, Facility)
                              RaiseEvent WriteToLog(RemoteLogFileData)

                           Catch ex As Exception

                           Finally
                              RemoteLogFileData = Nothing

                           End Try
                        End If

                        If EventAnalyze(2) = "inbound" Then
                           ' Check for identity enabled
                           If EventAnalyze(11) = "Identity" Then
                              ' Inbound messages whose word 11 is "Identity" are registered
                              ' without a global string. The others pass word 11 (or word 12 with
                              ' "Probe") as the global string used by the teardown step.
                              If EventAnalyze(3) = "Probe" Then
                                 PIXStats.AddStats(EventAnalyze(6), PIXConnectionStatsClass.ProtocolType.TCP, PIXConnectionStatsClass.ConnectionDirection.Inbound, IPAddress, "")
                              Else
                                 PIXStats.AddStats(EventAnalyze(5), PIXConnectionStatsClass.ProtocolType.TCP, PIXConnectionStatsClass.ConnectionDirection.Inbound, IPAddress, "")
                              End If
                           Else
                              ' Do identity lookup and make data
                              If EventAnalyze(3) = "Probe" Then
                                 PIXStats.AddStats(EventAnalyze(6), PIXConnectionStatsClass.ProtocolType.TCP, PIXConnectionStatsClass.ConnectionDirection.Inbound, IPAddress, EventAnalyze(12))
                              Else
                                 PIXStats.AddStats(EventAnalyze(5), PIXConnectionStatsClass.ProtocolType.TCP, PIXConnectionStatsClass.ConnectionDirection.Inbound, IPAddress, EventAnalyze(11))
                              End If

                           End If
                        ElseIf EventAnalyze(2) = "outbound" Then
                           If EventAnalyze(3) = "Probe" Then
                              PIXStats.AddStats(EventAnalyze(6), PIXConnectionStatsClass.ProtocolType.TCP, PIXConnectionStatsClass.ConnectionDirection.Outbound, IPAddress, EventAnalyze(12))
                           Else
                              PIXStats.AddStats(EventAnalyze(5), PIXConnectionStatsClass.ProtocolType.TCP, PIXConnectionStatsClass.ConnectionDirection.Outbound, IPAddress, EventAnalyze(11))
                           End If

                        Else
                           ' Messages with neither direction register nothing, so their teardown
                           ' later counts as a lost TCP connection.
                           RaiseEvent WriteToErrorLog("PutEventData 3022013 ", "No Inbound or Outbound State")
                        End If
                     Catch ex As Exception
                        RaiseEvent WriteToErrorLog("PutEventData - Event Tag 302013 " & IPAddress & " ", ex.Message)
                     End Try
                  ' Teardown of a TCP connection. Here a "Probe" in word 2 shifts the later words
                  ' by one, so the connection number is read from word 5 instead of 4.
                  Case "302014"
                     Try

                        If DeviceConfiguration.SaveSyslogToRemoteFile = True Then


                           Dim RemoteLogFileData As LogFileQueueData

                           RemoteLogFileData = New LogFileQueueData
                           Try
                              ' Save eventdata to db write
                              RemoteLogFileData.Device = IPAddress & "_remote"
                              RemoteLogFileData.EventData = inEvent
                              RemoteLogFileData.LogFilePath = DeviceConfiguration.LogRemoteFileFolder
                              RemoteLogFileData.LogfileName = remotelofilename
                              RemoteLogFileData.LogDate = UtcTime.ToString
                              RemoteLogFileData.LogSeverityText = getKiwiPRI(Severity, Facility)
                              RaiseEvent WriteToLog(RemoteLogFileData)

                           Catch ex As Exception

                           Finally
                              RemoteLogFileData = Nothing

                           End Try
                        End If
                        Dim CiscoPixStatData As PIXStatsRecord
                        If EventAnalyze(2) = "Probe" Then
                           CiscoPixStatData = PIXStats.FindConnectionNr(EventAnalyze(5), IPAddress)
                        Else
                           CiscoPixStatData = PIXStats.FindConnectionNr(EventAnalyze(4), IPAddress)
                        End If

                        ' Without a registered build message the record is not queued, and
                        ' LostTCPConnections is increased instead.
                        If CiscoPixStatData.ReturnState = True Then
                           'TCP Built
                           DbQueueDataSrcDst.EventMessage = inEvent

                           Dim TimeData As Integer
                           ' The duration's position depends on two markers: the "to NP Identity
                           ' Ifc:" text adds two words and "Probe" adds one. The duration is
                           ' therefore word 10 normally, 11 with "Probe", 12 with the marker and
                           ' 13 with both.
                           If inEvent.Contains("to NP Identity Ifc:") = True Then
                              If EventAnalyze(2) = "Probe" Then
                                 TimeData = getSrcDstTimeInSec(inEvent, " ", 13)
                              Else
                                 TimeData = getSrcDstTimeInSec(inEvent, " ", 12)
                              End If
                           Else
                              If EventAnalyze(2) = "Probe" Then
                                 TimeData = getSrcDstTimeInSec(inEvent, " ", 11)
                              Else
                                 TimeData = getSrcDstTimeInSec(inEvent, " ", 10)
                              End If
                           End If
                           DbQueueDataSrcDst.StatTimeSec = TimeData
                           ' The start time is the event time minus the duration in seconds, as
                           ' for the other teardown messages.
                           DbQueueDataSrcDst.StatStartTime = (UtcTime - TimeData)
                           DbQueueDataSrcDst.StatProtocol = "TCP"

                           If CiscoPixStatData.Direction = PIXConnectionStatsClass.ConnectionDirection.Inbound Then
                              ' Debug inbound

                              If EventAnalyze(2) = "Probe" Then
                                 ' Inbound: the source endpoint is word 6, or word 7 with "Probe".
                                 eventdata = getIPandPort(EventAnalyze(7))
                              Else
                                 eventdata = getIPandPort(EventAnalyze(6))
                              End If

                              DbQueueDataSrcDst.StatSrcIP = CStr(eventdata(0))
                              DbQueueDataSrcDst.StatsrcPort = CInt(eventdata(1))

                              ' Check type of closing reason
                              Dim BytesOK As Boolean
                              ' When the word at the usual position (9, or 10 with "Probe") is
                              ' "duration", the fixed positions hold the destination and byte
                              ' count. Otherwise these fields are found by searching the text.
                              If EventAnalyze(2) = "Probe" Then
                                 If EventAnalyze(10) = "duration" Then BytesOK = True Else BytesOK = False
                              Else
                                 If EventAnalyze(9) = "duration" Then BytesOK = True Else BytesOK = False
                              End If

                              If BytesOK = False Then
                                 Dim pos As Integer
                                 Dim str As String

                                 ' Fallback: the text after the first " to ", up to the space
                                 ' before " duration ", is the destination. Example: "x to h/1
                                 ' duration 0:00:05 bytes 42 TCP" gives "h/1 " (Left keeps the
                                 ' trailing space). The text after " bytes " is then "42 TCP",
                                 ' whose first word, 42, becomes the byte count.
                                 pos = InStr(inEvent, " to ")
                                 str = Microsoft.VisualBasic.Right(inEvent, Len(inEvent) - pos - 3)
                                 pos = InStr(str, " duration ")
                                 str = Microsoft.VisualBasic.Left(str, pos)
                                 eventdata = getIPandPort(str)
                                 DbQueueDataSrcDst.StatDstIP = (eventdata(0))
                                 DbQueueDataSrcDst.StatDstPort = CInt(eventdata(1))

                                 pos = InStr(inEvent, " bytes ")
                                 ' Right keeps everything after the seven characters of " bytes ",
                                 ' so the byte count is the first word of what remains.
                                 str = Microsoft.VisualBasic.Right(inEvent, Len(inEvent) - pos - 6)
                                 Dim strArray() As String
                                 strArray = Split(str, " ")
                                 DbQueueDataSrcDst.StatTotalBytes = CLng(strArray(0))
                              Else
                                 ' Fixed layout: the destination is word 8 and the byte count word
                                 ' 12, each one place further with "Probe".
                                 If EventAnalyze(2) = "Probe" Then
                                    eventdata = getIPandPort(EventAnalyze(9))
                                 Else
                                    eventdata = getIPandPort(EventAnalyze(8))
                                 End If
                                 DbQueueDataSrcDst.StatDstIP = CStr(eventdata(0))
                                 DbQueueDataSrcDst.StatDstPort = CInt(eventdata(1))

                                 If EventAnalyze(2) = "Probe" Then
                                    DbQueueDataSrcDst.StatTotalBytes = CLng(EventAnalyze(13))
                                 Else
                                    DbQueueDataSrcDst.StatTotalBytes = CLng(EventAnalyze(12))
                                 End If
                              End If

                              ' The global string stored at build time gives the global endpoint.
                              ' A missing or empty string is logged, and a Nothing result from
                              ' getIPandPort leaves an empty address and port 0.
                              If Not IsNothing(CiscoPixStatData.GlobalStr) Then
                                 If CiscoPixStatData.GlobalStr = "" Then
                                    ' Not global insert and error to log
                                    RaiseEvent WriteToErrorLog("PutEventData - Event Tag 302014 Inbound Not Global", inEvent)
                                 Else
                                    eventdata = getIPandPort(CiscoPixStatData.GlobalStr)
                                    If IsNothing(eventdata) = False Then
                                       DbQueueDataSrcDst.StatGblIP = CStr(eventdata(0))
                                       DbQueueDataSrcDst.StatGblPort = CInt(eventdata(1))
                                    Else
                                       DbQueueDataSrcDst.StatGblIP = ""
                                       DbQueueDataSrcDst.StatGblPort = 0
                                    End If
                                 End If
                              Else
                                 RaiseEvent WriteToErrorLog("PutEventData - Event Tag 302014 Inbound Not Global", inEvent)
                              End If
                              ' End debug inbound
                              If DebugStatisticsEvents = True Then
                                 With DbQueueDataSrcDst
                                 End With
                              End If

                           ElseIf CiscoPixStatData.Direction = PIXConnectionStatsClass.ConnectionDirection.Outbound Then
                              ' Debug inbound

                              ' Check type of closing reason
                              If EventAnalyze(9) <> "duration" Then
                                 ' The outbound fallback mirrors the inbound one with the roles
                                 ' reversed: the endpoint after " to " becomes the source, and
                                 ' word 6 (word 7 with "Probe") becomes the destination.
                                 Dim pos As Integer
                                 Dim str As String

                                 pos = InStr(inEvent, " to ")
                                 str = Microsoft.VisualBasic.Right(inEvent, Len(inEvent) - pos - 3)
                                 pos = InStr(str, " duration ")
                                 str = Microsoft.VisualBasic.Left(str, pos)
                                 eventdata = getIPandPort(str)
                                 DbQueueDataSrcDst.StatSrcIP = CStr(eventdata(0))
                                 DbQueueDataSrcDst.StatsrcPort = CInt(eventdata(1))

                                 If EventAnalyze(2) = "Probe" Then
                                    eventdata = getIPandPort(EventAnalyze(7))
                                 Else
                                    eventdata = getIPandPort(EventAnalyze(6))
                                 End If
                                 DbQueueDataSrcDst.StatDstIP = CStr(eventdata(0))
                                 DbQueueDataSrcDst.StatDstPort = CInt(eventdata(1))

                                 pos = InStr(inEvent, " bytes ")
                                 str = Microsoft.VisualBasic.Right(inEvent, Len(inEvent) - pos - 6)

                                 Dim intArray() As String
                                 intArray = Split(str, " ")
                                 DbQueueDataSrcDst.StatTotalBytes = CLng(intArray(0))
                              Else
                                 ' Fixed layout for outbound: the source is word 8, the
                                 ' destination word 6 and the byte count word 12, each one place
                                 ' further with "Probe".
                                 If EventAnalyze(2) = "Probe" Then
                                    eventdata = getIPandPort(EventAnalyze(9))
                                 Else
                                    eventdata = getIPandPort(EventAnalyze(8))
                                 End If
                                 DbQueueDataSrcDst.StatSrcIP = CStr(eventdata(0))
                                 DbQueueDataSrcDst.StatsrcPort = CInt(eventdata(1))

                                 If EventAnalyze(2) = "Probe" Then
                                    eventdata = getIPandPort(EventAnalyze(7))
                                 Else
                                    eventdata = getIPandPort(EventAnalyze(6))
                                 End If
                                 DbQueueDataSrcDst.StatDstIP = CStr(eventdata(0))
                                 DbQueueDataSrcDst.StatDstPort = CInt(eventdata(1))

                                 If EventAnalyze(2) = "Probe" Then
                                    DbQueueDataSrcDst.StatTotalBytes = CLng(EventAnalyze(13))
                                 Else
                                    DbQueueDataSrcDst.StatTotalBytes = CLng(EventAnalyze(12))
                                 End If

                              End If


                              ' When present, the global string is parsed directly. If
                              ' getIPandPort returns Nothing, reading its entries throws, the
                              ' Catch around this case logs the message, and the record is not
                              ' queued.
                              If Not IsNothing(CiscoPixStatData.GlobalStr) Then
                                 eventdata = getIPandPort(CiscoPixStatData.GlobalStr)

                                 DbQueueDataSrcDst.StatGblIP = CStr(eventdata(0))
                                 DbQueueDataSrcDst.StatGblPort = CInt(eventdata(1))

                              Else
                                 ' Add no address
                                 RaiseEvent WriteToErrorLog("PutEventData - Event Tag 302014 Outbound Not Global", inEvent)
                              End If
                              ' End debug inbound
                              If DebugStatisticsEvents = True Then
                                 With DbQueueDataSrcDst
                                 End With
                              End If
                           End If
                           ' Send Event data to Syslogmessage
                           'TCP ##DATE## ##TIME## to ##IPADRESS##:##PORT##
                           ' Save device denied event to sql calls
                           If DebugSyslogEvents = True Then
                           End If

                           ' The close reason is the words from position 13 (14 with "Probe") up
                           ' to, but not including, the first word "from" in any letter case,
                           ' joined with single spaces. For example, "TCP Reset-I from inside"
                           ' gives "TCP Reset-I". A message too short to reach that position
                           ' leaves StatReason unset.
                           If EventAnalyze(2) = "Probe" Then
                              If EventAnalyze.Length > 14 Then
                                 Dim reasonText As String
                                 Dim reasonTokens() As String
                                 Dim FromStr As String
                                 reasonText = ""
                                 Dim idx As Integer
                                 For idx = 14 To EventAnalyze.Length - 1

                                    reasonText = reasonText & EventAnalyze(idx) & " "
                                 Next
                                 reasonTokens = Split(reasonText, " ")
                                 FromStr = ""
                                 For Each reasonToken As String In reasonTokens
                                    If reasonToken.ToLower = "from" Then
                                       Exit For
                                    Else
                                       FromStr = FromStr & reasonToken & " "
                                    End If
                                 Next
                                 ' TrimEnd drops the space left after the last collected word.
                                 FromStr = FromStr.TrimEnd(" ")
                                 DbQueueDataSrcDst.StatReason = FromStr
                              End If
                           Else
                              If EventAnalyze.Length > 13 Then
                                 Dim reasonText As String
                                 Dim reasonTokens() As String
                                 Dim FromStr As String
                                 reasonText = ""
                                 Dim idx As Integer
                                 For idx = 13 To EventAnalyze.Length - 1

                                    reasonText = reasonText & EventAnalyze(idx) & " "
                                 Next
                                 reasonTokens = Split(reasonText, " ")
                                 FromStr = ""
                                 For Each reasonToken As String In reasonTokens
                                    If reasonToken.ToLower = "from" Then
                                       Exit For
                                    Else
                                       FromStr = FromStr & reasonToken & " "
                                    End If
                                 Next
                                 FromStr = FromStr.TrimEnd(" ")
                                 DbQueueDataSrcDst.StatReason = FromStr
                              End If
                           End If

                           ' Once flagged, the record is handed to
                           ' mdIPSecurityCheck.checkIPSecurityEvents. The record it returns is the
                           ' one used for the DNS step and the queue.
                           DbQueueDataSrcDst.CreateSrcDstStatistics = True

                           ' Pass it on to security alert

                           DbQueueDataSrcDst = mdIPSecurityCheck.checkIPSecurityEvents(DbQueueDataSrcDst)

                           ' Same cache handling as in the forensic branch, but keyed on the
                           ' statistics source address. A failure here is logged, and the record
                           ' is still queued afterwards.
                           Try

                              If ServerConfiguration.getLocalIPDNS = True Then

                                 If IsNothing(DbQueueDataSrcDst.StatSrcIP) Then
                                    RaiseEvent WriteToErrorLog("PutEventData - SrcDstStats 302014 ", "SrcIP i NULL")
                                 End If

                                 If checkLocalIPaddress(DbQueueDataSrcDst.StatSrcIP) = True Then

                                    If LocalDNSCache.IPinDNSCache(INET_ATON(DbQueueDataSrcDst.StatSrcIP)) = False Then
                                       Dim resolve As String
                                       Dim Records As ArrayList

                                       resolve = getDNSName(DbQueueDataSrcDst.StatSrcIP)
                                       Records = New ArrayList
                                       Records.Add(resolve)
                                       LocalDNSCache.AddToCache(INET_ATON(DbQueueDataSrcDst.StatSrcIP), Records)
                                    Else
                                       LocalDNSCache.checkForUpdate(INET_ATON(DbQueueDataSrcDst.StatSrcIP))
                                    End If
                                 End If

                              End If
                           Catch ex As Exception
                              RaiseEvent WriteToErrorLog("PutEventData - Event Tag 302014 - getLocalIPDNS " & IPAddress, ex.Message)
                           End Try
                           ' Check if event should be sendt out as security alert

                           ' Return with Global note and add it to the collecto of security events

                           If IsNothing(DbQueueDataSrcDst.StatGblIP) = True Then
                              ' An unset global address is stored as an empty string.
                              DbQueueDataSrcDst.StatGblIP = ""
                           End If
                           ' The reason is cut to its first 49 characters.
                           If DbQueueDataSrcDst.StatReason.Length > 49 Then DbQueueDataSrcDst.StatReason = DbQueueDataSrcDst.StatReason.Substring(0, 49)
                           ServerDBlog.PutToDBQueue(DbQueueDataSrcDst)
                        Else
                           DeviceConfiguration.LostTCPConnections += 1
                        End If
                     Catch ex As Exception
                        RaiseEvent WriteToErrorLog("PutEventData - Event Tag 302014 " & IPAddress & " ", ex.Message)
                        RaiseEvent WriteToErrorLog("PutEventData - Event Tag 302014 Event Message " & IPAddress & " ", inEvent)
                     End Try

                  Case "302015"
                     ' Process UDP Built event
                     Try
                        If DeviceConfiguration.SaveSyslogToRemoteFile = True Then

                           Dim RemoteLogFileData As LogFileQueueData

                           RemoteLogFileData = New LogFileQueueData
                           Try
                              ' Save eventdata to db write
                              RemoteLogFileData.Device = IPAddress & "_remote"
                              RemoteLogFileData.EventData = inEvent
                              RemoteLogFileData.LogFilePath = DeviceConfiguration.LogRemoteFileFolder
                              RemoteLogFileData.LogfileName = remotelofilename
                              RemoteLogFileData.LogDate = UtcTime.ToString
                              RemoteLogFileData.LogSeverityText = getKiwiPRI(Severity, Facility)
                              RaiseEvent WriteToLog(RemoteLogFileData)

                           Catch ex As Exception

                           Finally
                              RemoteLogFileData = Nothing

                           End Try
                        End If

                        ' For UDP builds the global string comes from word 11 when it contains
                        ' "(", or from word 13 when word 11 contains "Identity". A message
                        ' matching neither is not registered, so its teardown later counts as a
                        ' lost UDP connection.
                        If EventAnalyze(2) = "inbound" Then
                           If EventAnalyze(11).Contains("(") = True Then
                              ' Do stat look up
                              PIXStats.AddStats(EventAnalyze(5), PIXConnectionStatsClass.ProtocolType.UDP, PIXConnectionStatsClass.ConnectionDirection.Inbound, IPAddress, EventAnalyze(11))
                           Else
                              ' Do identity lookup and make data
                              If EventAnalyze(11).Contains("Identity") = True Then
                                 PIXStats.AddStats(EventAnalyze(5), PIXConnectionStatsClass.ProtocolType.UDP, PIXConnectionStatsClass.ConnectionDirection.Inbound, IPAddress, EventAnalyze(13))
                              End If
                           End If
                        ElseIf EventAnalyze(2) = "outbound" Then
                           If EventAnalyze(11).Contains("(") = True Then
                              ' Dostat look up
                              PIXStats.AddStats(EventAnalyze(5), PIXConnectionStatsClass.ProtocolType.UDP, PIXConnectionStatsClass.ConnectionDirection.Outbound, IPAddress, EventAnalyze(11))

                           Else
                              ' Do identity lookup and make data
                              If EventAnalyze(11).Contains("Identity") = True Then
                                 PIXStats.AddStats(EventAnalyze(5), PIXConnectionStatsClass.ProtocolType.UDP, PIXConnectionStatsClass.ConnectionDirection.Outbound, IPAddress, EventAnalyze(13))
                              End If
                           End If
                        End If

                     Catch ex As Exception
                        RaiseEvent WriteToErrorLog("PutEventData - Event Tag 302015 " & IPAddress & " ", ex.Message)
                     End Try

                  Case "302016"
                     Try
                        If DeviceConfiguration.SaveSyslogToRemoteFile = True Then

                           Dim RemoteLogFileData As LogFileQueueData

                           RemoteLogFileData = New LogFileQueueData
                           Try
                              ' Save eventdata to db write
                              RemoteLogFileData.Device = IPAddress & "_remote"
                              RemoteLogFileData.EventData = inEvent
                              RemoteLogFileData.LogFilePath = DeviceConfiguration.LogRemoteFileFolder
                              RemoteLogFileData.LogfileName = remotelofilename
                              RemoteLogFileData.LogDate = UtcTime.ToString
                              RemoteLogFileData.LogSeverityText = getKiwiPRI(Severity, Facility)
                              RaiseEvent WriteToLog(RemoteLogFileData)

                           Catch ex As Exception
                              RaiseEvent WriteToErrorLog("PutEventData - Event Tag 302016 RemoteFile" & IPAddress & " ", ex.Message)
                           Finally
                              RemoteLogFileData = Nothing

                           End Try
                        End If

                        Dim CiscoPixStatData As PIXStatsRecord
                        ' Teardown of a UDP connection, looked up by word 4. When the connection
                        ' is not registered, LostUDPConnections is increased and nothing is
                        ' queued.
                        CiscoPixStatData = PIXStats.FindConnectionNr(EventAnalyze(4), IPAddress)

                        If CiscoPixStatData.ReturnState = True Then
                           DbQueueDataSrcDst.EventMessage = inEvent
                           'TCP ##DATE## ##TIME## to ##IPADRESS## :: ##PORT##
                           If inEvent.Contains("Ifc") = True Then
                              ' Any "Ifc" in the message moves the duration from word 10 to word
                              ' 12.
                              DbQueueDataSrcDst.StatTimeSec = getSrcDstTimeInSec(inEvent, " ", 12)
                           Else
                              DbQueueDataSrcDst.StatTimeSec = getSrcDstTimeInSec(inEvent, " ", 10)

                           End If
                           DbQueueDataSrcDst.StatStartTime = (UtcTime - DbQueueDataSrcDst.StatTimeSec)
                           DbQueueDataSrcDst.StatProtocol = "UDP"

                           ' Each direction is parsed in its own Try. A parse failure is logged
                           ' together with the message, and the record is still queued below with
                           ' the fields set before the failure.
                           If CiscoPixStatData.Direction = PIXConnectionStatsClass.ConnectionDirection.Inbound Then
                              ' Debug inbound

                              Try
                                 ' Inbound: the source is word 6. The destination comes from the
                                 ' fallback text search or from word 8 and is stored after the If
                                 ' below.
                                 eventdata = getIPandPort(EventAnalyze(6))

                                 DbQueueDataSrcDst.StatSrcIP = CStr(eventdata(0))
                                 DbQueueDataSrcDst.StatsrcPort = CInt(eventdata(1))

                                 ' Check type of closing reason
                                 If EventAnalyze(9) <> "duration" Then
                                    Dim pos As Integer
                                    Dim str As String

                                    pos = InStr(inEvent, " to ")
                                    str = Microsoft.VisualBasic.Right(inEvent, Len(inEvent) - pos - 3)
                                    pos = InStr(str, " duration ")
                                    str = Microsoft.VisualBasic.Left(str, pos)
                                    eventdata = getIPandPort(str)

                                    pos = InStr(inEvent, " bytes ")
                                    str = Microsoft.VisualBasic.Right(inEvent, Len(inEvent) - pos - 6)
                                    ' In this fallback, the byte count is the first word after
                                    ' " bytes ". A value CLng cannot convert throws to the Catch
                                    ' below, which logs it. The record is still queued afterwards
                                    ' with the fields set so far.
                                    DbQueueDataSrcDst.StatTotalBytes = CLng(Split(str, " ")(0))
                                 Else
                                    ' Fixed layout: the destination is word 8 and the byte count
                                    ' word 12.
                                    eventdata = getIPandPort(EventAnalyze(8))

                                    DbQueueDataSrcDst.StatTotalBytes = CLng(EventAnalyze(12))

                                    ' The reason is read only when the message reaches token 14,
                                    ' and the user only when it reaches token 15.
                                    If EventAnalyze.GetUpperBound(0) >= 14 Then
                                       DbQueueDataSrcDst.StatReason = EventAnalyze(14)
                                       If EventAnalyze.GetUpperBound(0) >= 15 Then DbQueueDataSrcDst.StatUser = getsrcdst.CleanUsername(EventAnalyze(15))
                                    End If


                                    ' user field



                                 End If

                                 ' eventdata here holds whichever destination the branch above
                                 ' parsed.
                                 DbQueueDataSrcDst.StatDstIP = CStr(eventdata(0))
                                 DbQueueDataSrcDst.StatDstPort = CInt(eventdata(1))

                                 ' Same global handling as for TCP teardowns: a Nothing result
                                 ' from getIPandPort gives an empty address and port 0.
                                 If Not IsNothing(CiscoPixStatData.GlobalStr) Then
                                    eventdata = getIPandPort(CiscoPixStatData.GlobalStr)
                                    If Not IsNothing(eventdata) Then

                                       DbQueueDataSrcDst.StatGblIP = CStr(eventdata(0))
                                       DbQueueDataSrcDst.StatGblPort = CInt(eventdata(1))
                                    Else
                                       DbQueueDataSrcDst.StatGblIP = ""
                                       DbQueueDataSrcDst.StatGblPort = 0
                                    End If
                                 Else
                                    ' Add no ip
                                    RaiseEvent WriteToErrorLog("PutEventData - Event Tag 302016 Inbound Not Global", inEvent)
                                 End If
                              Catch ex As Exception
                                 RaiseEvent WriteToErrorLog("PutEventData - Event Tag 302016 Inbound" & IPAddress & " ", ex.Message)
                                 RaiseEvent WriteToErrorLog("PutEventData - Event Tag 302016 Inbound" & IPAddress & " ", inEvent)
                              End Try

                              ' bytes

                           ElseIf CiscoPixStatData.Direction = PIXConnectionStatsClass.ConnectionDirection.Outbound Then
                              Try
                                 ' Outbound reverses inbound: word 6 is the destination, and the
                                 ' endpoint found after " to " or at word 8 is the source.
                                 eventdata = getIPandPort(EventAnalyze(6))
                                 DbQueueDataSrcDst.StatDstIP = CStr(eventdata(0))
                                 DbQueueDataSrcDst.StatDstPort = CInt(eventdata(1))

                                 ' Dst
                                 ' Check type of closing reason
                                 If EventAnalyze(9) <> "duration" Then
                                    Dim pos As Integer
                                    Dim str As String

                                    pos = InStr(inEvent, " to ")
                                    str = Microsoft.VisualBasic.Right(inEvent, Len(inEvent) - pos - 3)
                                    pos = InStr(str, " duration ")
                                    str = Microsoft.VisualBasic.Left(str, pos)
                                    eventdata = getIPandPort(str)

                                    pos = InStr(inEvent, " bytes ")
                                    str = Microsoft.VisualBasic.Right(inEvent, Len(inEvent) - pos - 6)
                                    DbQueueDataSrcDst.StatTotalBytes = CLng(Split(str, " ")(0))
                                 Else
                                    eventdata = getIPandPort(EventAnalyze(8))
                                    DbQueueDataSrcDst.StatTotalBytes = CLng(EventAnalyze(12))
                                    If EventAnalyze.GetUpperBound(0) >= 14 Then
                                       DbQueueDataSrcDst.StatReason = EventAnalyze(14)
                                       If EventAnalyze.GetUpperBound(0) >= 15 Then DbQueueDataSrcDst.StatUser = getsrcdst.CleanUsername(EventAnalyze(15))
                                    End If
                                 End If

                                 DbQueueDataSrcDst.StatSrcIP = CStr(eventdata(0))
                                 DbQueueDataSrcDst.StatsrcPort = CInt(eventdata(1))

                                 If Not IsNothing(CiscoPixStatData.GlobalStr) Then
                                    eventdata = getIPandPort(CiscoPixStatData.GlobalStr)
                                    DbQueueDataSrcDst.StatGblIP = CStr(eventdata(0))
                                    DbQueueDataSrcDst.StatGblPort = CInt(eventdata(1))

                                 Else
                                    RaiseEvent WriteToErrorLog("PutEventData - Event Tag 302016 Outbound Not Global", inEvent)
                                 End If
                              Catch ex As Exception
                                 RaiseEvent WriteToErrorLog("PutEventData - Event Tag 302016 Outbound " & IPAddress & " ", ex.Message)
                                 RaiseEvent WriteToErrorLog("PutEventData - Event Tag 302016 Outbound " & IPAddress & " ", inEvent)
                              End Try
                           End If

                           ' Queued even after a failed direction parse, in its own Try, so a
                           ' queue failure is logged together with the message.
                           Try
                              DbQueueDataSrcDst.CreateSrcDstStatistics = True
                              ServerDBlog.PutToDBQueue(DbQueueDataSrcDst)
                           Catch ex As Exception
                              RaiseEvent WriteToErrorLog("PutEventData - Event Tag 302016 dbStatSource " & IPAddress & " ", ex.Message)
                              RaiseEvent WriteToErrorLog("PutEventData - Event Tag 302016 dbStatSource " & IPAddress & " ", inEvent)
                           End Try

                        Else
                           ' UDP not found in consistensy checl 
                           ' Save UDP Event PIxActivity list
                           DeviceConfiguration.LostUDPConnections += 1

                           ' with pix info
                        End If
                     Catch ex As Exception
                        RaiseEvent WriteToErrorLog("PutEventData - Event Tag 302016 " & IPAddress & " ", ex.Message)
                     End Try

                  ' ICMP records need no PIXStats lookup: the source is word 10, the destination
                  ' word 6 and the global endpoint word 8.
                  Case "302021"

                     'check if events should be saved to Per session statistics
                     Try
                        DbQueueDataSrcDst.StatProtocol = "ICMP"
                        eventdata = getIPandPort(EventAnalyze(10))
                        If IsNothing(eventdata) = True Then
                           ' When any endpoint cannot be parsed, the jump to Exit_Debug leaves the
                           ' case, so neither the statistics record nor the remote file copy is
                           ' written.
                           GoTo Exit_Debug
                        End If
                        DbQueueDataSrcDst.StatSrcIP = CStr(eventdata(0))
                        DbQueueDataSrcDst.StatsrcPort = CInt(eventdata(1))

                        eventdata = getIPandPort(EventAnalyze(6))
                        If IsNothing(eventdata) = True Then
                           GoTo Exit_Debug
                        End If

                        DbQueueDataSrcDst.StatDstIP = CStr(eventdata(0))
                        DbQueueDataSrcDst.StatDstPort = CInt(eventdata(1))


                        eventdata = getIPandPort(EventAnalyze(8))
                        If IsNothing(eventdata) = True Then
                           GoTo Exit_Debug
                        End If

                        DbQueueDataSrcDst.StatGblIP = CStr(eventdata(0))
                        DbQueueDataSrcDst.StatGblPort = CInt(eventdata(1))

                        ' No duration is read, so the start time is the event time itself.
                        DbQueueDataSrcDst.StatStartTime = UtcTime
                        DbQueueDataSrcDst.CreateSrcDstStatistics = True


                        If ServerConfiguration.getLocalIPDNS = True Then

                           If IsNothing(DbQueueDataSrcDst.StatSrcIP) Then
                              RaiseEvent WriteToErrorLog("PutEventData - SrcDstStats 302021 ", "SrcIP i NULL")
                           End If

                           If checkLocalIPaddress(DbQueueDataSrcDst.StatSrcIP) = True Then

                           End If
                        End If

                        ' Here the record is queued before the remote file copy is made, unlike in
                        ' the other cases.
                        ServerDBlog.PutToDBQueue(DbQueueDataSrcDst)

                        If DeviceConfiguration.SaveSyslogToRemoteFile = True Then

                           Dim RemoteLogFileData As LogFileQueueData

                           RemoteLogFileData = New LogFileQueueData
                           Try
                              ' Save eventdata to db write
                              RemoteLogFileData.Device = IPAddress & "_remote"
                              RemoteLogFileData.EventData = inEvent
                              RemoteLogFileData.LogFilePath = DeviceConfiguration.LogRemoteFileFolder
                              RemoteLogFileData.LogfileName = remotelofilename
                              RemoteLogFileData.LogDate = UtcTime.ToString
                              RemoteLogFileData.LogSeverityText = getKiwiPRI(Severity, Facility)
                              RaiseEvent WriteToLog(RemoteLogFileData)

                           Catch ex As Exception

                           Finally
                              RemoteLogFileData = Nothing

                           End Try
                        End If


                     Catch ex As Exception
                        RaiseEvent WriteToErrorLog("PutEventData - Event Tag 302021 " & IPAddress & " ", ex.Message)
                     End Try

                  Case "710002"
                     ' consistency check needed Staenge rammes datas 
               End Select
            ' Target of the jumps from the ICMP case. It lies inside the Try, so leaving through
            ' it skips only the rest of that case.
            Exit_Debug:
            Catch ex As Exception
               RaiseEvent WriteToErrorLog("PutEventData - Event Tags " & IPAddress & " ", ex.Message)
            End Try

         ' These tags are only written, with the full message, to the error log.
         Case "313003", "611101", "710001", "710004", "710006", "605005", "502103", "611103", "405001", "411001", "502101", "410001"
            RaiseEvent WriteToErrorLog("PutEventData - Event Tags with no description " & IPAddress & " ", inEvent)

         ' Session-end message read by word position. Words that end in a punctuation mark have it
         ' removed with Left(..., Length - 1); for example, a source word "h," is stored as "h".
         Case "113019"
            Dim DbQueueData As DbQueueData
            Dim eventWords() As String
            Try
               DbQueueData = New DbQueueData
               eventWords = Split(inEvent, " ")
               ' getTimeInSecASAVPN reads the duration using ',' as separator, and the session
               ' start is the event time minus that duration.
               DbQueueData.StatTimeSec = getTimeInSecASAVPN(inEvent, ",")

               DbQueueData.StatStartTime = (UtcTime - DbQueueData.StatTimeSec)

               DbQueueData.UTCTime = UtcTime
               DbQueueData.Device = mIPAddress
               DbQueueData.DeviceType = DeviceType
               DbQueueData.EventTag = sEventTag
               ' The user name from word 6 is passed through getsrcdst.CleanUsername before it is
               ' stored.
               DbQueueData.StatUser = getsrcdst.CleanUsername(eventWords(6))
               DbQueueData.StatSrcIP = (Microsoft.VisualBasic.Left(eventWords(9), eventWords(9).Length - 1))
               DbQueueData.StatDstIP = IPAddress
               DbQueueData.StatProtocol = (Microsoft.VisualBasic.Left(eventWords(14), eventWords(14).Length - 1))
               ' Protocol names are folded into two groups: IPsecOverNatT and IKE become IPsec;
               ' WebVPN, SSL and AnyConnect-Parent become SSLVPN. Any other name is stored as
               ' read.
               Select Case DbQueueData.StatProtocol
                  Case "IPsecOverNatT" : DbQueueData.StatProtocol = "IPsec"
                  Case "IKE" : DbQueueData.StatProtocol = "IPsec"
                  Case "WebVPN" : DbQueueData.StatProtocol = "SSLVPN"
                  Case "SSL" : DbQueueData.StatProtocol = "SSLVPN"
                  Case "AnyConnect-Parent" : DbQueueData.StatProtocol = "SSLVPN"
               End Select
               Dim pos As Integer
               ' The reason is all text after "Reason:" and the space that follows it. InStr gives
               ' the position of "R", and Right keeps Length - (pos + 7) characters. For example,
               ' "... Reason: Idle Timeout" stores "Idle Timeout".
               pos = InStr(inEvent, "Reason:")
               If pos > 0 Then
                  Dim reason As String
                  reason = ""
                  reason = Microsoft.VisualBasic.Right(inEvent, inEvent.Length - (pos + 7))
                  DbQueueData.StatReason = reason
               End If

               ' Received bytes come from word 22 and sent bytes from word 19, each without its
               ' last character. The total is their sum, so 100 received and 50 sent give 150.
               DbQueueData.StatRecvBytes = CLng(Microsoft.VisualBasic.Left(eventWords(22), eventWords(22).Length - 1))
               DbQueueData.StatSendBytes = CLng(Microsoft.VisualBasic.Left(eventWords(19), eventWords(19).Length - 1))
               DbQueueData.StatTotalBytes = DbQueueData.StatRecvBytes + DbQueueData.StatSendBytes
               DbQueueData.CreateSrcDstStatistics = True
               ServerDBlog.PutToDBQueue(DbQueueData)

            Catch ex As Exception
               RaiseEvent WriteToErrorLog("PutEventData - Cisco ASA VPN - 113019", ex.Message)
            Finally
               DbQueueData = Nothing
               eventWords = Nothing
            End Try

            ' ASA VPN Connect
         Case "716039" ' Cisco ASA AAA Login Denied
            Dim DbQueueData As DbQueueData
            Try
               ' Messages with their own parser in getsrcdst are turned into a queue record there.
               ' A Nothing result means no record, and a parser exception is logged.
               DbQueueData = getsrcdst.CiscoASA_701039(UtcTime, mIPAddress, DeviceType, sEventTag, inEvent)
               If IsNothing(DbQueueData) = False Then
                  ServerDBlog.PutToDBQueue(DbQueueData)
               End If
            Catch ex As Exception
               RaiseEvent WriteToErrorLog("PutEventData - Cisco ASA 716039 ", ex.Message)
            Finally
               DbQueueData = Nothing
            End Try
         ' Each of these tags is handled the same way: its own getsrcdst parser receives the event
         ' time, device address, type, tag and message, and only a non-Nothing result is queued.
         Case "338001" ' Cisco ASA PhoneHome Alert 
            Dim DbQueueData As DbQueueData
            Try
               DbQueueData = getsrcdst.CiscoASA_338001(UtcTime, mIPAddress, DeviceType, sEventTag, inEvent)
               If IsNothing(DbQueueData) = False Then
                  ServerDBlog.PutToDBQueue(DbQueueData)
               End If
            Catch ex As Exception
               RaiseEvent WriteToErrorLog("PutEventData - Cisco ASA 338001 ", ex.Message)
            Finally
               DbQueueData = Nothing
            End Try

         Case "338002"
            Dim DbQueueData As DbQueueData
            Try
               DbQueueData = getsrcdst.CiscoASA_338002(UtcTime, mIPAddress, DeviceType, sEventTag, inEvent)
               If IsNothing(DbQueueData) = False Then
                  ServerDBlog.PutToDBQueue(DbQueueData)
               End If
            Catch ex As Exception
               RaiseEvent WriteToErrorLog("PutEventData - Cisco ASA 338002 ", ex.Message)
            Finally
               DbQueueData = Nothing
            End Try
         Case "338003"
            Dim DbQueueData As DbQueueData
            Try
               DbQueueData = getsrcdst.CiscoASA_338003(UtcTime, mIPAddress, DeviceType, sEventTag, inEvent)
               If IsNothing(DbQueueData) = False Then
                  ServerDBlog.PutToDBQueue(DbQueueData)
               End If
            Catch ex As Exception
               RaiseEvent WriteToErrorLog("PutEventData - Cisco ASA 338003 ", ex.Message)
            Finally
               DbQueueData = Nothing
            End Try
         Case "338004"
            Dim DbQueueData As DbQueueData
            Try
               DbQueueData = getsrcdst.CiscoASA_338004(UtcTime, mIPAddress, DeviceType, sEventTag, inEvent)
               If IsNothing(DbQueueData) = False Then
                  ServerDBlog.PutToDBQueue(DbQueueData)
               End If
            Catch ex As Exception
               RaiseEvent WriteToErrorLog("PutEventData - Cisco ASA 338004 ", ex.Message)
            Finally
               DbQueueData = Nothing
            End Try
         Case "338005"
            Dim DbQueueData As DbQueueData
            Try
               DbQueueData = getsrcdst.CiscoASA_338005(UtcTime, mIPAddress, DeviceType, sEventTag, inEvent)
               If IsNothing(DbQueueData) = False Then
                  ServerDBlog.PutToDBQueue(DbQueueData)
               End If
            Catch ex As Exception
               RaiseEvent WriteToErrorLog("PutEventData - Cisco ASA 338005 ", ex.Message)
            Finally
               DbQueueData = Nothing
            End Try
         Case "338006"
            Dim DbQueueData As DbQueueData
            Try
               DbQueueData = getsrcdst.CiscoASA_338006(UtcTime, mIPAddress, DeviceType, sEventTag, inEvent)
               If IsNothing(DbQueueData) = False Then
                  ServerDBlog.PutToDBQueue(DbQueueData)
               End If
            Catch ex As Exception
               RaiseEvent WriteToErrorLog("PutEventData - Cisco ASA 338006 ", ex.Message)
            Finally
               DbQueueData = Nothing
            End Try
         Case "338007"
            Dim DbQueueData As DbQueueData
            Try
               DbQueueData = getsrcdst.CiscoASA_338007(UtcTime, mIPAddress, DeviceType, sEventTag, inEvent)
               If IsNothing(DbQueueData) = False Then
                  ServerDBlog.PutToDBQueue(DbQueueData)
               End If
            Catch ex As Exception
               RaiseEvent WriteToErrorLog("PutEventData - Cisco ASA 338007 ", ex.Message)
            Finally
               DbQueueData = Nothing
            End Try
         Case "338008"
            Dim DbQueueData As DbQueueData
            Try
               DbQueueData = getsrcdst.CiscoASA_338008(UtcTime, mIPAddress, DeviceType, sEventTag, inEvent)
               If IsNothing(DbQueueData) = False Then
                  ServerDBlog.PutToDBQueue(DbQueueData)
               End If
            Catch ex As Exception
               RaiseEvent WriteToErrorLog("PutEventData - Cisco ASA 338008 ", ex.Message)
            Finally
               DbQueueData = Nothing
            End Try
         Case "338101"
            Dim DbQueueData As DbQueueData
            Try
               DbQueueData = getsrcdst.CiscoASA_338101(UtcTime, mIPAddress, DeviceType, sEventTag, inEvent)
               If IsNothing(DbQueueData) = False Then
                  ServerDBlog.PutToDBQueue(DbQueueData)
               End If
            Catch ex As Exception
               RaiseEvent WriteToErrorLog("PutEventData - Cisco ASA 338101 ", ex.Message)
            Finally
               DbQueueData = Nothing
            End Try
         Case "338102"
            Dim DbQueueData As DbQueueData
            Try
               DbQueueData = getsrcdst.CiscoASA_338102(UtcTime, mIPAddress, DeviceType, sEventTag, inEvent)
               If IsNothing(DbQueueData) = False Then
                  ServerDBlog.PutToDBQueue(DbQueueData)
               End If
            Catch ex As Exception
               RaiseEvent WriteToErrorLog("PutEventData - Cisco ASA 338102 ", ex.Message)
            Finally
               DbQueueData = Nothing
            End Try
         Case "338103"
            Dim DbQueueData As DbQueueData
            Try
               DbQueueData = getsrcdst.CiscoASA_338103(UtcTime, mIPAddress, DeviceType, sEventTag, inEvent)
               If IsNothing(DbQueueData) = False Then
                  ServerDBlog.PutToDBQueue(DbQueueData)
               End If
            Catch ex As Exception
               RaiseEvent WriteToErrorLog("PutEventData - Cisco ASA 338103 ", ex.Message)
            Finally
               DbQueueData = Nothing
            End Try
         Case "338104"
            Dim DbQueueData As DbQueueData

            Try
               DbQueueData = getsrcdst.CiscoASA_338104(UtcTime, mIPAddress, DeviceType, sEventTag, inEvent)
               If IsNothing(DbQueueData) = False Then
                  ServerDBlog.PutToDBQueue(DbQueueData)
               End If
            Catch ex As Exception
               RaiseEvent WriteToErrorLog("PutEventData - Cisco ASA 338104 ", ex.Message)
            Finally
               DbQueueData = Nothing
            End Try
         Case "338201"
            Dim DbQueueData As DbQueueData

            Try
               DbQueueData = getsrcdst.CiscoASA_338201(UtcTime, mIPAddress, DeviceType, sEventTag, inEvent)
               If IsNothing(DbQueueData) = False Then
                  ServerDBlog.PutToDBQueue(DbQueueData)
               End If
            Catch ex As Exception
               RaiseEvent WriteToErrorLog("PutEventData - Cisco ASA 338201 ", ex.Message)
            Finally
               DbQueueData = Nothing
            End Try
         Case "338202"
            Dim DbQueueData As DbQueueData

            Try
               DbQueueData = getsrcdst.CiscoASA_338202(UtcTime, mIPAddress, DeviceType, sEventTag, inEvent)
               If IsNothing(DbQueueData) = False Then
                  ServerDBlog.PutToDBQueue(DbQueueData)
               End If
            Catch ex As Exception
               RaiseEvent WriteToErrorLog("PutEventData - Cisco ASA 338202 ", ex.Message)
            Finally
               DbQueueData = Nothing
            End Try
         Case "338203"
            Dim DbQueueData As DbQueueData

            Try
               DbQueueData = getsrcdst.CiscoASA_338203(UtcTime, mIPAddress, DeviceType, sEventTag, inEvent)
               If IsNothing(DbQueueData) = False Then
                  ServerDBlog.PutToDBQueue(DbQueueData)
               End If
            Catch ex As Exception
               RaiseEvent WriteToErrorLog("PutEventData - Cisco ASA 338203 ", ex.Message)

            Finally
               DbQueueData = Nothing
            End Try
         Case "338204"
            Dim DbQueueData As DbQueueData

            Try
               DbQueueData = getsrcdst.CiscoASA_338204(UtcTime, mIPAddress, DeviceType, sEventTag, inEvent)
               If IsNothing(DbQueueData) = False Then
                  ServerDBlog.PutToDBQueue(DbQueueData)
               End If
            Catch ex As Exception
               RaiseEvent WriteToErrorLog("PutEventData - Cisco ASA 338204 ", ex.Message)
               Me.Finalize()
               DbQueueData = Nothing
            End Try
         Case Else
            ' Do no events 
      End Select

   Else

      ' Devices other than PIX and CISCOFTD get their own handling here: session messages for
      ' CISCOVPN, agent messages for WINDOWSAGENT and MERAKIFW messages. Other types end after the
      ' event check above.
      If DeviceConfiguration.DeviceType = "CISCOVPN" Then
         ' Save to db write
         Select Case sEventTag
            ' Session-end record read by word position. The duration is word 14 and the user word
            ' 4. The source is word 2 without its last character. Received bytes are word 22 and
            ' sent bytes word 18.
            Case "AUTH/28"

               Dim DbQueueData As DbQueueData
               Dim eventWords() As String

               DbQueueData = New DbQueueData
               Try
                  eventWords = Split(inEvent, " ")
                  DbQueueData.StatTimeSec = getSrcDstTimeInSec(inEvent, " ", 14)

                  DbQueueData.StatStartTime = (UtcTime - DbQueueData.StatTimeSec)

                  DbQueueData.UTCTime = UtcTime
                  DbQueueData.Device = mIPAddress
                  DbQueueData.DeviceType = DeviceType
                  DbQueueData.EventTag = sEventTag
                  DbQueueData.StatUser = getsrcdst.CleanUsername(eventWords(4))
                  DbQueueData.StatSrcIP = (Microsoft.VisualBasic.Left(eventWords(2), eventWords(2).Length - 1))
                  DbQueueData.StatDstIP = IPAddress
                  DbQueueData.StatProtocol = "IPSec"
                  Dim pos As Integer
                  pos = InStr(inEvent, "Reason:")
                  If pos > 0 Then
                     Dim reason As String
                     reason = ""
                     ' Same reason extraction as for the 113019 tag: the text after "Reason:" and
                     ' one space.
                     reason = Microsoft.VisualBasic.Right(inEvent, inEvent.Length - (pos + 7))
                     DbQueueData.StatReason = reason
                  End If
                  ' Unlike the 113019 tag, the byte words are converted as they stand, with no
                  ' last character removed. A value CLng cannot read is logged, and the record is
                  ' not queued.
                  DbQueueData.StatRecvBytes = CLng(eventWords(22))
                  DbQueueData.StatSendBytes = CLng(eventWords(18))
                  DbQueueData.StatTotalBytes = DbQueueData.StatRecvBytes + DbQueueData.StatSendBytes
                  DbQueueData.CreateSrcDstStatistics = True
                  ServerDBlog.PutToDBQueue(DbQueueData)

               Catch ex As Exception
                  RaiseEvent WriteToErrorLog("PutEventData - CISCOVPN - AUTH/28", ex.Message)
               Finally
                  DbQueueData = Nothing
                  eventWords = Nothing
               End Try
            ' Produces a forensic record rather than a statistics one. The user is word 16 and the
            ' source word 2, each without its last character, and the device itself is the
            ' destination.
            Case "AUTH/5"
               Dim DbQueueData As DbQueueData
               Dim eventWords() As String

               DbQueueData = New DbQueueData
               Try
                  ' Check if there is a source and dest event that is not finished
                  If OldEventIdentity = EventIdentity Then
                  End If
                  eventWords = Split(inEvent, " ")
                  DbQueueData.UTCTime = UtcTime
                  DbQueueData.Device = mIPAddress
                  DbQueueData.DeviceType = DeviceType
                  DbQueueData.EventTag = sEventTag
                  DbQueueData.StatUser = getsrcdst.CleanUsername(Microsoft.VisualBasic.Left(eventWords(16), eventWords(16).Length - 1))
                  DbQueueData.srcIP = (Microsoft.VisualBasic.Left(eventWords(2), eventWords(2).Length - 1))
                  DbQueueData.DstIP = IPAddress
                  DbQueueData.Protocol = "IPSec"
                  Dim pos As Integer
                  pos = InStr(inEvent, "Reason =")
                  If pos > 0 Then
                     Dim stoppos As Integer
                     Dim Ackreason As String
                     Ackreason = ""
                     ' The acknowledgement text lies between "Reason =" plus one space and "
                     ' handle"; "Reason = idle handle = 3" gives "idle". Without " handle", InStr
                     ' returns 0 and Left gets a length of -1 and throws. The Catch logs the
                     ' message, and the record is not queued.
                     Ackreason = Microsoft.VisualBasic.Right(inEvent, inEvent.Length - (pos + 8))
                     stoppos = InStr(Ackreason, " handle")
                     Ackreason = Microsoft.VisualBasic.Left(Ackreason, stoppos - 1)
                     DbQueueData.Ack = Ackreason
                  End If
                  DbQueueData.CreateSrcDstForensics = True
                  ServerDBlog.PutToDBQueue(DbQueueData)

               Catch ex As Exception
                  RaiseEvent WriteToErrorLog("PutEventData - CISCOVPN - AUTH/5", ex.Message)
               Finally
                  DbQueueData = Nothing
                  eventWords = Nothing
               End Try
         End Select
      ElseIf DeviceConfiguration.DeviceType = "WINDOWSAGENT" Then
         ' Save to db write
         Try
            ' Agent messages are handed whole to WindowsAgent together with the address, event
            ' time and tag; exceptions are logged.
            WindowsAgent.WindowsAgentEventLogHandler(mIPAddress, UtcTime, sEventTag, inEvent)
         Catch ex As Exception
            RaiseEvent WriteToErrorLog("PutEventData - DeviceType = WindowsAgent ", ex.Message)
         End Try
      ElseIf DeviceConfiguration.DeviceType = "MERAKIFW" Then
         Dim DbQueueData As DbQueueData
         Try
            ' MerakiEventAnalyze decides whether the message becomes a record. A Nothing result
            ' queues nothing, and exceptions are swallowed without logging.
            DbQueueData = MerakiEventAnalyze.AnalyzeMerakiEvent(UtcTime, mIPAddress, inEvent)
            If IsNothing(DbQueueData) = False Then
               DbQueueData.DeviceType = DeviceConfiguration.DeviceType
               ServerDBlog.PutToDBQueue(DbQueueData)

            Else
               ' Dont make a event
            End If
         Catch ex As Exception
         Finally
            DbQueueData = Nothing
         End Try
      End If
   End If

   ' Runs at the end of every call that gets this far. The next call compares EventIdentity with
   ' this value to see whether it created a new EventID. Queued event-log records leave earlier
   ' and do not update it.
   OldEventIdentity = EventIdentity

End Sub

End Class
