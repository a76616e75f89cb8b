Imports System.IO
Imports System.Security.Cryptography

''' <summary>LogFile writes per-device files and archives a file the device has left.</summary>
Public Class LogFileTests

    ''' <summary>
    ''' Every entry uses the same device, so a later entry with another file name replaces that
    ''' device's current file; PutToArchive with an ArchiveFolder makes the replaced file go to the
    ''' archive rather than just being left behind.
    ''' </summary>
    Private Shared Function Entry(Folder As String, Archive As String, FileName As String, Text As String) As LogFileQueueData
        Dim Data As New LogFileQueueData
        Data.Device = "10.77.4.1"
        Data.EventData = Text
        Data.LogDate = "2026-12-14 10:00:00"
        Data.LogFilePath = Folder
        Data.LogfileName = FileName
        Data.ArchiveFolder = Archive
        Data.PutToArchive = True
        Data.FileType = LogFileType.FullOutPut
        Return Data
    End Function

    <Fact>
    Public Sub LogLine_IsWritten_AndOldFileIsZippedWithItsMD5()
        EnsureCounterCategory()
        Dim Folder As String = NewFolder()
        Dim Archive As String = NewFolder()
        Dim Log As New logging.LogFile(LogFileType.FullOutPut, "test", 200)
        Dim ReportedMD5 As String = Nothing
        Dim Archived As Boolean = False
        ' The MD5 reported with the file update is captured so it can be checked against a hash
        ' computed here from the file on disk.
        AddHandler Log.UpdateLogfile, Sub(Device, Filename, MD5, FilePath, ArchivePath, Status) ReportedMD5 = MD5
        AddHandler Log.UpdateArchiveStatusOnLogfile, Sub(Device, Filename, IsArchived, Status) Archived = IsArchived

        Log.PutToLogQueue(Entry(Folder, Archive, "first.log", "first line"))
        Dim FirstFile As String = Path.Combine(Folder, "first.log")
        ' The queue is written asynchronously, so the test polls for up to 10 seconds instead of
        ' reading the file right after PutToLogQueue.
        Assert.True(WaitFor(Function() File.Exists(FirstFile) AndAlso File.ReadAllText(FirstFile).Contains("first line"), 10))
        ' Each line is LogDate, a space, Device, a space, then EventData, as the expected string
        ' shows.
        Assert.Equal("2026-12-14 10:00:00 10.77.4.1 first line", File.ReadAllLines(FirstFile)(0))
        Dim ExpectedMD5 As String
        Using Hasher = MD5.Create(), Stream = File.OpenRead(FirstFile)
            ' The hash is taken before the second entry, while the file still exists, as uppercase
            ' hex with the dashes removed.
            ExpectedMD5 = BitConverter.ToString(Hasher.ComputeHash(Stream)).Replace("-", "")
        End Using

        ' A new file name for the device sends the old file to the archive.
        Log.PutToLogQueue(Entry(Folder, Archive, "second.log", "second line"))
        Dim ZipFile As String = Path.Combine(Archive, "first.log.zip")
        ' Archiving is waited on through both the archive event and the zip on disk, allowing 40
        ' seconds.
        Assert.True(WaitFor(Function() Archived AndAlso File.Exists(ZipFile), 40))
        ' Case is ignored because only the hex digits of the reported MD5 are fixed by this test,
        ' not their case.
        Assert.Equal(ExpectedMD5, ReportedMD5, ignoreCase:=True)
        Using Zip As New System.IO.Compression.ZipArchive(File.OpenRead(ZipFile))
            Using Reader As New StreamReader(Zip.GetEntry("first.log").Open())
                Assert.Contains("first line", Reader.ReadToEnd())
            End Using
        End Using
        ' The source file is removed separately from creating the zip, so its removal gets its own
        ' wait.
        Assert.True(WaitFor(Function() Not File.Exists(FirstFile), 20))
        Assert.Contains("second line", File.ReadAllText(Path.Combine(Folder, "second.log")))
    End Sub

    <Fact>
    Public Sub NewLogFolder_LaterFileIsArchivedFromTheNewFolder()
        EnsureCounterCategory()
        Dim OldFolder As String = NewFolder()
        Dim OldArchive As String = NewFolder()
        Dim Folder As String = NewFolder()
        Dim Archive As String = NewFolder()
        Dim Log As New logging.LogFile(LogFileType.FullOutPut, "test", 200)

        ' The device's log and archive folders change with its second file; its third file sends
        ' the second one, written in the new folder, to the new archive folder.
        Log.PutToLogQueue(Entry(OldFolder, OldArchive, "first.log", "first line"))
        ' This entry changes the device's folders, so only this file and later ones are written
        ' under Folder.
        Log.PutToLogQueue(Entry(Folder, Archive, "second.log", "second line"))
        Log.PutToLogQueue(Entry(Folder, Archive, "third.log", "third line"))
        Dim ZipFile As String = Path.Combine(Archive, "second.log.zip")
        ' Both conditions must hold: the zip of the second file is in the new archive and the
        ' second file is gone from the new folder, which shows the folders in force when the file
        ' was written were used.
        Assert.True(WaitFor(Function() File.Exists(ZipFile) AndAlso Not File.Exists(Path.Combine(Folder, "second.log")), 40))
        Using Zip As New System.IO.Compression.ZipArchive(File.OpenRead(ZipFile))
            Using Reader As New StreamReader(Zip.GetEntry("second.log").Open())
                Assert.Contains("second line", Reader.ReadToEnd())
            End Using
        End Using
    End Sub
End Class
