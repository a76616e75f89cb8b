Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Net
Imports System.Text

''' <summary>
''' Turns the data of a report (ReportData.Data.Data) into HTML tables and PNG bar charts.
''' </summary>
Public Class ReportClass

    ''' <summary>
    ''' The report title, then the data table (when EnableTable is set) and beside it the chart
    ''' image at ChartSource (when WithChart is set), inside a table Width wide.
    ''' </summary>
    Public Function CreateTableDataSideBySide(ByVal Report As ReportData, ByVal WithChart As Boolean, ByVal ChartSource As String, ByVal Width As String) As String
        Dim sb As New StringBuilder
        sb.AppendLine("<h3>" & WebUtility.HtmlEncode(Report.ChartTitle) & "</h3>")
        ' Width is inserted as given, for example "100%". The outer table has one row, with the
        ' data in the left cell and the chart in the right.
        sb.AppendLine("<table width=""" & Width & """ border=""0""><tr>")
        If Report.EnableTable Then
            sb.AppendLine("<td valign=""top"">")
            ' Each DataTable in the set becomes its own bordered table, stacked in the same cell.
            For Each ReportTable As DataTable In Report.Data.Data.Tables
                sb.AppendLine("<table border=""1"" cellspacing=""0"" cellpadding=""2"">")
                sb.Append("<tr>")
                For Each ReportColumn As DataColumn In ReportTable.Columns
                    sb.Append("<th>" & WebUtility.HtmlEncode(ReportColumn.ColumnName) & "</th>")
                Next
                sb.AppendLine("</tr>")
                For Each ReportRow As DataRow In ReportTable.Rows
                    sb.Append("<tr>")
                    For Each ReportColumn As DataColumn In ReportTable.Columns
                        ' A DBNull field turns into an empty string and so gives an empty cell.
                        sb.Append("<td>" & WebUtility.HtmlEncode(ReportRow(ReportColumn).ToString) & "</td>")
                    Next
                    sb.AppendLine("</tr>")
                Next
                sb.AppendLine("</table>")
            Next
            sb.AppendLine("</td>")
        End If
        If WithChart Then
            ' ChartSource is used as given. For a mailed chart it can be a "cid:" reference to the
            ' content ID that SendMail builds from the "<ReportGuid>.png" file name.
            sb.AppendLine("<td valign=""top""><img src=""" & ChartSource & """></td>")
        End If
        sb.AppendLine("</tr></table>")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Draws the first table of the report as a bar chart into ReportFolder\&lt;ReportGuid&gt;.png:
    ''' the first column labels the rows, each numeric column is one series of bars.
    ''' </summary>
    Public Sub MakeReport(ByVal Report As ReportData, ByVal ReportFolder As String)
        ' The plot area inside the margins is 944 by 320 pixels.
        Dim ChartWidth As Integer = 1024, ChartHeight As Integer = 400, Margin As Integer = 40
        Dim Palette() As Color = {Color.SteelBlue, Color.IndianRed, Color.SeaGreen, Color.Goldenrod, Color.MediumPurple, Color.Gray}
        ' Only the first table is charted. A report with no tables throws here.
        Dim ReportTable As DataTable = Report.Data.Data.Tables(0)
        Dim Series As New List(Of DataColumn)
        For Each ReportColumn As DataColumn In ReportTable.Columns
            ' Column 0 is never a series, even when it is numeric, because it supplies the labels.
            If ReportColumn.Ordinal > 0 AndAlso IsNumericType(ReportColumn.DataType) Then Series.Add(ReportColumn)
        Next
        ' MaxValue starts at 0, so negative values never raise it. When all values are negative or
        ' null it stays 0 and no bars are drawn.
        Dim MaxValue As Double = 0
        For Each ReportRow As DataRow In ReportTable.Rows
            For Each SeriesColumn As DataColumn In Series
                If Not IsDBNull(ReportRow(SeriesColumn)) Then MaxValue = Math.Max(MaxValue, CDbl(ReportRow(SeriesColumn)))
            Next
        Next
        Using Chart As New Bitmap(ChartWidth, ChartHeight), g As Graphics = Graphics.FromImage(Chart), ChartFont As New Font(FontFamily.GenericSansSerif, 8)
            g.Clear(Color.White)
            g.DrawString(Report.ChartTitle, ChartFont, Brushes.Black, Margin, 10)
            g.DrawLine(Pens.Black, Margin, ChartHeight - Margin, ChartWidth - Margin, ChartHeight - Margin)
            g.DrawLine(Pens.Black, Margin, Margin, Margin, ChartHeight - Margin)
            g.DrawString(MaxValue.ToString, ChartFont, Brushes.Black, 2, Margin)
            ' This guard prevents division by zero rows, zero series or a zero maximum below.
            ' Without it, only the axes and title are drawn.
            If ReportTable.Rows.Count > 0 AndAlso Series.Count > 0 AndAlso MaxValue > 0 Then
                ' For example, 4 rows and 2 series give groups 944 / 4 = 236 wide and bars 236 *
                ' 0.8 / 2 = 94.4 wide.
                Dim GroupWidth As Single = CSng(ChartWidth - 2 * Margin) / ReportTable.Rows.Count
                Dim BarWidth As Single = GroupWidth * 0.8F / Series.Count
                For r As Integer = 0 To ReportTable.Rows.Count - 1
                    ' A 10% gap sits on each side of a group. Row 1 of that example starts at 40 +
                    ' 236 + 23.6 = 299.6.
                    Dim GroupLeft As Single = Margin + r * GroupWidth + GroupWidth * 0.1F
                    For s As Integer = 0 To Series.Count - 1
                        If Not IsDBNull(ReportTable.Rows(r)(Series(s))) Then
                            ' Heights scale to the 320-pixel plot height, so a value of half the
                            ' maximum gives a bar 160 pixels tall.
                            Dim BarHeight As Single = CSng(CDbl(ReportTable.Rows(r)(Series(s))) / MaxValue * (ChartHeight - 2 * Margin))
                            ' The colours repeat after six series, so the seventh series is
                            ' SteelBlue again.
                            Using BarBrush As New SolidBrush(Palette(s Mod Palette.Length))
                                g.FillRectangle(BarBrush, GroupLeft + s * BarWidth, ChartHeight - Margin - BarHeight, BarWidth, BarHeight)
                            End Using
                        End If
                    Next
                    ' The row label is drawn 4 pixels below the x axis, at the left edge of its
                    ' group.
                    g.DrawString(ReportTable.Rows(r)(0).ToString, ChartFont, Brushes.Black, GroupLeft, ChartHeight - Margin + 4)
                Next
            End If
            ' Through a file stream: GDI+ on Mono does not map the backslashes of a folder path as file IO does.
            Using ChartFile As FileStream = File.Create(Path.Combine(ReportFolder, Report.ReportGuid & ".png"))
                ' The image is written even when no bars were drawn.
                Chart.Save(ChartFile, ImageFormat.Png)
            End Using
        End Using
    End Sub

    Private Function IsNumericType(ByVal ColumnType As Type) As Boolean
        ' Boolean, Char, DateTime and String columns fall through to False and are not charted.
        Select Case Type.GetTypeCode(ColumnType)
            Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32,
                 TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                Return True
        End Select
        Return False
    End Function
End Class
