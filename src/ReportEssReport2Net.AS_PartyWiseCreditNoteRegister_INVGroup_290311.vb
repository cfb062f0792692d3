' Fills the grid on the form passed as myform with a party-wise register of credit note lines,
' optionally merged with sales-return and transfer-out-return lines, read through one ADODB
' connection. The status filter is read from SK_FrmCusparty, the product and party filters go
' through SqlInList, and the sources are combined by a UNION ALL subquery that an outer query
' groups, sums and sorts. One pass over the sorted recordset writes party, optional company and
' status header rows, one detail row per grouped line, and subtotal rows whenever the next record
' starts a new group, with a grand total after the loop. Running totals are kept at party, company
' and report level in local variables that the header and total code reset, so the ORDER BY must
' keep each party's and company's rows together.
Imports PmsOrderManagement2Net.Sk_ModCusparty
Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' SaleRet adds sales-return lines and Tout adds transfer-out-return lines to the credit note
    ''' lines. GroupByCompany adds company headers and totals inside each party. GroupBySupp adds
    ''' two source-invoice columns, which are filled only when Tout is also set. pmsUseFastMode
    ''' turns off grid redraw while rows are added and polls progress only on every 25th record.
    ''' </summary>
    Sub AS_PartyWiseCreditNoteRegister_INVGroup_290311(ByVal myform As Object, ByVal constring As String, Optional ByVal SaleRet As Boolean = False, Optional ByVal Tout As Boolean = False, Optional ByVal PartyCode As String = "", Optional ByVal PartyName As String = "", Optional ByVal GroupBySupp As Boolean = False, Optional ByVal GroupByCompany As Boolean = False, Optional ByVal ProductCode As String = "", Optional ByVal ProductName As String = "", Optional ByVal pmsUseFastMode As Boolean = False)
        ' On Error Resume Next applies to the whole sub, so a failing statement is skipped and
        ' execution goes on with the next one; errors do not stop the report or reach the caller.
        On Error Resume Next
        Dim pmsErrorLog As New clsPmsErrorLog
        Dim MyConn As New ADODB.Connection
        ' This one connection serves the main query and every per-row lookup below. It is closed
        ' at the end of the sub, or inside the progress check when the report stops early.
        MyConn.Open(constring)

        Dim MyRec2 As New ADODB.Recordset
        Dim sCriteria As String
        Dim MyProcess As Integer
        Dim sProcess As String
        Dim sCaption As String
        Dim CsubQty As Integer, CsubQtyFree As Integer
        Dim CSubTotal As Double, CTaxAmt As Double, CNetAmt As Double, CsubDiscAmt As Double
        ' Counts party header rows; the grand total row is written only when this is above 1.
        Dim cntgrand As Integer
        Dim CsubToutQty As Integer, CsubToutQtyFree As Integer
        Dim CsubToutTot As Double, CsubToutTax As Double, CsubToutAmt As Double
        Dim CsubSRQty As Integer, CsubSRQtyFree As Integer
        Dim CsubSRTot As Double, CsubSRTax As Double, CsubSRAmt As Double
        Dim TPAmt As Double, TPTAXAmt As Double, TPDiffAmt As Double
        Dim sfqty As Double, sfamt As Double
        Dim TPWeight As Double, TPNoofCase As Double, TFQty As Double
        Dim CPar As String, CompName As String
        Dim CPname As String, Value As Double
        Dim Cweight As String, Cnoofcase As String
        Dim TQty As Double, ST1 As String
        Dim TAmt As Double, TMRP As Double
        Dim TBT1 As Double, TBT2 As Double, TBT3 As Double
        Dim Qty As Integer, TQty1 As Double
        Dim TFree As Integer, QtyCase As Integer, QtyLoose As Integer
        Dim TWeight As Double, GTQty As Double, GTFQty As Double, GTAmt As Double, GTTAmt As Double, GTDAMt As Double
        Dim BT3 As String, BT4 As String, SaleQty As Integer, FQty As Integer
        Dim Amt As Double, GWeight As Double
        Dim Scr1 As String, Scr2 As String, FStatus As String, Status As String
        Dim Imd As Integer, cols As String
        Dim FirstEvent As Long, sCompany As String
        Dim Scr3 As String
        Dim sCompany1 As String, SUpplier As String, PartyN As String
        Dim MyRec12 As ADODB.Recordset
        Dim MyRec11 As ADODB.Recordset
        Dim MyRec10 As ADODB.Recordset
        Dim MyRec7 As New ADODB.Recordset
        Dim CountTrans As Integer
        ' Counts every detail row in the report; it is printed in the GRAND TOTAL label and must
        ' be above 1 for that row to appear.
        Dim cuflqgrand As Double
        With myform

            CPar = "": CompName = ""


            Dim ss, SS1, SS2, SS3 As String
            ss = "" : SS1 = "" : SS2 = "" : SS3 = ""
            ' Rows 1 to 3 of column 1 in the selection grid on SK_FrmCusparty hold 1 when the F, B
            ' and E statuses are ticked, and Check1 selects P. These reads must come before
            ' SK_FrmCusparty.Close near the end of the sub.
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then ss = "F" Else ss = ""
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then SS1 = "B" Else SS1 = ""
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(3, 1) = 1 Then SS2 = "E" Else SS2 = ""
            If Sk_ModCusparty.SK_FrmCusparty.Check1.Checked = True Then SS3 = "P" Else SS3 = ""

            Dim ssx As String = ""
            ' P excludes the others: when Check1 is ticked, only 'P' is used. Otherwise the ticked
            ' codes are joined in F, B, E order, so F and E ticked gives 'F','E'. With nothing
            ' ticked, ssx stays empty and the criteria below fall back to every status except P.
            If Not SS3 = "" Then
                ssx = "'" & SS3 & "'"
            Else
                ssx = ""
                If Not ss = "" Then
                    If ssx = "" Then
                        ssx = "'" & ss & "'"
                    Else
                        ssx = ssx & "," & "'" & ss & "'"
                    End If
                End If
                If Not SS1 = "" Then
                    If ssx = "" Then
                        ssx = "'" & SS1 & "'"
                    Else
                        ssx = ssx & "," & "'" & SS1 & "'"
                    End If
                End If
                If Not SS2 = "" Then
                    If ssx = "" Then
                        ssx = "'" & SS2 & "'"
                    Else
                        ssx = ssx & "," & "'" & SS2 & "'"
                    End If
                End If
            End If

            ' The two extra columns, 15 and 16, receive the source invoice number and date when
            ' GroupBySupp is set.
            If GroupBySupp = True Then
                .MSHFlexGrid1.set_Cols(17)
            Else
                .MSHFlexGrid1.set_Cols(15)
            End If
            ' Rows = 2 leaves row 1 blank under the header. Every header, detail and total row
            ' after it is appended by growing Rows by one and writing to Rows - 1.
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_TextMatrix(0, 0, "PARTY / PRODUCT") : .MSHFlexGrid1.set_ColWidth(0, "2500") : .MSHFlexGrid1.set_ColAlignment(0, 1) : .MSHFlexGrid1.set_ColAlignmentfixed(0, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 1, "PNO") : .MSHFlexGrid1.set_ColWidth(1, "1000") : .MSHFlexGrid1.set_ColAlignment(1, 1) : .MSHFlexGrid1.set_ColAlignmentfixed(1, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 2, "NO") : .MSHFlexGrid1.set_ColWidth(2, "1800") : .MSHFlexGrid1.set_ColAlignment(2, 1) : .MSHFlexGrid1.set_ColAlignmentfixed(2, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 3, "DATE") : .MSHFlexGrid1.set_ColWidth(3, "1100") : .MSHFlexGrid1.set_ColAlignment(3, 1) : .MSHFlexGrid1.set_ColAlignmentfixed(3, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 4, "PARTY NAME") : .MSHFlexGrid1.set_ColWidth(4, "2500") : .MSHFlexGrid1.set_ColAlignment(4, 1) : .MSHFlexGrid1.set_ColAlignmentfixed(4, 1)
            ' Quantity and money columns use alignment 7, and the text columns use 1.
            .MSHFlexGrid1.set_TextMatrix(0, 5, "QTY") : .MSHFlexGrid1.set_ColWidth(5, "1000") : .MSHFlexGrid1.set_ColAlignment(5, 7) : .MSHFlexGrid1.set_ColAlignmentfixed(5, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 6, "FREE") : .MSHFlexGrid1.set_ColWidth(6, "1000") : .MSHFlexGrid1.set_ColAlignment(6, 7) : .MSHFlexGrid1.set_ColAlignmentfixed(6, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 7, "AMT") : .MSHFlexGrid1.set_ColWidth(7, "1500") : .MSHFlexGrid1.set_ColAlignment(7, 7) : .MSHFlexGrid1.set_ColAlignmentfixed(7, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 8, "MRP") : .MSHFlexGrid1.set_ColWidth(8, "1500") : .MSHFlexGrid1.set_ColAlignment(8, 7) : .MSHFlexGrid1.set_ColAlignmentfixed(8, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 9, "RATE-1") : .MSHFlexGrid1.set_ColWidth(9, "1500") : .MSHFlexGrid1.set_ColAlignment(9, 7) : .MSHFlexGrid1.set_ColAlignmentfixed(9, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 10, "RATE-2") : .MSHFlexGrid1.set_ColWidth(10, "1500") : .MSHFlexGrid1.set_ColAlignment(10, 7) : .MSHFlexGrid1.set_ColAlignmentfixed(10, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 11, "TAX") : .MSHFlexGrid1.set_ColWidth(11, "1200") : .MSHFlexGrid1.set_ColAlignment(11, 7) : .MSHFlexGrid1.set_ColAlignmentfixed(11, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 12, "AMT DIFF") : .MSHFlexGrid1.set_ColWidth(12, "1500") : .MSHFlexGrid1.set_ColAlignment(12, 7) : .MSHFlexGrid1.set_ColAlignmentfixed(12, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 13, "CASES") : .MSHFlexGrid1.set_ColWidth(13, "800") : .MSHFlexGrid1.set_ColAlignment(13, 1) : .MSHFlexGrid1.set_ColAlignmentfixed(13, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 14, "WEIGHT") : .MSHFlexGrid1.set_ColWidth(14, "1500") : .MSHFlexGrid1.set_ColAlignment(14, 7) : .MSHFlexGrid1.set_ColAlignmentfixed(14, 7)
            If GroupBySupp = True Then
                .MSHFlexGrid1.set_TextMatrix(0, 15, "INV NO") : .MSHFlexGrid1.set_ColWidth(15, "1200") : .MSHFlexGrid1.set_ColAlignment(15, 1) : .MSHFlexGrid1.set_ColAlignmentfixed(15, 1)
                .MSHFlexGrid1.set_TextMatrix(0, 16, "INV DATE") : .MSHFlexGrid1.set_ColWidth(16, "1100") : .MSHFlexGrid1.set_ColAlignment(16, 1) : .MSHFlexGrid1.set_ColAlignmentfixed(16, 1)
            End If

            sCriteria = ""
            Dim sCriteria2 As String
            Dim PRoductCriteria1, ProductCriteria2, ProductCriteria3 As String

            ' Both lists are rewritten as SQL IN-list text by SqlInList. An empty list becomes
            ' NULL, and x IN (NULL) matches no row, so an empty product or party list gives an
            ' empty report.
            ProductCode = SqlInList(ProductCode)
            PartyCode = SqlInList(PartyCode)

            If Not ssx = "" Then
                ' Each source is filtered on its own header table. Credit notes use the credit
                ' date and credit party, sales returns use the sale's invoice date and party, and
                ' transfer-out returns use the transfer's date and party. The format escapes the
                ' slashes, so the literal between the # signs is month/day/year whatever the
                ' current culture's date separator is.
                sCriteria = " where credit.creditdate between #" & Format(ReportFromDate, "MM\/dd\/yy") & "# and #" & Format(EndDate, "MM\/dd\/yy") & "# and creditdetail.pno1 in (" & ProductCode & ") AND creditdetail.status in (" & ssx & ")  and credit.pcode in (" & PartyCode & ")"
                sCriteria2 = " where sale.invdate between #" & Format(ReportFromDate, "MM\/dd\/yy") & "# and #" & Format(EndDate, "MM\/dd\/yy") & "# and salesreturndetail.pno1 in (" & ProductCode & ") AND salesreturndetail.status in (" & ssx & ")  and sale.pcode in (" & PartyCode & ")"
                ProductCriteria3 = " where transferout.invdate between #" & Format(ReportFromDate, "MM\/dd\/yy") & "# and #" & Format(EndDate, "MM\/dd\/yy") & "# and toutreturndetail.pno1 in (" & ProductCode & ") AND toutreturndetail.status in (" & ssx & ")  and transferout.pcode in (" & PartyCode & ")"
            Else
                ' With no status ticked, every status except P is included, so price-difference
                ' lines appear only when Check1 is ticked.
                sCriteria = " where credit.creditdate between #" & Format(ReportFromDate, "MM\/dd\/yy") & "# and #" & Format(EndDate, "MM\/dd\/yy") & "# and creditdetail.pno1 in (" & ProductCode & ") AND creditdetail.status <>'P' and credit.pcode in (" & PartyCode & ")"
                sCriteria2 = " where sale.invdate between #" & Format(ReportFromDate, "MM\/dd\/yy") & "# and #" & Format(EndDate, "MM\/dd\/yy") & "# and salesreturndetail.pno1 in (" & ProductCode & ") AND salesreturndetail.status <>'P'  and sale.pcode in (" & PartyCode & ")"
                ProductCriteria3 = " where transferout.invdate between #" & Format(ReportFromDate, "MM\/dd\/yy") & "# and #" & Format(EndDate, "MM\/dd\/yy") & "# and toutreturndetail.pno1 in (" & ProductCode & ") AND toutreturndetail.status <>'P'  and transferout.pcode in (" & PartyCode & ")"

            End If


            ' ProductCriteria2 and ToutCriteria stay empty unless SaleRet or Tout is set; in that
            ' case the subquery is the credit note select alone.
            ProductCriteria2 = ""
            PRoductCriteria1 = ""
            Dim ToutCriteria As String = ""

            ' The RIGHT OUTER JOINs keep a credit detail line even when its product or the
            ' product's company is missing; those names then come back null. InvNo gets the CDT-
            ' prefix, so the sources stay apart in the InvNo column. INo keeps the bare number for
            ' the invoice lookup further down.
            PRoductCriteria1 = "SELECT [product].[pname],[product].[pno],[product].[pno1],party_1.pname as PartyName, 'CDT-' + creditdetail.creditno as InvNo, credit.creditdate as InvDate,creditdetail.quantity,  party.pname AS CompanyName, creditdetail.status, creditdetail.mrp, creditdetail.rate1,  creditdetail.rate2, creditdetail.taxamount , creditdetail.amount, creditdetail.discount,  creditdetail.discountper,creditdetail.quantityfree, credit.creditno as INo, credit.creditdate as IDate  FROM ((((product LEFT OUTER JOIN party ON [product].[company] = party.pcode) RIGHT OUTER JOIN creditdetail ON [product].[pno1] = creditdetail.pno1) RIGHT OUTER JOIN credit ON creditdetail.creditno = credit.creditno) LEFT JOIN party AS party_1 ON credit.pcode = party_1.pcode) " & sCriteria

            If SaleRet = True Then
                ' Sales-return lines join salesReturnDetail.creditno to Sale.invno, so the date
                ' and party that are filtered and shown are those of the sale. The column list
                ' follows the credit note select in the same order, because UNION ALL pairs
                ' columns by position.
                ProductCriteria2 = "Union All SELECT [product].[pname],[product].[pno],[product].[pno1], party_1.pname as PartyName, 'SALERET-' + salesReturnDetail.creditno as InvNo, sale.invdate as InvDate, salesReturnDetail.quantity,  party.pname AS CompanyName,  salesReturnDetail.status, salesReturnDetail.mrp, salesReturnDetail.rate1, salesReturnDetail.rate2,  salesReturnDetail.taxamount , salesReturnDetail.amount, salesReturnDetail.discount, salesReturnDetail.discountper,salesReturnDetail.quantityfree, sale.invno as INo, sale.Invdate as IDate FROM ((((product LEFT OUTER JOIN party ON [product].[company] = party.pcode) RIGHT OUTER JOIN salesReturnDetail ON [product].[pno1] = salesReturnDetail.pno1) RIGHT OUTER JOIN Sale ON salesReturnDetail.creditno = Sale.invno) LEFT JOIN party AS party_1 ON sale.pcode = party_1.pcode) " & sCriteria2
            End If

            If Tout = True Then
                ' Transfer-out-return lines join ToutReturnDetail.creditno to transferout.invno,
                ' with the TOUTRET- prefix and the same column order as the other two selects.
                ToutCriteria = "Union All SELECT [product].[pname],[product].[pno],[product].[pno1], party_1.pname as PartyName, 'TOUTRET-' + " & _
                " toutReturnDetail.creditno as InvNo, transferout.invdate as InvDate, ToutReturnDetail.quantity, party.pname AS CompanyName, " & _
                " ToutReturnDetail.status, ToutReturnDetail.mrp, ToutReturnDetail.rate1, ToutReturnDetail.rate2, " & _
                " ToutReturnDetail.taxamount , ToutReturnDetail.amount, ToutReturnDetail.discount, ToutReturnDetail.discountper," & _
                "ToutReturnDetail.quantityfree, Transferout.InvNo as INo, Transferout.InvDate as IDate " & _
                " FROM ((((product LEFT OUTER JOIN party ON [product].[company] = party.pcode) RIGHT OUTER JOIN ToutReturnDetail ON [product].[pno1] = ToutReturnDetail.pno1) " & _
                "RIGHT OUTER JOIN transferout ON ToutReturnDetail.creditno= transferout.invno) LEFT JOIN party AS party_1 ON transferout.pcode = party_1.pcode) " & ProductCriteria3
            End If



            Dim Scr As String
            Scr = ""
            Dim sOrderBy As String

            ' Only GroupByCompany changes the order. With it, rows sort by party, company, status
            ' and invoice; without it, by party, status and invoice; GroupBySupp makes no
            ' difference. The loop relies on this order, because it starts a new header whenever
            ' party, company or status differs from the row before.
            If GroupByCompany = True And GroupBySupp = True Then
                sOrderBy = "Order by MainTable.PartyName, Maintable.CompanyName,MainTable.status, MainTable.invno,maintable.invdate"
            Else
                If GroupByCompany = True And GroupBySupp = False Then
                    sOrderBy = "Order by MainTable.PartyName, Maintable.CompanyName,MainTable.status,MainTable.invno,maintable.invdate"
                Else
                    If GroupByCompany = False And GroupBySupp = True Then
                        sOrderBy = "Order by MainTable.PartyName, MainTable.status, MainTable.invno,maintable.invdate"
                    Else
                        sOrderBy = "Order by MainTable.PartyName, MainTable.status, MainTable.invno,maintable.invdate"
                    End If
                End If
            End If

            ' The outer query sums quantity, free quantity, tax and amount over lines that agree
            ' on product, party, invoice, company, status, MRP and both rates. Two lines for one
            ' product on one note at the same rates therefore show as one row, while a different
            ' rate gives a separate row.
            Scr = "SELECT     pname, pno, pno1, PartyName, InvNo, InvDate, SUM(quantity) AS quantity, CompanyName, status, mrp, rate1, rate2, SUM(taxamount) AS taxamount, " & _
                    "  SUM(amount) AS amount, SUM(quantityfree) AS quantityfree, INo, IDate FROM (" & PRoductCriteria1 & " " & ProductCriteria2 & " " & ToutCriteria & ") MainTable " & _
                    " GROUP BY pname, pno, pno1, PartyName, InvNo, InvDate, CompanyName, status, mrp, rate1, rate2, INo, IDate " & sOrderBy


            MyRec7 = Nothing
            MyRec7 = New ADODB.Recordset
            ' Cursor type 3 is a static cursor, which gives a usable RecordCount for the empty
            ' check and for the last-record test in the progress code.
            MyRec7.Open(Scr, MyConn, 3, -1)
            If (MyRec7.RecordCount > 0) Then
                Dim cntrqty As Long = 0
                Dim CStatus As String
                Dim CsubQty2 As Integer = 0, CsubQtyFree2 As Integer = 0
                Dim CsubTotal2 As Double = 0, CTaxAmt2 As Double = 0, CNetAmt2 As Double = 0, CsubDiscAmt2 As Double = 0
                Dim CompName2 As String = "", Part2 As String = "", TQty2 As Double = 0, Cuflq As Integer, Cuflqsqty As Integer
                Dim NoCases As String
                ' The totals without a suffix, and GWeight, belong to the current party. The ones
                ' ending in 2, and TBT1, belong to the current company. The GT values and TFQty
                ' cover the whole report.
                CStatus = "" : CompName2 = "": TQty = 0: GTAmt = 0: FirstEvent = 0: TAmt = 0: PartyN = ""
                TBT1 = 0: GWeight = 0: TFQty = 0: Cuflq = 0 : Cuflqsqty = 0 : CountTrans = 0 : cuflqgrand = 0
                If pmsUseFastMode = True Then
                    .MSHFlexGrid1.Redraw = False
                End If
                Do While Not MyRec7.EOF
                    ' AbsolutePosition is 1-based, so the first record opens the progress display
                    ' through pmsSetProcess, and later records may poll it.
                    CountTrans = MyRec7.AbsolutePosition
                    FirstEvent = CountTrans
                    sProcess = " Product Company Wise Breakage Expiry From : " & Format(ReportFromDate, "dd/MM/yy") & " To " & Format(EndDate, "dd/MM/yy")
                    If Val(FirstEvent) = 1 Then
                        MyProcess = pmsSetProcess("Please Wait !!! Preparing Report.....", sProcess)
                    Else
                        ' In fast mode only every 25th record polls, for example records 25, 50
                        ' and 75. Without fast mode every record polls except the first and the
                        ' last, and the last record never polls in either mode.
                        If pmsUseFastMode = True Then
                            If Not Val(FirstEvent) Mod 25 = 0 Then GoTo Skip1
                        End If
                        If Val(FirstEvent) = Val(MyRec7.RecordCount) Then GoTo Skip1
                        ' When pmsProcessStatus returns True, the report stops where it is. Redraw
                        ' is restored, the recordset, connection and progress display are closed,
                        ' and the rows already added stay in the grid.
                        If pmsProcessStatus(MyProcess, "") = True Then
                            If pmsUseFastMode = True Then
                                .MSHFlexGrid1.Redraw = True
                            End If
                            MyRec7.Close()
                            MyConn.Close()
                            pmsCloseProcess(MyProcess)
                            Exit Sub
                        End If
                    End If

