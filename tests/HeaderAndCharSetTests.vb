''' <summary>
''' Covers charset choice in qqCharSet and the regex helpers that pull fields out of header text.
''' The detection cases pick the first charset that can hold every character. So Cyrillic text gets
''' iso-8859-5, even though koi8-r can also hold it.
''' </summary>
Public Class HeaderAndCharSetTests

    <Fact>
    Public Sub DetectEncodingTakesTheFirstCharsetThatHoldsTheText()
        Dim cs As New qqCharSet()
        Assert.Equal("us-ascii", cs.DetectEncoding("hello"))
        Assert.Equal("iso-8859-1", cs.DetectEncoding("café"))
        Assert.Equal("gb2312", cs.DetectEncoding("中文"))
        Assert.Equal("iso-8859-5", cs.DetectEncoding("Привет"))
    End Sub

    <Fact>
    Public Sub IsValidCharSetChecksACharset()
        Dim cs As New qqCharSet()
        Assert.True(cs.IsValidCharSet("koi8-r", "Привет"))
        Assert.False(cs.IsValidCharSet("iso-8859-1", "Привет"))
        Assert.False(cs.IsValidCharSet("no-such-charset", "x"))
        ' An empty charset name counts as valid, while an unknown name does not.
        Assert.True(cs.IsValidCharSet("", "x"))
    End Sub

    <Fact>
    Public Sub HeaderFieldsAreRead()
        Dim header As String = "Content-Type: multipart/mixed; boundary=""=_x""" & vbCrLf & "Content-Transfer-Encoding: base64" & vbCrLf
        Assert.Equal("base64", GetEncoding(header))
        Assert.Equal("multipart/mixed", getContentType(header))
        ' A quoted boundary comes back without its quotes; an unquoted one is read up to the line
        ' end.
        Assert.Equal("=_x", GetBoundary(header))
        Assert.Equal("abc", GetBoundary("Content-Type: multipart/mixed; boundary=abc" & vbCrLf))
        Assert.Equal("hi", GetLineString("^Subject:\s*(?<sReturn>\S*)", "Subject: hi" & vbCrLf))
        ' GetString matches across line breaks and ignores case, as the lowercase pattern finds
        ' uppercase tags.
        Assert.Equal("a" & vbCrLf & "b", GetString("<p>(?<sReturn>.*)</p>", "<P>a" & vbCrLf & "b</P>"))
    End Sub

    <Fact>
    Public Sub ContentTypeIsPlainTextWhenNoneIsGiven()
        Assert.Equal("text/plain", getContentType(""))
        Assert.Equal("text/plain", getContentType("Subject: hi" & vbCrLf))
    End Sub

End Class
