' Probes hosts with ICMP echo requests through System.Net.NetworkInformation.Ping and reports the
' result as text or as an SNMP_Data value. Traceroute raises the TTL one hop at a time until the
' target answers, while Ping and PingReachability send a single request at a TTL the caller gives.
' All three handle a reply that names an address but is not a success, such as a router reporting
' an expired TTL, the same way: they ping that address directly to get its own round-trip time.
Imports PelbeVel
Imports System.DirectoryServices.Protocols
Imports System.ServiceModel
Imports System.Net.NetworkInformation

Module PingModule

    ''' <summary>
    ''' Returns a report of every hop tried, or Nothing if any call throws. With ttl of 3 and a
    ''' target two hops away, hop 1 adds one line for the router. Hop 2 then adds the Address,
    ''' RoundTrip, TTL, fragment and buffer-size lines and returns at once. A ttl below 1 skips the
    ''' loop and yields an empty string.
    ''' </summary>
    Public Function Traceroute(Host As String, Timeout As Integer, ttl As Integer) As String
        Try
            Using pingSender As New Ping()
            Dim traceSB As New Text.StringBuilder
            Dim data As String = "abcdefghijklmopqrstuvwabcdefghi"
            Dim buffer As Byte() = Text.Encoding.ASCII.GetBytes(data)
            Dim options As PingOptions
            Dim reply As PingReply

            For ii As Integer = 1 To ttl
                ' TTL equals the hop number, so each probe expires one router further out than the
                ' last.
                options = New PingOptions(ii, True)
                reply = pingSender.Send(Host, Timeout, buffer, options)
                ' Success means the destination itself answered, which ends the trace with the
                ' text gathered so far.
                If reply.Status = IPStatus.Success Then
                    traceSB.Append("Address: " & reply.Address.ToString)
                    traceSB.Append(ControlChars.NewLine)
                    traceSB.Append("RoundTrip time: " & reply.RoundtripTime)
                    traceSB.Append(ControlChars.NewLine)
                    If Not IsNothing(reply.Options) Then
                        traceSB.Append("Time to live: " & reply.Options.Ttl)
                        traceSB.Append(ControlChars.NewLine)
                        traceSB.Append("Don't fragment: " & reply.Options.DontFragment)
                        traceSB.Append(ControlChars.NewLine)
                    End If
                    traceSB.Append("Buffer size: " & reply.Buffer.Length)
                    traceSB.Append(ControlChars.NewLine)
                    Traceroute = traceSB.ToString
                    Exit Function
                ElseIf IsNothing(reply.Address) Then
                    Console.WriteLine("*")
                    traceSB.Append("*")
                    traceSB.Append(ControlChars.NewLine)
                Else
                    Console.WriteLine(ControlChars.NewLine)
                    Console.WriteLine("Address: {0}", reply.Address.ToString)
                    ' The hop's address came from the expired-TTL reply. A plain echo with default
                    ' options measures that hop's own round-trip time. If the hop ignores it, its
                    ' address is listed with this echo's status instead.
                    Dim echoReply As PingReply = pingSender.Send(reply.Address, Timeout, buffer)
                    If IsNothing(echoReply.Address) Then
                        traceSB.Append(reply.Address.ToString & " " & echoReply.Status.ToString)
                    Else
                        traceSB.Append(echoReply.Address.ToString & " ms " & echoReply.RoundtripTime)
                    End If
                    traceSB.Append(ControlChars.NewLine)
                End If
            Next

            ' Reached only when no hop up to ttl returned Success, so the report lists hops but
            ' has no final target block.
            Traceroute = traceSB.ToString
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sends one echo with the given TTL and fragmentation allowed. It returns a one-line summary
    ''' on success, the status details otherwise, or Nothing if an exception is thrown. A ttl
    ''' smaller than the hop count to Host normally leads to the last branch, which reports the
    ''' router where the TTL expired.
    ''' </summary>
    Public Function Ping(Host As String, Timeout As Integer, ttl As Integer) As String
        Try
            Using pingSender As New Ping()
            Dim traceSB As New Text.StringBuilder
            Dim data As String = "abcdefghijklmopqrstuvwabcdefghi"
            Dim buffer As Byte() = Text.Encoding.ASCII.GetBytes(data)
            Dim options As New PingOptions(ttl, False)
            Dim reply As PingReply = pingSender.Send(Host, Timeout, buffer, options)
            If reply.Status = IPStatus.Success Then
                Console.WriteLine(ControlChars.NewLine)
                ' Ttl is appended only when the reply carries options, so the line ends after Rtt
                ' when they are absent.
                traceSB.Append(reply.Status.ToString & " Address : " & reply.Address.ToString & " Rtt : " & reply.RoundtripTime & If(IsNothing(reply.Options), "", " Ttl : " & reply.Options.Ttl))
                traceSB.Append(ControlChars.NewLine)
                Ping = traceSB.ToString
                Exit Function
            ElseIf IsNothing(reply.Address) Then
                Console.WriteLine(reply.Status.ToString)
                traceSB.Append(reply.Status.ToString & " Rtt : " & reply.RoundtripTime)
                traceSB.Append(ControlChars.NewLine)
                If Not IsNothing(reply.Options) Then
                    traceSB.Append("Time to live: " & reply.Options.Ttl)
                    traceSB.Append(ControlChars.NewLine)
                    traceSB.Append("Don't fragment: " & reply.Options.DontFragment)
                    traceSB.Append(ControlChars.NewLine)
                End If

            Else
                Console.WriteLine("Address: {0}", reply.Address.ToString)
                Dim echoReply As PingReply = pingSender.Send(reply.Address, Timeout, buffer)
                If IsNothing(echoReply.Address) Then
                    traceSB.Append(reply.Address.ToString & " " & echoReply.Status.ToString)
                Else
                    traceSB.Append(echoReply.Address.ToString & " ms " & echoReply.RoundtripTime)
                End If
                traceSB.Append(ControlChars.NewLine)
            End If
            Ping = traceSB.ToString
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns Status True with ResponseTime set to the round-trip milliseconds on success.
    ''' Otherwise it returns Status False with text like Ping's, or an error text if anything
    ''' throws. Ping is not in a Using block here, so it is disposed in Finally.
    ''' </summary>
    Public Function PingReachability(Host As String, Timeout As Integer, ttl As Integer) As SNMP_Data
        Dim ret As New SNMP_Data()
        Dim pingSender As New Ping()
        Dim traceSB As New Text.StringBuilder
        Dim data As String = "abcdefghijklmopqrstuvwabcdefghi"
        Dim buffer As Byte()
        Dim options As PingOptions
        Dim reply As PingReply

        Try
            buffer = Text.Encoding.ASCII.GetBytes(data)
            options = New PingOptions(ttl, False)
            reply = pingSender.Send(Host, Timeout, buffer, options)
            If reply.Status = IPStatus.Success Then
                traceSB.Append(reply.Status.ToString & " Address : " & reply.Address.ToString & " Rtt : " & reply.RoundtripTime & If(IsNothing(reply.Options), "", " Ttl : " & reply.Options.Ttl))
                ret.Status = True
                ret.StatusText = traceSB.ToString
                ' RoundtripTime is a Long, so CInt narrows it to fit ResponseTime.
                ret.ResponseTime = CInt(reply.RoundtripTime)
                PingReachability = ret
                Exit Function
            ElseIf IsNothing(reply.Address) Then
                traceSB.Append(reply.Status.ToString & " Rtt : " & reply.RoundtripTime)
                If Not IsNothing(reply.Options) Then
                    traceSB.Append(ControlChars.NewLine)
                    traceSB.Append("Time to live: " & reply.Options.Ttl)
                    traceSB.Append(ControlChars.NewLine)
                    traceSB.Append("Don't fragment: " & reply.Options.DontFragment)
                    traceSB.Append(ControlChars.NewLine)
                End If
            Else
                Console.WriteLine("Address: {0}", reply.Address.ToString)
                Dim echoReply As PingReply = pingSender.Send(reply.Address, Timeout, buffer)
                ' The hop may not answer the direct echo. In that case its address from the first
                ' reply is reported together with echoReply's status.
                If IsNothing(echoReply.Address) Then
                    traceSB.Append(reply.Address.ToString & " " & echoReply.Status.ToString)
                Else
                    traceSB.Append(echoReply.Address.ToString & " ms " & echoReply.RoundtripTime)
                End If
                traceSB.Append(ControlChars.NewLine)
            End If
            ' Both non-success branches end here, so this method never assigns ResponseTime when
            ' Status is False.
            ret.Status = False
            ret.StatusText = traceSB.ToString
            Return ret
        Catch ex As Exception
            ret.Status = False
            ret.StatusText = "Error in PingReachability " & ex.Message.ToString
            Return ret
        Finally
            data = Nothing
            buffer = Nothing
            options = Nothing
            reply = Nothing
            ret = Nothing
            traceSB = Nothing
            ' Disposal errors are swallowed so they cannot replace the result being returned.
            Try
                pingSender.Dispose()
            Catch ex As Exception

            End Try
        End Try
    End Function
End Module
