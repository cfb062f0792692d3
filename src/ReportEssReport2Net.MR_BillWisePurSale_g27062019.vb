Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Fills myform.MSHFlexGrid1 with two sections. The first is a purchase section: a header row,
    ''' then for each selected bill a party-name row and a "Bill No" row, followed by one row per
    ''' purchase detail line. Each line row has a rate/amount column pair for every tax account
    ''' found, a TAX total and a TOTAL AMT, and a grand total row closes the section. The second
    ''' section covers sales: for every purchased product and batch, it lists later sales with a
    ''' running closing quantity. srate1 True shows each sale's stored amount; False values the sold
    ''' quantity at the purchase rate.
    ''' </summary>
    Public Sub MR_BillWisePurSale_g27062019(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal Compnm As String, billnum As String, srate1 As Boolean, ByRef LoginOperator As Object, Optional ByRef RptMenuPath As String = "", Optional ByRef RptLegend As String = "")
        ' A failing query, a missing field or a bad conversion only skips the statement. The
        ' report then carries on with whatever values the variables already hold, rather than
        ' stopping partway.
        On Error Resume Next
        ' These are all late-bound Objects that start as Nothing. That is why the running totals
        ' further down are wrapped in Val before each addition, e.g. TotPurQty = Val(TotPurQty) +
        ' Val(pqty).
        Dim sql, prepstr, Col, tCol, colcount, i, LastRow As Object
        Dim MaxRow, CallCount, ProcessCount, ProcessStep, msg1, msg2, sqlls As Object
        Dim prevsn, strcount, ItemCount, FirstItemRow, DCol, TotPurQty, AmtCol, TotPurAmt As Object
        Dim GstAmt2, GstAmt0, GstAmt1, GstAmt4, GstAmtOther As Object
        Dim p_SumPurQty, CurrentTotalAmt, ActualDiscAmt, TotalTax, TaxName, CurrentQty, FreeQty, PurchaseRate, CurrentDiscPer As Object
        Dim mrp1, MRP, ExciseCst, FreeValue, ActRate, ActRate1, PurchaseRate1 As Object
        Dim CurrentTax, TaxOnAmt, AddTax, TotalTaxPerAmount, FirstTax, TaxableAmt, LineTax As Object
        Dim TaxSur, AfterBefore, TaxonRate, TaxOnFree, CalculateOn, LessPerOnAmount As Object
        Dim Amt, GrpAmt, PostDisc, AddDisc, Amt1, GrpAmt1, SurTax, TotalSur, TaxInQty, TaxCount As Object
        Dim GstTot0, GstTot1, GstTot2, GstTot4 As Object
        Dim TaxColNo, TaxIdx, GrandTax, LastItemRow As Object
        Dim SaleCount, SaleQty, SaleAmt, ClQtyTot, ClAmtTot, PurQty, PurRate, BalQty, ClQty, PurDate As Object

        ' The report opens its own connection from constring. The connection is closed at the end
        ' of the Sub, and also on the early exit after the progress check.
        Dim mycon As New ADODB.Connection
        mycon.Open(constring)

        ' Roles of the recordsets used below: rs3 holds the purchase detail lines, rs4 every tax
        ' plan, rs2 a filtered clone of rs4, rs8 the tax accounts that become column pairs, rs9
        ' party names, and rs6 the later sales for one item.
        Dim rs As New ADODB.Recordset
        Dim rs1 As New ADODB.Recordset
        Dim rs2 As New ADODB.Recordset
        Dim rs3 As New ADODB.Recordset
        Dim rs4 As New ADODB.Recordset
        Dim rs5 As New ADODB.Recordset
        Dim rs6 As New ADODB.Recordset
        Dim rs7 As New ADODB.Recordset
        Dim rs8 As New ADODB.Recordset
        Dim rs9 As New ADODB.Recordset
        Dim RecCount, ArrCount, ProcessNo, rowcount As Integer
        Dim grstate As String = ""
        Dim Isfirst As Boolean
        Dim k As Integer
        ' TaxAmtArr holds the current line's tax per account, TaxTotalArr the grand totals, and
        ' TaxRateArr each account's percent. All three are indexed from 1 in the same order as the
        ' rs8 rows, and they are resized once rs8 is known.
        Dim NewGroupTotalOf(5) As String
        Dim BillList As New ArrayList
        Dim TaxAmtArr(5) As Double
        Dim TaxTotalArr(5) As Double
        Dim TaxRateArr(5) As Double
        Dim jrs As New ADODB.Recordset
        Dim ProdAmt() As Double
        Dim SchemeFound As Boolean
        ' Turns the caller's bill list into a text that can be placed straight inside the IN (...)
        ' clauses of the queries below.
        Dim BillNos As String = BillNumberList(billnum)

        ' jrs holds one row with the count of taxplanstructure records. GST-type buckets are added
        ' further down only when this count is above zero.
        sql = "select count(structurename) as mr from taxplanstructure"
        If jrs.State = 1 Then jrs.Close()
        ' In ADO, cursor type 3 is a static cursor and -1 is an unspecified lock. A static cursor
        ' is what makes RecordCount and MoveFirst usable on the recordsets opened this way.
        jrs.Open(sql, mycon, 3, -1)

        Isfirst = False
        With myform
            .Label3.Font = New Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)
            .Text = "Bill Wise Purchase And Sale Report"
            ' The title shows the range as dd/MM/yy, taken from the Date parameters rather than
            ' from the month-first strings used in the SQL.
            .Label3.Text = "Bill Wise Purchase And Sale Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            ' The form is shown before any rows are added, so the grid visibly fills in while the
            ' report is built.
            myform.Show()

            prepstr = ""
            ' Finds the tax accounts (applicablefor=2, accounttype=20) whose tax name appears as
            ' taxper on any detail line of the selected bills. Their party codes decide which tax
            ' columns appear.
            sql = "select distinct party.* " _
            & "from (taxplan left join party on taxplan.account=party.pcode)left join purchasedetail on taxplan.taxname=purchasedetail.taxper " _
            & " where applicablefor=2 and accounttype=20 and purchasedetail.sno in(" & BillNos & ") order by pcode"

            rs8 = Nothing
            rs8 = New ADODB.Recordset
            rs8.Open(sql, mycon, 3, -1)
            ' State 1 is open. The codes are joined without quotes, e.g. codes 31 and 45 give
            ' "31,45", for the IN list of the next tax query.
            If rs8.State = 1 Then
                If rs8.RecordCount > 0 Then
                    Do While Not rs8.EOF
                        If prepstr = "" Then
                            prepstr = CStr(rs8.Fields("pcode").Value)
                        Else
                            prepstr = prepstr & "," & CStr(rs8.Fields("pcode").Value)
                        End If
                        rs8.MoveNext()
                    Loop
                End If
                rs8.Close()
            End If

            ' The grid starts with 3 rows and 4 columns. Row 0 is the fixed header, row 1 stays
            ' blank, and the purchase rows start at row 2.
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 3
            .MSHFlexGrid1.set_Cols(4)

            .MSHFlexGrid1.fixedrows = 1             ''''''''''''''' FIXED ROWS '''''''''''''''''''''''''''''''''''
            ''''''''''''''' FOR PNO '''''''''''''''''''''''''''''''''''''''''''''
            .MSHFlexGrid1.set_TextMatrix(0, 0, "PNO")
            .MSHFlexGrid1.set_ColWidth(0, 1200)
            ' In MSHFlexGrid, alignment 1 is left-centre and 7 is right-centre. Text columns use 1
            ' and numeric columns use 7.
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

            ''''''''''''''' FOR PNAME '''''''''''''''''''''''''''''''''''''''''''''
            .MSHFlexGrid1.set_TextMatrix(0, 1, "PRODUCT NAME")
            .MSHFlexGrid1.set_ColWidth(1, 3600)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)

            ' Col is a column index only while the headers are being built. From the report loop
            ' onward the same variable holds a row index.
            Col = 1
            ''''''''''''''' FOR BATCH '''''''''''''''''''''''''''''''''''''''''''''
            Col = Col + 1
            ' The heading of the batch column comes from BatchName, so it follows the company's
            ' own term for it.
            .MSHFlexGrid1.set_TextMatrix(0, Col, BatchName(constring))
            .MSHFlexGrid1.set_ColWidth(Col, 2200)
            .MSHFlexGrid1.set_ColAlignment(Col, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(Col, 1)
            ''''''''''''''' FOR HSN '''''''''''''''''''''''''''''''''''''''''''''
            Col = Col + 1
            ' Column 3 is headed HSN, and each line row fills it from the product's Prodpack
            ' field.
            .MSHFlexGrid1.set_TextMatrix(0, Col, "HSN")
            .MSHFlexGrid1.set_ColWidth(Col, 1100)
            .MSHFlexGrid1.set_ColAlignment(Col, 7)                                  ''''''''''''''''Column Alignment '''''''''''''''''''
            .MSHFlexGrid1.set_ColAlignmentFixed(Col, 7)
            Col = Col + 1
            ''''''''''''''' FOR QTY  '''''''''''''''''''''''''''''''''''''''''''''
            .MSHFlexGrid1.set_Cols(Col + 1)
            .MSHFlexGrid1.set_TextMatrix(0, Col, "QTY")
            .MSHFlexGrid1.set_ColWidth(Col, 1200)
            .MSHFlexGrid1.set_ColAlignment(Col, 7)                                  ''''''''''''''''Column Alignment '''''''''''''''''''
            .MSHFlexGrid1.set_ColAlignmentFixed(Col, 7)
            Col = Col + 1
            ''''''''''''''' FOR PURCHASE RATE '''''''''''''''''''''''''''''''''''''''''''''
            .MSHFlexGrid1.set_Cols(Col + 1)
            .MSHFlexGrid1.set_TextMatrix(0, Col, "PUR RATE")
            .MSHFlexGrid1.set_ColWidth(Col, 1200)
            .MSHFlexGrid1.set_ColAlignment(Col, 7)                                  ''''''''''''''''Column Alignment '''''''''''''''''''
            .MSHFlexGrid1.set_ColAlignmentFixed(Col, 7)
            Col = Col + 1

            ''''''''''''''' FOR PURCHASE AMOUNT '''''''''''''''''''''''''''''''''''''''''''''
            .MSHFlexGrid1.set_Cols(Col + 1)
            .MSHFlexGrid1.set_TextMatrix(0, Col, "PUR AMT")
            .MSHFlexGrid1.set_ColWidth(Col, 1400)
            .MSHFlexGrid1.set_ColAlignment(Col, 7)                                  ''''''''''''''''Column Alignment '''''''''''''''''''
            .MSHFlexGrid1.set_ColAlignmentFixed(Col, 7)
            ' tCol is the first tax column. With PNO to PUR AMT in columns 0 to 6, this gives 7.
            tCol = Col + 1

            rs8 = Nothing
            rs8 = New ADODB.Recordset
            ''''''''''''''''''''''' LOOP FOR GST RATE NUMBER '''''''''''''''''''''
            sql = "select distinct taxplan.percent,party.* " _
            & "from taxplan left join party on taxplan.account=party.pcode " _
            & " where applicablefor=2 and accounttype=20 and party.pcode in(" & prepstr & ") order by pcode"
            rs8.Open(sql, mycon, 3, -1)

            ' The arrays are sized to the rs8 row count, so indices 1 to colcount are valid and
            ' index 0 is never used. For example, 2 rows give ReDim (2), which allows indices 0 to
            ' 2.
            colcount = Val(rs8.RecordCount)
            ReDim TaxAmtArr(colcount)
            ReDim TaxTotalArr(colcount)
            ReDim TaxRateArr(colcount)

            i = 1
            ' Each rs8 row adds two columns: a TAX% column that each line fills with that
            ' account's rate, and an amount column headed with the account's name. If rs8 did not
            ' open, the State check means no tax columns are added.
            Do While rs8.State = ADODB.ObjectStateEnum.adStateOpen AndAlso Not rs8.EOF
                Col = Col + 1
                .MSHFlexGrid1.set_Cols(Col + 1)
                .MSHFlexGrid1.set_TextMatrix(0, Col, "TAX%")
                .MSHFlexGrid1.set_ColWidth(Col, 1000)
                .MSHFlexGrid1.set_ColAlignment(Col, 7)                                  ''''''''''''''''Column Alignment '''''''''''''''''''
                .MSHFlexGrid1.set_ColAlignmentFixed(Col, 7)
                TaxRateArr(i) = rs8.Fields("percent").Value

                i = i + 1
                Col = Col + 1
                .MSHFlexGrid1.set_Cols(Col + 1)
                .MSHFlexGrid1.set_TextMatrix(0, Col, rs8.Fields("pname").Value)
                .MSHFlexGrid1.set_ColWidth(Col, 1400)
                .MSHFlexGrid1.set_ColAlignment(Col, 7)
                .MSHFlexGrid1.set_ColAlignmentFixed(Col, 7)
                rs8.MoveNext()
            Loop
            ' LastRow holds a column index: the last tax amount column. For example, two tax rows
            ' give columns 7 to 10 and LastRow 10. With no tax rows it stays at 6, so the tax-pair
            ' loops below run zero times.
            LastRow = Col

            ''''''''''''''' FOR TOTAL TAX AMNT '''''''''''''''''''''''''''''''''''''''''''''
            Col = Col + 1
            ' TAX always sits at LastRow + 1 and TOTAL AMT at LastRow + 2. Rows and totals are
            ' written to those positions through k + 1 and k + 2.
            .MSHFlexGrid1.set_Cols(Col + 1)
            .MSHFlexGrid1.set_TextMatrix(0, Col, "TAX")
            .MSHFlexGrid1.set_ColWidth(Col, 1500)
            .MSHFlexGrid1.set_ColAlignment(Col, 7)                                  ''''''''''''''''Column Alignment '''''''''''''''''''
            .MSHFlexGrid1.set_ColAlignmentFixed(Col, 7)

            ''''''''''''''' FOR TOTAL AMOUNT '''''''''''''''''''''''''''''''''''''''''''''
            Col = Col + 1
            .MSHFlexGrid1.set_Cols(Col + 1)
            .MSHFlexGrid1.set_TextMatrix(0, Col, "TOTAL AMT")
            .MSHFlexGrid1.set_ColWidth(Col, 1500)
            .MSHFlexGrid1.set_ColAlignment(Col, 7)                                  ''''''''''''''''Column Alignment '''''''''''''''''''
            .MSHFlexGrid1.set_ColAlignmentFixed(Col, 7)

            ReDim ProdAmt(ArrCount)
            MaxRow = 1000
            ' CallCount and ProcessCount are locals that start as Nothing, so ProcessStep is 1 on
            ' every call and a progress window is opened each time.
            CallCount = CallCount + 1
            ProcessCount = ProcessCount + 1
            ProcessStep = ProcessCount
            msg1 = "Daily Product Report From - " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            If Val(ProcessStep) = 1 Then
                ProcessNo = pmsSetProcess("Please Wait !!! Preparing Report.....", CStr(msg1))
            End If
            msg2 = "Gathering Information....."

            ' Loads every tax plan with its account's name and GSTTYPE, ordered by orderby. Each
            ' line filters this set by tax name, and the order matters: later plans can use tax
            ' already computed by earlier ones.
            sqlls = "select distinct taxplan.*,party.pname as tx, taxplanstructure.GSTTYPE from (taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo" _
                & " order by orderby"
            rs4 = New ADODB.Recordset
            rs4.Open(sqlls, mycon, 3, -1)

            rs9 = Nothing
            rs9 = New ADODB.Recordset
            ' rs9 lists every party. It is filtered to a tax plan's account so that the name can
            ' be compared with the rs8 column accounts.
            sql = "select Pname,pcode from party "
            rs9.Open(sql, mycon, 3, -1)

            ' Returns one row per detail line of the selected bills within the range. pqty is
            ' billed plus free plus replacement quantity, with nulls taken as 0. Ordering by date,
            ' numeric bill number and product name keeps each bill's lines together, which the
            ' header logic below depends on.
            sql = "select 'PUR' as doctype,Purchase.sno,sdate,invno,invdate,Purchase.pcode as pcodee,gross,purchase.total,kotamt,proddis,frieght" _
            & ",remarks,roundedoff,iif(isnull(Purchase.type),'PUR',Purchase.type) as type,cashdiscountamount,exciseamt,otheradj,noitem,PurchaseType.PurchaseType" _
            & ",iif(purchase.invoicetype=1  , 'CASH' , 'CREDIT')  as invtype,party.pcode,party.pname,party.address1,party.city,party.bstno,party.cstno" _
            & ",party.dlno, Party.STATECODE,StateMaster.StateName,purchasedetail.batchno,(purchasedetail.Qtybilled+iif(isnull(purchasedetail.qtyfree),0,purchasedetail.qtyfree)+iif(isnull(purchasedetail.qtyrepl),0,purchasedetail.qtyrepl))" _
            & " as pqty,purchasedetail.purchaserate,purchasedetail.total as total2,purchasedetail.excisecstamt,purchasedetail.taxper" _
            & ",purchasedetail.qtyfree,purchasedetail.discountper,purchasedetail.orgmrp,purchasedetail.mrp,purchasedetail.Excise" _
            & ",purchasedetail.CstSuffered,purchasedetail.actualrate,purchasedetail.batchtoprint,purchasedetail.discountamount" _
            & ",PRODUCT.PNO1,PRODUCT.PNAME as product,Product.prodpack,Purchase.sno as sno5 from ((((purchase left Join Purchasedetail" _
            & " on purchase.sno=purchasedetail.sno)left join product on purchasedetail.pno1=product.pno1) left Join PurchaseType on Purchase.PurType = PurchaseType.sno)" _
            & "left join party on purchase.pcode=party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode" _
            & " where (PURCHASE.SDATE between #" & p_Dt1 & "# and #" & p_Dt2 & "# )  and  Purchase.sno in (" & BillNos & ")  " _
            & " order by purchase.sdate,val(purchase.sno),Product.pname"

            rs3 = Nothing
            rs3 = New ADODB.Recordset
            rs3.Open(sql, mycon, 3, -1)
            RecCount = rs3.RecordCount

            ' When pmsProcessStatus returns True for this process, the progress window and the
            ' connection are closed and the grid keeps only its headers.
            If pmsProcessStatus(ProcessNo, "") Then
                Call pmsCloseProcess(ProcessNo)
                mycon.Close()
                Exit Sub
            End If

            ' From here Col is the grid row being written. It starts at row 2, below the blank row
            ' 1.
            Col = 2
            rowcount = 0
            prevsn = ""
            strcount = ""
            BillList.Clear()
            ItemCount = 0

            If RecCount > 0 Then
                Do While Not rs3.EOF
                    ' A new bill number starts a block. The party name goes on the current row,
                    ' then a "Bill No: … Dated: …" row is added. For example, with 3 rows the name
                    ' goes in row 2, the bill line in row 3, and the items start at row 4.
                    If prevsn <> CStr(rs3.Fields("sno").Value) Then
                        .MSHFlexGrid1.row = Col
                        .MSHFlexGrid1.col = 1
                        .MSHFlexGrid1.cellbackcolor = Color.Yellow
                        .MSHFlexGrid1.set_TextMatrix(Col, 1, rs3.Fields("pname").Value)
                        ' This pattern appends a row and points Col at it: Col takes the old row
                        ' count, which is the index of the row about to be added.
                        Col = .MSHFlexGrid1.rows
                        .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
                        .MSHFlexGrid1.row = Col
                        .MSHFlexGrid1.col = 1
                        .MSHFlexGrid1.cellbackcolor = Color.Yellow
                        .MSHFlexGrid1.set_TextMatrix(Col, 1, "Bill No:" & rs3.Fields("sno").Value & " Dated:" & rs3.Fields("sdate").Value)
                        Col = .MSHFlexGrid1.rows
                        .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
                        ' FirstItemRow is set only for the first bill. The sale section scans
                        ' every row from there down, including later bills' header rows.
                        If prevsn = "" Then FirstItemRow = Col
                    End If
                    prevsn = CStr(rs3.Fields("sno").Value)
                    DCol = 0
                    .MSHFlexGrid1.set_TextMatrix(Col, DCol, rs3.Fields("pno1").Value)
                    DCol = DCol + 1
                    .MSHFlexGrid1.set_TextMatrix(Col, DCol, rs3.Fields("product").Value)
                    DCol = DCol + 1
                    .MSHFlexGrid1.set_TextMatrix(Col, DCol, rs3.Fields("batchno").Value)
                    DCol = DCol + 1
                    ' Column 3 (HSN) is filled from Prodpack.
                    .MSHFlexGrid1.set_TextMatrix(Col, DCol, rs3.Fields("Prodpack").Value)
                    DCol = DCol + 1
                    .MSHFlexGrid1.set_TextMatrix(Col, DCol, rs3.Fields("pqty").Value)
                    TotPurQty = Val(TotPurQty) + Val(rs3.Fields("pqty").Value)
                    DCol = DCol + 1
                    .MSHFlexGrid1.set_TextMatrix(Col, DCol, Format(rs3.Fields("purchaserate").Value, "########0.00"))
                    DCol = DCol + 1
                    ' AmtCol is 6, the PUR AMT column. The totals row reads this column back when
                    ' it works out its final total.
                    AmtCol = DCol
                    .MSHFlexGrid1.set_TextMatrix(Col, DCol, Format(rs3.Fields("total2").Value, "########0.00"))
                    TotPurAmt = Val(TotPurAmt) + Val(rs3.Fields("total2").Value)

                    ' Clears this line's per-account tax amounts. It walks rs8 so that exactly
                    ' indices 1 to the rs8 count are reset.
                    i = 1
                    If rs8.RecordCount > 0 Then
                        rs8.MoveFirst()
                    End If
                    Do While rs8.State = ADODB.ObjectStateEnum.adStateOpen AndAlso Not rs8.EOF
                        TaxAmtArr(i) = 0
                        i = i + 1
                        rs8.MoveNext()
                    Loop

                    ' The GST-type sums are reset for each line, while GstTot0 to GstTot4 build up
                    ' over the whole report.
                    GstAmt2 = 0
                    GstAmt0 = 0
                    GstAmt1 = 0
                    GstAmt4 = 0
                    GstAmtOther = 0
                    p_SumPurQty = Val(p_SumPurQty) + Val(rs3.Fields("pqty").Value.ToString)
                    CurrentTotalAmt = Val(rs3.Fields("total2").Value.ToString) + Val(rs3.Fields("excisecstamt").Value.ToString)
                    ActualDiscAmt = Val(rs3.Fields("discountamount").Value.ToString)
                    TotalTax = 0
                    TaxName = rs3.Fields("taxper").Value
                    CurrentQty = Val(rs3.Fields("pqty").Value.ToString)
                    FreeQty = Val(rs3.Fields("qtyfree").Value.ToString)
                    PurchaseRate = Val(rs3.Fields("purchaserate").Value.ToString)
                    CurrentDiscPer = Val(rs3.Fields("discountper").Value.ToString)
                    mrp1 = 0
                    ' An original MRP, when it is non-zero, is used in place of the current MRP
                    ' for MRP-based taxes.
                    mrp1 = Val(rs3.Fields("orgmrp").Value.ToString)
                    If mrp1 <> 0 Then
                        MRP = mrp1
                    Else
                        MRP = Val(rs3.Fields("mrp").Value.ToString)
                    End If
                    ' Per-unit excise plus CST, with nulls as 0. Rate-based taxes add it times the
                    ' quantity.
                    ExciseCst = IIf(IsDBNull(rs3.Fields("Excise").Value), 0, rs3.Fields("Excise").Value) + IIf(IsDBNull(rs3.Fields("CstSuffered").Value), 0, rs3.Fields("CstSuffered").Value)
                    FreeValue = FreeValue + PurchaseRate * FreeQty
                    ' Restricts rs4 to the plans whose taxname equals the line's trimmed taxper.
                    ' Only those plans are applied to this line.
                    rs4.Filter = "taxname ='" & LTrim(RTrim(CStr(TaxName))) & "'"

                    ActRate = 0
                    If Not IsDBNull(rs3.Fields("actualrate").Value) Then
                        ActRate = Val(rs3.Fields("actualrate").Value.ToString)
                    End If
                    ActRate1 = ActRate
                    PurchaseRate1 = Val(rs3.Fields("purchaserate").Value.ToString)

                    ' The tax base rate is the actual rate only when the line has one above 0 and
                    ' some matching plan has schemewisetaxplan > 0. Otherwise it is the purchase
                    ' rate. For example, rate 100 and actual rate 90 give 90 with such a plan and
                    ' 100 without one.
                    rs2 = Nothing
                    rs2 = New ADODB.Recordset
                    rs2 = rs4.Clone(-1)
                    rs2.Filter = rs4.Filter
                    PurchaseRate = 0
                    If ActRate1 > 0 Then
                        SchemeFound = False
                        Do While Not rs2.EOF
                            If rs2.Fields("schemewisetaxplan").Value > 0 Then
                                SchemeFound = True
                                Exit Do
                            End If
                            rs2.MoveNext()
                        Loop
                        If SchemeFound Then
                            PurchaseRate = ActRate1
                        End If
                    End If
                    If PurchaseRate > 0 Then
                        PurchaseRate = PurchaseRate
                    Else
                        PurchaseRate = PurchaseRate1
                    End If

                    If rs4.RecordCount > 0 Then
                        rs4.MoveFirst()
                    End If
                    ' The per-line accumulators start at zero, so one line's taxes never carry
                    ' into the next.
                    CurrentTax = 0
                    TaxOnAmt = 0
                    AddTax = 0
                    TotalTaxPerAmount = 0
                    FirstTax = 0
                    TaxableAmt = 0
                    TotalTax = 0
                    LineTax = 0
                    ' Applies each matching plan in orderby order. taxonrate picks the base: 1 is
                    ' rate times quantity (plus free quantity when taxonfree is set), 2 is MRP
                    ' times quantity, and 3 is MRP with the tax taken out.
                    Do While Not rs4.EOF
                        LineTax = LineTax + TotalTaxPerAmount
                        TaxSur = rs4.Fields("taxsur").Value
                        AfterBefore = rs4.Fields("afterbefore").Value
                        TaxonRate = rs4.Fields("taxonrate").Value
                        TaxOnFree = rs4.Fields("taxonfree").Value
                        CalculateOn = rs4.Fields("calculateon").Value
                        LessPerOnAmount = rs4.Fields("lessperonamt").Value
                        If TaxonRate = 1 Then
                            If TaxOnFree = False Then
                                Amt = PurchaseRate * CurrentQty
                                GrpAmt = PurchaseRate * CurrentQty
                            Else
                                Amt = PurchaseRate * (CurrentQty + FreeQty)
                                GrpAmt = PurchaseRate * (CurrentQty + FreeQty)
                            End If
                            If PostDisc > 0 Then
                                ActualDiscAmt = PostDisc
                            Else
                                ' With no PostDisc, the discount is worked out from the line's
                                ' discount percent. For example, a base of 1000 at 5% gives 50.
                                ActualDiscAmt = GrpAmt * CurrentDiscPer / 100
                            End If
                        ElseIf TaxonRate = 2 Then
                            If TaxOnFree = False Then
                                Amt = MRP * CurrentQty
                            Else
                                Amt = MRP * (CurrentQty + FreeQty)
                            End If
                            ActualDiscAmt = 0
                        ElseIf TaxonRate = 3 Then
                            If TaxOnFree = False Then
                                ' For taxonrate 3 the tax is taken out of the MRP. For example,
                                ' MRP 112 at 12% with quantity 10 gives 100/112 × 112 × 10 = 1000.
                                Amt = (100 / (100 + Val(rs4.Fields("percent").Value))) * MRP * CurrentQty
                            Else
                                Amt = (100 / (100 + Val(rs4.Fields("percent").Value))) * MRP * (CurrentQty + FreeQty)
                            End If
                            ActualDiscAmt = 0
                        End If
                        ' Any calculateon value other than 2 adds the tax already worked out by
                        ' earlier plans to the base, so tax is charged on tax. For example, a base
                        ' of 1000 with 50 earlier tax becomes 1050.
                        If CalculateOn = 2 Then
                            Amt = Amt
                        Else
                            Amt = Amt + TotalTaxPerAmount
                        End If
                        ' lessperonamt lowers the base by that percent. For example, 1050 less 10%
                        ' is 945.
                        If LessPerOnAmount <> 0 Then
                            Amt = Amt - Amt * LessPerOnAmount / 100
                        End If
                        ' Only rate-based plans add excise per unit. For example, ExciseCst 2 with
                        ' quantity 10 adds 20.
                        If TaxonRate = 1 Then
                            If ExciseCst <> 0 Then
                                Amt = Amt + ExciseCst * CurrentQty
                            End If
                        End If
                        If AddDisc > 0 Then
                            ActualDiscAmt = ActualDiscAmt - ActualDiscAmt * AddDisc / 100
                        End If
                        CurrentTax = 0
                        Amt1 = Amt
                        TaxableAmt = Amt1
                        ' taxsur 2 taxes an earlier tax amount rather than the goods. The base
                        ' becomes FirstTax when calculateon is 2, and TotalTax otherwise. For
                        ' example, 10% on a first tax of 120 gives 12.
                        If Val(rs4.Fields("percent").Value) >= 0 Then
                            If rs4.Fields("taxsur").Value = 2 Then
                                If CalculateOn = 2 Then
                                    TaxableAmt = FirstTax
                                Else
                                    TaxableAmt = TotalTax
                                End If
                            End If
                            ' afterbefore 1 takes the discount off before taxing. For example,
                            ' base 1000, discount 100 and 12% give 108.
                            If rs4.Fields("afterbefore").Value = 1 Then
                                GrpAmt1 = TaxableAmt - ActualDiscAmt
                            Else
                                GrpAmt1 = TaxableAmt
                            End If
                            If rs4.Fields("afterbefore").Value = 1 Then
                                ' taxsur 3 amounts go to SurTax and TotalSur and are subtracted
                                ' from Amt1. CurrentTax stays 0, so nothing from them reaches the
                                ' tax columns.
                                If rs4.Fields("taxsur").Value = 3 Then
                                    SurTax = TotalTax - SurTax + (TaxableAmt - ActualDiscAmt) * rs4.Fields("percent").Value / 100
                                    TotalSur = TotalSur + (TaxableAmt - ActualDiscAmt) * rs4.Fields("percent").Value / 100
                                    Amt1 = Amt1 - (TaxableAmt - ActualDiscAmt) * rs4.Fields("percent").Value / 100
                                Else
                                    ' For ordinary taxes, CurrentTax is this plan's amount,
                                    ' TotalTaxPerAmount adds up the tax so far, and TaxOnAmt
                                    ' records the base that was used.
                                    TotalTax = TotalTax - SurTax + (TaxableAmt - ActualDiscAmt) * rs4.Fields("percent").Value / 100
                                    TotalTaxPerAmount = TotalTaxPerAmount + (TaxableAmt - ActualDiscAmt) * rs4.Fields("percent").Value / 100
                                    CurrentTax = (TaxableAmt - ActualDiscAmt) * rs4.Fields("percent").Value / 100
                                    Amt1 = Amt1 + (TaxableAmt - ActualDiscAmt) * rs4.Fields("percent").Value / 100
                                    TaxOnAmt = TaxableAmt - ActualDiscAmt
                                End If
                            Else
                                If rs4.Fields("taxsur").Value = 3 Then
                                    SurTax = TotalTax - SurTax + (TaxableAmt - ActualDiscAmt) * rs4.Fields("percent").Value / 100
                                    TotalSur = TotalSur + (TaxableAmt - ActualDiscAmt) * rs4.Fields("percent").Value / 100
                                    Amt1 = Amt1 - (TaxableAmt - ActualDiscAmt) * rs4.Fields("percent").Value / 100
                                Else
                                    TotalTax = TotalTax - SurTax + TaxableAmt * rs4.Fields("percent").Value / 100
                                    TotalTaxPerAmount = TotalTaxPerAmount + TaxableAmt * rs4.Fields("percent").Value / 100
                                    CurrentTax = TaxableAmt * rs4.Fields("percent").Value / 100
                                    Amt1 = Amt1 + TaxableAmt * rs4.Fields("percent").Value / 100
                                    TaxOnAmt = TaxableAmt
                                End If
                            End If
                            ' FirstTax keeps the running tax after the first plan that yields a
                            ' non-zero amount. Later taxsur 2 plans can use it as their base.
                            If FirstTax = 0 Then
                                FirstTax = TotalTaxPerAmount
                            End If
                            If rs4.Fields("taxsur").Value = 1 Then
                                TaxableAmt = Amt1
                            ElseIf rs4.Fields("taxsur").Value = 3 Then
                                TaxableAmt = Amt1
                            End If

                            ' A per-unit TAXINQTY replaces the percentage tax. For example,
                            ' quantity 10 at 1.5 gives 15.
                            TaxInQty = 0
                            TaxInQty = IIf(IsDBNull(rs4.Fields("TAXINQTY").Value), 0, rs4.Fields("TAXINQTY").Value)
                            If TaxInQty > 0 Then
                                CurrentTax = 0
                                CurrentTax = CurrentQty * rs4.Fields("TAXINQTY").Value
                            End If

                            ' Moves rs9 onto this plan's account so that its name can be matched
                            ' against each rs8 column account.
                            rs9.Filter = "pcode=" & rs4.Fields("account").Value
                            TaxCount = 0
                            i = 1
                            If rs8.RecordCount > 0 Then
                                rs8.MoveFirst()
                            End If
                            ' i follows the rs8 rows, so a match adds to the column pair with that
                            ' index. A match needs both the same account name and the same
                            ' percent. Each amount is rounded to two decimals through Format
                            ' first, e.g. 12.3456 adds 12.35.
                            Do While rs8.State = ADODB.ObjectStateEnum.adStateOpen AndAlso Not rs8.EOF
                                If rs9.Fields("pname").Value = rs8.Fields("pname").Value And Val(rs8.Fields("percent").Value) = Val(rs4.Fields("percent").Value) Then
                                    If jrs.Fields("mr").Value > 0 Then
                                        If Not IsDBNull(rs4.Fields("GSTTYPE").Value) Then
                                            ' Only GSTTYPE values 0, 1, 2 and 4 are added to a
                                            ' bucket, and a null GSTTYPE is skipped.
                                            If Val(rs4.Fields("GSTTYPE").Value) = 0 Then
                                                GstAmt0 = Val(GstAmt0) + Val(Format(Val(CurrentTax), "########0.00"))
                                                GstTot0 = Val(GstTot0) + Val(Format(Val(CurrentTax), "########0.00"))
                                            ElseIf Val(rs4.Fields("GSTTYPE").Value) = 1 Then
                                                GstAmt1 = Val(GstAmt1) + Val(Format(Val(CurrentTax), "########0.00"))
                                                GstTot1 = Val(GstTot1) + Val(Format(Val(CurrentTax), "########0.00"))
                                            ElseIf Val(rs4.Fields("GSTTYPE").Value) = 2 Then
                                                GstAmt2 = Val(GstAmt2) + Val(Format(Val(CurrentTax), "########0.00"))
                                                GstTot2 = Val(GstTot2) + Val(Format(Val(CurrentTax), "########0.00"))
                                            ElseIf Val(rs4.Fields("GSTTYPE").Value) = 4 Then
                                                GstAmt4 = Val(GstAmt4) + Val(Format(Val(CurrentTax), "########0.00"))
                                                GstTot4 = Val(GstTot4) + Val(Format(Val(CurrentTax), "########0.00"))
                                            End If
                                        End If
                                    End If
                                    TaxAmtArr(i) = TaxAmtArr(i) + CDbl(Format(Val(CurrentTax), "########0.00"))
                                    TaxTotalArr(i) = TaxTotalArr(i) + CDbl(Format(Val(CurrentTax), "########0.00"))
                                End If
                                i = i + 1
                                rs8.MoveNext()
                            Loop
                        End If
                        rs4.MoveNext()
                    Loop
                    ' The filter on rs9 is cleared so that the next line's matching starts from
                    ' the full party list.
                    rs9.Filter = ADODB.FilterGroupEnum.adFilterNone

                    TaxColNo = tCol
                    k = LastRow
                    LineTax = 0
                    TaxIdx = 1
                    ' Writes each pair as the account's rate followed by this line's amount, and
                    ' adds the amounts into LineTax. For example, total2 1000 with two taxes of 60
                    ' gives TAX 120 and TOTAL 1120.
                    Do While TaxColNo <= k
                        .MSHFlexGrid1.set_TextMatrix(Col, TaxColNo, Val(TaxRateArr(TaxIdx)))
                        .MSHFlexGrid1.set_TextMatrix(Col, TaxColNo + 1, Format(Val(TaxAmtArr(TaxIdx)), "########0.00"))
                        LineTax = Val(LineTax) + Val(TaxAmtArr(TaxIdx))
                        TaxIdx = TaxIdx + 1
                        TaxColNo = TaxColNo + 2
                    Loop
                    .MSHFlexGrid1.set_TextMatrix(Col, k + 1, Format(Val(LineTax), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(Col, k + 2, Format(Val(rs3.Fields("total2").Value) + Val(LineTax), "########0.00"))
                    ' Appends the row for the next line. After the last line this row stays empty,
                    ' which leaves a blank row above the totals.
                    Col = .MSHFlexGrid1.rows
                    .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
                    ItemCount = ItemCount + 1
                    rs3.MoveNext()
                Loop
            End If

            ' The grand total row shows the line count, the purchase quantity in column 4 and the
            ' purchase amount in column 6.
            Col = .MSHFlexGrid1.rows
            .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
            .MSHFlexGrid1.row = Col
            .MSHFlexGrid1.col = 1
            .MSHFlexGrid1.cellbackcolor = Color.Yellow
            .MSHFlexGrid1.cellFontBold = True
            .MSHFlexGrid1.set_TextMatrix(Col, 1, "Total:" & Val(ItemCount))
            .MSHFlexGrid1.row = Col
            .MSHFlexGrid1.col = 4
            .MSHFlexGrid1.cellbackcolor = Color.Yellow
            .MSHFlexGrid1.cellFontBold = True
            .MSHFlexGrid1.set_TextMatrix(Col, 4, Val(TotPurQty))
            .MSHFlexGrid1.row = Col
            .MSHFlexGrid1.col = 6
            .MSHFlexGrid1.cellbackcolor = Color.Yellow
            .MSHFlexGrid1.cellFontBold = True
            .MSHFlexGrid1.set_TextMatrix(Col, 6, Format(Val(TotPurAmt), "########0.00"))

            TaxColNo = tCol
            k = LastRow
            LineTax = 0
            TaxIdx = 1
            ' Only the amount column of each pair gets a total, and the rate columns stay blank.
            ' GrandTax is the sum of the per-account totals.
            Do While TaxColNo <= k
                .MSHFlexGrid1.row = Col
                .MSHFlexGrid1.col = TaxColNo + 1
                .MSHFlexGrid1.cellbackcolor = Color.Yellow
                .MSHFlexGrid1.cellFontBold = True
                .MSHFlexGrid1.set_TextMatrix(Col, TaxColNo + 1, Format(Val(TaxTotalArr(TaxIdx)), "########0.00"))
                GrandTax = GrandTax + Val(TaxTotalArr(TaxIdx))
                TaxIdx = TaxIdx + 1
                TaxColNo = TaxColNo + 2
            Loop
            .MSHFlexGrid1.row = Col
            .MSHFlexGrid1.col = k + 1
            .MSHFlexGrid1.cellbackcolor = Color.Yellow
            .MSHFlexGrid1.cellFontBold = True
            .MSHFlexGrid1.set_TextMatrix(Col, k + 1, Format(Val(GrandTax), "########0.00"))
            .MSHFlexGrid1.row = Col
            .MSHFlexGrid1.col = k + 2
            .MSHFlexGrid1.cellbackcolor = Color.Yellow
            .MSHFlexGrid1.cellFontBold = True
            ' TOTAL AMT is the PUR AMT total read back from the grid plus GrandTax. For example,
            ' 5000 + 600 gives 5600.
            .MSHFlexGrid1.set_TextMatrix(Col, k + 2, Format(Val(.MSHFlexGrid1.get_TextMatrix(Col, AmtCol).ToString) + Val(GrandTax), "########0.00"))

            ' rs3 is rewound so the sale section can walk it again in step with the item rows,
            ' taking each line's purchase date.
            If rs3.RecordCount > 0 Then
                rs3.MoveFirst()
            End If
            ' LastItemRow is the row just above the totals. The sale scan therefore ends at the
            ' blank row that follows the last item.
            LastItemRow = Col - 1

            '''''''''''''''''''''''''''' SALE INFO FOR PURCHASED ITEMS '''''''''''''''''''''''''''''''''
            Col = .MSHFlexGrid1.rows
            .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
            Col = .MSHFlexGrid1.rows
            .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
            .MSHFlexGrid1.row = Col
            .MSHFlexGrid1.col = 1
            .MSHFlexGrid1.cellbackcolor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(Col, 1, "Sale Info For Above Purchase")
            Col = .MSHFlexGrid1.rows
            .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
            .MSHFlexGrid1.row = Col
            .MSHFlexGrid1.col = 0
            .MSHFlexGrid1.cellbackcolor = Color.Aqua
            ' The header cells give each column two meanings, one for the item row and one for the
            ' sale rows below it, e.g. PNO/INVNO.
            .MSHFlexGrid1.set_TextMatrix(Col, 0, "PNO/INVNO")
            .MSHFlexGrid1.row = Col
            .MSHFlexGrid1.col = 1
            .MSHFlexGrid1.cellbackcolor = Color.Aqua
            .MSHFlexGrid1.set_TextMatrix(Col, 1, "PRODUCT/INVDATE")
            .MSHFlexGrid1.row = Col
            .MSHFlexGrid1.col = 2
            .MSHFlexGrid1.cellbackcolor = Color.Aqua
            .MSHFlexGrid1.set_TextMatrix(Col, 2, "BATCH/PARTY")
            .MSHFlexGrid1.row = Col
            .MSHFlexGrid1.col = 3
            .MSHFlexGrid1.cellbackcolor = Color.Aqua
            .MSHFlexGrid1.set_TextMatrix(Col, 3, "QTY")
            .MSHFlexGrid1.row = Col
            .MSHFlexGrid1.col = 4
            .MSHFlexGrid1.cellbackcolor = Color.Aqua
            .MSHFlexGrid1.set_TextMatrix(Col, 4, "AMOUNT")
            .MSHFlexGrid1.row = Col
            .MSHFlexGrid1.col = 5
            .MSHFlexGrid1.cellbackcolor = Color.Aqua
            .MSHFlexGrid1.set_TextMatrix(Col, 5, "CL QTY")
            .MSHFlexGrid1.row = Col
            .MSHFlexGrid1.col = 6
            .MSHFlexGrid1.cellbackcolor = Color.Aqua
            .MSHFlexGrid1.set_TextMatrix(Col, 6, "CL AMT")
            Col = .MSHFlexGrid1.rows
            .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1

            ' k is now a row index. Only rows with a product number in column 0 move rs3 on, so
            ' the n-th item row takes the n-th line's date, while header and blank rows keep the
            ' previous PurDate.
            For k = FirstItemRow To LastItemRow
                If .MSHFlexGrid1.get_TextMatrix(k, 0).ToString <> "" AndAlso Not rs3.EOF Then
                    PurDate = rs3.Fields("sdate").Value
                    rs3.MoveNext()
                End If
                ' Finds sales made strictly after the purchase date for the same product number
                ' and batch, with a null batch matching an empty one. Single quotes in the batch
                ' are doubled so they fit in the SQL literal.
                sql = "Select sale.invno,sale.invdate,party.pname as party,party.pcode,saledetail.quantity,saledetail.amount from (sale left join saledetail on sale.invno=saledetail.invno)left join party on sale.pcode=party.pcode where sale.invdate > #" & Format(CDate(PurDate), "MM\/dd\/yyyy") & "# and saledetail.pno1=" & Val(.MSHFlexGrid1.get_TextMatrix(k, 0).ToString) & " and iif(isnull(saledetail.batchno),'',saledetail.batchno)='" & Replace(.MSHFlexGrid1.get_TextMatrix(k, 2).ToString, "'", "''") & "'"
                rs6 = Nothing
                rs6 = New ADODB.Recordset
                rs6.Open(sql, mycon, 3, -1)
                ' An item with no later sales gets no block at all.
                If rs6.RecordCount > 0 Then
                    SaleCount = 0
                    SaleQty = 0
                    SaleAmt = 0
                    ClQtyTot = 0
                    ClAmtTot = 0
                    .MSHFlexGrid1.row = Col
                    .MSHFlexGrid1.col = 0
                    .MSHFlexGrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(Col, 0, Val(.MSHFlexGrid1.get_TextMatrix(k, 0).ToString))
                    .MSHFlexGrid1.row = Col
                    .MSHFlexGrid1.col = 1
                    .MSHFlexGrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(Col, 1, .MSHFlexGrid1.get_TextMatrix(k, 1).ToString)
                    PurQty = 0
                    ' The purchased quantity and rate are read back from the item row's QTY
                    ' (column 4) and PUR RATE (column 5) cells.
                    PurQty = Val(.MSHFlexGrid1.get_TextMatrix(k, 4).ToString)
                    PurRate = 0
                    PurRate = Val(.MSHFlexGrid1.get_TextMatrix(k, 5).ToString)
                    .MSHFlexGrid1.row = Col
                    .MSHFlexGrid1.col = 2
                    .MSHFlexGrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(Col, 2, .MSHFlexGrid1.get_TextMatrix(k, 2).ToString)
                    ' The closing balance starts at the purchased quantity and goes down with each
                    ' sale row.
                    BalQty = Val(.MSHFlexGrid1.get_TextMatrix(k, 4).ToString)
                    Col = .MSHFlexGrid1.rows
                    .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
                    Do While Not rs6.EOF
                        .MSHFlexGrid1.set_TextMatrix(Col, 0, rs6.Fields("invno").Value)
                        .MSHFlexGrid1.set_TextMatrix(Col, 1, Format(CDate(rs6.Fields("invdate").Value), "dd/MM/yy"))
                        .MSHFlexGrid1.set_TextMatrix(Col, 2, rs6.Fields("party").Value)
                        .MSHFlexGrid1.set_TextMatrix(Col, 3, Val(rs6.Fields("quantity").Value.ToString))
                        SaleQty = Val(SaleQty) + Val(rs6.Fields("quantity").Value.ToString)
                        ' srate1 decides the AMOUNT column. True shows the stored sale amount;
                        ' False shows quantity times purchase rate, e.g. 4 × 50 = 200.
                        If srate1 Then
                            .MSHFlexGrid1.set_TextMatrix(Col, 4, Format(Val(rs6.Fields("amount").Value.ToString), "########0.00"))
                            SaleAmt = SaleAmt + Val(rs6.Fields("amount").Value.ToString)
                        Else
                            .MSHFlexGrid1.set_TextMatrix(Col, 4, Format(Val(rs6.Fields("quantity").Value.ToString) * Val(PurRate), "########0.00"))
                            SaleAmt = SaleAmt + Val(Val(rs6.Fields("quantity").Value.ToString) * Val(PurRate))
                        End If
                        ' For example, a purchase of 10 followed by sales of 4 and then 3 gives CL
                        ' QTY 6 and then 3. CL AMT is that quantity times the purchase rate.
                        ClQty = Val(BalQty) - Val(rs6.Fields("quantity").Value.ToString)
                        BalQty = ClQty
                        .MSHFlexGrid1.set_TextMatrix(Col, 5, Val(ClQty))
                        ClQtyTot = ClQtyTot + Val(ClQty)
                        .MSHFlexGrid1.set_TextMatrix(Col, 6, Format(Val(ClQty) * Val(PurRate), "########0.00"))
                        ' ClAmtTot adds up each row's closing amount. It is not the final balance:
                        ' at rate 50 the rows above give 300 + 150 = 450.
                        ClAmtTot = ClAmtTot + Val(Val(ClQty) * Val(PurRate))
                        SaleCount = SaleCount + 1
                        Col = .MSHFlexGrid1.rows
                        .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
                        ' Listing stops once the sold quantity reaches the purchased quantity. For
                        ' example, a purchase of 10 with sales of 6 and 5 stops after the second
                        ' sale (11 ≥ 10).
                        If SaleQty >= PurQty Then
                            Exit Do
                        End If
                        rs6.MoveNext()
                    Loop
                    .MSHFlexGrid1.row = Col
                    .MSHFlexGrid1.col = 1
                    .MSHFlexGrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.cellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(Col, 1, "Total:")
                    .MSHFlexGrid1.row = Col
                    .MSHFlexGrid1.col = 3
                    .MSHFlexGrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.cellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(Col, 3, Val(SaleQty))
                    .MSHFlexGrid1.row = Col
                    .MSHFlexGrid1.col = 4
                    .MSHFlexGrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.cellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(Col, 4, Format(Val(SaleAmt), "########0.00"))
                    .MSHFlexGrid1.row = Col
                    .MSHFlexGrid1.col = 6
                    .MSHFlexGrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.cellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(Col, 6, Format(Val(ClAmtTot), "########0.00"))
                    ' Two rows are appended after each block: one stays blank as a gap and the
                    ' other is where the next block starts.
                    Col = .MSHFlexGrid1.rows
                    .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
                    Col = .MSHFlexGrid1.rows
                    .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
                End If
                ' rs6 is reopened for every row, so it is closed here each time before the next
                ' query.
                If rs6.State = 1 Then
                    rs6.Close()
                End If
            Next
            ' Drops the last appended row, which was left empty.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows - 1

            pmsCloseProcess(ProcessNo)
        End With

        mycon.Close()
    End Sub

    ''' <summary>
    ''' Builds an IN-list text from a comma-separated bill list. Items already in single quotes are
    ''' unwrapped and their doubled quotes collapsed; any remaining quote is then doubled before
    ''' rewrapping. Plain numbers stay bare, other text is quoted with quotes doubled, and empty
    ''' items are dropped. For example, "'12', 15 ,A'B" gives "'12',15,'A''B'".
    ''' </summary>
    Private Function BillNumberList(ByVal billnum As String) As String
        Dim parts As New System.Collections.Generic.List(Of String)
        Dim d As Double
        ' Appending "" turns Nothing into an empty string. It then splits into one empty item,
        ' which is dropped, so the result is "".
        For Each item As String In CStr(billnum & "").Split(","c)
            Dim s As String = item.Trim()
            If s.Length >= 2 AndAlso s.StartsWith("'") AndAlso s.EndsWith("'") Then
                ' For example, 'A''B' becomes A''B inside, then A'B, then A''B again, so quotes
                ' that were already doubled are not doubled a second time.
                parts.Add("'" & s.Substring(1, s.Length - 2).Replace("''", "'").Replace("'", "''") & "'")
            ElseIf s.Length > 0 Then
                ' The Float style with the invariant culture accepts surrounding spaces, a sign, a
                ' "." decimal point and an exponent. For example, "1e3" is kept bare and "12,5"
                ' never reaches this point, because the list is split on commas.
                If Double.TryParse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then
                    parts.Add(s)
                Else
                    parts.Add("'" & s.Replace("'", "''") & "'")
                End If
            End If
        Next
        Return String.Join(",", parts.ToArray())
    End Function

End Class
