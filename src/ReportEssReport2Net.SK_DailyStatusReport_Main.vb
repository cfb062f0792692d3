' Builds and runs a daily status report. It first settles a date range from the company financial
' year and a date dialog. It then asks which transaction kinds to include through SK_FrmCusparty
' and combines one query per chosen kind into a single UNION query over the sale, transfer,
' purchase, credit, debit, sample, money, voucher and journal tables. Prefix words read from the
' Parameter table are glued onto document numbers. The query and its inputs go into the next
' display-stack record before SK_DailyStatusReport renders them. Stack depth and records come back
' through the shared retval11 collection.
Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Returns retval11 holding key "1" as the new stack depth and key "2" as DispRecord; the paths
    ''' that end at the date dialog, the type list or the reject box return Nothing instead.
    ''' ReportFromDate and EndDate are class-level fields, so their values outlive this call.
    ''' </summary>
    Public Function SK_DailyStatusReport_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, _
    ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, _
    ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' Any failing statement is skipped and execution carries on, so a failed open or a missing
        ' column does not stop the function; later steps run with whatever state is left.
        On Error Resume Next
        Dim objClsErr As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        ' Clears the target grid, label and caption before the report is built, so a cancelled run
        ' leaves an empty display.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""
        Dim SqlStr As String
        Dim rs As New ADODB.Recordset
        Dim sTempStr As String, sStr As String, sstr1 As String, sTempStr1 As String
        Dim sCaseSql As String, sTrnType As String
        Dim sSaleSum As String, sToutSum As String, sPurchaseSum As String, sTinSum As String, sSampleSum As String
        Dim sMoneySum As String, sVoucherSum As String, sJournalSum As String, sMJournalSum As String
        Dim otherform As Object
        otherform = myform
        Dim frmstart As Date
        ReportFromDate = cddt1
        EndDate = cddt2

        'OPening Dialog for Reporting

        If UseReportDateUniv = False Then
            Dim Rsf As New ADODB.Recordset
            Dim yearfrom As String
            yearfrom = "SELECT yearfrom, yearto,prefix From company"
            Rsf.Open(yearfrom, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' Comparing against "12:00:00 AM" catches a Date that holds no date part, which is
            ' what an unset Date compares equal to.
            If IsDate(ReportFromDate) = False Or CDate(ReportFromDate) = "12:00:00 AM" Or IsDate(EndDate) = False Or CDate(EndDate) = "12:00:00 AM" Then
                ReportFromDate = Rsf("yearfrom").Value : ReportFromDate.AddDays(-1)
                EndDate = Rsf("yearto").Value : ReportFromDate.AddDays(1)
                frmstart = Rsf("yearfrom").Value : ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            Rsf.Close()
            ' A return of 5 from the dialog ends the report with nothing displayed or returned.
            ' The code below reads the range from ReportFromDate and EndDate after the dialog
            ' returns.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            ' With the universal date on, the dialog appears only if either passed date is unset;
            ' otherwise cddt1 and cddt2 are used as given.
            If IsDate(ReportFromDate) = False Or CDate(ReportFromDate) = "12:00:00 AM" Or IsDate(EndDate) = False Or CDate(EndDate) = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If

        Dim CDate1 As String, CDate2 As String
        ' MM/dd/yyyy inside # delimiters is the Jet/Access date literal form used in every Between
        ' clause below. Between includes both ends, so a range of 01/01/2024 to 01/31/2024 covers
        ' all 31 days.
        CDate1 = Format(ReportFromDate, "MM\/dd\/yyyy")
        CDate2 = Format(EndDate, "MM\/dd\/yyyy")
        cddt1 = ReportFromDate
        cddt2 = EndDate
        If Not IsDate(ReportFromDate) Then Exit Function
        If Not IsDate(EndDate) Then Exit Function

        Dim sttype As Double, K As Object
        ' Fills SK_FrmCusparty with the twelve report kinds listed in the string. Its grid is read
        ' afterwards: column 1 holds the tick flag and column 2 the kind name.
        Call Sk_LoadCusparty("|SL|SALE,TRANSFEROUT,PURCHASE,TRANSFERIN,CREDIT,DEBIT,SAMPLE,MONEY,VOUCHER,JOURNAL,MULTI VOUCHER,PARTY SUMMARY", _
        1, "Select Type", "2000", "" & 1, 1, cn, _
        0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, _
        "Select Invoice Type Report", "", "", False)

        ' A ticked reject box closes the picker and the connection, and the function ends with no
        ' report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_FrmCusparty.Close()
            cn.Close()
        Else
            ' A grid with only its header row offers no kinds to pick, so the function stops here.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then Exit Function
            ' sttype becomes 5 as soon as any row is ticked, and stays 0 if none are. With 0,
            ' every listed kind is included; with 5, only ticked rows are, so ticking SALE and
            ' CREDIT yields exactly those two queries.
            sttype = 0
            For K = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(K, 1) = 1 Then
                    sttype = 5
                    Exit For
                End If
            Next

            rs = Nothing
            rs = New ADODB.Recordset
            rs.Open("Select * From Parameter", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' Each report word becomes a quoted SQL literal ending in a hyphen, with embedded
            ' quotes doubled. For example, INV becomes 'INV-', so Sno reads INV-123; a null word
            ' gives '' and the bare number.
            If IsDBNull(rs("SaleReportWord").Value) = False Then
                sstr1 = "'" & Replace(rs("SaleReportWord").Value, "'", "''") & "-'"
            Else
                sstr1 = "''"
            End If
            If IsDBNull(rs("ToutReportWord").Value) = False Then
                sTempStr1 = "'" & Replace(rs("ToutReportWord").Value, "'", "''") & "-'"
            Else
                sTempStr1 = "''"
            End If
            If IsDBNull(rs("PurchaseReportWord").Value) = False Then
                sTempStr = "'" & Replace(rs("PurchaseReportWord").Value, "'", "''") & "-'"
            Else
                sTempStr = "''"
            End If
            If IsDBNull(rs("TinReportWord").Value) = False Then
                sStr = "'" & Replace(rs("TinReportWord").Value, "'", "''") & "-'"
            Else
                sStr = "''"
            End If
            If IsNothing(rs) = False Then
                If rs.State = 1 Then rs.Close()
                rs = Nothing
            End If

            ' SqlStr starts non-empty with a sale query limited to rows whose Pcode evaluates to
            ' 0. Because of that, the empty check below is never true and every chosen kind is
            ' appended with UNION.
            SqlStr = "Select 'A' As Type1,'SALE' As Type ,Sale.Invno As Sno,Sale.Invdate As Sdate, Party.Pname As Party,Sale.Gross As Dramount,'0' As CrAmount,Sale.remarks As remarks,Val(Sale.Invno) As Tpno From Sale INNER JOIN Party On Sale.Pcode = Party.Pcode Where Val(Sale.Pcode) = '0' And Sale.Invdate Between #" & CDate1 & "# And #" & CDate2 & "#"
            For K = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                ' The test has the same effect as the selection rule set by sttype: all rows when
                ' nothing is ticked, else ticked rows only.
                If sttype = 0 Or SK_FrmCusparty.MSHFlexGrid1.TextMatrix(K, 1) = 1 Then
                    sTrnType = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(K, 2)
                    ' Every branch returns the same nine columns in the same order, as UNION
                    ' requires. Type1 tags each kind with a letter from A to L. Sale-like
                    ' documents fill Dramount, purchase-like ones fill CrAmount, and ledger kinds
                    ' (money, voucher, journal) carry both from their detail rows.
                    Select Case sTrnType
                        Case "SALE"
                            sCaseSql = "Select 'A' As Type1,'SALE' As Type ," & sstr1 & " + Sale.Invno As Sno,Sale.Invdate As Sdate, Party.Pname As Party,Sale.Gross As Dramount,'0' As CrAmount,Sale.remarks As remarks,Len(Sale.Invno) As Tpno From Sale INNER JOIN Party On Sale.Pcode = Party.Pcode Where Sale.Invdate Between #" & CDate1 & "# And #" & CDate2 & "#"
                        Case "TRANSFEROUT"
                            sCaseSql = "Select 'B' As Type1,'TRANSFEROUT' As Type ," & sTempStr1 & " + Transferout.Invno As Sno,Transferout.Invdate As Sdate, Party.Pname As Party,Transferout.Gross As Dramount,'0' As CrAmount,Transferout.remarks As remarks,Len(Transferout.Invno) As Tpno From Transferout INNER JOIN Party On Transferout.Pcode = Party.Pcode Where Transferout.Invdate Between #" & CDate1 & "# And #" & CDate2 & "#"
                        Case "PURCHASE"
                            sCaseSql = "Select 'C' As Type1,'PURCHASE' As Type," & sTempStr & " + Purchase.Sno AS Sno,Purchase.Sdate As Sdate, Party.Pname As Party,'0' As Dramount,Purchase.Gross As Cramount,Purchase.remarks As remarks,Len(Purchase.Sno) As Tpno From PURCHASE INNER JOIN Party On Purchase.Pcode = Party.Pcode Where Purchase.Sdate Between #" & CDate1 & "# And #" & CDate2 & "#"
                        Case "TRANSFERIN"
                            sCaseSql = "Select 'D' As Type1,'TRANSFERIN' As Type," & sStr & " + Transferin.Sno AS Sno,Transferin.Sdate As Sdate, Party.Pname As Party,'0' As Dramount,Transferin.Gross As Cramount,Transferin.remarks As remarks,Len(Transferin.Sno) As Tpno From Transferin INNER JOIN Party On Transferin.Pcode = Party.Pcode Where Transferin.Sdate Between #" & CDate1 & "# And #" & CDate2 & "#"
                        Case "CREDIT"
                            ' Credit, debit, sample, money, voucher and journal numbers get fixed
                            ' prefixes rather than Parameter words; multi voucher numbers get no
                            ' prefix.
                            sCaseSql = "Select 'E' As Type1,'CREDIT' As Type,'CDT-' + Credit.Creditno As Sno,Credit.Creditdate As Sdate, Party.Pname As Party, '0' As Dramount,Credit.Gross As Cramount,Credit.remarks As remarks,Len(Credit.Creditno) As Tpno From Credit INNER JOIN Party On Credit.Pcode = Party.Pcode Where Credit.Creditdate Between #" & CDate1 & "# And #" & CDate2 & "#"
                        Case "DEBIT"
                            sCaseSql = "Select 'F' As Type1,'DEBIT' As Type,'DBT-' + Debit.Creditno As Sno,Debit.Creditdate As Sdate, Party.Pname As Party,Debit.Gross As Dramount,'0' As Cramount,Debit.remarks As remarks,Len(Debit.Creditno) As Tpno From Debit INNER JOIN Party On Debit.Pcode = Party.Pcode Where Debit.Creditdate Between #" & CDate1 & "# And #" & CDate2 & "#"
                        Case "SAMPLE"
                            sCaseSql = "Select 'G' As Type1,'SAMPLE' As Type,'SPL-' + Sample.Invno As Sno,Sample.Invdate As Invdate, Party.Pname As Party,Sample.Gross As Dramount,'0' As Cramount,Sample.remarks As remarks,Len(Sample.Invno) As Tpno From Sample INNER JOIN Party On Sample.Pcode = Party.Pcode Where Sample.Invdate Between #" & CDate1 & "# And #" & CDate2 & "#"
                        Case "MONEY"
                            ' The header tables are joined only to fetch Narration and the number
                            ' length. The date filter applies to the detail row date.
                            sCaseSql = "Select 'H' As Type1,'MONEY' As Type,'MRT-' + Moneydetail.Mno  As Sno,Moneydetail.Mdate As Sdate, Party.Pname As Party,Moneydetail.Dramount As Dramount,Moneydetail.Cramount As Cramount,[Money].Narration As remarks,Len([Money].mno) As Tpno From [Money] INNER JOIN (Moneydetail INNER Join Party On Moneydetail.Pcode = Party.Pcode) On [Money].Mno = Moneydetail.Mno Where Moneydetail.mdate Between #" & CDate1 & "# And #" & CDate2 & "#"
                        Case "VOUCHER"
                            sCaseSql = "Select 'I' As Type1,'VOUCHER' As Type,'VHR-' + Voucherdetail.Mno  As Sno,Voucherdetail.Mdate As Sdate, Party.Pname As Party,Voucherdetail.Dramount As Dramount,Voucherdetail.Cramount As Cramount, Voucher.Narration As remarks,Len(Voucher.Mno) As Tpno From Voucher INNER JOIN (Voucherdetail INNER Join Party On Voucherdetail.Pcode = Party.Pcode) On Voucher.Mno = Voucherdetail.mno Where Voucherdetail.mdate Between #" & CDate1 & "# And #" & CDate2 & "#"
                        Case "JOURNAL"
                            sCaseSql = "Select 'J' As Type1,'JOURNAL' As Type,'JRL-' + Journaldetail.Mno  As Sno,Journaldetail.Mdate As Sdate, Party.Pname As Party,Journaldetail.Dramount As Dramount,Journaldetail.Cramount As Cramount ,Journal.Narration As remarks,Len(Journal.Mno) As Tpno From Journal INNER JOIN (Journaldetail INNER Join Party On Journaldetail.Pcode = Party.Pcode) On Journal.Mno = Journaldetail.Mno Where Journaldetail.mdate Between #" & CDate1 & "# And #" & CDate2 & "#"
                        Case "MULTI VOUCHER"
                            sCaseSql = "Select 'K' As Type1,'MULTI VOUCHER' As Type,MJournaldetail.Mno  As Sno,MJournaldetail.Mdate As Sdate, Party.Pname As Party,MJournaldetail.Dramount As Dramount,MJournaldetail.Cramount As Cramount ,MJournal.Narration As remarks,Len(MJournal.Mno) As Tpno From MJournal INNER JOIN (MJournaldetail INNER Join Party On MJournaldetail.Pcode = Party.Pcode) On MJournal.Mno = MJournaldetail.Mno Where MJournaldetail.mdate Between #" & CDate1 & "# And #" & CDate2 & "#"
                        Case "PARTY SUMMARY"
                            ' The party summary adds up each source per party name and date, so
                            ' one party with three sales on one day gives one row with their gross
                            ' total. Its nine grouped queries are joined into one UNION block, all
                            ' tagged L.
                            sSaleSum = "Select 'L' As Type1,'PARTY SUMMARY' As Type ,'' As Sno,Sale.Invdate As Sdate, Party.Pname As Party,Sum(Sale.Gross) As Dramount,'0' As CrAmount,'' As remarks,'0' As Tpno From Sale INNER JOIN Party On Sale.Pcode = Party.Pcode Where Sale.Invdate Between #" & CDate1 & "# And #" & CDate2 & "# Group By Party.Pname,Sale.Invdate"
                            sToutSum = "Select 'L' As Type1,'PARTY SUMMARY' As Type ,'' As Sno,Transferout.Invdate As Sdate, Party.Pname As Party,Sum(Transferout.Gross) As Dramount,'0' As CrAmount,'' As remarks,'0' As Tpno From Transferout INNER JOIN Party On Transferout.Pcode = Party.Pcode Where Transferout.Invdate Between #" & CDate1 & "# And #" & CDate2 & "# Group By Party.Pname,Transferout.Invdate"
                            sPurchaseSum = "Select 'L' As Type1,'PARTY SUMMARY' As Type ,'' As Sno,Purchase.Sdate As Sdate, Party.Pname As Party,'0' As Dramount,Sum(Purchase.Gross) As CrAmount,'' As remarks,'0' As Tpno From Purchase INNER JOIN Party On Purchase.Pcode = Party.Pcode Where Purchase.Sdate Between #" & CDate1 & "# And #" & CDate2 & "# Group By Party.Pname,Purchase.Sdate"
                            sTinSum = "Select 'L' As Type1,'PARTY SUMMARY' As Type ,'' As Sno,Transferin.Sdate As Sdate, Party.Pname As Party,'0' As Dramount,Sum(Transferin.Gross) As CrAmount,'' As remarks,'0' As Tpno From Transferin INNER JOIN Party On Transferin.Pcode = Party.Pcode Where Transferin.Sdate Between #" & CDate1 & "# And #" & CDate2 & "# Group By Party.Pname,Transferin.Sdate"

                            sSampleSum = "Select 'L' As Type1,'PARTY SUMMARY' As Type ,'' As Sno,Sample.Invdate As Sdate, Party.Pname As Party,Sum(Sample.Gross) As Dramount,'0' As CrAmount,'' As remarks,'0' As Tpno From Sample INNER JOIN Party On Sample.Pcode = Party.Pcode Where Sample.Invdate Between #" & CDate1 & "# And #" & CDate2 & "# Group By Party.Pname,Sample.Invdate"
                            sMoneySum = "Select 'L' As Type1,'PARTY SUMMARY' As Type ,'' As Sno,Moneydetail.Mdate As Sdate, Party.Pname As Party,Sum(Moneydetail.Dramount) As Dramount,Sum(Moneydetail.Cramount) As CrAmount,'' As remarks,'0' As Tpno From Moneydetail INNER JOIN Party On Moneydetail.Pcode = Party.Pcode Where Moneydetail.mdate Between #" & CDate1 & "# And #" & CDate2 & "# Group By Party.Pname,Moneydetail.Mdate"
                            sVoucherSum = "Select 'L' As Type1,'PARTY SUMMARY' As Type ,'' As Sno,Voucherdetail.Mdate As Sdate, Party.Pname As Party,Sum(Voucherdetail.Dramount) As Dramount,Sum(Voucherdetail.Cramount) As CrAmount,'' As remarks,'0' As Tpno From Voucherdetail INNER JOIN Party On Voucherdetail.Pcode = Party.Pcode Where Voucherdetail.mdate Between #" & CDate1 & "# And #" & CDate2 & "# Group By Party.Pname,Voucherdetail.Mdate"
                            sJournalSum = "Select 'L' As Type1,'PARTY SUMMARY' As Type ,'' As Sno,Journaldetail.Mdate As Sdate, Party.Pname As Party,Sum(Journaldetail.Dramount) As Dramount,Sum(Journaldetail.Cramount) As CrAmount,'' As remarks,'0' As Tpno From Journaldetail INNER JOIN Party On Journaldetail.Pcode = Party.Pcode Where Journaldetail.mdate Between #" & CDate1 & "# And #" & CDate2 & "# Group By Party.Pname,Journaldetail.Mdate"
                            sMJournalSum = "Select 'L' As Type1,'PARTY SUMMARY' As Type ,'' As Sno,MJournaldetail.Mdate As Sdate, Party.Pname As Party,Sum(MJournaldetail.Dramount) As Dramount,Sum(MJournaldetail.Cramount) As CrAmount,'' As remarks,'0' As Tpno From MJournaldetail INNER JOIN Party On MJournaldetail.Pcode = Party.Pcode Where MJournaldetail.mdate Between #" & CDate1 & "# And #" & CDate2 & "# Group By Party.Pname,MJournaldetail.Mdate"
                            sCaseSql = sSaleSum & " UNION " & sToutSum & " UNION " & sPurchaseSum & " UNION " & sTinSum & " UNION " & sSampleSum & " UNION " & sMoneySum & " UNION " & sVoucherSum & " UNION " & sJournalSum & " UNION " & sMJournalSum
                    End Select
                    ' UNION also drops rows that are identical in all nine columns, so two
                    ' postings with the same number, date, party, amounts and remarks appear once.
                    If Trim(SqlStr) = "" Then
                        SqlStr = sCaseSql
                    Else
                        SqlStr = SqlStr & " UNION " & sCaseSql
                    End If
                End If
            Next K
            SK_FrmCusparty.Close()
            ' DispStack arrives ByVal, so the incremented depth reaches the caller only through
            ' retval11. Slots 0 to 13 of the new record hold the label, form, connection string,
            ' dates, query, prefix literals, last kind name and sttype.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Daily Check LIST|PMS|" & 3
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(ReportFromDate)
            DispRecord(DispStack, 4) = CStr(EndDate)
            DispRecord(DispStack, 5) = CDate1
            DispRecord(DispStack, 6) = CDate2
            DispRecord(DispStack, 7) = SqlStr
            DispRecord(DispStack, 8) = sstr1
            DispRecord(DispStack, 9) = sTempStr1
            DispRecord(DispStack, 10) = sTempStr
            DispRecord(DispStack, 11) = sStr
            ' sTrnType holds only the name of the last row processed in the loop, not every kind
            ' chosen.
            DispRecord(DispStack, 12) = sTrnType
            DispRecord(DispStack, 13) = CStr(sttype)
            ' Renders the report with the values just stored, so the display and the saved stack
            ' record match.
            SK_DailyStatusReport(myform, constring, ReportFromDate, EndDate, CDate1, CDate2, SqlStr, sstr1, sTempStr1, _
             sTempStr, sStr, sTrnType, sttype, LoginOperator)
            otherform = Nothing
            ' retval11 is shared by the class and cleared first, so it holds only this call's two
            ' entries.
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            cn.Close()
            Return retval11
        End If

    End Function
End Class
