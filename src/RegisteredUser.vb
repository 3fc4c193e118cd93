''' <summary>
''' Data record for a registered user, with contact details, balance, cars and organizations; none
''' of its list properties has an initializer, so each stays Nothing until assigned.
''' </summary>
Public Class RegisteredUser
    Public Property firstName As String
    Public Property lastName As String
    Public Property fullName As String
    Public Property emailAddress As String
    Public Property mobileNumber As String
    Public Property balance As Balance
    Public Property personId As Int32
    Public Property cars As List(Of Car)
    Public Property parkingTickets As List(Of Object)
    Public Property creditCards As List(Of Object)
    Public Property roles As Int32
    Public Property organizations As List(Of Organization)
End Class
