''' <summary>
''' User lookup result holding the registered user plus status and message.
''' </summary>
Public Class GetUserResponse
    Public Property registeredUser As RegisteredUser
    Public Property status As String
    Public Property statusMessage As String
End Class
