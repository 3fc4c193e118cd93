''' <summary>
''' Implemented by VehicleCheck, which hands itself to the parking clients so that their errors
''' and log lines reach the call's response and debug log.
''' </summary>
Public Interface IErrorHandler
    Sub ProcessError(ByVal serviceName As String, Optional ByVal exception As Exception = Nothing, Optional ByVal reason As String = Nothing)
    Sub BuildLogString(ByVal message As String)
    Sub BuildLogString(ByVal message As String, ByVal writeTimeStamp As Boolean)
End Interface
