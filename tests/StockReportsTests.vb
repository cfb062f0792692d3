Imports NorneNor

''' <summary>Stock reports, each through its entry point as the host calls it.</summary>
Public Class StockReportsTests

    ' Company CIPLA (code 50) makes ASPIRIN (1) and BETADINE (2); ZYDUS (60) makes ZINCOVIT (3).
    Private Shared Function NewDb() As TestDb
        ' Every other fixture starts from this database, so the two companies and three products
        ' are always present. Each table is filled with one Exec call carrying several statements
        ' joined by semicolons.
        Dim db As New TestDb
        ' Pack1 and pack2 are what the breakage reports print as the pack column. ASPIRIN's 10 and
        ' 1 appear as "10 X 1". The company row spans the financial year from 1 April 2024 to 31
        ' March 2025, which contains every dated row used below.
        db.Exec("insert into company(yearfrom, yearto, prefix) values('2024-04-01 00:00:00', '2025-03-31 00:00:00', 'X');" &
                "insert into parameter(billseriessize) values('5');" &
                "insert into party(pcode, pname, accounttype) values(50, 'CIPLA', 2);" &
                "insert into party(pcode, pname, accounttype) values(60, 'ZYDUS', 2);" &
                "insert into product(pno1, pname, groupname, company, pack1, pack2, producttype) values(1, 'ASPIRIN', 'TABLETS', 50, 10, 1, 'G');" &
                "insert into product(pno1, pname, groupname, company, pack1, pack2, producttype) values(2, 'BETADINE', 'SYRUP', 50, 1, 100, 'G');" &
                "insert into product(pno1, pname, groupname, company, pack1, pack2, producttype) values(3, 'ZINCOVIT', 'SYRUP', 60, 1, 1, 'G');")
        Return db
    End Function

    ' Before the period: a breakage credit of ASPIRIN (2, 20.00). In it: credits B of ASPIRIN (3+1, 30.00) and
    ' BETADINE (5, 50.00), an expiry replacement-in of ASPIRIN (2, 16.00), goods breakage of BETADINE (2+1 at 10)
    ' and a breakage debit of ASPIRIN (4, 40.00).
    Private Shared Function BreakageDb() As TestDb
        ' Builds on NewDb, so any later product, stock or credit row added by a test sits beside
        ' these.
        Dim db As TestDb = NewDb()
        ' The stock rows give ASPIRIN batch B1 and BETADINE batch X9. The batch-wise
        ' reconciliation shows one row per product and batch, and it matches credits and debits to
        ' these batch numbers. C1 is dated 1 April, before PeriodFrom, which is why it lands in
        ' the opening columns.
        db.Exec("insert into stock(pno1, batchno, quantity) values(1, 'B1', 10);" &
                "insert into stock(pno1, batchno, quantity) values(2, 'X9', 5);" &
                "insert into credit(creditno, creditdate, pcode) values('C1', '2024-04-01 00:00:00', 50);" &
                "insert into credit(creditno, creditdate, pcode) values('C2', '2024-05-10 00:00:00', 50);" &
                "insert into creditdetail(creditno, pno1, batchno, status, quantity, quantityfree, amount) values('C1', 1, 'B1', 'B', 2, 0, 20);" &
                "insert into creditdetail(creditno, pno1, batchno, status, quantity, quantityfree, amount) values('C2', 1, 'B1', 'B', 3, 1, 30);" &
                "insert into creditdetail(creditno, pno1, batchno, status, quantity, quantityfree, amount) values('C2', 2, 'X9', 'B', 5, 0, 50);" &
                "insert into replacein(creditno, creditdate, pcode) values('R1', '2024-05-12 00:00:00', 50);" &
                "insert into replaceindetail(creditno, pno1, batchno, status, quantity, quantityfree, amount) values('R1', 1, 'B1', 'E', 2, 0, 16);" &
                "insert into breakage(invno, invdate) values('K1', '2024-06-01 00:00:00');" &
                "insert into breakagedetail(invno, pno1, batchno, quantity, freequantity, rate) values('K1', 2, 'X9', 2, 1, 10);" &
                "insert into debit(creditno, creditdate, pcode) values('D1', '2024-06-15 00:00:00', 50);" &
                "insert into debitdetail(creditno, pno1, batchno, status, quantity, quantityfree, amount) values('D1', 1, 'B1', 'B', 4, 0, 40);")
        Return db
    End Function

    ' Periods whose day and month agree read the same in any culture.
    Private Shared ReadOnly PeriodFrom As Date = #4/4/2024#
    ''' <summary>
    ''' With these bounds, C1 on 1 April falls before the period. C2, R1, K1 and D1 (10 May to 15
    ''' June) all fall inside it.
    ''' </summary>
    Private Shared ReadOnly PeriodTo As Date = #12/12/2024#

    ''' <summary>
    ''' The batch-wise stock status lists stock rows rather than transactions. The selection dialog
    ''' decides both the rate column and which batches appear.
    ''' </summary>
    <Fact>
    Public Sub BatchWiseOnlyBatchListsTheTickedBatchesAtTheChosenRate()
        Dim db As TestDb = NewDb()
        ' ASPIRIN has two batches, B1 and B3, told apart by pno2. Each row carries both a purchase
        ' rate and a sale rate, so the chosen rate changes the value column: B1 is worth 50 at
        ' purchase rate and 60 at sale rate.
        db.Exec("insert into stock(pno1, pno2, batchno, quantity, purchaserate, salerate) values(1, '1', 'B1', 10, 5, 6);" &
                "insert into stock(pno1, pno2, batchno, quantity, purchaserate, salerate) values(2, '1', 'B2', 4, 3, 7.5);" &
                "insert into stock(pno1, pno2, batchno, quantity, purchaserate, salerate) values(1, '2', 'B3', 3, 4, 4.5);")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   ' The report writes its title strings into column 0 of this array, from row 1
                   ' down. The entry point returns a lookup whose "1" entry is the number of
                   ' titles it wrote: 1 here, and 2 for the company reconciliation.
                   Dim DispRecord(10, 30) As Object
                   ' Grid 1 offers the rates (row 2 = SALE RATE), grid 2 the batches B1, B2, B3.
                   AnswerSelection(1, 2, 2, 1, 2, 2)
                   Dim result = New ReportEssReport2Net().StockStatusBatAllOnlyBatch_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   ' The title is "name|PMS|5", the report name followed by two fields separated
                   ' by pipes.
                   Assert.Equal("Stock Report, Batch Wise Only Batch|PMS|5", DispRecord(1, 0))
                   Assert.Equal("SALE RATE", win.Cell(0, 6))
                   Assert.Equal("ASPIRIN", win.Cell(1, 1))
                   Assert.Equal("TABLETS", win.Cell(1, 2))
                   Assert.Equal("CIPLA", win.Cell(1, 3))
                   Assert.Equal("B1", win.Cell(1, 4))
                   ' Quantities print with one decimal in the item rows, and rates and values with
                   ' two.
                   Assert.Equal("10.0", win.Cell(1, 5))
                   Assert.Equal("6.00", win.Cell(1, 6))
                   ' Value is quantity times the chosen rate: 10 × 6.00 = 60.00 for B1 at sale
                   ' rate.
                   Assert.Equal("60.00", win.Cell(1, 7))
                   Assert.Equal("BETADINE", win.Cell(2, 1))
                   Assert.Equal("7.50", win.Cell(2, 6))
                   ' BETADINE's B2 at its sale rate: 4 × 7.50 = 30.00.
                   Assert.Equal("30.00", win.Cell(2, 7))
                   ' The total row sits at row 4, leaving row 3 empty after the two batch rows.
                   ' Its label carries the number of listed rows, here 2.
                   Assert.Equal("TOTAL : 2", win.Cell(4, 1))
                   ' The total quantity 14 = 10 + 4 prints without decimals, unlike the item rows.
                   Assert.Equal("14", win.Cell(4, 5))
                   ' 60.00 + 30.00 = 90.00, the sum of the value column only.
                   Assert.Equal("90.00", win.Cell(4, 7))

                   ' Nothing ticked: every batch, at the purchase rate (10*5 + 4*3 + 3*4).
                   AnswerSelection()
                   ' The same window is reused. The total row is therefore found by its label
                   ' rather than by a fixed row number.
                   Call New ReportEssReport2Net().StockStatusBatAllOnlyBatch_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Dim total As Integer = win.FindRow(1, "TOTAL : 3")
                   ' With three batch rows listed, the total must sit below row 3.
                   Assert.True(total > 3)
                   ' 10 + 4 + 3 = 17, counting both ASPIRIN batches.
                   Assert.Equal("17", win.Cell(total, 5))
                   ' At purchase rate: 10 × 5 + 4 × 3 + 3 × 4 = 50 + 12 + 12 = 74.00.
                   Assert.Equal("74.00", win.Cell(total, 7))
               End Sub)
    End Sub

    ''' <summary>
    ''' Walks the reconciliation's columns. Opening is everything before the period. Credits and
    ''' goods breakage add to stock, debits take from it, and closing is opening plus additions
    ''' minus debits.
    ''' </summary>
    <Fact>
    Public Sub BreakageReconciliationAllAddsCreditsAndBreakageAndTakesOffDebits()
        Dim db As TestDb = BreakageDb()
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   ' BATCHWISE not ticked: the report without batch.
                   AnswerDates(PeriodFrom, PeriodTo)
                   AnswerSelection()
                   Dim result = New ReportEssReport2Net().StockReconciliationAllBreakage_Main(win, db.ConnectionString, False, PeriodFrom, PeriodTo, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("Breakage/Expiry Reconcilation All|PMS|5", DispRecord(1, 0))
                   ' ASPIRIN: op 2 / 20.00, credit br 4, ex 2, 46.00, debit 4 / 40.00, closing 4 / 26.00.
                   Assert.Equal({"ASPIRIN", "10 X 1", "2", "20.00", "4", "2", "46.00", "0", "0.00", "6", "46.00", "4", "0", "40.00", "4", "40.00", "4", "26.00"},
                                Enumerable.Range(1, 18).Select(Function(c) win.Cell(1, c)).ToArray())
                   ' BETADINE: credit br 5 / 50.00, goods breakage 3 / 20.00, closing 8 / 70.00.
                   Assert.Equal({"0", "0.00", "5", "0", "50.00", "3", "20.00", "8", "70.00"}, Enumerable.Range(3, 9).Select(Function(c) win.Cell(2, c)).ToArray())
                   ' The grand total label carries a count of 3.
                   Assert.Equal("GRAND TOTAL : 3", win.Cell(5, 1))
                   ' The column sums of both rows: credit breakage 4 + 5 = 9 and credit value 46 +
                   ' 50 = 96.00. Columns 10 and 11 give 6 + 8 = 14 and 46 + 70 = 116.00, and
                   ' closing gives 4 + 8 = 12 and 26 + 70 = 96.00.
                   Assert.Equal({"2", "20.00", "9", "2", "96.00", "3", "20.00", "14", "116.00", "4", "0", "40.00", "4", "40.00", "12", "96.00"},
                                Enumerable.Range(3, 16).Select(Function(c) win.Cell(5, c)).ToArray())

                   ' BATCHWISE ticked (through the fast entry): one row per product and batch.
                   AnswerDates(PeriodFrom, PeriodTo)
                   ' Ticking row 1 of grid 1 turns on BATCHWISE.
                   AnswerSelection(1, 1)
                   ' The batch layout inserts the batch number as column 2, so every later column
                   ' moves one place right. The title gains " [Batchwise]".
                   result = New ReportEssReport2Net().StockReconciliationAllBreakage_Fast_Main(win, db.ConnectionString, False, PeriodFrom, PeriodTo, 0, DispRecord, "OP")
                   Assert.Equal("Breakage/Expiry Reconcilation All [Batchwise]|PMS|5", DispRecord(1, 0))
                   Assert.Equal({"ASPIRIN", "B1", "10 X 1", "2", "20.00", "4", "2", "46.00", "0", "0.00", "6", "46.00", "4", "0", "40.00", "4", "40.00", "4", "26.00"},
                                Enumerable.Range(1, 19).Select(Function(c) win.Cell(1, c)).ToArray())
                   Assert.Equal({"BETADINE", "X9"}, {win.Cell(2, 1), win.Cell(2, 2)})
                   ' The closing columns move from 17/18 to 18/19 because of the batch column.
                   Assert.Equal({"8", "70.00"}, {win.Cell(2, 18), win.Cell(2, 19)})
                   Dim total As Integer = win.FindRow(1, "GRAND TOTAL : 3")
                   ' Batch-wise grand totals equal the product-wise ones above, because each
                   ' product here has a single batch.
                   Assert.Equal({"12", "96.00"}, {win.Cell(total, 18), win.Cell(total, 19)})

                   ' The selection rejected: nothing is run.
                   AnswerDates(PeriodFrom, PeriodTo)
                   ' The date dialog is still answered first. Rejecting the party selection then
                   ' stops the report.
                   Answer(Of FrmCusparty)(Sub(f) f.cmdReject.PerformClick())
                   ' A rejected selection returns Nothing instead of the result lookup.
                   Assert.Null(New ReportEssReport2Net().StockReconciliationAllBreakage_Main(win, db.ConnectionString, False, PeriodFrom, PeriodTo, 0, DispRecord, "OP"))

                   ' A period after the breakage: BETADINE opens with the 8 / 70.00 it closed with above (free unit included).
                   AnswerDates(#7/7/2024#, #12/12/2024#)
                   AnswerSelection()
                   ' Opening now covers everything up to 7 July. For BETADINE that is credit 5 /
                   ' 50.00 plus goods breakage 3 / 20.00, so 8 / 70.00.
                   Call New ReportEssReport2Net().StockReconciliationAllBreakage_Main(win, db.ConnectionString, False, #7/7/2024#, #12/12/2024#, 0, DispRecord, "OP")
                   Assert.Equal({"BETADINE", "8", "70.00"}, {win.Cell(2, 1), win.Cell(2, 3), win.Cell(2, 4)})
                   ' The same batch-wise.
                   AnswerDates(#7/7/2024#, #12/12/2024#)
                   AnswerSelection(1, 1)
                   Call New ReportEssReport2Net().StockReconciliationAllBreakage_Main(win, db.ConnectionString, False, #7/7/2024#, #12/12/2024#, 0, DispRecord, "OP")
                   ' In the batch layout the opening columns are 4 and 5 instead of 3 and 4.
                   Assert.Equal({"BETADINE", "X9", "8", "70.00"}, {win.Cell(2, 1), win.Cell(2, 2), win.Cell(2, 4), win.Cell(2, 5)})

                   ' An ASPIRIN breakage credit line with no free quantity (Null): its 1 is counted, with and without batch.
                   db.Exec("insert into creditdetail(creditno, pno1, batchno, status, quantity, quantityfree, amount) values('C2', 1, 'B1', 'B', 1, null, 10);")
                   AnswerDates(PeriodFrom, PeriodTo)
                   AnswerSelection()
                   Call New ReportEssReport2Net().StockReconciliationAllBreakage_Main(win, db.ConnectionString, False, PeriodFrom, PeriodTo, 0, DispRecord, "OP")
                   ' The Null free quantity counts as 0 and the row is kept. Credit breakage is 4
                   ' + 1 = 5 and credit value 46 + 10 = 56.00. Closing is 4 + 1 = 5 and 26 + 10 =
                   ' 36.00.
                   Assert.Equal({"ASPIRIN", "5", "56.00", "5", "36.00"}, {1, 5, 7, 17, 18}.Select(Function(c) win.Cell(1, c)).ToArray())
                   AnswerDates(PeriodFrom, PeriodTo)
                   AnswerSelection(1, 1)
                   Call New ReportEssReport2Net().StockReconciliationAllBreakage_Main(win, db.ConnectionString, False, PeriodFrom, PeriodTo, 0, DispRecord, "OP")
                   ' The same figures, each one column further right because of the batch column.
                   Assert.Equal({"ASPIRIN", "5", "56.00", "5", "36.00"}, {1, 6, 8, 18, 19}.Select(Function(c) win.Cell(1, c)).ToArray())
               End Sub)
    End Sub

    ''' <summary>
    ''' The company variant groups products under the company rows ticked in grid 1. It writes a
    ''' batch-wise and a plain title, so two titles are returned.
    ''' </summary>
    <Fact>
    Public Sub BreakageReconciliationCompanyGroupsTheTickedCompanysProducts()
        Dim db As TestDb = BreakageDb()
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   ' Grid 1 lists CIPLA (50) and ZYDUS (60); CIPLA is ticked.
                   AnswerDates(PeriodFrom, PeriodTo)
                   AnswerSelection(1, 1)
                   Dim result = New ReportEssReport2Net().StockReconciliationAllBreakageComp_main(win, db.ConnectionString, False, PeriodFrom, PeriodTo, 0, DispRecord, "OP")
                   ' Two titles are written, DispRecord(1, 0) and (2, 0), so the returned count is
                   ' 2.
                   Assert.Equal(2, result("1"))
                   Assert.Equal("Stock Breakage Reconcilation Company[BATCH]|PMS|5", DispRecord(1, 0))
                   Assert.Equal("Stock Breakage Reconcilation Company|PMS|5", DispRecord(2, 0))

                   ' The company name takes row 2 on its own, and its products start at row 3.
                   Assert.Equal("CIPLA", win.Cell(2, 1))
                   ' ASPIRIN: op 2 / 20.00, credit br 4, replacement ex 2, 46.00, debit 4 / 40.00, closing 4 / 26.00.
                   Assert.Equal({"ASPIRIN", "10 X 1", "2", "20.00", "4", "2", "46.00", "0", "0", "6.0", "46.00", "4", "0", "40.00", "4.0", "40.00", "4.0", "26.00"},
                                Enumerable.Range(1, 18).Select(Function(c) win.Cell(3, c)).ToArray())
                   ' BETADINE: credit br 5 / 50.00, goods breakage 3 / 20, closing 8 / 70.00.
                   Assert.Equal({"BETADINE", "0", "0.00", "5", "0", "50.00", "3", "20", "8.0", "70.00"},
                                {1, 3, 4, 5, 6, 7, 8, 9, 10, 11}.Select(Function(c) win.Cell(4, c)).ToArray())
                   Assert.Equal({"8.0", "70.00"}, {win.Cell(4, 17), win.Cell(4, 18)})
                   ' The company subtotal follows the two products at row 5 and counts them.
                   Assert.Equal("TOTAL : 2", win.Cell(5, 1))
                   ' All quantity totals carry one decimal here. The sums are the same as in the
                   ' all-products report: 9 credit breakage, 96.00 credit value, 12 / 96.00
                   ' closing.
                   Assert.Equal({"2.0", "20.00", "9.0", "2.0", "96.00", "3.0", "20.00", "14.0", "116.00", "4.0", "0.0", "40.00", "4.0", "40.00", "12.0", "96.00"},
                                Enumerable.Range(3, 16).Select(Function(c) win.Cell(5, c)).ToArray())
                   ' The grand total comes after the company block, at row 7.
                   Assert.Equal("GRAND TOTAL : 2", win.Cell(7, 1))
                   Assert.Equal("96.00", win.Cell(7, 18))
                   ' ZYDUS was not ticked, so its product is absent and FindRow returns -1.
                   Assert.Equal(-1, win.FindRow(1, "ZINCOVIT"))

                   ' Nothing ticked (through the fast entry): every company, ZYDUS after CIPLA.
                   AnswerDates(PeriodFrom, PeriodTo)
                   AnswerSelection()
                   ' The fast entry of the company report runs with nothing ticked, which lists
                   ' every company.
                   Call New ReportEssReport2Net().StockReconciliationAllBreakageComp_Fast_Main(win, db.ConnectionString, False, PeriodFrom, PeriodTo, 0, DispRecord, "OP")
                   ' ZYDUS starts at row 6, directly after CIPLA's subtotal at row 5.
                   Assert.Equal("ZYDUS", win.Cell(6, 1))
                   Assert.Equal("ZINCOVIT", win.Cell(7, 1))
                   ' ZYDUS's single product gets its total too, and counts in the grand total.
                   Assert.Equal("TOTAL : 1", win.Cell(8, 1))
                   ' ZINCOVIT has no movement, so the grand total value stays 96.00 while the
                   ' count rises to 3.
                   Assert.Equal("96.00", win.Cell(win.FindRow(1, "GRAND TOTAL : 3"), 18))

                   ' CROCIN (4) of CIPLA comes after ZYDUS's ZINCOVIT (3) in the period's credits, and ASPIRIN has an expiry credit.
                   db.Exec("insert into product(pno1, pname, groupname, company, pack1, pack2, producttype) values(4, 'CROCIN', 'TABLETS', 50, 10, 1, 'G');" &
                           "insert into credit(creditno, creditdate, pcode) values('C3', '2024-05-20 00:00:00', 50);" &
                           "insert into creditdetail(creditno, pno1, batchno, status, quantity, quantityfree, amount) values('C3', 3, 'Z1', 'B', 1, 0, 10);" &
                           "insert into creditdetail(creditno, pno1, batchno, status, quantity, quantityfree, amount) values('C3', 4, 'K1', 'B', 2, 0, 24);" &
                           "insert into creditdetail(creditno, pno1, batchno, status, quantity, quantityfree, amount) values('C3', 1, 'B1', 'E', 1, 0, 9);")
                   AnswerDates(PeriodFrom, PeriodTo)
                   AnswerSelection(1, 1)
                   ' The company report also sees the new C3 lines, because they were inserted
                   ' into the shared database.
                   Call New ReportEssReport2Net().StockReconciliationAllBreakageComp_main(win, db.ConnectionString, False, PeriodFrom, PeriodTo, 0, DispRecord, "OP")
                   ' ASPIRIN: credit ex 2 (replacement) + 1 (credit note), 30.00 + 16.00 + 9.00.
                   Assert.Equal({"ASPIRIN", "4", "3", "55.00"}, {1, 5, 6, 7}.Select(Function(c) win.Cell(3, c)).ToArray())
                   ' CROCIN takes row 5 under CIPLA, with credit breakage 2 / 24.00.
                   Assert.Equal({"CROCIN", "2", "24.00"}, {1, 5, 7}.Select(Function(c) win.Cell(5, c)).ToArray())

                   ' A period after the breakage: BETADINE opens with the 8 / 70.00 it closed with above (free unit included).
                   AnswerDates(#7/7/2024#, #12/12/2024#)
                   AnswerSelection(1, 1)
                   Call New ReportEssReport2Net().StockReconciliationAllBreakageComp_main(win, db.ConnectionString, False, #7/7/2024#, #12/12/2024#, 0, DispRecord, "OP")
                   ' CROCIN now adds a row, so BETADINE is found by name rather than by a fixed
                   ' row.
                   Dim betadine As Integer = win.FindRow(1, "BETADINE")
                   Assert.Equal({"8", "70.00"}, {win.Cell(betadine, 3), win.Cell(betadine, 4)})

                   ' An ASPIRIN breakage credit line with no free quantity (Null): its 1 is counted.
                   db.Exec("insert into creditdetail(creditno, pno1, batchno, status, quantity, quantityfree, amount) values('C3', 1, 'B1', 'B', 1, null, 10);")
                   AnswerDates(PeriodFrom, PeriodTo)
                   AnswerSelection(1, 1)
                   Call New ReportEssReport2Net().StockReconciliationAllBreakageComp_main(win, db.ConnectionString, False, PeriodFrom, PeriodTo, 0, DispRecord, "OP")
                   ' The Null free quantity counts as 0, so breakage becomes 4 + 1 = 5. Value
                   ' becomes 55.00 + 10.00 = 65.00, which still includes C3's expiry line from
                   ' above.
                   Assert.Equal({"ASPIRIN", "5", "65.00"}, {1, 5, 7}.Select(Function(c) win.Cell(3, c)).ToArray())
               End Sub)
    End Sub

    ''' <summary>
    ''' Calls the batch body directly. The company code "50" is passed in, so no dialog is answered
    ''' first. Credits are matched to a row by both product and batch.
    ''' </summary>
    <Fact>
    Public Sub BreakageReconciliationCompanyBatchWiseMatchesEachBatchsCredits()
        ' DOLO has a credit of 7 / 70.00 under batch K1 but no stock row. This shows whether a
        ' batch from another product's stock row leaks onto it.
        Dim db As TestDb = BreakageDb()
        ' CROCIN (4, batch K1) of CIPLA comes after ZYDUS's ZINCOVIT (3) in the period's credits; DOLO (5) has no stock row.
        db.Exec("insert into product(pno1, pname, groupname, company, pack1, pack2, producttype) values(4, 'CROCIN', 'TABLETS', 50, 10, 1, 'G');" &
                "insert into product(pno1, pname, groupname, company, pack1, pack2, producttype) values(5, 'DOLO', 'TABLETS', 50, 10, 1, 'G');" &
                "insert into stock(pno1, batchno, quantity) values(4, 'K1', 6);" &
                "insert into credit(creditno, creditdate, pcode) values('C3', '2024-05-20 00:00:00', 50);" &
                "insert into creditdetail(creditno, pno1, batchno, status, quantity, quantityfree, amount) values('C3', 3, 'Z1', 'B', 1, 0, 10);" &
                "insert into creditdetail(creditno, pno1, batchno, status, quantity, quantityfree, amount) values('C3', 4, 'K1', 'B', 2, 0, 24);" &
                "insert into creditdetail(creditno, pno1, batchno, status, quantity, quantityfree, amount) values('C3', 5, 'K1', 'B', 7, 0, 70);")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   ' The period is given twice, as text and as Date values, along with the company
                   ' code "50" and True.
                   Call New ReportEssReport2Net().StockReconciliationAllBreakageComp_Batch(win, db.ConnectionString, "04/04/2024", "12/12/2024", PeriodFrom, PeriodTo, "50", True, "OP")
                   ' The company row comes first, and its products follow in the order ASPIRIN,
                   ' BETADINE, CROCIN.
                   Assert.Equal({"CIPLA", "ASPIRIN", "BETADINE", "CROCIN"}, {1, 2, 3, 4}.Select(Function(r) win.Cell(r, 1)).ToArray())
                   ' CROCIN K1: credit br 2 / 24.00, closing 2 / 24.00.
                   Assert.Equal({"K1", "2", "24.00", "2.0", "24.00"}, {2, 6, 8, 18, 19}.Select(Function(c) win.Cell(4, c)).ToArray())
                   ' DOLO's row has no batch, so CROCIN's batch K1 is not matched for it.
                   Assert.Equal({"DOLO", "", "0", "0.00"}, {1, 2, 6, 8}.Select(Function(c) win.Cell(5, c)).ToArray())
                   ' A CROCIN K1 credit line with no free quantity (Null): its 1 / 12.00 is counted too.
                   db.Exec("insert into creditdetail(creditno, pno1, batchno, status, quantity, quantityfree, amount) values('C3', 4, 'K1', 'B', 1, null, 12);")
                   Call New ReportEssReport2Net().StockReconciliationAllBreakageComp_Batch(win, db.ConnectionString, "04/04/2024", "12/12/2024", PeriodFrom, PeriodTo, "50", True, "OP")
                   ' 2 + 1 = 3 and 24.00 + 12.00 = 36.00, so the Null free quantity counts as 0
                   ' without dropping the line.
                   Assert.Equal({"K1", "3", "36.00", "3.0", "36.00"}, {2, 6, 8, 18, 19}.Select(Function(c) win.Cell(4, c)).ToArray())
               End Sub)
    End Sub

    ''' <summary>
    ''' Each group row shows opening, purchases, credits, sales, debits and closing, with closing =
    ''' opening + purchases + credits - sales - debits. Grid 1 chooses whether sales, transfers out,
    ''' or both are the outgoing movement, and grid 2 chooses the groups.
    ''' </summary>
    <Fact>
    Public Sub GroupWiseStockReportMovesEachGroupFromOpeningToClosing()
        Dim db As TestDb = NewDb()
        ' April rows (S1, TI1, T0) fall before the May period and only reach the opening. TI2
        ' moves ZINCOVIT, another SYRUP product, and INSULIN gives a group, VIALS, with no
        ' movement at all.
        db.Exec("insert into prodstockopening(pno1, quantity) values(1, 100);" &
                "insert into prodstockopening(pno1, quantity) values(2, 40);" &
                "insert into purchase(sno, sdate) values('S1', '2024-04-20 00:00:00');" &
                "insert into purchase(sno, sdate) values('S2', '2024-05-10 00:00:00');" &
                "insert into purchasedetail(sno, pno1, qtybilled, qtyfree, qtyrepl) values('S1', 1, 10, 2, 0);" &
                "insert into purchasedetail(sno, pno1, qtybilled, qtyfree, qtyrepl) values('S2', 1, 20, 0, 0);" &
                "insert into purchasedetail(sno, pno1, qtybilled, qtyfree, qtyrepl) values('S2', 2, 5, 1, 0);" &
                "insert into sale(invno, invdate) values('A1', '2024-05-12 00:00:00');" &
                "insert into saledetail(invno, pno1, quantity, freequantity, repqty) values('A1', 1, 30, 2, 0);" &
                "insert into saledetail(invno, pno1, quantity, freequantity, repqty) values('A1', 2, 4, 0, 0);" &
                "insert into transferout(invno, invdate) values('T1', '2024-05-13 00:00:00');" &
                "insert into transferoutdetail(invno, pno1, quantity, freequantity, repqty) values('T1', 2, 9, 0, 0);" &
                "insert into credit(creditno, creditdate) values('CR1', '2024-05-15 00:00:00');" &
                "insert into creditdetail(creditno, pno1, quantity, status) values('CR1', 2, 3, 'B');" &
                "insert into debit(creditno, creditdate) values('DB1', '2024-05-20 00:00:00');" &
                "insert into debitdetail(creditno, pno1, quantity, status) values('DB1', 1, 5, 'B');" &
                "insert into transferin(sno, sdate) values('TI1', '2024-04-25 00:00:00');" &
                "insert into transferin(sno, sdate) values('TI2', '2024-05-14 00:00:00');" &
                "insert into transferindetail(sno, pno1, qtybilled, qtyfree, qtyrepl) values('TI1', 2, 7, 0, 0);" &
                "insert into transferindetail(sno, pno1, qtybilled, qtyfree, qtyrepl) values('TI2', 3, 2, 0, 0);" &
                "insert into transferout(invno, invdate) values('T0', '2024-04-28 00:00:00');" &
                "insert into transferoutdetail(invno, pno1, quantity, freequantity, repqty) values('T0', 2, 1, 0, 0);" &
                "insert into product(pno1, pname, groupname, company, pack1, pack2, producttype) values(4, 'INSULIN', 'VIALS', 60, 1, 1, 'G');")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   ' SALE ticked (not TRANSFEROUT), both groups SYRUP and TABLETS ticked.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   ' Read against the comment above: grid 1 row 1 is SALE, and grid 2 rows 1 and 2
                   ' are the two groups.
                   AnswerSelection(1, 1, 2, 1, 2, 2)
                   Dim result = New ReportEssReport2Net().Sk_GroupProductDetailReport_main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("GROUP WISE STOCK REPORT|PMS|5", DispRecord(1, 0))
                   ' SYRUP: 40 + 6 purchased + 3 credited - 4 sold = 45; TABLETS: 100 + 12 before, + 20 - 32 - 5 = 95.
                   Assert.Equal({"SYRUP", "40", "6", "3", "4", "0", "45"}, Enumerable.Range(0, 7).Select(Function(c) win.Cell(1, c)).ToArray())
                   ' Opening 112 = 100 + S1's 10 + 2 free. Sales 32 = 30 + 2 free, and debits are
                   ' 5. Closing: 112 + 20 - 32 - 5 = 95.
                   Assert.Equal({"TABLETS", "112", "20", "0", "32", "5", "95"}, Enumerable.Range(0, 7).Select(Function(c) win.Cell(2, c)).ToArray())
                   ' Group sums: 40 + 112 = 152 opening and 45 + 95 = 140 closing. The total row
                   ' is at row 4, after an empty row 3.
                   Assert.Equal({"TOTAL : ", "152", "26", "3", "36", "5", "140"}, Enumerable.Range(0, 7).Select(Function(c) win.Cell(4, c)).ToArray())

                   ' The selection rejected: nothing is run.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   Answer(Of FrmCusparty)(Sub(f) f.cmdReject.PerformClick())
                   ' Rejecting the selection after the dates returns Nothing.
                   Assert.Null(New ReportEssReport2Net().Sk_GroupProductDetailReport_main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP"))

                   ' The godown-wise variant has its own body; no group ticked takes them all.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   ' The godown-wise body writes a plain title with no "|PMS|" fields.
                   Call New ReportEssReport2Net().Sk_GroupProductDetailReport_main_g170318(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal("GODOWN WISE GROUP DETAIL", DispRecord(1, 0))
                   ' With every group taken, three group rows and an empty row put the total at
                   ' row 5. SALE mode leaves VIALS at zero, so 152 and 140 match the run above.
                   Assert.Equal({"TOTAL", "152", "140"}, {win.Cell(5, 0), win.Cell(5, 1), win.Cell(5, 6)})

                   ' TRANSFEROUT only: transfers in count as purchases. A group without any (TABLETS, VIALS) shows 0, not the group before's.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 2)
                   Call New ReportEssReport2Net().Sk_GroupProductDetailReport_main_g170318(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' Transfers replace purchases and sales. Opening 46 = 40 + TI1's 7 - T0's 1.
                   ' Purchases are TI2's 2, outgoing is T1's 9, and closing is 46 + 2 + 3 - 9 =
                   ' 42.
                   Assert.Equal({"SYRUP", "46", "2", "3", "9", "0", "42"}, Enumerable.Range(0, 7).Select(Function(c) win.Cell(1, c)).ToArray())
                   ' In TRANSFEROUT mode S1 and the sale are not counted, so TABLETS opens at 100
                   ' and only the debit of 5 moves it.
                   Assert.Equal({"TABLETS", "100", "0", "0", "0", "5", "95"}, Enumerable.Range(0, 7).Select(Function(c) win.Cell(2, c)).ToArray())
                   ' VIALS shows zeros in every column rather than figures carried over from the
                   ' group above.
                   Assert.Equal({"VIALS", "0", "0", "0", "0", "0", "0"}, Enumerable.Range(0, 7).Select(Function(c) win.Cell(3, c)).ToArray())

                   ' Neither type ticked: both. SYRUP 40 + 7 in - 1 out before, + 6 + 2 in, + 3 credited, - 4 - 9 out = 44.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection()
                   Call New ReportEssReport2Net().Sk_GroupProductDetailReport_main_g170318(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' Both kinds count: incoming 6 + 2 = 8 and outgoing 4 + 9 = 13.
                   Assert.Equal({"SYRUP", "46", "8", "3", "13", "0", "44"}, Enumerable.Range(0, 7).Select(Function(c) win.Cell(1, c)).ToArray())
                   ' TABLETS has no transfers, so it matches the SALE-only figures.
                   Assert.Equal({"TABLETS", "112", "20", "0", "32", "5", "95"}, Enumerable.Range(0, 7).Select(Function(c) win.Cell(2, c)).ToArray())
                   Assert.Equal({"VIALS", "0", "0", "0", "0", "0", "0"}, Enumerable.Range(0, 7).Select(Function(c) win.Cell(3, c)).ToArray())

                   ' A purchase and a sale line of SYRUP with no free or replacement quantity (Null) count: + 3 purchased, - 2 sold = 46.
                   db.Exec("insert into purchasedetail(sno, pno1, qtybilled, qtyfree, qtyrepl) values('S2', 2, 3, null, null);" &
                           "insert into saledetail(invno, pno1, quantity, freequantity, repqty) values('A1', 2, 2, null, null);")
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1, 2, 1, 2, 2)
                   Call New ReportEssReport2Net().Sk_GroupProductDetailReport_main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' Purchases 6 + 3 = 9 and sales 4 + 2 = 6, so closing is 40 + 9 + 3 - 6 = 46.
                   Assert.Equal({"SYRUP", "40", "9", "3", "6", "0", "46"}, Enumerable.Range(0, 7).Select(Function(c) win.Cell(1, c)).ToArray())
                   ' The godown-wise body counts them too.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   Call New ReportEssReport2Net().Sk_GroupProductDetailReport_main_g170318(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal({"SYRUP", "40", "9", "3", "6", "0", "46"}, Enumerable.Range(0, 7).Select(Function(c) win.Cell(1, c)).ToArray())
               End Sub)
    End Sub

    ''' <summary>
    ''' The product-wise godown ledger takes the godown by number, prints its name, then lists each
    ''' product's movements in date order with a running balance.
    ''' </summary>
    <Fact>
    Public Sub GodownTransactionListsEachMovementOfTheGodownWithItsBalance()
        Dim db As TestDb = NewDb()
        ' Movements carry the godown by name, while the report takes the godown by number, 1 for
        ' MAIN. BETADINE's sale is from SHOP and the stock transfer moves 5 ASPIRIN out of MAIN.
        db.Exec("insert into godown(godownno, godownname) values(1, 'MAIN');" &
                "insert into godown(godownno, godownname) values(2, 'SHOP');" &
                "insert into prodstockopening(pno1, godownname, quantity, quantityfree) values(1, 'MAIN', 50, 0);" &
                "insert into purchase(sno, sdate) values('S7', '2024-04-05 00:00:00');" &
                "insert into purchasedetail(sno, pno1, godownname, qtybilled, qtyfree, qtyrepl) values('S7', 1, 'MAIN', 20, 2, 0);" &
                "insert into sale(invno, invdate) values('A9', '2024-04-10 00:00:00');" &
                "insert into saledetail(invno, pno1, godownname, quantity, freequantity, repqty) values('A9', 1, 'MAIN', 8, 1, 0);" &
                "insert into saledetail(invno, pno1, godownname, quantity, freequantity, repqty) values('A9', 2, 'SHOP', 3, 0, 0);" &
                "insert into stocktransfer(transferno, sdate, fromgno, togno, pno1, quantity) values('3', '2024-04-12 00:00:00', 'MAIN', 'SHOP', 1, 5);")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   ' Godown 1 (MAIN), April: opening 50, purchase 20+2, sale 8+1, transfer out 5.
                   Call New ReportEssReport2Net().Sk_GodownTransactionProductWise_g(win, db.ConnectionString, "04/01/2024", "04/30/2024", #4/1/2024#, #4/30/2024#, "1", "OP")
                   Assert.Equal("MAIN", win.Cell(2, 1))
                   ' Column 2 of the product row holds its opening in MAIN, 50.
                   Assert.Equal({"ASPIRIN", "50"}, {win.Cell(3, 1), win.Cell(3, 2)})
                   ' The row shows the dd/MM/yy date, "PUR-" plus the purchase number, and billed,
                   ' free and replacement quantities. The incoming total is 20 + 2 + 0 = 22 and
                   ' the running balance is 50 + 22 = 72.
                   Assert.Equal({"05/04/24", "PUR-S7", "", "20", "2", "0", "22", "0", "0", "0", "0", "72"}, Enumerable.Range(0, 12).Select(Function(c) win.Cell(4, c)).ToArray())
                   ' Outgoing columns 7 to 10 hold 8 + 1 + 0 = 9, and the balance falls to 72 - 9
                   ' = 63.
                   Assert.Equal({"10/04/24", "SALE-A9", "", "0", "0", "0", "0", "8", "1", "0", "9", "63"}, Enumerable.Range(0, 12).Select(Function(c) win.Cell(5, c)).ToArray())
                   ' A transfer out is labelled "STROUT-" plus its number and counted as outgoing:
                   ' 63 - 5 = 58.
                   Assert.Equal({"12/04/24", "STROUT-3", "5", "5", "58"}, {0, 1, 7, 10, 11}.Select(Function(c) win.Cell(6, c)).ToArray())
                   ' BETADINE moved only in SHOP, so it has no row in MAIN's ledger.
                   Assert.Equal(-1, win.FindRow(1, "BETADINE"))
                   ' The balance row sits at row 8. It sums opening 50, incoming 22 and outgoing 9
                   ' + 5 = 14, closing at 58.
                   Assert.Equal({"T.Balance", "50", "22", "14", "58"}, {1, 2, 6, 10, 11}.Select(Function(c) win.Cell(8, c)).ToArray())
               End Sub)
    End Sub

    <Fact>
    Public Sub GodownTransactionCountsAnEmptyReplacementAsNone()
        Dim db As TestDb = NewDb()
        ' This time the purchase has a replacement quantity of 3. The sale line leaves repqty
        ' unset, so it is Null.
        db.Exec("insert into godown(godownno, godownname) values(1, 'MAIN');" &
                "insert into purchase(sno, sdate) values('S7', '2024-04-05 00:00:00');" &
                "insert into purchasedetail(sno, pno1, godownname, qtybilled, qtyfree, qtyrepl) values('S7', 1, 'MAIN', 20, 2, 3);" &
                "insert into sale(invno, invdate) values('A9', '2024-04-10 00:00:00');" &
                "insert into saledetail(invno, pno1, godownname, quantity, freequantity) values('A9', 1, 'MAIN', 8, 1);")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   ' The sale has no replacement quantity: it goes out as 8 + 1, not with the purchase's 3.
                   Call New ReportEssReport2Net().Sk_GodownTransactionProductWise_g(win, db.ConnectionString, "04/01/2024", "04/30/2024", #4/1/2024#, #4/30/2024#, "1", "OP")
                   ' With no opening row, the balance starts at 0. Incoming is 20 + 2 + 3 = 25,
                   ' the sale takes 8 + 1 + 0 = 9, and 25 - 9 = 16.
                   Assert.Equal({"10/04/24", "SALE-A9", "8", "1", "0", "9", "16"}, {0, 1, 7, 8, 9, 10, 11}.Select(Function(c) win.Cell(5, c)).ToArray())
               End Sub)
    End Sub

    ' Shortages 1 (3 May: ASPIRIN 10 at 5, BETADINE 2 at 20) and 3 (25 May: BETADINE 1 at 20), surplus 1 (8 May:
    ' ASPIRIN 4 at 5); shortage 2 falls in June, outside the period.
    Private Shared Function ShortageDb() As TestDb
        ' The headers carry their own item count and gross. The detail rows carry quantity and
        ' rate, from which the product-wise report values each line.
        Dim db As TestDb = NewDb()
        ' Shortage 2 is dated June, outside a May period. Its 7 ASPIRIN must not appear in either
        ' report below.
        db.Exec("insert into shortage(invno, invdate, remarks, noitem, gross) values('1', '2024-05-03 00:00:00', 'DAMAGED', '2', 90);" &
                "insert into shortage(invno, invdate, remarks, noitem, gross) values('3', '2024-05-25 00:00:00', 'EXPIRED', '1', 20);" &
                "insert into shortage(invno, invdate, remarks, noitem, gross) values('2', '2024-06-15 00:00:00', 'LATE', '1', 35);" &
                "insert into surplus(invno, invdate, remarks, noitem, gross) values('1', '2024-05-08 00:00:00', 'FOUND', '1', 20);" &
                "insert into shortagedetail(invno, pno1, quantity, rate) values('1', 1, 10, 5);" &
                "insert into shortagedetail(invno, pno1, quantity, rate) values('1', 2, 2, 20);" &
                "insert into shortagedetail(invno, pno1, quantity, rate) values('3', 2, 1, 20);" &
                "insert into shortagedetail(invno, pno1, quantity, rate) values('2', 1, 7, 5);" &
                "insert into surplusdetail(invno, pno1, quantity, rate) values('1', 1, 4, 5);")
        Return db
    End Function

    <Fact>
    Public Sub ShortageSurplusRegisterListsTheBillsOfThePeriodWithTotals()
        Dim db As TestDb = ShortageDb()
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   ' Only the date dialog is answered, because this report asks for nothing else.
                   Dim result = New ReportEssReport2Net().Sk_ShortageSurplusBillwise_main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   ' The title's last field here is 3, not the 5 of the stock reports.
                   Assert.Equal("SHORTAGE/SURPLUS REGISTER|PMS|3", DispRecord(1, 0))
                   Assert.Equal("SHORTAGE", win.Cell(2, 0))
                   ' A bill row holds number, dd/MM/yy date, remarks, item count and gross with
                   ' two decimals.
                   Assert.Equal({"1", "03/05/24", "DAMAGED", "2", "90.00"}, Enumerable.Range(0, 5).Select(Function(c) win.Cell(3, c)).ToArray())
                   Assert.Equal({"3", "25/05/24", "EXPIRED", "1", "20.00"}, Enumerable.Range(0, 5).Select(Function(c) win.Cell(4, c)).ToArray())
                   ' The shortage total at row 6 sums item counts 2 + 1 = 3 and gross 90 + 20 =
                   ' 110.00. The June bill is left out.
                   Assert.Equal({"TOTAL : ", "3", "110.00"}, {win.Cell(6, 0), win.Cell(6, 3), win.Cell(6, 4)})
                   ' The surplus section starts at row 8, after an empty row following the
                   ' shortage total.
                   Assert.Equal("SURPLUS", win.Cell(8, 0))
                   Assert.Equal({"1", "08/05/24", "FOUND", "1", "20.00"}, Enumerable.Range(0, 5).Select(Function(c) win.Cell(9, c)).ToArray())
                   ' The surplus total row sits two rows below its single bill.
                   Assert.Equal({"TOTAL : ", "1", "20.00"}, {win.Cell(11, 0), win.Cell(11, 3), win.Cell(11, 4)})

                   ' The date dialog cancelled: nothing is run.
                   Answer(Of FrmDateDialog)(Sub(f) f.cmdCancel.PerformClick())
                   ' A cancelled date dialog returns Nothing.
                   Assert.Null(New ReportEssReport2Net().Sk_ShortageSurplusBillwise_main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP"))
               End Sub)
    End Sub

    <Fact>
    Public Sub ShortageSurplusProductWiseSetsEachProductsShortageAgainstItsSurplus()
        Dim db As TestDb = ShortageDb()
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   ' The product-wise register values each detail line as quantity times rate and
                   ' nets shortage against surplus per product.
                   Dim result = New ReportEssReport2Net().Sk_ShortageSurplusProductwise(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("SHORTAGE/SURPLUS REGISTER(PRODUCT WISE)|PMS|3", DispRecord(1, 0))
                   ' ASPIRIN: shortage 10 × 5 = 50.00 and surplus 4 × 5 = 20.00. The net is 10 - 4
                   ' = 6 and 50 - 20 = 30.00.
                   Assert.Equal({"ASPIRIN", "10", "50.00", "4", "20.00", "6", "30.00"}, Enumerable.Range(0, 7).Select(Function(c) win.Cell(1, c)).ToArray())
                   ' BETADINE: shortage 2 + 1 = 3 worth 40 + 20 = 60.00. With no surplus the net
                   ' equals the shortage.
                   Assert.Equal({"BETADINE", "3", "60.00", "0", "0.00", "3", "60.00"}, Enumerable.Range(0, 7).Select(Function(c) win.Cell(2, c)).ToArray())
                   ' Totals 13 / 110.00 shortage and 4 / 20.00 surplus give a net of 9 / 90.00.
                   ' June's 7 × 5 is excluded.
                   Assert.Equal({"TOTAL : ", "13", "110.00", "4", "20.00", "9", "90.00"}, Enumerable.Range(0, 7).Select(Function(c) win.Cell(4, c)).ToArray())

                   ' The date dialog cancelled: nothing is run.
                   Answer(Of FrmDateDialog)(Sub(f) f.cmdCancel.PerformClick())
                   Assert.Null(New ReportEssReport2Net().Sk_ShortageSurplusProductwise(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP"))

                   ' The 01/08/2018 variant has its own body, reading the host's AdoConnectionString.
                   Module1.AdoConnectionString = db.ConnectionString
                   ' A fresh window keeps the variant's rows apart from the ones already written
                   ' above.
                   Dim win2 As New ReportWindow
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   Call New ReportEssReport2Net().Sk_ShortageSurplusProductwise_g01082018(win2, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' The variant reaches the same totals at row 4 as the main product-wise body.
                   Assert.Equal({"TOTAL : ", "13", "110.00", "4", "20.00", "9", "90.00"}, Enumerable.Range(0, 7).Select(Function(c) win2.Cell(4, c)).ToArray())
               End Sub)
    End Sub

End Class
