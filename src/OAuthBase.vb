Imports System.Text
Imports System.Web
Imports System.Security.Cryptography

''' <summary>
''' OAuth 1.0 の署名 (HMAC-SHA1) を作るクラス / OAuth 1.0 signature (RFC 5849 section 3.4)
''' </summary>
Public Class OAuthBase

    Public Enum SignatureTypes
        HMACSHA1
    End Enum

    'RFC 3986 で符号化しない文字
    Private Const unreservedChars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789-._~"

    ''' <summary>
    ''' RFC 3986 のパーセント符号化 (UTF-8、%XX は大文字)
    ''' </summary>
    Private Function UrlEncode(ByVal value As String) As String
        ' Works on the UTF-8 bytes, so a non-ASCII character becomes several escapes, e.g. "é" (C3
        ' A9) gives "%C3%A9", and a space gives "%20", never "+".
        Dim sb As New StringBuilder
        For Each b As Byte In Encoding.UTF8.GetBytes(value)
            ' ChrW of a byte of 128 or above is a Latin-1 character outside the unreserved set, so
            ' every byte of a multi-byte sequence is escaped.
            If unreservedChars.IndexOf(ChrW(b)) >= 0 Then
                sb.Append(ChrW(b))
            Else
                ' X2 gives two upper-case hex digits, so "@" (0x40) becomes "%40".
                sb.Append("%" + b.ToString("X2"))
            End If
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' 呼び出しごとに新しい乱数のnonce
    ''' </summary>
    Public Function GenerateNonce() As String
        ' 32 hex digits without hyphens, so the nonce needs no escaping.
        Return Guid.NewGuid().ToString("N")
    End Function

    ''' <summary>
    ''' 1970-01-01 UTC からの秒数
    ''' </summary>
    Public Function GenerateTimeStamp() As String
        ' Whole seconds as plain decimal digits, e.g. "1191242096".
        Return DateTimeOffset.UtcNow.ToUnixTimeSeconds().ToString
    End Function

    ''' <summary>
    ''' 署名を作る。normalizedRequestParameters と normalizedUrl には署名に使った正規化後の値を返す
    ''' </summary>
    ''' <returns>HMAC-SHA1 署名 (Base64)</returns>
    Public Function GenerateSignature(ByVal url As Uri, ByVal consumerKey As String, ByVal consumerSecret As String, ByVal token As String, ByVal tokenSecret As String, ByVal httpMethod As String, ByVal timeStamp As String, ByVal nonce As String, ByVal signatureType As SignatureTypes, ByRef normalizedRequestParameters As String, ByRef normalizedUrl As String) As String
        'URLのクエリとoauth_パラメータを集める
        Dim parameters As New List(Of KeyValuePair(Of String, String))
        ' Query pairs are decoded here, "+" included as a space, so that UrlEncode below
        ' re-escapes them uniformly; a pair with no "=" gets an empty value.
        For Each pair As String In url.Query.TrimStart("?"c).Split(New Char() {"&"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim nv() As String = pair.Split(New Char() {"="c}, 2)
            parameters.Add(New KeyValuePair(Of String, String)(HttpUtility.UrlDecode(nv(0)), If(nv.Length > 1, HttpUtility.UrlDecode(nv(1)), "")))
        Next
        parameters.Add(New KeyValuePair(Of String, String)("oauth_consumer_key", consumerKey))
        parameters.Add(New KeyValuePair(Of String, String)("oauth_nonce", nonce))
        parameters.Add(New KeyValuePair(Of String, String)("oauth_signature_method", "HMAC-SHA1"))
        parameters.Add(New KeyValuePair(Of String, String)("oauth_timestamp", timeStamp))
        parameters.Add(New KeyValuePair(Of String, String)("oauth_version", "1.0"))
        ' An empty or Nothing token adds no oauth_token field, since VB compares Nothing as equal
        ' to "".
        If token <> "" Then parameters.Add(New KeyValuePair(Of String, String)("oauth_token", token))

        '符号化してから名前、値の順に並べる
        Dim encoded As List(Of KeyValuePair(Of String, String)) = parameters.ConvertAll(Function(p) New KeyValuePair(Of String, String)(UrlEncode(p.Key), UrlEncode(p.Value)))
        ' Sorting compares the escaped forms ordinally, by name and then by value for repeated
        ' names, so "oauth_…" sorts before "xoauth_…".
        encoded.Sort(Function(a, b) If(a.Key = b.Key, String.CompareOrdinal(a.Value, b.Value), String.CompareOrdinal(a.Key, b.Key)))
        normalizedRequestParameters = String.Join("&", encoded.ConvertAll(Function(p) p.Key + "=" + p.Value))

        normalizedUrl = url.Scheme.ToLower + "://" + url.Host.ToLower
        If Not url.IsDefaultPort Then normalizedUrl += ":" + url.Port.ToString
        normalizedUrl += url.AbsolutePath

        ' The parameter string is escaped again as a whole, so its "=" and "&" become "%3D" and
        ' "%26"; after escaping everything is ASCII, which the ASCII encoding below relies on.
        Dim signatureBase As String = httpMethod.ToUpper + "&" + UrlEncode(normalizedUrl) + "&" + UrlEncode(normalizedRequestParameters)
        ' The key is both secrets escaped and joined by "&"; with no token secret pass "", which
        ' gives a key ending in "&".
        Using hmac As New HMACSHA1(Encoding.ASCII.GetBytes(UrlEncode(consumerSecret) + "&" + UrlEncode(tokenSecret)))
            Return Convert.ToBase64String(hmac.ComputeHash(Encoding.ASCII.GetBytes(signatureBase)))
        End Using
    End Function
End Class
