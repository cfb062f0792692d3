' Builds a state-wise, age-wise outstanding report into a grid on a caller-supplied form, reading
' everything through one ADO connection. The ageing thresholds come from the first parameter row.
' They set both the captions of the four bucket columns and the bucket each open amount falls
' into. For each selected state the code reads the state's parties, and every party with at least
' one unsettled item from opening balances, sales, transfer-outs, credit notes, money receipts or
' either journal gets a block: label rows in column 0, with its items filling columns 1 to 11.
' Party totals, a subtotal per state and a grand total build up in three layers of Double
' counters, and the shared row counters rowcnt and inirowcnt decide where every line and total
' lands.
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports System.io
Imports System.Data.oledb
Imports System.Drawing.Printing
Imports System.Math


Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' myform is late-bound and must expose MSHFlexGrid1, Label3, Text and Show. constring opens
    ''' the local connection and is also passed to ReturnBalance. P_TCOM is pasted into an SQL IN
    ''' list, so it must already be a comma-separated list of STATENO values. cdt1 and cdt2 bound
    ''' the day-by-day walk that picks which sale, transfer-out, credit, money and journal items are
    ''' printed, and they give the dates for the opening and closing balances. Ageing itself is
    ''' measured against the current clock, not against cdt2.
    ''' </summary>
    Public Sub AgeOutState_g29042019(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TCOM As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")
        ' With Resume Next, any statement that raises is skipped and the next one runs. Examples
        ' are reading a missing field, joining a DBNull with "+", or calling MoveFirst on an empty
        ' recordset. The method therefore returns without throwing, and whatever rows were already
        ' written stay in the grid.
        On Error Resume Next


        Dim I As Object
        ' This one connection serves every recordset below and is closed only after the grid is
        ' complete and the form has been shown.
        Dim MYCON As New ADODB.Connection

        MYCON.Open(constring)
        Dim SQLSTR As String
        Dim daage1 As String
        Dim daage2 As String
        Dim daage3 As String

        ' State-level accumulators, reset at the start of each state. telop_bal1gr, telop_bal1dis,
        ' telop_bal1ear and totqtypersal3 hold the four age buckets (grid columns 6 to 9), and
        ' telopbal4 holds the open-amount column 10.
        Dim telop_bal1gr, telop_bal1ear, telopbal4, totqtypersal3, telop_bal1dis As Double
        ' reccount counts how many per-party queries returned rows. rowcnt is the last grid row
        ' used by item lines, and inirowcnt is the next row for a party's column-0 label block.
        Dim reccount, rowcnt, inirowcnt, REFMAX As Integer

        ' Party-level accumulators printed on each party's Total row: tqtypersal1 to tqtypersal4
        ' map to age columns 6 to 9, and telopbal1 maps to column 10.
        Dim telopbl, tqtypersal1, tqtypersal2, tqtypersal3, tqtypersal4, telopbal1 As Double
        Dim REFREJ, BPDAMT2 As String
        Dim dpdamt1, dpdamt2, dpdamt As Double
        ' Grand-total accumulators fed from each state subtotal. They are never assigned before
        ' the first addition, so they start from the Double default of zero.
        Dim telop_bal1gr_sum, telopbal4_sum, totqtypersal3_sum, telop_bal1ear_sum, telop_bal1dis_sum As Double
        Dim positionatreno As String
        ' REFREJ2 is the day cursor of the per-party date walk.
        Dim MDATE, REFREJ2 As Date

        Dim rsoldmoney As New ADODB.Recordset
        Dim rsarea2 As New ADODB.Recordset
        ' Header captions. Only indexes 1 to 12 are filled, and grid column c takes RSPRODA(c +
        ' 1).
        Dim RSPRODA(13) As String
        Dim PCODE As Integer
        Dim telopbl1 As Double
        Dim RSPAR As New ADODB.Recordset

        ' Only the current (first) parameter row is read. It supplies the ageing thresholds here
        ' and the sale and transfer-out caption words inside the item loops, so RSPAR stays open
        ' for the whole report.
        SQLSTR = "select * from parameter"

        If RSPAR.State = 1 Then RSPAR.Close()

        ' Cursor type 3 is adOpenStatic, as in every Open below. A static cursor reports a real
        ' RecordCount, which the "RecordCount > 0" guards rely on before each MoveFirst.
        RSPAR.Open(SQLSTR, MYCON, 3, -1)


        REFMAX = 0

        ' Column layout: column 0 is fixed and carries state names and party labels, 1 to 5
        ' describe an item, 6 to 9 are the age buckets, 10 is the open amount and 11 holds
        ' remarks. Rows grows as the report is written.
        myform.MSHFlexGrid1.Rows = 5
        myform.MSHFlexGrid1.set_Cols(12)
        myform.MSHFlexGrid1.FixedCols = 1
        ' Rebuilds Label3's font with the same face and size, but bold.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| State Wise Age Wise Outstanding [Additional Other Report] ||"

        ' The label shows the requested range and today's date. Ageing below also counts days up
        ' to the current date.
        myform.Label3.Text = "State Wise Age Wise OutStanding From : " & Format(cdt1, "dd/MM/yy") & " To:" & Format(cdt2, "dd/MM/yy") & " As On:" & Format(Today, "dd/MM/yy")

        ' Thresholds stay as strings and are converted implicitly wherever they are added to,
        ' compared with a DateDiff result, or pasted into SQL. Each bucket test checks only the
        ' previous threshold as its lower bound, so the three values are expected in rising order.
        daage1 = RSPAR.Fields("outstandingage1").Value
        daage2 = RSPAR.Fields("outstandingage2").Value
        daage3 = RSPAR.Fields("outstandingage3").Value
        RSPRODA(1) = "PARTY INFO"
        RSPRODA(2) = "INV NO"
        RSPRODA(3) = "GROSS"
        RSPRODA(4) = "DATE"
        RSPRODA(5) = "LRDATE"
        RSPRODA(6) = "DUEDATE"
        ' With thresholds 30, 60 and 90 the captions read "30 Days", "31-60 Days", "61-90 Days"
        ' and "> 90 Days", matching the inclusive upper bounds of the ageing tests. Str puts a
        ' leading space before a positive number, which the trims remove.
        RSPRODA(7) = LTrim(RTrim(Str(daage1))) & " Days"
        RSPRODA(8) = LTrim(RTrim(Str(daage1 + 1))) & "-" & LTrim(RTrim(Str(daage2))) & " Days"
        RSPRODA(9) = LTrim(RTrim(Str(daage2 + 1))) & "-" & LTrim(RTrim(Str(daage3))) & " Days"
        RSPRODA(10) = "> " & LTrim(RTrim(Str(daage3))) & " Days"
        RSPRODA(11) = "TOTAL"
        RSPRODA(12) = "REMARKS"

        ' Writes the captions for columns 0 to 11 into header row 0.
        For I = 0 To 11
            myform.MSHFlexGrid1.set_TextMatrix(0, I, RSPRODA(I + 1))
        Next I


        ' Alignment 7 is flexAlignRightCenter and 1 is flexAlignLeftCenter. The gross, age-bucket
        ' and total columns are right-aligned; the text and date columns are left-aligned.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 7)
        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColAlignment(4, 1)
        myform.MSHFlexGrid1.set_ColAlignment(5, 1)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform.MSHFlexGrid1.set_ColAlignment(9, 7)
        myform.MSHFlexGrid1.set_ColAlignment(10, 7)
        myform.MSHFlexGrid1.set_ColAlignment(11, 1)

        ' Fixed-cell alignment repeats the same pattern, so each header caption lines up with the
        ' data beneath it.
        myform.MSHFlexGrid1.set_ColAlignmentFIXED(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFIXED(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFIXED(2, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFIXED(3, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFIXED(4, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFIXED(5, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFIXED(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFIXED(7, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFIXED(8, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFIXED(9, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFIXED(10, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFIXED(11, 1)

        ' Widths are in twips. Column 0 is widest because it holds the party labels, and column 11
        ' is wide for remarks.
        myform.MSHFlexGrid1.set_ColWidth(0, 3500)
        myform.MSHFlexGrid1.set_ColWidth(1, 1500)
        myform.MSHFlexGrid1.set_ColWidth(2, 1500)
        myform.MSHFlexGrid1.set_ColWidth(3, 1500)
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)
        myform.MSHFlexGrid1.set_ColWidth(5, 1500)
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)
        myform.MSHFlexGrid1.set_ColWidth(7, 1500)
        myform.MSHFlexGrid1.set_ColWidth(8, 1500)
        myform.MSHFlexGrid1.set_ColWidth(9, 1500)
        myform.MSHFlexGrid1.set_ColWidth(10, 1500)
        myform.MSHFlexGrid1.set_ColWidth(11, 3000)

        ' Both counters are overwritten before use: rowcnt is reset to 0 before the state loop,
        ' and inirowcnt is recomputed from each state's row.
        inirowcnt = 2
        rowcnt = 1

        Dim RSDIST As New ADODB.Recordset
        Dim rsoldledger As New ADODB.Recordset
        Dim RSSALE As New ADODB.Recordset
        Dim rsoldcredit As New ADODB.Recordset
        Dim rsoldjournal As New ADODB.Recordset
        Dim rsoldtout As New ADODB.Recordset
        Dim rsoldmjournal As New ADODB.Recordset
        Dim RSSTATE As New ADODB.Recordset
        ' States are processed in alphabetical order of name, which is also the order their
        ' sections appear in the grid.
        SQLSTR = "SELECT STATE.* FROM STATE WHERE STATENO IN (" & P_TCOM & ") ORDER BY STATENAME"


        RSSTATE.Open(SQLSTR, MYCON, 3, -1)

        ' On an empty result, MoveFirst raises and Resume Next skips it. The loop below then sees
        ' EOF at once, and no state section is written.
        RSSTATE.MoveFirst()

        rowcnt = 0

        ' Each pass writes one state section: a yellow state-name row, the blocks of its parties,
        ' then an S. Total line.
        Do While Not RSSTATE.EOF
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            rowcnt = rowcnt + 1
            ' Row and Col select the current cell, so CellBackColor paints only the state-name
            ' cell in column 0.
            myform.MSHFlexGrid1.Row = rowcnt
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 0, RSSTATE.Fields("STATENAME").Value)
            ' The first party's label block starts on the row just below the state name.
            inirowcnt = rowcnt + 1
            ' Kept as text because it is pasted into the party query's IN clause below.
            positionatreno = RSSTATE.Fields("STATENO").Value

            SQLSTR = "SELECT 'SALE' AS TYPE, party.pname, party.pcode, party.address1, party.city, district.districtname, STATE.STATEname, Sum(sale.gross) AS GROSS, Sum(sale.paid) AS PAID, SUM(SALE.GROSS-SALE.PAID) AS BAL, " & daage1 & " AS DA " &
            "FROM (((sale INNER JOIN party ON sale.pcode = party.pcode) INNER JOIN district ON party.partydistrict = district.districtno) INNER JOIN area ON district.areano = area.areano)INNER JOIN STATE ON STATE.STATENO=AREA.STATENO WHERE DATEDIFF('D',SALE.INVDATE,DATE())< " & daage1 & " AND SALE.GROSS<>SALE.PAID GROUP BY party.pname, party.pcode, party.address1, party.city, district.districtname, STATE.STATEname"
            SQLSTR = SQLSTR & " UNION " & "SELECT 'SALE' AS TYPE, party.pname, party.pcode, party.address1, party.city, district.districtname, STATE.STATEname, Sum(sale.gross) AS GROSS, Sum(sale.paid) AS PAID, SUM(SALE.GROSS-SALE.PAID) AS BAL, " & daage2 & " AS DA " &
            "FROM (((sale INNER JOIN party ON sale.pcode = party.pcode) INNER JOIN district ON party.partydistrict = district.districtno) INNER JOIN area ON district.areano = area.areano)INNER JOIN STATE ON STATE.STATENO=AREA.STATENO WHERE DATEDIFF('D',SALE.INVDATE,DATE()) BETWEEN " & daage1 & " AND " & daage2 & " AND SALE.GROSS<>SALE.PAID GROUP BY party.pname, party.pcode, party.address1, party.city, district.districtname, STATE.STATEname"
            SQLSTR = SQLSTR & " UNION " & "SELECT 'SALE' AS TYPE, party.pname, party.pcode, party.address1, party.city, district.districtname, STATE.STATEname, Sum(sale.gross) AS GROSS, Sum(sale.paid) AS PAID, SUM(SALE.GROSS-SALE.PAID) AS BAL, " & daage2 & " AS DA " &
            "FROM (((sale INNER JOIN party ON sale.pcode = party.pcode) INNER JOIN district ON party.partydistrict = district.districtno) INNER JOIN area ON district.areano = area.areano)INNER JOIN STATE ON STATE.STATENO=AREA.STATENO WHERE DATEDIFF('D',SALE.INVDATE,DATE()) BETWEEN " & daage2 & " AND " & daage3 & " AND SALE.GROSS<>SALE.PAID GROUP BY party.pname, party.pcode, party.address1, party.city, district.districtname, STATE.STATEname"
            SQLSTR = SQLSTR & " UNION " & "SELECT 'SALE' AS TYPE, party.pname, party.pcode, party.address1, party.city, district.districtname, STATE.STATEname, Sum(sale.gross) AS GROSS, Sum(sale.paid) AS PAID, SUM(SALE.GROSS-SALE.PAID) AS BAL, " & daage3 + 1 & " AS DA " &
            "FROM (((sale INNER JOIN party ON sale.pcode = party.pcode) INNER JOIN district ON party.partydistrict = district.districtno) INNER JOIN area ON district.areano = area.areano)INNER JOIN STATE ON STATE.STATENO=AREA.STATENO WHERE DATEDIFF('D',SALE.INVDATE,DATE())> " & daage3 & " AND SALE.GROSS<>SALE.PAID GROUP BY party.pname, party.pcode, party.address1, party.city, district.districtname, STATE.STATEname"

            SQLSTR = SQLSTR & " UNION " & "SELECT 'TOUT' AS TYPE, party.pname, party.pcode, party.address1, party.city, district.districtname, STATE.STATEname, Sum(TRANSFEROUT.gross) AS GROSS, Sum(TRANSFEROUT.paid) AS PAID, SUM(TRANSFEROUT.GROSS-TRANSFEROUT.PAID) AS BAL, " & daage1 & " AS DA " &
                    "FROM (((TRANSFEROUT INNER JOIN party ON TRANSFEROUT.pcode = party.pcode) INNER JOIN district ON party.partydistrict = district.districtno) INNER JOIN area ON district.areano = area.areano)INNER JOIN STATE ON STATE.STATENO=AREA.STATENO WHERE DATEDIFF('D',TRANSFEROUT.INVDATE,DATE())< " & daage1 & " AND TRANSFEROUT.GROSS<>TRANSFEROUT.PAID GROUP BY party.pname, party.pcode, party.address1, party.city, district.districtname, STATE.STATEname"
            SQLSTR = SQLSTR & " UNION " & "SELECT 'TOUT' AS TYPE, party.pname, party.pcode, party.address1, party.city, district.districtname, STATE.STATEname, Sum(TRANSFEROUT.gross) AS GROSS, Sum(TRANSFEROUT.paid) AS PAID, SUM(TRANSFEROUT.GROSS-TRANSFEROUT.PAID) AS BAL, " & daage2 & " AS DA " &
                "FROM (((TRANSFEROUT INNER JOIN party ON TRANSFEROUT.pcode = party.pcode) INNER JOIN district ON party.partydistrict = district.districtno) INNER JOIN area ON district.areano = area.areano)INNER JOIN STATE ON STATE.STATENO=AREA.STATENO WHERE DATEDIFF('D',TRANSFEROUT.INVDATE,DATE()) BETWEEN " & daage1 & " AND " & daage2 & " AND TRANSFEROUT.GROSS<>TRANSFEROUT.PAID GROUP BY party.pname, party.pcode, party.address1, party.city, district.districtname, STATE.STATEname"
            SQLSTR = SQLSTR & " UNION " & "SELECT 'TOUT' AS TYPE, party.pname, party.pcode, party.address1, party.city, district.districtname, STATE.STATEname, Sum(TRANSFEROUT.gross) AS GROSS, Sum(TRANSFEROUT.paid) AS PAID, SUM(TRANSFEROUT.GROSS-TRANSFEROUT.PAID) AS BAL, " & daage2 & " AS DA " &
                "FROM (((TRANSFEROUT INNER JOIN party ON TRANSFEROUT.pcode = party.pcode) INNER JOIN district ON party.partydistrict = district.districtno) INNER JOIN area ON district.areano = area.areano)INNER JOIN STATE ON STATE.STATENO=AREA.STATENO WHERE DATEDIFF('D',TRANSFEROUT.INVDATE,DATE()) BETWEEN " & daage2 & " AND " & daage3 & " AND TRANSFEROUT.GROSS<>TRANSFEROUT.PAID GROUP BY party.pname, party.pcode, party.address1, party.city, district.districtname, STATE.STATEname"
            SQLSTR = SQLSTR & " UNION " & "SELECT 'TOUT' AS TYPE, party.pname, party.pcode, party.address1, party.city, district.districtname, STATE.STATEname, Sum(TRANSFEROUT.gross) AS GROSS, Sum(TRANSFEROUT.paid) AS PAID, SUM(TRANSFEROUT.GROSS-TRANSFEROUT.PAID) AS BAL, " & daage3 + 1 & " AS DA " &
                "FROM (((TRANSFEROUT INNER JOIN party ON TRANSFEROUT.pcode = party.pcode) INNER JOIN district ON party.partydistrict = district.districtno) INNER JOIN area ON district.areano = area.areano)INNER JOIN STATE ON STATE.STATENO=AREA.STATENO WHERE DATEDIFF('D',TRANSFEROUT.INVDATE,DATE())> " & daage3 & " AND TRANSFEROUT.GROSS<>TRANSFEROUT.PAID GROUP BY party.pname, party.pcode, party.address1, party.city, district.districtname, STATE.STATEname"

            If RSSALE.State = 1 Then RSSALE.Close()
            RSSALE.Open(SQLSTR, MYCON, 3, -1)

            ' The inner joins keep only parties whose district, area and state links all resolve.
            ' Ordering by district and then city sets the order of party blocks within the state
            ' section.
            SQLSTR = "select party.*,district.districtname from (((party INNER JOIN district ON district.districtno=party.partydistrict)INNER JOIN area ON area.areano=district.areano)INNER JOIN STATE ON STATE.STATENO=AREA.STATENO) WHERE AREA.STATENO IN(" & positionatreno & " ) ORDER BY partydistrict,CITY"

            ' RSDIST is opened here without a state check; this works because it is closed at the
            ' end of every state pass, before the next pass reaches this line.
            RSDIST.Open(SQLSTR, MYCON, 3, -1)
            If RSDIST.RecordCount > 0 Then
                RSDIST.MoveFirst()
            End If
            ' State bucket totals restart at zero, while the grand totals keep running.
            telop_bal1gr = 0
            telop_bal1dis = 0
            telop_bal1ear = 0
            totqtypersal3 = 0
            telopbal4 = 0


            Do While Not RSDIST.EOF

                ' reccount ends up as the number of the per-party queries below that return rows.
                ' A party for which every query is empty gets no rows at all.
                reccount = 0
                PCODE = RSDIST.Fields("pcode").Value

                ' Each per-party recordset is closed before being reopened, because an open ADO
                ' recordset cannot be opened again. State 1 is adStateOpen.
                If rsarea2.State = 1 Then rsarea2.Close()
                ' Fetches the party's opening balances of type 'Distribution' that are not fully
                ' paid. LTrim strips the leading space Str adds before a positive party code,
                ' before the code goes into the SQL text.
                SQLSTR = "select openingbalance.* from openingbalance where paid < dramount and type = 'Distribution' and pcode = " & LTrim(Str(PCODE)) & " order by date,[no1]"

                rsarea2.Open(SQLSTR, MYCON, 3, -1)
                If rsarea2.RecordCount > 0 Then
                    reccount = reccount + 1
                    rsarea2.MoveFirst()
                End If

                If rsoldledger.State = 1 Then rsoldledger.Close()
                ' Fetches opening balances of type 'Credit' with an unpaid credit amount; these
                ' reduce the party's outstanding in the listing below.
                SQLSTR = "select openingbalance.* from openingbalance where paid < cramount and type = 'Credit' and pcode = " & LTrim(Str(PCODE)) & " order by date,no1"

                rsoldledger.Open(SQLSTR, MYCON, 3, -1)
                If rsoldledger.RecordCount > 0 Then
                    reccount = reccount + 1
                    rsoldledger.MoveFirst()
                End If

                ' Fetches the party's unpaid sales, oldest invoice date first and then by the
                ' autonumber.
                If RSSALE.State = 1 Then RSSALE.Close()
                SQLSTR = "select sale.* from sale where paid < gross  and pcode = " & LTrim(Str(PCODE)) & " order by [invdate],autoinc"

                RSSALE.Open(SQLSTR, MYCON, 3, -1)
                If RSSALE.RecordCount > 0 Then
                    reccount = reccount + 1
                    RSSALE.MoveFirst()
                End If

                If rsoldcredit.State = 1 Then rsoldcredit.Close()
                ' Unlike the other sources, this test uses "<>", so a credit note whose paid
                ' exceeds its gross is also picked up.
                SQLSTR = "select credit.* from credit where paid <> gross and pcode = " & LTrim(Str(PCODE)) & " order by [creditdate],val(creditno)"

                rsoldcredit.Open(SQLSTR, MYCON, 3, -1)

                If rsoldcredit.RecordCount > 0 Then
                    reccount = reccount + 1
                    rsoldcredit.MoveFirst()
                End If

                If rsoldtout.State = 1 Then rsoldtout.Close()
                ' Fetches transfer-outs not fully paid, ordered by date and then by invoice number
                ' taken through val, so numbers sort numerically rather than as text.
                SQLSTR = "select transferout.* from transferout where paid < gross and pcode = " & LTrim(Str(PCODE)) & " Order by [invdate],val(invno)"

                rsoldtout.Open(SQLSTR, MYCON, 3, -1)

                If rsoldtout.RecordCount > 0 Then
                    reccount = reccount + 1
                    rsoldtout.MoveFirst()
                End If

                If rsoldmoney.State = 1 Then rsoldmoney.Close()
                ' Fetches money receipt lines with unapplied credit. The LEFT JOIN keeps a line
                ' even when no header row matches, leaving narration null, and the loop checks for
                ' that null.
                SQLSTR = "select moneydetail.*,money.narration from moneydetail LEFT JOIN [money] ON [money].mno=moneydetail.mno where paid < cramount and pcode = " & LTrim(Str(PCODE)) & " order by moneydetail.[mdate],val(moneydetail.mno)"

                rsoldmoney.Open(SQLSTR, MYCON, 3, -1)

                If rsoldmoney.RecordCount > 0 Then
                    reccount = reccount + 1
                    rsoldmoney.MoveFirst()
                End If

                If rsoldjournal.State = 1 Then rsoldjournal.Close()
                ' Fetches journal lines open on either side. The loop below picks the sign from
                ' whichever side holds an amount.
                SQLSTR = "select journaldetail.*,journal.narration from journaldetail LEFT JOIN journal ON journal.mno=journaldetail.mno where (paid < dramount or paid < cramount) and pcode = " & LTrim(Str(PCODE)) & " order by journaldetail.[mdate],val(journaldetail.mno)"

                rsoldjournal.Open(SQLSTR, MYCON, 3, -1)

                If rsoldjournal.RecordCount > 0 Then
                    reccount = reccount + 1
                    rsoldjournal.MoveFirst()
                End If

                If rsoldmjournal.State = 1 Then rsoldmjournal.Close()
                ' Same selection as the journal query, but from the mjournal tables.
                SQLSTR = "select mjournaldetail.*,Mjournal.narration from mjournaldetail LEFT JOIN Mjournal ON Mjournal.mno=Mjournaldetail.mno where (paid < dramount or paid < cramount) and pcode = " & LTrim(Str(PCODE)) & " order by mjournaldetail.[mdate],val(mjournaldetail.mno)"

                rsoldmjournal.Open(SQLSTR, MYCON, 3, -1)
                If rsoldmjournal.RecordCount > 0 Then
                    reccount = reccount + 1
                    rsoldmjournal.MoveFirst()
                End If

                ' Only parties with at least one non-empty source get a label block, item lines
                ' and a Total row.
                If reccount > 0 Then
                    If RSSALE.RecordCount > 0 Then RSSALE.MoveFirst()
                    If rsoldmoney.RecordCount > 0 Then rsoldmoney.MoveFirst()

                    ' The date walk starts at the range start, and the party totals restart at
                    ' zero.
                    REFREJ2 = cdt1
                    telopbl = 0
                    tqtypersal1 = 0
                    tqtypersal2 = 0
                    tqtypersal3 = 0
                    tqtypersal4 = 0
                    telopbal1 = 0

                    ' Column 0 of the party block carries five yellow label rows: name,
                    ' head-quarter district, phones, opening balance and closing balance. Item
                    ' lines are placed from rowcnt + 1, so they run beside these labels in columns
                    ' 1 to 11 rather than below them.
                    myform.MSHFlexGrid1.Row = inirowcnt
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    Dim party As String

                    party = ""
                    ' Builds "Name:" plus the party name, and appends ", " with the city only when
                    ' the trimmed city is non-empty.
                    party = "Name:" + RSDIST.Fields("pname").Value
                    If Len(LTrim(RTrim(RSDIST.Fields("city").Value))) > 0 Then
                        party = party & ", " + RSDIST.Fields("city").Value
                    End If


                    myform.MSHFlexGrid1.set_TextMatrix(inirowcnt, 0, party)


                    inirowcnt = inirowcnt + 1

                    ' Each further label row adds one row to the grid before it is written.
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    myform.MSHFlexGrid1.Row = inirowcnt
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    ' The head-quarter label shows the party's district name as returned by the
                    ' party query.
                    myform.MSHFlexGrid1.set_TextMatrix(inirowcnt, 0, "Head Qtr.:" + RSDIST.Fields("districtname").Value)

                    inirowcnt = inirowcnt + 1

                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    myform.MSHFlexGrid1.Row = inirowcnt
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(inirowcnt, 0, "Ph :" + RSDIST.Fields("phone1").Value + "," + RSDIST.Fields("phone2").Value)

                    ' ReturnBalance gives the party's balance as of cdt1 here, and as of cdt2
                    ' below. Both values are only displayed and never enter a bucket or total.
                    telopbl1 = ReturnBalance(PCODE, cdt1, constring)

                    inirowcnt = inirowcnt + 1

                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    myform.MSHFlexGrid1.Row = inirowcnt
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    ' The format "########0.00" prints at least one integer digit and two
                    ' decimals; for example 1234.5 becomes "1234.50", and a negative value keeps
                    ' its minus sign.
                    myform.MSHFlexGrid1.set_TextMatrix(inirowcnt, 0, "Op. Bala.:" + Format(telopbl1, "########0.00"))
                    telopbl1 = 0

                    telopbl1 = ReturnBalance(PCODE, cdt2, constring)

                    inirowcnt = inirowcnt + 1

                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    myform.MSHFlexGrid1.Row = inirowcnt
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(inirowcnt, 0, "Cl. Bala.:" + Format(telopbl1, "########0.00"))


                    ' Opening distribution items are listed in full, outside the date walk, so
                    ' they appear however old they are and whatever range was asked for.
                    If rsarea2.RecordCount > 0 Then rsarea2.MoveFirst()

                    Do While Not rsarea2.EOF
                        rowcnt = rowcnt + 1
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.Row = inirowcnt
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        ' Item cells are addressed by rowcnt through TextMatrix, while the Row and
                        ' Col pair keeps pointing at the party's column-0 label cell for the
                        ' yellow back colour.
                        myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 1, "O-Dist.-" & LTrim(rsarea2.Fields("no1").Value))


                        myform.MSHFlexGrid1.Row = inirowcnt
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

                        myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 2, Format(rsarea2.Fields("dramount").Value, "########0.00"))


                        myform.MSHFlexGrid1.Row = inirowcnt
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

                        ' Column 3 holds the item date. Opening items carry no LR date, so column
                        ' 4 stays empty for them.
                        myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 3, Format(rsarea2.Fields("date").Value, "dd/MM/yy"))


                        myform.MSHFlexGrid1.Row = inirowcnt
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

                        ' A missing due date leaves column 5 blank.
                        If Not IsDBNull(rsarea2.Fields("duedate").Value) Then
                            myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 5, Format(rsarea2.Fields("duedate").Value, "dd/MM/yy"))
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 5, "")
                        End If

                        ' Age is the day count from the item date to now, and the open amount is
                        ' dramount minus paid. With thresholds 30, 60 and 90, an item 45 days old
                        ' fails the first test and lands in column 7, one 90 days old lands in
                        ' column 8, and one 91 days old lands in column 9.
                        If DateDiff(DateInterval.Day, rsarea2.Fields("date").Value, Date.Now) <= daage1 Then
                            myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 6, Format(rsarea2.Fields("dramount").Value - rsarea2.Fields("paid").Value, "########0.00"))
                            tqtypersal1 = tqtypersal1 + (rsarea2.Fields("dramount").Value - rsarea2.Fields("paid").Value)
                            telop_bal1gr = telop_bal1gr + (rsarea2.Fields("dramount").Value - rsarea2.Fields("paid").Value)


                        ElseIf (DateDiff(DateInterval.Day, rsarea2.Fields("date").Value, Date.Now) > daage1) And (DateDiff(DateInterval.Day, rsarea2.Fields("date").Value, Date.Now) <= daage2) Then
                            myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 7, Format(rsarea2.Fields("dramount").Value - rsarea2.Fields("paid").Value, "########0.00"))
                            tqtypersal2 = tqtypersal2 + (rsarea2.Fields("dramount").Value - rsarea2.Fields("paid").Value)
                            telop_bal1dis = telop_bal1dis + (rsarea2.Fields("dramount").Value - rsarea2.Fields("paid").Value)


                        ElseIf (DateDiff(DateInterval.Day, rsarea2.Fields("date").Value, Date.Now) > daage2) And (DateDiff(DateInterval.Day, rsarea2.Fields("date").Value, Date.Now) <= daage3) Then
                            myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 8, Format(rsarea2.Fields("dramount").Value - rsarea2.Fields("paid").Value, "########0.00"))
                            tqtypersal3 = tqtypersal3 + (rsarea2.Fields("dramount").Value - rsarea2.Fields("paid").Value)
                            telop_bal1ear = telop_bal1ear + (rsarea2.Fields("dramount").Value - rsarea2.Fields("paid").Value)

                        Else
                            ' Anything older than the third threshold, for example 120 days with
                            ' 30, 60 and 90, goes into column 9 and the oldest bucket totals.
                            myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 9, Format(rsarea2.Fields("dramount").Value - rsarea2.Fields("paid").Value, "########0.00"))


                            tqtypersal4 = tqtypersal4 + (rsarea2.Fields("dramount").Value - rsarea2.Fields("paid").Value)
                            totqtypersal3 = totqtypersal3 + (rsarea2.Fields("dramount").Value - rsarea2.Fields("paid").Value)


                        End If


                        ' Whatever the bucket, the open amount is also written to column 10 and
                        ' added to the party and state totals.
                        myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 10, Format(rsarea2.Fields("dramount").Value - rsarea2.Fields("paid").Value, "########0.00"))

                        telopbal1 = telopbal1 + (rsarea2.Fields("dramount").Value - rsarea2.Fields("paid").Value)
                        telopbal4 = telopbal4 + (rsarea2.Fields("dramount").Value - rsarea2.Fields("paid").Value)

                        ' A null narration leaves column 11 untouched.
                        If Not IsDBNull(rsarea2.Fields("narration").Value) Then
                            myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 11, rsarea2.Fields("narration").Value)
                        End If

                        rsarea2.MoveNext()
                    Loop

                    If rsoldledger.RecordCount > 0 Then rsoldledger.MoveFirst()
                    ' Opening credit items are also listed outside the date walk. Their open
                    ' amount, cramount minus paid, is shown negated and subtracted from every
                    ' total it touches.
                    Do While Not rsoldledger.EOF
                        rowcnt = rowcnt + 1

                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                        myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 1, "O-Credit-" & LTrim(rsoldledger.Fields("no1").Value))


                        myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 2, Format(rsoldledger.Fields("cramount").Value, "########0.00"))


                        myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 3, Format(rsoldledger.Fields("date").Value, "dd/MM/yy"))


                        If Not IsDBNull(rsoldledger.Fields("duedate").Value) Then
                            myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 5, Format(rsoldledger.Fields("duedate").Value, "dd/MM/yy"))
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 5, "")
                        End If

                        If DateDiff(DateInterval.Day, rsoldledger.Fields("date").Value, Date.Now) <= daage1 Then
                            ' Example: cramount 500 and paid 200 display -300.00 in the bucket
                            ' column and lower that bucket's party and state totals by 300.
                            myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 6, Format((rsoldledger.Fields("cramount").Value - rsoldledger.Fields("paid").Value) * -1, "########0.00"))
                            tqtypersal1 = tqtypersal1 - (rsoldledger.Fields("cramount").Value - rsoldledger.Fields("paid").Value)
                            telop_bal1gr = telop_bal1gr - (rsoldledger.Fields("cramount").Value - rsoldledger.Fields("paid").Value)


                        ElseIf (DateDiff(DateInterval.Day, rsoldledger.Fields("date").Value, Date.Now) > daage1) And (DateDiff(DateInterval.Day, rsoldledger.Fields("date").Value, Date.Now) <= daage2) Then
                            myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 7, Format((rsoldledger.Fields("cramount").Value - rsoldledger.Fields("paid").Value) * -1, "########0.00"))
                            tqtypersal2 = tqtypersal2 - (rsoldledger.Fields("cramount").Value - rsoldledger.Fields("paid").Value)
                            telop_bal1dis = telop_bal1dis - (rsoldledger.Fields("cramount").Value - rsoldledger.Fields("paid").Value)

                        ElseIf (DateDiff(DateInterval.Day, rsoldledger.Fields("date").Value, Date.Now) > daage2) And (DateDiff(DateInterval.Day, rsoldledger.Fields("date").Value, Date.Now) <= daage3) Then
                            myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 8, Format((rsoldledger.Fields("cramount").Value - rsoldledger.Fields("paid").Value) * -1, "########0.00"))
                            tqtypersal3 = tqtypersal3 - (rsoldledger.Fields("cramount").Value - rsoldledger.Fields("paid").Value)
                            telop_bal1ear = telop_bal1ear - (rsoldledger.Fields("cramount").Value - rsoldledger.Fields("paid").Value)

                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 9, Format((rsoldledger.Fields("cramount").Value - rsoldledger.Fields("paid").Value) * -1, "########0.00"))


                            tqtypersal4 = tqtypersal4 - (rsoldledger.Fields("cramount").Value - rsoldledger.Fields("paid").Value)
                            totqtypersal3 = totqtypersal3 - (rsoldledger.Fields("cramount").Value - rsoldledger.Fields("paid").Value)

                        End If


                        myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 10, Format((rsoldledger.Fields("cramount").Value - rsoldledger.Fields("paid").Value) * -1, "########0.00"))
                        telopbal1 = telopbal1 - (rsoldledger.Fields("cramount").Value - rsoldledger.Fields("paid").Value)
                        telopbal4 = telopbal4 - (rsoldledger.Fields("cramount").Value - rsoldledger.Fields("paid").Value)
                        If Not IsDBNull(rsoldledger.Fields("narration").Value) Then
                            myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 11, rsoldledger.Fields("narration").Value)
                        End If

                        rsoldledger.MoveNext()
                    Loop


                    ' Walks every day from cdt1 to cdt2 inclusive, rescanning each source in turn
                    ' and emitting only rows dated that day. Items therefore appear in date order,
                    ' and within a day they are grouped as sales, transfer-outs, credits, money
                    ' and journals. Matching uses exact equality with the cursor, which carries
                    ' cdt1's time of day, so a source row outside the range, or with a different
                    ' time part, is not printed.
                    Do While REFREJ2 <= cdt2

                        ' Each source recordset is rewound on every day, because the previous
                        ' day's scan left it at EOF.
                        If RSSALE.RecordCount > 0 Then RSSALE.MoveFirst()
                        Do While Not RSSALE.EOF
                            If RSSALE.Fields("invdate").Value = REFREJ2 Then
                                ' New grid rows are added only once item lines run past the
                                ' party's label block, since those rows already exist.
                                If rowcnt >= inirowcnt Then
                                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                End If
                                rowcnt = rowcnt + 1
                                ' The caption is the parameter's salereportword, a hyphen, then
                                ' the invoice number.
                                myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 1, RSPAR.Fields("salereportword").Value + "-" + LTrim(RSSALE.Fields("invno").Value))

                                myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 2, Format(RSSALE.Fields("gross").Value, "########0.00"))

                                myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 3, Format(RSSALE.Fields("invdate").Value, "dd/MM/yy"))

                                ' LR date and due date are optional, and a null value leaves its
                                ' column empty.
                                If Not IsDBNull(RSSALE.Fields("lrdate").Value) Then
                                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 4, Format(RSSALE.Fields("lrdate").Value, "dd/MM/yy"))
                                End If

                                If Not IsDBNull(RSSALE.Fields("duedate").Value) Then
                                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 5, Format(RSSALE.Fields("duedate").Value, "dd/MM/yy"))
                                End If


                                ' Sales use the same ageing rule as opening items, counted from
                                ' invoice date to now, with gross minus paid as the open amount.
                                If DateDiff(DateInterval.Day, RSSALE.Fields("invdate").Value, Date.Now) <= daage1 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 6, Format(RSSALE.Fields("gross").Value - RSSALE.Fields("paid").Value, "########0.00"))
                                    tqtypersal1 = tqtypersal1 + RSSALE.Fields("gross").Value - RSSALE.Fields("paid").Value
                                    telop_bal1gr = telop_bal1gr + RSSALE.Fields("gross").Value - RSSALE.Fields("paid").Value

                                ElseIf (DateDiff(DateInterval.Day, RSSALE.Fields("invdate").Value, Date.Now) > daage1) And (DateDiff(DateInterval.Day, RSSALE.Fields("invdate").Value, Date.Now) <= daage2) Then
                                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 7, Format(RSSALE.Fields("gross").Value - RSSALE.Fields("paid").Value, "########0.00"))
                                    tqtypersal2 = tqtypersal2 + RSSALE.Fields("gross").Value - RSSALE.Fields("paid").Value
                                    telop_bal1dis = telop_bal1dis + RSSALE.Fields("gross").Value - RSSALE.Fields("paid").Value

                                ElseIf (DateDiff(DateInterval.Day, RSSALE.Fields("invdate").Value, Date.Now) > daage2) And (DateDiff(DateInterval.Day, RSSALE.Fields("invdate").Value, Date.Now) <= daage3) Then
                                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 8, Format(RSSALE.Fields("gross").Value - RSSALE.Fields("paid").Value, "########0.00"))
                                    tqtypersal3 = tqtypersal3 + RSSALE.Fields("gross").Value - RSSALE.Fields("paid").Value
                                    telop_bal1ear = telop_bal1ear + RSSALE.Fields("gross").Value - RSSALE.Fields("paid").Value

                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 9, Format(RSSALE.Fields("gross").Value - RSSALE.Fields("paid").Value, "########0.00"))


                                    tqtypersal4 = tqtypersal4 + RSSALE.Fields("gross").Value - RSSALE.Fields("paid").Value
                                    totqtypersal3 = totqtypersal3 + RSSALE.Fields("gross").Value - RSSALE.Fields("paid").Value

                                End If



                                myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 10, Format(RSSALE.Fields("gross").Value - RSSALE.Fields("paid").Value, "########0.00"))
                                telopbal1 = telopbal1 + RSSALE.Fields("gross").Value - RSSALE.Fields("paid").Value
                                telopbal4 = telopbal4 + RSSALE.Fields("gross").Value - RSSALE.Fields("paid").Value


                                myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 11, RSSALE.Fields("remarks").Value)
                            End If
                            RSSALE.MoveNext()
                        Loop
                        If rsoldtout.RecordCount > 0 Then rsoldtout.MoveFirst()
                        Do While Not rsoldtout.EOF
                            ' Transfer-outs follow the sale logic line for line, with the
                            ' parameter's toutreportword as the caption prefix.
                            If rsoldtout.Fields("invdate").Value = REFREJ2 Then
                                If rowcnt >= inirowcnt Then
                                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                End If
                                rowcnt = rowcnt + 1

                                myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 1, RSPAR.Fields("toutreportword").Value + "-" + LTrim(rsoldtout.Fields("invno").Value))

                                myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 2, Format(rsoldtout.Fields("gross").Value, "########0.00"))

                                myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 3, Format(rsoldtout.Fields("invdate").Value, "dd/MM/yy"))

                                If Not IsDBNull(rsoldtout.Fields("lrdate").Value) Then
                                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 4, Format(rsoldtout.Fields("lrdate").Value, "dd/MM/yy"))
                                End If

                                If Not IsDBNull(rsoldtout.Fields("duedate").Value) Then
                                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 5, Format(rsoldtout.Fields("duedate").Value, "dd/MM/yy"))
                                End If

                                If DateDiff(DateInterval.Day, rsoldtout.Fields("invdate").Value, Date.Now) <= daage1 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 6, Format(rsoldtout.Fields("gross").Value - rsoldtout.Fields("paid").Value, "########0.00"))
                                    tqtypersal1 = tqtypersal1 + rsoldtout.Fields("gross").Value - rsoldtout.Fields("paid").Value
                                    telop_bal1gr = telop_bal1gr + rsoldtout.Fields("gross").Value - rsoldtout.Fields("paid").Value

                                ElseIf (DateDiff(DateInterval.Day, rsoldtout.Fields("invdate").Value, Date.Now) > daage1) And (DateDiff(DateInterval.Day, rsoldtout.Fields("invdate").Value, Date.Now) <= daage2) Then
                                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 7, Format(rsoldtout.Fields("gross").Value - rsoldtout.Fields("paid").Value, "########0.00"))
                                    tqtypersal2 = tqtypersal2 + rsoldtout.Fields("gross").Value - rsoldtout.Fields("paid").Value
                                    telop_bal1dis = telop_bal1dis + rsoldtout.Fields("gross").Value - rsoldtout.Fields("paid").Value

                                ElseIf (DateDiff(DateInterval.Day, rsoldtout.Fields("invdate").Value, Date.Now) > daage2) And (DateDiff(DateInterval.Day, rsoldtout.Fields("invdate").Value, Date.Now) <= daage3) Then
                                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 8, Format(rsoldtout.Fields("gross").Value - rsoldtout.Fields("paid").Value, "########0.00"))
                                    tqtypersal3 = tqtypersal3 + rsoldtout.Fields("gross").Value - rsoldtout.Fields("paid").Value
                                    telop_bal1ear = telop_bal1ear + rsoldtout.Fields("gross").Value - rsoldtout.Fields("paid").Value

                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 9, Format(rsoldtout.Fields("gross").Value - rsoldtout.Fields("paid").Value, "########0.00"))


                                    tqtypersal4 = tqtypersal4 + rsoldtout.Fields("gross").Value - rsoldtout.Fields("paid").Value
                                    totqtypersal3 = totqtypersal3 + rsoldtout.Fields("gross").Value - rsoldtout.Fields("paid").Value

                                End If



                                myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 10, Format(rsoldtout.Fields("gross").Value - rsoldtout.Fields("paid").Value, "########0.00"))
                                telopbal1 = telopbal1 + rsoldtout.Fields("gross").Value - rsoldtout.Fields("paid").Value
                                telopbal4 = telopbal4 + rsoldtout.Fields("gross").Value - rsoldtout.Fields("paid").Value


                                myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 11, rsoldtout.Fields("remarks").Value)
                            End If
                            rsoldtout.MoveNext()
                        Loop
                        If rsoldcredit.RecordCount > 0 Then rsoldcredit.MoveFirst()
                        Do While Not rsoldcredit.EOF

                            ' Credit notes are not aged. Their open amount, gross minus paid, is
                            ' always negated into the first bucket (column 6), column 10 and the
                            ' totals. A note whose paid exceeds its gross yields a positive entry;
                            ' for example gross 100 and paid 150 show 50.00.
                            If rsoldcredit.Fields("creditdate").Value = REFREJ2 Then
                                If rowcnt >= inirowcnt Then
                                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                End If
                                rowcnt = rowcnt + 1
                                ' LTrim and RTrim remove the leading space Str puts before a
                                ' positive credit number.
                                myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 1, "Credit-" & LTrim(RTrim(Str(rsoldcredit.Fields("creditno").Value))))

                                myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 2, Format(rsoldcredit.Fields("gross").Value, "########0.00"))

                                myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 3, Format(rsoldcredit.Fields("creditdate").Value, "dd/MM/yy"))

                                myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 6, Format((rsoldcredit.Fields("gross").Value - rsoldcredit.Fields("paid").Value) * -1, "########0.00"))
                                tqtypersal1 = tqtypersal1 - (rsoldcredit.Fields("gross").Value - rsoldcredit.Fields("paid").Value)
                                telop_bal1gr = telop_bal1gr - (rsoldcredit.Fields("gross").Value - rsoldcredit.Fields("paid").Value)
                                myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 10, Format((rsoldcredit.Fields("gross").Value - rsoldcredit.Fields("paid").Value) * -1, "########0.00"))
                                telopbal1 = telopbal1 - (rsoldcredit.Fields("gross").Value - rsoldcredit.Fields("paid").Value)
                                telopbal4 = telopbal4 - (rsoldcredit.Fields("gross").Value - rsoldcredit.Fields("paid").Value)
                                myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 11, rsoldcredit.Fields("REMARKS").Value)

                            End If
                            rsoldcredit.MoveNext()
                        Loop


                        If rsoldmoney.RecordCount > 0 Then rsoldmoney.MoveFirst()
                        Do While Not rsoldmoney.EOF

                            ' Money receipts likewise always go into column 6 as a negative open
                            ' amount, dated with the cursor day. The pcode test repeats the filter
                            ' already applied in the query.
                            If rsoldmoney.Fields("mdate").Value = REFREJ2 Then
                                If rsoldmoney.Fields("pcode").Value = PCODE Then
                                    If rowcnt >= inirowcnt Then
                                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                    End If
                                    rowcnt = rowcnt + 1
                                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 1, "Money-" & LTrim(rsoldmoney.Fields("mno").Value))

                                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 2, Format(rsoldmoney.Fields("cramount").Value, "########0.00"))

                                    ' For money and journal lines the date shown is the cursor
                                    ' day, which equals the line's own date at this point.
                                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 3, Format(REFREJ2, "dd/MM/yy"))

                                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 6, Format((rsoldmoney.Fields("cramount").Value - rsoldmoney.Fields("paid").Value) * -1, "########0.00"))
                                    tqtypersal1 = tqtypersal1 - (rsoldmoney.Fields("cramount").Value - rsoldmoney.Fields("paid").Value)
                                    telop_bal1gr = telop_bal1gr - (rsoldmoney.Fields("cramount").Value - rsoldmoney.Fields("paid").Value)

                                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 10, Format((rsoldmoney.Fields("cramount").Value - rsoldmoney.Fields("paid").Value) * -1, "########0.00"))
                                    telopbal1 = telopbal1 - (rsoldmoney.Fields("cramount").Value - rsoldmoney.Fields("paid").Value)
                                    telopbal4 = telopbal4 - (rsoldmoney.Fields("cramount").Value - rsoldmoney.Fields("paid").Value)
                                    If Not IsDBNull(rsoldmoney.Fields("narration").Value) Then
                                        myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 11, rsoldmoney.Fields("narration").Value)
                                    Else
                                        myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 11, "")
                                    End If
                                End If
                            End If
                            rsoldmoney.MoveNext()
                        Loop

                        dpdamt1 = 0
                        If rsoldjournal.RecordCount > 0 Then rsoldjournal.MoveFirst()
                        Do While Not rsoldjournal.EOF

                            MDATE = rsoldjournal.Fields("mdate").Value

                            If rsoldjournal.Fields("mdate").Value = REFREJ2 Then
                                If rsoldjournal.Fields("pcode").Value = PCODE Then
                                    If rowcnt >= inirowcnt Then
                                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                    End If
                                    rowcnt = rowcnt + 1
                                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 3, Format(REFREJ2, "dd/MM/yy"))

                                    REFREJ = rsoldjournal.Fields("mno").Value
                                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 1, "Journal-" & LTrim(rsoldjournal.Fields("mno").Value))

                                    BPDAMT2 = Val(rsoldjournal.Fields("paid").Value)

                                    ' The sign follows whichever side holds an amount: a credit
                                    ' line shows -(cramount - paid), and a debit line shows
                                    ' dramount - paid. For example, cramount 1000 with paid 400
                                    ' gives -600.00, and dramount 250 with paid 0 gives 250.00.
                                    ' Column 2 shows this open amount rather than the original
                                    ' one.
                                    If Val(rsoldjournal.Fields("cramount").Value) > 0 Then
                                        dpdamt2 = (rsoldjournal.Fields("cramount").Value - BPDAMT2) * -1
                                        myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 2, Format(dpdamt2, "########0.00"))
                                    Else
                                        dpdamt2 = (rsoldjournal.Fields("dramount").Value - BPDAMT2)
                                        myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 2, Format(dpdamt2, "########0.00"))
                                    End If
                                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                    dpdamt = 0
                                    dpdamt = dpdamt + dpdamt2

                                    ' Journal amounts are not aged and always go to column 6.
                                    ' dpdamt2 already carries its sign, so it is added rather than
                                    ' subtracted.
                                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 6, Format(dpdamt2, "########0.00"))
                                    tqtypersal1 = tqtypersal1 + dpdamt2
                                    telop_bal1gr = telop_bal1gr + dpdamt2

                                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 10, Format(dpdamt2, "########0.00"))
                                    telopbal1 = telopbal1 + dpdamt2
                                    telopbal4 = telopbal4 + dpdamt2
                                    If Not IsDBNull(rsoldjournal.Fields("narration").Value) Then
                                        myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 11, rsoldjournal.Fields("narration").Value)
                                    End If

                                End If

                            End If
                            rsoldjournal.MoveNext()
                        Loop

                        dpdamt1 = 0
                        If rsoldmjournal.RecordCount > 0 Then rsoldmjournal.MoveFirst()

                        Do While Not rsoldmjournal.EOF
                            MDATE = rsoldmjournal.Fields("mdate").Value

                            If rsoldmjournal.Fields("mdate").Value = REFREJ2 Then
                                If rsoldmjournal.Fields("pcode").Value = PCODE Then
                                    If rowcnt >= inirowcnt Then
                                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                    End If
                                    rowcnt = rowcnt + 1

                                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 3, Format(REFREJ2, "dd/MM/yy"))

                                    REFREJ = rsoldmjournal.Fields("mno").Value

                                    ' mjournal lines show only their number in column 1, without a
                                    ' source prefix.
                                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 1, LTrim(rsoldmjournal.Fields("mno").Value))

                                    BPDAMT2 = Val(rsoldmjournal.Fields("paid").Value)

                                    ' Same sign rule as the journal lines: a credit amount above
                                    ' zero makes the open amount negative.
                                    If Val(rsoldmjournal.Fields("cramount").Value) > 0 Then
                                        dpdamt2 = (rsoldmjournal.Fields("cramount").Value - BPDAMT2) * -1
                                        myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 2, Format(dpdamt2, "########0.00"))
                                    Else


                                        dpdamt2 = (rsoldmjournal.Fields("dramount").Value - BPDAMT2)
                                        myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 2, Format(dpdamt2, "########0.00"))

                                    End If

                                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                    dpdamt = 0
                                    dpdamt = dpdamt + dpdamt2

                                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 6, Format(dpdamt2, "########0.00"))
                                    tqtypersal1 = tqtypersal1 + dpdamt2
                                    telop_bal1gr = telop_bal1gr + dpdamt2

                                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 10, Format(dpdamt2, "########0.00"))
                                    telopbal1 = telopbal1 + dpdamt2
                                    telopbal4 = telopbal4 + dpdamt2
                                    If Not IsDBNull(rsoldmjournal.Fields("narration").Value) Then
                                        myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 11, rsoldmjournal.Fields("narration").Value)
                                    Else
                                        myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 11, "")
                                    End If

                                End If
                            End If
                            rsoldmjournal.MoveNext()
                        Loop

                        ' Advances the cursor one day; the walk ends once cdt2 has been processed.
                        REFREJ2 = REFREJ2.AddDays(1)
                    Loop

                    ' The party's Total row goes one row below the last item line, or onto the
                    ' last label row when there were fewer items than labels. Example: name on row
                    ' 2 with labels down to row 6 and two items on rows 2 and 3 puts the total on
                    ' row 6. Seven items on rows 2 to 8 put it on row 9.
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    rowcnt = rowcnt + 1

                    If rowcnt < inirowcnt Then
                        rowcnt = inirowcnt
                    Else
                        inirowcnt = rowcnt
                    End If


                    ' Bucket columns carry the party's bucket totals, and column 10 its overall
                    ' open amount, highlighted yellow.
                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 3, "Total")


                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 6, Format(tqtypersal1, "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 7, Format(tqtypersal2, "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 8, Format(tqtypersal3, "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 9, Format(tqtypersal4, "########0.00"))

                    myform.MSHFlexGrid1.Row = rowcnt
                    myform.MSHFlexGrid1.Col = 10
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow

                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 10, Format(telopbal1, "########0.00"))
                    ' Makes sure the separator row and the gap row after it exist before they are
                    ' addressed.
                    If myform.MSHFlexGrid1.Rows <= (rowcnt + 2) Then
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
                    End If

                    ' A blue cell in column 0 marks the end of the party block.
                    myform.MSHFlexGrid1.Row = rowcnt + 1
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.CellBackColor = Color.Blue

                    ' The next party's label block starts two rows below this total, and its item
                    ' lines start one row lower than that.
                    rowcnt = rowcnt + 2

                    inirowcnt = rowcnt

                End If
                RSDIST.MoveNext()
            Loop
            RSDIST.Close()
            ' After a printed party block, the subtotal goes on rowcnt - 1, which is the row
            ' carrying the last party's blue separator. It shows the four state bucket totals and
            ' the state's overall open amount.
            myform.MSHFlexGrid1.set_TextMatrix(rowcnt - 1, 3, "S. Total")
            myform.MSHFlexGrid1.set_TextMatrix(rowcnt - 1, 6, Format(telop_bal1gr, "########0.00"))
            ' Each state subtotal is added into the grand totals as it is written.
            telop_bal1gr_sum = telop_bal1gr_sum + telop_bal1gr

            myform.MSHFlexGrid1.set_TextMatrix(rowcnt - 1, 7, Format(telop_bal1dis, "########0.00"))
            telop_bal1dis_sum = telop_bal1dis_sum + telop_bal1dis

            myform.MSHFlexGrid1.set_TextMatrix(rowcnt - 1, 8, Format(telop_bal1ear, "########0.00"))
            telop_bal1ear_sum = telop_bal1ear_sum + telop_bal1ear

            myform.MSHFlexGrid1.set_TextMatrix(rowcnt - 1, 9, Format(totqtypersal3, "########0.00"))
            totqtypersal3_sum = totqtypersal3_sum + totqtypersal3

            myform.MSHFlexGrid1.Row = rowcnt - 1
            ' The subtotal's column 10 cell is highlighted yellow, like the party totals.
            myform.MSHFlexGrid1.Col = 10
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow


            myform.MSHFlexGrid1.set_TextMatrix(rowcnt - 1, 10, Format(telopbal4, "########0.00"))

            telopbal4_sum = telopbal4_sum + telopbal4

            ' Moves to the next state and skips two rows. Together with the increment at the top
            ' of the loop, the next state-name row lands four rows below this subtotal.
            RSSTATE.MoveNext()

            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2

            rowcnt = rowcnt + 2
        Loop


        ' After the last state, rowcnt sits three rows below the final subtotal, and the grand
        ' total is written there with the same column layout.
        myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 3, "G. Total")


        ' Grand totals are the running sums of the state subtotals, not a fresh scan of the data.
        myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 6, Format(telop_bal1gr_sum, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 7, Format(telop_bal1dis_sum, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 8, Format(telop_bal1ear_sum, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 9, Format(totqtypersal3_sum, "########0.00"))

        myform.MSHFlexGrid1.Row = rowcnt
        myform.MSHFlexGrid1.Col = 10
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow


        myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 10, Format(telopbal4_sum, "########0.00"))
        ' The form is shown only after the whole grid has been filled.
        myform.Show()

        ' Closes the shared connection once it is open (state 1); no recordset is used after this
        ' point.
        If MYCON.State = 1 Then MYCON.Close()

    End Sub


End Class
