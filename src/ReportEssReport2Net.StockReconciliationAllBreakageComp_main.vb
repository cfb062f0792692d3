' Builds the company-wise stock breakage reconciliation report. It settles the report date range,
' lets the user pick supplier companies, records the request on a display stack, then runs the
' report for the chosen companies. The range is held in the class fields ReportFromDate and
' EndDate, which the date dialog and the report call both use. The chosen companies travel as one
' comma-separated string of party codes. The fast entry point runs the same path with fast mode
' switched on.
Imports System.Data.OleDb
Imports ADODB
Partial Public Class ReportEssReport2Net
    Public Function StockReconciliationAllBreakageComp_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0, Optional ByVal pmsUseFastMode As Boolean = False)
        ' Any failing statement, such as a bad connection string or a missing grid column, is
        ' skipped silently and the method carries on, so later steps may run with partial state.
        On Error Resume Next
        Dim loopno As Object
        Dim objerr As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        ' Clears the caller's grid and captions before the report refills them.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.Text = ""
        ReportFromDate = cddt1
        EndDate = cddt2
        Dim d1 As Date
        ' When the universal report date is off, the company's year bounds replace a date that is
        ' missing or shows as 12:00:00 AM.
        If UseReportDateUniv = False Then
            Dim Razor As New ADODB.Recordset
            Dim sqlyear As String
            sqlyear = "SELECT yearfrom, yearto,prefix From company"
            Razor.Open(sqlyear, cn, ADODB.CursorTypeEnum.adOpenStatic)
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or Not IsDate(EndDate) Or EndDate = "12:00:00 AM" Then
                ReportFromDate = Razor.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = Razor.Fields("yearto").Value
                ReportFromDate.AddDays(1)
                d1 = Razor.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            Razor.Close()
            ' A return of 5 from the date dialog cancels the report, and the connection is closed
            ' before leaving.
            If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
        Else
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or Not IsDate(EndDate) Or EndDate = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
            End If
        End If
        Dim cdt11 As String
        Dim cdt12 As String
        ' The escaped slash is literal, so the separator stays a slash whatever the culture's date
        ' separator is.
        cdt11 = Format(ReportFromDate, "MM\/dd\/yyyy")
        cdt12 = Format(EndDate, "MM\/dd\/yyyy")
        cddt1 = ReportFromDate
        cddt2 = EndDate
        Dim BatchYn As Boolean
        BatchYn = False
        Dim sql1 As String
        Dim cols As String
        Dim colw As String
        Dim coln As String
        Dim role As String
        Dim dtp3 As String
        Dim dts4 As String
        Dim vtp3 As String
        Dim reporttitle As String

        ' Offers only parties of account type 2 that own at least one product, and DISTINCT lists
        ' such a party once even when it has many products.
        sql1 = "SELECT DISTINCT party.pname, party.pcode FROM party INNER JOIN product ON product.company=party.pcode WHERE party.accounttype=2 ORDER BY party.pname"
        cols = "SELECT SUPPLIER, PCODE"
        colw = "3500,1500"
        coln = "1,1"
        reporttitle = "Select Company Wise Report"
        Sk_LoadCusparty(sql1, 0, cols, colw, coln, 1, cn, 0, "", "", role, 1, dtp3, dts4, vtp3, 0, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, reporttitle, "", "", False)


        Dim counter As Integer
        Dim totalrows As Integer
        Dim dfnocompany As String
        counter = 0
        ' A row count of 1 means only the header row is present, so there is nothing to pick.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then 'nothing is checked so exit
            SK_FrmCusparty.Close()
            cn.Close()
            Exit Function
        End If
        ' Column 1 holds the check mark (1 when ticked) and column 3 the party code, and ticked
        ' codes are joined with commas: ticked rows with codes A and C give A,C.
        For loopno = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(loopno, 1) = 1 Then 'check-mark is true then
                If dfnocompany = "" Then
                    dfnocompany = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(loopno, 3)
                Else
                    dfnocompany = dfnocompany & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(loopno, 3)
                End If
                totalrows = totalrows + 1
                counter = counter + 1
            End If
        Next
        ' With nothing ticked, every listed party is included.
        If counter = 0 Then
            For loopno = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If dfnocompany = "" Then
                    dfnocompany = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(loopno, 3)
                Else
                    dfnocompany = dfnocompany & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(loopno, 3)
                End If
                totalrows = totalrows + 1
            Next
        End If
        SK_FrmCusparty.Close()

        ' Pushes a [BATCH] entry onto the display stack. Columns 0 to 7 of each entry hold the
        ' title with its |PMS|5 tag, the form, the connection string, both date formats and the
        ' company list. DispRecord is an array, so these writes reach the caller's array.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Stock Breakage Reconcilation Company[BATCH]" & "|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = cdt11
        DispRecord(DispStack, 4) = cdt12
        DispRecord(DispStack, 5) = CStr(ReportFromDate)
        DispRecord(DispStack, 6) = CStr(EndDate)
        DispRecord(DispStack, 7) = dfnocompany
        ' BatchYn is set False above, so this pushes a second entry and runs the per-company
        ' report.
        If BatchYn = True Then
            StockReconciliationAllBreakageComp_Batch(myform, constring, cdt11, cdt12, ReportFromDate, EndDate, dfnocompany, BatchYn, LoginOperator, RptMenuPath, RptLegend, letterformat, pmsUseFastMode)
        Else
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Stock Breakage Reconcilation Company" & "|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = cdt11
            DispRecord(DispStack, 4) = cdt12
            DispRecord(DispStack, 5) = CStr(ReportFromDate)
            DispRecord(DispStack, 6) = CStr(EndDate)
            DispRecord(DispStack, 7) = dfnocompany
            StockReconciliationAllBreakageComp(myform, constring, cdt11, cdt12, ReportFromDate, EndDate, dfnocompany, LoginOperator, RptMenuPath, RptLegend, letterformat, pmsUseFastMode)
        End If

        ' DispStack was raised only locally, so the new stack height goes back to the caller
        ' through retval11 under key 1, with the records under key 2.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        cn.Close()
        Return retval11
    End Function
    Public Function StockReconciliationAllBreakageComp_Fast_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Forwards every argument unchanged and switches fast mode on.
        Return StockReconciliationAllBreakageComp_main(myform, constring, UseReportDateUniv, cddt1, cddt2, DispStack, DispRecord, LoginOperator, RptMenuPath, RptLegend, letterformat, True)
    End Function
End Class
