Imports System.IO
Imports FGlogging

Module mdSyslog
    ''' <summary>
    ''' WithEvents lets Handles clauses subscribe to events raised by the syslog server instance.
    ''' </summary>
    Public WithEvents Sysrecieved As SyslogServerClass
    Public SysFS As TextWriter

    Public Sub WriteSyslogEvent(ByVal SyslogFolder As String, ByVal SyslogFile As String, ByVal SyslogData As String)
        Try
        Catch ex As Exception

        End Try
    End Sub

End Module
