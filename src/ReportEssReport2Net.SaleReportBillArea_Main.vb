' Runs the area-wise, bill-wise sale report after gathering its date range, invoice type and area
' selection. The date range comes from the caller, from the company year, or from a date dialog. A
' selection form then lists the areas, and the ticked invoice types and areas are turned into a
' type code and a comma-joined area list. These values are pushed as a new entry on the caller's
' display stack so the report can be reproduced, and then passed to SaleReportBillArea. The shared
' retval11 collection returns the new stack depth and record array, and every early exit closes
' the connection first.
Imports ADODB
Imports System.Data.SqlClient

Partial Public Class ReportEssReport2Net
    '#########Sale Report Area Bill Wise Main with Argument

    ''' <summary>
    ''' Report Type : ArrayList
    ''' Comments : retval.add("1" , DispStack)
    '               retval.add("2" , DispRecord)
    ''' </summary>
    ''' <param name="myform"></param>
    ''' <param name="constring"></param>
    ''' <param name="UseReportDateUniv"></param>
    ''' <param name="cddt1"></param>
    ''' <param name="cddt2"></param>
    ''' <param name="DispStack"></param>
    ''' <param name="DispRecord"></param>
    ''' <param name="LoginOperator"></param>
    ''' <param name="RptMenuPath"></param>
    ''' <param name="RptLegend"></param>
    ''' <param name="letterformat"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SaleReportBillArea_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' Any failing call is skipped and execution continues with the next line, so a failure
        ' never stops the function with an error.
        On Error Resume Next
        Dim retval As Array, DispStackCtl As Integer, err As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        ' The caller's grid is emptied before the report fills it again.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        Dim fromdate, todate, mfromdate, mtodate, tempfromdate, temptodate, HeaderDescription As String
        Dim cusparty, pvalue As String
        Dim rs As ADODB.Recordset, mcusparty As String, sql As String
        Dim yearfrom As Date, RtypeFv As Integer, RRowFv As Integer, TmpMshFlexGrid As Integer
        Dim RRowCount
        cusparty = ""
        ReportFromDate = cddt1
        EndDate = cddt2
        If UseReportDateUniv = False Then
            rs = New ADODB.Recordset
            sql = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(sql, cn, 3, -1)
            ' A date that is not valid, or is exactly midnight with no date part, counts as unset,
            ' and the company's financial year is used instead.
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                ReportFromDate = rs("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = rs("yearto").Value
                ReportFromDate.AddDays(1)
                yearfrom = rs("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            rs.Close()
            ' A dialog result of 5 abandons the report.
            If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
        Else
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
            End If
        End If

        ' The escaped slashes keep a literal "/" whatever the regional date separator is.
        fromdate = Format(ReportFromDate, "MM\/dd\/yyyy")
        todate = Format(EndDate, "MM\/dd\/yyyy")
        cddt1 = ReportFromDate
        cddt2 = EndDate

        sql = "select distinct(area.areaname) as areaname ,area.areano from (area left join district on district.areano=area.areano) order by area.areaname"
        Sk_LoadCusparty("|SL|Sale, Transferout", 1, "Select type", "2000", "1", 1, cn, 0, "", "", sql, 0, "Area Name, Area No", "6000,2000", "1,1", 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Invoice Type / Area Wise", "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_FrmCusparty.Close()
            cn.Close()
            Exit Function
        Else
            ' Ticking both invoice-type rows, or neither, gives type 1. For example, row 1 ticked
            ' and row 2 unticked gives 2, and only row 2 ticked gives 3.
            If (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0) Then
                RtypeFv = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                RtypeFv = 2
            ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                RtypeFv = 3
            End If

            ' A grid with one row holds only its header, so there are no areas to report on.
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                SK_FrmCusparty.Close()
                cn.Close()
                Exit Function
            Else
                ' Column 3 of each ticked row is appended with commas. For example, ticked rows
                ' holding 4 and 7 give "4,7".
                For RRowCount = 1 To (SK_FrmCusparty.MSHFlexGrid2.Rows - 1)
                    If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(RRowCount, 1) = 1 Then
                        If cusparty = "" Then
                            cusparty = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(RRowCount, 3)
                        Else
                            cusparty = cusparty & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(RRowCount, 3)
                        End If
                        TmpMshFlexGrid = TmpMshFlexGrid + 1
                        RRowFv = RRowFv + 1
                    End If
                Next RRowCount
            End If

            ' When no area is ticked, every listed area is included.
            If RRowFv = 0 Then
                For RRowCount = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If cusparty = "" Then
                        cusparty = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(RRowCount, 3)
                    Else
                        cusparty = cusparty & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(RRowCount, 3)
                    End If
                    TmpMshFlexGrid = TmpMshFlexGrid + 1
                Next RRowCount
            End If

            ' If the list is still empty, nothing is reported and the form and connection are
            ' closed.
            If cusparty = "" Then
                SK_FrmCusparty.Close()
                cn.Close()
                Exit Function
            End If
            ' DispRecord columns 0 to 9 keep the title and every argument needed to run this
            ' report again from the stack entry.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Sale Report, Area Bill Wise |PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = fromdate
            DispRecord(DispStack, 4) = todate
            DispRecord(DispStack, 5) = CStr(ReportFromDate)
            DispRecord(DispStack, 6) = CStr(EndDate)
            DispRecord(DispStack, 7) = CStr(RtypeFv)
            DispRecord(DispStack, 8) = cusparty
            DispRecord(DispStack, 9) = CStr(yearfrom)
            SaleReportBillArea(myform, constring, fromdate, todate, ReportFromDate, EndDate, RtypeFv, cusparty, yearfrom, LoginOperator, RptMenuPath, RptLegend, letterformat)
            ' retval11 is shared, so each call clears it before adding the new stack depth under
            ' "1" and the record array under "2".
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            cn.Close()
            Return retval11
        End If
    End Function

End Class
