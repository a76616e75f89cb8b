' Reads the Asset_HW_EntityPhysical table for the LogDB class in two ways. One function reports
' whether a record exists for a device and entity index. The other fetches full entity records
' whose serial number contains a search text. Each function picks its client library from the
' shared mDBDatabaseType field and runs the same kind of query against SQL Server or MySQL through
' the shared mConnectionsString. Each call opens and disposes its own connection, so no call order
' is needed. Failures go to the LogDBError event and come back as a result with Status False or as
' Nothing, depending on the function.
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports MySql.Data

Partial Public Class LogDB
    Implements mdInterface.LogDbClass

#Region "newNetworkDevice"
    ''' <summary>
    ''' Status False means no answer could be given, either because DeviceID is empty or because an
    ''' exception was thrown, and StatusText then holds a message that starts with the function
    ''' name. DeviceID is sent as a parameter, but Index is appended as integer text, so Index 5
    ''' gives "... and entIndex = 5" and -1 gives "entIndex = -1".
    ''' </summary>
    Public Function CheckIfExist_Asset_EntityPhysical(DeviceID As String, Index As Integer) As PelbeVel.ActionResult
        Dim result As New PelbeVel.ActionResult
        Dim sql As String
        ' The MSSQL block returns on every path, so at most one branch fills this DataSet in a
        ' call.
        Dim ds As New DataSet


        Try
            ' Both Nothing and "" are rejected before any connection is opened, so an empty key
            ' never reaches the query.
            If String.IsNullOrEmpty(DeviceID) Then
                result.StatusText = "CheckIfExist_Asset_EntityPhysical DeviceID is Nothing"
                result.Status = False
                Return result
            End If
            ' A database type that is neither MSSQL nor MYSQL skips both blocks and reaches the
            ' Return Nothing at the end.
            If mDBDatabaseType = DatabaseType.MSSQL Then


                ' Only DeviceID is selected because the code uses nothing but the row count.
                sql = "Select DeviceID from Asset_HW_EntityPhysical where DeviceID = @DeviceID and entIndex = " & Index
                Try
                    ' The nested Using blocks dispose the connection, command and adapter even on
                    ' the early Returns inside them, so no connection stays open after the call.
                    Using con As New SqlConnection(mConnectionsString)
                        con.Open()
                        Using com As New SqlCommand(sql, con)
                            ' AddWithValue infers the parameter type from the .NET String it is
                            ' given.
                            com.Parameters.AddWithValue("@DeviceID", DeviceID)
                            Using da As New SqlDataAdapter
                                da.SelectCommand = com
                                ' Fill uses the connection that is already open. It creates
                                ' Tables(0) even when no row matches, so the count check below
                                ' sees 0 rather than a missing table.
                                da.Fill(ds)
                                ' Status True only means the query ran. Whether the record exists
                                ' is carried in StatusText as "TRUE" or "FALSE". One or more
                                ' matching rows count as existing, so two duplicate rows for the
                                ' same DeviceID and entIndex report "TRUE".
                                If ds.Tables(0).Rows.Count >= 1 Then
                                    result.Status = True
                                    result.StatusText = "TRUE"
                                    Return result
                                Else
                                    result.Status = True
                                    result.StatusText = "FALSE"
                                    Return result
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' The SQL Server branch always raises LogDBError and passes ex.ToString, which
                    ' includes the stack trace. The MySQL branch below raises it only when
                    ' DebugDBClass is True and passes just ex.Message.
                    RaiseEvent LogDBError("CheckIfExist_Asset_EntityPhysical : reading data failed ", ex.ToString)
                    result.StatusText = "CheckIfExist_Asset_EntityPhysical " & ex.Message
                    result.Status = False
                    Return result
                Finally
                    ' This runs after the returned result is already fixed, so clearing the
                    ' reference has no effect on what the caller gets.
                    ds = Nothing
                End Try
            End If
            ' Reached only for MYSQL, because the MSSQL block above returns on every path.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                ' Same query text as the SQL Server branch, with the same named @DeviceID
                ' parameter.
                sql = "Select DeviceID from Asset_HW_EntityPhysical where DeviceID = @DeviceID and entIndex = " & Index
                Try
                    Using con As New MySqlConnection(mConnectionsString)
                        con.Open()
                        Using com As New MySqlCommand(sql, con)
                            com.Parameters.AddWithValue("@DeviceID", DeviceID)
                            Using da As New MySqlDataAdapter
                                da.SelectCommand = com
                                da.Fill(ds)
                                ' As in the SQL Server branch, one or more rows give "TRUE", and
                                ' zero rows give "FALSE" with Status still True.
                                If ds.Tables(0).Rows.Count >= 1 Then
                                    result.Status = True
                                    result.StatusText = "TRUE"
                                    Return result
                                Else
                                    result.Status = True
                                    result.StatusText = "FALSE"
                                    Return result
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' With DebugDBClass False, a MySQL failure raises no event and shows up only
                    ' in the returned StatusText.
                    If DebugDBClass = True Then
                        RaiseEvent LogDBError("CheckIfExist_Asset_EntityPhysical", ex.Message)
                    End If
                    result.StatusText = "CheckIfExist_Asset_EntityPhysical " & ex.Message
                    result.Status = False
                    Return result
                End Try
            End If
            ' An unrecognised database type returns Nothing instead of a result object, so a
            ' caller must check for Nothing before reading result.Status.
            Return Nothing
        Catch ex As Exception
            ' Catches failures outside the inner Try blocks. It returns Status False with the
            ' message and raises no event.
            result.StatusText = "CheckIfExist_Asset_EntityPhysical " & ex.Message
            result.Status = False
            Return result
        End Try
    End Function
    ''' <summary>
    ''' Returns each stored entity whose entPhysicalSerialNum contains SerialNumber, mapped to
    ''' PelbeVel.SNMP_CiscoEntityPhysical objects. It returns Nothing both when no row matches and
    ''' on any failure, never an empty list. A caller therefore cannot tell a failed query from no
    ''' matches by the return value, and must test for Nothing before looping over it.
    ''' </summary>
    Public Function Get_Asset_EntityPhysicalBySerialNumber(SerialNumber As String, Optional entClass As Integer = 0) As List(Of PelbeVel.SNMP_CiscoEntityPhysical)
        Dim sql As String
        Dim ds As New DataSet
        ' The list is filled row by row and returned only after the whole table is mapped. A
        ' failure part way through discards it, and the call returns Nothing.
        Dim mListOfEntityPhysical As New List(Of PelbeVel.SNMP_CiscoEntityPhysical)


        Try

            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' entClass 0 leaves out the class condition. Any other value, negative ones
                ' included, is appended as integer text, so entClass 9 adds "and entPhysicalClass
                ' = 9", and rows whose class is NULL then never match.
                If entClass = 0 Then
                    sql = "Select DeviceID, entIndex, entPhysicalIndex, entPhysicalDescr, entPhysicalVendorType, entPhysicalContainedIn, entPhysicalClass, entPhysicalParentRelPos, entPhysicalName, entPhysicalHardwareRev, entPhysicalFirmwareRev, entPhysicalSoftwareRev, entPhysicalSerialNum, entPhysicalMfgName, entPhysicalModelName, entPhysicalAlias, entPhysicalAssetID, entPhysicalFRU from Asset_HW_entityPhysical where entPhysicalSerialNum like @SerialNumber"
                Else
                    sql = "Select DeviceID, entIndex, entPhysicalIndex, entPhysicalDescr, entPhysicalVendorType, entPhysicalContainedIn, entPhysicalClass, entPhysicalParentRelPos, entPhysicalName, entPhysicalHardwareRev, entPhysicalFirmwareRev, entPhysicalSoftwareRev, entPhysicalSerialNum, entPhysicalMfgName, entPhysicalModelName, entPhysicalAlias, entPhysicalAssetID, entPhysicalFRU from Asset_HW_entityPhysical where entPhysicalSerialNum like @SerialNumber and entPhysicalClass = " & entClass

                End If

                Try
                    Using con As New SqlConnection(mConnectionsString)
                        con.Open()
                        Using com As New SqlCommand(sql, con)
                            ' The search text is wrapped in % wildcards, so "ABC" becomes "%ABC%"
                            ' and matches "XABC12". Wildcard characters inside SerialNumber are
                            ' not escaped, so an underscore there matches any single character. An
                            ' empty or Nothing SerialNumber becomes "%%", which matches every row
                            ' whose serial number is not NULL. A NULL serial number never matches
                            ' LIKE.
                            com.Parameters.AddWithValue("@SerialNumber", "%" & SerialNumber & "%")
                            Using da As New SqlDataAdapter
                                da.SelectCommand = com
                                da.Fill(ds)
                                If IsNothing(ds.Tables(0)) = False Then
                                    ' Zero matching rows return Nothing here, not the empty list
                                    ' created above.
                                    If ds.Tables(0).Rows.Count > 0 Then
                                        For Each row As DataRow In ds.Tables(0).Rows
                                            If IsNothing(row) = False Then
                                                Dim mentity As New PelbeVel.SNMP_CiscoEntityPhysical
                                                ' Columns are read by position, so the SELECT list
                                                ' must stay in the order that indexes 0 to 17
                                                ' expect. Reordering or inserting a column in the
                                                ' query shifts every mapping below. DeviceID is the
                                                ' only field left unassigned when its column is
                                                ' NULL. The other text fields get "" and the numeric
                                                ' fields get 0.
                                                If Not IsDBNull(row(0)) Then
                                                    mentity.DeviceID = row(0).ToString
                                                End If
                                                If Not IsDBNull(row(1)) Then
                                                    ' CInt converts the boxed column value directly. A
                                                    ' value that cannot become an Integer, or that is
                                                    ' outside its range, throws, and the whole call then
                                                    ' returns Nothing for all rows.
                                                    mentity.Index = CInt(row(1))
                                                Else
                                                    ' NULL and a stored 0 both end up as 0, so the
                                                    ' mapped object cannot show which one the database
                                                    ' held. The same holds for each numeric column
                                                    ' below, and for "" versus NULL in the text columns.
                                                    mentity.Index = 0
                                                End If
                                                If Not IsDBNull(row(2)) Then
                                                    mentity.entPhysicalIndex = CInt(row(2))
                                                Else
                                                    mentity.entPhysicalIndex = 0
                                                End If

                                                If Not IsDBNull(row(3)) Then
                                                    mentity.entPhysicalDescr = row(3).ToString
                                                Else
                                                    mentity.entPhysicalDescr = ""
                                                End If
                                                If Not IsDBNull(row(4)) Then
                                                    mentity.entPhysicalVendorType = row(4).ToString
                                                Else
                                                    mentity.entPhysicalVendorType = ""
                                                End If
                                                If Not IsDBNull(row(5)) Then
                                                    mentity.entPhysicalContainedIn = CInt(row(5))
                                                Else
                                                    mentity.entPhysicalContainedIn = 0
                                                End If

                                                If Not IsDBNull(row(6)) Then
                                                    mentity.entPhysicalClass = CInt(row(6))
                                                Else
                                                    mentity.entPhysicalClass = 0
                                                End If
                                                If Not IsDBNull(row(7)) Then
                                                    mentity.entPhysicalParentRelPos = CInt(row(7))
                                                Else
                                                    mentity.entPhysicalParentRelPos = 0
                                                End If

                                                If Not IsDBNull(row(8)) Then
                                                    mentity.entPhysicalName = row(8).ToString
                                                Else
                                                    mentity.entPhysicalName = ""
                                                End If

                                                If Not IsDBNull(row(9)) Then
                                                    mentity.entPhysicalHardwareRev = row(9).ToString
                                                Else
                                                    mentity.entPhysicalHardwareRev = ""
                                                End If

                                                If Not IsDBNull(row(10)) Then
                                                    mentity.entPhysicalFirmwareRev = row(10).ToString
                                                Else
                                                    mentity.entPhysicalFirmwareRev = ""
                                                End If
                                                If Not IsDBNull(row(11)) Then
                                                    mentity.entPhysicalSoftwareRev = row(11).ToString
                                                Else
                                                    mentity.entPhysicalSoftwareRev = ""
                                                End If

                                                If Not IsDBNull(row(12)) Then
                                                    mentity.entPhysicalSerialNum = row(12).ToString
                                                Else
                                                    mentity.entPhysicalSerialNum = ""
                                                End If
                                                If Not IsDBNull(row(13)) Then
                                                    mentity.entPhysicalMfgName = row(13).ToString
                                                Else
                                                    mentity.entPhysicalMfgName = ""
                                                End If
                                                If Not IsDBNull(row(14)) Then
                                                    mentity.entPhysicalModelName = row(14).ToString
                                                Else
                                                    mentity.entPhysicalModelName = ""
                                                End If

                                                If Not IsDBNull(row(15)) Then
                                                    mentity.entPhysicalAlias = row(15).ToString
                                                Else
                                                    mentity.entPhysicalAlias = ""
                                                End If

                                                If Not IsDBNull(row(16)) Then
                                                    mentity.entPhysicalAssetID = row(16).ToString
                                                Else
                                                    mentity.entPhysicalAssetID = ""
                                                End If

                                                If Not IsDBNull(row(17)) Then
                                                    mentity.entPhysicalFRU = CInt(row(17))
                                                Else
                                                    mentity.entPhysicalFRU = 0
                                                End If

                                                ' The entity is added only after all 18 columns are
                                                ' mapped, so a failed conversion never leaves a
                                                ' partly filled entity in the list.
                                                mListOfEntityPhysical.Add(mentity)
                                            End If
                                        Next
                                        Return mListOfEntityPhysical
                                    Else
                                        Return Nothing
                                    End If
                                Else
                                    Return Nothing
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' SQL Server failures always reach LogDBError with the full ex.ToString, while
                    ' the caller sees only Nothing.
                    RaiseEvent LogDBError("Get_Asset_EntityPhysicalBySerialNumber : reading data failed ", ex.ToString)
                    Return Nothing
                Finally
                    ' This runs after the return value is already fixed, so clearing the reference
                    ' does not change what the caller receives.
                    ds = Nothing
                End Try
            End If
            ' Reached only for MYSQL, because the SQL Server block returns on every path.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                ' This query has no entPhysicalClass condition, so on MySQL the entClass argument
                ' does not narrow the results. Every class whose serial number matches the text is
                ' returned.
                sql = "Select DeviceID, entIndex, entPhysicalIndex, entPhysicalDescr, entPhysicalVendorType, entPhysicalContainedIn, entPhysicalClass, entPhysicalParentRelPos, entPhysicalName, entPhysicalHardwareRev, entPhysicalFirmwareRev, entPhysicalSoftwareRev, entPhysicalSerialNum, entPhysicalMfgName, entPhysicalModelName, entPhysicalAlias, entPhysicalAssetID, entPhysicalFRU from Asset_HW_entityPhysical where entPhysicalSerialNum like @SerialNumber"
                Try
                    Using con As New MySqlConnection(mConnectionsString)
                        con.Open()
                        Using com As New MySqlCommand(sql, con)
                            ' Same wildcard wrapping as the SQL Server branch, with the same
                            ' effects for empty input and unescaped wildcards.
                            com.Parameters.AddWithValue("@SerialNumber", "%" & SerialNumber & "%")
                            Using da As New MySqlDataAdapter
                                da.SelectCommand = com
                                da.Fill(ds)
                                If IsNothing(ds.Tables(0)) = False Then
                                    If ds.Tables(0).Rows.Count > 0 Then
                                        For Each row As DataRow In ds.Tables(0).Rows
                                            If IsNothing(row) = False Then
                                                Dim mentity As New PelbeVel.SNMP_CiscoEntityPhysical

                                                ' Same positional mapping as the SQL Server branch.
                                                ' Both must change together when the column list
                                                ' changes.
                                                If Not IsDBNull(row(0)) Then
                                                    mentity.DeviceID = row(0).ToString
                                                End If
                                                If Not IsDBNull(row(1)) Then
                                                    mentity.Index = CInt(row(1))
                                                Else
                                                    mentity.Index = 0
                                                End If
                                                If Not IsDBNull(row(2)) Then
                                                    mentity.entPhysicalIndex = CInt(row(2))
                                                Else
                                                    mentity.entPhysicalIndex = 0
                                                End If
                                                If Not IsDBNull(row(3)) Then
                                                    mentity.entPhysicalDescr = row(3).ToString
                                                Else
                                                    mentity.entPhysicalDescr = ""
                                                End If
                                                If Not IsDBNull(row(4)) Then
                                                    mentity.entPhysicalVendorType = row(4).ToString
                                                Else
                                                    mentity.entPhysicalVendorType = ""
                                                End If
                                                If Not IsDBNull(row(5)) Then
                                                    ' From this column on, numeric values are converted
                                                    ' through their text form, so CInt parses text such
                                                    ' as "3" to 3. The first two numeric columns still
                                                    ' convert the boxed value directly. Text that is not
                                                    ' a number throws, and the whole call returns
                                                    ' Nothing.
                                                    mentity.entPhysicalContainedIn = CInt(row(5).ToString)
                                                Else
                                                    mentity.entPhysicalContainedIn = 0
                                                End If
                                                If Not IsDBNull(row(6)) Then
                                                    mentity.entPhysicalClass = CInt(row(6).ToString)
                                                Else
                                                    mentity.entPhysicalClass = 0
                                                End If
                                                If Not IsDBNull(row(7)) Then
                                                    mentity.entPhysicalParentRelPos = CInt(row(7).ToString)
                                                Else
                                                    mentity.entPhysicalParentRelPos = 0
                                                End If
                                                If Not IsDBNull(row(8)) Then
                                                    mentity.entPhysicalName = row(8).ToString
                                                Else
                                                    mentity.entPhysicalName = ""
                                                End If
                                                If Not IsDBNull(row(9)) Then
                                                    mentity.entPhysicalHardwareRev = row(9).ToString
                                                Else
                                                    mentity.entPhysicalHardwareRev = ""
                                                End If
                                                If Not IsDBNull(row(10)) Then
                                                    mentity.entPhysicalFirmwareRev = row(10).ToString
                                                Else
                                                    mentity.entPhysicalFirmwareRev = ""
                                                End If
                                                If Not IsDBNull(row(11)) Then
                                                    mentity.entPhysicalSoftwareRev = row(11).ToString
                                                Else
                                                    mentity.entPhysicalSoftwareRev = ""
                                                End If
                                                If Not IsDBNull(row(12)) Then
                                                    mentity.entPhysicalSerialNum = row(12).ToString
                                                Else
                                                    mentity.entPhysicalSerialNum = ""
                                                End If
                                                If Not IsDBNull(row(13)) Then
                                                    mentity.entPhysicalMfgName = row(13).ToString
                                                Else
                                                    mentity.entPhysicalMfgName = ""
                                                End If
                                                If Not IsDBNull(row(14)) Then
                                                    mentity.entPhysicalModelName = row(14).ToString
                                                Else
                                                    mentity.entPhysicalModelName = ""
                                                End If
                                                If Not IsDBNull(row(15)) Then
                                                    mentity.entPhysicalAlias = row(15).ToString
                                                Else
                                                    mentity.entPhysicalAlias = ""
                                                End If
                                                If Not IsDBNull(row(16)) Then
                                                    mentity.entPhysicalAssetID = row(16).ToString
                                                Else
                                                    mentity.entPhysicalAssetID = ""
                                                End If
                                                If Not IsDBNull(row(17)) Then
                                                    mentity.entPhysicalFRU = CInt(row(17).ToString)
                                                Else
                                                    mentity.entPhysicalFRU = 0
                                                End If

                                                mListOfEntityPhysical.Add(mentity)
                                            End If
                                        Next
                                        Return mListOfEntityPhysical
                                    Else
                                        Return Nothing
                                    End If
                                Else
                                    Return Nothing
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' Only with DebugDBClass True is a MySQL failure reported. Otherwise the
                    ' caller gets Nothing with no event raised.
                    If DebugDBClass = True Then
                        RaiseEvent LogDBError("Get_Asset_EntityPhysicalBySerialNumber", ex.Message)
                    End If

                    Return Nothing
                End Try
            End If
            ' An unrecognised database type returns Nothing, which looks the same to a caller as
            ' no matches.
            Return Nothing
        Catch ex As Exception
            ' The outer Catch returns Nothing without raising LogDBError.
            Return Nothing
        End Try
    End Function


#End Region

End Class
