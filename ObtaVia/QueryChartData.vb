Imports System.ServiceProcess
Imports System.Management.Automation
Imports System.Security
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Threading
Imports System.Configuration.Install

Imports NeoSecTransfer.Renci.SshNet

Imports edtftpnet

Imports FGServerComm.ServerSocket
Imports PelbeVel

Imports PelbeVel.ReportFunctions
Imports System.DirectoryServices
Imports ObtaVia.getIPData
Imports Newtonsoft.Json

''' <summary>
''' Builds a report's SQL from its template placeholders, runs it on a background thread and hands
''' the results back through events. A caller passes a ReportData to RealtimeSecurityReport or
''' RealtimeSendReportSettingsToServer. The latter waits for any running query thread, stores the
''' report in RealtimeReportData and calls RealtimeCreateReport, which starts a new background
''' thread on RealtimeQueryReport. That thread reads RealtimeReportData, fills the placeholders from
''' IP net ranges, monitor lists, device groups, interface and device selections, and runs the query
''' through getDataSQLModule. Results come back through ReturnReportData, and failures and trace
''' messages come back through ErrorMessage, all raised on the worker thread.
''' </summary>
Public Class QueryChartData
    Public RealtimeReportData As ReportData
    Public Realtimeupdatethread As System.Threading.Thread
    ''' <summary>
    ''' One ThreadStart delegate is created with the instance and reused for every worker thread
    ''' that RealtimeCreateReport starts.
    ''' </summary>
    Public Realtimeupdatethreadstart As New ThreadStart(AddressOf RealtimeQueryReport)
    Public Event ReturnReportData(ByVal data As ReportData)
    Public Event ErrorMessage(ByVal SubRoutine As String, ByVal Message As String)
    Public isCollectionHeader As Boolean
    ''' <summary>
    ''' Set True when RealtimeSecurityReport hands a report over, and set back to False only at the
    ''' end of RealtimeQueryReport, whether the query succeeded or hit an exception.
    ''' </summary>
    Public Running As Boolean
    Public Sub RealtimeSecurityReport(ByVal realtimeReport As ReportData)
        Try
            Running = True
            ' DebugChartCache gates the verbose trace messages. They go out through ErrorMessage
            ' just like real errors, so an ErrorMessage is not always a failure.
            If DebugChartCache = True Then
                RaiseEvent ErrorMessage("RealTimeSecurityReport", "Sending report to server " & realtimeReport.ReportToken)
            End If
            RealtimeSendReportSettingsToServer(realtimeReport)
            ' Clearing the ByVal parameter only drops this local reference. The caller's variable
            ' and RealtimeReportData still hold the report.
            realtimeReport = Nothing
        Catch ex As Exception
            RaiseEvent ErrorMessage("RealtimeSecurityReport", ex.Message)
        End Try
    End Sub
    'Create a real time report from every chart thread, check is every report thread is alive and create them again when is needed.

    Public Sub RealtimeCreateReport()
        Try
            ' Every branch ends by starting a fresh worker thread. The branches differ only in the
            ' debug message and in whether an older thread was still running.
            If IsNothing(Realtimeupdatethread) = False Then
                If Realtimeupdatethread.IsAlive = True Then
                    If DebugChartCache = True Then
                        RaiseEvent ErrorMessage("RealTimeCreateReport", "I'm alive " & RealtimeReportData.ReportToken)
                    End If
                    ' Dropping the reference does not stop a live thread. In this branch the old
                    ' query keeps running beside the new one, and both read the same
                    ' RealtimeReportData field.
                    Realtimeupdatethread = Nothing
                    If DebugChartCache = True Then
                        RaiseEvent ErrorMessage("RealTimeCreateReport", "Create report again" & RealtimeReportData.ReportToken)
                    End If
                    Realtimeupdatethread = New System.Threading.Thread(Realtimeupdatethreadstart)
                    ' Background threads do not keep the process alive, so a query still running
                    ' at shutdown is abandoned.
                    Realtimeupdatethread.IsBackground = True
                    Realtimeupdatethread.Name = "QueryChartDataThread" & DateTime.Now.ToLongDateString & " " & DateTime.Now.ToLongTimeString
                    Realtimeupdatethread.Start()
                    If DebugChartCache = True Then
                        RaiseEvent ErrorMessage("RealTimeCreateReport", "Create report aggain started " & RealtimeReportData.ReportToken)
                    End If
                Else
                    ' A Thread object cannot be started again once it has run, so each run needs a
                    ' new Thread built from the shared delegate.
                    Realtimeupdatethread = New System.Threading.Thread(Realtimeupdatethreadstart)
                    Realtimeupdatethread.IsBackground = True
                    Realtimeupdatethread.Name = "QueryChartDataThread" & DateTime.Now.ToLongDateString & " " & DateTime.Now.ToLongTimeString
                    Realtimeupdatethread.Start()
                    If DebugChartCache = True Then
                        RaiseEvent ErrorMessage("RealTimeCreateReport", "Thread is alive, Create report " & RealtimeReportData.ReportToken)
                    End If
                End If
            Else
                Realtimeupdatethread = New System.Threading.Thread(Realtimeupdatethreadstart)
                Realtimeupdatethread.IsBackground = True
                Realtimeupdatethread.Name = "QueryChartDataThread" & DateTime.Now.ToLongDateString & " " & DateTime.Now.ToLongTimeString
                Realtimeupdatethread.Start()
                If DebugChartCache = True Then
                    RaiseEvent ErrorMessage("RealTimeCreateReport", "Create report " & RealtimeReportData.ReportToken)
                End If
            End If
        Catch ex As Exception
            RaiseEvent ErrorMessage("RealtimeCreateReport", ex.Message)
        End Try
    End Sub

    Public Sub RealtimeSendReportSettingsToServer(ByVal Report As ReportData)
        Try
            ' Joining waits for the previous query to finish before RealtimeReportData is
            ' replaced, because the worker reads that field throughout its run. The CurrentThread
            ' check stops a handler running on the worker thread from joining itself, which would
            ' block forever.
            If IsNothing(Realtimeupdatethread) = False AndAlso Realtimeupdatethread IsNot System.Threading.Thread.CurrentThread AndAlso Realtimeupdatethread.IsAlive = True Then
                Realtimeupdatethread.Join()
            End If
            ' After the join the field can be swapped. RealtimeCreateReport then sees a finished
            ' or missing thread and starts a new one.
            RealtimeReportData = Report
            RealtimeCreateReport()
        Catch ex As Exception
            RaiseEvent ErrorMessage("RealtimeSendReportSettingsToServer", ex.Message)
        End Try
    End Sub

    Public Sub RealtimeQueryReport()
        Dim sql As String = RealtimeReportData.SQLQuery
        Dim sqlIfnull As String = RealtimeReportData.SQLCreateQuery
        Dim SQLCountQuery As String = RealtimeReportData.SQLCountQuery
        Dim returnrec As Integer
        Dim NetRange As New ReportIPnetCollection
        Dim data As DataSetData
        Dim SrcIP As String = ""
        Dim NotSrcIP As String = ""
        Dim DstIP As String = ""
        Dim NotDstIP As String = ""
        Dim SNMPInterfaceTrafficDevice As String = ""
        Dim SNMPInterfaceId As String = ""
        Try
            ' Unlike the other trace messages, this start message is raised whether or not
            ' DebugChartCache is set.
            RaiseEvent ErrorMessage("RealTimeQuertReport", "Query Start " & RealtimeReportData.ReportToken & " " & Date.Now.ToString)
            data = New DataSetData
            Dim rangeIndex As Integer

            ' NetRanges is reloaded from the database on every run. When it is Nothing, only error
            ' messages are raised, and the four IP-net placeholders are later replaced with empty
            ' strings.
            NetRanges = ServerDBlog.GetAllIPNetRanges()
            If IsNothing(NetRanges) = True Then
                RaiseEvent ErrorMessage("RealtimeQueryreport", "No Ip Netrange (reportnetranges) Trying to use netranges")
                If IsNothing(NetRanges) = True Then
                    RaiseEvent ErrorMessage("RealtimeQueryreport", "No Ip Netrange (netranges) and (reportnetranges)")
                End If
            End If
            ' The time placeholders are filled first. The predefined-time placeholders are
            ' replaced only in sql, while sqlIfnull gets just the from and to times.
            sql = Replace(sql, "<VIEWSQLFROMTIME>", RealtimeReportData.SQLFromTime)
            sql = Replace(sql, "<VIEWSQLTOTIME>", RealtimeReportData.SQLToTime)
            sql = Replace(sql, "<PREDEFINEDREPORTTIMEASSECONDS>", mdSyslogFunctions.setPredefinedReportTimeAsSeconds(RealtimeReportData.PredefinedTime).ToString)
            sql = Replace(sql, "<PREDEFINEDREPORTTIMEASMILLISECONDS>", mdSyslogFunctions.setPredefinedReportTimeAsMilliSeconds(RealtimeReportData.PredefinedTime).ToString)
            sql = Replace(sql, "<PREDEFINEDREPORTTIMEASSYSTEMUPTIME>", mdSyslogFunctions.setPredefinedReportTimeAsSystemUptime(RealtimeReportData.PredefinedTime).ToString)
            sqlIfnull = Replace(sqlIfnull, "<VIEWSQLFROMTIME>", RealtimeReportData.SQLFromTime)
            sqlIfnull = Replace(sqlIfnull, "<VIEWSQLTOTIME>", RealtimeReportData.SQLToTime)
            ' CStr turns the interface value into the text that replaces <SNMPINTERFACEID>.
            SNMPInterfaceId = CStr(RealtimeReportData.SNMPInterface)
            If IsNothing(NetRanges) = False Then
                If NetRanges.IPnetRanges.Count > 0 Then
                    ' With one range each clause is a single condition, e.g. "and srcip between S
                    ' and E", where S and E are the INET_ATON forms of the range's start and end.
                    ' A clause is built only when sql holds its placeholder; otherwise it stays
                    ' empty.
                    If NetRanges.IPnetRanges.Count = 1 Then
                        If InStr(sql, "<NOTSRCIPINTERNALIPNET>") > 0 Then
                            NotSrcIP = "and srcip not between " & INET_ATON(NetRanges.IPnetRanges(0).ipnetstart) & " and " & INET_ATON(NetRanges.IPnetRanges(0).ipnetend)
                        End If
                        If InStr(sql, "<SRCIPINTERNALIPNET>") > 0 Then
                            SrcIP = "and srcip between " & INET_ATON(NetRanges.IPnetRanges(0).ipnetstart) & " and " & INET_ATON(NetRanges.IPnetRanges(0).ipnetend)
                        End If
                        If InStr(sql, "<NOTDSTIPINTERNALIPNET>") > 0 Then
                            NotDstIP = "and dstip not between " & INET_ATON(NetRanges.IPnetRanges(0).ipnetstart) & " and " & INET_ATON(NetRanges.IPnetRanges(0).ipnetend)
                        End If
                        If InStr(sql, "<DSTIPINTERNALIPNET>") > 0 Then
                            DstIP = "and dstip between " & INET_ATON(NetRanges.IPnetRanges(0).ipnetstart) & " and " & INET_ATON(NetRanges.IPnetRanges(0).ipnetend)
                        End If
                    ElseIf NetRanges.IPnetRanges.Count > 1 Then
                        ' With several ranges each clause joins one condition per range inside
                        ' parentheses. Negated clauses join with and, positive clauses with or, so
                        ' two ranges give SrcIP "and (srcip between S1 and E1 or srcip between S2
                        ' and E2)" and NotSrcIP "and (srcip not between S1 and E1 and srcip not
                        ' between S2 and E2)".
                        Dim tmpNetData As New ReportInternIPData
                        ' An exception while building is swallowed, and whatever text was built so
                        ' far is still put into the queries below.
                        Try
                            If InStr(sql, "<NOTSRCIPINTERNALIPNET>") > 0 Then
                                NotSrcIP = "and ("
                                For rangeIndex = 0 To NetRanges.IPnetRanges.Count - 1
                                    tmpNetData = NetRanges.IPnetRanges(rangeIndex)
                                    NotSrcIP = NotSrcIP & "srcip not between " & INET_ATON(tmpNetData.IPnetStart) & " and " & INET_ATON(tmpNetData.IPnetEnd)
                                    ' The last index closes the parenthesis. Every other index
                                    ' adds the joining word before the next condition.
                                    If rangeIndex = NetRanges.IPnetRanges.Count - 1 Then
                                        NotSrcIP &= ")"
                                        Exit For
                                    Else
                                        NotSrcIP &= " and "
                                    End If
                                Next
                            End If
                            If InStr(sql, "<SRCIPINTERNALIPNET>") > 0 Then
                                SrcIP = "and ("
                                For rangeIndex = 0 To NetRanges.IPnetRanges.Count - 1
                                    tmpNetData = NetRanges.IPnetRanges(rangeIndex)
                                    SrcIP &= "srcip between " & INET_ATON(tmpNetData.IPnetStart) & " and " & INET_ATON(tmpNetData.IPnetEnd)
                                    If rangeIndex = (NetRanges.IPnetRanges.Count - 1) Then
                                        SrcIP &= ")"
                                    Else
                                        SrcIP &= " or "
                                    End If
                                Next
                            End If
                            If InStr(sql, "<NOTDSTIPINTERNALIPNET>") > 0 Then
                                NotDstIP = "and ("
                                For rangeIndex = 0 To NetRanges.IPnetRanges.Count - 1
                                    tmpNetData = NetRanges.IPnetRanges(rangeIndex)
                                    NotDstIP = NotDstIP & "dstip not between " & INET_ATON(tmpNetData.IPnetStart) & " and " & INET_ATON(tmpNetData.IPnetEnd)
                                    If rangeIndex = NetRanges.IPnetRanges.Count - 1 Then
                                        NotDstIP &= ")"
                                        Exit For
                                    Else
                                        NotDstIP &= " and "
                                    End If
                                Next
                            End If
                            If InStr(sql, "<DSTIPINTERNALIPNET>") > 0 Then
                                DstIP = "and ("
                                For rangeIndex = 0 To NetRanges.IPnetRanges.Count - 1
                                    tmpNetData = NetRanges.IPnetRanges(rangeIndex)
                                    DstIP = DstIP & "dstip between " & INET_ATON(tmpNetData.IPnetStart) & " and " & INET_ATON(tmpNetData.IPnetEnd)
                                    If rangeIndex = NetRanges.IPnetRanges.Count - 1 Then
                                        DstIP &= ")"
                                        Exit For
                                    Else
                                        DstIP &= " or "
                                    End If
                                Next
                            End If
                        Catch
                            'nothing to do.
                        Finally
                            tmpNetData = Nothing
                        End Try
                    End If
                End If
            End If

            ' Monitor groups are joined with or, e.g. ids 3 and 7 give "and
            ' (monitorlist.monitorgroupid = 3 or monitorlist.monitorgroupid = 7)". A Nothing or
            ' empty list leaves the string empty, so <MONITORLIST> is simply removed.
            Dim MonGroupStr As String = ""
            If IsNothing(RealtimeReportData.MonitorLists) = False Then
                If RealtimeReportData.MonitorLists.Count > 0 Then
                    MonGroupStr = "and ("
                    Dim index As Integer
                    For index = 0 To RealtimeReportData.MonitorLists.Count - 1
                        MonGroupStr = MonGroupStr & "monitorlist.monitorgroupid = " & RealtimeReportData.MonitorLists(index)
                        If index = RealtimeReportData.MonitorLists.Count - 1 Then
                            MonGroupStr &= ")"
                            Exit For
                        Else
                            MonGroupStr &= " or "
                        End If
                    Next
                End If
            End If

            ' Device groups follow the same pattern on devicegroups.id. With no groups,
            ' <DEVICEGROUP> is removed.
            Dim GroupStr As String = ""
            If IsNothing(RealtimeReportData.DeviceGroups) = False Then
                If RealtimeReportData.DeviceGroups.Count > 0 Then
                    Dim index As Integer = 0
                    GroupStr = "and ("
                    For index = 0 To RealtimeReportData.DeviceGroups.Count - 1
                        GroupStr = GroupStr & "devicegroups.id = " & RealtimeReportData.DeviceGroups(index)
                        If index = RealtimeReportData.DeviceGroups.Count - 1 Then
                            GroupStr &= ")"
                            Exit For
                        Else
                            GroupStr &= " or "
                        End If
                    Next
                End If
            End If

            Dim InterfaceTypeStr As String = ""
            ' The interface type clause is always built, e.g. a value of 2 gives " and
            ' (Interfacetype = 2)". It is built even when the template has no <SNMPINTERFACETYPE>.
            InterfaceTypeStr = " and (Interfacetype = " & RealtimeReportData.InterfaceType & ")"
            sql = Replace(sql, "<SNMPINTERFACETYPE>", InterfaceTypeStr)
            sql = Replace(sql, "<MONITORLIST>", MonGroupStr)
            sql = Replace(sql, "<DEVICEGROUP>", GroupStr)
            sql = Replace(sql, "<NOTSRCIPINTERNALIPNET>", NotSrcIP)
            sql = Replace(sql, "<SRCIPINTERNALIPNET>", SrcIP)
            sql = Replace(sql, "<NOTDSTIPINTERNALIPNET>", NotDstIP)
            sql = Replace(sql, "<DSTIPINTERNALIPNET>", DstIP)
            sql = Replace(sql, "<SNMPINTERFACEID>", SNMPInterfaceId)
            ' SNMPInterfaceTrafficDevice is never filled here, so this placeholder is always
            ' replaced with an empty string.
            sql = Replace(sql, "<SNMPINTERFACETRAFFICDEVICE>", SNMPInterfaceTrafficDevice)
            ' sqlIfnull gets only the IP-net and device placeholders. The monitor list, device
            ' group and interface placeholders are replaced in sql alone.
            sqlIfnull = Replace(sqlIfnull, "<NOTSRCIPINTERNALIPNET>", NotSrcIP)
            sqlIfnull = Replace(sqlIfnull, "<SRCIPINTERNALIPNET>", SrcIP)
            sqlIfnull = Replace(sqlIfnull, "<NOTDSTIPINTERNALIPNET>", NotDstIP)
            sqlIfnull = Replace(sqlIfnull, "<DSTIPINTERNALIPNET>", DstIP)

            sql = Replace(sql, "<VIEWSQLDEVICE>", RealtimeReportData.DeviceSelection)
            ' Device selection is substituted after the filters, with the same values for both
            ' queries.
            sql = Replace(sql, "<VIEWSQLFROMDEVICES>", GlobalReportFunctions.CreateSQLDeviceArraySelection(RealtimeReportData.DeviceArray))
            sqlIfnull = Replace(sqlIfnull, "<VIEWSQLDEVICE>", RealtimeReportData.DeviceSelection)
            sqlIfnull = Replace(sqlIfnull, "<VIEWSQLFROMDEVICES>", GlobalReportFunctions.CreateSQLDeviceArraySelection(RealtimeReportData.DeviceArray))
            If DebugChartCache = True Then
                RaiseEvent ErrorMessage("RealTimeQueryReport", "Query " & sql)
            End If
            Dim getdata As New getDataSQLModule
            ' Database errors raised by getdata go to ServerDBLog_ErrorHandler, not to this
            ' class's ErrorMessage event.
            AddHandler getdata.dbError, AddressOf ServerDBLog_ErrorHandler
            Try
                ' Page, page size, count query and report token are passed as stored in
                ' RealtimeReportData. The count query gets no placeholder replacement here.
                data = getdata.RetrieveDataset(sql, RealtimeReportData.SQLPage, RealtimeReportData.SQLPageSize, RealtimeReportData.SQLCountQuery, RealtimeReportData.ReportToken, sqlIfnull)
                If DebugChartCache = True Then
                    RaiseEvent ErrorMessage("RealTimeQuertReport", "Query End " & RealtimeReportData.ReportToken & " " & Date.Now.ToString)
                End If
                returnrec = data.TotalRecords
                ' Results are published only when rows came back. ReturnReportData handlers run on
                ' this worker thread, so handlers that touch UI controls must marshal the call
                ' themselves.
                If IsNothing(data.Data) = False Then
                    ' The result is stored on the shared RealtimeReportData before the event, so
                    ' the handler receives the same object this class keeps.
                    RealtimeReportData.Data = data
                    RaiseEvent ReturnReportData(RealtimeReportData)
                Else
                    RaiseEvent ErrorMessage("RealTimeQuertReport", "No data returned " & RealtimeReportData.ReportToken & " " & Date.Now.ToString)
                End If
            Catch ex As Exception
                RaiseEvent ErrorMessage("RealtimeQueryReport", ex.Message)
            Finally
                getdata = Nothing
            End Try
            ' Reached even when the query threw, because the inner Catch has already reported that
            ' error.
            Running = False
        Catch ex As Exception
            RaiseEvent ErrorMessage("RealtimeQueryReport", ex.Message)
            Running = False
        Finally
            ' Clearing the locals only drops references. RealtimeReportData and the result stored
            ' in it are unaffected.
            data = Nothing
            sql = Nothing
            sqlIfnull = Nothing
            SQLCountQuery = Nothing
            NetRange = Nothing
            SrcIP = Nothing
            NotSrcIP = Nothing
            DstIP = Nothing
            NotDstIP = Nothing
            SNMPInterfaceTrafficDevice = Nothing
            SNMPInterfaceId = Nothing
        End Try
    End Sub

    Private Function getSqlInternalIPnet(ByVal NetRange As ArrayList) As String
        Try
            getSqlInternalIPnet = Nothing
        Catch ex As Exception
            RaiseEvent ErrorMessage("getSqlInternalIPnet", ex.Message)
            getSqlInternalIPnet = Nothing
        End Try
    End Function
End Class
