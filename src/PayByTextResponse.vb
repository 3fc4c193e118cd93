' Plain data record holding a location code, car registration and time span.
Imports Newtonsoft.Json

Public Class PayByTextResponse
    Public Property id As Int32
    Public Property locationCode As String
    Public Property carReg As String
    Public Property fromDateTime As DateTime
    Public Property toDateTime As DateTime
End Class
