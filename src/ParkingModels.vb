''' <summary>
''' Request and response records for a parking-ticket search: the request carries a registration
''' number and filter options, and the response returns the matching tickets as Item objects along
''' with size-limit fields and a status.
''' </summary>
Public Class SearchParkingTicketRequest
    Public Property registrationNumber As String
    Public Property basedOnExpiry As Boolean
    Public Property validTicketsOnly As Boolean
    Public Property numDaysHistory As Integer
    Public Property sessionGuid As String
End Class

Public Class SearchParkingTicketResponse
    Public Property maxAllowedSize As Integer
    Public Property maxSizeReached As Boolean
    ''' <summary>
    ''' Has no initializer, so it stays Nothing until it is assigned or deserialized.
    ''' </summary>
    Public Property items As List(Of Item)
    Public Property status As String
End Class

Public Class Item
    Property id As Integer
    Property utcStart As DateTime
    Property duration As Integer
    Property address As String
    Property latitude As Double
    Property longitude As Double
    Property car As Car
    Property totalCost As TotalCost
    Property costPerHour As CostPerHour
    Property comments As String
    Property zone As String
    Property personId As Integer
    Property publicId As String
    Property ticketType As String
End Class
