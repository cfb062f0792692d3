' Builds a rate-exception report in the form's MSHFlexGrid. It selects sale and/or transfer-out
' detail lines dated within the given range whose rate matches none of the batch's four stock
' rates, then lists them grouped by type and invoice number. The method makes one pass over an
' ADODB static recordset sorted by date, type and invoice. Each change of the type-invoice key
' closes the previous group with a bold invoice-total row and opens a new header row. Per-invoice
' and report-wide running totals live in local variables, and a yellow grand-total row follows the
' loop. A progress window opened on the first record can cancel the run, and a user-log entry is
' written at the end.
Imports ADODB

Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' myform is late-bound and must expose Show, Hide, Text, Label3 and MSHFlexGrid1 as used
    ''' below. cdt1 and cdt2 only feed the captions, while p_Dt1 and p_Dt2 are pasted into the SQL,
    ''' so both pairs should describe the same range. P_R1 selects the data source, and LetterFormat
    ''' 0 shows the form while any other value hides it.
    ''' </summary>
    Sub SK_disttoutreportratecompare(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_R1 As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' From here on, a statement that raises an error is skipped and execution continues with
        ' the next one, so a failing call does not stop the report.
        On Error Resume Next
        Dim pmsErrLog As New clsPmsErrorLog
        Dim cnn As New ADODB.Connection
        ' This connection serves the report query only; the party-name lookup further down is
        ' given Module1.AdoConnectionString instead of constring.
        cnn.Open(constring)
        Dim rstr As New ADODB.Recordset
        Dim ProcessTitle As String, TitleBarInformation As String, jj As Integer, iCount As Long, ProcessNumber As Integer, TotalCount As Integer
        Dim qsql As String, psql As String, tsql As String, TotalRow As Integer, SRNo As Integer, JRow As Integer
        Dim Invno As String, [cType] As String
        Dim v_qty As Double, v_free As Double, v_Amt As Double, v_Repl As Double
        Dim v_Amt2 As Double, v_Repl2 As Double
        Dim TQ1 As Double, TQ2 As Double
        Dim vt_qty As Double, vt_Rqty As Double, vt_Amt As Double
        Dim v_Diff As Double, vt_Diff As Double, InvNoType As String, vPreInvNoType As String
        If LetterFormat = 0 Then
            myform.Show
        Else
            myform.Hide
        End If
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "||RATE LIST ANALYSIS||"
        ' The same dd/MM/yy caption is passed to the user log at the end, cut to its first 200
        ' characters.
        myform.Label3.Text = "SALE ON DIFF RATE FROM : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        With myform
            ' Only "Distribution", "TransferOut" and "Both" build a query; any other P_R1 leaves
            ' qsql empty.
            Select Case P_R1
                Case "Distribution"
                    ' Detail lines are joined to Stock on both Pno1 and Batchno and kept only when
                    ' their rate differs from all four of Mrp, SaleRate, TradeRate and Instrate.
                    ' DiffAMT is measured against SaleRate alone: rate 12, sale rate 10 and
                    ' quantity 5 give (12-10)*5 = 10, and a rate below the sale rate gives a
                    ' negative value. The ORDER BY must keep all lines of one Type and Invno
                    ' together, because the loop finds invoice groups only by comparing each row
                    ' with the one before it.
                    qsql = "Select Product.Pname As Product , Saledetail.quantity As Qty , Saledetail.freequantity As Free,Saledetail.repqty As Repl , Saledetail.rate As Rate , Sale.Invno As Invno ,Sale.Type As Type, Sale.Invdate As Invdate, Sale.Pcode As Pcode , Stock.Mrp As Mrp , Stock.SaleRate As Salerate , Stock.TradeRate As Traderate , Stock.Instrate As Instrate,((Saledetail.rate-Stock.SaleRate) * Saledetail.quantity) as DiffAMT " & _
                                   " From Product ,Saledetail,Sale,Stock" & _
                                   " Where Sale.Invno = Saledetail.Invno And" & _
                                   " Saledetail.Pno1 = Product.pno1 And" & _
                                   " Saledetail.Pno1 = Stock.Pno1 And" & _
                                   " Saledetail.Batchno = Stock.Batchno And" & _
                                   " Saledetail.Rate <> Stock.Mrp And" & _
                                   " Saledetail.Rate <> Stock.SaleRate And" & _
                                   " Saledetail.Rate <> Stock.TradeRate And" & _
                                   " Saledetail.Rate <> Stock.Instrate And" & _
                                   " Sale.Invdate between #" & p_Dt1 & "#" & " And #" & p_Dt2 & "#" & _
                                   " Order By Sale.Invdate,Sale.Type ,Sale.Invno"
                Case "TransferOut"
                    ' The column list and aliases must match the Distribution query, because the
                    ' loop reads every field by its alias.
                    qsql = "Select Product.Pname As Product , Transferoutdetail.quantity As Qty , Transferoutdetail.freequantity As Free,Transferoutdetail.repqty As Repl , Transferoutdetail.rate As Rate , Transferout.Invno As Invno ,Transferout.Type As Type, Transferout.Invdate As Invdate, Transferout.Pcode As Pcode ,Stock.Mrp As Mrp, Stock.SaleRate As Salerate, Stock.TradeRate As Traderate, Stock.Instrate As Instrate,((Transferoutdetail.rate-Stock.SaleRate) * Transferoutdetail.quantity) as DiffAMT" & _
                                   " From Product ,Transferoutdetail,Transferout,Stock" & _
                                   " Where Transferout.Invno = Transferoutdetail.Invno And" & _
                                   " Transferoutdetail.Pno1 = Product.pno1 And" & _
                                   " Transferoutdetail.Pno1 = Stock.Pno1 And" & _
                                   " Transferoutdetail.Batchno = Stock.Batchno And" & _
                                   " Transferoutdetail.Rate <> Stock.Mrp And" & _
                                   " Transferoutdetail.Rate <> Stock.SaleRate And" & _
                                   " Transferoutdetail.Rate <> Stock.TradeRate And" & _
                                   " Transferoutdetail.Rate <> Stock.Instrate And" & _
                                   " Transferout.Invdate between #" & p_Dt1 & "#" & " And #" & p_Dt2 & "#" & _
                                   " Order By transferout.Invdate,Transferout.Type,transferout.Invno"
                Case "Both"
                    ' This is the Distribution query without its ORDER BY, so a change to the
                    ' filter there should be mirrored here and in psql.
                    tsql = "Select Product.Pname As Product , Saledetail.quantity As Qty , Saledetail.freequantity As Free,Saledetail.repqty As Repl , Saledetail.rate As Rate , Sale.Invno As Invno ,Sale.Type As Type, Sale.Invdate As Invdate, Sale.Pcode As Pcode , Stock.Mrp As Mrp , Stock.SaleRate As Salerate , Stock.TradeRate As Traderate , Stock.Instrate As Instrate,((Saledetail.rate-Stock.SaleRate) * Saledetail.quantity) as DiffAMT" & _
                           " From Product ,Saledetail,Sale,Stock" & _
                           " Where Sale.Invno = Saledetail.Invno And" & _
                           " Saledetail.Pno1 = Product.pno1 And" & _
                           " Saledetail.Pno1 = Stock.Pno1 And" & _
                           " Saledetail.Batchno = Stock.Batchno And" & _
                           " Saledetail.Rate <> Stock.Mrp And" & _
                           " Saledetail.Rate <> Stock.SaleRate And" & _
                           " Saledetail.Rate <> Stock.TradeRate And" & _
                           " Saledetail.Rate <> Stock.Instrate And" & _
                           " Sale.Invdate between #" & p_Dt1 & "#" & " And #" & p_Dt2 & "#"
                    psql = "Select Product.Pname As Product , Transferoutdetail.quantity As Qty , Transferoutdetail.freequantity As Free,Transferoutdetail.repqty As Repl , Transferoutdetail.rate As Rate , Transferout.Invno As Invno ,Transferout.Type As Type, Transferout.Invdate As Invdate, Transferout.Pcode As Pcode ,Stock.Mrp As Mrp , Stock.SaleRate As Salerate , Stock.TradeRate As Traderate , Stock.Instrate As Instrate,((Transferoutdetail.rate-Stock.SaleRate) * Transferoutdetail.quantity) as DiffAMT" & _
                            " From Product ,Transferoutdetail,Transferout,Stock" & _
                            " Where Transferout.Invno = Transferoutdetail.Invno And" & _
                            " Transferoutdetail.Pno1 = Product.pno1 And" & _
                            " Transferoutdetail.Pno1 = Stock.Pno1 And" & _
                            " Transferoutdetail.Batchno = Stock.Batchno And" & _
                            " Transferoutdetail.Rate <> Stock.Mrp And" & _
                            " Transferoutdetail.Rate <> Stock.SaleRate And" & _
                            " Transferoutdetail.Rate <> Stock.TradeRate And" & _
                            " Transferoutdetail.Rate <> Stock.Instrate And" & _
                            " Transferout.Invdate between #" & p_Dt1 & "#" & " And #" & p_Dt2 & "#"
                    ' UNION ALL keeps every row, so two identical detail lines both count. The
                    ' final ORDER BY applies to the whole union and must use the column aliases.
                    ' Both SELECTs must keep the same column order.
                    qsql = tsql & " Union All " & psql & " Order By Invdate,Type ,Invno"
            End Select

            ' Setting Rows to 1 keeps only the header row, so a rerun starts from an empty grid.
            ' Cols 12 covers the indices 0 to 11 filled below.
            .MSHFlexGrid1.Rows = 1
            .MSHFlexGrid1.set_Cols(12)
            .MSHFlexGrid1.set_ColWidth(0, 1400)    'inv no
            .MSHFlexGrid1.set_ColWidth(1, 1100)    'inv date
            .MSHFlexGrid1.set_ColWidth(2, 3000)    'party

            .MSHFlexGrid1.set_ColWidth(3, 2500)    'product
            .MSHFlexGrid1.set_ColWidth(4, 1600)    'qty+free+repl
            .MSHFlexGrid1.set_ColWidth(5, 1200)    'rate
            .MSHFlexGrid1.set_ColWidth(6, 1500)    'amt
            .MSHFlexGrid1.set_ColWidth(7, 1200)    'mrp
            .MSHFlexGrid1.set_ColWidth(8, 1400)   'sale rate
            .MSHFlexGrid1.set_ColWidth(9, 1400)   'trade rate
            .MSHFlexGrid1.set_ColWidth(10, 1400)   'inst rate
            .MSHFlexGrid1.set_ColWidth(11, 1400)   'diff amt

            .MSHFlexGrid1.set_TextMatrix(0, 0, "INV NO")
            .MSHFlexGrid1.set_TextMatrix(0, 1, "INV DATE")
            .MSHFlexGrid1.set_TextMatrix(0, 2, "PARTY")

            .MSHFlexGrid1.set_TextMatrix(0, 3, "PRODUCT NAME")
            .MSHFlexGrid1.set_TextMatrix(0, 4, "QTY+FREE+RPL")
            .MSHFlexGrid1.set_TextMatrix(0, 5, "RATE")
            .MSHFlexGrid1.set_TextMatrix(0, 6, "AMT")

            .MSHFlexGrid1.set_TextMatrix(0, 7, "MRP")
            .MSHFlexGrid1.set_TextMatrix(0, 8, "SALE RATE")
            .MSHFlexGrid1.set_TextMatrix(0, 9, "TRADE RATE")
            .MSHFlexGrid1.set_TextMatrix(0, 10, "INST RATE")
            .MSHFlexGrid1.set_TextMatrix(0, 11, "DIFF AMT")

            ' Alignment 1 is left-centre, used for the text columns 0 to 3. Alignment 7 is
            ' right-centre, used for the numeric columns 4 to 11. Each alignment is set for both
            ' data cells and fixed header cells.
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)

            .MSHFlexGrid1.set_ColAlignment(2, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 1)

            .MSHFlexGrid1.set_ColAlignment(3, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 1)
            .MSHFlexGrid1.set_ColAlignment(4, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
            .MSHFlexGrid1.set_ColAlignment(5, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(5, 7)

            .MSHFlexGrid1.set_ColAlignment(6, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(6, 7)
            .MSHFlexGrid1.set_ColAlignment(7, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(7, 7)
            .MSHFlexGrid1.set_ColAlignment(8, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(8, 7)
            .MSHFlexGrid1.set_ColAlignment(9, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(9, 7)
            .MSHFlexGrid1.set_ColAlignment(10, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(10, 7)
            .MSHFlexGrid1.set_ColAlignment(11, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(11, 7)

                rstr = Nothing
                rstr = New Recordset
                ' Cursor type 3 is a static cursor, which supplies the RecordCount and
                ' AbsolutePosition values read next.
                rstr.Open(qsql, cnn, 3, LockTypeEnum.adLockUnspecified)
                TotalCount = rstr.RecordCount
                While Not rstr.EOF
                    ProcessNumber = rstr.AbsolutePosition
                    iCount = ProcessNumber
                    TitleBarInformation = "Sale On Diff Rate From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    ' AbsolutePosition starts at 1, so the progress window is created on the first
                    ' record. Its handle jj is then polled on every later record.
                    If Val(iCount) = 1 Then
                        jj = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", TitleBarInformation)
                    Else
                        ' A true status is treated as a cancel: the progress window, recordset and
                        ' connection are closed and the method returns with whatever rows the grid
                        ' already holds.
                        If SK_ModGlobal.pmsProcessStatus(jj, "") Then
                            SK_ModGlobal.pmsCloseProcess(jj)
                            rstr.Close()
                            cnn.Close()
                            Exit Sub
                        End If
                    End If
                    ProcessTitle = "Gathering Information....."
                    ' Every record first appends one row. When the record starts a new invoice
                    ' after a multi-line one, this row receives the previous invoice's total, and
                    ' another row is appended for the new invoice.
                    JRow = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = JRow + 1
                    ' An empty Invno or Type keeps the value from the earlier record, so such a
                    ' line stays in the current group key instead of blanking it.
                    If rstr.Fields("Invno").Value.ToString <> "" Then
                        Invno = rstr.Fields("Invno").Value
                    End If
                    If rstr.Fields("Type").Value.ToString <> "" Then
                        [cType] = rstr.Fields("Type").Value
                    End If
                    InvNoType = ([cType] & "-" & Invno)
                    ' The key compare ignores case. Type S with Invno 101 gives "S-101". The first
                    ' record always opens a group, because the key always contains "-" and so
                    ' never equals the empty starting vPreInvNoType.
                    If UCase(InvNoType) <> UCase(vPreInvNoType) Then
                        ' SRNo counts the lines of the invoice just finished, so an invoice with a
                        ' single line gets no total row; that line already shows its own figures.
                        If SRNo > 1 Then
                            'invoice total
                            .MSHFlexGrid1.Row = JRow
                            .MSHFlexGrid1.Col = 3
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(JRow, 3, "INV TOTAL")
                            If Val(v_Repl2) > 0 Then
                                .MSHFlexGrid1.set_TextMatrix(JRow, 4, Val(vt_qty) & "+" & Val(TQ2) & "+" & Val(v_Repl2))
                            Else
                                If Val(TQ2) > 0 Then
                                    .MSHFlexGrid1.set_TextMatrix(JRow, 4, Val(vt_qty) & "+" & Val(TQ2))
                                Else
                                    .MSHFlexGrid1.Row = JRow
                                    .MSHFlexGrid1.Col = 4
                                    .MSHFlexGrid1.cellfontbold = True
                                    .MSHFlexGrid1.set_TextMatrix(JRow, 4, Val(vt_qty))
                                End If
                            End If
                            .MSHFlexGrid1.Row = JRow
                            .MSHFlexGrid1.Col = 6
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(JRow, 6, Format(Val(v_Amt), "########0.00"))
                            'difference amount
                            .MSHFlexGrid1.Row = JRow
                            .MSHFlexGrid1.Col = 11
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(JRow, 11, Format(Val(v_Diff), "########0.00"))

                            JRow = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = JRow + 1
                        End If
                        ' Only the per-invoice accumulators are reset here. TQ1, v_Amt2, vt_Rqty,
                        ' vt_Amt and vt_Diff run over the whole report for the grand total.
                        SRNo = 0
                        vt_qty = 0
                        TQ2 = 0
                        v_Repl2 = 0
                        v_Amt = 0
                        v_Diff = 0
                        ' The invoice's first line shares this row with the number, date and
                        ' party, because the detail columns below are written into the same JRow.
                        .MSHFlexGrid1.set_TextMatrix(JRow, 0, InvNoType)
                        .MSHFlexGrid1.set_TextMatrix(JRow, 1, Format(rstr.Fields("Invdate").Value, "dd/MM/yy"))
                        ' The party column shows whatever SK_IntCodeString returns for this row's
                        ' Pcode.
                        .MSHFlexGrid1.set_TextMatrix(JRow, 2, SK_IntCodeString("Pname", "Pcode", rstr.Fields("Pcode").Value, "Party", Module1.AdoConnectionString))
                        ' TotalRow counts invoice groups, not grid rows, and decides whether a
                        ' grand total is drawn.
                        TotalRow = Val(TotalRow) + 1
                    End If

                    If rstr.Fields("Invno").Value.ToString <> "" Then
                        Invno = rstr.Fields("Invno").Value
                    End If
                    If rstr.Fields("Type").Value.ToString <> "" Then
                        [cType] = rstr.Fields("Type").Value
                    End If
                    ' The current key is stored so that the next record can be compared against
                    ' it.
                    vPreInvNoType = ([cType] & "-" & Invno)
                    .MSHFlexGrid1.set_TextMatrix(JRow, 3, rstr.Fields("Product").Value)
                    If rstr.Fields("Qty").Value.ToString <> "" Then
                        v_qty = rstr.Fields("Qty").Value
                    Else
                        v_qty = 0
                    End If
                    ' vt_qty is the invoice quantity reset at each new group, while TQ1 keeps
                    ' adding across the whole report.
                    vt_qty = Val(vt_qty) + Val(v_qty)
                    TQ1 = Val(TQ1) + Val(v_qty)
                    If rstr.Fields("Free").Value.ToString <> "" Then
                        v_free = rstr.Fields("Free").Value
                    Else
                        v_free = 0
                    End If
                    TQ2 = Val(TQ2) + Val(v_free)
                    ' v_Amt2 adds the free quantity, not an amount. It is the report-wide free
                    ' total shown in the grand-total row.
                    v_Amt2 = Val(v_Amt2) + Val(v_free)
                    If rstr.Fields("Repl").Value.ToString <> "" Then
                        v_Repl = rstr.Fields("Repl").Value
                    Else
                        v_Repl = 0
                    End If
                    v_Repl2 = Val(v_Repl2) + Val(v_Repl)
                    vt_Rqty = Val(vt_Rqty) + Val(v_Repl)
                    ' Replacements force the three-part "qty+free+repl" form even when free is 0,
                    ' e.g. "10+0+3". Free alone gives "10+2", and a plain line shows only its
                    ' quantity.
                    If Val(v_Repl) > 0 Then
                        .MSHFlexGrid1.set_TextMatrix(JRow, 4, Val(v_qty) & "+" & Val(v_free) & "+" & Val(v_Repl))
                    Else
                        If Val(v_free) > 0 Then
                            .MSHFlexGrid1.set_TextMatrix(JRow, 4, Val(v_qty) & "+" & Val(v_free))
                        Else
                            .MSHFlexGrid1.set_TextMatrix(JRow, 4, Val(v_qty))
                        End If
                    End If

                    .MSHFlexGrid1.set_TextMatrix(JRow, 5, Format(rstr.Fields("Rate").Value, "########0.00"))
                    ' The amount is computed from the rate text already rounded to two places, not
                    ' from the raw field. Rate 12.345 shows as "12.35", and quantity 4 gives 49.4,
                    ' stored as "49.40".
                    .MSHFlexGrid1.set_TextMatrix(JRow, 6, Val(.MSHFlexGrid1.get_TextMatrix(JRow, 5)) * Val(v_qty))
                    .MSHFlexGrid1.set_TextMatrix(JRow, 6, Format(Val(.MSHFlexGrid1.get_TextMatrix(JRow, 6)), "########0.00"))
                    ' Both totals add the rounded cell value, so the invoice and grand totals
                    ' equal the sum of the displayed amounts.
                    v_Amt = Val(v_Amt) + Val(.MSHFlexGrid1.get_TextMatrix(JRow, 6))
                    vt_Amt = Val(vt_Amt) + Val(.MSHFlexGrid1.get_TextMatrix(JRow, 6))

                    .MSHFlexGrid1.set_TextMatrix(JRow, 7, Format(rstr.Fields("mrp").Value, "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(JRow, 8, Format(rstr.Fields("Salerate").Value, "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(JRow, 9, Format(rstr.Fields("Traderate").Value, "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(JRow, 10, Format(rstr.Fields("Instrate").Value, "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(JRow, 11, Format(rstr.Fields("DiffAMT").Value, "########0.00"))

                    ' Each DiffAMT is rounded to two places by Format before being added. The
                    ' formatted string is converted back to a number by the implicit conversion in
                    ' the addition.
                    vt_Diff = Val(vt_Diff) + Format(rstr.Fields("DiffAMT").Value, "########0.00")
                    v_Diff = Val(v_Diff) + Format(rstr.Fields("DiffAMT").Value, "########0.00")

                    ' SRNo is incremented after the line is written, so it holds the line count of
                    ' the current group when the next key change is tested.
                    SRNo = Val(SRNo) + 1
                    rstr.MoveNext()
                End While

                'last invoice total
                If SRNo > 1 Then
                    JRow = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = JRow + 1
                    .MSHFlexGrid1.Row = JRow
                    .MSHFlexGrid1.Col = 3
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(JRow, 3, "INV TOTAL : ")
                    'qty+free+repl
                    If Val(v_Repl2) > 0 Then
                        .MSHFlexGrid1.Row = JRow
                        .MSHFlexGrid1.Col = 4
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(JRow, 4, Val(vt_qty) & "+" & Val(TQ2) & "+" & Val(v_Repl2))
                    Else
                        If Val(TQ2) > 0 Then
                            .MSHFlexGrid1.set_TextMatrix(JRow, 4, Val(vt_qty) & "+" & Val(TQ2))
                        Else
                            .MSHFlexGrid1.set_TextMatrix(JRow, 4, Val(vt_qty))
                        End If
                    End If
                    'total amt
                    .MSHFlexGrid1.Row = JRow
                    .MSHFlexGrid1.Col = 6
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(JRow, 6, Format(Val(v_Amt), "########0.00"))

                    .MSHFlexGrid1.Row = JRow
                    .MSHFlexGrid1.Col = 11
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(JRow, 11, Format(Val(v_Diff), "########0.00"))
                End If

                'grand total
                If TotalRow > 1 Then
                    ' Two rows are appended: the first stays blank as a spacer and the second
                    ' holds the grand total.
                    JRow = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = JRow + 1
                    JRow = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = JRow + 1
                    .MSHFlexGrid1.Row = JRow
                    .MSHFlexGrid1.Col = 3
                    .MSHFlexGrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(JRow, 3, "GRAND TOTAL : ")
                    ' This follows the same display rule as the invoice totals, using the
                    ' report-wide quantity, free and replacement sums.
                    If Val(vt_Rqty) > 0 Then
                        .MSHFlexGrid1.set_TextMatrix(JRow, 4, Val(TQ1) & "+" & Val(v_Amt2) & "+" & Val(vt_Rqty))
                    Else
                        If Val(v_Amt2) > 0 Then
                            .MSHFlexGrid1.set_TextMatrix(JRow, 4, Val(TQ1) & "+" & Val(v_Amt2))
                        Else
                            .MSHFlexGrid1.Row = JRow
                            .MSHFlexGrid1.Col = 4
                            .MSHFlexGrid1.cellbackcolor = Color.Yellow
                            .MSHFlexGrid1.set_TextMatrix(JRow, 4, Val(TQ1))
                        End If
                    End If
                    .MSHFlexGrid1.Row = JRow
                    .MSHFlexGrid1.Col = 6
                    .MSHFlexGrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(JRow, 6, Format(Val(vt_Amt), "########0.00"))

                    .MSHFlexGrid1.Row = JRow
                    .MSHFlexGrid1.Col = 11
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(JRow, 11, Format(Val(vt_Diff), "########0.00"))
                End If

                If Not IsNothing(rstr) Then
                    ' State 1 means the recordset is open, so only an open recordset is closed
                    ' before the reference is dropped.
                    If rstr.State = 1 Then rstr.Close()
                    rstr = Nothing
                End If
                cnn.Close()

            ' A trailing blank row is appended. FixedRows 1 keeps the header row fixed while the
            ' data rows scroll.
            JRow = .MSHFlexGrid1.Rows
            .MSHFlexGrid1.Rows = JRow + 1
            If .MSHFlexGrid1.Rows > 1 Then
                .MSHFlexGrid1.FixedRows = 1
            Else
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                .MSHFlexGrid1.FixedRows = 1
            End If
            ' The log entry records the window title and the date-range caption, cut to its first
            ' 200 characters, under the given operator.
            Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        End With
        ' jj is still 0 here when the recordset returned no rows, since the progress window is
        ' only created on the first record.
        Call SK_ModGlobal.pmsCloseProcess(jj)
        cnn.Close()
        rstr = Nothing
        GC.Collect()
    End Sub
End Class
