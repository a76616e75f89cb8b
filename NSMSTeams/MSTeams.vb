Imports System.Net
Imports System.Text
Imports Newtonsoft.Json

''' <summary>
''' Posts messages to a Microsoft Teams incoming webhook.
''' </summary>
Public Module MSTeams
    ''' <summary>
    ''' Posts a message card with the subject as title and a theme colour by severity.
    ''' A failed post throws.
    ''' </summary>
    Public Sub SendMSTeamsMessage(ByVal Subject As String, ByVal Text As String, ByVal WebhookUrl As String, ByVal Severity As SeverityTypes)
        Dim ThemeColor As String
        Select Case Severity
            Case SeverityTypes.SyslogEmergency, SeverityTypes.SyslogAlert, SeverityTypes.SyslogCritical, SeverityTypes.SyslogError,
                 SeverityTypes.EvtLogError, SeverityTypes.EvtLogFailureAudit
                ThemeColor = "FF0000"
            Case SeverityTypes.SyslogWarning, SeverityTypes.EvtLogWarning
                ThemeColor = "FFA500"
            Case Else
                ThemeColor = "008000"
        End Select
        Dim Card As New Dictionary(Of String, Object) From {
            {"@type", "MessageCard"},
            {"@context", "https://schema.org/extensions"},
            {"themeColor", ThemeColor},
            {"summary", Subject},
            {"title", Subject},
            {"text", Text}
        }
        Using Client As New WebClient
            Client.Encoding = Encoding.UTF8
            Client.Headers(HttpRequestHeader.ContentType) = "application/json"
            Client.UploadString(WebhookUrl, JsonConvert.SerializeObject(Card))
        End Using
    End Sub
End Module
