Imports System.ServiceModel
Imports NSMSTeams
Imports fgLogging
Imports System.ServiceProcess
Imports NSWMI
Imports System.Management
Imports System.DirectoryServices
Imports System.IO
Imports FGReport
Imports NSSnmpInfo
Imports PelbeVel
Imports NSSWRemoteFileGenerel
Imports NSSWDBlogging
Imports FGSchedule
Imports NSPIXActions
Imports System.DirectoryServices.Protocols
Imports nswcf
Imports EvteLinTransfer
Imports FGServerCommGeneral
Imports nsvmware
Imports FGAlerter
Imports RedFishApiStandard




Partial Class CustomerManager
    Inherits MarshalByRefObject
    Implements ISyslogServerManager

    Function DeployTemplateToDevice(Template As PelbeVel.PolicyTemplates, Device As String, replace As Boolean) As PelbeVel.RemoteFileReturnEvent Implements ISyslogServerManager.DeployTemplateToDevice
        Try

            Return Nothing
        Catch ex As Exception

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the named policy file through a fresh RemoteFileClass and hands its RemoteData to the
    ''' device's host object to apply. Only the outcome comes back: RemoteDataPresent is False on
    ''' every path, and Status/StatusText say whether Applynewpolicy returned True. Any exception,
    ''' such as an unreadable policy file or an unknown device, is turned into Status False with the
    ''' exception message, so this method itself never throws.
    ''' </summary>
    Function OpenPolicyCollection(Device As String, Filename As String, FilePath As String, PolicyDescription As String) As RemoteFileReturnEvent Implements ISyslogServerManager.OpenPolicyCollection
        Dim ReturnData As New PelbeVel.RemoteFileReturnEvent
        Try
            'Apply policy
            RemoteFileSystem = New NSSWRemoteFileGenerel.RemoteFileClass
            Dim PolObject As PelbeVel.RemoteFileReturnEvent = RemoteFileSystem.OpenPolicyCollection(Filename, FilePath)
            ' The call on mHostObject(Device) is late-bound. If no host object is stored under
            ' Device, the call throws and the Catch below reports ex.Message.
            If mHostObject(Device).Applynewpolicy(PolObject.RemoteData) = True Then
                ReturnData.Status = True
                ReturnData.StatusText = "Policy applied sucessfully"
                ReturnData.RemoteDataPresent = False
            Else
                ReturnData.Status = False
                ReturnData.StatusText = "Failed to apply the selected policy"
                ReturnData.RemoteDataPresent = False
                Return ReturnData
            End If
            Return ReturnData
        Catch ex As Exception
            ReturnData.Status = False
            ReturnData.StatusText = ex.Message
            ReturnData.RemoteDataPresent = False
            Return ReturnData
        End Try
    End Function

    ''' <summary>
    ''' Queues a device log file for archiving. It builds a FileLogProperties from the device's
    ''' configured log and archive folders and checks that the resolved file lies inside the log
    ''' folder. It then records the file size, makes sure the database has a row for the file, and
    ''' only then puts it on the archive queue. Every failure returns Status False with a fixed text
    ''' rather than throwing.
    ''' </summary>
    Function PutLogFileToArchive(Device As String, Filename As String) As RemoteFileReturnEvent Implements ISyslogServerManager.PutLogFileToArchive
        Dim ReturnData As New PelbeVel.RemoteFileReturnEvent
        Try
            Dim Logfile As New PelbeVel.FileLogProperties
            Logfile.Device = Device
            ' The folder values come from the late-bound device configuration and are forced to
            ' String. A missing configuration object throws here and ends in the generic failure
            ' result.
            Logfile.FilePath = CStr(mHostObject(Device).deviceconfiguration.logfilefolder)
            Logfile.ArchivePath = CStr(mHostObject(Device).deviceconfiguration.archivefolder)
            Logfile.Filename = Filename
            Dim logFileInfo As New FileInfo(Logfile.FilePath & "\" & Logfile.Filename)
            ' Appending "\" before GetFullPath gives the folder a trailing separator. That way a
            ' sibling folder such as C:\Logs2 cannot pass as a prefix of C:\Logs\.
            Dim LogFolderFullPath As String = Path.GetFullPath(Logfile.FilePath & "\")
            ' Containment check on resolved paths, ignoring case. With folder C:\Logs and Filename
            ' "..\x.txt", FullName becomes C:\x.txt, which does not start with C:\Logs\ and is
            ' refused. With an empty Filename, FullName is C:\Logs\ itself, and the length test
            ' refuses it because it names no file inside the folder.
            If Not logFileInfo.FullName.StartsWith(LogFolderFullPath, StringComparison.OrdinalIgnoreCase) OrElse logFileInfo.FullName.Length <= LogFolderFullPath.Length Then
                ReturnData.Status = False
                ReturnData.StatusText = "Failed to put logfile to Archive Queue"
                ReturnData.RemoteDataPresent = False
                Return ReturnData
            End If
            ' FileInfo.Length throws FileNotFoundException when the file does not exist. The Catch
            ' then reports the same generic failure text.
            Logfile.FileSize = logFileInfo.Length
            'Check if the logfile exist in the database
            If ServerDBlog.checkLogfileExist(Device, Filename) = False Then
                ' Create the file in the database
                If ServerDBlog.CreateLogFile(Device, Filename, Logfile.FilePath, datimeFunctions.DateTimeToUtc(Date.Now)) Then

                    ' Both the new-row branch and the existing-row branch queue the same Logfile
                    ' object. The only difference is whether the row had to be created first.
                    dbFilelog.PutToArchiveQueue(Logfile)
                    ReturnData.Status = True
                    ReturnData.StatusText = "File Succesfully put to Archive Queue"
                    ReturnData.RemoteDataPresent = False
                    Return ReturnData
                Else
                    'Failed to create in DB
                    ReturnData.Status = False
                    ReturnData.StatusText = "Could Create filesettings in database"
                    ReturnData.RemoteDataPresent = False
                    Return ReturnData
                    'Giv not in DB so logfile cannot be archived
                End If
            Else
                ' Putting file LOGFILE to ARCHIVE queue
                dbFilelog.PutToArchiveQueue(Logfile)
                ReturnData.Status = True
                ReturnData.StatusText = "File Succesfully put to Archive Queue"
                ReturnData.RemoteDataPresent = False
                Return ReturnData
            End If
        Catch ex As Exception
            ' This text is identical to the path-check rejection, so a caller cannot tell the two
            ' failure causes apart from StatusText.
            ReturnData.Status = False
            ReturnData.StatusText = "Failed to put logfile to Archive Queue"
            ReturnData.RemoteDataPresent = False
            Return ReturnData

        End Try

    End Function
    ''' <summary>
    ''' Passes the archive queue through from dbFilelog. On an exception it returns Nothing instead
    ''' of an empty list, so callers must check for Nothing.
    ''' </summary>
    Function getLogFilesSentToArchive() As System.Collections.Generic.List(Of PelbeVel.FileLogProperties) Implements ISyslogServerManager.getLogFilesSentToArchive
        Try
            Return dbFilelog.getArchiveQueue()

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists files matching FilePattern through a fresh RemoteFileClass. When both arguments are
    ''' non-empty the given folder is searched. For ("", "*.log") the application folder is searched
    ''' instead. For ("C:\x", "") the code falls through to the final Return Nothing. A Nothing
    ''' FilePattern compares equal to "" and then throws on .Length, which the Catch also turns into
    ''' Nothing.
    ''' </summary>
    Function getRemoteDirFiles(Filepath As String, FilePattern As String) As PelbeVel.RemoteFileReturnEvent Implements ISyslogServerManager.getRemoteDirFiles
        Dim ReturnData As New PelbeVel.RemoteFileReturnEvent
        Try
            ' In VB, Nothing <> "" is False, so a Nothing Filepath follows the same
            ' application-folder route as an empty one.
            If Filepath <> "" And FilePattern <> "" Then
                RemoteFileSystem = New NSSWRemoteFileGenerel.RemoteFileClass
                ReturnData = RemoteFileSystem.ReturnRemoteDirFiles(Filepath, FilePattern)
                Return ReturnData
            Else
                If FilePattern.Length > 0 Then
                    ' if the are no path but a pattern, add apppath to filepath.
                    RemoteFileSystem = New NSSWRemoteFileGenerel.RemoteFileClass
                    ReturnData = RemoteFileSystem.ReturnRemoteDirFiles(mdSyslogfilesfolders.AppPath, FilePattern)
                    Return ReturnData
                End If
            End If
        Catch ex As Exception
            Return Nothing
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Works the same way as getRemoteDirFiles, including the empty and Nothing cases. The only
    ''' difference is that it calls ReturnRemoteDirFilesWithInfo, so the result carries file details
    ''' rather than bare names.
    ''' </summary>
    Function getRemoteDirFilesWithInfo(Filepath As String, FilePattern As String) As PelbeVel.RemoteFileReturnEvent Implements ISyslogServerManager.getRemoteDirFilesWithInfo
        Dim ReturnData As New PelbeVel.RemoteFileReturnEvent
        Try
            If Filepath <> "" And FilePattern <> "" Then
                RemoteFileSystem = New NSSWRemoteFileGenerel.RemoteFileClass
                ReturnData = RemoteFileSystem.ReturnRemoteDirFilesWithInfo(Filepath, FilePattern)
                Return ReturnData
            Else
                If FilePattern.Length > 0 Then
                    ' if the are no path but a pattern, add apppath to filepath.
                    RemoteFileSystem = New NSSWRemoteFileGenerel.RemoteFileClass
                    ReturnData = RemoteFileSystem.ReturnRemoteDirFilesWithInfo(mdSyslogfilesfolders.AppPath, FilePattern)
                    Return ReturnData
                End If
            End If

        Catch ex As Exception
            Return Nothing
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Lists *.plc files in the configured policy folder. Unlike the two methods above, an
    ''' exception still returns the event object, with Status False and the message, rather than
    ''' Nothing.
    ''' </summary>
    Function getRemotePolicyDirFiles() As PelbeVel.RemoteFileReturnEvent Implements ISyslogServerManager.getRemotePolicyDirFiles
        Dim ReturnData As New PelbeVel.RemoteFileReturnEvent
        Try
            RemoteFileSystem = New NSSWRemoteFileGenerel.RemoteFileClass
            ReturnData = RemoteFileSystem.ReturnRemoteDirFiles(ServerConfiguration.PolicyPath, "*.plc")
            Return ReturnData
        Catch ex As Exception
            ReturnData.Status = False
            ReturnData.StatusText = ex.Message
            Return ReturnData
        End Try
    End Function
    ''' <summary>
    ''' Lists *.mdef files in the monitor-definition folder. Each entry of RemoteData is passed as
    ''' it stands to the chart cache loader, and a header file pairing its description with that
    ''' entry is built. Entries whose header loads as Nothing are skipped. A failed listing or an
    ''' exception yields whatever was collected so far, possibly an empty list, and never Nothing.
    ''' </summary>
    Function getRemoteMonitorDefinitionDirFiles() As List(Of PelbeVel.MonitorDefinitionCollectionHeaderFile) Implements ISyslogServerManager.getRemoteMonitorDefinitionDirFiles
        Dim ReturnData As New PelbeVel.RemoteFileReturnEvent
        Dim MonitorDefinitionCollection As New List(Of PelbeVel.MonitorDefinitionCollectionHeaderFile)
        Try
            RemoteFileSystem = New NSSWRemoteFileGenerel.RemoteFileClass
            ReturnData = RemoteFileSystem.ReturnRemoteDirFiles(ServerConfiguration.DefMonitorDefinitionFolder, "*.mdef")
            If ReturnData.Status = True Then

                ' RemoteData is enumerated as strings, so the listing call must return a
                ' collection of String entries for this loop to work.
                For Each monitordefinitionfilename As String In ReturnData.RemoteData

                    Dim monitordefinitionheader = mdChartCache.LoadMonitorDefinitionCollectionHeaderFromDisk(monitordefinitionfilename)

                    If IsNothing(monitordefinitionheader) = False Then
                        Dim HeaderFile As New PelbeVel.MonitorDefinitionCollectionHeaderFile
                        HeaderFile.Description = monitordefinitionheader.Description
                        HeaderFile.Filename = monitordefinitionfilename
                        MonitorDefinitionCollection.Add(HeaderFile)

                    End If

                Next

                Return MonitorDefinitionCollection

            End If
            Return MonitorDefinitionCollection
        Catch ex As Exception
            ReturnData.Status = False
            ReturnData.StatusText = ex.Message
            Return MonitorDefinitionCollection
        End Try
    End Function


    ''' <summary>
    ''' Same pattern as getRemoteMonitorDefinitionDirFiles, but it scans the application folder for
    ''' *.rpch files and uses the report collection loader. Errors again produce a partial or empty
    ''' list.
    ''' </summary>
    Function getRemoteReportCollectionDirFiles() As List(Of PelbeVel.ReportDataCollectionHeaderFile) Implements ISyslogServerManager.getRemoteReportCollectionDirFiles
        Dim ReturnData As New PelbeVel.RemoteFileReturnEvent
        Dim ReportDefinitionCollection As New List(Of PelbeVel.ReportDataCollectionHeaderFile)
        Try
            RemoteFileSystem = New NSSWRemoteFileGenerel.RemoteFileClass
            ReturnData = RemoteFileSystem.ReturnRemoteDirFiles(mdSyslogfilesfolders.AppPath, "*.rpch")
            If ReturnData.Status = True Then

                For Each monitordefinitionfilename As String In ReturnData.RemoteData

                    Dim monitordefinitionheader = mdChartCache.LoadReportsDataCollectionHeader(monitordefinitionfilename)

                    If IsNothing(monitordefinitionheader) = False Then
                        Dim HeaderFile As New PelbeVel.ReportDataCollectionHeaderFile
                        HeaderFile.Description = monitordefinitionheader.ReportCollectionName
                        ' Filename is filled with the header's ReportToken, not the file name that
                        ' was found on disk. Callers therefore receive the token as the
                        ' identifier.
                        HeaderFile.Filename = monitordefinitionheader.ReportToken
                        ReportDefinitionCollection.Add(HeaderFile)

                    End If

                Next

                Return ReportDefinitionCollection

            End If
            Return ReportDefinitionCollection
        Catch ex As Exception
            ReturnData.Status = False
            ReturnData.StatusText = ex.Message
            Return ReportDefinitionCollection
        End Try
    End Function


    ''' <summary>
    ''' Returns the stored profile for UserID, or a fresh profile with only Username set when none
    ''' is found on disk. The fresh profile is not saved here, so it persists only if the caller
    ''' later calls saveRemoteUserProfile. Nothing is returned only when loading throws.
    ''' </summary>
    Function loadRemoteUserProfile(UserID As String) As UserProfile  Implements ISyslogServerManager.loadRemoteUserProfile
        Try
            Dim LocalUserProfile As UserProfile
            LocalUserProfile = LoadUserProfileFromDisk(UserID)
            If IsNothing(LocalUserProfile) = True Then
                LocalUserProfile = New UserProfile
                LocalUserProfile.Username = UserID

                Return LocalUserProfile
            End If

            Return LocalUserProfile


        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns whatever SaveUserProfileToDisk reports. An exception is logged under this method's
    ''' name through ServerDBlog and turned into False.
    ''' </summary>
    Function saveRemoteUserProfile(UserID As String, LocalUserProfile As UserProfile) As Boolean Implements ISyslogServerManager.saveRemoteUserProfile
        Try
            Return SaveUserProfileToDisk(UserID, LocalUserProfile)

        Catch ex As Exception
            ServerDBlog.SendErrorMessage("saveRemoteUserProfile", ex.Message)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Exceptions from the not-granted host list end as Nothing rather than an empty array.
    ''' </summary>
    Function getNotGrantedDevicesList() As System.Array Implements ISyslogServerManager.getNotGrantedDevicesList
        Try
            Dim returnobject = notGrantedHosts.getList
            Return returnobject.Clone


        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Function getSyslogGraphData() As System.Array Implements ISyslogServerManager.getSyslogGraphData
        Try


            Return SysTimeStorageMessages.Clone
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Maps the device's severity counter array into a DeviceSeverity by position. Indexes 0 to 7
    ''' are the eight syslog severities from Emergency to Debug, and 8 to 12 are the five event-log
    ''' categories. An array with fewer than 13 entries throws IndexOutOfRange, and the method then
    ''' returns Nothing.
    ''' </summary>
    Function getDeviceSeverity(ByVal device As String) As DeviceSeverity Implements ISyslogServerManager.getDeviceSeverity
        Dim severityCounts = New Object
        Dim tmp As New DeviceSeverity

        Try
            severityCounts = mHostObject(device).Getseveritystatus
            tmp.Emergency = severityCounts(0)
            tmp.Alert = severityCounts(1)
            tmp.Critical = severityCounts(2)
            tmp.Error = severityCounts(3)
            tmp.Warning = severityCounts(4)
            tmp.Notification = severityCounts(5)
            tmp.Informational = severityCounts(6)
            tmp.Debug = severityCounts(7)
            tmp.EvtLogError = severityCounts(8)
            tmp.EvtLogWarning = severityCounts(9)
            tmp.EvtLogInformation = severityCounts(10)
            tmp.EvtLogSuccessAudit = severityCounts(11)
            tmp.EvtLogFailureAudit = severityCounts(12)
            tmp.LastEventDate = mHostObject(device).GetLastEventDate()
            Return tmp
        Catch ex As Exception
            Return Nothing
        Finally
            ' The Return value is already taken before Finally runs, so clearing tmp here does not
            ' empty the returned object.
            severityCounts = Nothing
            tmp = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Turns the predefined range and the reference Time into a concrete ReportTime and asks the
    ''' device for its counts inside that window. The last event date is added only when counts come
    ''' back. A Nothing result or any exception returns Nothing.
    ''' </summary>
    Function getDeviceEventSeverity(ByVal device As String, Timerange As PelbeVel.PredefinedReportTime, Time As DateTime) As DeviceSeverity Implements ISyslogServerManager.getDeviceEventSeverity
        Dim tmp As New DeviceSeverity
        Dim Reporttime As New ReportTime
        Try
            Reporttime = PelbeVel.mdSyslogFunctions.SetPredefinedReportTime(Timerange, Time)
            tmp = mHostObject(device).GetEventSeverityStatus(Reporttime)
            If IsNothing(tmp) = False Then
                tmp.LastEventDate = mHostObject(device).GetLastEventDate()
                Return tmp
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            tmp = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a 2-by-N string array with one column per host: row 0 holds the hostname and row 1
    ''' the total syslog count. For three hosts the final shape is devicecollection(1, 2). With no
    ''' hosts the initial 2-by-1 array is returned with both cells empty.
    ''' </summary>
    Function getDevicesSeverityCount() As System.Array Implements ISyslogServerManager.getDevicesSeverityCount
        Dim devicecollection(1, 0) As String
        Dim hostInfo As DictionaryEntry = New DictionaryEntry

        Try
            Dim count As Integer = 0
            For Each hostInfo In mHostObject
                ' ReDim Preserve can only grow the last dimension, which is why hosts are stored
                ' as columns. Each host costs one array copy.
                ReDim Preserve devicecollection(1, count)
                devicecollection(0, count) = hostInfo.Value.hostname
                ' The count is stored in a String array, so callers receive it as text and must
                ' convert it back.
                devicecollection(1, count) = hostInfo.Value.totalsyslogcounts
                count += 1
            Next
            Return devicecollection
        Catch ex As Exception
            Return Nothing
        Finally
            devicecollection = Nothing
            hostInfo = Nothing
        End Try
    End Function
    Function getDeviceDenySrcStatus(ByVal device As String) As System.Array Implements ISyslogServerManager.getDeviceDenySrcStatus
        Try
            Return mHostObject(device).Getdenysrcdststatus
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Unlike the other event-action methods, this one rethrows. A missing device or a failed add
    ''' reaches the caller as an exception.
    ''' </summary>
    Sub AddEventAction(device As String, mEventAction As PelbeVel.mLogMessageEventAction) Implements ISyslogServerManager.AddEventAction
        Try
            mHostObject(device).addeventaction(mEventAction)
        Catch ex As Exception
            Throw
        End Try
    End Sub
    Function RemoveAllEventActions(device As String, MessageType As String) As Boolean Implements ISyslogServerManager.RemoveAllEventActions
        Try
            Return mHostObject(device).removealleventactions(MessageType)
        Catch ex As Exception
            ' Returning Nothing from a Boolean function yields False, so an error looks the same
            ' as a failed removal.
            Return Nothing
        End Try
    End Function
    Function getEventActionList(Device As String) As System.Array Implements ISyslogServerManager.getEventActionList
        Try
            Return mHostObject(Device).geteventlist
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Function getEventActionCollection(Device As String) As PelbeVel.EventActionCollection Implements ISyslogServerManager.getEventActionCollection
        Try
            Return mHostObject(Device).geteventactioncollection
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' The event action is updated on the host first and then the whole event configuration is
    ''' persisted. Reversing the two calls would save the old configuration. True means only that
    ''' neither call threw, because their return values are ignored.
    ''' </summary>
    Function SaveEventAction(Device As String, EventAction As PelbeVel.mLogMessageEventAction) As Boolean Implements ISyslogServerManager.SaveEventAction
        Try
            mHostObject(Device).SaveEventaction(EventAction)
            mHostObject(Device).saveeventconfiguration()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Looks up the action for the given log message on the device's host object. Any error,
    ''' including an unknown device, returns Nothing.
    ''' </summary>
    Function getEventAction(device As String, logmessage As String) As PelbeVel.mLogMessageEventAction Implements ISyslogServerManager.getEventAction
        Try
            Return mHostObject(device).geteventaction(logmessage)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
