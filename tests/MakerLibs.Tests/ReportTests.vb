Imports System.Data
Imports System.Drawing
Imports System.IO
Imports FGReport

''' <summary>
''' Scheduled reports: the report data becomes an HTML table beside its chart, and a PNG chart file.
''' </summary>
Public Class ReportTests

    ''' <summary>
    ''' Two rows: the first holds the larger value (40 against 10), and its name contains angle
    ''' brackets to check HTML escaping.
    ''' </summary>
    Private Function EventsReport() As ReportData
        Dim Table As New DataTable
        Table.Columns.Add("Device", GetType(String))
        Table.Columns.Add("Events", GetType(Integer))
        Table.Rows.Add("fw<1>", 40)
        Table.Rows.Add("sw2", 10)
        Dim Report As New ReportData
        Report.Data = New DataSetData
        Report.Data.Data = New DataSet
        Report.Data.Data.Tables.Add(Table)
        Report.ReportGuid = Guid.NewGuid.ToString
        Report.ChartTitle = "Events by device"
        Report.EnableTable = True
        Return Report
    End Function

    <Fact>
    Public Sub CreateTableDataSideBySide_PutsTableBesideChart()
        ' The arguments are the report, whether to show the chart, the image source and the width
        ' as text.
        Dim Html As String = New ReportClass().CreateTableDataSideBySide(EventsReport, True, "cid:r1@evtelin.dk", "1024")

        Assert.Contains("<th>Device</th><th>Events</th>", Html)
        Assert.Contains("<td>fw&lt;1&gt;</td><td>40</td>", Html)
        Assert.Contains("<img src=""cid:r1@evtelin.dk"">", Html)
        ' With the chart turned off and an empty source, no img element is written at all.
        Assert.DoesNotContain("<img", New ReportClass().CreateTableDataSideBySide(EventsReport, False, "", "1024"))
    End Sub

    <Fact>
    Public Sub MakeReport_WritesBarChartPng()
        Dim Report As ReportData = EventsReport()
        Dim Folder As String = Path.GetTempPath()
        Dim ChartFile As String = Path.Combine(Folder, Report.ReportGuid & ".png")
        Try
            ' MakeReport writes the chart as ReportGuid & ".png" into the given folder.
            Call New ReportClass().MakeReport(Report, Folder)

            Using Chart As New Bitmap(ChartFile)
                Assert.Equal(1024, Chart.Width)
                ' The first row holds the largest value, so its bar reaches from the axis to the top margin.
                Assert.Equal(Color.SteelBlue.ToArgb, Chart.GetPixel(100, 50).ToArgb)
                ' At the same height further right the chart is still background, which tells the
                ' shorter second bar apart from the first.
                Assert.Equal(Color.White.ToArgb, Chart.GetPixel(600, 50).ToArgb)
            End Using
        Finally
            ' The Using block has already disposed the Bitmap, so the file is no longer held open
            ' when it is deleted here, even after a failed assertion.
            File.Delete(ChartFile)
        End Try
    End Sub
End Class
