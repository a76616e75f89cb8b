''' <summary>
''' Event counts of one device by severity: the eight syslog severities and the five Windows
''' event log types.
''' </summary>
<Serializable()> Public Class DeviceSeverity
    Public Emergency As Long
    Public Alert As Long
    Public Critical As Long
    Public [Error] As Long
    Public Warning As Long
    Public Notification As Long
    Public Informational As Long
    Public Debug As Long
    Public EvtLogError As Long
    Public EvtLogWarning As Long
    Public EvtLogInformation As Long
    Public EvtLogSuccessAudit As Long
    Public EvtLogFailureAudit As Long
    Public LastEventDate As Date
End Class
