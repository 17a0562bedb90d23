Imports System.Text.RegularExpressions

Public Class Coder
    ''' <summary>
    ''' Registers the code-page encoding provider once, before any member of the class runs, so
    ''' encodings outside the runtime's built-in set can be resolved.
    ''' </summary>
    Shared Sub New()
        System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
    End Sub

#Region "called by Outside...."

    ''' <summary>
    ''' 编码体的转码
    ''' </summary>
    Public Shared Function DecodeBody(ByVal fBody As String, ByVal fEncodingType As String) As String
        If fEncodingType = "" Then
            Return fBody
        Else
            '8 BIT 好象什么都不用做ASCII BINARY 7BIT都作为ASCII
            If fEncodingType.ToLower.IndexOf("quoted-printable") <> -1 Then
                Return QPDecode(fBody)
            ElseIf fEncodingType.ToLower.IndexOf("base64") <> -1 Then
                Return Base64Decode(fBody)
            Else
                Return fBody
            End If
        End If

    End Function

    ''' <summary>
    ''' 对Subject 和附件的名字进行解码
    ''' </summary>
    Public Shared Function DecodeHeader(ByVal fHeader As String) As String
        ' Null and empty input both yield the literal text "none" rather than an empty string.
        If fHeader = Nothing Or fHeader = "" Then
            Return "none"
        Else
            Dim strReg As String
            ' Matches encoded words such as =?charset?Q?text?=; the charset is consumed but not
            ' captured, so decoding depends only on the B or Q letter.
            strReg = "\=\?\S*?\?(?<strEncode>[BQ])\?(?<strback>.*?)\?\="
            Dim mc As Match = Regex.Match(fHeader, strReg, RegexOptions.IgnoreCase Or RegexOptions.Compiled Or RegexOptions.Singleline)
            Dim strEncoding As String = ""
            Dim tmpstr As String
            Dim strbuilder As New System.Text.StringBuilder
            Dim intHeaderCount As Integer = 0
            Dim intLast As Integer = 0
            Do While mc.Success
                '词前的普通文本按原位置保留；两个编码词之间只有空白时去掉
                tmpstr = fHeader.Substring(intLast, mc.Index - intLast)
                ' For example "Re: =?x?Q?a?= =?x?Q?b?=" gives "Re: ab": the first gap "Re: " is
                ' kept, and the lone space between the two words is dropped.
                If intHeaderCount = 0 Or tmpstr.Trim <> "" Then strbuilder.Append(tmpstr)

                intHeaderCount = intHeaderCount + 1
                strEncoding = mc.Groups("strEncode").Value
                tmpstr = mc.Groups("strback").Value
                strbuilder.Append(GetDecoded(strEncoding, tmpstr))
                ' Moving past the whole match means the next pass copies only the gap before the
                ' next word, and the text after the last word is added once the loop ends.
                intLast = mc.Index + mc.Length

                mc = mc.NextMatch
            Loop
            Dim strNormal As String
            strNormal = fHeader.Substring(intLast)
            ' Quotes are stripped only when at least one word was decoded; if the result is empty,
            ' the raw header is returned instead.
            If intHeaderCount > 0 Then
                strNormal = strbuilder.ToString() & strNormal
                strNormal = Replace(strNormal, """", "") '推掉双引号
                If strNormal <> "" Then
                    Return (strNormal)
                Else
                    Return (fHeader)
                End If
            Else
                '不是编码的东西。
                Return (fHeader)
            End If
        End If
    End Function


#End Region


#Region "called by inside"
    ''' <summary>
    ''' In header words an underscore stands for a space, so Q text has underscores replaced before
    ''' the shared quoted-printable decoder runs; a letter other than B or Q yields an empty string.
    ''' </summary>
    Public Shared Function GetDecoded(ByVal fEncoding As String, ByVal fstr As String) As String
        If fstr = "" Then Return ""
        Dim strReturn As String = ""
        If fEncoding.ToLower.Trim = "q" Then
            strReturn = Replace(fstr, "_", " ")
            strReturn = Coder.QPDecode(strReturn)
        ElseIf fEncoding.ToLower.Trim = "b" Then
            strReturn = Coder.Base64Decode(fstr)
        End If
        Return (strReturn)
    End Function

    '“=”号紧靠“换行符”的编码体的解码成 "="，从编码体电子邮件原文，解成邮件客户端HTML代码。
    Public Shared Function QPDecode(ByVal fstrInput As String) As String
        ' Removes soft line breaks, an "=" followed by any non-word characters such as spaces or
        ' CR up to a LF, so "ab=" CRLF "cd" becomes "abcd".
        Dim strReg As String = "\=\W*\n"
        Dim strNewStr As String
        strNewStr = Regex.Replace(fstrInput, strReg, "", RegexOptions.Compiled Or RegexOptions.Singleline)
        Dim intHexChar1, intHexChar2 As Integer
        ' VB sizes by upper bound, so this is one byte longer than the input; decoding never
        ' yields more bytes than characters, and unused slots stay zero.
        Dim ReturnByte(strNewStr.Length) As Byte
        Dim intOutlen As Integer = 0
        Dim arrChar As Byte() = System.Text.Encoding.ASCII.GetBytes(strNewStr)
        Dim tmpByte As Integer
        Dim tmpInt As Integer
        Dim i As Integer
        For i = 0 To arrChar.Length - 1
            tmpByte = arrChar(i)
            ' An "=" counts as an escape only when two characters follow it, so "=41" gives byte
            ' 0x41 while an "=" in the last two positions is copied literally.
            If tmpByte = Asc("=") And i < arrChar.Length - 2 Then
                i = i + 1
                intHexChar1 = arrChar(i)
                i = i + 1
                intHexChar2 = arrChar(i)
                tmpInt = CInt(Val("&H" & Chr(intHexChar1) & Chr(intHexChar2)))
                ReturnByte(intOutlen) = CByte(tmpInt)
                intOutlen += 1
            Else
                ReturnByte(intOutlen) = CByte(tmpByte)
                intOutlen += 1
            End If
        Next
        ' Latin1 maps each byte to the character with the same code, one character per byte;
        ' trimming Chr(0) drops the zero-filled tail and any decoded =00 at either end.
        QPDecode = System.Text.Encoding.Latin1.GetString(ReturnByte).Trim(Chr(0))
    End Function

    Public Shared Function Base64Decode(ByVal fInput As String) As String
        ' FromBase64String throws FormatException on invalid input; each byte becomes the
        ' character with the same code, as in QPDecode.
        Dim arrBytes As Byte() = System.Convert.FromBase64String(fInput)
        Dim bytValue As Byte
        Dim strBuilder As New System.Text.StringBuilder
        For Each bytValue In arrBytes
            strBuilder.Append(ChrW(bytValue))
        Next
        Base64Decode = strBuilder.ToString
    End Function

    Public Shared Function QPEncode(ByVal strInput As String) As String
        '只是正文体的编码，不包括头部的编码
        Dim bytetmp As Integer
        Dim hexstr As String = ""
        Dim i, outLen, intLinelen As Integer
        Dim strBuilder As New System.Text.StringBuilder
        outLen = 0
        intLinelen = 70

        Dim myByte As Byte()
        '直接使用Ascii ＝=127之间的，其他的转换为=XX
        myByte = System.Text.Encoding.UTF8.GetBytes(strInput)

        For i = 0 To myByte.Length - 1
            If outLen > intLinelen Then
                strBuilder.Append("=" & vbCrLf)
                outLen = 0
            End If
            bytetmp = myByte(i)
            ' Printable ASCII 33 to 126 except "=" passes and counts one; CR and LF pass and reset
            ' the count; tab and space pass uncounted; any other byte becomes "=" plus two hex
            ' digits, so "é" (UTF-8 C3 A9) becomes "=C3=A9" and counts six.
            If bytetmp < 33 Or bytetmp = 61 Or bytetmp > 126 Then
                If bytetmp = 10 Or bytetmp = 13 Then
                    strBuilder.Append(Chr(bytetmp))
                    outLen = 0
                Else
                    If bytetmp = 9 Or bytetmp = 32 Then
                        strBuilder.Append(Chr(bytetmp))
                    Else
                        hexstr = Hex(bytetmp)
                        If hexstr.Length = 1 Then hexstr = "0" & hexstr
                        strBuilder.Append("=" & hexstr)
                        outLen = outLen + 3
                    End If
                End If
            Else
                strBuilder.Append(Chr(bytetmp))
                outLen = outLen + 1
            End If

        Next

        ' A tab or space before a line break gets a soft break after it, so " " CRLF becomes " ="
        ' CRLF CRLF, which decodes back to the space and one line break.
        strBuilder.Replace(vbTab & vbCrLf, vbTab & "=" & vbCrLf & vbCrLf)
        strBuilder.Replace(" " & vbCrLf, " =" & vbCrLf & vbCrLf)
        QPEncode = strBuilder.ToString
    End Function


    ''' <summary>
    ''' The charset is only a label; the bytes are always UTF-8. "=", "?" and "_" are escaped
    ''' because they have meaning inside an encoded word, and a space becomes "_", so "a b?" with
    ''' "utf-8" gives "=?utf-8?Q?a_b=3F?=".
    ''' </summary>
    Public Shared Function QPEncodeHeader(ByVal fstrInput As String, ByVal fCharSet As String) As String
        Dim bytetmp As Integer
        Dim hexstr As String = ""
        Dim i, outLen, intLinelen As Integer
        Dim strBuilder As New System.Text.StringBuilder
        outLen = 0
        intLinelen = 58

        Dim myByte As Byte()
        '直接使用Ascii ＝=127之间的，其他的转换为=XX
        myByte = System.Text.Encoding.UTF8.GetBytes(fstrInput)
        For i = 0 To myByte.Length - 1
            ' Past 58 counted characters the word is closed and a new one opened after three
            ' spaces; DecodeHeader drops that whitespace when it joins the words.
            If outLen > intLinelen Then
                strBuilder.Append("?=" & "   " & "=?" & fCharSet & "?Q?")
                outLen = 0
            End If
            bytetmp = myByte(i)
            If bytetmp < 33 Or bytetmp = 61 Or bytetmp = 63 Or bytetmp = 95 Or bytetmp > 126 Then
                If bytetmp = 10 Or bytetmp = 13 Then
                    strBuilder.Append(Chr(bytetmp))
                    outLen = 0
                Else
                    hexstr = Hex(bytetmp)
                    If hexstr.Length = 1 Then hexstr = "0" & hexstr
                    If hexstr = "20" Then
                        strBuilder.Append("_")
                        outLen = outLen + 1
                    Else
                        strBuilder.Append("=" & hexstr)
                        outLen = outLen + 3
                    End If
                End If
            Else
                strBuilder.Append(Chr(bytetmp))
                outLen = outLen + 1
            End If
        Next

        strBuilder.Replace(vbTab & vbCrLf, vbTab & "=" & vbCrLf & vbCrLf)
        strBuilder.Replace(" " & vbCrLf, " =" & vbCrLf & vbCrLf)
        Return "=?" & fCharSet & "?Q?" & strBuilder.ToString & "?="
    End Function
#End Region

End Class
