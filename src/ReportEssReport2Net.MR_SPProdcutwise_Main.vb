' Collects report options for a product-wise register over salesperson parties, and for a cheque
' issue/received report, through the shared SK_FrmCusparty dialog. It then records the choices on
' a display stack and runs the matching report routine. Both entry functions first settle the date
' range from the caller's dates or the company year row, pass through Sk_CallDateDialog, and
' format the range month-first for Jet-style #date# literals. They read the dialog's checkbox
' grids into flags and comma lists, close the dialog, push rows onto DispRecord and hand the same
' values to MR_SPGroupProdcutwise, MR_SPProdcutwise or SK_VoucherReportCheque, returning retval11
' keyed "1" for the new stack depth and "2" for the array. The two private helpers accumulate and
' look up per-product quantity and amount totals in dictionaries keyed by product number.
Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Adds per-product totals from pQuery into the two caller-owned dictionaries, so calling it
    ''' again with another query sums onto the existing totals instead of replacing them. Each row
    ''' must expose pno1, ss and sss; ss feeds the quantity dictionary and sss the amount
    ''' dictionary. Example: rows (7, 2, 50) and (7, 3, 40) leave product 7 at quantity 5 and amount
    ''' 90.
    ''' </summary>
    Private Sub PmsLoadSalesmanProductReturnTotals(ByVal Con As ADODB.Connection, ByVal pQuery As String, ByVal pmsQtyByProduct As Dictionary(Of Long, Double), ByVal pmsAmtByProduct As Dictionary(Of Long, Double))
        ' Errors never reach the caller; a failing statement is skipped and execution resumes at
        ' the one after it.
        On Error Resume Next

        Dim Records As New ADODB.Recordset
        Dim pno As Long
        Dim ss As Double
        Dim sss As Double

        ' Cursor type 3 is a static cursor, which reports a real RecordCount for the check below;
        ' a forward-only cursor can report -1.
        Records.Open(pQuery, Con, 3)
        If Records.RecordCount > 0 Then
            Do While Records.EOF = False
                ' Val turns a missing or non-numeric key into 0, so such rows pool under product
                ' 0.
                pno = Val(Records.Fields("pno1").Value)
                ss = 0
                sss = 0
                ' Null sums count as 0, so the product still gets an entry in both dictionaries.
                If Not IsDBNull(Records.Fields("ss").Value) Then ss = Records.Fields("ss").Value
                If Not IsDBNull(Records.Fields("sss").Value) Then sss = Records.Fields("sss").Value

                ' Add throws on an existing key, hence the ContainsKey branch; a product repeated
                ' across rows or calls is summed.
                If pmsQtyByProduct.ContainsKey(pno) Then
                    pmsQtyByProduct(pno) = pmsQtyByProduct(pno) + ss
                Else
                    pmsQtyByProduct.Add(pno, ss)
                End If
                If pmsAmtByProduct.ContainsKey(pno) Then
                    pmsAmtByProduct(pno) = pmsAmtByProduct(pno) + sss
                Else
                    pmsAmtByProduct.Add(pno, sss)
                End If
                Records.MoveNext()
            Loop
        End If
        ' State 1 is the open state; the guard avoids closing a recordset that never opened.
        If Records.State = 1 Then Records.Close()

    End Sub

    ''' <summary>
    ''' Reads one product's totals from dictionaries shaped as PmsLoadSalesmanProductReturnTotals
    ''' builds them. Both outputs are reset to 0 first, so an absent product or a Nothing dictionary
    ''' yields zero rather than a stale caller value.
    ''' </summary>
    Private Sub PmsGetSalesmanProductReturnTotal(ByVal pPno1 As Long, ByVal pQtyByProduct As Dictionary(Of Long, Double), ByVal pAmtByProduct As Dictionary(Of Long, Double), ByRef pQty As Double, ByRef pAmt As Double)
        On Error Resume Next

        pQty = 0
        pAmt = 0
        If Not pQtyByProduct Is Nothing Then
            If pQtyByProduct.ContainsKey(pPno1) Then pQty = pQtyByProduct(pPno1)
        End If
        If Not pAmtByProduct Is Nothing Then
            If pAmtByProduct.ContainsKey(pPno1) Then pAmt = pAmtByProduct(pPno1)
        End If
    End Sub

    ''' <summary>
    ''' Passes every argument straight through to MR_SPProdcutwise_Main with pmsUseFastMode given as
    ''' True explicitly, and returns its result unchanged.
    ''' </summary>
    Function MR_SPProdcutwise_Fast_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        Return MR_SPProdcutwise_Main(myform, constring, UseReportDateUniv, cddt1, cddt2, DispStack, DispRecord, LoginOperator, RptMenuPath, RptLegend, letterformat, True)
    End Function

    ''' <summary>
    ''' Gathers the date range and dialog choices, closes the dialog and connection, then runs
    ''' either the group report or the plain product report. It exits early on a cancelled date
    ''' dialog, a rejected dialog, an empty first grid or an empty group list; those exits assign no
    ''' result, so the caller gets Nothing.
    ''' </summary>
    Function MR_SPProdcutwise_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0, Optional ByVal pmsUseFastMode As Boolean = True)
        ' A failing statement is skipped rather than ending the function, so later code may see
        ' values left unset.
        On Error Resume Next
        Dim CONSET As New clsPmsErrorLog
        Dim concheck As New ADODB.Connection
        ' This connection serves the company lookup and the dialog's list queries, and is closed
        ' before the report itself runs.
        concheck.Open(constring)
        myform.mshflexgrid1.rows = 0

        myform.mshflexgrid1.cols = 0
        ReportFromDate = cddt1
        EndDate = cddt2
        Dim DOC As String
        Dim DQ As String
        Dim DQ2 As String
        Dim CITY As String
        Dim cnt As Integer
        Dim tcnt As Integer
        Dim SS, SSS, W As Double
        Dim TT3 As Integer
        Dim temp1 As Integer
        Dim zz As Integer
        Dim retrec2 As ADODB.Recordset
        Dim retrec3 As ADODB.Recordset
        Dim origDate As Date
        Dim FromServerDate As String
        Dim ToServerDate As String
        Dim sstring As String
        Dim PnameList As String
        Dim GroupPnoList As String
        Dim PCodeList As String
        Dim i As Object
        Dim txtPCodeList As String
        Dim allreturnedqty As Double
        Dim allreturnedwt As Double
        Dim allreturnedvalue As Double
        Dim ReadyOnly As String
        Dim CplInsigns As String
        Dim ParamName As String
        Dim cnt1 As String
        Dim AllowExtraPNoCount As Integer
        ' When the range is not universal, the company year row can supply missing dates and the
        ' date dialog is always shown; otherwise the dialog appears only when a date is unset.
        If UseReportDateUniv = False Then
            Dim retrec As ADODB.Recordset
            retrec = New ADODB.Recordset
            DOC = "SELECT yearfrom, yearto,prefix From company"
            retrec.Open(DOC, concheck, 3)
            ' Comparing a Date with "12:00:00 AM" matches only the default Date value, so this
            ' detects a date the caller left unset.
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                ReportFromDate = retrec.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1.0#)
                EndDate = retrec.Fields("yearto").Value
                ReportFromDate.AddDays(1.0#)
                ' origDate is set only on this path; on any other path it keeps its default value
                ' when passed to the report.
                origDate = retrec.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1.0#)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            retrec.Close()
            ' A dialog result of 5 abandons the report, closing the connection before leaving.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                concheck.Close()
                Exit Function
            End If
        Else
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    concheck.Close()
                    Exit Function
                End If
            End If

        End If
        ' The escaped slashes are literal, so the output is MM/dd/yyyy whatever the system date
        ' separator is; month-first matches the #...# literals in the queries below. Example: the
        ' fifth of March formats as 03/05 followed by the year.
        FromServerDate = Format(ReportFromDate, "MM\/dd\/yyyy")
        ToServerDate = Format(EndDate, "MM\/dd\/yyyy")
        cddt1 = ReportFromDate
        cddt2 = EndDate
        '************************************************************************
        Dim noselect As Integer
        ParamName = "|SL|Sale, TransferOut"
        ReadyOnly = "3000"
        CplInsigns = "1"
        DOC = "Select Type"

        ' Lists parties with accounttype 30 named as salesperson on transfer-outs in the range; a
        ' detail row's salespersonno wins unless it is Null or 0, when the header's value is used.
        DQ2 = " SELECT DISTINCT party.pname AS pname , party.pcode as pcode From (transferoutdetail left join transferout on transferoutdetail.invno=transferout.invno), party WHERE party.accounttype=30 and transferout.invdate between #" & FromServerDate & "# and #" & ToServerDate & "# and party.pcode=IIf(IsNull(transferoutdetail.salespersonno) Or transferoutdetail.salespersonno=0,transferout.salespersonno,transferoutdetail.salespersonno)"
        ' Same selection as the transfer-out query, applied to sale and saledetail.
        DQ = "SELECT DISTINCT party.pname AS pname , party.pcode as pcode FROM (saledetail left join sale on saledetail.invno=sale.invno), party WHERE party.accounttype=30 and sale.invdate between #" & FromServerDate & "# and #" & ToServerDate & "# and party.pcode=IIf(IsNull(saledetail.salespersonno) Or saledetail.salespersonno=0,sale.salespersonno,saledetail.salespersonno) "

        '************************************************************************

        CITY = "Party Name , pcode"
        PnameList = "3500,1000"
        Dim pnolist As String
        pnolist = "1,1"

        ' UNION ALL keeps duplicates, and the outer DISTINCT then collapses a party found in both
        ' sales and transfer-outs into one row, sorted by name.
        DQ = "select distinct mr.pname,mr.pcode from ( " & DQ & " union all " & DQ2 & ") as mr order by mr.pname"

        Dim ParamName2 As String
        Dim DOC2 As String
        Dim ReadyOnly2 As String
        Dim CplInsigns2 As String
        ' This second option list has four entries, the same count as the MSHFlexGrid3 rows read
        ' back after the dialog closes.
        ParamName2 = "|SL|Incl. Free In Net Wt. , Inc. Sales Return(F5), Inc. Tout Return(F5),Group Wise"
        DOC2 = "Select type"
        ReadyOnly2 = "3000"
        CplInsigns2 = "1"

        Dim param2 As String

        'CALL LIST ON FORM 3
        param2 = "Select The Range"
        DQ2 = "Select groupname,gno from [group] order by groupname"

        ' Sk_LoadCusparty fills SK_FrmCusparty; the code below treats a grid row as chosen when
        ' its column 1 holds 1.
        Call Sk_LoadCusparty(ParamName, 1, DOC, ReadyOnly, CplInsigns, 1, concheck, 0, "", "SHOW CASES", DQ, 0, CITY, PnameList, pnolist, 1, concheck, ParamName2, 1, DOC2, ReadyOnly2, CplInsigns2, 1, concheck, DQ2, 0, "Group,Code", "1200,800", "1,1", 1, concheck, "", 0, 0, 0, 0, 0, 0, 0, False, param2, "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_FrmCusparty.Close()
            concheck.Close()
            Exit Function
        End If
        ' A first grid holding only row 0 offers nothing to read, so the function stops here.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            Exit Function
        End If


        '**********************code***************************19-02-03***********'

        SK_FrmCusparty.MSHFlexGrid4.Visible = False
        'GroupPnoList 
        If SK_FrmCusparty.MSHFlexGrid2.Rows <> 1 Then
            ' Builds a comma list from column 3 of each ticked group row; ticked rows holding 4
            ' and 9 give "4,9", and cnt counts the ticks.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
                    If GroupPnoList = "" Then
                        GroupPnoList = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    Else
                        GroupPnoList = GroupPnoList & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    End If
                    tcnt = tcnt + 1
                    cnt = cnt + 1
                End If
            Next
        End If
        ' With no group ticked, every group row is taken, so no ticks means all groups.
        If cnt = 0 Then
            If SK_FrmCusparty.MSHFlexGrid2.Rows <> 1 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1

                    If GroupPnoList = "" Then
                        GroupPnoList = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    Else
                        GroupPnoList = GroupPnoList & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    End If
                    tcnt = tcnt + 1


                Next
            End If
        End If
        ' An empty group list means the grid had no rows, leaving nothing to report on.
        If GroupPnoList = "" Then
            SK_FrmCusparty.Close()
            concheck.Close()
            Exit Function
        End If



        cnt = 0
        PCodeList = ""
        If SK_FrmCusparty.MSHFlexGrid4.Rows <> 1 Then
            ' Column 2 values are single-quoted and comma-joined, the form of a SQL IN list:
            ' ticked A and B give 'A','B'. As with groups, no ticks falls back to every row.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 1) = 1 Then
                    If txtPCodeList = "" Then
                        txtPCodeList = "'" & SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 2) & "'"
                    Else
                        txtPCodeList = txtPCodeList & ",'" & SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 2) & "'"
                    End If
                    cnt = 1
                End If
            Next
        End If
        If cnt = 0 Then
            If SK_FrmCusparty.MSHFlexGrid4.Rows <> 1 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                    If txtPCodeList = "" Then
                        txtPCodeList = "'" & SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 2) & "'"
                    Else
                        txtPCodeList = txtPCodeList & ",'" & SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 2) & "'"
                    End If
                Next
            End If
        End If

        Dim PType1, ptype2, PType3 As Double
        PType1 = 0
        ptype2 = 0
        PType3 = 0
        ' PType1 is inverted: a ticked first row gives 0 and an unticked one 1, whereas ptype2 and
        ' PType3 copy their ticks directly.
        If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
            PType1 = 0
        Else
            PType1 = 1
        End If
        If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
            ptype2 = 1
        Else
            ptype2 = 0
        End If
        If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(3, 1) = 1 Then
            PType3 = 1
        Else
            PType3 = 0
        End If
        Dim group As Integer
        If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(4, 1) = 1 Then
            group = 1
        Else
            group = 0
        End If
        Dim BST As Integer
        ' And binds tighter than Or, so this reads as both ticked or neither ticked, giving BST 1;
        ' only the first ticked gives 2, only the second gives 3.
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Or _
            SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0 Then
            BST = 1
        Else
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                BST = 2
            Else
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                    BST = 3
                End If
            End If
        End If

        If group = 1 Then
            SK_FrmCusparty.MSHFlexGrid4.Visible = True
        End If
        Dim allPName As Integer
        ' The dialog's Check1 becomes allPName, 1 when checked and 0 otherwise.
        If SK_FrmCusparty.Check1.Checked = True Then
            allPName = 1
        Else
            allPName = 0
        End If

        ' Every dialog value is now in locals, so the form and connection can be closed before the
        ' report runs.
        SK_FrmCusparty.Close()
        concheck.Close()

        ' DispRecord is an array, so these writes reach the caller's array even though it is
        ' passed ByVal; DispStack is a copy, so its new value goes back only through retval11.
        DispStack = DispStack + 1
        ' This entry is pushed on both paths and carries txtPCodeList at column 3; in group mode
        ' it is the only entry pushed.
        DispRecord(DispStack, 0) = "Company/Product Wise Debit Register|PMS|" & CStr(6)
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = txtPCodeList
        DispRecord(DispStack, 4) = FromServerDate
        DispRecord(DispStack, 5) = ToServerDate
        DispRecord(DispStack, 6) = CStr(ReportFromDate)
        DispRecord(DispStack, 7) = CStr(EndDate)
        DispRecord(DispStack, 8) = GroupPnoList
        DispRecord(DispStack, 9) = CStr(PType1)
        DispRecord(DispStack, 10) = CStr(ptype2)
        DispRecord(DispStack, 11) = CStr(PType3)
        DispRecord(DispStack, 12) = CStr(BST)
        DispRecord(DispStack, 13) = CStr(allPName)
        DispRecord(DispStack, 14) = CStr(origDate)
        If group = 1 Then
            MR_SPGroupProdcutwise(myform, constring, txtPCodeList, FromServerDate, ToServerDate, ReportFromDate, EndDate, GroupPnoList, PType1, ptype2, PType3, BST, allPName, origDate, LoginOperator, RptMenuPath, RptLegend, letterformat, pmsUseFastMode)
        Else
            ' The plain path pushes a second entry without the code list, so every later field
            ' sits one column left of the entry above.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Company/Product Wise Debit Register|PMS|" & CStr(5)
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = FromServerDate
            DispRecord(DispStack, 4) = ToServerDate
            DispRecord(DispStack, 5) = CStr(ReportFromDate)
            DispRecord(DispStack, 6) = CStr(EndDate)
            DispRecord(DispStack, 7) = GroupPnoList
            DispRecord(DispStack, 8) = CStr(PType1)
            DispRecord(DispStack, 9) = CStr(ptype2)
            DispRecord(DispStack, 10) = CStr(PType3)
            DispRecord(DispStack, 11) = CStr(BST)
            DispRecord(DispStack, 12) = CStr(allPName)
            DispRecord(DispStack, 13) = CStr(origDate)
            MR_SPProdcutwise(myform, constring, FromServerDate, ToServerDate, ReportFromDate, EndDate, GroupPnoList, PType1, ptype2, PType3, BST, allPName, origDate, LoginOperator, RptMenuPath, RptLegend, letterformat, pmsUseFastMode)
        End If

        ' retval11 is cleared first so entries from an earlier call don't linger in the returned
        ' result.
        retval11.Clear()
        retval11.Add("1", DispStack)

        retval11.Add("2", DispRecord)
        Return retval11

    End Function

    ''' <summary>
    ''' Settles dates exactly as MR_SPProdcutwise_Main does, then shows a two-list dialog: a
    ''' clearing filter and a date type. It pushes one display entry and runs
    ''' SK_VoucherReportCheque, closing the connection only after that call; early exits return
    ''' Nothing.
    ''' </summary>
    Function SK_VoucherReportCheque_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        On Error Resume Next
        Dim CONSET As New clsPmsErrorLog

        Dim concheck As New ADODB.Connection
        concheck.Open(constring)
        myform.mshflexgrid1.rows = 0

        myform.mshflexgrid1.cols = 0
        ' Clears the label and the form caption as well as the grid before the dialog opens.
        myform.label3.text = ""
        myform.text = ""
        ReportFromDate = cddt1
        EndDate = cddt2
        Dim pname As String

        Dim FromServerDate As String
        Dim ToServerDate As String
        Dim Param1 As String
        If UseReportDateUniv = False Then
            Dim retrec As ADODB.Recordset
            retrec = New ADODB.Recordset
            Dim DQ As String
            Dim FYearFrom As Date
            DQ = "SELECT yearfrom, yearto,prefix From company"
            retrec.Open(DQ, concheck, 3)
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                ReportFromDate = retrec.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1.0#)
                EndDate = retrec.Fields("yearto").Value
                ReportFromDate.AddDays(1.0#)
                FYearFrom = retrec.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1.0#)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            retrec.Close()
            ' With a non-universal range the date dialog is always shown; a result of 5 abandons
            ' the report.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                concheck.Close()
                Exit Function
            End If
        Else
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    concheck.Close()
                    Exit Function
                End If
            End If

        End If
        FromServerDate = Format(ReportFromDate, "MM\/dd\/yyyy")
        ToServerDate = Format(EndDate, "MM\/dd\/yyyy")
        cddt1 = ReportFromDate
        cddt2 = EndDate
        ' The three options become BST 1, 2 and 3 below, in this order.
        Param1 = "|SL|ALL,CLEARED,NOT CLEARED"
        Dim DQ1 As String
        Dim MasterSubCodelist As String
        Dim zList, OrdList As String
        Dim noselect As Integer
        DQ1 = "SELECT TYPE"
        MasterSubCodelist = "2000"
        zList = "1"

        Dim HeadList As String
        Dim HeadList3 As String
        Dim HeadList1 As String

        ' Date-type options for the second list; the ticked row's column 2 text becomes BST1.
        HeadList3 = "MOPDATE,|SL|MDATE"
        Dim remlist As Integer
        HeadList1 = "Select Invoice Type Date Wise Report"
        DQ1 = "SELECT DATE TYPE"
        HeadList = "Select Invoice Type Date Wise Report"
        MasterSubCodelist = "2000"
        zList = "1"
        Call Sk_LoadCusparty(Param1, 1, DQ1, MasterSubCodelist, zList, 2, concheck, 0, "", "", HeadList3, 1, OrdList, MasterSubCodelist, zList, 2, concheck, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, HeadList, "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_FrmCusparty.Close()
            concheck.Close()
            Exit Function
        End If

        Dim BST As Integer
        ' The first ticked row wins; with none ticked BST stays 0.
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            BST = 1
        Else
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                BST = 2
            Else
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(3, 1) = 1 Then
                    BST = 3
                End If
            End If
        End If

        Dim BST1 As String
        ' BST1 takes the column 2 text of the first ticked of the two date rows; with neither
        ' ticked it stays Nothing.
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
            BST1 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 2)
        Else
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
                BST1 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 2)
            End If
        End If

        ' Only the form closes here; the connection stays open until after the report call.
        SK_FrmCusparty.Close()

        ' As in the product report, the array write reaches the caller while the new stack depth
        ' returns only through retval11 under key "1".
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "CHEQUE ISSUE/RECEIVED DETAIL|PMS|" & CStr(5)
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = FromServerDate
        DispRecord(DispStack, 4) = ToServerDate
        DispRecord(DispStack, 5) = CStr(ReportFromDate)
        DispRecord(DispStack, 6) = CStr(EndDate)
        DispRecord(DispStack, 7) = CStr(BST)
        DispRecord(DispStack, 8) = BST1
        SK_VoucherReportCheque(myform, constring, FromServerDate, ToServerDate, ReportFromDate, EndDate, BST, BST1, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
        retval11.Clear()
        retval11.Add("1", DispStack)

        retval11.Add("2", DispRecord)
        concheck.Close()
        Return retval11

    End Function
End Class
