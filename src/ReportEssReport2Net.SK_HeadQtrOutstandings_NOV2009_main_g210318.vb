' Produces an outstandings report titled "Head Qtr Outstandings SuMMary". The public routine
' settles the reporting period in the shared ReportFromDate and EndDate, taking it from its
' arguments, the company table's year range or Sk_CallDateDialog. It then gathers district and
' type choices from SK_FrmCusparty, pushes them onto DispRecord and passes them to
' SK_HeadQtrOutstandings_NOV2009_g210318. SK_WriteHeadQtrOutstandingsTotal turns one set of
' opening and period debit/credit amounts into balance cells, plus an optional percentage cell, on
' myform's MSHFlexGrid1.
Partial Public Class ReportEssReport2Net


    ''' <summary>
    ''' Fills columns P_Sr to P_Sr+3 with opening balance, period debit, period credit and closing
    ''' balance, each balance shown unsigned with a DR or CR suffix. Example: opDr 500, opCr 200,
    ''' drAmt 100, crAmt 450 gives "300.00 DR" opening, then 600 against 650 gives "50.00 CR"
    ''' closing.
    ''' </summary>
    Private Sub SK_WriteHeadQtrOutstandingsTotal(myform As Object, rowNo As Integer, P_Sr As Integer, opDr As Double, opCr As Double, drAmt As Double, crAmt As Double, Optional writePer As Boolean = False)

        Dim balbf As Double

        Dim balbfamt As String

        Dim netDr As Double
        Dim netCr As Double
        ' Equal sides fall into the DR branch, so a zero balance prints "0.00 DR".
        If Val(opDr) >= Val(opCr) Then
            balbf = Val(opDr) - Val(opCr)
            balbfamt = Format(Val(balbf), "########0.00") & " DR"
        Else
            balbf = Val(opCr) - Val(opDr)
            balbfamt = Format(Val(balbf), "########0.00") & " CR"
        End If

        ' The closing balance adds the period movements to each opening side before netting,
        ' rather than netting the opening balance first.
        netDr = Val(opDr) + Val(drAmt)
        netCr = Val(opCr) + Val(crAmt)

        Dim netbal As Double
        Dim netbalamt As String


        If Val(netDr) >= Val(netCr) Then
            netbal = Val(netDr) - Val(netCr)
            netbalamt = Format(Val(netbal), "########0.00") & " DR"
        Else
            netbal = Val(netCr) - Val(netDr)
            netbalamt = Format(Val(netbal), "########0.00") & " CR"
        End If

        myform.MSHFlexGrid1.set_TextMatrix(rowNo, P_Sr, balbfamt)
        myform.MSHFlexGrid1.set_TextMatrix(rowNo, P_Sr + 1, Format(Val(drAmt), "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(rowNo, P_Sr + 2, Format(Val(crAmt), "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(rowNo, P_Sr + 3, netbalamt)

        If writePer Then
            ' Cleared first so the cell stays blank when the opening balance is zero or unchanged,
            ' since neither branch below then writes.
            myform.MSHFlexGrid1.set_TextMatrix(rowNo, P_Sr + 4, "")

            Dim perOpbal As Double
            Dim perNEtBal As Double
            Dim perDiff As Double
            Dim perDiff2 As Double
            Dim perResult As Double
            ' Signed balances with debit positive and credit negative, so the ratio keeps the
            ' opening side's sign.
            perOpbal = Val(opDr) - Val(opCr)
            perNEtBal = Val(netDr) - Val(netCr)
            perDiff = Val(perNEtBal) - Val(perOpbal)
            perDiff2 = Val(perOpbal) - Val(perNEtBal)

            ' Braces mark a balance that moved toward or past zero. Opening 100 DR to closing 150
            ' DR writes "50.00". Opening 100 CR (-100) to 50 CR gives perDiff 50 and a result of
            ' -50, written "{50.00}".
            If Val(perOpbal) <> 0 And Val(perDiff) > 0 Then
                perResult = Val(perDiff) / Val(perOpbal) * 100
                If Val(perResult) > 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(rowNo, P_Sr + 4, Format(Val(perResult), "########0.00"))
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(rowNo, P_Sr + 4, "{" & Format(-Val(perResult), "########0.00") & "}")
                End If
            ElseIf Val(perOpbal) <> 0 And Val(perDiff2) > 0 Then

                perResult = Val(perDiff2) / Val(perOpbal) * 100
                If Val(perResult) > 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(rowNo, P_Sr + 4, "{" & Format(Val(perResult), "########0.00") & "}")
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(rowNo, P_Sr + 4, Format(-Val(perResult), "########0.00"))
                End If

            End If


        End If

    End Sub

    Public Sub SK_HeadQtrOutstandings_NOV2009_main_g210318(myform As Object, constring As String, UseReportDateUniv As Boolean, cddt1 As Date, cddt2 As Date, DispStack As Integer, DispRecord(,) As Object, LoginOperator As String, Optional RptMenuPath As String = "", Optional RptLegend As String = "", Optional LetterFormat As Integer = 0)

        ' Errors are skipped rather than raised, so a failed open or query lets later lines run on
        ' default or stale values.
        On Error Resume Next
        Dim dbconn As New ADODB.Connection
        AdoConnectionString = constring
        dbconn.Open(constring)

        Dim syQuery As String

        Dim dt1 As String
        Dim dt2 As String
        Dim qyrFromDate As Date
        Dim C1 As Object
        Dim C2 As Object
        Dim C3 As Object
        Dim cbig As String
        Dim cbighead As String
        Dim cbigtitle As String
        Dim cbigind As String
        Dim cbigindforRoundROW As String
        Dim TotSelIndex As Integer
        Dim selIndex As Integer

        ' The result grid is emptied to zero rows and columns before the chooser runs, so a
        ' rejected run leaves it blank.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        ' Clearing both chooser grids stops selections from an earlier run carrying into this one.
        SK_FrmCusparty.MSHFlexGrid2.Clear()
        SK_FrmCusparty.MSHFlexGrid1.Clear()


        ReportFromDate = cddt1
        EndDate = cddt2


        ' Without the universal report dates, a missing date falls back to the company's yearfrom
        ' and yearto.
        If UseReportDateUniv = False Then

            Dim rs_Company1 As ADODB.Recordset
            rs_Company1 = New ADODB.Recordset
            syQuery = "SELECT yearfrom, yearto,prefix From company"
            rs_Company1.Open(syQuery, dbconn, ADODB.CursorTypeEnum.adOpenStatic)

            ' Comparing a Date with "12:00:00 AM" converts the string to midnight of day one,
            ' which matches only an unset Date.
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or (Not IsDate(EndDate) Or EndDate = "12:00:00 AM") Then
                ReportFromDate = rs_Company1.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = rs_Company1.Fields("yearto").Value
                ReportFromDate.AddDays(1)
                qyrFromDate = rs_Company1.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2

            End If
            rs_Company1.Close()

            ' In this branch the dialog is called whether or not the company year was used.
            Call Sk_CallDateDialog(constring, 0)

        Else

            ' With universal dates, the dialog is called only when a date is missing.
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or (Not IsDate(EndDate) Or EndDate = "12:00:00 AM") Then

                Call Sk_CallDateDialog(constring, 0)

            End If


        End If


        ' The escaped slashes keep a literal "/" whatever the culture's date separator is.
        dt1 = Format(ReportFromDate, "MM\/dd\/yyyy")
        dt2 = Format(EndDate, "MM\/dd\/yyyy")
        cddt1 = ReportFromDate
        cddt2 = EndDate
        '-----------------------------------------------
        '----- FOR DISTRICT ------------
        cbig = "Select districtname,DISTRICTNO From district Order By districtname"
        cbighead = "SELECT DISTRICT NAME, DISTRICT NO"
        cbigtitle = "5000,1500"
        cbigind = "1,1"
        cbigindforRoundROW = "|SL|SUMMARY,DETAIL "

        C1 = "3000"
        C2 = "1"
        C3 = "Select Type"

        ' Opens the chooser with the district list and a second list whose entries come from the
        ' SUMMARY,DETAIL string.
        Call Sk_LoadCusparty(cbig, 0, cbighead, cbigtitle, cbigind, 1, dbconn, 0, "", "", cbigindforRoundROW, 1, C3, C1, C2, 2, dbconn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        '-----------------------------------------------

        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            ' Rejecting the chooser ends the run before anything is pushed to DispRecord.
            dbconn.Close()
            Return
        End If

        Dim IsSel As Integer
        IsSel = 0

        Dim detTypStr As String
        Dim totSelDetail As Integer

        ' A grid with only its header row has no districts to report on.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            dbconn.Close()
            Return
        End If


        For TotSelIndex = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            ' A 1 in column 1 marks a chosen row; its column 3 value joins a comma-separated list
            ' such as "4,7".
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(TotSelIndex, 1) = 1 Then

                If detTypStr = "" Then
                    detTypStr = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(TotSelIndex, 3)
                Else
                    detTypStr = detTypStr & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(TotSelIndex, 3)
                End If

                totSelDetail = totSelDetail + 1

                IsSel = IsSel + 1
            End If
        Next

        ' When no row is chosen, every row's value is included.
        If IsSel = 0 Then

            For TotSelIndex = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If detTypStr = "" Then
                    detTypStr = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(TotSelIndex, 3)
                Else
                    detTypStr = detTypStr & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(TotSelIndex, 3)
                End If
                totSelDetail = totSelDetail + 1
            Next

        End If



        '--------------------
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
            ' Row 1 flagged gives 1 and row 1 takes precedence; otherwise row 2 gives 2; when
            ' neither is flagged the index stays 0.
            selIndex = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
            selIndex = 2
        End If

        dbconn.Close()

        ' Slots 0–8 hold the title, form, connection string, both dates in two formats, the
        ' district list and the type index.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Head Qtr Outstandings SuMMary"
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(ReportFromDate)
        DispRecord(DispStack, 4) = CStr(EndDate)
        DispRecord(DispStack, 5) = dt1
        DispRecord(DispStack, 6) = dt2
        DispRecord(DispStack, 7) = detTypStr

        DispRecord(DispStack, 8) = CStr(selIndex)

        ' The resolved dates, the district list and the type index drive the actual report build.
        SK_HeadQtrOutstandings_NOV2009_g210318(myform, constring, dt1, dt2, ReportFromDate, EndDate, detTypStr, selIndex, LoginOperator, RptMenuPath, RptLegend, LetterFormat)

        Return

    End Sub


End Class
