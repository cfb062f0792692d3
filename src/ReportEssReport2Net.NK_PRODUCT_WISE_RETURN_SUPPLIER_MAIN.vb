' Runs the product-wise return-to-supplier report. It settles the report period, asks the user to
' pick invoice types and suppliers, records the chosen values on a display stack, and hands them
' to NK_PRODUCT_WISE_RETURN_SUPPLIER to fill the form. The period is kept in the shared
' ReportFromDate and EndDate fields, which the date dialog and the formatting steps read. The
' result is retval11, holding the stack count and the record array, or Nothing when the run is
' cancelled or no party is listed.
Option Strict Off
Option Explicit On


Imports VB = Microsoft.VisualBasic
Imports ADODB

Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Same report with pmsUseFastMode set to True, which is passed unchanged down to the report
    ''' builder.
    ''' </summary>
    Public Function NK_PRODUCT_WISE_RETURN_SUPPLIER_MAIN_Fast(ByVal myform As Object, ByVal ADOStrcnn As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String) As Object

        Return NK_PRODUCT_WISE_RETURN_SUPPLIER_MAIN(myform, ADOStrcnn, UseReportDateUniv, cddt1, cddt2, DispStack, DispRecord, LoginOperator, True)

    End Function

    Public Function NK_PRODUCT_WISE_RETURN_SUPPLIER_MAIN(ByVal myform As Object, ByVal ADOStrcnn As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional pmsUseFastMode As Boolean = False) As Object

        ' Any failing step, such as the open, a query or a dialog, is skipped and execution
        ' carries on, so later steps can run on stale or empty values.
        On Error Resume Next

        Dim errfrm As New clsPmsErrorLog

        Dim cn As New Connection

        cn.Open(ADOStrcnn)

        ' The grid and captions are cleared first, so an early exit leaves a blank form.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        myform.label3.Text = ""
        myform.text = ""

        ReportFromDate = cddt1
        EndDate = cddt2

        Dim strname As String

        Dim stritemcode, stritemdesc As String
        Dim stritemgroupset, stritemgroupselect, stritemgroupstr As String

        Dim fr As Date

        Dim ssa, ssaa As String

        Dim strcn1, strcn2 As String

        Dim strsk As String

        Dim stri, strj, strK As Integer
        Dim strf As String

        Dim cprg As String

        Dim ret1, ret2 As Integer

        If UseReportDateUniv = False Then
            Dim RsRsRs As New Recordset

            strsk = "SELECT yearfrom, yearto,prefix From company"

            RsRsRs.Open(strsk, cn, CursorTypeEnum.adOpenStatic)

            ' A missing date, or one equal to bare midnight (the default Date), falls back to the
            ' yearfrom and yearto of the first company row.
            If Not IsDate(ReportFromDate) Or ReportFromDate = CDate("12:00:00 AM") Or Not IsDate(EndDate) Or EndDate = CDate("12:00:00 AM") Then


                ReportFromDate = RsRsRs("yearfrom").Value
                ReportFromDate.AddDays(-1)

                EndDate = RsRsRs("yearto").Value
                ReportFromDate.AddDays(1)

                fr = RsRsRs("yearfrom").Value
                ReportFromDate.AddDays(-1)

            Else

                ReportFromDate = cddt1
                EndDate = cddt2

            End If

            RsRsRs.Close()

            ' A result of 5 from the date dialog ends the run, returning Nothing after the
            ' connection is closed.
            If Sk_CallDateDialog(ADOStrcnn, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            ' In this branch the dialog only opens when a date is missing; otherwise the given
            ' period is used as it is.
            If Not IsDate(ReportFromDate) Or ReportFromDate = CDate("12:00:00 AM") Or Not IsDate(EndDate) Or EndDate = CDate("12:00:00 AM") Then

                If Sk_CallDateDialog(ADOStrcnn, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If

            End If
        End If

        ' The backslash-escaped slashes keep a literal '/' whatever the culture's separator,
        ' giving month-first text such as 03/05/yyyy for the fifth of March.
        ssa = Format(ReportFromDate, "MM\/dd\/yyyy")
        ssaa = Format(EndDate, "MM\/dd\/yyyy")

        cddt1 = ReportFromDate
        cddt2 = EndDate

        ' These values configure the shared selection dialog. Its second grid lists parties with
        ' accounttype 2, ordered by name, with their codes. Rows 1 and 2 of its first grid are
        ' read below as the two type ticks.
        strname = "|SL|PURCHASE, TRANSFER IN"

        stritemcode = "SELECT TYPE"
        stritemdesc = "1"
        stritemgroupset = "2000"

        stritemgroupstr = "SELECT party.pname,party.pcode FROM party WHERE party.accounttype=2 ORDER BY party.pname"
        stritemgroupselect = "COMPANY NAME, NO"

        strcn1 = "5000,1000"
        strcn2 = "1,1"

        cprg = "Select Invoice Type / Company Wise Report"

        Sk_LoadCusparty(strname, 1, stritemcode, stritemgroupset, stritemdesc, 1, cn, 0, "", "", stritemgroupstr, 0, stritemgroupselect, strcn1, strcn2, 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, cprg, "", "", False)

        ' A ticked reject box jumps to jj1, so the function returns Nothing.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_FrmCusparty.Close()
            cn.Close()
            GoTo jj1
        End If

        ' Both type rows ticked or neither gives 1, only row 1 gives 2, and only row 2 gives 3.
        ' The cell text is compared with 1 through late-bound conversion.
        If (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0) Then
            ret1 = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            ret1 = 2
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
            ret1 = 3
        End If

        ' A second grid holding only its header row means there are no parties to report on.
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            SK_FrmCusparty.Close()
            cn.Close()
            Exit Function
        End If

        ' Builds a comma list from column 3 of the ticked rows; for example, ticked codes 12 and
        ' 40 give "12,40". strj counts the ticks.
        For stri = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(stri, 1) = 1 Then

                If strf = "" Then
                    strf = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(stri, 3)
                Else
                    strf = strf & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(stri, 3)

                End If
                strK = strK + 1
                strj = strj + 1
            End If
        Next

        ' When nothing is ticked, every listed party is included.
        If strj = 0 Then

            For stri = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If strf = "" Then
                    strf = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(stri, 3)
                Else
                    strf = strf & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(stri, 3)

                End If
                strK = strK + 1
            Next

        End If

        ' ret2 separately records whether the first type row was ticked.
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            ret2 = 1
        Else
            ret2 = 0
        End If


        SK_FrmCusparty.Close()

        cn.Close()


        ' DispStack is passed ByVal, so only the returned value carries the increment. Slot 0
        ' holds the title tag, and slots 1 to 9 hold the same values passed to the report builder
        ' below.
        DispStack = DispStack + 1

        DispRecord(DispStack, 0) = "RETURN TO SUPPLIER PRODUCT WISE|PMS|" & 5

        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = ADOStrcnn
        DispRecord(DispStack, 3) = ssa
        DispRecord(DispStack, 4) = ssaa
        DispRecord(DispStack, 5) = CStr(ReportFromDate)
        DispRecord(DispStack, 6) = CStr(EndDate)
        DispRecord(DispStack, 7) = CStr(ret1)
        DispRecord(DispStack, 8) = strf

        DispRecord(DispStack, 9) = CStr(ret2)

        NK_PRODUCT_WISE_RETURN_SUPPLIER(myform, ADOStrcnn, ssa, ssaa, ReportFromDate, EndDate, ret1, strf, ret2, LoginOperator, "", "", 0, pmsUseFastMode)

        ' retval11 is cleared on every run, so only this run's stack count and record array are
        ' returned.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        Return retval11

jj1:


    End Function
End Class
