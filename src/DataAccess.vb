Namespace Cylaza.Mediware.CAS.Core
    ' Runs SQL on the database of the connection string "CAS" in Web.config; the values stand in the SQL as @p0, @p1, ...
    ' and a value that arrives as Nothing is taken as an empty string
    Friend Class DataAccess
        Public Shared Function OpenConnection() As NpgsqlConnection
            Dim _Connection As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("CAS").ConnectionString)
            _Connection.Open()
            Return _Connection
        End Function

        Public Shared Function NewCommand(ByVal Sql As String, ByVal Connection As NpgsqlConnection, ByVal ParamArray Values() As Object) As NpgsqlCommand
            Dim _Command As New NpgsqlCommand(Sql, Connection)
            For i As Integer = 0 To Values.Length - 1
                _Command.Parameters.AddWithValue("p" & i, If(Values(i), ""))
            Next
            Return _Command
        End Function

        Public Shared Function GetDataTable(ByVal Sql As String, ByVal ParamArray Values() As Object) As DataTable
            Dim _Table As New DataTable
            Using _Connection As NpgsqlConnection = OpenConnection(), _Adapter As New NpgsqlDataAdapter(NewCommand(Sql, _Connection, Values))
                _Adapter.Fill(_Table)
            End Using
            Return _Table
        End Function
    End Class
End Namespace
