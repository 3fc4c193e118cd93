Imports System.Configuration
Imports System.Threading.Tasks
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.SqlClient

Partial Public Class ParkingSystemClient
    ''' <summary>
    ''' Application state and error handler shared with every subclass through the constructor.
    ''' </summary>
    Protected application As HttpApplicationState
    Protected errorHandler As IErrorHandler

    Public Sub New(application As HttpApplicationState, errorHandler As IErrorHandler)
        Me.application = application
        Me.errorHandler = errorHandler
    End Sub

    ''' <summary>
    ''' The default lookup queries by registration number only, via InvokeParkSystem;
    ''' ParkMagicClient overrides it to add a barcode retry.
    ''' </summary>
    Public Overridable Async Function CheckVehicleAsync(request As ParkingCheckRequest) As Task(Of ParkingPaymentResponse)
        Return Await InvokeParkSystem(request.RegNumber, request)
    End Function

    ''' <summary>
    ''' Begin half of a Begin/End pair for callers using the older asynchronous pattern; the
    ''' IAsyncResult it returns is passed back to EndCheckVehicle.
    ''' </summary>
    Public Overridable Function BeginCheckVehicle(request As ParkingCheckRequest, ac As AsyncCallback, state As Object) As IAsyncResult
        Return CheckVehicleAsync(request).AsApm(ac, state)
    End Function

    Public Overridable Function EndCheckVehicle(ar As IAsyncResult) As ParkingPaymentResponse
        ' The cast requires ar to be a Task(Of ParkingPaymentResponse). Result blocks until the
        ' task completes and wraps any failure in AggregateException.
        Return CType(ar, Task(Of ParkingPaymentResponse)).Result
    End Function

    Protected Function AddSqlParameter(name As String, dbType As SqlDbType, value As Object) As SqlParameter
        Dim parameter As New SqlParameter(name, dbType)
        parameter.Value = value

        Return parameter
    End Function

    Public Shared Sub ReadConfig(application As HttpApplicationState, configReader As AppSettingsReader)

    End Sub

    ''' <summary>
    ''' Converts seconds since the Unix epoch, taken as UTC, to server local time; 86400 gives one
    ''' day after the epoch, shifted by the local offset.
    ''' </summary>
    Public Shared Function UnixTimeStampToDateTime(unixTimestamp As Long) As DateTime
        Dim dtDateTime As DateTime
        dtDateTime = New DateTime(1970, 1, 1, 0, 0, 0, 0, DateTimeKind.Utc)
        dtDateTime = dtDateTime.AddSeconds(unixTimestamp)
        dtDateTime = dtDateTime.ToLocalTime()

        Return dtDateTime
    End Function
End Class
