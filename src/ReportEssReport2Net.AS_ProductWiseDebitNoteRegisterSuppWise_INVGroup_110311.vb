' Fills MSHFlexGrid1 on myform with a supplier-by-supplier debit note register for the period from
' ReportFromDate to EndDate. Selections come from the grids and check box on SK_FrmCusparty:
' ticked rows supply the supplier codes, the pno1 values and the status codes that filter the
' queries, and every row is used when none is ticked. For each supplier code, one ADO query over a
' shared connection combines debit note lines with purchase return and transfer-in return lines
' when those are asked for, ordered by status so the rows arrive grouped. A single pass over each
' result writes a supplier header, a label and optional subtotal per status group, one row per
' line, and a company total. Running sums at three levels feed a grand total row at the end.
Partial Public Class ReportEssReport2Net

    Public Sub AS_ProductWiseDebitNoteRegisterSuppWise_INVGroup_110311(ByVal myform As Object, ByVal constring As String, Optional ByVal PurRet As Boolean = False, Optional ByVal tinret As Boolean = False, Optional ByVal Simple As Boolean = True, Optional ByVal pmsUseFastMode As Boolean = False)
        ' When a statement fails it is skipped and execution moves on to the next one, so the
        ' routine returns normally even if a query or a field read fails.
        On Error Resume Next
        Dim inti As Object
        Dim objerrorlog As New clsPmsErrorLog
        ' One connection serves every per-supplier query and is closed both on the early exit and
        ' at the end.
        Dim cnn As New ADODB.Connection
        cnn.Open(constring)
        Dim fg As Double
        Dim cnt As Integer
        Dim strsupp As String
        Dim strprod As String
        Dim ImpP4 As String
        Dim ImpP5 As String
        Dim ImpP9 As String
        Dim ImpP10 As String
        Dim ImpP6 As String
        Dim ImpP7 As String
        Dim ImpP8 As String
        Dim flag As Integer
        Dim selectsql As String
        Dim selectsql1 As String
        Dim selectsql2 As String
        Dim strstatus As String
        Dim StrTranType As String
        Dim StrStatusPre As String
        Dim strres As String
        Dim strsql1 As String
        Dim strsql2 As String
        Dim strsql3 As String

        Dim TotalQty As Double
        Dim TotalFree As Double
        Dim TotalAmt As Double
        Dim TotalAmtDiff As Double
        Dim TotalTax As Double
        Dim CompTotal As Double
        Dim CompTotalQty As Double
        Dim CompTotalFree As Double
        Dim CompTotalAmt As Double
        Dim CompTotalAmtDiff As Double
        Dim CompTotalTax As Double
        Dim GTotalQty As Double
        Dim GTotalFree As Double
        Dim GTotalAmt As Double
        Dim GTotalAmtDiff As Double
        Dim GTotalTax As Double
        Dim DiffAmt As Double
        Dim supvar As Integer
        Dim strsuppname As String
        Dim strinvoiceno As String

        Dim arrsuppname() As String
        Dim arrpno() As String
        Dim strsqlbatch As String
        Dim StrInvNoPre As String
        Dim StrInvDate As String
        Dim bar As Integer
        Dim RepName As String
        ' A fresh recordset replaces this one before each supplier's query opens, and it is
        ' released after the supplier loop.
        Dim rsrecset As New ADODB.Recordset

        ' flag is not assigned before this test, so it holds its default of zero: the form is
        ' shown here and the progress window below is created.
        If flag = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        myform.Text = "Company Wise / Supplier Wise Debit Note Register"

        ' Label3's font is rebuilt with the same name and size but bold, because a Font's style
        ' cannot be changed in place.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        ' This caption is also what gets written to the user log later, cut to 200 characters.
        myform.Label3.Text = "Supplier Wise Debit Note Register (Grouped By Invoice) From : " + Format(ReportFromDate, "dd/MM/yy") + " To " + Format(EndDate, "dd/MM/yy")

        With myform
            ImpP9 = ""
            ImpP10 = ""
            ImpP6 = ""
            ImpP4 = ""
            fg = 0
            ' A row of MSHFlexGrid1 counts as chosen when column 1 holds 1, and scanning starts at
            ' row 1 because row 0 is the header. Column 3 values are joined with ":" so each one
            ' can be split back out as a separate supplier code with its own query.
            For inti = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(inti, 1) = 1 Then
                    If strsupp = "" Then
                        strsupp = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(inti, 3)
                    Else
                        strsupp = strsupp & ":" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(inti, 3)
                    End If
                    fg = 1
                End If
            Next
            ' fg stays 0 when nothing was ticked, and then every row is taken, so an empty
            ' selection means all suppliers.
            If fg = 0 Then
                For inti = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If strsupp = "" Then
                        strsupp = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(inti, 3)
                    Else
                        strsupp = strsupp & ":" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(inti, 3)
                    End If
                Next inti
            End If
            fg = 0
            ' Column 2 of the same grid is gathered with the same tick-or-all rule, with each
            ' value wrapped in single quotes and separated by commas.
            For inti = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(inti, 1) = 1 Then
                    If strprod = "" Then
                        strprod = "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(inti, 2) & "'"
                    Else
                        strprod = strprod & ",'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(inti, 2) & "'"
                    End If
                    fg = 1
                End If
            Next
            If fg = 0 Then
                For inti = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If strprod = "" Then
                        strprod = "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(inti, 2) & "'"
                    Else
                        strprod = strprod & ",'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(inti, 2) & "'"
                    End If
                Next inti
            End If
            fg = 0
            ' MSHFlexGrid2 column 3 is gathered with the same tick-or-all rule, and here the
            ' result only feeds the early-exit test below.
            For inti = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(inti, 1) = 1 Then
                    If strsuppname = "" Then
                        strsuppname = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(inti, 3)
                    Else
                        strsuppname = strsuppname & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(inti, 3)
                    End If
                    fg = 1
                End If
            Next
            If fg = 0 Then
                For inti = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If strsuppname = "" Then
                        strsuppname = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(inti, 3)
                    Else
                        strsuppname = strsuppname & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(inti, 3)
                    End If
                Next inti
            End If
            fg = 0

            For inti = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(inti, 1) = 1 Then
                    If strinvoiceno = "" Then
                        strinvoiceno = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(inti, 2) & "'"
                    Else
                        strinvoiceno = strinvoiceno & ",'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(inti, 2) & "'"
                    End If
                    fg = 1
                End If
            Next
            If fg = 0 Then
                For inti = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If strinvoiceno = "" Then
                        strinvoiceno = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(inti, 2) & "'"
                    Else
                        strinvoiceno = strinvoiceno & ",'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(inti, 2) & "'"
                    End If
                Next inti
            End If

            ' When either selection grid has no data rows, or its column 3 is blank, there is
            ' nothing to query. The connection is then closed and the routine returns before the
            ' result grid is changed.
            If strsupp = "" Or strsuppname = "" Then
                cnn.Close()
                Exit Sub
            End If

            'Debit Note
            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
                ' Rows 1 to 3 of MSHFlexGrid3 each switch on one status code: F, B and E. The
                ' grouping loop later labels these purchase return, breakage and expired.
                ImpP9 = "F"
            Else
                ImpP9 = ""
            End If

            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
                ImpP10 = "B"
            Else
                ImpP10 = ""
            End If

            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(3, 1) = 1 Then
                ImpP6 = "E"
            Else
                ImpP6 = ""
            End If

            ' Check1 selects the price-difference status P, and when it is ticked it overrides the
            ' three codes above.
            If SK_FrmCusparty.Check1.Checked Then
                ImpP4 = "P"
            Else
                ImpP4 = ""
            End If
            ImpP7 = ""
            ImpP5 = ""

            fg = 0
            For inti = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(inti, 1) = 1 Then

                    If ImpP7 = "" Then

                        ImpP7 = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(inti, 3)
                    Else
                        ImpP7 = ImpP7 & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(inti, 3)
                    End If
                    fg = 1
                End If
            Next
            If fg = 0 Then
                For inti = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If ImpP7 = "" Then
                        ImpP7 = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(inti, 3)
                    Else
                        ImpP7 = ImpP7 & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(inti, 3)
                    End If

                Next inti
            End If

            ' ImpP5 is built from MSHFlexGrid2 column 3 with the tick-or-all rule. It is placed
            ' unquoted inside the pno1 IN list of every query, so its values must already be valid
            ' SQL literals for that column.
            fg = 0
            For inti = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(inti, 1) = 1 Then
                    If ImpP5 = "" Then
                        ImpP5 = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(inti, 3)
                    Else
                        ImpP5 = ImpP5 & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(inti, 3)
                    End If
                    fg = 1
                End If
            Next
            If fg = 0 Then
                For inti = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If ImpP5 = "" Then
                        ImpP5 = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(inti, 3)
                    Else
                        ImpP5 = ImpP5 & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(inti, 3)
                    End If
                Next inti
            End If

            ImpP8 = ""

            ' ImpP8 becomes the quoted list for the status IN filter. Example: with Check1 clear
            ' and rows 1 and 3 of MSHFlexGrid3 ticked it is 'F','E', while with Check1 ticked it
            ' is just 'P' whatever the other ticks. If it stays empty, the queries fall back to
            ' excluding P.
            If ImpP4 <> "" Then      '-- Report wise option selected
                ImpP8 = "'" & ImpP4 & "'"
            Else
                ImpP8 = ""
                If ImpP9 <> "" Then
                    If ImpP8 = "" Then
                        ImpP8 = "'" & ImpP9 & "'"
                    Else
                        ImpP8 = ImpP8 & ",'" & ImpP9 & "'"
                    End If
                End If

                If ImpP10 <> "" Then
                    If ImpP8 = "" Then
                        ImpP8 = "'" & ImpP10 & "'"
                    Else
                        ImpP8 = ImpP8 & ",'" & ImpP10 & "'"
                    End If
                End If


                If ImpP6 <> "" Then
                    If ImpP8 = "" Then
                        ImpP8 = "'" & ImpP6 & "'"
                    Else
                        ImpP8 = ImpP8 & ",'" & ImpP6 & "'"
                    End If
                End If
            End If

            ' The grid is reset to 15 columns with a header row and one blank row. Every later row
            ' is appended by raising Rows by one and writing to Rows - 1.
            With .MSHFlexGrid1
                .set_Cols(15)
                .Rows = 2
                ' In fast mode repainting is suspended while the cells are written, and it is
                ' turned back on after the grid is complete.
                If pmsUseFastMode = True Then
                    .Redraw = False
                End If
                ' Column 0 holds product names on detail rows but is also reused for supplier
                ' headers, status labels and total labels, which is why the styling steps keep
                ' selecting Col 0.
                .set_TextMatrix(0, 0, "PRODUCT NAME")
                .set_ColWidth(0, "3500") : .set_ColAlignment(0, 1) : .set_ColAlignmentfixed(0, 1)
                .set_TextMatrix(0, 1, "PNO") : .set_ColWidth(1, "1500") : .set_ColAlignment(1, 1) : .set_ColAlignmentfixed(1, 1)
                .set_TextMatrix(0, 2, "BATCH NO") : .set_ColWidth(2, "1500") : .set_ColAlignment(2, 1) : .set_ColAlignmentfixed(2, 1)
                .set_TextMatrix(0, 3, "NO") : .set_ColWidth(3, "1500") : .set_ColAlignment(3, 1) : .set_ColAlignmentfixed(3, 1)
                .set_TextMatrix(0, 4, "DATE") : .set_ColWidth(4, "1100") : .set_ColAlignment(4, 1) : .set_ColAlignmentfixed(4, 1)
                .set_TextMatrix(0, 5, "QTY") : .set_ColWidth(5, "1000") : .set_ColAlignment(5, 7) : .set_ColAlignmentfixed(5, 7)
                .set_TextMatrix(0, 6, "FREE") : .set_ColWidth(6, "1000") : .set_ColAlignment(6, 7) : .set_ColAlignmentfixed(6, 7)
                .set_TextMatrix(0, 7, "AMT") : .set_ColWidth(7, "1500") : .set_ColAlignment(7, 7) : .set_ColAlignmentfixed(7, 7)
                .set_TextMatrix(0, 8, "MRP") : .set_ColWidth(8, "1500") : .set_ColAlignment(8, 7) : .set_ColAlignmentfixed(8, 7)
                .set_TextMatrix(0, 9, "RATE-1") : .set_ColWidth(9, "1500") : .set_ColAlignment(9, 7) : .set_ColAlignmentfixed(9, 7)
                .set_TextMatrix(0, 10, "RATE-2") : .set_ColWidth(10, "1500") : .set_ColAlignment(10, 7) : .set_ColAlignmentfixed(10, 7)
                .set_TextMatrix(0, 11, "TAX") : .set_ColWidth(11, "1200") : .set_ColAlignment(11, 7) : .set_ColAlignmentfixed(11, 7)
                .set_TextMatrix(0, 12, "AMT DIFF") : .set_ColWidth(12, "1500") : .set_ColAlignment(12, 7) : .set_ColAlignmentfixed(12, 7)
                .set_TextMatrix(0, 13, "INV NO") : .set_ColWidth(13, "1800") : .set_ColAlignment(13, 1) : .set_ColAlignmentfixed(13, 1)
                .set_TextMatrix(0, 14, "INV DATE") : .set_ColWidth(14, "1300") : .set_ColAlignment(14, 1) : .set_ColAlignmentfixed(14, 1)

                selectsql = ""
                ' Each element of arrpno is one supplier code from MSHFlexGrid1 column 3 and
                ' drives one pass of the loop below. Example: ticking codes A1 and B2 gives
                ' "A1:B2", two elements and two queries.
                arrpno = Split(strsupp, ":")
                arrsuppname = Split(strprod, ":")
                ' Company totals start at zero and are reset after each supplier's total row, so
                ' they cover one supplier at a time. The G totals are never reset and sum every
                ' supplier.
                CompTotalQty = 0
                CompTotalFree = 0
                CompTotalAmt = 0
                CompTotalAmtDiff = 0
                CompTotalTax = 0
                If flag = 0 Then
                    RepName = "Product Wise / Supplier Wise Debit Note Register" & " From : " & Format(ReportFromDate, "dd/MM/yy") & " To " & Format(EndDate, "dd/MM/yy")
                    ' The progress window handle kept in bar is closed by pmsCloseProcess once the
                    ' grid is filled.
                    bar = pmsSetProcess("Please Wait !!! Preparing Report.....", RepName)
                End If

                'LOOP 1
                For supvar = LBound(arrpno) To UBound(arrpno)
                    If ImpP8 <> "" Then
                        ' Date literals use # delimiters in month/day/year order, and the escaped
                        ' slashes keep them as slashes whatever the machine's date separator is.
                        ' The supplier code goes unquoted into the pcode IN list.
                        strsql1 = " where debit.creditdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# and debit.pcode in (" & arrpno(supvar) & ") and debitdetail.pno1 in (" & ImpP5 & ") AND debitdetail.status in (" & ImpP8 & ")"
                        strsql2 = " where purchase.sdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# and purchase.pcode in (" & arrpno(supvar) & ") and purreturndetail.pno1 in (" & ImpP5 & ") AND purreturndetail.status in (" & ImpP8 & ")"
                        strsql3 = " where transferin.sdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# and transferin.pcode in (" & arrpno(supvar) & ") and tinreturndetail.pno1 in (" & ImpP5 & ") AND tinreturndetail.status in (" & ImpP8 & ")"
                    Else
                        ' With no status chosen, all statuses except price difference are
                        ' included.
                        strsql1 = " where debit.creditdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# and debit.pcode in (" & arrpno(supvar) & ") and debitdetail.pno1 in (" & ImpP5 & ") AND debitdetail.status <>'P'"
                        strsql2 = " where purchase.sdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# and purchase.pcode in (" & arrpno(supvar) & ") and purreturndetail.pno1 in (" & ImpP5 & ") AND purreturndetail.status <>'P'"
                        strsql3 = " where transferin.sdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# and transferin.pcode in (" & arrpno(supvar) & ") and tinreturndetail.pno1 in (" & ImpP5 & ") AND tinreturndetail.status <>'P'"
                    End If

                    ' Debit note lines are tagged DBT- in InvNo and also return the debit's own
                    ' number and date as INo and IDate. The right join keeps detail lines whose
                    ' product row is missing, with a null product name.
                    selectsql = "SELECT batchno, party.pname AS SuppName, product.pname as ProductName, product.pno, " _
                               & " 'DBT-' + debitdetail.creditno AS InvNo, debit.creditdate AS InvDate, debitdetail.quantity, " _
                               & " debitdetail.status, debitdetail.mrp, debitdetail.rate1, debitdetail.rate2, debitdetail.taxamount, " _
                               & " debitdetail.amount, debitdetail.discount, debitdetail.discountper , debitdetail.quantityfree, debit.CreditNo as INo, debit.creditdate as IDate " _
                               & "FROM ((debit LEFT OUTER JOIN party ON debit.pcode = party.pcode) LEFT OUTER JOIN " _
                               & "(product RIGHT OUTER JOIN debitdetail ON product.pno1 = debitdetail.pno1) " _
                               & "ON  debit.creditno = debitdetail.creditno) " & strsql1

                    selectsql1 = ""
                    strres = ""

                    ' Purchase return lines join to Purchase on sno, carry the purchase's invoice
                    ' number and date as INo and IDate, and are tagged PURRET- in InvNo.
                    If PurRet = True Then
                        ' UNION ALL keeps rows that are identical in every selected column.
                        selectsql1 = " Union All " _
                                   & "SELECT batchno, party.pname AS SuppName, product.pname as ProductName, product.pno, " _
                                   & " 'PURRET-' + PurReturnDetail.creditno AS InvNo, Purchase.sdate AS InvDate, " _
                                   & " PurReturnDetail.quantity, " _
                                   & " PurReturnDetail.status, PurReturnDetail.mrp, PurReturnDetail.rate1, PurReturnDetail.rate2, PurReturnDetail.taxamount, " _
                                   & " PurReturnDetail.amount, PurReturnDetail.discount, PurReturnDetail.discountper , PurReturnDetail.quantityfree, purchase.invno as INo, purchase.invdate as IDate " _
                                   & " FROM ((Purchase LEFT OUTER JOIN party ON Purchase.pcode = party.pcode) LEFT OUTER JOIN " _
                                   & "(product RIGHT OUTER JOIN PurReturnDetail ON product.pno1 = PurReturnDetail.pno1) " _
                                   & "ON  Purchase.sno = PurReturnDetail.creditno) " & strsql2
                    End If
                    ' Transfer-in return lines are added the same way when tinret is True, tagged
                    ' TINRET-. A branch left empty adds only a blank to the combined query text.
                    If tinret = True Then
                        strres = "Union All " _
                                   & "SELECT batchno, party.pname AS SuppName, product.pname as ProductName, product.pno, " _
                                   & " 'TINRET-' + TinReturnDetail.creditno AS InvNo, TransferIn.sdate AS InvDate, " _
                                   & " TinReturnDetail.quantity, " _
                                   & " TinReturnDetail.status, TinReturnDetail.mrp, TinReturnDetail.rate1, TinReturnDetail.rate2, TinReturnDetail.taxamount, " _
                                 & " TinReturnDetail.amount, TinReturnDetail.discount, TinReturnDetail.discountper , TinReturnDetail.quantityfree, TransferIn.InvNo as INo, TransferIn.InvDate as IDate" _
                                 & " FROM ((TransferIn LEFT OUTER JOIN party ON TransferIn.pcode = party.pcode) LEFT OUTER JOIN " _
                                 & "(product RIGHT OUTER JOIN TinReturnDetail ON product.pno1 = TinReturnDetail.pno1) " _
                                 & "ON  TransferIn.sno = TinReturnDetail.creditno) " & strsql3
                    End If

                    selectsql2 = ""
                    ' The outer select orders by status first, and the loop below depends on this.
                    ' It starts a new group whenever status differs from the previous row, so
                    ' unsorted rows would split one status into several groups.
                    selectsql2 = "Select batchno, SuppName, pno, ProductName,InvNo,InvDate,quantity,status,mrp,rate1,rate2, taxamount,amount,discount,discountper,quantityfree, INo, Idate from (" & selectsql & " " & selectsql1 & " " & strres & ") order by status, InvNo, InvDate"

                    ' Checking for the open state avoids closing a recordset that never opened; a
                    ' new object is then used for this supplier.
                    If rsrecset.State = 1 Then rsrecset.Close()
                    rsrecset = Nothing
                    rsrecset = New ADODB.Recordset
                    ' A static cursor is used so that RecordCount gives the real row count, which
                    ' both the test below and the company total label rely on.
                    rsrecset.Open(selectsql2, cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    ' The per-status totals are cleared so nothing carries over from the previous
                    ' supplier.
                    TotalQty = 0
                    TotalFree = 0
                    TotalAmt = 0
                    TotalAmtDiff = 0
                    TotalTax = 0

                    ' Suppliers with no matching lines add nothing to the grid and are not counted
                    ' in cnt, which feeds the G TOTAL label.
                    If rsrecset.RecordCount > 0 Then
                        cnt = cnt + 1
                        .Rows = .Rows + 1
                        ' The block is headed by the first row's SuppName. All rows in this result
                        ' share one pcode, so the name holds for the whole block, or is blank when
                        ' the party join found no match.
                        .set_TextMatrix(.Rows - 1, 0, rsrecset.Fields("SuppName").Value)
                        .Row = .Rows - 1
                        .Col = 0
                        .CellBackColor = Color.Yellow
                        .CellFontBold = True

                        ' A blank strstatus means no group has started yet, so the first row
                        ' always opens one.
                        StrStatusPre = ""
                        StrTranType = ""
                        CompTotal = 0
                        strstatus = ""
                        StrInvNoPre = ""
                        StrInvDate = ""
                        strsqlbatch = ""

                        'LOOP 2

                        Do While rsrecset.EOF = False
                            ' A status change closes the old group and opens a new one. The
                            ' subtotal row appears only when the group had more than one line, so
                            ' a single-line group gets just its label and the line.
                            If strstatus = "" Or strstatus <> rsrecset.Fields("status").Value Then
                                If CompTotal > 1 Then
                                    .Rows = .Rows + 1
                                    .set_TextMatrix(.Rows - 1, 0, "TOTAL " & StrTranType & " : " & CompTotal)
                                    .set_TextMatrix(.Rows - 1, 5, TotalQty)
                                    .set_TextMatrix(.Rows - 1, 6, TotalFree)
                                    .set_TextMatrix(.Rows - 1, 7, Format(TotalAmt, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 11, Format(TotalTax, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 12, Format(TotalAmtDiff, "#0.00"))
                                    .Row = .Rows - 1
                                    .Col = 0
                                    .CellFontItalic = True
                                End If

                                ' A code other than E, B, F or P leaves StrTranType at the
                                ' previous group's label, or blank for the first group.
                                StrStatusPre = rsrecset.Fields("Status").Value
                                If StrStatusPre = "E" Then
                                    StrTranType = "EXPIRED"
                                End If
                                If StrStatusPre = "B" Then
                                    StrTranType = "BREAKAGE"
                                End If
                                If StrStatusPre = "F" Then
                                    StrTranType = "PURCHASE RETURN"
                                End If
                                If StrStatusPre = "P" Then
                                    StrTranType = "PRICE DIFF."
                                End If
                                ' Resetting here, after the subtotal is written, makes each
                                ' subtotal cover exactly one status group.
                                CompTotal = 0
                                TotalQty = 0
                                TotalFree = 0
                                TotalAmt = 0
                                TotalAmtDiff = 0
                                TotalTax = 0
                                StrInvNoPre = ""
                                .Rows = .Rows + 1
                                .set_TextMatrix(.Rows - 1, 0, StrTranType)
                                .Row = .Rows - 1
                                .Col = 0
                                .CellFontBold = True

                                strstatus = rsrecset.Fields("status").Value
                            End If

                            ' Each record becomes one detail row, whatever its status.
                            .Rows = .Rows + 1

                            .set_TextMatrix(.Rows - 1, 0, rsrecset.Fields("ProductName").Value)
                            .set_TextMatrix(.Rows - 1, 1, rsrecset.Fields("pno").Value)
                            .set_TextMatrix(.Rows - 1, 2, rsrecset.Fields("batchno").Value)
                            .set_TextMatrix(.Rows - 1, 3, rsrecset.Fields("InvNo").Value)
                            StrInvNoPre = CStr(rsrecset.Fields("InvNo").Value)

                            .set_TextMatrix(.Rows - 1, 4, Format(rsrecset.Fields("InvDate").Value, "dd/MM/yy"))
                            StrInvDate = rsrecset.Fields("InvDate").Value

                            ' A quantity of zero or less shows as a blank cell but is still added
                            ' to all three levels of totals.
                            .set_TextMatrix(.Rows - 1, 5, IIf(rsrecset.Fields("quantity").Value > 0, rsrecset.Fields("quantity").Value, ""))
                            ' Each line is added to three running sums: the status group (Total),
                            ' the supplier (CompTotal) and the whole report (GTotal).
                            TotalQty = TotalQty + rsrecset.Fields("quantity").Value
                            CompTotalQty = CompTotalQty + rsrecset.Fields("quantity").Value
                            GTotalQty = GTotalQty + rsrecset.Fields("quantity").Value

                            .set_TextMatrix(.Rows - 1, 6, IIf(rsrecset.Fields("quantityfree").Value > 0, rsrecset.Fields("quantityfree").Value, ""))
                            TotalFree = TotalFree + rsrecset.Fields("quantityfree").Value
                            CompTotalFree = CompTotalFree + rsrecset.Fields("quantityfree").Value
                            GTotalFree = GTotalFree + rsrecset.Fields("quantityfree").Value

                            ' Amounts, prices and tax are shown with two decimals, and a value of
                            ' zero or less is likewise shown blank.
                            .set_TextMatrix(.Rows - 1, 7, IIf(rsrecset.Fields("amount").Value > 0, Format(rsrecset.Fields("amount").Value, "#0.00"), ""))
                            TotalAmt = TotalAmt + rsrecset.Fields("amount").Value
                            CompTotalAmt = CompTotalAmt + rsrecset.Fields("amount").Value
                            GTotalAmt = GTotalAmt + rsrecset.Fields("amount").Value

                            .set_TextMatrix(.Rows - 1, 8, IIf(rsrecset.Fields("mrp").Value > 0, Format(rsrecset.Fields("mrp").Value, "#0.00"), ""))
                            .set_TextMatrix(.Rows - 1, 9, IIf(rsrecset.Fields("rate1").Value > 0, Format(rsrecset.Fields("rate1").Value, "#0.00"), ""))
                            .set_TextMatrix(.Rows - 1, 10, IIf(rsrecset.Fields("rate2").Value > 0, Format(rsrecset.Fields("rate2").Value, "#0.00"), ""))
                            .set_TextMatrix(.Rows - 1, 11, IIf(rsrecset.Fields("taxamount").Value > 0, Format(rsrecset.Fields("taxamount").Value, "#0.00"), ""))
                            TotalTax = TotalTax + rsrecset.Fields("taxamount").Value
                            CompTotalTax = CompTotalTax + rsrecset.Fields("taxamount").Value
                            GTotalTax = GTotalTax + rsrecset.Fields("taxamount").Value

                            ' The amount difference is computed only when rate2 is positive, as
                            ' (rate1 × quantity) − (rate2 × quantity). Example: rate1 12.50, rate2
                            ' 11.00 and quantity 4 give 50.00 − 44.00 = 6.00. Rows with rate2 of
                            ' zero leave column 12 blank and add nothing to the difference totals.
                            If rsrecset.Fields("rate2").Value > 0 Then
                                DiffAmt = 0
                                DiffAmt = (rsrecset.Fields("rate1").Value * rsrecset.Fields("quantity").Value) - (rsrecset.Fields("rate2").Value * rsrecset.Fields("quantity").Value)
                                .set_TextMatrix(.Rows - 1, 12, Format(DiffAmt, "#0.00"))
                                TotalAmtDiff += DiffAmt
                                CompTotalAmtDiff += DiffAmt
                                GTotalAmtDiff += DiffAmt
                            End If


                            ' Only return lines fill the INV NO and INV DATE columns with the
                            ' source invoice, while DBT- rows leave them blank. The six-character
                            ' prefix test matches both PURRET and TINRET.
                            If Left(rsrecset.Fields("Invno").Value, 6) = "PURRET" Or Left(rsrecset.Fields("Invno").Value, 6) = "TINRET" Then
                                .set_TextMatrix(.Rows - 1, 13, rsrecset.Fields("INo").Value)
                                .set_TextMatrix(.Rows - 1, 14, Format(rsrecset.Fields("IDate").Value, "dd/MM/yy"))
                            End If

                            ' CompTotal counts lines in the current status group, not in the
                            ' supplier.
                            CompTotal = CompTotal + 1
                            rsrecset.MoveNext()
                        Loop
                        ' The last group never meets a status change, so its subtotal is written
                        ' here after the loop, with the same more-than-one-line rule. This row
                        ' leaves the tax column empty and blanks free, amount and difference when
                        ' they are not positive.
                        If CompTotal > 1 Then
                            .Rows = .Rows + 1
                            .set_TextMatrix(.Rows - 1, 0, "TOTAL " & StrTranType & " : " & CompTotal)

                            .set_TextMatrix(.Rows - 1, 5, TotalQty)
                            .set_TextMatrix(.Rows - 1, 6, IIf(TotalFree > 0, CStr(TotalFree), ""))
                            .set_TextMatrix(.Rows - 1, 7, IIf(TotalAmt > 0, Format(TotalAmt, "#0.00"), ""))

                            .set_TextMatrix(.Rows - 1, 12, IIf(TotalAmtDiff > 0, Format(TotalAmtDiff, "#0.00"), ""))

                            .Row = .Rows - 1
                            .Col = 0
                            .CellFontItalic = True
                            StrInvNoPre = ""
                        End If


                        ' The company total row is labelled with the supplier's full line count
                        ' and carries the sums across all its status groups. Each bold cell is
                        ' styled by moving Row and Col before its value is written.
                        .Rows = .Rows + 1
                        .set_TextMatrix(.Rows - 1, 0, "COMPANY TOTAL : " & rsrecset.RecordCount)
                        myform.MSHFlexGrid1.Row = .Rows - 1
                        myform.MSHFlexGrid1.Col = 5
                        myform.MSHFlexGrid1.CellFontBold = True
                        .set_TextMatrix(.Rows - 1, 5, CompTotalQty)

                        myform.MSHFlexGrid1.Row = .Rows - 1
                        myform.MSHFlexGrid1.Col = 6
                        myform.MSHFlexGrid1.CellFontBold = True
                        .set_TextMatrix(.Rows - 1, 6, CompTotalFree)

                        myform.MSHFlexGrid1.Row = .Rows - 1
                        myform.MSHFlexGrid1.Col = 7
                        myform.MSHFlexGrid1.CellFontBold = True
                        .set_TextMatrix(.Rows - 1, 7, Format(CompTotalAmt, "#0.00"))

                        myform.MSHFlexGrid1.Row = .Rows - 1
                        myform.MSHFlexGrid1.Col = 11
                        myform.MSHFlexGrid1.CellFontBold = True
                        .set_TextMatrix(.Rows - 1, 11, Format(CompTotalTax, "#0.00"))

                        myform.MSHFlexGrid1.Row = .Rows - 1
                        myform.MSHFlexGrid1.Col = 12
                        myform.MSHFlexGrid1.CellFontBold = True
                        .set_TextMatrix(.Rows - 1, 12, IIf(CompTotalAmtDiff > 0, Format(CompTotalAmtDiff, "#0.00"), ""))

                        .Row = .Rows - 1
                        .Col = 0
                        .CellFontBold = True

                        ' These are cleared so the next supplier's company total starts from zero.
                        ' strstatus is blanked too, so that supplier's first row opens a new
                        ' group.
                        CompTotalQty = 0
                        CompTotalFree = 0
                        CompTotalAmt = 0
                        CompTotalAmtDiff = 0
                        CompTotalTax = 0
                        .Row = .Rows - 1
                        .Col = 0
                        .CellFontItalic = True
                        strstatus = ""
                    End If
                Next supvar
                ' The last supplier's recordset is released once every supplier has been
                ' processed.
                If Not IsNothing(rsrecset) Then
                    If rsrecset.State = ADODB.ObjectStateEnum.adStateOpen Then rsrecset.Close()
                    rsrecset = Nothing
                End If
                'Grand total
                If supvar > 0 Then
                    ' After the loop, supvar is one past the last index, so it is above zero
                    ' whenever at least one supplier code was processed. Three rows are added and
                    ' the totals go in the middle one, leaving a blank row on each side. Example:
                    ' two supplier codes, of which only one had lines, give G TOTAL : 1.
                    .Rows = .Rows + 3
                    .set_TextMatrix(.Rows - 2, 0, "G TOTAL : " & cnt)
                    .set_TextMatrix(.Rows - 2, 5, GTotalQty)
                    .set_TextMatrix(.Rows - 2, 6, GTotalFree)
                    .set_TextMatrix(.Rows - 2, 7, Format(GTotalAmt, "#0.00"))
                    .set_TextMatrix(.Rows - 2, 11, Format(GTotalTax, "#0.00"))
                    .set_TextMatrix(.Rows - 2, 12, Format(GTotalAmtDiff, "#0.00"))
                    .Row = .Rows - 2
                    .Col = 0
                    .CellFontBold = True
                    .CellBackColor = Color.Yellow

                    .Col = 5
                    .CellBackColor = Color.Yellow
                    .CellFontBold = True

                    .Col = 6
                    .CellBackColor = Color.Yellow
                    .CellFontBold = True

                    .Col = 7
                    .CellBackColor = Color.Yellow
                    .CellFontBold = True

                    .Col = 11
                    .CellBackColor = Color.Yellow
                    .CellFontBold = True

                    .Col = 12
                    .CellBackColor = Color.Yellow
                    .CellFontBold = True

                End If
                ' The header row is frozen and no column is fixed, so product names scroll with
                ' the data.
                .FixedCols = 0
                .FixedRows = 1
                ' The current cell is left on the first row added after the blank row under the
                ' header.
                .Col = 0 : .Row = 2
                If pmsUseFastMode = True Then
                    .Redraw = True
                End If
            End With
            ' The log entry records the form title and up to 200 characters of the caption under
            ' the current LoginOperator.
            WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
            ' This closes the progress window opened before the supplier loop.
            pmsCloseProcess(bar)
        End With

        ' The connection is closed only here because every supplier's query shared it.
        cnn.Close()
        rsrecset = Nothing
        ' An immediate garbage collection is requested after the ADO objects have been released.
        GC.Collect()

    End Sub

End Class
