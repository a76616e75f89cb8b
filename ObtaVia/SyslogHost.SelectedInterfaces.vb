' Filters the device configuration's SNMP interface list down to Ethernet interfaces marked for
' statistics collection, and queries a device's SNMP interface count with the configured read and
' write community strings; both methods swallow exceptions.
Imports PelbeVel
Imports System.Timers
Imports FGAlerter
Imports fgg = PelbeVel.General
Imports fga = FGAlerter.Alert
Imports fgdbl = FGDBLogger.FG_DB_Logger
Imports fgl = FGLogger.fgLogger
Imports nsng = NSSnmpInfo.SNMP_Info
Imports System.ServiceModel
Imports NeoSecTransfer
Imports NSPIXActions
Imports nsvmw = nsvmware.VMWare_Info
Imports NSWMI.WMI_Info
Imports nsrf = RedFishApiStandard.RF_Info
Imports nsFDNDirectory = FGDirectoryAccess.FDNDirectory
Imports System.IO.Ports
Imports nss7i = FGWirelessIO.SerialTo7Iport
Partial Public Class SyslogHost

    ''' <summary>
    ''' gets the snmp interfaces for the selected syslog device for wmi
    ''' </summary>
    Function getWMISelectedInterfaces() As List(Of SNMP_InterfaceTraffic)
        Dim selected As New List(Of SNMP_InterfaceTraffic)
        Try
            ' Both conditions must hold, so an interface of another type, or an Ethernet one with
            ' CollectStats off, is left out; the query runs when the loop below enumerates it.
            Dim result As Object = From int As SNMP_InterfaceTraffic In DeviceConfiguration.SNMPInterfaces
                                   Select int
                                   Where int.InterfaceType = SNMP_InterfaceType.Ethernet And int.CollectStats = True
            For Each int As SNMP_InterfaceTraffic In result
                selected.Add(int)
            Next
            ' Any exception skips this line, and the handler below returns an empty list instead.
            Return selected
        Catch ex As Exception
            Return New List(Of SNMP_InterfaceTraffic)
        End Try
    End Function
    ''' <summary>
    ''' If the SNMP call throws, the empty Catch lets the function end without a Return, so callers
    ''' get 0, the Integer default, and cannot tell a failure from a device reporting no interfaces.
    ''' </summary>
    Public Function getSNMPInterfaceCountByDevice(device As String) As Integer
        Dim sn As New nsng
        Try
            Return sn.getSNMP_InterfaceCount(device, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.CommunityWrite)
        Catch ex As Exception

        Finally
            sn = Nothing
        End Try
    End Function
End Class
