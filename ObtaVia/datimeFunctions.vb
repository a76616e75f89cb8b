''' <summary>
''' Converts between DateTime values and the forms the server stores and shows: elapsed-time
''' phrases, file-name-safe stamps, seconds since 1970 and the BSD syslog timestamp. Several results
''' follow the current culture's date and time formats. DateToUtc and DateTimeToUtc count UTC
''' seconds only when the database type is MYSQL. UTCtoDate adds seconds back with no zone change.
''' </summary>
Module datimeFunctions

    Public Enum DateTimeType
        MDYYYY
        DMYYYY
    End Enum
    ''' <summary>
    ''' Days appear only when nonzero, while hours and minutes always appear. Only values above 1
    ''' take the plural, so 0 hours gives "0 Hour". Example: 1 day, 2 hours and 1 minute give "1 Day
    ''' 2 Hours 1 Minute " with a trailing space; seconds are dropped.
    ''' </summary>
    Public Function getTimeDiff(ByVal startdatetime As DateTime, ByVal stopdatetime As DateTime) As String
        Dim myTimeDiff As New TimeSpan
        Dim mytimediffText As String = Nothing
        myTimeDiff = stopdatetime.Subtract(startdatetime)
        If myTimeDiff.Days > 1 Then
            mytimediffText = mytimediffText + myTimeDiff.Days.ToString + " Days "
        ElseIf myTimeDiff.Days <> 0 Then
            mytimediffText = mytimediffText + myTimeDiff.Days.ToString + " Day "
        End If
        If myTimeDiff.Hours > 1 Then
            mytimediffText = mytimediffText + myTimeDiff.Hours.ToString + " Hours "
        Else
            mytimediffText = mytimediffText + myTimeDiff.Hours.ToString + " Hour "
        End If
        If myTimeDiff.Minutes > 1 Then
            mytimediffText = mytimediffText + myTimeDiff.Minutes.ToString + " Minutes "
        Else
            mytimediffText = mytimediffText + myTimeDiff.Minutes.ToString + " Minute "
        End If
        Return mytimediffText
    End Function

    ''' <summary>
    ''' Separators are removed so the result fits in a file name; a short time of 14:05 becomes
    ''' 1405. Any AM/PM designator or space in the culture's format is kept.
    ''' </summary>
    Function DateToFileString(ByVal FileTime As Date) As String
        Try
            Dim strDate As String = FileTime.ToShortDateString
            Dim strTime As String = FileTime.ToShortTimeString

            strDate = Replace(strDate, "-", "")
            strDate = Replace(strDate, "/", "")
            strDate = Replace(strDate, "\", "")

            strTime = Replace(strTime, ":", "")

            DateToFileString = strDate & "_" & strTime
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns seconds since 1970-01-01. inTime must parse with CDate. The value is converted to
    ''' UTC only for MYSQL; otherwise local time is counted as is. With On Error Resume Next, a
    ''' failed step leaves a string Nothing, which CLng turns into 0.
    ''' </summary>
    Function DateToUtc(ByVal inMonth As Integer, ByVal inDay As Integer, ByVal inTime As String, ByVal inYear As Integer) As Long

        Dim myTempSeconds As String
        Dim myTempTimeSeconds As String
        ' This line runs before On Error Resume Next, so an unparsable inTime or an invalid month
        ' or day throws to the caller.
        Dim inPcDate = New DateTime(inYear, inMonth, inDay, Hour(CDate(inTime)), Minute(CDate(inTime)), Second(CDate(inTime)))


        ' ToUniversalTime treats this unspecified-kind value as local time.
        If ServerConfiguration.DSN_DatabaseType = DatabaseType.MYSQL Then
            inPcDate = inPcDate.ToUniversalTime
        End If

        Dim mybasedate As New System.DateTime(1970, 1, 1)
        Dim myInDateOnly As New System.DateTime(inPcDate.Year, inPcDate.Month, inPcDate.Day)
        Dim myInTimeOnly As String

        On Error Resume Next
        ' Seconds for whole days from the base to the date; one day after the base gives 86400.
        myTempSeconds = DateDiff("s", mybasedate, myInDateOnly)

        myInTimeOnly = inPcDate.ToLongTimeString
        ' Time-of-day seconds, found by parsing the long time string back. In that example,
        ' 01:00:00 adds 3600, so the result is 90000.
        myTempTimeSeconds = DateDiff("s", "00:00:00", myInTimeOnly)
        Return CLng(myTempSeconds) + CLng(myTempTimeSeconds)

    End Function
    ''' <summary>
    ''' Same computation as DateToUtc but from a DateTime. Nothing is parsed before On Error Resume
    ''' Next, so a failed DateDiff contributes 0 to the result.
    ''' </summary>
    Function DateTimeToUtc(ByVal DateTimeNow As System.DateTime) As Long
        Dim myTempSeconds As String
        Dim myTempTimeSeconds As String
        Dim inPcDate = DateTimeNow

        If ServerConfiguration.DSN_DatabaseType = DatabaseType.MYSQL Then
            inPcDate = inPcDate.ToUniversalTime
        End If

        Dim mybasedate As New System.DateTime(1970, 1, 1)
        Dim myInDateOnly As New System.DateTime(inPcDate.Year, inPcDate.Month, inPcDate.Day)
        Dim myInTimeOnly As String

        On Error Resume Next
        myTempSeconds = DateDiff("s", mybasedate, myInDateOnly)

        myInTimeOnly = inPcDate.ToLongTimeString
        myTempTimeSeconds = DateDiff("s", "00:00:00", myInTimeOnly)
        Return CLng(myTempSeconds) + CLng(myTempTimeSeconds)

    End Function

    ''' <summary>
    ''' Seconds are added to the 1970 base as they are, with no local conversion. The returned text
    ''' is FormatDateTime's general format, which leaves out the time at midnight.
    ''' </summary>
    Function UTCtoDate(ByVal EvtSeconds As Long) As String
        Dim TempDateString As String
        Dim myEventDate As Date
        myEventDate = DateAdd("s", EvtSeconds, #1/1/1970#)

        TempDateString = Format(myEventDate, "Short Date") & " " & Format(myEventDate, "Long Time")
        TempDateString = FormatDateTime(myEventDate)
        Return TempDateString
    End Function

    ''' <summary>
    ''' Days below 10 are padded with a space to two characters, so day 5 in March gives "Mar  5 "
    ''' followed by the culture's long time. No year is included.
    ''' </summary>
    Public Function getStdSyslogDatetime(ByVal Mydatetime As DateTime) As String
        Dim myDayvalue As Integer
        myDayvalue = Mydatetime.Day
        Dim mystrDay As String
        If myDayvalue < 10 Then
            mystrDay = " " & myDayvalue.ToString
        Else
            mystrDay = myDayvalue.ToString
        End If


        Return StdSyslogMonth(Mydatetime.Month) & " " & mystrDay & " " & Mydatetime.ToLongTimeString

    End Function
    ''' <summary>
    ''' Numbers outside 1 to 12 return Nothing, which concatenates as an empty string.
    ''' </summary>
    Public Function StdSyslogMonth(ByVal Month As Integer) As String
        Select Case Month
            Case 1
                Return "Jan"
            Case 2
                Return "Feb"
            Case 3
                Return "Mar"
            Case 4
                Return "Apr"
            Case 5
                Return "May"
            Case 6
                Return "Jun"
            Case 7
                Return "Jul"
            Case 8
                Return "Aug"
            Case 9
                Return "Sep"
            Case 10
                Return "Oct"
            Case 11
                Return "Nov"
            Case 12
                Return "Dec"
            Case Else
                Return Nothing
        End Select
    End Function

End Module
