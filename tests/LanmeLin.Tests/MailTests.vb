''' <summary>Mail through the server and the processing mode saved in SMTPSetting.xml.</summary>
Public Class MailTests
    Inherits MailedTest

    <Fact>
    Public Sub MessageGoesToTheSavedServerAndPort()
        ' Both address arguments become envelope recipients, and the sender comes from the
        ' SMTPFrom value that MailedTest wrote to SMTPSetting.xml.
        SendMessage("", "a@example.com", "c@example.com", "", "Monthly sales", "See attached", "", False)
        Dim message = Smtp.Messages.Single
        Assert.Contains("RCPT TO:<a@example.com>", message)
        Assert.Contains("RCPT TO:<c@example.com>", message)
        Assert.Contains("Subject: Monthly sales", message)
        Assert.Contains("engine@example.com", message)
    End Sub

    <Fact>
    Public Sub ProcessingModesRedirectCopyOrHoldTheMail()
        ' With a ShadowCopy address each send makes two messages: the original first, then a copy
        ' to the shadow address whose subject names the original recipient.
        WriteSmtpSettings(Smtp.Port, "<ShadowCopy>shadow@example.com</ShadowCopy>")
        SendMessage("", "a@example.com", "", "", "Copied", "Body", "", False)
        Assert.Equal(2, Smtp.Messages.Count)
        Assert.Contains("RCPT TO:<shadow@example.com>", Smtp.Messages(1))
        Assert.Contains("Subject: Copied (Sent to a@example.com)", Smtp.Messages(1))

        Smtp.Messages.Clear()
        ' "Use Test Address" sends a single message to the test address only, with no shadow copy
        ' even though one is set, and no given address appears anywhere in it.
        WriteSmtpSettings(Smtp.Port, "<TestAddress>test@example.com</TestAddress><ShadowCopy>shadow@example.com</ShadowCopy>", "Use Test Address")
        SendMessage("", "a@example.com", "c@example.com", "b@example.com", "Redirected", "Body", "", False)
        Dim message = Smtp.Messages.Single
        Assert.Contains("RCPT TO:<test@example.com>", message)
        Assert.DoesNotContain("a@example.com", message)
        Assert.DoesNotContain("c@example.com", message)

        Smtp.Messages.Clear()
        ' "Suspended" holds the mail, so nothing reaches the listener.
        WriteSmtpSettings(Smtp.Port, "", "Suspended")
        SendMessage("", "a@example.com", "", "", "Held", "Body", "", False)
        Assert.Empty(Smtp.Messages)
    End Sub

    <Fact>
    Public Sub ShadowCopyTakesEachWildcardFileAndAsksForSslToo()
        WriteFile("north.txt", "North")
        WriteSmtpSettings(Smtp.Port, "<ShadowCopy>shadow@example.com</ShadowCopy>")
        ' A wildcard attachment path attaches each matching file, checked here on the shadow copy
        ' at index 1.
        SendMessage("", "a@example.com", "", "", "Files", "Body", Folder & "*.txt", False)
        Assert.Equal(2, Smtp.Messages.Count)
        Assert.Contains("filename=north.txt", Smtp.Messages(1))

        Smtp.Messages.Clear()
        ' With SSL on, the client asks for STARTTLS and the listener refuses it, so the send
        ' throws; the only entries recorded are two STARTTLS requests and no message data.
        WriteSmtpSettings(Smtp.Port, "<ShadowCopy>shadow@example.com</ShadowCopy><SSL>True</SSL>")
        Assert.ThrowsAny(Of Exception)(Sub() SendMessage("", "a@example.com", "", "", "Secure", "Body", "", False))
        Assert.Equal({"STARTTLS", "STARTTLS"}, Smtp.Messages)
    End Sub

    <Fact>
    Public Sub AddressCheckRefusesMalformedAddresses()
        ' With True an empty address passes; with False it is malformed, as is each form listed: a
        ' space, a missing @ or dot, doubled dots or @, a dot beside the @ or at either end, a
        ' trailing @ and a "!".
        Assert.False(InvalidEmail("ann.lee@example.com", False))
        Assert.False(InvalidEmail("", True))
        For Each bad In {"", "ann lee@example.com", "annexample.com", "ann@examplecom", "ann..lee@example.com", "ann@@example.com",
                         "ann.@example.com", "ann@.example.com", ".ann@example.com", "@example.com", "ann@example.com.", "ann@example.com@", "ann!@example.com"}
            ' The address is passed as the assertion message so a failure names it.
            Assert.True(InvalidEmail(bad, False), bad)
        Next
    End Sub
End Class
