Option Strict Off
Option Explicit On

Partial Public Class ReportEssReport2Net

	''' <summary>
	''' Fills MSHFlexGrid1 with one row per account (Party) under yellow group headings. There is
	''' one column per calendar month from cdt1 to cdt2, then TOTAL and AVG/MONTH, and each cell
	''' holds Voucherdetail debit minus credit. P_TName is a quoted, comma-separated list of group
	''' names placed straight into the SQL In clause. P_Sl only decides whether the form is shown,
	''' and p_Dt1 and p_Dt2 are not read here.
	''' </summary>
	Public Sub SK_ExpenseReport_NOV2009(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_Sl As Integer, ByVal P_TName As String, ByVal LoginOperator As String)
		' Every runtime error is passed over and the next statement runs; no step below checks
		' whether the connection, the query or a grid call failed.
		On Error Resume Next
		Dim pmserrmsg As New clsPmsErrorLog
		Dim con As New ADODB.Connection
		con.Open(constring)
		Dim cM As Date
		Dim CD As Date
		Dim totalsper As Integer
		Dim cmno As Integer
		Dim rec_count As Integer
		Dim mDisAcGroup As Integer
		Dim mDisAcRow As Integer
		Dim mtotalCol As Integer
		Dim mslno As Integer
		Dim i As Integer
		Dim colm As String
		Dim cpcodc1 As String
		Dim tmpAcGroup As String
		Dim prevAcGroup As String
		Dim tmpParty As String
		Dim prevParty As String
		Dim vmonth As String
		Dim crvar As String
		Dim savebreakvar As String
		Dim totAvgbr As Double
		Dim avgexp As Double
		Dim vdramount As Double
		Dim vcramount As Double
		Dim actbal As Double
		Dim savebreakname1 As String
		Dim vmessage1 As String
		Dim Me_i As Integer
		Dim noprowcntr As Integer
		Dim convar As Long
		Dim rs_cnt22 As New ADODB.Recordset

		' SK_ExpenseReport_NOV2009_Main passes its k here: 0 when no group was ticked, so all
		' groups are reported and the form is shown, and 5 when some were ticked, so the form is
		' hidden.
		If P_Sl = 0 Then
			myform.Show()
		Else
			myform.Hide()
		End If

		myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, CSng(myform.Label3.Font.size), FontStyle.Bold)
		myform.Label3.Text = "Monthly Expense Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
		myform.Text = "|| Monthly Expense Report Accounts" & " Special ||"

		With myform
			.MSHFlexGrid1.Clear()
			.MSHFlexGrid1.Rows = 2
			.MSHFlexGrid1.set_Cols(1)
			.MSHFlexGrid1.set_TextMatrix(0, 0, "GROUP / ACCOUNT NAME")
			.MSHFlexGrid1.set_ColWidth(0, 4000)
			.MSHFlexGrid1.set_ColAlignment(0, 1)
			.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

			cM = cdt1
			CD = cdt2
			totalsper = 0
			Dim ci As String
			Dim arycum() As Object
			Dim arycum1() As Object
			' A column is added for each month until cM's month passes CD's month. DateDiff counts
			' month boundaries and ignores days, so a range from mid-January to early March still
			' gives three columns: January, February and March.
			Do While DateDiff(DateInterval.Month, cM, CD) >= 0
				colm = Format(cM, "MMM yy")

				cmno = .MSHFlexGrid1.get_Cols()
				.MSHFlexGrid1.set_Cols(cmno + 1)

				.MSHFlexGrid1.set_TextMatrix(0, cmno, UCase(colm))
				.MSHFlexGrid1.set_ColWidth(cmno, 1500)
				.MSHFlexGrid1.set_ColAlignment(cmno, 7)
				.MSHFlexGrid1.set_ColAlignmentFixed(cmno, 7)

				' cpcodc1 collects the same month labels, each in single quotes, for the SQL In
				' list. There they are compared with Format(Voucherdetail.Mdate,'MMM YY') on the
				' database side.
				If cpcodc1 = "" Then
					cpcodc1 = "'" & colm & "'"
				Else
					cpcodc1 = cpcodc1 & ",'" & colm & "'"
				End If

				totalsper = totalsper + 1
				cM = DateAdd("m", 1, cM)
			Loop

			' After the months come TOTAL at Cols-2 and AVG/MONTH at Cols-1. All code below finds
			' these two by position, so they must stay last and in this order.
			cmno = .MSHFlexGrid1.get_Cols()
			.MSHFlexGrid1.set_Cols(cmno + 1)

			.MSHFlexGrid1.set_TextMatrix(0, cmno, "TOTAL")
			.MSHFlexGrid1.set_ColWidth(cmno, 1500)
			.MSHFlexGrid1.set_ColAlignment(cmno, 7)
			.MSHFlexGrid1.set_ColAlignmentFixed(cmno, 7)

			cmno = .MSHFlexGrid1.get_Cols()
			.MSHFlexGrid1.set_Cols(cmno + 1)

			.MSHFlexGrid1.set_TextMatrix(0, cmno, "AVG/MONTH")
			.MSHFlexGrid1.set_ColWidth(cmno, 1500)
			.MSHFlexGrid1.set_ColAlignment(cmno, 7)
			.MSHFlexGrid1.set_ColAlignmentFixed(cmno, 7)

			totalsper = .MSHFlexGrid1.get_Cols() - 1
			.MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1

			' mDisAcRow becomes 1 here. The first group heading then sets Rows back to 2 and
			' writes at row 2, so row 1 stays blank below the header.
			mDisAcRow = mDisAcRow + 1

			rs_cnt22 = Nothing
			rs_cnt22 = New ADODB.Recordset
			' Grouping is by the full Mdate, not by month, so one party can return several rows in
			' the same month; the loop adds them into the same cell. Ordering by group, then
			' party, lets the loop find group and party changes by comparing each row with the
			' previous one.
			rs_cnt22.Open("Select groupaccount.groupname As Acgroup,Party.Pname As Party ,Format(Voucherdetail.Mdate,'MMM YY') As VMonth,Sum(Voucherdetail.Dramount) As Dramount ,Sum(Voucherdetail.Cramount) As Cramount From (Voucherdetail INNER JOIN Party On Voucherdetail.Pcode = Party.Pcode) INNER JOIN groupaccount On Party.accounttype = groupaccount.groupaccno Where Format(Voucherdetail.Mdate,'MMM YY') In (" & cpcodc1 & ") And groupaccount.groupname In (" & P_TName & ") Group BY groupaccount.groupname,Party.Pname,Voucherdetail.Mdate Order By groupaccount.groupname,Party.Pname,Voucherdetail.Mdate", con, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

			rec_count = rs_cnt22.RecordCount

			ci = .MSHFlexGrid1.get_Cols() - 1
			ReDim arycum(ci), arycum1(ci)

			If rec_count > 0 Then
				Do While Not rs_cnt22.EOF
					noprowcntr = rs_cnt22.AbsolutePosition
					convar = noprowcntr
					savebreakname1 = "Expense Monthly Accounts Special From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
					' The first record opens the progress window. On each later record, a True
					' result from pmsProcessStatus closes the recordset, the connection and the
					' window, and leaves without totals or a user log entry.
					If Val(convar) = 1 Then
						Me_i = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", savebreakname1)
					Else
						If SK_ModGlobal.pmsProcessStatus(Me_i, "") Then
							rs_cnt22.Close()
							con.Close()
							SK_ModGlobal.pmsCloseProcess(Me_i)
							Exit Sub
						End If
					End If
					vmessage1 = "Gathering Information....."

					tmpAcGroup = rs_cnt22.Fields("Acgroup").Value

					' A new group first closes the previous one. mDisAcGroup counts that group's
					' parties, so a TOTAL row is written only when the group had two or more
					' parties; a single-party group gets no TOTAL row.
					If tmpAcGroup <> prevAcGroup Then

						If mDisAcGroup > 1 Then
							mDisAcRow = .MSHFlexGrid1.Rows
							.MSHFlexGrid1.Rows = mDisAcRow + 1
							.MSHFlexGrid1.row = mDisAcRow
							.MSHFlexGrid1.col = 0
							.MSHFlexGrid1.cellfontbold = True
							.MSHFlexGrid1.set_TextMatrix(mDisAcRow, 0, "TOTAL : ")

							' arycum holds the group's running sums for the month columns and
							' TOTAL, so columns 1 to Cols-2 are copied. The AVG/MONTH cell is
							' worked out next from the month cells just written to this row.
							For i = 1 To .MSHFlexGrid1.get_Cols() - 2
								.MSHFlexGrid1.row = mDisAcRow
								.MSHFlexGrid1.col = i
								.MSHFlexGrid1.cellfontbold = True
								.MSHFlexGrid1.set_TextMatrix(mDisAcRow, i, Format(Val(arycum(i)), "########0.00"))
							Next

							totalsper = 0 : totAvgbr = 0 : avgexp = 0
							For i = 1 To .MSHFlexGrid1.get_Cols() - 3
								totAvgbr = Val(totAvgbr) + Val(.MSHFlexGrid1.get_TextMatrix(mDisAcRow, i))
								totalsper = totalsper + 1
							Next

							If Val(totAvgbr) <> 0 Then avgexp = Val(totAvgbr) / Val(totalsper)
							mtotalCol = .MSHFlexGrid1.get_Cols() - 1
							.MSHFlexGrid1.row = mDisAcRow
							.MSHFlexGrid1.col = mtotalCol
							.MSHFlexGrid1.cellfontbold = True
							.MSHFlexGrid1.set_TextMatrix(mDisAcRow, mtotalCol, Format(Val(avgexp), "########0.00"))
						End If

						' Every group after the first gets one blank spacer row before its
						' heading. Rows grows by one for the spacer, then by one more for the
						' heading itself.
						If mDisAcGroup > 0 Then
							mDisAcRow = .MSHFlexGrid1.Rows
						End If

						.MSHFlexGrid1.Rows = mDisAcRow + 1
						mDisAcRow = .MSHFlexGrid1.Rows
						.MSHFlexGrid1.Rows = mDisAcRow + 1
						.MSHFlexGrid1.set_TextMatrix(mDisAcRow, 0, rs_cnt22.Fields("Acgroup").Value)
						.MSHFlexGrid1.Row = mDisAcRow
						.MSHFlexGrid1.Col = 0
						.MSHFlexGrid1.CellBackColor = Color.Yellow

						' mDisAcGroup restarts to count the new group's parties, and mslno counts
						' groups for the GRAND TOTAL test. Clearing prevParty forces a fresh party
						' row even when the same party name ends one group and starts the next.
						mDisAcGroup = 0

						mslno = mslno + 1
						tmpParty = ""
						prevParty = ""

						For i = 1 To .MSHFlexGrid1.get_Cols() - 1
							arycum(i) = 0
						Next

					End If

					prevAcGroup = rs_cnt22.Fields("Acgroup").Value

					tmpParty = rs_cnt22.Fields("Party").Value

					If tmpParty <> prevParty Then
						mDisAcRow = .MSHFlexGrid1.Rows
						.MSHFlexGrid1.Rows = mDisAcRow + 1
						.MSHFlexGrid1.set_TextMatrix(mDisAcRow, 0, rs_cnt22.Fields("Party").Value)

						mDisAcGroup = mDisAcGroup + 1

						' A new party row starts at 0.00 in every numeric column, so the additions
						' below always work on numbers.
						For i = 1 To .MSHFlexGrid1.get_Cols() - 1
							.MSHFlexGrid1.set_TextMatrix(mDisAcRow, i, "0.00")
						Next
					End If

					prevParty = rs_cnt22.Fields("Party").Value

					If Not IsDBNull(rs_cnt22.Fields("VMonth").Value) Then
						vmonth = rs_cnt22.Fields("VMonth").Value
					Else
						vmonth = ""
					End If

					If Not IsDBNull(rs_cnt22.Fields("Dramount").Value) Then
						vdramount = rs_cnt22.Fields("Dramount").Value
					Else
						vdramount = 0
					End If

					If Not IsDBNull(rs_cnt22.Fields("Cramount").Value) Then
						vcramount = rs_cnt22.Fields("Cramount").Value
					Else
						vcramount = 0
					End If

					' Each record adds debit minus credit. For example, 500 debit and 200 credit
					' add 300, while a record with more credit than debit adds a negative amount.
					actbal = Val(vdramount) - Val(vcramount)

					' The month column is found by comparing the record's month label with the
					' header text, both upper-cased. A blank or unmatched label fills no month
					' cell but is still added to TOTAL below. arycum1 keeps the report-wide sums
					' that GRAND TOTAL uses.
					For i = 1 To .MSHFlexGrid1.get_Cols() - 1
						crvar = .MSHFlexGrid1.get_TextMatrix(0, i)
						If UCase(vmonth) = UCase(crvar) Then
							.MSHFlexGrid1.set_TextMatrix(mDisAcRow, i, Val(.MSHFlexGrid1.get_TextMatrix(mDisAcRow, i)) + Val(actbal))
							.MSHFlexGrid1.set_TextMatrix(mDisAcRow, i, Format(Val(.MSHFlexGrid1.get_TextMatrix(mDisAcRow, i)), "########0.00"))
							arycum(i) = Val(arycum(i)) + Val(actbal)
							arycum(i) = Format(Val(arycum(i)), "########0.00")
							arycum1(i) = Val(arycum1(i)) + Val(actbal)
							arycum1(i) = Format(Val(arycum1(i)), "########0.00")
							Exit For
						End If
					Next

					mtotalCol = .MSHFlexGrid1.get_Cols() - 2
					.MSHFlexGrid1.set_TextMatrix(mDisAcRow, mtotalCol, Val(.MSHFlexGrid1.get_TextMatrix(mDisAcRow, mtotalCol)) + Val(actbal))
					.MSHFlexGrid1.set_TextMatrix(mDisAcRow, mtotalCol, Format(Val(.MSHFlexGrid1.get_TextMatrix(mDisAcRow, mtotalCol)), "########0.00"))
					arycum(mtotalCol) = Val(arycum(mtotalCol)) + Val(actbal)
					arycum(mtotalCol) = Format(Val(arycum(mtotalCol)), "########0.00")
					arycum1(mtotalCol) = Val(arycum1(mtotalCol)) + Val(actbal)
					arycum1(mtotalCol) = Format(Val(arycum1(mtotalCol)), "########0.00")

					' AVG/MONTH is rebuilt after every record as the sum of the month cells
					' divided by the number of month columns. For example, 300, 0 and 150 over
					' three months give 150.00; a zero sum leaves 0.00.
					totalsper = 0 : totAvgbr = 0 : avgexp = 0
					For i = 1 To .MSHFlexGrid1.get_Cols() - 3
						totAvgbr = Val(totAvgbr) + Val(.MSHFlexGrid1.get_TextMatrix(mDisAcRow, i))
						totalsper = totalsper + 1
					Next

					If Val(totAvgbr) <> 0 Then avgexp = Val(totAvgbr) / Val(totalsper)
					mtotalCol = .MSHFlexGrid1.get_Cols() - 1
					.MSHFlexGrid1.set_TextMatrix(mDisAcRow, mtotalCol, Format(Val(avgexp), "########0.00"))

					savebreakvar = tmpAcGroup & "-" & tmpParty
					rs_cnt22.MoveNext()
				Loop

				' The loop closes a group only when the next group starts, so the last group's
				' TOTAL is written here, under the same two-party rule.
				If mDisAcGroup > 1 Then
					mDisAcRow = .MSHFlexGrid1.Rows
					.MSHFlexGrid1.Rows = mDisAcRow + 1
					.MSHFlexGrid1.Row = mDisAcRow
					.MSHFlexGrid1.Col = 0
					.MSHFlexGrid1.Cellfontbold = True
					.MSHFlexGrid1.set_TextMatrix(mDisAcRow, 0, "TOTAL : ")

					For i = 1 To .MSHFlexGrid1.get_Cols() - 2
						.MSHFlexGrid1.Row = mDisAcRow
						.MSHFlexGrid1.Col = i
						.MSHFlexGrid1.Cellfontbold = True
						.MSHFlexGrid1.set_TextMatrix(mDisAcRow, i, Format(Val(arycum(i)), "########0.00"))
					Next

					totalsper = 0 : totAvgbr = 0 : avgexp = 0
					For i = 1 To .MSHFlexGrid1.get_Cols() - 3
						totAvgbr = Val(totAvgbr) + Val(.MSHFlexGrid1.get_TextMatrix(mDisAcRow, i))
						totalsper = totalsper + 1
					Next

					If Val(totAvgbr) <> 0 Then avgexp = Val(totAvgbr) / Val(totalsper)
					mtotalCol = .MSHFlexGrid1.get_Cols() - 1
					.MSHFlexGrid1.Row = mDisAcRow
					.MSHFlexGrid1.Col = mtotalCol
					.MSHFlexGrid1.Cellfontbold = True
					.MSHFlexGrid1.set_TextMatrix(mDisAcRow, mtotalCol, Format(Val(avgexp), "########0.00"))
				End If

				' GRAND TOTAL appears only when there are two or more groups. It follows a blank
				' row, is shaded yellow across, and takes its sums from arycum1 rather than from
				' the group TOTAL rows.
				If mslno > 1 Then
					mDisAcRow = .MSHFlexGrid1.Rows
					.MSHFlexGrid1.Rows = mDisAcRow + 1
					mDisAcRow = .MSHFlexGrid1.Rows
					.MSHFlexGrid1.Rows = mDisAcRow + 1
					.MSHFlexGrid1.Row = mDisAcRow
					.MSHFlexGrid1.Col = 0
					.MSHFlexGrid1.CellBackColor = Color.Yellow
					.MSHFlexGrid1.set_TextMatrix(mDisAcRow, 0, "GRAND TOTAL : ")

					For i = 1 To .MSHFlexGrid1.get_Cols() - 2
						.MSHFlexGrid1.Row = mDisAcRow
						.MSHFlexGrid1.Col = i
						.MSHFlexGrid1.CellBackColor = Color.Yellow
						.MSHFlexGrid1.set_TextMatrix(mDisAcRow, i, Format(Val(arycum1(i)), "########0.00"))
					Next

					totalsper = 0 : totAvgbr = 0 : avgexp = 0
					For i = 1 To .MSHFlexGrid1.get_Cols() - 3
						totAvgbr = Val(totAvgbr) + Val(.MSHFlexGrid1.get_TextMatrix(mDisAcRow, i))
						totalsper = totalsper + 1
					Next

					If Val(totAvgbr) <> 0 Then avgexp = Val(totAvgbr) / Val(totalsper)
					mtotalCol = .MSHFlexGrid1.get_Cols() - 1
					.MSHFlexGrid1.Row = mDisAcRow
					.MSHFlexGrid1.Col = mtotalCol
					.MSHFlexGrid1.CellBackColor = Color.Yellow
					.MSHFlexGrid1.set_TextMatrix(mDisAcRow, mtotalCol, Format(Val(avgexp), "########0.00"))
				End If

			End If

			If Not IsNothing(rs_cnt22) Then
				If rs_cnt22.State = ADODB.ObjectStateEnum.adStateOpen Then
					rs_cnt22.Close()
				End If
				rs_cnt22 = Nothing
			End If

			' When the range has no months (the start month is later than the end month), the grid
			' has only the name, TOTAL and AVG/MONTH columns, and the last of these is dropped.
			If .MSHFlexGrid1.get_Cols() <= 3 Then
				.MSHFlexGrid1.set_Cols(.MSHFlexGrid1.get_Cols() - 1)
			End If

			' One empty row is appended and row 0 is fixed as the header; the current cell is then
			' put on row 1, column 0.
			.MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
			.MSHFlexGrid1.FixedRows = 1
			.MSHFlexGrid1.Row = 1
			.MSHFlexGrid1.Col = 0

			' The user log gets the window title and at most the first 200 characters of the
			' heading label; the progress window opened on the first record is closed after this.
			WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
			SK_ModGlobal.pmsCloseProcess(Me_i)
		End With
		con.Close()
		rs_cnt22 = Nothing
		System.GC.Collect()
	End Sub

End Class
