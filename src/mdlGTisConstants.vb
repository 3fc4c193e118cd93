Namespace mdlGTisConstants
    ''' <summary>
    ''' Response codes of the outside services, as VehicleCheck reads them (DecisionLibrary.ResponseCodes).
    ''' </summary>
    Public Enum ExternalServiceCodes
        Internal_Error = ERROR_RESPONSE
    End Enum
End Namespace
