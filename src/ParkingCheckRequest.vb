Imports System.Web.Services

''' <summary>
''' Vehicle lookup input passed to every parking client's CheckVehicleAsync, keyed by plate number
''' or barcode.
''' </summary>
Public Class ParkingCheckRequest
    Public Property RegNumber As String
    Public Property Barcode As String
    Public Property WardenName As String
    Public Property Longitude As Double
    Public Property Latitude As Double
    Public Property LocationId As Integer
    Public Property OrganisationId As Integer

    ''' <summary>
    ''' Coordinates start at 0, which EncodeRequest treats as no location; set both afterwards to
    ''' send one.
    ''' </summary>
    Public Sub New(regNumber As String, barcode As String, wardenName As String, locationId As Integer, organisationId As Integer)
        Me.Latitude = 0
        Me.Longitude = 0
        Me.RegNumber = regNumber
        Me.Barcode = barcode
        Me.WardenName = wardenName
        Me.LocationId = locationId
        Me.OrganisationId = organisationId
    End Sub
End Class
