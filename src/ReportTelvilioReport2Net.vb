Option Strict Off
Option Explicit On

Imports System.Drawing.Color

Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' Builds a stock-movement grid with one row per product group named in P_group, using the
    ''' connection string in constring. For each group it works out an opening stock as of p_Dt1,
    ''' then the purchases, other-in, sales and other-out within p_Dt1 to p_Dt2, and a closing
    ''' stock. A TOTAL row follows when more than one group is listed. P_RTYPE picks the source
    ''' tables: 1 reads Purchase and Sale, 2 reads TransferIn and Transferout, and 3 adds both
    ''' together. p_Dt1 and p_Dt2 are placed straight inside #...# date literals, so they must
    ''' already be in a form the database parses.
    ''' </summary>
    Public Sub Sk_GroupProductDetailReport_g170318(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String,
                                                   ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal P_group As Object,
                                                   ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "",
                                                   Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' A runtime error does not end the method; execution moves on to the next statement. The
        ' State check at the end closes the connection if the earlier Close was passed over.
        On Error Resume Next
        Dim iRow As Integer, iCnt As Double
        Dim Str1 As String, RptFootNote As String
        Dim GrpName As String
        Dim GroupCount As Integer

        ' These hold the two halves of the P_RTYPE 3 sums (purchase plus transfer-in, sale plus
        ' transfer-out). They are added into purchase, sales or Tpurchase and Tsales once both
        ' queries have run.
        Dim Qtypuropt1 As Double
        Dim QtyTopt1 As Double
        Dim Qtypuropt2 As Double
        Dim QtyTopt2 As Double
        Dim Qtyothd As Double
        Dim Qtycrd As Double
        Dim Qtysalesopt1 As Double
        Dim Qtysaleopt2 As Double

        ' opstk is first the raw opening quantity from Prodstockopening, then is overwritten with
        ' the opening balance as of p_Dt1. The T-prefixed values are per-group figures for the
        ' period.
        Dim opstk As Double
        Dim purchase As Double
        Dim sales As Double
        Dim Tpurchase As Double
        Dim Ttrin As Double
        Dim Tsales As Double
        Dim Tthrow As Double
        Dim Tclstk As Double

        ' These running totals across all groups start at zero, are added to once per group row,
        ' and feed the TOTAL row.
        Dim Topstk As Double
        Dim GTpurchase As Double
        Dim GTtrin As Double
        Dim GTsales As Double
        Dim GTthrow As Double
        Dim GTclstk As Double

        Dim Dnbk As New ADODB.Connection
        ' The connection string is copied into AdoConnectionString before this method opens its
        ' own connection, Dnbk, which every query below uses.
        AdoConnectionString = constring
        Dnbk.Open(constring)

        ' Clearing rows and columns first means no row or formatting from an earlier run of a
        ' report in the same grid survives.
        myform.mshflexgrid1.Rows() = 0
        myform.mshflexgrid1.set_cols(0)

        With myform.MSHFlexGrid1
            Dim rs As New ADODB.Recordset
            Dim rs2 As New ADODB.Recordset
            Dim Sql As String
            ' Only the header row exists at this point. Column 0 is left-aligned (alignment 1) for
            ' the group name, and columns 1 to 6 are right-aligned (alignment 7) for quantities.
            .Rows = 1
            .set_Cols(7)
            .set_ColWidth(0, 2500)
            .set_ColAlignmentFixed(0, 1)
            .set_ColAlignment(0, 1)
            .set_TextMatrix(0, 0, "GROUP NAME")

            .set_ColWidth(1, 1400)
            .set_ColAlignmentFixed(1, 1)
            .set_ColAlignment(1, 7)
            .set_TextMatrix(0, 1, "OP STOCK")

            .set_ColWidth(2, 1400)
            .set_ColAlignmentFixed(2, 1)
            .set_ColAlignment(2, 7)
            .set_TextMatrix(0, 2, "PURCHASE")

            .set_ColWidth(3, 1400)
            .set_ColAlignmentFixed(3, 1)
            .set_ColAlignment(3, 7)
            .set_TextMatrix(0, 3, "OTHER IN")

            .set_ColWidth(4, 1400)
            .set_ColAlignmentFixed(4, 1)
            .set_ColAlignment(4, 7)
            .set_TextMatrix(0, 4, "SALE")

            .set_ColWidth(5, 1400)
            .set_ColAlignmentFixed(5, 1)
            .set_ColAlignment(5, 7)
            .set_TextMatrix(0, 5, "OTHER OUT")

            .set_ColWidth(6, 1400)
            .set_ColAlignmentFixed(6, 1)
            .set_ColAlignment(6, 7)
            .set_TextMatrix(0, 6, "CL STOCK")

            ' P_group is placed into IN (...) as given, so the caller must pass a comma-separated
            ' list of already quoted group names. DISTINCT gives one grid row per name, in
            ' alphabetical order.
            Sql = "Select Distinct Groupname As Groupname From Product WHERE Groupname IN (" & P_group & ")order by Groupname"
            ' A static cursor makes RecordCount usable. When no group matches, RecordCount is 0,
            ' EOF is already true, the loop never runs, and no TOTAL row is added.
            rs.Open(Sql, Dnbk, ADODB.CursorTypeEnum.adOpenStatic)
            If rs.RecordCount > 0 Then
                rs.MoveFirst()
            End If

            iRow = 0
            RptFootNote = "GODOWN WISE GROUP DETAIL FROM " & CDate(cdt1) & " TO " & CDate(cdt2)

            While rs.EOF = False
                If LetterFormat = 0 Then
                End If

                ' Doubling each apostrophe keeps a name such as O'Neil a single SQL literal
                ' ('O''Neil') inside the quoted IN clauses below. The grid cell still shows the
                ' name unchanged from rs.
                GrpName = Replace(rs!GROUPNAME.Value & "", "'", "''")

                ' The opening quantity is summed over every Prodstockopening row for the group,
                ' with no date filter. SUM returns NULL when no row matches, which the IsDBNull
                ' test below turns into 0.
                rs2.Open("Select Sum(Prodstockopening.Quantity) As Qty From Prodstockopening INNER JOIN Product On Prodstockopening.Pno1 = Product.Pno1 Where Ltrim(Rtrim(Product.Groupname))IN ('" & GrpName & "')", Dnbk, ADODB.CursorTypeEnum.adOpenStatic)
                If Not IsDBNull(rs2.Fields("Qty").Value) Then opstk = rs2.Fields("Qty").Value Else opstk = 0
                rs2.Close()

                ' Inward movements before p_Dt1 are summed here. Since the test is Sdate < p_Dt1,
                ' a document dated on p_Dt1 counts in the period instead. In each detail row, a
                ' NULL free or replacement quantity counts as zero through the iif(isnull(...))
                ' wrappers.
                If P_RTYPE = 1 Then

                    rs2.Open("Select Sum(Purchasedetail.qtybilled + iif(isnull(Purchasedetail.qtyfree),0,Purchasedetail.qtyfree) + iif(isnull(Purchasedetail.qtyrepl),0,Purchasedetail.qtyrepl)) As Qty From Purchase INNER JOIN (Purchasedetail INNER JOIN Product On Purchasedetail.Pno1 = Product.Pno1) On Purchase.Sno = Purchasedetail.Sno Where Ltrim(Rtrim(Product.Groupname))IN ('" & GrpName & "') And Purchase.Sdate < #" & p_Dt1 & "#", Dnbk, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(rs2.Fields("Qty").Value) Then purchase = rs2.Fields("Qty").Value Else purchase = 0
                    rs2.Close()

                ElseIf P_RTYPE = 2 Then

                    rs2.Open("Select Sum(TransferIndetail.qtybilled + iif(isnull(TransferIndetail.qtyfree),0,TransferIndetail.qtyfree) + iif(isnull(TransferIndetail.qtyrepl),0,TransferIndetail.qtyrepl)) As Qty From TransferIn INNER JOIN (TransferIndetail INNER JOIN Product On TransferIndetail.Pno1 = Product.Pno1) On TransferIn.Sno = TransferIndetail.Sno Where Ltrim(Rtrim(Product.Groupname))IN ('" & GrpName & "') And TransferIn.Sdate < #" & p_Dt1 & "#", Dnbk, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(rs2.Fields("Qty").Value) Then purchase = rs2.Fields("Qty").Value Else purchase = 0
                    rs2.Close()

                ElseIf P_RTYPE = 3 Then

                    ' For P_RTYPE 3, purchases and transfers-in are fetched separately and then
                    ' added. For example, 40 purchased plus 15 transferred in gives purchase = 55.
                    rs2.Open("Select Sum(Purchasedetail.qtybilled + iif(isnull(Purchasedetail.qtyfree),0,Purchasedetail.qtyfree) + iif(isnull(Purchasedetail.qtyrepl),0,Purchasedetail.qtyrepl)) As Qty From Purchase INNER JOIN (Purchasedetail INNER JOIN Product On Purchasedetail.Pno1 = Product.Pno1) On Purchase.Sno = Purchasedetail.Sno Where Ltrim(Rtrim(Product.Groupname))IN ('" & GrpName & "') And Purchase.Sdate < #" & p_Dt1 & "#", Dnbk, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(rs2.Fields("Qty").Value) Then Qtypuropt1 = rs2.Fields("Qty").Value Else Qtypuropt1 = 0
                    rs2.Close()

                    rs2.Open("Select Sum(TransferIndetail.qtybilled + iif(isnull(TransferIndetail.qtyfree),0,TransferIndetail.qtyfree) + iif(isnull(TransferIndetail.qtyrepl),0,TransferIndetail.qtyrepl)) As Qty From TransferIn INNER JOIN (TransferIndetail INNER JOIN Product On TransferIndetail.Pno1 = Product.Pno1) On TransferIn.Sno = TransferIndetail.Sno Where Ltrim(Rtrim(Product.Groupname))IN ('" & GrpName & "') And TransferIn.Sdate < #" & p_Dt1 & "#", Dnbk, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(rs2.Fields("Qty").Value) Then QtyTopt1 = rs2.Fields("Qty").Value Else QtyTopt1 = 0
                    rs2.Close()
                    purchase = Val(Qtypuropt1) + Val(QtyTopt1)
                End If


                ' Debit and credit detail rows whose Status is exactly "P" are left out of all
                ' four debit and credit sums in this loop, both the pre-period and the in-period
                ' ones.
                Str1 = "P"
                ' Debit quantities before p_Dt1 go into Qtyothd and are subtracted from the
                ' opening balance. Credit quantities in the next query go into Qtycrd and are
                ' added.
                rs2.Open("Select Sum(Debitdetail.Quantity) As Qty From Debit INNER JOIN (Debitdetail INNER JOIN Product On Debitdetail.Pno1 = Product.Pno1) On Debit.Creditno = Debitdetail.Creditno Where Ltrim(Rtrim(Product.Groupname))IN ('" & GrpName & "') And Debitdetail.Status <> '" & Str1 & "' And Debit.Creditdate < #" & p_Dt1 & "#", Dnbk, ADODB.CursorTypeEnum.adOpenStatic)
                If Not IsDBNull(rs2.Fields("Qty").Value) Then Qtyothd = rs2.Fields("Qty").Value Else Qtyothd = 0
                rs2.Close()

                rs2.Open("Select Sum(Creditdetail.Quantity) As Qty From Credit INNER JOIN (Creditdetail INNER JOIN Product On Creditdetail.Pno1 = Product.Pno1) On Credit.Creditno = Creditdetail.Creditno Where Ltrim(Rtrim(Product.Groupname))IN ('" & GrpName & "') And Creditdetail.Status <> '" & Str1 & "' And Credit.Creditdate < #" & p_Dt1 & "#", Dnbk, ADODB.CursorTypeEnum.adOpenStatic)
                If Not IsDBNull(rs2.Fields("Qty").Value) Then Qtycrd = rs2.Fields("Qty").Value Else Qtycrd = 0
                rs2.Close()

                ' Outward movements before p_Dt1 use the same P_RTYPE choice as the inward side.
                ' Sale quantity plus free and replacement quantities are counted for Sale, and the
                ' same three are counted for Transferout.
                If P_RTYPE = 1 Then
                    rs2.Open("Select Sum(Saledetail.Quantity + iif(isnull(Saledetail.freequantity),0,Saledetail.freequantity) + iif(isnull(Saledetail.repqty),0,Saledetail.repqty)) As Qty From Sale INNER JOIN (Saledetail INNER JOIN Product On Saledetail.Pno1 = Product.Pno1) On Sale.Invno = Saledetail.Invno Where Ltrim(Rtrim(Product.Groupname))IN ('" & GrpName & "') And Sale.Invdate < #" & p_Dt1 & "#", Dnbk, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(rs2.Fields("Qty").Value) Then sales = rs2.Fields("Qty").Value Else sales = 0
                    rs2.Close()
                ElseIf P_RTYPE = 2 Then
                    rs2.Open("Select Sum(Transferoutdetail.Quantity + iif(isnull(Transferoutdetail.freequantity),0,Transferoutdetail.freequantity) + iif(isnull(Transferoutdetail.repqty),0,Transferoutdetail.repqty)) As Qty From Transferout INNER JOIN (Transferoutdetail INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) On Transferout.Invno = Transferoutdetail.Invno Where Ltrim(Rtrim(Product.Groupname))IN ('" & GrpName & "') And Transferout.Invdate < #" & p_Dt1 & "#", Dnbk, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(rs2.Fields("Qty").Value) Then sales = rs2.Fields("Qty").Value Else sales = 0
                    rs2.Close()
                ElseIf P_RTYPE = 3 Then
                    rs2.Open("Select Sum(Saledetail.Quantity + iif(isnull(Saledetail.freequantity),0,Saledetail.freequantity) + iif(isnull(Saledetail.repqty),0,Saledetail.repqty)) As Qty From Sale INNER JOIN (Saledetail INNER JOIN Product On Saledetail.Pno1 = Product.Pno1) On Sale.Invno = Saledetail.Invno Where Ltrim(Rtrim(Product.Groupname))IN ('" & GrpName & "') And Sale.Invdate < #" & p_Dt1 & "#", Dnbk, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(rs2.Fields("Qty").Value) Then Qtysalesopt1 = rs2.Fields("Qty").Value Else Qtysalesopt1 = 0
                    rs2.Close()

                    rs2.Open("Select Sum(Transferoutdetail.Quantity + iif(isnull(Transferoutdetail.freequantity),0,Transferoutdetail.freequantity) + iif(isnull(Transferoutdetail.repqty),0,Transferoutdetail.repqty)) As Qty From Transferout INNER JOIN (Transferoutdetail INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) On Transferout.Invno = Transferoutdetail.Invno Where Ltrim(Rtrim(Product.Groupname))IN ('" & GrpName & "') And Transferout.Invdate < #" & p_Dt1 & "#", Dnbk, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(rs2.Fields("Qty").Value) Then Qtysaleopt2 = rs2.Fields("Qty").Value Else Qtysaleopt2 = 0
                    rs2.Close()
                    sales = Val(Qtysalesopt1) + Val(Qtysaleopt2)
                End If

                ' Opening balance as of p_Dt1 = base stock + earlier inward + earlier credit -
                ' earlier outward - earlier debit. For example, 100 + 50 + 5 - 30 - 10 = 115.
                opstk = Val(opstk) + Val(purchase) + Val(Qtycrd) - Val(sales) - Val(Qtyothd)

                ' The period queries use BETWEEN, which includes both p_Dt1 and p_Dt2. So together
                ' with the "< p_Dt1" queries above, each dated row up to p_Dt2 is counted once.
                If P_RTYPE = 1 Then
                    rs2.Open("Select Sum(Purchasedetail.qtybilled + iif(isnull(Purchasedetail.qtyfree),0,Purchasedetail.qtyfree) + iif(isnull(Purchasedetail.qtyrepl),0,Purchasedetail.qtyrepl)) As Qty From Purchase INNER JOIN (Purchasedetail INNER JOIN Product On Purchasedetail.Pno1 = Product.Pno1) On Purchase.Sno = Purchasedetail.Sno Where Ltrim(Rtrim(Product.Groupname))IN ('" & GrpName & "') And Purchase.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", Dnbk, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(rs2.Fields("Qty").Value) Then Tpurchase = rs2.Fields("Qty").Value Else Tpurchase = 0
                    rs2.Close()
                ElseIf P_RTYPE = 2 Then
                    rs2.Open("Select Sum(TransferIndetail.qtybilled + iif(isnull(TransferIndetail.qtyfree),0,TransferIndetail.qtyfree) + iif(isnull(TransferIndetail.qtyrepl),0,TransferIndetail.qtyrepl)) As Qty From TransferIn INNER JOIN (TransferIndetail INNER JOIN Product On TransferIndetail.Pno1 = Product.Pno1) On TransferIn.Sno = TransferIndetail.Sno Where Ltrim(Rtrim(Product.Groupname))IN ('" & GrpName & "') And TransferIn.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", Dnbk, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(rs2.Fields("Qty").Value) Then Tpurchase = rs2.Fields("Qty").Value Else Tpurchase = 0
                    rs2.Close()
                ElseIf P_RTYPE = 3 Then
                    rs2.Open("Select Sum(Purchasedetail.qtybilled + iif(isnull(Purchasedetail.qtyfree),0,Purchasedetail.qtyfree) + iif(isnull(Purchasedetail.qtyrepl),0,Purchasedetail.qtyrepl)) As Qty From Purchase INNER JOIN (Purchasedetail INNER JOIN Product On Purchasedetail.Pno1 = Product.Pno1) On Purchase.Sno = Purchasedetail.Sno Where Ltrim(Rtrim(Product.Groupname))IN ('" & GrpName & "') And Purchase.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", Dnbk, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(rs2.Fields("Qty").Value) Then Qtypuropt2 = rs2.Fields("Qty").Value Else Qtypuropt2 = 0
                    rs2.Close()

                    rs2.Open("Select Sum(TransferIndetail.qtybilled + iif(isnull(TransferIndetail.qtyfree),0,TransferIndetail.qtyfree) + iif(isnull(TransferIndetail.qtyrepl),0,TransferIndetail.qtyrepl)) As Qty From TransferIn INNER JOIN (TransferIndetail INNER JOIN Product On TransferIndetail.Pno1 = Product.Pno1) On TransferIn.Sno = TransferIndetail.Sno Where Ltrim(Rtrim(Product.Groupname))IN ('" & GrpName & "') And TransferIn.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", Dnbk, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(rs2.Fields("Qty").Value) Then QtyTopt2 = rs2.Fields("Qty").Value Else QtyTopt2 = 0
                    rs2.Close()
                    Tpurchase = Val(Qtypuropt2) + Val(QtyTopt2)
                End If

                If P_RTYPE = 1 Then
                    rs2.Open("Select Sum(Saledetail.Quantity + iif(isnull(Saledetail.freequantity),0,Saledetail.freequantity) + iif(isnull(Saledetail.repqty),0,Saledetail.repqty)) As Qty From Sale INNER JOIN (Saledetail INNER JOIN Product On Saledetail.Pno1 = Product.Pno1) On Sale.Invno = Saledetail.Invno Where Ltrim(Rtrim(Product.Groupname))IN ('" & GrpName & "') And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", Dnbk, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(rs2.Fields("Qty").Value) Then Tsales = rs2.Fields("Qty").Value Else Tsales = 0
                    rs2.Close()
                ElseIf P_RTYPE = 2 Then
                    rs2.Open("Select Sum(Transferoutdetail.Quantity + iif(isnull(Transferoutdetail.freequantity),0,Transferoutdetail.freequantity) + iif(isnull(Transferoutdetail.repqty),0,Transferoutdetail.repqty)) As Qty From Transferout INNER JOIN (Transferoutdetail INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) On Transferout.Invno = Transferoutdetail.Invno Where Ltrim(Rtrim(Product.Groupname))IN ('" & GrpName & "') And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", Dnbk, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(rs2.Fields("Qty").Value) Then Tsales = rs2.Fields("Qty").Value Else Tsales = 0
                    rs2.Close()
                ElseIf P_RTYPE = 3 Then
                    rs2.Open("Select Sum(Saledetail.Quantity + iif(isnull(Saledetail.freequantity),0,Saledetail.freequantity) + iif(isnull(Saledetail.repqty),0,Saledetail.repqty)) As Qty From Sale INNER JOIN (Saledetail INNER JOIN Product On Saledetail.Pno1 = Product.Pno1) On Sale.Invno = Saledetail.Invno Where Ltrim(Rtrim(Product.Groupname))IN ('" & GrpName & "') And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", Dnbk, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(rs2.Fields("Qty").Value) Then Qtysalesopt1 = rs2.Fields("Qty").Value Else Qtysalesopt1 = 0
                    rs2.Close()

                    rs2.Open("Select Sum(Transferoutdetail.Quantity + iif(isnull(Transferoutdetail.freequantity),0,Transferoutdetail.freequantity) + iif(isnull(Transferoutdetail.repqty),0,Transferoutdetail.repqty)) As Qty From Transferout INNER JOIN (Transferoutdetail INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) On Transferout.Invno = Transferoutdetail.Invno Where Ltrim(Rtrim(Product.Groupname))IN ('" & GrpName & "') And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", Dnbk, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(rs2.Fields("Qty").Value) Then Qtysaleopt2 = rs2.Fields("Qty").Value Else Qtysaleopt2 = 0
                    rs2.Close()
                    Tsales = Val(Qtysalesopt1) + Val(Qtysaleopt2)
                End If

                ' In-period debit quantities become OTHER OUT (Tthrow), and in-period credit
                ' quantities below become OTHER IN (Ttrin), with the same Status filter as before.
                rs2.Open("Select Sum(Debitdetail.Quantity) As Qty From Debit INNER JOIN (Debitdetail INNER JOIN Product On Debitdetail.Pno1 = Product.Pno1) On Debit.Creditno = Debitdetail.Creditno Where Ltrim(Rtrim(Product.Groupname))IN ('" & GrpName & "') And Debitdetail.Status <> '" & Str1 & "' And Debit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", Dnbk, ADODB.CursorTypeEnum.adOpenStatic)
                If Not IsDBNull(rs2.Fields("Qty").Value) Then Tthrow = rs2.Fields("Qty").Value Else Tthrow = 0
                rs2.Close()

                rs2.Open("Select Sum(Creditdetail.Quantity) As Qty From Credit INNER JOIN (Creditdetail INNER JOIN Product On Creditdetail.Pno1 = Product.Pno1) On Credit.Creditno = Creditdetail.Creditno Where Ltrim(Rtrim(Product.Groupname))IN ('" & GrpName & "') And Creditdetail.Status <> '" & Str1 & "' And Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", Dnbk, ADODB.CursorTypeEnum.adOpenStatic)
                If Not IsDBNull(rs2.Fields("Qty").Value) Then Ttrin = rs2.Fields("Qty").Value Else Ttrin = 0
                rs2.Close()
                ' Closing stock = opening + period inward + other in - period outward - other out.
                ' Continuing the example, 115 + 20 + 2 - 40 - 3 = 94.
                Tclstk = CDbl(opstk) + CDbl(Tpurchase) + CDbl(Ttrin) - CDbl(Tsales) - CDbl(Tthrow)

                ' Each group is appended as a new row below the header and any earlier group rows.
                ' Only the group-name cell is made bold.
                iRow = .Rows
                .Rows = iRow + 1
                .set_TextMatrix(iRow, 0, rs!GROUPNAME.Value)
                .Row = iRow
                .Col = 0
                .CellFontBold = True
                ' Each figure is written to its cell, then read back from the grid and added to
                ' its running total. The totals are therefore built from the values as they appear
                ' in the cells.
                .set_TextMatrix(iRow, 1, Val(opstk))
                iCnt = Val(Topstk)
                Topstk = iCnt + Val(myform.MSHFlexGrid1.get_TextMatrix(iRow, 1))
                .set_TextMatrix(iRow, 2, Val(Tpurchase))
                iCnt = Val(GTpurchase)
                GTpurchase = iCnt + Val(myform.MSHFlexGrid1.get_TextMatrix(iRow, 2))
                .set_TextMatrix(iRow, 3, Val(Ttrin))
                iCnt = Val(GTtrin)
                GTtrin = iCnt + Val(myform.MSHFlexGrid1.get_TextMatrix(iRow, 3))
                .set_TextMatrix(iRow, 4, Val(Tsales))
                iCnt = Val(GTsales)
                GTsales = iCnt + Val(myform.MSHFlexGrid1.get_TextMatrix(iRow, 4))
                .set_TextMatrix(iRow, 5, Val(Tthrow))
                iCnt = Val(GTthrow)
                GTthrow = iCnt + Val(myform.MSHFlexGrid1.get_TextMatrix(iRow, 5))
                .set_TextMatrix(iRow, 6, Val(Tclstk))
                iCnt = Val(GTclstk)
                GTclstk = iCnt + Val(myform.MSHFlexGrid1.get_TextMatrix(iRow, 6))
                ' GroupCount counts the rows written. It decides whether a TOTAL row is worth
                ' showing.
                GroupCount = GroupCount + 1
                rs.MoveNext()
            End While


            ' With one group, the TOTAL row would only repeat it, so totals appear only for two or
            ' more groups. Two rows are added: a blank spacer, then the TOTAL row itself.
            If Val(GroupCount) > 1 Then
                iRow = .Rows
                .Rows = iRow + 1
                iRow = .Rows
                .Rows = iRow + 1
                .Row = iRow
                .Col = 0
                .CellBackColor = Yellow
                .set_TextMatrix(iRow, 0, "TOTAL")

                ' Each cell in the TOTAL row is given a yellow background by pointing Row and Col
                ' at it after writing. This covers columns 0 to 6, and column 0 is also made bold.
                .Row = iRow
                .Col = 0
                .CellFontBold = True
                .set_TextMatrix(iRow, 1, Val(Topstk))
                .Row = iRow
                .Col = 1
                .CellBackColor = Yellow
                .set_TextMatrix(iRow, 2, Val(GTpurchase))
                .Row = iRow
                .Col = 2
                .CellBackColor = Yellow
                .set_TextMatrix(iRow, 3, Val(GTtrin))
                .Row = iRow
                .Col = 3
                .CellBackColor = Yellow
                .set_TextMatrix(iRow, 4, Val(GTsales))
                .Row = iRow
                .Col = 4
                .CellBackColor = Yellow
                .set_TextMatrix(iRow, 5, Val(GTthrow))
                .Row = iRow
                .Col = 5
                .CellBackColor = Yellow
                .set_TextMatrix(iRow, 6, Val(GTclstk))
                .Row = iRow
                .Col = 6
                .CellBackColor = Yellow
            End If

            ' All queries have run by this point, so the connection is closed before the grid is
            ' finished off.
            Dnbk.Close()

            ' One more empty row is appended. That leaves at least two rows, so the header is
            ' frozen as a fixed row. With seven columns, the group-name column is frozen as well.
            iRow = .Rows
            .Rows = iRow + 1
            If .Rows > 1 Then .FixedRows = 1 Else .Rows = .Rows + 1 : .FixedRows = 1
            If .get_Cols() > 1 Then .FixedCols = 1
        End With

        ' LetterFormat 0 shows the form holding the grid. Any other value fills the grid but keeps
        ' the form hidden.
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' State 1 means the connection is still open. That happens when the earlier Close did not
        ' run, so the connection is released here instead.
        If Dnbk.State = 1 Then Dnbk.Close()
    End Sub
End Class
