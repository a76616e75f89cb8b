Imports PelbeVel
''' <summary>
''' Parses firewall log text into address, port, duration and user fields. Also builds one
''' DbQueueData record per supported Cisco ASA message number.
''' </summary>
Public Class srcdstClass
    ''' <summary>
    ''' Only PIX-type devices are parsed. The result is the six-element String array from
    ''' getPIXsrcdst, passed back as Object.
    ''' </summary>
    Public Function getsrcdst(inevent As String, deviceTyp As PelbeVel.Devicetype, Optional logmessage As String = "") As Object
        ' Only the PIX case leads to a parser. Any other enum value goes to Case Else.
        Select Case deviceTyp
            Case PelbeVel.Devicetype.PIX
                ' The caller must cast the Object result to a String array before reading it.
                ' Slots 0 to 5 hold, in order, the source address, source port, destination
                ' address, destination port, source interface name and destination interface name.
                Return getPIXsrcdst(inevent, logmessage)
            ' Every other device type gets Nothing, so callers must test the result before
            ' indexing it.
            Case Else
                Return Nothing
        End Select
    End Function
    ''' <summary>
    ''' Reduces one log token to a two-element String array of address and port, or returns Nothing
    ''' when no "/" separates them. A bracketed second address and an interface prefix before ":"
    ''' are stripped first. It is Shared and keeps no state, so each CiscoASA handler calls it once
    ''' for the source token and once for the destination token.
    ''' </summary>
    Public Shared Function getIPandPort(inEvent As String) As Object
        ' srcdst has exactly two slots, and callers read only indexes 0 and 1.
        Dim srcdst(1) As String, inSrcdst_pre() As String
        Dim Port As Integer, inBracket As Integer

        Try
            If inEvent.StartsWith("(") = False Then
                inBracket = InStr(inEvent, "(")
                ' A token with no "(" at all is left unchanged by this step.
                If Not inBracket = 0 Then
                    ' A "(" among the last two characters is not cut here. The Replace calls below
                    ' still remove the bracket itself.
                    If inBracket < inEvent.Length - 1 Then
                        ' InStr is 1-based, so inBracket - 1 is both the 0-based index of "(" and
                        ' the count of characters before it. Example: "a/1(b/2)" gives inBracket
                        ' 4, and Substring(0, 3) keeps "a/1".
                        inEvent = inEvent.Substring(0, inBracket - 1)
                    End If
                End If
            End If
            ' When the token does open with "(", everything after the first ")" is dropped before
            ' the brackets are stripped.
            inBracket = InStr(inEvent, ")")
            ' For a token that opened with "(", such as "(a/1)xyz", InStr returns 5. The next
            ' Substring then keeps "(a/1)", closing bracket included.
            If Not inBracket = 0 Then
                If inBracket < inEvent.Length - 1 Then
                    ' The length here is the 1-based position, so the ")" itself is kept. The
                    ' Replace calls that follow remove it.
                    inEvent = inEvent.Substring(0, inBracket)
                End If
            End If
            ' After these two lines no bracket character is left anywhere in the token, whichever
            ' branch ran above.
            inEvent = inEvent.Replace("(", "")
            inEvent = inEvent.Replace(")", "")
            Port = InStr(inEvent, ":")
            If Port > 0 Then
                inSrcdst_pre = Split(inEvent, ":")
                inEvent = inSrcdst_pre(1)
            End If
            inSrcdst_pre = Split(inEvent, "/")
            ' At least one "/" is required. Any parts after the second are ignored.
            If inSrcdst_pre.GetUpperBound(0) > 0 Then
                ' The port stays text. The handlers convert it with CInt, so a non-numeric port
                ' fails there and not here.
                srcdst(0) = inSrcdst_pre(0)
                srcdst(1) = inSrcdst_pre(1)
                Return (srcdst)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            ' Callers that index the result directly throw on this Nothing. In the CiscoASA_338xxx
            ' methods, that sends them to their own Catch.
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Scans one space-separated log line for keyword tokens and reads the token after each one as
    ''' an address, with an optional "/port" suffix and an optional "interface:" prefix. The blocks
    ''' run in a fixed order, and each later match overwrites the earlier result. "from" replaces
    ''' "faddr", "src" replaces both, "to PAT address" replaces "to", and "dst" replaces every
    ''' earlier destination result.
    ''' </summary>
    Private Function getPIXsrcdst(inevent As String, logmessage As String) As Object
        ' All six start as Nothing. A field whose keyword never appears therefore goes back to the
        ' caller as Nothing, not as "".
        Dim srcadr As String = Nothing, _
        dstadr As String = Nothing, _
        srcport As String = Nothing, _
        dstport As String = Nothing, _
        mdsrc As String = Nothing, _
        mddst As String = Nothing

        ' These are late-bound Objects, so the token comparisons and indexing below are resolved
        ' at run time.
        Dim inEventSplitted, inSrcdst_pre, inSrcdst_pre2 As Object
        Dim Port As Integer, Index As Integer
        Dim Returner(5) As String
        Try
            inEventSplitted = Split(inevent, " ")

            ' A line with no space at all gives Nothing rather than an array.
            If UBound(inEventSplitted) > 0 Then
                'Find "faddr" Field ***************************
                Port = InStr(inevent, " faddr ")
                If Port > 0 Then
                    ' This loop has no Exit For, so the last "faddr" token is the one used.
                    For Index = 0 To (UBound(inEventSplitted))
                        If inEventSplitted(Index) = "faddr" Then
                            Port = Index
                        End If

                    Next
                    ' The faddr block splits off the port but does no interface split, and it
                    ' leaves mdsrc untouched.
                    If Port > 0 Then
                        ' If the keyword is the last token, Port + 1 is past the end and the index
                        ' throws. The Catch then hands back blank address and port slots.
                        srcadr = inEventSplitted(Port + 1)
                        inSrcdst_pre = Split(srcadr, "/")
                        If UBound(inSrcdst_pre) > 0 Then
                            srcadr = inSrcdst_pre(0)
                            srcport = inSrcdst_pre(1)
                        Else
                            srcport = ""
                        End If
                    Else
                        srcadr = ""
                        srcport = ""
                    End If
                End If


                'Find "from" Field**************************
                Port = InStr(inevent, " from ")
                If Port > 0 Then
                    ' This loop has no Exit For, so when "from" appears as a token more than once,
                    ' the last occurrence wins.
                    For Index = 0 To (UBound(inEventSplitted))
                        If inEventSplitted(Index) = "from" Then
                            Port = Index
                        End If
                    Next
                    If Port > 0 Then
                        srcadr = inEventSplitted(Port + 1)
                        inSrcdst_pre = Split(srcadr, "/")
                        If UBound(inSrcdst_pre) > 0 Then
                            srcadr = inSrcdst_pre(0)
                            srcport = inSrcdst_pre(1)
                        Else
                            srcport = ""
                        End If
                        ' The text before the colon is the interface name and goes to mdsrc.
                        ' Without a colon, mdsrc is "".
                        inSrcdst_pre2 = Split(srcadr, ":")
                        If UBound(inSrcdst_pre2) > 0 Then
                            mdsrc = inSrcdst_pre2(0)
                            srcadr = inSrcdst_pre2(1)
                        Else
                            mdsrc = ""
                        End If
                    Else
                        srcadr = ""
                        srcport = ""
                    End If
                End If

                'Find "src" Field***************************
                Port = InStr(inevent, " src ")
                If Port > 0 Then
                    ' Unlike the "from" loop, the first "src" token is used.
                    For Index = 0 To (UBound(inEventSplitted))
                        If inEventSplitted(Index) = "src" Then
                            Port = Index
                            Exit For
                        End If
                    Next
                    If Port > 0 Then
                        srcadr = inEventSplitted(Port + 1)
                        inSrcdst_pre = Split(srcadr, "/")
                        If UBound(inSrcdst_pre) > 0 Then
                            srcadr = inSrcdst_pre(0)
                            srcport = inSrcdst_pre(1)
                        Else
                            srcport = ""
                        End If
                        inSrcdst_pre2 = Split(srcadr, ":")
                        If UBound(inSrcdst_pre2) > 0 Then
                            mdsrc = inSrcdst_pre2(0)
                            srcadr = inSrcdst_pre2(1)
                        Else
                            mdsrc = ""
                        End If
                    Else
                        srcadr = ""
                        srcport = ""
                        ' Only this fallback also clears mdsrc. The "from" fallback leaves any
                        ' earlier mdsrc in place.
                        mdsrc = ""
                    End If
                End If

                'Find "dst" or "to PAT address or to" Field***************************
                Port = InStr(inevent, " to ")
                If Port > 0 Then
                    For Index = 0 To (UBound(inEventSplitted))
                        ' The match is against a whole space-separated token. The text after "to"
                        ' is assumed to be the next token.
                        If inEventSplitted(Index) = "to" Then
                            Port = Index
                            Exit For
                        End If
                    Next
                    If Port > 0 Then
                        dstadr = inEventSplitted(Port + 1)
                        inSrcdst_pre = Split(dstadr, "/")
                        If UBound(inSrcdst_pre) > 0 Then
                            dstadr = inSrcdst_pre(0)
                            dstport = inSrcdst_pre(1)
                        Else
                            dstport = ""
                        End If
                        inSrcdst_pre2 = Split(dstadr, ":")
                        If UBound(inSrcdst_pre2) > 0 Then
                            mddst = inSrcdst_pre2(0)
                            dstadr = inSrcdst_pre2(1)
                        Else
                            mddst = ""
                        End If
                    Else
                        dstadr = ""
                        dstport = ""
                    End If
                End If

                ' This phrase test has no leading space, unlike the other keyword tests. Its
                ' result overwrites the destination fields set by the "to" block.
                Port = InStr(inevent, "to PAT address")
                If Port > 0 Then
                    For Index = 0 To (UBound(inEventSplitted))
                        ' The address token is taken as the one after the first "address" token in
                        ' the line. This assumes "to PAT address" is where that word first
                        ' appears.
                        If inEventSplitted(Index) = "address" Then
                            Port = Index
                            Exit For
                        End If
                    Next
                    If Port > 0 Then
                        dstadr = inEventSplitted(Port + 1)
                        inSrcdst_pre = Split(dstadr, "/")
                        If UBound(inSrcdst_pre) > 0 Then
                            dstadr = inSrcdst_pre(0)
                            dstport = inSrcdst_pre(1)
                        Else
                            dstport = ""
                        End If
                        inSrcdst_pre2 = Split(dstadr, ":")
                        If UBound(inSrcdst_pre2) > 0 Then
                            mddst = inSrcdst_pre2(0)
                            dstadr = inSrcdst_pre2(1)
                        Else
                            mddst = ""
                        End If
                    Else
                        dstadr = ""
                        dstport = ""
                    End If
                End If
                ' The "dst" block runs last. When a line holds both "to" and "dst", the token
                ' after "dst" decides the destination.
                Port = InStr(inevent, " dst ")
                If Port > 0 Then
                    For Index = 0 To (UBound(inEventSplitted))
                        If inEventSplitted(Index) = "dst" Then
                            Port = Index
                            Exit For
                        End If
                    Next
                    If Port > 0 Then
                        dstadr = inEventSplitted(Port + 1)
                        inSrcdst_pre = Split(dstadr, "/")
                        If UBound(inSrcdst_pre) > 0 Then
                            dstadr = inSrcdst_pre(0)
                            dstport = inSrcdst_pre(1)
                        Else
                            dstport = ""
                        End If
                        inSrcdst_pre2 = Split(dstadr, ":")
                        If UBound(inSrcdst_pre2) > 0 Then
                            mddst = inSrcdst_pre2(0)
                            dstadr = inSrcdst_pre2(1)
                        Else
                            mddst = ""
                        End If
                    Else
                        dstadr = ""
                        dstport = ""
                        ' As in the "src" fallback, mddst is also cleared here.
                        mddst = ""
                    End If
                End If


                ' The ports stay strings here. Callers convert them.
                Returner(0) = srcadr
                Returner(1) = srcport
                Returner(2) = dstadr
                Returner(3) = dstport
                Returner(4) = mdsrc
                Returner(5) = mddst
                Return Returner
            Else
                ' getsrcdst passes this Nothing straight on to its caller.
                Return Nothing
            End If
        Catch ex As Exception

            ' On failure the four address and port slots are "". Slots 4 and 5 are not assigned in
            ' this path, so they may still hold Nothing.
            Returner(0) = ""
            Returner(1) = ""
            Returner(2) = ""
            Returner(3) = ""
            Return (Returner)
        End Try

    End Function
    ''' <summary>
    ''' Converts an "h:mm:ss" duration token to seconds. The token is element SplitIndex after
    ''' splitting on SplitDelimiter. The result is 0 when the token is empty, has no colon, is out
    ''' of range or does not parse.
    ''' </summary>
    Public Shared Function getSrcDstTimeInSec(inEvent As String, SplitDelimiter As String, SplitIndex As Integer) As Integer
        Dim inSrcdst_pre() As String
        Dim inSrcdst_Time_pre_date As String
        Dim ientries As Integer
        Dim ResultSec As Long
        Try
            ' Example: inEvent "a b 1:02:03 c" with delimiter " " and SplitIndex 2 selects
            ' "1:02:03", which gives 3723.
            inSrcdst_pre = Split(inEvent, SplitDelimiter)
            ' A SplitIndex past the last element throws here, and the Catch turns that into 0.
            If inSrcdst_pre(SplitIndex) <> "" Then
                If inSrcdst_pre(SplitIndex).Contains(":") Then
                    Dim timeParts = Split(inSrcdst_pre(SplitIndex), ":")

                    ' CDate accepts only 0-23 for hours. Larger counts are replaced by "00" for
                    ' the date parse and added back as whole hours. Example: "25:10:05" gives 605
                    ' + 25*3600 = 90605.
                    If CInt(timeParts(0)) > 23 Then
                        Dim ihours As Integer
                        ihours = CInt(timeParts(0))

                        timeParts(0) = "00"
                        ' Only the first three colon parts are used. With fewer than three parts,
                        ' the index throws and the Catch returns 0.
                        For ientries = 0 To 2
                            ' inSrcdst_Time_pre_date starts as Nothing, which Visual Basic string
                            ' concatenation treats as "". The loop therefore rebuilds "00:mm:ss"
                            ' from the first three parts.
                            inSrcdst_Time_pre_date = inSrcdst_Time_pre_date & timeParts(ientries)
                            If ientries < 2 Then
                                inSrcdst_Time_pre_date = inSrcdst_Time_pre_date & ":"
                            Else
                                Exit For
                            End If
                        Next
                        ' DateDiff from midnight gives the number of seconds into the day for the
                        ' rebuilt time. For example, "00:10:05" gives 605.
                        ResultSec = DateDiff(DateInterval.Second, CDate("00:00:00"), CDate(inSrcdst_Time_pre_date))
                        Dim isec As Integer = ihours * 60 * 60
                        ResultSec = ResultSec + isec

                    Else
                        ' Hours below 24 go straight through CDate. Example: "12:30:15" gives
                        ' 45015.
                        ResultSec = DateDiff(DateInterval.Second, CDate("00:00:00"), CDate(inSrcdst_pre(SplitIndex)))

                    End If
                    ' An hour count large enough to overflow Integer throws in the multiplication
                    ' or in CInt. It then ends in the Catch and yields 0.
                    Return CInt(ResultSec)
                Else
                    ' A token without a colon returns 0 rather than its value, even a plain number
                    ' such as "3600".
                    Return 0
                End If
            Else
                Return 0
            End If
        Catch ex As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Reads the text after "Duration:" and returns it in seconds. It accepts "1h:02m:03s" and "2d
    ''' 3h:04m:05s". Anything that fails to parse returns 0.
    ''' </summary>
    Public Shared Function getTimeInSecASAVPN(inEvent As String, SplitDelimiter As String) As Integer
        Dim ResultSec As Long
        Dim Helper = ""

        Try
            ' InStr is 1-based, so durationPos is the position of the "D" of the label.
            Dim durationPos = InStr(inEvent, "Duration:")
            If durationPos > 0 Then
                ' The label is 9 characters. Subtracting pos+9 also drops the single space after
                ' the colon. Example: "Duration: 1h:02m:03s, ..." leaves "1h:02m:03s, ...".
                Helper = Right(inEvent, inEvent.Length - (durationPos + 9))
            End If
            ' Without a "Duration:" field the text stays empty, and the method ends up returning
            ' 0.
            Dim inSrcdst_pre() = Split(Helper, SplitDelimiter)
            If inSrcdst_pre.Count > 0 Then
                ' Splitting on a space separates an optional day token from the time token.
                Dim durationTokens = Split(inSrcdst_pre(0), " ")
                ' A single space-separated token means there is no day part.
                If durationTokens.Count = 1 Then
                    If durationTokens(0).Contains(":") Then
                        Dim timeParts = Split(durationTokens(0), ":")
                        ' Example: "25h:10m:05s" takes this branch because 25 is greater than 23.
                        If CInt(timeParts(0).Replace("h", "")) > 23 Then
                            Dim ihours As Integer
                            Dim inSrcdst_Time_pre_date As String = ""
                            ihours = CInt(timeParts(0).Replace("h", ""))

                            timeParts(0) = "00"
                            For ientries = 0 To 2
                                ' For "25h:10m:05s" the parts become "00", "10" and "05", so the
                                ' rebuilt text is "00:10:05", or 605 seconds. Adding 25 * 3600 =
                                ' 90000 gives 90605.
                                inSrcdst_Time_pre_date = inSrcdst_Time_pre_date & timeParts(ientries).Replace("m", "").Replace("s", "")
                                If ientries < 2 Then
                                    inSrcdst_Time_pre_date = inSrcdst_Time_pre_date & ":"
                                Else
                                    Exit For
                                End If
                            Next
                            ResultSec = DateDiff(DateInterval.Second, CDate("00:00:00"), CDate(inSrcdst_Time_pre_date))
                            Dim isec As Integer = ihours * 60 * 60
                            ResultSec = ResultSec + isec

                        Else
                            ' The h, m and s suffixes are stripped before conversion. Example:
                            ' "1h:02m:03s" gives 3600 + 120 + 3 = 3723.
                            Dim ihours As Integer = CInt(timeParts(0).Replace("h", ""))
                            Dim iminutes As Integer = CInt(timeParts(1).Replace("m", ""))
                            Dim iseconds As Integer = CInt(timeParts(2).Replace("s", ""))
                            ' The rebuilt text has no leading zeros, such as "1:2:3", which CDate
                            ' still reads. A minute or second count above 59 makes CDate throw,
                            ' and the method returns 0.
                            ResultSec = DateDiff(DateInterval.Second, CDate("00:00:00"), CDate(CStr(ihours) & ":" & CStr(iminutes) & ":" & CStr(iseconds)))


                        End If
                        ' Each path for a single token returns here or at the Else below. The day
                        ' logic further down therefore runs only for two or more tokens.
                        Return CInt(ResultSec)
                    Else
                        Return 0
                    End If

                End If
                ' With a day part, only the first two space-separated tokens are read: days, then
                ' the time.
                Dim iDays As Integer = 0
                ' The number before "d" counts whole days. Each day is added as 86400 seconds
                ' further down.
                If durationTokens(0).Contains("d") = True Then
                    ' A first token without "d" leaves iDays at 0, and the time must still be the
                    ' second token.
                    iDays = CInt(durationTokens(0).Replace("d", ""))
                End If
                ' The second token must carry the colon-separated time. Otherwise the whole
                ' duration is 0, even when days were found.
                If durationTokens(1).Contains(":") Then
                    Dim timeParts = Split(durationTokens(1), ":")
                    Dim ihours As Integer = CInt(timeParts(0).Replace("h", ""))
                    Dim iminutes As Integer = CInt(timeParts(1).Replace("m", ""))
                    Dim iseconds As Integer = CInt(timeParts(2).Replace("s", ""))
                    ' The day path has no handling for hours above 23. So "2d 25h:00m:00s" makes
                    ' CDate throw, and the method returns 0.
                    ResultSec = DateDiff(DateInterval.Second, CDate("00:00:00"), CDate(CStr(ihours) & ":" & CStr(iminutes) & ":" & CStr(iseconds)))
                Else
                    Return 0
                End If
                ' Example: "2d 3h:04m:05s" gives 2*86400 + 11045 = 183845.
                If iDays > 0 Then
                    ' iDays * 86400 is an Integer product. More than 24855 days overflows it, and
                    ' the Catch returns 0.
                    Return CInt(iDays * 86400 + ResultSec)
                Else
                    Return CInt(ResultSec)
                End If
            Else
                Return 0
            End If
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Removes the bracket characters ( ) [ ] &lt; &gt; and commas that surround user names in log
    ''' text. Null or empty input gives "".
    ''' </summary>
    Public Function CleanUsername(Username As String) As String
        Try
            ' Characters are removed wherever they occur, not only at the ends: "<bob>," becomes
            ' "bob" and "a(b)c" becomes "abc". The order of the Replace calls does not change the
            ' result.
            If Not String.IsNullOrEmpty(Username) Then
                Username = Username.Replace("(", "")
                Username = Username.Replace(")", "")
                Username = Username.Replace("[", "")
                Username = Username.Replace("]", "")
                Username = Username.Replace("<", "")
                Username = Username.Replace(">", "")
                Username = Username.Replace(",", "")
                Return Username
            Else
                Return ""
            End If
        Catch ex As Exception
            ' If a Replace fails, the caller gets the text as it stood at that point.
            Return Username
        End Try
    End Function

    ''' <summary>
    ''' Builds a forensics record for message 701039 from fixed space-separated positions. Any
    ''' missing position or parse error returns Nothing for the whole record.
    ''' </summary>
    Public Function CiscoASA_701039(UtcTime As Long, mIPAddress As String, DeviceType As String, LogNumber As String, Inevent As String) As PelbeVel.DbQueueData
        ' A single Try covers the whole body, and this Catch reports nothing, unlike several of
        ' the 338xxx handlers.
        Try
            Dim dbentry As New PelbeVel.DbQueueData
            Dim pos As Integer
            Dim helpString As String
            ' Tokens are numbered from 0 after a split on single spaces, so token 4 is the fifth
            ' word of the line.
            Dim inEventsplitted() = Split(Inevent, " ")
            ' These four header fields come from the caller's arguments, not from the log line.
            dbentry.UTCTime = UtcTime
            dbentry.Device = mIPAddress
            dbentry.DeviceType = DeviceType
            dbentry.EventTag = LogNumber

            ' Token 4 holds the user name and token 6 holds the source address. Both must stay at
            ' these positions in the message layout.
            dbentry.StatUser = CleanUsername(inEventsplitted(4))
            helpString = inEventsplitted(6)
            helpString = helpString.Replace("<", "")
            helpString = helpString.Replace(">", "")
            dbentry.srcIP = helpString
            ' The destination is the reporting device's own address, not a value taken from the
            ' line.
            dbentry.DstIP = mIPAddress


            ' InStr is 1-based, so pos - 1 characters come before the label.
            pos = InStr(Inevent, "Authentication:")
            If pos > 0 Then
                Dim authenticationText As String = ""

                ' The kept text starts at the "Authentication:" label itself, so Ack includes the
                ' label.
                authenticationText = Right(Inevent, Inevent.Length - (pos - 1))
                ' The first comma after the label ends the authentication text.
                pos = InStr(authenticationText, ",")
                ' A comma must follow the label. Otherwise pos is 0, Left receives -1 and throws,
                ' and the method returns Nothing.
                authenticationText = Left(authenticationText, pos - 1)
                ' Example: "Authentication: X, more" stores "Authentication: X" in Ack.
                dbentry.Ack = authenticationText

            End If
            Dim helpStringVpn As String = ""
            pos = InStr(Inevent, "Session Type:")
            If pos > 0 Then
                ' The label "Session Type:" is 13 characters, and pos+13 also skips the following
                ' space.
                helpStringVpn = Right(Inevent, Inevent.Length - (pos + 13))
                ' The first "." after the value ends it. Example: "Session Type: IKE." leaves
                ' "IKE", which is mapped to "IPsec" below.
                pos = InStr(helpStringVpn, ".")
                ' A "." must end the session type, for the same reason as the comma above.
                helpStringVpn = Left(helpStringVpn, pos - 1)
            End If
            ' SSL and WebVPN both become SSLVPN, and IPsecOverNAT and IKE both become IPsec. Any
            ' other value is stored unchanged, and an absent field stores "".
            Select Case helpStringVpn
                Case "SSL"
                    helpStringVpn = "SSLVPN"
                Case "WebVPN"
                    helpStringVpn = "SSLVPN"
                Case "IPsecOverNAT"
                    helpStringVpn = "IPsec"
                Case "IKE"
                    helpStringVpn = "IPsec"
            End Select
            ' Protocol gets the mapped session type, or "" when the line has no "Session Type:"
            ' field.
            dbentry.Protocol = helpStringVpn
            ' This record gets no EventMessage, while every 338xxx handler stores the raw line
            ' there.
            dbentry.CreateSrcDstForensics = True
            Return dbentry

        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' The 3380xx blacklist handlers read fixed positions after a split on single spaces. Token 5
    ''' is the protocol and 9 is the source. Token 12 is the destination, 19 the site, 21 the threat
    ''' level and 23 the category. An extra or missing space shifts every position.
    ''' </summary>
    Public Function CiscoASA_338001(UtcTime As Long, mIPAddress As String, DeviceType As String, LogNumber As String, Inevent As String) As PelbeVel.DbQueueData
        ' dbentry is created outside the Try so that the Finally block can reach it.
        Dim dbentry As New PelbeVel.DbQueueData
        Dim srcadropt() As String
        Dim dstadropt() As String
        Dim inEventsplitted() As String

        Try

            ' Tokens are indexed from 0, so token 9 is the tenth word of the line.
            inEventsplitted = Split(Inevent, " ")
            dbentry.UTCTime = UtcTime
            ' StatStartTime takes the same value as UTCTime.
            dbentry.StatStartTime = UtcTime
            dbentry.Device = mIPAddress
            dbentry.DeviceType = DeviceType
            dbentry.EventTag = LogNumber
            ' The whole raw line is kept in EventMessage alongside the parsed fields.
            dbentry.EventMessage = Inevent

            ' If getIPandPort returns Nothing, indexing it throws. A non-numeric port makes CInt
            ' throw. Either way the Catch returns Nothing, so no half-filled record is returned.
            srcadropt = CType(getIPandPort(inEventsplitted(9)), String())
            dbentry.StatSrcIP = srcadropt(0)
            dbentry.StatsrcPort = CInt(srcadropt(1))
            dstadropt = CType(getIPandPort(inEventsplitted(12)), String())
            dbentry.StatDstIP = dstadropt(0)
            dbentry.StatDstPort = CInt(dstadropt(1))
            dbentry.StatProtocol = inEventsplitted(5)
            ' Category is copied exactly as it appears in the token, with no character removed.
            dbentry.Category = inEventsplitted(23)
            ' Commas are stripped from the site and threat level.
            dbentry.Site = inEventsplitted(19).Replace(",", "")
            dbentry.ThreatLevel = inEventsplitted(21).Replace(",", "")
            ' SiteType is a fixed literal for each handler. Every handler from 338001 to 338008
            ' writes "Blacklisted".
            dbentry.SiteType = "Blacklisted"
            ' This variant fills the Stat* fields and StatStartTime and flags the statistics path.
            ' Other handlers fill srcIP/DstIP and flag forensics instead.
            dbentry.CreateSrcDstStatistics = True
            Return dbentry
        Catch ex As Exception
            Return Nothing
        Finally
            ' Return has already taken the reference before Finally runs. Clearing dbentry here
            ' does not affect the caller's object.
            dbentry = Nothing
            srcadropt = Nothing
            dstadropt = Nothing
            inEventsplitted = Nothing
        End Try
    End Function
    ''' <summary>
    ''' This body matches 338001 assignment for assignment. The message number reaches the record
    ''' only through the LogNumber argument supplied by the caller.
    ''' </summary>
    Public Function CiscoASA_338002(UtcTime As Long, mIPAddress As String, DeviceType As String, LogNumber As String, Inevent As String) As PelbeVel.DbQueueData
        Dim dbentry As New PelbeVel.DbQueueData
        Dim srcadropt() As String
        Dim dstadropt() As String
        Dim inEventsplitted() As String

        Try

            inEventsplitted = Split(Inevent, " ")
            dbentry.UTCTime = UtcTime
            dbentry.StatStartTime = UtcTime
            dbentry.Device = mIPAddress
            dbentry.DeviceType = DeviceType
            dbentry.EventTag = LogNumber
            dbentry.EventMessage = Inevent

            ' The source and destination tokens are read at the same positions 9 and 12 as in
            ' 338001.
            srcadropt = CType(getIPandPort(inEventsplitted(9)), String())
            dbentry.StatSrcIP = srcadropt(0)
            dbentry.StatsrcPort = CInt(srcadropt(1))
            dstadropt = CType(getIPandPort(inEventsplitted(12)), String())
            dbentry.StatDstIP = dstadropt(0)
            dbentry.StatDstPort = CInt(dstadropt(1))
            dbentry.StatProtocol = inEventsplitted(5)
            dbentry.Category = inEventsplitted(23)
            dbentry.Site = inEventsplitted(19).Replace(",", "")
            dbentry.ThreatLevel = inEventsplitted(21).Replace(",", "")
            dbentry.SiteType = "Blacklisted"
            dbentry.CreateSrcDstStatistics = True
            Return dbentry
        Catch ex As Exception
            ' A parse failure returns Nothing without any report, as in 338001.
            Return Nothing
        Finally
            dbentry = Nothing
            srcadropt = Nothing
            dstadropt = Nothing
            inEventsplitted = Nothing
        End Try
    End Function
    ''' <summary>
    ''' The body is the same as in 338001 and 338002. Only the caller decides which message number
    ''' it is used for.
    ''' </summary>
    Public Function CiscoASA_338003(UtcTime As Long, mIPAddress As String, DeviceType As String, LogNumber As String, Inevent As String) As PelbeVel.DbQueueData
        Dim dbentry As New PelbeVel.DbQueueData
        Dim srcadropt() As String
        Dim dstadropt() As String
        Dim inEventsplitted() As String

        Try

            inEventsplitted = Split(Inevent, " ")
            dbentry.UTCTime = UtcTime
            dbentry.StatStartTime = UtcTime
            dbentry.Device = mIPAddress
            dbentry.DeviceType = DeviceType
            dbentry.EventTag = LogNumber
            dbentry.EventMessage = Inevent

            srcadropt = CType(getIPandPort(inEventsplitted(9)), String())
            dbentry.StatSrcIP = srcadropt(0)
            dbentry.StatsrcPort = CInt(srcadropt(1))
            dstadropt = CType(getIPandPort(inEventsplitted(12)), String())
            dbentry.StatDstIP = dstadropt(0)
            dbentry.StatDstPort = CInt(dstadropt(1))
            dbentry.StatProtocol = inEventsplitted(5)
            dbentry.Category = inEventsplitted(23)
            dbentry.Site = inEventsplitted(19).Replace(",", "")
            dbentry.ThreatLevel = inEventsplitted(21).Replace(",", "")
            dbentry.SiteType = "Blacklisted"
            ' The statistics flag is set here, as in 338001 and 338002.
            dbentry.CreateSrcDstStatistics = True
            Return dbentry
        Catch ex As Exception
            Return Nothing
        Finally
            dbentry = Nothing
            srcadropt = Nothing
            dstadropt = Nothing
            inEventsplitted = Nothing
        End Try
    End Function
    ''' <summary>
    ''' The body is the same as in 338001 to 338003, including the statistics flag and the silent
    ''' Nothing on failure.
    ''' </summary>
    Public Function CiscoASA_338004(UtcTime As Long, mIPAddress As String, DeviceType As String, LogNumber As String, Inevent As String) As PelbeVel.DbQueueData
        Dim dbentry As New PelbeVel.DbQueueData
        Dim srcadropt() As String
        Dim dstadropt() As String
        Dim inEventsplitted() As String

        Try

            inEventsplitted = Split(Inevent, " ")
            dbentry.UTCTime = UtcTime
            dbentry.StatStartTime = UtcTime
            dbentry.Device = mIPAddress
            dbentry.DeviceType = DeviceType
            dbentry.EventTag = LogNumber
            dbentry.EventMessage = Inevent

            srcadropt = CType(getIPandPort(inEventsplitted(9)), String())
            dbentry.StatSrcIP = srcadropt(0)
            dbentry.StatsrcPort = CInt(srcadropt(1))
            dstadropt = CType(getIPandPort(inEventsplitted(12)), String())
            dbentry.StatDstIP = dstadropt(0)
            dbentry.StatDstPort = CInt(dstadropt(1))
            dbentry.StatProtocol = inEventsplitted(5)
            dbentry.Category = inEventsplitted(23)
            dbentry.Site = inEventsplitted(19).Replace(",", "")
            dbentry.ThreatLevel = inEventsplitted(21).Replace(",", "")
            dbentry.SiteType = "Blacklisted"
            dbentry.CreateSrcDstStatistics = True
            Return dbentry
        Catch ex As Exception
            ' Nothing is returned without any report.
            Return Nothing
        Finally
            dbentry = Nothing
            srcadropt = Nothing
            dstadropt = Nothing
            inEventsplitted = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Messages 338005 to 338008 use the same token positions as 338001 to 338004. They write the
    ''' plain srcIP/DstIP/Protocol fields and set CreateSrcDstForensics, and they have no
    ''' StatStartTime.
    ''' </summary>
    Public Function CiscoASA_338005(UtcTime As Long, mIPAddress As String, DeviceType As String, LogNumber As String, Inevent As String) As PelbeVel.DbQueueData
        Dim dbentry As New PelbeVel.DbQueueData
        Dim srcadropt() As String
        Dim dstadropt() As String
        Dim inEventsplitted() As String

        Try

            inEventsplitted = Split(Inevent, " ")
            dbentry.UTCTime = UtcTime
            ' No StatStartTime is set in 338005 to 338008.
            dbentry.Device = mIPAddress
            dbentry.DeviceType = DeviceType
            dbentry.EventTag = LogNumber
            dbentry.EventMessage = Inevent

            srcadropt = CType(getIPandPort(inEventsplitted(9)), String())
            ' The address and port go to srcIP, srcPort, DstIP and DstPort, not to the Stat
            ' fields.
            dbentry.srcIP = srcadropt(0)
            dbentry.srcPort = CInt(srcadropt(1))
            dstadropt = CType(getIPandPort(inEventsplitted(12)), String())
            dbentry.DstIP = dstadropt(0)
            dbentry.DstPort = CInt(dstadropt(1))
            dbentry.Protocol = inEventsplitted(5)
            dbentry.Category = inEventsplitted(23)
            dbentry.Site = inEventsplitted(19).Replace(",", "")
            dbentry.ThreatLevel = inEventsplitted(21).Replace(",", "")
            dbentry.SiteType = "Blacklisted"
            ' Only the forensics flag is set. CreateSrcDstStatistics is not assigned in this
            ' handler.
            dbentry.CreateSrcDstForensics = True
            Return dbentry
        Catch ex As Exception
            ' 338005, 338007 and the 3381xx and 3382xx handlers report the exception text before
            ' returning Nothing. 338001 to 338004, 338006 and 338008 return Nothing without
            ' reporting.
            ServerDBlog.SendErrorMessage("PutEventData - Cisco ASA 338005 ", ex.Message)
            Return Nothing
        Finally
            dbentry = Nothing
            srcadropt = Nothing
            dstadropt = Nothing
            inEventsplitted = Nothing
        End Try
    End Function
    ''' <summary>
    ''' This body is the same as 338005, except that its Catch sends no error report.
    ''' </summary>
    Public Function CiscoASA_338006(UtcTime As Long, mIPAddress As String, DeviceType As String, LogNumber As String, Inevent As String) As PelbeVel.DbQueueData
        Dim dbentry As New PelbeVel.DbQueueData
        Dim srcadropt() As String
        Dim dstadropt() As String
        Dim inEventsplitted() As String

        Try

            inEventsplitted = Split(Inevent, " ")
            dbentry.UTCTime = UtcTime
            dbentry.Device = mIPAddress
            dbentry.DeviceType = DeviceType
            dbentry.EventTag = LogNumber
            dbentry.EventMessage = Inevent

            srcadropt = CType(getIPandPort(inEventsplitted(9)), String())
            dbentry.srcIP = srcadropt(0)
            dbentry.srcPort = CInt(srcadropt(1))
            dstadropt = CType(getIPandPort(inEventsplitted(12)), String())
            dbentry.DstIP = dstadropt(0)
            dbentry.DstPort = CInt(dstadropt(1))
            dbentry.Protocol = inEventsplitted(5)
            dbentry.Category = inEventsplitted(23)
            dbentry.Site = inEventsplitted(19).Replace(",", "")
            dbentry.ThreatLevel = inEventsplitted(21).Replace(",", "")
            dbentry.SiteType = "Blacklisted"
            dbentry.CreateSrcDstForensics = True
            Return dbentry
        Catch ex As Exception
            ' A failure returns Nothing with no report.
            Return Nothing
        Finally
            dbentry = Nothing
            srcadropt = Nothing
            dstadropt = Nothing
            inEventsplitted = Nothing
        End Try
    End Function
    ''' <summary>
    ''' This body is the same as 338005, including the error report in the Catch.
    ''' </summary>
    Public Function CiscoASA_338007(UtcTime As Long, mIPAddress As String, DeviceType As String, LogNumber As String, Inevent As String) As PelbeVel.DbQueueData
        Dim dbentry As New PelbeVel.DbQueueData
        Dim srcadropt() As String
        Dim dstadropt() As String
        Dim inEventsplitted() As String

        Try

            inEventsplitted = Split(Inevent, " ")
            dbentry.UTCTime = UtcTime
            dbentry.Device = mIPAddress
            dbentry.DeviceType = DeviceType
            dbentry.EventTag = LogNumber
            dbentry.EventMessage = Inevent

            srcadropt = CType(getIPandPort(inEventsplitted(9)), String())
            dbentry.srcIP = srcadropt(0)
            dbentry.srcPort = CInt(srcadropt(1))
            dstadropt = CType(getIPandPort(inEventsplitted(12)), String())
            dbentry.DstIP = dstadropt(0)
            dbentry.DstPort = CInt(dstadropt(1))
            dbentry.Protocol = inEventsplitted(5)
            dbentry.Category = inEventsplitted(23)
            dbentry.Site = inEventsplitted(19).Replace(",", "")
            dbentry.ThreatLevel = inEventsplitted(21).Replace(",", "")
            dbentry.SiteType = "Blacklisted"
            dbentry.CreateSrcDstForensics = True
            Return dbentry
        Catch ex As Exception
            ' The report text names 338007, so log entries show which handler failed.
            ServerDBlog.SendErrorMessage("PutEventData - Cisco ASA 338007 ", ex.Message)
            Return Nothing
        Finally
            dbentry = Nothing
            srcadropt = Nothing
            dstadropt = Nothing
            inEventsplitted = Nothing
        End Try
    End Function
    ''' <summary>
    ''' This body is the same as 338006: forensics fields and no error report.
    ''' </summary>
    Public Function CiscoASA_338008(UtcTime As Long, mIPAddress As String, DeviceType As String, LogNumber As String, Inevent As String) As PelbeVel.DbQueueData
        Dim dbentry As New PelbeVel.DbQueueData
        Dim srcadropt() As String
        Dim dstadropt() As String
        Dim inEventsplitted() As String

        Try

            inEventsplitted = Split(Inevent, " ")
            dbentry.UTCTime = UtcTime
            dbentry.Device = mIPAddress
            dbentry.DeviceType = DeviceType
            dbentry.EventTag = LogNumber
            dbentry.EventMessage = Inevent

            srcadropt = CType(getIPandPort(inEventsplitted(9)), String())
            dbentry.srcIP = srcadropt(0)
            dbentry.srcPort = CInt(srcadropt(1))
            dstadropt = CType(getIPandPort(inEventsplitted(12)), String())
            dbentry.DstIP = dstadropt(0)
            dbentry.DstPort = CInt(dstadropt(1))
            dbentry.Protocol = inEventsplitted(5)
            dbentry.Category = inEventsplitted(23)
            dbentry.Site = inEventsplitted(19).Replace(",", "")
            dbentry.ThreatLevel = inEventsplitted(21).Replace(",", "")
            dbentry.SiteType = "Blacklisted"
            dbentry.CreateSrcDstForensics = True
            Return dbentry
        Catch ex As Exception
            ' A failure returns Nothing with no report.
            Return Nothing
        Finally
            dbentry = Nothing
            srcadropt = Nothing
            dstadropt = Nothing
            inEventsplitted = Nothing
        End Try
    End Function
    ''' <summary>
    ''' The whitelist handlers 338101 to 338103 read no category or threat level, so tokens 21 and
    ''' 23 need not exist for them. 338104 does read both.
    ''' </summary>
    Public Function CiscoASA_338101(UtcTime As Long, mIPAddress As String, DeviceType As String, LogNumber As String, Inevent As String) As PelbeVel.DbQueueData
        Dim dbentry As New PelbeVel.DbQueueData
        Dim srcadropt() As String
        Dim dstadropt() As String
        Dim inEventsplitted() As String

        Try

            inEventsplitted = Split(Inevent, " ")
            dbentry.UTCTime = UtcTime
            dbentry.StatStartTime = UtcTime
            dbentry.Device = mIPAddress
            dbentry.DeviceType = DeviceType
            dbentry.EventTag = LogNumber
            dbentry.EventMessage = Inevent

            srcadropt = CType(getIPandPort(inEventsplitted(9)), String())
            dbentry.StatSrcIP = srcadropt(0)
            dbentry.StatsrcPort = CInt(srcadropt(1))
            dstadropt = CType(getIPandPort(inEventsplitted(12)), String())
            dbentry.StatDstIP = dstadropt(0)
            dbentry.StatDstPort = CInt(dstadropt(1))
            dbentry.StatProtocol = inEventsplitted(5)
            ' Site is the highest token read here (index 19), so a line of 20 tokens is enough for
            ' this handler.
            dbentry.Site = inEventsplitted(19).Replace(",", "")
            ' "Whitelisted" is paired with the statistics flag in 338101 to 338104.
            dbentry.SiteType = "Whitelisted"
            dbentry.CreateSrcDstStatistics = True
            Return dbentry
        Catch ex As Exception
            ' The report text names the message number of this handler.
            ServerDBlog.SendErrorMessage("PutEventData - Cisco ASA 338101 ", ex.Message)
            Return Nothing
        Finally
            dbentry = Nothing
            srcadropt = Nothing
            dstadropt = Nothing
            inEventsplitted = Nothing
        End Try
    End Function
    ''' <summary>
    ''' This body is the same as 338101: Stat fields, Site only, Whitelisted, statistics flag and an
    ''' error report.
    ''' </summary>
    Public Function CiscoASA_338102(UtcTime As Long, mIPAddress As String, DeviceType As String, LogNumber As String, Inevent As String) As PelbeVel.DbQueueData
        Dim dbentry As New PelbeVel.DbQueueData
        Dim srcadropt() As String
        Dim dstadropt() As String
        Dim inEventsplitted() As String

        Try
            inEventsplitted = Split(Inevent, " ")
            dbentry.UTCTime = UtcTime
            dbentry.StatStartTime = UtcTime
            dbentry.Device = mIPAddress
            dbentry.DeviceType = DeviceType
            dbentry.EventTag = LogNumber
            dbentry.EventMessage = Inevent

            srcadropt = CType(getIPandPort(inEventsplitted(9)), String())
            dbentry.StatSrcIP = srcadropt(0)
            dbentry.StatsrcPort = CInt(srcadropt(1))
            dstadropt = CType(getIPandPort(inEventsplitted(12)), String())
            dbentry.StatDstIP = dstadropt(0)
            dbentry.StatDstPort = CInt(dstadropt(1))
            dbentry.StatProtocol = inEventsplitted(5)
            dbentry.Site = inEventsplitted(19).Replace(",", "")
            dbentry.SiteType = "Whitelisted"
            dbentry.CreateSrcDstStatistics = True
            Return dbentry
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("PutEventData - Cisco ASA 338102 ", ex.Message)
            Return Nothing
        Finally
            dbentry = Nothing
            srcadropt = Nothing
            dstadropt = Nothing
            inEventsplitted = Nothing
        End Try
    End Function
    ''' <summary>
    ''' This body is the same as 338101 and 338102.
    ''' </summary>
    Public Function CiscoASA_338103(UtcTime As Long, mIPAddress As String, DeviceType As String, LogNumber As String, Inevent As String) As PelbeVel.DbQueueData
        Dim dbentry As New PelbeVel.DbQueueData
        Dim srcadropt() As String
        Dim dstadropt() As String
        Dim inEventsplitted() As String

        Try
            inEventsplitted = Split(Inevent, " ")
            dbentry.UTCTime = UtcTime
            dbentry.StatStartTime = UtcTime
            dbentry.Device = mIPAddress
            dbentry.DeviceType = DeviceType
            dbentry.EventTag = LogNumber
            dbentry.EventMessage = Inevent

            srcadropt = CType(getIPandPort(inEventsplitted(9)), String())
            dbentry.StatSrcIP = srcadropt(0)
            dbentry.StatsrcPort = CInt(srcadropt(1))
            dstadropt = CType(getIPandPort(inEventsplitted(12)), String())
            dbentry.StatDstIP = dstadropt(0)
            dbentry.StatDstPort = CInt(dstadropt(1))
            dbentry.StatProtocol = inEventsplitted(5)
            dbentry.Site = inEventsplitted(19).Replace(",", "")
            dbentry.SiteType = "Whitelisted"
            dbentry.CreateSrcDstStatistics = True
            Return dbentry
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("PutEventData - Cisco ASA 338103 ", ex.Message)
            Return Nothing
        Finally
            dbentry = Nothing
            srcadropt = Nothing
            dstadropt = Nothing
            inEventsplitted = Nothing
        End Try
    End Function
    Public Function CiscoASA_338104(UtcTime As Long, mIPAddress As String, DeviceType As String, LogNumber As String, Inevent As String) As PelbeVel.DbQueueData
        Dim dbentry As New PelbeVel.DbQueueData
        Dim srcadropt() As String
        Dim dstadropt() As String
        Dim inEventsplitted() As String

        Try
            inEventsplitted = Split(Inevent, " ")
            dbentry.UTCTime = UtcTime
            dbentry.StatStartTime = UtcTime
            dbentry.Device = mIPAddress
            dbentry.DeviceType = DeviceType
            dbentry.EventTag = LogNumber
            dbentry.EventMessage = Inevent

            srcadropt = CType(getIPandPort(inEventsplitted(9)), String())
            dbentry.StatSrcIP = srcadropt(0)
            dbentry.StatsrcPort = CInt(srcadropt(1))
            dstadropt = CType(getIPandPort(inEventsplitted(12)), String())
            dbentry.StatDstIP = dstadropt(0)
            dbentry.StatDstPort = CInt(dstadropt(1))
            dbentry.StatProtocol = inEventsplitted(5)
            ' This whitelist handler also reads tokens 21 and 23, so like the blacklist handlers
            ' it needs at least 24 tokens.
            dbentry.Category = inEventsplitted(23)
            dbentry.Site = inEventsplitted(19).Replace(",", "")
            dbentry.ThreatLevel = inEventsplitted(21).Replace(",", "")
            dbentry.SiteType = "Whitelisted"
            dbentry.CreateSrcDstStatistics = True
            Return dbentry
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("PutEventData - Cisco ASA 338104 ", ex.Message)
            Return Nothing
        Finally
            dbentry = Nothing
            srcadropt = Nothing
            dstadropt = Nothing
            inEventsplitted = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Messages 338201 and 338202 are greylisted and fill the statistics fields.
    ''' </summary>
    Public Function CiscoASA_338201(UtcTime As Long, mIPAddress As String, DeviceType As String, LogNumber As String, Inevent As String) As PelbeVel.DbQueueData
        Dim dbentry As New PelbeVel.DbQueueData
        Dim srcadropt() As String
        Dim dstadropt() As String
        Dim inEventsplitted() As String

        Try
            inEventsplitted = Split(Inevent, " ")
            dbentry.UTCTime = UtcTime
            dbentry.StatStartTime = UtcTime
            dbentry.Device = mIPAddress
            dbentry.DeviceType = DeviceType
            dbentry.EventTag = LogNumber
            dbentry.EventMessage = Inevent

            srcadropt = CType(getIPandPort(inEventsplitted(9)), String())
            dbentry.StatSrcIP = srcadropt(0)
            dbentry.StatsrcPort = CInt(srcadropt(1))
            dstadropt = CType(getIPandPort(inEventsplitted(12)), String())
            dbentry.StatDstIP = dstadropt(0)
            dbentry.StatDstPort = CInt(dstadropt(1))
            dbentry.StatProtocol = inEventsplitted(5)
            dbentry.Category = inEventsplitted(23)
            dbentry.Site = inEventsplitted(19).Replace(",", "")
            dbentry.ThreatLevel = inEventsplitted(21).Replace(",", "")
            ' "Greylisted" here goes with the statistics flag and the Stat address fields.
            dbentry.SiteType = "Greylisted"
            dbentry.CreateSrcDstStatistics = True
            Return dbentry
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("PutEventData - Cisco ASA 338201 ", ex.Message)
            Return Nothing
        Finally
            dbentry = Nothing
            srcadropt = Nothing
            dstadropt = Nothing
            inEventsplitted = Nothing
        End Try
    End Function
    ''' <summary>
    ''' This body is the same as 338201, including the error report.
    ''' </summary>
    Public Function CiscoASA_338202(UtcTime As Long, mIPAddress As String, DeviceType As String, LogNumber As String, Inevent As String) As PelbeVel.DbQueueData
        Dim dbentry As New PelbeVel.DbQueueData
        Dim srcadropt() As String
        Dim dstadropt() As String
        Dim inEventsplitted() As String

        Try
            inEventsplitted = Split(Inevent, " ")
            dbentry.UTCTime = UtcTime
            dbentry.StatStartTime = UtcTime
            dbentry.Device = mIPAddress
            dbentry.DeviceType = DeviceType
            dbentry.EventTag = LogNumber
            dbentry.EventMessage = Inevent

            srcadropt = CType(getIPandPort(inEventsplitted(9)), String())
            dbentry.StatSrcIP = srcadropt(0)
            dbentry.StatsrcPort = CInt(srcadropt(1))
            dstadropt = CType(getIPandPort(inEventsplitted(12)), String())
            dbentry.StatDstIP = dstadropt(0)
            dbentry.StatDstPort = CInt(dstadropt(1))
            dbentry.StatProtocol = inEventsplitted(5)
            dbentry.Category = inEventsplitted(23)
            dbentry.Site = inEventsplitted(19).Replace(",", "")
            dbentry.ThreatLevel = inEventsplitted(21).Replace(",", "")
            dbentry.SiteType = "Greylisted"
            dbentry.CreateSrcDstStatistics = True
            Return dbentry
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("PutEventData - Cisco ASA 338202 ", ex.Message)
            Return Nothing
        Finally
            dbentry = Nothing
            srcadropt = Nothing
            dstadropt = Nothing
            inEventsplitted = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Messages 338203 and 338204 are greylisted but flag the forensics path. They still set
    ''' StatStartTime along with the plain address fields.
    ''' </summary>
    Public Function CiscoASA_338203(UtcTime As Long, mIPAddress As String, DeviceType As String, LogNumber As String, Inevent As String) As PelbeVel.DbQueueData
        Dim dbentry As New PelbeVel.DbQueueData
        Dim srcadropt() As String
        Dim dstadropt() As String
        Dim inEventsplitted() As String

        Try
            inEventsplitted = Split(Inevent, " ")
            dbentry.UTCTime = UtcTime
            ' StatStartTime is set even though the address fields written are the plain forensics
            ' ones.
            dbentry.StatStartTime = UtcTime
            dbentry.Device = mIPAddress
            dbentry.DeviceType = DeviceType
            dbentry.EventTag = LogNumber
            dbentry.EventMessage = Inevent

            srcadropt = CType(getIPandPort(inEventsplitted(9)), String())
            ' The plain srcIP/srcPort/DstIP/DstPort fields are filled here, as in 338005 to
            ' 338008.
            dbentry.srcIP = srcadropt(0)
            dbentry.srcPort = CInt(srcadropt(1))
            dstadropt = CType(getIPandPort(inEventsplitted(12)), String())
            dbentry.DstIP = dstadropt(0)
            dbentry.DstPort = CInt(dstadropt(1))
            dbentry.Protocol = inEventsplitted(5)
            dbentry.Category = inEventsplitted(23)
            dbentry.Site = inEventsplitted(19).Replace(",", "")
            dbentry.ThreatLevel = inEventsplitted(21).Replace(",", "")
            dbentry.SiteType = "Greylisted"
            dbentry.CreateSrcDstForensics = True
            Return dbentry
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("PutEventData - Cisco ASA 338203 ", ex.Message)
            Return Nothing
        Finally
            dbentry = Nothing
            srcadropt = Nothing
            dstadropt = Nothing
            inEventsplitted = Nothing
        End Try
    End Function
    ''' <summary>
    ''' This body is the same as 338203: Greylisted, forensics flag and StatStartTime.
    ''' </summary>
    Public Function CiscoASA_338204(UtcTime As Long, mIPAddress As String, DeviceType As String, LogNumber As String, Inevent As String) As PelbeVel.DbQueueData
        Dim dbentry As New PelbeVel.DbQueueData
        Dim srcadropt() As String
        Dim dstadropt() As String
        Dim inEventsplitted() As String

        Try
            inEventsplitted = Split(Inevent, " ")
            dbentry.UTCTime = UtcTime
            dbentry.StatStartTime = UtcTime
            dbentry.Device = mIPAddress
            dbentry.DeviceType = DeviceType
            dbentry.EventTag = LogNumber
            dbentry.EventMessage = Inevent

            srcadropt = CType(getIPandPort(inEventsplitted(9)), String())
            dbentry.srcIP = srcadropt(0)
            dbentry.srcPort = CInt(srcadropt(1))
            dstadropt = CType(getIPandPort(inEventsplitted(12)), String())
            dbentry.DstIP = dstadropt(0)
            dbentry.DstPort = CInt(dstadropt(1))
            dbentry.Protocol = inEventsplitted(5)
            dbentry.Category = inEventsplitted(23)
            dbentry.Site = inEventsplitted(19).Replace(",", "")
            dbentry.ThreatLevel = inEventsplitted(21).Replace(",", "")
            dbentry.SiteType = "Greylisted"
            dbentry.CreateSrcDstForensics = True
            Return dbentry
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("PutEventData - Cisco ASA 338204 ", ex.Message)
            Return Nothing
        Finally
            dbentry = Nothing
            srcadropt = Nothing
            dstadropt = Nothing
            inEventsplitted = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Maps a service name from log text to its port number. The name is matched exactly as
    ''' written.
    ''' </summary>
    Public Shared Function getPortNrFromPortDesc(portDesc As String) As Integer


        ' The Catch is empty, so a failure inside the Select also ends with 0.
        Try
            ' An unlisted name matches no Case, so the function ends without Return and yields 0,
            ' the Integer default.
            Select Case portDesc
                Case "bgp"
                    Return 179
                ' Some names share a port: biff and exec are both 512, cmd and syslog are both
                ' 514, and login and who are both 513. The mapping cannot be reversed uniquely.
                Case "biff"
                    Return 512
                Case "bootpc"
                    Return 68
                Case "bootps"
                    Return 67
                Case "chargen"
                    Return 19
                Case "cmd"
                    Return 514
                Case "daytime"
                    Return 13
                Case "discard"
                    Return 9
                Case "domain"
                    Return 53
                Case "dnsix"
                    Return 195
                Case "echo"
                    Return 7
                Case "exec"
                    Return 512
                Case "finger"
                    Return 79
                Case "ftp"
                    Return 21
                ' "ftp-data" and "ftp" are separate names, and each must match in full. A name
                ' with a trailing space or comma matches nothing and gives 0.
                Case "ftp-data"
                    Return 20
                Case "gopher"
                    Return 70
                Case "hostname"
                    Return 101
                Case "nameserver"
                    Return 42
                Case "ident"
                    Return 113
                Case "irc"
                    Return 194
                Case "isakmp"
                    Return 500
                Case "klogin"
                    Return 543
                Case "kshell"
                    Return 544
                Case "lpd"
                    Return 515
                Case "login"
                    Return 513
                ' Hyphenated names such as "mobile-ip" and "pim-auto-rp" must keep their hyphens
                ' to match.
                Case "mobile-ip"
                    Return 434
                Case "netbios-ns"
                    Return 137
                Case "netbios-dgm"
                    Return 138
                Case "nntp"
                    Return 119
                Case "ntp"
                    Return 123
                Case "pim-auto-rp"
                    Return 496
                Case "pop2"
                    Return 109
                Case "pop3"
                    Return 110
                Case "pptp"
                    Return 1723
                Case "radius"
                    Return 1645
                Case "rip"
                    Return 520
                Case "smtp"
                    Return 25
                Case "snmp"
                    Return 161
                Case "snmptrap"
                    Return 162
                Case "sqlnet"
                    Return 1521
                Case "sunrpc"
                    Return 111
                Case "syslog"
                    Return 514
                Case "tacacs"
                    Return 49
                Case "talk"
                    Return 517
                Case "telnet"
                    Return 23
                Case "tftp"
                    Return 69
                Case "time"
                    Return 37
                Case "uucp"
                    Return 540
                Case "who"
                    Return 513
                Case "whois"
                    Return 43
                Case "www"
                    Return 80
                Case "xdmcp"
                    ' This is the last listed name. Anything after it in the alphabet is unlisted
                    ' and yields 0.
                    Return 177
            End Select
        Catch ex As Exception

        End Try
    End Function
End Class
