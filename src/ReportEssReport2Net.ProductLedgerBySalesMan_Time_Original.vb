Partial Public Class ReportEssReport2Net
#Region "ProductLedgerBySalesMan_Time_Original"
	''' <summary>
	''' Fills myform's MSHFlexGrid with a per-product road challan report for the salespersons in
	''' form11var. The product rows come from the caller's SQL in P_S, and all queries run over one
	''' ADODB connection opened from constring. Unless UseReadyStock is 1 and C_BeforeAfter is 0, a
	''' nine-column layout reads amounts straight from P_S's rows, adds issue sums and the latest
	''' stock rate, and writes one grid row per run of consecutive records sharing prod and msale.
	''' Otherwise a twelve-column layout uses P_S only for product numbers and runs separate sale,
	''' return, issue and opening-balance lookups per product. When MarketLift is 1 a return listing
	''' grouped by customer is appended, then the form is shown, the action logged and the
	''' connection closed. On Error Resume Next covers the whole routine, so a failed query or field
	''' read skips that statement and leaves its target variable or cell unchanged.
	''' </summary>
	Public Sub ProductLedgerBySalesMan_Time_Original(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal form11var As Object, ByVal C_BeforeAfter As Integer, ByVal MarketLift As Object, ByVal UseReadyStock As Object, ByVal P_S As Object, ByVal selectrate As Object, ByVal hhsale As String, ByVal qtype As Integer, ByVal Q_ucase As Integer, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")
		Dim i As Object
		Dim sortTypeName As String
		Dim NoOfCase As Integer
		Dim irow As Integer
		Dim ProcessNo As Integer
		Dim cno As Double
		Dim Total_isQty As Double
		' From here every runtime error is skipped and execution continues with the next
		' statement. Much of the logic leans on this: a read from an empty recordset leaves the
		' variable at whatever it was reset to just before.
		On Error Resume Next
		Dim objPmsErrorLog As New clsPmsErrorLog
		Dim cn As New ADODB.Connection
		' This single connection serves every recordset and command below. It is closed either at
		' the end or when the progress dialog is cancelled.
		cn.Open(constring)
		' Clearing rows and columns first discards any previous report before either layout
		' rebuilds its header.
		myform.mshflexgrid1.rows = 0
		myform.mshflexgrid1.set_cols(0)
		Dim TTitle As String
		Dim StSql As String
		Dim mcust As String
		Dim StSql2 As String
		Dim issueSql As String
		Dim SECTEXT2 As String
		Dim SaleQtyFull As String
		Dim strBILLUSED As String
		Dim TProgStr As String
		Dim RetQtyFull As String
		Dim TotalIssueText As String
		Dim Mprodnam As String
		Dim iCountInt As Integer
		Dim returnCount As Integer
		Dim TRecNo As Long
		Dim CBStock As Double
		Dim Tot_amt As Double
		Dim ComPart As Double
		Dim ComPart2 As Double
		Dim SRQty As Double
		Dim SaleRate As Double
		Dim giltstock1 As Double
		Dim MsaleQty As Double
		Dim giltstock2 As Double
		Dim companyissue As Double
		Dim Cur_stockQty As Double
		Dim XSaleFreeQty As Double
		Dim SaleQty As Double
		Dim SubTotCount As Double
		Dim GtotBlnc As Double
		Dim SubTotAmt As Double
		Dim SubTotBlnc As Double
		Dim GtotAmt As Double
		Dim GtotCount As Double
		Dim billing As Double
		Dim AmtPrice As Double
		Dim Tot_OPEN As Double
		Dim ClView As Double
		Dim pqr5 As Double
		Dim OView As Double
		Dim Tot_Blnc As Double
		Dim TotalPno1 As Double
		Dim TotalOrderQty As Double
		Dim Msaleamt As Double
		Dim TotalRecord As Long
		Dim Purchase As Object
		Dim rs1 As New ADODB.Recordset
		Dim rs As New ADODB.Recordset
		Dim rs2 As New ADODB.Recordset
		Dim rsOrderQty As New ADODB.Recordset
		Dim rs5en As New ADODB.Recordset
		Dim rssaleordreport As New ADODB.Recordset
		Dim rs3 As New ADODB.Recordset
		Dim rs4 As New ADODB.Recordset
		Dim rs9 As New ADODB.Recordset
		Dim rs7 As New ADODB.Recordset
		Dim rs5 As New ADODB.Recordset
		Dim rs6 As New ADODB.Recordset
		Dim rs8 As New ADODB.Recordset
		Dim rs10en As New ADODB.Recordset
		Dim firstcolval(12) As String
		Dim BalanceQty As Object, TrueBal As Object
		Dim SECTEXT3(2) As String
		
		'*****TOTAL PRODUCT COUNT......
		rs5en = Nothing
		rs5en = New ADODB.Recordset
		' Cursor type 3 is a static cursor and lock type -1 is unspecified; every Open here uses
		' this pair. The static cursor is what gives usable RecordCount and AbsolutePosition
		' values on rs2 and on the return listing.
		rs5en.Open("select count(*) as PCount from product", cn, 3, -1)
		TotalPno1 = 0
		TotalPno1 = rs5en.Fields("PCount").Value
		rs2 = Nothing
		rs2 = New ADODB.Recordset
		' rs2 drives both layouts. The nine-column layout reads PNO1, noofcase, qwe5, qwe2, prod
		' and msale from it, while the twelve-column layout reads only pno1. Later P_S is reused
		' as a scratch string for per-product SQL, which works because rs2 is already open by
		' then.
		rs2.Open(P_S, cn, 3, -1)
		
		If rs2.RecordCount > 0 Then
			rs2.MoveFirst()
		End If
		
		' The nine-column layout is chosen whenever UseReadyStock is not 1 or C_BeforeAfter is not
		' 0. Only the combination UseReadyStock = 1 with C_BeforeAfter = 0 reaches the
		' twelve-column layout.
		If UseReadyStock <> 1 Or C_BeforeAfter <> 0 Then
			' irow is still 0 on entry, so the header is always built here.
			If irow = 0 Then
				myform.MSHFlexGrid1.rows = 2
				myform.MSHFlexGrid1.set_Cols(9)
				myform.MSHFlexGrid1.Fixedrows = 1
				' firstcolval is filled from index 1, and the loop below writes entry n into
				' column n-1 of the fixed row. Alignment 1 left-aligns the product name and
				' alignment 7 right-aligns the numeric columns.
				firstcolval(1) = "PRODUCT NAME"
				myform.mshflexgrid1.set_ColWidth(0, 3500)
				myform.mshflexgrid1.set_ColAlignment(0, 1)
				myform.mshflexgrid1.set_ColAlignmentFixed(0, 1)
				firstcolval(2) = "AMT"
				myform.mshflexgrid1.set_ColWidth(1, 1500)
				myform.mshflexgrid1.set_ColAlignment(1, 7)
				myform.mshflexgrid1.set_ColAlignmentFixed(1, 7)
				firstcolval(3) = "ISSUE"
				myform.mshflexgrid1.set_ColWidth(2, 1200)
				myform.mshflexgrid1.set_ColAlignment(2, 7)
				myform.mshflexgrid1.set_ColAlignmentFixed(2, 7)
				firstcolval(4) = "RETURN"
				myform.mshflexgrid1.set_ColWidth(3, 1500)
				myform.mshflexgrid1.set_ColAlignment(3, 7)
				myform.mshflexgrid1.set_ColAlignmentFixed(3, 7)
				firstcolval(5) = "SALE"
				myform.mshflexgrid1.set_ColWidth(4, 1500)
				myform.mshflexgrid1.set_ColAlignment(4, 7)
				myform.mshflexgrid1.set_ColAlignmentFixed(4, 7)
				firstcolval(6) = "BALANCE"
				myform.mshflexgrid1.set_ColWidth(5, 1500)
				myform.mshflexgrid1.set_ColAlignment(5, 7)
				myform.mshflexgrid1.set_ColAlignmentFixed(5, 7)
				firstcolval(7) = "MRP"
				myform.mshflexgrid1.set_ColWidth(6, 1500)
				myform.mshflexgrid1.set_ColAlignment(6, 7)
				myform.mshflexgrid1.set_ColAlignmentFixed(6, 7)
				firstcolval(8) = "BALANCE AMT"
				myform.mshflexgrid1.set_ColWidth(7, 1700)
				myform.mshflexgrid1.set_ColAlignment(7, 7)
				myform.mshflexgrid1.set_ColAlignmentFixed(7, 7)
				firstcolval(9) = "RATE"
				myform.mshflexgrid1.set_ColWidth(8, 1500)
				myform.mshflexgrid1.set_ColAlignment(8, 7)
				myform.mshflexgrid1.set_ColAlignmentFixed(8, 7)
				
				' irow is borrowed as the header counter and ends at 10, which is why it is set
				' back to 1 afterwards.
				For irow = 1 To 9
					myform.mshflexgrid1.set_TextMatrix(0, irow - 1, firstcolval(irow))
				Next
				myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
				
				myform.Text = "|| Special Report Salesman Wise Road Challan Report ||"
				myform.Label3.Text = "Road Challan Salesman Wise Special Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
				' From here irow always names the last grid row, so rows equals irow + 1; every
				' advance below increments both together.
				irow = 1
			End If
			
			Tot_amt = 0
			strBILLUSED = ""
			
			'*** if billing based on original query,not temp file.
			If hhsale <> "" Then
				' With bill numbers in hhsale, row 1 shows the text from
				' Sk_GetCompOrderBilldetails, and product rows start at row 2.
				strBILLUSED = Sk_GetCompOrderBilldetails(constring, hhsale, 2)
				myform.MSHFlexGrid1.set_TextMatrix(irow, 0, "BILLS USED : " & strBILLUSED)
				myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
				irow = irow + 1
			End If
			Tot_Blnc = 0
			TotalOrderQty = 0
			
			rsOrderQty = Nothing
			rsOrderQty = New ADODB.Recordset
			rsOrderQty.Open("select count(*) as c_count from orderindetail", cn, 3, -1)
			If IsDBNull(rsOrderQty.Fields("c_count").Value) = False Then
				TotalOrderQty = rsOrderQty.Fields("c_count").Value
			End If
			
			While Not rs2.EOF
				' AbsolutePosition is 1 on the first record, which opens the progress dialog. Each
				' later record polls the dialog, and if pmsProcessStatus returns true the dialog
				' and connection are closed and the routine exits, leaving the rows written so far
				' in the grid.
				iCountInt = rs2.AbsolutePosition
				TRecNo = iCountInt
				TTitle = "Road Challan SalesMan Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
				If Val(TRecNo) = 1 Then
					ProcessNo = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", TTitle)
				Else
					If SK_ModGlobal.pmsProcessStatus(ProcessNo, "") Then
						SK_ModGlobal.pmsCloseProcess(ProcessNo)
						cn.Close()
						Exit Sub
					End If
				End If
				TProgStr = "Gathering Information....."
				
				' cno is spliced into every per-product query. Str puts a leading space before a
				' positive number (Str(42) gives " 42"), hence the LTrim and RTrim wrappers.
				cno = rs2.Fields("PNO1").Value
				
				NoOfCase = rs2.Fields("noofcase").Value
				' A zero case size becomes 1, so CaseConvFull never receives 0 from this record.
				If NoOfCase = 0 Then
					NoOfCase = 1
				End If
				' The reset matters when the product has no stock row. The field read then fails,
				' and the rate stays 0 instead of carrying the previous product's value.
				CBStock = 0
				'*********START STOCK
				If (rs4.State = ADODB.ObjectStateEnum.adStateOpen) Then rs4.Close()
				rs4 = Nothing
				rs4 = New ADODB.Recordset
				' selectrate is spliced in as the column expression. Sorting by entdate descending
				' makes the current record the newest stock entry, so only that entry's rate is
				' used.
				rs4.Open("select " & selectrate & " as Rate from stock where pno1 = " & LTrim(Str(cno)) & " order by entdate desc", cn, 3, -1)
				If IsDBNull(rs4.Fields("rate").Value) = False Then
					CBStock = rs4.Fields("rate").Value
				Else
					CBStock = 0
				End If
				'**********END
				SaleQtyFull = "select distinct Mrp as M_Val from saledetail where ((invno in (select sale.invno from sale where (invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and salespersonno in (" & LTrim(RTrim(Str(form11var))) & ")))) and (pno1=" & LTrim(RTrim(Str(cno))) & "))"
				
				RetQtyFull = "select distinct Mrp as M_Val  from transferoutdetail where ((invno in (select transferout.invno from transferout where (invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and salespersonno =" & LTrim(RTrim(Str(form11var))) & "))) and (pno1=" & LTrim(RTrim(Str(cno))) & "))"
				If (rs3.State = ADODB.ObjectStateEnum.adStateOpen) Then rs3.Close()
				rs3 = Nothing
				rs3 = New ADODB.Recordset
				' Issued quantity for this product is quantity plus free, with a null free counted
				' as 0. Without a bill list it covers the salespersons' company orders between
				' cdt1 and cdt2, using Jet #MM/dd/yyyy# date literals; with a bill list it covers
				' only the order numbers listed in hhsale.
				If hhsale = "" Then
					issueSql = "select sum(quantity+iif(isnull(free),0,free)) as qwe1 from companyorderdetail where ((sno in (select companyorder.sno from companyorder where (date between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and salespersonno in (" & LTrim(RTrim(Str(form11var))) & ")))) and (pno1=" & LTrim(RTrim(Str(cno))) & "))"
					rs3.Open(issueSql, cn, 3, -1)
				Else
					issueSql = ""
					issueSql = "select sum(quantity+iif(isnull(free),0,free)) as qwe1 from companyorderdetail where ((sno in (" & LTrim(hhsale) & ")) and (pno1=" & LTrim(RTrim(Str(cno))) & "))"
					rs3.Open(issueSql, cn, 3, -1)
				End If
				
				pqr5 = 0
				If (rs.State = ADODB.ObjectStateEnum.adStateOpen) Then rs.Close()
				rs = Nothing
				rs = New ADODB.Recordset
				If hhsale = "" Then
					rs.Open("select sum(quantity*rate) as qwe51 from saledetail where ((invno in (select sale.invno from sale where (invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and salespersonno =" & LTrim(RTrim(Str(form11var))) & "))) and (pno1=" & LTrim(RTrim(Str(cno))) & "))", cn, 3, -1)
				Else
					rs.Open("select sum(quantity*rate) as qwe51 from saledetail where (invno in (select temp.dstring from temp) and (pno1=" & LTrim(RTrim(Str(cno))) & "))", cn, 3, -1)
				End If
				
				SaleQty = 0
				'*******sale
				SaleQty = rs2.Fields("qwe5").Value
				Tot_amt = Tot_amt + SaleQty
				XSaleFreeQty = 0
				' SUM over no matching rows returns null, which leaves XSaleFreeQty at 0.
				If IsDBNull(rs3.Fields("qwe1").Value) = False Then
					XSaleFreeQty = rs3.Fields("qwe1").Value
				End If
				SECTEXT2 = ""
				'******Company Issue
				companyissue = 0
				If IsDBNull(rs2.Fields("qwe2").Value) = False Then
					companyissue = rs2.Fields("qwe2").Value
				End If
				SECTEXT2 = ""
				' Total_isQty accumulates qwe2 over consecutive records until their group's row is
				' written. It is cleared only inside the C_BeforeAfter = 0 branch. Example: two
				' records of one product and msale with qwe2 of 4 and 6 show 10 in column 4.
				Total_isQty = Total_isQty + companyissue
				If Q_ucase = 1 Then
					TotalIssueText = CaseConvFull(NoOfCase, Total_isQty, 0)
				Else
					TotalIssueText = Total_isQty
				End If
				' Purchase carries the issued quantity from rs3, as case text when Q_ucase is 1,
				' for the ISSUE column.
				SaleRate = XSaleFreeQty
				
				If Q_ucase = 1 Then
					Purchase = CaseConvFull(NoOfCase, SaleRate, 0)
				Else
					Purchase = SaleRate
				End If
				
				Cur_stockQty = 0
				SECTEXT2 = ""
				' giltstock1 and billing below hold the same value, issued quantity minus qwe2. It
				' appears in both the RETURN column (3) and the BALANCE column (5). Example: 40
				' issued and 28 in qwe2 gives 12 in each.
				giltstock1 = Val(XSaleFreeQty) - Val(companyissue)
				If Q_ucase = 1 Then
					BalanceQty = CaseConvFull(NoOfCase, giltstock1, 0)
				Else
					BalanceQty = giltstock1
				End If
				
				' Name and msale are captured before MoveNext so that the next record can be
				' compared with them. msale is rounded to two decimals through Format before it is
				' stored.
				Mprodnam = rs2.Fields("prod").Value
				Msaleamt = Format(rs2.Fields("msale").Value, "######0.00")
				rs2.MoveNext()
				' This look-ahead detects the last record of a group: the next record is another
				' product, or the same product with a different msale. On the final record
				' MoveNext reaches EOF and the field reads fail. Under On Error Resume Next,
				' execution then continues inside this If body and the similar ones below, so the
				' last group is still written.
				If (rs2.Fields("prod").Value = Mprodnam And rs2.Fields("msale").Value <> Val(Msaleamt)) Or rs2.Fields("prod").Value <> Mprodnam Then
					' Column 1 shows the qwe5 of the group's last record only. Earlier records of
					' the same group reach only Tot_amt.
					myform.MSHFlexGrid1.set_TextMatrix(irow, 0, Mprodnam)
					If SaleQty <> 0 Then
						myform.MSHFlexGrid1.set_TextMatrix(irow, 1, Format(SaleQty, "########0.00"))
					End If
				End If
				
				' ISSUE is written only when the product itself changes. A product split over
				' several msale values therefore shows it on its last row only.
				If rs2.Fields("prod").Value <> Mprodnam Then
					If XSaleFreeQty <> 0 Then
						myform.MSHFlexGrid1.set_TextMatrix(irow, 2, Purchase)
					End If
				End If
				' Columns 3, 4, 5, 7 and 8 are filled only in this branch; when C_BeforeAfter is
				' not 0 they stay empty.
				If C_BeforeAfter = 0 Then
					If (rs2.Fields("prod").Value = Mprodnam And rs2.Fields("msale").Value <> Val(Msaleamt)) Or rs2.Fields("prod").Value <> Mprodnam Then
						If companyissue <> 0 Then
							myform.MSHFlexGrid1.set_TextMatrix(irow, 4, TotalIssueText)
						End If
						Total_isQty = 0
					End If
					SRQty = 0
					billing = XSaleFreeQty - companyissue
					If Q_ucase = 1 Then
						TrueBal = CaseConvFull(NoOfCase, billing, 0)
					Else
						TrueBal = billing
					End If
					If rs2.Fields("prod").Value <> Mprodnam Then
						SECTEXT3(0) = ""
						SECTEXT3(1) = ""
						If Q_ucase = 1 Then
							' Case text longer than one character is split on "-" and shown only
							' if its first or second piece has a positive value. Single-character
							' text is shown whenever its value is non-zero.
							If Len(TrueBal) > 1 Then
								SECTEXT3 = Split(TrueBal, "-")
								If (Val(SECTEXT3(0)) > 0 Or Val(SECTEXT3(1)) > 0) Then
									myform.MSHFlexGrid1.set_TextMatrix(irow, 5, TrueBal)
								End If
							ElseIf Val(TrueBal) <> 0 Then
								myform.MSHFlexGrid1.set_TextMatrix(irow, 5, TrueBal)
							End If
						Else
							If billing <> 0 Then
								myform.MSHFlexGrid1.set_TextMatrix(irow, 5, TrueBal)
							End If
						End If
						
						SECTEXT3(0) = ""
						SECTEXT3(1) = ""
						' BALANCE AMT is the quantity difference times the latest rate, e.g. 12 ×
						' 8.50 = 102.00. The total adds the value after formatting it to two
						' decimals, so Tot_Blnc sums rounded amounts.
						If Val(Val(billing) * CBStock) <> 0 Then
							myform.MSHFlexGrid1.set_TextMatrix(irow, 7, Format(Val(billing) * CBStock, "#######0.00"))
							Tot_Blnc = Tot_Blnc + Format(Val(billing) * CBStock, "########.00")
						End If
						If Q_ucase = 1 Then
							If Len(BalanceQty) > 1 Then
								SECTEXT3 = Split(BalanceQty, "-")
								If (Val(SECTEXT3(0)) > 0 Or Val(SECTEXT3(1)) > 0) Then
									myform.MSHFlexGrid1.set_TextMatrix(irow, 3, BalanceQty)
								End If
							ElseIf Val(BalanceQty) <> 0 Then
								myform.MSHFlexGrid1.set_TextMatrix(irow, 3, BalanceQty)
							End If
						Else
							If Val(giltstock1) <> 0 Then
								myform.MSHFlexGrid1.set_TextMatrix(irow, 3, BalanceQty)
							End If
						End If
						' RATE repeats the latest stock rate used for BALANCE AMT and is left
						' blank when it is 0.
						If CBStock <> 0 Then
							myform.MSHFlexGrid1.set_TextMatrix(irow, 8, Format(CBStock, "#####0.00"))
						End If
						SaleRate = 0
						giltstock1 = 0
						billing = 0
					End If
				End If
				' Only at a group boundary is MRP written and a new row opened. Records inside a
				' group keep writing into the same row, so the last record's values remain.
				If (rs2.Fields("prod").Value = Mprodnam And rs2.Fields("msale").Value <> Val(Msaleamt)) Or rs2.Fields("prod").Value <> Mprodnam Then
					If Msaleamt <> 0 Then
						myform.MSHFlexGrid1.set_TextMatrix(irow, 6, Format(Msaleamt, "#######0.00"))
					End If
					
					myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
					irow = irow + 1
				End If
			End While
			
			' irow points at the empty row prepared for the next group, so one more row leaves a
			' blank line before the TOTAL row. Bold is applied per cell by selecting Row and Col
			' before setting Cellfontbold.
			myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
			irow = irow + 1
			myform.MSHFlexGrid1.Col = 0
			myform.MSHFlexGrid1.Row = irow
			myform.MSHFlexGrid1.Cellfontbold = True
			myform.MSHFlexGrid1.Col = 1
			myform.MSHFlexGrid1.Row = irow
			myform.MSHFlexGrid1.Cellfontbold = True
			myform.MSHFlexGrid1.Col = 7
			myform.MSHFlexGrid1.Row = irow
			myform.MSHFlexGrid1.Cellfontbold = True
			myform.MSHFlexGrid1.set_TextMatrix(irow, 0, "TOTAL : ")
			If Tot_amt <> 0 Then
				myform.MSHFlexGrid1.set_TextMatrix(irow, 1, Format(Tot_amt, "########0.00"))
			End If
			If Tot_Blnc <> 0 Then
				myform.MSHFlexGrid1.set_TextMatrix(irow, 7, Format(Tot_Blnc, "########0.00"))
			End If
			
		Else
			' The twelve-column layout builds its header the same way. Alignment 7 right-aligns
			' every column except the product name.
			myform.MSHFlexGrid1.rows = 2
			myform.MSHFlexGrid1.set_Cols(12)
			myform.MSHFlexGrid1.Fixedrows = 1
			firstcolval(1) = "PRODUCT NAME"
			myform.mshflexgrid1.set_ColWidth(0, 3500)
			myform.mshflexgrid1.set_ColAlignment(0, 1)
			myform.mshflexgrid1.set_ColAlignmentFixed(0, 1)
			firstcolval(2) = "AMT"
			myform.mshflexgrid1.set_ColWidth(1, 1500)
			myform.mshflexgrid1.set_ColAlignment(1, 7)
			myform.mshflexgrid1.set_ColAlignmentFixed(1, 7)
			
			firstcolval(3) = "OP BALANCE"
			myform.mshflexgrid1.set_ColWidth(2, 1500)
			myform.mshflexgrid1.set_ColAlignment(2, 7)
			myform.mshflexgrid1.set_ColAlignmentFixed(2, 7)
			
			firstcolval(4) = "ISSUE"
			myform.mshflexgrid1.set_ColWidth(3, 1000)
			myform.mshflexgrid1.set_ColAlignment(3, 7)
			myform.mshflexgrid1.set_ColAlignmentFixed(3, 7)
			
			firstcolval(5) = "OPBAL+ISSUE"
			myform.mshflexgrid1.set_ColWidth(4, 1700)
			myform.mshflexgrid1.set_ColAlignment(4, 7)
			myform.mshflexgrid1.set_ColAlignmentFixed(4, 7)
			
			firstcolval(6) = "RETURN"
			myform.mshflexgrid1.set_ColWidth(5, 1500)
			myform.mshflexgrid1.set_ColAlignment(5, 7)
			myform.mshflexgrid1.set_ColAlignmentFixed(5, 7)
			
			firstcolval(7) = "SALE"
			myform.mshflexgrid1.set_ColWidth(6, 1500)
			myform.mshflexgrid1.set_ColAlignment(6, 7)
			myform.mshflexgrid1.set_ColAlignmentFixed(6, 7)
			
			firstcolval(8) = "BALANCE"
			myform.mshflexgrid1.set_ColWidth(7, 1500)
			myform.mshflexgrid1.set_ColAlignment(7, 7)
			myform.mshflexgrid1.set_ColAlignmentFixed(7, 7)
			
			firstcolval(9) = "DEFAULT"
			myform.mshflexgrid1.set_ColWidth(8, 1500)
			myform.mshflexgrid1.set_ColAlignment(8, 7)
			myform.mshflexgrid1.set_ColAlignmentFixed(8, 7)
			
			firstcolval(10) = "MRP"
			myform.mshflexgrid1.set_ColWidth(9, 1500)
			myform.mshflexgrid1.set_ColAlignment(9, 7)
			myform.mshflexgrid1.set_ColAlignmentFixed(9, 7)
			
			firstcolval(11) = "BALANCE AMT"
			myform.mshflexgrid1.set_ColWidth(10, 1700)
			myform.mshflexgrid1.set_ColAlignment(10, 7)
			myform.mshflexgrid1.set_ColAlignmentFixed(10, 7)
			
			firstcolval(12) = "RATE"
			myform.mshflexgrid1.set_ColWidth(11, 1500)
			myform.mshflexgrid1.set_ColAlignment(11, 7)
			myform.mshflexgrid1.set_ColAlignmentFixed(11, 7)
			' This loop leaves irow at 13, which is why it is set back to 1 below.
			For irow = 1 To 12
				myform.mshflexgrid1.set_TextMatrix(0, irow - 1, firstcolval(irow))
			Next
			myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
			
			myform.Text = "|| Product Wise Report For SalesMan Special Report ||"
			myform.Label3.Text = "Road Challan " & sortTypeName & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
			Tot_amt = 0
			strBILLUSED = ""
			' Unlike the nine-column layout, a row is added before each product is written. The
			' row under the header (or under the bills line) therefore stays empty.
			irow = 1
			'*** if billing based on original query,not temp file.
			If hhsale <> "" Then
				strBILLUSED = Sk_GetCompOrderBilldetails(constring, hhsale, 2)
				myform.MSHFlexGrid1.set_TextMatrix(irow, 0, "BILLS USED : " & strBILLUSED)
				myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
				irow = irow + 1
			End If
			Tot_Blnc = 0
			TotalOrderQty = 0
			
			rsOrderQty = Nothing
			rsOrderQty = New ADODB.Recordset
			rsOrderQty.Open("select count(*) as c_count from orderindetail", cn, 3, -1)
			If IsDBNull(rsOrderQty.Fields("c_count").Value) = False Then
				TotalOrderQty = rsOrderQty.Fields("c_count").Value
			End If
			
			' OView sums the AMT column and ClView the BALANCE AMT column for the yellow total
			' row.
			ClView = 0
			OView = 0
			TotalRecord = rs2.RecordCount
			While Not rs2.EOF
				cno = CDbl(rs2.Fields("pno1").Value)
				
				' Sale amount is (quantity + freequantity + repqty, nulls as 0) × rate. qtype 1
				' reads sale invoices of the salespersons, and any other qtype reads transfer-out
				' invoices; with a bill list only invoices in the temp table count. Dates here
				' come from p_Dt1 and p_Dt2 exactly as given, not from cdt1 and cdt2.
				If hhsale = "" Then
					If qtype = 1 Then
						P_S = "select sum((saledetail.quantity+iif(isnull(saledetail.freequantity),0,saledetail.freequantity)+iif(isnull(saledetail.repqty),0,saledetail.repqty))*saledetail.rate) as amount from (saledetail left join sale on sale.invno=saledetail.invno) where sale.salespersonno in(" & form11var & ") and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and saledetail.pno1 in (" & cno & " )"
					Else
						P_S = "select sum((transferoutdetail.quantity+iif(isnull(transferoutdetail.freequantity),0,transferoutdetail.freequantity)+iif(isnull(transferoutdetail.repqty),0,transferoutdetail.repqty))*transferoutdetail.rate) as amount from (transferoutdetail left join transferout on transferout.invno=transferoutdetail.invno) where transferout.salespersonno in(" & form11var & ") and transferout.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and transferoutdetail.pno1 in (" & cno & " )"
					End If
				Else
					'ONLY SPECIAL PRODUCT
					P_S = "select sum((saledetail.quantity+iif(isnull(saledetail.freequantity),0,saledetail.freequantity)+iif(isnull(saledetail.repqty),0,saledetail.repqty))*saledetail.rate) as amount from (saledetail left join sale on sale.invno=saledetail.invno) where sale.invno in(select temp.dstring from temp) and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and saledetail.pno1 in (" & cno & " )"
				End If
				rs5 = Nothing
				rs5 = New ADODB.Recordset
				rs5.Open(P_S, cn, 3, -1)
				' OrderIn quantity plus free for the salespersons fills the RETURN column and
				' serves as the returned quantity for DEFAULT. It is never narrowed by hhsale.
				P_S = "select sum(OrderIndetail.quantity+iif(isnull(OrderIndetail.free),0,OrderIndetail.free))as isqty from OrderIndetail left join OrderIn on OrderIn.sno=OrderIndetail.sno where OrderIn.salespersonno in(" & form11var & ") and OrderIn.date between # " & p_Dt1 & "# and # " & p_Dt2 & "# and OrderIndetail.pno1 in(" & cno & " )"
				rs6 = Nothing
				rs6 = New ADODB.Recordset
				rs6.Open(P_S, cn, 3, -1)
				' Company order quantity plus free fills ISSUE and is added to the opening
				' balance. Like the OrderIn sum, it is never narrowed by hhsale.
				P_S = "select sum(companyorderdetail.quantity+iif(isnull(companyorderdetail.free),0,companyorderdetail.free))as isqty from companyorderdetail left join companyorder on companyorder.sno=companyorderdetail.sno where companyorder.salespersonno in (" & form11var & ") and companyorder.date between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and companyorderdetail.pno1 in(" & cno & ")"
				rs8 = Nothing
				rs8 = New ADODB.Recordset
				rs8.Open(P_S, cn, 3, -1)
				' Same filters as the sale amount query, but summing quantities only; the result
				' becomes the SALE column.
				If hhsale = "" Then
					If qtype = 1 Then
						P_S = "select sum(saledetail.quantity+iif(isnull(saledetail.freequantity),0,saledetail.freequantity)+iif(isnull(saledetail.repqty),0,saledetail.repqty)) as amount from (saledetail left join sale on sale.invno=saledetail.invno) where sale.salespersonno in(" & form11var & ") and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and saledetail.pno1 in (" & cno & " )"
					Else
						P_S = "select sum(transferoutdetail.quantity+iif(isnull(transferoutdetail.freequantity),0,transferoutdetail.freequantity)+iif(isnull(transferoutdetail.repqty),0,transferoutdetail.repqty)) as amount from (transferoutdetail left join transferout on transferout.invno=transferoutdetail.invno) where transferout.salespersonno in(" & form11var & ") and transferout.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and transferoutdetail.pno1 in (" & cno & " )"
					End If
				Else
					'ONLY SPECIAL PRODUCT
					P_S = "select sum(saledetail.quantity+iif(isnull(saledetail.freequantity),0,saledetail.freequantity)+iif(isnull(saledetail.repqty),0,saledetail.repqty)) as amount from (saledetail left join sale on sale.invno=saledetail.invno) where sale.invno in(select temp.dstring from temp) and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and saledetail.pno1 in (" & cno & " )"
				End If
				rs10en = Nothing
				rs10en = New ADODB.Recordset
				rs10en.Open(P_S, cn, 3, -1)
				Tot_OPEN = 0
				' Opening balance as returned by Nk_OpennigBalance for cdt1, the salespersons and
				' this product.
				Tot_OPEN = Nk_OpennigBalance(cdt1, form11var, cno, constring)
				' A product is listed only if its opening balance is non-zero or any of the four
				' sums is non-null. Since SUM over no rows gives null, products with no opening
				' balance and no movement in the period are skipped.
				If Tot_OPEN <> 0 Or IsDBNull(rs5.Fields("amount").Value) = False Or IsDBNull(rs6.Fields("isqty").Value) = False Or IsDBNull(rs8.Fields("isqty").Value) = False Or IsDBNull(rs10en.Fields("amount").Value) = False Then
					myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
					irow = irow + 1
					P_S = "select product.pname, product.noofcase from product where product.pno1 = " & cno & " "
					rs7 = Nothing
					rs7 = New ADODB.Recordset
					rs7.Open(P_S, cn, 3, -1)
					
					' noofcase is read before the recordset is closed, and 0 is replaced by 1 for
					' CaseConvFull.
					NoOfCase = rs7.Fields("noofcase").Value
					
					myform.MSHFlexGrid1.set_TextMatrix(irow, 0, rs7.Fields("pname").Value)
					If NoOfCase = 0 Then
						NoOfCase = 1
					End If
					If Not (IsNothing(rs7)) Then
						If (rs7.State = 1) Then
							rs7.Close()
						End If
						rs7 = Nothing
					End If
					
					' Column 1 gets 0 rather than staying blank, so the OView sum below can read
					' it back as a number.
					If Not IsDBNull(rs5.Fields("amount").Value) Then
						myform.MSHFlexGrid1.set_TextMatrix(irow, 1, rs5.Fields("amount").Value)
					Else
						myform.MSHFlexGrid1.set_TextMatrix(irow, 1, 0)
					End If
					' OView adds the cell text back as a number, e.g. "1250.5" adds 1250.5.
					OView = OView + myform.MSHFlexGrid1.get_TextMatrix(irow, 1)
					If Q_ucase = 1 Then
						myform.MSHFlexGrid1.set_TextMatrix(irow, 2, CaseConvFull(NoOfCase, Tot_OPEN, 0))
					Else
						myform.MSHFlexGrid1.set_TextMatrix(irow, 2, Val(Tot_OPEN))
					End If
					If Q_ucase = 1 Then
						If Not IsDBNull(rs6.Fields("isqty").Value) Then
							myform.MSHFlexGrid1.set_TextMatrix(irow, 5, CaseConvFull(NoOfCase, IIf(Not IsDBNull(rs6.Fields("isqty").Value), rs6.Fields("isqty").Value, 0), 0))
						Else
							myform.MSHFlexGrid1.set_TextMatrix(irow, 5, 0)
						End If
					Else
						If Not IsDBNull(rs6.Fields("isqty").Value) Then
							myform.MSHFlexGrid1.set_TextMatrix(irow, 5, rs6.Fields("isqty").Value)
						Else
							myform.MSHFlexGrid1.set_TextMatrix(irow, 5, 0)
						End If
					End If
					If Not IsDBNull(rs6.Fields("isqty").Value) Then
						ComPart = rs6.Fields("isqty").Value
					Else
						ComPart = 0
					End If
					' ISSUE stays blank rather than 0 when no company order exists, but ComPart2
					' below still becomes 0.
					If Q_ucase = 1 Then
						If Not IsDBNull(rs8.Fields("isqty").Value) Then
							myform.MSHFlexGrid1.set_TextMatrix(irow, 3, CaseConvFull(NoOfCase, IIf(Not IsDBNull(rs8.Fields("isqty").Value), rs8.Fields("isqty").Value, 0), 0))
						Else
							
						End If
					Else
						If Not IsDBNull(rs8.Fields("isqty").Value) Then
							myform.MSHFlexGrid1.set_TextMatrix(irow, 3, rs8.Fields("isqty").Value)
						Else
							
						End If
					End If
					If Not IsDBNull(rs8.Fields("isqty").Value) Then
						ComPart2 = rs8.Fields("isqty").Value
					Else
						ComPart2 = 0
					End If
					AmtPrice = 0
					' OPBAL+ISSUE is opening plus issued, e.g. 10 + 50 = 60.
					AmtPrice = IIf(Not IsDBNull(ComPart2), ComPart2, 0) + Tot_OPEN
					
					If Q_ucase = 1 Then
						myform.MSHFlexGrid1.set_TextMatrix(irow, 4, CaseConvFull(NoOfCase, AmtPrice, 0))
					Else
						myform.MSHFlexGrid1.set_TextMatrix(irow, 4, Val(AmtPrice))
					End If
					
					If Q_ucase = 1 Then
						If Not IsDBNull(rs10en.Fields("amount").Value) Then
							myform.MSHFlexGrid1.set_TextMatrix(irow, 6, CaseConvFull(NoOfCase, rs10en.Fields("amount").Value, 0))
						Else
							myform.MSHFlexGrid1.set_TextMatrix(irow, 6, 0)
						End If
					Else
						If Not IsDBNull(rs10en.Fields("amount").Value) Then
							myform.MSHFlexGrid1.set_TextMatrix(irow, 6, rs10en.Fields("amount").Value)
						Else
							myform.MSHFlexGrid1.set_TextMatrix(irow, 6, 0)
						End If
					End If
					If Not IsDBNull(rs10en.Fields("amount").Value) Then
						MsaleQty = rs10en.Fields("amount").Value
					Else
						MsaleQty = 0
					End If
					' BALANCE is OPBAL+ISSUE minus the sold quantity: 60 with 35 sold gives 25,
					' kept in giltstock2 for the columns below.
					If Q_ucase = 1 Then
						myform.MSHFlexGrid1.set_TextMatrix(irow, 7, CaseConvFull(NoOfCase, Val(AmtPrice) - Val(MsaleQty), 0))
					Else
						myform.MSHFlexGrid1.set_TextMatrix(irow, 7, Val(AmtPrice) - Val(MsaleQty))
					End If
					giltstock2 = Val(AmtPrice) - Val(MsaleQty)
					' DEFAULT is the returned quantity minus that balance. A return of 20 against
					' a balance of 25 gives -5; a return of exactly 25 gives 0.
					If Q_ucase = 1 Then
						myform.MSHFlexGrid1.set_TextMatrix(irow, 8, CaseConvFull(NoOfCase, Val(IIf(Not IsDBNull(ComPart), ComPart, 0)) - Val(giltstock2), 0))
					Else
						myform.MSHFlexGrid1.set_TextMatrix(irow, 8, Val(IIf(Not IsDBNull(ComPart), ComPart, 0)) - Val(giltstock2))
					End If
					
					'****LAST STOCK
					P_S = "select stock.mrp as mrp from stock where stock.pno1 in(" & cno & ") order by entdate desc"
					rs7 = Nothing
					rs7 = New ADODB.Recordset
					rs7.Open(P_S, cn, 3, -1)
					myform.MSHFlexGrid1.set_TextMatrix(irow, 9, rs7.Fields("mrp").Value)
					
					If Not (IsNothing(rs7)) Then
						If (rs7.State = 1) Then
							rs7.Close()
						End If
						rs7 = Nothing
					End If
					'RATE
					P_S = "select " & selectrate & " as Rate from stock where pno1 = " & LTrim(Str(cno)) & " order by entdate desc"
					rs7 = Nothing
					rs7 = New ADODB.Recordset
					rs7.Open(P_S, cn, 3, -1)
					If Not IsDBNull(rs7.Fields("rate").Value) Then
						myform.MSHFlexGrid1.set_TextMatrix(irow, 11, rs7.Fields("rate").Value)
					End If
					If Not (IsNothing(rs7)) Then
						If (rs7.State = 1) Then
							rs7.Close()
						End If
						rs7 = Nothing
					End If
					' BALANCE AMT multiplies the MRP cell by the balance, e.g. 12.00 × 25 = 300,
					' and the same product is added to ClView.
					myform.MSHFlexGrid1.set_TextMatrix(irow, 10, Val(myform.MSHFlexGrid1.get_TextMatrix(irow, 9)) * Val(giltstock2))
					
					ClView = ClView + Val(myform.MSHFlexGrid1.get_TextMatrix(irow, 9)) * Val(giltstock2)
				End If
				' The per-product recordsets are closed and released before the next rs2 record,
				' whether or not a row was written.
				If Not (IsNothing(rs6)) Then
					If (rs6.State = 1) Then
						rs6.Close()
					End If
					rs6 = Nothing
				End If
				If Not (IsNothing(rs5)) Then
					If (rs5.State = 1) Then
						rs5.Close()
					End If
					rs5 = Nothing
				End If
				If Not (IsNothing(rs8)) Then
					If (rs8.State = 1) Then
						rs8.Close()
					End If
					rs8 = Nothing
				End If
				If Not (IsNothing(rs10en)) Then
					If (rs10en.State = 1) Then
						rs10en.Close()
					End If
					rs10en = Nothing
				End If
				rs2.MoveNext()
			End While
			' Two rows down, a yellow TOTAL row carries OView and ClView. CellBackColor colours
			' the cell at the current Row and Col, so Row is set once and only Col changes.
			myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 2
			irow = irow + 2
			myform.MSHFlexGrid1.Col = 0
			myform.MSHFlexGrid1.Row = irow
			myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			myform.MSHFlexGrid1.set_TextMatrix(irow, 0, "TOTAL : ")
			myform.MSHFlexGrid1.Col = 1
			myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			myform.MSHFlexGrid1.set_TextMatrix(irow, 1, Format(Val(OView), "########0.00"))
			myform.MSHFlexGrid1.Col = 10
			myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			myform.MSHFlexGrid1.set_TextMatrix(irow, 10, Format(Val(ClView), "########0.00"))
			
			' Tot_amt and Tot_Blnc are never added to in this layout, so this bold row shows only
			' its label.
			myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
			irow = irow + 1
			myform.MSHFlexGrid1.Col = 0
			myform.MSHFlexGrid1.Row = irow
			myform.MSHFlexGrid1.Cellfontbold = True
			
			myform.MSHFlexGrid1.Col = 1
			myform.MSHFlexGrid1.Row = irow
			myform.MSHFlexGrid1.Cellfontbold = True
			
			myform.MSHFlexGrid1.Col = 7
			myform.MSHFlexGrid1.Row = irow
			myform.MSHFlexGrid1.Cellfontbold = True
			
			myform.MSHFlexGrid1.set_TextMatrix(irow, 0, "TOTAL : ")
			If Tot_amt <> 0 Then
				myform.MSHFlexGrid1.set_TextMatrix(irow, 1, Format(Tot_amt, "########0.00"))
			End If
			If Tot_Blnc <> 0 Then
				myform.MSHFlexGrid1.set_TextMatrix(irow, 7, Format(Tot_Blnc, "########0.00"))
			End If
		End If
		
		' When MarketLift is 1, a return listing follows either layout after two spacer rows. Its
		' column captions are written into a row of their own, because the fixed header belongs to
		' the report above.
		If Val(MarketLift) = 1 Then
			myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
			irow = irow + 1
			myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
			irow = irow + 1
			myform.MSHFlexGrid1.set_TextMatrix(irow, 0, "MARKET LIFT : ")
			
			myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
			irow = irow + 1
			myform.MSHFlexGrid1.set_TextMatrix(irow, 0, "PARTY / PRODUCT")
			myform.MSHFlexGrid1.set_TextMatrix(irow, 2, "BATCH NO")
			myform.MSHFlexGrid1.set_TextMatrix(irow, 3, "MFG ")
			myform.MSHFlexGrid1.set_TextMatrix(irow, 4, "EXP ")
			myform.MSHFlexGrid1.set_TextMatrix(irow, 5, "MRP ")
			myform.MSHFlexGrid1.set_TextMatrix(irow, 6, "RATE ")
			myform.MSHFlexGrid1.set_TextMatrix(irow, 7, "QTY ")
			myform.MSHFlexGrid1.set_TextMatrix(irow, 8, "AMT ")
			' With C_BeforeAfter = 1 nothing is queried: 15 empty rows are added and then a yellow
			' TOTAL row.
			If C_BeforeAfter = 1 Then
				For i = 1 To 15
					myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
					irow = irow + 1
				Next
				myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
				irow = irow + 1
				myform.MSHFlexGrid1.Col = 0
				myform.MSHFlexGrid1.Row = irow
				myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
				myform.MSHFlexGrid1.set_TextMatrix(irow, 0, "TOTAL : ")
			Else
				GtotAmt = 0
				GtotCount = 0
				If hhsale = "" Then
					rs3 = Nothing
					rs3 = New ADODB.Recordset
					rs3.Open("select sum(quantity+iif(isnull(free),0,free)) as qwe1 from companyorderdetail where ((sno in (select companyorder.sno from companyorder where (date between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and salespersonno in (" & LTrim(RTrim(Str(form11var))) & ")))) and (pno1=" & LTrim(RTrim(Str(cno))) & "))", cn, 3, -1)
					' The listing query depends on qtype. 1 lists sales returns against the
					' salespersons' sale invoices ordered by customer name, 2 lists transfer-out
					' returns, and 3 lists sales returns without ordering. Any other qtype opens
					' nothing: RecordCount then fails, returnCount keeps its 0, and no lines
					' appear.
					If qtype = 3 Then
						StSql = "select salesreturndetail.pno1,salesreturndetail.batchno,salesreturndetail.expdate,salesreturndetail.mrp,salesreturndetail.rate1,(salesreturndetail.quantity+iif(isnull(salesreturndetail.quantityfree),0,salesreturndetail.quantityfree)) as Qty,salesreturndetail.amount,product.pname,party.pname as Customer " & _
								"from ((salesreturndetail inner join product on salesreturndetail.pno1 = product.pno1)left join sale on salesreturndetail.creditno = sale.invno) left join Party on sale.pcode = party.pcode " & _
								"  where ((invno in (select sale.invno from sale where (invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and salespersonno in (" & LTrim(RTrim(Str(form11var))) & ")))))"
						
						StSql2 = "select toutreturndetail.pno1,toutreturndetail.batchno,toutreturndetail.expdate,toutreturndetail.mrp,toutreturndetail.rate1,(toutreturndetail.quantity+iif(isnull(toutreturndetail.quantityfree),0,toutreturndetail.quantityfree)) as Qty,toutreturndetail.amount,product.pname,party.pname as Customer " & _
								"from ((toutreturndetail inner join product on salesreturndetail.pno1 = product.pno1)left join sale on salesreturndetail.creditno = sale.invno) left join Party on sale.pcode = party.pcode " & _
								"  where ((invno in (select sale.invno from sale where (invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and salespersonno in (" & LTrim(RTrim(Str(form11var))) & ")))))"
						
						rssaleordreport = Nothing
						rssaleordreport = New ADODB.Recordset
						rssaleordreport.Open(StSql, cn, 3, -1)
					ElseIf qtype = 1 Then
						StSql = "select salesreturndetail.pno1,salesreturndetail.batchno,salesreturndetail.expdate,salesreturndetail.mrp,salesreturndetail.rate1,(salesreturndetail.quantity+iif(isnull(salesreturndetail.quantityfree),0,salesreturndetail.quantityfree)) as Qty,salesreturndetail.amount,product.pname,party.pname as Customer " & _
								"from ((salesreturndetail inner join product on salesreturndetail.pno1 = product.pno1)left join sale on salesreturndetail.creditno = sale.invno) left join Party on sale.pcode = party.pcode " & _
								"  where ((invno in (select sale.invno from sale where (invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and salespersonno in (" & LTrim(RTrim(Str(form11var))) & "))))) ORDER BY PARTY.PNAME"
						
						rssaleordreport = Nothing
						rssaleordreport = New ADODB.Recordset
						rssaleordreport.Open(StSql, cn, 3, -1)
					ElseIf qtype = 2 Then
						StSql = "select toutreturndetail.pno1,toutreturndetail.batchno,toutreturndetail.expdate,toutreturndetail.mrp,toutreturndetail.rate1,(toutreturndetail.quantity+iif(isnull(toutreturndetail.quantityfree),0,toutreturndetail.quantityfree)) as Qty,toutreturndetail.amount,product.pname,party.pname as Customer " & _
								"from ((toutreturndetail inner join product on toutreturndetail.pno1 = product.pno1)left join transferout on toutreturndetail.creditno = transferout.invno) left join Party on transferout.pcode = party.pcode " & _
								"  where ((transferout.invno in (select transferout.invno from transferout where (invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and salespersonno in (" & LTrim(RTrim(Str(form11var))) & ")))))"
						
						rssaleordreport = Nothing
						rssaleordreport = New ADODB.Recordset
						rssaleordreport.Open(StSql, cn, 3, -1)
					End If
				Else
					'*** Billwise by copying temp file in temp.
					StSql = "select salesreturndetail.pno1,salesreturndetail.batchno,salesreturndetail.expdate,salesreturndetail.mrp,salesreturndetail.rate1,(salesreturndetail.quantity+iif(isnull(salesreturndetail.quantityfree),0,salesreturndetail.quantityfree)) as Qty,salesreturndetail.amount,product.pname,party.pname as Customer " & _
							"from ((salesreturndetail inner join product on salesreturndetail.pno1 = product.pno1)left join sale on salesreturndetail.creditno = sale.invno) left join Party on sale.pcode = party.pcode " & _
							" where ( sale.invno in (select temp.dstring from temp))"
					
					rssaleordreport = Nothing
					rssaleordreport = New ADODB.Recordset
					rssaleordreport.Open(StSql, cn, 3, -1)
				End If
				returnCount = 0
				returnCount = rssaleordreport.RecordCount
				
				If returnCount > 0 Then
					rssaleordreport.MoveFirst()
					myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
					irow = irow + 1
					mcust = ""
					SubTotCount = 0
					SubTotAmt = 0
					SubTotBlnc = 0
					GtotBlnc = 0
					Do Until rssaleordreport.EOF
						' CUSTNAME**********************
						If mcust <> rssaleordreport.Fields("customer").Value Then
							If SubTotCount > 1 Then
								myform.MSHFlexGrid1.Col = 0
								myform.MSHFlexGrid1.Row = irow
								myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
								myform.MSHFlexGrid1.set_TextMatrix(irow, 0, "TOTAL : " & SubTotCount)
								myform.MSHFlexGrid1.Col = 8
								myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
								myform.MSHFlexGrid1.set_TextMatrix(irow, 8, Format(SubTotAmt, "#####0.00"))
								myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
								irow = irow + 1
							End If
							SubTotCount = 0
							SubTotAmt = 0
							myform.MSHFlexGrid1.set_TextMatrix(irow, 0, rssaleordreport.Fields("customer").Value)
							myform.MSHFlexGrid1.Row = irow
							myform.MSHFlexGrid1.Col = 0
							myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
							myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
							irow = irow + 1
							mcust = rssaleordreport.Fields("customer").Value
						End If
						' Each return line shows product, batch, expiry (empty when null), MRP,
						' rate, quantity and amount; MFG is left as a single space.
						myform.MSHFlexGrid1.set_TextMatrix(irow, 0, rssaleordreport.Fields("pname").Value)
						myform.mshflexgrid1.set_ColAlignmentBand(1, 1, 1)
						myform.MSHFlexGrid1.set_TextMatrix(irow, 2, rssaleordreport.Fields("batchno").Value)
						myform.MSHFlexGrid1.set_TextMatrix(irow, 3, " ")
						myform.MSHFlexGrid1.set_TextMatrix(irow, 4, IIf(IsDBNull(rssaleordreport.Fields("expdate").Value) = False, rssaleordreport.Fields("expdate").Value, ""))
						myform.MSHFlexGrid1.set_TextMatrix(irow, 5, Format(rssaleordreport.Fields("mrp").Value, "#####0.00"))
						myform.MSHFlexGrid1.set_TextMatrix(irow, 6, Format(rssaleordreport.Fields("rate1").Value, "#####0.00"))
						SECTEXT2 = ""
						SRQty = rssaleordreport.Fields("qty").Value
						' With case display on, each line looks up its product's noofcase through
						' a parameterized command, passing pno1 as adDouble. A value of 0 is
						' replaced by 1 before CaseConvFull.
						If Q_ucase = 1 Then
							Dim cmd7 As New ADODB.Command
							cmd7.ActiveConnection = cn
							cmd7.CommandText = "select product.noofcase from product where product.pno1 = ?"
							cmd7.Parameters.Append(cmd7.CreateParameter("p0", ADODB.DataTypeEnum.adDouble, ADODB.ParameterDirectionEnum.adParamInput, 0, rssaleordreport.Fields("pno1").Value))
							rs7 = New ADODB.Recordset
							rs7.Open(cmd7, Type.Missing, ADODB.CursorTypeEnum.adOpenStatic)
							NoOfCase = rs7.Fields("noofcase").Value
							rs7.Close()
							If NoOfCase = 0 Then
								NoOfCase = 1
							End If
							SECTEXT2 = CaseConvFull(NoOfCase, SRQty, 0)
						Else
							SECTEXT2 = SRQty
						End If
						myform.MSHFlexGrid1.set_TextMatrix(irow, 7, SECTEXT2)
						myform.MSHFlexGrid1.set_TextMatrix(irow, 8, Format(rssaleordreport.Fields("amount").Value, "#####0.00"))
						' Amounts are rounded to two decimals through Format before being added to
						' the grand and customer totals.
						GtotAmt = GtotAmt + Format(rssaleordreport.Fields("amount").Value, "#####0.00")
						SubTotAmt = SubTotAmt + Format(rssaleordreport.Fields("amount").Value, "#####0.00")
						SubTotCount = SubTotCount + 1
						GtotCount = GtotCount + 1
						myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
						irow = irow + 1
						
						rssaleordreport.MoveNext()
					Loop
					' Subtotals are written only when the next customer begins, so the last group
					' is followed directly by this grand total. It appears only when more than one
					' line was listed.
					If GtotCount > 1 Then
						myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
						irow = irow + 1
						myform.MSHFlexGrid1.Row = irow
						myform.MSHFlexGrid1.Col = 0
						myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
						myform.MSHFlexGrid1.set_TextMatrix(irow, 0, "GRAND TOTAL : " & GtotCount)
						myform.MSHFlexGrid1.Row = irow
						myform.MSHFlexGrid1.Col = 8
						myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
						myform.MSHFlexGrid1.set_TextMatrix(irow, 8, Format(GtotAmt, "#####0.00"))
					End If
				End If
			End If
		End If
		' One trailing row is added, and the current cell is set to row 1, column 1 before the
		' form is shown.
		myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
		myform.MSHFlexGrid1.Row = 1
		myform.MSHFlexGrid1.Col = 1
		myform.Show()
		
		' The log entry records the form title and at most the first 200 characters of the heading
		' label.
		WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
		
		' ProcessNo is assigned only in the nine-column loop; in the twelve-column layout it is
		' still 0 here.
		SK_ModGlobal.pmsCloseProcess(ProcessNo)
		
		cn.Close()
		rs1 = Nothing
		rs = Nothing
		rs2 = Nothing
		rsOrderQty = Nothing
		rs5en = Nothing
		rssaleordreport = Nothing
		rs3 = Nothing
		rs4 = Nothing
		rs9 = Nothing
		rs7 = Nothing
		rs5 = Nothing
		rs6 = Nothing
		rs8 = Nothing
		rs10en = Nothing
		
		' GC.Collect requests an immediate collection of the recordset wrappers released above.
		GC.Collect()
	End Sub
#End Region
End Class
