Imports NSMSTeams
Imports System.Web.Script.Serialization
Imports fgdblogging
Imports System.Security.Cryptography
Imports nsvmware
Imports Newtonsoft.Json.Linq
Imports NSPIXActions
Imports System.Threading
Imports System.ServiceModel
Imports System.Xml.Serialization
Imports System.Management.Automation
Imports Newtonsoft.Json
Imports System.DirectoryServices
Imports NSSnmpInfo
Imports System.DirectoryServices.Protocols
Imports System.Net
Imports System.Net.Mail
Imports System.ComponentModel
Imports Oracle.ManagedDataAccess.Client
Imports System.Security.Principal
Imports System.Runtime.InteropServices
Imports MySql.Data.MySqlClient
Imports RedFishApi
Imports NSslackClient
Imports ObtaVia.mdConfig


Partial Friend Class CustomerManager
    Inherits MarshalByRefObject
    Implements PelbeVel.ISyslogServerManager

    ''' <summary>
    ''' Stores the interval on the shared ServerDBlog object and reports True; False comes back only
    ''' if assigning the property throws, so the value itself is not range-checked here.
    ''' </summary>
    Public Function SetDBLogTimerInterval(Interval As Integer) As Boolean Implements PelbeVel.ISyslogServerManager.SetDBLogTimerInterval

        Try

            mdDefaults.ServerDBlog.QueueTimerInterval = Interval

            Return True
        Catch ex As Exception

            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the live timer flag from ServerDBlog; the empty Catch lets the function fall off its
    ''' end, which in Visual Basic yields the Boolean default False, so a failure reads the same as
    ''' a stopped timer.
    ''' </summary>
    Public Function getDBLogTimerState() As Boolean Implements PelbeVel.ISyslogServerManager.getDBLogTimerState


        Try

            Return mdDefaults.ServerDBlog.dbQueueTimerState
        Catch ex As Exception

        End Try
    End Function


    ''' <summary>
    ''' Writes the flag straight through to ServerDBlog; True means only that the assignment did not
    ''' throw, not that the timer actually changed state.
    ''' </summary>
    Public Function setDBLogTimerState(State As Boolean) As Boolean Implements PelbeVel.ISyslogServerManager.setDBLogTimerState

        Try

            mdDefaults.ServerDBlog.dbQueueTimerState = State

            Return True

        Catch ex As Exception

            Return False
        End Try
    End Function


    Public Function setDebugLogFileTimerState(State As Boolean) As Boolean Implements PelbeVel.ISyslogServerManager.setDebugLogFileTimerState

    End Function

    ''' <summary>
    ''' Reads the interval from the file-log object in mdConfig; on an exception the empty Catch
    ''' makes the function return the Integer default 0.
    ''' </summary>
    Public Function getLogfileTimerInterval() As Integer Implements PelbeVel.ISyslogServerManager.getLogfileTimerInterval

        Try

            Return mdConfig.dbFilelog.LogfileTimerInterval
        Catch ex As Exception

        End Try
    End Function


    ''' <summary>
    ''' Counterpart of getLogfileTimerInterval, writing the same dbFilelog property, so a value set
    ''' here is what that getter returns afterwards.
    ''' </summary>
    Public Function setLogfileTimerInterval(Interval As Integer) As Boolean Implements PelbeVel.ISyslogServerManager.setLogfileTimerInterval

        Try
            mdConfig.dbFilelog.LogfileTimerInterval = Interval
            Return True
        Catch ex As Exception

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Pushes one timer state to every host held in mdConfig.mHostObject; the result is True only
    ''' after the loop finishes over a non-empty collection, and an empty collection or an exception
    ''' both fall through to the Boolean default False.
    ''' </summary>
    Public Function setLogfileTimerStateOnAllDevices(state As Boolean) As Boolean Implements PelbeVel.ISyslogServerManager.setLogfileTimerStateOnAllDevices

        Try

            ' With zero hosts the If is skipped and nothing sets a return value, so the caller
            ' sees False even though there was nothing to fail.
            If mdConfig.mHostObject.Count > 0 Then
                Dim aEntry As DictionaryEntry

                For Each entry As DictionaryEntry In mdConfig.mHostObject

                    aEntry = entry

                    ' Each host is looked up again by the ipaddress of its entry value, resolved
                    ' through late binding at run time, so this relies on every host being stored
                    ' under its own ipaddress; if one lookup or assignment throws, hosts already
                    ' visited keep the new state while the caller gets False.
                    mdConfig.mHostObject(aEntry.Value.ipaddress).setlogfiletimerstate = state

                Next

                Return True

            End If


        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Returns the connection error count kept by ServerDBlog, or 0 when reading it throws, which
    ''' cannot be told apart from a real count of zero.
    ''' </summary>
    Public Function getDBErrorConnectionAttempts() As Integer Implements PelbeVel.ISyslogServerManager.getDBErrorConnectionAttempts
        Try

            Return mdDefaults.ServerDBlog.DBLogQueueErrorConnectionAttempts

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Asks ServerDBlog to reconnect to the database and passes on its Boolean outcome; an
    ''' exception during the attempt gives False.
    ''' </summary>
    Public Function RetryDBConnectionAttempt() As Boolean Implements PelbeVel.ISyslogServerManager.RetryDBConnectionAttempt
        Try

            Return mdDefaults.ServerDBlog.RetryDatabaseConnectWithReturn()

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Reads the command timeout from the shared ServerConfiguration; 0 is returned if that read
    ''' throws.
    ''' </summary>
    Public Function getDBCommandTimeout() As Integer Implements PelbeVel.ISyslogServerManager.getDBCommandTimeout

        Try

            Return mdConfig.ServerConfiguration.DSN_CommandTimeout
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' As a Sub it gives the caller no result, and the empty Catch means a failed assignment goes
    ''' unreported.
    ''' </summary>
    Public Sub setDBCommandTimeout(Timeout As Integer) Implements PelbeVel.ISyslogServerManager.setDBCommandTimeout

        Try

            mdConfig.ServerConfiguration.DSN_CommandTimeout = Timeout

        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Returns the folder used for the file-based DB queue, or Nothing when reading it throws.
    ''' </summary>
    Public Function getDBFileQueuePath() As String Implements PelbeVel.ISyslogServerManager.getDBFileQueuePath
        Try

            Return mdDefaults.ServerDBlog.DBFileQueueFolder
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Passes on the tick value from ServerDBlog as the String result; Nothing comes back on an
    ''' exception.
    ''' </summary>
    Public Function getDBLastFileQueueTick() As String Implements PelbeVel.ISyslogServerManager.getDBLastFileQueueTick

        Try
            Return mdDefaults.ServerDBlog.DBFileDataCounterTicks
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' The counter is converted with CStr before it leaves, so a counter of 42 reaches the caller
    ''' as "42"; Nothing is returned on failure.
    ''' </summary>
    Public Function getDBFileDataWriteQueueCounter() As String Implements PelbeVel.ISyslogServerManager.getDBFileDataWriteQueueCounter

        Try
            Return CStr(mdDefaults.ServerDBlog.FileQueueWriteDataCounter)
        Catch ex As Exception

        End Try
    End Function


    ''' <summary>
    ''' Returns the global return-file counter from ServerDBlog as a String, or Nothing if reading
    ''' it throws.
    ''' </summary>
    Public Function getDBGlobalReturnFileCounter() As String Implements PelbeVel.ISyslogServerManager.getDBGlobalReturnFileCounter

        Try
            Return mdDefaults.ServerDBlog.GlobalReturnFileCounter
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Exposes the same counter that SetDBQueueFileDataCounter writes; an exception yields 0.
    ''' </summary>
    Public Function getDBQueueFileDataCounter() As Long Implements PelbeVel.ISyslogServerManager.getDBQueueFileDataCounter

        Try
            Return mdDefaults.ServerDBlog.DBQueueFileDataCounter

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Unlike most members here, a failure is reported to ServerDBLog_ErrorHandler with the method
    ''' name and exception message before the function falls through and returns Nothing.
    ''' </summary>
    Public Function getDBStatistics() As System.Array Implements PelbeVel.ISyslogServerManager.getDBStatistics
        Try

            Dim aStatistics As System.Array

            aStatistics = mdDefaults.ServerDBlog.getdbStatistics()


            Return aStatistics

        Catch ex As Exception
            ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("getDBStatistics", ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Same pattern as getDBStatistics but for the queue buffer figures, reporting failures under
    ''' its own method name so log entries show which call failed.
    ''' </summary>
    Public Function getDBQueueBufferStatistics() As System.Array Implements PelbeVel.ISyslogServerManager.getDBQueueBufferStatistics
        Try

            Dim aStatistics As System.Array

            aStatistics = mdDefaults.ServerDBlog.getdbQueueBufferStats()


            Return aStatistics

        Catch ex As Exception
            ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("getDBQueueBufferStatistics", ex.Message)

        End Try

    End Function


    ''' <summary>
    ''' Reads the queue counter that setQueuecounter writes; returns 0 if the read throws.
    ''' </summary>
    Public Function getQueuecounter() As Long Implements PelbeVel.ISyslogServerManager.getQueueCounter

        Try
            Return mdDefaults.ServerDBlog.Queuecounter
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Overwrites the queue counter with any value, including 0 to reset it; errors are swallowed
    ''' and nothing is returned.
    ''' </summary>
    Public Sub setQueuecounter(Counter As Long) Implements PelbeVel.ISyslogServerManager.setQueueCounter
        Try

            mdDefaults.ServerDBlog.Queuecounter = Counter


        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Returns the queue count of the debug file log held in mdConfig, or 0 on an exception.
    ''' </summary>
    Public Function getDebugLogQueueCount() As Integer Implements PelbeVel.ISyslogServerManager.getDebugLogQueueCount
        Try

            Return mdConfig.dbFilelog.LogQueueCount
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Hands one queue item from a remote caller to PutToDBQueueRemote and mirrors its Boolean
    ''' result; an exception inside the queue call also ends as False.
    ''' </summary>
    Public Function PutDBQueueDataToDBQueue(QueueData As PelbeVel.DbQueueData) As Boolean Implements PelbeVel.ISyslogServerManager.PutDBQueueDataToDBQueue
        Try

            If mdDefaults.ServerDBlog.PutToDBQueueRemote(QueueData) Then

                Return True
            Else
                Return False

            End If

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Returns the syslog write figures from the shared statistics object, with an explicit Nothing
    ''' when gathering them throws.
    ''' </summary>
    Public Function getServerSyslogWrites() As System.Array Implements PelbeVel.ISyslogServerManager.getServerSyslogWrites
        Try

            Return mdDefaults.mStatistics.getServerStatsSyslogWrites()


        Catch ex As Exception
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Writes the tick count that getDBQueueFileDataCounter later reads back.
    ''' </summary>
    Public Sub SetDBQueueFileDataCounter(CounterTicks As Long) Implements PelbeVel.ISyslogServerManager.SetDBQueueFileDataCounter

        Try

            mdDefaults.ServerDBlog.DBQueueFileDataCounter = CounterTicks

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Forwards the stop request to ServerDBlog; the caller is not told whether it succeeded.
    ''' </summary>
    Public Sub StopCheckFileLogData() Implements PelbeVel.ISyslogServerManager.StopCheckFileLogData

        Try

            mdDefaults.ServerDBlog.StopCheckFileLogData()

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Device is used as the key into mHostObject; any failure in the lookup or in reading the
    ''' stats leaves the function to return Nothing.
    ''' </summary>
    Public Function getPIXConnectionStatsCount(Device As String) As System.Array Implements PelbeVel.ISyslogServerManager.getPIXConnectionStatsCount


        Try

            Return mdConfig.mHostObject(Device).getPIXStatsConnectionTimerStats ' Array

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Returns whatever getFirstStatsDataEntry gives for the device, or Nothing on an exception.
    ''' </summary>
    Public Function getFirstLastStatsData(device As String) As String Implements PelbeVel.ISyslogServerManager.getFirstLastStatsData

        Try

            Return mdDefaults.ServerDBlog.getFirstStatsDataEntry(device)

        Catch ex As Exception

        End Try


    End Function

    ''' <summary>
    ''' Passes the range bounds through unchanged, so any format or ordering check on IPnetStart and
    ''' IPnetEnd happens inside ServerDBlog; False on failure or exception.
    ''' </summary>
    Public Function CreateIPnetRange(device As String, description As String, IPnetStart As String, IPnetEnd As String) As Boolean Implements PelbeVel.ISyslogServerManager.CreateIPnetRange

        Try

            If mdDefaults.ServerDBlog.CreateIPnetRange(device, description, IPnetStart, IPnetEnd) Then
                Return True
            Else
                Return False

            End If


        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Persists an edited range record through ServerDBlog and returns its result, with False if
    ''' the call throws.
    ''' </summary>
    Public Function UpdateIPNetRange(Netrange As PelbeVel.ReportInternIPData) As Boolean Implements PelbeVel.ISyslogServerManager.UpdateIPNetRange

        Try

            Return mdDefaults.ServerDBlog.UpdateIPNetRange(Netrange)

        Catch ex As Exception

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the ranges stored for one device as a DataSetData, or Nothing when the query throws.
    ''' </summary>
    Public Function GetIPNetRangesFromDevice(Device As String) As PelbeVel.DataSetData Implements PelbeVel.ISyslogServerManager.GetIPNetRangesFromDevice

        Try

            Dim aArrayList As PelbeVel.DataSetData


            aArrayList = mdDefaults.ServerDBlog.GetIPNetRangesFromDevice(Device)

            Return aArrayList

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Loads every stored range into one collection; a failure returns Nothing rather than an empty
    ''' collection, so callers need a null check.
    ''' </summary>
    Public Function GetAllIPNetRanges() As PelbeVel.ReportIPnetCollection Implements PelbeVel.ISyslogServerManager.GetAllIPNetRanges


        Try

            Dim aArrayList As PelbeVel.ReportIPnetCollection


            aArrayList = mdDefaults.ServerDBlog.GetAllIPNetRanges()

            Return aArrayList

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Fetches a single range by its ID from ServerDBlog; Nothing on an exception.
    ''' </summary>
    Public Function getIPNetRangeByID(ID As Integer) As PelbeVel.ReportInternIPData Implements PelbeVel.ISyslogServerManager.getIPNetRangeByID

        Try

            Dim aIPNet As PelbeVel.ReportInternIPData

            aIPNet = mdDefaults.ServerDBlog.GetIPNetRangeByID(ID)

            Return aIPNet

        Catch ex As Exception

        End Try

    End Function
    ''' <summary>
    ''' The device is given as a Long here, not as the String key used by the in-memory host
    ''' methods; the DataSetData from ServerDBlog is returned, or Nothing on failure.
    ''' </summary>
    Public Function getAllLogfilesByDevice(device As Long) As PelbeVel.DataSetData Implements PelbeVel.ISyslogServerManager.getAllLogfilesByDevice

        Try


            Dim aLogfileList As PelbeVel.DataSetData

            aLogfileList = mdDefaults.ServerDBlog.getLogfilesByDevice(device)


            Return aLogfileList

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Same lookup as getAllLogfilesByDevice but typed as a list of archive status entries; Nothing
    ''' on failure.
    ''' </summary>
    Public Function getAllLogfilesByDeviceByList(Device As Long) As Collections.Generic.List(Of PelbeVel.LogfileArchiveStatus) Implements PelbeVel.ISyslogServerManager.getAllLogfilesByDeviceByList
        Try


            Dim aLogfileList As Collections.Generic.List(Of PelbeVel.LogfileArchiveStatus)

            aLogfileList = mdDefaults.ServerDBlog.getLogFilesByDeviceByList(Device)

            Return aLogfileList

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Returns the groups as a collection from ServerDBlog; getAllDeviceGroupsList offers the same
    ''' data as a generic list.
    ''' </summary>
    Public Function GetAllDeviceGroups() As PelbeVel.DeviceGroupCollection Implements PelbeVel.ISyslogServerManager.GetAllDeviceGroups

        Try


            Return mdDefaults.ServerDBlog.GetAllDeviceGroups()

        Catch ex As Exception

        End Try
    End Function
    Public Function getAllDeviceGroupsList() As System.Collections.Generic.List(Of PelbeVel.DeviceGroupData) Implements PelbeVel.ISyslogServerManager.getAllDeviceGroupsList

        Try


            Return mdDefaults.ServerDBlog.GetAllDeviceGroupsList()

        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Looks up one group by ID in ServerDBlog, returning Nothing on an exception.
    ''' </summary>
    Public Function getDeviceGroup(DeviceGroupId As Integer) As PelbeVel.DeviceGroupData Implements PelbeVel.ISyslogServerManager.GetDeviceGroup


        Try


            Return mdDefaults.ServerDBlog.GetDeviceGroup(DeviceGroupId)

        Catch ex As Exception

        End Try

    End Function

    Public Function getAllMonitorListsFromServer() As System.Collections.Generic.List(Of PelbeVel.MonitorListInfo) Implements PelbeVel.ISyslogServerManager.getAllMonitorListsFromServer

        Try


            Return mdDefaults.ServerDBlog.GetAllMonitorLists()

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Replaces the whole content of a monitor list: every entry is first checked to split into at
    ''' least three "/" parts, then the list is emptied and rebuilt, so a malformed entry rejects
    ''' the call before anything is removed.
    ''' </summary>
    Public Function UpdateMonitorList(MonitorListID As Integer, Monitors As System.Collections.ArrayList) As Boolean Implements PelbeVel.ISyslogServerManager.UpdateMonitorList

        Try

            If Not IsNothing(Monitors) Then

                For Each Monitor As String In Monitors
                    ' For example "x/5/2" splits into three parts and passes, while "x/5" has two
                    ' and returns False with the list untouched.
                    If Split(Monitor, "/").Length < 3 Then Return False
                Next

                ' Part 0 is passed as text and parts 1 and 2 through CInt, so "x/5/2" becomes
                ' AddMonitorToMonitorList(ID, 5, 2, "x"); a non-numeric part makes CInt throw
                ' after the list was already cleared, and the Catch then returns False.
                If mdDefaults.ServerDBlog.RemoveAllMonitorsFromMonitorList(MonitorListID) Then
                    For Each Monitor As String In Monitors

                        Dim aArray() As String = Split(Monitor, "/")
                        If aArray.Length > 0 Then


                            ' Entries already present are skipped, so a duplicate in the input is
                            ' added only once; if an add fails the method returns False with the
                            ' list only partly rebuilt.
                            If mdDefaults.ServerDBlog.checkIfMonitorExistInMonitorlist(MonitorListID, CInt(aArray(1)), CInt(aArray(2)), aArray(0)) Then

                            Else

                                If Not mdDefaults.ServerDBlog.AddMonitorToMonitorList(MonitorListID, CInt(aArray(1)), CInt(aArray(2)), aArray(0)) Then
                                    Return False
                                End If
                            End If
                        Else
                            Return False

                        End If

                    Next

                    Return True
                Else
                    ' Returning Nothing from a Boolean function gives False, so a failed clearing
                    ' step reports False; an empty Monitors list passes validation and leaves the
                    ' list cleared with True.
                    Return Nothing

                End If
            End If
        Catch ex As Exception
            Return False

        End Try
    End Function
    Public Function UpdateMonitorListInfo(MonitorList As PelbeVel.MonitorListInfo) As Boolean Implements PelbeVel.ISyslogServerManager.UpdateMonitorListInfo
        Try


            Return mdDefaults.ServerDBlog.UpdateMonitorListInfo(MonitorList)


        Catch ex As Exception

            Return False

        End Try
    End Function

    ''' <summary>
    ''' Creates a list with the given description and returns the Integer from ServerDBlog; 0 is
    ''' returned if the call throws.
    ''' </summary>
    Public Function CreateMonitorList(GroupDescription As String) As Integer Implements PelbeVel.ISyslogServerManager.CreateMonitorList
        Try


            Return mdDefaults.ServerDBlog.CreateMonitorList(GroupDescription)

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Adds entries without clearing the list first and without the up-front format check that
    ''' UpdateMonitorList makes, so entries before a bad one stay added.
    ''' </summary>
    Public Function AddMonitorsToMonitorList(MonitorListID As Integer, Monitors As System.Collections.ArrayList) As Boolean Implements PelbeVel.ISyslogServerManager.AddMonitorsToMonitorList

        Try


            If Not IsNothing(Monitors) Then

                For Each Monitor As String In Monitors

                    Dim aArray() As String = Split(Monitor, "/")
                    If aArray.Length > 0 Then


                        ' An entry with fewer than three parts throws on aArray(1) or aArray(2),
                        ' which the Catch turns into False.
                        If mdDefaults.ServerDBlog.checkIfMonitorExistInMonitorlist(MonitorListID, CInt(aArray(1)), CInt(aArray(2)), aArray(0)) Then


                        Else
                            If Not mdDefaults.ServerDBlog.AddMonitorToMonitorList(MonitorListID, CInt(aArray(1)), CInt(aArray(2)), aArray(0)) Then
                                Return False
                            End If
                        End If
                    Else

                        Return False

                    End If

                Next

                Return True
            Else
                Return False

            End If

        Catch ex As Exception
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Returns the stored items of one monitor list, or Nothing when the query throws.
    ''' </summary>
    Public Function getMonitorsFromMonitorList(MonitorListID As Integer) As System.Collections.Generic.List(Of PelbeVel.MonitorListItem) Implements PelbeVel.ISyslogServerManager.getMonitorsFromMonitorList

        Try


            Dim aMonitorlistItem As Collections.Generic.List(Of PelbeVel.MonitorListItem)

            aMonitorlistItem = mdDefaults.ServerDBlog.GetAllMonitorsFromList(MonitorListID)

            Return aMonitorlistItem

        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Returns the device strings referenced by a monitor list, or Nothing on an exception.
    ''' </summary>
    Public Function getDeviceIPsFromMonitorList(MonitorListID As Integer) As System.Collections.Generic.List(Of String) Implements PelbeVel.ISyslogServerManager.getDeviceIPsFromMonitorList

        Try


            Dim aDeviceList As Collections.Generic.List(Of String)

            aDeviceList = mdDefaults.ServerDBlog.GetAllDevicesFromList(MonitorListID)

            Return aDeviceList

        Catch ex As Exception

        End Try
    End Function
    Public Function getMonitorListInfo(MonitorListID As Integer) As PelbeVel.MonitorListInfo Implements PelbeVel.ISyslogServerManager.getMonitorListInfo

        Try


            Return mdDefaults.ServerDBlog.GetMonitorListInfo(MonitorListID)

        Catch ex As Exception

        End Try


    End Function
    ''' <summary>
    ''' Creates the group through ServerDBlog and returns its result; DeviceType and
    ''' BindToDeviceType are passed on unchanged.
    ''' </summary>
    Public Function CreateDeviceGroup(GroupDescription As String, DeviceType As Integer, BindToDeviceType As Boolean) As Boolean Implements PelbeVel.ISyslogServerManager.CreateDeviceGroup

        Try


            Return mdDefaults.ServerDBlog.CreateDeviceGroup(GroupDescription, DeviceType, BindToDeviceType)

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Moves every in-memory host whose group equals DeviceGroup to ToDeviceGroup; no ServerDBlog
    ''' call is made here, and True is returned even when no host matched.
    ''' </summary>
    Public Function ChangeDeviceGroupOnDevices(DeviceGroup As Integer, ToDeviceGroup As Integer) As Boolean Implements PelbeVel.ISyslogServerManager.ChangeDeviceGroupOnDevices

        Try
            For Each entry As DictionaryEntry In mdConfig.mHostObject

                If mdConfig.mHostObject(entry.Value.ipaddress).Devicegroup = DeviceGroup Then

                    mdConfig.mHostObject(entry.Value.ipaddress).DeviceGroup = ToDeviceGroup

                End If
            Next
            Return True
        Catch ex As Exception

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets the group of one in-memory host; an unknown Device key or a failing setter gives False.
    ''' </summary>
    Public Function ChangeDeviceGroupOnDevice(Device As String, DeviceGroup As Integer) As Boolean Implements PelbeVel.ISyslogServerManager.ChangeDeviceGroupOnDevice

        Try

            mdConfig.mHostObject(Device).Devicegroup = DeviceGroup
            Return True
        Catch ex As Exception

            Return False
        End Try
    End Function


    Public Function UpdateDeviceGroup(GroupID As Integer, GroupDescription As String) As Boolean Implements PelbeVel.ISyslogServerManager.UpdateDeviceGroup
        Try


            Return mdDefaults.ServerDBlog.UpdateDeviceGroup(GroupID, GroupDescription)

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' The new host name is written to the in-memory host before saving, so if UpdateDeviceSettings
    ''' returns False or throws, memory keeps the new name while the stored settings may not.
    ''' </summary>
    Public Function renameDevice(Device As String, HostName As String) As Boolean Implements PelbeVel.ISyslogServerManager.renameDevice

        Try

            mdConfig.mHostObject(Device).Hostname = HostName

            ' The settings saved are the host's DeviceConfiguration cast to DeviceSettings, so the
            ' rename only persists if Hostname is reflected in that object.
            If mdDefaults.ServerDBlog.UpdateDeviceSettings(Device, CType(mdConfig.mHostObject(Device).DeviceConfiguration, PelbeVel.DeviceSettings)) Then

                Return True
            Else

                Return False
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the group through ServerDBlog only; in-memory hosts are left as they are, and
    ''' ChangeDeviceGroupOnDevices is the shown way to move hosts to another group.
    ''' </summary>
    Public Function DeleteDeviceGroup(GroupID As Integer) As Boolean Implements PelbeVel.ISyslogServerManager.DeleteDeviceGroup
        Try


            Return mdDefaults.ServerDBlog.DeleteDeviceGroup(GroupID)

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Deletes one range by ID and returns the ServerDBlog result, or False if that call throws.
    ''' </summary>
    Public Function DeleteIPnet(IPnetID As Integer) As Boolean Implements PelbeVel.ISyslogServerManager.DeleteIPnet
        Try

            Return mdDefaults.ServerDBlog.DeleteIPnet(IPnetID)

        Catch ex As Exception

        End Try
    End Function


    ''' <summary>
    ''' The client is created before the Try so the Catch can still close it; server and credentials
    ''' must be set before Login, and Upload runs only after a successful login.
    ''' </summary>
    Function RemoteManagement_UploadFileToServer(Server As String, Username As String, Password As String, Filename As String) As Boolean Implements PelbeVel.ISyslogServerManager.RemoteManagement_UploadFileToServer

        Dim aFtpClient As New NeoSecTransfer.FtpClient

        Try



            aFtpClient.Server = Server
            aFtpClient.Username = Username
            aFtpClient.Password = Password

            aFtpClient.Login()
            aFtpClient.Upload(Filename)
            aFtpClient.Close()
            Return True

        Catch ex As Exception
            ' Close is wrapped in its own Try so a failure while closing an already broken
            ' connection cannot escape, and the caller always gets False after any error.
            Try
                aFtpClient.Close()
            Catch
            End Try
            Return False

        End Try

    End Function




End Class
