' Fetches Redfish resources from one host over HTTP or HTTPS and turns their JSON into typed
' objects. Every network call goes through getRedfishJsonData, which joins _Protocol, _Host and a
' relative path, applies basic auth and timeout from the instance fields, and returns a
' RedFishData status wrapper instead of throwing. The get...FromJson and get...RedfishCollection
' helpers parse that JSON with Newtonsoft, and the discover methods chain them. The root service
' read from RedfishDiscoveryUri gives links to the Chassis, Systems and Managers collections, each
' collection's Members are fetched one by one, and a ComputerSystem's Storage link leads to its
' storage list. Host, protocol and credentials are set through a constructor before any fetch.
Imports RedfishApiStandardClasses
Imports RestSharp
Imports Newtonsoft.Json
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports RestSharp.Authenticators

''' <summary>
''' Holds connection settings in public fields that getRedfishJsonData reads at call time, so
''' changing Host, Username, Password or Timeout between calls affects only the requests that
''' follow.
''' </summary>
Public Class RedfishApiClass

    ''' <summary>
    ''' Chosen in the constructors and turned into the scheme prefix stored in _Protocol.
    ''' </summary>
    Public Enum HTTPProtocol
        http = 0
        https = 1
    End Enum

    Public Apppath As String
    ''' <summary>
    ''' Shared across all instances, so the second constructor overwrites it for every client. When
    ''' True, getRedfishJsonData prints each URL, the response headers and the body to the console.
    ''' </summary>
    Public Shared ApplicationDebug As Boolean = False

    ''' <summary>
    ''' Relative path of the service root. getRedfishJsonData puts _Protocol and _Host in front of
    ''' it, so it starts with a slash to separate it from the host name.
    ''' </summary>
    Public RedfishDiscoveryUri As String = "/redfish/v1/"
    Public RedfishHTTP As String = "https://"

    Public _Username As String
    Public _Password As String
    Public _Host As String

    ''' <summary>
    ''' Scheme prefix including "://", set only by the constructors; no property exposes it.
    ''' </summary>
    Public _Protocol As String
    Public _Timeout As Integer
    Public XAuthToken As String
    ''' <summary>
    ''' Parses root service JSON. Any deserialization error is swallowed, and the assignment to the
    ''' function name below makes the result Nothing in that case.
    ''' </summary>
    Public Function getRootServiceData(json As String) As RootService
        getRootServiceData = Nothing
        ' NullValueHandling.Ignore leaves a property at its default when the JSON holds an
        ' explicit null, instead of assigning null to it.
        Dim jsonSetting = New JsonSerializerSettings With {
            .NullValueHandling = NullValueHandling.Ignore
        }
        Try
            Return JsonConvert.DeserializeObject(Of RootService)(json, jsonSetting)
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Same parse-or-Nothing pattern as getRootServiceData, for a single Chassis body, so a
    ''' malformed body gives Nothing rather than an exception.
    ''' </summary>
    Public Function getChassisFromJson(json As String) As Chassis
        Dim jsonSetting = New JsonSerializerSettings With {
            .NullValueHandling = NullValueHandling.Ignore
        }
        Try
            Return JsonConvert.DeserializeObject(Of Chassis)(json, jsonSetting)
        Catch ex As Exception
            Return Nothing
        Finally

        End Try

    End Function

    ''' <summary>
    ''' ComputerSystem counterpart. redfishDiscoverSystems adds whatever this returns, including
    ''' Nothing, to its list.
    ''' </summary>
    Public Function getSystemFromJson(json As String) As ComputerSystem
        Dim jsonSetting = New JsonSerializerSettings With {
            .NullValueHandling = NullValueHandling.Ignore
        }
        Try
            Return JsonConvert.DeserializeObject(Of ComputerSystem)(json, jsonSetting)
        Catch ex As Exception
            Return Nothing
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Storage counterpart, called once per member by redfishDiscoverStorage.
    ''' </summary>
    Public Function getStorageFromJson(json As String) As Storage
        Dim jsonSetting = New JsonSerializerSettings With {
            .NullValueHandling = NullValueHandling.Ignore
        }
        Try
            Return JsonConvert.DeserializeObject(Of Storage)(json, jsonSetting)
        Catch ex As Exception
            Return Nothing
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Fetches and parses the service root. It is the first call of any discovery chain, because
    ''' its Chassis, Systems and Managers links feed the other discover methods.
    ''' </summary>
    Public Function redfishDiscoverRootService() As RedfishRootserviceResult
        Dim uri As String = ""
        Dim tmpJson As RedFishData
        Dim RootStorageData As RootService
        Dim serviceresult As New RedfishRootserviceResult
        Try
            uri = RedfishDiscoveryUri
            ' auth False suppresses the basic authenticator even when a username is set, and the
            ' empty token adds no header, so the root is requested without credentials.
            tmpJson = getRedfishJsonData(uri, False, "")
            ' getRedfishJsonData returns a RedFishData object on each of its paths, so this test
            ' passes for every call shown here.
            If tmpJson Is Nothing = False Then
                If tmpJson.Status = True Then
                    RootStorageData = getRootServiceData(tmpJson.JsonData)
                    ' If the body fetched but does not parse, a failed result is returned.
                    If RootStorageData Is Nothing = False Then


                        serviceresult.Status = True
                        serviceresult.StatusText = "OK"
                        serviceresult.Root = RootStorageData
                        Return serviceresult
                    Else
                        serviceresult.Status = False
                        serviceresult.StatusText = "Error in redfishDiscoverRootService - Root service data could not be parsed"
                        Return serviceresult
                    End If
                Else
                    serviceresult.Status = False
                    serviceresult.StatusText = tmpJson.Uri & " " & tmpJson.ResponseCode & " " & tmpJson.StatusText
                    Return serviceresult
                End If
            End If
        Catch ex As Exception
            serviceresult.Status = False
            serviceresult.StatusText = "Error in redfishDiscoverRootService " & ex.Message.ToString
            Return serviceresult
        Finally
            ' Clearing locals in Finally does not change the object already handed back by Return,
            ' because the returned reference was captured first.
            tmpJson = Nothing
            RootStorageData = Nothing
            serviceresult = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the chassis the service lists, with one request per member in collection order. A
    ''' member whose fetch fails is skipped, while one whose body fails to parse adds a Nothing
    ''' entry. A missing root, collection or member list yields an empty list, and only an exception
    ''' yields Nothing.
    ''' </summary>
    Public Function redfishDiscoverChassis(root As RootService) As List(Of Chassis)
        Dim uri As String = ""
        Dim ChassisColl As RedfishCollection
        Dim chassislist As New List(Of Chassis)
        Try
            If root Is Nothing = False Then
                ChassisColl = getChassisRedfishCollection(root)
                If ChassisColl Is Nothing = False Then
                    If ChassisColl.Members.Count > 0 Then
                        For Each Member As RedfishRef In ChassisColl.Members
                            ' odataid is the member's relative path, which getRedfishJsonData
                            ' appends to the protocol and host.
                            uri = Member.odataid
                            Dim tmpJson As RedFishData = getRedfishJsonData(uri)
                            If tmpJson Is Nothing = False Then
                                If tmpJson.Status = True Then
                                    Dim ChassisData As Chassis = getChassisFromJson(tmpJson.JsonData)
                                    chassislist.Add(ChassisData)
                                End If

                            End If
                        Next
                    End If
                End If
            End If
            Return chassislist
        Catch ex As Exception

            Return Nothing
        Finally
            ChassisColl = Nothing
            chassislist = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same member-by-member fetch as redfishDiscoverChassis, but the outcome comes back in a
    ''' RedfishChassisListResult whose StatusText names the step that failed: missing root,
    ''' unreadable collection, no members, or no chassis fetched. Status is True when at least one
    ''' member was fetched, and entries that failed to parse still count toward that total.
    ''' </summary>
    Public Function redfishDiscoverChassisList(root As RootService) As RedfishChassisListResult
        Dim uri As String = ""
        Dim serviceresult As New RedfishChassisListResult
        Dim ChassisColl As RedfishCollection
        Dim chassislist As New List(Of Chassis)
        Try
            If root Is Nothing = False Then
                ChassisColl = getChassisRedfishCollection(root)
                If ChassisColl Is Nothing = False Then
                    If ChassisColl.Members.Count > 0 Then
                        For Each Member As RedfishRef In ChassisColl.Members
                            uri = Member.odataid
                            Dim tmpJson As RedFishData = getRedfishJsonData(uri)
                            If tmpJson Is Nothing = False Then
                                If tmpJson.Status = True Then
                                    Dim ChassisData As Chassis = getChassisFromJson(tmpJson.JsonData)
                                    chassislist.Add(ChassisData)
                                End If

                            End If
                        Next
                        If chassislist Is Nothing = False Then
                            If chassislist.Count > 0 Then
                                serviceresult.Status = True
                                ' Example: three members of which one returns a 404 give Status
                                ' True and the text "returned 2 Redfish Chassis's".
                                serviceresult.StatusText = "redfishDiscoveryChassisList - returned " & chassislist.Count & " Redfish Chassis's"
                                serviceresult.ChassisList = chassislist
                            Else
                                serviceresult.Status = False
                                serviceresult.StatusText = "Error in redfishDiscoveryChassisList - Redfish Chassis List is empty"
                            End If
                        Else
                            serviceresult.Status = False
                            serviceresult.StatusText = "Error in redfishDiscoveryChassisList - Redfish Chassis List is empty"
                        End If
                    Else
                        serviceresult.Status = False
                        serviceresult.StatusText = "Error in redfishDiscoveryChassisList - No Redfish Chassis Members found"
                    End If
                Else
                    serviceresult.Status = False
                    serviceresult.StatusText = "Error in redfishDiscoveryChassisList - No Redfish Chassis list found"
                End If
            Else
                serviceresult.Status = False
                serviceresult.StatusText = "Error in redfishDiscoveryChassisList - Root is nothing"
            End If

            Return serviceresult
        Catch ex As Exception
            serviceresult.Status = False
            serviceresult.StatusText = "Error in redfishDiscoveryChassisList " & ex.Message.ToString
            Return serviceresult
        Finally
            ChassisColl = Nothing
            chassislist = Nothing
            serviceresult = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fetches one chassis by its relative path, such as an odataid taken from a collection, and
    ''' stores that path in URI. Each failure branch sets Status False with its own StatusText, and
    ''' exceptions are caught into the same shape, so callers check Status instead of catching.
    ''' </summary>
    Public Function redfishGetChassisByChassisURI(ChassisURI As String) As RedfishChassisResult
        Dim serviceresult As New RedfishChassisResult
        Dim ChassisData As Chassis
        Dim tmpJson As RedFishData
        Try
            If String.IsNullOrEmpty(ChassisURI) = False Then
                tmpJson = getRedfishJsonData(ChassisURI)
                If tmpJson Is Nothing = False Then
                    If tmpJson.Status = True Then
                        ChassisData = getChassisFromJson(tmpJson.JsonData)
                        If ChassisData Is Nothing = False Then
                            serviceresult.Status = True
                            serviceresult.StatusText = "redfishGetChassisByChassisURI - returned Redfish Chassis"
                            serviceresult.Chassis = ChassisData
                            serviceresult.URI = ChassisURI
                        Else
                            serviceresult.Status = False
                            serviceresult.StatusText = "redfishGetChassisByChassisURI - returned Nothing"
                            serviceresult.URI = ChassisURI
                        End If

                    Else
                        serviceresult.Status = False
                        ' tmpJson.StatusText carries the HTTP description and the RestSharp error
                        ' message built in getRedfishJsonData.
                        serviceresult.StatusText = "redfishGetChassisByChassisURI Failed - " & tmpJson.StatusText
                        serviceresult.URI = ChassisURI
                    End If
                Else
                    serviceresult.Status = False
                    serviceresult.StatusText = "redfishGetChassisByChassisURI - No Json data returned"
                    serviceresult.URI = ChassisURI
                End If

            Else
                ' An empty or Nothing URI is rejected before any request is made, and URI is left
                ' unset in this branch.
                serviceresult.Status = False
                serviceresult.StatusText = "Error in redfishGetChassisByChassisURI - Root is nothing"
            End If

            Return serviceresult
        Catch ex As Exception
            serviceresult.Status = False
            serviceresult.StatusText = "Error in redfishGetChassisByChassisURI " & ex.Message.ToString
            serviceresult.URI = ChassisURI
            Return serviceresult
        Finally
            ChassisData = Nothing
            serviceresult = Nothing
            tmpJson = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Systems counterpart of redfishDiscoverChassis. It makes one fetch per member of the Systems
    ''' collection, skips failed fetches and adds unparsable bodies as Nothing. It returns an empty
    ''' list when the root or collection is missing, and Nothing only on an exception.
    ''' </summary>
    Public Function redfishDiscoverSystems(root As RootService) As List(Of ComputerSystem)
        Dim uri As String = ""
        Dim SystemColl As RedfishCollection
        Dim Systemlist As New List(Of ComputerSystem)
        Try
            If root Is Nothing = False Then
                SystemColl = getSystemsRedfishCollection(root)
                If SystemColl Is Nothing = False Then
                    If SystemColl.Members.Count > 0 Then
                        For Each Member As RedfishRef In SystemColl.Members
                            uri = Member.odataid
                            Dim tmpJson As RedFishData = getRedfishJsonData(uri)
                            If tmpJson Is Nothing = False Then
                                If tmpJson.Status = True Then
                                    Dim SystemData As ComputerSystem = getSystemFromJson(tmpJson.JsonData)
                                    Systemlist.Add(SystemData)
                                End If

                            End If
                        Next
                    End If
                End If
            End If
            Return Systemlist
        Catch ex As Exception

            Return Nothing
        Finally
            SystemColl = Nothing
            Systemlist = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists a computer system's storage resources by following its Storage link. A system without
    ''' that link gives an empty list, because getStorageRedfishCollection returns Nothing for it.
    ''' </summary>
    Public Function redfishDiscoverStorage(System As ComputerSystem) As List(Of Storage)
        Dim uri As String = ""
        Dim StorageColl As RedfishCollection
        Dim Storagelist As New List(Of Storage)
        Try
            If System Is Nothing = False Then
                StorageColl = getStorageRedfishCollection(System)
                If StorageColl Is Nothing = False Then
                    If StorageColl.Members.Count > 0 Then
                        For Each Member As RedfishRef In StorageColl.Members
                            uri = Member.odataid
                            Dim tmpJson As RedFishData = getRedfishJsonData(uri)
                            If tmpJson Is Nothing = False Then
                                If tmpJson.Status = True Then
                                    Dim StorageData As Storage = getStorageFromJson(tmpJson.JsonData)
                                    Storagelist.Add(StorageData)
                                End If

                            End If
                        Next
                    End If
                End If
            End If
            Return Storagelist
        Catch ex As Exception

            Return Nothing
        Finally
            StorageColl = Nothing
            Storagelist = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads the Managers collection link from the root and parses the returned body. A Nothing
    ''' root or link raises inside the Try and comes back as Nothing. The fetch Status is not
    ''' checked here: whatever JsonData holds is parsed, and any parse error also ends in Nothing.
    ''' </summary>
    Public Function getManagersRedfishCollection(root As RootService) As RedfishCollection
        Dim uri As String = ""
        Dim jsonSetting = New JsonSerializerSettings With {
            .NullValueHandling = NullValueHandling.Ignore
        }
        Try
            uri = root.Managers.odataid
            Dim tmpjson As String = getRedfishJsonData(uri).JsonData
            Return JsonConvert.DeserializeObject(Of RedfishCollection)(tmpjson, jsonSetting)
        Catch ex As Exception

            Return Nothing

        Finally
            uri = Nothing
            jsonSetting = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Chassis collection reader used by both chassis discover methods, with the same failure
    ''' handling as getManagersRedfishCollection.
    ''' </summary>
    Public Function getChassisRedfishCollection(root As RootService) As RedfishCollection
        Dim uri As String = ""
        Dim jsonSetting = New JsonSerializerSettings With {
            .NullValueHandling = NullValueHandling.Ignore
        }
        Try
            uri = root.Chassis.odataid
            Dim tmpjson As String = getRedfishJsonData(uri).JsonData
            Return JsonConvert.DeserializeObject(Of RedfishCollection)(tmpjson, jsonSetting)
        Catch ex As Exception
            Return Nothing
        Finally
            uri = Nothing
            jsonSetting = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Unlike the root-based readers, this one tests the Storage link explicitly and returns
    ''' Nothing when it is absent. A Nothing System still raises, and that is caught as Nothing.
    ''' </summary>
    Public Function getStorageRedfishCollection(System As ComputerSystem) As RedfishCollection
        Dim uri As String = ""
        Dim jsonSetting = New JsonSerializerSettings With {
            .NullValueHandling = NullValueHandling.Ignore
        }
        Try
            If (System.Storage Is Nothing) Then
                Return Nothing
            Else
                uri = System.Storage.odataid
            End If

            Dim tmpjson As String = getRedfishJsonData(uri).JsonData
            Return JsonConvert.DeserializeObject(Of RedfishCollection)(tmpjson, jsonSetting)
        Catch ex As Exception
            Return Nothing
        Finally
            uri = Nothing
            jsonSetting = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Systems collection reader with the same pattern, minus the Finally clean-up.
    ''' </summary>
    Public Function getSystemsRedfishCollection(root As RootService) As RedfishCollection
        Dim uri As String = ""
        Dim jsonSetting = New JsonSerializerSettings With {
            .NullValueHandling = NullValueHandling.Ignore
        }
        Try
            uri = root.Systems.odataid
            Dim tmpjson As String = getRedfishJsonData(uri).JsonData
            Return JsonConvert.DeserializeObject(Of RedfishCollection)(tmpjson, jsonSetting)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    Public Function getThermalCollection()

    End Function

    ''' <summary>
    ''' These properties wrap the public underscore fields one to one, and those fields can also be
    ''' assigned directly.
    ''' </summary>
    Public Property Username() As String
        Get
            Return _Username
        End Get
        Set(value As String)
            _Username = value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return _Password
        End Get
        Set(value As String)
            _Password = value
        End Set
    End Property

    Public Property Host() As String
        Get
            Return _Host
        End Get
        Set(value As String)
            _Host = value
        End Set
    End Property

    Public Property Timeout() As Integer
        Get
            Return _Timeout
        End Get
        Set(value As Integer)
            _Timeout = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the Thermal path by appending "/Thermal" to a resource path, so ref
    ''' "/redfish/v1/Chassis/1" requests "/redfish/v1/Chassis/1/Thermal". A trailing slash on ref
    ''' would produce a double slash. Errors are written to the console and give Nothing.
    ''' </summary>
    Public Function DiscoverThermal(ref As String) As Thermal
        Dim uri As String = ""
        Dim jsonSetting = New JsonSerializerSettings With {
            .NullValueHandling = NullValueHandling.Ignore
        }
        Try
            uri = ref + "/Thermal"
            Dim tmpjson As String = getRedfishJsonData(uri).JsonData
            Return JsonConvert.DeserializeObject(Of Thermal)(tmpjson, jsonSetting)
        Catch ex As Exception
            Console.WriteLine("Error in DiscoverThermal " & ex.Message.ToString)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same as DiscoverThermal with "/Sensors" appended, and the body is deserialized into the
    ''' Sensors type.
    ''' </summary>
    Public Function DiscoverSensors(ref As String) As Sensors
        Dim uri As String = ""
        Dim jsonSetting = New JsonSerializerSettings With {
            .NullValueHandling = NullValueHandling.Ignore
        }

        Try
            uri = ref + "/Sensors"
            Dim tmpjson As String = getRedfishJsonData(uri).JsonData
            Return JsonConvert.DeserializeObject(Of Sensors)(tmpjson, jsonSetting)
        Catch ex As Exception
            Console.WriteLine("Error in DiscoverSensors " & ex.Message.ToString)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Creates a client without credentials, so requests carry no basic auth unless Username is set
    ''' later. ApplicationDebug is left as it is.
    ''' </summary>
    Public Sub New(Hostname As String, Optional prot As HTTPProtocol = HTTPProtocol.https)
        Try
            _Host = Hostname
            Select Case prot
                Case HTTPProtocol.http
                    _Protocol = "http://"
                Case HTTPProtocol.https
                    _Protocol = "https://"
            End Select
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Full constructor, with a 5-second timeout by default. debugstate is written to the Shared
    ''' ApplicationDebug, so the most recently constructed client decides debug output for all
    ''' clients.
    ''' </summary>
    Public Sub New(Hostname As String, Username As String, Password As String, Optional prot As HTTPProtocol = HTTPProtocol.https, Optional timeout As Integer = 5, Optional debugstate As Boolean = False)
        Try
            _Host = Hostname
            _Username = Username
            _Password = Password
            ApplicationDebug = debugstate
            _Timeout = timeout
            Select Case prot
                Case HTTPProtocol.http
                    _Protocol = "http://"
                Case HTTPProtocol.https
                    _Protocol = "https://"
            End Select
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Performs one GET against protocol + host + URI and returns instead of throwing. Success
    ''' means HTTP 200, with Status True and the body in JsonData. Every other outcome, including
    ''' other 2xx codes, returns Status False with a StatusText. A non-empty AuthAccessToken is sent
    ''' in an X-auth-access-token header.
    ''' </summary>
    Public Function getRedfishJsonData(URI As String, Optional auth As Boolean = True, Optional AuthAccessToken As String = "") As RedFishData
        Dim tmpstr As String = ""
        Dim tmpres As New RedFishData
        Dim request As RestSharp.RestRequest
        Dim response As RestSharp.RestResponse
        Dim fulluri As String = _Protocol + _Host + URI
        Try
            ' Sets the process-wide ServicePointManager protocol to TLS 1.2 on each call, which
            ' also affects other code in the process that relies on that setting.
            ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
            If ApplicationDebug = True Then Console.WriteLine("Calling getRedfishData: " & fulluri)

            ' The full URI is the client's base URL and the request below has no resource, so the
            ' request goes to exactly fulluri.
            Dim options As RestClientOptions = New RestClientOptions(fulluri)
            ' _Timeout is in seconds. The two-argument constructor never sets it, which leaves it
            ' at 0, so the RestSharp default timeout is kept in that case.
            If _Timeout > 0 Then options.Timeout = New TimeSpan(0, 0, _Timeout)
            ' CheckRemoteserverCertificate accepts only certificates with no policy errors, so a
            ' host presenting, for example, a self-signed certificate gets a non-200 result rather
            ' than data.
            options.RemoteCertificateValidationCallback = AddressOf CheckRemoteserverCertificate
            options.FollowRedirects = True

            If auth = True Then
                ' Basic auth is added only when auth is True and a username is set, and the
                ' password may be Nothing.
                If String.IsNullOrEmpty(_Username) = False Then
                    options.Authenticator = New HttpBasicAuthenticator(_Username, _Password)
                End If
            End If


            Using client As New RestSharp.RestClient(options)

            request = New RestSharp.RestRequest
            request.Method = RestSharp.Method.[Get]

            request.AddHeader("Accept", "application/json")
            If String.IsNullOrEmpty(AuthAccessToken) = False Then
                request.AddHeader("X-auth-access-token", AuthAccessToken)
            End If

            ' Blocks on the asynchronous call through Result, and any exception it raises is
            ' caught below.
            response = client.ExecuteAsync(request, Nothing).Result
            End Using

            Select Case response.StatusCode
                Case Net.HttpStatusCode.OK
                    ' A 200 whose Content is Nothing makes ToString throw, which lands in the
                    ' Catch and returns Status False.
                    tmpstr = response.Content.ToString
                    tmpres.ResponseCode = response.StatusCode
                    tmpres.JsonData = tmpstr
                    If ApplicationDebug = True Then
                        For Each header As Parameter In response.Headers
                            Console.WriteLine("Header: " & header.Name & " : " & header.Value.ToString)
                        Next
                        Console.WriteLine("")
                        Console.WriteLine(response.Content)
                        Console.WriteLine("")
                    End If
                    tmpres.Uri = fulluri
                    tmpres.Status = True
                    Return tmpres

                Case Else

                    tmpres.ResponseCode = response.StatusCode
                    ' Transport failures such as timeouts or TLS errors set ErrorException, and
                    ' only those are echoed in red. A plain HTTP error status is reported through
                    ' StatusText alone.
                    If response.ErrorException Is Nothing = False Then
                        Console.ForegroundColor = ConsoleColor.Red
                        Console.WriteLine("")
                        Console.WriteLine(" Response Status " & response.ResponseStatus.ToString)
                        Console.WriteLine(" Response Code " & response.StatusCode.ToString)
                        Console.WriteLine(" Response Description " & response.StatusDescription)
                        Console.WriteLine(" Error URL: " & fulluri)
                        If Not response.ErrorMessage Is Nothing Then
                            Console.WriteLine(" Error Message: " & response.ErrorMessage)
                        Else
                            Console.WriteLine(" Error Message:")
                        End If
                        Console.WriteLine("")
                        Console.ResetColor()
                    End If
                    tmpres.Uri = fulluri
                    ' For a 404 this reads "Error Message: Not Found : " followed by any RestSharp
                    ' error message.
                    tmpres.StatusText = "Error Message: " & response.StatusDescription & " : " & response.ErrorMessage
                    tmpres.Status = False
                    Return tmpres

            End Select


        Catch ex As Exception
            Console.WriteLine("getRedfishData Error root : " & ex.Message.ToString)
            tmpres.Status = False
            ' Uri and ResponseCode are not assigned on this path, so callers only have StatusText
            ' to go on.
            If Not ex.InnerException Is Nothing Then
                tmpres.StatusText = "getRedfishData Error root : " & ex.Message.ToString & " : " & ex.InnerException.ToString
                Return tmpres
            Else
                tmpres.StatusText = "getRedfishData Error root : " & ex.Message.ToString
                Return tmpres
            End If

        Finally
            request = Nothing
            response = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns True only when .NET reports SslPolicyErrors.None, meaning a certificate was
    ''' presented, its name matched the host and its chain was built.
    ''' </summary>
    Public Function CheckRemoteserverCertificate(sender As Object, certificate As X509Certificate, chain As X509Chain, sslPolicyErrors As SslPolicyErrors) As Boolean
        Try
            Return sslPolicyErrors = SslPolicyErrors.None

        Catch ex As Exception
        End Try
    End Function

End Class
