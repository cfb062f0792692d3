Imports NorneNor

''' <summary>Replacement reports, each through its entry point as the host calls it.</summary>
Public Class ReplacementReportsTests

    ''' <summary>
    ''' Each test builds its own database from here, so the rows one test inserts or updates never
    ''' reach another. Both parties carry an address and city, which the register rows echo back
    ''' after the party name.
    ''' </summary>
    Private Shared Function NewDb() As TestDb
        Dim db As New TestDb
        ' The parties differ in accounttype (ALPHA 1, BETA 2). The Detail test sets BETA's to 1
        ' before it lists both parties, so keep these values in step with that test.
        db.Exec("insert into company(yearfrom, yearto, prefix) values('2024-04-01 00:00:00', '2025-03-31 00:00:00', 'X');" &
                "insert into party(pcode, pname, address1, city, accounttype) values(4, 'ALPHA MEDICALS', 'MAIN ROAD', 'PUNE', 1);" &
                "insert into party(pcode, pname, address1, city, accounttype) values(9, 'BETA PHARMA', 'STATION ROAD', 'NASIK', 2);")
        Return db
    End Function

    ''' <summary>
    ''' May 2024 replacements of both parties, and one of ALPHA in July (outside the period):
    ''' in 5 (10/05, ALPHA): AMOXY 250 10+2 free 50.00 (B, disc 1.00, tax 2.50), PARACET 500 3 30.00 (E, tax 1.50); in 6 (20/05, BETA): PARACET 500 5+1 free 60.00 (B, tax 3.00);
    ''' out 21 (12/05, ALPHA): AMOXY 250 8+1 free 40.00 (tax 2.00); out 22 (25/05, BETA): PARACET 500 4 48.00. MRP: AMOXY 6, PARACET 12.
    ''' </summary>
    Private Shared Sub AddReplacements(ByVal db As TestDb)
        ' Links between ins and outs run through replacein.Rploutno: in 5 points at out 21, in 6
        ' at out 22, and in 7 at out 23. In 7 and out 23 fall outside the period every test asks
        ' for, so their large figures (999, 500, 100 and 50 pieces) show up at once if a report
        ' stops filtering by date. The header figures agree with the lines. In 5's amount is 80 =
        ' 50 + 30, and its gross is 80 - 2 + 4 + 0.5 = 82.5. Out 21's gross is 40 - 1 + 2 - 0.5 +
        ' 0.5 = 41.
        db.Exec("insert into product(pno1, pno, pname, noofcase) values(1, 'A1', 'AMOXY 250', 0.5);" &
                "insert into product(pno1, pno, pname, noofcase) values(2, 'P2', 'PARACET 500', 0.25);" &
                "insert into replacein(creditno, creditdate, pcode, Rploutno, amount, lessdiscount, prodtax, roundedoff, gross, refno, remarks) values('5', '2024-05-10 00:00:00', 4, '21', 80, 2, 4, 0.5, 82.5, 'R1', 'DAMAGED');" &
                "insert into replacein(creditno, creditdate, pcode, Rploutno, amount, lessdiscount, prodtax, roundedoff, gross, refno, remarks) values('6', '2024-05-20 00:00:00', 9, '22', 60, 0, 3, 0, 63, 'R2', '');" &
                "insert into replacein(creditno, creditdate, pcode, Rploutno, amount, lessdiscount, prodtax, roundedoff, gross, refno, remarks) values('7', '2024-07-05 00:00:00', 4, '23', 999, 0, 0, 0, 999, 'R3', '');" &
                "insert into replaceindetail(creditno, pno1, batchno, quantity, quantityfree, rate1, amount, status, mrp, discountper, discount, taxtype, taxamount) values('5', 1, 'B1', 10, 2, 5, 50, 'B', 6, 2, 1, 5, 2.5);" &
                "insert into replaceindetail(creditno, pno1, batchno, quantity, quantityfree, rate1, amount, status, mrp, discountper, discount, taxtype, taxamount) values('5', 2, 'B2', 3, 0, 10, 30, 'E', 12, 0, 0, 5, 1.5);" &
                "insert into replaceindetail(creditno, pno1, batchno, quantity, quantityfree, rate1, amount, status, mrp, discountper, discount, taxtype, taxamount) values('6', 2, 'B2', 5, 1, 12, 60, 'B', 12, 0, 0, 5, 3);" &
                "insert into replaceindetail(creditno, pno1, batchno, quantity, quantityfree, rate1, amount, status, mrp, discountper, discount, taxtype, taxamount) values('7', 1, 'B1', 100, 0, 9.99, 999, 'B', 6, 0, 0, 0, 0);" &
                "insert into replaceout(invno, invdate, pcode, total, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, gross, remarks) values('21', '2024-05-12 00:00:00', 4, 40, 1, 2, 0.5, 0, 0.5, 41, 'SENT');" &
                "insert into replaceout(invno, invdate, pcode, total, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, gross, remarks) values('22', '2024-05-25 00:00:00', 9, 48, 0, 0, 0, 0, 0, 48, '');" &
                "insert into replaceout(invno, invdate, pcode, total, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, gross, remarks) values('23', '2024-07-08 00:00:00', 4, 500, 0, 0, 0, 0, 0, 500, '');" &
                "insert into replaceoutdetail(invno, pno1, batchno, quantity, freequantity, rate, amount, mrp, discountper, discount, taxper, tax) values('21', 1, 'B1', 8, 1, 5, 40, 6, 0, 0, 5, 2);" &
                "insert into replaceoutdetail(invno, pno1, batchno, quantity, freequantity, rate, amount, mrp, discountper, discount, taxper, tax) values('22', 2, 'B2', 4, 0, 12, 48, 12, 0, 0, 0, 0);" &
                "insert into replaceoutdetail(invno, pno1, batchno, quantity, freequantity, rate, amount, mrp, discountper, discount, taxper, tax) values('23', 1, 'B1', 50, 0, 10, 500, 6, 0, 0, 0, 0);")
    End Sub

    ''' <summary>
    ''' Replace-in register for one ticked party. It lists that party's ins in the period with a
    ''' totals row, and returns Nothing when the party selection is rejected.
    ''' </summary>
    <Fact>
    Public Sub ReplaceInRegisterListsTheTickedPartysReplacementsWithTotals()
        Dim db As TestDb = NewDb()
        ' These ins carry no Rploutno and no detail lines, so the register reads only header
        ' columns. Credit numbers '3' and '12' are listed 3 first, which is not text order ('12'
        ' sorts before '3' as text). BETA's '7' and the July '8' must not appear.
        db.Exec("insert into replacein(creditno, creditdate, pcode, amount, lessdiscount, prodtax, roundedoff, gross, refno, remarks) values('12', '2024-05-10 00:00:00', 4, 100, 5, 12, 0.5, 107.5, 'R1', 'DAMAGED');" &
                "insert into replacein(creditno, creditdate, pcode, amount, lessdiscount, prodtax, roundedoff, gross, refno, remarks) values('3', '2024-05-02 00:00:00', 4, 50, 0, 6, 0, 56, 'R2', '');" &
                "insert into replacein(creditno, creditdate, pcode, amount, lessdiscount, prodtax, roundedoff, gross, refno, remarks) values('7', '2024-05-05 00:00:00', 9, 80, 0, 0, 0, 80, 'R3', '');" &
                "insert into replacein(creditno, creditdate, pcode, amount, lessdiscount, prodtax, roundedoff, gross, refno, remarks) values('8', '2024-07-05 00:00:00', 4, 999, 0, 0, 0, 999, 'R4', '');")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   ' The report writes its heading into DispRecord(1, 0) as "title|PMS|n", which
                   ' is the only cell checked here.
                   Dim DispRecord(10, 30) As Object
                   ' The period answered here matches the dates passed to the call. Answers must
                   ' be queued before the call that raises the dialogs.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   ' With this selection only ALPHA's rows come out, as the FindRow check for
                   ' BETA's credit "7" shows.
                   AnswerSelection(1, 1)
                   ' On success the returned map holds 1 under key "1". The same call returns
                   ' Nothing when a dialog is rejected or cancelled.
                   Dim result = New ReportEssReport2Net().ReplInRegister_main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("Replace In Report All|PMS|5", DispRecord(1, 0))
                   Assert.Equal("3", win.Cell(1, 0))
                   ' Dates are shown as dd/MM/yy.
                   Assert.Equal("02/05/24", win.Cell(1, 1))
                   Assert.Equal("ALPHA MEDICALS", win.Cell(1, 2))
                   Assert.Equal("12", win.Cell(2, 0))
                   Assert.Equal("100.00", win.Cell(2, 5))
                   Assert.Equal("107.50", win.Cell(2, 9))
                   ' FindRow returns -1 when no row in the column holds the text. Here that proves
                   ' BETA's credit 7 was left out.
                   Assert.Equal(-1, win.FindRow(0, "7"))
                   ' The totals row is found by its gross: 107.50 + 56.00 = 163.50. If the July
                   ' credit 8 (999) slipped in, no row would match, FindRow would return -1, and
                   ' the next assert would fail.
                   Dim total As Integer = win.FindRow(9, "163.50")
                   Assert.True(total > 2)
                   ' Total amount = 100 + 50 = 150.00; the discounts (5 and 0) do not reduce this
                   ' column.
                   Assert.Equal("150.00", win.Cell(total, 5))
                   ' the selection rejected: nothing is run
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   ' Rejecting the party dialog after the dates are answered must stop the report
                   ' before anything is drawn.
                   Answer(Of FrmCusparty)(Sub(f) f.cmdReject.PerformClick())
                   Assert.Null(New ReportEssReport2Net().ReplInRegister_main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP"))
               End Sub)
    End Sub

    ''' <summary>
    ''' Breakage reconciliation: for each party and product it puts the quantity and value replaced
    ''' in, split by line status, against what went out by replace-out or by sale repqty, and shows
    ''' the balance. It checks the plain rate, the Fast net rate, and a party name holding an
    ''' apostrophe.
    ''' </summary>
    <Fact>
    Public Sub RplBreakageReconciliationSetsEachPartysProductsInAgainstOut()
        Dim db As TestDb = NewDb()
        ' Status B and E lines of the same product go to separate in-columns. The F line of
        ' PARACET lands in the third in-column. Sale S1's repqty counts as out. Sale S2 is dated
        ' after the period, so its 50 pieces must not count.
        db.Exec("insert into product(pno1, pname) values(1, 'AMOXY 250');" &
                "insert into product(pno1, pname) values(2, 'PARACET 500');" &
                "insert into replacein(creditno, creditdate, pcode) values('C1', '2024-05-10 00:00:00', 4);" &
                "insert into replaceindetail(creditno, pno1, quantity, rate1, mrp, discount, status) values('C1', 1, 10, 5, 6, 2, 'B');" &
                "insert into replaceindetail(creditno, pno1, quantity, rate1, mrp, discount, status) values('C1', 1, 4, 5, 6, 0, 'E');" &
                "insert into replaceindetail(creditno, pno1, quantity, rate1, mrp, discount, status) values('C1', 2, 3, 10, 12, 0, 'F');" &
                "insert into replaceout(invno, invdate, pcode) values('O1', '2024-05-12 00:00:00', 4);" &
                "insert into replaceoutdetail(invno, pno1, quantity, rate, mrp, discount) values('O1', 1, 12, 5, 6, 0);" &
                "insert into sale(invno, invdate, pcode) values('S1', '2024-05-15 00:00:00', 4);" &
                "insert into saledetail(invno, pno1, repqty, rate, mrp, discount) values('S1', 2, 2, 10, 12, 0);" &
                "insert into sale(invno, invdate, pcode) values('S2', '2024-06-15 00:00:00', 4);" &
                "insert into saledetail(invno, pno1, repqty, rate, mrp, discount) values('S2', 2, 50, 10, 12, 0);")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1, 2, 1)
                   AnswerSelection(1, 1, 2, 1)
                   ' Two selection answers are queued above, one for each dialog this entry point
                   ' raises, in the order it raises them.
                   Dim result = New ReportEssReport2Net().Sk_RplOutReport_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("BREAKAGE-EXPIRY RPL BREAKAGE |PMS|5", DispRecord(1, 0))
                   Assert.Equal("ALPHA MEDICALS", win.Cell(2, 0))
                   ' AMOXY 250: in B 10 (10 x 5 - 2 = 48) and E 4 (20), out 12 (60)
                   Assert.Equal({"AMOXY 250", "10", "4", "0", "14", "68.00", "12", "60.00", "-2", "-8.00"}, win.RowCells(3))
                   ' PARACET 500: in S 3 (30), out by sale 2 (20); June's sale is outside the period
                   Assert.Equal({"PARACET 500", "0", "0", "3", "3", "30.00", "2", "20.00", "-1", "-10.00"}, win.RowCells(4))
                   ' Totals: in 10 + 4 + 3 = 17 worth 68 + 30 = 98, and out 12 + 2 = 14 worth 60 +
                   ' 20 = 80. Balance 14 - 17 = -3 and 80 - 98 = -18.
                   Assert.Equal({"TOTAL : ", "10", "4", "3", "17", "98.00", "14", "80.00", "-3", "-18.00"}, win.RowCells(5))
                   ' Fast mode, no party ticked (all are taken), net rate: MRP less discount
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1, 2, 1)
                   AnswerSelection(2, 2)
                   ' At the net rate (MRP less the line discount), in = (10 x 6 - 2) + 4 x 6 + 3 x
                   ' 12 = 58 + 24 + 36 = 118 and out = 12 x 6 + 2 x 12 = 72 + 24 = 96. That gives
                   ' a balance of 96 - 118 = -22.
                   Call New ReportEssReport2Net().Sk_RplOutReport_Fast_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal({"TOTAL : ", "10", "4", "3", "17", "118.00", "14", "96.00", "-3", "-22.00"}, win.RowCells(5))
                   ' A party name with an apostrophe, ticked: its rows are listed as before.
                   db.Exec("update party set pname = 'ALPHA''S MEDICALS' where pcode = 4;")
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1, 2, 1)
                   AnswerSelection(1, 1, 2, 1)
                   Call New ReportEssReport2Net().Sk_RplOutReport_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal("ALPHA'S MEDICALS", win.Cell(2, 0))
                   Assert.Equal({"TOTAL : ", "10", "4", "3", "17", "98.00", "14", "80.00", "-3", "-18.00"}, win.RowCells(5))
               End Sub)
    End Sub

    ''' <summary>
    ''' Two edge cases of the reconciliation. Two out lines with equal quantity and rate, one a
    ''' replace-out and one a sale, must both count. A new party whose first product matches the
    ''' previous party's last product must still open its own product row.
    ''' </summary>
    <Fact>
    Public Sub RplBreakageReconciliationCountsEqualOutLinesAndStartsEachPartysOwnProductRow()
        Dim db As TestDb = NewDb()
        ' GAMMA is added with the same accounttype as ALPHA. Only GAMMA has a PARACET in-line, and
        ' only ALPHA has PARACET outs.
        db.Exec("insert into party(pcode, pname, accounttype) values(5, 'GAMMA MEDICALS', 1);" &
                "insert into product(pno1, pname) values(1, 'AMOXY 250');" &
                "insert into product(pno1, pname) values(2, 'PARACET 500');" &
                "insert into replacein(creditno, creditdate, pcode) values('C1', '2024-05-10 00:00:00', 4);" &
                "insert into replaceindetail(creditno, pno1, quantity, rate1, mrp, discount, status) values('C1', 1, 10, 5, 6, 0, 'B');" &
                "insert into replacein(creditno, creditdate, pcode) values('C2', '2024-05-11 00:00:00', 5);" &
                "insert into replaceindetail(creditno, pno1, quantity, rate1, mrp, discount, status) values('C2', 2, 3, 10, 12, 0, 'B');" &
                "insert into replaceout(invno, invdate, pcode) values('O1', '2024-05-12 00:00:00', 4);" &
                "insert into replaceoutdetail(invno, pno1, quantity, rate, mrp, discount) values('O1', 2, 2, 10, 12, 0);" &
                "insert into sale(invno, invdate, pcode) values('S1', '2024-05-15 00:00:00', 4);" &
                "insert into saledetail(invno, pno1, repqty, rate, mrp, discount) values('S1', 2, 2, 10, 12, 0);")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1, 2, 1)
                   ' The second dialog is answered differently from the first test's, which is why
                   ' the rows here are located with FindRow rather than fixed row numbers.
                   AnswerSelection(2, 1)
                   Call New ReportEssReport2Net().Sk_RplOutReport_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' ALPHA's PARACET 500 went out twice alike (replace-out 2 x 10 and sale 2 x 10): both count.
                   Assert.Equal({"PARACET 500", "0", "0", "0", "0", "0.00", "4", "40.00", "4", "40.00"}, win.RowCells(win.FindRow(0, "PARACET 500")))
                   ' GAMMA's first product is ALPHA's last: it still gets its own row under GAMMA's heading.
                   Dim r As Integer = win.FindRow(0, "GAMMA MEDICALS")
                   ' RowCells(r, 2) reads just the first two cells: the party heading row holds
                   ' the name and an empty second cell.
                   Assert.Equal({"GAMMA MEDICALS", ""}, win.RowCells(r, 2))
                   ' GAMMA's PARACET row carries only its own in-line (3 x 10 = 30) and none of
                   ' ALPHA's outs, so the balance is -3 and -30.00.
                   Assert.Equal({"PARACET 500", "3", "0", "0", "3", "30.00", "0", "0", "-3", "-30.00"}, win.RowCells(r + 1))
               End Sub)
    End Sub

    ''' <summary>
    ''' Product-wise replace-in register: quantity, free quantity and amount summed per product,
    ''' first for the ticked party and then with nothing ticked.
    ''' </summary>
    <Fact>
    Public Sub ReplaceInProductWiseRegisterSumsTheTickedPartysProducts()
        Dim db As TestDb = NewDb()
        AddReplacements(db)
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   ' Rows hold serial, product, quantity, free and amount. Row 3 stays empty and
                   ' the totals row is row 4. The heading text is what this entry point writes,
                   ' even though it reads as a sale report.
                   Dim result = New ReportEssReport2Net().ProdwiseRInRegister_MAIN(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("HQtr/Party Wise Sale Report|PMS|5", DispRecord(1, 0))
                   Assert.Equal({"1", "AMOXY 250", "10", "2", "50.00"}, win.RowCells(1))
                   Assert.Equal({"2", "PARACET 500", "3", "0", "30.00"}, win.RowCells(2))
                   ' "Total : 2" counts product rows, not bills. 80.00 = 50 + 30 from in 5.
                   Assert.Equal({"", "Total : 2", "", "", "80.00"}, win.RowCells(4))
                   ' nothing ticked: both parties
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   ' With nothing ticked, every party is taken: PARACET adds BETA's in 6, giving 3
                   ' + 5 = 8, 0 + 1 = 1 free and 30 + 60 = 90. The total is 50 + 90 = 140. The
                   ' July in 7 still stays out.
                   AnswerSelection()
                   Call New ReportEssReport2Net().ProdwiseRInRegister_MAIN(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal({"2", "PARACET 500", "8", "1", "90.00"}, win.RowCells(2))
                   Assert.Equal({"", "Total : 2", "", "", "140.00"}, win.RowCells(4))
               End Sub)
    End Sub

    ''' <summary>
    ''' Replace-out register: one row per out bill of the ticked party, with each header column, a
    ''' count of bills and summed columns.
    ''' </summary>
    <Fact>
    Public Sub ReplaceOutRegisterListsTheTickedPartysReplaceOutsWithTotals()
        Dim db As TestDb = NewDb()
        AddReplacements(db)
        ' Out 20 shares out 21's date and is the only one with freight, so it tests both the order
        ' of same-day bills and the freight column.
        db.Exec("insert into replaceout(invno, invdate, pcode, total, prodwisediscount, prodwisetax, cashdiscount, frieght, roundedoff, gross, remarks) values('20', '2024-05-12 00:00:00', 4, 10, 0, 0, 0, 1, 0, 11, '');")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   Dim result = New ReportEssReport2Net().ReplOutRegister_MAIN(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("Replace Out Report All|PMS|5", DispRecord(1, 0))
                   ' Columns are invoice, date, party, address, city, total, product discount,
                   ' product tax, cash discount, freight, rounded off, gross and remarks.
                   Assert.Equal({"20", "12/05/24", "ALPHA MEDICALS", "MAIN ROAD", "PUNE", "10.00", "0.00", "0.00", "0.00", "1.00", "0.00", "11.00", ""}, win.RowCells(1))
                   Assert.Equal({"21", "12/05/24", "ALPHA MEDICALS", "MAIN ROAD", "PUNE", "40.00", "1.00", "2.00", "0.50", "0.00", "0.50", "41.00", "SENT"}, win.RowCells(2))
                   ' Sums over outs 20 and 21: 10 + 40 = 50, freight 1, gross 11 + 41 = 52. BETA's
                   ' out 22 and the July out 23 are excluded.
                   Assert.Equal({"", "", "Total : 2", "", "", "50.00", "1.00", "2.00", "0.50", "1.00", "0.50", "52.00", ""}, win.RowCells(4))
                   ' the selection rejected: nothing is run
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   Answer(Of FrmCusparty)(Sub(f) f.cmdReject.PerformClick())
                   Assert.Null(New ReportEssReport2Net().ReplOutRegister_MAIN(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP"))
               End Sub)
    End Sub

    ''' <summary>
    ''' Product-wise replace-out register with both parties ticked. A cancelled date dialog alone is
    ''' enough to stop it.
    ''' </summary>
    <Fact>
    Public Sub ReplaceOutProductWiseRegisterSumsTheTickedPartysProducts()
        Dim db As TestDb = NewDb()
        AddReplacements(db)
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   ' This selection ticks both parties, as the PARACET row (BETA's out 22) shows.
                   AnswerSelection(1, 1, 1, 2)
                   Dim result = New ReportEssReport2Net().ProdwiseROutRegister_main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("Replace Out Product Wise Report|PMS|5", DispRecord(1, 0))
                   ' Without the date filter, the July out 23 would raise AMOXY to 58 pieces and
                   ' 540.00.
                   Assert.Equal({"1", "AMOXY 250", "8", "1", "40.00"}, win.RowCells(1))
                   Assert.Equal({"2", "PARACET 500", "4", "0", "48.00"}, win.RowCells(2))
                   ' 88.00 = 40 + 48. The totals row again sits one row after a blank row.
                   Assert.Equal({"", "Total : 2", "", "", "88.00"}, win.RowCells(4))
                   ' the date dialog cancelled: nothing is run
                   Answer(Of FrmDateDialog)(Sub(f) f.cmdCancel.PerformClick())
                   Assert.Null(New ReportEssReport2Net().ProdwiseROutRegister_main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP"))
               End Sub)
    End Sub

    ''' <summary>
    ''' Combined register: a replace-in section followed by a replace-out section, each with its own
    ''' title row, bill rows and totals row.
    ''' </summary>
    <Fact>
    Public Sub ReplaceInReplaceOutRegisterListsBothSectionsWithTotals()
        Dim db As TestDb = NewDb()
        AddReplacements(db)
        ' An April in for ALPHA, before the period. It would lift ALPHA's in total to 150 if dates
        ' were ignored.
        db.Exec("insert into replacein(creditno, creditdate, pcode, amount, gross) values('4', '2024-04-20 00:00:00', 4, 70, 70);")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   Dim result = New ReportEssReport2Net().ReplInReplOutRegister_MAIN(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("REPLACEMENT REPORTS->RPL IN-RPL OUT REGISTER|PMS|3", DispRecord(1, 0))
                   Assert.Equal("Replace In Report", win.Cell(2, 2))
                   ' In rows leave the cash-discount and freight columns blank, because replacein
                   ' has neither. Reference number and remarks follow the gross.
                   Assert.Equal({"5", "10/05/24", "ALPHA MEDICALS", "MAIN ROAD", "PUNE", "80.00", "2.00", "4.00", "", "", "0.50", "82.50", "R1", "DAMAGED"}, win.RowCells(3))
                   Assert.Equal({"", "", "Total : 1", "", "", "80.00", "2.00", "4.00", "", "", "0.50", "82.50", "", ""}, win.RowCells(5))
                   Assert.Equal("Replace Out Report", win.Cell(7, 2))
                   ' Out rows fill the two columns that in rows leave blank and end with one empty
                   ' cell, so both sections keep the same width of 14.
                   Assert.Equal({"21", "12/05/24", "ALPHA MEDICALS", "MAIN ROAD", "PUNE", "40.00", "1.00", "2.00", "0.50", "0.00", "0.50", "41.00", "SENT", ""}, win.RowCells(8))
                   Assert.Equal({"", "", "Total : 1", "", "", "40.00", "1.00", "2.00", "0.50", "0.00", "0.50", "41.00", "", ""}, win.RowCells(10))
                   ' _g160318 (its own body), nothing ticked: both parties
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection()
                   ' This variant labels totals "Total-2" rather than "Total : 1", and with
                   ' nothing ticked it takes both parties, so BETA's in 6 is on row 4.
                   Call New ReportEssReport2Net().ReplInReplOutRegister_MAIN_g160318(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal("6", win.Cell(4, 0))
                   ' In totals: amount 80 + 60 = 140 and gross 82.50 + 63 = 145.50. The April in 4
                   ' adds nothing.
                   Assert.Equal({"Total-2", "140.00", "145.50"}, {win.Cell(6, 2), win.Cell(6, 5), win.Cell(6, 11)})
                   ' Out totals on row 13: 40 + 48 = 88 and gross 41 + 48 = 89.
                   Assert.Equal({"Total-2", "88.00", "89.00"}, {win.Cell(13, 2), win.Cell(13, 5), win.Cell(13, 11)})
               End Sub)
    End Sub

    ''' <summary>
    ''' Product-wise combined register: in products summed, then out products summed, for the ticked
    ''' party.
    ''' </summary>
    <Fact>
    Public Sub ReplaceInOutProductWiseRegisterSumsInAndOutPerProduct()
        Dim db As TestDb = NewDb()
        AddReplacements(db)
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   Dim result = New ReportEssReport2Net().ProdwiseRInROutegister_MAIN(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("HQtr / Party Wise Sale Report|PMS|5", DispRecord(1, 0))
                   ' The two sections label their totals rows differently ("Total-2" for ins,
                   ' "Total : 1" for outs), and the asserts hold each as written.
                   Assert.Equal("Replace In Products", win.Cell(2, 1))
                   Assert.Equal({"1", "AMOXY 250", "10", "2", "50.00"}, win.RowCells(3))
                   Assert.Equal({"2", "PARACET 500", "3", "0", "30.00"}, win.RowCells(4))
                   Assert.Equal({"", "Total-2", "", "", "80.00"}, win.RowCells(5))
                   Assert.Equal("Replace Out Report", win.Cell(7, 1))
                   ' ALPHA's only out is 21, so one product row of 8 + 1 free worth 40.00.
                   Assert.Equal({"1", "AMOXY 250", "8", "1", "40.00"}, win.RowCells(8))
                   Assert.Equal({"", "Total : 1", "", "", "40.00"}, win.RowCells(10))
                   ' the selection rejected: nothing is run
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   Answer(Of FrmCusparty)(Sub(f) f.cmdReject.PerformClick())
                   Assert.Null(New ReportEssReport2Net().ProdwiseRInROutegister_MAIN(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP"))
               End Sub)
    End Sub

    ''' <summary>
    ''' The same combined product-wise register with a cases column added, for BETA alone.
    ''' </summary>
    <Fact>
    Public Sub ReplaceInOutProductWiseRegisterPustakPAddsCasesPerProduct()
        Dim db As TestDb = NewDb()
        AddReplacements(db)
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   ' This selection picks BETA alone, as the rows show only PARACET from in 6 and
                   ' out 22.
                   AnswerSelection(1, 2)
                   Dim result = New ReportEssReport2Net().ProdwiseRInROutegisterPustakP_main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("Replace In Product Wise Report|PMS|5", DispRecord(1, 0))
                   ' BETA: in PARACET 500 5 + 1 free, 0.25 a piece: 1.50; out 4: 1.00
                   Assert.Equal({"2", "PARACET 500", "5", "1", "60.00", "1.50"}, win.RowCells(3))
                   Assert.Equal({"", "Total : 1", "", "", "60.00", "1.50"}, win.RowCells(5))
                   Assert.Equal("Replace Out Report", win.Cell(7, 1))
                   Assert.Equal({"2", "PARACET 500", "4", "0", "48.00", "1.00"}, win.RowCells(8))
                   Assert.Equal({"", "Total : 1", "", "", "48.00", "1.00"}, win.RowCells(10))
                   ' no replacement in June: an empty list, nothing is run
                   AnswerDates(#6/1/2024#, #6/30/2024#)
                   AnswerSelection()
                   ' With no bill in the period, the entry point returns Nothing instead of
                   ' drawing empty sections.
                   Assert.Null(New ReportEssReport2Net().ProdwiseRInROutegisterPustakP_main(win, db.ConnectionString, False, #6/1/2024#, #6/30/2024#, 0, DispRecord, "OP"))
               End Sub)
    End Sub

    ''' <summary>
    ''' Party-wise in/out listing with quantities to one decimal, converted by pack size and case
    ''' size into balance and charge lines, first for one ticked party and product and then for all.
    ''' </summary>
    <Fact>
    Public Sub PartyWiseReplaceInOutListsOutAndInWithBalanceAndCharge()
        Dim db As TestDb = NewDb()
        AddReplacements(db)
        ' Only AMOXY gets a pack2. PARACET stays without one, which the second half relies on.
        db.Exec("update product set pack2 = 12 where pno1 = 1;")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   ' The party and product grids each get row 1 ticked and Text1 is set to "2"
                   ' before OK. The rows that follow hold ALPHA and AMOXY alone.
                   Answer(Of FrmCusparty)(Sub(f)
                                              f.MSHFlexGrid1.set_TextMatrix(1, 1, "1")
                                              f.MSHFlexGrid2.set_TextMatrix(1, 1, "1")
                                              f.Text1.Text = "2"
                                              f.cmdOK.PerformClick()
                                          End Sub)
                   Dim result = New ReportEssReport2Net().Sk_RplInOutReport_071009_main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("Party Wise Rpl-In/Out|PMS|5", DispRecord(1, 0))
                   ' ALPHA, AMOXY 250 only: out 8, in 10 (10 / 0.5 a case = 20 cases; 10 x pack 12 = 120)
                   Assert.Equal("ALPHA MEDICALS", win.Cell(2, 0))
                   Assert.Equal("RPL-OUT", win.Cell(3, 0))
                   ' Out rows list invoice, date, product, quantity, amount, two blank cells and
                   ' the product code.
                   Assert.Equal({"21", "12/05/24", "AMOXY 250", "8.0", "40.00", "", "", "A1"}, win.RowCells(4))
                   Assert.Equal("RPL-IN", win.Cell(5, 0))
                   Assert.Equal({"5", "10/05/24", "AMOXY 250", "10.0", "50.00", "", "", "A1"}, win.RowCells(6))
                   Assert.Equal({"TOTAL QTY OUT", "8.0"}, {win.Cell(8, 0), win.Cell(8, 1)})
                   ' The bracketed figure is the in quantity times pack2: 10 x 12 = 120.0.
                   Assert.Equal({"TOTAL QTY IN", "10.0 (120.0)"}, {win.Cell(9, 0), win.Cell(9, 1)})
                   ' Balance = out less the packed in quantity: 8 - 120 = -112.0.
                   Assert.Equal({"BALANCE QTY", "-112.0"}, {win.Cell(12, 0), win.Cell(12, 1)})
                   ' 20.0 = in quantity over the case size: 10 / 0.5.
                   Assert.Equal({"TOTAL CHARGE", "20.0"}, {win.Cell(13, 0), win.Cell(13, 1)})
                   ' nothing ticked: every party and product; ALPHA's two lines in sum up
                   db.Exec("update product set dpack = 1 where pno1 = 2;")
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection()
                   Call New ReportEssReport2Net().Sk_RplInOutReport_071009_main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Dim total As Integer = win.FindRow(0, "TOTAL")
                   ' ALPHA's totals row adds in 5's two lines: 10 + 3 = 13.0 and 50 + 30 = 80.00.
                   Assert.Equal({"13.0", "80.00"}, {win.Cell(total, 3), win.Cell(total, 4)})
                   ' PARACET 500 has no pack: only AMOXY's 10 x 12 counts
                   Assert.Equal({"TOTAL QTY IN", "13.0 (120.0)"}, {win.Cell(total + 3, 0), win.Cell(total + 3, 1)})
                   Assert.Equal("BETA PHARMA", win.Cell(total + 9, 0))
                   ' an out line takes no case size (not the last in line's): BETA's cases are its 5 in / 0.25 = 20
                   Assert.Equal({"22", "25/05/24", "PARACET 500", "4.0", "48.00", "0", "0", "P2"}, win.RowCells(total + 11))
                   ' BETA's cases come only from its in: 5 / 0.25 = 20. The bracket is 0.0 with no
                   ' pack2.
                   Assert.Equal({"NO OF CASES", "20 (0.0)"}, {win.Cell(total + 17, 0), win.Cell(total + 17, 1)})
               End Sub)
    End Sub

    ''' <summary>
    ''' Bill copy: every line of every replace-in and replace-out bill for the ticked party,
    ''' followed by a grand total. The g160318 body is then checked for its grouping, for duplicate
    ''' lines and for a Null free quantity.
    ''' </summary>
    <Fact>
    Public Sub ReplacementBillCopyListsEachBillsLinesWithGrandTotal()
        Dim db As TestDb = NewDb()
        AddReplacements(db)
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   ' Columns are bill, date, party, city, product, blank, batch, blank, quantity,
                   ' free, total quantity, MRP, MRP value, rate, discount %, discount, tax type,
                   ' tax and amount.
                   Dim result = New ReportEssReport2Net().AS_ReplaceInOutBillCopyRegister_150911_MAIN(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("REPLACEMENT REPORTS->BILL COPY|PMS|3", DispRecord(1, 0))
                   Assert.Equal("Replacement IN", win.Cell(1, 2))
                   ' Total quantity 10 + 2 = 12, and MRP value = total quantity x MRP = 12 x 6 =
                   ' 72.00. A continuation line of the same bill (next row) leaves the bill fields
                   ' blank.
                   Assert.Equal({"5", "10/05/24", "ALPHA MEDICALS", "PUNE", "AMOXY 250", "", "B1", "", "10", "2", "12", "6.00", "72.00", "5.00", "2", "1.00", "5", "2.50", "50.00"}, win.RowCells(2))
                   Assert.Equal({"", "", "", "", "PARACET 500", "", "B2", "", "3", "0", "3", "12.00", "36.00", "10.00", "0", "0.00", "5", "1.50", "30.00"}, win.RowCells(3))
                   Assert.Equal("Replacement OUT", win.Cell(4, 2))
                   ' Out 21: 8 + 1 = 9 and 9 x 6 = 54.00.
                   Assert.Equal({"21", "12/05/24", "ALPHA MEDICALS", "PUNE", "AMOXY 250", "", "B1", "", "8", "1", "9", "6.00", "54.00", "5.00", "0", "0.00", "5", "2.00", "40.00"}, win.RowCells(5))
                   ' "Grand Total: 2" counts bills (5 and 21). The sums are quantity 10 + 3 + 8 =
                   ' 21, total 24, MRP value 72 + 36 + 54 = 162, tax 2.5 + 1.5 + 2 = 6 and amount
                   ' 50 + 30 + 40 = 120.
                   Assert.Equal({"", "", "Grand Total: 2", "", "", "", "", "", "21", "3", "24", "", "162.00", "", "", "1.00", "", "6.00", "120.00"}, win.RowCells(7))
                   ' _g160318 (its own body): grouped by party, replace out only, nothing ticked: both parties
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   ' The second grid's row 2 is ticked and Check1 is set. The result groups by
                   ' party with outs alone, and no party is ticked, so both are taken.
                   Answer(Of FrmCusparty)(Sub(f)
                                              f.MSHFlexGrid2.set_TextMatrix(2, 1, "1")
                                              f.Check1.Checked = True
                                              f.cmdOK.PerformClick()
                                          End Sub)
                   Call New ReportEssReport2Net().AS_ReplaceInOutBillCopyRegister_150911_MAIN_g160318(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' Column 4 carries the party heading followed by its product, for each party.
                   Assert.Equal({"ALPHA MEDICALS", "AMOXY 250", "BETA PHARMA", "PARACET 500"}, {win.Cell(2, 4), win.Cell(3, 4), win.Cell(4, 4), win.Cell(5, 4)})
                   ' Outs 21 and 22 only: quantity 8 + 4 = 12, total 9 + 4 = 13, MRP value 54 + 48
                   ' = 102 and amount 40 + 48 = 88.
                   Assert.Equal({"Grand Total: 2", "12", "13", "102.00", "88.00"}, {win.Cell(7, 4), win.Cell(7, 8), win.Cell(7, 10), win.Cell(7, 12), win.Cell(7, 18)})
                   ' a second, identical PARACET line in bill 5 counts too, in both bodies
                   db.Exec("insert into replaceindetail(creditno, pno1, batchno, quantity, quantityfree, rate1, amount, status, mrp, discountper, discount, taxtype, taxamount) values('5', 2, 'B2', 3, 0, 10, 30, 'E', 12, 0, 0, 5, 1.5);")
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   Call New ReportEssReport2Net().AS_ReplaceInOutBillCopyRegister_150911_MAIN(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Dim total As Integer = win.FindRow(2, "Grand Total: 2")
                   ' The copy adds 3, 3, 36 and 30: 21 + 3 = 24, 24 + 3 = 27, 162 + 36 = 198 and
                   ' 120 + 30 = 150.
                   Assert.Equal({"24", "27", "198.00", "150.00"}, {win.Cell(total, 8), win.Cell(total, 10), win.Cell(total, 12), win.Cell(total, 18)})
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   Call New ReportEssReport2Net().AS_ReplaceInOutBillCopyRegister_150911_MAIN_g160318(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   total = win.FindRow(2, "Grand Total: 2")
                   Assert.Equal({"24", "27", "198.00", "150.00"}, {win.Cell(total, 8), win.Cell(total, 10), win.Cell(total, 12), win.Cell(total, 18)})
                   ' a line with no free quantity entered (Null) still counts in TOT QTY and MRP VALUE, in both bodies
                   db.Exec("update replaceindetail set quantityfree = null where creditno = '5' and pno1 = 1;")
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   Call New ReportEssReport2Net().AS_ReplaceInOutBillCopyRegister_150911_MAIN(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   total = win.FindRow(2, "Grand Total: 2")
                   ' AMOXY's total quantity falls from 12 to 10, so 27 - 2 = 25, and its MRP value
                   ' from 72 to 60, so 198 - 12 = 186.
                   Assert.Equal({"25", "186.00"}, {win.Cell(total, 10), win.Cell(total, 12)})
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   Call New ReportEssReport2Net().AS_ReplaceInOutBillCopyRegister_150911_MAIN_g160318(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   total = win.FindRow(2, "Grand Total: 2")
                   Assert.Equal({"25", "186.00"}, {win.Cell(total, 10), win.Cell(total, 12)})
               End Sub)
    End Sub

    ''' <summary>
    ''' Status-wise bill copy: in lines grouped under their status with a subtotal per status and a
    ''' grand total. The g160318 body groups by party across every status.
    ''' </summary>
    <Fact>
    Public Sub ReplacementBillCopyStatusWiseListsTheTickedStatusWithTotals()
        Dim db As TestDb = NewDb()
        AddReplacements(db)
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   ' no party ticked (both are taken), status BREAKAGE only
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   ' This selection ticks no party, so both are taken, and picks the BREAKAGE
                   ' status, so only status B lines remain.
                   AnswerSelection(2, 2)
                   Dim result = New ReportEssReport2Net().NK_ReplaceInOutBillCopy_status_MAIN(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("REPLACEMENT REPORTS-BILL COPY STATUS WISE|PMS|3", DispRecord(1, 0))
                   Assert.Equal("BREAKAGE", win.Cell(1, 2))
                   ' The last column names the status. In 5's E line of PARACET is left out under
                   ' BREAKAGE.
                   Assert.Equal({"5", "10/05/24", "ALPHA MEDICALS", "PUNE", "AMOXY 250", "", "B1", "", "10", "2", "12", "6.00", "72.00", "5.00", "2", "1.00", "5", "2.50", "50.00", "BREAKAGE"}, win.RowCells(2))
                   Assert.Equal({"6", "20/05/24", "BETA PHARMA", "NASIK", "PARACET 500", "", "B2", "", "5", "1", "6", "12.00", "72.00", "12.00", "0", "0.00", "5", "3.00", "60.00", "BREAKAGE"}, win.RowCells(3))
                   ' B subtotal: quantity 10 + 5 = 15, free 3, total 18, MRP value 72 + 6 x 12 =
                   ' 144, discount 1, tax 2.5 + 3 = 5.5 and amount 50 + 60 = 110. It equals the
                   ' grand total, as only one status is listed.
                   Assert.Equal({"", "", "B Total: 2", "", "", "", "", "", "15", "3", "18", "", "144.00", "", "", "1.00", "", "5.50", "110.00", ""}, win.RowCells(4))
                   Assert.Equal({"", "", "Grand Total: 2", "", "", "", "", "", "15", "3", "18", "", "144.00", "", "", "1.00", "", "5.50", "110.00", ""}, win.RowCells(6))
                   ' _g160318 (its own body): grouped by party, every status: three bills (ALPHA's 5 counts once per status)
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   ' Check1 alone, with no grid ticks, gives every status grouped by party.
                   Answer(Of FrmCusparty)(Sub(f)
                                              f.Check1.Checked = True
                                              f.cmdOK.PerformClick()
                                          End Sub)
                   Call New ReportEssReport2Net().NK_ReplaceInOutBillCopy_status_MAIN_g160318(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Dim total As Integer = win.FindRow(4, "Grand Total: 3")
                   ' In 5 has a B line and an E line, so it is counted once under each status,
                   ' giving 3 bills. Totals: 10 + 3 + 5 = 18, total 21, MRP 72 + 36 + 72 = 180,
                   ' tax 2.5 + 1.5 + 3 = 7 and amount 140. No outs are included.
                   Assert.Equal({"18", "3", "21", "180.00", "1.00", "7.00", "140.00"}, {win.Cell(total, 8), win.Cell(total, 9), win.Cell(total, 10), win.Cell(total, 12), win.Cell(total, 15), win.Cell(total, 17), win.Cell(total, 18)})
                   ' a line with no free quantity entered (Null) still counts its quantity in TOT QTY and MRP VALUE
                   db.Exec("update replaceindetail set quantityfree = null where creditno = '6';")
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(2, 2)
                   Call New ReportEssReport2Net().NK_ReplaceInOutBillCopy_status_MAIN(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal({"5", "5", "60.00"}, {win.Cell(3, 8), win.Cell(3, 10), win.Cell(3, 12)})
                   ' Grand totals drop by the lost free piece: total 18 - 1 = 17 and MRP value 144
                   ' - 12 = 132.
                   Assert.Equal({"Grand Total: 2", "17", "132.00"}, {win.Cell(6, 2), win.Cell(6, 10), win.Cell(6, 12)})
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   Answer(Of FrmCusparty)(Sub(f)
                                              f.Check1.Checked = True
                                              f.cmdOK.PerformClick()
                                          End Sub)
                   Call New ReportEssReport2Net().NK_ReplaceInOutBillCopy_status_MAIN_g160318(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   total = win.FindRow(4, "Grand Total: 3")
                   ' In the grouped body: 21 - 1 = 20 and 180 - 12 = 168.
                   Assert.Equal({"20", "168.00"}, {win.Cell(total, 10), win.Cell(total, 12)})
               End Sub)
    End Sub

    ''' <summary>
    ''' Summary that sets the period's outs, at their fixed quantity and rate, against the ins made
    ''' against those outs, ending with balance lines. No party dialog is answered here; only the
    ''' dates are.
    ''' </summary>
    <Fact>
    Public Sub ReplaceInOutRegisterSummarySetsOutsFixedQtyAgainstTheirReplaceIns()
        Dim db As TestDb = NewDb()
        AddReplacements(db)
        ' FixQty and FixRate differ from the lines' quantity and amount for out 21 (9 vs 8, 45 vs
        ' 40), so the asserts show which figures each column uses.
        db.Exec("update replaceoutdetail set FixQty = 9, FixRate = 45 where invno = '21';" &
                "update replaceoutdetail set FixQty = 4, FixRate = 48 where invno = '22';")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   Dim result = New ReportEssReport2Net().RG_RplInOutRegister_Summary(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("REPLACE IN / OUT REGISTER SUMMARY|PMS|3", DispRecord(1, 0))
                   Assert.Equal("Out Report", win.Cell(2, 2))
                   ' Cells 4, 5 and 6 hold the line quantity 8, FixQty 9 and FixRate 45.00.
                   Assert.Equal({"21", "AMOXY 250", "B1", "8", "9", "45.00"}, {win.Cell(3, 0), win.Cell(3, 2), win.Cell(3, 3), win.Cell(3, 4), win.Cell(3, 5), win.Cell(3, 6)})
                   Assert.Equal({"22", "PARACET 500", "B2", "4", "4", "48.00"}, {win.Cell(4, 0), win.Cell(4, 2), win.Cell(4, 3), win.Cell(4, 4), win.Cell(4, 5), win.Cell(4, 6)})
                   ' Out totals use FixQty and FixRate: 9 + 4 = 13 and 45 + 48 = 93.
                   Assert.Equal({"Total : 2", "13", "93.00"}, {win.Cell(5, 2), win.Cell(5, 5), win.Cell(5, 6)})
                   ' the replace-ins made against outs 21 and 22 (in 7 is against July's out 23)
                   Assert.Equal("In Report", win.Cell(7, 2))
                   ' In 5's two lines are both labelled with the out they were made against, 21.
                   Assert.Equal({"21", "21"}, {win.Cell(8, 0), win.Cell(9, 0)})
                   Assert.Equal({"22", "PARACET 500", "5", "60.00"}, {win.Cell(10, 0), win.Cell(10, 2), win.Cell(10, 5), win.Cell(10, 6)})
                   ' In totals: 10 + 3 + 5 = 18 and 50 + 30 + 60 = 140. In 7 is against out 23 and
                   ' stays out.
                   Assert.Equal({"Total : 3", "18", "140.00"}, {win.Cell(11, 2), win.Cell(11, 5), win.Cell(11, 6)})
                   ' Balance = out less in: 13 - 18 = -5, and on the next row 93 - 140 = -47.00.
                   Assert.Equal("Balance Qty. : -5", win.Cell(13, 2))
                   Assert.Equal("Balance Amt. : -47.00", win.Cell(14, 2))
                   ' the date dialog cancelled: nothing is run
                   Answer(Of FrmDateDialog)(Sub(f) f.cmdCancel.PerformClick())
                   Assert.Null(New ReportEssReport2Net().RG_RplInOutRegister_Summary(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP"))
                   ' _g01082018 (self-contained): the same outs, then the ins without a title or totals
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   ' The date answer is queued again because the cancel above used the previous
                   ' one. This body must give the same out and in figures.
                   Call New ReportEssReport2Net().RG_RplInOutRegister_Summary_g01082018(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal({"Total : 2", "13", "93.00"}, {win.Cell(5, 2), win.Cell(5, 5), win.Cell(5, 6)})
                   Assert.Equal({"22", "PARACET 500", "5", "60.00"}, {win.Cell(10, 0), win.Cell(10, 2), win.Cell(10, 5), win.Cell(10, 6)})
               End Sub)
    End Sub

    ''' <summary>
    ''' Detail register: for each party the outs at fixed quantity and rate, then the ins made
    ''' against them, each party's balance, and a running total balance. It covers the Fast,
    ''' g01082018 and g160318 bodies, and an out number with leading zeros.
    ''' </summary>
    <Fact>
    Public Sub ReplaceInOutRegisterDetailSetsEachPartysOutsAgainstTheirReplaceIns()
        Dim db As TestDb = NewDb()
        AddReplacements(db)
        ' Both parties now share accounttype 1, which the nothing-ticked Fast run below relies on
        ' to list BETA.
        db.Exec("update party set accounttype = 1 where pcode = 9;" &
                "update replaceoutdetail set FixQty = 9, FixRate = 45 where invno = '21';" &
                "update replaceoutdetail set FixQty = 4, FixRate = 48 where invno = '22';")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   Dim result = New ReportEssReport2Net().RG_RplInOutRegister_Detail(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("Rpl In Out Register (Detail)|PMS|3", DispRecord(1, 0))
                   Assert.Equal({"ALPHA MEDICALS", "Out Report"}, {win.Cell(2, 2), win.Cell(4, 2)})
                   Assert.Equal({"21", "AMOXY 250", "B1", "8", "9", "45.00", "SENT"}, {win.Cell(5, 0), win.Cell(5, 2), win.Cell(5, 3), win.Cell(5, 4), win.Cell(5, 5), win.Cell(5, 6), win.Cell(5, 7)})
                   ' ALPHA's out total uses FixQty and FixRate: 9 and 45.00.
                   Assert.Equal({"Total : 1", "9", "45.00"}, {win.Cell(6, 2), win.Cell(6, 5), win.Cell(6, 6)})
                   ' in 5 was made against out 21: AMOXY 250 10 (50.00) and PARACET 500 3 (30.00)
                   Assert.Equal({"In Report", "21", "21", "DAMAGED"}, {win.Cell(8, 2), win.Cell(9, 0), win.Cell(10, 0), win.Cell(9, 7)})
                   ' In 5 against out 21: 10 + 3 = 13 and 50 + 30 = 80.
                   Assert.Equal({"Total : 2", "13", "80.00"}, {win.Cell(11, 2), win.Cell(11, 5), win.Cell(11, 6)})
                   ' Balance 9 - 13 = -4 and 45 - 80 = -35.00. With one party, the total balance
                   ' lines on rows 18 and 19 repeat it.
                   Assert.Equal({"Balance Qty. : -4", "Balance Amt. : -35.00"}, {win.Cell(13, 2), win.Cell(14, 2)})
                   Assert.Equal({"Total Balance Qty. : -4", "Total Balance Amt. : -35.00"}, {win.Cell(18, 2), win.Cell(19, 2)})
                   ' _Fast, nothing ticked: both parties; BETA: out 22 (4, 48.00) against in 6 (5, 60.00)
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection()
                   Call New ReportEssReport2Net().RG_RplInOutRegister_Detail_Fast(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' BETA's section opens at row 16. Out 22 at FixQty 4 and 48 against in 6 at 5
                   ' and 60 gives -1 and -12.00.
                   Assert.Equal({"BETA PHARMA", "Balance Qty. : -1", "Balance Amt. : -12.00"}, {win.Cell(16, 2), win.Cell(26, 2), win.Cell(27, 2)})
                   ' Total balance adds the parties: -4 + -1 = -5 and -35 + -12 = -47.00.
                   Assert.Equal({"Total Balance Qty. : -5", "Total Balance Amt. : -47.00"}, {win.Cell(31, 2), win.Cell(32, 2)})
                   ' _g01082018 and _g160318 (self-contained): the same figures for ALPHA
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   Call New ReportEssReport2Net().RG_RplInOutRegister_Detail_g01082018(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal({"Total : 2", "13", "80.00", "Total Balance Amt. : -35.00"}, {win.Cell(11, 2), win.Cell(11, 5), win.Cell(11, 6), win.Cell(19, 2)})
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   Call New ReportEssReport2Net().RG_RplInOutRegister_Detail_g160318(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal({"Total : 2", "13", "80.00", "Total Balance Amt. : -35.00"}, {win.Cell(11, 2), win.Cell(11, 5), win.Cell(11, 6), win.Cell(19, 2)})
                   ' _g01082018, out 21 numbered 0021: the replace-ins made against it are still found
                   db.Exec("update replaceout set invno = '0021' where invno = '21'; update replaceoutdetail set invno = '0021' where invno = '21'; update replacein set Rploutno = '0021' where Rploutno = '21';")
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   Call New ReportEssReport2Net().RG_RplInOutRegister_Detail_g01082018(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' The in rows show "0021", and the totals match the run before renumbering.
                   Assert.Equal({"0021", "Total : 2", "13", "80.00", "Total Balance Amt. : -35.00"}, {win.Cell(9, 0), win.Cell(11, 2), win.Cell(11, 5), win.Cell(11, 6), win.Cell(19, 2)})
               End Sub)
    End Sub

    ''' <summary>
    ''' Conversion report: the Detail register's summary and detail views, where each out product's
    ''' remaining quantity is reduced by ins of products made from it, and each in line is valued at
    ''' rate2 as well.
    ''' </summary>
    <Fact>
    Public Sub ProductionConversionReportTakesConvertedInsOffTheOutProductsRemainingQty()
        Dim db As TestDb = NewDb()
        AddReplacements(db)
        ' one PARACET 500 made from two AMOXY 250
        db.Exec("update replaceoutdetail set FixQty = 9, FixRate = 45 where invno = '21';" &
                "update replaceindetail set rate2 = 4 where pno1 = 1;" &
                "update replaceindetail set rate2 = 9 where pno1 = 2;" &
                "insert into batchtabledetail2(sno, pno, quantity) values('S1', '2', 1);" &
                "insert into batchtabledetail1(sno, pno, quantity) values('S1', '1', 2);")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   Dim result = New ReportEssReport2Net().FnProductionConversionReport(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   ' This entry point writes the same heading as RG_RplInOutRegister_Detail.
                   Assert.Equal("Rpl In Out Register (Detail)|PMS|3", DispRecord(1, 0))
                   Assert.Equal({"Summery View.", "ALPHA MEDICALS", "Out Report"}, {win.Cell(2, 2), win.Cell(3, 2), win.Cell(5, 2)})
                   ' out: AMOXY 250 8 (fixed 9, 45.00); remaining 8 less 2 x the 3 PARACET 500 come in = 2
                   Assert.Equal({"AMOXY 250", "8", "9", "45.00", "2"}, {win.Cell(6, 2), win.Cell(6, 4), win.Cell(6, 5), win.Cell(6, 7), win.Cell(6, 8)})
                   Assert.Equal({"Total : 1", "9", "45.00"}, {win.Cell(7, 2), win.Cell(7, 5), win.Cell(7, 7)})
                   ' in: amount and rate2 x qty per product
                   Assert.Equal({"AMOXY 250", "10", "50.00", "40.00"}, {win.Cell(10, 2), win.Cell(10, 5), win.Cell(10, 6), win.Cell(10, 7)})
                   Assert.Equal({"PARACET 500", "3", "30.00", "27.00"}, {win.Cell(11, 2), win.Cell(11, 5), win.Cell(11, 6), win.Cell(11, 7)})
                   Assert.Equal({"Total : 2", "13", "80.00"}, {win.Cell(12, 2), win.Cell(12, 5), win.Cell(12, 6)})
                   ' The detail view starts below the summary. Its rows carry the remarks in
                   ' column 9, further right than in the Detail register.
                   Assert.Equal({"Detail View.", "21", "SENT"}, {win.Cell(14, 2), win.Cell(18, 0), win.Cell(18, 9)})
                   ' The total balance equals the Detail register's: 9 - 13 = -4 and 45 - 80 =
                   ' -35.
                   Assert.Equal({"Total Balance Qty. : -4", "Total Balance Amt. : -35.00"}, {win.Cell(31, 2), win.Cell(32, 2)})
                   ' the selection rejected: nothing is run
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   Answer(Of FrmCusparty)(Sub(f) f.cmdReject.PerformClick())
                   Assert.Null(New ReportEssReport2Net().FnProductionConversionReport(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP"))
                   ' a second AMOXY 250 line on out 21 (2, fixed 1 at 5.00): the product's row adds both lines
                   db.Exec("insert into replaceoutdetail(invno, pno1, batchno, quantity, freequantity, rate, amount, mrp, discountper, discount, taxper, tax, FixQty, FixRate) values('21', 1, 'B3', 2, 0, 5, 10, 6, 0, 0, 0, 0, 1, 5);")
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   Call New ReportEssReport2Net().FnProductionConversionReport(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' The product's row sums both lines: 8 + 2 = 10, 9 + 1 = 10 and 45 + 5 = 50.00.
                   ' The total still counts one product row.
                   Assert.Equal({"AMOXY 250", "10", "10", "50.00"}, {win.Cell(6, 2), win.Cell(6, 4), win.Cell(6, 5), win.Cell(6, 7)})
                   Assert.Equal({"Total : 1", "10", "50.00"}, {win.Cell(7, 2), win.Cell(7, 5), win.Cell(7, 7)})
               End Sub)
    End Sub

    ''' <summary>
    ''' Replacement stock ledger: each product's opening stock from movements before the period,
    ''' then ins, outs and closing, in quantity and value. It also covers the Fast body, the g160318
    ''' body with weight and cases, and Null free quantities.
    ''' </summary>
    <Fact>
    Public Sub ReplacementStockLedgerCarriesOpeningThroughInsAndOutsToClosing()
        Dim db As TestDb = NewDb()
        AddReplacements(db)
        ' an April replace-in of AMOXY 250, 6 at 5.00, and replace-out, 1 + 1 free at 5.00, give the opening: 4 at 20.00
        db.Exec("update product set pack1 = 1, pack2 = 10;" &
                "insert into replacein(creditno, creditdate, pcode) values('4', '2024-04-20 00:00:00', 4);" &
                "insert into replaceindetail(creditno, pno1, quantity, quantityfree, rate1) values('4', 1, 6, 0, 5);" &
                "insert into replaceout(invno, invdate, pcode) values('20', '2024-04-25 00:00:00', 4);" &
                "insert into replaceoutdetail(invno, pno1, quantity, freequantity, rate) values('20', 1, 1, 1, 5);")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   Dim result = New ReportEssReport2Net().NK_ReplacementStockLedger_main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("REPLACEMENT STOCK LEDGER|PMS|5", DispRecord(1, 0))
                   ' in: 10 + 2 free at 5.00; out: 8 + 1 free at 5.00
                   Assert.Equal({"AMOXY 250", "1x10", "4", "20.00", "12", "60.00", "9", "45.00", "7", "35.00"}, win.RowCells(1))
                   ' The totals row writes quantities with two decimals and starts with "TOTAL-"
                   ' plus the product count.
                   Assert.Equal({"TOTAL-1", "", "4.00", "20.00", "12.00", "60.00", "9.00", "45.00", "7.00", "35.00"}, win.RowCells(3))
                   ' _main_Fast, nothing ticked: both products; PARACET 500 in 3 x 10.00 + 6 x 12.00, out 4 at 12.00
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection()
                   Call New ReportEssReport2Net().NK_ReplacementStockLedger_main_Fast(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' PARACET has no opening. In = 3 + (5 + 1) = 9 worth 3 x 10 + 6 x 12 = 102, and
                   ' out 4 x 12 = 48. Closing 5 and 54.
                   Assert.Equal({"PARACET 500", "1x10", "0", "0.00", "9", "102.00", "4", "48.00", "5", "54.00"}, win.RowCells(2))
                   ' Sums of both rows: 4 + 0, 12 + 9 = 21, 60 + 102 = 162, 9 + 4 = 13, 45 + 48 =
                   ' 93, 7 + 5 = 12 and 35 + 54 = 89.
                   Assert.Equal({"TOTAL-2", "", "4.00", "20.00", "21.00", "162.00", "13.00", "93.00", "12.00", "89.00"}, win.RowCells(4))
                   ' _main_g160318 with weight (0.2 a piece) and cases (5 a case)
                   db.Exec("update product set Weight = 0.2, noofcase = 5 where pno1 = 1;")
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1, 2, 1, 2, 2)
                   Call New ReportEssReport2Net().NK_ReplacementStockLedger_main_g160318(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' Each block adds weight = quantity x 0.2 and cases as "whole-loose" over 5 a
                   ' case. Opening 4 is 0.8 and 0-4, in 12 is 2.4 and 2-2, out 9 is 1.8 and 1-4,
                   ' closing 7 is 1.4 and 1-2.
                   Assert.Equal({"AMOXY 250", "1x10", "0.2", "4", "20.00", "0.8", "0-4", "12", "60.00", "2.4", "2-2", "9", "45.00", "1.8", "1-4", "7", "35.00", "1.4", "1-2"}, win.RowCells(1))
                   ' lines with no free quantity (Null): an April out of 2 and a May in of 3, each at 5.00, still count
                   db.Exec("insert into replaceoutdetail(invno, pno1, quantity, freequantity, rate) values('20', 1, 2, null, 5);" &
                           "insert into replaceindetail(creditno, pno1, quantity, quantityfree, rate1) values('5', 1, 3, null, 5);")
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   Call New ReportEssReport2Net().NK_ReplacementStockLedger_main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' The extra April out lowers the opening to 4 - 2 = 2 and 20 - 10 = 10. The
                   ' extra in raises in to 12 + 3 = 15 and 60 + 15 = 75. Closing 2 + 15 - 9 = 8
                   ' and 10 + 75 - 45 = 40.
                   Assert.Equal({"AMOXY 250", "1x10", "2", "10.00", "15", "75.00", "9", "45.00", "8", "40.00"}, win.RowCells(1))
               End Sub)
    End Sub
End Class
