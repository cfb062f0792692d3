Imports System.Drawing

Partial Public Class ReportEssReport2Net


    ''' <summary>
    ''' Builds a group-wise stock movement grid on the supplied form for the product groups listed
    ''' in P_group, over the period p_Dt1 to p_Dt2. It opens one ADO connection and first reads the
    ''' distinct group names. For each group it runs a series of SUM queries. Movements dated before
    ''' p_Dt1 roll the stored opening quantity forward to an opening figure, and movements inside
    ''' the period give the purchase, other-in, sale and other-out columns and the closing stock.
    ''' P_RTYPE selects whether inward and outward quantities come from purchase and sale tables
    ''' (1), transfer tables (2) or both added together (3). Per-column totals are carried across
    ''' groups and written as a yellow TOTAL row, then a progress window is closed and the run is
    ''' written to the user log.
    ''' </summary>
    Public Sub Sk_GroupProductDetailReport(ByVal myform As Object, _
                                           ByVal constring As String, _
                                           ByVal p_Dt1 As String, _
                                           ByVal p_Dt2 As String, _
                                           ByVal cdt1 As Date, _
                                           ByVal cdt2 As Date, _
                                           ByVal P_RTYPE As Integer, _
                                           ByVal P_group As Object, _
                                           ByVal LoginOperator As String, _
                                           Optional ByVal RptMenuPath As String = "", _
                                           Optional ByVal RptLegend As String = "", _
                                           Optional ByVal LetterFormat As Integer = 0)

        ' Every runtime error from here on makes execution continue at the next statement, so a
        ' failed query or field read leaves the target variable holding whatever it held before.
        On Error Resume Next
        Dim obj As New clsPmsErrorLog
        Dim Cn As New ADODB.Connection
        Cn.Open(constring)

        Dim cnt As Long
        Dim i As Integer
        Dim ProcessNo As Long
        Dim opStock As Integer
        Dim RH1, RNO As Integer
        ' The per-group figures are overwritten on every loop pass. OpStQty, purQty2,
        ' OTHER_PUR_Qty, RET_SALE_Qty, OTHER_SALE_Qty and CLSQTY2 instead accumulate the
        ' seven-column totals across groups and start at the Double default of 0. RET_SALE_Qty is
        ' the SALE column total, whatever its name suggests.
        Dim OpStQty, BillQty, purQty, toutQty, tinQty, RET_PUR_Qty, RET_SALE_Qty, CLSQTY, OTHER_SALE_Qty As Double
        Dim closeStock, OTHER_PUR_Qty As Double
        Dim PCLQty, PBQty, SBQty As Double
        Dim purQty2, toutQty2, tinQty2 As Double
        Dim OpStQty2, CLSQTY2, RET_SALE_Qty2 As Double
        Dim FF1, FF2, SLNUM, GrpName As String
        Dim RET_PUR As String
        Dim RS1 As New ADODB.Recordset


        Dim RS6 As New ADODB.Recordset

        ' With LetterFormat 0 the form is shown while it fills; any other value keeps it hidden,
        ' but the grid is still filled the same way.
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        ' Rebuilds the caption font with the same face and size so that only the style changes to
        ' bold.
        myform.Label3.Font = New Font(myform.Label3.Font.Name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| Group Wise Stock Report (Special Report) ||"
        myform.Label3.Text = "Group Wise Stock Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy") & "  AS ON  " & Format(Now.Date, "dd/MM/yy")
        ' Setting Rows to 1 discards rows from any earlier run and keeps only the header row that
        ' the next lines label. The alignment codes are MSHFlexGrid values: 1 is left-centre for
        ' the name column and 7 is right-centre for the six quantity columns.
        myform.MSHFlexGrid1.Rows = 1
        myform.MSHFlexGrid1.Cols = 7
        myform.MSHFlexGrid1.ColWidth(0) = 2000
        myform.MSHFlexGrid1.ColAlignmentFixed(0) = 1
        myform.MSHFlexGrid1.ColAlignment(0) = 1
        myform.MSHFlexGrid1.TextMatrix(0, 0) = "GROUP NAME"

        myform.MSHFlexGrid1.ColWidth(1) = 1400
        myform.MSHFlexGrid1.ColAlignmentFixed(1) = 7
        myform.MSHFlexGrid1.ColAlignment(1) = 7
        myform.MSHFlexGrid1.TextMatrix(0, 1) = "OP STOCK"

        myform.MSHFlexGrid1.ColWidth(2) = 1400
        myform.MSHFlexGrid1.ColAlignmentFixed(2) = 7
        myform.MSHFlexGrid1.ColAlignment(2) = 7
        myform.MSHFlexGrid1.TextMatrix(0, 2) = "PURCHASE"

        myform.MSHFlexGrid1.ColWidth(3) = 1400
        myform.MSHFlexGrid1.ColAlignmentFixed(3) = 7
        myform.MSHFlexGrid1.ColAlignment(3) = 7
        myform.MSHFlexGrid1.TextMatrix(0, 3) = "OTHER IN"

        myform.MSHFlexGrid1.ColWidth(4) = 1400
        myform.MSHFlexGrid1.ColAlignmentFixed(4) = 7
        myform.MSHFlexGrid1.ColAlignment(4) = 7
        myform.MSHFlexGrid1.TextMatrix(0, 4) = "SALE"

        myform.MSHFlexGrid1.ColWidth(5) = 1400
        myform.MSHFlexGrid1.ColAlignmentFixed(5) = 7
        myform.MSHFlexGrid1.ColAlignment(5) = 7
        myform.MSHFlexGrid1.TextMatrix(0, 5) = "OTHER OUT"


        myform.MSHFlexGrid1.ColWidth(6) = 1400
        myform.MSHFlexGrid1.ColAlignmentFixed(6) = 7
        myform.MSHFlexGrid1.ColAlignment(6) = 7
        myform.MSHFlexGrid1.TextMatrix(0, 6) = "CL STOCK"

        ' P_group is placed into the IN list exactly as given, so the caller must pass a ready SQL
        ' list of quoted names such as 'A','B'. Ordering by name fixes the row order of the grid.
        SLNUM = "Select Distinct Groupname As Groupname From Product WHERE Groupname IN (" & P_group & ")order By Groupname"


        RS6 = Nothing
        RS6 = New ADODB.Recordset
        ' Cursor type 3 is a static cursor, which gives a usable RecordCount and AbsolutePosition
        ' for the progress logic below. Lock type -1 leaves locking unspecified.
        RS6.Open(SLNUM, Cn, 3, -1)
        If RS6.RecordCount > 0 Then
            RS6.MoveFirst()
        End If
        cnt = RS6.RecordCount
        While Not RS6.EOF
            ' AbsolutePosition is 1-based. The first group opens the progress window and stores
            ' its handle in opStock. Every later group asks pmsProcessStatus first, and a True
            ' result closes the window, the recordset and the connection and ends the report
            ' early, leaving the rows written so far.
            i = RS6.AbsolutePosition
            ProcessNo = i
            FF2 = "Group Wise Stock Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            If Val(ProcessNo) = 1 Then
                opStock = pmsSetProcess("Please Wait !!! Preparing Report.....", FF2)
            Else
                If pmsProcessStatus(opStock, "") Then
                    Call pmsCloseProcess(opStock)
                    RS6.Close()
                    Cn.Close()
                    Exit Sub
                End If
            End If
            FF1 = "Gathering Information....."
            ' Appending "" turns a Null name into an empty string, and doubling single quotes lets
            ' the name sit inside the quoted literal of the queries below.
            GrpName = Replace(RS6.Fields("GROUPNAME").Value & "", "'", "''")

            RS1 = Nothing
            RS1 = New ADODB.Recordset
            ' The stored opening quantity has no date condition, so it is the starting point that
            ' every movement dated before p_Dt1 is then added to or subtracted from. Each SUM over
            ' no rows returns Null, which the IsDBNull test turns into 0.
            RS1.Open("Select Sum(Prodstockopening.Quantity) As Qty From Prodstockopening INNER JOIN Product On Prodstockopening.Pno1 = Product.Pno1 Where Ltrim(Rtrim(Product.Groupname))IN ('" & GrpName & "')", Cn, 3, -1)
            If IsDBNull(RS1.Fields("Qty").Value) = False Then : OpStQty2 = RS1.Fields("Qty").Value : Else : OpStQty2 = 0

            End If
            ' Each query result is closed and released before RS1 is recreated, so only one
            ' aggregate recordset is open at a time on the shared connection.
            If IsNothing(RS1) = False Then
                If RS1.State = 1 Then RS1.Close()
                RS1 = Nothing
            End If

            ' Inward quantity before p_Dt1 is billed plus free plus replacement quantity, with
            ' Null free or replacement values counted as 0. P_RTYPE 1 reads purchases, 2 reads
            ' transfers in, and 3 reads both into PCLQty and SBQty and adds them. Any other
            ' P_RTYPE leaves RET_PUR_Qty at 0.
            If P_RTYPE = 1 Then
                RS1 = Nothing
                RS1 = New ADODB.Recordset
                RS1.Open("Select Sum(Purchasedetail.qtybilled + iif(isnull(Purchasedetail.qtyfree),0,Purchasedetail.qtyfree) + iif(isnull(Purchasedetail.qtyrepl),0,Purchasedetail.qtyrepl)) As Qty From Purchase INNER JOIN (Purchasedetail INNER JOIN Product On Purchasedetail.Pno1 = Product.Pno1) On Purchase.Sno = Purchasedetail.Sno Where Ltrim(Rtrim(Product.Groupname))IN ('" & GrpName & "') And Purchase.Sdate < #" & p_Dt1 & "#", Cn, 3, -1)

                If IsDBNull(RS1.Fields("Qty").Value) = False Then : RET_PUR_Qty = RS1.Fields("Qty").Value : Else : RET_PUR_Qty = 0

                End If
                If IsNothing(RS1) = False Then
                    If RS1.State = 1 Then RS1.Close()
                    RS1 = Nothing
                End If
            ElseIf P_RTYPE = 2 Then
                RS1 = Nothing
                RS1 = New ADODB.Recordset
                RS1.Open("Select Sum(TransferIndetail.qtybilled + iif(isnull(TransferIndetail.qtyfree),0,TransferIndetail.qtyfree) + iif(isnull(TransferIndetail.qtyrepl),0,TransferIndetail.qtyrepl)) As Qty From TransferIn INNER JOIN (TransferIndetail INNER JOIN Product On TransferIndetail.Pno1 = Product.Pno1) On TransferIn.Sno = TransferIndetail.Sno Where Ltrim(Rtrim(Product.Groupname))IN ('" & GrpName & "') And TransferIn.Sdate < #" & p_Dt1 & "#", Cn, 3, -1)


                If IsDBNull(RS1.Fields("Qty").Value) = False Then : RET_PUR_Qty = RS1.Fields("Qty").Value : Else : RET_PUR_Qty = 0

                End If
                If IsNothing(RS1) = False Then
                    If RS1.State = 1 Then RS1.Close()
                    RS1 = Nothing
                End If
            ElseIf P_RTYPE = 3 Then
                RS1 = Nothing
                RS1 = New ADODB.Recordset

                '-----Purchase-----------
                RS1.Open("Select Sum(Purchasedetail.qtybilled + iif(isnull(Purchasedetail.qtyfree),0,Purchasedetail.qtyfree) + iif(isnull(Purchasedetail.qtyrepl),0,Purchasedetail.qtyrepl)) As Qty From Purchase INNER JOIN (Purchasedetail INNER JOIN Product On Purchasedetail.Pno1 = Product.Pno1) On Purchase.Sno = Purchasedetail.Sno Where Ltrim(Rtrim(Product.Groupname))IN ('" & GrpName & "') And Purchase.Sdate < #" & p_Dt1 & "#", Cn, 3, -1)

                If IsDBNull(RS1.Fields("Qty").Value) = False Then : PCLQty = RS1.Fields("Qty").Value : Else : PCLQty = 0

                End If
                If IsNothing(RS1) = False Then
                    If RS1.State = 1 Then RS1.Close()
                    RS1 = Nothing
                End If
                RS1 = Nothing
                RS1 = New ADODB.Recordset
                'Purchase Ret TIN-----------
                RS1.Open("Select Sum(TransferIndetail.qtybilled + iif(isnull(TransferIndetail.qtyfree),0,TransferIndetail.qtyfree) + iif(isnull(TransferIndetail.qtyrepl),0,TransferIndetail.qtyrepl)) As Qty From TransferIn INNER JOIN (TransferIndetail INNER JOIN Product On TransferIndetail.Pno1 = Product.Pno1) On TransferIn.Sno = TransferIndetail.Sno Where Ltrim(Rtrim(Product.Groupname))IN ('" & GrpName & "') And TransferIn.Sdate < #" & p_Dt1 & "#", Cn, 3, -1)


                If IsDBNull(RS1.Fields("Qty").Value) = False Then : SBQty = RS1.Fields("Qty").Value : Else : SBQty = 0

                End If
                If IsNothing(RS1) = False Then
                    If RS1.State = 1 Then RS1.Close()
                    RS1 = Nothing
                End If

                ' For example, 40 purchased plus 12 transferred in before the start date gives
                ' RET_PUR_Qty 52.
                RET_PUR_Qty = Val(PCLQty) + Val(SBQty)
            End If
            '---ret purchase end here-------------


            '---debit-----
            RET_PUR = "P"
            RS1 = Nothing
            RS1 = New ADODB.Recordset
            ' RET_PUR holds "P", and debit and credit lines whose Status equals it are left out of
            ' both the earlier and the in-period debit and credit sums. The debit total before
            ' p_Dt1 is later subtracted from the opening figure.
            RS1.Open("Select Sum(Debitdetail.Quantity) As Qty From Debit INNER JOIN (Debitdetail INNER JOIN Product On Debitdetail.Pno1 = Product.Pno1) On Debit.Creditno = Debitdetail.Creditno Where Ltrim(Rtrim(Product.Groupname))IN ('" & GrpName & "') And Debitdetail.Status <> '" & RET_PUR & "' And Debit.Creditdate < #" & p_Dt1 & "#", Cn, 3, -1)


            If IsDBNull(RS1.Fields("Qty").Value) = False Then : toutQty2 = RS1.Fields("Qty").Value : Else : toutQty2 = 0

            End If
            If IsNothing(RS1) = False Then
                If RS1.State = 1 Then RS1.Close()
                RS1 = Nothing
            End If

            '---credit-----
            RS1 = Nothing
            RS1 = New ADODB.Recordset
            ' The credit total before p_Dt1 uses the same Status filter and is added to the
            ' opening figure.
            RS1.Open("Select Sum(Creditdetail.Quantity) As Qty From Credit INNER JOIN (Creditdetail INNER JOIN Product On Creditdetail.Pno1 = Product.Pno1) On Credit.Creditno = Creditdetail.Creditno Where Ltrim(Rtrim(Product.Groupname))IN ('" & GrpName & "') And Creditdetail.Status <> '" & RET_PUR & "' And Credit.Creditdate < #" & p_Dt1 & "#", Cn, 3, -1)


            If IsDBNull(RS1.Fields("Qty").Value) = False Then : tinQty2 = RS1.Fields("Qty").Value : Else : tinQty2 = 0

            End If
            If IsNothing(RS1) = False Then
                If RS1.State = 1 Then RS1.Close()
                RS1 = Nothing
            End If

            ' Outward quantity before p_Dt1 mirrors the inward block: sales for type 1, transfers
            ' out for type 2, and both summed for type 3. Each is quantity plus free plus
            ' replacement quantity. PBQty and SBQty are reused as scratch values here.
            If P_RTYPE = 1 Then
                RS1 = Nothing
                RS1 = New ADODB.Recordset
                RS1.Open("Select Sum(Saledetail.Quantity + iif(isnull(Saledetail.freequantity),0,Saledetail.freequantity) + iif(isnull(Saledetail.repqty),0,Saledetail.repqty)) As Qty From Sale INNER JOIN (Saledetail INNER JOIN Product On Saledetail.Pno1 = Product.Pno1) On Sale.Invno = Saledetail.Invno Where Ltrim(Rtrim(Product.Groupname))IN ('" & GrpName & "') And Sale.Invdate < #" & p_Dt1 & "#", Cn, 3, -1)


                If IsDBNull(RS1.Fields("Qty").Value) = False Then : RET_SALE_Qty2 = RS1.Fields("Qty").Value : Else : RET_SALE_Qty2 = 0

                End If
                If IsNothing(RS1) = False Then
                    If RS1.State = 1 Then RS1.Close()
                    RS1 = Nothing
                End If
            ElseIf P_RTYPE = 2 Then
                RS1 = Nothing
                RS1 = New ADODB.Recordset
                RS1.Open("Select Sum(Transferoutdetail.Quantity + iif(isnull(Transferoutdetail.freequantity),0,Transferoutdetail.freequantity) + iif(isnull(Transferoutdetail.repqty),0,Transferoutdetail.repqty)) As Qty From Transferout INNER JOIN (Transferoutdetail INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) On Transferout.Invno = Transferoutdetail.Invno Where Ltrim(Rtrim(Product.Groupname))IN ('" & GrpName & "') And Transferout.Invdate < #" & p_Dt1 & "#", Cn, 3, -1)


                If IsDBNull(RS1.Fields("Qty").Value) = False Then : RET_SALE_Qty2 = RS1.Fields("Qty").Value : Else : RET_SALE_Qty2 = 0

                End If
                If IsNothing(RS1) = False Then
                    If RS1.State = 1 Then RS1.Close()
                    RS1 = Nothing
                End If
            ElseIf P_RTYPE = 3 Then
                RS1 = Nothing
                RS1 = New ADODB.Recordset
                RS1.Open("Select Sum(Saledetail.Quantity + iif(isnull(Saledetail.freequantity),0,Saledetail.freequantity) + iif(isnull(Saledetail.repqty),0,Saledetail.repqty)) As Qty From Sale INNER JOIN (Saledetail INNER JOIN Product On Saledetail.Pno1 = Product.Pno1) On Sale.Invno = Saledetail.Invno Where Ltrim(Rtrim(Product.Groupname))IN ('" & GrpName & "') And Sale.Invdate < #" & p_Dt1 & "#", Cn, 3, -1)


                If IsDBNull(RS1.Fields("Qty").Value) = False Then : PBQty = RS1.Fields("Qty").Value : Else : PBQty = 0

                End If
                If IsNothing(RS1) = False Then
                    If RS1.State = 1 Then RS1.Close()
                    RS1 = Nothing
                End If

                RS1 = Nothing
                RS1 = New ADODB.Recordset
                RS1.Open("Select Sum(Transferoutdetail.Quantity + iif(isnull(Transferoutdetail.freequantity),0,Transferoutdetail.freequantity) + iif(isnull(Transferoutdetail.repqty),0,Transferoutdetail.repqty)) As Qty From Transferout INNER JOIN (Transferoutdetail INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) On Transferout.Invno = Transferoutdetail.Invno Where Ltrim(Rtrim(Product.Groupname))IN ('" & GrpName & "') And Transferout.Invdate < #" & p_Dt1 & "#", Cn, 3, -1)


                If IsDBNull(RS1.Fields("Qty").Value) = False Then : SBQty = RS1.Fields("Qty").Value : Else : SBQty = 0

                End If
                If IsNothing(RS1) = False Then
                    If RS1.State = 1 Then RS1.Close()
                    RS1 = Nothing
                End If
                ' For type 3, 30 sold plus 5 transferred out before the start date gives
                ' RET_SALE_Qty2 35.
                RET_SALE_Qty2 = Val(PBQty) + Val(SBQty)
            End If
            '---ret sale end here-------------

            closeStock = Val(OpStQty2) + Val(RET_PUR_Qty) + Val(tinQty2) - Val(RET_SALE_Qty2) - Val(toutQty2)

            ' closeStock, computed just above, is the stock at the start of p_Dt1. From here the
            ' same kinds of queries repeat with Between, which includes both end dates. The
            ' earlier queries used a strict less-than on p_Dt1, so a document dated exactly p_Dt1
            ' is counted only in the period columns and never twice.
            If P_RTYPE = 1 Then
                RS1 = Nothing
                RS1 = New ADODB.Recordset
                RS1.Open("Select Sum(Purchasedetail.qtybilled + iif(isnull(Purchasedetail.qtyfree),0,Purchasedetail.qtyfree) + iif(isnull(Purchasedetail.qtyrepl),0,Purchasedetail.qtyrepl)) As Qty From Purchase INNER JOIN (Purchasedetail INNER JOIN Product On Purchasedetail.Pno1 = Product.Pno1) On Purchase.Sno = Purchasedetail.Sno Where Ltrim(Rtrim(Product.Groupname))IN ('" & GrpName & "') And Purchase.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", Cn, 3, -1)


                If IsDBNull(RS1.Fields("Qty").Value) = False Then : purQty = RS1.Fields("Qty").Value : Else : purQty = 0

                End If
                If IsNothing(RS1) = False Then
                    If RS1.State = 1 Then RS1.Close()
                    RS1 = Nothing
                End If
            ElseIf P_RTYPE = 2 Then
                RS1 = Nothing
                RS1 = New ADODB.Recordset
                RS1.Open("Select Sum(TransferIndetail.qtybilled + iif(isnull(TransferIndetail.qtyfree),0,TransferIndetail.qtyfree) + iif(isnull(TransferIndetail.qtyrepl),0,TransferIndetail.qtyrepl)) As Qty From TransferIn INNER JOIN (TransferIndetail INNER JOIN Product On TransferIndetail.Pno1 = Product.Pno1) On TransferIn.Sno = TransferIndetail.Sno Where Ltrim(Rtrim(Product.Groupname))IN ('" & GrpName & "') And TransferIn.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", Cn, 3, -1)


                If IsDBNull(RS1.Fields("Qty").Value) = False Then : purQty = RS1.Fields("Qty").Value : Else : purQty = 0

                End If
                If IsNothing(RS1) = False Then
                    If RS1.State = 1 Then RS1.Close()
                    RS1 = Nothing
                End If
            ElseIf P_RTYPE = 3 Then
                RS1 = Nothing
                RS1 = New ADODB.Recordset
                RS1.Open("Select Sum(Purchasedetail.qtybilled + iif(isnull(Purchasedetail.qtyfree),0,Purchasedetail.qtyfree) + iif(isnull(Purchasedetail.qtyrepl),0,Purchasedetail.qtyrepl)) As Qty From Purchase INNER JOIN (Purchasedetail INNER JOIN Product On Purchasedetail.Pno1 = Product.Pno1) On Purchase.Sno = Purchasedetail.Sno Where Ltrim(Rtrim(Product.Groupname))IN ('" & GrpName & "') And Purchase.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", Cn, 3, -1)


                If IsDBNull(RS1.Fields("Qty").Value) = False Then : PCLQty = RS1.Fields("Qty").Value : Else : PCLQty = 0

                End If
                If IsNothing(RS1) = False Then
                    If RS1.State = 1 Then RS1.Close()
                    RS1 = Nothing
                End If
                RS1 = Nothing
                RS1 = New ADODB.Recordset
                RS1.Open("Select Sum(TransferIndetail.qtybilled + iif(isnull(TransferIndetail.qtyfree),0,TransferIndetail.qtyfree) + iif(isnull(TransferIndetail.qtyrepl),0,TransferIndetail.qtyrepl)) As Qty From TransferIn INNER JOIN (TransferIndetail INNER JOIN Product On TransferIndetail.Pno1 = Product.Pno1) On TransferIn.Sno = TransferIndetail.Sno Where Ltrim(Rtrim(Product.Groupname))IN ('" & GrpName & "') And TransferIn.Sdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", Cn, 3, -1)


                If IsDBNull(RS1.Fields("Qty").Value) = False Then : SBQty = RS1.Fields("Qty").Value : Else : SBQty = 0

                End If
                If IsNothing(RS1) = False Then
                    If RS1.State = 1 Then RS1.Close()
                    RS1 = Nothing
                End If
                ' For type 3 the PURCHASE column is purchases plus transfers in for the period, so
                ' that column mixes both sources.
                purQty = Val(PCLQty) + Val(SBQty)
            End If

            If P_RTYPE = 1 Then
                RS1 = Nothing
                RS1 = New ADODB.Recordset
                RS1.Open("Select Sum(Saledetail.Quantity + iif(isnull(Saledetail.freequantity),0,Saledetail.freequantity) + iif(isnull(Saledetail.repqty),0,Saledetail.repqty)) As Qty From Sale INNER JOIN (Saledetail INNER JOIN Product On Saledetail.Pno1 = Product.Pno1) On Sale.Invno = Saledetail.Invno Where Ltrim(Rtrim(Product.Groupname))IN ('" & GrpName & "') And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", Cn, 3, -1)


                If IsDBNull(RS1.Fields("Qty").Value) = False Then : BillQty = RS1.Fields("Qty").Value : Else : BillQty = 0

                End If
                If IsNothing(RS1) = False Then
                    If RS1.State = 1 Then RS1.Close()
                    RS1 = Nothing
                End If
            ElseIf P_RTYPE = 2 Then
                RS1 = Nothing
                RS1 = New ADODB.Recordset
                RS1.Open("Select Sum(Transferoutdetail.Quantity + iif(isnull(Transferoutdetail.freequantity),0,Transferoutdetail.freequantity) + iif(isnull(Transferoutdetail.repqty),0,Transferoutdetail.repqty)) As Qty From Transferout INNER JOIN (Transferoutdetail INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) On Transferout.Invno = Transferoutdetail.Invno Where Ltrim(Rtrim(Product.Groupname))IN ('" & GrpName & "') And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", Cn, 3, -1)


                If IsDBNull(RS1.Fields("Qty").Value) = False Then : BillQty = RS1.Fields("Qty").Value : Else : BillQty = 0

                End If
                If IsNothing(RS1) = False Then
                    If RS1.State = 1 Then RS1.Close()
                    RS1 = Nothing
                End If
            ElseIf P_RTYPE = 3 Then
                RS1 = Nothing
                RS1 = New ADODB.Recordset
                RS1.Open("Select Sum(Saledetail.Quantity + iif(isnull(Saledetail.freequantity),0,Saledetail.freequantity) + iif(isnull(Saledetail.repqty),0,Saledetail.repqty)) As Qty From Sale INNER JOIN (Saledetail INNER JOIN Product On Saledetail.Pno1 = Product.Pno1) On Sale.Invno = Saledetail.Invno Where Ltrim(Rtrim(Product.Groupname))IN ('" & GrpName & "') And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", Cn, 3, -1)


                If IsDBNull(RS1.Fields("Qty").Value) = False Then : PBQty = RS1.Fields("Qty").Value : Else : PBQty = 0

                End If
                If IsNothing(RS1) = False Then
                    If RS1.State = 1 Then RS1.Close()
                    RS1 = Nothing
                End If
                RS1 = Nothing
                RS1 = New ADODB.Recordset
                RS1.Open("Select Sum(Transferoutdetail.Quantity + iif(isnull(Transferoutdetail.freequantity),0,Transferoutdetail.freequantity) + iif(isnull(Transferoutdetail.repqty),0,Transferoutdetail.repqty)) As Qty From Transferout INNER JOIN (Transferoutdetail INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) On Transferout.Invno = Transferoutdetail.Invno Where Ltrim(Rtrim(Product.Groupname))IN ('" & GrpName & "') And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", Cn, 3, -1)


                If IsDBNull(RS1.Fields("Qty").Value) = False Then : SBQty = RS1.Fields("Qty").Value : Else : SBQty = 0

                End If
                If IsNothing(RS1) = False Then
                    If RS1.State = 1 Then RS1.Close()
                    RS1 = Nothing
                End If
                ' For type 3 the SALE column is sales plus transfers out for the period.
                BillQty = Val(PBQty) + Val(SBQty)
            End If

            RS1 = Nothing
            RS1 = New ADODB.Recordset
            ' The period debit total fills the OTHER OUT column and is subtracted in the closing
            ' stock.
            RS1.Open("Select Sum(Debitdetail.Quantity) As Qty From Debit INNER JOIN (Debitdetail INNER JOIN Product On Debitdetail.Pno1 = Product.Pno1) On Debit.Creditno = Debitdetail.Creditno Where Ltrim(Rtrim(Product.Groupname))IN ('" & GrpName & "') And Debitdetail.Status <> '" & RET_PUR & "' And Debit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", Cn, 3, -1)


            If IsDBNull(RS1.Fields("Qty").Value) = False Then : toutQty = RS1.Fields("Qty").Value : Else : toutQty = 0

            End If
            If IsNothing(RS1) = False Then
                If RS1.State = 1 Then RS1.Close()
                RS1 = Nothing
            End If

            RS1 = Nothing
            RS1 = New ADODB.Recordset
            ' The period credit total fills the OTHER IN column and is added in the closing stock.
            RS1.Open("Select Sum(Creditdetail.Quantity) As Qty From Credit INNER JOIN (Creditdetail INNER JOIN Product On Creditdetail.Pno1 = Product.Pno1) On Credit.Creditno = Creditdetail.Creditno Where Ltrim(Rtrim(Product.Groupname))IN ('" & GrpName & "') And Creditdetail.Status <> '" & RET_PUR & "' And Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", Cn, 3, -1)


            If IsDBNull(RS1.Fields("Qty").Value) = False Then : tinQty = RS1.Fields("Qty").Value : Else : tinQty = 0

            End If
            If IsNothing(RS1) = False Then
                If RS1.State = 1 Then RS1.Close()
                RS1 = Nothing
            End If


            ' Closing stock is the opening figure plus period inflows minus period outflows. For
            ' example, opening 100 + 52 earlier inward + 5 earlier credit − 35 earlier outward −
            ' 10 earlier debit gives closeStock 112. Then 112 + 20 purchased + 2 credit − 15 sold
            ' − 3 debit gives CLSQTY 116.
            CLSQTY = Val(closeStock) + Val(purQty) + Val(tinQty) - Val(BillQty) - Val(toutQty)

            ' The current row count is the index of the new row, because rows are 0-based and the
            ' grid is grown by one before writing.
            RH1 = myform.MSHFlexGrid1.Rows

            myform.MSHFlexGrid1.Rows = RH1 + 1
            myform.MSHFlexGrid1.TextMatrix(RH1, 0) = RS6.Fields("GROUPNAME").Value
            ' CellFontBold acts on the current cell, so Row and Col are moved to the name cell
            ' first; only that cell of the group row is bold.
            myform.MSHFlexGrid1.Row = RH1
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.CellFontBold = True

            ' Each total is built by reading the written cell back through Val, so the TOTAL row
            ' adds up exactly the values shown in the grid.
            myform.MSHFlexGrid1.TextMatrix(RH1, 1) = Val(closeStock)
            OpStQty = Val(OpStQty) + Val(myform.MSHFlexGrid1.TextMatrix(RH1, 1))

            myform.MSHFlexGrid1.TextMatrix(RH1, 2) = Val(purQty)
            purQty2 = Val(purQty2) + Val(myform.MSHFlexGrid1.TextMatrix(RH1, 2))

            myform.MSHFlexGrid1.TextMatrix(RH1, 3) = Val(tinQty)
            OTHER_PUR_Qty = Val(OTHER_PUR_Qty) + Val(myform.MSHFlexGrid1.TextMatrix(RH1, 3))

            myform.MSHFlexGrid1.TextMatrix(RH1, 4) = Val(BillQty)
            RET_SALE_Qty = Val(RET_SALE_Qty) + Val(myform.MSHFlexGrid1.TextMatrix(RH1, 4))

            myform.MSHFlexGrid1.TextMatrix(RH1, 5) = Val(toutQty)
            OTHER_SALE_Qty = Val(OTHER_SALE_Qty) + Val(myform.MSHFlexGrid1.TextMatrix(RH1, 5))

            myform.MSHFlexGrid1.TextMatrix(RH1, 6) = Val(CLSQTY)
            CLSQTY2 = Val(CLSQTY2) + Val(myform.MSHFlexGrid1.TextMatrix(RH1, 6))

            ' RNO counts the group rows written and decides below whether a total row is needed.
            RNO = RNO + 1
            RS6.MoveNext()
        End While

        ' A total row appears only when more than one group was listed. The grid grows twice,
        ' leaving a blank separator row, and RH1 ends at the index of the second added row, which
        ' holds the totals.
        If Val(RNO) > 1 Then
            RH1 = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = RH1 + 1
            RH1 = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = RH1 + 1

            myform.MSHFlexGrid1.Row = RH1
            myform.MSHFlexGrid1.Col = 0
            ' The current cell and the written cell move one column apart in this block. Each cell
            ' write is followed by selecting the previous column and colouring it, and the final
            ' Col of 6 colours the last cell, so all seven cells of the row end up yellow.
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.TextMatrix(RH1, 0) = "TOTAL : "

            myform.MSHFlexGrid1.Row = RH1
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.TextMatrix(RH1, 1) = Val(OpStQty)

            myform.MSHFlexGrid1.Row = RH1
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.TextMatrix(RH1, 2) = Val(purQty2)

            myform.MSHFlexGrid1.Row = RH1
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.TextMatrix(RH1, 3) = Val(OTHER_PUR_Qty)

            myform.MSHFlexGrid1.Row = RH1
            myform.MSHFlexGrid1.Col = 3
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.TextMatrix(RH1, 4) = Val(RET_SALE_Qty)

            myform.MSHFlexGrid1.Row = RH1
            myform.MSHFlexGrid1.Col = 4
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.TextMatrix(RH1, 5) = Val(OTHER_SALE_Qty)

            myform.MSHFlexGrid1.Row = RH1
            myform.MSHFlexGrid1.Col = 5
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.TextMatrix(RH1, 6) = Val(CLSQTY2)

            myform.MSHFlexGrid1.Row = RH1
            myform.MSHFlexGrid1.Col = 6
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        End If


            ' RS6 is closed only if it is still open; State 1 is the ADO open state.
            If Not IsNothing(RS6) Then
                If RS6.State = 1 Then RS6.Close()
                RS6 = Nothing
            End If

        ' One more empty row is appended after the data. Setting FixedRows to 1 keeps the header
        ' row fixed while scrolling, and the grid needs at least two rows for that.
        RH1 = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = RH1 + 1
        If (myform.MSHFlexGrid1.Rows) > 1 Then
            myform.MSHFlexGrid1.FixedRows = 1
        Else : myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.FixedRows = 1
        End If

        ' The log entry gets the window title and at most the first 200 characters of the caption;
        ' Mid counts from 1.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        ' This closes the progress window opened at the first group. If no groups were read,
        ' opStock is still 0.
        pmsCloseProcess(opStock)

        ' Because myform is passed ByVal, clearing it only drops this method's reference; the
        ' caller's form stays open with the filled grid.
        myform = Nothing
        Cn.Close()
        RS1 = Nothing
        RS6 = Nothing

        ' This forces a garbage collection after the connection is closed and the ADO references
        ' are cleared.
        GC.Collect()

    End Sub


End Class
