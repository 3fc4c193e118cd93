Imports System.Xml.Serialization

''' <summary>
''' Reply to a vehicle status check: the action to take, whether to issue a ticket, and text
''' describing the vehicle and the findings.
''' </summary>
<XmlRoot("CheckVehicleStatusResponse")> _
Public Class CheckVehicleStatusResponse

    <XmlElement("actionToTake")> _
    Public Property ActionToTake As String

    <XmlElement("issueTicket")> _
    Public Property IssueTicket As Boolean

    <XmlElement("contraventionCode")> _
    Public Property ContraventionCode As Integer

    <XmlElement("observedMinutes")> _
    Public Property ObservedMinutes As Integer

    <XmlElement("vehicleMake")> _
    Public Property Make As String

    <XmlElement("vehicleModel")> _
    Public Property Model As String

    <XmlElement("vehicleColour")> _
    Public Property Colour As String

    <XmlElement("summaryInfo")> _
    Public Property SummaryInfo As String

    <XmlElement("detailedInfo")> _
    Public Property DetailedInfo As String

    ''' <summary>
    ''' Raw image bytes under the name photo; the only member mapped with XmlArray rather than
    ''' XmlElement.
    ''' </summary>
    <XmlArray("photo")> _
    Public Property Photo As Byte()
End Class
