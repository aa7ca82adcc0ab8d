Namespace gTicket.DAL
    Public Class SqlHelper
        ''' <summary>
        ''' Runs a stored procedure and returns its reader; closing the reader closes the connection.
        ''' </summary>
        Public Shared Function ExecuteReader(ByVal connectionString As String, ByVal storedProcedureName As String, ByVal ParamArray parameters() As SqlClient.SqlParameter) As SqlClient.SqlDataReader
            Dim connection As New SqlClient.SqlConnection(connectionString)
            Dim command As New SqlClient.SqlCommand(storedProcedureName, connection)
            command.CommandType = CommandType.StoredProcedure
            command.Parameters.AddRange(parameters)
            connection.Open()
            Return command.ExecuteReader(CommandBehavior.CloseConnection)
        End Function
    End Class
End Namespace
