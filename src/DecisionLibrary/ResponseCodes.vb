Namespace DecisionLibrary
    ''' <summary>
    ''' ParkingPaymentResponse.response_code values, as VehicleCheck reads them.
    ''' </summary>
    Public Module ResponseCodes
        Public Const PAYMENT_FOUND As Integer = 0
        Public Const NO_PAYMENT As Integer = 1
        Public Const ERROR_RESPONSE As Integer = 2
    End Module
End Namespace
