' Records log files in a LOGFILES table and deletes rows from ipnets, on Microsoft SQL Server or
' MySQL depending on the selected database type. Each method builds one statement, opens its own
' connection from mConnectionsString, runs the statement and closes the connection, so calls share
' no connection or transaction. They share only the connection string, the database-type flags,
' DebugDBClass and the LogDBError event. A file row is inserted with archive status 0, and later
' methods set its hash, paths, archive flag, status and archive start and stop times. Those later
' methods find the row by the device value passed through INET_ATON together with the file name.
' Failures come back as False or Nothing rather than as exceptions, and LogDBError is raised for
' many of them, some only when DebugDBClass is set.
Imports fglogging

Partial Public Class LogDB
    Implements mdInterface.LogDbClass


#Region "LOGFILES"

    ''' <summary>
    ''' Returns True when the delete ran, and also when IPnetID is 0, in which case no statement is
    ''' executed. Returns False when the command fails. It also returns False when the connection
    ''' cannot be created or neither database type matches, because the function then reaches its
    ''' end without a Return and yields the Boolean default. It branches on SelectedDatabaseType,
    ''' where the other methods here use mDBDatabaseType.
    ''' </summary>
    Public Function DeleteIPnet(IPnetID As Integer) As Boolean

        Try


            If SelectedDatabaseType = DatabaseType.MSSQL Then
                Dim CMDs As String

                ' The id is concatenated into the text and quoted as a string: IPnetID 42 gives
                ' Delete ipnets where ipnetid = '42'. SQL Server accepts DELETE without FROM.
                CMDs = "Delete ipnets where ipnetid = '" & IPnetID & "'"


                ' Starts as Nothing so the check below can tell whether the constructor succeeded.
                ' A constructor failure raises LogDBError but does not stop the method.
                Dim Connection As SqlClient.SqlConnection = Nothing

                ' Open new database connection 
                Try
                    Connection = New SqlClient.SqlConnection(mConnectionsString)
                Catch ex As Exception
                    RaiseEvent LogDBError("DeleteIPnet : Trying to Start SQL Connection", ex.Message)
                End Try

                Try
                    ' When the connection was never created, this block is skipped and control
                    ' falls to the end of the function, giving False.
                    If Not IsNothing(Connection) Then
                        Connection.Open()

                        ' An id of 0 skips the delete but still reaches Return True below, so 0
                        ' reports success without touching the table.
                        If IPnetID <> 0 Then
                            Try
                                Dim SQLCmd As New SqlClient.SqlCommand(CMDs, Connection)
                                SQLCmd.ExecuteNonQuery()
                            Catch ex As Exception
                                ' The command failure is reported only when DebugDBClass is set,
                                ' but the connection is closed and False is returned in both
                                ' cases.
                                If DebugDBClass Then RaiseEvent LogDBError("DeleteIPnet - DeleteIPnet", ex.Message)
                                Connection.Close()
                                Return False
                            End Try

                        End If

                        Connection.Close()
                        Return True
                    End If

                Catch ex As Exception


                    ' Reached when Open or Close throws. The connection is closed if it exists and
                    ' the event is raised unconditionally, then control falls to the end and the
                    ' result is False.
                    If Not IsNothing(Connection) Then Connection.Close()
                    RaiseEvent LogDBError("DeleteIPnet : reading data failed ", ex.Message)
                End Try


            End If

            If SelectedDatabaseType = DatabaseType.MYSQL Then
                Dim CMDs As String
                ' The MySQL form uses DELETE FROM and concatenates the id without quotes: 42 gives
                ' Delete from ipnets where ipnetid =42.
                CMDs = "Delete from ipnets where ipnetid =" & IPnetID

                Dim Connection As MySql.Data.MySqlClient.MySqlConnection = Nothing


                ' Open new database connection 

                Try
                    Connection = New MySql.Data.MySqlClient.MySqlConnection(mConnectionsString)
                Catch ex As Exception
                    RaiseEvent LogDBError("DeleteIPnet : Trying to Start SQL Connection", ex.Message)
                End Try

                Try
                    ' If the constructor above failed, Connection is Nothing and this call throws.
                    ' The exception lands in the catch below, so the outcome is False.
                    Connection.Open()

                    If IPnetID <> 0 Then

                        Try
                            Dim MySQLCmd As New MySql.Data.MySqlClient.MySqlCommand(CMDs, Connection)
                            MySQLCmd.ExecuteNonQuery()
                        Catch ex As Exception
                            If DebugDBClass Then RaiseEvent LogDBError("DeleteIPnet - DeleteIPnet", ex.Message)
                            Connection.Close()
                            Return False
                        End Try

                    End If
                    Connection.Close()
                    Return True
                Catch ex As Exception
                    ' In the MySQL branch, open and close failures are reported only when
                    ' DebugDBClass is set, whereas the MSSQL branch always reports them.
                    If DebugDBClass Then RaiseEvent LogDBError("DeleteIPnet", ex.Message)
                    If Not IsNothing(Connection) Then Connection.Close()
                End Try


            End If
        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Inserts one LOGFILES row with archivestatus fixed at 0 and returns True once the insert
    ''' executes. Any exception in either branch raises LogDBError and returns False. An unmatched
    ''' mDBDatabaseType falls through to the default False.
    ''' </summary>
    Public Function CreateLogFile(ByVal device As String, ByVal Logfilename As String, ByVal FilePath As String, ByVal TimeCreated As Long) As Boolean
        Dim CMDs As String = ""

        Try
            ' device, filename and filepath are bound as parameters, while TimeCreated is appended
            ' as a numeric literal: 12345 yields VALUES (@device,@filename,@filepath,12345,0).
            CMDs = "INSERT INTO LOGFILES " & _
                          "(device" & _
                          ",filename" & _
                          ",filepath" & _
                          ",timecreated" & _
                          ", archivestatus" & _
                          ") VALUES (" & _
                          "@device," & _
                          "@filename," & _
                          "@filepath," & _
                          TimeCreated & _
                          ",0)"

            If mDBDatabaseType = DatabaseType.MSSQL Then
                Try
                    ' The Using blocks dispose the command and the connection even when
                    ' ExecuteNonQuery throws, so this method needs no explicit Close.
                    Using connection As New SqlClient.SqlConnection(mConnectionsString)
                        connection.Open()
                        Using Command As New SqlClient.SqlCommand
                            Command.Connection = connection
                            Command.CommandText = CMDs
                            ' The device is bound as the result of INET_ATON, not as the caller's
                            ' text. Every later statement in this file binds it the same way, so
                            ' rows match only when callers pass the device in the same form used
                            ' at insert time.
                            Command.Parameters.AddWithValue("@device", INET_ATON(device))
                            Command.Parameters.AddWithValue("@filename", Logfilename)
                            Command.Parameters.AddWithValue("@filepath", FilePath)
                            Command.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    ' The MSSQL branch reports the full exception through ToString, while the
                    ' MySQL branch below reports only Message.
                    RaiseEvent LogDBError("CreateLogFile : Writing data failed ", ex.ToString())
                    Return False
                End Try

            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then
                ' Rebuilds the same text as above. MySqlCommand accepts the @name placeholders
                ' just as SqlCommand does.
                CMDs = "INSERT INTO LOGFILES " & _
                                  "(device" & _
                                  ",filename" & _
                                  ",filepath" & _
                                  ",timecreated" & _
                                  ", archivestatus" & _
                                  ") VALUES (" & _
                                  "@device," & _
                                  "@filename," & _
                                  "@filepath," & _
                                  TimeCreated & _
                                  ",0)"

                Try
                    Using connection As New MySql.Data.MySqlClient.MySqlConnection(mConnectionsString)
                        connection.Open()
                        Using Command As New MySql.Data.MySqlClient.MySqlCommand
                            Command.Connection = connection
                            Command.CommandText = CMDs
                            Command.Parameters.AddWithValue("@device", INET_ATON(device))
                            Command.Parameters.AddWithValue("@filename", Logfilename)
                            Command.Parameters.AddWithValue("@filepath", FilePath)
                            Command.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("CreateLogFile : Writing data failed ", ex.Message)
                    Return False
                End Try
            End If
        Catch ex As Exception
            RaiseEvent LogDBError("CreateLogFile ", ex.ToString())
            Return False
        Finally
            CMDs = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Sets MD5, filepath, archivefilepath and archivestatus on the rows matching device and
    ''' filename. device and filename are also assigned, but to the values already used in the WHERE
    ''' clause, so they do not change. Returns True whenever the statement executes, even when no
    ''' row matched, since the affected-row count is ignored.
    ''' </summary>
    Public Function UpdateLogFile(ByVal device As String, ByVal Logfilename As String, ByVal MD5 As String, ByVal filepath As String, ByVal ArchiveFilePath As String, ByVal ArchiveStatus As Int32) As Boolean
        Dim CMDs As String

        Try
            ' ArchiveStatus is concatenated as a literal: 3 gives archivestatus =3 where device =
            ' @device and filename = @filename. @device and @filename each appear twice but are
            ' bound once.
            CMDs = "Update LOGFILES set " & _
                                      "device = @device, " & _
                                      "filename = @filename," & _
                                      "MD5 = @md5," & _
                                      "filepath=@filepath," & _
                                      "archivefilepath=@archivefilepath," & _
                                      "archivestatus =" & ArchiveStatus & " where device = @device and filename = @filename"

            If mDBDatabaseType = DatabaseType.MSSQL Then
                Try
                    Using connection As New SqlClient.SqlConnection(mConnectionsString)
                        connection.Open()
                        Using Command As New SqlClient.SqlCommand
                            Command.Connection = connection
                            Command.CommandText = CMDs
                            Command.Parameters.AddWithValue("@device", INET_ATON(device))
                            Command.Parameters.AddWithValue("@filename", Logfilename)
                            Command.Parameters.AddWithValue("@md5", MD5)
                            Command.Parameters.AddWithValue("@filepath", filepath)
                            Command.Parameters.AddWithValue("@archivefilepath", ArchiveFilePath)
                            Command.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("UpdateLogFile : Writing data failed ", ex.ToString())
                    Return False
                End Try

            End If

            ' Same statement and parameters as the MSSQL branch, rebuilt for MySQL. Errors here
            ' are also reported with the full ToString text.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                CMDs = "Update LOGFILES set " & _
                                     "device = @device, " & _
                                     "filename = @filename," & _
                                     "MD5 = @md5," & _
                                     "filepath=@filepath," & _
                                     "archivefilepath=@archivefilepath," & _
                                     "archivestatus =" & ArchiveStatus & " where device = @device and filename = @filename"

                Try
                    Using connection As New MySql.Data.MySqlClient.MySqlConnection(mConnectionsString)
                        connection.Open()
                        Using Command As New MySql.Data.MySqlClient.MySqlCommand
                            Command.Connection = connection
                            Command.CommandText = CMDs
                            Command.Parameters.AddWithValue("@device", INET_ATON(device))
                            Command.Parameters.AddWithValue("@filename", Logfilename)
                            Command.Parameters.AddWithValue("@md5", MD5)
                            Command.Parameters.AddWithValue("@filepath", filepath)
                            Command.Parameters.AddWithValue("@archivefilepath", ArchiveFilePath)
                            Command.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("UpdateLogFile : Writing data failed ", ex.ToString())
                    Return False
                End Try
            End If
        Catch ex As Exception
            RaiseEvent LogDBError("UpdateLogFile ", ex.ToString())
            Return False
        Finally
            CMDs = Nothing
        End Try

    End Function

  
    ''' <summary>
    ''' Sets the archived flag and archivestatus on the row matched by device and filename. It
    ''' returns True once the statement executes and False on any exception, like the other update
    ''' methods.
    ''' </summary>
    Public Function UpdateArchiveStatusOnLogFile(ByVal device As String, ByVal Logfilename As String, ByVal Archived As Boolean, ByVal ArchiveStatus As Int32) As Boolean
        Dim CMDs As String = ""
        Dim dbool As Int32

        Try

            ' Archived is mapped to an integer so it can be concatenated into the SQL text: True
            ' gives archived =1 and False gives archived =0.
            If Archived = True Then dbool = 1 Else dbool = 0

            ' Archived True with ArchiveStatus 2 produces ...archived =1,archivestatus =2 where
            ' device = @device and filename = @filename.
            CMDs = "Update LOGFILES set " & _
                                      "device = @device, " & _
                                      "filename = @filename," & _
                                      "archived =" & dbool & "," & _
                                      "archivestatus =" & ArchiveStatus & " where device = @device and filename = @filename"

            If mDBDatabaseType = DatabaseType.MSSQL Then
                Try
                    Using connection As New SqlClient.SqlConnection(mConnectionsString)
                        connection.Open()
                        Using Command As New SqlClient.SqlCommand
                            Command.Connection = connection
                            Command.CommandText = CMDs
                            Command.Parameters.AddWithValue("@device", INET_ATON(device))
                            Command.Parameters.AddWithValue("@filename", Logfilename)
                            Command.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("UpdateArchiveStatusOnLogFile : Writing data failed ", ex.ToString())
                    Return False
                End Try

            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then
                CMDs = "Update LOGFILES set " & _
                                     "device = @device, " & _
                                     "filename = @filename," & _
                                     "archived =" & dbool & "," & _
                                     "archivestatus =" & ArchiveStatus & " where device = @device and filename = @filename"

                Try
                    Using connection As New MySql.Data.MySqlClient.MySqlConnection(mConnectionsString)
                        connection.Open()
                        Using Command As New MySql.Data.MySqlClient.MySqlCommand
                            Command.Connection = connection
                            Command.CommandText = CMDs
                            Command.Parameters.AddWithValue("@device", INET_ATON(device))
                            Command.Parameters.AddWithValue("@filename", Logfilename)
                            Command.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("UpdateArchiveStatusOnLogFile : Writing data failed ", ex.ToString())
                    Return False
                End Try
            End If
        Catch ex As Exception
            RaiseEvent LogDBError("UpdateArchiveStatusOnLogFile ", ex.ToString())
            Return False
        Finally
            CMDs = ""
        End Try

    End Function

    Public Function StartArchiveOnLogFile(ByVal device As String, ByVal Logfilename As String, ByVal Timestarted As Long) As Boolean
        Dim CMDs As String = ""

        Try
            CMDs = "Update LOGFILES set " & _
                                    "timearchivestart = " & Timestarted & " where device = @device and filename = @filename"
            If mDBDatabaseType = DatabaseType.MSSQL Then
                Try
                    Using connection As New SqlClient.SqlConnection(mConnectionsString)
                        connection.Open()
                        Using Command As New SqlClient.SqlCommand
                            Command.Connection = connection
                            Command.CommandText = CMDs
                            Command.Parameters.AddWithValue("@device", INET_ATON(device))
                            Command.Parameters.AddWithValue("@filename", Logfilename)
                            Command.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("StartArchiveOnLogFile : Writing data failed ", ex.ToString())
                    Return False
                End Try

            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then

                CMDs = "Update LOGFILES set " & _
                                       "timearchivestart = " & Timestarted & " where device = @device and filename = @filename"

                Try
                    Using connection As New MySql.Data.MySqlClient.MySqlConnection(mConnectionsString)
                        connection.Open()
                        Using Command As New MySql.Data.MySqlClient.MySqlCommand
                            Command.Connection = connection
                            Command.CommandText = CMDs
                            Command.Parameters.AddWithValue("@device", INET_ATON(device))
                            Command.Parameters.AddWithValue("@filename", Logfilename)
                            Command.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("StartArchiveOnLogFile : Writing data failed ", ex.ToString())
                    Return False
                End Try
            End If

        Catch ex As Exception
            RaiseEvent LogDBError("StartArchiveOnLogFile ", ex.ToString())
            Return False
        Finally
            CMDs = ""
        End Try

    End Function

    ''' <summary>
    ''' Writes Timestopped as a numeric literal into timearchivestop for the matching row, in the
    ''' same way as StartArchiveOnLogFile. All three of its error events carry ex.Message rather
    ''' than the full exception text.
    ''' </summary>
    Public Function StopArchiveOnLogFile(ByVal device As String, ByVal Logfilename As String, ByVal Timestopped As Long) As Boolean
        Dim CMDs As String = ""

        Try
            CMDs = "Update LOGFILES set " & _
                                         "timearchivestop = " & Timestopped & " where device = @device and filename = @filename"

            If mDBDatabaseType = DatabaseType.MSSQL Then
                Try
                    Using connection As New SqlClient.SqlConnection(mConnectionsString)
                        connection.Open()
                        Using Command As New SqlClient.SqlCommand
                            Command.Connection = connection
                            Command.CommandText = CMDs
                            Command.Parameters.AddWithValue("@device", INET_ATON(device))
                            Command.Parameters.AddWithValue("@filename", Logfilename)
                            Command.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("StopArchiveOnLogFile : Writing data failed ", ex.Message)
                    Return False
                End Try
            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then
                CMDs = "Update LOGFILES set " & _
                                          "timearchivestop = " & Timestopped & " where device = @device and filename = @filename"

                Try
                    Using connection As New MySql.Data.MySqlClient.MySqlConnection(mConnectionsString)
                        connection.Open()
                        Using Command As New MySql.Data.MySqlClient.MySqlCommand
                            Command.Connection = connection
                            Command.CommandText = CMDs
                            Command.Parameters.AddWithValue("@device", INET_ATON(device))
                            Command.Parameters.AddWithValue("@filename", Logfilename)
                            Command.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("StopArchiveOnLogFile : Writing data failed ", ex.Message)
                    Return False
                End Try
            End If
        Catch ex As Exception
            RaiseEvent LogDBError("StopArchiveOnLogFile ", ex.Message)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Checks whether a LOGFILES row exists for the device and file name, but the two branches use
    ''' different tests. MSSQL requires exactly one matching row whose returned filename equals
    ''' Filename. MySQL returns True for one or more rows.
    ''' </summary>
    Public Function checkLogfileExist(ByVal Device As String, ByVal Filename As String) As Boolean
        Dim CMDs As String = ""
        ' Created before the Try and filled only by the MSSQL branch. The MySQL branch fills its
        ' own DataSet.
        Dim datasetretrun As New DataSet

        Try
            CMDs = "select filename from logfiles where filename = @filename and device = @device"

            If mDBDatabaseType = DatabaseType.MSSQL Then
                Try
                    Using connection As New SqlClient.SqlConnection(mConnectionsString)
                        connection.Open()
                        Using Command As New SqlClient.SqlCommand(CMDs, connection)
                            Command.Parameters.AddWithValue("@filename", Filename)
                            Command.Parameters.AddWithValue("@device", INET_ATON(Device))
                            Using SDA As New SqlClient.SqlDataAdapter
                                SDA.SelectCommand = Command
                                SDA.Fill(datasetretrun)

                                ' Filling from one SELECT produces one table, so the row count is
                                ' the test that matters. Requiring exactly 1 rejects both a
                                ' missing entry and duplicated entries.
                                If datasetretrun.Tables.Count = 1 Then
                                    If datasetretrun.Tables(0).Rows.Count = 1 Then
                                        ' Compares the stored filename with the argument again in
                                        ' VB, so the result depends on this comparison as well as
                                        ' on the database's own WHERE match.
                                        If datasetretrun.Tables(0).Rows(0).Item(0) = Filename Then Return True
                                        Return False
                                    Else
                                        Return False
                                    End If
                                Else
                                    Return False
                                End If

                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    RaiseEvent LogDBError("checkLogfileExist ", ex.Message)
                    Return False
                End Try
               
            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then

               
                Dim datasetretrunmysql As New DataSet

                Try
                    Using connection As New MySql.Data.MySqlClient.MySqlConnection(mConnectionsString)
                        connection.Open()
                        Using SDA As New MySql.Data.MySqlClient.MySqlDataAdapter
                            ' Here the command is created as the adapter's SelectCommand and the
                            ' parameters are added to it there, with the same names and values as
                            ' the MSSQL branch.
                            SDA.SelectCommand = New MySql.Data.MySqlClient.MySqlCommand(CMDs, connection)
                            SDA.SelectCommand.Parameters.AddWithValue("@filename", Filename)
                            SDA.SelectCommand.Parameters.AddWithValue("@device", INET_ATON(Device))
                            SDA.Fill(datasetretrunmysql)

                            If Not IsNothing(datasetretrunmysql) Then

                                If datasetretrunmysql.Tables.Count > 0 Then
                                    ' Any positive row count counts as found, so two duplicate
                                    ' rows give True here but False in the MSSQL branch.
                                    If datasetretrunmysql.Tables(0).Rows.Count > 0 Then
                                        Return True
                                    Else
                                        Return False
                                    End If
                                Else
                                    Return False
                                End If

                            End If

                        End Using
                    End Using
                Catch ex As Exception
                    RaiseEvent LogDBError("checkLogfileExist ", ex.Message)
                    Return False
                End Try
               
            End If

           
        Catch ex As Exception
            ' Errors that escape both branches are reported only when DebugDBClass is set. If
            ' neither database type matches, no branch returns and the function ends with False.
            If DebugDBClass Then RaiseEvent LogDBError("checkLogfileExist ", ex.Message)
            Return False
        Finally
            CMDs = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Turns the rows from getLogfilesByDevice into LogfileArchiveStatus objects, reading columns
    ''' by position: 0 ID, 1 creation time, 2 and 3 archive start and stop, 4 file name, 5 MD5 and 7
    ''' archive status; column 6 is not read. Device is passed on unchanged as a number. Returns an
    ''' empty list when the first table has no rows.
    ''' </summary>
    Public Function getLogFilesByDeviceByList(ByVal Device As Int64) As List(Of PelbeVel.LogfileArchiveStatus)
        Dim reply As New List(Of PelbeVel.LogfileArchiveStatus)

        Try
            Dim logfiles As PelbeVel.DataSetData = getLogfilesByDevice(Device)
            ' AndAlso skips the Status read when logfiles is Nothing. When the condition fails,
            ' control reaches the end of the function and the result is Nothing.
            If Not IsNothing(logfiles) AndAlso logfiles.Status Then

                For Each drr As DataRow In logfiles.Data.Tables(0).Rows
                    Dim tmpLogfile As New PelbeVel.LogfileArchiveStatus
                    With tmpLogfile
                        .ID = drr.Item(0).ToString()
                        ' A DBNull or unparsable creation time makes Parse throw, and the catch
                        ' then discards the whole list. Start and stop are parsed only when not
                        ' DBNull; otherwise those properties keep whatever the new object was
                        ' initialised with.
                        .TimeCreated = DateTime.Parse(drr.Item(1))
                        If Not IsDBNull(drr.Item(2)) Then .TimeArchiveStart = DateTime.Parse(drr.Item(2))
                        If Not IsDBNull(drr.Item(3)) Then .TimeArchiveStop = DateTime.Parse(drr.Item(3))

                        .Filename = drr.Item(4).ToString()
                        .MD5Checksum = drr.Item(5).ToString()

                        ' Column 7 is assigned through VB's implicit conversion to the property's
                        ' type. A value that cannot convert throws, and the method returns
                        ' Nothing.
                        .ArchiveStatus = drr.Item(7)
                    End With

                    reply.Add(tmpLogfile)
                Next

                Return reply
            End If

        Catch ex As Exception
            ' Any failure discards the rows already built and returns Nothing, without raising
            ' LogDBError.
            Return Nothing
        End Try

    End Function
#End Region


End Class
