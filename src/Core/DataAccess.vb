Namespace Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' The one place that reaches the database: a connection from Web.config's "CAS" connection
    ''' string, and SQL whose values are the parameters @p0, @p1, ... in the order given.
    ''' </summary>
    Friend NotInheritable Class DataAccess

        Private Shared Function NewCommand(ByVal sql As String, ByVal values As IList(Of Object)) As Npgsql.NpgsqlCommand
            Dim command As New Npgsql.NpgsqlCommand(sql, New Npgsql.NpgsqlConnection(Configuration.ConfigurationManager.ConnectionStrings("CAS").ConnectionString))
            For i As Integer = 0 To values.Count - 1
                command.Parameters.AddWithValue("p" & i, If(values(i), DBNull.Value))
            Next
            Return command
        End Function

        Friend Shared Function GetTable(ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
            Dim dt As New DataTable
            Using command = NewCommand(sql, values), connection = command.Connection, adapter As New Npgsql.NpgsqlDataAdapter(command)
                adapter.Fill(dt)
            End Using
            Return dt
        End Function

        Friend Shared Function Execute(ByVal sql As String, ByVal ParamArray values() As Object) As Integer
            Using command = NewCommand(sql, values), connection = command.Connection
                connection.Open()
                Return command.ExecuteNonQuery()
            End Using
        End Function
    End Class
End Namespace
