' Serves the SNMP monitor queries and monitor creation of the syslog server manager interface by
' passing each request to the database layer in mdDefaults.ServerDBlog and reshaping its answer.
' Read methods either return the layer's result unchanged or map the rows of its first table into
' MonitorAvailabilityInfo or SNMPMonitorConfiguration objects by column position, so the column
' order of those queries is part of their contract. Device strings go through INET_ATON before a
' lookup. A stored device is turned back with INET_NTOA to find its host object in
' mdConfig.mHostObject. Adding a monitor first asks SNMP_ExistMonitor, then writes to the
' database, and only then registers the monitor on its host object. Each method that calls the
' database layer catches exceptions and returns Nothing or a failed SNMP_Data instead of passing
' them on.
Imports System.Runtime.InteropServices
Imports PelbeVel
Imports PelbeVel.clsTicket
Imports FGSchedule
Imports nsvmware
Imports System.ServiceModel
Imports System.Threading
Imports System.ComponentModel
Imports Newtonsoft.Json
Imports System.Security
Imports NSSWRemoteFileGenerel
Imports System.Net.Sockets

Partial Friend Class CustomerManager
    Inherits MarshalByRefObject
    Implements PelbeVel.ISyslogServerManager


#Region "SNMP Functions"

    ''' <summary>
    '''    Get all SNMP Monitor with Monstatus = 3 (Warning).
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' 

    Public Function SNMPgetAllMonitorsWithStatusWarning() As List(Of MonitorAvailabilityInfo) Implements ISyslogServerManager.SNMPgetAllMonitorsWithStatusWarning
        ' Rows are read only when the result is not Nothing and its Status flag is True; otherwise
        ' the returned list is empty, not Nothing.
        Dim myDSD As New DataSetData
        Dim mylist As New List(Of MonitorAvailabilityInfo)
        Try
            myDSD = mdDefaults.ServerDBlog.SNMPgetAllMonitorsWithStatusWarning()
            If Not IsNothing(myDSD) Then
                If myDSD.Status Then
                    ' Column positions are 0 host name, 1 device, 2 device ID, 3 monitor ID, 4
                    ' description, 5 status text, 6 last value, 7 status code and 8 monitor type.
                    For Each myrow As DataRow In myDSD.Data.Tables(0).Rows
                        Dim newMon As New MonitorAvailabilityInfo
                        newMon.Hostname = myrow(0).ToString
                        newMon.DeviceID = myrow(2).ToString
                        newMon.Device = myrow(1).ToString
                        newMon.Description = myrow(4).ToString
                        newMon.MonitorID = CInt(myrow(3))
                        ' Codes 0 to 3 map to the four MonitorStatus values; any other code
                        ' matches no case and leaves Status as the new object had it.
                        Select Case CInt(myrow(7))
                            Case 0
                                newMon.Status = MonitorStatus.Normal
                            Case 1
                                newMon.Status = MonitorStatus.NotAvaiable
                            Case 2
                                newMon.Status = MonitorStatus.Performance
                            Case 3
                                newMon.Status = MonitorStatus.Warning
                        End Select

                        newMon.StatusText = myrow(5).ToString
                        newMon.LastValue = myrow(6).ToString
                        ' The type column is cast to MonitorType as a plain integer, so the stored
                        ' numbering must match the enum.
                        newMon.MonType = CType(CInt(myrow(8)), MonitorType)
                        mylist.Add(newMon)
                    Next
                End If
            End If
            ' Return captures the list reference before Finally runs, so clearing mylist there
            ' does not empty what the caller gets. If a row fails to convert, the Catch swallows
            ' the error and the function ends without a Return, which hands the caller Nothing.
            Return mylist
        Catch ex As Exception
        Finally
            myDSD = Nothing
            mylist = Nothing
        End Try
    End Function


    ''' <summary>
    '''  Get all Monitor configured for a device
    ''' </summary>
    ''' <param name="device"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' 
    Public Function SNMPGetAllMonitorsByDevice(device As String) As DataSetData Implements ISyslogServerManager.SNMPGetAllMonitorsByDevice
        Dim myDSD As New DataSetData
        Try
            ' The device string is converted by INET_ATON before the query; the result is passed
            ' on as it came, and Nothing or an exception both reach the caller as Nothing.
            myDSD = mdDefaults.ServerDBlog.SNMPgetAllMonitorsByDeviceMinimum(mdDefaults.INET_ATON(device))
            If Not IsNothing(myDSD) Then
                Return myDSD
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        Finally
            myDSD = Nothing
        End Try
    End Function

    ''' <summary>
    '''  Get all Monitor configured for a device as list
    ''' </summary>
    ''' <param name="device"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' 
    Public Function SNMPGetAllMonitorsByDeviceAsList(device As String) As List(Of SNMPMonitorConfiguration) Implements ISyslogServerManager.SNMPGetAllMonitorsByDeviceAsList
        Dim mylist As New List(Of SNMPMonitorConfiguration)
        Try
            ' Same pattern as SNMPGetAllMonitorsByDevice, but the layer returns ready-built
            ' configuration objects instead of a DataSetData.
            mylist = mdDefaults.ServerDBlog.SNMPgetAllMonitorsByDeviceAsList(mdDefaults.INET_ATON(device))
            If Not IsNothing(mylist) Then
                Return mylist
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        Finally
            mylist = Nothing
        End Try
    End Function

    ''' <summary>
    '''  Get all Monitor of the given monitor types as list
    ''' </summary>
    ''' <param name="MonTypes"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' 
    Public Function SNMPGetAllMonitorsByMonitorTypeAsList(MonTypes As List(Of MonitorType)) As List(Of SNMPMonitorConfiguration) Implements ISyslogServerManager.SNMPGetAllMonitorsByMonitorTypeAsList
        Dim mylist As New List(Of SNMPMonitorConfiguration)
        Try
            ' MonTypes is forwarded as given; SNMPGetAllMonitorsAsList calls the same query with
            ' Nothing.
            mylist = mdDefaults.ServerDBlog.SNMPgetAllMonitorsByMonitorTypeAsList(MonTypes)
            If Not IsNothing(mylist) Then
                Return mylist
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        Finally
            mylist = Nothing
        End Try
    End Function

    ''' <summary>
    '''  Get all Monitor as list
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' 
    Public Function SNMPGetAllMonitorsAsList() As List(Of SNMPMonitorConfiguration) Implements ISyslogServerManager.SNMPGetAllMonitorsAsList
        Dim mylist As New List(Of SNMPMonitorConfiguration)
        Try
            ' Passes Nothing as the type list to the query behind
            ' SNMPGetAllMonitorsByMonitorTypeAsList rather than using a separate query.
            mylist = mdDefaults.ServerDBlog.SNMPgetAllMonitorsByMonitorTypeAsList(Nothing)
            If Not IsNothing(mylist) Then
                Return mylist
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        Finally
            mylist = Nothing
        End Try
    End Function


    Public Function SNMPGetAllMonitorsByTagIDAsList(TagID As String) As List(Of SNMPMonitorConfiguration) Implements ISyslogServerManager.SNMPGetAllMonitorsByTagIDAsList
        Dim mylist As New List(Of SNMPMonitorConfiguration)
        Try
            ' TagID goes to the layer as a string without conversion, unlike the device methods.
            mylist = mdDefaults.ServerDBlog.SNMPgetAllMonitorsByTagIdAsList(TagID)
            If Not IsNothing(mylist) Then
                Return mylist
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        Finally
            mylist = Nothing
        End Try
    End Function

    ''' <summary>
    '''  Gets a monitor of a device
    ''' </summary>
    ''' <param name="device"></param>
    ''' <param name="OID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' 
    Public Function SNMPGetMonitorByDevice(device As String, OID As String) As SNMPMonitorConfiguration Implements ISyslogServerManager.SNMPGetMonitorByDevice
        Try
            Dim myDSD As New DataSetData
            myDSD = mdDefaults.ServerDBlog.SNMPgetAllMonitorsByDevice(mdDefaults.INET_ATON(device))
            If Not IsNothing(myDSD) Then
                ' SNMPMon is created before the loop, so a device with no row for OID yields an
                ' empty configuration rather than Nothing. When several rows carry the same OID,
                ' each overwrites the previous one and the last row wins.
                Dim SNMPMon As New SNMPMonitorConfiguration
                For Each myRow As DataRow In myDSD.Data.Tables(0).Rows
                    ' Rows whose column 2 differs from the requested OID string are skipped.
                    If CStr(myRow(2)) <> OID Then Continue For
                    SNMPMon.MonitorID = CLng(myRow(0))
                    SNMPMon.Device = CLng(myRow(1))
                    SNMPMon.OID = CStr(myRow(2))
                    ' Description and legend may be DBNull and become empty strings. The other
                    ' columns are converted directly, so a DBNull there throws into the Catch and
                    ' the caller gets Nothing.
                    If Not IsDBNull(myRow(3)) = True Then
                        SNMPMon.Description = CStr(myRow(3))
                    Else
                        SNMPMon.Description = ""
                    End If
                    SNMPMon.Interval = CInt(myRow(4))
                    ' Only a stored 1 counts as active; 0 or any other number is inactive.
                    If CInt(myRow(5)) = 1 Then
                        SNMPMon.Active = True
                    Else
                        SNMPMon.Active = False
                    End If
                    If Not IsDBNull(myRow(6)) = True Then
                        SNMPMon.Legend = CStr(myRow(6))
                    Else
                        SNMPMon.Legend = ""
                    End If
                    SNMPMon.DataType = CInt(myRow(7))
                Next
                Return SNMPMon
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    '''   Add a monitor for a device.
    ''' </summary>
    ''' <param name="Device"></param>
    ''' <param name="OID"></param>
    ''' <param name="Description"></param>
    ''' <param name="Interval"></param>
    ''' <param name="Active"></param>
    ''' <param name="Legend"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' 


    Public Function SNMPAddMonitor(Device As String, OID As String, Description As String, Interval As Integer, Active As Boolean, Legend As String, DataType As Long) As SNMP_Data Implements ISyslogServerManager.SNMPAddMonitor
        Return Nothing
    End Function

    Public Function MonitorExist(Device As Long, OID As String, MonagentType As MonitorAgentType, MonType As MonitorType, Description As String) As SNMP_Data Implements ISyslogServerManager.MonitorExist
        Dim myData As New SNMP_Data
        Try
            myData = mdDefaults.ServerDBlog.SNMP_ExistMonitor(Device, OID, MonagentType, MonType, Description)
            ' Only the exact pair of Status False and the text "Monitor Not Found" counts as
            ' absent. A result with Status True is reported as found; any other result is
            ' returned as the lookup gave it.
            If myData.Status = False And myData.StatusText = "Monitor Not Found" Then
                myData.Status = False
                myData.StatusText = "Monitor Not Found"
            ElseIf myData.Status = True Then
                myData.Status = True
                myData.StatusText = "Monitor Found"
            End If
            Return myData
        Catch ex As Exception
            ' When the lookup throws, the preset SNMP_Data is returned with Status False and the
            ' exception message after "Error in MonitorExist ".
            myData.Status = False
            myData.StatusText = "Error in MonitorExist " + ex.Message.ToString
            Return myData
        End Try
    End Function


    Public Function SNMPAddMonitor(SNMPMonitor As SNMPMonitorConfiguration, Optional AllowDuplicateMonitor As Boolean = False) As SNMP_Data Implements ISyslogServerManager.SNMPAddMonitor
        Dim myData As New SNMP_Data
        Dim CheckMonitorresult As New SNMP_Data
        Try
            ' The check uses the same five keys as MonitorExist: device, OID, agent type, monitor
            ' type and description. If the monitor is found and AllowDuplicateMonitor is set, it
            ' is inserted anyway; if found without that flag, the call falls through to the
            ' "already exist" reply. "Monitor Not Found" leads to an insert. Any other False
            ' result, or a Nothing result, returns Nothing.
            CheckMonitorresult = mdDefaults.ServerDBlog.SNMP_ExistMonitor(SNMPMonitor.Device, SNMPMonitor.OID, SNMPMonitor.MonAgentType, SNMPMonitor.MonType, SNMPMonitor.Description)
            If Not IsNothing(CheckMonitorresult) Then
                Dim MonID As Long
                If CheckMonitorresult.Status = True And CheckMonitorresult.StatusText = "Monitor Found" = True Then
                    If AllowDuplicateMonitor = True Then
                        ' A monitor without a notification list gets a fresh GUID string before
                        ' the insert, so the stored row carries a list ID.
                        If String.IsNullOrEmpty(SNMPMonitor.NotificationListID) = True Then
                            SNMPMonitor.NotificationListID = mdDefaults.getGuid.ToString
                        End If
                        MonID = mdDefaults.ServerDBlog.SNMP_AddMonitor(SNMPMonitor)
                        ' Any non-negative ID counts as success, including 0; a negative value
                        ' from SNMP_AddMonitor reports failure.
                        If MonID >= 0 Then
                            myData.Status = True
                            myData.StatusText = "Monitor Added successfully"
                            ' The new ID is written back into the caller's SNMPMonitor object,
                            ' which is also returned as Value.
                            SNMPMonitor.MonitorID = MonID
                            myData.OID = SNMPMonitor.OID
                            myData.Value = SNMPMonitor
                            ' The insert runs before the host object learns of the monitor, so
                            ' AddSNMPMonitor receives it with its new MonitorID. The host object
                            ' is looked up by the INET_NTOA form of Device.
                            mdConfig.mHostObject(mdDefaults.INET_NTOA(SNMPMonitor.Device)).AddSNMPMonitor(SNMPMonitor)
                            Return myData
                        Else
                            myData.Status = False
                            myData.StatusText = "Add Monitor Failed"
                            myData.OID = SNMPMonitor.OID
                            Return myData
                        End If
                    End If
                End If
                ' Same insert steps as the duplicate branch above, for the case where no matching
                ' monitor exists.
                If CheckMonitorresult.Status = False And CheckMonitorresult.StatusText = "Monitor Not Found" = True Then
                    If String.IsNullOrEmpty(SNMPMonitor.NotificationListID) = True Then
                        SNMPMonitor.NotificationListID = mdDefaults.getGuid.ToString
                    End If
                    MonID = mdDefaults.ServerDBlog.SNMP_AddMonitor(SNMPMonitor)
                    If MonID >= 0 Then
                        myData.Status = True
                        myData.StatusText = "Monitor Added successfully"
                        SNMPMonitor.MonitorID = MonID
                        myData.OID = SNMPMonitor.OID
                        myData.Value = SNMPMonitor
                        mdConfig.mHostObject(mdDefaults.INET_NTOA(SNMPMonitor.Device)).AddSNMPMonitor(SNMPMonitor)
                        Return myData
                    Else
                        myData.Status = False
                        myData.StatusText = "Add Monitor Failed"
                        myData.OID = SNMPMonitor.OID
                        Return myData
                    End If
                End If
                ' Reached when the lookup reported Status True and no insert ran, either because
                ' duplicates are not allowed or because the text was not exactly "Monitor Found".
                If CheckMonitorresult.Status = True Then
                    myData.Status = False
                    myData.StatusText = "Add Monitor Failed, Monitor already exist."
                    myData.OID = SNMPMonitor.OID
                    Return myData
                End If
            End If
            ' Reached when the check returned Nothing, or Status False with a text other than
            ' "Monitor Not Found".
            Return Nothing
        Catch ex As Exception
            ' An exception from the check, the insert or the host update ends here with Status
            ' False and the message. An exception from AddSNMPMonitor arrives after the database
            ' row was already inserted.
            myData.Status = False
            myData.StatusText = "Add Monitor Failed with exception " + ex.Message
            myData.OID = SNMPMonitor.OID
            Return myData
        End Try
    End Function

#End Region


End Class
