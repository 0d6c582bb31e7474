' Stand-ins for what ClickToSend reaches but can't have here (see README), started by stubs/run:
'   Stubs serve PFX: the mail server smtp.gmail.com (SMTP on 127.0.0.1:587: STARTTLS with the
'     certificate PFX, AUTH LOGIN as a sign-in stand-in that takes any password but an empty one
'     and notes the account), writing each message to a file in $MAILBOX; and the connection check
'     www.google.com (HTTP on port 80, 200 to any GET).
'   Stubs ini: the calling program's part: writes logger.ini from ten plain lines on standard input.
Module Stubs
    Sub Main(ByVal args() As String)
        If args(0) = "ini" Then
            Dim Lines(9) As String
            For i = 0 To 9
                Lines(i) = Scramble(Console.ReadLine())
            Next
            File.WriteAllLines("logger.ini", Lines)
            Return
        End If
        Dim Cert As New Security.Cryptography.X509Certificates.X509Certificate2(args(1), "")
        Dim Smtp As New Sockets.TcpListener(IPAddress.Loopback, 587)
        Smtp.Start()
        Dim Web As New HttpListener
        Web.Prefixes.Add("http://+:80/")
        Web.Start()
        Dim WebThread As New Threading.Thread(
            Sub()
                Do
                    Dim Context = Web.GetContext()
                    Context.Response.StatusCode = 200
                    Context.Response.Close()
                Loop
            End Sub)
        WebThread.IsBackground = True
        WebThread.Start()
        Do
            Using Client = Smtp.AcceptTcpClient()
                Try
                    Session(Client.GetStream(), Cert)
                Catch ex As Exception
                    Console.Error.WriteLine("smtp stand-in: " & ex.Message)
                End Try
            End Using
        Loop
    End Sub

    ' the file format of logger.ini: each character xor-ed with a mask from its place
    Function Scramble(ByVal Text As String) As String
        Dim Chars() As Char = Text.ToCharArray
        For i = 0 To Chars.Length - 1
            Chars(i) = Chr(Asc(Chars(i)) Xor (((i + 1) * 13) And 15))
        Next
        Return New String(Chars)
    End Function

    Private MessageCount As Integer

    Sub Session(ByVal Plain As Stream, ByVal Cert As Security.Cryptography.X509Certificates.X509Certificate2)
        Dim Conn As Stream = Plain
        Dim Reader As New StreamReader(Conn)
        Dim Writer As New StreamWriter(Conn) With {.NewLine = vbCrLf, .AutoFlush = True}
        Dim Login As String = Nothing, Sender As String = Nothing
        Dim Recipients As New List(Of String)
        Writer.WriteLine("220 smtp.gmail.com ESMTP stand-in")
        Do
            Dim Line = Reader.ReadLine()
            If Line Is Nothing Then Return
            Dim Command = Line.ToUpperInvariant()
            If Command.StartsWith("EHLO") Then
                ' This reply is the same after STARTTLS, so the upgraded session still hears
                ' STARTTLS offered; a standard SMTP server stops advertising it once TLS is up,
                ' while a second STARTTLS here falls through to 502.
                Writer.WriteLine("250-smtp.gmail.com" & vbCrLf & "250-STARTTLS" & vbCrLf & "250 AUTH LOGIN")
            ElseIf Command = "STARTTLS" AndAlso Conn Is Plain Then
                Writer.WriteLine("220 Ready to start TLS")
                Dim Tls As New Security.SslStream(Plain)
                Tls.AuthenticateAsServer(Cert)
                Conn = Tls
                Reader = New StreamReader(Conn)
                Writer = New StreamWriter(Conn) With {.NewLine = vbCrLf, .AutoFlush = True}
            ElseIf Command = "AUTH LOGIN" Then
                If Conn Is Plain Then
                    Writer.WriteLine("530 Must issue a STARTTLS command first")
                    Continue Do
                End If
                Writer.WriteLine("334 VXNlcm5hbWU6")
                Dim Account = Text.Encoding.UTF8.GetString(Convert.FromBase64String(Reader.ReadLine()))
                Writer.WriteLine("334 UGFzc3dvcmQ6")
                If Reader.ReadLine() = "" Then
                    Writer.WriteLine("535 Username and Password not accepted")
                    Continue Do
                End If
                Login = Account
                Writer.WriteLine("235 Accepted")
            ElseIf Command.StartsWith("MAIL FROM:") Then
                If Login Is Nothing Then
                    Writer.WriteLine("530 Authentication Required")
                    Continue Do
                End If
                Sender = Line.Substring(10).Trim()
                Recipients.Clear()
                Writer.WriteLine("250 OK")
            ElseIf Command.StartsWith("RCPT TO:") AndAlso Sender IsNot Nothing Then
                Recipients.Add(Line.Substring(8).Trim())
                Writer.WriteLine("250 OK")
            ElseIf Command = "DATA" AndAlso Recipients.Count > 0 Then
                Writer.WriteLine("354 Go ahead")
                Dim Mail As New Text.StringBuilder("Login: " & Login & vbCrLf & "Mail-From: " & Sender & vbCrLf)
                For Each Recipient In Recipients
                    Mail.Append("Rcpt-To: " & Recipient & vbCrLf)
                Next
                Mail.Append(vbCrLf)
                Line = Reader.ReadLine()
                While Line <> "."
                    If Line.StartsWith(".") Then Line = Line.Substring(1)
                    Mail.Append(Line & vbCrLf)
                    Line = Reader.ReadLine()
                End While
                MessageCount += 1
                File.WriteAllText(Path.Combine(Environ("MAILBOX"), MessageCount & ".eml"), Mail.ToString())
                Sender = Nothing
                Writer.WriteLine("250 OK message accepted")
            ElseIf Command = "QUIT" Then
                Writer.WriteLine("221 Bye")
                Return
            Else
                ' HELO, NOOP and RSET also land here and get 502, whereas a standard SMTP server
                ' must accept all three.
                Writer.WriteLine("502 Command not recognised")
            End If
        Loop
    End Sub
End Module
