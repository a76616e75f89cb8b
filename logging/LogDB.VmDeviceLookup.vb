' Reads VM infrastructure device records from the vmInfrastructureDevice table, on SQL Server or
' MySQL according to mDBDatabaseType, over a fresh connection built from mConnectionsString for
' each call. Three lookups return every row, the row for one DeviceID, or the row for one
' vmInstanceUUID. Each one fills a DataSet and maps columns by position, and the shared
' CopyvmInfrastructureDeviceState copies columns 4 to 8. That helper depends on every select
' keeping its column order. Failures raise LogDBError and return Nothing, so callers must treat
' Nothing as both "not found" and "failed".
Imports System.Data.SqlClient
Imports System.Data.SqlDbType
Imports MySql
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports FGLogging
Imports PelbeVel
Imports System.Xml.XPath


Partial Public Class LogDB

	Implements mdInterface.LogDbClass

#Region "vmInfrastructureDevice"

	''' <summary>
	''' Returns every row of vmInfrastructureDevice as a list, using the backend chosen by
	''' mDBDatabaseType. It returns Nothing for an unknown backend and on any failure.
	''' </summary>
	Public Function vmgetAllInfrastructureDevices() As List(Of vmInfrastructureDevice)
		' A new list is built on each call, so callers never share one instance.
		Dim myListInfrastructureDevices As List(Of vmInfrastructureDevice) = New List(Of vmInfrastructureDevice)
		Dim mySqlstr As String
		Dim myDS As DataSet = New DataSet

		Try

			' Only MSSQL and MYSQL are handled. Any other mDBDatabaseType falls through both
			' blocks to the final Return Nothing.
			If mDBDatabaseType = DatabaseType.MSSQL Then

				' The column order here fixes the indexes read below: 0 to 3 are the IDs and 4 to
				' 8 are the state columns that CopyvmInfrastructureDeviceState reads by position.
				mySqlstr = "Select " &
				"DeviceID, " &
				"vmInfrastructureID," &
				"vmInstanceUUID ," &
				"CredentialID, " &
				"PowerState, " &
				"GuestState, " &
				"GuestToolsState, " &
				"GuestToolsVersion, " &
				"SnapshotState " &
				"from vmInfrastructureDevice"



				Try
					Using myconn As SqlConnection = New SqlConnection(mConnectionsString)
						' The connection is opened before Fill, and the enclosing Using blocks
						' close it in reverse order even when a Return leaves the block early.
						myconn.Open()
						Using MyCommand As SqlCommand = New SqlCommand(mySqlstr, myconn)
							Using mySqlAdapter As SqlDataAdapter = New SqlDataAdapter()
								mySqlAdapter.SelectCommand = MyCommand
								mySqlAdapter.Fill(myDS)

								' Rows.Count is an Integer, so this test is always true. With zero
								' rows the loop adds nothing and the empty list is returned.
								If Not IsNothing(myDS.Tables(0).Rows.Count) Then
									For Each row As System.Data.DataRow In myDS.Tables(0).Rows

										Dim myvmInfrastructureDevice As vmInfrastructureDevice = New vmInfrastructureDevice

										' ToString on a DBNull value gives an empty string, so a
										' null ID column becomes "" rather than throwing.
										myvmInfrastructureDevice.DeviceID = row.Item(0).ToString
										myvmInfrastructureDevice.vmInfrastructureID = row.Item(1).ToString
										myvmInfrastructureDevice.vmInstanceUUID = row.Item(2).ToString
										myvmInfrastructureDevice.DeviceCredentialID = row.Item(3).ToString
										CopyvmInfrastructureDeviceState(row, myvmInfrastructureDevice)
										myListInfrastructureDevices.Add(myvmInfrastructureDevice)
									Next
								Else
									Return Nothing

								End If
							End Using
						End Using
					End Using
					' In VB the value of Return is fixed before Finally runs, so clearing the
					' locals below does not turn the returned list into Nothing.
					Return myListInfrastructureDevices

				Catch ex As Exception
					' On MSSQL the error event is always raised, with the full exception text. On
					' MySQL it is also always raised, but only with the message.
					RaiseEvent LogDBError("vmgetAllInfrastructureDevices : reading data failed ", ex.ToString)
					Return Nothing
				Finally

					' These assignments only drop the local references. The caller still receives
					' the list that Return already captured.
					myListInfrastructureDevices = Nothing
					myDS = Nothing
				End Try
			End If

			' The MySQL path repeats the MSSQL query and mapping, using the MySql connector types
			' in place of SqlClient.
			If mDBDatabaseType = DatabaseType.MYSQL Then
				mySqlstr = "Select " &
				"DeviceID, " &
				"vmInfrastructureID," &
				"vmInstanceUUID ," &
				"CredentialID, " &
				"PowerState, " &
				"GuestState, " &
				"GuestToolsState, " &
				"GuestToolsVersion, " &
				"SnapshotState " &
				"from vmInfrastructureDevice"

				Try

					Using myconn As MySqlConnection = New MySqlConnection(mConnectionsString)
						myconn.Open()
						Using MyCommand As MySqlCommand = New MySqlCommand(mySqlstr, myconn)
							Using mySqlAdapter As MySqlDataAdapter = New MySqlDataAdapter()
								mySqlAdapter.SelectCommand = MyCommand
								' Fill adds one table to myDS, which is why Tables(0) is the only
								' table read.
								mySqlAdapter.Fill(myDS)

								' The ID and state columns are copied as on the MSSQL path.
								If IsNothing(myDS.Tables(0).Rows.Count) = False Then
									For Each row As System.Data.DataRow In myDS.Tables(0).Rows
										Dim myvmInfrastructureDevice As vmInfrastructureDevice = New vmInfrastructureDevice

										myvmInfrastructureDevice.DeviceID = row.Item(0).ToString
										myvmInfrastructureDevice.vmInfrastructureID = row.Item(1).ToString
										myvmInfrastructureDevice.vmInstanceUUID = row.Item(2).ToString
										myvmInfrastructureDevice.DeviceCredentialID = row.Item(3).ToString
										CopyvmInfrastructureDeviceState(row, myvmInfrastructureDevice)

										myListInfrastructureDevices.Add(myvmInfrastructureDevice)
									Next
								Else
									Return Nothing
								End If
							End Using
						End Using
					End Using

					Return myListInfrastructureDevices

				Catch ex As Exception

					RaiseEvent LogDBError("vmgetAllInfrastructureDevices", ex.Message)
					' A failure partway through Fill or the loop yields Nothing rather than a
					' partial list.
					Return Nothing
				End Try
			End If

			' Reached only when mDBDatabaseType is neither backend.
			Return Nothing

		Catch ex As Exception
			' This outer Catch returns Nothing without raising LogDBError. Only the inner handlers
			' report errors.
			Return Nothing
		Finally

		End Try
	End Function

	''' <summary>
	''' Looks up a single device by DeviceID and returns it with the extended columns, or Nothing
	''' when the ID is empty, no row matches, the backend is unknown, or reading fails.
	''' </summary>
	Public Function vmgetInfrastructureDeviceByDeviceID(DeviceID As String) As vmInfrastructureDevice
		Dim myvmInfrastructureDevice As vmInfrastructureDevice = Nothing
		Dim mySqlstr As String
		Dim myDS As DataSet = New DataSet

		Try

			' A null or empty ID returns Nothing at once, without opening a connection or raising
			' an event.
			If String.IsNullOrEmpty(DeviceID) = True Then
				Return Nothing
			End If

			If mDBDatabaseType = DatabaseType.MSSQL Then

				' This query selects eight more columns than the other lookups. Indexes 9 to 16
				' are RunningOS, ConfiguredOS, Hostname, vmPath, GuestHWVersion, NumCPU, MemoryMB
				' and Name, and the mapping below reads them by those positions.
				mySqlstr = "Select " &
				"DeviceID, " &
				"vmInfrastructureID, " &
				"vmInstanceUUID ," &
				"CredentialID, " &
				"PowerState, " &
				"GuestState, " &
				"GuestToolsState, " &
				"GuestToolsVersion, " &
				"SnapshotState, " &
				"RunningOS, " &
				"ConfiguredOS, " &
				"Hostname, " &
				"vmPath, " &
				"GuestHWVersion, " &
				"NumCPU, " &
				"MemoryMB, " &
				"Name " &
				"from vmInfrastructureDevice " &
				"where DeviceID = @DeviceID"

				Try
					Using myconn As SqlConnection = New SqlConnection(mConnectionsString)
						myconn.Open()
						Using MyCommand As SqlCommand = New SqlCommand(mySqlstr, myconn)
							' Passing the ID as a parameter keeps the caller's text out of the SQL
							' string.
							MyCommand.Parameters.AddWithValue("@DeviceID", DeviceID)
							Using mySqlAdapter As SqlDataAdapter = New SqlDataAdapter()
								mySqlAdapter.SelectCommand = MyCommand
								mySqlAdapter.Fill(myDS)

								If Not IsNothing(myDS.Tables(0).Rows.Count) Then
									' The loop body returns on its first pass, so only the first
									' matching row is mapped. If DeviceID values repeat, the later
									' rows are ignored.
									For Each row As System.Data.DataRow In myDS.Tables(0).Rows

										myvmInfrastructureDevice = New vmInfrastructureDevice

										myvmInfrastructureDevice.DeviceID = row.Item(0).ToString
										myvmInfrastructureDevice.vmInfrastructureID = row.Item(1).ToString
										myvmInfrastructureDevice.vmInstanceUUID = row.Item(2).ToString
										myvmInfrastructureDevice.DeviceCredentialID = row.Item(3).ToString
										CopyvmInfrastructureDeviceState(row, myvmInfrastructureDevice)
										' Each nullable text column maps DBNull to "". Numeric
										' columns map DBNull to 0, except GuestHWVersion, which is
										' assigned Nothing.
										If Not IsDBNull(row.Item(9)) Then
											myvmInfrastructureDevice.RunningOS = CStr(row.Item(9))
										Else
											myvmInfrastructureDevice.RunningOS = ""
										End If
										If Not IsDBNull(row.Item(10)) Then
											myvmInfrastructureDevice.ConfiguredOS = CStr(row.Item(10))
										Else
											myvmInfrastructureDevice.ConfiguredOS = ""
										End If
										If Not IsDBNull(row.Item(11)) Then
											myvmInfrastructureDevice.Hostname = CStr(row.Item(11))
										Else
											myvmInfrastructureDevice.Hostname = ""
										End If
										If Not IsDBNull(row.Item(12)) Then
											myvmInfrastructureDevice.vmPath = CStr(row.Item(12))
										Else
											myvmInfrastructureDevice.vmPath = ""
										End If
										If Not IsDBNull(row.Item(13)) Then
											' CInt throws if the value cannot be converted to an
											' Integer, and the Catch below then turns the whole
											' lookup into Nothing.
											myvmInfrastructureDevice.GuestHWVersion = CInt(row.Item(13))
										Else
											myvmInfrastructureDevice.GuestHWVersion = Nothing
										End If
										If Not IsDBNull(row.Item(14)) Then
											myvmInfrastructureDevice.NumCPU = CInt(row.Item(14))
										Else
											myvmInfrastructureDevice.NumCPU = 0
										End If
										If Not IsDBNull(row.Item(15)) Then
											myvmInfrastructureDevice.MemoryMB = CInt(row.Item(15))
										Else
											myvmInfrastructureDevice.MemoryMB = 0
										End If
										If Not IsDBNull(row.Item(16)) Then
											myvmInfrastructureDevice.Name = CStr(row.Item(16))
										Else
											myvmInfrastructureDevice.Name = ""
										End If

										' Returning from inside the loop hands back the first
										' row's object. For example, a table with two rows for one
										' ID yields only the first one that Fill produced.
										Return myvmInfrastructureDevice

									Next

									' Reached when the table has zero rows, so the loop body never
									' ran.
									Return Nothing
								Else
									Return Nothing

								End If
							End Using
						End Using
					End Using
					Return myvmInfrastructureDevice

				Catch ex As Exception
					RaiseEvent LogDBError("vmgetInfrastructureDevicesByDeviceID : reading data failed ", ex.ToString)
					Return Nothing
				Finally

					' Clearing the local here does not affect a value already set by Return.
					myvmInfrastructureDevice = Nothing
					myDS = Nothing
				End Try
			End If

			' The MySQL branch uses the same @DeviceID placeholder, which the MySql connector
			' accepts as a parameter marker.
			If mDBDatabaseType = DatabaseType.MYSQL Then
				mySqlstr = "Select " &
				"DeviceID, " &
				"vmInfrastructureID, " &
				"vmInstanceUUID ," &
				"CredentialID, " &
				"PowerState, " &
				"GuestState, " &
				"GuestToolsState, " &
				"GuestToolsVersion, " &
				"SnapshotState, " &
				"RunningOS, " &
				"ConfiguredOS, " &
				"Hostname, " &
				"vmPath, " &
				"GuestHWVersion, " &
				"NumCPU, " &
				"MemoryMB, " &
				"Name " &
				"from vmInfrastructureDevice " &
				"where DeviceID = @DeviceID"

				Try

					Using myconn As MySqlConnection = New MySqlConnection(mConnectionsString)
						myconn.Open()
						Using MyCommand As MySqlCommand = New MySqlCommand(mySqlstr, myconn)
							MyCommand.Parameters.AddWithValue("@DeviceID", DeviceID)
							Using mySqlAdapter As MySqlDataAdapter = New MySqlDataAdapter()
								mySqlAdapter.SelectCommand = MyCommand
								mySqlAdapter.Fill(myDS)

								If IsNothing(myDS.Tables(0).Rows.Count) = False Then
									' As on the MSSQL path, only the first row is mapped before
									' returning.
									For Each row As System.Data.DataRow In myDS.Tables(0).Rows

										myvmInfrastructureDevice = New vmInfrastructureDevice

										myvmInfrastructureDevice.DeviceID = row.Item(0).ToString
										myvmInfrastructureDevice.vmInfrastructureID = row.Item(1).ToString
										myvmInfrastructureDevice.vmInstanceUUID = row.Item(2).ToString
										myvmInfrastructureDevice.DeviceCredentialID = row.Item(3).ToString
										CopyvmInfrastructureDeviceState(row, myvmInfrastructureDevice)
										If Not IsDBNull(row.Item(9)) Then
											myvmInfrastructureDevice.RunningOS = CStr(row.Item(9))
										Else
											myvmInfrastructureDevice.RunningOS = ""
										End If
										If Not IsDBNull(row.Item(10)) Then
											myvmInfrastructureDevice.ConfiguredOS = CStr(row.Item(10))
										Else
											myvmInfrastructureDevice.ConfiguredOS = ""
										End If
										If Not IsDBNull(row.Item(11)) Then
											myvmInfrastructureDevice.Hostname = CStr(row.Item(11))
										Else
											myvmInfrastructureDevice.Hostname = ""
										End If
										If Not IsDBNull(row.Item(12)) Then
											myvmInfrastructureDevice.vmPath = CStr(row.Item(12))
										Else
											myvmInfrastructureDevice.vmPath = ""
										End If
										If Not IsDBNull(row.Item(13)) Then
											myvmInfrastructureDevice.GuestHWVersion = CInt(row.Item(13))
										Else
											myvmInfrastructureDevice.GuestHWVersion = Nothing
										End If
										If Not IsDBNull(row.Item(14)) Then
											myvmInfrastructureDevice.NumCPU = CInt(row.Item(14))
										Else
											myvmInfrastructureDevice.NumCPU = 0
										End If
										If Not IsDBNull(row.Item(15)) Then
											myvmInfrastructureDevice.MemoryMB = CInt(row.Item(15))
										Else
											myvmInfrastructureDevice.MemoryMB = 0
										End If
										If Not IsDBNull(row.Item(16)) Then
											myvmInfrastructureDevice.Name = CStr(row.Item(16))
										Else
											myvmInfrastructureDevice.Name = ""
										End If

										Return myvmInfrastructureDevice

									Next

									' With zero rows the loop is skipped and Nothing is returned
									' here.
									Return Nothing
								Else
									Return Nothing

								End If
							End Using
						End Using
					End Using

					Return myvmInfrastructureDevice

				Catch ex As Exception

					' On this path a failure is always reported, and the caller gets Nothing.
					RaiseEvent LogDBError("vmgetInfrastructureDevicesByDeviceID", ex.Message)
					Return Nothing
				End Try
			End If

			' Only an unhandled mDBDatabaseType reaches this point.
			Return Nothing

		Catch ex As Exception
			' The outer Catch hides the error without raising LogDBError.
			Return Nothing
		Finally

		End Try
	End Function

	''' <summary>
	''' Looks up one device by vmInstanceUUID and fills only the ID and state columns 0 to 8. The
	''' OS, host and size fields stay at whatever a new vmInfrastructureDevice holds.
	''' </summary>
	Public Function vmgetInfrastructureDeviceByInstanceUUID(InstanceUUID As String) As vmInfrastructureDevice
		Dim myvmInfrastructureDevice As vmInfrastructureDevice = Nothing
		Dim mySqlstr As String
		Dim myDS As DataSet = New DataSet

		Try

			' An empty or null UUID returns Nothing before any database work.
			If String.IsNullOrEmpty(InstanceUUID) = True Then
				Return Nothing
			End If

			If mDBDatabaseType = DatabaseType.MSSQL Then

				' Same nine columns as the list query, filtered on vmInstanceUUID.
				mySqlstr = "Select " &
				"DeviceID, " &
				"vmInfrastructureID," &
				"vmInstanceUUID ," &
				"CredentialID, " &
				"PowerState, " &
				"GuestState, " &
				"GuestToolsState, " &
				"GuestToolsVersion, " &
				"SnapshotState " &
				"from vmInfrastructureDevice where vmInstanceUUID = @InstanceUUID"



				Try
					Using myconn As SqlConnection = New SqlConnection(mConnectionsString)
						myconn.Open()
						Using MyCommand As SqlCommand = New SqlCommand(mySqlstr, myconn)
							MyCommand.Parameters.AddWithValue("@InstanceUUID", InstanceUUID)
							Using mySqlAdapter As SqlDataAdapter = New SqlDataAdapter()
								mySqlAdapter.SelectCommand = MyCommand
								mySqlAdapter.Fill(myDS)

								If Not IsNothing(myDS.Tables(0).Rows.Count) Then
									' Only the first matching row is used. The loop returns on its
									' first pass.
									For Each row As System.Data.DataRow In myDS.Tables(0).Rows

										myvmInfrastructureDevice = New vmInfrastructureDevice

										myvmInfrastructureDevice.DeviceID = row.Item(0).ToString
										myvmInfrastructureDevice.vmInfrastructureID = row.Item(1).ToString
										myvmInfrastructureDevice.vmInstanceUUID = row.Item(2).ToString
										myvmInfrastructureDevice.DeviceCredentialID = row.Item(3).ToString
										CopyvmInfrastructureDeviceState(row, myvmInfrastructureDevice)
										Return myvmInfrastructureDevice

									Next

								Else
									Return Nothing

								End If
							End Using
						End Using
					End Using
					' Reached only when the table is empty. myvmInfrastructureDevice is still its
					' initial Nothing, so the caller gets Nothing.
					Return myvmInfrastructureDevice
				Catch ex As Exception
					RaiseEvent LogDBError("vmgetInfrastructureDevicesByDeviceID : reading data failed ", ex.ToString)
					Return Nothing
				Finally
					' Runs after Return has captured its value, so a found device is still
					' returned.
					myvmInfrastructureDevice = Nothing
					myDS = Nothing
				End Try
			End If

			If mDBDatabaseType = DatabaseType.MYSQL Then
				' The MySQL query text is identical to the MSSQL one above.
				mySqlstr = "Select " &
				"DeviceID, " &
				"vmInfrastructureID," &
				"vmInstanceUUID ," &
				"CredentialID, " &
				"PowerState, " &
				"GuestState, " &
				"GuestToolsState, " &
				"GuestToolsVersion, " &
				"SnapshotState " &
				"from vmInfrastructureDevice where vmInstanceUUID = @InstanceUUID"

				Try

					Using myconn As MySqlConnection = New MySqlConnection(mConnectionsString)
						myconn.Open()
						Using MyCommand As MySqlCommand = New MySqlCommand(mySqlstr, myconn)
							' The UUID is bound as a parameter, as on the MSSQL path.
							MyCommand.Parameters.AddWithValue("@InstanceUUID", InstanceUUID)
							Using mySqlAdapter As MySqlDataAdapter = New MySqlDataAdapter()
								mySqlAdapter.SelectCommand = MyCommand
								mySqlAdapter.Fill(myDS)

								If IsNothing(myDS.Tables(0).Rows.Count) = False Then
									For Each row As System.Data.DataRow In myDS.Tables(0).Rows
										' This path fills the four ID fields and then the power,
										' guest, tools and snapshot columns in the query.
										myvmInfrastructureDevice = New vmInfrastructureDevice With {
										.DeviceID = row.Item(0).ToString,
										.vmInfrastructureID = row.Item(1).ToString,
										.vmInstanceUUID = row.Item(2).ToString,
										.DeviceCredentialID = row.Item(3).ToString
										}
										' The state columns are copied after the object
										' initializer, because the helper needs an existing
										' instance to write into.
										CopyvmInfrastructureDeviceState(row, myvmInfrastructureDevice)

										Return myvmInfrastructureDevice
									Next
								Else
									Return Nothing
								End If
							End Using
						End Using
					End Using

					' As on the MSSQL path, zero rows end here with myvmInfrastructureDevice still
					' Nothing.
					Return myvmInfrastructureDevice

				Catch ex As Exception

					' On MySQL the error is always reported, and the caller gets Nothing.
					RaiseEvent LogDBError("vmgetInfrastructureDevicesByDeviceID", ex.Message)
					Return Nothing
				End Try
			End If

			' Reached only when mDBDatabaseType is neither MSSQL nor MYSQL.
			Return Nothing

		Catch ex As Exception
			Return Nothing
		Finally

		End Try
	End Function

