Namespace Cylaza.Mediware.CAS.Domain
    Partial Public Class MultiHospitalBLL
        ''' <summary>The multi-hospital rows that match the criteria (e.g. MH_Code = code).</summary>
        Public Function RetrieveAsDt(ByVal cnd As Criteria) As DataTable
            Dim values As List(Of Object) = Nothing
            Dim where As String = cnd.WhereClause(values)
            Return StoreDb.Query("SELECT MH_CODE, MultiHospitalName FROM multihospital" & where & " ORDER BY MH_CODE", values.ToArray())
        End Function
    End Class
End Namespace
