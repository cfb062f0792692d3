' Works out a discount balance for one party account over a date range by summing discount columns
' on bill tables and debit or credit amounts on voucher detail tables, all read from a single
' ADODB connection. The caller picks the side with DC: 1 adds positive sale-side discounts,
' negative purchase-side discounts and debit totals, while 2 uses the opposite signs and credit
' totals. The amounts all land in one formula; the side that was not queried contributes zero
' because those Double locals are never assigned. The party must exist and the company year start
' must not fall after the start date, or the function returns before any totals are read.
Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports System
Imports ADODB
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices.Marshal

Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' The function has no As clause, so it returns Object: a two-decimal string on the main path,
    ''' the Double 0 when the year start is after cdtt, and Nothing when no party row matches, since
    ''' ReturnDiscount is never assigned on that branch.
    ''' </summary>
    Function ReturnDiscount(constring As String, acc As Integer, cdtt As Date, cdtt2 As Date, DC As Integer)
        ' Errors are not raised to the caller; after any failing open, field read or close,
        ' execution goes on with the next statement.
        On Error Resume Next
        Dim clsErrLog As New clsPmsErrorLog
        ' Every query below runs on this one connection, and it is closed only after every amount
        ' has been read.
        Dim ACon As New ADODB.Connection
        ACon.Open(constring)

        Dim abletopay As Double
        Dim openingnew As Double
        Dim openingadd As Double
        Dim openingold As Double
        Dim d11 As Double
        Dim total As Double
        Dim d6 As Double
        Dim totalsale As Double
        Dim abletopay1 As Double
        Dim returnsale As Double
        Dim tjtot As Double
        Dim tjtot1 As Double
        Dim purchasereturn As Double
        Dim d4 As Double
        Dim d3 As Double
        Dim d7 As Double
        Dim mreceipt As Double
        Dim vreceipt As Double
        Dim jourreceipt As Double
        Dim mpayment As Double
        Dim discount1 As Double
        Dim vpayment As Double
        Dim discount As Double
        Dim datefrom As Date
        Dim dapto As Date
        Dim discountname As String
        Dim d12 As Double
        Dim d10 As Double
        Dim d9 As Double
        Dim d8 As Double
        Dim cashcreditdiscountp As Double

        ' There is one recordset per query. Each is set to Nothing and recreated just before its
        ' Open, so it starts closed and holds only that query's single sum row.
        Dim rspartybank As New ADODB.Recordset
        Dim rsb5totot As New ADODB.Recordset
        Dim rsbillppd As New ADODB.Recordset
        Dim rsbilltransferinppd As New ADODB.Recordset
        Dim rsbillcreditppd As New ADODB.Recordset
        Dim rsb16totot As New ADODB.Recordset
        Dim rsjourtotot As New ADODB.Recordset
        Dim rsfootertotot As New ADODB.Recordset
        Dim rsmjourtotot As New ADODB.Recordset
        Dim rsbilltdstot As New ADODB.Recordset
        Dim rstds As New ADODB.Recordset
        Dim rstdstot As New ADODB.Recordset
        Dim rsdiscount As New ADODB.Recordset
        Dim rsdiscounttot As New ADODB.Recordset
        Dim rsbillcd As New ADODB.Recordset
        Dim rsb5frtot As New ADODB.Recordset
        Dim rsb16frtot As New ADODB.Recordset
        Dim rsjourfrtot As New ADODB.Recordset
        Dim rsfooterfrtot As New ADODB.Recordset
        Dim rsmjourfrtot As New ADODB.Recordset
        Dim rsbilltransferoutcd As New ADODB.Recordset
        Dim rsbillwholesalecd As New ADODB.Recordset

        ' These start at zero so that the formula at the end adds nothing for amounts a branch
        ' does not touch.
        d12 = 0
        d10 = 0
        d9 = 0
        d8 = 0
        cashcreditdiscountp = 0
        discount1 = 0
        discount = 0
        rsbilltdstot = Nothing
        rsbilltdstot = New ADODB.Recordset
        ' Cursor type 3 is a static cursor, which gives a usable RecordCount; -1 leaves the lock
        ' type unspecified. Only the first company row's yearfrom is read.
        rsbilltdstot.Open("select * from company", ACon, 3, -1)

        rspartybank = Nothing
        rspartybank = New ADODB.Recordset
        ' The account number is joined straight into the SQL text, so pcode is compared as a
        ' number.
        rspartybank.Open("select * from party where party.pcode=" & acc, ACon, 3, -1)
        ' A missing party closes the two open recordsets and the connection and skips every total.
        If rspartybank.RecordCount = 0 Then
            If rspartybank.State = ADODB.ObjectStateEnum.adStateOpen Then rspartybank.Close()
            If rsbilltdstot.State = ADODB.ObjectStateEnum.adStateOpen Then rsbilltdstot.Close()
            If ACon.State = ADODB.ObjectStateEnum.adStateOpen Then ACon.Close()
        Else
            ' The range end comes from cdtt2 as given; the start is first set to the company year
            ' start only to make the check below.
            dapto = cdtt2
            datefrom = CDate(rsbilltdstot.Fields("yearfrom").Value)
            ' If the financial year starts after the requested start date, the result is 0 with no
            ' totals read. For example, yearfrom 1 April and cdtt 15 March of the same year
            ' returns 0.
            If (datefrom > cdtt) Then
                cashcreditdiscountp = discount
                ReturnDiscount = cashcreditdiscountp
                If rspartybank.State = ADODB.ObjectStateEnum.adStateOpen Then rspartybank.Close()
                If rsbilltdstot.State = ADODB.ObjectStateEnum.adStateOpen Then rsbilltdstot.Close()
                If ACon.State = ADODB.ObjectStateEnum.adStateOpen Then ACon.Close()
                Exit Function
            End If
            ' From here the range is cdtt to cdtt2, and "between" includes both end dates.
            datefrom = cdtt
            ' discountname is set only for account 9. It supplies both the summed column and the
            ' sign filter in the sale, transferout and wholesale queries.
            If acc = 9 Then discountname = "cashdiscount"


            ' DC = 1 takes sale, transferout and wholesale discounts above zero and purchase,
            ' transferin and credit discounts below zero, plus debit totals for the party. Any DC
            ' other than 1 or 2 opens none of the bill or detail queries.
            If (DC = 1) Then

                rsbillcd = Nothing
                rsbillcd = New ADODB.Recordset
                ' Each date is written month first for the #...# literal, whatever the culture.
                ' For example, 5 April 2023 becomes #04/05/2023#.
                rsbillcd.Open("select sum(sale." & discountname & ") as billtot from sale where invdate between #" & Format(datefrom, "MM\/dd\/yyyy") & "# and #" & Format(dapto, "MM\/dd\/yyyy") & "# and " & discountname & " > 0 ", ACon, 3, -1)

                ' Purchase-side amounts are kept only below zero here. Subtracting them in the
                ' final formula therefore raises the result.
                rsbillppd = Nothing
                rsbillppd = New ADODB.Recordset
                rsbillppd.Open("select sum(purchase.cashdiscountamount) as billtot from purchase where sdate between #" & Format(datefrom, "MM\/dd\/yyyy") & "# and #" & Format(dapto, "MM\/dd\/yyyy") & "# and cashdiscountamount < 0 ", ACon, 3, -1)

                ' Only transferout rows flagged postinginaccount count; sale and wholesale have no
                ' such flag filter.
                rsbilltransferoutcd = Nothing
                rsbilltransferoutcd = New ADODB.Recordset
                rsbilltransferoutcd.Open("select sum(transferout." & discountname & ") as billtot from transferout where invdate between #" & Format(datefrom, "MM\/dd\/yyyy") & "# and #" & Format(dapto, "MM\/dd\/yyyy") & "# and " & discountname & " > 0 and postinginaccount = true", ACon, 3, -1)

                rsbilltransferinppd = Nothing
                rsbilltransferinppd = New ADODB.Recordset
                rsbilltransferinppd.Open("select sum(transferin.cashdiscountamount) as billtot from transferin where sdate between #" & Format(datefrom, "MM\/dd\/yyyy") & "# and #" & Format(dapto, "MM\/dd\/yyyy") & "# and cashdiscountamount < 0 and postinginaccount = true", ACon, 3, -1)

                rsbillwholesalecd = Nothing
                rsbillwholesalecd = New ADODB.Recordset
                rsbillwholesalecd.Open("select sum(wholesale." & discountname & ") as billtot from wholesale where invdate between #" & Format(datefrom, "MM\/dd\/yyyy") & "# and #" & Format(dapto, "MM\/dd\/yyyy") & "# and " & discountname & " > 0 ", ACon, 3, -1)

                ' The credit table names its column cashdiscountamt, not cashdiscountamount as in
                ' purchase and transferin.
                rsbillcreditppd = Nothing
                rsbillcreditppd = New ADODB.Recordset
                rsbillcreditppd.Open("select sum(credit.cashdiscountamt) as billtot from credit where creditdate between #" & Format(datefrom, "MM\/dd\/yyyy") & "# and #" & Format(dapto, "MM\/dd\/yyyy") & "# and cashdiscountamt < 0 and postinginaccount = true", ACon, 3, -1)

                rsb5totot = Nothing
                rsb5totot = New ADODB.Recordset
                ' Str puts a leading space before a positive number, so LTrim turns Str(9) = " 9"
                ' into "9". The detail rows are matched by mno to header rows whose mdate lies in
                ' the range.
                rsb5totot.Open("select sum(moneydetail.dramount) as mtotot from moneydetail where mno in (select money.mno from money where mdate between #" & Format(datefrom, "MM\/dd\/yyyy") & "# and #" & Format(dapto, "MM\/dd\/yyyy") & "#) and pcode = " & LTrim(Str(acc)), ACon, 3, -1)

                rsb16totot = Nothing
                rsb16totot = New ADODB.Recordset
                rsb16totot.Open("select sum(voucherdetail.dramount) as vtotot from voucherdetail where mno in (select voucher.mno from voucher where mdate between #" & Format(datefrom, "MM\/dd\/yyyy") & "# and #" & Format(dapto, "MM\/dd\/yyyy") & "#) and pcode = " & LTrim(Str(acc)), ACon, 3, -1)

                rsjourtotot = Nothing
                rsjourtotot = New ADODB.Recordset
                rsjourtotot.Open("select sum(journaldetail.dramount) as vtotot from journaldetail where mno in (select journal.mno from journal where mdate between #" & Format(datefrom, "MM\/dd\/yyyy") & "# and #" & Format(dapto, "MM\/dd\/yyyy") & "#) and pcode = " & LTrim(Str(acc)), ACon, 3, -1)

                rsfootertotot = Nothing
                rsfootertotot = New ADODB.Recordset
                ' Unlike the other four ledgers, this date filter is taken from footerdetail's own
                ' mdate rather than from a separate header table.
                rsfootertotot.Open("select sum(footerdetail.dramount) as vtotot from footerdetail where mno in (select footerdetail.mno from footerdetail where mdate between #" & Format(datefrom, "MM\/dd\/yyyy") & "# and #" & Format(dapto, "MM\/dd\/yyyy") & "#) and pcode = " & LTrim(Str(acc)), ACon, 3, -1)

                rsmjourtotot = Nothing
                rsmjourtotot = New ADODB.Recordset
                rsmjourtotot.Open("select sum(mjournaldetail.dramount) as vtotot from mjournaldetail where mno in (select mjournal.mno from mjournal where mdate between #" & Format(datefrom, "MM\/dd\/yyyy") & "# and #" & Format(dapto, "MM\/dd\/yyyy") & "#) and pcode = " & LTrim(Str(acc)), ACon, 3, -1)

                ' A SUM over no rows gives DBNull, which is treated as 0.
                If IsDBNull(rsb5totot.Fields("mtotot").Value) = True Then
                    mreceipt = 0
                Else
                    ' Format rounds to two decimals and returns text, which is converted back to
                    ' Double on assignment. For example, 1234.567 becomes "1234.57" and then
                    ' 1234.57.
                    mreceipt = Format((rsb5totot.Fields("mtotot").Value), "#########0.00")
                End If

                If IsDBNull(rsb16totot.Fields("vtotot").Value) = True Then
                    vreceipt = 0
                Else
                    vreceipt = Format((rsb16totot.Fields("vtotot").Value), "#########0.00")
                End If

                If IsDBNull(rsjourtotot.Fields("vtotot").Value) = True Then
                    jourreceipt = 0
                Else
                    jourreceipt = Format((rsjourtotot.Fields("vtotot").Value), "#########0.00")
                End If
                If IsDBNull(rsfootertotot.Fields("vtotot").Value) = True Then
                    mpayment = 0
                Else
                    mpayment = Format((rsfootertotot.Fields("vtotot").Value), "#########0.00")
                End If

                If IsDBNull(rsmjourtotot.Fields("vtotot").Value) = True Then
                    vpayment = 0
                Else
                    vpayment = Format((rsmjourtotot.Fields("vtotot").Value), "#########0.00")
                End If
            Else

                ' DC = 2 mirrors the first branch: the discount sign filters are reversed and
                ' cramount totals go into d11, d7, d6, d4 and d3 instead of the debit fields.
                If (DC = 2) Then

                    ' Same sale query as in the first branch, but only negative discounts are
                    ' summed.
                    rsbillcd = Nothing
                    rsbillcd = New ADODB.Recordset
                    rsbillcd.Open("select sum(sale." & discountname & ") as billtot from sale where invdate between #" & Format(datefrom, "MM\/dd\/yyyy") & "# and #" & Format(dapto, "MM\/dd\/yyyy") & "# and " & discountname & " < 0 ", ACon, 3, -1)

                    rsbillppd = Nothing
                    rsbillppd = New ADODB.Recordset
                    rsbillppd.Open("select sum(purchase.cashdiscountamount) as billtot from purchase where sdate between #" & Format(datefrom, "MM\/dd\/yyyy") & "# and #" & Format(dapto, "MM\/dd\/yyyy") & "# and cashdiscountamount > 0 ", ACon, 3, -1)

                    rsbilltransferoutcd = Nothing
                    rsbilltransferoutcd = New ADODB.Recordset
                    rsbilltransferoutcd.Open("select sum(transferout." & discountname & ") as billtot from transferout where invdate between #" & Format(datefrom, "MM\/dd\/yyyy") & "# and #" & Format(dapto, "MM\/dd\/yyyy") & "# and " & discountname & " < 0 and postinginaccount = true", ACon, 3, -1)

                    rsbilltransferinppd = Nothing
                    rsbilltransferinppd = New ADODB.Recordset
                    rsbilltransferinppd.Open("select sum(transferin.cashdiscountamount) as billtot from transferin where sdate between #" & Format(datefrom, "MM\/dd\/yyyy") & "# and #" & Format(dapto, "MM\/dd\/yyyy") & "# and cashdiscountamount > 0 and postinginaccount = true", ACon, 3, -1)

                    rsbillwholesalecd = Nothing
                    rsbillwholesalecd = New ADODB.Recordset
                    rsbillwholesalecd.Open("select sum(wholesale." & discountname & ") as billtot from wholesale where invdate between #" & Format(datefrom, "MM\/dd\/yyyy") & "# and #" & Format(dapto, "MM\/dd\/yyyy") & "# and " & discountname & " < 0 ", ACon, 3, -1)

                    rsbillcreditppd = Nothing
                    rsbillcreditppd = New ADODB.Recordset
                    rsbillcreditppd.Open("select sum(credit.cashdiscountamt) as billtot from credit where creditdate between #" & Format(datefrom, "MM\/dd\/yyyy") & "# and #" & Format(dapto, "MM\/dd\/yyyy") & "# and cashdiscountamt > 0 and postinginaccount = true", ACon, 3, -1)

                    ' Credit sums for the party from the money ledger, matched through money
                    ' header dates exactly as the debit query is.
                    rsb5frtot = Nothing
                    rsb5frtot = New ADODB.Recordset
                    rsb5frtot.Open("select sum(moneydetail.cramount) as mfromtot from moneydetail where mno in (select money.mno from money where mdate between #" & Format(datefrom, "MM\/dd\/yyyy") & "# and #" & Format(dapto, "MM\/dd\/yyyy") & "#) and pcode = " & LTrim(Str(acc)), ACon, 3, -1)

                    rsb16frtot = Nothing
                    rsb16frtot = New ADODB.Recordset
                    rsb16frtot.Open("select sum(voucherdetail.cramount) as vfromtot from voucherdetail where mno in (select voucher.mno from voucher where mdate between #" & Format(datefrom, "MM\/dd\/yyyy") & "# and #" & Format(dapto, "MM\/dd\/yyyy") & "#) and pcode = " & LTrim(Str(acc)), ACon, 3, -1)

                    rsjourfrtot = Nothing
                    rsjourfrtot = New ADODB.Recordset
                    rsjourfrtot.Open("select sum(journaldetail.cramount) as vfromtot from journaldetail where mno in (select journal.mno from journal where mdate between #" & Format(datefrom, "MM\/dd\/yyyy") & "# and #" & Format(dapto, "MM\/dd\/yyyy") & "#) and pcode = " & LTrim(Str(acc)), ACon, 3, -1)

                    rsfooterfrtot = Nothing
                    rsfooterfrtot = New ADODB.Recordset
                    ' As in the debit query, the footer date filter reads footerdetail's own
                    ' mdate.
                    rsfooterfrtot.Open("select sum(footerdetail.cramount) as vfromtot from footerdetail where mno in (select footerdetail.mno from footerdetail where mdate between #" & Format(datefrom, "MM\/dd\/yyyy") & "# and #" & Format(dapto, "MM\/dd\/yyyy") & "#) and pcode = " & LTrim(Str(acc)), ACon, 3, -1)

                    rsmjourfrtot = Nothing
                    rsmjourfrtot = New ADODB.Recordset
                    rsmjourfrtot.Open("select sum(mjournaldetail.cramount) as vfromtot from mjournaldetail where mno in (select mjournal.mno from mjournal where mdate between #" & Format(datefrom, "MM\/dd\/yyyy") & "# and #" & Format(dapto, "MM\/dd\/yyyy") & "#) and pcode = " & LTrim(Str(acc)), ACon, 3, -1)

                    ' Each null credit sum becomes 0, so an empty ledger adds nothing to the
                    ' subtracted group.
                    If IsDBNull(rsb5frtot.Fields("mfromtot").Value) = True Then
                        d11 = 0
                    Else
                        d11 = Format((rsb5frtot.Fields("mfromtot").Value), "#########0.00")
                    End If

                    If IsDBNull(rsb16frtot.Fields("vfromtot").Value) = True Then
                        d7 = 0
                    Else
                        d7 = Format((rsb16frtot.Fields("vfromtot").Value), "#########0.00")
                    End If

                    If IsDBNull(rsjourfrtot.Fields("vfromtot").Value) = True Then
                        d6 = 0
                    Else
                        d6 = Format((rsjourfrtot.Fields("vfromtot").Value), "#########0.00")
                    End If

                    If IsDBNull(rsfooterfrtot.Fields("vfromtot").Value) = True Then
                        d4 = 0
                    Else
                        d4 = Format((rsfooterfrtot.Fields("vfromtot").Value), "#########0.00")
                    End If

                    If IsDBNull(rsmjourfrtot.Fields("vfromtot").Value) = True Then
                        d3 = 0
                    Else
                        ' Leading # marks are optional digits, so this shorter pattern still
                        ' rounds to two decimals like the others.
                        d3 = Format((rsmjourfrtot.Fields("vfromtot").Value), "########0.00")
                    End If
                End If
            End If
            ' These three bill sums are read after either branch, from whichever recordsets that
            ' branch opened.
            If IsDBNull(rsbillcd.Fields("billtot").Value) = True Then
                discount1 = 0
            Else
                discount1 = Format((rsbillcd.Fields("billtot").Value), "##########0.00")
            End If

            If IsDBNull(rsbillwholesalecd.Fields("billtot").Value) = True Then
                totalsale = 0
            Else
                totalsale = Format((rsbillwholesalecd.Fields("billtot").Value), "#########0.00")
            End If

            If IsDBNull(rsbilltransferoutcd.Fields("billtot").Value) = True Then
                returnsale = 0
            Else
                returnsale = Format((rsbilltransferoutcd.Fields("billtot").Value), "#########0.00")
            End If

            ' Credit, purchase and transferin amounts are zeroed for every account other than 9,
            ' even when a sum came back.
            If acc <> 9 OrElse IsDBNull(rsbillcreditppd.Fields("billtot").Value) = True Then
                purchasereturn = 0
            Else
                purchasereturn = Format((rsbillcreditppd.Fields("billtot").Value), "#########0.00")
            End If

            ' tjtot carries the purchase discount sum for the selected sign.
            If acc <> 9 OrElse IsDBNull(rsbillppd.Fields("billtot").Value) = True Then
                tjtot = 0
            Else
                tjtot = Format((rsbillppd.Fields("billtot").Value), "#########0.00")
            End If

            ' tjtot1 carries the transferin discount sum, restricted to rows posted in account.
            If acc <> 9 OrElse IsDBNull(rsbilltransferinppd.Fields("billtot").Value) = True Then
                tjtot1 = 0
            Else
                tjtot1 = Format((rsbilltransferinppd.Fields("billtot").Value), "#########0.00")
            End If

            ' In this release block, State 1 is adStateOpen, so a recordset is closed only if its
            ' query actually opened. Recordsets that were never opened in the chosen branch are
            ' just set to Nothing.
            If rsbillcd Is Nothing Then
            Else
                If rsbillcd.State = 1 Then rsbillcd.Close()
                rsbillcd = Nothing
            End If
            If rsb5frtot Is Nothing Then
            Else
                If rsb5frtot.State = 1 Then rsb5frtot.Close()
                rsb5frtot = Nothing
            End If
            If rsb5totot Is Nothing Then
            Else
                If rsb5totot.State = 1 Then rsb5totot.Close()
                rsb5totot = Nothing
            End If
            If rsb16frtot Is Nothing Then
            Else
                If rsb16frtot.State = 1 Then rsb16frtot.Close()
                rsb16frtot = Nothing
            End If
            If rsb16totot Is Nothing Then
            Else
                If rsb16totot.State = 1 Then rsb16totot.Close()
                rsb16totot = Nothing
            End If
            If rsjourfrtot Is Nothing Then
            Else
                If rsjourfrtot.State = 1 Then rsjourfrtot.Close()
                rsjourfrtot = Nothing
            End If
            If rsjourtotot Is Nothing Then
            Else
                If rsjourtotot.State = 1 Then rsjourtotot.Close()
                rsjourtotot = Nothing
            End If
            If rsfootertotot Is Nothing Then
            Else
                If rsfootertotot.State = 1 Then rsfootertotot.Close()
                rsfootertotot = Nothing
            End If
            If rsmjourtotot Is Nothing Then
            Else
                If rsmjourtotot.State = 1 Then rsmjourtotot.Close()
                rsmjourtotot = Nothing
            End If
            ' rstds, rstdstot, rsdiscount and rsdiscounttot are not opened anywhere in this
            ' function, so only the Nothing assignment takes effect for them.
            If rstds Is Nothing Then
            Else
                If rstds.State = 1 Then rstds.Close()
                rstds = Nothing
            End If
            If rstdstot Is Nothing Then
            Else
                If rstdstot.State = 1 Then rstdstot.Close()
                rstdstot = Nothing
            End If
            If rsdiscount Is Nothing Then
            Else
                If rsdiscount.State = 1 Then rsdiscount.Close()
                rsdiscount = Nothing
            End If
            If rsbilltdstot Is Nothing Then
            Else
                If rsbilltdstot.State = 1 Then rsbilltdstot.Close()
                rsbilltdstot = Nothing
            End If
            If rspartybank Is Nothing Then
            Else
                If rspartybank.State = 1 Then rspartybank.Close()
                rspartybank = Nothing
            End If
            If rsdiscounttot Is Nothing Then
            Else
                If rsdiscounttot.State = 1 Then rsdiscounttot.Close()
                rsdiscounttot = Nothing
            End If
            If rsfooterfrtot Is Nothing Then
            Else
                If rsfooterfrtot.State = 1 Then rsfooterfrtot.Close()
                rsfooterfrtot = Nothing
            End If
            If rsmjourfrtot Is Nothing Then
            Else
                If rsmjourfrtot.State = 1 Then rsmjourfrtot.Close()
                rsmjourfrtot = Nothing
            End If
            If rsbilltransferoutcd Is Nothing Then
            Else
                If rsbilltransferoutcd.State = 1 Then rsbilltransferoutcd.Close()
                rsbilltransferoutcd = Nothing
            End If
            If rsbillwholesalecd Is Nothing Then
            Else
                If rsbillwholesalecd.State = 1 Then rsbillwholesalecd.Close()
                rsbillwholesalecd = Nothing
            End If

            ' abletopay1, total, abletopay and openingold appear in the formula below but are not
            ' set anywhere else, so they add 0.
            abletopay1 = 0
            total = 0
            abletopay = 0
            openingold = 0

            openingadd = 0

            openingnew = 0

            ' The result is the added group (debit totals, discount, sale, wholesale and
            ' transferout discounts) minus the subtracted group (credit totals and the purchase,
            ' credit and transferin discounts). Val reads each Double back as a number. For
            ' example, with DC = 1 and account 9, a money debit of 500, sale 150.25, wholesale 40,
            ' transferout 10, purchase -30 and credit -5 give 700.25 - (-35) = 735.25.
            cashcreditdiscountp = Val(mreceipt) + Val(vreceipt) + Val(jourreceipt) + Val(mpayment) + Val(vpayment) + Val(discount) + Val(abletopay1) + Val(discount1) + Val(totalsale) + Val(returnsale) - (Val(d11) + Val(d7) + Val(d6) + Val(d4) + Val(d3) + Val(abletopay) + Val(openingold) + Val(total) + Val(purchasereturn) + Val(tjtot) + Val(tjtot1))

            ' The connection closes only after all recordsets built on it have been read.
            If ACon.State = 1 Then ACon.Close()

            ' The returned text has two decimals and no group separators. For example, 735.25
            ' becomes "735.25" and -12 becomes "-12.00".
            ReturnDiscount = Format((cashcreditdiscountp), "########0.00")
        End If
    End Function

End Class
