' Looks up a host's hardware address through the Windows ARP helper and formats it as
' colon-separated hex. GetMacAddress turns the IP string into an address, asks SendARP for the
' address and reads the bytes it writes through an overlay structure. GetMACStringHex then builds
' the text from those six bytes, using customformat to pad each one.
Imports System.Runtime.InteropServices

Public Class MacClass
    ''' <summary>
    ''' Explicit layout puts every field over the same eight bytes, so a Long can be written once
    ''' and read back one byte at a time.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit)> Public Structure IntegerTypes
        <FieldOffset(0)> Public Long0 As Long
        '
        <FieldOffset(0)> Public Integer0 As Integer
        <FieldOffset(4)> Public Integer1 As Integer
        '
        <FieldOffset(0)> Public Short0 As Int16
        <FieldOffset(2)> Public Short1 As Int16
        <FieldOffset(4)> Public Short2 As Int16
        <FieldOffset(6)> Public Short3 As Int16
        '
        <FieldOffset(0)> Public Byte0 As Byte
        <FieldOffset(1)> Public Byte1 As Byte
        <FieldOffset(2)> Public Byte2 As Byte
        <FieldOffset(3)> Public Byte3 As Byte
        <FieldOffset(4)> Public Byte4 As Byte
        <FieldOffset(5)> Public Byte5 As Byte
        <FieldOffset(6)> Public Byte6 As Byte
        <FieldOffset(7)> Public Byte7 As Byte
    End Structure

    Private Declare Ansi Function inet_addr Lib "wsock32.dll" (ByVal s As String) As Integer
    Private Declare Ansi Function SendARP _
    Lib "iphlpapi.dll" (ByVal DestIP As Integer,
    ByVal SrcIP As Integer,
    ByRef pMacAddr As Long,
    ByRef PhyAddrLen As Integer) As Integer

    Public Function GetMacAddress(ByVal IP As String) As Byte()

        Dim pmacLong As Long
        Dim DestIP As Integer
        Dim IntPhyAddrLen As Integer
        Dim SrcIP As Integer

        DestIP = inet_addr(IP)
        ' Gives the size of the buffer passed to SendARP, which returns the length it actually
        ' wrote in the same variable.
        IntPhyAddrLen = 6
        SrcIP = 0
        Try
            ' A nonzero result from SendARP means the lookup failed, and the caller gets Nothing.
            If SendARP(DestIP, SrcIP, pmacLong, IntPhyAddrLen) <> 0 Then
                Return Nothing
            Else
                If IntPhyAddrLen <> 0 And Not IsNothing(pmacLong) Then
                    Dim ByteTypes As New IntegerTypes
                    ByteTypes.Long0 = pmacLong

                    ' Byte0 through Byte5 are the first six bytes in memory, in the order SendARP
                    ' wrote them.
                    Return {ByteTypes.Byte0, ByteTypes.Byte1, ByteTypes.Byte2, ByteTypes.Byte3, ByteTypes.Byte4, ByteTypes.Byte5}

                Else
                    Return Nothing
                End If
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Needs at least six bytes; a shorter array throws. Nothing gives "". For example, {0, 26, …}
    ''' becomes "00:1a:…".
    ''' </summary>
    Public Function GetMACStringHex(tab As Byte()) As String
        Dim i As Integer
        Dim Result As String = Nothing

        If IsNothing(tab) Then Return ""

        For i = 0 To 5
            Result &= customformat(tab(i)) & ":"
        Next
        ' Removes the trailing ":" left by the loop.
        GetMACStringHex = Left(Result, Len(Result) - 1)
    End Function

    Function customformat(c As Byte) As String
        ' The "x" format gives lowercase hex without padding, so 10 becomes "a" and is padded to
        ' "0a".
        Dim d As String = Format(c, "x")
        Select Case Len(d)
            Case 0
                d = "00"
            Case 1
                d = "0" + d
        End Select
        Return d
    End Function

End Class
