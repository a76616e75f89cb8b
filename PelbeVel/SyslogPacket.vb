Imports System.Text

''' <summary>
''' Wraps one received syslog packet: the raw bytes, the time it was logged and the sender's
''' address, all set by the constructor. Date and IPAddress are read-only afterwards, while Data can
''' be replaced. ToString turns the bytes into a single printable line.
''' </summary>
<Serializable()> Public Class SyslogPacket
    Private _Data() As Byte
    Private _LogDate As Date
    Private _IPAddress As String
    Public Property Data() As Byte()
        Get
            Return _Data
        End Get
        Set(ByVal Value As Byte())
            _Data = Value
        End Set
    End Property

    Public Sub New(ByVal SyslogDateTime As Date, ByVal IpAddress As String, ByVal SyslogPacketData() As Byte)
        Try
            ' This keeps a reference to the caller's array, not a copy, so later changes to that
            ' array show through Data and ToString.
            _Data = SyslogPacketData
            _LogDate = SyslogDateTime
            _IPAddress = IpAddress
        Catch ex As Exception

        End Try
    End Sub

    Public ReadOnly Property [Date]() As Date
        Get
            Return _LogDate
        End Get
    End Property

    Public ReadOnly Property IPAddress() As String
        Get
            Return _IPAddress
        End Get
    End Property

    Public Overrides Function ToString() As String
        Dim decodedBuffer As String
        Try
            ' ASCII decoding turns each byte above 127 into '?'; a Nothing buffer throws here, and
            ' ToString then returns an empty string.
            decodedBuffer = System.Text.Encoding.ASCII.GetString(_Data)
            ' Line breaks and NUL bytes are dropped and tabs become spaces, so the text stays on
            ' one line: the bytes for "a", tab, "b", CR, LF become "a b".
            decodedBuffer = decodedBuffer.Replace(vbCr, "")
            decodedBuffer = decodedBuffer.Replace(vbLf, "")
            decodedBuffer = decodedBuffer.Replace(vbTab, " ")
            decodedBuffer = decodedBuffer.Replace(vbNullChar, "")

            Return decodedBuffer
        Catch ex As Exception
            Return ""
        Finally
            decodedBuffer = Nothing
        End Try
    End Function

End Class