#End Region


	''' <summary>
	''' Copies the power, guest, tools and snapshot columns (4 to 8) of a vmInfrastructureDevice
	''' row, as the selects of this file list them, into myvmInfrastructureDevice.
	''' </summary>
	Private Sub CopyvmInfrastructureDeviceState(ByVal row As System.Data.DataRow, ByVal myvmInfrastructureDevice As vmInfrastructureDevice)
		' PowerState and GuestState are stored as text, with DBNull becoming "".
		If Not IsDBNull(row.Item(4)) Then
			myvmInfrastructureDevice.PowerState = row.Item(4).ToString
		Else
			myvmInfrastructureDevice.PowerState = ""
		End If
		If Not IsDBNull(row.Item(5)) Then
			myvmInfrastructureDevice.GuestState = row.Item(5).ToString
		Else
			myvmInfrastructureDevice.GuestState = ""
		End If
		If Not IsDBNull(row.Item(6)) Then
			' CInt throws on a value it cannot convert. The caller's
			' Catch then returns Nothing.
			myvmInfrastructureDevice.GuestToolsState = CInt(row.Item(6))
		Else
			' A null tools state is stored as 0, so a stored 0 and a missing value look the same
			' to callers.
			myvmInfrastructureDevice.GuestToolsState = 0
		End If
		If Not IsDBNull(row.Item(7)) Then
			' CStr converts a non-null value of any type to text, and a null version becomes "".
			myvmInfrastructureDevice.GuestToolsVersion = CStr(row.Item(7))
		Else
			myvmInfrastructureDevice.GuestToolsVersion = ""
		End If
		' A null SnapshotState leaves GuestSnapshots unchanged, at the value the caller's new
		' object already holds.
		If Not IsDBNull(row.Item(8)) Then
			' Only 0 and 1 are mapped, to False and True. For example, a stored 2 matches neither
			' Case and leaves GuestSnapshots unchanged, while a value CInt cannot convert throws
			' to the caller's Catch.
			Select Case CInt(row.Item(8))
				Case 0
					myvmInfrastructureDevice.GuestSnapshots = False
				Case 1
					myvmInfrastructureDevice.GuestSnapshots = True
			End Select
		End If
	End Sub
End Class
