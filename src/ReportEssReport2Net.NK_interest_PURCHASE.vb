Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Fills the form's grid with a party-wise due-date interest report for purchase entries,
    ''' transfer-in entries or both, chosen by qtype, with due dates between p_Dt1 and p_Dt2. Only
    ''' the transfer-in query is limited to the party codes in P_TPROD1; the purchase query reads
    ''' every party. Rows arrive sorted by party name, so a single pass writes a party heading, one
    ''' row per entry whose party has a positive rate, a subtotal at each name change and a grand
    ''' total at the end. Each row's figures come from nk_RetuRNPURINST, which receives the gross
    ''' and the rate; its return value and the Vinst variable passed to it fill the interest,
    ''' balance and due columns.
    ''' </summary>
    Public Sub NK_interest_PURCHASE(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Integer, ByVal P_TPROD1 As String, ByVal INTEREST_TYPE As Integer, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Failing statements are skipped rather than raised, so a failed open, field read or call
        ' leaves earlier values in place and the report carries on.
        On Error Resume Next
        Dim gproceed As clsPmsErrorLog = New clsPmsErrorLog()
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim lret As Integer, row As Integer, Column As Integer, grand_gross As Integer, TR As Integer, I As Integer
        Dim lalert As String, Lst_pname As String, lstr_purchase As String, mline As String
        Dim ghtnet As Double, grand_advance As Double, ltot_advance As Double, gtotinsq As Double, Vacpmt As Double
        Dim gtotpurdis As Double, ltot_gross As Double, ltot_insq As Double, Vinst As Double
        Dim G_Tot As Double, Vinsq As Double, Vtot As Double, Gacpmt As Double
        Dim ltot_days As Long
        Dim vpurdis As Double
        Dim msg_string As String
        Dim lcnt As Long, ldays_between As Long
        Dim rsPurchase As ADODB.Recordset = New ADODB.Recordset

        '=========================================
        If LetterFormat = 0 Then
            ' LetterFormat 0 shows the form now; any other value hides it while the grid is
            ' filled.
            myform.Show()
        Else
            myform.Hide()
        End If

        ' Keeps the caption's font face and size and sets it to bold.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| Party Wise Due Date Interest (Accounts Special) ||"
        If cdt1 = h_cdt1 Then
            myform.Label3.Text = "Company Wise Due Date Interest From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy") & "   AS ON : " & Format(Today, "dd/MM/yy")
        Else
            myform.Label3.Text = "Company Wise Due Date Interest From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy") & "   AS ON : " & Format(Today, "dd/MM/yy")
        End If

        'Title Row => Column Heading
        myform.MSHFlexGrid1.Rows = 3
        ' Row 0 is the fixed heading row and row 1 stays blank. Entries start at row 2, and each
        ' write adds one grid row after it so the next write has a row to fill.
        myform.MSHFlexGrid1.fixedrows = 1
        myform.MSHFlexGrid1.set_Cols(9)
        ' Column is the cursor across columns 0 to 8; alignment 1 is left-centred for text and 7
        ' right-centred for amounts. The first two headings name the purchase sno and sdate, which
        ' the query aliases as INVNO and INVDATE.
        Column = 0
        myform.MSHFlexGrid1.set_TextMatrix(0, Column, "SNO")
        myform.MSHFlexGrid1.set_ColWidth(Column, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(Column, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(Column, 1)
        Column = Column + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, Column, "S DATE")
        myform.MSHFlexGrid1.set_ColWidth(Column, 1100)
        myform.MSHFlexGrid1.set_ColAlignment(Column, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(Column, 1)
        Column = Column + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, Column, "DUE DATE")
        myform.MSHFlexGrid1.set_ColWidth(Column, 2000)
        myform.MSHFlexGrid1.set_ColAlignment(Column, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(Column, 1)
        Column = Column + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, Column, "AMT")
        myform.MSHFlexGrid1.set_ColWidth(Column, 1600)
        myform.MSHFlexGrid1.set_ColAlignment(Column, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(Column, 7)
        Column = Column + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, Column, "PAID")
        myform.MSHFlexGrid1.set_ColWidth(Column, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(Column, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(Column, 7)
        Column = Column + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, Column, "BALANCE")
        myform.MSHFlexGrid1.set_ColWidth(Column, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(Column, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(Column, 7)
        Column = Column + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, Column, "INST RATE")
        myform.MSHFlexGrid1.set_ColWidth(Column, 1300)
        myform.MSHFlexGrid1.set_ColAlignment(Column, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(Column, 7)
        Column = Column + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, Column, "INST AMT")
        myform.MSHFlexGrid1.set_ColWidth(Column, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(Column, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(Column, 7)
        Column = Column + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, Column, "TOTAL DUE AMT")
        myform.MSHFlexGrid1.set_ColWidth(Column, 1800)
        myform.MSHFlexGrid1.set_ColAlignment(Column, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(Column, 7)
        Column = Column + 1

        'select purchase file for Specific Period
        Column = 0
        ' Column returns to 0 and row points at the first data row.
        row = 2
        If qtype = 1 Then
            ' Selects purchase entries that are not of type 1 and have a due date in range, for
            ' every party, since no party filter or gross-above-paid filter is applied here.
            lalert = "SELECT PURCHASE.sno AS INVNO, PURCHASE.sdate AS INVDATE, PURCHASE.duedate AS DUEDATE, PURCHASE.gross AS GROSS, PURCHASE.paid AS PAID, party.pname, party.address1, party.city, party.interestrate AS INTRATE" _
            & " FROM PURCHASE LEFT JOIN party ON party.pcode=PURCHASE.pcode" _
            & " WHERE PURCHASE.invoicetype<>1 AND purchase.duedate BETWEEN # " & p_Dt1 & "# and # " & p_Dt2 & "#" _
             & " ORDER BY PARTY.PNAME,PURCHASE.SDATE,PURCHASE.SNO"
        ElseIf qtype = 2 Then
            ' Transfer-in entries are restricted to the codes in P_TPROD1, which is spliced into
            ' IN(...) unchanged, so the caller must pass a list the SQL engine accepts.
            lalert = "SELECT TRANSFERIN.SNO AS INVNO,TRANSFERIN.Sdate AS INVDATE,TRANSFERIN.duedate AS DUEDATE,TRANSFERIN.gross AS GROSS,TRANSFERIN.paid AS PAID,party.pname,party.address1,party.city," _
             & "party.interestrate AS INTRATE FROM (TRANSFERIN LEFT JOIN party ON party.pcode=TRANSFERIN.pcode) WHERE " _
             & " PARTY.PCODE IN(" & P_TPROD1 & ")AND TRANSFERIN.DUEDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# and transferIN.invoicetype<>1 ORDER BY PARTY.PNAME,TRANSFERIN.SDATE,TRANSFERin.Sno"
        ElseIf qtype = 3 Then
            '1.PURCHASE. 2.TRANSFERIN.
            lalert = "SELECT PURCHASE.sno AS INVNO, PURCHASE.sdate AS INVDATE, PURCHASE.duedate AS DUEDATE, PURCHASE.gross AS GROSS, PURCHASE.paid AS PAID, party.pname, party.address1, party.city, party.interestrate AS INTRATE" _
            & " FROM PURCHASE LEFT JOIN party ON party.pcode=PURCHASE.pcode" _
            & " WHERE PURCHASE.invoicetype<>1 AND purchase.duedate BETWEEN # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            ' UNION ALL keeps every row from both parts, duplicates included. The final ORDER BY
            ' names the output columns because it sorts the combined result, and only the
            ' transfer-in half is limited to P_TPROD1.
            lalert = lalert _
             & " UNION ALL " _
             & "SELECT TRANSFERIN.SNO AS INVNO,TRANSFERIN.Sdate AS INVDATE,TRANSFERIN.duedate AS DUEDATE,TRANSFERIN.gross AS GROSS,TRANSFERIN.paid AS PAID,party.pname,party.address1,party.city," _
             & "party.interestrate AS INTRATE FROM (TRANSFERIN LEFT JOIN party ON party.pcode=TRANSFERIN.pcode) WHERE " _
             & " PARTY.PCODE IN(" & P_TPROD1 & ")AND TRANSFERIN.DUEDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# and transferIN.invoicetype<>1 ORDER BY PNAME,INVDATE,invno"
        End If
        rsPurchase = Nothing
        rsPurchase = New ADODB.Recordset
        ' A static cursor is used so that RecordCount and AbsolutePosition can be read.
        rsPurchase.Open(lalert, cn, ADODB.CursorTypeEnum.adOpenStatic)
        mline = "Interest On Due Date From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        'Store each purchases of this party in Flexgrid
        If rsPurchase.RecordCount > 0 Then
            rsPurchase.MoveFirst()
            lcnt = rsPurchase.RecordCount
            Do While Not rsPurchase.EOF
                ' The 1-based position is copied into ldays_between. At 1 the progress window
                ' opens; otherwise pmsProcessStatus is checked.
                TR = rsPurchase.AbsolutePosition
                ldays_between = TR
                mline = "Company Wise Due Date Interest From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                If Val(ldays_between) = 1 Then
                    lret = pmsSetProcess("Please Wait !!! Preparing Report.....", mline)
                Else
                    ' When pmsProcessStatus returns True, the progress window and connection are
                    ' closed and the sub ends. The rows drawn so far stay, with no totals and no
                    ' user log entry.
                    If pmsProcessStatus(lret, "") Then pmsCloseProcess(lret) : cn.Close() : Exit Sub
                End If
                msg_string = "Gathering Information....."


                '============================================================
                'When the party changes, print the total of the previous party
                Lst_pname = rsPurchase.Fields("PNAME").Value
                If Lst_pname <> lstr_purchase Then

                    'Total of this account
                    If I > 0 Then
                        myform.MSHFlexGrid1.row = row
                        myform.MSHFlexGrid1.col = 2
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(row, 2, "TOTAL : " & Val(I))

                        myform.MSHFlexGrid1.row = row
                        myform.MSHFlexGrid1.col = 3
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(row, 3, Format(gtotpurdis, "#######0.00"))
                        myform.MSHFlexGrid1.row = row
                        myform.MSHFlexGrid1.col = 4
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(row, 4, Format(gtotinsq, "#######0.00"))
                        myform.MSHFlexGrid1.row = row
                        myform.MSHFlexGrid1.col = 5
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(row, 5, Format(ltot_gross, "#######0.00"))
                        myform.MSHFlexGrid1.row = row
                        myform.MSHFlexGrid1.col = 7
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(row, 7, Format(ltot_insq, "#######0.00"))

                        myform.MSHFlexGrid1.row = row
                        myform.MSHFlexGrid1.col = 8
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(row, 8, Format(ltot_advance, "#######0.00"))
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        row = row + 1
                    End If
                    ' The party rolls into the grand totals: grand_gross counts entries, G_Tot
                    ' sums gross, Vinsq paid, grand_advance balance, Vtot interest and Gacpmt
                    ' total due. The party totals then restart at zero.
                    grand_gross = grand_gross + I
                    G_Tot = G_Tot + gtotpurdis
                    Vinsq = Vinsq + gtotinsq
                    grand_advance = grand_advance + ltot_gross
                    Vtot = Vtot + ltot_insq
                    Gacpmt = Gacpmt + ltot_advance
                    I = 0
                    gtotpurdis = 0
                    gtotinsq = 0
                    ltot_gross = 0
                    ltot_insq = 0
                    ltot_advance = 0

                    'Print Account Heading
                    If IIf(IsDBNull(rsPurchase.Fields("intrate").Value), 0, rsPurchase.Fields("intrate").Value) > 0 Then
                        myform.MSHFlexGrid1.Row = row
                        myform.MSHFlexGrid1.Col = 2
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.set_TextMatrix(row, 2, rsPurchase.Fields("PNAME").Value)
                        Column = Column + 1
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        row = row + 1

                        myform.MSHFlexGrid1.Row = row
                        myform.MSHFlexGrid1.Col = 2
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(row, 2, rsPurchase.Fields("ADDRESS1").Value)
                        Column = Column + 1
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        row = row + 1

                        myform.MSHFlexGrid1.Row = row
                        myform.MSHFlexGrid1.Col = 2
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(row, 2, rsPurchase.Fields("CITY").Value)
                        Column = Column + 1
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        row = row + 1

                    End If

                End If

                ' Remembers this party's name for the next record's comparison.
                lstr_purchase = rsPurchase.Fields("PNAME").Value


                'Print each purchase (in specific period)
                Column = 0

                ' Per-row figures are cleared first so a failed call or field read cannot reuse
                ' the previous entry's numbers.
                vpurdis = 0
                ghtnet = 0
                ltot_days = 0
                Vacpmt = 0
                ' The gross is the amount handed to the interest function.
                ghtnet = Val(rsPurchase.Fields("GROSS").Value)
                Dim iNTRATE As Double
                ' A null rate reads as 0, and entries without a positive rate produce no row and
                ' no totals.
                iNTRATE = IIf(IsDBNull(rsPurchase.Fields("intrate").Value), 0, rsPurchase.Fields("intrate").Value)
                Vinst = 0
                If iNTRATE > 0 Then
                    ' vpurdis takes the function's result and is shown as INST AMT. Vinst, zeroed
                    ' just before the call, is read afterwards as TOTAL DUE AMT.
                    vpurdis = nk_RetuRNPURINST(rsPurchase.Fields("INVNO").Value, cdt2, rsPurchase.Fields("DUEDATE").Value, ghtnet, iNTRATE, INTEREST_TYPE, Vinst, constring)

                    myform.MSHFlexGrid1.set_TextMatrix(row, Column, rsPurchase.Fields("INVNO").Value)
                    Column = Column + 1

                    myform.MSHFlexGrid1.set_TextMatrix(row, Column, Format(rsPurchase.Fields("INVDATE").Value, "dd/MM/yy"))
                    Column = Column + 1
                    myform.MSHFlexGrid1.set_TextMatrix(row, Column, Format(rsPurchase.Fields("DUEDATE").Value, "dd/MM/yy"))
                    Column = Column + 1
                    myform.MSHFlexGrid1.set_TextMatrix(row, Column, Format(rsPurchase.Fields("GROSS").Value, "##########0.00"))
                    Column = Column + 1
                    ' ghtnet is reused as the balance, Vinst minus vpurdis. With gross 15000,
                    ' Vinst 11200 and vpurdis 1200, BALANCE shows 10000 and PAID shows 15000 minus
                    ' 10000, that is 5000.
                    ghtnet = Val(Vinst - vpurdis)
                    ' PAID here is derived from the interest result, not read from the entry's
                    ' paid field.
                    myform.MSHFlexGrid1.set_TextMatrix(row, Column, Format(rsPurchase.Fields("gross").Value - Val(ghtnet), "###########0.00"))
                    Column = Column + 1
                    myform.MSHFlexGrid1.set_TextMatrix(row, Column, Format(Val(Vinst - vpurdis), "###########0.00"))
                    Column = Column + 1
                    myform.MSHFlexGrid1.set_TextMatrix(row, Column, rsPurchase.Fields("INTRATE").Value & "%")
                    Column = Column + 1
                    Vacpmt = Vinst
                    myform.MSHFlexGrid1.set_TextMatrix(row, Column, Format(vpurdis, "##########0.00"))
                    Column = Column + 1
                    myform.MSHFlexGrid1.set_TextMatrix(row, Column, Format(Vacpmt, "##########0.00"))
                    Column = Column + 1
                    ' The party accumulators match the subtotal columns: gross in 3, derived paid
                    ' in 4, balance in 5, interest in 7 and total due in 8.
                    gtotpurdis = gtotpurdis + rsPurchase.Fields("GROSS").Value
                    gtotinsq = gtotinsq + (rsPurchase.Fields("gross").Value - Val(ghtnet))
                    ltot_gross = ltot_gross + ghtnet
                    ltot_insq = ltot_insq + vpurdis
                    ltot_advance = ltot_advance + Vacpmt
                    I = I + 1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    row = row + 1
                End If

                rsPurchase.MoveNext()
            Loop

            '===================================================================================================================================
            'Last reccrod( total of this party)
            If I > 0 Then
                ' Writes the last party's subtotal, since the loop writes one only on a name
                ' change.
                myform.MSHFlexGrid1.row = row
                myform.MSHFlexGrid1.col = 2
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(row, 2, "TOTAL : " & Val(I))

                myform.MSHFlexGrid1.row = row
                myform.MSHFlexGrid1.col = 3
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(row, 3, Format(gtotpurdis, "#######0.00"))
                myform.MSHFlexGrid1.row = row
                myform.MSHFlexGrid1.col = 4
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(row, 4, Format(gtotinsq, "#######0.00"))
                myform.MSHFlexGrid1.row = row
                myform.MSHFlexGrid1.col = 5
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(row, 5, Format(ltot_gross, "#######0.00"))
                myform.MSHFlexGrid1.row = row
                myform.MSHFlexGrid1.col = 7
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(row, 7, Format(ltot_insq, "#######0.00"))
                myform.MSHFlexGrid1.row = row
                myform.MSHFlexGrid1.col = 8
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(row, 8, Format(ltot_advance, "#######0.00"))
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                row = row + 1
            End If

            'Grand Total of All
            grand_gross = grand_gross + I
            ' Adds the last party into the grand totals with the same roll-up the loop uses.
            G_Tot = G_Tot + gtotpurdis
            Vinsq = Vinsq + gtotinsq
            grand_advance = grand_advance + ltot_gross
            Vtot = Vtot + ltot_insq
            Gacpmt = Gacpmt + ltot_advance
            I = 0
            gtotpurdis = 0
            gtotinsq = 0
            ltot_gross = 0
            ltot_insq = 0
            ltot_advance = 0

            ' grand_gross counts every entry listed; with none, no grand total is written. Adding
            ' a row first leaves one blank row above the yellow grand total line.
            If grand_gross > 0 Then
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                row = row + 1
                myform.MSHFlexGrid1.row = row
                myform.MSHFlexGrid1.col = 2
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(row, 2, "GRAND TOTAL : " & Val(grand_gross))
                myform.MSHFlexGrid1.row = row
                myform.MSHFlexGrid1.col = 3
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(row, 3, Format(G_Tot, "#######0.00"))
                myform.MSHFlexGrid1.row = row
                myform.MSHFlexGrid1.col = 4
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(row, 4, Format(Vinsq, "#######0.00"))
                myform.MSHFlexGrid1.row = row
                myform.MSHFlexGrid1.col = 5
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(row, 5, Format(grand_advance, "#######0.00"))
                myform.MSHFlexGrid1.row = row
                myform.MSHFlexGrid1.col = 7
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(row, 7, Format(Vtot, "#######0.00"))
                myform.MSHFlexGrid1.row = row
                myform.MSHFlexGrid1.col = 8
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(row, 8, Format(Gacpmt, "#######0.00"))
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                row = row + 1
            End If
        End If

        ' State 1 means the recordset is open, and it is closed only then; a recordset whose open
        ' failed is simply released.
        If Not IsNothing(rsPurchase) Then
            If rsPurchase.State = 1 Then
                rsPurchase.Close()
            End If
            rsPurchase = Nothing
        End If

        ' Logs the title and at most 200 characters of the caption, also when no entries matched.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        ' lret is still 0 when no record was read, since only the first record opens the progress
        ' window.
        pmsCloseProcess(lret)
        ' The form is shown here on every path that reaches the end, including when LetterFormat
        ' hid it at the start.
        myform.show()


        cn.Close()
        rsPurchase = Nothing
        ' Releasing the references and forcing a collection lets the runtime free the ADO COM
        ' objects now rather than at some later collection.
        GC.Collect()

    End Sub

End Class
