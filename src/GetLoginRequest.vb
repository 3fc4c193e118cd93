''' <summary>
''' Login input carrying an email address and password as plain properties.
''' </summary>
Public Class GetLoginRequest
    Public Property emailAddress As String
    Public Property password As String
End Class
