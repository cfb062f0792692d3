Option Strict Off
Option Explicit On

Imports ADODB

Partial Public Class ReportEssReport2Net

	''' <summary>
	''' Builds a cross-tab expense report in the form's MSHFlexGrid1. It has one column per expense
	''' account, and its rows are nested by sale type, state, salesman and month. A first query lays
	''' out the column headers from the parties debited against salesman accounts (account type 30)
	''' in the chosen months. A second query unions journal and voucher postings, sums them per
	''' group and expense party, and sorts them so one forward pass can detect each group change. In
	''' that pass every amount goes into the column whose header matches its expense party, and four
	''' accumulator arrays feed the sub-total and grand-total rows.
	''' </summary>
	Public Sub as_ExpenseReport_SaleType_State_SalesManWise_g(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal groupType As Integer, ByVal asSMName As String, ByVal asSMCode As String, ByVal asStateName As String, ByVal asStateCode As String, ByVal asSaleTypeName As String, ByVal asSaleTypeCode As String, ByVal mName As String, ByVal adt As Date, ByVal loginoperator As String)
		' Under On Error Resume Next a failing statement, such as a query that cannot run, is
		' skipped and execution carries on, so an error shows up only as an empty or partial grid.
		On Error Resume Next
		Dim i As Object
		Dim tcn As New ADODB.Connection
		tcn.Open(constring)
		Dim tr As New ADODB.Recordset
		With myform
			' Moving to row 0 and dropping all columns clears the previous report before the new
			' layout is built.
			.MSHFlexGrid1.Row = 0
			.MSHFlexGrid1.set_Cols(0)
			Dim z As String
			' For each journal or voucher, one detail line credits a salesman party (account type
			' 30) and another debits a party; the distinct debited parties become the expense
			' columns. mName is spliced into the IN list against the upper-cased 'MMM yy' date
			' text, so it must already be a comma-separated list of quoted values in that form.
			' UNION also merges a party found in both tables into one column.
			z = "SELECT distinct party.pname,party.pcode FROM (((journal INNER JOIN journaldetail AS CRParty ON journal.mno = CRParty.mno) INNER JOIN journaldetail AS DRParty ON journal.mno = DRParty.mno) INNER JOIN party AS SMParty ON CRParty.pcode = SMParty.pcode) INNER JOIN party ON DRParty.pcode = party.pcode WHERE CRParty.acctype='Cr' and  (((DRParty.acctype)='Dr') AND ((SMParty.accounttype)=30)) and ucase(format(journal.mdate,'MMM yy')) in (" & mName & ") union " & _
				" SELECT distinct party.pname,party.pcode FROM (((voucher INNER JOIN voucherdetail AS CRParty ON voucher.mno = CRParty.mno) INNER JOIN voucherdetail AS DRParty ON voucher.mno = DRParty.mno) INNER JOIN party AS SMParty ON CRParty.pcode = SMParty.pcode) INNER JOIN party ON DRParty.pcode = party.pcode WHERE  DRParty.acctype='Dr' and  (((CRParty.acctype)='Cr') AND ((SMParty.accounttype)=30)) and ucase(format(voucher.mdate,'MMM yy')) in (" & mName & ")"

			Dim z_Qry As String
			Dim tx As Long

			tx = 0

			If tr.State = 1 Then tr.Close()
			' CursorType 3 (static) makes RecordCount return the real row count, which sizes the
			' grid columns and the accumulator arrays.
			tr.Open(z, tcn, 3, -1)
			tx = tr.RecordCount

			' Accumulators indexed by grid column. With N expense columns UBound is N+1, so the
			' loops to UBound - 1 cover exactly columns 1..N and leave the TOTAL column alone.
			' tGrand collects per first group, tGrand1 per second group and tGrand2 per third
			' group.
			Dim tGrand(tx + 1) As Object
			Dim tGrand1(tx + 1) As Object
			Dim tGrand2(tx + 1) As Object

			' tGrandQty is never cleared inside the loop, so it gathers the whole-report grand
			' total.
			Dim tGrandQty(tx + 1) As Object

			' FirstSaleTypeiCount counts leaf rows under the current third group,
			' SecondStateiCount counts third-group headers under the current second group,
			' ThirdSalesiCount counts second-group headers under the current first group, and
			' MaxItems counts first-group headers. A total row is written only when its counter is
			' above 1, so a group with a single child gets no total line.
			Dim FirstSaleTypeiCount As Long = 0
			Dim SecondStateiCount As Long = 0
			Dim ThirdSalesiCount As Long = 0
			Dim MaxItems As Long = 0

			Dim tFirst As String
			Dim tSecond As String
			Dim tThird As String

			Dim tFirstShow As String
			Dim tSecondShow As String
			Dim tThirdShow As String

			Dim ColHeading As Long
			Dim tPrint As Long

			Dim tAccount As String = ""
			Dim tPcode As String = ""

			ColHeading = 0
			If tx > 0 Then


				' Row 0 holds the headers and row 1 stays blank; data rows are appended after it,
				' which is why the cursor is put on row 2 at the end.
				.MSHFlexGrid1.Rows = 2
				' One label column, one column per expense party and one TOTAL column; e.g. 3
				' parties give 5 columns with TOTAL at index 4.
				.MSHFlexGrid1.set_Cols(1 + tx + 1)

				' Alignment 1 is left-centred for labels; 7 (right-centred) is used for the amount
				' columns.
				.MSHFlexGrid1.set_TextMatrix(0, ColHeading, "SALE TYPE/STATE/SALESMAN/MONTH")
				.MSHFlexGrid1.set_ColWidth(ColHeading, 3000)
				.MSHFlexGrid1.set_ColAlignment(ColHeading, 1)


				Do While tr.EOF = False
					ColHeading = ColHeading + 1
					' The header text is the party name, and the data loop matches ExpenseParty
					' against it, so this name is the only link between the two queries.
					.MSHFlexGrid1.set_TextMatrix(0, ColHeading, tr.Fields("pname").Value)
					.MSHFlexGrid1.set_ColWidth(ColHeading, 2000)
					.MSHFlexGrid1.set_ColAlignment(ColHeading, 7)

					If tAccount = "" Then
						tAccount = "'" & tr.Fields("pname").Value & "'"
						tPcode = tr.Fields("pcode").Value
					Else
						tAccount = tAccount + ",'" & tr.Fields("pname").Value & "'"
						tPcode = tPcode & "," & tr.Fields("pcode").Value
					End If

					tr.MoveNext()
				Loop

				ColHeading = ColHeading + 1
				.MSHFlexGrid1.set_TextMatrix(0, ColHeading, "TOTAL")
				.MSHFlexGrid1.set_ColWidth(ColHeading, 1500)
				.MSHFlexGrid1.set_ColAlignment(ColHeading, 7)
			End If
			tr.Close()

			z = "SELECT Saletype.Saletype , state.statename, DRParty.pname AS SMName, DRParty.pcode AS SMCode, format(journal.mdate,'MMM yy') as MName, val(format(journal.mdate,'MM')) as MOnthNo,val(format(journal.mdate,'yyyy')) as YearNo, ExpenseAccountParty.pname AS ExpenseParty, sum(JournalDetailCRSide.cramount) as ExpAmount " & _
					" FROM ((((((((journal LEFT JOIN journaldetail AS JournalDetailDRSide ON journal.mno = JournalDetailDRSide.mno) LEFT JOIN party AS DRParty ON JournalDetailDRSide.pcode = DRParty.pcode) LEFT JOIN district ON DRParty.partydistrict = district.districtno) LEFT JOIN area ON district.areano = area.areano) LEFT JOIN state ON area.stateno = state.stateno) INNER JOIN journaldetail AS JournalDetailCRSide ON journal.mno = JournalDetailCRSide.mno) LEFT JOIN party AS ExpenseAccountParty ON JournalDetailCRSide.pcode = ExpenseAccountParty.pcode) LEFT JOIN PartyDetail ON DRParty.pcode = PartyDetail.pcode) LEFT JOIN Saletype ON PartyDetail.saletype = Saletype.Sno" & _
					" WHERE (((JournalDetailCRSide.acctype)='Cr') AND ((JournalDetailDRSide.acctype)='Dr') AND ((DRParty.accounttype)=30)) and ucase(format(journal.mdate,'MMM yy')) in (" & mName & ") and saletype.saletype in (" & asSaleTypeName & ") and  state.statename in (" & asStateName & ") and drparty.pname in (" & asSMName & ") " & _
					" group by Saletype.Saletype, state.statename, DRParty.pname, DRParty.pcode, format(journal.mdate,'MMM yy'), val(format(journal.mdate,'MM')),val(format(journal.mdate,'yyyy')), ExpenseAccountParty.pname"
			' The credit-side party is the salesman (aliased DRParty), whose state comes through
			' district and area and whose sale type comes through PartyDetail. The debit-side
			' party is the expense account, whose debit amounts are summed per sale type, state,
			' salesman, month and expense party. Month and year numbers are carried along because
			' the 'MMM yy' text would sort alphabetically rather than by date.
			z = "SELECT Saletype.Saletype , state.statename, DRParty.pname AS SMName, DRParty.pcode AS SMCode, format(journal.mdate,'MMM yy') as MName, val(format(journal.mdate,'MM')) as MOnthNo,val(format(journal.mdate,'yyyy')) as YearNo, ExpenseAccountParty.pname AS ExpenseParty, Sum(JournalDetailDRSide.dramount) AS ExpAmount " & _
					" FROM (((journal LEFT JOIN journaldetail AS JournalDetailDRSide ON journal.mno = JournalDetailDRSide.mno) INNER JOIN journaldetail AS JournalDetailCRSide ON journal.mno = JournalDetailCRSide.mno) LEFT JOIN party AS ExpenseAccountParty ON JournalDetailDRSide.pcode = ExpenseAccountParty.pcode) LEFT JOIN (((((party AS DRParty LEFT JOIN district ON DRParty.partydistrict = district.districtno) LEFT JOIN area ON district.areano = area.areano) LEFT JOIN state ON area.stateno = state.stateno) LEFT JOIN PartyDetail ON DRParty.pcode = PartyDetail.pcode) LEFT JOIN Saletype ON PartyDetail.saletype = Saletype.Sno) ON JournalDetailCRSide.pcode = DRParty.pcode" & _
					" WHERE (((JournalDetailCRSide.acctype)='Cr') AND ((JournalDetailDRSide.acctype)='Dr') AND ((DRParty.accounttype)=30)) and ucase(format(journal.mdate,'MMM yy')) in (" & mName & ") and saletype.saletype in (" & asSaleTypeName & ") and  state.statename in (" & asStateName & ") and drparty.pname in (" & asSMName & ") " & _
					" group by Saletype.Saletype, state.statename, DRParty.pname, DRParty.pcode, format(journal.mdate,'MMM yy'), val(format(journal.mdate,'MM')),val(format(journal.mdate,'yyyy')), ExpenseAccountParty.pname"

			' Same grouping over voucher and voucherdetail, reusing the aliases so both results
			' have identical columns and can be combined with UNION ALL.
			z_Qry = "SELECT Saletype.Saletype, state.statename, DRParty.pname AS SMName, DRParty.pcode AS SMCode, format(voucher.mdate,'MMM yy') as MName, val(format(voucher.mdate,'MM')) as MOnthNo,val(format(voucher.mdate,'yyyy')) as YearNo, ExpenseAccountParty.pname AS ExpenseParty, Sum(JournalDetailDRSide.dramount) AS ExpAmount " & _
				" FROM (((voucher LEFT JOIN voucherdetail AS JournalDetailDRSide ON voucher.mno = JournalDetailDRSide.mno) INNER JOIN voucherdetail AS JournalDetailCRSide ON voucher.mno = JournalDetailCRSide.mno) LEFT JOIN (((((party AS DRParty LEFT JOIN district ON DRParty.partydistrict = district.districtno) LEFT JOIN area ON district.areano = area.areano) LEFT JOIN state ON area.stateno = state.stateno) LEFT JOIN PartyDetail ON DRParty.pcode = PartyDetail.pcode) LEFT JOIN Saletype ON PartyDetail.saletype = Saletype.Sno) ON JournalDetailCRSide.pcode = DRParty.pcode) LEFT JOIN party AS ExpenseAccountParty ON JournalDetailDRSide.pcode = ExpenseAccountParty.pcode" & _
				" WHERE (((JournalDetailCRSide.acctype)='Cr') AND ((JournalDetailDRSide.acctype)='Dr') AND ((DRParty.accounttype)=30)) and ucase(format(voucher.mdate,'MMM yy')) in (" & mName & ") and saletype.saletype in (" & asSaleTypeName & ") and  state.statename in (" & asStateName & ") and drparty.pname in (" & asSMName & ") " & _
				" group by Saletype.Saletype, state.statename, DRParty.pname, DRParty.pcode, format(voucher.mdate,'MMM yy'), val(format(voucher.mdate,'MM')),val(format(voucher.mdate,'yyyy')), ExpenseAccountParty.pname"

			tx = 0

			' groupType sets the nesting. With 1 the levels are sale type, state, salesman, then
			' month. With 2 the third level is month and salesman is the leaf. The Show strings
			' label the total rows.
			If groupType = 1 Then
				tFirst = "Select saletype as FirstGroup,StateName as SecondGroup,SMName as ThirdGroup,MName as FourthGroup "
				tThird = " Order by saletype,statename,smname,yearno,monthno"

				tFirstShow = "Sale Type"
				tSecondShow = "State"
				tThirdShow = "Salesman"
			ElseIf groupType = 2 Then
				tFirst = "Select saletype as FirstGroup,StateName as SecondGroup,MName as ThirdGroup ,SMName as FourthGroup"
				tThird = " Order by saletype,statename,yearno,monthno,smname"
				tFirstShow = "Sale Type"
				tSecondShow = "State"
				tThirdShow = "Month"
			End If

			' UNION ALL keeps identical journal and voucher rows, and the outer GROUP BY sums them
			' into one row per group and expense party. The ORDER BY is what the control-break
			' loop relies on: all records of a group must be adjacent, with months in year/month
			' order.
			tSecond = tFirst & ", smcode,monthno,yearno,ExpenseParty,sum(ExpAmount) as Amt from (" & z & " union all " & z_Qry & ")  group by saletype,statename,smname,smcode,mname,monthno,yearno, ExpenseParty " & tThird
			If tr.State = 1 Then tr.Close()
			tr.Open(tSecond, tcn, 3, -1)
			tx = tr.RecordCount

			If tx > 0 Then
				Dim FirstSaleType As String
				Dim SecondState As String
				Dim ThirdSales As String
				Dim FourthMonth As String
				Dim tcurcol As Long
				Dim tcolIndex As Long
				Dim ExpenseLinkCol As Integer
				Dim prg1 As Long
				Dim tTitle As String
				Dim msgText As String
				Dim msgstatus As Integer
				Dim tAmount As Double
				Dim tPrintLine As String
				Dim MonthTotal As Double
				Dim tMonthNo As String

				FirstSaleType = ""
				SecondState = ""
				ThirdSales = ""
				FourthMonth = ""

				tcurcol = 0
				tcolIndex = 0
				' Right after a non-empty open AbsolutePosition is 1, so the first branch sets the
				' progress message, which is closed again straight after.
				ExpenseLinkCol = tr.AbsolutePosition
				prg1 = ExpenseLinkCol
				tTitle = "Debit Note Register " & cdt1 & " To " & cdt2

				If Val(prg1) = 1 Then
					msgstatus = pmsSetProcess("Please Wait !!! Preparing Report.....", tTitle)
				Else
					If pmsProcessStatus(msgstatus, "") Then
						Return
					End If
				End If

				msgText = "Gathering Information....."
				pmsCloseProcess(msgstatus)
				tPrint = 0
				tAmount = 0
				Do While tr.EOF = False

					' On a first-group change, or on the first record, pending totals are written
					' innermost first: third, then second, then first level. Then all three
					' accumulators and counters are reset, and a yellow bold header row is added.
					If FirstSaleType = "" Or FirstSaleType <> tr.Fields("FirstGroup").Value Then
						If FirstSaleTypeiCount > 1 Then

							.MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
							tcurcol = .MSHFlexGrid1.Rows - 1

							.MSHFlexGrid1.set_TextMatrix(tcurcol, 0, tThirdShow & " Total")
							tAmount = 0

							For tcolIndex = 1 To UBound(tGrand2) - 1
								.MSHFlexGrid1.set_TextMatrix(tcurcol, tcolIndex, Format(Val(tGrand2(tcolIndex)), "#######0.00"))

								' A total row's TOTAL cell is the sum of its own column cells read
								' back from the grid, not a separate accumulator.
								tAmount = tAmount + Val(.MSHFlexGrid1.get_TextMatrix(tcurcol, tcolIndex))
							Next

							.MSHFlexGrid1.set_TextMatrix(tcurcol, .MSHFlexGrid1.get_Cols - 1, Format(tAmount, "#######0.00"))

						End If
						If SecondStateiCount > 1 Then

							.MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
							tcurcol = .MSHFlexGrid1.Rows - 1

							.MSHFlexGrid1.set_TextMatrix(tcurcol, 0, tSecondShow & " Total")
							tAmount = 0

							For tcolIndex = 1 To UBound(tGrand1) - 1
								.MSHFlexGrid1.set_TextMatrix(tcurcol, tcolIndex, Format(Val(tGrand1(tcolIndex)), "#######0.00"))

								tAmount = tAmount + Val(.MSHFlexGrid1.get_TextMatrix(tcurcol, tcolIndex))
							Next

							.MSHFlexGrid1.set_TextMatrix(tcurcol, .MSHFlexGrid1.get_Cols - 1, Format(tAmount, "#######0.00"))

							' Cell formatting applies only to the current cell, so each column is
							' selected in turn to italicise the whole row.
							For tcolIndex = 0 To .MSHFlexGrid1.get_Cols - 1
								.MSHFlexGrid1.Col = tcolIndex
								.MSHFlexGrid1.Row = tcurcol
								.MSHFlexGrid1.CellFontItalic = True
							Next

						End If
						If ThirdSalesiCount > 1 Then

							.MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
							tcurcol = .MSHFlexGrid1.Rows - 1

							.MSHFlexGrid1.set_TextMatrix(tcurcol, 0, tFirstShow & " Total")
							tAmount = 0

							For tcolIndex = 1 To UBound(tGrand) - 1
								.MSHFlexGrid1.set_TextMatrix(tcurcol, tcolIndex, Format(Val(tGrand(tcolIndex)), "#######0.00"))

								tAmount = tAmount + Val(.MSHFlexGrid1.get_TextMatrix(tcurcol, tcolIndex))
							Next

							.MSHFlexGrid1.set_TextMatrix(tcurcol, .MSHFlexGrid1.get_Cols - 1, Format(tAmount, "#######0.00"))

							For tcolIndex = 0 To .MSHFlexGrid1.get_Cols - 1
								.MSHFlexGrid1.Col = tcolIndex
								.MSHFlexGrid1.Row = tcurcol
								.MSHFlexGrid1.CellFontBold = True
							Next

						End If

						' Clearing indexes 1 to UBound - 1 matches exactly the columns the total
						' rows read.
						For i = 1 To UBound(tGrand2) - 1
							tGrand2(i) = 0
						Next

						For i = 1 To UBound(tGrand1) - 1
							tGrand1(i) = 0
						Next

						For i = 1 To UBound(tGrand) - 1
							tGrand(i) = 0
						Next


						FirstSaleTypeiCount = 0
						SecondStateiCount = 0
						ThirdSalesiCount = 0

						SecondState = ""
						ThirdSales = ""
						FourthMonth = ""

						.MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
						tcurcol = .MSHFlexGrid1.Rows - 1


						.MSHFlexGrid1.set_TextMatrix(tcurcol, 0, tr.Fields("FirstGroup").Value)
						.MSHFlexGrid1.Row = tcurcol
						.MSHFlexGrid1.Col = 0
						' CellBackColor and CellFontBold act on the current cell, so Row and Col
						' must be set first.
						.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
						.MSHFlexGrid1.CellFontBold = True
						FirstSaleType = tr.Fields("FirstGroup").Value
						MaxItems = MaxItems + 1

					End If

					' On a second-group change the third- and second-level totals are written and
					' their accumulators and counters reset. The italic bold header then counts
					' toward the first group's ThirdSalesiCount.
					If SecondState = "" Or SecondState <> tr.Fields("SecondGroup").Value Then
						If FirstSaleTypeiCount > 1 Then

							.MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
							tcurcol = .MSHFlexGrid1.Rows - 1

							.MSHFlexGrid1.set_TextMatrix(tcurcol, 0, tThirdShow & " Total")
							tAmount = 0

							For tcolIndex = 1 To UBound(tGrand2) - 1
								.MSHFlexGrid1.set_TextMatrix(tcurcol, tcolIndex, Format(Val(tGrand2(tcolIndex)), "#######0.00"))

								tAmount = tAmount + Val(.MSHFlexGrid1.get_TextMatrix(tcurcol, tcolIndex))
							Next

							.MSHFlexGrid1.set_TextMatrix(tcurcol, .MSHFlexGrid1.get_Cols - 1, Format(tAmount, "#######0.00"))

						End If
						If SecondStateiCount > 1 Then

							.MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
							tcurcol = .MSHFlexGrid1.Rows - 1

							.MSHFlexGrid1.set_TextMatrix(tcurcol, 0, tSecondShow & " Total")
							tAmount = 0

							For tcolIndex = 1 To UBound(tGrand1) - 1
								.MSHFlexGrid1.set_TextMatrix(tcurcol, tcolIndex, Format(Val(tGrand1(tcolIndex)), "#######0.00"))

								tAmount = tAmount + Val(.MSHFlexGrid1.get_TextMatrix(tcurcol, tcolIndex))
							Next

							.MSHFlexGrid1.set_TextMatrix(tcurcol, .MSHFlexGrid1.get_Cols - 1, Format(tAmount, "#######0.00"))

							For tcolIndex = 0 To .MSHFlexGrid1.get_Cols - 1
								.MSHFlexGrid1.Col = tcolIndex
								.MSHFlexGrid1.Row = tcurcol
								.MSHFlexGrid1.CellFontItalic = True
							Next

						End If


						For i = 1 To UBound(tGrand2) - 1
							tGrand2(i) = 0
						Next

						For i = 1 To UBound(tGrand1) - 1
							tGrand1(i) = 0
						Next


						FirstSaleTypeiCount = 0
						SecondStateiCount = 0

						ThirdSales = ""
						FourthMonth = ""


						.MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
						tcurcol = .MSHFlexGrid1.Rows - 1


						.MSHFlexGrid1.set_TextMatrix(tcurcol, 0, tr.Fields("SecondGroup").Value)
						.MSHFlexGrid1.Row = tcurcol
						.MSHFlexGrid1.Col = 0
						.MSHFlexGrid1.CellFontItalic = True
						.MSHFlexGrid1.CellFontBold = True
						SecondState = tr.Fields("SecondGroup").Value
						ThirdSalesiCount = ThirdSalesiCount + 1

					End If

					' On a third-group change only the innermost total is written. Clearing
					' FourthMonth forces a new leaf row even when the next leaf value equals the
					' last one under the previous group.
					If ThirdSales = "" Or ThirdSales <> tr.Fields("ThirdGroup").Value Then
						If FirstSaleTypeiCount > 1 Then

							.MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
							tcurcol = .MSHFlexGrid1.Rows - 1

							.MSHFlexGrid1.set_TextMatrix(tcurcol, 0, tThirdShow & " Total")
							tAmount = 0

							For tcolIndex = 1 To UBound(tGrand2) - 1
								.MSHFlexGrid1.set_TextMatrix(tcurcol, tcolIndex, Format(Val(tGrand2(tcolIndex)), "#######0.00"))

								tAmount = tAmount + Val(.MSHFlexGrid1.get_TextMatrix(tcurcol, tcolIndex))
							Next

							.MSHFlexGrid1.set_TextMatrix(tcurcol, .MSHFlexGrid1.get_Cols - 1, Format(tAmount, "#######0.00"))

						End If


						For i = 1 To UBound(tGrand2) - 1
							tGrand2(i) = 0
						Next

						FirstSaleTypeiCount = 0
						FourthMonth = ""

						.MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
						tcurcol = .MSHFlexGrid1.Rows - 1


						.MSHFlexGrid1.set_TextMatrix(tcurcol, 0, tr.Fields("ThirdGroup").Value)
						.MSHFlexGrid1.Row = tcurcol
						.MSHFlexGrid1.Col = 0
						.MSHFlexGrid1.CellFontBold = True
						ThirdSales = tr.Fields("ThirdGroup").Value
						SecondStateiCount = SecondStateiCount + 1

					End If

					With .MSHFlexGrid1
						' A new leaf row starts only when the fourth-group value changes.
						' Consecutive records with the same value are different expense parties
						' and fill other columns of the same row. E.g. (JAN 24, Fuel, 100) then
						' (JAN 24, Food, 50) give one JAN 24 row with Fuel 100, Food 50 and TOTAL
						' 150.
						If FourthMonth = "" Or FourthMonth <> tr.Fields("FourthGroup").Value Then

							.Rows = .Rows + 1
							tcurcol = .Rows - 1

							FirstSaleTypeiCount = FirstSaleTypeiCount + 1
							tAmount = 0

						End If

						.set_TextMatrix(tcurcol, 0, tr.Fields("FourthGroup").Value)
						FourthMonth = tr.Fields("FourthGroup").Value

						MonthTotal = 0
						tMonthNo = ""
						MonthTotal = tr.Fields("Amt").Value
						' Assigning the formatted text to a Double rounds the amount to two
						' decimals before it is added to the row's TOTAL cell.
						tAmount = Format(MonthTotal, "#######0.00")
						tMonthNo = tr.Fields("ExpenseParty").Value


						' Searches the header row for the column titled with the expense party. If
						' no header matches, the amount is neither shown nor totalled. A matched
						' amount is added once to each of the four accumulators, read back from
						' the formatted cell.
						For i = 1 To .get_Cols - 1
							If .get_TextMatrix(0, i) = tMonthNo Then
								.set_TextMatrix(tcurcol, i, Format(MonthTotal, "#######0.00"))
								.set_TextMatrix(tcurcol, .get_Cols - 1, Format(Val(.get_TextMatrix(tcurcol, .get_Cols - 1)) + Val(Format(tAmount, "#######0.00")), "#######0.00"))
								tGrand(i) = Val(tGrand(i)) + Val(.get_TextMatrix(tcurcol, i))
								tGrand1(i) = Val(tGrand1(i)) + Val(.get_TextMatrix(tcurcol, i))
								tGrand2(i) = Val(tGrand2(i)) + Val(.get_TextMatrix(tcurcol, i))
								tGrandQty(i) = Val(tGrandQty(i)) + Val(.get_TextMatrix(tcurcol, i))
								Exit For
							End If
						Next


					End With


					tPrintLine = FirstSaleType & " - " & SecondState & "-" & ThirdSales & "-" & FourthMonth
					tPrint = tPrint + 1


					tr.MoveNext()

				Loop

				' No group change follows the last record, so pending totals are written here in
				' the same innermost-first order under the same more-than-one rule. E.g. one
				' salesman with JAN 24 (150) and FEB 24 (30), under a single state and sale type,
				' gives only a Salesman Total of 180.
				If FirstSaleTypeiCount > 1 Then

					.MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
					tcurcol = .MSHFlexGrid1.Rows - 1

					.MSHFlexGrid1.set_TextMatrix(tcurcol, 0, tThirdShow & " Total")
					tAmount = 0

					For tcolIndex = 1 To UBound(tGrand2) - 1
						.MSHFlexGrid1.set_TextMatrix(tcurcol, tcolIndex, Format(Val(tGrand2(tcolIndex)), "#######0.00"))

						tAmount = tAmount + Val(.MSHFlexGrid1.get_TextMatrix(tcurcol, tcolIndex))
					Next

					.MSHFlexGrid1.set_TextMatrix(tcurcol, .MSHFlexGrid1.get_Cols - 1, Format(tAmount, "#######0.00"))

				End If
				If SecondStateiCount > 1 Then

					.MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
					tcurcol = .MSHFlexGrid1.Rows - 1

					.MSHFlexGrid1.set_TextMatrix(tcurcol, 0, tSecondShow & " Total")
					tAmount = 0

					For tcolIndex = 1 To UBound(tGrand1) - 1
						.MSHFlexGrid1.set_TextMatrix(tcurcol, tcolIndex, Format(Val(tGrand1(tcolIndex)), "#######0.00"))

						tAmount = tAmount + Val(.MSHFlexGrid1.get_TextMatrix(tcurcol, tcolIndex))
					Next

					.MSHFlexGrid1.set_TextMatrix(tcurcol, .MSHFlexGrid1.get_Cols - 1, Format(tAmount, "#######0.00"))

					For tcolIndex = 0 To .MSHFlexGrid1.get_Cols - 1
						.MSHFlexGrid1.Col = tcolIndex
						.MSHFlexGrid1.Row = tcurcol
						.MSHFlexGrid1.CellFontItalic = True
					Next

				End If
				If ThirdSalesiCount > 1 Then

					.MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
					tcurcol = .MSHFlexGrid1.Rows - 1

					.MSHFlexGrid1.set_TextMatrix(tcurcol, 0, tFirstShow & " Total")
					tAmount = 0

					For tcolIndex = 1 To UBound(tGrand) - 1
						.MSHFlexGrid1.set_TextMatrix(tcurcol, tcolIndex, Format(Val(tGrand(tcolIndex)), "#######0.00"))

						tAmount = tAmount + Val(.MSHFlexGrid1.get_TextMatrix(tcurcol, tcolIndex))
					Next

					.MSHFlexGrid1.set_TextMatrix(tcurcol, .MSHFlexGrid1.get_Cols - 1, Format(tAmount, "#######0.00"))

					For tcolIndex = 0 To .MSHFlexGrid1.get_Cols - 1
						.MSHFlexGrid1.Col = tcolIndex
						.MSHFlexGrid1.Row = tcurcol
						.MSHFlexGrid1.CellFontBold = True
					Next

				End If
				' A grand total is added only when there is more than one first group. Three rows
				' are added and the middle one is used, leaving a blank row on each side.
				If MaxItems > 1 Then

					.MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 3
					tcurcol = .MSHFlexGrid1.Rows - 2

					.MSHFlexGrid1.set_TextMatrix(tcurcol, 0, "Grand Total")
					tAmount = 0

					For tcolIndex = 1 To UBound(tGrandQty) - 1
						.MSHFlexGrid1.set_TextMatrix(tcurcol, tcolIndex, Format(Val(tGrandQty(tcolIndex)), "#######0.00"))
						tAmount = tAmount + Val(.MSHFlexGrid1.get_TextMatrix(tcurcol, tcolIndex))
					Next

					.MSHFlexGrid1.set_TextMatrix(tcurcol, .MSHFlexGrid1.get_Cols - 1, Format(tAmount, "#######0.00"))

					For tcolIndex = 0 To .MSHFlexGrid1.get_Cols - 1
						.MSHFlexGrid1.Col = tcolIndex
						.MSHFlexGrid1.Row = tcurcol
						.MSHFlexGrid1.CellFontBold = True
						.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
					Next
				End If

				' FixedCols = 1 keeps the label column in place while the amount columns scroll.
				.MSHFlexGrid1.Row = 2
				.MSHFlexGrid1.Col = 1
				.MSHFlexGrid1.FixedCols = 1
			Else
				' With no data rows the grid shrinks to a single narrow column holding the header
				' row and one blank row.
				.MSHFlexGrid1.Rows = 2
				.MSHFlexGrid1.set_Cols(1)
				.MSHFlexGrid1.set_ColWidth(0, 1000)
				.MSHFlexGrid1.Row = 1
			End If
			' State 1 means the connection is open; it is closed before the form is shown.
			If tcn.State = 1 Then tcn.Close()
			.Show()

		End With

	End Sub

End Class
