Imports System.Data.SqlClient

Namespace gTicket.DAL
    Public NotInheritable Class SqlHelper

        ''' <summary>
        ''' Runs a stored procedure and returns its reader. The connection closes with the reader.
        ''' </summary>
        Public Shared Function ExecuteReader(ByVal connectionString As String, ByVal spName As String, ByVal commandParameters As SqlParameter()) As SqlDataReader
            Dim connection As New SqlConnection(connectionString)
            Dim command As New SqlCommand(spName, connection)
            command.CommandType = CommandType.StoredProcedure
            command.Parameters.AddRange(commandParameters)
            connection.Open()
            Return command.ExecuteReader(CommandBehavior.CloseConnection)
        End Function

    End Class
End Namespace
