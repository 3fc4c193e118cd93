' Sends one plate number string to a remote SOAP service and returns the reply as an array of
' virtualPermitObject records. ParkingIntegrationWSService, built on SoapHttpClientProtocol,
' offers this single operation as a blocking call, a Begin/End pair, or an event-based Async
' method that finishes through getVirtualPermitByPlateNumberCompleted. On the event path, a lazily
' cached callback goes to InvokeAsync, OngetVirtualPermitByPlateNumberOperationCompleted wraps the
' outcome in getVirtualPermitByPlateNumberCompletedEventArgs, and that object's Result rethrows
' any failure. virtualPermitObject pairs each numeric element with a ...Specified flag, so an
' absent value can be told apart from zero.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace New_mPark
    
    ''' <summary>
    ''' Invoke, BeginInvoke and InvokeAsync find the operation's SOAP settings through the method
    ''' name string, which must stay equal to getVirtualPermitByPlateNumber.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="ParkingIntegrationWSServiceSoap", [Namespace]:="http://ws.mparking.infocomm.com/")>  _
    Public Class ParkingIntegrationWSService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Completion delegate for InvokeAsync, created on the first event-based call and reused
        ''' after that.
        ''' </summary>
        Private getVirtualPermitByPlateNumberOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Endpoint chosen at construction: the New_mPark.ParkingIntegrationWS application setting
        ''' when present, otherwise the default. Url stays assignable afterwards.
        ''' </summary>
        Public Sub New()
            MyBase.New
            Dim urlSetting As String = System.Configuration.ConfigurationManager.AppSettings("New_mPark.ParkingIntegrationWS")
            If (Not (urlSetting) Is Nothing) Then
                Me.Url = CType(urlSetting,String)
            Else
                ' Fallback used only when the setting is missing; reaching any other server needs
                ' the configuration entry.
                Me.Url = "http://devpc.example/mParkSimulator/ParkingIntegrationWS.asmx"
            End If
        End Sub
        
        ''' <summary>
        ''' Raised once for each Async call, through the synchronization context captured when the
        ''' call began.
        ''' </summary>
        Public Event getVirtualPermitByPlateNumberCompleted As getVirtualPermitByPlateNumberCompletedEventHandler
        
        ''' <summary>
        ''' The parameter has no XmlElement attribute, so it is sent as an element named
        ''' PlateNumber, capital letter included, inside the wrapper. The returned array is read
        ''' from the default getVirtualPermitByPlateNumberResult element.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://ws.mparking.infocomm.com/getVirtualPermitByPlateNumber", RequestNamespace:="http://ws.mparking.infocomm.com/", ResponseNamespace:="http://ws.mparking.infocomm.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getVirtualPermitByPlateNumber(ByVal PlateNumber As String) As virtualPermitObject()
            ' Blocks until the reply is parsed. results(0) holds the permit array, or Nothing when
            ' the reply carries no result; faults arrive as SoapException.
            Dim results() As Object = Me.Invoke("getVirtualPermitByPlateNumber", New Object() {PlateNumber})
            Return CType(results(0),virtualPermitObject())
        End Function
        
        ''' <summary>
        ''' Non-blocking start; the IAsyncResult must later be passed to
        ''' EndgetVirtualPermitByPlateNumber.
        ''' </summary>
        Public Function BegingetVirtualPermitByPlateNumber(ByVal PlateNumber As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("getVirtualPermitByPlateNumber", New Object() {PlateNumber}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Waits if needed and rethrows the call's fault or transport error.
        ''' </summary>
        Public Function EndgetVirtualPermitByPlateNumber(ByVal asyncResult As System.IAsyncResult) As virtualPermitObject()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),virtualPermitObject())
        End Function
        
        ''' <summary>
        ''' The event args of a call started this way report Nothing as UserState.
        ''' </summary>
        Public Overloads Sub getVirtualPermitByPlateNumberAsync(ByVal PlateNumber As String)
            Me.getVirtualPermitByPlateNumberAsync(PlateNumber, Nothing)
        End Sub
        
        ''' <summary>
        ''' Returns immediately; the array arrives only through
        ''' getVirtualPermitByPlateNumberCompleted, so attach a handler first.
        ''' </summary>
        Public Overloads Sub getVirtualPermitByPlateNumberAsync(ByVal PlateNumber As String, ByVal userState As Object)
            If (Me.getVirtualPermitByPlateNumberOperationCompleted Is Nothing) Then
                Me.getVirtualPermitByPlateNumberOperationCompleted = AddressOf Me.OngetVirtualPermitByPlateNumberOperationCompleted
            End If
            ' userState is returned on the event and is what CancelAsync matches against.
            Me.InvokeAsync("getVirtualPermitByPlateNumber", New Object() {PlateNumber}, Me.getVirtualPermitByPlateNumberOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion callback; with no handler attached, the outcome, including any error, is
        ''' discarded.
        ''' </summary>
        Private Sub OngetVirtualPermitByPlateNumberOperationCompleted(ByVal arg As Object)
            ' getVirtualPermitByPlateNumberCompletedEvent is the implicit backing delegate of the
            ' event.
            If (Not (Me.getVirtualPermitByPlateNumberCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Error is carried rather than thrown; it is rethrown when a handler reads Result.
                RaiseEvent getVirtualPermitByPlateNumberCompleted(Me, New getVirtualPermitByPlateNumberCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Forwards to the base class, which cancels pending calls started with the same userState;
        ''' their events then report Cancelled.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
    End Class
    
    ''' <summary>
    ''' One permit record from the reply. The text fields, times included, keep the raw strings the
    ''' service sends, with no parsing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ws.mparking.infocomm.com/")>  _
    Public Class virtualPermitObject
        
        ''' <summary>
        ''' An Integer cannot be Nothing, so without its flag a missing amountCharged element would
        ''' look the same as 0.
        ''' </summary>
        Private amountChargedField As Integer
        
        ''' <summary>
        ''' XmlSerializer sets this to True when amountCharged is present in the reply, and when
        ''' writing it leaves the element out if the flag is False. For example, a record without
        ''' amountCharged deserializes to amountCharged 0 and amountChargedSpecified False.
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
        ''' Unqualified: the child elements carry no namespace even though the type itself lives in
        ''' the service namespace. Changing the form would stop these elements from matching the
        ''' reply.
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
        ''' XmlIgnore keeps the flag itself off the wire; the serializer still links it to
        ''' amountCharged through the Specified suffix.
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
        ''' Follows the same presence rule as amountCharged, through durationSpecified.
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
        ''' Declared Long, so identifiers beyond the Integer range still fit; presence is tracked by
        ''' vpIdSpecified.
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
        ''' Check this before relying on vpId: False means the reply had no vpId, and the value is
        ''' just the default 0.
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
    ''' Handler signature; sender is the client instance that made the call.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub getVirtualPermitByPlateNumberCompletedEventHandler(ByVal sender As Object, ByVal e As getVirtualPermitByPlateNumberCompletedEventArgs)
    
    ''' <summary>
    ''' Outcome of one Async call; Error, Cancelled and UserState come from the base class.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getVirtualPermitByPlateNumberCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Output array of the call; index 0 holds the permit array.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Declared Friend, so it is created only within this assembly, by the completion handler.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Throws a TargetInvocationException wrapping Error on failure, or an
        ''' InvalidOperationException if cancelled, before returning the array.
        ''' </summary>
        Public ReadOnly Property Result() As virtualPermitObject()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),virtualPermitObject())
            End Get
        End Property
    End Class
End Namespace
