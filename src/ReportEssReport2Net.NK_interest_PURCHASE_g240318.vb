Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Builds a party-wise due-date interest grid on myform from invoices whose due date falls
    ''' between p_Dt1 and p_Dt2. qtype picks the source: 1 is purchases, 2 is transfers-in for the
    ''' party codes in P_TPROD1, and 3 is both. Each party with a positive interest rate gets a
    ''' three-row yellow heading, one row per invoice and a subtotal row. A grand total row follows
    ''' the last party.
    ''' </summary>
    Sub NK_interest_PURCHASE_g240318(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Object, ByVal P_TPROD1 As Object, ByVal INTEREST_TYPE As Object, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Any failing statement is skipped and execution goes on, so the grid keeps whatever rows
        ' were already written.
        On Error Resume Next
        Dim SNO As Integer
        Dim PPARTY1 As Double
        Dim CANT As Long
        Dim TEPARTY1 As Double
        Dim LANT As Double
        Dim CNT1 As Long
        Dim cat As String
        Dim CCDT1 As Double
        Dim MS2 As Integer
        Dim INCAT As String
        Dim AS1 As String
        Dim LRNO As String
        ' In VB.NET one As clause covers every name in the list, so all five are Double; they hold
        ' the grand totals across all parties.
        Dim IANT, PANT, BANT, PAT, BAT As Double
        ' These are per-party running totals of gross, balance, interest and total due; they are
        ' rolled into the grand totals and zeroed each time the party changes.
        Dim PGROSS, PBAL, PINST, PDUE As Double
        ' PARTY1 counts the invoice rows written for the current party; TOTAL sums those counts
        ' over all parties.
        Dim PARTY1 As Integer
        Dim TOTAL As Integer
        Dim TRNO As Double
        Dim INTOTAL As Double

        Dim CONNECT1 As New ADODB.Connection
        ' The class-level string is set here because it is passed on to nk_RetuRNPURINST for each
        ' invoice below.
        AdoConnectionString = constring
        CONNECT1.Open(constring)

        ' Clearing the grid to zero rows and columns first drops content from any earlier report
        ' before it is resized to three rows and nine columns.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Text = "PARTY WISE DUE DATE INTEREST"
        ' When the start date equals h_cdt1, the heading shows the period as starting one day
        ' later; for example, a cdt1 on the 31st is printed as the 1st of the next month.
        If cdt1 = h_cdt1 Then
            myform.Label3.Text = "COMPANY WISE DUE DATE INTEREST FROM:" & Format(cdt1.AddDays(1), "dd/MM/yyyy") & " To:" & Format(cdt2, "dd/MM/yyyy") & " As On:" & Format(Date.Today, "dd/MM/yyyy")
        Else
            myform.Label3.Text = "COMPANY WISE DUE DATE INTEREST FROM:" & Format(cdt1, "dd/MM/yyyy") & " To:" & Format(cdt2, "dd/MM/yyyy") & " As On:" & Format(Date.Today, "dd/MM/yyyy")
        End If
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(9)
        ' SNO serves here as a running column index, 0 to 8, while the header labels are written;
        ' later it is the column cursor for each data row.
        SNO = 0
        myform.MSHFlexGrid1.set_TextMatrix(0, SNO, "SNO")
        myform.MSHFlexGrid1.set_ColWidth(SNO, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(SNO, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(SNO, 1)
        SNO = SNO + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, SNO, "S DATE")
        myform.MSHFlexGrid1.set_ColWidth(SNO, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(SNO, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(SNO, 1)
        SNO = SNO + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, SNO, "DUE DATE")
        myform.MSHFlexGrid1.set_ColWidth(SNO, 2000)
        myform.MSHFlexGrid1.set_ColAlignment(SNO, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(SNO, 1)
        SNO = SNO + 1
        ' From here on only the body alignment, 7, is set for the six amount columns; the first
        ' three columns set alignment 1 for both body and fixed cells.
        myform.MSHFlexGrid1.set_TextMatrix(0, SNO, "AMT")
        myform.MSHFlexGrid1.set_ColWidth(SNO, 1600)
        myform.MSHFlexGrid1.set_ColAlignment(SNO, 7)
        SNO = SNO + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, SNO, "PAID")
        myform.MSHFlexGrid1.set_ColWidth(SNO, 1600)
        myform.MSHFlexGrid1.set_ColAlignment(SNO, 7)
        SNO = SNO + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, SNO, "BAL")
        myform.MSHFlexGrid1.set_ColWidth(SNO, 1600)
        myform.MSHFlexGrid1.set_ColAlignment(SNO, 7)
        SNO = SNO + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, SNO, "INST RATE")
        myform.MSHFlexGrid1.set_ColWidth(SNO, 1300)
        myform.MSHFlexGrid1.set_ColAlignment(SNO, 7)
        SNO = SNO + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, SNO, "INST AMT")
        myform.MSHFlexGrid1.set_ColWidth(SNO, 1600)
        myform.MSHFlexGrid1.set_ColAlignment(SNO, 7)
        SNO = SNO + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, SNO, "TOTAL DUE AMT")
        myform.MSHFlexGrid1.set_ColWidth(SNO, 2000)
        myform.MSHFlexGrid1.set_ColAlignment(SNO, 7)
        SNO = SNO + 1
        ' A nonzero LetterFormat keeps the form hidden while the grid fills; the form is shown at
        ' the end either way.
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        SNO = 0
        ' Data rows start at row 2, leaving row 1 blank under the header. MS2 is always the next
        ' row to write, and every write adds a grid row, so MS2 always stays inside the grid.
        MS2 = 2
        Dim CLIENTDETAIL As Recordset
        CLIENTDETAIL = New ADODB.Recordset
        ' All three queries return the same column aliases, so the loop reads either table the
        ' same way. Dates go between # marks as Jet/Access date literals. Sorting by party name,
        ' then date, then number lets the loop detect a new party by comparing each name with the
        ' previous one.
        If qtype = 1 Then
            ' Purchases are not filtered by party code, so every party with a purchase due in the
            ' range is read.
            AS1 = "SELECT PURCHASE.sno AS INVNO, PURCHASE.sdate AS INVDATE, PURCHASE.duedate AS DUEDATE, " & _
                  "PURCHASE.gross AS GROSS, PURCHASE.paid AS PAID, " & _
                  "party.pname, party.address1, party.city, party.interestrate AS INTRATE " & _
                  "FROM PURCHASE LEFT JOIN party ON party.pcode=PURCHASE.pcode WHERE PURCHASE.invoicetype<>1 AND purchase.duedate BETWEEN # " _
                   & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                  "ORDER BY PARTY.PNAME,PURCHASE.SDATE,PURCHASE.SNO"
        ElseIf qtype = 2 Then
            ' Transfers-in are limited to the party codes in P_TPROD1, which is pasted into the IN
            ' list as it stands.
            AS1 = "SELECT TRANSFERIN.SNO AS INVNO," _
                & "TRANSFERIN.Sdate AS INVDATE,TRANSFERIN.duedate AS DUEDATE," _
                & "TRANSFERIN.gross AS GROSS,TRANSFERIN.paid AS PAID," _
                 & "party.pname,party.address1,party.city,party.interestrate AS INTRATE" _
                   & " FROM (TRANSFERIN LEFT JOIN party ON party.pcode=TRANSFERIN.pcode) WHERE " _
                   & " PARTY.PCODE IN(" & P_TPROD1 & ")" _
                   & "AND TRANSFERIN.DUEDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# and transferIN.invoicetype<>1 " _
                   & "ORDER BY PARTY.PNAME,TRANSFERIN.SDATE,TRANSFERin.Sno"
        ElseIf qtype = 3 Then
            ' The purchase half has no ORDER BY; the single ORDER BY at the end of the UNION ALL
            ' sorts the combined rows by their aliased names.
            AS1 = "SELECT PURCHASE.sno AS INVNO, PURCHASE.sdate AS INVDATE, PURCHASE.duedate AS DUEDATE, " & _
                  "PURCHASE.gross AS GROSS, PURCHASE.paid AS PAID, " & _
                  "party.pname, party.address1, party.city, party.interestrate AS INTRATE " & _
                  "FROM PURCHASE LEFT JOIN party ON party.pcode=PURCHASE.pcode WHERE PURCHASE.invoicetype<>1 AND purchase.duedate BETWEEN # " _
                   & p_Dt1 & "# and # " & p_Dt2 & "# "
            AS1 = AS1 & " UNION ALL SELECT TRANSFERIN.SNO AS INVNO," _
                & "TRANSFERIN.Sdate AS INVDATE,TRANSFERIN.duedate AS DUEDATE," _
                & "TRANSFERIN.gross AS GROSS,TRANSFERIN.paid AS PAID," _
                 & "party.pname,party.address1,party.city,party.interestrate AS INTRATE" _
                   & " FROM (TRANSFERIN LEFT JOIN party ON party.pcode=TRANSFERIN.pcode) WHERE " _
                   & " PARTY.PCODE IN(" & P_TPROD1 & ")" _
                   & "AND TRANSFERIN.DUEDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# and transferIN.invoicetype<>1 " _
                   & "ORDER BY PNAME,INVDATE,invno"
        End If
        ' A static cursor is used so that RecordCount returns the real number of records.
        CLIENTDETAIL.Open(AS1, CONNECT1, CursorTypeEnum.adOpenStatic)
        INCAT = "Interest On Due Date " & cdt1 & " To " & cdt2

        If CLIENTDETAIL.RecordCount > 0 Then
            CLIENTDETAIL.MoveFirst()
            CANT = CLIENTDETAIL.RecordCount
            Do While CLIENTDETAIL.EOF = False
                cat = CLIENTDETAIL.Fields("PNAME").Value
                ' A change of party name closes the previous party. Its subtotal row is written
                ' only if it had at least one invoice row, but its totals are always rolled into
                ' the grand totals and reset.
                If cat <> LRNO Then
                    If PARTY1 > 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(MS2, 2, "TOTAL: " & Val(PARTY1))
                        myform.MSHFlexGrid1.set_TextMatrix(MS2, 3, Format(PGROSS,
                            "#######0.00"))
                        myform.MSHFlexGrid1.set_TextMatrix(MS2, 4, Format(TEPARTY1,
                            "#######0.00"))
                        myform.MSHFlexGrid1.set_TextMatrix(MS2, 5, Format(PBAL,
                            "#######0.00"))
                        myform.MSHFlexGrid1.set_TextMatrix(MS2, 7, Format(PINST,
                            "#######0.00"))
                        myform.MSHFlexGrid1.set_TextMatrix(MS2, 8, Format(PDUE,
                            "#######0.00"))
                        myform.MSHFlexGrid1.Rows = (myform.MSHFlexGrid1.Rows + 1)
                        MS2 = MS2 + 1
                    End If
                    TOTAL = TOTAL + PARTY1
                    IANT = IANT + PGROSS
                    PANT = PANT + TEPARTY1
                    BANT = BANT + PBAL
                    PAT = PAT + PINST
                    BAT = BAT + PDUE
                    PARTY1 = 0
                    PGROSS = 0
                    TEPARTY1 = 0
                    PBAL = 0
                    PINST = 0
                    PDUE = 0
                    ' A null rate counts as zero. A party without a positive rate gets no heading
                    ' rows, and its invoices are skipped below, so it does not appear at all.
                    If IIf(IsDBNull(CLIENTDETAIL.Fields("intrate").Value), 0, CLIENTDETAIL.Fields("intrate").Value) > 0 Then
                        myform.MSHFlexGrid1.Row = MS2
                        myform.MSHFlexGrid1.Col = 2
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.set_TextMatrix(MS2, 2, CLIENTDETAIL.Fields("PNAME").Value)
                        SNO = SNO + 1
                        myform.MSHFlexGrid1.Rows = (myform.MSHFlexGrid1.Rows + 1)
                        MS2 = MS2 + 1
                        myform.MSHFlexGrid1.Row = MS2
                        myform.MSHFlexGrid1.Col = 2
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.set_TextMatrix(MS2, 2, CLIENTDETAIL.Fields("ADDRESS1").Value)
                        SNO = SNO + 1
                        myform.MSHFlexGrid1.Rows = (myform.MSHFlexGrid1.Rows + 1)
                        MS2 = MS2 + 1
                        myform.MSHFlexGrid1.Row = MS2
                        myform.MSHFlexGrid1.Col = 2
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.set_TextMatrix(MS2, 2, CLIENTDETAIL.Fields("CITY").Value)
                        SNO = SNO + 1
                        myform.MSHFlexGrid1.Rows = (myform.MSHFlexGrid1.Rows + 1)
                        MS2 = MS2 + 1
                    End If
                End If
                ' The name is remembered so the next record's party can be compared with this one.
                LRNO = CLIENTDETAIL.Fields("PNAME").Value
                ' SNO goes back to column 0 for this record's row.
                SNO = 0
                LANT = 0
                PPARTY1 = 0
                CNT1 = 0
                INTOTAL = 0

                PPARTY1 = Val(CLIENTDETAIL.Fields("GROSS").Value)
                TRNO = IIf(IsDBNull(CLIENTDETAIL.Fields("intrate").Value), 0, CLIENTDETAIL.Fields("intrate").Value)
                CCDT1 = 0
                ' Only invoices with a positive interest rate produce a row and add to the totals.
                If TRNO > 0 Then

                    ' The code below reads LANT as this invoice's interest and CCDT1, zeroed just
                    ' above, as its total due up to cdt2.
                    LANT = nk_RetuRNPURINST(CLIENTDETAIL.Fields("INVNO").Value, cdt2, CLIENTDETAIL.Fields("DUEDATE").Value, PPARTY1, TRNO, INTEREST_TYPE, CCDT1, AdoConnectionString)
                    myform.MSHFlexGrid1.set_TextMatrix(MS2, SNO, CLIENTDETAIL.Fields("INVNO").Value)
                    SNO = SNO + 1
                    myform.MSHFlexGrid1.set_TextMatrix(MS2, SNO, Format(CLIENTDETAIL.Fields("INVDATE").Value, "dd/MM/yy"))
                    SNO = SNO + 1
                    myform.MSHFlexGrid1.set_TextMatrix(MS2, SNO, Format(CLIENTDETAIL.Fields("DUEDATE").Value, "dd/MM/yy"))
                    SNO = SNO + 1
                    myform.MSHFlexGrid1.set_TextMatrix(MS2, SNO, Format(CLIENTDETAIL.Fields("GROSS").Value, "##########0.00"))
                    SNO = SNO + 1
                    ' Balance is total due minus interest, and paid is gross minus that balance,
                    ' so the PAID field from the query is not used. For example, gross 1000, CCDT1
                    ' 650 and LANT 50 give balance 600, paid 400, interest 50 and total due 650.
                    PPARTY1 = Val(CCDT1 - LANT)
                    myform.MSHFlexGrid1.set_TextMatrix(MS2, SNO, Format((CLIENTDETAIL.Fields("gross").Value - Val(PPARTY1)), "###########0.00"))
                    SNO = SNO + 1
                    myform.MSHFlexGrid1.set_TextMatrix(MS2, SNO, Format(Val(CCDT1 - LANT),
                        "###########0.00"))
                    SNO = SNO + 1
                    ' The rate is shown with a percent sign appended, so 18 becomes "18%".
                    myform.MSHFlexGrid1.set_TextMatrix(MS2, SNO, CLIENTDETAIL.Fields("INTRATE").Value & "%")
                    SNO = SNO + 1
                    INTOTAL = CCDT1
                    myform.MSHFlexGrid1.set_TextMatrix(MS2, SNO, Format(LANT,
                        "##########0.00"))
                    SNO = SNO + 1
                    myform.MSHFlexGrid1.set_TextMatrix(MS2, SNO, Format(INTOTAL,
                        "##########0.00"))
                    SNO = SNO + 1
                    ' Each shown invoice adds to the party's totals, and PARTY1 counts it for the
                    ' subtotal label.
                    PGROSS = PGROSS + CLIENTDETAIL.Fields("GROSS").Value
                    TEPARTY1 = TEPARTY1 + (CLIENTDETAIL.Fields("gross").Value - Val(PPARTY1))
                    PBAL = PBAL + PPARTY1
                    PINST = PINST + LANT
                    PDUE = PDUE + INTOTAL
                    PARTY1 = PARTY1 + 1
                    myform.MSHFlexGrid1.Rows = (myform.MSHFlexGrid1.Rows + 1)
                    MS2 = MS2 + 1

                End If
                CLIENTDETAIL.MoveNext()

            Loop
            ' The last party has no following name change, so its subtotal is written here after
            ' the loop, and its totals are rolled in the same way.
            If PARTY1 > 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(MS2, 2, "TOTAL : " _
                    & Val(PARTY1))
                myform.MSHFlexGrid1.set_TextMatrix(MS2, 3, Format(PGROSS,
                    "#######0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(MS2, 4, Format(TEPARTY1,
                    "#######0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(MS2, 5, Format(PBAL,
                    "#######0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(MS2, 7, Format(PINST,
                    "#######0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(MS2, 8, Format(PDUE,
                    "#######0.00"))
                myform.MSHFlexGrid1.Rows = (myform.MSHFlexGrid1.Rows + 1)
                MS2 = MS2 + 1
            End If
            TOTAL = TOTAL + PARTY1
            IANT = IANT + PGROSS
            PANT = PANT + TEPARTY1
            BANT = BANT + PBAL
            PAT = PAT + PINST
            BAT = BAT + PDUE
            PARTY1 = 0
            PGROSS = 0
            TEPARTY1 = 0
            PBAL = 0
            PINST = 0
            PDUE = 0

            ' The extra row and MS2 step leave one blank row between the last subtotal and the
            ' grand total row, which uses the same columns as the subtotals.
            If TOTAL > 0 Then

                myform.MSHFlexGrid1.Rows = (myform.MSHFlexGrid1.Rows + 1)
                MS2 = MS2 + 1
                myform.MSHFlexGrid1.set_TextMatrix(MS2, 2, "G TOTAL: " _
                    & Val(TOTAL))
                myform.MSHFlexGrid1.set_TextMatrix(MS2, 3, Format(IANT,
                    "#######0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(MS2, 4, Format(PANT,
                    "#######0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(MS2, 5, Format(BANT,
                    "#######0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(MS2, 7, Format(PAT,
                    "#######0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(MS2, 8, Format(BAT,
                    "#######0.00"))
                myform.MSHFlexGrid1.Rows = (myform.MSHFlexGrid1.Rows + 1)
                MS2 = MS2 + 1
            End If
        End If
        ' The form is shown even when LetterFormat kept it hidden earlier.
        myform.show()
        ' State 1 is adStateOpen, so the connection is closed only if it is still open.
        If CONNECT1.State = 1 Then
            CONNECT1.Close()
        End If
    End Sub
End Class
