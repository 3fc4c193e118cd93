''' <summary>
''' Tests ticket-range validation. Validate posts a req element to HHQueryWS holding the login, the
''' handheld and organisation 1, each in its own namespace, and it leaves out the login element when
''' the login is Nothing. The tests expect the upstream valid flag to pass through (true for HH01,
''' false for HH09). An upstream fault must keep its faultstring and carry no ExceptionCode. An
''' unreachable HHQueryWS address must give WSV011. The TestWS operation must run the same check.
''' </summary>
Public Class TicketRangeTests

    Private Shared Function Validate(ByVal login As String, ByVal handheld As String) As XDocument
        Const gt As String = " xmlns=""http://gticket.welsanex.ie/"""
        Return SoapCall("HHQueryWS.asmx", "http://services.example/", "ValidateTicketRangeAllocation",
            "<req>" & If(login Is Nothing, "", "<user-login-name" & gt & ">" & login & "</user-login-name>") &
            "<handheld-id" & gt & ">" & handheld & "</handheld-id><organisation-id" & gt & ">1</organisation-id></req>")
    End Function

    <Fact>
    Public Sub ValidateTicketRangeAllocationForwardsTheAnswer()
        Assert.Equal("true", Field(Validate("mbyrne", "HH01"), "valid"))
        Assert.Equal("false", Field(Validate("mbyrne", "HH09"), "valid"))
    End Sub

    <Fact>
    Public Sub UpstreamFaultPassesThroughUnchanged()
        Dim answer = Validate(Nothing, "HH01")
        Assert.Contains("user-login-name is required", Field(answer, "faultstring"))
        Assert.Null(Field(answer, "ExceptionCode"))
    End Sub

    <Fact>
    Public Sub UnreachableHHQueryGivesWSV011()
        WithSetting("HHQuery.HHQueryWS", Unreachable,
            Sub() Assert.Equal("WSV011", Field(Validate("mbyrne", "HH01"), "ExceptionCode")))
    End Sub

    <Fact>
    Public Sub TestWSValidateTicketRangeAllocationRunsTheCheck()
        Dim answer = SoapCall("TestWS.asmx", "http://gticket.welsanex.example/", "ValidateTicketRangeAllocation",
            "<username>mbyrne</username><handheldID>HH01</handheldID><organisationID>1</organisationID>")
        Assert.Equal("true", Field(answer, "valid"))
    End Sub

End Class
