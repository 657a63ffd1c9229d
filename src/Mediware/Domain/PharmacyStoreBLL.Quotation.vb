Namespace Cylaza.Mediware.CAS.Domain
    Partial Public Class PharmacyStoreBLL

        ''' <summary>Header of one quotation (QuotationPrinting): number, date, supplier, type T/P, representative, expiry.</summary>
        Public Function GetQutationMaster(ByVal qtcode As String) As DataTable
            Return StoreDb.Query(
                "SELECT q.QU_NO, q.QUD_DATE, s.SUC_NAME, q.QUC_TYPE, q.QUC_DESC, q.QUD_EXPIRY " &
                "FROM quotationmast q LEFT JOIN supplier s ON s.SU_CODE = q.SU_CODE " &
                "WHERE q.QU_SLNO = @p0", qtcode)
        End Function

        ''' <summary>Items of one quotation in line order (QuotationPrinting).</summary>
        Public Function getQutationDetail(ByVal qtcode As String) As DataTable
            Return StoreDb.Query(
                "SELECT i.ITC_DESC, m.MFC_NAME AS MFC_DESC, c.MCC_ALIAS, d.QUN_QTY, d.QUN_FREEQTY, d.QUN_RATE, d.QUN_MRP, " &
                "t.TXC_ALIAS, d.QUN_TAXAMT, d.QUN_DISPER, d.QUN_DISAMT AS DiscAmount " &
                "FROM quotationdetl d " &
                "LEFT JOIN item i ON i.IT_CODE = d.IT_CODE " &
                "LEFT JOIN manufacturer m ON m.MF_CODE = i.MF_CODE " &
                "LEFT JOIN medcategory c ON c.MC_CODE = i.MC_CODE " &
                "LEFT JOIN tax t ON t.TX_CODE = d.TX_CODE " &
                "WHERE d.QU_SLNO = @p0 ORDER BY d.QUN_LINE", qtcode)
        End Function

        ''' <summary>
        ''' Items of quotation enquiries, one row per item with the enquiry header repeated
        ''' (LoadQutationEnquiry). wherestr is the caller's fragment ("AND quotenquirymast.QEC_SLNO = '...'"),
        ''' appended as given.
        ''' </summary>
        Public Function GetEnquiryDetails(ByVal wherestr As String) As DataTable
            Return StoreDb.Query(
                "SELECT quotenquirymast.QE_NO, quotenquirymast.QED_DATE, s.SUC_NAME, quotenquirymast.SU_CODE, " &
                "i.ITC_DESC, d.QEN_QTY AS QTY, u.UNC_DESC AS qtyType " &
                "FROM quotenquirymast " &
                "JOIN quotenquirydetl d ON d.QEC_SLNO = quotenquirymast.QEC_SLNO " &
                "LEFT JOIN supplier s ON s.SU_CODE = quotenquirymast.SU_CODE " &
                "LEFT JOIN item i ON i.IT_CODE = d.IT_CODE " &
                "LEFT JOIN unit u ON u.UN_CODE = i.UN_CODE " &
                "WHERE 1 = 1 " & wherestr &
                " ORDER BY quotenquirymast.QEC_SLNO, d.QEN_LINE")
        End Function

        ''' <summary>Header of one quotation for the manufacturer-/supplier-wise print: number, date, supplier name, manufacturer code.</summary>
        Public Function GetManufAndSupplierWiseQutationMasterData(ByVal Slno As String) As DataTable
            Return StoreDb.Query(
                "SELECT q.QU_NO, q.QUD_DATE, s.SUC_NAME, q.QUC_MFCODE " &
                "FROM quotationmast q LEFT JOIN supplier s ON s.SU_CODE = q.SU_CODE " &
                "WHERE q.QU_SLNO = @p0", Slno)
        End Function

        ''' <summary>
        ''' Items of one quotation for the manufacturer-/supplier-wise print, numbered from 1 (SLNO);
        ''' Value is the line amount, quantity times net unit rate.
        ''' </summary>
        Public Function GetManufAndSupplierWiseQutationDetailData(ByVal SlNo As String) As DataTable
            Return StoreDb.Query(
                "SELECT CAST(ROW_NUMBER() OVER (ORDER BY d.QUN_LINE) AS SIGNED) AS SLNO, i.ITC_DESC, d.QUN_QTY, d.QUN_FREEQTY, d.QUN_RATE, " &
                "d.QUN_TAXAMT, d.QUN_DISAMT, d.QUN_NETUNITRATE, ROUND(d.QUN_QTY * d.QUN_NETUNITRATE, 2) AS Value " &
                "FROM quotationdetl d LEFT JOIN item i ON i.IT_CODE = d.IT_CODE " &
                "WHERE d.QU_SLNO = @p0 ORDER BY d.QUN_LINE", SlNo)
        End Function

        ''' <summary>Name, address, e-mail and phone of one manufacturer.</summary>
        Public Function GetManuf(ByVal mfcode As Object) As DataTable
            Return StoreDb.Query(
                "SELECT MFC_NAME AS MFC_DESC, MFC_ADD1, MFC_ADD2, MFC_ADD3, MFC_ADD4, MFC_EMAIL, MFC_PHONE " &
                "FROM manufacturer WHERE MF_CODE = @p0", mfcode)
        End Function

    End Class
End Namespace
