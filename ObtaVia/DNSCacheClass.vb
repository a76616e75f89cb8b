' Keeps an in-memory table of host names and MAC addresses keyed by numeric IP address, and sends
' new or refreshed entries to the server database queue. AddToCache creates entries under a lock,
' and GetFromCache and IPinDNSCache read them. checkForUpdate compares an entry's Time with
' DNSTimeout and calls UpdateIPinDNSCache, which resolves the name and MAC address again and
' queues an update.
Option Strict Off
Option Explicit On
Imports PelbeVel
Public Class DNSCacheClass
    ''' <summary>
    ''' Keys are boxed Long values, so lookups must pass a Long; an Integer with the same value does
    ''' not match a Hashtable key.
    ''' </summary>
    Private DNSCacheTable As New Hashtable
    ''' <summary>
    ''' Expiry window in whatever units DateToUtc returns; an entry is refreshed once the current
    ''' stamp exceeds its Time plus this value.
    ''' </summary>
    Private _Time As Integer = 1000000
    Public ReadOnly Property Count As Integer
        Get
            Return DNSCacheTable.Count
        End Get
    End Property

    Public Property DNSTimeout As Integer
        Get
            Return _Time
        End Get
        Set(value As Integer)
            _Time = value
        End Set
    End Property

    ''' <summary>
    ''' For a known address only the name list is replaced; Time and MacAddress keep their values
    ''' and nothing is queued. A new address gets its stamp and its MAC address in separate Try
    ''' blocks, so if either fails the entry is still cached, with stamp 0 or no MAC address.
    ''' </summary>
    Public Sub AddToCache(ByVal IPAddress As Long, ByVal DNSNames As ArrayList)
        Try
            SyncLock DNSCacheTable
                If DNSCacheTable.Contains(IPAddress) Then
                    DNSCacheTable(IPAddress).DNSNames = DNSNames
                Else
                    Dim DNSCacheEntry As New DNSCacheEntry
                    Dim DbQueueData As New DbQueueData
                    Dim macaddress As String = Nothing
                    Dim initTime As Long
                    Try
                        initTime = DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToLongTimeString, Date.Now.Year)
                    Catch ex As Exception
                        ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("Error in AddToDNSCache - initTime", ex.Message)
                    End Try
                    Try
                        macaddress = getMacAddress(INET_NTOA(IPAddress))
                    Catch ex As Exception
                        ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("Error in AddToDNSCache - macaddress", ex.Message)
                    End Try
                    DNSCacheEntry.DNSNames = DNSNames
                    DNSCacheEntry.IPAddress = IPAddress
                    DNSCacheEntry.MacAddress = macaddress
                    DNSCacheEntry.Time = initTime
                    DNSCacheTable.Add(IPAddress, DNSCacheEntry)
                    DbQueueData.CreateIPfromDNSCache = True
                    DbQueueData.DNSCacheInitTime = initTime
                    DbQueueData.DNSCacheIPAddress = IPAddress
                    DbQueueData.DNSCacheMacAddress = macaddress
                    ' An empty DNSNames list makes this index throw after the entry is already in
                    ' the table, so the outer handler logs it and no record is queued.
                    DbQueueData.DNSNames = CStr(DNSNames(0))
                    ' Queued as a create only when checkIPFromDNSCache returns False;
                    ' UpdateIPinDNSCache queues only when it returns True.
                    If (ServerDBlog.checkIPFromDNSCache(DbQueueData) = False) Then ServerDBlog.PutToDBQueue(DbQueueData)
                End If
            End SyncLock
        Catch ex As Exception
            ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("Error in AddToDNSCache", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the cached ArrayList itself, so a caller's edits change the cache; an unknown
    ''' address or any error gives Nothing.
    ''' </summary>
    Public Function GetFromCache(ByVal IPAddress As Long) As ArrayList
        Try
            If DNSCacheTable.Contains(IPAddress) Then
                Dim DNSCacheEntry As New DNSCacheEntry
                DNSCacheEntry = DNSCacheTable(IPAddress)
                Return DNSCacheEntry.DNSNames
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function IPinDNSCache(ByVal IPAddress As Long) As Boolean
        Try
            If DNSCacheTable.Contains(IPAddress) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The Hashtable indexer yields Nothing for a missing key, so unknown addresses are skipped.
    ''' Example: with Time 5,000,000 and the default timeout of 1,000,000, a refresh happens once
    ''' the current stamp passes 6,000,000. A DateToUtc failure occurs outside the Try and reaches
    ''' the caller.
    ''' </summary>
    Public Sub checkForUpdate(ByVal IPaddress As Long)
        Dim DNSCacheEntry As New DNSCacheEntry
        Dim initTime As Long = DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToLongTimeString, Date.Now.Year)
        Try
            DNSCacheEntry = DNSCacheTable(IPaddress)
            If Not IsNothing(DNSCacheEntry) Then
                If initTime > (DNSCacheEntry.Time + _Time) Then
                    UpdateIPinDNSCache(IPaddress)
                End If
            End If
        Catch
            ' nothing yet
        Finally
            DNSCacheEntry = Nothing
            initTime = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the entry with one newly resolved host name, a new stamp and a new MAC address; an
    ''' uncached address makes the indexer return Nothing, so the first field assignment throws and
    ''' is logged.
    ''' </summary>
    Public Sub UpdateIPinDNSCache(ByVal IPAddress As Long)
        Dim DNSCacheEntry As New DNSCacheEntry
        Dim DbQueueData As New DbQueueData
        Dim initTime As Long = DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToLongTimeString, Date.Now.Year)
        Dim hostname, macaddress As String
        Dim DNSNames As New ArrayList
        Try
            DNSCacheEntry = DNSCacheTable(IPAddress)
            hostname = getDNSName(INET_NTOA(IPAddress))
            DNSNames.Add(hostname)
            ' A copy is stored because the Finally block clears DNSNames, which would otherwise
            ' empty the cached list.
            DNSCacheEntry.DNSNames = New ArrayList(DNSNames)
            DNSCacheEntry.IPAddress = IPAddress
            DNSCacheEntry.Time = initTime
            macaddress = getMacAddress(INET_NTOA(IPAddress))
            DNSCacheEntry.MacAddress = macaddress
            DNSCacheTable.Item(IPAddress) = DNSCacheEntry
            DbQueueData.UpdateIPfromDNSCache = True
            DbQueueData.DNSCacheInitTime = initTime
            DbQueueData.DNSCacheIPAddress = IPAddress
            DbQueueData.DNSCacheMacAddress = macaddress
            DbQueueData.DNSNames = CStr(DNSNames(0))
            If (ServerDBlog.checkIPFromDNSCache(DbQueueData) = True) Then ServerDBlog.PutToDBQueue(DbQueueData)
        Catch ex As Exception
            ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("Error in DNSCacheClass.UpdateinDNSCache", ex.Message)
        Finally
            DNSCacheEntry = Nothing
            DbQueueData = Nothing
            initTime = Nothing
            hostname = Nothing
            macaddress = Nothing
            DNSNames.Clear()
            DNSNames = Nothing
        End Try
    End Sub
End Class
''' <summary>
''' Per-address record; Time is the DateToUtc stamp of the last add or refresh and drives
''' checkForUpdate.
''' </summary>
Public Class DNSCacheEntry
    Public IPAddress As Long
    Public DNSNames As ArrayList
    Public MacAddress As String
    Public Time As Long
End Class
