' Sends one plate number string to a remote SOAP service and returns the reply as an array of
' virtualPermitObject records. ParkingIntegrationWSService inherits SoapHttpClientProtocol and
' exposes this single operation three ways: blocking, Begin/End, or event-based through
' getVirtualPermitByPlateNumberAsync and its Completed event. The event path caches one callback,
' passes it to InvokeAsync, and turns the result into
' getVirtualPermitByPlateNumberCompletedEventArgs, whose Result rethrows failures. The message
' uses an empty SOAP action and unqualified element names for the parameter, the returned items
' and every record field. virtualPermitObject uses ...Specified flags to tell absent numbers from
' zero.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace mPark
    
    ''' <summary>
    ''' The binding name and namespace apply to every call; Invoke and its siblings look up the
    ''' operation's settings by the method name string, which must match
    ''' getVirtualPermitByPlateNumber.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="ParkingIntegrationWSPortBinding", [Namespace]:="http://ws.mparking.infocomm.com/")>  _
    Public Class ParkingIntegrationWSService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Completion delegate shared by all event-based calls, set on first use.
        ''' </summary>
        Private getVirtualPermitByPlateNumberOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Endpoint fixed at construction from the mPark.ParkingIntegrationWSService application
        ''' setting, or from the default when that key is absent; Url may be reassigned afterwards.
        ''' </summary>
        Public Sub New()
            MyBase.New
            Dim urlSetting As String = System.Configuration.ConfigurationManager.AppSettings("mPark.ParkingIntegrationWSService")
            If (Not (urlSetting) Is Nothing) Then
                Me.Url = CType(urlSetting,String)
            Else
                ' Used only when the configuration lacks the setting.
                Me.Url = "http://203.0.113.10:8080/mParkingWS/ParkingIntegrationWS"
            End If
        End Sub
        
        ''' <summary>
        ''' Raised once per Async call, on the synchronization context captured when that call
        ''' started.
        ''' </summary>
        Public Event getVirtualPermitByPlateNumberCompleted As getVirtualPermitByPlateNumberCompletedEventHandler
        
        ''' <summary>
        ''' The SOAP action is empty, so the SOAPAction header names no operation and the service
        ''' must recognise the call by the body's wrapper element. The parameter goes out as an
        ''' unqualified plateNumber element, and each permit in the reply arrives as its own
        ''' unqualified return element, all gathered into the array. These names and forms must
        ''' match the service exactly.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://ws.mparking.infocomm.com/", ResponseNamespace:="http://ws.mparking.infocomm.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getVirtualPermitByPlateNumber(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal plateNumber As String) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> virtualPermitObject()
            ' Blocks until the reply is parsed; results(0) holds the permit array, and a SOAP
            ' fault is thrown as SoapException.
            Dim results() As Object = Me.Invoke("getVirtualPermitByPlateNumber", New Object() {plateNumber})
            Return CType(results(0),virtualPermitObject())
        End Function
        
        ''' <summary>
        ''' Non-blocking start; hand the IAsyncResult to EndgetVirtualPermitByPlateNumber to get the
        ''' array or the error.
        ''' </summary>
        Public Function BegingetVirtualPermitByPlateNumber(ByVal plateNumber As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("getVirtualPermitByPlateNumber", New Object() {plateNumber}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Waits if still running and rethrows any failure here.
        ''' </summary>
        Public Function EndgetVirtualPermitByPlateNumber(ByVal asyncResult As System.IAsyncResult) As virtualPermitObject()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),virtualPermitObject())
        End Function
        
        ''' <summary>
        ''' The event args of a call started this way carry Nothing as UserState.
        ''' </summary>
        Public Overloads Sub getVirtualPermitByPlateNumberAsync(ByVal plateNumber As String)
            Me.getVirtualPermitByPlateNumberAsync(plateNumber, Nothing)
        End Sub
        
        ''' <summary>
        ''' Returns at once; results come only through getVirtualPermitByPlateNumberCompleted, so a
        ''' handler must be attached beforehand.
        ''' </summary>
        Public Overloads Sub getVirtualPermitByPlateNumberAsync(ByVal plateNumber As String, ByVal userState As Object)
            If (Me.getVirtualPermitByPlateNumberOperationCompleted Is Nothing) Then
                Me.getVirtualPermitByPlateNumberOperationCompleted = AddressOf Me.OngetVirtualPermitByPlateNumberOperationCompleted
            End If
            ' userState is echoed on the event args and matched by CancelAsync.
            Me.InvokeAsync("getVirtualPermitByPlateNumber", New Object() {plateNumber}, Me.getVirtualPermitByPlateNumberOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Invoked by the base class when the call ends. If no handler is attached, the outcome and
        ''' any error are silently discarded.
        ''' </summary>
        Private Sub OngetVirtualPermitByPlateNumberOperationCompleted(ByVal arg As Object)
            ' getVirtualPermitByPlateNumberCompletedEvent is the hidden backing delegate that VB
            ' creates for the event.
            If (Not (Me.getVirtualPermitByPlateNumberCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The error is stored in the args rather than thrown, and surfaces only when
                ' Result is read.
                RaiseEvent getVirtualPermitByPlateNumberCompleted(Me, New getVirtualPermitByPlateNumberCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Forwards directly to the base class; pending calls with a matching userState are
        ''' cancelled and complete with Cancelled set.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
    End Class
    
    ''' <summary>
    ''' One permit record. Times, status and tariff are kept as the strings the service sends;
    ''' nothing here parses or validates them.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ws.mparking.infocomm.com/")>  _
    Public Class virtualPermitObject
        
        ''' <summary>
        ''' An Integer has no Nothing state, so presence is tracked separately.
        ''' </summary>
        Private amountChargedField As Integer
        
        ''' <summary>
        ''' On reading, XmlSerializer sets this True only if amountCharged appeared; on writing,
        ''' False suppresses the element. For example, a reply omitting amountCharged yields
        ''' amountCharged 0 with this flag False.
        ''' </summary>
        Private amountChargedFieldSpecified As Boolean
        
        Private createdOnField As String
        
        Private durationField As Integer
        
        Private durationFieldSpecified As Boolean
        
        Private expiryTimeField As String
        
        Private plateColorField As String
        
        Private plateNumberField As String
        
        Private plateSourceField As String
        
        Private plateTypeField As String
        
        Private startTimeField As String
        
        Private statusField As String
        
        Private tariffField As String
        
        Private vpIdField As Long
        
        Private vpIdFieldSpecified As Boolean
        
        ''' <summary>
        ''' Unqualified form: the element has no namespace prefix, unlike the type, and must stay so
        ''' to match the service's XML.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property amountCharged() As Integer
            Get
                Return Me.amountChargedField
            End Get
            Set
                Me.amountChargedField = value
            End Set
        End Property
        
        ''' <summary>
        ''' XmlIgnore stops the flag being serialized; the serializer pairs it with amountCharged by
        ''' the Specified naming convention.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property amountChargedSpecified() As Boolean
            Get
                Return Me.amountChargedFieldSpecified
            End Get
            Set
                Me.amountChargedFieldSpecified = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property createdOn() As String
            Get
                Return Me.createdOnField
            End Get
            Set
                Me.createdOnField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Presence is tracked by durationSpecified, by the same rule as amountCharged.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property duration() As Integer
            Get
                Return Me.durationField
            End Get
            Set
                Me.durationField = value
            End Set
        End Property
        
        ''' <summary>
        ''' False means duration was absent and its value is only the default 0.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property durationSpecified() As Boolean
            Get
                Return Me.durationFieldSpecified
            End Get
            Set
                Me.durationFieldSpecified = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property expiryTime() As String
            Get
                Return Me.expiryTimeField
            End Get
            Set
                Me.expiryTimeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property plateColor() As String
            Get
                Return Me.plateColorField
            End Get
            Set
                Me.plateColorField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property plateNumber() As String
            Get
                Return Me.plateNumberField
            End Get
            Set
                Me.plateNumberField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property plateSource() As String
            Get
                Return Me.plateSourceField
            End Get
            Set
                Me.plateSourceField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property plateType() As String
            Get
                Return Me.plateTypeField
            End Get
            Set
                Me.plateTypeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property startTime() As String
            Get
                Return Me.startTimeField
            End Get
            Set
                Me.startTimeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property status() As String
            Get
                Return Me.statusField
            End Get
            Set
                Me.statusField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property tariff() As String
            Get
                Return Me.tariffField
            End Get
            Set
                Me.tariffField = value
            End Set
        End Property
        
        ''' <summary>
        ''' A Long, so identifiers wider than Integer fit; check vpIdSpecified before use.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property vpId() As Long
            Get
                Return Me.vpIdField
            End Get
            Set
                Me.vpIdField = value
            End Set
        End Property
        
        ''' <summary>
        ''' True only when the reply contained vpId.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property vpIdSpecified() As Boolean
            Get
                Return Me.vpIdFieldSpecified
            End Get
            Set
                Me.vpIdFieldSpecified = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Signature for completion handlers; sender is the client that ran the call.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub getVirtualPermitByPlateNumberCompletedEventHandler(ByVal sender As Object, ByVal e As getVirtualPermitByPlateNumberCompletedEventArgs)
    
    ''' <summary>
    ''' Holds the outcome of one Async call, with Error, Cancelled and UserState inherited from
    ''' AsyncCompletedEventArgs.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getVirtualPermitByPlateNumberCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Outputs of the call; element 0 is the permit array.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Declared Friend, so it is constructed only by the completion handler in this assembly.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Throws a TargetInvocationException around Error if the call failed, or an
        ''' InvalidOperationException if it was cancelled; otherwise it returns the array.
        ''' </summary>
        Public ReadOnly Property Result() As virtualPermitObject()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),virtualPermitObject())
            End Get
        End Property
    End Class
End Namespace
