Imports NorneNor

''' <summary>Party lists, each through its entry point as the host calls it.</summary>
Public Class PartyListsTests

    ' ALPHA (4, Pune) and BETA (9, Nasik) are customers (group 1); GAMMA BANK (11, no HQtr) and AXIS BANK (12, no HQtr)
    ' are bank accounts (group 3). ALPHA has rates for ASPIRIN and BETADINE, BETA for ASPIRIN.
    Private Shared Function PartyDb() As TestDb
        ' Each call builds a fresh TestDb with New, so a test that changes rows with Exec (as the
        ' GST and HQtr tests do) changes only the copy it got back.
        Dim db As New TestDb
        ' All seed statements go through one Exec as a single semicolon-separated string; the
        ' parameter row's 'VAT NO' and 'CST NO' are the values the list tests later expect as
        ' column captions.
        db.Exec("insert into company(yearfrom, yearto, prefix) values('2024-04-01 00:00:00', '2025-03-31 00:00:00', 'X');" &
                "insert into parameter(billseriessize, localtaxname, centraltaxname) values('5', 'VAT NO', 'CST NO');" &
                "insert into state(stateno, statename) values(1, 'MAHARASHTRA');" &
                "insert into area(areano, areaname, stateno) values(1, 'WEST', 1);" &
                "insert into district(districtno, districtname, areano) values(1, 'PUNE', 1);" &
                "insert into district(districtno, districtname, areano) values(2, 'NASIK', 1);" &
                "insert into msr(msrno, msrname) values('7', 'RAVI');" &
                "insert into groupaccount(groupaccno, groupname) values(1, 'CUSTOMERS');" &
                "insert into groupaccount(groupaccno, groupname) values(3, 'BANK ACCOUNTS');" &
                "insert into party(pcode, pname, address1, address2, city, state, phone1, phone2, creditlimit, creditdays, partydistrict, msrno, accounttype, partytype) values(4, 'ALPHA MEDICALS', 'MAIN ROAD', 'NEAR BUS STAND', 'PUNE', 'MH', '111', '222', 5000, 30, 1, '7', 1, 0);" &
                "insert into party(pcode, pname, address1, city, state, phone1, creditlimit, creditdays, partydistrict, accounttype, partytype) values(9, 'BETA PHARMA', 'STATION ROAD', 'NASIK', 'MH', '333', 2500.5, 15, 2, 1, 0);" &
                "insert into party(pcode, pname, address1, city, creditlimit, creditdays, accounttype, partytype) values(11, 'GAMMA BANK', 'FORT', 'MUMBAI', 0, 0, 3, 0);" &
                "insert into party(pcode, pname, address1, city, creditlimit, creditdays, accounttype, partytype) values(12, 'AXIS BANK', 'MG ROAD', 'PUNE', 1000, 0, 3, 0);" &
                "insert into product(pno1, pname, groupname) values(1, 'ASPIRIN', 'TABLETS');" &
                "insert into product(pno1, pname, groupname) values(2, 'BETADINE', 'SYRUP');" &
                "insert into [group](groupno, groupname) values(1, 'TABLETS');" &
                "insert into [group](groupno, groupname) values(2, 'SYRUP');" &
                "insert into partydetailrate(pcode, product, rate) values(4, '1', 5.5);" &
                "insert into partydetailrate(pcode, product, rate) values(4, '2', 18);" &
                "insert into partydetailrate(pcode, product, rate) values(9, '1', 6);")
        Return db
    End Function

    ' What the user does in a message box or input box: types text (if it has a text box) and presses OK.
    Private Shared Sub Reply(ByVal f As Form, ByVal text As String)
        ' ok stays Nothing unless a button captioned OK is found; in that case the PerformClick
        ' below throws a NullReferenceException rather than silently doing nothing.
        Dim ok As Button = Nothing
        ' The stack starts with the form's top-level controls and each pass pushes a control's
        ' children, so text boxes and buttons nested inside panels or group boxes are reached as
        ' well.
        Dim todo As New Stack(Of Control)(f.Controls.Cast(Of Control)())
        While todo.Count > 0
            Dim c As Control = todo.Pop()
            If TypeOf c Is TextBoxBase Then c.Text = text
            ' Removing "&" lets a mnemonic caption match, and Trim plus ToUpper ignore spacing and
            ' case, so "&Ok" becomes "Ok" and then "OK"; if several buttons match, the last one
            ' popped wins.
            If TypeOf c Is Button AndAlso c.Text.Replace("&", "").Trim().ToUpper() = "OK" Then ok = DirectCast(c, Button)
            For Each child As Control In c.Controls
                todo.Push(child)
            Next
        End While
        ' The click comes only after the whole control tree has been walked, so every text box
        ' already holds the reply when OK is pressed.
        ok.PerformClick()
    End Sub

    <Fact>
    Public Sub HierarchyListsStatesAreasDistrictsAndTheirParties()
        Dim db As TestDb = PartyDb()
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   ' In VB these bounds are upper indices, so the array is 11 by 31; the entry
                   ' point writes its report header into DispRecord(1, 0) as "title|PMS|n".
                   Dim DispRecord(10, 30) As Object
                   ' The date answer is arranged before the entry point runs, because the date
                   ' dialog is shown inside that call.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   ' The result is keyed by the string "1", and each successful run in these tests
                   ' expects the value 1 there.
                   Dim result = New ReportEssReport2Net().PartyHierarchy_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("Account Master Hierarchy Listing|PMS|3", DispRecord(1, 0))
                   ' Each level's name sits in its own column (state 1, area 2, district 3, party
                   ' 4, salesman 5), while column 0 carries a LEVEL-number tag.
                   Assert.Equal({"STATE-1", "MAHARASHTRA"}, {win.Cell(1, 0), win.Cell(1, 1)})
                   Assert.Equal({"AREA-1", "WEST"}, {win.Cell(2, 0), win.Cell(2, 2)})
                   ' NASIK (district 2) comes before PUNE (district 1), so districts here are not
                   ' listed in number order.
                   Assert.Equal({"DISTRICT-2", "NASIK"}, {win.Cell(3, 0), win.Cell(3, 3)})
                   ' BETA has no msrno, so its salesman cell is empty; ALPHA's '7' resolves
                   ' through msr to RAVI.
                   Assert.Equal({"PARTY-9", "BETA PHARMA", ""}, {win.Cell(4, 0), win.Cell(4, 4), win.Cell(4, 5)})
                   Assert.Equal({"DISTRICT-1", "PUNE"}, {win.Cell(5, 0), win.Cell(5, 3)})
                   Assert.Equal({"PARTY-4", "ALPHA MEDICALS", "RAVI"}, {win.Cell(6, 0), win.Cell(6, 4), win.Cell(6, 5)})
                   ' 1 state, 1 area, 2 districts, 2 parties (the banks have no HQtr).
                   Assert.Equal({"GRAND TOTAL : ", "1", "1", "2", "2"}, Enumerable.Range(0, 5).Select(Function(c) win.Cell(8, c)).ToArray())

                   ' The date dialog cancelled: nothing is run.
                   Answer(Of FrmDateDialog)(Sub(f) f.cmdCancel.PerformClick())
                   ' The cancel answer is registered before the call, and the entry point then
                   ' returns Nothing instead of a result dictionary.
                   Assert.Null(New ReportEssReport2Net().PartyHierarchy_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP"))
               End Sub)
    End Sub

    <Fact>
    Public Sub AccountListShowsEveryPartyWithAddressPhonesCreditAndHQtr()
        Dim db As TestDb = PartyDb()
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   Dim result = New ReportEssReport2Net().PartyList_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("Account Group List|PMS|5", DispRecord(1, 0))
                   ' Address parts and phones each get a trailing comma: ALPHA's two lines give
                   ' "MAIN ROAD,NEAR BUS STAND,", while BETA, which has no address2, gives just
                   ' "STATION ROAD,".
                   Assert.Equal({"4", "ALPHA MEDICALS", "MAIN ROAD,NEAR BUS STAND,", "PUNE", "MH", "", "111,222,"}, Enumerable.Range(0, 7).Select(Function(c) win.Cell(1, c)).ToArray())
                   ' Columns 13 to 16 hold the credit limit with two decimals, credit days, the
                   ' HQtr (district name) and the salesman name.
                   Assert.Equal({"5000.00", "30", "PUNE", "RAVI"}, Enumerable.Range(13, 4).Select(Function(c) win.Cell(1, c)).ToArray())
                   Assert.Equal({"9", "BETA PHARMA", "STATION ROAD,", "NASIK", "MH", "", "333,"}, Enumerable.Range(0, 7).Select(Function(c) win.Cell(2, c)).ToArray())
                   ' The credit limit 2500.5 is shown as "2500.50", and the salesman cell is empty
                   ' because BETA has no msrno.
                   Assert.Equal({"2500.50", "15", "NASIK", ""}, Enumerable.Range(13, 4).Select(Function(c) win.Cell(2, c)).ToArray())
                   ' The bank accounts are listed as well, even though they have no district, so
                   ' parties appear in code order 4, 9, 11, 12.
                   Assert.Equal({"11", "GAMMA BANK"}, {win.Cell(3, 0), win.Cell(3, 1)})
                   Assert.Equal({"12", "AXIS BANK"}, {win.Cell(4, 0), win.Cell(4, 1)})
                   ' Four party rows take rows 1 to 4, row 5 is left empty, and the count in row 6
                   ' includes the banks.
                   Assert.Equal("TOTAL : 4", win.Cell(6, 1))
                   Assert.Equal({"VAT NO", "CST NO"}, {win.Cell(0, 11), win.Cell(0, 12)}) ' captions: the parameter's tax names

                   ' The date dialog cancelled: nothing is run.
                   Answer(Of FrmDateDialog)(Sub(f) f.cmdCancel.PerformClick())
                   Assert.Null(New ReportEssReport2Net().PartyList_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP"))
               End Sub)
    End Sub

    <Fact>
    Public Sub GroupListingListsTheTickedGroupsPartiesWithTotals()
        Dim db As TestDb = PartyDb()
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   ' Grid 1: CUSTOMERS (1), BANK ACCOUNTS (3); BANK ACCOUNTS ticked, no salesman / HQtr choice.
                   AnswerSelection(1, 2)
                   ' Only the selection dialog is answered here, so this entry point opens no date
                   ' dialog before it.
                   Dim result = New ReportEssReport2Net().PartyListGroupDetail_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("Account Group Listing|PMS|5", DispRecord(1, 0))
                   ' The ticked group's name is its heading in column 1, and the party rows follow
                   ' directly below it.
                   Assert.Equal("BANK ACCOUNTS", win.Cell(4, 1))
                   ' AXIS BANK (12) comes before GAMMA BANK (11), so parties within a group are
                   ' ordered by name, not by code.
                   Assert.Equal({"12", "AXIS BANK", "MG ROAD,", "PUNE"}, Enumerable.Range(0, 4).Select(Function(c) win.Cell(5, c)).ToArray())
                   ' Column 14 holds the credit limit, and column 25 reads "Regular" for a party
                   ' whose partytype is 0.
                   Assert.Equal({"1000.00", "Regular"}, {win.Cell(5, 14), win.Cell(5, 25)})
                   Assert.Equal({"11", "GAMMA BANK", "FORT,", "MUMBAI"}, Enumerable.Range(0, 4).Select(Function(c) win.Cell(6, c)).ToArray())
                   Assert.Equal("TOTAL : 2", win.Cell(7, 1))
                   ' FindRow returns -1 when no row has that text in the given column, which shows
                   ' that the unticked CUSTOMERS group was left out.
                   Assert.Equal(-1, win.FindRow(1, "ALPHA MEDICALS"))
                   Assert.Equal({"VAT NO", "CST NO"}, {win.Cell(0, 12), win.Cell(0, 13)}) ' captions: the parameter's tax names

                   ' The selection rejected: nothing is run.
                   Answer(Of FrmCusparty)(Sub(f) f.cmdReject.PerformClick())
                   ' Rejecting FrmCusparty makes this entry point return Nothing.
                   Assert.Null(New ReportEssReport2Net().PartyListGroupDetail_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP"))

                   ' The 26/11/2019 entry asks the period first and lists the groups by name (BANK ACCOUNTS first).
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   ' In this entry point the groups grid is sorted by name, so row 1 is BANK
                   ' ACCOUNTS, whereas the other entry point puts CUSTOMERS first.
                   AnswerSelection(1, 1)
                   result = New ReportEssReport2Net().PartyListGroupDetail_Main_org26112019(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   ' A row index above zero is required because row 0 holds the column captions.
                   Assert.True(win.FindRow(1, "AXIS BANK") > 0)
                   Assert.True(win.FindRow(1, "GAMMA BANK") > 0)
                   Assert.Equal(-1, win.FindRow(1, "ALPHA MEDICALS"))
                   ' CUSTOMERS: HQtr shows the district's name, STATE NAME the state master's, GRAND TOTAL counts the parties.
                   db.Exec("insert into statemaster(statecode, statename) values('27', 'MAHARASHTRA'); update party set statecode = '27' where pcode = 4;")
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   ' With the name ordering, row 2 is now CUSTOMERS.
                   AnswerSelection(1, 2)
                   ' Call discards the returned result, since only the grid contents are checked
                   ' here.
                   Call New ReportEssReport2Net().PartyListGroupDetail_Main_org26112019(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Dim r As Integer = win.FindRow(1, "ALPHA MEDICALS")
                   Assert.Equal({"PUNE", "MAHARASHTRA"}, {win.Cell(r, 4), win.Cell(r, 22)})
                   ' The grand total counts parties (ALPHA and BETA), not rows.
                   Assert.True(win.FindRow(1, "GRAND TOTAL : 2") > 0)
                   ' The 26/11/2019 entry, SalesMan Wise: a salesman's total stays in its own group, and STATE NAME is the state's name.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(2, 1)
                   Call New ReportEssReport2Net().PartyListGroupDetail_Main_org26112019(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' The banks' total sits two rows above the CUSTOMERS heading, so the subtotal
                   ' is emitted before the next group starts.
                   Assert.Equal("TOTAL : 2", win.Cell(win.FindRow(1, "CUSTOMERS") - 2, 1))
                   ' The first salesman section under CUSTOMERS is "Blank", which holds the
                   ' parties with no msrno (here BETA).
                   Assert.Equal("Blank", win.Cell(win.FindRow(1, "CUSTOMERS") + 1, 1))
                   Assert.Equal("MAHARASHTRA", win.Cell(win.FindRow(1, "ALPHA MEDICALS"), 22))
               End Sub)
    End Sub

    <Fact>
    Public Sub GroupListingKeepsEachSubtotalInItsOwnGroupAndCountsTheParties()
        ' Group Wise: the debtors' group splits into Registered (ALPHA, DELTA) and UnRegistered (BETA).
        Dim db As TestDb = PartyDb()
        ' Renaming group 1 triggers the split by bstno: ALPHA and DELTA carry one and form the
        ' registered part, while BETA has none and is unregistered.
        db.Exec("update groupaccount set groupname = 'PARTY(Sundry Deb)' where groupaccno = 1;" &
                "update party set bstno = '27AAA', statecode = '27' where pcode = 4;" &
                "insert into party(pcode, pname, city, bstno, creditlimit, creditdays, partydistrict, accounttype, partytype) values(15, 'DELTA DRUGS', 'PUNE', '27BBB', 0, 0, 1, 1, 0);" &
                "insert into statemaster(statecode, statename) values('27', 'MAHARASHTRA');")
        ' HQtr and SalesMan Wise: every party in PUNE, so PUNE and 'Blank' (no salesman) end BANK ACCOUNTS and start CUSTOMERS.
        Dim db2 As TestDb = PartyDb()
        ' Moving BETA and both banks into district 1 gives every party the HQtr PUNE, so a PUNE
        ' section would run across the group boundary if subtotals were not reset per group.
        db2.Exec("update party set partydistrict = 1 where pcode in (9, 11, 12);")
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   ' In this entry point the group grid keeps number order, so row 1 is the
                   ' renamed group 1.
                   AnswerSelection(1, 1)   ' the debtors' group
                   AnswerSelection(1, 1)   ' Registered
                   Call New ReportEssReport2Net().PartyListGroupDetail_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   ' Each GST part counts its own parties after them; the group's count follows; G TOTAL counts the parties.
                   Assert.Equal(-1, win.FindRow(1, "TOTAL : 0"))
                   ' The registered part's count of ALPHA and DELTA appears two rows above the
                   ' UnRegistered heading.
                   Assert.Equal("TOTAL : 2", win.Cell(win.FindRow(1, "UnRegistered") - 2, 1))
                   Dim r As Integer = win.FindRow(1, "BETA PHARMA")
                   ' Directly after BETA come first its part's count (1) and then the whole
                   ' group's count (3).
                   Assert.Equal({"TOTAL : 1", "TOTAL : 3"}, {win.Cell(r + 1, 1), win.Cell(r + 2, 1)})
                   Assert.True(win.FindRow(1, "G TOTAL : 3") > 0)
                   Assert.Equal("MAHARASHTRA", win.Cell(win.FindRow(1, "ALPHA MEDICALS"), 22))

                   ' HQtr Wise: PUNE's count stays in BANK ACCOUNTS, and CUSTOMERS heads its own PUNE.
                   AnswerSelection(2, 2)
                   ' An empty selection ticks no HQtr, and the listing then includes every HQtr.
                   AnswerSelection()       ' every HQtr
                   Call New ReportEssReport2Net().PartyListGroupDetail_Main(win, db2.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Dim c As Integer = win.FindRow(1, "CUSTOMERS")
                   ' The four rows are the banks' PUNE total, the BANK ACCOUNTS total, the
                   ' CUSTOMERS heading and a new PUNE heading, so the HQtr count restarts in each
                   ' group.
                   Assert.Equal({"TOTAL : 2", "TOTAL : 2", "CUSTOMERS", "PUNE"}, Enumerable.Range(c - 2, 4).Select(Function(x) win.Cell(x, 1)).ToArray())
                   ' A combined PUNE count of all four parties must never appear.
                   Assert.Equal(-1, win.FindRow(1, "TOTAL : 4"))
                   ' The final total still counts every party across the groups.
                   Assert.True(win.FindRow(1, "G TOTAL : 4") > 0)

                   ' SalesMan Wise: the banks' 'Blank' count stays in BANK ACCOUNTS.
                   AnswerSelection(2, 1)
                   Call New ReportEssReport2Net().PartyListGroupDetail_Main(win, db2.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   c = win.FindRow(1, "CUSTOMERS")
                   ' The same boundary check applies in SalesMan Wise: the banks have no msrno, so
                   ' their section is "Blank" and is closed before CUSTOMERS begins.
                   Assert.Equal({"TOTAL : 2", "TOTAL : 2", "CUSTOMERS", "Blank"}, Enumerable.Range(c - 2, 4).Select(Function(x) win.Cell(x, 1)).ToArray())

                   ' The 26/11/2019 entry, HQtr Wise: the same; at the end PUNE's count (2) comes before the group's (3).
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(2, 2)
                   AnswerSelection()
                   Call New ReportEssReport2Net().PartyListGroupDetail_Main_org26112019(win, db2.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   c = win.FindRow(1, "CUSTOMERS")
                   Assert.Equal({"TOTAL : 2", "TOTAL : 2", "CUSTOMERS", "PUNE"}, Enumerable.Range(c - 2, 4).Select(Function(x) win.Cell(x, 1)).ToArray())
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(2, 2)
                   AnswerSelection()
                   ' This uses db, not db2: ALPHA and DELTA are in PUNE and BETA is in NASIK, so
                   ' PUNE's section is the last one in the group.
                   Call New ReportEssReport2Net().PartyListGroupDetail_Main_org26112019(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   r = win.FindRow(1, "DELTA DRUGS")
                   ' After DELTA, the last PUNE party, come PUNE's count (2) and then the group's
                   ' count (3).
                   Assert.Equal({"TOTAL : 2", "TOTAL : 3"}, {win.Cell(r + 1, 1), win.Cell(r + 2, 1)})
                   ' The 26/11/2019 entry, SalesMan Wise: at the end RAVI's count (2) comes before the group's (3).
                   db.Exec("update party set msrno = '7' where pcode = 15;")
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   AnswerSelection(2, 1)
                   Call New ReportEssReport2Net().PartyListGroupDetail_Main_org26112019(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   r = win.FindRow(1, "RAVI")
                   ' Below the RAVI heading come its two party rows, then RAVI's total at r + 3
                   ' and the group's total at r + 4.
                   Assert.Equal({"TOTAL : 2", "TOTAL : 3"}, {win.Cell(r + 3, 1), win.Cell(r + 4, 1)})
               End Sub)
    End Sub

    <Fact>
    Public Sub PartyRateListsTheTickedPartysProductRates()
        Dim db As TestDb = PartyDb()
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   ' First dialog: ALPHA ticked (grid 1: ALPHA, BETA), no group ticked (all); second: no product ticked (all).
                   AnswerSelection(1, 1)
                   AnswerSelection()
                   Dim result = New ReportEssReport2Net().MR_Partyrate_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("Party Wise Product Rate|PMS|5", DispRecord(1, 0))
                   ' The party header fills three rows: name with the code in brackets, then
                   ' Address1 after "ADD : ", then the city after "CITY : ".
                   Assert.Equal("ALPHA MEDICALS [4]", win.Cell(2, 1))
                   Assert.Equal("ADD : MAIN ROAD", win.Cell(3, 1))
                   Assert.Equal("CITY : PUNE", win.Cell(4, 1))
                   ' Rates are shown with two decimals, so 5.5 becomes "5.50" and 18 becomes
                   ' "18.00"; the product number comes from the text key in partydetailrate.
                   Assert.Equal({"1", "ASPIRIN", "5.50"}, Enumerable.Range(0, 3).Select(Function(c) win.Cell(5, c)).ToArray())
                   Assert.Equal({"2", "BETADINE", "18.00"}, Enumerable.Range(0, 3).Select(Function(c) win.Cell(6, c)).ToArray())
                   ' BETA has a rate, but it was not ticked, so it gets no header.
                   Assert.Equal(-1, win.FindRow(1, "BETA PHARMA [9]"))

                   ' No party has rates: an empty list, "No Record Found".
                   AnswerSelection()
                   ' The message box raised for the empty result is closed through Reply, which
                   ' finds its OK button and clicks it.
                   Answer(Of Form)(Sub(f) Reply(f, Nothing))
                   ' A fresh TestDb has no partydetailrate rows, so the call returns Nothing.
                   Assert.Null(New ReportEssReport2Net().MR_Partyrate_Main(win, New TestDb().ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP"))
               End Sub)
    End Sub

    <Fact>
    Public Sub GroupLabelsPrintEachPartysFieldsWithTheirPrefixes()
        Dim db As TestDb = PartyDb()
        Ui.Run(Sub()
                   Dim win As New ReportWindow
                   Dim DispRecord(10, 30) As Object
                   ' Groups by name: BANK ACCOUNTS, CUSTOMERS (ticked). Parties: none ticked (ALPHA and BETA);
                   ' fields Address1 and City ticked. Prefixes: "M/S" for the name, none for Address1, "CITY:" for City.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   ' Here groups are sorted by name, so row 2 ticks CUSTOMERS.
                   AnswerSelection(1, 2)
                   AnswerSelection(2, 1, 2, 3)
                   ' The three input boxes are answered in the order they appear: the name prefix,
                   ' then Address1's, then City's.
                   Answer(Of Form)(Sub(f) Reply(f, "M/S"))
                   ' An empty reply leaves Address1 with no prefix.
                   Answer(Of Form)(Sub(f) Reply(f, ""))
                   Answer(Of Form)(Sub(f) Reply(f, "CITY:"))
                   Dim result = New ReportEssReport2Net().SK_CreateGroupLabelReport_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP")
                   Assert.Equal(1, result("1"))
                   Assert.Equal("CREATE GROUP LABEL REPORT|PMS|5", DispRecord(1, 0))
                   ' Each party takes one grid column and its fields run down the rows, giving 4
                   ' columns in total.
                   Assert.Equal(4, win.MSHFlexGrid1.Cols)
                   ' Prefix and value are joined by one space ("CITY:" + " " + "PUNE"), while the
                   ' empty prefix leaves "MAIN ROAD" with no leading space.
                   Assert.Equal({"M/S ALPHA MEDICALS", "MAIN ROAD", "CITY: PUNE"}, Enumerable.Range(1, 3).Select(Function(r) win.Cell(r, 0)).ToArray())
                   Assert.Equal({"M/S BETA PHARMA", "STATION ROAD", "CITY: NASIK"}, Enumerable.Range(1, 3).Select(Function(r) win.Cell(r, 1)).ToArray())
                   ' The third column holds no party, so its cells stay empty.
                   Assert.Equal("", win.Cell(1, 2))

                   ' The group selection rejected: nothing is run.
                   AnswerDates(#5/1/2024#, #5/31/2024#)
                   ' The date dialog is answered first, because it appears before the group
                   ' selection that is then rejected.
                   Answer(Of FrmCusparty)(Sub(f) f.cmdReject.PerformClick())
                   Assert.Null(New ReportEssReport2Net().SK_CreateGroupLabelReport_Main(win, db.ConnectionString, False, #5/1/2024#, #5/31/2024#, 0, DispRecord, "OP"))
               End Sub)
    End Sub

End Class
