Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace getPermitData
    
    ''' <summary>
    ''' Client proxy for one SOAP operation that fetches permits for a vehicle registration. There
    ''' are three ways to call it. HHGetPermitByReg blocks until the reply arrives.
    ''' BeginHHGetPermitByReg and EndHHGetPermitByReg follow the IAsyncResult pattern.
    ''' HHGetPermitByRegAsync reports through the HHGetPermitByRegCompleted event. All three pass
    ''' the operation name to the base class, which serializes the request and posts it to Url.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="HHgetPermitDataSoap", [Namespace]:="http://gticket.welsanex.ie/")>  _
    Public Class HHgetPermitData
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Holds the delegate that the base InvokeAsync calls when a call completes. It stays
        ''' Nothing until the first HHGetPermitByRegAsync call on this instance creates it.
        ''' </summary>
        Private HHGetPermitByRegOperationCompleted As System.Threading.SendOrPostCallback
        
        Public Sub New()
            MyBase.New
            ' The appSettings key getPermitData.HHgetPermitData overrides the endpoint. Without
            ' it, every call goes to the localhost fallback.
            Dim urlSetting As String = System.Configuration.ConfigurationManager.AppSettings("getPermitData.HHgetPermitData")
            ' Visual Basic evaluates Is before Not, so this reads as Not (urlSetting Is Nothing).
            ' The branch is taken whenever the key exists in configuration.
            If (Not (urlSetting) Is Nothing) Then
                Me.Url = urlSetting
            Else
                ' This is only the starting value. Url can be reassigned on the instance, and each
                ' request uses the value current when it is sent.
                Me.Url = "http://localhost/TallaLor97/gTicketWebService/HHgetPermitData.asmx"
            End If
        End Sub
        
        ''' <summary>
        ''' Raised once for each HHGetPermitByRegAsync call, whether it succeeds, fails or is
        ''' cancelled. The base class posts the completion through the synchronization context
        ''' captured when the call started, so in a UI application handlers run on the thread that
        ''' made the call.
        ''' </summary>
        Public Event HHGetPermitByRegCompleted As HHGetPermitByRegCompletedEventHandler
        
        ''' <summary>
        ''' Wrapped literal style puts the request inside an HHGetPermitByReg element. Because
        ''' IsNullable is set, a Nothing request is sent as a nil element rather than being dropped.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://gticket.welsanex.ie/HHGetPermitByReg", RequestNamespace:="http://gticket.welsanex.ie/", ResponseNamespace:="http://gticket.welsanex.ie/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function HHGetPermitByReg(<System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal HHGetPermitByRegRequest As HHGetPermitByRegRequest) As <System.Xml.Serialization.XmlElementAttribute("HHGetPermitByRegResponse", IsNullable:=true)> HHGetPermitByRegResponse
            ' The name passed to Invoke must equal this method's own name, because the SOAP
            ' attributes are looked up by it. The single wrapped return value is results(0).
            Dim results() As Object = Me.Invoke("HHGetPermitByReg", New Object() {HHGetPermitByRegRequest})
            ' A nil response element deserializes to Nothing, so callers must check the return
            ' value before reading its fields. A SOAP fault never reaches this line, because
            ' Invoke throws it.
            Return CType(results(0),HHGetPermitByRegResponse)
        End Function
        
        ''' <summary>
        ''' Starts the request without blocking and returns at once. The callback, if given, runs
        ''' when the reply arrives, and asyncState is handed back through the returned IAsyncResult.
        ''' That IAsyncResult must be passed to EndHHGetPermitByReg to obtain the response or its
        ''' error.
        ''' </summary>
        Public Function BeginHHGetPermitByReg(ByVal HHGetPermitByRegRequest As HHGetPermitByRegRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("HHGetPermitByReg", New Object() {HHGetPermitByRegRequest}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' This needs the IAsyncResult from BeginHHGetPermitByReg, and it rethrows any fault raised
        ''' by the remote call.
        ''' </summary>
        Public Function EndHHGetPermitByReg(ByVal asyncResult As System.IAsyncResult) As HHGetPermitByRegResponse
            ' EndInvoke waits if the request has not finished yet, so calling End straight after
            ' Begin behaves like the synchronous call.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),HHGetPermitByRegResponse)
        End Function
        
        ''' <summary>
        ''' Convenience overload without a userState, so the completed event reports UserState as
        ''' Nothing.
        ''' </summary>
        Public Overloads Sub HHGetPermitByRegAsync(ByVal HHGetPermitByRegRequest As HHGetPermitByRegRequest)
            Me.HHGetPermitByRegAsync(HHGetPermitByRegRequest, Nothing)
        End Sub
        
        ''' <summary>
        ''' The userState given here is returned in the completed event's UserState, and CancelAsync
        ''' uses it to find this call.
        ''' </summary>
        Public Overloads Sub HHGetPermitByRegAsync(ByVal HHGetPermitByRegRequest As HHGetPermitByRegRequest, ByVal userState As Object)
            ' The callback delegate is created once and then reused for every async call on this
            ' instance.
            If (Me.HHGetPermitByRegOperationCompleted Is Nothing) Then
                Me.HHGetPermitByRegOperationCompleted = AddressOf Me.OnHHGetPermitByRegOperationCompleted
            End If
            ' Returns without waiting. The argument array holds the single wrapped parameter, just
            ' as in the synchronous call.
            Me.InvokeAsync("HHGetPermitByReg", New Object() {HHGetPermitByRegRequest}, Me.HHGetPermitByRegOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' SendOrPostCallback passes its argument as Object, so the InvokeCompletedEventArgs built
        ''' by the base class arrives untyped and is cast back below.
        ''' </summary>
        Private Sub OnHHGetPermitByRegOperationCompleted(ByVal arg As Object)
            ' HHGetPermitByRegCompletedEvent is the backing field VB generates for the event. It
            ' is Nothing when no handler is attached, and in that case the result is discarded.
            If (Not (Me.HHGetPermitByRegCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The raw results array, error, cancel flag and userState are copied into the
                ' typed event args. The response itself is only cast when a handler reads Result.
                RaiseEvent HHGetPermitByRegCompleted(Me, New HHGetPermitByRegCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This cancels only the pending call started with the same userState, which then completes
        ''' with Cancelled set.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Shadows hides the base method by name for callers holding this type, and the call is
            ' forwarded unchanged.
            MyBase.CancelAsync(userState)
        End Sub
    End Class
    
    ''' <summary>
    ''' Request body for HHGetPermitByReg. XmlSerializer writes each public property as a child
    ''' element named after the property, in declaration order, inside the service namespace.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://gticket.welsanex.ie/")>  _
    Public Class HHGetPermitByRegRequest
        
        ''' <summary>
        ''' A string left as Nothing is omitted from the request XML, because none of these string
        ''' elements is marked IsNullable.
        ''' </summary>
        Private plateNumberField As String
        
        ''' <summary>
        ''' Integer fields have no Specified companion, so they are always sent. An ID that was
        ''' never set goes out as 0.
        ''' </summary>
        Private vehicleCountryIDField As Integer
        
        Private vehicleCategoryIDField As Integer
        
        Private vehicleTypeIDField As Integer
        
        ''' <summary>
        ''' Like plateNumber, locale and operation are left out of the XML when they are Nothing.
        ''' </summary>
        Private localeField As String
        
        Private operationField As String
        
        Public Property plateNumber() As String
            Get
                Return Me.plateNumberField
            End Get
            Set
                Me.plateNumberField = value
            End Set
        End Property
        
        Public Property vehicleCountryID() As Integer
            Get
                Return Me.vehicleCountryIDField
            End Get
            Set
                Me.vehicleCountryIDField = value
            End Set
        End Property
        
        Public Property vehicleCategoryID() As Integer
            Get
                Return Me.vehicleCategoryIDField
            End Get
            Set
                Me.vehicleCategoryIDField = value
            End Set
        End Property
        
        Public Property vehicleTypeID() As Integer
            Get
                Return Me.vehicleTypeIDField
            End Get
            Set
                Me.vehicleTypeIDField = value
            End Set
        End Property
        
        Public Property locale() As String
            Get
                Return Me.localeField
            End Get
            Set
                Me.localeField = value
            End Set
        End Property
        
        Public Property operation() As String
            Get
                Return Me.operationField
            End Get
            Set
                Me.operationField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' One permit, as returned inside HHGetPermitByRegResponse.Permits. XmlSerializer fills it from
    ''' the reply by element name, and any element missing from the reply leaves its field at the
    ''' type's default.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://gticket.welsanex.ie/")>  _
    Public Class HHPermit
        
        Private permitNumberField As String
        
        Private permitTypeField As String
        
        ''' <summary>
        ''' Dates are read as xs:dateTime. A missing element leaves Date.MinValue, which is midnight
        ''' on 1 January of year 1.
        ''' </summary>
        Private dateIssuedField As Date
        
        Private dateValidUntilField As Date
        
        Private stageField As String
        
        ''' <summary>
        ''' The numeric stageID is stored alongside the text in stage. The two are set
        ''' independently, and nothing here checks that they agree.
        ''' </summary>
        Private stageIDField As Integer
        
        Private zoneField As String
        
        ''' <summary>
        ''' Decimal keeps the fee exact, and a missing element reads as 0.
        ''' </summary>
        Private renewalFeesField As Decimal
        
        ''' <summary>
        ''' Booleans read as False when the element is missing, so an absent renewable or
        ''' processPayment flag cannot be told apart from an explicit False.
        ''' </summary>
        Private renewableField As Boolean
        
        Private processPaymentField As Boolean
        
        ''' <summary>
        ''' The grace period arrives as free text and is not parsed into a duration.
        ''' </summary>
        Private gracePeriodField As String
        
        Public Property permitNumber() As String
            Get
                Return Me.permitNumberField
            End Get
            Set
                Me.permitNumberField = value
            End Set
        End Property
        
        Public Property permitType() As String
            Get
                Return Me.permitTypeField
            End Get
            Set
                Me.permitTypeField = value
            End Set
        End Property
        
        Public Property dateIssued() As Date
            Get
                Return Me.dateIssuedField
            End Get
            Set
                Me.dateIssuedField = value
            End Set
        End Property
        
        Public Property dateValidUntil() As Date
            Get
                Return Me.dateValidUntilField
            End Get
            Set
                Me.dateValidUntilField = value
            End Set
        End Property
        
        Public Property stage() As String
            Get
                Return Me.stageField
            End Get
            Set
                Me.stageField = value
            End Set
        End Property
        
        Public Property stageID() As Integer
            Get
                Return Me.stageIDField
            End Get
            Set
                Me.stageIDField = value
            End Set
        End Property
        
        Public Property zone() As String
            Get
                Return Me.zoneField
            End Get
            Set
                Me.zoneField = value
            End Set
        End Property
        
        Public Property renewalFees() As Decimal
            Get
                Return Me.renewalFeesField
            End Get
            Set
                Me.renewalFeesField = value
            End Set
        End Property
        
        Public Property renewable() As Boolean
            Get
                Return Me.renewableField
            End Get
            Set
                Me.renewableField = value
            End Set
        End Property
        
        Public Property processPayment() As Boolean
            Get
                Return Me.processPaymentField
            End Get
            Set
                Me.processPaymentField = value
            End Set
        End Property
        
        Public Property gracePeriod() As String
            Get
                Return Me.gracePeriodField
            End Get
            Set
                Me.gracePeriodField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Reply for HHGetPermitByReg: a status made of code, level and message, plus the permits
    ''' found. The three status fields are plain strings and are not interpreted anywhere in this
    ''' proxy.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://gticket.welsanex.ie/")>  _
    Public Class HHGetPermitByRegResponse
        
        ''' <summary>
        ''' Each status string stays Nothing when its element is absent from the reply.
        ''' </summary>
        Private response_codeField As String
        
        Private response_levelField As String
        
        Private response_messageField As String
        
        ''' <summary>
        ''' Backing array for Permits. The setter stores the reference it is given, so later changes
        ''' to that array show through Permits.
        ''' </summary>
        Private permitsField() As HHPermit
        
        Public Property response_code() As String
            Get
                Return Me.response_codeField
            End Get
            Set
                Me.response_codeField = value
            End Set
        End Property
        
        Public Property response_level() As String
            Get
                Return Me.response_levelField
            End Get
            Set
                Me.response_levelField = value
            End Set
        End Property
        
        Public Property response_message() As String
            Get
                Return Me.response_messageField
            End Get
            Set
                Me.response_messageField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Each entry is serialized as a permit element inside a Permits wrapper. A missing wrapper
        ''' leaves this Nothing, while an empty wrapper gives a zero-length array.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute("permit")>  _
        Public Property Permits() As HHPermit()
            Get
                Return Me.permitsField
            End Get
            Set
                Me.permitsField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Signature for HHGetPermitByRegCompleted handlers. sender is the HHgetPermitData instance
    ''' that started the call.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub HHGetPermitByRegCompletedEventHandler(ByVal sender As Object, ByVal e As HHGetPermitByRegCompletedEventArgs)
    
    ''' <summary>
    ''' Typed completion data for HHGetPermitByRegAsync. Error, Cancelled and UserState come from
    ''' the base class, and Result adds the typed response.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class HHGetPermitByRegCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the Results array from the base completion args. After a successful call, its
        ''' first element is the response.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Declared Friend, so only code in this assembly creates these args. Here that code is
        ''' OnHHGetPermitByRegOperationCompleted.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' The array is kept as given, and Result casts its first element.
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As HHGetPermitByRegResponse
            Get
                ' This throws if the call was cancelled or failed, so handlers should check Error
                ' and Cancelled before reading Result.
                Me.RaiseExceptionIfNecessary
                ' When the reply carried a nil response element, this returns Nothing rather than
                ' throwing.
                Return CType(Me.results(0),HHGetPermitByRegResponse)
            End Get
        End Property
    End Class
End Namespace
