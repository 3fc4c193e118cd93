''' <summary>
''' Login result holding a session identifier, the registered user and status.
''' </summary>
Public Class GetLoginResponse
    Public Property sessionGuid As String
    Public Property registeredUser As RegisteredUser
    Public Property status As String
End Class
