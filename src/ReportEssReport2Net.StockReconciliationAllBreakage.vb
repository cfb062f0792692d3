Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class ReportEssReport2Net
	
	''' <summary>
	''' Builds the breakage and expiry reconciliation grid on myform for cdt1 to cdt2, one row per
	''' product in pname, pno1 order, then adds a grand-total row. myform is late-bound, so its grid
	''' and labels are resolved at run time. p_Dt1, p_Dt2, RptMenuPath and RptLegend are not read
	''' here.
	''' </summary>
	Public Sub StockReconciliationAllBreakage(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal LoginOperator As String, ByVal RptMenuPath As Object, ByVal RptLegend As Object, Optional ByVal letterformat As Integer = 0, Optional ByVal pmsUseFastMode As Boolean = False)
		' With this handler no error is raised. A failing statement is skipped and the next one
		' runs, so a failed query or field read leaves the affected values at whatever they held
		' before.
		On Error Resume Next

        Dim etsPmsErrLogO As clsPmsErrorLog = New clsPmsErrorLog()
		' One connection, opened from constring, serves every query in this method. It is closed
		' either on the cancel path inside the loop or after the user log is written at the end.
		Dim CN As New ADODB.Connection
        CN.Open(constring)
		' This list mixes per-row figures such as RowDebitAmt and RowCreditAmt, which the loop
		' resets for each product, with grand totals such as TotalOpAmt and TotalBreakQty, which
		' only grow across products and end in the grand-total row.
		Dim closingqty, _
		totalamt, _
		chkstock, _
		Grandclosingamt, _
		Balanceqty, _
		RowDebitAmt, _
		RowCreditAmt, _
		TotalEBamt, _
		Balanceamt, _
		TotalBreakQty, _
		TotalQty, _
		TotalNgDamt, _
		TotalNgDqty, _
		TotalNgCqty, _
		TotalCrExQty, _
		TotalCrBrQty, _
		TotalNgCamt, _
		Checkiter, _
		TotalOpAmt As Double
        Dim sSql As String
        Dim j, i As Integer
        Dim SQS1, SQS2, SQS3, SQS4, SQS5, SQS6, SQS7, SQS8, SQS9, SQS10, SQS11, SQS12 As String
        ' closingamt is the row's closing value and OpAmt its opening value. ms10 is the opening
        ' quantity, and ms5 and ms3 hold the B-status quantity and amount, though ms5 is reused
        ' later for breakage and debit figures.
        Dim closingamt, OpAmt, ms5, ms3, ms10 As Double
        Dim RecPos As Integer
        Dim ProcessMsg As String
        ' These totals are not in the zeroing block below. They start at 0 because Visual Basic
        ' initialises local Double variables to 0 on every call.
        Dim mys1, TotDebBrQty, TotDebAmtA, TotDebQty, Grandclosingqty, TotCrQty, TotDebAmtB, TotDebAmt, TotDebExQty, TotCrAmtB, TotCrAmtA, TotCrAmt, mys2 As Double
        Dim pno As Long
        Dim chksum As Integer
        ' rectstk is the running closing quantity of the current row, built from opening stock,
        ' then credits, then breakage, then debits.
        Dim rectstk, RowCrQty, RowDebQty As Double
        ' ppbl holds the handle returned by pmsSetProcess and is passed to pmsProcessStatus and
        ' pmsCloseProcess. It is set only when letterformat is 0.
        Dim ppbl As Integer
        ' Each recordset is replaced by a fresh Recordset just before it is opened, so the
        ' instances created by As New here are not the ones that hold query results.
        Dim RSpno, RScre, RSdeb, RSbreak, RScreFree, RSrepi, RSrepiFree, RSpurret, RSpurretFree, RSpac, RSpacFree, _
         RStrout, RStroutFree, RSdebNG, RScons, RSReplContin, RSSaleRetContin, RSbreCont, RSTroutCont, RSDebitCont, RSBreakageCont As New ADODB.Recordset

        ' letterformat 0 shows the form and runs the progress window. Any other value hides the
        ' form and skips progress and cancel checks.
        If letterformat = 0 Then

            ' myform is late-bound, so Show, Hide and the grid calls below are resolved at run
            ' time, and a missing member shows up only as a skipped statement under On Error
            ' Resume Next.
            myform.Show()
        Else : myform.Hide()

        End If
        ' A new Font is built from the label's current name and size, so only the style changes to
        ' bold.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
		myform.Text = "Breakage-Expiry, Reconcilation All"
        ' This heading text is also the source of the user log description written at the end.
        myform.Label3.Text = "Breakage-Expiry, Reconcilation All [Without Batch] From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
		
		' All per-row and total counters are zeroed here, before any query runs.
		RowCrQty = 0
		RowDebQty = 0
		TotalOpAmt = 0
		Checkiter = 0
		TotalNgCamt = 0
		TotalCrBrQty = 0
		TotalCrExQty = 0
		TotalNgCqty = 0
		TotalNgDqty = 0
		TotalNgDamt = 0
		TotalQty = 0
		closingqty = 0
		TotalBreakQty = 0
		Balanceamt = 0
		TotalEBamt = 0
		RowCreditAmt = 0
		RowDebitAmt = 0
		Balanceqty = 0
		Grandclosingamt = 0
		chkstock = 0
		totalamt = 0
		
		sSql = "select count(*) as ppno from product"
		RSpno = Nothing
		RSpno = New ADODB.Recordset
		' A static cursor is used for this and every later Open, so RecordCount gives a real count
		' rather than -1.
		RSpno.Open(sSql, CN, ADODB.CursorTypeEnum.adOpenStatic)
		chksum = RSpno.Fields("PPno").Value
		
		' Close is called only when State reports the recordset open, because ADO raises an error
		' when an already closed object is closed. The same guard is used for every recordset
		' released in this method.
		If Not IsNothing(RSpno) Then
			If RSpno.State = ADODB.ObjectStateEnum.adStateOpen Then
				RSpno.Close()
			End If
			RSpno = Nothing
		End If
		
		sSql = "select product.* from product order by pname,pno1"
		RSpno = Nothing
		RSpno = New ADODB.Recordset
		RSpno.Open(sSql, CN, ADODB.CursorTypeEnum.adOpenStatic)
		If RSpno.RecordCount > 0 Then
			RSpno.MoveFirst()
		End If
		
		If Not IsNothing(RSpno) Then
			If RSpno.State = ADODB.ObjectStateEnum.adStateOpen Then
				RSpno.Close()
			End If
			RSpno = Nothing
		End If
		
        ' Slots 1 to 19 hold the headings, and slot 0 is left empty so that the final value of
        ' icol equals the heading count.
        Dim strFld(0 To 50) As String
		' icol starts at 1 and is incremented before each heading after the first, so after the
		' last assignment it equals the number of headings.
		Dim icol As Integer = 1
		Dim sStatus As String
		Dim TotRec, CurRec As Long
		
		' The heading order fixes the column numbers the loop writes to: NO is column 0, PRODUCT
		' NAME 1, PACKING 2, and so on up to CL AMT in column 18.
		strFld(icol) = "NO"
		icol = icol + 1
		strFld(icol) = "PRODUCT NAME"
		icol = icol + 1
        strFld(icol) = "PACKING"
		icol = icol + 1
		strFld(icol) = "OP QTY"
		icol = icol + 1
		strFld(icol) = "OP AMT"
		icol = icol + 1
		strFld(icol) = "CR QTY(BR)"
		icol = icol + 1
		strFld(icol) = "CR QTY(EX)"
		icol = icol + 1
		strFld(icol) = "CREDIT AMT"
		icol = icol + 1
		strFld(icol) = "G EX/BR QTY"
		icol = icol + 1
		strFld(icol) = "G EX/BR AMT"
		icol = icol + 1
		strFld(icol) = "TOTAL QTY"
		icol = icol + 1
		strFld(icol) = "TOTAL AMT"
		icol = icol + 1
		strFld(icol) = "DEB QTY(BR)"
		icol = icol + 1
		strFld(icol) = "DEB QTY(EX)"
		icol = icol + 1
		strFld(icol) = "DEBIT AMT"
		icol = icol + 1
		strFld(icol) = "TOTAL QTY"
		icol = icol + 1
		strFld(icol) = "TOTAL AMT"
		icol = icol + 1
		strFld(icol) = "CL  QTY"
		icol = icol + 1
		strFld(icol) = "CL  AMT"
		
		' Row 0 is the header and products start at row 1. One row is added per product, which
		' leaves room for the blank separator and the total row.
		myform.MSHFlexGrid1.Rows = 4
		
		' icol ends at 19 after filling strFld(1..19), so the grid gets 19 columns (0 to 18). Each
		' header strFld(k) goes to column k - 1.
		myform.MSHFlexGrid1.set_Cols(icol)
		' One fixed row keeps the headings in place while scrolling. FixedRows must stay below
		' Rows, which the four rows set above allow.
		myform.MSHFlexGrid1.fixedRows = 1
		' Each heading strFld(i) goes to row 0, column i - 1.
		For i = 1 To icol
			myform.MSHFlexGrid1.set_TextMatrix(0, i - 1, strFld(i))
		Next 
		
		' icol is reset and reused as a plain column index, counting 0 to 18 across the width
		' calls.
		icol = 0
		' Widths are in twips. The product name column is the widest.
		myform.MSHFlexGrid1.set_ColWidth(icol, 900)
		icol = icol + 1
		myform.MSHFlexGrid1.set_ColWidth(icol, 3000)
		icol = icol + 1
		myform.MSHFlexGrid1.set_ColWidth(icol, 1500)
		icol = icol + 1
		myform.MSHFlexGrid1.set_ColWidth(icol, 1500)
		icol = icol + 1
		myform.MSHFlexGrid1.set_ColWidth(icol, 1500)
		icol = icol + 1
		myform.MSHFlexGrid1.set_ColWidth(icol, 1500)
		icol = icol + 1
		myform.MSHFlexGrid1.set_ColWidth(icol, 1500)
		icol = icol + 1
		myform.MSHFlexGrid1.set_ColWidth(icol, 1500)
		icol = icol + 1
		myform.MSHFlexGrid1.set_ColWidth(icol, 1500)
		icol = icol + 1
		myform.MSHFlexGrid1.set_ColWidth(icol, 1500)
		icol = icol + 1
		myform.MSHFlexGrid1.set_ColWidth(icol, 1500)
		icol = icol + 1
		myform.MSHFlexGrid1.set_ColWidth(icol, 1500)
		icol = icol + 1
		myform.MSHFlexGrid1.set_ColWidth(icol, 1500)
		icol = icol + 1
		myform.MSHFlexGrid1.set_ColWidth(icol, 1500)
		icol = icol + 1
		myform.MSHFlexGrid1.set_ColWidth(icol, 1500)
		icol = icol + 1
		myform.MSHFlexGrid1.set_ColWidth(icol, 1500)
		icol = icol + 1
		myform.MSHFlexGrid1.set_ColWidth(icol, 1500)
		icol = icol + 1
		myform.MSHFlexGrid1.set_ColWidth(icol, 1500)
		icol = icol + 1
		myform.MSHFlexGrid1.set_ColWidth(icol, 1500)
		
		' icol is reset again for the alignment calls, which set both the data cells and the fixed
		' header cell of each column.
		icol = 0
		' Alignment 1 is left-centre and 7 is right-centre. Text columns 0 to 2 are left-aligned
		' and numeric columns 3 to 18 are right-aligned.
		myform.MSHFlexGrid1.set_ColAlignment(icol, 1)
		myform.MSHFlexGrid1.set_ColAlignmentfixed(icol, 1)
		
		icol = icol + 1
		myform.MSHFlexGrid1.set_ColAlignment(icol, 1)
		myform.MSHFlexGrid1.set_ColAlignmentfixed(icol, 1)
		
		icol = icol + 1
		myform.MSHFlexGrid1.set_ColAlignment(icol, 1)
		myform.MSHFlexGrid1.set_ColAlignmentfixed(icol, 1)
		
		icol = icol + 1
		myform.MSHFlexGrid1.set_ColAlignment(icol, 7)
		myform.MSHFlexGrid1.set_ColAlignmentfixed(icol, 7)
		
		icol = icol + 1
		myform.MSHFlexGrid1.set_ColAlignment(icol, 7)
		myform.MSHFlexGrid1.set_ColAlignmentfixed(icol, 7)
		
		icol = icol + 1
		myform.MSHFlexGrid1.set_ColAlignment(icol, 7)
		myform.MSHFlexGrid1.set_ColAlignmentfixed(icol, 7)
		
		icol = icol + 1
		myform.MSHFlexGrid1.set_ColAlignment(icol, 7)
		myform.MSHFlexGrid1.set_ColAlignmentfixed(icol, 7)
		
		icol = icol + 1
		myform.MSHFlexGrid1.set_ColAlignment(icol, 7)
		myform.MSHFlexGrid1.set_ColAlignmentfixed(icol, 7)
		
		icol = icol + 1
		myform.MSHFlexGrid1.set_ColAlignment(icol, 7)
		myform.MSHFlexGrid1.set_ColAlignmentfixed(icol, 7)
		
		icol = icol + 1
		myform.MSHFlexGrid1.set_ColAlignment(icol, 7)
		myform.MSHFlexGrid1.set_ColAlignmentfixed(icol, 7)
		
		icol = icol + 1
		myform.MSHFlexGrid1.set_ColAlignment(icol, 7)
		myform.MSHFlexGrid1.set_ColAlignmentfixed(icol, 7)
		
		icol = icol + 1
		myform.MSHFlexGrid1.set_ColAlignment(icol, 7)
		myform.MSHFlexGrid1.set_ColAlignmentfixed(icol, 7)
		
		icol = icol + 1
		myform.MSHFlexGrid1.set_ColAlignment(icol, 7)
		myform.MSHFlexGrid1.set_ColAlignmentfixed(icol, 7)
		
		icol = icol + 1
		myform.MSHFlexGrid1.set_ColAlignment(icol, 7)
		myform.MSHFlexGrid1.set_ColAlignmentfixed(icol, 7)
		
		icol = icol + 1
		myform.MSHFlexGrid1.set_ColAlignment(icol, 7)
		myform.MSHFlexGrid1.set_ColAlignmentfixed(icol, 7)
		
		icol = icol + 1
		myform.MSHFlexGrid1.set_ColAlignment(icol, 7)
		myform.MSHFlexGrid1.set_ColAlignmentfixed(icol, 7)
		
		icol = icol + 1
		myform.MSHFlexGrid1.set_ColAlignment(icol, 7)
		myform.MSHFlexGrid1.set_ColAlignmentfixed(icol, 7)
		
		icol = icol + 1
		myform.MSHFlexGrid1.set_ColAlignment(icol, 7)
		myform.MSHFlexGrid1.set_ColAlignmentfixed(icol, 7)
		
		' This pass sets the header alignment of columns 4 to 18 to right-centre again, the same
		' value the calls above gave them.
		For j = 4 To 18
			myform.MSHFlexGrid1.set_ColAlignmentFixed(j, 7)
		Next 
		
		sSql = "select product.* from product order by pname,pno1"
		RSpno = Nothing
		RSpno = New ADODB.Recordset
		' This product recordset stays open through the whole loop. Its static cursor supplies the
		' AbsolutePosition and RecordCount used for progress polling.
		RSpno.Open(sSql, CN, ADODB.CursorTypeEnum.adOpenStatic)
		If RSpno.RecordCount > 0 Then
			RSpno.MoveFirst()
		End If
		' i is the grid row for the current product. It starts at 1, just below the header row,
		' and rises by one per product.
		i = 1
		
		' The # literal is written month first whatever the culture, e.g. 5 March 2024 becomes
		' #03/05/2024#.
		' BETWEEN includes both end dates. The same conversion is repeated in every query below,
		' so a change to one must be made to all.
		SQS1 = "select product.pname as Pname,creditdetail.pno1,sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m4ss1,sum(amount) as m4ss2 from creditdetail inner join product on creditdetail.pno1= product.pno1  where creditno in (select credit.creditno from credit where creditdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#) and (creditdetail.status = 'B') group by creditdetail.pno1,pname  order by pname,creditdetail.pno1 "
		' The period queries are opened once, before the loop. Each groups by pno1 and returns one
		' row per product that had movements in the range with the status it filters on.
		RScre = Nothing
		RScre = New ADODB.Recordset
        RScre.Open(SQS1, CN, ADODB.CursorTypeEnum.adOpenStatic)
		
		' SQS2 is the same credit query filtered on status E. Its results feed the CR QTY(EX)
		' column.
		SQS2 = "select product.pname as Pname,creditdetail.pno1,sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m4ss1,sum(amount) as m4ss2 from creditdetail inner join product on creditdetail.pno1= product.pno1 where creditno in (select credit.creditno from credit where creditdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#) and (creditdetail.status = 'E') group by creditdetail.pno1,pname order by pname,creditdetail.pno1"
		RScreFree = Nothing
		RScreFree = New ADODB.Recordset
        RScreFree.Open(SQS2, CN, ADODB.CursorTypeEnum.adOpenStatic)
		
        ' Replacement-in rows are linked to their header through creditno and filtered on the
        ' header's creditdate.
        SQS3 = "select product.pname as Pname,replaceindetail.pno1,sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m4ss1,sum(amount) as m4ss2 from replaceindetail inner join product on replaceindetail.pno1=product.pno1 where creditno in (select replacein.creditno from replacein where creditdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#) and (replaceindetail.status = 'B') group by replaceindetail.pno1,pname order by pname,replaceindetail.pno1"
		RSrepi = Nothing
		RSrepi = New ADODB.Recordset
        RSrepi.Open(SQS3, CN, ADODB.CursorTypeEnum.adOpenStatic)
		
		SQS4 = "select product.pname as Pname,replaceindetail.pno1,sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m4ss1,sum(amount) as m4ss2 from replaceindetail inner join product on replaceindetail.pno1=product.pno1 where creditno in (select replacein.creditno from replacein where creditdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#) and (replaceindetail.status = 'E') group by replaceindetail.pno1,pname order by pname,replaceindetail.pno1"
		RSrepiFree = Nothing
		RSrepiFree = New ADODB.Recordset
        RSrepiFree.Open(SQS4, CN, ADODB.CursorTypeEnum.adOpenStatic)
		
		' Sales returns are linked to sale headers by matching salesreturndetail.creditno against
		' sale.invno, with the range applied to invdate.
		SQS5 = "select product.pname as Pname,salesreturndetail.pno1,sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m4ss1,sum(amount) as m4ss2 from salesreturndetail inner join product on salesreturndetail.pno1 = product.pno1 where creditno in (select sale.invno from sale where invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#) and (salesreturndetail.status = 'B') group by salesreturndetail.pno1,pname order by pname,salesreturndetail.pno1"
		RSpurret = Nothing
		RSpurret = New ADODB.Recordset
        RSpurret.Open(SQS5, CN, ADODB.CursorTypeEnum.adOpenStatic)
		
		' SQS6 is reassigned to the pack query once this Open has run. Open reads the text only at
		' that moment, so the reuse leaves this recordset unchanged.
		SQS6 = "select product.pname as Pname,salesreturndetail.pno1,sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m4ss1,sum(amount) as m4ss2 from salesreturndetail inner join product on salesreturndetail.pno1 = product.pno1 where creditno in (select sale.invno from sale where invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#) and (salesreturndetail.status = 'E') group by salesreturndetail.pno1,pname order by pname,salesreturndetail.pno1"
		RSpurretFree = Nothing
		RSpurretFree = New ADODB.Recordset
        RSpurretFree.Open(SQS6, CN, ADODB.CursorTypeEnum.adOpenStatic)
		
        ' Pack returns count only where the pack row has convert = false, both here and in the
        ' opening query.
        SQS6 = "select product.pname as Pname,packreturndetail.pno1,sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m4ss1,sum(amount) as m4ss2 from packreturndetail inner join product on packreturndetail.pno1 = product.pno1 where creditno in (select pack.invno from pack where (invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#) and convert=false) and (packreturndetail.status = 'B') group by packreturndetail.pno1,pname order by pname,packreturndetail.pno1"
		' RSpac carries pack returns with status B and RSpacFree those with status E. Both add to
		' the credit side.
		RSpac = Nothing
		RSpac = New ADODB.Recordset
        RSpac.Open(SQS6, CN, ADODB.CursorTypeEnum.adOpenStatic)
		
        SQS7 = "select product.pname as Pname,packreturndetail.pno1,sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m4ss1,sum(amount) as m4ss2 from packreturndetail inner join product on packreturndetail.pno1= product.pno1 where creditno in (select pack.invno from pack where (invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#) and convert=false) and (packreturndetail.status = 'E') group by packreturndetail.pno1,pname order by pname,packreturndetail.pno1"
		RSpacFree = Nothing
		RSpacFree = New ADODB.Recordset
        RSpacFree.Open(SQS7, CN, ADODB.CursorTypeEnum.adOpenStatic)
		
        ' Transfer-out returns are the fifth and last credit source, and the loop adds them after
        ' pack returns.
        SQS8 = "select product.pname as Pname,toutreturndetail.pno1,sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m4ss1,sum(amount) as m4ss2 from toutreturndetail inner join product on toutreturndetail.pno1 = product.pno1 where creditno in (select transferout.invno from transferout where invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#) and (toutreturndetail.status = 'B') group by toutreturndetail.pno1,pname order by pname,toutreturndetail.pno1"
		RStrout = Nothing
		RStrout = New ADODB.Recordset
        RStrout.Open(SQS8, CN, ADODB.CursorTypeEnum.adOpenStatic)
		
        SQS9 = "select product.pname as Pname,toutreturndetail.pno1,sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m4ss1,sum(amount) as m4ss2 from toutreturndetail inner join product on toutreturndetail.pno1= product.pno1 where creditno in (select transferout.invno from transferout where invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#) and (toutreturndetail.status = 'E') group by toutreturndetail.pno1,pname order by pname,toutreturndetail.pno1"
		RStroutFree = Nothing
		RStroutFree = New ADODB.Recordset
        RStroutFree.Open(SQS9, CN, ADODB.CursorTypeEnum.adOpenStatic)
		
        ' Debits use the same structure as credits but subtract from the closing stock. RSdeb
        ' holds status B and RSdebNG holds status E.
        SQS10 = "select product.pname as Pname,debitdetail.pno1,sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m4ss1,sum(amount) as m4ss2 from debitdetail inner join product on debitdetail.pno1 = product.pno1 where creditno in (select debit.creditno from debit where creditdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#) and (debitdetail.status='B') group by debitdetail.pno1,pname order by pname,debitdetail.pno1"
		RSdeb = Nothing
		RSdeb = New ADODB.Recordset
        RSdeb.Open(SQS10, CN, ADODB.CursorTypeEnum.adOpenStatic)
		
        SQS11 = "select product.pname as Pname,debitdetail.pno1,sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m4ss1,sum(amount) as m4ss2 from debitdetail inner join product on debitdetail.pno1 = product.pno1 where creditno in (select debit.creditno from debit where creditdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#) and (debitdetail.status='E') group by debitdetail.pno1,pname order by pname,debitdetail.pno1"
		RSdebNG = Nothing
		RSdebNG = New ADODB.Recordset
        RSdebNG.Open(SQS11, CN, ADODB.CursorTypeEnum.adOpenStatic)
		
        ' In the period, breakage quantity includes free quantity, but its value is quantity *
        ' rate, so free units add no amount.
        SQS12 = "select product.pname as Pname, breakagedetail.pno1, sum(quantity+iif(isnull(freequantity),0,freequantity)) as m4ss1,sum(quantity*rate) as m4ss2 from breakagedetail inner join product on breakagedetail.pno1 = product.pno1  where invno in (select breakage.invno from breakage where invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#) group by breakagedetail.pno1,pname order by pname,breakagedetail.pno1"
		' Breakage rows have no status filter, so every breakage line in the range is counted
		' once.
		RSbreak = Nothing
		RSbreak = New ADODB.Recordset
        RSbreak.Open(SQS12, CN, ADODB.CursorTypeEnum.adOpenStatic)
		
		' MoveFirst is guarded because calling it on an empty recordset raises an error. With no
		' rows, EOF is already true, and the in-step checks in the loop simply skip that source.
		If RScre.RecordCount > 0 Then
			RScre.MoveFirst()
		End If
		If RScreFree.RecordCount > 0 Then
			RScreFree.MoveFirst()
		End If
		If RSrepi.RecordCount > 0 Then
			RSrepi.MoveFirst()
		End If
		If RSrepiFree.RecordCount > 0 Then
			RSrepiFree.MoveFirst()
		End If
		If RSpurret.RecordCount > 0 Then
			RSpurret.MoveFirst()
		End If
		If RSpurretFree.RecordCount > 0 Then
			RSpurretFree.MoveFirst()
		End If
		If RSpac.RecordCount > 0 Then
			RSpac.MoveFirst()
		End If
		If RSpacFree.RecordCount > 0 Then
			RSpacFree.MoveFirst()
		End If
		If RStrout.RecordCount > 0 Then
			RStrout.MoveFirst()
		End If
		If RStroutFree.RecordCount > 0 Then
			RStroutFree.MoveFirst()
		End If
		If RSdeb.RecordCount > 0 Then
			RSdeb.MoveFirst()
		End If
		If RSdebNG.RecordCount > 0 Then
			RSdebNG.MoveFirst()
		End If
		If RSbreak.RecordCount > 0 Then
			RSbreak.MoveFirst()
		End If
		' The product list is rewound as well, so the loop starts at the first product.
		If RSpno.RecordCount > 0 Then
			RSpno.MoveFirst()
		End If
		
		closingamt = 0
		' TotRec lets fast mode poll the cancel status on the last product even when its position
		' is not a multiple of 25.
		TotRec = RSpno.RecordCount
		' In fast mode, grid repainting is suspended for the loop and restored after it or on
		' cancel.
		If pmsUseFastMode Then
			myform.MSHFlexGrid1.Redraw = False
		End If
		
		' Each pass writes product row i, then advances i, the grid row count and the product
		' cursor together.
		Do While Not RSpno.EOF
			If letterformat = 0 Then
				' AbsolutePosition is 1 for the first row, which is how the progress window is
				' opened exactly once.
				RecPos = RSpno.AbsolutePosition
				CurRec = RecPos
				ProcessMsg = "Breakage-Expiry, Reconcilation All [Without Batch] From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
				' The first product opens the progress window. After that its status is polled on
				' every row, or in fast mode only on every 25th row and the last row. This keeps
				' polling cheap when Redraw is off.
				If Val(CurRec) = 1 Then
					' The returned handle is kept in ppbl for the status polls and the final
					' close.
					ppbl = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", ProcessMsg)
				ElseIf Not pmsUseFastMode OrElse Val(CurRec) Mod 25 = 0 OrElse Val(CurRec) = Val(TotRec) Then
					' A true status means the user cancelled. Redraw is turned back on before
					' leaving so the grid is not left frozen with a partly filled report.
					If SK_ModGlobal.pmsProcessStatus(ppbl, "") Then
						If pmsUseFastMode Then
							myform.MSHFlexGrid1.Redraw = True
						End If
						RSpno.Close()
						CN.Close()
						SK_ModGlobal.pmsCloseProcess(ppbl)
						Exit Sub
					End If
				End If
				sStatus = "Gathering Information....."
			End If
			
			' Per-row figures are reset here, so nothing from the previous product leaks into this
			' row's closing quantity or amounts.
			rectstk = 0
			RowCrQty = 0
			RowDebQty = 0
			RowCreditAmt = 0
			RowDebitAmt = 0
			closingamt = 0
			OpAmt = 0
			ms10 = 0
			' pno is the key for the seven opening queries and for matching the current row of
			' each period recordset.
			pno = RSpno.Fields("pno1").Value
			' Str puts a leading space before a positive number. The SQL uses LTrim(Str(pno)) to
			' drop it, while this cell keeps it.
			myform.MSHFlexGrid1.set_TextMatrix(i, 0, Str(RSpno.Fields("pno1").Value))
			myform.MSHFlexGrid1.set_TextMatrix(i, 1, RSpno.Fields("pname").Value)
			' Packing shows as pack1 X pack2, e.g. 10 and 15 give "10 X 15".
			myform.MSHFlexGrid1.set_TextMatrix(i, 2, LTrim(RTrim(Str(RSpno.Fields("pack1").Value))) & " X " & LTrim(RTrim(Str(RSpno.Fields("pack2").Value))))
			
			' Opening stock is everything dated strictly before cdt1, with status B and E taken
			' together. Credits, replacements, sale, pack and transfer-out returns and breakage
			' add to it, and debits subtract. Seven queries run for each product, so the run time
			' grows with the product count.
			sSql = "select sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m4ss1,sum(amount) as m4ss2 from creditdetail where creditno in (select credit.creditno from credit where creditdate < #" & Format(cdt1, "MM\/dd\/yyyy") & "#) and (status = 'B' or status = 'E') and pno1 = " & LTrim(Str(pno))
			' Each opening recordset is recreated for every product before it is opened.
			RScons = Nothing
			RScons = New ADODB.Recordset
			RScons.Open(sSql, CN, ADODB.CursorTypeEnum.adOpenStatic)
			
			' Replacement-in returns dated before cdt1 add to the opening stock.
			sSql = "select sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m4ss1,sum(amount) as m4ss2 from replaceindetail where creditno in (select replacein.creditno from replacein where creditdate < #" & Format(cdt1, "MM\/dd\/yyyy") & "#) and (status = 'B' or status = 'E') and pno1 = " & LTrim(Str(pno))
			RSReplContin = Nothing
			RSReplContin = New ADODB.Recordset
			RSReplContin.Open(sSql, CN, ADODB.CursorTypeEnum.adOpenStatic)
			
			sSql = "select sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m4ss1,sum(amount) as m4ss2 from salesreturndetail where creditno in (select sale.invno from sale where invdate < #" & Format(cdt1, "MM\/dd\/yyyy") & "#) and (status = 'B' or status = 'E') and pno1 = " & LTrim(Str(pno))
			RSSaleRetContin = Nothing
			RSSaleRetContin = New ADODB.Recordset
			RSSaleRetContin.Open(sSql, CN, ADODB.CursorTypeEnum.adOpenStatic)
			
			' As in the period pack query, pack returns before cdt1 count only when the pack
			' header has convert = false.
			sSql = "select sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m4ss1,sum(amount) as m4ss2 from packreturndetail where creditno in (select pack.invno from pack where (invdate < #" & Format(cdt1, "MM\/dd\/yyyy") & "#) and convert=false) and (status = 'B' or status = 'E') and pno1 = " & LTrim(Str(pno))
			RSbreCont = Nothing
			RSbreCont = New ADODB.Recordset
			RSbreCont.Open(sSql, CN, ADODB.CursorTypeEnum.adOpenStatic)
			
			sSql = "select sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m4ss1,sum(amount) as m4ss2 from toutreturndetail where creditno in (select transferout.invno from transferout where invdate < #" & Format(cdt1, "MM\/dd\/yyyy") & "#) and (status = 'B' or status = 'E') and pno1 = " & LTrim(Str(pno))
			RSTroutCont = Nothing
			RSTroutCont = New ADODB.Recordset
			RSTroutCont.Open(sSql, CN, ADODB.CursorTypeEnum.adOpenStatic)
			
			' The debit query aliases its sums as m13ss1 and m13ss2, so the reads below must use
			' those names. The breakage query uses m15ss1 and m15ss3.
			sSql = "select sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m13ss1,sum(amount) as m13ss2 from debitdetail where creditno in (select debit.creditno from debit where creditdate < #" & Format(cdt1, "MM\/dd\/yyyy") & "#) and (status = 'B' or status = 'E') and pno1 = " & LTrim(Str(pno))
			RSDebitCont = Nothing
			RSDebitCont = New ADODB.Recordset
			RSDebitCont.Open(sSql, CN, ADODB.CursorTypeEnum.adOpenStatic)
			
			' The opening breakage quantity sums quantity and freequantity, as the period query does.
			sSql = "select sum(quantity+iif(isnull(freequantity),0,freequantity)) as m15ss1,sum(quantity*rate) as m15ss3 from breakagedetail where invno in (select breakage.invno from breakage where invdate < #" & Format(cdt1, "MM\/dd\/yyyy") & "#) and pno1 = " & LTrim(Str(pno))
			RSBreakageCont = Nothing
			RSBreakageCont = New ADODB.Recordset
			RSBreakageCont.Open(sSql, CN, ADODB.CursorTypeEnum.adOpenStatic)
			
			' SUM over no matching rows yields NULL. An aggregate without GROUP BY still returns
			' exactly one row, so the field can be read and only the NULL needs skipping.
			If Not IsDBNull(RScons.Fields("m4ss1").Value) Then
				' For example, credits 20, replacements 5, transfer-out returns 3, breakage 2 and
				' debits 8, with no sale or pack returns, give an opening quantity of 22.
				ms10 = ms10 + RScons.Fields("m4ss1").Value
			End If
			
			If Not IsDBNull(RSReplContin.Fields("m4ss1").Value) Then
				ms10 = ms10 + RSReplContin.Fields("m4ss1").Value
			End If
			
			If Not IsDBNull(RSSaleRetContin.Fields("m4ss1").Value) Then
				ms10 = ms10 + RSSaleRetContin.Fields("m4ss1").Value
			End If
			
			If Not IsDBNull(RSbreCont.Fields("m4ss1").Value) Then
				ms10 = ms10 + RSbreCont.Fields("m4ss1").Value
			End If
			
			If Not IsDBNull(RSTroutCont.Fields("m4ss1").Value) Then
				ms10 = ms10 + RSTroutCont.Fields("m4ss1").Value
			End If
			
			If Not IsDBNull(RSBreakageCont.Fields("m15ss1").Value) Then
				ms10 = ms10 + RSBreakageCont.Fields("m15ss1").Value
			End If
			
			If Not IsDBNull(RSDebitCont.Fields("m13ss1").Value) Then
				ms10 = ms10 - RSDebitCont.Fields("m13ss1").Value
			End If
			
			' The opening amount follows the same pattern: every source adds its amount, and only
			' the debit amount is subtracted.
			If Not IsDBNull(RScons.Fields("m4ss2").Value) Then
				OpAmt = OpAmt + RScons.Fields("m4ss2").Value
			End If
			
			If Not IsDBNull(RSReplContin.Fields("m4ss2").Value) Then
				OpAmt = OpAmt + RSReplContin.Fields("m4ss2").Value
			End If
			
			If Not IsDBNull(RSSaleRetContin.Fields("m4ss2").Value) Then
				OpAmt = OpAmt + RSSaleRetContin.Fields("m4ss2").Value
			End If
			
			If Not IsDBNull(RSDebitCont.Fields("m13ss2").Value) Then
				OpAmt = OpAmt - RSDebitCont.Fields("m13ss2").Value
			End If
			
			If Not IsDBNull(RSbreCont.Fields("m4ss2").Value) Then
				OpAmt = OpAmt + RSbreCont.Fields("m4ss2").Value
			End If
			
			If Not IsDBNull(RSTroutCont.Fields("m4ss2").Value) Then
				OpAmt = OpAmt + RSTroutCont.Fields("m4ss2").Value
			End If
			
			If Not IsDBNull(RSBreakageCont.Fields("m15ss3").Value) Then
				OpAmt = OpAmt + RSBreakageCont.Fields("m15ss3").Value
			End If
			
			' rectstk starts from the opening quantity. Credit, breakage and debit quantities are
			' applied to it below.
			rectstk = rectstk + ms10
			' chkstock accumulates opening quantities only. It becomes the OP QTY grand total.
			chkstock = chkstock + ms10
			' Quantities are shown plain when whole and with one decimal otherwise, e.g. 12 shows
			' "12" and 12.5 shows "12.5". Amounts always get two decimals.
			If ms10 <> Int(ms10) Then
				myform.MSHFlexGrid1.set_TextMatrix(i, 3, Format(ms10, "########0.0"))
			Else
				myform.MSHFlexGrid1.set_TextMatrix(i, 3, ms10)
			End If
			myform.MSHFlexGrid1.set_TextMatrix(i, 4, Format(OpAmt, "########0.00"))
			
			' TotalOpAmt becomes the OP AMT cell of the grand-total row.
			TotalOpAmt = TotalOpAmt + OpAmt
			' closingamt is seeded with the opening amount before the period movements are
			' applied.
			closingamt = closingamt + OpAmt
			
			' ms5 and ms3 gather the B-status quantity and amount from the five credit sources for
			' this product.
			ms5 = 0
			ms3 = 0
			' The period recordsets are read in step with the product list rather than searched.
			' Each is grouped by pno1, so it has at most one row per product, and its cursor moves
			' on only when that row's pno1 equals the current product. A row whose product was
			' passed over is never matched again, so every period query must return its rows in
			' the same order as the product list query.
			If Not RScre.EOF Then
				If RScre.Fields("pno1").Value = pno Then
					ms5 = ms5 + RScre.Fields("m4ss1").Value
					ms3 = ms3 + RScre.Fields("m4ss2").Value
					RScre.MoveNext()
				End If
			End If
			If Not RSrepi.EOF Then
				If RSrepi.Fields("pno1").Value = pno Then
					ms5 = ms5 + RSrepi.Fields("m4ss1").Value
					ms3 = ms3 + RSrepi.Fields("m4ss2").Value
					RSrepi.MoveNext()
				End If
			End If
			If Not RSpurret.EOF Then
				If RSpurret.Fields("pno1").Value = pno Then
					ms5 = ms5 + RSpurret.Fields("m4ss1").Value
					ms3 = ms3 + RSpurret.Fields("m4ss2").Value
					RSpurret.MoveNext()
				End If
			End If
			If Not RSpac.EOF Then
				If RSpac.Fields("pno1").Value = pno Then
					ms5 = ms5 + RSpac.Fields("m4ss1").Value
					ms3 = ms3 + RSpac.Fields("m4ss2").Value
					RSpac.MoveNext()
				End If
			End If
			If Not RStrout.EOF Then
				If RStrout.Fields("pno1").Value = pno Then
					ms5 = ms5 + RStrout.Fields("m4ss1").Value
					ms3 = ms3 + RStrout.Fields("m4ss2").Value
					RStrout.MoveNext()
				End If
			End If
			' Only a positive sum is shown and counted. Zero or a negative sum displays "0" and
			' leaves the closing quantity and totals unchanged. The same rule holds for the other
			' quantity and amount columns.
			If ms5 > 0 Then
				If ms5 <> Int(ms5) Then
					myform.MSHFlexGrid1.set_TextMatrix(i, 5, Format(ms5, "########0.0"))
				Else
					myform.MSHFlexGrid1.set_TextMatrix(i, 5, ms5)
				End If
				' A positive BR credit raises the row's closing quantity, its total credit
				' quantity and the column 5 grand total.
				rectstk = rectstk + ms5
				RowCrQty = RowCrQty + ms5
				TotalCrBrQty = TotalCrBrQty + ms5
			Else
				myform.MSHFlexGrid1.set_TextMatrix(i, 5, "0")
			End If
			
			' mys1 and mys2 gather the E-status quantity and amount from the same five credit
			' sources.
			mys1 = 0
			mys2 = 0
			If Not RScreFree.EOF Then
				If RScreFree.Fields("pno1").Value = pno Then
					mys1 = mys1 + RScreFree.Fields("m4ss1").Value
					mys2 = mys2 + RScreFree.Fields("m4ss2").Value
					RScreFree.MoveNext()
				End If
			End If
			If Not RSrepiFree.EOF Then
				If RSrepiFree.Fields("pno1").Value = pno Then
					mys1 = mys1 + RSrepiFree.Fields("m4ss1").Value
					mys2 = mys2 + RSrepiFree.Fields("m4ss2").Value
					RSrepiFree.MoveNext()
				End If
			End If
			If Not RSpurretFree.EOF Then
				If RSpurretFree.Fields("pno1").Value = pno Then
					mys1 = mys1 + RSpurretFree.Fields("m4ss1").Value
					mys2 = mys2 + RSpurretFree.Fields("m4ss2").Value
					RSpurretFree.MoveNext()
				End If
			End If
			If Not RSpacFree.EOF Then
				If RSpacFree.Fields("pno1").Value = pno Then
					mys1 = mys1 + RSpacFree.Fields("m4ss1").Value
					mys2 = mys2 + RSpacFree.Fields("m4ss2").Value
					RSpacFree.MoveNext()
				End If
			End If
			If Not RStroutFree.EOF Then
				If RStroutFree.Fields("pno1").Value = pno Then
					mys1 = mys1 + RStroutFree.Fields("m4ss1").Value
					mys2 = mys2 + RStroutFree.Fields("m4ss2").Value
					RStroutFree.MoveNext()
				End If
			End If
			If mys1 > 0 Then
				If mys1 <> Int(mys1) Then
					myform.MSHFlexGrid1.set_TextMatrix(i, 6, Format(mys1, "########0.0"))
				Else
					myform.MSHFlexGrid1.set_TextMatrix(i, 6, mys1)
				End If
				rectstk = rectstk + mys1
				RowCrQty = RowCrQty + mys1
				TotalCrExQty = TotalCrExQty + mys1
			Else
				myform.MSHFlexGrid1.set_TextMatrix(i, 6, "0")
			End If
			
			' Column 7 combines the B and E credit amounts of all five sources. Column 5 holds
			' only the B quantities and column 6 only the E quantities.
			If ms3 > 0 Or mys2 > 0 Then
				' For example, a B amount of 80.00 and an E amount of 20.00 show 100.00 here and
				' add 100 to the closing amount. When only one of them is positive, the other is
				' still added.
				myform.MSHFlexGrid1.set_TextMatrix(i, 7, Format(ms3 + mys2, "########0.00"))
				RowCreditAmt = RowCreditAmt + ms3 + mys2
				TotCrAmt = TotCrAmt + ms3 + mys2
				TotCrAmtA = TotCrAmtA + ms3 + mys2
				' TotCrAmt takes only credit amounts and becomes the column 7 total. TotCrAmtB
				' also receives the breakage amounts below and becomes the column 11 total.
				TotCrAmtB = TotCrAmtB + ms3 + mys2
				closingamt = closingamt + ms3 + mys2
			Else
				myform.MSHFlexGrid1.set_TextMatrix(i, 7, "0.00")
			End If
			
			ms5 = 0
			mys1 = 0
			' Breakage has no B/E split. Its quantity counts toward the credit side (TOTAL QTY)
			' and its amount toward the row's credit total and closing amount.
			If Not RSbreak.EOF Then
				' A matching breakage row always moves the cursor on, whether its sums are
				' positive or not.
				If RSbreak.Fields("pno1").Value = pno Then
					If RSbreak.Fields("m4ss1").Value > 0 Then
						If Int(RSbreak.Fields("m4ss1").Value) <> RSbreak.Fields("m4ss1").Value Then
							myform.MSHFlexGrid1.set_TextMatrix(i, 8, Format(RSbreak.Fields("m4ss1").Value, "########0.0"))
						Else
							myform.MSHFlexGrid1.set_TextMatrix(i, 8, RSbreak.Fields("m4ss1").Value)
						End If
						' Breakage quantity raises the closing quantity in the same way as a
						' credit.
						rectstk = rectstk + RSbreak.Fields("m4ss1").Value
						RowCrQty = RowCrQty + RSbreak.Fields("m4ss1").Value
						TotalBreakQty = TotalBreakQty + RSbreak.Fields("m4ss1").Value
					Else
						myform.MSHFlexGrid1.set_TextMatrix(i, 8, "0")
					End If
					ms5 = RSbreak.Fields("m4ss1").Value
					If RSbreak.Fields("m4ss2").Value > 0 Then
						' The breakage amount appears in column 9 and is also added to the row's
						' credit amount and closing amount.
						myform.MSHFlexGrid1.set_TextMatrix(i, 9, Format(RSbreak.Fields("m4ss2").Value, "########0.00"))
						RowCreditAmt = RowCreditAmt + RSbreak.Fields("m4ss2").Value
						TotalEBamt = TotalEBamt + RSbreak.Fields("m4ss2").Value
						TotCrAmtA = TotCrAmtA + RSbreak.Fields("m4ss2").Value
						TotCrAmtB = TotCrAmtB + RSbreak.Fields("m4ss2").Value
						closingamt = closingamt + RSbreak.Fields("m4ss2").Value
					Else
						myform.MSHFlexGrid1.set_TextMatrix(i, 9, Format(0, "########0.00"))
					End If
					mys1 = RSbreak.Fields("m4ss2").Value
					RSbreak.MoveNext()
				Else
					myform.MSHFlexGrid1.set_TextMatrix(i, 8, "0")
					myform.MSHFlexGrid1.set_TextMatrix(i, 9, "0.00")
				End If
			Else
				myform.MSHFlexGrid1.set_TextMatrix(i, 8, "0")
				myform.MSHFlexGrid1.set_TextMatrix(i, 9, "0.00")
			End If
			
			' On the credit side, TOTAL QTY is BR plus EX plus breakage. For example, 4, 2 and 1
			' give 7.
			If RowCrQty <> Int(RowCrQty) Then
				myform.MSHFlexGrid1.set_TextMatrix(i, 10, Format(RowCrQty, "########0.0"))
			Else
				myform.MSHFlexGrid1.set_TextMatrix(i, 10, Format(RowCrQty, "########0"))
			End If
			' Column 11 is the row's credit amount plus its breakage amount. For example, 100.00
			' of credits and 15.00 of breakage show 115.00.
			myform.MSHFlexGrid1.set_TextMatrix(i, 11, Format(RowCreditAmt, "########0.00"))
			
			ms5 = 0
			mys1 = 0
			' Debits are matched the same way as credits, and RSdeb supplies the status B rows.
			If Not RSdeb.EOF Then
				If RSdeb.Fields("pno1").Value = pno Then
					If RSdeb.Fields("m4ss1").Value > 0 Then
						If Int(RSdeb.Fields("m4ss1").Value) <> RSdeb.Fields("m4ss1").Value Then
							myform.MSHFlexGrid1.set_TextMatrix(i, 12, Format(RSdeb.Fields("m4ss1").Value, "########0.0"))
						Else
							myform.MSHFlexGrid1.set_TextMatrix(i, 12, RSdeb.Fields("m4ss1").Value)
						End If
						' Debit quantity lowers the closing quantity and raises the row's debit
						' total.
						rectstk = rectstk - RSdeb.Fields("m4ss1").Value
						RowDebQty = RowDebQty + RSdeb.Fields("m4ss1").Value
						TotDebBrQty = TotDebBrQty + RSdeb.Fields("m4ss1").Value
					Else
						myform.MSHFlexGrid1.set_TextMatrix(i, 12, "0")
					End If
					' From here ms5 and mys1 hold the debit amounts (m4ss2) of the B and E debits,
					' not quantities. Each is taken whenever the product matches, even when its
					' quantity column shows "0".
					ms5 = RSdeb.Fields("m4ss2").Value
					RSdeb.MoveNext()
				Else
					myform.MSHFlexGrid1.set_TextMatrix(i, 12, "0")
				End If
			Else
				myform.MSHFlexGrid1.set_TextMatrix(i, 12, "0")
			End If
			
			' RSdebNG supplies the status E debits, which are written to column 13.
			If Not RSdebNG.EOF Then
				If RSdebNG.Fields("pno1").Value = pno Then
					If RSdebNG.Fields("m4ss1").Value > 0 Then
						If Int(RSdebNG.Fields("m4ss1").Value) <> RSdebNG.Fields("m4ss1").Value Then
							myform.MSHFlexGrid1.set_TextMatrix(i, 13, Format(RSdebNG.Fields("m4ss1").Value, "########0.0"))
						Else
							myform.MSHFlexGrid1.set_TextMatrix(i, 13, RSdebNG.Fields("m4ss1").Value)
						End If
						rectstk = rectstk - RSdebNG.Fields("m4ss1").Value
						RowDebQty = RowDebQty + RSdebNG.Fields("m4ss1").Value
						TotDebExQty = TotDebExQty + RSdebNG.Fields("m4ss1").Value
					Else
						myform.MSHFlexGrid1.set_TextMatrix(i, 13, "0")
					End If
					mys1 = RSdebNG.Fields("m4ss2").Value
					RSdebNG.MoveNext()
				Else
					myform.MSHFlexGrid1.set_TextMatrix(i, 13, "0")
				End If
			Else
				myform.MSHFlexGrid1.set_TextMatrix(i, 13, "0")
			End If
			
			' Debit amounts reduce the closing amount, whereas credit amounts above increase it.
			If ms5 > 0 Or mys1 > 0 Then
				' For example, B debits of 30.00 and E debits of 12.50 show 42.50 and take 42.50
				' off the closing amount.
				myform.MSHFlexGrid1.set_TextMatrix(i, 14, Format(ms5 + mys1, "########0.00"))
				TotDebAmt = TotDebAmt + ms5 + mys1
				TotDebAmtA = TotDebAmtA + ms5 + mys1
				RowDebitAmt = RowDebitAmt + ms5 + mys1
				closingamt = closingamt - ms5 - mys1
			Else
				myform.MSHFlexGrid1.set_TextMatrix(i, 14, "0.00")
			End If
			
			' Column 15 is the row's BR plus EX debit quantity.
			If RowDebQty <> Int(RowDebQty) Then
				myform.MSHFlexGrid1.set_TextMatrix(i, 15, Format(RowDebQty, "########0.0"))
			Else
				myform.MSHFlexGrid1.set_TextMatrix(i, 15, Format(RowDebQty, "########0"))
			End If
			' RowDebitAmt always equals the column 14 value of the row, 0 when nothing is shown
			' there.
			myform.MSHFlexGrid1.set_TextMatrix(i, 16, Format(RowDebitAmt, "########0.00"))
			
			' These per-row totals feed the TOTAL QTY and TOTAL AMT cells of the grand-total row.
			TotDebQty = TotDebQty + RowDebQty
			' TotCrQty therefore includes breakage quantities.
			TotCrQty = TotCrQty + RowCrQty
			' TotDebAmtB adds the same amounts as TotDebAmt, so columns 14 and 16 of the total row
			' match.
			TotDebAmtB = TotDebAmtB + RowDebitAmt
			
			' The closing quantity is opening plus credits (BR and EX) plus breakage minus debits
			' (BR and EX). For example, opening 10, credits 4 + 2, breakage 1 and debits 3 gives
			' 14.
			If rectstk <> Int(rectstk) Then
				myform.MSHFlexGrid1.set_TextMatrix(i, 17, Format(rectstk, "########0.0"))
			Else
				myform.MSHFlexGrid1.set_TextMatrix(i, 17, Format(rectstk, "########0"))
			End If
			' The closing amount follows the same pattern: opening amount plus credit amounts plus
			' breakage amount minus debit amounts.
			myform.MSHFlexGrid1.set_TextMatrix(i, 18, Format(closingamt, "########0.00"))
			
			' Grandclosingqty and Grandclosingamt sum the closing columns over all products.
			Grandclosingqty = Grandclosingqty + rectstk
			Grandclosingamt = Grandclosingamt + closingamt
			
			' Before product k is written, Rows is k + 3, so row k always exists. Growing the grid
			' here also keeps two spare rows below the last product for the blank separator and
			' the total.
			myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
			i = i + 1
			RSpno.MoveNext()
		Loop 
		
		' Repainting resumes once every row is written, so in fast mode the grid repaints once
		' rather than after each cell.
		If pmsUseFastMode Then
			myform.MSHFlexGrid1.Redraw = True
		End If
		
		' After the loop the shared recordsets are closed and released. Of the per-product opening
		' recordsets, only those of the last product are still referenced here.
		If Not IsNothing(RSpno) Then
			If RSpno.State = ADODB.ObjectStateEnum.adStateOpen Then
				RSpno.Close()
			End If
			RSpno = Nothing
		End If
		
		If Not IsNothing(RSdeb) Then
			If RSdeb.State = ADODB.ObjectStateEnum.adStateOpen Then
				RSdeb.Close()
			End If
			RSdeb = Nothing
		End If
		
		If Not IsNothing(RScreFree) Then
			If RScreFree.State = ADODB.ObjectStateEnum.adStateOpen Then
				RScreFree.Close()
			End If
			RScreFree = Nothing
		End If
		
		If Not IsNothing(RSrepi) Then
			If RSrepi.State = ADODB.ObjectStateEnum.adStateOpen Then
				RSrepi.Close()
			End If
			RSrepi = Nothing
		End If
		
		If Not IsNothing(RSbreak) Then
			If RSbreak.State = ADODB.ObjectStateEnum.adStateOpen Then
				RSbreak.Close()
			End If
			RSbreak = Nothing
		End If
		
		If Not IsNothing(RSrepiFree) Then
			If RSrepiFree.State = ADODB.ObjectStateEnum.adStateOpen Then
				RSrepiFree.Close()
			End If
			RSrepiFree = Nothing
		End If
		
		If Not IsNothing(RSpurret) Then
			If RSpurret.State = ADODB.ObjectStateEnum.adStateOpen Then
				RSpurret.Close()
			End If
			RSpurret = Nothing
		End If
		
		If Not IsNothing(RSpurretFree) Then
			If RSpurretFree.State = ADODB.ObjectStateEnum.adStateOpen Then
				RSpurretFree.Close()
			End If
			RSpurretFree = Nothing
		End If
		
		If Not IsNothing(RSpac) Then
			If RSpac.State = ADODB.ObjectStateEnum.adStateOpen Then
				RSpac.Close()
			End If
			RSpac = Nothing
		End If
		
		If Not IsNothing(RSpacFree) Then
			If RSpacFree.State = ADODB.ObjectStateEnum.adStateOpen Then
				RSpacFree.Close()
			End If
			RSpacFree = Nothing
		End If
		
		If Not IsNothing(RStrout) Then
			If RStrout.State = ADODB.ObjectStateEnum.adStateOpen Then
				RStrout.Close()
			End If
			RStrout = Nothing
		End If
		
		If Not IsNothing(RStroutFree) Then
			If RStroutFree.State = ADODB.ObjectStateEnum.adStateOpen Then
				RStroutFree.Close()
			End If
			RStroutFree = Nothing
		End If
		
		If Not IsNothing(RSdebNG) Then
			If RSdebNG.State = ADODB.ObjectStateEnum.adStateOpen Then
				RSdebNG.Close()
			End If
			RSdebNG = Nothing
		End If
		
		If Not IsNothing(RScons) Then
			If RScons.State = ADODB.ObjectStateEnum.adStateOpen Then
				RScons.Close()
			End If
			RScons = Nothing
		End If
		
		If Not IsNothing(RSReplContin) Then
			If RSReplContin.State = ADODB.ObjectStateEnum.adStateOpen Then
				RSReplContin.Close()
			End If
			RSReplContin = Nothing
		End If
		
		If Not IsNothing(RSSaleRetContin) Then
			If RSSaleRetContin.State = ADODB.ObjectStateEnum.adStateOpen Then
				RSSaleRetContin.Close()
			End If
			RSSaleRetContin = Nothing
		End If
		
		If Not IsNothing(RSbreCont) Then
			If RSbreCont.State = ADODB.ObjectStateEnum.adStateOpen Then
				RSbreCont.Close()
			End If
			RSbreCont = Nothing
		End If
		
		If Not IsNothing(RSTroutCont) Then
			If RSTroutCont.State = ADODB.ObjectStateEnum.adStateOpen Then
				RSTroutCont.Close()
			End If
			RSTroutCont = Nothing
		End If
		
		If Not IsNothing(RSDebitCont) Then
			If RSDebitCont.State = ADODB.ObjectStateEnum.adStateOpen Then
				RSDebitCont.Close()
			End If
			RSDebitCont = Nothing
		End If
		
		If Not IsNothing(RSBreakageCont) Then
			If RSBreakageCont.State = ADODB.ObjectStateEnum.adStateOpen Then
				RSBreakageCont.Close()
			End If
			RSBreakageCont = Nothing
		End If
		' After the loop, i is one past the last product row. Stepping once more leaves a blank
		' row before the total. With n products, the total lands on row n + 2 and its label shows
		' i - 2 = n. Rows started at 4 and grew by one per product, so row n + 2 exists.
		i = i + 1
		
		myform.MSHFlexGrid1.set_TextMatrix(i, 1, "GRAND TOTAL : " & LTrim(RTrim(Str(i - 2))))
		' CellBackColor and CellFontBold apply to the current cell, so Row and Col must point at
		' it first. Each total cell is therefore selected before it is styled.
		myform.MSHFlexGrid1.Row = i
		' The label sits in the product name column, and column 0 of the total row is left blank.
		myform.MSHFlexGrid1.Col = 1
		myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
		myform.MSHFlexGrid1.CellFontBold = True
		
		' chkstock holds only the opening quantities, so this cell is the sum of column 3.
		If chkstock <> Int(chkstock) Then
			myform.MSHFlexGrid1.set_TextMatrix(i, 3, Format(chkstock, "########0.0"))
			myform.MSHFlexGrid1.Row = i
			myform.MSHFlexGrid1.Col = 3
			myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			myform.MSHFlexGrid1.CellFontBold = True
		Else
			myform.MSHFlexGrid1.set_TextMatrix(i, 3, Format(chkstock, "########0"))
			myform.MSHFlexGrid1.Row = i
			myform.MSHFlexGrid1.Col = 3
			myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			myform.MSHFlexGrid1.CellFontBold = True
		End If
		
		' TotalOpAmt is the sum of the column 4 opening amounts.
		myform.MSHFlexGrid1.set_TextMatrix(i, 4, Format(TotalOpAmt, "########0.00"))
		myform.MSHFlexGrid1.Row = i
		myform.MSHFlexGrid1.Col = 4
		myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
		myform.MSHFlexGrid1.CellFontBold = True
		
		If TotalCrBrQty <> Int(TotalCrBrQty) Then
			myform.MSHFlexGrid1.set_TextMatrix(i, 5, Format(TotalCrBrQty, "########0.0"))
			myform.MSHFlexGrid1.Row = i
			myform.MSHFlexGrid1.Col = 5
			myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			myform.MSHFlexGrid1.CellFontBold = True
		Else
			myform.MSHFlexGrid1.set_TextMatrix(i, 5, Format(TotalCrBrQty, "########0"))
			myform.MSHFlexGrid1.Row = i
			myform.MSHFlexGrid1.Col = 5
			myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			myform.MSHFlexGrid1.CellFontBold = True
		End If
		
		If TotalCrExQty <> Int(TotalCrExQty) Then
			myform.MSHFlexGrid1.set_TextMatrix(i, 6, Format(TotalCrExQty, "########0.0"))
			myform.MSHFlexGrid1.Row = i
			myform.MSHFlexGrid1.Col = 6
			myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			myform.MSHFlexGrid1.CellFontBold = True
		Else
			myform.MSHFlexGrid1.set_TextMatrix(i, 6, Format(TotalCrExQty, "########0"))
			myform.MSHFlexGrid1.Row = i
			myform.MSHFlexGrid1.Col = 6
			myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			myform.MSHFlexGrid1.CellFontBold = True
		End If
		
		' TotCrAmt holds credit amounts only, so this cell is the sum of column 7 and excludes
		' breakage.
		myform.MSHFlexGrid1.set_TextMatrix(i, 7, Format(TotCrAmt, "########0.00"))
		myform.MSHFlexGrid1.Row = i
		myform.MSHFlexGrid1.Col = 7
		myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
		myform.MSHFlexGrid1.CellFontBold = True
		
		If TotalBreakQty <> Int(TotalBreakQty) Then
			myform.MSHFlexGrid1.set_TextMatrix(i, 8, Format(TotalBreakQty, "########0.0"))
			myform.MSHFlexGrid1.Row = i
			myform.MSHFlexGrid1.Col = 8
			myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			myform.MSHFlexGrid1.CellFontBold = True
		Else
			myform.MSHFlexGrid1.set_TextMatrix(i, 8, Format(TotalBreakQty, "########0"))
			myform.MSHFlexGrid1.Row = i
			myform.MSHFlexGrid1.Col = 8
			myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			myform.MSHFlexGrid1.CellFontBold = True
		End If
		
		' TotalEBamt sums the positive breakage amounts of column 9.
		myform.MSHFlexGrid1.set_TextMatrix(i, 9, Format(TotalEBamt, "########0.00"))
		myform.MSHFlexGrid1.Row = i
		myform.MSHFlexGrid1.Col = 9
		myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
		myform.MSHFlexGrid1.CellFontBold = True
		
		' TotCrQty is the sum of each row's column 10, covering BR, EX and breakage quantities.
		If TotCrQty <> Int(TotCrQty) Then
			myform.MSHFlexGrid1.set_TextMatrix(i, 10, Format(TotCrQty, "########0.0"))
			myform.MSHFlexGrid1.Row = i
			myform.MSHFlexGrid1.Col = 10
			myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			myform.MSHFlexGrid1.CellFontBold = True
		Else
			myform.MSHFlexGrid1.set_TextMatrix(i, 10, Format(TotCrQty, "########0"))
			myform.MSHFlexGrid1.Row = i
			myform.MSHFlexGrid1.Col = 10
			myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			myform.MSHFlexGrid1.CellFontBold = True
		End If
		
		' TotCrAmtB adds credit and breakage amounts, so it equals the column 7 total plus the
		' column 9 total. For example, 500.00 and 45.00 give 545.00.
		myform.MSHFlexGrid1.set_TextMatrix(i, 11, Format(TotCrAmtB, "########0.00"))
		myform.MSHFlexGrid1.Row = i
		myform.MSHFlexGrid1.Col = 11
		myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
		myform.MSHFlexGrid1.CellFontBold = True
		
		If TotDebBrQty <> Int(TotDebBrQty) Then
			myform.MSHFlexGrid1.set_TextMatrix(i, 12, Format(TotDebBrQty, "########0.0"))
			myform.MSHFlexGrid1.Row = i
			myform.MSHFlexGrid1.Col = 12
			myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			myform.MSHFlexGrid1.CellFontBold = True
		Else
			myform.MSHFlexGrid1.set_TextMatrix(i, 12, Format(TotDebBrQty, "########0"))
			myform.MSHFlexGrid1.Row = i
			myform.MSHFlexGrid1.Col = 12
			myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			myform.MSHFlexGrid1.CellFontBold = True
		End If
		
		If TotDebExQty <> Int(TotDebExQty) Then
			myform.MSHFlexGrid1.set_TextMatrix(i, 13, Format(TotDebExQty, "########0.0"))
			myform.MSHFlexGrid1.Row = i
			myform.MSHFlexGrid1.Col = 13
			myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			myform.MSHFlexGrid1.CellFontBold = True
		Else
			myform.MSHFlexGrid1.set_TextMatrix(i, 13, Format(TotDebExQty, "########0"))
			myform.MSHFlexGrid1.Row = i
			myform.MSHFlexGrid1.Col = 13
			myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			myform.MSHFlexGrid1.CellFontBold = True
		End If
		
		' TotDebAmt is the sum of column 14 over all products.
		myform.MSHFlexGrid1.set_TextMatrix(i, 14, Format(TotDebAmt, "########0.00"))
		myform.MSHFlexGrid1.Row = i
		myform.MSHFlexGrid1.Col = 14
		myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
		myform.MSHFlexGrid1.CellFontBold = True
		
		If TotDebQty <> Int(TotDebQty) Then
			myform.MSHFlexGrid1.set_TextMatrix(i, 15, Format(TotDebQty, "########0.0"))
			myform.MSHFlexGrid1.Row = i
			myform.MSHFlexGrid1.Col = 15
			myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			myform.MSHFlexGrid1.CellFontBold = True
		Else
			myform.MSHFlexGrid1.set_TextMatrix(i, 15, Format(TotDebQty, "########0"))
			myform.MSHFlexGrid1.Row = i
			myform.MSHFlexGrid1.Col = 15
			myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			myform.MSHFlexGrid1.CellFontBold = True
		End If
		
		myform.MSHFlexGrid1.set_TextMatrix(i, 16, Format(TotDebAmtB, "########0.00"))
		myform.MSHFlexGrid1.Row = i
		myform.MSHFlexGrid1.Col = 16
		myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
		myform.MSHFlexGrid1.CellFontBold = True
		
		' The grand closing quantity sums each row's column 17, so across all products it also
		' equals opening plus credits plus breakage minus debits.
		If Grandclosingqty <> Int(Grandclosingqty) Then
			myform.MSHFlexGrid1.set_TextMatrix(i, 17, Format(Grandclosingqty, "########0.0"))
			myform.MSHFlexGrid1.Row = i
			myform.MSHFlexGrid1.Col = 17
			myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			myform.MSHFlexGrid1.CellFontBold = True
		Else
			myform.MSHFlexGrid1.set_TextMatrix(i, 17, Format(Grandclosingqty, "########0"))
			myform.MSHFlexGrid1.Row = i
			myform.MSHFlexGrid1.Col = 17
			myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			myform.MSHFlexGrid1.CellFontBold = True
		End If
		
		myform.MSHFlexGrid1.set_TextMatrix(i, 18, Format(Grandclosingamt, "########0.00"))
		myform.MSHFlexGrid1.Row = i
		myform.MSHFlexGrid1.Col = 18
		myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
		myform.MSHFlexGrid1.CellFontBold = True
		
		' RSpno was already released after the loop, so this check finds Nothing and skips.
		If Not IsNothing(RSpno) Then
			If RSpno.State = ADODB.ObjectStateEnum.adStateOpen Then
				RSpno.Close()
			End If
			RSpno = Nothing
		End If
		
		' Closes the progress window opened for the first product.
		SK_ModGlobal.pmsCloseProcess(ppbl)
		
		' The log entry records the form caption and the first 200 characters of the report title,
		' which includes the date range.
		WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
		
		' The connection is closed only after the log write, because WriteUserlog is given
		' constring rather than CN.
		CN.Close()
		
		' Every recordset variable is set to Nothing, so the objects behind them are no longer
		' referenced from this method.
		RSpno = Nothing
		RScre = Nothing
		RSdeb = Nothing
		RSbreak = Nothing
		RScreFree = Nothing
		RSrepi = Nothing
		RSrepiFree = Nothing
		RSpurret = Nothing
		RSpurretFree = Nothing
		RSpac = Nothing
		RSpacFree = Nothing
		RStrout = Nothing
		RStroutFree = Nothing
		RSdebNG = Nothing
		RScons = Nothing
		RSReplContin = Nothing
		RSSaleRetContin = Nothing
		RSbreCont = Nothing
		RSTroutCont = Nothing
		RSDebitCont = Nothing
		RSBreakageCont = Nothing
		' Forcing a collection lets the runtime release the dropped ADO wrappers now rather than
		' at a later automatic collection.
		System.GC.Collect()
		
	End Sub
End Class
