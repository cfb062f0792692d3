Imports NorneNor

''' <summary>Sales reports, each through its entry point as the host calls it.</summary>
Public Class SalesReportsTests

    ''' <summary>
    ''' Builds the fixture every test starts from: one company year, HQtr 1 (ANDHERI) and HQtr 2
    ''' (BORIVALI), party 4 (ALPHA MEDICALS) in HQtr 1 and party 9 (BETA PHARMA) in HQtr 2. Each
    ''' assertion that finds a party under ANDHERI or BORIVALI depends on this pairing.
    ''' </summary>
    Private Shared Function NewDb() As TestDb
        Dim db As New TestDb
        ' The statements reach Exec as one string split by semicolons, and the tests add their own
        ' rows the same way. Dates are written as 'yyyy-MM-dd HH:mm:ss' text.
        db.Exec("insert into company(yearfrom, yearto, prefix) values('2024-04-01 00:00:00', '2025-03-31 00:00:00', 'X');" &
                "insert into district(districtno, districtname, areano) values(1, 'ANDHERI', 1);" &
                "insert into district(districtno, districtname, areano) values(2, 'BORIVALI', 1);" &
                "insert into party(pcode, pname, address1, city, accounttype, partydistrict) values(4, 'ALPHA MEDICALS', 'MAIN ROAD', 'PUNE', 1, 1);" &
                "insert into party(pcode, pname, address1, city, accounttype, partydistrict) values(9, 'BETA PHARMA', 'STATION ROAD', 'NASIK', 1, 2);")
        Return db
    End Function

    ''' <summary>The cells of a grid row from column 0, as many as expected.</summary>
    <Fact>
    Public Sub HqtrProductSaleReportSumsSalesTransfersAndCreditsPerHqtr()
        ' The report lists the products sold in the period ("pno1<>null": Jet's Is Not Null).
        Dim db As TestDb = NewDb()
        ' Product 7 packs 12 to a case. Party 4 (ANDHERI) gets a sale of 20, a transfer of 30 and
        ' a credit of 3. Party 9 (BORIVALI) gets only the sale of 10 on S2, so the HQtr selection
        ' decides whether S2 is counted.
        db.Exec("insert into product(pno1, pname, groupname, saleable, noofcase) values(7, 'PARACIP', 'TABS', 1, 12);" &
                "insert into sale(invno, invdate, pcode) values('S1', '2024-05-10 00:00:00', 4);" &
                "insert into saledetail(invno, pno1, quantity, freequantity, repqty, rate, discount, Tax, NetAmount) values('S1', 7, 20, 2, 0, 5, 10, 4.5, 94.5);" &
                "insert into transferout(invno, invdate, pcode) values('T1', '2024-05-12 00:00:00', 4);" &
                "insert into transferoutdetail(invno, pno1, quantity, freequantity, repqty, rate, discount, Tax, NetAmount) values('T1', 7, 30, 0, 1, 5, 0, 7.5, 157.5);" &
                "insert into sale(invno, invdate, pcode) values('S2', '2024-05-20 00:00:00', 9);" &
                "insert into saledetail(invno, pno1, quantity, freequantity, repqty, rate, discount, Tax, NetAmount) values('S2', 7, 10, 0, 0, 5, 0, 2.5, 52.5);" &
                "insert into credit(creditno, creditdate, pcode) values('C1', '2024-05-15 00:00:00', 4);" &
                "insert into creditdetail(creditno, pno1, quantity, quantityfree, amount, discount, status) values('C1', 7, 3, 0, 15, 0, 'S');")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   ' The same DispRecord array goes to every entry in this test, and each entry
                   ' writes its title line into DispRecord(1, 0) as text split by "|".
                   Dim DispRecord(10, 30) As Object
                   ' The dates and the selection are queued before the call that prompts for them.
                   ' With the single pair (2, 1), one HQtr is ticked, and the asserts below show
                   ' it is ANDHERI.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(2, 1)
                   ' The period is passed in as well as answered. The last three arguments are the
                   ' same in every call in this file.
                   Dim result = New ReportEssReport2Net().SaleReportDistrictProduct_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' When the entry builds a report, it returns a keyed result whose "1" item is
                   ' 1. In the rejection cases further down, it returns Nothing.
                   Assert.Equal(1, result("1"))
                   Assert.Equal("Sale Report, HQrt Product Wise|PMS|5", DispRecord(1, 0))
                   ' FindRow gives -1 when no row holds that text in that column, so BORIVALI, and
                   ' with it party 9's sale S2, is not in this report.
                   Assert.Equal(-1, win.FindRow(1, "BORIVALI"))
                   ' The layout is an HQtr row, then a group row, then product rows. That puts the
                   ' only product two rows below its HQtr and one row below its group.
                   Dim r As Integer = win.FindRow(1, "PARACIP")
                   Assert.Equal("ANDHERI", win.Cell(r - 2, 1))
                   Assert.Equal("TABS", win.Cell(r - 1, 1))
                   ' sale 20 + transfer 30 at 5; free 2 (worth 10), rpl 1; disc 10; tax 4.5 + 7.5; credit 3 for 15;
                   ' net qty 50 + 2 + 1 - 3; 50 in cases of 12; gross 94.5 + 157.5
                   Assert.Equal({"7", "PARACIP", "50", "2", "1", "10.00", "250.00", "10.00", "240.00", "12.00", "3.00", "0.00", "15.00", "50.00", "4-2", "252.00"}, win.RowCells(r, 16))
                   ' The HQtr's TOTAL row comes straight after its last product. Its case column,
                   ' 14, repeats the single product's 4-2.
                   Assert.Equal("TOTAL :", Trim(win.Cell(r + 1, 1)))
                   Assert.Equal("4-2", win.Cell(r + 1, 14))
                   Dim grand As Integer = win.FindRow(1, "GRAND TOTAL :")
                   ' Column 6 holds the sale value, 50 × 5 = 250.00, and column 15 holds the gross
                   ' of sale and transfer, 94.5 + 157.5 = 252.00.
                   Assert.Equal("250.00", win.Cell(grand, 6))
                   Assert.Equal("252.00", win.Cell(grand, 15))
                   ' The row after GRAND TOTAL carries 225.00 in column 12. That is 250 less the
                   ' 10 discount and the 15 credit amount.
                   Assert.Equal("225.00", win.Cell(grand + 1, 12))
                   ' Nothing ticked: every HQtr.
                   win = New ReportWindow
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   ' With no selection answered, every HQtr comes in, so BORIVALI and party 9's S2
                   ' now appear. This run goes through the Fast entry.
                   AnswerSelection()
                   Call New ReportEssReport2Net().SaleReportDistrictProduct_Main_Fast(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   r = win.FindRow(1, "BORIVALI")
                   ' BORIVALI's product row is two below its HQtr row, as for ANDHERI: 10 sold at
                   ' 5 with nothing free gives 50.00.
                   Assert.Equal({"7", "PARACIP", "10", "0", "0", "0.00", "50.00"}, win.RowCells(r + 2, 7))
                   grand = win.FindRow(1, "GRAND TOTAL :")
                   ' Both HQtrs add up: 20 + 30 + 10 = 60 sold, gross 94.5 + 157.5 + 52.5 =
                   ' 304.50, and 300 less the 10 discount and the 15 credit = 275.00.
                   Assert.Equal("60", win.Cell(grand, 2))
                   Assert.Equal("304.50", win.Cell(grand, 15))
                   Assert.Equal("275.00", win.Cell(grand + 1, 12))
                   ' The 27 March 2021 body: no free amount, tax or gross columns.
                   win = New ReportWindow
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(2, 1)
                   ' This body has 12 columns. With free value, tax and gross gone, the rest move
                   ' left: credit quantity and amount land in columns 8 and 9, net quantity in 10
                   ' and cases in 11.
                   Call New ReportEssReport2Net().SaleReportDistrictProduct_Main_Original27032021(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal({"7", "PARACIP", "50", "2", "1", "250.00", "10.00", "240.00", "3.00", "15.00", "50.00", "4-2"}, win.RowCells(win.FindRow(1, "PARACIP"), 12))
                   ' Its HQtr TOTAL and GRAND TOTAL count the full cases as well as the loose ones.
                   Assert.Equal({"4-2", "4-2"}, {win.Cell(win.FindRow(1, "TOTAL :"), 11), win.Cell(win.FindRow(1, "GRAND TOTAL :"), 11)})
                   ' A credit line with no free quantity (Null) counts its 2: credit 5, net qty 48.
                   db.Exec("insert into creditdetail(creditno, pno1, quantity, quantityfree, amount, discount, status) values('C1', 7, 2, null, 10, 0, 'S');")
                   ' The added credit line gives PARACIP a credit quantity of 3 + 2 = 5.00 and an
                   ' amount of 15 + 10 = 25.00. Net quantity becomes 50 + 2 + 1 - 5 = 48.00.
                   win = New ReportWindow
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(2, 1)
                   Call New ReportEssReport2Net().SaleReportDistrictProduct_Main_Original27032021(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal({"5.00", "25.00", "48.00"}, {8, 9, 10}.Select(Function(c) win.Cell(win.FindRow(1, "PARACIP"), c)).ToArray())
                   ' Credit free quantities in two groups of one HQtr: its TOTAL and the GRAND TOTAL add both, 1 + 2.
                   db.Exec("insert into product(pno1, pname, groupname, saleable, noofcase) values(8, 'AMOXY', 'CAPS', 1, 10);" &
                           "insert into saledetail(invno, pno1, quantity, freequantity, repqty, rate, discount, Tax, NetAmount) values('S1', 8, 10, 0, 0, 5, 0, 0, 50);" &
                           "insert into creditdetail(creditno, pno1, quantity, quantityfree, amount, discount, status) values('C1', 8, 0, 1, 0, 0, 'S');" &
                           "insert into creditdetail(creditno, pno1, quantity, quantityfree, amount, discount, status) values('C1', 7, 0, 2, 0, 0, 'S');")
                   ' AMOXY (CAPS, 10 to the case) sells 10 on S1 and gets a credit of 1 free.
                   ' PARACIP gets a further credit of 2 free, so the two groups under ANDHERI hold
                   ' 1 and 2.
                   win = New ReportWindow
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(2, 1)
                   Call New ReportEssReport2Net().SaleReportDistrictProduct_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' Column 11 is the credit-free column in the main entry's layout. Both the row
                   ' after PARACIP and GRAND TOTAL must read 1 + 2 = 3.00.
                   Assert.Equal({"3.00", "3.00"}, {win.Cell(win.FindRow(1, "PARACIP") + 1, 11), win.Cell(win.FindRow(1, "GRAND TOTAL :"), 11)})
               End Sub)
    End Sub

    <Fact>
    Public Sub InvoiceLossReportListsLinesSoldBelowPurchaseNetRate()
        Dim db As TestDb = NewDb()
        ' Both products belong to company 20 (CIPLA LTD), whose state comes from STATEMASTER
        ' through STATECODE 27. Stock.Netrate (10 and 20) is the bought rate. S1 sells product 1
        ' at 8 and product 2 at 25, and T1 transfers product 2 at 15, so only two lines sell below
        ' the bought rate.
        db.Exec("insert into party(pcode, pname, city, STATECODE, accounttype) values(20, 'CIPLA LTD', 'MUMBAI', '27', 2);" &
                "insert into STATEMASTER(STATECODE, statename) values('27', 'MAHARASHTRA');" &
                "insert into product(pno1, pname, company) values(1, 'PARACIP', 20);" &
                "insert into product(pno1, pname, company) values(2, 'ZINCOVIT', 20);" &
                "insert into Stock(pno1, batchno, Netrate) values(1, 'B1', 10);" &
                "insert into Stock(pno1, batchno, Netrate) values(2, 'Z1', 20);" &
                "insert into sale(invno, Type, invdate, pcode) values('S1', 'SL', '2024-05-10 00:00:00', 4);" &
                "insert into saledetail(invno, pno1, batchno, Netrate, quantity, freequantity, repqty) values('S1', 1, 'B1', 8, 10, 1, 0);" &
                "insert into saledetail(invno, pno1, batchno, Netrate, quantity, freequantity, repqty) values('S1', 2, 'Z1', 25, 4, 0, 0);" &
                "insert into transferout(invno, Type, invdate, pcode) values('T1', 'TO', '2024-05-12 00:00:00', 9);" &
                "insert into transferoutdetail(invno, pno1, Batchno, Netrate, quantity, freequantity, repqty) values('T1', 2, 'Z1', 15, 6, 0, 2);")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(2, 1)
                   Dim result = New ReportEssReport2Net().SK_SaleTransferInvLossReport_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("PARTY PRODUCT BY INVOICE|PMS|5", DispRecord(1, 0))
                   ' This entry writes the company heading in column 2 with a {C} prefix. Its city
                   ' and state go in column 3 of that row and the next.
                   Dim r As Integer = win.FindRow(2, "{C}CIPLA LTD")
                   Assert.Equal("CITY:MUMBAI", win.Cell(r, 3))
                   Assert.Equal("STATE:MAHARASHTRA", win.Cell(r + 1, 3))
                   ' Bought at 10, sold at 8: 10 x 10 against 10 x 8. ZINCOVIT sold at 25 (bought at 20) is no loss.
                   Assert.Equal({"SL-S1", "10/05/24", "PARACIP", "B1", "10.00", "8.00", "10+1+0", "100.00", "80.00", "-20.00", "-20.00"}, win.RowCells(win.FindRow(0, "SL-S1"), 11))
                   ' Value columns use the billed quantity only: 6 × 20 = 120.00 bought against 6
                   ' × 15 = 90.00 sold, a loss of -30.00. The last column is the loss as a percent
                   ' of the bought value, -30 / 120 × 100 = -25.00. The 2 replaced units show only
                   ' in 6+0+2.
                   Assert.Equal({"TO-T1", "12/05/24", "ZINCOVIT", "Z1", "20.00", "15.00", "6+0+2", "120.00", "90.00", "-30.00", "-25.00"}, win.RowCells(win.FindRow(0, "TO-T1"), 11))
                   Dim grand As Integer = win.FindRow(2, "GRAND TOTAL :")
                   ' Skip(6) drops the invoice, date, product, batch and rate columns. GRAND TOTAL
                   ' adds 10 + 6 sold, 1 free and 2 replaced, then 100 + 120 = 220.00 and 80 + 90
                   ' = 170.00. The loss is -50.00, and -50 / 220 × 100 = -22.73 to two places.
                   Assert.Equal({"16+1+2", "220.00", "170.00", "-50.00", "-22.73"}, win.RowCells(grand, 11).Skip(6).ToArray())
                   ' The selection rejected: no report.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   ' Clicking cmdReject on the selection form ends the entry, which then returns
                   ' Nothing instead of the keyed result.
                   Answer(Of FrmCusparty)(Sub(f) f.cmdReject.PerformClick())
                   Assert.Null(New ReportEssReport2Net().SK_SaleTransferInvLossReport_Main(New ReportWindow, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP"))
                   ' The 4 February 2021 body: the company as a plain heading.
                   win = New ReportWindow
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(2, 1)
                   ' The other body writes the company name without the {C} prefix. Its GRAND
                   ' TOTAL keeps the bought value in column 7 and the loss in column 9, the same
                   ' columns as the main entry.
                   Call New ReportEssReport2Net().SK_SaleTransferInvLossReport_Main_GPartyColumnAdded04022021(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.True(win.FindRow(2, "CIPLA LTD") > 0)
                   grand = win.FindRow(2, "GRAND TOTAL :")
                   Assert.Equal("220.00", win.Cell(grand, 7))
                   Assert.Equal("-50.00", win.Cell(grand, 9))
                   ' A second loss line on the last invoice: that invoice gets its TOTAL, then the company's on a row of its own.
                   db.Exec("insert into transferoutdetail(invno, pno1, Batchno, Netrate, quantity, freequantity, repqty) values('T1', 1, 'B1', 9, 5, 0, 0);")
                   ' Both entries run on the same data and must give the same invoice and company
                   ' totals.
                   For Each GPartyColumn As Boolean In {False, True}
                       win = New ReportWindow
                       AnswerDates(#5/1/2024#, #5/31/2024#)
                       AnswerSelection(2, 1)
                       If GPartyColumn Then
                           Call New ReportEssReport2Net().SK_SaleTransferInvLossReport_Main_GPartyColumnAdded04022021(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                       Else
                           Call New ReportEssReport2Net().SK_SaleTransferInvLossReport_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                       End If
                       ' The TOTAL row found carries T1's figures: 6 + 5 = 11 sold and 2 replaced,
                       ' 120 + 50 = 170.00 bought and 90 + 45 = 135.00 sold. The loss is -35.00,
                       ' and -35 / 170 × 100 = -20.59.
                       Dim total As Integer = win.FindRow(2, "TOTAL :")
                       Assert.True(total > 0)
                       Assert.Equal({"11+0+2", "170.00", "135.00", "-35.00", "-20.59"}, win.RowCells(total, 11).Skip(6).ToArray())
                       ' The company's C TOTAL is on the very next row. It shows 10 + 11 = 21
                       ' sold, 1 free and 2 replaced, then 100 + 170 = 270.00 bought and 80 + 135
                       ' = 215.00 sold. The loss is -55.00, and -55 / 270 × 100 = -20.37.
                       Assert.Equal("C TOTAL :", win.Cell(total + 1, 2).Trim())
                       Assert.Equal({"21+1+2", "270.00", "215.00", "-55.00", "-20.37"}, win.RowCells(total + 1, 11).Skip(6).ToArray())
                   Next
               End Sub)
    End Sub

    ''' <summary>
    ''' Runs the main, fast and 11-column bill-wise entries over one bill of two items, then the
    ''' main entry again with Null fields.
    ''' </summary>
    <Fact>
    Public Sub BillWisePurchaseAndSaleReportTaxesTheBillAndFollowsItsBatchesIntoSales()
        Dim db As TestDb = NewDb()
        ' Party 50 is a tax account (accounttype 20) with a 5% plan named '5' and an IGST
        ' structure row. Bill P1 from supplier 30 holds both products, and S1 sells 4 of batch B1
        ' after the bill's date.
        db.Exec("insert into party(pcode, pname, accounttype) values(30, 'MEDI DISTRIBUTORS', 2);" &
                "insert into party(pcode, pname, accounttype) values(50, 'IGST 5%', 20);" &
                "insert into taxplan(account, taxname, applicablefor, percent, taxonrate, taxonfree, calculateon, lessperonamt, afterbefore, taxsur, orderby) values(50, '5', 2, 5, 1, 0, '1', 0, 0, 1, '1');" &
                "insert into taxplanstructure(accountno, gsttype, structurename) values('50', 2, 'IGST');" &
                "insert into product(pno1, pname, PRODPACK) values(1, 'PARACIP', 3004);" &
                "insert into product(pno1, pname, PRODPACK) values(2, 'ZINCOVIT', 3004);" &
                "insert into purchase(sno, sdate, invno, invdate, pcode) values('P1', '2024-05-05 00:00:00', 'INV77', '2024-05-04 00:00:00', 30);" &
                "insert into purchasedetail(sno, pno1, batchno, qtybilled, qtyfree, qtyrepl, purchaserate, total, taxper, excise, CstSuffered) values('P1', 1, 'B1', 10, 2, 0, 10, 100, 5, '0', '0');" &
                "insert into purchasedetail(sno, pno1, batchno, qtybilled, qtyfree, qtyrepl, purchaserate, total, taxper, excise, CstSuffered) values('P1', 2, 'Z1', 5, 0, 0, 20, 100, 5, '0', '0');" &
                "insert into sale(invno, invdate, pcode) values('S1', '2024-05-15 00:00:00', 4);" &
                "insert into saledetail(invno, pno1, batchno, quantity, amount) values('S1', 1, 'B1', 4, 60);")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   ' Two selections are answered, the second with an extra pair (2, 1). The fast
                   ' run further down leaves out that pair, and its sale is then valued at its own
                   ' amount instead of the purchase rate.
                   AnswerSelection(1, 1)
                   AnswerSelection(1, 1, 2, 1)
                   Dim result = New ReportEssReport2Net().MR_BillWisePurSale_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal(" Bill Wise Purchase & Sale Report|PMS|5", DispRecord(1, 0))
                   ' Header row 0 names the tax column in column 8 after the tax account, IGST 5%.
                   Assert.Equal("IGST 5%", win.Cell(0, 8))
                   Assert.True(win.FindRow(1, "MEDI DISTRIBUTORS") > 0)
                   ' 12 units (10 + 2 free) taxed at 5% of 10 each; closing stock 12 less the 4 sold.
                   Assert.Equal({"1", "PARACIP", "B1", "3004", "12", "10.00", "100.00", "5", "6.00", "6.00", "106.00", "8", "80.00"}, win.RowCells(win.FindRow(1, "PARACIP"), 13))
                   ' ZINCOVIT has nothing free: 5 × 20 = 100.00, and 5% of that is 5.00, giving
                   ' 105.00. Nothing is sold from Z1, so all 5 stay in stock at 20, worth 100.00.
                   Assert.Equal({"2", "ZINCOVIT", "Z1", "3004", "5", "20.00", "100.00", "5", "5.00", "5.00", "105.00", "5", "100.00"}, win.RowCells(win.FindRow(1, "ZINCOVIT"), 13))
                   ' The bill's total row is labelled with its item count, Total:2. From column 4
                   ' it adds 12 + 5 = 17 units, 200.00, tax 6 + 5 = 11.00 in both tax columns, and
                   ' 211.00. The rate and percent cells are left empty.
                   Dim total As Integer = win.FindRow(1, "Total:2")
                   Assert.Equal({"17", "", "200.00", "", "11.00", "11.00", "211.00"}, win.RowCells(total, 11).Skip(4).ToArray())
                   ' The sale of batch B1 after the bill, valued at the purchase rate (first option ticked).
                   Dim s As Integer = win.FindRow(0, "S1")
                   ' A sale row puts the invoice number in column 0, then date, party and the 4
                   ' units. Their value is 4 × 10 = 40.00 at the bill's rate, followed by the 8
                   ' units the batch has left, worth 80.00.
                   Assert.Equal({"S1", "15/05/24", "ALPHA MEDICALS", "4", "40.00", "8", "80.00"}, win.RowCells(s, 7))
                   ' A Total: row closes the sales listed under an item.
                   Assert.Equal("Total:", win.Cell(s + 1, 1))
                   ' Fast mode and no option ticked: the sales found in one query, valued at their own amount.
                   win = New ReportWindow
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   AnswerSelection(1, 1)
                   Call New ReportEssReport2Net().MR_BillWisePurSale_Fast_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' The same sale is now valued at its own amount, 60.00, while the stock columns
                   ' do not change.
                   Assert.Equal({"S1", "15/05/24", "ALPHA MEDICALS", "4", "60.00", "8", "80.00"}, win.RowCells(win.FindRow(0, "S1"), 7))
                   ' No bill ticked: the program says so and stops.
                   Dim told As Boolean = False
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   AnswerSelection()
                   ' The only form answered here is a plain Form, which is closed after setting
                   ' told. The entry then returns Nothing.
                   Answer(Of Form)(Sub(f)
                                       told = True
                                       f.Close()
                                   End Sub)
                   Assert.Null(New ReportEssReport2Net().MR_BillWisePurSale_Main(New ReportWindow, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP"))
                   Assert.True(told)
                   ' The 27 June 2019 version: no closing stock columns.
                   win = New ReportWindow
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   AnswerSelection(1, 1, 2, 1)
                   Call New ReportEssReport2Net().MR_BillWisePurSale_Main_g27062019(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' This entry lays out 11 columns and no closing stock. The item's total with
                   ' tax is in column 10, and a sale's value is still in column 4.
                   Assert.Equal(11, win.MSHFlexGrid1.Cols)
                   Assert.Equal("106.00", win.Cell(win.FindRow(1, "PARACIP"), 10))
                   Assert.Equal("40.00", win.Cell(win.FindRow(0, "S1"), 4))
                   ' Null free quantity, excise, CST and batch, in the report the entry runs.
                   db.Exec("update purchasedetail set qtyfree = null, excise = 1, CstSuffered = 0 where pno1 = 1; update purchasedetail set excise = null, CstSuffered = null, batchno = null where pno1 = 2;" &
                           "insert into saledetail(invno, pno1, quantity, amount) values('S1', 2, 1, 25);")
                   win = New ReportWindow
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   AnswerSelection(1, 1, 2, 1)
                   Call New ReportEssReport2Net().MR_BillWisePurSale_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' With free quantity Null, PARACIP's quantity column shows just the 10 billed,
                   ' at 10.00 for 100.00.
                   Assert.Equal({"10", "10.00", "100.00"}, win.RowCells(win.FindRow(1, "PARACIP"), 7).Skip(4).ToArray())
                   ' With excise and CST Null, ZINCOVIT's tax stays at 5.00 and its total at
                   ' 105.00.
                   Assert.Equal({"5", "20.00", "100.00", "5", "5.00", "5.00", "105.00"}, win.RowCells(win.FindRow(1, "ZINCOVIT"), 11).Skip(4).ToArray())
                   ' S1 appears twice in column 0. Once is under PARACIP for batch B1, and once
                   ' under ZINCOVIT, whose Null batch finds the sale line that has no batch.
                   Assert.Equal({"S1", "S1"}, Enumerable.Range(0, win.MSHFlexGrid1.Rows).Select(Function(x) win.Cell(x, 0)).Where(Function(x) x = "S1").ToArray())
               End Sub)
    End Sub

    ''' <summary>
    ''' Runs only the 11-column bill-wise entry, with two bills from two suppliers and two tax
    ''' accounts of two plans each.
    ''' </summary>
    <Fact>
    Public Sub BillWisePurchaseAndSaleReport27062019PutsEachBillUnderItsHeaderAndTaxInItsColumn()
        ' Two bills of two suppliers; CGST and SGST accounts each with a 2.5% and a 6% plan.
        Dim db As TestDb = NewDb()
        ' Plans named '5' give 2.5% on each of CGST (60) and SGST (61), and plans named '12' give
        ' 6% on each. P1 (supplier 30) carries PARACIP at taxper '5', and P2 (supplier 31) carries
        ' ZINCOVIT at '12'. Batch Z1 is sold on S1 before P2's dates and on S2 after them.
        db.Exec("insert into party(pcode, pname, accounttype) values(30, 'MEDI DISTRIBUTORS', 2);" &
                "insert into party(pcode, pname, accounttype) values(31, 'SUN TRADERS', 2);" &
                "insert into party(pcode, pname, accounttype) values(60, 'CGST', 20);" &
                "insert into party(pcode, pname, accounttype) values(61, 'SGST', 20);" &
                "insert into taxplan(account, taxname, applicablefor, percent, taxonrate, taxonfree, calculateon, lessperonamt, afterbefore, taxsur, orderby) values(60, '5', 2, 2.5, 1, 0, '2', 0, 0, 1, '1');" &
                "insert into taxplan(account, taxname, applicablefor, percent, taxonrate, taxonfree, calculateon, lessperonamt, afterbefore, taxsur, orderby) values(61, '5', 2, 2.5, 1, 0, '2', 0, 0, 1, '2');" &
                "insert into taxplan(account, taxname, applicablefor, percent, taxonrate, taxonfree, calculateon, lessperonamt, afterbefore, taxsur, orderby) values(60, '12', 2, 6, 1, 0, '2', 0, 0, 1, '3');" &
                "insert into taxplan(account, taxname, applicablefor, percent, taxonrate, taxonfree, calculateon, lessperonamt, afterbefore, taxsur, orderby) values(61, '12', 2, 6, 1, 0, '2', 0, 0, 1, '4');" &
                "insert into product(pno1, pname, PRODPACK) values(1, 'PARACIP', 3004);" &
                "insert into product(pno1, pname, PRODPACK) values(2, 'ZINCOVIT', 3004);" &
                "insert into purchase(sno, sdate, invno, invdate, pcode) values('P1', '2024-05-05 00:00:00', 'INV77', '2024-05-04 00:00:00', 30);" &
                "insert into purchasedetail(sno, pno1, batchno, qtybilled, qtyfree, qtyrepl, purchaserate, total, taxper, excise, CstSuffered) values('P1', 1, 'B1', 10, 0, 0, 10, 100, '5', '0', '0');" &
                "insert into purchase(sno, sdate, invno, invdate, pcode) values('P2', '2024-05-20 00:00:00', 'INV90', '2024-05-19 00:00:00', 31);" &
                "insert into purchasedetail(sno, pno1, batchno, qtybilled, qtyfree, qtyrepl, purchaserate, total, taxper, excise, CstSuffered) values('P2', 2, 'Z1', 5, 0, 0, 20, 100, '12', '0', '0');" &
                "insert into sale(invno, invdate, pcode) values('S1', '2024-05-15 00:00:00', 4);" &
                "insert into saledetail(invno, pno1, batchno, quantity, amount) values('S1', 2, 'Z1', 2, 50);" &
                "insert into sale(invno, invdate, pcode) values('S2', '2024-05-25 00:00:00', 4);" &
                "insert into saledetail(invno, pno1, batchno, quantity, amount) values('S2', 2, 'Z1', 1, 25);")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   ' The first selection ticks both bills with the pairs (1, 1) and (1, 2). The
                   ' second adds (2, 1) as in the test above, so sales are valued at the bill's
                   ' rate of 20.
                   AnswerSelection(1, 1, 1, 2)
                   AnswerSelection(1, 1, 1, 2, 2, 1)
                   Call New ReportEssReport2Net().MR_BillWisePurSale_Main_g27062019(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' The second bill's item comes under its own supplier and bill.
                   Dim r As Integer = win.FindRow(1, "ZINCOVIT")
                   ' The row above the item begins "Bill No:" followed by the bill's sno, P2, not
                   ' the supplier's invoice number. Left keeps only the first 10 characters, so
                   ' the rest of that cell goes unchecked.
                   Assert.Equal("Bill No:P2", Left(win.Cell(r - 1, 1), 10))
                   Assert.Equal("SUN TRADERS", win.Cell(r - 2, 1))
                   ' Columns: CGST 2.5%, CGST 6%, SGST 2.5%, SGST 6%; each tax lands in its own account and rate.
                   Assert.Equal({"2.5", "2.50", "6", "0.00", "2.5", "2.50", "6", "0.00", "5.00", "105.00"}, win.RowCells(win.FindRow(1, "PARACIP")).Skip(7).ToArray())
                   ' ZINCOVIT's '12' gives 6% of 100 = 6.00 in each 6% column, so 12.00 in tax and
                   ' 112.00 in all.
                   Assert.Equal({"2.5", "0.00", "6", "6.00", "2.5", "0.00", "6", "6.00", "12.00", "112.00"}, win.RowCells(r).Skip(7).ToArray())
                   ' Only the sale after the second bill's own date follows it.
                   Assert.Equal(-1, win.FindRow(0, "S1"))
                   Assert.Equal({"S2", "25/05/24", "ALPHA MEDICALS", "1", "20.00", "4", "80.00"}, win.RowCells(win.FindRow(0, "S2"), 7))
                   ' A line with no free quantity (Null) keeps its quantity and tax; one with no excise or CST (Null) takes no other line's excise;
                   ' an item with no batch (Null) still finds its sales with no batch.
                   db.Exec("update purchasedetail set qtyfree = null, excise = '1', CstSuffered = null where sno = 'P1'; update purchasedetail set excise = null, CstSuffered = null, batchno = null where sno = 'P2'; update saledetail set batchno = null;")
                   win = New ReportWindow
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1, 1, 2)
                   AnswerSelection(1, 1, 1, 2, 2, 1)
                   Call New ReportEssReport2Net().MR_BillWisePurSale_Main_g27062019(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' PARACIP keeps 10 at 10.00 for 100.00. With excise set, each 2.5% tax becomes
                   ' 2.75, making 5.50 in tax and 105.50 in all.
                   Assert.Equal({"10", "10.00", "100.00", "2.5", "2.75", "6", "0.00", "2.5", "2.75", "6", "0.00", "5.50", "105.50"}, win.RowCells(win.FindRow(1, "PARACIP")).Skip(4).ToArray())
                   ' r still points at ZINCOVIT's row from the earlier window, which holds only
                   ' while the row layout stays the same. Its 6.00, 12.00 and 112.00 show it takes
                   ' none of PARACIP's excise.
                   Assert.Equal({"6.00", "12.00", "112.00"}, win.RowCells(r).Skip(14).ToArray())
                   ' With P2's batch and every sale batch Null, S2 still follows ZINCOVIT with the
                   ' same figures, and S1 still stays out.
                   Assert.Equal({"S2", "25/05/24", "ALPHA MEDICALS", "1", "20.00", "4", "80.00"}, win.RowCells(win.FindRow(0, "S2"), 7))
               End Sub)
    End Sub

    <Fact>
    Public Sub SaleOutstandingCompanyMonthWiseSumsUnpaidBillsPerPartyAndMonth()
        Dim db As TestDb = NewDb()
        ' Product 1 belongs to company 20. S1 (April) is 500 with 100 paid, S2 (May) is 300 unpaid
        ' and S3 (May) is 100 paid in full. T1 (May) transfers 200 to party 9, with 50 paid.
        db.Exec("insert into party(pcode, pname, accounttype) values(20, 'CIPLA LTD', 2);" &
                "insert into product(pno1, pname, company) values(1, 'PARACIP', 20);" &
                "insert into sale(invno, invdate, pcode, gross, paid) values('S1', '2024-04-10 00:00:00', 4, 500, 100);" &
                "insert into saledetail(invno, pno1, quantity) values('S1', 1, 10);" &
                "insert into sale(invno, invdate, pcode, gross, paid) values('S2', '2024-05-10 00:00:00', 4, 300, 0);" &
                "insert into saledetail(invno, pno1, quantity) values('S2', 1, 6);" &
                "insert into sale(invno, invdate, pcode, gross, paid) values('S3', '2024-05-11 00:00:00', 4, 100, 100);" &
                "insert into saledetail(invno, pno1, quantity) values('S3', 1, 2);" &
                "insert into transferout(invno, invdate, pcode, gross, paid) values('T1', '2024-05-12 00:00:00', 9, 200, 50);" &
                "insert into transferoutdetail(invno, pno1, quantity) values('T1', 1, 4);")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#4/1/2024#, #5/31/2024#)
                   ' With these answers, each month gets SALE, PAID and DUES columns. With no
                   ' answer, further down, only DUES columns appear.
                   AnswerSelection(2, 1, 3, 2)
                   Dim result = New ReportEssReport2Net().NK_SALEOUTSTANDING_COMPANY_MONTH_Main(win, db.ConnectionString, False, #4/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("SALE OUTSTANDING REPORT|PMS|5", DispRecord(1, 0))
                   ' Headers name each month by its short name and two-digit year, April before
                   ' May, and end with TOTAL.
                   Assert.Equal({"PARTY/COMPANY NAME", "Apr-24-SALE", "Apr-24-PAID", "Apr-24-DUES", "May-24-SALE", "May-24-PAID", "May-24-DUES", "TOTAL"}, win.RowCells(0, 8))
                   ' The company name sits on row 2, above its parties on rows 3 and 4.
                   Assert.Equal("CIPLA LTD", win.Cell(2, 0))
                   ' S3 is paid in full and left out.
                   Assert.Equal({"ALPHA MEDICALS", "500", "100", "400", "300", "0", "300", "700.00"}, win.RowCells(3, 8))
                   Assert.Equal({"BETA PHARMA", "0", "0", "0", "200", "50", "150", "150.00"}, win.RowCells(4, 8))
                   ' The C Total row adds the parties month by month: April 500, 100 and 400; May
                   ' 300 + 200 = 500, 0 + 50 = 50 and 300 + 150 = 450. Total dues are 400 + 450 =
                   ' 850.00.
                   Assert.Equal({"500", "100", "400", "500", "50", "450", "850.00"}, win.RowCells(win.FindRow(0, "C Total :"), 8).Skip(1).ToArray())
                   ' Nothing ticked: every company, dues only.
                   win = New ReportWindow
                   AnswerDates(#4/1/2024#, #5/31/2024#)
                   AnswerSelection()
                   Call New ReportEssReport2Net().NK_SALEOUTSTANDING_COMPANY_MONTH_Main_Fast(win, db.ConnectionString, False, #4/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal({"PARTY/COMPANY NAME", "Apr-24-DUES", "May-24-DUES", "TOTAL"}, win.RowCells(0, 4))
                   ' The label cell keeps a trailing space after the colon. Its dues of 400 and
                   ' 450 match the full layout's.
                   Assert.Equal({"C Total : ", "400", "450", "850.00"}, win.RowCells(win.FindRow(0, "C Total :"), 4))
                   ' The 16 March 2018 version.
                   win = New ReportWindow
                   AnswerDates(#4/1/2024#, #5/31/2024#)
                   AnswerSelection(2, 1, 3, 2)
                   Call New ReportEssReport2Net().NK_SALEOUTSTANDING_COMPANY_MONTH_Main_g160318(win, db.ConnectionString, False, #4/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal({"ALPHA MEDICALS", "500", "100", "400", "300", "0", "300", "700.00"}, win.RowCells(win.FindRow(0, "ALPHA MEDICALS"), 8))
                   ' In this entry the total row is labelled "C Total-", and its overall figure
                   ' sits in column 7.
                   Assert.Equal("850.00", win.Cell(win.FindRow(0, "C Total-"), 7))
                   ' A period ending mid-May: T1 (12/05) is outside it and left out of BETA's May cells.
                   win = New ReportWindow
                   ' S2, dated 10 May, is still counted, so the end date takes in bills of that
                   ' day. T1, dated 12 May, is not.
                   AnswerDates(#4/1/2024#, #5/10/2024#)
                   AnswerSelection(2, 1, 3, 2)
                   Call New ReportEssReport2Net().NK_SALEOUTSTANDING_COMPANY_MONTH_Main(win, db.ConnectionString, False, #4/1/2024#, #5/10/2024#, 0, DispRecord, "OP")
                   Assert.Equal({"ALPHA MEDICALS", "500", "100", "400", "300", "0", "300", "700.00"}, win.RowCells(3, 8))
                   Assert.Equal({"BETA PHARMA", "0", "0", "0", "0", "0", "0", "0.00"}, win.RowCells(4, 8))
                   win = New ReportWindow
                   AnswerDates(#4/1/2024#, #5/10/2024#)
                   AnswerSelection(2, 1, 3, 2)
                   Call New ReportEssReport2Net().NK_SALEOUTSTANDING_COMPANY_MONTH_Main_g160318(win, db.ConnectionString, False, #4/1/2024#, #5/10/2024#, 0, DispRecord, "OP")
                   ' 700.00 is April's dues of 400 plus May's 300, with nothing from BETA.
                   Assert.Equal("700.00", win.Cell(win.FindRow(0, "C Total-"), 7))
               End Sub)
    End Sub

    <Fact>
    Public Sub PartyWiseBillDetailListsInvoiceLinesWithInvoiceAndGrandTotals()
        Dim db As TestDb = NewDb()
        ' Party 4 gets TIN4 in bstno. S1 carries a cash discount of 1, freight of 10, a round-off
        ' of 0.4 and a gross of 143.8, while T1 carries only a round-off of 0.5. S0 and T0, dated
        ' 20 April, lie outside the May period.
        db.Exec("update party set bstno = 'TIN4' where pcode = 4;" &
                "insert into product(pno1, pname) values(1, 'PARACIP');" &
                "insert into product(pno1, pname) values(2, 'ZINCOVIT');" &
                "insert into sale(invno, Type, invdate, pcode, Cashdiscount, frieght, Roundedoff, gross) values('S1', 'SL', '2024-05-10 00:00:00', 4, 1, 10, 0.4, 143.8);" &
                "insert into saledetail(invno, pno1, quantity, rate, discount, Tax) values('S1', 1, 10, 5, 2, 2.4);" &
                "insert into saledetail(invno, pno1, quantity, rate, discount, Tax) values('S1', 2, 4, 20, 0, 4);" &
                "insert into transferout(invno, Type, invdate, pcode, Roundedoff, gross) values('T1', 'TO', '2024-05-12 00:00:00', 9, 0.5, 32);" &
                "insert into transferoutdetail(invno, pno1, quantity, rate, discount, Tax) values('T1', 1, 6, 5, 0, 1.5);" &
                "insert into sale(invno, Type, invdate, pcode, gross) values('S0', 'SL', '2024-04-20 00:00:00', 4, 50);" &
                "insert into saledetail(invno, pno1, quantity, rate, discount, Tax) values('S0', 1, 10, 5, 0, 0);" &
                "insert into transferout(invno, Type, invdate, pcode, gross) values('T0', 'TO', '2024-04-20 00:00:00', 9, 50);" &
                "insert into transferoutdetail(invno, pno1, quantity, rate, discount, Tax) values('T0', 1, 10, 5, 0, 0);")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1, 1, 2)
                   Dim result = New ReportEssReport2Net().SK_PartySaleTranSferOutReport_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   ' The title of this report carries 3 after PMS, where the other reports here
                   ' carry 5.
                   Assert.Equal("PARTYWISE BILL DETAIL|PMS|3", DispRecord(1, 0))
                   ' Label3 shows the period as dd/MM/yy.
                   Assert.Equal("Sale And TransferOut Detail From : 01/05/24 To 31/05/24", win.Label3.Text)
                   Dim r As Integer = win.FindRow(3, "SL-S1")
                   ' An invoice's first line carries the party, its address1 followed by ", ", the
                   ' TIN, the number as Type-invno and the date as dd/MM/yy.
                   Assert.Equal({"ALPHA MEDICALS", "MAIN ROAD, ", "TIN4", "SL-S1", "10/05/24"}, win.RowCells(r, 5))
                   ' 10 x 5 - 2 = 48 plus tax 2.40; 4 x 20 = 80 plus tax 4. The lines of a bill come in no set order.
                   Assert.Equal({"PARACIP 1 10 48.00 2.40 50.40", "ZINCOVIT 2 4 80.00 4.00 84.00"}, {r, r + 1}.Select(Function(x) String.Join(" ", win.RowCells(x, 11).Skip(5))).OrderBy(Function(x) x).ToArray())
                   ' INV TOTAL shows 10 + 4 = 14 units, 48 + 80 = 128.00 and 6.40 in tax, for
                   ' 134.40. Then come the cash discount of 1.00, freight of 10.00 and round-off
                   ' of 0.40, and 134.40 - 1.00 + 10.00 + 0.40 = 143.80, the invoice's gross.
                   Assert.Equal({"INV TOTAL : ", "", "", "", "", "14", "128.00", "6.40", "134.40", "1.00", "10.00", "0.40", "143.80"}, win.RowCells(r + 2, 15).Skip(2).ToArray())
                   ' A one-line invoice carries its own bill figures; no cash discount or freight (Null) is 0.
                   Assert.Equal({"BETA PHARMA", "STATION ROAD, ", "", "TO-T1", "12/05/24", "PARACIP", "1", "6", "30.00", "1.50", "31.50", "0.00", "0.00", "0.50", "32.00"}, win.RowCells(r + 3, 15))
                   ' GRAND TOTAL sums both invoices: 14 + 6 = 20 units, 128 + 30 = 158.00, tax
                   ' 6.40 + 1.50 = 7.90, 165.90, cash discount 1.00, freight 10.00, round-off 0.40
                   ' + 0.50 = 0.90, and gross 143.80 + 32.00 = 175.80.
                   Dim grand As Integer = win.FindRow(2, "GRAND TOTAL :")
                   Assert.Equal({"20", "158.00", "7.90", "165.90", "1.00", "10.00", "0.90", "175.80"}, win.RowCells(grand, 15).Skip(7).ToArray())
                   ' The period is read month first: the bills of 20 April are not in 1-31 May.
                   Assert.Equal(-1, win.FindRow(3, "SL-S0"))
                   Assert.Equal(-1, win.FindRow(3, "TO-T0"))
                   ' The selection rejected: no report.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   ' Clicking cmdReject on the selection form makes this entry return Nothing as
                   ' well.
                   Answer(Of FrmCusparty)(Sub(f) f.cmdReject.PerformClick())
                   Assert.Null(New ReportEssReport2Net().SK_PartySaleTranSferOutReport_Main(New ReportWindow, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP"))
                   ' Two like lines of one transfer both count: 6 + 6.
                   db.Exec("insert into transferoutdetail(invno, pno1, quantity, rate, discount, Tax) values('T1', 1, 6, 5, 0, 1.5);")
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1, 1, 2)
                   Call New ReportEssReport2Net().SK_PartySaleTranSferOutReport_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' With the second identical T1 line, the invoice has two product rows and its
                   ' INV TOTAL sits two rows below TO-T1. The duplicate is kept, giving 6 + 6 = 12
                   ' units and 12 × 5 = 60.00.
                   Dim t As Integer = win.FindRow(3, "TO-T1")
                   Assert.Equal({"12", "60.00"}, {win.Cell(t + 2, 7), win.Cell(t + 2, 8)})
               End Sub)
    End Sub

    <Fact>
    Public Sub InvoicePrintReportListsTheChosenKindsOfDocument()
        Dim db As TestDb = NewDb()
        ' Sale 7 has printcopy 1, sale 8 has no printcopy, and transfer 3 has PrintCopy 0.
        db.Exec("insert into sale(invno, invdate, pcode, gross, printcopy) values('7', '2024-05-10 00:00:00', 4, 143.8, 1);" &
                "insert into sale(invno, invdate, pcode, gross) values('8', '2024-05-11 00:00:00', 9, 50);" &
                "insert into transferout(invno, invdate, pcode, gross, PrintCopy) values('3', '2024-05-12 00:00:00', 9, 32, 0);")
        Ui.Run(Sub()
                   Dim DispRecord(10, 30) As Object
                   ' The 2009 entry checks for a ticked row in the report window's grid, which it has just
                   ' emptied, so it always asks the user to select an item and stops.
                   Dim told As Boolean = False
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   Answer(Of Form)(Sub(f)
                                       told = True
                                       f.Close()
                                   End Sub)
                   Assert.Null(New ReportEssReport2Net().as_invoiceprintreport_200911_MAIN(New ReportWindow, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP"))
                   Assert.True(told)
                   ' The 16 March 2018 version: ALL documents, of kinds SALE and TOUT.
                   Dim win As New ReportWindow
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   ' Three pairs are answered. With them the label reads (All), and both SALE and
                   ' TOUT documents are listed.
                   AnswerSelection(1, 3, 2, 1, 2, 2)
                   Call New ReportEssReport2Net().as_invoiceprintreport_200911_MAIN_g160318(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal("Invoice Print Report (All) From: 01/05/24 To: 31/05/24", win.Label3.Text)
                   Assert.Equal({"NO", "DATE", "PARTY NAME", "GROSS", "PRINTED"}, win.RowCells(0, 5))
                   ' Each row shows the kind and number joined by "-", the date as dd/MM/yy, the
                   ' party, the gross to two places and the print count.
                   Assert.Equal({"SALE-7", "10/05/24", "ALPHA MEDICALS", "143.80", "1"}, win.RowCells(1, 5))
                   ' Sale 8 has no printcopy and shows 0.
                   Assert.Equal({"SALE-8", "11/05/24", "BETA PHARMA", "50.00", "0"}, win.RowCells(2, 5))
                   Assert.Equal({"TOUT-3", "12/05/24", "BETA PHARMA", "32.00", "0"}, win.RowCells(3, 5))
                   ' The count row is at row 5, one row below the third document, with row 4 left
                   ' between them.
                   Assert.Equal("Total: 3", win.Cell(5, 0))
               End Sub)
    End Sub

    <Fact>
    Public Sub HqtrPartySaleSummaryPutsEachCompanysSalesInItsColumn()
        Dim db As TestDb = NewDb()
        ' CIPLA (20) makes PARACIP and SUN (21) makes ZINCOVIT. Party 4 in ANDHERI buys both on
        ' S1. Party 9 in BORIVALI gets PARACIP by transfer T1 and ZINCOVIT on sale S2.
        db.Exec("insert into party(pcode, pname, accounttype) values(20, 'CIPLA LTD', 2);" &
                "insert into party(pcode, pname, accounttype) values(21, 'SUN PHARMA', 2);" &
                "insert into product(pno1, pname, company) values(1, 'PARACIP', 20);" &
                "insert into product(pno1, pname, company) values(2, 'ZINCOVIT', 21);" &
                "insert into sale(invno, invdate, pcode) values('S1', '2024-05-10 00:00:00', 4);" &
                "insert into saledetail(invno, pno1, quantity, rate, discount) values('S1', 1, 10, 5, 2);" &
                "insert into saledetail(invno, pno1, quantity, rate, discount) values('S1', 2, 4, 20, 0);" &
                "insert into transferout(invno, invdate, pcode) values('T1', '2024-05-12 00:00:00', 9);" &
                "insert into transferoutdetail(invno, pno1, quantity, rate, discount) values('T1', 1, 6, 5, 0);" &
                "insert into sale(invno, invdate, pcode) values('S2', '2024-05-14 00:00:00', 9);" &
                "insert into saledetail(invno, pno1, quantity, rate, discount) values('S2', 2, 1, 20, 0);")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   ' Four pairs are answered for this entry's selection, and with them both HQtrs
                   ' and both companies appear.
                   AnswerSelection(1, 1, 1, 2, 2, 1, 2, 2)
                   Dim result = New ReportEssReport2Net().SK_SaleReportCompHqrPartySuMMary_MAIN(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("HQtr/Party Wise Sale Report|PMS|5", DispRecord(1, 0))
                   ' After the party column comes one column per company, then TOTAL.
                   Assert.Equal({"HQtr / PARTY NAME", "CIPLA LTD", "SUN PHARMA", "TOTAL"}, win.RowCells(0, 4))
                   ' Each HQtr row is followed by its parties, so a party's line is one row below
                   ' its HQtr.
                   Dim r As Integer = win.FindRow(0, "ANDHERI")
                   ' 10 x 5 - 2 of CIPLA and 4 x 20 of SUN sold to ALPHA
                   Assert.Equal({"ALPHA MEDICALS", "48.00", "80.00", "128.00"}, win.RowCells(r + 1, 4))
                   r = win.FindRow(0, "BORIVALI")
                   ' 6 x 5 transferred and 1 x 20 sold to BETA
                   Assert.Equal({"BETA PHARMA", "30.00", "20.00", "50.00"}, win.RowCells(r + 1, 4))
                   ' G TOTAL adds each column: 48 + 30 = 78.00 and 80 + 20 = 100.00, for 178.00 in
                   ' all.
                   Assert.Equal({"G TOTAL : ", "78.00", "100.00", "178.00"}, win.RowCells(win.FindRow(0, "G TOTAL :"), 4))
                   ' The selection rejected: no report.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   Answer(Of FrmCusparty)(Sub(f) f.cmdReject.PerformClick())
                   Assert.Null(New ReportEssReport2Net().SK_SaleReportCompHqrPartySuMMary_MAIN(New ReportWindow, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP"))
                   ' SUN's only line to BETA has no discount (Null), so its sum is Null: the cell stays 0.00 and does not take CIPLA's 30.00 before it.
                   db.Exec("update saledetail set discount = null where invno = 'S2'")
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1, 1, 2, 2, 1, 2, 2)
                   Call New ReportEssReport2Net().SK_SaleReportCompHqrPartySuMMary_MAIN(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' BETA's TOTAL falls to 30.00, which is the CIPLA cell alone.
                   Assert.Equal({"BETA PHARMA", "30.00", "0.00", "30.00"}, win.RowCells(win.FindRow(0, "BORIVALI") + 1, 4))
               End Sub)
    End Sub

End Class
