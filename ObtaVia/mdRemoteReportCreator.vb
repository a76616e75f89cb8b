Imports System.Management.Automation.Runspaces
Imports System.Management.Automation
Imports System.Security
Imports Microsoft.Win32
Imports System.IO

Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports NSSWRemoteFileGenerel
Imports System.IO.Compression
Imports NSPIXActions
Imports PelbeVel
Imports PelbeVel.FGReportEnums

''' <summary>
''' Shared report helpers: they run a report query, write the report files under
''' ServerConfiguration.DefReportPath, record each saved report with
''' ServerDBlog.CreateReportFileRecord and, when mail is enabled, send the HTML report with its
''' chart and CSV attachments.
''' </summary>
Module mdRemoteReportCreator


    ''' <summary>
    ''' Runs the query through RetrieveDataset, passing on the paging and count arguments. Without
    ''' recentReportData it returns only the dataset. With it, the dataset is attached to the report
    ''' and, when ReportToken is non-empty, the report is saved as XML and registered. When
    ''' EnableMailReport is also set, the HTML, chart and CSV files are built and mailed. Mail
    ''' errors are caught and logged, so the dataset is still returned.
    ''' </summary>
    Public Function getRemoteDatasetReport(ByVal sqlString As String, Optional ByVal Page As Integer = 0, Optional PageSize As Integer = 0, Optional ByVal SQLCountString As String = "", Optional ByVal DatasetTableName As String = "", Optional ByVal SQLCreateString As String = "", Optional ByVal recentReportData As ReportData = Nothing) As DataSetData
        Dim returnValue As New DataSetData

        ' The timestamp is taken before the query runs, so the file record carries the time the
        ' request started, not when the files were finished.
        Dim Utcdate As Long = DateTimeToUtc(Date.Now)

        Dim SqlDatasetModule As New getDataSQLModule
        ' The handler is attached before RetrieveDataset, so database errors raised during
        ' retrieval reach the server log.
        AddHandler SqlDatasetModule.dbError, AddressOf ServerDBLogErrorHandler.ServerDBLog_ErrorHandler
        returnValue = SqlDatasetModule.RetrieveDataset(sqlString, Page, PageSize, SQLCountString, DatasetTableName, SQLCreateString)
        SqlDatasetModule = Nothing

        ' With no report metadata this is a plain data call: nothing is saved, logged or mailed.
        If IsNothing(recentReportData) Then Return returnValue

        ' The data must be stored on the report before SaveReportDataSetDataToDisk runs, so that
        ' the saved XML holds the query result.
        recentReportData.Data = returnValue

        ServerDBlog.SendErrorMessage("GetDataSetReport", "Create Report : " & recentReportData.ReportGuid)


        If IsNothing(recentReportData) = False Then
            ' An empty ReportToken stops after the dataset is attached: no XML, no file record and
            ' no mail.
            If recentReportData.ReportToken.Length > 0 Then
                SaveReportDataSetDataToDisk(ServerConfiguration.DefReportPath & "\" & recentReportData.ReportGuid & ".xml", recentReportData)
                ' The final argument 0 marks a single report, while GetRemoteDataSetReports passes
                ' 1 for a collection. The description is the current short date and time followed
                ' by ReportDescription.
                ServerDBlog.CreateReportFileRecord(Utcdate, recentReportData.ReportGuid, Date.Now.ToShortDateString & " " & Date.Now.ToShortTimeString & " " & recentReportData.ReportDescription, 0)

                If recentReportData.EnableMailReport = True Then
                    Dim AttachmentList As New ArrayList
                    ' The folder name is the current short date string in the server's culture
                    ' format, so all reports mailed on the same day share one folder.
                    Dim ReportFolder As String = Date.Now.ToShortDateString

                    ' The folder must exist before WriteDataSetToFile, DatasetToCSV and MakeReport
                    ' write into it. CheckCreateFolder swallows its own errors, so a failure here
                    ' only surfaces at those later writes.
                    CheckCreateFolder(ServerConfiguration.DefReportPath & "\" & ReportFolder)

                    Dim HTMLReportResult As String

                    ' The branch is chosen by the two flags: table only, table with chart, or
                    ' chart only. When both flags are False no branch writes the HTML, so the read
                    ' in the mail block finds no file unless one with that GUID already exists,
                    ' and the Catch logs the error.
                    If recentReportData.EnableTable = True And recentReportData.EnableChart = False Then
                        Dim reporter As New FGReport.ReportClass
                        HTMLReportResult = CreateReportHeader(recentReportData)
                        ' Passing False with an empty image reference renders the table without a
                        ' chart. The width argument "1024" is passed as a string.
                        HTMLReportResult &= reporter.CreateTableDataSideBySide(recentReportData, False, "", "1024")
                        HTMLReportResult &= CreateReportFooter()
                        ' The mail block below reads <ReportGuid>.html from this same folder, so
                        ' this call is expected to leave the HTML body there.
                        WriteDataSetToFile(recentReportData.ReportGuid, recentReportData.Data.Data, ServerConfiguration.DefReportPath, ReportFolder, HTMLReportResult)

                        If recentReportData.AttachDataFile = True Then
                            ' The CSV is named after the ReportGuid, like the HTML, and its full
                            ' path is queued as a mail attachment.
                            DatasetToCSV(ServerConfiguration.DefReportPath & "\" & ReportFolder & "\" & recentReportData.ReportGuid & ".csv", recentReportData.Data.Data)
                            AttachmentList.Add(ServerConfiguration.DefReportPath & "\" & ReportFolder & "\" & recentReportData.ReportGuid & ".csv")
                        End If
                    ElseIf recentReportData.EnableTable = True And recentReportData.EnableChart = True Then
                        Dim reporter As New FGReport.ReportClass
                        HTMLReportResult = CreateReportHeader(recentReportData)
                        ' The HTML points at the chart through a cid: URL built from the
                        ' ReportGuid. The PNG named after the same GUID is attached below, so the
                        ' two names must stay in step.
                        HTMLReportResult &= reporter.CreateTableDataSideBySide(recentReportData, True, "cid:" & recentReportData.ReportGuid & "@evtelin.dk", "1024")
                        HTMLReportResult &= CreateReportFooter()
                        WriteDataSetToFile(recentReportData.ReportGuid, recentReportData.Data.Data, ServerConfiguration.DefReportPath, ReportFolder, HTMLReportResult)
                        ServerDBlog.SendErrorMessage("GetDataSetReport", "Create Chart " & ServerConfiguration.DefReportPath & "\" & ReportFolder)
                        ' MakeReport is expected to write <ReportGuid>.png into the folder,
                        ' because the next line adds that path to the attachments without checking
                        ' that the file exists.
                        reporter.MakeReport(recentReportData, ServerConfiguration.DefReportPath & "\" & ReportFolder)
                        AttachmentList.Add(ServerConfiguration.DefReportPath & "\" & ReportFolder & "\" & recentReportData.ReportGuid & ".png")

                        If recentReportData.AttachDataFile = True Then
                            DatasetToCSV(ServerConfiguration.DefReportPath & "\" & ReportFolder & "\" & recentReportData.ReportGuid & ".csv", recentReportData.Data.Data)
                            AttachmentList.Add(ServerConfiguration.DefReportPath & "\" & ReportFolder & "\" & recentReportData.ReportGuid & ".csv")
                        End If


                    ElseIf recentReportData.EnableTable = False And recentReportData.EnableChart = True Then
                        ' The chart-only branch makes the same calls as the table-and-chart
                        ' branch, including passing True and the cid: reference to
                        ' CreateTableDataSideBySide.
                        Dim reporter As New FGReport.ReportClass
                        HTMLReportResult = CreateReportHeader(recentReportData)
                        HTMLReportResult &= reporter.CreateTableDataSideBySide(recentReportData, True, "cid:" & recentReportData.ReportGuid & "@evtelin.dk", "1024")
                        HTMLReportResult &= CreateReportFooter()
                        WriteDataSetToFile(recentReportData.ReportGuid, recentReportData.Data.Data, ServerConfiguration.DefReportPath, ReportFolder, HTMLReportResult)
                        ServerDBlog.SendErrorMessage("GetDataSetReport", "Create Chart " & ServerConfiguration.DefReportPath & "\" & ReportFolder)
                        reporter.MakeReport(recentReportData, ServerConfiguration.DefReportPath & "\" & ReportFolder)
                        AttachmentList.Add(ServerConfiguration.DefReportPath & "\" & ReportFolder & "\" & recentReportData.ReportGuid & ".png")
                        reporter = Nothing

                        If recentReportData.AttachDataFile = True Then
                            DatasetToCSV(ServerConfiguration.DefReportPath & "\" & ReportFolder & "\" & recentReportData.ReportGuid & ".csv", recentReportData.Data.Data)
                            AttachmentList.Add(ServerConfiguration.DefReportPath & "\" & ReportFolder & "\" & recentReportData.ReportGuid & ".csv")
                        End If
                    End If

                    ' Everything from reading the HTML to sending runs inside this Try, so a
                    ' missing file, bad recipient or SMTP failure is only logged.
                    Try
                        ServerDBlog.SendErrorMessage("GetDataSetReport Mail", "Sending Mail Start")
                        ' The mail body is the HTML file read back from disk, not the
                        ' HTMLReportResult string held in memory.
                        Dim reader As New StreamReader(ServerConfiguration.DefReportPath & "\" & ReportFolder & "\" & recentReportData.ReportGuid & ".html")
                        Dim Message As String = reader.ReadToEnd
                        reader.Close()

                        ' With no recipient list the files are still written, but no mail is sent.
                        If IsNothing(recentReportData.MailRecepienst) = False Then
                            ' The array starts with a single Nothing entry. When no attachments
                            ' were queued, that one-element array is passed to SendMail as it is.
                            Dim Attachments(0) As String
                            If AttachmentList.Count > 0 Then
                                ReDim Attachments(AttachmentList.Count - 1)
                                AttachmentList.CopyTo(Attachments)
                            End If

                            Dim usernameEmailAddress As String = ""
                            ' Each username is resolved to an address and the results are joined
                            ' with ";" and no trailing separator. For example, users u1 and u2
                            ' give "addr1;addr2".
                            If recentReportData.MailRecepienst.Count > 0 Then
                                For Z = 0 To recentReportData.MailRecepienst.Count - 1
                                    If Z = recentReportData.MailRecepienst.Count - 1 Then
                                        usernameEmailAddress = usernameEmailAddress & getEmailAddressFromUsername(recentReportData.MailRecepienst(Z))
                                    Else
                                        usernameEmailAddress = usernameEmailAddress & getEmailAddressFromUsername(recentReportData.MailRecepienst(Z)) & ";"
                                    End If
                                Next
                            Else
                                usernameEmailAddress = getEmailAddressFromUsername(recentReportData.MailRecepienst(0))
                            End If

                            ' A null or empty configured sender falls back to a fixed address. The
                            ' subject is the report's ChartTitle.
                            If String.IsNullOrEmpty(ServerConfiguration.defFromReporterEmailAddress) Then
                                MailAlerter.SendMail("reporter@domain.com", usernameEmailAddress, recentReportData.ChartTitle, Message, Attachments, True)
                            Else
                                MailAlerter.SendMail(ServerConfiguration.defFromReporterEmailAddress, usernameEmailAddress, recentReportData.ChartTitle, Message, Attachments, True)
                            End If

                            ServerDBlog.SendErrorMessage("GetDataSetReport Mail", "Sending Mail End")
                        End If
                    Catch ex As Exception
                        ServerDBlog.SendErrorMessage("GetDataSetReport Mail", "Error when sending mail " & ex.Message)
                    End Try

                End If

            End If
        End If
        ' This end marker is logged whether or not files or mail were produced.
        ServerDBlog.SendErrorMessage("GetDataSetReport", "Create Report Ended : " & recentReportData.ReportGuid)

        Return returnValue
    End Function

    ''' <summary>
    ''' Gives each report in the collection a fresh GUID and fills in its data through
    ''' QueryChartData.RealtimeQueryReport. It then saves and registers the whole collection and can
    ''' mail one combined HTML report covering every item. Any exception is logged and the function
    ''' returns Nothing instead of the collection.
    ''' </summary>
    Public Function GetRemoteDataSetReports(ByVal recentReportDataCollection As ReportDataCollectionHeader) As ReportDataCollectionHeader

        Try

            Dim RTChartData As QueryChartData

            Dim Utcdate As Long = DateTimeToUtc(Date.Now)

            Dim counter As Integer
            Dim SqlDatasetModule As New getDataSQLModule
            AddHandler SqlDatasetModule.dbError, AddressOf ServerDBLogErrorHandler.ServerDBLog_ErrorHandler
            For counter = 0 To recentReportDataCollection.ReportCollection.Count - 1
                Dim returnValue As New DataSetData
                Dim recentReportData As ReportData

                ' A new GUID replaces any existing ReportGuid on each item. This keeps the
                ' per-item CSV and PNG names distinct inside the shared date folder.
                Dim TempGUID As Guid
                TempGUID = New Guid
                TempGUID = Guid.NewGuid
                recentReportDataCollection.ReportCollection(counter).ReportGuid = Trim(TempGUID.ToString)

                recentReportData = recentReportDataCollection.ReportCollection(counter)

                RTChartData = New QueryChartData
                RTChartData.RealtimeReportData = recentReportData
                RTChartData.isCollectionHeader = True
                ' The query result is read back from RealtimeReportData.Data after this call, so
                ' RealtimeQueryReport must fill that property.
                RTChartData.RealtimeQueryReport()


                returnValue = RTChartData.RealtimeReportData.Data

                recentReportDataCollection.ReportCollection(counter).Data = returnValue
                returnValue = Nothing
            Next

            If IsNothing(recentReportDataCollection) = False Then
                ' Saving is gated on the collection's own ReportGuid, not on the item GUIDs
                ' assigned above. The file record's type argument is 1 here.
                If recentReportDataCollection.ReportGuid.Length > 0 Then
                    SaveReportCollectionHeaderToDisk(ServerConfiguration.DefReportPath & "\" & recentReportDataCollection.ReportGuid & ".xml", recentReportDataCollection)
                    ServerDBlog.CreateReportFileRecord(Utcdate, recentReportDataCollection.ReportGuid, Date.Now.ToShortDateString & " " & Date.Now.ToShortTimeString & " " & recentReportDataCollection.ReportCollectionName, 1)
                End If
            End If

            SqlDatasetModule = Nothing

            If recentReportDataCollection.EnableMailReport = True Then
                Dim AttachmentList As New ArrayList
                Dim ReportFolder As String = Date.Now.ToShortDateString
                Dim DefReportPath As String = ServerConfiguration.DefReportPath
                ' As in the single-report path, the date-named folder must exist before the CSV,
                ' PNG and HTML files are written.
                CheckCreateFolder(DefReportPath & "\" & ReportFolder)

                Dim CollectionReportGuid As String = recentReportDataCollection.ReportGuid
                Dim tempRDColection As New ReportDataCollection
                tempRDColection = recentReportDataCollection.ReportCollection

                Dim Y As Integer
                ' The mail header is built from the first item, so an empty collection throws here
                ' and the outer Catch returns Nothing.
                Dim MailReport As String = CreateReportHeader(tempRDColection(0))

                For Y = 0 To tempRDColection.Count - 1
                    ' Every item gets the configured DSN_DatabaseType before it is rendered.
                    tempRDColection(Y).DatabaseType = ServerConfiguration.DSN_DatabaseType
                    If tempRDColection(Y).EnableTable = True And tempRDColection(Y).EnableChart = False Then
                        Dim reporter As New FGReport.ReportClass
                        MailReport &= reporter.CreateTableDataSideBySide(tempRDColection(Y), False, "", "1024")

                        If tempRDColection(Y).AttachDataFile = True Then
                            DatasetToCSV(ServerConfiguration.DefReportPath & "\" & ReportFolder & "\" & tempRDColection(Y).ReportGuid & ".csv", tempRDColection(Y).Data.Data)
                            AttachmentList.Add(ServerConfiguration.DefReportPath & "\" & ReportFolder & "\" & tempRDColection(Y).ReportGuid & ".csv")
                        End If

                    ElseIf tempRDColection(Y).EnableTable = True And tempRDColection(Y).EnableChart = True Then
                        Dim reporter As New FGReport.ReportClass
                        ' The cid: reference and the attached PNG path are both built from the
                        ' item's GUID, so each inline chart can be matched to its own attachment.
                        MailReport &= reporter.CreateTableDataSideBySide(tempRDColection(Y), True, "cid:" & tempRDColection(Y).ReportGuid & "@evtelin.dk", "1024")

                        reporter.MakeReport(tempRDColection(Y), DefReportPath & "\" & ReportFolder)
                        AttachmentList.Add(DefReportPath & "\" & ReportFolder & "\" & tempRDColection(Y).ReportGuid & ".png")

                        If tempRDColection(Y).AttachDataFile = True Then
                            DatasetToCSV(ServerConfiguration.DefReportPath & "\" & ReportFolder & "\" & tempRDColection(Y).ReportGuid & ".csv", tempRDColection(Y).Data.Data)
                            AttachmentList.Add(ServerConfiguration.DefReportPath & "\" & ReportFolder & "\" & tempRDColection(Y).ReportGuid & ".csv")
                        End If


                    ElseIf tempRDColection(Y).EnableTable = False And tempRDColection(Y).EnableChart = True Then
                        Dim reporter As New FGReport.ReportClass
                        MailReport &= reporter.CreateTableDataSideBySide(tempRDColection(Y), True, "cid:" & tempRDColection(Y).ReportGuid & "@evtelin.dk", "1024")
                        reporter.MakeReport(tempRDColection(Y), DefReportPath & "\" & ReportFolder)
                        AttachmentList.Add(DefReportPath & "\" & ReportFolder & "\" & tempRDColection(Y).ReportGuid & ".png")

                        If tempRDColection(Y).AttachDataFile = True Then
                            DatasetToCSV(ServerConfiguration.DefReportPath & "\" & ReportFolder & "\" & tempRDColection(Y).ReportGuid & ".csv", tempRDColection(Y).Data.Data)
                            AttachmentList.Add(ServerConfiguration.DefReportPath & "\" & ReportFolder & "\" & tempRDColection(Y).ReportGuid & ".csv")
                        End If
                    End If
                    ' Two line breaks separate each item's section in the combined HTML, whichever
                    ' branch ran.
                    MailReport &= "<BR><BR>"
                Next

                MailReport &= CreateReportFooter()

                ' Any HTML left over for the same collection GUID is deleted first, so the new
                ' write starts from an empty file.
                If File.Exists(DefReportPath & "\" & ReportFolder & "\" & CollectionReportGuid & ".html") = True Then
                    File.Delete(DefReportPath & "\" & ReportFolder & "\" & CollectionReportGuid & ".html")
                End If

                ' The combined HTML is written under the collection GUID and then read straight
                ' back as the mail body.
                Dim MyHTMLReportWriter As New StreamWriter(DefReportPath & "\" & ReportFolder & "\" & CollectionReportGuid & ".html")
                MyHTMLReportWriter.Write(MailReport)
                MyHTMLReportWriter.Close()

                Dim reader As New StreamReader(DefReportPath & "\" & ReportFolder & "\" & CollectionReportGuid & ".html")
                Dim Message As String = reader.ReadToEnd
                reader.Close()

                ' Unlike the single-report path, an empty recipient list is checked here and skips
                ' sending.
                If IsNothing(recentReportDataCollection.MailRecepienst) = False AndAlso recentReportDataCollection.MailRecepienst.Count > 0 Then
                    Dim Attachments(0) As String
                    If AttachmentList.Count > 0 Then
                        ReDim Attachments(AttachmentList.Count - 1)
                        AttachmentList.CopyTo(Attachments)
                    End If

                    Dim usernameEmailAddress As String = ""
                    ' With more than one recipient the addresses are joined with ";". With exactly
                    ' one, it is resolved directly.
                    If recentReportDataCollection.MailRecepienst.Count > 1 Then
                        For Z = 0 To recentReportDataCollection.MailRecepienst.Count - 1
                            If Z = recentReportDataCollection.MailRecepienst.Count - 1 Then
                                usernameEmailAddress = usernameEmailAddress & getEmailAddressFromUsername(recentReportDataCollection.MailRecepienst(Z))
                            Else
                                usernameEmailAddress = usernameEmailAddress & getEmailAddressFromUsername(recentReportDataCollection.MailRecepienst(Z)) & ";"
                            End If
                        Next
                    Else
                        usernameEmailAddress = getEmailAddressFromUsername(recentReportDataCollection.MailRecepienst(0))
                    End If

                    If String.IsNullOrEmpty(ServerConfiguration.defFromReporterEmailAddress) Then
                        ' The fallback sender here differs from the single-report one. The subject
                        ' is the collection name.
                        MailAlerter.SendMail("evtelin@domain.com", usernameEmailAddress, recentReportDataCollection.ReportCollectionName, Message, Attachments, True)
                    Else
                        MailAlerter.SendMail(ServerConfiguration.defFromReporterEmailAddress, usernameEmailAddress, recentReportDataCollection.ReportCollectionName, Message, Attachments, True)
                    End If
                End If
            End If
            ' The collection is returned with its new item GUIDs and data, so the caller can find
            ' the generated files by those GUIDs.
            Return recentReportDataCollection
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("GetDataSetReports", "Error when creating report collection " & ex.Message)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Replaces the six Danish letters with HTML named entities, so "blåbær" becomes
    ''' "bl&amp;aring;b&amp;aelig;r". Other characters, including "&amp;", are left as they are. A
    ''' Nothing input throws inside the Try, and the function returns Nothing.
    ''' </summary>
    Public Function ToDanish(ByVal Message As String) As String
        Try

            Message = Message.Replace("æ", "&aelig;")
            Message = Message.Replace("Æ", "&AElig;")
            Message = Message.Replace("ø", "&oslash;")
            Message = Message.Replace("Ø", "&Oslash;")
            Message = Message.Replace("å", "&aring;")
            Message = Message.Replace("Å", "&Aring;")

            Return Message

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Module
