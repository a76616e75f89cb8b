' Keeps an in-memory cache of report results for charts, keyed by report GUID, along with a
' persisted list of cache configurations and one timer object per configuration. InitChartCache
' loads the configurations from cachelist.xml under AppPath, or writes an initial file if there is
' none, then creates and starts a timer for each configuration. The list, get and set functions
' read and change enabled state, token and interval on those timers. Report results arrive through
' returnReportData, which adds or replaces the cached entry and copies the query time back into
' the matching configuration. The remaining functions serialize and deserialize report
' collections, headers, single reports and monitor definitions as XML files, and report failure
' through return values and the DebugError event.
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports NSslackClient
Imports NSMSTeams
Imports NSPIXActions
Imports NeoSecTransfer
Imports nswcf
Imports FGServerCommGeneral
Imports System.Net.Mail
Imports System.IO.Compression
Imports PelbeVel
Imports FGDBlogging

Module mdChartCache

    ''' <summary>
    ''' Maps a chart token (the report GUID) to a ChartCacheClass that holds the latest report data
    ''' and the UTC time it was stored. Adds, removes and replacements take a SyncLock on this
    ''' table.
    ''' </summary>
    Public ChartCacheList As New Hashtable
    ''' <summary>
    ''' Maps each ChartCacheID to its ChartCacheTimerClass. InitChartCache fills it, and the list,
    ''' get and set functions read or change it. Hashtable values are Object, so members such as
    ''' enabled and starttimer are called late-bound.
    ''' </summary>
    Public ChartCacheTimerList As New Hashtable
    ''' <summary>
    ''' Configurations persisted in cachelist.xml. The list starts empty, and
    ''' LoadChartCacheSettingsFromDisk replaces it whole.
    ''' </summary>
    Public ChartCacheConfList As New ChartCacheConfCollection
    Public NetRanges As ReportIPnetCollection

    ''' <summary>
    ''' Carries both trace messages and error text. InitChartCache is where this module attaches the
    ''' database logging handler to it.
    ''' </summary>
    Public Event DebugError(ByVal Subroutine As String, ByVal Message As String)

    ''' <summary>
    ''' Returns a new value from Guid.NewGuid on each call.
    ''' </summary>
    Public Function getCacheGuid() As Guid
        Try
            Return Guid.NewGuid()
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Must run before the timer-based functions are useful, since it is the only code here that
    ''' fills ChartCacheTimerList.
    ''' </summary>
    Public Sub InitChartCache()
        Try

            AddHandler DebugError, AddressOf ServerDBLogErrorHandler.ServerDBLog_ErrorHandler

            ' On first start there is no file, so the Else branch writes the current list (still
            ' empty) to disk. The next start then finds and loads it.
            If File.Exists(mdSyslogfilesfolders.AppPath & "\cachelist.xml") = True Then
                Dim FilePath = mdSyslogfilesfolders.AppPath & "\cachelist.xml"
                If LoadChartCacheSettingsFromDisk(FilePath) = True Then
                    For Each MyChartCacheList As ChartCacheConf In ChartCacheConfList
                        Dim MyChartCacheTimer As New ChartCacheTimerClass
                        ' A timer enters ChartCacheTimerList only when its own init succeeds. A
                        ' failed configuration is logged and skipped, and the loop continues with
                        ' the next one.
                        If MyChartCacheTimer.InitChartCacheTimer(MyChartCacheList, Nothing) Then

                            ' Hashtable.Add throws on a duplicate ChartCacheID. That exception
                            ' lands in the outer Catch, so any configurations after the duplicate
                            ' get no timer.
                            ChartCacheTimerList.Add(MyChartCacheList.ChartCacheID, MyChartCacheTimer)
                            ' The timer is looked up again by key rather than through the local
                            ' variable. Both refer to the same object just added.
                            ChartCacheTimerList(MyChartCacheList.ChartCacheID).enabled = True
                            ChartCacheTimerList(MyChartCacheList.ChartCacheID).starttimer()
                        Else
                            RaiseEvent DebugError("InitChartCache", "Could not init ChartCacheConf " & MyChartCacheList.ChartCacheID)
                        End If
                    Next
                Else
                    RaiseEvent DebugError("InitChartCache", "Could not load ChartCacheConfCollection " & mdSyslogfilesfolders.AppPath & "\cachelist.xml")
                End If

            Else
                Dim FilePath = mdSyslogfilesfolders.AppPath & "\cachelist.xml"
                SaveChartCacheSettingsToDisk(FilePath, ChartCacheConfList)
            End If
        Catch ex As Exception
            RaiseEvent DebugError("InitChartCache", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Returns True only when deserialization succeeds. On any failure the previous
    ''' ChartCacheConfList stays in place and False is returned, so InitChartCache starts no timers.
    ''' </summary>
    Public Function LoadChartCacheSettingsFromDisk(ByRef mypath As String) As Boolean
        Dim xmlserializer As New XmlSerializer(GetType(ChartCacheConfCollection))
        Dim loadedConfList As ChartCacheConfCollection
        Try
            RaiseEvent DebugError("SaveChartCacheSettingsToDisk", "Called LoadChartCacheSettingsFromDisk")
            ' FileShare.ReadWrite lets the file be opened while another handle has it open for
            ' writing.
            Using stream_reader As New FileStream(mypath, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                Using ReaderXML As New XmlTextReader(stream_reader)
                    ' Clearing the resolver stops the reader from fetching external DTDs or
                    ' entities referenced in the file.
                    ReaderXML.XmlResolver = Nothing
                    loadedConfList = CType(xmlserializer.Deserialize(ReaderXML), ChartCacheConfCollection)
                    ' The module list is swapped only after Deserialize returns, so a half-read
                    ' file never replaces it.
                    ChartCacheConfList = loadedConfList
                End Using
            End Using
            RaiseEvent DebugError("SaveChartCacheSettingsToDisk", "Ended LoadChartCacheSettingsFromDisk")
            Return True
        Catch ex As Exception
            RaiseEvent DebugError("mdChartCache LoadChartCacheSettingsFromDisk ", ex.Message)
            Return False
        Finally
            loadedConfList = Nothing
            xmlserializer = Nothing
        End Try
    End Function
    ''' <summary>
    ''' FileMode.Create truncates an existing file. Errors are only raised through DebugError, so
    ''' callers cannot tell whether the save worked.
    ''' </summary>
    Public Sub SaveChartCacheSettingsToDisk(ByRef mypath As String, ByRef mySettings As ChartCacheConfCollection)
        Dim xmlserializer As New XmlSerializer(GetType(ChartCacheConfCollection))
        Try
            RaiseEvent DebugError("SaveChartCacheSettingsToDisk", "Called SaveChartCacheSettingsToDisk")
            Using stream_writer As New FileStream(mypath, FileMode.Create, FileAccess.ReadWrite)
                ' Writes UTF-16 text. The XML declaration records that encoding, so the
                ' XmlTextReader in the load path reads it back correctly.
                Using WriterXML As New XmlTextWriter(stream_writer, System.Text.Encoding.Unicode)
                    xmlserializer.Serialize(WriterXML, mySettings)
                End Using
            End Using
            RaiseEvent DebugError("SaveChartCacheSettingsToDisk", "Ended SaveChartCacheSettingsToDisk")
        Catch ex As Exception
            RaiseEvent DebugError("SaveChartCacheSettingsToDisk", ex.Message)
        Finally
            xmlserializer = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Builds one ChartCacheListData snapshot per timer, in Hashtable enumeration order, which is
    ''' not defined. Returns an empty list when no timers exist and Nothing on error.
    ''' </summary>
    Public Function getChartCacheList() As ArrayList
        Dim mychartcachetimer As ChartCacheTimerClass
        Dim returnArraylist As New ArrayList
        Dim myEnumerator As IDictionaryEnumerator
        Dim mychartlist As ChartCacheListData
        Try
            myEnumerator = ChartCacheTimerList.GetEnumerator
            While myEnumerator.MoveNext
                mychartcachetimer = ChartCacheTimerList(myEnumerator.Key)
                mychartlist = New ChartCacheListData
                mychartlist.ChartCacheEnabled = mychartcachetimer.Enabled
                mychartlist.ChartCacheToken = mychartcachetimer.ChartCacheToken
                mychartlist.ChartCacheTimerInterval = mychartcachetimer.TimerInterval
                returnArraylist.Add(mychartlist)
            End While
            Return returnArraylist
        Catch ex As Exception
            RaiseEvent DebugError("getChartCacheList", ex.Message)
            Return Nothing
        Finally
            mychartlist = Nothing
            mychartcachetimer = Nothing
            ' The return value is already captured when Finally runs, so clearing the local does
            ' not affect what the caller receives.
            returnArraylist = Nothing
        End Try
    End Function
    ''' <summary>
    ''' A null or empty token, or a token with no timer, returns Nothing without logging.
    ''' </summary>
    Public Function getChartCacheListData(ChartToken As String) As ChartCacheListData
        Dim mychartlist As ChartCacheListData
        Dim mychartcachetimer As ChartCacheTimerClass
        Try
            If Not String.IsNullOrEmpty(ChartToken) Then
                If ChartCacheTimerList.Contains(ChartToken) Then
                    mychartcachetimer = ChartCacheTimerList(ChartToken)
                    mychartlist = New ChartCacheListData
                    mychartlist.ChartCacheEnabled = mychartcachetimer.Enabled
                    mychartlist.ChartCacheToken = mychartcachetimer.ChartCacheToken
                    mychartlist.ChartCacheTimerInterval = mychartcachetimer.TimerInterval
                    Return mychartlist
                End If
            End If
            Return Nothing
        Catch ex As Exception
            RaiseEvent DebugError("getChartCacheListData", ex.Message)
            Return Nothing
        Finally
            mychartlist = Nothing
            mychartcachetimer = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up by data.ChartCacheToken and then writes that same token back to the timer. When the
    ''' token is unknown, the function falls through and returns the Boolean default, False.
    ''' </summary>
    Public Function SetChartCacheListData(data As ChartCacheListData) As Boolean
        Try
            If ChartCacheTimerList.Contains(data.ChartCacheToken) Then
                ChartCacheTimerList(data.ChartCacheToken).enabled = data.ChartCacheEnabled
                ChartCacheTimerList(data.ChartCacheToken).TimerInterval = data.ChartCacheTimerInterval
                ChartCacheTimerList(data.ChartCacheToken).chartcachetoken = data.ChartCacheToken
                Return True
            End If
        Catch ex As Exception
            RaiseEvent DebugError("setChartCacheListData", ex.Message)
            Return False
        Finally
        End Try
    End Function

    ''' <summary>
    ''' The report GUID serves as both the ChartCacheList key and the ChartCacheConfList key. The
    ''' cache entry is written first, then the matching configuration gets the query duration.
    ''' </summary>
    Public Sub returnReportData(data As ReportData)
        Dim mychartcache As ChartCacheConf
        Try
            If CheckChartExistInCache(data.ReportGuid) Then
                UpdateChartInCache(data.ReportGuid, data)
            Else
                AddChartInCache(data.ReportGuid, data)
            End If
            ' When no configuration has this GUID, the lookup result is Nothing. The next line
            ' then throws, and the error is logged, but the cache entry written above stays.
            mychartcache = ChartCacheConfList(data.ReportGuid)
            ' Takes the time from the report's own QueryTimeElapsed, not from the cache entry's
            ' stored timestamp.
            mychartcache.LastQueryTime = data.Data.QueryTimeElapsed
            UpdateChartConfinChartConfList(mychartcache)
            If Not IsNothing(mychartcache) Then
                If ChartCacheConfList.Contains(mychartcache.ChartCacheID) Then
                    ChartCacheConfList.Save(mychartcache)
                End If
            End If
        Catch ex As Exception
            RaiseEvent DebugError("ChartCache - returnReportData ", ex.Message)
        Finally
            mychartcache = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Returns the Boolean default, False, if Contains throws.
    ''' </summary>
    Public Function CheckChartExistInCache(ReportGuid As String) As Boolean
        Try
            If ChartCacheList.Contains(ReportGuid) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            RaiseEvent DebugError("ChartCache - CheckChartExistInCache ", ex.Message)
        End Try

    End Function
    Public Function CheckChartConfExistInCache(ChartCacheID As String) As Boolean
        Try
            If ChartCacheConfList.Contains(ChartCacheID) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            RaiseEvent DebugError("ChartCache - CheckChartConfExistInCache ", ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Only replaces an existing configuration through ChartCacheConfList.Save. An unknown ID
    ''' returns False, and so does any exception, which is not logged.
    ''' </summary>
    Public Function UpdateChartConfinChartConfList(ChartConf As ChartCacheConf) As Boolean
        Try
            If ChartCacheConfList.Contains(ChartConf.ChartCacheID) Then
                ChartCacheConfList.Save(ChartConf)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the ReportData stored for the token, or Nothing when there is none. The
    ''' ChartCacheClass created at declaration is discarded when a cached entry is found.
    ''' </summary>
    Public Function GetChartFromCache(chartToken As String) As PelbeVel.ReportData
        Dim MyChartCache As New ChartCacheClass
        Dim returnData As ReportData
        Try

            If ChartCacheList.Contains(chartToken) Then
                MyChartCache = ChartCacheList(chartToken)
                returnData = MyChartCache.chartData
                Return returnData
            Else
                Return Nothing
            End If
        Catch ex As Exception
            RaiseEvent DebugError("ChartCache - GetChartFromCache ", ex.Message)
            Return Nothing
        Finally
            MyChartCache = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Converts the stored UTC timestamp with CLng. A missing token or an empty token gives 0; only
    ''' the empty case is logged.
    ''' </summary>
    Public Function GetChartLastQueryTimeFromCache(chartToken As String) As Long
        Try
            If Not String.IsNullOrEmpty(chartToken) Then
                If ChartCacheList.Contains(chartToken) Then
                    Return CLng(ChartCacheList(chartToken).LastQuerytime)
                End If
            Else
                RaiseEvent DebugError("ChartCache - GetChartLastQueryTimeFromCache ", "ChartToken is Nothing")
            End If

            Return 0
        Catch ex As Exception
            RaiseEvent DebugError("ChartCache - GetChartLastQueryTimeFromCache ", ex.Message)
            Return 0
        End Try

    End Function
    ''' <summary>
    ''' The Contains check runs outside the lock. If the token is already present, the existing
    ''' entry is kept and the function still returns True.
    ''' </summary>
    Public Function AddChartInCache(chartToken As String, Chartdata As PelbeVel.ReportData) As Boolean
        Dim MyChartCache As New ChartCacheClass
        Try
            MyChartCache.chartData = Chartdata
            MyChartCache.chartToken = chartToken
            ' The timestamp is taken when the entry is stored, not when the report query ran.
            MyChartCache.LastQueryTime = datimeFunctions.DateTimeToUtc(Date.Now)
            If ChartCacheList.Contains(chartToken) = False Then
                SyncLock ChartCacheList
                    ChartCacheList.Add(chartToken, MyChartCache)
                End SyncLock

            End If
            Return True
        Catch ex As Exception
            RaiseEvent DebugError("ChartCache - AddChartInCache ", ex.Message)
            Return False
        Finally
            MyChartCache = Nothing
        End Try

    End Function


    ''' <summary>
    ''' Returns True only when an entry was removed. A missing token or an exception both give
    ''' False.
    ''' </summary>
    Public Function DeleteChartFromCache(chartToken As String) As Boolean
        Try
            If ChartCacheList.Contains(chartToken) Then
                SyncLock ChartCacheList
                    ChartCacheList.Remove(chartToken)
                End SyncLock
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Replaces the whole entry with a new object and a new timestamp, so callers holding the old
    ''' ChartCacheClass keep the old data. Returns False when the token is absent.
    ''' </summary>
    Public Function UpdateChartInCache(chartToken As String, ChartData As ReportData) As Boolean
        Dim MyChartCache As New ChartCacheClass
        Try
            If ChartCacheList.Contains(chartToken) Then
                MyChartCache.chartData = ChartData
                MyChartCache.chartToken = chartToken
                MyChartCache.LastQueryTime = datimeFunctions.DateTimeToUtc(Date.Now)
                SyncLock ChartCacheList
                    ChartCacheList(chartToken) = MyChartCache
                End SyncLock
                Return True
            End If

        Catch ex As Exception
            Return False
        Finally
            MyChartCache = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same write path as SaveChartCacheSettingsToDisk, but it returns success as a Boolean. Trace
    ''' messages are raised only when DebugChartCache is set.
    ''' </summary>
    Public Function SaveReportsToDisk(ByRef mypath As String, ByRef mySettings As ReportDataCollection) As Boolean
        Dim xmlserializer As New XmlSerializer(GetType(ReportDataCollection))
        Try
            If DebugChartCache Then
                RaiseEvent DebugError("SaveReportsToDisk", "Called ChartCache - SaveReportsToDisk")
            End If
            Using stream_writer As New FileStream(mypath, FileMode.Create, FileAccess.ReadWrite)
                Using WriterXML As New XmlTextWriter(stream_writer, System.Text.Encoding.Unicode)
                    xmlserializer.Serialize(WriterXML, mySettings)
                End Using
            End Using
            If DebugChartCache Then
                RaiseEvent DebugError("SaveReportsToDisk", "Ended ChartCache - SaveReportsToDisk")
            End If
            Return True
        Catch ex As Exception
            RaiseEvent DebugError("ChartCache - SaveReportsToDisk ", ex.Message)
            Return False
        Finally
            xmlserializer = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Serializes straight to the stream, so XmlSerializer picks its default UTF-8 encoding instead
    ''' of the UTF-16 writer used above.
    ''' </summary>
    Public Function SaveReportCollectionHeaderToDisk(ByRef mypath As String, ByRef mySettings As ReportDataCollectionHeader) As Boolean
        Dim xmlserializer As New XmlSerializer(GetType(ReportDataCollectionHeader))
        Try
            Using streamWriter As New FileStream(mypath, FileMode.Create, FileAccess.ReadWrite)
                xmlserializer.Serialize(streamWriter, mySettings)
            End Using
            Return True
        Catch ex As Exception
            RaiseEvent DebugError("SaveReportCollectionHeaderToDisk ", ex.Message)
            Return False
        Finally
            xmlserializer = Nothing
        End Try
    End Function
    Public Function SaveReportDataSetDataToDisk(ByRef mypath As String, ByRef mySettings As ReportData) As Boolean
        Dim xmlserializer As New XmlSerializer(GetType(ReportData))
        Try
            Using streamWriter As New FileStream(mypath, FileMode.Create, FileAccess.ReadWrite)
                xmlserializer.Serialize(streamWriter, mySettings)
            End Using
            Return True
        Catch ex As Exception
            RaiseEvent DebugError("ChartCache - SaveDataSetDataToDisk ", ex.Message)
            Return False
        Finally
            xmlserializer = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the deserialized header, or Nothing after logging when the file is missing or cannot
    ''' be parsed.
    ''' </summary>
    Public Function LoadMonitorDefinitionCollectionHeaderFromDisk(ByRef mypath As String) As MonitorDefinitionCollectionHeader
        Dim xmlserializer As New XmlSerializer(GetType(MonitorDefinitionCollectionHeader))
        Dim MonitorDefinitionCollection As MonitorDefinitionCollectionHeader
        Try
            Using stream_reader As New FileStream(mypath, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                Using ReaderXML As New XmlTextReader(stream_reader)
                    ReaderXML.XmlResolver = Nothing
                    MonitorDefinitionCollection = CType(xmlserializer.Deserialize(ReaderXML), MonitorDefinitionCollectionHeader)

                End Using
            End Using
            Return MonitorDefinitionCollection
        Catch ex As Exception
            RaiseEvent DebugError("mdChartCache LoadMonitorDefinitionCollectionHeaderFromDisk ", ex.Message)
            Return Nothing
        Finally
            MonitorDefinitionCollection = Nothing
            xmlserializer = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Callers get a RemoteFileReturnEvent instead of an exception. On failure, Status is False and
    ''' StatusText carries the exception message.
    ''' </summary>
    Public Function SaveMonitorDefinitionCollectionHeaderToDisk(ByRef mypath As String, ByRef MonitorDefinitions As MonitorDefinitionCollectionHeader) As RemoteFileReturnEvent
        Dim xmlserializer As New XmlSerializer(GetType(MonitorDefinitionCollectionHeader))
        Dim returndata As New RemoteFileReturnEvent
        Try
            Using stream_writer As New FileStream(mypath, FileMode.Create, FileAccess.ReadWrite)
                xmlserializer.Serialize(stream_writer, MonitorDefinitions)
            End Using
            returndata.Status = True
            returndata.StatusText = "Succesfully saved Monitor Definition Collection"
            Return returndata
        Catch ex As Exception
            RaiseEvent DebugError("SaveMonitorDefinitionCollectionHeaderToDisk ", ex.Message)
            returndata.Status = False
            returndata.StatusText = "Failed to save Monitor Definition Collection : " & ex.Message.ToString
            Return returndata
        Finally
            xmlserializer = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Status True means a file was actually deleted. Status False covers both a missing file and a
    ''' failed delete, and the StatusText tells them apart. RemoteDataPresent is False on every
    ''' path.
    ''' </summary>
    Public Function DeleteMonitorDefinitionCollectionHeaderFromDisk(Mypath As String) As RemoteFileReturnEvent
        Dim returndata As New RemoteFileReturnEvent
        Try
            If File.Exists(Mypath) Then
                File.Delete(Mypath)
                returndata.Status = True
                returndata.StatusText = "File found"
                returndata.RemoteDataPresent = False
                Return returndata
            Else
                returndata.Status = False
                returndata.StatusText = "File does not exist, file already deleted"
                returndata.RemoteDataPresent = False
                Return returndata
            End If
        Catch Ex As Exception
            returndata.Status = False
            returndata.StatusText = "DeleteMonitorDefinition " & Ex.Message.ToString
            returndata.RemoteDataPresent = False
            Return returndata
        Finally
            returndata = Nothing
        End Try
    End Function

    ''' <summary>
    ''' True when a file was deleted. False for a missing file, and also the Boolean default when
    ''' File.Delete throws.
    ''' </summary>
    Public Function DeleteReportDatasetDataFromDisk(Mypath As String) As Boolean
        Try
            If File.Exists(Mypath) Then
                File.Delete(Mypath)
            Else
                Return False
            End If
            Return True
        Catch Ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Same result rules as DeleteReportDatasetDataFromDisk, applied to a header file path.
    ''' </summary>
    Public Function DeleteReportCollectionHeaderFileFromDisk(Mypath As String) As Boolean
        Try
            If File.Exists(Mypath) Then
                File.Delete(Mypath)
            Else
                Return False
            End If
            Return True
        Catch Ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' A missing file and a parse error both return Nothing, and neither is logged.
    ''' </summary>
    Public Function LoadReportDataFromDisk(mypath As String) As ReportData
        Dim xmlserializer As New XmlSerializer(GetType(ReportData))
        Dim mydata As ReportData
        Try
            If File.Exists(mypath) Then
                Using streamWriter As New FileStream(mypath, FileMode.Open, FileAccess.ReadWrite)
                    mydata = xmlserializer.Deserialize(streamWriter)
                    Return mydata
                End Using
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            mydata = Nothing
            xmlserializer = Nothing
        End Try
    End Function

    ''' <summary>
    ''' The database type selects the file: MSsql reads mssqlreports.xml and MySql reads
    ''' mysqlreports.xml. For any other type the new, empty collection is returned unchanged.
    ''' </summary>
    Public Function Loadreports() As ReportDataCollection
        Dim MyReportDataCollection As New ReportDataCollection
        Try
            Dim mypath As String
            If ServerConfiguration.DSN_DatabaseType = DatabaseType.MSsql Then
                mypath = AppPath & "/mssqlreports.xml"
                ' LoadReportsFromDisk returns Nothing on failure, so the IsNothing check below
                ' passes that on to the caller.
                MyReportDataCollection = LoadReportsFromDisk(mypath)
            ElseIf ServerConfiguration.DSN_DatabaseType = DatabaseType.MySql Then
                mypath = AppPath & "/mysqlreports.xml"
                MyReportDataCollection = LoadReportsFromDisk(mypath)
            End If
            If Not IsNothing(MyReportDataCollection) Then
                Return MyReportDataCollection
            Else
                Return Nothing
            End If
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("Loadreports", ex.Message)
            Return Nothing
        Finally
            MyReportDataCollection = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Logs failures both through ServerDBlog and through DebugError, then returns Nothing. The
    ''' caller must check for Nothing before use.
    ''' </summary>
    Public Function LoadReportsFromDisk(ByRef mypath As String) As ReportDataCollection
        Dim xmlserializer As New XmlSerializer(GetType(ReportDataCollection))
        Dim mychartcollection As ReportDataCollection
        Try
            Using stream_reader As New FileStream(mypath, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                Using ReaderXML As New XmlTextReader(stream_reader)
                    ReaderXML.XmlResolver = Nothing
                    mychartcollection = CType(xmlserializer.Deserialize(ReaderXML), ReportDataCollection)
                End Using
            End Using
            Return mychartcollection
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("mdChartCache.LoadReportsFromDisk", ex.Message.ToString)
            RaiseEvent DebugError("mdChartCache.LoadReportsFromDisk ", ex.Message.ToString)
            Return Nothing
        Finally
            mychartcollection = Nothing
            xmlserializer = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Unlike LoadReportsFromDisk, this reads the stream directly without an XmlTextReader, and
    ''' failures are logged only through DebugError.
    ''' </summary>
    Public Function LoadReportsDataCollectionHeader(ByRef mypath As String) As ReportDataCollectionHeader
        Dim xmlserializer As New XmlSerializer(GetType(ReportDataCollectionHeader))
        Dim mychartcollectionHeader As ReportDataCollectionHeader
        Try
            Using stream_reader As New FileStream(mypath, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                mychartcollectionHeader = CType(xmlserializer.Deserialize(stream_reader), ReportDataCollectionHeader)
                Return mychartcollectionHeader
            End Using
        Catch ex As Exception
            RaiseEvent DebugError("mdChartCache LoadReportsDataCollectionHeader ", ex.Message)
            Return Nothing
        Finally
            mychartcollectionHeader = Nothing
            xmlserializer = Nothing
        End Try
    End Function

End Module
