Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient
Imports PelbeVel

Partial Public Class LogDB
    Implements mdInterface.LogDbClass




    ''' <summary>
    ''' Turns statistics collection on or off for the rows matching device, nodeid and interface
    ''' type. True means the statement ran, not that any row matched, because the ExecuteNonQuery
    ''' count is ignored.
    ''' </summary>
    Public Function SNMP_UpdateInterfaceCollect(Device As Long, NodeID As Long, CollectStatus As Boolean, InterfaceType As Integer) As Boolean
        ' SQLString is declared before the outer Try so that the inner Catch blocks can add it to
        ' their reports and the Finally block can still reach it.
        Dim SQLString As String = ""
        ' CS holds the 1 or 0 that is written into the statement. Visual Basic's own conversion of
        ' True to Integer gives -1, so going through the If keeps the stored value at 1.
        Dim CS As Integer
        Try
            ' The two branches cover every Boolean value, so CS is always 1 or 0. For example,
            ' True gives "collectstats = 1".
            If CollectStatus Then
                CS = 1
            ElseIf Not CollectStatus Then
                CS = 0
            End If

            ' This info message is raised on every call, before the update runs, so handlers see
            ' it even when the write later fails.
            RaiseEvent LogDBError("SNMP_UpdateInterfaceCollect : Info ", "Device " & Device & " NodeID " & NodeID & " Collect Status " & CS & " InterfaceType " & InterfaceType)

            ' MYSQL gets this text without the ROWLOCK hint.
            SQLString = "Update snmpinterfaces with (ROWLOCK) set collectstats = " & CS & " where device = " & Device & " and nodeid = " & NodeID & " and InterfaceType = " & InterfaceType


            ' Only MSSQL and MYSQL are handled. For any other mDBDatabaseType value, neither
            ' branch runs and the Try ends without a Return. The function then returns False, the
            ' Boolean default, and the only event raised is the info message above.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' The inner Try covers opening and executing, and its report includes the SQL
                ' text. An exception thrown by a LogDBError handler inside this Catch escapes to
                ' the outer Catch, which raises the event again.
                Try

                    ' Each call opens its own connection. Using closes the connection and disposes
                    ' the command even when ExecuteNonQuery throws.
                    Using MyConn As New SqlConnection(mConnectionsString)
                        ' Open is inside the inner Try. A bad connection string or an unreachable
                        ' server is therefore reported as "Writing data failed" together with the
                        ' SQL text, and the function returns False.
                        MyConn.Open()

                        Using MyCmd = New SqlCommand()
                            MyCmd.Connection = MyConn
                            MyCmd.CommandText = SQLString
                            MyCmd.ExecuteNonQuery()
                        End Using
                    End Using
                    ' The Return sits after both End Using lines have run, so the connection is
                    ' already closed when the value reaches the caller. The Finally block runs
                    ' after that.
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMP_UpdateInterfaceCollect : Writing data failed ", ex.ToString & "SQLString " & SQLString)
                    Return False
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                Try
                    ' This branch passes the same mConnectionsString to MySqlConnection. When
                    ' mDBDatabaseType is MYSQL, the string must be in a form the MySQL provider
                    ' accepts.
                    Using MyConn As New MySqlConnection(mConnectionsString)
                        MyConn.Open()

                        Using MyCmd = New MySqlCommand()
                            MyCmd.Connection = MyConn
                            ' The hint is removed only from the text handed to the command, and
                            ' SQLString keeps it. The failure report below therefore shows "with
                            ' (ROWLOCK)" even though MySQL received the statement without it.
                            MyCmd.CommandText = SQLString.Replace(" with (ROWLOCK)", "")
                            MyCmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMP_UpdateInterfaceCollect : Writing data failed ", ex.ToString & "SQLString " & SQLString)
                    Return False
                End Try
            End If
        Catch ex As Exception
            ' This is reached only when something outside the inner Try blocks throws, such as the
            ' info RaiseEvent or the string building. Its report carries no SQL text.
            RaiseEvent LogDBError("SNMP_UpdateInterfaceCollect ", ex.ToString)
            Return False
        Finally
            ' Clearing the string in Finally runs after the Return has already fixed the result,
            ' so it never changes what the caller receives.
            SQLString = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Inserts one row with collectstats fixed at 0. A new interface is not collected until
    ''' SNMP_UpdateInterfaceCollect turns it on. The numeric fields are written into the SQL text as
    ''' literals; the five text fields go in as parameters.
    ''' </summary>
    Public Function SNMP_AddInterface(Device As Long, IFData As SNMP_IfIndexOperationalStatus) As Boolean
        Dim SQLString As String = ""
        Try

            ' The fourteen columns listed here must stay in step with the fourteen values built on
            ' the next line. They run from device and nodeid through collectstats, ifalias and
            ' ifname to InterfaceType.
            SQLString = "INSERT INTO snmpinterfaces (device,nodeid,ifdescr,iftype,ifmtu,ifspeed,ifphysaddress,ifadminstatus,ifoperstatus,iflastchange,collectstats,ifalias, ifname, InterfaceType) VALUES "
            ' For example, Device 5 and NodeIndex 3 give a value list starting "(5,3,@ifdescr,".
            ' The collectstats 0 sits between @iflastchange and @ifalias.
            SQLString += "(" & Device & "," & IFData.NodeIndex & ",@ifdescr," & IFData.NodeType & "," & IFData.NodeMTU & "," & IFData.NodeSpeed & ",@ifphysaddress," & IFData.NodeAdminStatus & "," & IFData.NodeOperStatus & ",@iflastchange,0,@ifalias,@ifname ," & IFData.InterfaceType & ")"

            ' The MSSQL branch sends the statement built above unchanged. The MYSQL branch builds
            ' its own copy, so a change to columns or values has to be made in both places.
            If mDBDatabaseType = DatabaseType.MSSQL Then

                Try

                    Using MyConn As New SqlConnection(mConnectionsString)
                        MyConn.Open()

                        ' Each @name in CommandText needs a matching AddWithValue before
                        ' ExecuteNonQuery. A missing one makes the server reject the command, and
                        ' the Catch then returns False. AddWithValue takes its parameter type from
                        ' the .NET value, so each of the five placeholders receives a string.
                        Using MyCmd = New SqlCommand()
                            MyCmd.Connection = MyConn
                            MyCmd.CommandText = SQLString
                            ' Only the description is trimmed. The other text fields are stored
                            ' exactly as received.
                            MyCmd.Parameters.AddWithValue("@ifdescr", TextValue(Trim(IFData.NodeDescr)))
                            MyCmd.Parameters.AddWithValue("@ifphysaddress", TextValue(IFData.NodePhysAddress))
                            MyCmd.Parameters.AddWithValue("@iflastchange", TextValue(IFData.NodeLastChange))
                            MyCmd.Parameters.AddWithValue("@ifalias", TextValue(IFData.NodeIfAlias))
                            MyCmd.Parameters.AddWithValue("@ifname", TextValue(IFData.NodeIfName))
                            MyCmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    ' The report joins the exception text and SQLString. The parameter values are
                    ' not included, so the logged statement shows placeholders such as @ifdescr
                    ' rather than the text that was sent.
                    RaiseEvent LogDBError("SNMP_AddInterface : Writing data failed ", ex.ToString & "SQLString " & SQLString)
                    Return False
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then

                ' This replaces the statement built above with the same columns and values for the
                ' MySQL branch.
                SQLString = "INSERT INTO snmpinterfaces (device,nodeid,ifdescr,iftype,ifmtu,ifspeed,ifphysaddress,ifadminstatus,ifoperstatus,iflastchange, collectstats, ifAlias, ifName, InterfaceType) VALUES "
                ' The value list is identical to the MSSQL one, and only the spelling and spacing
                ' of some column names differ. For example, Device 5 with NodeIndex 3 still gives
                ' a value list starting with "(5,3,@ifdescr,".
                SQLString += "(" & Device & "," & IFData.NodeIndex & ",@ifdescr," & IFData.NodeType & "," & IFData.NodeMTU & "," & IFData.NodeSpeed & ",@ifphysaddress," & IFData.NodeAdminStatus & "," & IFData.NodeOperStatus & ",@iflastchange,0,@ifalias,@ifname ," & IFData.InterfaceType & ")"
                Try

                    Using MyConn As New MySqlConnection(mConnectionsString)
                        MyConn.Open()

                        Using MyCmd = New MySqlCommand()
                            MyCmd.Connection = MyConn
                            MyCmd.CommandText = SQLString
                            ' MySqlCommand accepts the same @-prefixed names, so the parameter
                            ' setup matches the MSSQL branch line for line.
                            MyCmd.Parameters.AddWithValue("@ifdescr", TextValue(Trim(IFData.NodeDescr)))
                            MyCmd.Parameters.AddWithValue("@ifphysaddress", TextValue(IFData.NodePhysAddress))
                            MyCmd.Parameters.AddWithValue("@iflastchange", TextValue(IFData.NodeLastChange))
                            MyCmd.Parameters.AddWithValue("@ifalias", TextValue(IFData.NodeIfAlias))
                            MyCmd.Parameters.AddWithValue("@ifname", TextValue(IFData.NodeIfName))
                            MyCmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMP_AddInterface : Writing data failed ", ex.ToString & "SQLString " & SQLString)
                    Return False
                End Try
            End If
        Catch ex As Exception
            ' This is reached when building the statement throws before any connection is opened.
            ' The report has no SQL text because neither inner handler was involved.
            RaiseEvent LogDBError("SNMP_AddInterface ", ex.ToString)
            Return False
        Finally
            SQLString = Nothing
        End Try
    End Function
    ''' <summary>
    ''' InterfaceID is matched against the nodeid column. Every row with that device, nodeid and
    ''' interface type is deleted, and True is returned even when none matched.
    ''' </summary>
    Public Function SNMP_RemoveInterface(Device As Long, InterfaceID As Integer, InterfaceType As Integer) As Boolean
        Dim SQLString As String = ""
        Try
            ' For example, Device 5, InterfaceID 3 and InterfaceType 1 give "Delete from
            ' snmpinterfaces where device = 5  And nodeid = 3 and InterfaceType = 1". Every value
            ' is a number written straight into the text, and no parameters are used.
            SQLString = "Delete from snmpinterfaces where device = " & Device & "  And nodeid = " & InterfaceID & " and InterfaceType = " & InterfaceType
            ' This statement has no ROWLOCK hint, so both branches send exactly the same text.
            If mDBDatabaseType = DatabaseType.MSSQL Then

                Try

                    Using MyConn As New SqlConnection(mConnectionsString)
                        MyConn.Open()

                        Using MyCmd = New SqlCommand()
                            MyCmd.Connection = MyConn
                            MyCmd.CommandText = SQLString
                            MyCmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMP_RemoveInterface : Writing data failed ", ex.ToString & "SQLString " & SQLString)
                    Return False
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then

                Try

                    Using MyConn As New MySqlConnection(mConnectionsString)
                        MyConn.Open()

                        Using MyCmd = New MySqlCommand()
                            MyCmd.Connection = MyConn
                            MyCmd.CommandText = SQLString
                            MyCmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMP_RemoveInterface : Writing data failed ", ex.ToString & "SQLString " & SQLString)
                    Return False
                End Try
            End If
        Catch ex As Exception
            RaiseEvent LogDBError("SNMP_RemoveInterface ", ex.ToString)
            Return False
        Finally
            SQLString = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Removes by interface name instead of nodeid. The name goes in as a parameter, so any
    ''' characters in it are matched literally. Nothing becomes "" through TextValue.
    ''' </summary>
    Public Function SNMP_RemoveInterfaceByIfName(Device As Long, IfName As String, InterfaceType As Integer) As Boolean Implements mdInterface.LogDbClass.SNMP_RemoveInterfaceByIfName
        Dim SQLString As String = ""
        Try
            ' For example, Device 5, IfName "eth0" and InterfaceType 1 give "where device = 5  And
            ' ifName = @ifname and InterfaceType = 1" with @ifname bound to "eth0". A Nothing or
            ' empty IfName matches only rows whose ifName is the empty string. Rows holding NULL
            ' are not matched, because NULL never equals a value in SQL.
            SQLString = "Delete from snmpinterfaces where device = " & Device & "  And ifName = @ifname and InterfaceType = " & InterfaceType

            If mDBDatabaseType = DatabaseType.MSSQL Then

                Try

                    Using MyConn As New SqlConnection(mConnectionsString)
                        MyConn.Open()

                        Using MyCmd = New SqlCommand()
                            MyCmd.Connection = MyConn
                            MyCmd.CommandText = SQLString
                            ' Whether the name comparison is case sensitive is decided by the
                            ' server's collation for the ifName column, not by this code.
                            MyCmd.Parameters.AddWithValue("@ifname", TextValue(IfName))
                            MyCmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMP_RemoveInterfaceByIfName : Writing data failed ", ex.ToString & "SQLString " & SQLString)
                    Return False
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                Try

                    Using MyConn As New MySqlConnection(mConnectionsString)
                        MyConn.Open()

                        Using MyCmd = New MySqlCommand()
                            MyCmd.Connection = MyConn
                            MyCmd.CommandText = SQLString
                            MyCmd.Parameters.AddWithValue("@ifname", TextValue(IfName))
                            MyCmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMP_RemoveInterfaceByIfName : Writing data failed ", ex.ToString & "SQLString " & SQLString)
                    Return False
                End Try
            End If

        Catch ex As Exception
            RaiseEvent LogDBError("SNMP_RemoveInterfaceByIfName ", ex.ToString)
            Return False
        Finally
            SQLString = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Deletes every interface of the device, whatever its interface type.
    ''' </summary>
    Public Function SNMP_RemoveAllInterfaces(Device As Long) As Boolean
        Dim SQLString As String = ""
        Try
            ' For example, Device 7 gives "Delete from snmpinterfaces where device = 7". Rows of
            ' every interface type and every collectstats value are removed, and True is returned
            ' even when the device had no rows.
            SQLString = "Delete from snmpinterfaces where device = " & Device

            ' This statement has no hint either, so both branches run identical text.
            If mDBDatabaseType = DatabaseType.MSSQL Then

                Try

                    Using MyConn As New SqlConnection(mConnectionsString)
                        MyConn.Open()

                        ' This method declares the command with "As New" where the others use "=
                        ' New". Either form creates the object that the Using block disposes.
                        Using MyCmd As New SqlCommand()
                            MyCmd.Connection = MyConn
                            MyCmd.CommandText = SQLString
                            MyCmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMP_RemoveAllInterfaces : Writing data failed ", ex.ToString & "SQLString " & SQLString)
                    Return False
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                Try
                    Using MyConn As New MySqlConnection(mConnectionsString)
                        MyConn.Open()

                        Using MyCmd As New MySqlCommand()
                            MyCmd.Connection = MyConn
                            MyCmd.CommandText = SQLString
                            MyCmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMP_RemoveAllInterfaces : Writing data failed ", ex.ToString & "SQLString " & SQLString)
                    Return False
                End Try
            End If
        Catch ex As Exception
            RaiseEvent LogDBError("SNMP_RemoveAllInterfaces ", ex.ToString)
            Return False
        Finally
            SQLString = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Finds the row by device, nodeid and interface type and overwrites all of its SNMP fields.
    ''' The nodeid, interfacetype and collectstats columns are left unchanged.
    ''' </summary>
    Public Function SNMP_UpdateInterface(Device As Long, IFData As SNMP_IfIndexOperationalStatus) As Boolean
        Dim SQLString As String = ""
        Try
            ' A missing name or alias is stored as an empty string, not NULL. The check runs
            ' before the parameters are filled.
            If IsNothing(IFData.NodeIfName) Then
                ' These assignments write into IFData before any parameter is filled. TextValue's
                ' own handling of Nothing is therefore never needed for these two fields.
                IFData.NodeIfName = ""
            End If
            If IsNothing(IFData.NodeIfAlias) Then
                IFData.NodeIfAlias = ""
            End If
            ' ifspeed is the only numeric field written inside quotes. For example, NodeSpeed
            ' 1000000000 gives "ifspeed = '1000000000'", while NodeMTU 1500 gives "ifmtu = 1500".
            SQLString = "Update snmpinterfaces with (ROWLOCK) set ifdescr = @ifdescr,iftype = " & IFData.NodeType & ",ifmtu = " & IFData.NodeMTU & ",ifspeed = '" & IFData.NodeSpeed & "',ifphysaddress = @ifphysaddress,ifadminstatus = " & IFData.NodeAdminStatus & ",ifoperstatus = " & IFData.NodeOperStatus & ",iflastchange = @iflastchange,ifalias = @ifalias,ifname = @ifname where device = " & Device & " and nodeid = " & IFData.NodeIndex & " and interfacetype = " & IFData.InterfaceType
            ' When DebugDBClassInterfaces is set, the full statement is sent through LogDBError
            ' before it runs. The text shows the placeholders, not their values, and it keeps the
            ' ROWLOCK hint even when MySQL is used.
            If DebugDBClassInterfaces Then
                RaiseEvent LogDBError("SNMP_UpdateInterface ", "SQL - : " & SQLString)
            End If
            ' As in the other methods, a database type other than MSSQL or MYSQL skips both
            ' branches, and the function returns False with no event raised.
            If mDBDatabaseType = DatabaseType.MSSQL Then

                Try

                    Using MyConn As New SqlConnection(mConnectionsString)
                        MyConn.Open()

                        Using MyCmd = New SqlCommand()
                            MyCmd.Connection = MyConn
                            MyCmd.CommandText = SQLString
                            ' The five AddWithValue calls match the five placeholders in the SET
                            ' clause. Each text field goes through TextValue, so none is sent as
                            ' Nothing.
                            MyCmd.Parameters.AddWithValue("@ifdescr", TextValue(Trim(IFData.NodeDescr)))
                            MyCmd.Parameters.AddWithValue("@ifphysaddress", TextValue(IFData.NodePhysAddress))
                            MyCmd.Parameters.AddWithValue("@iflastchange", TextValue(IFData.NodeLastChange))
                            MyCmd.Parameters.AddWithValue("@ifalias", TextValue(IFData.NodeIfAlias))
                            MyCmd.Parameters.AddWithValue("@ifname", TextValue(IFData.NodeIfName))
                            MyCmd.ExecuteNonQuery()
                        End Using
                    End Using
                    ' True is returned even when the where clause matched no row. This update
                    ' never creates a row, and in this class only SNMP_AddInterface inserts one.
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMP_UpdateInterface : Writing data failed ", ex.ToString & "SQLString " & SQLString)
                    Return False
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then

                Try


                    Using MyConn As New MySqlConnection(mConnectionsString)
                        MyConn.Open()

                        Using MyCmd = New MySqlCommand()
                            MyCmd.Connection = MyConn
                            ' The statement is the same as the MSSQL one with the hint removed.
                            ' For example, "Update snmpinterfaces with (ROWLOCK) set ..." becomes
                            ' "Update snmpinterfaces set ...".
                            MyCmd.CommandText = SQLString.Replace(" with (ROWLOCK)", "")
                            MyCmd.Parameters.AddWithValue("@ifdescr", TextValue(Trim(IFData.NodeDescr)))
                            MyCmd.Parameters.AddWithValue("@ifphysaddress", TextValue(IFData.NodePhysAddress))
                            MyCmd.Parameters.AddWithValue("@iflastchange", TextValue(IFData.NodeLastChange))
                            MyCmd.Parameters.AddWithValue("@ifalias", TextValue(IFData.NodeIfAlias))
                            MyCmd.Parameters.AddWithValue("@ifname", TextValue(IFData.NodeIfName))
                            MyCmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    ' This branch reports only the exception message, with no stack trace and no
                    ' SQL text.
                    RaiseEvent LogDBError("SNMP_UpdateInterface : Writing data failed ", ex.Message)
                    Return False
                End Try
            End If
        Catch ex As Exception
            RaiseEvent LogDBError("SNMP_UpdateInterface ", ex.ToString)
            Return False
        Finally
            SQLString = Nothing
        End Try
    End Function

    Public Function SNMP_UpdateInterfaceByIfName(Device As Long, IFData As SNMP_IfIndexOperationalStatus) As Boolean
        Dim SQLString As String = ""
        Try
            If IsNothing(IFData.NodeIfName) Then
                IFData.NodeIfName = ""
            End If
            If IsNothing(IFData.NodeIfAlias) Then
                IFData.NodeIfAlias = ""
            End If

            ' A Nothing name was turned into "" above, so that call matches only rows with an
            ' empty ifname.
            SQLString = "Update snmpinterfaces with (ROWLOCK) set ifdescr = @ifdescr,iftype = " & IFData.NodeType & ",ifmtu = " & IFData.NodeMTU & ",ifspeed = '" & IFData.NodeSpeed & "',ifphysaddress = @ifphysaddress,ifadminstatus = " & IFData.NodeAdminStatus & ",ifoperstatus = " & IFData.NodeOperStatus & ",iflastchange = @iflastchange,ifalias = @ifalias,ifname = @ifname where device = " & Device & " and ifname = @ifname and interfacetype = " & IFData.InterfaceType

            ' The debug text shows @ifname twice, once in SET and once in WHERE. Both are filled
            ' by the single parameter added below.
            If DebugDBClassInterfaces Then
                RaiseEvent LogDBError("SNMP_UpdateInterfaceByIfName ", "SQL - : " & SQLString)
            End If
            If mDBDatabaseType = DatabaseType.MSSQL Then

                Try

                    Using MyConn As New SqlConnection(mConnectionsString)
                        MyConn.Open()

                        Using MyCmd = New SqlCommand()
                            MyCmd.Connection = MyConn
                            MyCmd.CommandText = SQLString
                            MyCmd.Parameters.AddWithValue("@ifdescr", TextValue(Trim(IFData.NodeDescr)))
                            MyCmd.Parameters.AddWithValue("@ifphysaddress", TextValue(IFData.NodePhysAddress))
                            MyCmd.Parameters.AddWithValue("@iflastchange", TextValue(IFData.NodeLastChange))
                            MyCmd.Parameters.AddWithValue("@ifalias", TextValue(IFData.NodeIfAlias))
                            ' One AddWithValue call for @ifname is enough because both the MSSQL
                            ' and MySQL providers bind every occurrence of a named parameter to
                            ' the same value.
                            MyCmd.Parameters.AddWithValue("@ifname", TextValue(IFData.NodeIfName))
                            MyCmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMP_UpdateInterfaceByIfName : Writing data failed ", ex.ToString & "SQLString " & SQLString)
                    Return False
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                Try


                    Using MyConn As New MySqlConnection(mConnectionsString)
                        MyConn.Open()

                        Using MyCmd = New MySqlCommand()
                            MyCmd.Connection = MyConn
                            ' Removing the hint leaves the rest of the statement unchanged,
                            ' including both uses of @ifname.
                            MyCmd.CommandText = SQLString.Replace(" with (ROWLOCK)", "")
                            MyCmd.Parameters.AddWithValue("@ifdescr", TextValue(Trim(IFData.NodeDescr)))
                            MyCmd.Parameters.AddWithValue("@ifphysaddress", TextValue(IFData.NodePhysAddress))
                            MyCmd.Parameters.AddWithValue("@iflastchange", TextValue(IFData.NodeLastChange))
                            MyCmd.Parameters.AddWithValue("@ifalias", TextValue(IFData.NodeIfAlias))
                            MyCmd.Parameters.AddWithValue("@ifname", TextValue(IFData.NodeIfName))
                            MyCmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    ' As in SNMP_UpdateInterface, the MySQL failure report carries only
                    ' ex.Message. No stack trace or SQL text is included.
                    RaiseEvent LogDBError("SNMP_UpdateInterfaceByIfName : Writing data failed ", ex.Message)
                    Return False
                End Try
            End If
        Catch ex As Exception
            RaiseEvent LogDBError("SNMP_UpdateInterfaceByIfName ", ex.ToString)
            Return False
        Finally
            ' This runs after either Return or after falling through both branches. It has no
            ' effect on the result.
            SQLString = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Replaces Nothing with "" so that every parameter carries a string and the columns never
    ''' receive NULL from these methods. Any other string is returned unchanged, with no trimming.
    ''' </summary>
    Private Shared Function TextValue(value As String) As String
        ' The two-argument If returns its second argument only when the first is Nothing. An empty
        ' string or padded text passes through as it is, so " eth0 " stays " eth0 ".
        Return If(value, "")
    End Function

End Class
