' Stand-in for the WebWagon page loader, which cannot be had here: a small working replacement
' holding only the members that Charlotte and TestCharlotte call. It loads a page over HTTP with
' the framework's HttpWebRequest and parses the page that came back.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

Public Class HTMLPage

    Public Event LoadStatus(ByVal URL As String, _
                            ByVal Description As String)

    Public Event LoadProgress(ByVal URL As String, _
                              ByVal Maximum As Long, _
                              ByVal Value As Long)

    Private m_strSource As String = ""
    Private m_uriPage As Uri

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Gets the page, following redirects. False for a bad address, a refused connection or an
    ''' HTTP error status.
    ''' </summary>
    Public Function LoadSource(ByVal URL As String) As Boolean
        m_strSource = ""
        m_uriPage = Nothing
        RaiseEvent LoadStatus(URL, "Loading")
        RaiseEvent LoadProgress(URL, 0, 0)
        Try
            Dim objRequest As HttpWebRequest = CType(WebRequest.Create(URL), HttpWebRequest)
            Using objResponse As HttpWebResponse = CType(objRequest.GetResponse(), HttpWebResponse)
                Dim lngMaximum As Long = objResponse.ContentLength
                Dim msBody As New MemoryStream
                Dim bytBuffer(8191) As Byte
                Dim intRead As Integer
                Using stmBody As Stream = objResponse.GetResponseStream()
                    intRead = stmBody.Read(bytBuffer, 0, bytBuffer.Length)
                    While intRead > 0
                        msBody.Write(bytBuffer, 0, intRead)
                        RaiseEvent LoadProgress(URL, lngMaximum, msBody.Length)
                        intRead = stmBody.Read(bytBuffer, 0, bytBuffer.Length)
                    End While
                End Using
                If msBody.Length <> lngMaximum Then
                    RaiseEvent LoadProgress(URL, msBody.Length, msBody.Length)
                End If

                Dim encBody As Encoding = Encoding.UTF8
                Dim mtCharset As Match = Regex.Match(objResponse.ContentType, "charset\s*=\s*""?([\w.:-]+)", RegexOptions.IgnoreCase)
                If mtCharset.Success Then
                    Try
                        encBody = Encoding.GetEncoding(mtCharset.Groups(1).Value)
                    Catch ex As ArgumentException
                    End Try
                End If
                m_strSource = encBody.GetString(msBody.ToArray())
                m_uriPage = objResponse.ResponseUri
            End Using
        Catch ex As Exception
            RaiseEvent LoadStatus(URL, "Error")
            Return False
        End Try
        RaiseEvent LoadStatus(URL, "Complete")
        Return True
    End Function

    Public ReadOnly Property Source() As String
        Get
            Return m_strSource
        End Get
    End Property

    Public ReadOnly Property Text() As String
        Get
            Return WebUtility.HtmlDecode(Regex.Replace(m_strSource, "<[^>]*>", ""))
        End Get
    End Property

    ''' <summary>
    ''' The loaded page's host, with its port where the address has one.
    ''' </summary>
    Public ReadOnly Property Host() As String
        Get
            If m_uriPage Is Nothing Then
                Return ""
            End If
            Return m_uriPage.Authority
        End Get
    End Property

    ''' <summary>
    ''' Each link's href, made absolute against the page's address; other schemes, such as
    ''' mailto:, stay as they are. Nothing when the page has no link.
    ''' </summary>
    Public Function GetHRefs() As String()
        Dim colHRefs As MatchCollection = Regex.Matches(m_strSource, _
            "<a\s[^>]*?\bhref\s*=\s*(?:""([^""]*)""|'([^']*)'|([^\s>]+))", RegexOptions.IgnoreCase)
        If colHRefs.Count = 0 Then
            Return Nothing
        End If
        Dim strHRefs(colHRefs.Count - 1) As String
        Dim intLBound As Integer
        For intLBound = 0 To colHRefs.Count - 1
            Dim mtHRef As Match = colHRefs(intLBound)
            Dim strHRef As String = WebUtility.HtmlDecode(Trim(mtHRef.Groups(1).Value & mtHRef.Groups(2).Value & mtHRef.Groups(3).Value))
            If Regex.IsMatch(strHRef, "^[a-z][a-z0-9+.-]*:", RegexOptions.IgnoreCase) Then
                strHRefs(intLBound) = strHRef
            Else
                strHRefs(intLBound) = New Uri(m_uriPage, strHRef).AbsoluteUri
            End If
        Next
        Return strHRefs
    End Function

    ''' <summary>
    ''' The whole text of each tag of that name, matched in any case. Nothing when there is none.
    ''' </summary>
    Public Function GetTagsByName(ByVal Name As String) As String()
        Dim colTags As MatchCollection = Regex.Matches(m_strSource, _
            "<" & Regex.Escape(Name) & "\b[^>]*>", RegexOptions.IgnoreCase)
        If colTags.Count = 0 Then
            Return Nothing
        End If
        Dim strTags(colTags.Count - 1) As String
        Dim intLBound As Integer
        For intLBound = 0 To colTags.Count - 1
            strTags(intLBound) = colTags(intLBound).Value
        Next
        Return strTags
    End Function

End Class
