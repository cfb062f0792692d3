' Builds a rate-difference report in a flex grid on the caller's form, comparing each sale or
' transfer-out line's net unit price with the cost figures stored for the same product and batch.
' Only product/batch pairs that have been billed at more than one distinct rate appear, and only
' lines inside the date range. For each line the stock row gives the net, purchase and trade
' rates, and the purchase and transfer-in tables give the receipt the batch came from. All queries
' share one ADODB connection. The PARAMETER recordset opened first must stay open until both
' sections have been written.
Imports ADODB
Partial Public Class ReportEssReport2Net
	''' <summary>
	''' cdt1 and cdt2 only feed the captions, while p_Dt1 and p_Dt2 go into the SQL date filters.
	''' SALE = 1 and TOUT = 1 each switch on one section, and the sale section always comes first.
	''' When both are set, both sections are appended to the same grid.
	''' </summary>
	Sub MR_Analysisprodbtchratediffer(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal SALE As Integer, ByVal TOUT As Integer, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
		' Any statement that raises an error is skipped and the next one runs. A lookup that finds
		' nothing (for example no stock row) therefore leaves those grid cells as they were, and
		' the report still finishes.
		On Error Resume Next
		
		Dim g As New clsPmsErrorLog
		
		Dim db As New ADODB.Connection
		' The connection is closed at the normal end and also on the early exit inside the sale
		' loop.
		db.Open(constring)
		
		Dim dbd As Double
		Dim dblDiscount As Double
		Dim dbltradegross As Double
		Dim dblfreegross As Double
		Dim dbladdtradeamount As Double
		Dim dbltradediscount As Double
		Dim dbltradeamount As Double
		Dim dblnettamt As Double
		Dim dbl As Double
		Dim dblfree As Double
		Dim dblAddTradeDisc As Double
		Dim dblTradeDiscountRs As Double
		Dim strinvno As String
		Dim strbatchno As String
		Dim strmsg As String
		Dim uyy As String
		Dim retvalue As Integer
		Dim salesrate As Double
		Dim j As Integer
		Dim jj As Integer
		Dim treocnt As Integer
		Dim lnglastsalepno1 As Long
		Dim lngtotalrecords As Long
		Dim ptotalafterload As Integer
		
		Dim rssale As New ADODB.Recordset
		Dim rs As New ADODB.Recordset
		Dim rspurchase As New ADODB.Recordset
		Dim rsoldpur As New ADODB.Recordset
		Dim rsolddebitorbalance As New ADODB.Recordset
		Dim rsolddebitornew As New ADODB.Recordset
		Dim rsmrsql As New ADODB.Recordset
		Dim rstransferin As New ADODB.Recordset
		Dim rsopening As New ADODB.Recordset
		
		Dim dia1 As Object
		dia1 = myform
		
		'---------------------
		uyy = "SELECT * FROM PARAMETER"
		' The sale and transfer-out sections both read the tinreportword field from this recordset
		' to prefix transfer-in receipt numbers, so it is closed only after both loops.
		rs = Nothing : rs = New ADODB.Recordset : rs.Open(uyy, db, 3)
		
		' Slots 1 to 22 hold the headers, and slot 0 is left unused. Slot n becomes the header of
		' grid column n - 1.
		Dim pcnt(22) As String
		
		pcnt(1) = "INV NO"
		pcnt(2) = "INV DATE"
		pcnt(3) = "PARTY"
		pcnt(4) = "PRODUCT"
		pcnt(5) = "COMPANY"
		' The batch column's header comes from BatchName for this connection instead of a fixed
		' word.
		pcnt(6) = BatchName(constring)
		pcnt(7) = "QTY"
		pcnt(8) = "FREE"
		pcnt(9) = "SALE NET"
		pcnt(10) = "S AMT"
		pcnt(11) = "PUR NET"
		pcnt(12) = "P AMT"
		pcnt(13) = "DIFF AMT"
		pcnt(14) = "SALE RATE"
		pcnt(15) = "AMT"
		pcnt(16) = "PUR RATE"
		pcnt(17) = "AMT"
		pcnt(18) = "TRADE"
		pcnt(19) = "RECEIPT NO"
		pcnt(20) = "RECEIPT DATE"
		pcnt(21) = "P INV NO"
		pcnt(22) = "P INV DATE"

		' With a nonzero LetterFormat the form stays hidden but the grid is still filled and
		' logged the same way.
		If LetterFormat = 0 Then
			dia1.Show()
		Else
			dia1.Hide()
		End If

		dia1.Label3.Font = New System.Drawing.Font(dia1.Label3.Font.name.ToString, dia1.Label3.Font.size, System.Drawing.FontStyle.Bold)
		dia1.Text = "|| RATE LIST ANALYSIS ||"
		dia1.Label3.Text = "RATE DIFF ANALYSIS FROM : " & Format(cdt1, "dd/MM/yy") & " To" & Format(cdt2, "dd/MM/yy")
		
		treocnt = 0
		
		' Row 0 is the fixed header and data starts at row 1. The two spare rows are removed by
		' the final trim when nothing is added, so an empty report ends with just the header row.
		dia1.MSHFlexGrid1.Rows = 3
		dia1.MSHFlexGrid1.Cols = 22
		dia1.MSHFlexGrid1.Fixedrows = 1
		'---------------------------------------------
		treocnt = 1
		' Copies pcnt(1..22) into header columns 0..21.
		Do Until treocnt > 22
			dia1.MSHFlexGrid1.TextMatrix(0, treocnt - 1) = pcnt(treocnt)
			
			treocnt = treocnt + 1
		Loop 
		
		dia1.MSHFlexGrid1.ColWidth(0) = 1200
		dia1.MSHFlexGrid1.ColWidth(1) = 1100
		dia1.MSHFlexGrid1.ColWidth(2) = 2500
		dia1.MSHFlexGrid1.ColWidth(3) = 2500
		dia1.MSHFlexGrid1.ColWidth(4) = 2500
		dia1.MSHFlexGrid1.ColWidth(5) = 1500
		dia1.MSHFlexGrid1.ColWidth(6) = 1200
		dia1.MSHFlexGrid1.ColWidth(7) = 1200
		dia1.MSHFlexGrid1.ColWidth(8) = 1500
		dia1.MSHFlexGrid1.ColWidth(9) = 1500
		dia1.MSHFlexGrid1.ColWidth(10) = 1500
		dia1.MSHFlexGrid1.ColWidth(11) = 1500
		
		dia1.MSHFlexGrid1.ColWidth(12) = 1500
		dia1.MSHFlexGrid1.ColWidth(13) = 1500
		dia1.MSHFlexGrid1.ColWidth(14) = 1500
		dia1.MSHFlexGrid1.ColWidth(15) = 1500
		dia1.MSHFlexGrid1.ColWidth(16) = 1500
		dia1.MSHFlexGrid1.ColWidth(17) = 1300
		dia1.MSHFlexGrid1.ColWidth(18) = 1500
		dia1.MSHFlexGrid1.ColWidth(19) = 1700
		dia1.MSHFlexGrid1.ColWidth(20) = 1300
		dia1.MSHFlexGrid1.ColWidth(21) = 1400
		
		' Text columns 0-5 and 18-21 share alignment 1, numeric columns 6-17 use 7, and each
		' header cell is given the same alignment as its column.
		dia1.MSHFlexGrid1.ColAlignment(0) = 1
		dia1.MSHFlexGrid1.ColAlignmentfixed(0) = 1
		
		dia1.MSHFlexGrid1.ColAlignment(1) = 1
		dia1.MSHFlexGrid1.ColAlignmentfixed(1) = 1
		
		dia1.MSHFlexGrid1.ColAlignment(2) = 1
		dia1.MSHFlexGrid1.ColAlignmentfixed(2) = 1
		
		dia1.MSHFlexGrid1.ColAlignment(3) = 1
		dia1.MSHFlexGrid1.ColAlignmentfixed(3) = 1
		
		dia1.MSHFlexGrid1.ColAlignment(4) = 1
		dia1.MSHFlexGrid1.ColAlignmentfixed(4) = 1
		
		dia1.MSHFlexGrid1.ColAlignment(5) = 1
		dia1.MSHFlexGrid1.ColAlignmentfixed(5) = 1
		
		dia1.MSHFlexGrid1.ColAlignment(6) = 7
		dia1.MSHFlexGrid1.ColAlignmentfixed(6) = 7
		
		dia1.MSHFlexGrid1.ColAlignment(7) = 7
		dia1.MSHFlexGrid1.ColAlignmentfixed(7) = 7
		
		dia1.MSHFlexGrid1.ColAlignment(8) = 7
		dia1.MSHFlexGrid1.ColAlignmentfixed(8) = 7
		
		dia1.MSHFlexGrid1.ColAlignment(9) = 7
		dia1.MSHFlexGrid1.ColAlignmentfixed(9) = 7
		
		dia1.MSHFlexGrid1.ColAlignment(10) = 7
		dia1.MSHFlexGrid1.ColAlignmentfixed(10) = 7
		
		dia1.MSHFlexGrid1.ColAlignment(11) = 7
		dia1.MSHFlexGrid1.ColAlignmentfixed(11) = 7
		
		dia1.MSHFlexGrid1.ColAlignment(12) = 7
		dia1.MSHFlexGrid1.ColAlignmentfixed(12) = 7
		
		dia1.MSHFlexGrid1.ColAlignment(13) = 7
		dia1.MSHFlexGrid1.ColAlignmentfixed(13) = 7
		
		dia1.MSHFlexGrid1.ColAlignment(14) = 7
		dia1.MSHFlexGrid1.ColAlignmentfixed(14) = 7
		
		dia1.MSHFlexGrid1.ColAlignment(15) = 7
		dia1.MSHFlexGrid1.ColAlignmentfixed(15) = 7
		
		dia1.MSHFlexGrid1.ColAlignment(16) = 7
		dia1.MSHFlexGrid1.ColAlignmentfixed(16) = 7
		
		dia1.MSHFlexGrid1.ColAlignment(17) = 7
		dia1.MSHFlexGrid1.ColAlignmentfixed(17) = 7
		
		dia1.MSHFlexGrid1.ColAlignment(18) = 1
		dia1.MSHFlexGrid1.ColAlignmentfixed(18) = 1
		
		dia1.MSHFlexGrid1.ColAlignment(19) = 1
		dia1.MSHFlexGrid1.ColAlignmentfixed(19) = 1
		
		dia1.MSHFlexGrid1.ColAlignment(20) = 1
		dia1.MSHFlexGrid1.ColAlignmentfixed(20) = 1
		
		dia1.MSHFlexGrid1.ColAlignment(21) = 1
		dia1.MSHFlexGrid1.ColAlignmentfixed(21) = 1
		
		'---------------------------------------------
		
		treocnt = 1
		
		' Running sum of the DIFF AMT column for the current section, shown in that section's
		' total row.
		Dim grosstot As Double
		grosstot = 0
		
		'----------------------------------------------------------------
		If SALE = 1 Then
			' mrsql2 keeps product/batch pairs whose sale lines across all dates carry more than
			' one distinct rate. mrsql1 lists positive-quantity sale lines with party, product and
			' company names. The WHERE clause on mrsql1.invdate drops unmatched rows from the
			' right join and applies the date range, and lines come out by invoice date then csno.
			' Any # in p_Dt1 and p_Dt2 is stripped before they are wrapped in # delimiters.
			uyy = "select mrsql1.pno1,mrsql1.btch,mrsql1.invno,mrsql1.rate,mrsql1.quantity,mrsql1.freequantity,mrsql1.discountper,mrsql1.discount,mrsql1.discountrs,invdate,PNAME1,PRODUCTNAME,COMPANY1,mrsql1.csno from (SELECT saledetail.pno1,saledetail.batchno as btch,saledetail.invno,saledetail.rate,saledetail.quantity,saledetail.freequantity,saledetail.discountper, saledetail.discount,saledetail.discountrs,sale.invdate,PARTY1.pname AS PNAME1, product.pname AS PRODUCTNAME,PARTY2.pname AS COMPANY1,sale.csno FROM ((((saledetail INNER JOIN sale ON sale.invno=saledetail.invno)LEFT JOIN party AS PARTY1  ON party1.pcode=sale.pcode)LEFT JOIN product ON product.pno1=saledetail.pno1)LEFT JOIN party AS PARTY2 ON PARTY2.pcode=product.company)where  quantity>0 order by sale.invdate) as mrsql1 right join ( select prodcode,product,batchno,count(salerate) as ratediff from(select distinct pno1 as prodcode,pname as product,batchno,rate as salerate from (select distinct saledetail.invno,saledetail.pno1,product.pname,saledetail.batchno,saledetail.rate from saledetail left join product on saledetail.pno1=product.pno1) order by pname)group by prodcode,product,batchno having count(salerate) >1 order by product) as mrsql2 on (mrsql1.pno1=mrsql2.prodcode and mrsql1.btch=mrsql2.batchno) where mrsql1.invdate between # " & Replace(p_Dt1, "#", "") & "# and # " & Replace(p_Dt2, "#", "") & "# and mrsql1.quantity>0 order by mrsql1.invdate,mrsql1.csno"
			' Cursor type 3 is a static cursor, which gives the RecordCount and AbsolutePosition
			' values the loop relies on.
			rsmrsql = Nothing : rsmrsql = New ADODB.Recordset : rsmrsql.Open(uyy, db, 3)
			
			If rsmrsql.RecordCount > 0 Then rsmrsql.MoveFirst()
			
			lngtotalrecords = rsmrsql.RecordCount
			
			Do While Not rsmrsql.EOF
				Dim sptprodname As String
				Dim sptbtchno As String
				Dim sptinvno As String
				Dim needpurchaseinfo As Integer
				Dim sptpname As String
				Dim sptproductname As String
				Dim sptproductno As Long
				Dim spttradegross As Double
				Dim spttradediscount As Double
				Dim spttradediscountrs As Double
				Dim spttrade As Double
				Dim spfindgrossamt As Double
				Dim sptcrpno1 As Double
				Dim spttdiscount As Double
				Dim retvalue2 As Integer
				Dim lnglastpurchasepno1 As Long
				Dim strmsg2 As String
				Dim ptotalafterload1 As Integer
				Dim lastbatchno As String
				Dim point As Double
				Dim sptplsnum As Integer
				Dim findrateslno As Long
				Dim findrateinvno As String
				Dim TestRS As ADODB.Recordset
				
				Dim sptqty As Double
				Dim sptfreeqty As Double

				sptproductno = 0
				sptbtchno = ""
				sptplsnum = 0
				findrateslno = 0
				findrateinvno = ""
				
				
				strmsg2 = " Rate List Analysis , Rate Diff From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
				
				' The 1-based position of the current record drives the progress handling below.
				j = rsmrsql.AbsolutePosition
				
				jj = j
				
				' The first record opens the progress display and keeps its handle in retvalue.
				' Every later record asks pmsProcessStatus about that handle.
				If Val(jj) = 1 Then
					retvalue = pmsSetProcess("Please Wait !!! Preparing Report.....", strmsg2)
				Else
					' When the status call returns true, the run stops here: progress is closed,
					' the connection is closed, and the grid keeps only the rows already written,
					' with no total row.
					If pmsProcessStatus(retvalue, "") Then
						Call pmsCloseProcess(retvalue)
						db.Close()
						Exit Sub
					End If
				End If
				
				uyy = "Gathering Information....."
				'-----------------------------------------------
				sptproductno = rsmrsql.Fields("pno1").Value
				sptbtchno = rsmrsql.Fields("btch").Value
				strinvno = rsmrsql.Fields("invno").Value
				'see if last batch is afected by purchase
				uyy = "select stock.* from stock where pno1=" & LTrim(RTrim(Str(sptproductno))) & " and batchno='" & Replace(LTrim(RTrim(sptbtchno)), "'", "''") & "'"
				rsoldpur = Nothing : rsoldpur = New ADODB.Recordset : rsoldpur.Open(uyy, db, 3)
				
				If rsoldpur.RecordCount > 0 Then rsoldpur.MoveFirst()
				
				dbladdtradeamount = 0
				Dim dblAddTradeEditRate As Double
				Dim dblretailorwholerate As Double
				Dim dblmrp As Double
				Dim fieldsadded2 As Integer
				dblAddTradeEditRate = 0
				
				
				salesrate = 0
				
				' The rate is rounded to two decimals before the gross is worked out. Column 13
				' shows the unrounded rate, formatted. For example 10.456 becomes 10.46 here.
				salesrate = Format(rsmrsql.Fields("rate").Value, "########0.00")

				dbl = rsmrsql.Fields("quantity").Value
				dblfree = rsmrsql.Fields("freequantity").Value

				dbl = dbl
				
				' Gross covers only billed quantity and free units are not charged.
				spttradegross = salesrate * dbl
				dblAddTradeamount = 0
				spttradediscount = rsmrsql.Fields("discountper").Value
				spttradediscountrs = rsmrsql.Fields("discount").Value
				dbltradediscount = 0
				
				' With a percent discount, the amount is the rounded percent of gross plus the
				' line's discountrs. For example a gross of 50 at 10% with discountrs 2 gives 5 +
				' 2 = 7. With a zero percent, the discount is taken from dblDiscount, which this
				' method leaves at zero.
				If spttradediscount <> 0 Then
					dbltradediscount = Format((spttradegross * spttradediscount) / 100, "########0.00")
					dbltradediscount = Format(dbltradediscount + rsmrsql.Fields("discountrs").Value, "#######0.00")
				Else
					dblAddTradeDisc = 0
					dbltradediscount = dblDiscount
				End If
				
				dbladdtradeamount = 0
				
				spttrade = 0
				
				' The net unit price spreads the discounted gross over billed plus free units.
				' Continuing the example with quantity 5 and free 1, (50 - 7) / 6 = 7.1667, shown
				' as 7.17. The query admits only quantity > 0, so the divisor starts from a
				' positive number.
				spttrade = (spttradegross + dbladdtradeamount - dbltradediscount) / (dbl + dblfree)
				
				' SALE- marks the row's source so sale rows can be told apart from TOUT- rows in
				' the same grid.
				dia1.MSHFlexGrid1.TextMatrix(treocnt, 0) = "SALE-" + LTrim(RTrim(rsmrsql.Fields("invno").Value))
				dia1.MSHFlexGrid1.TextMatrix(treocnt, 1) = Format(rsmrsql.Fields("invdate").Value, "dd/MM/yy")
				dia1.MSHFlexGrid1.TextMatrix(treocnt, 2) = rsmrsql.Fields("pname1").Value
				dia1.MSHFlexGrid1.TextMatrix(treocnt, 3) = rsmrsql.Fields("pRODUCTNAME").Value
				dia1.MSHFlexGrid1.TextMatrix(treocnt, 4) = rsmrsql.Fields("COMPANY1").Value
				dia1.MSHFlexGrid1.TextMatrix(treocnt, 5) = rsmrsql.Fields("btch").Value
				dia1.MSHFlexGrid1.TextMatrix(treocnt, 6) = rsmrsql.Fields("quantity").Value
				dia1.MSHFlexGrid1.TextMatrix(treocnt, 7) = Format(rsmrsql.Fields("freequantity").Value, "########0.0")

				' Columns 8-9 show the net unit price and the net value of billed quantity. Free
				' units are left out of the value even though they lowered the unit price.
				dia1.MSHFlexGrid1.TextMatrix(treocnt, 8) = Format(spttrade, "########0.00")
				dia1.MSHFlexGrid1.TextMatrix(treocnt, 9) = Format(spttrade * rsmrsql.Fields("quantity").Value, "########0.00")
				' The stock row's netrate is the cost side of the comparison.
				dia1.MSHFlexGrid1.TextMatrix(treocnt, 10) = Format(rsoldpur.Fields("netrate").Value, "########0.00")

				dia1.MSHFlexGrid1.TextMatrix(treocnt, 11) = Format(rsoldpur.Fields("netrate").Value * rsmrsql.Fields("quantity").Value, "########0.00") ' This Related to Purchase

				' DIFF AMT is cost value minus net sale value, so a positive figure means the
				' goods went out below cost. With netrate 8 and the example above, 5 × 8 - 5 ×
				' 7.1667 = 4.17.
				dia1.MSHFlexGrid1.TextMatrix(treocnt, 12) = Format((rsmrsql.Fields("quantity").Value * rsoldpur.Fields("netrate").Value) - (spttrade * rsmrsql.Fields("quantity").Value), "########0.00") ' This related to purchase
				' The formatted two-decimal difference is what gets summed, so the total matches
				' the rounded figures in column 12.
				grosstot = grosstot + Format((rsmrsql.Fields("quantity").Value * rsoldpur.Fields("netrate").Value) - (spttrade * rsmrsql.Fields("quantity").Value), "########0.00")
				dia1.MSHFlexGrid1.TextMatrix(treocnt, 13) = Format(rsmrsql.Fields("rate").Value, "########0.00")
				dia1.MSHFlexGrid1.TextMatrix(treocnt, 14) = Format(rsmrsql.Fields("rate").Value * rsmrsql.Fields("quantity").Value, "########0.00")
				dia1.MSHFlexGrid1.TextMatrix(treocnt, 15) = Format(rsoldpur.Fields("purchaserate").Value, "########0.00")
				dia1.MSHFlexGrid1.TextMatrix(treocnt, 16) = Format(rsoldpur.Fields("purchaserate").Value * rsmrsql.Fields("quantity").Value, "########0.00")
				
				dia1.MSHFlexGrid1.TextMatrix(treocnt, 17) = Format(rsoldpur.Fields("traderate").Value, "########0.00")
				
				' jj is reused here as a flag that is set when either receipt lookup finds a
				' source.
				jj = 0
				
				
				' Purchase lines for this product and batch, ordered by purchase sno. Only the
				' first one, the lowest sno, fills the receipt columns.
				uyy = "select purchase.sno,purchase.sdate,purchase.invno,purchase.invdate from (purchasedetail INNER JOIN PURCHASE ON purchase.sno=purchasedetail.sno) where pno1=" & LTrim(RTrim(Str(sptproductno))) & " and batchno='" & Replace(LTrim(RTrim(sptbtchno)), "'", "''") & "' order by PURCHASE.sno"
				TestRS = Nothing : TestRS = New ADODB.Recordset : TestRS.Open(uyy, db, 3)
				
				If TestRS.RecordCount > 0 Then
					TestRS.MoveFirst()
					
					dia1.MSHFlexGrid1.TextMatrix(treocnt, 18) = "Pur-" + LTrim(RTrim(TestRS.Fields("sno").Value))
					dia1.MSHFlexGrid1.TextMatrix(treocnt, 19) = Format(TestRS.Fields("sdate").Value, "dd/MM/yy")
					
					dia1.MSHFlexGrid1.TextMatrix(treocnt, 20) = TestRS.Fields("invno").Value
					dia1.MSHFlexGrid1.TextMatrix(treocnt, 21) = Format(TestRS.Fields("invdate").Value, "dd/MM/yy")
					
					jj = 1
				End If
				
				
				'---------------------------------
				If Not IsNothing(TestRS) Then
					If TestRS.State = 1 Then TestRS.Close()
					TestRS = Nothing
				End If
				'---------------------------------
				
				uyy = "select transferindetail.*,TRANSFERIN.SDATE,transferin.invno,TRANSFERIN.INVDATE from transferindetail INNER JOIN TRANSFERIN ON TRANSFERIN.SNO=TRANSFERINDETAIL.SNO where pno1=" & LTrim(RTrim(Str(sptproductno))) & " and batchno='" & Replace(LTrim(RTrim(sptbtchno)), "'", "''") & "' order by TRANSFERIN.sno"
				rstransferin = Nothing : rstransferin = New ADODB.Recordset
				rstransferin.Open(uyy, db, 3)
				
				If rstransferin.RecordCount > 0 Then
					rstransferin.MoveFirst()
					
					' The receipt label is the PARAMETER table's tinreportword, then a hyphen,
					' then the transfer-in sno.
					dia1.MSHFlexGrid1.TextMatrix(treocnt, 18) = rs.Fields("tinreportword").Value + "-" + LTrim(RTrim(rstransferin.Fields("sno").Value))
					dia1.MSHFlexGrid1.TextMatrix(treocnt, 19) = Format(rstransferin.Fields("sdate").Value, "dd/MM/yy")
					dia1.MSHFlexGrid1.TextMatrix(treocnt, 20) = rstransferin.Fields("invno").Value
					dia1.MSHFlexGrid1.TextMatrix(treocnt, 21) = Format(rstransferin.Fields("invdate").Value, "dd/MM/yy")
					
					jj = 1
				End If
				
				If Not IsNothing(rstransferin) Then
					If rstransferin.State = 1 Then rstransferin.Close()
					rstransferin = Nothing
				End If
				'-------------------------
				If jj = 0 Then
					dia1.MSHFlexGrid1.TextMatrix(treocnt, 18) = "Opening Stock"
				End If
				
				' Only the first matching stock row is read for each line, and the recordset is
				' then closed.
				rsoldpur.MoveNext()
				' The grid grows one row per data line, so treocnt always points at an existing
				' empty row.
				dia1.MSHFlexGrid1.Rows = dia1.MSHFlexGrid1.Rows + 1
				treocnt = treocnt + 1
				
				If Not IsNothing(rsoldpur) Then
					If rsoldpur.State = 1 Then rsoldpur.Close()
					rsoldpur = Nothing
				End If
				
				rsmrsql.MoveNext()
			Loop 
			
			' The row that treocnt reaches after the loop is skipped as a spacer and the total
			' goes on the next row. With two data lines in rows 1-2, row 3 stays blank and the
			' total lands in row 4.
			If rsmrsql.RecordCount > 0 Then
				dia1.MSHFlexGrid1.Rows = dia1.MSHFlexGrid1.Rows + 1
				treocnt = treocnt + 1
				dia1.MSHFlexGrid1.row = treocnt
				dia1.MSHFlexGrid1.col = 11
				dia1.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
				dia1.MSHFlexGrid1.TextMatrix(treocnt, 11) = "TOTAL AMT : "
				dia1.MSHFlexGrid1.row = treocnt
				dia1.MSHFlexGrid1.col = 12
				dia1.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
				dia1.MSHFlexGrid1.TextMatrix(treocnt, 12) = Format(Val(grosstot), "########0.00")
				' Two more spare rows are added so a following TOUT section starts after a blank
				' row. The final trim removes the surplus.
				dia1.MSHFlexGrid1.Rows = dia1.MSHFlexGrid1.Rows + 2
				treocnt = treocnt + 2
			End If
			If Not IsNothing(rsmrsql) Then
				If rsmrsql.State = 1 Then rsmrsql.Close()
				rsmrsql = Nothing
			End If
		End If
		
		If TOUT = 1 Then
			
			' Each section totals its own differences.
			grosstot = 0
			' The same query shape as the sale section, run against the transfer-out tables. Rates
			' are compared within transfer-out lines only.
			uyy = "select mrsql1.pno1,mrsql1.btch,mrsql1.invno,mrsql1.rate,mrsql1.quantity,mrsql1.freequantity,mrsql1.discountper,mrsql1.discount,mrsql1.discountrs,invdate,PNAME1,PRODUCTNAME,COMPANY1,mrsql1.csno from (SELECT transferoutdetail.pno1,transferoutdetail.batchno as btch,transferoutdetail.invno,transferoutdetail.rate,transferoutdetail.quantity,transferoutdetail.freequantity,transferoutdetail.discountper, transferoutdetail.discount,transferoutdetail.discountrs,transferout.invdate,PARTY1.pname AS PNAME1, product.pname AS PRODUCTNAME,PARTY2.pname AS COMPANY1,transferout.csno FROM ((((transferoutdetail INNER JOIN transferout ON transferout.invno=transferoutdetail.invno) LEFT JOIN party AS PARTY1  ON party1.pcode=transferout.pcode)LEFT JOIN product ON product.pno1=transferoutdetail.pno1)LEFT JOIN party AS PARTY2 ON PARTY2.pcode=product.company)where  quantity>0 order by transferout.invdate) as mrsql1 right join (  select prodcode,product,batchno,count(transferoutrate) as ratediff from(select distinct pno1 as prodcode,pname as product,batchno,rate as transferoutrate from (select distinct transferoutdetail.invno,transferoutdetail.pno1,product.pname,transferoutdetail.batchno,transferoutdetail.rate from  transferoutdetail left join product on transferoutdetail.pno1=product.pno1) order by pname)group by prodcode,product,batchno having count(transferoutrate) >1 order by product) as mrsql2 on (mrsql1.pno1=mrsql2.prodcode and mrsql1.btch=mrsql2.batchno) where mrsql1.invdate between # " & Replace(p_Dt1, "#", "") & "# and # " & Replace(p_Dt2, "#", "") & "# and mrsql1.quantity>0 order by mrsql1.invdate,mrsql1.csno"
			rssale = Nothing : rssale = New ADODB.Recordset : rssale.Open(uyy, db, 3)
			
			If rssale.RecordCount > 0 Then rssale.MoveFirst()
			
			' No progress display is opened or checked in this section, so it always runs to the
			' end.
			Do While Not rssale.EOF
				uyy = "Gathering Information....."
				
				'-----------------------------------------------
				lnglastsalepno1 = rssale.Fields("pno1").Value
				strbatchno = rssale.Fields("btch").Value
				strinvno = rssale.Fields("invno").Value
				
				'see if last batch is afected by purchase
				uyy = "select stock.* from stock where pno1=" & LTrim(RTrim(Str(lnglastsalepno1))) & " and batchno='" & Replace(LTrim(RTrim(strbatchno)), "'", "''") & "'"
				rsoldpur = Nothing : rsoldpur = New ADODB.Recordset : rsoldpur.Open(uyy, db, 3)
				
				If rsoldpur.RecordCount > 0 Then rsoldpur.MoveFirst()
				
				dbladdtradeamount = 0
				Dim dblNetRate As Double
				Dim dblAddTradeEditRate As Double
				Dim dblretailorwholerate As Double
				Dim dblAddEsp As Double
				Dim dblmrp As Double
				Dim fieldsadded2 As Integer
				dblAddTradeEditRate = 0
				
				dblnettamt = 0
				salesrate = 0
				' The pricing steps below follow the sale section's steps, using different
				' variable names.
				salesrate = Format(rssale.Fields("rate").Value, "########0.00")
				
				dbl = rssale.Fields("quantity").Value
				dblfree = rssale.Fields("freequantity").Value
				
				dbl = dbl
				
				dbltradegross = salesrate * dbl
				dblAddTradeamount = 0
				dbltradediscount = rssale.Fields("discountper").Value
				dbltradeamount = rssale.Fields("discount").Value
				dblTradeDiscountRs = 0
				
				If dbltradediscount <> 0 Then
					dblTradeDiscountRs = Format((dbltradegross * dbltradediscount) / 100, "########0.00")
					dblTradeDiscountRs = Format(dblTradeDiscountRs + rssale.Fields("discountrs").Value, "#######0.00")
				Else
					dblAddTradeDisc = 0
					dblTradeDiscountRs = dblDiscount
				End If
				
				dbladdtradeamount = 0
				
				dblnettamt = 0
				
				dblnettamt = (dbltradegross + dbladdtradeamount - dblTradeDiscountRs) / (dbl + dblfree)
				
				' The invoice number goes through Str, which expects a numeric value.
				dia1.MSHFlexGrid1.TextMatrix(treocnt, 0) = "TOUT-" & LTrim(RTrim(Str(rssale.Fields("invno").Value)))
				' Unlike the sale section, the invoice date is written as it comes from the field,
				' without the dd/MM/yy format.
				dia1.MSHFlexGrid1.TextMatrix(treocnt, 1) = rssale.Fields("invdate").Value
				dia1.MSHFlexGrid1.TextMatrix(treocnt, 2) = rssale.Fields("pname1").Value
				dia1.MSHFlexGrid1.TextMatrix(treocnt, 3) = rssale.Fields("PRODUCTNAME").Value
				dia1.MSHFlexGrid1.TextMatrix(treocnt, 4) = rssale.Fields("COMPANY1").Value
				dia1.MSHFlexGrid1.TextMatrix(treocnt, 5) = rssale.Fields("btch").Value
				dia1.MSHFlexGrid1.TextMatrix(treocnt, 6) = rssale.Fields("quantity").Value
				dia1.MSHFlexGrid1.TextMatrix(treocnt, 7) = Format(Val(rssale.Fields("freequantity").Value), "########0.0")
				dia1.MSHFlexGrid1.TextMatrix(treocnt, 8) = Format(dblnettamt, "########0.00")
				dia1.MSHFlexGrid1.TextMatrix(treocnt, 9) = Format(dblnettamt * Val(rssale.Fields("quantity").Value), "########0.00")
				dia1.MSHFlexGrid1.TextMatrix(treocnt, 10) = Format(rsoldpur.Fields("netrate").Value, "########0.00")
				dia1.MSHFlexGrid1.TextMatrix(treocnt, 11) = Format(rsoldpur.Fields("netrate").Value * rssale.Fields("quantity").Value, "########0.00") ' This Related to Purchase
				dia1.MSHFlexGrid1.TextMatrix(treocnt, 12) = Format((rssale.Fields("quantity").Value * rsoldpur.Fields("netrate").Value) - (dblnettamt * rssale.Fields("quantity").Value), "########0.00") ' This related to purchase
				grosstot = grosstot + Format((rssale.Fields("quantity").Value * rsoldpur.Fields("netrate").Value) - (dblnettamt * rssale.Fields("quantity").Value), "########0.00")
				dia1.MSHFlexGrid1.TextMatrix(treocnt, 13) = Format(rssale.Fields("rate").Value, "########0.00")
				dia1.MSHFlexGrid1.TextMatrix(treocnt, 14) = Format(rssale.Fields("rate").Value * rssale.Fields("quantity").Value, "########0.00")
				dia1.MSHFlexGrid1.TextMatrix(treocnt, 15) = Format(rsoldpur.Fields("purchaserate").Value, "########0.00")
				dia1.MSHFlexGrid1.TextMatrix(treocnt, 16) = Format(rsoldpur.Fields("purchaserate").Value * rssale.Fields("quantity").Value, "########0.00")
				
				dia1.MSHFlexGrid1.TextMatrix(treocnt, 17) = Format(rsoldpur.Fields("traderate").Value, "########0.00")
				
				' Transfer-out rows are traced only to a transfer-in receipt. There is no purchase
				' lookup here, so a batch with no transfer-in shows as Opening Stock.
				uyy = "select transferindetail.*,TRANSFERIN.INVNO,TRANSFERIN.SDATE,TRANSFERIN.INVDATE from transferindetail INNER JOIN TRANSFERIN ON TRANSFERIN.SNO=TRANSFERINDETAIL.SNO where pno1=" & LTrim(RTrim(Str(lnglastsalepno1))) & " and batchno='" & Replace(LTrim(RTrim(strbatchno)), "'", "''") & "' order by TRANSFERIN.sno"
				rstransferin = Nothing : rstransferin = New ADODB.Recordset
				rstransferin.Open(uyy, db, 3)
				
				If rstransferin.RecordCount > 0 Then
					rstransferin.MoveFirst()
					
					dia1.MSHFlexGrid1.TextMatrix(treocnt, 18) = rs.Fields("tinreportword").Value + "-" + LTrim(RTrim(rstransferin.Fields("sno").Value))
					dia1.MSHFlexGrid1.TextMatrix(treocnt, 19) = Format(rstransferin.Fields("sdate").Value, "dd/MM/yy")
					dia1.MSHFlexGrid1.TextMatrix(treocnt, 20) = rstransferin.Fields("invno").Value
					dia1.MSHFlexGrid1.TextMatrix(treocnt, 21) = Format(rstransferin.Fields("invdate").Value, "dd/MM/yy")
				Else
					dia1.MSHFlexGrid1.TextMatrix(treocnt, 18) = "Opening Stock"
				End If
				
				If Not IsNothing(rstransferin) Then
					If rstransferin.State = 1 Then rstransferin.Close()
					rstransferin = Nothing
				End If
				
				rsoldpur.MoveNext()
				dia1.MSHFlexGrid1.Rows = dia1.MSHFlexGrid1.Rows + 1
				treocnt = treocnt + 1
				If Not IsNothing(rsoldpur) Then
					If rsoldpur.State = 1 Then rsoldpur.Close()
					rsoldpur = Nothing
				End If
				
				rssale.MoveNext()
			Loop 
			' Same spacer-then-total layout as the sale section. treocnt is not advanced past the
			' two spare rows because nothing is written after this.
			If rssale.RecordCount > 0 Then
				dia1.MSHFlexGrid1.Rows = dia1.MSHFlexGrid1.Rows + 1
				treocnt = treocnt + 1
				dia1.MSHFlexGrid1.row = treocnt
				dia1.MSHFlexGrid1.col = 11
				dia1.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
				dia1.MSHFlexGrid1.TextMatrix(treocnt, 11) = "TOTAL AMT : "
				dia1.MSHFlexGrid1.row = treocnt
				dia1.MSHFlexGrid1.col = 12
				dia1.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
				dia1.MSHFlexGrid1.TextMatrix(treocnt, 12) = Format(grosstot, "########0.00")
				dia1.MSHFlexGrid1.Rows = dia1.MSHFlexGrid1.Rows + 2
				
			End If
			
		End If
		
		' Removes the two spare rows left by the last section. When neither section produced
		' records, Rows goes from 3 to 1, leaving just the header.
		dia1.MSHFlexGrid1.Rows = dia1.MSHFlexGrid1.Rows - 2
		treocnt = treocnt - 2
		
		' The PARAMETER recordset can close only now, because both sections read tinreportword
		' from it.
		If Not IsNothing(rs) Then
			If rs.State = 1 Then rs.Close()
			rs = Nothing
		End If
		
		If Not IsNothing(rssale) Then
			If rssale.State = 1 Then rssale.Close()
			rssale = Nothing
		End If
		Dim cnt As Integer
		cnt = 0
		
		' Logs the form title and at most 200 characters of the range caption for the login
		' operator.
		WriteUserlog(dia1.Text, Mid(dia1.Label3.Text, 1, 200), constring, LoginOperator)
		
		dia1 = Nothing
		' Progress is opened only in the sale section, so it is closed only when SALE = 1.
		If SALE = 1 Then pmsCloseProcess(retvalue)
		db.Close()
		rssale = Nothing
		rs = Nothing
		rspurchase = Nothing
		rssale = Nothing
		rs = Nothing
		rspurchase = Nothing
		rsoldpur = Nothing
		rsolddebitorbalance = Nothing
		rsolddebitornew = Nothing
		rsmrsql = Nothing
		' A garbage collection is forced after the COM recordsets and connection have been
		' released.
		GC.Collect()
	End Sub
End Class
