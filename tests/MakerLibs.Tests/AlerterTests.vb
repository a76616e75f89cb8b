Imports System.IO
Imports FGAlerter

''' <summary>
''' What the server's notification and report tests (ObtaVia.Tests NetworkTests, ReportTests) do
''' not check: the report mail's receivers and the content IDs its HTML refers to, and a delivery
''' that fails.
''' </summary>
Public Class AlerterTests

    <Fact>
    Public Sub MailAlerter_DeliversHtmlMailWithAttachmentToEveryReceiver()
        ' StandIn runs the SMTP receiver script. It records each received mail in Smtp.OutPath,
        ' and the first is read back as 1.eml.
        Using Smtp As New StandIn(Path.Combine("smtpreceiver", "smtpreceiver.py"))
            Dim Chart As String = Path.Combine(Path.GetTempPath(), "report42.png")
            ' The content of the attachment is irrelevant; only the file name report42 matters, as
            ' it becomes the content ID the HTML refers to.
            File.WriteAllBytes(Chart, New Byte() {137, 80, 78, 71})
            MailAlerter.InitSMTPAlerter("127.0.0.1:" & Smtp.Port)

            Assert.True(MailAlerter.SendMail("reporter@domain.com", "ops@domain.com;boss@domain.com", "Daily report",
                                             "<img src=""cid:report42@evtelin.dk"">", {Chart}, True))

            Dim Mail As String = File.ReadAllText(Path.Combine(Smtp.OutPath, "1.eml"))
            ' The two ';'-separated receivers arrive as one mail with both on the envelope.
            Assert.Contains("X-Envelope-To: <ops@domain.com>, <boss@domain.com>", Mail)
            ' Headers are compared in lower case, so their capitalisation does not matter.
            Assert.Contains("content-type: text/html", Mail.ToLowerInvariant)
            Assert.Contains("content-id: <report42@evtelin.dk>", Mail.ToLowerInvariant)
            File.Delete(Chart)
        End Using
    End Sub

    <Fact>
    Public Sub MailAndSmsGatewayDown_ReportFailure()
        Dim Alerter As New clsAlerter
        Dim ErrorText As String = Nothing
        AddHandler Alerter.SMTPError, Sub(Message) ErrorText = Message
        ' FreePort returns a port nothing listens on, so the mail send and the later HTTP SMS send
        ' both fail.
        Alerter.InitSMTPAlerter("127.0.0.1:" & StandIn.FreePort())

        Assert.False(Alerter.SendMail("a@domain.com", "b@domain.com", "s", "b", Nothing, False))
        ' The SMTPError message names the receiver that could not be reached.
        Assert.Contains("b@domain.com", ErrorText)
        Assert.False(New SMSClass().SendSMSViaHTTP("127.0.0.1", StandIn.FreePort(), "4512345678", "x"))
    End Sub
End Class
