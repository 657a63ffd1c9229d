Namespace Cylaza.Mediware.CAS.Domain
    Partial Public Class PharmacyStoreBLL

        ''' <summary>The currency name (CURRANCY, e.g. Rupees) and its coin (COINNOTATION, e.g. Paise), one row.</summary>
        Public Function GetCurrency() As DataTable
            Return New HospitalBLL().getcurrency("")
        End Function

    End Class
End Namespace
