' Gathers the options for a most fast moving report, then runs it. The date range is settled
' first, from the incoming dates, the company year or a date dialog. Two passes of the shared
' selection form follow: the first picks the invoice type, and the second picks ranking, grouping,
' customers and parties, which are turned into codes and comma-separated lists. The chosen
' parameters are pushed onto the DispRecord stack before the report routine runs, and the new
' depth and the array are returned in retval11. A rejection or an empty list closes the connection
' and exits, returning Nothing.
Imports System.Collections.Specialized
Imports ADODB

Partial Public Class ReportEssReport2Net
    Public Function NK_MOST_FASTMOVINGREPORT_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As DateTime, ByVal cddt2 As DateTime, ByVal DispStack As Int32, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0) As Object
        ' Errors from the database, the late-bound form or the grids do not stop the method;
        ' execution continues at the next statement.
        On Error Resume Next
        Dim i As Object
        Dim errlog As New clsPmsErrorLog
        Dim tcn As New ADODB.Connection
        Dim sSql As String
        Dim rs As ADODB.Recordset
        tcn.Open(constring)
        ' myform is late bound, so these grid and caption members are resolved at run time, and
        ' the form is reset before the report fills it.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.Text = ""
        ' The Module1 dates are shared state, and the checks below and the report call read them
        ' back from here.
        Module1.ReportFromDate = cddt1
        Module1.EndDate = cddt2

        Dim fdt1, fdt2 As String
        Dim rt1, rt2, rt3, rt4, rt5 As Integer
        Dim rc1, rc2, rc3, rc4, rc5, rc6, rc7, rc8, rc9, rc10, rc11, rc12, rc13, rc14, rc15 As String
        ' Without the universal report date, the company row supplies the financial year as the
        ' default range when either incoming date is missing.
        If UseReportDateUniv = False Then
            rs = New ADODB.Recordset
            sSql = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(sSql, tcn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' Comparing with "12:00:00 AM" matches an unset DateTime, whose date part is empty and
            ' whose time is midnight, so a default value counts as missing.
            If IsDate(Module1.ReportFromDate) = False Or Module1.ReportFromDate = "12:00:00 AM" Or IsDate(Module1.EndDate) = False Or Module1.EndDate = "12:00:00 AM" Then
                Module1.ReportFromDate = rs("yearfrom").Value
                Module1.ReportFromDate.AddDays(-1)
                Module1.EndDate = rs("yearto").Value
                Module1.ReportFromDate.AddDays(1)
                Dim YearFrom As Date = rs("yearfrom").Value
                Module1.ReportFromDate.AddDays(-1)
            Else
                Module1.ReportFromDate = cddt1
                Module1.EndDate = cddt2
            End If
            rs.Close()
            ' A dialog result of 5 closes the connection and leaves without running the report.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                tcn.Close()
                Exit Function
            End If
        Else
            ' With the universal date, the dialog is shown only when a date is missing.
            If IsDate(Module1.ReportFromDate) = False Or Module1.ReportFromDate = "12:00:00 AM" Or IsDate(Module1.EndDate) = False Or Module1.EndDate = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    tcn.Close()
                    Exit Function
                End If
            End If
        End If

        ' The slashes are escaped so they stay literal under any culture, because these strings go
        ' inside the # date literals of the SQL below.
        fdt1 = Format(Module1.ReportFromDate, "MM\/dd\/yyyy")
        fdt2 = Format(Module1.EndDate, "MM\/dd\/yyyy")
        cddt1 = Module1.ReportFromDate
        cddt2 = Module1.EndDate

        ' A "|SL|" string passes the listed choices to the selection form as one list, here SALE
        ' and TRANSFEROUT.
        sSql = "|SL|SALE, TRANSFEROUT"
        rc1 = "SELECT TYPE"
        rc14 = "1"
        rc2 = "3000"
        Sk_LoadCusparty(sSql, 1, rc1, rc2, rc14, 1, tcn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Invoice Type Report", "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked = True Then SK_FrmCusparty.Close() : tcn.Close() : Exit Function

        ' And binds tighter than Or, so both rows ticked or neither gives 3, meaning both tables.
        ' Row 1 alone gives 1 (SALE) and row 2 alone gives 2 (TRANSFEROUT); for example, row 1 = 0
        ' and row 2 = 1 gives rt2 = 2.
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0 Then
            rt2 = 3
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            rt2 = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
            rt2 = 2
        End If
        ' The grids are cleared so the second pass of the form starts empty.
        SK_FrmCusparty.MSHFlexGrid1.Clear()
        SK_FrmCusparty.MSHFlexGrid2.Clear()
        SK_FrmCusparty.MSHFlexGrid3.Clear()
        SK_FrmCusparty.MSHFlexGrid4.Clear()

        'create sSql
        sSql = "|SL|MOST TRANSATED, MAX SALE QTY, MAX SALE AMT"
        rc3 = "|SL|PRODUCT WISE, COMPANY WISE"
        ' rc12 lists customers (accounttype 1) with documents in the range. rc13 lists parties
        ' (accounttype 2) whose products appear on detail lines in the range. For type 3, UNION
        ' merges both tables and drops duplicate rows.
        If rt2 = 1 Then
            rc12 = "SELECT DISTINCT party.pname,party.pcode FROM SALE LEFT JOIN PARTY ON PARTY.PCODE=SALE.PCODE WHERE party.accounttype=1 and sale.invdate between # " & fdt1 & "# and # " & fdt2 & "#  ORDER BY PARTY.PNAME"
            rc13 = "SELECT DISTINCT party.pname,party.pcode FROM (((party INNER JOIN product ON product.company=party.pcode) INNER JOIN saledetail ON saledetail.pno1=product.pno1) INNER JOIN sale ON SALE.invno=saledetail.invno) WHERE party.accounttype=2 and sale.invdate between # " & fdt1 & "# and # " & fdt2 & "# ORDER BY party.pname"
        ElseIf rt2 = 2 Then
            rc12 = "SELECT DISTINCT party.pname,party.pcode FROM TRANSFEROUT LEFT JOIN PARTY ON PARTY.PCODE=TRANSFEROUT.PCODE WHERE party.accounttype=1 and TRANSFEROUT.invdate between # " & fdt1 & "# and # " & fdt2 & "#  ORDER BY PARTY.PNAME"
            rc13 = "SELECT DISTINCT party.pname,party.pcode FROM (((party INNER JOIN product ON product.company=party.pcode) INNER JOIN TRANSFEROUTdetail ON TRANSFEROUTdetail.pno1=product.pno1) INNER JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) WHERE party.accounttype=2 and TRANSFEROUT.invdate between # " & fdt1 & "# and # " & fdt2 & "# ORDER BY party.pname"
        Else
            rc12 = "SELECT DISTINCT party.pname,party.pcode FROM SALE LEFT JOIN PARTY ON PARTY.PCODE=SALE.PCODE WHERE party.accounttype=1 and sale.invdate between # " & fdt1 & "# and # " & fdt2 & "# "
            rc12 = rc12 & " UNION SELECT DISTINCT party.pname,party.pcode FROM TRANSFEROUT LEFT JOIN PARTY ON PARTY.PCODE=TRANSFEROUT.PCODE WHERE party.accounttype=1 and TRANSFEROUT.invdate between # " & fdt1 & "# and # " & fdt2 & "#  ORDER BY PARTY.PNAME"
            rc13 = "SELECT DISTINCT party.pname,party.pcode FROM (((party INNER JOIN product ON product.company=party.pcode) INNER JOIN saledetail ON saledetail.pno1=product.pno1) INNER JOIN sale ON SALE.invno=saledetail.invno) WHERE party.accounttype=2 and sale.invdate between # " & fdt1 & "# and # " & fdt2 & "# "
            rc13 = rc13 & " UNION SELECT DISTINCT party.pname,party.pcode FROM (((party INNER JOIN product ON product.company=party.pcode) INNER JOIN TRANSFEROUTdetail ON TRANSFEROUTdetail.pno1=product.pno1) INNER JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) WHERE party.accounttype=2 and TRANSFEROUT.invdate between # " & fdt1 & "# and # " & fdt2 & "# ORDER BY party.pname"
        End If


        'load manufacturer
        rc1 = "SELECT TYPE"
        rc4 = "SELECT ORDER"
        rc5 = "CUSTOMER NAME, PCODE"
        rc6 = "PARTY NAME, PCODE"
        rc14 = "1"
        rc15 = "1"
        rc8 = "1,1"
        rc9 = "1,1"
        rc2 = "3000"
        rc7 = "3000"
        rc10 = "3500,1000"
        rc11 = "3500,1000"
        ' The second pass shows four lists: ranking in grid 1, grouping from rc3 in grid 2,
        ' customers from rc12 in grid 3 and parties from rc13 in grid 4.
        Sk_LoadCusparty(sSql, 1, rc1, rc2, rc14, 2, tcn, 0, "", "", rc3, 1, rc4, rc7, rc15, 2, tcn, rc12, 0, rc5, rc10, rc8, 1, tcn, rc13, 0, rc6, rc11, rc9, 1, tcn, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Invoice Type / Customer / Party Wise", "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then SK_FrmCusparty.Close() : tcn.Close() : Exit Function

        ' The row order matches the option order, so 1 is most transacted, 2 is max sale qty and 3
        ' is max sale amount; rt1 stays 0 if no row is ticked.
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            rt1 = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
            rt1 = 2
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(3, 1) = 1 Then
            rt1 = 3
        End If
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
            rt3 = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
            rt3 = 2
        End If

        ' rc10 is reused here to collect customer codes from column 3 of the ticked rows.
        rc10 = ""
        rt4 = 0
        ' A single row is only the header, meaning no customer had documents in the range, so
        ' nothing is reported.
        If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
            SK_FrmCusparty.Close()
            tcn.Close()
            Exit Function
        Else
            ' For example, if rows 2 and 4 are ticked with codes C2 and C4, rc10 becomes "C2,C4"
            ' and rt4 becomes 2.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 1) = 1 Then
                    If rc10 = "" Then
                        rc10 = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                    Else
                        rc10 = rc10 & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                    End If
                    rt5 = rt5 + 1
                    rt4 = rt4 + 1
                End If
            Next

            ' When no row is ticked, every listed customer is used.
            If rt4 = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                    If rc10 = "" Then
                        rc10 = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                    Else
                        rc10 = rc10 & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                    End If
                    rt5 = rt5 + 1
                Next
            End If
        End If

        ' The party list from grid 4 follows the same rules: header-only exits, and no ticks means
        ' all rows.
        rc11 = ""
        rt4 = 0
        If SK_FrmCusparty.MSHFlexGrid4.Rows = 1 Then
            SK_FrmCusparty.Close()
            tcn.Close()
            Exit Function
        Else
            For i = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 1) = 1 Then
                    If rc11 = "" Then
                        rc11 = SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 3)
                    Else
                        rc11 = rc11 & "," & SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 3)
                    End If
                    rt5 = rt5 + 1
                    rt4 = rt4 + 1
                End If
            Next

            If rt4 = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                    If rc11 = "" Then
                        rc11 = SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 3)
                    Else
                        rc11 = rc11 & "," & SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 3)
                    End If
                    rt5 = rt5 + 1
                Next
            End If
        End If
        ' The form and the connection are closed before the report runs, and the report receives
        ' only the connection string.
        SK_FrmCusparty.Close()
        tcn.Close()
        If rc10 = "" Or rc11 = "" Then
            Exit Function
        End If


        ' DispRecord is passed ByVal, but the array is still shared with the caller, so this new
        ' row is visible there. The raised depth reaches the caller only through retval11.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "MOST FAST MOVING REPORT|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = fdt1
        DispRecord(DispStack, 4) = fdt2
        DispRecord(DispStack, 5) = CStr(Module1.ReportFromDate)
        DispRecord(DispStack, 6) = CStr(Module1.EndDate)
        ' Slots 7 to 9 hold rt1, rt3 and rt2 in the same order as the report call's arguments, so
        ' a replay can pass them straight through.
        DispRecord(DispStack, 7) = CStr(rt1)
        DispRecord(DispStack, 8) = CStr(rt3)
        DispRecord(DispStack, 9) = CStr(rt2)
        DispRecord(DispStack, 10) = rc10
        DispRecord(DispStack, 11) = rc11

        ' The report reads the date range, the ranking, grouping and type codes, and both comma
        ' lists.
        NK_MOST_FASTMOVINGREPORT(myform, constring, fdt1, fdt2, Module1.ReportFromDate, Module1.EndDate, rt1, rt3, rt2, rc10, rc11, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
        ' retval11 is reused across calls, so it is cleared first and holds only this call's depth
        ' under key "1" and the array under key "2".
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
       Return retval11
    End Function

End Class