' Skip1 is the target of the jumps that bypass polling; processing of the record continues from
' here in every case.
Skip1:              sProcess = "Gathering Information....."

                    ' A new party adds a bold yellow header row and clears every per-party and
                    ' per-company total and counter. Clearing CStatus and CompName2 forces the
                    ' company and status headers to be written again for this party's first row.
                    If PartyN = "" Or PartyN <> MyRec7.Fields("partyname").Value Then
                        .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                        .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 0, MyRec7.Fields("partyname").Value)
                        PartyN = MyRec7.Fields("partyname").Value
                        CsubQty = 0: CsubQtyFree = 0
                        CsubTotal = 0 : CTaxAmt = 0 : CNetAmt = 0
                        GWeight = 0
                        ' CellFontBold and CellBackColor act on the cell chosen by Row and col, so
                        ' the new row and column 0 are selected first.
                        .MSHFlexGrid1.Row = .MSHFlexGrid1.Rows - 1
                        .MSHFlexGrid1.col = 0
                        .MSHFlexGrid1.CellFontBold = True
                        .MSHFlexGrid1.CellBackColor = Color.Yellow

                        CsubQty2 = 0 : CsubQtyFree2 = 0
                        CsubTotal2 = 0 : CTaxAmt2 = 0 : CsubDiscAmt2 = 0 : CNetAmt2 = 0
                        Cuflq = 0 : TBT1 = 0 : TQty2 = 0 : Cuflqsqty = 0
                        CStatus = "" : cntrqty = 0 : CompName2 = ""
                        cntgrand = cntgrand + 1
                    End If
                    If GroupByCompany = True Then
                        ' Under GroupByCompany, a change of company within the party adds an
                        ' italic yellow header and restarts the company totals. Clearing CStatus
                        ' makes the status header repeat under each company.
                        If CompName2 = "" Or CompName2 <> MyRec7.Fields("companyname").Value Then
                            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                            .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 0, MyRec7.Fields("companyname").Value)
                            CompName2 = MyRec7.Fields("companyname").Value
                            CsubQty2 = 0 : CsubQtyFree2 = 0
                            CsubTotal2 = 0 : CTaxAmt2 = 0 : CsubDiscAmt2 = 0 : CNetAmt2 = 0
                            Cuflq = 0 : TBT1 = 0
                            .MSHFlexGrid1.Row = .MSHFlexGrid1.Rows - 1
                            .MSHFlexGrid1.col = 0
                            .MSHFlexGrid1.CellBackColor = Color.Yellow
                            .MSHFlexGrid1.CellFontItalic = True

                            Cuflq = 0
                            CStatus = ""
                        End If
                    End If
                    ' A status header row is written when the status changes, or after a party or
                    ' company header has cleared CStatus. The codes E, B, F and P map to EXPIRED,
                    ' BREAKAGE, SALE RETURN and PRICE DIFF.
                    If CStatus = "" Or CStatus <> (MyRec7.Fields("status").Value) Then
                        Status = MyRec7.Fields("Status").Value
                        If Status = "E" Then FStatus = "EXPIRED"
                        If Status = "B" Then FStatus = "BREAKAGE"
                        If Status = "F" Then FStatus = "SALE RETURN"
                        If Status = "P" Then FStatus = "PRICE DIFF"
                        cntrqty = 0
                        .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                        .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 0, FStatus)
                        .MSHFlexGrid1.Row = .MSHFlexGrid1.Rows - 1
                        .MSHFlexGrid1.col = 0
                        .MSHFlexGrid1.CellFontBold = True
                        CStatus = (MyRec7.Fields("status").Value)
                    End If
                    sCompany = ""
                    sCompany1 = ""
                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                    ' Column 0 joins the product name and pno1 with a dash. Column 2 shows InvNo
                    ' with its CDT-, SALERET- or TOUTRET- prefix, so the source of each row is
                    ' visible.
                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 0, MyRec7.Fields("pname").Value & "-" & MyRec7.Fields("pno1").Value)
                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 1, IIf(IsDBNull(MyRec7.Fields("pno").Value), "", MyRec7.Fields("pno").Value))
                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 2, MyRec7.Fields("InvNo").Value)
                    sCompany = MyRec7.Fields("InvNo").Value
                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 3, Format(MyRec7.Fields("InvDate").Value, "dd/MM/yy"))
                    sCompany1 = MyRec7.Fields("InvDate").Value
                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 4, MyRec7.Fields("PartyName").Value)
                    ' A zero or negative value shows as a blank cell but is still added to every
                    ' level of totals below.
                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 5, IIf(MyRec7.Fields("quantity").Value > 0, MyRec7.Fields("quantity").Value, ""))
                    ' Each quantity goes into the party (CsubQty), company (CsubQty2) and report
                    ' (GTQty) totals, and also into TQty.
                    CsubQty = CsubQty + MyRec7.Fields("quantity").Value
                    CsubQty2 = CsubQty2 + MyRec7.Fields("quantity").Value
                    GTQty = GTQty + MyRec7.Fields("quantity").Value
                    TQty = TQty + MyRec7.Fields("quantity").Value
                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 6, IIf(MyRec7.Fields("quantityfree").Value > 0, MyRec7.Fields("quantityfree").Value, ""))
                    CsubQtyFree = CsubQtyFree + MyRec7.Fields("quantityfree").Value
                    CsubQtyFree2 = CsubQtyFree2 + MyRec7.Fields("quantityfree").Value
                    GTFQty = GTFQty + MyRec7.Fields("quantityfree").Value
                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 7, IIf(MyRec7.Fields("amount").Value > 0, Format(MyRec7.Fields("amount").Value, "#0.00"), ""))
                    CsubTotal = CsubTotal + MyRec7.Fields("amount").Value
                    GTAmt = GTAmt + MyRec7.Fields("amount").Value
                    CsubTotal2 = CsubTotal2 + MyRec7.Fields("amount").Value
                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 8, IIf(MyRec7.Fields("mrp").Value > 0, Format(MyRec7.Fields("mrp").Value, "#0.00"), ""))
                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 9, IIf(MyRec7.Fields("rate1").Value > 0, Format(MyRec7.Fields("rate1").Value, "#0.00"), ""))
                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 10, IIf(MyRec7.Fields("rate2").Value > 0, Format(MyRec7.Fields("rate2").Value, "#0.00"), ""))
                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 11, IIf(MyRec7.Fields("taxamount").Value > 0, Format(MyRec7.Fields("taxamount").Value, "#0.00"), ""))
                    CTaxAmt = CTaxAmt + MyRec7.Fields("taxamount").Value
                    CTaxAmt2 = CTaxAmt2 + MyRec7.Fields("taxamount").Value
                    GTTAmt = GTTAmt + MyRec7.Fields("taxamount").Value
                    ' The difference is computed only when rate2 is positive, as rate1 * quantity
                    ' - rate2 * quantity; rate1 10, rate2 8 and quantity 5 give 50 - 40 = 10.00.
                    ' The value goes into column 12 and into the party, company and report
                    ' difference totals. With rate2 at zero the cell stays blank and nothing is
                    ' added.
                    If MyRec7.Fields("rate2").Value > 0 Then
                        CsubDiscAmt = 0
                        CsubDiscAmt = (MyRec7.Fields("rate1").Value * MyRec7.Fields("quantity").Value) - (MyRec7.Fields("rate2").Value * MyRec7.Fields("quantity").Value)
                        .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 12, Format(CsubDiscAmt, "#0.00"))
                        CNetAmt = CNetAmt + CsubDiscAmt
                        GTDAMt = GTDAMt + CsubDiscAmt
                        CNetAmt2 = CNetAmt2 + CsubDiscAmt
                    End If
                    ST1 = ""
                    ' Case size and unit weight come from a separate product query for each row.
                    ' pno1 is placed in the SQL without quotes.
                    ST1 = "Select weight,noofcase from product where pno1=" & MyRec7.Fields("pno1").Value
                    ' MyRec2 is closed and replaced for every row, so only the last result is left
                    ' open after the loop.
                    If MyRec2.State = 1 Then MyRec2.Close()
                    MyRec2 = Nothing
                    MyRec2 = New ADODB.Recordset
                    MyRec2.Open(ST1, MyConn, 3, -1)
                    If (MyRec2.RecordCount > 0) Then
                        ' Cases show as whole cases and loose units: quantity 25 with noofcase 12
                        ' gives 25 \ 12 = 2 and 25 Mod 12 = 1, shown as 2-1, while quantity 24
                        ' shows 2-0. A noofcase of zero or less skips both the case and weight
                        ' cells, which also avoids a division by zero.
                        If MyRec2.Fields("noofcase").Value > 0 Then
                            QtyCase = MyRec7.Fields("quantity").Value \ MyRec2.Fields("noofcase").Value
                            QtyLoose = MyRec7.Fields("quantity").Value Mod MyRec2.Fields("noofcase").Value
                            If QtyLoose > 0 Then
                                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 13, CStr(QtyCase) & "-" & CStr(QtyLoose))
                            Else
                                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 13, CStr(QtyCase) & "-" & "0")
                            End If

                            ' Weight is quantity times the product's unit weight, for example 5 *
                            ' 0.5 = 2.5. It is written only when both weight and noofcase are
                            ' positive.
                            If MyRec2.Fields("weight").Value > 0 Then
                                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 14, CStr(MyRec7.Fields("quantity").Value * MyRec2.Fields("weight").Value))
                            End If
                        End If

                    End If

                    ' The weight is read back from column 14 with Val, so a blank cell adds 0. The
                    ' same value goes into the party (GWeight), report (TFQty) and company (TBT1)
                    ' weight totals.
                    GWeight = GWeight + Val(.MSHFlexGrid1.get_TextMatrix(.MSHFlexGrid1.Rows - 1, 14))
                    TFQty = TFQty + Val(.MSHFlexGrid1.get_TextMatrix(.MSHFlexGrid1.Rows - 1, 14))

                    TBT1 = TBT1 + Val(.MSHFlexGrid1.get_TextMatrix(.MSHFlexGrid1.Rows - 1, 14))

                    ' The source invoice columns are filled only when GroupBySupp and Tout are
                    ' both set. INo, the bare number of the returned document, is looked up in
                    ' transferin and in purchase, with any quotes in it doubled before it goes
                    ' into the SQL.
                    If GroupBySupp = True Then
                        If Tout = True Then
                            Scr1 = "Select sno, invno, invdate, sdate from transferin where invno='" & Replace(MyRec7.Fields("ino").Value & "", "'", "''") & "'"
                            Scr2 = "Select sno, invno, invdate, sdate from purchase where invno='" & Replace(MyRec7.Fields("ino").Value & "", "'", "''") & "'"

                            Dim MyRec4 As New ADODB.Recordset
                            Dim MyRec5 As New ADODB.Recordset
                            MyRec4 = Nothing
                            MyRec4 = New ADODB.Recordset
                            MyRec4.Open(Scr1, MyConn, 3, -1)

                            MyRec5 = Nothing
                            MyRec5 = New ADODB.Recordset
                            MyRec5.Open(Scr2, MyConn, 3, -1)

                            ' A transferin match wins. Column 15 shows sno::invno and column 16
                            ' shows sdate::invdate, and each is cleared when its text is only ::.
                            If (MyRec4.RecordCount > 0) Then

                                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 15, MyRec4.Fields("sno").Value & "::" & MyRec4.Fields("invno").Value)
                                If Trim(.MSHFlexGrid1.get_TextMatrix(.MSHFlexGrid1.Rows - 1, 15)) = "::" Then
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 15, "")
                                End If

                                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 16, Format(MyRec4.Fields("sdate").Value, "dd/MM/yy") & "::" & Format(MyRec4.Fields("invdate").Value, "dd/MM/yy"))

                                If Trim(.MSHFlexGrid1.get_TextMatrix(.MSHFlexGrid1.Rows - 1, 16)) = "::" Then
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 16, "")
                                End If
                            Else
                                ' With no transferin match, the same two columns come from the
                                ' purchase lookup instead.
                                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 15, MyRec5.Fields("sno").Value & "::" & MyRec5.Fields("invno").Value)

                                If Trim(.MSHFlexGrid1.get_TextMatrix(.MSHFlexGrid1.Rows - 1, 15)) = "::" Then
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 15, "")
                                End If
                                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 16, Format(MyRec5.Fields("sdate").Value, "dd/MM/yy") & "::" & Format(MyRec5.Fields("invdate").Value, "dd/MM/yy"))

                                If Trim(.MSHFlexGrid1.get_TextMatrix(.MSHFlexGrid1.Rows - 1, 16)) = "::" Then
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 16, "")
                                End If

                            End If
                            ' Both lookup recordsets are created anew for each row, so they are
                            ' closed and released here each time.
                            If Not IsNothing(MyRec4) Then
                                If MyRec4.State = 1 Then MyRec4.Close()
                                MyRec4 = Nothing
                            End If
                            If Not IsNothing(MyRec5) Then
                                If MyRec5.State = 1 Then MyRec5.Close()
                                MyRec5 = Nothing
                            End If
                        End If
                    End If


                    ' Cuflq, Cuflqsqty and cuflqgrand are printed in the company, party and grand
                    ' total labels. Each total row is written only when its count is above 1, so a
                    ' one-line group shows no total.
                    cntrqty = cntrqty + 1
                    Cuflq = Cuflq + 1
                    Cuflqsqty = Cuflqsqty + 1
                    cuflqgrand = cuflqgrand + 1

                    ' Totals are written after moving to the next record, by comparing it with the
                    ' group just finished. This places each total row under its group and before
                    ' the next group's header rows, which the next pass through the loop adds.
                    MyRec7.MoveNext()
                    If MyRec7.EOF Then
                        ' At the end of the data nothing further triggers a total, so the last
                        ' company total (under GroupByCompany) and then the last party total are
                        ' written here.
                        If GroupByCompany = True Then
                            If Cuflq > 1 Then
                                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 0, "COMPANY TOTAL : " & Cuflq)
                                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 5, CStr(CsubQty2))
                                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 6, CStr(CsubQtyFree2))
                                ' Company and party totals are written with CStr and no number
                                ' format, unlike the grand total, so amounts are not padded or
                                ' rounded to two decimals.
                                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 7, CStr(CsubTotal2))
                                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 11, CStr(CTaxAmt2))
                                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 12, CStr(CNetAmt2))
                                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 14, CStr(TBT1))
                                ' Row and col are set before each CellFont change, because those
                                ' properties act on the current cell only.
                                .MSHFlexGrid1.Row = .MSHFlexGrid1.Rows - 1
                                .MSHFlexGrid1.col = 0
                                .MSHFlexGrid1.CellFontItalic = True

                                .MSHFlexGrid1.Cellfontbold = True
                                .MSHFlexGrid1.col = 5
                                .MSHFlexGrid1.CellFontItalic = True

                                .MSHFlexGrid1.col = 6
                                .MSHFlexGrid1.CellFontItalic = True

                                .MSHFlexGrid1.col = 7
                                .MSHFlexGrid1.CellFontItalic = True

                                .MSHFlexGrid1.col = 11
                                .MSHFlexGrid1.CellFontItalic = True

                                .MSHFlexGrid1.col = 12
                                .MSHFlexGrid1.CellFontItalic = True

                                .MSHFlexGrid1.col = 14
                                .MSHFlexGrid1.CellFontItalic = True
                            End If
                        End If

                        If Cuflqsqty > 1 Then

                            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                            .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 0, "PARTY TOTAL : " & Cuflqsqty)
                            .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 5, CStr(CsubQty))
                            .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 6, CStr(CsubQtyFree))
                            .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 7, CStr(CsubTotal))
                            .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 11, CStr(CTaxAmt))
                            .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 12, CStr(CNetAmt))
                            .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 14, CStr(GWeight))
                            .MSHFlexGrid1.Row = .MSHFlexGrid1.Rows - 1
                            .MSHFlexGrid1.col = 0
                            .MSHFlexGrid1.CellFontItalic = True
                            .MSHFlexGrid1.CellFontBold = True

                            .MSHFlexGrid1.col = 5
                            .MSHFlexGrid1.CellFontItalic = True
                            .MSHFlexGrid1.CellFontBold = True

                            .MSHFlexGrid1.col = 6
                            .MSHFlexGrid1.CellFontItalic = True
                            .MSHFlexGrid1.CellFontBold = True

                            .MSHFlexGrid1.col = 7
                            .MSHFlexGrid1.CellFontItalic = True
                            .MSHFlexGrid1.CellFontBold = True

                            .MSHFlexGrid1.col = 11
                            .MSHFlexGrid1.CellFontItalic = True
                            .MSHFlexGrid1.CellFontBold = True

                            .MSHFlexGrid1.col = 12
                            .MSHFlexGrid1.CellFontItalic = True
                            .MSHFlexGrid1.CellFontBold = True

                            .MSHFlexGrid1.col = 14
                            .MSHFlexGrid1.CellFontItalic = True
                            .MSHFlexGrid1.CellFontBold = True
                        End If
                    Else
                        ' Cuflq is reset whenever the company or the party changes, but the COMPANY TOTAL row
                        ' is only added when GroupByCompany is set.
                        If MyRec7.Fields("companyname").Value <> CompName2 Or MyRec7.Fields("partyname").Value <> PartyN Then
                            If Cuflq > 1 Then
                                If GroupByCompany = True Then
                                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 0, "COMPANY TOTAL : " & Cuflq)
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 5, CStr(CsubQty2))
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 6, CStr(CsubQtyFree2))
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 7, CStr(CsubTotal2))
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 11, CStr(CTaxAmt2))
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 12, CStr(CNetAmt2))
                                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 14, CStr(TBT1))
                                    .MSHFlexGrid1.Row = .MSHFlexGrid1.Rows - 1
                                    .MSHFlexGrid1.col = 0
                                    .MSHFlexGrid1.CellFontItalic = True

                                    .MSHFlexGrid1.col = 5
                                    .MSHFlexGrid1.CellFontItalic = True

                                    .MSHFlexGrid1.col = 6
                                    .MSHFlexGrid1.CellFontItalic = True

                                    .MSHFlexGrid1.col = 7
                                    .MSHFlexGrid1.CellFontItalic = True

                                    .MSHFlexGrid1.col = 11
                                    .MSHFlexGrid1.CellFontItalic = True

                                    .MSHFlexGrid1.col = 12
                                    .MSHFlexGrid1.CellFontItalic = True

                                    .MSHFlexGrid1.col = 14
                                    .MSHFlexGrid1.CellFontItalic = True
                                End If
                            End If
                            ' Cuflq is cleared here even when no total row was written, so the
                            ' next company counts from zero. Its money totals are cleared by the
                            ' header code on the next pass.
                            Cuflq = 0

                        End If
                        ' A party change is handled after the company check, so for the last
                        ' company of a party COMPANY TOTAL comes before PARTY TOTAL.
                        If MyRec7.Fields("partyname").Value <> PartyN Then

                            If Cuflqsqty > 1 Then

                                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 0, "PARTY TOTAL : " & Cuflqsqty)
                                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 5, CStr(CsubQty))
                                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 6, CStr(CsubQtyFree))
                                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 7, CStr(CsubTotal))
                                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 11, CStr(CTaxAmt))
                                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 12, CStr(CNetAmt))
                                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 14, CStr(GWeight))
                                .MSHFlexGrid1.Row = .MSHFlexGrid1.Rows - 1
                                .MSHFlexGrid1.col = 0
                                .MSHFlexGrid1.CellFontItalic = True
                                .MSHFlexGrid1.CellFontBold = True

                                .MSHFlexGrid1.col = 5
                                .MSHFlexGrid1.CellFontItalic = True
                                .MSHFlexGrid1.CellFontBold = True

                                .MSHFlexGrid1.col = 6
                                .MSHFlexGrid1.CellFontItalic = True
                                .MSHFlexGrid1.CellFontBold = True

                                .MSHFlexGrid1.col = 7
                                .MSHFlexGrid1.CellFontItalic = True
                                .MSHFlexGrid1.CellFontBold = True

                                .MSHFlexGrid1.col = 11
                                .MSHFlexGrid1.CellFontItalic = True
                                .MSHFlexGrid1.CellFontBold = True

                                .MSHFlexGrid1.col = 12
                                .MSHFlexGrid1.CellFontItalic = True
                                .MSHFlexGrid1.CellFontBold = True

                                .MSHFlexGrid1.col = 14
                                .MSHFlexGrid1.CellFontItalic = True
                                .MSHFlexGrid1.CellFontBold = True

                            End If
                            ' Cuflqsqty is cleared here, and again by the party header code on the
                            ' next pass.
                            Cuflqsqty = 0
                        End If
                    End If
                Loop

                ' Redraw was turned off only in fast mode, so it is turned back on under the same
                ' condition once every row is in place.
                If pmsUseFastMode = True Then
                    .MSHFlexGrid1.Redraw = True
                End If
            End If

            ' MyRec2 is reopened for every row after closing the previous one; the last one is closed here.
            If Not IsNothing(MyRec2) Then
                If MyRec2.State = ADODB.ObjectStateEnum.adStateOpen Then MyRec2.Close()
                MyRec2 = Nothing
            End If
            ' The grand total needs more than one detail row and more than one party, so a report
            ' with a single party shows only that party's total.
            If cuflqgrand > 1 Then


                If cntgrand > 1 Then
                    ' Three rows are added and the total goes in the middle one, Rows - 2, leaving
                    ' a blank row on each side. Amounts here are formatted to two decimals.
                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 3
                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 2, 0, "GRAND TOTAL : " & cuflqgrand)
                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 2, 5, CStr(GTQty))
                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 2, 6, CStr(GTFQty))
                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 2, 7, (Format(GTAmt, "#0.00")))
                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 2, 11, (Format(GTTAmt, "#0.00")))
                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 2, 12, (Format(GTDAMt, "#0.00")))
                    ' TFQty is the report-wide weight sum built from column 14 of each detail row.
                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 2, 14, CStr(TFQty))
                    .MSHFlexGrid1.Row = .MSHFlexGrid1.Rows - 2
                    .MSHFlexGrid1.col = 0
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.CellFontBold = True

                    .MSHFlexGrid1.col = 5
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.col = 6
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.col = 7
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.col = 12
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.CellFontBold = True

                    .MSHFlexGrid1.col = 11
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.col = 12
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.col = 14
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.CellFontBold = True
                End If

            End If
            ' Row 0 becomes the fixed header. When data rows exist, the current cell moves to row
            ' 2, the first row after the blank row 1.
            If .MSHFlexGrid1.Rows > 2 Then
                .MSHFlexGrid1.FixedRows = 1
                .MSHFlexGrid1.col = 0
                .MSHFlexGrid1.Row = 2
            Else

                .MSHFlexGrid1.FixedRows = 1
                .MSHFlexGrid1.col = 0
                .MSHFlexGrid1.Row = 1
            End If

            ' On an empty result MyRec7 was opened but the loop never ran, so it is closed here if
            ' still open.
            If Not IsNothing(MyRec7) Then
                If MyRec7.State = 1 Then MyRec7.Close()
                MyRec7 = Nothing
            End If
            ' The selection form is closed only after its grid and checkbox were read at the
            ' start.
            SK_FrmCusparty.Close()
            .Label3.Font = New Font(.Label3.Font.Name.ToString, .Label3.Font.Size, FontStyle.Bold)
            .text = "Party Wise Credit Note Register"
            ' The caption uses the same report dates as the SQL criteria, shown as day/month/year.
            .Label3.text = "Breakage Expiry, Product Company Wise From : " & Format(ReportFromDate, "dd/MM/yy") & " To " & Format(EndDate, "dd/MM/yy")
            pmsCloseProcess(MyProcess)

            ' The form title and the first 200 characters of the caption go to the user log, with
            ' the connection string and LoginOperator.
            WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        End With
        ' The connection is closed here on the normal path; the stop path in the progress check
        ' closes it before Exit Sub.
        MyConn.Close()
        MyRec7 = Nothing
        MyRec2 = Nothing
        ' The ADODB objects are released just before this, so the forced collection can reclaim
        ' them.
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Turns a list separated by commas or whitespace into SQL IN-list text. A quoted item, in
    ''' single or double quotes with a doubled quote standing for one, becomes a single-quoted SQL
    ''' string with inner single quotes doubled. An unquoted item runs to the next comma and is kept
    ''' only if it parses as a number, otherwise it becomes NULL. For example 12, 'A''B', x gives
    ''' 12,'A''B',NULL.
    ''' </summary>
    Private Function SqlInList(ByVal list As String) As String
        Dim items As New System.Collections.Generic.List(Of String)
        ' Nothing is treated as an empty list, which returns NULL below.
        If list Is Nothing Then list = ""
        Dim i As Integer = 0
        Do While i < list.Length
            Dim c As Char = list(i)
            ' Inside a quoted item, a doubled quote character is kept as one, and the first single
            ' one ends the item.
            If c = "'"c OrElse c = """"c Then
                Dim sb As New System.Text.StringBuilder
                i += 1
                Do While i < list.Length
                    If list(i) = c Then
                        If i + 1 < list.Length AndAlso list(i + 1) = c Then
                            sb.Append(c) : i += 2
                        Else
                            Exit Do
                        End If
                    Else
                        sb.Append(list(i)) : i += 1
                    End If
                Loop
                ' Steps past the closing quote. An unclosed quote makes the rest of the string the
                ' item.
                i += 1
                ' Inner single quotes are doubled for SQL, so the double-quoted item "O'Brien"
                ' becomes 'O''Brien'.
                items.Add("'" & sb.ToString().Replace("'", "''") & "'")
            ElseIf c = ","c OrElse Char.IsWhiteSpace(c) Then
                i += 1
            Else
                ' An unquoted item runs to the next comma or the end of the string, so inner
                ' spaces stay in the token; 1 2 fails the number test and becomes NULL.
                Dim j As Integer = list.IndexOf(","c, i)
                If j < 0 Then j = list.Length
                Dim tok As String = list.Substring(i, j - i).Trim()
                Dim d As Double
                ' The invariant culture makes the dot the decimal point, so 2.5 is kept. 2,5 has
                ' already been split into the items 2 and 5 by the comma search.
                If Double.TryParse(tok, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then
                    items.Add(tok)
                Else
                    ' Non-numeric text becomes NULL instead of being placed in the SQL unquoted.
                    items.Add("NULL")
                End If
                i = j
            End If
        Loop
        ' An empty result returns NULL so the caller's IN () is never empty; as noted above, it
        ' then matches no row.
        If items.Count = 0 Then Return "NULL"
        Return String.Join(",", items.ToArray())
    End Function

End Class
