Imports System.Net
Imports System.Net.Sockets
Namespace WakeOnLan
Class Program

    Private Shared Sub Main(ByVal args As String)
        ' The passed value is replaced by this fixed MAC.
        args = "00:50:56:a3:71:f4"

        Dim parts As String() = Split(args, ":")
        ' Expects six colon-separated hex pairs; fewer parts or non-hex text throws.
        Dim mac As Byte() = New Byte(5) {Convert.ToByte(parts(0), 16), Convert.ToByte(parts(1), 16), Convert.ToByte(parts(2), 16), Convert.ToByte(parts(3), 16), Convert.ToByte(parts(4), 16), Convert.ToByte(parts(5), 16)}

        WakeUp(mac)
    End Sub

    Private Shared Sub WakeUp(ByVal mac As Byte())
        ' WOL packet is sent over UDP 255.255.255.255:40000.
        Dim client As UdpClient = New UdpClient()
        client.Connect(IPAddress.Broadcast, 40000)

        ' WOL packet contains a 6-bytes header and 16 times a 6-bytes sequence containing the MAC address.
        Dim packet As Byte() = New Byte(101) {}
        Dim i As Integer = 0
        For i = 0 To 5
            packet(i) = &HFF
        Next
        ' Build magic sequence
        Dim j As Integer = 1
        While j <= 16
            For k As Integer = 0 To 5
                ' j starts at 1, so the copies fill offsets 6 to 101; for example, j = 16 writes
                ' offsets 96 to 101.
                packet((j * 6 + k)) = mac(k)
            Next
            j += 1
        End While


        client.Send(packet, packet.Length)
    End Sub
End Class
End Namespace
