Imports MySqlConnector

''' <summary>Runs the tests' own SQL against the page's database; values go in as @p0, @p1, ...</summary>
Public Module TestDb
    Public ReadOnly ConnectionString As String =
        If(Environment.GetEnvironmentVariable("STOREPRINT_DB"), "Server=127.0.0.1;Port=3306;Database=storeprint;User ID=storeprint;Password=storeprint")

    Public Sub Exec(sql As String, ParamArray values() As Object)
        Using con As New MySqlConnection(ConnectionString), cmd As New MySqlCommand(sql, con)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            con.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Inserts one row: the columns named, the values in their order.</summary>
    Public Sub Insert(table As String, cols As String, ParamArray values() As Object)
        Exec("INSERT INTO " & table & " (" & cols & ") VALUES (" &
             String.Join(",", Enumerable.Range(0, values.Length).Select(Function(i) "@p" & i)) & ")", values)
    End Sub
End Module
