''' <summary>
''' Each job of ContentService as a caller runs it, against the stand-in server started on a free
''' loopback port for each test.
''' </summary>
Public Class ContentServiceTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own server, port and empty
    ''' Stored dictionary.
    ''' </summary>
    Private ReadOnly server As ContentServer
    ''' <summary>
    ''' This is 22 bytes of UTF-8. NewClient sends that length as FileSize, and the tests compare
    ''' both stored and downloaded bytes against this array.
    ''' </summary>
    Private ReadOnly contents() As Byte = Encoding.UTF8.GetBytes("contents of report.txt")

    Public Sub New()
        Me.server = New ContentServer(FreePort())
        Me.server.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the listener makes the blocked GetContext throw while IsListening is false, so
        ' the server's background thread returns.
        Me.server.Stop()
    End Sub

    Private Shared Function FreePort() As Integer
        ' Port 0 lets the system pick any free loopback port.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        ' The chosen port is read after Start and before Stop releases it for the server to bind.
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    Private Function NewClient() As ContentService
        Dim client As New ContentService()
        client.Url = Me.server.Url
        ' The token must be non-empty, or the server answers every call with a fault.
        client.OTAuthenticationValue = New OTAuthentication With {.AuthenticationToken = "token-1"}
        ' The server keeps the context and file name headers only on upload, where the first test
        ' reads them back.
        client.contextID = New [string] With {.Text = New String() {"context-7"}}
        client.fileAtts = New FileAtts With {.FileName = "report.txt", .FileSize = Me.contents.Length}
        Return client
    End Function

    <Fact>
    Public Sub UploadSendsHeadersAndRenewsToken()
        Dim client As ContentService = NewClient()
        Dim id As String = client.UploadContent(Me.contents)
        ' The indexer throws if the returned id was never stored, so this line also checks that
        ' the id is the server's key.
        Dim stored As ContentServer.StoredContent = Me.server.Stored(id)
        Assert.Equal("report.txt", stored.FileName)
        Assert.Equal("context-7", stored.ContextText)
        Assert.Equal(Me.contents, stored.Contents)
        Assert.False(String.IsNullOrEmpty(client.OTAuthenticationValue.AuthenticationToken))
        ' Each server answer carries a fresh random token in its header, so a changed value shows
        ' the client took the header from the response.
        Assert.NotEqual("token-1", client.OTAuthenticationValue.AuthenticationToken)
    End Sub

    <Fact>
    Public Sub DownloadReturnsUploadedBytes()
        Dim client As ContentService = NewClient()
        Assert.Equal(Me.contents, client.DownloadContent(client.UploadContent(Me.contents)))
    End Sub

    <Fact>
    Public Async Function UploadAsyncRaisesCompletedWithIdAndState() As Task
        Dim client As ContentService = NewClient()
        Dim done As New TaskCompletionSource(Of UploadContentCompletedEventArgs)
        ' The completed event is turned into a task the test can await.
        AddHandler client.UploadContentCompleted, Sub(sender, e) done.SetResult(e)
        Dim state As New Object()
        client.UploadContentAsync(Me.contents, state)
        Dim args As UploadContentCompletedEventArgs = Await done.Task
        ' Same checks that the exact state object came back, not an equal copy.
        Assert.Same(state, args.UserState)
        Assert.Equal(Me.contents, Me.server.Stored(args.Result).Contents)
    End Function

    <Fact>
    Public Async Function DownloadAsyncRaisesCompletedWithBytes() As Task
        Dim client As ContentService = NewClient()
        Dim id As String = client.UploadContent(Me.contents)
        Dim done As New TaskCompletionSource(Of DownloadContentCompletedEventArgs)
        AddHandler client.DownloadContentCompleted, Sub(sender, e) done.SetResult(e)
        client.DownloadContentAsync(id)
        Assert.Equal(Me.contents, (Await done.Task).Result)
    End Function

    <Fact>
    Public Sub BeginEndUploadAndDownload()
        Dim client As ContentService = NewClient()
        ' Both callback and state are Nothing; each End call waits for its Begin call to finish.
        Dim id As String = client.EndUploadContent(client.BeginUploadContent(Me.contents, Nothing, Nothing))
        Assert.Equal(Me.contents, client.EndDownloadContent(client.BeginDownloadContent(id, Nothing, Nothing)))
    End Sub

    <Fact>
    Public Async Function CancelAsyncCancelsPendingCall() As Task
        ' A listener that takes the connection and never answers keeps the call pending.
        Dim silent As New TcpListener(IPAddress.Loopback, 0)
        ' The listener accepts connections but never reads or replies, so the request stays
        ' pending until it is cancelled.
        silent.Start()
        Try
            Dim client As ContentService = NewClient()
            client.Url = "http://127.0.0.1:" & CType(silent.LocalEndpoint, IPEndPoint).Port & "/services/ContentService"
            Dim done As New TaskCompletionSource(Of UploadContentCompletedEventArgs)
            AddHandler client.UploadContentCompleted, Sub(sender, e) done.SetResult(e)
            Dim state As New Object()
            client.UploadContentAsync(Me.contents, state)
            ' The state object is what identifies which pending call to cancel.
            client.CancelAsync(state)
            Dim args As UploadContentCompletedEventArgs = Await done.Task
            Assert.True(args.Cancelled)
            ' AsyncCompletedEventArgs throws InvalidOperationException from Result once Cancelled
            ' is true.
            Assert.Throws(Of InvalidOperationException)(Function() args.Result)
        Finally
            silent.Stop()
        End Try
    End Function

    <Fact>
    Public Async Function FaultsReachTheCaller() As Task
        Dim client As ContentService = NewClient()
        ' The unknown id makes the server throw; Answer turns that into a soap:Fault with status
        ' 500, which the caller must see as SoapException.
        Assert.Throws(Of SoapException)(Function() client.DownloadContent("no-such-id"))

        ' Without the authentication header the server finds no token and faults before it reads
        ' the action.
        client.OTAuthenticationValue = Nothing
        Assert.Throws(Of SoapException)(Function() client.UploadContent(Me.contents))

        Dim done As New TaskCompletionSource(Of DownloadContentCompletedEventArgs)
        AddHandler client.DownloadContentCompleted, Sub(sender, e) done.SetResult(e)
        client.DownloadContentAsync("no-such-id")
        Dim args As DownloadContentCompletedEventArgs = Await done.Task
        Assert.IsType(Of SoapException)(args.Error)
        ' On the async path the fault arrives in Error, and reading Result rethrows it wrapped in
        ' TargetInvocationException.
        Assert.Throws(Of TargetInvocationException)(Function() args.Result)
    End Function
End Class
