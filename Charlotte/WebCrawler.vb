' Crawls the web from a start URL depth first, up to MaxLevel link hops, then resumes from a queue
' of deeper links. Each page is loaded into one shared page object and announced through NewPage.
' Its links are filtered through the include list, the exclude list and robots.txt via
' DataServices, shuffled, and announced through Queuing. Each link is then either crawled
' recursively or queued. The known-URL queue keeps an accepted link from being handed out twice,
' and Cancel is polled before each link and each queued page.
Imports WebWagon

Public Class WebCrawler

    Public Event LoadStatus(ByVal URL As String, _
                            ByVal Description As String)

    Public Event LoadProgress(ByVal URL As String, _
                              ByVal Maximum As Long, _
                              ByVal Value As Long)

    Public Event NewPage(ByVal URL As String, _
                         ByVal Page As Charlotte.HTMLPage, _
                         ByVal Level As Integer, _
                         ByRef NoFollow As Boolean)

    Public Event Queuing(ByVal URL As String, _
                         ByVal Level As Integer, _
                         ByVal HRefs() As String)

    Public Event PageComplete(ByVal URL As String, _
                             ByVal ReturnCode As Integer)

    ''' <summary>
    ''' One page instance is reused for every load, including nested ones, so a NewPage handler sees
    ''' its contents only until the next load begins.
    ''' </summary>
    Private WithEvents m_pgeCurrent As New Charlotte.HTMLPage
    Private m_dsWebLex As New DataServices

    ''' <summary>
    ''' Holds every link that has passed all filters, for the whole crawl. The start URL is never
    ''' added, and rejected links are tested again each time they appear.
    ''' </summary>
    Private m_qKnown As New Queue

    ''' <summary>
    ''' Links found beyond MaxLevel wait here and are later crawled as new level-0 starts.
    ''' </summary>
    Private m_qToDo As New Queue
    Private m_bCancel As Boolean = False

    Private m_intMaxLevel As Integer = _
        DEFAULT_MAX_LEVEL

    Private Const DEFAULT_MAX_LEVEL As Integer = 2

    Public Sub New()
    End Sub

    ''' <summary>
    ''' This only sets Cancel, which is checked before each link and each queued page is crawled.
    ''' </summary>
    Public Sub Dispose()
        Me.Cancel = True
    End Sub

    Public Property Cancel() As Boolean
        Get
            Return m_bCancel
        End Get
        Set(ByVal value As Boolean)
            m_bCancel = value
        End Set
    End Property

    Public Property MaxLevel() As Integer
        Get
            Return m_intMaxLevel
        End Get
        Set(ByVal Value As Integer)
            ' Zero is accepted and sends every link straight to the queue; a negative value
            ' becomes 1, so -5 gives 1.
            If Value >= 0 Then
                m_intMaxLevel = Value
            Else
                m_intMaxLevel = 1
            End If
        End Set
    End Property

    Public Sub SetIncludes(ByVal Includes() As String)
        ' Nothing is ignored and the earlier list stays; if no list was ever set, every
        ' well-formed link counts as included.
        If Not Includes Is Nothing Then
            m_dsWebLex.m_strIncludes = Includes
        End If
    End Sub

    Public Sub SetExcludes(ByVal Excludes() As String)
        ' DataServices later appends robots.txt Disallow prefixes to this list as each new domain
        ' is met.
        If Not Excludes Is Nothing Then
            m_dsWebLex.m_strExcludes = Excludes
        End If
    End Sub

    Public Sub CrawlURL(ByVal URL As String)
        CrawlURL(URL, 0)
        ' Each queued entry starts again at level 0, so with MaxLevel 2 a link found at depth 3
        ' becomes a new start with two more recursive levels below it.
        While m_qToDo.Count > 0 And Not m_bCancel
            URL = m_qToDo.Peek
            m_qToDo.Dequeue()
            CrawlURL(URL, 0)
        End While
    End Sub

    Private Sub CrawlURL(ByVal URL As String, _
                         ByVal Level As Integer)

        If Not m_pgeCurrent.LoadSource(URL) Then
            RaiseEvent PageComplete(URL, -1)
            Exit Sub
        End If

        Dim bNoFollow As Boolean
        bNoFollow = False
        ' A handler may set NoFollow to True to keep this page's links from being examined; the
        ' page is still reported complete.
        RaiseEvent NewPage(URL, m_pgeCurrent, Level, bNoFollow)
        ' Level now gives the depth of this page's links: links on the start page (level 0) are
        ' level 1, and they are crawled while Level <= MaxLevel.
        Level += 1

        If Not bNoFollow Then

            If Not m_pgeCurrent.NoFollow Then

                Dim strHRefs As String()
                strHRefs = m_pgeCurrent.GetHRefs

                If Not strHRefs Is Nothing Then

                    'Throw out those URLs we already like,
                    'as well as those whose domains are not
                    'in inclusion, or exclusion, arrays.
                    'Also examines robots.txt if necessary.

                    'Also shuffles so as to avoiding YOUR bots
                    'bringing down other guys' sites.

                    strHRefs = ShuffleURLs(m_pgeCurrent.Host, strHRefs)

                    If Not strHRefs Is Nothing Then

                        RaiseEvent Queuing(URL, Level, strHRefs)

                        Dim intIndex As Integer
                        For intIndex = 0 To UBound(strHRefs)
                            ' Cancelling returns at once without PageComplete, and each caller up
                            ' the recursion does the same on its next loop check.
                            If m_bCancel Then
                                Exit Sub
                            End If
                            ' strHRefs is local, so this loop carries on correctly after the
                            ' nested call has reloaded the shared page object.
                            If Level <= m_intMaxLevel Then
                                CrawlURL(strHRefs(intIndex), Level)
                            Else
                                m_qToDo.Enqueue(strHRefs(intIndex))
                            End If
                        Next 'intIndex
                    End If

                End If

            End If
        End If

        Level -= 1
        RaiseEvent PageComplete(URL, 0)
    End Sub

    Private Sub CrawlURL()
        ' Peek on an empty Queue throws, so at least one URL must be queued; the URL then runs
        ' through the full public crawl, queue drain included.
        Dim strNextURL As String = _
            CStr(m_qToDo.Peek())
        m_qToDo.Dequeue()
        Me.CrawlURL(strNextURL)
    End Sub

    Private Function ShuffleURLs(ByVal strDomainName As String, _
                        ByVal strHRefs() As String) As String()

        Dim strRetVal() As String
        Dim intIndex As Integer
        Dim intCountFound As Integer

        ' Only links that pass WeWannaCrawl are copied, and each one is recorded as known here,
        ' before any of them is crawled.
        For intIndex = 0 To UBound(strHRefs)
            If WeWannaCrawl(strDomainName, strHRefs(intIndex)) Then
                ReDim Preserve strRetVal(intCountFound)
                strRetVal(intCountFound) = strHRefs(intIndex)
                intCountFound += 1
            End If
        Next

        ' So far so good, but I don't want the same HAL 9.5
        ' to crawl everybody in the same order over and over...

        If Not strRetVal Is Nothing Then
            ' Seeds Rnd from the system timer, so the order differs between runs.
            Randomize()

            ' Make an array having hits false.
            ' Check it for randomly selected elements, until false.

            Dim bFlagged(UBound(strRetVal)) As Boolean
            Dim intRand As Integer
            Dim strSwap As String

            For intIndex = 0 To UBound(strRetVal)
                ' Rnd is in [0,1), so with three URLs a draw of 0.7 gives Int(3 * 0.7) = 2, an
                ' index from 0 to 2. Flagged targets are drawn again, so each index is chosen as a
                ' target exactly once and the loop ends.
                intRand = Int((UBound(strRetVal) - LBound(strRetVal) + 1) * Rnd() + 0)
                While bFlagged(intRand)
                    intRand = Int((UBound(strRetVal) - LBound(strRetVal) + 1) * Rnd() + 0)
                End While
                bFlagged(intRand) = True '(So we don't select that one again and lose other.)
                '  Swap.
                strSwap = strRetVal(intIndex)
                strRetVal(intIndex) = strRetVal(intRand)
                strRetVal(intRand) = strSwap
            Next
            '  Done shuffling.
        End If
        ' Nothing when no link passes the filters; the caller checks for that.
        Return strRetVal
    End Function

    Private Function WeWannaCrawl(ByVal strDomainName As String, _
                                  ByVal strURL As String) As Boolean

        ' Determine whether BOT should get this icon or page.

        Dim bRetVal As Boolean

        bRetVal = False

        ' Ignore mailto, ftp, irc, etc...
        ' Available to both Robots and crawlers.
        If WellFormedURL(strURL) Then

            ' Known links are skipped before the include and exclude tests, which also avoids a
            ' robots.txt lookup for them.
            If Not m_qKnown.Contains(strURL) Then

                ' User defined include feature.
                If IncludedPath(strURL) Then

                    ' Within domain?
                    If Not ExcludedPath(strDomainName, strURL) Then

                        ' Avoid duplicate listings.

                        m_qKnown.Enqueue(strURL)

                        bRetVal = True

                    End If
                End If
            End If
        End If

        Return bRetVal

    End Function

    Private Function WellFormedURL(ByVal strURL As String) As Boolean
        Return StrComp(Left(Trim(strURL), Len("http://")), "http://", vbTextCompare) = 0
        ' They might be cgi script-driven, so '?' is OK here.
    End Function

    Private Function IncludedPath(ByVal strURL As String) As Boolean

        ' Each include entry is a case-insensitive prefix of the full URL; an empty entry matches
        ' every URL.
        Return m_dsWebLex.IncludedURL(strURL)

    End Function

    Private Function ExcludedPath(ByVal strDomainName As String, ByVal strURL As String) As Boolean
        ' strDomainName is the linking page's host, so robots.txt is fetched for that host, not
        ' the link's host. A failed fetch does not mark the host known, so it is retried on the
        ' next link.
        Return m_dsWebLex.ExcludedURL(strDomainName, strURL)
    End Function

    Private Sub m_pgeCurrent_LoadStatus(ByVal URL As String, _
                                     ByVal Description As String) _
                                     Handles m_pgeCurrent.LoadStatus
        ' Relays the shared page's load events, which fire for nested loads as well.
        RaiseEvent LoadStatus(URL, Description)
    End Sub

    Private Sub m_pgeCurrent_LoadProgress(ByVal URL As String, _
                                 ByVal Maximum As Long, _
                                 ByVal Value As Long) _
                                 Handles m_pgeCurrent.LoadProgress
        RaiseEvent LoadProgress(URL, Maximum, Value)
    End Sub

End Class
