Imports System.Web.Services

''' <summary>
''' Test SOAP service that builds request objects from simple parameters and hands them to the
''' checking classes.
''' </summary>
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<WebService(Namespace:="http://gticket.welsanex.example/")> _
Public Class TestWS
    Inherits System.Web.Services.WebService


    ''' <summary>
    ''' Fills only plate, country, category, contravention, location, tariff, locale and attendant.
    ''' The other request fields keep defaults such as 0, Nothing and DateTime.MinValue.
    ''' </summary>
    <WebMethod()>
    Function CheckVehicleStatusTest(plateNumber As String, CountryID As Integer, CategoryID As Integer, ContraventionCode As Integer,
                                    Location As Integer, TariffID As String, Locale As String, UserID As Integer) As CheckVehicleStatusResponse
        Dim checker As VehicleCheck = New VehicleCheck
        Dim request As CheckVehicleStatusRequest = New CheckVehicleStatusRequest

        request.Reg = plateNumber
        request.VehicleCountry = CountryID
        request.VehicleCategory = CategoryID
        request.ContraventionCode = ContraventionCode
        request.Location = Location
        request.Tariff = TariffID
        request.Locale = Locale
        request.Attendant = UserID

        Return checker.CheckVehicleStatus(request)
    End Function

    ''' <summary>
    ''' Copies username, handheld and organisation into the lower-case request fields and returns
    ''' the result of the allocation check.
    ''' </summary>
    <WebMethod()>
    Function ValidateTicketRangeAllocation(username As String, handheldID As String, organisationID As Integer) As HHQuery.ValidateTicketRangeResponse
        Dim rangeCheck As TicketRangeAllocation = New TicketRangeAllocation
        Dim request As HHQuery.ValidateTicketRangeRequest = New HHQuery.ValidateTicketRangeRequest

        request.handheldid = handheldID
        request.userloginname = username
        request.organisationid = organisationID
        Return rangeCheck.ValidateTicketRangeAllocation(request)
    End Function

End Class
