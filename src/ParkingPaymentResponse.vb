Imports System.Collections.Generic
Imports System.Data.SqlClient

Public Class ParkingPaymentResponse
    Public Property responseList As List(Of List(Of SqlParameter))
    Public Property response_code As String
    Public Property response_message As String

    ''' <summary>
    ''' Starts as ERROR_RESPONSE with an empty message and no rows, so any path that never sets a
    ''' code reports an error.
    ''' </summary>
    Public Sub New()
        Me.responseList = Nothing
        Me.response_message = ""
        Me.response_code = ERROR_RESPONSE
    End Sub
End Class
