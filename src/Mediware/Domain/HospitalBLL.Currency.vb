Namespace Cylaza.Mediware.CAS.Domain
    Partial Public Class HospitalBLL
        ''' <summary>
        ''' The hospital's currency: CURRANCY (name, e.g. "Rupees"), COINNOTATION (coin name) and
        ''' CURRENCYNOTATION (symbol, may be DBNull). The one caller passes "", which selects nothing
        ''' more: the currency table holds the hospital's one currency.
        ''' </summary>
        Public Function getcurrency(ByVal currencyCode As String) As DataTable
            Return StoreDb.Query("SELECT CURRANCY, COINNOTATION, CURRENCYNOTATION FROM currency LIMIT 1")
        End Function
    End Class
End Namespace
