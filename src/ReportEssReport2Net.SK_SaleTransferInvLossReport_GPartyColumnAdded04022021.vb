Imports System.Drawing
Imports ADODB
Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Lists each sale or transfer-out line in the date range whose selling net value is below its
    ''' purchase net value. The lines go into myform.MSHFlexGrid1, grouped by invoice and, when
    ''' GTYPE is 1, by company, with invoice, company and grand totals. qtype "1" reads sales, "2"
    ''' reads transfers out and "3" reads both. p_Dt1 and p_Dt2 go into month-first #...# literals,
    ''' and p_tprod1 is a comma list of company codes placed inside IN(...).
    ''' </summary>
    Sub SK_SaleTransferInvLossReport_GPartyColumnAdded04022021(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As String, ByVal p_tprod1 As Object, ByVal GTYPE As Integer, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' A failing statement is skipped and the next one runs, so a read that fails leaves its
        ' target variable holding its earlier value and the report carries on.
        On Error Resume Next
        Dim ERR As New clsPmsErrorLog
        Dim LocalMsg As String
        Dim Cons As New ADODB.Connection
        ' This connection serves the single query below and is closed either on cancel or at the
        ' end.
        Cons.Open(constring)
        Dim i, temppage, ChkRows, RSNO, DataRows, CCNT, tt As Integer
        Dim tstr, SQLs1, SQLs2, chk, CHK1, chk2, ChkCompany, Ttnet As String
        Dim tcnt, tcnt2 As Long
        Dim Tqty As Double, Tfree As Double, Trepl As Double
        Dim ITQty, ITFree, ITRepl As Double
        Dim TPNet, TSNet, TLOSS, BPNet, BSNet, CPNet, PLNT, LOSSPER, GLOSSPER As Double
        Dim Tpamt, Tsamt, TLAMT As Double
        Dim BTQty, BTFree, BTRepl, BTPNET, BTsamt As Double
        Dim IN_CHK, CHK3 As String
        ' Only slots 4 to 10 are used, as running totals for the current company. Slots 4, 5 and 6
        ' hold quantity, free and replacement, and slots 7 to 10 match grid columns 7 to 10.
        Dim GTotals(10) As Double
        Dim j As New ADODB.Recordset

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)

        myform.Label3.Text = "Analysis Profit, Product wise Loss Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Text = "|| Profit Analysis, Product Wise Loss Report ||"

        ' letterformat 0 shows the form on screen; any other value keeps it hidden while the grid
        ' is filled.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        With myform
            i = 1
            ' Row 0 is the fixed header. i starts at 1, and each writer below adds one to both i
            ' and Rows before writing, so i stays equal to Rows - 1 and row 1 stays blank.
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(11)
            .mshflexgrid1.fixedrows = 1

            ' Widths are in twips. Column 2 is the widest because it holds product names, company
            ' headings and total captions.
            .MSHFlexGrid1.set_ColWidth(0, 1300)
            .MSHFlexGrid1.set_ColWidth(1, 1100)
            .MSHFlexGrid1.set_ColWidth(2, 2500)
            .MSHFlexGrid1.set_ColWidth(3, 1000)
            .MSHFlexGrid1.set_ColWidth(4, 1000)
            .MSHFlexGrid1.set_ColWidth(5, 1000)
            .MSHFlexGrid1.set_ColWidth(6, 1650)
            .MSHFlexGrid1.set_ColWidth(7, 1500)
            .MSHFlexGrid1.set_ColWidth(8, 1500)
            .MSHFlexGrid1.set_ColWidth(9, 1300)
            .MSHFlexGrid1.set_ColWidth(10, 1200)

            ' Alignment 1 is left-centre for text columns 0 to 3, and 7 is right-centre for
            ' numeric columns 4 to 10. Each is set for both header and data cells.
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(0, 1)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(1, 1)
            .MSHFlexGrid1.set_ColAlignment(2, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(2, 1)
            .MSHFlexGrid1.set_ColAlignment(3, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(3, 1)
            .MSHFlexGrid1.set_ColAlignment(4, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(4, 7)
            .MSHFlexGrid1.set_ColAlignment(5, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(5, 7)
            .MSHFlexGrid1.set_ColAlignment(6, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(6, 7)
            .MSHFlexGrid1.set_ColAlignment(7, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(7, 7)
            .MSHFlexGrid1.set_ColAlignment(8, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(8, 7)
            .MSHFlexGrid1.set_ColAlignment(9, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(9, 7)
            .MSHFlexGrid1.set_ColAlignment(10, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(10, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 0, "INV NO")
            .MSHFlexGrid1.set_TextMatrix(0, 1, "INV DATE")
            .MSHFlexGrid1.set_TextMatrix(0, 2, "PRODUCT / COMPANY")
            .MSHFlexGrid1.set_TextMatrix(0, 3, "BATCH NO")
            .MSHFlexGrid1.set_TextMatrix(0, 4, "P NET")
            .MSHFlexGrid1.set_TextMatrix(0, 5, "S NET")
            .MSHFlexGrid1.set_TextMatrix(0, 6, "QTY+FREE+RPL")

            .MSHFlexGrid1.set_TextMatrix(0, 7, "P AMT")
            .MSHFlexGrid1.set_TextMatrix(0, 8, "S AMT")
            .MSHFlexGrid1.set_TextMatrix(0, 9, "LOSS AMT")
            .MSHFlexGrid1.set_TextMatrix(0, 10, "LOSS %")


            Dim tcomp As String


            ' Putting the company name first in ORDER BY keeps each company's rows together, which
            ' the company break at the top of the loop relies on. Without grouping, the order is
            ' by date and invoice only.
            If GTYPE = 1 Then
                tcomp = " PARTY.PNAME,"
            Else
                tcomp = ""
            End If

            ' Sales only. The LEFT JOIN to Stock is narrowed by the WHERE test on matching batch
            ' numbers, so a line appears only when its product has a stock row with the same
            ' batch. Its Pnet is that stock row's net rate.
            If qtype = "1" Then
                SQLs1 = "Select Sale.Invno As Invno, Sale.Type As Type, Sale.Invdate As Invdate, Product.Pname As Product," & _
                   " Saledetail.Batchno As Batchno, Stock.Netrate As Pnet, Saledetail.Netrate As Snet, Saledetail.Quantity As Qty," & _
                   " Saledetail.freequantity As Free, Saledetail.repqty As Repl,PARTY.PNAME As COMPANY" & _
                   " FROM (((Sale LEFT JOIN Saledetail On SALE.INVNO=SALEDETAIL.INVNO)" & _
                   " LEFT JOIN Product On PRODUCT.PNO1=SALEDETAIL.PNO1)" & _
                   " LEFT JOIN Stock On STOCK.PNO1=SALEDETAIL.PNO1)" & _
                   " LEFT JOIN PARTY On PARTY.PCODE=PRODUCT.COMPANY" & _
                   " WHERE SALEDETAIL.BATCHNO=STOCK.BATCHNO And Sale.Invdate between # " & p_Dt1 & "# And # " & p_Dt2 & "# And PRODUCT.COMPANY In(" & p_tprod1 & ") Order By " & tcomp & " Sale.Invdate,Sale.Invno"
            ElseIf qtype = "2" Then
                ' Transfers out only, built like the sales query but with the transfer tables in
                ' place of the sale tables.
                SQLs1 = "Select Transferout.Invno As Invno ,Transferout.Type As Type , Transferout.Invdate As Invdate , Product.Pname As Product ," & _
                        " Transferoutdetail.Batchno As Batchno , Stock.Netrate As Pnet , Transferoutdetail.Netrate As Snet ," & _
                        " Transferoutdetail.Quantity As Qty , Transferoutdetail.freequantity As Free,Transferoutdetail.repqty As Repl,PARTY.PNAME As COMPANY" & _
                        " FROM (((Transferout LEFT JOIN Transferoutdetail On TRANSFEROUTDETAIL.INVNO=TRANSFEROUT.INVNO)" & _
                        " LEFT JOIN Product On PRODUCT.PNO1=TRANSFEROUTDETAIL.PNO1)" & _
                        " LEFT JOIN Stock On STOCK.PNO1=TRANSFEROUTDETAIL.PNO1)" & _
                        " LEFT JOIN PARTY On PARTY.PCODE=PRODUCT.COMPANY" & _
                        " Where Transferoutdetail.Batchno = Stock.Batchno And Transferout.Invdate between # " & p_Dt1 & "# And # " & p_Dt2 & "# And PRODUCT.COMPANY In(" & p_tprod1 & ") Order By " & _
                        tcomp & " Transferout.Invdate,Transferout.Invno"
            ElseIf qtype = "3" Then

                ' In a UNION, ORDER BY sorts the combined result and must name the output columns,
                ' so the alias company is used here instead of PARTY.PNAME.
                If GTYPE = 1 Then
                    tcomp = " company,"
                Else
                    tcomp = ""
                End If

                SQLs1 = "Select Sale.Invno As Invno, Sale.Type As Type, Sale.Invdate As Invdate, Product.Pname As Product," & _
                   " Saledetail.Batchno As Batchno, Stock.Netrate As Pnet, Saledetail.Netrate As Snet, Saledetail.Quantity As Qty," & _
                   " Saledetail.freequantity As Free, Saledetail.repqty As Repl,PARTY.PNAME As COMPANY" & _
                   " FROM (((Sale LEFT JOIN Saledetail On SALE.INVNO=SALEDETAIL.INVNO)" & _
                   " LEFT JOIN Product On PRODUCT.PNO1=SALEDETAIL.PNO1)" & _
                   " LEFT JOIN Stock On STOCK.PNO1=SALEDETAIL.PNO1)" & _
                   " LEFT JOIN PARTY On PARTY.PCODE=PRODUCT.COMPANY" & _
                   " WHERE SALEDETAIL.BATCHNO=STOCK.BATCHNO And Sale.Invdate between # " & p_Dt1 & "# And # " & p_Dt2 & "# And PRODUCT.COMPANY In(" & p_tprod1 & ")"
                SQLs2 = "Select Transferout.Invno As Invno ,Transferout.Type As Type , Transferout.Invdate As Invdate , Product.Pname As Product ," & _
                        " Transferoutdetail.Batchno As Batchno , Stock.Netrate As Pnet , Transferoutdetail.Netrate As Snet ," & _
                        " Transferoutdetail.Quantity As Qty , Transferoutdetail.freequantity As Free,Transferoutdetail.repqty As Repl,PARTY.PNAME As COMPANY" & _
                        " FROM (((Transferout LEFT JOIN Transferoutdetail On TRANSFEROUTDETAIL.INVNO=TRANSFEROUT.INVNO)" & _
                        " LEFT JOIN Product On PRODUCT.PNO1=TRANSFEROUTDETAIL.PNO1)" & _
                        " LEFT JOIN Stock On STOCK.PNO1=TRANSFEROUTDETAIL.PNO1)" & _
                        " LEFT JOIN PARTY On PARTY.PCODE=PRODUCT.COMPANY" & _
                        " Where Transferoutdetail.Batchno = Stock.Batchno And Transferout.Invdate between # " & p_Dt1 & "# And # " & p_Dt2 & "# And PRODUCT.COMPANY In(" & p_tprod1 & ")"
                ' UNION ALL keeps every line from both sources, and the single ORDER BY then
                ' interleaves sales and transfers by date and invoice number.
                SQLs1 = SQLs1 & " Union All " & SQLs2 & " Order By " & tcomp & " Invdate,Invno"
            End If
            j = Nothing
            j = New Recordset
            ' A static cursor is needed so that RecordCount gives the real count and
            ' AbsolutePosition can drive the progress window.
            j.Open(SQLs1, Cons, CursorTypeEnum.adOpenStatic)
            DataRows = j.RecordCount
            ' With no rows, the loop and its closing totals are skipped and RSNO stays 0, so the
            ' grid keeps only its header plus the blank rows added at the end.
            If DataRows > 0 Then
                tcnt2 = j.RecordCount
                Do While Not j.EOF
                    If letterformat = 0 Then
                        ' AbsolutePosition is 1-based. The first record opens the progress window,
                        ' and each later record asks it whether the user cancelled.
                        temppage = j.AbsolutePosition
                        tcnt = temppage
                        LocalMsg = "Analysis Profit, Product Wise Loss Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                        If Val(tcnt) = 1 Then
                            tt = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", LocalMsg)
                        Else
                            ' On cancel, the recordset and connection are closed, the progress
                            ' window is removed, and the grid keeps whatever rows were already
                            ' written.
                            If SK_ModGlobal.pmsProcessStatus(tt, "") Then
                                j.Close()
                                Cons.Close()
                                Call SK_ModGlobal.pmsCloseProcess(tt)
                                Exit Sub
                            End If
                        End If
                        tstr = "Gathering Information....."
                    End If
                    ' The company break is checked for every record, including those that later
                    ' fail the loss test, so each company gets a yellow heading even if none of
                    ' its lines shows a loss.
                    If GTYPE = 1 Then
                        chk2 = j.Fields("COMPANY").Value
                        If chk2 <> chk Then
                            ' CCNT counts the loss lines of the company just ended; a C TOTAL row
                            ' is written only when it is above zero.
                            If Val(CCNT) > 0 Then
                                i = i + 1
                                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                                .MSHFlexGrid1.row = i
                                .MSHFlexGrid1.col = 2
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(i, 2, "C TOTAL : ")

                                .MSHFlexGrid1.row = i
                                .MSHFlexGrid1.col = 6
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(i, 6, GTotals(4) & "+" & GTotals(5) & "+" & GTotals(6))
                                .MSHFlexGrid1.row = i
                                .MSHFlexGrid1.col = 7
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(i, 7, Format(GTotals(7), "########0.00"))
                                .MSHFlexGrid1.row = i
                                .MSHFlexGrid1.col = 8
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(i, 8, Format(GTotals(8), "########0.00"))

                                .MSHFlexGrid1.row = i
                                .MSHFlexGrid1.col = 9
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(i, 9, Format(GTotals(9), "########0.00"))

                                ' Company loss percent is loss over purchase amount. For example,
                                ' a loss of -30 on purchases of 200 gives -15.00.
                                GTotals(10) = (Val(GTotals(9)) / Val(GTotals(7))) * 100

                                .MSHFlexGrid1.row = i
                                .MSHFlexGrid1.col = 10
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(i, 10, Format(GTotals(10), "########0.00"))


                                ' A blank row follows each company total, before the next
                                ' company's heading.
                                i = i + 1
                                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                            End If
                            ' The company totals and line count are cleared before the new
                            ' company's heading row is added.
                            GTotals(5) = 0
                            GTotals(4) = 0
                            GTotals(6) = 0
                            GTotals(7) = 0
                            GTotals(8) = 0
                            GTotals(9) = 0
                            GTotals(10) = 0
                            CCNT = 0
                            i = i + 1
                            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                            .MSHFlexGrid1.Row = i
                            .MSHFlexGrid1.Col = 2
                            ' The company heading is a yellow cell in column 2 of its own row.
                            .MSHFlexGrid1.CellBackColor = Color.Yellow
                            .MSHFlexGrid1.set_TextMatrix(i, 2, chk2)
                        End If
                        chk = j.Fields("COMPANY").Value
                    End If
                    ' Null rates and quantity count as 0 for the loss test. A null quantity makes
                    ' both values 0, so that line is not listed.
                    BPNet = IIf(IsDBNull(j.Fields("Pnet").Value), 0, j.Fields("Pnet").Value)
                    BSNet = IIf(IsDBNull(j.Fields("Snet").Value), 0, j.Fields("Snet").Value)
                    Tqty = IIf(IsDBNull(j.Fields("Qty").Value), 0, j.Fields("Qty").Value)
                    TPNet = If(IsDBNull(BPNet), 0, Val(BPNet)) * Val(Tqty)
                    TSNet = Val(BSNet) * Val(Tqty)
                    ' Only loss lines go on. For example, Pnet 10, Snet 8 and Qty 5 give 50
                    ' against 40, so the line is listed. Free and replacement quantities play no
                    ' part in this test or in the amounts.
                    If Val(TSNet) < Val(TPNet) Then
                        i = i + 1
                        .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                        ' The invoice key is Type and Invno joined by a hyphen, and a blank part
                        ' becomes an empty string.
                        If j.Fields("Type").Value.ToString <> "" Then
                            IN_CHK = j.Fields("Type").Value
                        Else
                            IN_CHK = ""
                        End If
                        If j.Fields("Invno").Value.ToString <> "" Then
                            CHK1 = j.Fields("Invno").Value
                        Else
                            CHK1 = ""
                        End If
                        CHK3 = IN_CHK & "-" & CHK1
                        ' ChkCompany holds the key of the previous listed line, and the comparison
                        ' ignores case. Lines of one invoice share a group only while they follow
                        ' one another.
                        If UCase(CHK3) <> UCase(ChkCompany) Then
                            ' An invoice subtotal is written only when the invoice just ended had
                            ' two or more listed lines; a one-line invoice already shows its own
                            ' amounts.
                            If Val(ChkRows) > 1 Then
                                .MSHFlexGrid1.row = i
                                .MSHFlexGrid1.col = 2
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(i, 2, "TOTAL : ")
                                .MSHFlexGrid1.row = i
                                .MSHFlexGrid1.col = 6
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(i, 6, Val(ITQty) & "+" & Val(ITFree) & "+" & Val(ITRepl))
                                .MSHFlexGrid1.row = i
                                .MSHFlexGrid1.col = 7
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(i, 7, Format(Tpamt, "########0.00"))
                                .MSHFlexGrid1.row = i
                                .MSHFlexGrid1.col = 8
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(i, 8, Format(Tsamt, "########0.00"))

                                .MSHFlexGrid1.row = i
                                .MSHFlexGrid1.col = 9
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(i, 9, Format(TLAMT, "########0.00"))


                                .MSHFlexGrid1.row = i
                                .MSHFlexGrid1.col = 10
                                .MSHFlexGrid1.cellfontbold = True
                                ' Invoice losses are negative, so this percent is negative too,
                                ' matching the sign of the line values.
                                LOSSPER = (Val(TLAMT) / Val(Tpamt)) * 100
                                .MSHFlexGrid1.set_TextMatrix(i, 10, Format(LOSSPER, "########0.00"))

                                i = i + 1
                                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                            End If
                            ' Invoice number and date go only on the first line of each invoice
                            ' group; later lines leave columns 0 and 1 empty.
                            .MSHFlexGrid1.set_TextMatrix(i, 0, CHK3)
                            .MSHFlexGrid1.set_TextMatrix(i, 1, Format(j.Fields("Invdate").Value, "dd/MM/yy"))
                            ChkRows = 0
                            ITQty = 0
                            ITFree = 0
                            ITRepl = 0
                            Tpamt = 0
                            Tsamt = 0
                            TLAMT = 0
                            ' RSNO counts invoice groups across the whole report and decides
                            ' whether a grand total is written.
                            RSNO = Val(RSNO) + 1
                        End If
                        ChkCompany = IN_CHK & "-" & CHK1
                        .MSHFlexGrid1.set_TextMatrix(i, 2, j.Fields("Product").Value)
                        .MSHFlexGrid1.set_TextMatrix(i, 3, j.Fields("Batchno").Value)
                        .MSHFlexGrid1.set_TextMatrix(i, 4, Format(j.Fields("Pnet").Value, "########0.00"))
                        ' The grid cells and these variables take the raw field values, replacing
                        ' the zero-for-null values used in the loss test.
                        BPNet = j.Fields("Pnet").Value
                        .MSHFlexGrid1.set_TextMatrix(i, 5, Format(j.Fields("Snet").Value, "########0.00"))
                        BSNet = j.Fields("Snet").Value
                        If j.Fields("Qty").Value.ToString <> "" Then Tqty = j.Fields("Qty").Value Else Tqty = 0

                        If j.Fields("Free").Value.ToString <> "" Then Tfree = j.Fields("Free").Value Else Tfree = 0
                        If j.Fields("Repl").Value.ToString <> "" Then Trepl = j.Fields("Repl").Value Else Trepl = 0

                        ' Column 6 shows the three quantities as text, so 5, 0 and 1 give "5+0+1".
                        Ttnet = Val(Tqty) & "+" & Val(Tfree) & "+" & Val(Trepl)
                        .MSHFlexGrid1.set_TextMatrix(i, 6, Ttnet)
                        ' Each quantity and amount is added at three levels. ITQty, ITFree,
                        ' ITRepl, Tpamt, Tsamt and TLAMT are per invoice; BT values and TLOSS
                        ' cover the whole report; GTotals is per company.
                        ITQty = Val(ITQty) + Val(Tqty)
                        BTQty = Val(BTQty) + Val(Tqty)

                        ITFree = Val(ITFree) + Val(Tfree)
                        BTFree = Val(BTFree) + Val(Tfree)

                        ITRepl = Val(ITRepl) + Val(Trepl)
                        BTRepl = Val(BTRepl) + Val(Trepl)

                        ' Amounts use the billed quantity only. With the example above, TPNet is
                        ' 50 and TSNet is 40.
                        TPNet = Val(BPNet) * Val(Tqty)

                        Tpamt = Val(Tpamt) + Val(TPNet)
                        BTPNET = Val(BTPNET) + Val(TPNet)

                        TSNet = Val(BSNet) * Val(Tqty)

                        Tsamt = Val(Tsamt) + Val(TSNet)
                        BTsamt = Val(BTsamt) + Val(TSNet)

                        ' Since the line passed the loss test, CPNet is negative. In the example,
                        ' 40 - 50 gives -10, and PLNT is -10 / 50 * 100 = -20.00.
                        CPNet = Val(TSNet) - Val(TPNet)
                        TLOSS = Val(TLOSS) + Val(CPNet)
                        TLAMT = Val(TLAMT) + Val(CPNet)
                        PLNT = (Val(CPNet) / Val(TPNet)) * 100
                        .MSHFlexGrid1.set_TextMatrix(i, 7, Format(TPNet, "########0.00"))
                        .MSHFlexGrid1.set_TextMatrix(i, 8, Format(TSNet, "########0.00"))
                        .MSHFlexGrid1.set_TextMatrix(i, 9, Format(CPNet, "########0.00"))
                        .MSHFlexGrid1.set_TextMatrix(i, 10, Format(PLNT, "########0.00"))
                        GTotals(4) = GTotals(4) + Val(Tqty)
                        GTotals(5) = GTotals(5) + Val(Tfree)
                        GTotals(6) = GTotals(6) + Val(Trepl)
                        GTotals(7) = GTotals(7) + TPNet
                        GTotals(8) = GTotals(8) + TSNet
                        GTotals(9) = GTotals(9) + CPNet
                        ' ChkRows counts lines in the current invoice and CCNT counts lines in the
                        ' current company; each is reset at its own break.
                        ChkRows = Val(ChkRows) + 1
                        CCNT = CCNT + 1
                    End If
                    j.MoveNext()
                Loop
                ' The last invoice's total, as the loop writes each earlier one when the next begins.
                If Val(ChkRows) > 1 Then
                    ' This last invoice total is written before the last company total, because
                    ' the loop ended without a further break.
                    i = i + 1
                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                    .MSHFlexGrid1.row = i
                    .MSHFlexGrid1.col = 2
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(i, 2, "TOTAL : ")
                    .MSHFlexGrid1.col = 6
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(i, 6, Val(ITQty) & "+" & Val(ITFree) & "+" & Val(ITRepl))
                    .MSHFlexGrid1.col = 7
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(i, 7, Format(Tpamt, "########0.00"))
                    .MSHFlexGrid1.col = 8
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(i, 8, Format(Tsamt, "########0.00"))
                    .MSHFlexGrid1.col = 9
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(i, 9, Format(TLAMT, "########0.00"))
                    .MSHFlexGrid1.col = 10
                    .MSHFlexGrid1.cellfontbold = True
                    LOSSPER = (Val(TLAMT) / Val(Tpamt)) * 100
                    .MSHFlexGrid1.set_TextMatrix(i, 10, Format(LOSSPER, "########0.00"))
                End If
                ' The final company's total is written here, since company totals are otherwise
                ' written only when the next company begins.
                If GTYPE = 1 Then
                    If Val(CCNT) > 0 Then
                        i = i + 1
                        .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                        .MSHFlexGrid1.row = i
                        .MSHFlexGrid1.col = 2
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(i, 2, "C TOTAL : ")
                        .MSHFlexGrid1.row = i
                        .MSHFlexGrid1.col = 6
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(i, 6, GTotals(4) & "+" & GTotals(5) & "+" & GTotals(6))
                        .MSHFlexGrid1.row = i
                        .MSHFlexGrid1.col = 7
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(i, 7, Format(GTotals(7), "########0.00"))
                        .MSHFlexGrid1.row = i
                        .MSHFlexGrid1.col = 8
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(i, 8, Format(GTotals(8), "########0.00"))

                        .MSHFlexGrid1.row = i
                        .MSHFlexGrid1.col = 9
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(i, 9, Format(GTotals(9), "########0.00"))

                        .MSHFlexGrid1.row = i
                        .MSHFlexGrid1.col = 10
                        .MSHFlexGrid1.cellfontbold = True
                        GTotals(10) = (Val(GTotals(9)) / Val(GTotals(7))) * 100
                        .MSHFlexGrid1.row = i
                        .MSHFlexGrid1.col = 10
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(i, 10, Format(GTotals(10), "########0.00"))

                        i = i + 1
                        .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                    End If
                End If
                ' State 1 means the recordset is still open; it is closed and released here.
                If Not IsNothing(j) Then
                    If j.State = 1 Then j.Close()
                    j = Nothing
                End If
            End If
            ' A grand total is written only when more than one invoice group was listed, since a
            ' single group is already covered by its own rows.
            If RSNO > 1 Then
                ' Rows grows twice, leaving one blank row before the grand total row, which
                ' becomes the new last row i.
                i = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = i + 1
                i = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = i + 1
                .MSHFlexGrid1.row = i
                .MSHFlexGrid1.col = 2
                .MSHFlexGrid1.cellbackcolor = Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(i, 2, "GRAND TOTAL : ")
                .MSHFlexGrid1.row = i
                .MSHFlexGrid1.col = 6
                .MSHFlexGrid1.cellbackcolor = Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(i, 6, Val(BTQty) & "+" & Val(BTFree) & "+" & Val(BTRepl))
                .MSHFlexGrid1.row = i
                .MSHFlexGrid1.col = 7
                .MSHFlexGrid1.cellbackcolor = Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(i, 7, Format(BTPNET, "########0.00"))
                .MSHFlexGrid1.row = i
                .MSHFlexGrid1.col = 8
                .MSHFlexGrid1.cellbackcolor = Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(i, 8, Format(BTsamt, "########0.00"))
                .MSHFlexGrid1.row = i
                .MSHFlexGrid1.col = 9
                .MSHFlexGrid1.cellbackcolor = Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(i, 9, Format(TLOSS, "########0.00"))

                .MSHFlexGrid1.row = i
                .MSHFlexGrid1.col = 10
                .MSHFlexGrid1.cellbackcolor = Color.Yellow
                ' Grand loss percent over all listed lines is worked as TLOSS / BTPNET * 100, like
                ' the invoice and company rows.
                GLOSSPER = (Val(TLOSS) / Val(BTPNET)) * 100
                .MSHFlexGrid1.set_TextMatrix(i, 10, Format(GLOSSPER, "########0.00"))

            End If

            ' One more blank row is added after the report, and FixedRows 1 keeps row 0 as the
            ' header. The Else branch first adds a row so that there is one below the header.
            i = .MSHFlexGrid1.Rows
            .MSHFlexGrid1.Rows = i + 1
            If .MSHFlexGrid1.Rows > 1 Then
                .MSHFlexGrid1.FixedRows = 1
            Else
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                .MSHFlexGrid1.FixedRows = 1
            End If

            ' The form caption and the first 200 characters of the heading are logged with the
            ' operator name.
            WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
            ' Visibility is set again after filling, following letterformat as at the start.
            If letterformat = 0 Then
                myform.Show()
            Else
                myform.Hide()
            End If

            ' Removes the progress window opened on the first record. With letterformat not 0, tt
            ' was never set and stays 0.
            Call SK_ModGlobal.pmsCloseProcess(tt)
        End With
        ' The connection is closed and the recordset reference is dropped before a garbage
        ' collection is requested.
        Cons.Close()
        j = Nothing
        GC.Collect()
    End Sub


End Class
