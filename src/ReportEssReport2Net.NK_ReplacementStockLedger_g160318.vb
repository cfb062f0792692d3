Imports ADODB
Partial Public Class ReportEssReport2Net


    ''' <summary>
    ''' Builds a replacement stock statement in myform.MSHFlexGrid1 for the products listed in
    ''' P_TPROD1. It writes a header row whose columns depend on DTYPE, Weight and CaseS, then one
    ''' row per product with opening, period movements and closing figures, then a totals row. DTYPE
    ''' = 1 adds purchase, transfer-in, sale, transfer-out, sample and pack movements to the
    ''' replace-in and replace-out ones. Weight = 1 and CaseS = 1 each add one column to every
    ''' quantity group. cdt1 and cdt2 only feed the caption, while p_Dt1 and p_Dt2 are placed in the
    ''' SQL text.
    ''' </summary>
    Public Sub NK_ReplacementStockLedger_g160318(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal DTYPE As Object, ByVal P_TPROD1 As Object, ByVal Weight As Object, ByVal CaseS As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' With On Error Resume Next, a failing statement, such as a query that does not open, is
        ' passed over and the next line runs, so a run can end with the grid only partly filled
        ' instead of raising an error to the caller.
        On Error Resume Next
        Dim rw, row As Integer, col As Integer, pname As Object, rstr1, ss As String
        Dim CNT As New ADODB.Connection
        ' Keeps the connection string in the class-level AdoConnectionString as well as opening
        ' CNT with it; CNT serves every query in this method and is closed at the very end.
        AdoConnectionString = constring
        CNT.Open(constring)
        ' Clearing to zero rows and columns drops whatever an earlier report left in the grid
        ' before the new layout is set up.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Text = "REPLACEMENT STATEMENT"
        myform.Label3.Text = "REPLACEMENT STATEMENT FROM:" & Format(cdt1, "dd/MM/yyyy") & " To:" & Format(cdt2, "dd/MM/yyyy") & " As On:" & Format(Today, "dd/MM/yyyy")
        ' Row 0 holds the headers and row 1 the first product; one more row is added after each
        ' product, and two more after the product loop for the totals.
        myform.MSHFlexGrid1.Rows = 3
        ' The base counts match the columns written unconditionally: 10 is name, packing and the
        ' opening, replace-in, replace-out and closing qty/amt pairs; 26 adds eight more pairs
        ' (purchase, transfer-in, total in, sale, transfer-out, sample, pack, total out). Each
        ' optional WEIGHT or CASE column grows the count by one just before it is written, so the
        ' grid ends with exactly as many columns as headers.
        If DTYPE = 1 Then
            myform.MSHFlexGrid1.set_Cols(26)
        Else
            myform.MSHFlexGrid1.set_Cols(10)
        End If
        ' QTY1/AMT1 collect the current product's in-period incoming totals, QTY2/AMT2 its
        ' outgoing totals, and Rst1_Qty/Rst1_Amt its closing figures.
        Dim Rst1_Qty, Rst1_Amt, QTY1, AMT1, AMT2, QTY2 As Double
        Dim Rs As New ADODB.Recordset

        ' col walks left to right; the header order fixed here must match the order in which the
        ' data loop writes each product row, since both only advance col and never look up a
        ' column by name.
        col = 0
        myform.MSHFlexGrid1.set_TextMatrix(0, col, "PRODUCT NAME")
        myform.MSHFlexGrid1.set_ColWidth(col, 3000)
        ' Alignment 1 is left-centre in the flex grid; every numeric column below uses 7,
        ' right-centre.
        myform.MSHFlexGrid1.set_ColAlignment(col, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(col, 1)
        col = col + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, col, "PACKING")
        myform.MSHFlexGrid1.set_ColWidth(col, 1100)
        myform.MSHFlexGrid1.set_ColAlignment(col, 1)
        col = col + 1
        ' This WEIGHT column shows the per-unit product weight, not a total; the totals loop
        ' starts after it so it is never summed.
        If Weight = 1 Then
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, col, "WEIGHT")
            myform.MSHFlexGrid1.set_ColWidth(col, 1000)
            myform.MSHFlexGrid1.set_ColAlignment(col, 7)
            col = col + 1
        End If
        ' Opening quantity and amount are the net of all movements dated before p_Dt1.
        myform.MSHFlexGrid1.set_TextMatrix(0, col, "OP QTY")
        myform.MSHFlexGrid1.set_ColWidth(col, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(col, 7)
        col = col + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, col, "OP AMT")
        myform.MSHFlexGrid1.set_ColWidth(col, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(col, 7)
        col = col + 1
        If Weight = 1 Then
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, col, "OP WT")
            myform.MSHFlexGrid1.set_ColWidth(col, 1300)
            myform.MSHFlexGrid1.set_ColAlignment(col, 7)
            col = col + 1
        End If
        If CaseS = 1 Then
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, col, "OP CASE")
            myform.MSHFlexGrid1.set_ColWidth(col, 1300)
            myform.MSHFlexGrid1.set_ColAlignment(col, 7)
            col = col + 1
        End If
        ' RPLIN is the in-period replace-in group, filled from the TYPE '1' row of Rs1.
        myform.MSHFlexGrid1.set_TextMatrix(0, col, "RPLIN QTY")
        myform.MSHFlexGrid1.set_ColWidth(col, 1300)
        myform.MSHFlexGrid1.set_ColAlignment(col, 7)
        col = col + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, col, "RPLIN AMT")
        myform.MSHFlexGrid1.set_ColWidth(col, 1300)
        myform.MSHFlexGrid1.set_ColAlignment(col, 7)
        col = col + 1
        If Weight = 1 Then
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, col, "RPLIN WT")
            myform.MSHFlexGrid1.set_ColWidth(col, 1300)
            myform.MSHFlexGrid1.set_ColAlignment(col, 7)
            col = col + 1
        End If
        If CaseS = 1 Then
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, col, "RPLIN CASE")
            myform.MSHFlexGrid1.set_ColWidth(col, 1300)
            myform.MSHFlexGrid1.set_ColAlignment(col, 7)
            col = col + 1
        End If
        ' Purchase (TYPE '2') and transfer-in (TYPE '3') follow replace-in, then TOT IN shows
        ' QTY1/AMT1, the sum of the three incoming groups, written right after TYPE '3'.
        If DTYPE = "1" Then
            myform.MSHFlexGrid1.set_TextMatrix(0, col, "PUR QTY")
            myform.MSHFlexGrid1.set_ColWidth(col, 1200)
            myform.MSHFlexGrid1.set_ColAlignment(col, 7)
            col = col + 1
            myform.MSHFlexGrid1.set_TextMatrix(0, col, "PUR AMT")
            myform.MSHFlexGrid1.set_ColWidth(col, 1200)
            myform.MSHFlexGrid1.set_ColAlignment(col, 7)
            col = col + 1
            If Weight = 1 Then
                myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
                myform.MSHFlexGrid1.set_TextMatrix(0, col, "PUR WT")
                myform.MSHFlexGrid1.set_ColWidth(col, 1300)
                myform.MSHFlexGrid1.set_ColAlignment(col, 7)
                col = col + 1
            End If
            If CaseS = 1 Then
                myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
                myform.MSHFlexGrid1.set_TextMatrix(0, col, "PUR CASE")
                myform.MSHFlexGrid1.set_ColWidth(col, 1300)
                myform.MSHFlexGrid1.set_ColAlignment(col, 7)
                col = col + 1
            End If
            myform.MSHFlexGrid1.set_TextMatrix(0, col, "TIN QTY")
            myform.MSHFlexGrid1.set_ColWidth(col, 1200)
            myform.MSHFlexGrid1.set_ColAlignment(col, 7)
            col = col + 1
            myform.MSHFlexGrid1.set_TextMatrix(0, col, "TIN AMT")
            myform.MSHFlexGrid1.set_ColWidth(col, 1200)
            myform.MSHFlexGrid1.set_ColAlignment(col, 7)
            col = col + 1
            If Weight = 1 Then
                myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
                myform.MSHFlexGrid1.set_TextMatrix(0, col, "TIN WT")
                myform.MSHFlexGrid1.set_ColWidth(col, 1300)
                myform.MSHFlexGrid1.set_ColAlignment(col, 7)
                col = col + 1
            End If
            If CaseS = 1 Then
                myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
                myform.MSHFlexGrid1.set_TextMatrix(0, col, "TIN CASE")
                myform.MSHFlexGrid1.set_ColWidth(col, 1300)
                myform.MSHFlexGrid1.set_ColAlignment(col, 7)
                col = col + 1
            End If
            myform.MSHFlexGrid1.set_TextMatrix(0, col, "TOT IN QTY")
            myform.MSHFlexGrid1.set_ColWidth(col, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(col, 7)
            col = col + 1
            myform.MSHFlexGrid1.set_TextMatrix(0, col, "TOT IN AMT")
            myform.MSHFlexGrid1.set_ColWidth(col, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(col, 7)
            col = col + 1
            If Weight = 1 Then
                myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
                myform.MSHFlexGrid1.set_TextMatrix(0, col, "T. IN WT")
                myform.MSHFlexGrid1.set_ColWidth(col, 1500)
                myform.MSHFlexGrid1.set_ColAlignment(col, 7)
                col = col + 1
            End If
            If CaseS = 1 Then
                myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
                myform.MSHFlexGrid1.set_TextMatrix(0, col, "T. IN CASE")
                myform.MSHFlexGrid1.set_ColWidth(col, 1300)
                myform.MSHFlexGrid1.set_ColAlignment(col, 7)
                col = col + 1
            End If
        End If
        ' RPL is the replace-out group (TYPE '5'), the first of the outgoing groups summed into
        ' QTY2/AMT2.
        myform.MSHFlexGrid1.set_TextMatrix(0, col, "RPL QTY")
        myform.MSHFlexGrid1.set_ColWidth(col, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(col, 7)
        col = col + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, col, "RPL AMT")
        myform.MSHFlexGrid1.set_ColWidth(col, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(col, 7)
        col = col + 1
        If Weight = 1 Then
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, col, "RPL WT")
            myform.MSHFlexGrid1.set_ColWidth(col, 1300)
            myform.MSHFlexGrid1.set_ColAlignment(col, 7)
            col = col + 1
        End If
        If CaseS = 1 Then
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, col, "RPL CASE")
            myform.MSHFlexGrid1.set_ColWidth(col, 1300)
            myform.MSHFlexGrid1.set_ColAlignment(col, 7)
            col = col + 1
        End If
        ' Sale '6', transfer-out '7', sample '8' and pack '9' follow, and T. OUT shows QTY2/AMT2
        ' after TYPE '9'. The totals loop recognises case columns by the header ending in "CASE",
        ' so these header texts matter.
        If DTYPE = 1 Then
            myform.MSHFlexGrid1.set_TextMatrix(0, col, "SALE QTY")
            myform.MSHFlexGrid1.set_ColWidth(col, 1200)
            myform.MSHFlexGrid1.set_ColAlignment(col, 7)
            col = col + 1
            myform.MSHFlexGrid1.set_TextMatrix(0, col, "SALE AMT")
            myform.MSHFlexGrid1.set_ColWidth(col, 1200)
            myform.MSHFlexGrid1.set_ColAlignment(col, 7)
            col = col + 1
            If Weight = 1 Then
                myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
                myform.MSHFlexGrid1.set_TextMatrix(0, col, "SALE WT")
                myform.MSHFlexGrid1.set_ColWidth(col, 1300)
                myform.MSHFlexGrid1.set_ColAlignment(col, 7)
                col = col + 1
            End If
            If CaseS = 1 Then
                myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
                myform.MSHFlexGrid1.set_TextMatrix(0, col, "SALE CASE")
                myform.MSHFlexGrid1.set_ColWidth(col, 1300)
                myform.MSHFlexGrid1.set_ColAlignment(col, 7)
                col = col + 1
            End If
            myform.MSHFlexGrid1.set_TextMatrix(0, col, "TOUT QTY")
            myform.MSHFlexGrid1.set_ColWidth(col, 1200)
            myform.MSHFlexGrid1.set_ColAlignment(col, 7)
            col = col + 1
            myform.MSHFlexGrid1.set_TextMatrix(0, col, "TOUT AMT")
            myform.MSHFlexGrid1.set_ColWidth(col, 1200)
            myform.MSHFlexGrid1.set_ColAlignment(col, 7)
            col = col + 1
            If Weight = 1 Then
                myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
                myform.MSHFlexGrid1.set_TextMatrix(0, col, "TOUT WT")
                myform.MSHFlexGrid1.set_ColWidth(col, 1300)
                myform.MSHFlexGrid1.set_ColAlignment(col, 7)
                col = col + 1
            End If
            If CaseS = 1 Then
                myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
                myform.MSHFlexGrid1.set_TextMatrix(0, col, "TOUT CASE")
                myform.MSHFlexGrid1.set_ColWidth(col, 1300)
                myform.MSHFlexGrid1.set_ColAlignment(col, 7)
                col = col + 1
            End If
            myform.MSHFlexGrid1.set_TextMatrix(0, col, "SAMP QTY")
            myform.MSHFlexGrid1.set_ColWidth(col, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(col, 7)
            col = col + 1
            myform.MSHFlexGrid1.set_TextMatrix(0, col, "SAMP AMT")
            myform.MSHFlexGrid1.set_ColWidth(col, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(col, 7)
            col = col + 1
            If Weight = 1 Then
                myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
                myform.MSHFlexGrid1.set_TextMatrix(0, col, "SAMP WT")
                myform.MSHFlexGrid1.set_ColWidth(col, 1300)
                myform.MSHFlexGrid1.set_ColAlignment(col, 7)
                col = col + 1
            End If
            If CaseS = 1 Then
                myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
                myform.MSHFlexGrid1.set_TextMatrix(0, col, "SAMP CASE")
                myform.MSHFlexGrid1.set_ColWidth(col, 1300)
                myform.MSHFlexGrid1.set_ColAlignment(col, 7)
                col = col + 1
            End If
            myform.MSHFlexGrid1.set_TextMatrix(0, col, "PACK QTY")
            myform.MSHFlexGrid1.set_ColWidth(col, 1200)
            myform.MSHFlexGrid1.set_ColAlignment(col, 7)
            col = col + 1
            myform.MSHFlexGrid1.set_TextMatrix(0, col, "PACK AMT")
            myform.MSHFlexGrid1.set_ColWidth(col, 1200)
            myform.MSHFlexGrid1.set_ColAlignment(col, 7)
            col = col + 1
            If Weight = 1 Then
                myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
                myform.MSHFlexGrid1.set_TextMatrix(0, col, "PACK WT")
                myform.MSHFlexGrid1.set_ColWidth(col, 1300)
                myform.MSHFlexGrid1.set_ColAlignment(col, 7)
                col = col + 1
            End If
            If CaseS = 1 Then
                myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
                myform.MSHFlexGrid1.set_TextMatrix(0, col, "PACK CASE")
                myform.MSHFlexGrid1.set_ColWidth(col, 1300)
                myform.MSHFlexGrid1.set_ColAlignment(col, 7)
                col = col + 1
            End If
            myform.MSHFlexGrid1.set_TextMatrix(0, col, "T. OUT QTY")
            myform.MSHFlexGrid1.set_ColWidth(col, 1800)
            myform.MSHFlexGrid1.set_ColAlignment(col, 7)
            col = col + 1
            myform.MSHFlexGrid1.set_TextMatrix(0, col, "T. OUT AMT")
            myform.MSHFlexGrid1.set_ColWidth(col, 1800)
            myform.MSHFlexGrid1.set_ColAlignment(col, 7)
            col = col + 1
            If Weight = 1 Then
                myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
                myform.MSHFlexGrid1.set_TextMatrix(0, col, "T. OUT WT")
                myform.MSHFlexGrid1.set_ColWidth(col, 1300)
                myform.MSHFlexGrid1.set_ColAlignment(col, 7)
                col = col + 1
            End If
            If CaseS = 1 Then
                myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
                myform.MSHFlexGrid1.set_TextMatrix(0, col, "T. OUT CASE")
                myform.MSHFlexGrid1.set_ColWidth(col, 1300)
                myform.MSHFlexGrid1.set_ColAlignment(col, 7)
                col = col + 1
            End If
        End If
        ' Closing figures are opening plus all incoming minus all outgoing, computed after the
        ' movement loop.
        myform.MSHFlexGrid1.set_TextMatrix(0, col, "CL QTY")
        myform.MSHFlexGrid1.set_ColWidth(col, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(col, 7)
        col = col + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, col, "CL AMT")
        myform.MSHFlexGrid1.set_ColWidth(col, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(col, 7)
        col = col + 1
        If Weight = 1 Then
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, col, "CL WT")
            myform.MSHFlexGrid1.set_ColWidth(col, 1300)
            myform.MSHFlexGrid1.set_ColAlignment(col, 7)
            col = col + 1
        End If
        If CaseS = 1 Then
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, col, "CL CASE")
            myform.MSHFlexGrid1.set_ColWidth(col, 1300)
            myform.MSHFlexGrid1.set_ColAlignment(col, 7)
            col = col + 1
        End If
        ' Any LetterFormat other than 0 fills the grid on a hidden form.
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        row = 1
        ' Rs1 holds the in-period movements and Rs3 the opening movements; both are reopened and
        ' closed once per product.
        Dim Rs1, Rs3 As New ADODB.Recordset
        ' P_TPROD1 is placed inside IN ( ) as it is, so it must already be a SQL list of pno1
        ' values, e.g. "3,7,12"; products come back sorted by name, which gives the grid's row
        ' order.
        rstr1 = "SELECT product.* FROM product WHERE product.pno1 IN (" & P_TPROD1 & ") ORDER BY product.pname"
        ' Cursor type 3 is a static cursor, which gives RecordCount a real count; Rs3 and Rs1 are
        ' opened the same way.
        Rs.Open(rstr1, CNT, 3)
        If Rs.RecordCount > 0 Then Rs.MoveFirst()
        Dim Rcount As Long
        Rcount = Rs.RecordCount
        pname = "REPLACEMENT STOCK STATEMENT " & cdt1 & " To " & cdt2
        While Not Rs.EOF

            If LetterFormat = 0 Then
            End If
            ' ss is this product's pno1, concatenated into every movement query below as the PNO1
            ' filter.
            ss = Rs("PNO1").Value
            ' Each SELECT is a SUM with no GROUP BY, so it returns exactly one row, with Null sums
            ' when no line matches. Only documents dated strictly before p_Dt1 count, so one dated
            ' on p_Dt1 falls into the period instead. A Null free quantity counts as 0, so a line
            ' of 10 with Null free at rate1 5 adds 10 to QTY and 50 to AMT.
            rstr1 = "SELECT 'IN' AS TYPE,SUM(replaceindetail.quantity+iif(isnull(replaceindetail.quantityfree),0,replaceindetail.quantityfree))AS QTY, SUM((replaceindetail.quantity+iif(isnull(replaceindetail.quantityfree),0,replaceindetail.quantityfree))* replaceindetail.rate1) AS AMT FROM replaceindetail LEFT JOIN replacein ON replacein.creditno=replaceindetail.creditno WHERE replacein.creditdate < # " & p_Dt1 & "# AND PNO1 =" & ss
            ' Replace-out lines reduce the opening figures; they read freequantity and rate where
            ' replace-in reads quantityfree and rate1.
            rstr1 = rstr1 & " UNION ALL SELECT 'OUT' AS TYPE,SUM(replaceoutdetail.quantity+iif(isnull(replaceoutdetail.freequantity),0,replaceoutdetail.freequantity))AS QTY, SUM((replaceoutdetail.quantity+iif(isnull(replaceoutdetail.freequantity),0,replaceoutdetail.freequantity))*replaceoutdetail.rate) AS AMT FROM replaceoutdetail LEFT JOIN replaceout ON replaceout.invno=replaceoutdetail.invno WHERE REPLACEOUT.invdate < # " & p_Dt1 & "# AND PNO1 =" & ss
            If DTYPE = 1 Then
                ' DTYPE = 1 adds the replacement quantities carried on purchase and transfer-in
                ' lines (qtyrepl, valued at purchaserate) as IN, and on sale, transfer-out, sample
                ' and pack lines (repqty, valued at rate) as OUT.
                rstr1 = rstr1 & " UNION ALL SELECT 'IN' AS TYPE,SUM(purchasedetail.qtyrepl) AS QTY, SUM(purchasedetail.qtyrepl*purchasedetail.purchaserate) AS AMT FROM purchasedetail LEFT JOIN purchase ON purchase.sno=purchasedetail.sno WHERE PURCHASE.SDATE < # " & p_Dt1 & "# AND PNO1 =" & ss & " "
                rstr1 = rstr1 & " UNION ALL SELECT 'IN' AS TYPE,SUM(TRANSFERINdetail.qtyrepl) AS QTY, SUM(TRANSFERINdetail.qtyrepl*TRANSFERINdetail.purchaserate) AS AMT FROM TRANSFERINdetail LEFT JOIN TRANSFERIN ON TRANSFERIN.sno=TRANSFERINdetail.sno WHERE TRANSFERIN.SDATE < # " & p_Dt1 & "# AND PNO1 =" & ss
                rstr1 = rstr1 & " UNION ALL select 'OUT' AS TYPE, sum(saledetail.repqty) as qty, sum(saledetail.repqty*saledetail.rate) as amt from (saledetail left join sale on sale.invno=saledetail.invno) where sale.invdate < # " & p_Dt1 & "# AND PNO1 =" & ss
                rstr1 = rstr1 & " UNION ALL select 'OUT' AS TYPE,sum(TRANSFEROUTdetail.repqty) as qty, sum(TRANSFEROUTdetail.repqty*TRANSFEROUTdetail.rate) as amt from (TRANSFEROUTdetail left join TRANSFEROUT on TRANSFEROUT.invno=TRANSFEROUTdetail.invno) where TRANSFEROUT.invdate < # " & p_Dt1 & "# AND PNO1 =" & ss
                rstr1 = rstr1 & " UNION ALL select 'OUT' AS TYPE,sum(sampledetail.repqty) as qty,SUM(sampledetail.repqty*sampledetail.rate) as amt from sampledetail left join [sample] on [sample].invno=sampledetail.invno where saMPLE.invdate < # " & p_Dt1 & "# AND PNO1 =" & ss
                rstr1 = rstr1 & " UNION ALL select 'OUT' AS TYPE,sum(packdetail.repqty) as qty,SUM(packdetail.repqty*packdetail.rate) as amt from packdetail left join pack on pack.invno=packdetail.invno WHERE PACK.invdate < # " & p_Dt1 & "# AND PNO1 =" & ss & " "
            End If
            ' Only the 'IN' and 'OUT' tags matter for the opening balance; the ordering has no
            ' effect on the sums.
            Rs3.Open(rstr1 & " ORDER BY TYPE ", CNT, 3)
            Dim OQTY, OAMT As Double
            If Rs3.RecordCount > 0 Then
                Rs3.MoveFirst()
                ' OQTY and OAMT are reset here, per product, only when the opening query returned
                ' rows.
                OQTY = 0
                OAMT = 0
                While Not Rs3.EOF
                    ' Parts with no matching lines give a Null QTY and are skipped. Example: IN
                    ' rows 50/500 and 20/160 and an OUT row 30/300 give OQTY 40 and OAMT 360.
                    If Not IsDBNull(Rs3("QTY").Value) Then
                        If Rs3("type").Value = "IN" Then OQTY = OQTY + Val(Rs3("QTY").Value)
                        If Rs3("type").Value = "OUT" Then OQTY = OQTY - Val(Rs3("QTY").Value)
                        If Rs3("type").Value = "IN" Then OAMT = OAMT + Val(Rs3("AMT").Value)
                        If Rs3("type").Value = "OUT" Then OAMT = OAMT - Val(Rs3("AMT").Value)
                    End If
                    Rs3.MoveNext()
                End While
            End If
            Rs3.Close()
            ' Period movements use BETWEEN, which includes both p_Dt1 and p_Dt2. ORDER BY TYPE
            ' returns the tagged rows as '1','2','3' (incoming) then '5' to '9' (outgoing), the
            ' same order as the header groups; without DTYPE = 1 only '1' and '5' exist.
            rstr1 = "SELECT '1' AS TYPE,SUM(replaceindetail.quantity+iif(isnull(replaceindetail.quantityfree),0,replaceindetail.quantityfree))AS QTY, SUM((replaceindetail.quantity+iif(isnull(replaceindetail.quantityfree),0,replaceindetail.quantityfree))* replaceindetail.rate1) AS AMT FROM replaceindetail LEFT JOIN replacein ON replacein.creditno=replaceindetail.creditno WHERE replacein.creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  AND PNO1 =" & ss
            rstr1 = rstr1 & " UNION ALL SELECT '5' AS TYPE,SUM(replaceoutdetail.quantity+iif(isnull(replaceoutdetail.freequantity),0,replaceoutdetail.freequantity))AS QTY, SUM((replaceoutdetail.quantity+iif(isnull(replaceoutdetail.freequantity),0,replaceoutdetail.freequantity))*replaceoutdetail.rate) AS AMT FROM replaceoutdetail LEFT JOIN replaceout ON replaceout.invno=replaceoutdetail.invno WHERE REPLACEOUT.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  AND PNO1 =" & ss
            If DTYPE = 1 Then
                rstr1 = rstr1 & " UNION ALL SELECT '2' AS TYPE,SUM(purchasedetail.qtyrepl) AS QTY, SUM(purchasedetail.qtyrepl*purchasedetail.purchaserate) AS AMT FROM purchasedetail LEFT JOIN purchase ON purchase.sno=purchasedetail.sno WHERE PURCHASE.SDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  AND PNO1 =" & ss & " "
                rstr1 = rstr1 & " UNION ALL SELECT '3' AS TYPE,SUM(TRANSFERINdetail.qtyrepl) AS QTY, SUM(TRANSFERINdetail.qtyrepl*TRANSFERINdetail.purchaserate) AS AMT FROM TRANSFERINdetail LEFT JOIN TRANSFERIN ON TRANSFERIN.sno=TRANSFERINdetail.sno WHERE TRANSFERIN.SDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  AND PNO1 =" & ss
                rstr1 = rstr1 & " UNION ALL select '6' AS TYPE, sum(saledetail.repqty) as qty, sum(saledetail.repqty*saledetail.rate) as amt from (saledetail left join sale on sale.invno=saledetail.invno) where sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  AND PNO1 =" & ss
                rstr1 = rstr1 & " UNION ALL select '7' AS TYPE,sum(TRANSFEROUTdetail.repqty) as qty, sum(TRANSFEROUTdetail.repqty*TRANSFEROUTdetail.rate) as amt from (TRANSFEROUTdetail left join TRANSFEROUT on TRANSFEROUT.invno=TRANSFEROUTdetail.invno) where TRANSFEROUT.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  AND PNO1 =" & ss
                rstr1 = rstr1 & " UNION ALL select '8' AS TYPE,sum(sampledetail.repqty) as qty,SUM(sampledetail.repqty*sampledetail.rate) as amt from sampledetail left join [sample] on [sample].invno=sampledetail.invno where saMPLE.invdATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  AND PNO1 =" & ss
                rstr1 = rstr1 & " UNION ALL select '9' AS TYPE,sum(packdetail.repqty) as qty,SUM(packdetail.repqty*packdetail.rate) as amt from packdetail left join pack on pack.invno=packdetail.invno WHERE PACK.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  AND PNO1 =" & ss & " "
            End If
            Rs1.Open(rstr1 & " ORDER BY TYPE ", CNT, 3)
            ' Because every SUM part yields one row, Rs1 holds 2 or 8 rows whenever its query
            ' opened, so this test then passes for every product. A product that fails it still
            ' advances row, which leaves a blank grid row.
            If (OQTY <> 0) Or Rs1.RecordCount > 0 Then
                col = 0
                myform.MSHFlexGrid1.set_TextMatrix(row, col, Rs("PNAME").Value)
                col = col + 1
                ' Packing is shown as PACK1 x PACK2, e.g. 12 and 6 give "12x6".
                myform.MSHFlexGrid1.set_TextMatrix(row, col, Rs("PACK1").Value & "x" & Rs("PACK2").Value)
                col = col + 1
                If Weight = 1 Then
                    myform.MSHFlexGrid1.set_TextMatrix(row, col, Format(Rs("WEIGHT").Value, "#####0.0"))
                    col = col + 1
                End If
                myform.MSHFlexGrid1.set_TextMatrix(row, col, Format(OQTY, "#####0"))
                col = col + 1
                myform.MSHFlexGrid1.set_TextMatrix(row, col, Format(OAMT, "#####0.00"))
                col = col + 1
                If Weight = 1 Then
                    ' Weight columns multiply the per-unit WEIGHT by the quantity, e.g. 0.5 and
                    ' OQTY 40 give "20.0".
                    myform.MSHFlexGrid1.set_TextMatrix(row, col, Format(Rs("WEIGHT").Value * OQTY, "#####0.0"))
                    col = col + 1
                End If
                If CaseS = 1 Then
                    ' CaseConv receives the product's noofcase and the quantity, and its result
                    ' goes into the case column as it is.
                    myform.MSHFlexGrid1.set_TextMatrix(row, col, CaseConv(Rs("noofcase").Value, OQTY, 0))
                    col = col + 1
                End If
                If Rs1.RecordCount > 0 Then Rs1.MoveFirst()

                While Not Rs1.EOF
                    ' Types '1' to '3' are incoming and feed QTY1/AMT1; every other type is
                    ' outgoing and feeds QTY2/AMT2.
                    If Rs1.Fields("TYPE").Value = "1" Or Rs1.Fields("TYPE").Value = "2" Or Rs1.Fields("TYPE").Value = "3" Then

                        If Not IsDBNull(Rs1("QTY").Value) Then
                            myform.MSHFlexGrid1.set_TextMatrix(row, col, Format(Rs1("QTY").Value, "#########0"))
                            col = col + 1
                            myform.MSHFlexGrid1.set_TextMatrix(row, col, Format(Rs1("AMT").Value, "#######0.00"))
                            col = col + 1
                            If Weight = 1 Then
                                myform.MSHFlexGrid1.set_TextMatrix(row, col, Format(Rs("WEIGHT").Value * Rs1("QTY").Value, "#####0.0"))
                                col = col + 1
                            End If
                            If CaseS = 1 Then
                                myform.MSHFlexGrid1.set_TextMatrix(row, col, CaseConv(Rs("noofcase").Value, Rs1("QTY").Value, 0))
                                col = col + 1
                            End If
                            ' The running sums are updated after the group is written, so when the
                            ' TYPE '3' row arrives QTY1 already includes it before TOT IN is
                            ' written.
                            QTY1 = QTY1 + Rs1("QTY").Value
                            AMT1 = AMT1 + Rs1("amt").Value
                        Else
                            ' A Null sum still fills every column of its group with zeros, so the
                            ' groups that follow stay under their own headers.
                            myform.MSHFlexGrid1.set_TextMatrix(row, col, "0")
                            col = col + 1
                            myform.MSHFlexGrid1.set_TextMatrix(row, col, "0.00")
                            col = col + 1
                            If Weight = 1 Then
                                myform.MSHFlexGrid1.set_TextMatrix(row, col, "0.0")
                                col = col + 1
                            End If
                            If CaseS = 1 Then
                                myform.MSHFlexGrid1.set_TextMatrix(row, col, "0")
                                col = col + 1
                            End If
                        End If
                        ' '3' is the last incoming type only when DTYPE = 1, so TOT IN is written
                        ' only in that layout, which matches its headers.
                        If Rs1.Fields("TYPE").Value = "3" Then

                            myform.MSHFlexGrid1.set_TextMatrix(row, col, Format(QTY1, "######0"))
                            col = col + 1
                            myform.MSHFlexGrid1.set_TextMatrix(row, col, Format(AMT1, "######0.00"))
                            col = col + 1
                            If Weight = 1 Then
                                myform.MSHFlexGrid1.set_TextMatrix(row, col, Format(Rs("WEIGHT").Value * QTY1, "#####0.0"))
                                col = col + 1
                            End If
                            If CaseS = 1 Then
                                myform.MSHFlexGrid1.set_TextMatrix(row, col, CaseConv(Rs("noofcase").Value, QTY1, 0))
                                col = col + 1
                            End If
                        End If
                    Else
                        ' Outgoing groups use the same layout as incoming ones: qty, amt, then the
                        ' optional weight and case columns.
                        If Not IsDBNull(Rs1("QTY").Value) Then
                            myform.MSHFlexGrid1.set_TextMatrix(row, col, Format(Rs1("QTY").Value, "#########0"))
                            col = col + 1
                            myform.MSHFlexGrid1.set_TextMatrix(row, col, Format(Rs1("AMT").Value, "#######0.00"))
                            col = col + 1
                            If Weight = 1 Then
                                myform.MSHFlexGrid1.set_TextMatrix(row, col, Format(Rs("WEIGHT").Value * Rs1("QTY").Value, "#####0.0"))
                                col = col + 1
                            End If
                            If CaseS = 1 Then
                                myform.MSHFlexGrid1.set_TextMatrix(row, col, CaseConv(Rs("noofcase").Value, Rs1("QTY").Value, 0))
                                col = col + 1
                            End If
                            ' QTY2/AMT2 cover replace-out plus, with DTYPE = 1, sale,
                            ' transfer-out, sample and pack.
                            QTY2 = QTY2 + Rs1("QTY").Value
                            AMT2 = AMT2 + Rs1("amt").Value
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(row, col, "0")
                            col = col + 1
                            myform.MSHFlexGrid1.set_TextMatrix(row, col, "0.00")
                            col = col + 1
                            If Weight = 1 Then
                                myform.MSHFlexGrid1.set_TextMatrix(row, col, "0.0")
                                col = col + 1
                            End If
                            If CaseS = 1 Then
                                myform.MSHFlexGrid1.set_TextMatrix(row, col, "0")
                                col = col + 1
                            End If
                        End If
                        ' '9' is the last outgoing type only when DTYPE = 1, so T. OUT appears
                        ' only in that layout, like its headers.
                        If Rs1.Fields("TYPE").Value = "9" Then

                            myform.MSHFlexGrid1.set_TextMatrix(row, col, Format(QTY2, "######0"))
                            col = col + 1
                            myform.MSHFlexGrid1.set_TextMatrix(row, col, Format(AMT2, "######0.00"))
                            col = col + 1
                            If Weight = 1 Then
                                myform.MSHFlexGrid1.set_TextMatrix(row, col, Format(Rs("WEIGHT").Value * QTY2, "#####0.0"))
                                col = col + 1
                            End If
                            If CaseS = 1 Then
                                myform.MSHFlexGrid1.set_TextMatrix(row, col, CaseConv(Rs("noofcase").Value, QTY2, 0))
                                col = col + 1
                            End If
                        End If
                    End If
                    Rs1.MoveNext()
                End While
                ' Example: OQTY 40, QTY1 30 and QTY2 20 give a closing quantity of 50.
                Rst1_Qty = OQTY + QTY1 - QTY2
                Rst1_Amt = OAMT + AMT1 - AMT2
                myform.MSHFlexGrid1.set_TextMatrix(row, col, Format(Rst1_Qty, "######0"))
                col = col + 1
                myform.MSHFlexGrid1.set_TextMatrix(row, col, Format(Rst1_Amt, "######0.00"))
                col = col + 1
                If Weight = 1 Then
                    myform.MSHFlexGrid1.set_TextMatrix(row, col, Format(Rs("WEIGHT").Value * Rst1_Qty, "#####0.0"))
                    col = col + 1
                End If
                If CaseS = 1 Then
                    myform.MSHFlexGrid1.set_TextMatrix(row, col, CaseConv(Rs("noofcase").Value, Rst1_Qty, 0))
                    col = col + 1
                End If
            End If
            Rs1.Close()
            ' These sums are declared outside the loop and reset here so the next product starts
            ' from zero; OQTY and OAMT are reset instead inside the next opening query's result
            ' handling.
            QTY1 = 0
            AMT1 = 0
            Rst1_Qty = 0
            Rst1_Amt = 0
            QTY2 = 0
            AMT2 = 0
            Rs.MoveNext()
            ' A row is added for each product whether or not it was written, keeping row and the
            ' grid's row count in step.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            row = row + 1
        End While
        ' After N products row is N+1, an empty spare row; moving on to N+2 leaves that row blank
        ' and puts the totals below it, e.g. 5 products give data rows 1 to 5, blank row 6, totals
        ' in row 7.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        row = row + 1
        ' Totals start at the first opening column, skipping name, packing and the per-unit weight
        ' column.
        If Weight = 1 Then col = 3 Else col = 2
        ' row - 2 equals the number of products, e.g. "TOTAL-5" in row 7.
        myform.MSHFlexGrid1.set_TextMatrix(row, 0, "TOTAL-" & Val(row - 2))
        While col <= myform.MSHFlexGrid1.get_Cols - 1
            rw = 1

            ' Case columns get no total; they are recognised only by the header's last four
            ' characters.
            If Right(myform.MSHFlexGrid1.get_TextMatrix(0, col), 4) <> "CASE" Then

                ' Sums rows 1 to row - 1 by reading back the grid text with Val, which works
                ' because the number formats above use no thousands separators; blank rows add 0.
                ' Every total is formatted with two decimals, quantities included.
                While rw < row
                    myform.MSHFlexGrid1.set_TextMatrix(row, col, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(row, col)) + Val(myform.MSHFlexGrid1.get_TextMatrix(rw, col)), "#######0.00"))
                    rw = rw + 1
                End While
            End If
            col = col + 1
        End While
        ' One further empty row is left after the totals.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        row = row + 1
        ' State 1 means open, so the connection is closed only when it actually opened.
        If CNT.State = 1 Then CNT.Close()
    End Sub

End Class
