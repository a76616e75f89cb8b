' Checks free space on the drives named in the device settings and reports each one through the
' NotEnoughSpace event, whether it is below or above the limit. The other two functions are small
' drive helpers.
Imports System.IO
Imports PelbeVel
Module mdCheckSpace
	Event NotEnoughSpace(Drive As String, Threshold As DriveSpaceThreshold, SpaceLeftMB As Long)
	Public LocalServerDriveInfoCollection As New Hashtable
	Public Function checkspace(spacelimit As Long) As Boolean
		Try
			Dim tmpDriveInfo As DriveInfo
			DriveArray = getDrivesFromDeviceSettingsCollection()

			Dim drives As DriveInfo() = System.IO.DriveInfo.GetDrives()
			For Each tmpDriveInfo In drives
				' The drive name is lowered before the lookup in DriveArray.
				If DriveArray.Contains(LCase(tmpDriveInfo.Name)) Then
					If tmpDriveInfo.DriveType = IO.DriveType.Network Or tmpDriveInfo.DriveType = IO.DriveType.Fixed Then
						Console.Write(tmpDriveInfo.Name & " " &
										tmpDriveInfo.DriveType.ToString)
						' A drive that is not ready is skipped before VolumeLabel and DriveFormat are
						' read, as they throw on it.
						If tmpDriveInfo.IsReady Then
							If tmpDriveInfo.VolumeLabel.Length > 0 Then
								Console.Write(" Label:" &
											 tmpDriveInfo.VolumeLabel.ToString)
							End If
							Console.Write(" " &
										 tmpDriveInfo.DriveFormat.ToString)
							Dim FreeSpaceMB As Long
							' '/' divides as Double and the assignment to Long rounds, so
							' 1,572,864,000 bytes gives 1500 MB.
							FreeSpaceMB = tmpDriveInfo.TotalFreeSpace / 1024 / 1024
							Console.WriteLine(" Space in MB " & FreeSpaceMB)

							' Each ready drive raises exactly one event. A value equal to the
							' limit counts as LessThanLimit, so the ElseIf always holds when it is
							' reached.
							If FreeSpaceMB <= spacelimit Then
								Console.WriteLine(" Not eneough space on drive " & tmpDriveInfo.Name & " Space left : " & FreeSpaceMB)
								RaiseEvent NotEnoughSpace(tmpDriveInfo.Name, DriveSpaceThreshold.LessThanLimit, FreeSpaceMB)
							ElseIf FreeSpaceMB >= spacelimit Then
								RaiseEvent NotEnoughSpace(tmpDriveInfo.Name, DriveSpaceThreshold.MoreThanLimit, FreeSpaceMB)
							End If

						End If
					End If
					Console.WriteLine()
				End If
			Next
			checkspace = True
		Catch ex As Exception
			checkspace = False
		End Try
	End Function
	Public Function getDrivesAndSpace() As DriveInfo()
		Try
			Return DriveInfo.GetDrives()
		Catch ex As Exception
			Return Nothing
		End Try
	End Function
	Public Function percentfree(free As Long, size As Long) As Integer
		Try
			' '/' yields a Double, so 250 free of 1000 gives 25. A size of 0 gives Infinity or
			' NaN, whose Integer conversion throws, and the function returns 0.
			Return (free / size) * 100
		Catch ex As Exception
			Return 0
		End Try
	End Function

	End Module
