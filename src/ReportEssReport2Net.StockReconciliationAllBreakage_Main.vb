' Works out two report helpers: a conversion of a product quantity into a "packs-tabs" string from
' the product's pack sizes, and the entry point for the breakage/expiry stock reconciliation
' report. The entry point settles the date range, asks the user whether the report should be
' batchwise, runs the matching report method and records the run in the caller's display stack.
' The returned collection is the only way the caller sees the updated stack, since the stack
' counter and array are passed ByVal. The fast variant only forwards to the main routine with fast
' mode switched on.
Option Strict Off
Option Explicit On

Imports NorneNor.OleDb
Imports System.Windows.Forms

Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Returns whole packs and leftover tabs joined by "-". Example: Pack1=10 and Pack2=2 give
    ''' packFact 20, so rQty 2.5 gives qty 50, strip 2, tabs 10 and the result "2-10".
    ''' </summary>
    Public Function pmsStockChangeWithStripAndTAb(ByVal rPno As Integer, ByVal rQty As Double) As String
        ' Any failure, such as the query or the connection failing, is skipped, so packFact stays
        ' 0 and the whole-packs result is returned.
        On Error Resume Next

        Dim ssql As String = String.Empty
        Dim packFact As Double, qty As Double, strip As Double, tabs As Double

        Dim dt As New DataTable
        Dim da As New OleDbDataAdapter
        Dim cn As New OleDbConnection(AdoConnectionString)
        cn.Open()

        ssql = "Select Pack1,Pack2 from Product Where Pno1=" & rPno
        da = New OleDbDataAdapter(ssql, cn)
        da.Fill(dt)

        Dim recs As Integer = dt.Rows.Count
        If recs > 0 Then
            ' Val turns a blank or non-numeric pack size into 0, which makes packFact 0.
            packFact = Val(dt.Rows(0)("pack1").ToString) * Val(dt.Rows(0)("pack2").ToString)
        End If
        cn.Close()

        'calculate the stock change - strip tab qty
        qty = rQty * packFact
        ' Without pack sizes a pack cannot be split into tabs, so the quantity is shown as whole
        ' packs.
        If packFact = 0 Then Return Int(rQty) & "-0"
        ' Because qty is rQty times packFact, this is the whole-pack part of rQty.
        strip = Int(qty / packFact)
        ' The remainder is the tabs left over after the whole packs.
        tabs = qty Mod packFact

        Return Int(strip) & "-" & Int(tabs)

    End Function
    ''' <summary>
    ''' Returns Nothing when the user cancels any step; otherwise it returns retval11 holding the
    ''' new stack count under "1" and the record array under "2".
    ''' </summary>
    Public Function StockReconciliationAllBreakage_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0, Optional pmsUseFastMode As Boolean = False) As Object
        On Error Resume Next

        Dim clsError As New clsPmsErrorLog
        Dim cn As ADODB.Connection
        cn = New ADODB.Connection
        cn.Open(constring)

        ' Clears the target grid before any report fills it.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0

        ReportFromDate = cddt1
        EndDate = cddt2
        '-------------------------------------------------
        Dim vbsdt1 As String, vbsdt2 As String, rs As ADODB.Recordset
        ' Without the universal report dates, an unset or default-valued date range is replaced by
        ' the company year range read from the company table.
        If UseReportDateUniv = False Then
            Dim ssql As String
            rs = New ADODB.Recordset
            ssql = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(ssql, cn, ADODB.CursorTypeEnum.adOpenStatic)
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                ReportFromDate = rs.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = rs.Fields("yearto").Value
                ReportFromDate.AddDays(1)
                Dim rptfromDate As Date
                rptfromDate = rs.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            rs.Close()
            ' A dialog result of 5 ends the report without output and closes the connection first.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        ElseIf IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        End If
        ' The backslash makes the slash a literal separator, so the text is month/day/year
        ' whatever the culture.
        vbsdt1 = Format(ReportFromDate, "MM\/dd\/yyyy")
        vbsdt2 = Format(EndDate, "MM\/dd\/yyyy")

        cddt1 = ReportFromDate
        cddt2 = EndDate


        Dim cuslist As String, Orderby As String
        Dim fieldwidth As String, maxrow As String


        ' These settings build a one-row selection list with a single batchwise column for the
        ' user to mark.
        cuslist = "|SL|BATCHWISE"
        Orderby = "SELECT"
        fieldwidth = "1500"
        maxrow = "1"


        Dim formCaption As String = "Select BatchWise / Without Batch Report"

        Call Sk_LoadCusparty(cuslist, 1, Orderby, fieldwidth, maxrow, 1, cn, 0, , , , 0, , , , 0,
                             Nothing, , 0, , , , 0,
                             Nothing, , 0, , , , 0,
                             Nothing, , 0, 0, 0, 0, 0, 0, 0, False, formCaption)

        ' Rejecting the selection form stops the report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_FrmCusparty.Close()
            cn.Close()
            Exit Function
        End If
        Dim reccount As Double = 0
        Dim Testbatch As Boolean = False
        ' A grid with only its header row means nothing was chosen.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            SK_FrmCusparty.Close()
            cn.Close()
            Exit Function
        Else
            ' A value of 1 in the first data cell selects the batchwise report.
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                Testbatch = True
            Else
                Testbatch = False
            End If

            If Testbatch = True Then
                'WithBatch
                DispStack = DispStack + 1
                DispRecord(DispStack, 0) = "Breakage/Expiry Reconcilation All [Batchwise]|PMS|" & PmsReportMenuItems.StockReconciliationAllBreakage
                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = vbsdt1
                DispRecord(DispStack, 4) = vbsdt2
                DispRecord(DispStack, 5) = CStr(ReportFromDate)
                DispRecord(DispStack, 6) = CStr(EndDate)
                ' Only the batchwise entry keeps the batch flag, in column 7.
                DispRecord(DispStack, 7) = CStr(Testbatch)
                Call StockReconciliationAllBreakage_batch(myform, constring, vbsdt1, vbsdt2, ReportFromDate, EndDate, Testbatch, LoginOperator, RptMenuPath, RptLegend, letterformat, pmsUseFastMode)
            Else
                'Without Batch
                DispStack = DispStack + 1
                DispRecord(DispStack, 0) = "Breakage/Expiry Reconcilation All|PMS|" & PmsReportMenuItems.StockReconciliationAllBreakage
                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = vbsdt1
                DispRecord(DispStack, 4) = vbsdt2
                DispRecord(DispStack, 5) = CStr(ReportFromDate)
                DispRecord(DispStack, 6) = CStr(EndDate)
                Call StockReconciliationAllBreakage(myform, constring, vbsdt1, vbsdt2, ReportFromDate, EndDate, LoginOperator, RptMenuPath, RptLegend, letterformat, pmsUseFastMode)

            End If
            ' retval11 is cleared first so that no keys from an earlier call are carried over.
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            cn.Close()
            Return retval11
        End If
    End Function

    ''' <summary>
    ''' Takes the same arguments as the main routine and always runs it in fast mode.
    ''' </summary>
    Public Function StockReconciliationAllBreakage_Fast_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        Return StockReconciliationAllBreakage_Main(myform, constring, UseReportDateUniv, cddt1, cddt2, DispStack, DispRecord, LoginOperator, RptMenuPath, RptLegend, letterformat, True)
    End Function

End Class
