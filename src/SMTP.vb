Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' Sends one plain-text or HTML email by holding a raw SMTP conversation over TCP. SendMail runs a
''' fixed sequence and creates a fresh SmtpServer for each call: connect and check the 220 greeting,
''' send HELO, optionally run AUTH LOGIN, send MAIL FROM, RCPT TO and DATA with the headers and
''' body, then close. SmtpServer owns the socket, the reader and the two writers, and reports each
''' failure as a False result plus its Err property. Mailer's private helpers turn those results
''' into exceptions, catch them at each stage and copy the failure into Mailer's own Err. The
''' timeout set on Mailer is passed to SmtpServer only before connecting.
''' </summary>
Public Class Mailer
#Region "Declarations"
    Public Enum MailFormat
        Html = 0
        Text = 1
    End Enum
    ''' <summary>
    ''' Holds the last failure and is never cleared on success, so Err only means something after
    ''' SendMail has returned False.
    ''' </summary>
    Private _err As Exception
    Private Smtp As SmtpServer
    Private _SendTimeout As Integer
#End Region

#Region "Public Methods"
    Public Function SendMail(ByVal from As String, _
    ByVal _to As String, _
    ByVal subject As String, _
    ByVal message As String, _
    ByVal format As MailFormat, _
    ByVal AUTH_Name As String, _
    ByVal AUTH_Password As String, _
    ByVal serverName As String, _
    ByVal port As Integer) As Boolean


        Smtp = New SmtpServer
        ' Zero leaves SmtpServer's default of 15000 ms in place.
        If _SendTimeout <> 0 Then Smtp.SMTPSendTimeout = _SendTimeout
        If Not Connect(serverName, port) Then
            Return False
        End If
        ' Len of Nothing is 0, so login is skipped only when both values are empty or Nothing. One
        ' non-empty value is enough to attempt AUTH LOGIN.
        If Len(AUTH_Name) + Len(AUTH_Password) <> 0 Then
            If Not AuthLogin(AUTH_Name, AUTH_Password) Then
                Smtp.DisConnect()
                Return False
            End If
        End If

        If Not SendMessage(from, _to, subject, message, format) Then
            Smtp.DisConnect()
            Return False
        End If
        ' A failure while closing still makes SendMail return False, even though the server has
        ' already accepted the message with 250.
        If Not Disconnect() Then
            Return False
        End If
        Return True
    End Function
#End Region

#Region "Private Method"
    ''' <summary>
    ''' Succeeds only after both the 220 greeting and a 250 reply to HELO. On any failure it closes
    ''' the socket itself, so SendMail can simply return.
    ''' </summary>
    Private Function Connect(ByVal server As String, ByVal port As Integer) As Boolean
        If Smtp.Connect(server, port) Then
            Try
                If Not Smtp.ResponseOK("220") Then
                    Throw New Exception("Error trying to connect to server " & server)
                End If
                'Identify ourselves
                SendCommand("helo " & System.Net.Dns.GetHostName(), "250")
                Return True
            Catch ex As Exception
                _err = ex
                Smtp.DisConnect()
                Return False
            End Try
        Else
            _err = Smtp.Err
            Return False
        End If
    End Function
    Private Function Disconnect() As Boolean
        If Smtp.DisConnect Then
            Return True
        Else
            _err = Smtp.Err
            Return False
        End If
    End Function
    ''' <summary>
    ''' Each SendCommand throws on a mismatch, so the first failed step ends the login. The two 334
    ''' replies must match the whole expected text, not just the code.
    ''' </summary>
    Private Function AuthLogin(ByVal usrName As String, ByVal password As String) As Boolean
        Try
            SendCommand("auth login", "334 VXNlcm5hbWU6")
            SendCommand(ToBase64(usrName), "334 UGFzc3dvcmQ6")
            SendCommand(ToBase64(password), "235")
            Return True
        Catch ex As Exception
            _err = ex
            Return False
        End Try
    End Function
    ''' <summary>
    ''' ASCIIEncoding turns non-ASCII characters into '?', so such credentials are sent altered.
    ''' </summary>
    Private Function ToBase64(ByVal data As String) As String
        Dim enc As New System.Text.ASCIIEncoding
        Return Convert.ToBase64String(enc.GetBytes(data))
    End Function

    Private Function SendMessage( _
    ByVal from As String, _
    ByVal _to As String, _
    ByVal subject As String, _
    ByVal message As String, _
    ByVal format As MailFormat _
    ) As Boolean
        Try
            ' StripNewLines keeps a CR or LF inside an address from starting an extra SMTP command
            ' line.
            SendCommand("MAIL FROM: " & AngleBrackets(StripNewLines(from)), "250")
            SendCommand("RCPT TO: " & AngleBrackets(StripNewLines(_to)), "250")
            SendCommand("DATA", "354")

            SendData("From: " & StripNewLines(from) & vbCrLf)
            SendData("To: " & StripNewLines(_to) & vbCrLf)
            SendData("Subject: " & StripNewLines(subject) & vbCrLf)
            ' Without this header the body goes out with no Content-Type line.
            If format = MailFormat.Html Then
                SendData("Content-Type: text/html; charset=""utf-8"" " & vbCrLf)
            End If
            SendData(vbCrLf)
            ' Dot-stuffing. Prefixing vbLf lets the first line match too: ".x" becomes vbLf &
            ' ".x", then vbLf & "..x", then "..x" after Substring(1). This stops a body line of a
            ' lone dot from ending DATA early.
            message = (vbLf & message).Replace(vbLf & ".", vbLf & "..").Substring(1)
            If format = MailFormat.Html Then
                SendData(HTMLEncode(message) & vbCrLf)
            Else
                SendData(message & vbCrLf)
            End If
            ' A lone dot line ends DATA, and 250 means the server accepted the message.
            SendCommand(".", "250")
            Return True
        Catch ex As Exception
            _err = ex
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Turns SmtpServer's Boolean and Err into an exception, so a Try-wrapped sequence stops at its
    ''' first failed step. OK_Response is matched as a prefix of the reply line.
    ''' </summary>
    Private Sub SendCommand(ByVal command As String, ByVal OK_Response As String)
        If Not Smtp.SendCommand(command) Then
            Throw Smtp.Err
        End If
        If Not Smtp.ResponseOK(OK_Response) Then
            Throw Smtp.Err
        End If
    End Sub
    ''' <summary>
    ''' Writes without reading any reply, because the server answers only after the closing dot.
    ''' </summary>
    Private Sub SendData(ByVal data As String)
        If Not Smtp.SendData(data) Then
            Throw Smtp.Err
        End If
    End Sub
#End Region

#Region "Public Properties"
    Public ReadOnly Property Err() As Exception
        Get
            Return _err
        End Get
    End Property
    ''' <summary>
    ''' Value is in milliseconds and is read only when SendMail starts.
    ''' </summary>
    Public Property SendTimeout() As Integer
        Get
            Return _SendTimeout
        End Get
        Set(ByVal Value As Integer)
            _SendTimeout = Value
        End Set
    End Property
