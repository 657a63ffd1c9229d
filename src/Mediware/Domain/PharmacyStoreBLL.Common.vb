Namespace Cylaza.Mediware.CAS.Domain
    Partial Public Class PharmacyStoreBLL
        ''' <summary>GST flag (MHC_GST 'Y'/'N'), drug-licence numbers and name of a store counter.</summary>
        Public Function GetGRNbasedParameters(ByVal storeCounter As String) As DataTable
            Return StoreDb.Query("SELECT PSC_CODE, PSC_DESC, PSC_MHCODE, MHC_GST, PSC_DLNO1, PSC_DLNO2, PSC_DLNO3, PSC_DLNO4 " &
                                 "FROM storecounter WHERE PSC_CODE = @p0", storeCounter)
        End Function

        ''' <summary>Decimal places of the hospital: HON_DECIMAL (amounts), HON_INVENTORYDECIMAL (rates, quantities).</summary>
        Public Function GetInventorySettingsForHospital() As DataTable
            Return StoreDb.Query("SELECT HON_DECIMAL, HON_INVENTORYDECIMAL FROM hospital ORDER BY HO_CODE LIMIT 1")
        End Function

        ''' <summary>Parameters of a store counter: quantity decimals (PSN_GRNQTYDECIMAL), issue price flag (PSC_SIAMT 'M' = MRP), address.</summary>
        Public Function GetStoreParams(ByVal storeCounter As String) As DataTable
            Return StoreDb.Query("SELECT PSC_CODE, PSC_DESC, PSN_GRNQTYDECIMAL, PSC_SIAMT, PSN_ADDRESS1, PSN_ADDRESS2, PSN_ADDRESS3, PSN_ADDRESS4 " &
                                 "FROM storecounter WHERE PSC_CODE = @p0", storeCounter)
        End Function

        ''' <summary>
        ''' One supplier: by code when mode is "T", otherwise by name (spaces ignored, since one caller
        ''' spaces out "&amp;" in the name). The store counter does not narrow the search.
        ''' </summary>
        Public Function GetSupplier(ByVal storeCounter As Object, ByVal supplier As Object, ByVal mode As String) As DataTable
            Dim byCode As Boolean = Convert.ToString(mode).Trim().ToUpper() = "T"
            Return StoreDb.Query("SELECT SU_CODE, SUC_NAME, SUC_ADD1, SUC_ADD2, SUC_ADD3, SUC_ADD4, SUC_PHONE, SUC_MOBILE, SUC_FAX, " &
                                 "SUC_GSTIN, SUC_EMAIL, SUC_PANNO, SUC_PERSON FROM supplier WHERE " &
                                 If(byCode, "SU_CODE = @p0", "REPLACE(SUC_NAME, ' ', '') = REPLACE(@p0, ' ', '')") &
                                 " ORDER BY SU_CODE LIMIT 1", Convert.ToString(supplier))
        End Function

        ''' <summary>Registration type of the hospital ("U" spells amounts through NumberToWords below).</summary>
        Public Function GetRegType() As String
            Return Convert.ToString(StoreDb.Scalar("SELECT HOC_REGTYPE FROM hospital ORDER BY HO_CODE LIMIT 1")).Trim()
        End Function

        ''' <summary>
        ''' An amount in words from its whole digits and its decimal-fraction digits ("1250" and "5" is
        ''' 1250.50; "1120" and "00" is 1120), rounded to two places, with the currency and coin names of
        ''' the currency table: "One Thousand Two Hundred Fifty Rupees and Fifty Paise Only".
        ''' </summary>
        Public Function NumberToWords(ByVal whole As String, ByVal fraction As String, ByVal regType As String) As String
            Dim amount As Decimal = Decimal.Parse(If(String.IsNullOrWhiteSpace(whole), "0", whole.Trim()) & "." &
                                                  If(String.IsNullOrWhiteSpace(fraction), "0", fraction.Trim()),
                                                  Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture)
            Dim dt As DataTable = GetCurrency()
            Dim currency As String = If(dt.Rows.Count > 0, Convert.ToString(dt.Rows(0)("CURRANCY")), "")
            Dim coin As String = If(dt.Rows.Count > 0, Convert.ToString(dt.Rows(0)("COINNOTATION")), "")
            Return New GenFunction().NumberToWords(amount, 2, currency, coin)
        End Function

        ''' <summary>Store parameters of a store counter with the hospital's inventory decimals.</summary>
        Public Function LoadCommonParameters(ByVal storeCounter As String, ByVal hoCode As String) As StoreParameterDto
            Dim dt As DataTable = StoreDb.Query("SELECT s.PSC_PORDER_APPROVEDBY, s.PSN_ADDRESS1, s.PSN_ADDRESS2, s.PSN_ADDRESS3, s.PSN_ADDRESS4, " &
                                                "h.HON_INVENTORYDECIMAL FROM hospital h LEFT JOIN storecounter s ON s.PSC_CODE = @p0 " &
                                                "ORDER BY h.HO_CODE LIMIT 1", storeCounter)
            Dim dto As New StoreParameterDto()
            If dt.Rows.Count = 0 Then Return dto
            Dim r As DataRow = dt.Rows(0)
            dto.PSC_PORDER_APPROVEDBY = If(IsDBNull(r("PSC_PORDER_APPROVEDBY")), Nothing, CStr(r("PSC_PORDER_APPROVEDBY")))
            dto.PSN_ADDRESS1 = If(IsDBNull(r("PSN_ADDRESS1")), Nothing, CStr(r("PSN_ADDRESS1")))
            dto.PSN_ADDRESS2 = If(IsDBNull(r("PSN_ADDRESS2")), Nothing, CStr(r("PSN_ADDRESS2")))
            dto.PSN_ADDRESS3 = If(IsDBNull(r("PSN_ADDRESS3")), Nothing, CStr(r("PSN_ADDRESS3")))
            dto.PSN_ADDRESS4 = If(IsDBNull(r("PSN_ADDRESS4")), Nothing, CStr(r("PSN_ADDRESS4")))
            dto.HON_INVENTORYDECIMAL = If(IsDBNull(r("HON_INVENTORYDECIMAL")), 2, CInt(r("HON_INVENTORYDECIMAL")))
            Return dto
        End Function

        ''' <summary>Drug-licence numbers of a store counter, their date, and LICNO: the numbers joined by ", ".</summary>
        Public Function GetDrugLicenseNo(ByVal storeCounter As String) As DataTable
            Return StoreDb.Query("SELECT PSC_DLNO1, PSC_DLNO2, PSC_DLNO3, PSC_DLNO4, PSD_DLDATE, " &
                                 "NULLIF(CONCAT_WS(', ', NULLIF(TRIM(PSC_DLNO1), ''), NULLIF(TRIM(PSC_DLNO2), ''), NULLIF(TRIM(PSC_DLNO3), ''), NULLIF(TRIM(PSC_DLNO4), '')), '') AS LICNO " &
                                 "FROM storecounter WHERE PSC_CODE = @p0", storeCounter)
        End Function

        ''' <summary>The hospital's TIN; "" when none.</summary>
        Public Function GetTinNumber() As String
            Return Convert.ToString(StoreDb.Scalar("SELECT HOC_TINNO FROM hospital ORDER BY HO_CODE LIMIT 1")).Trim()
        End Function

        ''' <summary>A store counter of the hospital (the last two arguments are not used by any caller: always "").</summary>
        Public Function GetStore(ByVal hoCode As String, ByVal storeCounter As String, ByVal arg3 As String, ByVal arg4 As String) As DataTable
            Return StoreDb.Query("SELECT PSC_CODE, PSC_DESC, PSC_MHCODE, MHC_GST FROM storecounter " &
                                 "WHERE PSC_CODE = @p1 AND COALESCE(PSC_MHCODE, @p0) = @p0", hoCode, storeCounter)
        End Function
    End Class
End Namespace
