' Manages the chart caches, report collections, monitor definition files, statistics resets,
' device records and SNMP interface lookups behind the ISyslogServerManager interface. Chart cache
' configurations live in ChartCacheConfList, and their timers live in ChartCacheTimerList under
' the same cache ID. Each add, update or remove writes the whole configuration list back to
' cachelist.xml. Any file name a caller supplies must first pass IsPlainFileName or
' IsInMonitorDefinitionFolder before it is joined to a folder. Most methods catch exceptions and
' report them as Nothing or False instead of raising them to the caller.
Imports System.ServiceModel
Imports System.IO
Imports System.Security.Cryptography
Imports System.DirectoryServices
Imports System.Net
Imports PelbeVel
Imports FGServerCommGeneral
Imports FGReport
Imports System.Xml.Serialization
Imports System.Runtime.Remoting.Services
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp

Partial Friend Class CustomerManager
    Inherits MarshalByRefObject
    Implements ISyslogServerManager

    ''' <summary>
    ''' Accepts only a bare file name, so that joining it to a folder cannot leave that folder. Null
    ''' or empty input fails. Any character in Path.GetInvalidFileNameChars fails, which covers the
    ''' directory separators on Windows, and "." and ".." fail explicitly. For example, "abc.rpch"
    ''' passes, "..\abc" fails on the separator, and ".." fails on the last check.
    ''' </summary>
    Private Shared Function IsPlainFileName(ByVal name As String) As Boolean
        If String.IsNullOrEmpty(name) Then Return False
        If name.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then Return False
        Return name <> "." AndAlso name <> ".."
    End Function

    ''' <summary>
    ''' Resolves both paths with GetFullPath, so ".." segments are collapsed before the prefix test.
    ''' The "/" appended to the root makes it end in a separator, so a sibling folder does not
    ''' match: with root C:\Defs\, the path C:\Defs2\a.mdef fails. The length test rejects the
    ''' folder itself, and the comparison ignores case.
    ''' </summary>
    Private Function IsInMonitorDefinitionFolder(ByVal fileName As String) As Boolean
        If String.IsNullOrEmpty(fileName) Then Return False
        Dim root As String = Path.GetFullPath(mdConfig.ServerConfiguration.DefMonitorDefinitionFolder & "/")
        Dim fullName As String = Path.GetFullPath(fileName)
        Return fullName.Length > root.Length AndAlso fullName.StartsWith(root, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function checkChartCacheId(ByVal ChartCacheID As String) As Boolean
        Try


        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Returns the new cache ID on success and Nothing on failure. The configuration is added to
    ''' the list before its timer is built, so both collections end up keyed by the same ID that the
    ''' remove and update methods look up later.
    ''' </summary>
    Public Function AddDashboardObjectToCacheList(ByVal DashboardObject As PelbeVel.ChartCacheConf) As String Implements ISyslogServerManager.AddDashboardObjectToCacheList
        Try
            Dim newCache As New ChartCacheTimerClass

            ' Any ID the caller set on the object is overwritten with a freshly generated one.
            DashboardObject.ChartCacheID = getCacheGuid.ToString

            ChartCacheConfList.Add(DashboardObject)

            If newCache.InitChartCacheTimer(DashboardObject, Nothing) = True Then
                ' The timer is stored only after InitChartCacheTimer succeeds, and it is then
                ' enabled and started under the same key.
                ChartCacheTimerList.Add(DashboardObject.ChartCacheID, newCache)
                ChartCacheTimerList(DashboardObject.ChartCacheID).enabled = True
                ChartCacheTimerList(DashboardObject.ChartCacheID).starttimer()
                ' Writes the whole list to disk, not just the new entry, so the file mirrors
                ' ChartCacheConfList after the add.
                SaveChartCacheSettingsToDisk(AppPath & "\cachelist.xml", ChartCacheConfList)
                Return DashboardObject.ChartCacheID
            Else
                ChartCacheConfList.Remove(DashboardObject.ChartCacheID)
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Both branches perform the same teardown, and both need the ID to be present in
    ''' ChartCacheConfList. Membership in ChartCacheList, the set of IDs already caching, does not
    ''' change the outcome.
    ''' </summary>
    Public Function RemoveDashboardObjectFromCacheList(ByVal DashboardID As String) As Boolean Implements ISyslogServerManager.RemoveDashboardObjectFromCacheList
        Try


            If ChartCacheList.Contains(DashboardID) Then
                If ChartCacheConfList.Contains(DashboardID) Then
                    ' The timer is stopped while it can still be reached through
                    ' ChartCacheTimerList, before its entry is removed two lines later.
                    ChartCacheTimerList(DashboardID).stoptimer()
                    ChartCacheList.Remove(DashboardID)
                    ChartCacheTimerList.Remove(DashboardID)
                    ChartCacheConfList.Remove(DashboardID)

                    SaveChartCacheSettingsToDisk(AppPath & "\cachelist.xml", ChartCacheConfList)
                    Return True
                End If
            Else
                'In this option we arent caching yet, but the object is visible in the dashboard. We dont want a cach build now, so when we close the dash , we should not build a chache.

                If ChartCacheConfList.Contains(DashboardID) Then
                    ChartCacheTimerList(DashboardID).stoptimer()
                    ChartCacheList.Remove(DashboardID)
                    ChartCacheTimerList.Remove(DashboardID)
                    ChartCacheConfList.Remove(DashboardID)

                    SaveChartCacheSettingsToDisk(AppPath & "\cachelist.xml", ChartCacheConfList)
                    Return True
                End If
            End If

            ' Reached when ChartCacheConfList does not hold the ID, whichever branch was taken.
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Replaces an existing configuration through Save and persists the list. An unknown ID returns
    ''' False. A Nothing argument skips both branches, so the function ends with its default False.
    ''' </summary>
    Public Function UpdateChartCacheConfOnServer(ByVal DashboardConf As ChartCacheConf) As Boolean Implements ISyslogServerManager.UpdateChartCacheConfOnServer
        Try

            If Not IsNothing(DashboardConf) Then
                If ChartCacheConfList.Contains(DashboardConf.ChartCacheID) Then

                    ChartCacheConfList.Save(DashboardConf)

                    SaveChartCacheSettingsToDisk(AppPath & "\cachelist.xml", ChartCacheConfList)
                    Return True

                Else
                    Return False
                End If
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns ChartCacheConfList as the server holds it. Nothing comes back only when an exception
    ''' occurs.
    ''' </summary>
    Public Function getChartCacheConfListFromServer() As PelbeVel.ChartCacheConfCollection Implements ISyslogServerManager.getChartCacheConfListFromServer
        Try

            Return ChartCacheConfList
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' An unknown ID and an exception both yield Nothing, so callers cannot tell the two apart.
    ''' </summary>
    Public Function getChartCacheConfFromServer(ByVal DashboardCacheID As String) As PelbeVel.ChartCacheConf Implements ISyslogServerManager.getChartCacheConfFromServer
        Try

            If ChartCacheConfList.Contains(DashboardCacheID) Then
                Return ChartCacheConfList.Item(DashboardCacheID)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function getChartCacheData(ByVal ReportToken As String) As ReportData Implements ISyslogServerManager.getChartCacheData
        Try

            ' The existence check runs first, so an uncached token gives Nothing without calling
            ' GetChartFromCache.
            If CheckChartExistInCache(ReportToken) Then
                Return GetChartFromCache(ReportToken)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function getChartQyeryTime(ByVal Reporttoken As String) As Long Implements ISyslogServerManager.getChartQyeryTime
        Try
            Return GetChartLastQueryTimeFromCache(Reporttoken)
        Catch ex As Exception
            ' A failure is reported as 0.
            Return 0
        End Try
    End Function
    Public Function getChartCacheListFromServer() As ArrayList Implements ISyslogServerManager.getChartCacheListFromServer
        Try

            Return getChartCacheList()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' If SetChartCacheListData throws, the empty Catch falls through and the function returns its
    ''' default False.
    ''' </summary>
    Public Function setChartCacheListdataOnServer(ByVal data As PelbeVel.ChartCacheListData) As Boolean Implements ISyslogServerManager.setChartCacheListdataOnServer
        Try
            Return SetChartCacheListData(data)
        Catch ex As Exception
        End Try
    End Function
    Public Function getchartCacheListDataFromServer(ByVal charttoken As String) As PelbeVel.ChartCacheListData Implements ISyslogServerManager.getchartCacheListDataFromServer
        Try

            Return getChartCacheListData(charttoken)

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The first Loadreports result is used only for the null check, and the collection returned
    ''' comes from a second Loadreports call. An empty result and an exception are both logged
    ''' through ServerDBlog before Nothing is returned.
    ''' </summary>
    Public Function OpenReportDataCollection() As PelbeVel.ReportDataCollection Implements PelbeVel.ISyslogServerManager.OpenReportDataCollection
        Try
            Dim newobject As New PelbeVel.ReportDataCollection

            newobject = Loadreports()
            If Not IsNothing(newobject) Then
                Return Loadreports()
            Else
                ServerDBlog.SendErrorMessage("OpenReportDataCollection", "No Reports returned")
                Return Nothing
            End If
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("OpenReportDataCollection", ex.Message)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Loads the named collection from a file under AppPath once the name is confirmed to be a bare
    ''' file name. The MsSql and MySql branches do the same thing, and any other database type
    ''' returns Nothing.
    ''' </summary>
    Public Function OpenReportDataCollection(ByVal ReportCollectionName As String) As PelbeVel.ReportDataCollection Implements PelbeVel.ISyslogServerManager.OpenReportDataCollection
        Try
            Dim ReturnData As ReportDataCollection

            If Not IsPlainFileName(ReportCollectionName) Then
                Return Nothing
            End If

            If mdConfig.ServerConfiguration.DSN_DatabaseType = DatabaseType.MsSql Then

                ReturnData = LoadReportsFromDisk(AppPath & "/" & ReportCollectionName)

                Return ReturnData

            ElseIf mdConfig.ServerConfiguration.DSN_DatabaseType = DatabaseType.MySql Then

                ReturnData = LoadReportsFromDisk(AppPath & "/" & ReportCollectionName)

                Return ReturnData
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Follows the same steps as the named OpenReportDataCollection, but reads only the collection
    ''' header. An invalid name, an unsupported database type or an exception all give Nothing.
    ''' </summary>
    Public Function OpenReportDataCollectionHeader(ByVal ReportCollectionName As String) As PelbeVel.ReportDataCollectionHeader Implements PelbeVel.ISyslogServerManager.OpenReportDataCollectionHeader
        Try
            Dim ReturnData As ReportDataCollectionHeader

            If Not IsPlainFileName(ReportCollectionName) Then
                Return Nothing
            End If

            If mdConfig.ServerConfiguration.DSN_DatabaseType = DatabaseType.MsSql Then

                ReturnData = LoadReportsDataCollectionHeader(AppPath & "/" & ReportCollectionName)

                Return ReturnData

            ElseIf mdConfig.ServerConfiguration.DSN_DatabaseType = DatabaseType.MySql Then

                ReturnData = LoadReportsDataCollectionHeader(AppPath & "/" & ReportCollectionName)

                Return ReturnData
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' reports.xml must be saved first, and only then is the database-specific copy written. The
    ''' return value depends on reports.xml alone, because the result of the second save is ignored.
    ''' An exception falls through the empty Catch and returns the default False.
    ''' </summary>
    Public Function SaveReportDataCollection(ByVal data As PelbeVel.ReportDataCollection) As Boolean Implements PelbeVel.ISyslogServerManager.SaveReportDataCollection
        Try
            If SaveReportsToDisk(AppPath & "/reports.xml", data) Then
                If mdConfig.ServerConfiguration.DSN_DatabaseType = DatabaseType.MsSql Then
                    SaveReportsToDisk(AppPath & "/mssqlreports.xml", data)
                ElseIf mdConfig.ServerConfiguration.DSN_DatabaseType = DatabaseType.MySql Then
                    SaveReportsToDisk(AppPath & "/mysqlreports.xml", data)
                End If
                Return True
            Else
                Return False
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Succeeds only if the header file &lt;ReportToken&gt;.rpch is written and the database record
    ''' is created, in that order. The token becomes part of the file name, so it is validated
    ''' first. Any other database type, or an exception such as a Nothing argument, ends with the
    ''' default False.
    ''' </summary>
    Public Function SaveReportDataCollectionHeader(ByVal data As PelbeVel.ReportDataCollectionHeader) As Boolean Implements PelbeVel.ISyslogServerManager.SaveReportDataCollectionHeader
        Try
            If Not IsPlainFileName(data.ReportToken) Then
                Return False
            End If

            If mdConfig.ServerConfiguration.DSN_DatabaseType = DatabaseType.MsSql Then

                If SaveReportCollectionHeaderToDisk(AppPath & "/" & data.ReportToken & ".rpch", data) Then
                    If ServerDBlog.CreateReportCollectionHeaderFileRecord(data.ReportToken, data.ReportCollectionName, data.ReportCollectionDescription, True) = True Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If

            ElseIf mdConfig.ServerConfiguration.DSN_DatabaseType = DatabaseType.MySql Then

                If SaveReportCollectionHeaderToDisk(AppPath & "/" & data.ReportToken & ".rpch", data) Then
                    If ServerDBlog.CreateReportCollectionHeaderFileRecord(data.ReportToken, data.ReportCollectionName, data.ReportCollectionDescription, True) = True Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If


            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Writes &lt;DefId&gt;.mdef into the monitor definition folder and reduces the returned event
    ''' to a Boolean. A Nothing event counts as failure.
    ''' </summary>
    Public Function SaveMonitorDefinitionCollectionHeader(ByVal DefId As String, ByVal MonList As PelbeVel.MonitorDefinitionCollectionHeader) As Boolean Implements PelbeVel.ISyslogServerManager.SaveMonitorDefinitionCollectionHeader
        Try

            Dim fl As PelbeVel.RemoteFileReturnEvent

            If Not IsPlainFileName(DefId) Then
                Return False
            End If

            fl = SaveMonitorDefinitionCollectionHeaderToDisk(mdConfig.ServerConfiguration.DefMonitorDefinitionFolder & "/" & DefId & ".mdef", MonList)
            If IsNothing(fl) Then
                Return False
            End If
            If fl.Status Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Uses the header's TemplateID as the file name and returns the save event itself. An invalid
    ''' ID or an exception gives Nothing.
    ''' </summary>
    Public Function SaveMonitorDefinitionCollectionHeader(MonList As MonitorDefinitionCollectionHeader) As RemoteFileReturnEvent Implements ISyslogServerManager.SaveMonitorDefinitionCollectionHeader
        Try
            If IsPlainFileName(MonList.TemplateID) Then
                Return SaveMonitorDefinitionCollectionHeaderToDisk(mdConfig.ServerConfiguration.DefMonitorDefinitionFolder & "/" & MonList.TemplateID & ".mdef", MonList)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Accepts either a bare file name or a full path that resolves inside the monitor definition
    ''' folder. For example, "a.mdef" passes the first test, and C:\Defs\a.mdef passes the second
    ''' when C:\Defs is that folder. The name is passed on unchanged to
    ''' DeleteMonitorDefinitionCollectionHeaderFromDisk.
    ''' </summary>
    Public Function DeleteMonitorDefinitionCollectionHeader(ByVal DefFilename As String) As PelbeVel.RemoteFileReturnEvent Implements PelbeVel.ISyslogServerManager.DeleteMonitorDefinitionCollectionHeader
        Dim ReturnDef As New RemoteFileReturnEvent
        Try

            If Not (IsPlainFileName(DefFilename) OrElse IsInMonitorDefinitionFolder(DefFilename)) Then
                Return Nothing
            End If

            ReturnDef = DeleteMonitorDefinitionCollectionHeaderFromDisk(DefFilename)
            If Not IsNothing(ReturnDef) Then
                Return ReturnDef
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        Finally
            ' The Return expression is evaluated before Finally runs, so clearing the local
            ' variable here does not change the object the caller receives.
            ReturnDef = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Unlike the delete method, this one needs a path that resolves inside the monitor definition
    ''' folder. A bare name is resolved against the current directory by GetFullPath. A missing
    ''' file, a rejected path and a deserialisation error all return Status False with the same
    ''' "File does not exist" text.
    ''' </summary>
    Public Function OpenMonitorDefinitionCollectionHeader(ByVal Filename As String) As PelbeVel.RemoteFileReturnEvent Implements PelbeVel.ISyslogServerManager.OpenMonitorDefinitionCollectionHeader
        Dim ReturnDef As New RemoteFileReturnEvent
        Try
            Dim MonListHeader As MonitorDefinitionCollectionHeader

            If IsInMonitorDefinitionFolder(Filename) AndAlso System.IO.File.Exists(Filename) Then
                Dim SerializerObj As New XmlSerializer(GetType(MonitorDefinitionCollectionHeader))

                ' FileMode.Open throws if the file disappears after the Exists check, and the
                ' Catch below turns that into the failure event. Using closes the stream even when
                ' Deserialize throws.
                Using ReadFileStream As New IO.FileStream(Filename, FileMode.Open)

                    MonListHeader = CType(SerializerObj.Deserialize(ReadFileStream), MonitorDefinitionCollectionHeader)

                    ReturnDef.Status = True
                    ReturnDef.StatusText = "File found"
                    ReturnDef.RemoteDataPresent = True
                    ReturnDef.RemoteData = MonListHeader


                End Using
                Return ReturnDef

            Else
                ReturnDef.Status = False
                ReturnDef.StatusText = "File does not exist"
                ReturnDef.RemoteDataPresent = False

                Return ReturnDef
            End If
        Catch ex As Exception

            ReturnDef.Status = False
            ReturnDef.StatusText = "File does not exist"
            ReturnDef.RemoteDataPresent = False

            Return ReturnDef
        Finally
            ' As in the delete method, this runs after the return value is fixed, so the caller
            ' still gets the populated event.
            ReturnDef = Nothing
        End Try
    End Function

    ''' <summary>
    ''' The database record is deleted first, and the .rpch file is removed only if that succeeds.
    ''' When the record deletion returns False, the If is skipped and the function returns its
    ''' default False.
    ''' </summary>
    Public Function DeleteReportCollectionHeaderFile(ByVal reportid As String) As Boolean Implements PelbeVel.ISyslogServerManager.DeleteReportCollectionHeaderFile
        Try

            If Not IsPlainFileName(Trim(reportid)) Then
                Return False
            End If

            If ServerDBlog.DeleteReportCollectionHeaderFileRecord(reportid) Then
                If DeleteReportCollectionHeaderFileFromDisk(AppPath & "\" & Trim(reportid) & ".rpch") = True Then
                    Return True
                Else
                    Return False
                End If
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Clears the global statistics and the server-wide syslog and byte counters, then asks each
    ''' host object to clear its own statistics. Any exception ends the loop at that host and is
    ''' discarded, so hosts later in the enumeration are left untouched.
    ''' </summary>
    Public Sub ClearAllStatistics() Implements ISyslogServerManager.ClearAllStatistics
        Try
            Dim devObj As Object

            Dim de As DictionaryEntry = New DictionaryEntry()

            mStatistics.ClearAllStatistics()

            AsyncSyslogServer.TotalSyslogCounts = 0
            AsyncSyslogServer.TotalByteCounts = 0

            Dim hostEnumerator As IDictionaryEnumerator = mHostObject.GetEnumerator
            While hostEnumerator.MoveNext

                devObj = hostEnumerator.Current
                If devObj Is Nothing Then
                    ' A Nothing item is replaced by an empty entry, whose Value is Nothing.
                    de = New DictionaryEntry
                Else
                    de = CType(devObj, DictionaryEntry)
                End If

                ' The late-bound call looks the host up again by the ipaddress of the entry's
                ' value rather than by the enumerator key, and then calls clearallstatistics on
                ' it.
                mHostObject.Item(de.Value.ipaddress).clearallstatistics()


            End While

        Catch ex As Exception
        End Try
    End Sub
    Public Function getDatabaseServerVersion() As String Implements ISyslogServerManager.getDatabaseServerVersion
        Try
            Return ServerDBlog.getDatabaseServerVersion
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The call is refused only when deviceid is empty while ipaddress is not; every other
    ''' combination reaches CreateDevice. The device is created with hostname and fixed starting
    ''' values: 0, DeviceState.Present, 0 and an empty string. An exception returns the default
    ''' False.
    ''' </summary>
    Public Function CreateNewDeviceinDB(ByVal deviceid As String, ByVal ipaddress As String, ByVal hostname As String, ByVal description As String, ByVal location As String) As Boolean Implements ISyslogServerManager.CreateNewDeviceinDB
        Try

            If deviceid = "" And ipaddress <> "" Then
                Return False
            End If

            ServerDBlog.CreateDevice(deviceid, ipaddress, hostname, 0, PelbeVel.DeviceState.Present, 0, "")
            Return True
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Looks the device up by the given key and starts discovery with a Nothing argument. Any
    ''' exception, including a failed late-bound call, falls through and returns the default False.
    ''' </summary>
    Public Function SNMPDiscovery(ByVal Device As String) As Boolean Implements ISyslogServerManager.SNMPDiscovery
        Try
            mHostObject.Item(Device).snmpdiscovery(Nothing)
            Return True
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Converts the first table of the SNMP interface DataSet into SNMP_Interface objects, reading
    ''' columns by position. Column 4 is never read. A DBNull numeric column leaves that property at
    ''' its default, while a DBNull text column becomes "". A null result or null Data gives an
    ''' empty list rather than Nothing.
    ''' </summary>
    Public Function SNMPGetAllInterfacesByDeviceAsList(ByVal Device As String) As List(Of PelbeVel.SNMP_Interface) Implements ISyslogServerManager.SNMPGetAllInterfacesByDeviceAsList
        Dim returnobject As New List(Of PelbeVel.SNMP_Interface)
        Dim interfaceData As PelbeVel.DataSetData
        Dim ds As DataSet
        Try

            interfaceData = SNMPGetAllInterfaces(Device)
            If Not IsNothing(interfaceData) Then
                If Not IsNothing(interfaceData.Data) Then
                    ds = interfaceData.Data
                    ' Only Tables(0) is read, so the DataSet must hold at least one table, or an
                    ' exception is thrown to the caller.
                    For Each r As DataRow In ds.Tables(0).Rows

                        Dim newobject As New PelbeVel.SNMP_Interface
                        With newobject

                            If Not IsDBNull(r(0)) Then
                                ' The assignment relies on implicit late-bound conversion, so a
                                ' value that cannot convert throws.
                                .IfIndex = r(0)
                            End If
                            If Not IsDBNull(r(1)) Then
                                .IfDescr = r(1).ToString
                            Else
                                .IfDescr = ""
                            End If
                            If Not IsDBNull(r(2)) Then
                                .NodeIfName = r(2).ToString
                            Else
                                .NodeIfName = ""
                            End If
                            If Not IsDBNull(r(3)) Then
                                .NodeIfAlias = r(3).ToString
                            Else
                                .NodeIfAlias = ""
                            End If
                            If Not IsDBNull(r(5)) Then
                                .IfType = r(5)
                            End If
                            If Not IsDBNull(r(6)) Then
                                .IfMTU = r(6)
                            End If
                            If Not IsDBNull(r(7)) Then
                                .IfSpeed = r(7)
                            End If
                            If Not IsDBNull(r(8)) Then
                                .IfPhysAddress = r(8).ToString
                            Else
                                .IfPhysAddress = ""
                            End If

                            If Not IsDBNull(r(9)) Then
                                .IfAdminStatus = r(9)
                            End If
                            If Not IsDBNull(r(10)) Then
                                .IfOperStatus = r(10)
                            End If
                            If Not IsDBNull(r(11)) Then
                                .IfLastChange = r(11).ToString
                            Else
                                .IfLastChange = ""
                            End If

                            If Not IsDBNull(r(12)) Then
                                .Severity = r(12)
                            End If

                            If Not IsDBNull(r(13)) Then
                                .StatusText = r(13).ToString
                            Else
                                .StatusText = ""
                            End If


                            If Not IsDBNull(r(14)) Then
                                .InterfaceType = r(14)
                            End If

                            If Not IsDBNull(r(15)) Then
                                ' Any nonzero value means collect statistics: 1 gives True and 0
                                ' gives False. A value that cannot be converted by CInt throws.
                                .CollectStats = CInt(r(15)) <> 0
                            End If

                        End With

                        returnobject.Add(newobject)
                    Next
                End If
            End If


            Return returnobject

        Catch ex As Exception
            ' A bad value in any row raises the error to the caller instead of returning the
            ' interfaces converted so far.
            Throw
        Finally
            ' Clears the locals on every path, including after the rethrow, without affecting the
            ' list already returned.
            ds = Nothing
            interfaceData = Nothing

        End Try

    End Function

End Class
