' Checks for a text-payment parking record by sending credentials, registration and location code
' as query values on a GET through a shared HttpClient. The reply body is not plain JSON. A
' success reply is the prefix "responseCode=0, responseText=" followed by a JSON array, which is
' stripped off and deserialized. Any other reply is rewritten into a JSON object so its code and
' text can be read and mapped to NO_PAYMENT or ERROR_RESPONSE. Only the first parking record
' becomes SQL parameters. QueryValue escapes each query value.
Imports DecisionLibrary
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Data.SqlClient
Imports System.Net.Http
Imports System.Net.Http.Headers

Partial Public Class ParkByTextClient
    Inherits ParkingSystemClient
    Public Overrides Async Function InvokeParkSystem(ByVal RegNumber As String, originalRequest As ParkingCheckRequest) As Task(Of ParkingPaymentResponse)
        Dim responseObject As New ParkingPaymentResponse

        Dim responseText As String

        Dim client As HttpClient = Me.application("PayByTextClient")
        ' The HttpClient comes from application state and is shared, so Accept is cleared before
        ' adding to stop values piling up across calls. GetAsync copies the default headers
        ' before it returns, so the lock covers every request's change and read of them.
        Dim sending As Task(Of HttpResponseMessage)
        SyncLock client
            client.DefaultRequestHeaders.Accept.Clear()
            client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))

            sending = client.GetAsync("?username=" + QueryValue(Me.application("PayByTextUserName")) + "&password=" + QueryValue(Me.application("PayByTextPassWord")) + "&vehicleReg=" + QueryValue(originalRequest.RegNumber) + "&locationCode=" + QueryValue(originalRequest.LocationId.ToString()))
        End SyncLock
        ' Awaiting outside the lock lets other requests set headers and send while this reply is
        ' pending.
        Dim response As HttpResponseMessage = Await sending

        Try

            If response.IsSuccessStatusCode = True Then

                responseText = response.Content.ReadAsStringAsync.Result

                ' Success is decided by a substring match on the body, not by parsing, so any text
                ' containing "responseCode=0" takes this branch.
                If responseText.Contains("responseCode=0") Then

                    responseText = responseText.Replace("responseCode=0, responseText=", "")

                    ' An empty array makes parkings.First throw. The Catch below then reports it
                    ' as ERROR_RESPONSE.
                    Dim parkings = JsonConvert.DeserializeObject(Of List(Of PayByTextResponse))(responseText)

                    responseObject.response_code = PAYMENT_FOUND
                    responseObject.responseList = New List(Of List(Of SqlParameter))

                    Dim singleParking As New List(Of SqlParameter)

                    singleParking.Add(Me.AddSqlParameter("@nvPlateNumber", SqlDbType.NVarChar, parkings.First.carReg))

                    singleParking.Add(Me.AddSqlParameter("@nvExpiryTime", SqlDbType.DateTime, parkings.First.toDateTime))
                    singleParking.Add(Me.AddSqlParameter("@nvStartTime", SqlDbType.DateTime, parkings.First.fromDateTime))
                    singleParking.Add(Me.AddSqlParameter("@nvZoneName", SqlDbType.NVarChar, parkings.First.locationCode))
                    ' The tariff is always sent as "N"; the reply supplies no tariff.
                    singleParking.Add(Me.AddSqlParameter("@nvTariff", SqlDbType.NVarChar, "N"))

                    responseObject.responseList.Add(singleParking)

                    errorHandler.BuildLogString("PayByText API returned data for '" & parkings.First.carReg & "'")

                Else

                    ' For example, "responseCode=1301, responseText=No payment" becomes
                    ' "responseCode":1301, "responseText":"No payment. The next line wraps it as
                    ' {"responseCode":1301, "responseText":"No payment"}. Text that contains a
                    ' double quote makes the parse fail and is caught below.
                    responseText = responseText.Replace("responseCode=", """responseCode"":").Replace("responseText=", """responseText"":""")
                    responseText = "{" & responseText & """}"

                    Dim combined As JObject = JObject.Parse(responseText)
                    Dim properties = combined.Children.ToList()
                    Dim p As JProperty
                    Dim responseCodeValue As Integer
                    Dim responseTextValue As String

                    For Each p In properties

                        Select Case p.Name
                            Case "responseCode"
                                ' The JToken is converted implicitly to Integer. If the property
                                ' is absent, the value stays 0.
                                responseCodeValue = p.Value
                            Case "responseText"
                                responseTextValue = p.Value
                        End Select

                    Next

                    ' Codes 1301 and 1101 both mean no payment and differ only in message. Any
                    ' other code, including 0 when none was found, is an error.
                    Select Case responseCodeValue

                        Case 1301

                            errorHandler.BuildLogString("PayByText API: No payment found.")
                            responseObject.response_code = NO_PAYMENT
                            responseObject.response_message = "Vehicle not found"

                        Case 1101

                            errorHandler.BuildLogString("PayByText API: Vehicle not found in this location.")
                            responseObject.response_code = NO_PAYMENT
                            responseObject.response_message = "Vehicle not found in this location"

                        Case Else

                            ' The status logged here is the successful HTTP status, because the
                            ' failure is carried in the body.
                            errorHandler.BuildLogString("Error invoking the PayByText API: Status " & response.StatusCode.ToString)
                            errorHandler.ProcessError("PayByText", Nothing, Nothing)
                            responseObject.response_code = ERROR_RESPONSE
                            responseObject.response_message = responseTextValue

                    End Select

                End If

            Else

                errorHandler.BuildLogString("Error invoking the PayByText API: Status " & response.StatusCode.ToString)
                errorHandler.ProcessError("PayByText", Nothing, Nothing)
                responseObject.response_code = ERROR_RESPONSE
                responseObject.response_message = response.ReasonPhrase

            End If


        Catch ex As Exception

            errorHandler.BuildLogString("Error invoking the PayByText API: " & ex.Message)
            errorHandler.ProcessError("PayByText", Nothing, Nothing)

            responseObject.response_code = ERROR_RESPONSE
            responseObject.response_message = ex.Message

        End Try

        Return responseObject

    End Function

    ''' <summary>
    ''' Nothing becomes an empty parameter value, and Uri.EscapeDataString percent-encodes
    ''' characters such as &amp; and = so they cannot break the query string.
    ''' </summary>
    Private Shared Function QueryValue(value As Object) As String
        Dim text As String = If(value Is Nothing, String.Empty, value.ToString())
        Return Uri.EscapeDataString(text)
    End Function

End Class
