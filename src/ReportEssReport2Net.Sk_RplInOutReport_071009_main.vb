' Builds a party- and product-wise replacement in/out report from a date range and user
' selections. It opens an ADO connection and settles the date range, taking the company year
' bounds or asking through the date dialog. It then shows the selection form through
' Sk_LoadCusparty and turns the ticked rows of its two grids into comma-separated code lists. It
' records the report's arguments in a new DispRecord row, runs Sk_RplInOutReport_071009, and
' returns retval11. Every early exit returns Nothing and closes the connection first.
Imports System.Collections.Specialized

Partial Public Class ReportEssReport2Net

	''' <summary>
	''' DispStack is passed by value, so the caller sees the new depth only through the returned
	''' collection; DispRecord is an array, so writes into it reach the caller's array directly.
	''' </summary>
	Public Function Sk_RplInOutReport_071009_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0) As Object
		' Any statement that raises an error is skipped and execution continues with the next
		' line.
		On Error Resume Next


		Dim errlg As New clsPmsErrorLog


		Dim cn19 As New ADODB.Connection 'conection object created


		cn19.Open(constring) 'open the conection 

		myform.mshflexgrid1.rows = 0
		myform.mshflexgrid1.cols = 0

		myform.label3.text = ""

		myform.text = ""



		' Later steps format and store these class-level fields, not cddt1 and cddt2 directly.
		ReportFromDate = cddt1
		EndDate = cddt2

		Dim dt1 As String

		Dim dt2 As String


		If UseReportDateUniv = False Then ' ******* Use Common Date Dialog to get Date Values

			Dim rs2 As New ADODB.Recordset

			Dim spdate1 As Date

			Dim rsquery As String

			rsquery = "SELECT yearfrom, yearto,prefix From company"

			rs2.Open(rsquery, cn19, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

			' A missing or midnight-zero date counts as unset, so the range falls back to yearfrom
			' and yearto from the first company row.
			If IsDate(ReportFromDate) = False Or ReportFromDate = #12:00:00 AM# Or IsDate(EndDate) = False Or EndDate = #12:00:00 AM# Then

				ReportFromDate = CDate(rs2!yearfrom)

				ReportFromDate.AddDays(-1)

				EndDate = CDate(rs2!yearto)
				ReportFromDate.AddDays(+1)
				spdate1 = CDate(rs2!yearfrom)
				ReportFromDate.AddDays(-1)

			Else

				ReportFromDate = cddt1
				EndDate = cddt2

			End If

			rs2.Close()

			' A dialog result of 5 cancels the report.
			If SK_CallDateDialog(constring, 0) = 5 Then
				cn19.Close()
				Exit Function
			End If
		Else
			If IsDate(ReportFromDate) = False Or ReportFromDate = #12:00:00 AM# Or IsDate(EndDate) = False Or EndDate = #12:00:00 AM# Then

				If SK_CallDateDialog(constring, 0) = 5 Then
					cn19.Close()
					Exit Function
				End If
			End If

		End If ' ******** Use common date dialog ********
		' The backslashes make each slash literal, so the text is always month/day/year to fit the
		' # date literals in the queries below.
		dt1 = Format(ReportFromDate, "MM\/dd\/yyyy")
		dt2 = Format(EndDate, "MM\/dd\/yyyy")
		cddt1 = ReportFromDate
		cddt2 = EndDate

		Dim r41, r31 As String

		' Lists parties of account type 1 or 2 that have replacein rows with a credit date inside
		' the range.
		r41 = "SELECT  party.pname AS PNAME, party.pcode AS PCODE FROM party RIGHT JOIN replacein ON replacein.pcode=party.pcode WHERE party.accounttype IN(1,2)AND replacein.CREDITDATE between # " & dt1 & "# and # " & dt2 & "#   ORDER BY PNAME"

		r31 = "PARTY NAME, PCODE"

		Dim LCol1, LCol2 As String

		LCol1 = "3500,1500"

		LCol2 = "1,1"

		Dim q51 As String

		q51 = "SELECT DISTINCT product.pname, product.pno1 FROM (product RIGHT JOIN replaceindetail ON replaceindetail.pno1=product.pno1) ORDER BY pname"

		Dim q61 As String

		q61 = "PRODUCT NAME, PNO1"

		Dim LCol3, LCol4 As String

		LCol3 = "3500,1500"

		LCol4 = "1,1"


		Dim ckr As Integer


		Dim rptnm As String
		Dim ctrin As Double

		rptnm = "Select Party / Product Wise Qty Report"

		' The selection form's grids, checkbox and text box are read after this call returns.
		Call Sk_ModCusparty.Sk_LoadCusparty(r41, 0, r31, _
		LCol1, LCol2, 1, cn19, 0, "CHARGE PER QTY", "", q51, 0, q61, LCol3, LCol4, 1, cn19, "", 0, "", "", "", 0, Nothing, _
		"", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, rptnm, "", "", False)

		If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then

			Sk_ModCusparty.SK_FrmCusparty.Close()
			cn19.Close()
			Exit Function

		Else

			Dim xpno1 As String

			Dim xpno3 As String

			Dim noxcc As Integer

			Dim noxc As Integer

			noxc = 0

			' One row means the grid holds only its header and no data.
			If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
				Sk_ModCusparty.SK_FrmCusparty.Close()
				cn19.Close()
				Exit Function
			End If


			' Column 1 holds the tick flag and column 3 the code, so ticked rows holding codes A
			' and C give "A,C".
			For ckr = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1

				If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ckr, 1) = 1 Then
					If xpno1 = "" Then
						xpno1 = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ckr, 3)
					Else
						xpno1 = xpno1 & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ckr, 3)
					End If

					noxcc = noxcc + 1

					noxc = noxc + 1


				End If

			Next ckr

			' If nothing is ticked, every listed party is used.
			If noxc = 0 Then
				For ckr = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1

					If xpno1 = "" Then
						xpno1 = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ckr, 3)
					Else
						xpno1 = xpno1 & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ckr, 3)
					End If

					noxcc = noxcc + 1

				Next ckr
			End If
			' noxc is reset for the product grid, while noxcc keeps counting across both grids.
			noxc = 0

			If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
				Sk_ModCusparty.SK_FrmCusparty.Close()
				cn19.Close()
				Exit Function
			End If

			For ckr = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1

				If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(ckr, 1) = 1 Then
					If xpno3 = "" Then
						xpno3 = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(ckr, 3)
					Else
						xpno3 = xpno3 & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(ckr, 3)
					End If

					noxcc = noxcc + 1
					noxc = noxc + 1


				End If

			Next ckr

			If noxc = 0 Then
				For ckr = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
					If xpno3 = "" Then
						xpno3 = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(ckr, 3)
					Else
						xpno3 = xpno3 & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(ckr, 3)
					End If

					noxcc = noxcc + 1

				Next ckr
			End If

			' An empty product list ends the report.
			If xpno3 = "" Then
				Sk_ModCusparty.SK_FrmCusparty.Close()
				cn19.Close()
				Exit Function
			End If
			' Val gives 0 for text that is not numeric.
			ctrin = Val(Sk_ModCusparty.SK_FrmCusparty.Text1.Text)
			Sk_ModCusparty.SK_FrmCusparty.Close()

			cn19.Close()

			' The connection is already closed here, so this exit only returns Nothing.
			If xpno1 = "" Then
				Exit Function
			End If

			' The new stack row keeps a tagged title in column 0 and the call's arguments in
			' columns 1 to 9.
			DispStack += 1
			DispRecord(DispStack, 0) = "Party Wise Rpl-In/Out|PMS|" & 5
			DispRecord(DispStack, 1) = myform
			DispRecord(DispStack, 2) = constring
			DispRecord(DispStack, 3) = dt1
			DispRecord(DispStack, 4) = dt2
			DispRecord(DispStack, 5) = CStr(ReportFromDate)
			DispRecord(DispStack, 6) = CStr(EndDate)
			DispRecord(DispStack, 7) = xpno1
			DispRecord(DispStack, 8) = xpno3
			DispRecord(DispStack, 9) = CStr(ctrin)
			Call Sk_RplInOutReport_071009(myform, constring, dt1, dt2, ReportFromDate, EndDate, xpno1, xpno3, ctrin, LoginOperator, RptMenuPath, RptLegend, LetterFormat)

			' The shared collection is emptied and refilled with key "1" for the stack depth and
			' key "2" for the array.
			retval11.Clear()

			retval11.Add("1", DispStack)
			retval11.Add("2", DispRecord)

			Return retval11

		End If

	End Function
End Class
