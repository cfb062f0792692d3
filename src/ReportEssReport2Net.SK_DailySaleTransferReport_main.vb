' Runs the Daily Sale/Transferout report. It first settles the date range, falling back to the
' company's financial year and a date dialog. It then asks the user which invoice types to include
' and passes the dates and a type flag to SK_DailySaleTransferReport. The chosen parameters are
' pushed as a new entry onto the caller's display stack, and that stack is returned in retval11.
' The fast entry point differs only by turning fast mode on.
Option Strict Off
Option Explicit On
Imports System.Collections.Specialized

Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Same as the main routine, but with pmsUseFastMode always set to True.
    ''' </summary>
    Function SK_DailySaleTransferReport_Fast_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0) As Object
        Return SK_DailySaleTransferReport_main(myform, constring, UseReportDateUniv, cddt1, cddt2, DispStack, DispRecord, LoginOperator, RptMenuPath, RptLegend, LetterFormat, True)
    End Function

    Function SK_DailySaleTransferReport_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0, Optional ByVal pmsUseFastMode As Boolean = False) As Object
        ' Any failing statement, such as the connection open or a missing recordset field, is
        ' skipped and execution continues with the next line.
        On Error Resume Next
        Dim pmsRpt As New clsPmsErrorLog
        Dim rptname As String
        Dim rptname2 As String
        Dim myadodb As New ADODB.Connection
        myadodb.Open(constring)
        Dim RSt As ADODB.Recordset

        Dim sqlStr As String
        Dim tempDate As Date
        Dim d1, d2 As String
        Dim prefix As Object
        Dim cusrptby As String
        Dim bydate As String
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""
        ReportFromDate = cddt1
        EndDate = cddt2
        If UseReportDateUniv = False Then
            Dim rs As New ADODB.Recordset
            sqlStr = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(sqlStr, myadodb, 3)
            ' A date that is not valid or equals midnight counts as unset, and the company's
            ' yearfrom and yearto then become the range.
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                ReportFromDate = rs("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = rs("yearto").Value
                ReportFromDate.AddDays(1)
                tempDate = rs("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            rs.Close()
            ' A dialog result of 5 closes the connection and leaves early, so the function returns
            ' Nothing.
            If Sk_CallDateDialog(constring, 0) = 5 Then myadodb.Close() : Exit Function
        Else
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then myadodb.Close() : Exit Function
            End If
        End If
        ' The escaped slashes keep a literal slash whatever the culture's date separator, so 3
        ' April 2024 becomes 04/03/2024.
        d1 = Format(ReportFromDate, "MM\/dd\/yyyy")
        d2 = Format(EndDate, "MM\/dd\/yyyy")
        cddt1 = ReportFromDate
        cddt2 = EndDate

        sqlStr = ""
        rptname = "|SL|SALE, TRANSFEROUT"
        Dim df As String
        Dim Flg As Integer
        df = "Select type"
        Call Sk_LoadCusparty(rptname, 1, df, "2000", "1", 1, myadodb, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Invoice Type Report", "", "", False)

        ' Rejecting the type selection closes the connection and returns Nothing without running
        ' the report.
        If SK_FrmCusparty.cbCheckReject.Checked Then
            myadodb.Close()
        Else
            ' And binds tighter than Or here. Ticking both types or neither gives 3, only the
            ' first row gives 1, and only the second row gives 2.
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0 Then
                Flg = 3
            Else
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                    Flg = 1
                Else
                    If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                        Flg = 2
                    End If
                End If
            End If
            SK_FrmCusparty.Close()
            ' DispStack is passed ByVal, so the new depth reaches the caller only through
            ' retval11. Writes to DispRecord's elements land in the caller's array.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Daily Sale/Transferout Report|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = d1
            DispRecord(DispStack, 4) = d2
            DispRecord(DispStack, 5) = CStr(ReportFromDate)
            DispRecord(DispStack, 6) = CStr(EndDate)
            DispRecord(DispStack, 7) = CStr(Flg)

            SK_DailySaleTransferReport(myform, constring, d1, d2, ReportFromDate, EndDate, Flg, LoginOperator, RptMenuPath, RptLegend, LetterFormat, pmsUseFastMode)
            ' retval11 is cleared and refilled on each run, with key 1 holding the stack depth and
            ' key 2 the record array.
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            myadodb.Close()
            Return retval11
        End If

    End Function

End Class
