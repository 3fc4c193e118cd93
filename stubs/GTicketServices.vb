''' <summary>
''' Stand-in for the gTicket web services HHgetPermitData, HHgetPvtData and HHQueryWS: SOAP 1.1,
''' document/literal, namespace http://gticket.welsanex.ie/, answered from the gticket part of
''' data.xml in the element names that the proxies in src/getPermitData, src/getPvtData and
''' src/HHQuery read.
''' </summary>
Module GTicketServices
    Private ReadOnly soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    Private ReadOnly gt As XNamespace = "http://gticket.welsanex.ie/"

    ''' <summary>
    ''' Answers one SOAP request; an error becomes a soap:Server fault, as an .asmx service gives it.
    ''' </summary>
    Public Sub Handle(ByVal context As Net.HttpListenerContext, ByVal body As String)
        Try
            Reply(context, 200, "text/xml; charset=utf-8", Answer(body))
        Catch ex As Exception
            Dim fault As New XElement(soap + "Fault", New XElement("faultcode", "soap:Server"), New XElement("faultstring", ex.Message))
            Reply(context, 500, "text/xml; charset=utf-8", Envelope(fault))
        End Try
    End Sub

    Private Function Envelope(ByVal content As XElement) As String
        Dim document As New XElement(soap + "Envelope", New XAttribute(XNamespace.Xmlns + "soap", soap.NamespaceName), New XElement(soap + "Body", content))
        Return document.ToString(SaveOptions.DisableFormatting)
    End Function

    Private Function Answer(ByVal body As String) As String
        Dim request As XElement = XDocument.Parse(body).Descendants(soap + "Body").Elements().First()
        Dim data As XElement = Program.Data.Element(gt + "gticket")
        Dim result As XElement

        ' Operations are chosen by the name of the body's first element and the SOAPAction header
        ' is never read, whereas an .asmx service routes on SOAPAction by default.
        Select Case request.Name.LocalName
            Case "HHGetPermitByReg"
                Dim permits = Records(data, "permit", Field(request, "plateNumber"))
                result = New XElement(gt + "HHGetPermitByRegResponse",
                    New XElement(gt + "response_code", If(permits.Any(), 701, 702)),
                    New XElement(gt + "Permits", permits))
            Case "HHgetPVTsByReg"
                Dim pvts = Records(data, "pvt", Field(request, "plateNumber"))
                result = New XElement(gt + "HHGetPVTsResponse",
                    New XElement(gt + "response_code", If(pvts.Any(), 110, 100)),
                    New XElement(gt + "PVTs", pvts))
            Case "getDataForHandheld"
                result = HandheldData(data, request)
            Case "ValidateTicketRangeAllocation"
                Dim valid As Boolean = data.Elements(gt + "handheld").Any(Function(h) h.@id = Field(request, "handheld-id") AndAlso
                    h.@login = Field(request, "user-login-name") AndAlso h.@organisation = Field(request, "organisation-id"))
                result = New XElement(gt + "ticket-range-validation-response", New XElement(gt + "valid", valid.ToString().ToLower()))
            Case Else
                Throw New Exception("Unknown operation " & request.Name.LocalName)
        End Select

        Return Envelope(New XElement(gt + (request.Name.LocalName & "Response"), result))
    End Function

    Private Function Field(ByVal request As XElement, ByVal name As String) As String
        Dim element As XElement = request.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = name)
        If element Is Nothing Then Throw New ArgumentException(name & " is required")
        Return element.Value
    End Function

    ''' <summary>
    ''' The records of that kind for the plate, as wire elements without the plate attribute.
    ''' </summary>
    Private Function Records(ByVal data As XElement, ByVal kind As String, ByVal plate As String) As List(Of XElement)
        Return data.Elements(gt + kind).Where(Function(r) r.@plate = plate).Select(Function(r) New XElement(r.Name, r.Elements())).ToList()
    End Function

    ''' <summary>
    ''' "Success" with the warden's name and the names behind the IDs, when both the attendant and
    ''' the location are known; a location with answerSeconds is answered that much later.
    ''' </summary>
    Private Function HandheldData(ByVal data As XElement, ByVal request As XElement) As XElement
        Dim attendant As XElement = data.Elements(gt + "attendant").FirstOrDefault(Function(a) a.@id = Field(request, "attendantID"))
        Dim location As XElement = data.Elements(gt + "location").FirstOrDefault(Function(l) l.@id = Field(request, "locationID"))
        If location?.@answerSeconds IsNot Nothing Then Threading.Thread.Sleep(1000 * CInt(location.@answerSeconds))
        Dim result As New XElement(gt + "HHQueryWSResponse")
        If attendant Is Nothing Then
            result.Add(New XElement(gt + "statusMessage", "Unknown attendant"))
        ElseIf location Is Nothing Then
            result.Add(New XElement(gt + "statusMessage", "Unknown location"))
        Else
            result.Add(New XElement(gt + "country", NameFor(data, "country", Field(request, "countryID"))),
                       New XElement(gt + "category", NameFor(data, "category", Field(request, "categoryID"))),
                       New XElement(gt + "type", NameFor(data, "type", Field(request, "typeID"))),
                       New XElement(gt + "permitZone", location.@permitZone),
                       New XElement(gt + "locationName", location.@name),
                       New XElement(gt + "statusMessage", "Success"),
                       New XElement(gt + "attendantName", attendant.@name))
        End If
        Return result
    End Function

    Private Function NameFor(ByVal data As XElement, ByVal kind As String, ByVal id As String) As String
        Return data.Elements(gt + kind).Where(Function(e) e.@id = id).Select(Function(e) e.@name).FirstOrDefault()
    End Function
End Module
