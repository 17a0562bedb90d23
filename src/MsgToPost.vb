''' <summary>
''' Builds the full text of a Usenet-style news article from the values set through its properties,
''' ready to be sent as one block. MsgData is the only method that assembles output: it cleans the
''' stored header values in place, writes From, Subject, Date, Newsgroups, an optional References
''' line, Message-ID, Path and X-Mailer, then the body. Non-ASCII names, subjects and bodies go
''' through the Coder class. Dot-stuffing and the closing "." line come last. Because MsgData
''' overwrites its own fields, values read back after a call are the cleaned or encoded ones.
''' </summary>
Public Class MsgToPost
    Private m_isRef As Boolean = False


    Private m_FromEmail As String = ""
    Private m_FromName As String = ""
    Private m_strDate As String = ""
    Private m_NewsGroup As String = ""
    Private m_Path As String = System.Environment.UserDomainName
    Private m_Reference As String = ""
    Private m_Subject As String = "unknown"
    Private m_TextContent As String = " "

    Private m_Domain As String = ""
    Private m_MessageId As String = ""

    Public Property MessageId() As String
        Get
            Return m_MessageId
        End Get
        Set(ByVal Value As String)
            m_MessageId = Value
        End Set
    End Property


    Public Property Domain() As String
        Get
            Return m_Domain
        End Get
        Set(ByVal Value As String)
            m_Domain = Value
        End Set
    End Property


    ''' <summary>
    ''' When True, MsgData writes a References header from Reference, even if Reference is empty;
    ''' when False, Reference is ignored.
    ''' </summary>
    Public Property isRef() As Boolean
        Get
            Return m_isRef
        End Get
        Set(ByVal Value As Boolean)
            m_isRef = Value
        End Set
    End Property

    Public Property FromEmail() As String
        Get
            Return m_FromEmail
        End Get
        Set(ByVal Value As String)
            m_FromEmail = Value
        End Set
    End Property

    Public Property FromName() As String
        Get
            Return m_FromName
        End Get
        Set(ByVal Value As String)
            m_FromName = Value
        End Set
    End Property

    Public Property NewsGroup() As String
        Get
            Return m_NewsGroup
        End Get
        Set(ByVal Value As String)
            m_NewsGroup = Value
        End Set
    End Property

    Public Property Reference() As String
        Get
            Return m_Reference
        End Get
        Set(ByVal Value As String)
            m_Reference = Value
        End Set
    End Property

    Public Property Subject() As String
        Get
            Return m_Subject
        End Get
        Set(ByVal Value As String)
            m_Subject = Value
        End Set
    End Property

    Public Property TextContent() As String
        Get
            Return m_TextContent
        End Get
        Set(ByVal Value As String)
            m_TextContent = Value
        End Set
    End Property

   
    ''' <summary>
    ''' Doubles a dot that begins any line after the first, so no body line can be read as the lone
    ''' "." that ends the article. For example, "a" &amp; vbCrLf &amp; ".b" becomes "a" &amp; vbCrLf
    ''' &amp; "..b".
    ''' </summary>
    Private Function DoubDots(ByVal strArticle As String) As String

        Return Replace(strArticle, vbCrLf & ".", vbCrLf & "..")

    End Function

  

    ''' <summary>
    ''' Turns each CR and each LF into a space, so a CRLF pair becomes two spaces and a value cannot
    ''' start a new header line. Nothing is passed back unchanged.
    ''' </summary>
    Private Function NoLineBreaks(ByVal strValue As String) As String

        If strValue Is Nothing Then
            Return strValue
        End If
        Return strValue.Replace(vbCr, " ").Replace(vbLf, " ")

    End Function


    ''' <summary>
    ''' The ASCII encoder replaces each character it cannot represent with "?", so the round trip
    ''' only returns the same text for pure ASCII. For example, "é" comes back as "?" and the test
    ''' fails.
    ''' </summary>
    Private Function isAscii(ByVal strText As String) As Boolean

        Dim bytContent() As Byte = System.Text.Encoding.ASCII.GetBytes(strText)
        Dim strOut As String = System.Text.Encoding.ASCII.GetString(bytContent)

        If strOut = strText Then
            Return True
        Else
            Return False
        End If

    End Function


    Public Sub New()

    End Sub

    Public Function MsgData() As String

        ' Removes the characters that would break the quoted display name or the address syntax
        ' around it.
        m_FromName = Replace(m_FromName, ">", "")
        m_FromName = Replace(m_FromName, "<", "")
        m_FromName = Replace(m_FromName, ";", "")
        m_FromName = Replace(m_FromName, ":", "")
        m_FromName = Replace(m_FromName, ",", "")
        m_FromName = NoLineBreaks(m_FromName)

        m_FromEmail = NoLineBreaks(m_FromEmail)
        m_Subject = NoLineBreaks(m_Subject)
        m_NewsGroup = NoLineBreaks(m_NewsGroup)
        m_Reference = NoLineBreaks(m_Reference)
        m_MessageId = NoLineBreaks(m_MessageId)
        m_Domain = NoLineBreaks(m_Domain)


        If m_FromEmail.IndexOf(">") = -1 Then
            m_FromEmail = "<" & m_FromEmail & ">"
        End If

        Dim strFrom As String = m_FromEmail

        If m_FromName <> "" Then
            strFrom = """" & m_FromName & """" & m_FromEmail


            'included non ascii character
            If isAscii(strFrom) = False Then
                ' Only the name is encoded, as a word outside the quotes, so the address stays readable.
                strFrom = Coder.QPEncodeHeader(m_FromName, "UTF-8") & " " & m_FromEmail
            End If
        End If
        Dim strArticle As String
        strArticle = "From: " & strFrom & vbCrLf

        'subject
        'encode utf-8  qp subject
        If isAscii(m_Subject) = False Then
            ' The encoded text replaces the stored subject, so a later call sees ASCII and does
            ' not encode it again.
            m_Subject = Coder.QPEncodeHeader(m_Subject, "UTF-8")
        End If
        strArticle = strArticle & "Subject: " & m_Subject & vbCrLf
    

        ' English names whatever the culture; "zzz" gives "+05:30", which the header writes "+0530".
        m_strDate = Now.ToString("ddd, d MMM yyyy HH:mm:ss zzz", System.Globalization.CultureInfo.InvariantCulture)
        strArticle = strArticle & "Date: " & m_strDate.Remove(m_strDate.Length - 3, 1) & vbCrLf

        'news groups
        strArticle = strArticle & "Newsgroups: " & m_NewsGroup & vbCrLf
       
        If m_isRef Then
            strArticle = strArticle & "References: " & m_Reference & vbCrLf
        End If
        ' Message-Id

        Dim strMessageId As String
        ' A caller-supplied id is used as is. Otherwise the GUID's 32 hex digits are joined to
        ' Domain, and an empty Domain leaves nothing after the "@".
        If m_MessageId <> "" Then
            strMessageId = m_MessageId
        Else
            strMessageId = "<" & Replace(Guid.NewGuid.ToString, "-", "") & "@" & m_Domain & ">"
        End If
        strArticle = strArticle & "Message-ID: " & strMessageId & vbCrLf

        strArticle = strArticle & "Path: " & m_Domain & vbCrLf
        strArticle = strArticle & "X-Mailer: norvaRo .NET version 2.0 by Alex Sample" & vbCrLf
        ' Only a non-ASCII body gets the charset and transfer-encoding headers. In both branches
        ' the empty line marks where the headers end.
        If isAscii(m_TextContent) = False Then
            strArticle = strArticle & "Content-type: text/plain; charset=UTF-8" & vbCrLf

            strArticle = strArticle & "Content-transfer-encoding: Quoted-Printable" & vbCrLf
            strArticle = strArticle & vbCrLf

            strArticle = strArticle & Coder.QPEncode(m_TextContent)
        Else
            strArticle = strArticle & vbCrLf
            strArticle = strArticle & m_TextContent
        End If
       
        ' Stuffing runs on the whole assembled text before the terminator is added, so the final
        ' "." stays single. The leading CRLF puts that "." on its own line even when the body
        ' lacks a trailing line break.
        strArticle = DoubDots(strArticle)
        strArticle = strArticle & vbCrLf & "." & vbCrLf
        MsgData = strArticle
    End Function

End Class
