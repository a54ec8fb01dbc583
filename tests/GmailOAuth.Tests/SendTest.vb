Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports Xunit
Imports GmailでOAuth
Imports SmtpsStub

''' <summary>
''' Each test runs its own SmtpsServer on a free loopback port with an empty temporary folder,
''' drives Form1 through its controls, then checks the dialogs it showed and the .eml files stored.
''' </summary>
Public Class SendTest
    'the stand-in on a free port, with the consumer secret it checks and an empty folder for its mail
    Private Function StartServer(secret As String) As Tuple(Of Integer, String)
        ' Port 0 makes the system pick a free port; the probe is stopped so SmtpsServer can bind
        ' that port itself.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        ' The constructor already listens, so the form can connect as soon as this returns; the
        ' consumer key matches the one Send gives the form.
        Dim server As New SmtpsServer(port, folder, "yourdomain.example", secret)
        ' A background thread, so Run's endless accept loop doesn't keep the test process alive.
        Dim t As New Thread(AddressOf server.Run) With {.IsBackground = True}
        t.Start()
        Return Tuple.Create(port, folder)
    End Function

    'fills the form as a user would and presses 送信; returns the texts of the message boxes it showed
    Private Function Send(form As Form1, port As Integer, subject As String, from As String, [to] As String, body As String) As List(Of String)
        form.mail_server = "localhost"
        form.ssl_port = port
        form.consumerKey = "yourdomain.example"
        ' Whether AUTH succeeds depends on the server's secret: a server started with another
        ' secret rejects this one.
        form.consumerSecret = "YOUR_CONSUMER_SECRET"
        form.Show()
        form.Controls("TextBox1").Text = subject
        form.Controls("TextBox2").Text = from
        form.Controls("TextBox3").Text = [to]
        form.Controls("TextBox4").Text = body
        Dim shown As New List(Of String)
        ' A Windows Forms timer ticks only while a message loop runs, here the modal loop of a
        ' dialog opened during the click; each tick records and closes every open form but the one
        ' under test.
        Using closer As New System.Windows.Forms.Timer With {.Interval = 100}
            AddHandler closer.Tick, Sub()
                                        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                            If f IsNot form Then shown.Add(f.Text) : f.Close()
                                        Next
                                    End Sub
            closer.Start()
            CType(form.Controls("Button1"), Button).PerformClick()
        End Using
        Return shown
    End Function

    'the text of each =?ISO-2022-JP?B?…?= word in a header line, decoded
    Private Function DecodeWords(line As String) As String
        Return RegularExpressions.Regex.Replace(line, "=\?ISO-2022-JP\?B\?([^?]*)\?=", Function(m) Encoding.GetEncoding("ISO-2022-JP").GetString(Convert.FromBase64String(m.Groups(1).Value)))
    End Function

    <Fact>
    Public Sub SendsAJapaneseMail()
        Dim server = StartServer("YOUR_CONSUMER_SECRET")
        ' The lone "." line must be dot-stuffed when sent and unstuffed when stored, or it would
        ' end DATA early; the body check below sees it intact.
        Dim body As String = "こんにちは" + vbCrLf + "." + vbCrLf + "以上です"
        Using form As New Form1
            ' No dialog and a disposed form mean the send succeeded and the form closed itself.
            Assert.Empty(Send(form, server.Item1, "テストの件名", "送信者 <sender@yourdomain.example>", "受信者 <rcpt@example.com>", body))
            Assert.True(form.IsDisposed)
        End Using
        Dim mail As String = Encoding.GetEncoding("ISO-2022-JP").GetString(File.ReadAllBytes(Directory.GetFiles(server.Item2).Single()))
        Dim headers As String() = mail.Substring(0, mail.IndexOf(vbCrLf + vbCrLf)).Split({vbCrLf}, StringSplitOptions.None)
        Assert.Matches("^From: =\?ISO-2022-JP\?B\?[^?]+\?=<sender@yourdomain.example>$", headers(0))
        ' The space before "<" in the From field doesn't survive, as the decoded header shows.
        Assert.Equal("From: 送信者<sender@yourdomain.example>", DecodeWords(headers(0)))
        Assert.Equal("To: 受信者<rcpt@example.com>", DecodeWords(headers(1)))
        Assert.Equal("Subject: テストの件名", DecodeWords(headers(2)))
        Assert.Matches("^Date: \w{3}, \d{1,2} (Jan|Feb|Mar|Apr|May|Jun|Jul|Aug|Sep|Oct|Nov|Dec) \d{4} \d\d:\d\d:\d\d [+-]\d{4}$", headers(3))
        Assert.Equal("MIME-Version: 1.0", headers(4))
        ' The body starts 4 characters past the blank line's index and ends with the CRLF before
        ' the terminating dot.
        Assert.Equal(body + vbCrLf, mail.Substring(mail.IndexOf(vbCrLf + vbCrLf) + 4))
    End Sub

    <Fact>
    Public Sub RefusedWithAnotherSecret()
        Dim server = StartServer("ANOTHER_SECRET")
        Using form As New Form1
            Dim shown = Send(form, server.Item1, "件名", "sender@yourdomain.example", "rcpt@example.com", "本文")
            ' A rejected AUTH gives one dialog, and the form stays open with its fields kept.
            Assert.Single(shown)
            Assert.False(form.IsDisposed)
            Assert.Equal("rcpt@example.com", form.Controls("TextBox3").Text)
        End Using
        Assert.Empty(Directory.GetFiles(server.Item2))
    End Sub

    <Theory>
    <InlineData("sender@yourdomain.example", "")>
    <InlineData("", "rcpt@example.com")>
    Public Sub EmptyAddressIsRefused(from As String, [to] As String)
        Dim server = StartServer("YOUR_CONSUMER_SECRET")
        Using form As New Form1
            Assert.Single(Send(form, server.Item1, "件名", from, [to], "本文"))
            Assert.False(form.IsDisposed)
        End Using
        Assert.Empty(Directory.GetFiles(server.Item2))
    End Sub
End Class
