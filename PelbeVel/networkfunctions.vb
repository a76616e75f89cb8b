''' <summary>
''' Turns ping results into readable text, and inserts a separator string at fixed steps, which
''' MACVendors uses to format its MAC prefixes.
''' </summary>
Public Module networkfunctions

    ''' <summary>
    ''' Returns one of three texts: success with the address, RTT and TTL; failure with the address;
    ''' or, when no address is present, the status with the RTT and an optional TTL line. A reply of
    ''' Nothing gives "Failed No reply". An exception returns Nothing.
    ''' </summary>
    Public Function PingReplyStatusToText(reply As PelbeVel.PingReplyStatus) As String
        Dim tmpstring As New System.Text.StringBuilder
        Try
            If Not IsNothing(reply) Then
                If reply.Status = True Then
                    tmpstring.Append("Success Address : " & reply.IPAddress.ToString & " Rtt : " & reply.RTT & " TTL : " & reply.TTL)
                    tmpstring.Append(vbCrLf)
                    Return tmpstring.ToString
                Else
                    If IsNothing(reply.IPAddress) Then
                        tmpstring.Append(reply.Status.ToString & " Rtt : " & reply.RTT)
                        tmpstring.Append(vbCrLf)
                        If Not IsNothing(reply.TTL) Then
                            tmpstring.Append("Time to live: " & reply.TTL)
                            tmpstring.Append(vbCrLf)
                        End If

                    Else
                        tmpstring.Append("Failed Address : " & reply.IPAddress.ToString & " Rtt : " & reply.RTT & " TTL : " & reply.TTL)
                        tmpstring.Append(vbCrLf)
                    End If
                    Return tmpstring.ToString
                End If

            Else
                tmpstring.Append("Failed No reply")
                Return tmpstring.ToString
            End If
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Puts separator before every character whose index is a multiple of length, but never at the
    ''' start. For example, "001A2B" with ":" and 2 gives "00:1A:2B". A length of zero throws a
    ''' division error, and a null input throws.
    ''' </summary>
    Public Function InsertStringRepeatedly(input As String, separator As String, length As Integer) As String
        ' Creating a StringBuilder object.  
        Dim builder As New System.Text.StringBuilder()
        ' Checking separator insertion conditions.  
        For i As Integer = 0 To input.Length - 1
            If i Mod length = 0 Then
                If i = 0 Then
                Else
                    builder.Append(separator)
                End If
            End If
            builder.Append(input(i))
        Next
        ' Returning result.  
        Return builder.ToString()
    End Function

End Module
