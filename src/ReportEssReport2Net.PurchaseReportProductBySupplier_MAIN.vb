' Builds the product-wise purchase report filtered by supplier. It settles the report date range
' from the caller's dates, the company year bounds or a date dialog, then shows a picker for
' invoice type and suppliers. Each chosen supplier is written into the temp table before
' PurchaseReportProductBySupplier runs. The call is then pushed onto the caller's display stack,
' and retval11 returns that stack. The connection opened here is closed on every exit that follows
' a dialog or picker step.
Imports ADODB
Imports System.Collections.Specialized
Imports System.Drawing.Printing
Imports System.Math
Imports System.Windows.Forms

Partial Public Class ReportEssReport2Net

    Public Function PurchaseReportProductBySupplier_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any runtime error moves on to the next statement, so a failed query or missing control
        ' does not stop the function.
        On Error Resume Next
        Dim o As New clsPmsErrorLog
        Dim CN As New ADODB.Connection
        CN.Open(constring)
        With myform
            .mshflexgrid1.rows = 0
            .mshflexgrid1.cols = 0
            .Label3.Text = ""
            .text = ""
        End With
        Dim xSql, datefrom, dateto, criteria As String
        Dim nd1 As Date
        Dim rstemp, RsSupplierName As New ADODB.Recordset

        ReportFromDate = cddt1
        EndDate = cddt2

        ' When the universal report date is not in use, dates that are invalid or hold only the
        ' default time fall back to the yearfrom/yearto bounds of the company row.
        If UseReportDateUniv = False Then
            Dim RsCompany As New Recordset

            xSql = "SELECT yearfrom, yearto,prefix From company"
            RsCompany.Open(xSql, CN, 3, -1)

            If IsDate(ReportFromDate) = False Or CDate(ReportFromDate) = "12:00:00 AM" Or (IsDate(EndDate) = False Or CDate(EndDate) = "12:00:00 AM") Then
                ReportFromDate = RsCompany("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = RsCompany("yearto").Value
                ReportFromDate.AddDays(1)
                nd1 = RsCompany("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            RsCompany.Close()

            ' A dialog result of 5 closes the connection and ends the function without building
            ' the report.
            If Sk_CallDateDialog(constring, 0) = 5 Then CN.Close() : Exit Function
        Else
            If IsDate(ReportFromDate) = False Or CDate(ReportFromDate) = "12:00:00 AM" Or (IsDate(EndDate) = False Or CDate(EndDate) = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then CN.Close() : Exit Function
            End If
        End If
        ' These month/day/year strings with literal slashes are passed to the report routine and
        ' stored in the display record beside the Date values.
        datefrom = Format(ReportFromDate, "MM\/dd\/yyyy")
        dateto = Format(EndDate, "MM\/dd\/yyyy")

        ' cddt1 and cddt2 are ByVal, so these assignments change only the local copies.
        cddt1 = ReportFromDate
        cddt2 = EndDate
        If Not IsDate(ReportFromDate) Then Exit Function
        If Not IsDate(EndDate) Then Exit Function

        criteria = "|SL|Purchase,TransferIn"
        ' The picker offers the Purchase and TransferIn invoice types along with every party whose
        ' accounttype is 2. A checked reject box means the user cancelled.
        Call Sk_LoadCusparty(criteria, 1, "Select Type", "1000", 1, 1, CN, 0, "", "", "select party.pname,party.pcode from party where accounttype=2 ORDER BY pname", 0, "SUPPLIER", "2500,1000", 1, 1, CN, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Invoice Type Supplier Wise Report", "", "", False)
        If Sk_FrmCusparty.cbCheckReject.Checked = True Then CN.Close() : Exit Function

        If Sk_FrmCusparty.MSHFlexGrid1.Rows = -1 Then Exit Function

        Dim y As Integer
        Dim k As Integer

        rstemp = Nothing
        rstemp = New ADODB.Recordset
        ' The temp table is emptied so that it holds only the suppliers chosen in this run.
        rstemp.Open("delete * from temp", CN, 2, -1)

        k = 0
        y = 1
        ' Rows 1 through Rows-1 are scanned, and a row counts as chosen when column 1 holds 1.
        While y <= (Sk_FrmCusparty.MSHFlexGrid2.Rows - 1)
            If Val(Sk_FrmCusparty.MSHFlexGrid2.TextMatrix(y, 1)) = 1 Then
                RsSupplierName = Nothing
                RsSupplierName = New ADODB.Recordset
                ' Each chosen supplier adds two rows: its name from column 2, with single quotes
                ' doubled, as dstring, and the numeric value of column 3 as dinteger.
                RsSupplierName.Open("insert into temp (dstring ) values( '" & Replace(Sk_FrmCusparty.MSHFlexGrid2.TextMatrix(y, 2), "'", "''") & "' )", CN, 3, -1)

                RsSupplierName.Open("insert into temp (dinteger ) values( " & Val(Sk_FrmCusparty.MSHFlexGrid2.TextMatrix(y, 3)) & " )", CN, 3, -1)

                k += 1
            End If
            y += 1
        End While

        ' k counts the chosen suppliers. With none chosen, the report stops.
        If k = 0 Then
            MsgBox("Supplier Not Selected...!!!")
            CN.Close()
            Exit Function
        End If

        ' Rows 1 and 2 of the type grid hold the two invoice types, and at least one must be
        ' ticked.
        If Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0 Then
            MsgBox("Not Selected...!!!")
            CN.Close()
            Exit Function
        End If

        ' A new display-stack slot records the title, form, connection string and both date forms.
        DispStack = DispStack + 1

        DispRecord(DispStack, 0) = "PRODUCT WISE PURCHASE (SUPPLIER DETAIL)" & "|PMS|" & 3
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(ReportFromDate)
        DispRecord(DispStack, 4) = CStr(EndDate)
        DispRecord(DispStack, 5) = datefrom
        DispRecord(DispStack, 6) = dateto

        Call PurchaseReportProductBySupplier(myform, constring, ReportFromDate, EndDate, datefrom, dateto, LoginOperator)

        ' retval11 is rebuilt with key "1" for the stack depth and key "2" for the record array.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        CN.Close()
        Return retval11
    End Function

End Class
