' The jobs of ClickToSend, each run as its users run it: the built program started with mono in a
' folder of its own, its windows found and answered with xdotool, the mail read in $MAILBOX.
' Run through stubs/run, which gives the display, the stand-in servers and MAILBOX.
Public Class JobTests
    Private Shared ReadOnly Here As String = Path.GetDirectoryName(GetType(JobTests).Assembly.Location)
    Private Shared ReadOnly Mailbox As String = Environment.GetEnvironmentVariable("MAILBOX")
    ''' <summary>
    ''' The ten logger.ini lines in file order: the report test expects index 1 as the sign-in
    ''' account, 5 and 9 in the body, and 3, 4, 6 and 7 in the subject.
    ''' </summary>
    Private Shared ReadOnly Lines() As String = {"MQ", "acct@logs.example", "secret", "3", "Ann", "ann@logs.example", "Prod One", "1.2.3", "logs.zip", "It broke"}
    ''' <summary>
    ''' Written as logs.zip; the report test finds its Base64 text in the first message, showing the
    ''' attachment arrived unchanged.
    ''' </summary>
    Private Shared ReadOnly EmptyZip() As Byte = Text.Encoding.ASCII.GetBytes("PK" & Chr(5) & Chr(6) & New String(Chr(0), 18))

    ' scrstr uses no state of the form: it is called on one that has no window
    Private Shared Function Scramble(ByVal Text As String) As String
        Return CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(form1)), form1).scrstr(Text)
    End Function

    ' a folder as the calling program leaves it: logger.ini of the given lines and logs.zip
    Private Shared Function Report(ByVal Given() As String) As String
        Dim Folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Folder)
        ' Each line is scrambled by itself, so the mask restarts at the first character of every
        ' line, as it does in stubs' Scramble.
        File.WriteAllLines(Path.Combine(Folder, "logger.ini"), Given.Select(AddressOf Scramble))
        File.WriteAllBytes(Path.Combine(Folder, "logs.zip"), EmptyZip)
        Return Folder
    End Function

    ' the program, started in Folder; Offline starts it in a network namespace where nothing answers
    Private Shared Function Start(ByVal Folder As String, Optional ByVal Offline As Boolean = False) As Process
        Dim Exe = "mono '" & Path.Combine(Here, "ClickToSend.exe") & "'"
        Dim Info As New ProcessStartInfo("sh", "-c """ & If(Offline, "exec unshare --net sh -c \""ip link set lo up && exec " & Exe & "\""", "exec " & Exe) & """")
        Info.WorkingDirectory = Folder
        Info.UseShellExecute = False
        Return Process.Start(Info)
    End Function

    Private Shared Function Run(ByVal Command As String, ByVal Arguments As String) As String
        Dim Info As New ProcessStartInfo(Command, Arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using Child = Process.Start(Info)
            ' Reading all output before WaitForExit keeps a full pipe from blocking the child;
            ' Trim drops the trailing newline, so nothing printed gives an empty string.
            Dim Output = Child.StandardOutput.ReadToEnd()
            Child.WaitForExit()
            Return Output.Trim()
        End Using
    End Function

    ' the first window whose name fits Pattern, waited for up to 30 seconds
    Private Shared Function Window(ByVal Pattern As String) As String
        Dim Deadline = Now.AddSeconds(30)
        Do
            ' xdotool takes Pattern as a regular expression and prints matching window ids one per
            ' line, so callers' ^ and $ anchor the whole title and a dot matches any character.
            Dim Found = Run("xdotool", "search --name """ & Pattern & """")
            If Found <> "" Then Return Found.Split(CChar(vbLf))(0)
            If Now > Deadline Then Throw New TimeoutException("no window " & Pattern)
            Threading.Thread.Sleep(200)
        Loop
    End Function

    Private Shared Function Pixel(ByVal Id As String) As String
        ' The colour at x 10, y 60 of the window; callers match only the parenthesised channel
        ' values, not whatever prefix import prints.
        Return Run("import", "-window " & Id & " -format %[pixel:p{10,60}] info:")
    End Function

    ' the messages that reached the mail stand-in since Before, in the order sent
    Private Shared Function NewMail(ByVal Before() As String) As String()
        ' Except drops paths present before the run, and sorting by the number keeps 10.eml after
        ' 9.eml, where a text sort would put it first; a non-numeric file name makes CInt throw.
        Return Directory.GetFiles(Mailbox).Except(Before).OrderBy(Function(F) CInt(Path.GetFileNameWithoutExtension(F))).Select(AddressOf File.ReadAllText).ToArray()
    End Function

    <Fact>
    Sub ScrambleGivesTheKnownValueAndUndoesItself()
        ' The expected text follows the mask in stubs' Scramble: A (65) xor 13 is L, B (66) xor 10
        ' is H, C (67) xor 7 is D, so the two scramblers agree here.
        Assert.Equal("LHD", Scramble("ABC"))
        Assert.Equal("ABC", Scramble(Scramble("ABC")))
    End Sub

    <Fact>
    Sub SendsTheReportAndTheAcknowledgementThenDeletesItsFilesAndExits()
        Dim Folder = Report(Lines)
        Dim Before = Directory.GetFiles(Mailbox)
        Using Program = Start(Folder)
            Try
                Window("^Your report has been sent to Example Corp. Thank you.$")
                Dim Mail = NewMail(Before)
                Assert.Equal(2, Mail.Length)
                Assert.StartsWith("Login: acct@logs.example" & vbCrLf & "Mail-From: <systemlogsender@logs.example>" & vbCrLf & "Rcpt-To: <systemlog@logs.example>" & vbCrLf, Mail(0))
                Assert.Contains("From: ""System Log"" <systemlogsender@logs.example>", Mail(0))
                Assert.Contains("Subject: Report 3 from Ann on Prod One using v.1.2.3", Mail(0))
                Assert.Contains(vbCrLf & vbCrLf & "ann@logs.example" & vbCrLf & "It broke" & vbCrLf, Mail(0))
                Assert.Contains("attachment; filename=logs.zip", Mail(0))
                Assert.Contains(Convert.ToBase64String(EmptyZip), Mail(0))
                Assert.StartsWith("Login: acct@logs.example" & vbCrLf & "Mail-From: <systemlogsender@logs.example>" & vbCrLf & "Rcpt-To: <ann@logs.example>" & vbCrLf, Mail(1))
                Assert.Contains("Subject: Your feedback report to Example Corp was sent", Mail(1))
                Assert.Contains(vbCrLf & "It broke" & vbCrLf, Mail(1))
                Assert.Empty(Directory.GetFiles(Folder))

                Dim Main = Window("^Remote Log Sender")
                Assert.Equal("Remote Log Sender v" & GetType(form1).Assembly.GetName().Version.ToString(), Run("xdotool", "getwindowname " & Main))
                Assert.Contains("(65,105,225)", Pixel(Main))
                Run("xdotool", "key --window " & Main & " space")
                Assert.True(Program.WaitForExit(15000), "Exit did not end the program")
            Finally
                ' Killing here keeps a failed assertion from leaving the program's windows open
                ' for later tests.
                If Not Program.HasExited Then Program.Kill()
            End Try
        End Using
    End Sub

    ' a send step fails: with an empty operator e-mail (line 5), the acknowledgement after the report
    ' went; with an empty password (line 2), the sign-in, which the mail server refuses
    <Theory>
    <InlineData(5, 1)>
    <InlineData(2, 0)>
    Sub SendFailureKeepsTheFilesAndSaysWhereToSendThem(ByVal Blank As Integer, ByVal Sent As Integer)
        ' Lines is shared by all tests, so only the copy is changed.
        Dim Given = CType(Lines.Clone(), String())
        Given(0) = "Plain"
        Given(Blank) = ""
        Dim Folder = Report(Given)
        Dim Before = Directory.GetFiles(Mailbox)
        Using Program = Start(Folder)
            Try
                Dim Dialog = Window("^ClickToSend$")
                Dim Mail = NewMail(Before)
                ' The error dialog is already up, so Sent shows how far sending got: one message
                ' when only the acknowledgement fails, none when sign-in fails.
                Assert.Equal(Sent, Mail.Length)
                Assert.All(Mail, Sub(M) Assert.Contains("Rcpt-To: <systemlog@logs.example>", M))
                Run("xdotool", "key --window " & Dialog & " Return")
                Window("^Your report could not be sent to Example Corp$")
                Window("^Please try again or e-mail logs.zip to support@logs.example$")
                Assert.Contains("(128,64,0)", Pixel(Window("^Remote Log Sender")))
                Assert.False(Program.HasExited)
                Assert.Equal(2, Directory.GetFiles(Folder).Length)
            Finally
                If Not Program.HasExited Then Program.Kill()
            End Try
        End Using
    End Sub

    <Theory>
    <InlineData("no logger.ini")>
    <InlineData("logger.ini of nine lines")>
    <InlineData("zip missing")>
    <InlineData("no connection")>
    Sub StopsWithAMessageAndSendsNothing(ByVal Situation As String)
        ' A nine-line logger.ini lacks the last line; every other case starts from all ten.
        Dim Folder = Report(If(Situation = "logger.ini of nine lines", Lines.Take(9).ToArray(), Lines))
        If Situation = "no logger.ini" Then File.Delete(Path.Combine(Folder, "logger.ini"))
        If Situation = "zip missing" Then File.Delete(Path.Combine(Folder, "logs.zip"))
        ' The file list taken here is compared after exit, so the program must neither delete nor
        ' add files in any of these cases.
        Dim Files = Directory.GetFiles(Folder)
        Dim Before = Directory.GetFiles(Mailbox)
        Using Program = Start(Folder, Situation = "no connection")
            Try
                Run("xdotool", "key --window " & Window("^ClickToSend$") & " Return")
                Assert.True(Program.WaitForExit(15000), "the program did not end")
            Finally
                If Not Program.HasExited Then Program.Kill()
            End Try
        End Using
        Assert.Empty(NewMail(Before))
        Assert.Equal(Files, Directory.GetFiles(Folder))
    End Sub
End Class
