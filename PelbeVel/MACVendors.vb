''' <summary>
''' Holds one vendor record keyed by a hex MAC prefix, with a numeric form of the prefix and a
''' colon-separated display form.
''' </summary>
<Serializable> Public Class MACVendors
    Property Id As Guid
    Property OUIType As String
    Private _MACPrefix As String
    Property MacVendor As String
    Property MacVendorAddress As String

    Public ReadOnly Property PrefixToLong
        Get
            Return ConvertPrefixToLong()
        End Get
    End Property
    ''' <summary>
    ''' Reads the first six characters of MACPrefix as hex digits, weighted 16^6 down to 16^1, so
    ''' the result is the six-digit value times 16: "00000A" gives 10 × 16 = 160. Fewer than six
    ''' characters or a non-hex character makes this throw.
    ''' </summary>
    Private Function ConvertPrefixToLong() As Long
        Dim octet0, octet1, octet2, octet3, octet4, octet5 As Long
        octet0 = 0
        octet1 = 0
        octet2 = 0
        octet3 = 0
        octet4 = 0
        octet5 = 0
        octet0 = CInt("&H" & MACPrefix(5)) * 16
        octet1 = CInt("&H" & MACPrefix(4)) * 256
        octet2 = CInt("&H" & MACPrefix(3)) * 4096
        octet3 = CInt("&H" & MACPrefix(2)) * 65536
        octet4 = CInt("&H" & MACPrefix(1)) * 1048576
        octet5 = CInt("&H" & MACPrefix(0)) * 16777216
        Return octet0 + octet1 + octet2 + octet3 + octet4 + octet5

    End Function

    Public Property MACPrefix As String
        Get
            Return _MACPrefix
        End Get
        Set(value As String)
            _MACPrefix = value
        End Set
    End Property

    ''' <summary>
    ''' Puts ":" after every two characters, so "001A2B" becomes "00:1A:2B". An empty prefix or an
    ''' exception returns Nothing.
    ''' </summary>
    Public Function MACPrefix_Tostring()
        Try
            If Not String.IsNullOrEmpty(_MACPrefix) Then Return InsertStringRepeatedly(_MACPrefix, ":", 2)
        Catch ex As Exception

        End Try

    End Function

End Class
