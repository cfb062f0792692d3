' Runs the purchase-order report's selection step: it settles a date range, shows a chooser form
' filled with the companies and products that have orders in that range, reads the ticked choices
' back and hands them to one of three report builders. Dates come from the caller, from the
' yearfrom and yearto columns of the company table, or from a date dialog. They are kept in the
' shared ReportFromDate and EndDate members, which the SQL filters read. Before a builder runs, an
' entry describing the report is pushed onto the DispRecord stack, and the stack depth and array
' are returned through retval11. Every exit before that point closes the connection and returns
' Nothing.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class ReportEssReport2Net
	
	
	Function As_PurchaseOrderReport_200511_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
		' With On Error Resume Next any failing statement is skipped and the next one runs, so a
		' failed Open or query does not stop the function; later steps work on whatever state is
		' left.
		On Error Resume Next
		Dim ErrLog As New clsPmsErrorLog
		Dim cn As New Connection
		'Opening Connection
		cn.Open(constring, "", "", -1)
		
		'Clearing MSHFleXGrid
		myform.mshflexgrid1.rows = 0
		myform.mshflexgrid1.cols = 0
		myform.Label3.text = ""
		
		myform.text = ""
		
        ' ReportFromDate and EndDate are members shared with the rest of the class; the SQL
        ' filters and the DispRecord entry below read them, not cddt1 and cddt2.
        ReportFromDate = cddt1
        EndDate = cddt2

        ' When UseReportDateUniv is False, missing dates fall back to the company table's year
        ' range and the date dialog is always shown; otherwise the dialog appears only if a date
        ' is missing.
        If UseReportDateUniv = False Then
            Dim ObjRsDate As ADODB.Recordset
            Dim dtf1 As String
            Dim yeardt1 As Date
            ObjRsDate = New ADODB.Recordset
            dtf1 = "SELECT yearfrom, yearto,prefix From company"
            ObjRsDate.Open(dtf1, cn, 3, -1, -1)

            ' A date equal to "12:00:00 AM" is the default Date value with no day part, so this
            ' catches dates the caller never set as well as values that are not dates.
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                ReportFromDate = ObjRsDate.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = ObjRsDate.Fields("yearto").Value
                ReportFromDate.AddDays(1)

                yeardt1 = ObjRsDate.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If

            ObjRsDate.Close()

            ' A return of 5 from the dialog ends the report with no result; any other value
            ' carries on with the current dates.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                If cn.State = ADODB.ObjectStateEnum.adStateOpen Then cn.Close()
                Exit Function
            End If

        Else
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    If cn.State = ADODB.ObjectStateEnum.adStateOpen Then cn.Close()
                    Exit Function
                End If
            End If
        End If

       
		Dim d1 As String
		Dim D2 As String
		d1 = Format(ReportFromDate, "MM\/dd\/yyyy")
		D2 = Format(EndDate, "MM\/dd\/yyyy")
		cddt1 = ReportFromDate
		cddt2 = EndDate
		' Re-checks both dates after the dialog step; an invalid one ends the report with the
		' connection closed.
		If IsDate(ReportFromDate) = False Then
			If cn.State = ADODB.ObjectStateEnum.adStateOpen Then cn.Close()
			Exit Function
		End If
		If IsDate(EndDate) = False Then
			If cn.State = ADODB.ObjectStateEnum.adStateOpen Then cn.Close()
			Exit Function
		End If
		Dim cp As New Recordset
		
		Dim SuperHead1 As String
		Dim Header1 As String
		Dim HeaderLengths1 As String
		Dim Alignment1 As String
		Dim AddString1 As String
		Dim Msg1 As String
		Dim bal1 As String
		Dim pid As String
		
		Dim AddString2 As String
		Dim Msg2 As String
		Dim bal2 As String
		
		Dim SuperHead3 As String
		Dim Header3 As String
		Dim HeaderLengths3 As String
		Dim Alignment3 As String
		
		' These strings configure the chooser shown by Sk_LoadCusparty, whose choices are read
		' back later through the four grids of SK_FrmCusparty.
		SuperHead1 = "|SL|BILL WISE,PRODUCT WISE"
		Header1 = ""
		HeaderLengths1 = "3600"
		Alignment1 = "0" '0=LEFT ALIGN; 1= RIGHT ALIGN
		' Company list: a constant 'BLANK' row with code 0, unioned with each distinct party that
		' has an order dated within the range, sorted by name. The # literals with escaped slashes
		' always give month/day/year, whatever the locale.
		AddString1 = "SELECT pname, pcode FROM (SELECT 'BLANK' AS pname, 0 AS pcode From companyorder Union SELECT DISTINCT party.pname, companyorder_1.pcode FROM  (companyorder companyorder_1 INNER JOIN party ON companyorder_1.pcode = party.pcode)  where companyorder_1.[date] between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "#) order by pname"
		Msg1 = "COMPANY NAME,CODE"
		bal1 = "3600"
		pid = "0"
		
        ' Product list: distinct products on the orders dated within the range. The outer joins
        ' keep orders and detail lines that have no matching product row, so pname can be Null for
        ' those rows.
        AddString2 = "SELECT distinct product.pname, companyorderdetail.pno1,product.noofcase FROM ((product RIGHT OUTER JOIN companyorderdetail ON product.pno1 = companyorderdetail.pno1) RIGHT OUTER JOIN companyorder ON companyorderdetail.sno = companyorder.sno)  where companyorder.[date] between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# order by product.pname"
		Msg2 = "PRODUCTS,CODE,CASES"
		bal2 = "3600"
		
		SuperHead3 = "0"
		Header3 = "GROUP BY COMPANY,BATCHWISE"
		HeaderLengths3 = "3600"
		Alignment3 = "0" '0=LEFT ALIGN; 1= RIGHT ALIGN

        Dim RptHead As String
		RptHead = "Select Invoice Type / Company / Product Wise"

        Sk_LoadCusparty(SuperHead1, 1, Header1, HeaderLengths1, Alignment1, 2, cn, 0, "", "", AddString1, 0, Msg1, bal1, pid, 1, cn, AddString2, 0, Msg2, bal2, SuperHead3, 1, cn, Header3, 1, "", HeaderLengths3, Alignment3, 1, cn, "", 0, 0, 0, 0, 0, 0, 0, False, RptHead, "", "", False)
        Dim checkrej As Object
		' When the reject box is ticked, nothing is read from the grids and control falls through
		' to the close-and-exit at the end.
		checkrej = SK_FrmCusparty.cbCheckReject.Checked
		
		Dim for2 As Object
		Dim for3 As Object
		Dim for4 As Object
		Dim for5 As Object
		Dim for6 As Object
		Dim for7 As Object
		Dim for8 As Object
		If checkrej = True Then
		Else
			' A first grid holding just one row ends the report.
			If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                If cn.State = ADODB.ObjectStateEnum.adStateOpen Then cn.Close()
                Exit Function
			End If
			Dim xyz1 As Integer
			Dim CompanyCode As String
			Dim CompanyName As String
			Dim ProductCode As String
			Dim ProductName As String
			Dim billwise As Boolean
			Dim billwisetab As Boolean
			Dim Batchwise As Boolean
			billwise = False
			billwisetab = False
			
			' Grid text is compared with 1 by implicit conversion. A 1 in row 1, column 1 of the
			' first grid picks the bill-wise report (xyz1 = 1); anything else picks the
			' product-wise builders.
			If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
				xyz1 = "1"
			Else : xyz1 = "2"
			End If
			
			Dim forint1 As Integer
			forint1 = 0
			' Company codes are gathered from column 3 of every ticked row (column 1 = 1) into a
			' comma list; for example, codes 10, 20 and 30 with rows 1 and 3 ticked give "10,30".
			If SK_FrmCusparty.MSHFlexGrid2.Rows - 1 >= 1 Then
				For for2 = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
					If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(for2, 1) = 1 Then
						If CompanyCode = vbNullString Then
							CompanyCode = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(CInt(for2), 3)
						Else
                            CompanyCode = CompanyCode & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(CInt(for2), 3)
						End If
						forint1 = 1
					End If
				Next for2
			End If
			' If no row is ticked, every listed company is taken, so the same rows would give
			' "10,20,30".
			If forint1 = 0 Then
				If SK_FrmCusparty.MSHFlexGrid2.Rows - 1 >= 1 Then
					For for7 = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
						If CompanyCode = vbNullString Then
							CompanyCode = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(CInt(for7), 3)
						Else
                            CompanyCode = CompanyCode & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(CInt(for7), 3)
						End If
					Next for7
				End If
			End If
			
			Dim forint2 As Integer
			forint2 = 0
			' Names come from column 2 and are built the same way, but each one is wrapped in
			' single quotes, giving a list such as 'A','C'.
			If SK_FrmCusparty.MSHFlexGrid2.Rows - 1 >= 1 Then
				For for4 = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
					If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(for4, 1) = 1 Then
						If CompanyName = vbNullString Then
							CompanyName = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(CInt(for4), 2) & "'"
						Else
                            CompanyName = CompanyName & "," & "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(CInt(for4), 2) & "'"
						End If
						forint2 = 1
					End If
				Next for4
			End If
			If forint2 = 0 Then
				If SK_FrmCusparty.MSHFlexGrid2.Rows - 1 >= 1 Then
					For for8 = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
						If CompanyName = vbNullString Then
							CompanyName = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(CInt(for8), 2) & "'"
						Else
                            CompanyName = CompanyName & "," & "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(CInt(for8), 2) & "'"
						End If
					Next for8
				End If
			End If
			
			
			
			Dim forint3 As Integer
			forint3 = 0
			' Product codes come from column 3 of the third grid by the same rule: the ticked
			' rows, or every row if none is ticked.
			If SK_FrmCusparty.MSHFlexGrid3.Rows - 1 >= 1 Then
				For for3 = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
					If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(for3, 1) = 1 Then
						If ProductCode = vbNullString Then
							ProductCode = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(CInt(for3), 3)
						Else
                            ProductCode = ProductCode & "," & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(CInt(for3), 3)
						End If
						forint3 = 1
					End If
				Next for3
			End If
			If forint3 = 0 Then
				If SK_FrmCusparty.MSHFlexGrid3.Rows - 1 >= 1 Then
					For for5 = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
						If ProductCode = vbNullString Then
							ProductCode = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(CInt(for5), 3)
						Else
                            ProductCode = ProductCode & "," & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(CInt(for5), 3)
						End If
					Next for5
				End If
			End If
			
			Dim forint4 As Integer
			forint4 = 0
			If SK_FrmCusparty.MSHFlexGrid3.Rows - 1 >= 1 Then
				For for6 = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
					If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(for6, 1) = 1 Then
						If ProductName = vbNullString Then
                            ProductName = "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(CInt(for6), 2) & "'"
						Else
                            ProductName = ProductName & "," & "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(CInt(for6), 2) & "'"
						End If
						forint4 = 1
					End If
				Next for6
			End If
			
			
			If forint4 = 0 Then
				If SK_FrmCusparty.MSHFlexGrid3.Rows - 1 >= 1 Then
					For for8 = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
						If ProductName = vbNullString Then
							ProductName = "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(CInt(for8), 2) & "'"
						Else
                            ProductName = ProductName & "," & "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(CInt(for8), 2) & "'"
						End If
					Next for8
				End If
			End If
			
			
			' Both statements belong to this single-line If, so an empty company list closes the
			' connection and ends the report without a message.
			If CompanyCode = vbNullString Then cn.Close() : Exit Function
			
			If ProductCode = vbNullString Then
				MsgBox("Product Not Found...Exiting...!!!")
				If cn.State = ADODB.ObjectStateEnum.adStateOpen Then cn.Close()
				Exit Function
			Else
				' Row 1 of the fourth grid sets billwise and row 2 sets Batchwise; a 1 in column 1
				' means on.
				If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(1, 1) = 1 Then
					billwise = True
				Else : billwise = False
				End If
				
				If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(2, 1) = 1 Then
					Batchwise = True
				Else : Batchwise = False
				End If
				' Both branches close the connection before calling a builder, which receives only
				' the connection string. DispStack is passed ByVal, so its increment is local and
				' reaches the caller only through retval11, while the DispRecord array is changed
				' in place.
				If xyz1 = 1 Then
					If cn.State = 1 Then
						cn.Close()
					End If
					DispStack = DispStack + 1
					' Slot 0 of each entry holds a menu tag, and slots 1 to 7 hold the builder's
					' inputs plus the date range. Every slot except the form is stored as a
					' string.
					DispRecord(DispStack, 0) = "PURCHASE ORDER->ORDER REPORT|PMS|" & 6
					DispRecord(DispStack, 1) = myform
					DispRecord(DispStack, 2) = constring
					DispRecord(DispStack, 3) = CompanyCode
					DispRecord(DispStack, 4) = ProductCode
					DispRecord(DispStack, 5) = CStr(billwise)
					DispRecord(DispStack, 6) = CStr(ReportFromDate)
					DispRecord(DispStack, 7) = CStr(EndDate)
					AS_BillWise_ProductOrder_200511(myform, constring, CompanyCode, ProductCode, CBool(billwise))
				Else
					If cn.State = 1 Then
						cn.Close()
					End If
					DispStack = DispStack + 1
					DispRecord(DispStack, 0) = "PURCHASE ORDER->ORDER REPORT|PMS|" & 6
					DispRecord(DispStack, 1) = myform
					DispRecord(DispStack, 2) = constring
					DispRecord(DispStack, 3) = CompanyCode
					DispRecord(DispStack, 4) = ProductCode
					DispRecord(DispStack, 5) = CStr(billwise)
					DispRecord(DispStack, 6) = CStr(ReportFromDate)
					DispRecord(DispStack, 7) = CStr(EndDate)
					' Batchwise picks between the batch and plain product-wise builders; the
					' bill-wise path above does not use it.
					If Batchwise = True Then
						AS_ProductWise_ProductOrder_withbat(myform, constring, CompanyCode, ProductCode, CBool(billwise))
					Else : AS_ProductWise_ProductOrder_200511(myform, constring, CompanyCode, ProductCode, CBool(billwise))
					End If
				End If
			End If
			' Only this completed path reaches FunctionExit; every other path returns Nothing.
			SK_FrmCusparty.Close()
			GoTo FunctionExit
		End If
		If cn.State = ADODB.ObjectStateEnum.adStateOpen Then cn.Close()
		Exit Function
		
FunctionExit: 
		
		myform = Nothing
        ' retval11 is cleared and refilled with the new stack depth and the DispRecord array, then
        ' returned as the result. Setting myform to Nothing affects only the local parameter.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        Return retval11

    End Function
End Class
