Imports ADODB
Imports VB = Microsoft.VisualBasic
Partial Public Class ReportEssReport2Net

    '------------------------------SALE REPORT, HQ TR PRODUCT WISE------------------------------------
    Sub SaleReportDistrictProduct(ByVal [myform] As System.Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal gpnme As String, ByVal qtype As Integer, ByVal p_tprod1 As String, ByVal allcr As Boolean, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any runtime error is skipped and execution goes on with the next statement. A query that
        ' fails to open leaves its sums at earlier values instead of stopping the report, so a
        ' slip in the SQL text shows up as missing or stale numbers, not as an exception.
        On Error Resume Next
        Dim cnterror As New clsPmsErrorLog
        Dim Conn As New Connection
        ' The connection stays open for the whole report. It is closed at the end, or on each
        ' early exit taken when the progress bar check returns True.
        Conn.Open(constring)
        Dim j As Long
        Dim itm, innersql, strsql, grpname, tstr As String
        Dim ss, ssfree, ssrepl, sss, sssdis As Double
        Dim i, totrows, cols, totals As Integer
        Dim totss, ssnetval, ss1, ss4, totscr, grossamt As Double
        Dim ssnetamt, ssnetamt1, ssnetamt2 As Double
        ' val1, val2, val6, val3, val4, val12 and val9 take the transferout quantity, free,
        ' replacement, amount, discount, free amount and tax. val11 and val10 take the sale free
        ' amount and tax. val13 and val14 are the merged amount and discount of one row.
        Dim val1, val2, val3, val4, val6, val9, val10, val11, val12, val13, val14 As Double
        Dim sscr, scrqty, scrfree, noofcase As Double
        ' grp* totals cover the current product group inside one district, dist* the current
        ' district and grand* the whole report. Product rows add into grp* and dist* directly, and
        ' dist* is added into grand* only when a district total row is printed.
        Dim grptotqty, grptotfree, grptotrepl, grptotfreeamt, grptotamt, grptotdisc, grptotnetamt, grptottax, grptotcrqty, grptotcrfree, grptotcramt, grptotgross As Double
        Dim disttotqty, disttotfree, disttotrepl, disttotfreeamt, disttotamt, disttotdisc, disttotnetamt, disttottax, disttotcrqty, disttotcrfree, disttotcramt, disttotnetqty, disttotgross As Double
        Dim grandtotqty, grandtotfree, grandtotrepl, grandtotfreeamt, grandtotamt, grandtotdisc, grandtotnetamt, grandtottax, grandtotcrqty, grandtotcrfree, grandtotcramt, grandtotnetqty, FullTotal As Double
        ' Case-column totals come in pairs taken from the text in column 14. TribTotRoundin and
        ' TribTotCase serve the grand total, tottribV and tottribP the group, and tottribas and
        ' tottribvt the district.
        Dim TribTotRoundin, TribTotCase, tottribV, tottribP, tottribas, tottribvt As Double
        Dim grpcr, scrnet, tgrpss As Double
        ' rs holds the product list and rs1 the districts, and both stay open across the loops.
        ' rs2, rs3 and rs4 are reopened for each product to read the sale, transferout and credit
        ' sums, and rs5 is used twice for the product and district code lists.
        Dim rs As New Recordset
        Dim rs1 As New Recordset
        Dim rs2 As New Recordset
        Dim rs3 As New Recordset
        Dim rs4 As New Recordset
        Dim rs5 As New Recordset
        Dim qstring As String
        Dim pnot As String = ""
        ' Only indices 1 to 16 are filled, giving the header text for grid columns 0 to 15.
        Dim strline(20) As String

        ' The label font is rebuilt from its own name and size, so only the style changes, to
        ' bold.
        [myform].[Label3].Font = New Font([myform].[Label3].Font.name.ToString, [myform].[Label3].Font.size, FontStyle.Bold)
        [myform].Text = "|| Sale Report, HQtr Product Wise ||"
        ' The caption shows the dates day first with two-digit years, while p_Dt1 and p_Dt2 keep
        ' their own text form for the SQL below.
        [myform].Label3.Text = "Sale Report, HQtr Product Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        If letterformat = 0 Then
            [myform].Show()
        Else
            [myform].Hide()
        End If
        strline(1) = "PNO"
        strline(2) = "HQtr / GROUP / PRODUCT"
        strline(3) = "QTY"
        strline(4) = "FREE"
        strline(5) = "RPL"
        strline(6) = "FREE AMT"
        strline(7) = "AMT"
        strline(8) = "DISC"
        strline(9) = "AMT-DISC"
        strline(10) = "TAX"
        strline(11) = "CR QTY"
        strline(12) = "CR FREE QTY"
        strline(13) = "CR AMT"
        strline(14) = "NET QTY"
        strline(15) = "CASES"
        strline(16) = "GROSS AMOUNT"


        ' Row 0 is the single fixed header row. The 16 columns match the strline headers, and
        ' column 14 is later read back through Cols - 2, so the column count and that position
        ' must change together.
        [myform].MSHFlexGrid1.Rows = 3
        [myform].MSHFlexGrid1.Cols = 16
        [myform].mshflexgrid1.fixedrows = 1
        For i = 1 To 16
            [myform].MSHFlexGrid1.TextMatrix(0, i - 1) = strline(i)
        Next
        [myform].MSHFlexGrid1.ColWidth(0) = 800
        [myform].MSHFlexGrid1.ColWidth(1) = 3000
        [myform].MSHFlexGrid1.ColWidth(2) = 1000
        [myform].MSHFlexGrid1.ColWidth(3) = 1000
        [myform].MSHFlexGrid1.ColWidth(4) = 800
        [myform].MSHFlexGrid1.ColWidth(5) = 1300
        [myform].MSHFlexGrid1.ColWidth(6) = 1500
        [myform].MSHFlexGrid1.ColWidth(7) = 1500
        [myform].MSHFlexGrid1.ColWidth(8) = 1400
        [myform].MSHFlexGrid1.ColWidth(9) = 1200
        [myform].MSHFlexGrid1.ColWidth(10) = 1200
        [myform].MSHFlexGrid1.ColWidth(11) = 1500
        [myform].MSHFlexGrid1.ColWidth(12) = 1300
        [myform].MSHFlexGrid1.ColWidth(13) = 1200
        [myform].MSHFlexGrid1.ColWidth(14) = 1000
        [myform].MSHFlexGrid1.ColWidth(15) = 2000
        ' In the flex grid's alignment settings, 1 is left-centre and 7 is right-centre. The PNO,
        ' name and CASES columns sit left and the numeric columns sit right.
        [myform].MSHFlexGrid1.ColAlignment(0) = 1
        [myform].MSHFlexGrid1.ColAlignmentfixed(0) = 1
        [myform].MSHFlexGrid1.ColAlignment(1) = 1
        [myform].MSHFlexGrid1.ColAlignmentfixed(0) = 1
        [myform].MSHFlexGrid1.ColAlignment(2) = 7
        [myform].MSHFlexGrid1.ColAlignmentfixed(2) = 7
        [myform].MSHFlexGrid1.ColAlignment(3) = 7
        [myform].MSHFlexGrid1.ColAlignmentfixed(3) = 7
        [myform].MSHFlexGrid1.ColAlignment(4) = 7
        [myform].MSHFlexGrid1.ColAlignmentfixed(4) = 7
        [myform].MSHFlexGrid1.ColAlignment(5) = 7
        [myform].MSHFlexGrid1.ColAlignmentfixed(5) = 7
        [myform].MSHFlexGrid1.ColAlignment(6) = 7
        [myform].MSHFlexGrid1.ColAlignmentfixed(6) = 7
        [myform].MSHFlexGrid1.ColAlignment(7) = 7
        [myform].MSHFlexGrid1.ColAlignmentfixed(7) = 7
        [myform].MSHFlexGrid1.ColAlignment(8) = 7
        [myform].MSHFlexGrid1.ColAlignmentfixed(8) = 7
        [myform].MSHFlexGrid1.ColAlignment(9) = 7
        [myform].MSHFlexGrid1.ColAlignmentfixed(9) = 7
        [myform].MSHFlexGrid1.ColAlignment(10) = 7
        [myform].MSHFlexGrid1.ColAlignmentfixed(10) = 7
        [myform].MSHFlexGrid1.ColAlignment(11) = 7
        [myform].MSHFlexGrid1.ColAlignmentfixed(11) = 7
        [myform].MSHFlexGrid1.ColAlignment(12) = 7
        [myform].MSHFlexGrid1.ColAlignmentfixed(12) = 7
        [myform].MSHFlexGrid1.ColAlignment(13) = 7
        [myform].MSHFlexGrid1.ColAlignmentfixed(13) = 7
        [myform].MSHFlexGrid1.ColAlignment(14) = 1
        [myform].MSHFlexGrid1.ColAlignmentfixed(14) = 1
        [myform].MSHFlexGrid1.ColAlignment(15) = 7
        [myform].MSHFlexGrid1.ColAlignmentfixed(15) = 7

        ' This progress bar is polled through JK_ReSetProgressbar before the district loop, for
        ' each district and before the grand totals. Whenever that call returns True, the method
        ' closes the bar and the connection and exits, leaving the grid as far as it got.
        JK_ShowProgressbar("Sale Report, HQtr Product Wise... ", "Preparing...Plz Wait...", [myform], 0, 0, "")

        ' These resets restate the zero defaults of the fresh locals. The group block is reset
        ' again for every district inside the loop.
        disttotqty = 0
        disttotamt = 0
        disttotfreeamt = 0
        disttottax = 0
        disttotnetamt = 0
        disttotdisc = 0
        grpcr = 0
        scrnet = 0
        grandtotqty = 0
        grandtotfree = 0
        grandtotcrfree = 0
        grandtotrepl = 0
        grandtotamt = 0
        grandtotfreeamt = 0
        grandtottax = 0
        grandtotdisc = 0
        grandtotnetamt = 0
        grandtotcrqty = 0
        grandtotcramt = 0
        grandtotnetqty = 0
        disttotnetqty = 0
        itm = ""
        grpname = ""
        totals = 0
        grptotqty = 0
        grptotfree = 0
        grptotcrfree = 0
        grptotrepl = 0
        grptotamt = 0
        grptotfreeamt = 0
        grptottax = 0
        grptotdisc = 0
        grptotnetamt = 0
        grptotcrqty = 0
        grptotcramt = 0
        tgrpss = 0
        disttotgross = 0

        ' cols is the index of the next grid row to write. With Rows raised from 3 to 4 and cols
        ' moved to 2, the first district name goes on row 2 and row 1 stays empty under the
        ' header.
        cols = 1
        [myform].MSHFlexGrid1.Rows = [myform].MSHFlexGrid1.Rows + 1
        cols = cols + 1

        ' The product list is every distinct product code found on sales and transfers out dated
        ' in the range, plus credits when allcr is True. The dates are pasted between # marks, so
        ' p_Dt1 and p_Dt2 must be text the database reads as dates.
        If allcr = True Then
            innersql = "select distinct pno1 from sale left join saledetail on sale.invno=saledetail.invno where sale.invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#  and pno1<>null " & _
                      " union select distinct pno1 from transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno where transferout.invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# and pno1<>null " & _
                      " union  Select distinct pno1 from Credit left join Creditdetail on Credit.Creditno=Creditdetail.Creditno where Credit.Creditdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#  and pno1<>null"
            qstring = ""
            qstring = "Select distinct pno1 from(" & innersql & ")"
        Else
            innersql = "select distinct pno1 from sale left join saledetail on sale.invno=saledetail.invno where sale.invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#  and pno1<>null " & _
                      " union select distinct pno1 from transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno where transferout.invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# and pno1<>null "
            qstring = ""
            qstring = "Select distinct pno1 from(" & innersql & ")"
        End If
        rs5 = Nothing
        rs5 = New Recordset
        rs5.Open(qstring, Conn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        ' Starting the list with "0" means every code is appended after a comma, so codes 4 and 9
        ' give "0,4,9". The IN list used for products below is never empty, even when nothing was
        ' sold in the range.
        pnot = "0"
        While rs5.EOF = False
            If pnot = "" Then
                pnot = rs5.Fields("pno1").Value
            Else
                pnot = pnot & "," & rs5.Fields("pno1").Value
            End If
            rs5.MoveNext()
        End While
        ' rs5 is closed and released here so the same variable can carry the district query next.
        If Not IsNothing(rs5) Then
            If rs5.State = 1 Then
                rs5.Close()
            End If
            rs5 = Nothing
        End If

        ' Districts are limited to those listed in p_tprod1 that have a party with a sale or
        ' transfer out in the range, or a credit when allcr is True. p_tprod1 is pasted into
        ' IN(...) unchanged, so it must already be a comma-separated list such as "3,5".
        If allcr = True Then
            innersql = "select distinct partydistrict from sale left join party on sale.pcode=party.pcode where partydistrict in(" & p_tprod1 & ") and sale.invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#  " & _
                      "union select distinct partydistrict from transferout left join party on transferout.pcode=party.pcode where partydistrict in(" & p_tprod1 & ") and transferout.invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#  " & _
                      "union  select distinct partydistrict from Credit left join party on Credit.pcode=party.pcode where partydistrict in(" & p_tprod1 & ") and Credit.creditdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# "
            qstring = ""
            qstring = " select distinct partydistrict from (" & innersql & ")"
        Else
            innersql = "select distinct partydistrict from sale left join party on sale.pcode=party.pcode where partydistrict in(" & p_tprod1 & ") and sale.invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#  " & _
                      "union select distinct partydistrict from transferout left join party on transferout.pcode=party.pcode where partydistrict in(" & p_tprod1 & ") and transferout.invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# "
            qstring = ""
            qstring = " select distinct partydistrict from (" & innersql & ")"
        End If
        rs5 = Nothing
        rs5 = New Recordset
        rs5.Open(qstring, Conn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        ' The same "0" seed as pnot applies here: districts 3 and 5 give "0,3,5".
        Dim partydistrict As String = "0"
        While rs5.EOF = False
            If partydistrict = "" Then
                partydistrict = rs5.Fields("partydistrict").Value
            Else
                partydistrict = partydistrict & "," & rs5.Fields("partydistrict").Value
            End If
            rs5.MoveNext()
        End While
        ' This first check comes before any data row is written, so stopping here leaves only the
        ' header in the grid.
        If JK_ReSetProgressbar("Sale Report, HQtr Product Wise... ", "Preparing...Plz Wait...", 0, 0, "", -1) = True Then JK_CloseProgressbar() : Conn.Close() : Exit Sub

        If Not IsNothing(rs5) Then
            If rs5.State = 1 Then
                rs5.Close()
            End If
            rs5 = Nothing
        End If

        ' Products must be saleable, belong to a group named in gpnme and appear in the code list.
        ' Ordering by groupname and then pname keeps each group contiguous, which the group-change
        ' test in the loop depends on. gpnme is pasted into IN(...) unchanged, so it must already
        ' be valid SQL list text.
        strsql = "Select product.* from product " & _
                  " WHERE saleable=True And groupname In (" & gpnme & ") And pno1 In (" & pnot & ") order by groupname,pname"
        rs = Nothing
        rs = New Recordset
        ' The static cursor gives a usable RecordCount and lets the product list be rewound with
        ' MoveFirst for every district.
        rs.Open(strsql, Conn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        ' Districts come back in name order and drive the outer loop. Each district becomes one
        ' block of the report.
        strsql = "Select district.districtname,district.districtno from district where district.districtno In(" & partydistrict & ") order by districtname"
        rs1 = Nothing
        rs1 = New Recordset
        rs1.Open(strsql, Conn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        ' When no district matches, nothing below runs, and the method goes straight to writing
        ' the user log.
        If rs1.RecordCount > 0 Then
            rs1.MoveFirst()
            totrows = rs1.RecordCount
            While rs1.EOF = False

                ' Group state is reset for every district. Setting grpname to "" forces a fresh
                ' group header for the first active product of each district, even if its group
                ' matches the last group of the previous district.
                itm = ""
                grpname = ""
                totals = 0
                grptotqty = 0
                grptotfree = 0
                grptotcrfree = 0
                grptotrepl = 0
                grptotamt = 0
                grptotfreeamt = 0
                grptottax = 0
                grptotdisc = 0
                grptotnetamt = 0
                grptotcrqty = 0
                grptotcramt = 0
                grptotgross = 0

                If JK_ReSetProgressbar("Sale Report, HQtr Product Wise... ", "Preparing...Plz Wait...", 0, 0, "", -1) = True Then JK_CloseProgressbar() : Conn.Close() : Exit Sub
                ' j = 1 marks that this district's name has not been written yet. The name is
                ' written only before the first product with activity, so a district with no
                ' activity gets no header row.
                j = 1
                Dim distcode As Integer
                distcode = rs1.Fields("districtno").Value
                If rs.RecordCount > 0 Then
                    rs.MoveFirst()
                End If
                While rs.EOF = False

                    ' Per-product values are zeroed so that a query block skipped by qtype, or a
                    ' NULL sum, cannot carry numbers over from the previous product.
                    ss = 0
                    ssfree = 0
                    ssrepl = 0
                    sss = 0
                    sssdis = 0
                    val11 = 0
                    val12 = 0
                    val10 = 0
                    val9 = 0
                    disttotnetqty = 0
                    val1 = 0
                    val2 = 0
                    val6 = 0
                    val3 = 0
                    val4 = 0
                    scrfree = 0
                    ssnetamt = 0
                    ssnetamt1 = 0
                    Dim prodcode As String

                    prodcode = rs.Fields("pno1").Value

                    ' qtype picks the sources: 1 reads sales only, 2 reads transfers out only, and
                    ' 3 reads both. Credits are read whatever qtype is.
                    If qtype = 1 Or qtype = 3 Then
                        ' This sums the saledetail lines for this product on invoices dated in the
                        ' range whose party belongs to this district. SSS is quantity times rate
                        ' before discount, FREAMT values the free quantity at rate, and NetAmt
                        ' feeds the gross column. Str puts a leading space before a non-negative
                        ' number, which LTrim removes.
                        strsql = "select sum(quantity) as ss,sum(NetAmount) as NetAmt,sum(freequantity) as ssfree,sum(repqty) as ssrepl,sum(quantity*rate) as sss,sum(discount) as sssdis,SUM(freequantity*rate) AS FREAMT,SUM(TAX) AS TAXV from saledetail" & _
                                " where invno in (select sale.invno from sale where ((invdate between # " & p_Dt1 & "# And # " & p_Dt2 & "# ) And pcode in(select party.pcode from party where partydistrict=" & LTrim(RTrim(Str(distcode))) & "))) And pno1= " & LTrim(RTrim(Str(prodcode)))
                        rs2 = Nothing
                        rs2 = New Recordset
                        rs2.Open(strsql, Conn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                        ' An aggregate over no matching lines still returns one row, with NULL in
                        ' each sum. The IsDBNull checks keep those values at zero.
                        If Not IsDBNull(rs2.Fields("ss").Value) Then
                            ss = rs2.Fields("ss").Value
                        End If
                        If Not IsDBNull(rs2.Fields("ssfree").Value) Then
                            ssfree = rs2.Fields("ssfree").Value
                        End If
                        If Not IsDBNull(rs2.Fields("ssrepl").Value) Then
                            ssrepl = rs2.Fields("ssrepl").Value
                        End If
                        If Not IsDBNull(rs2.Fields("SSS").Value) Then
                            sss = rs2.Fields("SSS").Value
                        End If
                        If Not IsDBNull(rs2.Fields("sssdis").Value) Then
                            sssdis = rs2.Fields("sssdis").Value
                        End If
                        If Not IsDBNull(rs2.Fields("FREAMT").Value) Then
                            val11 = rs2.Fields("FREAMT").Value
                        End If
                        If Not IsDBNull(rs2.Fields("TAXV").Value) Then
                            val10 = rs2.Fields("TAXV").Value
                        End If
                        If Not IsDBNull(rs2.Fields("NetAmt").Value) Then
                            ssnetamt = rs2.Fields("NetAmt").Value
                        End If

                        If Not IsNothing(rs2) Then
                            If rs2.State = 1 Then
                                rs2.Close()
                            End If
                            rs2 = Nothing
                        End If
                    End If
                    If qtype = 2 Or qtype = 3 Then
                        ' The same sums are taken from transferoutdetail into the val* variables.
                        ' The net amount is read as TNetAmt into ssnetamt1.
                        strsql = "select sum(quantity) as ss,sum(netamount) as TNetAmt,sum(freequantity) as ssfree,sum(repqty) as ssrepl,sum(quantity*rate) as sss,sum(discount) as sssdis,SUM(freequantity*rate) AS FREAMT,SUM(TAX) AS TAXV from transferoutdetail" & _
                                " where invno in (select transferout.invno from transferout where ((invdate between # " & p_Dt1 & "# And # " & p_Dt2 & "# ) And pcode in(select party.pcode from party where partydistrict=" & LTrim(RTrim(Str(distcode))) & ")) )" & _
                                " And pno1= " & LTrim(RTrim(Str(prodcode)))
                        rs3 = Nothing
                        rs3 = New Recordset
                        rs3.Open(strsql, Conn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                        If Not IsDBNull(rs3.Fields("ss").Value) Then
                            val1 = rs3.Fields("ss").Value
                        End If
                        If Not IsDBNull(rs3.Fields("ssfree").Value) Then
                            val2 = rs3.Fields("ssfree").Value
                        End If
                        If Not IsDBNull(rs3.Fields("ssrepl").Value) Then
                            val6 = rs3.Fields("ssrepl").Value
                        End If
                        If Not IsDBNull(rs3.Fields("SSS").Value) Then
                            val3 = rs3.Fields("SSS").Value
                        End If
                        If Not IsDBNull(rs3.Fields("sssdis").Value) Then
                            val4 = rs3.Fields("sssdis").Value
                        End If
                        If Not IsDBNull(rs3.Fields("FREAMT").Value) Then
                            val12 = rs3.Fields("FREAMT").Value
                        End If
                        If Not IsDBNull(rs3.Fields("TAXV").Value) Then
                            val9 = rs3.Fields("TAXV").Value
                        End If
                        If Not IsDBNull(rs3.Fields("TNetAmt").Value) Then
                            ssnetamt1 = rs3.Fields("TNetAmt").Value
                        End If

                        If Not IsNothing(rs3) Then
                            If rs3.State = 1 Then
                                rs3.Close()
                            End If
                            rs3 = Nothing
                        End If
                    End If

                    ' Credit sums count only lines whose status is not 'P'. SSS here is amount
                    ' less discount per line, summed. This recordset stays open past the row test
                    ' because its quantity, free and amount fields are read again while the row is
                    ' written.
                    strsql = "select sum(quantity) as ss,sum(quantityfree) as ssfree, sum((amount)-discount) as sss from creditdetail" & _
                             " where creditno in (select credit.creditno from credit where ((creditdate between # " & p_Dt1 & "# And # " & p_Dt2 & "# ) And pcode in(select party.pcode from party where partydistrict =" & LTrim(RTrim(Str(distcode))) & "))) And (pno1= " & LTrim(RTrim(Str(prodcode))) & " And status<>'P')"
                    rs4 = Nothing
                    rs4 = New Recordset
                    rs4.Open(strsql, Conn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                    sscr = 0
                    If Not IsDBNull(rs4.Fields("SSS").Value) Then
                        sscr = rs4.Fields("SSS").Value
                    End If
                    ' A product row is written only when at least one of these sums is positive.
                    ' Tax or free value alone does not make a row appear, and neither do sums that
                    ' are all zero or negative.
                    If ss > 0 Or ssfree > 0 Or ssrepl > 0 Or val1 > 0 Or val2 > 0 Or val6 > 0 Or sscr > 0 Or ssnetamt > 0 Or ssnetamt2 > 0 Or ssnetamt1 > 0 Then

                        If j > 0 Then
                            ' Before the first active product, the district name goes in column 1
                            ' on its own row, with a yellow cell (RGB 255, 255, 0).
                            [myform].MSHFlexGrid1.Row = cols
                            [myform].MSHFlexGrid1.Col = 1
                            [myform].MSHFlexGrid1.CellBackColor = Color.FromArgb(255, 255, 0)
                            [myform].MSHFlexGrid1.TextMatrix(cols, 1) = rs1.Fields("districtname").Value
                            [myform].MSHFlexGrid1.Rows = [myform].MSHFlexGrid1.Rows + 1
                            cols = cols + 1
                            j = 0
                        End If
                        itm = rs.Fields("groupname").Value
                        ' A change of group name, compared without regard to case, closes the
                        ' previous group. Its GROUP TOTAL row is written only when that group
                        ' printed more than one product, so a one-product group gets no total row.
                        ' The new group name then goes on a yellow row and the group totals
                        ' restart.
                        If UCase(itm) <> UCase(grpname) Then
                            If totals > 1 Then
                                [myform].MSHFlexGrid1.Rows = [myform].MSHFlexGrid1.Rows + 1
                                [myform].MSHFlexGrid1.Row = cols
                                [myform].MSHFlexGrid1.Col = 1
                                [myform].MSHFlexGrid1.CellFontBold = True
                                ' Val(totals) shows how many product rows the group printed, for
                                ' example "GROUP TOTAL : 3".
                                [myform].MSHFlexGrid1.TextMatrix(cols, 1) = "GROUP TOTAL : " & Val(totals)
                                [myform].MSHFlexGrid1.Row = cols
                                [myform].MSHFlexGrid1.Col = 2
                                [myform].MSHFlexGrid1.CellFontBold = True
                                [myform].MSHFlexGrid1.TextMatrix(cols, 2) = grptotqty
                                [myform].MSHFlexGrid1.Row = cols
                                [myform].MSHFlexGrid1.Col = 3
                                [myform].MSHFlexGrid1.CellFontBold = True
                                [myform].MSHFlexGrid1.TextMatrix(cols, 3) = grptotfree
                                [myform].MSHFlexGrid1.Row = cols
                                [myform].MSHFlexGrid1.Col = 4
                                [myform].MSHFlexGrid1.CellFontBold = True
                                [myform].MSHFlexGrid1.TextMatrix(cols, 4) = grptotrepl
                                [myform].MSHFlexGrid1.Row = cols
                                [myform].MSHFlexGrid1.Col = 5
                                [myform].MSHFlexGrid1.CellFontBold = True
                                [myform].MSHFlexGrid1.TextMatrix(cols, 5) = Format(grptotfreeamt, "########0.00")
                                [myform].MSHFlexGrid1.Row = cols
                                [myform].MSHFlexGrid1.Col = 6
                                [myform].MSHFlexGrid1.CellFontBold = True
                                [myform].MSHFlexGrid1.TextMatrix(cols, 6) = Format(grptotamt, "########0.00")
                                [myform].MSHFlexGrid1.Row = cols
                                [myform].MSHFlexGrid1.Col = 7
                                [myform].MSHFlexGrid1.CellFontBold = True
                                [myform].MSHFlexGrid1.TextMatrix(cols, 7) = Format(grptotdisc, "########0.00")
                                [myform].MSHFlexGrid1.Row = cols
                                [myform].MSHFlexGrid1.Col = 8
                                [myform].MSHFlexGrid1.CellFontBold = True
                                [myform].MSHFlexGrid1.TextMatrix(cols, 8) = Format(grptotnetamt, "########0.00")
                                [myform].MSHFlexGrid1.Row = cols
                                [myform].MSHFlexGrid1.Col = 9
                                [myform].MSHFlexGrid1.CellFontBold = True
                                [myform].MSHFlexGrid1.TextMatrix(cols, 9) = Format(grptottax, "########0.00")
                                [myform].MSHFlexGrid1.Row = cols
                                [myform].MSHFlexGrid1.Col = 10
                                [myform].MSHFlexGrid1.CellFontBold = True
                                [myform].MSHFlexGrid1.TextMatrix(cols, 10) = Format(grptotcrqty, "########0.00")
                                [myform].MSHFlexGrid1.Col = 11
                                [myform].MSHFlexGrid1.CellFontBold = True
                                [myform].MSHFlexGrid1.TextMatrix(cols, 11) = Format(grptotcrfree, "########0.00")
                                [myform].MSHFlexGrid1.Row = cols
                                [myform].MSHFlexGrid1.Col = 12
                                [myform].MSHFlexGrid1.CellFontBold = True
                                [myform].MSHFlexGrid1.TextMatrix(cols, 12) = Format(grptotcramt, "########0.00")
                                [myform].MSHFlexGrid1.Row = cols
                                [myform].MSHFlexGrid1.Col = 13
                                [myform].MSHFlexGrid1.CellFontBold = True
                                ' Group net quantity is sold plus free plus replacement minus
                                ' credited quantity, for example 10 + 2 + 1 - 3 = 10.
                                [myform].MSHFlexGrid1.TextMatrix(cols, 13) = Format(grptotqty + grptotfree + grptotrepl - grptotcrqty, "########0.00")
                                [myform].MSHFlexGrid1.Row = cols
                                [myform].MSHFlexGrid1.Col = 14
                                [myform].MSHFlexGrid1.CellFontBold = True
                                ' The group case figure joins the two summed parts of the
                                ' products' case texts with "-". Both parts restart when a new
                                ' group header is written.
                                [myform].MSHFlexGrid1.TextMatrix(cols, 14) = tottribV & "-" & tottribP
                                [myform].MSHFlexGrid1.TextMatrix(cols, 15) = Format(grptotgross, "########0.00")
                                [myform].MSHFlexGrid1.Row = cols
                                [myform].MSHFlexGrid1.Col = 15
                                [myform].MSHFlexGrid1.CellFontBold = True
                                cols = cols + 1
                            End If
                            [myform].MSHFlexGrid1.Row = cols
                            [myform].MSHFlexGrid1.Col = 1
                            [myform].MSHFlexGrid1.CellBackColor = Color.FromArgb(255, 255, 0)
                            [myform].MSHFlexGrid1.TextMatrix(cols, 1) = rs.Fields("groupname").Value
                            [myform].MSHFlexGrid1.Rows = [myform].MSHFlexGrid1.Rows + 1
                            cols = cols + 1
                            ' The group totals are cleared only after the total row above is
                            ' written, so that row shows the finished group.
                            totals = 0
                            grptotqty = 0
                            grptotfree = 0
                            grptotrepl = 0
                            grptotamt = 0
                            grptotfreeamt = 0
                            grptottax = 0
                            grptotdisc = 0
                            grptotnetamt = 0
                            grptotcrqty = 0
                            grptotcramt = 0
                            tottribV = 0
                            tottribP = 0
                            grptotcrfree = 0
                            grptotgross = 0
                        End If

                        ' grpname is set after the change test, so the next product is compared
                        ' against this product's group.
                        grpname = rs.Fields("groupname").Value
                        totals = totals + 1
                        [myform].MSHFlexGrid1.TextMatrix(cols, 0) = rs.Fields("pno1").Value
                        [myform].MSHFlexGrid1.TextMatrix(cols, 1) = rs.Fields("pname").Value

                        ' Each column merges the sale and transferout figures and adds only
                        ' positive parts. A sale sum of -2 and a transfer sum of 5 put 5 in QTY.
                        totss = 0
                        If ss > 0 Then
                            totss = totss + ss
                        End If
                        If val1 > 0 Then
                            totss = totss + val1
                        End If
                        [myform].MSHFlexGrid1.TextMatrix(cols, 2) = totss
                        ' Each merged value goes into both the district and the group totals. The
                        ' grand totals receive them later, through the district totals.
                        disttotqty = disttotqty + totss
                        grptotqty = grptotqty + totss
                        ssnetval = 0
                        If ssfree > 0 Then
                            ssnetval = ssnetval + ssfree
                        End If
                        If val2 > 0 Then
                            ssnetval = ssnetval + val2
                        End If
                        [myform].MSHFlexGrid1.TextMatrix(cols, 3) = ssnetval
                        disttotfree = disttotfree + ssnetval
                        grptotfree = grptotfree + ssnetval
                        ss1 = 0
                        If ssrepl > 0 Then
                            ss1 = ss1 + ssrepl
                        End If
                        If val6 > 0 Then
                            ss1 = ss1 + val6
                        End If
                        [myform].MSHFlexGrid1.TextMatrix(cols, 4) = ss1
                        disttotrepl = disttotrepl + ss1
                        grptotrepl = grptotrepl + ss1
                        ss4 = 0
                        If val11 > 0 Then
                            ss4 = ss4 + val11
                        End If
                        If val12 > 0 Then
                            ss4 = ss4 + val12
                        End If
                        [myform].MSHFlexGrid1.TextMatrix(cols, 5) = Format(ss4, "########0.00")
                        disttotfreeamt = disttotfreeamt + ss4
                        grptotfreeamt = grptotfreeamt + ss4
                        val13 = 0
                        val14 = 0
                        If sss > 0 Then
                            val13 = val13 + sss
                        End If
                        If val3 > 0 Then
                            val13 = val13 + val3
                        End If
                        [myform].MSHFlexGrid1.TextMatrix(cols, 6) = Format(val13, "########0.00")
                        disttotamt = disttotamt + val13
                        grptotamt = grptotamt + val13
                        If sssdis > 0 Then
                            val14 = val14 + sssdis
                        End If
                        If val4 > 0 Then
                            val14 = val14 + val4
                        End If
                        [myform].MSHFlexGrid1.TextMatrix(cols, 7) = Format(val14, "########0.00")
                        disttotdisc = disttotdisc + val14
                        grptotdisc = grptotdisc + val14
                        ' AMT-DISC is the merged amount less the merged discount, for example 500
                        ' - 40 = 460. That difference is what the group and district net totals
                        ' collect.
                        disttotnetamt = disttotnetamt + (val13 - val14)
                        grptotnetamt = grptotnetamt + (val13 - val14)
                        [myform].MSHFlexGrid1.TextMatrix(cols, 8) = Format(val13 - val14, "########0.00")
                        ' scrqty first holds the credited quantity, which feeds CR QTY, the credit
                        ' quantity totals and NET QTY. It is later reused for the credited amount,
                        ' so those uses must stay before that reassignment.
                        scrqty = 0

                        If Not IsDBNull(rs4.Fields("ss").Value) Then
                            scrqty = rs4.Fields("ss").Value
                        End If
                        ' scrfree was zeroed with the other per-product values, so a NULL credit
                        ' free sum leaves 0 here.
                        If Not IsDBNull(rs4.Fields("ssfree").Value) Then
                            scrfree = rs4.Fields("ssfree").Value
                            grptotcrfree = grptotcrfree + scrfree
                            disttotcrfree = disttotcrfree + scrfree
                        End If
                        disttotcrqty = disttotcrqty + scrqty
                        grptotcrqty = grptotcrqty + scrqty
                        ' TAX adds the sale tax and the transfer tax, again taking only positive
                        ' parts.
                        totscr = 0
                        If val10 > 0 Then
                            totscr = totscr + val10
                        End If
                        If val9 > 0 Then
                            totscr = totscr + val9
                        End If
                        [myform].MSHFlexGrid1.TextMatrix(cols, 9) = Format(totscr, "########0.00")
                        disttottax = disttottax + totscr
                        grptottax = grptottax + totscr
                        [myform].MSHFlexGrid1.TextMatrix(cols, 10) = Format(scrqty, "########0.00")
                        [myform].MSHFlexGrid1.TextMatrix(cols, 11) = Format(scrfree, "########0.00")
                        ' Row net quantity works the same way as the group's: quantity 10, free 2,
                        ' replacement 1 and credited 3 give 10.
                        [myform].MSHFlexGrid1.TextMatrix(cols, 13) = Format(totss + ssnetval + ss1 - scrqty, "########0.00")
                        disttotnetqty = disttotnetqty + (totss + ssnetval + ss1 - scrqty)
                        scrqty = 0
                        ' From here on, scrqty is the credited amount (amount less discount,
                        ' summed). It fills CR AMT and the credit amount totals.
                        If Not IsDBNull(rs4.Fields("SSS").Value) Then
                            scrqty = rs4.Fields("SSS").Value
                        End If
                        [myform].MSHFlexGrid1.TextMatrix(cols, 12) = Format(scrqty, "########0.00")
                        noofcase = 0
                        tstr = ""
                        ' The product's noofcase and the merged quantity are passed to CaseConv,
                        ' and its text goes into the CASES column.
                        noofcase = rs.Fields("noofcase").Value
                        [myform].MSHFlexGrid1.TextMatrix(cols, 14) = CaseConv(noofcase, totss, 0)
                        ' With 16 columns, Cols - 2 is column 14, so this reads back the CaseConv
                        ' text just written.
                        tstr = [myform].MSHFlexGrid1.TextMatrix(cols, ([myform].MSHFlexGrid1.Cols - 2))

                        ' The case text is split at its first "-". The part before it is added to
                        ' the grand, group and district first totals, and the part after it to the
                        ' second totals, so "3-5" adds 3 and 5. With no dash, InStr is 0: the
                        ' first part is skipped and Val of the whole text goes into the second
                        ' totals. A leading dash also skips the first part.
                        If InStr(tstr, "-") > 1 Then
                            TribTotRoundin = TribTotRoundin + Val(Mid(tstr, 1, InStr(tstr, "-") - 1))
                        End If
                        TribTotCase = TribTotCase + Val(Mid(tstr, InStr(tstr, "-") + 1))
                        If InStr(tstr, "-") > 1 Then
                            tottribV = tottribV + Val(Mid(tstr, 1, InStr(tstr, "-") - 1))
                        End If
                        tottribP = tottribP + Val(Mid(tstr, InStr(tstr, "-") + 1))
                        If InStr(tstr, "-") > 1 Then
                            tottribas = tottribas + Val(Mid(tstr, 1, InStr(tstr, "-") - 1))
                        End If
                        tottribvt = tottribvt + Val(Mid(tstr, InStr(tstr, "-") + 1))

                        disttotcramt = disttotcramt + scrqty
                        grptotcramt = grptotcramt + scrqty
                        ' GROSS AMOUNT adds the stored net amounts of the sale and transferout
                        ' lines, taking only positive parts. Credits are not subtracted from it.
                        grossamt = 0
                        If ssnetamt > 0 Then
                            grossamt = grossamt + ssnetamt
                        End If
                        If ssnetamt1 > 0 Then
                            grossamt = grossamt + ssnetamt1
                        End If
                        If ssnetamt2 > 0 Then
                            grossamt = grossamt + ssnetamt2
                        End If
                        [myform].MSHFlexGrid1.TextMatrix(cols, 15) = Format(grossamt, "########0.00")
                        grptotgross = grptotgross + grossamt
                        disttotgross = disttotgross + grossamt
                        ' Each written product row grows the grid by one and moves cols to the new
                        ' empty row.
                        [myform].MSHFlexGrid1.Rows = [myform].MSHFlexGrid1.Rows + 1
                        cols = cols + 1
                    End If
                    ' The credit recordset is closed for every product, written or not, before
                    ' moving to the next product.
                    If Not IsNothing(rs4) Then
                        If rs4.State = 1 Then
                            rs4.Close()
                        End If
                        rs4 = Nothing
                    End If
                    rs.MoveNext()
                End While
                ' Once the product pass ends, the district's last group gets its total row here,
                ' under the same more-than-one-product rule.
                If totals > 1 Then
                    [myform].MSHFlexGrid1.Rows = [myform].MSHFlexGrid1.Rows + 1
                    [myform].MSHFlexGrid1.Row = cols
                    [myform].MSHFlexGrid1.Col = 1
                    [myform].MSHFlexGrid1.CellFontBold = True
                    [myform].MSHFlexGrid1.TextMatrix(cols, 1) = "GROUP TOTAL : " & Val(totals)
                    [myform].MSHFlexGrid1.Row = cols
                    [myform].MSHFlexGrid1.Col = 2
                    [myform].MSHFlexGrid1.CellFontBold = True
                    [myform].MSHFlexGrid1.TextMatrix(cols, 2) = grptotqty
                    [myform].MSHFlexGrid1.Row = cols
                    [myform].MSHFlexGrid1.Col = 3
                    [myform].MSHFlexGrid1.CellFontBold = True
                    [myform].MSHFlexGrid1.TextMatrix(cols, 3) = grptotfree
                    [myform].MSHFlexGrid1.Row = cols
                    [myform].MSHFlexGrid1.Col = 4
                    [myform].MSHFlexGrid1.CellFontBold = True
                    [myform].MSHFlexGrid1.TextMatrix(cols, 4) = grptotrepl
                    [myform].MSHFlexGrid1.Row = cols
                    [myform].MSHFlexGrid1.Col = 5
                    [myform].MSHFlexGrid1.CellFontBold = True
                    [myform].MSHFlexGrid1.TextMatrix(cols, 5) = Format(grptotfreeamt, "########0.00")
                    [myform].MSHFlexGrid1.Row = cols
                    [myform].MSHFlexGrid1.Col = 6
                    [myform].MSHFlexGrid1.CellFontBold = True
                    [myform].MSHFlexGrid1.TextMatrix(cols, 6) = Format(grptotamt, "########0.00")
                    [myform].MSHFlexGrid1.Row = cols
                    [myform].MSHFlexGrid1.Col = 7
                    [myform].MSHFlexGrid1.CellFontBold = True
                    [myform].MSHFlexGrid1.TextMatrix(cols, 7) = Format(grptotdisc, "########0.00")
                    [myform].MSHFlexGrid1.Row = cols
                    [myform].MSHFlexGrid1.Col = 8
                    [myform].MSHFlexGrid1.CellFontBold = True
                    [myform].MSHFlexGrid1.TextMatrix(cols, 8) = Format(grptotnetamt, "########0.00")
                    [myform].MSHFlexGrid1.Row = cols
                    [myform].MSHFlexGrid1.Col = 9
                    [myform].MSHFlexGrid1.CellFontBold = True
                    [myform].MSHFlexGrid1.TextMatrix(cols, 9) = Format(grptottax, "########0.00")
                    [myform].MSHFlexGrid1.Row = cols
                    [myform].MSHFlexGrid1.Col = 10
                    [myform].MSHFlexGrid1.CellFontBold = True
                    [myform].MSHFlexGrid1.TextMatrix(cols, 10) = Format(grptotcrqty, "########0.00")
                    [myform].MSHFlexGrid1.Row = cols
                    [myform].MSHFlexGrid1.Col = 11
                    [myform].MSHFlexGrid1.CellFontBold = True
                    [myform].MSHFlexGrid1.TextMatrix(cols, 11) = Format(grptotcrfree, "########0.00")
                    [myform].MSHFlexGrid1.Row = cols
                    [myform].MSHFlexGrid1.Col = 12
                    [myform].MSHFlexGrid1.CellFontBold = True
                    [myform].MSHFlexGrid1.TextMatrix(cols, 12) = Format(grptotcramt, "########0.00")
                    [myform].MSHFlexGrid1.Row = cols
                    [myform].MSHFlexGrid1.Col = 13
                    [myform].MSHFlexGrid1.CellFontBold = True
                    [myform].MSHFlexGrid1.TextMatrix(cols, 13) = Format(grptotqty + grptotfree + grptotrepl - grptotcrqty, "########0.00")
                    [myform].MSHFlexGrid1.Row = cols
                    [myform].MSHFlexGrid1.Col = 14
                    [myform].MSHFlexGrid1.CellFontBold = True
                    [myform].MSHFlexGrid1.TextMatrix(cols, 14) = tottribV & "-" & tottribP
                    ' Here the gross is formatted with "#.00", which drops the leading zero below
                    ' 1: 0.5 shows as ".50", unlike the "########0.00" used elsewhere.
                    [myform].MSHFlexGrid1.TextMatrix(cols, 15) = Format(grptotgross, "#.00")
                    [myform].MSHFlexGrid1.Row = cols
                    [myform].MSHFlexGrid1.Col = 15
                    [myform].MSHFlexGrid1.CellFontBold = True
                    cols = cols + 1
                End If
                ' The district TOTAL row and its "Less Cr :" row appear only when some district
                ' total is positive. Only then are the district totals added into the grand
                ' totals.
                If disttotqty > 0 Or disttotfree > 0 Or disttotrepl > 0 Or disttotamt > 0 Or disttotdisc > 0 Or disttotnetamt > 0 Or disttotcramt > 0 Or disttotgross > 0 Then
                    [myform].MSHFlexGrid1.Row = cols
                    [myform].MSHFlexGrid1.Col = 1
                    [myform].MSHFlexGrid1.CellFontBold = True
                    [myform].MSHFlexGrid1.TextMatrix(cols, 1) = "TOTAL : "
                    [myform].MSHFlexGrid1.Row = cols
                    [myform].MSHFlexGrid1.Col = 2
                    [myform].MSHFlexGrid1.CellFontBold = True
                    [myform].MSHFlexGrid1.TextMatrix(cols, 2) = disttotqty
                    [myform].MSHFlexGrid1.Row = cols
                    [myform].MSHFlexGrid1.Col = 3
                    [myform].MSHFlexGrid1.CellFontBold = True
                    [myform].MSHFlexGrid1.TextMatrix(cols, 3) = disttotfree
                    [myform].MSHFlexGrid1.Row = cols
                    [myform].MSHFlexGrid1.Col = 4
                    [myform].MSHFlexGrid1.CellFontBold = True
                    [myform].MSHFlexGrid1.TextMatrix(cols, 4) = disttotrepl
                    [myform].MSHFlexGrid1.Row = cols
                    [myform].MSHFlexGrid1.Col = 5
                    [myform].MSHFlexGrid1.CellFontBold = True
                    [myform].MSHFlexGrid1.TextMatrix(cols, 5) = Format(disttotfreeamt, "########0.00")
                    [myform].MSHFlexGrid1.Row = cols
                    [myform].MSHFlexGrid1.Col = 6
                    [myform].MSHFlexGrid1.CellFontBold = True
                    [myform].MSHFlexGrid1.TextMatrix(cols, 6) = Format(disttotamt, "########0.00")
                    [myform].MSHFlexGrid1.Row = cols
                    [myform].MSHFlexGrid1.Col = 7
                    [myform].MSHFlexGrid1.CellFontBold = True
                    [myform].MSHFlexGrid1.TextMatrix(cols, 7) = Format(disttotdisc, "########0.00")
                    [myform].MSHFlexGrid1.Row = cols
                    [myform].MSHFlexGrid1.Col = 8
                    [myform].MSHFlexGrid1.CellFontBold = True
                    [myform].MSHFlexGrid1.TextMatrix(cols, 8) = Format(disttotnetamt, "########0.00")
                    [myform].MSHFlexGrid1.Row = cols
                    [myform].MSHFlexGrid1.Col = 9
                    [myform].MSHFlexGrid1.CellFontBold = True
                    [myform].MSHFlexGrid1.TextMatrix(cols, 9) = Format(disttottax, "########0.00")
                    [myform].MSHFlexGrid1.Row = cols
                    [myform].MSHFlexGrid1.Col = 10
                    [myform].MSHFlexGrid1.CellFontBold = True
                    [myform].MSHFlexGrid1.TextMatrix(cols, 10) = Format(disttotcrqty, "########0.00")
                    [myform].MSHFlexGrid1.Row = cols
                    [myform].MSHFlexGrid1.Col = 11
                    [myform].MSHFlexGrid1.CellFontBold = True
                    [myform].MSHFlexGrid1.TextMatrix(cols, 11) = Format(disttotcrfree, "########0.00")
                    [myform].MSHFlexGrid1.Row = cols
                    [myform].MSHFlexGrid1.Col = 12
                    [myform].MSHFlexGrid1.CellFontBold = True
                    [myform].MSHFlexGrid1.TextMatrix(cols, 12) = Format(disttotcramt, "########0.00")
                    [myform].MSHFlexGrid1.Row = cols
                    [myform].MSHFlexGrid1.Col = 13
                    [myform].MSHFlexGrid1.CellFontBold = True
                    [myform].MSHFlexGrid1.TextMatrix(cols, 13) = Format(disttotqty + disttotfree + disttotrepl - disttotcrqty, "########0.00")
                    [myform].MSHFlexGrid1.Row = cols
                    [myform].MSHFlexGrid1.Col = 14
                    [myform].MSHFlexGrid1.CellFontBold = True
                    ' The district case figure uses tottribas and tottribvt, which are cleared at
                    ' the end of each district.
                    [myform].MSHFlexGrid1.TextMatrix(cols, 14) = tottribas & "-" & tottribvt
                    [myform].MSHFlexGrid1.TextMatrix(cols, 15) = Format(disttotgross, "########0.00")
                    [myform].MSHFlexGrid1.Row = cols
                    [myform].MSHFlexGrid1.Col = 15
                    [myform].MSHFlexGrid1.CellFontBold = True
                    [myform].MSHFlexGrid1.Rows = [myform].MSHFlexGrid1.Rows + 1
                    cols = cols + 1
                    ' The "Less Cr :" row shows the district net amount less the credit amount,
                    ' for example 1000 - 150 = 850. cols is not moved past this row, so the next
                    ' district's name is written in column 1 of this same row.
                    [myform].MSHFlexGrid1.Row = cols
                    [myform].MSHFlexGrid1.Col = 11
                    [myform].MSHFlexGrid1.CellFontBold = True
                    [myform].MSHFlexGrid1.TextMatrix(cols, 11) = "Less Cr :"
                    [myform].MSHFlexGrid1.Row = cols
                    [myform].MSHFlexGrid1.Col = 12
                    [myform].MSHFlexGrid1.CellFontBold = True
                    [myform].MSHFlexGrid1.TextMatrix(cols, 12) = Format(disttotnetamt - disttotcramt, "########0.00")
                    grandtotnetqty = grandtotnetqty + disttotnetqty
                    grandtotqty = grandtotqty + disttotqty
                    grandtotfree = grandtotfree + disttotfree
                    grandtotrepl = grandtotrepl + disttotrepl
                    grandtotamt = grandtotamt + disttotamt
                    grandtotfreeamt = grandtotfreeamt + disttotfreeamt
                    grandtottax = grandtottax + disttottax
                    grandtotdisc = grandtotdisc + disttotdisc
                    grandtotnetamt = grandtotnetamt + disttotnetamt
                    grandtotcrqty = grandtotcrqty + disttotcrqty
                    grandtotcramt = grandtotcramt + disttotcramt
                    grandtotcrfree = grandtotcrfree + disttotcrfree
                    FullTotal = FullTotal + disttotgross
                End If
                ' District totals, including its case pair, restart for the next district whether
                ' or not a total row was printed.
                tottribas = 0
                tottribvt = 0
                disttotqty = 0
                disttotfree = 0
                disttotrepl = 0
                disttotamt = 0
                disttotfreeamt = 0
                disttottax = 0
                disttotdisc = 0
                disttotnetamt = 0
                disttotcrqty = 0
                disttotcramt = 0
                disttotcrfree = 0
                disttotnetqty = 0
                disttotgross = 0

                rs1.MoveNext()
                If JK_ReSetProgressbar("Sale Report, HQtr Product Wise... ", "Preparing...Plz Wait...", 0, 0, "", -1) = True Then JK_CloseProgressbar() : Conn.Close() : Exit Sub
            End While
            ' rs stays open through the whole district loop because each district rewinds it, so
            ' it is closed only here.
            If Not IsNothing(rs) Then
                If rs.State = 1 Then
                    rs.Close()
                End If
                rs = Nothing
            End If

            If JK_ReSetProgressbar("Sale Report, HQtr Product Wise... ", "Preparing...Plz Wait...", 0, 0, "", -1) = True Then JK_CloseProgressbar() : Conn.Close() : Exit Sub
            ' The grand total section appears only when some grand total is positive.
            If grandtotqty > 0 Or grandtotfree > 0 Or grandtotrepl > 0 Or grandtotamt > 0 Or grandtotdisc > 0 Or grandtotnetamt > 0 Or grandtotcramt > 0 Or FullTotal > 0 Then

                ' Adding two rows and moving cols by two leaves at least one empty row between the
                ' last district block and the grand total row.
                [myform].MSHFlexGrid1.Rows = [myform].MSHFlexGrid1.Rows + 2
                cols = cols + 2
                [myform].MSHFlexGrid1.Row = cols
                [myform].MSHFlexGrid1.Col = 1
                ' Grand total cells are marked with a yellow background instead of the bold text
                ' used for group and district totals.
                [myform].MSHFlexGrid1.CellBackColor = Color.FromArgb(255, 255, 0)
                [myform].MSHFlexGrid1.TextMatrix(cols, 1) = "GRAND TOTAL : "
                [myform].MSHFlexGrid1.Row = cols
                [myform].MSHFlexGrid1.Col = 2
                [myform].MSHFlexGrid1.CellBackColor = Color.FromArgb(255, 255, 0)
                [myform].MSHFlexGrid1.TextMatrix(cols, 2) = grandtotqty
                [myform].MSHFlexGrid1.Row = cols
                [myform].MSHFlexGrid1.Col = 3
                [myform].MSHFlexGrid1.CellBackColor = Color.FromArgb(255, 255, 0)
                [myform].MSHFlexGrid1.TextMatrix(cols, 3) = grandtotfree
                [myform].MSHFlexGrid1.Row = cols
                [myform].MSHFlexGrid1.Col = 4
                [myform].MSHFlexGrid1.CellBackColor = Color.FromArgb(255, 255, 0)
                [myform].MSHFlexGrid1.TextMatrix(cols, 4) = grandtotrepl
                [myform].MSHFlexGrid1.Row = cols
                [myform].MSHFlexGrid1.Col = 5
                [myform].MSHFlexGrid1.CellBackColor = Color.FromArgb(255, 255, 0)
                [myform].MSHFlexGrid1.TextMatrix(cols, 5) = Format(grandtotfreeamt, "########0.00")
                [myform].MSHFlexGrid1.Row = cols
                [myform].MSHFlexGrid1.Col = 6
                [myform].MSHFlexGrid1.CellBackColor = Color.FromArgb(255, 255, 0)
                [myform].MSHFlexGrid1.TextMatrix(cols, 6) = Format(grandtotamt, "########0.00")
                [myform].MSHFlexGrid1.Row = cols
                [myform].MSHFlexGrid1.Col = 7
                [myform].MSHFlexGrid1.CellBackColor = Color.FromArgb(255, 255, 0)
                [myform].MSHFlexGrid1.TextMatrix(cols, 7) = Format(grandtotdisc, "########0.00")
                [myform].MSHFlexGrid1.Row = cols
                [myform].MSHFlexGrid1.Col = 8
                [myform].MSHFlexGrid1.CellBackColor = Color.FromArgb(255, 255, 0)
                [myform].MSHFlexGrid1.TextMatrix(cols, 8) = Format(grandtotnetamt, "########0.00")
                [myform].MSHFlexGrid1.Row = cols
                [myform].MSHFlexGrid1.Col = 9
                [myform].MSHFlexGrid1.CellBackColor = Color.FromArgb(255, 255, 0)
                [myform].MSHFlexGrid1.TextMatrix(cols, 9) = Format(grandtottax, "########0.00")
                [myform].MSHFlexGrid1.Row = cols
                [myform].MSHFlexGrid1.Col = 10
                [myform].MSHFlexGrid1.CellBackColor = Color.FromArgb(255, 255, 0)
                [myform].MSHFlexGrid1.TextMatrix(cols, 10) = Format(grandtotcrqty, "########0.00")
                [myform].MSHFlexGrid1.Row = cols
                [myform].MSHFlexGrid1.Col = 11
                [myform].MSHFlexGrid1.CellBackColor = Color.FromArgb(255, 255, 0)
                [myform].MSHFlexGrid1.TextMatrix(cols, 11) = Format(grandtotcrfree, "########0.00")
                [myform].MSHFlexGrid1.Row = cols
                [myform].MSHFlexGrid1.Col = 12
                [myform].MSHFlexGrid1.CellBackColor = Color.FromArgb(255, 255, 0)
                [myform].MSHFlexGrid1.TextMatrix(cols, 12) = Format(grandtotcramt, "########0.00")
                [myform].MSHFlexGrid1.Row = cols
                [myform].MSHFlexGrid1.Col = 13
                [myform].MSHFlexGrid1.CellBackColor = Color.FromArgb(255, 255, 0)
                [myform].MSHFlexGrid1.TextMatrix(cols, 13) = Format(grandtotqty + grandtotfree + grandtotrepl - grandtotcrqty, "########0.00")
                [myform].MSHFlexGrid1.Row = cols
                [myform].MSHFlexGrid1.Col = 14
                [myform].MSHFlexGrid1.CellBackColor = Color.FromArgb(255, 255, 0)
                ' The grand case figure sums the case text parts of every written product across
                ' all districts.
                [myform].MSHFlexGrid1.TextMatrix(cols, 14) = TribTotRoundin & "-" & TribTotCase
                [myform].MSHFlexGrid1.TextMatrix(cols, 15) = Format(FullTotal, "########0.00")
                [myform].MSHFlexGrid1.Row = cols
                [myform].MSHFlexGrid1.Col = 15
                [myform].MSHFlexGrid1.CellBackColor = Color.FromArgb(255, 255, 0)
                [myform].MSHFlexGrid1.Rows = [myform].MSHFlexGrid1.Rows + 1
                cols = cols + 1
                [myform].MSHFlexGrid1.Row = cols
                [myform].MSHFlexGrid1.Col = 11
                [myform].MSHFlexGrid1.CellBackColor = Color.FromArgb(255, 255, 0)
                [myform].MSHFlexGrid1.TextMatrix(cols, 11) = "Less Cr :"
                [myform].MSHFlexGrid1.Row = cols
                [myform].MSHFlexGrid1.Col = 12
                [myform].MSHFlexGrid1.CellBackColor = Color.FromArgb(255, 255, 0)
                ' The grand "Less Cr :" figure is the grand net amount less the grand credit
                ' amount.
                [myform].MSHFlexGrid1.TextMatrix(cols, 12) = Format(grandtotnetamt - grandtotcramt, "########0.00")

            End If
            If Not IsNothing(rs1) Then
                If rs1.State = 1 Then
                    rs1.Close()
                End If
                rs1 = Nothing
            End If
            ' The progress bar is closed once all districts and totals are written.
            JK_CloseProgressbar()
        End If
        ' The log entry takes the form caption and at most the first 200 characters of the label
        ' text, which carries the report dates.
        WriteUserlog([myform].Text, Mid([myform].Label3.Text, 1, 200), constring, LoginOperator)
        Conn.Close()
        rs = Nothing
        rs1 = Nothing
        rs2 = Nothing
        rs3 = Nothing
        rs4 = Nothing
        rs5 = Nothing
        ' After the connection is closed and every recordset reference is dropped, an immediate
        ' garbage collection is requested.
        GC.Collect()
    End Sub
End Class
