' Wraps a Redfish client so hardware inventory can be read from a device's management endpoint,
' turning failures into result objects whose Status and StatusText carry the outcome instead of
' throwing. Each function validates its inputs, builds a fresh RedfishApiClass from the address
' and the credential's port, user name, password, protocol and timeout, and makes one call. No
' state is shared between calls. The chassis list needs a RootService supplied by the caller, and
' a single chassis is fetched by its URI, following the Redfish layout where the service root
' links to the chassis collection.
Imports System.Reflection
Imports PelbeVel
Imports FGServerCommGeneral.FGMonitor
Imports NSSWRemoteFileGenerel
Imports FGAlerter
Imports EvteLinTransfer
Imports NSslackClient
Imports NSMSTeams

Imports NSSnmpInfo
Imports nswcf
Imports nsvmware
Imports NSWMI
Imports RedFishApiStandard
Imports RedfishApiStandardClasses
Imports System.ServiceModel
Imports System.Windows.Forms
Imports edtFTPnet
Module HWInventory_DMTF_Redfish

    ''' <summary>
    ''' Fetches the Redfish service root of the device at IPAddress; a missing address or credential
    ''' returns a failed result before any client is created.
    ''' </summary>
    Public Function Redfish_GetRootService(ByVal IPAddress As String, ByVal Cred As DeviceCredential) As RedfishRootserviceResult
        Dim RestApi As RedfishApiClass = Nothing
        Dim RESULT_Rootservice As RedfishRootserviceResult = Nothing
        Try

            ' String.IsNullOrEmpty treats Nothing and an empty string alike, so both give the same
            ' failure text.
            If String.IsNullOrEmpty(IPAddress) Then
                RESULT_Rootservice = New RedfishRootserviceResult
                RESULT_Rootservice.Status = False
                RESULT_Rootservice.StatusText = "Ip Address is Nothing"
                Return RESULT_Rootservice
            End If


            If Cred Is Nothing Then
                RESULT_Rootservice = New RedfishRootserviceResult
                RESULT_Rootservice.Status = False
                RESULT_Rootservice.StatusText = "Credentials is Nothing"
                Return RESULT_Rootservice
            End If

            ' Only the AuthProtocol values "HTTP" and "HTTPS" create a client; any other value
            ' leaves RestApi as Nothing, so the call below throws and the Catch returns a failed
            ' result carrying the exception message.
            Select Case Cred.AuthProtocol

                Case "HTTP"
                    ' The host passed to the client is the address with the credential port
                    ' appended after a colon, so address A with port 443 becomes "A:443".
                    RestApi = New RedfishApiClass(IPAddress & ":" & Cred.Port, Cred.Username, Cred.Password,
                                    RedfishApiClass.HTTPProtocol.Http, Cred.Timeout, False)
                Case "HTTPS"
                    RestApi = New RedfishApiClass(IPAddress & ":" & Cred.Port, Cred.Username, Cred.Password,
                                    RedfishApiClass.HTTPProtocol.Https, Cred.Timeout, False)
            End Select

            RESULT_Rootservice = RestApi.redfishDiscoverRootService()
            ' A Nothing reply from the client is replaced by a failed result, so callers can read
            ' Status without checking the returned object for Nothing.
            If RESULT_Rootservice IsNot Nothing Then
                Return RESULT_Rootservice
            Else
                RESULT_Rootservice = New RedfishRootserviceResult
                RESULT_Rootservice.Status = False
                RESULT_Rootservice.StatusText = "Error in Redfish_GetRootService"
                Return RESULT_Rootservice
            End If

        Catch ex As Exception
            RESULT_Rootservice = New RedfishRootserviceResult
            RESULT_Rootservice.Status = False
            RESULT_Rootservice.StatusText = "Error in Redfish_GetRootService " & ex.Message.ToString
            Return RESULT_Rootservice
        Finally
            ' The Return expression has already been evaluated when Finally runs, so clearing
            ' RESULT_Rootservice here does not affect the object handed back to the caller.
            RestApi = Nothing
            RESULT_Rootservice = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Lists the chassis reachable from the given root service, with the same validation, client
    ''' setup and error wrapping as Redfish_GetRootService plus a check that Root is present.
    ''' </summary>
    Public Function Redfish_GetChassisAsList(ByVal IPAddress As String, ByVal Cred As DeviceCredential, ByVal Root As RootService) As RedfishChassisListResult
        Dim RestApi As RedfishApiClass = Nothing
        Dim RESULT_Chassis As RedfishChassisListResult = Nothing
        Try

            If String.IsNullOrEmpty(IPAddress) Then
                RESULT_Chassis = New RedfishChassisListResult
                RESULT_Chassis.Status = False
                RESULT_Chassis.StatusText = "Ip Address is Nothing"
                Return RESULT_Chassis
            End If


            If Cred Is Nothing Then
                RESULT_Chassis = New RedfishChassisListResult
                RESULT_Chassis.Status = False
                RESULT_Chassis.StatusText = "Credentials is Nothing"
                Return RESULT_Chassis
            End If

            If Root Is Nothing Then
                RESULT_Chassis = New RedfishChassisListResult
                RESULT_Chassis.Status = False
                RESULT_Chassis.StatusText = "Redfish Root Service is Nothing"
                Return RESULT_Chassis
            End If

            Select Case Cred.AuthProtocol

                Case "HTTP"
                    RestApi = New RedfishApiClass(IPAddress & ":" & Cred.Port, Cred.Username, Cred.Password,
                                    RedfishApiClass.HTTPProtocol.Http, Cred.Timeout, False)
                Case "HTTPS"
                    RestApi = New RedfishApiClass(IPAddress & ":" & Cred.Port, Cred.Username, Cred.Password,
                                    RedfishApiClass.HTTPProtocol.Https, Cred.Timeout, False)
            End Select

            ' Root is passed unchanged to the client's chassis discovery; this function does not
            ' read any of its members itself.
            RESULT_Chassis = RestApi.redfishDiscoverChassisList(Root)
            If RESULT_Chassis IsNot Nothing Then
                Return RESULT_Chassis
            Else
                RESULT_Chassis = New RedfishChassisListResult
                RESULT_Chassis.Status = False
                RESULT_Chassis.StatusText = "Error in Redfish_GetChassisAsList"
                Return RESULT_Chassis
            End If

        Catch ex As Exception
            RESULT_Chassis = New RedfishChassisListResult
            RESULT_Chassis.Status = False
            RESULT_Chassis.StatusText = "Error in Redfish_GetChassisAsList " & ex.Message.ToString
            Return RESULT_Chassis
        Finally
            RestApi = Nothing
            RESULT_Chassis = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads one chassis resource by its URI; an empty or missing ChassisURI fails before any
    ''' client is built or request is sent.
    ''' </summary>
    Public Function Redfish_GetChassisByChassisURI(ByVal IPAddress As String, ByVal Cred As DeviceCredential, ByVal ChassisURI As String) As RedfishChassisResult
        Dim RestApi As RedfishApiClass = Nothing
        Dim RESULT_Chassis As RedfishChassisResult = Nothing
        Try

            If String.IsNullOrEmpty(IPAddress) Then
                RESULT_Chassis = New RedfishChassisResult
                RESULT_Chassis.Status = False
                RESULT_Chassis.StatusText = "Ip Address is Nothing"
                Return RESULT_Chassis
            End If


            If Cred Is Nothing Then
                RESULT_Chassis = New RedfishChassisResult
                RESULT_Chassis.Status = False
                RESULT_Chassis.StatusText = "Credentials is Nothing"
                Return RESULT_Chassis
            End If

            If String.IsNullOrEmpty(ChassisURI) Then
                RESULT_Chassis = New RedfishChassisResult
                RESULT_Chassis.Status = False
                RESULT_Chassis.StatusText = "ChassisURI is Nothing"
                Return RESULT_Chassis
            End If


            Select Case Cred.AuthProtocol

                Case "HTTP"
                    RestApi = New RedfishApiClass(IPAddress & ":" & Cred.Port, Cred.Username, Cred.Password,
                                    RedfishApiClass.HTTPProtocol.Http, Cred.Timeout, False)
                Case "HTTPS"
                    RestApi = New RedfishApiClass(IPAddress & ":" & Cred.Port, Cred.Username, Cred.Password,
                                    RedfishApiClass.HTTPProtocol.Https, Cred.Timeout, False)
            End Select

            ' As in the other two functions, a Nothing reply and any exception both become a
            ' result with Status set to False, so the caller can tell success only by Status.
            RESULT_Chassis = RestApi.redfishGetChassisByChassisURI(ChassisURI)
            If RESULT_Chassis IsNot Nothing Then
                Return RESULT_Chassis
            Else
                RESULT_Chassis = New RedfishChassisResult
                RESULT_Chassis.Status = False
                RESULT_Chassis.StatusText = "Error in Redfish_GetChassisAsList"
                Return RESULT_Chassis
            End If

        Catch ex As Exception
            RESULT_Chassis = New RedfishChassisResult
            RESULT_Chassis.Status = False
            RESULT_Chassis.StatusText = "Error in Redfish_GetChassisAsList " & ex.Message.ToString
            Return RESULT_Chassis
        Finally
            RestApi = Nothing
            RESULT_Chassis = Nothing
        End Try
    End Function



End Module
