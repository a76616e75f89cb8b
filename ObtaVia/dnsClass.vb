' Wraps System.Net.Dns lookups: GetIPAddress returns the first address listed for the local host
' name as text, and GetHostname resolves an address string to its host name. Either one returns
' Nothing when resolution fails or, for GetIPAddress, when no address is listed.
Option Strict On
Option Explicit On

Imports System.Net
Public Class dnsClass
    Public Shared Function GetIPAddress() As String
        Try
            Dim IPHostEntry As System.Net.IPHostEntry

            IPHostEntry = System.Net.Dns.GetHostEntry(Dns.GetHostName())

            Dim ipaddress As Net.IPAddress = IPHostEntry.AddressList(0)
            Dim strIPAddress As String = ipaddress.ToString()

            Return strIPAddress
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function GetHostname(ByVal ipAddress As String) As String
        Try
            Dim hostLookup As New Net.IPHostEntry
            hostLookup = System.Net.Dns.GetHostEntry(ipAddress)
            Return hostLookup.HostName
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


End Class
