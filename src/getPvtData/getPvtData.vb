Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace getPvtData
    
    ''' <summary>
    ''' Client proxy for the HHgetPVTsByReg SOAP operation, which looks up HHPVT records by
    ''' registration. It offers a blocking call, a Begin/End pair built on IAsyncResult, and an
    ''' event-based HHgetPVTsByRegAsync whose outcome arrives through HHgetPVTsByRegCompleted. Every
    ''' path hands the operation name and a one-element argument array to the base class, which
    ''' builds the SOAP message and sends it to Url.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="HHgetPVTDataSoap", [Namespace]:="http://gticket.welsanex.ie/")>  _
    Public Class HHgetPVTData
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Completion delegate handed to InvokeAsync. It is created by the first
        ''' HHgetPVTsByRegAsync call and kept for the life of the instance.
        ''' </summary>
        Private HHgetPVTsByRegOperationCompleted As System.Threading.SendOrPostCallback
        
        Public Sub New()
            MyBase.New
            ' The appSettings key getPvtData.HHgetPvtData overrides the endpoint. Without it,
            ' every call goes to the localhost fallback.
            Dim urlSetting As String = System.Configuration.ConfigurationManager.AppSettings("getPvtData.HHgetPvtData")
            ' Visual Basic evaluates Is before Not, so this is true exactly when the appSettings
            ' key is present.
            If (Not (urlSetting) Is Nothing) Then
                Me.Url = urlSetting
            Else
                ' Url is only a default here. It may be reassigned on the instance, and each
                ' request uses the value current when it is sent.
                Me.Url = "http://localhost/HandheldQueryWS/HHgetPvtData.asmx"
            End If
        End Sub
        
        ''' <summary>
        ''' Fires once per HHgetPVTsByRegAsync call, whether the call succeeded, faulted or was
        ''' cancelled. Handlers run in the synchronization context that was current when the call
        ''' started.
        ''' </summary>
        Public Event HHgetPVTsByRegCompleted As HHgetPVTsByRegCompletedEventHandler
        
        ''' <summary>
        ''' Wrapped literal style puts the request inside an HHgetPVTsByReg element. Because
        ''' IsNullable is set, a Nothing request is sent as a nil element rather than being dropped.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://gticket.welsanex.ie/HHgetPVTsByReg", RequestNamespace:="http://gticket.welsanex.ie/", ResponseNamespace:="http://gticket.welsanex.ie/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function HHgetPVTsByReg(<System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal HHGetPVTsRequest As HHGetPVTsRequest) As <System.Xml.Serialization.XmlElementAttribute("HHGetPVTsResponse", IsNullable:=true)> HHGetPVTsResponse
            ' The name passed to Invoke must equal this method's own name, because the SOAP
            ' attributes are looked up by it. The single wrapped return value is results(0).
            Dim results() As Object = Me.Invoke("HHgetPVTsByReg", New Object() {HHGetPVTsRequest})
            ' If the reply contains a nil HHGetPVTsResponse element, Nothing is returned. Server
            ' faults never reach this line, because Invoke throws them.
            Return CType(results(0),HHGetPVTsResponse)
        End Function
        
        ''' <summary>
        ''' Non-blocking start of the same request. callback runs when the reply is in, and
        ''' asyncState travels in the returned IAsyncResult. That result must be given to
        ''' EndHHgetPVTsByReg to get the response or its exception.
        ''' </summary>
        Public Function BeginHHgetPVTsByReg(ByVal HHGetPVTsRequest As HHGetPVTsRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("HHgetPVTsByReg", New Object() {HHGetPVTsRequest}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' This needs the IAsyncResult from BeginHHgetPVTsByReg, and it rethrows any fault raised
        ''' by the remote call.
        ''' </summary>
        Public Function EndHHgetPVTsByReg(ByVal asyncResult As System.IAsyncResult) As HHGetPVTsResponse
            ' Waits if the request is still running, so End may be called before the callback
            ' fires.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),HHGetPVTsResponse)
        End Function
        
        Public Overloads Sub HHgetPVTsByRegAsync(ByVal HHGetPVTsRequest As HHGetPVTsRequest)
            ' Delegates with a Nothing userState, so the completed event then reports UserState as
            ' Nothing.
            Me.HHgetPVTsByRegAsync(HHGetPVTsRequest, Nothing)
        End Sub
        
        ''' <summary>
        ''' The userState given here comes back as UserState in the completed event, and CancelAsync
        ''' matches against it.
        ''' </summary>
        Public Overloads Sub HHgetPVTsByRegAsync(ByVal HHGetPVTsRequest As HHGetPVTsRequest, ByVal userState As Object)
            ' The callback delegate is created once and then reused for every async call on this
            ' instance.
            If (Me.HHgetPVTsByRegOperationCompleted Is Nothing) Then
                Me.HHgetPVTsByRegOperationCompleted = AddressOf Me.OnHHgetPVTsByRegOperationCompleted
            End If
            ' Queues the request and returns immediately. The reply, error or cancellation is
            ' delivered later through the cached delegate.
            Me.InvokeAsync("HHgetPVTsByReg", New Object() {HHGetPVTsRequest}, Me.HHgetPVTsByRegOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Called by the base class with an InvokeCompletedEventArgs typed as Object, as
        ''' SendOrPostCallback requires.
        ''' </summary>
        Private Sub OnHHgetPVTsByRegOperationCompleted(ByVal arg As Object)
            ' HHgetPVTsByRegCompletedEvent is the backing field VB generates for the event. It is
            ' Nothing when no handler is attached, and in that case the result is discarded.
            If (Not (Me.HHgetPVTsByRegCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Only the raw results array is passed on. Casting it to HHGetPVTsResponse waits
                ' until a handler reads Result.
                RaiseEvent HHgetPVTsByRegCompleted(Me, New HHgetPVTsByRegCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This cancels only the pending call started with the same userState, which then completes
        ''' with Cancelled set.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Shadows replaces the base method for callers holding this type, and simply delegates
            ' to it.
            MyBase.CancelAsync(userState)
        End Sub
    End Class
    
    ''' <summary>
    ''' Request body for HHgetPVTsByReg. XmlSerializer writes one child element per public property,
    ''' in declaration order, in the service namespace.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://gticket.welsanex.ie/")>  _
    Public Class HHGetPVTsRequest
        
        ''' <summary>
        ''' A Nothing plateNumber is left out of the XML entirely, as are locale and operation,
        ''' since none of them is marked IsNullable.
        ''' </summary>
        Private plateNumberField As String
        
        ''' <summary>
        ''' Value-type fields are always written, so an ID that was never set is sent as 0.
        ''' </summary>
        Private vehicleCountryIDField As Integer
        
        Private vehicleCategoryIDField As Integer
        
        Private vehicleTypeIDField As Integer
        
        ''' <summary>
        ''' includeClosed is always sent as well, so leaving it unset sends False rather than
        ''' omitting the flag.
        ''' </summary>
        Private includeClosedField As Boolean
        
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
        
        Public Property includeClosed() As Boolean
            Get
                Return Me.includeClosedField
            End Get
            Set
                Me.includeClosedField = value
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
    ''' One record in HHGetPVTsResponse.PVTs, filled by XmlSerializer from the reply's child
    ''' elements by name. Elements the reply lacks leave their field at the type's default.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://gticket.welsanex.ie/")>  _
    Public Class HHPVT
        
        Private pvtNumberField As String
        
        ''' <summary>
        ''' Read as xs:dateTime. An absent element leaves Date.MinValue.
        ''' </summary>
        Private issueDateField As Date
        
        Private stageField As String
        
        ''' <summary>
        ''' Numeric stage code kept beside the stage text. Nothing here keeps the two in step.
        ''' </summary>
        Private stageIDField As Integer
        
        ''' <summary>
        ''' Vehicle country, category and type come back as strings, while the request sends them as
        ''' Integer IDs. No mapping between the two forms is done here.
        ''' </summary>
        Private vehicleCountryField As String
        
        Private vehicleCategoryField As String
        
        Private vehicleTypeField As String
        
        Private plateNumberField As String
        
        Private locationField As String
        
        ''' <summary>
        ''' Decimal keeps the amount exact, and a missing element reads as 0.
        ''' </summary>
        Private amountField As Decimal
        
        ''' <summary>
        ''' A missing canBePaid element reads as False, the same as an explicit False.
        ''' </summary>
        Private canBePaidField As Boolean
        
        Public Property pvtNumber() As String
            Get
                Return Me.pvtNumberField
            End Get
            Set
                Me.pvtNumberField = value
            End Set
        End Property
        
        Public Property issueDate() As Date
            Get
                Return Me.issueDateField
            End Get
            Set
                Me.issueDateField = value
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
        
        Public Property vehicleCountry() As String
            Get
                Return Me.vehicleCountryField
            End Get
            Set
                Me.vehicleCountryField = value
            End Set
        End Property
        
        Public Property vehicleCategory() As String
            Get
                Return Me.vehicleCategoryField
            End Get
            Set
                Me.vehicleCategoryField = value
            End Set
        End Property
        
        Public Property vehicleType() As String
            Get
                Return Me.vehicleTypeField
            End Get
            Set
                Me.vehicleTypeField = value
            End Set
        End Property
        
        Public Property plateNumber() As String
            Get
                Return Me.plateNumberField
            End Get
            Set
                Me.plateNumberField = value
            End Set
        End Property
        
        Public Property location() As String
            Get
                Return Me.locationField
            End Get
            Set
                Me.locationField = value
            End Set
        End Property
        
        Public Property amount() As Decimal
            Get
                Return Me.amountField
            End Get
            Set
                Me.amountField = value
            End Set
        End Property
        
        Public Property canBePaid() As Boolean
            Get
                Return Me.canBePaidField
            End Get
            Set
                Me.canBePaidField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Reply for HHgetPVTsByReg: status code, level and message strings, plus the PVTs array. None
    ''' of the status values is interpreted by this proxy.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://gticket.welsanex.ie/")>  _
    Public Class HHGetPVTsResponse
        
        ''' <summary>
        ''' Status strings stay Nothing when the reply omits them.
        ''' </summary>
        Private response_codeField As String
        
        Private response_levelField As String
        
        Private response_messageField As String
        
        ''' <summary>
        ''' Backing array for PVTs. The setter stores the reference it is given, so changes made to
        ''' that array afterward are visible through PVTs.
        ''' </summary>
        Private pVTsField() As HHPVT
        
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
        ''' Each entry is serialized as a pvt element inside a PVTs wrapper. A missing wrapper
        ''' leaves this Nothing, while an empty wrapper gives a zero-length array.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute("pvt")>  _
        Public Property PVTs() As HHPVT()
            Get
                Return Me.pVTsField
            End Get
            Set
                Me.pVTsField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Handler signature for HHgetPVTsByRegCompleted. sender is the HHgetPVTData instance that
    ''' started the call.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub HHgetPVTsByRegCompletedEventHandler(ByVal sender As Object, ByVal e As HHgetPVTsByRegCompletedEventArgs)
    
    ''' <summary>
    ''' Completion args for HHgetPVTsByRegAsync. Error, Cancelled and UserState are inherited, and
    ''' Result exposes the typed response.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class HHgetPVTsByRegCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The Results array from the base completion args. After a successful call, element 0 is
        ''' the response.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend limits construction to this assembly, where OnHHgetPVTsByRegOperationCompleted is
        ''' the caller.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' The array is kept as given, and Result casts its first element.
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As HHGetPVTsResponse
            Get
                ' This throws if the call was cancelled or failed, so handlers should check Error
                ' and Cancelled before reading Result.
                Me.RaiseExceptionIfNecessary
                ' A nil response element in the reply makes this return Nothing, not throw.
                Return CType(Me.results(0),HHGetPVTsResponse)
            End Get
        End Property
    End Class
End Namespace
