Imports Xunit

''' <summary>
''' Job 1: mail notices.
''' </summary>
Public Class MailTests
    Implements IDisposable

    ''' <summary>
    ''' The SMTP file that WriteSmtpFile writes; Dispose deletes it after each test.
    ''' </summary>
    Private ReadOnly sSmtpFile As String = IO.Path.Combine(Application.StartupPath, "SMTP")

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.File.Delete(sSmtpFile)
    End Sub

    <Fact>
    Public Sub NoticeIsSentToEveryValidAddress()
        ' The recipient list holds one invalid entry and ends with a separator; only the two valid
        ' addresses should receive the mail.
        WriteSmtpFile("a@clinic.test;not an address;b@clinic.test;")
        Dim mail As New DLL_Setting.clsMail
        Assert.True(mail.getSMTPConfig())
        Assert.Equal(2525, mail.Port)
        mail.EmailBody = "Daily report"
        Dim bSent As Boolean
        Dim mails = MailsDuring(Sub() bSent = mail.sendMail("Backup done"))
        Assert.True(bSent)
        Dim sMail As String = Assert.Single(mails)
        ' The test server writes the recipients as the first line; both valid addresses appear in
        ' one message.
        Assert.StartsWith("X-Rcpt-To: a@clinic.test,b@clinic.test" & vbCrLf, sMail)
        Assert.Contains("Subject: Clinic notice " & Now.ToString("yyyy-MM-dd"), sMail)
        ' The body is EmailBody, then the message text, then the closing line, joined by CRLF.
        Assert.Contains("Daily report" & vbCrLf & "Backup done" & vbCrLf & "MITATRO", sMail)
    End Sub

    <Fact>
    Public Sub ConfigIsRefusedWithoutTheFileOrWithABlankValue()
        ' A missing file, and a file whose subject is blank, each make getSMTPConfig return False.
        IO.File.Delete(sSmtpFile)
        Assert.False(New DLL_Setting.clsMail().getSMTPConfig())
        WriteSmtpFile(psSubject:="")
        Assert.False(New DLL_Setting.clsMail().getSMTPConfig())
    End Sub

    <Fact>
    Public Sub NoValidAddressSendsNothing()
        WriteSmtpFile("nobody")
        Dim mail As New DLL_Setting.clsMail
        mail.getSMTPConfig()
        Dim bSent As Boolean = True
        ' With no valid recipient, no mail reaches the server and sendMail returns False.
        Assert.Empty(MailsDuring(Sub() bSent = mail.sendMail("x")))
        Assert.False(bSent)
    End Sub
End Class
