Option Strict Off
Option Explicit On

Imports ADODB

Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' Fills the form's MSHFlexGrid1 with a purchase and sale report for the bills whose sno values
    ''' are listed in billnum, dated between p_Dt1 and p_Dt2. Fixed purchase columns come first,
    ''' then a TAX%/amount pair for each distinct tax account and percent used by those bills. Each
    ''' purchase line's tax is recomputed by walking its tax plan components in order, and each
    ''' rounded amount lands in the matching column pair. A totals row follows, then each line's
    ''' later sales of the same product and batch, whose running closing quantity is written back to
    ''' the purchase row. All queries share one connection.
    ''' </summary>
    Public Sub MR_BillWisePurSale(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal Compnm As String, ByVal billnum As String, ByVal srate1 As Boolean, ByRef LoginOperator As Object, Optional ByRef RptMenuPath As String = "", Optional ByRef RptLegend As String = "", Optional ByVal dorlelioUseFastMode As Boolean = False)
        ' Any runtime error skips only the failing statement and execution carries on, so a query
        ' that fails leaves its recordset unopened or empty and the steps after it still run.
        On Error Resume Next

        Dim errorLog As New clsPmsErrorLog

        Dim purconn As ADODB.Connection
        purconn = New ADODB.Connection
        purconn.Open(constring)
        Dim RsTemp As ADODB.Recordset
        RsTemp = New ADODB.Recordset
        Dim RsTemp2 As ADODB.Recordset
        RsTemp2 = New ADODB.Recordset
        Dim Rst_whatform As ADODB.Recordset
        Rst_whatform = New ADODB.Recordset
        Dim rsdailysale As ADODB.Recordset
        rsdailysale = New ADODB.Recordset
        Dim Rst_tax As ADODB.Recordset
        Rst_tax = New ADODB.Recordset
        Dim RsTemp3 As ADODB.Recordset
        RsTemp3 = New ADODB.Recordset
        Dim rsdailysale11 As ADODB.Recordset
        rsdailysale11 = New ADODB.Recordset
        Dim rspurchase As ADODB.Recordset
        rspurchase = New ADODB.Recordset
        Dim Rst_tax2 As ADODB.Recordset
        Rst_tax2 = New ADODB.Recordset
        Dim rs_party As ADODB.Recordset
        rs_party = New ADODB.Recordset

        Dim RowCnt, pcol, et, y1 As Integer
        Dim CompName As String = ""
        Dim cal20 As Integer
        Dim iil, k As Integer
        Dim k1 As Integer

        Dim qry, strid, startcol, startrow1, taxcount, j, strlastcol As Object
        Dim st, ctr, rcount, rowc, reportTitle, mStr, StrSql As Object
        Dim srno, pboxncomm, nextrowfirst, paramtag, rowc11, colno As Object
        Dim pboxtotq, pbox1, pboxrate, qtysum, grossamt, freeval As Object
        Dim igstpprate, cgstpprate, sgstpprate, utgstpprate, cal1 As Object
        Dim igstpprateoth, cgstpprateoth, sgstpprateoth, utgstpprateoth As Object
        Dim cal13, cd1, taxname, cal15, freeqty, pboxrate2, discper, cal10, cal12, cl_pexcise As Object
        Dim cal14, srate_f, pbox As Object
        Dim taxamt, t_ordnary2, stax, t_ordnary, tt_ordnary, cal8, total_other As Object
        Dim aboveddet, ddet, rateontax, taxonfree, calon, lessper As Object
        Dim cal9, cal16, cal2, less_val, cal5, lessal, cal19, cal_v, chkinqty, cal11 As Object
        Dim rowc221, taxidx, cal21, grandtax As Object
        Dim salecnt, saleqty, saleamt, clqtysum, clamt, purqty, cl_prate, kl, amt2 As Object

        Dim ARR_newacc(5) As String
        Dim arrlist2 As New ArrayList
        Dim arramt(5) As Double
        Dim arrtax(5) As Double
        Dim arrper(5) As Double
        Dim fno() As Double
        Dim j1 As Integer
        Dim rs As New ADODB.Recordset

        j1 = 0

        ' Counts the rows of taxplanstructure; the count in field mr is read in the tax loop, and
        ' only when it is above zero are tax amounts also added up by GSTTYPE.
        qry = "select count(structurename) as mr from taxplanstructure"
        If rs.State = 1 Then rs.Close()
        rs.Open(qry, purconn, 3)

        Dim Isthere As Boolean = False
        Dim rsFast As ADODB.Recordset
        Dim sstr, sstr1, batchval, filterval As String

        With myform

            .Label3.Font = New Font(.Label3.Font.Name.ToString, .Label3.Font.Size, FontStyle.Bold)
            .Text = "Bill Wise Purchase And Sale Report"
            .Label3.Text = "Bill Wise Purchase And Sale Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            myform.Show()
            strid = ""
            ' Collects the party codes of tax accounts (applicablefor 2, accounttype 20) whose tax
            ' plan name appears as taxper on a detail line of the selected bills. billnum is
            ' placed into the IN list as it stands, so it must already be a comma-separated list
            ' of sno values.
            qry = "select distinct party.* from (taxplan left join party on taxplan.account=party.pcode)" & "left join purchasedetail on taxplan.taxname=purchasedetail.taxper " & " where applicablefor=2 and accounttype=20 and purchasedetail.sno in(" & billnum & ") order by pcode"
            Rst_tax2 = Nothing
            Rst_tax2 = New ADODB.Recordset
            Rst_tax2.Open(qry, purconn, 3)
            If Rst_tax2.State = 1 Then
                If Rst_tax2.RecordCount > 0 Then
                    While Not Rst_tax2.EOF
                        ' Joins the codes with commas, e.g. codes 12, 15 and 31 give "12,15,31",
                        ' for the IN list of the tax-column query below.
                        If strid = "" Then
                            strid = CStr(Rst_tax2.Fields("pcode").Value)
                        Else
                            strid = strid & "," & CStr(Rst_tax2.Fields("pcode").Value)
                        End If
                        Rst_tax2.MoveNext()
                    End While
                End If
                Rst_tax2.Close()
            End If

            ' Starts with three rows: row 0 is the fixed caption row, row 1 stays blank and row 2
            ' receives the first heading further down.
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 3

            ' In fast mode painting is paused while the grid is filled; both exits below turn
            ' Redraw back on.
            If dorlelioUseFastMode Then .MSHFlexGrid1.Redraw = False

            .MSHFlexGrid1.set_Cols(4)
            .MSHFlexGrid1.fixedrows = 1

            .MSHFlexGrid1.set_TextMatrix(0, 0, "PNO")
            .MSHFlexGrid1.set_ColWidth(0, 1200)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 1, "PRODUCT NAME")
            .MSHFlexGrid1.set_ColWidth(1, 3800)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)

            ' startcol tracks the last column added, and set_Cols(startcol + 1) runs before each
            ' new caption so the column exists. The fixed layout is 0 PNO, 1 name, 2 batch, 3 HSN,
            ' 4 QTY, 5 PUR RATE, 6 PUR AMT.
            startcol = 1
            startcol = startcol + 1

            ' The batch column caption is whatever BatchName returns for this connection string,
            ' not a fixed text.
            .MSHFlexGrid1.set_TextMatrix(0, startcol, BatchName(constring))
            .MSHFlexGrid1.set_ColWidth(startcol, 2200)
            .MSHFlexGrid1.set_ColAlignment(startcol, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(startcol, 1)

            startcol = startcol + 1
            ' Captioned HSN, but the detail loop fills this column with the product's prodpack
            ' value.
            .MSHFlexGrid1.set_TextMatrix(0, startcol, "HSN")
            .MSHFlexGrid1.set_ColWidth(startcol, 1100)
            .MSHFlexGrid1.set_ColAlignment(startcol, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(startcol, 7)

            startcol = startcol + 1
            .MSHFlexGrid1.set_Cols(startcol + 1)

            .MSHFlexGrid1.set_TextMatrix(0, startcol, "QTY")
            .MSHFlexGrid1.set_ColWidth(startcol, 1200)
            .MSHFlexGrid1.set_ColAlignment(startcol, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(startcol, 7)

            startcol = startcol + 1
            .MSHFlexGrid1.set_Cols(startcol + 1)

            .MSHFlexGrid1.set_TextMatrix(0, startcol, "PUR RATE")
            .MSHFlexGrid1.set_ColWidth(startcol, 1200)
            .MSHFlexGrid1.set_ColAlignment(startcol, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(startcol, 7)

            startcol = startcol + 1
            .MSHFlexGrid1.set_Cols(startcol + 1)
            .MSHFlexGrid1.set_TextMatrix(0, startcol, "PUR AMT")
            .MSHFlexGrid1.set_ColWidth(startcol, 1400)
            .MSHFlexGrid1.set_ColAlignment(startcol, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(startcol, 7)

            ' startrow1 is the first tax column, 7 with the fixed layout above; both the per-line
            ' and the totals tax writers start from it.
            startrow1 = startcol + 1

            Rst_tax2 = Nothing
            Rst_tax2 = New ADODB.Recordset
            ' One row per distinct percent and tax-account pair for the accounts found above, in
            ' pcode order; each row becomes a TAX% column and an amount column captioned with the
            ' account's pname. The same row order is walked again later, so slot j of arrper,
            ' arramt and arrtax matches the j-th column pair.
            qry = "select distinct taxplan.percent,party.* from taxplan left join party on taxplan.account=party.pcode " & " where applicablefor=2 and accounttype=20 and party.pcode in(" & strid & ") order by pcode"
            Rst_tax2.Open(qry, purconn, 3)
            taxcount = Val(Rst_tax2.RecordCount)

            ' Slot 0 of these arrays stays unused; slots 1 to taxcount line up with the column
            ' pairs in Rst_tax2 order.
            ReDim arramt(taxcount)
            ReDim arrtax(taxcount)
            ReDim arrper(taxcount)

            j = 1
            ' The State test keeps the loop from running when the query did not open, for instance
            ' when strid is empty; the grid then has no tax pairs.
            While Rst_tax2.State = ADODB.ObjectStateEnum.adStateOpen AndAlso Not Rst_tax2.EOF
                startcol = startcol + 1
                .MSHFlexGrid1.set_Cols(startcol + 1)
                .MSHFlexGrid1.set_TextMatrix(0, startcol, "TAX%")
                .MSHFlexGrid1.set_ColWidth(startcol, 1000)
                .MSHFlexGrid1.set_ColAlignment(startcol, 7)
                .MSHFlexGrid1.set_ColAlignmentFixed(startcol, 7)

                arrper(j) = Rst_tax2.Fields("percent").Value
                j = j + 1

                startcol = startcol + 1
                .MSHFlexGrid1.set_Cols(startcol + 1)
                .MSHFlexGrid1.set_TextMatrix(0, startcol, Rst_tax2.Fields("pname").Value)
                .MSHFlexGrid1.set_ColWidth(startcol, 1400)
                .MSHFlexGrid1.set_ColAlignment(startcol, 7)
                .MSHFlexGrid1.set_ColAlignmentFixed(startcol, 7)

                Rst_tax2.MoveNext()
            End While
            ' strlastcol is the last tax amount column. With two pairs it is 10 (pairs at 7-8 and
            ' 9-10), so TAX is 11, TOTAL AMT 12, CL QTY 13 and CL AMT 14.
            strlastcol = startcol
            startcol = startcol + 1
            .MSHFlexGrid1.set_Cols(startcol + 1)
            .MSHFlexGrid1.set_TextMatrix(0, startcol, "TAX")
            .MSHFlexGrid1.set_ColWidth(startcol, 1500)
            .MSHFlexGrid1.set_ColAlignment(startcol, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(startcol, 7)

            startcol = startcol + 1
            .MSHFlexGrid1.set_Cols(startcol + 1)

            .MSHFlexGrid1.set_TextMatrix(0, startcol, "TOTAL AMT")
            .MSHFlexGrid1.set_ColWidth(startcol, 1500)
            .MSHFlexGrid1.set_ColAlignment(startcol, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(startcol, 7)

            startcol = startcol + 1
            ' j1 remembers the CL QTY column; CL AMT is j1 + 1. Both are filled first with the
            ' purchased quantity and amount, then overwritten when later sales are found.
            j1 = startcol
            .MSHFlexGrid1.set_Cols(startcol + 1)

            .MSHFlexGrid1.set_TextMatrix(0, startcol, "CL QTY")
            .MSHFlexGrid1.set_ColWidth(startcol, 1000)
            .MSHFlexGrid1.set_ColAlignment(startcol, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(startcol, 7)

            startcol = startcol + 1
            .MSHFlexGrid1.set_Cols(startcol + 1)

            .MSHFlexGrid1.set_TextMatrix(0, startcol, "CL AMT")
            .MSHFlexGrid1.set_ColWidth(startcol, 1400)
            .MSHFlexGrid1.set_ColAlignment(startcol, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(startcol, 7)

            ReDim fno(pcol)

            st = 1000

            ctr = ctr + 1
            rcount = rcount + 1
            rowc = rcount

            reportTitle = "Daily Product Report From - " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            If Val(rowc) = 1 Then
                et = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", reportTitle)
            End If

            mStr = "Gathering Information....."

            ' All tax plan components with their account's name (tx) and GSTTYPE, ordered by
            ' orderby. That order is the order in which a line's components are applied, which
            ' matters because later components can be charged on the tax built up by earlier ones.
            StrSql = "select distinct taxplan.*,party.pname as tx, taxplanstructure.GSTTYPE from " & _
                "(taxplan inner join party on taxplan.account=party.pcode) " & _
            "LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo " & _
            "order by orderby"

            Rst_tax = New ADODB.Recordset
            Rst_tax.Open(StrSql, purconn, 3)

            rs_party = Nothing
            rs_party = New ADODB.Recordset
            ' Party lookup keyed by pcode, filtered per tax component so its account name can be
            ' compared with the column pair names.
            qry = "select Pname,pcode from party "
            rs_party.Open(qry, purconn, 3)

            ' Purchase
            qry = "select 'PUR' as doctype,Purchase.sno,sdate,invno,invdate,Purchase.pcode as pcodee,gross,purchase.total,kotamt,proddis,frieght,remarks,roundedoff,iif(isnull(Purchase.type),'PUR',Purchase.type) as type,cashdiscountamount,exciseamt,otheradj,noitem," & _
            "PurchaseType.PurchaseType,iif(purchase.invoicetype=1  , 'CASH' , 'CREDIT')  as invtype,party.pcode,party.pname,party.address1,party.city,party.bstno,party.cstno,party.dlno, Party.STATECODE,StateMaster.StateName," & _
            "purchasedetail.batchno,(purchasedetail.Qtybilled+iif(isnull(purchasedetail.qtyfree),0,purchasedetail.qtyfree)+iif(isnull(purchasedetail.qtyrepl),0,purchasedetail.qtyrepl)) as pqty," & _
            "purchasedetail.purchaserate,purchasedetail.total as total2,purchasedetail.excisecstamt,purchasedetail.taxper,purchasedetail.qtyfree," & _
            "purchasedetail.discountper,purchasedetail.orgmrp,purchasedetail.mrp,purchasedetail.Excise,purchasedetail.CstSuffered,purchasedetail.actualrate,purchasedetail.batchtoprint,purchasedetail.discountamount," & _
            "PRODUCT.PNO1,PRODUCT.PNAME as product,Product.prodpack," & _
            "Purchase.sno as sno5 " & _
            "from ((((purchase left Join Purchasedetail on purchase.sno=purchasedetail.sno)left join product on purchasedetail.pno1=product.pno1) left Join PurchaseType on Purchase.PurType = PurchaseType.sno)left join party on purchase.pcode=party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode " & _
            "where (PURCHASE.SDATE between #" & p_Dt1 & "# and #" & p_Dt2 & "# )  " & _
            "and  Purchase.sno in (" & billnum & ")   order by purchase.sdate,val(purchase.sno),Product.pname"
            ' The query above returns one row per purchase detail line of the selected bills
            ' within the date range; pqty adds billed, free and replacement quantities with nulls
            ' counted as 0 (billed 10, free 2, replacement null gives 12). Rows come ordered by
            ' date, numeric sno, then product name.
            rsdailysale = Nothing
            rsdailysale = New ADODB.Recordset
            rsdailysale.Open(qry, purconn, 3)
            RowCnt = rsdailysale.RecordCount

            Dim strsubtotal(RowCnt + 2, 2) As String

            ' A True result from pmsProcessStatus ends the report before any row is written,
            ' restoring redraw and closing the progress window and the connection.
            If SK_ModGlobal.pmsProcessStatus(et, "") Then
                If dorlelioUseFastMode Then .MSHFlexGrid1.Redraw = True
                Call SK_ModGlobal.pmsCloseProcess(et)
                purconn.Close()
                Exit Sub
            End If

            Dim schemeFound As Boolean

            srno = 2
            y1 = 0
            pboxncomm = ""
            nextrowfirst = ""
            arrlist2.Clear()
            paramtag = 0

            ' Headings use rows 2, 3 and 4: party name, then bill number and date, then invoice
            ' number and date, all taken from the first record only. Each srno = rows followed by
            ' rows + 1 appends a row and points srno at it, so one spare row sits past the last
            ' written one.
            If RowCnt > 0 Then
                .MSHFlexGrid1.row = srno
                .MSHFlexGrid1.col = 1
                .MSHFlexGrid1.cellbackcolor = Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(srno, 1, rsdailysale.Fields("pname").Value)

                srno = .MSHFlexGrid1.rows
                .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1

                .MSHFlexGrid1.row = srno
                .MSHFlexGrid1.col = 1
                .MSHFlexGrid1.cellbackcolor = Color.Yellow

                .MSHFlexGrid1.set_TextMatrix(srno, 1, "Bill No:" & rsdailysale.Fields("sno").Value & " Dated:" & rsdailysale.Fields("sdate").Value)

                srno = .MSHFlexGrid1.rows
                .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1

                .MSHFlexGrid1.row = srno
                .MSHFlexGrid1.col = 1
                .MSHFlexGrid1.cellbackcolor = Color.Yellow

                .MSHFlexGrid1.set_TextMatrix(srno, 1, "Inv No:" & rsdailysale.Fields("invno").Value & " Inv Date:" & rsdailysale.Fields("invdate").Value)

                srno = .MSHFlexGrid1.rows
                .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1

                ' rowc11 is the first detail row, 5 after the three headings; the sales section
                ' starts its scan here.
                rowc11 = srno

                While Not rsdailysale.EOF
                    colno = 0

                    ' Detail cells are written by position: 0 product number, 1 name, 2 batch, 3
                    ' prodpack, 4 quantity, 5 rate, 6 amount; the sales section reads several of
                    ' them back.
                    .MSHFlexGrid1.set_TextMatrix(srno, colno, rsdailysale.Fields("pno1").Value)
                    colno = colno + 1

                    .MSHFlexGrid1.set_TextMatrix(srno, colno, rsdailysale.Fields("product").Value)
                    colno = colno + 1

                    .MSHFlexGrid1.set_TextMatrix(srno, colno, rsdailysale.Fields("batchno").Value)
                    colno = colno + 1

                    .MSHFlexGrid1.set_TextMatrix(srno, colno, rsdailysale.Fields("Prodpack").Value)
                    colno = colno + 1

                    .MSHFlexGrid1.set_TextMatrix(srno, colno, rsdailysale.Fields("pqty").Value)
                    pboxtotq = Val(pboxtotq) + Val(rsdailysale.Fields("pqty").Value)

                    ' CL QTY and CL AMT start as the purchased quantity and amount, so a line with
                    ' no later sales keeps these values.
                    .MSHFlexGrid1.set_TextMatrix(srno, j1, rsdailysale.Fields("pqty").Value)
                    .MSHFlexGrid1.set_TextMatrix(srno, j1 + 1, Format(rsdailysale.Fields("total2").Value, "########0.00"))

                    colno = colno + 1
                    .MSHFlexGrid1.set_TextMatrix(srno, colno, Format(rsdailysale.Fields("purchaserate").Value, "########0.00"))

                    colno = colno + 1
                    ' pbox1 records the PUR AMT column (6), read back when the grand total is
                    ' built.
                    pbox1 = colno

                    .MSHFlexGrid1.set_TextMatrix(srno, colno, Format(rsdailysale.Fields("total2").Value, "########0.00"))

                    pboxrate = Val(pboxrate) + Val(rsdailysale.Fields("total2").Value)

                    ' Clears this line's per-pair tax amounts; Rst_tax2 is walked only to reset
                    ' one slot per column pair.
                    j = 1
                    If Rst_tax2.RecordCount > 0 Then Rst_tax2.MoveFirst()
                    While Rst_tax2.State = ADODB.ObjectStateEnum.adStateOpen AndAlso Not Rst_tax2.EOF
                        arramt(j) = 0
                        j = j + 1
                        Rst_tax2.MoveNext()
                    End While

                    igstpprate = 0
                    cgstpprate = 0
                    sgstpprate = 0
                    utgstpprate = 0
                    cal1 = 0
                    qtysum = Val(qtysum) + Val(rsdailysale.Fields("pqty").Value.ToString)
                    grossamt = Val(rsdailysale.Fields("total2").Value.ToString) + Val(rsdailysale.Fields("excisecstamt").Value.ToString)
                    cal13 = Val(rsdailysale.Fields("discountamount").Value.ToString)
                    cd1 = 0
                    taxname = rsdailysale.Fields("taxper").Value
                    cal15 = Val(rsdailysale.Fields("pqty").Value.ToString)
                    freeqty = Val(rsdailysale.Fields("qtyfree").Value.ToString)
                    pboxrate2 = Val(rsdailysale.Fields("purchaserate").Value.ToString)

                    discper = Val(rsdailysale.Fields("discountper").Value.ToString)

                    cal10 = 0
                    ' cal12 is the MRP used by MRP-based components: orgmrp when it is non-zero,
                    ' otherwise mrp.
                    cal10 = Val(rsdailysale.Fields("orgmrp").Value.ToString)
                    If cal10 <> 0 Then
                        cal12 = cal10
                    Else
                        cal12 = Val(rsdailysale.Fields("mrp").Value.ToString)
                    End If
                    ' Per-unit excise plus CST suffered, with nulls as 0; rate-based components
                    ' add it times the quantity to their base.
                    cl_pexcise = IIf(IsDBNull(rsdailysale.Fields("Excise").Value), 0, rsdailysale.Fields("Excise").Value) + IIf(IsDBNull(rsdailysale.Fields("CstSuffered").Value), 0, rsdailysale.Fields("CstSuffered").Value)
                    freeval = freeval + (pboxrate2 * freeqty)
                    ' Limits Rst_tax to the components of this line's tax plan, matched on the
                    ' trimmed taxper text; the next line replaces the filter.
                    Rst_tax.Filter = "taxname ='" & LTrim(RTrim(taxname)) & "'"
                    cal14 = 0
                    If IsDBNull(rsdailysale.Fields("actualrate").Value) <> True Then
                        cal14 = Val(rsdailysale.Fields("actualrate").Value.ToString)
                    End If

                    srate_f = cal14
                    pbox = Val(rsdailysale.Fields("purchaserate").Value.ToString)
                    Rst_whatform = Nothing
                    Rst_whatform = New ADODB.Recordset
                    ' The clone gives a separate cursor, so scanning for a scheme flag does not
                    ' move Rst_tax; the filter is set on it too so only this line's components are
                    ' scanned.
                    Rst_whatform = Rst_tax.Clone()
                    Rst_whatform.Filter = Rst_tax.Filter
                    pboxrate2 = 0
                    ' The rate becomes actualrate only when actualrate is above zero and one of
                    ' the line's components has schemewisetaxplan above zero; otherwise
                    ' purchaserate is used. E.g. purchaserate 100, actualrate 90 and a scheme
                    ' component give 90.
                    If srate_f > 0 Then
                        schemeFound = False
                        Do Until Rst_whatform.EOF
                            If Rst_whatform.Fields("schemewisetaxplan").Value > 0 Then
                                schemeFound = True
                                Exit Do
                            End If
                            Rst_whatform.MoveNext()
                        Loop

                        If schemeFound Then
                            pboxrate2 = srate_f
                        End If
                    End If

                    If pboxrate2 > 0 Then
                        pboxrate2 = pboxrate2
                    Else
                        pboxrate2 = pbox
                    End If

                    If Rst_tax.RecordCount > 0 Then Rst_tax.MoveFirst()

                    ' Per-line running values: t_ordnary sums the tax of ordinary components
                    ' applied so far and tt_ordnary keeps its first non-zero value; both feed the
                    ' bases of later components.
                    taxamt = 0
                    t_ordnary2 = 0
                    stax = 0
                    t_ordnary = 0
                    tt_ordnary = 0
                    cal8 = 0
                    cd1 = 0
                    total_other = 0

                    While Not Rst_tax.EOF
                        total_other = total_other + t_ordnary

                        aboveddet = Rst_tax.Fields("taxsur").Value
                        ddet = Rst_tax.Fields("afterbefore").Value
                        rateontax = Rst_tax.Fields("taxonrate").Value
                        taxonfree = Rst_tax.Fields("taxonfree").Value
                        calon = Rst_tax.Fields("calculateon").Value
                        lessper = Rst_tax.Fields("lessperonamt").Value

                        ' taxonrate picks the base: 1 is the chosen rate times quantity (plus free
                        ' quantity when taxonfree is set) with discount cal13 = base x discountper
                        ' / 100; 2 is MRP times quantity; 3 is MRP with this component's percent
                        ' taken out, e.g. MRP 112, quantity 10, percent 12 gives 100/112 x 112 x
                        ' 10 = 1000. Bases 2 and 3 carry no discount.
                        If rateontax = 1 Then
                            If taxonfree = False Then
                                cal9 = pboxrate2 * cal15
                                cal16 = pboxrate2 * cal15
                            Else
                                cal9 = pboxrate2 * (cal15 + freeqty)
                                cal16 = pboxrate2 * (cal15 + freeqty)
                            End If

                            If cal2 > 0 Then
                                cal13 = cal2
                            Else
                                cal13 = (cal16 * discper) / 100
                            End If
                        Else
                            If rateontax = 2 Then
                                If taxonfree = False Then
                                    cal9 = cal12 * cal15
                                Else
                                    cal9 = cal12 * (cal15 + freeqty)
                                End If
                                cal13 = 0
                            Else
                                If rateontax = 3 Then
                                    If taxonfree = False Then
                                        cal9 = (100 / (100 + Val(Rst_tax.Fields("percent").Value))) * cal12 * cal15
                                    Else
                                        cal9 = (100 / (100 + Val(Rst_tax.Fields("percent").Value))) * cal12 * (cal15 + freeqty)
                                    End If
                                    cal13 = 0
                                End If
                            End If
                        End If

                        ' Unless calculateon is 2, tax already charged by earlier components on
                        ' this line is added to the base, so later components compound on it.
                        If calon = 2 Then
                            cal9 = cal9
                        Else
                            cal9 = cal9 + t_ordnary
                        End If

                        ' lessperonamt trims the base by that percent first, e.g. 5 on 1000 leaves
                        ' 950.
                        If lessper <> 0 Then
                            cal9 = cal9 - (cal9 * lessper / 100)
                        End If

                        If rateontax = 1 Then
                            If cl_pexcise <> 0 Then
                                cal9 = cal9 + (cl_pexcise * cal15)
                            End If
                        End If
                        If less_val > 0 Then
                            cal13 = cal13 - ((cal13 * less_val) / 100)
                        End If

                        taxamt = 0

                        cal5 = cal9
                        cal8 = cal5

                        ' A component whose percent is below zero adds nothing. For taxsur 2 the
                        ' base switches to earlier tax: tt_ordnary when calculateon is 2,
                        ' otherwise cd1.
                        If Val(Rst_tax.Fields("percent").Value) >= 0 Then
                            If Rst_tax.Fields("taxsur").Value = 2 Then
                                If calon = 2 Then
                                    cal8 = tt_ordnary
                                Else
                                    cal8 = cd1
                                End If
                            End If

                            ' afterbefore 1 charges tax after the discount. Worked case: rate 100,
                            ' quantity 10, discountper 5, percent 6, calculateon 2: base 1000,
                            ' discount 50, tax (1000 - 50) x 6 / 100 = 57; with afterbefore not 1
                            ' the tax is 1000 x 6 / 100 = 60.
                            If Rst_tax.Fields("afterbefore").Value = 1 Then
                                lessal = cal8 - cal13
                            Else
                                lessal = cal8
                            End If

                            ' taxsur 3 amounts are taken off cal5 and collected in cal_v instead
                            ' of t_ordnary, and taxamt stays 0 for them unless TAXINQTY is set, so
                            ' they add nothing to the grid's tax columns.
                            If Rst_tax.Fields("afterbefore").Value = 1 Then
                                If Rst_tax.Fields("taxsur").Value = 3 Then
                                    cal19 = cd1 - cal19 + (((cal8 - cal13) * Rst_tax.Fields("percent").Value) / 100)
                                    cal_v = cal_v + (((cal8 - cal13) * Rst_tax.Fields("percent").Value) / 100)
                                    cal5 = cal5 - (((cal8 - cal13) * Rst_tax.Fields("percent").Value) / 100)
                                Else
                                    cd1 = cd1 - cal19 + (((cal8 - cal13) * Rst_tax.Fields("percent").Value) / 100)
                                    t_ordnary = t_ordnary + (((cal8 - cal13) * Rst_tax.Fields("percent").Value) / 100)
                                    taxamt = (((cal8 - cal13) * Rst_tax.Fields("percent").Value) / 100)
                                    cal5 = cal5 + (((cal8 - cal13) * Rst_tax.Fields("percent").Value) / 100)
                                    t_ordnary2 = (cal8 - cal13)
                                End If
                            Else
                                If Rst_tax.Fields("taxsur").Value = 3 Then
                                    cal19 = cd1 - cal19 + (((cal8 - cal13) * Rst_tax.Fields("percent").Value) / 100)
                                    cal_v = cal_v + (((cal8 - cal13) * Rst_tax.Fields("percent").Value) / 100)
                                    cal5 = cal5 - (((cal8 - cal13) * Rst_tax.Fields("percent").Value) / 100)
                                Else
                                    cd1 = cd1 - cal19 + (cal8 * Rst_tax.Fields("percent").Value) / 100
                                    t_ordnary = t_ordnary + (cal8 * Rst_tax.Fields("percent").Value) / 100
                                    taxamt = (cal8 * Rst_tax.Fields("percent").Value) / 100
                                    cal5 = cal5 + (cal8 * Rst_tax.Fields("percent").Value) / 100
                                    t_ordnary2 = cal8
                                End If
                            End If
                            If tt_ordnary = 0 Then
                                tt_ordnary = t_ordnary
                            End If
                            If Rst_tax.Fields("taxsur").Value = 1 Then
                                cal8 = cal5
                            Else
                                If Rst_tax.Fields("taxsur").Value = 3 Then
                                    cal8 = cal5
                                End If
                            End If
                            chkinqty = 0
                            ' A TAXINQTY above zero replaces the percentage tax with a fixed
                            ' amount per unit: quantity 10 at 2 per unit gives taxamt 20.
                            chkinqty = IIf(IsDBNull(Rst_tax.Fields("TAXINQTY").Value), 0, Rst_tax.Fields("TAXINQTY").Value)
                            If chkinqty > 0 Then
                                taxamt = 0
                                taxamt = cal15 * Rst_tax.Fields("TAXINQTY").Value
                            End If

                            ' Finds this component's account in rs_party, then looks for the
                            ' column pair with the same account name and percent; j counts along
                            ' Rst_tax2 so it sits on that pair's slot when they match.
                            rs_party.Filter = "pcode=" & Rst_tax.Fields("account").Value
                            cal11 = 0
                            j = 1
                            If Rst_tax2.RecordCount > 0 Then Rst_tax2.MoveFirst()

                            While Rst_tax2.State = ADODB.ObjectStateEnum.adStateOpen AndAlso Not Rst_tax2.EOF
                                If rs_party.Fields("pname").Value = Rst_tax2.Fields("pname").Value And Val(Rst_tax2.Fields("percent").Value) = Val(Rst_tax.Fields("percent").Value) Then
                                    If rs.Fields("mr").Value > 0 Then
                                        If Not IsDBNull(Rst_tax.Fields("GSTTYPE").Value) Then
                                            If Val(Rst_tax.Fields("GSTTYPE").Value) = 0 Then
                                                cgstpprate = Val(cgstpprate) + Val(Format(Val(taxamt), "########0.00"))
                                                cgstpprateoth = Val(cgstpprateoth) + Val(Format(Val(taxamt), "########0.00"))
                                            Else
                                                If Val(Rst_tax.Fields("GSTTYPE").Value) = 1 Then
                                                    sgstpprate = Val(sgstpprate) + Val(Format(Val(taxamt), "########0.00"))
                                                    sgstpprateoth = Val(sgstpprateoth) + Val(Format(Val(taxamt), "########0.00"))
                                                Else
                                                    If Val(Rst_tax.Fields("GSTTYPE").Value) = 2 Then
                                                        igstpprate = Val(igstpprate) + Val(Format(Val(taxamt), "########0.00"))
                                                        igstpprateoth = Val(igstpprateoth) + Val(Format(Val(taxamt), "########0.00"))
                                                    Else
                                                        If Val(Rst_tax.Fields("GSTTYPE").Value) = 4 Then
                                                            utgstpprate = Val(utgstpprate) + Val(Format(Val(taxamt), "########0.00"))
                                                            utgstpprateoth = Val(utgstpprateoth) + Val(Format(Val(taxamt), "########0.00"))
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If

                                    ' Amounts are rounded to two decimals through Format before
                                    ' adding, e.g. 57.456 adds 57.46, so the line and grand totals
                                    ' equal the sum of the shown cells. arramt is this line's
                                    ' cell, arrtax the running total for the totals row.
                                    arramt(j) = arramt(j) + CDbl(Format(Val(taxamt), "########0.00"))
                                    arrtax(j) = arrtax(j) + CDbl(Format(Val(taxamt), "########0.00"))
                                End If

                                j = j + 1
                                Rst_tax2.MoveNext()
                            End While

                        End If

                        Rst_tax.MoveNext()
                    End While

                    rs_party.Filter = ADODB.FilterGroupEnum.adFilterNone

                    ' Writes each pair from column startrow1, stepping two columns: the percent
                    ' from arrper and this line's amount from arramt, summed into cal21. With
                    ' pairs at 7-8 and 9-10 the loop runs for 7 and 9 and stops at 11.
                    rowc221 = startrow1
                    cal20 = CInt(strlastcol)
                    cal21 = 0
                    taxidx = 1

                    While rowc221 <= cal20
                        .MSHFlexGrid1.set_TextMatrix(srno, rowc221, Val(arrper(taxidx)))
                        .MSHFlexGrid1.set_TextMatrix(srno, rowc221 + 1, Format(Val(arramt(taxidx)), "########0.00"))
                        cal21 = Val(cal21) + Val(arramt(taxidx))
                        taxidx = taxidx + 1
                        rowc221 = rowc221 + 2
                    End While

                    ' TAX is the line's summed tax and TOTAL AMT adds it to the line's purchase
                    ' amount, e.g. 1000 plus 57 gives 1057.00.
                    .MSHFlexGrid1.set_TextMatrix(srno, cal20 + 1, Format(Val(cal21), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(srno, cal20 + 2, Format(Val(rsdailysale.Fields("total2").Value) + Val(cal21), "########0.00"))

                    srno = .MSHFlexGrid1.rows
                    .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
                    ' paramtag counts detail lines for the Total caption.
                    paramtag = paramtag + 1

                    rsdailysale.MoveNext()
                End While

            End If
            ' Appending here leaves one blank row between the last detail line and the totals row.
            srno = .MSHFlexGrid1.rows
            .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
            .MSHFlexGrid1.row = srno
            .MSHFlexGrid1.col = 1
            .MSHFlexGrid1.cellbackcolor = Color.Yellow
            .MSHFlexGrid1.cellFontBold = True
            ' Totals row: line count in column 1, summed quantity in column 4 and summed purchase
            ' amount in column 6.
            .MSHFlexGrid1.set_TextMatrix(srno, 1, "Total:" & Val(paramtag))

            .MSHFlexGrid1.row = srno
            .MSHFlexGrid1.col = 4
            .MSHFlexGrid1.cellbackcolor = Color.Yellow
            .MSHFlexGrid1.cellFontBold = True
            .MSHFlexGrid1.set_TextMatrix(srno, 4, Val(pboxtotq))
            .MSHFlexGrid1.row = srno
            .MSHFlexGrid1.col = 6
            .MSHFlexGrid1.cellbackcolor = Color.Yellow
            .MSHFlexGrid1.cellFontBold = True
            .MSHFlexGrid1.set_TextMatrix(srno, 6, Format(Val(pboxrate), "########0.00"))

            ' TAX% cells stay empty on the totals row; only the amount cells get arrtax, and
            ' grandtax sums them.
            rowc221 = startrow1
            cal20 = CInt(strlastcol)
            cal21 = 0
            taxidx = 1
            While rowc221 <= cal20
                .MSHFlexGrid1.row = srno
                .MSHFlexGrid1.col = rowc221 + 1
                .MSHFlexGrid1.cellbackcolor = Color.Yellow
                .MSHFlexGrid1.cellFontBold = True
                .MSHFlexGrid1.set_TextMatrix(srno, rowc221 + 1, Format(Val(arrtax(taxidx)), "########0.00"))
                grandtax = grandtax + Val(arrtax(taxidx))
                taxidx = taxidx + 1
                rowc221 = rowc221 + 2
            End While

            .MSHFlexGrid1.row = srno
            .MSHFlexGrid1.col = cal20 + 1
            .MSHFlexGrid1.cellbackcolor = Color.Yellow
            .MSHFlexGrid1.cellFontBold = True
            .MSHFlexGrid1.set_TextMatrix(srno, cal20 + 1, Format(Val(grandtax), "########0.00"))

            .MSHFlexGrid1.row = srno
            .MSHFlexGrid1.col = cal20 + 2
            .MSHFlexGrid1.cellbackcolor = Color.Yellow
            .MSHFlexGrid1.cellFontBold = True
            ' TOTAL AMT reads back the purchase total just written in column pbox1 and adds
            ' grandtax.
            .MSHFlexGrid1.set_TextMatrix(srno, cal20 + 2, Format(Val(.MSHFlexGrid1.get_TextMatrix(srno, pbox1).ToString) + Val(grandtax), "########0.00"))

            ' Back to the first purchase row: its sdate is the lower bound for every sale lookup
            ' below.
            If rsdailysale.RecordCount > 0 Then rsdailysale.MoveFirst()

            ' k1 is the row just above the totals row, the last row the sales scan visits.
            k1 = srno - 1
            srno = .MSHFlexGrid1.rows
            .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
            srno = .MSHFlexGrid1.rows
            .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
            .MSHFlexGrid1.row = srno
            .MSHFlexGrid1.col = 1
            .MSHFlexGrid1.cellbackcolor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(srno, 1, "Sale Info For Above Purchase")

            ' The sales section reuses columns 0 to 6 with the captions below: invoice number and
            ' date, party, quantity, amount, closing quantity and closing amount.
            srno = .MSHFlexGrid1.rows
            .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1

            .MSHFlexGrid1.row = srno
            .MSHFlexGrid1.col = 0
            .MSHFlexGrid1.cellbackcolor = Color.Aqua
            .MSHFlexGrid1.set_TextMatrix(srno, 0, "PNO/INVNO")
            .MSHFlexGrid1.row = srno
            .MSHFlexGrid1.col = 1
            .MSHFlexGrid1.cellbackcolor = Color.Aqua
            .MSHFlexGrid1.set_TextMatrix(srno, 1, "PRODUCT/INVDATE")
            .MSHFlexGrid1.row = srno
            .MSHFlexGrid1.col = 2
            .MSHFlexGrid1.cellbackcolor = Color.Aqua
            .MSHFlexGrid1.set_TextMatrix(srno, 2, "BATCH/PARTY")
            .MSHFlexGrid1.row = srno
            .MSHFlexGrid1.col = 3
            .MSHFlexGrid1.cellbackcolor = Color.Aqua
            .MSHFlexGrid1.set_TextMatrix(srno, 3, "QTY")

            .MSHFlexGrid1.row = srno
            .MSHFlexGrid1.col = 4
            .MSHFlexGrid1.cellbackcolor = Color.Aqua
            .MSHFlexGrid1.set_TextMatrix(srno, 4, "AMOUNT")

            .MSHFlexGrid1.row = srno
            .MSHFlexGrid1.col = 5
            .MSHFlexGrid1.cellbackcolor = Color.Aqua
            .MSHFlexGrid1.set_TextMatrix(srno, 5, "CL QTY")

            .MSHFlexGrid1.row = srno
            .MSHFlexGrid1.col = 6
            .MSHFlexGrid1.cellbackcolor = Color.Aqua
            .MSHFlexGrid1.set_TextMatrix(srno, 6, "CL AMT")

            srno = .MSHFlexGrid1.rows
            .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1

            ' Fast mode issues one sales query for all lines: sstr collects distinct product
            ' numbers and sstr1 distinct quoted batch values from the detail rows. Wrapping both
            ' the list and the value in commas before InStr makes the duplicate test match whole
            ' entries, so 5 is not taken as present in "15".
            If dorlelioUseFastMode Then
                sstr = ""
                sstr1 = ""
                For iil = rowc11 To k1
                    If sstr = "" Then
                        sstr = Val(.MSHFlexGrid1.get_TextMatrix(iil, 0).ToString)
                    Else
                        If InStr("," & sstr & ",", "," & Val(.MSHFlexGrid1.get_TextMatrix(iil, 0).ToString) & ",") = 0 Then sstr = sstr & "," & Val(.MSHFlexGrid1.get_TextMatrix(iil, 0).ToString)
                    End If

                    ' Single quotes in batch values are doubled so they stay literal inside the
                    ' quoted SQL list.
                    batchval = Replace(.MSHFlexGrid1.get_TextMatrix(iil, 2).ToString, "'", "''")
                    If sstr1 = "" Then
                        sstr1 = "'" & batchval & "'"
                    Else
                        If InStr("," & sstr1 & ",", ",'" & batchval & "',") = 0 Then sstr1 = sstr1 & ",'" & batchval & "'"
                    End If
                Next

                If sstr <> "" AndAlso sstr1 <> "" Then
                    ' The date is formatted month first with escaped slashes, so the # date
                    ' literal reads the same whatever the regional settings. The test is strictly
                    ' later-than, so sales on the purchase date are left out.
                    qry = "Select sale.invno,sale.invdate,party.pname as party,party.pcode,saledetail.pno1,saledetail.batchno,saledetail.quantity,saledetail.amount from (sale left join saledetail on sale.invno=saledetail.invno)left join party on sale.pcode=party.pcode where sale.invdate > #" & Format(CDate(rsdailysale.Fields("sdate").Value), "MM\/dd\/yyyy") & "# and saledetail.pno1 in (" & sstr & ") and saledetail.batchno in (" & sstr1 & ")"

                    rsFast = New ADODB.Recordset
                    rsFast.Open(qry, purconn, 3)
                End If
            End If

            ' One pass per purchase row from rowc11 to k1, taking product number, name, batch,
            ' quantity and rate back out of the grid cells written above.
            For k = rowc11 To k1

                ' In fast mode the shared recordset is narrowed by Filter to this row's product
                ' and batch; otherwise a separate query runs per row, where a null batch number
                ' compares as an empty string.
                If dorlelioUseFastMode AndAlso Not IsNothing(rsFast) Then
                    batchval = Replace(.MSHFlexGrid1.get_TextMatrix(k, 2).ToString, "'", "''")
                    filterval = "pno1=" & Val(.MSHFlexGrid1.get_TextMatrix(k, 0).ToString) & " and batchno='" & batchval & "'"
                    rsFast.Filter = filterval
                    rsdailysale11 = rsFast
                Else
                    qry = "Select sale.invno,sale.invdate,party.pname as party,party.pcode,saledetail.quantity,saledetail.amount from (sale left join saledetail on sale.invno=saledetail.invno)left join party on sale.pcode=party.pcode where sale.invdate > #" & Format(CDate(rsdailysale.Fields("sdate").Value), "MM\/dd\/yyyy") & "# and saledetail.pno1=" & Val(.MSHFlexGrid1.get_TextMatrix(k, 0).ToString) & " and iif(isnull(saledetail.batchno),'',saledetail.batchno)='" & Replace(.MSHFlexGrid1.get_TextMatrix(k, 2).ToString, "'", "''") & "'"
                    rsdailysale11 = Nothing
                    rsdailysale11 = New ADODB.Recordset
                    rsdailysale11.Open(qry, purconn, 3)
                End If
                ' Rows whose product and batch have no later sales get no section; their CL QTY
                ' and CL AMT keep the purchased values.
                If rsdailysale11.RecordCount > 0 Then
                    salecnt = 0
                    saleqty = 0
                    saleamt = 0
                    clqtysum = 0
                    clamt = 0
                    .MSHFlexGrid1.row = srno
                    .MSHFlexGrid1.col = 0
                    .MSHFlexGrid1.cellbackcolor = Color.Yellow

                    .MSHFlexGrid1.set_TextMatrix(srno, 0, Val(.MSHFlexGrid1.get_TextMatrix(k, 0).ToString))

                    .MSHFlexGrid1.row = srno
                    .MSHFlexGrid1.col = 1
                    .MSHFlexGrid1.cellbackcolor = Color.Yellow

                    .MSHFlexGrid1.set_TextMatrix(srno, 1, .MSHFlexGrid1.get_TextMatrix(k, 1).ToString)

                    purqty = 0
                    ' purqty is the purchased quantity from column 4 and cl_prate the purchase
                    ' rate from column 5; closing amounts are valued at that rate.
                    purqty = Val(.MSHFlexGrid1.get_TextMatrix(k, 4).ToString)
                    cl_prate = 0
                    cl_prate = Val(.MSHFlexGrid1.get_TextMatrix(k, 5).ToString)

                    .MSHFlexGrid1.row = srno
                    .MSHFlexGrid1.col = 2
                    .MSHFlexGrid1.cellbackcolor = Color.Yellow

                    .MSHFlexGrid1.set_TextMatrix(srno, 2, .MSHFlexGrid1.get_TextMatrix(k, 2).ToString)

                    ' kl starts as the purchased quantity and drops by each sale's quantity,
                    ' giving the running closing quantity.
                    kl = Val(.MSHFlexGrid1.get_TextMatrix(k, 4).ToString)

                    srno = .MSHFlexGrid1.rows
                    .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1

                    If rsdailysale11.RecordCount > 0 Then
                        While Not rsdailysale11.EOF
                            .MSHFlexGrid1.set_TextMatrix(srno, 0, rsdailysale11.Fields("invno").Value)
                            .MSHFlexGrid1.set_TextMatrix(srno, 1, Format(CDate(rsdailysale11.Fields("invdate").Value), "dd/MM/yy"))
                            .MSHFlexGrid1.set_TextMatrix(srno, 2, rsdailysale11.Fields("party").Value)
                            .MSHFlexGrid1.set_TextMatrix(srno, 3, Val(rsdailysale11.Fields("quantity").Value.ToString))

                            saleqty = Val(saleqty) + Val(rsdailysale11.Fields("quantity").Value.ToString)
                            ' srate1 picks the amount shown for each sale: the sale's own amount,
                            ' or its quantity valued at the purchase rate.
                            If srate1 Then
                                .MSHFlexGrid1.set_TextMatrix(srno, 4, Format(Val(rsdailysale11.Fields("amount").Value.ToString), "########0.00"))
                                saleamt = saleamt + Val(rsdailysale11.Fields("amount").Value.ToString)
                            Else
                                .MSHFlexGrid1.set_TextMatrix(srno, 4, Format(Val(rsdailysale11.Fields("quantity").Value.ToString) * Val(cl_prate), "########0.00"))
                                saleamt = saleamt + Val(Val(rsdailysale11.Fields("quantity").Value.ToString) * Val(cl_prate))
                            End If

                            ' Worked case: purchased 10, sales of 4 then 7 show closing quantities
                            ' 6 and -1; after the second sale saleqty 11 reaches 10 and the loop
                            ' stops, so later sales are not listed.
                            amt2 = Val(kl) - Val(rsdailysale11.Fields("quantity").Value.ToString)
                            kl = amt2
                            .MSHFlexGrid1.set_TextMatrix(srno, 5, Val(amt2))
                            clqtysum = clqtysum + Val(amt2)
                            .MSHFlexGrid1.set_TextMatrix(srno, 6, Format(Val(amt2) * Val(cl_prate), "########0.00"))
                            ' clamt keeps only the last row's closing amount, which is what the
                            ' section total shows in column 6.
                            clamt = Val(Val(amt2) * Val(cl_prate))

                            salecnt = salecnt + 1
                            srno = .MSHFlexGrid1.rows
                            .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
                            If saleqty >= purqty Then
                                Exit While
                            End If

                            rsdailysale11.MoveNext()
                        End While
                        ' The final closing quantity and its value at the purchase rate replace
                        ' the purchase row's CL QTY and CL AMT.
                        .MSHFlexGrid1.set_TextMatrix(k, j1, Val(amt2))
                        .MSHFlexGrid1.set_TextMatrix(k, j1 + 1, Format(Val(amt2) * Val(cl_prate), "########0.00"))
                    End If

                    .MSHFlexGrid1.row = srno
                    .MSHFlexGrid1.col = 1
                    .MSHFlexGrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.cellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(srno, 1, "Total:")

                    .MSHFlexGrid1.row = srno
                    .MSHFlexGrid1.col = 3
                    .MSHFlexGrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.cellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(srno, 3, Val(saleqty))

                    .MSHFlexGrid1.row = srno
                    .MSHFlexGrid1.col = 4
                    .MSHFlexGrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.cellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(srno, 4, Format(Val(saleamt), "########0.00"))

                    .MSHFlexGrid1.row = srno
                    .MSHFlexGrid1.col = 6
                    .MSHFlexGrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.cellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(srno, 6, Format(Val(clamt), "########0.00"))

                    ' Two appended rows leave a blank gap before the next product's section.
                    srno = .MSHFlexGrid1.rows
                    .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
                    srno = .MSHFlexGrid1.rows
                    .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1
                End If

                ' Only per-row recordsets are closed here; in fast mode rsdailysale11 points at
                ' the shared rsFast, which the remaining rows still need.
                If Not dorlelioUseFastMode Then
                    If rsdailysale11.State = 1 Then rsdailysale11.Close()
                End If

            Next

            ' Clears the filter and closes the shared fast-mode recordset once the scan has
            ' finished.
            If dorlelioUseFastMode AndAlso Not IsNothing(rsFast) Then
                rsFast.Filter = ADODB.FilterGroupEnum.adFilterNone
                If rsFast.State = 1 Then rsFast.Close()
                rsFast = Nothing
            End If

            ' Drops the spare row left by the last append.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows - 1

            If dorlelioUseFastMode Then .MSHFlexGrid1.Redraw = True

            SK_ModGlobal.pmsCloseProcess(et)

            ' Logs the report run with the window caption and at most the first 200 characters of
            ' the heading text.
            WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)

        End With
        purconn.Close()

    End Sub

End Class
