' Reads and controls Windows services and lists event log files on the machine reached through the
' class's mgmtScope, by running WQL queries against Win32_Service and Win32_NTEventlogFile and
' copying each returned row's properties into WindowsServiceInfo or WindowsEventlogInfo objects.
' Any service name that goes into a query passes through EscapeWqlString first. Failures are
' reported by raising the WMIError event with mServer and an error code string, and the method
' then returns Nothing, 0 or a "Not Installed" placeholder. WMIgetServicesInstallUninstall
' compares two service lists, such as two results of WMIgetAllServices, to find services that were
' added or removed.
Imports System.Management
Imports PelbeVel
Imports System.Diagnostics

Partial Public Class WMIClass

    ''' <summary>
    ''' Makes a value fit inside a single-quoted WQL literal. Backslashes are doubled before quotes
    ''' are escaped, because doing quotes first would let the backslashes they add be doubled again.
    ''' Example: O'x\y becomes O\'x\\y. Nothing is returned unchanged, and VB string concatenation
    ''' then treats it as an empty string.
    ''' </summary>
    Private Shared Function EscapeWqlString(ByVal value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("\", "\\").Replace("'", "\'")
    End Function

    ''' <summary>
    ''' Joins the decimal value of each byte with commas, so {1, 255, 16} gives "1,255,16". An empty
    ''' array gives "". A Nothing array throws inside the Try, and that is caught and also gives "".
    ''' </summary>
    Public Function getWMIItemByteArrayToString(ByVal item As Byte()) As String
        Dim strTemp As New List(Of String)
        Try
            For iLoop = 0 To item.Length - 1
                strTemp.Add(item(iLoop).ToString())
            Next
            Return String.Join(",", strTemp)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns one WindowsEventlogInfo per Win32_NTEventlogFile instance. On any error it raises
    ''' WMIError and returns Nothing rather than an empty list, so callers must check for Nothing.
    ''' </summary>
    Public Function WMIgetAllEventlogFiles() As IList(Of WindowsEventlogInfo)
        Try
            Dim wmisObjectQuery As New ObjectQuery("SELECT LogFilename, NumberOfRecords FROM Win32_NTEventlogFile")
            Dim wmiSearcher As New ManagementObjectSearcher(mgmtScope, wmisObjectQuery)
            Dim displayNameProperties As New ArrayList()
            Dim namePropresties As New ArrayList()
            Dim iLoop As Integer
            Dim newEventLogInfo As WindowsEventlogInfo
            Dim EventlogList As New List(Of WindowsEventlogInfo)

            displayNameProperties.Add("Eventlog Name")

            namePropresties.Add("LogFilename")

            ' Each ManagementObject here is one event log file row, despite the loop variable's
            ' name.
            For Each diskDrive As ManagementObject In wmiSearcher.Get()
                newEventLogInfo = New WindowsEventlogInfo
                ' Only the property names held in namePropresties are read, and the Select Case
                ' sends each name to its matching field.
                For iLoop = 0 To namePropresties.Count - 1
                    Select Case namePropresties(iLoop).ToString
                        Case "LogFilename"
                            ' Convert.ToString turns a null WMI property into an empty string, not
                            ' Nothing.
                            newEventLogInfo.LogName = Convert.ToString(diskDrive(namePropresties(iLoop).ToString()))
                        Case "NumberOfRecords"
                            newEventLogInfo.LogName = CType(Convert.ToInt64(diskDrive(namePropresties(iLoop).ToString())), String)
                    End Select
                Next
                EventlogList.Add(newEventLogInfo)
            Next
            Return EventlogList
        Catch ex As Exception
            ' The message goes to the console and is also sent through WMIError with the
            ' WINDOWS_EVENTLOG_ERROR code.
            Console.WriteLine("Error in WMIgetAllEventlogFiles " & ex.Message)
            RaiseEvent WMIError(mServer, "WINDOWS_EVENTLOG_ERROR", Nothing, "Error in WMIgetAllEventlogFiles " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds one WindowsServiceInfo per installed service, copying the six queried properties. On
    ''' any error it raises WMIError with WINDOWS_SERVICE_ERROR and returns Nothing, so an empty
    ''' list means the query succeeded and matched nothing.
    ''' </summary>
    Public Function WMIgetAllServices() As List(Of WindowsServiceInfo)
        Try
            Dim wmisObjectQuery As New ObjectQuery("SELECT DisplayName, Name, StartMode, State, Description, StartName FROM Win32_Service")
            Dim wmiSearcher As New ManagementObjectSearcher(mgmtScope, wmisObjectQuery)
            Dim displayNameProperties As New ArrayList()
            Dim namePropresties As New ArrayList()
            Dim iLoop As Integer
            Dim newServiceInfo As WindowsServiceInfo
            Dim ServiceList As New List(Of WindowsServiceInfo)

            displayNameProperties.Add("Service Display Name")
            displayNameProperties.Add("Service Name")
            displayNameProperties.Add("Start Mode")
            displayNameProperties.Add("Service State")
            displayNameProperties.Add("Description")
            displayNameProperties.Add("Username")

            ' The order here decides the order in which fields are filled for each row. The Select
            ' Case below matches on these exact strings, so a name added here needs a matching
            ' Case and must also appear in the SELECT list.
            namePropresties.Add("DisplayName")
            namePropresties.Add("Name")
            namePropresties.Add("StartMode")
            namePropresties.Add("State")
            namePropresties.Add("Description")
            namePropresties.Add("StartName")
            For Each diskDrive As ManagementObject In wmiSearcher.Get()
                newServiceInfo = New WindowsServiceInfo
                For iLoop = 0 To namePropresties.Count - 1
                    Select Case namePropresties(iLoop).ToString
                        Case "DisplayName"
                            newServiceInfo.DisplayName = Convert.ToString(diskDrive(namePropresties(iLoop).ToString()))

                        Case "Name"
                            newServiceInfo.Name = Convert.ToString(diskDrive(namePropresties(iLoop).ToString()))

                        Case "State"
                            newServiceInfo.State = Convert.ToString(diskDrive(namePropresties(iLoop).ToString()))

                        Case "StartMode"
                            newServiceInfo.StartMode = Convert.ToString(diskDrive(namePropresties(iLoop).ToString()))

                        Case "Description"
                            newServiceInfo.Description = Convert.ToString(diskDrive(namePropresties(iLoop).ToString()))

                        Case "StartName"
                            newServiceInfo.StartName = Convert.ToString(diskDrive(namePropresties(iLoop).ToString()))

                    End Select
                Next
                ServiceList.Add(newServiceInfo)
            Next
            Return ServiceList
        Catch ex As Exception
            Console.WriteLine("Error in WMIQueryServices " & ex.Message)
            RaiseEvent WMIError(mServer, "WINDOWS_SERVICE_ERROR", Nothing, "Error in WMIQueryServices " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up one service by its exact Name and returns its status, along with how long the query
    ''' took. If no service matches, or WMI fails, it still returns an object whose State is "Not
    ''' Installed" and whose Name is the requested name.
    ''' </summary>
    Public Function WMIgetWindowsServiceStatus(ByVal ServiceName As String) As WindowsServiceInfo
        Dim wmisObjectQuery As ObjectQuery
        Dim wmiSearcher As ManagementObjectSearcher
        Dim objTimeTimer As Stopwatch = New Stopwatch()
        Dim serviceStatus As WindowsServiceInfo = New WindowsServiceInfo()

        Try
            wmisObjectQuery = New ObjectQuery("SELECT DisplayName, Name, StartMode, State, Description FROM Win32_Service Where Name = '" & EscapeWqlString(ServiceName) & "'")
            wmiSearcher = New ManagementObjectSearcher(mgmtScope, wmisObjectQuery)

            ' Timing starts after the searcher is built and before Get runs the query, so
            ' ResponseTime covers running the query and reading its results.
            objTimeTimer.Reset()
            objTimeTimer.Start()

            ' Name is the key of Win32_Service, so at most one row is expected. If several rows
            ' came back, the last one would overwrite the earlier ones.
            For Each wmiService As ManagementObject In wmiSearcher.Get()
                serviceStatus.DisplayName = Convert.ToString(wmiService.Item("DisplayName"))
                serviceStatus.Name = Convert.ToString(wmiService.Item("Name"))
                serviceStatus.State = Convert.ToString(wmiService.Item("State"))
                serviceStatus.StartMode = Convert.ToString(wmiService.Item("StartMode"))
                serviceStatus.Description = Convert.ToString(wmiService.Item("Description"))
            Next
            objTimeTimer.Stop()

            serviceStatus.ResponseTime = objTimeTimer.ElapsedMilliseconds

            ' State is assigned only inside the loop, and Convert.ToString never yields Nothing. A
            ' Nothing State here therefore means no row was returned.
            If IsNothing(serviceStatus.State) Then
                serviceStatus.State = "Not Installed"
                serviceStatus.Name = ServiceName
            End If

            Return serviceStatus

        Catch ex As Exception
            Console.WriteLine("Error in WMIgetWindowsServiceStatus " & ex.Message)
            RaiseEvent WMIError(mServer, "WINDOWS_SERVICE_ERROR", Nothing, "Error in WMIgetWindowsServiceStatus " & ex.Message)
            ' An error gives the same "Not Installed" result as an absent service, but with
            ' ResponseTime 0. The WMIError event is the only thing that tells the two cases apart.
            serviceStatus.State = "Not Installed"
            serviceStatus.Name = ServiceName
            serviceStatus.ResponseTime = 0
            Return serviceStatus
        Finally
            ' Clearing these locals in Finally does not change the return value, because VB has
            ' already evaluated the Return expression before Finally runs.
            wmiSearcher = Nothing
            wmisObjectQuery = Nothing
            objTimeTimer = Nothing
            serviceStatus = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Works like WMIgetWindowsServiceStatus but also reads the executable path, the process id and
    ''' the account the service runs under.
    ''' </summary>
    Public Function WMIgetWindowsServiceStatusDetail(ByVal ServiceName As String) As WindowsServiceInfo
        Dim wmisObjectQuery As ObjectQuery
        Dim wmiSearcher As ManagementObjectSearcher
        Dim objTimeTimer As Stopwatch = New Stopwatch()
        Dim serviceStatus As WindowsServiceInfo = New WindowsServiceInfo()

        Try
            wmisObjectQuery = New ObjectQuery("SELECT DisplayName, Name, StartMode, State, Description, PathName, ProcessId, StartName FROM Win32_Service Where Name = '" & EscapeWqlString(ServiceName) & "'")
            wmiSearcher = New ManagementObjectSearcher(mgmtScope, wmisObjectQuery)

            objTimeTimer.Reset()
            objTimeTimer.Start()

            For Each wmiService As ManagementObject In wmiSearcher.Get()
                serviceStatus.DisplayName = Convert.ToString(wmiService.Item("DisplayName"))
                serviceStatus.Name = Convert.ToString(wmiService.Item("Name"))
                serviceStatus.State = Convert.ToString(wmiService.Item("State"))
                serviceStatus.StartMode = Convert.ToString(wmiService.Item("StartMode"))
                serviceStatus.Description = Convert.ToString(wmiService.Item("Description"))
                serviceStatus.PathName = Convert.ToString(wmiService.Item("PathName"))
                serviceStatus.StartName = Convert.ToString(wmiService.Item("StartName"))
                ' Convert.ToInt32 maps a null ProcessId to 0.
                serviceStatus.ProcessID = Convert.ToInt32(wmiService.Item("ProcessId"))
                ' Double quotes are removed from the whole path string, so "C:\a b\x.exe" -k
                ' becomes C:\a b\x.exe -k.
                If Not String.IsNullOrEmpty(serviceStatus.PathName) Then
                    serviceStatus.PathName = serviceStatus.PathName.Replace("""", "")
                End If
            Next
            objTimeTimer.Stop()

            serviceStatus.ResponseTime = objTimeTimer.ElapsedMilliseconds

            If IsNothing(serviceStatus.State) Then
                serviceStatus.State = "Not Installed"
                serviceStatus.Name = ServiceName
            End If

            Return serviceStatus

        Catch ex As Exception
            Console.WriteLine("Error In WMIgetWindowsServiceStatusDetail " & ex.Message)
            RaiseEvent WMIError(mServer, "WINDOWS_SERVICE_ERROR", Nothing, "Error In WMIgetWindowsServiceStatusDetail " & ex.Message)
            serviceStatus.State = "Not Installed"
            serviceStatus.Name = ServiceName
            serviceStatus.ResponseTime = 0
            Return serviceStatus
        Finally
            wmiSearcher = Nothing
            wmisObjectQuery = Nothing
            objTimeTimer = Nothing
            serviceStatus = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Compares two service snapshots by Name. It returns INSTALL entries for names found only in
    ''' ServiceList, followed by UNINSTALL entries for names found only in OldServiceList. Example:
    ''' old {A, B} and new {B, C} give [C INSTALL, A UNINSTALL]. Unchanged names give no entry, and
    ''' a Nothing list causes WMIError to be raised and Nothing to be returned.
    ''' </summary>
    Public Function WMIgetServicesInstallUninstall(ByVal ServiceList As List(Of WindowsServiceInfo), ByVal OldServiceList As List(Of WindowsServiceInfo)) As List(Of WindowsServiceInstallInfo)
        Dim NewlyInstalledList As New List(Of WindowsServiceInstallInfo) From {}
        Dim NewServiceList As New List(Of String) From {}
        Dim OldServiceNameList As New List(Of String) From {}

        Try

            NewServiceList = (From A As WindowsServiceInfo In ServiceList Select A.Name).ToList()
            OldServiceNameList = (From A As WindowsServiceInfo In OldServiceList Select A.Name).ToList()

            ' Except is a set difference that also drops duplicate names, so each added or removed
            ' name is reported once.
            Dim NewInstalledList = NewServiceList.Except(OldServiceNameList).ToList()
            Dim NewUninstalledList = OldServiceNameList.Except(NewServiceList).ToList()
            If NewInstalledList.Count > 0 Then
                For Each sName As String In NewInstalledList
                    ' The name came from ServiceList, so First always finds a match. If the name
                    ' appears more than once, the first entry supplies the details.
                    Dim sServiceInfo = (From A As WindowsServiceInfo In ServiceList Where A.Name = sName).First
                    Dim newInstalledService As New WindowsServiceInstallInfo
                    newInstalledService.Description = sServiceInfo.Description
                    newInstalledService.Name = sServiceInfo.Name
                    newInstalledService.DisplayName = sServiceInfo.DisplayName
                    newInstalledService.StartMode = sServiceInfo.StartMode
                    newInstalledService.State = sServiceInfo.State
                    newInstalledService.InstallState = WindowsServiceInstallState.INSTALL
                    NewlyInstalledList.Add(newInstalledService)
                Next
            End If
            If NewUninstalledList.Count > 0 Then
                For Each sName As String In NewUninstalledList
                    ' The details of a removed service are taken from the old snapshot, because
                    ' the new one no longer has it.
                    Dim sServiceInfo = (From A As WindowsServiceInfo In OldServiceList Where A.Name = sName).First
                    Dim newInstalledService As New WindowsServiceInstallInfo
                    newInstalledService.Description = sServiceInfo.Description
                    newInstalledService.Name = sServiceInfo.Name
                    newInstalledService.DisplayName = sServiceInfo.DisplayName
                    newInstalledService.StartMode = sServiceInfo.StartMode
                    newInstalledService.State = sServiceInfo.State
                    newInstalledService.InstallState = WindowsServiceInstallState.UNINSTALL
                    NewlyInstalledList.Add(newInstalledService)
                Next
            End If
            Return NewlyInstalledList
        Catch ex As Exception
            RaiseEvent WMIError(mServer, "SERVICES_INSTALL_UNINSTALL", Nothing, ex.Message.ToString)
            Return Nothing
        Finally
            NewServiceList = Nothing
            OldServiceNameList = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up one service by Name and copies five properties through a name-driven Select Case.
    ''' Unlike WMIgetWindowsServiceStatus, it adds no "Not Installed" fallback: when nothing
    ''' matches, the fields keep their initial values, and on error it returns Nothing.
    ''' </summary>
    Public Function oldWMIgetWindowsServiceStatus(ByVal ServiceName As String) As WindowsServiceInfo

        Dim wmisObjectQuery As ObjectQuery
        Dim wmiSearcher As ManagementObjectSearcher
        Dim displayNameProperties As New ArrayList
        Dim iLoop As Integer
        Dim objTimeTimer As Stopwatch = New Stopwatch()
        Dim serviceStatus As WindowsServiceInfo = New WindowsServiceInfo()

        Try

            wmisObjectQuery = New ObjectQuery("Select DisplayName, Name, StartMode, State, Description FROM Win32_Service Where Name = '" & EscapeWqlString(ServiceName) & "'")
            wmiSearcher = New ManagementObjectSearcher(mgmtScope, wmisObjectQuery)

            displayNameProperties.Add("DisplayName")
            displayNameProperties.Add("Name")
            displayNameProperties.Add("StartMode")
            displayNameProperties.Add("State")
            displayNameProperties.Add("Description")

            objTimeTimer.Reset()
            objTimeTimer.Start()

            For Each wmiService As ManagementObject In wmiSearcher.Get()
                ' Each property name in displayNameProperties is sent to its field by the Select
                ' Case, so the list and the Case labels must stay in step.
                For iLoop = 0 To displayNameProperties.Count - 1
                    Select Case displayNameProperties(iLoop).ToString
                        Case "DisplayName"
                            serviceStatus.DisplayName = Convert.ToString(wmiService(displayNameProperties(iLoop).ToString()))

                        Case "Name"
                            serviceStatus.Name = Convert.ToString(wmiService(displayNameProperties(iLoop).ToString()))

                        Case "State"
                            serviceStatus.State = Convert.ToString(wmiService(displayNameProperties(iLoop).ToString()))

                        Case "StartMode"
                            serviceStatus.StartMode = Convert.ToString(wmiService(displayNameProperties(iLoop).ToString()))

                        Case "Description"
                            serviceStatus.Description = Convert.ToString(wmiService(displayNameProperties(iLoop).ToString()))

                    End Select
                Next
            Next
            objTimeTimer.Stop()

            serviceStatus.ResponseTime = objTimeTimer.ElapsedMilliseconds

            Return serviceStatus

        Catch ex As Exception
            Console.WriteLine("Error in WMIgetWindowsServiceStatus " & ex.Message)
            RaiseEvent WMIError(mServer, "WINDOWS_SERVICE_ERROR", Nothing, "Error in WMIgetWindowsServiceStatus " & ex.Message)
            Return Nothing
        Finally
            wmiSearcher = Nothing
            wmisObjectQuery = Nothing
            displayNameProperties = Nothing
            objTimeTimer = Nothing
            serviceStatus = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Calls the WMI StopService method on the service whose Name matches, and returns that
    ''' method's numeric result. The loop returns on the first match. If nothing matches, or an
    ''' exception occurs, the result is 0, and only exceptions raise WMIError.
    ''' </summary>
    Public Function WMIStopWindowsService(ByVal ServiceName As String) As Integer
        Dim wmisObjectQuery As ObjectQuery
        Dim wmiSearcher As ManagementObjectSearcher

        Try

            wmisObjectQuery = New ObjectQuery("SELECT * FROM Win32_Service Where Name = '" & EscapeWqlString(ServiceName) & "'")

            wmiSearcher = New ManagementObjectSearcher(mgmtScope, wmisObjectQuery)

            For Each wmiService As ManagementObject In wmiSearcher.Get()
                ' InvokeMethod returns the method's ReturnValue boxed as an Object, and CInt
                ' converts it to Integer.
                Return CInt(wmiService.InvokeMethod("StopService", Nothing))
            Next
            Return 0
        Catch ex As Exception
            RaiseEvent WMIError(mServer, "WINDOWS_SERVICE_ERROR", Nothing, "Error in WMIStopWindowsService " & ex.Message)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as WMIStopWindowsService but calls StartService. If no service matches, the
    ''' result is 0, the same value the call itself would return, and no event is raised. An
    ''' exception also returns 0 but raises WMIError.
    ''' </summary>
    Public Function WMIStartWindowsService(ByVal ServiceName As String) As Integer
        Dim wmisObjectQuery As ObjectQuery
        Dim wmiSearcher As ManagementObjectSearcher

        Try

            wmisObjectQuery = New ObjectQuery("SELECT * FROM Win32_Service Where Name = '" & EscapeWqlString(ServiceName) & "'")

            wmiSearcher = New ManagementObjectSearcher(mgmtScope, wmisObjectQuery)

            For Each wmiService As ManagementObject In wmiSearcher.Get()
                Return CInt(wmiService.InvokeMethod("StartService", Nothing))
            Next
            Return 0
        Catch ex As Exception
            RaiseEvent WMIError(mServer, "WINDOWS_SERVICE_ERROR", Nothing, "Error in WMIStartWindowsService " & ex.Message)
            Return 0
        End Try
    End Function


End Class
