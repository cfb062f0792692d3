Imports NorneNor

''' <summary>The public helper functions, called with values as a host calls them.</summary>
Public Class HelperFunctionsTests

    ''' <summary>
    ''' These calls run straight on the test thread, with no database and no Ui.Run, so the case
    ''' helpers are expected to work without a connection. Each expectation splits a quantity by a
    ''' case size into whole cases and loose units.
    ''' </summary>
    <Fact>
    Public Sub CaseConversionsSplitAQuantityIntoCasesAndLooseUnits()
        Dim r As New ReportEssReport2Net
        ' 25 units at 12 a case gives 25 \ 12 = 2 cases and 25 Mod 12 = 1 left over, written
        ' "2-1".
        Assert.Equal("2-1", r.CaseConv(12, 25))
        ' An exact multiple keeps its loose part, so 24 gives "2-0" and not "2".
        Assert.Equal("2-0", r.CaseConv(12, 24))
        ' With a third argument of 1 only the case count is expected: 2 cases from 25.
        Assert.Equal("2", r.CaseConv(12, 25, 1))
        ' A third argument of 2 on 24 is expected to give an empty text, since 24 leaves no loose
        ' units.
        Assert.Equal("", r.CaseConv(12, 24, 2))
        ' A case size of 0 is expected to give "0" rather than a division error.
        Assert.Equal("0", r.CaseConv(0, 25))
        Assert.Equal("2-0", r.CaseConvFull(12, 24))
        ' CaseConvFull with a third argument of 2 on 25 gives "1", the single unit left after two
        ' cases of 12.
        Assert.Equal("1", r.CaseConvFull(12, 25, 2))
        ' A quantity of 0 gives "0", not "0-0".
        Assert.Equal("0", r.CaseConvFull(12, 0))
        ' A fractional case size is rounded to a whole number first: 11.6 counts as 12.
        Assert.Equal("2-1", r.CaseConv_g170318(11.6, 25))
        ' A negative case size gives "0", even in the cases-only mode.
        Assert.Equal("0", r.CaseConv_g170318(-1, 25, 1))
    End Sub

    ''' <summary>
    ''' Values are passed both as Doubles and as boxed texts. A text that is a number is formatted
    ''' like that number, and a text that is not a number comes out as 0.00.
    ''' </summary>
    <Fact>
    Public Sub DecimalFormatsShowTwoPlacesOrUpToEight()
        Dim db As New TestDb
        db.Exec("insert into parameter(decimalupto) values(4);")
        Ui.Run(Sub()
                   ' The global connection is opened on the test file inside the Ui.Run body and
                   ' closed at its end. The helper therefore runs with that connection open, on
                   ' the same UI thread that opened it, with the one parameter row inserted above.
                   SK_ModGlobal.G_con.Open(db.ConnectionString)
                   Dim r As New ReportEssReport2Net
                   ' 3.1 is padded to two places, giving "3.10".
                   Assert.Equal("3.10", r.DecimalUpto24Num(3.1))
                   ' Nine decimal places come back as seven, rounded: 1.123456789 becomes
                   ' 1.1234568.
                   Assert.Equal("1.1234568", r.DecimalUpto24Num(1.123456789))
                   ' A numeric text is treated as its number: "7" gives "7.00".
                   Assert.Equal("7.00", r.DecimalUpto24Num(CObj("7")))
                   ' A text that is not a number gives "0.00" instead of an error.
                   Assert.Equal("0.00", r.DecimalUpto24Num(CObj("abc")))
                   SK_ModGlobal.G_con.Close()
               End Sub)
    End Sub

    ''' <summary>
    ''' These are pure helpers, run on the test thread without a database.
    ''' </summary>
    <Fact>
    Public Sub ListHelpersAddAMonthOnceAndFindAString()
        Dim r As New ReportEssReport2Net
        ' An empty list gets just the month, with no leading comma.
        Assert.Equal("4", r.AddMonthToList("4", ""))
        ' A new month is appended after a comma.
        Assert.Equal("4,5", r.AddMonthToList("5", "4"))
        ' A month already in the list is not added a second time, so the list comes back
        ' unchanged.
        Assert.Equal("4,5", r.AddMonthToList("4", "4,5"))
        ' A match is reported as its zero-based index in text form: "B" sits at index 1.
        Assert.Equal("1", r.MR_Searchstr(New String() {"A", "B"}, "B"))
        ' A string that is not in the array gives "0".
        Assert.Equal("0", r.MR_Searchstr(New String() {"A", "B"}, "C"))
        ' setUseDateInDMY returns 0 and sets SK_ModGlobal.UseDateInDMY. That flag is a module
        ' field, so it stays set for any later test in the same process.
        Assert.Equal(0, r.setUseDateInDMY(True))
        Assert.True(SK_ModGlobal.UseDateInDMY)
    End Sub

    ''' <summary>
    ''' BatchName takes the connection string as an argument, so no global connection is opened
    ''' here.
    ''' </summary>
    <Fact>
    Public Sub BatchCaptionComesFromTheParameterTableOrDefaults()
        Dim db As New TestDb
        ' A Null batchprintname makes the caption fall back to "BATCH".
        db.Exec("insert into parameter(batchprintname) values(null);")
        Ui.Run(Sub()
                   Dim r As New ReportEssReport2Net
                   Assert.Equal("BATCH", r.BatchName(db.ConnectionString))
                   ' The update lands between the two calls. The second result shows that the
                   ' caption is read from the table on each call and not kept from the first call.
                   db.Exec("update parameter set batchprintname = 'LOT NO';")
                   Assert.Equal("LOT NO", r.BatchName(db.ConnectionString))
               End Sub)
    End Sub

    ''' <summary>
    ''' SK_IntCodeString is given the wanted column, the key column, the key as text, the table and
    ''' the connection string.
    ''' </summary>
    <Fact>
    Public Sub CodeLookupReturnsTheTextOfTheMatchingRowOrNothing()
        Dim db As New TestDb
        db.Exec("insert into party(pcode, pname) values(4, 'ALPHA MEDICALS');" &
                "insert into party(pcode, pname) values(9, 'BETA PHARMA');")
        Ui.Run(Sub()
                   Dim r As New ReportEssReport2Net
                   Assert.Equal("BETA PHARMA", r.SK_IntCodeString("pname", "pcode", "9", "party", db.ConnectionString))
                   ' No party has code 5, so the lookup gives Nothing rather than an empty text.
                   Assert.Null(r.SK_IntCodeString("pname", "pcode", "5", "party", db.ConnectionString))
               End Sub)
    End Sub

    <Fact>
    Public Sub UserLogRowLandsInTheUserLogFileBesideTheMainOne()
        Dim db As New TestDb
        ' The log file is a byte copy of the freshly made database, so it has the same tables,
        ' USERLOG among them. The method is expected to find it in the main file's folder under
        ' this name.
        Dim logfile As String = IO.Path.Combine(IO.Path.GetDirectoryName(db.FilePath), "pmsurtest.accdb")
        IO.File.Copy(db.FilePath, logfile)
        Dim logdb As TestDb = TestDb.Open(logfile)
        Ui.Run(Sub()
                   Dim r As New ReportEssReport2Net
                   ' Forward slashes in the connection string are turned into backslashes before
                   ' the call.
                   Dim constring As String = db.ConnectionString.Replace("/", "\")
                   ' A result of 1 reports that a row was written. The user text of two spaces is
                   ' stored as "NA".
                   Assert.Equal(1, r.WriteUserlog("Sale Report", "S-12", constring, "  "))
                   ' The row's user, report type and record number are read back from the log
                   ' file, joined with "|" by SQLite's || operator.
                   Assert.Equal("NA|Sale Report|S-12", logdb.Scalar("select Username || '|' || Rtype || '|' || Recno from USERLOG"))
                   ' The main file's USERLOG stays empty, so the row goes only to the log file.
                   ' SQLite returns count(*) as a 64-bit integer, hence 0L.
                   Assert.Equal(0L, db.Scalar("select count(*) from USERLOG"))
                   ' A log file that cannot be opened gives 0 instead of an exception.
                   Assert.Equal(0, r.WriteUserlog("Sale Report", "S-12", "Data Source=\nowhere\pmsx.accdb", "OP"))
               End Sub)
    End Sub

    ''' <summary>
    ''' Neither call takes a connection argument. Both read through Module1.AdoConnectionString,
    ''' which is set before the first call.
    ''' </summary>
    <Fact>
    Public Sub PharmaRetailCheckAndStripTabletSplit()
        Dim db As New TestDb
        ' Product 7 has pack sizes of 10 and 1, and product 8 has none.
        db.Exec("insert into company(sectorid) values(5);" &
                "insert into product(pno1, pack1, pack2) values(7, 10, 1);" &
                "insert into product(pno1) values(8);")
        Ui.Run(Sub()
                   Dim r As New ReportEssReport2Net
                   Module1.AdoConnectionString = db.ConnectionString
                   ' Sector 5 in the company row is expected to count as pharma retail, giving 1.
                   Assert.Equal(1, r.pmsCheckPharmaRetail())
                   ' 2.5 packs of 10 are 2 whole packs plus 0.5 x 10 = 5 loose, written "2-5".
                   Assert.Equal("2-5", r.pmsStockChangeWithStripAndTAb(7, 2.5))
                   ' No pack sizes: the stock shows as whole packs.
                   Assert.Equal("3-0", r.pmsStockChangeWithStripAndTAb(8, 3))
                   ' The sector changes between calls, which shows the company row is read again
                   ' on each call.
                   db.Exec("update company set sectorid = 1;")
                   ' Sector 1 is not pharma retail, so the result is 0.
                   Assert.Equal(0, r.pmsCheckPharmaRetail())
               End Sub)
    End Sub

    ''' <summary>
    ''' The tests pass the tax plan name as text in TaxCal's seventh argument, the account to report
    ''' in the ninth (0 takes every row of the plan), and a discount amount in the tenth. The result
    ''' is converted with CDbl before comparing.
    ''' </summary>
    <Fact>
    Public Sub TaxOfALineComesFromItsTaxPlanRows()
        ' Both plan rows have calculateon '1', taxonrate 1 and taxonfree 0. Their orderby values
        ' '1' and '2' set which tax is taken first.
        Dim db As New TestDb
        ' Plan "5": 5% booked to account 11, then 2% to account 12 on the line plus the first tax.
        db.Exec("insert into taxplan(taxname, orderby, account, taxsur, afterbefore, taxonrate, taxonfree, calculateon, lessperonamt, percent) values('5', '1', 11, 1, 1, 1, 0, '1', 0, 5);" &
                "insert into taxplan(taxname, orderby, account, taxsur, afterbefore, taxonrate, taxonfree, calculateon, lessperonamt, percent) values('5', '2', 12, 1, 1, 1, 0, '1', 0, 2);")
        Ui.Run(Sub()
                   Dim r As New ReportEssReport2Net
                   Dim cs As String = db.ConnectionString
                   ' 10 (+2 free, not taxed) at 10.00 = 100.00: 5% = 5.00, then 2% of 105.00 = 2.10.
                   Assert.Equal(7.1, CDbl(r.TaxCal(cs, 10, 12, 10, 2, 0, "5", 0, 0, 0, 0)), 6)
                   ' Asking for account 12 returns only the second row's share: 2% of 105.00 =
                   ' 2.10.
                   Assert.Equal(2.1, CDbl(r.TaxCal(cs, 10, 12, 10, 2, 0, "5", 0, 12, 0, 0)), 6)
                   ' A discount amount of 20.00: 5% of 80.00 = 4.00, then 2% of 104.00 - 20.00 = 1.68.
                   Assert.Equal(5.68, CDbl(r.TaxCal(cs, 10, 12, 10, 2, 0, "5", 0, 0, 20, 0)), 6)
                   ' An account the plan does not book to, or a plan with no rows, gives 0.
                   Assert.Equal(0.0, CDbl(r.TaxCal(cs, 10, 12, 10, 2, 0, "5", 0, 99, 0, 0)))
                   Assert.Equal(0.0, CDbl(r.TaxCal(cs, 10, 12, 10, 2, 0, "18", 0, 0, 0, 0)))
               End Sub)
    End Sub

    ''' <summary>
    ''' ReturnBalance takes a party code, a cutoff date and the connection string. The expected
    ''' values show that movements dated on the cutoff day itself are left out.
    ''' </summary>
    <Fact>
    Public Sub LedgerBalanceIsOpeningPlusDebitsLessCreditsBeforeTheDate()
        Dim db As New TestDb
        ' Party 10 opens on the debit side and party 20 on the credit side. Their movements are
        ' spread over the sale, purchase, money and voucher tables and their detail rows. The
        ' company year starts on 2024-04-01.
        db.Exec("insert into company(yearfrom, yearto) values('2024-04-01 00:00:00', '2025-03-31 00:00:00');" &
                "insert into party(pcode, pname, accounttype, dropening, cropening) values(10, 'ALPHA MEDICALS', 1, 100, 0);" &
                "insert into party(pcode, pname, accounttype, dropening, cropening) values(20, 'BETA PHARMA', 2, 0, 200);" &
                "insert into sale(invno, invdate, pcode, gross) values('S1', '2024-05-10 00:00:00', 10, 50);" &
                "insert into sale(invno, invdate, pcode, gross) values('S2', '2024-06-01 00:00:00', 10, 999);" &
                "insert into purchase(sno, sdate, pcode, invamt) values('P1', '2024-05-11 00:00:00', 10, 30);" &
                "insert into purchase(sno, sdate, pcode, invamt) values('P2', '2024-05-11 00:00:00', 20, 40);" &
                "insert into money(mno, mdate) values('M1', '2024-05-12 00:00:00');" &
                "insert into moneydetail(mno, pcode, cramount, dramount) values('M1', 10, 20, 0);" &
                "insert into voucher(mno, mdate) values('V1', '2024-05-13 00:00:00');" &
                "insert into voucherdetail(mno, pcode, cramount, dramount) values('V1', 10, 0, 5);")
        ' Date literals in #...# are always month/day/year in VB, whatever the en-GB culture of
        ' the UI thread, so #6/1/2024# is 1 June.
        Ui.Run(Sub()
                   Dim r As New ReportEssReport2Net
                   Dim cs As String = db.ConnectionString
                   ' Up to 31/05: 100.00 + sale 50.00 + voucher 5.00 - purchase 30.00 - receipt 20.00 (the sale of 01/06 is out).
                   Assert.Equal(105.0, CDbl(r.ReturnBalance(10, #6/1/2024#, cs)))
                   ' A credit balance is negative: opening 200.00 Cr + purchase 40.00.
                   Assert.Equal(-240.0, CDbl(r.ReturnBalance(20, #6/1/2024#, cs)))
                   ' On the year's first day only the opening counts; an unknown party gives nothing.
                   Assert.Equal(100.0, CDbl(r.ReturnBalance(10, #4/1/2024#, cs)))
                   Assert.Null(r.ReturnBalance(77, #6/1/2024#, cs))
                   ' Account 4 carries the opening stock at purchase rate: 10 with no free quantity (Null) at 5.00.
                   db.Exec("insert into party(pcode, pname, accounttype, dropening, cropening) values(4, 'STOCK', 3, 0, 0);" &
                           "insert into prodstockopening(pno1, quantity, quantityfree, purchaserate) values(1, 10, null, 5);")
                   ' The stock rows are added inside the body, after the earlier calls. The
                   ' expected 50.00 shows that a Null free quantity counts as none instead of
                   ' voiding the sum.
                   Assert.Equal(50.0, CDbl(r.ReturnBalance(4, #4/1/2024#, cs)))
               End Sub)
    End Sub

    ''' <summary>
    ''' The fourth argument picks the part returned. 1 gives opening plus movement, 50.00 + 20.00 -
    ''' 16.00 = 54.00. 2 gives the inward value and 3 the outward value as a negative. Left out, it
    ''' gives the movement alone.
    ''' </summary>
    <Fact>
    Public Sub StockValueTotalsOpeningInwardAndOutward()
        Dim db As New TestDb
        ' The opening's 2 free units carry no value (10 x 5.00, not 12 x 5.00). The June sale of
        ' 50 falls outside May.
        db.Exec("insert into product(pno1, pname) values(1, 'AMOXY 250');" &
                "insert into prodstockopening(pno1, quantity, quantityfree, purchaserate) values(1, 10, 2, 5);" &
                "insert into purchase(sno, sdate) values('P1', '2024-05-10 00:00:00');" &
                "insert into purchasedetail(sno, pno1, qtybilled, purchaserate) values('P1', 1, 4, 5);" &
                "insert into sale(invno, invdate) values('S1', '2024-05-12 00:00:00');" &
                "insert into saledetail(invno, pno1, quantity, rate) values('S1', 1, 2, 8);" &
                "insert into sale(invno, invdate) values('S2', '2024-06-12 00:00:00');" &
                "insert into saledetail(invno, pno1, quantity, rate) values('S2', 1, 50, 8);")
        Ui.Run(Sub()
                   Dim r As New ReportEssReport2Net
                   Dim cs As String = db.ConnectionString
                   ' May: opening 10 x 5.00 = 50.00, purchase 4 x 5.00 = 20.00, sale 2 x 8.00 = 16.00.
                   Assert.Equal(54.0, CDbl(r.ReturnOpeningStockValueTotal(cs, #5/1/2024#, #5/31/2024#, 1)))
                   ' The inward value is the purchase alone: 4 x 5.00.
                   Assert.Equal(20.0, CDbl(r.ReturnOpeningStockValueTotal(cs, #5/1/2024#, #5/31/2024#, 2)))
                   ' The outward value comes back negative and is valued at the sale rate: -(2 x
                   ' 8.00).
                   Assert.Equal(-16.0, CDbl(r.ReturnOpeningStockValueTotal(cs, #5/1/2024#, #5/31/2024#, 3)))
                   ' With no fourth argument only the period's movement is returned, 20.00 -
                   ' 16.00, without the opening.
                   Assert.Equal(4.0, CDbl(r.ReturnOpeningStockValueTotal(cs, #5/1/2024#, #5/31/2024#)))
                   ' A reversed range gives the opening value alone.
                   Assert.Equal(50.0, CDbl(r.ReturnOpeningStockValueTotal(cs, #5/31/2024#, #5/1/2024#, 1)))
               End Sub)
    End Sub

    ''' <summary>
    ''' Parties 8 to 11 stand for round off, discount, freight and a 5% tax. Besides their own money
    ''' rows, each picks up the matching columns of the sale, purchase and credit bills in the
    ''' period. A side of 1 asks for the debit total and 2 for the credit total, as text with two
    ''' decimals.
    ''' </summary>
    <Fact>
    Public Sub PartyTotalsOfRoundOffDiscountFreightAndTaxForAPeriod()
        Dim db As New TestDb
        ' Sale and purchase bills carry both signs in each column, so the expectations show which
        ' side each sign lands on. A negative sale round off adds to the debit side, and a
        ' positive one adds to the credit side.
        db.Exec("insert into company(yearfrom, yearto) values('2024-04-01 00:00:00', '2025-03-31 00:00:00');" &
                "insert into party(pcode, pname, dropening, cropening, yearfrom) values(8, 'ROUNDED OFF', 0, 0, '2024-04-01 00:00:00');" &
                "insert into party(pcode, pname, dropening, cropening, yearfrom) values(9, 'DISCOUNT', 0, 0, '2024-04-01 00:00:00');" &
                "insert into party(pcode, pname, dropening, cropening, yearfrom) values(10, 'FREIGHT', 100, 0, '2024-04-01 00:00:00');" &
                "insert into party(pcode, pname, dropening, cropening, yearfrom) values(11, 'VAT 5%', 0, 0, '2024-04-01 00:00:00');" &
                "insert into taxplan(taxname, orderby, account, taxsur, afterbefore, taxonrate, taxonfree, calculateon, lessperonamt, percent) values('5', '1', 11, 1, 1, 1, 0, '1', 0, 5);" &
                "insert into money(mno, mdate) values('M1', '2024-05-10 00:00:00');" &
                "insert into moneydetail(mno, pcode, dramount, cramount) values('M1', 8, 10, 0);" &
                "insert into moneydetail(mno, pcode, dramount, cramount) values('M1', 8, 0, 3);" &
                "insert into moneydetail(mno, pcode, dramount, cramount) values('M1', 9, 15, 0);" &
                "insert into moneydetail(mno, pcode, dramount, cramount) values('M1', 10, 100, 0);" &
                "insert into moneydetail(mno, pcode, dramount, cramount) values('M1', 11, 0, 100);" &
                "insert into sale(invno, invdate, roundedoff, cashdiscount, frieght) values('S1', '2024-05-12 00:00:00', -0.2, 100, -15);" &
                "insert into sale(invno, invdate, roundedoff, cashdiscount, frieght) values('S2', '2024-05-13 00:00:00', 0.15, -5, 30);" &
                "insert into saledetail(invno, pno1, quantity, freequantity, rate, mrp, orgmrp, discountper, disfornet, discountrs, taxper) values('S1', 1, 10, 0, 10, 12, 0, 0, 0, 0, 5);" &
                "insert into purchase(sno, sdate, roundedoff, cashdiscountamount, frieght) values('P1', '2024-05-14 00:00:00', 0.3, -40, 40);" &
                "insert into purchase(sno, sdate, roundedoff, cashdiscountamount, frieght) values('P2', '2024-05-15 00:00:00', -0.25, 12, -6);" &
                "insert into purchasedetail(sno, pno1, qtybilled, qtyfree, purchaserate, mrp, orgmrp, discountper, excise, cstsuffered, taxper) values('P1', 1, 5, 0, 20, 24, 0, 0, 0, 0, 5);" &
                "insert into credit(creditno, creditdate, roundedoff, freight, cashdiscountamt, postinginaccount) values('C1', '2024-05-16 00:00:00', 0.4, 0, 0, 1);")
        Ui.Run(Sub()
                   Dim r As New ReportEssReport2Net
                   Dim cs As String = db.ConnectionString
                   ' The whole period lies inside the company year that starts on 2024-04-01, and
                   ' every dated row falls in May.
                   Dim d1 As Date = #5/1/2024#, d2 As Date = #5/31/2024#
                   ' Round off (8), Dr: 10.00 paid + credit 0.40 + purchase 0.30 - sale -0.20; Cr: purchase -0.25 - (3.00 + sale 0.15).
                   Assert.Equal("10.90", r.ReturnRound(cs, 8, d1, d2, 1))
                   ' The credit total comes back negated, so credits of 3.40 read "-3.40".
                   Assert.Equal("-3.40", r.ReturnRound(cs, 8, d1, d2, 2))
                   ' Discount (9), Dr: 15.00 + sale 100.00 - purchase -40.00; Cr: sale -5.00 - purchase 12.00.
                   Assert.Equal("155.00", r.ReturnDiscount(cs, 9, d1, d2, 1))
                   ' For discounts, the sale's cashdiscount column and the purchase's
                   ' cashdiscountamount column are the ones read.
                   Assert.Equal("-17.00", r.ReturnDiscount(cs, 9, d1, d2, 2))
                   ' Freight (10), Dr: 100.00 + purchase 40.00 - sale -15.00; Cr: purchase -6.00 - sale 30.00.
                   Assert.Equal("155.00", r.ReturnFreight(cs, 10, d1, d2, 1))
                   ' The sale and purchase frieght columns feed the freight account.
                   Assert.Equal("-36.00", r.ReturnFreight(cs, 10, d1, d2, 2))
                   ' Tax (11), Dr: 5% of purchase 5 x 20.00; Cr: -(100.00 paid + 5% of sale 10 x 10.00).
                   Assert.Equal("5.00", r.ReturnTax(cs, 11, d1, d2, 1))
                   ' No tax amount is stored on the bills. The expected 5.00 is 5% of the purchase
                   ' line's 5 x 20.00, which is the rate of plan '5', and that plan's account is
                   ' 11.
                   Assert.Equal("-105.00", r.ReturnTax(cs, 11, d1, d2, 2))
                   ' Freight balance: opening 100.00 + 100.00 + purchases 34.00 - sales 15.00; before the year, the opening alone.
                   Assert.Equal("219.00", r.ReturnFreightBalance(cs, 10, d1, d2))
                   ' A period wholly before the year gives the opening balance alone, 100.00.
                   Assert.Equal("100.00", r.ReturnFreightBalance(cs, 10, #3/1/2024#, #3/31/2024#))
                   ' A period starting before the year gives the number 0; an unknown party gives nothing.
                   Assert.Equal(0.0, r.ReturnRound(cs, 8, #3/1/2024#, d2, 1))
                   Assert.Null(r.ReturnDiscount(cs, 77, d1, d2, 1))
                   ' A sale line with no rupee discount (Null) adds its own tax, 5% of 2 x 10.00, not the previous line's.
                   db.Exec("insert into saledetail(invno, pno1, quantity, freequantity, rate, mrp, orgmrp, discountper, disfornet, discountrs, taxper) values('S2', 1, 2, 0, 10, 12, 0, 0, 0, null, 5);")
                   Assert.Equal("-106.00", r.ReturnTax(cs, 11, d1, d2, 2))
               End Sub)
    End Sub

    ''' <summary>
    ''' The bills here are a transfer-in, a credit note and a debit note, all with postinginaccount
    ''' 1. The M1 payment is dated in April, before the May period, so only the balance function
    ''' picks it up.
    ''' </summary>
    <Fact>
    Public Sub PartyTotalsTakeTheirOwnColumnsForTheirOwnAccountFromTheYearStart()
        Dim db As New TestDb
        db.Exec("insert into company(yearfrom, yearto) values('2024-04-01 00:00:00', '2025-03-31 00:00:00');" &
                "insert into party(pcode, pname, dropening, cropening, yearfrom) values(9, 'DISCOUNT', 0, 0, '2024-04-01 00:00:00');" &
                "insert into party(pcode, pname, dropening, cropening, yearfrom) values(10, 'FREIGHT', 0, 0, '2024-04-01 00:00:00');" &
                "insert into party(pcode, pname, dropening, cropening, yearfrom) values(11, 'VAT 5%', 0, 0, '2024-04-01 00:00:00');" &
                "insert into party(pcode, pname, dropening, cropening, yearfrom) values(12, 'SUNDRY', 0, 0, '2024-04-01 00:00:00');" &
                "insert into taxplan(taxname, orderby, account, taxsur, afterbefore, taxonrate, taxonfree, calculateon, lessperonamt, percent) values('5', '1', 11, 1, 1, 1, 0, '1', 0, 5);" &
                "insert into money(mno, mdate) values('M1', '2024-04-20 00:00:00');" &
                "insert into moneydetail(mno, pcode, dramount, cramount) values('M1', 10, 50, 0);" &
                "insert into transferin(sno, sdate, cashdiscount, cashdiscountamount, postinginaccount) values('T1', '2024-05-14 00:00:00', 3, -8, 1);" &
                "insert into credit(creditno, creditdate, freight, postinginaccount) values('C1', '2024-05-16 00:00:00', 25, 1);" &
                "insert into debit(creditno, creditdate, postinginaccount) values('D1', '2024-05-18 00:00:00', 1);" &
                "insert into debitdetail(creditno, status, scheme, rate1, rate2, quantity, quantityfree, discountper, mrp, orgmrp, taxtype) values('D1', 'F', '1+1', 10, 0, 10, 0, 0, 12, 0, 5);" &
                "insert into debitdetail(creditno, status, scheme, rate1, rate2, quantity, quantityfree, discountper, mrp, orgmrp, taxtype) values('D1', 'F', NULL, 10, 0, 10, 0, 0, 12, 0, 5);")
        Ui.Run(Sub()
                   Dim r As New ReportEssReport2Net
                   Dim cs As String = db.ConnectionString
                   Dim d1 As Date = #5/1/2024#, d2 As Date = #5/31/2024#
                   ' Discount (9), Dr: less the transfer-in discount amount -8.00 (not its cashdiscount column).
                   Assert.Equal("8.00", r.ReturnDiscount(cs, 9, d1, d2, 1))
                   ' Freight (10) takes the credit-note freight 25.00; another account takes none of it.
                   Assert.Equal("25.00", r.ReturnFreight(cs, 10, d1, d2, 1))
                   Assert.Equal("0.00", r.ReturnFreight(cs, 12, d1, d2, 1))
                   ' The transfer-in discount goes to account 9 only, so account 12 gets 0.00.
                   Assert.Equal("0.00", r.ReturnDiscount(cs, 12, d1, d2, 1))
                   ' Freight balance: the April payment 50.00 counts from the year start, + credit 25.00.
                   Assert.Equal("75.00", r.ReturnFreightBalance(cs, 10, d1, d2))
                   ' Account 12 has a zero opening and no movements, so its balance is 0.00.
                   Assert.Equal("0.00", r.ReturnFreightBalance(cs, 12, d1, d2))
                   ' Tax (11), Cr: debit note with scheme 1+1 at 10.00 x 10 = 50.00 -> 2.50; the next line has no scheme: 100.00 -> 5.00.
                   Assert.Equal("-7.50", r.ReturnTax(cs, 11, d1, d2, 2))
               End Sub)
    End Sub

    ''' <summary>
    ''' ReturnOpeningStockGodown gives one godown's stock at the start of the given day: its opening
    ''' plus the moves dated before that day.
    ''' </summary>
    <Fact>
    Public Sub GodownOpeningStockCountsMovesUpToTheDayBefore()
        Dim db As New TestDb
        ' Opening quantities include the free units, so MAIN starts at 10 + 2 = 12. The transfer
        ' of 4 on 09/04 moves stock from MAIN to SIDE.
        db.Exec("insert into company(yearfrom, yearto) values('2024-04-01 00:00:00', '2025-03-31 00:00:00');" &
                "insert into prodstockopening(pno1, godownname, quantity, quantityfree) values(1, 'MAIN', 10, 2);" &
                "insert into prodstockopening(pno1, godownname, quantity, quantityfree) values(1, 'SIDE', 5, 0);" &
                "insert into purchase(sno, sdate) values('P1', '2024-04-05 00:00:00');" &
                "insert into purchasedetail(sno, pno1, qtybilled, qtyfree, qtyrepl, godownname) values('P1', 1, 20, 0, 0, 'MAIN');" &
                "insert into sale(invno, invdate) values('S1', '2024-04-08 00:00:00');" &
                "insert into saledetail(invno, pno1, quantity, freequantity, repqty, godownname) values('S1', 1, 5, 1, 0, 'MAIN');" &
                "insert into sale(invno, invdate) values('S2', '2024-04-10 00:00:00');" &
                "insert into saledetail(invno, pno1, quantity, freequantity, repqty, godownname) values('S2', 1, 3, 0, 0, 'MAIN');" &
                "insert into stocktransfer(transferno, sdate, pno1, fromgno, togno, quantity) values('1', '2024-04-09 00:00:00', 1, 'MAIN', 'SIDE', 4);")
        Ui.Run(Sub()
                   Dim r As New ReportEssReport2Net
                   Dim cs As String = db.ConnectionString
                   ' MAIN on 10/04: 12 + purchase 20 - sale 6 - moved out 4 (the sale of 10/04 is not yet counted).
                   Assert.Equal(22.0, CDbl(r.ReturnOpeningStockGodown(cs, 1, #4/10/2024#, "MAIN")))
                   ' SIDE on 10/04 is its opening 5 plus the 4 moved in from MAIN, giving 9.
                   Assert.Equal(9.0, CDbl(r.ReturnOpeningStockGodown(cs, 1, #4/10/2024#, "SIDE")))
                   ' On the year's first day, the opening stock alone.
                   Assert.Equal(12.0, CDbl(r.ReturnOpeningStockGodown(cs, 1, #4/1/2024#, "MAIN")))
                   ' A MAIN sale line of 2 with no free or replacement quantity (Null) is taken off too.
                   db.Exec("insert into saledetail(invno, pno1, quantity, freequantity, repqty, godownname) values('S1', 1, 2, null, null, 'MAIN');")
                   ' 22 - 2 = 20, so Null free and replacement quantities count as 0 instead of
                   ' voiding the line.
                   Assert.Equal(20.0, CDbl(r.ReturnOpeningStockGodown(cs, 1, #4/10/2024#, "MAIN")))
               End Sub)
    End Sub

    ''' <summary>
    ''' RG_ReturnNoCase takes a prefix and a bill number joined by "-". SAL reads saledetail and PUR
    ''' reads purchasedetail.
    ''' </summary>
    <Fact>
    Public Sub CasesOfAnInvoiceAreReadFromTheDetailTableItsPrefixNames()
        Dim db As New TestDb
        ' Only detail rows exist, keyed by invno and sno, with no sale or purchase header rows.
        ' The products hold case sizes of 12 and 10 in noofcase.
        db.Exec("insert into product(pno1, pname, noofcase) values(1, 'AMOXY 250', 12);" &
                "insert into product(pno1, pname, noofcase) values(2, 'PARACET 500', 10);" &
                "insert into saledetail(invno, pno1, quantity, freequantity) values('S1', 1, 20, 5);" &
                "insert into saledetail(invno, pno1, quantity, freequantity) values('S1', 2, 7, 0);" &
                "insert into purchasedetail(sno, pno1, qtybilled, qtyfree) values('P1', 1, 24, null);")
        Ui.Run(Sub()
                   Dim r As New ReportEssReport2Net
                   ' Sale S1: AMOXY 25 = 2 cases + 1, PARACET 7 loose: 2 cases and 8 units. Purchase P1 has no free quantity (Null).
                   Assert.Equal("2-8", r.RG_ReturnNoCase("SAL-S1", db.ConnectionString))
                   ' 24 units at 12 a case make 2 cases with nothing loose.
                   Assert.Equal("2-0", r.RG_ReturnNoCase("PUR-P1", db.ConnectionString))
                   ' An unknown prefix gives Nothing.
                   Assert.Null(r.RG_ReturnNoCase("XYZ-1", db.ConnectionString))
               End Sub)
    End Sub

    ''' <summary>
    ''' nk_ReturnInterenst is given the bill, the date to reckon to, the due date, the amount, a
    ''' yearly rate in percent, 1 for simple or 2 for compound interest, then 0 and the connection.
    ''' It answers with the text "total::interest".
    ''' </summary>
    <Fact>
    Public Sub SaleBillInterestRunsFromTheDueDateAndStepsAtEachPayment()
        Dim db As New TestDb
        ' Receipts reach a bill through adjustvalue rows: tono holds the bill, fromno the receipt,
        ' with type 15 and totype 'Distribution'. The step date is the receipt's mdate in the
        ' money table.
        db.Exec("insert into adjustvalue(tono, totype, type, fromno, amount) values('S1', 'Distribution', 15, 'M1', 4000);" &
                "insert into money(mno, mdate) values('M1', '2024-06-13 00:00:00');" &
                "insert into adjustvalue(tono, totype, type, fromno, amount) values('S3', 'Distribution', 15, 'M3', 4000);" &
                "insert into money(mno, mdate) values('M3', '2024-03-20 00:00:00');")
        Ui.Run(Sub()
                   Dim r As New ReportEssReport2Net
                   ' Days run over a 365-day year: 10000.00 x 12% x 73 / 365 = 240.00. The text
                   ' before "::" is what stays owed, 10000 - 4000 + 384 = 6384, written without
                   ' decimals.
                   Dim cs As String = db.ConnectionString
                   ' 10000.00 at 12% from 01/04: 73 days to the payment of 4000.00 = 240.00, then 73 days on 6000.00 = 144.00.
                   Assert.Equal("6384::384.00", r.nk_ReturnInterenst("S1", #8/25/2024#, #4/1/2024#, 10000, 12, 1, 0, cs))
                   ' No payment: simple 73 days = 240.00; compound 25% for 365 days = 2500.00.
                   Assert.Equal("10240::240.00", r.nk_ReturnInterenst("S2", #6/13/2024#, #4/1/2024#, 10000, 12, 1, 0, cs))
                   ' From 01/04/2024 to 01/04/2025 is 365 days, so the whole yearly rate applies.
                   Assert.Equal("12500::2500.00", r.nk_ReturnInterenst("S2", #4/1/2025#, #4/1/2024#, 10000, 25, 2, 0, cs))
                   ' Compound: 500.00 to the payment goes into the principal once, 6500.00 then earns 325.00.
                   Assert.Equal("6825::825.00", r.nk_ReturnInterenst("S1", #8/25/2024#, #4/1/2024#, 10000, 25, 2, 0, cs))
                   ' S3 was paid in part before its due date: the 6000.00 left earns 144.00 over 73 days.
                   Assert.Equal("6144::144.00", r.nk_ReturnInterenst("S3", #6/13/2024#, #4/1/2024#, 6000, 12, 1, 0, cs))
               End Sub)
    End Sub

    ''' <summary>
    ''' nk_RetuRNPURINST takes the same arguments as the sale version but returns the interest as a
    ''' Double. Its eighth argument receives the total owed.
    ''' </summary>
    <Fact>
    Public Sub PurchaseBillInterestRunsFromTheDueDateAndStepsAtEachPayment()
        Dim db As New TestDb
        ' Purchase payments are adjustvalue rows of type 4 from vouchers and of type 11 from debit
        ' notes. Their dates come from voucher.mdate and debit.creditdate. The same voucher, V1,
        ' pays both P1 and P3.
        db.Exec("insert into adjustvalue(tono, totype, type, fromno, amount) values('P1', 'Purchase', 4, 'V1', 4000);" &
                "insert into voucher(mno, mdate) values('V1', '2024-06-13 00:00:00');" &
                "insert into adjustvalue(tono, totype, type, fromno, amount) values('P3', 'Purchase', 4, 'V1', 4000);" &
                "insert into adjustvalue(tono, totype, type, fromno, amount) values('P3', 'Purchase', 11, 'D1', 2000);" &
                "insert into debit(creditno, creditdate) values('D1', '2024-03-20 00:00:00');")
        Ui.Run(Sub()
                   Dim r As New ReportEssReport2Net
                   Dim cs As String = db.ConnectionString
                   ' 10000.00 at 18% from 01/04: 73 days to the payment of 4000.00 = 360.00, then 73 days on 6000.00 = 216.00.
                   Assert.Equal(576.0, r.nk_RetuRNPURINST("P1", #8/25/2024#, #4/1/2024#, 10000, 18, 1, 0, cs))
                   ' 68 days on the 6000.00 left give 201.21, kept to the paisa: 561.21.
                   Assert.Equal(561.21, r.nk_RetuRNPURINST("P1", #8/20/2024#, #4/1/2024#, 10000, 18, 1, 0, cs))
                   ' No payment: simple 73 days = 360.00; compound 25% for 365 days = 2500.00.
                   Assert.Equal(360.0, r.nk_RetuRNPURINST("P2", #6/13/2024#, #4/1/2024#, 10000, 18, 1, 0, cs))
                   Assert.Equal(2500.0, r.nk_RetuRNPURINST("P2", #4/1/2025#, #4/1/2024#, 10000, 25, 2, 0, cs))
                   ' Compound: 500.00 to the payment goes into the principal once, 6500.00 then earns 325.00; the total owed is 6825.00.
                   Dim total As Object = 0
                   ' total is a variable, so the call can write the amount owed into it. The
                   ' literal 0 passed in the other calls receives nothing.
                   Assert.Equal(825.0, r.nk_RetuRNPURINST("P1", #8/25/2024#, #4/1/2024#, 10000, 25, 2, total, cs))
                   ' 10000 + 500 - 4000 = 6500, then 6500 + 325 = 6825, boxed as a Double.
                   Assert.Equal(6825.0, total)
                   ' A debit note of 2000.00 before the due date, adjusted after the payment, comes off first: 8000.00 earns 400.00 to the payment, 4400.00 then 220.00.
                   Assert.Equal(620.0, r.nk_RetuRNPURINST("P3", #8/25/2024#, #4/1/2024#, 10000, 25, 2, 0, cs))
               End Sub)
    End Sub

    <Fact>
    Public Sub SalesmanOpeningQuantityAndTheBillsOfACompanyOrder()
        Dim db As New TestDb
        ' Order 5 gives 50 + 5 free to salesman 3 on 05/04. The sale of 100 on S2 belongs to
        ' salesman 4.
        db.Exec("insert into company(yearfrom, yearto) values('2024-04-01 00:00:00', '2025-03-31 00:00:00');" &
                "insert into companyorder(sno, date, salespersonno) values('5', '2024-04-05 00:00:00', 3);" &
                "insert into companyorderdetail(sno, pno1, quantity, free) values('5', 1, 50, 5);" &
                "insert into orderin(sno, date, salespersonno) values('O1', '2024-04-06 00:00:00', 3);" &
                "insert into orderindetail(sno, pno1, quantity, free) values('O1', 1, 10, 0);" &
                "insert into sale(invno, invdate, salespersonno) values('S1', '2024-04-07 00:00:00', 3);" &
                "insert into saledetail(invno, pno1, quantity, freequantity, repqty) values('S1', 1, 8, 0, 0);" &
                "insert into sale(invno, invdate, salespersonno) values('S2', '2024-04-07 00:00:00', 4);" &
                "insert into saledetail(invno, pno1, quantity, freequantity, repqty) values('S2', 1, 100, 0, 0);" &
                "insert into sale(invno, invdate, salespersonno) values('S3', '2024-04-10 00:00:00', 3);" &
                "insert into saledetail(invno, pno1, quantity, freequantity, repqty) values('S3', 1, 7, 0, 0);" &
                "insert into transferout(invno, invdate, salespersonno) values('T1', '2024-04-08 00:00:00', 3);" &
                "insert into transferoutdetail(invno, pno1, quantity, freequantity, repqty) values('T1', 1, 3, 0, 0);" &
                "insert into companyorderbilldetails(invno, sno, type) values('12', '5', 'SALE');" &
                "insert into companyorderbilldetails(invno, sno, type) values('9', '5', 'SALE');" &
                "insert into companyorderbilldetails(invno, sno, type) values('T3', '6', 'TOUT');")
        Ui.Run(Sub()
                   Dim r As New ReportEssReport2Net
                   Dim cs As String = db.ConnectionString
                   ' Salesman 3 before 10/04: given 55 - returned 10 - sold 8 + transfer out 3 (salesman 4 and 10/04 left out).
                   Assert.Equal(40.0, CDbl(r.Nk_OpennigBalance(#4/10/2024#, "3", "1", cs)))
                   ' A date before the year's start gives 0.
                   Assert.Equal(0.0, CDbl(r.Nk_OpennigBalance(#3/20/2024#, "3", "1", cs)))
                   ' Orders 5 and 6: sale bills 9 and 12 (shortest number first) and transfer T3, in three layouts.
                   Assert.Equal("9,12|:|:|T3", r.Sk_GetCompOrderBilldetails(cs, "'5','6'"))
                   ' Layout 1 joins the two lists with "::".
                   Assert.Equal("9,12::T3", r.Sk_GetCompOrderBilldetails(cs, "'5','6'", 1))
                   ' Layout 2 shows only the first and the last bill, as "9 To T3".
                   Assert.Equal("9 To T3", r.Sk_GetCompOrderBilldetails(cs, "'5','6'", 2))
                   ' An order with no bills gives Nothing.
                   Assert.Null(r.Sk_GetCompOrderBilldetails(cs, "'7'"))
               End Sub)
    End Sub

    ''' <summary>
    ''' Neither function takes dates. Both read the period from Module1.ReportFromDate and
    ''' Module1.EndDate, which are set just before the calls. The table, the summed expression and
    ''' the date column are passed as texts.
    ''' </summary>
    <Fact>
    Public Sub PurchaseAndTransferInSumsForAProductFromOneSupplier()
        Dim db As New TestDb
        ' Supplier 21's P2 and supplier 20's July purchase P3 are the rows that must be left out.
        db.Exec("insert into purchase(sno, sdate, pcode) values('P1', '2024-05-10 00:00:00', 20);" &
                "insert into purchasedetail(sno, pno1, batchno, qtybilled) values('P1', 1, 'B1', 10);" &
                "insert into purchasedetail(sno, pno1, batchno, qtybilled) values('P1', 1, 'B2', 5);" &
                "insert into purchase(sno, sdate, pcode) values('P2', '2024-05-10 00:00:00', 21);" &
                "insert into purchasedetail(sno, pno1, batchno, qtybilled) values('P2', 1, 'B1', 100);" &
                "insert into purchase(sno, sdate, pcode) values('P3', '2024-07-01 00:00:00', 20);" &
                "insert into purchasedetail(sno, pno1, batchno, qtybilled) values('P3', 1, 'B1', 50);" &
                "insert into transferin(sno, sdate, pcode) values('T1', '2024-05-12 00:00:00', 20);" &
                "insert into transferindetail(sno, pno1, batchno, qtybilled) values('T1', 1, 'B1', 7);")
        Ui.Run(Sub()
                   Dim r As New ReportEssReport2Net
                   Dim cs As String = db.ConnectionString
                   Module1.ReportFromDate = #5/1/2024#
                   Module1.EndDate = #5/31/2024#
                   ' May, supplier 20: purchased 10 + 5, transferred in 7; other tables give 0.
                   Assert.Equal(15.0, r.AS_GetDataFromPurchaseTIN_220511(1, 20, "purchasedetail", "sum(purchasedetail.qtybilled)", "sdate", cs))
                   Assert.Equal(7.0, r.AS_GetDataFromPurchaseTIN_220511(1, 20, "transferindetail", "sum(transferindetail.qtybilled)", "sdate", cs))
                   ' saledetail holds no rows here, and the expected result is 0.0, not Nothing.
                   Assert.Equal(0.0, r.AS_GetDataFromPurchaseTIN_220511(1, 20, "saledetail", "sum(saledetail.quantity)", "invdate", cs))
                   ' Batch B1 alone.
                   Assert.Equal(10.0, r.AS_GetDataFromPurchaseTIN_withbat(1, "B1", 20, "purchasedetail", "sum(purchasedetail.qtybilled)", "sdate", cs))
                   ' The one transfer-in line is batch B1, so its 7 counts.
                   Assert.Equal(7.0, r.AS_GetDataFromPurchaseTIN_withbat(1, "B1", 20, "transferindetail", "sum(transferindetail.qtybilled)", "sdate", cs))
               End Sub)
    End Sub

    ''' <summary>
    ''' Sk_SalesmanSaleReportCombined_250310 fills a caller's grid of 11 columns that starts with
    ''' one header row. The checks read fixed rows 5, 26 and 30, so any row added above them moves
    ''' these checks.
    ''' </summary>
    <Fact>
    Public Sub CombinedSalesmanReportListsTheLoadBillsBillsAndProducts()
        ' Order 5 runs from 10/05 to 12/05 with 20 of product 1. Sale S1 delivers 10 + 2 free for
        ' a gross of 110.00.
        Dim db As New TestDb
        ' Bill S1 of salesman 3 belongs to company order 5 (dated 10/05-12/05).
        db.Exec("insert into party(pcode, pname) values(3, 'RAMESH');" &
                "insert into party(pcode, pname, address1, city) values(10, 'ALPHA MEDICALS', 'MAIN ROAD', 'PUNE');" &
                "insert into product(pno1, pname, noofcase, weight) values(1, 'AMOXY 250', 12, 0.5);" &
                "insert into companyorder(sno, date, fromdate, todate, salespersonno) values('5', '2024-05-10 00:00:00', '2024-05-10 00:00:00', '2024-05-12 00:00:00', 3);" &
                "insert into companyorderdetail(sno, pno1, quantity, free) values('5', 1, 20, 0);" &
                "insert into companyorderbilldetails(invno, sno, type) values('S1', '5', 'SALE');" &
                "insert into sale(invno, invdate, pcode, salespersonno, invoicetype, gross, total, paid) values('S1', '2024-05-11 00:00:00', 10, 3, 1, 110, 100, 0);" &
                "insert into saledetail(invno, pno1, quantity, freequantity, repqty, amount, netamount, mrp) values('S1', 1, 10, 2, 0, 100, 110, 12);")
        Ui.Run(Sub()
                   Dim grid As New AxMSHierarchicalFlexGridLib.AxMSHFlexGrid
                   grid.Cols = 11
                   grid.Rows = 1
                   grid.TextMatrix(0, 0) = "SALESMAN"
                   ' Dates and the order number go in as texts. Call is needed in VB to use a
                   ' method of a New expression as a statement. Row 5 expects the bill date
                   ' day-first as "11/05/24", and a weight of 12 x 0.5 = 6.00.
                   Call New ReportEssReport2Net().Sk_SalesmanSaleReportCombined_250310(db.ConnectionString, grid, "5", "05/01/2024", "05/31/2024", 1, Nothing, 1)
                   ' The bill (its WHERE is iif((count)<>null, count, 0) > 0, Jet's Is Not Null), the ordered
                   ' product not all delivered, and the sales detail with cases and weight.
                   Assert.Equal("S1|11/05/24|ALPHA MEDICALS|MAIN ROAD|PUNE|110.00|0.00|0.00|110.00|1|6.00", String.Join("|", Enumerable.Range(0, 11).Select(Function(c) grid.TextMatrix(5, c))))
                   ' Ordered 20, delivered 10 + 2 free = 12, so 20 - 12 = 8 is still owed.
                   Assert.Equal("AMOXY 250|20|12|||8", String.Join("|", Enumerable.Range(0, 6).Select(Function(c) grid.TextMatrix(26, c))))
                   ' 12 units at 12 a case is 1 case. The weight is 12 x 0.5 = 6, and the net is
                   ' 110.00.
                   Assert.Equal("AMOXY 250|12.00|10|2|0|12|1|6|110.00", String.Join("|", Enumerable.Range(0, 9).Select(Function(c) grid.TextMatrix(30, c))))
               End Sub)
    End Sub

    ''' <summary>
    ''' Rows here are found by their text, not by fixed positions. The last "TOTAL : " row is the
    ''' returns total, and the row after "PRODUCT NOT DELIVERED" is the first product listed there.
    ''' </summary>
    <Fact>
    Public Sub CombinedSalesmanReportLeavesOutDeliveredProductsAndOtherBillsReturns()
        ' Status F returns exist for S1 (2 units, 20.00) and for S2 (5 units, 50.00). S2 is dated
        ' 20/05 and is not linked to order 5.
        Dim db As New TestDb
        ' Load 5 gives ACECLO 5 (all sold on S1) and AMOXY 20 (10 sold). S1 and S2 each have a
        ' return of status F; S2 is not a bill of the load.
        db.Exec("insert into party(pcode, pname) values(3, 'RAMESH');" &
                "insert into party(pcode, pname) values(10, 'ALPHA MEDICALS');" &
                "insert into product(pno1, pname, noofcase, weight) values(1, 'AMOXY 250', 12, 0.5);" &
                "insert into product(pno1, pname, noofcase, weight) values(2, 'ACECLO 100', 10, 0.1);" &
                "insert into companyorder(sno, date, fromdate, todate, salespersonno) values('5', '2024-05-10 00:00:00', '2024-05-10 00:00:00', '2024-05-12 00:00:00', 3);" &
                "insert into companyorderdetail(sno, pno1, quantity, free) values('5', 1, 20, 0);" &
                "insert into companyorderdetail(sno, pno1, quantity, free) values('5', 2, 5, 0);" &
                "insert into companyorderbilldetails(invno, sno, type) values('S1', '5', 'SALE');" &
                "insert into sale(invno, invdate, pcode, salespersonno, invoicetype, gross, total, paid, cmrprpl) values('S1', '2024-05-11 00:00:00', 10, 3, 1, 160, 150, 0, 0);" &
                "insert into saledetail(invno, pno1, quantity, freequantity, repqty, amount, netamount, mrp) values('S1', 1, 10, 0, 0, 100, 110, 12);" &
                "insert into saledetail(invno, pno1, quantity, freequantity, repqty, amount, netamount, mrp) values('S1', 2, 5, 0, 0, 50, 50, 10);" &
                "insert into sale(invno, invdate, pcode, salespersonno, invoicetype, gross, total, paid, cmrprpl) values('S2', '2024-05-20 00:00:00', 10, 3, 1, 500, 500, 0, 0);" &
                "insert into salesreturndetail(creditno, pno1, quantity, quantityfree, amount, taxamount, discount, mrp, status) values('S1', 1, 2, 0, 20, 0, 0, 12, 'F');" &
                "insert into salesreturndetail(creditno, pno1, quantity, quantityfree, amount, taxamount, discount, mrp, status) values('S2', 1, 5, 0, 50, 0, 0, 12, 'F');")
        Ui.Run(Sub()
                   Dim grid As New AxMSHierarchicalFlexGridLib.AxMSHFlexGrid
                   grid.Cols = 11
                   grid.Rows = 1
                   Call New ReportEssReport2Net().Sk_SalesmanSaleReportCombined_250310(db.ConnectionString, grid, "5", "05/01/2024", "05/31/2024", 1, Nothing, 1)
                   ' The returns' status total counts S1's return only, as the returns listed above it.
                   Dim returnsTotal As Integer = Enumerable.Range(0, grid.Rows).Last(Function(r) grid.TextMatrix(r, 0) = "TOTAL : ")
                   ' Column 4 shows the status letter with the returns amount, which counts only
                   ' S1's 20.00.
                   Assert.Equal("S:20.00", grid.TextMatrix(returnsTotal, 4))
                   ' Column 8 carries the same 20.00 as the amount total.
                   Assert.Equal("20.00", grid.TextMatrix(returnsTotal, 8))
                   ' ACECLO, all delivered, gives its row to AMOXY.
                   Dim notDelivered As Integer = Enumerable.Range(0, grid.Rows).First(Function(r) grid.TextMatrix(r, 0) = "PRODUCT NOT DELIVERED")
                   ' AMOXY was ordered 20 and sold 10, leaving 10. ACECLO sold all 5 of its 5, so
                   ' it gets no row.
                   Assert.Equal("AMOXY 250|20|10|||10", String.Join("|", Enumerable.Range(0, 6).Select(Function(c) grid.TextMatrix(notDelivered + 1, c))))
               End Sub)
    End Sub

End Class
