Imports System.Text.RegularExpressions
Imports WebWagon

''' <summary>
''' Keeps the include and exclude prefix lists, and the hosts whose robots.txt has already been
''' read, for one crawler.
''' </summary>
Friend Class DataServices

    Private m_qDomainNames As New Queue
    Friend m_strIncludes() As String
    Friend m_strExcludes() As String

    Public Function IncludedURL(ByVal strURL As String) As Boolean

        ' With no include list set, every URL counts as included.
        If m_strIncludes Is Nothing Then
            Return True
        End If

        Return PathMatches(strURL, m_strIncludes)

    End Function

    Public Function ExcludedURL(ByVal strDomainName As String, _
                                ByVal strURL As String) As Boolean

        ' Disallow rules are appended to the same exclude list the caller set, each prefixed with
        ' this host, so they match only URLs on that host.
        LoadRobotExcludes(strDomainName)

        Return PathMatches(strURL, m_strExcludes)

    End Function

    Private Sub LoadRobotExcludes(ByVal strDomainName As String)

        If KnownDomainName(strDomainName) Then
            Exit Sub
        End If

        Dim pge As New WebWagon.HTMLPage()

        Dim strRobots As String
        Dim intIndex As Integer

        If pge.LoadSource("http://" + strDomainName + "/robots.txt") Then

            strRobots = pge.Source

            If strRobots <> "" Then

                ' Break robots.txt into User-agent sections

                Dim strSections() As String
                ' The first piece is the text before the first User-agent line. Matching ignores
                ' case.
                strSections = Regex.Split(strRobots, "User-agent:", RegexOptions.IgnoreCase Or RegexOptions.Singleline)

                For intIndex = 0 To UBound(strSections)

                    '    Do we have a user-agent "*" section?

                    If Left(Trim(strSections(intIndex)), 1) = "*" Then

                        '        Clean up section.

                        Dim strSection As String
                        Dim strDisallows() As String

                        '    remove User-agent: from section text
                        strSection = Regex.Replace(strSections(intIndex), "\s*\*[ \t]*", "") & vbCrLf
                        '    remove comments from section text
                        strSection = Regex.Replace(strSection, "#[^\n]*", "")
                        '    and split section into Disallow: then preceding URL(s).
                        strDisallows = Regex.Split(strSection, "Disallow:", RegexOptions.IgnoreCase)

                        Dim intExcludesOld As Integer

                        Dim intDisallowIndex As Integer

                        ' The first piece is the text before the first Disallow: line, and holds no rule.
                        For intDisallowIndex = 1 To UBound(strDisallows)

                            ' Reallocate only if needed.

                            If m_strExcludes Is Nothing Then
                                intExcludesOld = 0
                            Else
                                intExcludesOld = UBound(m_strExcludes) + 1
                            End If

                            ' Only the rest of the Disallow: line is kept, so later Allow:, Sitemap: and
                            ' other lines are dropped. Removing all whitespace turns " /cgi-bin/ " into
                            ' "/cgi-bin/". An empty "Disallow:" adds nothing.
                            strDisallows(intDisallowIndex) = Regex.Replace(Regex.Replace(strDisallows(intDisallowIndex), "\n.*", "", RegexOptions.Singleline), "\s", "")

                            If strDisallows(intDisallowIndex) <> "" Then

                                ReDim Preserve m_strExcludes(intExcludesOld)

                                m_strExcludes(intExcludesOld) = "http://" & strDomainName & strDisallows(intDisallowIndex)

                            End If

                        Next

                    End If

                Next

            End If

            ' A host is recorded only after its robots.txt loads, so a host whose load failed is
            ' tried again on its next link.
            AddDomainName(strDomainName)

        End If

    End Sub

    Private Function KnownDomainName(ByVal strDomainName As String) As Boolean
        Return m_qDomainNames.Contains(strDomainName)
    End Function

    Public Sub AddDomainName(ByVal strDomainName As String)
        m_qDomainNames.Enqueue(strDomainName)
    End Sub

    Private Function PathMatches(ByVal strItem As String, ByVal strList() As String) As Boolean
        Dim bRetVal As Boolean
        bRetVal = False
        'Returns TRUE if strItem is in strList()
        'starting at character 1.

        If Not strList Is Nothing Then
            'Move in to strings case-insensitively
            'and heed possibility of empty string alot
            Dim intIndex As Integer
            For intIndex = 0 To UBound(strList)
                If StrComp(strList(intIndex), Left(strItem, _
                      Len(strList(intIndex))), vbTextCompare) = 0 Then
                    bRetVal = True
                    Exit For
                End If
            Next ' intIndex
        End If
        PathMatches = bRetVal
    End Function

End Class
