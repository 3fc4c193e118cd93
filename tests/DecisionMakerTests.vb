Imports System.Data.SqlClient
Imports System.IO
Imports DecisionLibrary.Welsanex.DecisionLibrary

Public Class DecisionMakerTests

    Private Shared Function Record(ParamArray values As Object()) As List(Of SqlParameter)
        Dim list As New List(Of SqlParameter)
        For i As Integer = 0 To values.Length - 1 Step 2
            list.Add(New SqlParameter(CStr(values(i)), values(i + 1)))
        Next
        Return list
    End Function

    ''' <summary>
    ''' Each call loads the rules from src/DecisionRules.xml under Root() and works on a Clone of
    ''' the built result. The request is fixed at plate AB12CDE with contravention code 30, and
    ''' there is one PVT record (PVT900, 70), so only the permit and payment lists change from test
    ''' to test.
    ''' </summary>
    Private Shared Function Evaluate(permits As List(Of List(Of SqlParameter)), payments As List(Of List(Of SqlParameter))) As DecisionResult
        Dim dm As DecisionMaker = DecisionMakerBuilder.Build(Path.Combine(Root(), "src", "DecisionRules.xml")).Clone()
        dm.HhRequest = Record("@nvReg", "AB12CDE", "@intContraventionCode", 30)
        dm.WsPermits = permits
        dm.WsPVTs = New List(Of List(Of SqlParameter)) From {Record("@nvPvtNumber", "PVT900", "@decAmount", 70D)}
        dm.WsPayments = payments
        Return dm.Evaluate()
    End Function

    ''' <summary>
    ''' A single empty list shared by every test for "no permits" or "no payments"; nothing may add
    ''' to it.
    ''' </summary>
    Private Shared ReadOnly None As New List(Of List(Of SqlParameter))

    <Fact>
    Public Sub ValidPermitMeansNoTicket()
        ' The validity window runs from yesterday to tomorrow, so Now falls inside it.
        Dim permit = Record("@nvPermitNumber", "P100", "@dtDateIssued", Now.AddDays(-1), "@dtDateValidUntil", Now.AddDays(1))
        Dim result = Evaluate(New List(Of List(Of SqlParameter)) From {permit}, None)
        Assert.True(result.validPayment)
        Assert.Equal("Valid permit found", result.summaryInfo)
        Assert.Contains("Permit: P100", result.detailedInfo)
    End Sub

    <Fact>
    Public Sub ExpiredPermitIsNotValid()
        ' The issue date is in the past, but valid-until was a day ago, so Now is past the window.
        Dim permit = Record("@nvPermitNumber", "P100", "@dtDateIssued", Now.AddDays(-10), "@dtDateValidUntil", Now.AddDays(-1))
        Assert.False(Evaluate(New List(Of List(Of SqlParameter)) From {permit}, None).validPayment)
    End Sub

    <Fact>
    Public Sub PaymentValidNowMeansNoTicket()
        ' Start is 30 minutes ago and expiry is 60 minutes ahead, so Now lies between them.
        Dim payment = Record("@nvPlateNumber", "AB12CDE", "@nvExpiryTime", Now.AddMinutes(60), "@nvStartTime", Now.AddMinutes(-30), "@nvZoneName", "Zone A")
        Dim result = Evaluate(None, New List(Of List(Of SqlParameter)) From {payment})
        Assert.True(result.validPayment)
        Assert.Equal("Valid parking payment found", result.summaryInfo)
        Assert.Contains("Payment: AB12CDE", result.detailedInfo)
    End Sub

    <Fact>
    Public Sub ExpiredOrFuturePaymentIsNotValid()
        ' One record has expired and has no start time; the other starts in 30 minutes. Neither
        ' covers Now, so even with both in the list a ticket is issued.
        Dim expired = Record("@nvPlateNumber", "AB12CDE", "@nvExpiryTime", Now.AddMinutes(-5))
        Dim future = Record("@nvPlateNumber", "AB12CDE", "@nvExpiryTime", Now.AddMinutes(90), "@nvStartTime", Now.AddMinutes(30))
        Dim result = Evaluate(None, New List(Of List(Of SqlParameter)) From {expired, future})
        Assert.False(result.validPayment)
        Assert.Equal("Issue a ticket", result.actionToTake)
    End Sub

    <Fact>
    Public Sub NothingFoundIssuesTicketWithRequestCodeAndPvts()
        ' With no permit or payment found, the result keeps code 30 from the request and sets
        ' observed minutes to 5, which the request never supplies.
        Dim result = Evaluate(None, None)
        Assert.False(result.validPayment)
        Assert.Equal(30, result.contraventionCode)
        Assert.Equal(5, result.observedMinutes)
        ' The PVT appears as its number, a comma and its amount, so 70D becomes "PVT900, 70".
        Assert.Contains("PVT: PVT900, 70", result.detailedInfo)
    End Sub

End Class
