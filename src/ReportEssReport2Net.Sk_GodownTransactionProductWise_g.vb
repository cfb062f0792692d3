Imports ADODB
Imports System.Math
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports System.Windows.Forms
Imports System.Drawing
Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Builds a stock-movement report in the passed form's MSHFlexGrid1, listed godown by godown
    ''' and product by product, showing each document that moved stock in or out between the two
    ''' dates with a running balance per product. For each godown number in P_TCOM it reads the
    ''' godown name and runs one UNION of twenty-three queries over sales, packs, samples,
    ''' purchases, challans, transfers, returns, adjustments and stock transfers, filtered by that
    ''' name. It then walks the rows ordered by product, date and type. Rows tagged 'A' add stock
    ''' and rows tagged 'B' remove it. A product's first row takes its opening stock from
    ''' ReturnOpeningStockGodown, and the balance carries from row to row until the product changes.
    ''' Opening, in and out totals gather across all godowns into a final T.Balance row, then the
    ''' form's label and caption are set and LetterFormat decides whether the form is shown.
    ''' </summary>
    Sub Sk_GodownTransactionProductWise_g(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TCOM As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0) 'V26.9.7

        ' With On Error Resume Next, any runtime error (a failed open, a missing field, a bad
        ' conversion) makes execution continue at the next statement, so the grid can end up
        ' partly filled instead of the error reaching the caller.
        On Error Resume Next

        Dim SQLSTR As String
        ' These variables hold SQL text only; each becomes one SELECT in the UNION built for every
        ' godown.
        Dim DSSalePur1 As Object
        Dim DSSalePur2 As Object
        Dim DSSalePur3 As Object
        Dim DSSalePur5 As Object
        Dim DSSalePur6 As Object
        Dim DSSalePur7 As Object
        Dim DSSalePur8 As Object
        Dim DSSalePur9 As Object
        Dim DSSalePur10 As Object

        Dim DSSalePur11 As Object
        Dim DSSalePur12 As Object
        Dim DSSalePur13 As Object

        Dim DSSale2A1 As Object
        Dim DSSale2A2 As Object
        Dim DSSale2A3 As Object
        Dim DSSale2A4 As Object
        Dim DSSale2A5 As Object
        Dim DSSale2A6 As Object
        Dim DSSale2A7 As Object
        Dim DSSale2A8 As Object
        Dim DSSale2A9 As Object
        Dim DSSale2A10 As Object
        Dim DSSale2A11 As Object

        ' Exbal, pr_Addqty and the P_Qty counters hold the quantities of one document row and are
        ' reset for each row; P_NetStock alone carries forward, and only within one product.
        Dim Exbal As Double
        Dim pr_Addqty As Double
        ' These are Object because they hold either a formatted string or the integer 0.
        Dim pr_qty As Object
        Dim pr_free As Object
        Dim pr_repl As Object
        Dim P_QtyAdd As Double
        Dim P_QtyFree As Double
        Dim P_QtyRepl As Double
        Dim P_QtyMinus As Double
        Dim P_QtyFreeMinus As Double
        Dim P_QtyReplMinus As Double
        Dim P_NetStock As Double
        Dim r3 As Integer
        Dim P_Company As String
        Dim p_product1 As String
        Dim RCount As Integer
        Dim c1 As String
        Dim c2 As String

        ' OS_ope holds the current product's opening stock until it has entered the first row's
        ' balance; OS_rec adds up openings across all godowns and products for the T.Balance row.
        Dim OS_ope As Double
        Dim OS_rec As Double

        ' The connection stays open for the godown recordset and every per-godown query, and is
        ' closed only after the totals row is written.
        Dim conn As ADODB.Connection = New ADODB.ConnectionClass
        conn.Open(constring)
        ' Setting Rows and Cols to zero before Clear discards rows, cells and formatting left by
        ' an earlier report on the same form.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        Dim cn3 As ADODB.Recordset = New ADODB.RecordsetClass
        Dim cn4 As ADODB.Recordset = New ADODB.RecordsetClass

        myform.MSHFlexGrid1.Clear()
        myform.MSHFlexGrid1.Rows = 1
        ' Thirteen columns: date, document or product text, opening quantity, three in-quantities
        ' and their total, three out-quantities and their total, running balance and cases.
        myform.MSHFlexGrid1.set_Cols(13)
        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "DATE")
        myform.MSHFlexGrid1.set_ColWidth(0, 1300)
        ' Widths are in twips. Alignment 1 is left-centre for the two text columns and 7 is
        ' right-centre for the numeric columns from column 2 onward.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

        myform.MSHFlexGrid1.set_TextMatrix(0, 1, "PRODUCT NAME/NO")
        myform.MSHFlexGrid1.set_ColWidth(1, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)

        myform.MSHFlexGrid1.set_TextMatrix(0, 2, "OP.QTY")
        myform.MSHFlexGrid1.set_ColWidth(2, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(2, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 7)

        myform.MSHFlexGrid1.set_TextMatrix(0, 3, "IN QTY")
        myform.MSHFlexGrid1.set_ColWidth(3, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(3, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 7)

        myform.MSHFlexGrid1.set_TextMatrix(0, 4, "FREE")
        myform.MSHFlexGrid1.set_ColWidth(4, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)

        myform.MSHFlexGrid1.set_TextMatrix(0, 5, "RPL")
        myform.MSHFlexGrid1.set_ColWidth(5, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)

        myform.MSHFlexGrid1.set_TextMatrix(0, 6, "IN TOTAL")
        myform.MSHFlexGrid1.set_ColWidth(6, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 7)

        myform.MSHFlexGrid1.set_TextMatrix(0, 7, "OUT QTY")
        myform.MSHFlexGrid1.set_ColWidth(7, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(7, 7)

        myform.MSHFlexGrid1.set_TextMatrix(0, 8, "FREE")
        myform.MSHFlexGrid1.set_ColWidth(8, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(8, 7)

        myform.MSHFlexGrid1.set_TextMatrix(0, 9, "RPL")
        myform.MSHFlexGrid1.set_ColWidth(9, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(9, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(9, 7)

        myform.MSHFlexGrid1.set_TextMatrix(0, 10, "OUT TOTAL")
        myform.MSHFlexGrid1.set_ColWidth(10, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(10, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(10, 7)


        myform.MSHFlexGrid1.set_TextMatrix(0, 11, "PROD BALANCE")
        myform.MSHFlexGrid1.set_ColWidth(11, 1700)
        myform.MSHFlexGrid1.set_ColAlignment(11, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(11, 7)

        myform.MSHFlexGrid1.set_TextMatrix(0, 12, "CASES")
        myform.MSHFlexGrid1.set_ColWidth(12, 1700)
        myform.MSHFlexGrid1.set_ColAlignment(12, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(12, 7)

        ' P_Company first holds the raw P_TCOM text, which goes into the report title; inside the
        ' loop each godown name overwrites it.
        P_Company = P_TCOM
        r3 = myform.MSHFlexGrid1.Rows
        ' One blank row is left under the header before the first godown.
        myform.MSHFlexGrid1.Rows = r3 + 1


        ' P_TCOM is placed unquoted inside IN(...), so it must already be a comma-separated list
        ' of godown numbers in SQL form; godowns are then handled alphabetically by name.
        c1 = "SELECT GODOWN.GODOWNNAME, GODOWN.GODOWNNO FROM GODOWN where GODOWN.GODOWNNO IN(" & P_TCOM & ") " & _
                 " ORDER BY GODOWNNAME"

        cn4.Open(c1, conn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        Dim repno As String
        ' The title is built before the loop, so it shows the P_TCOM text rather than a godown
        ' name. Dates use dd/MM/yy.
        repno = "Product Wise Godown Transaction From " & (Format(cdt1, "dd/MM/yy")) & " To " & (Format(cdt2, "dd/MM/yy")) & " - " & P_Company

        ' DSSaleqty gathers the IN TOTAL of each document row and DSSalefree the OUT TOTAL, across
        ' all godowns, for the final row.
        Dim DSSaleqty As Double
        Dim DSSalefree As Double
        While cn4.EOF = False

            ' Each godown gets a bold yellow header row with its name in column 1.
            r3 = myform.MSHFlexGrid1.Rows

            myform.MSHFlexGrid1.Rows = r3 + 1
            myform.MSHFlexGrid1.Row = r3
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(r3, 1, cn4.Fields("GODOWNNAME").Value)

            ' From here P_Company is the godown name that each query below compares, after
            ' trimming, against its Godownname column, or StockTransfer's ToGno or FromGno.
            P_Company = cn4.Fields("GODOWNNAME").Value

            ' Each SELECT returns the same eight columns: Type, Sno as a prefix plus document
            ' number, Sdate, Pno1, Product, Qty, Free and Rpl, summed per document and product.
            ' Dates go between # marks as Access-style date literals, so p_Dt1 and p_Dt2 must be
            ' in a form the database reads that way. Single quotes in the godown name are doubled
            ' so the string literal stays intact.
            DSSalePur1 = "SELECT 'B' As Type,'SALE-' + Sale.Invno As Sno,Sale.Invdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(saledetail.quantity) As Qty,Sum(saledetail.freequantity) As Free,Sum(saledetail.repQty) As Rpl FROM (Sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN PRoduct On Saledetail.Pno1 = Product.Pno1 " & _
                             "Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(Saledetail.Godownname)) = '" & Replace(LTrim(RTrim(P_Company)), "'", "''") & "' Group By Sale.Invno,Sale.Invdate,Product.Pno1,Product.Pname"
            DSSalePur2 = "SELECT 'B' As Type,'PACK-' + Pack.Invno As Sno,Pack.Invdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(Packdetail.quantity) As Qty,Sum(Packdetail.freequantity) As Free,Sum(Packdetail.repqty) As Rpl FROM (Pack INNER JOIN Packdetail ON Pack.invno = Packdetail.invno) INNER JOIN PRoduct On Packdetail.Pno1 = Product.Pno1 " & _
                            "Where Pack.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(Packdetail.Godownname)) = '" & Replace(LTrim(RTrim(P_Company)), "'", "''") & "' Group By Pack.Invno,Pack.Invdate,Product.Pno1,Product.Pname"
            ' Where a source has no replacement column the query returns the text '0' for Rpl,
            ' which the row loop reads as zero.
            DSSalePur3 = "SELECT 'B' As Type,'SMP-' + Sample.Invno As Sno,Sample.Invdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(Sampledetail.quantity) As Qty,Sum(Sampledetail.freequantity) As Free,'0' As Rpl FROM (Sample INNER JOIN Sampledetail ON Sample.invno = Sampledetail.invno) INNER JOIN PRoduct On Sampledetail.Pno1 = Product.Pno1 " & _
                            "Where Sample.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(Sampledetail.Godownname)) = '" & Replace(LTrim(RTrim(P_Company)), "'", "''") & "' Group By Sample.Invno,Sample.Invdate,Product.Pno1,Product.Pname"
            ' The last column is named Repl here, but a UNION takes its column names from the
            ' first SELECT, so the loop still reads it as Rpl.
            DSSalePur5 = "SELECT 'B' As Type,'TOUT-' + Transferout.Invno As Sno,Transferout.Invdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(Transferoutdetail.quantity) As Qty,Sum(Transferoutdetail.freequantity) As Free,Sum(Transferoutdetail.repqty) As Repl FROM (Transferout INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) INNER JOIN PRoduct On Transferoutdetail.Pno1 = Product.Pno1 " & _
                            "Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(Transferoutdetail.Godownname)) = '" & Replace(LTrim(RTrim(P_Company)), "'", "''") & "' Group By Transferout.Invno,Transferout.Invdate,Product.Pno1,Product.Pname"
            ' Numeric document numbers go through Str, which puts a leading space before positive
            ' numbers; LTrim and RTrim strip it before the prefix is joined on.
            DSSalePur6 = "SELECT 'B' As Type,'SHRT-' + Ltrim(Rtrim(Str(Shortage.Invno))) As Sno,Shortage.Invdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(Shortagedetail.quantity) As Qty,Sum(Shortagedetail.freequantity) As Free,'0' As Rpl FROM (Shortage INNER JOIN Shortagedetail ON Shortage.invno = Shortagedetail.invno) INNER JOIN PRoduct On Shortagedetail.Pno1 = Product.Pno1 " & _
                            "Where Shortage.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(Shortagedetail.Godownname)) = '" & Replace(LTrim(RTrim(P_Company)), "'", "''") & "' Group By Shortage.Invno,Shortage.Invdate,Product.Pno1,Product.Pname"
            DSSalePur7 = "SELECT 'B' As Type,'BRK-' + Ltrim(Rtrim(Str(Breakage.Invno))) As Sno,Breakage.Invdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(Breakagedetail.quantity) As Qty,Sum(Breakagedetail.freequantity) As Free,'0' As Rpl FROM (Breakage INNER JOIN Breakagedetail ON Breakage.invno = Breakagedetail.invno) INNER JOIN PRoduct On Breakagedetail.Pno1 = Product.Pno1 " & _
                            "Where Breakage.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(Breakagedetail.Godownname)) = '" & Replace(LTrim(RTrim(P_Company)), "'", "''") & "' Group By Breakage.Invno,Breakage.Invdate,Product.Pno1,Product.Pname"
            DSSalePur8 = "SELECT 'B' As Type,'HOLD-' + Ltrim(Rtrim(Str(Hold.Invno))) As Sno,Hold.Invdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(Holddetail.quantity) As Qty,Sum(Holddetail.freequantity) As Free,'0' As Rpl FROM (Hold INNER JOIN Holddetail ON Hold.invno = Holddetail.invno) INNER JOIN PRoduct On Holddetail.Pno1 = Product.Pno1" & _
                            " Where Hold.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(Holddetail.Godownname)) = '" & Replace(LTrim(RTrim(P_Company)), "'", "''") & "' Group BY Hold.Invno,Hold.Invdate,Product.Pno1,Product.Pname"
            DSSalePur9 = "SELECT 'B' As Type,'RLS-' + Ltrim(Rtrim(Str(Release.Invno))) As Sno,Release.Invdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(Releasedetail.quantity) As Qty,Sum(Releasedetail.freequantity) As Free,'0' As Rpl FROM (Release INNER JOIN Releasedetail ON Release.invno = Releasedetail.invno) INNER JOIN PRoduct On Releasedetail.Pno1 = Product.Pno1" & _
                            " Where Release.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(Releasedetail.Godownname)) = '" & Replace(LTrim(RTrim(P_Company)), "'", "''") & "' Group By Release.Invno,Release.Invdate,Product.Pno1,Product.Pname"
            ' Because Party is joined on Party.Pcode = Product.Company with inner joins, queries
            ' written this way include only products whose Company has a matching Party row.
            DSSalePur10 = "SELECT 'B' As Type,'ROUT-' + Ltrim(Rtrim(Str(Replaceout.Invno))) As Sno,Replaceout.Invdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(Replaceoutdetail.quantity) As Qty,Sum(Replaceoutdetail.freequantity) As Free,'0' As Rpl FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Replaceoutdetail ON product.pno1 = Replaceoutdetail.pno1) INNER JOIN Replaceout ON Replaceoutdetail.invno = Replaceout.invno " & _
                            "Where Replaceout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(Replaceoutdetail.Godownname)) = '" & Replace(LTrim(RTrim(P_Company)), "'", "''") & "' Group By Replaceout.Invno,Replaceout.Invdate,Product.Pno1,Product.Pname"
            ' Debit, credit and replace-in lines count only when their detail Status is 'F'.
            DSSalePur11 = "SELECT 'B' As Type,'DBT-' + Debit.Creditno As Sno,Debit.Creditdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(Debitdetail.quantity) As Qty,Sum(Debitdetail.quantityfree) As Free,'0' As Rpl FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Debitdetail ON product.pno1 = Debitdetail.pno1) INNER JOIN Debit ON Debitdetail.creditno = Debit.creditno " & _
                            "Where Debitdetail.Status = 'F' And Debit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(Debitdetail.Godownname)) = '" & Replace(LTrim(RTrim(P_Company)), "'", "''") & "' Group By Debit.Creditno,Debit.Creditdate,Product.Pno1,Product.Pname"
            ' Surplus is the first type 'A' query. Surplus, purchase, challan, credit,
            ' transfer-in, replace-in, the three return queries tied to sale, pack and
            ' transfer-out, and stock transfers into the godown add stock; the remaining queries
            ' take it away.
            DSSalePur12 = "SELECT 'A' As Type,'SUR-' + Ltrim(Rtrim(Str(Surplus.Invno))) As Sno,Surplus.Invdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(Surplusdetail.quantity) As Qty,Sum(Surplusdetail.freequantity) As Free,'0' As Rpl FROM (Surplus INNER JOIN Surplusdetail ON Surplus.invno = Surplusdetail.invno) INNER JOIN PRoduct On Surplusdetail.Pno1 = Product.Pno1 " & _
                            "Where Surplus.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(Surplusdetail.Godownname)) = '" & Replace(LTrim(RTrim(P_Company)), "'", "''") & "' Group By Surplus.Invno,Surplus.Invdate,Product.Pno1,Product.Pname"
            DSSalePur13 = "SELECT 'A' As Type,'PUR-' + Purchase.Sno As Sno,Purchase.Sdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(Purchasedetail.Qtybilled) As Qty,Sum(Purchasedetail.qtyfree) As Free,Sum(Purchasedetail.qtyrepl) As Repl FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Purchasedetail ON product.pno1 = Purchasedetail.pno1) INNER JOIN Purchase ON Purchasedetail.Sno = Purchase.Sno " & _
                            "Where Purchase.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(Purchasedetail.Godownname)) = '" & Replace(LTrim(RTrim(P_Company)), "'", "''") & "' Group By Purchase.Sno,Purchase.Sdate,Product.Pno1,Product.Pname"
            DSSale2A1 = "SELECT 'A' As Type,'CHLN-' + Challan.Sno As Sno,Challan.Sdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(Challandetail.Qtybilled) As Qty,Sum(Challandetail.qtyfree) As Free,'0' As Rpl FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Challandetail ON product.pno1 = Challandetail.pno1) INNER JOIN Challan ON Challandetail.Sno = Challan.Sno " & _
                            "Where Challan.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(Challandetail.Godownname)) = '" & Replace(LTrim(RTrim(P_Company)), "'", "''") & "' Group By Challan.Sno,Challan.Sdate,Product.Pno1,Product.Pname"
            DSSale2A2 = "SELECT 'A' As Type,'CDT-' + Credit.Creditno As Sno,Credit.Creditdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(creditdetail.quantity) As Qty,Sum(creditdetail.quantityfree) As Free,'0' As Rpl FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN creditdetail ON product.pno1 = creditdetail.pno1) INNER JOIN credit ON creditdetail.creditno = credit.creditno " & _
                            "Where Creditdetail.Status = 'F' And Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(Creditdetail.Godownname)) = '" & Replace(LTrim(RTrim(P_Company)), "'", "''") & "' Group By Credit.Creditno,Credit.Creditdate,Product.Pno1,Product.Pname"
            DSSale2A3 = "SELECT 'A' As Type,'TIN-' + Transferin.Sno As Sno,Transferin.Sdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(Transferindetail.Qtybilled) As Qty,Sum(Transferindetail.qtyfree) As Free,Sum(Transferindetail.qtyrepl) As Rpl FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Transferindetail ON product.pno1 = Transferindetail.pno1) INNER JOIN Transferin ON Transferindetail.Sno = Transferin.Sno " & _
                            "Where Transferin.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(Transferindetail.Godownname)) = '" & Replace(LTrim(RTrim(P_Company)), "'", "''") & "' Group By Transferin.Sno,Transferin.Sdate,Product.Pno1,Product.Pname"
            DSSale2A4 = "SELECT 'A' As Type,'RIN-' + Ltrim(Rtrim(Str(Replacein.Creditno))) As Sno,Replacein.Creditdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(Replaceindetail.quantity) As Qty,Sum(Replaceindetail.quantityfree) As Free,'0' As Rpl FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN Replaceindetail ON product.pno1 = Replaceindetail.pno1) INNER JOIN Replacein ON Replaceindetail.creditno = Replacein.creditno " & _
                            "Where Replaceindetail.Status = 'F' And Replacein.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(Replaceindetail.Godownname)) = '" & Replace(LTrim(RTrim(P_Company)), "'", "''") & "' Group By Replacein.Creditno,Replacein.Creditdate,Product.Pno1,Product.Pname"
            ' Sales returns are linked to the sale through Salesreturndetail.Creditno and are
            ' filtered and dated by the sale's Invdate. They carry the same SALE- prefix as the
            ' sale but type 'A', so a sale and its return show as separate rows. The pack and
            ' transfer-out return queries below follow the same pattern.
            DSSale2A5 = "SELECT 'A' As Type,'SALE-' + Sale.Invno As Sno,Sale.Invdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(Salesreturndetail.quantity) As Qty,Sum(Salesreturndetail.quantityfree) As Free,'0' As Rpl FROM (Sale INNER JOIN Salesreturndetail ON sale.invno = Salesreturndetail.Creditno) INNER JOIN PRoduct On Salesreturndetail.Pno1 = Product.Pno1 " & _
           "Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(Salesreturndetail.Godownname)) = '" & Replace(LTrim(RTrim(P_Company)), "'", "''") & "' Group By Sale.Invno,Sale.Invdate,Product.Pno1,Product.Pname"
            DSSale2A6 = "SELECT 'A' As Type,'PACK-' + Pack.Invno As Sno,Pack.Invdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(Packreturndetail.quantity) As Qty,Sum(Packreturndetail.quantityfree) As Free,'0' As Rpl FROM (Pack INNER JOIN Packreturndetail ON Pack.invno = Packreturndetail.Creditno) INNER JOIN PRoduct On Packreturndetail.Pno1 = Product.Pno1 " & _
           "Where Pack.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(Packreturndetail.Godownname)) = '" & Replace(LTrim(RTrim(P_Company)), "'", "''") & "' Group By Pack.Invno,Pack.Invdate,Product.Pno1,Product.Pname"
            DSSale2A7 = "SELECT 'A' As Type,'TOUT-' + Transferout.Invno As Sno,Transferout.Invdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(toutreturndetail.quantity) As Qty,Sum(toutreturndetail.quantityfree) As Free,'0' As Rpl FROM (Transferout INNER JOIN toutreturndetail ON Transferout.invno = toutreturndetail.Creditno) INNER JOIN PRoduct On toutreturndetail.Pno1 = Product.Pno1 " & _
           "Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(toutreturndetail.Godownname)) = '" & Replace(LTrim(RTrim(P_Company)), "'", "''") & "' Group By Transferout.Invno,Transferout.Invdate,Product.Pno1,Product.Pname"

            ' Purchase and transfer-in returns reuse the PUR- and TIN- prefixes with type 'B',
            ' taking stock out on the original document's date.
            DSSale2A8 = "SELECT 'B' As Type,'PUR-' + Purchase.Sno As Sno,Purchase.Sdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(PurReturnDetail.Quantity) As Qty,Sum(PurReturnDetail.Quantityfree ) As Free,'0' As Rpl FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN PurReturnDetail ON product.pno1 = PurReturnDetail.pno1) INNER JOIN Purchase ON PurReturnDetail.Creditno = Purchase.Sno " & _
                         "Where Purchase.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(PurReturnDetail.Godownname)) = '" & Replace(LTrim(RTrim(P_Company)), "'", "''") & "' Group By Purchase.Sno,Purchase.Sdate,Product.Pno1,Product.Pname"

            DSSale2A9 = "SELECT 'B' As Type,'TIN-' + Transferin.Sno As Sno,Transferin.Sdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(TinReturnDetail.Quantity) As Qty,Sum(TinReturnDetail.Quantityfree) As Free,'0' As Rpl FROM ((Party INNER JOIN product On Party.Pcode = Product.Company) INNER JOIN TinReturnDetail ON product.pno1 = TinReturnDetail.pno1) INNER JOIN Transferin ON TinReturnDetail.Creditno = Transferin.Sno " & _
                          "Where Transferin.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(TinReturnDetail.Godownname)) = '" & Replace(LTrim(RTrim(P_Company)), "'", "''") & "' Group By Transferin.Sno,Transferin.Sdate,Product.Pno1,Product.Pname"

            ' A stock transfer counts as in ('A') for the godown named in ToGno and as out ('B')
            ' for the one in FromGno, so a transfer between two listed godowns appears in both
            ' sections. Free and Rpl are fixed at '0'.
            DSSale2A10 = "SELECT 'A' As Type,'STRIN-' + Ltrim(Rtrim(Str(StockTransfer.TransferNo))) As Sno,StockTransfer.Sdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(StockTransfer.Quantity) As Qty,'0' As Free,'0' As Rpl FROM StockTransfer INNER JOIN Product On StockTransfer.Pno1 = Product.Pno1 " & _
                         "Where StockTransfer.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(StockTransfer.ToGno)) = '" & Replace(LTrim(RTrim(P_Company)), "'", "''") & "' Group By StockTransfer.TransferNo,StockTransfer.Sdate,Product.Pno1,Product.Pname"
            DSSale2A11 = "SELECT 'B' As Type,'STROUT-' + Ltrim(Rtrim(Str(StockTransfer.TransferNo))) As Sno,StockTransfer.Sdate As Sdate,Product.Pno1 As Pno1,Product.Pname As Product,Sum(StockTransfer.Quantity) As Qty,'0' As Free,'0' As Rpl FROM StockTransfer INNER JOIN Product On StockTransfer.Pno1 = Product.Pno1 " & _
                         "Where StockTransfer.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And ltrim(rtrim(StockTransfer.FromGno)) = '" & Replace(LTrim(RTrim(P_Company)), "'", "''") & "' Group By StockTransfer.TransferNo,StockTransfer.Sdate,Product.Pno1,Product.Pname"


            ' UNION, unlike UNION ALL, drops rows that match in all eight columns. Ordering by
            ' Product, Sdate, Type keeps each product's rows together and, within one date, puts
            ' 'A' before 'B', so a day's receipts are added before its issues are taken off.
            SQLSTR = "" & DSSalePur1 & " UNION " & DSSalePur2 & " UNION " & DSSalePur3 & " UNION " & DSSalePur5 & " UNION " & DSSalePur6 & " UNION " & DSSalePur7 & " UNION " & DSSalePur8 & " UNION " & DSSalePur9 & " UNION " & DSSalePur10 & " UNION " & _
                    DSSalePur11 & " UNION " & DSSalePur12 & " UNION " & DSSalePur13 & " UNION " & _
                    DSSale2A1 & " UNION " & DSSale2A2 & " UNION " & DSSale2A3 & " UNION " & DSSale2A4 & " UNION " & DSSale2A5 & " UNION " & DSSale2A6 & " UNION " & DSSale2A7 & " UNION " & DSSale2A8 & " UNION " & DSSale2A9 & " UNION " & DSSale2A10 & " UNION " & DSSale2A11 & " Order By Product,Sdate,Type"

            r3 = myform.MSHFlexGrid1.Rows

            ' This reserved row receives the first product's name; if the query returns nothing it
            ' stays blank.
            myform.MSHFlexGrid1.Rows = r3 + 1
            ' p_product1 and c2 are cleared for each godown, so its first row is compared against
            ' an empty name rather than the previous godown's last product.
            p_product1 = ""
            c2 = ""
            ' cn3 is reused for every godown, so it is closed further down before the next godown
            ' opens it again.
            cn3.Open(SQLSTR, conn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            ' With a static cursor RecordCount gives the real row count, so an empty result skips
            ' the row loop.
            RCount = cn3.RecordCount
            If RCount > 0 Then

                While cn3.EOF = False

                    p_product1 = cn3.Fields("Product").Value
                    ' A product break is found by comparing trimmed names against c2, the previous
                    ' row's product. Because rows are sorted by Product, each product forms one
                    ' unbroken run.
                    If LTrim(RTrim(p_product1)) <> LTrim(RTrim(c2)) Then
                        ' The product name goes into column 1 of the row reserved earlier, and its
                        ' opening stock into column 2.
                        myform.MSHFlexGrid1.Row = r3
                        myform.MSHFlexGrid1.Col = 1
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.set_TextMatrix(r3, 1, cn3.Fields("Product").Value)
                        OS_ope = 0
                        ' Opening stock comes from ReturnOpeningStockGodown for this product
                        ' number, the start date cdt1 and the godown name. It is added to OS_rec
                        ' before it is used in the balance.
                        OS_ope = ReturnOpeningStockGodown(constring, cn3.Fields("Pno1").Value, cdt1, P_Company)
                        OS_rec = OS_rec + OS_ope
                        myform.MSHFlexGrid1.set_TextMatrix(r3, 2, OS_ope)
                        ' P_NetStock is zeroed only at a product break, which makes column 11 a
                        ' running balance for each product.
                        P_NetStock = 0
                        P_QtyAdd = 0
                        P_QtyFree = 0
                        P_QtyRepl = 0
                        pr_Addqty = 0
                        P_QtyMinus = 0
                        P_QtyFreeMinus = 0
                        P_QtyReplMinus = 0
                        Exbal = 0
                        ' A new row is appended so the document row that follows sits under the
                        ' product header.
                        r3 = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = r3 + 1
                    End If
                    ' The counters are zeroed on every row, so columns 3 to 10 show this
                    ' document's quantities only, not cumulative ones.
                    P_QtyAdd = 0
                    P_QtyFree = 0
                    P_QtyRepl = 0
                    pr_Addqty = 0
                    P_QtyMinus = 0
                    P_QtyFreeMinus = 0
                    P_QtyReplMinus = 0
                    Exbal = 0

                    c2 = cn3.Fields("Product").Value
                    ' Column 0 takes the document date and column 1 the prefixed document number.
                    myform.MSHFlexGrid1.set_TextMatrix(r3, 0, Format(cn3.Fields("Sdate").Value, "dd/MM/yy"))

                    myform.MSHFlexGrid1.set_TextMatrix(r3, 1, cn3.Fields("Sno").Value)
                    ' A null, zero or negative Qty becomes 0, and the text '0' returned by some
                    ' queries also ends up as 0. A positive Qty is formatted to one to four
                    ' decimal places, which also rounds it. Free and Rpl are handled the same way.
                    If IIf(IsDBNull(cn3.Fields("Qty").Value), 0, cn3.Fields("Qty").Value) > 0 Then
                        pr_qty = Format(Val(cn3.Fields("Qty").Value), "########0.0###")
                    Else
                        pr_qty = 0
                    End If
                    If IIf(IsDBNull(cn3.Fields("Free").Value), 0, cn3.Fields("Free").Value) > 0 Then
                        pr_free = Format(Val(cn3.Fields("Free").Value), "########0.0###")
                    Else
                        pr_free = 0
                    End If
                    If IIf(IsDBNull(cn3.Fields("Rpl").Value), 0, cn3.Fields("Rpl").Value) > 0 Then
                        pr_repl = Format(Val(cn3.Fields("Rpl").Value), "########0.0###")
                    Else
                        pr_repl = 0
                    End If

                    ' For type 'A' rows the in-quantities add up into pr_Addqty while Exbal stays
                    ' 0, so the balance rises. Each Format call rounds to four decimals before the
                    ' value converts back to Double.
                    If cn3.Fields("Type").Value = "A" Then
                        P_QtyAdd = Val(P_QtyAdd) + Val(pr_qty)
                        P_QtyAdd = Format(Val(P_QtyAdd), "########0.0###")
                        P_QtyFree = Val(P_QtyFree) + Val(pr_free)
                        P_QtyFree = Format(Val(P_QtyFree), "########0.0###")
                        P_QtyRepl = Val(P_QtyRepl) + Val(pr_repl)
                        P_QtyRepl = Format(Val(P_QtyRepl), "########0.0###")
                        ' Example: Qty 5, Free 1 and Rpl 0 give pr_Addqty 6. With an opening stock
                        ' of 10 on the product's first row, P_NetStock becomes 0 + 10 + 6 - 0 =
                        ' 16.
                        pr_Addqty = Val(P_QtyAdd) + Val(P_QtyFree) + Val(P_QtyRepl) 'V26.9.7
                        pr_Addqty = Format(Val(pr_Addqty), "########0.0###")
                        P_NetStock = P_NetStock + Val(OS_ope) + Val(pr_Addqty) - Val(Exbal)
                        P_NetStock = Format(Val(P_NetStock), "########0.0###")
                    ElseIf cn3.Fields("Type").Value = "B" Then
                        P_QtyMinus = Val(P_QtyMinus) + Val(pr_qty)
                        P_QtyMinus = Format(Val(P_QtyMinus), "########0.0###")
                        P_QtyFreeMinus = Val(P_QtyFreeMinus) + Val(pr_free)
                        P_QtyFreeMinus = Format(Val(P_QtyFreeMinus), "########0.0###")
                        P_QtyReplMinus = Val(P_QtyReplMinus) + Val(pr_repl)
                        P_QtyReplMinus = Format(Val(P_QtyReplMinus), "########0.0###")
                        Exbal = Val(P_QtyMinus) + Val(P_QtyFreeMinus) + Val(P_QtyReplMinus)
                        Exbal = Format(Val(Exbal), "########0.0###")
                        P_NetStock = P_NetStock + Val(OS_ope) + Val(pr_Addqty) - Val(Exbal)
                        P_NetStock = Format(Val(P_NetStock), "########0.0###")
                    End If


                    ' Clearing OS_ope here means the opening stock enters P_NetStock only on the
                    ' product's first document row.
                    OS_ope = 0
                    ' Columns 3 to 11 get this row's in-quantities, out-quantities, their two
                    ' totals and the running balance.
                    myform.MSHFlexGrid1.set_TextMatrix(r3, 3, Val(P_QtyAdd))
                    myform.MSHFlexGrid1.set_TextMatrix(r3, 4, Val(P_QtyFree))
                    myform.MSHFlexGrid1.set_TextMatrix(r3, 5, Val(P_QtyRepl))
                    myform.MSHFlexGrid1.set_TextMatrix(r3, 6, Val(pr_Addqty))
                    myform.MSHFlexGrid1.set_TextMatrix(r3, 7, Val(P_QtyMinus))
                    myform.MSHFlexGrid1.set_TextMatrix(r3, 8, Val(P_QtyFreeMinus))
                    myform.MSHFlexGrid1.set_TextMatrix(r3, 9, Val(P_QtyReplMinus))
                    myform.MSHFlexGrid1.set_TextMatrix(r3, 10, Val(Exbal))
                    myform.MSHFlexGrid1.set_TextMatrix(r3, 11, Val(P_NetStock))


                    ' The totals for the T.Balance row add up across every godown and product, not
                    ' per godown.
                    DSSaleqty = DSSaleqty + Val(pr_Addqty)
                    DSSalefree = DSSalefree + Val(Exbal)
                    ' The CASES column gets whatever RG_ReturnNoCase returns for the prefixed
                    ' document number.
                    myform.MSHFlexGrid1.set_TextMatrix(r3, 12, RG_ReturnNoCase(cn3.Fields("sno").Value, constring))

                    ' A blank row is appended after each document row, so r3 always points at an
                    ' empty row ready for the next product header or document.
                    r3 = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = r3 + 1


                    cn3.MoveNext()
                End While
            End If
            ' The godown's recordset is closed whether or not it had rows, so the next godown can
            ' reopen cn3.
            cn3.Close()


            cn4.MoveNext()

        End While
        ' After the last godown, r3 indexes the trailing blank row. Adding one row and moving r3
        ' past it places the totals one row lower, with a blank line above them.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        r3 = r3 + 1
        myform.MSHFlexGrid1.Row = r3
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        ' The T.Balance row shows total opening stock in column 2, total in in column 6, total out
        ' in column 10 and the overall balance in column 11, all bold on yellow.
        myform.MSHFlexGrid1.set_TextMatrix(r3, 1, "T.Balance")

        myform.MSHFlexGrid1.Row = r3
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(r3, 2, OS_rec)
        myform.MSHFlexGrid1.Row = r3
        myform.MSHFlexGrid1.Col = 6
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(r3, 6, DSSaleqty)

        myform.MSHFlexGrid1.Row = r3
        myform.MSHFlexGrid1.Col = 10
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(r3, 10, DSSalefree)

        myform.MSHFlexGrid1.Row = r3
        myform.MSHFlexGrid1.Col = 11
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        ' Example: openings totalling 10, an in total of 6 and an out total of 4 give 10 + 6 - 4 =
        ' 12.
        myform.MSHFlexGrid1.set_TextMatrix(r3, 11, OS_rec + DSSaleqty - DSSalefree) 'V26.9.7

        ' Both recordsets are closed before the shared connection.
        cn4.Close()
        conn.Close()

        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        ' FixedRows = 1 keeps the header row fixed, which is the row that the ColAlignmentFixed
        ' settings style.
        myform.MSHFlexGrid1.FixedRows = 1
        myform.Label3.Text = repno

        myform.Text = ("Product Wise Godown Transaction")

        ' LetterFormat 0 shows the form; any other value leaves the filled form hidden.
        If LetterFormat = 0 Then myform.Show() Else myform.Hide() 'V26.9.8
    End Sub
End Class
