Imports PelbeVel
Imports FGLogging
Partial Friend Class CustomerManager
    Inherits MarshalByRefObject
    Implements ISyslogServerManager

    ''' <summary>
    ''' Asks the device's host object whether an event action matches the log message. Any exception
    ''' from the lookup or the check makes the method return False, so False covers both "no such
    ''' action" and a failed lookup.
    ''' </summary>
    Public Function EventActionExist(Device As String, Logmessage As String) As Boolean Implements ISyslogServerManager.EventActionExist
        Try

            Return mdConfig.mHostObject(Device).eventactionexist(Logmessage)

        Catch ex As Exception

        End Try
        Return False
    End Function
    ''' <summary>
    ''' The change is made on the device's host object and then saveeventconfiguration is called on
    ''' the same object. Both calls must succeed for the method to return normally. Exceptions are
    ''' rethrown to the remote caller, unlike the read-only check above.
    ''' </summary>
    Public Sub EnableDisableEventAction(device As String, logmessage As String, EnableDisable As Boolean) Implements ISyslogServerManager.EnableDisableEventAction
        Try

            mdConfig.mHostObject(device).enabledisableeventaction(logmessage, EnableDisable)
            mdConfig.mHostObject(device).saveeventconfiguration()

        Catch ex As Exception
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Uses the same remove-then-save order as EnableDisableEventAction. If the removal throws, the
    ''' save is skipped and the exception is rethrown.
    ''' </summary>
    Public Sub RemoveEventAction(Device As String, LogMessage As String) Implements ISyslogServerManager.RemoveEventAction
        Try

            mdConfig.mHostObject(Device).removeeventaction(LogMessage)

            mdConfig.mHostObject(Device).saveeventconfiguration()

        Catch ex As Exception
            Throw
        End Try

    End Sub
    Public Function GetDataset(ByVal sqlString As String, Optional ByVal Page As Integer = 0, Optional ByVal PageSize As Integer = 0, Optional ByVal SQLCountString As String = "", Optional ByVal DatasetTableName As String = "", Optional ByVal SQLCreateString As String = "") As PelbeVel.DataSetData Implements ISyslogServerManager.GetDataset
        Dim DS As New PelbeVel.DataSetData
        Dim GetDsSQL As New getDataSQLModule
        Try
            ' The module raises database errors through its dbError event, and this handler sends
            ' them to the server error handler. It is attached before RetrieveDataset so that
            ' errors raised during the query are reported.
            AddHandler GetDsSQL.dbError, AddressOf ServerDBLogErrorHandler.ServerDBLog_ErrorHandler
            ' A Page and PageSize of 0 and the empty strings are the defaults, passed straight to
            ' RetrieveDataset. This method does no paging of its own.
            DS = GetDsSQL.RetrieveDataset(sqlString, Page, PageSize, SQLCountString, DatasetTableName, SQLCreateString)
            Return DS
        Catch ex As Exception
            Return Nothing
        Finally
            GetDsSQL = Nothing
            DS = Nothing
        End Try
    End Function
    Public Function GetDataSetReport(ByVal sqlString As String, Optional ByVal Page As Integer = 0, Optional ByVal PageSize As Integer = 0, Optional ByVal SQLCountString As String = "", Optional ByVal DatasetTableName As String = "", Optional ByVal SQLCreateString As String = "", Optional ByVal recentReportData As PelbeVel.ReportData = Nothing) As PelbeVel.DataSetData Implements ISyslogServerManager.GetDataSetReport
        Try
            ' This overload hands every argument to getRemoteDatasetReport unchanged. Any
            ' exception becomes Nothing.
            Return getRemoteDatasetReport(sqlString, Page, PageSize, SQLCountString, DatasetTableName, SQLCreateString, recentReportData)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function PutReportToSchedule(SchSettings As PelbeVel.ScheduleSettings) As Boolean Implements ISyslogServerManager.PutReportToSchedule
        Try
            ' If AddScheduleToServer throws, the error is logged. No Return runs after that, so
            ' the function yields its default value, False.
            Return AddScheduleToServer(SchSettings)
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("PutReportDataToSchedule ", ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Wraps AddScheduleToServer in a ScheduleActionResult. Only a Nothing setting gets an
    ''' explanatory StatusText. A False from the server call or an exception gives Status False with
    ''' no text.
    ''' </summary>
    Public Function AddSchedule(SchSettings As ScheduleSettings) As ScheduleActionResult Implements ISyslogServerManager.AddSchedule
        Dim Result As New PelbeVel.ScheduleActionResult
        Try
            If IsNothing(SchSettings) Then
                Result.Status = False
                Result.StatusText = "Failed to add Schedule, no setting applied."
                Return Result
            End If
            If AddScheduleToServer(SchSettings) Then
                Result.Status = True
            Else
                Result.Status = False
            End If
        Catch ex As Exception
            Result.Status = False
        End Try
        Return Result
    End Function
    Public Function GetDataSetReport(ByVal recentreportdata As PelbeVel.ReportData) As PelbeVel.DataSetData Implements ISyslogServerManager.GetDataSetReport
        Try
            ' Reports flagged as scheduled are not run here and return Nothing. Only reports with
            ' ScheduleReport False get data.
            If recentreportdata.ScheduleReport = True Then
                Return Nothing
            End If
            ' InitSchReport runs on the report first. The query then uses the report's own SQL,
            ' paging and count fields, with an empty table name.
            InitSchReport(recentreportdata)
            Return getRemoteDatasetReport(recentreportdata.SQLQuery, recentreportdata.SQLPage, recentreportdata.SQLPageSize, recentreportdata.SQLCountQuery, "", recentreportdata.SQLCreateQuery, recentreportdata)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Runs every report in the collection and archives the filled collection as XML. When mail is
    ''' enabled, it also builds an HTML mail with chart images and CSV attachments. The same header
    ''' object is filled in place and returned. If any step throws, the error is logged and Nothing
    ''' is returned.
    ''' </summary>
    Public Function GetDataSetReports(recentReportDataCollection As PelbeVel.ReportDataCollectionHeader) As PelbeVel.ReportDataCollectionHeader Implements ISyslogServerManager.GetDataSetReports
        Dim GetDsSQL As New getDataSQLModule
        Try
            ' This is taken before any query runs, so the report file record stores when
            ' generation started, not when it finished.
            Dim StartPoint As Long = DateTimeToUtc(Date.Now)
            AddHandler GetDsSQL.dbError, AddressOf ServerDBLogErrorHandler.ServerDBLog_ErrorHandler
            Dim i As Integer = 0

            For i = 0 To recentReportDataCollection.ReportCollection.Count - 1
                Dim DS As New PelbeVel.DataSetData

                Dim Guidv4 As New Guid
                Guidv4 = Guid.NewGuid()
                ' Each report gets a fresh GUID on every run. That GUID names the report's CSV and
                ' PNG files and its inline image reference, so each run writes files under new
                ' names.
                recentReportDataCollection.ReportCollection(i).ReportGuid = Trim(Guidv4.ToString)
                Dim recentReportData = recentReportDataCollection.ReportCollection(i)

                ' QueryChartData runs the query for one report. isCollectionHeader is set before
                ' RealtimeQueryReport, and the filled data is read back from RealtimeReportData.
                Dim q As New QueryChartData
                q.RealtimeReportData = recentReportData
                q.isCollectionHeader = True
                q.RealtimeQueryReport()
                DS = q.RealtimeReportData.Data

                recentReportDataCollection.ReportCollection(i).Data = DS

                q = Nothing
                DS = Nothing
            Next
            If Not IsNothing(recentReportDataCollection) Then
                ' The archive is written only when the collection has a non-empty ReportGuid. It
                ' is saved as that GUID plus .xml in the report folder, the same path
                ' GetArchivedReportDataCollectionHeader reads later.
                If recentReportDataCollection.ReportGuid.Length > 0 Then
                    Dim recentReportFile As String = ServerConfiguration.DefReportPath & "\" & recentReportDataCollection.ReportGuid & ".xml"
                    SaveReportCollectionHeaderToDisk(recentReportFile, recentReportDataCollection)
                    ' The record title is the short date, a space, the short time, a space, and
                    ' then the collection name.
                    ServerDBlog.CreateReportFileRecord(StartPoint, recentReportDataCollection.ReportGuid, Date.Now.ToShortDateString & " " & Date.Now.ToShortTimeString & " " & recentReportDataCollection.ReportCollectionName, 1)

                End If
            End If
            If recentReportDataCollection.EnableMailReport = True Then
                Dim FilesToSend As New ArrayList
                Dim datestr As String = Date.Now.ToShortDateString
                Dim basepath As String = ServerConfiguration.DefReportPath
                ' Mail output goes to a subfolder named by today's short date string, which is
                ' created if needed. The CSV, PNG and HTML files for this run are all written
                ' there.
                CheckCreateFolder(basepath & "\" & datestr)
                Dim Guidstr = recentReportDataCollection.ReportGuid
                Dim reportwebstr As String
                Dim sr As IO.StreamReader
                Dim reportstr As String
                Dim reportIndex As Integer = 0
                Dim rptcol As New PelbeVel.ReportDataCollection
                rptcol = recentReportDataCollection.ReportCollection
                ' The page header is built from the first report, so the mail branch needs at
                ' least one report. With an empty collection the index throws and the catch
                ' returns Nothing.
                reportwebstr = CreateReportHeader(rptcol(0))
                For reportIndex = 0 To rptcol.Count - 1

                    ' DatabaseType is copied from the server configuration onto each report before
                    ' it is rendered.
                    rptcol(reportIndex).DatabaseType = ServerConfiguration.DSN_DatabaseType
                    ' There are three cases. A table-only report is rendered without an image
                    ' reference and attaches no chart. Table plus chart and chart only both render
                    ' with an inline image reference, draw a PNG into the dated folder and attach
                    ' it. A report with neither flag adds only the spacer below.
                    If rptcol(reportIndex).EnableTable = True And rptcol(reportIndex).EnableChart = False Then
                        Dim myReport As New FGReport.ReportClass

                        reportwebstr = reportwebstr & myReport.CreateTableDataSideBySide(rptcol(reportIndex), False, "", "1024")
                        If rptcol(reportIndex).AttachDataFile = True Then
                            ' When AttachDataFile is set, the report's data table is written to
                            ' GUID.csv in the dated folder, and that path is queued as an
                            ' attachment.
                            DatasetToCSV(ServerConfiguration.DefReportPath & "\" & datestr & "\" & rptcol(reportIndex).ReportGuid & ".csv", rptcol(reportIndex).Data.Data)
                            FilesToSend.Add(ServerConfiguration.DefReportPath & "\" & datestr & "\" & rptcol(reportIndex).ReportGuid & ".csv")
                        End If
                    ElseIf rptcol(reportIndex).EnableTable = True And rptcol(reportIndex).EnableChart = True Then
                        Dim myReport As New FGReport.ReportClass

                        ' The cid reference ties the HTML to the report GUID. The attachment path
                        ' added below assumes MakeReport writes GUID.png into the dated folder.
                        reportwebstr = reportwebstr & myReport.CreateTableDataSideBySide(rptcol(reportIndex), True, "cid:" & rptcol(reportIndex).ReportGuid & "@evtelin.dk", "1024")
                        myReport.MakeReport(rptcol(reportIndex), basepath & "\" & datestr)
                        FilesToSend.Add(basepath & "\" & datestr & "\" & rptcol(reportIndex).ReportGuid & ".png")
                        If rptcol(reportIndex).AttachDataFile = True Then
                            DatasetToCSV(ServerConfiguration.DefReportPath & "\" & datestr & "\" & rptcol(reportIndex).ReportGuid & ".csv", rptcol(reportIndex).Data.Data)
                            FilesToSend.Add(ServerConfiguration.DefReportPath & "\" & datestr & "\" & rptcol(reportIndex).ReportGuid & ".csv")
                        End If
                    ElseIf rptcol(reportIndex).EnableTable = False And rptcol(reportIndex).EnableChart = True Then
                        Dim myReport As New FGReport.ReportClass

                        ' Rendering here is identical to the table-plus-chart case. Both pass True
                        ' to CreateTableDataSideBySide and attach the PNG and the optional CSV.
                        reportwebstr = reportwebstr & myReport.CreateTableDataSideBySide(rptcol(reportIndex), True, "cid:" & rptcol(reportIndex).ReportGuid & "@evtelin.dk", "1024")
                        myReport.MakeReport(rptcol(reportIndex), basepath & "\" & datestr)
                        FilesToSend.Add(basepath & "\" & datestr & "\" & rptcol(reportIndex).ReportGuid & ".png")
                        If rptcol(reportIndex).AttachDataFile = True Then
                            DatasetToCSV(ServerConfiguration.DefReportPath & "\" & datestr & "\" & rptcol(reportIndex).ReportGuid & ".csv", rptcol(reportIndex).Data.Data)
                            FilesToSend.Add(ServerConfiguration.DefReportPath & "\" & datestr & "\" & rptcol(reportIndex).ReportGuid & ".csv")
                        End If
                    End If
                    ' Two line breaks separate the reports in the mail body, and one pair also
                    ' follows the last report.
                    reportwebstr = reportwebstr & "<BR><BR>"

                Next
                reportwebstr = reportwebstr & CreateReportFooter()
                ' Any earlier HTML for this collection GUID in today's folder is deleted first.
                ' The full page is then written to that path.
                If System.IO.File.Exists(basepath & "\" & datestr & "\" & Guidstr & ".html") = True Then
                    System.IO.File.Delete(basepath & "\" & datestr & "\" & Guidstr & ".html")
                End If
                Dim sw As New IO.StreamWriter(basepath & "\" & datestr & "\" & Guidstr & ".html")
                sw.Write(reportwebstr)
                sw.Close()

                ' The mail body is read back from the file just written, so the mail carries
                ' exactly what was saved to disk.
                sr = New IO.StreamReader(basepath & "\" & datestr & "\" & Guidstr & ".html")
                reportstr = sr.ReadToEnd
                sr.Close()
                ' Mail is sent only when there is at least one recipient. With EnableMailReport
                ' set but no recipients, the files are still written.
                If Not IsNothing(recentReportDataCollection.MailRecepienst) AndAlso recentReportDataCollection.MailRecepienst.Count > 0 Then
                    ' attch starts as a one-element array. When files were collected, it is
                    ' replaced by an array sized to FilesToSend and filled in the same order.
                    Dim attch(0) As String
                    If FilesToSend.Count > 0 Then
                        attch = New String(FilesToSend.Count - 1) {}
                        FilesToSend.CopyTo(attch)
                    End If
                    Dim MailRecepient As String = ""
                    ' Usernames are resolved to addresses and joined with semicolons, with none
                    ' after the last. For example, three users give addrA;addrB;addrC. A single
                    ' user skips the loop.
                    If recentReportDataCollection.MailRecepienst.Count > 1 Then
                        For i = 0 To recentReportDataCollection.MailRecepienst.Count - 1
                            If i = recentReportDataCollection.MailRecepienst.Count - 1 Then
                                MailRecepient = MailRecepient & mdScheduler.getEmailAddressFromUsername(CStr(recentReportDataCollection.MailRecepienst.Item(i)))
                            Else
                                MailRecepient = MailRecepient & mdScheduler.getEmailAddressFromUsername(CStr(recentReportDataCollection.MailRecepienst.Item(i))) & ";"
                            End If
                        Next

                    Else
                        MailRecepient = mdScheduler.getEmailAddressFromUsername(CStr(recentReportDataCollection.MailRecepienst.Item(0)))
                    End If
                    ' The mail is sent from the configured reporter address, with the collection
                    ' name as the subject and the HTML read back from disk as the body.
                    MailAlerter.SendMail(ServerConfiguration.defFromReporterEmailAddress, MailRecepient, recentReportDataCollection.ReportCollectionName, reportstr, attch, True)
                End If
            End If
            ' The caller gets the same collection object, now holding a new GUID and new data for
            ' each report.
            Return recentReportDataCollection
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("GetDataSetReports", "Error when creating report collection " & ex.Message)
            Return Nothing
        Finally
            GetDsSQL = Nothing
        End Try
    End Function
    ''' <summary>
    ''' A null ReportGuid gives 0. An exception returns Nothing, which becomes 0 as an Integer, so
    ''' callers see 0 in both cases.
    ''' </summary>
    Public Function GetArchivedReportDataType(ByVal ReportGuid As String) As Integer Implements ISyslogServerManager.GetArchivedReportDataType
        Try
            If Not IsNothing(ReportGuid) Then
                Return ServerDBlog.GetArchivedReportDataTypeFromDB(ReportGuid)
            End If
            Return 0
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function GetArchivedReportData(ByVal ReportGuid As String) As PelbeVel.ReportData Implements ISyslogServerManager.GetArchivedReportData
        Try
            If Not IsNothing(ReportGuid) Then
                ' A single archived report is read from its trimmed GUID plus .xml in the report
                ' folder. A null GUID or any failure gives Nothing.
                Return LoadReportDataFromDisk(ServerConfiguration.DefReportPath & "\" & Trim(ReportGuid) & ".xml")
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function GetArchivedReportDataCollectionHeader(ByVal ReportGuid As String) As PelbeVel.ReportDataCollectionHeader Implements ISyslogServerManager.GetArchivedReportDataCollectionHeader
        Try
            If Not IsNothing(ReportGuid) Then
                Dim reportfilename As String = ServerConfiguration.DefReportPath & "\" & Trim(ReportGuid) & ".xml"
                ' Reads the XML that GetDataSetReports saves for a collection. A null GUID or any
                ' failure gives Nothing.
                Return LoadReportsDataCollectionHeader(reportfilename)
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' The database record is deleted before the XML file. If the record deletion returns False, no
    ''' Return runs and the function gives its default False. If the file deletion then fails, the
    ''' record is already gone.
    ''' </summary>
    Public Function DeleteArchivedReportData(ByVal reportid As String) As Boolean Implements ISyslogServerManager.DeleteArchivedReportData
        Try
            If ServerDBlog.DeleteReportFileRecord(reportid) = True Then
                If DeleteReportDatasetDataFromDisk(ServerConfiguration.DefReportPath & "\" & Trim(reportid) & ".xml") = True Then
                    Return True
                Else
                    Return False
                End If

            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' On an exception the caller gets a DataSetData with Status False and the exception message,
    ''' not Nothing.
    ''' </summary>
    Public Function getAlertRecordProperties(AlertID As String) As PelbeVel.DataSetData Implements ISyslogServerManager.getAlertRecordProperties
        Try
            Return ServerDBlog.getAlertProperties(AlertID)
        Catch ex As Exception
            Dim newdat As New PelbeVel.DataSetData
            newdat.StatusText = "Error whe trying to get Alert Record " & ex.Message
            newdat.Status = False
            Return newdat
        End Try
    End Function
    Public Function getEventRecordProperties(EventID As String) As PelbeVel.DataSetData Implements ISyslogServerManager.getEventRecordProperties
        Try
            Return ServerDBlog.getEventProperties(EventID)
        Catch ex As Exception
            Dim newdat As New PelbeVel.DataSetData
            newdat.StatusText = "Error whe trying to get Event Record " & ex.Message
            newdat.Status = False
            Return newdat
        End Try
    End Function
    Public Function setEventResolution(EventID As String, State As Integer, User As String) As Boolean Implements ISyslogServerManager.setEventResolution
        Try
            ' The new state and user go straight to the store. An exception gives False.
            Return ServerDBlog.SetEventResolution(EventID, State, User)
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Sub SaveAlertView(AlertViewName As String, AlertviewDescription As String, Alertview As String) Implements ISyslogServerManager.SaveAlertView
        Try

            ' Only the view text is passed through CheckSQLStr before it is stored. The store call
            ' takes the view before the description. Any exception is ignored, so the caller gets
            ' no result either way.
            ServerDBlog.SaveAlertview(AlertViewName, CheckSQLStr(Alertview), AlertviewDescription)
        Catch ex As Exception

        End Try
    End Sub
    Public Function getAllAlertViews() As PelbeVel.AlertViewCollection Implements ISyslogServerManager.getAllAlertViews
        Try
            Return ServerDBlog.getAllAlertViews()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' With DeleteUnderlayingEvents, the mapping is removed first, then the events, then the alert,
    ''' and a False from the event deletion stops before the alert. Without it, the alert is deleted
    ''' first and the mapping only after that succeeds. When the alert deletion fails, or on any
    ''' exception, the function returns its default False.
    ''' </summary>
    Public Function DeleteAlert(AlertID As String, Optional DeleteUnderlayingEvents As Boolean = False) As Boolean Implements ISyslogServerManager.DeleteAlert
        Try
            Dim AlertIDStr As String = AlertID
            If DeleteUnderlayingEvents = True Then
                DelAlertEventMapping(AlertID)
                If ServerDBlog.DeleteEventsByAlertID(AlertID) Then
                    If ServerDBlog.DeleteAlert(AlertID) Then
                        Return True
                    End If
                Else
                    Return False
                End If
            ElseIf DeleteUnderlayingEvents = False Then
                If ServerDBlog.DeleteAlert(AlertID) Then
                    DelAlertEventMapping(AlertID)
                    Return True
                Else
                    Return False
                End If
            End If
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Alerts are processed in array order with the same steps as DeleteAlert. The first failure
    ''' returns False, and alerts deleted before it stay deleted. An empty array returns True.
    ''' </summary>
    Public Function DeleteAlerts(AlertID() As String, Optional DeleteUnderlayingEvents As Boolean = False) As Boolean Implements ISyslogServerManager.DeleteAlerts
        Try
            Dim i As Integer = 0
            Dim AlertIDStr As String
            For i = 0 To AlertID.Length - 1
                AlertIDStr = AlertID(i)
                If DeleteUnderlayingEvents = True Then
                    DelAlertEventMapping(AlertIDStr)
                    If ServerDBlog.DeleteEventsByAlertID(AlertIDStr) Then
                        If ServerDBlog.DeleteAlert(AlertIDStr) Then
                        Else
                            Return False
                        End If
                    Else
                        Return False
                    End If
                ElseIf DeleteUnderlayingEvents = False Then
                    If ServerDBlog.DeleteAlert(AlertIDStr) Then
                        DelAlertEventMapping(AlertIDStr)
                    Else
                        Return False
                    End If
                End If
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function SendSMTPTestMessage(Sender As String, Message As String, Subject As String, Receiver As String, attachments As String()) As Boolean Implements ISyslogServerManager.SendSMTPTestMessage
        Try
            ' SendMail's own result is returned. An exception gives the default False.
            Return MailAlerter.SendMail(Sender, Receiver, Subject, Message, attachments, True)
        Catch ex As Exception

        End Try
    End Function
    Public Function GetIPAddressFromDNS(DNSName As String) As String Implements ISyslogServerManager.GetIPAddressFromDNS
        Try
            ' This and the two lookups below are thin wrappers. Any exception returns Nothing
            ' rather than an empty string.
            Return getAllIPaddresses(DNSName)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function GetIPAddressFromHostName(DNSName As String) As String Implements ISyslogServerManager.GetIPAddressFromHostName
        Try
            Return getIPaddress(DNSName)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function GetDNSFromIPAddress(IPAddress As String) As String Implements ISyslogServerManager.GetDNSFromIPAddress
        Try
            ' Returns whatever getAllDNSNames yields for the address, or Nothing on any exception.
            Return getAllDNSNames(IPAddress)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
