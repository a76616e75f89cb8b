''' <summary>
''' Gathers the result of one discovery scan: the devices found, counts of found and not-found
''' addresses, elapsed time, and the scanned IP range as Long numbers. Add appends to the public
''' Discoveries list, which callers can also change directly. The counters are set by callers and
''' are not derived from Discoveries.
''' </summary>
<Serializable()> Public Class DiscoveredDevicesCollection

    Private _ScanID As String
    Private _NotDiscoveretDevices As Long
    Private _DiscoveredDevices As Long
    Private _DiscoveryTimeSpan As TimeSpan

    Private _RangeIPStart As Long
    Private _RangeIPEnd As Long


    ''' <summary>
    ''' Starts as an empty list, and Add does not check it for duplicates.
    ''' </summary>
    Public Discoveries As New List(Of DiscoveredDevice)

    Public Property DiscoveredDevices() As Long
        Get
            Return _DiscoveredDevices
        End Get
        Set(ByVal value As Long)
            _DiscoveredDevices = value
        End Set
    End Property
    Public Property NotDiscoveredetDevices() As Long
        Get
            Return _NotDiscoveretDevices
        End Get
        Set(ByVal value As Long)
            _NotDiscoveretDevices = value
        End Set
    End Property
    ''' <summary>
    ''' The elapsed time is kept as a TimeSpan but read and written as ticks of 100 nanoseconds, so
    ''' setting 10,000,000 gives one second.
    ''' </summary>
    Public Property DiscoveryTimeTicks() As Long
        Get
            Return _DiscoveryTimeSpan.Ticks
        End Get
        Set(ByVal value As Long)
            _DiscoveryTimeSpan = New TimeSpan(value)
        End Set
    End Property
    Public Property ScanID() As String
        Get
            Return _ScanID
        End Get
        Set(ByVal value As String)
            _ScanID = value
        End Set
    End Property

    Public Property RangeIPStart() As Long
        Get
            Return _RangeIPStart
        End Get
        Set(ByVal value As Long)
            _RangeIPStart = value
        End Set
    End Property
    Public Property RangeIPEnd() As Long
        Get
            Return _RangeIPEnd
        End Get
        Set(ByVal value As Long)
            _RangeIPEnd = value
        End Set
    End Property

    Public Sub Add(ByVal newDeviceSettings As DiscoveredDevice)
        Me.Discoveries.Add(newDeviceSettings)
    End Sub

End Class
