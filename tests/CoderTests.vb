''' <summary>
''' Tests the Coder helpers in both directions: decoding bodies by transfer encoding, decoding RFC
''' 2047 encoded words in headers, and Quoted-Printable encoding of bodies and header values. Each
''' test compares exact strings, so the tests fix where lines break and how long encoded words are,
''' as well as the bytes produced.
''' </summary>
Public Class CoderTests

    <Fact>
    Public Sub DecodeBodyDecodesByTransferEncoding()
        ' The soft line break "=" plus CRLF is removed, "=3D" becomes "=", and "+" is kept as it
        ' is.
        Assert.Equal("x=y+z C++ softbreak", Coder.DecodeBody("x=3Dy+z C++ soft=" & vbCrLf & "break", "Quoted-Printable"))
        ' The expected value holds one character per decoded byte, so bytes C3 and A9 stay as two
        ' separate characters.
        Assert.Equal("caf" & ChrW(&HC3) & ChrW(&HA9), Coder.DecodeBody("Y2Fmw6k=", "base64"))
        Assert.Equal(ChrW(&H80) & ChrW(&H9F), Coder.DecodeBody("gJ8=", "base64"))
    End Sub

    <Fact>
    Public Sub DecodeBodyPassesOtherEncodingsAsTheyAre()
        Assert.Equal("a=3Db", Coder.DecodeBody("a=3Db", "8bit"))
        Assert.Equal("a=3Db", Coder.DecodeBody("a=3Db", ""))
    End Sub

    <Fact>
    Public Sub DecodeHeaderDecodesQAndBWords()
        Assert.Equal("Hello W" & ChrW(&HF6) & "rld", Coder.DecodeHeader("=?iso-8859-1?Q?Hello_W=F6rld?="))
        Assert.Equal("hello", Coder.DecodeHeader("=?UTF-8?B?aGVsbG8=?="))
        ' In a Q word "_" stands for a space, while an encoded =5F gives a literal underscore.
        Assert.Equal("a_b c", Coder.DecodeHeader("=?UTF-8?Q?a=5Fb_c?="))
    End Sub

    <Fact>
    Public Sub DecodeHeaderKeepsPlainTextInPlaceAndJoinsAdjacentWords()
        ' Whitespace between two adjacent encoded words is dropped, but the plain text around them
        ' stays where it was.
        Assert.Equal("Re: hello world!", Coder.DecodeHeader("Re: =?UTF-8?B?aGVsbG8=?=   =?UTF-8?Q?_world?=!"))
    End Sub

    <Fact>
    Public Sub DecodeHeaderLeavesPlainTextAndNamesAnEmptyOne()
        Assert.Equal("Plain subject", Coder.DecodeHeader("Plain subject"))
        Assert.Equal("none", Coder.DecodeHeader(""))
    End Sub

    <Fact>
    Public Sub QPEncodeEncodesBytesAndBreaksLongLines()
        Assert.Equal("caf=C3=A9 =3D x", Coder.QPEncode("café = x"))
        Dim lines() As String = Split(Coder.QPEncode(New String("a"c, 100)), vbCrLf)
        ' Each line takes 71 characters plus a soft-break "=", so the 100 characters split as 71
        ' then 29.
        Assert.Equal(New String("a"c, 71) & "=", lines(0))
        Assert.Equal(New String("a"c, 29), lines(1))
    End Sub

    <Fact>
    Public Sub QPEncodeKeepsATrailingSpaceWithASoftBreak()
        ' The space before the line end is kept by closing that line with a soft break, then the
        ' original CRLF follows.
        Assert.Equal("a =" & vbCrLf & vbCrLf & "b", Coder.QPEncode("a " & vbCrLf & "b"))
    End Sub

    <Fact>
    Public Sub QPEncodeHeaderMakesAQWord()
        Assert.Equal("=?UTF-8?Q?caf=C3=A9_au_lait?=", Coder.QPEncodeHeader("café au lait", "UTF-8"))
        Assert.Equal("=?UTF-8?Q?=C3=A9=3F_a=5Fb?=", Coder.QPEncodeHeader("é? a_b", "UTF-8"))
    End Sub

    <Fact>
    Public Sub QPEncodeHeaderSplitsALongValueIntoWords()
        Dim words() As String = Split(Coder.QPEncodeHeader(New String("b"c, 80), "UTF-8"), "   ")
        ' Here the first word carries 59 payload characters and the rest goes into a second word,
        ' so 80 becomes 59 plus 21, joined by three spaces.
        Assert.Equal("=?UTF-8?Q?" & New String("b"c, 59) & "?=", words(0))
        Assert.Equal("=?UTF-8?Q?" & New String("b"c, 21) & "?=", words(1))
    End Sub

End Class
