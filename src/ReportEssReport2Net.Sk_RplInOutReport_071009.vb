Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports Microsoft.Win32
Imports ADODB
Imports MSHierarchicalFlexGridLib
Partial Public Class ReportEssReport2Net
    'REPLACE OUT/IN REPORT
    Public Sub Sk_RplInOutReport_071009(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TCOM As Object, ByVal P_TPROD1 As Object, ByVal P_Rate As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped and the next one runs, so a failed open or query leaves
        ' the later steps working on closed objects and an empty grid instead of raising.
        On Error Resume Next
        Dim myobject As New clsPmsErrorLog
        ' The connection stays open for the whole report and is closed only at the end or when the
        ' progress window cancels the run.
        Dim con As New ADODB.Connection
        With con
            .Open(constring)
        End With
        ' These Strings and the Doubles below are mixed freely through Val and Format, which
        ' compiles only because Option Strict is off.
        Dim stock, stock1, str1, stock5, str2, str4 As String
        Dim Tot_qty, Tot_amt, totcs, cqty, tcase, tordval, tdpk, tobal, tobalcs, orderamt, tdpack, tncase As Double
        Dim Tstock As Double
        Dim pack2 As String
        ' rcount1 counts detail rows in the current type section and pcount counts them in the
        ' current party; both decide whether subtotal and summary rows are written.
        Dim rcount, rcount1, rcount2, pcount, procno As Integer
        Dim product As String
        Dim ncase, dpack, pack As String
        Dim rcno As Integer
        Dim rs As New ADODB.Recordset
        Dim rst As New ADODB.Recordset
        Dim ttype As String
        With myform
            ' Rows = 2 leaves header row 0 and a blank row 1, so every appended row starts at
            ' index 2. Alignment 1 is left-centred and 7 is right-centred, and widths are in
            ' twips.
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(8)
            .MSHFlexGrid1.set_TextMatrix(0, 0, "PARTY NAME / REF NO")
            .MSHFlexGrid1.set_ColWidth(0, 3000)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 1, "DATE")
            .MSHFlexGrid1.set_ColWidth(1, 1100)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 2, "PRODUCT NAME")
            .MSHFlexGrid1.set_ColWidth(2, 3000)
            .MSHFlexGrid1.set_ColAlignment(2, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 3, "QTY")
            .MSHFlexGrid1.set_ColWidth(3, 1000)
            .MSHFlexGrid1.set_ColAlignment(3, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 4, "AMT")
            .MSHFlexGrid1.set_ColWidth(4, 1500)
            .MSHFlexGrid1.set_ColAlignment(4, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 5, "NO OF CASE")
            .MSHFlexGrid1.set_ColWidth(5, 1500)
            .MSHFlexGrid1.set_ColAlignment(5, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 6, "D PACK")
            .MSHFlexGrid1.set_ColWidth(6, 1500)
            .MSHFlexGrid1.set_ColAlignment(6, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(6, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 7, "P CODE")
            .MSHFlexGrid1.set_ColWidth(7, 1500)
            .MSHFlexGrid1.set_ColAlignment(7, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(7, 1)
            Dim partyValues As System.Collections.Generic.List(Of Object)
            ' P_TCOM and P_TPROD1 each become a value list whose length sets how many "?" markers
            ' the In lists get; an empty list gives an empty In () list.
            partyValues = PartyCodeValues(P_TCOM)
            Dim prodValues As System.Collections.Generic.List(Of Object)
            prodValues = PartyCodeValues(P_TPROD1)
            ' One "?" per value, e.g. three values give "?,?,?".
            Dim partyIn As String = String.Join(",", System.Linq.Enumerable.Repeat("?", partyValues.Count))
            Dim prodIn As String = String.Join(",", System.Linq.Enumerable.Repeat("?", prodValues.Count))
            ' And binds tighter than Or, so the Where clause reads as two branches with the same
            ' date and party tests: one matches products by Pno1, the other by saleableno.
            ' Quantity and amount are summed per party, invoice, date and product.
            str1 = "SELECT 'RPL-OUT' As Type,'1' As Type1, party.pname As Party, replaceout.invno As Invno,  " & _
                    " replaceout.invdate As Invdate  , product.pname As Product, Sum(replaceoutdetail.quantity) AS Qty, Sum(replaceoutdetail.amount) AS Amt, product.noofcase As NCase, product.DPack As DPack, product.pack2 As Pack2, product.pno As Pno " & _
                    "FROM ((replaceout INNER JOIN replaceoutdetail ON replaceout.invno = replaceoutdetail.invno) INNER JOIN product ON replaceoutdetail.pno1 = product.pno1) INNER JOIN party ON replaceout.pcode = party.pcode " & _
                    "Where Replaceout.Invdate Between #" & Format(cdt1, "MM\/dd\/yyyy") & "# And #" & Format(cdt2, "MM\/dd\/yyyy") & "# And Party.Pcode In (" & partyIn & ") And Val(Product.Pno1) In (" & prodIn & ") Or Replaceout.Invdate Between #" & Format(cdt1, "MM\/dd\/yyyy") & "# And #" & Format(cdt2, "MM\/dd\/yyyy") & "# And Party.Pcode In (" & partyIn & ") And Val(Product.saleableno) In (" & prodIn & ") " & _
                    "GROUP BY party.pname, replaceout.invno, replaceout.invdate, product.pname, product.noofcase, product.DPack, product.pack2, product.pno"

            ' Credit number and credit date are aliased to Invno and Invdate, so both selects have
            ' the same twelve columns for the UNION. Type1 2 marks these rows.
            str4 = "SELECT 'RPL-IN' As Type ,'2' As Type1, party.pname As Party, replacein.creditno As Invno, replacein.creditdate As Invdate, product.pname As Product, Sum(replaceindetail.quantity) AS Qty,  Sum(replaceindetail.amount) AS  Amt, product.noofcase As NCase, product.DPack As DPack, product.pack2 As Pack2, product.pno As Pno " & _
                    "FROM (replacein INNER JOIN (replaceindetail INNER JOIN product ON replaceindetail.pno1 = product.pno1) ON replacein.creditno = replaceindetail.creditno) INNER JOIN party ON replacein.pcode = party.pcode " & _
                    "Where Replacein.Creditdate Between #" & Format(cdt1, "MM\/dd\/yyyy") & "# And #" & Format(cdt2, "MM\/dd\/yyyy") & "# And Party.Pcode In (" & partyIn & ") And Val(Product.Pno1) In (" & prodIn & ") Or Replacein.Creditdate Between #" & Format(cdt1, "MM\/dd\/yyyy") & "# And #" & Format(cdt2, "MM\/dd\/yyyy") & "# And Party.Pcode In (" & partyIn & ") And Val(Product.saleableno) In (" & prodIn & ") " & _
                    "GROUP BY party.pname, replacein.creditno, replacein.creditdate, product.pname, product.noofcase, product.DPack, product.pack2, product.pno"

            Dim cmd As New ADODB.Command
            cmd.ActiveConnection = con
            cmd.CommandType = ADODB.CommandTypeEnum.adCmdText
            ' Ordering by Party and then Type1 puts each party's RPL-OUT rows before its RPL-IN
            ' rows. The break logic in the loop relies on rows of one party and one type arriving
            ' together.
            cmd.CommandText = str1 & " UNION " & str4 & " Order By Party,Type1,Invdate,Invno,Product"
            ' Jet binds "?" markers by position: each of the four Where branches holds the
            ' party list, then the product list.
            Dim P As Integer
            ' With 3 parties and 2 products, this loop appends 4 × (3 + 2) = 20 parameters, one
            ' per marker in order.
            For P = 1 To 4
                AppendPartyParams(cmd, partyValues)
                AppendPartyParams(cmd, prodValues)
            Next
            rs = Nothing
            rs = New Recordset
            ' Cursor type 3 is a static cursor, which gives a usable RecordCount and
            ' AbsolutePosition; the loop depends on both.
            rs.Open(cmd, , 3)
            rcount = rs.RecordCount
            ' With no matching rows the grid keeps only its header and blank row, but the title,
            ' label, log entry and show still happen.
            If rcount > 0 Then
                Dim xcno As Long = rs.RecordCount
                Dim i As Long
                While rs.EOF = False
                    ' AbsolutePosition 1 marks the first record, which opens the progress window;
                    ' every later record polls it.
                    rcount2 = rs.AbsolutePosition
                    i = rcount2
                    stock1 = "Party Wise Rpl-In/Out From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    If Val(i) = 1 Then
                        procno = pmsSetProcess("Please Wait !!! Preparing Report.....", stock1)
                    Else
                        ' A true status ends the report at once: the progress window, recordset
                        ' and connection are closed, and the grid keeps only the rows written so
                        ' far, with no title, log entry or show.
                        If pmsProcessStatus(procno, "") Then pmsCloseProcess(procno) : rs.Close() : con.Close() : Exit Sub
                    End If
                    stock5 = "Gathering Information....."
                    ' A party break fires when the name differs from the previous row's. On the
                    ' first row stock is still empty, so the break fires with both counters at 0
                    ' and only the party header row is written.
                    str2 = rs.Fields("Party").Value
                    If str2 <> stock Then
                        ' The finished type section gets a TOTAL row only when it had two or more
                        ' detail rows; a single row stands without one. CellFontBold acts on the
                        ' current cell, so Row and Col are set before each bold cell.
                        If rcount1 > 1 Then
                            rcno = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = rcno + 1
                            .MSHFlexGrid1.Row = rcno
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(rcno, 0, "TOTAL")
                            .MSHFlexGrid1.Row = rcno
                            .MSHFlexGrid1.Col = 3
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(rcno, 3, Format(Val(Tot_qty), "########0.0###"))
                            .MSHFlexGrid1.Row = rcno
                            .MSHFlexGrid1.Col = 4
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(rcno, 4, Format(Val(Tot_amt), "########0.00"))
                            .MSHFlexGrid1.Row = rcno
                            .MSHFlexGrid1.Col = 5
                            .MSHFlexGrid1.CellFontBold = True
                            If Val(tcase) > 0 Then
                                .MSHFlexGrid1.set_TextMatrix(rcno, 5, Val(tcase))
                            End If
                            .MSHFlexGrid1.Row = rcno
                            .MSHFlexGrid1.Col = 6
                            .MSHFlexGrid1.CellFontBold = True
                            If Val(tdpk) > 0 Then
                                .MSHFlexGrid1.set_TextMatrix(rcno, 6, Val(tdpk))
                            End If
                        End If
                        ' The party summary follows one blank row. OUT is the RPL-OUT quantity,
                        ' and IN shows its quantity with that quantity times Pack2 in brackets;
                        ' the same bracket figure is repeated on the cases and D. PACK rows.
                        If pcount > 0 Then
                            rcno = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = rcno + 1
                            rcno = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = rcno + 1
                            .MSHFlexGrid1.set_TextMatrix(rcno, 0, "TOTAL QTY OUT")
                            .MSHFlexGrid1.Row = rcno
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(rcno, 1, Format(Val(tobal), "########0.0###"))
                            rcno = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = rcno + 1
                            .MSHFlexGrid1.set_TextMatrix(rcno, 0, "TOTAL QTY IN")
                            .MSHFlexGrid1.Row = rcno
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(rcno, 1, Format(Val(cqty), "########0.0###") & " (" & Format(Val(tordval), "########0.0###") & ")")
                            rcno = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = rcno + 1
                            .MSHFlexGrid1.set_TextMatrix(rcno, 0, "NO OF CASES")
                            .MSHFlexGrid1.set_TextMatrix(rcno, 1, Val(tncase) & " (" & Format(Val(tordval), "########0.0###") & ")")
                            rcno = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = rcno + 1
                            .MSHFlexGrid1.set_TextMatrix(rcno, 0, "D. PACK")
                            .MSHFlexGrid1.set_TextMatrix(rcno, 1, Val(tdpack) & " (" & Format(Val(tordval), "########0.0###") & ")")
                            rcno = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = rcno + 1
                            .MSHFlexGrid1.set_TextMatrix(rcno, 0, "BALANCE QTY")
                            .MSHFlexGrid1.Row = rcno
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellFontBold = True
                            ' BALANCE QTY subtracts the Pack2-converted in quantity from the out
                            ' quantity: out 10 and in 2 with Pack2 6 give 10 − 12 = −2.
                            tobalcs = Val(Tstock) - Val(tordval)
                            .MSHFlexGrid1.set_TextMatrix(rcno, 1, Format(Val(tobalcs), "########0.0###"))
                            rcno = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = rcno + 1
                            .MSHFlexGrid1.set_TextMatrix(rcno, 0, "TOTAL CHARGE")
                            .MSHFlexGrid1.Row = rcno
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellFontBold = True
                            ' TOTAL CHARGE is the plain in quantity times P_Rate, so 4 at 2.5
                            ' gives 10. A last blank row separates it from the next party.
                            orderamt = Val(cqty) * Val(P_Rate)
                            .MSHFlexGrid1.set_TextMatrix(rcno, 1, Format(Val(orderamt), "########0.0###"))
                            rcno = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = rcno + 1
                        End If
                        ' The new party's name row is highlighted yellow, then every section and
                        ' party total is cleared. ttype is cleared too, so the new party's first
                        ' type always gets its own header, even when it matches the last party's
                        ' type.
                        rcno = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = rcno + 1
                        .MSHFlexGrid1.set_TextMatrix(rcno, 0, rs.Fields("Party").Value)
                        .MSHFlexGrid1.Row = rcno
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellBackColor = Color.Yellow
                        rcount1 = 0
                        Tot_qty = 0
                        Tot_amt = 0
                        tcase = 0
                        tdpk = 0
                        stock1 = ""
                        ttype = ""
                        pcount = 0
                        tobal = 0
                        cqty = 0
                        Tstock = 0
                        tordval = 0
                        tncase = 0
                        tdpack = 0
                    End If
                    ' stock keeps this party for the next row's comparison. stock1, used earlier
                    ' as the progress caption, now holds the type.
                    stock = rs.Fields("Party").Value
                    stock1 = rs.Fields("Type").Value
                    If stock1 <> ttype Then
                        ' After a party break rcount1 is already 0, so this block adds no second
                        ' TOTAL row for the section already closed above.
                        If rcount1 > 1 Then
                            rcno = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = rcno + 1
                            .MSHFlexGrid1.Row = rcno
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(rcno, 0, "TOTAL")
                            .MSHFlexGrid1.Row = rcno
                            .MSHFlexGrid1.Col = 3
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(rcno, 3, Format(Val(Tot_qty), "########0.0###"))
                            .MSHFlexGrid1.Row = rcno
                            .MSHFlexGrid1.Col = 4
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(rcno, 4, Format(Val(Tot_amt), "########0.00"))
                            If Val(tcase) > 0 Then
                                .MSHFlexGrid1.set_TextMatrix(rcno, 5, Val(tcase))
                            End If
                            .MSHFlexGrid1.Row = rcno
                            .MSHFlexGrid1.Col = 5
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.Row = rcno
                            .MSHFlexGrid1.Col = 6
                            .MSHFlexGrid1.CellFontBold = True
                            If Val(tdpk) > 0 Then
                                .MSHFlexGrid1.set_TextMatrix(rcno, 6, Val(tdpk))
                            End If
                        End If
                        ' The type header row (RPL-OUT or RPL-IN) is bold, and only the section
                        ' totals reset; party totals keep running across both types.
                        rcno = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = rcno + 1
                        .MSHFlexGrid1.set_TextMatrix(rcno, 0, rs.Fields("Type").Value)
                        .MSHFlexGrid1.Row = rcno
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellFontBold = True
                        rcount1 = 0
                        Tot_qty = 0
                        Tot_amt = 0
                        tcase = 0
                        tdpk = 0
                    End If
                    ttype = rs.Fields("Type").Value
                    rcno = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = rcno + 1
                    ' The totals below are summed from the grid text after formatting, so each
                    ' quantity counts as shown with at most four decimals: 1.234567 adds 1.2346.
                    .MSHFlexGrid1.set_TextMatrix(rcno, 0, rs.Fields("Invno").Value)
                    .MSHFlexGrid1.set_TextMatrix(rcno, 1, Format(rs.Fields("Invdate").Value, "dd/MM/yy"))
                    .MSHFlexGrid1.set_TextMatrix(rcno, 2, rs.Fields("Product").Value)
                    .MSHFlexGrid1.set_TextMatrix(rcno, 3, Format(rs.Fields("Qty").Value, "########0.0###"))
                    Dim Tord1 As Double = Val(Tot_qty)
                    Tot_qty = Tord1 + Val(.MSHFlexGrid1.get_TextMatrix(rcno, 3))
                    ' Type1 comes back as text and is compared as a number. Out rows feed both
                    ' tobal and Tstock. In rows feed cqty and tordval, where quantity 3 with Pack2
                    ' 12 adds 36 and a null Pack2 adds 0.
                    If rs.Fields("Type1").Value = 1 Then
                        Dim tobal1 As Double = Val(tobal)
                        tobal = tobal1 + Val(.MSHFlexGrid1.get_TextMatrix(rcno, 3))
                        Dim Tstock1 As Double = Val(Tstock)
                        Tstock = Tstock1 + Val(.MSHFlexGrid1.get_TextMatrix(rcno, 3))
                    ElseIf rs.Fields("Type1").Value = 2 Then
                        Dim cqty1 As Double = Val(cqty)
                        cqty = cqty1 + Val(.MSHFlexGrid1.get_TextMatrix(rcno, 3))
                        pack2 = IIf(IsDBNull(rs.Fields("Pack2").Value), 0, rs.Fields("Pack2").Value)
                        totcs = Val(.MSHFlexGrid1.get_TextMatrix(rcno, 3)) * Val(pack2)
                        tordval = Val(tordval) + Val(totcs)
                    End If
                    .MSHFlexGrid1.set_TextMatrix(rcno, 4, Format(rs.Fields("Amt").Value, "########0.00"))
                    Dim bamt1 As Double = Val(Tot_amt)
                    ' Tot_amt likewise adds the two-decimal amount shown in column 4, not the raw
                    ' field value.
                    Tot_amt = bamt1 + Val(.MSHFlexGrid1.get_TextMatrix(rcno, 4))
                    ' A null Pno shows as a single space in column 7.
                    If IsDBNull(rs.Fields("Pno").Value) = False Then
                        product = rs.Fields("Pno").Value
                    Else
                        product = " "
                    End If
                    .MSHFlexGrid1.set_TextMatrix(rcno, 7, product)
                    ' Only RPL-IN rows take noofcase. Out rows keep ncase empty, so Val gives 0
                    ' and their case count stays 0.
                    ncase = ""
                    If rs.Fields("Type1").Value = 2 Then
                        ncase = rs.Fields("Ncase").Value
                    End If
                    dpack = IIf(IsDBNull(rs.Fields("DPack").Value), 0, rs.Fields("DPack").Value)
                    pack = rs.Fields("Pack2").Value
                    Dim tcase1 As Double = 0
                    Dim tdpk1 As Double = 0
                    ' Cases are the quantity over noofcase, rounded to two decimals through
                    ' Format: 30 over 12 gives 2.5.
                    If Val(ncase) > 0 Then
                        If Val(.MSHFlexGrid1.get_TextMatrix(rcno, 3)) > 0 Then
                            tcase1 = Val(.MSHFlexGrid1.get_TextMatrix(rcno, 3)) / Val(ncase)
                        End If
                        tcase1 = Format(Val(tcase1), "########0.00")
                    End If
                    ' Case and D PACK cells are written and summed only when DPack is above 0. An
                    ' out row with a positive DPack therefore shows 0 and 0, and a product without
                    ' DPack shows no cases at all.
                    If Val(dpack) > 0 Then
                        If Val(tcase1) > 0 Then
                            ' D PACK is the case count over DPack, cut to a whole number by Fix:
                            ' 2.5 cases with DPack 2 give 1.25, then 1.
                            tdpk1 = Val(tcase1) / Val(dpack)
                        End If
                        tdpk1 = Fix(Val(tdpk1))
                        tdpk1 = Format(Val(tdpk1), "########0.00")
                        .MSHFlexGrid1.set_TextMatrix(rcno, 5, Val(tcase1))
                        Dim bcase1 As Double = Val(tcase)
                        ' tcase and tdpk are section totals for the TOTAL row, while tncase and
                        ' tdpack are party totals for the summary. The case totals are rounded to
                        ' two decimals after every addition.
                        tcase = bcase1 + Val(.MSHFlexGrid1.get_TextMatrix(rcno, 5))
                        tcase = Format(Val(tcase), "########0.00")
                        Dim bord1 As Double = Val(tncase)
                        tncase = bord1 + Val(.MSHFlexGrid1.get_TextMatrix(rcno, 5))
                        tncase = Format(Val(tncase), "########0.00")
                        .MSHFlexGrid1.set_TextMatrix(rcno, 6, Val(tdpk1))
                        Dim bdpk1 As Double = Val(tdpk)
                        tdpk = bdpk1 + Val(.MSHFlexGrid1.get_TextMatrix(rcno, 6))
                        Dim bdpack1 As Double = Val(tdpack)
                        tdpack = bdpack1 + Val(.MSHFlexGrid1.get_TextMatrix(rcno, 6))
                    End If
                    ' Both counters rise by one per detail row; rcount1 restarts at each type
                    ' header, and pcount restarts only at each party header.
                    rcount1 = rcount1 + 1
                    pcount = pcount + 1
                    rs.MoveNext()
                End While
                ' The recordset is closed once every row is read; the totals below come only from
                ' the accumulated variables.
                If Not IsNothing(rs) Then
                    If rs.State = ADODB.ObjectStateEnum.adStateOpen Then
                        rs.Close()
                    End If
                    rs = Nothing
                End If
                ' Breaks fire only when the next row's party or type differs. That leaves the last
                ' section's TOTAL row and the last party's summary to be written here, under the
                ' same rules as above.
                If rcount1 > 1 Then
                    rcno = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = rcno + 1
                    .MSHFlexGrid1.Row = rcno
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(rcno, 0, "TOTAL")
                    .MSHFlexGrid1.Row = rcno
                    .MSHFlexGrid1.Col = 3
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(rcno, 3, Format(Val(Tot_qty), "########0.0###"))
                    .MSHFlexGrid1.Row = rcno
                    .MSHFlexGrid1.Col = 4
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(rcno, 4, Format(Val(Tot_amt), "########0.00"))
                    .MSHFlexGrid1.Row = rcno
                    .MSHFlexGrid1.Col = 5
                    .MSHFlexGrid1.CellFontBold = True
                    If Val(tcase) > 0 Then
                        .MSHFlexGrid1.set_TextMatrix(rcno, 5, Val(tcase))
                    End If
                    .MSHFlexGrid1.Row = rcno
                    .MSHFlexGrid1.Col = 6
                    .MSHFlexGrid1.CellFontBold = True
                    If Val(tdpk) > 0 Then
                        .MSHFlexGrid1.set_TextMatrix(rcno, 6, Val(tdpk))
                    End If
                End If
                If pcount > 0 Then
                    rcno = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = rcno + 1
                    rcno = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = rcno + 1
                    .MSHFlexGrid1.set_TextMatrix(rcno, 0, "TOTAL QTY OUT")
                    .MSHFlexGrid1.Row = rcno
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(rcno, 1, Format(Val(tobal), "########0.0###"))
                    rcno = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = rcno + 1
                    .MSHFlexGrid1.set_TextMatrix(rcno, 0, "TOTAL QTY IN")
                    .MSHFlexGrid1.Row = rcno
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(rcno, 1, Format(Val(cqty), "########0.0###") & " (" & Format(Val(tordval), "########0.0###") & ")")
                    rcno = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = rcno + 1
                    .MSHFlexGrid1.set_TextMatrix(rcno, 0, "NO OF CASES")
                    .MSHFlexGrid1.set_TextMatrix(rcno, 1, Val(tncase) & " (" & Format(Val(tordval), "########0.0###") & ")")
                    rcno = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = rcno + 1
                    .MSHFlexGrid1.set_TextMatrix(rcno, 0, "D. PACK")
                    .MSHFlexGrid1.set_TextMatrix(rcno, 1, Val(tdpack) & " (" & Format(Val(tordval), "########0.0###") & ")")
                    rcno = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = rcno + 1
                    .MSHFlexGrid1.set_TextMatrix(rcno, 0, "BALANCE QTY")
                    .MSHFlexGrid1.Row = rcno
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellFontBold = True
                    tobalcs = Val(Tstock) - Val(tordval)
                    .MSHFlexGrid1.set_TextMatrix(rcno, 1, Format(Val(tobalcs), "########0.0###"))
                    rcno = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = rcno + 1
                    .MSHFlexGrid1.set_TextMatrix(rcno, 0, "TOTAL CHARGE")
                    .MSHFlexGrid1.Row = rcno
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellFontBold = True
                    orderamt = Val(cqty) * Val(P_Rate)
                    .MSHFlexGrid1.set_TextMatrix(rcno, 1, Format(Val(orderamt), "########0.0###"))
                End If
            End If
            ' One blank row closes the grid. FixedRows = 1 keeps the header row fixed while
            ' scrolling, and the cursor is placed on row 1, the blank row under the header.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 0
            .Text = "Party Wise Rpl-In/Out"
            ' Label3 gets a bold copy of its own font before the period text is set. The form
            ' title and this label are what the user log records.
            .Label3.Font = New System.Drawing.Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)
            .Label3.Text = "Party Wise Rpl-In/Out From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            pmsCloseProcess(procno)
            ' The log entry keeps only the first 200 characters of the label.
            WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
            ' letterformat 0 shows the form; any other value leaves it hidden with the grid
            ' already filled.
            If letterformat = 0 Then
                myform.Show()
            Else
                myform.Hide()
            End If
        End With
        ' The connection is closed here on every path that reaches the end, with or without rows.
        con.Close()
        rs = Nothing
        rst = Nothing
        ' Releasing the ADO references and forcing a collection lets the runtime free their COM
        ' wrappers now instead of at some later collection.
        GC.Collect()
    End Sub

End Class
