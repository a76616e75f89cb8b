Imports System.IO
Imports FGAlerter
Imports Newtonsoft.Json.Linq

''' <summary>
''' J29 notification dispatch and J17 report mail: each channel delivers to its (stand-in) receiver.
''' </summary>
Public Class AlerterTests

    <Fact>
    Public Sub MailAlerter_DeliversHtmlMailWithAttachmentToEveryReceiver()
        Using Smtp As New StandIn(Path.Combine("smtpreceiver", "smtpreceiver.py"))
            Dim Chart As String = Path.Combine(Path.GetTempPath(), "report42.png")
            File.WriteAllBytes(Chart, New Byte() {137, 80, 78, 71})
            MailAlerter.InitSMTPAlerter("127.0.0.1:" & Smtp.Port)

            Assert.True(MailAlerter.SendMail("reporter@domain.com", "ops@domain.com;boss@domain.com", "Daily report",
                                             "<img src=""cid:report42@evtelin.dk"">", {Chart}, True))

            Dim Mail As String = File.ReadAllText(Path.Combine(Smtp.OutPath, "1.eml"))
            Assert.Contains("X-Envelope-To: <ops@domain.com>, <boss@domain.com>", Mail)
            Assert.Contains("Subject: Daily report", Mail)
            Assert.Contains("content-type: text/html", Mail.ToLowerInvariant)
            Assert.Contains("content-id: <report42@evtelin.dk>", Mail.ToLowerInvariant)
            File.Delete(Chart)
        End Using
    End Sub

    <Fact>
    Public Sub MailAlerter_ReportsSMTPErrorWhenServerIsDown()
        Dim Alerter As New clsAlerter
        Dim ErrorText As String = Nothing
        AddHandler Alerter.SMTPError, Sub(Message) ErrorText = Message
        Alerter.InitSMTPAlerter("127.0.0.1:" & StandIn.FreePort())

        Assert.False(Alerter.SendMail("a@domain.com", "b@domain.com", "s", "b", Nothing, False))
        Assert.Contains("b@domain.com", ErrorText)
    End Sub

    <Fact>
    Public Sub SendSlackMessage_PostsSubjectAndColouredText()
        Using Hook As New StandIn(Path.Combine("webhookreceiver", "receiver.py"))
            NSslackClient.SendSlackMessage("FW1 down", "no reply", "http://127.0.0.1:" & Hook.Port & "/services/T1/B1", SeverityTypes.SyslogCritical)

            Dim Req = JObject.Parse(Hook.Received()(0))
            Assert.Equal("/services/T1/B1", Req("path").ToString)
            Dim Body = JObject.Parse(Req("body").ToString)
            Assert.Equal("FW1 down", Body("text").ToString)
            Assert.Equal("no reply", Body("attachments")(0)("text").ToString)
            Assert.Equal("danger", Body("attachments")(0)("color").ToString)
        End Using
    End Sub

    <Fact>
    Public Sub SendMSTeamsMessage_PostsMessageCard()
        Using Hook As New StandIn(Path.Combine("webhookreceiver", "receiver.py"))
            NSMSTeams.SendMSTeamsMessage("FW1 down", "no reply", "http://127.0.0.1:" & Hook.Port & "/webhook/1", SeverityTypes.SyslogWarning)

            Dim Body = JObject.Parse(JObject.Parse(Hook.Received()(0))("body").ToString)
            Assert.Equal("MessageCard", Body("@type").ToString)
            Assert.Equal("FW1 down", Body("title").ToString)
            Assert.Equal("no reply", Body("text").ToString)
            Assert.Equal("FFA500", Body("themeColor").ToString)
        End Using
    End Sub

    <Fact>
    Public Sub SMSClass_SendsThroughUdpAndHttpGateways()
        Using Gateway As New StandIn(Path.Combine("webhookreceiver", "receiver.py"))
            Dim SMSHandler As New SMSClass
            SMSHandler.SendSMSviaUDP("4512345678", "FW1 down", "127.0.0.1", Gateway.Port)
            Dim Udp = JObject.Parse(Gateway.Received()(0))
            Assert.Equal("udp", Udp("proto").ToString)
            Assert.Equal("4512345678;FW1 down", Udp("body").ToString)

            Assert.True(SMSHandler.SendSMSViaHTTP("127.0.0.1", Gateway.Port, "4512345678", "FW1 down & out"))
            Dim Http = JObject.Parse(Gateway.Received()(1))
            Assert.Equal("/?PhoneNumber=4512345678&Text=FW1%20down%20%26%20out", Http("path").ToString)
        End Using
    End Sub

    <Fact>
    Public Sub SMSClass_HttpGatewayDownReturnsFalse()
        Assert.False(New SMSClass().SendSMSViaHTTP("127.0.0.1", StandIn.FreePort(), "4512345678", "x"))
    End Sub
End Class
