Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>
    ''' Store issues: the issue slips (against a requisition "S", direct "D", store to store "SS") and
    ''' the delivery challan. Tables: storeissue, storeissuedetail, storerequisition(detail), outlet,
    ''' item with medcategory, manufacturer and rack (src/App_Data/StoreDb.sql).
    ''' </summary>
    Partial Public Class PharmacyStoreBLL

        ' The issued item of a line (iit) with its category, manufacturer and rack.
        Private Const IssuedItemJoins As String =
            " LEFT JOIN item iit ON iit.IT_CODE = d.IT_CODE" &
            " LEFT JOIN medcategory mc ON mc.MC_CODE = iit.MC_CODE" &
            " LEFT JOIN manufacturer mf ON mf.MF_CODE = iit.MF_CODE" &
            " LEFT JOIN rack rk ON rk.RK_CODE = iit.RK_CODE"

        ' Row set of a direct or store-to-store issue line (the page's GetStoreIssueDetails). {0} is the parameter that
        ' holds the price flag: "M" prices the amount at MRP, anything else at the purchase rate.
        ' A line whose category has no batch flag counts as not kept by batch, as on the request prints.
        Private Const DirectLineColumns As String =
            " d.SIN_QTY AS ISSUEDQTY, iit.ITC_ALIAS, mc.MCC_DESC AS MEDCAT, iit.ITC_DESC AS ITEMNAME, mf.MFC_NAME AS MFC_DESC," &
            " d.ITD_BATCHNO AS BATCHNO, COALESCE(mc.MCC_BATCHRQD, 'N') AS BATCHRQD, d.ITD_EXPDATE AS EXPDATE," &
            " d.SIN_REQQTY + 0e0 AS REQQTY, d.SIC_UOMTYPE, rk.RKC_DESC, d.SIN_UOMQTY, d.SIN_REQQTY - d.SIN_QTY AS BALQTY," &
            " d.ITN_MRP AS MRP, d.ITN_PRATE, d.ITN_ORIGINALMRP," &
            " d.SIN_QTY * IF({0} = 'M', d.ITN_MRP, d.ITN_PRATE) AS AMOUNT, si.SIC_INDENTNO AS INDENTNO"

        ' Quantity of a requisition line issued so far, over every issue made against the requisition.
        Friend Const LineIssuedSoFar As String =
            "(SELECT COALESCE(SUM(x.SIN_QTY), 0) FROM storeissuedetail x JOIN storeissue xs ON xs.SIC_SLNO = x.SIC_SLNO" &
            " WHERE xs.SRC_SLNO = rl.SRC_SLNO AND x.SRN_LINENO = rl.SRN_LINENO)"

        ' Financial year (April to March) of the issue date, e.g. "2026-2027".
        Private Const FinYearColumn As String =
            " CONCAT(YEAR(si.SID_DATE) - IF(MONTH(si.SID_DATE) < 4, 1, 0), '-', YEAR(si.SID_DATE) + IF(MONTH(si.SID_DATE) < 4, 0, 1)) AS FinYear"

        ' The challan's rate of a line (tax tx): "rate@0@discount%@0@GST%@SGST%@CGST%@IGST%", GST half SGST, half CGST.
        Private Const PurRateColumn As String =
            " CONCAT_WS('@', COALESCE(d.ITN_PRATE, 0), 0, COALESCE(d.SIN_DISPER, 0), 0, COALESCE(tx.TXN_PURPER, 0)," &
            " COALESCE(tx.TXN_PURPER, 0) / 2, COALESCE(tx.TXN_PURPER, 0) / 2, 0) AS PurRate"

        ' Rows of an issue against a requisition (GetStoreIssueDetailsFromRequest, GetDeliveryChellan): one 'Y' row per issued batch and
        ' one 'N' row per requisition line that still has a balance, all keyed by the requested item
        ' (ITEMNAME, ITC_ALIAS) and the issued item (ISSITEM, ISSITALIAS). {0} adds columns to the
        ' 'Y' rows, {1} the same columns to the 'N' rows. Parameter @p0 = issue serial.
        Private Const RequestRows As String =
            "SELECT 'Y' AS Issued, rit.ITC_DESC AS ITEMNAME, rit.ITC_ALIAS, d.SIN_QTY AS ISSUEDQTY, COALESCE(rl.SRN_QTY, 0) AS REQQTY," &
            " mc.MCC_DESC AS MEDCAT, mf.MFC_NAME AS MFC_DESC, rk.RKC_DESC, iit.ITC_DESC AS ISSITEM, iit.ITC_ALIAS AS ISSITALIAS," &
            " d.ITD_BATCHNO AS BATCHNO, mc.MCC_BATCHRQD, d.ITD_EXPDATE AS EXPDATE, rl.SRC_UOMTYPE, rl.SRN_UOMQTY + 0e0 AS SRN_UOMQTY," &
            " d.SIC_UOMTYPE, d.SIN_UOMQTY, d.ITN_ORIGINALMRP, d.ITN_MRP AS MRP, COALESCE(rl.SRN_QTY, 0) - " & LineIssuedSoFar & " AS BALQTY," &
            " d.SIN_QTY * d.ITN_MRP AS AMOUNT, rq.SR_NO AS INDENTNO, rq.SRD_DATE AS REQDATE, rq.SRC_REQUEST AS REQBY{0}" &
            " FROM storeissue si JOIN storerequisition rq ON rq.SRC_SLNO = si.SRC_SLNO" &
            " JOIN storeissuedetail d ON d.SIC_SLNO = si.SIC_SLNO" &
            " JOIN storerequisitiondetail rl ON rl.SRC_SLNO = rq.SRC_SLNO AND rl.SRN_LINENO = d.SRN_LINENO" &
            " LEFT JOIN item rit ON rit.IT_CODE = rl.IT_CODE" & IssuedItemJoins &
            " LEFT JOIN tax tx ON tx.TX_CODE = d.TX_CODE" &
            " WHERE si.SIC_SLNO = @p0" &
            " UNION ALL " &
            "SELECT 'N', rit.ITC_DESC, rit.ITC_ALIAS, 0, COALESCE(rl.SRN_QTY, 0)," &
            " mc.MCC_DESC, mf.MFC_NAME, rk.RKC_DESC, rit.ITC_DESC, rit.ITC_ALIAS," &
            " NULL, mc.MCC_BATCHRQD, NULL, rl.SRC_UOMTYPE, rl.SRN_UOMQTY + 0e0," &
            " NULL, NULL, NULL, NULL, COALESCE(rl.SRN_QTY, 0) - " & LineIssuedSoFar & "," &
            " NULL, rq.SR_NO, rq.SRD_DATE, rq.SRC_REQUEST{1}" &
            " FROM storeissue si JOIN storerequisition rq ON rq.SRC_SLNO = si.SRC_SLNO" &
            " JOIN storerequisitiondetail rl ON rl.SRC_SLNO = rq.SRC_SLNO" &
            " LEFT JOIN item rit ON rit.IT_CODE = rl.IT_CODE" &
            " LEFT JOIN medcategory mc ON mc.MC_CODE = rit.MC_CODE" &
            " LEFT JOIN manufacturer mf ON mf.MF_CODE = rit.MF_CODE" &
            " LEFT JOIN rack rk ON rk.RK_CODE = rit.RK_CODE" &
            " WHERE si.SIC_SLNO = @p0 AND COALESCE(rl.SRN_QTY, 0) > " & LineIssuedSoFar

        ''' <summary>Header of an issue of the store: SI_NO, OUC_DESC, OU_CODE, SID_DATE, SIC_ISSUEDBY, SIC_RECVDBY.</summary>
        Public Function GetStoreIssueDetails(ByVal SicSlNo As String, ByVal storeCode As String) As DataTable
            Return StoreDb.Query(
                "SELECT si.SI_NO, o.OUC_DESC, si.OU_CODE, si.SID_DATE, si.SIC_ISSUEDBY, si.SIC_RECVDBY" &
                " FROM storeissue si LEFT JOIN outlet o ON o.OU_CODE = si.OU_CODE" &
                " WHERE si.SIC_SLNO = @p0 AND si.PSC_CODE = @p1", SicSlNo, storeCode)
        End Function

        ''' <summary>Drug licence of an outlet: PHC_DLNO1..PHC_DLNO4, PHD_DLDATE.</summary>
        Public Function GetDrugLicenseNoOutlet(ByVal outletCode As String) As DataTable
            Return StoreDb.Query("SELECT PHC_DLNO1, PHC_DLNO2, PHC_DLNO3, PHC_DLNO4, PHD_DLDATE FROM outlet WHERE OU_CODE = @p0", outletCode)
        End Function

        ''' <summary>Lines of a direct issue, in entry order; priceFlag "M" prices AMOUNT at MRP, else at the purchase rate.</summary>
        Public Function GetDirectStoreIssueItemDetails(ByVal SicSlNo As String, ByVal priceFlag As String) As DataTable
            Return StoreDb.Query(
                "SELECT" & String.Format(DirectLineColumns, "@p1") &
                " FROM storeissue si JOIN storeissuedetail d ON d.SIC_SLNO = si.SIC_SLNO" & IssuedItemJoins &
                " WHERE si.SIC_SLNO = @p0 ORDER BY d.SIN_LINENO", SicSlNo, priceFlag)
        End Function

        ''' <summary>
        ''' A store-to-store issue of the store, one row per line: the header (SI_NO, STC_DESC the issuing
        ''' store, STNAME the receiving store, MHC_DESC the receiving store's hospital, SID_DATE,
        ''' SIC_ISSUEDBY, SIC_RECVDBY) with the line columns of a direct issue. priceFlag "M" prices
        ''' AMOUNT at MRP, else at the purchase rate; the header reads the same rows.
        ''' </summary>
        Public Function GetStoreToStoreIssueDetails(ByVal SicSlNo As String, ByVal storeCode As String, ByVal priceFlag As String) As DataTable
            Return StoreDb.Query(
                "SELECT si.SI_NO, fs.PSC_DESC AS STC_DESC, ts.PSC_DESC AS STNAME, mh.MultiHospitalName AS MHC_DESC," &
                " si.SID_DATE, si.SIC_ISSUEDBY, si.SIC_RECVDBY," & String.Format(DirectLineColumns, "@p2") &
                " FROM storeissue si JOIN storeissuedetail d ON d.SIC_SLNO = si.SIC_SLNO" & IssuedItemJoins &
                " LEFT JOIN storecounter fs ON fs.PSC_CODE = si.PSC_CODE" &
                " LEFT JOIN storecounter ts ON ts.PSC_CODE = si.TO_PSC_CODE" &
                " LEFT JOIN multihospital mh ON mh.MH_CODE = ts.PSC_MHCODE" &
                " WHERE si.SIC_SLNO = @p0 AND si.PSC_CODE = @p1 ORDER BY d.SIN_LINENO", SicSlNo, storeCode, priceFlag)
        End Function

        ''' <summary>Lines of an issue against a requisition, as a direct issue's, with the requested quantity and REQDATE; AMOUNT at MRP.</summary>
        Public Function GetStoreIssueItemDetails(ByVal SicSlNo As String) As DataTable
            Return StoreDb.Query(
                "SELECT d.SIN_QTY AS ISSUEDQTY, iit.ITC_ALIAS, mc.MCC_DESC AS MEDCAT, iit.ITC_DESC AS ITEMNAME, mf.MFC_NAME AS MFC_DESC," &
                " d.ITD_BATCHNO AS BATCHNO, COALESCE(mc.MCC_BATCHRQD, 'N') AS BATCHRQD, d.ITD_EXPDATE AS EXPDATE," &
                " rl.SRN_QTY + 0e0 AS REQQTY, d.SIC_UOMTYPE, rk.RKC_DESC, d.SIN_UOMQTY, rl.SRN_QTY - " & LineIssuedSoFar & " AS BALQTY," &
                " d.ITN_MRP AS MRP, d.ITN_PRATE, d.ITN_ORIGINALMRP, d.SIN_QTY * d.ITN_MRP AS AMOUNT," &
                " rq.SR_NO AS INDENTNO, rq.SRD_DATE AS REQDATE" &
                " FROM storeissue si JOIN storeissuedetail d ON d.SIC_SLNO = si.SIC_SLNO" & IssuedItemJoins &
                " LEFT JOIN storerequisition rq ON rq.SRC_SLNO = si.SRC_SLNO" &
                " LEFT JOIN storerequisitiondetail rl ON rl.SRC_SLNO = si.SRC_SLNO AND rl.SRN_LINENO = d.SRN_LINENO" &
                " WHERE si.SIC_SLNO = @p0 ORDER BY d.SIN_LINENO", SicSlNo)
        End Function

        ''' <summary>
        ''' Rows of an issue against a requisition: Issued 'Y' per issued batch, 'N' per requisition line
        ''' with a balance (ISSUEDQTY 0, BALQTY the balance); the header columns INDENTNO, REQDATE, REQBY
        ''' on every row.
        ''' </summary>
        Public Function GetStoreIssueItemDetailsFromRequest(ByVal SicSlNo As String) As DataTable
            Return StoreDb.Query(String.Format(RequestRows, "", "") & " ORDER BY ITEMNAME, ITC_ALIAS, Issued DESC, BATCHNO", SicSlNo)
        End Function

        ''' <summary>
        ''' The rows of GetStoreIssueItemDetailsFromRequest for the delivery challan, with FinYear, the
        ''' issued item's ITC_HSNCODE and PurRate = "rate@0@discount%@0@GST%@SGST%@CGST%@IGST%"
        ''' (GST from the line's tax, half SGST and half CGST). issueFrom, when given, must be the type
        ''' of the issue (storeissue.SIC_TYPE).
        ''' </summary>
        Public Function GetStoreIssueDetailsPrint(ByVal SicSlNo As String, ByVal issueFrom As String) As DataTable
            Dim yCols As String = "," & FinYearColumn & ", iit.ITC_HSNCODE," & PurRateColumn
            Dim nCols As String = "," & FinYearColumn & ", rit.ITC_HSNCODE, '0@0@0@0@0@0@0@0'"
            Return StoreDb.Query(
                "SELECT * FROM (" & String.Format(RequestRows, yCols, nCols) & ") r" &
                " WHERE COALESCE(@p1, '') = '' OR @p1 = (SELECT SIC_TYPE FROM storeissue WHERE SIC_SLNO = @p0)" &
                " ORDER BY ITEMNAME, ISSITALIAS, Issued DESC, BATCHNO", SicSlNo, issueFrom)
        End Function

        ''' <summary>
        ''' Lines of an issue to a department (delivery challan From=DEPARTMENT), in entry order, with
        ''' imd_date and im_no (the issue's date and number) and the columns of GetStoreIssueDetailsPrint.
        ''' </summary>
        Public Function GetDeptWiseIssueDetailsPrint(ByVal SicSlNo As String) As DataTable
            Return StoreDb.Query(
                "SELECT si.SID_DATE AS imd_date, si.SI_NO AS im_no," & FinYearColumn & "," &
                " 'Y' AS Issued, iit.ITC_DESC AS ISSITEM, iit.ITC_ALIAS AS ISSITALIAS, iit.ITC_HSNCODE," &
                " d.SIN_QTY AS ISSUEDQTY, COALESCE(d.SIN_REQQTY, d.SIN_QTY) AS REQQTY," &
                " d.ITD_BATCHNO AS BATCHNO, mc.MCC_BATCHRQD, d.ITD_EXPDATE AS EXPDATE," &
                PurRateColumn & "," &
                " si.SIC_INDENTNO AS INDENTNO, NULL AS REQDATE, NULL AS REQBY" &
                " FROM storeissue si JOIN storeissuedetail d ON d.SIC_SLNO = si.SIC_SLNO" & IssuedItemJoins &
                " LEFT JOIN tax tx ON tx.TX_CODE = d.TX_CODE" &
                " WHERE si.SIC_SLNO = @p0 AND si.SIC_TYPE = 'DP' ORDER BY d.SIN_LINENO", SicSlNo)
        End Function
    End Class
End Namespace
