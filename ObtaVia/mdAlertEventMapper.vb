''' <summary>
''' Keeps a module-wide Hashtable of AlertEventMap entries keyed by alert ID, each tying an alert to
''' a device and a log message. Adding uses Hashtable.Add, so a duplicate ID throws, the exception
''' is swallowed, and the earlier entry stays. Deleting by ID compares IDs case-insensitively with
''' UCase and passes the stored ID and message to that device's entry in mdConfig.mHostObject. Only
''' then does it remove the first match, and it leaves the loop before the enumerator moves on.
''' Deleting by device collects matching keys and removes them after the scan. Both functions return
''' False unless something was removed.
''' </summary>
Module mdAlertEventMapper
    Public AlertEventCollection As New Hashtable

    Public Sub AddAlertEventMapping(ByVal AlertID As String, ByVal Device As String, ByVal Logmessage As String)
        Dim newAlertEventMap As New AlertEventMap
        Try
            newAlertEventMap.AlertID = AlertID
            newAlertEventMap.Device = Device
            newAlertEventMap.LogMessage = Logmessage
            AlertEventCollection.Add(AlertID, newAlertEventMap)

        Catch ex As Exception

        End Try
    End Sub
    Public Function DelAlertEventMapping(ByVal AlertID As String) As Boolean
        Try
            Dim myAlertEventMap As AlertEventMap
            If AlertEventCollection.Count > 0 Then
                Dim alertEnumerator As IDictionaryEnumerator = AlertEventCollection.GetEnumerator
                While alertEnumerator.MoveNext
                    myAlertEventMap = New AlertEventMap
                    myAlertEventMap = alertEnumerator.Value
                    If UCase(myAlertEventMap.AlertID) = UCase(AlertID) Then
                        mdConfig.mHostObject.Item(myAlertEventMap.Device).SetAlertIDinLogmessage(myAlertEventMap.AlertID, myAlertEventMap.LogMessage)
                        AlertEventCollection.Remove(alertEnumerator.Key)
                        DelAlertEventMapping = True
                        Exit While
                    End If
                End While
            End If
        Catch ex As Exception
        End Try
    End Function
    Public Function DelAlertEventMappingByDevice(ByVal Device As String) As Boolean
        Try
            Dim myAlertEventMap As AlertEventMap
            Dim myAlertList As New ArrayList
            Dim i As Integer
            If AlertEventCollection.Count > 0 Then
                Dim alertEnumerator As IDictionaryEnumerator = AlertEventCollection.GetEnumerator
                While alertEnumerator.MoveNext
                    myAlertEventMap = New AlertEventMap
                    myAlertEventMap = alertEnumerator.Value
                    If myAlertEventMap.Device = Device Then
                        myAlertList.Add(alertEnumerator.Key)
                    End If
                End While
                If myAlertList.Count > 0 Then
                    For i = 0 To myAlertList.Count - 1
                        AlertEventCollection.Remove(myAlertList.Item(i))
                    Next
                    DelAlertEventMappingByDevice = True
                End If

            End If
        Catch ex As Exception
        End Try
    End Function
End Module

Public Class AlertEventMap
    Public AlertID As String
    Public EventID As String
    Public Device As String
    Public LogMessage As String
End Class
