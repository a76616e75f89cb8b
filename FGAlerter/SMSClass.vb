Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Sends SMS through a gateway: the Neosec SMS server takes one UDP datagram
''' "&lt;mobile number&gt;;&lt;message&gt;", a NowSMS gateway takes an HTTP GET with PhoneNumber and Text.
''' </summary>
Public Class SMSClass
    Public Sub SendSMSviaUDP(ByVal MobileNr As String, ByVal Message As String, ByVal SMSServerIP As String, ByVal SMSServerPort As Integer)
        Dim Datagram() As Byte = Encoding.UTF8.GetBytes(MobileNr & ";" & Message)
        Using Client As New UdpClient
            Client.Send(Datagram, Datagram.Length, SMSServerIP, SMSServerPort)
        End Using
    End Sub

    Public Function SendSMSViaHTTP(ByVal SMSServerIP As String, ByVal SMSServerPort As Integer, ByVal MobileNr As String, ByVal Message As String) As Boolean
        Try
            Using Client As New WebClient
                Client.DownloadString("http://" & SMSServerIP & ":" & SMSServerPort & "/?PhoneNumber=" & Uri.EscapeDataString(MobileNr) &
                                      "&Text=" & Uri.EscapeDataString(Message))
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
