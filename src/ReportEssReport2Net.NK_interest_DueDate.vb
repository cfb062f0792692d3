Imports VB = Microsoft.VisualBasic
Imports System.Drawing
Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Fills the form's grid with a party-wise due-date interest report for sale invoices,
    ''' transfer-out invoices or both, chosen by qtype, limited to the party codes in P_TPROD1 and
    ''' to due dates between p_Dt1 and p_Dt2. Rows arrive sorted by party name, so one pass draws a
    ''' yellow party heading, one row per invoice, a subtotal row whenever the name changes and a
    ''' grand total after the last record. For each invoice a second query sums credited adjustments
    ''' made before the due date, and the reduced amount goes to nk_ReturnInterenst, whose
    ''' "::"-separated result fills the interest and due columns. Progress runs through
    ''' pmsSetProcess and pmsProcessStatus, and the run is logged with WriteUserlog at the end.
    ''' </summary>
    Public Sub NK_interest_DueDate(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Integer, ByVal P_TPROD1 As Object, ByVal INTEREST_TYPE As Object, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' From here on a failing statement is skipped and the next one runs, so a failed query or
        ' field read leaves the affected variables at their previous values instead of stopping
        ' the report.
        On Error Resume Next
        Dim g As New clsPmsErrorLog
        Dim m As New ADODB.Connection
        m.Open(constring)
        Dim msg As String
        Dim wmsg As String
        Dim i As Integer
        Dim V As Integer
        Dim P As Integer
        Dim W As Integer
        Dim S As Integer
        Dim b1 As Integer
        Dim l As Long
        Dim o As String
        Dim TRNSF As String
        Dim n As String
        Dim dtTo As String
        Dim dtFrom As String
        Dim intRes As String
        Dim SSNO As String
        Dim sq As String
        Dim MRS As New ADODB.Recordset
        Dim MRS1 As New ADODB.Recordset
        Dim amt As Double, bal1 As Double, amt2 As Double, amt1 As Double, bal As Double, tot As Double
        Dim totDue As Double, DAYS As Double, r As Double, gInst As Double, Q As Double, c As Double
        Dim totInst As Double, instAmt As Double, RECAMT As Double, U As Double
        Dim ADJAMT As Double
        Dim s1 As Long
        ' LetterFormat 0 shows the form; any other value keeps it hidden while the grid is still
        ' filled in the same way.
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        With myform
            ' Keeps the caption's current font face and size and only makes it bold.
            .Label3.Font = New Font(.Label3.Font.name.ToString, CSng(.Label3.Font.size), FontStyle.Bold)
            .Text = "|| OutStanding Interest Calculation (Account Special) ||"
            If cdt1 = h_cdt1 Then
                .Label3.Text = "Party Wise Due Date Interest From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy") & "   AS ON : " & VB.Format(Date.Today, "dd/MM/yy")
            Else
                .Label3.Text = "Party Wise Due Date Interest From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy") & "   AS ON : " & VB.Format(Date.Today, "dd/MM/yy")
            End If
            ' Row 0 holds the headings, row 1 stays empty and data starts at row 2; every later
            ' write fills row W and then adds one grid row, so an empty row is always ready for
            ' the next write.
            .MSHFlexGrid1.Rows = 3
            .MSHFlexGrid1.set_Cols(9)
            .MSHFlexGrid1.fixedRows = 1
            P = 0
            ' Columns 0 to 8 are laid out in order with P as the cursor; alignment 1 is
            ' left-centred for the text columns and 7 is right-centred for the money columns.
            .MSHFlexGrid1.set_TextMatrix(0, P, "INVNO")
            .MSHFlexGrid1.set_ColWidth(P, 1000) : .MSHFlexGrid1.set_ColAlignment(P, 1) : .MSHFlexGrid1.set_ColAlignmentFixed(P, 1)
            P = P + 1
            .MSHFlexGrid1.set_TextMatrix(0, P, "INV DATE")
            .MSHFlexGrid1.set_ColWidth(P, 1100) : .MSHFlexGrid1.set_ColAlignment(P, 1) : .MSHFlexGrid1.set_ColAlignmentFixed(P, 1)
            P = P + 1
            .MSHFlexGrid1.set_TextMatrix(0, P, "DUE DATE / PARTY")
            .MSHFlexGrid1.set_ColWidth(P, 3000) : .MSHFlexGrid1.set_ColAlignment(P, 1) : .MSHFlexGrid1.set_ColAlignmentFixed(P, 1)
            P = P + 1
            .MSHFlexGrid1.set_TextMatrix(0, P, "AMT")
            .MSHFlexGrid1.set_ColWidth(P, 1500) : .MSHFlexGrid1.set_ColAlignment(P, 7) : .MSHFlexGrid1.set_ColAlignmentfixed(P, 7)
            P = P + 1
            .MSHFlexGrid1.set_TextMatrix(0, P, "PAID")
            .MSHFlexGrid1.set_ColWidth(P, 1500) : .MSHFlexGrid1.set_ColAlignment(P, 7) : .MSHFlexGrid1.set_ColAlignmentfixed(P, 7)
            P = P + 1
            .MSHFlexGrid1.set_TextMatrix(0, P, "BALANCE")
            .MSHFlexGrid1.set_ColWidth(P, 1600) : .MSHFlexGrid1.set_ColAlignment(P, 7) : .MSHFlexGrid1.set_ColAlignmentfixed(P, 7)
            P = P + 1
            .MSHFlexGrid1.set_TextMatrix(0, P, "INST RATE")
            .MSHFlexGrid1.set_ColWidth(P, 1500) : .MSHFlexGrid1.set_ColAlignment(P, 7) : .MSHFlexGrid1.set_ColAlignmentfixed(P, 7)
            P = P + 1
            .MSHFlexGrid1.set_TextMatrix(0, P, "INST AMT")
            .MSHFlexGrid1.set_ColWidth(P, 1500) : .MSHFlexGrid1.set_ColAlignment(P, 7) : .MSHFlexGrid1.set_ColAlignmentfixed(P, 7)
            P = P + 1
            .MSHFlexGrid1.set_TextMatrix(0, P, "TOTAL DUE AMT")
            .MSHFlexGrid1.set_ColWidth(P, 2000) : .MSHFlexGrid1.set_ColAlignment(P, 7) : .MSHFlexGrid1.set_ColAlignmentfixed(P, 7)
            P = P + 1
            ' P goes back to column 0 for the invoice rows and W points at the first data row.
            P = 0
            W = 2
            If qtype = 1 Then
                ' P_TPROD1 is spliced into IN(...) unchanged, so it must already be a list the SQL
                ' engine accepts; p_Dt1 and p_Dt2 sit between # marks as date literals, in the
                ' month-first form the caller builds. Invoices of type 1 and those whose gross is
                ' not above paid are left out.
                o = "SELECT sale.invno AS INVNO,sale.invdate AS INVDATE,SALE.duedate AS DUEDATE,sale.gross AS GROSS,sale.paid AS PAID,party.pname,party.address1,party.city,party.interestrate AS INTRATE FROM (salE LEFT JOIN party ON party.pcode=sale.pcode) WHERE  PARTY.PCODE IN(" & P_TPROD1 & ")" & " AND SALE.DUEDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# and sale.invoicetype<>1  AND sale.gross > sale.paid  ORDER BY PARTY.PNAME,SALE.INVDATE,sale.invno"
            ElseIf qtype = 2 Then
                ' Same selection, filters and order, taken from the transfer-out table.
                o = "SELECT TRANSFEROUT.invno AS INVNO,TRANSFEROUT.invdate AS INVDATE,TRANSFEROUT.duedate AS DUEDATE,TRANSFEROUT.gross AS GROSS,TRANSFEROUT.paid AS PAID,party.pname,party.address1,party.city,party.interestrate AS INTRATE FROM (TRANSFEROUT LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode) WHERE  PARTY.PCODE IN(" & P_TPROD1 & ")" & "AND TRANSFEROUT.DUEDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# and transferout.invoicetype<>1 AND transferout.gross > transferout.paid   ORDER BY PARTY.PNAME,TRANSFEROUT.INVDATE,TRANSFEROUT.invno"
            ElseIf qtype = 3 Then
                ' Both tables are combined with UNION, which drops rows that match in every
                ' column; the ORDER BY uses the output names because it sorts the combined result.
                o = "SELECT sale.invno AS INVNO,sale.invdate AS INVDATE,SALE.duedate AS DUEDATE,sale.gross AS GROSS,sale.paid AS PAID,party.pname,party.address1,party.city,party.interestrate AS INTRATE FROM (salE LEFT JOIN party ON party.pcode=sale.pcode) WHERE  PARTY.PCODE IN(" & P_TPROD1 & ")" & " AND SALE.DUEDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# and sale.invoicetype<>1 AND sale.gross > sale.paid  "
                o = o & " UNION SELECT TRANSFEROUT.invno AS INVNO,TRANSFEROUT.invdate AS INVDATE,TRANSFEROUT.duedate AS DUEDATE,TRANSFEROUT.gross AS GROSS,TRANSFEROUT.paid AS PAID,party.pname,party.address1,party.city,party.interestrate AS INTRATE FROM (TRANSFEROUT LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode) WHERE  PARTY.PCODE IN(" & P_TPROD1 & ")" & "AND TRANSFEROUT.DUEDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# and transferout.invoicetype<>1 AND transferout.gross > transferout.paid   ORDER BY PNAME,INVDATE,invno"
            End If
            MRS = Nothing
            MRS = New ADODB.Recordset
            ' A static cursor is opened so that RecordCount and AbsolutePosition give real values;
            ' a forward-only cursor would not report the row count.
            MRS.Open(o, m, ADODB.CursorTypeEnum.adOpenStatic)
            If MRS.RecordCount > 0 Then
                MRS.MoveFirst()
                n = "Interest On Due Date From : " & VB.Format$(cdt1, "dd/MM/yy") & " To " & VB.Format$(cdt2, "dd/MM/yy")
                Do While Not MRS.EOF
                    ' AbsolutePosition is 1 for the first record, which opens the progress window.
                    ' For every later record pmsProcessStatus is checked first. A True result
                    ' closes the recordset, connection and progress window and leaves the grid as
                    ' drawn so far, with no totals and no user log entry.
                    b1 = MRS.AbsolutePosition
                    l = b1
                    msg = "Outstanding Interest Calculation From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")
                    If Val(l) = 1 Then
                        i = pmsSetProcess("Please Wait !!! Preparing Report.....", msg)
                    Else
                        If pmsProcessStatus(i, "") Then
                            MRS.Close()
                            m.Close()
                            pmsCloseProcess(i)
                            Exit Sub
                        End If
                    End If
                    wmsg = "Gathering Information....."
                    TRNSF = MRS.Fields("PNAME").Value

                    ' Names are compared without regard to case, and grouping is by name rather
                    ' than code, so parties sharing a name fall into one block. SSNO starts empty,
                    ' so the first record always enters here, and with S still 0 it only adds
                    ' zeros to the grand totals.
                    If UCase(TRNSF) <> UCase(SSNO) Then
                        ' S counts the invoices written for the current party, so a party whose
                        ' rows were all skipped for a zero rate gets no subtotal.
                        If S > 0 Then
                            .MSHFlexGrid1.row = W
                            .MSHFlexGrid1.col = 2
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(W, 2, "TOTAL : " & Val(S))
                            .MSHFlexGrid1.row = W
                            .MSHFlexGrid1.col = 3
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(W, 3, VB.Format(RECAMT, "#######0.00"))
                            .MSHFlexGrid1.row = W
                            .MSHFlexGrid1.col = 4
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(W, 4, VB.Format(amt2, "#######0.00"))
                            .MSHFlexGrid1.row = W
                            .MSHFlexGrid1.col = 5
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(W, 5, VB.Format(tot, "#######0.00"))
                            .MSHFlexGrid1.row = W
                            .MSHFlexGrid1.col = 7
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(W, 7, VB.Format(totInst, "#######0.00"))
                            .MSHFlexGrid1.row = W
                            .MSHFlexGrid1.col = 8
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(W, 8, VB.Format(totDue, "#######0.00"))
                            ' Two rows are added here, leaving one empty row between this subtotal
                            ' and the next party's heading.
                            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 2
                            W = W + 2
                        End If
                        ' The finished party rolls into the grand totals: V for the count, c for
                        ' gross, Q for paid, r for balance, gInst for interest and U for total
                        ' due. The party totals then restart at zero.
                        V = V + S
                        c = c + RECAMT
                        Q = Q + amt2
                        r = r + tot
                        gInst = gInst + totInst
                        U = U + totDue
                        S = 0
                        RECAMT = 0
                        amt2 = 0
                        tot = 0
                        totInst = 0
                        totDue = 0
                        ' A null rate counts as 0. The heading rows (name on yellow, then address
                        ' and city) appear only for a party with a positive rate, which matches
                        ' the per-invoice test below.
                        If IIf(IsDBNull(MRS.Fields("intrate").Value), 0, MRS.Fields("intrate").Value) > 0 Then
                            .MSHFlexGrid1.Row = W : .MSHFlexGrid1.Col = 2
                            .MSHFlexGrid1.CellBackColor = Color.Yellow
                            .MSHFlexGrid1.set_TextMatrix(W, 2, MRS.Fields("PNAME").Value) : P = P + 1
                            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                            W = W + 1
                            .MSHFlexGrid1.Row = W : .MSHFlexGrid1.Col = 2
                            .MSHFlexGrid1.Cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(W, 2, MRS.Fields("ADDRESS1").Value) : P = P + 1
                            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                            W = W + 1
                            .MSHFlexGrid1.set_TextMatrix(W, 2, MRS.Fields("CITY").Value) : P = P + 1
                            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                            W = W + 1
                        End If
                    End If
                    ' Remembers the current party name for the next record's comparison.
                    SSNO = MRS.Fields("PNAME").Value

                    ' Per-invoice values are cleared so nothing carries over from the previous
                    ' record, including when a query below fails.
                    P = 0 : instAmt = 0 : amt1 = 0 : s1 = 0 : bal1 = 0 : bal = 0 : bal = 0 : amt = 0
                    dtTo = "" : dtFrom = ""
                    ' The adjustment window runs from the report start to the day before the
                    ' invoice's due date. For example, a start of 01/04/24 and a due date of
                    ' 20/05/24 give 04/01/24 to 05/19/24, month first as the # literal expects.
                    dtFrom = VB.Format$(cdt1, "MM\/dd\/yy")
                    dtTo = VB.Format$(CDate(MRS.Fields("DUEDATE").Value).AddDays(-1), "MM\/dd\/yy")
                    If Not IsDBNull(dtTo) Then
                        If dtTo <> "" Then
                            ' Sums credit amounts of type-15 adjustments whose tono is this
                            ' invoice number, with single quotes doubled so the number can sit
                            ' inside the quoted literal.
                            sq = "SELECT sum(amount) as amt FROM adjustvalue inner join moneydetail on adjustvalue.fromno=moneydetail.mno WHERE ucase(totype) in ('Distribution','transferout') and tono ='" & Replace(MRS.Fields("INVNO").Value & "", "'", "''") & "' and adjustvalue.type=15 and moneydetail.acctype='Cr' and mdate between #" & dtFrom & "# and  #" & dtTo & "#"
                            MRS1 = Nothing
                            MRS1 = New ADODB.Recordset
                            MRS1.Open(sq, m, ADODB.CursorTypeEnum.adOpenStatic)
                            ' State 1 means the recordset opened; if the query failed or the sum
                            ' is null, amt stays 0.
                            If MRS1.State = 1 Then
                                If MRS1.RecordCount > 0 Then
                                    If Not IsDBNull(MRS1.Fields("amt").Value) Then
                                        amt = MRS1.Fields("amt").Value
                                    End If
                                End If
                                MRS1.Close()
                            End If
                        End If
                    End If
                    ' Only positive adjustments reduce the gross: a gross of 10000 with 4000
                    ' credited gives 6000 as the amount passed to the interest function.
                    If amt > 0 Then bal = MRS.Fields("GROSS").Value - amt Else bal = MRS.Fields("GROSS").Value
                    amt1 = bal
                    ADJAMT = IIf(Not IsDBNull(MRS.Fields("intrate").Value), MRS.Fields("intrate").Value, 0)
                    DAYS = 0 : intRes = ""
                    ' Invoices of a party with no positive rate are read but produce no row and
                    ' add nothing to the totals.
                    If ADJAMT > 0 Then
                        intRes = nk_ReturnInterenst(MRS.Fields("INVNO").Value, cdt2, CDate(MRS.Fields("DUEDATE").Value), amt1, ADJAMT, INTEREST_TYPE, DAYS, constring)
                        Dim aa() As String
                        ' The result is split on "::". Part 0 goes to DAYS and is shown as TOTAL
                        ' DUE AMT; part 1 goes to instAmt and is shown as INST AMT. With no second
                        ' part the assignment fails and is skipped, so instAmt stays 0 from the
                        ' reset above.
                        aa = Split(intRes, "::")
                        DAYS = aa(0)
                        instAmt = aa(1)
                        .MSHFlexGrid1.set_TextMatrix(W, P, MRS.Fields("INVNO").Value) : P = P + 1
                        .MSHFlexGrid1.set_TextMatrix(W, P, VB.Format(MRS.Fields("INVDATE").Value, "dd/MM/yy")) : P = P + 1
                        .MSHFlexGrid1.set_TextMatrix(W, P, VB.Format(MRS.Fields("DUEDATE").Value, "dd/MM/yy")) : P = P + 1
                        .MSHFlexGrid1.set_TextMatrix(W, P, VB.Format$(MRS.Fields("GROSS").Value, "##########0.00")) : P = P + 1
                        ' amt1 is recomputed as due minus interest, so "11200::1200" gives 10000.
                        ' This sum, not the gross minus paid shown on the row, becomes the
                        ' subtotal's BALANCE cell.
                        amt1 = Val(DAYS - instAmt)
                        .MSHFlexGrid1.set_TextMatrix(W, P, VB.Format$(MRS.Fields("paid").Value, "###########0.00")) : P = P + 1
                        ' The row's BALANCE cell is the invoice table's gross minus paid and is
                        ' unaffected by the adjustments found above.
                        .MSHFlexGrid1.set_TextMatrix(W, P, VB.Format$(MRS.Fields("GROSS").Value - MRS.Fields("paid").Value, "###########0.00")) : P = P + 1
                        .MSHFlexGrid1.set_TextMatrix(W, P, MRS.Fields("INTRATE").Value & "%") : P = P + 1
                        bal1 = DAYS
                        .MSHFlexGrid1.set_TextMatrix(W, P, VB.Format$(instAmt, "##########0.00")) : P = P + 1
                        .MSHFlexGrid1.set_TextMatrix(W, P, VB.Format$(bal1, "##########0.00")) : P = P + 1
                        ' Party accumulators for gross, paid, due minus interest, interest, total
                        ' due and invoice count, written out when the party changes.
                        RECAMT = RECAMT + MRS.Fields("GROSS").Value
                        amt2 = amt2 + MRS.Fields("paid").Value
                        tot = tot + amt1
                        totInst = totInst + instAmt
                        totDue = totDue + bal1
                        S = S + 1
                        .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                        W = W + 1

                    End If
                    MRS.MoveNext()
                Loop
                '----grand total-----

                If S > 0 Then
                    .MSHFlexGrid1.row = W
                    .MSHFlexGrid1.col = 2
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(W, 2, "TOTAL : " & Val(S))
                    .MSHFlexGrid1.row = W
                    .MSHFlexGrid1.col = 3
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(W, 3, VB.Format(RECAMT, "#######0.00"))
                    .MSHFlexGrid1.row = W
                    .MSHFlexGrid1.col = 4
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(W, 4, VB.Format(amt2, "#######0.00"))
                    .MSHFlexGrid1.row = W
                    .MSHFlexGrid1.col = 5
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(W, 5, VB.Format(tot, "#######0.00"))
                    .MSHFlexGrid1.row = W
                    .MSHFlexGrid1.col = 7
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(W, 7, VB.Format(totInst, "#######0.00"))
                    .MSHFlexGrid1.row = W
                    .MSHFlexGrid1.col = 8
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(W, 8, VB.Format(totDue, "#######0.00"))
                    ' Only one row is added here; the grand total block adds another first to
                    ' leave a gap.
                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                    W = W + 1
                End If
                ' Rolls the last party into the grand totals the same way the loop does.
                V = V + S
                c = c + RECAMT
                Q = Q + amt2
                r = r + tot
                gInst = gInst + totInst
                U = U + totDue
                S = 0
                RECAMT = 0
                amt2 = 0
                tot = 0
                totInst = 0
                totDue = 0
                ' V counts every invoice row written; with none, no grand total row appears.
                If V > 0 Then
                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                    W = W + 1
                    .MSHFlexGrid1.row = W
                    .MSHFlexGrid1.col = 2
                    .MSHFlexGrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(W, 2, "GRAND TOTAL : " & Val(V))
                    .MSHFlexGrid1.row = W
                    .MSHFlexGrid1.col = 3
                    .MSHFlexGrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(W, 3, VB.Format(c, "#######0.00"))
                    .MSHFlexGrid1.row = W
                    .MSHFlexGrid1.col = 4
                    .MSHFlexGrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(W, 4, VB.Format(Q, "#######0.00"))
                    .MSHFlexGrid1.row = W
                    .MSHFlexGrid1.col = 5
                    .MSHFlexGrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(W, 5, VB.Format(r, "#######0.00"))
                    .MSHFlexGrid1.row = W
                    .MSHFlexGrid1.col = 7
                    .MSHFlexGrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(W, 7, VB.Format(gInst, "#######0.00"))
                    .MSHFlexGrid1.row = W
                    .MSHFlexGrid1.col = 8
                    .MSHFlexGrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(W, 8, VB.Format(U, "#######0.00"))
                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                    W = W + 1
                End If
            End If
            ' Logs the window title and at most the first 200 characters of the caption, whether
            ' or not any invoices were found.
            WriteUserlog(.Text, Mid$(.Label3.Text, 1, 200), constring, LoginOperator)
            ' i is still 0 here if no record was read, since only the first record opens the
            ' progress window.
            pmsCloseProcess(i)
            m.Close()
            MRS = Nothing
            MRS1 = Nothing
            ' Dropping the recordset references and forcing a collection lets the runtime release
            ' their COM objects now rather than at some later collection.
            System.GC.Collect()
        End With
    End Sub

End Class
