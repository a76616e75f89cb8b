' Declares small holder classes for the SNMP, LLDP, bridge-port and service lookups. Each holds
' one or two key values in public fields and exposes Boolean functions shaped like Predicate(Of T)
' matchers, which compare a record's fields against those keys. Also declares delegate signatures
' for alert, database-write, realtime, error-log and log callbacks. The file then defines a syslog
' input queue built on a synchronized Queue: producers call Putsyslogdata, consumers call
' Getsyslogdata or drain everything at once with Clone, and GetSyslogQueueSize reads the pending
' count. Each queued item is a syslogQueueData record.
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Xml.Serialization
Imports ObtaVia.syslogserver_messages
Imports PelbeVel.PelbeVel
Imports PelbeVel.RuleActions
Imports PelbeVel.FortiManagerWsSearchReturn
Imports PelbeVel.clsDbAction
Imports ObtaVia.syslogconfig
Imports System.Management
Imports System.IO.Compression
Imports NSPIXActions.MikrotikAPI.MikroTikAPI
Imports PelbeVel.SnmpTrap
Imports System.DirectoryServices.Protocols
Imports System.Net.Sockets
Imports FGAlerter.FGAlerter
Imports PelbeVel.Events
Imports PelbeVel.FGSnmp
Imports MySql.Data.MySqlClient
Imports System.Drawing.Printing
Imports PelbeVel
Imports edtFtpPro
Imports PelbeVel.eventlogcodeV7
Imports ObtaVia.cmdbhandler
Imports System.Runtime.InteropServices

