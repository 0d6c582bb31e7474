Imports System.Net.Mail

Friend Class form1
    ''' <summary>
    ''' These public fields are filled in this order from the ten lines of logger.ini by
    ''' Timer1_Tick. SendTheMail then reads them to build both messages.
    ''' </summary>
    Public Skin As String
    Public EMailAcc As String
    Public EMailPW As String
    Public NumberOfReports As String
    Public OpName As String
    Public OpEmail As String
    Public ThisProduction As String
    Public Description As String
    Public EngineVersion As String
    Public ZipToGoOut As String
    ''' <summary>
    ''' Both messages go out from this sender through this SMTP host on port 587, with SSL enabled
    ''' and EMailAcc and EMailPW as the login.
    ''' </summary>
    Const SendersEmail As String = "systemlogsender@logs.example"
    Const SendersDisplayName As String = "System Log"
    Const SendToAddr As String = "systemlog@logs.example"
    Const SMTPHost As String = "smtp.gmail.com"
    Const SMTPPort As Integer = 587
    ' super scrambler
    Function scrstr(ByVal strInput As String) As String
        ' Each character code is XORed with ((i + 1) * 13) And 15, so only the low four bits
        ' change; for positions 0, 1 and 2 the masks are 13, 10 and 7. Applying the function twice
        ' returns the original string, and a Nothing input throws here.
        Dim CharArray() As Char = strInput.ToCharArray
        Dim i As Integer
        For i = 0 To CharArray.Length - 1
            CharArray(i) = Chr(Asc(CharArray(i)) Xor (((i + 1) * 13) And 15))
        Next
        Return New String(CharArray)
    End Function
    ''' <summary>
    ''' Runs one SmtpClient.Send on a background thread and exposes Busy and Status so the UI thread
    ''' can poll instead of blocking. Each instance is used for a single message.
    ''' </summary>
    Public Class MessageSender
        Private Status As String = "Idle"
        Private sm As SmtpClient
        Private msg As System.Net.Mail.MailMessage
        Private Busy As Boolean
        Public Function GetStatus() As String
            Return Status
        End Function
        Public Function IsBusy() As Boolean
            Return Busy
        End Function
        Public Sub SendMessage(ByRef msMsg As System.Net.Mail.MailMessage, ByVal client As SmtpClient)
            ' Busy is raised before the thread starts, so a caller polling IsBusy straight after
            ' this call never sees False before the send has begun.
            Busy = True
            sm = client
            msg = msMsg
            Dim thr As New System.Threading.Thread(AddressOf _sndMessage)
            thr.Start()
        End Sub
        ''' <summary>
        ''' On success Status returns to "Idle"; on failure it holds the exception message, which is
        ''' how SendTheMail tells the two outcomes apart. Busy is cleared in both branches, which
        ''' ends the caller's wait loop.
        ''' </summary>
        Public Sub _sndMessage()
            Status = "Sending"
            Try
                sm.Send(msg)
                Status = "Idle"
                Busy = False
            Catch ex As Exception
                Status = ex.Message
                Busy = False
            End Try
        End Sub
    End Class
    ''' <summary>
    ''' Requests a fixed web page and returns True only if a response arrives; any exception,
    ''' including one raised for an HTTP error status, gives False.
    ''' </summary>
    Private Function IsConnectionAvailable() As Boolean
        Dim objUri As New System.Uri("http://www.google.com/")
        Dim objWebReq As System.Net.WebRequest
        objWebReq = System.Net.WebRequest.Create(objUri)
        Dim objResp As System.Net.WebResponse
        Try
            objResp = objWebReq.GetResponse
            objResp.Close()
            objWebReq = Nothing
            Return True
        Catch ex As Exception
            objWebReq = Nothing
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sends the report with the zip attached, then, only if that worked, an acknowledgement to the
    ''' operator. Returns True only when both sends end with Status "Idle"; otherwise it shows a
    ''' message naming the zip to send by hand.
    ''' </summary>
    Private Function SendTheMail() As Boolean
        Dim Sent As Boolean = False
        Dim ProgressTicks As Integer = 0
        ' Send the log report 
        Me.Cursor = Cursors.WaitCursor
        Try
            Dim SMTPSrv As New SmtpClient(SMTPHost, SMTPPort)
            With SMTPSrv
                .EnableSsl = True
                .Credentials = New System.Net.NetworkCredential(EMailAcc, EMailPW)
            End With

            Dim sendFrom As New MailAddress(SendersEmail, SendersDisplayName)
            Dim sendTo As New MailAddress(SendToAddr)

            Dim msgMessage As New System.Net.Mail.MailMessage(sendFrom, sendTo)
            msgMessage.Subject = "Report " & NumberOfReports & " from " & OpName & " on " & ThisProduction & " using v." & EngineVersion
            My.Settings.Save()
            msgMessage.Body = OpEmail & vbCrLf & Description
            ' ZipToGoOut is a file path, and Timer1_Tick has already checked that the file exists.
            msgMessage.Attachments.Add(New Attachment(ZipToGoOut))

            Dim tSender As New MessageSender
            tSender.SendMessage(msgMessage, SMTPSrv)
            StatusLabel.Visible = True
            ProgressBar1.Visible = True
            ' Polls the sender about every millisecond and pumps the message loop, so the form
            ' keeps repainting while the send runs on its own thread.
            While tSender.IsBusy
                StatusLabel.Text = tSender.GetStatus()
                ' Division binds tighter than Mod, so the bar shows (ticks / 100) Mod 100: 12345
                ' ticks gives 123.45 Mod 100 = 23.45, drawn as 23, and the bar wraps every 10000
                ' ticks. ProgressTicks is not reset, so the second send continues from the first
                ' one's count.
                ProgressTicks += 1 : ProgressBar1.Value = CInt(ProgressTicks / 100 Mod 100)
                Application.DoEvents()
                Threading.Thread.Sleep(1)
            End While
            msgMessage.Dispose()
            ProgressBar1.Value = 0
            ProgressBar1.Visible = False
            StatusLabel.Visible = False
            Sent = (tSender.GetStatus() = "Idle") ' the sender is back to Idle only when the server took the message
        Catch ex As Exception
            Sent = False
        End Try

        ' Send the acknowledgement back to the operator
        Try
            If Not Sent Then Exit Try ' the report did not go
            Dim SMTPSrv1 As New SmtpClient(SMTPHost, SMTPPort)
            With SMTPSrv1
                .EnableSsl = True
                .Credentials = New System.Net.NetworkCredential(EMailAcc, EMailPW)
            End With

            Dim sendFrom As New MailAddress(SendersEmail, SendersDisplayName)
            Dim sendTo As New MailAddress(OpEmail)

            Dim msgMessage1 As New System.Net.Mail.MailMessage(sendFrom, sendTo)
            msgMessage1.Subject = "Your feedback report to Example Corp was sent"
            msgMessage1.Body = "This is an automated message. Please do not respond. " & vbCrLf & "Your comments were... " & vbCrLf & Description & vbCrLf & "NOTE: The report sent to EC may have more comments if you used 'Log and Continue'. Thank you."

            Dim tSender1 As New MessageSender
            tSender1.SendMessage(msgMessage1, SMTPSrv1)
            ProgressBar1.Visible = True
            StatusLabel.Visible = True
            While tSender1.IsBusy
                StatusLabel.Text = tSender1.GetStatus()
                ProgressTicks += 1 : ProgressBar1.Value = CInt(ProgressTicks / 100 Mod 100)
                Application.DoEvents()
                Threading.Thread.Sleep(1)
            End While
            msgMessage1.Dispose()
            ProgressBar1.Value = 0
            ProgressBar1.Visible = False
            StatusLabel.Visible = False
            ' A failed acknowledgement also makes the whole call return False, even though the
            ' report itself went out.
            If tSender1.GetStatus() <> "Idle" Then Sent = False
        Catch ex As Exception
            Sent = False
        End Try
        Me.Cursor = Cursors.Arrow
        If Sent Then
            Application.DoEvents()
            Return True
        Else
            MsgBox("Send failure!" & vbCr & "You need to send " & ZipToGoOut & " manually", MsgBoxStyle.Critical)
            Return False
        End If
    End Function
    ''' <summary>
    ''' End stops the process at once, without closing the form normally.
    ''' </summary>
    Private Sub Exit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitButton.Click
        End
    End Sub
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' The timer is disabled first so the whole send sequence runs only once, however long it
        ' takes.
        Timer1.Enabled = False 'stop the timer
        If Not My.Computer.FileSystem.FileExists("logger.ini") Then
            MsgBox("Nothing to do - file may have been sent already")
            End
        End If
        Try
            ' logger.ini holds ten scrambled lines in a fixed order. If it has fewer, ReadLine
            ' returns Nothing, scrstr throws, and the catch ends the program.
            Dim SR As New System.IO.StreamReader("logger.ini")
            Skin = scrstr(SR.ReadLine())
            EMailAcc = scrstr(SR.ReadLine())
            EMailPW = scrstr(SR.ReadLine())
            NumberOfReports = scrstr(SR.ReadLine())
            OpName = scrstr(SR.ReadLine())
            OpEmail = scrstr(SR.ReadLine())
            ThisProduction = scrstr(SR.ReadLine())
            EngineVersion = scrstr(SR.ReadLine())
            ZipToGoOut = scrstr(SR.ReadLine())
            Description = scrstr(SR.ReadLine())
            SR.Close()
        Catch ex As Exception
            MsgBox("Can't read arguments file", MsgBoxStyle.Critical)
            End
        End Try
        If Not My.Computer.FileSystem.FileExists(ZipToGoOut) Then
            MsgBox("Nothing to do." & ZipToGoOut & " file is missing.", MsgBoxStyle.Critical)
            End
        End If

        ' determine skin file
        If Skin = "MQ" Then
            Me.BackColor = Color.RoyalBlue
            ' Only direct children of the form are recoloured; controls inside containers keep
            ' their colours.
            For Each C As Control In Me.Controls
                If TypeOf C Is TextBox Then C.BackColor = Color.PaleTurquoise
                If TypeOf C Is RichTextBox Then C.BackColor = Color.PaleTurquoise
                If TypeOf C Is Button Then C.BackColor = Color.MediumBlue : C.ForeColor = Color.White
            Next
        End If

        Me.Text = "Remote Log Sender v" & My.Application.Info.Version.ToString

        ' Both the adapter check and a real web request must pass before sending. Either failure
        ' ends the program with instructions to send the zip by e-mail.
        If My.Computer.Network.IsAvailable Then
            If IsConnectionAvailable() Then
                ' Exit is disabled while sending so that End cannot cut a send off halfway.
                ExitButton.Enabled = False
                If SendTheMail() Then
                    Label1.Text = "Your report has been sent to Example Corp. Thank you."
                    ' Deleting both files means a later run stops at the "Nothing to do" check. On
                    ' failure the files are kept for another try.
                    My.Computer.FileSystem.DeleteFile(ZipToGoOut)
                    My.Computer.FileSystem.DeleteFile("logger.ini")
                Else
                    Label1.Text = "Your report could not be sent to Example Corp"
                    Label2.Text = "Please try again or e-mail " & ZipToGoOut & " to support@logs.example"
                    Label2.Visible = True
                End If
                ExitButton.Enabled = True
            Else
                MsgBox("Network not available on this machine." & vbCrLf & "Please try again or e-mail " & ZipToGoOut & " to support@logs.example", MsgBoxStyle.Critical)
                End
            End If
        Else
            MsgBox("Network not available on this machine." & vbCrLf & "Please try again or e-mail " & ZipToGoOut & " to support@logs.example", MsgBoxStyle.Critical)
            End
        End If
    End Sub
End Class
