' Takes snapshots of a device's Windows services and stores each one as an XML dump file in a
' per-device folder under the configured baseline folder. It records each comparison of two
' snapshots as an XML baseline file in that same folder.
' CreateWindowsServicesBaselineByDeviceSettings drives the main path: it finds the newest earlier
' dump, captures a fresh one through WMIgetAllWindowsServicesFromDeviceSettings, diffs the two by
' service name and saves a baseline that names both files. Dumps and baselines each get a new GUID
' file name, while approve and unapprove rewrite an existing baseline in place. Most failures come
' back as Nothing or False instead of exceptions.
Imports PelbeVel
Imports NSSnmpInfo
Imports System.IO
Imports System.Xml.Serialization


Module WindowsServicesBaselineModule
    ''' <summary>
    ''' Reads a file written by SaveWindowsServicesDumpToDisk back into a list. A missing file, bad
    ''' XML or any other exception prints a console message and returns Nothing, and the callers
    ''' treat Nothing as a file to skip.
    ''' </summary>
    Public Function LoadWindowsServicesDumpFromDisk(ByRef mypath As String) As List(Of WindowsServiceInfo)
        Dim mySerializer As XmlSerializer = New XmlSerializer(GetType(List(Of WindowsServiceInfo)))
        Try
            ' The file is opened for read only, so the caller needs only read access to it.
            ' FileShare.ReadWrite lets the load proceed while another
            ' handle has the same file open.
            Using myStream As New FileStream(mypath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Dim mytempWindowsServicesDump As List(Of WindowsServiceInfo) = mySerializer.Deserialize(myStream)
                Return mytempWindowsServicesDump
            End Using
        Catch ex As Exception
            Console.WriteLine("Error in LoadWindowsServicesDumpToDisk - " & ex.Message.ToString)
            Return Nothing
        Finally
            mySerializer = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a summary header for a dump: the path, the file's creation time and the number of
    ''' services. The whole file is deserialized just to get that count, so a dump of 142 services
    ''' gives ServicesCount 142. A file that deserializes to Nothing or throws gives Nothing.
    ''' </summary>
    Public Function LoadWindowsServicesDumpFromDiskWithHeader(ByRef mypath As String) As WindowsServicesDumpHeaderFile
        Dim mySerializer As XmlSerializer = New XmlSerializer(GetType(List(Of WindowsServiceInfo)))
        Try
            Using myStream As New FileStream(mypath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Dim mytempWindowsServicesDump As List(Of WindowsServiceInfo) = mySerializer.Deserialize(myStream)
                If Not IsNothing(mytempWindowsServicesDump) Then
                    Dim mynewheader As New WindowsServicesDumpHeaderFile
                    mynewheader.Filename = mypath
                    ' getLatestWindowsServicesDumpFileByDeviceSettings sorts on FileDatetime, so
                    ' creation time, not last write time, decides which dump counts as newest.
                    mynewheader.FileDatetime = File.GetCreationTime(mypath)
                    mynewheader.ServicesCount = mytempWindowsServicesDump.Count
                    Return mynewheader
                Else
                    Return Nothing
                End If
            End Using
        Catch ex As Exception
            Console.WriteLine("Error in LoadWindowsServicesDumpFromDiskWithHeader - " & ex.Message.ToString)
            Return Nothing
        Finally
            mySerializer = Nothing
        End Try
    End Function
    ''' <summary>
    ''' FileMode.Create truncates a file already at the path or makes a new one, but it does not
    ''' create missing folders, so the device folder must exist first. Returns True only when
    ''' Serialize finished and the stream closed without an exception.
    ''' </summary>
    Public Function SaveWindowsServicesDumpToDisk(ByRef mypath As String, ByRef WinServicesDump As List(Of WindowsServiceInfo)) As Boolean
        Dim mySerializer As XmlSerializer = New XmlSerializer(GetType(List(Of WindowsServiceInfo)))
        Try
            ' Using closes the stream before Return True, so the file is complete when
            ' CreateWindowsServicesDumpByDeviceSettings reopens it right after the save.
            Using myStream As New FileStream(mypath, FileMode.Create, FileAccess.ReadWrite)
                mySerializer.Serialize(myStream, WinServicesDump)
            End Using
            Return True
        Catch ex As Exception
            Console.WriteLine("Error in SaveWindowsServicesDumpToDisk - " & ex.Message.ToString)
            Return False
        Finally
            mySerializer = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Produces a baseline for a device and returns it as reread from disk. The result is Nothing
    ''' when the settings are Nothing, when the capture, diff, save or reread fails, or when any
    ''' exception is raised.
    ''' </summary>
    Public Function CreateWindowsServicesBaselineByDeviceSettings(ByVal DevSettings As DeviceSettings) As WindowsServicesBaseline
        Try
            If Not IsNothing(DevSettings) Then

                ' The latest dump must be looked up before the new capture below; looked up
                ' afterwards, it would find the new dump itself. Nothing here (no device folder or
                ' no readable dump) sends the call to the first-baseline branch.
                Dim myWinServicesOlddumpheader As WindowsServicesDumpHeaderFile = getLatestWindowsServicesDumpFileByDeviceSettings(DevSettings)
                'oldversion
                If Not IsNothing(myWinServicesOlddumpheader) Then
                    ' If this capture returns Nothing, this branch has no Else, so control falls
                    ' out of the If blocks and the function ends with its default result, Nothing.
                    Dim mynewwinservicesdumpheaderfile = CreateWindowsServicesDumpByDeviceSettings(DevSettings)
                    If Not IsNothing(mynewwinservicesdumpheaderfile) Then
                        Dim mybaseline As WindowsServicesBaseline = New WindowsServicesBaseline
                        Dim mybaselineGUIDString As String = Guid.NewGuid.ToString
                        ' The old dump goes in as the compare file and the new one as the current
                        ' file, so services only in the new dump come back as Install and services
                        ' only in the old one as Uninstall.
                        Dim mydiff As List(Of WindowsServiceInstallInfo) = RunWindowsServicesBaselineDiff(DevSettings.DeviceID, myWinServicesOlddumpheader.Filename, mynewwinservicesdumpheaderfile.Filename)

                        ' mydiff is an empty list, not Nothing, when either dump failed to load,
                        ' so that case is saved the same way as no changes.
                        If Not IsNothing(mydiff) Then
                            With mybaseline
                                .BaselineID = mybaselineGUIDString
                                .BaselineDatetime = Date.Now
                                .BaselineStatus = False
                                .CurrentFile = mynewwinservicesdumpheaderfile.Filename
                                .CompareFile = myWinServicesOlddumpheader.Filename
                                .DeviceID = DevSettings.DeviceID
                                ' Example: two services added and one removed give a diff of three
                                ' entries and DiffStatus True, while identical name sets give zero
                                ' entries and False.
                                If mydiff.Count > 0 Then
                                    .DiffStatus = True
                                Else
                                    .DiffStatus = False
                                End If

                                .IPAddress = DevSettings.IPAddress
                                .Hostname = DevSettings.HostName
                            End With
                            ' The baseline goes into the same per-device folder as the dumps but
                            ' with the .baseline extension, so the *.servicesdump listing never
                            ' picks it up.
                            Dim mypath As String = ServerConfiguration.DefWindowsServicesBaselineFolder & "\" & DevSettings.DeviceID & "\" & mybaselineGUIDString & ".baseline"
                            If SaveWindowsServicesBaselineDisk(mypath, mybaseline) Then
                                mypath = ServerConfiguration.DefWindowsServicesBaselineFolder & "\" & DevSettings.DeviceID & "\" & mybaselineGUIDString & ".baseline"
                                ' The caller receives what deserializing the saved file yields, so
                                ' a failed reread returns Nothing even though the file was
                                ' written.
                                Return LoadWindowsServicesBaselineFromDisk(mypath)
                            Else
                                Return Nothing
                            End If

                        Else
                            Return Nothing
                        End If
                    End If
                Else
                    'newbaseline
                    Dim mynewwinservicesdumpheaderfile = CreateWindowsServicesDumpByDeviceSettings(DevSettings)
                    If Not IsNothing(mynewwinservicesdumpheaderfile) Then
                        ' First baseline for the device: there is no earlier dump to compare
                        ' against, so CompareFile is left unset and DiffStatus is False.
                        Dim mybaseline As WindowsServicesBaseline = New WindowsServicesBaseline
                        Dim mybaselineGUIDString As String = Guid.NewGuid.ToString
                        With mybaseline
                            .BaselineID = mybaselineGUIDString
                            .BaselineDatetime = Date.Now
                            .BaselineStatus = False
                            .CurrentFile = mynewwinservicesdumpheaderfile.Filename
                            .DeviceID = DevSettings.DeviceID
                            .DiffStatus = False
                            .IPAddress = DevSettings.IPAddress
                            .Hostname = DevSettings.HostName
                        End With
                        Dim mypath As String = ServerConfiguration.DefWindowsServicesBaselineFolder & "\" & DevSettings.DeviceID & "\" & mybaselineGUIDString & ".baseline"
                        If SaveWindowsServicesBaselineDisk(mypath, mybaseline) Then
                            mypath = ServerConfiguration.DefWindowsServicesBaselineFolder & "\" & DevSettings.DeviceID & "\" & mybaselineGUIDString & ".baseline"
                            Return LoadWindowsServicesBaselineFromDisk(mypath)
                        Else
                            Return Nothing
                        End If

                    Else
                        Return Nothing
                    End If
                End If
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Captures the current services, writes them to a new GUID-named .servicesdump file and
    ''' returns the header read back from that file. It needs a non-empty baseline folder setting
    ''' and creates the device subfolder on demand.
    ''' </summary>
    Public Function CreateWindowsServicesDumpByDeviceSettings(ByVal DevSettings As DeviceSettings) As WindowsServicesDumpHeaderFile
        Try
            If Not IsNothing(DevSettings) Then
                If Not String.IsNullOrEmpty(ServerConfiguration.DefWindowsServicesBaselineFolder) Then
                    ' The folder has to exist before SaveWindowsServicesDumpToDisk opens its file,
                    ' because FileMode.Create does not create folders.
                    If Not CheckFolder(ServerConfiguration.DefWindowsServicesBaselineFolder & "\" & DevSettings.DeviceID) Then
                        Directory.CreateDirectory(ServerConfiguration.DefWindowsServicesBaselineFolder & "\" & DevSettings.DeviceID)
                    End If
                    ' Nothing from the capture ends the call with no file written, while an empty
                    ' list would still be saved as a dump with ServicesCount 0.
                    Dim mycurrentWinServices As List(Of WindowsServiceInfo) = WMIgetAllWindowsServicesFromDeviceSettings(DevSettings)
                    If Not IsNothing(mycurrentWinServices) Then
                        Dim myWinservicesdumpGUIDString As String = Guid.NewGuid.ToString
                        Dim mypath As String = ServerConfiguration.DefWindowsServicesBaselineFolder & "\" & DevSettings.DeviceID & "\" & myWinservicesdumpGUIDString & ".servicesdump"
                        If SaveWindowsServicesDumpToDisk(mypath, mycurrentWinServices) Then
                            mypath = ServerConfiguration.DefWindowsServicesBaselineFolder & "\" & DevSettings.DeviceID & "\" & myWinservicesdumpGUIDString & ".servicesdump"
                            ' Reading back produces a header whose count and timestamp come from
                            ' the file itself, built the same way as the headers from
                            ' getAllWindowsServicesDumpfilesByDeviceSettings.
                            Dim mywinServicesDumpHeader As WindowsServicesDumpHeaderFile = LoadWindowsServicesDumpFromDiskWithHeader(mypath)
                            If Not IsNothing(mywinServicesDumpHeader) Then
                                Return mywinServicesDumpHeader
                            Else
                                Return Nothing
                            End If
                        Else
                            Return Nothing
                        End If
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Chooses the capture route: devices with AgentEnabled go through AgentService by device ID
    ''' and IP address, and all others through the mHostObject entry keyed by IP address. Any
    ''' exception on either route, whatever its cause, becomes Nothing.
    ''' </summary>
    Public Function WMIgetAllWindowsServicesFromDeviceSettings(ByVal DevSettings As DeviceSettings) As List(Of WindowsServiceInfo)
        Try
            If Not IsNothing(DevSettings) Then
                If DevSettings.AgentEnabled Then
                    Return AgentService.AgentServiceWMIgetAllWindowsServicesFromDevice(DevSettings.DeviceID, DevSettings.IPAddress)
                Else
                    Return mHostObject.Item(DevSettings.IPAddress).WMIgetAllWindowsServicesFromDevice
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Picks the dump with the latest FileDatetime; of two dumps created at 9:00 and 10:30 on the
    ''' same day, the 10:30 one wins. A Nothing or empty listing gives Nothing, which
    ''' CreateWindowsServicesBaselineByDeviceSettings reads as no previous dump.
    ''' </summary>
    Public Function getLatestWindowsServicesDumpFileByDeviceSettings(ByVal Devsettings As DeviceSettings) As WindowsServicesDumpHeaderFile
        Try
            If Not IsNothing(Devsettings) Then
                Dim myWindowsServicesDumpList = getAllWindowsServicesDumpfilesByDeviceSettings(Devsettings)
                If Not IsNothing(myWindowsServicesDumpList) Then
                    ' OrderByDescending is a stable sort, so when two files share a creation time,
                    ' the one listed first by ReturnRemoteDirFiles is returned.
                    Dim mylist = myWindowsServicesDumpList.OrderByDescending(Function(t) t.FileDatetime)
                    Dim myLatestWinservicesdump As WindowsServicesDumpHeaderFile = mylist.FirstOrDefault
                    If Not IsNothing(myLatestWinservicesdump) Then
                        Return myLatestWinservicesdump
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists the device's .servicesdump files and builds a header for each readable one. It returns
    ''' Nothing when the settings, the baseline folder setting or DeviceID are missing, or the
    ''' device folder is absent. It returns an empty list when the listing reports Status False or
    ''' no file could be read.
    ''' </summary>
    Public Function getAllWindowsServicesDumpfilesByDeviceSettings(ByVal Devsettings As DeviceSettings) As List(Of WindowsServicesDumpHeaderFile)
        Dim myreturnevent As New RemoteFileReturnEvent
        Dim myFgswremotefile As New NSSWRemoteFileGenerel.RemoteFileClass
        Dim myReturnDumpfiles As New List(Of WindowsServicesDumpHeaderFile)
        Try
            If Not IsNothing(Devsettings) Then
                If Not String.IsNullOrEmpty(ServerConfiguration.DefWindowsServicesBaselineFolder) Then
                    If Not String.IsNullOrEmpty(Devsettings.DeviceID) Then
                        If checkWindowsServiceBaselineFolderExistByDevice(Devsettings.DeviceID) Then
                            ' Only Status and RemoteData of the result are used, and each
                            ' RemoteData entry goes straight to LoadWindowsServicesDumpFromDisk
                            ' and File.GetCreationTime, so it has to be a path usable on this
                            ' machine.
                            myreturnevent = myFgswremotefile.ReturnRemoteDirFiles(ServerConfiguration.DefWindowsServicesBaselineFolder & "\" & Devsettings.DeviceID, "*.servicesdump")
                            If myreturnevent.Status Then
                                For Each myfile As String In myreturnevent.RemoteData
                                    ' A file that fails to load is skipped, leaving only the
                                    ' console message from LoadWindowsServicesDumpFromDisk, and
                                    ' the loop goes on with the next file.
                                    Dim myFileInstalledWinServices As List(Of WindowsServiceInfo) = LoadWindowsServicesDumpFromDisk(myfile)
                                    If Not IsNothing(myFileInstalledWinServices) Then
                                        Dim newdumpheaderfile As New WindowsServicesDumpHeaderFile
                                        newdumpheaderfile.Filename = myfile
                                        newdumpheaderfile.ServicesCount = myFileInstalledWinServices.Count
                                        newdumpheaderfile.FileDatetime = File.GetCreationTime(myfile)
                                        myReturnDumpfiles.Add(newdumpheaderfile)
                                    End If
                                Next
                            End If

                            Return myReturnDumpfiles
                        Else
                            Return Nothing
                        End If
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            ' An exception partway through the loop returns the headers gathered so far, so the
            ' caller cannot tell a partial listing from a complete one.
            Return myReturnDumpfiles
        End Try
    End Function

    ''' <summary>
    ''' Saves a baseline from values the caller already has instead of capturing and diffing. It
    ''' does not create the device folder, so for a device without one the save fails and False
    ''' comes back. Only success is reported, not the new BaselineID.
    ''' </summary>
    Public Function CreateBaselineFile(ByVal DeviceID As String, ByVal Hostname As String, ByVal IPAddress As String, ByVal CurrentFile As String, ByVal CompareFile As String, ByVal DifferenceStatus As Boolean) As Boolean
        Try
            Dim mybaseline As New WindowsServicesBaseline
            Dim mybaselineGUIDString As String = Guid.NewGuid.ToString
            mybaseline.BaselineID = mybaselineGUIDString
            mybaseline.DeviceID = DeviceID
            mybaseline.BaselineDatetime = Date.Now
            mybaseline.BaselineStatus = False
            mybaseline.Hostname = Hostname
            mybaseline.IPAddress = IPAddress
            mybaseline.CompareFile = CompareFile
            mybaseline.CurrentFile = CurrentFile
            mybaseline.DiffStatus = DifferenceStatus
            Dim mystr As String = ServerConfiguration.DefWindowsServicesBaselineFolder & "\" & DeviceID & "\" & mybaselineGUIDString & ".baseline"
            If Not SaveWindowsServicesBaselineDisk(mystr, mybaseline) Then Return False
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Loads both dumps by path, returns the services added or removed and prints each change to
    ''' the console. The result is an empty list when either dump fails to load, and Nothing only
    ''' when WindowsServicesDiff returns Nothing or an exception occurs here.
    ''' </summary>
    Public Function RunWindowsServicesBaselineDiff(ByVal DeviceID As String, ByVal CompareFilename As String, ByVal CurrentFilename As String) As List(Of WindowsServiceInstallInfo)
        Try
            Dim myDiffinfoonlyChangedWindowsServices As New List(Of WindowsServiceInstallInfo)
            Dim myCompareDump As List(Of WindowsServiceInfo) = LoadWindowsServicesDumpFromDisk(CompareFilename)
            Dim myCurrentDump As List(Of WindowsServiceInfo) = LoadWindowsServicesDumpFromDisk(CurrentFilename)
            If Not IsNothing(myCompareDump) And Not IsNothing(myCurrentDump) Then
                ' The current dump is passed first because WindowsServicesDiff treats its first
                ' list as the new state and its second as the old one.
                myDiffinfoonlyChangedWindowsServices = WindowsServicesDiff(myCurrentDump, myCompareDump)
            End If
            If Not IsNothing(myDiffinfoonlyChangedWindowsServices) Then
                If myDiffinfoonlyChangedWindowsServices.Count > 0 Then

                    Console.WriteLine("Windows Services Changes : " & myDiffinfoonlyChangedWindowsServices.Count)
                    Console.WriteLine("")
                    For Each itm In myDiffinfoonlyChangedWindowsServices
                        ' Each change prints as its install state and display name, for example
                        ' "Install : " followed by the display name.
                        Console.WriteLine(itm.InstallState.ToString & " : " & itm.DisplayName)
                    Next
                    Return myDiffinfoonlyChangedWindowsServices
                Else
                    Return myDiffinfoonlyChangedWindowsServices
                End If
            Else
                Return myDiffinfoonlyChangedWindowsServices
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function



    ''' <summary>
    ''' Compares the two lists by service Name only. Names only in ServiceList become Install
    ''' entries and names only in OldServiceList become Uninstall entries, each copied from the
    ''' matching service. A service in both lists with a changed StartMode, State or Description
    ''' produces no entry. Example: current {A, B, C} and old {B, C, D} give Install A, then
    ''' Uninstall D, with all installs listed before uninstalls.
    ''' </summary>
    Public Function WindowsServicesDiff(ByVal ServiceList As List(Of WindowsServiceInfo), ByVal OldServiceList As List(Of WindowsServiceInfo)) As List(Of WindowsServiceInstallInfo)
        Dim myResult As New List(Of WindowsServiceInstallInfo)
        Dim ServiceListNames As New List(Of String)
        Dim OldServiceListNames As New List(Of String)
        Try
            ' A Nothing list throws here, and the catch turns that into a Nothing result.
            ServiceListNames = (From n In ServiceList Select n.Name).ToList
            OldServiceListNames = (From n In OldServiceList Select n.Name).ToList
            ' Except is a set difference, so a name repeated in a list appears once in the result.
            ' The comparison is case-sensitive, so "Spooler" and "spooler" count as two different
            ' services.
            Dim mytempnewServices As List(Of String) = (ServiceListNames.Except(OldServiceListNames)).ToList
            Dim mytempRemovedServices As List(Of String) = (OldServiceListNames.Except(ServiceListNames)).ToList
            If mytempnewServices.Count > 0 Then
                For Each ServiceName In mytempnewServices
                    ' First cannot come up empty, because every name here was taken from
                    ' ServiceList; with duplicate names it takes the earliest service carrying
                    ' that name.
                    Dim myService As WindowsServiceInfo = (From s In ServiceList Where s.Name = ServiceName).First
                    Dim myinfo As New WindowsServiceInstallInfo
                    myinfo.Description = myService.Description
                    myinfo.Name = myService.Name
                    myinfo.DisplayName = myService.DisplayName
                    myinfo.StartMode = myService.StartMode
                    myinfo.State = myService.State
                    myinfo.InstallState = WindowsServiceInstallState.Install
                    myResult.Add(myinfo)
                Next
            Else
            End If
            If mytempRemovedServices.Count > 0 Then

                For Each ServiceName In mytempRemovedServices
                    ' Same lookup against the old list, since removed names come only from
                    ' OldServiceList.
                    Dim myService As WindowsServiceInfo = (From s In OldServiceList Where s.Name = ServiceName).First
                    Dim myinfo As New WindowsServiceInstallInfo
                    myinfo.Description = myService.Description
                    myinfo.Name = myService.Name
                    myinfo.DisplayName = myService.DisplayName
                    myinfo.StartMode = myService.StartMode
                    myinfo.State = myService.State
                    myinfo.InstallState = WindowsServiceInstallState.Uninstall
                    myResult.Add(myinfo)
                Next
            Else
            End If
            Return myResult
        Catch ex As Exception
            Return Nothing
        Finally
            ServiceListNames = Nothing
            OldServiceListNames = Nothing
        End Try
    End Function

    Public Function DeleteWindowsServicesBaselineByDevice(ByVal DeviceID As String, ByVal BaselineName As String)
        Try

        Catch ex As Exception

        End Try

    End Function

    Public Function DeleteWindowsServicesDumpByDevice(ByVal DeviceID As String, ByVal Dumpfile As String)
        Try

        Catch ex As Exception

        End Try
    End Function


    ''' <summary>
    ''' Marks an existing baseline approved, stamps the time and user, and rewrites the same file in
    ''' place. The file is found from DeviceID and BaselineID with the same path pattern used at
    ''' creation. It returns False when the folder setting is empty, the file is missing, the save
    ''' fails, or the load returns Nothing and the property assignment throws.
    ''' </summary>
    Public Function ApproveWindowsServicesBaseline(ByVal DeviceID As String, ByVal BaselineID As String, ByVal Username As String, ByVal Description As String) As Boolean
        Dim mypath As String = ServerConfiguration.DefWindowsServicesBaselineFolder & "\" & DeviceID & "\" & BaselineID & ".baseline"
        Try
            If Not String.IsNullOrEmpty(ServerConfiguration.DefWindowsServicesBaselineFolder) Then
                If File.Exists(mypath) Then
                    Dim mybaseline As WindowsServicesBaseline = LoadWindowsServicesBaselineFromDisk(mypath)
                    mybaseline.ApprovalState = True
                    mybaseline.ApprovalDatetime = Date.Now
                    mybaseline.ApprovedBy = Username
                    ' An empty or Nothing description is stored as an empty string, replacing any
                    ' earlier text.
                    If Not String.IsNullOrEmpty(Description) Then
                        mybaseline.Description = Description
                    Else
                        mybaseline.Description = ""
                    End If

                    If SaveWindowsServicesBaselineDisk(mypath, mybaseline) Then

                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reverses an approval: clears the approval state, time and user and rewrites the same file.
    ''' The description is replaced by the same rule as in approval, so unapproving with an empty
    ''' description erases the earlier note.
    ''' </summary>
    Public Function UnApproveWindowsServicesBaseline(ByVal DeviceID As String, ByVal BaselineID As String, ByVal Username As String, ByVal Description As String) As Boolean
        Dim mypath As String = ServerConfiguration.DefWindowsServicesBaselineFolder & "\" & DeviceID & "\" & BaselineID & ".baseline"
        Try
            If Not String.IsNullOrEmpty(ServerConfiguration.DefWindowsServicesBaselineFolder) Then
                If File.Exists(mypath) Then
                    Dim mybaseline As WindowsServicesBaseline = LoadWindowsServicesBaselineFromDisk(mypath)
                    mybaseline.ApprovalState = False
                    mybaseline.ApprovalDatetime = Nothing
                    mybaseline.ApprovedBy = ""
                    If Not String.IsNullOrEmpty(Description) Then
                        mybaseline.Description = Description
                    Else
                        mybaseline.Description = ""
                    End If

                    If SaveWindowsServicesBaselineDisk(mypath, mybaseline) Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' True only when the folder setting is non-empty and the device subfolder exists.
    ''' getAllWindowsServicesDumpfilesByDeviceSettings relies on this to return Nothing for a device
    ''' that has never been captured.
    ''' </summary>
    Public Function checkWindowsServiceBaselineFolderExistByDevice(ByVal DeviceID As String) As Boolean
        Try
            If Not String.IsNullOrEmpty(ServerConfiguration.DefWindowsServicesBaselineFolder) Then
                If Directory.Exists(ServerConfiguration.DefWindowsServicesBaselineFolder & "\" & DeviceID) Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Reads a baseline file back; any error prints a console message and returns Nothing. The
    ''' creation path uses it to hand back fresh baselines, and approve and unapprove use it before
    ''' changing one.
    ''' </summary>
    Public Function LoadWindowsServicesBaselineFromDisk(ByRef Filename As String) As WindowsServicesBaseline
        Dim mySerializer As XmlSerializer = New XmlSerializer(GetType(WindowsServicesBaseline))
        Try
            Using myStream As New FileStream(Filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Return mySerializer.Deserialize(myStream)
            End Using
        Catch ex As Exception
            Console.WriteLine("Error in LoadWindowsServicesBaselineFromDisk - " & ex.Message.ToString)
            Return Nothing
        Finally
            mySerializer = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uses the same save pattern as the dumps. FileMode.Create replaces a file at the path, which
    ''' approve and unapprove rely on to overwrite a baseline in place, and a missing folder makes
    ''' it return False.
    ''' </summary>
    Public Function SaveWindowsServicesBaselineDisk(ByRef mypath As String, ByRef Baseline As WindowsServicesBaseline) As Boolean
        Dim mySerializer As XmlSerializer = New XmlSerializer(GetType(WindowsServicesBaseline))
        Try
            Using myStream As New FileStream(mypath, FileMode.Create, FileAccess.ReadWrite)
                mySerializer.Serialize(myStream, Baseline)
            End Using
            Return True
        Catch ex As Exception
            Console.WriteLine("Error in SaveWindowsServicesBaselineToDisk - " & ex.Message.ToString)
            Return False
        Finally
            mySerializer = Nothing
        End Try
    End Function

End Module
