Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' Serves the given pages, by path, on a free port of 127.0.0.1 and answers 404 for any other
''' path.
''' </summary>
Friend Class TestSite
    Implements IDisposable

    Private ReadOnly m_lstnSite As New HttpListener
    Private ReadOnly m_dicPages As Dictionary(Of String, String)
    Public ReadOnly Root As String

    ''' <summary>
    ''' Finds a free port by binding a TcpListener to port 0 and reading the port the system
    ''' assigned, then stops it so the HttpListener can claim the same port. The prefix ends in "/"
    ''' because HttpListener requires it. Serving runs on a background thread, so a test that never
    ''' disposes the site does not keep the process alive.
    ''' </summary>
    Public Sub New(ByVal Pages As Dictionary(Of String, String))
        m_dicPages = Pages
        Dim tcpFree As New TcpListener(IPAddress.Loopback, 0)
        tcpFree.Start()
        Root = "http://127.0.0.1:" & CType(tcpFree.LocalEndpoint, IPEndPoint).Port & "/"
        tcpFree.Stop()
        m_lstnSite.Prefixes.Add(Root)
        m_lstnSite.Start()
        Dim thrServe As New Thread(AddressOf Serve)
        thrServe.IsBackground = True
        thrServe.Start()
    End Sub

    ''' <summary>
    ''' Answers one request at a time, in arrival order. The path lookup uses the dictionary's
    ''' default comparer, which is case-sensitive. A 404 goes out with an empty body. Close sends
    ''' each response.
    ''' </summary>
    Private Sub Serve()
        Try
            While True
                Dim ctxRequest As HttpListenerContext = m_lstnSite.GetContext()
                Dim strPage As String = Nothing
                If m_dicPages.TryGetValue(ctxRequest.Request.Url.AbsolutePath, strPage) Then
                    Dim bytPage() As Byte = Encoding.UTF8.GetBytes(strPage)
                    ctxRequest.Response.ContentType = "text/html; charset=utf-8"
                    ctxRequest.Response.OutputStream.Write(bytPage, 0, bytPage.Length)
                Else
                    ctxRequest.Response.StatusCode = 404
                End If
                ctxRequest.Response.Close()
            End While
        Catch ex As Exception
            ' The listener was closed.
        End Try
    End Sub

    ''' <summary>
    ''' Closing the listener makes the blocked GetContext in Serve throw, which ends its loop and
    ''' its thread.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        m_lstnSite.Close()
    End Sub

End Class
