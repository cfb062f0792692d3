' Works out how much of one product sits in one godown at the start of a given date. It begins
' with the opening-stock row total. It then adds inward movements and subtracts outward ones, each
' dated from the company's year start through the day before that date. Every movement type is its
' own SUM query on a single ADODB connection. A query that matches no rows gives NULL and leaves
' the running total unchanged. Because of On Error Resume Next, a failing step does not stop the
' method, which returns whatever total it has built up.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class ReportEssReport2Net
	
	'==============================================================================================
    Function ReturnOpeningStockGodown(ByVal constring As String, ByVal pco As Integer, ByVal cdtt As Date, ByVal ggg As Object) As Object
        ' Any statement that raises an error is skipped and execution carries on with the next
        ' one, so the caller gets the total accumulated up to that point rather than an exception.
        On Error Resume Next
        Dim ero As New clsPmsErrorLog
        Dim adccn As New Connection
        Dim mors As New Recordset
        Dim mors1 As New Recordset
        Dim mors2 As New Recordset
        Dim mbtm As Double
        Dim finst As Date
        adccn.Open(constring)
        ' The window ends the day before cdtt, so movements on cdtt itself are left out; for cdtt
        ' of 10 April, cda is 9 April and only movements up to and including 9 April count.
        Dim cda As Date = cdtt.AddDays(-1)
        Dim gname As Object = ggg
        ' Doubling each single quote keeps a godown name that contains an apostrophe inside the
        ' quoted SQL literal used in every query below; a Nothing or DBNull argument is passed on
        ' as it stands.
        If ggg IsNot Nothing AndAlso Not IsDBNull(ggg) Then gname = Replace(Convert.ToString(ggg), "'", "''")
        Dim rs_s As New Recordset
        ' The year start is read from whatever row the recordset is positioned on first, so finst
        ' bounds every dated query that follows.
        rs_s.Open("select yearfrom from company", adccn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        finst = rs_s.Fields("yearfrom").Value
        If IsNothing(rs_s) = False Then
            If rs_s.State = 1 Then rs_s.Close()
            rs_s = Nothing
        End If
        mors = Nothing
        mors = New Recordset
        ' The starting balance adds paid and free opening quantity, with a NULL free quantity
        ' counted as zero; it is not limited by date.
        mors.Open("select sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as temp from prodstockopening where pno1 = " + LTrim(Str(pco)) + " and godownname='" + gname + "'", adccn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        mbtm = 0
        ' SUM over no matching rows returns NULL, so the empty branch leaves the total alone;
        ' every later query uses the same pattern.
        If IsDBNull(mors.Fields("Temp").Value) = True Then
        Else
            mbtm = mbtm + mors.Fields("Temp").Value
        End If
        ' When cdtt is on or before the year start, no movement window exists; for finst 1 April
        ' and cdtt 1 April, cda is 31 March, which is earlier, so only the opening balance is
        ' returned, and the connection is not closed on this path.
        If cda < finst Then
            ReturnOpeningStockGodown = mbtm
            Exit Function
        End If
        'purchase
        mors = Nothing
        mors = New Recordset
        ' Each date is written month first as #MM/dd/yyyy#, the order a # date literal is read in,
        ' whatever the culture. BETWEEN includes both end days. Purchases add billed, free and
        ' replacement quantity.
        mors.Open("select sum(qtybilled+iif(isnull(qtyfree),0,qtyfree)+iif(isnull(qtyrepl),0,qtyrepl)) as temp from purchasedetail where sno in (select purchase.sno from purchase where sdate between #" + Format(finst, "MM\/dd\/yyyy") + "# and #" + Format(cda, "MM\/dd\/yyyy") + "#) and pno1 = " + RTrim(LTrim(Str(pco))) + " and godownname='" + gname + "'", adccn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(mors.Fields("Temp").Value) = True Then
        Else
            mbtm = mbtm + mors.Fields("Temp").Value
        End If
        'creditnote fresh
        mors = Nothing
        mors = New Recordset
        ' Only credit-note lines with status 'F' are added, and they are picked by the credit
        ' header's date rather than by any date on the line.
        mors.Open("select sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as temp from creditdetail where (creditno in (select credit.creditno from credit where creditdate between #" + Format(finst, "MM\/dd\/yyyy") + "# and #" + Format(cda, "MM\/dd\/yyyy") + "#) and (status='F' and pno1=" + RTrim(LTrim(Str(pco))) + ")) and godownname='" + gname + "'", adccn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(mors.Fields("Temp").Value) = True Then
        Else
            mbtm = mbtm + mors.Fields("Temp").Value
        End If
        mors = Nothing
        mors = New Recordset
        ' Transfer-in documents count only when their header has postinginreport set to true; the
        ' product filter sits inside the subquery here, not on the detail table.
        mors.Open("select sum(qtybilled+iif(isnull(qtyfree),0,qtyfree)+iif(isnull(qtyrepl),0,qtyrepl)) as temp from transferindetail where sno in (select transferin.sno from transferin where ((sdate between #" + Format(finst, "MM\/dd\/yyyy") + "# and #" + Format(cda, "MM\/dd\/yyyy") + "#) and postinginreport=true) and pno1 = " + RTrim(LTrim(Str(pco))) + ") and godownname='" + gname + "'", adccn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(mors.Fields("Temp").Value) = True Then
        Else
            mbtm = mbtm + mors.Fields("Temp").Value
        End If

        'hold
        mors = Nothing
        mors = New Recordset
        ' Held quantity is subtracted, so it no longer counts as available opening stock.
        mors.Open("select sum(quantity+iif(isnull(freequantity),0,freequantity)) as temp from holddetail where invno in (select hold.invno from hold where invdate between #" + Format(finst, "MM\/dd\/yyyy") + "# and #" + Format(cda, "MM\/dd\/yyyy") + "#) and pno1 = " + RTrim(LTrim(Str(pco))) + " and godownname='" + gname + "'", adccn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(mors.Fields("Temp").Value) = True Then
        Else
            mbtm = mbtm - mors.Fields("Temp").Value
        End If
        'surplus
        mors = Nothing
        mors = New Recordset
        ' Surplus lines raise the stock, unlike the breakage and shortage lines further down.
        mors.Open("select sum(quantity+iif(isnull(freequantity),0,freequantity)) as temp from surplusdetail where invno in (select surplus.invno from surplus where invdate between #" + Format(finst, "MM\/dd\/yyyy") + "# and #" + Format(cda, "MM\/dd\/yyyy") + "#) and pno1 = " + RTrim(LTrim(Str(pco))) + " and godownname='" + gname + "'", adccn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(mors.Fields("Temp").Value) = True Then
        Else
            mbtm = mbtm + mors.Fields("Temp").Value
        End If
        'sale
        mors = Nothing
        mors = New Recordset
        ' Sales take out billed, free and replacement quantity together, each NULL part counted as
        ' zero.
        mors.Open("select sum(quantity+iif(isnull(freequantity),0,freequantity)+iif(isnull(repqty),0,repqty)) as temp from saledetail where invno in (select sale.invno from sale where invdate between #" + Format(finst, "MM\/dd\/yyyy") + "# and #" + Format(cda, "MM\/dd\/yyyy") + "#) and pno1 = " + RTrim(LTrim(Str(pco))) + " and godownname='" + gname + "'", adccn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(mors.Fields("Temp").Value) = True Then
        Else
            mbtm = mbtm - mors.Fields("Temp").Value
        End If
        'sample
        mors = Nothing
        mors = New Recordset
        ' Samples, like transfers in and out, are subtracted only for headers flagged
        ' postinginreport.
        mors.Open("select sum(quantity+iif(isnull(freequantity),0,freequantity)+iif(isnull(repqty),0,repqty)) as temp from sampledetail where invno in (select sample.invno from sample where ((invdate between #" + Format(finst, "MM\/dd\/yyyy") + "# and #" + Format(cda, "MM\/dd\/yyyy") + "#) and postinginreport=true) and pno1 = " + RTrim(LTrim(Str(pco))) + ") and godownname='" + gname + "'", adccn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(mors.Fields("Temp").Value) = True Then
        Else
            mbtm = mbtm - mors.Fields("Temp").Value
        End If
        'transferout
        mors = Nothing
        mors = New Recordset
        mors.Open("select sum(quantity+iif(isnull(freequantity),0,freequantity)+iif(isnull(repqty),0,repqty)) as temp from transferoutdetail where invno in (select transferout.invno from transferout where ((invdate between #" + Format(finst, "MM\/dd\/yyyy") + "# and #" + Format(cda, "MM\/dd\/yyyy") + "#) and postinginreport=true) and pno1 = " + RTrim(LTrim(Str(pco))) + ") and godownname='" + gname + "'", adccn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(mors.Fields("Temp").Value) = True Then
        Else
            mbtm = mbtm - mors.Fields("Temp").Value
        End If
        'debitnote fresh
        mors = Nothing
        mors = New Recordset
        ' Debit-note lines with status 'F' leave stock, the mirror of the credit-note step that
        ' adds them.
        mors.Open("select sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as temp from debitdetail where (creditno in (select debit.creditno from debit where creditdate between #" + Format(finst, "MM\/dd\/yyyy") + "# and #" + Format(cda, "MM\/dd\/yyyy") + "#) and (status='F' and pno1=" + RTrim(LTrim(Str(pco))) + ")) and godownname='" + gname + "'", adccn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(mors.Fields("Temp").Value) = True Then
        Else
            mbtm = mbtm - mors.Fields("Temp").Value
        End If
        'breakage
        mors = Nothing
        mors = New Recordset
        ' Breakage and the shortage step below each remove quantity plus free quantity, dated by
        ' their own header's invdate.
        mors.Open("select sum(quantity+iif(isnull(freequantity),0,freequantity)) as temp from breakagedetail where invno in (select breakage.invno from breakage where ((invdate between #" + Format(finst, "MM\/dd\/yyyy") + "# and #" + Format(cda, "MM\/dd\/yyyy") + "#)) and pno1 = " + RTrim(LTrim(Str(pco))) + ") and godownname='" + gname + "'", adccn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(mors.Fields("Temp").Value) = True Then
        Else
            mbtm = mbtm - mors.Fields("Temp").Value
        End If
        'shortage
        mors = Nothing
        mors = New Recordset
        mors.Open("select sum(quantity+iif(isnull(freequantity),0,freequantity)) as temp from shortagedetail where invno in (select shortage.invno from shortage where ((invdate between #" + Format(finst, "MM\/dd\/yyyy") + "# and #" + Format(cda, "MM\/dd\/yyyy") + "#)) and pno1 = " + RTrim(LTrim(Str(pco))) + ") and godownname='" + gname + "'", adccn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(mors.Fields("Temp").Value) = True Then
        Else
            mbtm = mbtm - mors.Fields("Temp").Value
        End If
        'replacein fresh
        mors = Nothing
        mors = New Recordset
        ' Replace-in lines with status 'F' come back into stock, and the replace-out step below
        ' takes quantity out.
        mors.Open("select sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as temp from replaceindetail where (creditno in (select replacein.creditno from replacein where creditdate between #" + Format(finst, "MM\/dd\/yyyy") + "# and #" + Format(cda, "MM\/dd\/yyyy") + "#) and (status='F' and pno1=" + RTrim(LTrim(Str(pco))) + ")) and godownname='" + gname + "'", adccn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(mors.Fields("Temp").Value) = True Then
        Else
            mbtm = mbtm + mors.Fields("Temp").Value
        End If
        'replacein out
        mors = Nothing
        mors = New Recordset
        mors.Open("select sum(quantity+iif(isnull(freequantity),0,freequantity)) as temp from replaceoutdetail where invno in (select replaceout.invno from replaceout where invdate between #" + Format(finst, "MM\/dd\/yyyy") + "# and #" + Format(cda, "MM\/dd\/yyyy") + "#) and pno1 = " + RTrim(LTrim(Str(pco))) + " and godownname='" + gname + "'", adccn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(mors.Fields("Temp").Value) = True Then
        Else
            mbtm = mbtm - mors.Fields("Temp").Value
        End If
        'release
        mors = Nothing
        mors = New Recordset
        ' Released quantity is added back, the counterpart of the hold subtraction earlier.
        mors.Open("select sum(quantity+iif(isnull(freequantity),0,freequantity)) as temp from releasedetail where invno in (select release.invno from release where invdate between #" + Format(finst, "MM\/dd\/yyyy") + "# and #" + Format(cda, "MM\/dd\/yyyy") + "#) and pno1 = " + RTrim(LTrim(Str(pco))) + " and godownname='" + gname + "'", adccn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(mors.Fields("Temp").Value) = True Then
        Else
            mbtm = mbtm + mors.Fields("Temp").Value
        End If
        'pack
        mors = Nothing
        mors = New Recordset
        ' Pack subtracts its quantities less convqty; for quantity 10, free 2, repqty 0 and
        ' convqty 4 a line removes 8.
        mors.Open("select sum(quantity+iif(isnull(freequantity),0,freequantity)+iif(isnull(repqty),0,repqty)-convqty) as temp from packdetail where invno in (select pack.invno from pack where invdate between #" + Format(finst, "MM\/dd\/yyyy") + "# and #" + Format(cda, "MM\/dd\/yyyy") + "#) and pno1 = " + RTrim(LTrim(Str(pco))) + " and godownname='" + gname + "'", adccn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(mors.Fields("Temp").Value) = True Then
        Else
            mbtm = mbtm - mors.Fields("Temp").Value
        End If
        'challan
        mors = Nothing
        mors = New Recordset
        ' Challan adds billed quantity less convqty; for qtybilled 6 and convqty 2 a line adds 4.
        mors.Open("select sum(qtybilled-convqty) as temp from challandetail where sno in (select challan.sno from challan where sdate between #" + Format(finst, "MM\/dd\/yyyy") + "# and #" + Format(cda, "MM\/dd\/yyyy") + "#) and pno1 = " + RTrim(LTrim(Str(pco))) + " and godownname='" + gname + "'", adccn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(mors.Fields("Temp").Value) = True Then
        Else
            mbtm = mbtm + mors.Fields("Temp").Value
        End If
        'salesreturn fresh
        mors = Nothing
        mors = New Recordset
        ' Sales-return lines with status 'F' are added; the date window applies to the sale whose
        ' invno matches the return's creditno, not to a return date.
        mors.Open("select sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as temp from salesreturndetail where (creditno in (select sale.invno from sale where invdate between #" + Format(finst, "MM\/dd\/yyyy") + "# and #" + Format(cda, "MM\/dd\/yyyy") + "#) and (status='F' and pno1=" + RTrim(LTrim(Str(pco))) + ")) and godownname='" + gname + "'", adccn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(mors.Fields("Temp").Value) = True Then
        Else
            mbtm = mbtm + mors.Fields("Temp").Value
        End If
        'transferoutreturn fresh
        mors = Nothing
        mors = New Recordset
        ' Transfer-out returns follow the same rule, keyed to the transfer-out invno and dated by
        ' that transfer's invdate.
        mors.Open("select sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as temp from toutreturndetail where (creditno in (select transferout.invno from transferout where invdate between #" + Format(finst, "MM\/dd\/yyyy") + "# and #" + Format(cda, "MM\/dd\/yyyy") + "#) and (status='F' and pno1=" + RTrim(LTrim(Str(pco))) + ")) and godownname='" + gname + "'", adccn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(mors.Fields("Temp").Value) = True Then
        Else
            mbtm = mbtm + mors.Fields("Temp").Value
        End If
        'stockeat-gino1
        If IsNothing(mors) = False Then
            ' mors is closed here because the remaining queries use mors2 and mors1 instead.
            If mors.State = 1 Then mors.Close()
            mors = Nothing
        End If
        mors2 = Nothing
        mors2 = New Recordset
        ' Stock transfers whose source godown is this one take quantity away; moving 5 units from
        ' godown A to B lowers A's total by 5 here.
        mors2.Open("select sum(quantity) as temp from stocktransfer where (sdate between #" + Format(finst, "MM\/dd\/yyyy") + "# and #" + Format(cda, "MM\/dd\/yyyy") + "# and fromgno='" + gname + "' and pno1=" + LTrim(RTrim(Str(pco))) + ")", adccn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(mors2.Fields("Temp").Value) = True Then
        Else
            mbtm = mbtm - mors2.Fields("Temp").Value
        End If


        ' Releasing mors2 right after use keeps at most one transfer recordset open on the
        ' connection.
        If IsNothing(mors2) = False Then
            If mors2.State = 1 Then mors2.Close()
            mors2 = Nothing
        End If

        'stockeat-geino2
        mors1 = Nothing
        mors1 = New Recordset
        ' Transfers whose target godown is this one add quantity, so the 5 units moved from A
        ' raise B's total by 5.
        mors1.Open("select sum(quantity) as temp from stocktransfer where (sdate between #" + Format(finst, "MM\/dd\/yyyy") + "# and #" + Format(cda, "MM\/dd\/yyyy") + "# and togno='" + gname + "' and pno1=" + LTrim(RTrim(Str(pco))) + ")", adccn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If IsDBNull(mors1.Fields("Temp").Value) = True Then
        Else
            mbtm = mbtm + mors1.Fields("Temp").Value
        End If
        If IsNothing(mors1) = False Then
            If mors1.State = 1 Then mors1.Close()
            mors1 = Nothing
        End If
        ' The connection is closed only if it is still open, so a failed open earlier does not
        ' raise another error here.
        If adccn.State = 1 Then adccn.Close()
        ' The result is opening stock plus inward and minus outward movements from finst through
        ' cda.
        ReturnOpeningStockGodown = mbtm

    End Function

    '==============================================================================================

End Class
