Imports System.Diagnostics
Imports System.Globalization
Imports System.Threading
Imports System.Windows.Forms
Imports Xunit
Imports GmailでOAuth

''' <summary>
''' Runs Form1 under the ja-JP culture, through its Cancel button, and as a separate process whose
''' window title is looked up on the X display.
''' </summary>
Public Class Form1Test
    <Fact>
    Public Sub MailDateIsInEnglishUnderJapanese()
        Dim saved As CultureInfo = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New CultureInfo("ja-JP")
        Try
            Dim dt As New DateTime(2026, 12, 1, 10, 0, 0)
            Dim offset As TimeSpan = TimeZoneInfo.Local.GetUtcOffset(dt)
            ' Day and month names stay English whatever the culture; the sign is added by hand
            ' because the custom "hhmm" format drops it, so UTC−5 gives "-0500" and UTC+9 "+0900".
            Dim expected As String = "Tue, 1 Dec 2026 10:00:00 " + If(offset < TimeSpan.Zero, "-", "+") + offset.ToString("hhmm")
            Using form As New Form1
                Assert.Equal(expected, form.get_maildate(dt))
            End Using
        Finally
            ' Restored in Finally so a failing assertion doesn't leave ja-JP for the next test.
            Thread.CurrentThread.CurrentCulture = saved
        End Try
    End Sub

    <Fact>
    Public Sub CancelClosesTheForm()
        Dim form As New Form1
        ' Shown first because PerformClick raises Click only when the button is visible and
        ' enabled.
        form.Show()
        CType(form.Controls("Button2"), Button).PerformClick()
        Assert.True(form.IsDisposed)
    End Sub

    <Fact>
    Public Sub ProgramOpensItsWindow()
        Dim program As Process = Process.Start(New ProcessStartInfo("mono", """" + GetType(Form1).Assembly.Location + """") With {.UseShellExecute = False})
        Try
            Dim found As Boolean = False
            ' Polls every 500 ms for up to about 30 s; the window title appears in double quotes
            ' in the xwininfo tree.
            For i As Integer = 1 To 60
                Thread.Sleep(500)
                Dim xwininfo As Process = Process.Start(New ProcessStartInfo("xwininfo", "-root -tree") With {.UseShellExecute = False, .RedirectStandardOutput = True})
                found = xwininfo.StandardOutput.ReadToEnd().Contains("""GmailでOauth SMTPS送信""")
                If found Then Exit For
            Next
            Assert.True(found)
            Assert.False(program.HasExited)
        Finally
            If Not program.HasExited Then program.Kill()
        End Try
    End Sub
End Class
