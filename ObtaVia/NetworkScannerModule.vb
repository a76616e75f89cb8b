' Starts background network discovery scans, keeps the running scanners in the shared
' NetworkScannerList, and stores scan results and discovery settings as XML files in
' ServerConfiguration.DefNetworkScanFolder. NetworkScannerStartScan registers a scanner and runs
' its Scan on a separate task. When the scanner raises FinishedScan, NetworkScanFinished fills in
' MAC vendors, writes a timestamped networkscan_ file, drops the scanner from the list and stamps
' LatestScanTime in the matching discoversetting_ file. Because scans run on their own tasks,
' every read or change of NetworkScannerList here happens under SyncLock on the list itself. Paths
' built from a scan ID or a caller-supplied filename pass through IsInNetworkScanFolder before
' most reads, writes and deletes.
Imports PelbeVel
Imports FGSchedule
Imports System.IO
Imports System.Xml.Serialization
Imports FGServerCommGeneral

Module NetworkScannerModule
    ''' <summary>
    ''' Returns as soon as the scan is queued, so Status True means "started", not "finished". The
    ''' handler is attached and the scanner listed before Task.Run, so FinishedScan cannot fire
    ''' unobserved and checkIfNetworkscanActive reports the scan as active straight away.
    ''' </summary>
    Public Function NetworkScannerStartScan(ByVal ScanSettings As DiscoverySettings) As ActionResult
        Dim result As New ActionResult
        Try
            Dim NS As New netScannerClass
            NS.ScanSettings = ScanSettings
            AddHandler NS.FinishedScan, AddressOf NetworkScanFinished
            SyncLock NetworkScannerList
                NetworkScannerList.Add(NS)
            End SyncLock
            ' The task is not awaited. Completion is signalled only through the FinishedScan
            ' handler.
            Dim tScan As Task = Task.Run(Sub() NS.Scan())
            result.Status = True
            result.StatusText = "Network Scan Started"
            Return result
        Catch ex As Exception
            result.Status = False
            result.StatusText = "Error in NetworkScannerStartScan " & ex.Message.ToString
            Return result
        End Try
    End Function
    ''' <summary>
    ''' Called by the scanner when it finishes. The vendor lookup runs only for active devices that
    ''' have a MAC address. A lookup that returns an empty list gives "Unknown Vendor", while a
    ''' lookup that returns Nothing leaves MacVendor unchanged.
    ''' </summary>
    Private Sub NetworkScanFinished(DeviceList As DiscoveredDevicesCollection)
        Try
            If IsNothing(DeviceList) = False Then
                For Each device As DiscoveredDevice In DeviceList.Discoveries
                    If device.Active = True Then
                        If String.IsNullOrEmpty(device.MacAddress) = False Then
                            ' Only the first match from the prefix lookup is used.
                            Dim MacVendorList = dbLite_Services.findMacVendorByMacPrefix(device.MacAddress)
                            If IsNothing(MacVendorList) = False Then
                                If MacVendorList.Count > 0 Then
                                    device.MacVendor = MacVendorList(0).MacVendor.ToString
                                Else
                                    device.MacVendor = "Unknown Vendor"
                                End If
                            End If

                        End If
                    End If


                Next
            End If

            ' The result file is written before the scanner leaves the list. A caller that sees
            ' checkIfNetworkscanActive turn FALSE can then already load the newest networkscan_
            ' file.
            saveNetworkScannerDeviceCollection(DeviceList)
            removeNetworkScannerFromList(DeviceList.ScanID)
            UpdateScanTime(DeviceList.ScanID)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Reloads discoversetting_&lt;ID&gt;.xml, sets LatestScanTime to local time and writes it
    ''' back. If no settings file exists, saveNetworkDiscoverySettings gets Nothing and returns a
    ''' failure status, which is ignored here.
    ''' </summary>
    Public Sub UpdateScanTime(ByVal NetworkScanID As String)
        Try
            Dim DiscoverySetting = loadDiscoverySettingsFromdiskByNetworkScanID(NetworkScanID)
            If IsNothing(DiscoverySetting) = False Then
                DiscoverySetting.LatestScanTime = DateTime.Now
            End If
            saveNetworkDiscoverySettings(DiscoverySetting)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Builds a fresh info object per running scanner while holding the lock, so the list cannot
    ''' change mid-iteration. Each scanner is expected to have a DeviceCollection. Any exception
    ''' returns whatever was collected so far.
    ''' </summary>
    Public Function getNetworkScannerList() As List(Of ScannerDeviceCollectionInfo)
        Dim list As New List(Of ScannerDeviceCollectionInfo)
        Try
            SyncLock NetworkScannerList
                For Each scanner In NetworkScannerList
                    Dim NewCollectInfo As New ScannerDeviceCollectionInfo
                    NewCollectInfo.ScanGUID = scanner.ScanGUID
                    NewCollectInfo.DiscoveredDevices = scanner.DeviceCollection.DiscoveredDevices
                    NewCollectInfo.NotDiscoveredDevices = scanner.DeviceCollection.NotDiscoveredetDevices
                    NewCollectInfo.DiscoverTimeTicks = scanner.DeviceCollection.DiscoveryTimeTicks
                    list.Add(NewCollectInfo)
                Next
            End SyncLock
            Return list
        Catch ex As Exception
            Return list
        End Try

    End Function
    ''' <summary>
    ''' The answer is in StatusText ("TRUE"/"FALSE"), and Status stays True for both. Status is
    ''' False only when an exception occurs, e.g. SingleOrDefault finding two scanners with the same
    ''' GUID.
    ''' </summary>
    Public Function checkIfNetworkscanActive(ByVal NetworkScanID As String) As ActionResult
        Dim result As New ActionResult
        Try
            Dim ActiveScan As netScannerClass
            SyncLock NetworkScannerList
                ActiveScan = NetworkScannerList.Where(Function(n) n.ScanGUID = NetworkScanID).SingleOrDefault
            End SyncLock

            If IsNothing(ActiveScan) = False Then
                result.Status = True
                result.StatusText = "TRUE"
                Return result
            Else

                result.Status = True
                result.StatusText = "FALSE"
                Return result
            End If
        Catch ex As Exception
            result.Status = False
            result.StatusText = "error in checkIfNetworkscanActive " & ex.Message.ToString
            Return result
        End Try
    End Function
    Public Sub saveNetworkScannerDeviceCollection(ByVal Devices As DiscoveredDevicesCollection)
        Try
            If IsNothing(Devices) = False Then
                If String.IsNullOrEmpty(Devices.ScanID) = False Then
                    ' Produces networkscan_<ScanID>_ddMMyyyy_HHmmss.xml. For example, ScanID "abc"
                    ' saved at 14:03:09 ends in "_140309.xml". Two saves of one scan within the
                    ' same second target the same name.
                    Dim strPath As String = ServerConfiguration.DefNetworkScanFolder & "\networkscan_" & Devices.ScanID & "_" & DateTime.Now.ToString("ddMMyyyy_HHmmss") & ".xml"
                    If IsInNetworkScanFolder(strPath) Then
                        SaveDeviceCollection(strPath, Devices)
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Loads every file whose name starts with "discoversetting_" (case-sensitive). Files that fail
    ''' to deserialize come back as Nothing and are skipped. A missing folder yields an empty list.
    ''' </summary>
    Public Function getAllNetworkScannerSettingsByList() As List(Of DiscoverySettings)
        Dim CollectionList As New List(Of DiscoverySettings)
        Try
            If Directory.Exists(ServerConfiguration.DefNetworkScanFolder) Then
                For Each str As String In System.IO.Directory.EnumerateFiles(ServerConfiguration.DefNetworkScanFolder)
                    Dim FileName As String = System.IO.Path.GetFileName(str)
                    If FileName.StartsWith("discoversetting_") Then
                        Dim DiscoverySetting = loadDiscoverySettingsFromdiskByPath(str)
                        If IsNothing(DiscoverySetting) = False Then
                            CollectionList.Add(DiscoverySetting)
                        End If
                    End If

                Next
            End If
            Return CollectionList
        Catch ex As Exception
            Return CollectionList
        End Try

    End Function
    ''' <summary>
    ''' Returns the settings a running scanner was started with. It returns Nothing when no scanner
    ''' has that GUID or when more than one does, because SingleOrDefault throws and the catch
    ''' handles it.
    ''' </summary>
    Public Function getNetworkScannerSettingsFromNetScanner(ByVal NetworkScanGUID As String) As DiscoverySettings
        Try
            SyncLock NetworkScannerList
                Return NetworkScannerList.Where(Function(d) d.ScanGUID = NetworkScanGUID).Select(Function(d) d.ScanSettings).SingleOrDefault
            End SyncLock
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' RemoveAll removes every scanner with this GUID. Status is False only when none matched.
    ''' </summary>
    Public Function removeNetworkScannerFromList(ByVal ScanGUID As String) As ActionResult
        Dim result As New ActionResult
        Try
            Dim count As Integer
            SyncLock NetworkScannerList
                count = NetworkScannerList.RemoveAll(Function(x) x.ScanGUID = ScanGUID)
            End SyncLock
            If count > 0 Then
                result.Status = True
                result.StatusText = "Removed NetworkScanner from List"
            Else
                result.Status = False
                result.StatusText = "Cant find the Networkscanner to be removed"
            End If
            Return result
        Catch ex As Exception
            result.Status = False
            result.StatusText = "Error in remoteNetworkScannerFromList " & ex.Message.ToString
            Return result
        End Try
    End Function
    ''' <summary>
    ''' Picks the matching networkscan_ file with the most recent last-access time. It returns
    ''' Nothing when the folder is missing, nothing matches, or anything throws, since the function
    ''' then ends without a Return.
    ''' </summary>
    Public Function getLatestNetworkScanFromPathByID(ByVal NetworkScanID As String) As DiscoveredDevicesCollection
        Try
            If System.IO.Directory.Exists(ServerConfiguration.DefNetworkScanFolder) Then
                Dim files As String() = System.IO.Directory.GetFiles(ServerConfiguration.DefNetworkScanFolder, "networkscan_" & NetworkScanID & "*")


                Dim FileList = files.ToArray.Select(Function(f) f).ToList
                Dim LastestFile = FileList.OrderByDescending(Function(x) System.IO.File.GetLastAccessTime(x)).FirstOrDefault
                If String.IsNullOrEmpty(LastestFile) = False Then
                    Return loadDiscoveryDevicesCollectionFromdiskByPath(LastestFile)
                End If
            End If
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' An empty ID returns early because the pattern would become "networkscan_*" and match every
    ''' scan file. Results are ordered by most recent last-access time.
    ''' </summary>
    Public Function getAllNetworkScanFromPathByID(ByVal NetworkScanID As String) As List(Of ScannerNetworkScanInfo)
        Dim FileList As New List(Of ScannerNetworkScanInfo)
        Try
            If String.IsNullOrEmpty(NetworkScanID) = True Then
                Return FileList
            End If
            If System.IO.Directory.Exists(ServerConfiguration.DefNetworkScanFolder) Then
                Dim files As String() = System.IO.Directory.GetFiles(ServerConfiguration.DefNetworkScanFolder, "networkscan_" & NetworkScanID & "*")
                Dim SortList = files.ToArray.Select(Function(f) f).ToList
                files = SortList.OrderByDescending(Function(x) System.IO.File.GetLastAccessTime(x)).ToArray
                For Each strFile In files
                    If String.IsNullOrEmpty(strFile) = False Then
                        Dim ScanInfo As New ScannerNetworkScanInfo
                        ScanInfo.Filename = System.IO.Path.GetFileName(strFile)
                        Dim FileDate = File.GetCreationTime(strFile)
                        Dim Networkscan = loadDiscoveryDevicesCollectionFromdiskByPath(strFile)
                        If IsNothing(Networkscan) = False Then
                            ScanInfo.DiscoveredDevices = Networkscan.DiscoveredDevices
                            ScanInfo.NotDiscoveredDevices = Networkscan.NotDiscoveredetDevices
                            ScanInfo.DiscoverTimeTicks = Networkscan.DiscoveryTimeTicks
                            ScanInfo.ScanGUID = Networkscan.ScanID
                        End If
                        ' Estimates when the scan began from the file creation time minus the scan
                        ' duration. DiscoverTimeTicks are TimeSpan ticks of 100 ns, so 50,000,000
                        ' ticks is 5 s: a file created at 12:00:05 gives a start of 12:00:00. If
                        ' the file failed to load, the ticks stay 0 and the start equals the
                        ' creation time.
                        ScanInfo.ScanStartTime = FileDate.AddMilliseconds(-New TimeSpan(ScanInfo.DiscoverTimeTicks).TotalMilliseconds)
                        FileList.Add(ScanInfo)
                    End If

                Next
            End If
            Return FileList
        Catch ex As Exception
            Return FileList
        End Try
    End Function
    ''' <summary>
    ''' The name is joined to the scan folder and resolved by IsInNetworkScanFolder, so a name such
    ''' as "..\x.xml" that leaves the folder is rejected. Empty, outside, missing or unreadable
    ''' files all give Nothing.
    ''' </summary>
    Public Function getNetworkScanFromFilename(ByVal NetworkScanFile As String) As DiscoveredDevicesCollection
        Try
            If String.IsNullOrEmpty(NetworkScanFile) = True Then
                Return Nothing
            End If
            Dim strFile As String = ServerConfiguration.DefNetworkScanFolder & "\" & NetworkScanFile
            If IsInNetworkScanFolder(strFile) AndAlso File.Exists(strFile) Then
                Return loadDiscoveryDevicesCollectionFromdiskByPath(strFile)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' The settings are stored as discoversetting_&lt;ID&gt;.xml. Status True means the write was
    ''' attempted: SaveDiscoverySettingsToDisk only logs its own failures and skips paths outside
    ''' the folder.
    ''' </summary>
    Public Function saveNetworkDiscoverySettings(ByVal NetworkScanSettings As DiscoverySettings) As ActionResult
        Dim result As New ActionResult
        Try
            If IsNothing(NetworkScanSettings) = False Then
                If String.IsNullOrEmpty(NetworkScanSettings.ID) = False Then
                    SaveDiscoverySettingsToDisk(NetworkScanSettings.ID, NetworkScanSettings)
                    result.Status = True
                    result.StatusText = "Network Discovery Saved"
                Else
                    result.Status = False
                    result.StatusText = "No ScanID supplied"
                End If
            Else
                result.Status = False
                result.StatusText = "No NetworkScanSettings Supplied"
            End If
            Return result
        Catch ex As Exception
            result.Status = False
            result.StatusText = "Error in saveNetworkDiscoverySettings " & ex.Message.ToString
            Return result
        End Try
    End Function
    ''' <summary>
    ''' CheckCharacters is off so that characters invalid in XML do not abort the read.
    ''' FileShare.ReadWrite lets the file open while another handle has it. Any error is logged and
    ''' Nothing is returned.
    ''' </summary>
    Public Function loadDiscoveryDevicesCollectionFromdiskByPath(ByVal DiscoveryDevicesCollectionPath As String) As DiscoveredDevicesCollection
        Dim x As XmlSerializer
        Try
            x = New System.Xml.Serialization.XmlSerializer(GetType(DiscoveredDevicesCollection))
            Dim Settings As System.Xml.XmlReaderSettings = New System.Xml.XmlReaderSettings()
            Settings.CheckCharacters = False ' Add this line to disable checking.
            If File.Exists(DiscoveryDevicesCollectionPath) Then
                Using myStream As FileStream = New FileStream(DiscoveryDevicesCollectionPath, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                    Using myReader As System.Xml.XmlReader = System.Xml.XmlReader.Create(myStream, Settings)
                        Return CType(x.Deserialize(myReader), DiscoveredDevicesCollection)
                    End Using
                End Using
            End If
            Return Nothing
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("loadDiscoveryDevicesCollectionFromdiskByPath", ex.Message.ToString)
        Finally
            x = Nothing
        End Try
    End Function
    ''' <summary>
    ''' FileMode.Create overwrites an existing file of the same name. This method does no folder
    ''' check, since its caller validates the path, and it swallows all errors.
    ''' </summary>
    Public Sub SaveDeviceCollection(ByVal Apppath As String, ByVal DeviceCollection As DiscoveredDevicesCollection)
        Try
            Dim x As XmlSerializer = New XmlSerializer(GetType(DiscoveredDevicesCollection))
            Dim myStream As FileStream = New FileStream(Apppath, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
            x.Serialize(myStream, DeviceCollection)
            myStream.Close()
            myStream = Nothing
            x = Nothing
        Catch ex As Exception

        End Try


    End Sub
    ''' <summary>
    ''' Deserializes from the given path as-is, without the folder check.
    ''' getAllNetworkScannerSettingsByList passes paths it enumerated from the scan folder.
    ''' </summary>
    Public Function loadDiscoverySettingsFromdiskByPath(ByVal DiscoverySettingsPath As String) As DiscoverySettings
        Dim x As XmlSerializer
        Try
            x = New XmlSerializer(GetType(DiscoverySettings))
            If File.Exists(DiscoverySettingsPath) Then
                Using myStream As FileStream = New FileStream(DiscoverySettingsPath, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                    Return CType(x.Deserialize(myStream), DiscoverySettings)
                End Using


            End If
            Return Nothing
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("loadDiscoverySettingsFromdisk", ex.Message.ToString)
        Finally
            x = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads discoversetting_&lt;ID&gt;.xml, the same name SaveDiscoverySettingsToDisk writes. It
    ''' returns Nothing if the file is outside the folder or missing, and logs and returns Nothing
    ''' on a read error.
    ''' </summary>
    Public Function loadDiscoverySettingsFromdiskByNetworkScanID(ByVal NetworkScanID As String) As DiscoverySettings
        Dim x As XmlSerializer
        Dim strPath = ServerConfiguration.DefNetworkScanFolder & "\discoversetting_" & NetworkScanID & ".xml"
        Try
            x = New XmlSerializer(GetType(DiscoverySettings))
            If IsInNetworkScanFolder(strPath) AndAlso File.Exists(strPath) Then
                Using myStream As FileStream = New FileStream(strPath, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                    Return CType(x.Deserialize(myStream), DiscoverySettings)
                End Using


            End If
            Return Nothing
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("loadDiscoverySettingsFromdisk", ex.Message.ToString)
        Finally
            x = Nothing
        End Try
    End Function
    ''' <summary>
    ''' FileMode.Create truncates any previous settings file for this ID. A path outside the scan
    ''' folder is silently not written.
    ''' </summary>
    Public Sub SaveDiscoverySettingsToDisk(ByVal NetworkScanID As String, ByVal Settings As DiscoverySettings)
        Dim strPath = ServerConfiguration.DefNetworkScanFolder & "\discoversetting_" & NetworkScanID & ".xml"
        Dim x As XmlSerializer
        Try
            x = New XmlSerializer(GetType(DiscoverySettings))


            If IsInNetworkScanFolder(strPath) Then
                Using myStream As FileStream = New FileStream(strPath, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
                    x.Serialize(myStream, Settings)
                    myStream.Close()

                End Using
            End If
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("SaveDiscoverySettingsToDisk", ex.Message.ToString)
        Finally
            x = Nothing
        End Try


    End Sub
    ''' <summary>
    ''' "File Not found" is reported both when the file is missing and when the path resolves
    ''' outside the scan folder.
    ''' </summary>
    Public Function DeleteDiscoverySettingsFromDisk(ByVal NetworkScanID As String) As ActionResult
        Dim result As New ActionResult
        Try
            Dim strPath = ServerConfiguration.DefNetworkScanFolder & "\discoversetting_" & NetworkScanID & ".xml"
            If IsInNetworkScanFolder(strPath) AndAlso File.Exists(strPath) Then
                Try
                    File.Delete(strPath)
                    result.Status = True
                    result.StatusText = "TRUE"

                Catch ex As Exception
                    result.Status = False
                    result.StatusText = "Error in DeleteDiscoverySettingsFromDisk " & ex.Message.ToString

                End Try

            Else
                result.Status = False
                result.StatusText = "File Not found"
            End If
            Return result
        Catch ex As Exception
            result.Status = False
            result.StatusText = "Error in DeleteDiscoverySettingsFromDisk " & ex.Message.ToString
            Return result
        End Try
    End Function
    ''' <summary>
    ''' GetFullPath resolves ".." segments before comparing. The trailing "\" on the base keeps a
    ''' sibling such as "Scans2\a.xml" from matching base "Scans\". The length check rejects the
    ''' folder itself, e.g. "Scans\..\x.xml" resolves beside Scans and returns False. The comparison
    ''' ignores case.
    ''' </summary>
    Private Function IsInNetworkScanFolder(ByVal FilePath As String) As Boolean
        Dim BaseFolder As String = Path.GetFullPath(ServerConfiguration.DefNetworkScanFolder & "\")
        Dim FullPath As String = Path.GetFullPath(FilePath)
        Return FullPath.Length > BaseFolder.Length AndAlso FullPath.StartsWith(BaseFolder, StringComparison.OrdinalIgnoreCase)
    End Function

End Module
