Imports System.Security
Imports PelbeVel.JalviMex

''' <summary>
''' Shared helpers used by server and console code: unit and duration formatting, report time
''' ranges, seconds-since-1970 conversions, IPv4 and MAC conversions, SNMP status texts and a
''' password cipher. Because this is a Module, every member is shared and can be called without
''' qualification. The only field is the random generator further down. Most functions catch their
''' own exceptions and return an empty, zero or Nothing value instead of throwing.
''' </summary>
Public Module mdSyslogFunctions



    ''' <summary>
    ''' Each call returns a new random Guid. Should NewGuid throw, the Catch falls through without a
    ''' Return, so the function yields the default, empty Guid.
    ''' </summary>
    Public Function getAlertGuid() As Guid
        Try
            Return Guid.NewGuid
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Picks the unit from the largest power of 1024 the value does not exceed and divides by it,
    ''' so anything up to 1 MiB is shown in Kbytes. For example, 1,500,000 lies above 1,048,576 and
    ''' below 1,073,741,824, giving 1,500,000 / 1,048,576 = 1.43 and the text "1.43 Mbytes". Values
    ''' above 1024^5 are not scaled and keep the label Bytes.
    ''' </summary>
    Public Function CalcBytesToString(ByVal MaxDbl As Double) As String
        Try
            Dim Tmp As String = ""
            Dim dblTmp As Double
            ' Powers up to 1024^3 fit in Integer but 1024^4 does not. The later bounds therefore
            ' start from the Double literal 1024.0, which makes the whole product Double and
            ' avoids an overflow exception when the constant is evaluated.
            If MaxDbl <= (1024 * 1024) Then
                dblTmp = MaxDbl / 1024
                Tmp = "Kbytes"
            ElseIf MaxDbl <= (1024 * 1024 * 1024) Then
                dblTmp = MaxDbl / 1024 / 1024
                Tmp = "Mbytes"
            ElseIf MaxDbl <= (1024.0 * 1024 * 1024 * 1024) Then
                dblTmp = MaxDbl / 1024 / 1024 / 1024
                Tmp = "Gbytes"
            ElseIf MaxDbl <= (1024.0 * 1024 * 1024 * 1024 * 1024) Then
                dblTmp = MaxDbl / 1024 / 1024 / 1024 / 1024
                Tmp = "Tbytes"
            Else
                dblTmp = MaxDbl
                Tmp = "Bytes"
            End If
            ' The custom format "##.##" has no required digits, so 0 would format as an empty
            ' string; this case writes the 0 explicitly. The same format also drops the leading
            ' zero of a fraction, so 512 bytes become 0.5 and print as ".5 Kbytes".
            If dblTmp = 0 Then
                Return "0 " & Tmp
            End If
            Return Format(dblTmp, "##.##") & " " & Tmp
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Uses the same scaling and labels as CalcBytesToString but has no zero case. An input of 0
    ''' formats to an empty number and comes back as " Kbytes".
    ''' </summary>
    Public Function CalcBytes(ByVal MaxDbl As Double) As String
        Try
            Dim Tmp As String = ""
            Dim dblTmp As Double
            If MaxDbl <= (1024 * 1024) Then
                dblTmp = MaxDbl / 1024
                Tmp = "Kbytes"
            ElseIf MaxDbl <= (1024 * 1024 * 1024) Then
                dblTmp = MaxDbl / 1024 / 1024
                Tmp = "Mbytes"
            ElseIf MaxDbl <= (1024.0 * 1024 * 1024 * 1024) Then
                dblTmp = MaxDbl / 1024 / 1024 / 1024
                Tmp = "Gbytes"
            ElseIf MaxDbl <= (1024.0 * 1024 * 1024 * 1024 * 1024) Then
                dblTmp = MaxDbl / 1024 / 1024 / 1024 / 1024
                Tmp = "Tbytes"
            Else
                dblTmp = MaxDbl
                Tmp = "Bytes"
            End If
            ' "##.##" rounds to at most two decimals and drops trailing zeros. So 1,536 bytes give
            ' 1.5 and "1.5 Kbytes", while 1,000 bytes give 0.9765625 and ".98 Kbytes".
            Return Format(dblTmp, "##.##") & " " & Tmp
        Catch ex As Exception
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Formats a rate with the same 1024-based bounds as the byte formatters, using bit-rate
    ''' labels. For example, 10,000,000 lies between 1024^2 and 1024^3, giving 10,000,000 /
    ''' 1,048,576 = 9.54 and "9.54 Mbps". Zero is not special-cased, and values above 1024^5 keep
    ''' the label bps unscaled.
    ''' </summary>
    Public Function CalcBps(ByVal MaxDbl As Double) As String
        Try
            Dim Tmp As String = ""
            Dim dblTmp As Double
            If MaxDbl <= (1024 * 1024) Then
                dblTmp = MaxDbl / 1024
                Tmp = "Kbps"
            ElseIf MaxDbl <= (1024 * 1024 * 1024) Then
                dblTmp = MaxDbl / 1024 / 1024
                Tmp = "Mbps"
            ElseIf MaxDbl <= (1024.0 * 1024 * 1024 * 1024) Then
                dblTmp = MaxDbl / 1024 / 1024 / 1024
                Tmp = "Gbps"
            ElseIf MaxDbl <= (1024.0 * 1024 * 1024 * 1024 * 1024) Then
                dblTmp = MaxDbl / 1024 / 1024 / 1024 / 1024
                Tmp = "Tbps"
            Else
                dblTmp = MaxDbl
                Tmp = "bps"
            End If
            Return Format(dblTmp, "##.##") & " " & Tmp
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Unlike the functions above, this one keeps values below 1024 in bytes, so 512 reads "512 B"
    ''' and 2,048 reads "2 KB". Values above 1024^5 match no branch: dblTmp stays 0 and Tmp stays
    ''' empty, so the result is "0 " with no unit.
    ''' </summary>
    Public Function CalcBytesShortSizeDescr(ByVal MaxDbl As Double) As String
        Dim dblTmp As Double
        Dim Tmp As String = ""
        Try
            If MaxDbl < 1024 Then
                dblTmp = MaxDbl
                Tmp = "B"
            ElseIf MaxDbl <= (1024 * 1024) Then
                dblTmp = MaxDbl / 1024
                Tmp = "KB"
            ElseIf MaxDbl <= (1024 * 1024 * 1024) Then
                dblTmp = MaxDbl / 1024 / 1024
                Tmp = "MB"
            ElseIf MaxDbl <= (1024.0 * 1024 * 1024 * 1024) Then
                dblTmp = MaxDbl / 1024 / 1024 / 1024
                Tmp = "GB"
            ElseIf MaxDbl <= (1024.0 * 1024 * 1024 * 1024 * 1024) Then
                dblTmp = MaxDbl / 1024 / 1024 / 1024 / 1024
                Tmp = "TB"
            End If
            ' Zero and negative values skip the format and return "0" with the chosen unit. For
            ' example, -5 falls into the B branch and comes back as "0 B".
            If dblTmp > 0 Then
                Return Format(dblTmp, "##.##") & " " & Tmp
            End If
            Return "0 " & Tmp
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Divides by 1024 twice, so 1,572,864 bytes give 1.5. Double division of a finite value by a
    ''' positive constant does not throw.
    ''' </summary>
    Public Function CalcBytesToMBytes(ByVal MaxDbl As Double) As Double
        Try
            Return MaxDbl / 1024 / 1024
        Catch ex As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Divides by 1024^3, so 5,368,709,120 bytes give 5.
    ''' </summary>
    Public Function CalcBytesToGBytes(ByVal MaxDbl As Double) As Double
        Try
            Return MaxDbl / 1024 / 1024 / 1024
        Catch ex As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Divides by 1024^4, so 1,099,511,627,776 bytes give exactly 1.
    ''' </summary>
    Public Function CalcBytesToTBytes(ByVal MaxDbl As Double) As Double
        Try
            Return MaxDbl / 1024 / 1024 / 1024 / 1024
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns only a unit label, reading the input as kilobytes and choosing by decimal bounds. Up
    ''' to 999 gives "Kbytes", up to 999,999 gives "Mbytes", up to 999,999,999 gives "Gbytes", and
    ''' anything larger gives "Tbytes". So 500 gives "Kbytes" and 5,000 gives "Mbytes"; no number is
    ''' part of the result.
    ''' </summary>
    Public Function CalcKBytes(ByVal MaxDbl As Double) As String
        Try
            Dim Tmp As String = ""
            Dim dblTmp As Double
            'bytes max 999
            If MaxDbl <= 999 Then
                dblTmp = MaxDbl
                Tmp = "Kbytes"
                'KBytes max 999999
            ElseIf MaxDbl <= 999999 Then
                dblTmp = MaxDbl / 1024
                Tmp = "Mbytes"
            ElseIf MaxDbl <= 999999999 Then
                dblTmp = MaxDbl / 1024 / 1024
                Tmp = "Gbytes"
            Else
                dblTmp = MaxDbl / 1024 / 1024 / 1024
                Tmp = "Tbytes"
            End If
            Return Tmp
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Returns only a bit-rate unit label chosen by decimal bounds. Up to 999,999 gives "Kbit", up
    ''' to 999,999,999 gives "Mbit", up to 999,999,999,999 gives "Gbit", and anything larger gives
    ''' "Bps". For example, 250,000 gives "Kbit" and 2,000,000,000 gives "Gbit".
    ''' </summary>
    Public Function CalculateBPS(ByVal MaxDbl As Double) As String
        Try
            Dim Tmp As String = ""
            Dim dblTmp As Double
            If MaxDbl <= 999999 Then
                dblTmp = MaxDbl / 1024
                Tmp = "Kbit"

            ElseIf MaxDbl <= 999999999 Then
                dblTmp = MaxDbl / 1024 / 1024
                Tmp = "Mbit"
            ElseIf MaxDbl <= 999999999999 Then
                dblTmp = MaxDbl / 1024 / 1024 / 1024
                Tmp = "Gbit"
            Else
                dblTmp = MaxDbl

                Tmp = "Bps"
            End If
            Return Tmp
        Catch ex As Exception
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Turns two readings of a 32-bit octet counter, taken TimeSec seconds apart, into bits per
    ''' second. When the counter grew, the plain difference is used: 1,000,000 octets over 60
    ''' seconds gives 8,000,000 / 60 = 133,333.3, stored as 133,333. Equal readings leave the result
    ''' at 0.
    ''' </summary>
    Public Function CalcCounter32ToBps(ByVal Octets As UInt32, ByVal OldOctets As UInt32, ByVal TimeSec As Int32) As Int64
        Dim DiffOctets As UInt32 = 0
        Dim Bps As Int64 = 0

        If Octets > OldOctets Then
            DiffOctets = Octets - OldOctets
            ' CLng widens the difference before the multiplication by 8, because a UInt32
            ' difference times 8 can exceed UInt32. The "/" yields a Double that is rounded into
            ' the Int64 result. TimeSec must be positive: a zero divisor gives an infinite Double
            ' whose conversion to Int64 throws, and this function has no Try to catch it.
            Bps = ((CLng(DiffOctets) * 8) / TimeSec)
            OldOctets = Octets
        ElseIf Octets < OldOctets Then
            ' A smaller new reading is treated as a counter wrap: the distance from the old
            ' reading to UInt32.MaxValue is added to the new reading. Since Octets is below
            ' OldOctets, the sum stays below UInt32.MaxValue and cannot overflow. For an old
            ' reading 1,000 below the maximum and a new reading of 500, the difference is 1,500.
            DiffOctets = Octets + (UInt32.MaxValue - OldOctets)
            Bps = ((CLng(DiffOctets) * 8) / TimeSec)
            OldOctets = Octets
        End If

        Return Bps
    End Function


    ''' <summary>
    ''' Maps both syslog severities and Windows event log entry types to display text. SyslogError
    ''' and EvtLogError both give "Error", and both warning values give "Warning", so the text alone
    ''' does not show the source. A value that matches no Case leaves TMP unassigned, and the
    ''' function returns Nothing.
    ''' </summary>
    Public Function SeverityTypeToString(ByVal Severity As SeverityTypes) As String
        Dim TMP As String
        Try
            Select Case Severity
                Case SeverityTypes.SyslogEmergency
                    'Shuts down the system.
                    TMP = "Emergency"
                Case SeverityTypes.SyslogAlert
                    'Immediate action needed.
                    TMP = "Alert"
                Case SeverityTypes.SyslogCritical
                    'Mission-critical application fails.
                    TMP = "Critical"
                Case SeverityTypes.SyslogError
                    'Mission capabilities are degraded. Mission-critical application is unstable.
                    TMP = "Error"
                Case SeverityTypes.SyslogWarning
                    'May affect mission capabilities or stability.
                    TMP = "Warning"
                ' SyslogNotice is shown as "Notification", not "Notice".
                Case SeverityTypes.SyslogNotice
                    'Minor error conditions.
                    TMP = "Notification"
                Case SeverityTypes.SyslogInformational
                    'Any other useful information.
                    TMP = "Informational"
                Case SeverityTypes.SyslogDebug
                    'Debugging information.
                    TMP = "Debug"
                Case SeverityTypes.EvtLogError
                    TMP = "Error"
                Case SeverityTypes.EvtLogFailureAudit
                    TMP = "Failure Audit"
                Case SeverityTypes.EvtLogInformation
                    TMP = "Information"
                Case SeverityTypes.EvtLogSuccessAudit
                    TMP = "Success Audit"
                Case SeverityTypes.EvtLogWarning
                    TMP = "Warning"
            End Select
        Catch ex As Exception

        End Try
        Return TMP
    End Function

    ''' <summary>
    ''' Reads the input as hundredths of a second, the unit of SNMP timeticks. The factor of 100,000
    ''' TimeSpan ticks of 100 ns each makes 10 ms per unit, so 360,000 is 3,600 seconds. The day
    ''' count has no upper cap; hours, minutes, seconds and milliseconds are the remainders below
    ''' the next unit.
    ''' </summary>
    Public Function getPrettyTimeFromSysUptime(ByVal datetimeMS As Int64) As String

        Try
            ' Multiplying by 100,000 overflows Long for inputs above about 9.2 × 10^13. The
            ' overflow exception is caught and the result is "".
            Dim tmptime As New TimeSpan((datetimeMS * 100000))
            Dim Mseconds As Integer = tmptime.Milliseconds
            Dim sec As Integer = tmptime.Seconds
            Dim Min As Integer = tmptime.Minutes
            Dim Hour As Integer = tmptime.Hours
            Dim Day As Integer = tmptime.Days
            Dim Mstr As String
            Dim Sstr As String
            Dim Minstr As String
            Dim hourstr As String
            Dim daystr As String
            ' Each unit gets singular text for 1, plural text otherwise, and an empty string for
            ' 0. Milliseconds are always a multiple of 10, because the input has hundredth-second
            ' resolution.
            If Mseconds > 0 Then
                If Mseconds = 1 Then
                    Mstr = CStr(Mseconds) & " msecond"
                Else
                    Mstr = CStr(Mseconds) & " mseconds"
                End If

            Else
                Mstr = ""
            End If
            If sec > 0 Then
                If sec = 1 Then
                    Sstr = CStr(sec) & " second"
                Else
                    Sstr = CStr(sec) & " seconds"
                End If

            Else
                Sstr = ""
            End If
            If Min > 0 Then
                If Min = 1 Then
                    Minstr = CStr(Min) & " minute"
                Else
                    Minstr = CStr(Min) & " minutes"
                End If


            Else
                Minstr = ""
            End If
            If Hour > 0 Then
                If Hour = 1 Then
                    hourstr = CStr(Hour) & " hour"
                Else
                    hourstr = CStr(Hour) & " hours"
                End If
            Else
                hourstr = ""
            End If

            If Day > 0 Then
                If Day = 1 Then
                    daystr = CStr(Day) & " day"

                Else
                    daystr = CStr(Day) & " days"
                End If

            Else
                daystr = ""
            End If
            ' The five parts are always joined with single spaces, including empty ones. Exactly
            ' one hour (360,000) therefore gives " 1 hour   ", with one leading and three trailing
            ' spaces.
            Return daystr & " " & hourstr & " " & Minstr & " " & Sstr & " " & Mstr

        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Same hundredth-second reading and the same singular and plural rules as
    ''' getPrettyTimeFromSysUptime, but the joined text stops at seconds. For example, 6,150 (61.5
    ''' seconds) gives "  1 minute 1 second" with two leading spaces, and half a second gives only
    ''' four spaces.
    ''' </summary>
    Public Function getPrettyTimeFromTimeticks1(ByVal datetimeMS As Int64) As String

        Try
            Dim tmptime As New TimeSpan((datetimeMS * 100000))
            Dim Mseconds As Integer = tmptime.Milliseconds
            Dim sec As Integer = tmptime.Seconds
            Dim Min As Integer = tmptime.Minutes
            Dim Hour As Integer = tmptime.Hours
            Dim Day As Integer = tmptime.Days
            Dim Mstr As String
            Dim Sstr As String
            Dim Minstr As String
            Dim hourstr As String
            Dim daystr As String
            If Mseconds > 0 Then
                If Mseconds = 1 Then
                    Mstr = CStr(Mseconds) & " msecond"
                Else
                    Mstr = CStr(Mseconds) & " mseconds"
                End If

            Else
                Mstr = ""
            End If
            If sec > 0 Then
                If sec = 1 Then
                    Sstr = CStr(sec) & " second"
                Else
                    Sstr = CStr(sec) & " seconds"
                End If

            Else
                Sstr = ""
            End If
            If Min > 0 Then
                If Min = 1 Then
                    Minstr = CStr(Min) & " minute"
                Else
                    Minstr = CStr(Min) & " minutes"
                End If


            Else
                Minstr = ""
            End If
            If Hour > 0 Then
                If Hour = 1 Then
                    hourstr = CStr(Hour) & " hour"
                Else
                    hourstr = CStr(Hour) & " hours"
                End If
            Else
                hourstr = ""
            End If

            If Day > 0 Then
                If Day = 1 Then
                    daystr = CStr(Day) & " day"

                Else
                    daystr = CStr(Day) & " days"
                End If

            Else
                daystr = ""
            End If
            Return daystr & " " & hourstr & " " & Minstr & " " & Sstr

        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Will return datetime from timeticks ex. "00:00:01.3354" = will return the datetime from time ago
    ''' </summary>
    ''' <param name="Timeticks"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getDatetimeFromTimeticks(ByVal Timeticks As Int64) As DateTime
        ' The ticks scaling below turns 6,000 into a 60-second TimeSpan, so the result is one
        ' minute before DateTime.Now in local time. A multiplication overflow, or a span reaching
        ' before DateTime.MinValue, is caught and returns DateTime.MinValue.
        Try
            'Timeticks are in hundredths of a second
            Dim tmptime As New TimeSpan((Timeticks * 100000))
            Return DateTime.Now.AddMilliseconds(-tmptime.TotalMilliseconds)
        Catch ex As Exception
            Return DateTime.MinValue
        End Try

    End Function

    ''' <summary>
    ''' Will convert timeticks to pretty text ex. "x day(s) x hour(s) x min(s) x sec(s) x msecs"
    ''' Accept timeticks 0 - x, duration as in the past
    ''' </summary>
    ''' <param name="Timeticks"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getPrettyTimeFromTimeticks(ByVal Timeticks As Int64) As String
        ' Unlike the helpers above, this one hands the value to TimeSpan unscaled, so it is in
        ' 100-nanosecond ticks: 10,000,000 is one second. For example, 900,000,000 (90 seconds)
        ' gives "1 Min. 30 Sec. ". The text band is chosen by total length: more than a day, more
        ' than an hour, more than a minute, or less.
        Dim TMP As String
        Try
            Dim tmptime As New TimeSpan(Timeticks)
            Dim Hor, Min, Sek, Mill, Dage As Integer


            If tmptime.TotalSeconds > 60 Then
                If tmptime.TotalMinutes > 60 Then
                    If tmptime.TotalHours > 24 Then
                        Dage = tmptime.Days
                        Min = tmptime.Minutes
                        Sek = tmptime.Seconds
                        Hor = tmptime.Hours


                        ' Above a day, seconds are never shown, and a zero minute count drops the
                        ' minutes part. So 1 day 3 hours 0 minutes gives "1 Day. 3 Hour.", while 1
                        ' day 3 hours 20 minutes gives "1 Day. 3 Hour. 20 Min.".
                        If Min = 0 Then
                            TMP = Dage & " Day. " & Hor & " Hour."
                        ElseIf Hor = 0 And Min = 0 Then
                            TMP = Dage & " Day."

                        Else
                            TMP = Dage & " Day. " & Hor & " Hour. " & Min & " Min."
                        End If
                    Else
                        Dim MinuteM, SecondM, HourM As Integer
                        MinuteM = tmptime.Minutes
                        SecondM = tmptime.Seconds
                        HourM = tmptime.Hours
                        ' Between one hour and one day, a zero second count drops the seconds
                        ' part, so 2 hours 5 minutes 0 seconds gives "2 Hour. 5 Min. ".
                        If SecondM = 0 Then
                            TMP = HourM & " Hour. " & MinuteM & " Min. "
                        ElseIf SecondM = 0 And MinuteM = 0 Then
                            TMP = HourM & " Hour."
                        Else
                            TMP = HourM & " Hour. " & MinuteM & " Min. " & SecondM & " Sec."
                        End If

                    End If
                Else
                    Dim MinuteM, SecondM As Integer
                    MinuteM = tmptime.Minutes
                    SecondM = tmptime.Seconds
                    Mill = tmptime.Milliseconds
                    ' Between one minute and one hour, zero seconds leave only the minutes, so 5
                    ' minutes 0 seconds gives "5 Min."; milliseconds are never shown in this band.
                    If SecondM = 0 Then
                        TMP = MinuteM & " Min."
                    Else
                        TMP = MinuteM & " Min. " & SecondM & " Sec. "
                    End If
                End If


            Else
                Dim Secs, Msecs As Integer
                Secs = tmptime.Seconds
                Msecs = tmptime.Milliseconds
                ' Up to a minute, seconds and milliseconds are each left out when zero. So 1.25
                ' seconds gives "1 Sec. 250 msec. ", 2 seconds gives "2 Sec.", and 0 gives "0
                ' msec. ". These Returns leave the function directly instead of going through TMP.
                If Secs = 0 Then
                    Return Msecs & " msec. "
                ElseIf Msecs = 0 Then
                    Return Secs & " Sec."
                Else
                    Return Secs & " Sec. " & Msecs & " msec. "
                End If
            End If
        Catch ex As Exception
            ' An exception here returns Nothing, not the empty string the neighbouring formatters
            ' return.
            Return Nothing
        End Try
        Return TMP
    End Function
    ''' <summary>
    ''' Uses the same four bands as getPrettyTimeFromTimeticks but prints every part of the band,
    ''' zeros included. So 90 minutes gives "1 Hour. 30 Min. 0 Sec." and 90 seconds gives "1 Min. 30
    ''' Sec. ". Days come from Days, which has no cap, and hours are the remainder below 24.
    ''' </summary>
    Public Function getPrettyTimeFromTimeSpan(ByVal newtime As TimeSpan) As String
        Try
            Dim Tmp As String
            Dim Hor, Min, Sek, Mill, Dage As Integer


            If newtime.TotalSeconds > 60 Then
                If newtime.TotalMinutes > 60 Then
                    If newtime.TotalHours > 24 Then
                        Dage = newtime.Days
                        Min = newtime.Minutes
                        Sek = newtime.Seconds
                        Hor = newtime.Hours
                        Tmp = Dage & " Day. " & Hor & " Hour. " & Min & " Min."
                    Else
                        Dim MinuteM, SecondM, HourM As Integer
                        MinuteM = newtime.Minutes
                        SecondM = newtime.Seconds
                        HourM = newtime.Hours
                        Tmp = HourM & " Hour. " & MinuteM & " Min. " & SecondM & " Sec."
                    End If
                Else
                    Dim MinuteM, SecondM As Integer
                    MinuteM = newtime.Minutes
                    SecondM = newtime.Seconds
                    Mill = newtime.Milliseconds
                    Tmp = MinuteM & " Min. " & SecondM & " Sec. "
                End If
            Else
                ' Up to a minute, the seconds part is dropped only when it is zero. So 0.4 seconds
                ' gives "400 msec. " and 1.5 seconds gives "1 Sec. 500 msec. ". A negative span
                ' has negative TotalSeconds and also lands in this band.
                Dim Secs, Msecs As Integer
                Secs = newtime.Seconds
                Msecs = newtime.Milliseconds
                If Secs = 0 Then
                    Tmp = Msecs & " msec. "
                Else
                    Tmp = Secs & " Sec. " & Msecs & " msec. "
                End If
            End If
            Return Tmp

        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Same bands and layout as getPrettyTimeFromTimeSpan, starting from milliseconds. So 1,500
    ''' gives "1 Sec. 500 msec. " and 5,400,000 (90 minutes) gives "1 Hour. 30 Min. 0 Sec.".
    ''' TimeSpan.FromMilliseconds throws for values beyond TimeSpan's range, and that case returns
    ''' "".
    ''' </summary>
    Public Function getPrettyTimeFromMilliSeconds(ByVal datetimeMS As Int64) As String

        Try
            Dim tmptime As TimeSpan = TimeSpan.FromMilliseconds(datetimeMS)
            Dim Hor, Min, Sek, Mill, Dage As Integer


            If tmptime.TotalSeconds > 60 Then
                If tmptime.TotalMinutes > 60 Then
                    If tmptime.TotalHours > 24 Then
                        Dage = tmptime.Days
                        Min = tmptime.Minutes
                        Sek = tmptime.Seconds
                        Hor = tmptime.Hours
                        Return Dage & " Day. " & Hor & " Hour. " & Min & " Min."
                    Else
                        Dim MinuteM, SecondM, HourM As Integer
                        MinuteM = tmptime.Minutes
                        SecondM = tmptime.Seconds
                        HourM = tmptime.Hours
                        Return HourM & " Hour. " & MinuteM & " Min. " & SecondM & " Sec."
                    End If
                Else
                    Dim MinuteM, SecondM As Integer
                    MinuteM = tmptime.Minutes
                    SecondM = tmptime.Seconds
                    Mill = tmptime.Milliseconds
                    Return MinuteM & " Min. " & SecondM & " Sec. "
                End If
            Else
                Dim Secs, Msecs As Integer
                Secs = tmptime.Seconds
                Msecs = tmptime.Milliseconds
                If Secs = 0 Then
                    Return Msecs & " msec. "
                Else
                    Return Secs & " Sec. " & Msecs & " msec. "
                End If
            End If

        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Ten million 100-ns ticks make one second, so the input is whole seconds. Unlike the other
    ''' formatters, the day band starts at exactly 24 hours, and only the day and hour words switch
    ''' between singular and plural. So 3,700 seconds gives "1 hour. 1 min. 40 sec." and 90,061
    ''' seconds gives "1 day. 1 hours. 1 min.".
    ''' </summary>
    Public Function getPrettyTimeFromSeconds(ByVal datetimeS As Int64) As String
        Const Seconds As Int64 = 10000000
        Try
            ' Seconds times 10,000,000 overflows Long above about 9.2 × 10^11 seconds. That
            ' exception, like any other here, returns "".
            Dim tmptime As New TimeSpan((Seconds * datetimeS))
            Dim Hor, Min, Sek, Mill, Dage As Integer


            If tmptime.TotalSeconds > 60 Then
                If tmptime.TotalMinutes > 60 Then
                    If tmptime.TotalHours >= 24 Then
                        Dage = tmptime.Days
                        Min = tmptime.Minutes
                        Sek = tmptime.Seconds
                        Hor = tmptime.Hours
                        If Dage > 1 Then
                            Return Dage & " days. " & Hor & " hours. " & Min & " min."
                        Else
                            Return Dage & " day. " & Hor & " hours. " & Min & " min."
                        End If

                    Else
                        Dim MinuteM, SecondM, HourM As Integer
                        MinuteM = tmptime.Minutes
                        SecondM = tmptime.Seconds
                        HourM = tmptime.Hours
                        If HourM > 1 Then
                            Return HourM & " hours. " & MinuteM & " min. " & SecondM & " sec."
                        Else
                            Return HourM & " hour. " & MinuteM & " min. " & SecondM & " sec."
                        End If
                    End If
                Else
                    Dim MinuteM, SecondM As Integer
                    MinuteM = tmptime.Minutes
                    SecondM = tmptime.Seconds
                    Mill = tmptime.Milliseconds
                    Return MinuteM & " min. " & SecondM & " sec. "
                End If
            Else
                ' Whole-second input never has milliseconds, so under a minute 45 seconds gives
                ' "45 sec. 0 msec. " and 0 gives "0 msec. ".
                Dim Secs, Msecs As Integer
                Secs = tmptime.Seconds
                Msecs = tmptime.Milliseconds
                If Secs = 0 Then
                    Return Msecs & " msec. "
                Else
                    Return Secs & " sec. " & Msecs & " msec. "

                End If
            End If

        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Steps back one calendar month and spans all of it, from day 1 at 00:00:00 to the last day
    ''' (from DaysInMonth) at 23:59:59. A date in March yields all of February, 28 or 29 days
    ''' depending on leap year, and a January date yields December of the year before. Any failure
    ''' returns Nothing.
    ''' </summary>
    Public Function getLastMonth(ByVal [date] As Date) As DateTimeRange
        Try
            Dim datTR As New DateTimeRange
            Dim Years As Integer
            Dim Months As Integer
            ' Only the month and year are read after AddMonths, so clamping the day (for example
            ' 31 to a 30-day month) has no effect on the result.
            [date] = [date].AddMonths(-1)
            Months = [date].Month()
            Years = [date].Year()
            Dim Days As Integer
            Days = Date.DaysInMonth(Years, Months)
            datTR.StartDatetime = New DateTime(Years, Months, 1, 0, 0, 0)
            datTR.EndDateTime = New DateTime(Years, Months, Days, 23, 59, 59)
            Return datTR
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Covers the seven whole days before the given date. The start is the date minus 7 days at
    ''' midnight, and the end is the day before the date at 23:59:59. Called for the 10th of a
    ''' month, it spans the 3rd at 00:00:00 to the 9th at 23:59:59; the time of day of the input is
    ''' discarded.
    ''' </summary>
    Public Function getLast7days(ByVal [date] As Date) As DateTimeRange
        Try
            Dim datTR As New DateTimeRange

            Dim tmpDate As Date
            Dim StartYear As Integer
            Dim StartMonth As Integer
            Dim StartDay As Integer
            tmpDate = [date]
            tmpDate = [date].AddDays(-7)
            StartYear = tmpDate.Year()
            StartMonth = tmpDate.Month()
            StartDay = tmpDate.Day()
            Dim Years As Integer
            Dim Months As Integer
            [date] = [date].AddDays(-1)
            Months = [date].Month()
            Years = [date].Year()
            Dim Days As Integer
            Days = [date].Day()
            datTR.StartDatetime = New DateTime(StartYear, StartMonth, StartDay, 0, 0, 0)
            datTR.EndDateTime = New DateTime(Years, Months, Days, 23, 59, 59)
            Return datTR
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Generalises getLast7days to any count. The start is the given number of days back at
    ''' midnight, and the end is the day before the date at 23:59:59. So days = 1 gives just
    ''' yesterday and days = 30 gives thirty whole days. days must be at least 1 for the start to
    ''' come before the end.
    ''' </summary>
    Public Function getLastdays(ByVal [date] As Date, ByVal days As Integer) As DateTimeRange
        Try
            Dim datTR As New DateTimeRange

            Dim tmpDate As Date
            Dim StartYear As Integer
            Dim StartMonth As Integer
            Dim StartDay As Integer
            tmpDate = [date]
            tmpDate = [date].AddDays(-days)
            StartYear = tmpDate.Year()
            StartMonth = tmpDate.Month()
            StartDay = tmpDate.Day()
            Dim Years As Integer
            Dim Months As Integer
            [date] = [date].AddDays(-1)
            Months = [date].Month()
            Years = [date].Year()
            Dim EndDay As Integer
            EndDay = [date].Day()
            datTR.StartDatetime = New DateTime(StartYear, StartMonth, StartDay, 0, 0, 0)
            datTR.EndDateTime = New DateTime(Years, Months, EndDay, 23, 59, 59)
            Return datTR
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Starts at midnight on the same day of the month six months back; AddMonths clamps a day that
    ''' does not exist, so the 31st becomes the last day of a shorter month. The end is read from
    ''' DateTime.Now, not from the argument.
    ''' </summary>
    Public Function getLast6Month(ByVal [date] As Date) As DateTimeRange
        Try
            Dim datTR As New DateTimeRange
            Dim Years As Integer
            Dim Months As Integer
            [date] = [date].AddMonths(-6)
            Months = [date].Month()
            Years = [date].Year()
            Dim Days As Integer
            Days = [date].Day()
            datTR.StartDatetime = New DateTime(Years, Months, Days, 0, 0, 0)
            datTR.EndDateTime = DateTime.Now
            Return datTR
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Matches the exact texts produced by getPredefinedReportDescriptionFromPredefinedReportTime;
    ''' under the default Option Compare Binary the match is case-sensitive. "Last 48 hours" maps to
    ''' Past48Hours, and the month texts map to the PastNMonth members. Unmatched or Nothing text
    ''' leaves the Select without a Return, so the function yields the enum's zero value.
    ''' </summary>
    Public Function getPredefinedReportTimeFromText(ByVal PredefinedTimeText As String) As PredefinedReportTime
        Try
            Select Case PredefinedTimeText

                Case "Today"
                    Return PredefinedReportTime.Today
                Case "Yesterday"
                    Return PredefinedReportTime.Yesterday
                Case "Last 2 days"
                    Return PredefinedReportTime.Last2Days
                Case "Last 7 days"
                    Return PredefinedReportTime.Last7Days
                Case "Last 7 days Sliding"
                    Return PredefinedReportTime.Last7DaysSliding
                Case "Last week"
                    Return PredefinedReportTime.LastWeek
                Case "Last 14 days"
                    Return PredefinedReportTime.Last14Days
                Case "Last 30 days"
                    Return PredefinedReportTime.Last30Days
                Case "Last month"
                    Return PredefinedReportTime.LastMonth
                Case "Last 2 months"
                    Return PredefinedReportTime.Past2Month
                Case "Last 3 months"
                    Return PredefinedReportTime.Past3Month
                Case "Last 4 months"
                    Return PredefinedReportTime.Past4Month
                Case "Last 5 months"
                    Return PredefinedReportTime.Past5Month
                Case "Last 6 months"
                    Return PredefinedReportTime.Past6Month

                Case "Last 5 minutes"
                    Return PredefinedReportTime.Last5Minutes
                Case "Last 10 minutes"
                    Return PredefinedReportTime.Last10Minutes
                Case "Last 15 minutes"
                    Return PredefinedReportTime.Last15Minutes
                Case "Last 30 minutes"
                    Return PredefinedReportTime.Last30Minutes
                Case "Last 45 minutes"
                    Return PredefinedReportTime.Last45Minutes
                Case "Last hour"
                    Return PredefinedReportTime.LastHour
                Case "Last 2 hours"
                    Return PredefinedReportTime.Last2Hours
                Case "Last 3 hours"
                    Return PredefinedReportTime.Last3Hours
                Case "Last 6 hours"
                    Return PredefinedReportTime.Last6Hours
                Case "Last 12 hours"
                    Return PredefinedReportTime.Last12Hours
                Case "Last 18 hours"
                    Return PredefinedReportTime.Last18Hours
                Case "Last 24 hours"
                    Return PredefinedReportTime.Last24Hours
                Case "Last 48 hours"
                    Return PredefinedReportTime.Past48Hours

            End Select
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Produces the 17 labels that getPredefinedTimeRangeFromPredefinedTimeRangeDescription parses
    ''' back and that PredefinedTimeRangeArray lists. Any other value gets "Unknown Time Range".
    ''' </summary>
    Public Function getPredefinedTimeRangeDescriptionFromPredefinedTimeRange(ByVal ReportTime As PredefinedTimeRange) As String
        Try
            Select Case ReportTime
                Case PredefinedTimeRange.Min5
                    Return "5 Min"
                Case PredefinedTimeRange.Min10
                    Return "10 Min"
                Case PredefinedTimeRange.Min15
                    Return "15 Min"
                Case PredefinedTimeRange.Min20
                    Return "20 Min"
                Case PredefinedTimeRange.Min25
                    Return "25 Min"
                Case PredefinedTimeRange.Min30
                    Return "30 Min"
                Case PredefinedTimeRange.Min45
                    Return "45 Min"
                Case PredefinedTimeRange.Min60
                    Return "60 Min"
                Case PredefinedTimeRange.Hour2
                    Return "2 Hour"
                Case PredefinedTimeRange.Hour3
                    Return "3 Hour"
                Case PredefinedTimeRange.Hour4
                    Return "4 Hour"
                Case PredefinedTimeRange.Hour5
                    Return "5 Hour"
                Case PredefinedTimeRange.Hour6
                    Return "6 Hour"
                Case PredefinedTimeRange.Hour7
                    Return "7 Hour"
                Case PredefinedTimeRange.Hour8
                    Return "8 Hour"
                Case PredefinedTimeRange.Hour9
                    Return "9 Hour"
                Case PredefinedTimeRange.Hour10
                    Return "10 Hour"

                Case Else
                    Return "Unknown Time Range"
            End Select
        Catch ex As Exception
            Return "Unknown Time Range"
        End Try
    End Function
    ''' <summary>
    ''' Reverse of the description mapping. Unknown text, including "Unknown Time Range" itself,
    ''' falls back to Min5 instead of failing, so a round trip of an unmapped value comes back as
    ''' Min5.
    ''' </summary>
    Public Function getPredefinedTimeRangeFromPredefinedTimeRangeDescription(ByVal PredefinedDescription As String) As PredefinedTimeRange
        Try
            Select Case PredefinedDescription
                Case "5 Min"
                    Return PredefinedTimeRange.Min5
                Case "10 Min"
                    Return PredefinedTimeRange.Min10
                Case "15 Min"
                    Return PredefinedTimeRange.Min15
                Case "20 Min"
                    Return PredefinedTimeRange.Min20
                Case "25 Min"
                    Return PredefinedTimeRange.Min25
                Case "30 Min"
                    Return PredefinedTimeRange.Min30
                Case "45 Min"
                    Return PredefinedTimeRange.Min45
                Case "60 Min"
                    Return PredefinedTimeRange.Min60
                Case "2 Hour"
                    Return PredefinedTimeRange.Hour2
                Case "3 Hour"
                    Return PredefinedTimeRange.Hour3
                Case "4 Hour"
                    Return PredefinedTimeRange.Hour4
                Case "5 Hour"
                    Return PredefinedTimeRange.Hour5
                Case "6 Hour"
                    Return PredefinedTimeRange.Hour6
                Case "7 Hour"
                    Return PredefinedTimeRange.Hour7
                Case "8 Hour"
                    Return PredefinedTimeRange.Hour8
                Case "9 Hour"
                    Return PredefinedTimeRange.Hour9
                Case "10 Hour"
                    Return PredefinedTimeRange.Hour10
                Case Else
                    Return PredefinedTimeRange.Min5
            End Select
        Catch ex As Exception
            Return PredefinedTimeRange.Min5
        End Try
    End Function
    ''' <summary>
    ''' Covers the same 27 text and value pairs as getPredefinedReportTimeFromText, so each
    ''' description parses back to its value. Values with no text here, such as ByDateTime_Day, give
    ''' "Unknown Time Range", which that parser does not accept.
    ''' </summary>
    Public Function getPredefinedReportDescriptionFromPredefinedReportTime(ByVal ReportTime As PredefinedReportTime) As String
        Try
            Select Case ReportTime

                Case PredefinedReportTime.Today
                    Return "Today"
                Case PredefinedReportTime.Yesterday
                    Return "Yesterday"
                Case PredefinedReportTime.Last2Days
                    Return "Last 2 days"
                Case PredefinedReportTime.Last7Days
                    Return "Last 7 days"
                Case PredefinedReportTime.Last7DaysSliding
                    Return "Last 7 days Sliding"
                Case PredefinedReportTime.LastWeek
                    Return "Last week"
                Case PredefinedReportTime.Last14Days
                    Return "Last 14 days"
                Case PredefinedReportTime.Last30Days
                    Return "Last 30 days"
                Case PredefinedReportTime.LastMonth
                    Return "Last month"
                Case PredefinedReportTime.Past2Month
                    Return "Last 2 months"
                Case PredefinedReportTime.Past3Month
                    Return "Last 3 months"
                Case PredefinedReportTime.Past4Month
                    Return "Last 4 months"
                Case PredefinedReportTime.Past5Month
                    Return "Last 5 months"
                Case PredefinedReportTime.Past6Month
                    Return "Last 6 months"

                Case PredefinedReportTime.LastHour
                    Return "Last hour"
                Case PredefinedReportTime.Last2Hours
                    Return "Last 2 hours"
                Case PredefinedReportTime.Last3Hours
                    Return "Last 3 hours"
                Case PredefinedReportTime.Last6Hours
                    Return "Last 6 hours"
                Case PredefinedReportTime.Last18Hours
                    Return "Last 18 hours"
                Case PredefinedReportTime.Last12Hours
                    Return "Last 12 hours"
                Case PredefinedReportTime.Last24Hours
                    Return "Last 24 hours"
                Case PredefinedReportTime.Past48Hours
                    Return "Last 48 hours"

                Case PredefinedReportTime.Last5Minutes
                    Return "Last 5 minutes"
                Case PredefinedReportTime.Last10Minutes
                    Return "Last 10 minutes"
                Case PredefinedReportTime.Last15Minutes
                    Return "Last 15 minutes"
                Case PredefinedReportTime.Last30Minutes
                    Return "Last 30 minutes"
                Case PredefinedReportTime.Last45Minutes
                    Return "Last 45 minutes"
                Case Else
                    Return "Unknown Time Range"
            End Select
        Catch ex As Exception
            Return "Unknown Time Range"
        End Try
    End Function

    ''' <summary>
    ''' Builds a new Object array on each call, holding the report-time texts offered for selection,
    ''' with "Last 24 hours" first. It has 22 of the 27 texts that getPredefinedReportTimeFromText
    ''' knows; the "Last 2 months" to "Last 6 months" entries are left out.
    ''' </summary>
    Public Function PredefinedDataTimeRangeArray() As Array
        Dim genArray As New ArrayList
        With genArray
            .Add("Last 24 hours")
            .Add("Last 5 minutes")
            .Add("Last 10 minutes")
            .Add("Last 15 minutes")
            .Add("Last 30 minutes")
            .Add("Last 45 minutes")
            .Add("Last hour")
            .Add("Last 2 hours")
            .Add("Last 3 hours")
            .Add("Last 6 hours")
            .Add("Last 12 hours")
            .Add("Last 18 hours")
            .Add("Last 48 hours")
            .Add("Today")
            .Add("Yesterday")
            .Add("Last 2 days")
            .Add("Last 7 days")
            .Add("Last 7 days Sliding")
            .Add("Last week")
            .Add("Last 14 days")
            .Add("Last 30 days")
            .Add("Last month")

        End With
        Return genArray.ToArray
    End Function
    ''' <summary>
    ''' The 17 labels accepted by getPredefinedTimeRangeFromPredefinedTimeRangeDescription, in
    ''' ascending length from "5 Min" to "10 Hour". A new array is built on each call.
    ''' </summary>
    Public Function PredefinedTimeRangeArray() As Array
        Dim genArray As New ArrayList
        With genArray
            .Add("5 Min")
            .Add("10 Min")
            .Add("15 Min")
            .Add("20 Min")
            .Add("25 Min")
            .Add("30 Min")
            .Add("45 Min")
            .Add("60 Min")
            .Add("2 Hour")
            .Add("3 Hour")
            .Add("4 Hour")
            .Add("5 Hour")
            .Add("6 Hour")
            .Add("7 Hour")
            .Add("8 Hour")
            .Add("9 Hour")
            .Add("10 Hour")
        End With
        Return genArray.ToArray
    End Function
    ''' <summary>
    ''' Turns a report-time choice into a ReportTime that holds its bounds twice. One form is local
    ''' text from DateTime.ToString in the current culture. The other is seconds since 1970 from
    ''' DateToUtc with DatabaseType.MSSQL, which counts local wall-clock time without converting to
    ''' UTC. Only ByDateTime_Day reads Time. A value no branch handles returns a ReportTime with
    ''' nothing set, and an exception returns Nothing.
    ''' </summary>
    Public Function SetPredefinedReportTime(ByVal DefinedReportTime As PredefinedReportTime, Optional ByVal Time As DateTime = Nothing) As ReportTime
        Dim mondayOffset As Integer
        Try
            Dim NewReportTime As New ReportTime
            If DefinedReportTime = PredefinedReportTime.Today Then
                Dim DateT As New DateTime(Year(DateTime.Now), Month(DateTime.Now), Microsoft.VisualBasic.Day(DateTime.Now), 0, 0, 0)
                Dim DateT2 As New DateTime(Year(DateTime.Now), Month(DateTime.Now), Microsoft.VisualBasic.Day(DateTime.Now), 23, 59, 59)
                NewReportTime.TimeFromText = DateT.ToString
                NewReportTime.TimeToText = DateT2.ToString
                ' Start bounds go through ToShortTimeString and end bounds through
                ' ToLongTimeString, so the 23:59:59 ends keep their seconds. Every start in this
                ' function is built with zero seconds, so the shorter pattern loses nothing there.
                NewReportTime.TimeFrom = DateToUtc(CStr(DateT.Month), CStr(DateT.Day()), DateT.ToShortTimeString, CStr(DateT.Year()), DatabaseType.MSSQL)
                NewReportTime.TimeTo = DateToUtc(CStr(DateT2.Month), CStr(DateT2.Day()), DateT2.ToLongTimeString, CStr(DateT2.Year()), DatabaseType.MSSQL)

            ElseIf DefinedReportTime = PredefinedReportTime.Yesterday Then
                ' Yesterday: both bounds start from today's midnight minus one day, giving
                ' yesterday from 00:00:00 to 23:59:59.
                Dim DateT As New DateTime(Year(DateTime.Now), Month(DateTime.Now), Microsoft.VisualBasic.Day(DateTime.Now), 0, 0, 0)
                DateT = DateT.AddDays(-1)
                Dim DateT2 As New DateTime(Year(DateTime.Now), Month(DateTime.Now), Microsoft.VisualBasic.Day(DateTime.Now), 0, 0, 0)
                DateT2 = DateT2.AddDays(-1)

                Dim DateTt As New DateTime(Year(DateT), Month(DateT.ToShortDateString), Microsoft.VisualBasic.Day(DateT.ToShortDateString), 0, 0, 0)
                Dim DateT2t As New DateTime(Year(DateT2), Month(DateT2.ToShortDateString), Microsoft.VisualBasic.Day(DateT2.ToShortDateString), 23, 59, 59)

                NewReportTime.TimeFromText = DateTt.ToString
                NewReportTime.TimeToText = DateT2t.ToString
                NewReportTime.TimeFrom = DateToUtc(CStr(DateTt.Month), CStr(DateTt.Day()), DateTt.ToShortTimeString, CStr(DateTt.Year()), DatabaseType.MSSQL)
                NewReportTime.TimeTo = DateToUtc(CStr(DateT2t.Month), CStr(DateT2t.Day()), DateT2t.ToLongTimeString, CStr(DateT2t.Year()), DatabaseType.MSSQL)

            ElseIf DefinedReportTime = PredefinedReportTime.Last2Days Then
                ' Last2Days: runs from midnight two days ago to today at 23:59:59, covering the
                ' day before yesterday, yesterday and today.
                Dim DateT As New DateTime(Year(DateTime.Now), Month(DateTime.Now), Microsoft.VisualBasic.Day(DateTime.Now), 0, 0, 0)
                DateT = DateT.AddDays(-2)
                Dim DateTt As New DateTime(Year(DateT), Month(DateT.ToShortDateString), Microsoft.VisualBasic.Day(DateT.ToShortDateString), 0, 0, 0)

                Dim DateT2 As New DateTime(Year(DateTime.Now), Month(DateTime.Now), Microsoft.VisualBasic.Day(DateTime.Now), 23, 59, 59)

                NewReportTime.TimeFromText = DateTt.ToString
                NewReportTime.TimeToText = DateT2.ToString
                NewReportTime.TimeFrom = DateToUtc(CStr(DateTt.Month), CStr(DateTt.Day()), DateTt.ToShortTimeString, CStr(DateTt.Year()), DatabaseType.MSSQL)
                NewReportTime.TimeTo = DateToUtc(CStr(DateT2.Month), CStr(DateT2.Day()), DateT2.ToLongTimeString, CStr(DateT2.Year()), DatabaseType.MSSQL)

            ElseIf DefinedReportTime = PredefinedReportTime.Last7Days Then


                ' Last7Days: runs from midnight seven days ago to today at 23:59:59, so it spans
                ' today and the seven days before it. getLast7days above instead ends yesterday.
                Dim DateT As New DateTime(Year(DateTime.Now), Month(DateTime.Now), Microsoft.VisualBasic.Day(DateTime.Now), 0, 0, 0)
                DateT = DateT.AddDays(-7)
                Dim DateT2 As DateTime = DateTime.Now
                Dim DateTt As New DateTime(Year(DateT), Month(DateT), Microsoft.VisualBasic.Day(DateT), 0, 0, 0)
                Dim DateT2t As New DateTime(Year(DateT2), Month(DateT2), Microsoft.VisualBasic.Day(DateT2), 23, 59, 59)
                NewReportTime.TimeFromText = DateTt.ToString
                NewReportTime.TimeToText = DateT2t.ToString
                NewReportTime.TimeFrom = DateToUtc(CStr(DateTt.Month), CStr(DateTt.Day()), DateTt.ToShortTimeString, CStr(DateTt.Year()), DatabaseType.MSSQL)
                NewReportTime.TimeTo = DateToUtc(CStr(DateT2t.Month), CStr(DateT2t.Day()), DateT2t.ToLongTimeString, CStr(DateT2t.Year()), DatabaseType.MSSQL)
                NewReportTime.TimeTo = DateToUtc(CStr(DateT2t.Month), CStr(DateT2t.Day()), DateT2t.ToLongTimeString, CStr(DateT2t.Year()), DatabaseType.MSSQL)
            ElseIf DefinedReportTime = PredefinedReportTime.Last7DaysSliding Then


                ' Last7DaysSliding: the current time, cut to the minute, is the end, and the start
                ' is exactly seven days earlier at the same clock time.
                Dim DateT2 As New DateTime(Year(DateTime.Now), Month(DateTime.Now), Microsoft.VisualBasic.Day(DateTime.Now), Hour(DateTime.Now), Minute(DateTime.Now), 0)
                Dim DateT As DateTime = DateT2.AddDays(-7)
                NewReportTime.TimeFromText = DateT.ToString
                NewReportTime.TimeToText = DateT2.ToString
                NewReportTime.TimeFrom = DateToUtc(CStr(DateT.Month), CStr(DateT.Day()), DateT.ToShortTimeString, CStr(DateT.Year()), DatabaseType.MSSQL)
                NewReportTime.TimeTo = DateToUtc(CStr(DateT2.Month), CStr(DateT2.Day()), DateT2.ToShortTimeString, CStr(DateT2.Year()), DatabaseType.MSSQL)

            ElseIf DefinedReportTime = PredefinedReportTime.LastWeek Then
                ' LastWeek: mondayOffset moves today back to this week's Monday, and the extra -7
                ' days reaches the Monday before. On a Wednesday the offset is -2, so the start is
                ' nine days back at 00:00:00. The end is six days after that start, the following
                ' Sunday, at 23:59:59. On a Monday the result is the seven days ending yesterday.
                Dim DateT As New DateTime(Year(DateTime.Now), Month(DateTime.Now), Microsoft.VisualBasic.Day(DateTime.Now), 0, 0, 0)
                mondayOffset = 0
                Select Case DateT.DayOfWeek
                    Case DayOfWeek.Monday
                        mondayOffset = 0
                    Case DayOfWeek.Tuesday
                        mondayOffset = -1
                    Case DayOfWeek.Wednesday
                        mondayOffset = -2
                    Case DayOfWeek.Thursday
                        mondayOffset = -3
                    Case DayOfWeek.Friday
                        mondayOffset = -4
                    Case DayOfWeek.Saturday
                        mondayOffset = -5
                    Case DayOfWeek.Sunday
                        mondayOffset = -6
                End Select


                DateT = DateT.AddDays(-7 + mondayOffset)
                Dim DateTt As New DateTime(Year(DateT), Month(DateT), Microsoft.VisualBasic.Day(DateT), 0, 0, 0)
                Dim DateT2t As DateTime = DateT.AddDays(6)
                Dim DateT22t As New DateTime(Year(DateT2t), Month(DateT2t), Microsoft.VisualBasic.Day(DateT2t), 23, 59, 59)
                NewReportTime.TimeFromText = DateTt.ToString
                NewReportTime.TimeToText = DateT22t.ToString
                NewReportTime.TimeFrom = DateToUtc(CStr(DateTt.Month), CStr(DateTt.Day()), DateTt.ToShortTimeString, CStr(DateTt.Year()), DatabaseType.MSSQL)
                NewReportTime.TimeTo = DateToUtc(CStr(DateT22t.Month), CStr(DateT22t.Day()), DateT22t.ToLongTimeString, CStr(DateT22t.Year()), DatabaseType.MSSQL)

            ElseIf DefinedReportTime = PredefinedReportTime.Last14Days Then


                ' Last14Days: runs from midnight fourteen days ago to yesterday at 23:59:59,
                ' fourteen whole days not counting today.
                Dim DateT As New DateTime(Year(DateTime.Now), Month(DateTime.Now), Microsoft.VisualBasic.Day(DateTime.Now), 0, 0, 0)
                DateT = DateT.AddDays(-14)
                Dim DateT2 As DateTime = DateTime.Now
                DateT2 = DateT2.AddDays(-1)
                Dim DateTt As New DateTime(Year(DateT), Month(DateT), Microsoft.VisualBasic.Day(DateT), 0, 0, 0)
                Dim DateT2t As New DateTime(Year(DateT2), Month(DateT2), Microsoft.VisualBasic.Day(DateT2), 23, 59, 59)

                NewReportTime.TimeFromText = DateTt.ToString
                NewReportTime.TimeToText = DateT2t.ToString
                NewReportTime.TimeFrom = DateToUtc(CStr(DateTt.Month), CStr(DateTt.Day()), DateTt.ToShortTimeString, CStr(DateTt.Year()), DatabaseType.MSSQL)
                NewReportTime.TimeTo = DateToUtc(CStr(DateT2t.Month), CStr(DateT2t.Day()), DateT2t.ToLongTimeString, CStr(DateT2t.Year()), DatabaseType.MSSQL)

            ElseIf DefinedReportTime = PredefinedReportTime.LastMonth Then

                ' LastMonth: the calendar month before the current one, from day 1 at 00:00:00 to
                ' its last day at 23:59:59.
                Dim DateT As DateTime = DateTime.Now
                DateT = DateT.AddMonths(-1)
                Dim DateTt As New DateTime(Year(DateT), Month(DateT), 1, 0, 0, 0)
                Dim DateT2t As New DateTime(Year(DateT), Month(DateT), DateTime.DaysInMonth(DateT.Year, DateT.Month), 23, 59, 59)

                NewReportTime.TimeFromText = DateTt.ToString
                NewReportTime.TimeToText = DateT2t.ToString
                NewReportTime.TimeFrom = DateToUtc(CStr(DateTt.Month), CStr(DateTt.Day()), DateTt.ToShortTimeString, CStr(DateTt.Year()), DatabaseType.MSSQL)
                NewReportTime.TimeTo = DateToUtc(CStr(DateT2t.Month), CStr(DateT2t.Day()), DateT2t.ToLongTimeString, CStr(DateT2t.Year()), DatabaseType.MSSQL)

            ElseIf DefinedReportTime = PredefinedReportTime.Past2Month Then


                ' PastNMonth branches: run from day 1 of the month N months back to the last day
                ' of the previous month, so N whole calendar months not counting the current one.
                ' For example, Past3Month called in May covers February through April.
                Dim DateT As DateTime = DateTime.Now
                DateT = DateT.AddMonths(-2)
                Dim DateT2 As DateTime = DateTime.Now
                DateT2 = DateT2.AddMonths(-1)
                Dim DateTt As New DateTime(Year(DateT), Month(DateT), 1, 0, 0, 0)
                Dim DateT2t As New DateTime(Year(DateT2), Month(DateT2), DateTime.DaysInMonth(DateT2.Year, DateT2.Month), 23, 59, 59)
                NewReportTime.TimeFromText = DateTt.ToString
                NewReportTime.TimeToText = DateT2t.ToString
                NewReportTime.TimeFrom = DateToUtc(CStr(DateTt.Month), CStr(DateTt.Day()), DateTt.ToShortTimeString, CStr(DateTt.Year()), DatabaseType.MSSQL)
                NewReportTime.TimeTo = DateToUtc(CStr(DateT2t.Month), CStr(DateT2t.Day()), DateT2t.ToLongTimeString, CStr(DateT2t.Year()), DatabaseType.MSSQL)
            ElseIf DefinedReportTime = PredefinedReportTime.Past3Month Then


                Dim DateT As DateTime = DateTime.Now
                DateT = DateT.AddMonths(-3)
                Dim DateT2 As DateTime = DateTime.Now
                DateT2 = DateT2.AddMonths(-1)
                Dim DateTt As New DateTime(Year(DateT), Month(DateT), 1, 0, 0, 0)
                Dim DateT2t As New DateTime(Year(DateT2), Month(DateT2), DateTime.DaysInMonth(DateT2.Year, DateT2.Month), 23, 59, 59)
                NewReportTime.TimeFromText = DateTt.ToString
                NewReportTime.TimeToText = DateT2t.ToString
                NewReportTime.TimeFrom = DateToUtc(CStr(DateTt.Month), CStr(DateTt.Day()), DateTt.ToShortTimeString, CStr(DateTt.Year()), DatabaseType.MSSQL)
                NewReportTime.TimeTo = DateToUtc(CStr(DateT2t.Month), CStr(DateT2t.Day()), DateT2t.ToLongTimeString, CStr(DateT2t.Year()), DatabaseType.MSSQL)
            ElseIf DefinedReportTime = PredefinedReportTime.Past4Month Then

                Dim DateT As DateTime = DateTime.Now
                DateT = DateT.AddMonths(-4)
                Dim DateT2 As DateTime = DateTime.Now
                DateT2 = DateT2.AddMonths(-1)
                Dim DateTt As New DateTime(Year(DateT), Month(DateT), 1, 0, 0, 0)
                Dim DateT2t As New DateTime(Year(DateT2), Month(DateT2), DateTime.DaysInMonth(DateT2.Year, DateT2.Month), 23, 59, 59)
                NewReportTime.TimeFromText = DateTt.ToString
                NewReportTime.TimeToText = DateT2t.ToString
                NewReportTime.TimeFrom = DateToUtc(CStr(DateTt.Month), CStr(DateTt.Day()), DateTt.ToShortTimeString, CStr(DateTt.Year()), DatabaseType.MSSQL)
                NewReportTime.TimeTo = DateToUtc(CStr(DateT2t.Month), CStr(DateT2t.Day()), DateT2t.ToLongTimeString, CStr(DateT2t.Year()), DatabaseType.MSSQL)
            ElseIf DefinedReportTime = PredefinedReportTime.Past5Month Then

                Dim DateT As DateTime = DateTime.Now
                DateT = DateT.AddMonths(-5)
                Dim DateT2 As DateTime = DateTime.Now
                DateT2 = DateT2.AddMonths(-1)
                Dim DateTt As New DateTime(Year(DateT), Month(DateT), 1, 0, 0, 0)
                Dim DateT2t As New DateTime(Year(DateT2), Month(DateT2), DateTime.DaysInMonth(DateT2.Year, DateT2.Month), 23, 59, 59)
                NewReportTime.TimeFromText = DateTt.ToString
                NewReportTime.TimeToText = DateT2t.ToString
                NewReportTime.TimeFrom = DateToUtc(CStr(DateTt.Month), CStr(DateTt.Day()), DateTt.ToShortTimeString, CStr(DateTt.Year()), DatabaseType.MSSQL)
                NewReportTime.TimeTo = DateToUtc(CStr(DateT2t.Month), CStr(DateT2t.Day()), DateT2t.ToLongTimeString, CStr(DateT2t.Year()), DatabaseType.MSSQL)
            ElseIf DefinedReportTime = PredefinedReportTime.Past6Month Then
                Dim DateT As DateTime = DateTime.Now
                DateT = DateT.AddMonths(-6)
                Dim DateT2 As DateTime = DateTime.Now
                DateT2 = DateT2.AddMonths(-1)
                Dim DateTt As New DateTime(Year(DateT), Month(DateT), 1, 0, 0, 0)
                Dim DateT2t As New DateTime(Year(DateT2), Month(DateT2), DateTime.DaysInMonth(DateT2.Year, DateT2.Month), 23, 59, 59)
                NewReportTime.TimeFromText = DateTt.ToString
                NewReportTime.TimeToText = DateT2t.ToString
                NewReportTime.TimeFrom = DateToUtc(CStr(DateTt.Month), CStr(DateTt.Day()), DateTt.ToShortTimeString, CStr(DateTt.Year()), DatabaseType.MSSQL)
                NewReportTime.TimeTo = DateToUtc(CStr(DateT2t.Month), CStr(DateT2t.Day()), DateT2t.ToLongTimeString, CStr(DateT2t.Year()), DatabaseType.MSSQL)


            ElseIf DefinedReportTime = PredefinedReportTime.Last30Days Then

                ' Last30Days: DateT is yesterday and DateT2 is thirty days ago, so the range runs
                ' from midnight thirty days back to yesterday at 23:59:59, thirty whole days. Here
                ' DateT2 feeds the start and DateT the end, the reverse of the other branches.
                Dim DateT As New DateTime(Year(DateTime.Now), Month(DateTime.Now), Microsoft.VisualBasic.Day(DateTime.Now), 0, 0, 0)
                DateT = DateT.AddDays(-1)
                Dim DateT2 As DateTime = DateTime.Now
                DateT2 = DateT2.AddDays(-30)
                Dim DateTt As New DateTime(Year(DateT2), Month(DateT2.ToShortDateString), Microsoft.VisualBasic.Day(DateT2.ToShortDateString), 0, 0, 0)

                Dim DateT2t As New DateTime(Year(DateT), Month(DateT), Microsoft.VisualBasic.Day(DateT), 23, 59, 59)
                NewReportTime.TimeFromText = DateTt.ToString
                NewReportTime.TimeToText = DateT2t.ToString
                NewReportTime.TimeFrom = DateToUtc(CStr(DateTt.Month), CStr(DateTt.Day()), DateTt.ToShortTimeString, CStr(DateTt.Year()), DatabaseType.MSSQL)
                NewReportTime.TimeTo = DateToUtc(CStr(DateT2t.Month), CStr(DateT2t.Day()), DateT2t.ToLongTimeString, CStr(DateT2t.Year()), DatabaseType.MSSQL)


            ElseIf DefinedReportTime = PredefinedReportTime.LastHour Then

                ' LastHour and the fixed-length branches after it share one pattern. The current
                ' time is cut to the minute and stepped back by the span to get the start. It is
                ' then stepped forward again and one second is removed to get the end. At
                ' 14:37:25, LastHour gives 13:37:00 to 14:36:59, so the current partial minute is
                ' left out.
                Dim DateT As New DateTime(Year(DateTime.Now), Month(DateTime.Now), Microsoft.VisualBasic.Day(DateTime.Now), DateTime.Now.Hour, DateTime.Now.Minute, 0)
                DateT = DateT.AddHours(-1)
                ' The start has to be captured here, before DateT is moved forward on the next
                ' line, because the same variable is reused for the end.
                Dim DateTt As New DateTime(Year(DateT), Month(DateT.ToShortDateString), Microsoft.VisualBasic.Day(DateT.ToShortDateString), DateT.Hour, DateT.Minute, 0)
                DateT = DateT.AddHours(1)
                DateT = DateT.AddSeconds(-1)
                Dim DateT2t As DateTime = DateT

                NewReportTime.TimeFromText = DateTt.ToString
                NewReportTime.TimeToText = DateT2t.ToString
                NewReportTime.TimeFrom = DateToUtc(CStr(DateTt.Month), CStr(DateTt.Day()), DateTt.ToShortTimeString, CStr(DateTt.Year()), DatabaseType.MSSQL)
                NewReportTime.TimeTo = DateToUtc(CStr(DateT2t.Month), CStr(DateT2t.Day()), DateT2t.ToLongTimeString, CStr(DateT2t.Year()), DatabaseType.MSSQL)


            ElseIf DefinedReportTime = PredefinedReportTime.Last2Hours Then

                Dim DateT As New DateTime(Year(DateTime.Now), Month(DateTime.Now), Microsoft.VisualBasic.Day(DateTime.Now), DateTime.Now.Hour, DateTime.Now.Minute, 0)
                DateT = DateT.AddHours(-2)
                Dim DateTt As New DateTime(Year(DateT), Month(DateT.ToShortDateString), Microsoft.VisualBasic.Day(DateT.ToShortDateString), DateT.Hour, DateT.Minute, 0)
                DateT = DateT.AddHours(2)
                DateT = DateT.AddSeconds(-1)
                Dim DateT2t As DateTime = DateT

                NewReportTime.TimeFromText = DateTt.ToString
                NewReportTime.TimeToText = DateT2t.ToString
                NewReportTime.TimeFrom = DateToUtc(CStr(DateTt.Month), CStr(DateTt.Day()), DateTt.ToShortTimeString, CStr(DateTt.Year()), DatabaseType.MSSQL)
                NewReportTime.TimeTo = DateToUtc(CStr(DateT2t.Month), CStr(DateT2t.Day()), DateT2t.ToLongTimeString, CStr(DateT2t.Year()), DatabaseType.MSSQL)

            ElseIf DefinedReportTime = PredefinedReportTime.Last3Hours Then

                Dim DateT As New DateTime(Year(DateTime.Now), Month(DateTime.Now), Microsoft.VisualBasic.Day(DateTime.Now), DateTime.Now.Hour, DateTime.Now.Minute, 0)
                DateT = DateT.AddHours(-3)
                Dim DateTt As New DateTime(Year(DateT), Month(DateT.ToShortDateString), Microsoft.VisualBasic.Day(DateT.ToShortDateString), DateT.Hour, DateT.Minute, 0)
                DateT = DateT.AddHours(3)
                DateT = DateT.AddSeconds(-1)
                Dim DateT2t As DateTime = DateT

                NewReportTime.TimeFromText = DateTt.ToString
                NewReportTime.TimeToText = DateT2t.ToString
                NewReportTime.TimeFrom = DateToUtc(CStr(DateTt.Month), CStr(DateTt.Day()), DateTt.ToShortTimeString, CStr(DateTt.Year()), DatabaseType.MSSQL)
                NewReportTime.TimeTo = DateToUtc(CStr(DateT2t.Month), CStr(DateT2t.Day()), DateT2t.ToLongTimeString, CStr(DateT2t.Year()), DatabaseType.MSSQL)
            ElseIf DefinedReportTime = PredefinedReportTime.Last6Hours Then

                Dim DateT As New DateTime(Year(DateTime.Now), Month(DateTime.Now), Microsoft.VisualBasic.Day(DateTime.Now), DateTime.Now.Hour, DateTime.Now.Minute, 0)
                DateT = DateT.AddHours(-6)
                Dim DateTt As New DateTime(Year(DateT), Month(DateT.ToShortDateString), Microsoft.VisualBasic.Day(DateT.ToShortDateString), DateT.Hour, DateT.Minute, 0)
                DateT = DateT.AddHours(6)
                DateT = DateT.AddSeconds(-1)
                Dim DateT2t As DateTime = DateT

                NewReportTime.TimeFromText = DateTt.ToString
                NewReportTime.TimeToText = DateT2t.ToString
                NewReportTime.TimeFrom = DateToUtc(CStr(DateTt.Month), CStr(DateTt.Day()), DateTt.ToShortTimeString, CStr(DateTt.Year()), DatabaseType.MSSQL)
                NewReportTime.TimeTo = DateToUtc(CStr(DateT2t.Month), CStr(DateT2t.Day()), DateT2t.ToLongTimeString, CStr(DateT2t.Year()), DatabaseType.MSSQL)
            ElseIf DefinedReportTime = PredefinedReportTime.Last12Hours Then

                Dim DateT As New DateTime(Year(DateTime.Now), Month(DateTime.Now), Microsoft.VisualBasic.Day(DateTime.Now), DateTime.Now.Hour, DateTime.Now.Minute, 0)
                DateT = DateT.AddHours(-12)
                Dim DateTt As New DateTime(Year(DateT), Month(DateT.ToShortDateString), Microsoft.VisualBasic.Day(DateT.ToShortDateString), DateT.Hour, DateT.Minute, 0)
                DateT = DateT.AddHours(12)
                DateT = DateT.AddSeconds(-1)
                Dim DateT2t As DateTime = DateT

                NewReportTime.TimeFromText = DateTt.ToString
                NewReportTime.TimeToText = DateT2t.ToString
                NewReportTime.TimeFrom = DateToUtc(CStr(DateTt.Month), CStr(DateTt.Day()), DateTt.ToShortTimeString, CStr(DateTt.Year()), DatabaseType.MSSQL)
                NewReportTime.TimeTo = DateToUtc(CStr(DateT2t.Month), CStr(DateT2t.Day()), DateT2t.ToLongTimeString, CStr(DateT2t.Year()), DatabaseType.MSSQL)

            ElseIf DefinedReportTime = PredefinedReportTime.Last18Hours Then


                Dim DateT As New DateTime(Year(DateTime.Now), Month(DateTime.Now), Microsoft.VisualBasic.Day(DateTime.Now), DateTime.Now.Hour, DateTime.Now.Minute, 0)
                DateT = DateT.AddHours(-18)
                Dim DateTt As New DateTime(Year(DateT), Month(DateT.ToShortDateString), Microsoft.VisualBasic.Day(DateT.ToShortDateString), DateT.Hour, DateT.Minute, 0)
                DateT = DateT.AddHours(18)
                DateT = DateT.AddSeconds(-1)
                Dim DateT2t As DateTime = DateT

                NewReportTime.TimeFromText = DateTt.ToString
                NewReportTime.TimeToText = DateT2t.ToString
                NewReportTime.TimeFrom = DateToUtc(CStr(DateTt.Month), CStr(DateTt.Day()), DateTt.ToShortTimeString, CStr(DateTt.Year()), DatabaseType.MSSQL)
                NewReportTime.TimeTo = DateToUtc(CStr(DateT2t.Month), CStr(DateT2t.Day()), DateT2t.ToLongTimeString, CStr(DateT2t.Year()), DatabaseType.MSSQL)

            ElseIf DefinedReportTime = PredefinedReportTime.Last24Hours Then


                ' DateTime arithmetic here ignores daylight-saving changes, so the start is 24
                ' wall-clock hours back in local time. Today, by contrast, always starts at
                ' midnight.
                Dim DateT As New DateTime(Year(DateTime.Now), Month(DateTime.Now), Microsoft.VisualBasic.Day(DateTime.Now), DateTime.Now.Hour, DateTime.Now.Minute, 0)
                DateT = DateT.AddHours(-24)
                Dim DateTt As New DateTime(Year(DateT), Month(DateT.ToShortDateString), Microsoft.VisualBasic.Day(DateT.ToShortDateString), DateT.Hour, DateT.Minute, 0)
                DateT = DateT.AddHours(24)
                DateT = DateT.AddSeconds(-1)
                Dim DateT2t As DateTime = DateT

                NewReportTime.TimeFromText = DateTt.ToString
                NewReportTime.TimeToText = DateT2t.ToString
                NewReportTime.TimeFrom = DateToUtc(CStr(DateTt.Month), CStr(DateTt.Day()), DateTt.ToShortTimeString, CStr(DateTt.Year()), DatabaseType.MSSQL)
                NewReportTime.TimeTo = DateToUtc(CStr(DateT2t.Month), CStr(DateT2t.Day()), DateT2t.ToLongTimeString, CStr(DateT2t.Year()), DatabaseType.MSSQL)

            ElseIf DefinedReportTime = PredefinedReportTime.Past48Hours Then


                Dim DateT As New DateTime(Year(DateTime.Now), Month(DateTime.Now), Microsoft.VisualBasic.Day(DateTime.Now), DateTime.Now.Hour, DateTime.Now.Minute, 0)
                DateT = DateT.AddHours(-48)
                Dim DateTt As New DateTime(Year(DateT), Month(DateT.ToShortDateString), Microsoft.VisualBasic.Day(DateT.ToShortDateString), DateT.Hour, DateT.Minute, 0)
                DateT = DateT.AddHours(48)
                DateT = DateT.AddSeconds(-1)
                Dim DateT2t As DateTime = DateT

                NewReportTime.TimeFromText = DateTt.ToString
                NewReportTime.TimeToText = DateT2t.ToString
                NewReportTime.TimeFrom = DateToUtc(CStr(DateTt.Month), CStr(DateTt.Day()), DateTt.ToShortTimeString, CStr(DateTt.Year()), DatabaseType.MSSQL)
                NewReportTime.TimeTo = DateToUtc(CStr(DateT2t.Month), CStr(DateT2t.Day()), DateT2t.ToLongTimeString, CStr(DateT2t.Year()), DatabaseType.MSSQL)
            ElseIf DefinedReportTime = PredefinedReportTime.Last5Minutes Then


                ' The minute branches use the same cut-to-minute pattern with AddMinutes. At
                ' 14:37:25, the five-minute range is 14:32:00 to 14:36:59.
                Dim DateT As New DateTime(Year(DateTime.Now), Month(DateTime.Now), Microsoft.VisualBasic.Day(DateTime.Now), DateTime.Now.Hour, DateTime.Now.Minute, 0)
                DateT = DateT.AddMinutes(-5)
                Dim DateTt As New DateTime(Year(DateT), Month(DateT.ToShortDateString), Microsoft.VisualBasic.Day(DateT.ToShortDateString), DateT.Hour, DateT.Minute, 0)
                DateT = DateT.AddMinutes(5)
                DateT = DateT.AddSeconds(-1)
                Dim DateT2t As DateTime = DateT

                NewReportTime.TimeFromText = DateTt.ToString
                NewReportTime.TimeToText = DateT2t.ToString
                NewReportTime.TimeFrom = DateToUtc(CStr(DateTt.Month), CStr(DateTt.Day()), DateTt.ToShortTimeString, CStr(DateTt.Year()), DatabaseType.MSSQL)
                NewReportTime.TimeTo = DateToUtc(CStr(DateT2t.Month), CStr(DateT2t.Day()), DateT2t.ToLongTimeString, CStr(DateT2t.Year()), DatabaseType.MSSQL)
            ElseIf DefinedReportTime = PredefinedReportTime.Last10Minutes Then

                Dim DateT As New DateTime(Year(DateTime.Now), Month(DateTime.Now), Microsoft.VisualBasic.Day(DateTime.Now), DateTime.Now.Hour, DateTime.Now.Minute, 0)
                DateT = DateT.AddMinutes(-10)
                Dim DateTt As New DateTime(Year(DateT), Month(DateT.ToShortDateString), Microsoft.VisualBasic.Day(DateT.ToShortDateString), DateT.Hour, DateT.Minute, 0)
                DateT = DateT.AddMinutes(10)
                DateT = DateT.AddSeconds(-1)
                Dim DateT2t As DateTime = DateT

                NewReportTime.TimeFromText = DateTt.ToString
                NewReportTime.TimeToText = DateT2t.ToString
                NewReportTime.TimeFrom = DateToUtc(CStr(DateTt.Month), CStr(DateTt.Day()), DateTt.ToShortTimeString, CStr(DateTt.Year()), DatabaseType.MSSQL)
                NewReportTime.TimeTo = DateToUtc(CStr(DateT2t.Month), CStr(DateT2t.Day()), DateT2t.ToLongTimeString, CStr(DateT2t.Year()), DatabaseType.MSSQL)
            ElseIf DefinedReportTime = PredefinedReportTime.Last15Minutes Then


                Dim DateT As New DateTime(Year(DateTime.Now), Month(DateTime.Now), Microsoft.VisualBasic.Day(DateTime.Now), DateTime.Now.Hour, DateTime.Now.Minute, 0)
                DateT = DateT.AddMinutes(-15)
                Dim DateTt As New DateTime(Year(DateT), Month(DateT.ToShortDateString), Microsoft.VisualBasic.Day(DateT.ToShortDateString), DateT.Hour, DateT.Minute, 0)
                DateT = DateT.AddMinutes(15)
                DateT = DateT.AddSeconds(-1)
                Dim DateT2t As DateTime = DateT

                NewReportTime.TimeFromText = DateTt.ToString
                NewReportTime.TimeToText = DateT2t.ToString
                NewReportTime.TimeFrom = DateToUtc(CStr(DateTt.Month), CStr(DateTt.Day()), DateTt.ToShortTimeString, CStr(DateTt.Year()), DatabaseType.MSSQL)
                NewReportTime.TimeTo = DateToUtc(CStr(DateT2t.Month), CStr(DateT2t.Day()), DateT2t.ToLongTimeString, CStr(DateT2t.Year()), DatabaseType.MSSQL)

            ElseIf DefinedReportTime = PredefinedReportTime.Last30Minutes Then


                Dim DateT As New DateTime(Year(DateTime.Now), Month(DateTime.Now), Microsoft.VisualBasic.Day(DateTime.Now), DateTime.Now.Hour, DateTime.Now.Minute, 0)
                DateT = DateT.AddMinutes(-30)
                Dim DateTt As New DateTime(Year(DateT), Month(DateT.ToShortDateString), Microsoft.VisualBasic.Day(DateT.ToShortDateString), DateT.Hour, DateT.Minute, 0)
                DateT = DateT.AddMinutes(30)
                DateT = DateT.AddSeconds(-1)
                Dim DateT2t As DateTime = DateT

                NewReportTime.TimeFromText = DateTt.ToString
                NewReportTime.TimeToText = DateT2t.ToString
                NewReportTime.TimeFrom = DateToUtc(CStr(DateTt.Month), CStr(DateTt.Day()), DateTt.ToShortTimeString, CStr(DateTt.Year()), DatabaseType.MSSQL)
                NewReportTime.TimeTo = DateToUtc(CStr(DateT2t.Month), CStr(DateT2t.Day()), DateT2t.ToLongTimeString, CStr(DateT2t.Year()), DatabaseType.MSSQL)


            ElseIf DefinedReportTime = PredefinedReportTime.Last45Minutes Then


                Dim DateT As New DateTime(Year(DateTime.Now), Month(DateTime.Now), Microsoft.VisualBasic.Day(DateTime.Now), DateTime.Now.Hour, DateTime.Now.Minute, 0)
                DateT = DateT.AddMinutes(-45)
                Dim DateTt As New DateTime(Year(DateT), Month(DateT.ToShortDateString), Microsoft.VisualBasic.Day(DateT.ToShortDateString), DateT.Hour, DateT.Minute, 0)
                DateT = DateT.AddMinutes(45)
                DateT = DateT.AddSeconds(-1)
                Dim DateT2t As DateTime = DateT

                NewReportTime.TimeFromText = DateTt.ToString
                NewReportTime.TimeToText = DateT2t.ToString
                NewReportTime.TimeFrom = DateToUtc(CStr(DateTt.Month), CStr(DateTt.Day()), DateTt.ToShortTimeString, CStr(DateTt.Year()), DatabaseType.MSSQL)
                NewReportTime.TimeTo = DateToUtc(CStr(DateT2t.Month), CStr(DateT2t.Day()), DateT2t.ToLongTimeString, CStr(DateT2t.Year()), DatabaseType.MSSQL)

            ElseIf DefinedReportTime = PredefinedReportTime.ByDateTime_Day Then
                ' ByDateTime_Day: the whole calendar day that contains Time, from 00:00:00 to
                ' 23:59:59. This is the only choice that needs the Time argument.
                Dim DateT As DateTime = Time
                Dim DateT2t As New DateTime(Year(DateT), Month(DateT.ToShortDateString), Microsoft.VisualBasic.Day(DateT.ToShortDateString), 0, 0, 0)
                Dim DateT3t As New DateTime(Year(DateT), Month(DateT.ToShortDateString), Microsoft.VisualBasic.Day(DateT.ToShortDateString), 23, 59, 59)
                NewReportTime.TimeFromText = DateT2t.ToString
                NewReportTime.TimeToText = DateT3t.ToString
                NewReportTime.TimeFrom = DateToUtc(CStr(DateT2t.Month), CStr(DateT2t.Day()), DateT2t.ToShortTimeString, CStr(DateT2t.Year()), DatabaseType.MSSQL)
                NewReportTime.TimeTo = DateToUtc(CStr(DateT3t.Month), CStr(DateT3t.Day()), DateT3t.ToLongTimeString, CStr(DateT3t.Year()), DatabaseType.MSSQL)

            End If
            Return NewReportTime
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Builds a forward window from Time, ending at Time plus the chosen span. Unlike
    ''' SetPredefinedReportTime, it also fills TimeFromDate and TimeToDate with the exact DateTimes.
    ''' For 10:15:40 with Hour2, the end is 12:15:40. TimeFrom and TimeTo go through
    ''' ToShortTimeString, which in usual patterns has no seconds, so they count from 10:15 and
    ''' 12:15. An omitted Time is DateTime.MinValue.
    ''' </summary>
    Public Function SetPredefinedTimeRange(ByVal DefinedtimeRange As PredefinedTimeRange, Optional ByVal Time As DateTime = Nothing) As ReportTime
        Dim DateT1, DateT2 As DateTime
        Try
            DateT1 = Time
            Dim NewReportTime As New ReportTime
            If DefinedtimeRange = PredefinedTimeRange.Min5 Then
                DateT2 = DateT1.AddMinutes(5)
            ElseIf DefinedtimeRange = PredefinedTimeRange.Min10 Then
                DateT2 = DateT1.AddMinutes(10)
            ElseIf DefinedtimeRange = PredefinedTimeRange.Min15 Then
                DateT2 = DateT1.AddMinutes(15)
            ElseIf DefinedtimeRange = PredefinedTimeRange.Min20 Then
                DateT2 = DateT1.AddMinutes(20)
            ElseIf DefinedtimeRange = PredefinedTimeRange.Min25 Then
                DateT2 = DateT1.AddMinutes(25)
            ElseIf DefinedtimeRange = PredefinedTimeRange.Min30 Then
                DateT2 = DateT1.AddMinutes(30)
            ElseIf DefinedtimeRange = PredefinedTimeRange.Min45 Then
                DateT2 = DateT1.AddMinutes(45)
            ElseIf DefinedtimeRange = PredefinedTimeRange.Min60 Then
                DateT2 = DateT1.AddMinutes(60)
            ElseIf DefinedtimeRange = PredefinedTimeRange.Hour2 Then
                DateT2 = DateT1.AddHours(2)
            ElseIf DefinedtimeRange = PredefinedTimeRange.Hour3 Then
                DateT2 = DateT1.AddHours(3)
            ElseIf DefinedtimeRange = PredefinedTimeRange.Hour4 Then
                DateT2 = DateT1.AddHours(4)
            ElseIf DefinedtimeRange = PredefinedTimeRange.Hour5 Then
                DateT2 = DateT1.AddHours(5)
            ElseIf DefinedtimeRange = PredefinedTimeRange.Hour6 Then
                DateT2 = DateT1.AddHours(6)
            ElseIf DefinedtimeRange = PredefinedTimeRange.Hour7 Then
                DateT2 = DateT1.AddHours(7)
            ElseIf DefinedtimeRange = PredefinedTimeRange.Hour8 Then
                DateT2 = DateT1.AddHours(8)
            ElseIf DefinedtimeRange = PredefinedTimeRange.Hour9 Then
                DateT2 = DateT1.AddHours(9)
            ElseIf DefinedtimeRange = PredefinedTimeRange.Hour10 Then
                DateT2 = DateT1.AddHours(10)
            End If
            ' A value that no branch handles leaves DateT2 at DateTime.MinValue, so the end lies
            ' before the start.
            NewReportTime.TimeFromText = DateT1.ToString
            NewReportTime.TimeToText = DateT2.ToString
            NewReportTime.TimeFrom = DateToUtc(DateT1.Month.ToString(), DateT1.Day.ToString(), DateT1.ToShortTimeString, DateT1.Year.ToString(), DatabaseType.MSSQL)
            NewReportTime.TimeTo = DateToUtc(DateT2.Month.ToString(), DateT2.Day.ToString(), DateT2.ToShortTimeString, DateT2.Year.ToString(), DatabaseType.MSSQL)
            NewReportTime.TimeToDate = DateT2
            NewReportTime.TimeFromDate = DateT1
            Return NewReportTime

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Will get predefined time range from time of viewing in seconds
    ''' This will result in time from today (time now) to previous time range, Ex. now and last 1 hour
    ''' </summary>
    ''' <param name="DefinedReportTime"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function setPredefinedReportTimeAsSeconds(ByVal DefinedReportTime As PredefinedReportTime) As Long
        ' Returns the length of a report choice in seconds, counted back from now. For example,
        ' Last6Hours gives 21,600 and Last30Days gives 2,592,000. Choices not listed here, such as
        ' Yesterday, LastWeek, LastMonth and the PastNMonth ones, leave Time at zero and return 0.
        Try

            Dim Time As TimeSpan

            If DefinedReportTime = PredefinedReportTime.Last10Minutes Then
                Time = New TimeSpan(0, 10, 0)
            ElseIf DefinedReportTime = PredefinedReportTime.Last12Hours Then
                Time = New TimeSpan(12, 0, 0)
            ElseIf DefinedReportTime = PredefinedReportTime.Last24Hours Then
                Time = New TimeSpan(24, 0, 0)
            ElseIf DefinedReportTime = PredefinedReportTime.Last30Days Then
                ' The five-argument constructor reads days, hours, minutes, seconds and
                ' milliseconds, so this is 30 days. The four-argument ones below read days, hours,
                ' minutes and seconds.
                Time = New TimeSpan(30, 0, 0, 0, 0)
            ElseIf DefinedReportTime = PredefinedReportTime.Last5Minutes Then
                Time = New TimeSpan(0, 5, 0)
            ElseIf DefinedReportTime = PredefinedReportTime.Last15Minutes Then
                Time = New TimeSpan(0, 15, 0)
            ElseIf DefinedReportTime = PredefinedReportTime.Last30Minutes Then
                Time = New TimeSpan(0, 30, 0)
            ElseIf DefinedReportTime = PredefinedReportTime.Last45Minutes Then
                Time = New TimeSpan(0, 45, 0)
            ElseIf DefinedReportTime = PredefinedReportTime.LastHour Then
                Time = New TimeSpan(1, 0, 0)
            ElseIf DefinedReportTime = PredefinedReportTime.Last2Hours Then
                Time = New TimeSpan(2, 0, 0)
            ElseIf DefinedReportTime = PredefinedReportTime.Last3Hours Then
                Time = New TimeSpan(3, 0, 0)
            ElseIf DefinedReportTime = PredefinedReportTime.Last6Hours Then
                Time = New TimeSpan(6, 0, 0)
            ElseIf DefinedReportTime = PredefinedReportTime.Last18Hours Then
                Time = New TimeSpan(18, 0, 0)
            ElseIf DefinedReportTime = PredefinedReportTime.Past48Hours Then
                Time = New TimeSpan(48, 0, 0)
            ElseIf DefinedReportTime = PredefinedReportTime.Today Then
                ' Today counts from local midnight to the moment of the call, so at 06:30 it gives
                ' 23,400 seconds. CLng below rounds away the fractional second.
                Time = DateTime.Now.TimeOfDay
            ElseIf DefinedReportTime = PredefinedReportTime.Last2Days Then
                Time = New TimeSpan(2, 0, 0, 0)
            ElseIf DefinedReportTime = PredefinedReportTime.Last7Days OrElse DefinedReportTime = PredefinedReportTime.Last7DaysSliding Then
                Time = New TimeSpan(7, 0, 0, 0)
            ElseIf DefinedReportTime = PredefinedReportTime.Last14Days Then
                Time = New TimeSpan(14, 0, 0, 0)
            End If
            Return CLng(Time.TotalSeconds)
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Will get predefined time range from time of viewing in system uptime
    ''' This will result in time from today (time now) to previous time range, Ex. now and last 1 hour
    ''' </summary>
    ''' <param name="DefinedReportTime"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function setPredefinedReportTimeAsSystemUptime(ByVal DefinedReportTime As PredefinedReportTime) As Long
        ' Scales the seconds count to hundredths of a second, the unit getPrettyTimeFromSysUptime
        ' reads, so LastHour gives 360,000. Unlisted choices still give 0.
        Try
            'timeticks are 1/100 of second
            Return setPredefinedReportTimeAsSeconds(DefinedReportTime) * 100
        Catch
        End Try
    End Function
    ''' <summary>
    ''' Will get predefined time range from time of viewing in milliseconds
    ''' This will result in time from today (time now) to previous time range, Ex. now and last 1 hour
    ''' </summary>
    ''' <param name="DefinedReportTime"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function setPredefinedReportTimeAsMilliSeconds(ByVal DefinedReportTime As PredefinedReportTime) As Long
        ' Scales the seconds count to milliseconds, so LastHour gives 3,600,000. Choices that the
        ' seconds function does not list still give 0.
        Try
            Return setPredefinedReportTimeAsSeconds(DefinedReportTime) * 1000
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Returns the 48 half-hour labels from "00:00" to "23:30" in 24-hour form, rebuilt on each
    ''' call.
    ''' </summary>
    Public Function DateTimeRangesArray() As Array
        Dim genArray As New ArrayList
        With genArray
            .Add("00:00")
            .Add("00:30")
            .Add("01:00")
            .Add("01:30")
            .Add("02:00")
            .Add("02:30")
            .Add("03:00")
            .Add("03:30")
            .Add("04:00")
            .Add("04:30")
            .Add("05:00")
            .Add("05:30")
            .Add("06:00")
            .Add("06:30")
            .Add("07:00")
            .Add("07:30")
            .Add("08:00")
            .Add("08:30")
            .Add("09:00")
            .Add("09:30")
            .Add("10:00")
            .Add("10:30")
            .Add("11:00")
            .Add("11:30")
            .Add("12:00")
            .Add("12:30")
            .Add("13:00")
            .Add("13:30")
            .Add("14:00")
            .Add("14:30")
            .Add("15:00")
            .Add("15:30")
            .Add("16:00")
            .Add("16:30")
            .Add("17:00")
            .Add("17:30")
            .Add("18:00")
            .Add("18:30")
            .Add("19:00")
            .Add("19:30")
            .Add("20:00")
            .Add("20:30")
            .Add("21:00")
            .Add("21:30")
            .Add("22:00")
            .Add("22:30")
            .Add("23:00")
            .Add("23:30")
        End With
        Return genArray.ToArray
    End Function

    Public Function INET_ATON(ByVal ipaddress As String) As Long
        Try
            Dim TMP As Integer = 256

            Dim DotString() As String = Split(ipaddress, ".")
            If UBound(DotString) = 3 Then
                ' Each String part is converted implicitly to Double by its multiplication. Adding
                ' DotString(3) to that Double sum is therefore numeric addition, not string
                ' concatenation, and CLng makes the result Long.
                Return CLng((DotString(0) * 16777216) + (DotString(1) * 65536) + (DotString(2) * 256) + (DotString(3)))
            End If
            Return 0
        Catch ex As Exception
            Return -1
        End Try
    End Function

    Public Function INET_NTOA(ByVal Longip As Long) As String
        Try

            Dim longString As String = ""

            For i = 1 To 4
                Dim z As Long = Int(Longip / (256 ^ (4 - i)))
                Longip = Longip - (z * (256 ^ (4 - i)))
                ' A first quotient above 255 means the value is at least 2^32 and cannot be an
                ' IPv4 address. The raised error lands in the Catch, and the result is "-1".
                If z > 255 Then Err.Raise(-2147221503)
                If i = 1 Then
                    longString = z
                Else
                    longString = longString & "." & z
                End If
            Next i
            Return longString
        Catch ex As Exception
            Return "-1"
        End Try
    End Function

    ''' <summary>
    ''' Adds the seconds to the 1970 epoch with no time-zone conversion, so it inverts DateTimeToUtc
    ''' and DateToUtc under DatabaseType.MSSQL, which count local wall-clock time. For example,
    ''' 86,400 gives midnight one day after the epoch. A result outside the DateTime range is caught
    ''' and returns Nothing, which is DateTime.MinValue.
    ''' </summary>
    Public Function UTCtoDateTime(ByVal EvtSeconds As Long) As DateTime
        Try
            Return DateAdd("s", EvtSeconds, #1/1/1970#)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Check date format
    ''' </summary>
    ''' <param name="Zulutime"></param>
    ''' <returns></returns>
    ''' <remarks>To convert UTC (Zulu) time to DateTime</remarks>
    Public Function ZuluTimeToDatetime(ByVal Zulutime As String) As DateTime
        ' Reads fixed positions of a compact stamp: four digits of year, then two each of month,
        ' day, hour, minute and second, 14 characters in all. Anything after those, such as a
        ' trailing Z, is ignored, and the value is not converted to local time. Shorter text
        ' throws and ends in the Catch, and both that and empty input return Nothing, which for
        ' DateTime is DateTime.MinValue.
        Try
            If Not String.IsNullOrEmpty(Zulutime) Then
                ' Assigning each Substring to an Integer relies on implicit conversion, so a
                ' non-digit character in any field throws and ends in the Catch.
                Dim Year As Integer = Zulutime.Substring(0, 4)
                Dim Month As Integer = Zulutime.Substring(4, 2)
                Dim Day As Integer = Zulutime.Substring(6, 2)
                Dim Hour As Integer = Zulutime.Substring(8, 2)
                Dim Minute As Integer = Zulutime.Substring(10, 2)
                Dim Second As Integer = Zulutime.Substring(12, 2)
                ' The constructor checks ranges, so a month of 13, or a 31st in a 30-day month,
                ' throws and returns DateTime.MinValue.
                Return New DateTime(Year, Month, Day, Hour, Minute, Second)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Counts seconds from the 1970 epoch to the date built from the four strings: whole days via
    ''' DateDiff to the start of that day, plus the seconds into the day. Under DatabaseType.MYSQL
    ''' the local date is first converted to UTC; under MSSQL, the default, local wall-clock time is
    ''' counted as is. With MSSQL, inTime "00:01:40" on the day after the epoch gives 86,400 + 100 =
    ''' 86,500.
    ''' </summary>
    Public Function DateToUtc(ByVal inMonth As String, ByVal inDay As String, ByVal inTime As String,
                              ByVal inYear As String, Optional LocalDatabaseType As DatabaseType = DatabaseType.MSSQL) As Integer
        ' inTime is parsed by the Visual Basic Hour, Minute and Second functions, which accept any
        ' time text the current culture reads. This construction runs before On Error Resume Next,
        ' so a bad date or time throws to the caller.
        Dim eventDate As New DateTime(CInt(inYear), CInt(inMonth), CInt(inDay), DateAndTime.Hour(inTime),
                               DateAndTime.Minute(inTime), DateAndTime.Second(inTime))
        If LocalDatabaseType = DatabaseType.MYSQL Then
            eventDate = eventDate.ToUniversalTime
        End If

        Dim secondsToDayStart, secondsIntoDay As String
        Dim epoch As DateTime = New DateTime(1970, 1, 1)
        Dim dayStart As New DateTime(eventDate.Year, eventDate.Month, eventDate.Day)
        ' From this point, a failing statement is skipped and execution continues with the next
        ' one, so an error no longer leaves the function.
        On Error Resume Next
        secondsToDayStart = CStr(DateDiff("s", epoch, dayStart, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1))
        secondsIntoDay = CStr(DateDiff("s", "00:00:00", eventDate.ToLongTimeString, FirstDayOfWeek.Sunday,
                              FirstWeekOfYear.Jan1))
        ' The sum is narrowed with CInt, so only results up to 2,147,483,647 seconds after 1970
        ' fit the Integer return type. DateTimeToUtc returns Long instead.
        Return CInt(CType(secondsToDayStart, Long) + CType(secondsIntoDay, Long))
    End Function

    ''' <summary>
    ''' Gives the same count of seconds since 1970 as DateToUtc, but starts from a DateTime and
    ''' returns Long. MYSQL converts to UTC first and MSSQL counts the local value; a DateTime whose
    ''' Kind is already Utc is unchanged by ToUniversalTime.
    ''' </summary>
    Public Function DateTimeToUtc(ByVal utcdatetime As System.DateTime, Optional LocalDatabaseType As DatabaseType = DatabaseType.MSSQL) As Long
        If LocalDatabaseType = DatabaseType.MYSQL Then
            Dim tz As TimeZone = TimeZone.CurrentTimeZone
            utcdatetime = utcdatetime.ToUniversalTime
        End If

        Dim secondsToDayStart, secondsIntoDay As Long
        Dim epoch As DateTime = New DateTime(1970, 1, 1)
        Dim dayStart As New DateTime(utcdatetime.Year, utcdatetime.Month, utcdatetime.Day)
        On Error Resume Next
        secondsToDayStart = DateDiff("s", epoch, dayStart, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
        ' DateDiff reads ToLongTimeString and the "00:00:00" anchor as times of day, so this is
        ' the time-of-day part in seconds; 13:00:30 gives 46,830.
        secondsIntoDay = DateDiff("s", "00:00:00", utcdatetime.ToLongTimeString, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
        Return secondsToDayStart + secondsIntoDay
    End Function

    ''' <summary>
    ''' Turns seconds since 1970 into display text without time-zone conversion. It uses the general
    ''' date format, which shows the short date and the long time and leaves the time out when it is
    ''' midnight.
    ''' </summary>
    Public Function UTCtoDate(ByVal EvtSeconds As Long) As String
        Dim tmpDate As DateTime = DateAdd("s", EvtSeconds, #1/1/1970#)
        UTCtoDate = Format(tmpDate, "Short Date") & " " & Format(tmpDate, "Long Time")
        UTCtoDate = FormatDateTime(tmpDate, DateFormat.GeneralDate)
    End Function


    ''' <summary>
    ''' CType from Integer to an enum does not check the value, so any integer passes through
    ''' unchanged, including one that has no MonitorType member.
    ''' </summary>
    Public Function MonitorTypeFromInt(ByVal MonType As Int32) As MonitorType
        Try
            Return CType(MonType, MonitorType)
        Catch
        End Try
    End Function
    ''' <summary>
    ''' As with MonitorTypeFromInt, any integer becomes a MonitorAgentType value whether or not a
    ''' member has that value.
    ''' </summary>
    Public Function MonitorAgentTypeFromInt(ByVal MonAgentType As Int32) As MonitorAgentType
        Try
            Return CType(MonAgentType, MonitorAgentType)
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Maps the return codes 0 to 24 to service status texts. Any other code returns Nothing.
    ''' </summary>
    Public Function WMIWindowsServiceReturnCode(ByVal ReturnCode As Integer) As String
        Try
            Select Case ReturnCode
                Case 0
                    Return "Success"
                Case 1
                    Return "Not Supported"
                Case 2
                    Return "Access(Denied)"
                Case 3
                    Return "Dependent Services Running"
                Case 4
                    Return "Invalid Service Control"
                Case 5
                    Return "Service Cannot Accept Control"
                Case 6
                    Return "Service(Not Active)"
                Case 7
                    Return "Service Request Timeout"
                Case 8
                    Return "Unknown Failure"
                Case 9
                    Return "Path Not Found"
                Case 10
                    Return "Service Already Running"
                Case 11
                    Return "Service Database Locked"
                Case 12
                    Return "Service Dependency Deleted"
                Case 13
                    Return "Service Dependency Failure"
                Case 14
                    Return "ServiceDisabled"
                Case 15
                    Return "Service Logon Failure"
                Case 16
                    Return "Service Marked For Deletion"
                Case 17
                    Return "Service No Thread"
                Case 18
                    Return "Status Circular Dependency"
                Case 19
                    Return "Status Duplicate Name"
                Case 20
                    Return "Status Invalid Name"
                Case 21
                    Return "Status Invalid Parameter"
                Case 22
                    Return "Status Invalid Service Account"
                Case 23
                    Return "Status Service Exists"
                Case 24
                    Return "Service Already Paused"
            End Select

            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Replaces the six letters æ, Æ, ø, Ø, å and Å with their HTML named entities, so "Ærø"
    ''' becomes "&amp;AElig;r&amp;oslash;". None of the entity texts contain those letters, so the
    ''' order of the replacements does not matter. Nothing and empty input come back unchanged.
    ''' </summary>
    Public Function ToDanish(ByVal Message As String) As String
        Try
            If Not String.IsNullOrEmpty(Message) Then

                Message = Message.Replace("æ", "&aelig;")
                Message = Message.Replace("Æ", "&AElig;")
                Message = Message.Replace("ø", "&oslash;")
                Message = Message.Replace("Ø", "&Oslash;")
                Message = Message.Replace("å", "&aring;")
                Message = Message.Replace("Å", "&Aring;")


            End If
            Return Message

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Turns each numeric character reference &amp;#34; back into a double quote, so say
    ''' &amp;#34;hi&amp;#34; becomes say "hi". A Nothing message throws on Replace, and the Catch
    ''' returns it, still Nothing.
    ''' </summary>
    Public Function RemoveSlash(ByVal Message As String) As String
        Try

            Message = Message.Replace("&#34;", Chr(34))

            Return Message
        Catch ex As Exception
            Return Message
        End Try
    End Function

    ''' <summary>
    ''' A linear search that returns the first bucket whose Key equals the given key, skipping
    ''' Nothing entries. No match returns Nothing, and a Nothing list throws in For Each and also
    ''' returns Nothing. The Visual Basic = operator treats a Nothing string as "", so a bucket
    ''' whose Key is Nothing matches a search for "".
    ''' </summary>
    Public Function DataBucketKeyExist(ByVal BucketList As List(Of DataBucket), ByVal Key As String) As DataBucket

        Try
            For Each B As DataBucket In BucketList
                If Not B Is Nothing Then
                    If B.Key = Key Then
                        Return B
                    End If
                End If
            Next
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns as in RFC2863 - ifFibreType 
    ''' </summary>
    ''' <param name="Status"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SNMP_ifFibreType_TpStr(ByVal Status As Integer) As String
        ' Gives texts for the values 1 to 6; any other value is "Unknown Type".
        Try
            Select Case Status
                Case 1
                    Return "other"
                Case 2
                    Return "GBIC"
                Case 3
                    Return "copperInterCabinet"
                Case 4
                    Return "copperIntraCabinet"
                Case 5
                    Return "fiberShortWave"
                Case 6
                    Return "fiberLongWave"
                Case Else
                    Return "Unknown Type"
            End Select
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns as in RFC2863 - ifAdminStatus
    ''' </summary>
    ''' <param name="Status"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SNMP_IfAdminStatus_ToStr(ByVal Status As Integer) As String
        ' Compares Status against the Interface_AdminStatus members up, down and testing; any
        ' other value gives "No status".
        Try
            Select Case Status
                Case Interface_AdminStatus.up
                    Return "up"
                Case Interface_AdminStatus.down
                    Return "down"
                Case Interface_AdminStatus.testing
                    Return "testing"
                Case Else
                    Return "No status"
            End Select
        Catch ex As Exception
            Return "No status"
        End Try
    End Function
    ''' <summary>
    ''' Returns as in RFC2863 - ifOperStatus
    ''' </summary>
    ''' <param name="Status"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SNMP_IfOperStatus_ToStr(ByVal Status As Integer) As String
        ' Compares Status against seven Interface_OperStatus members; any other value gives "No
        ' status".
        Try
            Select Case Status
                Case Interface_OperStatus.up
                    Return "up"
                Case Interface_OperStatus.down
                    Return "down"
                Case Interface_OperStatus.testing
                    Return "testing"
                Case Interface_OperStatus.unknown
                    Return "unknown"
                Case Interface_OperStatus.dormant
                    Return "dormant"
                Case Interface_OperStatus.notPresent
                    Return "notPresent"
                Case Interface_OperStatus.lowerLayerDown
                    Return "lowerLayerDown"
                Case Else
                    Return "No status"
            End Select
        Catch ex As Exception
            Return "No status"
        End Try
    End Function

    ''' <summary>
    ''' Encrypts UTF-8 text with Rijndael in ECB mode and returns Base64. The key comes from the MD5
    ''' digest of the ASCII bytes of pass, so the same pass always yields the same key. AES_Decrypt
    ''' reverses this and must build the key and mode the same way. On any exception, for example a
    ''' Nothing input, the Catch falls through and the function returns Nothing.
    ''' </summary>
    Public Function AES_Encrypt(ByVal input As String, ByVal pass As String) As String
        Dim AES As New System.Security.Cryptography.RijndaelManaged
        Dim Hash_AES As New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim encrypted As String = ""
        Try
            ' hash(31) declares 32 bytes, so the Rijndael key is 256 bits while the block size
            ' stays at its default of 128 bits.
            Dim hash(31) As Byte
            Dim temp As Byte() = Hash_AES.ComputeHash(System.Text.ASCIIEncoding.ASCII.GetBytes(pass))
            Array.Copy(temp, 0, hash, 0, 16)
            ' The 16-byte digest fills bytes 0 to 15, and this second copy fills bytes 15 to 30,
            ' overwriting byte 15; byte 31 keeps its initial zero. Changing this layout in either
            ' function would make values encrypted earlier unreadable.
            Array.Copy(temp, 0, hash, 15, 16)
            AES.Key = hash
            ' ECB uses no IV, so the key is all that is needed to decrypt. The padding is the
            ' RijndaelManaged default, PKCS7.
            AES.Mode = Security.Cryptography.CipherMode.ECB
            Dim AESEncryptor As System.Security.Cryptography.ICryptoTransform = AES.CreateEncryptor
            Dim Buffer As Byte() = System.Text.Encoding.UTF8.GetBytes(input)
            encrypted = Convert.ToBase64String(AESEncryptor.TransformFinalBlock(Buffer, 0, Buffer.Length))
            Return encrypted
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Reverses AES_Encrypt: Base64 to bytes, decryption with the same derived key in ECB mode,
    ''' then UTF-8 to text. Input that is not Base64, a length that is not a multiple of the 16-byte
    ''' block, or a pass that gives a different key normally throws here and returns Nothing.
    ''' </summary>
    Public Function AES_Decrypt(ByVal input As String, ByVal pass As String) As String
        Dim AES As New System.Security.Cryptography.RijndaelManaged
        Dim Hash_AES As New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim decrypted As String = ""
        Try
            Dim hash(31) As Byte
            Dim temp As Byte() = Hash_AES.ComputeHash(System.Text.ASCIIEncoding.ASCII.GetBytes(pass))
            Array.Copy(temp, 0, hash, 0, 16)
            Array.Copy(temp, 0, hash, 15, 16)
            AES.Key = hash
            AES.Mode = Security.Cryptography.CipherMode.ECB
            Dim AESDecryptor As System.Security.Cryptography.ICryptoTransform = AES.CreateDecryptor
            Dim Buffer As Byte() = Convert.FromBase64String(input)
            decrypted = System.Text.Encoding.UTF8.GetString(AESDecryptor.TransformFinalBlock(Buffer, 0, Buffer.Length))
            Return decrypted
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Decodes Base64 into UTF-8 text. A result of exactly two spaces, or an empty result, comes
    ''' back as ""; any other text, even a single space, is returned unchanged. Nothing or invalid
    ''' Base64 throws, the Catch falls through, and the function returns Nothing.
    ''' </summary>
    Public Function Base64Decode(ByVal Base64Data As String) As String


        Dim TMP As String
        Dim BUF As Byte()
        Dim ZeroLenText As Byte() = {32, 0}
        Try
            BUF = Convert.FromBase64String(Base64Data)

            If BUF.ToString = ZeroLenText.ToString Then

            End If
            TMP = System.Text.Encoding.UTF8.GetString(BUF)

            If TMP = "  " Then
                Return ""
            End If
            If Not String.IsNullOrEmpty(TMP) Then
                Return TMP
            Else
                If TMP = " " Then
                    Return ""
                Else
                    Return ""
                End If
            End If

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Writes each byte as two upper-case hex digits joined by colons, so {0, 26, 43, 60, 77, 94}
    ''' gives "00:1A:2B:3C:4D:5E". Conversion.Hex gives a single digit for values below 16, which is
    ''' why the padding is needed. An empty array and Nothing both give "".
    ''' </summary>
    Public Function ByteToMacAddress(ByVal Mac As Byte()) As String
        '(Hex:Hex:Hex:Hex:Hex:Hex)
        Dim HexOctet As String
        Dim MAcStr As String = ""
        Try

            If Not IsNothing(Mac) Then
                For Each B As Byte In Mac
                    HexOctet = Conversion.Hex(B)
                    If Not HexOctet.Length = 2 Then
                        HexOctet = "0" & HexOctet
                    End If
                    MAcStr = MAcStr & HexOctet & ":"
                Next
                MAcStr = MAcStr
                ' Removes the colon written after the last octet. The length check keeps Left$
                ' from receiving -1 when the array was empty.
                If Microsoft.VisualBasic.Len(MAcStr) > 0 Then
                    MAcStr = Microsoft.VisualBasic.Left$(MAcStr, Microsoft.VisualBasic.Len(MAcStr) - 1)
                End If
                Return MAcStr
            Else
                Return ""
            End If

        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' One generator is shared by the whole module. Random is not thread-safe, so getRandomInt
    ''' locks it for each draw, and a single instance also avoids the repeated sequences that
    ''' instances created close together can produce.
    ''' </summary>
    Private ReadOnly RandomGen As New Random

    ''' <summary>
    ''' Next returns values from Low up to High - 1, so getRandomInt(1, 7) gives 1 to 6, and equal
    ''' bounds return Low. Low greater than High throws, and the Catch returns 0.
    ''' </summary>
    Public Function getRandomInt(ByVal Low As Integer, ByVal High As Integer) As Integer
        Try
            SyncLock RandomGen
                Return RandomGen.Next(Low, High)
            End SyncLock
        Catch ex As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Produces the same colon-separated upper-case hex as ByteToMacAddress. Nothing input throws
    ''' in For Each and returns "". For an empty array Str is never assigned and Len(Nothing) is 0,
    ''' so the function returns Nothing rather than "".
    ''' </summary>
    Public Function SNMPOctetToMAC(ByVal OctetRaw As Byte()) As String
        Try
            Dim Str As String
            If True = True Then
                Dim B As Byte
                Dim HexOctet As String
                For Each B In OctetRaw
                    HexOctet = Conversion.Hex(B)
                    If Not HexOctet.Length = 2 Then
                        HexOctet = "0" & HexOctet
                    End If
                    ' & treats a Nothing string as "", so Str needs no starting value before the
                    ' first octet.
                    Str = Str & HexOctet & ":"
                Next
                Str = Str
                If Microsoft.VisualBasic.Len(Str) > 0 Then
                    Str = Microsoft.VisualBasic.Left$(Str, Microsoft.VisualBasic.Len(Str) - 1)
                End If
            Else
                Str = ""
            End If
            Return Str
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Drops a leading dot, then drops the first 23 characters and reads the rest as dot-separated
    ''' decimal octets, each written as two hex digits. A remainder of "0.26.43.60.77.94" gives
    ''' "00:1A:2B:3C:4D:5E". An OID shorter than 23 characters makes Right$ receive a negative
    ''' length, which throws and returns "".
    ''' </summary>
    Public Function SNMPOIDToMAC(ByVal OID As String) As String
        Try
            Dim TMP As String = ""
            If OID.StartsWith(".") Then
                OID = Microsoft.VisualBasic.Right$(OID, OID.Length - 1)
            End If
            OID = Microsoft.VisualBasic.Right$(OID, OID.Length - 23)
            Dim S() As String = Split(OID, ".")
            Dim HexOctet As String
            For i = 0 To S.Length - 1

                ' Conversion.Hex receives the decimal text and converts it to a number first, so
                ' "26" becomes "1A". Text that is not a number throws and returns "".
                HexOctet = Conversion.Hex(S(i))
                If Not HexOctet.Length = 2 Then
                    HexOctet = "0" & HexOctet
                End If
                TMP = TMP & HexOctet & ":"
            Next

            If Not String.IsNullOrEmpty(TMP) Then
                TMP = Microsoft.VisualBasic.Left$(TMP, TMP.Length - 1)
            End If
            Return TMP
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Works like SNMPOIDToMAC but converts every part after an optional leading dot, so "0.26.43"
    ''' gives "00:1A:2B". Values above 255 need more than two hex digits and come out longer.
    ''' </summary>
    Public Function OIDToMAC(ByVal OID As String) As String
        Try
            Dim TMP As String = ""
            If OID.StartsWith(".") Then
                OID = Microsoft.VisualBasic.Right$(OID, OID.Length - 1)
            End If
            Dim S() As String = Split(OID, ".")
            Dim HexOctet As String
            For i = 0 To S.Length - 1

                HexOctet = Conversion.Hex(S(i))
                If Not HexOctet.Length = 2 Then
                    HexOctet = "0" & HexOctet
                End If
                TMP = TMP & HexOctet & ":"
            Next

            If Not String.IsNullOrEmpty(TMP) Then
                TMP = Microsoft.VisualBasic.Left$(TMP, TMP.Length - 1)
            End If
            Return TMP
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Inverse of OIDToMAC. After an optional leading colon, each colon-separated part is read as
    ''' hex and written in decimal, so "00:1A:2B" gives "0.26.43"; lower-case hex is accepted too. A
    ''' part that is empty or not hex throws, and the result is "".
    ''' </summary>
    Public Function MACtoOID(ByVal MAC As String) As String
        Try
            Dim TMP As String = ""
            If MAC.StartsWith(":") Then
                MAC = Microsoft.VisualBasic.Right$(MAC, MAC.Length - 1)
            End If

            Dim S() As String = Split(MAC, ":")
            Dim DecimalOctet As String
            For i = 0 To S.Length - 1
                DecimalOctet = Convert.ToInt32(S(i), 16).ToString
                TMP = TMP & DecimalOctet & "."

            Next

            If Not String.IsNullOrEmpty(TMP) Then
                TMP = Microsoft.VisualBasic.Left$(TMP, TMP.Length - 1)
            End If
            Return TMP
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Copies each character into a new SecureString; an empty password gives an empty one. A
    ''' Nothing password makes Length throw, and the Catch returns the same empty instance. The
    ''' result stays writable rather than read-only, and as an IDisposable it is the caller's to
    ''' dispose.
    ''' </summary>
    Public Function ConvertPasswordToSecureString(ByVal Password As String) As SecureString
        Dim SecurePass As New Security.SecureString
        Try
            If Password.Length > 0 Then

                For Each C As Char In Password.ToCharArray

                    SecurePass.AppendChar(C)
                Next
            End If

            Return SecurePass
        Catch ex As Exception
            Return SecurePass
        End Try
    End Function
    ''' <summary>
    ''' Maps a monitor type to a fixed tag text. Most tags are the type name in capitals followed by
    ''' MONITOR, but there are exceptions: Custom maps to "SNMPMONITOR", GlobalServiceMonitor to
    ''' "SERVICESMONITOR" (while ServiceMonitor is "SERVICEMONITOR"), and
    ''' VMHostHardwareHealthStatusMon has no MONITOR suffix. A type with no Case returns Nothing.
    ''' </summary>
    Public Function MonTypeToEventTag(ByVal MonType As MonitorType) As String
        Try
            Select Case MonType
                Case MonitorType.CPU
                    Return "CPUMONITOR"
                Case MonitorType.Custom
                    Return "SNMPMONITOR"
                Case MonitorType.Memory
                    Return "MEMORYMONITOR"
                Case MonitorType.VirtualMemory
                    Return "VIRTUALMEMORYMONITOR"
                Case MonitorType.Process
                    Return "PROCESSMONITOR"
                Case MonitorType.Storage
                    Return "STORAGEMONITOR"
                Case MonitorType.ProcessCount
                    Return "PROCESSCOUNTMONITOR"
                Case MonitorType.ServiceMonitor
                    Return "SERVICEMONITOR"
                Case MonitorType.HTTPMon
                    Return "HTTPMONITOR"
                Case MonitorType.HTTPSMon
                    Return "HTTPSMONITOR"
                Case MonitorType.TCPMon
                    Return "TCPMONITOR"
                Case MonitorType.ICMPMon
                    Return "ICMPMONITOR"
                Case MonitorType.LDAPMon
                    Return "LDAPMONITOR"
                Case MonitorType.FTPMon
                    Return "FTPMONITOR"
                Case MonitorType.FileCountMon
                    Return "FILECOUNTMONITOR"
                Case MonitorType.DHCPScopeMon
                    Return "DHCPSCOPEMONITOR"
                Case MonitorType.DHCPFailoverStatusMon
                    Return "DHCPFAILOVERSTATUSMONITOR"
                Case MonitorType.CustomCommandLine
                    Return "CUSTOMCMDMONITOR"
                Case MonitorType.FileExistMon
                    Return "FILEEXISTMONITOR"
                Case MonitorType.FileLastModified
                    Return "FILELASTMODIFIEDMONITOR"
                Case MonitorType.GlobalServiceMonitor
                    Return "SERVICESMONITOR"
                Case MonitorType.IMAP4Mon
                    Return "IMAP4MONITOR"
                Case MonitorType.ODBCMon
                    Return "ODBCMONITOR"
                Case MonitorType.POP3Mon
                    Return "POP3MONITOR"
                Case MonitorType.SMTPMon
                    Return "SMTPMONITOR"
                Case MonitorType.UDPMon
                    Return "UDPMONITOR"
                Case MonitorType.PagefileMemory
                    Return "PAGEFILEMONITOR"
                Case MonitorType.HTTPSCertMon
                    Return "HTTPSCERTMONITOR"
                Case MonitorType.LDAPSCertMon
                    Return "LDAPSCERTMONITOR"
                Case MonitorType.SMTPSCertMon
                    Return "SMTPSCERTMONITOR"
                Case MonitorType.VMClusterStatusMon
                    Return "VMCLUSTERSTATUSMONITOR"
                Case MonitorType.VMDatacenterStatusMon
                    Return "VMDATACENTERSTATUSMONITOR"
                Case MonitorType.VMHostHardwareHealthStatusMon
                    Return "VMHOSTHARDWAREHEALTHSTATUS"
                Case MonitorType.HTTPJSONMon
                    Return "HTTPJSONMONITOR"
                Case MonitorType.HWHArrayMon
                    Return "HWHARRAYMONITOR"
                Case MonitorType.HWHChassisMon
                    Return "HWHCHASSISMONITOR"
                Case MonitorType.HWHCPUMon
                    Return "HWHCPUMONITOR"
                Case MonitorType.HWHDiskMon
                    Return "HWHDISKMONITOR"
                Case MonitorType.HWHFanMon
                    Return "HWHFANMONITOR"
                Case MonitorType.HWHMemMon
                    Return "HWHMEMMONITOR"
                Case MonitorType.HWHPSUMon
                    Return "HWHPSUMONITOR"
                Case MonitorType.HWHTempMon
                    Return "HWHTEMPMONITOR"
                Case MonitorType.HWHVoltageMon
                    Return "HWHVOLTAGEMONITOR"

            End Select
        Catch ex As Exception

        End Try

    End Function

End Module
