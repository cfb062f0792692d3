Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class ReportEssReport2Net
	Public Function nk_RetuRNPURINST(ByVal invno As String, ByVal cdt2 As Date, ByVal duedate As Date, ByVal P_Amt As Double, ByVal in_rate As Double, ByVal INTEREST_TYPE As Object, ByRef R_amt As Object, Optional ByVal constring As String = "") As Double
		
		On Error Resume Next
		
		Dim ErrLog As New clsPmsErrorLog
        Dim SQL As String
		Dim mno As String
        Dim Amount As Double
		Dim Mainqry As String
		Dim mdate As String
		Dim Tot_interval As Double
		Dim intorest As Double
		Dim cn As New ADODB.Connection
		If constring <> "" Then
			cn.Open(constring)
		End If
		Dim ADORs_INT As New ADODB.Recordset
		Dim ADORs_INT1 As New ADODB.Recordset
		' Adjustments settled against this invoice. Type 4 rows are vouchers, 20 are journals and
		' 11 are debit notes; each is looked up in its own table by its number.
		SQL = "SELECT adjustvalue.* FROM adjustvalue WHERE toNO ='" & Replace(invno, "'", "''") & "' AND UCASE(TOTYPE)IN ('PURCHASE','TRANSFERIN')"
		ADORs_INT = Nothing
		ADORs_INT = New ADODB.Recordset
		ADORs_INT.Open(SQL, cn, 3)

		If ADORs_INT.RecordCount > 0 Then

			ADORs_INT.MoveFirst()
			SQL = ""
			
			Do While Not ADORs_INT.EOF
				
				mno = ADORs_INT.Fields("fromno").Value
				Amount = ADORs_INT.Fields("amount").Value
				
				If ADORs_INT.Fields("type").Value = 4 Then
					' A payment made before the due date is dated on the due date, so it comes off
					' the principal before any interest runs and carries none.
					Mainqry = "select " & Amount & " as amount ,iif(VOUCHER.mdate < #" & Format(duedate, "MM\/dd\/yyyy") & "#, #" & Format(duedate, "MM\/dd\/yyyy") & "#, VOUCHER.mdate) as mdate " & " from VOUCHER" & " where VOUCHER.mno='" & Replace(mno, "'", "''") & "'"
				ElseIf ADORs_INT.Fields("type").Value = 20 Then 
					Mainqry = "select " & Amount & " as amount,iif(journal.mdate < #" & Format(duedate, "MM\/dd\/yyyy") & "#, #" & Format(duedate, "MM\/dd\/yyyy") & "#, journal.mdate) as mdate" & " from journal" & " where journal.mno ='" & Replace(mno, "'", "''") & "'"
				ElseIf ADORs_INT.Fields("type").Value = 11 Then 
					Mainqry = "select " & Amount & " as amount,iif(DEBIT.creditdate < #" & Format(duedate, "MM\/dd\/yyyy") & "#, #" & Format(duedate, "MM\/dd\/yyyy") & "#, DEBIT.creditdate) as mdate" & " from DEBIT" & " where DEBIT.creditno ='" & Replace(mno, "'", "''") & "'"
				End If
				
				If SQL = "" Then
					'to agar phala record he to slect karen
					SQL = Mainqry
				Else
					'agar dusra record he to union laga kar mila den
					SQL = SQL & " union all " & Mainqry
				End If
				
				Call ADORs_INT.MoveNext()
				
			Loop 
			ADORs_INT1 = Nothing
			ADORs_INT1 = New ADODB.Recordset
			ADORs_INT1.Open(SQL & " order by mdate", cn, 3)

			If ADORs_INT1.RecordCount > 0 Then
                Do While Not ADORs_INT1.EOF
                    ' Each payment closes a period running from the previous date to this payment.
                    ' For example, 10000 at 18% for 73 days gives 10000 * 18 * (73 / 365) / 100 =
                    ' 360.
                    mdate = DateDiff("d", duedate, ADORs_INT1.Fields("mdate").Value)
                    intorest = (P_Amt * in_rate * (mdate / 365)) / 100
                    ' Type 1 is simple interest, so only the payment reduces the principal.
                    ' Otherwise the period's interest is added to the principal before the payment
                    ' comes off.
                    If INTEREST_TYPE = 1 Then
                        P_Amt = P_Amt - ADORs_INT1.Fields("amount").Value
                    Else
                        P_Amt = (P_Amt + intorest) - ADORs_INT1.Fields("amount").Value
                    End If
                    Tot_interval = Tot_interval + intorest

                    ' The next period starts at this payment's date.
                    duedate = ADORs_INT1.Fields("mdate").Value
                    ADORs_INT1.MoveNext()
                Loop 
                ' The last period runs from the last payment to cdt2.
                mdate = DateDiff("d", duedate, cdt2)
                intorest = (P_Amt * in_rate * (mdate / 365)) / 100
                    If INTEREST_TYPE = 1 Then
                        P_Amt = (P_Amt)
                    Else
                        P_Amt = (P_Amt + intorest)
                    End If
                    Tot_interval = Tot_interval + intorest
            End If
                If Not IsNothing(ADORs_INT1) Then
                    If ADORs_INT1.State = 1 Then
                        Call ADORs_INT1.Close()
                    End If
                    ADORs_INT1 = Nothing
                End If
            intorest = Tot_interval
            ' This is the interest plus whatever principal is still owed.
            If INTEREST_TYPE = 1 Then R_amt = intorest + P_Amt Else R_amt = P_Amt
        Else
            ' There are no adjustments, so interest runs on the full amount from the due date to
            ' cdt2.
            mdate = DateDiff("d", duedate, cdt2)
            If INTEREST_TYPE = 1 Then
                intorest = intorest + (P_Amt * in_rate * (mdate / 365)) / 100
            Else
                ' Compound interest here compounds once a year. For example, 10000 at 10% for 365
                ' days gives 10000 * (1.1 ^ 1 - 1) = 1000.
                intorest = intorest + (P_Amt * ((((1 + (in_rate / 100)) ^ (mdate / 365))) - 1))
            End If
            R_amt = intorest + P_Amt
        End If
        If Not IsNothing(ADORs_INT) Then
            If ADORs_INT.State = 1 Then
                Call ADORs_INT.Close()
            End If
            ADORs_INT = Nothing
        End If
        If cn.State = 1 Then
            cn.Close()
        End If
        ' Only the interest is returned, rounded to two decimals.
        nk_RetuRNPURINST = Format(intorest, "#######0.00")
	End Function

    Sub NK_interest_PURCHASE_Main_g240318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        On Error Resume Next

        Dim fromdt, todt As String
        Dim SQL As String
        Dim fldname, fldwidth, Sorttype, CheckField As String
        Dim cnt As Integer
        Dim cn As New ADODB.Connection
        Dim Rsmt As New ADODB.Recordset

        '-------------------------- OPEN CONNECTION 30/08/2017

        AdoConnectionString = constring
        cn.Open(constring)

        ' -------------------------- END OF OPEN CONNECTION 30/08/2017

        myform.mshflexgrid1.Rows = 0
        myform.mshflexgrid1.set_Cols(0)

        ReportFromDate = cddt1
        EndDate = cddt2

        Dim cdtr As ADODB.Recordset

        Dim cdt22 As Date

        ' A midnight-only date counts as blank and is replaced by the company's financial year.
        If UseReportDateUniv = False Then

            cdtr = New ADODB.Recordset
            SQL = "SELECT yearfrom, yearto,prefix From company"
            cdtr.Open(SQL, cn, 3) ' 3 - OpenStatic

            If Not IsDate(ReportFromDate) Or _
               ReportFromDate = CDate("12:00:00 AM") Or _
               (Not IsDate(EndDate) Or _
                EndDate = CDate("12:00:00 AM")) Then

                ReportFromDate = cdtr.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = cdtr.Fields("yearto").Value
                ReportFromDate.AddDays(1)
                cdt22 = cdtr.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If


            cdtr.Close()
            SK_ModGlobal.Sk_CallDateDialog((constring), 0)
        Else

            If Not IsDate(ReportFromDate) Or _
               ReportFromDate = CDate("12:00:00 AM") Or _
               (Not IsDate(EndDate) Or _
                EndDate = CDate("12:00:00 AM")) Then
                SK_ModGlobal.Sk_CallDateDialog(constring, 0)

            End If
        End If

        ' These month-first strings are what get passed on to the report.
        fromdt = Format(ReportFromDate, "MM\/dd\/yyyy")
        todt = Format(EndDate, "MM\/dd\/yyyy")

        cddt1 = ReportFromDate
        cddt2 = EndDate

        Sorttype = "|SL|PURCHASE, TRANSFERIN"
        fldname = "SELECT TYPE"
        fldwidth = "3500"
        CheckField = "1"

        Dim fldname1, fldwidth1, fldname3, fldwidth3, CheckField1, CheckField3, Sorttype1, Sorttype3 As String
        Sorttype1 = "select party.pname as pname, party.pcode as pcode from party where party.accounttype=2 order by pname"
        fldname1 = "SUPPLIER NAME, PARTY CODE"
        fldwidth1 = "3500,2000"
        CheckField1 = "1,1"
        Sorttype3 = "|SL|SIMPLE INTEREST, COMPOUND INTEREST"
        fldname3 = "SELECT INTEREST"
        fldwidth3 = "3500"
        CheckField3 = "1"
        SK_ModCusparty.Sk_LoadCusparty((Sorttype), 1, (fldname), (fldwidth), (CheckField), 1, cn, 0, "", "", (Sorttype1), 0, (fldname1), (fldwidth1), (CheckField), 1, cn, (Sorttype3), 1, (fldname3), (fldwidth3), (CheckField3), 2, cn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        Dim Aitem
        Dim sk_ope As String
        Dim Report_search As Integer
        ' If the selection dialog is rejected, the sub ends without recording or running anything.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then GoTo JumpWherercv

        ' Row 1 is PURCHASE and row 2 is TRANSFERIN. Ticking both or neither gives 3, meaning both
        ' types.
        If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = CDbl(0) And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = CDbl(0)) Then
            Report_search = 3
        ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
            Report_search = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
            Report_search = 2
        End If

        Dim cbsyssel As Integer

        cbsyssel = 0

        ' A grid holding only its header row has no suppliers, so nothing runs.
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then GoTo Jumpwhere
        ' Party codes from column 3 of the ticked rows are built into a comma list.
        For Aitem = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(Aitem, 1) = CDbl(1) Then
                If sk_ope = "" Then
                    sk_ope = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(Aitem, 3)
                Else
                    sk_ope = sk_ope & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(Aitem, 3)
                End If
                cnt = cnt + 1
                cbsyssel = cbsyssel + 1
            End If
        Next Aitem

        ' If no supplier is ticked, every listed supplier is taken.
        If cbsyssel = CDbl(0) Then

            For Aitem = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1

                If sk_ope = "" Then
                    sk_ope = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(Aitem, 3)
                Else
                    sk_ope = sk_ope & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(Aitem, 3)
                End If
                cnt = cnt + 1

            Next

        End If

        Dim supchk As Integer
        ' 1 means simple interest and 2 means compound, following the order of the interest list.
        If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
            supchk = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
            supchk = 2
        End If

        ' The report is given the connection string rather than this connection, which is closed
        ' here.
        cn.Close()

        If sk_ope = "" Then
            Exit Sub
        End If
        ' The request is pushed onto the display stack before the report runs.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "COMPANY WISE DUE DATE INTEREST"
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = fromdt
        DispRecord(DispStack, 4) = todt
        DispRecord(DispStack, 5) = CStr(Report_search)
        DispRecord(DispStack, 6) = sk_ope
        If IsDBNull(sk_ope) Or sk_ope = "" Then GoTo executive
        NK_interest_PURCHASE_g240318(myform, constring, fromdt, todt, ReportFromDate, EndDate, Report_search, sk_ope, supchk, cdt22, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
        Exit Sub

executive:
        Exit Sub

Jumpwhere:
        cn.Close()
        Exit Sub

JumpWherercv:
        cn.Close()
        Exit Sub

    End Sub

End Class
