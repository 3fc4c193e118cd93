Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Configuration
Imports System.Text
Imports System.Xml.Serialization
Imports System.IO
Imports System.Net
Imports System.Web
Imports mdlGTisConstants
Imports System.Net.Sockets
Imports System.Data.SqlClient
Imports gTicket.DAL

Public Class PayZoneClient
    Inherits ParkingSystemClient

    ''' <summary>
    ''' The application state passed here must already hold the keys that ReadConfig stores, because
    ''' every check reads them.
    ''' </summary>
    Public Sub New(ByVal application As HttpApplicationState, ByVal errorHandler As IErrorHandler)
        MyBase.New(application, errorHandler)

    End Sub
    ' Find Payzone Car Park Info
    ' ==========================
    Public Overrides Async Function CheckVehicleAsync(ByVal request As ParkingCheckRequest) As Task(Of ParkingPaymentResponse)
        ' Get payment details from Payzone
        Dim parkingResponse As ParkingPaymentResponse

        ' The request is serialized and stripped of whitespace between elements before it is sent.
        Dim parkRequestXML As String = EncodeParkingRequest(request)
        ' Each check first finds the server by UDP broadcast. If no reply arrives within FindRex's
        ' timeout, the SocketException is not caught here, so it reaches the caller.
        Dim host As System.Net.IPAddress = FindRex(IPAddress.Parse(CStr(application("PayzoneBroadcastAddress"))), CInt(application("PayzoneBroadcastPort")))

        'The Payzone API's definition for the nested CDATA node validatePark contains a space between 'paytag' and '_validatepark'. This has to be 
        'Removed in order for the client to call the payzone API.
        'Removing all spaces will cause the message body to be unreadable as it is formatted with spaces.
        parkRequestXML = Replace(parkRequestXML, "paytag _", "paytag_")

        ' SendRequestAsync returns Nothing after any socket failure, and the test below turns that
        ' into Internal_Error. This path reports an ExternalServiceCodes value rather than one of
        ' the ResponseCodes values.
        Dim parkResponseXML As String = Await SendRequestAsync(host, CInt(application("PayzonePort")), parkRequestXML)
        ' Handle Http error
        If (String.IsNullOrWhiteSpace(parkResponseXML)) Then
            parkingResponse = New ParkingPaymentResponse()
            parkingResponse.response_code = ExternalServiceCodes.Internal_Error
            parkingResponse.response_message = "Error invoking the Payzone API"
            Return parkingResponse
        End If

        'The Payzone API's definition for the nested CDATA node validatePark contains a space between 'paytag' and '_validatepark'. This has to be 
        'Removed in order for the client to call the payzone API.
        'Removing all spaces however will cause the message body to be unreadable as it is formatted with spaces.
        parkResponseXML = Replace(parkResponseXML, "paytag_", "paytag _")

        ' Dump response (success or fail) to the session log
        errorHandler.BuildLogString("Response XML: " & parkResponseXML)
        ' Deserialize throws on XML that does not match PayzoneResponse. Nothing here catches
        ' that, so it reaches the caller.
        Dim parkResponse As PayzoneResponse = DecodeParkingResponse(parkResponseXML)


        Return MapResponse(parkResponse)
    End Function
    Private Function EncodeParkingRequest(ByVal parkRequest As ParkingCheckRequest) As String
        Dim request = New PayzoneRequest()
        request.PlateNumber = parkRequest.RegNumber
        request.Barcode = parkRequest.Barcode
        ' The Long id is converted implicitly to the decimal text of RequestId, which can be
        ' negative.
        request.RequestId = GenerateId()
        request.ProductId = CStr(application("PayzoneProductId"))
        request.ClientId = CStr(application("PayzoneClientId"))

        Dim xsn As XmlSerializerNamespaces = New XmlSerializerNamespaces()
        ' Mapping the empty prefix to the empty namespace stops the serializer writing the xsi and
        ' xsd declarations on the root element.
        xsn.Add("", "")

        ' A plain StringWriter would make the XML declaration say utf-16. This subclass makes it
        ' say utf-8, which matches the bytes actually sent.
        Dim sw As New StringWriterUTF8()
        requestSerializer.Serialize(sw, request, xsn)
        sw.Close()
        Return RemoveSpaceBetweenElements(sw.ToString())
    End Function
    Private Async Function SendRequestAsync(serverIp As IPAddress, port As Integer, requestXml As String) As Task(Of String)
        Dim client As TcpClient = New TcpClient()
        Try
            Await client.ConnectAsync(serverIp, port)
            Dim ns As NetworkStream = client.GetStream()

            Dim encoder As UTF8Encoding = New UTF8Encoding()
            Dim xmlBytes As Byte() = encoder.GetBytes(requestXml)
            Dim xmlLength As Int32 = xmlBytes.Length
            Dim response() As Byte
            Dim sbResponse As StringBuilder = New StringBuilder()
            ' Framing is a 4-byte length prefix in machine byte order, followed by the UTF-8 body.
            ' For example, a 300-byte body on a little-endian machine is preceded by 2C 01 00 00.
            ' The reply is read with the same framing.
            ns.Write(BitConverter.GetBytes(xmlLength), 0, 4)
            'data is sent to the Rex connection buffer once the message body is equal to or greater than 16kb
            Await ns.WriteAsync(xmlBytes, 0, xmlLength)
            ns.Flush()
            ' This is blocking...
            Dim sizeBuffer = New Byte(3) {}
            Dim bytes As Integer = ns.Read(sizeBuffer, 0, 4)
            ' The announced length sizes the buffer below.
            Dim responseXmlLength As Integer = BitConverter.ToInt32(sizeBuffer, 0)
            ' The reply can arrive in several reads, so the buffer is filled to the announced length.
            response = New Byte(responseXmlLength - 1) {}
            bytes = 0
            Do
                Dim read As Integer = ns.Read(response, bytes, responseXmlLength - bytes)
                ' A read of 0 means the server closed the connection, so the loop stops with
                ' whatever arrived.
                If read = 0 Then Exit Do
                bytes += read
            Loop While bytes < responseXmlLength

            ' Only the bytes actually received are decoded, so a short reply yields shorter text
            ' rather than trailing zero characters.
            sbResponse.Append(encoder.GetString(response, 0, bytes))
            'Must Flush the stream after a response
            ns.Flush()
            Return sbResponse.ToString()

        Catch ex As Exception
            errorHandler.BuildLogString("Error invoking the Payzone API")
            errorHandler.ProcessError("Payzone", ex)
            ' vbNullString is Nothing, which is what CheckVehicleAsync tests for with
            ' IsNullOrWhiteSpace.
            Return vbNullString
        Finally
            ' The TcpClient is closed on success and on failure alike.
            client.Close()
        End Try
    End Function
    Private Function DecodeParkingResponse(ByVal response As String) As PayzoneResponse

        Dim reader As New StringReader(response)
        ' The serializer is the shared one built with the response types, so element names follow
        ' the attributes on PayzoneResponse and its parts.
        Return CType(responseSerializer.Deserialize(reader), PayzoneResponse)
    End Function
    Private Function MapResponse(ByVal response As PayzoneResponse) As ParkingPaymentResponse
        Dim parkingResponse = New ParkingPaymentResponse()

        ' ResponseCode is a String, so the comparison converts it to a number. "0" matches, and
        ' text that is not numeric throws an InvalidCastException that reaches the caller.
        If response.header.ResponseCode = 0 Then
            parkingResponse.response_code = PAYMENT_FOUND
            ' A success always yields exactly one record. It uses the parameter names that
            ' DecisionMaker.Evaluate reads, such as @nvExpiryTime and @nvStartTime.
            parkingResponse.responseList = New List(Of List(Of SqlParameter))()
            Dim parameters As List(Of SqlParameter) = New List(Of SqlParameter)()

            parameters.Add(AddSqlParameter("@nvPlateNumber", SqlDbType.NVarChar, response.body.parktag.NumberPlate))

            ' Expirytime and StartTime are Longs, so an element missing from the reply
            ' deserializes as 0 before it is converted.
            Dim nvExpiryTime = ParkingSystemClient.UnixTimeStampToDateTime(response.body.parktag.Expirytime)
            Dim nvStartTime = ParkingSystemClient.UnixTimeStampToDateTime(response.body.parktag.StartTime)
            parameters.Add(AddSqlParameter("@nvExpiryTime", SqlDbType.DateTime, nvExpiryTime))
            parameters.Add(AddSqlParameter("@nvStartTime", SqlDbType.DateTime, nvStartTime))
            parameters.Add(AddSqlParameter("@nvZoneName", SqlDbType.NVarChar, response.body.parktag.ZoneName))
            parameters.Add(AddSqlParameter("@nvTariff", SqlDbType.NVarChar, "N"))
            parkingResponse.responseList.Add(parameters)

            errorHandler.BuildLogString("Payzone API returned data for '" & response.body.parktag.NumberPlate & "'")

        ElseIf (response.header.ResponseCode = 312 Or response.header.ResponseCode = 316) Then
            parkingResponse.response_code = NO_PAYMENT
            parkingResponse.response_message = response.header.errorMessage

            errorHandler.BuildLogString("Payzone API: No payment found.")
        Else
            ' Unlike a socket failure, this branch logs the provider's message but does not call
            ' ProcessError.
            parkingResponse.response_code = ERROR_RESPONSE
            parkingResponse.response_message = response.header.errorMessage

            errorHandler.BuildLogString("Error invoking the Payzone API: Status " & response.header.errorMessage)
        End If

        Return parkingResponse
    End Function
    Private Function RemoveSpaceBetweenElements(ByVal xmlSource As String) As String
        ' http://stackoverflow.com/questions/451326/xml-serialization-remove-whitespace
        Dim sb As StringBuilder = New StringBuilder()
        ' True after a '>' until the next non-whitespace character. While it is True, whitespace
        ' is dropped.
        Dim previousCharacterIsCloseAngleBracket As Boolean = False
        Dim i As Integer = 0
        Do While (i < xmlSource.Length)
            ' For every Char.
            Dim c As Char = xmlSource(i)
            ' Outside that state every character is kept, so whitespace inside text or between
            ' attributes survives.
            If (previousCharacterIsCloseAngleBracket = False) Then
                sb.Append(c)
                ' Append each character.
            ElseIf (Char.IsWhiteSpace(c) = False) Then
                previousCharacterIsCloseAngleBracket = False
                sb.Append(c)
            End If

            If (c.Equals(">"c)) Then
                previousCharacterIsCloseAngleBracket = True
            End If
            ' Set the flag.
            If (c.Equals("<"c)) Then
                If (previousCharacterIsCloseAngleBracket) Then
                    ' Remove this line for file with xmlns
                    sb.Append(c)
                End If

                previousCharacterIsCloseAngleBracket = False
            End If

            i = (i + 1)
        Loop

        Return sb.ToString()
    End Function
    Private Function GenerateId() As Long
        Dim guidResult As Guid = Guid.NewGuid()
        ' The id is taken from the first 8 bytes of a new GUID.
        Dim byteArray() As Byte = guidResult.ToByteArray()
        ' Casting to System.Int64 obviously asumes 8 bytes.
        Return BitConverter.ToInt64(byteArray, 0)
    End Function
    '
    ' Static variables
    ' ================
    '
    ' A serializer built with extra types is not cached by the framework, so each is built once.
    Private Shared ReadOnly requestSerializer As New XmlSerializer(GetType(PayzoneRequest), {GetType(PayzoneHeader), GetType(PayzoneBody), GetType(ValidatePark)})
    ''' <summary>
    ''' Built once and shared by all instances, like requestSerializer.
    ''' </summary>
    Private Shared ReadOnly responseSerializer As New XmlSerializer(GetType(PayzoneResponse), {GetType(ResponseHeader), GetType(ResponseBody), GetType(ResponseParkTag)})
    ''' <summary>
    ''' Must run before any check. Every value is stored as a string, so a bad port or address only
    ''' fails later, when CheckVehicleAsync parses it with CInt or IPAddress.Parse.
    ''' </summary>
    Public Shared Sub ReadConfig(ByVal application As HttpApplicationState, ByVal configReader As AppSettingsReader)

        Dim payzoneUrl As String = CStr(configReader.GetValue("PayzoneUrl", GetType(String)))
        application("PayzoneUrl") = payzoneUrl
        application("PayzoneUserName") = CStr(configReader.GetValue("PayzoneUserName", GetType(String)))
        application("PayzonePassWord") = CStr(configReader.GetValue("PayzonePassWord", GetType(String)))
        application("PayzoneClientName") = CStr(configReader.GetValue("PayzoneClientName", GetType(String)))
        ' AppSettingsReader.GetValue throws when a key is absent, so a missing setting stops
        ' configuration here.
        For Each key As String In {"PayzoneBroadcastAddress", "PayzoneBroadcastPort", "PayzonePort", "PayzoneProductId", "PayzoneClientId"}
            application(key) = CStr(configReader.GetValue(key, GetType(String)))
        Next
        ' The client is built with PayzoneUrl as its base address.
        application("PayZoneClient") = CreateClient(payzoneUrl)

    End Sub

    Private Shared Function FindRex(broadcastAddress As IPAddress, broadcastPort As Integer) As IPAddress
        Using s As Socket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)

            s.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Broadcast, 1)
            ' Set in milliseconds, so ReceiveFrom waits at most 10 seconds for a reply before it
            ' throws.
            s.ReceiveTimeout = 10000

            Dim bCastIp As IPEndPoint = New IPEndPoint(broadcastAddress, broadcastPort)
            Dim message As Byte() = System.Text.Encoding.ASCII.GetBytes("REX HELLO")
            s.SendTo(message, bCastIp)

            ' New Byte(1024) gives 1025 bytes. The reply's content is never read; only its sender
            ' matters.
            Dim resp As Byte() = New Byte(1024) {}

            ' A placeholder endpoint that ReceiveFrom replaces with the address of whoever
            ' answered first.
            Dim rexEndPoint As EndPoint = New IPEndPoint(IPAddress.Any, 0)
            s.ReceiveFrom(resp, rexEndPoint)

            ' The first responder's address becomes the TCP host for SendRequestAsync.
            Return CType(rexEndPoint, IPEndPoint).Address
        End Using

    End Function

    '
    ' Static functions
    ' ================
    '
    Public Shared Function CreateClient(url As String) As HttpClient

        ' Bug - by default HttpClient does not send an expect:100 header -
        ' tells the server to ignore the body until authorisation has 
        ' been granted. This causes the client to slow down badly due to
        ' consecutive timeouts.
        ServicePointManager.Expect100Continue = True
        ' And now ensure we don't choke with a high frequency of requests

        ServicePointManager.DefaultConnectionLimit = 9999
        ' ServicePointManager settings apply to the whole process, so each call of CreateClient
        ' also resets them for every other client.
        ServicePointManager.SecurityProtocol =
            SecurityProtocolType.Ssl3 Or
            SecurityProtocolType.Tls Or
            SecurityProtocolType.Tls11 Or
            SecurityProtocolType.Tls12

        ' The client only gets a base address and a JSON Accept header here.
        Dim client As HttpClient = New HttpClient()

        client.BaseAddress = New Uri(url)

        client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
        Return client

    End Function

    Private Function GetPayZoneCredentialsByOrganisation(ByVal organisationId As Integer) As PayZoneCredentialsResponse
        Dim decisionLibraryConnString As String = CStr(application("decisionLibraryConnString"))
        Dim output As PayZoneCredentialsResponse = New PayZoneCredentialsResponse()
        Dim parameters As SqlParameter() = New SqlParameter(0) {}
        parameters(0) = New SqlParameter("@intOrganisation", SqlDbType.Int)
        parameters(0).Value = organisationId

        Try
            ' The stored procedure is read through the decision library connection, and only its
            ' first row is used.
            Using dr As SqlDataReader = SqlHelper.ExecuteReader(decisionLibraryConnString, "GTKT_SP_GetPayZoneCredentialsByOrganisation", parameters)
                If (dr.HasRows) Then
                    dr.Read()

                    output.Valid = True
                    ' CStr throws on a DBNull column. The Catch below turns that into Valid =
                    ' False, with the exception message as Message.
                    output.Username = CStr(dr("Username"))
                    output.Password = CStr(dr("Password"))
                    output.ClientName = CStr(dr("Clientname"))
                    output.PayZoneUrl = CStr(dr("PayzoneUrl"))
                    output.OrganisationId = CInt(dr("int_OrganisationID"))
                    output.OrganisationName = CStr(dr("OrganisationName"))
                Else

                    ' No matching row is reported through Valid and Message rather than by an
                    ' exception.
                    output.Valid = False
                    output.Message = "NO MATCHING PAYZONE CREDENTIALS FOUND BY ORGANISATION IN SYSTEM"

                End If
            End Using
        Catch ex As Exception
            With output
                .Valid = False
                .Message = ex.Message
            End With
        Finally
            parameters = Nothing
        End Try

        Return output
    End Function



End Class

#Region "Payzone XML Classes"
' Payzone XML classes
' ===================
'
' I have messed about a bit with attributes in order to simplify things
' For example, by default a class will map to an element with the same name
' unless I specify something like [XmlElement("OtherNodeName")].
' Note the generation of name tag (they are usually generated automatically)
<XmlRoot("request")>
Public Class PayzoneRequest
    <XmlElement("header")>
    Public payzoneHeader As PayzoneHeader = New PayzoneHeader()

    <XmlElement("body")>
    Public payzoneBody As PayzoneBody = New PayzoneBody()


    ''' <summary>
    ''' XmlIgnore keeps these flat properties out of the XML. They only forward to the nested header
    ''' and body, which are serialized once.
    ''' </summary>
    <XmlIgnore()>
    Public Property RequestId() As String
        Get
            Return payzoneHeader.RequestId
        End Get
        Set(value As String)
            payzoneHeader.RequestId = value
        End Set
    End Property

    ''' <summary>
    ''' PlateNumber, Barcode and ClientId all write into the same ValidatePark element inside the
    ''' body.
    ''' </summary>
    <XmlIgnore()>
    Public Property PlateNumber() As String
        Get
            Return payzoneBody.validatePark.numberPlate
        End Get
        Set(value As String)
            payzoneBody.validatePark.numberPlate = value
        End Set
    End Property

    <XmlIgnore()>
    Public Property Barcode() As String
        Get
            Return payzoneBody.validatePark.barcode
        End Get
        Set(value As String)
            payzoneBody.validatePark.barcode = value
        End Set
    End Property

    <XmlIgnore()>
    Public Property ProductId() As String
        Get
            Return payzoneHeader.ProductId
        End Get
        Set(value As String)
            payzoneHeader.ProductId = value
        End Set
    End Property

    <XmlIgnore()>
    Public Property ClientId() As String
        Get
            Return payzoneBody.validatePark.clientId
        End Get
        Set(value As String)
            payzoneBody.validatePark.clientId = value
        End Set
    End Property

End Class

Public Class PayzoneHeader
    <XmlElement("posId")>
    Public Property PosId() As String
        Get
            Return m_PosId
        End Get
        Set(value As String)
            m_PosId = value
        End Set
    End Property
    Private m_PosId As String

    <XmlElement("requestId")>
    Public Property RequestId() As String
        Get
            Return m_RequestId
        End Get
        Set(value As String)
            m_RequestId = value
        End Set
    End Property
    Private m_RequestId As String

    <XmlElement("requestType")>
    Public Property RequestType() As String
        Get
            Return m_RequestType
        End Get
        Set(value As String)
            m_RequestType = value
        End Set
    End Property
    Private m_RequestType As String

    <XmlElement("productId")>
    Public Property ProductId() As String
        Get
            Return m_ProductId
        End Get
        Set(value As String)
            m_ProductId = value
        End Set
    End Property
    Private m_ProductId As String

    ''' <summary>
    ''' Every request carries these fixed posId and requestType values. RequestId and ProductId are
    ''' set by EncodeParkingRequest.
    ''' </summary>
    Public Sub New()
        m_PosId = "1234"
        m_RequestType = "125"
    End Sub

End Class

Public Class PayzoneBody
    ''' <summary>
    ''' The element name must match the one in ResponseBody so that requests and replies use the
    ''' same tag.
    ''' </summary>
    <XmlElement("parktag_validatepark")>
    Public validatePark As ValidatePark = New ValidatePark()
End Class

Public Class ValidatePark
    <XmlElement("barcode")>
    Public barcode As String

    <XmlElement("numberPlate")>
    Public numberPlate As String

    <XmlElement("clientId")>
    Public clientId As String
End Class

' Payzone Response XML
' ====================
<XmlRoot("response")>
Public Class PayzoneResponse
    ''' <summary>
    ''' If a reply has no header or body element, the field stays Nothing and MapResponse fails when
    ''' it reads it.
    ''' </summary>
    <XmlElement("header")>
    Public header As ResponseHeader

    <XmlElement("body")>
    Public body As ResponseBody
End Class

Public Class ResponseHeader
    <XmlElement("posId")>
    Public posId As String
    <XmlElement("requestId")>
    Public RequestId As String
    ''' <summary>
    ''' Kept as text. MapResponse compares it numerically.
    ''' </summary>
    <XmlElement("responseCode")>
    Public ResponseCode As String
    <XmlElement("transactionId")>
    Public transactionId As String
    ''' <summary>
    ''' Numeric fields make Deserialize throw when the element holds text that is not a number.
    ''' </summary>
    <XmlElement("transactionTime")>
    Public transactiontime As Long
    <XmlElement("errorMessage")>
    Public errorMessage As String
End Class

Public Class ResponseBody
    <XmlElement("parktag_validatepark")>
    Public parktag As ResponseParkTag
End Class

Public Class ResponseParkTag
    <XmlElement("expiryTime")>
    Public Expirytime As Long
    <XmlElement("startTime")>
    Public StartTime As Long
    <XmlElement("duration")>
    Public Duration As Integer
    <XmlElement("zoneId")>
    Public Zone As String
    <XmlElement("zoneName")>
    Public ZoneName As String
    <XmlElement("numberPlate")>
    Public NumberPlate As String
    <XmlElement("barcode")>
    Public BarCode As String
    <XmlElement("clientId")>
    Public ClientId As String
    <XmlElement("clientName")>
    Public ClientName As String
    <XmlElement("parkingCost")>
    Public ParkingCost As Integer
End Class

''' <summary>
''' Reports UTF-8 as its encoding, which controls the encoding the serializer writes into the XML
''' declaration.
''' </summary>
Public Class StringWriterUTF8
    Inherits StringWriter
    Public Overrides ReadOnly Property Encoding As Encoding
        Get
            Return System.Text.Encoding.UTF8
        End Get
    End Property
End Class

Public Class PayZoneAccessTokenResponse

    Public Property AccessToken As String
    Public Property UserId As Nullable(Of Integer)
    Public Property StatusCode As Integer
    Public Property ServiceCode As Integer
    Public Property ScreenMessage As String
    Public Property Message As String
    Public Property MoreInfo As String
    Public Property GeneratedIn As String
End Class

Public Class AuthenticationRequest
    Public Property AuthenticationProvider As Integer
    Public Property AccessToken As String
End Class

Public Class TicketDetailResponse
    Public Property Tickets As List(Of TicketDetail)
    Public Property StatusCode As Integer
    Public Property ServiceCode As Integer
    Public Property ScreenMessage As String
    Public Property Message As String
    Public Property MoreInfo As String
    Public Property GeneratedIn As String
End Class

Public Class TicketDetail
    Public Property ExpiryTime As String
    Public Property Duration As Integer
    Public Property Zone As Integer
    Public Property ZoneName As String
    Public Property ClientName As String
    Public Property ClientId As Integer
    Public Property RetLicencePlate As String
    Public Property RetBarcode As String
    Public Property StartTime As String
    Public Property ParkingCost As Integer
End Class

''' <summary>
''' Filled by GetPayZoneCredentialsByOrganisation. Valid tells whether the other fields were read,
''' and Message holds the reason when they were not. RetLicencePlate is not set by that function.
''' </summary>
Public Class PayZoneCredentialsResponse
    Public Property Username As String
    Public Property Password As String
    Public Property ClientName As String
    Public Property PayZoneUrl As String
    Public Property OrganisationId As Integer
    Public Property OrganisationName As String
    Public Property RetLicencePlate As String
    Public Property Valid As Boolean
    Public Property Message As String

End Class

#End Region
