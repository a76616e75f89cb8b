''' <summary>
''' Collects database-layer errors. ServerDBLog_ErrorHandler is hooked to the data helper's dbError
''' event and also wrapped by the SMTP helpers. When DebugDBToFile is on, it turns each message into
''' a log-file entry for a file named after the current date. A separate in-memory queue, created by
''' InitServerDBLogErrorHandler, is read by the count and listing functions; the handler does not
''' add to it. The listing expects queued items with LogDateTime, SubRoutine and ErrorMessage
''' members, the shape of ServerDBLogErrorClass.
''' </summary>
Module ServerDBLogErrorHandler

    Public ServerDBLogErrorQueue As Queue
    Public Sub InitServerDBLogErrorHandler()
        Try
            ' 1000 is only the starting capacity; a Queue grows past it.
            ServerDBLogErrorQueue = New Queue(1000)
        Catch ex As Exception

        End Try
    End Sub
    Public Function getServerDBLogErrorCounts() As Integer
        Try
            ' Until InitServerDBLogErrorHandler runs, the queue is Nothing, and the resulting
            ' exception makes this return 0.
            Return ServerDBLogErrorQueue.Count
        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Returns the oldest entries first as formatted strings, since ToArray lists from the head of
    ''' the queue. A request above the count is cut to the count, so 5 on a queue of 3 gives 3
    ''' strings. A request of 0 gives Nothing. A negative request leaves the array Nothing, so Clone
    ''' throws and Nothing is returned.
    ''' </summary>
    Public Function getServerDBLogentries(ByVal Entries As Integer) As System.Array
        Try
            Dim myIndex As Integer

            Dim myTempLogData()
            Dim myTempText() As String = Nothing
            If Entries = 0 Then
                Return Nothing
            End If
            If Entries > ServerDBLogErrorQueue.Count Then
                myTempLogData = ServerDBLogErrorQueue.ToArray
                Entries = ServerDBLogErrorQueue.Count
            End If
            For myIndex = 0 To Entries - 1

                myTempLogData = ServerDBLogErrorQueue.ToArray
                ' Members are read by late binding, so the case of their names does not matter,
                ' but an item lacking them throws.
                Dim mycurrentEventLogRecord = myTempLogData(myIndex)
                ReDim Preserve myTempText(myIndex)
                myTempText(myIndex) = mycurrentEventLogRecord.logdatetime & " Sub Routine " & mycurrentEventLogRecord.subroutine & " ErrorMessage " & mycurrentEventLogRecord.errormessage

            Next
            Return myTempText.Clone
        Catch ex As System.SystemException
            Return Nothing
        End Try
    End Function
    Public Sub ServerDBLog_ErrorHandler(ByVal SubRoutine As String, ByVal ErrorMessage As String)
        Dim ServerDBLogErrorEntry As New LogFileQueueData

        Try

            Try
                If ServerConfiguration.DebugDBToFile = True Then

                    ' A Date with no time part converts to a date-only string in the current
                    ' culture. Removing dashes and slashes leaves digits, then .log is appended,
                    ' giving one file per day.
                    Dim mydatestring As String = Date.Today()
                    Dim RfileDateWindows As String
                    RfileDateWindows = Replace(mydatestring, "-", "")
                    RfileDateWindows = Replace(RfileDateWindows, "/", "")
                    RfileDateWindows = Replace(RfileDateWindows, "\", "")
                    RfileDateWindows = RfileDateWindows & ".log"
                    ServerDBLogErrorEntry.Device = "dbLogging"
                    ServerDBLogErrorEntry.EventData = SubRoutine & " " & ErrorMessage
                    ServerDBLogErrorEntry.LogFilePath = ServerConfiguration.DefErrorFileFolder
                    ServerDBLogErrorEntry.LogfileName = RfileDateWindows
                    ServerDBLogErrorEntry.LogDate = Date.Now.ToString
                    ServerDBLogErrorEntry.LogSeverityText = CStr(7)
                    dbFilelog.PutToLogQueue(ServerDBLogErrorEntry)
                End If
            Catch ex As Exception
                ' Failures while queuing the entry go to the Windows event log instead, so callers
                ' never see an exception.
                mdDefaults.DebugEventlog.WriteEntry(("Error in ServerDBLog_ErrorHandler " & ex.Message), EventLogEntryType.Error)
            End Try


        Finally
            ServerDBLogErrorEntry = Nothing
        End Try
    End Sub

    Public Sub SMTPError(ByVal Message As String)
        Try
            ServerDBLog_ErrorHandler("SMTP Mail Error", Message)

        Catch ex As Exception
        End Try

    End Sub
    Public Sub SMTPDebug(ByVal Message As String)
        Try
            ServerDBLog_ErrorHandler("SMTP Mail Debug :", Message)
        Catch ex As Exception

        End Try
    End Sub

End Module

Friend Class ServerDBLogErrorClass
    Public LogDateTime As DateTime
    Public SubRoutine As String
    Public ErrorMessage As String

End Class
Friend Class serverDBLogErrorItem
    Public ErrorEvent As String
End Class
