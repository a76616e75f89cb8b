Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports mdInterface
Imports PelbeVel

Partial Public Class LogDB
    Implements LogDbClass

    ''' <summary>
    ''' Adds one event to an existing alert. It updates the alert row, links the event to the alert
    ''' in alerteventcol, and inserts the event row itself. It returns True on success and False
    ''' when a write or the string building fails, reporting details through LogDBError. When
    ''' mDBDatabaseType is neither MSSQL nor MYSQL, neither branch runs, and the function ends
    ''' without an explicit Return, which yields the Boolean default False.
    ''' </summary>
    Public Function CreateUpDateAlert(inData As DbQueueData) As Boolean Implements LogDbClass.CreateUpDateAlert
        Dim EventSQLString As String = ""
        Dim UpDateSQLString As String = ""
        Dim InsertSQLString As String = ""
        Try
            ' This UPDATE and INSERT are used by the MSSQL branch. The MYSQL branch rebuilds both
            ' without the ROWLOCK hints and without setting severity. AlertID and EventID are
            ' written as quoted strings.
            UpDateSQLString = "UPDATE alerts with (ROWLOCK) SET alertcount = " &
                inData.AlertCount & ", timelastevent = " & inData.UTCTime & ", severity = " & inData.AlertSeverity & " WHERE (AlertID = '" & inData.AlertID.ToString & "')"
            InsertSQLString = "INSERT into alerteventcol with (ROWLOCK) (AlertID, EventID) VALUES ('" &
                inData.AlertID.ToString & "','" & inData.EventID.ToString & "')"
            ' A missing message becomes an empty string so the later EventMessage.ToString cannot
            ' fail on Nothing. The error event is raised, but the write still goes ahead.
            If String.IsNullOrEmpty(inData.EventMessage) Then
                inData.EventMessage = ""
                RaiseEvent LogDBError("CreateUpDateAlert", "No data in Eventmessage : Source " & inData.Device)
            End If
            ' DeviceType gets the same default because it is later written through .ToString.
            If IsNothing(inData.DeviceType) Then
                inData.DeviceType = ""
            End If

            If mDBDatabaseType = DatabaseType.MSSQL Then
                Try
                    Using conn As New SqlConnection(mConnectionsString)
                        conn.Open()

                        Using dbcommand As New SqlCommand
                            ' The device value passes through INET_ATON before concatenation, and
                            ' most free-text fields pass through CheckSQLStr. EventCode is written
                            ' as CInt. The values must stay in the same order as the column list.
                            EventSQLString = "insert into events with (ROWLOCK) (eventid,timecollected,device,logmessage,severity,facility,event, devicetype, eventcount, childid,source,category,eventuser,eventcode) values('" &
                                inData.EventID.ToString & "', '" &
                                inData.UTCTime & " ', " &
                                INET_ATON(inData.Device) & ", '" &
                                CheckSQLStr(inData.EventTag) & "', '" &
                                inData.Severity & "', '" &
                                inData.Facility & "', '" &
                                inData.EventMessage.ToString & "', '" &
                                inData.DeviceType.ToString & "', " &
                                inData.EventCount & "," &
                                inData.EventChildID & ",'" &
                                CheckSQLStr(inData.EventSource) & "','" &
                                CheckSQLStr(inData.EventCategory) & "','" &
                                CheckSQLStr(inData.EventUser) & "'," &
                                CInt(inData.EventCode) & ")"

                            ' All three statements go in one batch and run with one
                            ' ExecuteNonQuery. The order is: update the alert, link the event,
                            ' insert the event.
                            EventSQLString = UpDateSQLString & ";" & vbNewLine & InsertSQLString & ";" & vbNewLine & EventSQLString & ";" & vbNewLine
                            ' _SqlCommandTimeout covers the whole batch, not each statement.
                            dbcommand.CommandTimeout = _SqlCommandTimeout
                            dbcommand.Connection = conn
                            dbcommand.CommandText = EventSQLString
                            dbcommand.ExecuteNonQuery()
                        End Using
                    End Using

                    Return True

                Catch ex As Exception
                    ' The failing SQL text is appended to the report so the value that broke the
                    ' batch can be seen.
                    RaiseEvent LogDBError("CreateUpdateAlert : Writing data failed ",
                                          ex.ToString & " SQLString " & EventSQLString)
                    Return False
                End Try
            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then

                ' MySQL variant: no ROWLOCK hints, and severity is left unchanged.
                UpDateSQLString = "UPDATE alerts SET alertcount = " & inData.AlertCount & ", timelastevent = " & inData.UTCTime & " WHERE (AlertID = '" & inData.AlertID.ToString & "')"

                InsertSQLString = "INSERT into alerteventcol (AlertID, EventID) VALUES ('" & inData.AlertID.ToString & "','" & inData.EventID.ToString & "')"

                Try
                    Using conn As New MySqlConnection(mConnectionsString)

                        conn.Open()

                        Using dbcommand As New MySqlCommand
                            ' Here INET_ATON runs inside MySQL, so the device address is embedded
                            ' as a double-quoted literal. EventTag and DeviceType are escaped with
                            ' MySqlHelper.EscapeString. Source, category, user and event code are
                            ' not written in this branch.
                            EventSQLString = "insert into events (eventid,datetime,device,logmessage,severity,facility,event, devicetype, eventcount, childid) values('" &
                                inData.EventID.ToString & "', '" &
                                inData.UTCTime & " ',  INET_ATON(""" &
                                inData.Device & """), '" &
                                MySqlHelper.EscapeString(inData.EventTag) & "', '" &
                                inData.Severity & "', '" &
                                inData.Facility & "', '" &
                                inData.EventMessage.ToString & "', '" &
                                MySqlHelper.EscapeString(inData.DeviceType.ToString) & "', '" &
                                inData.EventCount.ToString & "'," & inData.EventChildID & ")"
                            ' Three separate executions on one connection, in the order update,
                            ' insert event, insert link; this differs from the MSSQL batch order.
                            ' If a later statement throws, the earlier ones have already executed,
                            ' and the Catch returns False.
                            dbcommand.Connection = conn
                            dbcommand.CommandText = UpDateSQLString
                            dbcommand.ExecuteNonQuery()
                            dbcommand.CommandText = EventSQLString
                            dbcommand.ExecuteNonQuery()
                            dbcommand.CommandText = InsertSQLString
                            dbcommand.ExecuteNonQuery()

                        End Using
                    End Using

                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("CreateUpdateAlert : Writing data failed ",
                                          ex.Message)

                    Return False

                End Try
            End If
        Catch ex As Exception
            ' The outer handler catches failures while building the strings, for example a Nothing
            ' field used with .ToString. It reports them only when DebugDBClass is True, and the
            ' result is False either way.
            If DebugDBClass = True Then
                RaiseEvent LogDBError("CreateUpDateAlert ", ex.ToString)
            End If
            Return False
        Finally
            EventSQLString = Nothing
            UpDateSQLString = Nothing
            InsertSQLString = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Inserts a single event row and leaves alerts untouched. The message is made non-null and cut
    ''' to at most 4000 characters before either database branch runs. It returns True on success
    ''' and False on failure. An unrecognized database type falls through to the default False.
    ''' </summary>
    Public Function CreateEvent(inData As DbQueueData) As Boolean Implements LogDbClass.CreateEvent
        Dim SQLString As String = ""
        Dim Message As String
        Try
            If String.IsNullOrEmpty(inData.EventMessage) Then
                inData.EventMessage = ""
            End If
            ' Left keeps the first 4000 characters, so a 4500-character message is stored as its
            ' first 4000. Truncation happens before null characters are removed and before
            ' CheckSQLStr runs, so the final text length may differ.
            If inData.EventMessage.Length > 4000 Then
                inData.EventMessage = Left(inData.EventMessage, 4000)
            End If

            If mDBDatabaseType = DatabaseType.MSSQL Then
                Message = inData.EventMessage

                Try
                    Using conn As New SqlConnection(mConnectionsString)
                        conn.Open()

                        Using dbcommand As New SqlCommand

                            ' Null characters are stripped before the text is placed in the SQL
                            ' string. The processed text then replaces EventMessage, which is the
                            ' value written below.
                            Message = Replace(Message, vbNullChar, "")

                            inData.EventMessage = CheckSQLStr(Message)


                            ' Category, source, user and code receive defaults so the
                            ' concatenation below never meets Nothing. EventCode becomes 0 before
                            ' CInt is applied.
                            If IsNothing(inData.EventCategory) Then
                                inData.EventCategory = ""
                            End If
                            If IsNothing(inData.EventSource) Then
                                inData.EventSource = ""
                            End If
                            If IsNothing(inData.EventUser) Then
                                inData.EventUser = ""
                            End If
                            If IsNothing(inData.EventCode) Then
                                inData.EventCode = 0
                            End If

                            ' The column order differs from the MSSQL insert in CreateUpDateAlert:
                            ' source, category and user come before childid. Values are matched by
                            ' position, so the column list and value list must change together.
                            SQLString = "insert into events with (ROWLOCK) (eventid,timecollected,device,logmessage,severity,facility,event, devicetype, eventcount, source, category, eventuser, childid,eventcode) values('" &
                                inData.EventID.ToString & "', '" &
                                inData.UTCTime & " '," &
                                INET_ATON(inData.Device) & ", '" &
                                CheckSQLStr(inData.EventTag) & "', '" &
                                inData.Severity & "', '" &
                                inData.Facility & "', '" &
                                inData.EventMessage.ToString & "', '" &
                                inData.DeviceType.ToString & "', '" &
                                inData.EventCount.ToString & "','" &
                                CheckSQLStr(inData.EventSource) & "','" &
                                CheckSQLStr(inData.EventCategory) & "','" &
                                CheckSQLStr(inData.EventUser) & "'," &
                                inData.EventChildID & "," &
                                CInt(inData.EventCode) & ")"
                            dbcommand.CommandTimeout = _SqlCommandTimeout
                            dbcommand.Connection = conn
                            dbcommand.CommandText = SQLString
                            dbcommand.ExecuteNonQuery()
                        End Using
                    End Using

                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("CreateEvent : Writing data failed ",
                                          ex.ToString & " SQLString " & SQLString)
                    Return False
                Finally
                    ' Only this method's parameter variable is cleared, because it is passed
                    ' ByVal. The caller's reference is unaffected. Both paths of this Try return,
                    ' so the MYSQL block is not reached from here.
                    inData = Nothing
                End Try
            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then
                Message = inData.EventMessage

                Try
                    Using conn As New MySqlConnection(mConnectionsString)
                        ' The command is created before the connection opens, which is harmless
                        ' because Connection is assigned before execution.
                        Using dbcommand As New MySqlCommand

                            conn.Open()

                            ' The MySQL variant strips null characters but does not apply
                            ' CheckSQLStr to the message. It writes only nine columns; source,
                            ' category, user, childid and event code are not stored.
                            Message = Replace(Message, vbNullChar, "")

                            inData.EventMessage = Message

                            SQLString = "insert into events (eventid,datetime,device,logmessage,severity,facility,event, devicetype, eventcount) values('" &
                                inData.EventID.ToString & "', '" &
                                inData.UTCTime & " ', INET_ATON(""" &
                                inData.Device & """), '" &
                                MySqlHelper.EscapeString(inData.EventTag) & "', '" &
                                inData.Severity & "', '" &
                                inData.Facility & "', '" &
                                inData.EventMessage.ToString & "', '" &
                                inData.DeviceType.ToString & "', '" &
                                inData.EventCount.ToString & "')"
                            dbcommand.Connection = conn
                            dbcommand.CommandText = SQLString
                            dbcommand.ExecuteNonQuery()
                        End Using
                    End Using

                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("CreateEvent : Writing data failed ",
                                          ex.Message)
                    Return False
                Finally
                    ' As in the MSSQL branch, clearing inData affects only the local parameter.
                    inData = Nothing
                End Try
            End If

        Catch ex As Exception
            ' Errors raised outside the inner Try are reported only when DebugDBClass is True, and
            ' the method returns False.
            If DebugDBClass = True Then
                RaiseEvent LogDBError("CreateEvent", ex.ToString)
            End If
            Return False
        Finally
            SQLString = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Stores one source/destination record. On MSSQL the record also carries site and threat
    ''' fields, and on one path user and reason as well. When EventID is set, the record is also
    ''' linked to its event in srcdsteventcol. Each database branch opens its own connection from
    ''' mConnectionsString.
    ''' </summary>
    Public Function CreateSrcDstForensics(indata As DbQueueData, dbConnection As SqlConnection) As Boolean _
        Implements LogDbClass.CreateSrcDstForensics
        Dim SQLString As String = ""
        Dim DstSQLString As String = ""

        Try
            ' Each missing required field is reported and the method returns True, the same result
            ' as a successful write. The record is dropped without being counted as a failed
            ' write.
            If IsNothing(indata) Then
                RaiseEvent LogDBError("CreateSrcDstForensics : indata is Null ", "")
                Return True
            End If
            If IsNothing(indata.srcIP) Then
                RaiseEvent LogDBError("CreateSrcDstForensics : SrcIP is Null ", indata.EventMessage)
                Return True
            End If
            If IsNothing(indata.srcPort) Then
                RaiseEvent LogDBError("CreateSrcDstForensics : SrcPort is Null " & indata.EventID & " ", indata.EventMessage)
                Return True
            End If
            If IsNothing(indata.DstIP) Then
                RaiseEvent LogDBError("CreateSrcDstForensics : DstIP is Null " & indata.EventID & " ", indata.EventMessage)
                Return True
            End If
            If IsNothing(indata.DstPort) Then
                RaiseEvent LogDBError("CreateSrcDstForensics : DstPort is Null " & indata.EventID & " ", indata.EventMessage)
                Return True
            End If
            If IsNothing(indata.Protocol) Then
                RaiseEvent LogDBError("CreateSrcDstForensics :  Protocol is Null " & indata.EventID & " ", indata.EventMessage)
                Return True
            End If
            If IsNothing(indata.UTCTime) Then
                RaiseEvent LogDBError("CreateSrcDstForensics : UTCTime is Null " & indata.EventID & " ", indata.EventMessage)
                Return True
            End If
            If IsNothing(indata.Device) Then
                RaiseEvent LogDBError("CreateSrcDstForensics : Device is Null " & indata.EventID & " ", indata.EventMessage)
                Return True
            End If
            If IsNothing(indata.DeviceType) Then
                RaiseEvent LogDBError("CreateSrcDstForensics :  DeviceType is Null ", indata.EventMessage)
                Return True
            End If

            ' Seven known device names are replaced by the matching Devicetype value before
            ' writing, and any other name is stored unchanged. Equals compares exactly, so a
            ' differently cased name such as "pix" is not mapped.
            If indata.DeviceType.Equals("PIX") Then
                indata.DeviceType = Devicetype.PIX
            ElseIf indata.DeviceType.Equals("CISCOVPN") Then
                indata.DeviceType = Devicetype.CISCOVPN
            ElseIf indata.DeviceType.Equals("CISCOACS") Then
                indata.DeviceType = Devicetype.CISCOACS

            ElseIf indata.DeviceType.Equals("MERAKIFW") Then
                indata.DeviceType = Devicetype.MERAKIFW
            ElseIf indata.DeviceType.Equals("MERAKIWIFI") Then
                indata.DeviceType = Devicetype.MERAKIWIFI
            ElseIf indata.DeviceType.Equals("MERAKISW") Then
                indata.DeviceType = Devicetype.MERAKISW

            ElseIf indata.DeviceType.Equals("CISCOFTD") Then
                indata.DeviceType = Devicetype.CISCOFTD
            End If


            If mDBDatabaseType = DatabaseType.MSSQL Then

                ' The link to the event is prepared only when EventID is present.
                If Not IsNothing(indata.EventID) Then
                    DstSQLString = "INSERT into srcdsteventcol with (ROWLOCK) (srcdstID, EventID) VALUES ('" & indata.SrcDstID.ToString & "','" & indata.EventID.ToString & "')"
                End If


                ' If EventID equals Nothing, the record's own SrcDstID goes into the eventid
                ' column, and the user and reason columns are included. Otherwise EventID is
                ' stored there, and user and reason are left out.
                If indata.EventID = Nothing Then
                    SQLString = "INSERT INTO SRCDSTFORENSICS with (ROWLOCK) (eventid,timecollected,eventtag,device,devicetype,srcip,srcport,dstip,dstport,protocol,ack,[user],reason,SiteType,Site,ThreatLevel,Category) VALUES ('" & indata.SrcDstID & "'," & indata.UTCTime & ",'" & indata.EventTag & "','" & INET_ATON(indata.Device) & "','" & indata.DeviceType & "','" & INET_ATON(indata.srcIP) & "'," & indata.srcPort & ",'" & INET_ATON(indata.DstIP) & "'," & indata.DstPort & ",'" & indata.Protocol & "','" & indata.Ack & "','" & CheckSQLStr(indata.StatUser) & "','" & CheckSQLStr(indata.StatReason) & " ','" & indata.SiteType & "','" & CheckSQLStr(indata.Site) & "','" & indata.ThreatLevel & "','" & CheckSQLStr(indata.Category) & "')"
                Else
                    SQLString = "INSERT INTO SRCDSTFORENSICS with (ROWLOCK) (eventid,timecollected,eventtag,device,devicetype,srcip,srcport,dstip,dstport,protocol,ack,SiteType,Site,ThreatLevel,Category) VALUES ('" & indata.EventID & "'," & indata.UTCTime & ",'" & indata.EventTag & "','" & INET_ATON(indata.Device) & "','" & indata.DeviceType & "','" & INET_ATON(indata.srcIP) & "'," & indata.srcPort & ",'" & INET_ATON(indata.DstIP) & "'," & indata.DstPort & ",'" & indata.Protocol & "','" & indata.Ack & "','" & indata.SiteType & "','" & CheckSQLStr(indata.Site) & "','" & indata.ThreatLevel & "','" & CheckSQLStr(indata.Category) & "')"
                End If

                Try
                    Using conn As New SqlConnection(mConnectionsString)
                        conn.Open()

                        Using dbcommand As New SqlCommand
                            dbcommand.Connection = conn

                            ' The link insert is appended after the forensics insert, so both
                            ' statements run in one ExecuteNonQuery on the same connection.
                            If Not IsNothing(indata.EventID) Then
                                SQLString = SQLString & ";" & DstSQLString & vbNewLine
                            End If

                            dbcommand.CommandText = SQLString
                            dbcommand.CommandTimeout = _SqlCommandTimeout
                            dbcommand.ExecuteNonQuery()
                        End Using

                    End Using

                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("CreateSrcDstForensics : Writing data to MSSQL failed ",
                                          ex.ToString & " SQLString " & SQLString)
                    Return False
                End Try
            End If

            ' The MySQL variant writes only the eleven base columns, with no user, reason, site,
            ' threat level or category. Addresses are passed as double-quoted literals to MySQL's
            ' own INET_ATON.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                If Not IsNothing(indata.EventID) Then
                    DstSQLString = "INSERT into srcdsteventcol (srcdstID, EventID) VALUES ('" & indata.SrcDstID.ToString & "','" & indata.EventID.ToString & "')"

                End If

                If indata.EventID = Nothing Then
                    SQLString = "INSERT INTO SRCDSTFORENSICS (eventid,timecollected,eventtag,device,devicetype,srcip,srcport,dstip,dstport,protocol,ack) VALUES ('" & indata.SrcDstID & "'," & indata.UTCTime & ",'" & indata.EventTag & "',INET_ATON(""" & indata.Device & """),'" & indata.DeviceType & "',INET_ATON(""" & indata.srcIP & """)," & indata.srcPort & ",INET_ATON(""" & indata.DstIP & """)," & indata.DstPort & ",'" & indata.Protocol & "','" & indata.Ack & "')"

                Else
                    SQLString = "INSERT INTO SRCDSTFORENSICS (eventid,timecollected,eventtag,device,devicetype,srcip,srcport,dstip,dstport,protocol,ack) VALUES ('" & indata.EventID & "'," & indata.UTCTime & ",'" & indata.EventTag & "',INET_ATON(""" & indata.Device & """),'" & indata.DeviceType & "',INET_ATON(""" & indata.srcIP & """)," & indata.srcPort & ",INET_ATON(""" & indata.DstIP & """)," & indata.DstPort & ",'" & indata.Protocol & "','" & indata.Ack & "')"
                End If

                Try
                    Using conn As New MySqlConnection(mConnectionsString)
                        conn.Open()

                        Using dbcommand As New MySqlCommand
                            dbcommand.Connection = conn

                            If Not IsNothing(indata.EventID) Then
                                ' Both statements go into one command text separated by
                                ' semicolons. The forensics insert runs first, then the link.
                                SQLString = SQLString & ";" & DstSQLString & ";" & vbNewLine
                            End If
                            dbcommand.CommandText = SQLString
                            dbcommand.ExecuteNonQuery()
                        End Using
                    End Using

                    Return True

                Catch ex As Exception
                    RaiseEvent LogDBError("CreateSrcDstForensics : Writing data to MySql failed ",
                                          ex.Message)
                    Return False
                End Try
            End If

        Catch ex As Exception
            ' Failures outside the inner Try blocks, such as a Nothing field met while building
            ' the strings, are reported only when DebugDBClass is True. The method returns False.
            If DebugDBClass = True Then
                RaiseEvent LogDBError("CreateSrcDstForensics ", ex.ToString)
            End If
            Return False
        Finally
            SQLString = Nothing
            DstSQLString = Nothing
        End Try

    End Function


End Class
