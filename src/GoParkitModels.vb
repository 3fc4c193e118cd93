Imports mdlGTisConstants

''' <summary>
''' Plain property container with no validation; personId and carId are only integers, and nothing
''' here checks them.
''' </summary>
Public Class Car
    Public Property carId As Integer
    Public Property name As String
    Public Property registrationNumber As String
    Public Property personId As Integer
    Public Property isActive As Boolean
End Class

''' <summary>
''' CostPerHour and Balance have this same shape but are separate types, so copying values between
''' them means setting each property.
''' </summary>
Public Class TotalCost
    Public Property cost As Decimal
    Public Property countryCode2Letter As String
End Class

Public Class CostPerHour
    Public Property cost As Decimal
    Public Property countryCode2Letter As String
End Class

Public Class Balance
    Public Property cost As Decimal
    Public Property countryCode2Letter As String
End Class

Public Class Organization
    Public Property organizationId As Integer
    Public Property name As String
    Public Property description As String
    ''' <summary>
    ''' Any Double is accepted; no range is enforced.
    ''' </summary>
    Public Property latitude As Double
    Public Property longitude As Double
End Class
