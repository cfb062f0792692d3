Imports NorneNor

''' <summary>Product lists and rate analysis, each through its entry point as the host calls it.</summary>
Public Class ProductListsTests

    ' Three products of two companies, their stock batches, three sales and a transfer-out in May 2024.
    Private Shared Function NewDb() As TestDb
        Dim db As New TestDb
        ' Each test calls this for a TestDb of its own, so rows that one test adds or updates are
        ' seen only through that instance. In the seed, parties 4 and 9 are the customers on the
        ' sales and parties 20 and 21 are the companies named on the products. Stock Netrate (9
        ' for B1, 55 for C1) is the figure the rate-difference reports measure against. CROCIN has
        ' no stock row, only batch B1 has a purchase (P1), and S3's only line has zero quantity.
        db.Exec("insert into company(yearfrom, yearto, prefix) values('2024-04-01 00:00:00', '2025-03-31 00:00:00', 'X');" &
                "insert into parameter(batchprintname, decimalupto, tinreportword, ToutReportWord) values('BATCH NO', 2, 'TIN', 'TOUT');" &
                "insert into unit(unitno, unitname) values('U1', 'STRIP'); insert into unit(unitno, unitname) values('U2', 'BOTTLE');" &
                "insert into party(pcode, pname, accounttype) values(4, 'ALPHA MEDICALS', 1); insert into party(pcode, pname, accounttype) values(9, 'BETA PHARMA', 1);" &
                "insert into party(pcode, pname, accounttype) values(20, 'CIPLA LTD', 2); insert into party(pcode, pname, accounttype) values(21, 'JOHNSON', 2);" &
                "insert into product(pno1, pno, pname, pack1, pack2, unit, groupname, company, mfg, purchaserate, salerate, mrp, traderate, instrate, rack, producttype, gstProdCategory, ITC, DEEMEDEXPORT, PRODPACK, PrdBlock, Edate) " &
                "values(1, 'A75', 'ASPIRIN 75', 10, 14, 'U1', 'TABLET', 20, 'CIPLA', 8.5, 10, 12.5, 9.5, 9.8, 'R2', 'G', '0', '1', '0', 3004, 0, '2024-05-20 00:00:00');" &
                "insert into product(pno1, pno, pname, pack1, pack2, unit, groupname, company, mfg, purchaserate, salerate, mrp, traderate, instrate, rack, producttype, gstProdCategory, ITC, DEEMEDEXPORT, PRODPACK, PrdBlock, Edate) " &
                "values(2, 'B100', 'BENADRYL', 1, 100, 'U2', 'SYRUP', 21, NULL, 50, 60, 75, 58, 57, 'R1', 'G', '2', '2', '1', 3004, 1, '2024-03-01 00:00:00');" &
                "insert into product(pno1, pno, pname, pack1, pack2, unit, groupname, company, mfg, purchaserate, salerate, mrp, traderate, instrate, rack, producttype, gstProdCategory, ITC, DEEMEDEXPORT, PRODPACK, PrdBlock, Edate) " &
                "values(3, 'C500', 'CROCIN', 15, 1, 'U1', 'TABLET', 21, 'GSK', 20, 25, 30, 24, 23, 'R1', 'G', '0', '1', '0', 3004, 1, '2024-05-05 00:00:00');" &
                "insert into stock(pno1, batchno, SaleRate, Mrp, traderate, Instrate, Netrate, purchaserate) values(1, 'B1', 10, 12.5, 9.5, 9.8, 9, 8);" &
                "insert into stock(pno1, batchno, SaleRate, Mrp, traderate, Instrate, Netrate, purchaserate) values(1, 'B2', 11.5, 13, 10, 11, 9, 8.2);" &
                "insert into stock(pno1, batchno, SaleRate, Mrp, traderate, Instrate, Netrate, purchaserate) values(2, 'C1', 60, 75, 58, 57, 55, 50);" &
                "insert into sale(invno, invdate, pcode, csno, Type) values('S1', '2024-05-02 00:00:00', 4, '1', 'CASH');" &
                "insert into sale(invno, invdate, pcode, csno, Type) values('S2', '2024-05-10 00:00:00', 9, '2', 'CREDIT');" &
                "insert into sale(invno, invdate, pcode, csno, Type) values('S3', '2024-05-12 00:00:00', 4, '3', 'CASH');" &
                "insert into saledetail(invno, pno1, batchno, rate, quantity, freequantity, discountper, discountrs, discount, repqty, scheme, taxper, recpos) values('S1', 1, 'B1', 10.5, 10, 2, 4, 0, 0, 0, '', 12, '1');" &
                "insert into saledetail(invno, pno1, batchno, rate, quantity, freequantity, discountper, discountrs, discount, repqty, scheme, taxper, recpos) values('S2', 1, 'B2', 11.5, 5, 0, 2, 0, 0, 0, '10+1', 12, '1');" &
                "insert into saledetail(invno, pno1, batchno, rate, quantity, freequantity, discountper, discountrs, discount, repqty, scheme, taxper, recpos) values('S2', 2, 'C1', 62, 2, 0, 0, 0, 0, 0, '', 5, '2');" &
                "insert into saledetail(invno, pno1, batchno, rate, quantity, freequantity, discountper, discountrs, discount, repqty, scheme, taxper, recpos) values('S3', 2, 'C1', 58, 0, 0, 0, 0, 0, 0, '', 5, '1');" &
                "insert into transferout(invno, invdate, pcode, csno, Type) values('7', '2024-05-15 00:00:00', 9, '7', 'TOUT');" &
                "insert into transferoutdetail(invno, pno1, Batchno, rate, quantity, freequantity, discountper, discountrs, discount, repqty) values('7', 2, 'C1', 50, 4, 0, 0, 0, 0, 0);" &
                "insert into purchase(sno, sdate, invno, invdate) values('P1', '2024-04-20 00:00:00', 'INV77', '2024-04-18 00:00:00');" &
                "insert into purchasedetail(sno, pno1, batchno) values('P1', 1, 'B1');")
        Return db
    End Function

    ''' <summary>
    ''' Selection 4 gives the list grouped by company: CIPLA LTD heads ASPIRIN, and JOHNSON heads
    ''' BENADRYL and CROCIN. Each product row carries a serial in column 0, the pack as pack1 *
    ''' pack2 (10 * 14) and the unit name looked up from its unit code (U1 gives STRIP).
    ''' gstProdCategory '0' shows as Gst Applicable and BENADRYL's '2' as Nil Rated.
    ''' </summary>
    <Fact>
    Public Sub ListOfAllProductsGroupsByCompanyAndCountsTheRows()
        Dim db As TestDb = NewDb()
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerSelection(1, 4)
                   ' The returned result maps key "1" to 1. DispRecord(1, 0) receives the title,
                   ' PMS and 5, joined by bars.
                   Dim result = New ReportEssReport2Net().ProdReportAll_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("List Of The All Product|PMS|5", DispRecord(1, 0))
                   Assert.Equal("CIPLA LTD", win.Cell(2, 1))
                   Assert.Equal("1", win.Cell(3, 0))
                   Assert.Equal("ASPIRIN 75", win.Cell(3, 1))
                   Assert.Equal("10 * 14", win.Cell(3, 2))
                   Assert.Equal("STRIP", win.Cell(3, 3))
                   Assert.Equal("8.50", win.Cell(3, 7))
                   Assert.Equal("12.50", win.Cell(3, 9))
                   Assert.Equal("Gst Applicable", win.Cell(3, 17))
                   Assert.Equal("JOHNSON", win.Cell(4, 1))
                   Assert.Equal("BENADRYL", win.Cell(5, 1))
                   Assert.Equal("", win.Cell(5, 7))
                   Assert.Equal("Nil Rated", win.Cell(5, 17))
                   Assert.Equal("CROCIN", win.Cell(6, 1))
                   ' The total is the last row less two: three products and two company headings give 6.
                   Assert.Equal("G TOTAL : ", win.Cell(8, 1))
                   Assert.Equal("6", win.Cell(8, 2))

                   ' The reject answer is set up before the call that shows the party dialog.
                   ' Rejecting it ends the report, and the entry point returns Nothing.
                   Answer(Of FrmCusparty)(Sub(f) f.cmdReject.PerformClick())
                   Assert.Null(New ReportEssReport2Net().ProdReportAll_Main(New ReportWindow, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP"))

                   Dim win2 As New ReportWindow
                   ' The _g02102019 entry point with selection 1 puts no company headings between
                   ' products. ASPIRIN is on row 1 and CROCIN on row 3, and the GRAND TOTAL two
                   ' rows below the last product counts 3.
                   AnswerSelection(1, 1)
                   Call New ReportEssReport2Net().ProdReportAll_Main_g02102019(win2, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal("ASPIRIN 75", win2.Cell(1, 1))
                   Assert.Equal("CROCIN", win2.Cell(3, 1))
                   Assert.Equal("GRAND TOTAL : ", win2.Cell(5, 1))
                   Assert.Equal("3", win2.Cell(5, 2))
               End Sub)
    End Sub

    ''' <summary>
    ''' Service items come from productserve, not product. LEGAL FEES (code S2) lists before
    ''' TRANSPORT (code S1), so rows follow the item name, not the code. The rate prints as stored
    ''' (1500.5), without the two-place form of product rates. ITC '1' shows as True and '2' as
    ''' False.
    ''' </summary>
    <Fact>
    Public Sub RcmProductListListsServiceItemsByName()
        Dim db As TestDb = NewDb()
        db.Exec("insert into productserve(ITEMNO, ITEMNAME, rate, PRODPACK, TAXPLAN, ITC) values('S1', 'TRANSPORT', 500, 9965, 5, '1');" &
                "insert into productserve(ITEMNO, ITEMNAME, rate, PRODPACK, TAXPLAN, ITC) values('S2', 'LEGAL FEES', 1500.5, 9982, 18, '2');")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   Dim result = New ReportEssReport2Net().ProdReportServeAll_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("RCM Product List|PMS|5", DispRecord(1, 0))
                   Assert.Equal("RATE", win.Cell(0, 2))
                   Assert.Equal("S2", win.Cell(1, 0))
                   Assert.Equal("LEGAL FEES", win.Cell(1, 1))
                   Assert.Equal("1500.5", win.Cell(1, 2))
                   Assert.Equal("9982", win.Cell(1, 3))
                   Assert.Equal("False", win.Cell(1, 5))
                   Assert.Equal("TRANSPORT", win.Cell(2, 1))
                   Assert.Equal("True", win.Cell(2, 5))
               End Sub)
    End Sub

    ''' <summary>
    ''' In ProductListing_Main the first selection picks the report kind, as the titles asserted
    ''' across these tests show: 1 by group, 2 by company, 3 by composition. The second selection
    ''' ticks entries of that kind's list. Here item 2 is TABLET, which comes after SYRUP.
    ''' </summary>
    <Fact>
    Public Sub ProductReportByGroupListsTheTickedGroupsProducts()
        Dim db As TestDb = NewDb()
        db.Exec("insert into [group](gno, groupname) values(1, 'TABLET'); insert into [group](gno, groupname) values(2, 'SYRUP');")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   AnswerSelection(1, 2)
                   Dim result = New ReportEssReport2Net().ProductListing_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("Product Report By Group|PMS|5", DispRecord(1, 0))
                   ' The ticked group names reach DispRecord(1, 7) quoted as SQL string literals.
                   Assert.Equal("'TABLET'", DispRecord(1, 7))
                   Assert.Equal("TABLET", win.Cell(2, 1))
                   Assert.Equal("ASPIRIN 75", win.Cell(3, 1))
                   Assert.Equal("CIPLA LTD", win.Cell(3, 4))
                   Assert.Equal("8.50", win.Cell(3, 5))
                   Assert.Equal("10.00", win.Cell(3, 6))
                   Assert.Equal("CROCIN", win.Cell(4, 1))
                   ' Each group block ends with a TOTAL line that counts its own products (2 for
                   ' TABLET). The G TOTAL two rows later counts every product listed.
                   Assert.Equal("TOTAL : 2", win.Cell(5, 1))
                   Assert.Equal("G TOTAL : ", win.Cell(7, 1))
                   Assert.Equal("2", win.Cell(7, 2))

                   ' Nothing ticked takes every group: SYRUP's one product and TABLET's two.
                   Dim win2 As New ReportWindow
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   AnswerSelection()
                   Call New ReportEssReport2Net().ProductListing_Main(win2, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal("SYRUP", win2.Cell(2, 1))
                   Assert.Equal("BENADRYL", win2.Cell(3, 1))
                   ' SYRUP's block moves the grand total down, so FindRow locates it rather than a
                   ' fixed row. Its count is 3: one SYRUP product plus two TABLET products.
                   Assert.Equal("3", win2.Cell(win2.FindRow(1, "G TOTAL :"), 2))

                   ' A group name with an apostrophe, ticked: its product is listed.
                   db.Exec("update [group] set groupname = 'CHILDREN''S SYRUP' where gno = 2; update product set groupname = 'CHILDREN''S SYRUP' where pno1 = 2;")
                   Dim win3 As New ReportWindow
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   AnswerSelection(1, 1)
                   Call New ReportEssReport2Net().ProductListing_Main(win3, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal("CHILDREN'S SYRUP", win3.Cell(2, 1))
                   Assert.Equal("BENADRYL", win3.Cell(3, 1))
               End Sub)
    End Sub

    ''' <summary>
    ''' Item 2 of the company list is JOHNSON, whose two products follow its heading. BENADRYL shows
    ''' pack 1 * 100, unit BOTTLE (from U2), group SYRUP, purchase rate 50.00 and MRP 75.00. CIPLA
    ''' LTD's ASPIRIN is not listed.
    ''' </summary>
    <Fact>
    Public Sub ProductReportByCompanyListsTheTickedCompanysProducts()
        Dim db As TestDb = NewDb()
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 2)
                   AnswerSelection(1, 2)
                   Dim result = New ReportEssReport2Net().ProductListing_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("Product Report By Company|PMS|5", DispRecord(1, 0))
                   Assert.Equal("JOHNSON", win.Cell(2, 1))
                   Assert.Equal("BENADRYL", win.Cell(3, 1))
                   Assert.Equal("1 * 100", win.Cell(3, 2))
                   Assert.Equal("BOTTLE", win.Cell(3, 3))
                   Assert.Equal("SYRUP", win.Cell(3, 4))
                   Assert.Equal("50.00", win.Cell(3, 5))
                   Assert.Equal("75.00", win.Cell(3, 7))
                   Assert.Equal("True", win.Cell(3, 15))
                   Assert.Equal("CROCIN", win.Cell(4, 1))
                   Assert.Equal("TOTAL : 2", win.Cell(5, 1))
                   Assert.Equal("G TOTAL : ", win.Cell(7, 1))
                   Assert.Equal("2", win.Cell(7, 2))

                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 2)
                   ' Here the company report is chosen first, and then the company dialog is
                   ' rejected. The report stops and Nothing comes back.
                   Answer(Of FrmCusparty)(Sub(f) f.cmdReject.PerformClick())
                   Assert.Null(New ReportEssReport2Net().ProductListing_Main(New ReportWindow, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP"))
               End Sub)
    End Sub

    ''' <summary>
    ''' Compositions reach products through prodcompdetail. Item 2 ticks PARACETAMOL, which is
    ''' linked to pno '3', so only CROCIN is listed, with company JOHNSON, MRP 30.00 and PRODPACK
    ''' 3004. BENADRYL belongs to CHLORPHENIRAMINE and is left out.
    ''' </summary>
    <Fact>
    Public Sub ProductReportByCompositionListsProductsOfTheTickedComposition()
        Dim db As TestDb = NewDb()
        db.Exec("insert into comp(compno, compname) values('1', 'PARACETAMOL'); insert into comp(compno, compname) values('2', 'CHLORPHENIRAMINE');" &
                "insert into prodcompdetail(compno, pno) values('1', '3'); insert into prodcompdetail(compno, pno) values('2', '2');")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 3)
                   AnswerSelection(1, 2)
                   Dim result = New ReportEssReport2Net().ProductListing_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("Product Report By Composition|PMS|5", DispRecord(1, 0))
                   Assert.Equal("PARACETAMOL", win.Cell(2, 0))
                   Assert.Equal("CROCIN", win.Cell(3, 0))
                   Assert.Equal("JOHNSON", win.Cell(3, 2))
                   Assert.Equal("30.00", win.Cell(3, 3))
                   Assert.Equal("3004", win.Cell(3, 4))
                   Assert.Equal(-1, win.FindRow(0, "BENADRYL"))

                   ' Only a cancel answer is set up here. Cancelling the date dialog ends the
                   ' report, and the call returns Nothing.
                   Answer(Of FrmDateDialog)(Sub(f) f.cmdCancel.PerformClick())
                   Assert.Null(New ReportEssReport2Net().ProductListing_Main(New ReportWindow, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP"))
               End Sub)
    End Sub

    ''' <summary>
    ''' The default option shows one row per product that has a sale line, taken from its latest
    ''' line. CROCIN has no sale and is absent. For BENADRYL, S3 is later than S2, but S3's line has
    ''' zero quantity, so S2's 62.00 is the rate shown. Unlike the other options, the result's key
    ''' "1" is 0 here.
    ''' </summary>
    <Fact>
    Public Sub RateListAnalysisAllShowsEachProductsLatestSale()
        Dim db As TestDb = NewDb()
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerSelection(1, 1)
                   Dim result = New ReportEssReport2Net().Form11RateList_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(0, result("1"))
                   Assert.Equal("BATCH NO", win.Cell(0, 3))
                   Assert.Equal("PARTY NAME", win.Cell(0, 10))
                   ' Row 1 holds the bound recordset's field names; ASPIRIN's latest sale is S2 of 10/05.
                   Assert.Equal("1", win.Cell(2, 0))
                   Assert.Equal("ASPIRIN 75", win.Cell(2, 1))
                   Assert.Equal("CIPLA LTD", win.Cell(2, 2))
                   Assert.Equal("B2", win.Cell(2, 3))
                   Assert.Equal("11.50", win.Cell(2, 4))
                   Assert.Equal("10+1", win.Cell(2, 5))
                   Assert.Equal("2.00", win.Cell(2, 6))
                   Assert.Equal("S2", win.Cell(2, 8))
                   ' Dates show day first with a two-digit year.
                   Assert.Equal("10/05/24", win.Cell(2, 9))
                   Assert.Equal("BETA PHARMA", win.Cell(2, 10))
                   Assert.Equal("BENADRYL", win.Cell(3, 1))
                   Assert.Equal("62.00", win.Cell(3, 4))
                   ' The four rows are the heading row, the field-name row and the rows for
                   ' ASPIRIN and BENADRYL.
                   Assert.Equal(4, win.MSHFlexGrid1.Rows)

                   ' A latest line with no batch, scheme or tax (Null) still lists its product.
                   db.Exec("update saledetail set batchno = null, scheme = null, taxper = null where invno = 'S2' and pno1 = 2")
                   Dim win2 As New ReportWindow
                   AnswerSelection(1, 1)
                   Call New ReportEssReport2Net().Form11RateList_Main(win2, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' The row count is unchanged, so the product's row is still produced when its
                   ' batch, scheme and tax are Null.
                   Assert.Equal(4, win2.MSHFlexGrid1.Rows)
                   Assert.Equal("BENADRYL", win2.Cell(3, 1))

                   Answer(Of FrmCusparty)(Sub(f) f.cmdReject.PerformClick())
                   Assert.Null(New ReportEssReport2Net().Form11RateList_Main(New ReportWindow, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP"))
               End Sub)
    End Sub

    ''' <summary>
    ''' Option 2 is passed in the last argument, after "", "" and 0. It limits rows to the ticked
    ''' party. Item 1 is ALPHA MEDICALS (party 4), whose latest ASPIRIN line is S1: batch B1, rate
    ''' 10.50, discount 4%. The party's only other line, BENADRYL in S3, has zero quantity. That
    ''' leaves three rows: the heading, the field names and ASPIRIN.
    ''' </summary>
    <Fact>
    Public Sub RateListAnalysisPartyShowsTheTickedPartysLatestSales()
        Dim db As TestDb = NewDb()
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerSelection(1, 1)
                   Dim result = New ReportEssReport2Net().Form11RateList_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP", "", "", 0, 2)
                   Assert.Equal(0, result("1"))
                   Assert.Equal("BATCH NO", win.Cell(0, 3))
                   Assert.Equal("ASPIRIN 75", win.Cell(2, 1))
                   Assert.Equal("B1", win.Cell(2, 3))
                   Assert.Equal("10.50", win.Cell(2, 4))
                   Assert.Equal("4.00", win.Cell(2, 6))
                   Assert.Equal("S1", win.Cell(2, 8))
                   Assert.Equal("ALPHA MEDICALS", win.Cell(2, 10))
                   Assert.Equal(3, win.MSHFlexGrid1.Rows)

                   ' Nothing ticked takes every party: each product's latest sale, both in S2.
                   Dim win2 As New ReportWindow
                   AnswerSelection()
                   Call New ReportEssReport2Net().Form11RateList_Main(win2, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP", "", "", 0, 2)
                   ' With every party, S2 (party 9, on the 10th) is later than S1 for ASPIRIN. For
                   ' BENADRYL, S3's zero-quantity line again gives way to S2.
                   Assert.Equal("S2", win2.Cell(2, 8))
                   Assert.Equal("BENADRYL", win2.Cell(3, 1))
                   Assert.Equal("S2", win2.Cell(3, 8))

                   ' A latest line with no batch, scheme or tax (Null) still lists its product.
                   db.Exec("update saledetail set batchno = null, scheme = null, taxper = null where invno = 'S2' and pno1 = 2")
                   Dim win3 As New ReportWindow
                   AnswerSelection()
                   Call New ReportEssReport2Net().Form11RateList_Main(win3, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP", "", "", 0, 2)
                   Assert.Equal(4, win3.MSHFlexGrid1.Rows)
                   Assert.Equal("BENADRYL", win3.Cell(3, 1))
                   Assert.Equal("S2", win3.Cell(3, 8))
               End Sub)
    End Sub

    ''' <summary>
    ''' Option 3 lists sale and transfer-out lines whose effective unit rate falls below the batch's
    ''' stock Netrate. Each source gets its own block, closed by a TOTAL AMT row. Neither line of S2
    ''' qualifies: ASPIRIN on B2 nets 11.50 less 2% = 11.27, above 9, and BENADRYL nets 62.00, above
    ''' 55. S3 has zero quantity.
    ''' </summary>
    <Fact>
    Public Sub RateDifferenceListsLinesBilledBelowTheStockNetRate()
        Dim db As TestDb = NewDb()
        ' CROCIN has no stock row, so its line has no stock net rate to fall below.
        db.Exec("insert into saledetail(invno, pno1, batchno, rate, quantity, freequantity, discountper, discountrs, discount, repqty, scheme, taxper, recpos) values('S1', 3, 'X1', 20, 1, 0, 0, 0, 0, 0, '', 12, '2');")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1, 1, 2)
                   Dim result = New ReportEssReport2Net().Form11RateList_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP", "", "", 0, 3)
                   Assert.Equal(1, result("1"))
                   Assert.Equal("Analysis Rate List|PMS|3", DispRecord(1, 0))
                   Assert.Equal("BATCH NO", win.Cell(0, 5))
                   ' S1: 10 x 10.50 less 4% = 100.80 over 12 units = 8.40 a unit, below the batch's 9.00.
                   Assert.Equal("Dist-S1", win.Cell(1, 0))
                   Assert.Equal("02/05/24", win.Cell(1, 1))
                   Assert.Equal("ALPHA MEDICALS", win.Cell(1, 2))
                   Assert.Equal("8.40", win.Cell(1, 8))
                   ' Column 9 is net rate times billed quantity: 8.40 x 10 = 84.00. Column 11 is
                   ' the stock net rate times quantity: 9.00 x 10 = 90.00. Column 12 is the
                   ' shortfall, 90.00 - 84.00 = 6.00.
                   Assert.Equal("84.00", win.Cell(1, 9))
                   Assert.Equal("90.00", win.Cell(1, 11))
                   Assert.Equal("6.00", win.Cell(1, 12))
                   ' The purchase columns name P1, the purchase holding batch B1, and its supplier
                   ' invoice INV77. Batch C1 has no purchase row, which is why the transfer line
                   ' below shows Opening Stock.
                   Assert.Equal("Pur-P1", win.Cell(1, 18))
                   Assert.Equal("INV77", win.Cell(1, 20))
                   Assert.Equal(-1, win.FindRow(3, "CROCIN"))
                   Assert.Equal("TOTAL AMT : ", win.Cell(3, 11))
                   Assert.Equal("6.00", win.Cell(3, 12))
                   ' Transfer-out 7: 4 x 50.00 against 55.00.
                   Assert.Equal("TOUT-7", win.Cell(5, 0))
                   ' Transfer-out 7 falls short by 55.00 - 50.00 = 5.00 a unit over 4 units,
                   ' giving 20.00. It is its block's only line, so the block total is also 20.00.
                   Assert.Equal("20.00", win.Cell(5, 12))
                   Assert.Equal("Opening Stock", win.Cell(5, 18))
                   Assert.Equal("TOTAL AMT : ", win.Cell(7, 11))
                   Assert.Equal("20.00", win.Cell(7, 12))

                   Answer(Of FrmDateDialog)(Sub(f) f.cmdCancel.PerformClick())
                   Assert.Null(New ReportEssReport2Net().Form11RateList_Main(New ReportWindow, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP", "", "", 0, 3))
               End Sub)
    End Sub

    ''' <summary>
    ''' Option 4 lists lines whose billed rate is off the batch's stock rates, and values the
    ''' difference against the batch SaleRate. S1 at 10.50 differs from all of B1's rates (10, 12.5,
    ''' 9.5 and 9.8), giving 10 x 0.50 = 5.00. BENADRYL in S2 at 62 against C1's 60 gives 2 x 2 =
    ''' 4.00. ASPIRIN in S2 at 11.50 equals B2's SaleRate and is not listed.
    ''' </summary>
    <Fact>
    Public Sub SaleOnDifferenceRateListsLinesOffEveryStockRate()
        Dim db As TestDb = NewDb()
        Ui.Run(Sub()
                   ' For this option the shared connection string in Module1 is pointed at the
                   ' same database that is passed as the argument.
                   Module1.AdoConnectionString = db.ConnectionString
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   Dim result = New ReportEssReport2Net().Form11RateList_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP", "", "", 0, 4)
                   Assert.Equal(1, result("1"))
                   Assert.Equal("Distribution", DispRecord(1, 7))
                   Assert.Equal("CASH-S1", win.Cell(1, 0))
                   Assert.Equal("ALPHA MEDICALS", win.Cell(1, 2))
                   Assert.Equal("10+2", win.Cell(1, 4))
                   Assert.Equal("10.50", win.Cell(1, 5))
                   Assert.Equal("5.00", win.Cell(1, 11))
                   Assert.Equal("CREDIT-S2", win.Cell(2, 0))
                   Assert.Equal("BENADRYL", win.Cell(2, 3))
                   Assert.Equal("4.00", win.Cell(2, 11))
                   ' The grand total writes quantity+free as 12+2. Its amount is 10 x 10.50 + 2 x
                   ' 62.00 = 105 + 124 = 229.00, and its difference is 5.00 + 4.00 = 9.00. The
                   ' -31.00 in the run below is 9.00 - 40.00.
                   Assert.Equal("GRAND TOTAL : ", win.Cell(4, 3))
                   Assert.Equal("12+2", win.Cell(4, 4))
                   Assert.Equal("229.00", win.Cell(4, 6))
                   Assert.Equal("9.00", win.Cell(4, 11))

                   ' Neither type ticked takes both: transfer-out 7 adds 4 x (50 - 60) = -40.00.
                   Dim win2 As New ReportWindow
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection()
                   Call New ReportEssReport2Net().Form11RateList_Main(win2, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP", "", "", 0, 4)
                   Assert.Equal("TOUT-7", win2.Cell(3, 0))
                   Assert.Equal("-31.00", win2.Cell(win2.FindRow(3, "GRAND TOTAL :"), 11))
               End Sub)
    End Sub

    ''' <summary>
    ''' S5 and S6 each get an INV TOTAL row. S5's lines have repqty 1 each, so its quantity reads
    ''' quantity+free+replacement, 7+0+2. S6's repqty is Null and it has no free goods, so its
    ''' quantity reads a bare 3. Against B1 and C1, S5's 11 and 61 are 1.00 over SaleRate a unit.
    ''' S6's 10.50 is 0.50 over, and its 59 is 1.00 under.
    ''' </summary>
    <Fact>
    Public Sub SaleOnDifferenceRateTotalsEachInvoiceOnItsOwn()
        Dim db As TestDb = NewDb()
        db.Exec("insert into sale(invno, invdate, pcode, csno, Type) values('S5', '2024-05-20 00:00:00', 9, '5', 'CREDIT');" &
                "insert into sale(invno, invdate, pcode, csno, Type) values('S6', '2024-05-21 00:00:00', 4, '6', 'CASH');" &
                "insert into saledetail(invno, pno1, batchno, rate, quantity, freequantity, repqty) values('S5', 1, 'B1', 11, 4, 0, 1);" &
                "insert into saledetail(invno, pno1, batchno, rate, quantity, freequantity, repqty) values('S5', 2, 'C1', 61, 3, 0, 1);" &
                "insert into saledetail(invno, pno1, batchno, rate, quantity, freequantity, repqty) values('S6', 1, 'B1', 10.5, 2, 0, NULL);" &
                "insert into saledetail(invno, pno1, batchno, rate, quantity, freequantity, repqty) values('S6', 2, 'C1', 59, 1, 0, NULL);")
        Ui.Run(Sub()
                   Module1.AdoConnectionString = db.ConnectionString
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   Call New ReportEssReport2Net().Form11RateList_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP", "", "", 0, 4)
                   ' S5: 4 x 11.00 + 3 x 61.00 = 227.00, differences 4.00 + 3.00.
                   Dim s5 As Integer = win.FindRow(3, "INV TOTAL")
                   Assert.Equal("7+0+2", win.Cell(s5, 4))
                   Assert.Equal("227.00", win.Cell(s5, 6))
                   Assert.Equal("7.00", win.Cell(s5, 11))
                   ' S6, the last invoice, has no replacement: 2 x 10.50 + 1 x 59.00, differences 1.00 - 1.00.
                   Dim s6 As Integer = win.FindRow(3, "INV TOTAL :")
                   Assert.Equal("3", win.Cell(s6, 4))
                   Assert.Equal("80.00", win.Cell(s6, 6))
                   Assert.Equal("0.00", win.Cell(s6, 11))
                   ' The grand total spans S1, S2, S5 and S6. Quantity is 10 + 2 + 7 + 3 = 22,
                   ' free goods are 2 (S1) and replacements are 2 (S5). The amount is 229 + 227 +
                   ' 80 = 536.00 and the difference 9 + 7 + 0 = 16.00. Transfer-out 7 is not added
                   ' in this run.
                   Dim grand As Integer = win.FindRow(3, "GRAND TOTAL :")
                   Assert.Equal("22+2+2", win.Cell(grand, 4))
                   Assert.Equal("536.00", win.Cell(grand, 6))
                   Assert.Equal("16.00", win.Cell(grand, 11))
               End Sub)
    End Sub

    ''' <summary>
    ''' Option 5 lists sale lines under company headings, showing the billed rate, the comparison
    ''' rate, quantity+free and the per-unit difference. For S1 that is 10.50 against 10.00, so
    ''' 0.50. DispRecord(1, 8) holds 20, the code of the ticked company CIPLA LTD. In the second run
    ''' JOHNSON's heading comes right after ASPIRIN's S1 line, so ASPIRIN's S2 line at 11.50, equal
    ''' to B2's SaleRate, is not listed.
    ''' </summary>
    <Fact>
    Public Sub RateChangedSaleListsTheTickedCompanysOffRateLines()
        Dim db As TestDb = NewDb()
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1, 2, 1)
                   Dim result = New ReportEssReport2Net().Form11RateList_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP", "", "", 0, 5)
                   Assert.Equal(1, result("1"))
                   Assert.Equal("RATE LIST|PMS|3", DispRecord(1, 0))
                   Assert.Equal("20", DispRecord(1, 8))
                   Assert.Equal("CIPLA LTD", win.Cell(2, 0))
                   Assert.Equal("ASPIRIN 75", win.Cell(3, 0))
                   Assert.Equal("SALE-S1", win.Cell(3, 1))
                   Assert.Equal("02/05/24", win.Cell(3, 2))
                   Assert.Equal("10.50", win.Cell(3, 3))
                   Assert.Equal("10.00", win.Cell(3, 4))
                   Assert.Equal("10+2", win.Cell(3, 8))
                   Assert.Equal("0.50", win.Cell(3, 9))
                   Assert.Equal(-1, win.FindRow(0, "JOHNSON"))

                   ' No company ticked takes both: JOHNSON's BENADRYL at 62.00 against 60.00.
                   Dim win2 As New ReportWindow
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   Call New ReportEssReport2Net().Form11RateList_Main(win2, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP", "", "", 0, 5)
                   Assert.Equal("JOHNSON", win2.Cell(4, 0))
                   Assert.Equal("BENADRYL", win2.Cell(5, 0))
                   Assert.Equal("2.00", win2.Cell(5, 9))
               End Sub)
    End Sub

    ''' <summary>
    ''' Option 6 lists products whose Edate falls in the chosen period. ASPIRIN's and CROCIN's Edate
    ''' are in May and BENADRYL's is in March, so BENADRYL is absent. Here the pack is written with
    ''' X rather than *, and the rate columns are MRP (12.50), sale rate (10.00) and purchase rate
    ''' (8.50). DispRecord(1, 5) holds the from date as text.
    ''' </summary>
    <Fact>
    Public Sub RateChangedTodayListsProductsEditedInThePeriod()
        Dim db As TestDb = NewDb()
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   Dim result = New ReportEssReport2Net().Form11RateList_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP", "", "", 0, 6)
                   Assert.Equal(1, result("1"))
                   Assert.Equal("05/01/2024", DispRecord(1, 5))
                   Assert.Equal("ASPIRIN 75", win.Cell(2, 0))
                   Assert.Equal("10 X 14", win.Cell(2, 1))
                   Assert.Equal("CIPLA LTD", win.Cell(2, 2))
                   Assert.Equal("12.50", win.Cell(2, 3))
                   Assert.Equal("10.00", win.Cell(2, 4))
                   Assert.Equal("8.50", win.Cell(2, 5))
                   Assert.Equal("CROCIN", win.Cell(3, 0))
                   Assert.Equal(-1, win.FindRow(0, "BENADRYL"))

                   Answer(Of FrmDateDialog)(Sub(f) f.cmdCancel.PerformClick())
                   Assert.Null(New ReportEssReport2Net().Form11RateList_Main(New ReportWindow, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP", "", "", 0, 6))
               End Sub)
    End Sub

    ''' <summary>
    ''' Option 7 lists products with PrdBlock set, BENADRYL and CROCIN. Each row shows pack, group,
    ''' company name, sale rate and MRP. ASPIRIN has PrdBlock 0 and is absent. No dialog answers are
    ''' set up for this option.
    ''' </summary>
    <Fact>
    Public Sub BlockedProductListListsBlockedProducts()
        Dim db As TestDb = NewDb()
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   Dim result = New ReportEssReport2Net().Form11RateList_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP", "", "", 0, 7)
                   Assert.Equal(1, result("1"))
                   Assert.Equal("Analysis Rate List|PMS|3", DispRecord(1, 0))
                   Assert.Equal("PRODUCT NAME", win.Cell(0, 0))
                   Assert.Equal("BENADRYL", win.Cell(1, 0))
                   Assert.Equal("1 * 100", win.Cell(1, 1))
                   Assert.Equal("SYRUP", win.Cell(1, 2))
                   Assert.Equal("JOHNSON", win.Cell(1, 3))
                   Assert.Equal("60.00", win.Cell(1, 4))
                   Assert.Equal("75.00", win.Cell(1, 5))
                   Assert.Equal("CROCIN", win.Cell(2, 0))
                   Assert.Equal(-1, win.FindRow(0, "ASPIRIN 75"))

                   ' With nothing blocked the grid keeps its headings and empty rows.
                   db.Exec("update product set PrdBlock = 0")
                   Dim win2 As New ReportWindow
                   Call New ReportEssReport2Net().Form11RateList_Main(win2, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP", "", "", 0, 7)
                   Assert.Equal("PRODUCT NAME", win2.Cell(0, 0))
                   ' With no blocked product the grid still has three rows: the heading and two
                   ' blank rows.
                   Assert.Equal(3, win2.MSHFlexGrid1.Rows)
                   Assert.Equal("", win2.Cell(1, 0))
               End Sub)
    End Sub

    ''' <summary>
    ''' MR_Analysisprodbtchratediffer keeps only batches billed at more than one rate in the period,
    ''' and shows each of their lines' shortfall against stock Netrate, positive or negative. B1: S1
    ''' nets 8.40, giving 6.00, and S4 at 8.50 x 4 against 9.00 gives 2.00. C1: S2 gives 2 x (55 -
    ''' 62) = -14.00. The sale total is 6 - 14 + 2 = -6.00. B2 and S3's zero-quantity line add no
    ''' row.
    ''' </summary>
    <Fact>
    Public Sub BatchRateDifferenceListsSalesOfBatchesSoldAtTwoRates()
        Dim db As TestDb = NewDb()
        db.Exec("insert into sale(invno, invdate, pcode, csno, Type) values('S4', '2024-05-20 00:00:00', 9, '4', 'CASH');" &
                "insert into saledetail(invno, pno1, batchno, rate, quantity, freequantity, discountper, discountrs, discount, repqty, scheme, taxper, recpos) values('S4', 1, 'B1', 8.5, 4, 0, 0, 0, 0, 0, '', 12, '1');" &
                "insert into transferout(invno, invdate, pcode, csno, Type) values('8', '2024-05-25 00:00:00', 4, '8', 'TOUT');" &
                "insert into transferoutdetail(invno, pno1, Batchno, rate, quantity, freequantity, discountper, discountrs, discount, repqty) values('8', 2, 'C1', 52, 1, 0, 0, 0, 0, 0);")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   ' This entry point takes the period twice, once as Date values and once as
                   ' month-first text.
                   Call New ReportEssReport2Net().MR_Analysisprodbtchratediffer(win, db.ConnectionString, #5/1/2024#, #5/31/2024#, "05/01/2024", "05/31/2024", 1, 1, "OP")
                   Assert.Equal("BATCH NO", win.Cell(0, 5))
                   ' Batch B1 sold at 10.50 and 8.50, batch C1 at 62.00 and 58.00 (S3, no quantity); B2 at one rate only.
                   Assert.Equal("SALE-S1", win.Cell(1, 0))
                   Assert.Equal("8.40", win.Cell(1, 8))
                   Assert.Equal("6.00", win.Cell(1, 12))
                   Assert.Equal("Pur-P1", win.Cell(1, 18))
                   Assert.Equal("SALE-S2", win.Cell(2, 0))
                   Assert.Equal("BENADRYL", win.Cell(2, 3))
                   Assert.Equal("62.00", win.Cell(2, 8))
                   Assert.Equal("-14.00", win.Cell(2, 12))
                   Assert.Equal("Opening Stock", win.Cell(2, 18))
                   Assert.Equal("SALE-S4", win.Cell(3, 0))
                   Assert.Equal("2.00", win.Cell(3, 12))
                   Assert.Equal("TOTAL AMT : ", win.Cell(5, 11))
                   Assert.Equal("-6.00", win.Cell(5, 12))
                   ' Transfer-outs 7 and 8 billed batch C1 at 50.00 and 52.00: 4 x 5.00 + 1 x 3.00 below 55.00.
                   Assert.Equal("TOUT-7", win.Cell(7, 0))
                   Assert.Equal("20.00", win.Cell(7, 12))
                   Assert.Equal("TOUT-8", win.Cell(8, 0))
                   Assert.Equal("3.00", win.Cell(8, 12))
                   ' The transfer total is 20.00 + 3.00 = 23.00, placed two rows below the last
                   ' transfer line, as the sale total is.
                   Assert.Equal("23.00", win.Cell(10, 12))
               End Sub)
    End Sub

End Class
