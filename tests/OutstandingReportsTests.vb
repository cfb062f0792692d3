Imports NorneNor

''' <summary>Outstanding, interest and ledger reports, each through its entry point as the host calls it.</summary>
Public Class OutstandingReportsTests

    ''' <summary>
    ''' Builds a fresh database holding one company row whose year runs from 01/04/2024 to
    ''' 31/03/2025. Every fixed period the tests ask for lies inside that year. Sales dated before a
    ''' period but inside the year, such as the 15/04 sale in the head-quarter test, are expected to
    ''' feed the opening figures.
    ''' </summary>
    Private Shared Function NewDb() As TestDb
        Dim db As New TestDb
        db.Exec("insert into company(yearfrom, yearto, prefix) values('2024-04-01 00:00:00', '2025-03-31 00:00:00', 'X');")
        Return db
    End Function

    ''' <summary>
    ''' Two areas are set up: EAST with PUNE and SATARA, and WEST with NASIK, each district holding
    ''' one party. Each of the receipts M1 to M4 credits a party and debits the CASH or STATE BANK
    ''' party by the same amount. Sales 7 and 8 exist only so the receipts' adjustments can name
    ''' bill numbers and bill dates.
    ''' </summary>
    <Fact>
    Public Sub IncomeReportAreaWiseListsReceiptsByAreaAndDistrictWithTotals()
        Dim db As TestDb = NewDb()
        ' The two adjustvalue rows link in opposite directions. M2 is the tono with bill 7 as
        ' fromno, while M3 is the fromno with bill 8 as tono. The assertions expect "D7" and "D8"
        ' with each bill's own date either way.
        db.Exec("insert into area(areaname, areano) values('EAST', 1); insert into area(areaname, areano) values('WEST', 2);" &
                "insert into district(areano, districtname, districtno) values(1, 'PUNE', 10);" &
                "insert into district(areano, districtname, districtno) values(1, 'SATARA', 11);" &
                "insert into district(areano, districtname, districtno) values(2, 'NASIK', 20);" &
                "insert into party(pcode, pname, accounttype, partydistrict) values(4, 'ALPHA MEDICALS', 1, 10);" &
                "insert into party(pcode, pname, accounttype, partydistrict) values(5, 'GAMMA STORES', 1, 11);" &
                "insert into party(pcode, pname, accounttype, partydistrict) values(9, 'BETA PHARMA', 1, 20);" &
                "insert into party(pcode, pname, accounttype) values(50, 'CASH', 16);" &
                "insert into party(pcode, pname, accounttype) values(51, 'STATE BANK', 17);" &
                "insert into money(mno, mdate, mop, narration) values('M1', '2024-05-10 00:00:00', 'C', 'CASH RECD');" &
                "insert into money(mno, mdate, mop, mopno, mopdate, narration) values('M2', '2024-05-12 00:00:00', 'H', '123456', '2024-05-11 00:00:00', 'BY CHQ');" &
                "insert into money(mno, mdate, mop, narration) values('M3', '2024-05-15 00:00:00', 'C', '');" &
                "insert into money(mno, mdate, mop, narration) values('M4', '2024-05-20 00:00:00', 'C', '');" &
                "insert into moneydetail(mno, mdate, pcode, cramount, dramount, paid) values('M1', '2024-05-10 00:00:00', 4, 100, 0, 0);" &
                "insert into moneydetail(mno, mdate, pcode, cramount, dramount, paid) values('M1', '2024-05-10 00:00:00', 50, 0, 100, 0);" &
                "insert into moneydetail(mno, mdate, pcode, cramount, dramount, paid) values('M2', '2024-05-12 00:00:00', 4, 250, 0, 250);" &
                "insert into moneydetail(mno, mdate, pcode, cramount, dramount, paid) values('M2', '2024-05-12 00:00:00', 51, 0, 250, 0);" &
                "insert into moneydetail(mno, mdate, pcode, cramount, dramount, paid) values('M3', '2024-05-15 00:00:00', 5, 75, 0, 75);" &
                "insert into moneydetail(mno, mdate, pcode, cramount, dramount, paid) values('M3', '2024-05-15 00:00:00', 50, 0, 75, 0);" &
                "insert into moneydetail(mno, mdate, pcode, cramount, dramount, paid) values('M4', '2024-05-20 00:00:00', 9, 60, 0, 0);" &
                "insert into moneydetail(mno, mdate, pcode, cramount, dramount, paid) values('M4', '2024-05-20 00:00:00', 50, 0, 60, 0);" &
                "insert into adjustvalue(tono, fromno, totype, type, amount, orderby) values('M2', '7', 'Distribution', 11, 250, '1');" &
                "insert into adjustvalue(tono, fromno, totype, type, amount, orderby) values('8', 'M3', 'Distribution', 15, 75, '1');" &
                "insert into sale(invno, invdate, pcode) values('7', '2024-04-20 00:00:00', 4);" &
                "insert into sale(invno, invdate, pcode) values('8', '2024-04-25 00:00:00', 5);")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   ' DispRecord is declared (10, 30), so it runs from 0 to 10 by 0 to 30. The
                   ' reports write header data into row 1, such as the title in column 0 and, for
                   ' the purchase interest report, the period dates in columns 5 and 6.
                   Dim DispRecord(10, 30) As Object
                   ' VB date literals read month/day/year, so #5/1/2024# is 1 May and #5/31/2024#
                   ' is 31 May. The same two dates go to AnswerDates and to the report call.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   Dim result = New ReportEssReport2Net().NK_IncomeReportAREA_MAIN(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' Success is read from the result under the key "1". Most entry points here are
                   ' expected to put 1 there. PartyWiseBillWise_Main is expected to return an
                   ' empty collection, and a rejected or refused selection Nothing.
                   Assert.Equal(1, result("1"))
                   ' The title carries a "|PMS|5" suffix, and every title in this file is compared
                   ' letter for letter, spelling and case included.
                   Assert.Equal("Income Report Area Wise|PMS|5", DispRecord(1, 0))
                   ' The area sits on row 2, its district on row 3 and the first receipt on row 4,
                   ' all in column 1, so each grouping level takes a row of its own above its
                   ' receipts.
                   Assert.Equal("EAST", win.Cell(2, 1))
                   Assert.Equal("PUNE", win.Cell(3, 1))
                   ' Dates are written day/month/two-digit year, so M1's stored 2024-05-10 shows
                   ' as 10/05/24.
                   Assert.Equal("10/05/24", win.Cell(4, 0))
                   Assert.Equal("ALPHA MEDICALS", win.Cell(4, 1))
                   ' The voucher column joins a fixed "MRT -" with the money number.
                   Assert.Equal("MRT -M1", win.Cell(4, 2))
                   Assert.Equal("100.00", win.Cell(4, 3))
                   ' M1 was stored with mop 'C' and shows "Cash". M2, stored with mop 'H', shows
                   ' "Chq." and puts its mopno 123456 in column 5.
                   Assert.Equal("Cash", win.Cell(4, 4))
                   Assert.Equal("Chq.", win.Cell(5, 4))
                   Assert.Equal("123456", win.Cell(5, 5))
                   ' Row 5 is M2. Its adjustment to sale 7 shows the bill as D7, with that sale's
                   ' date 20/04/24 and the 250 adjusted. Column 11 names the party on the
                   ' receipt's debit side, STATE BANK (pcode 51).
                   Assert.Equal("D7", win.Cell(5, 7))
                   Assert.Equal("20/04/24", win.Cell(5, 8))
                   Assert.Equal("250.00", win.Cell(5, 9))
                   Assert.Equal("STATE BANK", win.Cell(5, 11))
                   ' PUNE's total counts its two receipts and adds 100 + 250 = 350.
                   Assert.Equal("Total : 2", win.Cell(6, 1))
                   Assert.Equal("350.00", win.Cell(6, 3))
                   ' SATARA follows on row 7, with GAMMA STORES' 75 on row 8. This time the
                   ' adjustment is found through M3 standing as fromno, and the bill shows as D8
                   ' dated 25/04/24.
                   Assert.Equal("SATARA", win.Cell(7, 1))
                   Assert.Equal("75.00", win.Cell(8, 3))
                   Assert.Equal("D8", win.Cell(8, 7))
                   Assert.Equal("25/04/24", win.Cell(8, 8))
                   ' The area total sums both districts: 350 + 75 = 425.
                   Assert.Equal("Area Total", win.Cell(9, 1))
                   Assert.Equal("425.00", win.Cell(9, 3))
                   ' Only the ticked area is reported, so WEST, and with it NASIK and BETA PHARMA,
                   ' never appear.
                   Assert.Equal(-1, win.FindRow(1, "WEST"))
                   ' Nothing ticked: every area is taken, and a grand total closes the report.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection()
                   ' A new window is taken for the second run, so its cells start from an empty
                   ' grid and the first run's rows cannot satisfy the assertions.
                   Dim win2 As New ReportWindow
                   Call New ReportEssReport2Net().NK_IncomeReportAREA_MAIN(win2, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' BETA PHARMA's 60 (M4, which has no adjustment) now appears. It is found by
                   ' name because adding WEST shifts the rows.
                   Assert.Equal("60.00", win2.Cell(win2.FindRow(1, "BETA PHARMA"), 3))
                   ' The grand total is EAST's 425 plus WEST's 60: 485.
                   Assert.Equal("485.00", win2.Cell(win2.FindRow(1, "Grand Total"), 3))
               End Sub)
    End Sub

    ''' <summary>A stored date n days before today (the ageing reports age items against today's clock).</summary>
    Private Shared Function DaysAgo(ByVal n As Integer) As String
        ' The ageing reports count age against today, so the sales are dated relative to Today and
        ' each bill stays in the same bracket whatever day the test runs. The time is fixed at
        ' midnight to match the form the other inserts store.
        Return Today.AddDays(-n).ToString("yyyy-MM-dd 00:00:00")
    End Function

    ''' <summary>
    ''' Brackets come from parameter at 30, 60 and 90 days. ALPHA (MAHARASHTRA, through WEST and
    ''' PUNE) has bills aged 10, 45 and 20 days, the last fully paid. BETA (GUJARAT, through NORTH
    ''' and SURAT) has one unpaid bill aged 5 days.
    ''' </summary>
    <Fact>
    Public Sub StateWiseAgeWiseOutstandingAgesOpenSalesIntoBrackets()
        Dim db As TestDb = NewDb()
        ' parameter also carries SaleReportWord 'INV', which matches the "INV-" prefix the bills
        ' are expected to show.
        db.Exec("insert into parameter(outstandingage1, outstandingage2, outstandingage3, SaleReportWord, ToutReportWord) values(30, 60, 90, 'INV', 'TOUT');" &
                "insert into state(statename, stateno) values('MAHARASHTRA', 1); insert into state(statename, stateno) values('GUJARAT', 2);" &
                "insert into area(areaname, areano, stateno) values('WEST', 1, 1); insert into area(areaname, areano, stateno) values('NORTH', 2, 2);" &
                "insert into district(areano, districtname, districtno) values(1, 'PUNE', 10);" &
                "insert into district(areano, districtname, districtno) values(2, 'SURAT', 20);" &
                "insert into party(pcode, pname, city, phone1, phone2, accounttype, partydistrict) values(4, 'ALPHA MEDICALS', 'PUNE', '111', '222', 1, 10);" &
                "insert into party(pcode, pname, city, phone1, phone2, accounttype, partydistrict) values(9, 'BETA PHARMA', 'SURAT', '333', '', 1, 20);" &
                "insert into sale(invno, invdate, pcode, gross, paid, remarks) values('5', '" & DaysAgo(10) & "', 4, 100, 0, 'NEW');" &
                "insert into sale(invno, invdate, pcode, gross, paid, remarks) values('6', '" & DaysAgo(45) & "', 4, 300, 100, 'OLD');" &
                "insert into sale(invno, invdate, pcode, gross, paid, remarks) values('7', '" & DaysAgo(20) & "', 4, 80, 80, 'PAID');" &
                "insert into sale(invno, invdate, pcode, gross, paid, remarks) values('8', '" & DaysAgo(5) & "', 9, 500, 0, '');")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   ' The period runs from 60 days ago to today, so all four sales fall inside it.
                   AnswerDates(Today.AddDays(-60), Today)
                   AnswerSelection(1, 2)
                   Dim result = New ReportEssReport2Net().AgeOutState_main(win, db.ConnectionString, False, Today.AddDays(-60), Today, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("State Wise Age Wise Outstanding|PMS|5", DispRecord(1, 0))
                   ' Column 0 stacks the state on row 1, then the party's name and city, then its
                   ' head quarter. The bills run down columns 1 onward, starting on the party's
                   ' first row.
                   Assert.Equal("MAHARASHTRA", win.Cell(1, 0))
                   Assert.Equal("Name:ALPHA MEDICALS, PUNE", win.Cell(2, 0))
                   Assert.Equal("Head Qtr.:PUNE", win.Cell(3, 0))
                   ' Bill 6 comes before bill 5 because it is older. Column 2 shows its full 300,
                   ' while column 7 holds the 200 left after the 100 paid. At 45 days it lies past
                   ' the first limit of 30 and within 60.
                   Assert.Equal("INV-6", win.Cell(2, 1))
                   Assert.Equal("300.00", win.Cell(2, 2))
                   Assert.Equal("200.00", win.Cell(2, 7))
                   ' Bill 5 is 10 days old, so its unpaid 100 goes to column 6, the first bracket.
                   Assert.Equal("INV-5", win.Cell(3, 1))
                   Assert.Equal("100.00", win.Cell(3, 6))
                   ' Bill 7 has gross 80 and paid 80, leaving nothing outstanding, so it gets no
                   ' row.
                   Assert.Equal(-1, win.FindRow(1, "INV-7"))
                   ' Row 6 totals the party by bracket: 100 in column 6, 200 in column 7 and 300
                   ' overall in column 10. Row 7's state sub-total repeats the 300 because ALPHA
                   ' is MAHARASHTRA's only party.
                   Assert.Equal("Total", win.Cell(6, 3))
                   Assert.Equal("100.00", win.Cell(6, 6))
                   Assert.Equal("200.00", win.Cell(6, 7))
                   Assert.Equal("300.00", win.Cell(6, 10))
                   Assert.Equal("S. Total", win.Cell(7, 3))
                   Assert.Equal("300.00", win.Cell(7, 10))
                   ' Only MAHARASHTRA was chosen, so the grand total equals its 300.
                   Assert.Equal("300.00", win.Cell(win.FindRow(3, "G. Total"), 10))
                   ' Nothing ticked: every state is taken (through the _Fast wrapper, which only calls _main).
                   AnswerDates(Today.AddDays(-60), Today)
                   AnswerSelection()
                   Dim win2 As New ReportWindow
                   Call New ReportEssReport2Net().AgeOutState_main_Fast(win2, db.ConnectionString, False, Today.AddDays(-60), Today, 0, DispRecord, "OP")
                   ' GUJARAT takes row 1 in this run. The grand total adds BETA's 500 to ALPHA's
                   ' 300 for 800.
                   Assert.Equal("GUJARAT", win2.Cell(1, 0))
                   Assert.Equal("800.00", win2.Cell(win2.FindRow(3, "G. Total"), 10))
                   ' The second state's name keeps its row; its first party starts on the row below.
                   Dim stateRow As Integer = win2.FindRow(0, "MAHARASHTRA")
                   ' A row above 1 shows MAHARASHTRA comes after GUJARAT's block rather than
                   ' replacing it.
                   Assert.True(stateRow > 1)
                   Assert.Equal("Name:ALPHA MEDICALS, PUNE", win2.Cell(stateRow + 1, 0))
               End Sub)
    End Sub

    ''' <summary>
    ''' PUNE (district 10) holds ALPHA and GAMMA, and NASIK (district 20) holds BETA and DELTA. Sale
    ''' 1 on 15/04 lies before the May period and so counts toward the opening. Sales 2 and 3,
    ''' credit 1 and receipt M1 fall inside the period.
    ''' </summary>
    <Fact>
    Public Sub HeadQtrOutstandingsSummaryGivesOpeningDebitCreditAndClosingPerHeadQtr()
        Dim db As TestDb = NewDb()
        db.Exec("insert into district(areano, districtname, districtno) values(1, 'PUNE', 10);" &
                "insert into district(areano, districtname, districtno) values(2, 'NASIK', 20);" &
                "insert into party(pcode, pname, accounttype, partydistrict, dropening, cropening) values(4, 'ALPHA MEDICALS', 1, 10, 1000, 0);" &
                "insert into party(pcode, pname, accounttype, partydistrict, dropening, cropening) values(5, 'GAMMA STORES', 1, 10, 0, 200);" &
                "insert into party(pcode, pname, accounttype, partydistrict, dropening, cropening) values(9, 'BETA PHARMA', 1, 20, 300, 0);" &
                "insert into party(pcode, pname, accounttype, partydistrict, dropening, cropening) values(11, 'DELTA DRUGS', 1, 20, 0, 0);" &
                "insert into sale(invno, invdate, pcode, gross) values('1', '2024-04-15 00:00:00', 4, 500);" &
                "insert into sale(invno, invdate, pcode, gross) values('2', '2024-05-10 00:00:00', 4, 400);" &
                "insert into sale(invno, invdate, pcode, gross) values('3', '2024-05-12 00:00:00', 5, 100);" &
                "insert into credit(creditno, creditdate, pcode, gross) values('1', '2024-05-20 00:00:00', 4, 50);" &
                "insert into money(mno, mdate) values('M1', '2024-05-25 00:00:00');" &
                "insert into moneydetail(mno, mdate, pcode, cramount, dramount) values('M1', '2024-05-25 00:00:00', 4, 300, 0);")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 2, 2, 1, 3, 1)
                   Dim result = New ReportEssReport2Net().SK_HeadQtrOutstandings_NOV2009_main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("HQtr Outstandings SuMMary|PMS|5", DispRecord(1, 0))
                   ' PUNE opens at 1000 + 500 - 200, takes 400 + 100 in debits and 50 + 300 in credits.
                   Assert.Equal("PUNE", win.Cell(1, 0))
                   ' Opening is 1000 + 500 - 200 = 1300 DR, and closing is 1300 + 500 - 350 = 1450
                   ' DR.
                   Assert.Equal("1300.00 DR", win.Cell(1, 1))
                   Assert.Equal("500.00", win.Cell(1, 2))
                   Assert.Equal("350.00", win.Cell(1, 3))
                   Assert.Equal("1450.00 DR", win.Cell(1, 4))
                   ' Column 5 is the change from opening to closing as a percentage of the
                   ' opening: (1450 - 1300) / 1300 = 11.538..., shown as 11.54.
                   Assert.Equal("11.54", win.Cell(1, 5))
                   ' Only PUNE was chosen, so NASIK has no row.
                   Assert.Equal(-1, win.FindRow(0, "NASIK"))
                   ' Nothing ticked: every head quarter, and a grand total.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(2, 1)
                   Dim win2 As New ReportWindow
                   Call New ReportEssReport2Net().SK_HeadQtrOutstandings_NOV2009_main(win2, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' NASIK has BETA's 300 debit opening, DELTA's zero and no May movement, so it
                   ' closes at 300 DR. The grand total is 1450 + 300 = 1750 DR.
                   Assert.Equal("300.00 DR", win2.Cell(win2.FindRow(0, "NASIK"), 4))
                   Assert.Equal("1750.00 DR", win2.Cell(win2.FindRow(0, "GRAND TOTAL"), 4))
                   ' The _g210318 entry builds the same summary with its own body.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 2, 2, 1)
                   Dim win3 As New ReportWindow
                   Call New ReportEssReport2Net().SK_HeadQtrOutstandings_NOV2009_main_g210318(win3, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' This entry writes the plain title, without the "|PMS|5" suffix, and its PUNE
                   ' figures match the first run's.
                   Assert.Equal("Head Qtr Outstandings SuMMary", DispRecord(1, 0))
                   Assert.Equal("PUNE", win3.Cell(1, 0))
                   Assert.Equal("1450.00 DR", win3.Cell(1, 4))
                   Assert.Equal("11.54", win3.Cell(1, 5))
                   ' The detail keeps each head quarter's heading above its parties, after a TOTAL row too.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(2, 2, 3, 1)
                   Dim win4 As New ReportWindow
                   Call New ReportEssReport2Net().SK_HeadQtrOutstandings_NOV2009_main(win4, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' Both checks use row arithmetic, so they hold however many rows each head
                   ' quarter's block takes.
                   Assert.Equal(win4.FindRow(0, "BETA PHARMA") - 1, win4.FindRow(0, "NASIK"))
                   Assert.Equal(win4.FindRow(0, "ALPHA MEDICALS") - 1, win4.FindRow(0, "PUNE"))
                   ' Two equal credits of 30 both count: NASIK falls from 300 to 240, a decrease shown in braces.
                   db.Exec("insert into journal(mno, mdate) values('J1', '2024-05-21 00:00:00');" &
                           "insert into journaldetail(mno, mdate, pcode, cramount, dramount) values('J1', '2024-05-21 00:00:00', 9, 30, 0);" &
                           "insert into money(mno, mdate) values('M2', '2024-05-26 00:00:00');" &
                           "insert into moneydetail(mno, mdate, pcode, cramount, dramount) values('M2', '2024-05-26 00:00:00', 9, 30, 0);")
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   ' Only the first answer differs from the first run's, 1 in place of 2, and
                   ' NASIK is now present in the report.
                   AnswerSelection(1, 1, 2, 1, 3, 1)
                   Dim win5 As New ReportWindow
                   Call New ReportEssReport2Net().SK_HeadQtrOutstandings_NOV2009_main(win5, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' 300 - 30 - 30 = 240 DR. The change (240 - 300) / 300 is -20%, which the
                   ' report shows as {20.00} rather than with a minus sign.
                   Assert.Equal("240.00 DR", win5.Cell(win5.FindRow(0, "NASIK"), 4))
                   Assert.Equal("{20.00}", win5.Cell(win5.FindRow(0, "NASIK"), 5))
               End Sub)
    End Sub

    ''' <summary>
    ''' ALPHA is charged at 12% and BETA at 10%. The bills fall due before, inside and after the May
    ''' period, and BETA also has an opening balance falling due inside it.
    ''' </summary>
    <Fact>
    Public Sub OutstandingInterestCalculationChargesSimpleInterestFromDueDate()
        Dim db As TestDb = NewDb()
        db.Exec("insert into party(pcode, pname, address1, city, accounttype, interestrate) values(4, 'ALPHA MEDICALS', 'MAIN ROAD', 'PUNE', 1, 12);" &
                "insert into party(pcode, pname, address1, city, accounttype, interestrate) values(9, 'BETA PHARMA', 'STATION ROAD', 'NASIK', 1, 10);" &
                "insert into sale(invno, invdate, duedate, pcode, gross, paid, invoicetype) values('1', '2024-04-01 00:00:00', '2024-05-01 00:00:00', 4, 3650, 0, 0);" &
                "insert into sale(invno, invdate, duedate, pcode, gross, paid, invoicetype) values('2', '2024-04-21 00:00:00', '2024-05-21 00:00:00', 4, 730, 0, 0);" &
                "insert into sale(invno, invdate, duedate, pcode, gross, paid, invoicetype) values('3', '2024-05-15 00:00:00', '2024-06-15 00:00:00', 4, 999, 0, 0);" &
                "insert into sale(invno, invdate, duedate, pcode, gross, paid, invoicetype) values('4', '2024-04-11 00:00:00', '2024-05-11 00:00:00', 9, 1825, 0, 0);" &
                "insert into openingbalance(no1, date, duedate, dramount, paid, pcode) values('1', '2024-03-31 00:00:00', '2024-05-21 00:00:00', 365, 0, 9);")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   ' Sales, ALPHA MEDICALS, simple interest, summary.
                   AnswerSelection(1, 1, 2, 1, 3, 1, 4, 2)
                   ' Interest runs from the due date to the period's end at the party's rate over
                   ' a 365-day year. For example, 3650 x 12% x 30 / 365 = 36.00.
                   Dim result = New ReportEssReport2Net().NK_interest_DueDate_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("OUTSTANDING INTEREST CALCULATION [ MSG PRINTING ]|PMS|5", DispRecord(1, 0))
                   ' The party block fills column 2 of rows 2 to 4, with the name first and the
                   ' city on row 4, before the first bill on row 5.
                   Assert.Equal("ALPHA MEDICALS", win.Cell(2, 2))
                   Assert.Equal("PUNE", win.Cell(4, 2))
                   ' 3650 at 12% for the 30 days from 01/05 to 31/05 is 36.00; 730 for 10 days is 2.40.
                   Assert.Equal("1", win.Cell(5, 0))
                   Assert.Equal("01/05/24", win.Cell(5, 2))
                   Assert.Equal("3650.00", win.Cell(5, 5))
                   Assert.Equal("12%", win.Cell(5, 6))
                   Assert.Equal("36.00", win.Cell(5, 7))
                   Assert.Equal("3686.00", win.Cell(5, 8))
                   Assert.Equal("2.40", win.Cell(6, 7))
                   ' Bill 2 runs 10 days from 21/05: 730 x 12% x 10 / 365 = 2.40, so 732.40 with
                   ' interest.
                   Assert.Equal("732.40", win.Cell(6, 8))
                   ' The party total counts two bills: amount 3650 + 730 = 4380, interest 36.00 +
                   ' 2.40 = 38.40, and 4418.40 with interest.
                   Assert.Equal("TOTAL : 2", win.Cell(7, 2))
                   Assert.Equal("4380.00", win.Cell(7, 3))
                   Assert.Equal("38.40", win.Cell(7, 7))
                   Assert.Equal("4418.40", win.Cell(7, 8))
                   ' Bill 3 is due 15/06, after the period, and BETA was not chosen, so neither
                   ' has a row.
                   Assert.Equal(-1, win.FindRow(0, "3"))
                   Assert.Equal(-1, win.FindRow(2, "BETA PHARMA"))
                   ' Detail, with no party ticked: every party, payment detail per invoice (BETA: 1825 at 10% for 20 days).
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1, 3, 1, 4, 1)
                   Dim win2 As New ReportWindow
                   Call New ReportEssReport2Net().NK_interest_DueDate_Main(win2, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' Detail rows are found by their label text, which carries the period's end
                   ' date, 31/05/24.
                   Assert.Equal("36.00", win2.Cell(win2.FindRow(2, "Intrest Amt On 31/05/24"), 10))
                   Assert.Equal("38.40", win2.Cell(win2.FindRow(2, "PARTY TOTAL : 2"), 10))
                   ' BETA's bill 4 is due 11/05 and runs 20 days: 1825 x 10% x 20 / 365 = 10.00.
                   Assert.Equal("10.00", win2.Cell(win2.FindRow(0, "4"), 10))
                   ' BETA's opening balance due 21/05 (its query takes duedate<>null, Jet's Is Not Null): 365 at 10% for 10 days.
                   Assert.Equal("1.00", win2.Cell(win2.FindRow(0, "O-DIST-1"), 10))
                   ' The grand total is 36.00 + 2.40 + 10.00 + 1.00 = 49.40 over four items.
                   Assert.Equal("49.40", win2.Cell(win2.FindRow(2, "GRAND TOTAL : 4"), 10))

                   ' DELTA DRUGS: an opening balance with an opening receipt 10 days before its due date
                   ' (no interest before the due date: 265 for the 10 days to 31/05), bill 7 overpaid
                   ' on 11/05 (its interest stays 2.40) and bill 6 half paid before its due date (365
                   ' for the 21 days from 10/05).
                   db.Exec("insert into party(pcode, pname, address1, city, accounttype, interestrate) values(11, 'DELTA DRUGS', 'MG ROAD', 'SATARA', 1, 12);" &
                           "insert into openingbalance(no1, date, duedate, dramount, paid, pcode) values('OB9', '2024-03-31 00:00:00', '2024-05-21 00:00:00', 365, 0, 11);" &
                           "insert into adjustvalue(tono, totype, type, fromno, amount) values('OB9', 'Opening', 15, 'M9', 100);" &
                           "insert into money(mno, mdate) values('M9', '2024-05-11 00:00:00');" &
                           "insert into sale(invno, invdate, duedate, pcode, gross, paid, invoicetype) values('7', '2024-04-01 00:00:00', '2024-05-01 00:00:00', 11, 730, 0, 0);" &
                           "insert into adjustvalue(tono, totype, type, fromno, amount) values('7', 'Distribution', 15, 'M7', 800);" &
                           "insert into money(mno, mdate) values('M7', '2024-05-11 00:00:00');" &
                           "insert into sale(invno, invdate, duedate, pcode, gross, paid, invoicetype) values('6', '2024-04-10 00:00:00', '2024-05-10 00:00:00', 11, 730, 365, 0);" &
                           "insert into adjustvalue(tono, totype, type, fromno, amount) values('6', 'Distribution', 15, 'M6', 365);" &
                           "insert into money(mno, mdate) values('M6', '2024-05-05 00:00:00');" &
                           "insert into moneydetail(mno, mdate, pcode, acctype, cramount, dramount) values('M6', '2024-05-05 00:00:00', 11, 'Cr', 365, 0);")
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1, 2, 3, 3, 1, 4, 1)
                   Dim win3 As New ReportWindow
                   Call New ReportEssReport2Net().NK_interest_DueDate_Main(win3, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' For OB9, (365 - 100) x 12% x 10 / 365 = 0.871..., shown as 0.87 three rows
                   ' below the label.
                   Assert.Equal("0.87", win3.Cell(win3.FindRow(0, "O-DIST-OB9") + 3, 10))
                   ' Bill 7 runs only from its due date 01/05 to the 11/05 payment: 730 x 12% x 10
                   ' / 365 = 2.40. The 70 overpaid changes nothing.
                   Assert.Equal("2.40", win3.Cell(win3.FindRow(0, "7") + 2, 10))
                   ' Bill 6 has 365 left after the early payment and runs 21 days from 10/05 to
                   ' 31/05: 365 x 12% x 21 / 365 = 2.52.
                   Assert.Equal("2.52", win3.Cell(win3.FindRow(0, "6") + 2, 10))
                   ' 0.87 + 2.40 + 2.52 = 5.79 across DELTA's three items.
                   Assert.Equal("5.79", win3.Cell(win3.FindRow(2, "PARTY TOTAL : 3"), 10))
                   ' The summary's PAID total adds what was paid.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1, 2, 3, 3, 1, 4, 2)
                   Dim win4 As New ReportWindow
                   Call New ReportEssReport2Net().NK_interest_DueDate_Main(win4, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' In the summary, bill 6's interest of 2.52 sits in column 7 of its own row.
                   Assert.Equal("2.52", win4.Cell(win4.FindRow(0, "6"), 7))
                   ' The paid column's total, 365, is bill 6's stored paid, since bill 7 was
                   ' stored with paid 0 despite its adjustment.
                   Assert.Equal("365.00", win4.Cell(win4.FindRow(2, "TOTAL : 2"), 4))
                   ' A party with no interest rate (Null) is left out of the detail, as one with rate 0 is.
                   db.Exec("insert into party(pcode, pname, address1, city, accounttype) values(12, 'CHARLIE CHEMISTS', 'FC ROAD', 'PUNE', 1);" &
                           "insert into sale(invno, invdate, duedate, pcode, gross, paid, invoicetype) values('8', '2024-04-15 00:00:00', '2024-05-15 00:00:00', 12, 500, 0, 0);")
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1, 3, 1, 4, 1)
                   Dim win5 As New ReportWindow
                   Call New ReportEssReport2Net().NK_interest_DueDate_Main(win5, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(-1, win5.FindRow(2, "CHARLIE CHEMISTS"))
                   ' ALPHA still starts the detail on row 2, so CHARLIE takes no row ahead of it.
                   Assert.Equal("ALPHA MEDICALS", win5.Cell(2, 2))
                   ' and out of the summary
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1, 3, 1, 4, 2)
                   Dim win6 As New ReportWindow
                   Call New ReportEssReport2Net().NK_interest_DueDate_Main(win6, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(-1, win6.FindRow(2, "CHARLIE CHEMISTS"))
               End Sub)
    End Sub

    ''' <summary>
    ''' This is the same calculation on purchases. ZETA is at 12% and OMEGA at 0. ZYDUS's only bill
    ''' was settled by voucher V1 before it fell due.
    ''' </summary>
    <Fact>
    Public Sub CompanyWiseDueDateInterestChargesSimpleInterestOnPurchases()
        Dim db As TestDb = NewDb()
        db.Exec("insert into party(pcode, pname, address1, city, accounttype, interestrate) values(20, 'ZETA LABS', 'MIDC', 'MUMBAI', 2, 12);" &
                "insert into party(pcode, pname, address1, city, accounttype, interestrate) values(21, 'OMEGA DRUGS', 'MG ROAD', 'THANE', 2, 0);" &
                "insert into purchase(sno, sdate, duedate, pcode, gross, paid, invoicetype) values('11', '2024-04-01 00:00:00', '2024-05-01 00:00:00', 20, 3650, 0, 0);" &
                "insert into purchase(sno, sdate, duedate, pcode, gross, paid, invoicetype) values('12', '2024-04-21 00:00:00', '2024-05-21 00:00:00', 20, 730, 0, 0);" &
                "insert into purchase(sno, sdate, duedate, pcode, gross, paid, invoicetype) values('13', '2024-04-25 00:00:00', '2024-05-25 00:00:00', 21, 500, 0, 0);" &
                "insert into purchase(sno, sdate, duedate, pcode, gross, paid, invoicetype) values('14', '2024-05-15 00:00:00', '2024-06-15 00:00:00', 20, 999, 0, 0);" &
                "insert into party(pcode, pname, city, accounttype, interestrate) values(22, 'ZYDUS LTD', 'PUNE', 2, 12);" &
                "insert into purchase(sno, sdate, duedate, pcode, gross, paid, invoicetype) values('15', '2024-04-01 00:00:00', '2024-05-01 00:00:00', 22, 1000, 0, 0);" &
                "insert into adjustvalue(fromno, tono, totype, type, amount) values('V1', '15', 'PURCHASE', 4, 1000);" &
                "insert into voucher(mno, mdate) values('V1', '2024-04-20 00:00:00');")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   ' Purchases, ZETA LABS, simple interest.
                   AnswerSelection(1, 1, 2, 2, 3, 1)
                   Dim result = New ReportEssReport2Net().NK_interest_PURCHASE_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("COMPANY WISE DUE DATE INTEREST|PMS|5", DispRecord(1, 0))
                   ' The expected dates go through CStr of the same literals, so the text compared
                   ' follows whatever culture the test runs under.
                   Assert.Equal(CStr(#5/1/2024#), DispRecord(1, 5))
                   Assert.Equal(CStr(#5/31/2024#), DispRecord(1, 6))
                   Assert.Equal("ZETA LABS", win.Cell(2, 2))
                   Assert.Equal("MUMBAI", win.Cell(4, 2))
                   ' 3650 at 12% for the 30 days from 01/05 to 31/05 is 36.00; 730 for 10 days is 2.40.
                   Assert.Equal("11", win.Cell(5, 0))
                   Assert.Equal("01/05/24", win.Cell(5, 2))
                   ' Column 4 is the amount paid, 0 here and 1000 for ZYDUS's bill 15 further
                   ' down.
                   Assert.Equal("0.00", win.Cell(5, 4))
                   Assert.Equal("3650.00", win.Cell(5, 5))
                   Assert.Equal("12%", win.Cell(5, 6))
                   Assert.Equal("36.00", win.Cell(5, 7))
                   Assert.Equal("3686.00", win.Cell(5, 8))
                   Assert.Equal("732.40", win.Cell(6, 8))
                   Assert.Equal("TOTAL : 2", win.Cell(7, 2))
                   ' The figures match the sales test: 3650 + 730 = 4380, 38.40 interest and
                   ' 4418.40 in all.
                   Assert.Equal("4380.00", win.Cell(7, 5))
                   Assert.Equal("38.40", win.Cell(7, 7))
                   Assert.Equal("4418.40", win.Cell(7, 8))
                   ' ZYDUS LTD paid bill 15 in full on 20/04, before its due date of 01/05: paid, no interest, nothing due.
                   Assert.Equal({"1000.00", "0.00", "0.00"}, {win.Cell(win.FindRow(0, "15"), 4), win.Cell(win.FindRow(0, "15"), 7), win.Cell(win.FindRow(0, "15"), 8)})
                   ' The grand total counts three bills, ZETA's two and ZYDUS's one. It stays at
                   ' 4418.40 because bill 15 adds no interest and OMEGA's bill 13 at rate 0 is not
                   ' counted.
                   Assert.Equal("4418.40", win.Cell(win.FindRow(2, "GRAND TOTAL : 3"), 8))
                   ' Purchase 14 is due 15/06, after the period.
                   Assert.Equal(-1, win.FindRow(0, "14"))
                   ' The selection rejected: no report, Nothing returned.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   Answer(Of FrmCusparty)(Sub(f) f.cmdReject.PerformClick())
                   ' A throwaway window is passed because nothing is expected to be drawn.
                   Assert.Null(New ReportEssReport2Net().NK_interest_PURCHASE_Main(New ReportWindow, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP"))
                   ' The _g240318 entry builds the same figures with its own body.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1, 2, 2, 3, 1)
                   Dim win3 As New ReportWindow
                   Call New ReportEssReport2Net().NK_interest_PURCHASE_Main_g240318(win3, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' This entry writes the title without the suffix and labels its grand total "G
                   ' TOTAL: 3" rather than "GRAND TOTAL : 3", with the same figures.
                   Assert.Equal("COMPANY WISE DUE DATE INTEREST", DispRecord(1, 0))
                   Assert.Equal("3686.00", win3.Cell(5, 8))
                   Assert.Equal("4418.40", win3.Cell(win3.FindRow(2, "G TOTAL: 3"), 8))
                   Assert.Equal("0.00", win3.Cell(win3.FindRow(0, "15"), 7))
                   ' ZODIAC PHARMA, no interest rate (Null), after ZETA LABS at 12%: left out, as one with rate 0 is.
                   db.Exec("insert into party(pcode, pname, address1, city, accounttype) values(23, 'ZODIAC PHARMA', 'FC ROAD', 'PUNE', 2);" &
                           "insert into purchase(sno, sdate, duedate, pcode, gross, paid, invoicetype) values('16', '2024-04-01 00:00:00', '2024-05-01 00:00:00', 23, 3650, 0, 0);")
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1, 2, 2, 3, 1)
                   Dim win4 As New ReportWindow
                   Call New ReportEssReport2Net().NK_interest_PURCHASE_Main(win4, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal({-1, -1}, {win4.FindRow(2, "ZODIAC PHARMA"), win4.FindRow(0, "16")})
                   Assert.Equal("4418.40", win4.Cell(win4.FindRow(2, "GRAND TOTAL : 3"), 8))
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1, 2, 2, 3, 1)
                   Dim win5 As New ReportWindow
                   Call New ReportEssReport2Net().NK_interest_PURCHASE_Main_g240318(win5, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' The same exclusion is checked on the other entry, with that entry's own
                   ' grand-total label.
                   Assert.Equal({-1, -1}, {win5.FindRow(2, "ZODIAC PHARMA"), win5.FindRow(0, "16")})
                   Assert.Equal("4418.40", win5.Cell(win5.FindRow(2, "G TOTAL: 3"), 8))
               End Sub)
    End Sub

    ''' <summary>
    ''' Three loans are set up, created on 10/05, 20/05 and 01/07. Only the first two fall in May.
    ''' </summary>
    <Fact>
    Public Sub EmiListingListsTheLoansCreatedInThePeriod()
        Dim db As TestDb = NewDb()
        db.Exec("insert into emi(emino, createdate, partyname, pcode, loanamount, rateofinterest, noifemi, invno, invtype, calculationon, emiduedateday, mobileno) values('E1', '2024-05-10 00:00:00', 'ALPHA MEDICALS', 4, 12000, 12, '12', '5', 'SALE', 'EMI %', '10', '98220');" &
                "insert into emi(emino, createdate, partyname, pcode, loanamount, rateofinterest, noifemi, invno, invtype, calculationon, emiduedateday, mobileno) values('E2', '2024-05-20 00:00:00', 'BETA PHARMA', 9, 6000, 10, '6', '8', 'SALE', 'EMI %', '20', '98221');" &
                "insert into emi(emino, createdate, partyname, pcode, loanamount, rateofinterest, noifemi, invno, invtype, calculationon, emiduedateday, mobileno) values('E3', '2024-07-01 00:00:00', 'BETA PHARMA', 9, 9000, 10, '9', '9', 'SALE', 'EMI %', '1', '98221');")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   Call New ReportEssReport2Net().MR_EmiList(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' Row 0 is a header taken from the field names, so column 2 reads "emino" in
                   ' lower case.
                   Assert.Equal("emino", win.Cell(0, 2))
                   Assert.Equal("E1", win.Cell(1, 2))
                   ' Column 5 shows the loan amount without decimals. Column 8 shows month and
                   ' year, "May 24" for E1 created in May 2024. Column 9 shows the rate with a
                   ' percent sign and column 10 the party name.
                   Assert.Equal("12000", win.Cell(1, 5))
                   Assert.Equal("May 24", win.Cell(1, 8))
                   Assert.Equal("12%", win.Cell(1, 9))
                   Assert.Equal("ALPHA MEDICALS", win.Cell(1, 10))
                   Assert.Equal("E2", win.Cell(2, 2))
                   Assert.Equal("10%", win.Cell(2, 9))
                   Assert.Equal(-1, win.FindRow(2, "E3"))
                   ' The date dialog cancelled: nothing is listed.
                   Answer(Of FrmDateDialog)(Sub(f) f.cmdCancel.PerformClick())
                   Dim win2 As New ReportWindow
                   Call New ReportEssReport2Net().MR_EmiList(win2, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' A row count of 0 means not even the header row was written.
                   Assert.Equal(0, win2.MSHFlexGrid1.Rows)
               End Sub)
    End Sub

    ''' <summary>The party step of the EMI due list: ticks the given rows, sets Detail, presses OK.</summary>
    Private Shared Sub AnswerEmiParties(ByVal detail As Boolean, ByVal ParamArray rows As Integer())
        ' The handler passed to Answer works on the party form: it ticks the rows, sets the check
        ' box, then presses OK.
        Answer(Of FrmCusparty)(Sub(f)
                                   For Each r As Integer In rows
                                       ' Column 1 of each given grid row is set to "1" to tick it.
                                       ' With no rows given, nothing is ticked.
                                       f.MSHFlexGrid1.set_TextMatrix(r, 1, "1")
                                   Next
                                   ' Check1 takes the detail choice: True for detail, False for
                                   ' summary.
                                   f.Check1.Checked = detail
                                   f.cmdOK.PerformClick()
                               End Sub)
    End Sub

    ''' <summary>
    ''' Loan 101 is ALPHA's in PUNE, with instalments on 10/04, 10/05 and 10/06. Loan 102 is BETA's
    ''' in NASIK, with one on 20/05. J1, the jrlno of the May instalment, has a 400 adjustment
    ''' against it.
    ''' </summary>
    <Fact>
    Public Sub EmiDueListShowsUnpaidInstalmentsLessAdjustments()
        Dim db As TestDb = NewDb()
        db.Exec("insert into district(areano, districtname, districtno) values(1, 'PUNE', 10);" &
                "insert into district(areano, districtname, districtno) values(2, 'NASIK', 20);" &
                "insert into party(pcode, pname, accounttype, partydistrict) values(4, 'ALPHA MEDICALS', 1, 10);" &
                "insert into party(pcode, pname, accounttype, partydistrict) values(9, 'BETA PHARMA', 1, 20);" &
                "insert into emi(emino, createdate, partyname, pcode, loanamount, rateofinterest, noifemi, invno, invtype, calculationon, emiduedateday, mobileno) values('101', '2024-03-10 00:00:00', 'ALPHA MEDICALS', 4, 12000, 12, '12', '5', 'SALE', 'EMI %', '10', '98220');" &
                "insert into emi(emino, createdate, partyname, pcode, loanamount, rateofinterest, noifemi, invno, invtype, calculationon, emiduedateday, mobileno) values('102', '2024-04-20 00:00:00', 'BETA PHARMA', 9, 6000, 10, '12', '8', 'SALE', 'EMI %', '20', '98221');" &
                "insert into emidetail(emino, monthno, emimonth, emiamount, paid, jrlno) values('101', '1', '2024-04-10 00:00:00', 1000, 0, 'J0');" &
                "insert into emidetail(emino, monthno, emimonth, emiamount, paid, jrlno) values('101', '2', '2024-05-10 00:00:00', 1000, 0, 'J1');" &
                "insert into emidetail(emino, monthno, emimonth, emiamount, paid, jrlno) values('101', '3', '2024-06-10 00:00:00', 1000, 0, 'J2');" &
                "insert into emidetail(emino, monthno, emimonth, emiamount, paid, jrlno) values('102', '1', '2024-05-20 00:00:00', 500, 0, 'J5');" &
                "insert into adjustvalue(tono, fromno, totype, type, amount) values('J1', 'R1', 'Journal', 20, 400);")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   ' HQtr PUNE, its party ALPHA MEDICALS, detail.
                   AnswerDates(#5/1/2024#, #6/30/2024#)
                   AnswerSelection(1, 2)
                   AnswerEmiParties(True, 1)
                   Dim result = New ReportEssReport2Net().MR_EmiDueList(win, db.ConnectionString, False, #5/1/2024#, #6/30/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("EMI Due List Interest Calculation|PMS|5", DispRecord(1, 0))
                   Assert.Equal("PUNE", win.Cell(2, 1))
                   Assert.Equal("101", win.Cell(3, 0))
                   Assert.Equal("ALPHA MEDICALS", win.Cell(3, 1))
                   Assert.Equal("10 May 24", win.Cell(3, 4))
                   Assert.Equal("1000.00", win.Cell(3, 5))
                   ' The May instalment's due is 1000 less the 400 adjusted through jrlno J1,
                   ' leaving 600. June's due is the full 1000.
                   Assert.Equal("600.00", win.Cell(3, 6))
                   Assert.Equal("10 Jun 24", win.Cell(4, 4))
                   Assert.Equal("1000.00", win.Cell(4, 6))
                   Assert.Equal("Total : 2", win.Cell(5, 3))
                   ' ALPHA's due is 600 + 1000 = 1600. The grand total sets 2000 of instalments
                   ' against that 1600 due.
                   Assert.Equal("1600.00", win.Cell(5, 6))
                   Assert.Equal("G Total ", win.Cell(7, 1))
                   Assert.Equal("2000.00", win.Cell(7, 5))
                   Assert.Equal("1600.00", win.Cell(7, 6))
                   Assert.Equal(-1, win.FindRow(1, "BETA PHARMA"))
                   ' HQtr ticked, summary: per-HQtr body.
                   AnswerDates(#5/1/2024#, #6/30/2024#)
                   AnswerSelection(1, 2)
                   AnswerEmiParties(False)
                   Dim win2 As New ReportWindow
                   Call New ReportEssReport2Net().MR_EmiDueList(win2, db.ConnectionString, False, #5/1/2024#, #6/30/2024#, 0, DispRecord, "OP")
                   ' In the summary, the grand total carries the 1600 due in column 5.
                   Assert.Equal("1600.00", win2.Cell(win2.FindRow(1, "G Total :"), 5))
                   ' Nothing ticked at either step: every party, without HQtr grouping; detail, then summary
                   ' (the summary also counts the April instalment still due before the period).
                   AnswerDates(#5/1/2024#, #6/30/2024#)
                   AnswerSelection()
                   AnswerEmiParties(True)
                   Dim win3 As New ReportWindow
                   Call New ReportEssReport2Net().MR_EmiDueList(win3, db.ConnectionString, False, #5/1/2024#, #6/30/2024#, 0, DispRecord, "OP")
                   Dim gt As Integer = win3.FindRow(1, "G Total : 3")
                   ' Across both parties, the amounts are 1000 + 1000 + 500 = 2500 and the dues
                   ' 600 + 1000 + 500 = 2100, over three instalments.
                   Assert.Equal("2500.00", win3.Cell(gt, 5))
                   Assert.Equal("2100.00", win3.Cell(gt, 6))
                   AnswerDates(#5/1/2024#, #6/30/2024#)
                   AnswerSelection()
                   AnswerEmiParties(False)
                   Dim win4 As New ReportWindow
                   Call New ReportEssReport2Net().MR_EmiDueList(win4, db.ConnectionString, False, #5/1/2024#, #6/30/2024#, 0, DispRecord, "OP")
                   Dim alpha As Integer = win4.FindRow(1, "ALPHA MEDICALS")
                   ' ALPHA's summary row shows 2000 in the period and 1600 due. Columns 7 and 8
                   ' hold the one April instalment of 1000 still unpaid before the period.
                   Assert.Equal("2000.00", win4.Cell(alpha, 4))
                   Assert.Equal("1600.00", win4.Cell(alpha, 5))
                   Assert.Equal("1", win4.Cell(alpha, 7))
                   Assert.Equal("1000.00", win4.Cell(alpha, 8))
                   Assert.Equal("500.00", win4.Cell(win4.FindRow(1, "BETA PHARMA"), 5))
                   ' The _Original entry lists every unpaid instalment in the period, adjustments aside.
                   AnswerDates(#5/1/2024#, #6/30/2024#)
                   AnswerSelection()
                   Dim win5 As New ReportWindow
                   Call New ReportEssReport2Net().MR_EmiDueList_Original(win5, db.ConnectionString, False, #5/1/2024#, #6/30/2024#, 0, DispRecord, "OP")
                   ' _Original ignores the 400 adjustment, so its column 9 total is the 2500 of
                   ' instalments, not 2100.
                   Assert.Equal("2500.00", win5.Cell(win5.FindRow(1, "G Total : 3"), 9))
               End Sub)
    End Sub

    ''' <summary>
    ''' All parties are in PUNE. ALPHA has two loans: 101, with its April instalment unpaid and one
    ''' on 10/05, and 103, with one on 25/05. GAMMA's loan 104 has a 500 instalment on 05/05 with
    ''' 200 paid.
    ''' </summary>
    <Fact>
    Public Sub EmiDueListCountsEachPartyOnceAndShowsEachLoansDueDay()
        Dim db As TestDb = NewDb()
        db.Exec("insert into district(areano, districtname, districtno) values(1, 'PUNE', 10);" &
                "insert into party(pcode, pname, accounttype, partydistrict) values(4, 'ALPHA MEDICALS', 1, 10);" &
                "insert into party(pcode, pname, accounttype, partydistrict) values(5, 'GAMMA STORES', 1, 10);" &
                "insert into emi(emino, createdate, partyname, pcode, loanamount, rateofinterest, noifemi, invno, invtype, calculationon, emiduedateday, mobileno) values('101', '2024-03-10 00:00:00', 'ALPHA MEDICALS', 4, 12000, 12, '12', '5', 'SALE', 'EMI %', '10', '98220');" &
                "insert into emi(emino, createdate, partyname, pcode, loanamount, rateofinterest, noifemi, invno, invtype, calculationon, emiduedateday, mobileno) values('103', '2024-04-25 00:00:00', 'ALPHA MEDICALS', 4, 8000, 12, '10', '6', 'SALE', 'EMI %', '25', '98220');" &
                "insert into emi(emino, createdate, partyname, pcode, loanamount, rateofinterest, noifemi, invno, invtype, calculationon, emiduedateday, mobileno) values('104', '2024-04-05 00:00:00', 'GAMMA STORES', 5, 5000, 10, '10', '7', 'SALE', 'EMI %', '5', '98223');" &
                "insert into emidetail(emino, monthno, emimonth, emiamount, paid, jrlno) values('101', '1', '2024-04-10 00:00:00', 1000, 0, 'J0');" &
                "insert into emidetail(emino, monthno, emimonth, emiamount, paid, jrlno) values('101', '2', '2024-05-10 00:00:00', 1000, 0, 'J1');" &
                "insert into emidetail(emino, monthno, emimonth, emiamount, paid, jrlno) values('103', '1', '2024-05-25 00:00:00', 800, 0, 'J3');" &
                "insert into emidetail(emino, monthno, emimonth, emiamount, paid, jrlno) values('104', '1', '2024-05-05 00:00:00', 500, 200, 'J4');")
        Ui.Run(Sub()
                   Dim DispRecord(10, 30) As Object
                   ' Summary, no HQtr: ALPHA's April due (1000) shows on both its loans' rows but
                   ' counts once in the total; COLL AMT shows what was paid.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection()
                   AnswerEmiParties(False)
                   Dim win As New ReportWindow
                   Call New ReportEssReport2Net().MR_EmiDueList(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' GAMMA's 200 paid appears in column 6.
                   Assert.Equal("200.00", win.Cell(win.FindRow(1, "GAMMA STORES"), 6))
                   ' The column 8 total is 1000, ALPHA's April instalment counted once, though it
                   ' also shows on the rows of both its loans.
                   Assert.Equal("1000.00", win.Cell(win.FindRow(1, "G Total :"), 8))
                   ' The same per HQtr.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   AnswerEmiParties(False)
                   Dim win2 As New ReportWindow
                   Call New ReportEssReport2Net().MR_EmiDueList(win2, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal("200.00", win2.Cell(win2.FindRow(1, "GAMMA STORES"), 6))
                   ' The HQtr total counts three rows yet keeps 1000 in column 8, as the grand
                   ' total does.
                   Assert.Equal("1000.00", win2.Cell(win2.FindRow(1, "Total : 3"), 8))
                   Assert.Equal("1000.00", win2.Cell(win2.FindRow(1, "G Total :"), 8))
                   ' Detail per HQtr: the HQtr total counts its two parties.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   AnswerEmiParties(True)
                   Dim win3 As New ReportWindow
                   Call New ReportEssReport2Net().MR_EmiDueList(win3, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' The detail's HQtr total counts parties, two here, not loans or instalments.
                   Assert.NotEqual(-1, win3.FindRow(1, "HQTR Total : 2"))
                   ' The _Original entry shows each loan's own due day.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection()
                   Dim win4 As New ReportWindow
                   Call New ReportEssReport2Net().MR_EmiDueList_Original(win4, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' Column 8 shows each due date with its own loan's day: 10 for loan 101 and 25
                   ' for loan 103, both in May.
                   Assert.NotEqual(-1, win4.FindRow(8, "10 May 24"))
                   Assert.NotEqual(-1, win4.FindRow(8, "25 May 24"))
               End Sub)
    End Sub

    ''' <summary>
    ''' April is the period. PUNE holds ALPHA (500 Dr opening, 200 sale, 800 received) and GAMMA
    ''' (100 Cr opening, 250 sale). NASIK holds BETA and the PURCHASE A/C and STOCK A/C parties,
    ''' whose debits are expected to come from the period's purchases and transfers in.
    ''' </summary>
    <Fact>
    Public Sub HeadQtrTrialBalanceGivesOpeningDebitCreditAndClosingPerParty()
        Dim db As TestDb = NewDb()
        db.Exec("insert into district(areano, districtname, districtno) values(1, 'PUNE', 10);" &
                "insert into district(areano, districtname, districtno) values(2, 'NASIK', 20);" &
                "insert into party(pcode, pname, address1, city, accounttype, partydistrict, dropening, cropening) values(41, 'ALPHA MEDICALS', 'MAIN ROAD', 'PUNE', 1, 10, 500, 0);" &
                "insert into party(pcode, pname, address1, city, accounttype, partydistrict, dropening, cropening) values(42, 'GAMMA STORES', 'MG ROAD', 'PUNE', 1, 10, 0, 100);" &
                "insert into party(pcode, pname, address1, city, accounttype, partydistrict, dropening, cropening) values(91, 'BETA PHARMA', 'STATION ROAD', 'NASIK', 1, 20, 300, 0);" &
                "insert into sale(invno, invdate, pcode, gross) values('1', '2024-04-10 00:00:00', 41, 200);" &
                "insert into sale(invno, invdate, pcode, gross) values('2', '2024-04-12 00:00:00', 42, 250);" &
                "insert into moneydetail(mno, mdate, pcode, cramount, dramount) values('M1', '2024-04-20 00:00:00', 41, 800, 0);" &
                "insert into party(pcode, pname, accounttype, partydistrict) values(2, 'PURCHASE A/C', 1, 20);" &
                "insert into party(pcode, pname, accounttype, partydistrict) values(4, 'STOCK A/C', 1, 20);" &
                "insert into product(pno1) values(1);" &
                "insert into purchase(sno, sdate, pcode, invamt) values('P1', '2024-04-05 00:00:00', 93, 110.5);" &
                "insert into purchasedetail(sno, pno1, qtybilled, purchaserate) values('P1', 1, 3, 10.25);" &
                "insert into transferin(sno, sdate, pcode, invamt, postinginaccount) values('T1', '2024-04-06 00:00:00', 93, 40, 1);")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   ' HQtr PUNE, only credit balances.
                   AnswerDates(#4/1/2024#, #4/30/2024#)
                   AnswerSelection(1, 2, 2, 3)
                   ' Rows start at 2 with the HQtr heading, and each party row carries its pcode
                   ' in column 0.
                   Dim result = New ReportEssReport2Net().TrailBalanceHqtr_Main(win, db.ConnectionString, False, #4/1/2024#, #4/30/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("ACCOUNT SPECIAL PARTY SUMMARY (HQtr)|PMS|3", DispRecord(1, 0))
                   Assert.Equal("HQtr : PUNE", win.Cell(2, 1))
                   ' ALPHA: 500 opening + 200 sale - 800 receipt; GAMMA (-100 + 250, a debit) is left out.
                   Assert.Equal("41", win.Cell(3, 0))
                   Assert.Equal("ALPHA MEDICALS", win.Cell(3, 1))
                   ' The opening is written as " 500 Dr.", with a leading space and no decimals,
                   ' unlike the other amounts.
                   Assert.Equal(" 500 Dr.", win.Cell(3, 4))
                   Assert.Equal("200.00", win.Cell(3, 5))
                   Assert.Equal("800.00", win.Cell(3, 6))
                   ' ALPHA closes at 500 + 200 - 800 = -100, a credit of 100. GAMMA closes at -100
                   ' + 250 = 150, a debit, so it is filtered out.
                   Assert.Equal("100.00 Cr.", win.Cell(3, 7))
                   Assert.Equal(-1, win.FindRow(1, "GAMMA STORES"))
                   Assert.Equal("TOTAL : ", win.Cell(5, 1))
                   ' The totals cover only the party listed: 500 Dr opening and 100 Cr closing.
                   Assert.Equal("500.00 Dr.", win.Cell(5, 4))
                   Assert.Equal("100.00 Cr.", win.Cell(5, 7))
                   Assert.Equal("100.00 Cr.", win.Cell(win.FindRow(1, "GRAND TOTAL :"), 7))
                   ' No HQtr ticked: the user is told, and nothing is returned.
                   Dim told As Boolean = False
                   AnswerDates(#4/1/2024#, #4/30/2024#)
                   AnswerSelection(2, 1)
                   ' The handler takes the form shown for the missing HQtr, records that it
                   ' appeared and closes it so the report call can return.
                   Answer(Of Form)(Sub(f)
                                       told = True
                                       f.Close()
                                   End Sub)
                   ' A throwaway window is passed because no report is expected.
                   Assert.Null(New ReportEssReport2Net().TrailBalanceHqtr_Main(New ReportWindow, db.ConnectionString, False, #4/1/2024#, #4/30/2024#, 0, DispRecord, "OP"))
                   Assert.True(told)
                   ' The _OriginalRunning02042021 entry lists every party of the HQtr with its own body.
                   AnswerDates(#4/1/2024#, #4/30/2024#)
                   AnswerSelection(1, 2)
                   Dim win3 As New ReportWindow
                   Call New ReportEssReport2Net().TrailBalanceHqtr_Main_OriginalRunning02042021(win3, db.ConnectionString, False, #4/1/2024#, #4/30/2024#, 0, DispRecord, "OP")
                   Assert.Equal("100.00 Cr.", win3.Cell(win3.FindRow(1, "ALPHA MEDICALS"), 7))
                   Assert.Equal("150.00 Dr.", win3.Cell(win3.FindRow(1, "GAMMA STORES"), 7))
                   ' With both parties listed, the total nets GAMMA's 150 Dr against ALPHA's 100
                   ' Cr, leaving 50 Dr.
                   Assert.Equal("50.00 Dr.", win3.Cell(win3.FindRow(1, "TOTAL :"), 7))
                   ' All lists every party of the HQtr; Only Dr only the debit balances.
                   AnswerDates(#4/1/2024#, #4/30/2024#)
                   AnswerSelection(1, 2, 2, 1)
                   Dim win4 As New ReportWindow
                   Call New ReportEssReport2Net().TrailBalanceHqtr_Main(win4, db.ConnectionString, False, #4/1/2024#, #4/30/2024#, 0, DispRecord, "OP")
                   Assert.Equal("100.00 Cr.", win4.Cell(win4.FindRow(1, "ALPHA MEDICALS"), 7))
                   Assert.Equal("150.00 Dr.", win4.Cell(win4.FindRow(1, "GAMMA STORES"), 7))
                   AnswerDates(#4/1/2024#, #4/30/2024#)
                   AnswerSelection(1, 2, 2, 2)
                   Dim win5 As New ReportWindow
                   Call New ReportEssReport2Net().TrailBalanceHqtr_Main(win5, db.ConnectionString, False, #4/1/2024#, #4/30/2024#, 0, DispRecord, "OP")
                   Assert.Equal(-1, win5.FindRow(1, "ALPHA MEDICALS"))
                   ' With only debit balances, ALPHA drops out and the total is GAMMA's 150 Dr.
                   Assert.Equal("150.00 Dr.", win5.Cell(win5.FindRow(1, "GAMMA STORES"), 7))
                   Assert.Equal("150.00 Dr.", win5.Cell(win5.FindRow(1, "TOTAL :"), 7))
                   ' HQtr NASIK, All: the purchase account's debits take the period's purchases and
                   ' transfers in, the stock account's the stock bought in, fractions kept.
                   AnswerDates(#4/1/2024#, #4/30/2024#)
                   AnswerSelection(1, 1, 2, 1)
                   Dim win6 As New ReportWindow
                   Call New ReportEssReport2Net().TrailBalanceHqtr_Main(win6, db.ConnectionString, False, #4/1/2024#, #4/30/2024#, 0, DispRecord, "OP")
                   ' PURCHASE A/C takes 110.5 from P1 plus 40 from T1, giving 150.50. STOCK A/C
                   ' takes P1's line of 3 x 10.25, giving 30.75. Purchase P1 and transfer T1 are
                   ' booked to pcode 93, which has no party row.
                   Assert.Equal("150.50", win6.Cell(win6.FindRow(1, "PURCHASE A/C"), 5))
                   Assert.Equal("30.75", win6.Cell(win6.FindRow(1, "STOCK A/C"), 5))
                   AnswerDates(#4/1/2024#, #4/30/2024#)
                   AnswerSelection(1, 1)
                   Dim win7 As New ReportWindow
                   Call New ReportEssReport2Net().TrailBalanceHqtr_Main_OriginalRunning02042021(win7, db.ConnectionString, False, #4/1/2024#, #4/30/2024#, 0, DispRecord, "OP")
                   ' The other entry gives the same 150.50 for the purchase account.
                   Assert.Equal("150.50", win7.Cell(win7.FindRow(1, "PURCHASE A/C"), 5))
               End Sub)
    End Sub

    ''' <summary>
    ''' ALPHA has A12 (10/05) and A3 (12/05). BETA has A7 (11/05) and A8 (02/06, outside May).
    ''' ALPHA's partydetail ids name one jobstatusmaster row of each of the types 1, 2 and 3.
    ''' </summary>
    <Fact>
    Public Sub PartyWiseBillWiseListsEachPartysBillsWithTotals()
        Dim db As TestDb = NewDb()
        db.Exec("insert into party(pcode, pname, accounttype) values(4, 'ALPHA MEDICALS', 1);" &
                "insert into party(pcode, pname, accounttype) values(9, 'BETA PHARMA', 1);" &
                "insert into jobstatusmaster(JobStatusTypeNo, SerialNo, Name) values(1, '1', 'MANAGER');" &
                "insert into jobstatusmaster(JobStatusTypeNo, SerialNo, Name) values(2, '1', 'APOLLO');" &
                "insert into jobstatusmaster(JobStatusTypeNo, SerialNo, Name) values(3, '1', 'SERVING');" &
                "insert into partydetail(pcode, PartyRankId, PartyOrgId, PartyServRetId) values(4, '1', '1', '1');" &
                "insert into sale(invno, seriesname, invdate, pcode, total, prodwisetax, prodwisediscount, gross) values('A12', 'A', '2024-05-10 00:00:00', 4, 100, 18, 5, 113);" &
                "insert into sale(invno, seriesname, invdate, pcode, total, prodwisetax, prodwisediscount, gross) values('A3', 'A', '2024-05-12 00:00:00', 4, 200, 36, 0, 236);" &
                "insert into sale(invno, seriesname, invdate, pcode, total, prodwisetax, prodwisediscount, gross) values('A7', 'A', '2024-05-11 00:00:00', 9, 50, 9, 1, 58);" &
                "insert into sale(invno, seriesname, invdate, pcode, total, prodwisetax, prodwisediscount, gross) values('A8', 'A', '2024-06-02 00:00:00', 9, 70, 0, 0, 70);")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   ' Bill-wise ascending left unticked: bills grouped by party, in bill-number order.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection()
                   Dim result = New ReportEssReport2Net().PartyWiseBillWise_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' On success this entry returns an empty collection rather than one holding
                   ' "1".
                   Assert.Equal(0, result.Count)
                   Assert.Equal("ALPHA MEDICALS", win.Cell(2, 1))
                   Assert.Equal("1", win.Cell(3, 0))
                   ' MANAGER, APOLLO and SERVING are the names of the jobstatusmaster rows of
                   ' types 1, 2 and 3 named by ALPHA's partydetail.
                   Assert.Equal("MANAGER", win.Cell(3, 2))
                   Assert.Equal("APOLLO", win.Cell(3, 3))
                   Assert.Equal("SERVING", win.Cell(3, 4))
                   ' A3 comes before A12, so bills sort by the number after the series letter.
                   ' Sorting as text would put A12 first, and sorting by date would too, since A12
                   ' is older.
                   Assert.Equal("A3", win.Cell(3, 5))
                   Assert.Equal("200.00", win.Cell(3, 7))
                   Assert.Equal("236.00", win.Cell(3, 10))
                   Assert.Equal("A12", win.Cell(4, 5))
                   Assert.Equal("TOTAL :", win.Cell(5, 1))
                   ' ALPHA's totals are total 100 + 200 = 300, tax 18 + 36 = 54, discount 5 + 0 =
                   ' 5 and gross 113 + 236 = 349.
                   Assert.Equal("300.00", win.Cell(5, 7))
                   Assert.Equal("54.00", win.Cell(5, 8))
                   Assert.Equal("5.00", win.Cell(5, 9))
                   Assert.Equal("349.00", win.Cell(5, 10))
                   Assert.Equal("BETA PHARMA", win.Cell(6, 1))
                   Assert.Equal("A7", win.Cell(7, 5))
                   Assert.Equal("58.00", win.Cell(7, 10))
                   Assert.Equal(-1, win.FindRow(5, "A8"))
                   Assert.Equal("G TOTAL :", win.Cell(9, 1))
                   ' G TOTAL adds BETA's A7: total 300 + 50 = 350 and gross 349 + 58 = 407.
                   Assert.Equal("350.00", win.Cell(9, 7))
                   Assert.Equal("407.00", win.Cell(9, 10))
                   ' Bill-wise ascending ticked: every bill in number order, without party groups.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   Dim win2 As New ReportWindow
                   Call New ReportEssReport2Net().PartyWiseBillWise_Main(win2, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' The flat list interleaves both parties' bills by number: A3, A7, A12.
                   Assert.Equal("A3|A7|A12", win2.Cell(2, 5) & "|" & win2.Cell(3, 5) & "|" & win2.Cell(4, 5))
                   Assert.Equal("407.00", win2.Cell(win2.FindRow(1, "G TOTAL :"), 10))
                   ' The selection rejected: no report, Nothing returned.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   Answer(Of FrmCusparty)(Sub(f) f.cmdReject.PerformClick())
                   Assert.Null(New ReportEssReport2Net().PartyWiseBillWise_Main(New ReportWindow, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP"))
               End Sub)
    End Sub

    ''' <summary>
    ''' Only parties listed in mledger are aged, with brackets of 30, 60 and 90 days. ALPHA has
    ''' sales 5, 6 and 7, with 7 fully paid. BETA has a transferout T1.
    ''' </summary>
    <Fact>
    Public Sub AgeOutstandingMasterPartyWiseAgesOpenBillsOfTheChosenLedgerParties()
        Dim db As TestDb = NewDb()
        db.Exec("insert into parameter(outstandingage1, outstandingage2, outstandingage3) values(30, 60, 90);" &
                "insert into party(pcode, pname, city, accounttype) values(4, 'ALPHA MEDICALS', 'PUNE', 1);" &
                "insert into party(pcode, pname, city, accounttype) values(9, 'BETA PHARMA', 'NASIK', 1);" &
                "insert into mledger(pcode, sno) values(4, 'S1'); insert into mledger(pcode, sno) values(9, 'S2');" &
                "insert into sale(type, invno, invdate, pcode, gross, paid) values('S', '5', '2024-05-20 00:00:00', 4, 100, 0);" &
                "insert into sale(type, invno, invdate, pcode, gross, paid) values('S', '6', '2024-04-10 00:00:00', 4, 300, 100);" &
                "insert into sale(type, invno, invdate, pcode, gross, paid) values('S', '7', '2024-04-15 00:00:00', 4, 90, 90);" &
                "insert into transferout(type, invno, invdate, pcode, gross, paid) values('T', 'T1', '2024-05-01 00:00:00', 9, 80, 0);")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#4/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   Dim result = New ReportEssReport2Net().NK_AgeOutMASTERParty_MAIN(win, db.ConnectionString, False, #4/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("AGE OUTSTANDING MASTER PARTY WISE|PMS|5", DispRecord(1, 0))
                   Assert.Equal("ALPHA MEDICALS, PUNE", win.Cell(1, 0))
                   ' Bill 6 is 51 days old on 31/05 (300 - 100 paid), bill 5 is 11 days old; bill 7 is paid.
                   Assert.Equal("S-6", win.Cell(2, 1))
                   Assert.Equal("10/04/24", win.Cell(2, 2))
                   Assert.Equal("300.00", win.Cell(2, 4))
                   ' Bill 6's remaining 200 lands in column 6, the second bracket. Bill 5's 100
                   ' goes in column 5, the first.
                   Assert.Equal("200.00", win.Cell(2, 6))
                   Assert.Equal("S-5", win.Cell(3, 1))
                   Assert.Equal("100.00", win.Cell(3, 5))
                   Assert.Equal(-1, win.FindRow(1, "S-7"))
                   Assert.Equal("Total", win.Cell(4, 2))
                   Assert.Equal("100.00", win.Cell(4, 5))
                   Assert.Equal("200.00", win.Cell(4, 6))
                   ' The party total is 100 + 200 = 300 in column 9.
                   Assert.Equal("300.00", win.Cell(4, 9))
                   Assert.Equal("300.00", win.Cell(win.FindRow(2, "G. Total"), 9))
                   Assert.Equal(-1, win.FindRow(0, "BETA PHARMA, NASIK"))
                   ' Nothing ticked: every ledger party, here with BETA's transfer of 30 days.
                   AnswerDates(#4/1/2024#, #5/31/2024#)
                   AnswerSelection()
                   Dim win2 As New ReportWindow
                   Call New ReportEssReport2Net().NK_AgeOutMASTERParty_MAIN(win2, db.ConnectionString, False, #4/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' T1, dated 01/05, is 30 days old on 31/05 and its 80 is expected in column 5.
                   ' An age equal to the first limit therefore stays in the first bracket.
                   Assert.Equal("80.00", win2.Cell(win2.FindRow(1, "T-T1"), 5))
                   ' The grand total is ALPHA's 300 plus BETA's 80: 380.
                   Assert.Equal("380.00", win2.Cell(win2.FindRow(2, "G. Total"), 9))
                   ' The selection rejected: no report, Nothing returned.
                   AnswerDates(#4/1/2024#, #5/31/2024#)
                   Answer(Of FrmCusparty)(Sub(f) f.cmdReject.PerformClick())
                   Assert.Null(New ReportEssReport2Net().NK_AgeOutMASTERParty_MAIN(New ReportWindow, db.ConnectionString, False, #4/1/2024#, #5/31/2024#, 0, DispRecord, "OP"))
               End Sub)
    End Sub

End Class
