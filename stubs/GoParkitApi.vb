' Routes JSON calls by path: login, checked against data.xml's GoParkit account, stores a new
' session GUID with its start time; ticket search needs a stored session younger than
' sessionSeconds and lists the registration's GoParkit payments as items; other paths get 404.
Imports System.Collections.Concurrent
Imports System.Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Stand-in for the GoParkit API (JSON): GetLogin gives a session to the account in data.xml, and
''' SearchParkingTicket gives a session younger than the account's sessionSeconds the GoParkit
''' tickets of a registration number.
''' </summary>
Module GoParkitApi
    Private ReadOnly Sessions As New ConcurrentDictionary(Of String, DateTime)

    Public Sub Handle(ByVal context As HttpListenerContext, ByVal body As String)
        Dim request As JObject = JObject.Parse(body)
        Select Case context.Request.Url.AbsolutePath
            Case "/api/json/reply/GetLogin"
                Dim account As XElement = Program.Account("GoParkit")
                If request.Value(Of String)("emailAddress") <> account.@user OrElse request.Value(Of String)("password") <> account.@password Then
                    Answer(context, 401, New JObject(New JProperty("status", "Invalid login")))
                    Return
                End If
                Dim session As String = Guid.NewGuid().ToString()
                Sessions(session) = DateTime.Now
                Console.WriteLine("GoParkit login: new session")
                Answer(context, 200, New JObject(New JProperty("sessionGuid", session), New JProperty("status", "OK")))

            Case "/api/json/reply/SearchParkingTicket"
                Dim started As DateTime
                If Not Sessions.TryGetValue(If(request.Value(Of String)("sessionGuid"), ""), started) OrElse
                    DateTime.Now > started.AddSeconds(CDbl(Program.Account("GoParkit").@sessionSeconds)) Then
                    Answer(context, 401, New JObject(New JProperty("status", "Session not valid")))
                    Return
                End If
                Dim registration As String = request.Value(Of String)("registrationNumber")
                Dim items As New JArray(Payments("GoParkit", registration).Select(Function(p) New JObject(
                    New JProperty("utcStart", At(p, "startMinutes").ToUniversalTime()),
                    New JProperty("duration", CInt(p.@endMinutes) - CInt(p.@startMinutes)),
                    New JProperty("zone", p.@zone),
                    New JProperty("ticketType", "Standard"),
                    New JProperty("car", New JObject(New JProperty("registrationNumber", registration))))))
                Answer(context, 200, New JObject(New JProperty("items", items), New JProperty("status", "OK")))

            Case Else
                Answer(context, 404, New JObject(New JProperty("status", "Unknown operation")))
        End Select
    End Sub

    Private Sub Answer(ByVal context As HttpListenerContext, ByVal status As Integer, ByVal json As JObject)
        Reply(context, status, "application/json", json.ToString(Formatting.None))
    End Sub
End Module
