Imports Charlotte
Imports Xunit

''' <summary>
''' Drives WebCrawler as frmTest does, over small sites served on 127.0.0.1. The log holds
''' "New path level" for each NewPage and "Done path code" for each PageComplete.
''' </summary>
Public Class WebCrawlerTests

    ''' <summary>
    ''' Reads the arguments in pairs, path then page body, so the count must be even. Pages("/",
    ''' "A", "/x.html", "B") maps "/" to "A" and "/x.html" to "B". A repeated path keeps the later
    ''' page.
    ''' </summary>
    Private Shared Function Pages(ByVal ParamArray PathsAndPages() As String) As Dictionary(Of String, String)
        Dim dicPages As New Dictionary(Of String, String)
        For intIndex As Integer = 0 To UBound(PathsAndPages) Step 2
            dicPages(PathsAndPages(intIndex)) = PathsAndPages(intIndex + 1)
        Next
        Return dicPages
    End Function

    Private Shared Function Crawl(ByVal Spider As WebCrawler, ByVal Site As TestSite) As List(Of String)
        Dim lstLog As New List(Of String)
        AddHandler Spider.NewPage, Sub(URL As String, Page As HTMLPage, Level As Integer, ByRef NoFollow As Boolean) _
            lstLog.Add("New /" & Mid(URL, Len(Site.Root) + 1) & " " & Level)
        AddHandler Spider.PageComplete, Sub(URL As String, ReturnCode As Integer) _
            lstLog.Add("Done /" & Mid(URL, Len(Site.Root) + 1) & " " & ReturnCode)
        Spider.CrawlURL(Site.Root)
        Return lstLog
    End Function

    ''' <summary>
    ''' Sorts ordinally, so the result does not depend on culture, and the assertions ignore the
    ''' order in which pages of one level are reported.
    ''' </summary>
    Private Shared Function Sorted(ByVal Items As IEnumerable(Of String)) As String()
        Return Items.OrderBy(Function(strItem) strItem, StringComparer.Ordinal).ToArray()
    End Function

    <Fact>
    Public Sub CrawlLoadsEachLinkOnceAndReportsFailedLoads()
        Using siteTest As New TestSite(Pages(
            "/", "<a href=""one.html"">1</a> <a href=""mailto:me@example.org"">m</a> <a href=""shared.html"">s</a> <a href=""missing.html"">x</a>",
            "/one.html", "<a href=""shared.html"">s</a>",
            "/shared.html", "Shared"))
            Dim wcSpider As New WebCrawler()
            Dim lstQueued As New List(Of String)
            AddHandler wcSpider.Queuing, Sub(URL As String, Level As Integer, HRefs() As String) _
                lstQueued.Add(URL & " " & Level & ": " & String.Join(" ", Sorted(HRefs)))

            Dim lstLog As List(Of String) = Crawl(wcSpider, siteTest)

            ' missing.html gets "Done" with code -1 and no "New", because its load fails.
            ' shared.html, linked from both the root and one.html, is loaded only once. The mailto
            ' link is never loaded.
            Assert.Equal(Sorted({"New / 0", "New /one.html 1", "New /shared.html 1",
                                 "Done / 0", "Done /one.html 0", "Done /shared.html 0", "Done /missing.html -1"}),
                         Sorted(lstLog))
            Dim r As String = siteTest.Root
            ' Only one Queuing event arrives: the root's three HTTP links at level 1, with the
            ' mailto link left out. one.html's link to the already-queued shared.html raises no
            ' second event.
            Assert.Equal({r & " 1: " & r & "missing.html " & r & "one.html " & r & "shared.html"}, lstQueued)
        End Using
    End Sub

    <Fact>
    Public Sub LinksPastMaxLevelAreQueuedAndCrawledAfterwardsAsNewStarts()
        Using siteTest As New TestSite(Pages(
            "/", "<a href=""one.html"">1</a>",
            "/one.html", "<a href=""two.html"">2</a>",
            "/two.html", "Two"))
            Dim wcSpider As New WebCrawler()
            wcSpider.MaxLevel = 0

            ' With MaxLevel 0, links are not followed in place. Each queued link is crawled
            ' afterwards as a new start at level 0, in link order, and each page completes before
            ' the next one starts.
            Assert.Equal({"New / 0", "Done / 0", "New /one.html 0", "Done /one.html 0", "New /two.html 0", "Done /two.html 0"},
                         Crawl(wcSpider, siteTest))
        End Using
    End Sub

    <Fact>
    Public Sub IncludeAndExcludePrefixesCompareInAnyCase()
        Using siteTest As New TestSite(Pages(
            "/", "<a href=""in/a.html"">a</a> <a href=""in/x/b.html"">b</a> <a href=""out.html"">o</a>",
            "/in/a.html", "A", "/in/x/b.html", "B", "/out.html", "Out"))
            Dim wcSpider As New WebCrawler()
            ' The include prefix is upper-cased and the exclude prefix has an upper-case path, yet
            ' both match the lower-case links. in/x/b.html falls under the exclude, and out.html
            ' lies outside the include, leaving only the root and in/a.html.
            wcSpider.SetIncludes({UCase(siteTest.Root) & "IN/"})
            wcSpider.SetExcludes({siteTest.Root & "IN/X/"})

            Assert.Equal({"New / 0", "New /in/a.html 1"},
                         Sorted(Crawl(wcSpider, siteTest).Where(Function(strLine) strLine.StartsWith("New"))))
        End Using
    End Sub

    <Fact>
    Public Sub RobotsTxtDisallowCountsOnlyUnderUserAgentStar()
        Using siteTest As New TestSite(Pages(
            "/robots.txt", "User-agent: other" & vbLf & "Disallow: /b/" & vbLf & vbLf &
                           "User-agent: *" & vbLf & "Crawl-delay: 1" & vbLf & "Disallow: /a/ # private" & vbLf &
                           "Allow: /d/" & vbLf & "Disallow: /c/*" & vbLf & vbLf & "Sitemap: /sitemap.xml" & vbLf,
            "/", "<a href=""a/x.html"">x</a> <a href=""b/y.html"">y</a> <a href=""c/z.html"">z</a> <a href=""d/w.html"">w</a>",
            "/a/x.html", "X", "/b/y.html", "Y", "/c/z.html", "Z", "/d/w.html", "W"))
            Assert.Equal({"New / 0", "New /b/y.html 1", "New /d/w.html 1"},
                         Sorted(Crawl(New WebCrawler(), siteTest).Where(Function(strLine) strLine.StartsWith("New"))))
        End Using
    End Sub

    <Fact>
    Public Sub NoFollowFromTheMetaTagOrTheHandlerSkipsThePageLinks()
        ' An upper-case ROBOTS meta tag with NOINDEX, NOFOLLOW sets both flags on the page. The
        ' log shows one.html is never loaded.
        Using siteTest As New TestSite(Pages(
            "/", "<META NAME=""ROBOTS"" CONTENT=""NOINDEX, NOFOLLOW""><a href=""one.html"">1</a>",
            "/one.html", "One"))
            Dim wcSpider As New WebCrawler()
            Dim strFlags As String = ""
            AddHandler wcSpider.NewPage, Sub(URL As String, Page As HTMLPage, Level As Integer, ByRef NoFollow As Boolean) _
                strFlags = Page.NoIndex & " " & Page.NoFollow

            Assert.Equal({"New / 0", "Done / 0"}, Crawl(wcSpider, siteTest))
            Assert.Equal("True True", strFlags)
        End Using

        Using siteTest As New TestSite(Pages(
            "/", "<a href=""one.html"">1</a>",
            "/one.html", "One"))
            Dim wcSpider As New WebCrawler()
            ' Setting the ByRef NoFollow argument in the handler skips the page's links just as
            ' the meta tag does.
            AddHandler wcSpider.NewPage, Sub(URL As String, Page As HTMLPage, Level As Integer, ByRef NoFollow As Boolean) _
                NoFollow = True

            Assert.Equal({"New / 0", "Done / 0"}, Crawl(wcSpider, siteTest))
        End Using
    End Sub

    <Fact>
    Public Sub DisposeFromNewPageStopsBeforeTheNextLinkOrQueuedPage()
        Using siteTest As New TestSite(Pages(
            "/", "<a href=""one.html"">1</a> <a href=""two.html"">2</a>",
            "/one.html", "One", "/two.html", "Two"))
            Dim wcSpider As New WebCrawler()
            ' Disposing during the root's NewPage ends the crawl at once. No link is loaded, and
            ' not even the root's PageComplete is logged.
            AddHandler wcSpider.NewPage, Sub(URL As String, Page As HTMLPage, Level As Integer, ByRef NoFollow As Boolean) _
                wcSpider.Dispose()

            Assert.Equal({"New / 0"}, Crawl(wcSpider, siteTest))
        End Using

        Using siteTest As New TestSite(Pages(
            "/", "<a href=""one.html"">1</a> <a href=""two.html"">2</a>",
            "/one.html", "One", "/two.html", "Two"))
            Dim wcSpider As New WebCrawler()
            wcSpider.MaxLevel = 0
            ' With MaxLevel 0, the root's links are queued as new starts. Disposing on the first
            ' of them, one.html, stops the crawl before two.html, so exactly two "New" lines
            ' appear.
            AddHandler wcSpider.NewPage, Sub(URL As String, Page As HTMLPage, Level As Integer, ByRef NoFollow As Boolean) _
                If URL <> siteTest.Root Then wcSpider.Dispose()

            Assert.Equal(2, Crawl(wcSpider, siteTest).Where(Function(strLine) strLine.StartsWith("New")).Count())
        End Using
    End Sub

End Class
