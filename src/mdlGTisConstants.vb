Namespace mdlGTisConstants
    ''' <summary>
    ''' Response codes of the outside services, as VehicleCheck reads them: 0 found, 1 none, 2 error.
    ''' </summary>
    Public Enum ExternalServiceCodes
        Internal_Error = 2
    End Enum
End Namespace