#End Region

#Region "Utility Methods"
    ''' <summary>
    ''' Only these six lowercase characters become entities. All other text, including markup,
    ''' passes through unchanged.
    ''' </summary>
    Private Function HTMLEncode(ByVal data As String) As String
        Dim str As StringBuilder = New StringBuilder(data)
        str.Replace("á", "&aacute;")
        str.Replace("é", "&eacute;")
        str.Replace("í", "&iacute;")
        str.Replace("ó", "&oacute;")
        str.Replace("ú", "&uacute;")
        str.Replace("ñ", "&ntilde;")
        Return str.ToString()
    End Function
    Private Function StripNewLines(ByVal data As String) As String
        If data Is Nothing Then
            Return data
        End If
        ' For example, "a@b" & vbCrLf & "RCPT" becomes "a@bRCPT".
        Return data.Replace(vbCr, "").Replace(vbLf, "")
    End Function
    ''' <summary>
    ''' Leaves an address that already starts with "&lt;" as it is. For example, "a@b" becomes
    ''' "&lt;a@b&gt;".
    ''' </summary>
    Private Function AngleBrackets(ByVal address As String) As String
        If address Is Nothing OrElse address.StartsWith("<") Then
            Return address
        End If
        Return "<" & address & ">"
    End Function
#End Region
End Class

