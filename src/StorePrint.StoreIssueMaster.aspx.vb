' Fills a store issue print template by replacing bracketed placeholders with values from the
' issue record, the session and two drug licence lookups. FillStoreIssueMaster rewrites the
' caller's string in place through ByRef, so the caller receives the filled template directly.
' Licence text for the store counter and for the issuing outlet is built the same way, but it is
' inserted only when type is "D", "S" or "SS". Any exception is logged and reported to the browser
' as a print failure, and the template keeps whatever replacements ran before the failure.
Imports System
Imports System.Data
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Reflection
Imports System.Text

Partial Class Store_StorePrint
    Inherits System.Web.UI.Page


#Region "Store Issue Details  "

    ''' <summary>
    ''' Placeholders whose source field is null, or whose type test fails, are left in the text
    ''' unchanged. For example, [IssueNo] stays when SI_NO is null.
    ''' </summary>
    Public Sub FillStoreIssueMaster(ByRef _FileData As String, ByVal SicSlNo As String, Optional ByVal type As String = "")
        Try
            Dim dt As DataTable = New DataTable
            ' The lookup is scoped to the store counter held in the session.
            dt = New PharmacyStoreBLL().GetStoreIssueDetails(SicSlNo, Session("StoreCounter"))
            ' Only the first row feeds the header fields. With no rows, the template is returned
            ' untouched.
            If Not IsNothing(dt) And dt.Rows.Count > 0 Then
                _FileData = _FileData.Replace("[Store]", StrConv(Session("CounterName"), VbStrConv.Uppercase))
                If Not IsDBNull(dt.Rows(0)("SI_NO")) Then
                    _FileData = _FileData.Replace("[IssueNo]", StrConv(dt.Rows(0)("SI_NO"), VbStrConv.ProperCase))
                End If

                Dim dtlic As DataTable = New DataTable
                Dim dtlicPhar As DataTable = New DataTable
                Dim strlicence As String = ""
                Dim strlicencePhar As String = ""
                Dim StrOutletId As String = ""
                Dim Strtin As String = ""
                Dim StrtinOutlet As String = ""
                dtlic = New PharmacyStoreBLL().GetDrugLicenseNo(Session("StoreCounter"))
                If Not IsNothing(dtlic) And dtlic.Rows.Count > 0 Then
                    ' Every number after the first gets a leading comma, and a single space is
                    ' appended at the end. With DLNO1 null, DLNO2 "B2", DLNO3 null and DLNO4 "D4",
                    ' the result is ",B2,D4 ". TrimStart later strips the leading comma, but the
                    ' trailing space keeps TrimEnd from removing anything.
                    strlicence = IIf(IsDBNull(dtlic.Rows(0)("PSC_DLNO1")), "", dtlic.Rows(0)("PSC_DLNO1")) & IIf(IsDBNull(dtlic.Rows(0)("PSC_DLNO2")), "", "," & dtlic.Rows(0)("PSC_DLNO2")) & IIf(IsDBNull(dtlic.Rows(0)("PSC_DLNO3")), "", "," & dtlic.Rows(0)("PSC_DLNO3")) & IIf(IsDBNull(dtlic.Rows(0)("PSC_DLNO4")), "", "," & dtlic.Rows(0)("PSC_DLNO4")) & " "
                    Dim StrTinNumber As String = New PharmacyStoreBLL().GetTinNumber
                    If Not IsDBNull(dtlic.Rows(0)("PSD_DLDATE")) Then
                        ' This gives "DL.No.:" plus the uppercased numbers, then " DT: " and the
                        ' licence date as dd/MM/yyyy.
                        Strtin = "DL.No.:" + UCase(strlicence.TrimEnd(",").TrimStart(",")) + " DT: " + New GenFunction().GetDateString(dtlic.Rows(0)("PSD_DLDATE"), "dd/MM/yyyy")
                    Else
                        Strtin = "DL.No.:" + UCase(strlicence.TrimEnd(",").TrimStart(","))
                    End If
                    ' The Tin number is appended only when a store licence row exists, because
                    ' this check sits inside that branch.
                    If (StrTinNumber <> "") Then
                        Strtin = Strtin + " Tin No.:" + UCase(StrTinNumber)
                    End If
                End If
                ' Strtin is still empty when no licence row was found, so the placeholder is
                ' blanked instead of filled.
                If type = "D" Or type = "S" Or type = "SS" Then
                    If (Strtin <> "") Then
                        ' Uppercasing runs before the entity replacements, so the inserted
                        ' "&nbsp;" stays lowercase and "DL." matches the uppercased text. For
                        ' example, "DL.No.:A1" becomes "DL&nbsp;.&nbsp;NO&nbsp;:&nbsp;A1".
                        _FileData = _FileData.Replace("[LicTinNo]", (StrConv(Strtin, VbStrConv.Uppercase)).Replace(" ", "&nbsp;&nbsp;&nbsp;&nbsp;").Replace(".:", "&nbsp;:&nbsp;").Replace("DL.", "DL&nbsp;.&nbsp;"))
                    Else
                        _FileData = _FileData.Replace("[LicTinNo]", "")
                    End If

                End If
                If Not IsDBNull(dt.Rows(0)("OUC_DESC")) Then
                    _FileData = _FileData.Replace("[Outlet]", StrConv(dt.Rows(0)("OUC_DESC"), VbStrConv.Uppercase))
                End If

                If Not IsDBNull(dt.Rows(0)("OU_CODE")) Then
                    ' The outlet code from the issue row selects whose licence the second lookup
                    ' returns.
                    StrOutletId = dt.Rows(0)("OU_CODE")
                End If

                dtlicPhar = New PharmacyStoreBLL().GetDrugLicenseNoOutlet(StrOutletId)
                If Not IsNothing(dtlicPhar) And dtlicPhar.Rows.Count > 0 Then
                    ' This builds the same comma-joined format as the store licence, from the PHC
                    ' columns, and no Tin number is added.
                    strlicencePhar = IIf(IsDBNull(dtlicPhar.Rows(0)("PHC_DLNO1")), "", dtlicPhar.Rows(0)("PHC_DLNO1")) & IIf(IsDBNull(dtlicPhar.Rows(0)("PHC_DLNO2")), "", "," & dtlicPhar.Rows(0)("PHC_DLNO2")) & IIf(IsDBNull(dtlicPhar.Rows(0)("PHC_DLNO3")), "", "," & dtlicPhar.Rows(0)("PHC_DLNO3")) & IIf(IsDBNull(dtlicPhar.Rows(0)("PHC_DLNO4")), "", "," & dtlicPhar.Rows(0)("PHC_DLNO4")) & " "
                    If Not IsDBNull(dtlicPhar.Rows(0)("PHD_DLDATE")) Then
                        StrtinOutlet = "DL.No.:" + UCase(strlicencePhar.TrimEnd(",").TrimStart(",")) + " DT: " + New GenFunction().GetDateString(dtlicPhar.Rows(0)("PHD_DLDATE"), "dd/MM/yyyy")
                    Else
                        StrtinOutlet = "DL.No.:" + UCase(strlicencePhar.TrimEnd(",").TrimStart(","))
                    End If
                End If
                If type = "D" Or type = "S" Or type = "SS" Then
                    If (StrtinOutlet <> "") Then
                        ' This applies the same uppercase and non-breaking-space spacing as the
                        ' store licence line.
                        _FileData = _FileData.Replace("[LicTinNoOutlet]", (StrConv(StrtinOutlet, VbStrConv.Uppercase)).Replace(" ", "&nbsp;&nbsp;&nbsp;&nbsp;").Replace(".:", "&nbsp;:&nbsp;").Replace("DL.", "DL&nbsp;.&nbsp;"))
                    Else
                        _FileData = _FileData.Replace("[LicTinNoOutlet]", "")
                    End If

                End If

                If Not IsDBNull(dt.Rows(0)("SID_DATE")) Then
                    ' The issue date is printed with a 12-hour clock and AM/PM, and the whole
                    ' string is uppercased.
                    _FileData = _FileData.Replace("[IssueDate]", StrConv(New GenFunction().GetDateString(dt.Rows(0)("SID_DATE"), "dd/MM/yyyy hh:mm tt"), VbStrConv.Uppercase))
                End If

                ' A null name becomes blank rather than leaving the placeholder visible.
                If Not IsDBNull(dt.Rows(0)("SIC_ISSUEDBY")) Then
                    _FileData = _FileData.Replace("[IssuedBy]", StrConv(dt.Rows(0)("SIC_ISSUEDBY"), VbStrConv.Uppercase))
                Else
                    _FileData = _FileData.Replace("[IssuedBy]", "")
                End If

                If Not IsDBNull(dt.Rows(0)("SIC_RECVDBY")) Then
                    _FileData = _FileData.Replace("[ReceivedBy]", StrConv(dt.Rows(0)("SIC_RECVDBY"), VbStrConv.Uppercase))
                Else
                    _FileData = _FileData.Replace("[ReceivedBy]", "")
                End If


                ' ProperCase capitalises the first letter of each word of the session user name.
                _FileData = _FileData.Replace("[UserName]", StrConv(Session("UserName"), VbStrConv.ProperCase))
                ' The printed date is the current server time in dd-MMM-yyyy, uppercased so the
                ' month abbreviation is all capitals.
                _FileData = _FileData.Replace("[PrintedDate]", StrConv(New GenFunction().GetDateString(DateTime.Now, "dd-MMM-yyyy"), VbStrConv.Uppercase))

            End If

        Catch ex As Exception
            ' The log entry records the method name, the exception message and the raw request
            ' URL.
            objGenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            ' Only a generic error reaches the user, and the exception is not rethrown to the
            ' caller.
            objGenFun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try
    End Sub

#End Region

End Class
