' Sends one plain-text mail from the form over SMTP with TLS from the first byte, logging in with
' an OAuth 1.0 XOAUTH string. The send button runs mail_send_exec. It reads the subject, From, To
' and body from four text boxes, signs the XOAUTH string and connects with retries. It then walks
' the greeting, EHLO, AUTH, MAIL FROM, RCPT TO, DATA, message and QUIT, passing each step through
' StreamWriteAndRead and checking each reply by its first digit. Headers are built with
' Enc_MimeWord and get_maildate, and the form closes only when the whole dialogue succeeded.
Imports System.Text
Imports System.Net.Sockets
Imports System.Net.Security
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Web

Public Class Form1


    Public my_pc = "mailhost.example"               'EHLOで名乗るホスト名
    Public consumerKey = "yourdomain.example"       'OAuthコンシューマーキー
    Public consumerSecret = "YOUR_CONSUMER_SECRET"  'OAuthコンシューマーシークレット
    Public mail_server = If(Environment.GetEnvironmentVariable("MAIL_SERVER"), "smtp.gmail.com") 'SMTPSサーバ (環境変数 MAIL_SERVER で変更できる)
    ''' <summary>
    ''' Port 465 means TLS starts before any SMTP text, which is why mail_send_exec wraps the socket
    ''' in an SslStream before it reads the greeting.
    ''' </summary>
    Public ssl_port As Integer = 465                'ポート番号
    ''' <summary>
    ''' Used both to turn commands and the message into bytes and in the MIME words and Content-Type
    ''' header, so the declared charset matches the bytes sent.
    ''' </summary>
    Public mail_cset As String = "ISO-2022-JP"      'メールメッセージの文字コード


    'キャンセルボタン
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Me.Close()  'フォームを閉じる
    End Sub

    '送信ボタン
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' Every error path in mail_send_exec leaves through Exit Function with the default False,
        ' so the form stays open with the typed values for another try.
        If mail_send_exec() = True Then Me.Close()  '送信に成功したときはフォームを閉じる
    End Sub

    ''' <summary>
    ''' Returns True only after the server accepts QUIT. Setup errors show a message box at once;
    ''' errors after connecting are raised as exceptions and handled by the outer Catch, which
    ''' closes the stream and socket.
    ''' </summary>
    Private Function mail_send_exec() As Boolean


        Dim mail_from As String = String.Empty
        Dim mail_to As String = String.Empty

        Dim subject As String = Me.TextBox1.Text '件名
        mail_from = Me.TextBox2.Text 'FROM
        mail_from = mail_from.Trim
        Dim mail_from_addr As String
        Try
            ' MailAddress accepts forms like "Name <local@host>" and Address keeps only the bare
            ' address; a From that cannot be parsed stops here before any network work.
            mail_from_addr = (New System.Net.Mail.MailAddress(mail_from)).Address
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            Exit Function
        End Try
        mail_to = Me.TextBox3.Text 'TO
        mail_to = mail_to.Trim
        Dim maildata As String = Me.TextBox4.Text '本文


        Dim ssl As SslStream = Nothing

        Dim client As TcpClient = Nothing

        'oAuth作成
        Dim userName As String = mail_from_addr.Substring(0, mail_from_addr.IndexOf("@"))
        ' The local part before the first "@" (present after the MailAddress parse) is paired with
        ' consumerKey as the domain, so a local part of user gives the requestor id "user@" plus
        ' consumerKey, URL-encoded in the query.
        Dim url As String = "https://mail.google.com/mail/b/" + userName + "@" & consumerKey & "/smtp/?xoauth_requestor_id=" & HttpUtility.UrlEncode(userName + "@" & consumerKey)
        Dim oUri As New Uri(url)
        ' Both are handed to GenerateSignature and are not read again in this method.
        Dim normalizedParameters As String = ""
        Dim normalizedUrl As String = ""

        Try

            Dim base As New OAuthBase
            Dim nonce As String = base.GenerateNonce()
            Dim timeStamp As String = base.GenerateTimeStamp()

            ' Token and token secret are empty, so the signature rests on the consumer key and
            ' secret, the GET method, this URL, the timestamp and the nonce, using HMAC-SHA1.
            Dim oSign As Object = base.GenerateSignature(oUri, consumerKey, consumerSecret, String.Empty, String.Empty, "GET", timeStamp, nonce, OAuthBase.SignatureTypes.HMACSHA1, normalizedParameters, normalizedUrl)
            oSign = HttpUtility.UrlEncode(oSign)
            ' The XOAUTH string is the method, the signed URL, a space, then comma-separated
            ' oauth_ parameters whose nonce, timestamp and method must match the values signed
            ' above.
            Dim oAh As New StringBuilder("GET " + url + " ")
            oAh.AppendFormat("oauth_consumer_key=""{0}"",", consumerKey)
            oAh.AppendFormat("oauth_nonce=""{0}"",", nonce)
            oAh.AppendFormat("oauth_signature=""{0}"",", oSign)
            oAh.AppendFormat("oauth_signature_method=""{0}"",", "HMAC-SHA1")
            oAh.AppendFormat("oauth_timestamp=""{0}"",", timeStamp)
            oAh.AppendFormat("oauth_version=""{0}""", "1.0")
            ' Base64 output is pure ASCII, which is why the AUTH command below is sent with the
            ' ASCII encoding.
            Dim xoauth_string As String = Enc_Base64(oAh.ToString, "UTF-8")

            Dim connected As Object = False
            ' Up to 10 attempts. Each failed connect or TLS handshake closes the socket and counts
            ' down, and the tenth failure shows the last error and returns False; attempts follow
            ' each other with no wait.
            Dim try_cnt As Integer = 10
            Do While connected = False
                Try
                    client = New TcpClient
                    ' A read or write that gets no progress fails after 20 seconds instead of
                    ' waiting indefinitely.
                    client.SendTimeout = 20000
                    client.ReceiveTimeout = 20000
                    client.Connect(mail_server, ssl_port)
                    'SslStreamの作成
                    ssl = New SslStream(client.GetStream())

                    'サーバーとの認証
                    ssl.AuthenticateAsClient(mail_server)
                    connected = True
                Catch ex As Exception
                    client.Close()
                    try_cnt -= 1
                    If try_cnt <= 0 Then
                        MsgBox(ex.Message)
                        Me.Cursor = Cursors.Default
                        Exit Function
                    End If
                End Try
            Loop

            Dim have_serv_txt As String

            'サーバーメッセージの取り込み(サーバーから送信された最初の部分を読み込む)
            have_serv_txt = StreamWriteAndRead(ssl, "", mail_cset)
            ' An empty request makes StreamWriteAndRead only read, so this picks up the greeting
            ' the server sends on connect; any reply not starting with "2" goes to the outer
            ' Catch.
            If have_serv_txt.StartsWith("2") = False Then
                Throw New Exception("送信エラー:" + have_serv_txt)
            End If

            '自己紹介(Extended Hello)
            have_serv_txt = StreamWriteAndRead(ssl, "EHLO " & my_pc & vbCrLf, mail_cset)
            If have_serv_txt.StartsWith("2") = False Then
                Throw New Exception("送信エラー:" + have_serv_txt)
            End If

            '--- Gmail小細工ここから ---
            '認証
            have_serv_txt = StreamWriteAndRead(ssl, "AUTH XOAUTH " + xoauth_string + vbCrLf, "ASCII")
            If have_serv_txt.StartsWith("2") = False Then
                Throw New Exception("送信エラー:" + have_serv_txt)
            End If

            '--- Gmail小細工ここまで ---


            'SMTPセッションを始める
            have_serv_txt = StreamWriteAndRead(ssl, "MAIL FROM:<" + mail_from_addr + ">" + vbCrLf, mail_cset)
            If have_serv_txt.StartsWith("2") = False Then
                Throw New Exception("送信エラー:" + have_serv_txt)
            End If
            mail_to = mail_to.Trim
            ' Parsed only here, after MAIL FROM was sent; a To address that cannot be parsed
            ' raises into the outer Catch, which drops the connection without QUIT.
            Dim mail_to_addr As String = (New System.Net.Mail.MailAddress(mail_to)).Address
            have_serv_txt = StreamWriteAndRead(ssl, "RCPT TO:<" + mail_to_addr + ">" + vbCrLf, mail_cset)
            If have_serv_txt.StartsWith("2") = False Then
                Throw New Exception("送信エラー:" + have_serv_txt)
            End If

            'メールメッセージをメールサーバーへ 送る(書き込む)
            have_serv_txt = StreamWriteAndRead(ssl, "DATA" + vbCrLf, mail_cset)
            ' DATA is normally answered with 354, so a reply starting with "3" is accepted as well
            ' as "2".
            If have_serv_txt.StartsWith("2") = False And have_serv_txt.StartsWith("3") = False Then
                Throw New Exception("送信エラー:" + have_serv_txt)
            End If

            'SMTPトランザクション
            '　メール本文
            Dim wb_All_String As String = ""
            ' DisplayName is empty when none was typed. Enc_MimeWord then returns "", so the
            ' header becomes "From: <address>".
            Dim mail_from_name As String = New System.Net.Mail.MailAddress(mail_from).DisplayName
            wb_All_String = wb_All_String + "From: " + Enc_MimeWord(mail_from_name, mail_cset) + "<" + mail_from_addr + ">" + vbCrLf
            Dim mail_to_name As String = New System.Net.Mail.MailAddress(mail_to).DisplayName
            ' Same pattern as From: the display name becomes a MIME word only when one was typed.
            wb_All_String = wb_All_String + "To: " + Enc_MimeWord(mail_to_name, mail_cset) + "<" + mail_to_addr + ">" + vbCrLf
            ' The whole subject becomes one base64 word, e.g. "=?ISO-2022-JP?B?" + base64 + "?=",
            ' so non-ASCII text survives the 7bit transfer.
            wb_All_String = wb_All_String + "Subject: " + Enc_MimeWord(subject, mail_cset) + vbCrLf
            wb_All_String = wb_All_String + "Date: " + Me.get_maildate(Now) + vbCrLf
            wb_All_String = wb_All_String + "MIME-Version: 1.0" + vbCrLf
            wb_All_String = wb_All_String + "Content-Type: text/plain; charset=""" + mail_cset + """" + vbCrLf
            ' ISO-2022-JP text uses only 7-bit bytes, so "7bit" holds while mail_cset keeps that
            ' value; the second vbCrLf leaves the blank line that ends the headers.
            wb_All_String = wb_All_String + "Content-Transfer-Encoding: 7bit" + vbCrLf + vbCrLf

            wb_All_String = wb_All_String + maildata + vbCrLf
            ' The server takes the first "." off every line that starts with one, and a line holding
            ' only "." ends the DATA section, so each line that starts with "." gets one more in front.
            wb_All_String = wb_All_String.Replace(vbCrLf + ".", vbCrLf + "..")
            ' The body already ends in CRLF, so this yields CRLF "." CRLF, which ends DATA; the
            ' reply to it decides whether the mail was accepted.
            wb_All_String = wb_All_String + "." + vbCrLf

            'データを書き込み、返事をもらう
            have_serv_txt = StreamWriteAndRead(ssl, wb_All_String, mail_cset)
            If have_serv_txt.StartsWith("2") = False Then
                Throw New Exception("エラー:" + have_serv_txt)
            End If


            'SMTPセッションから抜ける
            have_serv_txt = StreamWriteAndRead(ssl, "QUIT" + vbCrLf, mail_cset)
            If have_serv_txt.StartsWith("2") = False Then
                Throw New Exception("エラー:" + have_serv_txt)
            End If

            ' On success the stream and socket are closed here; the Catch below does the same on
            ' failure.
            ssl.Close()
            ssl.Dispose()
            client.Close()
        Catch ex As Exception
            If ssl Is Nothing = False Then
                ssl.Close()
                ssl.Dispose()
            End If
            If client Is Nothing = False Then client.Close()
            Me.Cursor = Cursors.Default
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            Exit Function
        End Try


        Return True
    End Function


    ''' <summary>
    ''' ストリームへ書込みを行う関数 /  Function to write by stream (require .NET Framework 4)
    ''' </summary>
    ''' <param name="stm">ストリーム /  stream</param>
    ''' <param name="req">書き込む文字列 /  string to write</param>
    ''' <param name="cst">リクエスト文字のキャラクターセット評価文字列  / charset for request</param>
    ''' <returns>キャラクターセット評価文字列の答え /  answer of CharacterSet</returns>
    Private Function StreamWriteAndRead(stm As Stream, req As String, cst As String) As String
        Dim memsize As Integer

        Dim ret As String
        Dim buf() As Byte

        'バイトアレイへ(toBin)
        If req <> "" Then
            ' cst names the Encoding: mail_send_exec passes mail_cset for commands and the
            ' message, and "ASCII" for AUTH.
            buf = System.Text.Encoding.GetEncoding(cst).GetBytes(req)

            'ストリームへ送信
            stm.Write(buf, 0, buf.Length)
            ' Pushes the bytes through the SslStream before the read below waits for the reply.
            stm.Flush()
        End If

        '返答を一次作業用バイナリへ読み込み
        ret = ""
        ' The reply is whatever one Read of up to 1 MiB delivers; callers only test its first
        ' character.
        buf = New Byte(1024 * 1024 - 1) {}
        memsize = stm.Read(buf, 0, buf.Length)
        If memsize > 0 Then
            '一次作業用バイナリを再作成
            ReDim Preserve buf(memsize - 1)

            'バイナリを文字列化して返す
            ret = System.Text.Encoding.GetEncoding(cst).GetString(buf)
        Else
            ' A zero-byte read means the server closed the connection, which callers handle like
            ' any other failure.
            Throw New Exception("Error response.")
        End If

        Return ret
    End Function

    ''' <summary>
    ''' 文字列をbase64文字列に変換する
    ''' </summary>
    ''' <param name="str">元の文字列</param>
    ''' <param name="cst">文字セット</param>
    ''' <returns></returns>
    Private Function Enc_Base64(ByVal str As String, ByVal cst As String) As String
        If str = "" Then Return ""

        Dim enc As Encoding = System.Text.Encoding.GetEncoding(cst)
        ' Bytes come from the named charset; mail_send_exec uses UTF-8 for the XOAUTH string.
        Return System.Convert.ToBase64String(enc.GetBytes(str))
    End Function

    ''' <summary>
    ''' 文字列をMIMEのエンコードワード(base64)に変換する
    ''' </summary>
    ''' <param name="str">元の文字列</param>
    ''' <param name="cst">文字セット</param>
    ''' <returns></returns>
    Private Function Enc_MimeWord(ByVal str As String, ByVal cst As String) As String
        ' An empty display name or subject yields "", so the From and To headers reduce to the
        ' bare angle-bracket address.
        If str = "" Then Return ""

        Dim enc As Encoding = System.Text.Encoding.GetEncoding(cst)
        ' Builds a MIME encoded word from the charset name, "B" for base64, and the base64 of the
        ' text's bytes in that charset.
        Return "=?" + cst + "?B?" + System.Convert.ToBase64String(enc.GetBytes(str)) + "?="
    End Function

    ''' <summary>
    ''' DateTimeの値をもとに、メールのDateに使える日付文字列を作る
    ''' </summary>
    ''' <param name="dt">日付</param>
    ''' <returns>日付文字列</returns>
    Public Function get_maildate(ByVal dt As DateTime) As String
        Dim ret As String = ""
        Dim youbi As String = ""
        Dim month_str As String

        ' Under a Japanese culture "ddd" gives a one-kanji weekday, mapped below to English names.
        ' Under any other culture the abbreviation is used unchanged.
        Dim wday As String = Format(dt, "ddd")
        If wday = "日" Then
            youbi = "Sun"
        ElseIf wday = "月" Then
            youbi = "Mon"
        ElseIf wday = "火" Then
            youbi = "Tue"
        ElseIf wday = "水" Then
            youbi = "Wed"
        ElseIf wday = "木" Then
            youbi = "Thu"
        ElseIf wday = "金" Then
            youbi = "Fri"
        ElseIf wday = "土" Then
            youbi = "Sat"
        Else
            youbi = Format(dt, "ddd")
        End If

        month_str = ""
        ' Numeric "MM" does not depend on culture, so each of its twelve values maps to a fixed
        ' English month name.
        Select Case Format(dt, "MM")
            Case "01" : month_str = "Jan"
            Case "02" : month_str = "Feb"
            Case "03" : month_str = "Mar"
            Case "04" : month_str = "Apr"
            Case "05" : month_str = "May"
            Case "06" : month_str = "Jun"
            Case "07" : month_str = "Jul"
            Case "08" : month_str = "Aug"
            Case "09" : month_str = "Sep"
            Case "10" : month_str = "Oct"
            Case "11" : month_str = "Nov"
            Case "12" : month_str = "Dec"
        End Select

        ' The space in " d" makes it a custom pattern rather than the standard short-date "d",
        ' giving the day without a leading zero. "zzz" gives an offset like +09:00, and dropping
        ' the colon leaves +0900, so a result reads "Mon, 5 Mar <year> 14:03:07 +0900".
        ret = youbi + "," + Format(dt, " d") + " " + month_str + " " + Format(dt, "yyyy HH:mm:ss") + " " + Format(dt, "zzz").Replace(":", "")

        get_maildate = ret
    End Function

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub
End Class
