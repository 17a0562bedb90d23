Imports System.Text.RegularExpressions

Public Module Module1
    Public Function GetEncoding(ByVal fHeader As String) As String
        GetEncoding = Regex.Match(fHeader & vbCrLf, "Content-Transfer-Encoding\s*\:\s*(?<back>\S*?)[\s\n\;]", RegexOptions.IgnoreCase Or _
                            RegexOptions.Multiline Or RegexOptions.Singleline).Groups.Item("back").Value
    End Function
    Public Function getContentType(ByVal fHeader As String) As String
        If fHeader = "" Then
            getContentType = "text/plain"
            Exit Function
        End If

        Dim s As String = "Content-Type\s*\:\s*(?<sReturn>.*?)[\;\r\n]"
        Dim m As Match = Regex.Match(fHeader & vbCrLf, s, RegexOptions.IgnoreCase Or RegexOptions.Multiline)
        If m.Success Then
            getContentType = m.Groups("sReturn").Value
        Else
            getContentType = "text/plain"
        End If
    End Function

    Public Function GetBoundary(ByVal fHeader As String) As String
        Dim fBoundary As String
        Dim s As String = "boundary\s*=\s*(""(?<sReturn>\S.*?)""|'(?<sReturn>\S.*?)'|(?<sReturn>.*?)[\s\;\r\n])"

        Dim m As Match
        m = Regex.Match(fHeader, s, RegexOptions.IgnoreCase Or RegexOptions.Multiline)
        If m.Success Then
            fBoundary = m.Groups("sReturn").Value
        End If
        Return fBoundary
    End Function

    Function GetLineString(ByVal sstrPattern As String, ByVal sstrMother As String) As String
        Dim m As Match
        Dim strResult As String = ""

        m = Regex.Match(sstrMother, sstrPattern, RegexOptions.IgnoreCase Or RegexOptions.Multiline)
        If m.Success Then
            strResult = m.Groups("sReturn").Value
        End If

        Return strResult
    End Function
    Function GetString(ByVal sstrPattern As String, ByVal sstrMother As String) As String
        Dim m As Match
        Dim strResult As String = ""

        m = Regex.Match(sstrMother, sstrPattern, RegexOptions.IgnoreCase Or RegexOptions.Multiline Or RegexOptions.Singleline)
        If m.Success Then
            strResult = m.Groups("sReturn").Value
        End If

        Return strResult
    End Function

End Module
