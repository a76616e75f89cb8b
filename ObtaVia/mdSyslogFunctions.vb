' Parses raw syslog event text: it reads the leading "<n>" priority prefix, splits it into
' facility and severity, strips it, and maps numeric facility and severity codes to short text
' labels. Other helpers pull a message type out of device-specific formats, mostly by scanning
' space-separated tokens for one containing "%". The functions share no state, so they can be
' called in any order. Most of them catch every exception and return Nothing, so callers should
' test for Nothing rather than rely on exceptions.
Imports MySql.Data.MySqlClient
Imports NSSnmpInfo
Imports PelbeVel
Imports System.Net
Imports FGDBLogging
Imports System.Linq

Module mdSyslogMessageFunctions
    ''' <summary>
    ''' Returns "facility severity" joined by a space. The "&lt;" must be the first character and
    ''' the "&gt;" must be at position 5 or less, which allows at most three digits. For example,
    ''' "&lt;34&gt;..." gives mpos 4, the digits "34", facility 34/8 = 4 and severity 34 - 32 = 2,
    ''' so the result is "4 2".
    ''' </summary>
    Public Function getPri(ByVal inEvent As String) As String
        Try
            Dim npos, mpos As Integer
            Dim strEventPri As String = ""
            Dim intFac, intPri As Integer
            npos = InStr(inEvent, "<")

            If npos = 1 Then
                mpos = InStr(inEvent, ">")

                ' If there is no ">" at all, mpos is 0 and passes this test, but the negative
                ' length given to Left throws, so the Catch returns Nothing.
                If mpos < 6 Then
                    strEventPri = Left(inEvent, mpos - 1)
                    strEventPri = Right(strEventPri, Len(strEventPri) - 1)

                    ' Comparing the text to 0 converts it implicitly, so non-numeric digits such
                    ' as "<ab>" throw and the Catch returns Nothing.
                    If strEventPri = 0 Then
                        intFac = 0
                        intPri = 0
                    Else

                        ' Int truncates the division, which gives PRI \ 8; the next line keeps the
                        ' remainder as the severity.
                        intFac = Int(strEventPri / 8)
                        intPri = CInt(strEventPri) - (intFac * 8)

                    End If

                    getPri = intFac & " " & intPri
                    Exit Function

                End If
            End If
            getPri = Nothing
        Catch ex As Exception
            getPri = Nothing
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Strips the "&lt;n&gt;" prefix, including the "&gt;". For "&lt;34&gt;Oct 1 ..." mpos is 4, so
    ''' four characters are removed from index 0 and "Oct 1 ..." is left. Without a leading "&lt;",
    ''' or with "&gt;" past position 5, it returns Nothing.
    ''' </summary>
    Public Function removePriFac(ByVal inevent As String) As String
        Dim npos, mpos As Integer
        npos = InStr(inevent, "<")

        If npos = 1 Then
            mpos = InStr(inevent, ">")

            If mpos < 6 Then
                removePriFac = inevent.Remove(npos - 1, mpos)
                Exit Function
            End If
        End If
        removePriFac = Nothing
    End Function

    ''' <summary>
    ''' Same bracket checks as getPri, but it returns the digits unsplit, so "&lt;34&gt;" gives
    ''' "34".
    ''' </summary>
    Public Function getPriFac(ByVal inevent As String) As String
        Dim npos, mpos As Integer
        Dim strEventPri As String

        npos = InStr(inevent, "<")

        If npos = 1 Then
            mpos = InStr(inevent, ">")

            If mpos < 6 Then
                strEventPri = Left(inevent, mpos - 1)
                strEventPri = Right(strEventPri, Len(strEventPri) - 1)
                getPriFac = strEventPri
                Exit Function
            End If
        End If
        getPriFac = Nothing
    End Function

    ''' <summary>
    ''' Builds a "Facility.Severity" label; note that the arguments come severity first. Facility 4
    ''' with severity 2 gives "Auth.Crit". A code outside the listed cases leaves that half Nothing,
    ''' which concatenates as empty text, so facility 30 with severity 2 gives ".Crit".
    ''' </summary>
    Public Function getKiwiPRI(ByVal Severity As Integer, ByVal Facility As Integer) As String
        Try
            Dim strSeverity As String = Nothing
            Dim strFacility As String = Nothing

            Select Case Severity
                Case Is = 0
                    strSeverity = "Emerg"
                Case Is = 1
                    strSeverity = "Alert"
                Case Is = 2
                    strSeverity = "Crit"
                Case Is = 3
                    strSeverity = "Error"
                Case Is = 4
                    strSeverity = "Warn"
                Case Is = 5
                    strSeverity = "Notice"
                Case Is = 6
                    strSeverity = "Info"
                Case Is = 7
                    strSeverity = "Debug"
            End Select

            Select Case Facility
                Case Is = 0
                    strFacility = "Kernel"
                Case Is = 1
                    strFacility = "User"
                Case Is = 2
                    strFacility = "Mail"
                Case Is = 3
                    strFacility = "Daemon"
                Case Is = 4
                    strFacility = "Auth"
                Case Is = 5
                    strFacility = "Syslog"
                Case Is = 6
                    strFacility = "Lpr"
                Case Is = 7
                    strFacility = "News"
                Case Is = 8
                    strFacility = "UUCP"
                Case Is = 9
                    strFacility = "Cron"
                Case Is = 10
                    strFacility = "System0"
                Case Is = 11
                    strFacility = "System1"
                Case Is = 12
                    strFacility = "System2"
                Case Is = 13
                    strFacility = "System3"
                Case Is = 14
                    strFacility = "System4"
                Case Is = 15
                    strFacility = "System5"
                Case Is = 16
                    strFacility = "Local0"
                Case Is = 17
                    strFacility = "Local1"
                Case Is = 18
                    strFacility = "Local2"
                Case Is = 19
                    strFacility = "Local3"
                Case Is = 20
                    strFacility = "Local4"
                Case Is = 21
                    strFacility = "Local5"
                Case Is = 22
                    strFacility = "Local6"
                Case Is = 23
                    strFacility = "Local7"
            End Select

            getKiwiPRI = strFacility & "." & strSeverity
        Catch ex As Exception
            getKiwiPRI = Nothing
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' The parameter is untyped, so the calls are late bound. The function takes the last seven
    ''' characters and drops the final one; an event ending in "302013:" returns "302013". Input
    ''' shorter than seven characters is used whole.
    ''' </summary>
    Public Function getPixLogMessageType(inEvent) As String
        Try
            Dim strMessageType As String = Nothing

            strMessageType = Right(inEvent, 7)
            strMessageType = Left(strMessageType, 6)

            getPixLogMessageType = strMessageType
        Catch ex As Exception
            getPixLogMessageType = Nothing
            Exit Function
        End Try
    End Function

    Public Function getIosRouterLogMessageType(inEvent) As String
        Try
            Dim strMessageType As String = Nothing
            Dim strEvent() As String = Split(inEvent, " ")
            Dim ctr As Integer
            Dim strEventCollumn() As String
            ' The loop stops one short of the upper bound, so the final token is never examined.
            For ctr = 0 To strEvent.GetUpperBound(0) - 1
                If strEvent(ctr).Contains("%") Then
                    strMessageType = Replace(strEvent(ctr), "%", "")
                    strMessageType = Replace(strMessageType, ":", "")
                    strEventCollumn = Split(strMessageType, "-")
                    ' Split always returns at least one element, so this branch runs for the first
                    ' token containing "%". For "%LINK-3-UPDOWN:" it returns "LINK".
                    If strEventCollumn.Length > 0 Then

                        strMessageType = strEventCollumn(0)
                        Exit For
                    End If
                End If
            Next

            getIosRouterLogMessageType = strMessageType
        Catch ex As Exception
            getIosRouterLogMessageType = Nothing
            Exit Function
        End Try
    End Function


    Public Function getCiscoVPNLogMessageType(inEvent As String) As String
        Try
            Dim strMessageType As String = Nothing
            Dim postPriMessage As Integer
            ' If there is no ">", InStr gives 0 and the whole event is kept.
            postPriMessage = InStr(inEvent, ">")
            inEvent = Right(inEvent, inEvent.Length - postPriMessage)
            Dim strEvent() As String = Split(inEvent, " ")
            Dim ctr As Integer
            Dim strEventCollumn() As String
            For ctr = 0 To strEvent.GetUpperBound(0) - 1
                If strEvent(ctr).Contains("%") Then
                    strMessageType = Replace(strEvent(ctr), "%", "")
                    strMessageType = Replace(strMessageType, ":", "")
                    strEventCollumn = Split(strMessageType, "-")
                    If strEventCollumn.Length > 0 Then

                        ' Joins the first and third dash fields, so "%ASA-6-302013:" gives
                        ' "ASA/302013". A token with fewer than three fields throws here, and the
                        ' Catch returns Nothing.
                        strMessageType = strEventCollumn(0) & "/" & strEventCollumn(2)
                        Exit For
                    End If
                End If
            Next


            getCiscoVPNLogMessageType = strMessageType
        Catch ex As Exception
            getCiscoVPNLogMessageType = Nothing
            Exit Function
        End Try
    End Function

    Public Function getCiscoACSLogMessageType(inEvent As String) As String
        Try
            Dim strMessageType As String = Nothing
            Dim postPriMessage As Integer
            postPriMessage = InStr(inEvent, ">")
            inEvent = Right(inEvent, inEvent.Length - postPriMessage)
            Dim strEvent() As String = Split(inEvent, " ")
            Dim ctr As Integer

            ' There is no Exit For, so the last matching token (excluding the final one) wins.
            ' Only "%" is removed, and any ":" stays.
            For ctr = 0 To strEvent.GetUpperBound(0) - 1
                If InStr(strEvent(ctr), "%") <> 0 Then

                    strMessageType = Replace(strEvent(ctr), "%", "")
                End If
            Next

            getCiscoACSLogMessageType = strMessageType
        Catch ex As Exception

            getCiscoACSLogMessageType = Nothing
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Returns the text after the first "=" in the first element that begins with Collumn. For
    ''' example, {"User-Name=bob"} with "User-Name" gives "bob". Matching is by prefix, so "User"
    ''' would also match that element. For "a=b=c" only "b" comes back.
    ''' </summary>
    Public Function getACSdataFromCollumnEvents(ByVal CollumnEvents() As String, ByVal Collumn As String) As String

        Try
            Dim intctr As Integer

            If Not IsNothing(CollumnEvents) Then

                For intctr = 0 To CollumnEvents.Length - 1

                    Dim cevent As String = CollumnEvents(intctr)

                    If cevent.StartsWith(Collumn) Then
                        Dim EvntInfo() As String = Split(cevent, "=")

                        ' An element that matches but has no "=" throws here, and the Catch
                        ' returns Nothing.
                        getACSdataFromCollumnEvents = EvntInfo(1)
                        Exit Function
                    End If

                Next
            End If
            getACSdataFromCollumnEvents = Nothing
        Catch ex As Exception

            Return Nothing
        End Try


    End Function


    ''' <summary>
    ''' This overload takes an untyped parameter; String arguments bind to the String version above.
    ''' It removes every "%" and ":" from the whole input and does no token splitting.
    ''' </summary>
    Public Function getCiscoVPNLogMessageType(inEvent) As String
        Try
            Dim strMessageType As String = Nothing
            strMessageType = Replace(inEvent, "%", "")
            strMessageType = Replace(strMessageType, ":", "")
            getCiscoVPNLogMessageType = strMessageType
        Catch ex As Exception
            getCiscoVPNLogMessageType = Nothing
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Same as the untyped VPN overload: strips all "%" and ":" characters from the whole input.
    ''' </summary>
    Public Function getIosSwitchLogMessageType(inEvent) As String
        Try
            Dim strMessageType As String = Nothing
            strMessageType = Replace(inEvent, "%", "")
            strMessageType = Replace(strMessageType, ":", "")
            getIosSwitchLogMessageType = strMessageType
        Catch ex As Exception
            getIosSwitchLogMessageType = Nothing
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Has no declared return type, so the result is typed Object. It holds the address array
    ''' resolved for mdDefaults.LocalServername, or Nothing if the lookup throws.
    ''' </summary>
    Public Function GetServerIPAddress()
        Try
            Dim i As IPHostEntry = System.Net.Dns.GetHostEntry(mdDefaults.LocalServername)
            GetServerIPAddress = i.AddressList
        Catch ex As Exception
            GetServerIPAddress = Nothing
        End Try
    End Function

End Module
