' A Windows Forms harness that drives a WebCrawler and shows its progress. On load it reads
' include and exclude lists from text files beside the executable and hands them to the crawler.
' The button seeds the queue list with the typed URL and runs the crawl on the UI thread. Crawler
' events update the status bar, progress bar, source box and queue list while the crawl runs, each
' calling DoEvents so the form repaints.
Imports Charlotte
Imports WebWagon

Partial Public Class frmTest

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' Entry point; Windows Forms needs the single-threaded apartment set on this thread before
    ''' Application.Run.
    ''' </summary>
    <STAThread()> Public Shared Sub Main()
        Application.Run(New frmTest)
    End Sub


    ''' <summary>
    ''' WithEvents is what lets the Handles clauses below bind to the crawler's events.
    ''' </summary>
    Private WithEvents m_wcSpider As New WebCrawler()

    Private Sub frmTest_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim strIncludes As String = Application.StartupPath + "\Includes.txt"
        Dim strExcludes As String = Application.StartupPath + "\Excludes.txt"
        ' The lists are set once at load, before any crawl can start from the button.
        m_wcSpider.SetIncludes(LoadArrayFromFile(strIncludes))
        m_wcSpider.SetExcludes(LoadArrayFromFile(strExcludes))

    End Sub

    Private Sub btnCrawlURL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCrawlURL.Click

        btnCrawlURL.Enabled = False
        Cursor.Current = Cursors.AppStarting
        lstQueue.Items.Clear()

        lstQueue.Items.Add(txtURL.Text)
        ' CrawlURL blocks until the crawl ends, and the event handlers run during the call, so the
        ' lines after it run only once crawling is finished.
        m_wcSpider.CrawlURL(txtURL.Text)

        Cursor.Current = Cursors.Default
        btnCrawlURL.Enabled = True
        MessageBox.Show("Complete")

    End Sub


#Region "Utilities"


    ''' <summary>
    ''' Reads a file one trimmed line per entry, skipping blank lines and lines starting with '#'. A
    ''' file whose lines are all skipped returns Nothing.
    ''' </summary>
    Private Function LoadArrayFromFile(ByVal strFileName As String) As String()

        ' Load a simple array with a package file listing

        Dim nFN As Integer = FreeFile()
        FileOpen(nFN, strFileName, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)

        Dim nSize As Integer = 0
        Dim aryWorking() As String

        While Not EOF(nFN)
            Dim str As String = Trim(LineInput(nFN))
            If str <> "" And Strings.Left(str, 1) <> "#" Then
                ' The array grows by one for each kept line, so nSize always holds the next free
                ' index.
                ReDim Preserve aryWorking(nSize)
                aryWorking(nSize) = str
                nSize = aryWorking.Length
            End If
        End While

        FileClose(nFN)

        Return aryWorking

    End Function


#End Region


#Region "Spidering Related"

    Private Sub m_wcSpider_LoadProgress(ByVal URL As String, ByVal Maximum As Long, ByVal Value As Long) Handles m_wcSpider.LoadProgress
        Try
            ' Negative values go straight to the assignments below, where the Catch handles any
            ' value the ProgressBar rejects.
            If Maximum < 0 Or Value < 0 Then
                'This event does not use optimistic values.
                'Either one of these can be zero - which is what makes things tricky.
            ElseIf (Maximum + Value) = 0 Then
                'At this point - neither side has ever been sored before,.. but this is our
                'first event now.
                PutStatus("Loading: " & URL)
            ElseIf Maximum = Value Then
                'At this point everything has been resolved to the maximum.. I'm not *positive*
                'when this happens except in client-cache is involved.
                PutStatus("")
                ' A finished load, for example 500 of 500, clears the status and resets the bar to
                ' 0 of 0.
                Value = 0
                Maximum = 0
            End If

            pbLoadProgress.Maximum = Maximum
            pbLoadProgress.Minimum = 0
            pbLoadProgress.Value = Value

        Catch
            Debug.WriteLine("Error")
        End Try

        Application.DoEvents()

    End Sub

    Private Sub m_wcSpider_LoadStatus(ByVal URL As String, ByVal Description As String) Handles m_wcSpider.LoadStatus
        Try
            PutStatus(Description & ": " & URL)
            Application.DoEvents()
        Catch
            Debug.WriteLine("Error")
        End Try
    End Sub

    Private Sub PutStatus(ByVal strPutThis As String)
        Try
            stsFooter.Panels(0).Text = strPutThis
            Application.DoEvents()
        Catch
        End Try
    End Sub

    Private Sub m_wcSpider_NewPage(ByVal URL As String, ByVal Page As Charlotte.HTMLPage, ByVal Level As Integer, ByRef NoFollow As Boolean) Handles m_wcSpider.NewPage
        Try
            txtSource.Text = Page.Text
            Application.DoEvents()
        Catch
        End Try
    End Sub

    Private Sub m_wcSpider_Queuing(ByVal URL As String, ByVal Level As Integer, ByVal HRefs() As String) Handles m_wcSpider.Queuing
        Try
            txtURL.Text = URL
            Dim nIdx As Integer
            ' Each link the crawler queues is appended to the list, so later PageComplete events
            ' can find it by text.
            For nIdx = 0 To HRefs.Length() - 1
                lstQueue.Items.Add(HRefs(nIdx))
            Next

        Catch
        End Try
    End Sub

    Private Sub m_wcSpider_PageComplete(ByVal URL As String, ByVal ReturnCode As Integer) Handles m_wcSpider.PageComplete
        Try
            Dim nIndex As Integer
            nIndex = InList(lstQueue, URL)
            If nIndex >= 0 Then
                ' The prefix stops this entry from matching again, so a repeated URL marks its
                ' next copy in the list, or nothing.
                lstQueue.Items(nIndex) = "Complete - " & lstQueue.Items(nIndex)
                lstQueue.SelectedIndex = nIndex
                lstQueue.TopIndex = nIndex
            End If
            PutStatus("Done with: " & URL)
        Catch
        End Try
    End Sub


    Private Function InList(ByVal lstSearch As System.Windows.Forms.ListBox, ByVal strLookFor As String) As Integer
        'return -1 if not found, otherwise, index.
        Dim nResult As Integer = -1

        Dim nIdx As Integer
        For nIdx = 0 To lstSearch.Items.Count - 1
            ' Both sides are trimmed, and the loop exits on the first match.
            If Trim(lstSearch.Items(nIdx)) = Trim(strLookFor) Then
                nResult = nIdx
                Exit For
            End If
        Next

        Return nResult


    End Function

#End Region

    Private Sub frmTest_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        ' After the crawler is disposed, End terminates the whole process.
        m_wcSpider.Dispose()
        End

    End Sub
End Class
