''' <summary>
''' Tests that MsgData builds a complete article: header lines in a fixed order, a blank line, the
''' body, then a closing dot line. Properties set before the call decide the optional parts.
''' References appears only when isRef is set, and a Message-ID is generated when none is given.
''' Other tests cover non-ASCII encoding, the date under another culture and time zone, and how line
''' breaks and leading dots in the input are handled.
''' </summary>
Public Class MsgToPostTests

    <Fact>
    Public Sub MsgDataComposesAnArticle()
        Dim msg As New MsgToPost()
        msg.FromName = "Ann"
        msg.FromEmail = "ann@example.org"
        msg.Subject = "Hi"
        msg.NewsGroup = "alt.test"
        msg.Domain = "example.org"
        msg.isRef = True
        msg.Reference = "<1@example.org>"
        msg.TextContent = "Hello"
        Dim article As String = msg.MsgData()
        Dim lines() As String = Split(article, vbCrLf)
        ' A plain name is quoted, with no space before the angle-bracketed address.
        Assert.Equal("From: ""Ann""<ann@example.org>", lines(0))
        Assert.Equal("Subject: Hi", lines(1))
        Assert.StartsWith("Date: ", lines(2))
        Assert.Equal("Newsgroups: alt.test", lines(3))
        Assert.Equal("References: <1@example.org>", lines(4))
        ' When MessageId is not set, the ID is 32 lowercase hex digits at the given Domain.
        Assert.Matches("^Message-ID: <[0-9a-f]{32}@example\.org>$", lines(5))
        Assert.Equal("Path: example.org", lines(6))
        Assert.StartsWith("X-Mailer: ", lines(7))
        Assert.EndsWith(vbCrLf & vbCrLf & "Hello" & vbCrLf & "." & vbCrLf, article)
    End Sub

    <Fact>
    Public Sub MsgDataEncodesNonAsciiNameSubjectAndBody()
        Dim msg As New MsgToPost()
        msg.FromName = "Zoë"
        msg.FromEmail = "z@example.org"
        msg.Subject = "café"
        msg.MessageId = "<m@example.org>"
        msg.TextContent = "né"
        Dim article As String = msg.MsgData()
        ' A non-ASCII name becomes a Q encoded word, and a space then separates it from the
        ' address, unlike the quoted form.
        Assert.Contains("From: =?UTF-8?Q?Zo=C3=AB?= <z@example.org>" & vbCrLf, article)
        Assert.Contains("Subject: =?UTF-8?Q?caf=C3=A9?=" & vbCrLf, article)
        Assert.Contains("Message-ID: <m@example.org>" & vbCrLf, article)
        Assert.DoesNotContain("References:", article)
        ' A non-ASCII body is sent as Quoted-Printable, and the last header names that transfer
        ' encoding.
        Assert.EndsWith("Content-transfer-encoding: Quoted-Printable" & vbCrLf & vbCrLf & "n=C3=A9" & vbCrLf & "." & vbCrLf, article)
    End Sub

    <Fact>
    Public Sub MsgDataWritesTheDateInEnglishWithTheWholeOffset()
        Dim tz As String = Environment.GetEnvironmentVariable("TZ")
        Dim culture As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture
        ' TZ is changed and cached zone data cleared, so the local offset becomes a half-hour one.
        ' The German culture checks that the date still has three-letter day and month names and a
        ' +0530 offset.
        Environment.SetEnvironmentVariable("TZ", "Asia/Kolkata")
        TimeZoneInfo.ClearCachedData()
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Dim lines() As String = Split(New MsgToPost().MsgData(), vbCrLf)
            Assert.Matches("^Date: [A-Z][a-z]{2}, \d{1,2} [A-Z][a-z]{2} \d{4} \d\d:\d\d:\d\d \+0530$", lines(2))
        Finally
            Globalization.CultureInfo.CurrentCulture = culture
            Environment.SetEnvironmentVariable("TZ", tz)
            TimeZoneInfo.ClearCachedData()
        End Try
    End Sub

    <Fact>
    Public Sub MsgDataKeepsHeadersOnOneLineAndStuffsDots()
        Dim msg As New MsgToPost()
        msg.FromName = "A<b>;c"
        msg.FromEmail = "a@example.org"
        msg.Subject = "one" & vbCrLf & "Newsgroups: evil"
        msg.TextContent = ".first" & vbCrLf & ".second"
        Dim article As String = msg.MsgData()
        ' Angle brackets and the semicolon are dropped from the name. The CRLF in the subject
        ' becomes two spaces, so no extra header line appears.
        Assert.StartsWith("From: ""Abc""<a@example.org>" & vbCrLf & "Subject: one  Newsgroups: evil" & vbCrLf, article)
        ' Body lines that start with a dot get a second dot, so only the final lone dot ends the
        ' article.
        Assert.EndsWith(vbCrLf & vbCrLf & "..first" & vbCrLf & "..second" & vbCrLf & "." & vbCrLf, article)
    End Sub

End Class
