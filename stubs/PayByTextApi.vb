' Builds a responseCode text reply: 1001 on bad credentials, 0 with JSON sessions for payments at
' locationCode, 1101 when paid elsewhere, else 1301.
Imports System.Collections.Specialized
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Stand-in for the PayByText API: a GET with username, password, vehicleReg and locationCode
''' answers "responseCode=N, responseText=..." from the PayByText payments of data.xml.
''' </summary>
Module PayByTextApi

    Public Function Answer(ByVal query As NameValueCollection) As String
        Dim account As XElement = Program.Account("PayByText")
        If query("username") <> account.@user OrElse query("password") <> account.@password Then
            Return "responseCode=1001, responseText=Invalid username or password"
        End If

        Dim paid As List(Of XElement) = Payments("PayByText", query("vehicleReg"))
        Dim here As List(Of XElement) = paid.Where(Function(p) p.@location = query("locationCode")).ToList()
        If here.Any() Then
            Dim sessions As New JArray(here.Select(Function(p, index) New JObject(
                New JProperty("id", index + 1),
                New JProperty("locationCode", p.@location),
                New JProperty("carReg", p.@reference),
                New JProperty("fromDateTime", At(p, "startMinutes")),
                New JProperty("toDateTime", At(p, "endMinutes")))))
            Return "responseCode=0, responseText=" & sessions.ToString(Formatting.None)
        ElseIf paid.Any() Then
            Return "responseCode=1101, responseText=Vehicle not found in this location"
        End If
        Return "responseCode=1301, responseText=No record found"
    End Function
End Module
