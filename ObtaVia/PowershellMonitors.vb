Imports System.Management.Automation
Imports System.Management.Automation.Runspaces
Imports System.Collections.ObjectModel
Imports System.Security
Imports PelbeVel
Imports System.Text

Module PowerShellMonitors
    ''' <summary>
    ''' Returns one monitor per DHCP scope whose State is Active. The list is empty when Cred, its
    ''' username or its password is missing, or when the query fails. A failed query leaves Result
    ''' as Nothing because its error is swallowed. Later errors are logged, and the monitors built
    ''' so far are returned.
    ''' </summary>
    Public Function DiscoverHostResoucesPowerShellWindowsDHCP(IPAddress As String, Cred As DeviceCredential) As ArrayList
        Dim ret As New ArrayList
        Dim mon As SNMPMonitorConfiguration
        Dim Result As Collection(Of PSObject)

        Try
            If Not IsNothing(Cred) Then
                If Not String.IsNullOrEmpty(Cred.Username) And Not String.IsNullOrEmpty(Cred.Password) Then
                    Dim Username As String
                    If Not String.IsNullOrEmpty(Cred.Domain) Then
                        Username = Cred.Domain & "\" & Cred.Username
                    Else
                        Username = Cred.Username
                    End If
                    Try
                        Result = QueryPowerShell(IPAddress, Username, Cred.Password, "Get-DhcpServerv4Scope | select State, ScopeID, Name, Description", Nothing, "Default")
                    Catch ex As Exception
                    End Try
                    If Not IsNothing(Result) Then
                        For Each m As PSObject In Result
                            If m.Properties("State").Value.ToString = "Active" Then
                                mon = New SNMPMonitorConfiguration
                                mon.MonAgentType = MonitorAgentType.Powershell
                                mon.MonType = MonitorType.PowershellDHCP_UsagePercent
                                ' ScopeID becomes the OID because getDHCPUsage_PowerShell passes
                                ' it back as the -scopeid argument.
                                mon.OID = m.Properties("ScopeID").Value.ToString
                                mon.Description = "DHCP Scope - " & m.Properties("ScopeID").Value.ToString & " - " & m.Properties("Name").Value.ToString
                                mon.Active = True
                                ret.Add(mon)
                            End If
                        Next
                        Return ret
                    Else
                        Return ret
                    End If
                Else
                    Return ret
                End If
            Else
                Return ret
            End If
        Catch ex As Exception
            mdDefaults.ServerDBlog.SendErrorMessage("DiscoverHostRessoucesPowerShellWindowsDHCP", ex.Message.ToString)
            Return ret
        Finally
            ' Setting ret to Nothing does not affect the caller, because Return has already taken
            ' the list reference before Finally runs.
            ret = Nothing
            mon = Nothing
            Result = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns one monitor per failover relationship the server reports, with no filtering on
    ''' state. Missing credentials or a failed query give an empty list.
    ''' </summary>
    Public Function DiscoverHostResoucesPowerShellWindowsDHCPServerFailoverStatus(IPAddress As String, Cred As DeviceCredential) As ArrayList
        Dim ret As New ArrayList
        Dim mon As SNMPMonitorConfiguration
        Dim Result As Collection(Of PSObject)

        Try
            If Not IsNothing(Cred) Then
                If Not String.IsNullOrEmpty(Cred.Username) And Not String.IsNullOrEmpty(Cred.Password) Then
                    Dim Username As String
                    If Not String.IsNullOrEmpty(Cred.Domain) Then
                        Username = Cred.Domain & "\" & Cred.Username
                    Else
                        Username = Cred.Username
                    End If
                    Try
                        Result = QueryPowerShell(IPAddress, Username, Cred.Password, "Get-DhcpServerv4Failover | select state, partnerserver", Nothing, "Default")
                    Catch ex As Exception
                    End Try
                    If Not IsNothing(Result) Then
                        For Each m As PSObject In Result
                            mon = New SNMPMonitorConfiguration
                            mon.MonAgentType = MonitorAgentType.Powershell
                            mon.MonType = MonitorType.PowershellDHCPServerFailoverStatus
                            ' OID holds the relationship state as it was at discovery.
                            mon.OID = m.Properties("state").Value.ToString
                            ' getDHCPUServerFailoverStatus_PowerShell parses this exact prefix and
                            ' the partner name back out to pick the relationship. Changing the
                            ' text here breaks that match for newly discovered monitors.
                            mon.Description = "DHCP Failover Status Partner - " & m.Properties("partnerserver").Value.ToString
                            mon.Active = True
                            ret.Add(mon)
                        Next
                        Return ret
                    Else
                        Return ret
                    End If
                Else
                    Return ret
                End If
            Else
                Return ret
            End If
        Catch ex As Exception
            mdDefaults.ServerDBlog.SendErrorMessage("DiscoverHostResoucesPowerShellWindowsDHCPServerFailoverStatus", ex.Message.ToString)
            Return ret
        Finally
            ret = Nothing
            mon = Nothing
            Result = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Polls the scope named by SNMPMon.OID and returns Value as the {inuse, free} strings from the
    ''' first row. A query failure gives Status False with the error message, and a missing username
    ''' or password gives the credentials message. When Cred is Nothing or the query returns no
    ''' rows, no branch sets a result, so the function returns Nothing.
    ''' </summary>
    Public Function getDHCPUsage_PowerShell(IPAddress As String, Cred As DeviceCredential, SNMPMon As SNMPMonitorConfiguration) As SNMP_Data
        Dim ret As New SNMP_Data
        Dim Result As Collection(Of PSObject)
        Dim Values As New ArrayList
        Dim Username As String = ""

        Try
            If Not IsNothing(Cred) Then
                If Not String.IsNullOrEmpty(Cred.Username) And Not String.IsNullOrEmpty(Cred.Password) Then

                    If Not String.IsNullOrEmpty(Cred.Domain) Then
                        Username = Cred.Domain & "\" & Cred.Username
                    Else
                        Username = Cred.Username
                    End If
                    Try
                        Result = QueryPowerShell(IPAddress, Username, Cred.Password, "Get-DhcpServerv4ScopeStatistics -scopeid '" & System.Management.Automation.Language.CodeGeneration.EscapeSingleQuotedStringContent(If(SNMPMon.OID, "")) & "' | select free, inuse", Nothing, "Default")
                    Catch ex As Exception
                        ret.OID = SNMPMon.OID
                        ret.Status = False
                        ret.StatusText = ex.Message.ToString
                        Return ret
                    End Try
                    If Not IsNothing(Result) Then
                        For Each m As PSObject In Result
                            ' Index 0 is the addresses in use and index 1 the free ones, whatever
                            ' order select lists the columns in.
                            Values.Add(m.Properties("inuse").Value.ToString)
                            Values.Add(m.Properties("free").Value.ToString)
                            ret.OID = SNMPMon.OID
                            ret.Value = Values
                            ret.StatusText = "OK"
                            ret.Status = True
                            Return ret
                        Next
                    End If
                Else
                    ret.OID = SNMPMon.OID
                    ret.Status = False
                    ret.StatusText = "No Credentials found for the monitor"
                    Return ret
                End If
            End If
        Catch ex As Exception
            mdDefaults.ServerDBlog.SendErrorMessage("getDHCPUsage_PowerShell", ex.Message.ToString)
            ' The OID is copied into the error result so the failure can be tied back to its
            ' scope.
            ret.OID = SNMPMon.OID
            ret.StatusText = ex.Message.ToString
            ret.Status = False
            Return ret
        End Try
    End Function
    ''' <summary>
    ''' Same shape as getDHCPUsage_PowerShell, with Value as {state, partnerserver}. SNMPMon.OID is
    ''' copied into the result but does not select the relationship. The partner named in
    ''' SNMPMon.Description at discovery selects it, and without that name the first one is reported.
    ''' </summary>
    Public Function getDHCPUServerFailoverStatus_PowerShell(IPAddress As String, Cred As DeviceCredential, SNMPMon As SNMPMonitorConfiguration) As SNMP_Data
        Dim ret As New SNMP_Data
        Dim Result As Collection(Of PSObject)
        Dim Values As New ArrayList
        Dim Username As String = ""

        Try
            If Not IsNothing(Cred) Then
                If Not String.IsNullOrEmpty(Cred.Username) And Not String.IsNullOrEmpty(Cred.Password) Then

                    If Not String.IsNullOrEmpty(Cred.Domain) Then
                        Username = Cred.Domain & "\" & Cred.Username
                    Else
                        Username = Cred.Username
                    End If
                    Try
                        Result = QueryPowerShell(IPAddress, Username, Cred.Password, "Get-DhcpServerv4Failover | select state, partnerserver", Nothing, "Default")
                    Catch ex As Exception
                        ret.OID = SNMPMon.OID
                        ret.Status = False
                        ret.StatusText = ex.Message.ToString
                        Return ret
                    End Try
                    If Not IsNothing(Result) Then
                        ' Rebuilds the partner name from the Description written at discovery. For
                        ' example, Description "DHCP Failover Status Partner - dhcp02" gives
                        ' Partner "dhcp02".
                        Dim PartnerPrefix As String = "DHCP Failover Status Partner - "
                        Dim Partner As String = ""
                        If Not IsNothing(SNMPMon.Description) AndAlso SNMPMon.Description.StartsWith(PartnerPrefix) Then
                            Partner = SNMPMon.Description.Substring(PartnerPrefix.Length)
                        End If
                        For Each m As PSObject In Result
                            ' Rows for other partners are skipped, compared without regard to
                            ' case. If no row matches, the loop ends and the function returns
                            ' Nothing.
                            If Partner <> "" AndAlso Not String.Equals(m.Properties("partnerserver").Value.ToString, Partner, StringComparison.OrdinalIgnoreCase) Then
                                Continue For
                            End If
                            Values.Add(m.Properties("state").Value.ToString)
                            Values.Add(m.Properties("partnerserver").Value.ToString)
                            ret.OID = SNMPMon.OID
                            ret.Value = Values
                            ret.StatusText = "OK"
                            ret.Status = True
                            Return ret
                        Next
                    End If
                Else
                    ret.OID = SNMPMon.OID
                    ret.Status = False
                    ret.StatusText = "No Credentials found for the monitor"
                    Return ret
                End If
            End If
        Catch ex As Exception
            mdDefaults.ServerDBlog.SendErrorMessage("getDHCPUServerFailoverStatus_PowerShell", ex.Message.ToString)
            ret.OID = SNMPMon.OID
            ret.StatusText = ex.Message.ToString
            ret.Status = False
            Return ret
        End Try
    End Function

    ''' <summary>
    ''' Runs Script in a remote runspace, after adding an Add-PSSnapin for each entry in SnapIns,
    ''' and returns the raw output objects. Authentication accepts Basic, Kerberos or Default, and
    ''' any other string leaves the connection's own default mechanism. Failures are logged and
    ''' rethrown as a new Exception carrying the original message and inner exception, so each
    ''' caller decides whether to swallow them.
    ''' </summary>
    Public Function QueryPowerShell(Host As String, Username As String, Password As String, Script As String, SnapIns As ArrayList, Authentication As String) As Collection(Of PSObject)
        Dim ret As New Collection(Of PSObject)
        Try
            ' Uses plain HTTP to the standard WinRM port and the default Microsoft.PowerShell
            ' endpoint. Host is inserted unchanged, so it must be a bare name or address.
            Dim url As New Uri("http://" & Host & ":5985/wsman")
            Dim credentials As New PSCredential(Username, mdSyslogFunctions.ConvertPasswordToSecureString(Password))
            Dim ci As New WSManConnectionInfo(url, "http://schemas.microsoft.com/powershell/Microsoft.PowerShell", credentials)
            Select Case Authentication
                Case "Basic"
                    ci.AuthenticationMechanism = AuthenticationMechanism.Basic
                Case "Kerberos"
                    ci.AuthenticationMechanism = AuthenticationMechanism.Kerberos
                Case "Default"
                    ci.AuthenticationMechanism = AuthenticationMechanism.Default
            End Select
            ' The runspace is disposed when the Using block ends, which closes the remote session.
            ' The returned collection is already complete once Invoke has finished.
            Using rs As Runspace = RunspaceFactory.CreateRunspace(ci)
                rs.Open()
                Using ps As PowerShell = PowerShell.Create()
                    ps.Runspace = rs
                    If Not IsNothing(SnapIns) Then
                        For Each i As String In SnapIns
                            ps.Commands.AddScript("Add-PSSnapin " & i)
                        Next
                    End If
                    ps.Commands.AddScript(Script)
                    ret = ps.Invoke()
                    ' If Invoke gives Nothing, control leaves both Using blocks and the function
                    ' returns Nothing.
                    If Not IsNothing(ret) Then
                        Return ret
                    End If
                End Using
            End Using
        Catch ex As Exception
            mdDefaults.ServerDBlog.SendErrorMessage("DiscoverHostRessoucesPowerShellWindowsDHCP", ex.Message.ToString)
            Throw New Exception(ex.Message.ToString, ex.InnerException)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same connection steps as QueryPowerShell, but renders the output as text and joins
    ''' it into one string with a line break after each piece.
    ''' </summary>
    Public Function QueryPowerShellOutString(Host As String, Username As String, Password As String, Script As String, SnapIns As ArrayList, Authentication As String) As String
        Dim ret As New Collection(Of PSObject)
        Dim sb As New StringBuilder
        Try
            Dim url As New Uri("http://" & Host & ":5985/wsman")
            Dim credentials As New PSCredential(Username, mdSyslogFunctions.ConvertPasswordToSecureString(Password))
            Dim ci As New WSManConnectionInfo(url, "http://schemas.microsoft.com/powershell/Microsoft.PowerShell", credentials)
            Select Case Authentication
                Case "Basic"
                    ci.AuthenticationMechanism = AuthenticationMechanism.Basic
                Case "Kerberos"
                    ci.AuthenticationMechanism = AuthenticationMechanism.Kerberos
                Case "Default"
                    ci.AuthenticationMechanism = AuthenticationMechanism.Default
            End Select
            Using rs As Runspace = RunspaceFactory.CreateRunspace(ci)
                rs.Open()
                Using ps As PowerShell = PowerShell.Create()
                    ps.Runspace = rs
                    If Not IsNothing(SnapIns) Then
                        For Each i As String In SnapIns
                            ps.Commands.AddScript("Add-PSSnapin " & i)
                        Next
                    End If
                    ps.Commands.AddScript(Script)
                    ' Out-String turns the pipeline's objects into their formatted console text,
                    ' so results arrive as strings rather than as PSObjects with readable
                    ' properties.
                    ps.Commands.AddCommand("Out-string")
                    ret = ps.Invoke()
                    If Not IsNothing(ret) Then
                        ' Each string Out-String emits is added on its own line, so the returned
                        ' text can contain blank lines where the formatted output had them.
                        For Each m As PSObject In ret
                            sb.AppendLine(m.ToString)
                        Next
                        Return sb.ToString
                    End If
                End Using
            End Using
        Catch ex As Exception
            mdDefaults.ServerDBlog.SendErrorMessage("DiscoverHostRessoucesPowerShellWindowsDHCP", ex.Message.ToString)
            Throw New Exception(ex.Message.ToString, ex.InnerException)
        End Try
    End Function
End Module
