' Reads Windows event log records through WMI (Win32_NTLogEvent) and turns them into the program's
' logging records. Records arrive in two ways. Pushed events come through watcher_EventArrived,
' which reads the event's TargetInstance. Pulled events come from WMISyncrounousEventWatcher and
' WMIgetEvents, which query mgmtScope for a time window, while getEventlogCount only counts
' matches. Each path copies log name, source, category, code, user and message, maps the WMI
' EventType values 1 to 5 onto severities 8 to 12, and for Security log entries may take the user
' from InsertionStrings. Log names are escaped by checkWMIInstanceString before being placed in
' WQL text, and WMI datetime strings are parsed by WMIDateStringToDateTime.
Imports System.Management
Imports PelbeVel
Imports System.IO
Imports System.Collections.Generic
Partial Public Class WMIClass

    '////////////////////////////////////////
    '// WMIClass
    '// Deals with all WMI Interaction for Main Program
    '////////////////////////////////////////

#Region "Variables"
#End Region

#Region "Methods"

#Region "WMI Event Handlers"
    ''' <summary>
    ''' Handles one pushed WMI event and raises WMIEventLog with a single DbQueueData built from the
    ''' event's TargetInstance. Each property is read in its own Try, so a missing or unconvertible
    ''' property only leaves that field unset. Any other failure is reported through WMIError
    ''' instead of being thrown to the watcher.
    ''' </summary>
    Public Sub watcher_EventArrived(ByVal sender As Object, ByVal e As EventArrivedEventArgs)
        Try
            Dim EventClass As PropertyData = Nothing
            ' InlineAssignHelper stores the TargetInstance property into EventClass and returns
            ' it, so the assignment and the Nothing test happen in one condition; events without
            ' TargetInstance are ignored silently.
            If (Not InlineAssignHelper(EventClass, e.NewEvent.Properties("TargetInstance")) Is Nothing) Then
                ' TryCast gives Nothing if the value is not a ManagementBaseObject; every later
                ' property read on mob then throws and is swallowed by its own Try.
                Dim mob As ManagementBaseObject = TryCast(EventClass.Value, ManagementBaseObject)
                Dim lLogging As New DbQueueData()

                lLogging.DeviceType = "EVTLOG"
                Try
                    If (Not mob.Properties("LogFile").Value Is Nothing) Then

                        lLogging.LogSource = CType(mob.Properties("LogFile").Value, String)
                    End If
                Catch ex As Exception
                    'no value...
                End Try
                Try
                    If (Not mob.Properties("TimeGenerated").Value Is Nothing) Then
                        ' The WMI datetime string is parsed to a DateTime and then reduced to
                        ' whole seconds since 1970-01-01 by DateTimeToUtc.
                        lLogging.UTCTime = DateTimeToUtc(WMIDateStringToDateTime(CType(mob.Properties("TimeGenerated").Value, String)))
                    End If
                Catch ex As Exception
                    'no value...
                End Try

                Try
                    If (Not mob.Properties("SourceName").Value Is Nothing) Then
                        lLogging.EventSource = CType(mob.Properties("SourceName").Value, String)
                    End If
                Catch ex As Exception
                    'no value...
                End Try
                Try
                    If (Not mob.Properties("CategoryString").Value Is Nothing) Then
                        lLogging.EventCategory = CType(mob.Properties("CategoryString").Value, String)
                    End If
                Catch ex As Exception
                    'no value...
                End Try

                Try
                    If (Not mob.Properties("EventCode").Value Is Nothing) Then

                        lLogging.EventCode = CType(mob.Properties("EventCode").Value, String)
                    End If
                Catch ex As Exception
                    'no value...
                End Try
                ' This conversion sits outside the per-property Try blocks, so an EventCode that
                ' cannot be read as a number throws to the outer Catch; WMIError is then raised
                ' and no WMIEventLog is raised for this event.
                Dim lCode As Double = CType(lLogging.EventCode, Double)

                Try
                    If (Not mob.Properties("User").Value Is Nothing) Then

                        lLogging.EventUser = CType(mob.Properties("User").Value, String)
                    End If
                Catch ex As Exception
                    'no value...
                End Try
                Try
                    If (Not mob.Properties("EventType").Value Is Nothing) Then
                        Dim lservervalue As Object = mob.Properties("EventType").Value
                        ' Win32_NTLogEvent EventType values 1 to 5 (error, warning, information,
                        ' audit success, audit failure) become severities 8 to 12. Any other value
                        ' falls to the Else arm and is treated as information, 10.
                        Select Case lservervalue
                            Case 1
                                lLogging.Severity = 8
                            Case 2
                                lLogging.Severity = 9
                            Case 3
                                lLogging.Severity = 10    'information messages
                            Case 4
                                lLogging.Severity = 11
                            Case 5
                                lLogging.Severity = 12
                            Case Else
                                lLogging.Severity = 10

                        End Select

                    End If
                Catch ex As Exception
                    'no value...
                End Try

                ' Message is preferred. If it is Nothing, the InsertionStrings are joined instead,
                ' each followed by CR LF. For example {"a","b"} appends "a" CR LF "b" CR LF to
                ' whatever EventMessage already held.
                Try
                    If (Not mob.Properties("Message").Value Is Nothing) Then
                        lLogging.EventMessage = CType(mob.Properties("Message").Value, String)
                    ElseIf Not (mob.Properties("InsertionStrings").Value Is Nothing) Then
                        Dim llist As List(Of String) = New List(Of String)
                        llist.AddRange(CType(mob.Properties("InsertionStrings").Value, IEnumerable(Of String)))
                        If llist.Count > 0 Then
                            Dim lline As String
                            For Each lline In llist
                                lLogging.EventMessage = lLogging.EventMessage & lline & vbCrLf

                            Next
                        End If
                    End If
                Catch ex As Exception
                    'no value...
                End Try

                ' Only Security log entries are reworked here. For listed event codes the user
                ' comes from fixed positions in InsertionStrings, overwriting the value taken from
                ' the User property. An index beyond the array's length throws into the Catch
                ' below, so EventUser keeps its earlier value.
                Try
                    If (Not mob.Properties("InsertionStrings").Value Is Nothing) Then
                        If lLogging.LogSource = "Security" Then

                            Dim lInsertionStrings As List(Of String) = New List(Of String)
                            lInsertionStrings.AddRange(CType(mob.Properties("InsertionStrings").Value, IEnumerable(Of String)))
                            If Not IsNothing(lInsertionStrings) Then
                                ' VB Case arms do not fall through, so the empty arms (676, 672,
                                ' 4768, 642, 624) leave EventUser unchanged; only 4738 runs the
                                ' block beneath it.
                                Select Case lLogging.EventCode
                                    Case 675
                                        lLogging.EventUser = lInsertionStrings(0).ToString()
                                    Case 4740
                                        lLogging.EventUser = lInsertionStrings(0).ToString()
                                    Case 4767 'user unlocked
                                        lLogging.EventUser = lInsertionStrings(1).ToString & "\" & lInsertionStrings(0).ToString
                                    Case 4771
                                        lLogging.EventUser = lInsertionStrings(1).ToString
                                    Case 4776
                                        lLogging.EventUser = lInsertionStrings(1).ToString
                                    Case 4777
                                        lLogging.EventUser = lInsertionStrings(1).ToString
                                    Case 4624 'successful logon
                                        ' Built as element 6, a backslash, then element 5. With
                                        ' strings(5) = "jdoe" and strings(6) = "CORP" the result
                                        ' is "CORP\jdoe".
                                        lLogging.EventUser = lInsertionStrings(6).ToString() & "\" & lInsertionStrings(5).ToString()
                                        If lInsertionStrings(11) <> "-" Then

                                        End If
                                    Case 4625
                                        lLogging.EventUser = lInsertionStrings(6).ToString() & "\" & lInsertionStrings(5).ToString()
                                    Case 676 'Successful performance of a certificate or ticket granting service
                                    Case 672 'Successful performance of certificate or ticket granting services
                                    Case 4768 'kerberos ticket, certificate issued
                                    Case 642 'changing the user name
                                    Case 4738 'user account changed
                                        ' When element 2 is empty only element 1 is used, which
                                        ' avoids a leading backslash; otherwise the result has the
                                        ' form element2\element1.
                                        If String.IsNullOrEmpty(lInsertionStrings(2).ToString()) Then
                                            lLogging.EventUser = lInsertionStrings(1).ToString()
                                        Else

                                            lLogging.EventUser = lInsertionStrings(2).ToString() & "\" & lInsertionStrings(1).ToString
                                        End If


                                    Case 4726 'user account deleted
                                        lLogging.EventUser = lInsertionStrings(1).ToString() & "\" & lInsertionStrings(0).ToString
                                    Case 4720 'user account created
                                        lLogging.EventUser = lInsertionStrings(1).ToString() & "\" & lInsertionStrings(0).ToString
                                    Case 4739
                                        ' Event 4739 takes its two parts from elements 5 and 4,
                                        ' unlike the account events above, which use elements 1
                                        ' and 0.
                                        lLogging.EventUser = lInsertionStrings(5).ToString() & "\" & lInsertionStrings(4).ToString
                                    Case 624 'user account created


                                End Select
                            End If

                        End If
                    End If
                Catch ex As Exception
                    'no value...
                End Try
                Select Case lLogging.EventID
                    Case 4771  'preauthentication failed
                    Case 4723 'User attempted to change password
                    Case 4724 'attempt to reset an account password
                    Case Else

                End Select


                ' Hands the finished record to subscribers; this happens for every event that has
                ' a TargetInstance, even when some fields were left unset.
                RaiseEvent WMIEventLog(lLogging)


            End If
        Catch ex As Exception
            ' mServer is included in both the location text and the message, so errors from
            ' several monitored machines can be told apart.
            RaiseEvent WMIError(mServer, "watcher_EventArrived", Nothing, "Error in watcher_EventArrived " & mServer & " " & ex.Message.ToString)


        End Try
    End Sub


