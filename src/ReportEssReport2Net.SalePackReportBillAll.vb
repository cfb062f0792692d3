Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Sale Pack Report, Bill Wise All: the sale side of PurchaseReportAll_Main. Asks for the
    ''' period and the invoice type (SALE, PACKING), pushes the request onto the display stack,
    ''' lists the bills and returns the stack depth and records in retval11. pmsUseFastMode turns
    ''' off grid redraw while filling and checks the progress display every 25 bills.
    ''' </summary>
    Public Function SalePackReportBillAll(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0, Optional ByVal pmsUseFastMode As Boolean = False) As Object
        ' Any runtime error from here on is skipped and execution resumes at the next statement,
        ' so a failed step leaves its variables at their defaults instead of stopping the report.
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim sSql, sdate, edate As String
        Dim LPack, i, nr, xitemno, nbill As Integer
        Dim qty, free, gross, tqty, tfree, tgross As Double
        ' The grid is emptied before any dialog appears, so a report cancelled at the date or type
        ' prompt leaves a blank grid rather than the previous report.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        ' ReportFromDate and EndDate are shared fields, not locals; from here on the period is
        ' read from them, not from cddt1 and cddt2.
        ReportFromDate = cddt1
        EndDate = cddt2

        If UseReportDateUniv = False Then
            Dim rsc As New ADODB.Recordset
            sSql = "SELECT yearfrom, yearto,prefix From company"
            rsc.Open(sSql, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' An unset Date shows as "12:00:00 AM", so a missing date falls back to the company's year.
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or (Not IsDate(EndDate) Or EndDate = "12:00:00 AM") Then
                ReportFromDate = CDate(rsc.Fields("yearfrom").Value)
                EndDate = CDate(rsc.Fields("yearto").Value)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            rsc.Close()
            ' The date dialog runs even after the company year has filled in the dates; an Ignore
            ' result closes the connection and returns Nothing, so nothing is pushed onto the
            ' display stack.
            If Sk_CallDateDialog(constring, 0) = DialogResult.Ignore Then cn.Close() : Exit Function
        Else
            ' With UseReportDateUniv set, the dialog is shown only when a date is missing;
            ' otherwise the shared dates are used as they stand.
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or (Not IsDate(EndDate) Or EndDate = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = DialogResult.Ignore Then cn.Close() : Exit Function
            End If
        End If
        ' The backslashes keep the slashes literal whatever the system's date separator, giving
        ' month-first text; these strings only go into the display record, while the queries get
        ' the Date values as parameters.
        sdate = Format(ReportFromDate, "MM\/dd\/yyyy")
        edate = Format(EndDate, "MM\/dd\/yyyy")

        ' Row 1 of the type grid is SALE, row 2 PACKING.
        Sk_LoadCusparty("|SL|SALE,PACKING", 1, "", "3000", "1", 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Invoice Type Report", "", "", False)
        ' The reject box and the grid ticks are both read from the type form, so they must be read
        ' before the form is closed below.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then cn.Close() : Exit Function
        ' Both or neither ticked gives 3 (all); only SALE gives 1; only PACKING gives 2.
        If (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0) Then
            LPack = 3
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            LPack = 1
        Else
            LPack = 2
        End If
        SK_FrmCusparty.Close()

        ' DispStack is passed by value, so the new depth reaches the caller only through retval11;
        ' DispRecord is filled in place at that depth, with slot 0 holding the title and 5, and
        ' slots 1 to 7 holding the form, the connection string, the period and the type choice.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Sale Pack Report, Bill Wise All|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = sdate
        DispRecord(DispStack, 4) = edate
        DispRecord(DispStack, 5) = CStr(ReportFromDate)
        DispRecord(DispStack, 6) = CStr(EndDate)
        DispRecord(DispStack, 7) = CStr(LPack)

        With myform
            If letterformat = 0 Then
                .Show()
            Else
                .Hide()
            End If
            .Label3.Font = New Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)
            .Text = "|| Sale Pack Report Bill Wise All ||"
            .Label3.Text = "Sale Pack Report, Bill Wise All From : " & Format(ReportFromDate, "dd/MM/yy") & " To " & Format(EndDate, "dd/MM/yy")
        End With

        ' Each bill's quantities are summed from its own detail lines.
        Dim ssale As String = "Select Sale.Type As Type,Sale.Invno As Invno,Sale.Invdate As Invdate,Party.Pname As Party,Party.City As City," &
            "(Select Sum(Saledetail.Quantity) From Saledetail Where Saledetail.Invno = Sale.Invno) As Qty," &
            "(Select Sum(Saledetail.Freequantity) From Saledetail Where Saledetail.Invno = Sale.Invno) As Free,Sale.Gross As Gross" &
            " From Sale LEFT JOIN Party On Sale.Pcode = Party.Pcode Where Sale.Invdate Between ? And ?"
        ' Packing bills carry the fixed type PACK, while sale bills take Type from the Sale row;
        ' the type becomes the prefix of the invoice column.
        Dim spack As String = "Select 'PACK' As Type,Pack.Invno As Invno,Pack.Invdate As Invdate,Party.Pname As Party,Party.City As City," &
            "(Select Sum(Packdetail.Quantity) From Packdetail Where Packdetail.Invno = Pack.Invno) As Qty," &
            "(Select Sum(Packdetail.Freequantity) From Packdetail Where Packdetail.Invno = Pack.Invno) As Free,Pack.Gross As Gross" &
            " From Pack LEFT JOIN Party On Pack.Pcode = Party.Pcode Where Pack.Invdate Between ? And ?"
        If LPack = 1 Then
            sSql = ssale
        ElseIf LPack = 2 Then
            sSql = spack
        Else
            sSql = ssale & " Union All " & spack
        End If
        Dim rs As ADODB.Recordset
        ' The union has four ? marks, two per SELECT, so the dates are passed twice in placeholder
        ' order; Order By sorts the combined rows by the aliased columns.
        If LPack = 3 Then
            rs = OpenWithParameters(cn, sSql & " Order By Invdate,Invno", ReportFromDate, EndDate, ReportFromDate, EndDate)
        Else
            rs = OpenWithParameters(cn, sSql & " Order By Invdate,Invno", ReportFromDate, EndDate)
        End If

        With myform.MSHFlexGrid1
            ' With redraw off, the grid does not repaint for each added row; both exits below turn
            ' it back on.
            If pmsUseFastMode = True Then .Redraw = False
            .Clear()
            .Rows = 1
            .set_Cols(7)
            Dim heads() As String = {"INV NO", "DATE", "PARTY NAME", "CITY", "QTY", "FREE", "GROSS"}
            Dim widths() As Integer = {1500, 1100, 3500, 1800, 1200, 1200, 1500}
            For i = 0 To 6
                .set_TextMatrix(0, i, heads(i))
                .set_ColWidth(i, widths(i))
                ' Columns 4 to 6 hold numbers and are right-aligned (7); the text columns use 1.
                .set_ColAlignment(i, IIf(i >= 4, 7, 1))
                .set_ColAlignmentFixed(i, IIf(i >= 4, 7, 1))
            Next
            While Not rs.EOF
                nbill = nbill + 1
                ' The first bill opens the progress display and keeps its handle in xitemno, and
                ' later bills poll it. In normal mode every later bill polls; in fast mode only
                ' every 25th bill and the bill whose number equals rs.RecordCount poll, so with 60
                ' records counted the polls fall at 25, 50 and 60. A True status returns Nothing
                ' with the rows filled so far, and the DispRecord slots written above stay filled.
                If nbill = 1 Then
                    xitemno = pmsSetProcess("Please Wait !!! Preparing Report.....", "Sale Pack Report, Bill Wise All")
                ElseIf pmsUseFastMode = False OrElse nbill Mod 25 = 0 OrElse nbill = rs.RecordCount Then
                    If pmsProcessStatus(xitemno, "") = True Then
                        If pmsUseFastMode = True Then .Redraw = True
                        pmsCloseProcess(xitemno)
                        cn.Close()
                        Exit Function
                    End If
                End If
                ' These are reset for each bill, so a NULL sum, such as one from a bill with no
                ' detail lines, counts as zero instead of carrying over the previous bill's value.
                qty = 0 : free = 0 : gross = 0
                If Not IsDBNull(rs.Fields("Qty").Value) Then qty = rs.Fields("Qty").Value
                If Not IsDBNull(rs.Fields("Free").Value) Then free = rs.Fields("Free").Value
                If Not IsDBNull(rs.Fields("Gross").Value) Then gross = rs.Fields("Gross").Value
                nr = .Rows
                .Rows = nr + 1
                .set_TextMatrix(nr, 0, rs.Fields("Type").Value & "-" & rs.Fields("Invno").Value)
                .set_TextMatrix(nr, 1, Format(rs.Fields("Invdate").Value, "dd/MM/yy"))
                ' Appending an empty string turns a NULL party name or city, from a bill whose
                ' Pcode has no Party match, into blank text.
                .set_TextMatrix(nr, 2, rs.Fields("Party").Value & "")
                .set_TextMatrix(nr, 3, rs.Fields("City").Value & "")
                .set_TextMatrix(nr, 4, Format(qty, "########0.##"))
                .set_TextMatrix(nr, 5, Format(free, "########0.##"))
                .set_TextMatrix(nr, 6, Format(gross, "########0.00"))
                tqty = tqty + qty
                tfree = tfree + free
                tgross = tgross + gross
                rs.MoveNext()
            End While
            ' As in PurchaseReportAll: a blank row, the yellow grand total (bill count in column 2),
            ' then one more blank row.
            nr = .Rows + 1
            .Rows = nr + 2
            .set_TextMatrix(nr, 1, "G Total : ")
            .set_TextMatrix(nr, 2, nbill)
            .set_TextMatrix(nr, 4, Format(tqty, "########0.##"))
            .set_TextMatrix(nr, 5, Format(tfree, "########0.##"))
            .set_TextMatrix(nr, 6, Format(tgross, "########0.00"))
            For Each i In New Integer() {1, 2, 4, 5, 6}
                .Row = nr
                .Col = i
                .CellBackColor = Color.Yellow
            Next
            .FixedRows = 1
            If pmsUseFastMode = True Then .Redraw = True
        End With
        rs.Close()
        pmsCloseProcess(xitemno)
        ' The log gets the form title and at most the first 200 characters of the period caption.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        cn.Close()

        ' retval11 is a shared collection, cleared and refilled on each completed call; the caller
        ' reads the new depth under key 1 and the display record under key 2.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
    End Function

End Class
