' Computes one ledger account's running balance as it stood just before a given date, using ADO
' queries in the Access SQL dialect (iif, isnull, # date literals). ReturnBalance starts from the
' account's opening balance in the party table. If the date is on or before the company's year
' start, it returns that opening balance alone. Otherwise it adds debit-side totals and subtracts
' credit-side totals covering the year start up to the day before the date. Those totals come from
' the party's own trade documents, from aggregates chosen by account number, and from the amount
' columns of five voucher detail tables. One connection serves the whole call and is closed before
' each of the three ways out.
Imports System.Data.Odbc
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports MSHierarchicalFlexGridLib
Imports Microsoft.VisualBasic.Compatibility
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Web.UI.WebControls
Imports System.Net.Mail


Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' The result is untyped: Nothing when no party row matches acc, otherwise the Double balance.
    ''' Because of On Error Resume Next, any runtime error is skipped and execution resumes at the
    ''' next statement, so a failed query or conversion never reaches the caller as an exception.
    ''' </summary>
    Public Function ReturnBalance(ByVal acc As Integer, ByVal cdtt As Date, ByVal constring As String)
        '' acc as pcode account no  (example debtors ,petty cash. etc)
        '' pcode should correspond to ledger id (pcode) as in table party array
        '' return result as double positive value  => debit amount
        ''               negative                     => credit amount

        On Error Resume Next
        Dim pcodeholder, yearf, leducmd As Object
        Dim errlog As New clsPmsErrorLog
        ' Every recordset below runs on this single connection, which each exit path closes.
        Dim leistrcrCN As New ADODB.Connection
        Dim yfrom As Date
        Dim enddt As Date
        ' With an empty connection string the connection is left unopened.
        If constring <> "" Then leistrcrCN.Open(constring)
        Dim totalout As Double
        Dim finyear As Double
        Dim billtot As Double
        Dim billtot1 As Double
        Dim puraramtot As Double
        Dim puramastertot As Double
        Dim creditsaletot As Double
        Dim saletot As Double
        Dim transferouttot As Double
        Dim furchasemastertot As Double
        Dim financialyear1 As Double
        Dim totaldebit As Double
        Dim totalcredit As Double
        ' costmast is reused for four UNION ALL queries, so each use is closed before the next
        ' Open.
        Dim costmast As New ADODB.Recordset
        Dim ptype, pcmd, allcmd, giandd, etype, ee, mf1 As Object

        totalout = 0
        yearf = 0
        pcodeholder = 0
        leducmd = 0
        finyear = 0
        billtot = 0
        financialyear1 = 0
        Dim billrecd As New ADODB.Recordset
        ' acc is an Integer, so the concatenated filter is always a plain number.
        pcmd = "select * from party where pcode =" & acc & ""
        ' Cursor type 3 is a static cursor, which makes RecordCount report the real row count
        ' checked just below; a forward-only cursor would report -1.
        billrecd.Open(pcmd, leistrcrCN, 3, -1)
        ' With no matching party no further query runs and the function returns Nothing.
        If billrecd.RecordCount = 0 Then
            billrecd.Close()
            leistrcrCN.Close()
            Exit Function
        End If
        ptype = billrecd.Fields("accounttype").Value
        ' The day before cdtt closes every date range. A cdtt of 10 April 2024 sums transactions
        ' up to 9 April, so the result is the balance at the start of cdtt.
        enddt = DateAdd("d", -1, cdtt)

        Dim yrecd As New ADODB.Recordset
        pcmd = "SELECT yearfrom, yearto,prefix From company"


        yrecd.Open(pcmd, leistrcrCN, 3, -1)
        ' Only the first company row is read; its yearfrom opens every date range below.
        yfrom = yrecd.Fields("yearfrom").Value
        yrecd.Close()

        ' The opening balance is debit minus credit: dropening 5000 and cropening 1200 give 3800.
        financialyear1 = billrecd.Fields("dropening").Value - billrecd.Fields("cropening").Value
        ' For account number 4, the value of opening stock is added to the opening balance. Each
        ' item counts as quantity plus free quantity (a null free quantity counts as 0), times
        ' purchase rate.
        If acc = 4 Then

            Dim stockrecd As New ADODB.Recordset
            pcmd = "select sum((quantity+iif(isnull(quantityfree),0,quantityfree)) *purchaserate) as ss2 from prodstockopening "

            stockrecd.Open(pcmd, leistrcrCN, 3, -1)
            If IsNumeric(stockrecd.Fields("ss2").Value) Then
                ' Format rounds to two decimals and returns a string, which is converted back to a
                ' number when added, so 12.456 adds 12.46.
                financialyear1 = financialyear1 + Format(stockrecd.Fields("ss2").Value, "#########0.00")
            End If

        End If


        ' When cdtt is on or before the year start there is nothing to sum, so only the opening
        ' balance is returned.
        If yfrom >= cdtt Then
            finyear = financialyear1
            ReturnBalance = finyear
            leistrcrCN.Close()
        Else
            ' Party-level trade documents count only for account types 1 and 2. Each of the three
            ' sub-selects returns one summed row.
            If billrecd.Fields("accounttype").Value = 1 Or billrecd.Fields("accounttype").Value = 2 Then

                ' The date literal is written month first whatever the culture: 5 April 2024
                ' becomes #04/05/2024#.
                pcmd = "select sum(sale.gross) as billtot from sale where invdate between #" & Format(yfrom, "MM\/dd\/yyyy") & "# and #" & Format(enddt, "MM\/dd\/yyyy") & "#  and pcode = " & LTrim(Str(acc))
                allcmd = "select sum(transferout.gross) as billtot from transferout where invdate between #" & Format(yfrom, "MM\/dd\/yyyy") & "# and #" & Format(enddt, "MM\/dd\/yyyy") & "# and postinginaccount = true and pcode = " & LTrim(Str(acc))
                giandd = "select sum(debit.gross) as billtot from debit where creditdate between #" & Format(yfrom, "MM\/dd\/yyyy") & "# and #" & Format(enddt, "MM\/dd\/yyyy") & "# and postinginaccount = true and pcode = " & LTrim(Str(acc))
                ' UNION ALL keeps one row per sub-select even when two sums are equal; a plain
                ' UNION would merge equal rows and lose an amount.
                pcmd = pcmd & " UNION all " & allcmd & " UNION all " & giandd

                costmast.Open(pcmd, leistrcrCN, 3, -1)
                If costmast.RecordCount > 0 Then
                    costmast.MoveFirst()
                    Do While costmast.EOF = False
                        ' A sub-select with no matching rows yields a null sum, which counts as
                        ' zero. For example, sale 1000, transferout null and debit 200 give
                        ' billtot 1200.
                        If IsDBNull(costmast.Fields("billtot").Value) Then
                            billtot = billtot + 0
                        Else
                            billtot = billtot + (Format((costmast.Fields("billtot").Value), "#########0.00"))
                        End If
                        costmast.MoveNext()
                    Loop
                End If
                costmast.Close()
                ' The party's purchases, posted transfers in and posted credit notes form the
                ' credit-side trade total billtot1, summed the same way.
                pcmd = "select sum(purchase.invamt) as purtot from purchase where sdate between #" & Format(yfrom, "MM\/dd\/yyyy") & "# and #" & Format(enddt, "MM\/dd\/yyyy") & "# and pcode = " & LTrim(Str(acc))
                allcmd = "select sum(transferin.invamt) as purtot from transferin where sdate between #" & Format(yfrom, "MM\/dd\/yyyy") & "# and #" & Format(enddt, "MM\/dd\/yyyy") & "# and postinginaccount = true and pcode = " & LTrim(Str(acc))
                giandd = "select sum(credit.gross) as purtot from credit where creditdate between #" & Format(yfrom, "MM\/dd\/yyyy") & "# and #" & Format(enddt, "MM\/dd\/yyyy") & "# and pcode = " & LTrim(Str(acc)) & " and postinginaccount = true"
                pcmd = pcmd & " UNION all " & allcmd & " UNION all " & giandd

                costmast.Open(pcmd, leistrcrCN, 3, -1)
                If costmast.RecordCount > 0 Then
                    costmast.MoveFirst()
                    Do While costmast.EOF = False
                        If IsDBNull(costmast.Fields("purtot").Value) Then
                            billtot1 = billtot1 + 0
                        Else
                            billtot1 = billtot1 + (Format((costmast.Fields("purtot").Value), "#########0.00"))
                        End If
                        costmast.MoveNext()
                    Loop
                End If
                costmast.Close()
            End If

            puraramtot = 0
            saletot = 0
            ' The branches below are chosen by account number, not type, and their sums cover all
            ' parties in the date range, not only acc. Purchase and posted transfer-in values are
            ' taken as total plus excise plus kot less product discount.
            If acc = 2 Then 'only sundry creditors selected 
                Dim purarecd As Object = New ADODB.Recordset
                pcmd = "select sum(purchase.total+purchase.exciseamt+purchase.kotamt-purchase.proddis) as puractot from purchase where sdate between #" & Format(yfrom, "MM\/dd\/yyyy") & "# and #" & Format(enddt, "MM\/dd\/yyyy") & "#"
                purarecd.Open(pcmd, leistrcrCN, ADODB.CursorTypeEnum.adOpenStatic)
                If Not IsDBNull(purarecd.Fields("puractot").Value) Then
                    puraramtot = Format((purarecd.Fields("puractot").Value), "#########0.00")
                End If

                Dim purarecd1 As New ADODB.Recordset
                pcmd = "select sum(transferin.total+transferin.exciseamt+transferin.kotamt-transferin.proddis) as puractot from transferin where sdate between #" & Format(yfrom, "MM\/dd\/yyyy") & "# and #" & Format(enddt, "MM\/dd\/yyyy") & "# and postinginaccount = true "

                purarecd1.Open(pcmd, leistrcrCN, 3, -1)
                If Not IsDBNull(purarecd1.Fields("puractot").Value) Then
                    puramastertot = Format((purarecd1.Fields("puractot").Value), "#########0.00")
                End If
            Else
                If acc = 6 Then 'duties and taxes

                    Dim purarecd1 As New ADODB.Recordset
                    pcmd = "select sum(debit.amount-debit.lessdiscount) as puractot from debit where creditdate between #" & Format(yfrom, "MM\/dd\/yyyy") & "# and #" & Format(enddt, "MM\/dd\/yyyy") & "# and postinginaccount = true "

                    purarecd1.Open(pcmd, leistrcrCN, 3, -1)
                    If Not IsDBNull(purarecd1.Fields("puractot").Value) Then
                        furchasemastertot = Format((purarecd1.Fields("puractot").Value), "#########0.00")

                    End If
                    ' The recordset is released and recreated before running the second query.
                    purarecd1 = Nothing

                    purarecd1 = New ADODB.Recordset
                    ' A non-null otheradj sum is stored as its absolute value, so -250 stores 250.
                    ' It goes into the same variable as the debit note query above, so when it is
                    ' not null it is the value that reaches the final sum.
                    pcmd = "select sum(purchase.otheradj) as puractot from purchase where sdate between #" & Format(yfrom, "MM\/dd\/yyyy") & "# and #" & Format(enddt, "MM\/dd\/yyyy") & "# "
                    purarecd1.Open(pcmd, leistrcrCN, 3, -1)
                    If Not IsDBNull(purarecd1.Fields("puractot").Value) Then
                        If purarecd1.Fields("puractot").Value > 0 Then
                            furchasemastertot = Format((purarecd1.Fields("puractot").Value), "#########0.00")
                        Else
                            furchasemastertot = Format((purarecd1.Fields("puractot").Value * (-1)), "#########0.00")
                        End If

                    End If
                Else
                    If acc = 7 Then 'cash sales

                        Dim purarecd1 As New ADODB.Recordset
                        ' Posted credit note amounts less discount, for all parties, land on the
                        ' debit side of the final sum.
                        pcmd = "select sum(credit.amount - credit.lessdiscount) as saleactot from credit where creditdate between #" & Format(yfrom, "MM\/dd\/yyyy") & "# and #" & Format(enddt, "MM\/dd\/yyyy") & "# and postinginaccount = true"
                        purarecd1.Open(pcmd, leistrcrCN, 3, -1)
                        If Not IsDBNull(purarecd1.Fields("saleactot").Value) Then
                            creditsaletot = Format((purarecd1.Fields("saleactot").Value), "#########0.00")
                        End If
                    Else
                        If acc = 3 Then 'sundry debtors

                            Dim purarecd1 As New ADODB.Recordset
                            ' Sale totals and posted transfer-out totals, each less product
                            ' discount and for all parties, land on the credit side of the final
                            ' sum.
                            pcmd = "select sum(sale.total-sale.prodwisediscount) as saleactot from sale where invdate between #" & Format(yfrom, "MM\/dd\/yyyy") & "# and #" & Format(enddt, "MM\/dd\/yyyy") & "#"
                            purarecd1.Open(pcmd, leistrcrCN, 3, -1)
                            If Not IsDBNull(purarecd1.Fields("saleactot").Value) Then
                                saletot = Format((purarecd1.Fields("saleactot").Value), "#########0.00")
                            End If
                            Dim purarecd2 As New ADODB.Recordset
                            pcmd = "select sum(transferout.total-prodwisediscount) as saleactot from transferout where invdate between #" & Format(yfrom, "MM\/dd\/yyyy") & "# and #" & Format(enddt, "MM\/dd\/yyyy") & "# and postinginaccount = true "
                            purarecd2.Open(pcmd, leistrcrCN, 3, -1)
                            If Not IsDBNull(purarecd2.Fields("saleactot").Value) Then
                                transferouttot = Format((purarecd2.Fields("saleactot").Value), "#########0.00")
                            End If

                        End If
                    End If
                End If
            End If


            ' These five sub-selects sum the party's credit amounts from money, voucher, journal,
            ' footer and mjournal entries. Because the WHERE clause filters on the header date,
            ' detail rows without a matching header drop out despite the left join.
            pcmd = "select sum(moneydetail.cramount) as mf1 from moneydetail left join [money] on moneydetail.mno = [money].mno where ([money].mdate between #" & Format(yfrom, "MM\/dd\/yyyy") & "# and #" & Format(enddt, "MM\/dd\/yyyy") & "#) and moneydetail.pcode = " & LTrim(Str(acc))
            allcmd = "select sum(voucherdetail.cramount) as mf1 from voucherdetail left join voucher on voucherdetail.mno = voucher.mno where (voucher.mdate between #" & Format(yfrom, "MM\/dd\/yyyy") & "# and #" & Format(enddt, "MM\/dd\/yyyy") & "#) and voucherdetail.pcode = " & LTrim(Str(acc))
            giandd = "select sum(journaldetail.cramount) as mf1 from journaldetail left join journal on journaldetail.mno = journal.mno where (journal.mdate between #" & Format(yfrom, "MM\/dd\/yyyy") & "# and #" & Format(enddt, "MM\/dd\/yyyy") & "#) and journaldetail.pcode = " & LTrim(Str(acc))
            ' footerdetail carries its own mdate, so it needs no header join.
            etype = "select sum(footerdetail.cramount) as mf1 from footerdetail where (mdate between #" & Format(yfrom, "MM\/dd\/yyyy") & "# and #" & Format(enddt, "MM\/dd\/yyyy") & "#) and footerdetail.pcode = " & LTrim(Str(acc))
            ee = "select sum(mjournaldetail.cramount) as mf1 from mjournaldetail left join mjournal on mjournaldetail.mno = mjournal.mno where (mjournal.mdate between #" & Format(yfrom, "MM\/dd\/yyyy") & "# and #" & Format(enddt, "MM\/dd\/yyyy") & "#) and mjournaldetail.pcode = " & LTrim(Str(acc))
            ' The same UNION ALL reasoning applies: five one-row sums, any of which may be null.
            pcmd = pcmd & " UNION all " & allcmd & " UNION all " & giandd & " UNION all " & etype & " UNION all " & ee

            costmast.Open(pcmd, leistrcrCN, 3, -1)
            If costmast.RecordCount > 0 Then
                costmast.MoveFirst()
                Do While costmast.EOF = False
                    If IsDBNull(costmast.Fields("mf1").Value) Then
                        totalcredit = totalcredit + 0
                    Else
                        totalcredit = totalcredit + (Format((costmast.Fields("mf1").Value), "#########0.00"))
                    End If
                    costmast.MoveNext()
                Loop
            End If
            costmast.Close()
            ' The debit side mirrors the credit queries, reading dramount from the same five
            ' tables and date range.
            pcmd = "select sum(moneydetail.dramount) as mt from moneydetail left join [money] on moneydetail.mno = [money].mno  where ([money].mdate between #" & Format(yfrom, "MM\/dd\/yyyy") & "# and #" & Format(enddt, "MM\/dd\/yyyy") & "#) and moneydetail.pcode = " & LTrim(Str(acc))
            allcmd = "select sum(voucherdetail.dramount) as mt from voucherdetail left join voucher on voucherdetail.mno = voucher.mno where (voucher.mdate between #" & Format(yfrom, "MM\/dd\/yyyy") & "# and #" & Format(enddt, "MM\/dd\/yyyy") & "#) and voucherdetail.pcode = " & LTrim(Str(acc))
            giandd = "select sum(journaldetail.dramount) as mt from journaldetail left join journal on journaldetail.mno = journal.mno where (journal.mdate between #" & Format(yfrom, "MM\/dd\/yyyy") & "# and #" & Format(enddt, "MM\/dd\/yyyy") & "#) and journaldetail.pcode = " & LTrim(Str(acc))
            etype = "select sum(footerdetail.dramount) as mt from footerdetail where (mdate between #" & Format(yfrom, "MM\/dd\/yyyy") & "# and #" & Format(enddt, "MM\/dd\/yyyy") & "#) and footerdetail.pcode = " & LTrim(Str(acc))
            ee = "select sum(mjournaldetail.dramount) as mt from mjournaldetail left join mjournal on mjournaldetail.mno = mjournal.mno where (mjournal.mdate between #" & Format(yfrom, "MM\/dd\/yyyy") & "# and #" & Format(enddt, "MM\/dd\/yyyy") & "#) and mjournaldetail.pcode = " & LTrim(Str(acc))
            pcmd = pcmd & " UNION all " & allcmd & " UNION all " & giandd & " UNION all " & etype & " UNION all " & ee

            costmast.Open(pcmd, leistrcrCN, 3, -1)
            If costmast.RecordCount > 0 Then
                costmast.MoveFirst()
                Do While costmast.EOF = False
                    If IsDBNull(costmast.Fields("mt").Value) Then
                        totaldebit = totaldebit + 0
                    Else
                        ' The extra digit placeholder in this pattern still rounds to two
                        ' decimals, like the other patterns.
                        totaldebit = totaldebit + (Format((costmast.Fields("mt").Value), "##########0.00"))
                    End If
                    costmast.MoveNext()
                Loop
            End If
            costmast.Close()

            ' Debit-side totals plus the opening balance, minus credit-side totals, give the
            ' balance. For example, debits 500, billtot 1200 and opening 3800 against credits 700
            ' and billtot1 300 give 4500, a debit balance. Totals from branches not taken stay
            ' zero.
            finyear = Val(totaldebit) + Val(billtot) + Val(puraramtot) + Val(puramastertot) + Val(creditsaletot) + Val(financialyear1) - (Val(totalcredit) + Val(billtot1) + Val(transferouttot) + Val(saletot) + Val(mf1) + Val(furchasemastertot))
            ReturnBalance = finyear

            ' The connection is closed here before the computed balance is returned.
            leistrcrCN.Close()
        End If
    End Function


End Class
