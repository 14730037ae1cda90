Imports System.Configuration
Imports Npgsql

Namespace Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' Runs a query on the CAS database (connection string "CAS") and returns its rows.
    ''' Parameters come as name, value pairs.
    ''' </summary>
    Friend Module Db

        Public Function GetTable(ByVal sql As String, ByVal ParamArray nameValues() As Object) As DataTable
            Using con As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("CAS").ConnectionString)
                Using cmd As New NpgsqlCommand(sql, con)
                    For i As Integer = 0 To nameValues.Length - 1 Step 2
                        cmd.Parameters.AddWithValue(CStr(nameValues(i)), If(nameValues(i + 1), DBNull.Value))
                    Next
                    Dim tbl As New DataTable
                    Using adapter As New NpgsqlDataAdapter(cmd)
                        adapter.Fill(tbl)
                    End Using
                    Return tbl
                End Using
            End Using
        End Function

    End Module

End Namespace
