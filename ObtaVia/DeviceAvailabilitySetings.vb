' Builds device availability report data. It looks up a report definition by name, writes its time
' window and device filter into the SQL text, runs the query and attaches the rows.
' getAvailability drives the flow, calling OpenReportDataCollection for the definitions and
' GetDataSet for the rows. Each of the three functions returns Nothing on failure instead of
' throwing.
Imports PelbeVel

Module DeviceAvailabilitySetings


    ''' <summary>
    ''' Returns Nothing when no DEVICE_AVAILABILITY report exists, because that branch ends without
    ''' a Return, and also when any step throws.
    ''' </summary>
    Public Function getAvailability(ByVal Device As String, ByVal TimeRange As PredefinedReportTime) As PelbeVel.ReportData
        Dim ReportList As New ReportDataCollection()
        Try
            ReportList = OpenReportDataCollection()
            Dim IndexAvailabilityReport As Integer
            IndexAvailabilityReport = ReportList.Find("DEVICE_AVAILABILITY")
            If Not IndexAvailabilityReport = -1 Then
                Dim myAvailablityreport As New PelbeVel.ReportData
                myAvailablityreport = ReportList(IndexAvailabilityReport)
                Dim myTime As New ReportTime
                ' The range's bounds are stored twice, as SQL values for the query and as text for
                ' display.
                myTime = mdSyslogFunctions.SetPredefinedReportTime(TimeRange, DateTime.MinValue)
                myAvailablityreport.SQLToTime = myTime.TimeTo
                myAvailablityreport.SQLFromTime = myTime.TimeFrom
                myAvailablityreport.FromDateTime = myTime.TimeFromText
                myAvailablityreport.ToDateTime = myTime.TimeToText
                myAvailablityreport.SQLCountQuery = "NOCOUNT"
                ' The leading " and " lets the token be spliced after an existing condition in the
                ' query template.
                myAvailablityreport.DeviceSelection = " and device = " & INET_ATON(Device) & " "
                ' Replace leaves the query unchanged when a placeholder is absent, so a template
                ' without these tokens runs unfiltered.
                myAvailablityreport.SQLQuery = Replace(myAvailablityreport.SQLQuery, "<VIEWSQLFROMTIME>", myAvailablityreport.SQLFromTime)
                myAvailablityreport.SQLQuery = Replace(myAvailablityreport.SQLQuery, "<VIEWSQLTOTIME>", myAvailablityreport.SQLToTime)
                myAvailablityreport.SQLQuery = Replace(myAvailablityreport.SQLQuery, "<VIEWSQLDEVICE>", myAvailablityreport.DeviceSelection)
                Dim myDataset As New DataSetData
                ' No paging arguments are passed, so Page and PageSize stay 0.
                myDataset = GetDataSet(myAvailablityreport.SQLQuery)
                myAvailablityreport.Data = myDataset
                Return myAvailablityreport
            End If

        Catch ex As Exception
            Return Nothing
        Finally
            ReportList = Nothing
        End Try

    End Function

    Public Function GetDataSet(ByVal sqlString As String, Optional ByVal Page As Integer = 0, Optional ByVal PageSize As Integer = 0, Optional ByVal SQLCountString As String = "", Optional ByVal DatasetTableName As String = "", Optional ByVal SQLCreateString As String = "") As DataSetData
        Dim mydataset As New DataSetData
        Dim myDBDataSet As New getDataSQLModule
        Try
            ' Database errors raised by the helper are routed to the shared handler, which may
            ' write them to the daily debug log file.
            AddHandler myDBDataSet.dbError, AddressOf ServerDBLogErrorHandler.ServerDBLog_ErrorHandler
            mydataset = myDBDataSet.RetrieveDataset(sqlString, Page, PageSize, SQLCountString, DatasetTableName, SQLCreateString)
            ' Finally clears the locals only after the return value has been taken, so the caller
            ' still receives the dataset.
            Return mydataset
        Catch ex As Exception
            Return Nothing
        Finally
            myDBDataSet = Nothing
            mydataset = Nothing
        End Try
    End Function
    Public Function OpenReportDataCollection() As ReportDataCollection
        Dim ReportList As New ReportDataCollection()

        Try

            ' Nothing from Loadreports and any exception both give Nothing to the caller.
            ReportList = mdChartCache.Loadreports()

            If Not IsNothing(ReportList) Then
                Return ReportList
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        Finally
            ReportList = Nothing
        End Try
    End Function


End Module
