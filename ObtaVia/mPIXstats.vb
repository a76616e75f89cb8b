''' <summary>
''' Keeps a Hashtable of connection records keyed by connection number. AddStats stores a record
''' with protocol, direction, optional global string and a timestamp from DateToUtc.
''' FindConnectionNr hands that record back once and removes it from the table. Neither method
''' throws to the caller: AddStats reports failures through PIXConnectionStateError, and
''' FindConnectionNr returns Nothing on an exception.
''' </summary>
Public Class PIXConnectionStatsClass
    Private DebugPixConnectionStats As Boolean

    Private mConnectionArray As New Hashtable

    Public Enum ConnectionDirection
        Inbound
        Outbound
    End Enum
    Public Enum ProtocolType
        TCP
        UDP
        ICMP
    End Enum

    Public Event PIXConnectionStateError(ByVal Subroutine As String, ByVal Message As String)

    Sub AddStats(ByVal ConnectionNr As String, ByVal SelProtocolType As ProtocolType,
                 ByVal Direction As ConnectionDirection, ByVal Device As String, Optional ByVal GlobalStr As String = "")

        Dim xPIXStats As New PIXStatsRecord

        Try
            xPIXStats.ConnectionNr = ConnectionNr
            xPIXStats.ProtocolType = SelProtocolType
            xPIXStats.Direction = Direction
            xPIXStats.GlobalStr = GlobalStr
            xPIXStats.ConnectionTime = DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year)

            ' A duplicate connection number is reported through the event but not rejected: the
            ' old record is dropped and the new one replaces it.
            If mConnectionArray.ContainsKey(ConnectionNr) Then
                RaiseEvent PIXConnectionStateError("Error in AddStats", "Connection Nr. exist " & ConnectionNr)
                SyncLock mConnectionArray
                    mConnectionArray.Remove(ConnectionNr)
                    mConnectionArray.Add(ConnectionNr, xPIXStats)
                End SyncLock
            Else
                SyncLock mConnectionArray
                    mConnectionArray.Add(ConnectionNr, xPIXStats)
                End SyncLock
            End If
        Catch ex As Exception
            ' Any exception is sent to listeners with the connection number and device instead of
            ' being rethrown.
            RaiseEvent PIXConnectionStateError("AddStats " & ConnectionNr & " " & Device, ex.Message)
        Finally
            xPIXStats = Nothing
        End Try

    End Sub
    Public Function getConnectionStatsCount() As Integer
        Return (mConnectionArray.Count)
    End Function
    ''' <summary>
    ''' On a match the stored record comes back with ReturnState True. An unknown number gives a
    ''' fresh record with ReturnState False, and an exception gives Nothing, so callers must check
    ''' both.
    ''' </summary>
    Function FindConnectionNr(ByVal ConnectionNr As String, ByVal Device As String) As PIXStatsRecord


        Dim xRtn As New PIXStatsRecord

        Try
            If DebugPixConnectionStats = True Then

            End If

            SyncLock mConnectionArray
            If mConnectionArray.ContainsKey(ConnectionNr) Then
                xRtn = mConnectionArray.Item(ConnectionNr)
                If Not (IsNothing(xRtn)) Then
                    xRtn.ReturnState = True
                    ' Because the record is removed here, looking up the same number a second time
                    ' reports not found.
                    mConnectionArray.Remove(ConnectionNr)
                    Return (xRtn)
                Else
                    xRtn = New PIXStatsRecord
                    xRtn.ReturnState = False
                End If


            End If
            End SyncLock
            xRtn.ReturnState = False
            Return (xRtn)
        Catch ex As Exception
            Return Nothing
        Finally
            xRtn = Nothing
        End Try

    End Function


End Class
''' <summary>
''' ReturnState is set only by FindConnectionNr, to tell callers whether a match was found.
''' </summary>
Public Class PIXStatsRecord
    Public ReturnState As Boolean
    Public ConnectionTime As Integer
    Public ConnectionNr As String
    Public ProtocolType As PIXConnectionStatsClass.ProtocolType
    Public Direction As PIXConnectionStatsClass.ConnectionDirection
    Public GlobalStr As String

End Class
