Imports Xunit
Imports GmailでOAuth

'the forms and the culture that the tests set belong to one thread at a time
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class OAuthBaseTest
    <Fact>
    Public Sub SignsTheSpecificationExample()
        Dim parameters As String = "", url As String = ""
        ' Query parameters file and size plus a token and token secret, so both halves of the HMAC
        ' key are non-empty.
        Dim signature As String = New OAuthBase().GenerateSignature(New Uri("http://photos.example.net/photos?file=vacation.jpg&size=original"), "dpf43f3p2l4k3l03", "kd94hf93k423kf44", "nnch734d00sl2jdk", "pfkkdhi9sl3r4s00", "GET", "1191242096", "kllo9940pd9333jh", OAuthBase.SignatureTypes.HMACSHA1, parameters, url)
        Assert.Equal("tR3+Ty81lMeYAr/Fid0kMTYa/WM=", signature)
    End Sub

    <Fact>
    Public Sub NormalizesAnEncodedQueryAndAPort()
        Dim parameters As String = "", url As String = ""
        ' Call lets a method on a New expression run as a statement; the mixed-case host, port
        ' 8443 and escaped "%40" exercise normalization, and the empty token leaves out
        ' oauth_token.
        Call New OAuthBase().GenerateSignature(New Uri("https://Mail.Google.com:8443/mail/b/user@yourdomain.example/smtp/?xoauth_requestor_id=user%40yourdomain.example"), "yourdomain.example", "secret", "", "", "GET", "1", "n", OAuthBase.SignatureTypes.HMACSHA1, parameters, url)
        ' "%40" is decoded and escaped again, and xoauth_requestor_id sorts last because "x"
        ' follows "o".
        Assert.Equal("oauth_consumer_key=yourdomain.example&oauth_nonce=n&oauth_signature_method=HMAC-SHA1&oauth_timestamp=1&oauth_version=1.0&xoauth_requestor_id=user%40yourdomain.example", parameters)
        ' Host lower-cased, the non-default port kept, the query dropped, and "@" in the path left
        ' as it is.
        Assert.Equal("https://mail.google.com:8443/mail/b/user@yourdomain.example/smtp/", url)
    End Sub
End Class
