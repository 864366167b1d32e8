Partial Public Class frmTest
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents btnCrawlURL As System.Windows.Forms.Button
    Friend WithEvents lstQueue As System.Windows.Forms.ListBox
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.txtURL = New System.Windows.Forms.TextBox()
        Me.txtSource = New System.Windows.Forms.TextBox()
        Me.pbLoadProgress = New System.Windows.Forms.ProgressBar()
        Me.stsFooter = New System.Windows.Forms.StatusBar()
        Me.StatusBarPanel1 = New System.Windows.Forms.StatusBarPanel()
        Me.StatusBarPanel2 = New System.Windows.Forms.StatusBarPanel()
        Me.btnCrawlURL = New System.Windows.Forms.Button()
        Me.lstQueue = New System.Windows.Forms.ListBox()
        CType(Me.StatusBarPanel1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.StatusBarPanel2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'txtURL
        '
        Me.txtURL.Location = New System.Drawing.Point(96, 8)
        Me.txtURL.Name = "txtURL"
        Me.txtURL.Size = New System.Drawing.Size(408, 20)
        Me.txtURL.TabIndex = 1
        Me.txtURL.Text = "http://www.bbc.co.uk"
        '
        'txtSource
        '
        Me.txtSource.Location = New System.Drawing.Point(8, 40)
        Me.txtSource.Multiline = True
        Me.txtSource.Name = "txtSource"
        Me.txtSource.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtSource.Size = New System.Drawing.Size(496, 192)
        Me.txtSource.TabIndex = 3
        Me.txtSource.Text = ""
        '
        'pbLoadProgress
        '
        Me.pbLoadProgress.Location = New System.Drawing.Point(403, 444)
        Me.pbLoadProgress.Name = "pbLoadProgress"
        Me.pbLoadProgress.Size = New System.Drawing.Size(88, 14)
        Me.pbLoadProgress.TabIndex = 13
        '
        'stsFooter
        '
        Me.stsFooter.Location = New System.Drawing.Point(0, 438)
        Me.stsFooter.Name = "stsFooter"
        Me.stsFooter.Panels.AddRange(New System.Windows.Forms.StatusBarPanel() {Me.StatusBarPanel1, Me.StatusBarPanel2})
        Me.stsFooter.ShowPanels = True
        Me.stsFooter.Size = New System.Drawing.Size(508, 24)
        Me.stsFooter.TabIndex = 12
        '
        'StatusBarPanel1
        '
        Me.StatusBarPanel1.AutoSize = System.Windows.Forms.StatusBarPanelAutoSize.Spring
        Me.StatusBarPanel1.Width = 392
        '
        'btnCrawlURL
        '
        Me.btnCrawlURL.Location = New System.Drawing.Point(16, 8)
        Me.btnCrawlURL.Name = "btnCrawlURL"
        Me.btnCrawlURL.Size = New System.Drawing.Size(72, 23)
        Me.btnCrawlURL.TabIndex = 14
        Me.btnCrawlURL.Text = "Crawl URL:"
        '
        'lstQueue
        '
        Me.lstQueue.HorizontalScrollbar = True
        Me.lstQueue.Location = New System.Drawing.Point(8, 240)
        Me.lstQueue.Name = "lstQueue"
        Me.lstQueue.Size = New System.Drawing.Size(496, 186)
        Me.lstQueue.TabIndex = 15
        '
        'frmTest
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(508, 462)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lstQueue, Me.btnCrawlURL, Me.pbLoadProgress, Me.stsFooter, Me.txtSource, Me.txtURL})
        Me.Name = "frmTest"
        Me.Text = "Test Charlotte"
        CType(Me.StatusBarPanel1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.StatusBarPanel2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents StatusBarPanel2 As System.Windows.Forms.StatusBarPanel
    Friend WithEvents StatusBarPanel1 As System.Windows.Forms.StatusBarPanel
    Friend WithEvents stsFooter As System.Windows.Forms.StatusBar
    Friend WithEvents pbLoadProgress As System.Windows.Forms.ProgressBar
    Friend WithEvents txtURL As System.Windows.Forms.TextBox
    Friend WithEvents txtSource As System.Windows.Forms.TextBox

End Class
