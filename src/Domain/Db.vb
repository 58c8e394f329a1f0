Imports System.Configuration
Imports Npgsql

Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>
    ''' Runs the BLL classes' SQL on the database named by the "CAS" connection string. The values
    ''' go in as the parameters @p0, @p1, … in the order given; Nothing goes in as NULL.
    ''' </summary>
    Friend Module Db
        Function Query(ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
            Dim dt As New DataTable
            Using con As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("CAS").ConnectionString)
                Using adapter As New NpgsqlDataAdapter(Command(sql, con, values))
                    adapter.Fill(dt)
                End Using
            End Using
            Return dt
        End Function

        Function Execute(ByVal sql As String, ByVal ParamArray values() As Object) As Integer
            Using con As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("CAS").ConnectionString)
                con.Open()
                Return Command(sql, con, values).ExecuteNonQuery()
            End Using
        End Function

        Private Function Command(ByVal sql As String, ByVal con As NpgsqlConnection, ByVal values() As Object) As NpgsqlCommand
            Dim cmd As New NpgsqlCommand(sql, con)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("p" & i, If(values(i), DBNull.Value))
            Next
            Return cmd
        End Function
    End Module
End Namespace
