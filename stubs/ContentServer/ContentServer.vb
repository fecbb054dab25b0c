''' <summary>
''' Stand-in for the document server's content service, which can't be had here. It plays the
''' SOAP 1.1 operations UploadContent and DownloadContent on 127.0.0.1 and keeps uploads in
''' memory. Sign-in is not rebuilt: any non-empty authentication token is taken, and every answer
''' carries a new one. Each answer uses the namespaces of the request it answers.
''' </summary>
Public Class ContentServer
    Public Class StoredContent
        Public Contents() As Byte
        Public FileName As String
        Public ContextText As String
    End Class

    Private Const SoapNamespace As String = "http://schemas.xmlsoap.org/soap/envelope/"

    Private ReadOnly listener As New HttpListener()

    ''' <summary>The uploads, by the id that UploadContent returned.</summary>
    Public ReadOnly Stored As New Dictionary(Of String, StoredContent)

    Public ReadOnly Url As String

    Public Sub New(ByVal port As Integer)
        Me.Url = "http://127.0.0.1:" & port & "/services/ContentService"
        Me.listener.Prefixes.Add("http://127.0.0.1:" & port & "/services/")
    End Sub

    Public Shared Sub Main(ByVal args() As String)
        Dim server As New ContentServer(Integer.Parse(args(0)))
        server.Start()
        Console.WriteLine(server.Url)
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>Starts listening and answers requests one at a time on a background thread.</summary>
    Public Sub Start()
        Me.listener.Start()
        Dim worker As New Thread(AddressOf Me.Serve)
        worker.IsBackground = True
        worker.Start()
    End Sub

    Public Sub [Stop]()
        Me.listener.Close()
    End Sub

    Private Sub Serve()
        Do
            Dim context As HttpListenerContext
            Try
                context = Me.listener.GetContext()
            Catch ex As Exception When Not Me.listener.IsListening
                Return
            End Try
            Me.Answer(context)
        Loop
    End Sub

    Private Sub Answer(ByVal context As HttpListenerContext)
        Dim reply As String
        Try
            Dim request As New XmlDocument()
            request.Load(context.Request.InputStream)
            reply = Me.Perform(request, ("" & context.Request.Headers("SOAPAction")).Trim(""""c))
            context.Response.StatusCode = 200
        Catch ex As Exception
            reply = "<soap:Body><soap:Fault><faultcode>soap:Client</faultcode><faultstring>" & SecurityElement.Escape(ex.Message) & "</faultstring><detail/></soap:Fault></soap:Body>"
            context.Response.StatusCode = 500
        End Try
        Dim body() As Byte = Text.Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""" & SoapNamespace & """>" & reply & "</soap:Envelope>")
        context.Response.ContentType = "text/xml; charset=utf-8"
        context.Response.ContentLength64 = body.Length
        context.Response.OutputStream.Write(body, 0, body.Length)
        context.Response.Close()
    End Sub

    ''' <summary>Carries out one call and returns the Header and Body of its answer.</summary>
    Private Function Perform(ByVal request As XmlDocument, ByVal action As String) As String
        Dim header As XmlNode = Child(request.DocumentElement, "Header")
        Dim operation As XmlNode = Child(request.DocumentElement, "Body").FirstChild
        Dim token As XmlNode = Child(Child(header, "OTAuthentication"), "AuthenticationToken")
        If token Is Nothing OrElse token.InnerText = "" Then
            Throw New ArgumentException("An authentication token is required.")
        End If
        Dim name As String = action.Substring(action.LastIndexOf("/"c) + 1)
        Dim result As String
        Select Case name
            Case "UploadContent"
                Dim item As New StoredContent()
                item.Contents = Convert.FromBase64String(Child(operation, "contents").InnerText)
                Dim fileName As XmlNode = Child(Child(header, "fileAtts"), "FileName")
                If fileName IsNot Nothing Then item.FileName = fileName.InnerText
                Dim contextID As XmlNode = Child(header, "contextID")
                If contextID IsNot Nothing Then item.ContextText = contextID.InnerText
                result = Guid.NewGuid().ToString("N")
                Me.Stored(result) = item
                Console.WriteLine("Uploaded {0}: {1}, {2} bytes", result, item.FileName, item.Contents.Length)
            Case "DownloadContent"
                Dim id As String = Child(operation, "contextID").InnerText
                Dim item As StoredContent = Nothing
                If Not Me.Stored.TryGetValue(id, item) Then
                    Throw New ArgumentException("No content has the id " & id & ".")
                End If
                result = Convert.ToBase64String(item.Contents)
            Case Else
                Throw New ArgumentException("Unknown SOAPAction: " & action)
        End Select
        Return "<soap:Header><OTAuthentication xmlns=""" & token.ParentNode.NamespaceURI & """><AuthenticationToken>" & Guid.NewGuid().ToString("N") & "</AuthenticationToken></OTAuthentication></soap:Header>" &
            "<soap:Body><" & name & "Response xmlns=""" & operation.NamespaceURI & """><" & name & "Result>" & result & "</" & name & "Result></" & name & "Response></soap:Body>"
    End Function

    ''' <summary>The first child element of node with the given local name, or Nothing.</summary>
    Private Shared Function Child(ByVal node As XmlNode, ByVal localName As String) As XmlNode
        If node Is Nothing Then Return Nothing
        For Each element As XmlNode In node.ChildNodes
            If element.LocalName = localName Then Return element
        Next
        Return Nothing
    End Function
End Class
