''' <summary>
''' The shared rows every job rests on: the hospital, multi-hospital H1, store counters ST1 (GST) and
''' ST2 (no GST), the currency names, supplier H0-SUP, a unit, a manufacturer, a tax and user U1
''' (the stand-in's user) with a designation. Tests call Seed.Common() first; it seeds once per run.
''' Each table is deleted-then-inserted inside one transaction, so a test running in parallel never
''' sees it empty.
''' </summary>
Public Module Seed
    ''' <summary>
    ''' The session that PrintClient fills at sign-in carries the same hospital name, so the header
    ''' text a test looks for is the same whether the page takes it from the session or from this
    ''' row.
    ''' </summary>
    Public Const HospitalName As String = "Test General Hospital"
    Public Const MultiHospitalName As String = "Test General Hospital Unit One"
    ''' <summary>
    ''' CommonTests puts this code on its purchase return, so the print joins to the supplier row
    ''' seeded here.
    ''' </summary>
    Public Const SupplierCode As String = "H0-SUP"
    Public Const SupplierName As String = "H0 Pharma Distributors"
    ''' <summary>A 1x1 PNG, the signature image of user U1.</summary>
    Public ReadOnly Signature As Byte() = Convert.FromBase64String(
        "iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mNkYPhfDwAChwGA60e6kgAAAABJRU5ErkJggg==")

    ''' <summary>
    ''' _lock guards _done so that test classes running in parallel seed only once per process. A
    ''' second caller waits for the first to finish and then returns at once.
    ''' </summary>
    Private ReadOnly _lock As New Object()
    Private _done As Boolean

    Public Sub Common()
        SyncLock _lock
            ' Returning inside SyncLock still releases the lock.
            If _done Then Return
            ' This delete has no WHERE clause, so afterwards the table holds only the H1 row. Its
            ' decimals are 2 and 2; PurchaseOrderDecimalTests raises HON_INVENTORYDECIMAL to 3 and
            ' sets it back afterwards.
            Replace("DELETE FROM hospital",
                    "INSERT INTO hospital (HO_CODE, HospitalName, HospitalAddress1, HospitalAddress2, HospitalAddress3, HospitalAddress4, " &
                    "HospitalPhone, HospitalEmail, GSTIN, HOC_CINNUMBER, MHC_HOSPANNUMBER, HOC_REGTYPE, HON_DECIMAL, HON_INVENTORYDECIMAL, " &
                    "HOC_TINNO, HOC_CENTRALSTORE) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15)",
                    "H1", HospitalName, "12 Park Road", "Civil Lines", "Kochi", "Kerala 682001", "0484-2345678", "info@testgeneral.example",
                    "32AAACT1234F1Z5", "U85110KL2000PTC012345", "AAACT1234F", "U", 2, 2, "32010203040", "N")
            Replace("DELETE FROM multihospital WHERE MH_CODE = @p0",
                    "INSERT INTO multihospital (MH_CODE, MultiHospitalName) VALUES (@p0, @p1)", "H1", MultiHospitalName)
            ' ST1 is the GST store with two licence numbers. ST2 has no GST, no second licence and
            ' no second address line, so prints for ST2 show those fields empty.
            Store("ST1", "Main Store", "Y", "DL-20B-101", "DL-21B-102", "Main Store, Ground Floor", "Block A")
            Store("ST2", "Sub Store", "N", "DL-20B-201", Nothing, "Sub Store, First Floor", Nothing)
            ' The whole currency table is replaced by one row. Amount-in-words texts end in these
            ' names, for example "... Rupees And Twenty Five Paise Only".
            Replace("DELETE FROM currency",
                    "INSERT INTO currency (CURRANCY, COINNOTATION, CURRENCYNOTATION) VALUES (@p0, @p1, @p2)", "Rupees", "Paise", "Rs.")
            Replace("DELETE FROM supplier WHERE SU_CODE = @p0",
                    "INSERT INTO supplier (SU_CODE, SUC_NAME, SUC_ADD1, SUC_ADD2, SUC_ADD3, SUC_ADD4, SUC_PHONE, SUC_MOBILE, SUC_FAX, " &
                    "SUC_GSTIN, SUC_EMAIL, SUC_PANNO, SUC_PERSON) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12)",
                    SupplierCode, SupplierName, "45 Market Street", "Ernakulam", "Kochi", "Kerala 682011", "0484-2111222", "9876543210",
                    "0484-2111223", "32AABCH0000H1Z2", "sales@h0pharma.example", "AABCH0000H", "Anil Kumar")
            Replace("DELETE FROM unit WHERE UN_CODE = @p0",
                    "INSERT INTO unit (UN_CODE, UNC_DESC, UNC_ALIAS) VALUES (@p0, @p1, @p2)", "H0-UN", "Strip", "STR")
            Replace("DELETE FROM manufacturer WHERE MF_CODE = @p0",
                    "INSERT INTO manufacturer (MF_CODE, MFC_NAME) VALUES (@p0, @p1)", "H0-MF", "H0 Laboratories")
            Replace("DELETE FROM tax WHERE TX_CODE = @p0",
                    "INSERT INTO tax (TX_CODE, TXC_DESC, TXC_ALIAS, TXN_PURPER) VALUES (@p0, @p1, @p2, @p3)", "H0-TX", "GST 12%", "GST12", 12D)
            Replace("DELETE FROM designation WHERE DSG_CODE = @p0",
                    "INSERT INTO designation (DSG_CODE, DSG_NAME) VALUES (@p0, @p1)", "H0-DSG", "Chief Pharmacist")
            ' U1 is the code PrintClient signs in with, so "Prepared by" and preparer-signature
            ' checks read this row and its Signature image.
            Replace("DELETE FROM users WHERE USC_CODE = @p0",
                    "INSERT INTO users (USC_CODE, USC_NAME, USC_REALNAME, DSG_CODE, SIG) VALUES (@p0, @p1, @p2, @p3, @p4)",
                    "U1", "Tester", "Test User", "H0-DSG", Signature)
            ' _done is set only after every Replace has succeeded. If one of them throws, the next
            ' caller runs the whole seed again.
            _done = True
        End SyncLock
    End Sub

    ''' <summary>
    ''' Both counters point at multihospital H1 through PSC_MHCODE. PSC_PORDER_APPROVEDBY ("Purchase
    ''' Manager") is one of the texts the Type8 order test expects.
    ''' </summary>
    Private Sub Store(code As String, name As String, gst As String, dl1 As String, dl2 As String, address1 As String, address2 As String)
        Replace("DELETE FROM storecounter WHERE PSC_CODE = @p0",
                "INSERT INTO storecounter (PSC_CODE, PSC_DESC, PSC_MHCODE, MHC_GST, PSC_DLNO1, PSC_DLNO2, PSD_DLDATE, PSN_GRNQTYDECIMAL, " &
                "PSC_SIAMT, PSN_ADDRESS1, PSN_ADDRESS2, PSC_PORDER_APPROVEDBY) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11)",
                code, name, "H1", gst, dl1, dl2, New Date(2020, 4, 1), 2, "P", address1, address2, "Purchase Manager")
    End Sub

    ''' <summary>Runs the delete and the insert in one transaction (both take the same values).</summary>
    Private Sub Replace(deleteSql As String, insertSql As String, ParamArray values() As Object)
        ' Both statements share one set of @p values. The deletes use only @p0, so the key must
        ' come first among the values.
        TestDb.Exec("START TRANSACTION; " & deleteSql & "; " & insertSql & "; COMMIT;", values)
    End Sub
End Module
