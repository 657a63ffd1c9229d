Namespace Cylaza.Mediware.CAS.Domain
    Partial Public Class OPBillBLL
        ''' <summary>The hospital's currency: CURRANCY (e.g. Rupees) and COINNOTATION (e.g. Paise); no row when none is set.</summary>
        Public Function GetCurrencyAsDt() As DataTable
            Return New HospitalBLL().getcurrency("")
        End Function
    End Class
End Namespace
