Imports System.DirectoryServices.Protocols
Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports PelbeVel

Module LDAP

    ''' <summary>
    ''' Does a query against a LDAP server, like Microsoft ActiveDirectory
    ''' </summary>
    ''' <param name="Hostname"></param>
    ''' <param name="Cred"></param>
    ''' <param name="BaseDN">Basedn like : DC=VELRALIX,DC=LOCAL</param>
    ''' <param name="Query">LDAP Query like (&ou=Test)(&(memberOf:1.2.840.113556.1.4.1941:=DC=VELRALIX,DC=LOCAL))</param>
    ''' <param name="PropertiesToLoad">Properties to be loaded</param>
    ''' <returns></returns>
    Public Function LDAPQuery(ByVal Hostname As String, ByVal Cred As DeviceCredential, ByVal Timeout As Integer, ByVal BaseDN As String, ByVal Query As String, ByVal PropertiesToLoad As List(Of String), Optional ByVal Limit As Integer = 500) As LDAPResults
        Dim myConnection As LdapConnection = Nothing
        Dim watch As New Stopwatch
        Dim waittime As New TimeSpan
        Dim resultData As New List(Of LDAPResult)
        Dim returnData As New LDAPResults
        Dim Port As Integer
        Dim Username As String = ""
        Dim Password As String = ""
        Dim Domain As String = ""
        Dim myDirectoryIdentifier As LdapDirectoryIdentifier
        Dim myNetworkCredential As NetworkCredential
        Dim QueryString As String = ""

        Try
            ' With no credential the function returns Nothing instead of an LDAPResults, so
            ' callers must check for both Nothing and Status False.
            If IsNothing(Cred) Then
                Return Nothing
            End If
            Port = Cred.Port
            Username = Cred.Username
            Password = Cred.Password
            Domain = Cred.Domain

            ' Timing starts before the connection is built, so ResponseTime covers the bind, the
            ' search and the mapping of the entries.
            watch.Reset()
            watch.Start()

            myDirectoryIdentifier = New LdapDirectoryIdentifier(Hostname, Port)
            myNetworkCredential = New NetworkCredential(Username, Password, Domain)
            myConnection = New LdapConnection(myDirectoryIdentifier, myNetworkCredential)

            ' Only versions above 1 are passed to the session. Otherwise the caller's credential
            ' object is changed to 2, and the session keeps the library's default version.
            If Cred.ProtocolVersion > 1 Then
                myConnection.SessionOptions.ProtocolVersion = Cred.ProtocolVersion
            Else
                Cred.ProtocolVersion = 2
            End If

            ' Timeout is in whole seconds, so 30 gives a 30-second limit on each request.
            myConnection.Timeout = New TimeSpan(0, 0, Timeout)

            ' For LDAPS the library's own verification checks the server certificate's chain and
            ' that it was issued for the host connected to.
            If Cred.CredentialType = DeviceCredentialType.LDAPS Then
                myConnection.SessionOptions.SecureSocketLayer = True
            End If
            myConnection.AuthType = AuthType.Basic

            ' The bind is done explicitly, so a wrong password or an unreachable host fails here
            ' and lands in the outer Catch as Status False.
            myConnection.Bind()

            QueryString = Query

            ' PropertiesToLoad must not be Nothing, because ToArray on it would throw and end as
            ' an error result.
            Dim s As New SearchRequest(BaseDN, QueryString, SearchScope.Subtree, PropertiesToLoad.ToArray)
            s.SizeLimit = Limit
            Dim response As SearchResponse
            ' When more entries match than Limit allows, the server stops at the limit and the
            ' library throws with the partial response attached. This Catch keeps those entries,
            ' so with Limit 500 and 800 matches the call still succeeds and reports "Returned 500
            ' records". Any other failure goes on to the outer Catch.
            Try
                response = CType(myConnection.SendRequest(s), SearchResponse)
            Catch sizeEx As DirectoryOperationException When TypeOf sizeEx.Response Is SearchResponse AndAlso sizeEx.Response.ResultCode = ResultCode.SizeLimitExceeded
                response = CType(sizeEx.Response, SearchResponse)
            End Try
            Dim entriesColl As SearchResultEntryCollection = response.Entries

            For Each entry As SearchResultEntry In entriesColl
                Dim newResult As New LDAPResult
                newResult.Path = entry.DistinguishedName.ToString
                newResult.LDAPProperties = New List(Of LDAPProperty)
                For Each prop As DirectoryAttribute In entry.Attributes.Values
                    Dim newProp As New LDAPProperty
                    newProp.PropertyName = prop.Name.ToString
                    newProp.Values = New List(Of LDAPPropertyValue)
                    For i As Integer = 0 To prop.Count - 1
                        Dim value As New LDAPPropertyValue
                        ' The library hands each value back as a string or, for binary attributes,
                        ' as a byte array. PropertyType records which one, for example
                        ' "System.String" or "System.Byte[]".
                        value.Value = prop.Item(i)
                        value.PropertyType = prop.Item(i).GetType.ToString
                        newProp.Values.Add(value)
                    Next
                    newResult.LDAPProperties.Add(newProp)
                Next
                resultData.Add(newResult)
            Next

            watch.Stop()
            waittime = watch.Elapsed
            ' Elapsed milliseconds are rounded to Long and then narrowed to Integer for
            ' ResponseTime.
            Dim Responsetime As Long = CLng(waittime.TotalMilliseconds)

            returnData.Status = True
            returnData.Results = resultData
            returnData.StatusText = "Returned " & resultData.Count & " records"
            returnData.ResponseTime = CInt(Responsetime)
            Return returnData

        Catch ex As Exception
            returnData.Status = False
            returnData.StatusText = "Error in LDAP Query : " & ex.Message.ToString
            Return returnData
        Finally
            ' Clearing returnData here does not change what was already returned, because the
            ' Return value was taken before Finally ran.
            myDirectoryIdentifier = Nothing
            If Not IsNothing(myConnection) Then myConnection.Dispose()
            myNetworkCredential = Nothing

            returnData = Nothing
        End Try

    End Function

End Module
