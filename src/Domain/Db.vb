Namespace Cylaza.Mediware.CAS.Domain

    ' The hospital database, named "CAS" in Web.config's connection strings. Values are passed as @p0, @p1, …
    Friend Module Db

        ''' <summary>
        ''' The caller owns the opened connection and must dispose it; Fill and InfertilityBLL do so
        ''' with Using.
        ''' </summary>
        Friend Function Open() As NpgsqlConnection
            Dim con As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("CAS").ConnectionString)
            con.Open()
            Return con
        End Function

        Private Function Command(ByVal Sql As String, ByVal con As NpgsqlConnection, ByVal Values() As Object) As NpgsqlCommand
            Dim cmd As New NpgsqlCommand(Sql, con)
            For index = 0 To Values.Length - 1
                ' Values bind by position, so the n-th argument is @pn in the SQL; a Nothing
                ' argument is sent as SQL NULL.
                cmd.Parameters.AddWithValue("p" & index, If(Values(index), DBNull.Value))
            Next
            Return cmd
        End Function

        Friend Function Fill(ByVal Sql As String, ByVal ParamArray Values() As Object) As DataTable
            Dim dt As New DataTable
            ' Each Fill uses its own connection, outside any open transaction, and closes it
            ' before returning the table.
            Using con = Open(), adapter As New NpgsqlDataAdapter(Command(Sql, con, Values))
                adapter.Fill(dt)
            End Using
            Return dt
        End Function

        Friend Function Execute(ByVal tran As NpgsqlTransaction, ByVal Sql As String, ByVal ParamArray Values() As Object) As Object
            Using cmd = Command(Sql, tran.Connection, Values)
                ' Returns the first column of the first row, such as a RETURNING value, or Nothing
                ' when the statement gives no rows.
                Return cmd.ExecuteScalar()
            End Using
        End Function

    End Module

End Namespace
