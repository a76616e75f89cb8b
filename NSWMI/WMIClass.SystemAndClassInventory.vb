' Reads one computer's inventory over WMI through the class's shared mgmtScope: memory and paging
' figures, OS and hardware identity strings, logical disks, raw performance counter classes with
' their instances and counters, and running processes. Each method runs a WQL query or binds a
' ManagementClass against mgmtScope, walks the results and maps them to a number, a string or
' PelbeVel data objects. Most methods catch any exception, raise WMIError with mServer and a
' message, and return 0, "" or Nothing. The logical-disk, counter-list and qualifier helpers
' return without raising the event. No method depends on another having run first.
Imports System.Management
Imports PelbeVel

Partial Public Class WMIClass

#Region "WMI Properties"

#End Region

    ''' <summary>
    ''' Win32_OperatingSystem reports SizeStoredInPagingFiles in kilobytes, and multiplying by 1024
    ''' turns it into bytes, e.g. 4194304 KB gives 4294967296. The loop keeps the value of the last
    ''' instance returned. An empty result and a caught exception both return 0, so only the
    ''' WMIError event tells them apart.
    ''' </summary>
    Function WMIgetTotalPageFile() As Long
        Dim oq As System.Management.ObjectQuery
        Try
            Dim totalSizeInPagingFiles As Long
            oq = New System.Management.ObjectQuery("Select SizeStoredInPagingFiles from Win32_OperatingSystem")
            Using query As New ManagementObjectSearcher(mgmtScope, oq)
                Dim queryCollection As ManagementObjectCollection = query.Get
                Dim m As ManagementObject
                For Each m In queryCollection
                    ' The value is converted to Long before it is multiplied, so the scaling is
                    ' done in 64-bit arithmetic.
                    totalSizeInPagingFiles = CType(m("SizeStoredInPagingFiles"), Long) * 1024
                    m.Dispose()
                Next
            End Using
            Return totalSizeInPagingFiles
        Catch ex As Exception
            RaiseEvent WMIError(mServer, "WMI_ERROR", Nothing, "Error in WMIgetTotalPageFile " + ex.Message)
            Return 0
        Finally
            oq = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Win32_PageFileUsage has one instance per page file, and each pass overwrites the variable.
    ''' With two page files, only the CurrentUsage of the one enumerated last is returned, not their
    ''' sum. The value is returned unscaled, unlike the Win32_OperatingSystem figures in the
    ''' neighbouring methods.
    ''' </summary>
    Function WMIgetTotalPageFileUsage() As Long
        Dim oq As System.Management.ObjectQuery
        Try
            Dim currentUsageInPagingFiles As Long
            oq = New System.Management.ObjectQuery("Select CurrentUsage from Win32_PageFileUsage")
            Using query As New ManagementObjectSearcher(mgmtScope, oq)
                Dim queryCollection As ManagementObjectCollection = query.Get
                Dim m As ManagementObject
                For Each m In queryCollection
                    currentUsageInPagingFiles = CType(m("CurrentUsage"), Long)
                    m.Dispose()
                Next
            End Using
            Return currentUsageInPagingFiles
        Catch ex As Exception
            RaiseEvent WMIError(mServer, "WMI_ERROR", Nothing, "Error in WMIgetTotalPageFileUsage " + ex.Message)
            Return 0
        Finally
            oq = Nothing
        End Try
    End Function


    ''' <summary>
    ''' This has the same shape as WMIgetTotalPageFile. FreeSpaceInPagingFiles comes in kilobytes
    ''' and is returned in bytes, so 1000 KB becomes 1024000.
    ''' </summary>
    Function WMIgetFreeSpaceInPagingFiles() As Long
        Dim oq As System.Management.ObjectQuery
        Try

            Dim totalFreeSpaceInPagingFiles As Long
            oq = New System.Management.ObjectQuery("Select FreeSpaceInPagingFiles from Win32_OperatingSystem")
            Using query As New ManagementObjectSearcher(mgmtScope, oq)
                Dim queryCollection As ManagementObjectCollection = query.Get
                Dim m As ManagementObject
                For Each m In queryCollection
                    totalFreeSpaceInPagingFiles = CType(m("FreeSpaceInPagingFiles"), Long) * 1024
                    m.Dispose()
                Next
            End Using
            Return totalFreeSpaceInPagingFiles
        Catch ex As Exception
            RaiseEvent WMIError(mServer, "WMI_ERROR", Nothing, "Error in getFreeSpaceInPagingFiles " + ex.Message)
            Return 0
        Finally
            oq = Nothing
        End Try
    End Function

    ''' <summary>
    ''' TotalVirtualMemorySize comes in kilobytes and is returned in bytes via the same times-1024
    ''' scaling. A failure returns 0 after raising WMIError.
    ''' </summary>
    Function WMIgetTotalVirtualMemory() As Long
        Dim oq As System.Management.ObjectQuery
        Try
            Dim totalVirtualMemorySize As Long
            oq = New System.Management.ObjectQuery("Select TotalVirtualMemorySize from Win32_OperatingSystem")
            Using query As New ManagementObjectSearcher(mgmtScope, oq)
                Dim queryCollection As ManagementObjectCollection = query.Get
                Dim m As ManagementObject
                For Each m In queryCollection
                    totalVirtualMemorySize = CType(m("TotalVirtualMemorySize"), Long) * 1024
                    m.Dispose()
                Next
            End Using
            Return totalVirtualMemorySize
        Catch ex As Exception
            RaiseEvent WMIError(mServer, "WMI_ERROR", Nothing, "Error in getTotalVirtualMemory " + ex.Message)
            Return 0
        Finally
            oq = Nothing
        End Try
    End Function

    ''' <summary>
    ''' FreeVirtualMemory is scaled from kilobytes to bytes. Pairing this with
    ''' WMIgetTotalVirtualMemory gives used virtual memory as total minus free, both in bytes.
    ''' </summary>
    Function WMIgetFreeVirtualMemory() As Long
        Dim oq As System.Management.ObjectQuery
        Try
            Dim totalFreeVirtualMemory As Long
            oq = New System.Management.ObjectQuery("Select FreeVirtualMemory from Win32_OperatingSystem")
            Using query As New ManagementObjectSearcher(mgmtScope, oq)
                Dim queryCollection As ManagementObjectCollection = query.Get
                Dim m As ManagementObject
                For Each m In queryCollection
                    totalFreeVirtualMemory = CType(m("FreeVirtualMemory"), Long) * 1024
                    m.Dispose()
                Next
            End Using
            Return totalFreeVirtualMemory
        Catch ex As Exception
            RaiseEvent WMIError(mServer, "WMI_ERROR", Nothing, "Error in getFreeVirtualMemory " + ex.Message)
            Return 0
        Finally
            oq = Nothing
        End Try
    End Function


    ''' <summary>
    ''' This returns the OS Caption as a display string. The searcher here is not wrapped in Using,
    ''' unlike the memory methods. The string starts as "", so no instance means "" is returned, the
    ''' same value as on error.
    ''' </summary>
    Function WMIgetSW_OperatingSystem() As String
        Try
            Dim s As String = ""
            Dim oq As New System.Management.ObjectQuery("Select Caption from Win32_OperatingSystem")
            Dim query As New ManagementObjectSearcher(mgmtScope, oq)

            For Each m As ManagementObject In query.Get
                s = m("Caption")
            Next
            Return s
        Catch ex As Exception
            RaiseEvent WMIError(mServer, "WMI_ERROR", Nothing, "Error in WMIgetSW_OperatingSystem " + ex.Message)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' ProductType is numeric in WMI, and assigning it to a String converts it late-bound to its
    ''' digits, e.g. 1 becomes "1". Callers comparing it must compare text.
    ''' </summary>
    Function WMIgetSW_OperatingSystem_ProductType() As String
        Try
            Dim s As String = ""
            Dim oq As New System.Management.ObjectQuery("Select ProductType from Win32_OperatingSystem")
            Dim query As New ManagementObjectSearcher(mgmtScope, oq)

            For Each m As ManagementObject In query.Get
                s = m("ProductType")
            Next
            Return s
        Catch ex As Exception
            RaiseEvent WMIError(mServer, "WMI_ERROR", Nothing, "Error in WMIgetSW_OperatingSystem_ProductType " + ex.Message)
            Return ""
        End Try

    End Function


    ''' <summary>
    ''' This returns the Version property as WMI formats it. The method keeps the last instance's
    ''' value and returns "" when nothing comes back.
    ''' </summary>
    Function WMIgetSW_OperatingSystem_Version() As String
        Try
            Dim s As String = ""
            Dim oq As New System.Management.ObjectQuery("Select Version from Win32_OperatingSystem")
            Dim query As New ManagementObjectSearcher(mgmtScope, oq)

            For Each m As ManagementObject In query.Get
                s = m("Version")
            Next
            Return s
        Catch ex As Exception
            RaiseEvent WMIError(mServer, "WMI_ERROR", Nothing, "Error in WMIgetSW_OperatingSystem_Version " + ex.Message)
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Model comes from Win32_ComputerSystem. It follows the same last-instance-wins and
    ''' ""-on-failure pattern as the OS string methods.
    ''' </summary>
    Function WMIgetHW_Model() As String
        Try
            Dim s As String = ""
            Dim oq As New System.Management.ObjectQuery("Select Model from Win32_ComputerSystem")
            Dim query As New ManagementObjectSearcher(mgmtScope, oq)

            For Each m As ManagementObject In query.Get
                s = m("Model")
            Next
            Return s
        Catch ex As Exception
            RaiseEvent WMIError(mServer, "WMI_ERROR", Nothing, "Error in WMIgetModel " + ex.Message)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Manufacturer is read from Win32_ComputerSystem. It returns "" both when the query yields no
    ''' rows and when it throws.
    ''' </summary>
    Function WMIgetHW_Manufacturer() As String
        Try
            Dim s As String = ""
            Dim oq As New System.Management.ObjectQuery("Select Manufacturer from Win32_ComputerSystem")
            Dim query As New ManagementObjectSearcher(mgmtScope, oq)

            For Each m As ManagementObject In query.Get
                s = m("Manufacturer")
            Next
            Return s
        Catch ex As Exception
            RaiseEvent WMIError(mServer, "WMI_ERROR", Nothing, "Error in WMIgetHW_Manufacturer " + ex.Message)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' IdentifyingNumber comes from Win32_ComputerSystemProduct, not from Win32_ComputerSystem like
    ''' the model and manufacturer.
    ''' </summary>
    Function WMIgetHW_IdentifyingNumber() As String
        Try
            Dim s As String = ""
            Dim oq As New System.Management.ObjectQuery("Select IdentifyingNumber from Win32_ComputerSystemProduct")
            Dim query As New ManagementObjectSearcher(mgmtScope, oq)

            For Each m As ManagementObject In query.Get
                s = m("IdentifyingNumber")
            Next
            Return s
        Catch ex As Exception
            RaiseEvent WMIError(mServer, "WMI_ERROR", Nothing, "Error in WMIgetHW_Manufacturer " + ex.Message)
            Return ""
        End Try

    End Function


    ''' <summary>
    ''' This builds one Asset_HW_LogicalDisk per logical drive. Sizes stay in bytes, and UsedSpace
    ''' is derived rather than queried. For example, size 500000000000 and free 120000000000 give
    ''' UsedSpace 380000000000. Any exception, such as ToString on a null FileSystem or
    ''' VolumeSerialNumber, ends the scan and returns the disks gathered so far. It raises no event.
    ''' </summary>
    Function WMIgetHW_LogicalDisk() As List(Of Asset_HW_LogicalDisk)
        ' The list is declared outside Try so the Catch block can return the partial results.
        Dim returnList = New List(Of Asset_HW_LogicalDisk)
        Try

            Dim oq As New System.Management.ObjectQuery("select Name, FreeSpace, size, FileSystem, VolumeSerialNumber, MediaType from win32_Logicaldisk")
            Dim query As New ManagementObjectSearcher(mgmtScope, oq)
            Dim Disk As Asset_HW_LogicalDisk
            For Each m As ManagementObject In query.Get
                Disk = New Asset_HW_LogicalDisk
                Disk.FileSystem = m("FileSystem").ToString
                Disk.FreeSpace = CLng(m("FreeSpace"))
                Disk.Totalsize = CLng(m("size"))
                ' MediaType is stored as its raw integer code without interpretation.
                Disk.MediaType = CInt(m("MediaType"))
                Disk.Name = m("Name").ToString
                Disk.SerialNumber = m("VolumeSerialNumber").ToString
                Disk.UsedSpace = Disk.Totalsize - Disk.FreeSpace
                returnList.Add(Disk)
            Next
            Return returnList
        Catch ex As Exception
            Return returnList
        End Try
    End Function

    ''' <summary>
    ''' meta_class returns the class definitions in the scope's namespace, not instances. Only names
    ''' containing Win32_PerfRawData_ are kept. Any substring position matches, not just a prefix.
    ''' On error this returns Nothing rather than an empty list, so callers must check for Nothing.
    ''' </summary>
    Function WMIgetAllClasses() As List(Of String)
        Try
            Dim returnList = New List(Of String)
            Dim oq As New System.Management.ObjectQuery("Select * from meta_class")
            Dim query As New ManagementObjectSearcher(mgmtScope, oq)
            Dim queryCollection As ManagementObjectCollection = query.Get

            If queryCollection.Count > 0 Then

                For Each m As ManagementObject In queryCollection
                    Dim name As String = m("__CLASS")
                    If name.Contains("Win32_PerfRawData_") Then
                        returnList.Add(name)
                    End If

                Next

            End If
            Return returnList
        Catch ex As Exception
            RaiseEvent WMIError(mServer, "WMI_ERROR", Nothing, "Error in WMIgetAllClasses " + ex.Message)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' This has the same filtering as WMIgetAllClasses, but each match is paired with its
    ''' class-level DisplayName qualifier. Any exception inside the loop discards everything
    ''' collected and returns Nothing. The error message reuses the WMIgetAllClasses text.
    ''' </summary>
    Function WMIgetAllClassesByListOfWMIClassInformation() As List(Of WMIClassInformation)
        Try
            Dim returnList = New List(Of WMIClassInformation)
            Dim oq As New System.Management.ObjectQuery("Select * from meta_class")

            Dim query As New ManagementObjectSearcher(mgmtScope, oq)
            Dim queryCollection As ManagementObjectCollection = query.Get


            If queryCollection.Count > 0 Then
                Dim m As ManagementObject
                For Each m In queryCollection
                    Dim name As String = m("__CLASS")
                    If name.Contains("Win32_PerfRawData_") Then
                        Dim newWMIClassInfo As New WMIClassInformation
                        newWMIClassInfo.ClassName = name
                        ' GetQualifierValue reads a qualifier of the class object itself, not of a
                        ' property. The Object result is assigned late-bound to Name.
                        newWMIClassInfo.Name = m.GetQualifierValue("DisplayName")
                        returnList.Add(newWMIClassInfo)
                    End If

                Next

            End If
            Return returnList
        Catch ex As Exception
            RaiseEvent WMIError(mServer, "WMI_ERROR", Nothing, "Error in WMIgetAllClasses " + ex.Message)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' This lists the Name value of every instance of the named class, in WMI's enumeration order.
    ''' If an instance has no Name value, ToString throws, and the whole call returns Nothing after
    ''' raising WMIError.
    ''' </summary>
    Function WMIgetAllInstancesFromClass(WMIClass As String) As List(Of String)
        Try
            Dim returnList = New List(Of String)

            ' The arguments are no context, a 5-second timeout and amended qualifiers on. The
            ' timeout bounds how long the class bind may wait.
            Dim op As New ObjectGetOptions(Nothing, New TimeSpan(0, 0, 0, 5), True)
            Dim cd As System.Management.ManagementClass = New Management.ManagementClass(mgmtScope, New ManagementPath(WMIClass), op)


            For Each m As ManagementObject In cd.GetInstances


                Dim name As String = m("Name").ToString
                returnList.Add(name)

            Next


            Return returnList
        Catch ex As Exception
            RaiseEvent WMIError(mServer, "WMI_ERROR", Nothing, "Error in WMIgetAllInstancesFromClass " + ex.Message)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' This works from the class definition rather than from instances, so it lists counters even
    ''' when the class currently has no instances. Each property's qualifiers go to
    ''' getCounterInfomation, which returns Nothing for non-counters. Properties whose names contain
    ''' _Base are then dropped. An exception is swallowed and the function falls through, returning
    ''' Nothing without raising WMIError.
    ''' </summary>
    Function WMIgetAllCountersFromClassAsList(WMIClass As String) As List(Of WMICounterInformation)
        Try
            Dim returnList As New List(Of WMICounterInformation)
            ' Amended qualifiers are requested so the localized Description and DisplayName
            ' qualifiers can appear in the collections that getCounterInfomation reads.
            Dim op As New ObjectGetOptions(Nothing, New TimeSpan(0, 0, 0, 5), True)
            Dim cd As System.Management.ManagementClass = New Management.ManagementClass(mgmtScope, New ManagementPath(WMIClass), op)
            Dim generator = cd.Properties.GetEnumerator



            While generator.MoveNext
                Dim p As PropertyData = generator.Current
                Dim newCounter As WMICounterInformation = getCounterInfomation(p.Qualifiers)
                If Not IsNothing(newCounter) Then

                    ' The _Base check runs after the qualifier check, so a property that carries
                    ' CounterType but whose name contains _Base is also excluded.
                    If Not p.Name.Contains("_Base") Then
                        ' getCounterInfomation never sets Name, so the property name is filled in
                        ' here, after the counter is accepted.
                        newCounter.Name = p.Name
                        returnList.Add(newCounter)

                    End If

                End If
            End While
            Return returnList
        Catch ex As Exception

        End Try


    End Function

    ''' <summary>
    ''' This scans one property's qualifiers and returns a WMICounterInformation only if a
    ''' CounterType qualifier is present. Description and DisplayName are copied when present. For
    ''' example, {CounterType, DisplayName "X"} yields an object with DisplayName "X", while
    ''' {Description "Y"} alone yields Nothing. Any exception, such as ToString on a null qualifier
    ''' value, also yields Nothing.
    ''' </summary>
    Function getCounterInfomation(Qualifiers As QualifierDataCollection) As PelbeVel.WMICounterInformation
        Dim newCounterinformation = New WMICounterInformation
        Dim isCounter As Boolean
        Try
            ' find countertype

            Dim qualeum As QualifierDataCollection.QualifierDataEnumerator = Qualifiers.GetEnumerator
            While qualeum.MoveNext
                Dim onequaifier = qualeum.Current
                ' Lower-casing the name makes the match case-insensitive, so "CounterType" and
                ' "countertype" are both recognized.
                Select Case onequaifier.Name.ToLower
                    Case "countertype"
                        isCounter = True
                    Case "description"
                        newCounterinformation.Description = onequaifier.Value.ToString

                    Case "displayname"
                        newCounterinformation.DisplayName = onequaifier.Value.ToString


                End Select

            End While
            ' isCounter defaults to False, so an empty qualifier collection returns Nothing.
            If isCounter = False Then
                Return Nothing
            Else
                Return newCounterinformation
            End If

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Unlike WMIgetAllCountersFromClassAsList, this queries instances and reads the properties of
    ''' the first one only. A class with no instances therefore returns an empty list. The class
    ''' name is concatenated directly into the WQL text, so it must be a valid class name. On error
    ''' this returns Nothing.
    ''' </summary>
    Function WMIgetAllCountersFromClass(WMIClass As String) As List(Of String)
        Try
            Dim returnList = New List(Of String)

            Dim oq As New System.Management.ObjectQuery("Select * from " + WMIClass)
            Dim query As New ManagementObjectSearcher(mgmtScope, oq)
            Dim queryCollection As ManagementObjectCollection = query.Get


            If queryCollection.Count > 0 Then
                Dim counter As Integer = 0
                For Each m As ManagementObject In queryCollection
                    ' The counter lets the outer loop finish one instance and then exit, so only
                    ' the first instance's property set is examined.
                    If counter > 0 Then Exit For
                    For Each eachField As PropertyData In m.Properties
                        For Each qual As QualifierData In eachField.Qualifiers
                            ' Only these two exact spellings match, unlike the lower-cased
                            ' comparison in getCounterInfomation. A property is added once for
                            ' each matching qualifier it carries.
                            If qual.Name = "countertype" Or qual.Name = "CounterType" Then
                                If Not eachField.Name.Contains("_Base") Then
                                    returnList.Add(eachField.Name)
                                End If

                            End If


                        Next
                    Next
                    counter += 1
                Next

            End If


            Return returnList
        Catch ex As Exception
            RaiseEvent WMIError(mServer, "WMI_ERROR", Nothing, "Error in WMIgetAllInstancesFromClass " + ex.Message)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Processes are read from the raw performance process class. Name here is that class's
    ''' instance name, and IDProcess is assigned late-bound to Integer. This returns Nothing on
    ''' error and an empty list when no rows come back.
    ''' </summary>
    Function WMIgetAllProcess() As List(Of ProcessInfo)
        Try
            Dim returnList = New List(Of ProcessInfo)
            Dim oq As New System.Management.ObjectQuery("select IDProcess, Name from Win32_PerfRawData_PerfProc_Process")
            Dim query As New ManagementObjectSearcher(mgmtScope, oq)
            Dim queryCollection As ManagementObjectCollection = query.Get()

            If queryCollection.Count > 0 Then

                For Each m As ManagementObject In queryCollection

                    Dim name As String = m("Name")
                    Dim pID As Integer = m("IDProcess")
                    Dim nP = New ProcessInfo
                    nP.ProcessID = pID
                    nP.ProcessName = name
                    returnList.Add(nP)

                Next

            End If
            Return returnList
        Catch ex As Exception
            RaiseEvent WMIError(mServer, "WMI_ERROR", Nothing, "Error in WMIgetAllProcess " + ex.Message)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Win32_Process supplies ProcessId and Name, where Name is the executable's file name
    ''' including its extension. The result is returned in the same ProcessInfo shape as
    ''' WMIgetAllProcess.
    ''' </summary>
    Function WMIgetAllProcessWithExe() As List(Of ProcessInfo)
        Try
            Dim returnList = New List(Of ProcessInfo)
            Dim oq As New System.Management.ObjectQuery("select ProcessId, Name from Win32_Process")
            Dim query As New ManagementObjectSearcher(mgmtScope, oq)
            Dim queryCollection As ManagementObjectCollection = query.Get()

            If queryCollection.Count > 0 Then

                For Each m As ManagementObject In queryCollection

                    Dim name As String = m("Name")
                    Dim pID As Integer = m("ProcessId")
                    Dim nP = New ProcessInfo
                    nP.ProcessID = pID
                    nP.ProcessName = name
                    returnList.Add(nP)

                Next

            End If
            Return returnList
        Catch ex As Exception
            RaiseEvent WMIError(mServer, "WMI_ERROR", Nothing, "Error in WMIgetAllProcessWithExe " + ex.Message)
            Return Nothing
        End Try

    End Function
End Class
