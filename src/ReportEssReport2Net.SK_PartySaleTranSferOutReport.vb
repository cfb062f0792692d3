' Fills a form's 15-column flex grid with a party-wise bill listing for a date range, from sale
' lines, transfer-out lines, or both combined into one query. It opens an ADO connection, builds
' the SQL from the report type, and walks the ordered recordset once. While walking, it writes
' party and invoice details on each invoice's first line and product figures on every line. It
' keeps running totals per invoice and for the whole report. It closes each invoice with a bold
' total row when that invoice has more than one line. It ends with a yellow grand-total row,
' closes the progress display and writes a user-log entry.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports System.Drawing.Printing

Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' myform must expose MSHFlexGrid1, Text and Label3. p_Dt1 and p_Dt2 are spliced between #
    ''' delimiters as date literals in the SQL, so they must already be in a form the database
    ''' accepts. cdt1 and cdt2 are used only for the progress caption, and LoginOperator only for
    ''' the user log.
    ''' </summary>
    Sub SK_PartySaleTranSferOutReport(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_Sl As Object, ByVal P_RTYPE As String, ByVal LoginOperator As String)
        ' Any statement that raises an error is skipped, and execution goes on with the next one,
        ' so the method never throws to its caller.
        On Error Resume Next
        Dim mclsErr As New clsPmsErrorLog
        Dim mCnt As New ADODB.Connection
        ' The connection opened here serves the one query and is closed either on cancel or at the
        ' end of the method.
        mCnt.Open(constring)
        Dim mI As Int32, mK As Int32 = Nothing, mJ As Int32 = Nothing, mLineNo As Int32
        Dim mSql As String, mSql1 As String, mSql2 As String, mIStr As String, mRecCnt As Int32
        Dim tQty As Double, tAmt As Double, tInvno As String, tType As String, tInitials As String = Nothing, tPInvno As String
        Dim tAmt1 As Double, Input1 As String, tcno As String
        Dim tcashdisc As Double, tAdd1 As String, tAdd2 As String, tfrieght As Double, troundedoff As Double, tv As Double, tgross As Double, tPInitials1 As String
        Dim tfrieghttotal As Double, tcashdisctotal As Double, troundofftotal As Double, ttax As Double, tnettotal As Double, ttaxtotal As Double, grosstotal As Double, netgrandtotal As Double
        Dim tdiscount As Double, trate As Double, tqty2 As Double, ttotqty As Double, ttotamt As Double, tfamt As Double

        Dim rSale As New ADODB.Recordset
        Dim rTout As New ADODB.Recordset
        Dim rMsum As New ADODB.Recordset
        Dim rMsum1 As New ADODB.Recordset

        With myform
            ' Setting Rows to 1 clears earlier output and leaves only the header row. Every later
            ' row is added by reading Rows into mK and then setting Rows to mK + 1, so mK always
            ' indexes the row just added.
            .MSHFlexGrid1.Rows = 1
            .MSHFlexGrid1.set_Cols(15)
            .MSHFlexGrid1.set_ColWidth(0, 3000)
            .MSHFlexGrid1.set_ColWidth(1, 3000)
            .MSHFlexGrid1.set_ColWidth(2, 2000)
            .MSHFlexGrid1.set_ColWidth(3, 1800)
            .MSHFlexGrid1.set_ColWidth(4, 1200)
            .MSHFlexGrid1.set_ColWidth(5, 3000)
            .MSHFlexGrid1.set_ColWidth(6, 1000)
            .MSHFlexGrid1.set_ColWidth(7, 1200)
            .MSHFlexGrid1.set_ColWidth(8, 1500)
            .MSHFlexGrid1.set_ColWidth(9, 1500)
            .MSHFlexGrid1.set_ColWidth(10, 1500)
            .MSHFlexGrid1.set_ColWidth(11, 1500)
            .MSHFlexGrid1.set_ColWidth(12, 1500)
            .MSHFlexGrid1.set_ColWidth(13, 1500)
            .MSHFlexGrid1.set_ColWidth(14, 1500)

            ' Columns 0 to 4 hold invoice-level data shown once per invoice. Columns 5 to 10 hold
            ' per-line figures. Columns 11 to 14 hold invoice-level charges that appear only on an
            ' invoice's total row, or on its single line.
            .MSHFlexGrid1.set_TextMatrix(0, 0, "PARTY NAME")
            .MSHFlexGrid1.set_TextMatrix(0, 1, "ADDRESS")
            .MSHFlexGrid1.set_TextMatrix(0, 2, "TIN NO")
            .MSHFlexGrid1.set_TextMatrix(0, 3, "INVNO")
            .MSHFlexGrid1.set_TextMatrix(0, 4, "INVDATE")
            .MSHFlexGrid1.set_TextMatrix(0, 5, "PRODUCT")
            .MSHFlexGrid1.set_TextMatrix(0, 6, "PNO")
            .MSHFlexGrid1.set_TextMatrix(0, 7, "QTY")
            .MSHFlexGrid1.set_TextMatrix(0, 8, "AMT")
            .MSHFlexGrid1.set_TextMatrix(0, 9, "TAX AMT")
            .MSHFlexGrid1.set_TextMatrix(0, 10, "NET TOTAL")
            .MSHFlexGrid1.set_TextMatrix(0, 11, "CASH DISC")
            .MSHFlexGrid1.set_TextMatrix(0, 12, "FRIEGHT")
            .MSHFlexGrid1.set_TextMatrix(0, 13, "ROUNDED OFF)")
            .MSHFlexGrid1.set_TextMatrix(0, 14, "GROSS")

            ' The text columns 0 to 6 get alignment 1, and the numeric columns 7 to 14 get
            ' alignment 7. The same value is set for both the data cells and the fixed header
            ' cells.
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(0, 1)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(1, 1)
            .MSHFlexGrid1.set_ColAlignment(2, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(2, 1)
            .MSHFlexGrid1.set_ColAlignment(3, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(3, 1)
            .MSHFlexGrid1.set_ColAlignment(4, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(4, 1)
            .MSHFlexGrid1.set_ColAlignment(5, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(5, 1)
            .MSHFlexGrid1.set_ColAlignment(6, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(6, 1)
            .MSHFlexGrid1.set_ColAlignment(7, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(7, 7)
            .MSHFlexGrid1.set_ColAlignment(8, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(8, 7)
            .MSHFlexGrid1.set_ColAlignment(9, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(9, 7)
            .MSHFlexGrid1.set_ColAlignment(10, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(10, 7)
            .MSHFlexGrid1.set_ColAlignment(11, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(11, 7)
            .MSHFlexGrid1.set_ColAlignment(12, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(12, 7)
            .MSHFlexGrid1.set_ColAlignment(13, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(13, 7)
            .MSHFlexGrid1.set_ColAlignment(14, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(14, 7)

            ' The report type is matched exactly and case-sensitively against "Sale",
            ' "Transferout" and "Both".
            If P_RTYPE = "Sale" Then
                ' Each row is one invoice line joined to its invoice header, product and party.
                ' Header fields such as cash discount, freight, round-off and gross therefore
                ' repeat on every line of the same invoice. Ordering by date and then invoice
                ' number keeps each invoice's lines together, which the grouping loop below
                ' depends on.
                mSql1 = "Select Party.pname As Party , Party.Address1 As Add1,Party.Address2 As Add2,Party.bstno As tinno , Sale.Invno As Invno,Sale.Type As Type ,Sale.Invdate As Invdate,Product.Pname As Product,Product.Pno1 As Pno,Saledetail.Quantity As Qty,Saledetail.rate As Rate ," & _
                    " Saledetail.discount As discount, Saledetail.Tax As Tax , Sale.Cashdiscount As Cdisc , Sale.Frieght As Frieght , Sale.Roundedoff As Roundedoff , Sale.Gross As Gross From Sale,Saledetail,Product,Party" & _
                    " Where Sale.Invno = Saledetail.Invno And Sale.Pcode = Party.Pcode And Saledetail.Pno1 = Product.Pno1 And Sale.Invdate between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & _
                    " Order By Sale.Invdate, sale.invno"
            ElseIf P_RTYPE = "Transferout" Then
                ' This query is the same as the sale query, read from the transfer-out tables. The
                ' column aliases are identical, so the loop reads either result the same way.
                mSql1 = "Select Party.pname As Party , Party.Address1 As Add1,Party.Address2 As Add2,Party.bstno As tinno, Transferout.Invno As Invno ,Transferout.Type As Type,Transferout.Invdate As Invdate,Product.Pname As Product,Product.Pno1 As Pno,Transferoutdetail.Quantity As Qty,Transferoutdetail.rate As Rate ," & _
                     " Transferoutdetail.discount As discount, Transferoutdetail.Tax As Tax , Transferout.Cashdiscount As Cdisc , Transferout.Frieght As Frieght , Transferout.Roundedoff As Roundedoff , Transferout.Gross As Gross From Transferout,Transferoutdetail,Product,Party" & _
                     " Where Transferout.Invno = Transferoutdetail.Invno And Transferout.Pcode = Party.Pcode And Transferoutdetail.Pno1 = Product.Pno1 And Transferout.Invdate between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & _
                     " Order By Transferout.Invdate, Transferout.Invno"
            ElseIf P_RTYPE = "Both" Then
                ' The two halves are built without their own Order By, so they can be joined into
                ' one union below.
                mSql = "Select Party.pname As Party , Party.Address1 As Add1,Party.Address2 As Add2,Party.bstno As tinno , Sale.Invno As Invno ,Sale.Type As Type ,Sale.Invdate As Invdate,Product.Pname As Product,Product.Pno1 As Pno,Saledetail.Quantity As Qty,Saledetail.rate As Rate ," & _
                            " Saledetail.discount As discount, Saledetail.Tax As Tax ,Sale.Cashdiscount As Cdisc , Sale.Frieght As Frieght , Sale.Roundedoff As Roundedoff , Sale.Gross As Gross From Sale,Saledetail,Product,Party" & _
                            " Where Sale.Invno = Saledetail.Invno And Sale.Pcode = Party.Pcode And Saledetail.Pno1 = Product.Pno1 And Sale.Invdate between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                ' The aliases must match the sale half column for column, in name and order, for
                ' the union to line up.
                mSql2 = "Select Party.pname As Party , Party.Address1 As Add1,Party.Address2 As Add2,Party.bstno As tinno, Transferout.Invno As Invno ,Transferout.Type As Type ,Transferout.Invdate As Invdate,Product.Pname As Product,Product.Pno1 As Pno,Transferoutdetail.Quantity As Qty,Transferoutdetail.rate As Rate ," & _
                        " Transferoutdetail.discount As discount, Transferoutdetail.Tax As Tax ,Transferout.Cashdiscount As Cdisc , Transferout.Frieght As Frieght , Transferout.Roundedoff As Roundedoff , Transferout.Gross As Gross From Transferout,Transferoutdetail,Product,Party" & _
                        " Where Transferout.Invno = Transferoutdetail.Invno And Transferout.Pcode = Party.Pcode And Transferoutdetail.Pno1 = Product.Pno1 And Transferout.Invdate between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                ' The closing Order By applies to the whole union and names the shared aliases,
                ' because a Union can carry only one Order By. Union All keeps every line, so two
                ' like lines of one invoice both count.
                mSql1 = mSql & " Union All " & mSql2 & " Order By Invdate, invno"
            End If
            If Not rSale Is Nothing Then
                rSale = Nothing
            End If
            ' A fresh recordset is created for each run, so the Open below never acts on one left
            ' from earlier.
            rSale = New ADODB.Recordset
            ' Cursor type 3 is a static cursor, which makes RecordCount and AbsolutePosition
            ' available in the next steps.
            rSale.Open(mSql1, mCnt, 3)
            mRecCnt = rSale.RecordCount
            ' With no rows, the loop and the invoice-total logic are skipped. The grid then keeps
            ' only its header, plus the empty row added near the end.
            If mRecCnt > 0 Then
                tQty = 0
                tAmt = 0
                ttax = 0
                tnettotal = 0
                tv = 0

                ' tInitials holds the Type-Invno key of the previous line. When a line's key
                ' differs from it, the previous invoice ends and a new one begins.
                Do While rSale.EOF = False
                    ' AbsolutePosition is 1 only on the first record. That is where the progress
                    ' display is opened, and its handle mI is kept for the status checks and the
                    ' close call.
                    mLineNo = rSale.AbsolutePosition
                    mIStr = "Party Wise Bill Detail From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")
                    If Val(mLineNo) = 1 Then
                        mI = pmsSetProcess("Please Wait !!! Preparing Report.....", mIStr)
                    Else
                        ' A True status closes the recordset, the connection and the progress
                        ' display and ends the method. The grid keeps the rows built so far.
                        If pmsProcessStatus(mI, "") = True Then
                            rSale.Close()
                            mCnt.Close()
                            pmsCloseProcess(mI)
                            Exit Sub
                        End If
                    End If
                    Input1 = "Gathering Information....."
                    ' A new grid row is appended for every recordset line, before the grouping
                    ' decision below.
                    mK = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = mK + 1
                    ' If Invno or Type is null, the value from the previous line is kept. Such a
                    ' line then joins the previous invoice's key.
                    If IsDBNull(rSale.Fields("Invno").Value) = False Then tInvno = rSale.Fields("Invno").Value
                    If IsDBNull(rSale.Fields("Type").Value) = False Then tType = rSale.Fields("Type").Value
                    ' Example: Type "S" and Invno 101 give the key "S-101", which is compared with
                    ' the key saved at the end of the previous pass.
                    tPInvno = tType & "-" & tInvno
                    If tPInvno <> tInitials Then
                        ' tv counts the lines of the invoice just ended. When it has more than one
                        ' line, the row just appended becomes its bold INV TOTAL row. The row is
                        ' filled with the invoice sums and with the header charges read from its
                        ' first line. Another row is then appended for the new invoice's first
                        ' line.
                        If Val(tv) > 1 Then
                            myform.MSHFlexGrid1.row = mK
                            myform.MSHFlexGrid1.col = 2
                            myform.MSHFlexGrid1.cellfontbold = True
                            myform.MSHFlexGrid1.set_TextMatrix(mK, 2, "INV TOTAL : ")
                            myform.MSHFlexGrid1.row = mK
                            myform.MSHFlexGrid1.col = 7
                            myform.MSHFlexGrid1.cellfontbold = True
                            myform.MSHFlexGrid1.set_TextMatrix(mK, 7, tQty)
                            myform.MSHFlexGrid1.row = mK
                            myform.MSHFlexGrid1.col = 8
                            myform.MSHFlexGrid1.cellfontbold = True
                            myform.MSHFlexGrid1.set_TextMatrix(mK, 8, VB.Format(Val(tAmt), "########0.00"))
                            myform.MSHFlexGrid1.row = mK
                            myform.MSHFlexGrid1.col = 9
                            myform.MSHFlexGrid1.cellfontbold = True
                            myform.MSHFlexGrid1.set_TextMatrix(mK, 9, VB.Format(Val(ttax), "########0.00"))
                            myform.MSHFlexGrid1.row = mK
                            myform.MSHFlexGrid1.col = 10
                            myform.MSHFlexGrid1.cellfontbold = True
                            myform.MSHFlexGrid1.set_TextMatrix(mK, 10, VB.Format(Val(tnettotal), "########0.00"))
                            myform.MSHFlexGrid1.row = mK
                            myform.MSHFlexGrid1.col = 11
                            myform.MSHFlexGrid1.cellfontbold = True
                            myform.MSHFlexGrid1.set_TextMatrix(mK, 11, VB.Format(Val(tcashdisc), "########0.00"))
                            myform.MSHFlexGrid1.row = mK
                            myform.MSHFlexGrid1.col = 12
                            myform.MSHFlexGrid1.cellfontbold = True
                            myform.MSHFlexGrid1.set_TextMatrix(mK, 12, VB.Format(Val(tfrieght), "########0.00"))
                            myform.MSHFlexGrid1.row = mK
                            myform.MSHFlexGrid1.col = 13
                            myform.MSHFlexGrid1.cellfontbold = True
                            myform.MSHFlexGrid1.set_TextMatrix(mK, 13, VB.Format(Val(troundedoff), "########0.00"))
                            myform.MSHFlexGrid1.row = mK
                            myform.MSHFlexGrid1.col = 14
                            myform.MSHFlexGrid1.cellfontbold = True
                            myform.MSHFlexGrid1.set_TextMatrix(mK, 14, VB.Format(Val(tgross), "########0.00"))
                            ' mK moves to the newly appended row, so the new invoice's details
                            ' land below the total row.
                            mK = myform.MSHFlexGrid1.Rows()
                            myform.MSHFlexGrid1.Rows = mK + 1
                        ElseIf Val(tv) > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(mK - 1, 11, VB.Format(Val(tcashdisc), "########0.00"))
                            myform.MSHFlexGrid1.set_TextMatrix(mK - 1, 12, VB.Format(Val(tfrieght), "########0.00"))
                            myform.MSHFlexGrid1.set_TextMatrix(mK - 1, 13, VB.Format(Val(troundedoff), "########0.00"))
                            myform.MSHFlexGrid1.set_TextMatrix(mK - 1, 14, VB.Format(Val(tgross), "########0.00"))
                        End If
                        ' Party, address, tax number, invoice key and date are written only on an
                        ' invoice's first line. Later lines of the same invoice show product
                        ' figures only.
                        myform.MSHFlexGrid1.set_TextMatrix(mK, 0, rSale.Fields("Party").Value)
                        If IsDBNull(rSale.Fields("Add1").Value) = False Then tAdd1 = rSale.Fields("Add1").Value
                        If IsDBNull(rSale.Fields("Add2").Value) = False Then tAdd2 = rSale.Fields("Add2").Value
                        ' Both address lines are trimmed and joined with ", ".
                        tPInitials1 = LTrim(RTrim(tAdd1)) & ", " & LTrim(RTrim(tAdd2))
                        myform.MSHFlexGrid1.set_TextMatrix(mK, 1, tPInitials1)
                        If IsDBNull(rSale.Fields("tinno").Value) = False Then tcno = rSale.Fields("tinno").Value
                        If IsDBNull(tcno) = True Then
                            myform.MSHFlexGrid1.set_TextMatrix(mK, 2, rSale.Fields("tinno").Value)
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(mK, 2, rSale.Fields("tinno").Value)
                        End If
                        myform.MSHFlexGrid1.set_TextMatrix(mK, 3, tType & "-" & tInvno)
                        myform.MSHFlexGrid1.set_TextMatrix(mK, 4, VB.Format(rSale.Fields("Invdate").Value, "dd/MM/yy"))
                        ' Header charges are read once per invoice, from its first line, and added
                        ' to the grand totals here. They repeat on every line of the invoice, so
                        ' adding them per line would count them more than once.
                        tcashdisc = IIf(IsDBNull(rSale.Fields("Cdisc").Value), 0, rSale.Fields("Cdisc").Value)
                        tcashdisctotal = Val(tcashdisctotal) + Val(tcashdisc)
                        tfrieght = IIf(IsDBNull(rSale.Fields("Frieght").Value), 0, rSale.Fields("Frieght").Value)
                        tfrieghttotal = Val(tfrieghttotal) + Val(tfrieght)
                        troundedoff = IIf(IsDBNull(rSale.Fields("Roundedoff").Value), 0, rSale.Fields("Roundedoff").Value)
                        troundofftotal = Val(troundofftotal) + Val(troundedoff)
                        tgross = IIf(IsDBNull(rSale.Fields("Gross").Value), 0, rSale.Fields("Gross").Value)
                        grosstotal = Val(grosstotal) + Val(tgross)
                        ' The per-invoice sums and the line count are reset so the new invoice
                        ' starts from zero. The current line is then added to them below.
                        tQty = 0
                        tAmt = 0
                        ttax = 0
                        tnettotal = 0
                        tv = 0
                        ' mJ counts invoices. The grand-total row is drawn only when there is more
                        ' than one invoice.
                        mJ = Val(mJ) + 1
                    End If
                    If IsDBNull(rSale.Fields("Invno").Value) = False Then tInvno = rSale.Fields("Invno").Value
                    If IsDBNull(rSale.Fields("Type").Value) = False Then tType = rSale.Fields("Type").Value
                    ' The current key is saved for comparison with the next line.
                    tInitials = tType & "-" & tInvno
                    ' Every line, first or not, writes its product, product number and quantity
                    ' into the current row.
                    myform.MSHFlexGrid1.set_TextMatrix(mK, 5, rSale.Fields("Product").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(mK, 6, rSale.Fields("Pno").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(mK, 7, rSale.Fields("Qty").Value)
                    ' Both the invoice quantity sum and the report quantity sum are taken from the
                    ' cell text just written, through Val.
                    tQty = Val(tQty) + Val(myform.MSHFlexGrid1.get_TextMatrix(mK, 7))
                    ttotqty = Val(ttotqty) + Val(myform.MSHFlexGrid1.get_TextMatrix(mK, 7))
                    tqty2 = rSale.Fields("Qty").Value
                    trate = rSale.Fields("Rate").Value
                    ' The line amount is quantity times rate, less the line discount. Example: 3 ×
                    ' 12.5 = 37.5, and 37.5 − 2.5 = 35, shown as 35.00.
                    tAmt1 = Val(tqty2) * Val(trate)
                    tdiscount = rSale.Fields("discount").Value
                    tfamt = Val(tAmt1) - Val(tdiscount)
                    myform.MSHFlexGrid1.set_TextMatrix(mK, 8, VB.Format(Val(tfamt), "########0.00"))
                    ' The amount sums add the cell's two-decimal text, not the unrounded value, so
                    ' the totals agree with the figures displayed.
                    tAmt = Val(tAmt) + Val(myform.MSHFlexGrid1.get_TextMatrix(mK, 8))
                    ttotamt = Val(ttotamt) + Val(myform.MSHFlexGrid1.get_TextMatrix(mK, 8))
                    ' Tax is taken from the field as stored, formatted to two decimals, and summed
                    ' the same way as the amount.
                    myform.MSHFlexGrid1.set_TextMatrix(mK, 9, VB.Format(rSale.Fields("tax").Value, "########0.00"))
                    ttax = Val(ttax) + Val(myform.MSHFlexGrid1.get_TextMatrix(mK, 9))
                    ttaxtotal = Val(ttaxtotal) + Val(myform.MSHFlexGrid1.get_TextMatrix(mK, 9))
                    ' The line net is amount plus tax from the two cells, written first and then
                    ' reformatted to two decimals. Example: 35.00 + 1.75 gives 36.75.
                    myform.MSHFlexGrid1.set_TextMatrix(mK, 10, Val(myform.MSHFlexGrid1.get_TextMatrix(mK, 8)) + Val(myform.MSHFlexGrid1.get_TextMatrix(mK, 9)))
                    myform.MSHFlexGrid1.set_TextMatrix(mK, 10, VB.Format(Val(myform.MSHFlexGrid1.get_TextMatrix(mK, 10)), "########0.00"))
                    ' The invoice net and the report net sum both add the formatted net text.
                    tnettotal = Val(tnettotal) + Val(myform.MSHFlexGrid1.get_TextMatrix(mK, 10))
                    netgrandtotal = Val(netgrandtotal) + Val(myform.MSHFlexGrid1.get_TextMatrix(mK, 10))
                    ' tv counts this line toward the current invoice. After the loop, it still
                    ' holds the last invoice's line count.
                    tv = Val(tv) + 1
                    rSale.MoveNext()
                Loop
                ' The last invoice has no following key change to close it, so the same
                ' total-or-single-line choice is repeated here.
                If Val(tv) > 1 Then
                    ' A row is appended for the last invoice's total, below its final line.
                    mK = myform.MSHFlexGrid1.Rows()
                    myform.MSHFlexGrid1.Rows = mK + 1
                    myform.MSHFlexGrid1.row = mK
                    myform.MSHFlexGrid1.col = 2
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(mK, 2, "INV TOTAL : ")
                    myform.MSHFlexGrid1.row = mK
                    myform.MSHFlexGrid1.col = 7
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(mK, 7, tQty)
                    myform.MSHFlexGrid1.row = mK
                    myform.MSHFlexGrid1.col = 8
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(mK, 8, VB.Format(Val(tAmt), "########0.00"))
                    myform.MSHFlexGrid1.row = mK
                    myform.MSHFlexGrid1.col = 9
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(mK, 9, VB.Format(Val(ttax), "########0.00"))
                    myform.MSHFlexGrid1.row = mK
                    myform.MSHFlexGrid1.col = 10
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(mK, 10, VB.Format(Val(tnettotal), "########0.00"))
                    myform.MSHFlexGrid1.row = mK
                    myform.MSHFlexGrid1.col = 11
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(mK, 11, VB.Format(Val(tcashdisc), "########0.00"))
                    myform.MSHFlexGrid1.row = mK
                    myform.MSHFlexGrid1.col = 12
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(mK, 12, VB.Format(Val(tfrieght), "########0.00"))
                    myform.MSHFlexGrid1.row = mK
                    myform.MSHFlexGrid1.col = 13
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(mK, 13, VB.Format(Val(troundedoff), "########0.00"))
                    myform.MSHFlexGrid1.row = mK
                    myform.MSHFlexGrid1.col = 14
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(mK, 14, VB.Format(Val(tgross), "########0.00"))

                ElseIf Val(tv) > 0 Then
                    ' No row was appended after the last line, so for a single-line last invoice
                    ' the charges go into row mK itself, not mK - 1. These cells are also set
                    ' bold.
                    myform.MSHFlexGrid1.row = mK
                    myform.MSHFlexGrid1.col = 11
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(mK, 11, VB.Format(Val(tcashdisc), "########0.00"))
                    myform.MSHFlexGrid1.row = mK
                    myform.MSHFlexGrid1.col = 12
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(mK, 12, VB.Format(Val(tfrieght), "########0.00"))
                    myform.MSHFlexGrid1.row = mK
                    myform.MSHFlexGrid1.col = 13
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(mK, 13, VB.Format(Val(troundedoff), "########0.00"))
                    myform.MSHFlexGrid1.row = mK
                    myform.MSHFlexGrid1.col = 14
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(mK, 14, VB.Format(Val(tgross), "########0.00"))
                End If
                ' An empty row is appended to separate the invoice rows from the grand total.
                mK = myform.MSHFlexGrid1.Rows()
                myform.MSHFlexGrid1.Rows = mK + 1
            End If
            ' The recordset is closed only if it is still open (State 1) before it is released.
            If Not IsNothing(rSale) Then
                If rSale.State = 1 Then rSale.Close()
                rSale = Nothing
            End If
            ' Example: invoices S-101 with two lines and S-102 with one produce, in order, two
            ' line rows, an INV TOTAL row, the S-102 line, a blank row, then this grand-total row.
            ' The line sums cover quantity, amount, tax and net. The per-invoice sums cover cash
            ' discount, freight, round-off and gross.
            If Val(mJ) > 1 Then
                mK = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = mK + 1
                myform.MSHFlexGrid1.Row = mK
                myform.MSHFlexGrid1.Col = 2
                ' Each grand-total cell is selected first, so CellBackColor applies to that one
                ' cell only.
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(mK, 2, "GRAND TOTAL : ")
                myform.MSHFlexGrid1.Row = mK
                myform.MSHFlexGrid1.Col = 7
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(mK, 7, ttotqty)
                myform.MSHFlexGrid1.Row = mK
                myform.MSHFlexGrid1.Col = 8
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(mK, 8, VB.Format(Val(ttotamt), "########0.00"))

                myform.MSHFlexGrid1.Row = mK
                myform.MSHFlexGrid1.Col = 9
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(mK, 9, VB.Format(Val(ttaxtotal), "########0.00"))
                myform.MSHFlexGrid1.Row = mK
                myform.MSHFlexGrid1.Col = 10
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(mK, 10, VB.Format(Val(netgrandtotal), "########0.00"))
                myform.MSHFlexGrid1.Row = mK
                myform.MSHFlexGrid1.Col = 11
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(mK, 11, VB.Format(Val(tcashdisctotal), "########0.00"))
                myform.MSHFlexGrid1.Row = mK
                myform.MSHFlexGrid1.Col = 12
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(mK, 12, VB.Format(Val(tfrieghttotal), "########0.00"))
                myform.MSHFlexGrid1.Row = mK
                myform.MSHFlexGrid1.Col = 13
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(mK, 13, VB.Format(Val(troundofftotal), "########0.00"))
                myform.MSHFlexGrid1.Row = mK
                myform.MSHFlexGrid1.Col = 14
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(mK, 14, VB.Format(Val(grosstotal), "########0.00"))

            End If
            ' One more empty row is appended after all content. The grid then always has at least
            ' two rows when the header is fixed.
            mK = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = mK + 1
            If myform.MSHFlexGrid1.Rows > 1 Then
                ' FixedRows 1 keeps row 0 as the fixed column-header row.
                myform.MSHFlexGrid1.FixedRows = 1
            Else
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                myform.MSHFlexGrid1.FixedRows = 1
            End If

            ' The progress display opened on the first record is closed here on normal completion.
            ' The cancel path closes it separately.
            pmsCloseProcess(mI)
            ' The log entry records the form's caption, at most 200 characters of Label3's text,
            ' and the operator, using the same connection string.
            WriteUserlog(myform.Text, VB.Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        End With

        ' The connection is closed and the recordset variables are released, then a garbage
        ' collection is forced to free the ADO objects.
        mCnt.Close()
        rSale = Nothing
        rTout = Nothing
        rMsum = Nothing
        rMsum1 = Nothing
        GC.Collect()
    End Sub
End Class
