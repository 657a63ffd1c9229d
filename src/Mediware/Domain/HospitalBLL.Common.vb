Namespace Cylaza.Mediware.CAS.Domain
    Partial Public Class HospitalBLL
        ''' <summary>The hospital row: name, address, contact, registration numbers and decimal settings.</summary>
        Public Function RetrieveAsDt() As DataTable
            ' ORDER BY HO_CODE LIMIT 1 returns at most one row, the lowest code, or none when the
            ' table is empty; the other single-hospital queries pick their row the same way, so
            ' their settings agree.
            Return StoreDb.Query("SELECT HO_CODE, HospitalName, HospitalAddress1, HospitalAddress2, HospitalAddress3, HospitalAddress4, " &
                                 "HospitalPhone, HospitalEmail, GSTIN, HOC_CINNUMBER, MHC_HOSPANNUMBER, HOC_REGTYPE, HOC_TINNO, " &
                                 "HON_DECIMAL, HON_INVENTORYDECIMAL FROM hospital ORDER BY HO_CODE LIMIT 1")
        End Function
    End Class
End Namespace
