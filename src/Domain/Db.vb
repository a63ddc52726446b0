Namespace Cylaza.Mediware.CAS.Domain
    ' Runs the data layer's SQL on PostgreSQL, the values going in as the parameters @p0, @p1, ...
    Friend NotInheritable Class Db

        ''' <summary>
        ''' Every call opens a new connection from the "Pharmacy" connection string, and the caller
        ''' owns it and must dispose it, as GetTable and SavePOprep do with Using.
        ''' </summary>
        Public Shared Function Open() As Npgsql.NpgsqlConnection
            Dim _con As New Npgsql.NpgsqlConnection(ConfigurationManager.ConnectionStrings("Pharmacy").ConnectionString)
            _con.Open()
            Return _con
        End Function

        Public Shared Function Command(ByVal con As Npgsql.NpgsqlConnection, ByVal sql As String, ByVal values() As Object) As Npgsql.NpgsqlCommand
            Dim _cmd As New Npgsql.NpgsqlCommand(sql, con)
            For _index = 0 To values.Length - 1
                ' Names follow array positions, so values(0) binds @p0 and values(2) binds @p2,
                ' and a Nothing value becomes DBNull so the SQL sees NULL.
                _cmd.Parameters.AddWithValue("p" & _index, If(values(_index), DBNull.Value))
            Next
            Return _cmd
        End Function

        Public Shared Function GetTable(ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
            Dim _dt As New DataTable
            ' Disposing the adapter and the connection when the block ends closes the connection
            ' even when Fill throws.
            Using _con = Open(), _adapter As New Npgsql.NpgsqlDataAdapter(Command(_con, sql, values))
                _adapter.Fill(_dt)
            End Using
            Return _dt
        End Function
    End Class
End Namespace
