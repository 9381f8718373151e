' Mailer.SendMail against the SmtpServer package, started in this process on 127.0.0.1.
Public Class Store
    Inherits MessageStore
    ''' <summary>
    ''' Each saved message is appended as UTF-8 text, and the one Store is shared by every test, so
    ''' tests read Last or compare counts rather than fixed indexes.
    ''' </summary>
    Public ReadOnly Messages As New List(Of String)

    Public Overrides Function SaveAsync(context As ISessionContext, transaction As IMessageTransaction, buffer As ReadOnlySequence(Of Byte), cancellationToken As CancellationToken) As Task(Of SmtpResponse)
        Messages.Add(Text.Encoding.UTF8.GetString(buffer.ToArray()))
        Return Task.FromResult(SmtpResponse.Ok)
    End Function
End Class

Public Class Users
    Implements IUserAuthenticator

    Public Function AuthenticateAsync(context As ISessionContext, user As String, password As String, cancellationToken As CancellationToken) As Task(Of Boolean) Implements IUserAuthenticator.AuthenticateAsync
        ' Only user "ann" with "secret" passes; any other pair fails, and the auth test then
        ' expects a 535 reply.
        Return Task.FromResult(user = "ann" AndAlso password = "secret")
    End Function
End Class

Public Class MailerTests
    Private Shared ReadOnly Store As New Store
    ''' <summary>
    ''' Shared initializers run in declaration order, so Store already exists when StartServer adds
    ''' it to the services.
    ''' </summary>
    Private Shared ReadOnly Port As Integer = StartServer()

    Private Shared Function FreePort() As Integer
        ' Port 0 lets the system pick an unused port, which is read back and released; the failure
        ' test also uses this to get a port nobody listens on.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    Private Shared Function StartServer() As Integer
        Dim serverPort = FreePort()
        Dim options = New SmtpServerOptionsBuilder().ServerName("localhost").Endpoint(
            Sub(b) b.Endpoint(New IPEndPoint(IPAddress.Loopback, serverPort)).AllowUnsecureAuthentication(True)).Build()
        Dim services As New ServiceProvider
        services.Add(Store)
        services.Add(New Users)
        ' StartAsync is not awaited, so StartServer returns the port while the server keeps
        ' listening in the background.
        Dim running = New SmtpServer.SmtpServer(options, services).StartAsync(CancellationToken.None)
        Return serverPort
    End Function

    Private Shared Function Send(m As Mailer, from As String, subject As String, message As String, format As Mailer.MailFormat, Optional name As String = "", Optional password As String = "") As Boolean
        ' Every test mails the same recipient through the local server.
        Return m.SendMail(from, "<bob@example.org>", subject, message, format, name, password, "127.0.0.1", Port)
    End Function

    <Fact>
    Public Sub SendsPlainTextAndKeepsHeadersWhole()
        Dim m As New Mailer
        ' A line holding only "." would end the SMTP data early unless escaped; EndsWith below
        ' requires the whole body to arrive unchanged.
        Dim body = "line one" & vbCrLf & "." & vbCrLf & ".line two"
        ' The subject hides a CRLF plus "Bcc: x"; the expected "Subject: ABcc: x" shows the break
        ' removed, so no extra header appears.
        Assert.True(Send(m, "ann@example.org", "A" & vbCrLf & "Bcc: x", body, Mailer.MailFormat.Text), m.Err?.Message)
        Dim mail = Store.Messages.Last
        Assert.Contains("From: ann@example.org" & vbCrLf & "To: <bob@example.org>" & vbCrLf & "Subject: ABcc: x" & vbCrLf, mail)
        Assert.EndsWith(vbCrLf & vbCrLf & body, mail)
    End Sub

    <Fact>
    Public Sub SendsHtmlWithAccentsAsEntities()
        Dim m As New Mailer
        Assert.True(Send(m, "<ann@example.org>", "Hi", "<b>canción ñ</b>", Mailer.MailFormat.Html), m.Err?.Message)
        Assert.Contains("Content-Type: text/html; charset=""utf-8""", Store.Messages.Last)
        ' The accented letters must arrive as named entities, e.g. ó as &oacute;.
        Assert.Contains("<b>canci&oacute;n &ntilde;</b>", Store.Messages.Last)
    End Sub

    <Fact>
    Public Sub AuthLoginSendsOnlyWithTheRightPassword()
        Dim m As New Mailer
        Assert.True(Send(m, "<ann@example.org>", "Auth", "ok", Mailer.MailFormat.Text, "ann", "secret"), m.Err?.Message)
        Assert.Contains("Subject: Auth", Store.Messages.Last)
        Dim count = Store.Messages.Count
        ' With the wrong password the send fails, Err carries 535, and an unchanged count proves
        ' nothing was stored.
        Assert.False(Send(m, "<ann@example.org>", "Auth", "no", Mailer.MailFormat.Text, "ann", "wrong"))
        Assert.Contains("535", m.Err.Message)
        Assert.Equal(count, Store.Messages.Count)
    End Sub

    <Fact>
    Public Sub ReportsWhyASendFails()
        Dim m As New Mailer
        ' Nothing listens on a freshly freed port, so the connection is refused.
        Assert.False(m.SendMail("<ann@example.org>", "<bob@example.org>", "s", "b", Mailer.MailFormat.Text, "", "", "127.0.0.1", FreePort()))
        Assert.Contains("refused", m.Err.Message)
        ' The sender lacks its closing ">", so the server rejects it and Err starts with
        ' "Invalid:", a newline and a 5xx code.
        Assert.False(Send(m, "<ann@example.org", "s", "b", Mailer.MailFormat.Text))
        Assert.StartsWith("Invalid:" & vbLf & "5", m.Err.Message)
    End Sub

    <Fact>
    Public Sub HandsTheSendTimeoutToEachSend()
        Dim m As New Mailer With {.SendTimeout = 5000}
        Assert.True(Send(m, "<ann@example.org>", "Timeout", "t", Mailer.MailFormat.Text), m.Err?.Message)
        ' The property keeps its value after a send.
        Assert.Equal(5000, m.SendTimeout)
        m.SendTimeout = -2 ' the socket refuses it, so the send fails only if the value reached the connection
        Assert.False(Send(m, "<ann@example.org>", "Timeout", "t", Mailer.MailFormat.Text))
    End Sub
End Class
