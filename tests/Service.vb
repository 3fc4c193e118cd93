Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports System.Text.RegularExpressions

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The service that start.sh runs on 127.0.0.1:8080, called as a handheld calls it.
''' </summary>
Public Module Service
    Public Const Url As String = "http://127.0.0.1:8080/"
    Public Const Unreachable As String = "http://127.0.0.1:9/gTicketWebService/stopped.asmx"
    Public ReadOnly Client As New HttpClient With {.Timeout = TimeSpan.FromSeconds(100)}

    Public Function Root() As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(dir, "start.sh"))
            dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return dir
    End Function

    Public ReadOnly Property LogFile As String
        Get
            Return Path.Combine(Root(), "logs", "CheckVehicleStatus.log")
        End Get
    End Property

    Public Function GetText(ByVal relativeUrl As String) As String
        Return Client.GetStringAsync(Url & relativeUrl).Result
    End Function

    ''' <summary>
    ''' Posts a SOAP 1.1 call and returns the answer, a result or a fault.
    ''' </summary>
    Public Function SoapCall(ByVal service As String, ByVal ns As String, ByVal operation As String, ByVal parameters As String) As XDocument
        Dim envelope As String = "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" &
            "<" & operation & " xmlns=""" & ns & """>" & parameters & "</" & operation & "></soap:Body></soap:Envelope>"
        Dim content As New StringContent(envelope, Encoding.UTF8, "text/xml")
        content.Headers.Add("SOAPAction", """" & ns & operation & """")
        Return XDocument.Parse(Client.PostAsync(Url & service, content).Result.Content.ReadAsStringAsync().Result)
    End Function

    Public Function CheckVehicle(ByVal plate As String, Optional ByVal attendant As Integer = 7, Optional ByVal location As Integer = 10, Optional ByVal locale As String = "en", Optional ByVal barcode As String = "") As XDocument
        Return SoapCall("CheckVehicleStatus.asmx", "http://vehiclecheck.example/", "CheckVehicleStatus",
            "<CheckVehicleStatusRequest><plateNumber>" & plate & "</plateNumber><plateCountryID>1</plateCountryID><plateCategoryID>1</plateCategoryID>" &
            "<contraventionCode>30</contraventionCode><locationID>" & location & "</locationID><attendantID>" & attendant & "</attendantID>" &
            "<locale>" & locale & "</locale><organisationID>1</organisationID><parkingBarcode>" & barcode & "</parkingBarcode></CheckVehicleStatusRequest>")
    End Function

    ''' <summary>
    ''' The text of the first element of that name, or Nothing.
    ''' </summary>
    Public Function Field(ByVal answer As XDocument, ByVal name As String) As String
        Return answer.Descendants().Where(Function(e) e.Name.LocalName = name).Select(Function(e) e.Value).FirstOrDefault()
    End Function

    ''' <summary>
    ''' Rewrites src/Web.config (with one appSetting changed when a key is given), which restarts
    ''' the application, and waits until it answers again. Returns the setting's old value.
    ''' </summary>
    Public Function Restart(Optional ByVal key As String = Nothing, Optional ByVal value As String = Nothing) As String
        Dim config As String = Path.Combine(Root(), "src", "Web.config")
        Dim text As String = File.ReadAllText(config)
        Dim old As String = Nothing
        If key IsNot Nothing Then
            Dim pattern As String = "(key=""" & Regex.Escape(key) & """ value="")([^""]*)"
            old = Regex.Match(text, pattern).Groups(2).Value
            text = Regex.Replace(text, pattern, "${1}" & value)
        End If
        File.WriteAllText(config, text)
        Threading.Thread.Sleep(2000)
        GetText("TestWS.asmx?wsdl")
        Return old
    End Function

    ''' <summary>
    ''' Runs the check with one setting changed, and restores it afterwards.
    ''' </summary>
    Public Sub WithSetting(ByVal key As String, ByVal value As String, ByVal check As Action)
        Dim old As String = Restart(key, value)
        Try
            check()
        Finally
            Restart(key, old)
        End Try
    End Sub
End Module
