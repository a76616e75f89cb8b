Imports System.IO
Imports System.Threading
Imports FGServerCommGeneral
Imports NSSWRemoteFileGenerel

''' <summary>
''' Timer callbacks signal ManualResetEvents, and the test thread waits on these with a 5 second
''' limit.
''' </summary>
Public Class ServerLibTests

    ''' <summary>
    ''' The processor counter is sampled on the timer and a value above the threshold raises an alert.
    ''' </summary>
    <Fact>
    Public Sub PerformanceClass_SamplesProcessorLoadAndAlertsAboveThreshold()
        Dim PerfClass As New PerformanceClass
        Dim Sampled As New ManualResetEvent(False)
        Dim Alerted As New ManualResetEvent(False)
        Dim AlertSeverity As AgentSeverity
        AddHandler PerfClass.PerfMonData, Sub(PerfData) Sampled.Set()
        AddHandler PerfClass.PerfMonAlert, Sub(Category, Counter, PerfData, Threshold, Severity)
                                               AlertSeverity = Severity
                                               Alerted.Set()
                                           End Sub
        PerfClass.Category = "Processor"
        PerfClass.Instance = "_Total"
        PerfClass.Counter = "% Processor Time"
        ' A processor load is never below 0, so a threshold of -1 makes the very first sample
        ' alert whatever the machine's load.
        PerfClass.PerformanceThreshold = -1
        PerfClass.PerformanceSeverity = AgentSeverity.Critical
        PerfClass.TimerInterval = 200
        PerfClass.StartPerf()

        Assert.True(Sampled.WaitOne(5000))
        Assert.True(Alerted.WaitOne(5000))
        ' The severity raised with the alert is the one set in PerformanceSeverity.
        Assert.Equal(AgentSeverity.Critical, AlertSeverity)
    End Sub

    ''' <summary>
    ''' Remote file listings (services dumps, baselines) return only the files matching the pattern; a missing folder is a failed listing.
    ''' </summary>
    <Fact>
    Public Sub RemoteFileClass_ListsMatchingFilesOnly()
        ' A Guid in the folder name keeps concurrent or earlier runs from sharing files.
        Dim Folder As String = Path.Combine(Path.GetTempPath(), "makerlibs-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Folder)
        Try
            File.WriteAllText(Path.Combine(Folder, "a.servicesdump"), "")
            File.WriteAllText(Path.Combine(Folder, "b.baseline"), "")
            Dim Files As New RemoteFileClass

            Dim Listing = Files.ReturnRemoteDirFiles(Folder, "*.servicesdump")
            Assert.True(Listing.Status)
            ' The listing holds full paths, and b.baseline is left out by the pattern.
            Assert.Equal({Path.Combine(Folder, "a.servicesdump")}, CType(Listing.RemoteData, String()))

            ' A folder that does not exist gives Status False rather than an exception.
            Assert.False(Files.ReturnRemoteDirFiles(Path.Combine(Folder, "none"), "*.baseline").Status)
        Finally
            Directory.Delete(Folder, True)
        End Try
    End Sub

    ''' <summary>
    ''' A policy collection saved to a file opens again as a collection.
    ''' </summary>
    <Fact>
    Public Sub RemoteFileClass_SavedPolicyCollectionOpensAgain()
        Dim Folder As String = Path.GetTempPath()
        Dim Filename As String = "makerlibs-" & Guid.NewGuid.ToString("N") & ".plc"
        Dim Files As New RemoteFileClass
        Try
            ' The file name and the folder are passed separately, and the same pair opens the file
            ' again.
            Assert.True(Files.SaveAsPolicyCollection(Filename, Folder, New EventActionCollection).Status)

            Dim Opened = Files.OpenPolicyCollection(Filename, Folder)
            Assert.True(Opened.Status)
            ' RemoteData is typed Object. IsType checks that it comes back as exactly an
            ' EventActionCollection.
            Assert.IsType(Of EventActionCollection)(Opened.RemoteData)
        Finally
            File.Delete(Path.Combine(Folder, Filename))
        End Try
    End Sub
End Class
