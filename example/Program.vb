' Reads a raw article file (headers, a blank line, the body) and saves its uuencoded files into a folder.
Module Program
    Sub Main(ByVal args() As String)
        Dim article As String = File.ReadAllText(args(0))
        Dim headerEnd As Integer = article.IndexOf(vbCrLf & vbCrLf)
        ' The header keeps its final CRLF (headerEnd + 2) so line-anchored patterns still see a
        ' line end on the last field. The body starts after both CRLF pairs (headerEnd + 4).
        Dim header As String = article.Substring(0, headerEnd + 2)
        Dim body As String = article.Substring(headerEnd + 4)

        Console.WriteLine("Subject: " & Coder.DecodeHeader(GetLineString("^Subject:\s*(?<sReturn>.*?)\r?$", header)))
        Console.WriteLine("Content-Type: " & getContentType(header))
        Console.WriteLine("Content-Transfer-Encoding: " & GetEncoding(header))
        ' Only Quoted-Printable and base64 change the body, going by the tests; other encoding
        ' names print it unchanged.
        Console.WriteLine(Coder.DecodeBody(body, GetEncoding(header)))

        If DecodeUuencode.IsUUEncoded(body) Then
            Directory.CreateDirectory(args(1))
            ' Files already in the folder are listed first, so the loop below reports only files
            ' the decode added.
            Dim before() As String = Directory.GetFiles(args(1))
            Dim uu As New DecodeUuencode()
            uu.FileFolder = args(1)
            uu.RawString = body
            uu.DecodeUUString()
            For Each saved As String In Directory.GetFiles(args(1)).Except(before)
                Console.WriteLine("Saved: " & saved)
            Next
        End If
    End Sub
End Module
