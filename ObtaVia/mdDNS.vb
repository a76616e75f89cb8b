' Holds the shared DNS cache and decides whether an address lies inside the configured local
' network ranges.
Imports PelbeVel
Module mdDNS
	Public LocalDNSCache As DNSCacheClass



	Public Sub InitDNSCache()
		Try
			LocalDNSCache = New DNSCacheClass

		Catch ex As Exception
			ServerDBLog_ErrorHandler("Error in InitDNSCache ", ex.Message)
		End Try
	End Sub

	Function checkLocalIPaddress(ipaddress As String) As Boolean
		Try
			If Not String.IsNullOrEmpty(ipaddress) Then
				If IsNothing(NetRanges) Then
					ServerDBLog_ErrorHandler("checkLocalIPAddress", "NetRanges is Null")
					Return False
				End If
				If IsNothing(NetRanges.IPnetRanges) Then
					ServerDBLog_ErrorHandler("checkLocalIPAddress", "NetRanges.IPnetRanges is Null")
					Return False
				End If
				Dim tmpipaddressnr As Long
				' Addresses become numbers so that ranges compare numerically. Both bounds are
				' inclusive and are converted again for every range.
				tmpipaddressnr = INET_ATON(ipaddress)
				If NetRanges.IPnetRanges.Count > 0 Then
					For Each tmpNetRange As ReportInternIPData In NetRanges.IPnetRanges
						' The first matching range returns True. With no match the loop ends and
						' the function returns its default False.
						If tmpipaddressnr >= INET_ATON(tmpNetRange.IPnetStart) And tmpipaddressnr <= INET_ATON(tmpNetRange.IPnetEnd) Then
							Return True
						End If
					Next
				Else
					Return False
				End If

			Else
				ServerDBLog_ErrorHandler("checkLocalIPAddress", "No IPAddress, NULL")
				Return False
			End If
		Catch ex As Exception
			ServerDBLog_ErrorHandler("checkLocalIPAddress", ex.Message)
			Return False
		Finally
		End Try
	End Function
End Module
