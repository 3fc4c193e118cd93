Partial Public Class ParkingSystemClient

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Default for providers that do not override: always NO_PAYMENT with an empty list and no
    ''' network call.
    ''' </summary>
    Public Overridable Async Function InvokeParkSystem(ByVal RegNumber As String, originalRequest As ParkingCheckRequest) As Task(Of ParkingPaymentResponse)

        ' This is a dummy implementation that the services will override if they need to.

        Dim responseObject As New ParkingPaymentResponse

        responseObject.response_code = NO_PAYMENT
        responseObject.responseList = New List(Of List(Of SqlClient.SqlParameter))

        Return responseObject

    End Function


End Class
