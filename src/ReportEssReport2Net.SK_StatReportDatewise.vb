' Builds a record statistics grid for a form over a date range. One Jet SQL SELECT is built for
' each entry table, all of them are combined with UNION into one query, and the resulting
' recordset is bound to the form's MSHFlexGrid. Each branch returns one row: a sort letter, a
' label, the count of records dated inside the range, a last entry date, and the count of every
' record in that table. The string dates go into the SQL, while the Date parameters are used only
' for the captions. After the grid is bound, its columns are relabelled, a user log entry is
' written, and the progress form and the connection are closed.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Math
Imports VB = Microsoft.VisualBasic
Partial Public Class ReportEssReport2Net
	
	
	''' <summary>
	''' myform is late bound under Option Strict Off, so it must expose Label3, MSHFlexGrid1 and
	''' Text at run time. p_Dt1 and p_Dt2 must be date text that Jet accepts between # signs;
	''' LoginOperator is passed only to WriteUserlog.
	''' </summary>
	Public Sub SK_StatReportDatewise(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal LoginOperator As String)
		
		' A failing statement raises nothing to the caller; execution simply continues with the
		' next line, so every later step runs even after an earlier one has failed.
		On Error Resume Next
		
		
		Dim g As New clsPmsErrorLog
		Dim con As New ADODB.Connection
		con.Open(constring)
		
		Dim noofrecord As Integer
		Dim CntrID As Integer
		Dim Title As String
		Dim c As Long
		Dim rs As New ADODB.Recordset
		' Rebuilds the caption font with the same name and size, changing only the style to bold.
		myform.Label3.Font = New Font(myform.Label3.Font.name.ToString(), CSng(myform.Label3.Font.size), FontStyle.Bold)
		' cdt1 and cdt2 are shown as day, month and a two-digit year, independent of the string
		' dates used in the query.
		myform.Label3.Text = "Record Statistics Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
		myform.Text = "|| Record Statistics Accounts Special ||"
		
		' the dates are placed between # delimiters, so a # inside them must not end the literal
		p_Dt1 = Replace(p_Dt1, "#", "")
		p_Dt2 = Replace(p_Dt2, "#", "")
		
		Dim sqlsale As String
		' This unfiltered count becomes a scalar subquery, so Totalentry counts the whole table
		' regardless of the range.
		sqlsale = "Select count(Sale.Invno) From Sale"
		
		Dim strsql As String
		
		' Every single-table branch follows this shape. For example, 120 Sale rows in total with
		' 15 dated in the range gives the row A, SALE, 15, last date, 120. Last takes the date
		' from the final row Jet reads in the range, not the largest date, and returns Null when
		' no row matches.
		strsql = "Select 'A' As Type1,'SALE' As Type ,count(Sale.Invno) As BDNEntry,Last(format(Sale.Invdate,'dd/MM/yy')) As Lastentrydate, (" & sqlsale & ") As Totalentry " & "From Sale Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
		
		
		Dim sqltransferout As String
		sqltransferout = "Select count(Transferout.Invno) From Transferout"
		
		Dim strsql2 As String 'TRANSFER OUT
		strsql2 = "Select 'B' As Type1,'TRANSFER OUT' As Type,count(Transferout.Invno) As BDNEntry,Last(format(Transferout.Invdate,'dd/MM/yy')) As Lastentrydate, (" & sqltransferout & ") As Totalentry " & "From Transferout Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
		
		Dim sqlpurchase As String
		sqlpurchase = "Select count(Purchase.Sno) From Purchase"
		
		Dim strsql3 As String 'purchase
		strsql3 = "Select 'C' As Type1,'PURCHASE' As Type,count(Purchase.Sno) As BDNEntry,Last(format(Purchase.Sdate,'dd/MM/yy')) As Lastentrydate, (" & sqlpurchase & ") As Totalentry " & "From PURCHASE Where Purchase.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
		
		
		Dim sqltransferin As String
		sqltransferin = "Select count(TransferIn.Sno) From TransferIn"
		
		Dim strsql4 As String 'TRANSFER IN
		strsql4 = "Select 'D' As Type1,'TRANSFER IN' As Type,count(TransferIn.Sno) As BDNEntry,Last(format(TransferIn.Sdate,'dd/MM/yy')) As Lastentrydate, (" & sqltransferin & ") As Totalentry " & "From TransferIn Where TransferIn.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
		
		Dim sqlcredit As String
		sqlcredit = "Select count(Credit.Creditno) From Credit"
		
		Dim strsql5 As String ' Credit
		' The letter, not the position in the UNION, sets the display order, so CREDIT ('J')
		' appears after MULTI VOUCHER ('I') even though it is built fifth.
		strsql5 = "Select 'J' As Type1,'CREDIT' As Type,count(Credit.Creditno) As BDNEntry,Last(format(Credit.Creditdate,'dd/MM/yy')) As Lastentrydate, (" & sqlcredit & ") As Totalentry " & "From Credit Where Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
		
		
		Dim sqlDebit As String
		sqlDebit = "Select count(Debit.Creditno) From Debit"
		
		Dim strsql6 As String 'debit
		strsql6 = "Select 'K' As Type1,'DEBIT' As Type,count(Debit.Creditno) As BDNEntry,Last(format(Debit.Creditdate,'dd/MM/yy')) As Lastentrydate, (" & sqlDebit & ") As Totalentry " & "From Debit Where Debit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
		
		
		Dim sqlsample As String
		sqlsample = "Select count(Sample.Invno) From Sample"
		
		Dim strsql7 As String 'sample
		strsql7 = "Select 'E' As Type1,'SAMPLE' As Type,count(Sample.Invno) As BDNEntry,Last(format(Sample.Invdate,'dd/MM/yy')) As Lastentrydate, (" & sqlsample & ") As Totalentry " & "From Sample Where Sample.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
		
		
		' this should be money
		Dim sqlmoney As String
		Dim sqlmoney_bdnentry As String
		sqlmoney = "Select count([Money].Mno) From [Money]"
		' Lists the voucher numbers of detail lines dated inside the range; it is used below as an
		' IN filter on the header-to-detail join.
		sqlmoney_bdnentry = "Select Mno From moneydetail Where Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
		
		
		Dim sqlstrsql8_bdnentry As String
		' BDNEntry for MONEY counts header rows by their own Mdate, not detail lines, so three
		' in-range headers give 3 however many detail lines they have.
		sqlstrsql8_bdnentry = "Select count(Mno) From [Money] Where Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
		
		Dim strsql8 As String 'MONEY
		' Only aggregates and scalar subqueries are selected, so this branch yields exactly one
		' row. Lastentrydate comes from the detail lines that pass the IN filter.
		strsql8 = "Select 'F' As Type1,'MONEY' As Type,(" & sqlstrsql8_bdnentry & ") As BDNEntry,Last(format(Moneydetail.Mdate,'dd/MM/yy')) As Lastentrydate, (" & sqlmoney & ") As Totalentry  " & "From [Money] INNER Join Moneydetail On [Money].Mno = Moneydetail.Mno Where Moneydetail.Mno In (" & sqlmoney_bdnentry & ")"
		
		
		
		Dim sqlvoucher As String
		Dim sqlvoucher_bdnentry As String
		
		sqlvoucher = "Select count(Voucher.Mno) From Voucher"
		sqlvoucher_bdnentry = "Select Mno From Voucherdetail Where Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
		
		
		Dim sqlcstrsql9_bdnentry As String
		sqlcstrsql9_bdnentry = "Select count(Mno) From Voucher Where Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
		
		'VOUCHER
		Dim strsql9 As String
		' Uses the same header/detail pattern as MONEY: header count in range, last detail date,
		' and all headers for Totalentry.
		strsql9 = "Select 'G' As Type1,'VOUCHER' As Type,(" & sqlcstrsql9_bdnentry & ") As BDNEntry,Last(format(Voucherdetail.Mdate,'dd/MM/yy')) As Lastentrydate, (" & sqlvoucher & ") As Totalentry From Voucher " & "Inner Join Voucherdetail On Voucher.Mno = Voucherdetail.Mno Where Voucherdetail.Mno In (" & sqlvoucher_bdnentry & ")"
		
		
		'JOURNAL
		Dim sqljournal As String
		sqljournal = "Select count(Journal.Mno) From Journal"
		
		Dim sqljournal_bdnentry As String = "Select Mno From Journaldetail Where Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
		
		
		Dim sqlstrsql10_bdnentry As String
		sqlstrsql10_bdnentry = "Select count(Mno) From Journal Where Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
		
		Dim strsql10 As String
		' JOURNAL repeats the MONEY pattern over Journal and Journaldetail.
		strsql10 = "Select 'H' As Type1,'JOURNAL' As Type,(" & sqlstrsql10_bdnentry & ") As BDNEntry,Last(format(Journaldetail.Mdate,'dd/MM/yy')) As Lastentrydate, (" & sqljournal & ") As Totalentry" & " From Journal INNER Join Journaldetail On Journal.Mno = Journaldetail.Mno Where Journaldetail.Mno In (" & sqljournal_bdnentry & ")"
		
		'multi vouchar
		Dim sqlmjournal As String
		sqlmjournal = "Select count(Mjournal.Mno) From Mjournal"
		
		Dim sqlmjournal_bdnentry As String = "Select Mno From Mjournaldetail Where Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
		
		
		
		Dim sqlstrsql11_bdnentry As String
		sqlstrsql11_bdnentry = "Select count(Mno) From Mjournal Where Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
		
		Dim strsql11 As String
		' MULTI VOUCHER repeats the pattern over Mjournal and Mjournaldetail.
		strsql11 = "Select 'I' As Type1,'MULTI VOUCHER' As Type,(" & sqlstrsql11_bdnentry & ") As BDNEntry,Last(format(Mjournaldetail.Mdate,'dd/MM/yy')) As Lastentrydate, (" & sqlmjournal & ") As Totalentry" & " From Mjournal INNER Join Mjournaldetail On Mjournal.Mno = Mjournaldetail.Mno Where Mjournaldetail.Mno In (" & sqlmjournal_bdnentry & ")"
		
		
		Dim sqlBreakage As String
		sqlBreakage = "Select count(Breakage.Invno) From Breakage"
		
		Dim strsql16 As String 'Breakage
		' Breakage, hold, Pack, Quotation, Release, Shortage, Surplus and Replaceout all use
		' Invno/Invdate, like Sale.
		strsql16 = "Select 'T' As Type1,'STOCK BREAKAGE/EXPIRY' As Type ,count(Breakage.Invno) As BDNEntry,Last(format(Breakage.Invdate,'dd/MM/yy')) As Lastentrydate, (" & sqlBreakage & ") As Totalentry " & "From Breakage Where Breakage.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
		
		
		Dim sqlhold As String
		sqlhold = "Select count(hold.Invno) From hold"
		
		Dim strsqlhold As String 'hold
		strsqlhold = "Select 'V' As Type1,'STOCK HOLD' As Type ,count(hold.Invno) As BDNEntry,Last(format(hold.Invdate,'dd/MM/yy')) As Lastentrydate, (" & sqlhold & ") As Totalentry " & "From hold Where hold.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
		
		
		Dim sqlPacking As String
		sqlPacking = "Select count(Pack.Invno) From Pack"
		
		Dim strsql15 As String 'PACKING
		strsql15 = "Select 'L' As Type1,'PACKING SLIP' As Type ,count(Pack.Invno) As BDNEntry,Last(format(Pack.Invdate,'dd/MM/yy')) As Lastentrydate, (" & sqlPacking & ") As Totalentry " & "From Pack Where Pack.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
		
		Dim sqlQuotation As String
		sqlQuotation = "Select count(Quotation.Invno) From Quotation"
		
		Dim strsql14 As String 'QUOTATION
		strsql14 = "Select 'U' As Type1,'QUOTATION' As Type ,count(Quotation.Invno) As BDNEntry,Last(format(Quotation.Invdate,'dd/MM/yy')) As Lastentrydate, (" & sqlQuotation & ") As Totalentry " & "From Quotation Where Quotation.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
		
		
		Dim sqlRelease As String
		sqlRelease = "Select count(Release.Invno) From Release"
		
		Dim strsql17 As String 'stock release
		strsql17 = "Select 'W' As Type1,'STOCK RELEASE' As Type ,count(Release.Invno) As BDNEntry,Last(format(Release.Invdate,'dd/MM/yy')) As Lastentrydate, (" & sqlRelease & ") As Totalentry " & "From Release Where Release.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
		
		Dim sqlShortage As String
		sqlShortage = "Select count(Shortage.Invno) From Shortage"
		
		Dim strsql18 As String 'STOCK SHORTAGE
		strsql18 = "Select 'R' As Type1,'STOCK SHORTAGE' As Type ,count(Shortage.Invno) As BDNEntry,Last(format(Shortage.Invdate,'dd/MM/yy')) As Lastentrydate, (" & sqlShortage & ") As Totalentry " & "From Shortage Where Shortage.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
		
		Dim sqlSurplus As String
		sqlSurplus = "Select count(Surplus.Invno) From Surplus"
		
		Dim strsql19 As String 'STOCK SURPLUS
		strsql19 = "Select 'S' As Type1,'STOCK SURPLUS' As Type ,count(Surplus.Invno) As BDNEntry,Last(format(Surplus.Invdate,'dd/MM/yy')) As Lastentrydate, (" & sqlSurplus & ") As Totalentry " & "From Surplus Where Surplus.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
		
		Dim sqlReplaceout As String
		sqlReplaceout = "Select count(Replaceout.Invno) From Replaceout"
		
		Dim strsql22 As String 'REPLACE OUT
		strsql22 = "Select 'Q' As Type1,'REPLACE OUT' As Type ,count(Replaceout.Invno) As BDNEntry,Last(format(Replaceout.Invdate,'dd/MM/yy')) As Lastentrydate, (" & sqlReplaceout & ") As Totalentry " & "From Replaceout Where Replaceout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
		
		
		Dim sqlReplacein As String
		sqlReplacein = "Select count(Replacein.Creditno) From Replacein"
		
		Dim strsql21 As String ' REPLACE IN
		' Replacein counts Creditno and filters on Creditdate, like Credit and Debit.
		strsql21 = "Select 'P' As Type1,'REPLACE IN' As Type,count(Replacein.Creditno) As BDNEntry,Last(format(Replacein.Creditdate,'dd/MM/yy')) As Lastentrydate, (" & sqlReplacein & ") As Totalentry " & "From Replacein Where Replacein.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
		
		
		Dim sqlPCHALLAN As String
		sqlPCHALLAN = "Select count(Challan.Sno) From Challan"
		
		Dim strsql20 As String 'purchase challan
		' Challan, like Purchase and TransferIn, uses Sno with Sdate.
		strsql20 = "Select 'N' As Type1,'PURCHASE CHALLAN' As Type,count(Challan.Sno) As BDNEntry,Last(format(Challan.Sdate,'dd/MM/yy')) As Lastentrydate, (" & sqlPCHALLAN & ") As Totalentry " & "From Challan Where Challan.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
		
		Dim sqlCompanyorder As String
		sqlCompanyorder = "Select count(Companyorder.Sno) From Companyorder"
		
		Dim strsql23 As String 'order form
		' Both order tables filter on a column named date.
		strsql23 = "Select 'O' As Type1,'ORDER FORM' As Type,count(Companyorder.Sno) As BDNEntry,Last(format(Companyorder.date,'dd/MM/yy')) As Lastentrydate, (" & sqlCompanyorder & ") As Totalentry " & "From Companyorder Where Companyorder.date Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
		
		Dim sqlOrderin As String
		sqlOrderin = "Select count(Orderin.Sno) From Orderin"
		
		Dim strsql24 As String 'order in
		strsql24 = "Select 'M' As Type1,'ORDER IN' As Type,count(Orderin.Sno) As BDNEntry,Last(format(Orderin.date,'dd/MM/yy')) As Lastentrydate, (" & sqlOrderin & ") As Totalentry " & "From Orderin Where Orderin.date Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
		
		
		
		Dim primarystrsql As String
		' The 23 branches have matching columns, and each carries a distinct Type1 letter, so
		' UNION's duplicate removal drops nothing. The single Order By applies to the whole union
		' and sorts the rows by letter, A through W.
		primarystrsql = strsql & " UNION " & strsql2 & " UNION " & strsql3 & " UNION " & strsql4 & " UNION " & strsql5 & " UNION " & strsql6 & " UNION " & strsql7 & " UNION " & strsql8 & " UNION  " & strsql9 & " UNION  " & strsql10 & " UNION " & strsql11 & " UNION " & strsql16 & " UNION " & strsqlhold & " UNION " & strsql15 & " UNION " & strsql14 & " UNION " & strsql17 & " UNION " & strsql18 & " UNION " & strsql19 & " UNION " & strsql22 & " UNION " & strsql21 & " UNION " & strsql20 & " UNION " & strsql23 & " UNION " & strsql24 & " Order By Type1"
		
		With myform
			.MSHFlexGrid1.Clear()
			' FixedRows = 1 needs at least one row beyond the header, so the grid is reset to two
			' rows and four columns before binding.
			.MSHFlexGrid1.Rows = 2
			
			.MSHFlexGrid1.set_Cols(4)
			.MSHFlexGrid1.FixedRows = 1
		End With
		rs = Nothing
		' A fresh Recordset is created for the query. It is opened with a static cursor so that
		' RecordCount below returns the real row count.
		rs = New ADODB.Recordset
		'open the filter using recordset object
		rs.Open(primarystrsql, con, ADODB.CursorTypeEnum.adOpenStatic)
		
		noofrecord = rs.RecordCount()
		' For a non-empty recordset this is the current record's position, which is 1 right after
		' opening; c carries that value to the test below.
		CntrID = rs.AbsolutePosition
		c = CntrID
		Title = "Record Statics Accounts Special From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
		
		Dim h1 As Integer
		Dim h2 As String
		' The progress form opens only when c is 1. Otherwise the status check runs, and when it
		' returns True the method closes the progress handle and the connection and leaves.
		If (Val(c) = 1) Then
			' open processing form
			h1 = pmsSetProcess("Please Wait !!! Preparing Report.....", Title)
		Else
			If pmsProcessStatus(h1, "") Then pmsCloseProcess(h1) : con.Close() : Exit Sub
		End If
		
		h2 = "Gathering Information....."
		
		' Binding is skipped for an empty result, so the grid keeps the blank two-row layout set
		' above.
		If noofrecord > 0 Then
			'set flax1.recordset from the filters
			myform.MSHFlexGrid1.Recordset = rs
		End If
		' close the recordset
		If Not IsNothing(rs) Then
			' The state check avoids calling Close on a recordset that never opened.
			If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
			rs = Nothing
		End If
		
		
		
		With myform
			' The five query fields produce five columns. Moving column 0 (Type1, the sort letter)
			' to the end and cutting the grid to four columns hides that letter, leaving Type,
			' BDNEntry, Lastentrydate and Totalentry under the headings set below.
			If myform.MSHFlexGrid1.get_Cols() = 5 Then
				myform.MSHFlexGrid1.set_ColPosition(0, myform.MSHFlexGrid1.get_Cols() - 1)
				myform.MSHFlexGrid1.set_Cols(4)
			End If
			' Header text, width and alignment are set per column. Only the total column is right
			' aligned; the other three are left aligned.
			.MSHFlexGrid1.set_TextMatrix(0, 0, "ENTRY TYPE")
			.MSHFlexGrid1.set_ColWidth(0, 3000)
			.MSHFlexGrid1.set_ColAlignment(0, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)
			.MSHFlexGrid1.set_ColAlignmentFixed(0, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)
			.MSHFlexGrid1.set_TextMatrix(0, 1, "NO OF ENTRIES")
			.MSHFlexGrid1.set_ColWidth(1, 1700)
			.MSHFlexGrid1.set_ColAlignment(1, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)
			.MSHFlexGrid1.set_ColAlignmentFixed(1, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)
			.MSHFlexGrid1.set_TextMatrix(0, 2, "LAST ENTRY DATE")
			.MSHFlexGrid1.set_ColWidth(2, 1900)
			.MSHFlexGrid1.set_ColAlignment(2, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)
			.MSHFlexGrid1.set_ColAlignmentFixed(2, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)
			.MSHFlexGrid1.set_TextMatrix(0, 3, "TOTAL ENTRIES")
			.MSHFlexGrid1.set_ColWidth(3, 1700)
			.MSHFlexGrid1.set_ColAlignment(3, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
			.MSHFlexGrid1.set_ColAlignmentFixed(3, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
			
			' Adds one extra row after the bound data.
			.MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
			
		End With
		
		
		' Only the first 200 characters of the caption are logged, together with the form title
		' and the operator.
		WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
		pmsCloseProcess(h1)
		
		' myform is passed ByVal, so this clears only the local reference; the caller's form is
		' unaffected.
		myform = Nothing
		con.Close()
		rs = Nothing
		' Forces a garbage collection after the ADODB objects have been released.
		GC.Collect()
		
	End Sub
End Class
