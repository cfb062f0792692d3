' Fills a flex grid on the passed form with a line-by-line register of purchase or transfer-in
' invoices, or both, dated between two dates and grouped by invoice. It then shows the form and
' writes a user log entry. One ADO connection and recordset feed a single loop. That loop appends
' one grid row per detail line and writes the party and invoice columns only on an invoice's first
' line. It keeps running sums per invoice and for the whole report. Invoice-level charges (cash
' discount, freight, rounding, gross) are counted once per invoice, while quantity, amount, tax
' and net are summed per line. The grid columns, their headers and the query's field aliases must
' stay in step, because cells are read and written by column index.
Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' myform is late-bound and must expose MSHFlexGrid1, Label3, Text and Show. p_Dt1 and p_Dt2
    ''' are pasted into the SQL between # marks, so they must already be in a date form the database
    ''' accepts. P_RTYPE picks the source: Purchase, TransferIn or Both. Any other value leaves sSql
    ''' unassigned, so no query is built.
    ''' </summary>
    Sub SK_PartyPurchTranSferInReport_210318(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_RTYPE As String, ByVal LoginOperator As String)

        ' Every failing statement below is skipped and execution carries on with the next one, so
        ' no error ever reaches the caller; a failed cell write simply leaves that cell blank.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim n, ii, i, j As Integer
        Dim sSql As String
        Dim sSql1, sSql2 As String
        Dim P_Inv1, P_Inv, P_Sr, Sr As String
        Dim ADd1, Add2 As String
        ' totdisc holds the current invoice's quantity sum, and AMT, PKT and RTot hold its amount,
        ' tax and net. The psr_ variables hold the current invoice's header charges and line
        ' count. The tot_ variables are grand totals across all invoices.
        Dim totdisc, AMT, PKT, RTot, psr_cnt, psr_cdisc, tot_cdisc, tot_free, psr_free, psr_rof, tot_rof, tot_Amt, tot_Tax, tot_Net, tot_Qty, psr_gross, tot_gross As Double
        Dim k As Object
        Dim tempadd1 As Object
        Dim tempDis As Object
        Dim tempamt As Object
        Dim tempT As Object

        Dim adors As New ADODB.Connection
        adors.Open(constring)

        Dim Rs1 As New ADODB.Recordset
        Dim rs2 As New ADODB.Recordset
        Dim rs3 As New ADODB.Recordset
        With myform
            ' Cutting the grid back to one row keeps only the header and drops rows left from any
            ' earlier run.
            .MSHFlexGrid1.Rows = 1
            .MSHFlexGrid1.set_Cols(17)
            .MSHFlexGrid1.set_ColWidth(0, 3000)
            .MSHFlexGrid1.set_ColWidth(1, 3000)
            .MSHFlexGrid1.set_ColWidth(2, 2000)
            .MSHFlexGrid1.set_ColWidth(3, 1000)
            .MSHFlexGrid1.set_ColWidth(4, 1200)
            .MSHFlexGrid1.set_ColWidth(5, 1200)
            .MSHFlexGrid1.set_ColWidth(6, 1200)
            .MSHFlexGrid1.set_ColWidth(7, 3000)
            .MSHFlexGrid1.set_ColWidth(8, 1000)
            .MSHFlexGrid1.set_ColWidth(9, 1500)
            .MSHFlexGrid1.set_ColWidth(10, 1500)
            .MSHFlexGrid1.set_ColWidth(11, 1500)
            .MSHFlexGrid1.set_ColWidth(12, 1500)
            .MSHFlexGrid1.set_ColWidth(13, 1500)
            .MSHFlexGrid1.set_ColWidth(14, 1500)
            .MSHFlexGrid1.set_ColWidth(15, 1500)
            .MSHFlexGrid1.set_ColWidth(16, 1500)

            .MSHFlexGrid1.set_TextMatrix(0, 0, "Party Name")
            .MSHFlexGrid1.set_TextMatrix(0, 1, "Address")
            .MSHFlexGrid1.set_TextMatrix(0, 2, "Tin No.")
            .MSHFlexGrid1.set_TextMatrix(0, 3, "S.No.")
            .MSHFlexGrid1.set_TextMatrix(0, 4, "Inv.No.")
            .MSHFlexGrid1.set_TextMatrix(0, 5, "S.Date")
            .MSHFlexGrid1.set_TextMatrix(0, 6, "Inv.Date")
            .MSHFlexGrid1.set_TextMatrix(0, 7, "Product")
            .MSHFlexGrid1.set_TextMatrix(0, 8, "P.No.")
            .MSHFlexGrid1.set_TextMatrix(0, 9, "Qty")
            .MSHFlexGrid1.set_TextMatrix(0, 10, "Amount")
            .MSHFlexGrid1.set_TextMatrix(0, 11, "Tax Amt.")
            .MSHFlexGrid1.set_TextMatrix(0, 12, "Net TOtal")
            .MSHFlexGrid1.set_TextMatrix(0, 13, "Cash Dis.")
            .MSHFlexGrid1.set_TextMatrix(0, 14, "Frieght")
            .MSHFlexGrid1.set_TextMatrix(0, 15, "Rounded Off")
            .MSHFlexGrid1.set_TextMatrix(0, 16, "Gross")
            ' Alignment 1 is left-centre for the text columns 0 to 8; alignment 7 is right-centre
            ' for the numeric columns 9 to 16.
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignment(2, 1)
            .MSHFlexGrid1.set_ColAlignment(3, 1)
            .MSHFlexGrid1.set_ColAlignment(4, 1)
            .MSHFlexGrid1.set_ColAlignment(5, 1)
            .MSHFlexGrid1.set_ColAlignment(6, 1)
            .MSHFlexGrid1.set_ColAlignment(7, 1)
            .MSHFlexGrid1.set_ColAlignment(8, 1)
            .MSHFlexGrid1.set_ColAlignment(9, 7)
            .MSHFlexGrid1.set_ColAlignment(10, 7)
            .MSHFlexGrid1.set_ColAlignment(11, 7)
            .MSHFlexGrid1.set_ColAlignment(12, 7)
            .MSHFlexGrid1.set_ColAlignment(13, 7)
            .MSHFlexGrid1.set_ColAlignment(14, 7)
            .MSHFlexGrid1.set_ColAlignment(15, 7)
            .MSHFlexGrid1.set_ColAlignment(16, 7)

            If P_RTYPE = "Purchase" Then 'criteria is purchase, transferin or both
                ' Access-style SQL: # delimits the date literals, and val() makes serial numbers
                ' sort numerically, so serial 10 follows 9 rather than 1.
                sSql = "Select Party.pname As Party , Party.Address1 As Add1,Party.Address2 As Add2,Party.bstno As tinno,Purchase.Sno As Sno ,Purchase.Type As Type, Purchase.Invno As Invno , Purchase.Sdate As Sdate,Purchase.Invdate As Invdate,Product.Pname As Product,Product.Pno1 As Pno,Purchasedetail.qtybilled As Qty,Purchasedetail.total As Amount , Purchasedetail.discountamount As discount, Purchasedetail.Tax As Tax , Purchase.Cashdiscountamount As Cdisc , Purchase.Frieght As Frieght , Purchase.Roundedoff As Roundedoff , Purchase.Gross As Gross From Purchase,Purchasedetail,Product,Party Where Purchase.Sno = Purchasedetail.Sno And Purchase.Pcode = Party.Pcode And Purchasedetail.Pno1 = Product.Pno1 And Purchase.Sdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By Purchase.sdate , val(Purchase.sno)"
            ElseIf P_RTYPE = "TransferIn" Then
                sSql = "Select Party.pname As Party , Party.Address1 As Add1,Party.Address2 As Add2,Party.bstno As tinno,transferIn.Sno As Sno , transferin.Type As Type,transferIn.Invno As Invno , transferIn.Sdate As Sdate,transferIn.Invdate As Invdate,Product.Pname As Product,Product.Pno1 As Pno,transferIndetail.qtybilled As Qty,transferIndetail.total As Amount , transferIndetail.discountamount As discount, transferIndetail.Tax As Tax , transferIn.Cashdiscountamount As Cdisc , transferIn.Frieght As Frieght , transferIn.Roundedoff As Roundedoff , transferIn.Gross As Gross From transferIn,transferIndetail,Product,Party Where transferIn.Sno = transferIndetail.Sno And transferIn.Pcode = Party.Pcode And transferIndetail.Pno1 = Product.Pno1 And transferIn.Sdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By transferIn.sdate , val(transferIn.sno)"

            ElseIf P_RTYPE = "Both" Then
                ' Sno goes through val() in both halves, so the union has one numeric Sno column.
                ' The final Order By then interleaves both sources by date, then number. Type
                ' stays in the key so that a purchase and a transfer with the same number remain
                ' separate invoices.
                sSql1 = "Select Party.pname As Party , Party.Address1 As Add1,Party.Address2 As Add2,Party.bstno As tinno,val(Purchase.Sno) As Sno , Purchase.Type As Type,Purchase.Invno As Invno , Purchase.Sdate As Sdate,Purchase.Invdate As Invdate,Product.Pname As Product , Product.Pno1 As Pno,Purchasedetail.qtybilled As Qty,Purchasedetail.total As Amount , Purchasedetail.discountamount As discount, Purchasedetail.Tax As Tax ,Purchase.Cashdiscountamount As Cdisc , Purchase.Frieght As Frieght , Purchase.Roundedoff As Roundedoff , Purchase.Gross As Gross From Purchase,Purchasedetail,Product,Party Where Purchase.Sno = Purchasedetail.Sno And Purchase.Pcode = Party.Pcode And Purchasedetail.Pno1 = Product.Pno1 And Purchase.Sdate between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                sSql2 = "Select Party.pname As Party , Party.Address1 As Add1,Party.Address2 As Add2,Party.bstno As tinno,val(transferIn.Sno) As Sno , transferin.Type As Type,transferIn.Invno As Invno , transferIn.Sdate As Sdate,transferIn.Invdate As Invdate,Product.Pname As Product ,Product.Pno1 As Pno,transferIndetail.qtybilled As Qty,transferIndetail.total As Amount , transferIndetail.discountamount As discount, transferIndetail.Tax As Tax , transferIn.Cashdiscountamount As Cdisc , transferIn.Frieght As Frieght , transferIn.Roundedoff As Roundedoff , transferIn.Gross As Gross From transferIn,transferIndetail,Product,Party Where transferIn.Sno = transferIndetail.Sno And transferIn.Pcode = Party.Pcode And transferIndetail.Pno1 = Product.Pno1 And transferIn.Sdate between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

                ' The Order By after Union All applies to the combined set, not just to the second
                ' query.
                sSql = sSql1 & " Union All " & sSql2 & " Order By sdate , sno"

            End If

            ' Cursor type 3 is a static cursor, which reports a real RecordCount; a forward-only
            ' cursor would report -1 and the n > 0 test below would skip every record.
            Rs1.Open(sSql, adors, 3)
            n = Rs1.RecordCount
            If n > 0 Then
                'Fill The Grid In This While Loop
                totdisc = 0
                AMT = 0
                PKT = 0
                RTot = 0
                psr_cnt = 0
                ii = 0
                ' Each record appends one grid row, and i is that row's index.
                Do While Not Rs1.EOF
                    i = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = i + 1
                    P_Inv1 = Rs1.Fields("Type").Value
                    P_Inv = Rs1.Fields("Sno").Value
                    ' Type and serial form the invoice key; for example, a Type of A with Sno 12
                    ' gives A-12. A changed key marks the first line of a new invoice. On the very
                    ' first record Sr is still unset, so the branch runs then too.
                    P_Sr = P_Inv1 & "-" & P_Inv
                    If P_Sr <> Sr Then
                        ' The previous invoice is closed out here, before its header values are
                        ' overwritten below. With more than one line, the row just added becomes
                        ' its INV. TOTAL row, and a further row is added for the new invoice's
                        ' first line.
                        If Val(psr_cnt) > 1 Then
                            .MSHFlexGrid1.set_TextMatrix(i, 2, "INV. TOTAL")
                            .MSHFlexGrid1.set_TextMatrix(i, 9, totdisc)
                            .MSHFlexGrid1.set_TextMatrix(i, 10, Format(Val(AMT), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(i, 11, Format(Val(PKT), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(i, 12, Format(Val(RTot), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(i, 13, Format(Val(psr_cdisc), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(i, 14, Format(Val(psr_free), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(i, 15, Format(Val(psr_rof), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(i, 16, Format(Val(psr_gross), "########0.00"))
                            i = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = i + 1
                        Else
                            ' A single-line invoice gets no total row. Instead its header charges
                            ' go on its only detail row, i - 1. psr_cnt is 0 only before the first
                            ' record, when there is nothing to write.
                            If Val(psr_cnt) > 0 Then
                                'Grid Refreshing
                                .MSHFlexGrid1.set_TextMatrix(i - 1, 13, Format(Val(psr_cdisc), "########0.00"))
                                .MSHFlexGrid1.set_TextMatrix(i - 1, 14, Format(Val(psr_free), "########0.00"))
                                .MSHFlexGrid1.set_TextMatrix(i - 1, 15, Format(Val(psr_rof), "########0.00"))
                                .MSHFlexGrid1.set_TextMatrix(i - 1, 16, Format(Val(psr_gross), "########0.00"))
                            End If
                        End If
                        ' Party, address, tin, key and dates are filled in only on an invoice's
                        ' first line, so later lines of the same invoice show only product
                        ' figures.
                        .MSHFlexGrid1.set_TextMatrix(i, 0, Rs1.Fields("Party").Value)
                        If Not IsDBNull(Rs1.Fields("Add1").Value) Then ADd1 = Rs1.Fields("Add1").Value
                        If Not IsDBNull(Rs1.Fields("Add2").Value) Then Add2 = Rs1.Fields("Add2").Value
                        tempadd1 = LTrim(RTrim(ADd1)) & ", " & LTrim(RTrim(Add2))
                        .MSHFlexGrid1.set_TextMatrix(i, 1, tempadd1)
                        If Not IsDBNull(Rs1.Fields("tinno").Value) Then .MSHFlexGrid1.set_TextMatrix(i, 2, Rs1.Fields("tinno").Value)
                        .MSHFlexGrid1.set_TextMatrix(i, 3, P_Sr)

                        .MSHFlexGrid1.set_TextMatrix(i, 4, Rs1.Fields("Invno").Value)
                        .MSHFlexGrid1.set_TextMatrix(i, 5, Format(Rs1.Fields("Sdate").Value, "dd/MM/yy"))
                        .MSHFlexGrid1.set_TextMatrix(i, 6, Format(Rs1.Fields("Invdate").Value, "dd/MM/yy"))

                        ' The join repeats the header charges on every line of an invoice, so they
                        ' are read and added to the grand totals once here rather than per line. A
                        ' null value counts as 0.
                        psr_cdisc = IIf(IsDBNull(Rs1.Fields("Cdisc").Value), 0, Rs1.Fields("Cdisc").Value)
                        tot_cdisc = Val(tot_cdisc) + Val(psr_cdisc)

                        psr_free = IIf(IsDBNull(Rs1.Fields("Frieght").Value), 0, Rs1.Fields("Frieght").Value)
                        tot_free = Val(tot_free) + Val(psr_free)

                        psr_rof = IIf(IsDBNull(Rs1.Fields("Roundedoff").Value), 0, Rs1.Fields("Roundedoff").Value)
                        tot_rof = Val(tot_rof) + Val(psr_rof)

                        psr_gross = IIf(IsDBNull(Rs1.Fields("Gross").Value), 0, Rs1.Fields("Gross").Value)
                        tot_gross = Val(tot_gross) + Val(psr_gross)
                        ' These per-invoice sums restart for the new invoice, and j counts
                        ' invoices for the grand-total test after the loop.
                        totdisc = 0
                        AMT = 0
                        PKT = 0
                        RTot = 0
                        psr_cnt = 0
                        j = Val(j) + 1
                    End If
                    ' Sr is updated on every record, so the next record compares against the
                    ' invoice it belongs to.
                    Sr = P_Inv1 & "-" & P_Inv
                    .MSHFlexGrid1.set_TextMatrix(i, 7, Rs1.Fields("Product").Value)
                    .MSHFlexGrid1.set_TextMatrix(i, 8, Rs1.Fields("Pno").Value)
                    .MSHFlexGrid1.set_TextMatrix(i, 9, Rs1.Fields("Qty").Value)

                    ' The sums read back the grid text, so they add exactly the values shown; this
                    ' invoice's quantity total accumulates in totdisc.
                    totdisc = Val(totdisc) + Val(.MSHFlexGrid1.get_TextMatrix(i, 9))
                    tot_Qty = Val(tot_Qty) + Val(.MSHFlexGrid1.get_TextMatrix(i, 9))

                    tempDis = Rs1.Fields("Amount").Value
                    tempT = Rs1.Fields("discount").Value
                    ' The line amount is total less line discount; for example, 1000 - 50 gives
                    ' 950.00.
                    tempamt = Val(tempDis) - Val(tempT)

                    .MSHFlexGrid1.set_TextMatrix(i, 10, Format(Val(tempamt), "########0.00"))

                    AMT = Val(AMT) + Val(.MSHFlexGrid1.get_TextMatrix(i, 10))
                    tot_Amt = Val(tot_Amt) + Val(.MSHFlexGrid1.get_TextMatrix(i, 10))

                    .MSHFlexGrid1.set_TextMatrix(i, 11, Format(Rs1.Fields("tax").Value, "########0.00"))

                    PKT = Val(PKT) + Val(.MSHFlexGrid1.get_TextMatrix(i, 11))
                    tot_Tax = Val(tot_Tax) + Val(.MSHFlexGrid1.get_TextMatrix(i, 11))

                    ' Net is amount plus tax, taken from the two formatted cells; for example,
                    ' 950.00 + 47.50 gives 997.50. The second write reformats it to two decimals.
                    .MSHFlexGrid1.set_TextMatrix(i, 12, Val(.MSHFlexGrid1.get_TextMatrix(i, 10)) + Val(.MSHFlexGrid1.get_TextMatrix(i, 11)))
                    .MSHFlexGrid1.set_TextMatrix(i, 12, Format(Val(.MSHFlexGrid1.get_TextMatrix(i, 12)), "########0.00"))

                    RTot = Val(RTot) + Val(.MSHFlexGrid1.get_TextMatrix(i, 12))
                    tot_Net = Val(tot_Net) + Val(.MSHFlexGrid1.get_TextMatrix(i, 12))

                    ' The line count decides whether the invoice gets a total row or has its
                    ' charges written onto its single line.
                    psr_cnt = Val(psr_cnt) + 1
                    Rs1.MoveNext()
                Loop

                'For Last Invoice
                If Val(psr_cnt) > 1 Then
                    ' The last invoice is never followed by a key change, so it is closed out
                    ' here. With more than one line, a total row is appended after its last line.
                    i = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = i + 1
                    .MSHFlexGrid1.set_TextMatrix(i, 2, "INV. TOTAL")
                    .MSHFlexGrid1.set_TextMatrix(i, 9, totdisc)
                    .MSHFlexGrid1.set_TextMatrix(i, 10, Format(Val(AMT), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(i, 11, Format(Val(PKT), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(i, 12, Format(Val(RTot), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(i, 13, Format(Val(psr_cdisc), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(i, 14, Format(Val(psr_free), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(i, 15, Format(Val(psr_rof), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(i, 16, Format(Val(psr_gross), "########0.00"))
                Else
                    ' With one line, i still points at that last detail row, so the header charges
                    ' are written there.
                    If Val(psr_cnt) > 0 Then
                        'Grid Refreshing
                        .MSHFlexGrid1.set_TextMatrix(i, 13, Format(Val(psr_cdisc), "########0.00"))
                        .MSHFlexGrid1.set_TextMatrix(i, 14, Format(Val(psr_free), "########0.00"))
                        .MSHFlexGrid1.set_TextMatrix(i, 15, Format(Val(psr_rof), "########0.00"))
                        .MSHFlexGrid1.set_TextMatrix(i, 16, Format(Val(psr_gross), "########0.00"))
                    End If
                End If

                ' A blank row separates the invoices from the grand total.
                i = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = i + 1
            End If
            Rs1.Close()

            ' The grand total appears only when more than one invoice was listed; a single
            ' invoice's own rows already show the same figures.
            If Val(j) > 1 Then ' For Grand Total
                i = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = i + 1
                .MSHFlexGrid1.set_TextMatrix(i, 2, "GRAND TOTAL")
                .MSHFlexGrid1.set_TextMatrix(i, 9, tot_Qty)
                .MSHFlexGrid1.set_TextMatrix(i, 10, Format(Val(tot_Amt), "########0.00"))
                .MSHFlexGrid1.set_TextMatrix(i, 11, Format(Val(tot_Tax), "########0.00"))
                .MSHFlexGrid1.set_TextMatrix(i, 12, Format(Val(tot_Net), "########0.00"))
                .MSHFlexGrid1.set_TextMatrix(i, 13, Format(Val(tot_cdisc), "########0.00"))
                .MSHFlexGrid1.set_TextMatrix(i, 14, Format(Val(tot_free), "########0.00"))
                .MSHFlexGrid1.set_TextMatrix(i, 15, Format(Val(tot_rof), "########0.00"))
                .MSHFlexGrid1.set_TextMatrix(i, 16, Format(Val(tot_gross), "########0.00"))

                ' CellBackColor affects only the current cell, so each column of the total row is
                ' selected in turn and coloured.
                For k = 0 To .MSHFlexGrid1.get_Cols - 1
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = k
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                Next
            End If

            adors.Close()
            ' A trailing blank row is appended after the report.
            i = .MSHFlexGrid1.Rows
            .MSHFlexGrid1.Rows = i + 1

            ' FixedRows needs at least one row below the fixed header; the else branch adds such a
            ' row when only the header exists.
            If .MSHFlexGrid1.Rows > 1 Then
                .MSHFlexGrid1.FixedRows = 1
            Else
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                .MSHFlexGrid1.FixedRows = 1
            End If
            .Show()
            If adors.State = ConnectionState.Open Then adors.Close()

            ' Records the form caption and at most the first 200 characters of Label3's text,
            ' together with the connection string and the operator.
            WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
        End With
    End Sub

End Class
