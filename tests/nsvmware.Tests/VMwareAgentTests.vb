''' <summary>
''' VMwareAgent against the VMware.Vim stand-in (stubs/VMware.Vim) and its inventory file.
''' </summary>
Public Class VMwareAgentTests

    ''' <summary>
    ''' Instance UUIDs of the two guests: WinVM is used with Windows paths and programs, LinuxVM
    ''' with Unix paths.
    ''' </summary>
    Private Const WinVM As String = "5023a1b2-0000-4000-8000-000000000100"
    Private Const LinuxVM As String = "5023a1b2-0000-4000-8000-000000000101"

    ''' <summary>
    ''' The default VMware type is the one used for logging in to the server; guest operations pass
    ''' GuestOS credentials instead.
    ''' </summary>
    Private Shared Function Credential(User As String, Password As String, Optional Type As DeviceCredentialType = DeviceCredentialType.VMware) As DeviceCredential
        Return New DeviceCredential With {.Username = User, .Password = Password, .CredentialType = Type}
    End Function

    Private Shared Function Connected() As VMwareAgent
        Dim agent As New VMwareAgent(VMwareAgent.VMwareSessionType.VirtualCenter)
        ' StatusMessage is the assertion message, so a failed login shows the agent's own reason.
        Assert.True(agent.Login("127.0.0.1", Credential("administrator@vsphere.local", "StandIn-vCenter-1")), agent.StatusMessage)
        Return agent
    End Function

    <Fact>
    Public Sub LoginListsHostsAndVMsAndPowersAVMOffAndOn()
        Dim agent = Connected()
        Assert.True(agent.isConnected())

        Dim hosts = agent.getAllHosts()
        ' Names are sorted before comparing because the order in which hosts are returned is not
        ' fixed.
        Assert.Equal({"esx01.standin.local", "esx02.standin.local"}, hosts.Select(Function(h) h.Name).OrderBy(Function(n) n))
        ' An empty state filter returns every VM, three in this inventory.
        Dim vms = agent.getVMsByState("")
        Assert.Equal(3, vms.Count)
        ' A VM's vmHostUUID holds the vmUUID of the host it runs on, here esx02.
        Assert.Equal(hosts.First(Function(h) h.Name = "esx02.standin.local").vmUUID, vms.First(Function(v) v.vmInstanceUUID = LinuxVM).vmHostUUID)

        Assert.True(agent.PowerOffGuestByInstanceUUID(LinuxVM))
        Assert.Equal("poweredOff", agent.getvmGuestByInstanceUUID(LinuxVM).PowerState)
        Assert.DoesNotContain(LinuxVM, agent.getVMsByState("poweredOn").Select(Function(v) v.vmInstanceUUID))
        ' Powering off a VM that is already off returns False, so the call reports whether the
        ' state changed.
        Assert.False(agent.PowerOffGuestByInstanceUUID(LinuxVM))
        Assert.True(agent.PowerOnGuestByInstanceUUID(LinuxVM, ""))
        Assert.Equal("poweredOn", agent.getvmGuestInfostateByInstanceUUID(LinuxVM).PowerState)

        ' A lost session is logged in again by the connection check
        agent.Disconnect()
        ' isConnected does more than report: after Disconnect it logs in again and records the
        ' result in StatusMessage.
        Assert.True(agent.isConnected())
        Assert.StartsWith("Reconnect Success", agent.StatusMessage)
    End Sub

    <Fact>
    Public Sub LoginWithAWrongPasswordFails()
        Dim agent As New VMwareAgent(VMwareAgent.VMwareSessionType.VirtualCenter)
        Assert.False(agent.Login("127.0.0.1", Credential("administrator@vsphere.local", "wrong")))
        Assert.StartsWith("Failed to connect", agent.StatusMessage)
        ' A failed Login leaves the agent disconnected, and isConnected does not retry on its own.
        Assert.False(agent.isConnected())
    End Sub

    <Fact>
    Public Sub RunProcessInGuestNeedsTheProgramAndTheGuestAccount()
        Dim agent = Connected()
        Dim guestCred = Credential("Administrator", "StandIn-Guest-1", DeviceCredentialType.GuestOS)

        Dim run = agent.RunProcessInGuestByInstanceUUID(WinVM, guestCred, "C:\Windows\System32\cmd.exe", "/c exit", "")
        Assert.True(run.Status, run.StatusText)
        ' Only processes that have not ended count as running: cmd.exe /c exit has ended, vmtoolsd.exe has not
        Assert.Equal("FALSE", agent.checkIfExistRunningProcessInGuestByInstanceUUID(WinVM, guestCred, "cmd.exe").StatusText)
        ' The process name is matched without regard to case, since the upper-case name still
        ' finds it.
        Assert.Equal("TRUE", agent.checkIfExistRunningProcessInGuestByInstanceUUID(WinVM, guestCred, "VMTOOLSD.exe").StatusText)
        ' A program path that does not exist in the guest is reported through StatusText.
        Assert.Equal("File not found", agent.RunProcessInGuestByInstanceUUID(WinVM, guestCred, "C:\missing.exe", "", "").StatusText)
        ' A wrong guest password fails the run even with a valid program path.
        Assert.False(agent.RunProcessInGuestByInstanceUUID(WinVM, Credential("Administrator", "wrong", DeviceCredentialType.GuestOS), "C:\Windows\System32\cmd.exe", "", "").Status)
    End Sub

    <Fact>
    Public Sub FilesGoToTheGuestAndBack()
        Dim agent = Connected()
        Dim guestCred = Credential("root", "StandIn-Guest-2", DeviceCredentialType.GuestOS)
        Dim local = IO.Path.Combine(IO.Path.GetTempPath(), "nsvmware-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(local)
        IO.File.WriteAllText(IO.Path.Combine(local, "report.txt"), "report")

        ' Guest operations use the guest account, not the server login that Connected made.
        Assert.True(agent.CreateDirectoryInGuestByInstanceUUID(LinuxVM, guestCred, "/tmp/in", False).Status)
        Assert.True(agent.UploadFilesToGuestByInstanceUUID(LinuxVM, {IO.Path.Combine(local, "report.txt")}.ToList(), "/tmp/in", guestCred).Status)
        Assert.True(agent.CheckFileExistInGuestByInstanceUUID(LinuxVM, guestCred, "/tmp/in/report.txt").Status)
        ' A file check on a directory returns False, so files and directories are told apart.
        Assert.False(agent.CheckFileExistInGuestByInstanceUUID(LinuxVM, guestCred, "/tmp/in").Status)
        Assert.True(agent.CheckDirectoryExistInGuestByInstanceUUID(LinuxVM, guestCred, "/tmp/in").Status)

        IO.Directory.CreateDirectory(IO.Path.Combine(local, "back"))
        ' The files are downloaded into an existing local folder, created just before, and keep
        ' their guest file names.
        Assert.True(agent.DownloadFilesFromGuestByInstanceUUID(LinuxVM, {"/tmp/in/report.txt"}.ToList(), IO.Path.Combine(local, "back"), guestCred).Status)
        Assert.Equal("report", IO.File.ReadAllText(IO.Path.Combine(local, "back", "report.txt")))

        ' With False a non-empty directory is not deleted; True deletes it along with its
        ' contents, as the next check shows.
        Assert.False(agent.DeleteDirectoryInGuestByInstanceUUID(LinuxVM, guestCred, "/tmp/in", False).Status)
        Assert.True(agent.DeleteDirectoryInGuestByInstanceUUID(LinuxVM, guestCred, "/tmp/in", True).Status)
        Assert.False(agent.CheckDirectoryExistInGuestByInstanceUUID(LinuxVM, guestCred, "/tmp/in").Status)
    End Sub

    <Fact>
    Public Sub SnapshotsAreFoundAnywhereInTheTree()
        Dim agent = Connected()
        Dim roots = agent.getAllSnapshots()
        Assert.Equal("snapshot-300", roots.Single().SnapshotMoref)
        ' The tree has one root snapshot with one child, and the existence check below finds that
        ' child, not only the root.
        Assert.Equal("snapshot-301", roots.Single().ChildSnapshots.Single().SnapshotMoref)
        Assert.Equal("TRUE", agent.checkIfSnapshotExistInGuestByVMUUID(WinVM, "snapshot-301").StatusText)
        Assert.Equal("FALSE", agent.checkIfSnapshotExistInGuestByVMUUID(WinVM, "snapshot-999").StatusText)
    End Sub

    <Fact>
    Public Sub HostHealthCountsSensorStates()
        Dim agent = Connected()
        Dim hostUUID = agent.getAllHosts().First(Function(h) h.Name = "esx01.standin.local").vmUUID
        ' DataString holds four counts in the method's own order; esx01 is expected to report 2,
        ' 1, 0 and 0.
        Assert.Equal({"2", "1", "0", "0"}, agent.getHostHardwareHealthSensorStatus(hostUUID).DataString)
        ' CurrentReading is a string, and the first sensor of esx01 reads 45.
        Assert.Equal("45", agent.getHostHardwareHealthSensors(hostUUID).First().CurrentReading)
    End Sub

End Class
