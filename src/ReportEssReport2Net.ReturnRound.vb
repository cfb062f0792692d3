' Computes a net total for account code acc over a date range by running aggregate ADODB queries
' on one connection and combining their sums. The function opens its own connection from the given
' string and checks that a party row with that code exists. It clips the period against the
' company's yearfrom date, then runs one query set chosen by DC: detail-table amounts for that
' account plus signed sums of a column from the bill tables. Each nullable sum is converted to a
' two-decimal number, every recordset and the connection are closed, and debit-side totals minus
' credit-side totals are returned as formatted text. Failing statements never stop the function;
' execution continues at the next statement.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' constring is an ADO connection string, acc is matched against pcode, cdtt and cdtt2 are the
    ''' inclusive start and end dates, and DC picks the side (2 credit, 1 debit). With no As clause
    ''' the result is an Object: a string such as "130.00" on the normal path, the number 0 when the
    ''' company year starts after cdtt, and unassigned when no party row exists.
    ''' </summary>
    Function ReturnRound(ByVal constring As String, ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, ByVal DC As Integer)
        ' With Resume Next, a failed Open, query or field read moves on to the next statement, so
        ' a variable whose assignment fails keeps its earlier value, which for these Doubles is 0.
        On Error Resume Next

        Dim perr As New clsPmsErrorLog
        Dim pCn As New ADODB.Connection
        ' Every recordset below shares this one connection, which is closed on each exit path.
        pCn.Open(constring)

        ' These Doubles all start at 0. Only the branch chosen by DC fills its five detail totals,
        ' so the other side's five stay 0 in the final sum.
        Dim amt, stot, ftt, amttot, mtot As Double
        Dim wstot, btot, ctot, footdrtot, ftot As Double
        Dim etot, dtot, atot, totortot, chartot, prqtot, pstot, trantot As Double
        Dim total, ord, inter, prtot As Double
        Dim adt As String
        Dim shddate, mprs As Date

        Dim partyRs As New ADODB.Recordset
        Dim moneyDrRs As New ADODB.Recordset
        Dim voucherDrRs As New ADODB.Recordset
        Dim journalDrRs As New ADODB.Recordset
        Dim footerDrRs As New ADODB.Recordset
        Dim mjournalDrRs As New ADODB.Recordset
        Dim companyRs As New ADODB.Recordset
        Dim creditRs As New ADODB.Recordset
        Dim debitRs As New ADODB.Recordset
        Dim transferInRs As New ADODB.Recordset
        Dim purchaseRs As New ADODB.Recordset
        Dim saleRs As New ADODB.Recordset
        Dim moneyCrRs As New ADODB.Recordset
        Dim voucherCrRs As New ADODB.Recordset
        Dim journalCrRs As New ADODB.Recordset
        Dim footerCrRs As New ADODB.Recordset
        Dim mjournalCrRs As New ADODB.Recordset
        Dim transferOutRs As New ADODB.Recordset
        Dim wholesaleRs As New ADODB.Recordset

        ' inter is never changed after this, so it is both the early-return value and a zero term
        ' in the final sum.
        prtot = 0
        etot = 0
        inter = 0

        companyRs = Nothing
        companyRs = New Recordset
        ' Only the first company row is read, for its yearfrom field.
        companyRs.Open("select * from company", pCn, CursorTypeEnum.adOpenStatic)
        ' A static cursor makes RecordCount report the real row count, which the existence test
        ' below needs. acc is an Integer, so concatenating it adds only a plain number to the SQL.
        partyRs.Open("select * from party where party.pcode=" & acc, pCn, CursorTypeEnum.adOpenStatic)

        ' When no party has code acc, the function closes what it opened and exits without
        ' assigning a return value.
        If partyRs.RecordCount = 0 Then
            If partyRs.State = ADODB.ObjectStateEnum.adStateOpen Then partyRs.Close()
            If companyRs.State = ADODB.ObjectStateEnum.adStateOpen Then companyRs.Close()
            If pCn.State = ADODB.ObjectStateEnum.adStateOpen Then pCn.Close()
            Exit Function
        End If

        ' shddate is the inclusive end of the period, and mprs becomes its start.
        shddate = cdtt2
        mprs = companyRs.Fields("yearfrom").Value

        ' A period starting before yearfrom is not summed at all. For example, yearfrom 1 April
        ' and cdtt 15 March return the number 0, not the formatted text of the normal path.
        If mprs > cdtt Then
            prtot = inter
            ReturnRound = prtot
            If partyRs.State = ADODB.ObjectStateEnum.adStateOpen Then partyRs.Close()
            If companyRs.State = ADODB.ObjectStateEnum.adStateOpen Then companyRs.Close()
            If pCn.State = ADODB.ObjectStateEnum.adStateOpen Then pCn.Close()
            Exit Function
        Else
            ' Otherwise the period runs from cdtt to cdtt2. For example, yearfrom 1 April, cdtt 10
            ' May and cdtt2 31 May sum dates 10 May through 31 May.
            mprs = cdtt
        End If


        ' adt names the column that every bill-table query sums (credit excepted) and tests by
        ' sign. It is assigned only when acc is 8.
        If acc = 8 Then
            adt = "roundedoff"
        End If

        ' DC 2 collects the credit side. Detail rows count only when their mno belongs to a header
        ' row dated inside the period, through the IN subquery. DC 1 below repeats the same tables
        ' with dramount and the opposite sign tests on adt.
        If DC = 2 Then
            moneyCrRs = Nothing
            moneyCrRs = New Recordset
            ' Each date is written month first (MM/dd/yyyy) inside # delimiters for the date
            ' literal, whatever the culture. BETWEEN includes both end dates. Str puts a leading
            ' space before a non-negative number, which LTrim removes.
            moneyCrRs.Open("select sum(moneydetail.cramount) as mfromtot from moneydetail where mno in (select money.mno from money where mdate between #" & Format(mprs, "MM\/dd\/yyyy") & "# and #" & Format(shddate, "MM\/dd\/yyyy") & "#) and pcode = " & LTrim(Str(acc)), pCn, CursorTypeEnum.adOpenStatic)
            voucherCrRs = Nothing
            voucherCrRs = New Recordset
            voucherCrRs.Open("select sum(voucherdetail.cramount) as vfromtot from voucherdetail where mno in (select voucher.mno from voucher where mdate between #" & Format(mprs, "MM\/dd\/yyyy") & "# and #" & Format(shddate, "MM\/dd\/yyyy") & "#) and pcode = " & LTrim(Str(acc)), pCn, CursorTypeEnum.adOpenStatic)
            journalCrRs = Nothing
            journalCrRs = New Recordset
            journalCrRs.Open("select sum(journaldetail.cramount) as vfromtot from journaldetail where mno in (select journal.mno from journal where mdate between #" & Format(mprs, "MM\/dd\/yyyy") & "# and #" & Format(shddate, "MM\/dd\/yyyy") & "#) and pcode = " & LTrim(Str(acc)), pCn, CursorTypeEnum.adOpenStatic)
            footerCrRs = Nothing
            footerCrRs = New Recordset
            footerCrRs.Open("select sum(footerdetail.cramount) as vfromtot from footerdetail where mno in (select footerdetail.mno from footerdetail where mdate between #" & Format(mprs, "MM\/dd\/yyyy") & "# and #" & Format(shddate, "MM\/dd\/yyyy") & "#) and pcode = " & LTrim(Str(acc)), pCn, CursorTypeEnum.adOpenStatic)
            mjournalCrRs = Nothing
            mjournalCrRs = New Recordset
            mjournalCrRs.Open("select sum(mjournaldetail.cramount) as vfromtot from mjournaldetail where mno in (select mjournal.mno from mjournal where mdate between #" & Format(mprs, "MM\/dd\/yyyy") & "# and #" & Format(shddate, "MM\/dd\/yyyy") & "#) and pcode = " & LTrim(Str(acc)), pCn, CursorTypeEnum.adOpenStatic)
            saleRs = Nothing
            saleRs = New Recordset
            ' Sale rows with adt of zero or more go into etot, which the final sum subtracts. DC 1
            ' takes the negative sale rows instead.
            saleRs.Open("select sum(sale." & adt & ") as billtot from sale where invdate between #" & Format(mprs, "MM\/dd\/yyyy") & "# and #" & Format(shddate, "MM\/dd\/yyyy") & "#" & " and " & adt & " >=0 ", pCn, CursorTypeEnum.adOpenStatic)
            purchaseRs = Nothing
            purchaseRs = New Recordset
            ' Purchase rows with adt of zero or less go into dtot, which the final sum adds. DC 1
            ' takes the positive rows.
            purchaseRs.Open("select sum(purchase." & adt & ") as billtot from purchase where sdate between #" & Format(mprs, "MM\/dd\/yyyy") & "# and #" & Format(shddate, "MM\/dd\/yyyy") & "#" & " and " & adt & " <=0 ", pCn, CursorTypeEnum.adOpenStatic)
            transferOutRs = Nothing
            transferOutRs = New Recordset
            ' For both transfer tables, the credit table and the debit table, only rows with
            ' postinginaccount true are counted.
            transferOutRs.Open("select sum(transferout." & adt & ") as billtot from transferout where invdate between #" & Format(mprs, "MM\/dd\/yyyy") & "# and #" & Format(shddate, "MM\/dd\/yyyy") & "#" & " and " & adt & " >=0 and postinginaccount = true", pCn, CursorTypeEnum.adOpenStatic)
            transferInRs = Nothing
            transferInRs = New Recordset
            transferInRs.Open("select sum(transferin." & adt & ") as billtot from transferin where sdate between #" & Format(mprs, "MM\/dd\/yyyy") & "# and #" & Format(shddate, "MM\/dd\/yyyy") & "#" & " and " & adt & " <=0 and postinginaccount = true", pCn, CursorTypeEnum.adOpenStatic)
            wholesaleRs = Nothing
            wholesaleRs = New Recordset
            ' Wholesale has no posting flag, so every wholesale row in the period with adt of zero
            ' or more counts, going into totortot, which is subtracted.
            wholesaleRs.Open("select sum(wholesale." & adt & ") as billtot from wholesale where invdate between #" & Format(mprs, "MM\/dd\/yyyy") & "# and #" & Format(shddate, "MM\/dd\/yyyy") & "#" & " and " & adt & " >= 0", pCn, CursorTypeEnum.adOpenStatic)
            creditRs = Nothing
            creditRs = New Recordset
            ' This query sums credit.roundedoff by name while the sign test uses adt. The result
            ' goes into chartot, which the final sum adds.
            creditRs.Open("select sum(credit.roundedoff) as purtot from credit where creditdate between #" & Format(mprs, "MM\/dd\/yyyy") & "# and #" & Format(shddate, "MM\/dd\/yyyy") & "#" & " and " & adt & "<= 0 and postinginaccount = true", pCn, CursorTypeEnum.adOpenStatic)
            debitRs = Nothing
            debitRs = New Recordset
            ' The strict > 0 test here, and the strict < 0 test in DC 1, mean debit rows with adt
            ' exactly 0 fall into neither branch. They add nothing either way.
            debitRs.Open("select sum(debit." & adt & ") as purtot from debit where creditdate between #" & Format(mprs, "MM\/dd\/yyyy") & "# and #" & Format(shddate, "MM\/dd\/yyyy") & "#" & " and " & adt & "> 0 and postinginaccount = true", pCn, CursorTypeEnum.adOpenStatic)
            ' SUM over no matching rows yields Null, read here as 0. Otherwise Format rounds to
            ' two decimals and the text converts back to Double because Option Strict is Off; for
            ' example, 12.3456 becomes "12.35" and then 12.35. The count of # signs varies between
            ' fields but does not limit the integer digits.
            If IsDBNull(moneyCrRs.Fields("mfromtot").Value) = True Then
                amt = 0
            Else
                amt = Format(moneyCrRs.Fields("mfromtot").Value, "##########0.00")
            End If

            If IsDBNull(voucherCrRs.Fields("vfromtot").Value) = True Then
                stot = 0
            Else
                stot = Format(voucherCrRs.Fields("vfromtot").Value, "##########0.00")
            End If

            If IsDBNull(journalCrRs.Fields("vfromtot").Value) = True Then
                ftt = 0
            Else
                ftt = Format(journalCrRs.Fields("vfromtot").Value, "###########0.00")

            End If


            If IsDBNull(footerCrRs.Fields("vfromtot").Value) = True Then
                amttot = 0
            Else
                amttot = Format(footerCrRs.Fields("vfromtot").Value, "#########0.00")
            End If
            If IsDBNull(mjournalCrRs.Fields("vfromtot").Value) = True Then
                mtot = 0
            Else
                mtot = Format(mjournalCrRs.Fields("vfromtot").Value, "#########0.00")
            End If

        Else

            ' Only DC 1 and DC 2 choose a query set. Any other DC opens no queries and leaves
            ' every total at 0.
            If DC = 1 Then
                moneyDrRs = Nothing
                moneyDrRs = New Recordset
                ' The dramount queries mirror the cramount ones but use the aliases mtotot and
                ' vtotot, which the reads below must match.
                moneyDrRs.Open("select sum(moneydetail.dramount) as mtotot from moneydetail where mno in (select money.mno from money where mdate between #" & Format(mprs, "MM\/dd\/yyyy") & "# and #" & Format(shddate, "MM\/dd\/yyyy") & "#) and pcode = " & LTrim(Str(acc)), pCn, CursorTypeEnum.adOpenStatic)

                voucherDrRs = Nothing
                voucherDrRs = New Recordset
                voucherDrRs.Open("select sum(voucherdetail.dramount) as vtotot from voucherdetail where mno in (select voucher.mno from voucher where mdate between #" & Format(mprs, "MM\/dd\/yyyy") & "# and #" & Format(shddate, "MM\/dd\/yyyy") & "#) and pcode = " & LTrim(Str(acc)), pCn, CursorTypeEnum.adOpenStatic)
                journalDrRs = Nothing
                journalDrRs = New Recordset
                journalDrRs.Open("select sum(journaldetail.dramount) as vtotot from journaldetail where mno in (select journal.mno from journal where mdate between #" & Format(mprs, "MM\/dd\/yyyy") & "# and #" & Format(shddate, "MM\/dd\/yyyy") & "#) and pcode = " & LTrim(Str(acc)), pCn, CursorTypeEnum.adOpenStatic)
                footerDrRs = Nothing
                footerDrRs = New Recordset
                footerDrRs.Open("select sum(footerdetail.dramount) as vtotot from footerdetail where mno in (select footerdetail.mno from footerdetail where mdate between #" & Format(mprs, "MM\/dd\/yyyy") & "# and #" & Format(shddate, "MM\/dd\/yyyy") & "#) and pcode = " & LTrim(Str(acc)), pCn, CursorTypeEnum.adOpenStatic)
                mjournalDrRs = Nothing
                mjournalDrRs = New Recordset
                mjournalDrRs.Open("select sum(mjournaldetail.dramount) as vtotot from mjournaldetail where mno in (select mjournal.mno from mjournal where mdate between #" & Format(mprs, "MM\/dd\/yyyy") & "# and #" & Format(shddate, "MM\/dd\/yyyy") & "#) and pcode = " & LTrim(Str(acc)), pCn, CursorTypeEnum.adOpenStatic)
                saleRs = Nothing
                saleRs = New Recordset
                ' In DC 1, negative sale, transferout and wholesale rows feed totals that the
                ' final sum subtracts.
                saleRs.Open("select sum(sale." & adt & ") as billtot from sale where invdate between #" & Format(mprs, "MM\/dd\/yyyy") & "# and #" & Format(shddate, "MM\/dd\/yyyy") & "#" & " and " & adt & " <0 ", pCn, CursorTypeEnum.adOpenStatic)
                transferOutRs = Nothing
                transferOutRs = New Recordset
                transferOutRs.Open("select sum(transferout." & adt & ") as billtot from transferout where invdate between #" & Format(mprs, "MM\/dd\/yyyy") & "# and #" & Format(shddate, "MM\/dd\/yyyy") & "#" & " and " & adt & " <0 and postinginaccount = true", pCn, CursorTypeEnum.adOpenStatic)
                wholesaleRs = Nothing
                wholesaleRs = New Recordset
                wholesaleRs.Open("select sum(wholesale." & adt & ") as billtot from wholesale where invdate between #" & Format(mprs, "MM\/dd\/yyyy") & "# and #" & Format(shddate, "MM\/dd\/yyyy") & "#" & " and " & adt & " < 0", pCn, CursorTypeEnum.adOpenStatic)
                creditRs = Nothing
                creditRs = New Recordset
                ' Positive credit rows feed chartot, which the final sum adds. Positive purchase
                ' and transferin rows feed dtot and atot, which are also added.
                creditRs.Open("select sum(credit.roundedoff) as purtot from credit where creditdate between #" & Format(mprs, "MM\/dd\/yyyy") & "# and #" & Format(shddate, "MM\/dd\/yyyy") & "#" & " and " & adt & "> 0 and postinginaccount = true", pCn, CursorTypeEnum.adOpenStatic)
                purchaseRs = Nothing
                purchaseRs = New Recordset
                purchaseRs.Open("select sum(purchase." & adt & ") as billtot from purchase where sdate between #" & Format(mprs, "MM\/dd\/yyyy") & "# and #" & Format(shddate, "MM\/dd\/yyyy") & "#" & " and " & adt & " >0 ", pCn, CursorTypeEnum.adOpenStatic)

                transferInRs = Nothing
                transferInRs = New Recordset
                transferInRs.Open("select sum(transferin." & adt & ") as billtot from transferin where sdate between #" & Format(mprs, "MM\/dd\/yyyy") & "# and #" & Format(shddate, "MM\/dd\/yyyy") & "#" & " and " & adt & " >0 and postinginaccount = true", pCn, CursorTypeEnum.adOpenStatic)
                debitRs = Nothing
                debitRs = New Recordset
                ' Negative debit rows feed prqtot, which the final sum subtracts.
                debitRs.Open("select sum(debit." & adt & ") as purtot from debit where creditdate between #" & Format(mprs, "MM\/dd\/yyyy") & "# and #" & Format(shddate, "MM\/dd\/yyyy") & "#" & " and " & adt & "< 0 and postinginaccount = true", pCn, CursorTypeEnum.adOpenStatic)

                ' Each debit-side detail sum is read by its own alias, with Null taken as 0, just
                ' like the credit side above.
                If IsDBNull(moneyDrRs.Fields("mtotot").Value) = True Then
                    wstot = 0
                Else
                    wstot = Format(moneyDrRs.Fields("mtotot").Value, "##########0.00")
                End If

                If IsDBNull(voucherDrRs.Fields("vtotot").Value) = True Then
                    btot = 0
                Else
                    btot = Format(voucherDrRs.Fields("vtotot").Value, "#########0.00")
                End If
                If IsDBNull(journalDrRs.Fields("vtotot").Value) = True Then
                    ctot = 0
                Else
                    ctot = Format(journalDrRs.Fields("vtotot").Value, "########0.00")
                End If
                If IsDBNull(footerDrRs.Fields("vtotot").Value) = True Then
                    footdrtot = 0
                Else
                    footdrtot = Format(footerDrRs.Fields("vtotot").Value, "##########0.00")
                End If
                If IsDBNull(mjournalDrRs.Fields("vtotot").Value) = True Then
                    ftot = 0
                Else
                    ftot = Format(mjournalDrRs.Fields("vtotot").Value, "#########0.00")
                End If

            End If

        End If

        ' These bill-table reads are shared by both branches. Each reads whichever query its
        ' branch opened into the same variable.
        If IsDBNull(saleRs.Fields("billtot").Value) = True Then
            etot = 0
        Else
            etot = Format(saleRs.Fields("billtot").Value, "##########0.00")
        End If

        If IsDBNull(purchaseRs.Fields("billtot").Value) = True Then
            dtot = 0
        Else
            dtot = Format(purchaseRs.Fields("billtot").Value, "###########0.00")
        End If

        If IsDBNull(transferInRs.Fields("billtot").Value) = True Then
            atot = 0
        Else
            atot = Format(transferInRs.Fields("billtot").Value, "#########0.00")
        End If

        totortot = 0

        If IsDBNull(wholesaleRs.Fields("billtot").Value) = True Then
            totortot = 0
        Else
            totortot = Format(wholesaleRs.Fields("billtot").Value, "#########0.00")
        End If

        chartot = 0

        ' chartot from credit is added to the net, while prqtot from debit is subtracted.
        If IsDBNull(creditRs.Fields("purtot").Value) = True Then
            chartot = 0
        Else
            chartot = Format(creditRs.Fields("purtot").Value, "##########0.00")
        End If

        If IsDBNull(debitRs.Fields("purtot").Value) = True Then
            prqtot = 0
        Else
            prqtot = Format(debitRs.Fields("purtot").Value, "##########0.00")
        End If

        pstot = 0
        pstot = 0

        ' trantot from transferout is subtracted in the final sum, for either branch.
        If IsDBNull(transferOutRs.Fields("billtot").Value) = True Then
            trantot = 0
        Else
            trantot = Format(transferOutRs.Fields("billtot").Value, "#########0.00")
        End If


        ' State 1 is adStateOpen. A recordset is closed only when open, because ADO raises an
        ' error when closing one that is already closed. The other branch's recordsets were never
        ' opened, so they are only released.
        If Not IsNothing(saleRs) Then
            If saleRs.State = 1 Then saleRs.Close()
            saleRs = Nothing
        End If

        If Not IsNothing(moneyCrRs) Then
            If moneyCrRs.State = 1 Then moneyCrRs.Close()
            moneyCrRs = Nothing
        End If

        If Not IsNothing(moneyDrRs) Then
            If moneyDrRs.State = 1 Then moneyDrRs.Close()
            moneyDrRs = Nothing
        End If

        If Not IsNothing(voucherCrRs) Then
            If voucherCrRs.State = 1 Then voucherCrRs.Close()
            voucherCrRs = Nothing
        End If

        If Not IsNothing(voucherDrRs) Then
            If voucherDrRs.State = 1 Then voucherDrRs.Close()
            voucherDrRs = Nothing
        End If

        If Not IsNothing(journalCrRs) Then
            If journalCrRs.State = 1 Then journalCrRs.Close()
            journalCrRs = Nothing
        End If

        If Not IsNothing(journalDrRs) Then
            If journalDrRs.State = 1 Then journalDrRs.Close()
            journalDrRs = Nothing
        End If

        If Not IsNothing(footerDrRs) Then
            If footerDrRs.State = 1 Then footerDrRs.Close()
            footerDrRs = Nothing
        End If

        If Not IsNothing(mjournalDrRs) Then
            If mjournalDrRs.State = 1 Then mjournalDrRs.Close()
            mjournalDrRs = Nothing
        End If

        If Not IsNothing(creditRs) Then
            If creditRs.State = 1 Then creditRs.Close()
            creditRs = Nothing
        End If

        If Not IsNothing(debitRs) Then
            If debitRs.State = 1 Then debitRs.Close()
            debitRs = Nothing
        End If

        If Not IsNothing(transferInRs) Then
            If transferInRs.State = 1 Then transferInRs.Close()
            transferInRs = Nothing
        End If

        ' The company and party recordsets are released here as well, on the normal path. The
        ' early exits above close them directly instead.
        If Not IsNothing(companyRs) Then
            If companyRs.State = 1 Then companyRs.Close()
            companyRs = Nothing
        End If

        If Not IsNothing(partyRs) Then
            If partyRs.State = 1 Then partyRs.Close()
            partyRs = Nothing
        End If

        If Not IsNothing(purchaseRs) Then
            If purchaseRs.State = 1 Then purchaseRs.Close()
            purchaseRs = Nothing
        End If

        If Not IsNothing(footerCrRs) Then
            If footerCrRs.State = 1 Then footerCrRs.Close()
            footerCrRs = Nothing
        End If

        If Not IsNothing(mjournalCrRs) Then
            If mjournalCrRs.State = 1 Then mjournalCrRs.Close()
            mjournalCrRs = Nothing
        End If

        If Not IsNothing(transferOutRs) Then
            If transferOutRs.State = 1 Then transferOutRs.Close()
            transferOutRs = Nothing
        End If

        If Not IsNothing(wholesaleRs) Then
            If wholesaleRs.State = 1 Then wholesaleRs.Close()
            wholesaleRs = Nothing
        End If

        ' total and ord are set to 0 here and stay zero terms in the sum below.
        total = 0
        ord = 0

        ' The net adds the five debit detail totals, chartot (credit), dtot (purchase) and atot
        ' (transferin), and subtracts the five credit detail totals plus etot, totortot, trantot,
        ' pstot and prqtot. For example, DC 1 with wstot 100, btot 20, chartot 5, dtot 3 and etot
        ' -2 gives 100+20+5+3-(-2) = 130.
        prtot = Val(wstot) + Val(btot) + Val(ctot) + Val(footdrtot) + Val(ftot) + Val(total) + Val(ord) + Val(inter) + Val(chartot) + Val(dtot) + Val(atot) - (Val(amt) + Val(stot) + Val(ftt) + Val(amttot) + Val(mtot) + Val(etot) + Val(totortot) + Val(trantot) + Val(pstot) + Val(prqtot))
        ' The connection closes only after every recordset on it has been closed.
        If pCn.State = 1 Then
            pCn.Close()
        End If


        ' The net is returned as two-decimal text: 130 becomes "130.00" and -7.5 becomes "-7.50".
        ReturnRound = Format(prtot, "##########0.00")

    End Function
End Class
