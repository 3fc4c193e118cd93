Imports System.Collections.Generic
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Net.Http.Formatting
Imports System.Text
Imports System.Threading.Tasks
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml

Partial Public Class ParkMagicClient
    Inherits ParkingSystemClient
    ''' <summary>
    ''' Set from application state in the constructor. When true, a plate lookup that returns no
    ''' payment or an error is retried with the barcode.
    ''' </summary>
    Private doBarcodeCheck As Boolean
    ''' <summary>
    ''' Records whether the current lookup sent the barcode, so that ProcessResponse logs the
    ''' reference that was actually queried.
    ''' </summary>
    Private useBarcode As Boolean = False
    ''' <summary>
    ''' Holds the request of the lookup in progress. ProcessResponse reads it, so both this field
    ''' and useBarcode must be set before each call to the service.
    ''' </summary>
    Private parkingCheckRequest As ParkingCheckRequest

    Public Sub New(application As HttpApplicationState, errorHandler As IErrorHandler)
        MyBase.New(application, errorHandler)
        ' Relies on ReadConfig having stored doBarcodeCheck in application state before any client
        ' is created.
        doBarcodeCheck = application("doBarcodeCheck")
    End Sub

    Public Overrides Async Function CheckVehicleAsync(request As ParkingCheckRequest) As Task(Of ParkingPaymentResponse)
        parkingCheckRequest = request
        ' Reset on every call, because otherwise the instance field would keep the previous
        ' lookup's barcode choice.
        useBarcode = False

        Dim vehicleReference As String = request.RegNumber
        Dim parkMagicData As ParkingPaymentResponse = Await InvokeParkMagic(vehicleReference, request)

        ' A barcode retry needs the setting on and a non-blank barcode. For example, if plate AB12
        ' returns NO_PAYMENT and barcode 12345 is present, the service is asked again with 12345,
        ' and that second answer is returned whatever it is.
        If (doBarcodeCheck AndAlso String.IsNullOrWhiteSpace(request.Barcode) = False) Then
            If (parkMagicData.response_code = NO_PAYMENT OrElse parkMagicData.response_code = ERROR_RESPONSE) Then
                useBarcode = True
                vehicleReference = request.Barcode    'throw barcode check out the window if a matching plate number is found
                parkMagicData = Await InvokeParkMagic(vehicleReference, request)
            End If
        End If

        Return parkMagicData
    End Function

    ''' <summary>
    ''' Builds the XML body: a ParkingEnforcementRequest root with default and xsi namespace
    ''' declarations, an optional location, the vehicle reference and the warden name.
    ''' </summary>
    Private Shared Function EncodeRequest(vehicleReference As String, request As ParkingCheckRequest) As XmlDocument
        Dim parkMagicRequest As XmlDocument = New XmlDocument()

        Dim rootNode = parkMagicRequest.CreateElement("ParkingEnforcementRequest")
        rootNode.SetAttribute("xmlns", "http://schemas.datacontract.org/2004/07/UCI.Models.Parking")
        rootNode.SetAttribute("xmlns:i", "http://www.w3.org/2001/XMLSchema-instance")

        parkMagicRequest.AppendChild(rootNode)

        ' Zero in either coordinate means no fix, so latitude 51.5 with longitude 0 sends no
        ' location element at all.
        If (request.Latitude <> 0 AndAlso request.Longitude <> 0) Then
            Dim locationElement As XmlElement = parkMagicRequest.CreateElement("location")
            Dim latitudeElement As XmlElement = parkMagicRequest.CreateElement("latitude")
            ' Invariant culture keeps the decimal point, writing 51.5 rather than 51,5 on servers
            ' whose culture uses a decimal comma.
            latitudeElement.InnerText = request.Latitude.ToString(CultureInfo.InvariantCulture)
            locationElement.AppendChild(latitudeElement)

            Dim longitudeElement As XmlElement = parkMagicRequest.CreateElement("longitude")
            longitudeElement.InnerText = request.Longitude.ToString(CultureInfo.InvariantCulture)
            locationElement.AppendChild(longitudeElement)

            rootNode.AppendChild(locationElement)
        End If

        Dim userReferenceElement As XmlElement = parkMagicRequest.CreateElement("userReference")
        ' Either the plate number or the barcode, whichever CheckVehicleAsync chose for this call.
        userReferenceElement.InnerText = vehicleReference
        rootNode.AppendChild(userReferenceElement)

        Dim wardenElement As XmlElement = parkMagicRequest.CreateElement("wardenID")
        wardenElement.InnerText = request.WardenName
        rootNode.AppendChild(wardenElement)

        Return parkMagicRequest
    End Function

    ''' <summary>
    ''' A success of false with one of two not-found messages gives NO_PAYMENT. A success of false
    ''' with any other message gives ERROR_RESPONSE carrying that message. Any other success text
    ''' gives PAYMENT_FOUND with the parsed rows.
    ''' </summary>
    Private Function ProcessResponse(xmlResponse As String) As ParkingPaymentResponse
        Dim parkMagicData As ParkingPaymentResponse = New ParkingPaymentResponse

        Try
            Dim xmlDoc As New XmlDocument()
            ' With no resolver, external entities and DTDs referenced by the response are not
            ' fetched.
            xmlDoc.XmlResolver = Nothing
            Dim nsmgr As XmlNamespaceManager = New XmlNamespaceManager(xmlDoc.NameTable)

            xmlDoc.LoadXml(xmlResponse)

            nsmgr.AddNamespace("root", "http://schemas.datacontract.org/2004/07/UCI.Models.ViewModels.Parking")
            nsmgr.AddNamespace("d2p1", "http://schemas.datacontract.org/2004/07/UCI.Models.DataModels")
            nsmgr.AddNamespace("d2p2", "http://schemas.datacontract.org/2004/07/UCI.Models.Parking")

            ' A missing status node leaves successNode as Nothing; the exception that follows is
            ' caught below and reported as ERROR_RESPONSE.
            Dim successNode As XmlNode = xmlDoc.DocumentElement.SelectSingleNode("//root:ParkedUsers/root:status/d2p1:success", nsmgr)
            Dim plateNumberOrBarcode As String = IIf(useBarcode, parkingCheckRequest.Barcode, parkingCheckRequest.RegNumber)

            If (successNode.InnerText = "false") Then
                Dim responseNode As XmlNode = xmlDoc.SelectSingleNode("//root:ParkedUsers/root:status/d2p1:response", nsmgr)
                ' These two exact messages mean the vehicle simply has no parking record, which is
                ' not treated as an error.
                If (responseNode.InnerText = "No information found. User is not parked in this area." OrElse responseNode.InnerText = "User not found.") Then
                    errorHandler.BuildLogString("ParkMagic API, no data found for '" + plateNumberOrBarcode + "'")
                    parkMagicData.response_code = NO_PAYMENT
                Else
                    errorHandler.BuildLogString("ParkMagic API return erorr, " + responseNode.InnerText)
                    errorHandler.ProcessError("ParkMagic", Nothing, responseNode.InnerText)
                    parkMagicData.response_code = ERROR_RESPONSE
                    parkMagicData.response_message = responseNode.InnerText
                End If
            Else
                errorHandler.BuildLogString("ParkMagic API returned data for '" + plateNumberOrBarcode + "'")
                parkMagicData.response_code = PAYMENT_FOUND
                ' Parses the same text again; any failure in that parse also lands in the Catch
                ' below.
                parkMagicData.responseList = ParseResponseXML(xmlResponse)
            End If
        Catch ex As Exception
            errorHandler.BuildLogString("Error invoking the ParkMagic API: " + ex.ToString())
            errorHandler.ProcessError("ParkMagic", ex, Nothing)
            parkMagicData.response_code = ERROR_RESPONSE
            parkMagicData.response_message = ex.Message
        End Try

        Return parkMagicData
    End Function

    ''' <summary>
    ''' Converts each ParkedUserDetails entry into a list of SQL parameters for plate, expiry time,
    ''' zone and tariff. Returns an empty list when the text is Nothing or success is not exactly
    ''' true.
    ''' </summary>
    Private Function ParseResponseXML(xmlResponse As String) As List(Of List(Of SqlParameter))
        Dim responseList As List(Of List(Of SqlParameter)) = New List(Of List(Of SqlParameter))()

        If (xmlResponse IsNot Nothing) Then
            Dim xmlDoc As New XmlDocument()
            xmlDoc.XmlResolver = Nothing
            Dim nsmgr As XmlNamespaceManager = New XmlNamespaceManager(xmlDoc.NameTable)

            xmlDoc.LoadXml(xmlResponse)

            nsmgr.AddNamespace("root", "http://schemas.datacontract.org/2004/07/UCI.Models.ViewModels.Parking")
            nsmgr.AddNamespace("d2p1", "http://schemas.datacontract.org/2004/07/UCI.Models.DataModels")
            nsmgr.AddNamespace("d2p2", "http://schemas.datacontract.org/2004/07/UCI.Models.Parking")

            Dim successNode As XmlNode = xmlDoc.DocumentElement.SelectSingleNode("//root:ParkedUsers/root:status/d2p1:success", nsmgr)

            If (successNode.InnerText = "true") Then
                Dim nodeList As XmlNodeList = xmlDoc.SelectNodes("//root:ParkedUsers/root:parked/d2p2:ParkedUserDetails", nsmgr)

                For Each node As XmlNode In nodeList
                    Dim parameters As List(Of SqlParameter) = New List(Of SqlParameter)()
                    ' The indexer matches the child's qualified name as written, so this depends
                    ' on the response using the d2p1 prefix for these elements.
                    parameters.Add(AddSqlParameter("@nvPlateNumber", SqlDbType.NVarChar, node("d2p1:userReference").InnerText))

                    ' The expiry must be day-first with a 24-hour clock and seconds; any other
                    ' layout throws FormatException.
                    Dim nvExpiryTime As DateTime = DateTime.ParseExact(node("d2p1:expiryTime").InnerText, "dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture)
                    parameters.Add(AddSqlParameter("@nvExpiryTime", SqlDbType.DateTime, nvExpiryTime))

                    parameters.Add(AddSqlParameter("@nvZoneName", SqlDbType.NVarChar, node("d2p1:zoneName").InnerText))

                    ' The tariff is not read from the response; every row gets N.
                    parameters.Add(AddSqlParameter("@nvTariff", SqlDbType.NVarChar, "N"))
                    responseList.Add(parameters)
                Next
            End If
        End If

        Return responseList
    End Function

    ''' <summary>
    ''' Copies the settings into application state and builds one shared HttpClient. The credentials
    ''' must be stored before CreateClient runs, because it reads them back from application state.
    ''' </summary>
    Public Shared Sub ReadConfig(application As HttpApplicationState, configReader As AppSettingsReader)
        Dim parkMagicUrl As String = CType(configReader.GetValue("parkMagicUrl", GetType(String)), String)

        application("parkMagicUrl") = parkMagicUrl
        application("parkMagicUsername") = CType(configReader.GetValue("parkMagicUsername", GetType(String)), String)
        application("parkMagicPassword") = CType(configReader.GetValue("parkMagicPassword", GetType(String)), String)
        application("doBarcodeCheck") = CType(configReader.GetValue("doBarcodeCheck", GetType(Boolean)), Boolean)
        application("parkMagicClient") = CreateClient(parkMagicUrl, application)
    End Sub

#Region "Helper Methods"
    ''' <summary>
    ''' Sets Basic authentication from user:password encoded as ASCII then Base64; for example, ab
    ''' and cd become ab:cd and then YWI6Y2Q=. Also asks for XML responses.
    ''' </summary>
    Private Shared Function CreateClient(url As String, application As HttpApplicationState) As HttpClient
        Dim parkMagicClient As HttpClient = New HttpClient()

        parkMagicClient.BaseAddress = New Uri(url)

        Dim username As String = CType(application("parkMagicUsername"), String)
        Dim password As String = CType(application("parkMagicPassword"), String)

        Dim username_password As String = String.Format("{0}:{1}", username, password)
        Dim base64Value = System.Convert.ToBase64String(Encoding.ASCII.GetBytes(username_password))
        parkMagicClient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Basic", base64Value)

        parkMagicClient.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/xml"))
        Return parkMagicClient
    End Function

#End Region


End Class
