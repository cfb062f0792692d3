' Works out a tax ledger balance for one account over a date range, choosing its debit or credit
' side from DC. It reads the account's party row, then sums ledger amounts and tax amounts for the
' lines whose tax name is mapped to that account in taxplan. For the credit side (DC = 2) it adds
' credit amounts from four ledgers plus tax on sales, posted transfers out and posted debit notes.
' For the debit side (DC = 1) it adds debit amounts from the same ledgers plus tax on credit
' notes, purchases and posted transfers in. Every tax amount comes from TaxCal, called once per
' detail row with that row's rate, MRP, quantities, discount and tax name. The result is debit
' total minus credit total, returned as text with two decimals.
Option Strict Off
Option Explicit On
Imports ADODB
Imports Microsoft.VisualBasic.Compatibility.VB6

Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Returns Nothing when no party has pcode = acc, 0 when the party's yearfrom is after cdtt,
    ''' and otherwise the balance text. cdtt and cdtt2 are both included as range ends. Any DC value
    ''' other than 1 or 2 leaves every total at zero and gives "0.00". The return type is not
    ''' declared, so it is Object.
    ''' </summary>
    Public Function ReturnTax(ByVal constring As String, ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, ByVal DC As Object)

        ' With errors resumed, a failed statement is skipped and the value it was assigning keeps
        ' its previous content. For example, a DBNull orgmrp leaves rxorgmrp at the 0 set just
        ' before it, and a failed query leaves its recordset closed and its total at zero.
        On Error Resume Next
        Dim ec As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        ' This one connection serves every query below. It is closed on each path out of the
        ' function: party missing, party year starting late, and normal end.
        cn.Open(constring)
        Dim mmfrom As Double
        Dim mmto As Double
        Dim mvfrom As Double
        Dim mvto As Double
        Dim mjfrom As Double
        Dim mjto As Double
        Dim pmfrom As Double
        Dim pmto As Double
        Dim pvfrom As Double
        Dim pvto As Double
        Dim pjfrom As Double
        Dim pjto As Double
        Dim slto As Double
        Dim stfrom As Double
        Dim stto As Double
        Dim prto As Double
        Dim purto As Double
        Dim sale As Double
        Dim stock As Double
        Dim branchopreturn As Double
        Dim openbalance As Double
        Dim rporate As String
        Dim owlocation, rpphoto As String
        Dim rpTelDetail As String
        Dim StartPara As Integer
        Dim EndPara As Integer
        Dim csno As Double
        Dim rpFirm, rpAdd4 As String
        Dim rp1 As New ADODB.Recordset
        Dim rp2 As New ADODB.Recordset
        Dim rp3 As New ADODB.Recordset
        Dim rp4 As New ADODB.Recordset
        Dim rp5 As New ADODB.Recordset
        Dim rp6 As New ADODB.Recordset
        Dim rp7 As New ADODB.Recordset
        Dim rp8 As New ADODB.Recordset
        Dim rp9 As New ADODB.Recordset
        Dim Taxval As String
        Dim rpPath As String
        Dim towork As String
        Dim TotalDiscount As Double
        Dim tmpDiscount As Double
        Dim rpFax As String
        Dim tmpPartyRef As Object
        Dim tmpTotalRef As String

        Dim acdate As String
        Dim uptoDate As Date
        Dim sumval As Double
        Dim mcb As Double
        Dim cb As Double
        Dim mcb2 As Double
        Dim acctype As String
        Dim acdate1 As Date
        Dim creval As Double
        Dim cre As Double
        Dim recb As Double
        Dim taxablevalue As Double
        Dim DaysCount As Integer
        Dim cbdate As Date
        Dim fromdate As Date
        Dim todate As Date
        Dim confirmtr As Integer
        Dim currentpath As String
        Dim debitqty As Double
        Dim sqtybilled As Double
        Dim tratio As Double
        Dim schquantity As Double
        Dim sqtyfree As Double
        Dim sschemePR As String
        Dim schPRval As String
        Dim schpos1 As Integer
        Dim schlen As String
        Dim schsub1 As Integer
        Dim schpos2 As Integer
        Dim schsub2 As Integer
        Dim schPRMuliply As Integer
        Dim squantity As Double
        Dim conflct As Integer
        Dim divamt As Double
        Dim rawMargin As Double
        Dim sExc As Double
        Dim sCst As Double
        Dim sdisc As Double
        Dim rw8 As New ADODB.Recordset
        Dim sTaxper As String
        Dim TotalExpense As Double
        Dim picqty As Double
        Dim picqtyfree As Double
        Dim picrate As Double
        Dim picdisc As Double
        Dim sUnitcond As String
        Dim StockValue As Double
        Dim StartDate As Date
        Dim EndDate As Date
        Dim creditval As Double
        Dim debitval As Double
        Dim BranchPurchase As Double
        Dim BranchExpense As Double
        Dim Salereturn As Double
        Dim Purchasereturn As Double
        Dim addtaxvalue As Double
        Dim salecredit As Double
        Dim purreversal As Double
        Dim rp9999 As New ADODB.Recordset
        Dim cramt As Double
        Dim dramt As Double
        Dim totamount As Double

        TotalExpense = 0
        creval = 0
        Purchasereturn = 0
        creditval = 0
        mcb = 0
        sale = 0
        openbalance = 0

        rp9 = Nothing
        rp9 = New ADODB.Recordset
        ' A static cursor gives a true RecordCount, so the zero test below reliably detects a
        ' missing party.
        rp9.Open("select * from party where party.pcode=" & acc, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        ' No party row: nothing is assigned to ReturnTax, so the caller gets Nothing rather than
        ' zero.
        If rp9.RecordCount = 0 Then
            rp9.Close()
            cn.Close()
        Else

            EndDate = cdtt2
            ' The party's yearfrom date acts as a floor. A range starting before it is not
            ' totalled at all.
            uptoDate = rp9.Fields("yearfrom").Value
            ' openbalance is still 0 here, so a cdtt earlier than yearfrom returns 0 and runs no
            ' ledger queries.
            If CDate(uptoDate) > cdtt Then
                mcb = openbalance
                ReturnTax = mcb
                rp9.Close()
                cn.Close()
                Exit Function
            End If


            StartDate = cdtt
            ' Several of these totals (stfrom, branchopreturn, stock, cre) are never assigned
            ' again, so they stay zero in the final formula. They are cleared so that formula sees
            ' a defined value.
            mmto = 0
            mvto = 0
            mjto = 0
            stfrom = 0
            branchopreturn = 0
            recb = 0
            BranchPurchase = 0
            mmfrom = 0
            mvfrom = 0
            mjfrom = 0
            sale = 0
            stock = 0
            cre = 0
            addtaxvalue = 0
            salecredit = 0
            BranchExpense = 0
            purreversal = 0


            ' DC = 2 takes the credit side. Only rp5–rp8 and the sale, transfer-out and debit-note
            ' loops run, so every debit-side total stays zero.
            If DC = 2 Then
                rp5 = Nothing
                rp5 = New ADODB.Recordset
                ' The date literal is written month first between # marks, #MM/dd/yyyy#, whatever
                ' the culture. Every query below uses the same pattern, and BETWEEN includes both
                ' end dates.
                rp5.Open("select sum(moneydetail.cramount) as mfromtot from moneydetail where mno in (select money.mno from money where mdate between #" & Format(StartDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "#) and pcode = " & LTrim(Str(acc)), cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                ' The voucher, journal and mjournal credit sums follow the same pattern as the
                ' money sum above, each filtered by pcode. Str(acc) gives a leading space for
                ' positive numbers (" 42"), which LTrim removes.
                rp7 = Nothing
                rp7 = New ADODB.Recordset
                rp7.Open("select sum(voucherdetail.cramount) as vfromtot from voucherdetail where mno in (select voucher.mno from voucher where mdate between #" & Format(StartDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "#) and pcode = " & LTrim(Str(acc)), cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                rp8 = Nothing
                rp8 = New ADODB.Recordset
                rp8.Open("select sum(journaldetail.cramount) as vfromtot from journaldetail where mno in (select journal.mno from journal where mdate between #" & Format(StartDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "#) and pcode = " & LTrim(Str(acc)), cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                rp6 = Nothing
                rp6 = New ADODB.Recordset
                rp6.Open("select sum(mjournaldetail.cramount) as vfromtot from mjournaldetail where mno in (select mjournal.mno from mjournal where mdate between #" & Format(StartDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "#) and pcode = " & LTrim(Str(acc)), cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)


                sCst = 0
                sExc = 0
                cb = 0

                rw8 = Nothing
                rw8 = New ADODB.Recordset
                ' Only sale lines whose taxper is a tax name mapped to acc in taxplan are read.
                ' Unlike transfers and notes, sales are not filtered on postinginaccount.
                rw8.Open("select saledetail.rate,saledetail.quantity,saledetail.freequantity,saledetail.mrp,saledetail.discountper,saledetail.taxper,saledetail.disfornet,saledetail.discountrs,saledetail.orgmrp  from saledetail where invno in (select sale.invno  from sale where invdate between #" & Format(StartDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# ) and taxper in (select distinct taxname from taxplan where account = " & LTrim(Str(acc)) & ")", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                ' MoveFirst runs only when there are rows. On an empty result EOF is already true
                ' and the loop body is skipped.
                If rw8.RecordCount > 0 Then rw8.MoveFirst()
                Do While Not rw8.EOF


                    ' Locals declared inside a loop body keep their value from the previous pass,
                    ' which is why rxorgmrp is set to zero before it is read.
                    Dim rxdisc As Double
                    Dim rxorgmrp As Double
                    Dim rxtmpmrp As Double

                    ' This reset matters under On Error Resume Next. If orgmrp is DBNull the next
                    ' assignment fails, rxorgmrp stays 0, and the row falls back to mrp instead of
                    ' reusing the last row's orgmrp.
                    rxorgmrp = 0

                    rxorgmrp = rw8.Fields("orgmrp").Value
                    ' A non-zero orgmrp takes precedence as the MRP passed to TaxCal; zero or
                    ' missing falls back to the line's current mrp.
                    If rxorgmrp <> 0 Then
                        rxtmpmrp = rxorgmrp
                    Else
                        rxtmpmrp = rw8.Fields("mrp").Value
                    End If


                    ' The flat discount passed last is disfornet plus discountrs, with a DBNull in
                    ' either counted as 0. For example, disfornet 5 with discountrs null passes 5.
                    cb = TaxCal(constring, rw8.Fields("rate").Value, rxtmpmrp, rw8.Fields("quantity").Value, rw8.Fields("freequantity").Value, rw8.Fields("discountper").Value, rw8.Fields("taxper").Value, 0, acc, 0, IIf(IsDBNull(rw8.Fields("disfornet").Value), 0, rw8.Fields("disfornet").Value) + IIf(IsDBNull(rw8.Fields("discountrs").Value), 0, rw8.Fields("discountrs").Value))
                    ' Each row's tax is rounded to two decimals before it is added, so the total
                    ' is a sum of rounded values. Format returns text, which Option Strict Off
                    ' converts back to a number for the addition; a cb of 12.3449 adds 12.34.
                    sale = sale + Format(cb, "##########0.00")
                    rw8.MoveNext()
                Loop
                rw8.Close()
                rw8 = Nothing
                rw8 = New ADODB.Recordset
                ' Transfers out count toward sale only when their header has postinginaccount set,
                ' and they use the same per-row tax call as sales.
                rw8.Open("select transferoutdetail.rate,transferoutdetail.quantity,transferoutdetail.freequantity,transferoutdetail.mrp,transferoutdetail.discountper,transferoutdetail.taxper,transferoutdetail.disfornet,transferoutdetail.discountrs,transferoutdetail.orgmrp  from transferoutdetail where invno in (select transferout.invno  from transferout where invdate between #" & Format(StartDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# and postinginaccount=true) and taxper in (select distinct taxname from taxplan where account = " & LTrim(Str(acc)) & ")", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                If rw8.RecordCount > 0 Then rw8.MoveFirst()
                Do While Not rw8.EOF

                    Dim rxdisc As Double
                    Dim rxorgmrp As Double
                    Dim rxtmpmrp As Double

                    rxorgmrp = 0

                    rxorgmrp = rw8.Fields("orgmrp").Value
                    If rxorgmrp <> 0 Then
                        rxtmpmrp = rxorgmrp
                    Else
                        rxtmpmrp = rw8.Fields("mrp").Value
                    End If

                    cb = TaxCal(constring, rw8.Fields("rate").Value, rxtmpmrp, rw8.Fields("quantity").Value, rw8.Fields("freequantity").Value, rw8.Fields("discountper").Value, rw8.Fields("taxper").Value, 0, acc, 0, IIf(IsDBNull(rw8.Fields("disfornet").Value), 0, rw8.Fields("disfornet").Value) + IIf(IsDBNull(rw8.Fields("discountrs").Value), 0, rw8.Fields("discountrs").Value))
                    sale = sale + Format(cb, "##########0.00")
                    rw8.MoveNext()
                Loop

                Salereturn = 0
                mcb2 = 0
                cb = 0

                rw8.Close()
                rw8 = Nothing
                rw8 = New ADODB.Recordset
                ' Debit-note lines are read from posted notes whose line taxtype maps to acc.
                ' Their tax accumulates in Salereturn, which is subtracted in the final balance.
                rw8.Open("select debitdetail.*  from debitdetail where creditno in (select debit.creditno  from debit where creditdate between #" & Format(StartDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# and postinginaccount = true ) and taxtype in (select distinct taxname from taxplan where account = " & LTrim(Str(acc)) & ")", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                If rw8.RecordCount > 0 Then rw8.MoveFirst()
                Do While Not rw8.EOF
                    ' cb is cleared for each note line so that a row whose TaxCal call fails adds
                    ' 0 rather than the previous row's tax.
                    cb = 0
                    ' Statuses F, B and E derive the per-unit rate from rate1 and an optional
                    ' scheme. Status P uses the difference rate2 − rate1.
                    If rw8.Fields("status").Value = "F" Or rw8.Fields("status").Value = "B" Or rw8.Fields("status").Value = "E" Then

                        If IsDBNull(rw8.Fields("scheme").Value) Then sschemePR = "" Else sschemePR = rw8.Fields("scheme").Value
                        If sschemePR = "" Then
                            rawMargin = rw8.Fields("rate1").Value * rw8.Fields("quantity").Value
                        Else


                            ' A scheme is read as "paid+free". Its text before "+" is the paid
                            ' count and the text after it is the free count. For "10+2", schpos1 =
                            ' 10, schsub1 = 2 and schPRMuliply = 12.
                            schPRval = InStr(sschemePR, "+")
                            schlen = Len(LTrim(RTrim(sschemePR)))
                            schpos1 = Val(Mid(sschemePR, 1, schPRval - 1))
                            schsub1 = Val(Mid(sschemePR, schPRval + 1, schlen))
                            schPRMuliply = schpos1 + schsub1

                            ' The rate is spread over paid and free units together. With scheme
                            ' "10+2", rate1 12 and quantity 6, rawMargin = 10 × 12 / 12 × 6 = 60.
                            rawMargin = (schpos1 * rw8.Fields("rate1").Value) / schPRMuliply * rw8.Fields("quantity").Value
                        End If

                        ' Dividing by quantity brings rawMargin back to a per-unit rate. For the
                        ' scheme example, 60 / 6 = 10; with no scheme the result is simply rate1.
                        divamt = rawMargin / rw8.Fields("quantity").Value


                    ElseIf rw8.Fields("status").Value = "P" Then

                        ' For P lines only the rate difference is taxed. For example, rate2 110
                        ' and rate1 100 give divamt 10.
                        divamt = rw8.Fields("rate2").Value - rw8.Fields("rate1").Value

                    End If


                    Dim rxdisc As Double
                    Dim rxorgmrp As Double
                    Dim rxtmpmrp As Double

                    rxorgmrp = 0

                    rxorgmrp = rw8.Fields("orgmrp").Value
                    If rxorgmrp <> 0 Then
                        rxtmpmrp = rxorgmrp
                    Else
                        rxtmpmrp = rw8.Fields("mrp").Value
                    End If

                    ' The derived per-unit divamt replaces the line rate. Note lines pass
                    ' quantityfree and taxtype, and no extra flat discount.
                    cb = TaxCal(constring, divamt, rxtmpmrp, rw8.Fields("quantity").Value, rw8.Fields("quantityfree").Value, rw8.Fields("discountper").Value, rw8.Fields("taxtype").Value, 0, acc, 0, 0)
                    Salereturn = Salereturn + Format(cb, "###########0.00")
                    rw8.MoveNext()
                Loop

                ' SUM over no matching rows gives DBNull, which counts as zero here. A non-null
                ' sum is rounded to two decimals through Format.
                If IsDBNull(rp5.Fields("mfromtot").Value) Then
                    mmfrom = 0
                Else
                    mmfrom = Format(rp5.Fields("mfromtot").Value, "#########0.00")

                End If

                If IsDBNull(rp7.Fields("vfromtot").Value) Then
                    mvfrom = 0
                Else
                    mvfrom = Format(rp7.Fields("vfromtot").Value, "###########0.00")

                End If

                If IsDBNull(rp8.Fields("vfromtot").Value) Then
                    mjfrom = 0
                Else
                    mjfrom = Format(rp8.Fields("vfromtot").Value, "##########0.00")

                End If

                ' The mjournal credit sum goes to purto, which sits on the subtracted side of the
                ' final formula with the other credit sums.
                If IsDBNull(rp6.Fields("vfromtot").Value) Then
                    purto = 0
                Else
                    purto = Format(rp6.Fields("vfromtot").Value, "##########0.00")

                End If

            ElseIf DC = 1 Then


                ' DC = 1 takes the debit side. It sums dramount from the same four ledgers and
                ' taxes credit notes, purchases and posted transfers in, so every credit-side
                ' total stays zero.
                rp1 = Nothing
                rp1 = New ADODB.Recordset
                rp1.Open("select sum(moneydetail.dramount) as mtotot from moneydetail where mno in (select money.mno from money where mdate between #" & Format(StartDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "#) and pcode = " & LTrim(Str(acc)), cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                rp2 = Nothing
                rp2 = New ADODB.Recordset
                rp2.Open("select sum(voucherdetail.dramount) as vtotot from voucherdetail where mno in (select voucher.mno from voucher where mdate between #" & Format(StartDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "#) and pcode = " & LTrim(Str(acc)), cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                rp3 = Nothing
                rp3 = New ADODB.Recordset
                rp3.Open("select sum(journaldetail.dramount) as vtotot from journaldetail where mno in (select journal.mno from journal where mdate between #" & Format(StartDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "#) and pcode = " & LTrim(Str(acc)), cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                rp4 = Nothing
                rp4 = New ADODB.Recordset
                rp4.Open("select sum(mjournaldetail.dramount) as vtotot from mjournaldetail where mno in (select mjournal.mno from mjournal where mdate between #" & Format(StartDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "#) and pcode = " & LTrim(Str(acc)), cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)


                cb = 0
                mcb2 = 0

                rw8 = Nothing
                rw8 = New ADODB.Recordset
                ' Credit-note lines are read from posted notes whose taxtype maps to acc. They use
                ' the same scheme and status rate derivation as debit notes, and their tax goes to
                ' purreversal on the added side.
                rw8.Open("select creditdetail.*  from creditdetail where creditno in (select credit.creditno  from credit where creditdate between #" & Format(StartDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# and postinginaccount = true ) and taxtype in (select distinct taxname from taxplan where account = " & LTrim(Str(acc)) & ")", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                If rw8.RecordCount > 0 Then rw8.MoveFirst()
                Do While Not rw8.EOF
                    If rw8.Fields("status").Value = "F" Or rw8.Fields("status").Value = "B" Or rw8.Fields("status").Value = "E" Then

                        If IsDBNull(rw8.Fields("scheme").Value) Then sschemePR = "" Else sschemePR = rw8.Fields("scheme").Value
                        If sschemePR = "" Then
                            rawMargin = rw8.Fields("rate1").Value * rw8.Fields("quantity").Value
                        Else


                            schPRval = InStr(sschemePR, "+")
                            schlen = Len(LTrim(RTrim(sschemePR)))
                            schpos1 = Val(Mid(sschemePR, 1, schPRval - 1))
                            schsub1 = Val(Mid(sschemePR, schPRval + 1, schlen))
                            schPRMuliply = schpos1 + schsub1

                            rawMargin = (schpos1 * rw8.Fields("rate1").Value) / schPRMuliply * rw8.Fields("quantity").Value
                        End If

                        divamt = rawMargin / rw8.Fields("quantity").Value


                    ElseIf rw8.Fields("status").Value = "P" Then

                        divamt = rw8.Fields("rate2").Value - rw8.Fields("rate1").Value

                    End If

                    Dim rxdisc As Double
                    Dim rxorgmrp As Double
                    Dim rxtmpmrp As Double

                    rxorgmrp = 0

                    rxorgmrp = rw8.Fields("orgmrp").Value
                    If rxorgmrp <> 0 Then
                        rxtmpmrp = rxorgmrp
                    Else
                        rxtmpmrp = rw8.Fields("mrp").Value
                    End If

                    cb = TaxCal(constring, divamt, rxtmpmrp, rw8.Fields("quantity").Value, rw8.Fields("quantityfree").Value, rw8.Fields("discountper").Value, rw8.Fields("taxtype").Value, 0, acc, 0, 0)
                    purreversal = purreversal + Format(cb, "###########0.00")

                    rw8.MoveNext()
                Loop

                sCst = 0
                sExc = 0
                cb = 0
                rw8.Close()
                rw8 = Nothing
                rw8 = New ADODB.Recordset
                ' Purchase lines are chosen by taxper mapped to acc, with no postinginaccount
                ' filter. Their tax is added into BranchExpense.
                rw8.Open("select purchasedetail.qtybilled,purchasedetail.qtyfree,purchasedetail.purchaserate,purchasedetail.discountper,purchasedetail.mrp,purchasedetail.excise,purchasedetail.CstSuffered,purchasedetail.taxper,purchasedetail.orgmrp from purchasedetail where sno in (select purchase.sno from purchase where sdate between #" & Format(StartDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "#) and  taxper in (select distinct taxname from taxplan where account = " & LTrim(Str(acc)) & ")", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                If rw8.RecordCount > 0 Then rw8.MoveFirst()
                Do While Not rw8.EOF
                    picqty = rw8.Fields("qtybilled").Value
                    picqtyfree = rw8.Fields("qtyfree").Value
                    picrate = rw8.Fields("purchaserate").Value
                    picdisc = rw8.Fields("discountper").Value
                    Dim rxdisc As Double
                    Dim rxorgmrp As Double
                    Dim rxtmpmrp As Double

                    rxorgmrp = 0

                    rxorgmrp = rw8.Fields("orgmrp").Value
                    If rxorgmrp <> 0 Then
                        rxtmpmrp = rxorgmrp
                    Else
                        rxtmpmrp = rw8.Fields("mrp").Value
                    End If

                    tmpPartyRef = rw8.Fields("Excise").Value + rw8.Fields("CstSuffered").Value
                    Taxval = rw8.Fields("taxper").Value
                    ' Excise plus CST suffered is passed to TaxCal as one amount, with a DBNull in
                    ' either counted as 0. For example, excise 3 with cstsuffered null passes 3.
                    cb = TaxCal(constring, rw8.Fields("purchaserate").Value, rxtmpmrp, rw8.Fields("qtybilled").Value, rw8.Fields("qtyfree").Value, rw8.Fields("discountper").Value, Taxval, IIf(IsDBNull(rw8.Fields("excise").Value), 0, rw8.Fields("excise").Value) + IIf(IsDBNull(rw8.Fields("cstsuffered").Value), 0, rw8.Fields("cstsuffered").Value), acc, 0, 0)
                    BranchExpense = BranchExpense + Format(cb, "###########0.00")

                    rw8.MoveNext()
                Loop

                rw8.Close()
                rw8 = Nothing
                rw8 = New ADODB.Recordset
                ' Transfers in join BranchExpense only when their header has postinginaccount set.
                ' Their rows are taxed the same way as purchase lines.
                rw8.Open("select transferindetail.qtybilled,transferindetail.qtyfree,transferindetail.purchaserate,transferindetail.discountper,transferindetail.mrp,transferindetail.excise,transferindetail.CstSuffered,transferindetail.Taxper, Transferindetail.orgmrp from transferindetail where sno in (select transferin.sno from transferin where sdate between #" & Format(StartDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# and postinginaccount = true) and  taxper in (select distinct taxname from taxplan where account = " & LTrim(Str(acc)) & ")", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                If rw8.RecordCount > 0 Then rw8.MoveFirst()
                Do While Not rw8.EOF
                    picqty = rw8.Fields("qtybilled").Value
                    picqtyfree = rw8.Fields("qtyfree").Value
                    picrate = rw8.Fields("purchaserate").Value
                    picdisc = rw8.Fields("discountper").Value
                    Dim rxdisc As Double
                    Dim rxorgmrp As Double
                    Dim rxtmpmrp As Double

                    rxorgmrp = 0

                    rxorgmrp = rw8.Fields("orgmrp").Value
                    If rxorgmrp <> 0 Then
                        rxtmpmrp = rxorgmrp
                    Else
                        rxtmpmrp = rw8.Fields("mrp").Value
                    End If

                    tmpPartyRef = rw8.Fields("Excise").Value + rw8.Fields("CstSuffered").Value
                    Taxval = rw8.Fields("taxper").Value
                    cb = TaxCal(constring, rw8.Fields("purchaserate").Value, rxtmpmrp, rw8.Fields("qtybilled").Value, rw8.Fields("qtyfree").Value, rw8.Fields("discountper").Value, Taxval, IIf(IsDBNull(rw8.Fields("excise").Value), 0, rw8.Fields("excise").Value) + IIf(IsDBNull(rw8.Fields("cstsuffered").Value), 0, rw8.Fields("cstsuffered").Value), acc, 0, 0)
                    BranchExpense = BranchExpense + Format(cb, "###########0.00")
                    rw8.MoveNext()
                Loop

                cb = 0
                ' As on the credit side, an empty SUM gives DBNull and counts as zero.
                If IsDBNull(rp1.Fields("mtotot").Value) Then
                    mmto = 0
                Else
                    mmto = Format(rp1.Fields("mtotot").Value, "##########0.00")

                End If

                If IsDBNull(rp2.Fields("vtotot").Value) Then
                    mvto = 0
                Else
                    mvto = Format(rp2.Fields("vtotot").Value, "#########0.00")

                End If

                If IsDBNull(rp3.Fields("vtotot").Value) Then
                    mjto = 0
                Else
                    mjto = Format(rp3.Fields("vtotot").Value, "##########0.00")

                End If

                ' The mjournal debit sum is held in pmto and joins the added side of the final
                ' balance.
                If IsDBNull(rp4.Fields("vtotot").Value) Then
                    pmto = 0
                Else
                    pmto = Format(rp4.Fields("vtotot").Value, "##########0.00")

                End If

            End If
            ' Whichever branch ran leaves some recordsets never opened. Close is called only when
            ' State is 1 (open), and each reference is then released.
            If Not IsNothing(rw8) Then
                If rw8.State = 1 Then
                    rw8.Close()
                End If
                rw8 = Nothing
            End If

            If Not IsNothing(rp5) Then
                If rp5.State = 1 Then
                    rp5.Close()
                End If
                rp5 = Nothing
            End If

            If Not IsNothing(rp7) Then
                If rp7.State = 1 Then
                    rp7.Close()
                End If
                rp7 = Nothing
            End If

            If Not IsNothing(rp8) Then
                If rp8.State = 1 Then
                    rp8.Close()
                End If
                rp8 = Nothing
            End If

            If Not IsNothing(rp6) Then
                If rp6.State = 1 Then
                    rp6.Close()
                End If
                rp6 = Nothing
            End If

            If Not IsNothing(rp1) Then
                If rp1.State = 1 Then
                    rp1.Close()
                End If
                rp1 = Nothing
            End If

            If Not IsNothing(rp2) Then
                If rp2.State = 1 Then
                    rp2.Close()
                End If
                rp2 = Nothing
            End If

            If Not IsNothing(rp3) Then
                If rp3.State = 1 Then
                    rp3.Close()
                End If
                rp3 = Nothing
            End If

            If Not IsNothing(rp4) Then
                If rp4.State = 1 Then
                    rp4.Close()
                End If
                rp4 = Nothing
            End If

            If Not IsNothing(rp5) Then
                If rp5.State = 1 Then
                    rp5.Close()
                End If
                rp5 = Nothing
            End If

            If Not IsNothing(rp9) Then
                If rp9.State = 1 Then
                    rp9.Close()
                End If
                rp9 = Nothing
            End If


            ' These three are cleared again before the formula, so they always contribute zero to
            ' it.
            salecredit = 0
            addtaxvalue = 0
            recb = 0

            ' Only one side is non-zero for a given DC. For example, with DC = 2, money credits
            ' 100, voucher credits 50, sale tax 30 and debit-note tax 20 and nothing else, mcb = 0
            ' − (100 + 50 + 30 + 20) = −200.
            mcb = Val(mmto) + Val(mvto) + Val(mjto) + Val(pmto) + Val(stfrom) + Val(branchopreturn) + Val(openbalance) + Val(recb) + Val(purreversal) + Val(BranchExpense) _
                - (Val(mmfrom) + Val(mvfrom) + Val(mjfrom) + Val(purto) + Val(sale) + Val(stock) + Val(cre) + Val(addtaxvalue) + Val(salecredit) + Val(Salereturn))

            ' Skipped if the connection failed to open, since its State would not be 1.
            If cn.State = 1 Then
                cn.Close()
            End If
            ' The balance is returned as two-decimal text, such as "-200.00", not as a number.
            ReturnTax = Format(mcb, "##########0.00")

        End If


    End Function
End Class
