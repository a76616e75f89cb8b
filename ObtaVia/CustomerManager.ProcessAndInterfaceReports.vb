' Builds monitoring reports on request: each public function reads the full report collection,
' looks up one report by a fixed name, and turns that report's stored SQL template into a runnable
' query for a single device. The steps run in a set order. SetPredefinedReportTime turns the
' requested range and reference time into a from/to pair. Those times, a device clause built from
' INET_ATON, and the monitor or interface ID are written into the report and then substituted for
' angle-bracket tokens in SQLQuery. GetDataset runs the finished text, and its result is attached
' as the report's Data before the report is returned.
Imports PelbeVel.mdGeneral
Imports PelbeVel.mdSyslogFunctions

Partial Class CustomerManager
    Inherits MarshalByRefObject
    Implements PelbeVel.ISyslogServerManager

    ''' <summary>
    ''' Returns the PROCESS_CPUUSAGE report with its query filled in for one device and monitor, and
    ''' with its data loaded. Gives Nothing when that report name is absent or when any step throws,
    ''' so callers cannot tell the two cases apart. TimeRange defaults to Last24Hours and Time to
    ''' Nothing, which for Date is its minimum value; both go to SetPredefinedReportTime unchanged.
    ''' </summary>
    Public Function getProcessCPUUsage(ByVal Device As String, ByVal MonitorID As Integer, Optional ByVal TimeRange As PelbeVel.PredefinedReportTime = PelbeVel.PredefinedReportTime.Last24Hours, Optional ByVal Time As Date = Nothing) As PelbeVel.ReportData Implements PelbeVel.ISyslogServerManager.getProcessCPUUsage

        ' Each of these New instances is replaced by a call result before it is read on the
        ' success path, so nothing from these initial objects reaches the caller.
        Dim myReportDataCollection As New PelbeVel.ReportDataCollection
        Dim myreport As New PelbeVel.ReportData
        Dim myreporttime As New PelbeVel.ReportTime
        Dim myData As New PelbeVel.DataSetData

        Try
            '### Read all Reports
            myReportDataCollection = OpenReportDataCollection()

            ' Find signals a missing report name with -1; any other value is used directly as the
            ' position passed to Item.
            Dim index As Integer = myReportDataCollection.Find("PROCESS_CPUUSAGE")

            If Not index = -1 Then

                myreport = myReportDataCollection.Item(index)

                '### Set times for reporting
                myreporttime = SetPredefinedReportTime(TimeRange, Time)

                ' The SQL-side times are kept on the report because the Replace calls below read
                ' them back from these properties rather than from myreporttime.
                myreport.SQLToTime = myreporttime.TimeTo
                myreport.SQLFromTime = myreporttime.TimeFrom

                ' The text forms of the range go only onto the returned report; no token in the
                ' query is filled from them.
                myreport.FromDateTime = myreporttime.TimeFromText
                myreport.ToDateTime = myreporttime.TimeToText

                ' Sets the literal marker "NOCOUNT" on the report; nothing in this method reads it
                ' again, so it only travels with the returned object.
                myreport.SQLCountQuery = "NOCOUNT"
                ' The clause starts with "and", so the template must already have a condition
                ' before the <VIEWSQLDEVICE> token. The spaces on both sides keep it apart from
                ' the surrounding SQL text once it is spliced in.
                myreport.DeviceSelection = " and device = " & INET_ATON(Device) & " "

                ' The monitor ID is stored on the report first, and the first Replace below reads
                ' it back from there.
                myreport.SNMPInterface = MonitorID

                ' Each Replace swaps every occurrence of its token and leaves the query unchanged
                ' if the token is absent. For example, a MonitorID of 7 turns each
                ' "<SNMPINTERFACEID>" into "7". Matching is case-sensitive, so a token spelled
                ' differently in the template stays in the query.
                myreport.SQLQuery = Replace(myreport.SQLQuery, "<SNMPINTERFACEID>", myreport.SNMPInterface)
                myreport.SQLQuery = Replace(myreport.SQLQuery, "<VIEWSQLFROMTIME>", myreport.SQLFromTime)
                myreport.SQLQuery = Replace(myreport.SQLQuery, "<VIEWSQLTOTIME>", myreport.SQLToTime)
                myreport.SQLQuery = Replace(myreport.SQLQuery, "<VIEWSQLDEVICE>", myreport.DeviceSelection)

                ' Only the finished query text carries information here; the other arguments are
                ' zero or empty. The returned data object becomes the report's Data.
                myData = GetDataset(myreport.SQLQuery, 0, 0, "", "", "")
                myreport.Data = myData

                ' VB takes the return value when Return runs, before the Finally block. Clearing
                ' myreport in Finally therefore does not turn the caller's result into Nothing.
                Return myreport
            End If

        Catch ex As Exception
            ' Catches failures from every step in the Try block, including reading the collection,
            ' computing the times and running the query.
            Return Nothing
        Finally
            ' This block runs on the success, not-found and exception paths alike, and it only
            ' drops the local references.
            myReportDataCollection = Nothing
            myreport = Nothing
            myreporttime = Nothing
            myData = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Follows the same steps as getProcessCPUUsage for the report named PROCESS_VIRTUALMEMUSAGE,
    ''' with the same defaults. If the name is not found the function reaches End Function without a
    ''' Return, so the caller receives Nothing, the same result as when an exception is caught.
    ''' </summary>
    Public Function getProcessVirtualMemUsage(ByVal Device As String, ByVal MonitorID As Integer, Optional ByVal TimeRange As PelbeVel.PredefinedReportTime = PelbeVel.PredefinedReportTime.Last24Hours, Optional ByVal Time As Date = Nothing) As PelbeVel.ReportData Implements PelbeVel.ISyslogServerManager.getProcessVirtualMemUsage

        Dim myReportDataCollection As New PelbeVel.ReportDataCollection
        Dim myreport As New PelbeVel.ReportData
        Dim myreporttime As New PelbeVel.ReportTime
        Dim myData As New PelbeVel.DataSetData

        Try
            '### Read all Reports
            myReportDataCollection = OpenReportDataCollection()

            ' The report name is a fixed literal, so a collection without this exact entry makes
            ' every call return Nothing.
            Dim index As Integer = myReportDataCollection.Find("PROCESS_VIRTUALMEMUSAGE")

            If Not index = -1 Then

                myreport = myReportDataCollection.Item(index)

                '### Set times for reporting
                myreporttime = SetPredefinedReportTime(TimeRange, Time)

                myreport.SQLToTime = myreporttime.TimeTo
                myreport.SQLFromTime = myreporttime.TimeFrom

                myreport.FromDateTime = myreporttime.TimeFromText
                myreport.ToDateTime = myreporttime.TimeToText

                myreport.SQLCountQuery = "NOCOUNT"
                ' The device clause is built the same way as in the other functions in this file,
                ' so it carries the same need for a preceding condition in the template.
                myreport.DeviceSelection = " and device = " & INET_ATON(Device) & " "

                myreport.SNMPInterface = MonitorID

                ' The same four tokens are filled in the same order as in getProcessCPUUsage, each
                ' from the property just assigned above.
                myreport.SQLQuery = Replace(myreport.SQLQuery, "<SNMPINTERFACEID>", myreport.SNMPInterface)
                myreport.SQLQuery = Replace(myreport.SQLQuery, "<VIEWSQLFROMTIME>", myreport.SQLFromTime)
                myreport.SQLQuery = Replace(myreport.SQLQuery, "<VIEWSQLTOTIME>", myreport.SQLToTime)
                myreport.SQLQuery = Replace(myreport.SQLQuery, "<VIEWSQLDEVICE>", myreport.DeviceSelection)

                myData = GetDataset(myreport.SQLQuery, 0, 0, "", "", "")
                myreport.Data = myData

                ' Returns the same report object whose SQLQuery now holds the filled-in text
                ' rather than the template.
                Return myreport
            End If

        Catch ex As Exception
            Return Nothing
        Finally
            myReportDataCollection = Nothing
            myreport = Nothing
            myreporttime = Nothing
            myData = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Follows the same steps as getProcessCPUUsage for the report named PROCESS_PAGEFILEUSAGE,
    ''' with identical defaults and identical handling of a missing name or an exception.
    ''' </summary>
    Public Function getProcessPageFileUsage(ByVal Device As String, ByVal MonitorID As Integer, Optional ByVal TimeRange As PelbeVel.PredefinedReportTime = PelbeVel.PredefinedReportTime.Last24Hours, Optional ByVal Time As Date = Nothing) As PelbeVel.ReportData Implements PelbeVel.ISyslogServerManager.getProcessPageFileUsage

        Dim myReportDataCollection As New PelbeVel.ReportDataCollection
        Dim myreport As New PelbeVel.ReportData
        Dim myreporttime As New PelbeVel.ReportTime
        Dim myData As New PelbeVel.DataSetData

        Try
            '### Read all Reports
            myReportDataCollection = OpenReportDataCollection()

            ' This is the only line that differs from the two process functions above; everything
            ' after the lookup is the same sequence.
            Dim index As Integer = myReportDataCollection.Find("PROCESS_PAGEFILEUSAGE")

            If Not index = -1 Then

                myreport = myReportDataCollection.Item(index)

                '### Set times for reporting
                myreporttime = SetPredefinedReportTime(TimeRange, Time)

                myreport.SQLToTime = myreporttime.TimeTo
                myreport.SQLFromTime = myreporttime.TimeFrom

                myreport.FromDateTime = myreporttime.TimeFromText
                myreport.ToDateTime = myreporttime.TimeToText

                myreport.SQLCountQuery = "NOCOUNT"
                myreport.DeviceSelection = " and device = " & INET_ATON(Device) & " "

                myreport.SNMPInterface = MonitorID

                myreport.SQLQuery = Replace(myreport.SQLQuery, "<SNMPINTERFACEID>", myreport.SNMPInterface)
                myreport.SQLQuery = Replace(myreport.SQLQuery, "<VIEWSQLFROMTIME>", myreport.SQLFromTime)
                myreport.SQLQuery = Replace(myreport.SQLQuery, "<VIEWSQLTOTIME>", myreport.SQLToTime)
                myreport.SQLQuery = Replace(myreport.SQLQuery, "<VIEWSQLDEVICE>", myreport.DeviceSelection)

                ' The query run here has had its time range, device and monitor tokens replaced by
                ' the four substitutions above.
                myData = GetDataset(myreport.SQLQuery, 0, 0, "", "", "")
                myreport.Data = myData

                Return myreport
            End If

        Catch ex As Exception
            Return Nothing
        Finally
            myReportDataCollection = Nothing
            myreport = Nothing
            myreporttime = Nothing
            myData = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds the INTERFACE_AVAILABILITY report for one device interface. It differs from the
    ''' process functions in taking an interface type, which is stored on the report and spliced
    ''' into an extra &lt;SNMPINTERFACETYPE&gt; token as a filter.
    ''' </summary>
    Public Function getInterfaceAvailability(ByVal Device As String, ByVal InterfaceID As Integer, ByVal InterfaceType As PelbeVel.SNMP_InterfaceType, Optional ByVal TimeRange As PelbeVel.PredefinedReportTime = PelbeVel.PredefinedReportTime.Last24Hours, Optional ByVal Time As Date = Nothing) As PelbeVel.ReportData Implements PelbeVel.ISyslogServerManager.getInterfaceAvailability

        Dim myReportDataCollection As New PelbeVel.ReportDataCollection
        Dim myreporttime As New PelbeVel.ReportTime
        Dim myreport As New PelbeVel.ReportData
        Dim myData As New PelbeVel.DataSetData
        Dim mySnmpInterfaceType As String = ""

        Try
            '### Read all Reports
            myReportDataCollection = OpenReportDataCollection()

            ' index is set only inside the branches below, which cover the Interface,
            ' VLANinterface and Tunnel values.
            Dim index As Integer

            ' All three branches search for the same report name, so within them the interface
            ' type does not pick a report. It matters only through the Interfacetype clause added
            ' to the query below.
            If InterfaceType = PelbeVel.SNMP_InterfaceType.Interface Then
                '### Physical Interfaces
                index = myReportDataCollection.Find("INTERFACE_AVAILABILITY")
            ElseIf InterfaceType = PelbeVel.SNMP_InterfaceType.VLANinterface Then
                '### VLAN Interfaces
                index = myReportDataCollection.Find("INTERFACE_AVAILABILITY")

            ElseIf InterfaceType = PelbeVel.SNMP_InterfaceType.Tunnel Then
                '### FortiGate Tunnel Interfaces
                index = myReportDataCollection.Find("INTERFACE_AVAILABILITY")
            End If

            If Not index = -1 Then

                myreport = myReportDataCollection.Item(index)

                '### Set times for reporting
                myreporttime = SetPredefinedReportTime(TimeRange, Time)

                myreport.SQLToTime = myreporttime.TimeTo
                myreport.SQLFromTime = myreporttime.TimeFrom

                myreport.FromDateTime = myreporttime.TimeFromText
                myreport.ToDateTime = myreporttime.TimeToText

                myreport.SQLCountQuery = "NOCOUNT"
                myreport.DeviceSelection = " and device = " & INET_ATON(Device) & " "

                ' The interface ID goes into SNMPInterface, the same property that the process
                ' functions fill with their monitor ID.
                myreport.SNMPInterface = InterfaceID
                ' The type is stored on the report before the clause is built, because the clause
                ' reads it back from the report.
                myreport.InterfaceType = InterfaceType

                ' The clause is built by concatenating the stored type. If that value converts to
                ' 2, the text becomes " and (Interfacetype = 2)". Like the device clause, it
                ' starts with "and" and needs a preceding condition in the template.
                mySnmpInterfaceType = " and (Interfacetype = " & myreport.InterfaceType & ")"

                ' The type token is filled first; the remaining four substitutions match those in
                ' the process functions.
                myreport.SQLQuery = Replace(myreport.SQLQuery, "<SNMPINTERFACETYPE>", mySnmpInterfaceType)
                myreport.SQLQuery = Replace(myreport.SQLQuery, "<SNMPINTERFACEID>", myreport.SNMPInterface)
                myreport.SQLQuery = Replace(myreport.SQLQuery, "<VIEWSQLFROMTIME>", myreport.SQLFromTime)
                myreport.SQLQuery = Replace(myreport.SQLQuery, "<VIEWSQLTOTIME>", myreport.SQLToTime)
                myreport.SQLQuery = Replace(myreport.SQLQuery, "<VIEWSQLDEVICE>", myreport.DeviceSelection)

                ' The query text now includes both the interface-type clause and the device
                ' clause.
                myData = GetDataset(myreport.SQLQuery, 0, 0, "", "", "")
                myreport.Data = myData

                ' The returned report also carries InterfaceType and SNMPInterface, so a caller
                ' can read back which interface the data belongs to.
                Return myreport
            End If

        Catch ex As Exception
            Return Nothing
        Finally
            myReportDataCollection = Nothing
            myreporttime = Nothing
            myreport = Nothing
            myData = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Builds the SNMP_INTERFACE_STATISTICS_BPS report with the same steps, parameters and defaults
    ''' as getInterfaceAvailability; only the report name differs.
    ''' </summary>
    Public Function getInterfaceBPS(ByVal Device As String, ByVal InterfaceID As Integer, ByVal InterfaceType As PelbeVel.SNMP_InterfaceType, Optional ByVal TimeRange As PelbeVel.PredefinedReportTime = PelbeVel.PredefinedReportTime.Last24Hours, Optional ByVal Time As Date = Nothing) As PelbeVel.ReportData Implements PelbeVel.ISyslogServerManager.getInterfaceBPS
        Dim myReportDataCollection As New PelbeVel.ReportDataCollection
        Dim myreport As New PelbeVel.ReportData
        Dim myreporttime As New PelbeVel.ReportTime
        Dim myData As New PelbeVel.DataSetData
        Dim mySNMPInterfaceType As String = ""

        Try
            '### Read all Reports
            myReportDataCollection = OpenReportDataCollection()

            Dim index As Integer

            ' All three branches look up SNMP_INTERFACE_STATISTICS_BPS, so the choice among them
            ' does not change which report is used.
            If InterfaceType = PelbeVel.SNMP_InterfaceType.Interface Then
                '### Physical Interfaces
                index = myReportDataCollection.Find("SNMP_INTERFACE_STATISTICS_BPS")
            ElseIf InterfaceType = PelbeVel.SNMP_InterfaceType.VLANinterface Then
                '### VLAN Interfaces
                index = myReportDataCollection.Find("SNMP_INTERFACE_STATISTICS_BPS")
            ElseIf InterfaceType = PelbeVel.SNMP_InterfaceType.Tunnel Then
                '### FortiGate Tunnel Interfaces
                index = myReportDataCollection.Find("SNMP_INTERFACE_STATISTICS_BPS")
            End If

            If Not index = -1 Then
                myreport = myReportDataCollection.Item(index)

                '### Set times for reporting
                myreporttime = SetPredefinedReportTime(TimeRange, Time)

                myreport.SQLToTime = myreporttime.TimeTo
                myreport.SQLFromTime = myreporttime.TimeFrom

                myreport.FromDateTime = myreporttime.TimeFromText
                myreport.ToDateTime = myreporttime.TimeToText

                myreport.SQLCountQuery = "NOCOUNT"
                myreport.DeviceSelection = " and device = " & INET_ATON(Device) & " "
                myreport.SNMPInterface = InterfaceID
                myreport.InterfaceType = InterfaceType

                ' Produces the same interface-type filter text as in getInterfaceAvailability,
                ' from the value just stored on the report.
                mySNMPInterfaceType = " and (Interfacetype = " & myreport.InterfaceType & ")"

                ' Five tokens are replaced in a fixed order, and a template lacking any of them is
                ' simply left unchanged at that spot.
                myreport.SQLQuery = Replace(myreport.SQLQuery, "<SNMPINTERFACETYPE>", mySNMPInterfaceType)
                myreport.SQLQuery = Replace(myreport.SQLQuery, "<SNMPINTERFACEID>", myreport.SNMPInterface)
                myreport.SQLQuery = Replace(myreport.SQLQuery, "<VIEWSQLFROMTIME>", myreport.SQLFromTime)
                myreport.SQLQuery = Replace(myreport.SQLQuery, "<VIEWSQLTOTIME>", myreport.SQLToTime)
                myreport.SQLQuery = Replace(myreport.SQLQuery, "<VIEWSQLDEVICE>", myreport.DeviceSelection)

                ' The query passed to GetDataset here is the fully substituted text, and its
                ' result becomes the report's Data.
                myData = GetDataset(myreport.SQLQuery, 0, 0, "", "", "")
                myreport.Data = myData

                Return myreport
            End If

        Catch ex As Exception
            Return Nothing

        Finally
            myReportDataCollection = Nothing
            myreport = Nothing
            myreporttime = Nothing
            myData = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Builds the SNMP_INTERFACE_STATISTICS_BYTES report with the same sequence as getInterfaceBPS;
    ''' the report name is the only difference.
    ''' </summary>
    Public Function getInterfaceBytes(ByVal Device As String, ByVal InterfaceID As Integer, ByVal InterfaceType As PelbeVel.SNMP_InterfaceType, Optional ByVal TimeRange As PelbeVel.PredefinedReportTime = PelbeVel.PredefinedReportTime.Last24Hours, Optional ByVal Time As Date = Nothing) As PelbeVel.ReportData Implements PelbeVel.ISyslogServerManager.getInterfaceBytes
        Dim myReportDataCollection As New PelbeVel.ReportDataCollection
        Dim myreport As New PelbeVel.ReportData
        Dim myreporttime As New PelbeVel.ReportTime
        Dim myData As New PelbeVel.DataSetData
        Dim mySNMPInterfaceType As String = ""

        Try
            '### Read all Reports
            myReportDataCollection = OpenReportDataCollection()

            Dim index As Integer

            ' All three branches use the name SNMP_INTERFACE_STATISTICS_BYTES, so the interface
            ' type only affects the filter clause.
            If InterfaceType = PelbeVel.SNMP_InterfaceType.Interface Then
                '### Physical Interfaces
                index = myReportDataCollection.Find("SNMP_INTERFACE_STATISTICS_BYTES")
            ElseIf InterfaceType = PelbeVel.SNMP_InterfaceType.VLANinterface Then
                '### VLAN Interfaces
                index = myReportDataCollection.Find("SNMP_INTERFACE_STATISTICS_BYTES")
            ElseIf InterfaceType = PelbeVel.SNMP_InterfaceType.Tunnel Then
                '### FortiGate Tunnel Interfaces
                index = myReportDataCollection.Find("SNMP_INTERFACE_STATISTICS_BYTES")
            End If

            If Not index = -1 Then
                myreport = myReportDataCollection.Item(index)

                '### Set times for reporting
                myreporttime = SetPredefinedReportTime(TimeRange, Time)

                myreport.SQLToTime = myreporttime.TimeTo
                myreport.SQLFromTime = myreporttime.TimeFrom

                myreport.FromDateTime = myreporttime.TimeFromText
                myreport.ToDateTime = myreporttime.TimeToText

                myreport.SQLCountQuery = "NOCOUNT"
                myreport.DeviceSelection = " and device = " & INET_ATON(Device) & " "
                myreport.SNMPInterface = InterfaceID
                myreport.InterfaceType = InterfaceType

                ' This is the same interface-type clause as in the other interface functions, so
                ' it likewise needs a condition before its token in the template.
                mySNMPInterfaceType = " and (Interfacetype = " & myreport.InterfaceType & ")"

                myreport.SQLQuery = Replace(myreport.SQLQuery, "<SNMPINTERFACETYPE>", mySNMPInterfaceType)
                myreport.SQLQuery = Replace(myreport.SQLQuery, "<SNMPINTERFACEID>", myreport.SNMPInterface)
                myreport.SQLQuery = Replace(myreport.SQLQuery, "<VIEWSQLFROMTIME>", myreport.SQLFromTime)
                myreport.SQLQuery = Replace(myreport.SQLQuery, "<VIEWSQLTOTIME>", myreport.SQLToTime)
                myreport.SQLQuery = Replace(myreport.SQLQuery, "<VIEWSQLDEVICE>", myreport.DeviceSelection)

                myData = GetDataset(myreport.SQLQuery, 0, 0, "", "", "")
                myreport.Data = myData

                ' A report found and filled without error is returned. A missing name falls
                ' through to End Function, and the caller receives Nothing.
                Return myreport
            End If

        Catch ex As Exception
            Return Nothing

        Finally
            myReportDataCollection = Nothing
            myreport = Nothing
            myreporttime = Nothing
            myData = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Builds the SNMP_INTERFACE_STATISTICS_ERRORS report with the same steps and defaults as the
    ''' other interface functions in this file.
    ''' </summary>
    Public Function getInterfaceErrors(ByVal Device As String, ByVal InterfaceID As Integer, ByVal InterfaceType As PelbeVel.SNMP_InterfaceType, Optional ByVal TimeRange As PelbeVel.PredefinedReportTime = PelbeVel.PredefinedReportTime.Last24Hours, Optional ByVal Time As Date = Nothing) As PelbeVel.ReportData Implements PelbeVel.ISyslogServerManager.getInterfaceErrors

        Dim myReportDataCollection As New PelbeVel.ReportDataCollection
        Dim myreport As New PelbeVel.ReportData
        Dim myreporttime As New PelbeVel.ReportTime
        Dim myData As New PelbeVel.DataSetData
        Dim mySNMPInterfaceType As String = ""

        Try
            '### Read all Reports
            myReportDataCollection = OpenReportDataCollection()

            Dim index As Integer

            ' Each branch looks up SNMP_INTERFACE_STATISTICS_ERRORS.
            If InterfaceType = PelbeVel.SNMP_InterfaceType.Interface Then
                '### Physical Interfaces
                index = myReportDataCollection.Find("SNMP_INTERFACE_STATISTICS_ERRORS")
            ElseIf InterfaceType = PelbeVel.SNMP_InterfaceType.VLANinterface Then
                '### VLAN Interfaces
                index = myReportDataCollection.Find("SNMP_INTERFACE_STATISTICS_ERRORS")
            ElseIf InterfaceType = PelbeVel.SNMP_InterfaceType.Tunnel Then
                '### FortiGate Tunnel Interfaces
                index = myReportDataCollection.Find("SNMP_INTERFACE_STATISTICS_ERRORS")
            End If

            If Not index = -1 Then
                myreport = myReportDataCollection.Item(index)

                '### Set times for reporting
                myreporttime = SetPredefinedReportTime(TimeRange, Time)

                myreport.SQLToTime = myreporttime.TimeTo
                myreport.SQLFromTime = myreporttime.TimeFrom

                myreport.FromDateTime = myreporttime.TimeFromText
                myreport.ToDateTime = myreporttime.TimeToText

                myreport.SQLCountQuery = "NOCOUNT"
                myreport.DeviceSelection = " and device = " & INET_ATON(Device) & " "
                myreport.SNMPInterface = InterfaceID
                myreport.InterfaceType = InterfaceType

                ' The filter text is taken from the type just stored on the report, not directly
                ' from the parameter.
                mySNMPInterfaceType = " and (Interfacetype = " & myreport.InterfaceType & ")"

                myreport.SQLQuery = Replace(myreport.SQLQuery, "<SNMPINTERFACETYPE>", mySNMPInterfaceType)
                myreport.SQLQuery = Replace(myreport.SQLQuery, "<SNMPINTERFACEID>", myreport.SNMPInterface)
                myreport.SQLQuery = Replace(myreport.SQLQuery, "<VIEWSQLFROMTIME>", myreport.SQLFromTime)
                myreport.SQLQuery = Replace(myreport.SQLQuery, "<VIEWSQLTOTIME>", myreport.SQLToTime)
                myreport.SQLQuery = Replace(myreport.SQLQuery, "<VIEWSQLDEVICE>", myreport.DeviceSelection)

                ' Any failure while the query runs is caught below and turned into a Nothing
                ' result.
                myData = GetDataset(myreport.SQLQuery, 0, 0, "", "", "")
                myreport.Data = myData

                Return myreport
            End If

        Catch ex As Exception
            Return Nothing

        Finally
            myReportDataCollection = Nothing
            myreport = Nothing
            myreporttime = Nothing
            myData = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Builds the SNMP_INTERFACE_STATISTICS_DISCARDS report with the same steps and defaults as the
    ''' other interface functions; only the report name differs.
    ''' </summary>
    Public Function getInterfaceDiscards(ByVal Device As String, ByVal InterfaceID As Integer, ByVal InterfaceType As PelbeVel.SNMP_InterfaceType, Optional ByVal TimeRange As PelbeVel.PredefinedReportTime = PelbeVel.PredefinedReportTime.Last24Hours, Optional ByVal Time As Date = Nothing) As PelbeVel.ReportData Implements PelbeVel.ISyslogServerManager.getInterfaceDiscards

        Dim myReportDataCollection As New PelbeVel.ReportDataCollection
        Dim myreport As New PelbeVel.ReportData
        Dim myreporttime As New PelbeVel.ReportTime
        Dim myData As New PelbeVel.DataSetData
        Dim mySNMPInterfaceType As String = ""

        Try
            '### Read all Reports
            myReportDataCollection = OpenReportDataCollection()

            Dim index As Integer

            ' All three branches search for SNMP_INTERFACE_STATISTICS_DISCARDS.
            If InterfaceType = PelbeVel.SNMP_InterfaceType.Interface Then
                '### Physical Interfaces
                index = myReportDataCollection.Find("SNMP_INTERFACE_STATISTICS_DISCARDS")
            ElseIf InterfaceType = PelbeVel.SNMP_InterfaceType.VLANinterface Then
                '### VLAN Interfaces
                index = myReportDataCollection.Find("SNMP_INTERFACE_STATISTICS_DISCARDS")
            ElseIf InterfaceType = PelbeVel.SNMP_InterfaceType.Tunnel Then
                '### FortiGate Tunnel Interfaces
                index = myReportDataCollection.Find("SNMP_INTERFACE_STATISTICS_DISCARDS")
            End If

            If Not index = -1 Then
                myreport = myReportDataCollection.Item(index)

                '### Set times for reporting
                myreporttime = SetPredefinedReportTime(TimeRange, Time)

                myreport.SQLToTime = myreporttime.TimeTo
                myreport.SQLFromTime = myreporttime.TimeFrom

                myreport.FromDateTime = myreporttime.TimeFromText
                myreport.ToDateTime = myreporttime.TimeToText

                myreport.SQLCountQuery = "NOCOUNT"
                myreport.DeviceSelection = " and device = " & INET_ATON(Device) & " "
                myreport.SNMPInterface = InterfaceID
                myreport.InterfaceType = InterfaceType

                ' The same interface-type clause is built here, and it is spliced in where the
                ' <SNMPINTERFACETYPE> token sits.
                mySNMPInterfaceType = " and (Interfacetype = " & myreport.InterfaceType & ")"

                myreport.SQLQuery = Replace(myreport.SQLQuery, "<SNMPINTERFACETYPE>", mySNMPInterfaceType)
                myreport.SQLQuery = Replace(myreport.SQLQuery, "<SNMPINTERFACEID>", myreport.SNMPInterface)
                myreport.SQLQuery = Replace(myreport.SQLQuery, "<VIEWSQLFROMTIME>", myreport.SQLFromTime)
                myreport.SQLQuery = Replace(myreport.SQLQuery, "<VIEWSQLTOTIME>", myreport.SQLToTime)
                myreport.SQLQuery = Replace(myreport.SQLQuery, "<VIEWSQLDEVICE>", myreport.DeviceSelection)

                ' The query runs with only its text significant, exactly as in every other
                ' function in this file.
                myData = GetDataset(myreport.SQLQuery, 0, 0, "", "", "")
                myreport.Data = myData

                Return myreport
            End If

        Catch ex As Exception
            Return Nothing

        Finally
            ' Clearing the locals here happens after the return value has been taken, so the
            ' report handed to the caller is not affected.
            myReportDataCollection = Nothing
            myreport = Nothing
            myreporttime = Nothing
            myData = Nothing

        End Try
    End Function

End Class
