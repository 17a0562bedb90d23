Imports System.Text.RegularExpressions
Imports System.IO

Public Class DecodeUuencode

#Region "Property"

    Private m_FullFileName As String
    Private m_FileFolder As String
    Private m_TextBody As String
    Private m_RawString As String
    Private m_PureString As String
    Private m_RelativeFileName As String
    ''' <summary>
    ''' When this is True, output files are named from each block under FileFolder; when it is False
    ''' and FullFileName is non-empty, every block is written to that one path.
    ''' </summary>
    Private m_SaveToFolder As Boolean = True

    Property SaveToFolder() As Boolean
        Get
            Return m_SaveToFolder
        End Get
        Set(ByVal value As Boolean)
            m_SaveToFolder = value
        End Set
    End Property

    ''' <summary>
    ''' Set only when a numbered name has to be generated; otherwise it keeps its earlier value.
    ''' </summary>
    Property RelativeFileName() As String
        Get
            Return m_RelativeFileName
        End Get
        Set(ByVal value As String)
            m_RelativeFileName = value
        End Set
    End Property

    Property RawString() As String
        Get
            Return m_RawString
        End Get
        Set(ByVal Value As String)
            m_RawString = Value
        End Set
    End Property

    Property PureString() As String
        Get
            Return m_PureString
        End Get
        Set(ByVal Value As String)
            m_PureString = Value
        End Set
    End Property

    Property FullFileName() As String
        Get
            Return m_FullFileName
        End Get
        Set(ByVal Value As String)
            m_FullFileName = Value
        End Set
    End Property

    Property FileFolder() As String
        Get
            Return m_FileFolder
        End Get
        Set(ByVal Value As String)
            m_FileFolder = Value
        End Set
    End Property


    Property TextBody() As String
        Get
            Return m_TextBody
        End Get
        Set(ByVal Value As String)
            m_TextBody = Value
        End Set
    End Property

#End Region


 Public Shared Function IsUUEncoded(ByVal p_RawData As String) As Boolean
        Dim strReg As String

        ' Needs CRLF line ends: "begin", a mode token, the file name up to the first CRLF, then a
        ' body lazily up to a CRLF and either a "`" line or a blank line before "end"; Singleline
        ' lets the body span lines.
        strReg = "begin\s*\S*\s*(?<FileName>.*?)\r\n(?<body>.*?)(\r\n\`\s*\r\nend|\r\n\s*\r\nend)"
        Return Regex.IsMatch(p_RawData, strReg, RegexOptions.IgnoreCase Or RegexOptions.Compiled Or RegexOptions.Singleline)

    End Function


    '查找所有的uu编码字串，生成附件
    Public Function DecodeUUString()
        Dim strReg As String
        Dim objMatch As Match
        Dim objMatches As MatchCollection

        Dim FileName, UuBody As String
        Dim FullFileName As String
        strReg = "begin\s*\S*\s*(?<FileName>.*?)\r\n(?<body>.*?)(\r\n\`\s*\r\nend|\r\n\s*\r\nend)"

        objMatches = Regex.Matches(m_RawString, strReg, RegexOptions.IgnoreCase + RegexOptions.Compiled + RegexOptions.Singleline)
        ' Each block is decoded to its own file, in the order it appears in RawString.
        For Each objMatch In objMatches
            FileName = objMatch.Groups("FileName").Value
            FullFileName = GetValidFullFileName(FileName)
            UuBody = objMatch.Groups("body").Value
            DecodeToFile(UuBody, FullFileName)
        Next
    End Function

    '输入uu编码的字串，和要生成文件的全路径，生成附件
    Public Sub DecodeToFile(ByVal P_UUstring As String, ByVal p_FullFileName As String)
        Dim strin As String
        Dim arrOutBuf(3), arrInBuf(2) As Byte
        Dim intOutBufPtr As Integer = 0
        Dim intEncodedLen, intLineCount As Integer

        ' Four characters carry three bytes, so three quarters of the input length, plus VB's
        ' extra upper-bound slot, bounds the output; length characters and line breaks only add to
        ' the input.
        Dim arrDecoded(CInt(P_UUstring.Length / 4 * 3)) As Byte
        Dim intDecodedLen As Integer = 0


        Dim objStringReader As StringReader
        objStringReader = New StringReader(P_UUstring)

        Dim arrLine As Byte()

        Do
            strin = objStringReader.ReadLine
            If strin Is Nothing Then Exit Do
            arrLine = System.Text.Encoding.ASCII.GetBytes(strin)
            ' The first character holds the byte count plus 32, so "M" (77) means 45 bytes and "#"
            ' means 3; a line that is empty or shorter than its groups makes the indexing throw.
            intEncodedLen = arrLine(0) - 32
            For intLineCount = 1 To GetEncodedLen(intEncodedLen) Step 4
                arrOutBuf(0) = arrLine(intLineCount)
                arrOutBuf(1) = arrLine(intLineCount + 1)
                arrOutBuf(2) = arrLine(intLineCount + 2)
                arrOutBuf(3) = arrLine(intLineCount + 3)
                ' A backtick stands for zero, so it is mapped to space (32) before the offset of
                ' 32 is subtracted.
                If arrOutBuf(0) = 96 Then arrOutBuf(0) = 32
                If arrOutBuf(1) = 96 Then arrOutBuf(1) = 32
                If arrOutBuf(2) = 96 Then arrOutBuf(2) = 32
                If arrOutBuf(3) = 96 Then arrOutBuf(3) = 32
                ' Each character minus 32 gives six bits, which are packed three bytes per four
                ' characters; the Mod 16 and Mod 4 terms skip subtracting 32 because 32 is a
                ' multiple of both, which leaves the low bits unchanged.
                arrInBuf(0) = (arrOutBuf(0) - &H20) * 4 + (arrOutBuf(1) - &H20) \ &H10
                arrInBuf(1) = (arrOutBuf(1) Mod &H10) * &H10 + (arrOutBuf(2) - &H20) \ &H4
                arrInBuf(2) = (arrOutBuf(2) Mod &H4) * &H40 + (arrOutBuf(3) - &H20)
                arrDecoded(intDecodedLen) = arrInBuf(0)
                intDecodedLen += 1
                intOutBufPtr += 1
                ' This counter limits the line to its stated count, so group padding is dropped: a
                ' count of 4 reads two groups but keeps 3 + 1 bytes.
                If intOutBufPtr < intEncodedLen Then
                    arrDecoded(intDecodedLen) = arrInBuf(1)
                    intDecodedLen += 1
                    intOutBufPtr += 1
                    If intOutBufPtr < intEncodedLen Then
                        arrDecoded(intDecodedLen) = arrInBuf(2)
                        intDecodedLen += 1
                        intOutBufPtr += 1
                    End If
                End If
            Next
            intOutBufPtr = 0
        Loop
        ' FileMode.Create overwrites an existing file, and only the filled part of the buffer is
        ' written.
        Dim objStream As Stream = New FileStream(p_FullFileName, FileMode.Create, FileAccess.ReadWrite)
        objStream.Write(arrDecoded, 0, intDecodedLen)
        objStream.Close()
    End Sub

    '根据所给的文件名，如果可能的话，生成一个可用的文件全路径
    Private Function GetValidFullFileName(ByVal p_FileName As String) As String
        Dim intNum As Integer
        Dim strNewName As String

        If m_SaveToFolder = False And m_FullFileName <> "" Then
            GetValidFullFileName = m_FullFileName
            Exit Function
        End If

        ' GetFileName strips any directory part, so the file lands in FileFolder; a taken name
        ' gets a numeric prefix, so "a.txt" becomes "1a.txt", then "2a.txt"; if all 99999 are
        ' taken, Nothing is returned.
        p_FileName = Path.GetFileName(p_FileName)
        strNewName = Path.Combine(m_FileFolder, p_FileName)
        If File.Exists(strNewName) = False Then
            GetValidFullFileName = strNewName
        Else
            For intNum = 1 To 99999
                strNewName = Path.Combine(m_FileFolder, intNum.ToString & p_FileName)
                m_RelativeFileName = intNum.ToString & p_FileName
                If File.Exists(strNewName) = False Then
                    GetValidFullFileName = strNewName
                    Exit Function
                End If
            Next intNum
        End If
    End Function

    ''' <summary>
    ''' Rounds the byte count up to whole three-byte groups at four characters each, so 45 gives 60
    ''' and 4 gives 8.
    ''' </summary>
    Private Function GetEncodedLen(ByVal p_CharCount As Integer) As Integer
        Dim intRemainder As Integer
        intRemainder = p_CharCount Mod 3
        If intRemainder = 0 Then
            GetEncodedLen = CInt(p_CharCount / 3 * 4)
        Else
            GetEncodedLen = CInt(((p_CharCount - intRemainder) / 3 + 1) * 4)
        End If
    End Function

End Class