''' <summary>
''' Wraps one TCP connection to the server and reports failures through Boolean results plus Err
''' instead of throwing.
''' </summary>
Friend Class SmtpServer

#Region "Variables"
    Private _err As Exception
    Private TheClient As TcpClient
    Private TheStream As NetworkStream
    Private TheReader As System.IO.StreamReader
    Private TheWriter As System.IO.StreamWriter
    Private DataWriter As System.IO.StreamWriter

    Private _SendTimeout As Integer
#End Region

#Region "New"
    Public Sub New()
        TheClient = New TcpClient
        _SendTimeout = 15000
    End Sub
#End Region

#Region "Internals"
    ''' <summary>
    ''' The same value sets both the send and receive timeouts. TheWriter ends commands with CRLF,
    ''' while DataWriter writes text exactly as given. Both flush on every write, so each command
    ''' goes out at once.
    ''' </summary>
    Public Function Connect(ByVal ServerName As String, ByVal Port As Integer) As Boolean
        Try
            TheClient.SendTimeout = _SendTimeout
            TheClient.ReceiveTimeout = _SendTimeout
            TheClient.Connect(ServerName, Port)
            TheStream = TheClient.GetStream()
            TheReader = New System.IO.StreamReader(TheStream)
            TheWriter = New System.IO.StreamWriter(TheStream)
            DataWriter = New System.IO.StreamWriter(TheStream)
            TheWriter.AutoFlush = True
            TheWriter.NewLine = vbCrLf
            DataWriter.AutoFlush = True
            Return True
        Catch ex As Exception
            ' Only an exception with exactly this message gets the friendlier wrapper. Any other
            ' is rebuilt from its message alone, without the inner exception.
            If ex.Message = "No such host is known" Then
                _err = New Exception("Could not find SMTP Server, please check this setting and try again", ex)
            Else
                _err = New Exception(ex.Message)
            End If
            Return False
        End Try
    End Function
    Public Function SendCommand(ByVal cmd As String) As Boolean
        Try
            TheWriter.WriteLine(cmd)
            Return True
        Catch ex As Exception
            _err = New Exception("Send data error", ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reads a single reply line. While ReadLine returns Nothing it retries, sleeping 0, 25, 50 and
    ''' 75 ms, and it throws once the counter reaches 4. The match is a prefix test, so "250-..."
    ''' also satisfies "250".
    ''' </summary>
    Public Function ResponseOK(ByVal resp As String) As Boolean
        Try
            Dim Response As String = Nothing
            Dim x As Integer = 0
            While Response Is Nothing
                Thread.Sleep(25 * x)
                Response = TheReader.ReadLine()
                If x = 4 Then
                    Throw New Exception("Timeout reached waiting server response.")
                End If
                x += 1
            End While

            If Not Response.StartsWith(resp) Then
                Throw New Exception("Invalid:" & vbLf & Response)
            End If
            Return True
        Catch ex As Exception
            ' Keeps the inner exception's text as the message, so Mailer.Err shows the server
            ' reply or timeout text directly.
            _err = New Exception(ex.Message, ex)
            Return False
        End Try
    End Function
    Public Function SendData(ByVal data As String) As Boolean
        Try
            DataWriter.Write(data)
            Return True
        Catch ex As Exception
            _err = New Exception("Send data error", ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Closes the reader, the writers, the stream and then the client. Any exception is reported as
    ''' "Disconnect Error" instead of being thrown.
    ''' </summary>
    Public Function DisConnect() As Boolean
        Try
            TheReader.Close()
            TheReader = Nothing
            TheWriter.Close()
            TheWriter = Nothing
            DataWriter.Close()
            DataWriter = Nothing
            TheStream.Close()
            TheStream = Nothing
            TheClient.Close()
            Return True
        Catch ex As Exception
            _err = New Exception("Disconnect Error", ex)
            Return False
        End Try
    End Function
    Public ReadOnly Property Err() As Exception
        Get
            Return _err
        End Get
    End Property
    ''' <summary>
    ''' Milliseconds, and it takes effect only if set before Connect.
    ''' </summary>
    Friend Property SMTPSendTimeout() As Integer
        Get
            Return _SendTimeout
        End Get
        Set(ByVal Value As Integer)
            _SendTimeout = Value
        End Set
    End Property
#End Region

End Class
