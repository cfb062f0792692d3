Imports NorneNor

''' <summary>Sales reports by area, bill, day and salesman, each through its entry point as the host calls it.</summary>
Public Class SalesBillAndSalesmanReportsTests

    ' Two areas with one HQtr each, two customers (one per HQtr) and two manufacturers.
    Private Shared Function NewDb() As TestDb
        Dim db As New TestDb
        ' Areas EAST (1) and WEST (2) each hold one district, PUNE (10) and NASIK (20), and each
        ' district one customer: ALPHA MEDICALS (4) and BETA PHARMA (9). Parties 50 and 60 have no
        ' district; they appear as the products' company. PARACETAMOL is CIPLA's, packed 10 and
        ' 10, group TABLET. CROCIN is ZYDUS's, packed 1 and 15, group SYRUP.
        db.Exec("insert into company(yearfrom, yearto, prefix) values('2024-04-01 00:00:00', '2025-03-31 00:00:00', 'X');" &
                "insert into area(areano, areaname) values(1, 'EAST');" &
                "insert into area(areano, areaname) values(2, 'WEST');" &
                "insert into district(districtno, districtname, areano) values(10, 'PUNE', 1);" &
                "insert into district(districtno, districtname, areano) values(20, 'NASIK', 2);" &
                "insert into party(pcode, pname, city, accounttype, partydistrict) values(4, 'ALPHA MEDICALS', 'PUNE', 1, 10);" &
                "insert into party(pcode, pname, city, accounttype, partydistrict) values(9, 'BETA PHARMA', 'NASIK', 1, 20);" &
                "insert into party(pcode, pname, city, accounttype) values(50, 'CIPLA LTD', 'MUMBAI', 2);" &
                "insert into party(pcode, pname, city, accounttype) values(60, 'ZYDUS LTD', 'AHMEDABAD', 2);" &
                "insert into product(pno1, pname, company, pack1, pack2, groupname) values(1, 'PARACETAMOL', 50, 10, 10, 'TABLET');" &
                "insert into product(pno1, pname, company, pack1, pack2, groupname) values(2, 'CROCIN', 60, 1, 15, 'SYRUP');")
        ' Every test starts from this database and then adds its own bills. Later steps of a test
        ' reuse the same db, so rows inserted mid-test are counted by every later call in that
        ' test.
        Return db
    End Function

    ''' <summary>
    ''' Both area choices are checked here: one area with both bill types, then no area with sales
    ''' only.
    ''' </summary>
    <Fact>
    Public Sub AreaBillWiseSaleReportGroupsTheTickedAreasBills()
        Dim db As TestDb = NewDb()
        ' Sale 1 and transfer 5 belong to ALPHA MEDICALS, whose district 10 lies in EAST. Sale 2
        ' is BETA PHARMA's, in WEST through district 20. Sale 3 is dated June, after the 31 May
        ' end, so its 999 must not reach any total.
        db.Exec("insert into sale(type, invno, invdate, pcode, gross) values('S', '1', '2024-05-03 00:00:00', 4, 100);" &
                "insert into sale(type, invno, invdate, pcode, gross) values('S', '2', '2024-05-06 00:00:00', 9, 70);" &
                "insert into sale(type, invno, invdate, pcode, gross) values('S', '3', '2024-06-10 00:00:00', 4, 999);" &
                "insert into transferout(type, invno, invdate, pcode, gross) values('T', '5', '2024-05-04 00:00:00', 4, 50);")
        ' All dialog answers, report calls and grid reads run inside the body given to Ui.Run. One
        ' ReportWindow and one DispRecord serve both calls, and the second call's rows stand in
        ' place of the first's: T-5 is gone afterwards.
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   ' The bounds 10 and 30 give an 11 by 31 array. The report writes its title into
                   ' DispRecord(1, 0), and a second title into row 2 when it makes two.
                   Dim DispRecord(10, 30) As Object
                   ' The period is answered in the date dialog and also passed as arguments. Each
                   ' report call in these tests is preceded by its own date and selection answers.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(2, 1)
                   ' The count under "1" matches the number of titles written to DispRecord: 1
                   ' here, 2 for the debit register, and 0 when the salesman summary reports
                   ' nothing.
                   Dim result = New ReportEssReport2Net().SaleReportBillArea_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   ' The title is compared whole, including the text after it, so any change to
                   ' that string fails this assert.
                   Assert.Equal("Sale Report, Area Bill Wise |PMS|5", DispRecord(1, 0))
                   Assert.Equal("EAST", win.Cell(1, 0))
                   ' Each bill row shows the type letter and number joined by a hyphen, then the
                   ' date as dd/MM/yy (3 May 2024 gives 03/05/24), the party, its city and the
                   ' gross to two decimals.
                   Assert.Equal("S-1", win.Cell(2, 0))
                   Assert.Equal("03/05/24", win.Cell(2, 1))
                   Assert.Equal("ALPHA MEDICALS", win.Cell(2, 2))
                   Assert.Equal("PUNE", win.Cell(2, 3))
                   Assert.Equal("100.00", win.Cell(2, 4))
                   ' T-5 is listed under EAST beside S-1, so these answers take transfers as well
                   ' as sales.
                   Assert.Equal("T-5", win.Cell(3, 0))
                   Assert.Equal("50.00", win.Cell(3, 4))
                   ' The area total is 100 from S-1 plus 50 from T-5, giving 150.00. WEST's 70 is
                   ' absent because only EAST is taken.
                   Assert.Equal("AREA TOTAL : ", win.Cell(4, 2))
                   Assert.Equal("150.00", win.Cell(4, 4))
                   ' Row 5 is not checked. The grand total at row 6 equals the EAST total because
                   ' no other area is in the report.
                   Assert.Equal("G TOTAL : ", win.Cell(6, 2))
                   Assert.Equal("150.00", win.Cell(6, 4))

                   ' No area ticked takes every area; only Sale ticked leaves out transfers.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   Call New ReportEssReport2Net().SaleReportBillArea_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(-1, win.FindRow(0, "T-5"))
                   ' The row right after S-2 holds 70.00, which is both S-2's gross and WEST's
                   ' area total, since WEST has only that bill. The grand total is then 100 + 70 =
                   ' 170.00, without the June bill.
                   Assert.Equal("70.00", win.Cell(win.FindRow(0, "S-2") + 1, 4))
                   Assert.Equal("170.00", win.Cell(win.FindRow(2, "G TOTAL :"), 4))
               End Sub)
    End Sub

    <Fact>
    Public Sub SalePackReportListsSaleAndPackBillsWithTheirQuantities()
        Dim db As TestDb = NewDb()
        ' S-1's two lines give quantity 10 + 5 = 15 and free 2 + 0 = 2. Pack 7 gives 4 with 1
        ' free. Pack 8 is dated July, outside May, so its 500 must not count.
        db.Exec("insert into sale(type, invno, invdate, pcode, gross) values('S', '1', '2024-05-03 00:00:00', 4, 100);" &
                "insert into saledetail(invno, pno1, quantity, freequantity) values('1', 1, 10, 2);" &
                "insert into saledetail(invno, pno1, quantity, freequantity) values('1', 2, 5, 0);" &
                "insert into pack(invno, invdate, pcode, gross) values('7', '2024-05-05 00:00:00', 9, 40);" &
                "insert into packdetail(invno, pno1, quantity, freequantity) values('7', 1, 4, 1);" &
                "insert into pack(invno, invdate, pcode, gross) values('8', '2024-07-05 00:00:00', 9, 500);")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection()
                   ' AnswerSelection is given no positions here, and both sale and pack bills are
                   ' still listed.
                   Dim result = New ReportEssReport2Net().SalePackReportBillAll_Fast(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("Sale Pack Report, Bill Wise All|PMS|5", DispRecord(1, 0))
                   Assert.Equal("S-1", win.Cell(1, 0))
                   Assert.Equal("03/05/24", win.Cell(1, 1))
                   Assert.Equal("ALPHA MEDICALS", win.Cell(1, 2))
                   Assert.Equal("PUNE", win.Cell(1, 3))
                   ' Quantity 15 and free 2 are summed over S-1's detail lines, while the gross of
                   ' 100.00 in column 6 comes from the bill header.
                   Assert.Equal("15", win.Cell(1, 4))
                   Assert.Equal("2", win.Cell(1, 5))
                   Assert.Equal("100.00", win.Cell(1, 6))
                   ' Pack bills carry the prefix PACK-, where sale bills carry their type letter.
                   Assert.Equal("PACK-7", win.Cell(2, 0))
                   Assert.Equal("BETA PHARMA", win.Cell(2, 2))
                   Assert.Equal("4", win.Cell(2, 4))
                   Assert.Equal("40.00", win.Cell(2, 6))
                   ' The grand total sits at row 4, after row 3, which is not checked. It counts 2
                   ' bills, quantity 15 + 4 = 19, free 2 + 1 = 3 and gross 100 + 40 = 140.00.
                   Assert.Equal("G Total : ", win.Cell(4, 1))
                   Assert.Equal("2", win.Cell(4, 2))
                   Assert.Equal("19", win.Cell(4, 4))
                   Assert.Equal("3", win.Cell(4, 5))
                   Assert.Equal("140.00", win.Cell(4, 6))

                   ' Rejecting the type choice gives no report.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   ' Answer(Of FrmCusparty) acts on the selection dialog. Clicking cmdReject there
                   ' makes the report return Nothing rather than a result.
                   Answer(Of FrmCusparty)(Sub(f) f.cmdReject.PerformClick())
                   Assert.Null(New ReportEssReport2Net().SalePackReportBillAll_Fast(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP"))
               End Sub)
    End Sub

    <Fact>
    Public Sub HqrPartyDetailSaleReportListsProductLinesUnderHqtrAndParty()
        Dim db As TestDb = NewDb()
        ' Sale 1 (ALPHA, HQtr PUNE) has PARACETAMOL 10 at 5 with discount 2, and CROCIN 3 at 10.
        ' Transfer 5 (BETA, HQtr NASIK) has PARACETAMOL 4 at 5. The report groups these lines by
        ' HQtr, then party, then bill.
        db.Exec("insert into sale(type, invno, invdate, pcode) values('S', '1', '2024-05-03 00:00:00', 4);" &
                "insert into saledetail(invno, pno1, quantity, rate, discount) values('1', 1, 10, 5, 2);" &
                "insert into saledetail(invno, pno1, quantity, rate, discount) values('1', 2, 3, 10, 0);" &
                "insert into transferout(type, invno, invdate, pcode) values('T', '5', '2024-05-04 00:00:00', 9);" &
                "insert into transferoutdetail(invno, pno1, quantity, rate, discount) values('5', 1, 4, 5, 0);")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   Dim result = New ReportEssReport2Net().SK_SaleReportCompHqrPartyDetail_MAIN(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("HQR/Party Wise Sale Report|PMS|5", DispRecord(1, 0))
                   ' NASIK's block comes before PUNE's. Row 1 heads the HQtr, row 2 the party and
                   ' row 3 the bill line, which shows the product's company (CIPLA) rather than
                   ' the customer.
                   Assert.Equal("NASIK", win.Cell(1, 0))
                   Assert.Equal("BETA PHARMA", win.Cell(2, 0))
                   Assert.Equal("T-5", win.Cell(3, 1))
                   Assert.Equal("04/05/24", win.Cell(3, 2))
                   Assert.Equal("CIPLA LTD", win.Cell(3, 3))
                   Assert.Equal("PARACETAMOL", win.Cell(3, 4))
                   Assert.Equal("4", win.Cell(3, 5))
                   Assert.Equal("5.00", win.Cell(3, 6))
                   ' The transfer line is 4 × 5 = 20.00, with no discount.
                   Assert.Equal("20.00", win.Cell(3, 7))
                   Assert.Equal("PARTY TOTAL : ", win.Cell(4, 0))
                   Assert.Equal("HQtr TOTAL : ", win.Cell(5, 0))
                   Assert.Equal("20.00", win.Cell(5, 7))
                   Assert.Equal("PUNE", win.Cell(7, 0))
                   Assert.Equal("ALPHA MEDICALS", win.Cell(8, 0))
                   Assert.Equal("S-1", win.Cell(9, 1))
                   ' S-1's PARACETAMOL line is 10 × 5 = 50, less the discount of 2, giving 48.00.
                   Assert.Equal("48.00", win.Cell(9, 7))
                   Assert.Equal("G TOTAL : ", win.Cell(13, 0))
                   ' The grand total is 10 + 4 = 14 and 48 + 20 = 68.00. CROCIN's 3 and 30 are
                   ' missing, so with these answers only CIPLA's lines are taken.
                   Assert.Equal("14", win.Cell(13, 5))
                   Assert.Equal("68.00", win.Cell(13, 7))

                   ' No company ticked takes both; HQtr PUNE and SALE only.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(2, 2, 3, 1)
                   Call New ReportEssReport2Net().SK_SaleReportCompHqrPartyDetail_MAIN(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(-1, win.FindRow(0, "NASIK"))
                   ' CROCIN is found by name in column 4 and shows 3 × 10 = 30.00 in column 7.
                   Assert.Equal("30.00", win.Cell(win.FindRow(4, "CROCIN"), 7))
                   Dim total As Integer = win.FindRow(0, "G TOTAL :")
                   ' Only PUNE's sale counts here: 10 + 3 = 13 and 48 + 30 = 78.00. NASIK's
                   ' transfer is out on both HQtr and type.
                   Assert.Equal("13", win.Cell(total, 5))
                   Assert.Equal("78.00", win.Cell(total, 7))
               End Sub)
    End Sub

    <Fact>
    Public Sub BillsWithoutLrNoListsOnlyBillsWithNoLrNo()
        Dim db As TestDb = NewDb()
        ' Sale 1 has a null LR number and sale 2 an empty one, and both must be listed. Sale 3
        ' carries LR9 and must be dropped. Transfer 5 also has a null LR number, so its absence
        ' shows that these answers leave transfers out.
        db.Exec("insert into sale(type, invno, invdate, pcode, lrno, challanno, nofcases, transport, gross) values('S', '1', '2024-05-03 00:00:00', 4, null, 'C1', '3', 'VRL', 100);" &
                "insert into sale(type, invno, invdate, pcode, lrno, challanno, nofcases, transport, gross) values('S', '2', '2024-05-06 00:00:00', 9, '', 'C2', '2', '', 70.5);" &
                "insert into sale(type, invno, invdate, pcode, lrno, challanno, nofcases, transport, gross) values('S', '3', '2024-05-07 00:00:00', 9, 'LR9', 'C3', '5', '', 30);" &
                "insert into transferout(type, invno, invdate, pcode, lrno, gross) values('T', '5', '2024-05-04 00:00:00', 4, null, 50);")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   Call New ReportEssReport2Net().SK_SaleWithoutLrnoReport_Main_g160318(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' Bill rows start at row 2. Columns 3, 6, 8 and 10 are not checked.
                   Assert.Equal("S-1", win.Cell(2, 0))
                   Assert.Equal("03/05/24", win.Cell(2, 1))
                   Assert.Equal("ALPHA MEDICALS", win.Cell(2, 2))
                   Assert.Equal("PUNE", win.Cell(2, 4))
                   Assert.Equal("C1", win.Cell(2, 5))
                   Assert.Equal("3", win.Cell(2, 7))
                   Assert.Equal("VRL", win.Cell(2, 9))
                   Assert.Equal("100.00", win.Cell(2, 11))
                   Assert.Equal("S-2", win.Cell(3, 0))
                   ' A gross of 70.5 is shown with two decimals as 70.50.
                   Assert.Equal("70.50", win.Cell(3, 11))
                   Assert.Equal(-1, win.FindRow(0, "S-3"))
                   Assert.Equal(-1, win.FindRow(0, "T-5"))
                   ' The grand total adds cases 3 + 2 = 5 in column 7 and gross 100 + 70.50 =
                   ' 170.50 in column 11. S-3's 5 cases and 30 are not included.
                   Assert.Equal("GRAND TOTAL", win.Cell(5, 0))
                   Assert.Equal("5", win.Cell(5, 7))
                   Assert.Equal("170.50", win.Cell(5, 11))

                   ' Rejecting the choice leaves the grid empty.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   Answer(Of FrmCusparty)(Sub(f) f.cmdReject.PerformClick())
                   Call New ReportEssReport2Net().SK_SaleWithoutLrnoReport_Main_g160318(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' After rejection the grid has zero rows, even though the previous call filled
                   ' the same window.
                   Assert.Equal(0, win.MSHFlexGrid1.Rows)
               End Sub)
    End Sub

    <Fact>
    Public Sub MostFastMovingReportRanksProductsByQuantityOrAmount()
        Dim db As TestDb = NewDb()
        ' PARACETAMOL sells 10 on sale 1 and 6 on sale 2, with amounts 50 and 30 and discounts 2
        ' and 1. CROCIN sells 3 for 30 on sale 1 and 4 for 40 on transfer 5.
        db.Exec("insert into sale(type, invno, invdate, pcode) values('S', '1', '2024-05-03 00:00:00', 4);" &
                "insert into saledetail(invno, pno1, quantity, amount, discount) values('1', 1, 10, 50, 2);" &
                "insert into saledetail(invno, pno1, quantity, amount, discount) values('1', 2, 3, 30, 0);" &
                "insert into sale(type, invno, invdate, pcode) values('S', '2', '2024-05-06 00:00:00', 9);" &
                "insert into saledetail(invno, pno1, quantity, amount, discount) values('2', 1, 6, 30, 1);" &
                "insert into transferout(type, invno, invdate, pcode) values('T', '5', '2024-05-04 00:00:00', 9);" &
                "insert into transferoutdetail(invno, pno1, quantity, amount, discount) values('5', 2, 4, 40, 0);")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   ' SALE only; MAX SALE QTY, PRODUCT WISE, every customer and manufacturer.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   ' The two queued answers cover, in order, the choices that the comment above
                   ' lists.
                   AnswerSelection(1, 2, 2, 1)
                   Dim result = New ReportEssReport2Net().NK_MOST_FASTMOVINGREPORT_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("MOST FAST MOVING REPORT|PMS|5", DispRecord(1, 0))
                   Assert.Equal("PARACETAMOL", win.Cell(1, 0))
                   ' The pack column joins the product's two pack fields with an x: 10 and 10 give
                   ' 10x10.
                   Assert.Equal("10x10", win.Cell(1, 1))
                   ' Column 2 is a two-digit line count, 02. Column 3 is quantity, 10 + 6 = 16.
                   ' Column 4 is amount, 50 + 30 = 80.00. Column 5 is discount, 2 + 1 = 3.00.
                   ' Column 6 is net, 80 − 3 = 77.00.
                   Assert.Equal("02", win.Cell(1, 2))
                   Assert.Equal("16", win.Cell(1, 3))
                   Assert.Equal("80.00", win.Cell(1, 4))
                   Assert.Equal("3.00", win.Cell(1, 5))
                   Assert.Equal("77.00", win.Cell(1, 6))
                   Assert.Equal("CIPLA LTD", win.Cell(1, 7))
                   Assert.Equal("TABLET", win.Cell(1, 8))
                   ' CROCIN comes second, with quantity 3 shown as 03, below PARACETAMOL's 16.
                   ' With sales only, its transfer line is left out, so its net is 30.00.
                   Assert.Equal("CROCIN", win.Cell(2, 0))
                   Assert.Equal("03", win.Cell(2, 3))
                   Assert.Equal("30.00", win.Cell(2, 6))
                   ' TOTAL : 2 counts products. Amounts are 80 + 30 = 110.00 and nets 77 + 30 =
                   ' 107.00.
                   Assert.Equal("TOTAL : 2", win.Cell(4, 0))
                   Assert.Equal("110.00", win.Cell(4, 4))
                   Assert.Equal("107.00", win.Cell(4, 6))

                   ' The 160318 form: both types, MOST SALE AMT, COMPANY WISE, customer BETA only.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection()
                   ' With BETA only and both types, PARACETAMOL comes from sale 2 (6 for 30,
                   ' discount 1) and CROCIN from transfer 5 (4 for 40). Rows are grouped under the
                   ' company headings CIPLA, then ZYDUS.
                   AnswerSelection(1, 3, 2, 2, 3, 2)
                   Call New ReportEssReport2Net().NK_MOST_FASTMOVINGREPORT_Main_g160318(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal("CIPLA LTD", win.Cell(1, 0))
                   Assert.Equal("PARACETAMOL", win.Cell(2, 0))
                   Assert.Equal("06", win.Cell(2, 3))
                   ' BETA's PARACETAMOL: 6 sold, and 30 − 1 = 29.00 net.
                   Assert.Equal("29.00", win.Cell(2, 6))
                   Assert.Equal("ZYDUS LTD", win.Cell(3, 0))
                   Assert.Equal("CROCIN", win.Cell(4, 0))
                   Assert.Equal("40.00", win.Cell(4, 4))
                   ' G TOTAL: 2 counts products. Amounts are 30 + 40 = 70.00 and nets 29 + 40 =
                   ' 69.00.
                   Assert.Equal("G TOTAL: 2", win.Cell(5, 0))
                   Assert.Equal("70.00", win.Cell(5, 4))
                   Assert.Equal("69.00", win.Cell(5, 6))

                   ' Both types, MAX SALE QTY, PRODUCT WISE: transfers that match the sales line for line count too.
                   db.Exec("insert into transferoutdetail(invno, pno1, quantity, amount, discount) values('5', 1, 10, 50, 2);" &
                           "insert into transferoutdetail(invno, pno1, quantity, amount, discount) values('5', 1, 6, 30, 1);")
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection()
                   AnswerSelection(1, 2, 2, 1)
                   Call New ReportEssReport2Net().NK_MOST_FASTMOVINGREPORT_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal("PARACETAMOL", win.Cell(1, 0))
                   ' With the copies there are 4 lines, quantity 16 + 16 = 32 and amount 80 + 80 =
                   ' 160.00. Lines whose figures are identical are not merged.
                   Assert.Equal("04", win.Cell(1, 2))
                   Assert.Equal("32", win.Cell(1, 3))
                   Assert.Equal("160.00", win.Cell(1, 4))
                   ' The delete removes both PARACETAMOL copies from transfer 5 and keeps its
                   ' CROCIN line, which the next check still counts.
                   db.Exec("delete from transferoutdetail where invno = '5' and pno1 = 1")
                   ' A transfer line with the very figures of BETA's sale line counts as well (UNION ALL).
                   db.Exec("insert into transferout(type, invno, invdate, pcode) values('T', '6', '2024-05-07 00:00:00', 9);" &
                           "insert into transferoutdetail(invno, pno1, quantity, amount, discount) values('6', 1, 6, 30, 1);")
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection()
                   AnswerSelection(1, 3, 2, 2, 3, 2)
                   Call New ReportEssReport2Net().NK_MOST_FASTMOVINGREPORT_Main_g160318(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' BETA's PARACETAMOL is now 6 + 6 = 12 and 30 + 30 = 60.00. The grand amount is
                   ' 60 + CROCIN's 40 = 100.00.
                   Assert.Equal("12", win.Cell(2, 3))
                   Assert.Equal("60.00", win.Cell(2, 4))
                   Assert.Equal("100.00", win.Cell(5, 4))
                   ' A product sold with no discount (Null) still shows its net amount.
                   db.Exec("insert into product(pno1, pname, company, pack1, pack2, groupname) values(3, 'DOLO', 50, 1, 10, 'TABLET');" &
                           "insert into saledetail(invno, pno1, quantity, amount) values('1', 3, 40, 20);")
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   AnswerSelection(1, 2, 2, 1)
                   Call New ReportEssReport2Net().NK_MOST_FASTMOVINGREPORT_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Dim r As Integer = win.FindRow(0, "DOLO")
                   ' DOLO's discount cell is blank, and its net equals its amount, 20.00. The null
                   ' discount subtracts nothing and does not turn the net blank; its 40 also shows
                   ' as 40, not 040.
                   Assert.Equal({"DOLO", "1x10", "01", "40", "20.00", "", "20.00"}, win.RowCells(r, 7))
                   ' A sale before the period is not counted.
                   db.Exec("insert into sale(type, invno, invdate, pcode) values('S', '0', '2024-04-20 00:00:00', 4);" &
                           "insert into saledetail(invno, pno1, quantity, amount, discount) values('0', 3, 5, 10, 0);")
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   AnswerSelection(1, 2, 2, 1)
                   Call New ReportEssReport2Net().NK_MOST_FASTMOVINGREPORT_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' The April bill's DOLO 5 for 10 is not added: DOLO still shows one line, 40
                   ' and 20.00.
                   Assert.Equal({"DOLO", "1x10", "01", "40", "20.00"}, win.RowCells(win.FindRow(0, "DOLO"), 5))
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection()
                   AnswerSelection(1, 2, 2, 1)
                   Call New ReportEssReport2Net().NK_MOST_FASTMOVINGREPORT_Main_g160318(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' The 160318 form, with both types and no customer filter, also leaves out the
                   ' April bill.
                   Assert.Equal({"DOLO", "1x10", "01", "40", "20.00"}, win.RowCells(win.FindRow(0, "DOLO"), 5))
               End Sub)
    End Sub

    <Fact>
    Public Sub DailySaleReportShowsEachDaysBillsByProductGroupWithTotals()
        Dim db As TestDb = NewDb()
        ' The parameter row gives the bill prefixes: S for sales and TO for transfers out. Sales 1
        ' and 2 fall on 3 May and sale 3 on 4 May. Invoice types 1 and 2 show as CASH and CREDIT.
        db.Exec("insert into parameter(SaleReportWord, ToutReportWord) values('S', 'TO');" &
                "insert into sale(type, invno, invdate, pcode, invoicetype, cashdiscount, otheradj, roundedoff, gross, remarks) values('S', '1', '2024-05-03 00:00:00', 4, 1, 2, 0, 0.5, 100, 'OK');" &
                "insert into saledetail(invno, pno1, quantity, rate, discount) values('1', 1, 10, 5, 2);" &
                "insert into saledetail(invno, pno1, quantity, rate, discount) values('1', 2, 3, 10, 0);" &
                "insert into sale(type, invno, invdate, pcode, invoicetype, cashdiscount, otheradj, roundedoff, gross) values('S', '2', '2024-05-03 00:00:00', 9, 2, 0, 1, 0, 20);" &
                "insert into saledetail(invno, pno1, quantity, rate, discount) values('2', 1, 4, 5, 0);" &
                "insert into sale(type, invno, invdate, pcode, invoicetype, cashdiscount, otheradj, roundedoff, gross) values('S', '3', '2024-05-04 00:00:00', 4, 1, 0, 0, 0, 15);" &
                "insert into saledetail(invno, pno1, quantity, rate, discount) values('3', 2, 1, 15, 0);" &
                "insert into transferout(type, invno, invdate, pcode, gross) values('T', '5', '2024-05-04 00:00:00', 9, 50);")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   ' The period 3 to 4 May takes in both end days, since bills from each day are
                   ' listed.
                   AnswerDates(#5/3/2024#, #5/4/2024#)
                   AnswerSelection(1, 1)
                   Dim result = New ReportEssReport2Net().SK_DailySaleTransferReport_main(win, db.ConnectionString, False, #5/3/2024#, #5/4/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("Daily Sale/Transferout Report|PMS|5", DispRecord(1, 0))
                   ' Columns: 4/5 SYRUP qty/amt, 6/7 TABLET, 8/9 TOTAL, 10 cash disc, 11 other adj, 12 rounded, 13 gross.
                   Assert.Equal("SYRUP(Q)", win.Cell(0, 4))
                   ' Each product group gets a quantity and amount pair: SYRUP in columns 4 and 5,
                   ' TABLET in 6 and 7.
                   Assert.Equal("TABLET(Q)", win.Cell(0, 6))
                   Assert.Equal("DATE : 03/05/24", win.Cell(2, 0))
                   Assert.Equal("S-1", win.Cell(3, 0))
                   Assert.Equal("ALPHA MEDICALS", win.Cell(3, 1))
                   Assert.Equal("CASH", win.Cell(3, 3))
                   Assert.Equal("3", win.Cell(3, 4))
                   ' For S-1, SYRUP is CROCIN 3 × 10 = 30.00 and TABLET is PARACETAMOL 10 × 5 less
                   ' 2 = 48.00. The TOTAL pair is 3 + 10 = 13 and 30 + 48 = 78.00.
                   Assert.Equal("30.00", win.Cell(3, 5))
                   Assert.Equal("10", win.Cell(3, 6))
                   Assert.Equal("48.00", win.Cell(3, 7))
                   Assert.Equal("13", win.Cell(3, 8))
                   Assert.Equal("78.00", win.Cell(3, 9))
                   ' Cash discount 2.00, rounding 0.50 and gross 100.00 come straight from the
                   ' bill header. The zero other adjustment in column 11 is not checked.
                   Assert.Equal("2.00", win.Cell(3, 10))
                   Assert.Equal("0.50", win.Cell(3, 12))
                   Assert.Equal("100.00", win.Cell(3, 13))
                   Assert.Equal("OK", win.Cell(3, 14))
                   Assert.Equal("S-2", win.Cell(4, 0))
                   Assert.Equal("CREDIT", win.Cell(4, 3))
                   Assert.Equal("20.00", win.Cell(4, 9))
                   ' The day total counts 2 bills. Quantities are 13 + 4 = 17, amounts 78 + 20 =
                   ' 98.00 and gross 100 + 20 = 120.00.
                   Assert.Equal("TOTAL : 2", win.Cell(5, 0))
                   Assert.Equal("17", win.Cell(5, 8))
                   Assert.Equal("98.00", win.Cell(5, 9))
                   Assert.Equal("120.00", win.Cell(5, 13))
                   Assert.Equal("DATE : 04/05/24", win.Cell(7, 0))
                   Assert.Equal("S-3", win.Cell(8, 0))
                   Assert.Equal("15.00", win.Cell(8, 5))
                   ' Over both days: SYRUP 3 + 1 = 4 and 30 + 15 = 45.00, TABLET 10 + 4 = 14, all
                   ' groups 18 and 113.00. S-2 supplies the other adjustment of 1.00, and the
                   ' gross is 135.00 without transfer 5's 50.
                   Assert.Equal("G TOTAL : ", win.Cell(10, 0))
                   Assert.Equal("4", win.Cell(10, 4))
                   Assert.Equal("45.00", win.Cell(10, 5))
                   Assert.Equal("14", win.Cell(10, 6))
                   Assert.Equal("18", win.Cell(10, 8))
                   Assert.Equal("113.00", win.Cell(10, 9))
                   Assert.Equal("1.00", win.Cell(10, 11))
                   Assert.Equal("135.00", win.Cell(10, 13))

                   ' The fast form reads the group sums in one query each.
                   AnswerDates(#5/3/2024#, #5/4/2024#)
                   AnswerSelection(1, 1)
                   ' The fast form must give the same figures in the same cells as the main one.
                   Call New ReportEssReport2Net().SK_DailySaleTransferReport_Fast_main(win, db.ConnectionString, False, #5/3/2024#, #5/4/2024#, 0, DispRecord, "OP")
                   Assert.Equal("78.00", win.Cell(3, 9))
                   Assert.Equal("113.00", win.Cell(10, 9))
                   Assert.Equal("135.00", win.Cell(10, 13))

                   ' The alternative body, which no entry calls, called directly: only the period's groups get columns.
                   Call New ReportEssReport2Net().SK_DailySaleTransferReport_g(win, db.ConnectionString, "05/03/2024", "05/04/2024", #5/3/2024#, #5/4/2024#, 1, "OP")
                   Assert.Equal("SYRUP(Q)", win.Cell(0, 4))
                   Assert.Equal("TABLET(Q)", win.Cell(0, 6))
                   ' The second bill of a day totals its own lines.
                   Assert.Equal({"4", "20.00"}, {win.Cell(win.FindRow(0, "S-2"), 8), win.Cell(win.FindRow(0, "S-2"), 9)})
                   ' Both sources: a transfer-out sharing sale 1's number and type keeps its own lines.
                   db.Exec("insert into transferout(type, invno, invdate, pcode, invoicetype) values('S', '1', '2024-05-04 00:00:00', 9, 2);" &
                           "insert into transferoutdetail(invno, pno1, quantity, rate, discount) values('1', 1, 7, 5, 0);")
                   ' The new transfer reuses sale 1's type and number. Yet S-1 keeps 10 and 48.00,
                   ' and TO-1 shows only its own 7 × 5 = 35.00. Lines of the two sources are
                   ' therefore not joined by bill number, and the TO prefix comes from the
                   ' parameter row, not the type column.
                   Call New ReportEssReport2Net().SK_DailySaleTransferReport_g(win, db.ConnectionString, "05/03/2024", "05/04/2024", #5/3/2024#, #5/4/2024#, 3, "OP")
                   Assert.Equal("S-1", win.Cell(3, 0))
                   Assert.Equal("10", win.Cell(3, 6))
                   Assert.Equal("48.00", win.Cell(3, 7))
                   Assert.Equal("7", win.Cell(win.FindRow(0, "TO-1"), 6))
                   Assert.Equal("35.00", win.Cell(win.FindRow(0, "TO-1"), 7))

                   ' Rejecting the type choice gives no report.
                   AnswerDates(#5/3/2024#, #5/4/2024#)
                   Answer(Of FrmCusparty)(Sub(f) f.cmdReject.PerformClick())
                   ' Rejecting the type dialog makes the main form return Nothing.
                   Assert.Null(New ReportEssReport2Net().SK_DailySaleTransferReport_main(win, db.ConnectionString, False, #5/3/2024#, #5/4/2024#, 0, DispRecord, "OP"))
               End Sub)
    End Sub

    <Fact>
    Public Sub DebitRegisterTotalsWhatTheTickedSalesmanSoldByCompanyAndProduct()
        Dim db As TestDb = NewDb()
        ' PARACETAMOL weighs 0.5 and CROCIN 0.2. RAMESH (30) and SURESH (31) are parties of
        ' account type 30. Sale 1's CROCIN line names SURESH although its bill names RAMESH; the
        ' report treats that line as SURESH's.
        db.Exec("update product set weight = 0.5 where pno1 = 1;" &
                "update product set weight = 0.2 where pno1 = 2;" &
                "insert into [group](groupname, gno) values('SYRUP', 2);" &
                "insert into [group](groupname, gno) values('TABLET', 1);" &
                "insert into party(pcode, pname, accounttype) values(30, 'RAMESH', 30);" &
                "insert into party(pcode, pname, accounttype) values(31, 'SURESH', 30);" &
                "insert into sale(type, invno, invdate, pcode, salespersonno) values('S', '1', '2024-05-03 00:00:00', 4, 30);" &
                "insert into saledetail(invno, pno1, quantity, freequantity, amount, salespersonno) values('1', 1, 10, 2, 50, null);" &
                "insert into saledetail(invno, pno1, quantity, freequantity, amount, salespersonno) values('1', 2, 3, 0, 30, 31);" &
                "insert into sale(type, invno, invdate, pcode, salespersonno) values('S', '2', '2024-05-06 00:00:00', 9, 31);" &
                "insert into saledetail(invno, pno1, quantity, freequantity, amount, salespersonno) values('2', 1, 6, 0, 30, 0);" &
                "insert into transferout(type, invno, invdate, pcode, salespersonno) values('T', '5', '2024-05-04 00:00:00', 9, 30);" &
                "insert into transferoutdetail(invno, pno1, quantity, freequantity, amount) values('5', 2, 4, 1, 40);")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   ' Salesman RAMESH, sale and transfer out: his lines are those with no salesman of their own.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(2, 1)
                   ' RAMESH's lines are sale 1's PARACETAMOL (10 + 2 free, 50) and transfer 5's
                   ' CROCIN (4 + 1 free, 40).
                   Dim result = New ReportEssReport2Net().MR_SPProdcutwise_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' This report writes two titles, to rows 1 and 2 of DispRecord, and the count
                   ' under "1" is 2 accordingly.
                   Assert.Equal(2, result("1"))
                   Assert.Equal("Company/Product Wise Debit Register|PMS|6", DispRecord(1, 0))
                   Assert.Equal("Company/Product Wise Debit Register|PMS|5", DispRecord(2, 0))
                   Assert.Equal("CIPLA LTD", win.Cell(1, 0))
                   Assert.Equal("PARACETAMOL", win.Cell(2, 0))
                   Assert.Equal("10", win.Cell(2, 1))
                   Assert.Equal("2", win.Cell(2, 2))
                   Assert.Equal("10", win.Cell(2, 4))
                   ' Column 6 is weight times quantity without free: 0.5 × 10 = 5.00. Column 9
                   ' holds PARACETAMOL's amount of 50.00.
                   Assert.Equal("5.00", win.Cell(2, 6))
                   Assert.Equal("50.00", win.Cell(2, 9))
                   Assert.Equal("TOTAL : ", win.Cell(3, 0))
                   Assert.Equal("ZYDUS LTD", win.Cell(4, 0))
                   Assert.Equal("CROCIN", win.Cell(5, 0))
                   Assert.Equal("4", win.Cell(5, 1))
                   ' CROCIN's weight is 0.2 × 4 = 0.80. Its 40.00 is checked in column 7, whereas
                   ' PARACETAMOL's amount was checked in column 9.
                   Assert.Equal("0.80", win.Cell(5, 6))
                   Assert.Equal("40.00", win.Cell(5, 7))
                   ' GRAND TOTAL : 2 counts products. Column 4 is 10 + 4 = 14, weight is 5.00 +
                   ' 0.80 = 5.80, and column 9 is 50 + 40 = 90.00.
                   Assert.Equal("GRAND TOTAL : 2", win.Cell(8, 0))
                   Assert.Equal("14", win.Cell(8, 4))
                   Assert.Equal("5.80", win.Cell(8, 6))
                   Assert.Equal("90.00", win.Cell(8, 9))

                   ' No salesman ticked takes them all.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection()
                   Call New ReportEssReport2Net().MR_SPProdcutwise_Fast_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' With every salesman: PARACETAMOL 10 + 6 = 16, CROCIN 3 + 4 = 7, and amounts
                   ' 50 + 30 + 30 + 40 = 150.00.
                   Assert.Equal("16", win.Cell(win.FindRow(0, "PARACETAMOL"), 1))
                   Assert.Equal("7", win.Cell(win.FindRow(0, "CROCIN"), 1))
                   Assert.Equal("150.00", win.Cell(win.FindRow(0, "GRAND TOTAL : 2"), 9))

                   ' Group Wise with group TABLET ticked: the rows are headed by group.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(3, 4, 4, 2)
                   Call New ReportEssReport2Net().MR_SPProdcutwise_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' Only TABLET's PARACETAMOL remains, taken from both salesmen: 50 + 30 = 80.00
                   ' under GRAND TOTAL : 1.
                   Assert.Equal("TABLET", win.Cell(1, 0))
                   Assert.Equal(-1, win.FindRow(0, "CROCIN"))
                   Assert.Equal("80.00", win.Cell(win.FindRow(0, "GRAND TOTAL : 1"), 9))

                   ' Group Wise with no group ticked takes every group.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(3, 4)
                   Call New ReportEssReport2Net().MR_SPProdcutwise_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.NotEqual(-1, win.FindRow(0, "SYRUP"))
                   Assert.NotEqual(-1, win.FindRow(0, "TABLET"))
               End Sub)
    End Sub

    <Fact>
    Public Sub SalesmanSummaryRunsForTheTickedSalesmansLoadBills()
        Dim db As TestDb = NewDb()
        ' Load 4 is RAMESH's and lists sale bills 1 and 3. Load 7 is SURESH's and lists bill 2.
        ' Each sale header's gross and total equal its line amount: 100, 45.5 and 70.
        db.Exec("insert into parameter(SaleReportWord, ToutReportWord) values('S', 'TO');" &
                "insert into party(pcode, pname, accounttype) values(30, 'RAMESH', 30);" &
                "insert into party(pcode, pname, accounttype) values(31, 'SURESH', 30);" &
                "insert into companyorder(sno, date, fromdate, todate, salespersonno) values('4', '2024-05-03 00:00:00', '2024-05-01 00:00:00', '2024-05-10 00:00:00', 30);" &
                "insert into companyorder(sno, date, fromdate, todate, salespersonno) values('7', '2024-05-05 00:00:00', '2024-05-01 00:00:00', '2024-05-10 00:00:00', 31);" &
                "insert into CompanyOrderbilldetails(invno, sno, type) values('1', '4', 'SALE');" &
                "insert into CompanyOrderbilldetails(invno, sno, type) values('2', '7', 'SALE');" &
                "insert into sale(type, invno, invdate, pcode, salespersonno, gross, total) values('S', '1', '2024-05-03 00:00:00', 4, 30, 100, 100);" &
                "insert into saledetail(invno, pno1, quantity, amount) values('1', 1, 10, 100);" &
                "insert into CompanyOrderbilldetails(invno, sno, type) values('3', '4', 'SALE');" &
                "insert into sale(type, invno, invdate, pcode, salespersonno, gross, total) values('S', '3', '2024-05-04 00:00:00', 9, 30, 45.5, 45.5);" &
                "insert into saledetail(invno, pno1, quantity, amount) values('3', 1, 5, 45.5);" &
                "insert into sale(type, invno, invdate, pcode, salespersonno, gross, total) values('S', '2', '2024-05-06 00:00:00', 9, 31, 70, 70);" &
                "insert into saledetail(invno, pno1, quantity, amount) values('2', 1, 7, 70);")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   ' RAMESH, load wise; his one load bill (4) is then taken with nothing ticked.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(2, 1, 3, 1)
                   AnswerSelection()
                   Dim result = New ReportEssReport2Net().Sk_SalesmanSaleReport_250310_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal(" SalesMan Summary|PMS|3", DispRecord(1, 0))
                   Assert.Equal("4", DispRecord(1, 8)) ' the load bills taken: only RAMESH's
                   ' The label gives both dates as dd/MM/yy and the salesman's name in brackets.
                   Assert.Equal("SalesMan Summary From : 01/05/24 To 31/05/24 [ RAMESH ]", win.Label3.Text)
                   Assert.Equal("INVOICE NO", win.Cell(0, 0))
                   Assert.Equal("WEIGHT", win.Cell(0, 10))
                   ' The load bill's two sale bills (found by iif((count)<>null, ...) > 0: Jet's Is Not Null).
                   Assert.Equal({"S-1", "03/05/24", "ALPHA MEDICALS", "", "PUNE", "100.00", "0.00", "0.00", "100.00", "1", "0.00"}, win.RowCells(5))
                   ' Only the first six cells of row 6 are compared: S-3 for BETA in NASIK, at
                   ' 45.50.
                   Assert.Equal({"S-3", "04/05/24", "BETA PHARMA", "", "NASIK", "45.50"}, win.RowCells(6, 6))
                   ' NO OF BILLS counts load 4's two bills. SURESH's bill 2 from load 7 is never
                   ' listed.
                   Assert.Equal({"NO OF BILLS", "", "", "", "", "2"}, win.RowCells(9, 6))

                   ' Without LOAD WISE SELECTION nothing is reported and the stack stays as it was.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(2, 1)
                   result = New ReportEssReport2Net().Sk_SalesmanSaleReport_250310_Main_Fast(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' Here the result is not Nothing: its count under "1" is 0 and the grid has no
                   ' rows.
                   Assert.Equal(0, result("1"))
                   Assert.Equal(0, win.MSHFlexGrid1.Rows)

                   ' Rejecting the first choice gives Nothing.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   Answer(Of FrmCusparty)(Sub(f) f.cmdReject.PerformClick())
                   ' Rejecting the first dialog makes _Fast_Main return Nothing, unlike the result
                   ' with count 0 returned above.
                   Assert.Null(New ReportEssReport2Net().Sk_SalesmanSaleReport_250310_Fast_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP"))

                   ' A load line and a sale line with no free quantity (Null): CROCIN given 6, sold 4, 2 undelivered.
                   db.Exec("insert into companyorderdetail(sno, pno1, quantity, free) values('4', 2, 6, null);" &
                           "insert into saledetail(invno, pno1, quantity, freequantity, repqty, amount) values('1', 2, 4, null, 0, 40);")
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(2, 1, 3, 1)
                   AnswerSelection()
                   Call New ReportEssReport2Net().Sk_SalesmanSaleReport_250310_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' For CROCIN, load 4 gave 6 and sale 1's line sold 4, so 6 − 4 = 2 is not
                   ' delivered. The null free quantities on both lines leave these figures intact.
                   Assert.Equal({"CROCIN", "6", "4", "", "", "2"}, win.RowCells(win.FindRow(0, "PRODUCT NOT DELIVERED") + 1, 6))
                   ' PARACETAMOL's bill lines have no replacement quantity (Null): sold 10 + 5, not CROCIN's 4.
                   Assert.Equal({"PARACETAMOL", "0", "15", "", "", "-15"}, win.RowCells(win.FindRow(0, "PRODUCT NOT DELIVERED") + 2, 6))
               End Sub)
    End Sub

    <Fact>
    Public Sub RoadChallanListsTheSalesmansProductsWithAmountSaleAndBalance()
        Dim db As TestDb = NewDb()
        ' Every product gets 10 to a case. Purchase rates come from stock: 4 for PARACETAMOL and 7
        ' for CROCIN. RAMESH sells on sale 1 and SURESH on sale 2.
        db.Exec("update product set noofcase = 10;" &
                "insert into party(pcode, pname, accounttype, status) values(30, 'RAMESH', 30, 'Continue');" &
                "insert into party(pcode, pname, accounttype, status) values(31, 'SURESH', 30, 'Continue');" &
                "insert into stock(pno1, purchaserate, entdate) values(1, 4, '2024-04-01 00:00:00');" &
                "insert into stock(pno1, purchaserate, entdate) values(2, 7, '2024-04-01 00:00:00');" &
                "insert into sale(type, invno, invdate, pcode, salespersonno) values('S', '1', '2024-05-03 00:00:00', 4, 30);" &
                "insert into saledetail(invno, pno1, quantity, freequantity, repqty, rate, mrp) values('1', 1, 10, 2, 0, 5, 8);" &
                "insert into saledetail(invno, pno1, quantity, freequantity, repqty, rate, mrp) values('1', 2, 3, 0, 0, 10, 12);" &
                "insert into sale(type, invno, invdate, pcode, salespersonno) values('S', '2', '2024-05-06 00:00:00', 9, 31);" &
                "insert into saledetail(invno, pno1, quantity, freequantity, repqty, rate, mrp) values('2', 1, 6, 0, 0, 5, 8);")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   ' RAMESH; no load bill, so the invoice type is asked: Sale, at purchase rate.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   AnswerSelection(1, 1)
                   Dim result = New ReportEssReport2Net().ProductLedgerBySalesMan_Time_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("Road Challan|PMS|5", DispRecord(1, 0))
                   ' Per product: AMT = (qty+free)*rate, SALE = qty+free, BALANCE and RETURN = 0 issued - sale,
                   ' BALANCE AMT = balance * purchase rate.
                   Assert.Equal("CROCIN", win.Cell(1, 0))
                   ' For CROCIN, 3 sold at 10 gives 30.00. With nothing issued, balance and return
                   ' are 0 − 3 = −3 and the sale is 3. Column 6 shows its MRP, 12.00.
                   Assert.Equal("30.00", win.Cell(1, 1))
                   Assert.Equal("-3", win.Cell(1, 3))
                   Assert.Equal("3", win.Cell(1, 4))
                   Assert.Equal("-3", win.Cell(1, 5))
                   Assert.Equal("12.00", win.Cell(1, 6))
                   ' The balance amount is −3 × 7 = −21.00, and column 8 shows the purchase rate
                   ' of 7.00.
                   Assert.Equal("-21.00", win.Cell(1, 7))
                   Assert.Equal("7.00", win.Cell(1, 8))
                   Assert.Equal("PARACETAMOL", win.Cell(2, 0))
                   ' For PARACETAMOL, (10 + 2) × 5 = 60.00, the sale is 12 and the balance amount
                   ' is −12 × 4 = −48.00. SURESH's sale 2 is not included.
                   Assert.Equal("60.00", win.Cell(2, 1))
                   Assert.Equal("12", win.Cell(2, 4))
                   Assert.Equal("-48.00", win.Cell(2, 7))
                   Assert.Equal("TOTAL : ", win.Cell(4, 0))
                   ' The totals are 30 + 60 = 90.00 and −21 − 48 = −69.00.
                   Assert.Equal("90.00", win.Cell(4, 1))
                   Assert.Equal("-69.00", win.Cell(4, 7))

                   ' The fast form, with no salesman ticked: the message box's Cancel gives no report.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection()
                   ' Answer(Of Form) clicks any button whose text contains Cancel, after which the
                   ' fast form returns Nothing.
                   Answer(Of Form)(Sub(f)
                                       For Each b As Button In f.Controls.OfType(Of Button)()
                                           If b.Text.Contains("Cancel") Then b.PerformClick()
                                       Next
                                   End Sub)
                   Assert.Null(New ReportEssReport2Net().ProductLedgerBySalesMan_Time_Main_Fast(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP"))

                   ' The original form takes every salesman when none is ticked; its product query covers
                   ' them all (PARACETAMOL 12 + 6 at 5), and the grid is refilled for each in turn.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection()
                   AnswerSelection(1, 1)
                   result = New ReportEssReport2Net().ProductLedgerBySalesMan_Time_Main_Original(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   ' DispRecord(1, 7) lists the salesman codes taken, 30 and 31, joined by a
                   ' comma.
                   Assert.Equal("30,31", DispRecord(1, 7))
                   ' PARACETAMOL over both salesmen is (12 + 6) × 5 = 90.00, with a sale of 18.
                   ' The total, 90 + 30 = 120.00, adds CROCIN's 30.
                   Assert.Equal("90.00", win.Cell(win.FindRow(0, "PARACETAMOL"), 1))
                   Assert.Equal("18", win.Cell(win.FindRow(0, "PARACETAMOL"), 4))
                   Assert.Equal("120.00", win.Cell(win.FindRow(0, "TOTAL :"), 1))

                   ' A salesman with only a transfer, Sale and Transferout both ticked: his transfer is reported.
                   db.Exec("insert into party(pcode, pname, accounttype, status) values(32, 'MAHESH', 30, 'Continue');" &
                           "insert into transferout(type, invno, invdate, pcode, salespersonno) values('T', '7', '2024-05-08 00:00:00', 9, 32);" &
                           "insert into transferoutdetail(invno, pno1, quantity, freequantity, repqty, rate, mrp) values('7', 2, 4, 0, 0, 10, 12);")
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   AnswerSelection(1, 1, 1, 2)
                   Call New ReportEssReport2Net().ProductLedgerBySalesMan_Time_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal("CROCIN", win.Cell(1, 0))
                   ' Only transfer 7 gives CROCIN 4 × 10 = 40.00 in row 1, so this run reports
                   ' MAHESH's transfer and no sale.
                   Assert.Equal("40.00", win.Cell(1, 1))
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   AnswerSelection(1, 1, 1, 2)
                   Call New ReportEssReport2Net().ProductLedgerBySalesMan_Time_Main_Original(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal("CROCIN", win.Cell(1, 0))
                   ' For the same answers, the original form must produce the same first row.
                   Assert.Equal("40.00", win.Cell(1, 1))
                   ' Market lift in cases: a return line is counted in its own product's pack (CROCIN 5 to a case).
                   db.Exec("update product set noofcase = 5 where pno1 = 2;" &
                           "insert into salesreturndetail(creditno, pno1, quantity, quantityfree, mrp, rate1, amount) values('1', 2, 10, 0, 12, 10, 100);")
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 2, 3, 1, 4, 1)
                   AnswerSelection(1, 1)
                   Call New ReportEssReport2Net().ProductLedgerBySalesMan_Time_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' CROCIN's return of 10 at 5 to a case gives the 2 before the hyphen, with
                   ' nothing left over after it.
                   Assert.Equal("2-0", win.Cell(win.FindRow(0, "ALPHA MEDICALS") + 1, 7))
                   ' A sale line with no free or replacement quantity (Null) and a return line with no free quantity keep their quantities: CROCIN 3 + 2 at 10, return 4.
                   db.Exec("insert into saledetail(invno, pno1, quantity, freequantity, repqty, rate, mrp) values('1', 2, 2, null, null, 10, 12);" &
                           "insert into salesreturndetail(creditno, pno1, quantity, quantityfree, mrp, rate1, amount) values('1', 1, 4, null, 8, 5, 20);")
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 2, 3, 1)
                   AnswerSelection(1, 1)
                   Call New ReportEssReport2Net().ProductLedgerBySalesMan_Time_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' CROCIN on sale 1 is now 3 + 2 = 5 at 10, giving 50.00. The new line's null
                   ' free and replacement quantities add nothing and do not drop its 2.
                   Assert.Equal({"CROCIN", "50.00", "5"}, {win.Cell(1, 0), win.Cell(1, 1), win.Cell(1, 4)})
                   ' Two rows below ALPHA MEDICALS, the return of 4 appears despite its null free
                   ' quantity.
                   Assert.Equal("4", win.Cell(win.FindRow(0, "ALPHA MEDICALS") + 2, 7))
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 2)
                   AnswerSelection(1, 1)
                   Call New ReportEssReport2Net().ProductLedgerBySalesMan_Time_Main_Original(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' The original form gives CROCIN the same 50.00 and 5 for the same null
                   ' quantities.
                   Assert.Equal({"CROCIN", "50.00", "5"}, {win.Cell(1, 0), win.Cell(1, 1), win.Cell(1, 4)})
                   ' Ready stock (Check1) sums each product alone; a bill before the period whose line has no replacement quantity (Null) makes CROCIN's opening -1.
                   db.Exec("insert into sale(type, invno, invdate, pcode, salespersonno) values('S', '0', '2024-04-20 00:00:00', 4, 30);" &
                           "insert into saledetail(invno, pno1, quantity, freequantity, repqty, rate, mrp) values('0', 2, 1, 0, null, 10, 12);")
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   Answer(Of FrmCusparty)(Sub(f)
                                              ' Cell (2, 1) of the dialog grid is set to 1, and
                                              ' Check1 is ticked before OK.
                                              f.MSHFlexGrid1.set_TextMatrix(2, 1, "1")
                                              f.Check1.Checked = True
                                              f.cmdOK.PerformClick()
                                          End Sub)
                   AnswerSelection(1, 1)
                   Call New ReportEssReport2Net().ProductLedgerBySalesMan_Time_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Dim crocin As Integer = win.FindRow(0, "CROCIN")
                   ' CROCIN's 50 shows without decimals in this mode. Its opening is −1, from
                   ' April's bill of 1, and column 6 shows the period's sale of 5.
                   Assert.Equal({"50", "-1", "5"}, {win.Cell(crocin, 1), win.Cell(crocin, 2), win.Cell(crocin, 6)})
               End Sub)
    End Sub

End Class
