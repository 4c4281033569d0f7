Imports iToothSharedCode

Public Class MailTests
    <Fact>
    Public Sub MemberSendErrMail_ReachesTheConfiguredServer()
        ' The mail store is emptied first, so Assert.Single sees only the mail sent here.
        ClearMail()
        ' Only the body and subject are passed. The server and both addresses checked below come
        ' from the configured settings.
        MemberImport.SendErrMail("Could not load Record No 3", "Error Report - Ortho File Loading")
        Dim xMail As String = Assert.Single(Mails())
        Assert.Contains("Subject: Error Report - Ortho File Loading", xMail)
        Assert.Contains("importerrors@claims.example", xMail)
        Assert.Contains("fileloaderror@claims.example", xMail)
        Assert.Contains("Could not load Record No 3", xMail)
    End Sub

    <Fact>
    Public Sub SendAuthMail_SendsBodyRecipientsAndAttachment()
        ClearMail()
        Dim xAttachment As String = Path.Combine(NewFolder("attach"), "report.txt")
        File.WriteAllText(xAttachment, "attached report")
        ' The body is taken from TestEmailVariable.xBody, not from a parameter of SendAuthMail.
        TestEmailVariable.xBody = "Body of the report"
        Mailer.SendAuthMail("127.0.0.1", "user", "secret", "to@claims.example", "from@claims.example", "cc@claims.example", "bcc@claims.example", "Import Report", xAttachment)
        Dim xMail As String = Assert.Single(Mails())
        Assert.Contains("Subject: Import Report", xMail)
        Assert.Contains("Body of the report", xMail)
        Assert.Contains("report.txt", xMail)
        ' The attachment is carried base64-encoded, so its encoded content shows up in the raw
        ' mail.
        Assert.Contains(Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("attached report")), xMail)
        For Each xAddress In {"to@", "cc@", "bcc@"}
            ' The to, cc and bcc addresses all appear on the second line of the captured mail
            ' text.
            Assert.Contains(xAddress & "claims.example>", xMail.Split(ControlChars.Lf)(1))
        Next
    End Sub
End Class
