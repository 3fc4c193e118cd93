' Checks a vehicle's parking status for the parking-system base client by searching tickets by
' registration number. ReadConfig copies the GoParkit URL, user name and password from app
' settings into shared application state and stores an HttpClient built from that URL, so it must
' run before anything reads those entries. MapResponse turns returned ticket items into one SQL
' parameter list per item.
Imports System.Configuration
Imports System.Web
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Net.Http.Headers
Imports Newtonsoft.Json

Partial Public Class GoParkitClient
    Inherits ParkingSystemClient

    Public Sub New(ByVal application As System.Web.HttpApplicationState, ByVal errorHandler As IErrorHandler)
        MyBase.New(application, errorHandler)
    End Sub

    Public Overrides Async Function CheckVehicleAsync(ByVal request As ParkingCheckRequest) As Task(Of ParkingPaymentResponse)
        Return Await SearchParkingTicket(request.RegNumber)
    End Function

    Public Shared Sub ReadConfig(ByVal application As System.Web.HttpApplicationState, ByVal configReader As System.Configuration.AppSettingsReader)

        Dim goParkitUrl As String = CType(configReader.GetValue("GoParkitUrl", GetType(String)), String)
        application("GoParkitUrl") = goParkitUrl
        application("GoParkitUserName") = CType(configReader.GetValue("GoParkitUserName", GetType(String)), String)
        application("GoParkitPassword") = CType(configReader.GetValue("GoParkitPassword", GetType(String)), String)

        ' A missing or malformed URL setting makes CreateClient throw here, after the other three
        ' entries have already been written.
        application("GoParkitClient") = CreateClient(goParkitUrl)
    End Sub


    Protected Function MapResponse(ByVal items As List(Of Item)) As List(Of List(Of SqlClient.SqlParameter))
        Dim ticketDataList As New List(Of List(Of SqlClient.SqlParameter))
        For Each item As Item In items
            Dim parameterList As New List(Of SqlClient.SqlParameter)
            parameterList.Add(AddSqlParameter("@nvPlateNumber", SqlDbType.NVarChar, item.car.registrationNumber))
            ' Expiry is start plus duration in minutes, e.g. start 10:00 UTC with duration 90
            ' gives 11:30 UTC, then converted to local time.
            Dim expiryTime As DateTime = DateAdd(DateInterval.Minute, item.duration, item.utcStart)
            expiryTime = expiryTime.ToLocalTime()
            parameterList.Add(AddSqlParameter("@nvExpiryTime", SqlDbType.DateTime, expiryTime))
            ' Start time is also converted to local time, so it is on the same clock as the
            ' expiry.
            parameterList.Add(AddSqlParameter("@nvStartTime", SqlDbType.DateTime, item.utcStart.ToLocalTime))


            parameterList.Add(AddSqlParameter("@nvZoneName", SqlDbType.NVarChar, item.zone))
            parameterList.Add(AddSqlParameter("@nvTariff", SqlDbType.NVarChar, item.ticketType))

            ticketDataList.Add(parameterList)
        Next
        Return ticketDataList
    End Function

    Private Shared Function CreateClient(ByVal url As String) As HttpClient
        Dim client As New HttpClient()
        client.BaseAddress = New Uri(url)
        ' JSON is requested by default on every call made through this client.
        client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))

        Return client
    End Function

End Class
