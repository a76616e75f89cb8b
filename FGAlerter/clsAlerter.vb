Imports System.IO
Imports System.Net.Mail

''' <summary>
''' Sends mail through the SMTP server given to InitSMTPAlerter ("host" or "host:port").
''' </summary>
Public Class clsAlerter
    Public Event SMTPError(ByVal Message As String)
    Public Event SMTPDebug(ByVal Message As String)

    Private mSMTPServer As String
    Private mSMTPPort As Integer = 25

    Public Sub InitSMTPAlerter(ByVal SMTPServer As String)
        ' Trim runs before the split, so " mail.local:587 " gives host "mail.local" and port 587.
        ' A port part that is not a number makes CInt throw out of this sub, because it has no
        ' Try.
        Dim ServerParts() As String = Split(Trim(SMTPServer), ":")
        mSMTPServer = ServerParts(0)
        If ServerParts.Length > 1 Then
            mSMTPPort = CInt(ServerParts(1))
        Else
            ' Resetting to 25 stops a port from an earlier call with "host:port" from carrying
            ' over to a later call with a bare host.
            mSMTPPort = 25
        End If
        RaiseEvent SMTPDebug("SMTP server set to " & mSMTPServer & ":" & mSMTPPort)
    End Sub

    ''' <summary>
    ''' Receivers are separated by ";". Each attachment gets the content ID
    ''' "&lt;file name without extension&gt;@evtelin.dk", which the HTML reports refer to.
    ''' </summary>
    Public Function SendMail(ByVal MailFrom As String, ByVal MailTo As String, ByVal Subject As String, ByVal Body As String,
                             ByVal Attachments As String(), ByVal IsBodyHtml As Boolean) As Boolean
        Try
            Using Mail As New MailMessage
                Mail.From = New MailAddress(MailFrom)
                ' Empty pieces from ";;" or a trailing ";" are skipped, so "a@x;;b@y;" adds two
                ' receivers.
                For Each Receiver As String In MailTo.Split(";"c)
                    If Receiver.Trim <> "" Then Mail.To.Add(Receiver.Trim)
                Next
                Mail.Subject = Subject
                Mail.Body = Body
                Mail.IsBodyHtml = IsBodyHtml
                If Not IsNothing(Attachments) Then
                    For Each Filename As String In Attachments
                        If Not String.IsNullOrEmpty(Filename) Then
                            Dim MailAttachment As New Attachment(Filename)
                            ' The content ID is the bare file name plus the fixed domain. For
                            ' example, "reports\abc.png" becomes "abc" followed by "@" and the
                            ' domain, and an img tag can refer to it through "cid:".
                            MailAttachment.ContentId = Path.GetFileNameWithoutExtension(Filename) & "@evtelin.dk"
                            Mail.Attachments.Add(MailAttachment)
                        End If
                    Next
                End If
                ' Host and port come from InitSMTPAlerter, so that call must come first.
                Using Client As New SmtpClient(mSMTPServer, mSMTPPort)
                    Client.Send(Mail)
                End Using
            End Using
            ' This runs after both Using blocks, so the message and its attachments are already
            ' disposed.
            RaiseEvent SMTPDebug("Mail sent to " & MailTo & " : " & Subject)
            Return True
        Catch ex As Exception
            ' Any failure lands here and returns False instead of throwing: a bad address, a
            ' missing attachment file or a refused connection.
            RaiseEvent SMTPError("Could not send mail to " & MailTo & " : " & ex.Message)
            Return False
        End Try
    End Function
End Class
