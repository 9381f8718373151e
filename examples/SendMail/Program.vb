' Sends one mail: server port from to subject message [text|html [name password]]
Module Program
    Function Main(args As String()) As Integer
        If args.Length < 6 Then
            Console.WriteLine("usage: SendMail server port from to subject message [text|html [name password]]")
            Return 2
        End If
        ' Only the exact lowercase "html" picks Html; any other sixth argument, including "HTML",
        ' or none at all gives Text.
        Dim format = If(args.Length > 6 AndAlso args(6) = "html", Mailer.MailFormat.Html, Mailer.MailFormat.Text)
        ' Name and password are used only when both are given: with eight arguments the lone name
        ' is dropped and both stay empty.
        Dim name = If(args.Length > 8, args(7), "")
        Dim password = If(args.Length > 8, args(8), "")
        Dim m As New Mailer With {.SendTimeout = 10000}
        ' CInt throws on a non-numeric port instead of returning 1.
        If m.SendMail(args(2), args(3), args(4), args(5), format, name, password, args(0), CInt(args(1))) Then
            Console.WriteLine("sent")
            Return 0
        End If
        Console.WriteLine("not sent: " & m.Err.Message)
        Return 1
    End Function
End Module
