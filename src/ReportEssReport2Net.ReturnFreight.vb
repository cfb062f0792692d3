' Computes a signed freight and ledger balance for one party code over a date range by running
' ADODB SUM queries against the company database named by the connection string. The DC argument
' picks the side. With 2 it sums credit amounts and one sign of each freight column; with 1 it
' sums debit amounts and the opposite signs, so one call fills only one half of the working totals
' and the other half stays zero. Each sum is rounded to two decimals. The debit, purchase,
' transfer-in and credit terms are added, and the credit-side ledger, sale, wholesale,
' transfer-out and debit-note terms are subtracted. The net is returned as a two-decimal string,
' and the connection is opened and closed inside the one call.
Option Strict Off
Option Explicit On

Imports System.Drawing.Printing
Imports System.Data.Odbc
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports System.Math
Imports MSHierarchicalFlexGridLib
Partial Public Class ReportEssReport2Net

	''' <summary>
	''' acc is matched against party.pcode and the detail tables' pcode, cdtt to cdtt2 is an
	''' inclusive BETWEEN range, and DC selects the side. Returns Nothing when no party row matches,
	''' a numeric 0 when the company year starts after cdtt, and otherwise a formatted string.
	''' </summary>
	Public Function ReturnFreight(ByVal constring As String, ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, ByVal DC As Object) As Object
		' With Resume Next a failing query or field read does not stop the function; the failed
		' statement is skipped and execution carries on toward cleanup and the return.
		On Error Resume Next
		Dim ers As New clsPmsErrorLog
		Dim CompanyConnection As New ADODB.Connection
		' The connection is closed on each exit path below, including both early exits.
		CompanyConnection.Open(constring)

		Dim Sdate, Sdate2, edate As Date
		Dim lastdate As Date

		Dim cmon, BillTot, cashtot, CNTot, stot, VTot, MTot, jtot, jointot, ftot, mftot, Freighttot, vtot2, mtot2, jtot2, jointot2, ftot2, mftot3, RecTot, PayTot As Double
		Dim cmpdir, fstring As String
		Dim rsccode, rsparty, rsBill, rscash, rsCN, rsV, rsM, rsJ, rsFT, rsCharge, rsmr, rsP, rsFooter, rsMJ, rsCredit, rsDebit As New ADODB.Recordset
		Dim rscompany As New ADODB.Recordset
		Dim a, p, b, cb, q, cc, cd, ce, cf, cg, ch, ci, cj, ck, g As Double

		cb = 0
		cc = 0
		cd = 0
		ce = 0
		cf = 0
		ch = 0
		ci = 0
		cj = 0
		stot = 0
		jtot = 0
		mftot = 0
		Freighttot = 0
		RecTot = 0
		PayTot = 0
		' Cursor type 3 is a static cursor and lock type -1 is unspecified; a static cursor gives
		' an accurate RecordCount, which the party check relies on.
		rscompany.Open("select * from company", CompanyConnection, 3, -1)
		rsparty.Open("select * from party where party.pcode=" & acc, CompanyConnection, 3, -1)
		' An unknown party code leaves the function without assigning a return value, so the
		' caller receives Nothing rather than a number.
		If rsparty.RecordCount = 0 Then
			rsparty.Close()
			rscompany.Close()
			CompanyConnection.Close()
			Exit Function
		End If
		Dim stockvalue As Double
		edate = cdtt2
		Sdate = rscompany.Fields("yearfrom").Value
		Dim ferror As Boolean
		' The company's yearfrom only gates the call: a range starting before the year start
		' returns mftot, still 0 at this point. Example: yearfrom 1 April and cdtt 15 March
		' returns 0.
		If (Sdate > cdtt) Then
			ReturnFreight = mftot
			rsparty.Close()
			rscompany.Close()
			CompanyConnection.Close()
			Exit Function
		End If
		' From here the queried range is cdtt through cdtt2, not the year start.
		Sdate = cdtt
		Dim freight As String

		' The freight column name used by the sale, purchase, transfer and wholesale queries is
		' set only when acc is 10.
		If acc = 10 Then
			freight = "frieght"
		End If
		If DC = 2 Then
			rsmr = Nothing
			rsmr = New ADODB.Recordset
			' Each date literal is written month first as #MM/dd/yyyy#, whatever the culture.
			rsmr.Open("select sum(moneydetail.cramount) as mfromtot from moneydetail where mno in (select money.mno from money where mdate between #" & VB.Format(Sdate, "MM\/dd\/yyyy") & "# and #" & VB.Format(edate, "MM\/dd\/yyyy") & "#) and pcode = " & LTrim(Str(acc)), CompanyConnection, 3, -1)
			rsV = Nothing
			rsV = New ADODB.Recordset
			rsV.Open("select sum(voucherdetail.cramount) as vfromtot from voucherdetail where mno in (select voucher.mno from voucher where mdate between #" & VB.Format(Sdate, "MM\/dd\/yyyy") & "# and #" & VB.Format(edate, "MM\/dd\/yyyy") & "#) and pcode = " & LTrim(Str(acc)), CompanyConnection, 3, -1)
			rsJ = Nothing
			rsJ = New ADODB.Recordset
			rsJ.Open("select sum(journaldetail.cramount) as vfromtot from journaldetail where mno in (select journal.mno from journal where mdate between #" & VB.Format(Sdate, "MM\/dd\/yyyy") & "# and #" & VB.Format(edate, "MM\/dd\/yyyy") & "#) and pcode = " & LTrim(Str(acc)), CompanyConnection, 3, -1)
			rsFooter = Nothing
			rsFooter = New ADODB.Recordset
			' Unlike the other ledgers, the date filter here reads mdate from footerdetail itself
			' rather than from a separate header table.
			rsFooter.Open("select sum(footerdetail.cramount) as vfromtot from footerdetail where mno in (select footerdetail.mno from footerdetail where mdate between #" & VB.Format(Sdate, "MM\/dd\/yyyy") & "# and #" & VB.Format(edate, "MM\/dd\/yyyy") & "#) and pcode = " & LTrim(Str(acc)), CompanyConnection, 3, -1)

			rsMJ = Nothing
			rsMJ = New ADODB.Recordset
			rsMJ.Open("select sum(mjournaldetail.cramount) as vfromtot from mjournaldetail where mno in (select mjournal.mno from mjournal where mdate between #" & VB.Format(Sdate, "MM\/dd\/yyyy") & "# and #" & VB.Format(edate, "MM\/dd\/yyyy") & "#) and pcode = " & LTrim(Str(acc)), CompanyConnection, 3, -1)

			'... this is for bill total
			rsBill = Nothing
			rsBill = New ADODB.Recordset
			' In this branch sales with freight of zero or more are taken; the DC 1 branch takes
			' the negative ones, so each nonzero row falls on exactly one side.
			rsBill.Open("select sum(sale." & freight & ") as billtot from sale where invdate between #" & VB.Format(Sdate, "MM\/dd\/yyyy") & "# and #" & VB.Format(edate, "MM\/dd\/yyyy") & "# and " & freight & " >=0 ", CompanyConnection, 3, -1)

			rsP = Nothing
			rsP = New ADODB.Recordset
			rsP.Open("select sum(purchase." & freight & ") as billtot from purchase where sdate between #" & VB.Format(Sdate, "MM\/dd\/yyyy") & "# and #" & VB.Format(edate, "MM\/dd\/yyyy") & "# and " & freight & " < 0", CompanyConnection, 3, -1)

			rsCN = Nothing
			rsCN = New ADODB.Recordset
			' postinginaccount = true limits transfers to those posted to accounts; transfer-in,
			' credit and debit queries apply the same condition.
			rsCN.Open("select sum(transferout." & freight & ") as billtot from transferout where invdate between #" & VB.Format(Sdate, "MM\/dd\/yyyy") & "# and #" & VB.Format(edate, "MM\/dd\/yyyy") & "# and " & freight & " >=0 and postinginaccount = true", CompanyConnection, 3, -1)


			rsCharge = Nothing
			rsCharge = New ADODB.Recordset
			rsCharge.Open("select sum(transferin." & freight & ") as billtot from transferin where sdate between #" & VB.Format(Sdate, "MM\/dd\/yyyy") & "# and #" & VB.Format(edate, "MM\/dd\/yyyy") & "# and " & freight & " <0 and postinginaccount = true", CompanyConnection, 3, -1)
			rsFT = Nothing
			rsFT = New ADODB.Recordset
			rsFT.Open("select sum(wholesale." & freight & ") as billtot from wholesale where invdate between #" & VB.Format(Sdate, "MM\/dd\/yyyy") & "# and #" & VB.Format(edate, "MM\/dd\/yyyy") & "# and " & freight & " >=0", CompanyConnection, 3, -1)

			rsCredit = Nothing
			rsCredit = New ADODB.Recordset
			' Credit and debit notes use the fixed columns freight and otheradj rather than the
			' freight variable, and their sums are used only when acc is 10.
			rsCredit.Open("select sum(credit.freight) as purtot from credit where creditdate between #" & VB.Format(Sdate, "MM\/dd\/yyyy") & "# and #" & VB.Format(edate, "MM\/dd\/yyyy") & "# and freight < 0 and postinginaccount = true ", CompanyConnection, 3, -1)

			rsDebit = Nothing
			rsDebit = New ADODB.Recordset
			rsDebit.Open("select sum(debit.otheradj) as purtot from debit where creditdate between #" & VB.Format(Sdate, "MM\/dd\/yyyy") & "# and #" & VB.Format(edate, "MM\/dd\/yyyy") & "# and otheradj > 0 and postinginaccount = true", CompanyConnection, 3, -1)


			' SUM over no matching rows yields NULL, hence the DBNull test. Format rounds to two
			' decimals and the string is converted back to Double under Option Strict Off, so
			' 1234.567 becomes 1234.57.
			If IsDBNull(rsmr.Fields("mfromtot").Value) Then
				q = 0
			Else
				q = VB.Format(rsmr.Fields("mfromtot").Value, "#########0.00")
			End If
			If IsDBNull(rsV.Fields("vfromtot").Value) Then
				ch = 0
			Else
				ch = VB.Format(rsV.Fields("vfromtot").Value, "#########0.00")
			End If
			If IsDBNull(rsJ.Fields("vfromtot").Value) Then
				cc = 0
			Else
				cc = VB.Format(rsJ.Fields("vfromtot").Value, "#########0.00")
			End If
			If IsDBNull(rsFooter.Fields("vfromtot").Value) Then
				cf = 0
			Else
				cf = VB.Format(rsFooter.Fields("vfromtot").Value, "#########0.00")
			End If
			If IsDBNull(rsMJ.Fields("vfromtot").Value) Then
				cg = 0
			Else
				cg = VB.Format(rsMJ.Fields("vfromtot").Value, "#########0.00")
			End If

		ElseIf DC = 1 Then
			' This branch mirrors the DC 2 branch with dramount and the opposite freight signs,
			' filling cb, ci, cd, cj and ce instead of q, ch, cc, cf and cg.
			rsM = Nothing
			rsM = New ADODB.Recordset
			rsM.Open("select sum(moneydetail.dramount) as mtotot from moneydetail where mno in (select money.mno from money where mdate between #" & VB.Format(Sdate, "MM\/dd\/yyyy") & "# and #" & VB.Format(edate, "MM\/dd\/yyyy") & "#) and pcode = " & LTrim(Str(acc)), CompanyConnection, 3, -1)

			rsV = Nothing
			rsV = New ADODB.Recordset
			rsV.Open("select sum(voucherdetail.dramount) as vtotot from voucherdetail where mno in (select voucher.mno from voucher where mdate between #" & VB.Format(Sdate, "MM\/dd\/yyyy") & "# and #" & VB.Format(edate, "MM\/dd\/yyyy") & "#) and pcode = " & LTrim(Str(acc)), CompanyConnection, 3, -1)
			rsJ = Nothing
			rsJ = New ADODB.Recordset
			rsJ.Open("select sum(journaldetail.dramount) as vtotot from journaldetail where mno in (select journal.mno from journal where mdate between #" & VB.Format(Sdate, "MM\/dd\/yyyy") & "# and #" & VB.Format(edate, "MM\/dd\/yyyy") & "#) and pcode = " & LTrim(Str(acc)), CompanyConnection, 3, -1)

			rsFooter = Nothing
			rsFooter = New ADODB.Recordset
			rsFooter.Open("select sum(footerdetail.dramount) as vtotot from footerdetail where mno in (select footerdetail.mno from footerdetail where mdate between #" & VB.Format(Sdate, "MM\/dd\/yyyy") & "# and #" & VB.Format(edate, "MM\/dd\/yyyy") & "#) and pcode = " & LTrim(Str(acc)), CompanyConnection, 3, -1)
			rsMJ = Nothing
			rsMJ = New ADODB.Recordset
			rsMJ.Open("select sum(mjournaldetail.dramount) as vtotot from mjournaldetail where mno in (select mjournal.mno from mjournal where mdate between #" & VB.Format(Sdate, "MM\/dd\/yyyy") & "# and #" & VB.Format(edate, "MM\/dd\/yyyy") & "#) and pcode = " & LTrim(Str(acc)), CompanyConnection, 3, -1)


			rsBill = Nothing
			rsBill = New ADODB.Recordset
			' Only negative sale freight is summed here, so ck is zero or negative in this branch.
			rsBill.Open("select sum(sale." & freight & ") as billtot from sale where invdate between #" & VB.Format(Sdate, "MM\/dd\/yyyy") & "# and #" & VB.Format(edate, "MM\/dd\/yyyy") & "# and " & freight & " < 0 ", CompanyConnection, 3, -1)

			rsP = Nothing
			rsP = New ADODB.Recordset
			rsP.Open("select sum(purchase." & freight & ") as billtot from purchase where sdate between #" & VB.Format(Sdate, "MM\/dd\/yyyy") & "# and #" & VB.Format(edate, "MM\/dd\/yyyy") & "# and " & freight & " > 0 ", CompanyConnection, 3, -1)


			rsCN = Nothing
			rsCN = New ADODB.Recordset
			rsCN.Open("select sum(transferout." & freight & ") as billtot from transferout where invdate between #" & VB.Format(Sdate, "MM\/dd\/yyyy") & "# and #" & VB.Format(edate, "MM\/dd\/yyyy") & "# and " & freight & " < 0 and postinginaccount = true", CompanyConnection, 3, -1)


			rsCharge = Nothing
			rsCharge = New ADODB.Recordset
			rsCharge.Open("select sum(transferin." & freight & ") as billtot from transferin where sdate between #" & VB.Format(Sdate, "MM\/dd\/yyyy") & "# and #" & VB.Format(edate, "MM\/dd\/yyyy") & "# and " & freight & " > 0 and postinginaccount = true", CompanyConnection, 3, -1)

			rsFT = Nothing
			rsFT = New ADODB.Recordset
			rsFT.Open("select sum(wholesale." & freight & ") as billtot from wholesale where invdate between #" & VB.Format(Sdate, "MM\/dd\/yyyy") & "# and #" & VB.Format(edate, "MM\/dd\/yyyy") & "# and " & freight & " < 0", CompanyConnection, 3, -1)


			rsCredit = Nothing
			rsCredit = New ADODB.Recordset
			rsCredit.Open("select sum(credit.freight) as purtot from credit where creditdate between #" & VB.Format(Sdate, "MM\/dd\/yyyy") & "# and #" & VB.Format(edate, "MM\/dd\/yyyy") & "# and freight > 0 and postinginaccount = true", CompanyConnection, 3, -1)

			rsDebit = Nothing
			rsDebit = New ADODB.Recordset
			' otheradj <= 0 is the complement of the > 0 used for DC 2, so rows with zero otheradj
			' are counted in this branch.
			rsDebit.Open("select sum(debit.otheradj) as purtot from debit where creditdate between #" & VB.Format(Sdate, "MM\/dd\/yyyy") & "# and #" & VB.Format(edate, "MM\/dd\/yyyy") & "# and otheradj <= 0 and postinginaccount = true", CompanyConnection, 3, -1)

			' The debit-side money sum is read from rsM, while the credit side uses rsmr.
			If IsDBNull(rsM.Fields("mtotot").Value) Then
				cb = 0
			Else
				cb = VB.Format(rsM.Fields("mtotot").Value, "##########0.00")
			End If
			If IsDBNull(rsV.Fields("vtotot").Value) Then
				ci = 0
			Else
				ci = VB.Format(rsV.Fields("vtotot").Value, "#########0.00")
			End If
			If IsDBNull(rsJ.Fields("vtotot").Value) Then
				cd = 0
			Else
				cd = VB.Format(rsJ.Fields("vtotot").Value, "#########0.00")
			End If
			If IsDBNull(rsFooter.Fields("vtotot").Value) Then
				cj = 0
			Else
				cj = VB.Format(rsFooter.Fields("vtotot").Value, "#########0.00")
			End If
			If IsDBNull(rsMJ.Fields("vtotot").Value) Then
				ce = 0
			Else
				ce = VB.Format(rsMJ.Fields("vtotot").Value, "#########0.00")
			End If
		End If
		' These freight fields are read after either branch, from whichever branch's queries were
		' opened.
		If IsDBNull(rsBill.Fields("billtot").Value) Then
			ck = 0
		Else
			ck = VB.Format(rsBill.Fields("billtot").Value, "#########0.00")
		End If
		If IsDBNull(rsP.Fields("billtot").Value) Then
			p = 0
		Else
			p = VB.Format(rsP.Fields("billtot").Value, "#########0.00")
		End If
		If IsDBNull(rsFT.Fields("billtot").Value) Then
			ftot = 0
		Else
			ftot = VB.Format(rsFT.Fields("billtot").Value, "##########0.00")
		End If
		If IsDBNull(rsCN.Fields("billtot").Value) Then
			VTot = 0
		Else
			VTot = VB.Format(rsCN.Fields("billtot").Value, "#########0.00")
		End If
		If IsDBNull(rsCharge.Fields("billtot").Value) Then
			CNTot = 0
		Else
			CNTot = VB.Format(rsCharge.Fields("billtot").Value, "#########0.00")
		End If
		' OrElse skips the field read for other accounts, forcing the credit and debit note terms
		' to 0 unless acc is 10.
		If acc <> 10 OrElse IsDBNull(rsCredit.Fields("purtot").Value) Then
			MTot = 0
		Else
			MTot = VB.Format(rsCredit.Fields("purtot").Value, "#########0.00")
		End If
		If acc <> 10 OrElse IsDBNull(rsDebit.Fields("purtot").Value) Then
			mftot = 0
		Else
			mftot = VB.Format(rsDebit.Fields("purtot").Value, "##########0.00")
		End If
		' State 1 means open. Each recordset is closed only if open and then set to Nothing to
		' release the COM object.
		If Not IsNothing(rsBill) Then
			If rsBill.State = 1 Then
				rsBill.Close()
			End If
			rsBill = Nothing
		End If
		If Not IsNothing(rsmr) Then
			If rsmr.State = 1 Then
				rsmr.Close()
			End If
			rsmr = Nothing
		End If
		If Not IsNothing(rsM) Then
			If rsM.State = 1 Then
				rsM.Close()
			End If
			rsM = Nothing
		End If
		If Not IsNothing(rsV) Then
			If rsV.State = 1 Then
				rsV.Close()
			End If
			rsV = Nothing
		End If
		If Not IsNothing(rsMJ) Then
			If rsMJ.State = 1 Then
				rsMJ.Close()
			End If
			rsMJ = Nothing
		End If
		If Not IsNothing(rsJ) Then
			If rsJ.State = 1 Then
				rsJ.Close()
			End If
			rsJ = Nothing
		End If
		If Not IsNothing(rsFooter) Then
			If rsFooter.State = 1 Then
				rsFooter.Close()
			End If
			rsFooter = Nothing
		End If
		If Not IsNothing(rsCredit) Then
			If rsCredit.State = 1 Then
				rsCredit.Close()
			End If
			rsCredit = Nothing
		End If
		If Not IsNothing(rsDebit) Then
			If rsDebit.State = 1 Then
				rsDebit.Close()
			End If
			rsDebit = Nothing
		End If
		If Not IsNothing(rsCN) Then
			If rsCN.State = 1 Then
				rsCN.Close()
			End If
			rsCN = Nothing
		End If
		If Not IsNothing(rscompany) Then
			If rscompany.State = 1 Then
				rscompany.Close()
			End If
			rscompany = Nothing
		End If
		If Not IsNothing(rsparty) Then
			If rsparty.State = 1 Then
				rsparty.Close()
			End If
			rsparty = Nothing
		End If
		If Not IsNothing(rsccode) Then
			If rsccode.State = 1 Then
				rsccode.Close()
			End If
			rsccode = Nothing
		End If
		If Not IsNothing(rsFT) Then
			If rsFT.State = 1 Then
				rsFT.Close()
			End If
			rsFT = Nothing
		End If
		RecTot = 0
		PayTot = 0

		' Worked example for DC 1: cb 500, cd 200, p 50 and ck -30 give 500 + 200 + 50 - (-30) =
		' 780, because subtracting a negative sale freight adds it. For DC 2, q 400, ck 120 and p
		' -20 give -20 - 520 = -540.
		stockvalue = Val(cb) + Val(ci) + Val(cd) + Val(cj) + Val(ce) + Val(stot) + Val(BillTot) + Val(p) + Val(CNTot) + Val(MTot) _
									 - (Val(q) + Val(ch) + Val(cc) + Val(cf) + Val(cg) + Val(ck) + Val(ftot) + Val(VTot) + Val(mftot))

		' The connection is closed only if still open, since the early exits already close it on
		' their own paths.
		If CompanyConnection.State = 1 Then
			CompanyConnection.Close()
		End If
		' The normal path returns a String such as "780.00" inside the Object, unlike the Nothing
		' and numeric 0 of the early exits.
		Return VB.Format(stockvalue, "########0.00")
	End Function

End Class