#End Region

    ''' <summary>
    ''' Counts the events of one log and EventType whose TimeWritten falls in the ReportTime window
    ''' for today. The window includes its start and excludes its end. Any failure, including a bad
    ''' query or an unreachable scope, returns 0, the same value as for no matches.
    ''' </summary>
    Public Function getEventlogCount(ByVal Logfile As String, ByVal EventType As Integer) As Integer
        Try
            Dim lReportTime As ReportTime = mdSyslogFunctions.SetPredefinedReportTime(PredefinedReportTime.Today, DateTime.MinValue)
            Dim lQuery As New ObjectQuery("select * from Win32_NTLogEvent WHERE LogFile = '" & checkWMIInstanceString(Logfile) & "' and EventType = " & CStr(EventType) & " and TimeWritten >= '" & lReportTime.TimeFromText & "' and TimeWritten < '" & lReportTime.TimeToText & "'")
            Using lSearcher As New ManagementObjectSearcher(mgmtScope, lQuery)
            ' ReturnImmediately with Rewindable = False gives a forward-only enumeration, so the
            ' count is taken by walking the results once rather than from a stored size.
            lSearcher.Options.ReturnImmediately = True
            lSearcher.Options.Rewindable = False
            Using lResults As ManagementObjectCollection = lSearcher.Get()
            Dim lCount As Integer = 0
            For Each lEvent As ManagementObject In lResults
                lCount += 1
            Next
            Return lCount
            End Using
            End Using
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Converts a DateTime to seconds since 1970-01-01. The DateTime is used as given, with no
    ''' time-zone conversion. Whole days up to midnight are added to the seconds since midnight,
    ''' taken from the long time string. For example 1970-01-02 00:01:30 gives 86400 + 90 = 86490.
    ''' </summary>
    Private Function DateTimeToUtc(ByVal DateTimeNow As DateTime) As Long
        Dim lDateSeconds As String
        Dim lTimeSeconds As String
        Dim lNow As DateTime = DateTimeNow
        Dim lEpoch As DateTime = New DateTime(1970, 1, 1)
        Dim lDate As DateTime = New DateTime(lNow.Year, lNow.Month, lNow.Day)
        ' On Error Resume Next lets execution continue past a failing DateDiff or CLng, so the
        ' function still returns rather than throwing.
        On Error Resume Next
        lDateSeconds = CStr(DateDiff("s", lEpoch, lDate))
        ' DateDiff is given strings here, so both "00:00:00" and the culture-formatted long time
        ' are parsed back into times before the seconds are counted.
        lTimeSeconds = CStr(DateDiff("s", "00:00:00", lNow.ToLongTimeString()))
        DateTimeToUtc = CLng(lDateSeconds) + CLng(lTimeSeconds)
    End Function

    ''' <summary>
    ''' Parses a WMI datetime string, laid out as yyyymmddHHMMSS.ffffff followed by a sign and a
    ''' minute offset, by fixed character positions. A blank string returns the default DateTime
    ''' (DateTime.MinValue). A Nothing argument throws at Trim, and a string shorter than 25
    ''' characters throws at Substring.
    ''' </summary>
    Public Function WMIDateStringToDateTime(ByVal strWmiDate As String) As DateTime
        Dim lResult As DateTime
        If Not String.IsNullOrEmpty(strWmiDate.Trim()) Then
            Dim lYear As Integer = CInt(strWmiDate.Substring(0, 4))
            Dim lMonth As Integer = CInt(strWmiDate.Substring(4, 2))
            Dim lDay As Integer = CInt(strWmiDate.Substring(6, 2))
            Dim lHour As Integer = CInt(strWmiDate.Substring(8, 2))
            Dim lMinute As Integer = CInt(strWmiDate.Substring(10, 2))
            Dim lSecond As Integer = CInt(strWmiDate.Substring(12, 2))
            Dim lMillisecond As Integer = CInt(CInt(strWmiDate.Substring(15, 6)) / 1000)
            Dim lOffset As Integer = CInt(strWmiDate.Substring(21, 4))
            ' Only year through second are used, so the DateTime has Kind Unspecified and carries
            ' neither the fraction nor the offset.
            lResult = New DateTime(lYear, lMonth, lDay, lHour, lMinute, lSecond)
        End If
        Return lResult
    End Function

    ''' <summary>
    ''' Assigns value to target by reference and returns the same value, so an assignment can be
    ''' used inside an expression such as an If condition.
    ''' </summary>
    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
        target = value
        Return value
    End Function

    ''' <summary>
    ''' Prepares a string for use inside a single-quoted WQL literal. Backslashes are doubled first,
    ''' then single quotes are doubled, double quotes become &amp;#34;, and CR and LF are removed.
    ''' For example a\b'c becomes a\\b''c. Nothing or an empty string gives "".
    ''' </summary>
    Private Function checkWMIInstanceString(ByVal instring As String) As String
        Try
            Dim lResult As String = ""
            If Not IsNothing(instring) AndAlso instring.Length > 0 Then
                lResult = Replace(instring, "\", "\\")
                lResult = Replace(lResult, "'", "''")
                lResult = Replace(lResult, """", "&#34;")
                lResult = lResult.Replace(vbCr, "")
                lResult = lResult.Replace(vbLf, "")
            End If
            Return lResult
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Reads every event generated after SinceTime, optionally limited to one log, and raises
    ''' WMIEventLog for each. It returns the latest event time seen, in UTC, as a string for the
    ''' caller to pass back on the next call, or SinceTime's own text if nothing newer arrived. Any
    ''' failure writes to the console and returns Nothing.
    ''' </summary>
    Public Function WMISyncrounousEventWatcher(ByVal Logfile As String, ByVal SinceTime As DateTime) As String
        Try
            Dim lQuery As New ObjectQuery()
            Dim lWatch As New Stopwatch()
            ' SinceTime is turned into text using the current culture, and that text goes straight
            ' into the WQL comparison and is later read back with CDate.
            Dim lLastTime As String = CStr(SinceTime)
            lWatch.Start()
            If String.IsNullOrEmpty(Logfile) Then
                lQuery.QueryString = "SELECT * FROM Win32_NTLogEvent WHERE TimeGenerated > '" & lLastTime & "'"
            Else
                lQuery.QueryString = "SELECT * FROM Win32_NTLogEvent WHERE LogFile = '" & checkWMIInstanceString(Logfile) & "' and TimeGenerated > '" & lLastTime & "'"
            End If
            Using lSearcher As New ManagementObjectSearcher(mgmtScope, lQuery)
            Dim lEvent As Object
            Dim lCount As Integer = 0
            For Each lEvent In lSearcher.Get()
                lCount += 1
                Dim lLogging As New DbQueueData()
                lLogging.DeviceType = "EVTLOG"
                If lEvent("LogFile") IsNot Nothing Then
                    lLogging.LogSource = CStr(lEvent("LogFile"))
                End If
                Dim lTime As DateTime
                If lEvent("TimeGenerated") IsNot Nothing Then
                    lTime = WMIDateStringToDateTime(CStr(lEvent("TimeGenerated")))
                    lLogging.UTCTime = DateTimeToUtc(lTime)
                    ' ToUniversalTime treats the Unspecified DateTime from the parser as local
                    ' time. The running maximum therefore advances only when an event is later
                    ' than the previous value.
                    If lTime.ToUniversalTime() > CDate(lLastTime) Then
                        lLastTime = CStr(lTime.ToUniversalTime())
                    End If
                End If
                If lEvent("SourceName") IsNot Nothing Then
                    lLogging.EventSource = CStr(lEvent("SourceName"))
                End If
                If lEvent("CategoryString") IsNot Nothing Then
                    lLogging.EventCategory = CStr(lEvent("CategoryString"))
                End If
                If lEvent("EventCode") IsNot Nothing Then
                    lLogging.EventCode = CStr(lEvent("EventCode"))
                End If
                If lEvent("User") IsNot Nothing Then
                    lLogging.EventUser = CStr(lEvent("User"))
                End If
                If lEvent("EventType") IsNot Nothing Then
                    ' Unlike the pushed handler, there is no Else arm here, so an EventType
                    ' outside 1 to 5 leaves Severity at its default.
                    Select Case lEvent("EventType")
                        Case "3"
                            lLogging.Severity = 10
                        Case "2"
                            lLogging.Severity = 9
                        Case "1"
                            lLogging.Severity = 8
                        Case "5"
                            lLogging.Severity = 12
                        Case "4"
                            lLogging.Severity = 11
                    End Select
                End If
                ' This path copies Message only, with no InsertionStrings fallback and no Security
                ' user rework.
                If lEvent("Message") IsNot Nothing Then
                    lLogging.EventMessage = CStr(lEvent("Message"))
                End If
                RaiseEvent WMIEventLog(lLogging)
            Next
            lEvent = Nothing
            lQuery = Nothing
            lWatch.Stop()
            Return lLastTime
            End Using
        Catch ex As Exception
            Console.WriteLine("Error in WMISynCronousEventWatcher " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the events whose TimeWritten lies strictly between EventStartTime and EventEndTime
    ''' as EventMessage objects, optionally limited to one log. Time bounds are formatted by
    ''' DateTimeToWMIString. Any exception outside the inner Try returns Nothing, and events
    ''' gathered so far are dropped.
    ''' </summary>
    Public Function WMIgetEvents(ByVal Logfile As String, ByVal EventStartTime As DateTime, ByVal EventEndTime As DateTime) As List(Of EventMessage)
        Dim lEvents As New List(Of EventMessage)
        Try
            Dim lQuery As New ObjectQuery()
            Dim lWatch As New Stopwatch()
            Dim lLastTime As String = CStr(EventTime)
            lWatch.Start()
            If String.IsNullOrEmpty(Logfile) Then
                lQuery.QueryString = "SELECT * FROM Win32_NTLogEvent WHERE TimeWritten > '" & DateTimeToWMIString(EventStartTime) & "' and TimeWritten < '" & DateTimeToWMIString(EventEndTime) & "'"
            Else
                lQuery.QueryString = "SELECT * FROM Win32_NTLogEvent WHERE logfile = '" & checkWMIInstanceString(Logfile) & "' and TimeWritten > '" & DateTimeToWMIString(EventStartTime) & "' and TimeWritten < '" & DateTimeToWMIString(EventEndTime) & "'"
            End If
            Dim lOptions As New EnumerationOptions()
            lOptions.Rewindable = False
            lOptions.ReturnImmediately = True
            ' BlockSize sets how many objects WMI sends per batch while the forward-only results
            ' are enumerated.
            lOptions.BlockSize = 2048
            Dim lSearcher As New ManagementObjectSearcher(mgmtScope, lQuery, lOptions)
            Using lSearcher
            lSearcher.Options = lOptions
            Dim lCount As Integer = 0
            Using lResults As ManagementObjectCollection = lSearcher.Get()
            For Each lEvent As ManagementObject In lResults
                Dim lMessage As New EventMessage()
                lCount += 1
                lMessage.DeviceType = "EVTLOG"
                If lEvent("LogFile") IsNot Nothing Then
                    lMessage.LogSource = CStr(lEvent("LogFile"))
                End If
                If lEvent("TimeGenerated") IsNot Nothing Then
                    Dim lTime As DateTime = WMIDateStringToDateTime(CStr(lEvent("TimeGenerated")))
                    lMessage.TimeCollected = lTime
                    ' The running maximum is kept in lLastTime but not returned; only the list
                    ' leaves this function.
                    If lTime.ToUniversalTime() > CDate(lLastTime) Then
                        lLastTime = CStr(lTime.ToUniversalTime())
                    End If
                End If
                If lEvent("SourceName") IsNot Nothing Then
                    lMessage.Source = CStr(lEvent("SourceName"))
                End If
                If lEvent("CategoryString") IsNot Nothing Then
                    lMessage.Category = CStr(lEvent("CategoryString"))
                End If
                If lEvent("EventCode") IsNot Nothing Then
                    ' EventCode is converted to Integer here, so the Select Case on it below
                    ' compares numbers. A failed conversion ends the whole call through the outer
                    ' Catch.
                    lMessage.EventCode = CInt(lEvent("EventCode"))
                End If
                If lEvent("User") IsNot Nothing Then
                    lMessage.EventUser = CStr(lEvent("User"))
                End If
                If lEvent("EventType") IsNot Nothing Then
                    Select Case lEvent("EventType")
                        Case "3"
                            lMessage.Severity = 10
                        Case "2"
                            lMessage.Severity = 9
                        Case "1"
                            lMessage.Severity = 8
                        Case "5"
                            lMessage.Severity = 12
                        Case "4"
                            lMessage.Severity = 11
                    End Select
                End If
                If lEvent("Message") IsNot Nothing Then
                    lMessage.Eventdata = CStr(lEvent("Message"))
                End If
                Try
                    If lEvent("InsertionStrings") IsNot Nothing Then
                        If lMessage.LogSource = "Security" Then
                            Dim lStrings As List(Of String) = New List(Of String)
                            lStrings.AddRange(CType(lEvent.Properties("InsertionStrings").Value, IEnumerable(Of String)))
                            If Not IsNothing(lStrings) Then
                                ' This mapping covers fewer codes than watcher_EventArrived. Since
                                ' VB Case arms do not fall through, the empty arms here, including
                                ' 4738, keep the User property's value.
                                Select Case lMessage.EventCode
                                    Case 675
                                        lMessage.EventUser = lStrings(0).ToString()
                                    Case 4771
                                        lMessage.EventUser = lStrings(1).ToString
                                    Case 4776
                                        lMessage.EventUser = lStrings(1).ToString
                                    Case 4777
                                        lMessage.EventUser = lStrings(1).ToString
                                    Case 4625
                                        lMessage.EventUser = lStrings(6).ToString() & "\" & lStrings(5).ToString()
                                    Case 676
                                    Case 672
                                    Case 4768
                                    Case 642
                                    Case 4738
                                    Case 4726 'user account deleted
                                        lMessage.EventUser = lStrings(1).ToString() & "\" & lStrings(0).ToString
                                    Case 4720 'user account created
                                        lMessage.EventUser = lStrings(1).ToString() & "\" & lStrings(0).ToString
                                    Case 624
                                End Select
                            End If
                        End If
                    End If
                Catch ex As Exception
                    'no value...
                End Try
                ' An event is added even when its Security user rework failed, because that
                ' failure is caught inside the loop.
                lEvents.Add(lMessage)
            Next
            End Using
            lQuery = Nothing
            lSearcher = Nothing
            lWatch.Stop()
            Return lEvents
            End Using
        Catch ex As Exception
            Console.WriteLine("Error in WMISynCronousEventWatcher " & ex.Message)
            ' Nothing rather than an empty list signals failure, so callers have to tell an error
            ' apart from a window with no events.
            Return Nothing
        End Try
    End Function

#End Region

End Class
