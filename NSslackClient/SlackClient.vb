Imports System.Net
Imports System.Text
Imports Newtonsoft.Json

''' <summary>
''' Posts messages to a Slack incoming webhook.
''' </summary>
Public Module SlackClient
    ''' <summary>
    ''' Posts the subject as the message and the text as an attachment coloured by severity.
    ''' A failed post throws.
    ''' </summary>
    Public Sub SendSlackMessage(ByVal Subject As String, ByVal Text As String, ByVal WebhookUrl As String, ByVal Severity As SeverityTypes)
        Dim Color As String
        Select Case Severity
            Case SeverityTypes.SyslogEmergency, SeverityTypes.SyslogAlert, SeverityTypes.SyslogCritical, SeverityTypes.SyslogError,
                 SeverityTypes.EvtLogError, SeverityTypes.EvtLogFailureAudit
                Color = "danger"
            Case SeverityTypes.SyslogWarning, SeverityTypes.EvtLogWarning
                Color = "warning"
            Case Else
                Color = "good"
        End Select
        Dim Payload As New Dictionary(Of String, Object) From {
            {"text", Subject},
            {"attachments", {New Dictionary(Of String, Object) From {{"color", Color}, {"text", Text}}}}
        }
        Using Client As New WebClient
            Client.Encoding = Encoding.UTF8
            Client.Headers(HttpRequestHeader.ContentType) = "application/json"
            Client.UploadString(WebhookUrl, JsonConvert.SerializeObject(Payload))
        End Using
    End Sub
End Module
