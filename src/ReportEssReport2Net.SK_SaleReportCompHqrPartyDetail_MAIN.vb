' Prepares and launches the HQR/party-wise sale report. It settles the date range in fields
' declared outside this method. It then asks, through a shared selection dialog, which companies,
' headquarters and invoice types to include, and reads those choices back from the dialog's grids
' before closing it. Finally it pushes the choices onto a display stack, runs the detail report
' with them, and returns the stack index and record array through retval11.
Imports ADODB
Partial Public Class ReportEssReport2Net

    Function SK_SaleReportCompHqrPartyDetail_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Any failing step is skipped and execution continues, so later steps may see unset values
        ' rather than an exception.
        On Error Resume Next
        Dim sql As String
        Dim myerror As New clsPmsErrorLog
        Dim cn As New Connection

        cn.Open(constring)


        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        myform.label3.text = ""
        myform.text = ""
        Dim reccount As Integer = 0
        Dim r3 As Integer = 0
        ' Seeds the shared date fields from the arguments; every later branch reads or overwrites
        ' these fields, not cddt1 and cddt2.
        ReportFromDate = cddt1
        EndDate = cddt2
        Dim posdt As Date
        Dim rsc As Recordset
        ' Without the universal report date, the company's year range replaces the dates when
        ' either one is not a date or is bare midnight, which compares equal to an unset Date.
        If UseReportDateUniv = False Then
            rsc = New Recordset
            sql = "SELECT yearfrom, yearto,prefix From company"
            rsc.Open(sql, cn, 3)
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or (Not IsDate(EndDate) Or EndDate = "12:00:00 AM") Then
                ReportFromDate = rsc.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = rsc.Fields("yearto").Value
                ReportFromDate.AddDays(1)
                ' posdt is assigned only in this fallback branch; on every other path it keeps the
                ' default Date value, which is still stored and passed on below.
                posdt = rsc.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            rsc.Close()

            ' Here the date dialog is always shown, and a return of 5 closes the connection and
            ' exits with no stack entry and no report.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            ' With the universal date, the dialog appears only when a date is invalid or midnight.
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or (Not IsDate(EndDate) Or EndDate = "12:00:00 AM") Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If


        Dim StartDate As String = ""
        Dim EndDateText As String = ""
        Dim flxCustWiseCompSelected As String = ""
        Dim flxHQtrWiseCompSelected As String = ""
        Dim FlxHead As String
        ' The escaped slashes stay literal '/' whatever the culture's date separator, giving
        ' two-digit month, two-digit day and four-digit year.
        StartDate = Format(ReportFromDate, "MM\/dd\/yyyy")
        EndDateText = Format(EndDate, "MM\/dd\/yyyy")

        ' cddt1 and cddt2 are ByVal, so refreshing them affects only this call.
        cddt1 = ReportFromDate
        cddt2 = EndDate

        FlxHead = "|SL|SALE, TRANSFEROUT"

        Dim FlxName1 As String = "SELECT TYPE"
        Dim Flxwidth1 As String = "2000"
        Dim Flxlock1 As String = "1"

        ' Lists each party that is the company of at least one product, once, with its code; sql3
        ' lists districts as headquarters.
        Dim sql2 As String = "Select Distinct Party.Pname As Company,PARTY.PCODE From Product INNER JOIN Party On Product.Company = Party.Pcode Order By Party.Pname"

        Dim FlxName2 As String = "COMPANY NAME, PCODE"
        Dim Flxwidth2 As String = "4000,2000"
        Dim Flxlock2 As String = "1,1"

        Dim sql3 As String = "SELECT district.districtname,district.districtno FROM district ORDER BY districtname"

        Dim FlxName3 As String = "HQtr NAME, HQtr No"
        Dim Flxwidth3 As String = "3000,2000"
        Dim Flxlock3 As String = "1,1"

        Dim CaptionFlxHQtr As String = "Select Invoice Type Company HQtr Report "

        ' Opens the selection dialog with the company query, the district query and the type
        ' header; its results are read afterwards from SK_FrmCusparty's controls.
        SK_ModCusparty.Sk_LoadCusparty(sql2, 0L, FlxName2, Flxwidth2, Flxlock2, 1L, cn, 0L, "", "", sql3, 0L, FlxName3, Flxwidth3, Flxlock3, 1L, cn, FlxHead, 1L, FlxName1, Flxwidth1, Flxlock1, 1L, cn, "", 0L, "", "", "", 0L, Nothing, "", 0L, 0L, 0L, 0L, 0L, 0L, 0L, False, CaptionFlxHQtr, "", "", False)
        ' When the reject box is checked, the method stops without recording or running anything.
        If SK_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
            Exit Function
        End If

        Dim CountSelComp As Integer = 0

        ' A grid holding only its header row offers nothing to choose, so the report is abandoned.
        If SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            cn.Close()
            Exit Function
        End If
        Dim i
        ' Rows whose column 1 flag is 1 are ticked, and their column 3 values are joined with
        ' commas; for example, ticked rows holding A and C give "A,C".
        For i = 1 To SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                If flxCustWiseCompSelected = "" Then
                    flxCustWiseCompSelected = SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)

                Else
                    flxCustWiseCompSelected &= "," & SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                End If
                reccount = reccount + 1
                CountSelComp = CountSelComp + 1
            End If
        Next

        ' No ticks means all rows: every row's column 3 value goes into the list.
        If CountSelComp = 0 Then
            For i = 1 To SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If flxCustWiseCompSelected = "" Then
                    flxCustWiseCompSelected = SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                Else
                    flxCustWiseCompSelected &= "," & SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                End If
                reccount = reccount + 1
            Next
        End If

        ' Resets the tick count so the headquarters grid is judged on its own ticks.
        CountSelComp = 0

        If SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            cn.Close()
            Exit Function
        End If
        ' Headquarters follow the same rule as companies: the ticked rows, or all rows when none
        ' are ticked.
        For i = 1 To SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
                If flxHQtrWiseCompSelected = "" Then
                    flxHQtrWiseCompSelected = SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)

                Else
                    flxHQtrWiseCompSelected &= "," & SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                End If
                reccount = reccount + 1
                CountSelComp = CountSelComp + 1
            End If
        Next

        If CountSelComp = 0 Then
            For i = 1 To SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If flxHQtrWiseCompSelected = "" Then
                    flxHQtrWiseCompSelected = SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                Else
                    flxHQtrWiseCompSelected &= "," & SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                End If
                reccount = reccount + 1
            Next
        End If

        'PARTY WISE HQTR
        If SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 And SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Or SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 0 And SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 0 Then
            ' And binds tighter than Or, so both flags set or both clear give 3, only row 1 gives
            ' 1, and only row 2 gives 2. For example, row 1 = 1 and row 2 = 0 fails the first test
            ' and yields 1.
            r3 = 3
        ElseIf SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
            r3 = 1
        ElseIf SK_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
            r3 = 2
        End If
        ' Closed only after all three grids have been read, since every selection comes from its
        ' controls.
        SK_ModCusparty.SK_FrmCusparty.Close()

        ' DispStack is ByVal, so the new index reaches the caller only through retval11.
        ' DispRecord is an array, so this row is written into the caller's own array. Slot 0 joins
        ' title, source and 5 with pipes.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "HQR/Party Wise Sale Report|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = StartDate
        DispRecord(DispStack, 4) = EndDateText
        DispRecord(DispStack, 5) = CStr(ReportFromDate)
        DispRecord(DispStack, 6) = CStr(EndDate)
        DispRecord(DispStack, 7) = flxCustWiseCompSelected
        DispRecord(DispStack, 8) = flxHQtrWiseCompSelected
        DispRecord(DispStack, 9) = CStr(r3)
        DispRecord(DispStack, 10) = CStr(posdt)

        ' Runs the report with exactly the values just stored in the stack row.
        Call SK_SaleReportCompHqrPartyDetail(myform, constring, StartDate, EndDateText, ReportFromDate, EndDate, flxCustWiseCompSelected, flxHQtrWiseCompSelected, r3, posdt, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
        ' Cleared first, so retval11 holds only key "1" with the stack index and key "2" with the
        ' record array.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        cn.Close()
        Return retval11

    End Function

End Class
