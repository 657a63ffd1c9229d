Namespace Cylaza.Mediware.CAS.Domain
    Partial Public Class PharmacyStoreBLL

        ''' <summary>The currency name (CURRANCY, e.g. Rupees) and its coin (COINNOTATION, e.g. Paise), one row.</summary>
        Public Function GetCurrency() As DataTable
            Return StoreDb.Query("SELECT CURRANCY, COINNOTATION FROM currency LIMIT 1")
        End Function

    End Class
End Namespace
