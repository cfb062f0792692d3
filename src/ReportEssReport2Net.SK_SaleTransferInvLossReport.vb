Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports ADODB
Partial Public Class ReportEssReport2Net

    'SK_SaleTransferInvLoss REPORT PROCEDURE
    '16-AUG-07
    Public Sub SK_SaleTransferInvLossReport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As String, ByVal p_tprod1 As Object, ByVal GTYPE As Integer, ByVal PRTDTAIL As Integer, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any statement that raises an error is skipped and execution continues with the next one.
        ' A failed open, query or field read therefore never stops the report; the grid is simply
        ' left short of those values.
        On Error Resume Next
        ' Declared but not used in the statements below; errors are swallowed by the resume
        ' handler rather than logged here.
        Dim objerr As New clsPmsErrorLog
        ' One connection serves the single report query and is closed on every exit path,
        ' including each cancel branch.
        Dim cn As New ADODB.Connection
        ' In VB.NET one As clause types every name in the list, so all of these are Double. pnet,
        ' snet and tqty hold the current line's rates and quantity; Tpamt and Tsamt hold its
        ' purchase and sale value.
        Dim pnet, snet, Tpamt, Tsamt, tqty, tfree, trepl As Double
        ' totqty, totfr and totrp are per-invoice quantity totals, reset when a new invoice
        ' starts. TotLoss is the grand loss and is never reset.
        Dim totqty, totfr, totrp, TotLoss As Double
        ' Three levels of totals share this list. Totq, Totf, TotRepl, Totpnet and Totsnet are
        ' grand totals. Tamt and TotSamt are per-invoice. TPArr indexes 4 to 10 hold per-company
        ' qty, free, repl, P amt, S amt, loss and loss %.
        Dim Totpnet, Totsnet, Totq, Totf, TotRepl, Tamt, TotSamt, Ttot, TPArr(0 To 10) As Double
        Dim comname As String
        ' All four are Integer. K1 counts loss lines in the current invoice, K counts invoices
        ' that had a loss line, l counts loss lines in the current company, and rowcount is the
        ' grid row being written.
        Dim K1, K, l, rowcount As Integer
        Dim Rs As New ADODB.Recordset
        Dim strSql As String
        Dim str1, str2 As String
        Dim dr1 As String
        ' loss and RowLper belong to one line. Lper is an invoice's loss percent, and Totsp is the
        ' grand loss percent.
        Dim loss, Lper, RowLper, Totsp As Double
        Dim totrec As Long
        ' TotZamt is the current invoice's summed loss, reset with the other per-invoice totals.
        Dim TotZamt As Double
        ' PARTYCOL walks across the optional party columns while their headers are built. C1 keeps
        ' the last fixed column index for the per-row party writes.
        Dim PARTYCOL As Integer
        Dim C1 As Integer
        Dim trowno As Integer
        Dim tinvno As String
        ' ttinvno is the type-number key of the current line, and ttempinvno is the key of the
        ' previous loss line. It starts empty, so the first loss line always opens a new invoice.
        Dim ttinvno, ttempinvno As String
        Dim tType As String
        Dim Tygroup As String
        ' Tgroup first holds the ORDER BY prefix and is later reused as the company of the current
        ' group.
        Dim Tgroup As String
        ' Record count of the opened query. When it is zero, the whole row loop is skipped.
        Dim tprevrec As Integer

        cn.Open(constring)

        With myform

            ' Bold version of the label's current font and size, so the heading stands out above
            ' the grid.
            myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Regular or FontStyle.Bold)
            ' The dd/MM/yy dates are for display only. The query uses the p_Dt1 and p_Dt2 strings
            ' passed in, not these Date values.
            myform.Label3.Text = "Analysis Profit, Product wise Loss Report From : " & VB6.Format(cdt1, "dd/MM/yy") & " To " & VB6.Format(cdt2, "dd/MM/yy")
            myform.Text = "|| Profit Analysis, Product Wise Loss Report ||"
            ' A zero letterformat shows the form on screen, and any other value keeps it hidden.
            ' The same choice is repeated once the grid is filled.
            If letterformat = 0 Then
                myform.Show()
            Else
                myform.Hide()
            End If
            ' Opens the progress bar that the cancel checks below poll.
            JK_Modprogress.JK_ShowProgressbar("Analysis Profit, Product wise Loss Report... ", "Plz Wait...", myform, 0, 0, "")

            ' Row 0 is the header, and rowcount is raised before each write. The first written row
            ' is therefore 2, which leaves row 1 blank.
            rowcount = 1
            ' Two rows and eleven columns (0 to 10) form the base layout. Party columns are added
            ' only when PRTDTAIL is 1.
            myform.MSHFlexGrid1.Rows = 2
            myform.MSHFlexGrid1.Cols = 11


            ' Keeps the header row fixed while the grid scrolls.
            myform.mshflexgrid1.fixedrows = 1
            myform.MSHFlexGrid1.set_ColWidth(0, 1300)
            myform.MSHFlexGrid1.set_ColWidth(1, 1100)
            myform.MSHFlexGrid1.set_ColWidth(2, 2500)
            myform.MSHFlexGrid1.set_ColWidth(3, 2300)
            myform.MSHFlexGrid1.set_ColWidth(4, 1000)
            myform.MSHFlexGrid1.set_ColWidth(5, 1000)
            myform.MSHFlexGrid1.set_ColWidth(6, 1650)
            myform.MSHFlexGrid1.set_ColWidth(7, 1500)
            myform.MSHFlexGrid1.set_ColWidth(8, 1500)
            myform.MSHFlexGrid1.set_ColWidth(9, 1300)
            myform.MSHFlexGrid1.set_ColWidth(10, 1200)


            ' Alignment 1 is left-centre and 7 is right-centre. The four text columns (0 to 3) are
            ' left-aligned and the numeric columns (4 to 10) right-aligned, both for cells and for
            ' the fixed header.
            myform.MSHFlexGrid1.set_ColAlignment(0, 1)
            myform.MSHFlexGrid1.set_ColAlignmentfixed(0, 1)

            myform.MSHFlexGrid1.set_ColAlignment(1, 1)
            myform.MSHFlexGrid1.set_ColAlignmentfixed(1, 1)

            myform.MSHFlexGrid1.set_ColAlignment(2, 1)
            myform.MSHFlexGrid1.set_ColAlignmentfixed(2, 1)

            myform.MSHFlexGrid1.set_ColAlignment(3, 1)
            myform.MSHFlexGrid1.set_ColAlignmentfixed(3, 1)

            myform.MSHFlexGrid1.set_ColAlignment(4, 7)
            myform.MSHFlexGrid1.set_ColAlignmentfixed(4, 7)

            myform.MSHFlexGrid1.set_ColAlignment(5, 7)
            myform.MSHFlexGrid1.set_ColAlignmentfixed(5, 7)

            myform.MSHFlexGrid1.set_ColAlignment(6, 7)
            myform.MSHFlexGrid1.set_ColAlignmentfixed(6, 7)

            myform.MSHFlexGrid1.set_ColAlignment(7, 7)
            myform.MSHFlexGrid1.set_ColAlignmentfixed(7, 7)

            myform.MSHFlexGrid1.set_ColAlignment(8, 7)
            myform.MSHFlexGrid1.set_ColAlignmentfixed(8, 7)

            myform.MSHFlexGrid1.set_ColAlignment(9, 7)
            myform.MSHFlexGrid1.set_ColAlignmentfixed(9, 7)

            myform.MSHFlexGrid1.set_ColAlignment(10, 7)
            myform.MSHFlexGrid1.set_ColAlignmentfixed(10, 7)

            ' Column 6 shows quantity, free and replacement as one "q+f+r" text, for example
            ' "10+2+0". The loss columns hold negative amounts, because loss is sale value minus
            ' purchase value.
            myform.MSHFlexGrid1.set_TextMatrix(0, 0, "INV NO")
            myform.MSHFlexGrid1.set_TextMatrix(0, 1, "INV DATE")
            ' GTYPE 1 groups the rows by the product's company, so the product column is also used
            ' for the company header lines.
            If GTYPE = 1 Then
                myform.MSHFlexGrid1.set_TextMatrix(0, 2, "COMPANY / PRODUCT")
            Else
                myform.MSHFlexGrid1.set_TextMatrix(0, 2, "PRODUCT")
            End If
            myform.MSHFlexGrid1.set_TextMatrix(0, 3, "CITY / STATE / BATCH NO")
            myform.MSHFlexGrid1.set_TextMatrix(0, 4, "P NET")
            myform.MSHFlexGrid1.set_TextMatrix(0, 5, "S NET")
            myform.MSHFlexGrid1.set_TextMatrix(0, 6, "QTY+FREE+RPL")
            myform.MSHFlexGrid1.set_TextMatrix(0, 7, "P AMT")
            myform.MSHFlexGrid1.set_TextMatrix(0, 8, "S AMT")
            myform.MSHFlexGrid1.set_TextMatrix(0, 9, "LOSS AMT")
            myform.MSHFlexGrid1.set_TextMatrix(0, 10, "LOSS %")
            ' C1 stays at 10 after PARTYCOL moves on. The per-row party writes start from C1 + 1,
            ' which is the first party column.
            PARTYCOL = 10
            C1 = PARTYCOL
            ' With party detail, five columns (11 to 15) are added for party, phone, address, city
            ' and state, giving 16 in all.
            If PRTDTAIL = 1 Then
                myform.MSHFlexGrid1.Cols = PARTYCOL + 1 + 5
                PARTYCOL = PARTYCOL + 1
                myform.MSHFlexGrid1.set_TextMatrix(0, PARTYCOL, "PARTY")
                ' The width and alignment are passed as text and converted by the late-bound grid
                ' call.
                myform.MSHFlexGrid1.set_ColWidth(PARTYCOL, CStr(2400 * 1))
                myform.MSHFlexGrid1.set_ColAlignment(PARTYCOL, CStr(1))
                myform.MSHFlexGrid1.set_ColAlignmentfixed(PARTYCOL, CStr(1))
                PARTYCOL = PARTYCOL + 1
                myform.MSHFlexGrid1.set_TextMatrix(0, PARTYCOL, "PHONE")
                myform.MSHFlexGrid1.set_ColWidth(PARTYCOL, CStr(2400 * 1))
                myform.MSHFlexGrid1.set_ColAlignment(PARTYCOL, CStr(1))
                myform.MSHFlexGrid1.set_ColAlignmentfixed(PARTYCOL, CStr(1))
                PARTYCOL = PARTYCOL + 1
                myform.MSHFlexGrid1.set_TextMatrix(0, PARTYCOL, "ADDRESS")
                myform.MSHFlexGrid1.set_ColWidth(PARTYCOL, CStr(2200 * 1))
                myform.MSHFlexGrid1.set_ColAlignment(PARTYCOL, CStr(1))
                myform.MSHFlexGrid1.set_ColAlignmentfixed(PARTYCOL, CStr(1))
                PARTYCOL = PARTYCOL + 1
                myform.MSHFlexGrid1.set_TextMatrix(0, PARTYCOL, "CITY")
                myform.MSHFlexGrid1.set_ColWidth(PARTYCOL, CStr(1300 * 1))
                myform.MSHFlexGrid1.set_ColAlignment(PARTYCOL, CStr(1))
                myform.MSHFlexGrid1.set_ColAlignmentfixed(PARTYCOL, CStr(1))
                PARTYCOL = PARTYCOL + 1
                myform.MSHFlexGrid1.set_TextMatrix(0, PARTYCOL, "STATE")
                myform.MSHFlexGrid1.set_ColWidth(PARTYCOL, CStr(1300 * 1))
                myform.MSHFlexGrid1.set_ColAlignment(PARTYCOL, CStr(1))
                myform.MSHFlexGrid1.set_ColAlignmentfixed(PARTYCOL, CStr(1))
            End If

            ' A True result means the user cancelled. The connection is closed and the bar removed
            ' before anything is queried.
            If JK_Modprogress.JK_ReSetProgressbar("Product wise Loss Report...Preparing... ", "Plz Wait...", 0, 0, "", -1) = True Then
                cn.Close()
                JK_Modprogress.JK_CloseProgressbar()
                Exit Sub
            End If
            ' For GTYPE 1 the query sorts by company name first. All lines of one company then
            ' arrive together, and that is what the company header and company total logic relies
            ' on.
            If GTYPE = 1 Then
                Tgroup = " PARTY.PNAME,"
            Else
                Tgroup = ""
            End If

            ' Sale lines: each detail row carries the product, its company (the PARTY join), and
            ' the selling party (the SPARTY join). Each party comes with its address, phones and
            ' state.
            If qtype = "1" Then 'SALE
                strSql = "Select Sale.Invno As Invno, Sale.Type As Type, Sale.Invdate As Invdate, Product.Pname As Product, "
                strSql = strSql & "Saledetail.Batchno As Batchno, Stock.Netrate As Pnet, Saledetail.Netrate As Snet, "
                strSql = strSql & "Saledetail.Quantity As Qty, Saledetail.freequantity As Free, Saledetail.repqty As Repl, "
                strSql = strSql & " PARTY.PNAME As COMPANY,PARTY.address1,PARTY.address2,PARTY.CITY,PARTY.phone1,PARTY.phone2,PARTY.phone3,Statemaster.statename,"
                strSql = strSql & "SPARTY.PNAME As PARTYNAME,SPARTY.address1 AS PARTYADD1,SPARTY.address2 AS PARTYADD2,SPARTY.CITY AS PARTYCITY,"
                strSql = strSql & "SPARTY.phone1 AS PARTYPH1,SPARTY.phone2 AS PARTYPH2,SPARTY.phone3 AS PARTYPH3,STMASTER.statename AS PARTYSTATE "
                ' Stock is joined on product number alone. The WHERE clause keeps only the stock
                ' row whose batch matches the sold batch, so Pnet is that batch's net rate. Lines
                ' with no matching stock batch are dropped.
                strSql = strSql & "FROM ((((((Sale LEFT JOIN Saledetail On SALE.INVNO=SALEDETAIL.INVNO) LEFT JOIN PARTY AS SPARTY ON SALE.PCODE=SPARTY.PCODE) LEFT JOIN Product On PRODUCT.PNO1=SALEDETAIL.PNO1) LEFT JOIN Stock On STOCK.PNO1=SALEDETAIL.PNO1) LEFT JOIN PARTY On PARTY.PCODE=PRODUCT.COMPANY) LEFT JOIN STATEMASTER ON PARTY.STATECODE=STATEMASTER.STATECODE) LEFT JOIN STATEMASTER AS STMASTER ON SPARTY.STATECODE=STMASTER.STATECODE WHERE SALEDETAIL.BATCHNO=STOCK.BATCHNO"
                ' The date strings go between # delimiters as given, so they must already be in a
                ' form the database reads as dates. p_tprod1 is placed inside IN() unchanged, so
                ' it must be a comma-separated list of company codes.
                strSql = strSql & " And Sale.Invdate between # " & p_Dt1 & "# And # " & p_Dt2 & "# And PRODUCT.COMPANY In(" & p_tprod1 & ")"
                ' Within each company, lines are sorted by invoice date and then invoice number.
                ' Lines of one invoice are therefore adjacent, which the invoice-key comparison in
                ' the loop needs.
                strSql = strSql & " Order By " & Tgroup & " Sale.Invdate,Sale.Invno"
            ElseIf qtype = "2" Then 'TRANSFEROUT 
                strSql = "Select Transferout.Invno As Invno ,Transferout.Type As Type , Transferout.Invdate As Invdate , Product.Pname As Product , "
                strSql = strSql & "Transferoutdetail.Batchno As Batchno , Stock.Netrate As Pnet , Transferoutdetail.Netrate As Snet , "
                strSql = strSql & "Transferoutdetail.Quantity As Qty , Transferoutdetail.freequantity As Free,Transferoutdetail.repqty As Repl, "
                strSql = strSql & " PARTY.PNAME As COMPANY,PARTY.address1,PARTY.address2,PARTY.CITY,PARTY.phone1,PARTY.phone2,PARTY.phone3,Statemaster.statename,"
                strSql = strSql & "SPARTY.PNAME As PARTYNAME,SPARTY.address1 AS PARTYADD1,SPARTY.address2 AS PARTYADD2,SPARTY.CITY AS PARTYCITY,"
                strSql = strSql & "SPARTY.phone1 AS PARTYPH1,SPARTY.phone2 AS PARTYPH2,SPARTY.phone3 AS PARTYPH3,STMASTER.statename AS PARTYSTATE "
                strSql = strSql & "FROM ((((((Transferout LEFT JOIN Transferoutdetail On TRANSFEROUTDETAIL.INVNO=TRANSFEROUT.INVNO) LEFT JOIN PARTY AS SPARTY ON TRANSFEROUT.PCODE=SPARTY.PCODE) LEFT JOIN Product On PRODUCT.PNO1=TRANSFEROUTDETAIL.PNO1) LEFT JOIN Stock On STOCK.PNO1=TRANSFEROUTDETAIL.PNO1) LEFT JOIN PARTY On PARTY.PCODE=PRODUCT.COMPANY) LEFT JOIN STATEMASTER ON PARTY.STATECODE=STATEMASTER.STATECODE) LEFT JOIN STATEMASTER AS STMASTER ON SPARTY.STATECODE=STMASTER.STATECODE Where Transferoutdetail.Batchno = Stock.Batchno"
                strSql = strSql & " And Transferout.Invdate between # " & p_Dt1 & "# And # " & p_Dt2 & "# And PRODUCT.COMPANY In(" & p_tprod1 & ")"
                strSql = strSql & " Order By " & Tgroup & " Transferout.Invdate,Transferout.Invno"
            ElseIf qtype = "3" Then 'SALE + TRANSFEROUT 
                ' After a UNION the ORDER BY can only name output columns, so the company sort
                ' uses the alias company instead of PARTY.PNAME.
                If GTYPE = 1 Then
                    Tgroup = " company,"
                Else
                    Tgroup = ""
                End If
                Ttot = 0
                dr1 = "Select Sale.Invno As Invno, Sale.Type As Type, Sale.Invdate As Invdate, Product.Pname As Product, "
                dr1 = dr1 & "Saledetail.Batchno As Batchno, Stock.Netrate As Pnet, Saledetail.Netrate As Snet, "
                dr1 = dr1 & "Saledetail.Quantity As Qty, Saledetail.freequantity As Free, Saledetail.repqty As Repl, "
                dr1 = dr1 & " PARTY.PNAME As COMPANY,PARTY.address1,PARTY.address2,PARTY.CITY,PARTY.phone1,PARTY.phone2,PARTY.phone3,Statemaster.statename,"
                dr1 = dr1 & "SPARTY.PNAME As PARTYNAME,SPARTY.address1 AS PARTYADD1,SPARTY.address2 AS PARTYADD2,SPARTY.CITY AS PARTYCITY,"
                dr1 = dr1 & "SPARTY.phone1 AS PARTYPH1,SPARTY.phone2 AS PARTYPH2,SPARTY.phone3 AS PARTYPH3,STMASTER.statename AS PARTYSTATE "
                dr1 = dr1 & "FROM ((((((Sale LEFT JOIN Saledetail On SALE.INVNO=SALEDETAIL.INVNO) LEFT JOIN PARTY AS SPARTY ON SALE.PCODE=SPARTY.PCODE) LEFT JOIN Product On PRODUCT.PNO1=SALEDETAIL.PNO1) LEFT JOIN Stock On STOCK.PNO1=SALEDETAIL.PNO1) LEFT JOIN PARTY On PARTY.PCODE=PRODUCT.COMPANY) LEFT JOIN STATEMASTER ON PARTY.STATECODE=STATEMASTER.STATECODE) LEFT JOIN STATEMASTER AS STMASTER ON SPARTY.STATECODE=STMASTER.STATECODE WHERE SALEDETAIL.BATCHNO=STOCK.BATCHNO"
                dr1 = dr1 & " And Sale.Invdate between # " & p_Dt1 & "# And # " & p_Dt2 & "# And PRODUCT.COMPANY In(" & p_tprod1 & ")"
                str2 = "Select Transferout.Invno As Invno ,Transferout.Type As Type , Transferout.Invdate As Invdate , Product.Pname As Product , "
                str2 = str2 & "Transferoutdetail.Batchno As Batchno , Stock.Netrate As Pnet , Transferoutdetail.Netrate As Snet , "
                str2 = str2 & "Transferoutdetail.Quantity As Qty , Transferoutdetail.freequantity As Free,Transferoutdetail.repqty As Repl, "
                str2 = str2 & " PARTY.PNAME As COMPANY,PARTY.address1,PARTY.address2,PARTY.CITY,PARTY.phone1,PARTY.phone2,PARTY.phone3,Statemaster.statename,"
                str2 = str2 & "SPARTY.PNAME As PARTYNAME,SPARTY.address1 AS PARTYADD1,SPARTY.address2 AS PARTYADD2,SPARTY.CITY AS PARTYCITY,"
                str2 = str2 & "SPARTY.phone1 AS PARTYPH1,SPARTY.phone2 AS PARTYPH2,SPARTY.phone3 AS PARTYPH3,STMASTER.statename AS PARTYSTATE "
                str2 = str2 & "FROM ((((((Transferout LEFT JOIN Transferoutdetail On TRANSFEROUTDETAIL.INVNO=TRANSFEROUT.INVNO) LEFT JOIN PARTY AS SPARTY ON TRANSFEROUT.PCODE=SPARTY.PCODE) LEFT JOIN Product On PRODUCT.PNO1=TRANSFEROUTDETAIL.PNO1) LEFT JOIN Stock On STOCK.PNO1=TRANSFEROUTDETAIL.PNO1) LEFT JOIN PARTY On PARTY.PCODE=PRODUCT.COMPANY) LEFT JOIN STATEMASTER ON PARTY.STATECODE=STATEMASTER.STATECODE) LEFT JOIN STATEMASTER AS STMASTER ON SPARTY.STATECODE=STMASTER.STATECODE Where Transferoutdetail.Batchno = Stock.Batchno"
                str2 = str2 & " And Transferout.Invdate between # " & p_Dt1 & "# And # " & p_Dt2 & "# And PRODUCT.COMPANY In(" & p_tprod1 & ")"

                ' Union All keeps every line from both halves. This works because both selects
                ' list the same columns in the same order, and the ORDER BY applies to the
                ' combined result.
                strSql = dr1 & " Union All " & str2 & " Order By " & Tgroup & " Invdate,Invno"
            End If
            Rs = Nothing
            ' A static cursor gives a real RecordCount, which the empty check below depends on.
            Rs = New ADODB.Recordset
            Rs.Open(strSql, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            tprevrec = Rs.RecordCount
            ' A second cancel check, made once the query has run.
            If JK_Modprogress.JK_ReSetProgressbar("Product wise Loss Report...Preparing... ", "Plz Wait...", 0, 0, "", -1) = True Then
                Rs.Close()
                cn.Close()
                JK_Modprogress.JK_CloseProgressbar()
                Exit Sub
            Else
                If tprevrec > 0 Then
                    totrec = Rs.RecordCount
                    ' One pass over the result. Only lines sold below their purchase value are
                    ' written to the grid, but every line is checked for a company change when
                    ' grouping.
                    Do While Rs.EOF <> True
                        ' Cancel is polled before each record, and again after it.
                        If JK_Modprogress.JK_ReSetProgressbar("Product wise Loss Report...Preparing... ", "Plz Wait...", 0, 0, "", -1) = True Then
                            Rs.Close()
                            cn.Close()
                            JK_Modprogress.JK_CloseProgressbar()
                            Exit Sub
                        End If
                        If GTYPE = 1 Then
                            ' Company of this line, compared with the company of the open group.
                            Tygroup = Rs.Fields("COMPANY").Value

                            ' Names differ in case only, so this is the same variable as Tgroup.
                            ' On the first record it still holds the ORDER BY text, so the first
                            ' company always opens a group.
                            If tygroup <> tgroup Then
                                ' The previous company gets a C TOTAL only if it had at least one
                                ' loss line; a company whose lines all showed no loss gets none.
                                If VB.Val(l) > 0 Then
                                    rowcount = rowcount + 1
                                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                    myform.MSHFlexGrid1.row = rowcount
                                    myform.MSHFlexGrid1.col = 2
                                    ' Bold applies to the cell chosen by the row and col settings
                                    ' just above, so both are set before each styled cell.
                                    myform.MSHFlexGrid1.cellfontbold = True
                                    myform.MSHFlexGrid1.set_TextMatrix(rowcount, 2, "C TOTAL : ")

                                    myform.MSHFlexGrid1.row = rowcount
                                    myform.MSHFlexGrid1.col = 6
                                    myform.MSHFlexGrid1.cellfontbold = True
                                    ' The company quantity totals are joined unformatted, in the
                                    ' same q+f+r shape as the line rows.
                                    myform.MSHFlexGrid1.set_TextMatrix(rowcount, 6, TPArr(4) & "+" & TPArr(5) & "+" & TPArr(6))
                                    myform.MSHFlexGrid1.row = rowcount
                                    myform.MSHFlexGrid1.col = 7
                                    myform.MSHFlexGrid1.cellfontbold = True
                                    myform.MSHFlexGrid1.set_TextMatrix(rowcount, 7, VB6.Format(TPArr(7), "########0.00"))

                                    myform.MSHFlexGrid1.row = rowcount
                                    myform.MSHFlexGrid1.col = 8
                                    myform.MSHFlexGrid1.cellfontbold = True
                                    myform.MSHFlexGrid1.set_TextMatrix(rowcount, 8, VB6.Format(TPArr(8), "########0.00"))
                                    myform.MSHFlexGrid1.row = rowcount
                                    myform.MSHFlexGrid1.col = 9
                                    myform.MSHFlexGrid1.cellfontbold = True
                                    myform.MSHFlexGrid1.set_TextMatrix(rowcount, 9, VB6.Format(TPArr(9), "########0.00"))
                                    ' Company loss percent. For example, a loss of -30 on a
                                    ' purchase total of 200 gives -15. The cell is written only
                                    ' when the purchase total is nonzero, so a zero base leaves it
                                    ' blank.
                                    TPArr(10) = VB.Val(TPArr(9)) / VB.Val(TPArr(7)) * 100
                                    myform.MSHFlexGrid1.row = rowcount
                                    myform.MSHFlexGrid1.col = 10
                                    myform.MSHFlexGrid1.cellfontbold = True
                                    If Not IsDBNull(TPArr(10)) And Val(TPArr(7)) <> 0 Then myform.MSHFlexGrid1.set_TextMatrix(rowcount, 10, Format(TPArr(10), "########0.00"))
                                    ' The extra row puts a blank row between this total and the
                                    ' next company's header.
                                    rowcount = rowcount + 1
                                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                End If

                                ' Clears the company totals and loss-line count before the new
                                ' company's header is written.
                                TPArr(5) = 0
                                TPArr(4) = 0
                                TPArr(6) = 0
                                TPArr(7) = 0
                                TPArr(8) = 0
                                TPArr(9) = 0
                                TPArr(10) = 0
                                l = 0
                                ' The company header takes three rows: name and city, then ADD1
                                ' and state, then ADD2 and phone. The grid's row count is raised
                                ' ahead of rowcount, so every write lands in an existing row.
                                rowcount = rowcount + 1
                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                                myform.MSHFlexGrid1.Row = rowcount
                                myform.MSHFlexGrid1.Col = 2
                                ' Yellow marks the company name cell so the group start is easy to
                                ' see.
                                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                                myform.MSHFlexGrid1.set_TextMatrix(rowcount, 2, "{C}" & Tygroup)
                                tgroup = Tygroup
                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                                ' A missing city is shown as a bare "CITY:" on yellow. A present
                                ' city is written without colour.
                                If IsDBNull(Rs.Fields("CITY").Value) = True Then
                                    myform.MSHFlexGrid1.Row = rowcount
                                    myform.MSHFlexGrid1.Col = 3
                                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                                    myform.MSHFlexGrid1.set_TextMatrix(rowcount, 3, "CITY:")
                                Else
                                    myform.MSHFlexGrid1.Row = rowcount
                                    myform.MSHFlexGrid1.Col = 3
                                    myform.MSHFlexGrid1.set_TextMatrix(rowcount, 3, "CITY:" & Rs.Fields.Item("CITY").Value.ToString)
                                End If
                                rowcount = rowcount + 1
                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                                If IsDBNull(Rs.Fields("address1").Value) = True Then
                                    myform.MSHFlexGrid1.Row = rowcount
                                    myform.MSHFlexGrid1.Col = 2
                                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                                    myform.MSHFlexGrid1.set_TextMatrix(rowcount, 2, "ADD1:")
                                Else
                                    myform.MSHFlexGrid1.Row = rowcount
                                    myform.MSHFlexGrid1.Col = 2
                                    myform.MSHFlexGrid1.set_TextMatrix(rowcount, 2, "ADD1:" & Rs.Fields.Item("address1").Value.ToString)
                                End If
                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                                ' State shares the second header row with address 1, in the next
                                ' column.
                                If IsDBNull(Rs.Fields("STATENAME").Value) = True Then
                                    myform.MSHFlexGrid1.Row = rowcount
                                    myform.MSHFlexGrid1.Col = 3
                                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                                    myform.MSHFlexGrid1.set_TextMatrix(rowcount, 3, "STATE:")
                                Else
                                    myform.MSHFlexGrid1.Row = rowcount
                                    myform.MSHFlexGrid1.Col = 3
                                    myform.MSHFlexGrid1.set_TextMatrix(rowcount, 3, "STATE:" & Rs.Fields.Item("STATENAME").Value.ToString)
                                End If
                                rowcount = rowcount + 1

                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                                myform.MSHFlexGrid1.Row = rowcount
                                myform.MSHFlexGrid1.Col = 2
                                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                                If IsDBNull(Rs.Fields("address2").Value) = True Then
                                    myform.MSHFlexGrid1.set_TextMatrix(rowcount, 2, "ADD2:")
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(rowcount, 2, "ADD2:" & Rs.Fields.Item("address2").Value.ToString)
                                End If

                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                myform.MSHFlexGrid1.Row = rowcount
                                myform.MSHFlexGrid1.Col = 3
                                myform.MSHFlexGrid1.CellBackColor = Color.Yellow

                                ' "PHONE:" is left bare only when all three phones are null.
                                ' Otherwise all three are joined, and a null one shows as empty
                                ' text because DBNull converts to an empty string.
                                If IsDBNull(Rs.Fields("phone1").Value) = True And IsDBNull(Rs.Fields("phone2").Value) = True And IsDBNull(Rs.Fields("phone3").Value) = True Then
                                    myform.MSHFlexGrid1.set_TextMatrix(rowcount, 3, "PHONE:")
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(rowcount, 3, "PHONE:" & Rs.Fields.Item("phone1").Value.ToString & ", PH2:" & Rs.Fields.Item("phone2").Value.ToString & ", PH3:" & Rs.Fields.Item("phone3").Value.ToString)
                                End If
                            End If
                            comname = Rs.Fields("COMPANY").Value
                        End If
                        ' Nulls count as zero here, so a line with no rate or quantity gets zero
                        ' values and does not pass the loss test.
                        pnet = IIf(IsDBNull(Rs.Fields("Pnet").Value), 0, Rs.Fields("Pnet").Value)
                        snet = IIf(IsDBNull(Rs.Fields("Snet").Value), 0, Rs.Fields("Snet").Value)
                        tqty = IIf(IsDBNull(Rs.Fields("Qty").Value), 0, Rs.Fields("Qty").Value)
                        ' Purchase value is purchase net rate times quantity, and sale value is
                        ' sale net rate times quantity. Free and replacement quantities carry no
                        ' value.
                        Tpamt = (CStr(IIf(IsDBNull(pnet) = True, 0, pnet)) * VB.Val(tqty))
                        Tsamt = VB.Val(snet) * VB.Val(tqty)

                        ' Only loss lines are shown. For example, Pnet 12.5, Snet 10 and Qty 4
                        ' give 50 against 40, so the line is written. A line sold at or above its
                        ' purchase value is not written and is left out of all totals.
                        If VB.Val(Tsamt) < VB.Val(Tpamt) Then

                            ' Each loss line takes a new grid row.
                            rowcount = rowcount + 1
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            ' Type and invoice number are read null-safe, so the key below is
                            ' built even when one is missing.
                            If Rs.Fields("Type").Value.ToString <> "" Then
                                tType = Rs.Fields("Type").Value
                            Else
                                tType = ""
                            End If

                            If Rs.Fields("Invno").Value.ToString <> "" Then
                                tinvno = Rs.Fields("Invno").Value
                            Else
                                tinvno = ""
                            End If

                            ' The key joins type and number, so the same number under sale and
                            ' transfer-out types counts as two invoices. Because it always
                            ' contains "-", it never equals the initial empty key.
                            ttinvno = tType & "-" & tinvno


                            ' The comparison ignores case. A new key closes the previous invoice
                            ' and opens this one on the current row.
                            If UCase(ttinvno) <> UCase(ttempinvno) Then
                                ' An invoice total is written only when the previous invoice had
                                ' more than one loss line, since a single line's total would
                                ' repeat that line. The total takes the row just added, and the
                                ' new invoice moves down one row.
                                If Val(K1) > 1 Then
                                    myform.MSHFlexGrid1.row = rowcount
                                    myform.MSHFlexGrid1.col = 2
                                    myform.MSHFlexGrid1.cellfontbold = True
                                    myform.MSHFlexGrid1.set_TextMatrix(rowcount, 2, "TOTAL : ")

                                    myform.MSHFlexGrid1.row = rowcount
                                    myform.MSHFlexGrid1.col = 6
                                    myform.MSHFlexGrid1.cellfontbold = True
                                    myform.MSHFlexGrid1.set_TextMatrix(rowcount, 6, CStr(Val(totqty)) & "+" & CStr(Val(totfr)) & "+" & CStr(Val(totrp)))
                                    myform.MSHFlexGrid1.row = rowcount
                                    myform.MSHFlexGrid1.col = 7
                                    myform.MSHFlexGrid1.cellfontbold = True
                                    myform.MSHFlexGrid1.set_TextMatrix(rowcount, 7, VB6.Format(tamt, "########0.00"))

                                    myform.MSHFlexGrid1.row = rowcount
                                    myform.MSHFlexGrid1.col = 8
                                    myform.MSHFlexGrid1.cellfontbold = True
                                    myform.MSHFlexGrid1.set_TextMatrix(rowcount, 8, VB6.Format(totSamt, "########0.00"))
                                    myform.MSHFlexGrid1.row = rowcount
                                    myform.MSHFlexGrid1.col = 9
                                    myform.MSHFlexGrid1.cellfontbold = True
                                    myform.MSHFlexGrid1.set_TextMatrix(rowcount, 9, VB6.Format(TotZamt, "########0.00"))
                                    ' Invoice loss percent, loss over purchase value. For example,
                                    ' -10 over 50 gives -20. As with the other totals, it is
                                    ' written only when the purchase value is nonzero.
                                    Lper = VB.Val(TotZamt) / VB.Val(tamt) * 100
                                    myform.MSHFlexGrid1.row = rowcount
                                    myform.MSHFlexGrid1.col = 10
                                    myform.MSHFlexGrid1.cellfontbold = True
                                    If Not IsDBNull(Lper) And Val(tamt) <> 0 Then myform.MSHFlexGrid1.set_TextMatrix(rowcount, 10, VB6.Format(Lper, "########0.00"))

                                    rowcount = rowcount + 1
                                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                End If
                                ' Invoice number and date are shown only on the first loss line of
                                ' each invoice; later lines of the same invoice leave these
                                ' columns empty.
                                myform.MSHFlexGrid1.set_TextMatrix(rowcount, 0, ttinvno)
                                myform.MSHFlexGrid1.set_TextMatrix(rowcount, 1, VB6.Format(Rs.Fields("Invdate").Value, "dd/MM/yy"))
                                ' Per-invoice totals and the loss-line count restart for the new
                                ' invoice.
                                K1 = 0
                                totqty = 0
                                totfr = 0
                                totrp = 0
                                Tamt = 0
                                TotSamt = 0
                                TotZamt = 0
                                ' K counts invoices that had at least one loss line, and it
                                ' decides whether the grand total appears.
                                K = VB.Val(K) + 1
                            End If

                            ' Stored for the next loss line's comparison. Lines that are not
                            ' losses never change it.
                            ttempinvno = tType & "-" & tinvno

                            myform.MSHFlexGrid1.set_TextMatrix(rowcount, 2, Rs.Fields("Product").Value)
                            myform.MSHFlexGrid1.set_TextMatrix(rowcount, 3, Rs.Fields("Batchno").Value)
                            myform.MSHFlexGrid1.set_TextMatrix(rowcount, 4, VB6.Format(Rs.Fields("Pnet").Value, "########0.00"))
                            ' The rates are re-read from the fields for the totals. A null here
                            ' becomes zero, through Val, in the arithmetic below.
                            pnet = Rs.Fields("Pnet").Value
                            myform.MSHFlexGrid1.set_TextMatrix(rowcount, 5, VB6.Format(Rs.Fields("Snet").Value, "########0.00"))
                            snet = Rs.Fields("Snet").Value
                            ' An empty quantity keeps the value set before the loss test, which
                            ' was already zero for a null.
                            If CStr(Rs.Fields("Qty").Value).ToString <> "" Then tqty = Rs.Fields("Qty").Value
                            If Rs.Fields("Free").Value.ToString <> "" Then tfree = Rs.Fields("Free").Value Else tfree = 0
                            If Rs.Fields("Repl").Value.ToString <> "" Then trepl = Rs.Fields("Repl").Value Else trepl = 0
                            ' Quantity, free and replacement are shown as one text, for example
                            ' "4+1+0".
                            str1 = (CStr(VB.Val(tqty)) & "+" & CStr(VB.Val(tfree)) & "+" & CStr(VB.Val(trepl)))
                            myform.MSHFlexGrid1.set_TextMatrix(rowcount, 6, str1)
                            ' Each quantity feeds both the per-invoice and the grand totals.
                            totqty = VB.Val(totqty) + VB.Val(tqty)
                            Totq = VB.Val(Totq) + VB.Val(tqty)
                            totfr = VB.Val(totfr) + VB.Val(tfree)
                            Totf = VB.Val(Totf) + VB.Val(tfree)
                            totrp = VB.Val(totrp) + VB.Val(trepl)
                            TotRepl = VB.Val(TotRepl) + VB.Val(trepl)
                            ' Worked example: Pnet 12.5 and Qty 4 give Tpamt 50; Snet 10 gives
                            ' Tsamt 40; loss is 40 - 50 = -10; RowLper is -10 / 50 * 100 = -20.
                            Tpamt = VB.Val(pnet) * VB.Val(tqty)
                            Tamt = VB.Val(Tamt) + VB.Val(Tpamt)
                            Totpnet = VB.Val(Totpnet) + VB.Val(Tpamt)
                            Tsamt = VB.Val(snet) * VB.Val(tqty)
                            TotSamt = VB.Val(TotSamt) + VB.Val(Tsamt)
                            Totsnet = VB.Val(Totsnet) + VB.Val(Tsamt)
                            loss = VB.Val(Tsamt) - VB.Val(Tpamt)
                            TotLoss = VB.Val(TotLoss) + VB.Val(loss)
                            TotZamt = VB.Val(TotZamt) + VB.Val(loss)
                            RowLper = VB.Val(loss) / VB.Val(Tpamt) * 100

                            myform.MSHFlexGrid1.set_TextMatrix(rowcount, 7, VB6.Format(Tpamt, "########0.00"))
                            myform.MSHFlexGrid1.set_TextMatrix(rowcount, 8, VB6.Format(Tsamt, "########0.00"))
                            myform.MSHFlexGrid1.set_TextMatrix(rowcount, 9, VB6.Format(loss, "########0.00"))
                            myform.MSHFlexGrid1.set_TextMatrix(rowcount, 10, VB6.Format(RowLper, "########0.00"))

                            ' The same line values are also added to the current company's totals
                            ' in TPArr.
                            TPArr(4) = TPArr(4) + VB.Val(tqty)
                            TPArr(5) = TPArr(5) + VB.Val(tfree)
                            TPArr(6) = TPArr(6) + VB.Val(trepl)
                            TPArr(7) = TPArr(7) + Tpamt
                            TPArr(8) = TPArr(8) + Tsamt
                            TPArr(9) = TPArr(9) + loss

                            '//////////////PARTY ADDRESS PRINTING 01-02-2012 /////////////

                            If PRTDTAIL = 1 Then

                                ' The party columns begin one past C1, in the same order as their
                                ' headers: name, phones, address, city, state. Null parts become
                                ' empty text.
                                trowno = C1
                                trowno = trowno + 1
                                myform.MSHFlexGrid1.set_TextMatrix(rowcount, trowno, Rs.Fields.Item("PARTYNAME").Value.ToString)
                                trowno = trowno + 1
                                myform.MSHFlexGrid1.set_TextMatrix(rowcount, trowno, Rs.Fields.Item("PARTYPH1").Value.ToString & ", PH2:" & Rs.Fields.Item("PARTYPH2").Value.ToString & ", PH3:" & Rs.Fields.Item("PARTYPH3").Value.ToString)
                                trowno = trowno + 1
                                myform.MSHFlexGrid1.set_TextMatrix(rowcount, trowno, Rs.Fields.Item("PARTYADD1").Value.ToString & ", ADD2:" & Rs.Fields.Item("PARTYADD2").Value.ToString)
                                trowno = trowno + 1
                                myform.MSHFlexGrid1.set_TextMatrix(rowcount, trowno, Rs.Fields.Item("PARTYCITY").Value.ToString)
                                trowno = trowno + 1
                                myform.MSHFlexGrid1.set_TextMatrix(rowcount, trowno, Rs.Fields.Item("PARTYSTATE").Value.ToString)
                            End If

                            ''''''************************ 01-02-2012 END *************************************

                            K1 = VB.Val(K1) + 1
                            ' l counts loss lines in the current company, which decides whether
                            ' that company gets a C TOTAL.
                            l = l + 1
                        End If
                        ' Second cancel check for this record, made after its row is written.
                        If JK_Modprogress.JK_ReSetProgressbar("Product wise Loss Report...Preparing... ", "Plz Wait...", 0, 0, "", -1) = True Then
                            Rs.Close()
                            cn.Close()
                            JK_Modprogress.JK_CloseProgressbar()
                            Exit Sub
                        End If
                        Rs.MoveNext()
                    Loop
                    ' The last invoice's total, as the loop writes each earlier one when the next begins.
                    If VB.Val(K1) > 1 Then
                        ' Unlike the totals written inside the loop, this one goes on a freshly
                        ' added row.
                        rowcount = rowcount + 1
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.row = rowcount
                        myform.MSHFlexGrid1.col = 2
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(rowcount, 2, "TOTAL : ")
                        myform.MSHFlexGrid1.col = 6
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(rowcount, 6, CStr(Val(totqty)) & "+" & CStr(Val(totfr)) & "+" & CStr(Val(totrp)))
                        myform.MSHFlexGrid1.col = 7
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(rowcount, 7, VB6.Format(Tamt, "########0.00"))
                        myform.MSHFlexGrid1.col = 8
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(rowcount, 8, VB6.Format(TotSamt, "########0.00"))
                        myform.MSHFlexGrid1.col = 9
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(rowcount, 9, VB6.Format(TotZamt, "########0.00"))
                        ' Same loss-over-purchase percent as the in-loop invoice total, left blank
                        ' when the purchase value is zero.
                        Lper = VB.Val(TotZamt) / VB.Val(Tamt) * 100
                        myform.MSHFlexGrid1.col = 10
                        myform.MSHFlexGrid1.cellfontbold = True
                        If Not IsDBNull(Lper) And Val(Tamt) <> 0 Then myform.MSHFlexGrid1.set_TextMatrix(rowcount, 10, VB6.Format(Lper, "########0.00"))
                    End If
                    ' The loop writes a company total only when the next company starts, so the
                    ' last company's total is written here.
                    If GTYPE = 1 Then
                        If VB.Val(l) > 0 Then
                            rowcount = rowcount + 1
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.row = rowcount
                            myform.MSHFlexGrid1.col = 2
                            myform.MSHFlexGrid1.cellfontbold = True
                            myform.MSHFlexGrid1.set_TextMatrix(rowcount, 2, "C TOTAL : ")

                            myform.MSHFlexGrid1.row = rowcount
                            myform.MSHFlexGrid1.col = 6
                            myform.MSHFlexGrid1.cellfontbold = True
                            myform.MSHFlexGrid1.set_TextMatrix(rowcount, 6, TPArr(4) & "+" & TPArr(5) & "+" & TPArr(6))
                            myform.MSHFlexGrid1.row = rowcount
                            myform.MSHFlexGrid1.col = 7
                            myform.MSHFlexGrid1.cellfontbold = True
                            myform.MSHFlexGrid1.set_TextMatrix(rowcount, 7, VB6.Format(TPArr(7), "########0.00"))

                            myform.MSHFlexGrid1.row = rowcount
                            myform.MSHFlexGrid1.col = 8
                            myform.MSHFlexGrid1.cellfontbold = True
                            myform.MSHFlexGrid1.set_TextMatrix(rowcount, 8, VB6.Format(TPArr(8), "########0.00"))
                            myform.MSHFlexGrid1.row = rowcount
                            myform.MSHFlexGrid1.col = 9
                            myform.MSHFlexGrid1.cellfontbold = True
                            myform.MSHFlexGrid1.set_TextMatrix(rowcount, 9, VB6.Format(TPArr(9), "########0.00"))
                            myform.MSHFlexGrid1.row = rowcount
                            myform.MSHFlexGrid1.col = 10
                            myform.MSHFlexGrid1.cellfontbold = True
                            ' The percent is recomputed from the last company's totals, with the
                            ' same nonzero guard on the purchase total.
                            TPArr(10) = VB.Val(TPArr(9)) / VB.Val(TPArr(7)) * 100
                            myform.MSHFlexGrid1.row = rowcount
                            myform.MSHFlexGrid1.col = 10
                            myform.MSHFlexGrid1.cellfontbold = True
                            If Not IsDBNull(TPArr(10)) And Val(TPArr(7)) <> 0 Then myform.MSHFlexGrid1.set_TextMatrix(rowcount, 10, Format(TPArr(10), "########0.00"))
                            rowcount = rowcount + 1
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                        End If
                    End If
                    ' State 1 is the ADO open state. The recordset is closed only if it is still
                    ' open, then released.
                    If Not IsNothing(Rs) Then
                        If Rs.State = 1 Then
                            Rs.Close()
                        End If
                        Rs = Nothing
                    End If
                End If
            End If

            ' A grand total appears only when more than one invoice had a loss line. The grand
            ' totals collect every loss line, across all companies and invoices.
            If K > 1 Then
                ' The row count is raised twice and the last row is written. For example, with 20
                ' rows the grid grows to 22 and row 21 holds the total, leaving row 20 blank above
                ' it.
                rowcount = CInt(myform.MSHFlexGrid1.Rows)
                myform.MSHFlexGrid1.Rows = rowcount + 1
                rowcount = CInt(myform.MSHFlexGrid1.Rows)
                myform.MSHFlexGrid1.Rows = rowcount + 1
                myform.MSHFlexGrid1.row = rowcount
                myform.MSHFlexGrid1.col = 2
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(rowcount, 2, "GRAND TOTAL : ")

                myform.MSHFlexGrid1.row = rowcount
                myform.MSHFlexGrid1.col = 6
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(rowcount, 6, CStr(Val(Totq)) & "+" & CStr(Val(Totf)) & "+" & CStr(Val(TotRepl)))
                myform.MSHFlexGrid1.row = rowcount
                myform.MSHFlexGrid1.col = 7
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(rowcount, 7, VB6.Format(Totpnet, "########0.00"))

                myform.MSHFlexGrid1.row = rowcount
                myform.MSHFlexGrid1.col = 8
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(rowcount, 8, VB6.Format(Totsnet, "########0.00"))
                myform.MSHFlexGrid1.row = rowcount
                myform.MSHFlexGrid1.col = 9
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(rowcount, 9, VB6.Format(TotLoss, "########0.00"))
                myform.MSHFlexGrid1.row = rowcount
                myform.MSHFlexGrid1.col = 10
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                ' Grand loss percent, total loss over total purchase value, written only when the
                ' purchase total is nonzero.
                Totsp = VB.Val(TotLoss) / VB.Val(Totpnet) * 100
                If Not IsDBNull(Totsp) And Val(Totpnet) <> 0 Then myform.MSHFlexGrid1.set_TextMatrix(rowcount, 10, VB6.Format(Totsp, "########0.00"))
            End If
            ' One more trailing row is added after the report body.
            rowcount = CInt(myform.MSHFlexGrid1.Rows)
            myform.MSHFlexGrid1.Rows = rowcount + 1
            If myform.MSHFlexGrid1.Rows > 1 Then
                ' Fixing the first column keeps the invoice number visible when the grid scrolls
                ' sideways.
                myform.MSHFlexGrid1.Fixedcols = 1
            Else
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                myform.MSHFlexGrid1.Fixedcols = 1
            End If

            ' Logs the report caption and at most the first 200 characters of the heading under
            ' the login operator.
            WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
            If letterformat = 0 Then
                myform.Show()
            Else
                myform.Hide()
            End If
            ' The progress bar is removed only after the grid is complete and the form has been
            ' shown or hidden.
            JK_Modprogress.JK_CloseProgressbar()

        End With
        cn.Close()
        Rs = Nothing
        ' Forcing a collection lets the runtime release the dropped ADODB COM objects sooner
        ' instead of waiting for a later collection.
        System.GC.Collect()
    End Sub
End Class
