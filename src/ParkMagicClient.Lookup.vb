' Checks a remote XML parking service by registration and, when enabled, by barcode.
' InvokeParkSystem first calls InvokeParkMagic with the registration. It calls again with the
' barcode only when that pass found no payment, doBarcodeCheck is set and a barcode is present.
' InvokeParkMagic stores the request on the instance, posts the XML built by EncodeRequest through
' the shared client, and hands the body to ProcessResponse.
Imports System.Net.Http
Imports System.Text
Imports System.Xml
Imports DecisionLibrary
Imports Newtonsoft.Json

Partial Public Class ParkMagicClient
    Inherits ParkingSystemClient
    Public Overrides Async Function InvokeParkSystem(ByVal RegNumber As String, originalRequest As ParkingCheckRequest) As Task(Of ParkingPaymentResponse)

        Dim firstPass = Await InvokeParkMagic(originalRequest.RegNumber, originalRequest)

        ' The barcode pass's result replaces the first one outright, so a barcode error is
        ' returned even though the plate pass cleanly found nothing.
        If firstPass.response_code = NO_PAYMENT And doBarcodeCheck Then
            If Not originalRequest.Barcode Is Nothing Then
                firstPass = Await InvokeParkMagic(originalRequest.Barcode, originalRequest)
            End If
        End If

        Return firstPass

    End Function

    ''' <summary>
    ''' The function gets a ParkMagic response from the Barcode or Numberplate and process it
    ''' </summary>
    ''' <param name="vehicleReference">Can be Numberplate or Barcode</param>
    ''' <param name="parkingRequest">The decision parameters</param>
    ''' <returns>Returns the ParkingPaymentResponse class</returns>
    Private Async Function InvokeParkMagic(ByVal vehicleReference As String, ByVal parkingRequest As ParkingCheckRequest) As Task(Of ParkingPaymentResponse)
        Me.parkingCheckRequest = parkingRequest

        Dim client As HttpClient = Me.application("parkMagicClient")
        Dim responseObject As New ParkingPaymentResponse

        Try

            Dim requestDoc = EncodeRequest(vehicleReference, parkingRequest)
            Dim httpContent = New StringContent(requestDoc.DocumentElement.OuterXml, Encoding.UTF8, "application/xml")

            ' The empty relative URI posts to the shared client's base address.
            Dim response = Await client.PostAsync("", httpContent)

            If response.IsSuccessStatusCode = True Then
                Dim responseContent = Await response.Content.ReadAsStringAsync
                responseObject = ProcessResponse(responseContent)

            Else

                errorHandler.BuildLogString("Error invoking the ParkMagic API: Status " & response.StatusCode.ToString)
                errorHandler.ProcessError("ParkMagic", Nothing, Nothing)
                responseObject.response_code = ERROR_RESPONSE
                responseObject.response_message = response.ReasonPhrase

            End If

        Catch ex As Exception

            errorHandler.BuildLogString("Error invoking the ParkMagic API: " & ex.ToString)
            ' Unlike the status-failure path above, this path passes the exception itself to
            ' ProcessError and logs its full text, stack trace included.
            errorHandler.ProcessError("ParkMagic", ex, Nothing)
            responseObject.response_code = ERROR_RESPONSE
            responseObject.response_message = ex.Message

        End Try

        Return responseObject

    End Function

End Class
