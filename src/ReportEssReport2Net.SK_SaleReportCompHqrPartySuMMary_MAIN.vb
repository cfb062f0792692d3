' Collects the date range and filter choices for a HQtr and party-wise sale summary, then runs
' that report and records how to rerun it. It takes dates from the caller, the company year or a
' date dialog. It then shows a selection form with company, HQtr and invoice-type grids, and turns
' the ticked rows into comma-separated code lists and a numeric type flag. Those values go onto
' the caller's DispRecord stack and to SK_SaleReportCompHqrPartySuMMary. The new stack index and
' array are returned through retval11.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class ReportEssReport2Net
    Function SK_SaleReportCompHqrPartySuMMary_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0) As Object

        ' With errors resumed, any failing statement is skipped and the next one runs, so later
        ' steps still execute after a failure.
        On Error Resume Next
        Dim i As Object
        Dim r As New clsPmsErrorLog
        Dim dbcomp_YEAR As New ADODB.Connection
        dbcomp_YEAR.Open(constring)
        ' Empties the target form's grid, label and caption before any choices are made.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""
        Dim f1df As Recordset
        Dim YearFrom As Object, cmd3, str1, str2, str3, str4, str5, str6, str7, str8, str9, str10, str11, str12, frm_caption, str13, str14, str15, str16 As String
        Dim skip As Integer
        Dim counter3, counter2 As Integer
        counter2 = 0
        counter3 = 0
        str13 = ""
        str14 = ""
        str15 = ""
        str16 = ""
        ReportFromDate = cddt1
        EndDate = cddt2
        If UseReportDateUniv = False Then
            f1df = New Recordset
            cmd3 = "SELECT yearfrom, yearto,prefix From company"
            f1df.Open(cmd3, dbcomp_YEAR, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' A date counts as missing when it is not a date or equals the bare midnight value. In
            ' that case the company's yearfrom and yearto become the range.
            If  IsDate(ReportFromDate) = False Or  ReportFromDate = "12:00:00 AM" Or  IsDate(EndDate) = False Or  EndDate = "12:00:00 AM" Then
                ReportFromDate = f1df.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = f1df.Fields("yearto").Value
                ReportFromDate.AddDays(1)
                ' YearFrom is assigned only in this branch. On every other path it is still
                ' unassigned when stored and passed on.
                YearFrom = f1df.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            f1df.Close()
            ' A return of 5 from the date dialog ends the function without running the report,
            ' closing the connection first.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                dbcomp_YEAR.Close()
                Exit Function
            End If
        Else
            If  IsDate(ReportFromDate) = False Or  ReportFromDate = "12:00:00 AM" Or  IsDate(EndDate) = False Or  EndDate = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    dbcomp_YEAR.Close()
                    Exit Function
                End If
            End If
        End If

        ' The backslashes make the slashes literal, giving month/day/year text whatever the
        ' culture's date separator.
        str15 = Format(ReportFromDate, "MM\/dd\/yyyy")
        str16 = Format(EndDate, "MM\/dd\/yyyy")

        cddt1 = ReportFromDate
        cddt2 = EndDate


        ' These strings hold queries, column headers, widths and flags for the selection form's
        ' lists, plus one fixed list of invoice types.
        str6 = "|SL|SALE, TRANSFEROUT"
        str8 = "SELECT TYPE"
        str9 = "2000"
        str10 = "1"
        str11 = "Select Distinct Party.Pname As Company,PARTY.PCODE From Product INNER JOIN Party On Product.Company = Party.Pcode Order By Party.Pname"
        str12 = "COMPANY NAME, PCODE"
        str5 = "4000,2000"
        str7 = "1,1"
        str1 = "SELECT district.districtname,district.districtno FROM district ORDER BY districtname"
        str2 = "HQtr NAME, HQtr No"
        str3 = "3000,2000"
        str4 = "1,1"
        frm_caption = "Select Invoice Type Company HQtr Wise Report"
        Call Sk_LoadCusparty(str11, 0, str12, str5, str7, 1, dbcomp_YEAR, 0, "", "", str1, 0, str2, str3, str4, 1, dbcomp_YEAR, str6, 1, str8, str9, str10, 1, dbcomp_YEAR, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, frm_caption, "", "", False)
        ' A ticked reject box on the selection form cancels the report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            dbcomp_YEAR.Close()
            Exit Function
        End If

        counter3 = 0
        ' A grid with a single row has only its header and no entries to choose, so the report is
        ' abandoned.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            dbcomp_YEAR.Close()
            Exit Function
        End If
        ' A 1 in column 1 marks a ticked row, and its column 3 code is appended. For example, with
        ' codes A, B and C where A and C are ticked, str13 becomes "A,C".
        For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                If str13 = "" Then
                    str13 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                Else
                    str13 = str13 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                End If
                counter2 = counter2 + 1
                counter3 = counter3 + 1
            End If
        Next
        ' When nothing is ticked, every row's code is taken, so an empty selection means all
        ' companies.
        If counter3 = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If str13 = "" Then
                    str13 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                Else
                    str13 = str13 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                End If
                counter2 = counter2 + 1
            Next
        End If
        counter3 = 0
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            dbcomp_YEAR.Close()
            Exit Function
        End If
        For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
                If str14 = "" Then
                    str14 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                Else
                    str14 = str14 & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                End If
                counter2 = counter2 + 1
                counter3 = counter3 + 1
            End If
        Next
        ' The HQtr list follows the same rule: no ticks means every HQtr code goes into str14.
        If counter3 = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If str14 = "" Then
                    str14 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                Else
                    str14 = str14 & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                End If
                counter2 = counter2 + 1
            Next
        End If

        ' And binds tighter than Or. Both type rows ticked or both unticked gives 3, only row 1
        ' gives 1, and only row 2 gives 2.
        If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 And _
            SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Or _
            SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 0 And _
            SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 0 Then
            skip = 3
        ElseIf SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
            skip = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
            skip = 2
        End If

        ' The form is closed only after all three grids have been read, since the reads above
        ' depend on it.
        SK_FrmCusparty.Close()

        ' The pushed row keeps the title tag, form, connection string, both date formats, both
        ' code lists, skip and YearFrom. This lets the same report be rebuilt from the stack.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "HQtr/Party Wise Sale Report" & "|" & "PMS" & "|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = str15
        DispRecord(DispStack, 4) = str16
        DispRecord(DispStack, 5) = CStr(ReportFromDate)
        DispRecord(DispStack, 6) = CStr(EndDate)
        DispRecord(DispStack, 7) = str13
        DispRecord(DispStack, 8) = str14
        DispRecord(DispStack, 9) = CStr(skip)
        DispRecord(DispStack, 10) = YearFrom

        Call SK_SaleReportCompHqrPartySuMMary(myform, constring, str15, str16, ReportFromDate, EndDate, str13, str14, skip, YearFrom, LoginOperator, RptMenuPath, RptLegend, LetterFormat)

        ' retval11 is not a local variable, so it is cleared before the new index (key "1") and
        ' the stack array (key "2") are added.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        dbcomp_YEAR.Close()

        Return retval11

    End Function

End Class
