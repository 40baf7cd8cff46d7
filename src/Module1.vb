' Sends one email over SMTP from the command line. On first start it writes a default key=value
' settings file and a PHP helper next to the executable, then reads the host, port, SSL flag and
' credentials from that settings file. With -fb, the recipient, subject, body and HTML flag come
' from the JSON file named by -path:, which the PHP helper writes before it runs this program;
' otherwise they come from the first three arguments. Any failure while sending is printed as an
' error line.
Imports System.IO
Module Module1

    ''' <summary>
    ''' Compares the text starting at index 1, not 0, with find, so the first character of the line
    ''' is skipped; a line shorter than find plus one makes Substring throw, which returns False.
    ''' </summary>
    Function StartWith(str As String, find As String)
        Try
            Return str.Substring(1, find.Length) = find
        Catch ex As Exception
            Return False
        End Try
    End Function

    Sub Main()
        Dim username As String = ""
        Dim password As String = ""
        Dim host As String = ""
        Dim port As Integer = 1
        Dim ssl As Boolean = False

        Dim programFolder As String = AppDomain.CurrentDomain.BaseDirectory
        Dim quote As String = """"

        ' Written only when absent, so edited settings survive later runs; the content is
        ' key=value lines despite the .json name.
        If My.Computer.FileSystem.FileExists(programFolder + "/settings.json") = False Then
            Dim src As String = "-=User config=-" + vbNewLine
            src += "user=user@whatever.com" + vbNewLine
            src += "pass=xxyour_pass_herexx" + vbNewLine
            src += "-=Connection config=-" + vbNewLine
            src += "port=587" + vbNewLine
            src += "ssl=true" + vbNewLine
            src += "host=smtp.gmail.com" + vbNewLine
            My.Computer.FileSystem.WriteAllText(programFolder + "/settings.json", src, False)
        End If

        If My.Computer.FileSystem.FileExists(programFolder + "/easymail.php") = False Then
            ' The program folder is built into the PHP text at generation time, so the helper
            ' keeps the old paths until the file is deleted and regenerated.
            Dim php As String = "<?php" & vbNewLine + "function email($to,$sub,$txt,$html){" + vbNewLine +
                "$json = array();" + vbNewLine +
                "$json[" + quote + "who" + quote + "] = $to;" + vbNewLine +
                "$json[" + quote + "sub" + quote + "] = $sub;" + vbNewLine +
                "$json[" + quote + "txt" + quote + "] = $txt;" + vbNewLine +
                "$json[" + quote + "html" + quote + "] = $html;" + vbNewLine +
                "file_put_contents('" + programFolder + "/easymail.txt',json_encode($json));" + vbNewLine +
                "return exec('mono " + quote + programFolder + "/ConsoleApplication2.exe" + quote + " -fb -path:" + quote + programFolder + "/easymail.txt" + quote + "');" + vbNewLine +
                "}" + vbNewLine + "?>"
            My.Computer.FileSystem.WriteAllText(programFolder + "/easymail.php", php, False)
        End If

        ' A line that fails to parse, such as port=abc, is skipped by the empty Catch, and the
        ' default set above stays.
        For Each Line As String In My.Computer.FileSystem.ReadAllText(programFolder & "/settings.json").Split(vbNewLine)
            Try
                If StartWith(Line, "user=") Then username = Line.Replace("user=", "").Trim()
                If StartWith(Line, "pass=") Then password = Line.Replace("pass=", "").Trim()
                If StartWith(Line, "port=") Then port = Integer.Parse(Line.Replace("port=", ""))
                If StartWith(Line, "ssl=") Then ssl = Boolean.Parse(Line.Replace("ssl=", ""))
                If StartWith(Line, "host=") Then host = Line.Replace("host=", "").Trim()
            Catch ex As Exception

            End Try
        Next

        Try
            Dim fb As Boolean = Environment.GetCommandLineArgs.Contains("-fb")

            Dim smtp As New Net.Mail.SmtpClient
            smtp.EnableSsl = ssl
            smtp.Credentials = New Net.NetworkCredential(username, password)
            smtp.Port = port
            smtp.Host = host

            Dim m As New Net.Mail.MailMessage
            If fb Then
                Dim path As String = ""

                ' If several -path: arguments are given, the last one wins.
                For Each arg As String In Environment.GetCommandLineArgs
                    If arg.StartsWith("-path:") Then
                        path = arg.Replace("-path:", "")
                    End If
                Next

                Dim json = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(My.Computer.FileSystem.ReadAllText(path))

                m.From = New System.Net.Mail.MailAddress(username)
                m.To.Add(json("who"))
                m.Subject = json("sub")
                m.Body = json("txt")
                ' A missing html key means plain text; a present value that does not parse as a
                ' Boolean throws into the outer Catch, so nothing is sent.
                If json.ContainsKey("html") Then
                    If Boolean.Parse(json("html")) Then
                        m.IsBodyHtml = True
                    Else
                        m.IsBodyHtml = False
                    End If
                Else
                    m.IsBodyHtml = False
                End If
                smtp.Send(m)
                Console.WriteLine("sended")
            Else
                m.From = New System.Net.Mail.MailAddress(username)
                ' Index 0 is the executable path, so arguments 1 to 3 are the recipient, subject
                ' and body; with fewer than three, the index throws and an error is printed.
                m.To.Add(Environment.GetCommandLineArgs(1))
                m.Subject = Environment.GetCommandLineArgs(2)
                m.Body = Environment.GetCommandLineArgs(3)
                smtp.Send(m)
                Console.WriteLine("sended")
            End If
        Catch ex As Exception
            Console.WriteLine("error " + ex.ToString)
        End Try
    End Sub


End Module
