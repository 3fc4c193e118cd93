Imports System.IO

Public Class VehicleCheckTests

    <Fact>
    Public Sub CheckVehicleStatusWeighsPermitsAndPvts()
        ' Three plates cover three outcomes. The first has a permit and gets no ticket. The second
        ' gets a ticket and lists both of its PVT numbers. The third gets a ticket carrying the
        ' request's code 30.
        Dim permit = CheckVehicle("10D1234")
        Assert.Equal("false", Field(permit, "issueTicket"))
        Assert.Equal("Valid permit found", Field(permit, "summaryInfo"))

        Dim pvts = CheckVehicle("12C5678")
        Assert.Equal("true", Field(pvts, "issueTicket"))
        Assert.Contains("PVT-20001", Field(pvts, "detailedInfo"))
        Assert.Contains("PVT-20417", Field(pvts, "detailedInfo"))

        Dim none = CheckVehicle("13G9999")
        Assert.Equal("true", Field(none, "issueTicket"))
        Assert.Equal("30", Field(none, "contraventionCode"))
    End Sub

    <Fact>
    Public Sub SecondCallForWardenTakesCachedNameAndLogsTheCall()
        ' The restart gives the test a fresh application. The log length taken after it means only
        ' lines written by the two calls below are read.
        Restart()
        Dim start As Long = New FileInfo(LogFile).Length
        CheckVehicle("13G9999", attendant:=8)
        CheckVehicle("13G9999", attendant:=8)

        Dim log As String
        Using reader As New StreamReader(LogFile)
            ' The position is set on the base stream before the reader's first read, so nothing
            ' earlier has been buffered.
            reader.BaseStream.Position = start
            log = reader.ReadToEnd()
        End Using
        ' The last "quering Vehicle Details" marks where the second call begins. The warden-saved
        ' line must come before it and the async HHQueryWS line after it. If the marker is
        ' missing, LastIndexOf gives -1 and Substring fails the test.
        Dim second As Integer = log.LastIndexOf("quering Vehicle Details")
        Assert.Contains("Warden: Sean Walsh saved successfully.", log.Substring(0, second))
        Assert.Contains("Invoking the HHQueryWS web service asynchronously", log.Substring(second))
        Assert.Contains("PlateNo:13G9999", log)
        Assert.Contains("Data returned from decision library", log)
    End Sub

    <Fact>
    Public Sub UnknownAttendantOrLocationGivesLocaleFailureMessage()
        ' An unknown attendant gives the manual-check message and no ticket, but the request's
        ' contravention code is still returned.
        Dim unknownAttendant = CheckVehicle("10D1234", attendant:=99)
        Assert.Equal("Check the vehicle manually", Field(unknownAttendant, "actionToTake"))
        Assert.Equal("false", Field(unknownAttendant, "issueTicket"))
        Assert.Equal("30", Field(unknownAttendant, "contraventionCode"))

        ' Attendant 7 is checked on its own first, so the failure below turns on location 99.
        ' Locale ga selects that locale's text for the message.
        CheckVehicle("10D1234", attendant:=7)
        Dim unknownLocation = CheckVehicle("13G9999", attendant:=7, location:=99, locale:="ga")
        Assert.Equal("Seiceáil an fheithicil de láimh", Field(unknownLocation, "actionToTake"))
        Assert.Equal("false", Field(unknownLocation, "issueTicket"))
    End Sub

    <Fact>
    Public Sub RepeatedFailuresEachGetTheMessage()
        ' The connection string allows a pool of one and a 3 s connect timeout. Three checks in a
        ' row must each still get the message.
        WithSetting("decisionLibraryConnString", "Server=127.0.0.1,14330;Database=gTicket;User Id=gticket;Password=gticket;Max Pool Size=1;Connect Timeout=3;",
            Sub()
                For attempt As Integer = 1 To 3
                    Assert.Equal("Check the vehicle manually", Field(CheckVehicle("13G9999", attendant:=99), "actionToTake"))
                Next
            End Sub)
    End Sub

    <Fact>
    Public Sub LateLocationLookupFailsTheCheck()
        ' Attendant 7 is checked first with the default location, so the slow part of the next
        ' call is location 12.
        CheckVehicle("13G9999", attendant:=7)
        ' The stand-in answers location 12 after 65 s, past the service's 60 s wait.
        Dim answer = CheckVehicle("13G9999", attendant:=7, location:=12)
        Assert.Equal("Check the vehicle manually", Field(answer, "actionToTake"))
        Assert.Equal("false", Field(answer, "issueTicket"))
    End Sub

    ''' <summary>
    ''' Checks at once for a warden not yet cached; PayByText makes each check long enough to overlap.
    ''' </summary>
    <Fact>
    Public Sub ConcurrentChecksForNewWardenAllAnswer()
        ' Raises the client's per-host connection limit for the service to 20, so all twelve
        ' requests can be in flight together.
        Net.ServicePointManager.FindServicePoint(New Uri(Url)).ConnectionLimit = 20
        WithSetting("activeParkingSystem", "PARKBYTEXT",
            Sub()
                ' An upper bound of 11 gives twelve slots. Each thread writes only its own slot,
                ' and every thread is joined before any answer is read.
                Dim answers(11) As XDocument
                Dim callers = Enumerable.Range(0, answers.Length).Select(Function(i) New Threading.Thread(Sub() answers(i) = CheckVehicle("23D3001", attendant:=8))).ToList()
                callers.ForEach(Sub(caller) caller.Start())
                callers.ForEach(Sub(caller) caller.Join())
                For Each answer In answers
                    Assert.Equal("Valid parking payment found", Field(answer, "summaryInfo"))
                Next
            End Sub)
    End Sub

    <Fact>
    Public Sub UnknownLocaleGivesNoMessageButNoTicket()
        ' Locale fr has no message text, so no actionToTake element comes back and Field returns
        ' Nothing. There is still no ticket, and the code is still 30.
        Dim answer = CheckVehicle("13G9999", attendant:=99, locale:="fr")
        Assert.Null(Field(answer, "actionToTake"))
        Assert.Equal("false", Field(answer, "issueTicket"))
        Assert.Equal("30", Field(answer, "contraventionCode"))
    End Sub

    <Fact>
    Public Sub StoppedServiceGivesFailureMessage()
        ' Points the PVT service at the unreachable address, so the check must fall back to the
        ' manual-check message with no ticket.
        WithSetting("getPvtData.HHgetPvtData", Unreachable,
            Sub()
                Dim answer = CheckVehicle("13G9999")
                Assert.Equal("Check the vehicle manually", Field(answer, "actionToTake"))
                Assert.Equal("false", Field(answer, "issueTicket"))
            End Sub)
    End Sub

    <Fact>
    Public Sub TestWSCheckVehicleStatusTestRunsTheCheck()
        ' The TestWS form takes flat parameters. The contravention code 12 sent here must come
        ' back unchanged, and the permit plate gets no ticket.
        Dim answer = SoapCall("TestWS.asmx", "http://gticket.welsanex.example/", "CheckVehicleStatusTest",
            "<plateNumber>10D1234</plateNumber><CountryID>1</CountryID><CategoryID>1</CategoryID><ContraventionCode>12</ContraventionCode>" &
            "<Location>10</Location><TariffID>T1</TariffID><Locale>en</Locale><UserID>7</UserID>")
        Assert.Equal("false", Field(answer, "issueTicket"))
        Assert.Equal("12", Field(answer, "contraventionCode"))
    End Sub

End Class
