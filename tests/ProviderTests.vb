Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' Each test switches activeParkingSystem in src/Web.config and restores it afterwards.
''' </summary>
Public Class ProviderTests

    ''' <summary>
    ''' Field returns element text, so the flags are compared as the strings "true" and "false". The
    ''' paid plate must show no ticket, the payment summary and its plate in the details. The
    ''' default unpaid plate must get a ticket from whichever provider is active.
    ''' </summary>
    Private Shared Sub AssertPaidAndUnpaid(ByVal paidPlate As String, Optional ByVal unpaidPlate As String = "13G9999")
        Dim paid = CheckVehicle(paidPlate)
        Assert.Equal("false", Field(paid, "issueTicket"))
        Assert.Equal("Valid parking payment found", Field(paid, "summaryInfo"))
        Assert.Contains("Payment: " & paidPlate, Field(paid, "detailedInfo"))
        Assert.Equal("true", Field(CheckVehicle(unpaidPlate), "issueTicket"))
    End Sub

    <Fact>
    Public Sub ParkMagicPaidAndUnpaid()
        ' WithSetting rewrites Web.config, which restarts the service, and its Finally restores
        ' the provider even if an assertion fails.
        WithSetting("activeParkingSystem", "PARK_MAGIC", Sub()
                                                             AssertPaidAndUnpaid("21D1001")
                                                             ' This plate's payment record is found and listed in
                                                             ' the details, yet a ticket is still issued.
                                                             Dim expired = CheckVehicle("21D1003")
                                                             Assert.Equal("true", Field(expired, "issueTicket"))
                                                             Assert.Contains("Payment: 21D1003", Field(expired, "detailedInfo"))
                                                         End Sub)
    End Sub

    <Fact>
    Public Sub ParkMagicFindsUnknownPlateByBarcode()
        ' The plate alone gets a ticket in the other tests, so finding no ticket here means the
        ' barcode found the payment.
        WithSetting("activeParkingSystem", "PARK_MAGIC",
            Sub() Assert.Equal("false", Field(CheckVehicle("13G9999", barcode:="PM-778812"), "issueTicket")))
    End Sub

    <Fact>
    Public Sub PayzonePaidAndUnpaid()
        WithSetting("activeParkingSystem", "PAY_ZONE", Sub() AssertPaidAndUnpaid("22D2001"))
    End Sub

    <Fact>
    Public Sub PayByTextPaidUnpaidAndPaidElsewhere()
        WithSetting("activeParkingSystem", "PARKBYTEXT", Sub()
                                                             AssertPaidAndUnpaid("23D3001")
                                                             ' A second plate for this provider must still get a
                                                             ' ticket.
                                                             Assert.Equal("true", Field(CheckVehicle("23D3002"), "issueTicket"))
                                                         End Sub)
    End Sub

    <Fact>
    Public Sub GoParkitPaidAndUnpaidWithOneLoginPerSession()
        ' Logins are counted in run/stubs.log before and after, so lines from earlier runs don't
        ' matter.
        Dim stubsLog As String = Path.Combine(Root(), "run", "stubs.log")
        Dim logins As Func(Of Integer) = Function() Regex.Matches(File.ReadAllText(stubsLog), "GoParkit login").Count
        Dim before As Integer = logins()
        WithSetting("activeParkingSystem", "GOPARKIT", Sub()
                                                           AssertPaidAndUnpaid("24D4001")
                                                           ' Both checks in AssertPaidAndUnpaid shared one
                                                           ' login.
                                                           Assert.Equal(before + 1, logins())
                                                           ' The stand-in's sessions last 10 s; the check that finds it
                                                           ' expired fails, and the next one logs in again.
                                                           Threading.Thread.Sleep(11000)
                                                           ' The answer to this first call after the sleep is
                                                           ' ignored; only the call after it must succeed.
                                                           CheckVehicle("24D4001")
                                                           Assert.Equal("Valid parking payment found", Field(CheckVehicle("24D4001"), "summaryInfo"))
                                                       End Sub)
        ' There are two logins in all, so restoring the setting did not log in again.
        Assert.Equal(before + 2, logins())
    End Sub

    ''' <summary>
    ''' Overrides the async check to return a task that is already cancelled, so no provider is ever
    ''' called.
    ''' </summary>
    Private Class CancelledClient
        Inherits ParkingSystemClient
        Public Overrides Function CheckVehicleAsync(request As ParkingCheckRequest) As Task(Of ParkingPaymentResponse)
            Return Task.FromCanceled(Of ParkingPaymentResponse)(New Threading.CancellationToken(True))
        End Function
    End Class

    <Fact>
    Public Sub CancelledProviderCallEndsWithAnError()
        Dim client As New CancelledClient()
        ' The Begin/End pair wraps the task. The handle must be signalled within 5 s instead of
        ' hanging, and End must rethrow; any exception type is accepted.
        Dim pending As IAsyncResult = client.BeginCheckVehicle(Nothing, Nothing, Nothing)
        Assert.True(pending.AsyncWaitHandle.WaitOne(5000))
        Assert.ThrowsAny(Of Exception)(Function() client.EndCheckVehicle(pending))
    End Sub

    <Fact>
    Public Sub ProviderErrorGivesFailureMessage()
        ' The calls are nested, so the password is restored before the provider. A bad password
        ' gives the manual-check message and no ticket.
        WithSetting("activeParkingSystem", "PARK_MAGIC", Sub()
            WithSetting("parkMagicPassword", "wrong", Sub()
                Dim answer = CheckVehicle("21D1001")
                Assert.Equal("Check the vehicle manually", Field(answer, "actionToTake"))
                Assert.Equal("false", Field(answer, "issueTicket"))
            End Sub)
        End Sub)
    End Sub

End Class
