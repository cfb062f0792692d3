Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Builds a company-wise report in the form's MSHFlexGrid1. For every product and batch of the
    ''' companies in P_TCOM it shows an opening figure (movements before cdt1), credit breakage and
    ''' expiry in the period, breakage in the period, debit breakage and expiry in the period, and a
    ''' closing figure. A highlighted header row and a TOTAL row frame each company, and a GRAND
    ''' TOTAL row comes last. myform is late bound and must expose MSHFlexGrid1, Label3, Text, Show
    ''' and Hide. Period queries use p_Dt1 and p_Dt2 as given, while the opening queries use cdt1.
    ''' </summary>
    Public Sub StockReconciliationAllBreakageComp_Batch(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TCOM As Object, ByVal btch As Boolean, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0, Optional ByVal pmsUseFastMode As Boolean = False)
        ' From here on, any statement that raises an error is skipped and execution carries on
        ' with the next one. A failing query or field read therefore never stops the report; it
        ' only leaves the affected variable or cell as it was.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim sCn As New ADODB.Connection
        ' This single connection serves every query in the method. It is closed either on the
        ' early exit inside the progress check or after the grand total is written.
        sCn.Open(constring)
        Dim m As Double
        Dim n As Double
        Dim a As Double
        Dim c2 As Double
        Dim k As Double
        Dim l As Double
        Dim i As Double
        Dim g As Double
        Dim q As Double
        Dim h As Double
        Dim j As Double
        Dim c12 As Double
        Dim p As Double
        Dim o As Double
        Dim amt15 As Double
        Dim qty15 As Double
        Dim b As Double
        Dim qty13 As Double
        Dim chk As Double
        Dim qty4 As Double
        Dim amt1CR As Double
        Dim clsamt As Double
        ' The Gt* variables are the grand totals, one per numeric grid column from 4 to 19. Each
        ' one is only increased at a company break, by the company accumulator for the same
        ' column, and is only written at the end.
        Dim GtOpQty As Double
        Dim GtOpAmt As Double
        Dim GtCrBrQty As Double
        Dim GtCrExQty As Double
        Dim GtCreditAmt As Double
        Dim GtBrkQty As Double
        Dim GtBrkAmt As Double
        Dim GtTotQty As Double
        Dim GtTotAmt As Double
        Dim GtDebBrQty As Double
        Dim GtDebExQty As Double
        Dim GtDebitAmt As Double
        Dim GtDebTotQty As Double
        Dim GtDebTotAmt As Double
        Dim GtClQty As Double
        Dim GtClAmt As Double
        Dim NoofDays As Object
        Dim bc As String
        Dim gp As String
        Dim SqlStr As String
        Dim gp1 As String
        Dim ErrString As String
        Dim heading As String
        ' mpno is the grid row being written, p3 counts detail rows in the current company and n2
        ' counts detail rows overall. Pcount and RecPos drive the progress display.
        Dim pno1 As Long
        Dim Pcount As Long
        Dim RecPos As Long
        ' tamt11, tamt13, tqty1, tqty4, tqty13, Qty11DR, tamt4, amt13, StockCL and c12 are
        ' company-level accumulators that are written and reset at each company break. amt15,
        ' qty15, q, h, clsqty and clsamt are reset for every detail row.
        Dim tamt11 As Double
        Dim Qty11DR As Double
        Dim amt13 As Double
        Dim tqty1 As Double
        Dim mCol As Double
        Dim clsqty As Double
        Dim tqty4 As Double
        Dim Amt11DR As Double
        Dim tamt4 As Double
        Dim creditamt As Double
        Dim tamt13 As Double
        Dim qty11 As Double
        Dim qty1 As Double
        Dim qty14 As Double
        Dim amt14 As Double
        Dim amt11 As Double
        Dim tqty13 As Double
        Dim amt1 As Double
        Dim StockCL As Double
        Dim p3 As Integer
        Dim v As Integer
        Dim Pbar As Integer
        Dim mpno As Integer
        Dim n2 As Integer
        Dim P_DateFrom As Date
        Dim P_Dateto As Date
        Dim dt2 As Date
        Dim rptRecSet As New ADODB.Recordset
        Dim RecSetG As New ADODB.Recordset
        Dim RecSetH As New ADODB.Recordset
        Dim RecSetP As New ADODB.Recordset
        Dim rptRecSet8 As New ADODB.Recordset
        Dim RecSetC As New ADODB.Recordset
        Dim rptRecSet5 As New ADODB.Recordset
        Dim rptRecSet7 As New ADODB.Recordset
        Dim rptRecSet11 As New ADODB.Recordset
        Dim rptRecSet24 As New ADODB.Recordset
        Dim rptRecSet25 As New ADODB.Recordset
        Dim rptRecSet26 As New ADODB.Recordset
        Dim rptRecSet27 As New ADODB.Recordset
        Dim rptRecSet1 As New ADODB.Recordset
        Dim rptRecSet28 As New ADODB.Recordset
        Dim rptRecSet3 As New ADODB.Recordset
        Dim rptRecSet29 As New ADODB.Recordset
        Dim rptRecSet17 As New ADODB.Recordset
        Dim rptRecSet18 As New ADODB.Recordset
        Dim rptRecSet21 As New ADODB.Recordset
        Dim rptRecSet15 As New ADODB.Recordset
        Dim rptRecSet19 As New ADODB.Recordset
        Dim rptRecSet2 As New ADODB.Recordset
        Dim rptRecSet22 As New ADODB.Recordset
        Dim rptRecSet12 As New ADODB.Recordset
        Dim rptRecSet13 As New ADODB.Recordset
        Dim rptRecSet14 As New ADODB.Recordset
        Dim rptRecSet10 As New ADODB.Recordset
        Dim rptRecSet6 As New ADODB.Recordset
        Dim rptRecSet4 As New ADODB.Recordset
        Dim rptRecSet16 As New ADODB.Recordset
        Dim rptRecSet9 As New ADODB.Recordset
        Dim rptRecSet20 As New ADODB.Recordset
        Dim rptRecSet23 As New ADODB.Recordset

        ' With letterformat 0 the form is shown and a progress display is kept while rows are
        ' read. With any other value the form is hidden and the progress block inside the loop is
        ' skipped entirely.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        ' Rebuilds the caption label's font with its current name and size but bold style.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)

        myform.Text = "Sales Return & Stock Statement Report Company Wise"
        ' In a WinForms label a doubled ampersand is shown as a single "&". Without the doubling,
        ' the ampersand would be taken as a mnemonic marker and would not appear.
        myform.Label3.Text = "Sales Return && Stock Statement Report Company Wise From " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        ' These are the company-level running totals that the per-row code adds into. p, b, qty4,
        ' amt1CR, l and g are the opening qty, opening amt, credit breakage qty, credit expiry
        ' qty, breakage qty and breakage amt columns of the TOTAL row.
        m = 0.0#
        n = 0.0#
        a = 0.0#
        c2 = 0.0#
        k = 0.0#
        l = 0.0#
        i = 0.0#
        g = 0.0#
        q = 0.0#
        h = 0.0#
        j = 0.0#
        c12 = 0.0#
        p = 0.0#
        o = 0.0#
        amt15 = 0.0#
        qty15 = 0.0#
        b = 0.0#
        qty13 = 0.0#
        chk = 0.0#
        qty4 = 0.0#
        amt1CR = 0.0#

        ' This is the driving query: one row per product and stock batch, with the company name
        ' taken from PARTY. P_TCOM is inserted verbatim as the IN list, so it must already be a
        ' comma-separated list of company codes. Ordering by company name, then pno1, then batchno
        ' keeps each company's rows together, which the company-break test at the bottom of the
        ' loop relies on. A product with no stock row still appears once because of the left join,
        ' with a null batchno.
        SqlStr = "select product.*,batchno,PARTY.PNAME AS COMPAN from (product LEFT JOIN PARTY ON PARTY.PCODE=PRODUCT.COMPANY)left join stock on Product.pno1=stock.pno1 where company IN (" & P_TCOM & ") order by PARTY.PNAME, Product.pno1,batchno"
        rptRecSet = Nothing
        rptRecSet = New ADODB.Recordset
        ' A static cursor supplies the RecordCount used for Pcount and the AbsolutePosition used
        ' for progress. It also supports the Filter and MoveFirst calls used on the other
        ' recordsets opened the same way.
        rptRecSet.Open(SqlStr, sCn, ADODB.CursorTypeEnum.adOpenStatic)

        If rptRecSet.RecordCount > 0 Then rptRecSet.MoveFirst()
        P_DateFrom = cdt1
        P_Dateto = cdt2
        NoofDays = P_Dateto - P_DateFrom
        dt2 = Format(cdt1.AddDays(-15), "dd/MM/yyyy")
        mCol = 0.0#

        'Report Heading definition
        Dim c_arry(50) As String
        ' The header labels are stored 1-based. c ends at 20 after "CL AMT", which then serves as
        ' the column count, so grid columns 0 to 19 map to labels 1 to 20.
        Dim c As Integer = 1
        c_arry(c) = "NO"
        c = c + 1
        c_arry(c) = "NAME" : c = c + 1
        c_arry(c) = "BATCH" : c = c + 1
        c_arry(c) = "PACKING" : c = c + 1
        c_arry(c) = "OP QTY"
        c = c + 1
        c_arry(c) = "OP AMT" : c = c + 1
        c_arry(c) = "CR QTY(BR)" : c = c + 1
        c_arry(c) = "CR QTY(EX)" : c = c + 1
        c_arry(c) = "CREDIT AMT" : c = c + 1
        c_arry(c) = "G EX/BR QTY" : c = c + 1
        c_arry(c) = "G EX/BR AMT" : c = c + 1
        c_arry(c) = "TOTAL QTY"
        c = c + 1
        c_arry(c) = "TOTAL AMT" : c = c + 1
        c_arry(c) = "DEB QTY(BR)" : c = c + 1
        c_arry(c) = "DEB QTY(EX)" : c = c + 1
        c_arry(c) = "DEBIT AMT"
        c = c + 1
        c_arry(c) = "TOTAL QTY" : c = c + 1
        c_arry(c) = "TOTAL AMT" : c = c + 1
        c_arry(c) = "CL QTY" : c = c + 1
        c_arry(c) = "CL AMT"
        ' The grid starts with the header row, the first company row and one spare row. Every
        ' later row is added by growing Rows one step ahead of mpno.
        myform.MSHFlexGrid1.Rows = 3
        ' Twenty columns: NO, NAME, BATCH, PACKING, then sixteen numeric columns from OP QTY to CL
        ' AMT.
        myform.MSHFlexGrid1.Cols = c
        myform.mshflexgrid1.fixedrows = 1

        For mpno = 1 To c
            ' mpno - 1 shifts the 1-based label array onto 0-based grid columns. For example,
            ' label 5 "OP QTY" lands in column 4.
            myform.MSHFlexGrid1.TextMatrix(0, mpno - 1) = c_arry(mpno)
        Next

        ' Column widths are in twips. The four text columns come first, and all sixteen numeric
        ' columns get 1500.
        c = 0 : myform.MSHFlexGrid1.ColWidth(c) = 900 'NO
        c = c + 1 : myform.MSHFlexGrid1.ColWidth(c) = 3000 'NAME
        c = c + 1 : myform.MSHFlexGrid1.ColWidth(c) = 900 'BATCH
        c = c + 1 : myform.MSHFlexGrid1.ColWidth(c) = 1500 'PACKING
        c = c + 1 : myform.MSHFlexGrid1.ColWidth(c) = 1500
        c = c + 1 : myform.MSHFlexGrid1.ColWidth(c) = 1500
        c = c + 1 : myform.MSHFlexGrid1.ColWidth(c) = 1500
        c = c + 1 : myform.MSHFlexGrid1.ColWidth(c) = 1500
        c = c + 1 : myform.MSHFlexGrid1.ColWidth(c) = 1500
        c = c + 1 : myform.MSHFlexGrid1.ColWidth(c) = 1500
        c = c + 1 : myform.MSHFlexGrid1.ColWidth(c) = 1500
        c = c + 1 : myform.MSHFlexGrid1.ColWidth(c) = 1500
        c = c + 1 : myform.MSHFlexGrid1.ColWidth(c) = 1500
        c = c + 1 : myform.MSHFlexGrid1.ColWidth(c) = 1500
        c = c + 1 : myform.MSHFlexGrid1.ColWidth(c) = 1500
        c = c + 1 : myform.MSHFlexGrid1.ColWidth(c) = 1500
        c = c + 1 : myform.MSHFlexGrid1.ColWidth(c) = 1500
        c = c + 1 : myform.MSHFlexGrid1.ColWidth(c) = 1500
        c = c + 1 : myform.MSHFlexGrid1.ColWidth(c) = 1500
        c = c + 1 : myform.MSHFlexGrid1.ColWidth(c) = 1500
        ' In MSHFlexGrid, alignment 1 is left-centre and alignment 7 is right-centre. The four
        ' text columns are left aligned and columns 4 to 19 are right aligned so the figures line
        ' up.
        c = 0 : myform.MSHFlexGrid1.ColAlignment(c) = 1
        c = c + 1 : myform.MSHFlexGrid1.ColAlignment(c) = 1
        c = c + 1 : myform.MSHFlexGrid1.ColAlignment(c) = 1
        c = c + 1 : myform.MSHFlexGrid1.ColAlignment(c) = 1
        c = c + 1 : myform.MSHFlexGrid1.ColAlignment(c) = 7
        c = c + 1 : myform.MSHFlexGrid1.ColAlignment(c) = 7
        c = c + 1 : myform.MSHFlexGrid1.ColAlignment(c) = 7
        c = c + 1 : myform.MSHFlexGrid1.ColAlignment(c) = 7
        c = c + 1 : myform.MSHFlexGrid1.ColAlignment(c) = 7
        c = c + 1 : myform.MSHFlexGrid1.ColAlignment(c) = 7
        c = c + 1 : myform.MSHFlexGrid1.ColAlignment(c) = 7
        c = c + 1 : myform.MSHFlexGrid1.ColAlignment(c) = 7
        c = c + 1 : myform.MSHFlexGrid1.ColAlignment(c) = 7
        c = c + 1 : myform.MSHFlexGrid1.ColAlignment(c) = 7
        c = c + 1 : myform.MSHFlexGrid1.ColAlignment(c) = 7
        c = c + 1 : myform.MSHFlexGrid1.ColAlignment(c) = 7
        c = c + 1 : myform.MSHFlexGrid1.ColAlignment(c) = 7
        c = c + 1 : myform.MSHFlexGrid1.ColAlignment(c) = 7
        c = c + 1 : myform.MSHFlexGrid1.ColAlignment(c) = 7
        c = c + 1 : myform.MSHFlexGrid1.ColAlignment(c) = 7

        If rptRecSet.RecordCount > 0 Then rptRecSet.MoveFirst()
        ' Row 0 is the fixed header, so the first company header goes on row 1.
        mpno = 1

        'Credit Breakage / Expiry in the period
        SqlStr = "select pno1,batchno,sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m4ss1,sum(amount) as m4ss2 from creditdetail WHERE creditno in (select credit.creditno from credit where creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and (status = 'B') group by pno1,batchno order by pno1,batchno"
        rptRecSet8 = Nothing
        rptRecSet8 = New ADODB.Recordset
        rptRecSet8.Open(SqlStr, sCn, ADODB.CursorTypeEnum.adOpenStatic)

        ' Same as the credit breakage query but for status 'E' (expiry). Its aliases are m404ss1
        ' and m404ss2, and the expiry blocks read those names.
        SqlStr = "select pno1,batchno,sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m404ss1,sum(amount) as m404ss2 from creditdetail where creditno in (select credit.creditno from credit where creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and (status = 'E') group by pno1,batchno order by pno1,batchno"
        rptRecSet10 = Nothing
        rptRecSet10 = New ADODB.Recordset
        rptRecSet10.Open(SqlStr, sCn, ADODB.CursorTypeEnum.adOpenStatic)

        ' Replace-in documents are matched on creditno with their own creditdate, split into
        ' breakage and expiry the same way as credit notes.
        SqlStr = "select pno1,batchno,sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m4ss1,sum(amount) as m4ss2 from replaceindetail where creditno in (select replacein.creditno from replacein where creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and (status = 'B') group by pno1,batchno order by pno1,batchno"
        rptRecSet12 = Nothing
        rptRecSet12 = New ADODB.Recordset
        rptRecSet12.Open(SqlStr, sCn, ADODB.CursorTypeEnum.adOpenStatic)

        SqlStr = "select pno1,batchno,sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m404ss1,sum(amount) as m404ss2 from replaceindetail where creditno in (select replacein.creditno from replacein where creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and (status = 'E') group by pno1,batchno order by pno1,batchno"
        rptRecSet13 = Nothing
        rptRecSet13 = New ADODB.Recordset
        rptRecSet13.Open(SqlStr, sCn, ADODB.CursorTypeEnum.adOpenStatic)

        ' Sales return lines are linked through their creditno to sale.invno and dated by the
        ' sale's invdate.
        SqlStr = "select pno1,batchno,sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m4ss1,sum(amount) as m4ss2 from salesreturndetail where creditno in (select sale.invno from sale where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and (status = 'B') group by pno1,batchno order by pno1,batchno"
        rptRecSet14 = Nothing
        rptRecSet14 = New ADODB.Recordset
        rptRecSet14.Open(SqlStr, sCn, ADODB.CursorTypeEnum.adOpenStatic)

        SqlStr = "select pno1,batchno,sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m404ss1,sum(amount) as m404ss2 from salesreturndetail where creditno in (select sale.invno from sale where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and (status = 'E') group by pno1,batchno order by pno1,batchno"
        rptRecSet6 = Nothing
        rptRecSet6 = New ADODB.Recordset
        rptRecSet6.Open(SqlStr, sCn, ADODB.CursorTypeEnum.adOpenStatic)

        ' Pack return lines count only where the pack document has convert = false, both in the
        ' period totals and in the opening query further down.
        SqlStr = "select pno1,batchno,sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m4ss1,sum(amount) as m4ss2 from packreturndetail where creditno in (select pack.invno from pack where (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and convert=false) and (status = 'B') group by pno1,batchno order by pno1,batchno"
        rptRecSet4 = Nothing
        rptRecSet4 = New ADODB.Recordset
        rptRecSet4.Open(SqlStr, sCn, ADODB.CursorTypeEnum.adOpenStatic)

        SqlStr = "select pno1,batchno,sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m404ss1,sum(amount) as m404ss2 from packreturndetail where creditno in (select pack.invno from pack where (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and convert=false) and (status = 'E') group by pno1,batchno order by pno1,batchno"
        rptRecSet20 = Nothing
        rptRecSet20 = New ADODB.Recordset
        rptRecSet20.Open(SqlStr, sCn, ADODB.CursorTypeEnum.adOpenStatic)

        ' Transfer-out return lines are linked to transferout.invno and dated by its invdate. They
        ' complete the five credit-side sources.
        SqlStr = "select pno1,batchno,sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m4ss1,sum(amount) as m4ss2 from toutreturndetail where creditno in (select transferout.invno from transferout where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and (status = 'B') group by pno1,batchno order by pno1,batchno"
        rptRecSet16 = Nothing
        rptRecSet16 = New ADODB.Recordset
        rptRecSet16.Open(SqlStr, sCn, ADODB.CursorTypeEnum.adOpenStatic)

        SqlStr = "select pno1,batchno,sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m404ss1,sum(amount) as m404ss2 from toutreturndetail where creditno in (select transferout.invno from transferout where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and (status = 'E') group by pno1,batchno order by pno1,batchno"
        rptRecSet9 = Nothing
        rptRecSet9 = New ADODB.Recordset
        rptRecSet9.Open(SqlStr, sCn, ADODB.CursorTypeEnum.adOpenStatic)

        'Debit Breakage / Expiry in the period
        SqlStr = "select pno1,batchno,sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m13ss1,sum(amount) as m13ss2 from debitdetail where creditno in (select debit.creditno from debit where creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and (status='B') group by pno1,batchno order by pno1,batchno"
        rptRecSet1 = Nothing
        rptRecSet1 = New ADODB.Recordset
        rptRecSet1.Open(SqlStr, sCn, ADODB.CursorTypeEnum.adOpenStatic)

        SqlStr = "select pno1,batchno,sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m4013ss1,sum(amount) as m4013ss2 from debitdetail where creditno in (select debit.creditno from debit where creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and (status='E') group by pno1,batchno order by pno1,batchno"
        rptRecSet23 = Nothing
        rptRecSet23 = New ADODB.Recordset
        rptRecSet23.Open(SqlStr, sCn, ADODB.CursorTypeEnum.adOpenStatic)

        'Breakage in the period
        SqlStr = "select pno1,batchno,sum(quantity+iif(isnull(freequantity),0,freequantity)) as m15ss1,sum(quantity*rate) as m15ss3 from breakagedetail where invno in (select breakage.invno from breakage where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) group by pno1,batchno order by pno1,batchno"
        rptRecSet3 = Nothing
        rptRecSet3 = New ADODB.Recordset
        rptRecSet3.Open(SqlStr, sCn, ADODB.CursorTypeEnum.adOpenStatic)

        ' MoveFirst raises an error on an empty ADO recordset, so each call is guarded by
        ' RecordCount.
        If rptRecSet8.RecordCount > 0 Then rptRecSet8.MoveFirst()

        If rptRecSet10.RecordCount > 0 Then rptRecSet10.MoveFirst()

        If rptRecSet12.RecordCount > 0 Then rptRecSet12.MoveFirst()

        If rptRecSet13.RecordCount > 0 Then rptRecSet13.MoveFirst()

        If rptRecSet14.RecordCount > 0 Then rptRecSet14.MoveFirst()

        If rptRecSet6.RecordCount > 0 Then rptRecSet6.MoveFirst()

        If rptRecSet4.RecordCount > 0 Then rptRecSet4.MoveFirst()

        If rptRecSet20.RecordCount > 0 Then rptRecSet20.MoveFirst()

        If rptRecSet16.RecordCount > 0 Then rptRecSet16.MoveFirst()

        If rptRecSet9.RecordCount > 0 Then rptRecSet9.MoveFirst()

        If rptRecSet1.RecordCount > 0 Then rptRecSet1.MoveFirst()

        If rptRecSet23.RecordCount > 0 Then rptRecSet23.MoveFirst()

        If rptRecSet3.RecordCount > 0 Then rptRecSet3.MoveFirst()

        If rptRecSet.RecordCount > 0 Then rptRecSet.MoveFirst()

        ' clsamt holds the closing amount of the current row. It is reset again at the top of
        ' every iteration.
        clsamt = 0

        ' The first company's header row is written before the loop. Later headers are written by
        ' the company-break block after each TOTAL row.
        myform.MSHFlexGrid1.TextMatrix(mpno, 1) = rptRecSet.Fields("COMPAN").Value
        myform.MSHFlexGrid1.Row = mpno
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        ' The grid keeps Rows = mpno + 2 after each row it adds. For example, Rows 3 and mpno 1
        ' become Rows 4 and mpno 2, so there is always at least one spare row below the one about
        ' to be written.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        mpno = mpno + 1

        ' Pcount is compared with RecPos so that the progress display is always updated on the
        ' last record.
        Pcount = rptRecSet.RecordCount
        ' In fast mode grid repainting is suspended while rows are added. It is switched back on
        ' after the loop, or before the early exit.
        If pmsUseFastMode Then
            myform.MSHFlexGrid1.Redraw = False
        End If
        ' Each pass writes one product-batch row. When the next record belongs to another company,
        ' it also writes that company's TOTAL row and the next company's header.
        Do While Not rptRecSet.EOF

            If letterformat = 0 Then
                ' AbsolutePosition is 1-based, so the first record gives 1 and starts the progress
                ' display.
                v = rptRecSet.AbsolutePosition
                RecPos = v
                heading = "Breakage Expiry,Reconcilation Company Wise[Batch] From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                ' pmsSetProcess runs once, on the first record. Its return value is kept in Pbar
                ' and passed to the later status and close calls.
                If Val(RecPos) = 1 Then
                    Pbar = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", heading)
                ElseIf pmsUseFastMode = False OrElse (pmsUseFastMode = True AndAlso Val(RecPos) Mod 25 = 0) OrElse Val(RecPos) = Val(Pcount) Then
                    ' When the status call returns True, the method turns redraw back on, closes
                    ' the main recordset and several period recordsets, closes the progress
                    ' display and the connection, and returns. No TOTAL or GRAND TOTAL row is
                    ' written for the rows processed so far.
                    If SK_ModGlobal.pmsProcessStatus(Pbar, "") Then
                        If pmsUseFastMode Then
                            myform.MSHFlexGrid1.Redraw = True
                        End If
                        rptRecSet.Close()
                        rptRecSet8.Close()
                        rptRecSet1.Close()
                        rptRecSet3.Close()
                        rptRecSet12.Close()
                        rptRecSet13.Close()
                        rptRecSet14.Close()
                        SK_ModGlobal.pmsCloseProcess(Pbar)
                        sCn.Close()
                        Exit Sub
                    End If
                End If
                ErrString = "Gathering Information....."
            End If

            ' These per-row figures are cleared first, because each row's closing qty and amount
            ' start from this row's opening figures alone.
            clsqty = 0
            amt15 = 0
            qty15 = 0
            q = 0
            h = 0
            clsamt = 0
            amt1 = 0
            qty11 = 0
            ' pno1 and bc are the keys used for every per-row opening query and for matching the
            ' period recordsets.
            pno1 = rptRecSet.Fields("pno1").Value
            ' A null batch becomes "". The batchno = '' comparisons in the queries and filters
            ' then treat it as an empty batch.
            bc = IIf(IsDBNull(rptRecSet.Fields("batchno").Value), "", rptRecSet.Fields("batchno").Value)
            myform.MSHFlexGrid1.TextMatrix(mpno, 0) = Str(rptRecSet.Fields("pno1").Value)
            myform.MSHFlexGrid1.TextMatrix(mpno, 1) = rptRecSet.Fields("pname").Value
            myform.MSHFlexGrid1.TextMatrix(mpno, 2) = rptRecSet.Fields("batchno").Value
            ' Packing is shown as pack1 "X" pack2 with spaces trimmed. For example, 10 and 15 give
            ' "10 X 15".
            myform.MSHFlexGrid1.TextMatrix(mpno, 3) = (LTrim(RTrim(Str(rptRecSet.Fields("pack1").Value))) & " X " & LTrim(RTrim(Str(rptRecSet.Fields("pack2").Value))))

            'Opening: movements before the period
            SqlStr = "select sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m4ss1,sum(amount) as m4ss2,batchno from creditdetail where creditno in (select credit.creditno from credit where creditdate < #" & Format(cdt1, "MM\/dd\/yyyy") & "#) and (status = 'B' or status = 'E') and pno1 = " & LTrim(Str(pno1)) & " and batchno='" & Replace(bc, "'", "''") & "'  group by batchno"
            rptRecSet17 = Nothing
            rptRecSet17 = New ADODB.Recordset
            rptRecSet17.Open(SqlStr, sCn, ADODB.CursorTypeEnum.adOpenStatic)

            SqlStr = "select sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m4ss1,sum(amount) as m4ss2,batchno from replaceindetail where creditno in (select replacein.creditno from replacein where creditdate < #" & Format(cdt1, "MM\/dd\/yyyy") & "#) and (status = 'B' or status = 'E') and pno1 = " & LTrim(Str(pno1)) & " and batchno='" & Replace(bc, "'", "''") & "'  group by batchno"
            rptRecSet18 = Nothing
            rptRecSet18 = New ADODB.Recordset
            rptRecSet18.Open(SqlStr, sCn, ADODB.CursorTypeEnum.adOpenStatic)

            SqlStr = "select sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m4ss1,sum(amount) as m4ss2,batchno from salesreturndetail where creditno in (select sale.invno from sale where invdate < #" & Format(cdt1, "MM\/dd\/yyyy") & "#) and (status = 'B' or status = 'E') and pno1 = " & LTrim(Str(pno1)) & " and batchno='" & Replace(bc, "'", "''") & "'  group by batchno"
            rptRecSet21 = Nothing
            rptRecSet21 = New ADODB.Recordset
            rptRecSet21.Open(SqlStr, sCn, ADODB.CursorTypeEnum.adOpenStatic)

            SqlStr = "select sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m4ss1,sum(amount) as m4ss2,batchno from packreturndetail where creditno in (select pack.invno from pack where (invdate < #" & Format(cdt1, "MM\/dd\/yyyy") & "#) and convert=false) and (status = 'B' or status = 'E') and pno1 = " & LTrim(Str(pno1)) & " and batchno='" & Replace(bc, "'", "''") & "'  group by batchno"
            rptRecSet15 = Nothing
            rptRecSet15 = New ADODB.Recordset
            rptRecSet15.Open(SqlStr, sCn, ADODB.CursorTypeEnum.adOpenStatic)

            SqlStr = "select sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m4ss1,sum(amount) as m4ss2,batchno from toutreturndetail where creditno in (select transferout.invno from transferout where invdate < #" & Format(cdt1, "MM\/dd\/yyyy") & "#) and (status = 'B' or status = 'E') and pno1 = " & LTrim(Str(pno1)) & " and batchno='" & Replace(bc, "'", "''") & "'  group by batchno"
            rptRecSet19 = Nothing
            rptRecSet19 = New ADODB.Recordset
            rptRecSet19.Open(SqlStr, sCn, ADODB.CursorTypeEnum.adOpenStatic)

            SqlStr = "select sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m13ss1,sum(amount) as m13ss2,batchno from debitdetail where creditno in (select debit.creditno from debit where creditdate < #" & Format(cdt1, "MM\/dd\/yyyy") & "#) and (status = 'B' or status = 'E') and pno1 = " & LTrim(Str(pno1)) & " and batchno='" & Replace(bc, "'", "''") & "'  group by batchno"
            rptRecSet2 = Nothing
            rptRecSet2 = New ADODB.Recordset
            rptRecSet2.Open(SqlStr, sCn, ADODB.CursorTypeEnum.adOpenStatic)

            ' The opening breakage total uses freequantity and quantity * rate, like the period
            ' breakage query, and is added to the opening figures rather than subtracted.
            SqlStr = "select sum(quantity+iif(isnull(freequantity),0,freequantity)) as m15ss1,sum(quantity*rate) as m15ss3,batchno from breakagedetail where invno in (select breakage.invno from breakage where invdate < #" & Format(cdt1, "MM\/dd\/yyyy") & "#) and pno1 = " & LTrim(Str(pno1)) & " and batchno='" & Replace(bc, "'", "''") & "'  group by batchno"
            rptRecSet22 = Nothing
            rptRecSet22 = New ADODB.Recordset
            rptRecSet22.Open(SqlStr, sCn, ADODB.CursorTypeEnum.adOpenStatic)

            ' The opening qty is the sum of the five credit-side sources plus breakage, less
            ' debits. For example, credit 6, replace-in 2, breakage 3 and debit 4 give qty11 = 6 +
            ' 2 + 3 - 4 = 7.
            If Not IsDBNull(rptRecSet17.Fields("m4ss1").Value) Then qty11 = qty11 + rptRecSet17.Fields("m4ss1").Value
            If Not IsDBNull(rptRecSet18.Fields("m4ss1").Value) Then qty11 = qty11 + rptRecSet18.Fields("m4ss1").Value
            If Not IsDBNull(rptRecSet21.Fields("m4ss1").Value) Then qty11 = qty11 + rptRecSet21.Fields("m4ss1").Value
            If Not IsDBNull(rptRecSet15.Fields("m4ss1").Value) Then qty11 = qty11 + rptRecSet15.Fields("m4ss1").Value
            If Not IsDBNull(rptRecSet19.Fields("m4ss1").Value) Then qty11 = qty11 + rptRecSet19.Fields("m4ss1").Value
            If Not IsDBNull(rptRecSet22.Fields("m15ss1").Value) Then qty11 = qty11 + rptRecSet22.Fields("m15ss1").Value
            If Not IsDBNull(rptRecSet2.Fields("m13ss1")) Then qty11 = qty11 - rptRecSet2.Fields("m13ss1").Value

            ' The opening amount is built the same way from the m4ss2, m15ss3 and m13ss2 sums,
            ' with the debit amount subtracted.
            If Not IsDBNull(rptRecSet17.Fields("m4ss2")) Then amt1 = amt1 + rptRecSet17.Fields("m4ss2").Value
            If Not IsDBNull(rptRecSet18.Fields("m4ss2").Value) Then amt1 = amt1 + rptRecSet18.Fields("m4ss2").Value
            If Not IsDBNull(rptRecSet21.Fields("m4ss2").Value) Then amt1 = amt1 + rptRecSet21.Fields("m4ss2").Value
            If Not IsDBNull(rptRecSet2.Fields("m13ss2").Value) Then amt1 = amt1 - rptRecSet2.Fields("m13ss2").Value
            If Not IsDBNull(rptRecSet15.Fields("m4ss2").Value) Then amt1 = amt1 + rptRecSet15.Fields("m4ss2").Value
            If Not IsDBNull(rptRecSet19.Fields("m4ss2").Value) Then amt1 = amt1 + rptRecSet19.Fields("m4ss2").Value
            If Not IsDBNull(rptRecSet22.Fields("m15ss3").Value) Then amt1 = amt1 + rptRecSet22.Fields("m15ss3").Value
            ' The row's closing qty starts from the opening qty. p is the company opening-qty
            ' total shown in column 4 of the TOTAL row.
            clsqty = clsqty + qty11
            p = p + qty11
            ' A quantity with a fractional part is shown with one decimal, and a whole quantity is
            ' shown as it is. For example, 2.5 shows "2.5" and 3 shows "3".
            If qty11 <> Int(qty11) Then
                myform.MSHFlexGrid1.TextMatrix(mpno, 4) = (Format(qty11, "########0.0"))
            Else
                myform.MSHFlexGrid1.TextMatrix(mpno, 4) = qty11
            End If
            ' The "########0.00" format always gives at least one integer digit and two decimals.
            ' For example, 0.5 shows "0.50".
            myform.MSHFlexGrid1.TextMatrix(mpno, 5) = (Format(amt1, "########0.00"))
            ' b is the company opening-amount total, and clsamt starts the row's closing amount
            ' from the opening amount.
            b = b + amt1
            clsamt = clsamt + amt1

            'Credit Breakage
            qty1 = 0
            amt11 = 0
            ' Each shared period recordset is filtered to this product and batch. Its current
            ' record is then this batch's grouped row, if one exists, so each check below reads at
            ' most one row per source.
            For Each detail As ADODB.Recordset In {rptRecSet8, rptRecSet12, rptRecSet14, rptRecSet4, rptRecSet16, rptRecSet10, rptRecSet13, rptRecSet6, rptRecSet20, rptRecSet9, rptRecSet3, rptRecSet1, rptRecSet23}
                detail.Filter = "pno1 = " & LTrim(Str(pno1)) & " and batchno = '" & Replace(bc, "'", "''") & "'"
            Next
            ' Credit breakage combines the five 'B' sources: credit, replace-in, sales return,
            ' pack return and transfer-out. A source counts only if it is not at EOF and its row
            ' matches both pno1 and batch.
            If Not rptRecSet8.EOF And rptRecSet8.Fields("pno1").Value = pno1 And rptRecSet8.Fields("batchno").Value = bc Then
                qty1 = qty1 + rptRecSet8.Fields("m4ss1").Value
                amt11 = amt11 + rptRecSet8.Fields("m4ss2").Value
                rptRecSet8.MoveNext()
            End If

            If Not rptRecSet12.EOF And rptRecSet12.Fields("pno1").Value = pno1 And rptRecSet12.Fields("batchno").Value = bc Then
                qty1 = qty1 + rptRecSet12.Fields("m4ss1").Value
                amt11 = amt11 + rptRecSet12.Fields("m4ss2").Value
                rptRecSet12.MoveNext()
            End If

            If Not rptRecSet14.EOF And rptRecSet14.Fields("pno1").Value = pno1 And rptRecSet14.Fields("batchno").Value = bc Then
                qty1 = qty1 + rptRecSet14.Fields("m4ss1").Value
                amt11 = amt11 + rptRecSet14.Fields("m4ss2").Value
                rptRecSet14.MoveNext()
            End If

            If Not rptRecSet4.EOF And rptRecSet4.Fields("pno1").Value = pno1 And rptRecSet4.Fields("batchno").Value = bc Then
                qty1 = qty1 + rptRecSet4.Fields("m4ss1").Value
                amt11 = amt11 + rptRecSet4.Fields("m4ss2").Value
                rptRecSet4.MoveNext()
            End If

            If Not rptRecSet16.EOF And rptRecSet16.Fields("pno1").Value = pno1 And rptRecSet16.Fields("batchno").Value = bc Then
                qty1 = qty1 + rptRecSet16.Fields("m4ss1").Value
                amt11 = amt11 + rptRecSet16.Fields("m4ss2").Value
                rptRecSet16.MoveNext()
            End If

            ' Only a positive total is shown and carried into the totals. A zero or negative total
            ' shows "0" and changes nothing.
            If qty1 > 0 Then
                If qty1 <> Int(qty1) Then
                    myform.MSHFlexGrid1.TextMatrix(mpno, 6) = Format(qty1, "########0.0")
                Else
                    myform.MSHFlexGrid1.TextMatrix(mpno, 6) = qty1
                End If
                clsqty = clsqty + qty1
                ' amt15 collects quantities, not amounts, despite its name. It becomes column 11
                ' (TOTAL QTY), while qty4 is the company's credit-breakage-qty total for column 6.
                amt15 = amt15 + qty1
                qty4 = qty4 + qty1
            Else
                myform.MSHFlexGrid1.TextMatrix(mpno, 6) = "0"
            End If

            'Credit Expiry
            qty14 = 0
            amt14 = 0
            ' Credit expiry repeats the same five-source pattern with the 'E' recordsets and their
            ' m404ss1 and m404ss2 aliases.
            If Not rptRecSet10.EOF And rptRecSet10.Fields("pno1").Value = pno1 And rptRecSet10.Fields("batchno").Value = bc Then
                qty14 = qty14 + rptRecSet10.Fields("m404ss1").Value
                amt14 = amt14 + rptRecSet10.Fields("m404ss2").Value
                rptRecSet10.MoveNext()
            End If

            If Not rptRecSet13.EOF And rptRecSet13.Fields("pno1").Value = pno1 And rptRecSet13.Fields("batchno").Value = bc Then
                qty14 = qty14 + rptRecSet13.Fields("m404ss1").Value
                amt14 = amt14 + rptRecSet13.Fields("m404ss2").Value
                rptRecSet13.MoveNext()
            End If

            If Not rptRecSet6.EOF And rptRecSet6.Fields("pno1").Value = pno1 And rptRecSet6.Fields("batchno").Value = bc Then
                qty14 = qty14 + rptRecSet6.Fields("m404ss1").Value
                amt14 = amt14 + rptRecSet6.Fields("m404ss2").Value
                rptRecSet6.MoveNext()
            End If

            If Not rptRecSet20.EOF And rptRecSet20.Fields("pno1").Value = pno1 And rptRecSet20.Fields("batchno").Value = bc Then
                qty14 = qty14 + rptRecSet20.Fields("m404ss1").Value
                amt14 = amt14 + rptRecSet20.Fields("m404ss2").Value
                rptRecSet20.MoveNext()
            End If

            If Not rptRecSet9.EOF And rptRecSet9.Fields("pno1").Value = pno1 And rptRecSet9.Fields("batchno").Value = bc Then
                qty14 = qty14 + rptRecSet9.Fields("m404ss1").Value
                amt14 = amt14 + rptRecSet9.Fields("m404ss2").Value
                rptRecSet9.MoveNext()
            End If

            If qty14 > 0 Then
                If qty14 <> Int(qty14) Then
                    myform.MSHFlexGrid1.TextMatrix(mpno, 7) = Format(qty14, "########0.0")
                Else
                    myform.MSHFlexGrid1.TextMatrix(mpno, 7) = qty14
                End If
                clsqty = clsqty + qty14
                amt15 = amt15 + qty14
                ' amt1CR is the company's credit-expiry-qty total for column 7, and it too holds a
                ' quantity.
                amt1CR = amt1CR + qty14
            Else
                myform.MSHFlexGrid1.TextMatrix(mpno, 7) = "0"
            End If

            ' Column 8 shows breakage and expiry credit amounts together. For example, amt11 = 40
            ' and amt14 = 20 give 60.00. The same sum goes into the row's amount total q, the
            ' company's column 8 total tamt11, the company's column 12 total tamt13, and the
            ' closing amount.
            If amt11 > 0 Or amt14 > 0 Then
                myform.MSHFlexGrid1.TextMatrix(mpno, 8) = (Format(amt11 + amt14, "########0.00"))
                q = q + amt11 + amt14
                tamt11 = tamt11 + amt11 + amt14
                creditamt = creditamt + amt11 + amt14
                tamt13 = tamt13 + amt11 + amt14
                clsamt = clsamt + amt11 + amt14
            Else
                myform.MSHFlexGrid1.TextMatrix(mpno, 8) = "0.00"
            End If

            'Breakage
            qty1 = 0
            qty14 = 0
            ' Breakage in the period has a single source. Its quantity fills column 9 and its
            ' amount fills column 10. Each one is added to the totals only when it is positive,
            ' and the recordset moves on only when the row matched.
            If Not rptRecSet3.EOF Then
                If rptRecSet3.Fields("pno1").Value = pno1 And rptRecSet3.Fields("batchno").Value = bc Then
                    If rptRecSet3.Fields("m15ss1").Value > 0 Then
                        If Int(rptRecSet3.Fields("m15ss1").Value) <> rptRecSet3.Fields("m15ss1").Value Then
                            myform.MSHFlexGrid1.TextMatrix(mpno, 9) = Format(rptRecSet3.Fields("m15ss1").Value, "########0.0")
                        Else
                            myform.MSHFlexGrid1.TextMatrix(mpno, 9) = rptRecSet3.Fields("m15ss1").Value
                        End If
                        clsqty = clsqty + rptRecSet3.Fields("m15ss1").Value
                        amt15 = amt15 + rptRecSet3.Fields("m15ss1").Value
                        l = l + rptRecSet3.Fields("m15ss1").Value
                    Else
                        myform.MSHFlexGrid1.TextMatrix(mpno, 9) = "0"
                    End If
                    qty1 = rptRecSet3.Fields("m15ss1").Value

                    If rptRecSet3.Fields("m15ss3").Value > 0 Then
                        If Int(rptRecSet3.Fields("m15ss3").Value) <> rptRecSet3.Fields("m15ss3").Value Then
                            myform.MSHFlexGrid1.TextMatrix(mpno, 10) = Format(rptRecSet3.Fields("m15ss3").Value, "########0.00")
                        Else
                            myform.MSHFlexGrid1.TextMatrix(mpno, 10) = rptRecSet3.Fields("m15ss3").Value
                        End If
                        ' The breakage amount adds to the row total q, to g (the company column 10
                        ' total), to tamt13 and to the closing amount.
                        q = q + rptRecSet3.Fields("m15ss3").Value
                        g = g + rptRecSet3.Fields("m15ss3").Value
                        creditamt = creditamt + rptRecSet3.Fields("m15ss3").Value
                        tamt13 = tamt13 + rptRecSet3.Fields("m15ss3").Value
                        clsamt = clsamt + rptRecSet3.Fields("m15ss3").Value
                    Else
                        myform.MSHFlexGrid1.TextMatrix(mpno, 10) = "0"
                    End If
                    qty14 = rptRecSet3.Fields("m15ss3").Value
                    rptRecSet3.MoveNext()
                Else
                    myform.MSHFlexGrid1.TextMatrix(mpno, 9) = "0"
                    myform.MSHFlexGrid1.TextMatrix(mpno, 10) = "0"
                End If
            Else
                myform.MSHFlexGrid1.TextMatrix(mpno, 9) = "0"
                myform.MSHFlexGrid1.TextMatrix(mpno, 10) = "0"
            End If
            ' Column 11 is the row's total credited quantity: credit breakage, plus credit expiry,
            ' plus breakage. Column 12 is the matching amount total q.
            myform.MSHFlexGrid1.TextMatrix(mpno, 11) = (Format(amt15, "########0.0"))
            myform.MSHFlexGrid1.TextMatrix(mpno, 12) = (Format(q, "########0.00"))

            'Debit Breakage
            qty1 = 0
            qty14 = 0
            ' Debit breakage quantities reduce the closing qty and add to qty15, the row's debit
            ' quantity. tqty13 is the company column 13 total.
            If Not rptRecSet1.EOF Then
                If rptRecSet1.Fields("pno1").Value = pno1 And rptRecSet1.Fields("batchno").Value = bc Then
                    If rptRecSet1.Fields("m13ss1").Value > 0 Then
                        If Int(rptRecSet1.Fields("m13ss1").Value) <> rptRecSet1.Fields("m13ss1").Value Then
                            myform.MSHFlexGrid1.TextMatrix(mpno, 13) = Format(rptRecSet1.Fields("m13ss1").Value, "########0.0")
                        Else
                            myform.MSHFlexGrid1.TextMatrix(mpno, 13) = rptRecSet1.Fields("m13ss1").Value
                        End If
                        clsqty = clsqty - rptRecSet1.Fields("m13ss1").Value
                        qty15 = qty15 + rptRecSet1.Fields("m13ss1").Value
                        tqty13 = tqty13 + rptRecSet1.Fields("m13ss1").Value
                    Else
                        myform.MSHFlexGrid1.TextMatrix(mpno, 13) = "0"
                    End If
                    ' From here qty1 holds the debit breakage amount (m13ss2), not a quantity. It
                    ' is used for column 15.
                    qty1 = rptRecSet1.Fields("m13ss2").Value
                    rptRecSet1.MoveNext()
                Else
                    myform.MSHFlexGrid1.TextMatrix(mpno, 13) = "0"
                End If
            Else
                myform.MSHFlexGrid1.TextMatrix(mpno, 13) = "0"
            End If

            'Debit Expiry
            If Not rptRecSet23.EOF Then
                If rptRecSet23.Fields("pno1").Value = pno1 And rptRecSet23.Fields("batchno").Value = bc Then
                    If rptRecSet23.Fields("m4013ss1").Value > 0 Then
                        If Int(rptRecSet23.Fields("m4013ss1").Value) <> rptRecSet23.Fields("m4013ss1").Value Then
                            myform.MSHFlexGrid1.TextMatrix(mpno, 14) = Format(rptRecSet23.Fields("m4013ss1").Value, "########0.0")
                        Else
                            myform.MSHFlexGrid1.TextMatrix(mpno, 14) = rptRecSet23.Fields("m4013ss1").Value
                        End If
                        ' Debit expiry reduces the closing qty in the same way. Qty11DR is the
                        ' company column 14 total.
                        clsqty = clsqty - rptRecSet23.Fields("m4013ss1").Value
                        qty15 = qty15 + rptRecSet23.Fields("m4013ss1").Value
                        Qty11DR = Qty11DR + rptRecSet23.Fields("m4013ss1").Value
                    Else
                        myform.MSHFlexGrid1.TextMatrix(mpno, 14) = "0"
                    End If
                    ' qty14 now holds the debit expiry amount (m4013ss2).
                    qty14 = rptRecSet23.Fields("m4013ss2").Value
                    rptRecSet23.MoveNext()
                Else
                    myform.MSHFlexGrid1.TextMatrix(mpno, 14) = "0"
                End If
            Else
                myform.MSHFlexGrid1.TextMatrix(mpno, 14) = "0"
            End If

            ' Column 15 is the combined debit amount, and it is subtracted from the closing
            ' amount. For example, an opening amount of 100, credits of 60, breakage of 10 and
            ' debits of 30 leave clsamt = 100 + 60 + 10 - 30 = 140.
            If qty1 > 0 Or qty14 > 0 Then
                myform.MSHFlexGrid1.TextMatrix(mpno, 15) = (Format(qty1 + qty14, "########0.00"))
                tamt4 = tamt4 + qty1 + qty14
                Amt11DR = Amt11DR + qty1 + qty14
                h = h + qty1 + qty14
                clsamt = clsamt - qty1 - qty14
            Else
                myform.MSHFlexGrid1.TextMatrix(mpno, 15) = "0.00"
            End If

            ' Columns 16 and 17 are the row's debit qty and debit amount. They are then rolled
            ' into the company totals tqty4 and amt13, with tqty1 taking column 11.
            myform.MSHFlexGrid1.TextMatrix(mpno, 16) = (Format(qty15, "########0.0"))
            myform.MSHFlexGrid1.TextMatrix(mpno, 17) = (Format(h, "########0.00"))
            tqty4 = tqty4 + qty15
            tqty1 = tqty1 + amt15
            amt13 = amt13 + h
            ' The closing qty is opening + credit breakage + credit expiry + breakage - debit
            ' breakage - debit expiry. For example, 10 + 4 + 2 + 1 - 3 gives 14.0.
            myform.MSHFlexGrid1.TextMatrix(mpno, 18) = (Format(clsqty, "########0.0"))
            myform.MSHFlexGrid1.TextMatrix(mpno, 19) = (Format(clsamt, "########0.00"))
            ' StockCL and c12 are the company closing totals for columns 18 and 19.
            StockCL = StockCL + clsqty
            c12 = c12 + clsamt
            ' The grid grows by one row and mpno moves to it, keeping Rows = mpno + 2.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            mpno = mpno + 1
            p3 = p3 + 1

            ' The seven opening recordsets are recreated for every row, so each is closed here
            ' (State 1 means open) and released before the next iteration opens new ones.
            If Not IsNothing(rptRecSet17) Then
                If rptRecSet17.State = 1 Then rptRecSet17.Close()
                rptRecSet17 = Nothing
            End If

            If Not IsNothing(rptRecSet18) Then
                If rptRecSet18.State = 1 Then rptRecSet18.Close()
                rptRecSet18 = Nothing
            End If

            If Not IsNothing(rptRecSet21) Then
                If rptRecSet21.State = 1 Then rptRecSet21.Close()
                rptRecSet21 = Nothing
            End If

            If Not IsNothing(rptRecSet15) Then
                If rptRecSet15.State = 1 Then rptRecSet15.Close()
                rptRecSet15 = Nothing
            End If

            If Not IsNothing(rptRecSet19) Then
                If rptRecSet19.State = 1 Then rptRecSet19.Close()
                rptRecSet19 = Nothing
            End If

            If Not IsNothing(rptRecSet2) Then
                If rptRecSet2.State = 1 Then rptRecSet2.Close()
                rptRecSet2 = Nothing
            End If

            If Not IsNothing(rptRecSet22) Then
                If rptRecSet22.State = 1 Then rptRecSet22.Close()
                rptRecSet22 = Nothing
            End If

            ' The company name is captured before MoveNext so it can be compared with the next
            ' record's name. At EOF gp1 is "", which guarantees that the last company also gets
            ' its TOTAL row.
            gp = rptRecSet.Fields("COMPAN").Value
            rptRecSet.MoveNext()
            If rptRecSet.EOF Then
                gp1 = ""
            Else
                gp1 = rptRecSet.Fields("COMPAN").Value
            End If
            ' A change of company writes the TOTAL row on the current mpno. Each company
            ' accumulator is written to its column, added to its Gt* grand total and reset to 0,
            ' so the next company starts from zero.
            If gp <> gp1 Then

                ' The TOTAL label carries the number of detail rows written for this company,
                ' which is then added to n2 for the grand total label.
                myform.MSHFlexGrid1.TextMatrix(mpno, 1) = "TOTAL : " & Val(p3)
                n2 = n2 + p3
                p3 = 0
                myform.MSHFlexGrid1.TextMatrix(mpno, 4) = (Format(p, "########0.0"))
                GtOpQty = GtOpQty + p
                p = 0
                myform.MSHFlexGrid1.TextMatrix(mpno, 5) = (Format(b, "########0.00"))
                GtOpAmt = GtOpAmt + b
                b = 0
                myform.MSHFlexGrid1.TextMatrix(mpno, 6) = (Format(qty4, "########0.0"))
                GtCrBrQty = GtCrBrQty + qty4
                qty4 = 0
                myform.MSHFlexGrid1.TextMatrix(mpno, 7) = (Format(amt1CR, "########0.0"))
                GtCrExQty = GtCrExQty + amt1CR
                amt1CR = 0
                myform.MSHFlexGrid1.TextMatrix(mpno, 8) = (Format(tamt11, "########0.00"))
                GtCreditAmt = GtCreditAmt + tamt11
                tamt11 = 0
                myform.MSHFlexGrid1.TextMatrix(mpno, 9) = (Format(l, "########0.0"))
                GtBrkQty = GtBrkQty + l
                l = 0
                myform.MSHFlexGrid1.TextMatrix(mpno, 10) = (Format(g, "########0.00"))
                GtBrkAmt = GtBrkAmt + g
                g = 0
                myform.MSHFlexGrid1.TextMatrix(mpno, 11) = (Format(tqty1, "########0.0"))
                GtTotQty = GtTotQty + tqty1
                tqty1 = 0
                myform.MSHFlexGrid1.TextMatrix(mpno, 12) = (Format(tamt13, "########0.00"))
                GtTotAmt = GtTotAmt + tamt13
                tamt13 = 0
                myform.MSHFlexGrid1.TextMatrix(mpno, 13) = (Format(tqty13, "########0.0"))
                GtDebBrQty = GtDebBrQty + tqty13
                tqty13 = 0
                myform.MSHFlexGrid1.TextMatrix(mpno, 14) = (Format(Qty11DR, "########0.0"))
                GtDebExQty = GtDebExQty + Qty11DR
                Qty11DR = 0
                myform.MSHFlexGrid1.TextMatrix(mpno, 15) = (Format(tamt4, "########0.00"))
                GtDebitAmt = GtDebitAmt + tamt4
                tamt4 = 0
                myform.MSHFlexGrid1.TextMatrix(mpno, 16) = (Format(tqty4, "########0.0"))
                GtDebTotQty = GtDebTotQty + tqty4
                tqty4 = 0
                myform.MSHFlexGrid1.TextMatrix(mpno, 17) = (Format(amt13, "########0.00"))
                GtDebTotAmt = GtDebTotAmt + amt13
                amt13 = 0
                myform.MSHFlexGrid1.TextMatrix(mpno, 18) = (Format(StockCL, "########0.0"))
                GtClQty = GtClQty + StockCL
                StockCL = 0
                myform.MSHFlexGrid1.TextMatrix(mpno, 19) = (Format(c12, "########0.00"))
                GtClAmt = GtClAmt + c12
                c12 = 0
                ' After the TOTAL row, the next company's name is written as a highlighted header.
                ' This adds two rows and keeps Rows = mpno + 2.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                mpno = mpno + 1
                myform.MSHFlexGrid1.TextMatrix(mpno, 1) = rptRecSet.Fields("COMPAN").Value
                myform.MSHFlexGrid1.Row = mpno
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                mpno = mpno + 1

            End If
        Loop

        ' Redraw is restored whether or not the loop ended normally.
        If pmsUseFastMode Then
            myform.MSHFlexGrid1.Redraw = True
        End If

        ' The open recordsets are closed and released. Only State = 1 (open) recordsets are
        ' closed, so never-opened ones just have their reference cleared.
        If Not IsNothing(rptRecSet) Then
            If rptRecSet.State = 1 Then rptRecSet.Close()
            rptRecSet = Nothing
        End If

        If Not IsNothing(RecSetH) Then
            If RecSetH.State = 1 Then RecSetH.Close()
            RecSetH = Nothing
        End If

        If Not IsNothing(RecSetP) Then
            If RecSetP.State = 1 Then RecSetP.Close()
            RecSetP = Nothing
        End If

        If Not IsNothing(rptRecSet8) Then
            If rptRecSet8.State = 1 Then rptRecSet8.Close()
            rptRecSet8 = Nothing
        End If

        If Not IsNothing(RecSetC) Then
            If RecSetC.State = 1 Then RecSetC.Close()
            RecSetC = Nothing
        End If

        If Not IsNothing(rptRecSet5) Then
            If rptRecSet5.State = 1 Then rptRecSet5.Close()
            rptRecSet5 = Nothing
        End If

        If Not IsNothing(rptRecSet7) Then
            If rptRecSet7.State = 1 Then rptRecSet7.Close()
            rptRecSet7 = Nothing
        End If

        If Not IsNothing(rptRecSet11) Then
            If rptRecSet11.State = 1 Then rptRecSet11.Close()
            rptRecSet11 = Nothing
        End If

        If Not IsNothing(rptRecSet24) Then
            If rptRecSet24.State = 1 Then rptRecSet24.Close()
            rptRecSet24 = Nothing
        End If

        If Not IsNothing(rptRecSet25) Then
            If rptRecSet25.State = 1 Then rptRecSet25.Close()
            rptRecSet25 = Nothing
        End If

        If Not IsNothing(rptRecSet26) Then
            If rptRecSet26.State = 1 Then rptRecSet26.Close()
            rptRecSet26 = Nothing
        End If

        If Not IsNothing(rptRecSet27) Then
            If rptRecSet27.State = 1 Then rptRecSet27.Close()
            rptRecSet27 = Nothing
        End If

        If Not IsNothing(rptRecSet1) Then
            If rptRecSet1.State = 1 Then rptRecSet1.Close()
            rptRecSet1 = Nothing
        End If

        If Not IsNothing(rptRecSet28) Then
            If rptRecSet28.State = 1 Then rptRecSet28.Close()
            rptRecSet28 = Nothing
        End If

        If Not IsNothing(rptRecSet3) Then
            If rptRecSet3.State = 1 Then rptRecSet3.Close()
            rptRecSet3 = Nothing
        End If

        If Not IsNothing(rptRecSet29) Then
            If rptRecSet29.State = 1 Then rptRecSet29.Close()
            rptRecSet29 = Nothing
        End If

        If Not IsNothing(rptRecSet12) Then
            If rptRecSet12.State = 1 Then rptRecSet12.Close()
            rptRecSet12 = Nothing
        End If

        If Not IsNothing(rptRecSet13) Then
            If rptRecSet13.State = 1 Then rptRecSet13.Close()
            rptRecSet13 = Nothing
        End If

        If Not IsNothing(rptRecSet14) Then
            If rptRecSet14.State = 1 Then rptRecSet14.Close()
            rptRecSet14 = Nothing
        End If

        ' With Rows = mpno + 2, this increment makes mpno the grid's last row. The grand total
        ' lands there, one blank row below the last company block.
        mpno = mpno + 1

        ' Each grand total cell is selected with Row and Col before CellBackColor is set, because
        ' CellBackColor colours only the currently selected cell.
        myform.MSHFlexGrid1.row = mpno
        myform.MSHFlexGrid1.col = 1
        myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow

        ' The label carries the count of all detail rows across all companies.
        myform.MSHFlexGrid1.TextMatrix(mpno, 1) = "GRAND TOTAL : " & Val((n2))

        myform.MSHFlexGrid1.row = mpno
        myform.MSHFlexGrid1.col = 4
        myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
        ' Columns 4 to 19 repeat the same pattern: select, colour, then write the grand total with
        ' one decimal for quantities and two for amounts.
        myform.MSHFlexGrid1.TextMatrix(mpno, 4) = (Format(GtOpQty, "########0.0"))

        myform.MSHFlexGrid1.row = mpno
        myform.MSHFlexGrid1.col = 5
        myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(mpno, 5) = (Format(GtOpAmt, "########0.00"))

        myform.MSHFlexGrid1.row = mpno
        myform.MSHFlexGrid1.col = 6
        myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(mpno, 6) = (Format(GtCrBrQty, "########0.0"))

        myform.MSHFlexGrid1.row = mpno
        myform.MSHFlexGrid1.col = 7
        myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(mpno, 7) = (Format(GtCrExQty, "########0.0"))

        myform.MSHFlexGrid1.row = mpno
        myform.MSHFlexGrid1.col = 8
        myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(mpno, 8) = (Format(GtCreditAmt, "########0.00"))

        myform.MSHFlexGrid1.row = mpno
        myform.MSHFlexGrid1.col = 9
        myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(mpno, 9) = (Format(GtBrkQty, "########0.0"))

        myform.MSHFlexGrid1.row = mpno
        myform.MSHFlexGrid1.col = 10
        myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(mpno, 10) = (Format(GtBrkAmt, "########0.00"))

        myform.MSHFlexGrid1.row = mpno
        myform.MSHFlexGrid1.col = 11
        myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(mpno, 11) = (Format(GtTotQty, "########0.0"))

        myform.MSHFlexGrid1.row = mpno
        myform.MSHFlexGrid1.col = 12
        myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(mpno, 12) = (Format(GtTotAmt, "########0.00"))

        myform.MSHFlexGrid1.row = mpno
        myform.MSHFlexGrid1.col = 13
        myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(mpno, 13) = (Format(GtDebBrQty, "########0.0"))

        myform.MSHFlexGrid1.row = mpno
        myform.MSHFlexGrid1.col = 14
        myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(mpno, 14) = (Format(GtDebExQty, "########0.0"))

        myform.MSHFlexGrid1.row = mpno
        myform.MSHFlexGrid1.col = 15
        myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(mpno, 15) = (Format(GtDebitAmt, "########0.00"))

        myform.MSHFlexGrid1.row = mpno
        myform.MSHFlexGrid1.col = 16
        myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(mpno, 16) = (Format(GtDebTotQty, "########0.0"))

        myform.MSHFlexGrid1.row = mpno
        myform.MSHFlexGrid1.col = 17
        myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(mpno, 17) = (Format(GtDebTotAmt, "########0.00"))

        myform.MSHFlexGrid1.row = mpno
        myform.MSHFlexGrid1.col = 18
        myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(mpno, 18) = (Format(GtClQty, "########0.0"))

        myform.MSHFlexGrid1.row = mpno
        myform.MSHFlexGrid1.col = 19
        myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(mpno, 19) = (Format(GtClAmt, "########0.00"))

        ' The progress display is closed with the handle kept in Pbar.
        SK_ModGlobal.pmsCloseProcess(Pbar)
        ' The report is logged with the form title and at most the first 200 characters of the
        ' caption label.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        ' The connection is closed only after all reads and grid writes are done. Every reference
        ' is then set to Nothing so the COM objects are no longer held by this method.
        sCn.Close()
        rptRecSet = Nothing
        RecSetG = Nothing
        RecSetH = Nothing
        RecSetP = Nothing
        rptRecSet8 = Nothing
        RecSetC = Nothing
        rptRecSet5 = Nothing
        rptRecSet7 = Nothing
        rptRecSet11 = Nothing
        rptRecSet24 = Nothing
        rptRecSet25 = Nothing
        rptRecSet26 = Nothing
        rptRecSet27 = Nothing
        rptRecSet1 = Nothing
        rptRecSet28 = Nothing
        rptRecSet3 = Nothing
        rptRecSet29 = Nothing
        rptRecSet17 = Nothing
        rptRecSet18 = Nothing
        rptRecSet21 = Nothing
        rptRecSet15 = Nothing
        rptRecSet19 = Nothing
        rptRecSet2 = Nothing
        rptRecSet22 = Nothing
        rptRecSet12 = Nothing
        rptRecSet13 = Nothing
        rptRecSet14 = Nothing
        rptRecSet10 = Nothing
        rptRecSet6 = Nothing
        rptRecSet4 = Nothing
        rptRecSet16 = Nothing
        rptRecSet9 = Nothing
        rptRecSet20 = Nothing
        rptRecSet23 = Nothing
        ' The collection is forced after all recordset references are cleared, so their COM
        ' wrappers can be finalised now rather than at some later collection.
        GC.Collect()
    End Sub

End Class
