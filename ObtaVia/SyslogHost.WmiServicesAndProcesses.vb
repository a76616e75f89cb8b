' Gives the host object on-demand storage figures over SNMP and remote Windows service, process
' and interface operations over WMI. The storage query picks a device-specific SNMP call from the
' configured sysObjectID and scales the three returned values to bytes. Every WMI method uses the
' shared WMIAgent field in the same way: reuse it if it exists and reconnect once if it is
' disconnected, or else, when a WMI credential ID is configured, create it, attach the six event
' handlers, connect and then call. All failures come back as 0, False or Nothing, so callers
' cannot tell a connection failure from an empty result.
Imports System.Net
Imports System.Net.Mail
Imports FGAlerter
Imports PelbeVel
Imports FGReport
Imports fgdblogging
Imports NSMSTeams
Imports NSPIXActions
Imports NSSnmpInfo
Imports NSWMI
Imports NSslackClient
Imports RedFishApiStandard
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security

Partial Public Class SyslogHost

#Region "SNMP Storage Information"

    ''' <summary>
    ''' Returns used, free and total bytes for one drive, or Nothing when snmpClient is unset, the
    ''' query fails or reports Status False, or any exception occurs. Callers cannot tell these
    ''' cases apart.
    ''' </summary>
    Public Function SNMPgetStorageInformation(Drive As String) As StorageData
        '1.3.6.1.2.1.25.2.3.1.1.1 = index
        '1.3.6.1.2.1.25.2.3.1.2.1 = type 1.3.6.1.2.1.25.2 har-disk
        '1.3.6.1.2.1.25.2.3.1.3.1 = descr  = F:\
        '1.3.6.1.2.1.25.2.3.1.4.1 = allocation unit 4096
        '1.3.6.1.2.1.25.2.3.1.5.1 = size ex: 1073740799
        '1.3.6.1.2.1.25.2.3.1.6.1 = used ex 180924416
        Dim returnINOUT As New StorageData
        ' Left unassigned until a branch runs; the Finally block clears it whether or not a query
        ' was made.
        Dim snmp As PelbeVel.SNMP_Data
        Try
            ' Without an SNMP client the Select is skipped and the method falls through to Return
            ' Nothing.
            If Not IsNothing(snmpClient) Then
                ' The match is an exact string comparison. Any sysObjectID not listed, including
                ' an empty one, goes to the generic Case Else query.
                Select Case DeviceConfiguration.SNMP_SysObjectID
                    Case Is = "1.3.6.1.4.1.789.2.3"
                        ' In this branch Value(0), Value(1) and Value(2) are size, used and free,
                        ' each multiplied by 1024. A reported size of 1048576 becomes 1073741824
                        ' bytes.
                        snmp = snmpClient.getNetappHostRessourcesStorageUsed(DeviceConfiguration.IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.ProtocolVersion, Drive)
                        If Not IsNothing(snmp) Then
                            ' When snmp is Nothing or Status is not True, control leaves the
                            ' Select and reaches Return Nothing below.
                            If snmp.Status = True Then
                                ' Long arithmetic, so the product must fit in a signed 64-bit
                                ' value once scaled.
                                Dim size As Long = snmp.Value(0) * 1024
                                Dim used As Long = snmp.Value(1) * 1024
                                Dim free As Long = snmp.Value(2) * 1024
                                ' VB "/" always divides as Double, and the result is rounded when
                                ' stored in a Long. For used 180924416 and size 1073740799 this
                                ' gives 16.85, stored as 17. A size of zero gives 0 percent.
                                Dim usedPercent As Long = If(size = 0, 0, used / size * 100)
                                ' Computed the same way as usedPercent. With free 892817408 and
                                ' size 1073741824 the result is 83.15, stored as 83.
                                Dim freepercent As Long = If(size = 0, 0, free / size * 100)

                                ' Only the three byte counts are copied into the result. Both
                                ' percentages stay local.
                                returnINOUT.freestorage = free
                                returnINOUT.usedstorage = used
                                returnINOUT.totalstorage = size
                                Return returnINOUT
                            End If
                        End If
                    ' In this branch the three values are multiplied by 1024 twice. A reported
                    ' size of 500 becomes 524288000 bytes.
                    Case Is = "1.3.6.1.4.1.12740.17.1"
                        snmp = snmpClient.getEqullogicHostRessourcesStorageUsed(DeviceConfiguration.IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.ProtocolVersion, Drive)
                        If Not IsNothing(snmp) Then
                            If snmp.Status = True Then
                                ' The value order is the same as in the first branch: size, used,
                                ' free.
                                Dim size As Long = snmp.Value(0) * 1024 * 1024
                                Dim used As Long = snmp.Value(1) * 1024 * 1024
                                Dim free As Long = snmp.Value(2) * 1024 * 1024
                                Dim usedPercent As Long = If(size = 0, 0, used / size * 100)
                                Dim freepercent As Long = If(size = 0, 0, free / size * 100)

                                returnINOUT.freestorage = free
                                returnINOUT.usedstorage = used
                                returnINOUT.totalstorage = size
                                Return returnINOUT
                            End If
                        End If
                    ' Uses the same size, used and free order and the same 1024 scaling as the
                    ' first branch, but through a separate query method.
                    Case Is = "1.3.6.1.4.1.8072.3.2.10"
                        'Ubuntu 
                        snmp = snmpClient.getHostRessourcesStorageUsedUbuntu(DeviceConfiguration.IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.ProtocolVersion, Drive)
                        ' The same Nothing and Status checks apply. A failure here also ends at
                        ' Return Nothing.
                        If Not IsNothing(snmp) Then
                            If snmp.Status = True Then
                                Dim size As Long = snmp.Value(0) * 1024
                                Dim used As Long = snmp.Value(1) * 1024
                                Dim free As Long = snmp.Value(2) * 1024
                                Dim usedPercent As Long = If(size = 0, 0, used / size * 100)
                                Dim freepercent As Long = If(size = 0, 0, free / size * 100)

                                returnINOUT.freestorage = free
                                returnINOUT.usedstorage = used
                                returnINOUT.totalstorage = size
                                Return returnINOUT
                            End If
                        End If
                    Case Else
                        ' The generic query returns allocation unit, total units and used units
                        ' instead of byte counts. It is the only branch where free space is
                        ' derived rather than read.
                        snmp = snmpClient.getHostRessourcesStorageUsed(DeviceConfiguration.IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.ProtocolVersion, Drive)
                        If Not IsNothing(snmp) Then
                            If snmp.Status = True Then
                                ' For an allocation unit of 4096, 262144 total units give size
                                ' 1073741824, and 44171 used units give used 180924416.
                                Dim allocationunit As Long = snmp.Value(0)
                                Dim size As Long = allocationunit * snmp.Value(1)
                                Dim used As Long = allocationunit * snmp.Value(2)
                                ' Free is total minus used. With the numbers above that is
                                ' 892817408 bytes, so free plus used always equals size in this
                                ' branch.
                                Dim free As Long = size - used
                                Dim usedPercent As Long = If(size = 0, 0, used / size * 100)
                                Dim freepercent As Long = If(size = 0, 0, free / size * 100)

                                returnINOUT.freestorage = free
                                returnINOUT.usedstorage = used
                                returnINOUT.totalstorage = size
                                Return returnINOUT
                            End If
                        End If
                End Select
            End If
            ' Reached when snmpClient is Nothing, the query returns Nothing, or Status is False.
            Return Nothing
        Catch ex As Exception
            ' Any exception also yields Nothing, for example a Value with fewer than three entries
            ' or a failing numeric conversion.
            Return Nothing
        Finally
            ' The Return value is evaluated before Finally runs, so clearing the local here does
            ' not affect the object already handed to the caller.
            returnINOUT = Nothing
            snmp = Nothing
        End Try
    End Function

#End Region

#Region "WMI METHODES"

    ''' <summary>
    ''' Returns the agent's integer result for starting the named service. It returns 0 when
    ''' connecting fails. It also returns the Integer default of 0 when an exception is swallowed or
    ''' when there is neither an agent nor a credential ID.
    ''' </summary>
    Public Function WMIStartWindowsService(serviceName As String) As Integer
        Try
            ' When an agent already exists, its handlers are already attached, so only the
            ' connection state is checked.
            If Not IsNothing(WMIAgent) Then
                If WMIAgent.IsConnected = False Then
                    ' The Boolean from WMIConnect is ignored on this path. IsConnected is read
                    ' again right after to decide whether to continue.
                    WMIAgent.WMIConnect(True)
                    If WMIAgent.IsConnected = False Then
                        Return 0
                    End If
                End If
                ' The agent's result is passed through unchanged.
                Return WMIAgent.WMIStartWindowsService(serviceName)
            Else
                ' With no WMI credential ID configured, no agent is created and execution reaches
                ' the end of the function with its default return value.
                If Not String.IsNullOrEmpty(DeviceConfiguration.CredentialWMI_ID) Then
                    ' Built from the stored WMI credential and this host's IPAddress. It is
                    ' assigned to the shared field before connecting, so a failed first connect
                    ' leaves an agent that later calls will try to reconnect.
                    WMIAgent = New NSWMI.WMIClass(DeviceConfiguration.CredentialWMI, IPAddress, DeviceConfiguration.WMIAgentLessEventLog)

                    ' The handlers are attached only when the agent is created, and before
                    ' WMIConnect runs, so any event raised from then on reaches this class. The
                    ' existing-agent path never adds them again, which avoids duplicate
                    ' subscriptions.
                    AddHandler WMIAgent.UpdateMonitor, AddressOf UpdateMonitorStatus
                    AddHandler WMIAgent.WriteMonitorData, AddressOf SaveMonitorDataFromAgent
                    AddHandler WMIAgent.WMIProcess, AddressOf WMIProcessHandler
                    AddHandler WMIAgent.WMIError, AddressOf WMIErrorHandler
                    AddHandler WMIAgent.WMIEventLog, AddressOf WMIEventLogHandler
                    AddHandler WMIAgent.ReturnWMIInOutAllCounters, AddressOf saveWMIInOutAllCounters
                    ' On the creation path the Boolean returned by WMIConnect decides success,
                    ' unlike the existing-agent path, which checks IsConnected.
                    If WMIAgent.WMIConnect(True) = True Then
                        Return WMIAgent.WMIStartWindowsService(serviceName)
                    Else
                        Return 0
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Follows the same reuse, reconnect or create sequence as WMIStartWindowsService and returns 0
    ''' under the same conditions.
    ''' </summary>
    Public Function WMIStopWindowsService(serviceName As String) As Integer
        Try
            If Not IsNothing(WMIAgent) Then
                If WMIAgent.IsConnected = False Then
                    WMIAgent.WMIConnect(True)
                    If WMIAgent.IsConnected = False Then
                        Return 0
                    End If
                End If
                Return WMIAgent.WMIStopWindowsService(serviceName)
            Else
                If Not String.IsNullOrEmpty(DeviceConfiguration.CredentialWMI_ID) Then
                    ' Any of these methods may be the first to create the shared agent. Whichever
                    ' runs first sets up the instance and handlers used by all the others.
                    WMIAgent = New NSWMI.WMIClass(DeviceConfiguration.CredentialWMI, IPAddress, DeviceConfiguration.WMIAgentLessEventLog)

                    AddHandler WMIAgent.UpdateMonitor, AddressOf UpdateMonitorStatus
                    AddHandler WMIAgent.WriteMonitorData, AddressOf SaveMonitorDataFromAgent
                    AddHandler WMIAgent.WMIProcess, AddressOf WMIProcessHandler
                    AddHandler WMIAgent.WMIError, AddressOf WMIErrorHandler
                    AddHandler WMIAgent.WMIEventLog, AddressOf WMIEventLogHandler
                    AddHandler WMIAgent.ReturnWMIInOutAllCounters, AddressOf saveWMIInOutAllCounters
                    If WMIAgent.WMIConnect(True) = True Then
                        Return WMIAgent.WMIStopWindowsService(serviceName)
                    Else
                        Return 0
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Returns False on a failed connection and on any exception. It also returns False, the
    ''' Boolean default, when there is no agent and no credential ID. Otherwise it passes through
    ''' the agent's result for ending the given process ID.
    ''' </summary>
    Public Function WMIEndProcessTask(ProcessID As String) As Boolean
        Try
            If Not IsNothing(WMIAgent) Then
                If WMIAgent.IsConnected = False Then
                    WMIAgent.WMIConnect(True)
                    If WMIAgent.IsConnected = False Then
                        Return False
                    End If
                End If
                ' The process ID stays a string all the way to the agent. No parsing or range
                ' check happens here.
                Return WMIAgent.WMIEndProcess(ProcessID)
            Else
                If Not String.IsNullOrEmpty(DeviceConfiguration.CredentialWMI_ID) Then
                    WMIAgent = New NSWMI.WMIClass(DeviceConfiguration.CredentialWMI, IPAddress, DeviceConfiguration.WMIAgentLessEventLog)

                    AddHandler WMIAgent.UpdateMonitor, AddressOf UpdateMonitorStatus
                    AddHandler WMIAgent.WriteMonitorData, AddressOf SaveMonitorDataFromAgent
                    AddHandler WMIAgent.WMIProcess, AddressOf WMIProcessHandler
                    AddHandler WMIAgent.WMIError, AddressOf WMIErrorHandler
                    AddHandler WMIAgent.WMIEventLog, AddressOf WMIEventLogHandler
                    AddHandler WMIAgent.ReturnWMIInOutAllCounters, AddressOf saveWMIInOutAllCounters
                    If WMIAgent.WMIConnect(True) = True Then
                        Return WMIAgent.WMIEndProcess(ProcessID)
                    Else
                        Return False
                    End If
                End If
            End If
        Catch ex As Exception
            ' Unlike the service methods, this catch block returns explicitly. The value equals
            ' the Boolean default anyway.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The same connection handling as WMIEndProcessTask. The ProcessID argument goes to the
    ''' agent's WMIEndAllProcess call instead.
    ''' </summary>
    Public Function WMIEndAllProcessTask(ProcessID As String) As Boolean
        Try
            If Not IsNothing(WMIAgent) Then
                If WMIAgent.IsConnected = False Then
                    WMIAgent.WMIConnect(True)
                    If WMIAgent.IsConnected = False Then
                        Return False
                    End If
                End If
                ' The returned Boolean is the agent's own result. This layer adds no checks of its
                ' own.
                Return WMIAgent.WMIEndAllProcess(ProcessID)
            Else
                If Not String.IsNullOrEmpty(DeviceConfiguration.CredentialWMI_ID) Then
                    WMIAgent = New NSWMI.WMIClass(DeviceConfiguration.CredentialWMI, IPAddress, DeviceConfiguration.WMIAgentLessEventLog)

                    AddHandler WMIAgent.UpdateMonitor, AddressOf UpdateMonitorStatus
                    AddHandler WMIAgent.WriteMonitorData, AddressOf SaveMonitorDataFromAgent
                    AddHandler WMIAgent.WMIProcess, AddressOf WMIProcessHandler
                    AddHandler WMIAgent.WMIError, AddressOf WMIErrorHandler
                    AddHandler WMIAgent.WMIEventLog, AddressOf WMIEventLogHandler
                    AddHandler WMIAgent.ReturnWMIInOutAllCounters, AddressOf saveWMIInOutAllCounters
                    If WMIAgent.WMIConnect(True) = True Then
                        Return WMIAgent.WMIEndAllProcess(ProcessID)
                    Else
                        Return False
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any exception thrown while creating, connecting or calling the agent ends here as
            ' False.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the agent's service information, or Nothing when connecting fails, an exception
    ''' occurs, or no credential ID is configured. Callers must test for Nothing before reading
    ''' fields.
    ''' </summary>
    Public Function WMIgetWindowsServiceStatus(ServiceName As String) As PelbeVel.WindowsServiceInfo
        Try
            If Not IsNothing(WMIAgent) Then
                If WMIAgent.IsConnected = False Then
                    WMIAgent.WMIConnect(True)
                    If WMIAgent.IsConnected = False Then
                        Return Nothing
                    End If
                End If
                ' On the reuse path the agent is queried only after IsConnected has been
                ' confirmed.
                Return WMIAgent.WMIgetWindowsServiceStatus(ServiceName)
            Else
                If Not String.IsNullOrEmpty(DeviceConfiguration.CredentialWMI_ID) Then
                    WMIAgent = New NSWMI.WMIClass(DeviceConfiguration.CredentialWMI, IPAddress, DeviceConfiguration.WMIAgentLessEventLog)

                    AddHandler WMIAgent.UpdateMonitor, AddressOf UpdateMonitorStatus
                    AddHandler WMIAgent.WriteMonitorData, AddressOf SaveMonitorDataFromAgent
                    AddHandler WMIAgent.WMIProcess, AddressOf WMIProcessHandler
                    AddHandler WMIAgent.WMIError, AddressOf WMIErrorHandler
                    AddHandler WMIAgent.WMIEventLog, AddressOf WMIEventLogHandler
                    AddHandler WMIAgent.ReturnWMIInOutAllCounters, AddressOf saveWMIInOutAllCounters
                    If WMIAgent.WMIConnect(True) = True Then
                        Return WMIAgent.WMIgetWindowsServiceStatus(ServiceName)
                    Else
                        Return Nothing
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Has the same control flow and Nothing cases as WMIgetWindowsServiceStatus. Only the agent
    ''' method called differs.
    ''' </summary>
    Public Function WMIgetWindowsServiceStatusDetail(ServiceName As String) As PelbeVel.WindowsServiceInfo
        Try
            If Not IsNothing(WMIAgent) Then
                If WMIAgent.IsConnected = False Then
                    WMIAgent.WMIConnect(True)
                    If WMIAgent.IsConnected = False Then
                        Return Nothing
                    End If
                End If
                ' The detailed result has the same return type as the plain status call, so
                ' callers tell them apart only by which method they used.
                Return WMIAgent.WMIgetWindowsServiceStatusDetail(ServiceName)
            Else
                If Not String.IsNullOrEmpty(DeviceConfiguration.CredentialWMI_ID) Then
                    WMIAgent = New NSWMI.WMIClass(DeviceConfiguration.CredentialWMI, IPAddress, DeviceConfiguration.WMIAgentLessEventLog)

                    AddHandler WMIAgent.UpdateMonitor, AddressOf UpdateMonitorStatus
                    AddHandler WMIAgent.WriteMonitorData, AddressOf SaveMonitorDataFromAgent
                    AddHandler WMIAgent.WMIProcess, AddressOf WMIProcessHandler
                    AddHandler WMIAgent.WMIError, AddressOf WMIErrorHandler
                    AddHandler WMIAgent.WMIEventLog, AddressOf WMIEventLogHandler
                    AddHandler WMIAgent.ReturnWMIInOutAllCounters, AddressOf saveWMIInOutAllCounters
                    If WMIAgent.WMIConnect(True) = True Then
                        Return WMIAgent.WMIgetWindowsServiceStatusDetail(ServiceName)
                    Else
                        Return Nothing
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Returns the agent's interface list. On any failure it returns Nothing, not an empty list, so
    ''' a device with no interfaces and a failed query are told apart only by that difference.
    ''' </summary>
    Public Function WMIgetAllInterfacesFromDevice() As Generic.List(Of SNMP_IfIndexOperationalStatus)
        Try
            If Not IsNothing(WMIAgent) Then
                If WMIAgent.IsConnected = False Then
                    WMIAgent.WMIConnect(True)
                    If WMIAgent.IsConnected = False Then
                        Return Nothing
                    End If
                End If
                ' The list comes straight from the agent, and no filtering or copying is done
                ' here.
                Return WMIAgent.WMIgetInterfaces()
            Else
                If Not String.IsNullOrEmpty(DeviceConfiguration.CredentialWMI_ID) Then
                    WMIAgent = New NSWMI.WMIClass(DeviceConfiguration.CredentialWMI, IPAddress, DeviceConfiguration.WMIAgentLessEventLog)

                    AddHandler WMIAgent.UpdateMonitor, AddressOf UpdateMonitorStatus
                    AddHandler WMIAgent.WriteMonitorData, AddressOf SaveMonitorDataFromAgent
                    AddHandler WMIAgent.WMIProcess, AddressOf WMIProcessHandler
                    AddHandler WMIAgent.WMIError, AddressOf WMIErrorHandler
                    AddHandler WMIAgent.WMIEventLog, AddressOf WMIEventLogHandler
                    AddHandler WMIAgent.ReturnWMIInOutAllCounters, AddressOf saveWMIInOutAllCounters
                    If WMIAgent.WMIConnect(True) = True Then
                        Return WMIAgent.WMIgetInterfaces()
                    Else
                        Return Nothing
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Returns the agent's process list, with Nothing on failed connection, on exception, or when
    ''' no credential ID is set.
    ''' </summary>
    Public Function WMIgetAllProcessFromDevice() As Generic.List(Of ProcessInfo)
        Try
            If Not IsNothing(WMIAgent) Then
                If WMIAgent.IsConnected = False Then
                    WMIAgent.WMIConnect(True)
                    If WMIAgent.IsConnected = False Then
                        Return Nothing
                    End If
                End If
                ' The list from the agent is returned directly, with no filtering or copying at
                ' this level.
                Return WMIAgent.WMIgetAllProcess()
            Else
                If Not String.IsNullOrEmpty(DeviceConfiguration.CredentialWMI_ID) Then
                    WMIAgent = New NSWMI.WMIClass(DeviceConfiguration.CredentialWMI, IPAddress, DeviceConfiguration.WMIAgentLessEventLog)

                    AddHandler WMIAgent.UpdateMonitor, AddressOf UpdateMonitorStatus
                    AddHandler WMIAgent.WriteMonitorData, AddressOf SaveMonitorDataFromAgent
                    AddHandler WMIAgent.WMIProcess, AddressOf WMIProcessHandler
                    AddHandler WMIAgent.WMIError, AddressOf WMIErrorHandler
                    AddHandler WMIAgent.WMIEventLog, AddressOf WMIEventLogHandler
                    AddHandler WMIAgent.ReturnWMIInOutAllCounters, AddressOf saveWMIInOutAllCounters
                    ' The process list is requested only after a successful first connect.
                    If WMIAgent.WMIConnect(True) = True Then
                        Return WMIAgent.WMIgetAllProcess()
                    Else
                        Return Nothing
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Function

#End Region

End Class
