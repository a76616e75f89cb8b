''' <summary>
''' Builds SQL condition text for report queries from lists of device addresses.
''' </summary>
Public Module GlobalReportFunctions
  ''' <summary>
  ''' Returns an AND clause that joins one ipaddress equality per item with OR, using INET_ATON
  ''' output unquoted. An empty list, a Nothing list or any exception gives "".
  ''' </summary>
  Public Function CreateSQLDeviceArraySelection(ByVal DeviceArray As ArrayList) As String
    Try
      Dim z As Integer

      Dim DeviceString As String = ""

      'if number of devices > 0 then
      If DeviceArray.Count > 0 Then
        DeviceString = "and (devices.ipaddress = "
        For z = 0 To DeviceArray.Count - 1
          DeviceString = DeviceString & INET_ATON(CStr(DeviceArray.Item(z))) & " "
          If z < DeviceArray.Count - 1 Then
            DeviceString = DeviceString & "or devices.ipaddress = "
          End If
        Next
        DeviceString = DeviceString & ")"
      End If

      Return DeviceString
    Catch ex As Exception
      Return ""
    End Try
  End Function

End Module
