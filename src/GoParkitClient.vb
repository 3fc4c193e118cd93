Imports System.Configuration
Imports System.Web
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Net.Http.Headers
Imports Newtonsoft.Json

Public Class GoParkitClient
    Inherits ParkingSystemClient

    Public Sub New(ByVal application As System.Web.HttpApplicationState, ByVal errorHandler As IErrorHandler)
        MyBase.New(application, errorHandler)
    End Sub

    Public Overrides Async Function CheckVehicleAsync(ByVal request As ParkingCheckRequest) As Task(Of ParkingPaymentResponse)
        Return Await SearchParkingTicket(request.RegistrationNumber)
    End Function

    Public Shared Sub ReadConfig(ByVal application As System.Web.HttpApplicationState, ByVal configReader As System.Configuration.AppSettingsReader)

        Dim goParkitUrl As String = CType(configReader.GetValue("GoParkitUrl", GetType(String)), String)
        application("GoParkitUrl") = goParkitUrl
        application("GoParkitUserName") = CType(configReader.GetValue("GoParkitUserName", GetType(String)), String)
        application("GoParkitPassword") = CType(configReader.GetValue("GoParkitPassword", GetType(String)), String)

        ' One HttpClient is kept in application state and shared by every check, so ReadConfig
        ' must run before SearchParkingTicket reads it.
        application("GoParkitClient") = CreateClient(goParkitUrl)
    End Sub


    Protected Function MapResponse(ByVal items As List(Of Item)) As List(Of List(Of SqlClient.SqlParameter))
        Dim ticketDataList As New List(Of List(Of SqlClient.SqlParameter))
        ' Each paid session becomes its own list of five parameters, so several sessions for one
        ' plate give several rows.
        For Each item As Item In items
            Dim parameterList As New List(Of SqlClient.SqlParameter)
            parameterList.Add(AddSqlParameter("@nvPlateNumber", SqlDbType.NVarChar, item.car.registrationNumber))
            ' Expiry is start plus duration in minutes: a 10:00 start with 90 gives 11:30. Both
            ' times are converted to local time before binding.
            Dim issueDateTime As DateTime = DateAdd(DateInterval.Minute, item.duration, item.utcStart)
            issueDateTime = issueDateTime.ToLocalTime()
            parameterList.Add(AddSqlParameter("@nvExpiryTime", SqlDbType.DateTime, issueDateTime))
            parameterList.Add(AddSqlParameter("@nvStartTime", SqlDbType.DateTime, item.utcStart.ToLocalTime))


            Dim zoneName As String = item.zone
            parameterList.Add(AddSqlParameter("@nvZoneName", SqlDbType.NVarChar, zoneName))

            Dim VProduct As String = item.ticketType
            parameterList.Add(AddSqlParameter("@nvTariff", SqlDbType.NVarChar, VProduct))

            ticketDataList.Add(parameterList)
        Next
        Return ticketDataList
    End Function

    Private Async Function SearchParkingTicket(ByVal registrationNumber As String) As Task(Of ParkingPaymentResponse)
        Dim loginRequest As GetLoginRequest = New GetLoginRequest()
        loginRequest.username = My.Settings.GoParkitTokenUsername
        loginRequest.password = My.Settings.GoParkitTokenPassword

        ' A new login runs on every vehicle check, and the token is used only for the status call
        ' below.
        Dim loginToken As String = Await Authenticate(_application("GoParkitClient"), loginRequest)

        'check if vehicle has parking ticket
        Dim checkVehicleRequest As GetStatusRequest = New GetStatusRequest()
        checkVehicleRequest.car.registrationNumber = registrationNumber

        Dim parkCheckResponse As ParkCheckResponse = Await CheckVehicleAsync(_application("GoParkitClient"), loginToken, checkVehicleRequest)

        Dim response As ParkingPaymentResponse = New ParkingPaymentResponse()
        response.RegistrationNumber = registrationNumber

        response.IsParked = False
        ' Only one or more returned sessions count as paid. A null response, null data or an empty
        ' list all give IsParked False.
        If parkCheckResponse Is Nothing = False AndAlso parkCheckResponse.data Is Nothing = False AndAlso parkCheckResponse.data.Count >= 1 Then
            response.Message = "Parking check succcessful"
            response.IsParked = True
            response.TicketDataList = MapResponse(parkCheckResponse.data)
        Else
            response.IsParked = False
            response.Message = "Customer did not pay for parking"
        End If

        Return response
    End Function

    Private Shared Async Function Authenticate(ByVal client As HttpClient, ByVal request As GetLoginRequest) As Task(Of String)
        'login to parkit
        Dim response As HttpResponseMessage = Await client.PostAsync("mikayacloud/rest/security/login", request, New System.Net.Http.Formatting.JsonMediaTypeFormatter)

        If response.IsSuccessStatusCode = True Then
            Dim getLoginResponse As GetLoginResponse = Await response.Content.ReadAsAsync(Of GetLoginResponse)
            Return getLoginResponse.token
        Else
            ' A failed login throws with the provider's failure body as the message, so no status
            ' check is made.
            Dim loginFailureResponse As GetLoginFailureResponse = Await response.Content.ReadAsAsync(Of GetLoginFailureResponse)
            Throw New Exception(JsonConvert.SerializeObject(loginFailureResponse))
        End If
    End Function

    Private Shared Function CreateClient(ByVal url As String) As HttpClient
        Dim client As New HttpClient()
        ' Relative request paths resolve against this address, so a GoParkitUrl with a path must
        ' end in "/" or its last segment is dropped.
        client.BaseAddress = New Uri(url)
        client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))

        Return client
    End Function

End Class
