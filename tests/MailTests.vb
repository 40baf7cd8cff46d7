Imports System.IO
Imports Xunit

''' <summary>
''' Starts the built ConsoleApplication2.exe with mono as a user does. settings.json lives beside
''' the exe, so these tests share one class and never run at the same time.
''' </summary>
Public Class MailTests
    Implements IClassFixture(Of SmtpServer)

    ''' <summary>
    ''' A single SmtpServer is shared by every test in this class through IClassFixture, so its
    ''' mailbox must be emptied before each test.
    ''' </summary>
    Private ReadOnly server As SmtpServer
    Private ReadOnly folder As String = AppDomain.CurrentDomain.BaseDirectory

    Sub New(server As SmtpServer)
        Me.server = server
        ' xUnit builds a new MailTests for each test, so this call drops mail left by an earlier
        ' test and Assert.Single or Assert.Empty sees only the current test's messages.
        server.TakeMessages()
    End Sub

    ''' <summary>Runs a program to its end and returns what it printed.</summary>
    Private Function Start(program As String, ParamArray args As String()) As String
        ' Each argument is wrapped in double quotes so one with spaces stays whole: Start("mono",
        ' "x.exe", "Body text") passes "x.exe" "Body text".
        Dim info As New ProcessStartInfo(program, String.Join(" ", args.Select(Function(a) """" & a & """")))
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Using p As Process = Process.Start(info)
            ' All output is read before WaitForExit, because waiting first can block if the child
            ' fills the redirected pipe.
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output.Trim()
        End Using
    End Function

    Private Function Mail(ParamArray args As String()) As String
        ' The exe path is put before the caller's arguments, so mono receives the program followed
        ' by them.
        Return Start("mono", {Path.Combine(folder, "ConsoleApplication2.exe")}.Concat(args).ToArray())
    End Function

    Private Sub PointSettingsAtServer(ssl As Boolean)
        ' This writes the program's settings format: a user section, then a connection section,
        ' with one key=value per line. Ssl is lowercased because Boolean.ToString gives "True",
        ' and the final empty item ends the text with a newline.
        File.WriteAllText(Path.Combine(folder, "settings.json"), String.Join(vbNewLine,
            "-=User config=-", "user=me@example.com", "pass=secret", "-=Connection config=-",
            "port=" & server.Port, "ssl=" & ssl.ToString().ToLower(), "host=127.0.0.1", ""))
    End Sub

    Private Function WriteJson(json As String) As String
        ' Every call overwrites the same mail.json and returns its path for the -path: argument.
        Dim file As String = Path.Combine(folder, "mail.json")
        IO.File.WriteAllText(file, json)
        Return file
    End Function

    <Fact>
    Sub FirstStartWritesSettingsAndPhpHelperButNeverOverwrites()
        Dim settings As String = Path.Combine(folder, "settings.json")
        ' Removing both files makes the next run a first start.
        File.Delete(settings)
        File.Delete(Path.Combine(folder, "easymail.php"))

        ' A run with no arguments prints an error but still creates both files.
        Assert.StartsWith("error", Mail())
        Dim written As String = File.ReadAllText(settings)
        For Each key As String In {"user=", "pass=", "port=587", "ssl=true", "host=smtp.gmail.com"}
            Assert.Contains(key, written)
        Next
        Assert.Contains("function email($to,$sub,$txt,$html)", File.ReadAllText(Path.Combine(folder, "easymail.php")))

        ' A marker text shows whether the second run rewrote the file.
        File.WriteAllText(settings, "edited")
        Mail()
        Assert.Equal("edited", File.ReadAllText(settings))
    End Sub

    <Fact>
    Sub SendsFromArguments()
        PointSettingsAtServer(ssl:=False)

        ' "sended" is the program's exact success output.
        Assert.Equal("sended", Mail("bob@example.com", "Hello", "Body text"))
        Dim message As String = Assert.Single(server.TakeMessages())
        Assert.Contains("From: me@example.com", message)
        Assert.Contains("To: bob@example.com", message)
        Assert.Contains("Subject: Hello", message)
        ' TrimEnd removes line breaks the stored message may have after the body.
        Assert.EndsWith("Body text", message.TrimEnd())
    End Sub

    <Fact>
    Sub SendsFromJsonFileAsHtmlOrPlainTextAndRefusesOneWithoutSubject()
        PointSettingsAtServer(ssl:=False)

        ' With -fb, the recipient, subject, text and html flag are read from the JSON file. An
        ' html value of "true" must give a text/html part.
        Assert.Equal("sended", Mail("-fb", "-path:" & WriteJson("{""who"":""c@example.com"",""sub"":""Html"",""txt"":""<b>hi</b>"",""html"":""true""}")))
        Dim message As String = Assert.Single(server.TakeMessages())
        Assert.Contains("From: me@example.com", message)
        Assert.Contains("To: c@example.com", message)
        Assert.Contains("Subject: Html", message)
        Assert.Contains("Content-Type: text/html", message)

        ' Leaving out html must give text/plain.
        Assert.Equal("sended", Mail("-fb", "-path:" & WriteJson("{""who"":""c@example.com"",""sub"":""Plain"",""txt"":""hi""}")))
        Assert.Contains("Content-Type: text/plain", Assert.Single(server.TakeMessages()))

        ' JSON without sub must print an error and deliver nothing.
        Assert.StartsWith("error", Mail("-fb", "-path:" & WriteJson("{""who"":""c@example.com"",""txt"":""hi""}")))
        Assert.Empty(server.TakeMessages())
    End Sub

    <Fact>
    Sub SslFromSettingsIsUsed()
        PointSettingsAtServer(ssl:=True)

        ' The test server offers no TLS, so an error and an empty mailbox show that ssl=true from
        ' settings was applied.
        Assert.StartsWith("error", Mail("bob@example.com", "Hello", "Body text"))
        Assert.Empty(server.TakeMessages())
    End Sub

    <Fact>
    Sub PhpHelperSendsThroughTheProgram()
        PointSettingsAtServer(ssl:=False)
        Dim php As String = Path.Combine(folder, "easymail.php")
        File.Delete(php)
        ' The run regenerates easymail.php after its deletion.
        Mail()

        ' php -r includes the helper and echoes what its email function returns. EndsWith allows
        ' other output to come before the result.
        Dim returned As String = Start("php", "-r", "include '" & php & "'; echo email('dave@example.com', 'From PHP', 'php body', 'false');")
        Assert.EndsWith("sended", returned)
        Dim message As String = Assert.Single(server.TakeMessages())
        Assert.Contains("To: dave@example.com", message)
        Assert.Contains("Subject: From PHP", message)
        Assert.EndsWith("php body", message.TrimEnd())
    End Sub
End Class
