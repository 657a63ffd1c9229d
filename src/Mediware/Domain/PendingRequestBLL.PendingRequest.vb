Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>Requisitions (indents) of the outlets to a store that are not yet fully issued (tables of src/App_Data/StoreDb.sql).</summary>
    Partial Public Class PendingRequestBLL

        ''' <summary>
        ''' The requisitions to the store dated from fromDate to toDate (whole days) that have a line not
        ''' fully issued: SRC_SLNO, SR_NO, SRD_DATE, SRC_REQuest (requested by), STC_DESC (the store),
        ''' OUC_DESC (the outlet asking). outletCode and requisitionNo, when not empty, narrow the list.
        ''' </summary>
        Public Function PendingRequestFetch(ByVal storeCode As String, ByVal fromDate As Date, ByVal toDate As Date,
                                           ByVal outletCode As String, ByVal requisitionNo As String) As DataTable
            Return StoreDb.Query(
                "SELECT rq.SRC_SLNO, rq.SR_NO, rq.SRD_DATE, rq.SRC_REQUEST AS SRC_REQuest, sc.PSC_DESC AS STC_DESC, o.OUC_DESC" &
                " FROM storerequisition rq LEFT JOIN storecounter sc ON sc.PSC_CODE = rq.PSC_CODE" &
                " LEFT JOIN outlet o ON o.OU_CODE = rq.OU_CODE" &
                " WHERE rq.PSC_CODE = @p0 AND rq.SRD_DATE >= @p1 AND rq.SRD_DATE < @p2 + INTERVAL 1 DAY" &
                " AND (COALESCE(@p3, '') = '' OR rq.OU_CODE = @p3) AND (COALESCE(@p4, '') = '' OR rq.SR_NO = @p4)" &
                " AND EXISTS (SELECT 1 FROM storerequisitiondetail rl WHERE rl.SRC_SLNO = rq.SRC_SLNO" &
                " AND COALESCE(rl.SRN_QTY, 0) > " & PharmacyStoreBLL.LineIssuedSoFar & ")" &
                " ORDER BY rq.SRD_DATE, rq.SR_NO", storeCode, fromDate.Date, toDate.Date, outletCode, requisitionNo)
        End Function

        ''' <summary>
        ''' The lines of a requisition in entry order: IT_CODE, itc_desc, UOM (No., Pack or Box), SRN_QTY
        ''' (the quantity asked, in that unit) and SRD_DATE (the requisition's date).
        ''' </summary>
        Public Function GetRequistionItemRemarks(ByVal requisitionSlNo As String) As DataTable
            Return StoreDb.Query(
                "SELECT rl.IT_CODE, it.ITC_DESC AS itc_desc," &
                " CASE rl.SRC_UOMTYPE WHEN 'N' THEN 'No.' WHEN 'S' THEN 'Pack' WHEN 'B' THEN 'Box' ELSE '' END AS UOM," &
                " COALESCE(rl.SRN_UOMQTY, rl.SRN_QTY) + 0e0 AS SRN_QTY, rq.SRD_DATE" &
                " FROM storerequisitiondetail rl JOIN storerequisition rq ON rq.SRC_SLNO = rl.SRC_SLNO" &
                " LEFT JOIN item it ON it.IT_CODE = rl.IT_CODE" &
                " WHERE rl.SRC_SLNO = @p0 ORDER BY rl.SRN_LINENO", requisitionSlNo)
        End Function
    End Class
End Namespace
