Imports Npgsql

''' <summary>
''' One hospital of the test's own (a new code each time) on the running site (deploy/start.sh), with
''' its fixture rows and a browser session signed in through the sign-in stand-in.
''' </summary>
Public Class Site
    Public Const Url As String = "http://127.0.0.1:8080"
    Public Const Dashboard As String = Url & "/Radiology/RadiologyDashboards.aspx"
    Public ReadOnly Ho As String = "H" & Guid.NewGuid().ToString("N").Substring(0, 12)
    Public ReadOnly Client As New HttpClient(New HttpClientHandler With {.CookieContainer = New Net.CookieContainer()})

    Public Sub Sql(ByVal text As String, ByVal ParamArray values() As Object)
        Using con As New NpgsqlConnection("Host=127.0.0.1;Database=cas;Username=cas;Password=cas")
            con.Open()
            Using cmd As New NpgsqlCommand(text, con)
                For Each value In values
                    cmd.Parameters.Add(New NpgsqlParameter With {.Value = value})
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>The user's group with these charts of the catalog, in this order.</summary>
    Public Sub Charts(ByVal ParamArray uniqueIds() As String)
        Sql("INSERT INTO USERGROUPS VALUES ('user', $1, $1)", Ho)
        For i = 0 To uniqueIds.Length - 1
            Sql("INSERT INTO DASHBOARD (GRP_KEY, DBC_CODE, GRAPHTYPE, GRAPHDIMENSION, DB_ORDER) " &
                "SELECT $1, min(DBC_CODE), 'Column', '3D', $2 FROM DASHBOARDCATALOG WHERE DBC_UNIQUEID = $3", Ho, i, uniqueIds(i))
        Next
    End Sub

    ''' <summary>A machine (code Ho & name) of a machine type (code Ho & type, created when new).</summary>
    Public Sub Machine(ByVal name As String, ByVal type As String, Optional ByVal dept As String = "R")
        Sql("INSERT INTO EQUIPMENTTYPE VALUES ($1 || $2, $1 || ' ' || $2, $2, $3) ON CONFLICT DO NOTHING", Ho, type, dept)
        Sql("INSERT INTO EQUIPMENT VALUES ($1 || $2, $1 || ' ' || $2, $2, $1 || $3, $1)", Ho, name, type)
    End Sub

    ''' <summary>Orders on a machine, daysAgo before the database's current date, by doctor for procedure.</summary>
    Public Sub Orders(ByVal count As Integer, ByVal daysAgo As Integer, ByVal machine As String, Optional ByVal cost As Decimal = 100,
                      Optional ByVal doctor As String = "Doc", Optional ByVal procedure As String = "Proc")
        Sql("INSERT INTO DOCTOR VALUES ($1 || $2, 'Dr ' || $2) ON CONFLICT DO NOTHING", Ho, doctor)
        Sql("INSERT INTO PROCEDURES VALUES ($1 || $2, 'Name ' || $2, $2) ON CONFLICT DO NOTHING", Ho, procedure)
        Sql("INSERT INTO RADORDER (HOCODE, ORD_DATE, EQ_CODE, PD_CODE, DOC_CODE, ORD_COST) " &
            "SELECT $1, current_date - $2, $1 || $3, $1 || $4, $1 || $5, $6 FROM generate_series(1, $7)", Ho, daysAgo, machine, procedure, doctor, cost, count)
    End Sub

    Public Function SignIn() As String
        Return Client.GetStringAsync(Url & "/Login.aspx?UserCode=user&HoCode=" & Ho).Result
    End Function

    ''' <summary>The page method's answer (the "d" of its JSON).</summary>
    Public Function Method(ByVal name As String, ByVal json As String) As String
        Dim answer = Client.PostAsync(Dashboard & "/" & name, New StringContent(json, Text.Encoding.UTF8, "application/json")).Result
        Return Text.Json.JsonDocument.Parse(answer.Content.ReadAsStringAsync().Result).RootElement.GetProperty("d").GetString()
    End Function
End Class
