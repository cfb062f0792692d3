' Builds a bill-wise purchase and sale report by taking the user through date, party and bill
' selection before handing the chosen values to MR_BillWisePurSale. The fast entry point forwards
' to the main routine with pmsUseFastMode set to True. The main routine opens one ADODB
' connection, settles the report dates, and shows Sk_LoadCusparty twice: first for parties, then
' for their bills with a rate option. Each pick is read back from SK_FrmCusparty's grids. The
' result is pushed onto the caller's DispStack/DispRecord pair and returned through retval11.
Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports NorneNor.Reports_List_Modules

Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Forwards every argument unchanged and differs from MR_BillWisePurSale_Main only in passing
    ''' pmsUseFastMode:=True.
    ''' </summary>
    Public Function MR_BillWisePurSale_Fast_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As DateTime, ByVal cddt2 As DateTime, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")

        MR_BillWisePurSale_Fast_Main = MR_BillWisePurSale_Main(myform, constring, UseReportDateUniv, cddt1, cddt2, DispStack, DispRecord, LoginOperator, RptMenuPath, RptLegend, pmsUseFastMode:=True)

    End Function

    Public Function MR_BillWisePurSale_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As DateTime, ByVal cddt2 As DateTime, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal pmsUseFastMode As Boolean = False)
        ' Because of Resume Next, a failing statement is skipped and execution carries on, so a
        ' failed query or grid read can leave variables at their defaults instead of stopping the
        ' routine.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim rs As New ADODB.Connection

        Dim i, j, k, cnt, ik, rowcnt, Count As Integer
        Dim fromdate As Date
        Dim datedisp, cmpcode, billstr, sli, sla, sid As String
        Dim Login, BillWeek, BillBotLine, PageHead As String
        Dim ProdCodeStr
        Dim loadrprgrid As Boolean
        Dim sdt1, sdt2, sqlstr, CoPrefix, CoYearFrom, CoYearTo, GBG_Company As String

        Dim ProdCode As String = ""
        Dim ProdCodeStr1 As String
        Dim trace As Boolean = True
        Dim closewindow As Boolean = True
        Dim fast_mode_off As Boolean = False


        ' The same connection serves both pickers, and the early-exit paths close it.
        rs.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        myform.label3.Text = ""
        myform.Text = ""

        rprg = 0

        ReportFromDate = cddt1
        EndDate = cddt2

        ' Without the universal report date, the company table's yearfrom/yearto fill in dates
        ' that are missing or equal to the default Date value, which compares equal to "12:00:00
        ' AM".
        If (UseReportDateUniv = False) Then

            Dim rs3 As ADODB.Recordset
            rs3 = New ADODB.Recordset
            sqlstr = "SELECT yearfrom, yearto,prefix From company"
            rs3.Open(sqlstr, rs, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then

                ReportFromDate = rs3.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = rs3.Fields("yearto").Value
                ReportFromDate.AddDays(1)


                fromdate = rs3.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If

            rs3.Close()

            ' A return value of 5 from the date dialog cancels the whole report.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                rs.Close()
                Exit Function
            End If
        Else
            ' With the universal report date, the dialog is shown only when a passed date is
            ' missing.
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    rs.Close()
                    Exit Function
                End If

            End If
        End If

        ' The MM/dd/yyyy text goes inside # delimiters in the SQL, so the month-first order is
        ' required for the dates to be read correctly.
        sdt1 = Format(ReportFromDate, "MM\/dd\/yyyy")
        sdt2 = Format(EndDate, "MM\/dd\/yyyy")

        cddt1 = ReportFromDate
        cddt2 = EndDate

        ik = 0
        ' Lists only parties that have purchases in the range. The picker returns the ticked flag
        ' in column 1 and the party code in column 3.
        sqlstr = "Select distinct Party.pname,Party.pcode from purchase left join  party on purchase.pcode=party.pcode where sdate between #" & sdt1 & "# and #" & sdt2 & "# ORDER BY Party.pname"

        ReDim GBG_ColWidth(3)
        ReDim GBG_FixedCols(3)
        ReDim GBG_headerArr(3)

        Dim sortcolstr As String = ""

        GBG_ColWidth(0) = "1,1"
        GBG_ColWidth(2) = "3000,800"
        GBG_headerArr(2) = "Company,Code"

        Call Sk_LoadCusparty(sqlstr, 0, GBG_headerArr(2), GBG_ColWidth(2), GBG_ColWidth(0), 2, rs, 0, "", "",
             "", 0, "", "",
              "", 0, Nothing, "",
              0, "", "", "",
              0, Nothing, "", 0,
              "", "", "", 0,
              Nothing, "", 0,
              0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' If the first picker is rejected, the routine ends without a report and returns nothing.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then

        Else
            cmpcode = ""
            rowcnt = 0
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                rs.Close()
                Exit Function
            End If
            ' Ticked codes are joined without quotes, so ticking codes 12 and 45 gives "12,45" for
            ' the numeric IN list below.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                    If cmpcode = "" Then
                        cmpcode = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    Else
                        cmpcode = cmpcode & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    End If
                    rowcnt = rowcnt + 1
                End If
            Next
            ' If nothing is ticked, the first listed party is used, so the IN clause is never left
            ' empty by that path.
            If rowcnt = 0 Then
                If cmpcode = "" Then
                    cmpcode = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 3)
                Else
                    cmpcode = cmpcode & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 3)
                End If
            End If
            If cmpcode = "" Then
                MsgBox("No Company Selected!!, Exiting")
                rs.Close()
                Exit Function
            End If

            Dim sortcolstr1 As String = ""

            ' VAL(SNO) sorts bill numbers numerically within a date, so bill 9 comes before bill
            ' 10.
            sqlstr = "Select sno,Format(sdate,'dd/MM/yy') from purchase where sdate between #" & sdt1 & "# and #" & sdt2 & "# and purchase.pcode in(" & cmpcode & ") " _
            & " ORDER BY SDATE,VAL(SNO)"

            GBG_ColWidth(0) = "1,1"
            GBG_ColWidth(2) = "1800,1400"
            GBG_FixedCols(0) = "1"
            GBG_FixedCols(2) = "2000"
            GBG_headerArr(0) = "Bill No,Date"
            ' Supplies the option grid titled "Sale Amt On:". Its answer is read from MSHFlexGrid2
            ' after the picker closes.
            GBG_headerArr(1) = "|SL|Purchase Rate,Sale Rate"
            GBG_needoptiongrid = True
            GBG_optiontitle = "Sale Amt On:"

            Call Sk_LoadCusparty(sqlstr, 0, GBG_headerArr(0), GBG_ColWidth(2), GBG_ColWidth(0), 2, rs, 0, "", "",
                       GBG_headerArr(1), 1, GBG_optiontitle, GBG_FixedCols(2),
                                   GBG_FixedCols(0), 2, rs, "", 0, "",
                                   "", "", 0, Nothing,
                                   "", 0, "", "",
                                   "", 0, Nothing, "", 0,
                                   0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                rs.Close()
                Exit Function
            End If
            billstr = ""
            rowcnt = 0
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                rs.Close()
                Exit Function
            End If
            ' Bill numbers are quoted because sno is treated as text, so ticking 101 and 102 gives
            ' "'101','102'".
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                    If billstr = "" Then
                        billstr = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2) & "'"
                    Else
                        billstr = billstr & ",'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2) & "'"
                    End If
                    rowcnt = rowcnt + 1
                End If
            Next
            ' fast_mode_off is False only when the first option row is ticked. Any other choice
            ' sets it True.
            If (SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1)) = 1 Then
                fast_mode_off = False
            Else
                fast_mode_off = True
            End If
            If billstr = "" Then
                MsgBox("NO Bill Selected!!, Exiting")
                Exit Function
            End If
            rs.Close()
            SK_FrmCusparty.Close()
            ' The connection is closed before mDispStack, which is given the closed rs.
            Call mDispStack(5, True, rs, 0, "", "", "", "", "")

            ' Index 0 holds the title tagged with "|PMS|" and 5. Indexes 1 to 9 keep the form, the
            ' connection string, both date forms, the party list, the bill list and the rate
            ' option.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = " Bill Wise Purchase & Sale Report" & "|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = sdt1
            DispRecord(DispStack, 4) = sdt2
            DispRecord(DispStack, 5) = ReportFromDate
            DispRecord(DispStack, 6) = EndDate
            DispRecord(DispStack, 7) = cmpcode
            DispRecord(DispStack, 8) = billstr
            DispRecord(DispStack, 9) = fast_mode_off

            ' Runs the report with the same values just stored in the record.
            MR_BillWisePurSale(myform, constring, sdt1, sdt2, ReportFromDate,
                                EndDate, cmpcode, billstr, fast_mode_off,
                                LoginOperator, RptMenuPath, RptLegend, pmsUseFastMode)

            ' retval11 is cleared and reused on every call. Key "1" holds the new stack index and
            ' key "2" holds the record array.
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            Return retval11
        End If

    End Function

End Class
