' Looks up paid parking for a registration number through a remote JSON API that needs a session
' token. InvokeParkSystem passes the request's registration to SearchParkingTicket.
' SearchParkingTicket reads the shared HttpClient and cached token from application state, calls
' Authenticate only when no token is held, and writes the result back so other requests reuse it.
' The search reply becomes a ParkingPaymentResponse coded PAYMENT_FOUND, NO_PAYMENT or
' ERROR_RESPONSE. Failures are logged and reported rather than thrown.
Imports System.Data.SqlClient
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Net.Http.Headers
Imports Newtonsoft.Json
Imports DecisionLibrary

Partial Public Class GoParkitClient
    Inherits ParkingSystemClient
    Public Overrides Async Function InvokeParkSystem(ByVal RegNumber As String, originalRequest As ParkingCheckRequest) As Task(Of ParkingPaymentResponse)

        ' The RegNumber argument is ignored; the registration is always taken from
        ' originalRequest.
        Return Await SearchParkingTicket(originalRequest.RegNumber)

    End Function

    ''' <summary>
    ''' Returns the session GUID from the login reply, or an empty string when the status is not a
    ''' success. Exceptions from posting or parsing reach the caller, which turns them into an error
    ''' response.
    ''' </summary>
    Private Shared Async Function Authenticate(client As HttpClient, request As GetLoginRequest) As Task(Of String)

        Dim response = client.PostAsJsonAsync(Of GetLoginRequest)("/api/json/reply/GetLogin", request).Result

        If response.IsSuccessStatusCode = True Then
            Dim login = Await response.Content.ReadAsAsync(Of GetLoginResponse)()

            Return login.sessionGuid

        End If

        Return String.Empty

    End Function

    Private Async Function SearchParkingTicket(regNumber As String) As Task(Of ParkingPaymentResponse)
        Dim sessionGuid As String = Me.application("GoParkitSessionToken")

        Dim client As HttpClient = Me.application("GoParkitClient")
        Dim response = New ParkingPaymentResponse()
        ' The session token is cached in application state and shared by all requests. Login runs
        ' while no token is stored, or after a failed login stored an empty one.
        If (String.IsNullOrEmpty(sessionGuid)) Then
            ' we don't want to get the token each time
            Dim login = New GetLoginRequest With {.emailAddress = Me.application("GoParkitUserName"), .password = Me.application("GoParkitPassword")}

            ' A thrown login error ends the check at once with ERROR_RESPONSE. An empty token from
            ' a refused login is still cached and sent with the search.
            Try
                sessionGuid = Await Authenticate(client, login)
                ' cache the guid in app state
                Me.application("GoParkitSessionToken") = sessionGuid
            Catch ex As Exception
                response.response_code = ERROR_RESPONSE
                response.response_message = "Login failure: " + ex.Message
                Return response
            End Try
        End If

        ' Both filters are off, so the search covers one day of history and includes expired
        ' tickets.
        Dim request As SearchParkingTicketRequest = New SearchParkingTicketRequest With
            {
                 .basedOnExpiry = False,
                 .validTicketsOnly = False,
                 .numDaysHistory = 1,
                 .registrationNumber = regNumber,
                 .sessionGuid = sessionGuid
            }

        Dim searchTicket As SearchParkingTicketResponse = Nothing
        Try
            Dim searchResponse = Await client.PostAsJsonAsync(Of SearchParkingTicketRequest)("/api/json/reply/SearchParkingTicket", request)

            If searchResponse.IsSuccessStatusCode Then
                searchTicket = Await searchResponse.Content.ReadAsAsync(Of SearchParkingTicketResponse)()

                ' Any returned ticket counts as a payment, and each item is mapped into the
                ' response list. An empty list gives NO_PAYMENT with no list at all.
                If searchTicket.items.Count > 0 Then
                    response.response_code = PAYMENT_FOUND
                    response.responseList = MapResponse(searchTicket.items)
                Else
                    response.responseList = Nothing
                    response.response_code = NO_PAYMENT
                End If

            Else
                errorHandler.BuildLogString("Error invoking the GoParkit API: Status " & searchResponse.StatusCode.ToString)
                ' The token may have expired or been refused, so the next check logs in again.
                Me.application("GoParkitSessionToken") = Nothing
                errorHandler.ProcessError("GoParkit", Nothing, Nothing)
                response.response_code = ERROR_RESPONSE
                response.response_message = searchResponse.ReasonPhrase
            End If

        Catch ex As Exception
            ' Exceptions from the post or from reading the body land here; unlike a bad status,
            ' they leave the cached token in place.
            errorHandler.BuildLogString("Error invoking the GoParkit API: " & ex.Message)
            errorHandler.ProcessError("GoParkit", Nothing, Nothing)
            response.response_code = ERROR_RESPONSE
            response.response_message = ex.Message
        End Try

        Return response

    End Function

End Class
