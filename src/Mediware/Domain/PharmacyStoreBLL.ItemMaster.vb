Namespace Cylaza.Mediware.CAS.Domain
    Partial Public Class PharmacyStoreBLL

        ''' <summary>
        ''' The item master of one item for the enquiry print: type, groups, unit, flags (Y/N), prices,
        ''' sales tax, primary store and generic name. The item master is the hospital's, so StoreCode
        ''' does not narrow it.
        ''' </summary>
        Public Function GetItemMasterEnquiry(ByVal ItemCode As String, ByVal StoreCode As String) As DataTable
            Return StoreDb.Query(
                "SELECT i.IT_CODE AS ITEMCODE, i.ITC_DESC AS ITEMDESC, i.IY_CODE AS ITEMTYPESHORT, ty.IYC_DESC AS ITEMTYPE, " &
                "i.MJ_CODE AS MAJORCODESHORT, mj.MJC_DESC AS MAJORCODE, i.MN_CODE AS MINORCODESHORT, mn.MNC_DESC AS MINORCODE, " &
                "u.UNC_DESC, TRIM(i.ITC_NARCOTIC) AS NARCOTICDRUG, TRIM(i.ITC_BATCHREQ) AS BATCHREQUIRED, i.ITC_VED AS VED, " &
                "TRIM(i.ITC_ACTIVE) AS ACTIVESTATUS, i.ITN_SELLPRICE AS SELLPRICE, i.ITN_PURPRICE AS PURPRICE, i.ITN_SALESTAX AS SALESTAX, " &
                "ps.PSC_DESC AS PRIMARYSTORE, TRIM(i.ITC_STOCKABLE) AS STOCKABLE, g.CMC_DESC " &
                "FROM item i " &
                "LEFT JOIN itemtype ty ON ty.IY_CODE = i.IY_CODE " &
                "LEFT JOIN itemmajorgroup mj ON mj.MJ_CODE = i.MJ_CODE " &
                "LEFT JOIN itemminorgroup mn ON mn.MN_CODE = i.MN_CODE " &
                "LEFT JOIN unit u ON u.UN_CODE = i.UN_CODE " &
                "LEFT JOIN storecounter ps ON ps.PSC_CODE = i.ITC_PRIMARYSTORE " &
                "LEFT JOIN genericname g ON g.CM_CODE = i.CM_CODE " &
                "WHERE i.IT_CODE = @p0", ItemCode)
        End Function

    End Class
End Namespace
