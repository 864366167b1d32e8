' Extends the WebWagon page with two robots flags that callers read after a load. When the base
' class raises LoadStatus with "Complete", the page's Meta tags are scanned for a robots
' directive. On "Error" both flags are set, so a failed page is neither indexed nor followed. Any
' other status description leaves the flags as they were.
Imports System.Text.RegularExpressions

Public Class HTMLPage
    Inherits WebWagon.HTMLPage

    Private m_bNoIndex As Boolean
    Private m_bNoFollow As Boolean

    Public ReadOnly Property NoIndex() As Boolean
        Get
            Return m_bNoIndex
        End Get
    End Property

    Public ReadOnly Property NoFollow() As Boolean
        Get
            Return m_bNoFollow
        End Get
    End Property

    Private Sub HTMLPage_LoadStatus(ByVal URL As String, ByVal Description As String) Handles MyBase.LoadStatus
        If StrComp(Description, "Complete", vbTextCompare) = 0 Then
            SetRobotFlags()
        ElseIf StrComp(Description, "Error", vbTextCompare) = 0 Then
            m_bNoIndex = True
            m_bNoFollow = True
        End If
    End Sub

    Private Sub SetRobotFlags()
        Dim strMetaTags() As String
        strMetaTags = GetTagsByName("Meta")
        ' With no Meta tags both flags are cleared, so values from the previous load do not carry
        ' over.
        If strMetaTags Is Nothing Then
            m_bNoIndex = False
            m_bNoFollow = False
        Else
            m_bNoIndex = False
            m_bNoFollow = False
            Dim intIndex As Integer
            For intIndex = 0 To UBound(strMetaTags)
                ' The name test needs a double-quoted value. The name and the content words are
                ' matched in any case, the content words anywhere in the tag.
                If Regex.IsMatch(strMetaTags(intIndex), "name\s*=\s*\""+robots", RegexOptions.IgnoreCase) Then
                    ' The word can appear anywhere in the tag text, so content="noindex,nofollow"
                    ' sets both flags, and a second robots tag can add a flag but never clear one.
                    If InStr(strMetaTags(intIndex), "noindex", vbTextCompare) > 0 Then
                        m_bNoIndex = True
                    End If
                    If InStr(strMetaTags(intIndex), "nofollow", vbTextCompare) > 0 Then
                        m_bNoFollow = True
                    End If
                End If
            Next
        End If
    End Sub

End Class
