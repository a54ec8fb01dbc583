' SMTPS stand-in for Gmail's server (smtp.gmail.com:465), which this machine cannot reach.
' It listens on 127.0.0.1, speaks TLS from the first byte with the localhost certificate beside it,
' checks the AUTH XOAUTH string (OAuth 1.0, HMAC-SHA1) against the consumer key and secret it was
' started with, and stores each message as one .eml file in a folder instead of delivering it.
' Usage: SmtpsStub.exe [port=465] [folder=mail] [consumerKey=yourdomain.example] [consumerSecret=YOUR_CONSUMER_SECRET]
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text

Public Class SmtpsServer
    Private ReadOnly listener As TcpListener
    Private ReadOnly certificate As New X509Certificate2(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "localhost.pfx"), "")
    Private ReadOnly folder, consumerKey, consumerSecret As String

    'listening starts here, so a client may connect as soon as this returns
    Public Sub New(port As Integer, folder As String, consumerKey As String, consumerSecret As String)
        Me.folder = folder
        Me.consumerKey = consumerKey
        Me.consumerSecret = consumerSecret
        Directory.CreateDirectory(folder)
        listener = New TcpListener(IPAddress.Loopback, port)
        listener.Start()
    End Sub

    Public Sub Run()
        Do
            Using client As TcpClient = listener.AcceptTcpClient()
                Try
                    Serve(New SslStream(client.GetStream()))
                Catch ex As Exception
                    Console.Error.WriteLine("session ended: " + ex.Message)
                End Try
            End Using
        Loop
    End Sub

    Private Sub Serve(ssl As SslStream)
        ssl.AuthenticateAsServer(certificate)
        Reply(ssl, "220 localhost ESMTP stand-in ready")
        Dim authenticated As Boolean = False
        Do
            Dim line As Byte() = ReadLine(ssl)
            If line Is Nothing Then Return
            Dim command As String = Encoding.ASCII.GetString(line).TrimEnd()
            Select Case command.Split(" "c)(0).ToUpperInvariant()
                Case "EHLO"
                    Reply(ssl, "250-localhost" + vbCrLf + "250 AUTH XOAUTH")
                Case "AUTH"
                    authenticated = command.StartsWith("AUTH XOAUTH ", StringComparison.OrdinalIgnoreCase) AndAlso XoauthIsValid(command.Substring(12))
                    Reply(ssl, If(authenticated, "235 Accepted", "535 Bad credentials"))
                Case "MAIL"
                    Reply(ssl, If(authenticated, "250 OK", "530 Authentication required"))
                Case "RCPT"
                    Reply(ssl, "250 OK")
                Case "DATA"
                    Reply(ssl, "354 End data with <CR><LF>.<CR><LF>")
                    Dim message As New MemoryStream
                    Do
                        line = ReadLine(ssl)
                        If line Is Nothing Then Return
                        If Encoding.ASCII.GetString(line) = "." + vbCrLf Then Exit Do
                        Dim start As Integer = If(line(0) = AscW("."c), 1, 0) 'dot-stuffing undone
                        message.Write(line, start, line.Length - start)
                    Loop
                    File.WriteAllBytes(Path.Combine(folder, DateTime.Now.ToString("yyyyMMdd-HHmmss-fffffff") + ".eml"), message.ToArray())
                    Reply(ssl, "250 OK stored")
                Case "QUIT"
                    Reply(ssl, "221 Bye")
                    Return
                Case Else
                    Reply(ssl, "502 Command not implemented")
            End Select
        Loop
    End Sub

    'the client reads one reply per Read, so each reply goes out in one write
    Private Sub Reply(ssl As SslStream, text As String)
        Dim bytes As Byte() = Encoding.ASCII.GetBytes(text + vbCrLf)
        ssl.Write(bytes, 0, bytes.Length)
        ssl.Flush()
    End Sub

    'one line with its CRLF (a bare LF does not end a line in SMTP), or Nothing when the client has closed
    Private Function ReadLine(ssl As SslStream) As Byte()
        Dim line As New MemoryStream
        Dim last As Integer = -1
        Do
            Dim b As Integer = ssl.ReadByte()
            If b < 0 Then Return If(line.Length = 0, Nothing, line.ToArray())
            line.WriteByte(CByte(b))
            If b = 10 AndAlso last = 13 Then Return line.ToArray()
            last = b
        Loop
    End Function

    ' "GET <url> oauth_consumer_key="…",oauth_nonce="…",…" in Base64: signed as OAuth 1.0 says,
    ' with the url's query and the oauth_ fields but the signature as parameters
    Private Function XoauthIsValid(base64 As String) As Boolean
        Dim parts As String() = Encoding.UTF8.GetString(Convert.FromBase64String(base64)).Split(New Char() {" "c}, 3)
        Dim url As New Uri(parts(1))
        Dim fields = parts(2).Split(","c).Select(Function(f) f.Split(New Char() {"="c}, 2)).ToDictionary(Function(nv) nv(0).Trim(), Function(nv) Uri.UnescapeDataString(nv(1).Trim(""""c)))
        Dim parameters = url.Query.TrimStart("?"c).Split(New Char() {"&"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(q) q.Split(New Char() {"="c}, 2)).Select(Function(nv) New KeyValuePair(Of String, String)(Unescape(nv(0)), If(nv.Length > 1, Unescape(nv(1)), ""))).ToList()
        parameters.AddRange(fields.Where(Function(f) f.Key <> "oauth_signature"))
        Dim normalized As String = String.Join("&", parameters.Select(Function(p) Uri.EscapeDataString(p.Key) + "=" + Uri.EscapeDataString(p.Value)).OrderBy(Function(p) p.Split("="c)(0), StringComparer.Ordinal).ThenBy(Function(p) p, StringComparer.Ordinal))
        Dim signatureBase As String = parts(0) + "&" + Uri.EscapeDataString(url.GetLeftPart(UriPartial.Path)) + "&" + Uri.EscapeDataString(normalized)
        Using hmac As New HMACSHA1(Encoding.ASCII.GetBytes(Uri.EscapeDataString(consumerSecret) + "&"))
            Return fields("oauth_consumer_key") = consumerKey AndAlso fields("oauth_signature") = Convert.ToBase64String(hmac.ComputeHash(Encoding.ASCII.GetBytes(signatureBase)))
        End Using
    End Function

    Private Shared Function Unescape(value As String) As String
        Return Uri.UnescapeDataString(value.Replace("+", " "))
    End Function
End Class

Module SmtpsStub
    Sub Main(args As String())
        Dim arg = Function(i As Integer, fallback As String) If(args.Length > i, args(i), fallback)
        Dim server As New SmtpsServer(CInt(arg(0, "465")), arg(1, "mail"), arg(2, "yourdomain.example"), arg(3, "YOUR_CONSUMER_SECRET"))
        Console.WriteLine("SMTPS stand-in listening on 127.0.0.1, mail stored in " + Path.GetFullPath(arg(1, "mail")))
        server.Run()
    End Sub
End Module
