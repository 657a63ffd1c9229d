Namespace Cylaza.Mediware.CAS.Domain
    Partial Public Class PharmacyStoreBLL

        ''' <summary>
        ''' Pending order-marking lines of one supplier in one store (lines not yet made into a purchase
        ''' order), grouped by outlet, with the supplier's name, address and contact on every row.
        ''' </summary>
        Public Function LoadpurchaseforPrint(ByVal sucode As String, ByVal counter As String) As DataTable
            Return StoreDb.Query(
                "SELECT s.SUC_NAME, NULLIF(CONCAT_WS(', ', s.SUC_ADD1, s.SUC_ADD2), '') AS address1, " &
                "NULLIF(CONCAT_WS(', ', s.SUC_ADD3, s.SUC_ADD4), '') AS address2, " &
                "NULLIF(CONCAT_WS(' ', s.SUC_PERSON, COALESCE(s.SUC_PHONE, s.SUC_MOBILE)), '') AS contact, " &
                "m.OU_CODE, o.OUC_DESC, i.ITC_DESC, m.ORN_QOH, m.ORN_PHQOH AS orn_phqoh, m.ORN_MANUAL, m.ORN_FREE AS ORN_Free, m.ORN_RATE AS PDN_RATE " &
                "FROM pordermarking m " &
                "LEFT JOIN supplier s ON s.SU_CODE = m.SU_CODE " &
                "LEFT JOIN outlet o ON o.OU_CODE = m.OU_CODE " &
                "LEFT JOIN item i ON i.IT_CODE = m.IT_CODE " &
                "WHERE m.SU_CODE = @p0 AND m.PSC_CODE = @p1 AND m.POC_SLNO IS NULL " &
                "ORDER BY m.OU_CODE, m.OR_DATE, m.OR_SLNO, m.ORN_LINE", sucode, counter)
        End Function

        ''' <summary>
        ''' Supplier-wise pending orders: order-marking lines not yet made into a purchase order, marked
        ''' from fdate to tdate (whole days, both included), grouped by supplier. val, when given, keeps
        ''' one supplier code; blank or missing means all suppliers.
        ''' </summary>
        Public Function GetSupplierwiseDetails(ByVal fdate As Date, ByVal tdate As Date, ByVal val As String) As DataTable
            Return StoreDb.Query(
                "SELECT COALESCE(s.SUC_NAME, m.SU_CODE) AS SUC_NAME, DATE_FORMAT(m.OR_DATE, '%d/%m/%Y') AS OR_DATE, c.MCC_ALIAS, i.ITC_DESC, m.ORN_MANUAL " &
                "FROM pordermarking m " &
                "LEFT JOIN supplier s ON s.SU_CODE = m.SU_CODE " &
                "LEFT JOIN item i ON i.IT_CODE = m.IT_CODE " &
                "LEFT JOIN medcategory c ON c.MC_CODE = i.MC_CODE " &
                "WHERE m.POC_SLNO IS NULL AND m.OR_DATE >= @p0 AND m.OR_DATE < @p1 + INTERVAL 1 DAY " &
                "AND (COALESCE(@p2, '') = '' OR m.SU_CODE = @p2) " &
                "ORDER BY COALESCE(s.SUC_NAME, m.SU_CODE), m.SU_CODE, m.OR_DATE, i.ITC_DESC", fdate.Date, tdate.Date, val)
        End Function

    End Class
End Namespace
