Imports MySqlConnector

Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>
    ''' Runs one SQL statement against the store database named by the "StoreDb" connection string
    ''' in Web.config. Values are passed as parameters @p0, @p1, ... in the order given.
    ''' </summary>
    Friend Module StoreDb
        Function Query(ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
            Dim dt As New DataTable()
            Using con As New MySqlConnection(ConfigurationManager.ConnectionStrings("StoreDb").ConnectionString),
                  cmd As New MySqlCommand(sql, con)
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
                Next
                con.Open()
                ' Fill, not DataTable.Load: Load takes the key columns of the joined tables as the
                ' table's primary key and merges the rows of a master-detail join into one.
                Using da As New MySqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
            Return dt
        End Function

        Function Scalar(ByVal sql As String, ByVal ParamArray values() As Object) As Object
            Dim dt As DataTable = Query(sql, values)
            If dt.Rows.Count = 0 Then Return Nothing
            Return dt.Rows(0)(0)
        End Function
    End Module
End Namespace