Partial Public Class SyslogHost

    Partial Friend NotInheritable Class cm
        ''' <summary>
        ''' Reference record for qf; it must be set before qf runs, since qf reads its fields
        ''' directly.
        ''' </summary>
        Public qe As SNMP_InterfaceTraffic

        ''' <summary>
        ''' Uses And rather than AndAlso, so all three comparisons are always evaluated; the result
        ''' is True only when interface ID, type and name all equal those in qe.
        ''' </summary>
        Friend Function qf(i As SNMP_InterfaceTraffic) As Boolean
            Return qe.InterfaceID = i.InterfaceID And
                    qe.InterfaceType = i.InterfaceType And
                    qe.InterfaceName = i.InterfaceName
        End Function
    End Class
    Friend NotInheritable Class cn
        Public Device As String

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Matches a Windows service entry whose Name equals Device, using VB string equality.
        ''' </summary>
        Friend Function qh(item As PelbeVel.WindowsServiceInfo) As Boolean
            Return item.Name = Device
        End Function
    End Class
    Friend NotInheritable Class co
        Public Fgtint As Integer
        Public inttype As Integer

        Public Sub New()
        End Sub

        Friend Function qk(i As SNMP_InterfaceTraffic) As Boolean
            ' Both keys must match: with Fgtint 5 and inttype 6, a record with InterfaceID 5 and
            ' InterfaceType 6 matches, but ID 5 with type 24 does not.
            Return Fgtint = i.InterfaceID And inttype = i.InterfaceType
        End Function
    End Class
    Friend NotInheritable Class cp
        Public Fgtint As Integer
        Public inttype As Integer

        Public Sub New()
        End Sub

        Friend Function qn(i As SNMP_InterfaceTraffic) As Boolean
            ' Same two-key rule as co.qk: interface ID and interface type must both be equal.
            Return Fgtint = i.InterfaceID And inttype = i.InterfaceType
        End Function
    End Class
    Friend NotInheritable Class cq
        Public fgtint As Integer

        Public Sub New()
        End Sub

        Friend Function qp(i As SNMP_InterfaceTraffic) As Boolean
            ' Only the interface ID is compared, so records of any interface type with that ID all
            ' match.
            Return fgtint = i.InterfaceID
        End Function
    End Class
    Friend NotInheritable Class cr
        Public myfindex As Long

        Public Sub New(other As cr)
            ' Copy constructor; passing Nothing leaves myfindex at its default of 0.
            If other IsNot Nothing Then myfindex = other.myfindex
        End Sub

        Friend Function qr(p As SNMP_IfIndexOperationalStatus) As Boolean
            ' True when the operational-status row's NodeIndex equals myfindex.
            Return p.NodeIndex = myfindex
        End Function
    End Class
    Friend NotInheritable Class cs
        Public findex As Long

        Public Sub New(other As cs)
            If other IsNot Nothing Then findex = other.findex
        End Sub

        Friend Function qt(p As SNMP_IfIndexOperationalStatus) As Boolean
            Return p.NodeIndex = findex
        End Function
    End Class
    Friend NotInheritable Class ct
        Public IfIndex As Long
        Public portid As Long

        ''' <summary>
        ''' Copies both keys from other; with Nothing both stay 0.
        ''' </summary>
        Public Sub New(other As ct)
            If other IsNot Nothing Then
                IfIndex = other.IfIndex
                portid = other.portid
            End If
        End Sub

        Friend Function qw(p As SNMP_lldpRemTable) As Boolean
            ' A remote LLDP row matches only when both its remote index and its local port number
            ' equal the stored keys; qx through rd apply the identical test.
            Return p.lldpRemIndex = IfIndex And p.lldpRemLocalPortNum = portid
        End Function

        Friend Function qx(p As SNMP_lldpRemTable) As Boolean
            Return p.lldpRemIndex = IfIndex And p.lldpRemLocalPortNum = portid
        End Function

        Friend Function qy(p As SNMP_lldpRemTable) As Boolean
            Return p.lldpRemIndex = IfIndex And p.lldpRemLocalPortNum = portid
        End Function
        Friend Function qz(p As SNMP_lldpRemTable) As Boolean
            Return p.lldpRemIndex = IfIndex And p.lldpRemLocalPortNum = portid
        End Function
        Friend Function ra(p As SNMP_lldpRemTable) As Boolean
            Return p.lldpRemIndex = IfIndex And p.lldpRemLocalPortNum = portid
        End Function

        Friend Function rb(p As SNMP_lldpRemTable) As Boolean
            Return p.lldpRemIndex = IfIndex And p.lldpRemLocalPortNum = portid
        End Function

        Friend Function rc(p As SNMP_lldpRemTable) As Boolean
            Return p.lldpRemIndex = IfIndex And p.lldpRemLocalPortNum = portid
        End Function

        Friend Function rd(p As SNMP_lldpRemTable) As Boolean
            Return p.lldpRemIndex = IfIndex And p.lldpRemLocalPortNum = portid
        End Function
    End Class
    Friend NotInheritable Class cu
        Public lldpRemManAddr As String

        Public Sub New(other As cu)
            If other IsNot Nothing Then lldpRemManAddr = other.lldpRemManAddr
        End Sub

        ''' <summary>
        ''' Matches a management-address row whose address string equals the stored one; cv.rh
        ''' applies the same test.
        ''' </summary>
        Friend Function rf(p As SNMP_lldpRemManAddr) As Boolean
            Return p.lldpRemManAddr = lldpRemManAddr
        End Function
    End Class
    Friend NotInheritable Class cv
        Public lldpRemManAddr As String

        Public Sub New(other As cv)
            If other IsNot Nothing Then lldpRemManAddr = other.lldpRemManAddr
        End Sub

        Friend Function rh(p As SNMP_lldpRemManAddr) As Boolean
            Return p.lldpRemManAddr = lldpRemManAddr
        End Function
    End Class
    Friend NotInheritable Class cw
        Public IfIndex As Long

        Public Sub New(other As cw)
            If other IsNot Nothing Then IfIndex = other.IfIndex
        End Sub

        Friend Function rj(p As SNMP_lldpLocPortTable) As Boolean
            ' Matches the local LLDP port row whose port number equals IfIndex; rk is identical.
            Return p.lldpLocPortNum = IfIndex
        End Function

        Friend Function rk(p As SNMP_lldpLocPortTable) As Boolean
            Return p.lldpLocPortNum = IfIndex
        End Function
    End Class
    Friend NotInheritable Class cx
        Public VLANID As String

        Public Sub New(other As cx)
            If other IsNot Nothing Then VLANID = other.VLANID
        End Sub

        Friend Function rm(p As SNMP_vtpVLAN) As Boolean
            ' VLANID is converted with CDbl on every call, so it must hold numeric text; for
            ' example "10" matches a row whose VLANIndex is 10.
            Return p.VLANIndex = CDbl(VLANID)
        End Function

        Friend Function rn(p As SNMP_vtpVLAN) As Boolean
            Return p.VLANIndex = CDbl(VLANID)
        End Function

        Friend Function ro(p As SNMP_vtpVLAN) As Boolean
            Return p.VLANIndex = CDbl(VLANID)
        End Function
    End Class
    Friend NotInheritable Class cy
        Public LLDPRecord As SNMP_lldpRemTable

        ''' <summary>
        ''' Holds the remote LLDP record whose local port number links it to local-port and
        ''' management-address rows through rq and rr.
        ''' </summary>
        Public Sub New(other As cy)
            If other IsNot Nothing Then LLDPRecord = other.LLDPRecord
        End Sub

        Friend Function rq(li As SNMP_lldpLocPortTable) As Boolean
            ' LLDPRecord must be set, since its lldpRemLocalPortNum is read on each call.
            Return li.lldpLocPortNum = LLDPRecord.lldpRemLocalPortNum
        End Function

        Friend Function rr(m As SNMP_lldpRemManAddr) As Boolean
            Return (m.lldpRemLocalPortNum = LLDPRecord.lldpRemLocalPortNum)
        End Function
    End Class
    Friend NotInheritable Class cz
        Public lldpp As SNMP_lldpLocPortTable

        Public Sub New(other As cz)
            If other IsNot Nothing Then lldpp = other.lldpp
        End Sub

        Friend Function rt(i As SNMP_Interface) As Boolean
            ' Links an LLDP local port to an interface by comparing the interface's NodeIfName
            ' with the port's lldpLocPortId.
            Return i.NodeIfName = lldpp.lldpLocPortId
        End Function
    End Class
    Friend NotInheritable Class da
        Public nam As String

        Public Sub New(other As da)
            If other IsNot Nothing Then nam = other.nam
        End Sub

        Friend Function rv(p As SNMP_ipnetToMediaTable) As Boolean
            ' Matches an IP-to-media row whose ID equals nam; rw is the same test.
            Return p.ID = nam
        End Function

        Friend Function rw(p As SNMP_ipnetToMediaTable) As Boolean
            Return p.ID = nam
        End Function
    End Class
    Friend NotInheritable Class db
        Public BasePort As Long

        Public Sub New(other As db)
            If other IsNot Nothing Then BasePort = other.BasePort
        End Sub

        Friend Function ry(p As SNMP_Base_PortTable) As Boolean
            ' Matches a bridge port-table row by BasePort number; rz, sa and sb apply the same
            ' comparison.
            Return p.BasePort = BasePort
        End Function
        Friend Function rz(p As SNMP_Base_PortTable) As Boolean
            Return p.BasePort = BasePort
        End Function
        Friend Function sa(p As SNMP_Base_PortTable) As Boolean
            Return p.BasePort = BasePort
        End Function
        Friend Function sb(p As SNMP_Base_PortTable) As Boolean
            Return p.BasePort = BasePort
        End Function
    End Class

    Public Delegate Sub AlertByNotificationEventHandler(NotificationID As String, Eventdata As String, EventReturn As LogMessageEventReturn, Severity As SeverityTypes)
    ''' <summary>
    ''' TimeCreated is passed as text, while TimeFirstEvent is a Long.
    ''' </summary>
    Public Delegate Sub DBwrAlertEventHandler(AlertSource As String, Alertname As String, Description As String, Severity As Integer, Resolution As Integer, TimeCreated As String, TimeFirstEvent As Long)
    ''' <summary>
    ''' UtcTime is a Long, while severity and facility are passed as strings, unlike the typed
    ''' severity in the notification handler.
    ''' </summary>
    Public Delegate Sub DBwrEventEventHandler(UtcTime As Long, indevice As String, inseverity As String, infacility As String, logmessagetype As String, inevent As String, inDeviceName As String, inEventCount As Long)
    Public Delegate Sub DeviceIPChangedEventHandler(OldIP As String, Deviceconfiguration As DeviceSettings)
    Public Delegate Sub RealtimeeventEventHandler(indate As String, indevice As String, inseverity As String, infacility As String, logmessagetype As String, inevent As String)
    Public Delegate Sub WriteToErrorLogEventHandler(Subroutine As String, Message As String)
    Public Delegate Sub WriteToLogEventHandler(Logdata As LogFileQueueData)

End Class

''' <summary>
''' Wraps a thread-synchronized queue of syslogQueueData so that receiving threads can enqueue while
''' consumers dequeue or drain.
''' </summary>
Public Class syslogInputQueueClass
    'Input que for syslog logging

    Public SyslogQueue As Queue = Queue.Synchronized(New Queue)

    Public Event QueueEvent()

    ''' <summary>
    ''' Enqueues through the synchronized wrapper, so concurrent producers are serialized; any
    ''' exception is swallowed, and the caller gets no failure signal.
    ''' </summary>
    Public Sub Putsyslogdata(data As syslogQueueData)
        Try
            SyslogQueue.Enqueue(data)
        Catch ex As Exception
            'Intercepted error in segment
        End Try
    End Sub
    ''' <summary>
    ''' Dequeue on an empty queue throws InvalidOperationException, which is caught and turned into
    ''' Nothing, so callers must treat Nothing as meaning no data.
    ''' </summary>
    Public Function Getsyslogdata() As syslogQueueData
        Try
            Return SyslogQueue.Dequeue
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Drains the queue in one step: the copy and the Clear happen under SyncRoot, so no item can
    ''' be enqueued between them and lost. For example, with 3 pending items the result holds 3 and
    ''' SyslogQueue is left with 0.
    ''' </summary>
    Public Function Clone() As Queue
        ' The initial empty queue is replaced by the shallow Clone result.
        Dim queueCopy As New Queue
        Try

            SyncLock SyslogQueue.SyncRoot
                ' Queue.Clone copies only the references, so the returned queue shares the same
                ' syslogQueueData objects.
                queueCopy = SyslogQueue.Clone
                SyslogQueue.Clear()
                Return queueCopy
            End SyncLock

        Catch ex As Exception
            'Intercepted error in segment
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads the count under the same lock used by Clone; if an exception occurs, execution falls
    ''' through and returns the Integer default of 0.
    ''' </summary>
    Public Function GetSyslogQueueSize() As Integer
        Try
            SyncLock SyslogQueue.SyncRoot
                Return SyslogQueue.Count
            End SyncLock
        Catch ex As Exception
            'Intercepted error in segment
        End Try
    End Function
    Public Sub New()
        Try
        Catch ex As Exception
            'Intercepted error in segment
        End Try
    End Sub

End Class
''' <summary>
''' One received syslog entry as carried through the input queue.
''' </summary>
Public Class syslogQueueData
    ''' <summary>
    ''' Local receive timestamp, kept separate from the event's own date text in UTC.
    ''' </summary>
    Public datetime As Date
    Public UTC As String   'date value from syslog event
    Public SourceAddresse As String
    Public data As String
    ''' <summary>
    ''' Database-queue payload carried along with the raw message.
    ''' </summary>
    Public EventQueueData As DbQueueData
    Public EvtProtocol As EventProtocol

End Class
