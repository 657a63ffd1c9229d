Namespace Cylaza.Mediware.CAS.Domain
    Partial Public Class PharmacyStoreBLL

        ''' <summary>
        ''' The damage entry slno of store counter counter: one row per line, in line order, with the
        ''' store name (STC_DESC) and entry date (DMD_DATE) on each row. The expiry date comes as
        ''' dd/MM/yyyy text, since the print shows it as it is. No row when there is no such entry.
        ''' </summary>
        Public Function LoadDamageEntryforPrint(ByVal slno As String, ByVal counter As String) As DataTable
            Return StoreDb.Query(
                "SELECT sc.PSC_DESC AS STC_DESC, m.DMD_DATE, m.DM_NO, c.MCC_ALIAS, i.ITC_DESC AS itc_desc, d.ITC_BATCHNO," &
                " DATE_FORMAT(d.ITD_EXPDATE, '%d/%m/%Y') AS ITD_EXPDATE, d.DAN_QTY, CAST(d.ITN_PRATE AS DECIMAL(14,2)) AS ITN_PRATE, d.DAN_AMOUNT" &
                " FROM damagemaster m" &
                " JOIN damagedetail d ON d.DMC_SLNO = m.DMC_SLNO" &
                " LEFT JOIN storecounter sc ON sc.PSC_CODE = m.PSC_CODE" &
                " LEFT JOIN item i ON i.IT_CODE = d.IT_CODE" &
                " LEFT JOIN medcategory c ON c.MC_CODE = i.MC_CODE" &
                " WHERE m.DMC_SLNO = @p0 AND m.PSC_CODE = @p1" &
                " ORDER BY d.DAN_LINE", slno, counter)
        End Function

    End Class
End Namespace
