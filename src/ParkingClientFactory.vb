Imports System.Configuration
Imports System.Net.Http
Imports System.Web

''' <summary>
''' Maps the configured client type string to the matching parking client, its configuration reader
''' and its cleanup.
''' </summary>
Public Class ParkingClientFactory
    ''' <summary>
    ''' Creates a new client on each call. The string must match exactly. NONE is accepted by
    ''' ReadParkingClientConfig, but here it throws like any other unknown name.
    ''' </summary>
    Public Shared Function GetParkingClient(clientType As String, application As HttpApplicationState, errorHandler As IErrorHandler) As ParkingSystemClient
        Dim parkingClient As ParkingSystemClient = Nothing

        Select Case clientType
            Case "PARK_MAGIC"
                parkingClient = New ParkMagicClient(application, errorHandler)
            Case "PAY_ZONE"
                parkingClient = New PayZoneClient(application, errorHandler)
            Case "PARKBYTEXT"
                parkingClient = New ParkByTextClient(application, errorHandler)
            Case "GOPARKIT"
                parkingClient = New GoParkitClient(application, errorHandler)
            Case Else
                Throw New Exception("Invalid Parking Client name found in Web.config file.")
        End Select

        Return parkingClient
    End Function

    ''' <summary>
    ''' Must run before GetParkingClient, because clients such as ParkMagicClient read values that
    ''' their ReadConfig stores in application state.
    ''' </summary>
    Public Shared Sub ReadParkingClientConfig(clientType As String, application As HttpApplicationState, configReader As AppSettingsReader)
        Select Case clientType
            Case "NONE"
                ' The base ReadConfig is empty, so NONE loads no settings.
                ParkingSystemClient.ReadConfig(application, configReader)
            Case "PARK_MAGIC"
                ParkMagicClient.ReadConfig(application, configReader)
            Case "PAY_ZONE"
                PayZoneClient.ReadConfig(application, configReader)
            Case "PARKBYTEXT"
                ParkByTextClient.ReadConfig(application, configReader)
            Case "GOPARKIT"
                GoParkitClient.ReadConfig(application, configReader)
            Case Else
                Throw New Exception("Invalid Parking Client name found in Web.config file.")
        End Select
    End Sub

    ''' <summary>
    ''' Disposes the shared HttpClient kept in application state for the types that have one;
    ''' PAY_ZONE, NONE and unknown names do nothing.
    ''' </summary>
    Public Shared Sub DisposeOfConnection(clientType As String, application As HttpApplicationState)
        Select Case clientType
            Case "PARK_MAGIC"
                ' Same key that ParkMagicClient.ReadConfig writes; clients still using it
                ' afterwards would fail with ObjectDisposedException.
                Dim parkMagicClient = CType(application("parkMagicClient"), HttpClient)
                parkMagicClient.Dispose()
            Case "PARKBYTEXT"
                Dim client As HttpClient = CType(application("PayByTextClient"), HttpClient)
                client.Dispose()
            Case "GOPARKIT"
                Dim client As HttpClient = CType(application("GoParkitClient"), HttpClient)
                client.Dispose()
            Case Else

        End Select
    End Sub
End Class
