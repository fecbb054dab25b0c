' Wraps a SOAP content service that uploads and downloads byte content, offering each operation as
' a blocking call, as a Begin/End pair, and as an Async method that raises a completion event.
' Callers set the header properties on a ContentService instance before calling. The
' authentication header goes out with both operations and is read back from each response, while
' the context and file-attribute headers go only with uploads. An upload returns a string, and a
' download takes a string context identifier in the message body and returns bytes. The other
' classes define those headers and the completion event arguments and delegates.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization


<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.1"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Web.Services.WebServiceBindingAttribute(Name:="BasicHttpBinding_ContentService", [Namespace]:="urn:Core.service.livelink.opentext.com"),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(ServiceDataObject))>  _
Partial Public Class ContentService
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
    
    ''' <summary>
    ''' Holds the authentication header. Both operations mark it InOut, so a header in a response
    ''' replaces this value and later calls send the replacement.
    ''' </summary>
    Private OTAuthenticationValueField As OTAuthentication
    
    ''' <summary>
    ''' Holds the context header, which is sent only with UploadContent. Its type is the header
    ''' class declared below, not System.String.
    ''' </summary>
    Private contextIDField As [string]
    
    ''' <summary>
    ''' Holds the file-attribute header. It is sent only with UploadContent, and its Nothing-valued
    ''' properties are written as nil elements.
    ''' </summary>
    Private fileAttsField As FileAtts
    
    ''' <summary>
    ''' Each of these callbacks is created on the first Async call for its operation and reused by
    ''' later ones.
    ''' </summary>
    Private UploadContentOperationCompleted As System.Threading.SendOrPostCallback
    
    Private DownloadContentOperationCompleted As System.Threading.SendOrPostCallback
    
    Public Sub New()
        MyBase.New
        ' Each call posts to this endpoint unless the caller assigns Url first.
        Me.Url = "http://contentserver.example:6184/services/ContentService"
    End Sub
    
    ''' <summary>
    ''' Set this before calling either operation so the header is sent. After a call it holds
    ''' whatever the response returned.
    ''' </summary>
    Public Property OTAuthenticationValue() As OTAuthentication
        Get
            Return Me.OTAuthenticationValueField
        End Get
        Set
            Me.OTAuthenticationValueField = value
        End Set
    End Property
    
    ''' <summary>
    ''' The SoapHeader attribute on UploadContent names this property, so it must stay a public
    ''' member of this exact name.
    ''' </summary>
    Public Property contextID() As [string]
        Get
            Return Me.contextIDField
        End Get
        Set
            Me.contextIDField = value
        End Set
    End Property
    
    Public Property fileAtts() As FileAtts
        Get
            Return Me.fileAttsField
        End Get
        Set
            Me.fileAttsField = value
        End Set
    End Property
    
    Public Event UploadContentCompleted As UploadContentCompletedEventHandler
    
    Public Event DownloadContentCompleted As DownloadContentCompletedEventHandler
    
    ''' <summary>
    ''' Sends the bytes base64-encoded in a wrapped literal message along with the three headers,
    ''' and blocks until the reply arrives. SOAP faults and transport errors come back as
    ''' exceptions.
    ''' </summary>
    <System.Web.Services.Protocols.SoapHeaderAttribute("contextID"),  _
     System.Web.Services.Protocols.SoapHeaderAttribute("OTAuthenticationValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.InOut),  _
     System.Web.Services.Protocols.SoapHeaderAttribute("fileAtts"),  _
     System.Web.Services.Protocols.SoapDocumentMethodAttribute("urn:Core.service.livelink.opentext.com/UploadContent", RequestNamespace:="urn:Core.service.livelink.opentext.com", ResponseNamespace:="urn:Core.service.livelink.opentext.com", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function UploadContent(<System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal contents() As Byte) As String
        ' Invoke returns the deserialized out values, with the return value first.
        Dim results() As Object = Me.Invoke("UploadContent", New Object() {contents})
        ' Option Strict Off allows this narrowing conversion. A null result stays Nothing.
        Return CType(results(0),String)
    End Function
    
    Public Function BeginUploadContent(ByVal contents() As Byte, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' The request goes out carrying the header values held at this moment. The matching
        ' EndUploadContent call yields the result.
        Return Me.BeginInvoke("UploadContent", New Object() {contents}, callback, asyncState)
    End Function
    
    Public Function EndUploadContent(ByVal asyncResult As System.IAsyncResult) As String
        ' EndInvoke waits for completion if needed and rethrows any failure from the call.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),String)
    End Function
    
    Public Overloads Sub UploadContentAsync(ByVal contents() As Byte)
        ' Passes Nothing as the user state, so this call's completion cannot be told apart by
        ' state.
        Me.UploadContentAsync(contents, Nothing)
    End Sub
    
    Public Overloads Sub UploadContentAsync(ByVal contents() As Byte, ByVal userState As Object)
        ' Creates the delegate once, so every pending upload shares a single completion path.
        If (Me.UploadContentOperationCompleted Is Nothing) Then
            Me.UploadContentOperationCompleted = AddressOf Me.OnUploadContentOperationCompleted
        End If
        ' Returns at once. The callback runs later with an InvokeCompletedEventArgs that carries
        ' results, error, cancellation and state.
        Me.InvokeAsync("UploadContent", New Object() {contents}, Me.UploadContentOperationCompleted, userState)
    End Sub
    
    Private Sub OnUploadContentOperationCompleted(ByVal arg As Object)
        ' Reads the event's hidden backing field. If no handler is attached, the completion is
        ' dropped and any error goes unseen.
        If (Not (Me.UploadContentCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' The arguments are repackaged so that handlers get a typed Result property.
            RaiseEvent UploadContentCompleted(Me, New UploadContentCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Only the authentication header travels with downloads. The context identifier goes in the
    ''' body as an element named contextID, which is why the parameter name differs from the
    ''' property.
    ''' </summary>
    <System.Web.Services.Protocols.SoapHeaderAttribute("OTAuthenticationValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.InOut),  _
     System.Web.Services.Protocols.SoapDocumentMethodAttribute("urn:Core.service.livelink.opentext.com/DownloadContent", RequestNamespace:="urn:Core.service.livelink.opentext.com", ResponseNamespace:="urn:Core.service.livelink.opentext.com", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function DownloadContent(<System.Xml.Serialization.XmlElementAttribute("contextID")> ByVal contextID1 As String) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
        Dim results() As Object = Me.Invoke("DownloadContent", New Object() {contextID1})
        ' Casts the decoded base64 payload back to a byte array.
        Return CType(results(0),Byte())
    End Function
    
    ''' <summary>
    ''' Begin/End pair for downloads. It works the same way as the upload pair, with a byte array as
    ''' the result.
    ''' </summary>
    Public Function BeginDownloadContent(ByVal contextID1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("DownloadContent", New Object() {contextID1}, callback, asyncState)
    End Function
    
    Public Function EndDownloadContent(ByVal asyncResult As System.IAsyncResult) As Byte()
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),Byte())
    End Function
    
    Public Overloads Sub DownloadContentAsync(ByVal contextID1 As String)
        Me.DownloadContentAsync(contextID1, Nothing)
    End Sub
    
    Public Overloads Sub DownloadContentAsync(ByVal contextID1 As String, ByVal userState As Object)
        ' Created lazily and reused, as with uploads.
        If (Me.DownloadContentOperationCompleted Is Nothing) Then
            Me.DownloadContentOperationCompleted = AddressOf Me.OnDownloadContentOperationCompleted
        End If
        Me.InvokeAsync("DownloadContent", New Object() {contextID1}, Me.DownloadContentOperationCompleted, userState)
    End Sub
    
    Private Sub OnDownloadContentOperationCompleted(ByVal arg As Object)
        ' Without subscribers the downloaded bytes are discarded.
        If (Not (Me.DownloadContentCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent DownloadContentCompleted(Me, New DownloadContentCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Hides the base method but only forwards to it. Pass the userState given to an Async call to
    ''' cancel that pending call.
    ''' </summary>
    Public Shadows Sub CancelAsync(ByVal userState As Object)
        MyBase.CancelAsync(userState)
    End Sub
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.1"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.w3.org/2001/XMLSchema"),  _
 System.Xml.Serialization.XmlRootAttribute("contextID", [Namespace]:="urn:Core.service.livelink.opentext.com", IsNullable:=false)>  _
Partial Public Class [string]
    Inherits System.Web.Services.Protocols.SoapHeader
    
    ''' <summary>
    ''' Wire form of the contextID header. XmlText writes these strings as the element's text
    ''' content instead of as child elements.
    ''' </summary>
    Private textField() As String
    
    ''' <summary>
    ''' The root attribute above puts this header on the wire as a contextID element in the service
    ''' namespace.
    ''' </summary>
    <System.Xml.Serialization.XmlTextAttribute()>  _
    Public Property Text() As String()
        Get
            Return Me.textField
        End Get
        Set
            Me.textField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.1"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:api.ecm.opentext.com"),  _
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="urn:api.ecm.opentext.com", IsNullable:=false)>  _
Partial Public Class OTAuthentication
    Inherits System.Web.Services.Protocols.SoapHeader
    
    ''' <summary>
    ''' OTAuthentication is the header that carries the token for both operations.
    ''' </summary>
    Private authenticationTokenField As String
    
    Public Property AuthenticationToken() As String
        Get
            Return Me.authenticationTokenField
        End Get
        Set
            Me.authenticationTokenField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.1"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(FileAtts)),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:Core.service.livelink.opentext.com")>  _
Partial Public MustInherit Class ServiceDataObject
    Inherits System.Web.Services.Protocols.SoapHeader
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.1"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:Core.service.livelink.opentext.com"),  _
 System.Xml.Serialization.XmlRootAttribute("fileAtts", [Namespace]:="urn:Core.service.livelink.opentext.com", IsNullable:=false)>  _
Partial Public Class FileAtts
    Inherits ServiceDataObject
    
    ''' <summary>
    ''' The three nullable fields can stay unset. Because of IsNullable:=true, an unset value is
    ''' sent as an element marked nil instead of being left out.
    ''' </summary>
    Private createdDateField As System.Nullable(Of Date)
    
    ''' <summary>
    ''' FileName has no IsNullable setting, so a Nothing name drops the element from the header.
    ''' </summary>
    Private fileNameField As String
    
    Private fileSizeField As System.Nullable(Of Long)
    
    Private modifiedDateField As System.Nullable(Of Date)
    
    ''' <summary>
    ''' Setting Nothing here sends an explicit nil CreatedDate.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property CreatedDate() As System.Nullable(Of Date)
        Get
            Return Me.createdDateField
        End Get
        Set
            Me.createdDateField = value
        End Set
    End Property
    
    Public Property FileName() As String
        Get
            Return Me.fileNameField
        End Get
        Set
            Me.fileNameField = value
        End Set
    End Property
    
    ''' <summary>
    ''' A size left unset still appears in the header as nil, not as zero.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property FileSize() As System.Nullable(Of Long)
        Get
            Return Me.fileSizeField
        End Get
        Set
            Me.fileSizeField = value
        End Set
    End Property
    
    ''' <summary>
    ''' ModifiedDate is serialized the same way as CreatedDate.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property ModifiedDate() As System.Nullable(Of Date)
        Get
            Return Me.modifiedDateField
        End Get
        Set
            Me.modifiedDateField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.1"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Partial Public Class UploadContentCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Holds the array returned by the call. Only its first entry is read.
    ''' </summary>
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        ' Keeps the array as given. An errored or cancelled call may leave it without a usable
        ' value, which is why Result checks first.
        Me.results = results
    End Sub
    
    Public ReadOnly Property Result() As String
        Get
            ' Throws instead of returning if the call failed or was cancelled. Check Error or
            ' Cancelled to avoid the exception.
            Me.RaiseExceptionIfNecessary
            ' Returns the string the service sent back for the upload.
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.1"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Partial Public Class DownloadContentCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    ''' <summary>
    ''' Reached only from OnDownloadContentOperationCompleted, which passes on the library's
    ''' completion values.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    Public ReadOnly Property Result() As Byte()
        Get
            ' Accessing Result on a failed download throws here, before the array is indexed.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),Byte())
        End Get
    End Property
End Class

''' <summary>
''' Handlers receive the ContentService instance as the sender, along with the upload's completion
''' arguments.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.1")>  _
Public Delegate Sub UploadContentCompletedEventHandler(ByVal sender As Object, ByVal e As UploadContentCompletedEventArgs)

''' <summary>
''' Signature for DownloadContentCompleted handlers. Read e.Result only after checking e.Error and
''' e.Cancelled.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.1")>  _
Public Delegate Sub DownloadContentCompletedEventHandler(ByVal sender As Object, ByVal e As DownloadContentCompletedEventArgs)
