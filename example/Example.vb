''' <summary>
''' Uploads a file to the content service and downloads it again.
''' Arguments: service URL, authentication token, file path, context id.
''' </summary>
Module Example
    Sub Main(ByVal args() As String)
        Dim info As New FileInfo(args(2))
        Dim contents() As Byte = File.ReadAllBytes(info.FullName)
        Dim service As New ContentService()
        service.Url = args(0)
        service.OTAuthenticationValue = New OTAuthentication With {.AuthenticationToken = args(1)}
        service.contextID = New [string] With {.Text = New String() {args(3)}}
        service.fileAtts = New FileAtts With {.FileName = info.Name, .FileSize = info.Length, .CreatedDate = info.CreationTime, .ModifiedDate = info.LastWriteTime}
        Dim id As String = service.UploadContent(contents)
        Console.WriteLine("Uploaded as {0}; token now {1}", id, service.OTAuthenticationValue.AuthenticationToken)
        Dim back() As Byte = service.DownloadContent(id)
        Console.WriteLine("Downloaded {0} bytes; same as sent: {1}", back.Length, back.SequenceEqual(contents))
    End Sub
End Module
