Public Class qqCharSet
    Shared Sub New()
        System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
    End Sub
    Private Function isAscii(ByVal strText As String) As Boolean
        Dim bytContent() As Byte = System.Text.Encoding.ASCII.GetBytes(strText)
        Dim strOut As String = System.Text.Encoding.ASCII.GetString(bytContent)
        If strOut = strText Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Function IsValidCharSet(ByVal fCharSet As String, ByVal sRowData As String) As Boolean
        Dim bChrSetOk As Boolean = True
        If fCharSet = "" Then
            IsValidCharSet = True
        Else
            Try
                Dim fEn As System.Text.Encoding = System.Text.Encoding.GetEncoding(fCharSet)
                Dim bytContent() As Byte
                '将字符转换到相应的字符编码
                bytContent = fEn.GetBytes(sRowData)
                '将字符编码转换回unicode编码
                Dim strRe As String = fEn.GetString(bytContent)
                If strRe = sRowData Then
                    IsValidCharSet = True
                Else
                    '转换io失败说明不正确
                    IsValidCharSet = False
                End If
                Exit Function
            Catch ex As Exception
                bChrSetOk = False
            End Try
            IsValidCharSet = bChrSetOk
        End If
    End Function

    Public Function DetectEncoding(ByVal fRowData As String) As String
        Dim fArrCS As New ArrayList
        fArrCS.Add("us-ascii")
        fArrCS.Add("iso-8859-1")
        fArrCS.Add("iso-8859-2")
        fArrCS.Add("iso-8859-3")
        fArrCS.Add("iso-8859-4")
        fArrCS.Add("iso-8859-5")
        fArrCS.Add("iso-8859-6")
        fArrCS.Add("iso-8859-7")
        fArrCS.Add("iso-8859-8")
        fArrCS.Add("iso-8859-9")
        fArrCS.Add("iso-8859-13")
        fArrCS.Add("iso-8859-15")
        fArrCS.Add("gb2312")
        fArrCS.Add("iso-2022-jp")
        fArrCS.Add("ks_c_5601-1987")
        fArrCS.Add("big5")
        fArrCS.Add("iso-8859-8-i")
        fArrCS.Add("csISO2022JP")
        fArrCS.Add("iso-2022-jp")
        fArrCS.Add("iso-2022-kr")
        fArrCS.Add("x-cp50227")
        fArrCS.Add("euc-jp")
        fArrCS.Add("EUC-CN")
        fArrCS.Add("euc-kr")
        fArrCS.Add("hz-gb-2312")
        fArrCS.Add("GB18030")
        fArrCS.Add("cp875")
        fArrCS.Add("shift_jis")
        fArrCS.Add("EUC-JP")
        fArrCS.Add("x-cp20936")
        fArrCS.Add("x-cp20949")
        fArrCS.Add("cp1025")
        fArrCS.Add("koi8-u")
        fArrCS.Add("x-Europa")
        fArrCS.Add("utf-8")
        fArrCS.Add("windows-1250")
        fArrCS.Add("windows-1251")
        fArrCS.Add("Windows-1252")
        fArrCS.Add("windows-1253")
        fArrCS.Add("windows-1254")
        fArrCS.Add("windows-1255")
        fArrCS.Add("windows-1256")
        fArrCS.Add("windows-1257")
        fArrCS.Add("windows-1258")
        fArrCS.Add("IBM037")
        fArrCS.Add("IBM437")
        fArrCS.Add("IBM500")
        fArrCS.Add("ASMO-708")
        fArrCS.Add("DOS-720")
        fArrCS.Add("ibm737")
        fArrCS.Add("ibm775")
        fArrCS.Add("ibm850")
        fArrCS.Add("ibm852")
        fArrCS.Add("IBM855")
        fArrCS.Add("ibm857")
        fArrCS.Add("IBM00858")
        fArrCS.Add("IBM860")
        fArrCS.Add("ibm861")
        fArrCS.Add("DOS-862")
        fArrCS.Add("IBM863")
        fArrCS.Add("IBM864")
        fArrCS.Add("IBM865")
        fArrCS.Add("cp866")
        fArrCS.Add("ibm869")
        fArrCS.Add("IBM870")
        fArrCS.Add("windows-874")
        fArrCS.Add("IBM1026")
        fArrCS.Add("IBM01047")
        fArrCS.Add("IBM01140")
        fArrCS.Add("IBM01141")
        fArrCS.Add("IBM01142")
        fArrCS.Add("IBM01143")
        fArrCS.Add("IBM01144")
        fArrCS.Add("IBM01145")
        fArrCS.Add("IBM01146")
        fArrCS.Add("IBM01147")
        fArrCS.Add("IBM01148")
        fArrCS.Add("IBM01149")
        fArrCS.Add("utf-16")
        fArrCS.Add("unicodeFFFE")
        fArrCS.Add("Johab")
        fArrCS.Add("macintosh")
        fArrCS.Add("x-mac-japanese")
        fArrCS.Add("x-mac-chinesetrad")
        fArrCS.Add("x-mac-korean")
        fArrCS.Add("x-mac-arabic")
        fArrCS.Add("x-mac-hebrew")
        fArrCS.Add("x-mac-greek")
        fArrCS.Add("x-mac-cyrillic")
        fArrCS.Add("x-mac-chinesesimp")
        fArrCS.Add("x-mac-romanian")
        fArrCS.Add("x-mac-ukrainian")
        fArrCS.Add("x-mac-thai")
        fArrCS.Add("x-mac-ce")
        fArrCS.Add("x-mac-icelandic")
        fArrCS.Add("x-mac-turkish")
        fArrCS.Add("x-mac-croatian")
        fArrCS.Add("x-Chinese-CNS")
        fArrCS.Add("x-cp20001")
        fArrCS.Add("x-Chinese-Eten")
        fArrCS.Add("x-cp20003")
        fArrCS.Add("x-cp20004")
        fArrCS.Add("x-cp20005")
        fArrCS.Add("x-IA5")
        fArrCS.Add("x-IA5-German")
        fArrCS.Add("x-IA5-Swedish")
        fArrCS.Add("x-IA5-Norwegian")
        fArrCS.Add("x-cp20261")
        fArrCS.Add("x-cp20269")
        fArrCS.Add("IBM273")
        fArrCS.Add("IBM277")
        fArrCS.Add("IBM278")
        fArrCS.Add("IBM280")
        fArrCS.Add("IBM284")
        fArrCS.Add("IBM285")
        fArrCS.Add("IBM290")
        fArrCS.Add("IBM297")
        fArrCS.Add("IBM420")
        fArrCS.Add("IBM423")
        fArrCS.Add("IBM424")
        fArrCS.Add("x-EBCDIC-KoreanExtended")
        fArrCS.Add("IBM-Thai")
        fArrCS.Add("koi8-r")
        fArrCS.Add("IBM871")
        fArrCS.Add("IBM880")
        fArrCS.Add("IBM905")
        fArrCS.Add("IBM00924")
        fArrCS.Add("x-iscii-de")
        fArrCS.Add("x-iscii-be")
        fArrCS.Add("x-iscii-ta")
        fArrCS.Add("x-iscii-te")
        fArrCS.Add("x-iscii-as")
        fArrCS.Add("x-iscii-or")
        fArrCS.Add("x-iscii-ka")
        fArrCS.Add("x-iscii-ma")
        fArrCS.Add("x-iscii-gu")
        fArrCS.Add("x-iscii-pa")
        fArrCS.Add("utf-7")
        fArrCS.Add("utf-32")
        fArrCS.Add("utf-32BE")
        Dim i As Integer
        Dim strCS As String
        Dim fRealCS As String = "UTF-8" '不能检测出编码格式则默认utf-8

        For i = 0 To fArrCS.Count - 1
            strCS = CStr(fArrCS(i))
            If IsValidCharSet(strCS, fRowData) Then
                fRealCS = strCS
                Exit For
                '退出for循环
            End If
        Next
        DetectEncoding = fRealCS
    End Function

End Class
