' Turns comma-separated event lines into DbQueueData records and places them on the server
' database queue. The Lognumber tag selects the layout: CISCOACS3-F lines become forensic
' source/destination records, and CISCOACS3-R lines become session statistics with byte counts and
' a start time. CISCOACS3-P, CISCOACS3-A and any other tag produce nothing. Named values are taken
' from the split fields by getACSdataFromCollumnEvents. Every exception is caught and dropped, so
' a line that fails produces no record.
Option Strict On
Option Explicit On
Imports PelbeVel

Module WindowsAgent
    Public Sub WindowsAgentEventLogHandler(ByVal IPAddress As String, ByVal UtcTime As Long, ByVal Lognumber As String, ByVal inEvent As String)
        Try
            Select Case Lognumber
                Case "CISCOACS3-F"
                    Dim DbQueueData As New DbQueueData
                    Try
                        ' InStr is 1-based and the tag is 11 characters long, so keeping
                        ' Length-(index+11) characters drops the tag plus the character after it.
                        ' Example: a tag at position 1 in a 40-character line leaves the last 28
                        ' characters. If the tag is absent, the whole line is split.
                        Dim event_index As Integer = InStr(inEvent, Lognumber)
                        If event_index > 0 Then
                            inEvent = Right(inEvent, inEvent.Length - (event_index + 11))
                        End If
                        ' Splits at every comma, so a value that itself contains a comma runs on
                        ' into the next element.
                        Dim event_parameters() As String = Split(inEvent, ",")
                        DbQueueData.UTCTime = UtcTime
                        DbQueueData.Device = IPAddress
                        DbQueueData.DeviceType = "CISCOACS"
                        DbQueueData.EventTag = Lognumber
                        DbQueueData.StatUser = getACSdataFromCollumnEvents(event_parameters, "User-Name")
                        DbQueueData.srcIP = getACSdataFromCollumnEvents(event_parameters, "Caller-ID")
                        DbQueueData.DstIP = getACSdataFromCollumnEvents(event_parameters, "NAS-IP-Address")
                        DbQueueData.Protocol = "PPP"
                        DbQueueData.Ack = getACSdataFromCollumnEvents(event_parameters, "Message-Type")
                        DbQueueData.StatReason = getACSdataFromCollumnEvents(event_parameters, "Authen-Failure-Code")
                        DbQueueData.CreateSrcDstForensics = True
                        ServerDBlog.PutToDBQueue(DbQueueData)
                    Catch ex As Exception
                    Finally
                        DbQueueData = Nothing
                    End Try
                Case "CISCOACS3-P"
                    ' packet data
                Case "CISCOACS3-R"
                    Dim DbQueueData As New DbQueueData
                    Try
                        Dim event_index As Integer = InStr(inEvent, Lognumber)
                        If event_index > 0 Then
                            inEvent = Right(inEvent, inEvent.Length - (event_index + 11))
                        End If
                        Dim event_parameters() As String = Split(inEvent, ",")
                        ' CInt throws if the returned session time is not numeric, and the empty
                        ' Catch then abandons the whole record.
                        DbQueueData.StatTimeSec = CInt(getACSdataFromCollumnEvents(event_parameters, "Acct-Session-Time"))
                        ' Start time is the event time minus the session length: UtcTime 1,000,000
                        ' with a 300-second session gives 999,700. A difference outside the
                        ' Integer range makes CInt throw and drops the record.
                        DbQueueData.StatStartTime = CInt(UtcTime - DbQueueData.StatTimeSec)
                        DbQueueData.UTCTime = UtcTime
                        DbQueueData.Device = IPAddress
                        DbQueueData.DeviceType = "CISCOACS"
                        DbQueueData.EventTag = Lognumber
                        DbQueueData.StatUser = getACSdataFromCollumnEvents(event_parameters, "User-Name")
                        DbQueueData.StatSrcIP = getACSdataFromCollumnEvents(event_parameters, "Calling-Station-Id")
                        DbQueueData.StatDstIP = getACSdataFromCollumnEvents(event_parameters, "NAS-IP-Address")
                        DbQueueData.StatProtocol = getACSdataFromCollumnEvents(event_parameters, "Framed-Protocol")
                        DbQueueData.StatReason = getACSdataFromCollumnEvents(event_parameters, "Acct-Status-Type")
                        DbQueueData.StatRecvBytes = CLng(getACSdataFromCollumnEvents(event_parameters, "Acct-Input-Octets"))
                        DbQueueData.StatSendBytes = CLng(getACSdataFromCollumnEvents(event_parameters, "Acct-Output-Octets"))
                        ' Total is received plus sent octets, so 1,200 in and 800 out give 2,000.
                        DbQueueData.StatTotalBytes = CLng(DbQueueData.StatRecvBytes + DbQueueData.StatSendBytes)
                        DbQueueData.CreateSrcDstStatistics = True
                        ServerDBlog.PutToDBQueue(DbQueueData)
                    Catch ex As Exception
                    Finally
                        DbQueueData = Nothing
                    End Try
                Case "CISCOACS3-A"                    ' audit data
                Case Else
                    ' nothing yet
            End Select

        Catch
            ' nothing yet
        End Try
    End Sub
End Module
