Option Strict Off
Option Explicit On
Partial Public Class ReportEssReport2Net
	
	''' <summary>
	''' Fills myform's grid with one block per party: a yellow party heading, one row per product
	''' with summed quantity, free quantity and amount, a bold subtotal row when the party has two
	''' or more products, and a yellow grand total at the end. The dates p_Dt1 and p_Dt2 and the
	''' code list P_TPROD1 are pasted into the SQL text as they are, so they must already be in a
	''' form the query engine reads as a date literal and as an IN list.
	''' </summary>
	Public Sub NK_CompanyProductwise220713(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
		' Any failing statement is skipped and the report goes on with the next line.
		On Error Resume Next
		Dim mypmserror As New clsPmsErrorLog
		Dim cn As New ADODB.Connection
		cn.Open(constring)
		Dim bproname As Integer
		Dim Stitle As String
		Dim stit As String
		Dim SourceField As String
		Dim CONDITION As String
		Dim i, j, k As Integer
		Dim STR, Str1 As String
		Dim a, ITEMS, party, party1, product, FREE As String
		Dim amt, amt1, FREE1, FREE4, amt4, itm4, itms As Double
		Dim qty, qty1, itm, TOTITM, tqty, tamtqty, tfreeqty, tqty1 As Double
		Dim TOTITMitm1, itm1 As Long
		Dim ab As Integer
		Dim RS As New ADODB.Recordset
		' With letterformat 0 the grid is filled on screen; with any other value it is filled on
		' the hidden form.
		If letterformat = 0 Then
			myform.Show()
		Else
			myform.Hide()
		End If
		myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
		myform.Text = "Order Out Product Wise"
		myform.Label3.Text = "Order Out Product Wise From : " & CStr(Format(cdt1, "dd/MM/yy")) & " To " & CStr(Format(cdt2, "dd/MM/yy")) & " As On " & CStr(Format(Now.Date, "dd/MM/yy"))
		j = 0
		' Row 0 is the fixed header and row 1 stays blank, so data starts at row 2 (k = 2 below).
		myform.MSHFlexGrid1.Rows = 3 : myform.MSHFlexGrid1.set_Cols(4) : myform.MSHFlexGrid1.Fixedrows = 1
		myform.MSHFlexGrid1.set_TextMatrix(0, j, "COMPANY / PRODUCT")
		myform.MSHFlexGrid1.set_ColWidth(j, 2500)
		myform.MSHFlexGrid1.set_ColAlignment(j, 1)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(j, 1)
		j = j + 1
		myform.MSHFlexGrid1.set_TextMatrix(0, j, "ITEMS")
		myform.MSHFlexGrid1.set_ColWidth(j, 1200)
		' Alignment 7 right-aligns the numeric columns; 1 left-aligns the name column.
		myform.MSHFlexGrid1.set_ColAlignment(j, 7)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(j, 7)
		j = j + 1
		myform.MSHFlexGrid1.set_TextMatrix(0, j, "FREE")
		myform.MSHFlexGrid1.set_ColWidth(j, 1200)
		myform.MSHFlexGrid1.set_ColAlignment(j, 7)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(j, 7)
		j = j + 1
		myform.MSHFlexGrid1.set_TextMatrix(0, j, "AMT")
		myform.MSHFlexGrid1.set_ColWidth(j, 1600)
		myform.MSHFlexGrid1.set_ColAlignment(j, 7)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(j, 7)
		j = j + 1
		' The header code leaves j at 4; it is set back to 0 here and reused as the column cursor
		' for each data row.
		j = 0
		' Grouping by party and product gives one row per pair, and ordering by party first keeps
		' each party's rows together, which the party-change test in the loop relies on.
		STR = "SELECT PARTY.PNAME AS PARTY,product.pname AS PRODUCT,SUM(companyorderdetail.quantity) AS QTY, SUM(companyorderdetail.free)AS FREE, SUM(companyorderdetail.amount)AS AMT FROM ((companyorderdetail LEFT JOIN product ON product.pno1=companyorderdetail.pno1)LEFT JOIN companyorder ON companyorder.SNO=companyorderdetail.sno)LEFT JOIN party ON party.pcode=companyorder.pcode WHERE companyorder.[DATE] between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND companyorder.PCODE IN (" & P_TPROD1 & ")  GROUP BY product.pname,party.pname ORDER BY party.pname,product.pname"
		RS = Nothing
		RS = New ADODB.Recordset
		' A static cursor is used so that RecordCount is known before the loop starts.
		RS.Open(STR, cn, ADODB.CursorTypeEnum.adOpenStatic)
		If RS.RecordCount > 0 Then
			RS.MoveFirst()
			k = 2
			Dim reccount1 As Long
			reccount1 = RS.RecordCount
			Dim reccount As Long
			While Not RS.EOF
				ab = RS.AbsolutePosition
				reccount = ab
				Stitle = "Order Out Product Wise From : " & CStr(Format(cdt1, "dd/MM/yy")) & " To " & CStr(Format(cdt2, "dd/MM/yy"))
				' The first record opens the progress window; every later record polls it, and
				' when pmsProcessStatus returns True the report stops with the grid only partly
				' filled.
				If Val(reccount) = 1 Then
					bproname = pmsSetProcess("Please Wait !!! Preparing Report.....", Stitle)
				Else
					If pmsProcessStatus(bproname, "") Then
						RS.Close()
						cn.Close()
						pmsCloseProcess(bproname)
						Exit Sub
					End If
				End If
				stit = "Gathering Information....."
				party1 = RS.Fields("party").Value
				' party starts unset and compares equal to "", so the first record with a
				' non-empty name always opens a new block.
				If (party1 <> party) Then
					' A subtotal is written only when itm1 > 1; a party with one product gets no
					' total row, but its figures still reach the grand totals below.
					If itm1 > 1 Then
						myform.MSHFlexGrid1.set_TextMatrix(k, 0, "TOTAL : " & CStr(Val(itm1)))
						myform.MSHFlexGrid1.Row = k : myform.MSHFlexGrid1.col = 0 : myform.MSHFlexGrid1.CellFontBold = True
						myform.MSHFlexGrid1.set_TextMatrix(k, 1, Format(Val(qty1), "#####0.0"))
						myform.MSHFlexGrid1.Row = k : myform.MSHFlexGrid1.col = 1 : myform.MSHFlexGrid1.CellFontBold = True
						myform.MSHFlexGrid1.set_TextMatrix(k, 2, Format(Val(FREE1), "#####0.0"))
						myform.MSHFlexGrid1.Row = k : myform.MSHFlexGrid1.col = 2 : myform.MSHFlexGrid1.CellFontBold = True
						myform.MSHFlexGrid1.set_TextMatrix(k, 3, Format(Val(amt1), "#####0.00"))
						myform.MSHFlexGrid1.Row = k : myform.MSHFlexGrid1.col = 3 : myform.MSHFlexGrid1.CellFontBold = True
						myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
						k = k + 1
					End If
					' The finished party's counts are folded into the grand totals and reset. On
					' the first record they are all zero, so this changes nothing.
					TOTITMitm1 = TOTITMitm1 + itm1
					itm1 = 0
					tqty = tqty + qty1
					qty1 = 0
					tfreeqty = tfreeqty + FREE1
					FREE1 = 0
					tamtqty = tamtqty + amt1
					amt1 = 0
					myform.MSHFlexGrid1.set_TextMatrix(k, 0, RS.Fields("party").Value)
					myform.MSHFlexGrid1.Row = k : myform.MSHFlexGrid1.col = 0 : myform.MSHFlexGrid1.CellFontBold = True : myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
					' Each written row adds one grid row, so the cursor row k always exists and is
					' empty.
					myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
					k = k + 1
				End If
				party = RS.Fields("party").Value
				j = 0
				myform.MSHFlexGrid1.set_TextMatrix(k, j, RS.Fields("product").Value)
				j = j + 1
				myform.MSHFlexGrid1.set_TextMatrix(k, j, Format(RS.Fields("qty").Value, "####0.0"))
				j = j + 1
				' The totals add the raw field values; the Format calls only shape the displayed
				' text.
				qty1 = qty1 + RS.Fields("qty").Value
				myform.MSHFlexGrid1.set_TextMatrix(k, j, Format(RS.Fields("free").Value, "#####0.0"))
				j = j + 1
				FREE1 = FREE1 + RS.Fields("free").Value
				myform.MSHFlexGrid1.set_TextMatrix(k, j, Format(RS.Fields("amt").Value, "######0.00"))
				j = j + 1
				amt1 = amt1 + RS.Fields("amt").Value
				itm1 = itm1 + 1
				myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
				k = k + 1
				RS.MoveNext()
			End While
			' After the loop, the last party gets its subtotal under the same rule of more than
			' one product.
			If itm1 > 1 Then
				myform.MSHFlexGrid1.set_TextMatrix(k, 0, "TOTAL: " & CStr(Val(itm1)))
				myform.MSHFlexGrid1.Row = k : myform.MSHFlexGrid1.col = 0 : myform.MSHFlexGrid1.CellFontBold = True
				myform.MSHFlexGrid1.set_TextMatrix(k, 1, Format(Val(qty1), "#####0.0"))
				myform.MSHFlexGrid1.Row = k : myform.MSHFlexGrid1.col = 1 : myform.MSHFlexGrid1.CellFontBold = True
				myform.MSHFlexGrid1.set_TextMatrix(k, 2, Format(Val(FREE1), "#####0.0"))
				myform.MSHFlexGrid1.Row = k : myform.MSHFlexGrid1.col = 2 : myform.MSHFlexGrid1.CellFontBold = True
				myform.MSHFlexGrid1.set_TextMatrix(k, 3, Format(Val(amt1), "#####0.00"))
				myform.MSHFlexGrid1.Row = k : myform.MSHFlexGrid1.col = 3 : myform.MSHFlexGrid1.CellFontBold = True
				myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
				k = k + 1
			End If
			TOTITMitm1 = TOTITMitm1 + itm1
			itm1 = 0
			tqty = tqty + qty1
			qty1 = 0
			tfreeqty = tfreeqty + FREE1
			FREE1 = 0
			tamtqty = tamtqty + amt1
			amt1 = 0
			' This leaves one empty row between the last block and the grand total.
			myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
			k = k + 1
			' Row and col select the cell before its style is set, so each cell is styled and then
			' filled.
			myform.MSHFlexGrid1.Row = k : myform.MSHFlexGrid1.col = 0 : myform.MSHFlexGrid1.CellFontBold = True : myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			myform.MSHFlexGrid1.set_TextMatrix(k, 0, "G TOTAL : " & CStr(Val(TOTITMitm1)))
			myform.MSHFlexGrid1.Row = k : myform.MSHFlexGrid1.col = 1 : myform.MSHFlexGrid1.CellFontBold = True : myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			myform.MSHFlexGrid1.set_TextMatrix(k, 1, Format(Val(tqty), "#####0.0"))
			myform.MSHFlexGrid1.Row = k : myform.MSHFlexGrid1.col = 2 : myform.MSHFlexGrid1.CellFontBold = True : myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			myform.MSHFlexGrid1.set_TextMatrix(k, 2, Format(Val(tfreeqty), "#####0.0"))
			myform.MSHFlexGrid1.Row = k : myform.MSHFlexGrid1.col = 3 : myform.MSHFlexGrid1.CellFontBold = True : myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			myform.MSHFlexGrid1.set_TextMatrix(k, 3, Format(Val(tamtqty), "#####0.00"))
			myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
			k = k + 1
			' The log gets the form title and at most 200 characters of the heading.
			WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
			' The progress window closes only in this branch; an empty result never opened one.
			pmsCloseProcess(bproname)
		End If
		' With no matching records the grid keeps only its headers.
		cn.Close()
		RS = Nothing
		GC.Collect()
	End Sub
End Class
