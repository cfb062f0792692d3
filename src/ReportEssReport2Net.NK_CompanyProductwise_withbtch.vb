Imports VB = Microsoft.VisualBasic
Partial Public Class ReportEssReport2Net
	''' <summary>
	''' Builds the same party and product order grid, with an extra batch column. Orders are grouped
	''' by party, product and stock batch. Each party gets a yellow heading, bold subtotals when it
	''' has more than one line, and a yellow grand total. The batch is taken through a left join on
	''' stock matching both product and batch number, so an order line with no matching stock row
	''' gets a null batch and is grouped into its own line with that cell left blank.
	''' </summary>
	Public Sub NK_CompanyProductwise_withbtch(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

		' Any failing statement is skipped and the report goes on with the next line.
		On Error Resume Next

		Dim pmserrorlog As New clsPmsErrorLog
		Dim ent As ADODB.Connection
		Dim ent1 As ADODB.Connection
		Dim ent2 As ADODB.Connection
		Dim ent3 As ADODB.Connection

		ent = New ADODB.Connection
		ent.Open(constring)

		Dim srno As Integer
		Dim jhcount As Integer
		Dim row1 As Integer
		Dim col1 As Integer
		Dim col2 As Integer
		Dim col3 As Integer
		Dim table1 As String
		Dim opsys(3) As Integer
		Dim sql As String
		Dim tot_1 As Double
		Dim tot_2 As Double
		Dim tot_3 As Double
		Dim tot_4 As Double
		Dim tot_5 As Double
		Dim tot_6 As Double
		Dim gtot1 As Long
		Dim gtot2 As Long
		Dim company As String
		Dim company1 As String
		Dim bat As String
		Dim Titles As String
		Dim LoopVar As Long
		Dim LoopCount As Long
		Dim rs As New ADODB.Recordset
		Dim Process_initiate As Integer
		Dim rnk As Long
		Dim Process_Message As String
		Dim setkey As Integer

		' With letterformat 0 the grid is filled on screen; with any other value it is filled on
		' the hidden form.
		If letterformat = 0 Then
			myform.Show()
		Else
			myform.Hide()
		End If

		myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)

		myform.Text = "Order Out Product Wise"
		myform.Label3.Text = "Order Out Product Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy") & " As On " & Format(Now.Date, "dd/MM/yy")

		col1 = 0
		' Five columns: name, batch, items, free, amount. Row 0 is the header, row 1 is left
		' blank, and data starts at row 2.
		myform.MSHFlexGrid1.Rows = 3
		myform.MSHFlexGrid1.set_Cols(5)
		myform.MSHFlexGrid1.Fixedrows = 1

		myform.MSHFlexGrid1.set_TextMatrix(0, col1, "COMPANY / PRODUCT")
		myform.MSHFlexGrid1.set_ColWidth(col1, 2500)

		myform.MSHFlexGrid1.set_ColAlignment(col1, 1)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(col1, 1)

		col1 = col1 + 1

		' The batch column's heading text comes from BatchName for this connection.
		myform.MSHFlexGrid1.set_TextMatrix(0, col1, BatchName(constring))
		myform.MSHFlexGrid1.set_ColWidth(col1, 1000)

		myform.MSHFlexGrid1.set_ColAlignment(col1, 1)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(col1, 1)

		col1 = col1 + 1

		myform.MSHFlexGrid1.set_TextMatrix(0, col1, "ITEMS")
		myform.MSHFlexGrid1.set_ColWidth(col1, 1200)

		' Alignment 7 right-aligns the three numeric columns; 1 left-aligns the two text columns.
		myform.MSHFlexGrid1.set_ColAlignment(col1, 7)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(col1, 7)

		col1 = col1 + 1

		myform.MSHFlexGrid1.set_TextMatrix(0, col1, "FREE")
		myform.MSHFlexGrid1.set_ColWidth(col1, 1200)

		myform.MSHFlexGrid1.set_ColAlignment(col1, 7)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(col1, 7)

		col1 = col1 + 1

		myform.MSHFlexGrid1.set_TextMatrix(0, col1, "AMT")
		myform.MSHFlexGrid1.set_ColWidth(col1, 1600)

		myform.MSHFlexGrid1.set_ColAlignment(col1, 7)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(col1, 7)

		col1 = col1 + 1

		' col1 ends the header code at 5 and is reset to be the column cursor for each data row.
		col1 = 0

		' Ordering by party, then product, then batch keeps each party's lines contiguous, which
		' the party-change test below depends on.
		table1 = "SELECT PARTY.PNAME AS PARTY,product.pname AS PRODUCT,stock.batchno,SUM(companyorderdetail.quantity) AS QTY, SUM(companyorderdetail.free)AS FREE, SUM(companyorderdetail.amount)AS AMT " & _
		"FROM (((companyorderdetail LEFT JOIN product ON product.pno1=companyorderdetail.pno1)LEFT JOIN companyorder ON companyorder.SNO=companyorderdetail.sno)LEFT JOIN party ON party.pcode=companyorder.pcode)left join stock on  companyorderdetail.pno1=stock.pno1 and companyorderdetail.batchno=stock.batchno " & _
		"WHERE companyorder.[DATE] between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND companyorder.PCODE IN (" & P_TPROD1 & ") " & _
		" GROUP BY product.pname,stock.batchno,party.pname ORDER BY party.pname,product.pname,stock.batchno"

		rs = Nothing
		rs = New ADODB.Recordset
		' The static cursor gives a usable RecordCount before the loop.
		rs.Open(table1, ent, ADODB.CursorTypeEnum.adOpenStatic)

		If rs.RecordCount > 0 Then
			rs.MoveFirst()

			' The cursor row starts at 2, below the header and the blank row.
			row1 = 2
			LoopCount = rs.RecordCount
			Do While rs.EOF = False

				srno = rs.AbsolutePosition

				LoopVar = srno
				Titles = "Order Out Product Wise Form : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
				' The first record opens the progress window; later records poll it, and when
				' pmsProcessStatus returns True the recordset and connection are closed and the
				' sub ends with a partial grid.
				If Val(LoopVar) = 1 Then
					Process_initiate = pmsSetProcess("Please Wait !!! Preparing Report.....", Titles)
				Else
					If pmsProcessStatus(Process_initiate, "") Then
						rs.Close()
						ent.Close()
						pmsCloseProcess(Process_initiate)
						Exit Sub
					End If
				End If
				Process_Message = "Gathering Information....."

				company1 = rs.Fields("party").Value
				' company starts unset and compares equal to "", so the first record with a
				' non-empty party name always writes a heading.
				If company1 = company Then
					'DoNothing
				Else
					' A subtotal row appears only when the previous party had at least two lines.
					' Its figures go in columns 2 to 4 because column 1 holds the batch.
					If gtot1 > 1 Then

						myform.MSHFlexGrid1.set_TextMatrix(row1, 0, "TOTAL : " & Val(gtot1))

						myform.MSHFlexGrid1.Row = row1
						myform.MSHFlexGrid1.Col = 0

						myform.MSHFlexGrid1.CellFontBold = True

						myform.MSHFlexGrid1.set_TextMatrix(row1, 2, Format(Val(tot_1), "#####0.0"))
						myform.MSHFlexGrid1.Row = row1
						myform.MSHFlexGrid1.Col = 2

						myform.MSHFlexGrid1.CellFontBold = True

						myform.MSHFlexGrid1.set_TextMatrix(row1, 3, Format(Val(tot_2), "#####0.0"))
						myform.MSHFlexGrid1.Row = row1
						myform.MSHFlexGrid1.Col = 3

						myform.MSHFlexGrid1.CellFontBold = True

						myform.MSHFlexGrid1.set_TextMatrix(row1, 4, Format(Val(tot_3), "#####0.00"))
						myform.MSHFlexGrid1.Row = row1
						myform.MSHFlexGrid1.Col = 4

						myform.MSHFlexGrid1.CellFontBold = True

						myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

						row1 = row1 + 1
					End If

					' The finished party's count and sums move into the grand totals and are
					' reset. On the first record all are zero.
					gtot2 = gtot2 + gtot1
					gtot1 = 0
					tot_4 = tot_4 + tot_1
					tot_1 = 0
					tot_5 = tot_5 + tot_2
					tot_2 = 0
					tot_6 = tot_6 + tot_3
					tot_3 = 0
					myform.MSHFlexGrid1.set_TextMatrix(row1, 0, rs.Fields("party").Value)
					myform.MSHFlexGrid1.Row = row1
					myform.MSHFlexGrid1.Col = 0

					myform.MSHFlexGrid1.CellFontBold = True
					myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
					' Every written row grows the grid by one, so row1 always points at an
					' existing empty row.
					myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

					row1 = row1 + 1

				End If
				company = rs.Fields("party").Value

				col1 = 0

				myform.MSHFlexGrid1.set_TextMatrix(row1, col1, rs.Fields("product").Value)
				col1 = col1 + 1

				' A null batch leaves the batch cell empty rather than writing the field value.
				If Not IsDBNull(rs.Fields("batchno").Value) Then
					myform.MSHFlexGrid1.set_TextMatrix(row1, col1, rs.Fields("batchno").Value)
				End If
				col1 = col1 + 1

				myform.MSHFlexGrid1.set_TextMatrix(row1, col1, Format(rs.Fields("qty").Value, "####0.0"))
				col1 = col1 + 1
				' The running sums use the raw field values, not the formatted text.
				tot_1 = tot_1 + rs.Fields("qty").Value

				myform.MSHFlexGrid1.set_TextMatrix(row1, col1, Format(rs.Fields("free").Value, "#####0.0"))
				col1 = col1 + 1
				tot_2 = tot_2 + rs.Fields("free").Value

				myform.MSHFlexGrid1.set_TextMatrix(row1, col1, Format(rs.Fields("amt").Value, "######0.00"))
				col1 = col1 + 1
				tot_3 = tot_3 + rs.Fields("amt").Value

				' gtot1 counts grid lines per party, so a product with two batches counts as two.
				gtot1 = gtot1 + 1

				myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

				row1 = row1 + 1

				rs.MoveNext()

			Loop

			' The last party's subtotal is written after the loop, under the same
			' more-than-one-line rule.
			If gtot1 > 1 Then
				myform.MSHFlexGrid1.set_TextMatrix(row1, 0, "TOTAL : " & Val(gtot1))

				myform.MSHFlexGrid1.Row = row1
				myform.MSHFlexGrid1.Col = 0

				myform.MSHFlexGrid1.CellFontBold = True

				myform.MSHFlexGrid1.set_TextMatrix(row1, 2, Format(Val(tot_1), "#####0.0"))
				myform.MSHFlexGrid1.Row = row1
				myform.MSHFlexGrid1.Col = 2

				myform.MSHFlexGrid1.CellFontBold = True

				myform.MSHFlexGrid1.set_TextMatrix(row1, 3, Format(Val(tot_2), "#####0.0"))
				myform.MSHFlexGrid1.Row = row1
				myform.MSHFlexGrid1.Col = 3

				myform.MSHFlexGrid1.CellFontBold = True

				myform.MSHFlexGrid1.set_TextMatrix(row1, 4, Format(Val(tot_3), "#####0.00"))
				myform.MSHFlexGrid1.Row = row1
				myform.MSHFlexGrid1.Col = 4

				myform.MSHFlexGrid1.CellFontBold = True

				myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

				row1 = row1 + 1
			End If

			' The last party's figures join the grand totals before they are printed.
			gtot2 = gtot2 + gtot1
			gtot1 = 0
			tot_4 = tot_4 + tot_1
			tot_1 = 0
			tot_5 = tot_5 + tot_2
			tot_2 = 0
			tot_6 = tot_6 + tot_3
			tot_3 = 0
			' One empty row separates the last block from the grand total.
			myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

			row1 = row1 + 1

			' The grand total cells get a yellow background, while no bold is set here.
			myform.MSHFlexGrid1.set_TextMatrix(row1, 0, "G TOTAL : " & Val(gtot2))
			myform.MSHFlexGrid1.Row = row1
			myform.MSHFlexGrid1.Col = 0
			myform.MSHFlexGrid1.CellBackcolor = System.Drawing.Color.Yellow

			myform.MSHFlexGrid1.set_TextMatrix(row1, 2, Format(Val(tot_4), "#####0.0"))
			myform.MSHFlexGrid1.Row = row1
			myform.MSHFlexGrid1.Col = 2
			myform.MSHFlexGrid1.CellBackcolor = System.Drawing.Color.Yellow

			myform.MSHFlexGrid1.set_TextMatrix(row1, 3, Format(Val(tot_5), "#####0.0"))
			myform.MSHFlexGrid1.Row = row1
			myform.MSHFlexGrid1.Col = 3
			myform.MSHFlexGrid1.CellBackcolor = System.Drawing.Color.Yellow

			myform.MSHFlexGrid1.set_TextMatrix(row1, 4, Format(Val(tot_6), "#####0.00"))
			myform.MSHFlexGrid1.Row = row1
			myform.MSHFlexGrid1.Col = 4
			myform.MSHFlexGrid1.CellBackcolor = System.Drawing.Color.Yellow

			myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

			row1 = row1 + 1

			' The log gets the form title and the first 200 characters of the heading.
			Call WriteUserlog(myform.Text, VB.Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

			' The progress window is closed only in this branch; with no records none was opened.
			pmsCloseProcess(Process_initiate)

		End If
		' With no records the grid keeps only its header rows.
		ent.Close()
		rs = Nothing
		System.GC.Collect()

	End Sub

End Class
