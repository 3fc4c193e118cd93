''' <summary>
''' Request for user details, identified only by a session identifier string.
''' </summary>
Public Class GetUserRequest
    Public Property sessionGuid As String
End Class
