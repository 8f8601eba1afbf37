Imports System.Configuration
Imports Npgsql

Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>
    ''' Runs one parameterised query against the database named by the GrowthChart connection
    ''' string; the values are bound in order as @p0, @p1, ...
    ''' </summary>
    Friend Module Database
        Friend Function Query(ByVal Sql As String, ByVal ParamArray Values() As Object) As DataTable
            Dim dt As New DataTable
            Using con As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("GrowthChart").ConnectionString)
                Using cmd As New NpgsqlCommand(Sql, con)
                    For i As Integer = 0 To Values.Length - 1
                        cmd.Parameters.AddWithValue("p" & i, If(Values(i), DBNull.Value))
                    Next
                    con.Open()
                    Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                        dt.Load(rd)
                    End Using
                End Using
            End Using
            Return dt
        End Function
    End Module
End Namespace
