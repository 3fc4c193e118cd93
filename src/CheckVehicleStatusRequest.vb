Imports System.Xml.Serialization

''' <summary>
''' Serialized shape of a vehicle status check. Several XML names differ from the property names;
''' for example, Reg is written as plateNumber and hhDateTime as DateTime.
''' </summary>
<XmlRoot("CheckVehicleStatusRequest")> _
Public Class CheckVehicleStatusRequest

    <XmlElement("ticketNumber")> _
    Public Property TicketNumber As String

    <XmlElement("plateNumber")> _
    Public Property Reg As String

    ''' <summary>
    ''' Country, category, type, make, model, colour, location and attendant are sent as numeric
    ''' identifiers, not text.
    ''' </summary>
    <XmlElement("plateCountryID")> _
    Public Property VehicleCountry As Integer

    <XmlElement("plateCategoryID")> _
    Public Property VehicleCategory As Integer

    <XmlElement("plateTypeID")> _
    Public Property VehicleType As Integer

    <XmlElement("vehicleMakeID")> _
    Public Property Make As Integer

    <XmlElement("vehicleModelID")> _
    Public Property Model As Integer

    <XmlElement("vehicleColourID")> _
    Public Property Colour As Integer

    <XmlElement("contraventionCode")> _
    Public Property ContraventionCode As Integer

    <XmlElement("locationID")> _
    Public Property Location As Integer

    <XmlElement("tariff")> _
    Public Property Tariff As String

    <XmlElement("attendantID")> _
    Public Property Attendant As Integer

    <XmlElement("handheldID")> _
    Public Property Handheld As String

    <XmlElement("softwareVersion")> _
    Public Property SoftwareVersion As String

    <XmlElement("userType")> _
    Public Property UserType As String

    <XmlElement("locale")> _
    Public Property Locale As String

    <XmlElement("organisationID")> _
    Public Property OrganisationID As Integer

    ''' <summary>
    ''' A value type, so an unset value is still written, as DateTime.MinValue.
    ''' </summary>
    <XmlElement("DateTime")> _
    Public Property hhDateTime As DateTime

    ''' <summary>
    ''' The GPS fields are value types, so the serializer always writes them; unset ones appear as
    ''' 0.
    ''' </summary>
    <XmlElement("gpsLatitude")> _
    Public Property Latitude As Double

    <XmlElement("gpsLongitude")> _
    Public Property Longitude As Double

    <XmlElement("gpsFixType")> _
    Public Property FixType As Integer                  'FixType has to be an Integer

    <XmlElement("gpsSatsCount")> _
    Public Property SatsCount As Integer

    <XmlElement("gpsSatsUsed")> _
    Public Property SatsUsed As Integer

    <XmlElement("gpsSpeed")> _
    Public Property Speed As Double

    <XmlElement("gpsHeading")> _
    Public Property Heading As Integer

    <XmlElement("gpsPDop")> _
    Public Property PDop As Integer

    <XmlElement("gpsVDop")> _
    Public Property VDop As Integer

    <XmlElement("gpsHDop")> _
    Public Property HDop As Integer

    ''' <summary>
    ''' A plain string; when it is Nothing the serializer leaves the element out.
    ''' </summary>
    <XmlElement("parkingBarcode")>
    Public Property ParkingBarcode As String
End Class
