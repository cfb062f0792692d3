Imports ADODB

Partial Public Class ReportEssReport2Net


    ''' <summary>
    ''' Builds a company-grouped reconciliation of broken and expired stock in myform.MSHFlexGrid1.
    ''' Each product gets one row: its opening balance from everything before cdt1, then credits,
    ''' goods breakage and debits within the period, then its closing balance. Each company ends
    ''' with a bold TOTAL row and the grid ends with a yellow GRAND TOTAL row. p_Dt1 and p_Dt2 go
    ''' verbatim between the # delimiters of Jet-style date literals, cdt1 and cdt2 drive the
    ''' captions and the opening cut-off, and P_TCOM is spliced verbatim into an IN list of company
    ''' codes.
    ''' </summary>
    Public Sub StockReconciliationAllBreakageComp(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TCOM As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0, Optional ByVal pmsUseFastMode As Boolean = False)
        ' With Resume Next, a statement that raises is skipped and the next one runs. A query that
        ' cannot open, or a Null read into a Double, leaves that cell or total unchanged and the
        ' report carries on instead of stopping.
        On Error Resume Next
        Dim mylog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        ' This one connection serves every query in the method. It is closed at the end, or before
        ' the early return taken when the progress display asks to stop.
        cn.Open(constring)
        ' obqty is the product's opening quantity and clbamt its opening amount. clbqty and cob
        ' start from those two values and end as the closing quantity and closing amount shown in
        ' the last two columns.
        Dim obqty As Double
        Dim clbamt As Double
        Dim clbqty As Double
        Dim cob As Double
        Dim consrep As Double
        Dim nofreerep As Double
        Dim consrepf As Double
        Dim nofreerepr As Double
        Dim consrepr As Double
        ' totqty and totamt feed the first TOTAL QTY and TOTAL AMT columns, which cover credits
        ' plus goods breakage. totdebqty and totdebamt feed the second pair, which covers debits.
        ' All four are reset at the top of every product pass.
        Dim totqty As Double
        Dim totamt As Double
        Dim totdebqty As Double
        Dim totdebamt As Double
        ' Accumulators from here sum the product rows of the current company and are printed on
        ' its TOTAL row. Each is then added to a matching grand accumulator and zeroed. For
        ' example, tnoff feeds CR QTY(BR) and rolls into ttnoff, and texcisionfrcr feeds DEB
        ' QTY(EX) and rolls into ttttconsfrcr.
        Dim tobbroamt As Double
        Dim tobbroamt1 As Double
        Dim tnoff As Double
        Dim nottobbroamt As Double
        Dim ttconsf As Double
        Dim tnottobbroamt As Double
        Dim texcisionfr As Double
        Dim tnoffrr As Double
        Dim ttconsfrr As Double
        Dim tnottobbroamtcr As Double
        Dim texcisionfrcr As Double
        Dim ttotcr As Double
        Dim tnoffr As Double
        Dim ttconsfr As Double
        ' ttobbro and ttoutgrd carry the company's closing quantity and closing amount. They fold
        ' into tttobbro and tttoutgrd for the grand total row.
        Dim ttobbro As Double
        Dim ttoutgrd As Double
        Dim tgrossamt As Double
        Dim tdebamt As Double
        ' Each grand accumulator collects one company subtotal at every company break. Each is
        ' printed once on the GRAND TOTAL row, in the same column as its company counterpart, so
        ' every grand figure equals the sum of the company TOTAL rows above it.
        Dim ttobbroamt As Double
        Dim tttobbroamt1 As Double
        Dim ttnoff As Double
        Dim nntobbroamt As Double
        Dim ttttconsf As Double
        Dim tnntobbroamt As Double
        Dim tttexcisionfr As Double
        Dim tttnofffrr As Double
        Dim ttttconsfrr As Double
        Dim tnntobbroamtcr As Double
        Dim ttttconsfrcr As Double
        Dim tttotcr As Double
        Dim ttnoffr As Double
        Dim ttttconsfr As Double
        Dim tttobbro As Double
        Dim tttoutgrd As Double
        Dim tconsf As Double
        Dim texcisionf As Double
        Dim nofree As Double
        Dim consf As Double
        Dim excisionf As Double
        Dim tconsfr As Double
        Dim tconsfrr As Double
        Dim norep As Double
        Dim otherrep As Double
        Dim toutgiven As Double
        ' rsdisp1 to rsdisp7 hold the seven opening-balance sums for a single product. They are
        ' reopened on every pass of the product loop and closed before the next pass.
        Dim rsdisp1 As ADODB.Recordset = New ADODB.Recordset
        Dim rsdisp2 As ADODB.Recordset = New ADODB.Recordset
        Dim rsdisp3 As ADODB.Recordset = New ADODB.Recordset
        Dim rsdisp4 As ADODB.Recordset = New ADODB.Recordset
        Dim rsdisp5 As ADODB.Recordset = New ADODB.Recordset
        Dim rsdisp6 As ADODB.Recordset = New ADODB.Recordset
        Dim rsdisp7 As ADODB.Recordset = New ADODB.Recordset
        ' The recordsets opened below from this group hold period sums for all products, one row
        ' per pno1. Inside the loop they are narrowed to the current product with Filter instead
        ' of being queried again.
        Dim noffrepr As ADODB.Recordset = New ADODB.Recordset
        Dim consfrepr As ADODB.Recordset = New ADODB.Recordset
        Dim salep As ADODB.Recordset = New ADODB.Recordset
        Dim consfrep As ADODB.Recordset = New ADODB.Recordset
        Dim excisionfrep As ADODB.Recordset = New ADODB.Recordset
        Dim excisionfrepr As ADODB.Recordset = New ADODB.Recordset
        Dim cdt As ADODB.Recordset = New ADODB.Recordset
        Dim noffrep As ADODB.Recordset = New ADODB.Recordset
        Dim rstemp As ADODB.Recordset = New ADODB.Recordset
        Dim clrs As ADODB.Recordset = New ADODB.Recordset
        Dim purpr As ADODB.Recordset = New ADODB.Recordset
        Dim salepr As ADODB.Recordset = New ADODB.Recordset
        Dim saleexpr As ADODB.Recordset = New ADODB.Recordset
        Dim toutretr As ADODB.Recordset = New ADODB.Recordset
        Dim othdx As ADODB.Recordset = New ADODB.Recordset
        Dim othdrx As ADODB.Recordset = New ADODB.Recordset
        Dim othdr As ADODB.Recordset = New ADODB.Recordset
        Dim breakdepr As ADODB.Recordset = New ADODB.Recordset
        Dim breakdep As ADODB.Recordset = New ADODB.Recordset
        Dim prodrsx As ADODB.Recordset = New ADODB.Recordset
        Dim prodrs As ADODB.Recordset = New ADODB.Recordset
        Dim saleexp As ADODB.Recordset = New ADODB.Recordset
        Dim purp As ADODB.Recordset = New ADODB.Recordset
        Dim toutret As ADODB.Recordset = New ADODB.Recordset
        Dim othd As ADODB.Recordset = New ADODB.Recordset
        Dim salefreerp As ADODB.Recordset = New ADODB.Recordset
        Dim othdrr As ADODB.Recordset = New ADODB.Recordset
        Dim frstdt As Date
        Dim lastdt As Date
        ' lastdate holds the current product's pno1, the key used by the per-product queries and
        ' by every Filter.
        Dim lastdate As Long
        Dim printlabel As Integer
        ' sr is the grid row being written. sr2 counts products in the current company for its
        ' TOTAL caption, and gtotsr counts products across all companies for the GRAND TOTAL
        ' caption.
        Dim sr As Integer
        Dim sr2 As Integer
        Dim gtotsr As Integer
        Dim mySql As String
        Dim statusMsg As String
        Dim lcompany As String
        Dim ncompany As String

        ' With letterformat 0 the form is shown, so the user sees the grid fill and gets progress
        ' updates. Any other value keeps the form hidden and skips the progress calls inside the
        ' loop.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' A System.Drawing Font cannot be changed in place, so a new bold font is built with the
        ' label's existing name and size.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, CSng(myform.Label3.Font.size), System.Drawing.FontStyle.Bold)
        myform.Text = "Breakage Expiry & Reconcilation Company Wise"
        ' The doubled ampersand shows as a single & on a label that treats & as a mnemonic prefix.
        ' The range is printed day first with two-digit years.
        myform.Label3.Text = "Sales Return && Stock Statement Company Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        ' Company accumulators start from zero here. They are zeroed again after every company
        ' subtotal.
        totqty = 0
        totdebqty = 0
        tobbroamt1 = 0
        tconsf = 0
        texcisionf = 0
        tnoff = 0
        nottobbroamt = 0
        nofree = 0
        consf = 0
        excisionf = 0
        tconsfr = 0
        tconsfrr = 0
        tnottobbroamt = 0
        norep = 0
        texcisionfr = 0
        totamt = 0
        totdebamt = 0
        otherrep = 0
        ttoutgrd = 0
        tobbroamt = 0
        toutgiven = 0

        ' Selects the products of the requested companies, each carrying its company name as
        ' COMPAN. Sorting by company name first keeps each company's products together, which the
        ' break test at the bottom of the loop relies on. Because grouping follows the name rather
        ' than the code, two codes sharing a name print as one block. Cursor type 3 is a static
        ' cursor, so RecordCount and AbsolutePosition are usable for the progress counter.
        mySql = "select product.*,PARTY.PNAME AS COMPAN from product LEFT JOIN PARTY ON PARTY.PCODE=PRODUCT.COMPANY where company IN (" & P_TCOM & ") order by PARTY.PNAME, pno1"
        prodrs = Nothing
        prodrs = New ADODB.Recordset
        prodrs.Open(mySql, cn, 3, -1)
        ' MoveFirst raises on an empty recordset, so every rewind in this method is guarded by a
        ' record count check.
        If prodrs.RecordCount > 0 Then
            prodrs.MoveFirst()
        End If

        frstdt = cdt1
        lastdt = cdt2
        Dim drange As Object
        drange = lastdt - frstdt

        Dim calfrstdt As Date
        calfrstdt = Format(cdt1.AddDays(-15), "dd/MM/yyyy")

        consrep = 0
        Dim y As Integer
        ' Titles go into slots 1 to 19, and y finishes at 19, which becomes the column count. Slot
        ' 0 stays empty because the loop below writes title c+1 into column c.
        Dim mTitles(50) As String
        y = 1
        mTitles(y) = "NO"
        y = y + 1
        mTitles(y) = "COMPANY / PRODUCT"
        y = y + 1
        mTitles(y) = "PACKING"
        y = y + 1
        mTitles(y) = "OP QTY"
        y = y + 1
        mTitles(y) = "OP AMT"
        y = y + 1
        mTitles(y) = "CR QTY(BR)"
        y = y + 1
        mTitles(y) = "CR QTY(EX)"
        y = y + 1
        mTitles(y) = "CREDIT AMT"
        y = y + 1
        mTitles(y) = "G.EX/BR QTY"
        y = y + 1
        mTitles(y) = "G.EX/BR AMT"
        y = y + 1
        mTitles(y) = "TOTAL QTY"
        y = y + 1
        mTitles(y) = "TOTAL AMT"
        y = y + 1
        mTitles(y) = "DEB QTY(BR)"
        y = y + 1
        mTitles(y) = "DEB QTY(EX)"
        y = y + 1
        mTitles(y) = "DEBIT AMT"
        y = y + 1
        mTitles(y) = "TOTAL QTY"
        y = y + 1
        mTitles(y) = "TOTAL AMT"
        y = y + 1
        mTitles(y) = "CL QTY"
        y = y + 1
        mTitles(y) = "CL AMT"
        ' The grid starts with three rows. Row 0 takes the titles and becomes the single fixed
        ' header row at the end.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(y)
        For sr = 1 To y Step 1
            myform.MSHFlexGrid1.set_TextMatrix(0, sr - 1, mTitles(sr))
        Next sr
        myform.MSHFlexGrid1.set_ColWidth(0, 900)
        myform.MSHFlexGrid1.set_ColWidth(1, 3000)
        myform.MSHFlexGrid1.set_ColWidth(2, 1300)
        myform.MSHFlexGrid1.set_ColWidth(3, 1200)
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)
        myform.MSHFlexGrid1.set_ColWidth(5, 1500)
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)
        myform.MSHFlexGrid1.set_ColWidth(7, 1500)
        myform.MSHFlexGrid1.set_ColWidth(8, 1500)
        myform.MSHFlexGrid1.set_ColWidth(9, 1500)
        myform.MSHFlexGrid1.set_ColWidth(10, 1500)
        myform.MSHFlexGrid1.set_ColWidth(11, 1500)
        myform.MSHFlexGrid1.set_ColWidth(12, 1500)
        myform.MSHFlexGrid1.set_ColWidth(13, 1500)
        myform.MSHFlexGrid1.set_ColWidth(14, 1500)
        myform.MSHFlexGrid1.set_ColWidth(15, 1500)
        myform.MSHFlexGrid1.set_ColWidth(16, 1500)
        myform.MSHFlexGrid1.set_ColWidth(17, 1200)
        myform.MSHFlexGrid1.set_ColWidth(18, 1500)
        ' Alignment 1 is left-centre, used for the number, name and packing columns. Alignment 7
        ' is right-centre, used for every numeric column. Each setting is applied to both ordinary
        ' and fixed cells, so headers line up with their figures.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(3, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(3, 7)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(4, 7)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(5, 7)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(6, 7)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(7, 7)
        myform.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(8, 7)
        myform.MSHFlexGrid1.set_ColAlignment(9, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(9, 7)
        myform.MSHFlexGrid1.set_ColAlignment(10, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(10, 7)
        myform.MSHFlexGrid1.set_ColAlignment(11, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(11, 7)
        myform.MSHFlexGrid1.set_ColAlignment(12, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(12, 7)
        myform.MSHFlexGrid1.set_ColAlignment(13, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(13, 7)
        myform.MSHFlexGrid1.set_ColAlignment(14, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(14, 7)
        myform.MSHFlexGrid1.set_ColAlignment(15, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(15, 7)
        myform.MSHFlexGrid1.set_ColAlignment(16, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(16, 7)
        myform.MSHFlexGrid1.set_ColAlignment(17, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(17, 7)
        myform.MSHFlexGrid1.set_ColAlignment(18, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(18, 7)
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        sr = sr + 1
        If prodrs.RecordCount > 0 Then
            prodrs.MoveFirst()
        End If

        ' sr restarts at 1, so the first company heading lands on row 2 and the first product on
        ' row 3, leaving row 1 blank under the titles.
        sr = 1

        ' Sums credit details with status B per product, giving the credit part of CR QTY(BR).
        ' Quantity includes free units, with a Null free quantity counted as 0 through iif and
        ' isnull. A detail row qualifies only when its header date falls between p_Dt1 and p_Dt2,
        ' both ends included as BETWEEN does.
        mySql = "select pno1,sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m4ss1,sum(amount) as m4ss2 " & _
                "from creditdetail WHERE creditno in (select credit.creditno from credit where creditdate between # " & p_Dt1 & "# and # " & _
                 p_Dt2 & "# ) and (status = 'B') group by pno1 order by pno1"
        noffrep = Nothing
        noffrep = New ADODB.Recordset
        noffrep.Open(mySql, cn, 3, -1)
        ' Same credit sums for status E. This query and the other E queries alias their columns
        ' m404ss1 and m404ss2, and the reading code below must use the alias belonging to the
        ' recordset it reads.
        mySql = "select pno1,sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m404ss1,sum(amount) as m404ss2 " & _
    "from creditdetail where creditno in (select credit.creditno from credit where creditdate between # " & p_Dt1 & "# and # " & _
    p_Dt2 & "# ) and (status = 'E') group by pno1 order by pno1"
        consfrep = Nothing
        consfrep = New ADODB.Recordset
        consfrep.Open(mySql, cn, 3, -1)
        ' Replacement-in sums for status B. They are added into CR QTY(BR) together with the
        ' credits.
        mySql = "select pno1,sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m4ss1,sum(amount) as m4ss2 " & _
     "from replaceindetail where creditno in (select replacein.creditno from replacein where creditdate between # " & p_Dt1 & "# and # " & _
     p_Dt2 & "# ) and (status = 'B') group by pno1 order by pno1"
        noffrepr = Nothing
        noffrepr = New ADODB.Recordset
        noffrepr.Open(mySql, cn, 3, -1)
        mySql = "select pno1,sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m404ss1,sum(amount) as m404ss2 " & _
    "from replaceindetail where creditno in (select replacein.creditno from replacein where creditdate between # " & p_Dt1 & "# and # " & _
    p_Dt2 & "# ) and (status = 'E') group by pno1 order by pno1"
        consfrepr = Nothing
        consfrepr = New ADODB.Recordset
        consfrepr.Open(mySql, cn, 3, -1)
        ' Sales-return details are tied to sale headers by creditno matching invno, so the sale
        ' invoice date decides whether a return falls in the period.
        mySql = "select pno1,sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m4ss1,sum(amount) as m4ss2 " & _
    "from salesreturndetail where creditno in (select sale.invno from sale where invdate between # " & p_Dt1 & "# and # " & _
    p_Dt2 & "# ) and (status = 'B') group by pno1 order by pno1"
        salep = Nothing
        salep = New ADODB.Recordset
        salep.Open(mySql, cn, 3, -1)
        mySql = "select pno1,sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m404ss1,sum(amount) as m404ss2 " & _
   "from salesreturndetail where creditno in (select sale.invno from sale where invdate between # " & p_Dt1 & "# and # " & _
   p_Dt2 & "# ) and (status = 'E') group by pno1 order by pno1"
        saleexp = Nothing
        saleexp = New ADODB.Recordset
        saleexp.Open(mySql, cn, 3, -1)
        ' Pack returns count only when their pack header has convert false. This query takes
        ' status B and the next one takes status E.
        mySql = "select pno1,sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m4ss1,sum(amount) as m4ss2 " & _
    "from packreturndetail where creditno in (select pack.invno from pack where (invdate between # " & p_Dt1 & "# and # " & _
    p_Dt2 & "# ) and convert=false) and (status = 'B') group by pno1 order by pno1"
        purp = Nothing
        purp = New ADODB.Recordset
        purp.Open(mySql, cn, 3, -1)
        mySql = "select pno1,sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m404ss1,sum(amount) as m404ss2 " & _
"from packreturndetail where creditno in (select pack.invno from pack where (invdate between # " & p_Dt1 & "# and # " & _
p_Dt2 & "# ) and convert=false) and (status = 'E') group by pno1 order by pno1"
        salefreerp = Nothing
        salefreerp = New ADODB.Recordset
        salefreerp.Open(mySql, cn, 3, -1)
        ' Transfer-out return sums: status B here feeds CR QTY(BR), and status E in the next query
        ' feeds CR QTY(EX).
        mySql = "select pno1,sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m4ss1,sum(amount) as m4ss2 " & _
     "from toutreturndetail where creditno in (select transferout.invno from transferout where invdate between # " & p_Dt1 & "# and # " & _
     p_Dt2 & "# ) and (status = 'B') group by pno1 order by pno1"
        toutret = Nothing
        toutret = New ADODB.Recordset
        toutret.Open(mySql, cn, 3, -1)
        mySql = "select pno1,sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m404ss1,sum(amount) as m404ss2 " & _
       "from toutreturndetail where creditno in (select transferout.invno from transferout where invdate between # " & p_Dt1 & "# and # " & _
       p_Dt2 & "# ) and (status = 'E') group by pno1 order by pno1"
        othd = Nothing
        othd = New ADODB.Recordset
        othd.Open(mySql, cn, 3, -1)
        ' Debit sums, status B here and status E next, aliased with the m13 and m4013 prefixes.
        ' Unlike every source above, these reduce closing stock.
        mySql = "select pno1,sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m13ss1,sum(amount) as m13ss2 " & _
    "from debitdetail where creditno in (select debit.creditno from debit where creditdate between # " & p_Dt1 & "# and # " & _
    p_Dt2 & "# ) and (status='B') group by pno1 order by pno1"
        othdr = Nothing
        othdr = New ADODB.Recordset
        othdr.Open(mySql, cn, 3, -1)
        mySql = "select pno1,sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m4013ss1,sum(amount) as m4013ss2 " & _
  "from debitdetail where creditno in (select debit.creditno from debit where creditdate between # " & p_Dt1 & "# and # " & _
  p_Dt2 & "# ) and (status='E') group by pno1 order by pno1"
        othdrr = Nothing
        othdrr = New ADODB.Recordset
        othdrr.Open(mySql, cn, 3, -1)
        ' Goods breakage ignores status. Its quantity adds freequantity, but its amount multiplies
        ' only the paid quantity by rate, so free units raise G.EX/BR QTY but not G.EX/BR AMT.
        ' Example: quantity 10, freequantity 2 and rate 5 give 12 and 50.
        mySql = "select pno1,sum(quantity+iif(isnull(freequantity),0,freequantity)) as m15ss1,sum(quantity*rate) as m15ss3 from breakagedetail where invno in (select breakage.invno from breakage where invdate between # " & p_Dt1 & "# and # " & _
p_Dt2 & "# ) group by pno1 order by pno1"
        breakdep = Nothing
        breakdep = New ADODB.Recordset
        breakdep.Open(mySql, cn, 3, -1)
        ' All period recordsets are rewound before the loop, each guarded against being empty.
        If noffrep.RecordCount > 0 Then
            noffrep.MoveFirst()
        End If
        If consfrep.RecordCount > 0 Then
            consfrep.MoveFirst()
        End If
        If noffrepr.RecordCount > 0 Then
            noffrepr.MoveFirst()
        End If
        If consfrepr.RecordCount > 0 Then
            consfrepr.MoveFirst()
        End If
        If salep.RecordCount > 0 Then
            salep.MoveFirst()
        End If
        If saleexp.RecordCount > 0 Then
            saleexp.MoveFirst()
        End If
        If purp.RecordCount > 0 Then
            purp.MoveFirst()
        End If
        If salefreerp.RecordCount > 0 Then
            salefreerp.MoveFirst()
        End If
        If toutret.RecordCount > 0 Then
            toutret.MoveFirst()
        End If
        If othd.RecordCount > 0 Then
            othd.MoveFirst()
        End If
        If othdr.RecordCount > 0 Then
            othdr.MoveFirst()
        End If
        If othdrr.RecordCount > 0 Then
            othdrr.MoveFirst()
        End If
        If breakdep.RecordCount > 0 Then
            breakdep.MoveFirst()
        End If
        If prodrs.RecordCount > 0 Then
            prodrs.MoveFirst()
        End If

        cob = 0
        ' The first yellow company heading uses the first product's company name. If no product
        ' matched, that field read fails and Resume Next skips it.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        sr = sr + 1
        myform.MSHFlexGrid1.set_TextMatrix(sr, 1, prodrs.Fields("COMPAN").Value)
        myform.MSHFlexGrid1.Row = sr
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        sr = sr + 1
        Dim nrecs2 As Long
        ' nrecs2 keeps the total product count so that the last product also triggers a progress
        ' check in fast mode.
        nrecs2 = prodrs.RecordCount
        ' In fast mode the grid stops repainting while rows are written. The cancel path inside
        ' the loop turns redraw back on before returning.
        If pmsUseFastMode Then
            myform.MSHFlexGrid1.Redraw = False
        End If
        Dim CntRec As Integer
        Do While Not prodrs.EOF
            If letterformat = 0 Then
                Dim counter As Integer
                ' AbsolutePosition is 1-based, so the first product opens the progress display
                ' through pmsSetProcess and later products update it through the handle kept in
                ' printlabel.
                counter = prodrs.AbsolutePosition
                Dim prog As Long = counter
                Dim stText As String = "Breakage Report Company Wise From : " & Format(cdt1, "dd/MM/yy") + " To " + Format(cdt2, "dd/MM/yy")
                If Val(prog) = 1 Then
                    printlabel = pmsSetProcess("Please Wait !!! Preparing Report.....", stText)
                Else
                    ' Without fast mode every product checks progress; in fast mode only every
                    ' 25th product and the last one do. Example: 60 products in fast mode check at
                    ' 25, 50 and 60. A True result from pmsProcessStatus is treated as a stop
                    ' request: the connection and progress display are closed and the method
                    ' returns, keeping the rows written so far.
                    If (Not pmsUseFastMode) OrElse (Val(prog) Mod 25 = 0) OrElse (Val(prog) = Val(nrecs2)) Then
                        If pmsProcessStatus(printlabel, "") Then
                            If pmsUseFastMode Then
                                myform.MSHFlexGrid1.Redraw = True
                            End If
                            cn.Close()
                            Call pmsCloseProcess(printlabel)
                            Exit Sub
                        End If
                    End If
                End If
                statusMsg = "Gathering Information....."
            End If
            ' Per-product figures restart here, while the company accumulators keep running until
            ' the next company break.
            clbqty = 0
            totqty = 0
            totdebqty = 0
            totamt = 0
            totdebamt = 0
            cob = 0
            clbamt = 0
            obqty = 0

            lastdate = prodrs.Fields("pno1").Value

            ' Str puts a leading space before a positive number, and the product number cell keeps
            ' that space.
            myform.MSHFlexGrid1.set_TextMatrix(sr, 0, Str(prodrs.Fields("pno1").Value))
            myform.MSHFlexGrid1.set_TextMatrix(sr, 1, prodrs.Fields("pname").Value)
            ' Packing prints as pack1 X pack2, with the leading space from Str trimmed off. For
            ' example, 10 and 15 give "10 X 15".
            myform.MSHFlexGrid1.set_TextMatrix(sr, 2, LTrim(RTrim(Str(prodrs.Fields("pack1").Value))) & " X " & LTrim(RTrim(Str(prodrs.Fields("pack2").Value))))

            ''''''''''''''''''''''''OP QTY & AMT CALCU

            mySql = "select sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m4ss1,sum(amount) as m4ss2 " & _
            "from creditdetail where creditno in (select credit.creditno from credit where creditdate < #" & Format(cdt1, "MM\/dd\/yyyy") & _
                 "#) and (status = 'B' or status = 'E') and pno1 = " & LTrim(Str(lastdate))
            ' Each opening query sums one source for this product over every date before cdt1,
            ' with statuses B and E together. The cut-off is written month first with escaped
            ' slashes, so the literal keeps "/" whatever the locale's date separator. There are
            ' seven such queries per product, so N products cost 7N round trips on top of the
            ' fixed ones.
            rsdisp1 = Nothing
            rsdisp1 = New ADODB.Recordset
            rsdisp1.Open(mySql, cn, 3, -1)

            mySql = "select sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m4ss1,sum(amount) as m4ss2 " & _
         "from replaceindetail where creditno in (select replacein.creditno from replacein where creditdate < #" & Format(cdt1, "MM\/dd\/yyyy") & _
              "#) and (status = 'B' or status = 'E') and pno1 = " & LTrim(Str(lastdate))
            rsdisp2 = Nothing
            rsdisp2 = New ADODB.Recordset
            rsdisp2.Open(mySql, cn, 3, -1)

            mySql = "select sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m4ss1,sum(amount) as m4ss2 " & _
           "from salesreturndetail where creditno in (select sale.invno from sale where invdate < #" & Format(cdt1, "MM\/dd\/yyyy") & _
                "#) and (status = 'B' or status = 'E') and pno1 = " & LTrim(Str(lastdate))
            rsdisp3 = Nothing
            rsdisp3 = New ADODB.Recordset
            rsdisp3.Open(mySql, cn, 3, -1)

            mySql = "select sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m4ss1,sum(amount) as m4ss2 " & _
               "from packreturndetail where creditno in (select pack.invno from pack where (invdate < #" & Format(cdt1, "MM\/dd\/yyyy") & _
                    "#) and convert=false) and (status = 'B' or status = 'E') and pno1 = " & LTrim(Str(lastdate))
            rsdisp4 = Nothing
            rsdisp4 = New ADODB.Recordset
            rsdisp4.Open(mySql, cn, 3, -1)

            mySql = "select sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m4ss1,sum(amount) as m4ss2 " & _
             "from toutreturndetail where creditno in (select transferout.invno from transferout where invdate < #" & Format(cdt1, "MM\/dd\/yyyy") & _
                  "#) and (status = 'B' or status = 'E') and pno1 = " & LTrim(Str(lastdate))
            rsdisp5 = Nothing
            rsdisp5 = New ADODB.Recordset
            rsdisp5.Open(mySql, cn, 3, -1)

            mySql = "select sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as m13ss1,sum(amount) as m13ss2 " & _
              "from debitdetail where creditno in (select debit.creditno from debit where creditdate < #" & Format(cdt1, "MM\/dd\/yyyy") & _
                   "#) and (status = 'B' or status = 'E') and pno1 = " & LTrim(Str(lastdate))
            rsdisp6 = Nothing
            rsdisp6 = New ADODB.Recordset
            rsdisp6.Open(mySql, cn, 3, -1)

            mySql = "select sum(quantity+iif(isnull(freequantity),0,freequantity)) as m15ss1,sum(quantity*rate) as m15ss3 from breakagedetail where invno in (select breakage.invno from breakage where invdate < #" & Format(cdt1, "MM\/dd\/yyyy") & _
     "#) and pno1 = " & LTrim(Str(lastdate))
            rsdisp7 = Nothing
            rsdisp7 = New ADODB.Recordset
            rsdisp7.Open(mySql, cn, 3, -1)

            ' Opening quantity adds credits, replacements-in, sales returns, pack returns,
            ' transfer-out returns and goods breakage, then subtracts debits. A source with no
            ' rows sums to Null and is skipped. Example: credits 10, no replacements, breakage 3
            ' and debits 4 give 9.
            If Not IsDBNull(rsdisp1.Fields("m4ss1").Value) Then
                obqty = obqty + rsdisp1.Fields("m4ss1").Value
            End If
            If Not IsDBNull(rsdisp2.Fields("m4ss1").Value) Then
                obqty = obqty + rsdisp2.Fields("m4ss1").Value
            End If
            If Not IsDBNull(rsdisp3.Fields("m4ss1").Value) Then
                obqty = obqty + rsdisp3.Fields("m4ss1").Value
            End If
            If Not IsDBNull(rsdisp4.Fields("m4ss1").Value) Then
                obqty = obqty + rsdisp4.Fields("m4ss1").Value
            End If
            If Not IsDBNull(rsdisp5.Fields("m4ss1").Value) Then
                obqty = obqty + rsdisp5.Fields("m4ss1").Value
            End If
            If Not IsDBNull(rsdisp7.Fields("m15ss1").Value) Then
                obqty = obqty + rsdisp7.Fields("m15ss1").Value
            End If
            If Not IsDBNull(rsdisp6.Fields("m13ss1").Value) Then
                obqty = obqty - rsdisp6.Fields("m13ss1").Value
            End If

            ' Opening amount uses the same sources and the same signs, with the breakage amount
            ' taken from the quantity times rate sum. The debit amount is subtracted partway
            ' through, which does not change the result.
            If Not IsDBNull(rsdisp1.Fields("m4ss2").Value) Then
                clbamt = clbamt + rsdisp1.Fields("m4ss2").Value
            End If
            If Not IsDBNull(rsdisp2.Fields("m4ss2").Value) Then
                clbamt = clbamt + rsdisp2.Fields("m4ss2").Value
            End If
            If Not IsDBNull(rsdisp3.Fields("m4ss2").Value) Then
                clbamt = clbamt + rsdisp3.Fields("m4ss2").Value
            End If

            If Not IsDBNull(rsdisp6.Fields("m13ss2").Value) Then
                clbamt = clbamt - rsdisp6.Fields("m13ss2").Value
            End If

            If Not IsDBNull(rsdisp4.Fields("m4ss2").Value) Then
                clbamt = clbamt + rsdisp4.Fields("m4ss2").Value
            End If
            If Not IsDBNull(rsdisp5.Fields("m4ss2").Value) Then
                clbamt = clbamt + rsdisp5.Fields("m4ss2").Value
            End If
            If Not IsDBNull(rsdisp7.Fields("m15ss3").Value) Then
                clbamt = clbamt + rsdisp7.Fields("m15ss3").Value
            End If
            ' Closing quantity starts from the opening figure, and the company's opening quantity
            ' subtotal grows by it.
            clbqty = clbqty + obqty
            tobbroamt = tobbroamt + obqty

            ' A whole number is written as is and a fraction is rounded to one decimal, so 12
            ' shows "12" and 2.5 shows "2.5". Every quantity cell below follows the same rule.
            If obqty <> Int(obqty) Then
                myform.MSHFlexGrid1.set_TextMatrix(sr, 3, Format(obqty, "########0.0"))
            Else
                myform.MSHFlexGrid1.set_TextMatrix(sr, 3, obqty)
            End If

            ' Opening amount always prints with two decimals, including 0.00.
            myform.MSHFlexGrid1.set_TextMatrix(sr, 4, Format(clbamt, "########0.00"))

            tobbroamt1 = tobbroamt1 + clbamt
            ' cob starts at the opening amount. Credits and goods breakage raise it, and debits
            ' lower it, before it is printed as CL AMT.
            cob = cob + clbamt

            ''''''''''''''CREDIT BREAKAGE
            nofreerep = 0
            consrepf = 0
            ' Filtering each period recordset on this pno1 leaves at most one row, because every
            ' period query groups by pno1. The cursor sits on that row, or at EOF when the product
            ' had no activity. The pno1 comparisons below repeat the filter's condition.
            For Each detail As ADODB.Recordset In {noffrep, noffrepr, toutret, salep, purp, consfrepr, consfrep, saleexp, salefreerp, othd, breakdep, othdr, othdrr}
                detail.Filter = "pno1 = " & LTrim(Str(lastdate))
            Next
            ' Status B quantities and amounts from credits, replacements-in, transfer-out returns,
            ' sales returns and pack returns are summed into nofreerep and consrepf.
            If (Not noffrep.EOF) And (noffrep.Fields("pno1").Value = lastdate) Then
                nofreerep = nofreerep + noffrep.Fields("m4ss1").Value
                consrepf = consrepf + noffrep.Fields("m4ss2").Value
                noffrep.MoveNext()
            End If

            If (Not noffrepr.EOF) And (noffrepr.Fields("pno1").Value = lastdate) Then
                nofreerep = nofreerep + noffrepr.Fields("m4ss1").Value
                consrepf = consrepf + noffrepr.Fields("m4ss2").Value
                noffrepr.MoveNext()
            End If

            If (Not toutret.EOF) And (toutret.Fields("pno1").Value = lastdate) Then
                nofreerep = nofreerep + toutret.Fields("m4ss1").Value
                consrepf = consrepf + toutret.Fields("m4ss2").Value
                toutret.MoveNext()
            End If

            If (Not salep.EOF) And (salep.Fields("pno1").Value = lastdate) Then
                nofreerep = nofreerep + salep.Fields("m4ss1").Value
                consrepf = consrepf + salep.Fields("m4ss2").Value
                salep.MoveNext()
            End If

            If (Not purp.EOF) And (purp.Fields("pno1").Value = lastdate) Then
                nofreerep = nofreerep + purp.Fields("m4ss1").Value
                consrepf = consrepf + purp.Fields("m4ss2").Value
                purp.MoveNext()
            End If

            ' A B quantity is shown and counted only when positive. It is then added to the
            ' closing quantity, the credit-side total and the company CR QTY(BR) subtotal. Zero or
            ' a net negative prints "0" and is left out. Example: credit 5 and replacement 2 show
            ' 7 and raise the closing quantity by 7.
            If nofreerep > 0 Then
                If nofreerep <> Int(nofreerep) Then
                    myform.MSHFlexGrid1.set_TextMatrix(sr, 5, Format(nofreerep, "########0.0"))
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(sr, 5, nofreerep)
                End If
                clbqty = clbqty + nofreerep
                totqty = totqty + nofreerep
                tnoff = tnoff + nofreerep
            Else
                myform.MSHFlexGrid1.set_TextMatrix(sr, 5, "0")
            End If

            ''''''''''''''CREDIT EXPIRY
            nofreerepr = 0
            consrepr = 0
            ' Status E quantities and amounts come from replacements-in, credits, sales returns,
            ' pack returns and transfer-out returns, each read through its m404 aliases.
            If (Not consfrepr.EOF) And (consfrepr.Fields("pno1").Value = lastdate) Then
                nofreerepr = nofreerepr + consfrepr.Fields("m404ss1").Value
                consrepr = consrepr + consfrepr.Fields("m404ss2").Value
                consfrepr.MoveNext()
            End If

            If (Not consfrep.EOF) And (consfrep.Fields("pno1").Value = lastdate) Then
                nofreerepr = nofreerepr + consfrep.Fields("m404ss1").Value
                consrepr = consrepr + consfrep.Fields("m404ss2").Value
                consfrep.MoveNext()
            End If

            If (Not saleexp.EOF) And (saleexp.Fields("pno1").Value = lastdate) Then
                nofreerepr = nofreerepr + saleexp.Fields("m404ss1").Value
                consrepr = consrepr + saleexp.Fields("m404ss2").Value
                saleexp.MoveNext()
            End If

            If (Not salefreerp.EOF) And (salefreerp.Fields("pno1").Value = lastdate) Then
                nofreerepr = nofreerepr + salefreerp.Fields("m404ss1").Value
                consrepr = consrepr + salefreerp.Fields("m404ss2").Value
                salefreerp.MoveNext()
            End If

            If (Not othd.EOF) And (othd.Fields("pno1").Value = lastdate) Then
                nofreerepr = nofreerepr + othd.Fields("m404ss1").Value
                consrepr = consrepr + othd.Fields("m404ss2").Value
                othd.MoveNext()
            End If

            ' The E quantity follows the same rule as B: only a positive total is shown in CR
            ' QTY(EX) and added to the closing quantity, the credit total and the company
            ' subtotal.
            If nofreerepr > 0 Then
                If nofreerepr <> Int(nofreerepr) Then
                    myform.MSHFlexGrid1.set_TextMatrix(sr, 6, Format(nofreerepr, "########0.0"))
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(sr, 6, nofreerepr)
                End If
                clbqty = clbqty + nofreerepr
                totqty = totqty + nofreerepr
                nottobbroamt = nottobbroamt + nofreerepr
            Else
                myform.MSHFlexGrid1.set_TextMatrix(sr, 6, "0")
            End If

            ' CREDIT AMT is the B amount plus the E amount, written when either is positive.
            ' Example: 100 and 40 give 140.00, which is also added to the product's total amount,
            ' the company subtotals and the closing amount.
            If consrepf > 0 Or consrepr > 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(sr, 7, Format(consrepf + consrepr, "########0.00"))
                totamt = totamt + consrepf + consrepr
                ttconsf = ttconsf + consrepf + consrepr
                tgrossamt = tgrossamt + consrepf + consrepr
                ttconsfrr = ttconsfrr + consrepf + consrepr
                cob = cob + consrepf + consrepr
            Else
                myform.MSHFlexGrid1.set_TextMatrix(sr, 7, "0.00")
            End If

            ''''''''''''''GOODS BREAKAGE
            nofreerep = 0
            nofreerepr = 0
            ' Goods breakage fills G.EX/BR QTY and G.EX/BR AMT, and both print "0" when the
            ' product has no breakage row. Quantity and amount are tested separately, and each is
            ' counted only when positive.
            If (Not breakdep.EOF) Then
                If (breakdep.Fields("pno1").Value = lastdate) Then
                    If (breakdep.Fields("m15ss1").Value > 0) Then
                        If Int(breakdep.Fields("m15ss1").Value) <> breakdep.Fields("m15ss1").Value Then
                            myform.MSHFlexGrid1.set_TextMatrix(sr, 8, Format(breakdep.Fields("m15ss1").Value, "########0.0"))
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(sr, 8, breakdep.Fields("m15ss1").Value)
                        End If

                        clbqty = clbqty + breakdep.Fields("m15ss1").Value
                        totqty = totqty + breakdep.Fields("m15ss1").Value
                        tnottobbroamt = tnottobbroamt + breakdep.Fields("m15ss1").Value
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(sr, 8, "0")
                    End If
                    nofreerep = breakdep.Fields("m15ss1").Value
                    If breakdep.Fields("m15ss3").Value > 0 Then
                        If Int(breakdep.Fields("m15ss1").Value) <> breakdep.Fields("m15ss1").Value Then
                            myform.MSHFlexGrid1.set_TextMatrix(sr, 9, Format(breakdep.Fields("m15ss3").Value, "########0.00"))
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(sr, 9, breakdep.Fields("m15ss3").Value)
                        End If

                        totamt = totamt + breakdep.Fields("m15ss3").Value
                        texcisionfr = texcisionfr + breakdep.Fields("m15ss3").Value
                        tgrossamt = tgrossamt + breakdep.Fields("m15ss3").Value
                        ttconsfrr = ttconsfrr + breakdep.Fields("m15ss3").Value
                        cob = cob + breakdep.Fields("m15ss3").Value
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(sr, 9, "0")
                    End If
                    nofreerepr = breakdep.Fields("m15ss3").Value
                    breakdep.MoveNext()
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(sr, 8, "0")
                    myform.MSHFlexGrid1.set_TextMatrix(sr, 9, "0")
                End If
            Else
                myform.MSHFlexGrid1.set_TextMatrix(sr, 8, "0")
                myform.MSHFlexGrid1.set_TextMatrix(sr, 9, "0")
            End If

            ' The credit-side TOTAL QTY and TOTAL AMT are written for every product, even when
            ' zero, always through the fixed formats.
            myform.MSHFlexGrid1.set_TextMatrix(sr, 10, Format(totqty, "########0.0"))
            myform.MSHFlexGrid1.set_TextMatrix(sr, 11, Format(totamt, "########0.00"))

            ''''''''''''''DEBIT
            nofreerep = 0
            nofreerepr = 0
            ' A positive DEB QTY(BR) lowers the closing quantity and adds to the product's debit
            ' quantity and the company subtotal. The debit amount is kept for DEBIT AMT whatever
            ' its sign.
            If (Not othdr.EOF) Then
                If (othdr.Fields("pno1").Value = lastdate) Then
                    If (othdr.Fields("m13ss1").Value > 0) Then
                        If Int(othdr.Fields("m13ss1").Value) <> othdr.Fields("m13ss1").Value Then
                            myform.MSHFlexGrid1.set_TextMatrix(sr, 12, Format(othdr.Fields("m13ss1").Value, "########0.0"))
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(sr, 12, othdr.Fields("m13ss1").Value)
                        End If

                        clbqty = clbqty - othdr.Fields("m13ss1").Value
                        totdebqty = totdebqty + othdr.Fields("m13ss1").Value
                        tnottobbroamtcr = tnottobbroamtcr + othdr.Fields("m13ss1").Value
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(sr, 12, "0")
                    End If
                    nofreerep = othdr.Fields("m13ss2").Value
                    othdr.MoveNext()
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(sr, 12, "0")
                End If
            Else
                myform.MSHFlexGrid1.set_TextMatrix(sr, 12, "0")
            End If
            ' Status E debits go through the same steps into DEB QTY(EX), keeping their amount in
            ' nofreerepr.
            If (Not othdrr.EOF) Then
                If (othdrr.Fields("pno1").Value = lastdate) Then
                    If (othdrr.Fields("m4013ss1").Value > 0) Then
                        If Int(othdrr.Fields("m4013ss1").Value) <> othdrr.Fields("m4013ss1").Value Then
                            myform.MSHFlexGrid1.set_TextMatrix(sr, 13, Format(othdrr.Fields("m4013ss1").Value, "########0.0"))
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(sr, 13, othdrr.Fields("m4013ss1").Value)
                        End If

                        clbqty = clbqty - othdrr.Fields("m4013ss1").Value
                        totdebqty = totdebqty + othdrr.Fields("m4013ss1").Value
                        texcisionfrcr = texcisionfrcr + othdrr.Fields("m4013ss1").Value
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(sr, 13, "0")
                    End If
                    nofreerepr = othdrr.Fields("m4013ss2").Value
                    othdrr.MoveNext()
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(sr, 13, "0")
                End If
            Else
                myform.MSHFlexGrid1.set_TextMatrix(sr, 13, "0")
            End If

            ' DEBIT AMT is the B debit amount plus the E debit amount, written when either is
            ' positive and subtracted from the closing amount. Example: a running closing amount
            ' of 240 with debits of 50 and 10 shows 60.00 and leaves 180.
            If (nofreerep > 0) Or (nofreerepr > 0) Then
                myform.MSHFlexGrid1.set_TextMatrix(sr, 14, Format(nofreerep + nofreerepr, "########0.00"))
                ttotcr = ttotcr + nofreerep + nofreerepr
                tdebamt = tdebamt + nofreerep + nofreerepr
                totdebamt = totdebamt + nofreerep + nofreerepr
                cob = cob - nofreerep - nofreerepr
            Else
                myform.MSHFlexGrid1.set_TextMatrix(sr, 14, "0.00")
            End If

            ' The debit totals print even when zero. The company subtotals for all three total
            ' columns advance here, with tnoffrr taking the credit-side quantity total.
            myform.MSHFlexGrid1.set_TextMatrix(sr, 15, Format(totdebqty, "########0.0"))
            myform.MSHFlexGrid1.set_TextMatrix(sr, 16, Format(totdebamt, "########0.00"))
            tnoffr = tnoffr + totdebqty
            tnoffrr = tnoffrr + totqty
            ttconsfr = ttconsfr + totdebamt

            ''''''''''''''CLOSING
            myform.MSHFlexGrid1.set_TextMatrix(sr, 17, Format(clbqty, "########0.0"))
            myform.MSHFlexGrid1.set_TextMatrix(sr, 18, Format(cob, "########0.00"))
            ttobbro = ttobbro + clbqty
            ttoutgrd = ttoutgrd + cob

            ' A new row is added and sr advanced, so the next write, product or subtotal, goes to
            ' a fresh line. sr2 counts product rows for the company's TOTAL caption.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            sr = sr + 1
            sr2 = sr2 + 1

            ' Per-product recordsets are closed only when open, then released before the next
            ' product reopens them. Checking State avoids calling Close on one whose Open failed.
            If Not IsNothing(rsdisp1) Then
                If rsdisp1.State = ADODB.ObjectStateEnum.adStateOpen Then
                    rsdisp1.Close()
                End If
                rsdisp1 = Nothing
            End If

            If Not IsNothing(rsdisp2) Then
                If rsdisp2.State = ADODB.ObjectStateEnum.adStateOpen Then
                    rsdisp2.Close()
                End If
                rsdisp2 = Nothing
            End If

            If Not IsNothing(rsdisp3) Then
                If rsdisp3.State = ADODB.ObjectStateEnum.adStateOpen Then
                    rsdisp3.Close()
                End If
                rsdisp3 = Nothing
            End If

            If Not IsNothing(rsdisp4) Then
                If rsdisp4.State = ADODB.ObjectStateEnum.adStateOpen Then
                    rsdisp4.Close()
                End If
                rsdisp4 = Nothing
            End If

            If Not IsNothing(rsdisp5) Then
                If rsdisp5.State = ADODB.ObjectStateEnum.adStateOpen Then
                    rsdisp5.Close()
                End If
                rsdisp5 = Nothing
            End If

            If Not IsNothing(rsdisp6) Then
                If rsdisp6.State = ADODB.ObjectStateEnum.adStateOpen Then
                    rsdisp6.Close()
                End If
                rsdisp6 = Nothing
            End If

            If Not IsNothing(rsdisp7) Then
                If rsdisp7.State = ADODB.ObjectStateEnum.adStateOpen Then
                    rsdisp7.Close()
                End If
                rsdisp7 = Nothing
            End If

            ' Breaks are found by comparing this product's company name with the next product's
            ' after MoveNext. After the last product lcompany becomes empty, so the last company
            ' always gets its subtotal.
            ncompany = prodrs.Fields("COMPAN").Value
            prodrs.MoveNext()
            If Not prodrs.EOF Then
                lcompany = prodrs.Fields("COMPAN").Value
            Else
                lcompany = ""
            End If
            CntRec = CntRec + 1
            ' CntRec was incremented just above, so the inner test always holds and every break
            ' writes a TOTAL row.
            If ncompany <> lcompany Then

                If CntRec > 0 Then

                    ' The subtotal goes on the empty row added after the last product. Each cell
                    ' is selected through Row and Col so Cellfontbold applies to it before its
                    ' text is set. The caption carries the company's product count, for example
                    ' "TOTAL : 4".
                    myform.MSHFlexGrid1.Row = sr
                    myform.MSHFlexGrid1.Col = 1
                    myform.MSHFlexGrid1.Cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(sr, 1, "TOTAL : " & Val(sr2))
                    gtotsr = gtotsr + sr2
                    sr2 = 0
                    myform.MSHFlexGrid1.Row = sr
                    myform.MSHFlexGrid1.Col = 3
                    myform.MSHFlexGrid1.Cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(sr, 3, Format(tobbroamt, "########0.0"))
                    ' Each company figure is added to its grand counterpart and then zeroed, which
                    ' keeps the grand totals equal to the sum of the company rows.
                    ttobbroamt = ttobbroamt + tobbroamt
                    tobbroamt = 0
                    myform.MSHFlexGrid1.Row = sr
                    myform.MSHFlexGrid1.Col = 4
                    myform.MSHFlexGrid1.Cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(sr, 4, Format(tobbroamt1, "########0.00"))
                    tttobbroamt1 = tttobbroamt1 + tobbroamt1
                    tobbroamt1 = 0

                    myform.MSHFlexGrid1.Row = sr
                    myform.MSHFlexGrid1.Col = 5
                    myform.MSHFlexGrid1.Cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(sr, 5, Format(tnoff, "########0.0"))
                    ttnoff = ttnoff + tnoff
                    tnoff = 0

                    myform.MSHFlexGrid1.Row = sr
                    myform.MSHFlexGrid1.Col = 6
                    myform.MSHFlexGrid1.Cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(sr, 6, Format(nottobbroamt, "########0.0"))
                    nntobbroamt = nntobbroamt + nottobbroamt
                    nottobbroamt = 0

                    myform.MSHFlexGrid1.Row = sr
                    myform.MSHFlexGrid1.Col = 7
                    myform.MSHFlexGrid1.Cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(sr, 7, Format(ttconsf, "########0.00"))
                    ttttconsf = ttttconsf + ttconsf
                    ttconsf = 0
                    myform.MSHFlexGrid1.Row = sr
                    myform.MSHFlexGrid1.Col = 8
                    myform.MSHFlexGrid1.Cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(sr, 8, Format(tnottobbroamt, "########0.0"))
                    tnntobbroamt = tnntobbroamt + tnottobbroamt
                    tnottobbroamt = 0

                    myform.MSHFlexGrid1.Row = sr
                    myform.MSHFlexGrid1.Col = 9
                    myform.MSHFlexGrid1.Cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(sr, 9, Format(texcisionfr, "########0.00"))
                    tttexcisionfr = tttexcisionfr + texcisionfr
                    texcisionfr = 0

                    myform.MSHFlexGrid1.Row = sr
                    myform.MSHFlexGrid1.Col = 10
                    myform.MSHFlexGrid1.Cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(sr, 10, Format(tnoffrr, "########0.0"))
                    tttnofffrr = tttnofffrr + tnoffrr
                    tnoffrr = 0

                    myform.MSHFlexGrid1.Row = sr
                    myform.MSHFlexGrid1.Col = 11
                    myform.MSHFlexGrid1.Cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(sr, 11, Format(ttconsfrr, "########0.00"))
                    ttttconsfrr = ttttconsfrr + ttconsfrr
                    ttconsfrr = 0

                    myform.MSHFlexGrid1.Row = sr
                    myform.MSHFlexGrid1.Col = 12
                    myform.MSHFlexGrid1.Cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(sr, 12, Format(tnottobbroamtcr, "########0.0"))
                    tnntobbroamtcr = tnntobbroamtcr + tnottobbroamtcr
                    tnottobbroamtcr = 0

                    myform.MSHFlexGrid1.Row = sr
                    myform.MSHFlexGrid1.Col = 13
                    myform.MSHFlexGrid1.Cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(sr, 13, Format(texcisionfrcr, "########0.0"))
                    ttttconsfrcr = ttttconsfrcr + texcisionfrcr
                    texcisionfrcr = 0

                    myform.MSHFlexGrid1.Row = sr
                    myform.MSHFlexGrid1.Col = 14
                    myform.MSHFlexGrid1.Cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(sr, 14, Format(ttotcr, "########0.00"))
                    tttotcr = tttotcr + ttotcr
                    ttotcr = 0

                    myform.MSHFlexGrid1.Row = sr
                    myform.MSHFlexGrid1.Col = 15
                    myform.MSHFlexGrid1.Cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(sr, 15, Format(tnoffr, "########0.0"))
                    ttnoffr = ttnoffr + tnoffr
                    tnoffr = 0
                    myform.MSHFlexGrid1.Row = sr
                    myform.MSHFlexGrid1.Col = 16
                    myform.MSHFlexGrid1.Cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(sr, 16, Format(ttconsfr, "########0.00"))
                    ttttconsfr = ttttconsfr + ttconsfr
                    ttconsfr = 0

                    myform.MSHFlexGrid1.Row = sr
                    myform.MSHFlexGrid1.Col = 17
                    myform.MSHFlexGrid1.Cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(sr, 17, Format(ttobbro, "########0.0"))
                    tttobbro = tttobbro + ttobbro
                    ttobbro = 0
                    myform.MSHFlexGrid1.Row = sr
                    myform.MSHFlexGrid1.Col = 18
                    myform.MSHFlexGrid1.Cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(sr, 18, Format(ttoutgrd, "########0.00"))
                    tttoutgrd = tttoutgrd + ttoutgrd
                    ttoutgrd = 0
                End If
                ' After a break every company accumulator and the product counter restart from
                ' zero for the next company.
                CntRec = 0
                tobbroamt = 0
                tobbroamt1 = 0
                tnoff = 0
                nottobbroamt = 0
                ttconsf = 0
                tnottobbroamt = 0
                texcisionfr = 0
                tnoffrr = 0
                ttconsfrr = 0
                tnottobbroamtcr = 0
                texcisionfrcr = 0
                ttotcr = 0
                tnoffr = 0
                ttconsfr = 0
                ttobbro = 0
                ttoutgrd = 0
                ' When products remain, the next row gets the next company's name in yellow. When
                ' none remain, no heading is written.
                If Not prodrs.EOF Then
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    sr = sr + 1
                    myform.MSHFlexGrid1.Row = sr
                    myform.MSHFlexGrid1.Col = 1
                    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(sr, 1, prodrs.Fields("COMPAN").Value)
                Else
                    lcompany = ""
                End If
                ' This extra row puts the next product below the new heading. At the end of the
                ' list it leaves one blank row before the grand total.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                sr = sr + 1
            End If
        Loop
        ' The GRAND TOTAL row shows the overall product count and every grand accumulator. Its
        ' cells are coloured yellow like the company headings rather than set bold.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        sr = sr + 1

        myform.MSHFlexGrid1.Row = sr
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(sr, 1, "GRAND TOTAL : " & Val(gtotsr))

        myform.MSHFlexGrid1.Row = sr
        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(sr, 3, Format(ttobbroamt, "########0.0"))
        myform.MSHFlexGrid1.Row = sr
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(sr, 4, Format(tttobbroamt1, "########0.00"))

        myform.MSHFlexGrid1.Row = sr
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(sr, 5, Format(ttnoff, "########0.0"))

        myform.MSHFlexGrid1.Row = sr
        myform.MSHFlexGrid1.Col = 6
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(sr, 6, Format(nntobbroamt, "########0.0"))

        myform.MSHFlexGrid1.Row = sr
        myform.MSHFlexGrid1.Col = 7
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(sr, 7, Format(ttttconsf, "########0.00"))

        myform.MSHFlexGrid1.Row = sr
        myform.MSHFlexGrid1.Col = 8
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(sr, 8, Format(tnntobbroamt, "########0.0"))

        myform.MSHFlexGrid1.Row = sr
        myform.MSHFlexGrid1.Col = 9
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(sr, 9, Format(tttexcisionfr, "########0.00"))

        myform.MSHFlexGrid1.Row = sr
        myform.MSHFlexGrid1.Col = 10
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(sr, 10, Format(tttnofffrr, "########0.0"))

        myform.MSHFlexGrid1.Row = sr
        myform.MSHFlexGrid1.Col = 11
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(sr, 11, Format(ttttconsfrr, "########0.00"))

        myform.MSHFlexGrid1.Row = sr
        myform.MSHFlexGrid1.Col = 12
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(sr, 12, Format(tnntobbroamtcr, "########0.0"))

        myform.MSHFlexGrid1.Row = sr
        myform.MSHFlexGrid1.Col = 13
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(sr, 13, Format(ttttconsfrcr, "########0.0"))

        myform.MSHFlexGrid1.Row = sr
        myform.MSHFlexGrid1.Col = 14
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(sr, 14, Format(tttotcr, "########0.00"))

        myform.MSHFlexGrid1.Row = sr
        myform.MSHFlexGrid1.Col = 15
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(sr, 15, Format(ttnoffr, "########0.0"))

        myform.MSHFlexGrid1.Row = sr
        myform.MSHFlexGrid1.Col = 16
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(sr, 16, Format(ttttconsfr, "########0.00"))

        myform.MSHFlexGrid1.Row = sr
        myform.MSHFlexGrid1.Col = 17
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(sr, 17, Format(tttobbro, "########0.0"))

        myform.MSHFlexGrid1.Row = sr
        myform.MSHFlexGrid1.Col = 18
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(sr, 18, Format(tttoutgrd, "########0.00"))
        ' The grid always kept one spare row past the last written line, and that row is removed
        ' here; sr follows.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows - 1
        sr = sr - 1

        ' Closes the progress display opened for the first product.
        Call pmsCloseProcess(printlabel)
        ' With one fixed row, the title row stays in place while the data scrolls.
        myform.MSHFlexGrid1.fixedRows = 1
        ' The usage log receives the window title and the first 200 characters of the caption,
        ' which carries the date range.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        ' Every read is finished before the shared connection is closed here.
        cn.Close()

        ' All recordset references are dropped and a collection is forced, so the COM recordset
        ' wrappers can be finalized soon rather than at some later collection.
        rsdisp1 = Nothing
        rsdisp2 = Nothing
        rsdisp3 = Nothing
        rsdisp4 = Nothing
        rsdisp5 = Nothing
        rsdisp6 = Nothing
        rsdisp7 = Nothing
        noffrepr = Nothing
        consfrepr = Nothing
        salep = Nothing
        consfrep = Nothing
        excisionfrep = Nothing
        excisionfrepr = Nothing
        cdt = Nothing
        noffrep = Nothing
        rstemp = Nothing
        clrs = Nothing
        purpr = Nothing
        salepr = Nothing
        saleexpr = Nothing
        toutretr = Nothing
        othdx = Nothing
        othdrx = Nothing
        othdr = Nothing
        breakdepr = Nothing
        breakdep = Nothing
        prodrsx = Nothing
        prodrs = Nothing
        saleexp = Nothing
        purp = Nothing
        toutret = Nothing
        othd = Nothing
        salefreerp = Nothing
        othdrr = Nothing
        GC.Collect()
    End Sub
End Class
