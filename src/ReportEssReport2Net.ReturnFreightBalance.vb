' Computes a party account's balance up to an end date. It adds the account's opening amounts to
' debit and credit movements summed from the ledger tables over a date range. The single function
' opens its own ADODB connection from the given connection string and reads the year start from
' the company table and the opening amounts from the party row. It then runs one SUM query per
' source table and nets the debit-side totals against the credit-side totals. The result is
' returned as text with two decimals, and the connection is closed before each of the three
' returns.
Option Strict Off
Option Explicit On


Imports Microsoft.VisualBasic
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports ADODB
Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' Returns the balance as text such as "300.00"; the function declares no return type, so the
    ''' value is an Object, and an unknown party code gives Nothing. acc is used in two ways: as the
    ''' party code in the party, money, voucher, journal, footer and mjournal queries, and as the
    ''' switch that picks the trading-table column. cdtt moves the start of the range only when it
    ''' is earlier than the year start. cdtt2 is the inclusive end of the range.
    ''' </summary>
    Public Function ReturnFreightBalance(ByVal constring As String, ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date)
        ' With this in force no error reaches the caller. A failing statement is skipped and
        ' execution carries on with the next one, so a failed query or conversion is passed over
        ' rather than raised.
        On Error Resume Next

        Dim errlog As New clsPmsErrorLog
        Dim casd As New ADODB.Connection
        ' All the recordsets below run on this one connection, which stays open until the balance
        ' has been computed.
        casd.Open(constring)
        Dim xdate As String
        Dim xdate2 As String
        Dim rcptdiscount As Double
        Dim rcptcash As Double
        Dim mcramount As Double
        Dim jcramount As Double
        Dim pharr As Double
        Dim xadjust As Double
        Dim chequearr As Double
        Dim paydiscount As Double
        Dim vdramount As Double
        Dim vcramount As Double
        Dim fcramount As Double
        Dim mjcramount As Double
        Dim vchcramount As Double
        Dim mdramount As Double
        Dim vchdramount As Double
        Dim jdramount As Double
        Dim fdramount As Double
        Dim pdramount As Double
        Dim paycash As Double
        Dim mjdramount As Double
        Dim xxp As Double
        Dim db As String
        Dim xcredittot As Double
        Dim xdebittot As Double
        Dim pcramount As Double
        Dim xdramount As Double
        Dim xbalance As Double
        ' There is one recordset per query, and each is replaced by a fresh instance just before
        ' it is opened.
        Dim rsc As New ADODB.Recordset
        Dim rsdata2 As New ADODB.Recordset
        Dim rsdm As New ADODB.Recordset
        Dim rsdata7 As New ADODB.Recordset
        Dim rsdata5 As New ADODB.Recordset
        Dim rsdata3 As New ADODB.Recordset
        Dim rspa As New ADODB.Recordset
        Dim rsjdr As New ADODB.Recordset
        Dim rsfdr As New ADODB.Recordset
        Dim rsmjdr As New ADODB.Recordset
        Dim rsdata As New ADODB.Recordset
        Dim rsC2 As New ADODB.Recordset
        Dim rspur As New ADODB.Recordset
        Dim rstra As New ADODB.Recordset
        Dim rstrb As New ADODB.Recordset
        Dim rsdata8 As New ADODB.Recordset
        Dim rscm As New ADODB.Recordset
        Dim rsot As New ADODB.Recordset
        Dim rsjcr As New ADODB.Recordset
        Dim rsfcr As New ADODB.Recordset
        Dim rsmjcr As New ADODB.Recordset
        Dim rsdata6 As New ADODB.Recordset
        Dim rsdata4 As New ADODB.Recordset
        xcredittot = 0
        xdebittot = 0
        pcramount = 0
        xdramount = 0
        xbalance = 0
        paycash = 0
        xxp = 0
        rsdata = Nothing
        rsdata = New ADODB.Recordset
        ' Only the current row of company is read, for its yearfrom date; a static cursor is used
        ' for this query and all the others.
        rsdata.Open("select * from company", casd, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        rsc = Nothing
        rsc = New ADODB.Recordset
        ' A static cursor makes RecordCount an actual count, so the zero test below detects a
        ' missing party reliably.
        rsc.Open("select * from party where party.pcode=" & acc, casd, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' An unknown party code closes the connection and leaves without assigning the function
        ' result.
        If rsc.RecordCount = 0 Then
            If ADODB.ObjectStateEnum.adStateOpen = casd.State Then casd.Close()
            Exit Function
        End If


        ' Both ends of the range are formatted as day-month-year text so the Mid calls can cut
        ' them apart again. For example, day 5 of month 3 gives 05-03-yyyy, and Mid at positions
        ' 4, 1 and 7 yields 03, 05 and the year.
        xdate2 = Format(cdtt2, "dd-MM-yyyy")
        xdate = Format(rsdata.Fields("yearfrom").Value, "dd-MM-yyyy")
        ' The opening balance is kept as debit minus credit, so dropening 500 with cropening 200
        ' starts at 300. A positive balance therefore means the debit side is larger, both here
        ' and in the final result.
        xxp = rsc.Fields("dropening").Value - rsc.Fields("cropening").Value
        ' When the end date is before the year start, no movement falls in range, so the opening
        ' difference alone is returned; 300 comes back as "300.00".
        If rsdata.Fields("yearfrom").Value > cdtt2 Then
            xbalance = xxp
            ReturnFreightBalance = Format(xbalance, "#########0.00")
            If ADODB.ObjectStateEnum.adStateOpen = casd.State Then casd.Close()
            Exit Function


        End If
        ' Movements are summed from yearfrom, or from the caller's start date when it is earlier.
        If cdtt < rsdata.Fields("yearfrom").Value Then xdate = Format(cdtt, "dd-MM-yyyy")

        ' Only account code 10 supplies a column name, frieght, for the sale, purchase,
        ' transferout, transferin and wholesale sums. Those five queries are not filtered by
        ' party; they total the column over every row in the date range.
        If acc = 10 Then
            db = "frieght"
        End If

        rsdata8 = Nothing
        rsdata8 = New ADODB.Recordset
        ' Each date is held as dd-MM-yyyy text and rebuilt into the #mm-dd-yyyy# literal used in
        ' the SQL. BETWEEN includes both end dates.
        rsdata8.Open("select sum(sale." & db & ") as billtot from sale where invdate between #" & Mid(xdate, 4, 2) & "-" & Mid(xdate, 1, 2) & "-" & Mid(xdate, 7, 4) & "# and #" & Mid(xdate2, 4, 2) & "-" & Mid(xdate2, 1, 2) & "-" & Mid(xdate2, 7, 4) & "# ", casd, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        rsdata7 = Nothing
        rsdata7 = New ADODB.Recordset
        ' The purchase total uses sdate as its date column and lands in paydiscount, on the debit
        ' side.
        rsdata7.Open("select sum(purchase." & db & ") as billtot from purchase where sdate between #" & Mid(xdate, 4, 2) & "-" & Mid(xdate, 1, 2) & "-" & Mid(xdate, 7, 4) & "# and #" & Mid(xdate2, 4, 2) & "-" & Mid(xdate2, 1, 2) & "-" & Mid(xdate2, 7, 4) & "# ", casd, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        rsdata6 = Nothing
        rsdata6 = New ADODB.Recordset
        ' Transfer totals count only rows whose postinginaccount flag is true. The transferout
        ' total goes to chequearr on the credit side, and the transferin total goes to vdramount
        ' on the debit side.
        rsdata6.Open("select sum(transferout." & db & ") as billtot from transferout where invdate between #" & Mid(xdate, 4, 2) & "-" & Mid(xdate, 1, 2) & "-" & Mid(xdate, 7, 4) & "# and #" & Mid(xdate2, 4, 2) & "-" & Mid(xdate2, 1, 2) & "-" & Mid(xdate2, 7, 4) & "# and postinginaccount = true", casd, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        rsdata5 = Nothing
        rsdata5 = New ADODB.Recordset
        rsdata5.Open("select sum(transferin." & db & ") as billtot from transferin where sdate between #" & Mid(xdate, 4, 2) & "-" & Mid(xdate, 1, 2) & "-" & Mid(xdate, 7, 4) & "# and #" & Mid(xdate2, 4, 2) & "-" & Mid(xdate2, 1, 2) & "-" & Mid(xdate2, 7, 4) & "# and postinginaccount = true", casd, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        rsdata4 = Nothing
        rsdata4 = New ADODB.Recordset
        ' The wholesale total has no posting filter and goes to pharr on the credit side.
        rsdata4.Open("select sum(wholesale." & db & ") as billtot from wholesale where invdate between #" & Mid(xdate, 4, 2) & "-" & Mid(xdate, 1, 2) & "-" & Mid(xdate, 7, 4) & "# and #" & Mid(xdate2, 4, 2) & "-" & Mid(xdate2, 1, 2) & "-" & Mid(xdate2, 7, 4) & "#", casd, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        rsdata3 = Nothing
        rsdata3 = New ADODB.Recordset
        ' The credit freight and debit otheradj sums both filter on a creditdate column and the
        ' posting flag. They do not use the db column name.
        rsdata3.Open("select sum(credit.freight) as billtot from credit where creditdate between #" & Mid(xdate, 4, 2) & "-" & Mid(xdate, 1, 2) & "-" & Mid(xdate, 7, 4) & "# and #" & Mid(xdate2, 4, 2) & "-" & Mid(xdate2, 1, 2) & "-" & Mid(xdate2, 7, 4) & "# and postinginaccount = true", casd, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        rsdata2 = Nothing
        rsdata2 = New ADODB.Recordset
        rsdata2.Open("select sum(debit.otheradj) as billtot from debit where creditdate between #" & Mid(xdate, 4, 2) & "-" & Mid(xdate, 1, 2) & "-" & Mid(xdate, 7, 4) & "# and #" & Mid(xdate2, 4, 2) & "-" & Mid(xdate2, 1, 2) & "-" & Mid(xdate2, 7, 4) & "# and postinginaccount = true", casd, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' A SUM over no matching rows yields Null, which is turned into 0. Otherwise the total is
        ' formatted to two decimals and converted back to Double, so 1234.567 is stored as
        ' 1234.57.
        If IsDBNull(rsdata8.Fields("billtot").Value) = True Then
            paycash = 0
        Else
            paycash = Format(rsdata8.Fields("billtot").Value, "#########0.00")
        End If

        If IsDBNull(rsdata7.Fields("billtot").Value) = True Then
            paydiscount = 0
        Else
            paydiscount = Format(rsdata7.Fields("billtot").Value, "########0.00")
        End If
        If IsDBNull(rsdata5.Fields("billtot").Value) = True Then
            vdramount = 0
        Else
            vdramount = Format(rsdata5.Fields("billtot").Value, "##########0.00")
        End If
        ' The credit freight total (debit side) and the debit otheradj total (credit side) count
        ' only for account 10. For any other code they stay 0 even though their queries ran.
        If acc <> 10 OrElse IsDBNull(rsdata3.Fields("billtot").Value) = True Then
            vcramount = 0
        Else
            vcramount = Format(rsdata3.Fields("billtot").Value, "##########0.00")
        End If
        If acc <> 10 OrElse IsDBNull(rsdata2.Fields("billtot").Value) = True Then
            pdramount = 0
        Else
            pdramount = Format(rsdata2.Fields("billtot").Value, "##########0.00")
        End If
        If IsDBNull(rsdata4.Fields("billtot").Value) = True Then
            pharr = 0
        Else
            pharr = Format(rsdata4.Fields("billtot").Value, "#########0.00")
        End If
        If IsDBNull(rsdata6.Fields("billtot").Value) = True Then
            chequearr = 0
        Else
            chequearr = Format(rsdata6.Fields("billtot").Value, "#########0.00")
        End If
        rcptcash = 0
        rcptdiscount = 0
        rscm = Nothing
        rscm = New ADODB.Recordset
        ' The money, voucher, journal and mjournal totals sum this party's detail rows whose mno
        ' belongs to a header row dated within the range. Each cramount sum goes to the credit
        ' side and each dramount sum to the debit side. LTrim strips the leading space that Str
        ' puts before a non-negative number, so 10 is written as 10 rather than " 10".
        rscm.Open("select sum(moneydetail.cramount) as mfromtot from moneydetail where mno in (select money.mno from money where mdate between #" & Mid(xdate, 4, 2) & "-" & Mid(xdate, 1, 2) & "-" & Mid(xdate, 7, 4) & "# and #" & Mid(xdate2, 4, 2) & "-" & Mid(xdate2, 1, 2) & "-" & Mid(xdate2, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), casd, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        rsdm = Nothing
        rsdm = New ADODB.Recordset
        rsdm.Open("select sum(moneydetail.dramount) as mtotot from moneydetail where mno in (select money.mno from money where mdate between #" & Mid(xdate, 4, 2) & "-" & Mid(xdate, 1, 2) & "-" & Mid(xdate, 7, 4) & "# and #" & Mid(xdate2, 4, 2) & "-" & Mid(xdate2, 1, 2) & "-" & Mid(xdate2, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), casd, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        rsot = Nothing
        rsot = New ADODB.Recordset
        rsot.Open("select sum(voucherdetail.cramount) as vfromtot from voucherdetail where mno in (select voucher.mno from voucher where mdate between #" & Mid(xdate, 4, 2) & "-" & Mid(xdate, 1, 2) & "-" & Mid(xdate, 7, 4) & "# and #" & Mid(xdate2, 4, 2) & "-" & Mid(xdate2, 1, 2) & "-" & Mid(xdate2, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), casd, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        rspa = Nothing
        rspa = New ADODB.Recordset
        rspa.Open("select sum(voucherdetail.dramount) as vtotot from voucherdetail where mno in (select voucher.mno from voucher where mdate between #" & Mid(xdate, 4, 2) & "-" & Mid(xdate, 1, 2) & "-" & Mid(xdate, 7, 4) & "# and #" & Mid(xdate2, 4, 2) & "-" & Mid(xdate2, 1, 2) & "-" & Mid(xdate2, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), casd, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        rsjcr = Nothing
        rsjcr = New ADODB.Recordset
        rsjcr.Open("select sum(journaldetail.cramount) as vfromtot from journaldetail where mno in (select journal.mno from journal where mdate between #" & Mid(xdate, 4, 2) & "-" & Mid(xdate, 1, 2) & "-" & Mid(xdate, 7, 4) & "# and #" & Mid(xdate2, 4, 2) & "-" & Mid(xdate2, 1, 2) & "-" & Mid(xdate2, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), casd, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        rsjdr = Nothing
        rsjdr = New ADODB.Recordset
        rsjdr.Open("select sum(journaldetail.dramount) as vtotot from journaldetail where mno in (select journal.mno from journal where mdate between #" & Mid(xdate, 4, 2) & "-" & Mid(xdate, 1, 2) & "-" & Mid(xdate, 7, 4) & "# and #" & Mid(xdate2, 4, 2) & "-" & Mid(xdate2, 1, 2) & "-" & Mid(xdate2, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), casd, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        rsfcr = Nothing
        rsfcr = New ADODB.Recordset
        ' Footer detail rows carry their own mdate, so the subquery selects mno from footerdetail
        ' itself rather than from a header table.
        rsfcr.Open("select sum(footerdetail.cramount) as vfromtot from footerdetail where mno in (select footerdetail.mno from footerdetail where mdate between #" & Mid(xdate, 4, 2) & "-" & Mid(xdate, 1, 2) & "-" & Mid(xdate, 7, 4) & "# and #" & Mid(xdate2, 4, 2) & "-" & Mid(xdate2, 1, 2) & "-" & Mid(xdate2, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), casd, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        rsfdr = Nothing
        rsfdr = New ADODB.Recordset
        rsfdr.Open("select sum(footerdetail.dramount) as vtotot from footerdetail where mno in (select footerdetail.mno from footerdetail where mdate between #" & Mid(xdate, 4, 2) & "-" & Mid(xdate, 1, 2) & "-" & Mid(xdate, 7, 4) & "# and #" & Mid(xdate2, 4, 2) & "-" & Mid(xdate2, 1, 2) & "-" & Mid(xdate2, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), casd, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        rsmjcr = Nothing
        rsmjcr = New ADODB.Recordset
        rsmjcr.Open("select sum(mjournaldetail.cramount) as vfromtot from mjournaldetail where mno in (select mjournal.mno from mjournal where mdate between #" & Mid(xdate, 4, 2) & "-" & Mid(xdate, 1, 2) & "-" & Mid(xdate, 7, 4) & "# and #" & Mid(xdate2, 4, 2) & "-" & Mid(xdate2, 1, 2) & "-" & Mid(xdate2, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), casd, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        rsmjdr = Nothing
        rsmjdr = New ADODB.Recordset
        rsmjdr.Open("select sum(mjournaldetail.dramount) as vtotot from mjournaldetail where mno in (select mjournal.mno from mjournal where mdate between #" & Mid(xdate, 4, 2) & "-" & Mid(xdate, 1, 2) & "-" & Mid(xdate, 7, 4) & "# and #" & Mid(xdate2, 4, 2) & "-" & Mid(xdate2, 1, 2) & "-" & Mid(xdate2, 7, 4) & "#) and pcode = " & LTrim(Str(acc)), casd, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' Each detail total follows the same rule as the trading totals: Null becomes 0, and any
        ' other value is rounded to two decimals through Format.
        If IsDBNull(rscm.Fields("mfromtot").Value) = True Then
            mcramount = 0
        Else
            mcramount = Format(rscm.Fields("mfromtot").Value, "##########0.00")
        End If

        If IsDBNull(rsot.Fields("vfromtot").Value) = True Then
            vchcramount = 0
        Else
            vchcramount = Format(rsot.Fields("vfromtot").Value, "#########0.00")
        End If
        If IsDBNull(rsdm.Fields("mtotot").Value) = True Then
            mdramount = 0
        Else
            mdramount = Format(rsdm.Fields("mtotot").Value, "#########0.00")
        End If
        If IsDBNull(rspa.Fields("vtotot").Value) = True Then
            vchdramount = 0
        Else
            vchdramount = Format(rspa.Fields("vtotot").Value, "##########0.00")
        End If

        If IsDBNull(rsjcr.Fields("vfromtot").Value) = True Then
            jcramount = 0
        Else
            jcramount = Format(rsjcr.Fields("vfromtot").Value, "##########0.00")
        End If
        If IsDBNull(rsjdr.Fields("vtotot").Value) = True Then
            jdramount = 0
        Else
            jdramount = Format(rsjdr.Fields("vtotot").Value, "##########0.00")
        End If

        If IsDBNull(rsfcr.Fields("vfromtot").Value) = True Then
            fcramount = 0
        Else
            fcramount = Format(rsfcr.Fields("vfromtot").Value, "##########0.00")
        End If

        If IsDBNull(rsfdr.Fields("vtotot").Value) = True Then
            fdramount = 0
        Else
            fdramount = Format(rsfdr.Fields("vtotot").Value, "#########0.00")
        End If
        If IsDBNull(rsmjcr.Fields("vfromtot").Value) = True Then
            mjcramount = 0
        Else
            mjcramount = Format(rsmjcr.Fields("vfromtot").Value, "#########0.00")
        End If

        If IsDBNull(rsmjdr.Fields("vtotot").Value) = True Then
            mjdramount = 0
        Else
            mjdramount = Format(rsmjdr.Fields("vtotot").Value, "#########0.00")
        End If

        ' A recordset is closed only when it is open (State 1 is adStateOpen), and its variable is
        ' then set to Nothing.
        If Not IsNothing(rsdata8) Then
            If rsdata8.State = 1 Then rsdata8.Close()
            rsdata8 = Nothing
        End If
        If Not IsNothing(rscm) Then
            If rscm.State = 1 Then rscm.Close()
            rscm = Nothing
        End If
        If Not IsNothing(rsdm) Then
            If rsdm.State = 1 Then rsdm.Close()
            rsdm = Nothing
        End If
        If Not IsNothing(rsot) Then
            If rsot.State = 1 Then rsot.Close()
            rsot = Nothing
        End If
        If Not IsNothing(rspa) Then
            If rspa.State = 1 Then rspa.Close()
            rspa = Nothing
        End If
        If Not IsNothing(rsjcr) Then
            If rsjcr.State = 1 Then rsjcr.Close()
            rsjcr = Nothing
        End If
        If Not IsNothing(rsjdr) Then
            If rsjdr.State = 1 Then rsjdr.Close()
            rsjdr = Nothing
        End If
        If Not IsNothing(rsfdr) Then
            If rsfdr.State = 1 Then rsfdr.Close()
            rsfdr = Nothing
        End If
        If Not IsNothing(rsmjdr) Then
            If rsmjdr.State = 1 Then rsmjdr.Close()
            rsmjdr = Nothing
        End If
        If Not IsNothing(rsC2) Then
            If rsC2.State = 1 Then rsC2.Close()
            rsC2 = Nothing
        End If
        If Not IsNothing(rspur) Then
            If rspur.State = 1 Then rspur.Close()
            rspur = Nothing
        End If
        If Not IsNothing(rstra) Then
            If rstra.State = 1 Then rstra.Close()
            rstra = Nothing
        End If
        If Not IsNothing(rsdata) Then
            If rsdata.State = 1 Then rsdata.Close()
            rsdata = Nothing
        End If
        If Not IsNothing(rsc) Then
            If rsc.State = 1 Then rsc.Close()
            rsc = Nothing
        End If
        If Not IsNothing(rstrb) Then
            If rstrb.State = 1 Then rstrb.Close()
            rstrb = Nothing
        End If
        If Not IsNothing(rsfcr) Then
            If rsfcr.State = 1 Then rsfcr.Close()
            rsfcr = Nothing
        End If
        If Not IsNothing(rsmjcr) Then
            If rsmjcr.State = 1 Then rsmjcr.Close()
            rsmjcr = Nothing
        End If
        If Not IsNothing(rsdata6) Then
            If rsdata6.State = 1 Then rsdata6.Close()
            rsdata6 = Nothing
        End If
        If Not IsNothing(rsdata4) Then
            If rsdata4.State = 1 Then rsdata4.Close()
            rsdata4 = Nothing
        End If
        ' The balance is the debit side minus the credit side. The debit side is the opening
        ' difference, purchases, transfers in, credit freight and the detail dramount totals. The
        ' credit side is sales, wholesale, transfers out, debit otheradj and the detail cramount
        ' totals. For example, an opening of 300, purchases of 1000 and sales of 800 with no other
        ' movement give 500.
        xbalance = (Val(mdramount) + Val(vchdramount) + Val(jdramount) + Val(fdramount) + Val(mjdramount) + Val(xxp) + Val(xadjust) + Val(paydiscount) + Val(vdramount) + Val(vcramount)) - (Val(mcramount) + Val(vchcramount) + Val(jcramount) + Val(fcramount) + Val(mjcramount) + Val(paycash) + Val(pharr) + Val(chequearr) + Val(pdramount))
        ' The connection is closed here on the normal path, and before each early exit above.
        If ADODB.ObjectStateEnum.adStateOpen = casd.State Then casd.Close()
        ' The result is text with two decimals and no digit grouping, so a credit balance of 250.5
        ' comes back as "-250.50".
        ReturnFreightBalance = Format(xbalance, "########0.00")
        Exit Function
    End Function
End Class
