Imports ADODB

Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' Fills myform's grid with a register of credit-note lines for cdt1..cdt2, optionally joined
    ''' by sales-return and transfer-out return lines. Rows are grouped by product company, then by
    ''' party when GroupByCompany is set, then by status, with subtotals. The status filter is read
    ''' from SK_FrmCusparty, so that form must already hold the user's choices; this method closes
    ''' it. PartyCode and ProductCode are pasted into SQL IN lists, so each must be a non-empty,
    ''' comma-separated list already in SQL form.
    ''' </summary>
    Sub AS_Comp_WithoutINVGroup_290311(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, Optional ByVal SaleRet As Boolean = False, Optional ByVal Tout As Boolean = False, Optional ByVal PartyCode As String = "", Optional ByVal PartyName As String = "", Optional ByVal GroupBySupp As Boolean = False, Optional ByVal GroupByCompany As Boolean = False, Optional ByVal ProductCode As String = "", Optional ByVal ProductName As String = "", Optional ByVal CompanyName As String = "", Optional ByVal CompanyCode As String = "", Optional ByVal pmsUseFastMode As Boolean = False)
        On Error Resume Next
        Dim elog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim c_title As String
        Dim m_title As String
        Dim x As Integer
        Dim x_process As Integer
        Dim x_record As Long

        Dim elamt As Double
        Dim tqty As Integer, tfqty As Integer, rno As Integer, rescmp As Integer, rebcnt As Integer
        Dim lamt As Double, alamt1 As Double
        Dim qty1 As Double, qty2 As Double, cntrcd As Double
        Dim ibrno As Integer
        Dim cTyp As String

        Dim rsStkRep As New ADODB.Recordset
        Dim myform1 As Object = myform
        Dim status_fg As String, status_lg As String
        Dim status_tbt As String, status_tt As String
        Dim cStatus As String
        status_fg = ""
        status_lg = ""
        status_tbt = ""
        status_tt = ""


        ' Rows 1 to 3 of column 1 in the selection grid hold 1 when the F, B and E statuses are
        ' ticked, and Check1 ticks P. Each ticked code is kept in its own variable so that the IN
        ' list below can be built from it.
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
            status_fg = "F"
        Else
            status_fg = ""
        End If
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
            status_lg = "B"
        Else
            status_lg = ""
        End If
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(3, 1) = 1 Then
            status_tbt = "E"
        Else
            status_tbt = ""
        End If
        If SK_FrmCusparty.Check1.Checked = True Then
            status_tt = "P"
        Else
            status_tt = ""
        End If
        SK_FrmCusparty.Close()
        Dim [cStr] As String = ""

        ' Ticking P overrides the other choices, so the list becomes just 'P'. Otherwise the
        ' ticked codes are joined in F, B, E order; for example, rows 1 and 3 ticked gives
        ' 'F','E'. With nothing ticked, cStr stays empty and the filters below switch to "status
        ' <> 'P'", which keeps every status except P.
        If status_tt <> "" Then
            [cStr] = "'" & status_tt & "'"
        Else
            [cStr] = ""
            If status_fg <> "" Then
                If [cStr] = "" Then
                    [cStr] = "'" & status_fg & "'"
                Else
                    [cStr] = [cStr] & ",'" & status_fg & "'"
                End If
            End If
            If status_lg <> "" Then
                If [cStr] = "" Then
                    [cStr] = "'" & status_lg & "'"
                Else
                    [cStr] = [cStr] & ",'" & status_lg & "'"
                End If
            End If
            If status_tbt <> "" Then
                If [cStr] = "" Then
                    [cStr] = "'" & status_tbt & "'"
                Else
                    [cStr] = [cStr] & ",'" & status_tbt & "'"
                End If
            End If
        End If

        ' The grid has five columns: a label, PNO, and three numeric columns. Rows = 2 leaves row
        ' 1 blank under the header. Every heading, detail and total row is appended after it by
        ' growing Rows, which is why row 2 is the row selected at the end.
        With myform1.MSHFlexGrid1
            .set_Cols(5)
            .Rows = 2
            .set_TextMatrix(0, 0, "COMPANY / PRODUCT")
            .set_ColWidth(0, "3000")
            .set_ColAlignment(0, 1)
            .set_ColAlignmentFixed(0, 1)

            .set_TextMatrix(0, 1, "PNO")
            .set_ColWidth(1, "1000")
            .set_ColAlignment(1, 1)
            .set_ColAlignmentFixed(1, 1)

            .set_TextMatrix(0, 2, "QTY")
            .set_ColWidth(2, "1000")
            .set_ColAlignment(2, 7)
            .set_ColAlignmentFixed(2, 7)

            .set_TextMatrix(0, 3, "FREE")
            .set_ColWidth(3, "1000")
            .set_ColAlignment(3, 7)
            .set_ColAlignmentFixed(3, 7)

            .set_TextMatrix(0, 4, "AMT")
            .set_ColWidth(4, "1500")
            .set_ColAlignment(4, 7)
            .set_ColAlignmentFixed(4, 7)
        End With
        Dim Scs As String, Scs1 As String, scs2 As String
        ' The three WHERE clauses share the date range, the status test and both IN lists, and
        ' differ only in the table names of their source query. Dates are written as #-delimited
        ' month/day/year literals.
        If [cStr] <> "" Then
            Scs = " where credit.creditdate" & " between #" & Format(cdt1, "MM\/dd\/yy") & "# and #" & Format(cdt2, "MM\/dd\/yy") & "# " & " and creditdetail.pno1 in (" & ProductCode & ") AND creditdetail.status in (" & [cStr] & ") and credit.pcode in (" & PartyCode & ")"
            scs2 = " where sale.invdate" & " between #" & Format(cdt1, "MM\/dd\/yy") & "# and #" & Format(cdt2, "MM\/dd\/yy") & "#" & " and SalesReturnDetail.pno1 in (" & ProductCode & ") AND SalesReturnDetail.status in (" & [cStr] & ") and sale.pcode in (" & PartyCode & ")"
            Scs1 = " where transferout.invdate" & " between #" & Format(cdt1, "MM\/dd\/yy") & "# and #" & Format(cdt2, "MM\/dd\/yy") & "#" & " and toutreturndetail.pno1 in (" & ProductCode & ") AND toutreturndetail.status in (" & [cStr] & ") and Transferout.pcode in (" & PartyCode & ")"
        Else
            Scs = " where credit.creditdate" & " between #" & Format(cdt1, "MM\/dd\/yy") & "# and #" & Format(cdt2, "MM\/dd\/yy") & "#" & " and creditdetail.pno1 in (" & ProductCode & ") AND creditdetail.status <>'P' and credit.pcode in (" & PartyCode & ")"
            scs2 = " where sale.invdate" & " between #" & Format(cdt1, "MM\/dd\/yy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#" & " and  SalesReturnDetail.pno1 in (" & ProductCode & ") AND SalesReturnDetail.status <>'P' and sale.pcode in (" & PartyCode & ")"
            Scs1 = " where transferout.invdate" & " between #" & Format(cdt1, "MM\/dd\/yy") & "# and #" & Format(cdt2, "MM\/dd\/yy") & "#" & " and toutreturndetail.pno1 in (" & ProductCode & ") AND toutreturndetail.status <>'P' and transferout.pcode in (" & PartyCode & ")"
        End If
        ' This is the credit-note source. Each credit detail line is joined to its product and to
        ' the party table twice: as Company through product.company, and as PartyTbl through
        ' credit.pcode. The column order set here is the order the UNION ALL parts below must
        ' follow.
        Dim stkQuery As String = "SELECT [product].[pname], [product].[pno], [product].[pno1], creditdetail.quantity AS TotalQty, creditdetail.amount AS TotalAmount, creditdetail.quantityfree AS TotalFree,  creditdetail.status, PartyTbl.pname AS PartyName, Company.pname AS companyName FROM ((creditdetail LEFT OUTER JOIN(product LEFT OUTER JOIN party Company ON product.company = Company.pcode) ON creditdetail.pno1 = product.pno1) RIGHT OUTER JOIN (party PartyTbl RIGHT OUTER JOIN credit ON PartyTbl.pcode = credit.pcode) ON creditdetail.creditno = credit.creditno) " & Scs

        Dim Scr As String
        ' When SaleRet is set, sales-return lines are appended, matched through sale.invno =
        ' salesreturndetail.creditno. They carry the same nine columns in the same order so that
        ' UNION ALL lines up.
        If SaleRet = True Then
            Scr = " Union All SELECT [product].[pname], [product].[pno], [product].[pno1], [salesreturndetail].[quantity] AS TotalQty, salesreturndetail.amount AS totalAmount,  salesreturndetail.quantityfree AS TotalFree, salesreturndetail.status, PartyTbl.pname AS PartyName, Company.pname AS companyName FROM ((party Company RIGHT OUTER JOIN product ON Company.pcode = [product].[company]) RIGHT OUTER JOIN ((sale LEFT OUTER JOIN salesreturndetail ON sale.invno = salesreturndetail.creditno) LEFT OUTER JOIN party PartyTbl ON sale.pcode = PartyTbl.pcode) ON product.pno1 = salesreturndetail.pno1) " & scs2
        Else
            Scr = ""
        End If

        Dim strtout As String
        ' When Tout is set, transfer-out return lines are appended in the same way, keyed by
        ' transferout.invno = toutreturndetail.creditno.
        If Tout = True Then
            strtout = " Union All SELECT [product].[pname], [product].[pno], [product].[pno1], [toutreturndetail].[quantity] AS TotalQty, [toutreturndetail].[amount] AS totalAmount,  toutreturndetail.quantityfree AS TotalFree, toutreturndetail.status, PartyTbl.pname AS PartyName, Company.pname AS companyName FROM ((party Company RIGHT OUTER JOIN product ON Company.pcode = product.company) RIGHT OUTER JOIN((transferout LEFT OUTER JOIN toutreturndetail ON transferout.invno = toutreturndetail.creditno) LEFT OUTER JOIN party PartyTbl ON transferout.pcode = PartyTbl.pcode) ON [product].[pno1] = toutreturndetail.pno1) " & Scs1
        Else
            strtout = ""
        End If

        Dim strOrderBy As String, strGroupBy As String
        ' With GroupByCompany, sums are also split per party. Ordering by CompanyName, PartyName,
        ' status and pname keeps each company, party and status block contiguous, so every break
        ' test in the loop meets each group only once.
        If GroupByCompany = True Then
            strOrderBy = "Order by CompanyName,PartyName, status, pname"
            strGroupBy = " group by partyname,companyname,status,pname,pno1,pno"
        Else
            strOrderBy = "Order by companyname,status, pname"
            strGroupBy = " Group by companyname, status,pname,pno,pno1"
        End If
        Dim stkQry As String = ""
        If GroupByCompany = True Then
            ' The union is wrapped as a derived table and summed. A product that appears in
            ' several documents or sources with the same status therefore collapses into one row.
            stkQry = "SELECT PartyName, pname, pno, pno1,  SUM(TotalQty) AS TotalQty, SUM(TotalAmount) AS TotalAmount,  SUM(TotalFree) AS TotalFree, companyName, status FROM   (" & stkQuery & " " & Scr & " " & strtout & ") " & strGroupBy & " " & strOrderBy
        Else
            ' The constant 'PRT' keeps a PartyName column in the result. This lets the look-ahead
            ' read of partyname after MoveNext find the field even when parties are not grouped,
            ' and every row then compares equal on party.
            stkQry = "SELECT 'PRT' as partyname,pname , pno, pno1,  SUM(TotalQty) AS TotalQty, SUM(TotalAmount) AS TotalAmount,  SUM(TotalFree) AS TotalFree, companyName,  status FROM   (" & stkQuery & " " & Scr & " " & strtout & ") " & strGroupBy & " " & strOrderBy
        End If
        rsStkRep = Nothing : rsStkRep = New ADODB.Recordset
        rsStkRep.Open(stkQry, cn, 3, -1)
        If rsStkRep.RecordCount > 0 Then

            qty1 = 0 : qty2 = 0
            tqty = 0 : tfqty = 0
            Dim alqty As Integer = 0, ifqty As Integer = 0
            elamt = 0
            Dim tamt As Double = 0
            lamt = 0
            Dim lastcomp As String = "", lastparty As String = ""
            Dim lStatus As String = ""
            rebcnt = 0
            rescmp = 0
            rno = 0
            cntrcd = 0
            Dim recno As Long = 0
            ' In fast mode, grid repainting is switched off for the whole loop. It is switched
            ' back on both after the loop and on cancel.
            If pmsUseFastMode Then myform1.MSHFlexGrid1.Redraw = False
            Do While Not rsStkRep.EOF
                ' AbsolutePosition is 1-based, so record 1 opens the progress window. Each later
                ' record polls pmsProcessStatus to check for a cancel. In fast mode only every
                ' 25th record and the last one poll; with 60 records, polling happens at 25, 50
                ' and 60, and the rest jump straight to make_skip.
                x = rsStkRep.AbsolutePosition
                x_record = x
                c_title = " Product Company Wise, Breakage Expiry" & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                If Val(x_record) = 1 Then
                    x_process = pmsSetProcess("Please Wait !!! Preparing Report.....", c_title)
                Else
                    If pmsUseFastMode Then
                        If Val(x_record) Mod 25 <> 0 AndAlso Val(x_record) <> Val(rsStkRep.RecordCount) Then
                            GoTo make_skip
                        End If
                    End If
                    ' A true result means the user cancelled. Redraw is restored, the recordset,
                    ' connection and progress window are closed, and the method leaves without
                    ' writing any totals.
                    If pmsProcessStatus(x_process, "") Then
                        If pmsUseFastMode Then
                            myform1.MSHFlexGrid1.Redraw = True
                        End If
                        rsStkRep.Close()
                        cn.Close()
                        pmsCloseProcess(x_process)
                        Exit Sub
                    End If
                End If
make_skip:
                m_title = "Gathering Information....."
                Dim lastcomp1 As String, lastparty1 As String
                ' A change of companyName starts a company block: a bold yellow heading row is
                ' added and every company and party accumulator and counter is reset. recno starts
                ' at 0 in party mode, where it counts parties, and at 2 otherwise, so the later
                ' recno > 1 test always passes. ibrno counts companies for the grand-total test.
                If lastcomp = "" Or lastcomp <> rsStkRep.Fields("companyName").Value Then
                    myform1.MSHFlexGrid1.Rows = myform1.MSHFlexGrid1.Rows + 1
                    myform1.MSHFlexGrid1.set_TextMatrix(myform1.MSHFlexGrid1.Rows - 1, 0, rsStkRep.Fields("companyName").Value)
                    myform1.MSHFlexGrid1.Row = myform1.MSHFlexGrid1.Rows - 1
                    myform1.MSHFlexGrid1.Col = 0
                    myform1.MSHFlexGrid1.CellFontBold = True
                    myform1.MSHFlexGrid1.CellBackColor = Color.Yellow
                    tqty = 0 : tfqty = 0 : alqty = 0 : ifqty = 0 : tamt = 0
                    lamt = 0
                    rno = 0 : rescmp = 0 : lStatus = "" : lastparty = ""
                    If GroupByCompany = True Then
                        recno = 0
                    Else
                        recno = 2
                    End If
                    lastcomp = rsStkRep.Fields("companyName").Value
                    ibrno = ibrno + 1
                End If

                'END GROUP BY COMPANY 

                If GroupByCompany = True Then
                    ' In party mode, a new PartyName adds a yellow party heading and resets the
                    ' party totals. It also clears lStatus so the status heading repeats under
                    ' each party, and increments recno; a company with parties A and B ends with
                    ' recno = 2.
                    If lastparty = "" Or lastparty <> rsStkRep.Fields("PartyName").Value Then
                        myform1.MSHFlexGrid1.Rows = myform1.MSHFlexGrid1.Rows + 1
                        myform1.MSHFlexGrid1.set_TextMatrix(myform1.MSHFlexGrid1.Rows - 1, 0, rsStkRep.Fields("PartyName").Value)
                        myform1.MSHFlexGrid1.Row = myform1.MSHFlexGrid1.Rows - 1
                        myform1.MSHFlexGrid1.Col = 0
                        myform1.MSHFlexGrid1.CellBackColor = Color.Yellow
                        alqty = 0 : ifqty = 0 : lamt = 0 : lStatus = ""
                        recno = recno + 1

                        rno = 0 : lastparty = rsStkRep.Fields("PartyName").Value
                    End If
                End If
                'END GROUP BY PARTY 
                If lStatus = "" Or lStatus <> rsStkRep.Fields("status").Value Then
                    ' A new status, or a fresh company or party (which cleared lStatus), adds a
                    ' bold heading naming the status. E, B, F and P map to EXPIRED, BREAKAGE, SALE
                    ' RETURN and PRICE DIFF; any other code leaves cTyp holding its previous text.
                    cStatus = rsStkRep.Fields("Status").Value
                    If cStatus = "E" Then
                        cTyp = "EXPIRED"
                    End If
                    If cStatus = "B" Then
                        cTyp = "BREAKAGE"
                    End If
                    If cStatus = "F" Then
                        cTyp = "SALE RETURN"
                    End If
                    If cStatus = "P" Then
                        cTyp = "PRICE DIFF"
                    End If

                    alamt1 = 0
                    myform1.MSHFlexGrid1.Rows = myform1.MSHFlexGrid1.Rows + 1
                    myform1.MSHFlexGrid1.set_TextMatrix(myform1.MSHFlexGrid1.Rows - 1, 0, cTyp)
                    myform1.MSHFlexGrid1.Row = myform1.MSHFlexGrid1.Rows - 1
                    myform1.MSHFlexGrid1.Col = 0
                    myform1.MSHFlexGrid1.CellFontBold = True
                    lStatus = rsStkRep.Fields("status").Value
                End If

                ' Each record becomes one detail row labelled "pname-pno1". A quantity, free
                ' quantity or amount of zero or below is shown blank but is still added to three
                ' levels of totals: company (tqty, tfqty, tamt), party (alqty, ifqty, lamt) and
                ' grand (qty1, qty2, elamt).
                myform1.MSHFlexGrid1.Rows = myform1.MSHFlexGrid1.Rows + 1

                myform1.MSHFlexGrid1.set_TextMatrix(myform1.MSHFlexGrid1.Rows - 1, 0, rsStkRep.Fields("pname").Value & "-" & CStr(rsStkRep.Fields("pno1").Value))
                myform1.MSHFlexGrid1.set_TextMatrix(myform1.MSHFlexGrid1.Rows - 1, 1, IIf(IsDBNull(rsStkRep.Fields("pno").Value), "", rsStkRep.Fields("pno").Value))
                myform1.MSHFlexGrid1.set_TextMatrix(myform1.MSHFlexGrid1.Rows - 1, 2, IIf(rsStkRep.Fields("TotalQty").Value > 0, rsStkRep.Fields("TotalQty").Value, ""))
                tqty = tqty + rsStkRep.Fields("TotalQty").Value
                alqty = alqty + rsStkRep.Fields("TotalQty").Value
                qty1 = qty1 + rsStkRep.Fields("TotalQty").Value
                myform1.MSHFlexGrid1.set_TextMatrix(myform1.MSHFlexGrid1.Rows - 1, 3, IIf(rsStkRep.Fields("totalFree").Value > 0, rsStkRep.Fields("totalFree").Value, ""))
                tfqty = tfqty + rsStkRep.Fields("totalFree").Value
                ifqty = ifqty + rsStkRep.Fields("totalFree").Value
                qty2 = qty2 + rsStkRep.Fields("totalFree").Value
                myform1.MSHFlexGrid1.set_TextMatrix(myform1.MSHFlexGrid1.Rows - 1, 4, IIf(rsStkRep.Fields("totalAmount").Value > 0, Format(rsStkRep.Fields("totalAmount").Value, "#0.00"), ""))
                tamt = tamt + rsStkRep.Fields("totalAmount").Value
                lamt = lamt + rsStkRep.Fields("totalAmount").Value
                elamt = elamt + rsStkRep.Fields("totalAmount").Value
                ' cntrcd counts all detail rows, rescmp the rows in the current company, and rno
                ' the rows in the current party. These counts label the total rows and decide
                ' whether a total is printed at all.
                cntrcd = cntrcd + 1
                rescmp = rescmp + 1
                rno = rno + 1
                ' After moving on, the next record's company and party are peeked. This lets the
                ' current block's totals be written before the next iteration adds the next
                ' block's headings. At EOF both peeked values are empty.
                rsStkRep.MoveNext()
                If rsStkRep.EOF Then
                    lastcomp1 = ""
                Else
                    lastcomp1 = rsStkRep.Fields("companyname").Value
                End If
                If rsStkRep.EOF Then
                    lastparty1 = ""
                Else
                    lastparty1 = rsStkRep.Fields("partyname").Value
                End If

                ' At the end of the data, the last party's total is written only in party mode and
                ' only if that party had more than one row. The last company's total needs more
                ' than one row and, in party mode, at least two parties (recno > 1).
                If rsStkRep.EOF Then
                    If GroupByCompany = True Then
                        If rno > 1 Then
                            myform1.MSHFlexGrid1.Rows = myform1.MSHFlexGrid1.Rows + 1
                            myform1.MSHFlexGrid1.row = myform1.MSHFlexGrid1.Rows - 1
                            myform1.MSHFlexGrid1.col = 0
                            myform1.MSHFlexGrid1.cellfontbold = True
                            myform1.MSHFlexGrid1.set_TextMatrix(myform1.MSHFlexGrid1.Rows - 1, 0, "PARTY TOTAL : " & rno)

                            myform1.MSHFlexGrid1.row = myform1.MSHFlexGrid1.Rows - 1
                            myform1.MSHFlexGrid1.col = 2
                            myform1.MSHFlexGrid1.cellfontbold = True
                            myform1.MSHFlexGrid1.set_TextMatrix(myform1.MSHFlexGrid1.Rows - 1, 2, CStr(alqty))
                            myform1.MSHFlexGrid1.row = myform1.MSHFlexGrid1.Rows - 1
                            myform1.MSHFlexGrid1.col = 3
                            myform1.MSHFlexGrid1.cellfontbold = True
                            myform1.MSHFlexGrid1.set_TextMatrix(myform1.MSHFlexGrid1.Rows - 1, 3, CStr(ifqty))
                            myform1.MSHFlexGrid1.row = myform1.MSHFlexGrid1.Rows - 1
                            myform1.MSHFlexGrid1.col = 4
                            myform1.MSHFlexGrid1.cellfontbold = True
                            myform1.MSHFlexGrid1.set_TextMatrix(myform1.MSHFlexGrid1.Rows - 1, 4, Format(lamt, "#0.00"))
                            myform1.MSHFlexGrid1.Rows = myform1.MSHFlexGrid1.Rows + 1
                            myform1.MSHFlexGrid1.col = 0
                            myform1.MSHFlexGrid1.CellFontItalic = True
                            myform1.MSHFlexGrid1.col = 2
                            myform1.MSHFlexGrid1.CellFontItalic = True
                            myform1.MSHFlexGrid1.col = 3
                            myform1.MSHFlexGrid1.CellFontItalic = True
                            myform1.MSHFlexGrid1.col = 4
                            myform1.MSHFlexGrid1.CellFontItalic = True
                        End If
                    End If
                    If rescmp > 1 Then
                        If recno > 1 Then
                            myform1.MSHFlexGrid1.Rows = myform1.MSHFlexGrid1.Rows + 1
                            myform1.MSHFlexGrid1.row = myform1.MSHFlexGrid1.Rows - 1
                            myform1.MSHFlexGrid1.col = 0
                            myform1.MSHFlexGrid1.cellbackcolor = Color.Yellow
                            myform1.MSHFlexGrid1.set_TextMatrix(myform1.MSHFlexGrid1.Rows - 1, 0, "COMPANY TOTAL : " & rescmp)

                            myform1.MSHFlexGrid1.row = myform1.MSHFlexGrid1.Rows - 1
                            myform1.MSHFlexGrid1.col = 2
                            myform1.MSHFlexGrid1.cellbackcolor = Color.Yellow
                            myform1.MSHFlexGrid1.set_TextMatrix(myform1.MSHFlexGrid1.Rows - 1, 2, CStr(tqty))
                            myform1.MSHFlexGrid1.row = myform1.MSHFlexGrid1.Rows - 1
                            myform1.MSHFlexGrid1.col = 3
                            myform1.MSHFlexGrid1.cellbackcolor = Color.Yellow
                            myform1.MSHFlexGrid1.set_TextMatrix(myform1.MSHFlexGrid1.Rows - 1, 3, CStr(tfqty))

                            myform1.MSHFlexGrid1.row = myform1.MSHFlexGrid1.Rows - 1
                            myform1.MSHFlexGrid1.col = 4
                            myform1.MSHFlexGrid1.cellbackcolor = Color.Yellow
                            myform1.MSHFlexGrid1.set_TextMatrix(myform1.MSHFlexGrid1.Rows - 1, 4, Format(tamt, "#0.00"))
                            myform1.MSHFlexGrid1.Row = myform1.MSHFlexGrid1.Rows - 1
                            myform1.MSHFlexGrid1.col = 0
                            myform1.MSHFlexGrid1.CellFontBold = True


                            myform1.MSHFlexGrid1.col = 2
                            myform1.MSHFlexGrid1.CellFontBold = True


                            myform1.MSHFlexGrid1.col = 3
                            myform1.MSHFlexGrid1.CellFontBold = True

                            myform1.MSHFlexGrid1.col = 4
                            myform1.MSHFlexGrid1.CellFontBold = True


                        End If
                    End If
                Else
                    ' When the next record belongs to another company, party mode first adds a
                    ' blank row. If both the company and the party had more than one row, the
                    ' party total follows on a further row.
                    If lastcomp1 <> lastcomp Then
                        If GroupByCompany = True Then

                            myform1.MSHFlexGrid1.Rows = myform1.MSHFlexGrid1.Rows + 1
                            If rescmp > 1 Then
                                If rno > 1 Then
                                    If GroupByCompany = True Then

                                        myform1.MSHFlexGrid1.Rows = myform1.MSHFlexGrid1.Rows + 1

                                        myform1.MSHFlexGrid1.set_TextMatrix(myform1.MSHFlexGrid1.Rows - 1, 0, "PARTY TOTAL : " & rno)
                                        myform1.MSHFlexGrid1.set_TextMatrix(myform1.MSHFlexGrid1.Rows - 1, 2, CStr(alqty))
                                        myform1.MSHFlexGrid1.set_TextMatrix(myform1.MSHFlexGrid1.Rows - 1, 3, CStr(ifqty))
                                        myform1.MSHFlexGrid1.set_TextMatrix(myform1.MSHFlexGrid1.Rows - 1, 4, Format(lamt, "#0.00"))

                                        myform1.MSHFlexGrid1.Rows = myform1.MSHFlexGrid1.Rows + 1

                                        myform1.MSHFlexGrid1.col = 0
                                        myform1.MSHFlexGrid1.CellFontItalic = True

                                        myform1.MSHFlexGrid1.col = 2
                                        myform1.MSHFlexGrid1.CellFontItalic = True

                                        myform1.MSHFlexGrid1.col = 3
                                        myform1.MSHFlexGrid1.CellFontItalic = True

                                        myform1.MSHFlexGrid1.col = 4
                                        myform1.MSHFlexGrid1.CellFontItalic = True
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' When the company stays the same but the party changes, the party total
                        ' is written if that party had more than one row. For example, a party
                        ' with 3 products gets "PARTY TOTAL : 3" with their summed quantities and
                        ' amount.
                        If lastcomp1 = lastcomp Then
                            If lastparty1 <> lastparty Then
                                If rno > 1 Then
                                    If GroupByCompany = True Then
                                        myform1.MSHFlexGrid1.Rows = myform1.MSHFlexGrid1.Rows + 1

                                        myform1.MSHFlexGrid1.set_TextMatrix(myform1.MSHFlexGrid1.Rows - 1, 0, "PARTY TOTAL : " & rno)
                                        myform1.MSHFlexGrid1.set_TextMatrix(myform1.MSHFlexGrid1.Rows - 1, 2, CStr(alqty))
                                        myform1.MSHFlexGrid1.set_TextMatrix(myform1.MSHFlexGrid1.Rows - 1, 3, CStr(ifqty))
                                        myform1.MSHFlexGrid1.set_TextMatrix(myform1.MSHFlexGrid1.Rows - 1, 4, Format(lamt, "#0.00"))

                                        myform1.MSHFlexGrid1.Row = myform1.MSHFlexGrid1.Rows - 1
                                        myform1.MSHFlexGrid1.col = 0
                                        myform1.MSHFlexGrid1.CellFontItalic = True

                                        myform1.MSHFlexGrid1.col = 2
                                        myform1.MSHFlexGrid1.CellFontItalic = True

                                        myform1.MSHFlexGrid1.col = 3
                                        myform1.MSHFlexGrid1.CellFontItalic = True

                                        myform1.MSHFlexGrid1.col = 4
                                        myform1.MSHFlexGrid1.CellFontItalic = True
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' When a company closes, a row is added whenever the company had more than one
                    ' detail row. The company total is written into that row only when recno > 1;
                    ' otherwise it stays as a blank separator.
                    If rsStkRep.Fields("companyname").Value <> lastcomp Then
                        If rescmp > 1 Then
                            myform1.MSHFlexGrid1.Rows = myform1.MSHFlexGrid1.Rows + 1

                            If recno > 1 Then
                                myform1.MSHFlexGrid1.row = myform1.MSHFlexGrid1.Rows - 1
                                myform1.MSHFlexGrid1.col = 0
                                myform1.MSHFlexGrid1.cellfontbold = True


                                myform1.MSHFlexGrid1.set_TextMatrix(myform1.MSHFlexGrid1.Rows - 1, 0, "COMPANY TOTAL : " & rescmp)

                                myform1.MSHFlexGrid1.row = myform1.MSHFlexGrid1.Rows - 1
                                myform1.MSHFlexGrid1.col = 2
                                myform1.MSHFlexGrid1.cellfontbold = True


                                myform1.MSHFlexGrid1.set_TextMatrix(myform1.MSHFlexGrid1.Rows - 1, 2, CStr(tqty))

                                myform1.MSHFlexGrid1.row = myform1.MSHFlexGrid1.Rows - 1
                                myform1.MSHFlexGrid1.col = 3
                                myform1.MSHFlexGrid1.cellfontbold = True


                                myform1.MSHFlexGrid1.set_TextMatrix(myform1.MSHFlexGrid1.Rows - 1, 3, CStr(tfqty))

                                myform1.MSHFlexGrid1.row = myform1.MSHFlexGrid1.Rows - 1
                                myform1.MSHFlexGrid1.col = 4
                                myform1.MSHFlexGrid1.cellfontbold = True


                                myform1.MSHFlexGrid1.set_TextMatrix(myform1.MSHFlexGrid1.Rows - 1, 4, Format(tamt, "#0.00"))

                                myform1.MSHFlexGrid1.col = 0
                                myform1.MSHFlexGrid1.CellFontItalic = True
                                myform1.MSHFlexGrid1.CellFontBold = True

                                myform1.MSHFlexGrid1.col = 2
                                myform1.MSHFlexGrid1.CellFontItalic = True
                                myform1.MSHFlexGrid1.CellFontBold = True
                                myform1.MSHFlexGrid1.col = 3
                                myform1.MSHFlexGrid1.CellFontItalic = True
                                myform1.MSHFlexGrid1.CellFontBold = True
                                myform1.MSHFlexGrid1.col = 4
                                myform1.MSHFlexGrid1.CellFontItalic = True
                                myform1.MSHFlexGrid1.CellFontBold = True
                            End If
                        End If
                    End If
                End If
            Loop
            If pmsUseFastMode Then myform1.MSHFlexGrid1.Redraw = True
        End If
        ' The grand total appears only when more than one company was listed. Three rows are added
        ' and the middle one (Rows - 2) holds the total, leaving a blank row on each side.
        If ibrno > 1 Then
            myform1.MSHFlexGrid1.Rows = myform1.MSHFlexGrid1.Rows + 3
            myform1.MSHFlexGrid1.set_TextMatrix(myform1.MSHFlexGrid1.Rows - 2, 0, "GRAND TOTAL : " & cntrcd)
            myform1.MSHFlexGrid1.set_TextMatrix(myform1.MSHFlexGrid1.Rows - 2, 2, CStr(qty1))
            myform1.MSHFlexGrid1.set_TextMatrix(myform1.MSHFlexGrid1.Rows - 2, 3, CStr(qty2))
            myform1.MSHFlexGrid1.set_TextMatrix(myform1.MSHFlexGrid1.Rows - 2, 4, Format(elamt, "#0.00"))
            myform1.MSHFlexGrid1.Row = myform1.MSHFlexGrid1.Rows - 2
            myform1.MSHFlexGrid1.col = 0
            myform1.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform1.MSHFlexGrid1.CellFontBold = True


            myform1.MSHFlexGrid1.col = 2
            myform1.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform1.MSHFlexGrid1.col = 3
            myform1.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform1.MSHFlexGrid1.col = 4
            myform1.MSHFlexGrid1.CellBackColor = Color.Yellow
        End If

        ' When any data row exists, row 0 is fixed as the header and the selection moves to row 2,
        ' the first data row.
        If myform1.MSHFlexGrid1.Rows > 2 Then
            myform1.MSHFlexGrid1.FixedRows = 1
            myform1.MSHFlexGrid1.col = 0 : myform1.MSHFlexGrid1.Row = 2
        End If
        If IsNothing(rsStkRep) = False Then
            If rsStkRep.State = 1 Then rsStkRep.Close()
            rsStkRep = Nothing
        End If
        SK_FrmCusparty.Close()
        ' The title and label are set after the grid is filled. The label text, cut to 200
        ' characters, is what WriteUserlog records below.
        myform1.Label3.Font = New System.Drawing.Font(myform1.Label3.Font.Name.ToString, myform1.Label3.Font.Size, FontStyle.Bold)
        myform1.text = "Company Wise Credit Note Register"
        myform1.Label3.text = "Product Company Wise Breakage Expiry" & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        ' The progress window is closed, the run is logged under the current operator, and the
        ' connection is closed.
        pmsCloseProcess(x_process)
        WriteUserlog(myform.text, Mid(myform.Label3.Text, 1, 200), constring, Module1.LoginOperator)
        myform1 = Nothing
        cn.Close()
        rsStkRep = Nothing
        GC.Collect()
    End Sub

End Class
