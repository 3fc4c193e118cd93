' Calls two remote SOAP operations over HTTP through HTTPQueryWS's class HHQueryWS, which inherits
' SoapHttpClientProtocol. One operation sends five integer IDs and gets back seven text fields;
' the other sends a login name, a device id and an integer and gets back one text value. Each
' operation can be called three ways: a blocking call, a Begin/End pair over IAsyncResult, or an
' event-based ...Async method whose outcome is raised as a typed event. On the event path, the
' ...Async method hands a cached callback to InvokeAsync, the private On...Completed handler wraps
' the outcome in a ...CompletedEventArgs, and that object's Result property rethrows any failure.
' The endpoint address is fixed when the client is constructed.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace HHQuery
    
    ''' <summary>
    ''' Every operation method carries a SoapDocumentMethod attribute, and Invoke, BeginInvoke and
    ''' InvokeAsync look that method up by the name string they are given, so each string passed to
    ''' them must match the method's name exactly. Several event-based calls may be pending on one
    ''' instance at once; they are told apart by their userState.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="HHQueryWSSoap", [Namespace]:="http://gticket.welsanex.ie/")>  _
    Public Class HHQueryWS
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Callback handed to InvokeAsync for getDataForHandheld. It stays Nothing until the first
        ''' event-based call sets it to OngetDataForHandheldOperationCompleted, and later calls
        ''' reuse that same delegate.
        ''' </summary>
        Private getDataForHandheldOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Same lazily created callback, routing ValidateTicketRangeAllocation completions to
        ''' OnValidateTicketRangeAllocationOperationCompleted.
        ''' </summary>
        Private ValidateTicketRangeAllocationOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Picks the endpoint once, at construction: the HHQuery.HHQueryWS application setting when
        ''' present, otherwise the built-in default. Changing the setting later does not move an
        ''' existing instance, but Url can still be reassigned on it before a call.
        ''' </summary>
        Public Sub New()
            MyBase.New
            Dim urlSetting As String = System.Configuration.ConfigurationManager.AppSettings("HHQuery.HHQueryWS")
            ' Only a missing key, for which AppSettings returns Nothing, falls back to the
            ' default; any value that is present is taken as the address.
            If (Not (urlSetting) Is Nothing) Then
                Me.Url = CType(urlSetting,String)
            Else
                ' Default endpoint, used whenever the configuration has no HHQuery.HHQueryWS
                ' entry; talking to any other server needs that entry.
                Me.Url = "http://192.168.51.11/gTicketWebService/HHQueryWS.asmx"
            End If
        End Sub
        
        ''' <summary>
        ''' Raised once for each getDataForHandheldAsync call when it finishes, whether it
        ''' succeeded, failed or was cancelled. The base class posts it through the synchronization
        ''' context captured when the call began, so in a forms application handlers run on the
        ''' starting thread.
        ''' </summary>
        Public Event getDataForHandheldCompleted As getDataForHandheldCompletedEventHandler
        
        Public Event ValidateTicketRangeAllocationCompleted As ValidateTicketRangeAllocationCompletedEventHandler
        
        ''' <summary>
        ''' Wrapped document/literal style: the request body is one element named getDataForHandheld
        ''' holding an HHQueryWSRequest element, and the reply holds an HHQueryWSResponse element.
        ''' IsNullable lets a Nothing request travel as an explicit nil element rather than being
        ''' left out.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://gticket.welsanex.ie/getDataForHandheld", RequestNamespace:="http://gticket.welsanex.ie/", ResponseNamespace:="http://gticket.welsanex.ie/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getDataForHandheld(<System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal HHQueryWSRequest As HHQueryWSRequest) As <System.Xml.Serialization.XmlElementAttribute("HHQueryWSResponse", IsNullable:=true)> HHQueryWSResponse
            ' Blocks until the reply arrives. Invoke serializes the argument array in order and
            ' returns the deserialized outputs, whose first entry is the return value. A SOAP
            ' fault from the service surfaces here as SoapException, and transport errors surface
            ' as WebException.
            Dim results() As Object = Me.Invoke("getDataForHandheld", New Object() {HHQueryWSRequest})
            ' A reply whose HHQueryWSResponse element is nil puts Nothing in results(0), so
            ' callers must allow for a Nothing response.
            Return CType(results(0),HHQueryWSResponse)
        End Function
        
        ''' <summary>
        ''' Starts the same call without blocking. The returned IAsyncResult, or the one given to
        ''' callback, must later go to EndgetDataForHandheld to collect the result or the error.
        ''' </summary>
        Public Function BegingetDataForHandheld(ByVal HHQueryWSRequest As HHQueryWSRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("getDataForHandheld", New Object() {HHQueryWSRequest}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' EndInvoke waits if the call is still running and throws any fault or transport error
        ''' here rather than in the Begin method.
        ''' </summary>
        Public Function EndgetDataForHandheld(ByVal asyncResult As System.IAsyncResult) As HHQueryWSResponse
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),HHQueryWSResponse)
        End Function
        
        ''' <summary>
        ''' The event args of a call started this way report Nothing as UserState.
        ''' </summary>
        Public Overloads Sub getDataForHandheldAsync(ByVal HHQueryWSRequest As HHQueryWSRequest)
            Me.getDataForHandheldAsync(HHQueryWSRequest, Nothing)
        End Sub
        
        ''' <summary>
        ''' Returns at once; the outcome is delivered only through the getDataForHandheldCompleted
        ''' event, so attach a handler before calling or the result is lost.
        ''' </summary>
        Public Overloads Sub getDataForHandheldAsync(ByVal HHQueryWSRequest As HHQueryWSRequest, ByVal userState As Object)
            ' The first event-based call creates the completion delegate; every later call reuses
            ' the cached one.
            If (Me.getDataForHandheldOperationCompleted Is Nothing) Then
                Me.getDataForHandheldOperationCompleted = AddressOf Me.OngetDataForHandheldOperationCompleted
            End If
            ' userState travels with the call, comes back on the event args, and is what
            ' CancelAsync matches against.
            Me.InvokeAsync("getDataForHandheld", New Object() {HHQueryWSRequest}, Me.getDataForHandheldOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion callback run by the base class, where arg is the InvokeCompletedEventArgs
        ''' that InvokeAsync produced for this call.
        ''' </summary>
        Private Sub OngetDataForHandheldOperationCompleted(ByVal arg As Object)
            ' getDataForHandheldCompletedEvent is the backing delegate that VB declares implicitly
            ' for the event. When no handler is attached, the outcome, any error included, is
            ' dropped without notice.
            If (Not (Me.getDataForHandheldCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The error is not thrown here; it rides in the event args and is rethrown only
                ' when a handler reads Result.
                RaiseEvent getDataForHandheldCompleted(Me, New getDataForHandheldCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The XmlElement names on the parameter and the return value set the wire names to
        ''' ticket-range-validation-request and ticket-range-validation-response, which differ from
        ''' the VB identifiers. The VB side can be renamed freely as long as those strings stay
        ''' unchanged.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://gticket.welsanex.ie/ValidateTicketRangeAllocation", RequestNamespace:="http://gticket.welsanex.ie/", ResponseNamespace:="http://gticket.welsanex.ie/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ValidateTicketRangeAllocation(<System.Xml.Serialization.XmlElementAttribute("ticket-range-validation-request", IsNullable:=true)> ByVal ticketrangevalidationrequest As ValidateTicketRangeRequest) As <System.Xml.Serialization.XmlElementAttribute("ticket-range-validation-response", IsNullable:=true)> ValidateTicketRangeResponse
            ' Same blocking pattern: results(0) is the deserialized ValidateTicketRangeResponse,
            ' or Nothing for a nil reply.
            Dim results() As Object = Me.Invoke("ValidateTicketRangeAllocation", New Object() {ticketrangevalidationrequest})
            Return CType(results(0),ValidateTicketRangeResponse)
        End Function
        
        ''' <summary>
        ''' Non-blocking start; pair every call with EndValidateTicketRangeAllocation to obtain the
        ''' response or the exception.
        ''' </summary>
        Public Function BeginValidateTicketRangeAllocation(ByVal ticketrangevalidationrequest As ValidateTicketRangeRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ValidateTicketRangeAllocation", New Object() {ticketrangevalidationrequest}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Waits for completion if needed and rethrows any failure of the call.
        ''' </summary>
        Public Function EndValidateTicketRangeAllocation(ByVal asyncResult As System.IAsyncResult) As ValidateTicketRangeResponse
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),ValidateTicketRangeResponse)
        End Function
        
        Public Overloads Sub ValidateTicketRangeAllocationAsync(ByVal ticketrangevalidationrequest As ValidateTicketRangeRequest)
            Me.ValidateTicketRangeAllocationAsync(ticketrangevalidationrequest, Nothing)
        End Sub
        
        ''' <summary>
        ''' Event-based form; the outcome arrives only through
        ''' ValidateTicketRangeAllocationCompleted, on the context captured when the call began.
        ''' </summary>
        Public Overloads Sub ValidateTicketRangeAllocationAsync(ByVal ticketrangevalidationrequest As ValidateTicketRangeRequest, ByVal userState As Object)
            If (Me.ValidateTicketRangeAllocationOperationCompleted Is Nothing) Then
                Me.ValidateTicketRangeAllocationOperationCompleted = AddressOf Me.OnValidateTicketRangeAllocationOperationCompleted
            End If
            Me.InvokeAsync("ValidateTicketRangeAllocation", New Object() {ticketrangevalidationrequest}, Me.ValidateTicketRangeAllocationOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs when the pending call finishes and does nothing when no handler is attached.
        ''' </summary>
        Private Sub OnValidateTicketRangeAllocationOperationCompleted(ByVal arg As Object)
            If (Not (Me.ValidateTicketRangeAllocationCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState are handed over unchanged; reading
                ' Result on the args rethrows Error.
                RaiseEvent ValidateTicketRangeAllocationCompleted(Me, New ValidateTicketRangeAllocationCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows hides the base method only to expose it on this type. The call forwards
        ''' directly, so pending event-based calls whose userState matches are cancelled, and their
        ''' events report Cancelled as True.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
    End Class
    
    ''' <summary>
    ''' Request body for getDataForHandheld: five integer IDs serialized as child elements in the
    ''' order the properties are declared. Because they are Integer, every ID is always written, and
    ''' one that was never set goes out as 0.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://gticket.welsanex.ie/")>  _
    Public Class HHQueryWSRequest
        
        ''' <summary>
        ''' Backing fields only; XmlSerializer reads and writes the public properties below, not
        ''' these fields.
        ''' </summary>
        Private countryIDField As Integer
        
        Private categoryIDField As Integer
        
        Private typeIDField As Integer
        
        Private locationIDField As Integer
        
        Private attendantIDField As Integer
        
        Public Property countryID() As Integer
            Get
                Return Me.countryIDField
            End Get
            Set
                Me.countryIDField = value
            End Set
        End Property
        
        Public Property categoryID() As Integer
            Get
                Return Me.categoryIDField
            End Get
            Set
                Me.categoryIDField = value
            End Set
        End Property
        
        Public Property typeID() As Integer
            Get
                Return Me.typeIDField
            End Get
            Set
                Me.typeIDField = value
            End Set
        End Property
        
        Public Property locationID() As Integer
            Get
                Return Me.locationIDField
            End Get
            Set
                Me.locationIDField = value
            End Set
        End Property
        
        Public Property attendantID() As Integer
            Get
                Return Me.attendantIDField
            End Get
            Set
                Me.attendantIDField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Reply to ValidateTicketRangeAllocation. valid keeps the raw text of the element with no
    ''' conversion to Boolean, so callers decide how to read it, and it is Nothing when the element
    ''' is absent.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://gticket.welsanex.ie/")>  _
    Public Class ValidateTicketRangeResponse
        
        Private validField As String
        
        Public Property valid() As String
            Get
                Return Me.validField
            End Get
            Set
                Me.validField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Request for ValidateTicketRangeAllocation. The two strings are not marked nullable, so they
    ''' are left out of the message when Nothing. organisationid is an Integer, so it is always
    ''' written, as 0 if never set.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://gticket.welsanex.ie/")>  _
    Public Class ValidateTicketRangeRequest
        
        Private userloginnameField As String
        
        Private handheldidField As String
        
        Private organisationidField As Integer
        
        ''' <summary>
        ''' Wire name user-login-name; XmlSerializer uses this string, not the property name, in
        ''' both directions.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("user-login-name")>  _
        Public Property userloginname() As String
            Get
                Return Me.userloginnameField
            End Get
            Set
                Me.userloginnameField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Serialized as handheld-id. Being a string, it is sent as given, with no numeric
        ''' conversion.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("handheld-id")>  _
        Public Property handheldid() As String
            Get
                Return Me.handheldidField
            End Get
            Set
                Me.handheldidField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Serialized as organisation-id in decimal form.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("organisation-id")>  _
        Public Property organisationid() As Integer
            Get
                Return Me.organisationidField
            End Get
            Set
                Me.organisationidField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Reply to getDataForHandheld: seven text fields, each filled from the element of the same
    ''' name. Any element the service leaves out stays Nothing, so check each property before use.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://gticket.welsanex.ie/")>  _
    Public Class HHQueryWSResponse
        
        Private countryField As String
        
        Private categoryField As String
        
        Private typeField As String
        
        Private permitZoneField As String
        
        Private locationNameField As String
        
        Private statusMessageField As String
        
        Private attendantNameField As String
        
        Public Property country() As String
            Get
                Return Me.countryField
            End Get
            Set
                Me.countryField = value
            End Set
        End Property
        
        Public Property category() As String
            Get
                Return Me.categoryField
            End Get
            Set
                Me.categoryField = value
            End Set
        End Property
        
        Public Property type() As String
            Get
                Return Me.typeField
            End Get
            Set
                Me.typeField = value
            End Set
        End Property
        
        Public Property permitZone() As String
            Get
                Return Me.permitZoneField
            End Get
            Set
                Me.permitZoneField = value
            End Set
        End Property
        
        Public Property locationName() As String
            Get
                Return Me.locationNameField
            End Get
            Set
                Me.locationNameField = value
            End Set
        End Property
        
        Public Property statusMessage() As String
            Get
                Return Me.statusMessageField
            End Get
            Set
                Me.statusMessageField = value
            End Set
        End Property
        
        Public Property attendantName() As String
            Get
                Return Me.attendantNameField
            End Get
            Set
                Me.attendantNameField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Signature for getDataForHandheldCompleted handlers; sender is the HHQueryWS instance that
    ''' made the call.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub getDataForHandheldCompletedEventHandler(ByVal sender As Object, ByVal e As getDataForHandheldCompletedEventArgs)
    
    ''' <summary>
    ''' Carries the outcome of one getDataForHandheldAsync call. Error, Cancelled and UserState come
    ''' from the base AsyncCompletedEventArgs, and the reply sits in results.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getDataForHandheldCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Output array taken from InvokeCompletedEventArgs; element 0 is the return value.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Declared Friend, so only code in this assembly, such as the completion handler, creates
        ''' these.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' RaiseExceptionIfNecessary throws a TargetInvocationException wrapping Error if the call
        ''' failed, or an InvalidOperationException if it was cancelled. Check Error and Cancelled
        ''' first when an exception is unwanted.
        ''' </summary>
        Public ReadOnly Property Result() As HHQueryWSResponse
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),HHQueryWSResponse)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Signature for ValidateTicketRangeAllocationCompleted handlers; sender is the calling client.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub ValidateTicketRangeAllocationCompletedEventHandler(ByVal sender As Object, ByVal e As ValidateTicketRangeAllocationCompletedEventArgs)
    
    ''' <summary>
    ''' Outcome of one ValidateTicketRangeAllocationAsync call, built the same way as
    ''' getDataForHandheldCompletedEventArgs.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ValidateTicketRangeAllocationCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Throws on failure or cancellation before casting; otherwise it returns the response,
        ''' which may be Nothing for a nil reply.
        ''' </summary>
        Public ReadOnly Property Result() As ValidateTicketRangeResponse
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),ValidateTicketRangeResponse)
            End Get
        End Property
    End Class
End Namespace
