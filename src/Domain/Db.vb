Imports System.Configuration
Imports Npgsql

Namespace Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' Runs the data layer's SQL against the site's PostgreSQL database (connection string
    ''' "Theatre" in web.config). The values are passed as parameters @p0, @p1, ... in order.
    ''' </summary>
    Friend Module Db

        Friend Function Query(ByVal sql As String, ParamArray ByVal values() As Object) As DataTable
            Dim result As New DataTable
            Using connection As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("Theatre").ConnectionString)
                Using command As New NpgsqlCommand(sql, connection)
                    For index As Integer = 0 To values.Length - 1
                        command.Parameters.AddWithValue("p" & index, If(values(index), DBNull.Value))
                    Next
                    Using adapter As New NpgsqlDataAdapter(command)
                        adapter.Fill(result)
                    End Using
                End Using
            End Using
            Return result
        End Function

        ''' <summary>
        ''' The first column of the first row, or Nothing when there is no row.
        ''' </summary>
        Friend Function QueryValue(ByVal sql As String, ParamArray ByVal values() As Object) As Object
            Dim result As DataTable = Query(sql, values)
            Return If(result.Rows.Count > 0, result.Rows(0)(0), Nothing)
        End Function

    End Module

End Namespace
