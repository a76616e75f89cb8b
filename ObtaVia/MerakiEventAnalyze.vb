Imports PelbeVel

''' <summary>
''' Turns space-separated syslog lines into DbQueueData records; the fourth token selects the URL or
''' flow parser, and helper functions pull the PRI value, address:port pairs and key=value fields
''' out of the same text.
''' </summary>
Module MerakiEventAnalyze
    ''' <summary>
    ''' Splits on spaces and dispatches on token index 3; e.g. 'a b c urls src=… dst=…' goes to
    ''' AnalyseMerakiURL. Fewer than four tokens, another tag or an exception make the function
    ''' return Nothing.
    ''' </summary>
    Public Function AnalyzeMerakiEvent(ByVal LogTime As Long, ByVal Device As String, ByVal Message As String) As DbQueueData
        Try

            Dim myEvent() As String
            myEvent = Strings.Split(Message)
            If IsNothing(myEvent) = False Then
                If myEvent.Length > 3 Then
                    Select Case myEvent(3)

                        Case "urls"

                            ' The full message is passed on, and each parser splits it again
                            ' itself.
                            Return AnalyseMerakiURL(LogTime, Device, Message)
                        Case "flows"
                            Return AnalyseMerakiFlows(LogTime, Device, Message)
                    End Select
                End If
            End If
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Builds a statistics record from tokens 4 and 5, read as src and dst address:port pairs; an
    ''' absent token or a pair without a port throws and the Catch returns Nothing.
    ''' </summary>
    Public Function AnalyseMerakiURL(ByVal Utctime As Long, ByVal Device As String, ByVal Message As String) As DbQueueData
        Dim myEvent() As String
        Dim res As New DbQueueData
        Try
            myEvent = Strings.Split(Message)
            If IsNothing(myEvent) = False Then
                If myEvent.Length > 0 Then

                    'PRI
                    Dim pri() As String
                    pri = getPriSplit(Message)
                    If pri IsNot Nothing AndAlso pri.Length = 2 Then
                        res.Facility = pri(0)
                        res.Severity = pri(1)
                    End If

                    res.LogSource = Device
                    res.Device = Device
                    res.EventTag = "URLS"
                    res.EventMessage = Message
                    res.UTCTime = Utctime


                    res.StatStartTime = Utctime



                    Dim src() As String = SplitSrcDstAddressAndPortURL(myEvent(4))
                    Dim dst() As String = SplitSrcDstAddressAndPortURL(myEvent(5))

                    res.StatSrcIP = src(0)
                    res.StatsrcPort = src(1)
                    res.StatDstIP = dst(0)
                    res.StatDstPort = dst(1)
                    ' Global address, port and protocol are fixed here rather than read from the
                    ' message.
                    res.StatGblIP = "0.0.0.0"
                    res.StatGblPort = 0
                    res.StatProtocol = "TCP"

                    res.SrcDstID = getAlertGuid.ToString
                    res.CreateSrcDstStatistics = True
                    res.Device = Device

                    Return res
                End If
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            ' The Return value is already taken, so clearing res here does not affect what the
            ' caller receives.
            myEvent = Nothing
            res = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Fills either forensics fields (deny) or statistics fields (allow) from key=value tokens; any
    ''' other event type leaves both flags unset but still returns the record.
    ''' </summary>
    Public Function AnalyseMerakiFlows(ByVal Logtime As Long, ByVal Device As String, ByVal Message As String) As DbQueueData
        Dim myEvent() As String
        Dim res As New DbQueueData
        Try
            myEvent = Strings.Split(Message)
            If IsNothing(myEvent) = False Then
                If myEvent.Length > 0 Then

                    'PRI
                    Dim pri() As String
                    pri = getPriSplit(Message)
                    If pri IsNot Nothing AndAlso pri.Length = 2 Then
                        res.Facility = pri(0)
                        res.Severity = pri(1)
                    End If


                    res.StatStartTime = Logtime
                    res.UTCTime = Logtime



                    res.LogSource = Device
                    res.Device = Device
                    res.EventTag = "FLOWS"
                    res.EventMessage = Message
                    res.SrcDstID = getAlertGuid.ToString
                    Dim MerakyEventType As Integer = getMerakyEventType(Message)


                    Select Case MerakyEventType
                        Case 1
                            res.CreateSrcDstForensics = True
                            res.srcIP = getSplitEventValue(Message, "src=")
                            res.srcPort = getSplitEventValue(Message, "sport=")
                            res.DstIP = getSplitEventValue(Message, "dst=")
                            res.DstPort = getSplitEventValue(Message, "dport=")
                            ' A missing protocol= token gives Nothing, so ToUpper throws and the
                            ' whole function returns Nothing.
                            res.Protocol = getSplitEventValue(Message, "protocol=").ToUpper
                        Case 0
                            res.CreateSrcDstStatistics = True
                            res.StatSrcIP = getSplitEventValue(Message, "src=")
                            res.StatsrcPort = getSplitEventValue(Message, "sport=")
                            res.StatDstIP = getSplitEventValue(Message, "dst=")
                            res.StatDstPort = getSplitEventValue(Message, "dport=")
                            res.StatGblIP = "0.0.0.0"
                            res.StatGblPort = 0
                            res.StatProtocol = getSplitEventValue(Message, "protocol=").ToUpper
                    End Select


                    Return res
                End If
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            myEvent = Nothing
            res = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Maps the token after 'pattern:' to 1 for deny and 0 for allow, ignoring the case of that
    ''' token. Any other value goes through an implicit Integer conversion; a non-numeric one
    ''' throws, and the empty Catch lets the function return 0, as it also does when no 'pattern:'
    ''' token exists or it is the last token.
    ''' </summary>
    Public Function getMerakyEventType(ByVal Message As String) As Integer
        Dim myEvent() As String
        Try
            myEvent = Strings.Split(Message)
            For idx = 0 To myEvent.Length - 1
                If myEvent(idx) = "pattern:" Then

                    If myEvent(idx + 1).ToLower = "deny" Then Return 1
                    If myEvent(idx + 1).ToLower = "allow" Then Return 0

                    Return myEvent(idx + 1)
                End If
            Next
        Catch ex As Exception

        Finally
            myEvent = Nothing
        End Try
    End Function
    Public Function SplitSrcDstAddressAndPortURL(ByVal Source As String) As String()
        Dim res() As String
        Try
            ' Drops the first four characters, the 'src=' or 'dst=' prefix, then splits on ':'; a
            ' source shorter than four characters throws and Nothing is returned.
            Source = Source.Remove(0, 4)
            res = Strings.Split(Source, ":")
            Return res
        Catch ex As Exception
            Return Nothing
        Finally
            Erase res
        End Try
    End Function
    ''' <summary>
    ''' Returns the first token containing var with var.Length characters removed from its start, so
    ''' the result is right only when the token begins with var; e.g. 'sport=51000' with 'sport='
    ''' gives '51000'. No match returns Nothing.
    ''' </summary>
    Public Function getSplitEventValue(ByVal Message As String, ByVal var As String) As String
        Dim myEvent() As String
        Try
            myEvent = Strings.Split(Message)
            For idx = 0 To myEvent.Length - 1
                If myEvent(idx).Contains(var) Then
                    Return myEvent(idx).Remove(0, var.Length)
                End If
            Next


        Catch ex As Exception
            Return Nothing
        Finally
            Erase myEvent
        End Try
    End Function
    Public Function getPriSplit(ByVal inEvent As String) As String()
        Dim outEvent(1) As String
        Dim facility As Integer
        Dim severity As Integer
        Try

            Dim sTemp, mySplit As String : Dim StartPos, EndPos As Integer
            sTemp = ""

            ' InStr is 1-based and returns 0 when absent, so only a message beginning with '<' is
            ' parsed.
            StartPos = InStr(inEvent, "<")

            If StartPos = 1 Then
                'endpos found within 5 characters to keep the pri as small as possible and avoid conflict with other numbers
                EndPos = InStr(inEvent, ">")
                If EndPos < 6 Then
                    ' With no '>' EndPos is 0 and Left gets length -1, which throws, so the Catch
                    ' returns Nothing.
                    mySplit = Strings.Left(inEvent, EndPos - 1)
                    mySplit = Strings.Right(mySplit, Len(mySplit) - 1)
                    ' The string is compared to 0 through late-bound numeric conversion;
                    ' non-numeric text, such as the empty value from '<>', throws and yields
                    ' Nothing.
                    If mySplit = 0 Then
                        facility = 0
                        severity = 0
                    Else
                        ' Example: '<134>' gives mySplit '134', facility Int(16.75) = 16 and
                        ' severity 134 - 128 = 6, returned as {'16', '6'}.
                        facility = Int(mySplit / 8)
                        severity = CInt(mySplit) - (facility * 8)
                    End If
                    outEvent(0) = facility.ToString
                    outEvent(1) = severity.ToString

                    Return outEvent

                End If
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        Finally
            ' Erase clears only the local variable; the array already returned stays with the
            ' caller.
            Erase outEvent
        End Try
    End Function
End Module
