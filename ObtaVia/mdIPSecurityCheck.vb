' Flags queued traffic records whose source or destination address falls inside a watched range.
' InitIPSecurityCheck seeds the shared IPSecurityMessageEventCollection, which
' checkIPSecurityEvents then scans.
Imports PelbeVel

Module mdIPSecurityCheck

	''' <summary>
	''' Adds one entry whose LogMessageName is the numeric form of a fixed address. Both range
	''' bounds are set to that address.
	''' </summary>
	Public Sub InitIPSecurityCheck()
		Try
			Dim tmpIPSecuritymessage As New mStatisticsEventAction
			tmpIPSecuritymessage.LogMessageName = INET_ATON("10.1.101.201").ToString
			tmpIPSecuritymessage.IPRangeStart = INET_ATON("10.1.101.201")
			tmpIPSecuritymessage.IPRangeEnd = INET_ATON("10.1.101.201")
			IPSecurityMessageEventCollection.Add(tmpIPSecuritymessage)


		Catch ex As Exception
		End Try

	End Sub
	Public Function checkIPSecurityEvents(srcdstdata As DbQueueData) As DbQueueData
		Try
			Dim tmpipaddressnr As Long = INET_ATON(srcdstdata.StatSrcIP)
			' The source is tested against every range first. A source match returns at once, so
			' the destination is not checked and only IPSecurityEventSrcIP is set.
			For Each tmpIPEventAction As mStatisticsEventAction In IPSecurityMessageEventCollection
				If tmpipaddressnr >= tmpIPEventAction.IPRangeStart And tmpipaddressnr <= tmpIPEventAction.IPRangeEnd Then
					srcdstdata.CreateIPSecurityEvent = True
					srcdstdata.IPSecurityEventSrcIP = True
					Return srcdstdata
				End If
			Next
			tmpipaddressnr = INET_ATON(srcdstdata.StatDstIP)
			For Each tmpIPEventAction As mStatisticsEventAction In IPSecurityMessageEventCollection
				' Bounds are inclusive numeric addresses, so an entry for a single address has
				' equal start and end.
				If tmpipaddressnr >= tmpIPEventAction.IPRangeStart And tmpipaddressnr <= tmpIPEventAction.IPRangeEnd Then
					srcdstdata.CreateIPSecurityEvent = True
					srcdstdata.IPSecurityEventDstIP = True
					Return srcdstdata
				End If
			Next

			Return srcdstdata
		Catch ex As Exception
			' On error the record is returned with whatever flags were already set on it.
			ServerDBLog_ErrorHandler("CheckIPSecurityEvents - Failed " & srcdstdata.Device & " ", ex.Message)
			Return srcdstdata
		End Try
	End Function
End Module
