Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class ReportEssReport2Net
	
	''' <summary>
	''' Builds a month-wise outstanding grid on myform: one heading row per company in P_TPROD1, one
	''' row per party with unpaid sale or transfer-out bills, one block of columns per month, and a
	''' bold "C Total" row after each company's parties.
	''' </summary>
	Public Sub NK_SALEOUTSTANDING_COMPANY_MONTH(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Object, ByVal P_TPROD1 As Object, ByVal IN_CREDIT As Object, ByVal W_DETAIL As Object, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0, Optional ByVal pmsUseFastMode As Boolean = False)
		
		' A failing statement is skipped and the next one runs, so a failed query leaves later
		' steps working on an empty or stale recordset.
		On Error Resume Next
		
		Dim Obj_Error_Log As clsPmsErrorLog = New clsPmsErrorLog
		
		Dim cn As New ADODB.Connection
		cn.Open(constring)
		Dim sql As String
		
		Dim colm, j As Integer
		Dim sql1, Company, Invdate, pcode, WPrintDate, dummyPName, dummy As String
		Dim i As Integer
		Dim vTITLE As Long
		Dim ProcHwnd As Integer
		Dim t_dueamt, Column_total As Double
		Dim arr_com_APQTY(), arr_com_RETQTY(), arr_com_WSQTY() As Object
		
		Dim rs1 As New ADODB.Recordset
		Dim rs9 As New ADODB.Recordset
		Dim rs2 As New ADODB.Recordset
		Dim rs4 As New ADODB.Recordset
		Dim rs5 As New ADODB.Recordset
		
		' Makes the caption bold while keeping its current font name and size.
		myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
		
		
		myform.Text = "Sale Outstanding Company Month Wise"
		myform.Label3.Text = "Sale Outstanding Company Month Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy") & " As On " & Format(Today, "dd/MM/yy")
		
		' LetterFormat 0 shows the form; any other value fills the grid on a hidden form.
		If LetterFormat = 0 Then
			myform.Show()
		Else
			myform.Hide()
		End If
		
		
		' Row 0 holds headings, row 1 stays blank and data starts at row 2, which is why j starts
		' at 2 below.
		myform.MSHFlexGrid1.Rows = 3
		myform.MSHFlexGrid1.set_Cols(1)
		colm = 0
		myform.MSHFlexGrid1.set_TextMatrix(0, colm, "PARTY/COMPANY NAME")
		myform.MSHFlexGrid1.set_ColWidth(colm, 3500)
		myform.MSHFlexGrid1.set_ColAlignment(colm, 1)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(colm, 1)
		colm = colm + 1
		' The distinct month labels come from unpaid sale and transfer-out bills in the date range
		' whose products belong to the listed companies; sorting on the two-digit year and then
		' the month puts "Dec-23" before "Jan-24".
		sql = "select distinct format(sale.invdate,'MMM-yy') aS INVDATE, format(sale.invdate,'yy') as ye ,format(sale.invdate,'MM') as mo from (sale left join saledetail on saledetail.invno=sale.invno) left join product on product.pno1=saledetail.pno1 where product.company in(" & P_TPROD1 & ") and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and sale.gross>sale.paid And (Sale.Cancel Is Null Or Sale.Cancel <> 'Y') UNION select FORMAT(transferout.invdate,'MMM-YY') AS INVDATE,format(transferout.invdate,'yy') as ye, format(transferout.invdate,'MM') as mo from (transferout left join transferoutdetail on transferoutdetail.invno=transferout.invno) left join product on product.pno1=transferoutdetail.pno1 where product.company in(" & P_TPROD1 & ") and transferout.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and transferout.gross>transferout.paid ORDER BY ye, mo"
		
		rs9 = Nothing
		rs9 = New ADODB.Recordset
		rs9.Open(sql, cn, 3)
		
		' With no unpaid months, the grid keeps only its first column heading and nothing else is
		' drawn.
		If rs9.RecordCount > 0 Then
			rs9.MoveFirst()
		Else
			cn.Close()
			Exit Sub
		End If
		' With W_DETAIL = 1 each month adds SALE, PAID and DUES columns, otherwise only DUES; for
		' example 4 months with detail give columns 1 to 12, so colm ends at 13, where TOTAL goes.
		Do While rs9.EOF = False
			If W_DETAIL = 1 Then
				myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols() + 3)
				myform.MSHFlexGrid1.set_TextMatrix(0, colm, rs9.Fields("invdate").value & "-" & "SALE")
				myform.MSHFlexGrid1.set_ColWidth(colm, 1500)
				myform.MSHFlexGrid1.set_ColAlignment(colm, 7)
				myform.MSHFlexGrid1.set_ColAlignmentFixed(colm, 7)
				colm = colm + 1
				myform.MSHFlexGrid1.set_TextMatrix(0, colm, rs9.Fields("invdate").value & "-" & "PAID")
				myform.MSHFlexGrid1.set_ColWidth(colm, 1500)
				myform.MSHFlexGrid1.set_ColAlignment(colm, 7)
				myform.MSHFlexGrid1.set_ColAlignmentFixed(colm, 7)
				colm = colm + 1
				myform.MSHFlexGrid1.set_TextMatrix(0, colm, rs9.Fields("invdate").value & "-" & "DUES")
				myform.MSHFlexGrid1.set_ColWidth(colm, 1500)
				myform.MSHFlexGrid1.set_ColAlignment(colm, 7)
				colm = colm + 1
			Else
				myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols() + 1)
				myform.MSHFlexGrid1.set_TextMatrix(0, colm, rs9.Fields("invdate").value & "-" & "DUES")
				myform.MSHFlexGrid1.set_ColWidth(colm, 1500)
				myform.MSHFlexGrid1.set_ColAlignment(colm, 7)
				myform.MSHFlexGrid1.set_ColAlignmentFixed(colm, 7)
				colm = colm + 1
			End If
			rs9.MoveNext()
		Loop 
		' The three arrays are indexed by grid column and hold per-column sums for the current
		' company's total row.
		ReDim arr_com_APQTY(colm)
		ReDim arr_com_RETQTY(colm)
		ReDim arr_com_WSQTY(colm)
		myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols() + 1)
		myform.MSHFlexGrid1.set_TextMatrix(0, colm, "TOTAL")
		myform.MSHFlexGrid1.set_ColWidth(colm, 1800)
		myform.MSHFlexGrid1.set_ColAlignment(colm, 7)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(colm, 7)
		colm = colm + 1
		j = 2
		' The same code list used as product.company above also selects the party rows that name
		' each company.
		sql = "select party.pname,party.pcode from party where party.pcode in(" & P_TPROD1 & ")"
		
		rs2 = Nothing
		rs2 = New ADODB.Recordset
		rs2.Open(sql, cn, 3)
		
		If rs2.RecordCount > 0 Then
			rs2.MoveFirst()
		Else
			cn.Close()
			Exit Sub
		End If
		' Fast mode switches off grid repainting and shows no progress window; otherwise a
		' progress window is opened for the first company.
		If pmsUseFastMode Then
			myform.MSHFlexGrid1.Redraw = False
		End If
		Do While rs2.EOF = False
			i = rs2.AbsolutePosition
			vTITLE = i
			dummyPName = "Sale Outstanding Company Month Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
			If pmsUseFastMode Then
			Else
				If Val(vTITLE) = 1 Then
					ProcHwnd = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", dummyPName)
				Else
					' From the second company on, a true status from the progress window cancels
					' the report, closes the window and connection, and leaves the grid half
					' filled.
					If SK_ModGlobal.pmsProcessStatus(ProcHwnd, "") = True Then
						If pmsUseFastMode Then
							myform.MSHFlexGrid1.Redraw = True
						End If
						SK_ModGlobal.pmsCloseProcess(ProcHwnd)
						cn.Close()
						Exit Sub
					End If
				End If
			End If
			dummy = "Gathering Information....."
			' The company name gets its own bold yellow row before its parties are listed.
			myform.MSHFlexGrid1.set_TextMatrix(j, 0, rs2.Fields("PNAME").Value)
			myform.MSHFlexGrid1.Row = j
			myform.MSHFlexGrid1.Col = 0
			myform.MSHFlexGrid1.CellFontBold = True
			myform.MSHFlexGrid1.CellBackColor = Color.Yellow
			myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
			j = j + 1
			Company = rs2.Fields("PCODE").Value
			' qtype picks the parties: 1 for unpaid sales, 2 for unpaid transfer-outs, 3 for the
			' union of both; only accounttype 1 parties are listed.
			If qtype = 3 Then
				sql = "select distinct party.pname, party.pcode from ((party inner join sale on sale.pcode=party.pcode) inner join saledetail on saledetail.invno=sale.invno)inner join product on product.pno1=saledetail.pno1 where party.accounttype=1 and product.company=" & Company & " AND SALE.GROSS > SALE.PAID And (Sale.Cancel Is Null Or Sale.Cancel <> 'Y') union select distinct party.pname, party.pcode from ((party inner join transferout on transferout.pcode=party.pcode) inner join transferoutdetail on transferoutdetail.invno=transferout.invno)inner join product on product.pno1=transferoutdetail.pno1 where party.accounttype=1 and product.company=" & Company & " AND TRANSFEROUT.GROSS > TRANSFEROUT.PAID order by party.pname "
			Else
				If qtype = 1 Then
					sql = "select distinct party.pname, party.pcode from ((party inner join sale on sale.pcode=party.pcode) inner join saledetail on saledetail.invno=sale.invno)inner join product on product.pno1=saledetail.pno1 where party.accounttype=1 and product.company=" & Company & " AND SALE.GROSS > SALE.PAID And (Sale.Cancel Is Null Or Sale.Cancel <> 'Y') order by party.pname"
				ElseIf qtype = 2 Then 
					sql = "select distinct party.pname, party.pcode from ((party inner join transferout on transferout.pcode=party.pcode) inner join transferoutdetail on transferoutdetail.invno=transferout.invno)inner join product on product.pno1=transferoutdetail.pno1 where party.accounttype=1 and product.company=" & Company & " AND TRANSFEROUT.GROSS > TRANSFEROUT.PAID order by party.pname "
				End If
			End If
			rs4 = Nothing
			rs4 = New ADODB.Recordset
			rs4.Open(sql, cn, 3)
			If rs4.RecordCount > 0 Then
				rs4.MoveFirst()
			Else
			End If
			Do While rs4.EOF = False
				pcode = rs4.Fields("PCODE").Value
				' Each party row restarts at column 1 and walks the months in the same order used
				' for the headings, so values land under the matching month.
				colm = 1
				myform.MSHFlexGrid1.set_TextMatrix(j, 0, rs4.Fields("PNAME").Value)
				If rs9.RecordCount > 0 Then
					rs9.MoveFirst()
				Else
				End If
				Do While rs9.EOF = False
					Invdate = rs9.Fields("invdate").Value
					
					''''''''''''''' FOR SALE ''''''''''''''''''''
					
					sql = "SELECT IIF(ISNULL(SUM(sale.gross))=FALSE,SUM(sale.gross),0) AS GROSS, IIF(ISNULL(SUM(sale.paid))=FALSE,SUM(sale.paid),0) AS PAID,IIF(ISNULL(SUM(sale.gross-sale.paid))=FALSE,SUM(sale.gross-sale.paid),0) AS DUEAMT from ((sale INNER JOIN saledetail ON sale.invno=saledetail.invno)LEFT JOIN product ON product.pno1=saledetail.pno1) where FORMAT(SALE.INVDATE,'MMm-yy')='" & Invdate & "' and sale.pcode= " & pcode & " AND PRODUCT.COMPANY IN (" & Company & ") AND SALE.GROSS > SALE.PAID And (Sale.Cancel Is Null Or Sale.Cancel <> 'Y') and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
					
					' Each query sums one party's bills for one month, matching the month by
					' formatting invdate as the same "MMM-yy" text as the heading; IIF turns an
					' empty sum into 0.
					sql1 = "SELECT IIF(ISNULL(SUM(transferout.gross))=FALSE,SUM(transferout.gross),0) AS GROSS, IIF(ISNULL(SUM(transferout.paid))=FALSE,SUM(transferout.paid),0) AS PAID,IIF(ISNULL(SUM(transferout.gross-transferout.paid))=FALSE,SUM(transferout.gross-transferout.paid),0) AS DUEAMT from ((transferout INNER JOIN transferoutdetail ON transferout.invno=transferoutdetail.invno)LEFT JOIN product ON product.pno1=transferoutdetail.pno1) where FORMAT(transferout.INVDATE,'MMM-yy')='" & Invdate & "' and transferout.pcode= " & pcode & " AND PRODUCT.COMPANY IN (" & Company & ") AND TRANSFEROUT.GROSS > TRANSFEROUT.PAID and transferout.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
					
					
					If qtype = 1 Then
						rs5.Open(sql, cn, 3)
					ElseIf qtype = 2 Then 
						rs5.Open(sql1, cn, 3)
					ElseIf qtype = 3 Then 
						' For qtype 3 the two one-row sums are joined with UNION ALL and summed
						' again, e.g. sale dues 300 and transfer dues 300 give 600; a plain UNION
						' would merge the equal rows and give 300.
						sql1 = sql & " union all " & sql1
						sql = "SELECT IIF(ISNULL(SUM(gross))=FALSE,SUM(gross),0) AS GROSS, IIF(ISNULL(SUM(paid))=FALSE,SUM(paid),0) AS PAID,IIF(ISNULL(SUM(gross-paid))=FALSE,SUM(gross-paid),0) AS DUEAMT from (" & sql1 & ")"
						rs5.Open(sql, cn, 3)
					End If
					
					' Columns advance only when the month query returned a row, so a missing row
					' shifts later values one block to the left.
					If rs5.RecordCount > 0 Then
						If W_DETAIL = 1 Then
							myform.MSHFlexGrid1.set_TextMatrix(j, colm, rs5.Fields("GROSS").Value)
							' Each value is also added to its column's company total, printed and
							' reset on the "C Total" row.
							arr_com_APQTY(colm) = arr_com_APQTY(colm) + rs5.Fields("GROSS").Value
							colm = colm + 1
							myform.MSHFlexGrid1.set_TextMatrix(j, colm, rs5.Fields("PAID").Value)
							arr_com_RETQTY(colm) = arr_com_RETQTY(colm) + rs5.Fields("PAID").Value
							colm = colm + 1
						End If
						myform.MSHFlexGrid1.set_TextMatrix(j, colm, rs5.Fields("DUEAMT").Value)
						arr_com_WSQTY(colm) = arr_com_WSQTY(colm) + rs5.Fields("DUEAMT").Value
						colm = colm + 1
						' t_dueamt collects this party's dues over all months, e.g. 200 in Jan and
						' 150 in Feb give 350.00 in the TOTAL column.
						t_dueamt = t_dueamt + rs5.Fields("DUEAMT").Value
						rs5.Close()
					End If
					rs9.MoveNext()
				Loop 
				myform.MSHFlexGrid1.set_TextMatrix(j, colm, Format(t_dueamt, "#####0.00"))
				' The party's total is added to the company total and cleared before the next
				' party.
				Column_total = Column_total + t_dueamt
				t_dueamt = 0
				myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
				j = j + 1
				rs4.MoveNext()
			Loop 
			rs4.Close()
			Invdate = cdt1
			
			WPrintDate = Format(cdt2, "dd/MM/YYYY")
			
			' The total row walks the months again from column 1, printing each column sum and
			' zeroing it so the next company starts from zero.
			colm = 1
			myform.MSHFlexGrid1.set_TextMatrix(j, 0, "C Total : ")
			myform.MSHFlexGrid1.Row = j
			myform.MSHFlexGrid1.Col = 0
			myform.MSHFlexGrid1.CellFontBold = True
			If rs9.RecordCount > 0 Then
				rs9.MoveFirst()
			Else
			End If
			Do While rs9.EOF = False
				Invdate = rs9.Fields("invdate").Value
				If W_DETAIL = 1 Then
					myform.MSHFlexGrid1.set_TextMatrix(j, colm, arr_com_APQTY(colm))
					arr_com_APQTY(colm) = 0
					myform.MSHFlexGrid1.Row = j
					myform.MSHFlexGrid1.Col = colm
					myform.MSHFlexGrid1.CellFontBold = True
					colm = colm + 1
					myform.MSHFlexGrid1.set_TextMatrix(j, colm, arr_com_RETQTY(colm))
					arr_com_RETQTY(colm) = 0
					myform.MSHFlexGrid1.Row = j
					myform.MSHFlexGrid1.Col = colm
					myform.MSHFlexGrid1.CellFontBold = True
					colm = colm + 1
				End If
				myform.MSHFlexGrid1.set_TextMatrix(j, colm, arr_com_WSQTY(colm))
				arr_com_WSQTY(colm) = 0
				myform.MSHFlexGrid1.Row = j
				myform.MSHFlexGrid1.Col = colm
				myform.MSHFlexGrid1.CellFontBold = True
				colm = colm + 1
				rs9.MoveNext()
			Loop 
			' Column_total is the company's grand dues, placed in the TOTAL column and then reset
			' for the next company.
			myform.MSHFlexGrid1.set_TextMatrix(j, colm, Format(Column_total, "#####0.00"))
			myform.MSHFlexGrid1.Row = j
			myform.MSHFlexGrid1.Col = colm
			myform.MSHFlexGrid1.CellFontBold = True
			Column_total = 0
			myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
			j = j + 1
			rs2.MoveNext()
		Loop 
		' rs2 is closed only if still open; State 1 means open.
		If Not IsNothing(rs2) Then
			If rs2.State = 1 Then
				rs2.Close()
			End If
			rs2 = Nothing
		End If
		
		
		' The report title and up to the first 200 characters of the caption are written to the
		' user log.
		Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
		' Repainting is turned back on in fast mode; otherwise the progress window opened for the
		' first company is closed.
		If pmsUseFastMode Then
			myform.MSHFlexGrid1.Redraw = True
		End If
		If pmsUseFastMode = False Then
			SK_ModGlobal.pmsCloseProcess(ProcHwnd)
		End If
		cn.Close()
		
		rs1 = Nothing
		rs9 = Nothing
		rs2 = Nothing
		rs4 = Nothing
		rs5 = Nothing
		
		' A forced collection lets the runtime release the recordset and connection objects now
		' instead of later.
		GC.Collect()
	End Sub
End Class
