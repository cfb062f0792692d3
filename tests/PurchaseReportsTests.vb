Imports NorneNor

''' <summary>Purchase, return and order reports, each through its entry point as the host calls it.</summary>
Public Class PurchaseReportsTests

    ''' <summary>
    ''' Builds a fresh database holding one company row for the financial year and two suppliers,
    ''' codes 4 and 9, that every test below reports on. Each test adds its own bills, notes or
    ''' orders on top, so tests never share state.
    ''' </summary>
    Private Shared Function NewDb() As TestDb
        Dim db As New TestDb
        ' The dates are stored as ISO text. Every test's period falls inside the company's year.
        ' Both parties get accounttype 2, and the bill-wise tests rely on that to tell them apart
        ' from the tax account party added later.
        db.Exec("insert into company(yearfrom, yearto, prefix) values('2024-04-01 00:00:00', '2025-03-31 00:00:00', 'X');" &
                "insert into party(pcode, pname, address1, city, accounttype) values(4, 'ALPHA PHARMA', 'MAIN ROAD', 'PUNE', 2);" &
                "insert into party(pcode, pname, address1, city, accounttype) values(9, 'BETA LABS', 'STATION ROAD', 'NASIK', 2);")
        Return db
    End Function

    ''' <summary>The cells of one grid row in the given columns, joined by "|".</summary>
    Private Shared Function Row(win As ReportWindow, r As Integer, ParamArray cols As Integer()) As String
        ' Reads the row's cells in the order the columns are given, so an expected string lists
        ' them left to right as passed. An empty cell still adds a separator, which is why
        ' expected rows such as "C2|5||50.00" carry a double bar.
        Return String.Join("|", Array.ConvertAll(cols, Function(c) win.Cell(r, c)))
    End Function

    ''' <summary>
    ''' Bill-wise purchase register. The three bills dated 10 and 20 May fall inside the asked
    ''' period and the bill dated 10 June falls outside it. The transfer in stays hidden until
    ''' nothing is ticked. Party 50 is a 12% tax account, so it becomes a column of its own.
    ''' </summary>
    <Fact>
    Public Sub PurchaseBillWiseAllListsBillsWithTaxAccountColumnsAndTotals()
        Dim db As TestDb = NewDb()
        ' Party 50 becomes a tax account through three links. Its accounttype is 12, taxplan
        ' points at it as both plan account and account, and taxplanstructure gives it gsttype 1.
        ' The header asserted on row 0, column 9 comes from this party's name.
        db.Exec("insert into party(pcode, pname, accounttype) values(50, 'GST 12%', 12);" &
                "insert into taxplan(taxname, taxplanaccount, account) values('12', 50, 50);" &
                "insert into taxplanstructure(accountno, gsttype) values('50', 1);" &
                "insert into purchase(type, sno, sdate, invno, invdate, pcode, gross, invamt, InvoiceType) values('P', '1', '2024-05-10 00:00:00', 'A1', '2024-05-09 00:00:00', 4, 200, 224, 1);" &
                "insert into purchase(type, sno, sdate, invno, invdate, pcode, gross, invamt, InvoiceType) values('P', '2', '2024-05-20 00:00:00', 'B7', '2024-05-19 00:00:00', 9, 100, 112, 2);" &
                "insert into purchase(type, sno, sdate, invno, invdate, pcode, gross, invamt, InvoiceType) values('P', '3', '2024-06-10 00:00:00', 'A9', '2024-06-10 00:00:00', 4, 999, 999, 1);" &
                "insert into purchasedetail(sno, qtybilled, qtyfree, qtyrepl, Mrp, total, excisecstamt, discountamount, taxper) values('1', 10, 2, 0, 20, 200, 0, 0, 12);" &
                "insert into purchasedetail(sno, qtybilled, qtyfree, qtyrepl, Mrp, total, excisecstamt, discountamount, taxper) values('2', 5, 0, 0, 30, 110, 0, 10, 12);" &
                "insert into transferin(type, sno, sdate, invno, invdate, pcode, gross, invamt, InvoiceType) values('T', '1', '2024-05-15 00:00:00', 'C3', '2024-05-15 00:00:00', 9, 50, 56, 2);" &
                "insert into transferindetail(sno, qtybilled, qtyfree, qtyrepl, Mrp, total, excisecstamt, discountamount, taxper) values('1', 4, 0, 0, 15, 50, 0, 0, 12);")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   ' Col 8 of each bill is the sum of quantity billed, free and replaced, times
                   ' MRP. P-1 gives (10 + 2 + 0) x 20 = 240 and P-2 gives 5 x 30 = 150. Col 9 is
                   ' line total less discount: 200 - 0 = 200 and 110 - 10 = 100. InvoiceType 1
                   ' shows as Cash and 2 as Credit.
                   Dim result = New ReportEssReport2Net().PurchaseReportAll_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' The entry point returns a keyed result, and key "1" holding 1 is what the
                   ' host reads as a report produced. DispRecord is filled in place, and row 1,
                   ' column 0 carries the title string.
                   Assert.Equal(1, result("1"))
                   Assert.Equal("Purchase Report, Bill Wise All|PMS|5", DispRecord(1, 0))
                   Assert.Equal("GST 12%", win.Cell(0, 9))
                   Assert.Equal("P-1|10/05/24|A1|ALPHA PHARMA|200.00|224.00|Cash|240|200.00", Row(win, 1, 0, 1, 2, 4, 5, 6, 7, 8, 9))
                   Assert.Equal("P-2|B7|BETA LABS|100.00|112.00|Credit|150|100.00", Row(win, 2, 0, 2, 4, 5, 6, 7, 8, 9))
                   ' Row 3 is left between the last bill and the total. The G Total sums the two
                   ' bills: gross 200 + 100 = 300, invoice amount 224 + 112 = 336 and the col 8
                   ' figure 240 + 150 = 390. P-3's 999 stays out because its date is past the
                   ' period's end.
                   Assert.Equal("G Total : |2|300.00|336.00|390.00", Row(win, 4, 1, 2, 5, 6, 8))
                   ' Nothing ticked: purchases and transfers in alike.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   ' With no tick, the transfer in T-1 is added after the purchases and the G
                   ' Total moves down one row to row 5.
                   AnswerSelection()
                   Call New ReportEssReport2Net().PurchaseReportAll_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' T-1's col 8 is 4 x 15 = 60. The new totals add it to the purchases: 300 + 50
                   ' = 350, 336 + 56 = 392 and 390 + 60 = 450. T-1 is read with the column list
                   ' that skips col 7.
                   Assert.Equal("T-1|C3|BETA LABS|50.00|56.00|60|50.00", Row(win, 3, 0, 2, 4, 5, 6, 8, 9))
                   Assert.Equal("G Total : |3|350.00|392.00|450.00", Row(win, 5, 1, 2, 5, 6, 8))
                   ' A line with no free or replacement quantity (Null) still counts at its MRP.
                   db.Exec("insert into purchasedetail(sno, qtybilled, qtyfree, qtyrepl, Mrp, total, excisecstamt, discountamount, taxper) values('2', 1, null, null, 30, 0, 0, 0, 12);" &
                           "insert into transferindetail(sno, qtybilled, qtyfree, qtyrepl, Mrp, total, excisecstamt, discountamount, taxper) values('1', 1, null, null, 15, 0, 0, 0, 12);")
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection()
                   Call New ReportEssReport2Net().PurchaseReportAll_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' P-2 goes from 150 to 150 + 1 x 30 = 180 and T-1 from 60 to 60 + 1 x 15 = 75.
                   ' The G Total becomes 240 + 180 + 75 = 495. A Null free or replaced quantity
                   ' therefore adds as zero and does not blank the sum.
                   Assert.Equal("P-2|180|T-1|75|495.00", Row(win, 2, 0, 8) & "|" & Row(win, 3, 0, 8) & "|" & win.Cell(5, 8))
                   ' The older body, called directly: with no tax account the G Total still adds the bills' amounts.
                   db.Exec("update party set accounttype = 2 where pcode = 50;")
                   Dim win2 As New ReportWindow
                   ' PurchaseReportAll_Original takes the period twice, as month-first text and as
                   ' Date values, and it opens no dialogs. It writes into its own window, so the
                   ' rows asserted above stay untouched.
                   Call New ReportEssReport2Net().PurchaseReportAll_Original(win2, db.ConnectionString, "05/01/2024", "05/31/2024", #5/1/2024#, #5/31/2024#, 1, "", "OP")
                   ' The G Total row is looked up by its label in column 1 rather than at a fixed
                   ' row. It counts 2 bills and adds their invoice amounts, 224 + 112 = 336.
                   Assert.Equal("G Total|2|336.00", Row(win2, win2.FindRow(1, "G Total"), 1, 2, 5))
               End Sub)
    End Sub


    ''' <summary>Credit notes of May 2024: ALPHA PHARMA's note 1 (a sale return and a breakage) and BETA LABS's note 2.</summary>
    Private Shared Sub AddCreditNotes(db As TestDb)
        ' ACME CO, party 20 with accounttype 5, is the product company of both products. That lets
        ' the company-wise registers group every line under one company. Status 'F' lines are
        ' reported under SALE RETURN and 'B' lines under BREAKAGE.
        db.Exec("insert into party(pcode, pname, accounttype) values(20, 'ACME CO', 5);" &
                "insert into product(pno1, pno, pname, company, noofcase, weight) values(101, 'P1', 'PARACETAMOL', 20, 0, 0);" &
                "insert into product(pno1, pno, pname, company, noofcase, weight) values(102, 'C2', 'COUGH SYRUP', 20, 0, 0);" &
                "insert into credit(creditno, creditdate, pcode) values('1', '2024-05-10 00:00:00', 4);" &
                "insert into credit(creditno, creditdate, pcode) values('2', '2024-05-12 00:00:00', 9);" &
                "insert into creditdetail(creditno, pno1, quantity, quantityfree, amount, status, mrp, rate1, rate2, taxamount) values('1', 101, 10, 1, 100, 'F', 15, 10, 0, 12);" &
                "insert into creditdetail(creditno, pno1, quantity, quantityfree, amount, status, mrp, rate1, rate2, taxamount) values('1', 102, 5, 0, 50, 'B', 12, 10, 0, 6);" &
                "insert into creditdetail(creditno, pno1, quantity, quantityfree, amount, status, mrp, rate1, rate2, taxamount) values('2', 101, 4, 0, 40, 'F', 15, 10, 0, 4.8);")
    End Sub

    ''' <summary>
    ''' Party-wise credit note register. It is called twice per run, and each call is answered by
    ''' two AnswerSelection calls, one per selection dialog it opens. A third note dated 5 June sits
    ''' outside the period until the June call.
    ''' </summary>
    <Fact>
    Public Sub PartyWiseCreditNoteRegisterListsEachPartysReturnsByStatus()
        Dim db As TestDb = NewDb()
        AddCreditNotes(db)
        ' Note 3 belongs to BETA LABS and is dated outside the period. It must not show in the
        ' period's register but must be the only content of the June register.
        db.Exec("insert into credit(creditno, creditdate, pcode) values('3', '2024-06-05 00:00:00', 9);" &
                "insert into creditdetail(creditno, pno1, quantity, quantityfree, amount, status, mrp, rate1, rate2, taxamount) values('3', 102, 2, 0, 20, 'F', 12, 10, 0, 2.4);")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   AnswerSelection()
                   AnswerSelection()
                   ' The layout is party heading, then status heading, then product lines, with
                   ' the status headings sorted BREAKAGE before SALE RETURN. Each product line
                   ' shows name-code, product number, quantity, free and amount, and the party
                   ' total counts its lines and sums them: 5 + 10 = 15, free 1, amount 50 + 100 =
                   ' 150.
                   Call New ReportEssReport2Net().AS_PartyWiseCreditNoteRegister_290311(win, db.ConnectionString, #5/1/2024#, #5/31/2024#)
                   Assert.Equal("ALPHA PHARMA", win.Cell(2, 0))
                   Assert.Equal("BREAKAGE", win.Cell(3, 0))
                   Assert.Equal("COUGH SYRUP-102|C2|5||50.00", Row(win, 4, 0, 1, 2, 3, 4))
                   Assert.Equal("SALE RETURN", win.Cell(5, 0))
                   Assert.Equal("PARACETAMOL-101|P1|10|1|100.00", Row(win, 6, 0, 1, 2, 3, 4))
                   Assert.Equal("PARTY TOTAL : 2|15|1|150.00", Row(win, 7, 0, 2, 3, 4))
                   ' BETA LABS's block starts after ALPHA's total, and its only line is note 2's
                   ' PARACETAMOL, 4 for 40. The grand total counts 3 lines over both parties: 15 +
                   ' 4 = 19, free 1, amount 150 + 40 = 190.
                   Assert.Equal("PARACETAMOL-101|4|40.00", Row(win, 10, 0, 2, 4))
                   Assert.Equal("GRAND TOTAL : 3|19|1|190.00", Row(win, 12, 0, 2, 3, 4))
                   ' GROUP BY INVOICE ticked in the second dialog: the register with note numbers, rates and tax.
                   AnswerSelection()
                   AnswerSelection(2, 1)
                   ' The added True argument and the tick in the second dialog switch to the
                   ' invoice layout. It adds the note as CDT-2, its date, the party, rate1 in col
                   ' 9 and tax in col 11. The grand total's tax is 12 + 6 + 4.8 = 22.80.
                   Call New ReportEssReport2Net().AS_PartyWiseCreditNoteRegister_290311(win, db.ConnectionString, #5/1/2024#, #5/31/2024#, True)
                   Assert.Equal("PARACETAMOL-101|CDT-2|12/05/24|BETA LABS|4|40.00|10.00|4.80", Row(win, 10, 0, 2, 3, 4, 5, 7, 9, 11))
                   Assert.Equal("GRAND TOTAL : 3|19|190.00|22.80", Row(win, 12, 0, 5, 7, 11))
                   ' Called for June: June's note only.
                   AnswerSelection()
                   AnswerSelection()
                   ' Same dialogs, June period: only note 3 is left. The party heading and status
                   ' headings keep their rows, so COUGH SYRUP's 2 for 20 lands on row 4 as ALPHA's
                   ' line did before.
                   Call New ReportEssReport2Net().AS_PartyWiseCreditNoteRegister_290311(win, db.ConnectionString, #6/1/2024#, #6/30/2024#)
                   Assert.Equal("BETA LABS", win.Cell(2, 0))
                   Assert.Equal("COUGH SYRUP-102|C2|2||20.00", Row(win, 4, 0, 1, 2, 3, 4))
                   ' The selection rejected: no register.
                   Dim win2 As New ReportWindow
                   ' Pressing cmdReject on the party selection form leaves the fresh window
                   ' without any party heading. FindRow's -1 means no cell in column 0 holds the
                   ' name.
                   Answer(Of FrmCusparty)(Sub(f) f.cmdReject.PerformClick())
                   Call New ReportEssReport2Net().AS_PartyWiseCreditNoteRegister_290311(win2, db.ConnectionString, #5/1/2024#, #5/31/2024#)
                   Assert.Equal(-1, win2.FindRow(0, "ALPHA PHARMA"))
                   ' ALPHA PHARMA with a sale beside its credit note in May: the party header counts the two parties listed.
                   db.Exec("insert into sale(invno, invdate, pcode) values('S1', '2024-05-15 00:00:00', 4);")
                   Dim header As String = ""
                   ' The handler reads the column 2 header of the party grid before pressing OK.
                   ' It then confirms the dialog as the other runs do.
                   Answer(Of FrmCusparty)(Sub(f)
                                              header = f.MSHFlexGrid1.TextMatrix(0, 2)
                                              f.cmdOK.PerformClick()
                                          End Sub)
                   AnswerSelection()
                   Call New ReportEssReport2Net().AS_PartyWiseCreditNoteRegister_290311(win, db.ConnectionString, #5/1/2024#, #5/31/2024#)
                   ' ALPHA's sale and credit note together still give one entry, so the header
                   ' reads 2 rather than 3.
                   Assert.Equal("PARTY NAME (2)", header)
               End Sub)
    End Sub

    ''' <summary>The register grouped by invoice with company subtotals (and by supplier): each party's companies get their own heading and total.</summary>
    <Fact>
    Public Sub PartyWiseCreditNoteRegisterGroupedByCompanyTotalsEachCompanyOfEachParty()
        Dim db As TestDb = NewDb()
        AddCreditNotes(db)
        ' Adds a second BETA line, COUGH SYRUP breakage 2 for 20. It sets rate2 to 8 on every
        ' credit line so that each line has a rate1 - rate2 gap of 2.
        db.Exec("insert into creditdetail(creditno, pno1, quantity, quantityfree, amount, status, mrp, rate1, rate2, taxamount) values('2', 102, 2, 0, 20, 'B', 12, 10, 0, 2.4);" &
                "update creditdetail set rate2 = 8;")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   ' SUB TOTAL DIFFERENCE ticked (grid 4), then GROUP BY INVOICE: both parties return ACME CO's goods.
                   AnswerSelection(4, 1)
                   AnswerSelection(2, 1)
                   ' Both parties' goods all belong to ACME CO, so the row after each party
                   ' heading is the company heading. The check looks up BETA LABS by name so that
                   ' it does not depend on how many rows ALPHA's block takes.
                   Call New ReportEssReport2Net().AS_PartyWiseCreditNoteRegister_290311(win, db.ConnectionString, #5/1/2024#, #5/31/2024#)
                   Assert.Equal("ACME CO", win.Cell(win.FindRow(0, "BETA LABS") + 1, 0))
                   ' AMT DIFF is (10 - 8) x quantity: ALPHA's 15 give 30, BETA's 6 give 12.
                   Dim totals = Enumerable.Range(0, win.MSHFlexGrid1.Rows).Where(Function(r) win.Cell(r, 0).StartsWith("COMPANY TOTAL")).Select(Function(r) Row(win, r, 0, 5, 12)).ToArray()
                   Assert.Equal({"COMPANY TOTAL : 2|15|30", "COMPANY TOTAL : 2|6|12"}, totals)
                   ' GROUP BY SUPPLIER (Check1) as well: the same register.
                   Answer(Of FrmCusparty)(Sub(f)
                                              f.MSHFlexGrid4.set_TextMatrix(1, 1, "1")
                                              f.Check1.Checked = True
                                              f.cmdOK.PerformClick()
                                          End Sub)
                   AnswerSelection(2, 1)
                   Dim win2 As New ReportWindow
                   Call New ReportEssReport2Net().AS_PartyWiseCreditNoteRegister_290311(win2, db.ConnectionString, #5/1/2024#, #5/31/2024#)
                   Assert.Equal("ACME CO", win2.Cell(win2.FindRow(0, "BETA LABS") + 1, 0))
                   ' With the supplier grouping added, the company headings and the two totals,
                   ' 15/30 and 6/12, come out unchanged in the second window.
                   totals = Enumerable.Range(0, win2.MSHFlexGrid1.Rows).Where(Function(r) win2.Cell(r, 0).StartsWith("COMPANY TOTAL")).Select(Function(r) Row(win2, r, 0, 5, 12)).ToArray()
                   Assert.Equal({"COMPANY TOTAL : 2|15|30", "COMPANY TOTAL : 2|6|12"}, totals)
               End Sub)
    End Sub


    ''' <summary>
    ''' Company-wise credit note register, through its two bodies as the host calls them. The host
    ''' loads the three invoice types into the selection with Sk_LoadCusparty before each call, and
    ''' the ticks answered by AnswerSelection decide which statuses are read.
    ''' </summary>
    <Fact>
    Public Sub CompanyWiseCreditNoteRegisterGroupsReturnsByProductCompany()
        Dim db As TestDb = NewDb()
        AddCreditNotes(db)
        ' ZETA LTD (party 30) is the company of a third product, ZINC TABS, with a case size of 4
        ' and a unit weight of 0.2. Its single line on note 2 has rate2 9 against rate1 10.
        db.Exec("insert into party(pcode, pname, accounttype) values(30, 'ZETA LTD', 5);" &
                "insert into product(pno1, pno, pname, company, noofcase, weight) values(103, 'Z3', 'ZINC TABS', 30, 4, 0.2);" &
                "insert into creditdetail(creditno, pno1, quantity, quantityfree, amount, status, mrp, rate1, rate2, taxamount) values('2', 103, 6, 0, 60, 'F', 12, 10, 9, 7.2);")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   ' The host shows the invoice types first; the bodies read the ticks (none: all but price differences).
                   AnswerSelection()
                   Sk_LoadCusparty("SALE RETURN,BREAKAGE,EXPIRED", 1)
                   ' The string arguments carry the selection the host would pass: the party codes
                   ' "4,9", the product codes "101,102,103", and the company names and codes in
                   ' matching order. The two False flags just before the product codes leave the
                   ' party grouping off.
                   Call New ReportEssReport2Net().AS_Comp_WithoutINVGroup_290311(win, db.ConnectionString, #5/1/2024#, #5/31/2024#, False, False, "4,9", "", False, False, "101,102,103", "", "ACME CO,ZETA LTD", "20,30")
                   Assert.Equal("ACME CO", win.Cell(2, 0))
                   Assert.Equal("COUGH SYRUP-102|C2|5||50.00", Row(win, 4, 0, 1, 2, 3, 4))
                   ' Lines are merged per product within each status. PARACETAMOL's sale returns
                   ' from notes 1 and 2 show as one row with 10 + 4 = 14, free 1 and 100 + 40 =
                   ' 140, and the count in COMPANY TOTAL is that of these rows, 2.
                   Assert.Equal("PARACETAMOL-101|P1|14|1|140.00", Row(win, 6, 0, 1, 2, 3, 4))
                   Assert.Equal("COMPANY TOTAL : 2|19|1|190.00", Row(win, 7, 0, 2, 3, 4))
                   Assert.Equal("ZETA LTD", win.Cell(8, 0))
                   Assert.Equal("ZINC TABS-103|6|60.00", Row(win, 10, 0, 2, 4))
                   ' The grand total adds ZETA's block of one ZINC TABS row: rows 2 + 1 = 3,
                   ' quantity 19 + 6 = 25, free 1 and amount 190 + 60 = 250.
                   Assert.Equal("GRAND TOTAL : 3|25|1|250.00", Row(win, 12, 0, 2, 3, 4))
                   ' SALE RETURN ticked: the register by note.
                   AnswerSelection(1, 1)
                   Sk_LoadCusparty("SALE RETURN,BREAKAGE,EXPIRED", 1)
                   Call New ReportEssReport2Net().AS_CompWiseCreditNoteRegister_INVGroup_290311(win, db.ConnectionString, #5/1/2024#, #5/31/2024#, False, False, "4,9", "", False, False, "101,102,103", "", "20,30")
                   Assert.Equal("PARACETAMOL-101|CDT-2|12/05/24|BETA LABS|4|40.00|4.80", Row(win, 5, 0, 2, 3, 4, 5, 7, 11))
                   Assert.Equal("COMPANY TOTAL : 2|14|1|140.00|16.80", Row(win, 6, 0, 5, 6, 7, 11))
                   ' ZINC TABS: 6 in cases of 4, weighing 6 x 0.2 (a Double, as Jet gives it).
                   Assert.Equal("ZINC TABS-103|CDT-2|6|60.00|9.00|7.20|6.00|1-2|1.2", Row(win, 10, 0, 2, 5, 7, 10, 11, 12, 13, 14))
                   ' The grand total keeps only sale returns: 10 + 4 + 6 = 20 units and 100 + 40 +
                   ' 60 = 200. The tax adds 12 + 4.8 + 7.2 = 24 and the difference is 6, because
                   ' ACME's lines have rate2 0 here and add no difference.
                   Assert.Equal("GRAND TOTAL : 3|20|200.00|24.00|6.00", Row(win, 12, 0, 5, 7, 11, 12))
               End Sub)
    End Sub

    ''' <summary>
    ''' The company-wise register with the party grouping flag set, the True just before the product
    ''' codes. Each company's lines are sub-grouped by the returning party, and the note data gives
    ''' ACME CO two lines from each party and ZETA LTD one line from each.
    ''' </summary>
    <Fact>
    Public Sub CompanyWiseCreditNoteRegisterGroupedByPartyKeepsEachPartysRowsTogether()
        Dim db As TestDb = NewDb()
        AddCreditNotes(db)
        ' ZINC TABS gets case size 0 here, and its two lines come from different notes, so under
        ' ZETA LTD the ALPHA line and the BETA line fall under different parties.
        db.Exec("insert into party(pcode, pname, accounttype) values(30, 'ZETA LTD', 5);" &
                "insert into product(pno1, pno, pname, company, noofcase, weight) values(103, 'Z3', 'ZINC TABS', 30, 0, 0);" &
                "insert into creditdetail(creditno, pno1, quantity, quantityfree, amount, status, mrp, rate1, rate2, taxamount) values('2', 102, 2, 0, 20, 'B', 12, 10, 0, 2.4);" &
                "insert into creditdetail(creditno, pno1, quantity, quantityfree, amount, status, mrp, rate1, rate2, taxamount) values('1', 103, 6, 0, 60, 'F', 12, 10, 0, 7.2);" &
                "insert into creditdetail(creditno, pno1, quantity, quantityfree, amount, status, mrp, rate1, rate2, taxamount) values('2', 103, 3, 0, 30, 'F', 12, 10, 0, 3.6);")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim names As String() = {"ACME CO", "ZETA LTD", "ALPHA PHARMA", "BETA LABS"}
                   ' Grouped by party: ACME CO's returns by ALPHA PHARMA (2 lines) then by BETA LABS (2 lines), then ZETA LTD's.
                   AnswerSelection()
                   Sk_LoadCusparty("SALE RETURN,BREAKAGE,EXPIRED", 1)
                   Call New ReportEssReport2Net().AS_Comp_WithoutINVGroup_290311(win, db.ConnectionString, #5/1/2024#, #5/31/2024#, False, False, "4,9", "", False, True, "101,102,103", "", "ACME CO,ZETA LTD", "20,30")
                   ' The expected array holds two PARTY TOTAL rows, ACME's two party groups.
                   ' ALPHA's PARACETAMOL 10 plus COUGH SYRUP 5 gives 15, and BETA's 4 plus 2 gives
                   ' 6, each over 2 lines.
                   Dim totals = Enumerable.Range(0, win.MSHFlexGrid1.Rows).Where(Function(r) win.Cell(r, 0).StartsWith("PARTY TOTAL")).Select(Function(r) Row(win, r, 0, 2)).ToArray()
                   Assert.Equal({"PARTY TOTAL : 2|15", "PARTY TOTAL : 2|6"}, totals)
                   ' By note: each party's heading once under each company.
                   AnswerSelection()
                   Sk_LoadCusparty("SALE RETURN,BREAKAGE,EXPIRED", 1)
                   Call New ReportEssReport2Net().AS_CompWiseCreditNoteRegister_INVGroup_290311(win, db.ConnectionString, #5/1/2024#, #5/31/2024#, False, False, "4,9", "", False, True, "101,102,103", "", "20,30")
                   ' Every column 0 cell equal to a company or party name is collected in grid
                   ' order. Under each company the party headings come once each, ALPHA before
                   ' BETA, and the company heading comes first.
                   Dim headings = Enumerable.Range(0, win.MSHFlexGrid1.Rows).Select(Function(r) win.Cell(r, 0)).Where(Function(t) names.Contains(t)).ToArray()
                   Assert.Equal({"ACME CO", "ALPHA PHARMA", "BETA LABS", "ZETA LTD", "ALPHA PHARMA", "BETA LABS"}, headings)
                   ' In the by-note body the quantity sits in column 5 rather than column 2. The
                   ' two totals come out the same as in the merged body.
                   totals = Enumerable.Range(0, win.MSHFlexGrid1.Rows).Where(Function(r) win.Cell(r, 0).StartsWith("PARTY TOTAL")).Select(Function(r) Row(win, r, 0, 5)).ToArray()
                   Assert.Equal({"PARTY TOTAL : 2|15", "PARTY TOTAL : 2|6"}, totals)
               End Sub)
    End Sub


    ''' <summary>
    ''' Scheme difference report. Each product's purchase scheme, billed + free on its purchase
    ''' line, is compared with every period sale line of it. Only sales whose free-per-billed ratio
    ''' differs are listed, under a heading row per product.
    ''' </summary>
    <Fact>
    Public Sub SchemeDifferenceListsSalesWhoseFreeQuantityDiffersFromThePurchaseScheme()
        Dim db As TestDb = NewDb()
        ' The schemes are PARACETAMOL 10 + 1 and COUGH SYRUP 12 + 0. Sale 13 is dated outside the
        ' period. Sale 14 repeats PARACETAMOL's scheme exactly, so it should not be listed.
        db.Exec("insert into product(pno1, pno, pname, company) values(101, 'P1', 'PARACETAMOL', 20);" &
                "insert into product(pno1, pno, pname, company) values(102, 'C2', 'COUGH SYRUP', 20);" &
                "insert into purchasedetail(sno, pno1, qtybilled, qtyfree) values('1', 101, 10, 1);" &
                "insert into purchasedetail(sno, pno1, qtybilled, qtyfree) values('1', 102, 12, 0);" &
                "insert into sale(invno, invdate, pcode) values('11', '2024-05-05 00:00:00', 4);" &
                "insert into sale(invno, invdate, pcode) values('12', '2024-05-06 00:00:00', 9);" &
                "insert into sale(invno, invdate, pcode) values('13', '2024-06-01 00:00:00', 4);" &
                "insert into saledetail(invno, pno1, quantity, freequantity) values('11', 101, 7, 0);" &
                "insert into saledetail(invno, pno1, quantity, freequantity) values('11', 102, 12, 0);" &
                "insert into saledetail(invno, pno1, quantity, freequantity) values('12', 101, 12, 1);" &
                "insert into saledetail(invno, pno1, quantity, freequantity) values('12', 102, 6, 0);" &
                "insert into saledetail(invno, pno1, quantity, freequantity) values('13', 101, 7, 0);" &
                "insert into sale(invno, invdate, pcode) values('14', '2024-05-07 00:00:00', 4);" &
                "insert into saledetail(invno, pno1, quantity, freequantity) values('14', 101, 10, 1);")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   ' Sales (type 1) of the two products, one row per product heading (G_PROD 1).
                   Call New ReportEssReport2Net().NK_PurchaseScheme(win, db.ConnectionString, "05/01/2024", "05/31/2024", #5/1/2024#, #5/31/2024#, 1, "101,102", Nothing, Nothing, 1, #4/30/2024#, "OP")
                   Assert.Equal("COUGH SYRUP", win.Cell(1, 2))
                   ' COUGH SYRUP's heading comes first, in column 2. Sale 11's 12 + 0 matches the
                   ' 12 + 0 scheme and is left out, while sale 12's 6 + 0 is listed with the
                   ' scheme shown as "12+0".
                   Assert.Equal("SALE-12|06/05/24|BETA LABS|COUGH SYRUP|12+0|6 + 0", Row(win, 2, 0, 1, 2, 3, 4, 5))
                   Assert.Equal("PARACETAMOL", win.Cell(3, 2))
                   ' Both PARACETAMOL sales differ from 10 + 1: sale 11's 7 + 0 and sale 12's 12 +
                   ' 1. Rows follow sale number within the product.
                   Assert.Equal("SALE-11|ALPHA PHARMA|10+1|7 + 0", Row(win, 4, 0, 2, 4, 5))
                   Assert.Equal("SALE-12|BETA LABS|10+1|12 + 1", Row(win, 5, 0, 2, 4, 5))
                   ' Sale 14 keeps the scheme (10 + 1: format(10/1,'###0.00') equals 10, as numbers in Jet).
                   Assert.Equal("", win.Cell(6, 0))
               End Sub)
    End Sub


    ''' <summary>
    ''' Return to supplier, product wise. Each product's returns on debit notes in the period are
    ''' summed by status, and the replacements received on purchases and transfers in are set
    ''' against them. Products appear under their company, which is the supplier code here.
    ''' </summary>
    <Fact>
    Public Sub ReturnToSupplierProductWiseSetsReturnsAgainstReplacementsReceived()
        Dim db As TestDb = NewDb()
        ' Products 101 and 102 belong to company 4 (ALPHA PHARMA) and 103 to company 9. Debit note
        ' 3, with its 50 units, is dated outside the period.
        db.Exec("insert into product(pno1, pno, pname, company) values(101, 'P1', 'PARACETAMOL', 4);" &
                "insert into product(pno1, pno, pname, company) values(102, 'C2', 'COUGH SYRUP', 4);" &
                "insert into product(pno1, pno, pname, company) values(103, 'Z3', 'ZINC TABS', 9);" &
                "insert into debit(creditno, creditdate, pcode) values('1', '2024-05-10 00:00:00', 4);" &
                "insert into debit(creditno, creditdate, pcode) values('2', '2024-05-20 00:00:00', 9);" &
                "insert into debit(creditno, creditdate, pcode) values('3', '2024-06-20 00:00:00', 4);" &
                "insert into debitdetail(creditno, pno1, quantity, quantityfree, status) values('1', 101, 5, 1, 'F');" &
                "insert into debitdetail(creditno, pno1, quantity, quantityfree, status) values('1', 101, 2, 0, 'E');" &
                "insert into debitdetail(creditno, pno1, quantity, quantityfree, status) values('1', 102, 3, 0, 'B');" &
                "insert into debitdetail(creditno, pno1, quantity, quantityfree, status) values('2', 103, 4, 0, 'F');" &
                "insert into debitdetail(creditno, pno1, quantity, quantityfree, status) values('3', 101, 50, 0, 'F');" &
                "insert into purchase(sno, sdate, pcode) values('1', '2024-05-05 00:00:00', 4);" &
                "insert into purchasedetail(sno, pno1, qtyrepl) values('1', 101, 2);" &
                "insert into transferin(sno, sdate, pcode) values('1', '2024-05-06 00:00:00', 4);" &
                "insert into transferindetail(sno, pno1, qtyrepl) values('1', 101, 1);")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(2, 1)
                   ' The tick chooses ALPHA PHARMA alone, so ZINC TABS of supplier 9 never
                   ' appears.
                   Dim result = New ReportEssReport2Net().NK_PRODUCT_WISE_RETURN_SUPPLIER_MAIN(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("RETURN TO SUPPLIER PRODUCT WISE|PMS|5", DispRecord(1, 0))
                   ' Returned (sale return, breakage, expiry), their total, replacements received and the balance.
                   Assert.Equal("102|COUGH SYRUP||3|0|3.00|0|3", Row(win, 3, 0, 1, 2, 3, 4, 5, 6, 7))
                   ' PARACETAMOL's sale return counts free goods too, 5 + 1 = 6. With the expired
                   ' 2 the total is 8, less the 2 + 1 = 3 replaced gives a balance of 5. Row 2
                   ' holds the supplier heading, so the products start at row 3.
                   Assert.Equal("101|PARACETAMOL|6|0.00|2.00|8.00|3|5", Row(win, 4, 0, 1, 2, 3, 4, 5, 6, 7))
                   ' the yellow heading row names the supplier
                   Assert.Equal("ALPHA PHARMA", win.Cell(2, 1))
                   Assert.Equal(-1, win.FindRow(0, "103"))
                   ' Fast mode, no supplier ticked: every supplier.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection()
                   ' The _Fast body takes the same arguments and dialogs. With nothing ticked it
                   ' lists supplier 9 too, and it writes a zero breakage as "0" where the other
                   ' body wrote "0.00".
                   Call New ReportEssReport2Net().NK_PRODUCT_WISE_RETURN_SUPPLIER_MAIN_Fast(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal("101|6|0|2.00|8.00|3|5", Row(win, 4, 0, 2, 3, 4, 5, 6, 7))
                   ' ZINC TABS is supplier 9's only product: 4 returned, nothing replaced, balance
                   ' 4. It lands on row 6 after that supplier's heading row.
                   Assert.Equal("103|ZINC TABS|4|0|0.00|4.00|0|4", Row(win, 6, 0, 1, 2, 3, 4, 5, 6, 7))
                   ' a breakage line of COUGH SYRUP with no free quantity (Null) still counts its 4
                   db.Exec("insert into debitdetail(creditno, pno1, quantity, quantityfree, status) values('1', 102, 4, null, 'B');")
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(2, 1)
                   Call New ReportEssReport2Net().NK_PRODUCT_WISE_RETURN_SUPPLIER_MAIN(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' Both bodies give breakage 3 + 4 = 7, a total of 7.00 and a balance of 7. Col
                   ' 4 is skipped because it is the breakage cell itself.
                   Assert.Equal("102|7|7.00|7", Row(win, 3, 0, 3, 5, 7))
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(2, 1)
                   Call New ReportEssReport2Net().NK_PRODUCT_WISE_RETURN_SUPPLIER_MAIN_Fast(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal("102|7|7.00|7", Row(win, 3, 0, 3, 5, 7))
               End Sub)
    End Sub


    ''' <summary>
    ''' Purchase product detail. One grid row is written per unit of each line of the ticked bills,
    ''' counting billed, free and replaced units. Two selection dialogs are answered per call.
    ''' </summary>
    <Fact>
    Public Sub PurchaseProductWiseListsOneRowPerUnitOfTheTickedBills()
        Dim db As TestDb = NewDb()
        ' Bill 1 has PARACETAMOL 2 + 1, bill 2 COUGH SYRUP 1, and transfer T-1 ZINC TABS 2. The
        ' rates are set apart (MRP, sale, purchase and trade rate) so that each lands in its own
        ' column.
        db.Exec("insert into product(pno1, pno, pname, company, groupname) values(101, 'P1', 'PARACETAMOL', 4, 'TABLET');" &
                "insert into product(pno1, pno, pname, company, groupname) values(102, 'C2', 'COUGH SYRUP', 4, 'SYRUP');" &
                "insert into product(pno1, pno, pname, company, groupname) values(103, 'Z3', 'ZINC TABS', 9, 'TABLET');" &
                "insert into purchase(type, sno, sdate, pcode) values('P', '1', '2024-05-10 00:00:00', 4);" &
                "insert into purchase(type, sno, sdate, pcode) values('P', '2', '2024-05-20 00:00:00', 4);" &
                "insert into purchasedetail(sno, pno1, qtybilled, qtyfree, qtyrepl, Mrp, Salerate, purchaserate, Traderate) values('1', 101, 2, 1, 0, 15, 13.5, 10, 12);" &
                "insert into purchasedetail(sno, pno1, qtybilled, qtyfree, qtyrepl, Mrp, Salerate, purchaserate, Traderate) values('2', 102, 1, 0, 0, 40, 36, 30, 33);" &
                "insert into transferin(type, sno, sdate, pcode) values('T', '1', '2024-05-15 00:00:00', 9);" &
                "insert into transferindetail(sno, pno1, qtybilled, qtyfree, qtyrepl, Mrp, Salerate, purchaserate, Traderate) values('1', 103, 2, 0, 0, 8, 7, 5, 6);")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   AnswerSelection(1, 1)
                   Dim result = New ReportEssReport2Net().Sk_PurProductDetailSno_100909_main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("Purchase Product Wise Report|PMS|5", DispRecord(1, 0))
                   ' Bill P-1 holds 2 + 1 free: three rows.
                   For r = 1 To 3
                       Assert.Equal("P1|PARACETAMOL|15.00|13.50|10.00|12.00|101|ALPHA PHARMA|TABLET|P-1", Row(win, r, 0, 1, 2, 3, 4, 5, 6, 7, 8, 9))
                   Next
                   ' The header, 3 unit rows and one more row make 5, so bill P-2 and the transfer
                   ' are left out by the ticks.
                   Assert.Equal(5, win.MSHFlexGrid1.Rows)
                   ' Nothing ticked: every bill of both kinds.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection()
                   AnswerSelection()
                   Call New ReportEssReport2Net().Sk_PurProductDetailSno_100909_main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' With no tick, rows come sorted with COUGH SYRUP first (1 unit of P-2), then 3
                   ' PARACETAMOL rows, then 2 ZINC TABS rows of T-1. The 6 unit rows plus header
                   ' and last row give 8.
                   Assert.Equal("COUGH SYRUP|40.00|P-2", Row(win, 1, 1, 2, 9))
                   Assert.Equal("ZINC TABS|8.00|BETA LABS|T-1", Row(win, 6, 1, 2, 7, 9))
                   Assert.Equal(8, win.MSHFlexGrid1.Rows)
                   ' A line with no free or replacement quantity (Null) still gives one row per unit.
                   db.Exec("insert into purchasedetail(sno, pno1, qtybilled, qtyfree, qtyrepl, Mrp, Salerate, purchaserate, Traderate) values('2', 101, 2, null, null, 15, 13.5, 10, 12);" &
                           "insert into transferindetail(sno, pno1, qtybilled, qtyfree, qtyrepl, Mrp, Salerate, purchaserate, Traderate) values('1', 101, 1, null, null, 15, 13.5, 10, 12);")
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection()
                   AnswerSelection()
                   Call New ReportEssReport2Net().Sk_PurProductDetailSno_100909_main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Dim bills = Enumerable.Range(1, win.MSHFlexGrid1.Rows - 2).Select(Function(r) win.Cell(r, 1) & " " & win.Cell(r, 9)).ToArray()
                   ' The added lines have Null free and replaced quantities, yet they still give 2
                   ' rows for P-2 and 1 for T-1. That makes 8 + 3 = 11 rows, and the range from 1
                   ' to Rows - 2 leaves out the header and the last row.
                   Assert.Equal({2, 1, 11}, {bills.Count(Function(b) b = "PARACETAMOL P-2"), bills.Count(Function(b) b = "PARACETAMOL T-1"), win.MSHFlexGrid1.Rows})
               End Sub)
    End Sub


    ''' <summary>
    ''' Product-wise purchase for the ticked suppliers. Their bills' lines in the period are summed
    ''' per product, and net is derived as amount + tax - discount. GAMMA DRUGS, code 12, is added
    ''' as a third supplier so that ticking the last entry of the list can be checked.
    ''' </summary>
    <Fact>
    Public Sub ProductWisePurchaseSumsTheTickedSuppliersPurchasesByProduct()
        Dim db As TestDb = NewDb()
        db.Exec("insert into party(pcode, pname, accounttype) values(12, 'GAMMA DRUGS', 2);" &
                "insert into product(pno1, pno, pname, company) values(101, 'P1', 'PARACETAMOL', 4);" &
                "insert into product(pno1, pno, pname, company) values(102, 'C2', 'COUGH SYRUP', 4);" &
                "insert into purchase(type, sno, sdate, pcode) values('P', '1', '2024-05-10 00:00:00', 4);" &
                "insert into purchase(type, sno, sdate, pcode) values('P', '2', '2024-05-20 00:00:00', 4);" &
                "insert into purchase(type, sno, sdate, pcode) values('P', '3', '2024-05-21 00:00:00', 9);" &
                "insert into purchasedetail(sno, pno1, qtybilled, qtyfree, qtyrepl, total, discountamount, tax) values('1', 101, 10, 1, 0, 100, 5, 12);" &
                "insert into purchasedetail(sno, pno1, qtybilled, qtyfree, qtyrepl, total, discountamount, tax) values('2', 101, 20, 2, 1, 200, 10, 24);" &
                "insert into purchasedetail(sno, pno1, qtybilled, qtyfree, qtyrepl, total, discountamount, tax) values('2', 102, 3, 0, 0, 90, 0, 10.8);" &
                "insert into purchasedetail(sno, pno1, qtybilled, qtyfree, qtyrepl, total, discountamount, tax) values('3', 102, 7, 0, 0, 700, 0, 84);" &
                "insert into purchase(type, sno, sdate, pcode) values('P', '4', '2024-05-22 00:00:00', 12);" &
                "insert into purchasedetail(sno, pno1, qtybilled, qtyfree, qtyrepl, total, discountamount, tax) values('4', 102, 2, 0, 0, 60, 0, 7.2);")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   ' These ticks choose ALPHA PHARMA only, so BETA's bill 3 (COUGH SYRUP 7 for
                   ' 700) and GAMMA's bill 4 stay out.
                   AnswerSelection(1, 1, 2, 1)
                   Dim result = New ReportEssReport2Net().PurchaseReportProductBySupplier_MAIN(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("PRODUCT WISE PURCHASE (SUPPLIER DETAIL)|PMS|3", DispRecord(1, 0))
                   ' ALPHA PHARMA's bills 1 and 2 only; net = amount + tax - discount.
                   Assert.Equal("102|COUGH SYRUP|3|0.00|0.00|90.00|0.00|10.80|100.80", Row(win, 1, 0, 1, 2, 3, 4, 5, 6, 7, 8))
                   ' PARACETAMOL merges bills 1 and 2: billed 10 + 20 = 30, free 1 + 2 = 3,
                   ' replaced 1, amount 300, discount 5 + 10 = 15, tax 12 + 24 = 36. Net is 300 +
                   ' 36 - 15 = 321.
                   Assert.Equal("101|PARACETAMOL|30|3.00|1.00|300.00|15.00|36.00|321.00", Row(win, 2, 0, 1, 2, 3, 4, 5, 6, 7, 8))
                   ' The grand total adds both products: amount 90 + 300 = 390, discount 15, tax
                   ' 10.8 + 36 = 46.80, net 100.80 + 321 = 421.80.
                   Assert.Equal("GRAND TOTAL : |390.00|15.00|46.80|421.80", Row(win, 4, 1, 5, 6, 7, 8))
                   ' ALPHA PHARMA and GAMMA DRUGS, the last supplier of the list: GAMMA's bill 4 is counted too.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1, 2, 1, 2, 3)
                   Call New ReportEssReport2Net().PurchaseReportProductBySupplier_MAIN(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' GAMMA's bill 4 adds COUGH SYRUP 2 for 60 with tax 7.2, giving 3 + 2 = 5, 150,
                   ' 18 and a net of 168. The grand total becomes 390 + 60 = 450, tax 54 and net
                   ' 489.
                   Assert.Equal("102|COUGH SYRUP|5|0.00|0.00|150.00|0.00|18.00|168.00", Row(win, 1, 0, 1, 2, 3, 4, 5, 6, 7, 8))
                   Assert.Equal("GRAND TOTAL : |450.00|15.00|54.00|489.00", Row(win, 4, 1, 5, 6, 7, 8))
                   ' No supplier ticked: a message, and no report.
                   Dim told As Boolean = False
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   ' A tick that chooses no supplier makes the entry point show a message form.
                   ' The handler records it and closes it, and the call returns Nothing instead of
                   ' a result.
                   AnswerSelection(1, 1)
                   Answer(Of Form)(Sub(f)
                                       told = True
                                       f.Close()
                                   End Sub)
                   Assert.Null(New ReportEssReport2Net().PurchaseReportProductBySupplier_MAIN(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP"))
                   Assert.True(told)
               End Sub)
    End Sub


    ''' <summary>
    ''' Supplier-wise bill detail. The first row of a bill carries its header: party, address, TIN,
    ''' bill, invoice number, date and invoice date. Each line then shows code, quantity, amount,
    ''' tax and net, and an INV TOTAL row adds the bill's cash discount, freight, round off and
    ''' gross.
    ''' </summary>
    <Fact>
    Public Sub SupplierWiseBillDetailListsBillLinesWithInvoiceTotals()
        Dim db As TestDb = NewDb()
        ' Party 4 gets address2 and bstno for the header row. The purchase carries cash discount
        ' 2, freight 3 and round off 0.2, while the transfer in leaves those three Null. The P-2
        ' and T-2 bills are dated before the period.
        db.Exec("update party set address2 = 'PUNE', bstno = 'TIN-4' where pcode = 4;" &
                "insert into product(pno1, pno, pname, company) values(101, 'P1', 'PARACETAMOL', 4);" &
                "insert into product(pno1, pno, pname, company) values(102, 'C2', 'COUGH SYRUP', 4);" &
                "insert into product(pno1, pno, pname, company) values(103, 'Z3', 'ZINC TABS', 9);" &
                "insert into purchase(type, sno, sdate, invno, invdate, pcode, cashdiscountamount, frieght, roundedoff, gross) values('P', '1', '2024-05-10 00:00:00', 'A1', '2024-05-09 00:00:00', 4, 2, 3, 0.2, 210);" &
                "insert into purchasedetail(sno, pno1, qtybilled, total, discountamount, tax) values('1', 101, 10, 100, 5, 11.4);" &
                "insert into purchasedetail(sno, pno1, qtybilled, total, discountamount, tax) values('1', 102, 3, 90, 0, 10.8);" &
                "insert into transferin(type, sno, sdate, invno, invdate, pcode, gross) values('T', '1', '2024-05-15 00:00:00', 'C3', '2024-05-14 00:00:00', 9, 56);" &
                "insert into transferindetail(sno, pno1, qtybilled, total, discountamount, tax) values('1', 103, 4, 50, 0, 6);" &
                "insert into purchase(type, sno, sdate, invno, invdate, pcode, gross) values('P', '2', '2024-04-20 00:00:00', 'A0', '2024-04-20 00:00:00', 4, 100);" &
                "insert into purchasedetail(sno, pno1, qtybilled, total, discountamount, tax) values('2', 101, 10, 100, 0, 0);" &
                "insert into transferin(type, sno, sdate, invno, invdate, pcode, gross) values('T', '2', '2024-04-20 00:00:00', 'C0', '2024-04-20 00:00:00', 9, 50);" &
                "insert into transferindetail(sno, pno1, qtybilled, total, discountamount, tax) values('2', 103, 4, 50, 0, 0);")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   Dim result = New ReportEssReport2Net().SK_PartyPurchTranSferInReport_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("SUPPLIER WISE BILL DETAIL|PMS|3", DispRecord(1, 0))
                   ' The dates come out day first as dd/MM/yy although the period was given month
                   ' first.
                   Assert.Equal("ALPHA PHARMA|MAIN ROAD, PUNE|TIN-4|P-1|A1|10/05/24|09/05/24", Row(win, 1, 0, 1, 2, 3, 4, 5, 6))
                   ' Amount is the line total less its discount; net adds the tax.
                   Assert.Equal("101|10|95.00|11.40|106.40", Row(win, win.FindRow(7, "PARACETAMOL"), 8, 9, 10, 11, 12))
                   Assert.Equal("102|3|90.00|10.80|100.80", Row(win, win.FindRow(7, "COUGH SYRUP"), 8, 9, 10, 11, 12))
                   ' The invoice total sums the two lines: quantity 10 + 3 = 13, amount 95 + 90 =
                   ' 185, tax 11.4 + 10.8 = 22.20, net 207.20. The last four cells show the bill's
                   ' own cash discount 2, freight 3, round off 0.20 and stored gross 210, not a
                   ' recomputed figure.
                   Assert.Equal("INV TOTAL : |13|185.00|22.20|207.20|2.00|3.00|0.20|210.00", Row(win, 3, 2, 9, 10, 11, 12, 13, 14, 15, 16))
                   Assert.Equal(-1, win.FindRow(3, "T-1"))
                   ' The period is read month first: the bills of 20 April are not in 1-31 May.
                   Assert.Equal(-1, win.FindRow(3, "P-2"))
                   ' Both ticked: the transfer's cash discount, freight and round off, left blank (Null), are 0.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   ' Ticking both kinds adds T-1. Its Null cash discount, freight and round off
                   ' show as 0.00, and col 16 shows its stored gross of 56.
                   AnswerSelection(1, 1, 1, 2)
                   Call New ReportEssReport2Net().SK_PartyPurchTranSferInReport_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal("0.00|0.00|0.00|56.00", Row(win, win.FindRow(3, "T-1"), 13, 14, 15, 16))
                   ' The 22 March 2018 version, nothing ticked: purchases and transfers in.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection()
                   ' With nothing ticked, SK_PartyPurchTranSferInReport_Main_g220318 lists both
                   ' kinds. BETA's transfer is on row 4 after ALPHA's bill, its two lines and its
                   ' total.
                   Call New ReportEssReport2Net().SK_PartyPurchTranSferInReport_Main_g220318(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal("BETA LABS|T-1|ZINC TABS|4|50.00|6.00|56.00|56.00", Row(win, 4, 0, 3, 7, 9, 10, 11, 12, 16))
                   ' The grand total adds the bills: quantity 13 + 4 = 17, amount 185 + 50 = 235,
                   ' tax 22.2 + 6 = 28.20, net 207.2 + 56 = 263.20, gross 210 + 56 = 266.
                   Assert.Equal("GRAND TOTAL|17|235.00|28.20|263.20|266.00", Row(win, 6, 2, 9, 10, 11, 12, 16))
                   Assert.Equal("0.00|0.00|0.00", Row(win, 4, 13, 14, 15))
                   Assert.Equal(-1, win.FindRow(3, "P-2"))
                   Assert.Equal(-1, win.FindRow(3, "T-2"))
                   ' The 21 March 2018 version, TRANSFER IN ticked.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 2)
                   ' With only TRANSFER IN ticked, SK_PartyPurchTranSferInReport_Main_210318
                   ' starts directly with T-1 on row 1 and leaves out P-1. Its column 4 carries
                   ' the invoice number C3.
                   Call New ReportEssReport2Net().SK_PartyPurchTranSferInReport_Main_210318(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal("BETA LABS|T-1|C3|ZINC TABS|4|50.00|6.00|56.00|56.00", Row(win, 1, 0, 3, 4, 7, 9, 10, 11, 12, 16))
                   Assert.Equal(-1, win.FindRow(3, "P-1"))
                   Assert.Equal(-1, win.FindRow(3, "T-2"))
                   ' Both ticked: the blank figures of the transfer after the purchase are 0.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1, 1, 2)
                   Call New ReportEssReport2Net().SK_PartyPurchTranSferInReport_Main_210318(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' Here the transfer comes after the purchase in the same grid. The assertion
                   ' checks that its blank figures still come out as 0.00, not as the purchase's
                   ' 2, 3 and 0.20.
                   Assert.Equal("0.00|0.00|0.00", Row(win, win.FindRow(3, "T-1"), 13, 14, 15))
               End Sub)
    End Sub


    ''' <summary>
    ''' Sale order bill-wise report over the orderin table. Orders are grouped under a party heading
    ''' with a per-party TOTAL and a final G TOTAL, each counting orders and summing total, other
    ''' adjustment and gross.
    ''' </summary>
    <Fact>
    Public Sub SaleOrderBillWiseListsTheTickedPartysOrdersWithTotals()
        Dim db As TestDb = NewDb()
        ' The party 4 orders are 1 and 2 in the period plus order 4 outside it. Order 3 belongs to
        ' party 9. Only order 1 carries a narration, header and footer, which show in cols 6 to 8.
        db.Exec("insert into orderin(sno, date, pcode, noofitem, total, otheradj, gross, narration, header, footer) values('1', '2024-05-03 00:00:00', 4, '3', 300, 5, 305, 'URGENT', 'H1', 'F1');" &
                "insert into orderin(sno, date, pcode, noofitem, total, otheradj, gross, narration, header, footer) values('2', '2024-05-08 00:00:00', 4, '1', 100, 0, 100, '', '', '');" &
                "insert into orderin(sno, date, pcode, noofitem, total, otheradj, gross, narration, header, footer) values('3', '2024-05-09 00:00:00', 9, '2', 50, 0, 50, '', '', '');" &
                "insert into orderin(sno, date, pcode, noofitem, total, otheradj, gross, narration, header, footer) values('4', '2024-06-01 00:00:00', 4, '5', 999, 0, 999, '', '', '');")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   Dim result = New ReportEssReport2Net().NK_OrderinBillwise210713_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("Godown Transfer Product Wise|PMS|5", DispRecord(1, 0))
                   Assert.Equal("ALPHA PHARMA", win.Cell(2, 1))
                   Assert.Equal("1|03/05/24|3|300.00|5.00|305.00|URGENT|H1|F1", Row(win, 3, 0, 1, 2, 3, 4, 5, 6, 7, 8))
                   Assert.Equal("2|08/05/24|1|100.00|0.00|100.00", Row(win, 4, 0, 1, 2, 3, 4, 5))
                   ' ALPHA's two orders: 300 + 100 = 400, adjustment 5 + 0 = 5, gross 305 + 100 =
                   ' 405. The June order's 999 is out of the period.
                   Assert.Equal("TOTAL : 2|400.00|5.00|405.00", Row(win, 5, 1, 3, 4, 5))
                   Assert.Equal("G TOTAL : 2|400.00|5.00|405.00", Row(win, 7, 1, 3, 4, 5))
                   ' Nothing ticked: every party.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection()
                   Call New ReportEssReport2Net().NK_OrderinBillwise210713_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal("BETA LABS", win.Cell(6, 1))
                   Assert.Equal("3|50.00|50.00", Row(win, 7, 0, 3, 5))
                   ' With no tick, BETA LABS follows ALPHA's block, with its heading on row 6 and
                   ' order 3 on row 7. The G TOTAL adds it: 3 orders, 400 + 50 = 450, adjustment
                   ' 5, gross 455.
                   Assert.Equal("G TOTAL : 3|450.00|5.00|455.00", Row(win, 9, 1, 3, 4, 5))
               End Sub)
    End Sub


    ''' <summary>Company (purchase) orders of May 2024: order 1 to ALPHA PHARMA (two products), order 2 to BETA LABS.</summary>
    Private Shared Sub AddCompanyOrders(db As TestDb)
        ' Both products have case size 10, and stock rows exist for their batches B1 and B2. Order
        ' 3 is dated outside the period, so its 99 units and 990 must never be counted.
        db.Exec("insert into product(pno1, pno, pname, company, noofcase) values(101, 'P1', 'PARACETAMOL', 4, 10);" &
                "insert into product(pno1, pno, pname, company, noofcase) values(102, 'C2', 'COUGH SYRUP', 4, 10);" &
                "insert into stock(pno1, batchno, quantity) values(101, 'B1', 50);" &
                "insert into stock(pno1, batchno, quantity) values(102, 'B2', 20);" &
                "insert into companyorder(sno, date, pcode, narration, header, footer) values('1', '2024-05-04 00:00:00', 4, 'N1', 'H1', 'F1');" &
                "insert into companyorder(sno, date, pcode, narration, header, footer) values('2', '2024-05-06 00:00:00', 9, 'N2', 'H2', 'F2');" &
                "insert into companyorder(sno, date, pcode, narration, header, footer) values('3', '2024-06-10 00:00:00', 4, '', '', '');" &
                "insert into companyorderdetail(sno, pno1, batchno, quantity, free, amount) values('1', 101, 'B1', 10, 1, 100);" &
                "insert into companyorderdetail(sno, pno1, batchno, quantity, free, amount) values('1', 102, 'B2', 5, 0, 150);" &
                "insert into companyorderdetail(sno, pno1, batchno, quantity, free, amount) values('2', 101, 'B1', 4, 0, 40);" &
                "insert into companyorderdetail(sno, pno1, batchno, quantity, free, amount) values('3', 101, 'B1', 99, 0, 990);")
    End Sub

    ''' <summary>
    ''' Purchase (company) order report. Its first dialog's tick chooses BILL WISE or PRODUCT WISE.
    ''' The product-wise run answers further ticks for the company and the grouping.
    ''' </summary>
    <Fact>
    Public Sub PurchaseOrderReportListsOrdersBillWiseOrProductWise()
        Dim db As TestDb = NewDb()
        AddCompanyOrders(db)
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 1)
                   Dim result = New ReportEssReport2Net().As_PurchaseOrderReport_200511_MAIN(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("PURCHASE ORDER->ORDER REPORT|PMS|6", DispRecord(1, 0))
                   ' BILL WISE, every company: items and amount per order.
                   Assert.Equal("1|04/05/24|ALPHA PHARMA|2|250.00|N1|H1|F1", Row(win, 1, 0, 1, 2, 3, 4, 5, 6, 7))
                   Assert.Equal("2|06/05/24|BETA LABS|1|40.00", Row(win, 2, 0, 1, 2, 3, 4))
                   ' The G.TOTAL counts 2 orders, 2 + 1 = 3 items and 250 + 40 = 290.
                   Assert.Equal("G.TOTAL : 2|3|290.00", Row(win, 4, 1, 3, 4))
                   ' PRODUCT WISE, ALPHA PHARMA, grouped by company and batch.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   ' This one call ticks PRODUCT WISE, ALPHA PHARMA, and the company and batch
                   ' grouping.
                   AnswerSelection(1, 2, 2, 1, 4, 1, 4, 2)
                   Call New ReportEssReport2Net().As_PurchaseOrderReport_200511_MAIN(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal("ALPHA PHARMA", win.Cell(2, 0))
                   Assert.Equal("COUGH SYRUP|B2|5|0|150.00", Row(win, 3, 0, 1, 2, 3, 4))
                   Assert.Equal("PARACETAMOL|B1|10|1|100.00", Row(win, 4, 0, 1, 2, 3, 4))
                   ' The COMP TOTAL counts ALPHA's 2 product rows: quantity 5 + 10 = 15, free 1,
                   ' amount 150 + 100 = 250.
                   Assert.Equal("COMP TOTAL : 2|15|1|250.00", Row(win, 5, 0, 2, 3, 4))
                   ' A period without orders: no products, a message and no report.
                   Dim told As Boolean = False
                   ' A period with no orders makes the entry point show a message, which the
                   ' handler closes, and it returns Nothing.
                   AnswerDates(#1/1/2025#, #1/31/2025#)
                   AnswerSelection(1, 1)
                   Answer(Of Form)(Sub(f)
                                       told = True
                                       f.Close()
                                   End Sub)
                   Assert.Null(New ReportEssReport2Net().As_PurchaseOrderReport_200511_MAIN(win, db.ConnectionString, False, #1/1/2025#, #1/31/2025#, 0, DispRecord, "OP"))
                   Assert.True(told)
                   ' The 17 March 2018 version, product wise.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 2)
                   ' As_PurchaseOrderReport_200511_MAIN_g170318 ticked PRODUCT WISE lists every
                   ' company. Row 3 is BETA's PARACETAMOL, 4 for 40.
                   Call New ReportEssReport2Net().As_PurchaseOrderReport_200511_MAIN_g170318(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal("PARACETAMOL|4|0|40.00", Row(win, 3, 0, 1, 2, 3))
                   ' The grand total counts 3 product rows over both companies: 10 + 5 + 4 = 19,
                   ' free 1, amount 100 + 150 + 40 = 290.
                   Assert.Equal("GRAND TOTAL: 3|19|1|290.00", Row(win, 5, 0, 1, 2, 3))
               End Sub)
    End Sub


    ''' <summary>
    ''' Order-out product wise. Each company's orders in the period are summed by product under a
    ''' company heading with a TOTAL row, and quantities are written with one decimal. The company
    ''' list is passed in directly as "4,9", so no dialog is answered.
    ''' </summary>
    <Fact>
    Public Sub OrderOutProductWiseSumsEachCompanysOrdersByProduct()
        Dim db As TestDb = NewDb()
        AddCompanyOrders(db)
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Call New ReportEssReport2Net().NK_CompanyProductwise220713(win, db.ConnectionString, "05/01/2024", "05/31/2024", #5/1/2024#, #5/31/2024#, "4,9", "OP")
                   Assert.Equal("ALPHA PHARMA", win.Cell(2, 0))
                   Assert.Equal("COUGH SYRUP|5.0|0.0|150.00", Row(win, 3, 0, 1, 2, 3))
                   Assert.Equal("PARACETAMOL|10.0|1.0|100.00", Row(win, 4, 0, 1, 2, 3))
                   ' ALPHA's TOTAL counts 2 products: quantity 5 + 10 = 15.0, free 1.0, amount 150
                   ' + 100 = 250. BETA's block follows from row 6.
                   Assert.Equal("TOTAL : 2|15.0|1.0|250.00", Row(win, 5, 0, 1, 2, 3))
                   Assert.Equal("BETA LABS", win.Cell(6, 0))
                   Assert.Equal("PARACETAMOL|4.0|0.0|40.00", Row(win, 7, 0, 1, 2, 3))
                   Assert.Equal("G TOTAL : 3|19.0|1.0|290.00", Row(win, 9, 0, 1, 2, 3))
                   ' By batch.
                   Call New ReportEssReport2Net().NK_CompanyProductwise_withbtch(win, db.ConnectionString, "05/01/2024", "05/31/2024", #5/1/2024#, #5/31/2024#, "4,9", "OP")
                   Assert.Equal("BATCH", win.Cell(0, 1))
                   Assert.Equal("PARACETAMOL|B1|10.0|1.0|100.00", Row(win, 4, 0, 1, 2, 3, 4))
                   Assert.Equal("G TOTAL : 3|19.0|1.0|290.00", Row(win, 9, 0, 2, 3, 4))
               End Sub)
    End Sub


    ''' <summary>
    ''' Purchase return product wise over debit notes, grouped by company then status, with company
    ''' and grand totals. Debit note 3 is dated outside the period and must not count.
    ''' </summary>
    <Fact>
    Public Sub PurchaseReturnProductWiseGroupsDebitNotesByCompany()
        Dim db As TestDb = NewDb()
        db.Exec("insert into product(pno1, pno, pname, company, noofcase, weight) values(101, 'P1', 'PARACETAMOL', 4, 0, 0);" &
                "insert into product(pno1, pno, pname, company, noofcase, weight) values(102, 'C2', 'COUGH SYRUP', 4, 0, 0);" &
                "insert into product(pno1, pno, pname, company, noofcase, weight) values(103, 'Z3', 'ZINC TABS', 9, 0, 0);" &
                "insert into debit(creditno, creditdate, pcode) values('1', '2024-05-10 00:00:00', 4);" &
                "insert into debit(creditno, creditdate, pcode) values('2', '2024-05-20 00:00:00', 9);" &
                "insert into debit(creditno, creditdate, pcode) values('3', '2024-06-20 00:00:00', 4);" &
                "insert into debitdetail(creditno, pno1, quantity, quantityfree, amount, status, mrp, rate1, rate2, taxamount) values('1', 101, 5, 1, 50, 'F', 15, 10, 0, 6);" &
                "insert into debitdetail(creditno, pno1, quantity, quantityfree, amount, status, mrp, rate1, rate2, taxamount) values('1', 102, 3, 0, 90, 'B', 40, 30, 0, 10.8);" &
                "insert into debitdetail(creditno, pno1, quantity, quantityfree, amount, status, mrp, rate1, rate2, taxamount) values('2', 103, 4, 0, 40, 'F', 12, 10, 0, 4.8);" &
                "insert into debitdetail(creditno, pno1, quantity, quantityfree, amount, status, mrp, rate1, rate2, taxamount) values('3', 101, 99, 0, 990, 'F', 15, 10, 0, 0);")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection()
                   AnswerSelection()
                   ' The two dialogs are left unticked, which gives COMPANY WISE over every
                   ' company and product.
                   Dim result = New ReportEssReport2Net().AS_ProductWiseDebitNoteRegister_090311_MAIN(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("PURCHASE RETURN PRODUCT WISE/COMPANY WISE|PMS|5", DispRecord(1, 0))
                   ' COMPANY WISE, nothing ticked: every company and product, by status.
                   Assert.Equal("ALPHA PHARMA", win.Cell(2, 0))
                   Assert.Equal("BREAKAGE", win.Cell(3, 0))
                   Assert.Equal("COUGH SYRUP|C2|3|0|90.00", Row(win, 4, 0, 1, 3, 4, 5))
                   Assert.Equal("PARACETAMOL|P1|5|1|50.00", Row(win, 6, 0, 1, 3, 4, 5))
                   ' ALPHA's company total counts 2 rows: breakage 3 plus sale return 5 gives 8,
                   ' free 1, amount 90 + 50 = 140. Column 2 is skipped in these rows.
                   Assert.Equal("COMPANY TOTAL : 2|8|1|140.00", Row(win, 7, 0, 3, 4, 5))
                   Assert.Equal("ZINC TABS|4|0|40.00", Row(win, 10, 0, 3, 4, 5))
                   ' ZINC TABS of company 9 adds 4 for 40, so the G TOTAL is 8 + 4 = 12, free 1
                   ' and 140 + 40 = 180.
                   Assert.Equal("G TOTAL : 2|12|1|180.00", Row(win, 13, 0, 3, 4, 5))
                   ' Fast mode, SUPPLIER WISE, GROUP BY INVOICE.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(1, 2)
                   AnswerSelection(4, 1)
                   ' Fast mode, SUPPLIER WISE with GROUP BY INVOICE, adds the note number DBT-1,
                   ' its date, rate1 and tax. The G TOTAL's tax is 6 + 10.8 + 4.8 = 21.60.
                   Call New ReportEssReport2Net().AS_ProductWiseDebitNoteRegister_090311_Fast_MAIN(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal("PARACETAMOL|DBT-1|10/05/24|5|1|50.00|10.00|6.00", Row(win, 6, 0, 3, 4, 5, 6, 7, 9, 11))
                   Assert.Equal("G TOTAL : 2|12|1|180.00|21.60", Row(win, 13, 0, 5, 6, 7, 11))
                   ' The date dialog cancelled: no report.
                   Answer(Of FrmDateDialog)(Sub(f) f.cmdCancel.PerformClick())
                   Assert.Null(New ReportEssReport2Net().AS_ProductWiseDebitNoteRegister_090311_MAIN(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP"))
               End Sub)
    End Sub

    ''' <summary>
    ''' Purchase returns recorded on a purchase bill, purreturndetail keyed by the bill's sno, join
    ''' the debit notes when included. The two identical return lines must both count.
    ''' </summary>
    <Fact>
    Public Sub PurchaseReturnProductWiseCountsEveryLikeReturnLine()
        Dim db As TestDb = NewDb()
        db.Exec("insert into product(pno1, pno, pname, company, noofcase, weight) values(101, 'P1', 'PARACETAMOL', 4, 0, 0);" &
                "insert into debit(creditno, creditdate, pcode) values('1', '2024-05-10 00:00:00', 4);" &
                "insert into debitdetail(creditno, pno1, quantity, quantityfree, amount, status, mrp, rate1, rate2, taxamount) values('1', 101, 5, 1, 50, 'F', 15, 10, 0, 6);" &
                "insert into purchase(sno, sdate, invno, invdate, pcode) values('7', '2024-05-12 00:00:00', 'A1', '2024-05-11 00:00:00', 4);" &
                "insert into purreturndetail(creditno, pno1, quantity, quantityfree, amount, status, mrp, rate1, rate2, taxamount, discount, discountper) values('7', 101, 2, 0, 20, 'F', 15, 10, 0, 2.4, 0, 0);" &
                "insert into purreturndetail(creditno, pno1, quantity, quantityfree, amount, status, mrp, rate1, rate2, taxamount, discount, discountper) values('7', 101, 2, 0, 20, 'F', 15, 10, 0, 2.4, 0, 0);")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   ' INCLUDE PURCHASE RETURN, COMPANY WISE: the two like return lines add 4 to the debit note's 5.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(2, 1)
                   AnswerSelection()
                   Call New ReportEssReport2Net().AS_ProductWiseDebitNoteRegister_090311_MAIN(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' PARACETAMOL sums the debit note's 5 with both return lines' 2, giving 9, free
                   ' 1 and 50 + 20 + 20 = 90. The identical lines are not collapsed into one.
                   Assert.Equal("PARACETAMOL|P1|9|1|90.00", Row(win, 4, 0, 1, 3, 4, 5))
                   Assert.Equal("G TOTAL : 1|9|1|90.00", Row(win, 7, 0, 3, 4, 5))
                   ' The same, GROUP BY INVOICE: each return line has its own row.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(2, 1)
                   AnswerSelection(4, 1)
                   Call New ReportEssReport2Net().AS_ProductWiseDebitNoteRegister_090311_MAIN(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' In the invoice layout, one of the purchase bill's lines shows as PURRET-7
                   ' with 2 for 20.
                   Assert.Equal("PARACETAMOL|PURRET-7|2|20.00", Row(win, 6, 0, 3, 6, 8))
                   ' The purchase return total counts all 3 lines: quantity 9, free 1, amount 90
                   ' and tax 6 + 2.4 + 2.4 = 10.80.
                   Assert.Equal("TOTAL PURCHASE RETURN : 3|9|1|90.00|10.80", Row(win, 7, 0, 6, 7, 8, 12))
                   ' SUPPLIER WISE with purchase returns (245), on the selection the host gives it: the two like return lines add 4 to the 5.
                   Dim cn As New ADODB.Connection
                   cn.Open(db.ConnectionString)
                   AnswerSelection()
                   Sk_LoadCusparty("select pname, pcode from party where pcode = 4", 0, "", "", "", 1, cn, 0, "", "", "select pname, pno1 from product", 0, "", "", "", 0, cn, "PURCHASE RETURN,BREKAGE,EXPIRED", 1)
                   ' AS_ProductWiseDebitNoteRegisterSuppWise_WithoutINVGroup_120311 reads the
                   ' selection loaded above rather than asking for dates, and gives the same 9, 1
                   ' and 90 in the same rows.
                   Call New ReportEssReport2Net().AS_ProductWiseDebitNoteRegisterSuppWise_WithoutINVGroup_120311(win, db.ConnectionString, True, False, True)
                   cn.Close()
                   Assert.Equal("PARACETAMOL|P1|9|1|90.00", Row(win, 4, 0, 1, 3, 4, 5))
                   Assert.Equal("G TOTAL : 1|9|1|90.00", Row(win, 7, 0, 3, 4, 5))
               End Sub)
    End Sub

    ''' <summary>
    ''' Cases are derived as full cases and loose units only where the product has a case size. A
    ''' Null case size leaves that cell empty instead of failing.
    ''' </summary>
    <Fact>
    Public Sub CompanyWiseCreditNoteRegisterLeavesCasesEmptyForAProductWithoutCaseSize()
        Dim db As TestDb = NewDb()
        AddCreditNotes(db)
        db.Exec("update product set noofcase = 4 where pno1 = 102;" &
                "update product set noofcase = null where pno1 = 101;")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   AnswerSelection()
                   Sk_LoadCusparty("SALE RETURN,BREAKAGE,EXPIRED", 1)
                   ' COUGH SYRUP now has a case size of 4, and PARACETAMOL's case size is set to
                   ' Null.
                   Call New ReportEssReport2Net().AS_CompWiseCreditNoteRegister_INVGroup_290311(win, db.ConnectionString, #5/1/2024#, #5/31/2024#, False, False, "4,9", "", False, False, "101,102", "", "20")
                   ' COUGH SYRUP: 5 in cases of 4; PARACETAMOL has no case size, so no cases.
                   Assert.Equal("1-1", win.Cell(win.FindRow(0, "COUGH SYRUP-102"), 13))
                   Assert.Equal("", win.Cell(win.FindRow(0, "PARACETAMOL-101"), 13))
               End Sub)
    End Sub

End Class
