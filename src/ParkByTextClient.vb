' Loads the pay-by-text URL, user name and password from the app settings into application state,
' then builds one HttpClient for that URL and stores it under "PayByTextClient". ReadConfig must
' run before any code reads those application entries.
Imports System.Configuration
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Web
Imports Newtonsoft.Json

Partial Public Class ParkByTextClient
    Inherits ParkingSystemClient

    Public Sub New(application As HttpApplicationState, errorHandler As IErrorHandler)
        MyBase.New(application, errorHandler)
    End Sub

    Public Shared Sub ReadConfig(application As HttpApplicationState, configReader As AppSettingsReader)
        Dim url As String = CStr(configReader.GetValue("PayByTextUrl", GetType(String)))
        application("PayByTextUrl") = url
        application("PayByTextUserName") = CStr(configReader.GetValue("PayByTextUserName", GetType(String)))
        application("PayByTextPassWord") = CStr(configReader.GetValue("PayByTextPassWord", GetType(String)))

        application("PayByTextClient") = CreateClient(url)
    End Sub

    Public Shared Function CreateClient(url As String) As HttpClient
        ' ServicePointManager settings are process-wide, so these apply to every outgoing
        ' connection in the application, not only this client.
        ServicePointManager.Expect100Continue = True
        ServicePointManager.DefaultConnectionLimit = 9999
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12


        Dim client As New HttpClient
        ' New Uri throws if the URL is missing or not absolute, so the client entry is never
        ' stored.
        client.BaseAddress = New Uri(url)

        client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
        Return client
    End Function

End Class
