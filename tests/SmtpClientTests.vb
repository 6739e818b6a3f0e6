Imports netDumbster.smtp

Public Class SmtpClientTests

    <Fact>
    Public Sub SendsMailWithItsSettingsAndResetKeepsAllButRecipientsAndAttachments()
        ' The netDumbster fake SMTP server listens on loopback at a random free port and keeps
        ' each message it receives for inspection.
        Using server = Configuration.Configure().WithAddress(Net.IPAddress.Loopback).WithRandomPort().Build()
            Dim report = IO.Path.Combine(IO.Path.GetTempPath(), "cyvalor-report.txt")
            IO.File.WriteAllText(report, "disk full")
            Dim mail As New SmtpClient With {.Server = "127.0.0.1", .Port = server.Configuration.Port, .Timeout = 10,
                .FromAddress = "alerts@cyvalor.test", .ReturnAddress = "reply@cyvalor.test", .SenderAddress = "sender@cyvalor.test",
                .Subject = "Alert", .Body = "<b>disk full</b>", .BodyIsHtml = True}
            ' A second assignment to ToAddress adds recipients rather than replacing them, and a
            ' semicolon-separated value adds each address, so the first message expects ops, boss
            ' and cto in that order.
            mail.ToAddress = "ops@cyvalor.test"
            mail.ToAddress = "boss@cyvalor.test; cto@cyvalor.test"
            Assert.Equal(0, mail.AddAttachment(report))
            Assert.Equal(0, mail.Send())
            Assert.Equal("Success", mail.StatusMessage)
            Dim first = server.ReceivedEmail.Single()
            ' Clearing the server's store lets Single() below pick out only the message from the
            ' second Send.
            server.ClearReceivedEmail()

            mail.Reset()
            ' Opening the report with FileShare.None throws if anything still holds it open, so
            ' this checks that Reset released the attached file.
            IO.File.Open(report, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None).Dispose()
            mail.ToAddress = "night@cyvalor.test"
            Assert.Equal(0, mail.Send())

            Dim second = server.ReceivedEmail.Single()
            Assert.Equal({"ops@cyvalor.test", "boss@cyvalor.test", "cto@cyvalor.test"}, first.ToAddresses.Select(Function(a) a.Address))
            Assert.Contains("Reply-To: reply@cyvalor.test", first.Data)
            Assert.Contains("Sender: sender@cyvalor.test", first.Data)
            Assert.Contains("text/html", first.Data)
            Assert.Contains("cyvalor-report.txt", first.Data)
            ' Reset dropped the earlier recipients and the attachment but kept the sender address
            ' and subject.
            Assert.Equal({"night@cyvalor.test"}, second.ToAddresses.Select(Function(a) a.Address))
            Assert.Equal("alerts@cyvalor.test", second.FromAddress.Address)
            Assert.Contains("Subject: Alert", second.Data)
            Assert.DoesNotContain("cyvalor-report.txt", second.Data)
        End Using
    End Sub

    <Fact>
    Public Sub MissingAttachmentAndUnreachableServerGiveStatusAndReason()
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        ' Port 0 makes the OS choose a free port; stopping the listener leaves that port closed,
        ' so Send's connection is refused.
        Dim closedPort = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Dim mail As New SmtpClient With {.Server = "127.0.0.1", .Port = closedPort, .FromAddress = "alerts@cyvalor.test", .Subject = "Alert"}
        mail.ToAddress = "ops@cyvalor.test"

        ' A missing file gives -1 and a StatusMessage naming the file instead of an exception.
        Assert.Equal(-1, mail.AddAttachment("/no/such/file.txt"))
        Assert.Contains("file.txt", mail.StatusMessage)
        ' GetTempFileName creates an empty file, so this attachment succeeds and Reset must then
        ' clear it.
        Assert.Equal(0, mail.AddAttachment(IO.Path.GetTempFileName()))

        mail.Reset()
        mail.ToAddress = "ops@cyvalor.test"
        Assert.Equal(-1, mail.Send())
        Assert.Matches("^Failure sending mail\. \(.+\)$", mail.StatusMessage)
    End Sub

End Class
