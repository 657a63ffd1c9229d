Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>
    ''' Conditions for a RetrieveAsDt call: each Add names a column, an operator and a value. The
    ''' conditions are joined with AND, or with the conjunction given as the fourth argument.
    ''' </summary>
    Public Class Criteria
        Friend ReadOnly Items As New List(Of String())

        Public Sub Add(ByVal column As String, ByVal op As String, ByVal value As Object, ByVal conjunction As String)
            Items.Add(New String() {column, op, Convert.ToString(value), conjunction})
        End Sub

        Public Sub Clear()
            Items.Clear()
        End Sub

        ''' <summary>The WHERE clause: columns and operators as the code gives them, values as @p0, @p1, ...</summary>
        Friend Function WhereClause(ByRef values As List(Of Object)) As String
            Dim sql As New StringBuilder()
            values = New List(Of Object)
            For Each item As String() In Items
                If sql.Length > 0 Then sql.Append(If(item(3).Trim().ToUpper() = "OR", " OR ", " AND "))
                sql.Append(item(0) & " " & item(1) & " @p" & values.Count)
                values.Add(item(2))
            Next
            Return If(sql.Length > 0, " WHERE " & sql.ToString(), "")
        End Function
    End Class
End Namespace
