Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports System.Drawing.Printing
Imports PMSNetConstant.PMSNetConstants
Imports System.Drawing
Imports EssClass
Imports MSHierarchicalFlexGridLib

Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Builds a debit note register in myform's MSHFlexGrid1 for ReportFromDate to EndDate, reading
    ''' through ADO from the database at constring. The selections come from SK_FrmCusparty. Ticked
    ''' rows of its first two grids give the party codes and the product list; when no row is
    ''' ticked, every row is taken. Its third grid and Check1 give the status codes. For each party
    ''' code, one grouped query runs over debit note lines, plus purchase return lines when PurRet
    ''' is set and transfer-in return lines when tinret is set. The rows go under a highlighted
    ''' heading, split into status sections with subtotals, then a per-code total, and a grand total
    ''' closes the grid.
    ''' </summary>
    Public Sub AS_ProductWiseDebitNoteRegisterSuppWise_WithoutINVGroup_120311(ByVal myform As Object, ByVal constring As String, Optional ByVal PurRet As Boolean = False, Optional ByVal tinret As Boolean = False, Optional ByVal Simple As Boolean = True, Optional ByVal pmsUseFastMode As Boolean = False)

        ' With this in force a failing statement does not stop the report; execution continues
        ' with the next statement.
        On Error Resume Next

        Dim errlogobj As New clsPmsErrorLog

        ' One connection serves every query in the loop below and is closed on both ways out, the
        ' early exit and the end of the method.
        Dim conn As New ADODB.Connection
        conn.Open(constring)
        Dim cnt As Integer
        Dim k As Integer, i As Integer, cntTotal As Double
        Dim rowcount As Integer, stno As Integer, prodname As String
        Dim rc As Integer, ccom As Integer, prodfound As Integer
        Dim filt1 As String
        Dim filt2 As String
        Dim filt3 As String
        Dim Catg1 As String
        Dim Catg2 As String
        Dim Catg3 As String
        Dim Catg4 As String
        Dim prcode As String
        Dim prodarr() As String
        Dim prod As String
        Dim grosstotal As Double
        Dim comptotal As Double
        Dim prodtotal As Double

        Dim rowcnt As Object
        Dim prodcnt As Double, comptot As Double, grosstot As Double
        Dim grossQty As Double, grosstotamt As Double
        Dim Catgp As String, CatgN As String, CatgE As String
        Dim compn As String
        Dim pagenostring As Integer, prevprodname As String, currprodname As String
        Dim reccnt As Double, comppnostring As String, prodpnostring As String
        Dim compcodestring As String, prodcodestring As String, Reportname As String
        Dim rowheight As Double
        Dim comptotBal As Double
        Dim comptotalBal As Double
        Dim Total1 As Double
        Dim Total2 As Double
        Dim Total3 As Double
        Dim Suppname As String
        Dim HDR As String
        Dim pkd As String
        Dim Seperator As String
        Dim CompArr() As String
        Dim pnopnoptr As String
        Dim prevsuppname As String

        Dim comptotFree As Double
        Dim comptotTotal As Double
        Dim prodtotFree As Double
        Dim prodtotTotal As Double
        Dim tot1Tax As Double
        Dim tot2Tax As Double
        Dim tot3Tax As Double
        Dim grossrows As Integer
        Dim scheme As Double
        Dim taxval As Double
        Dim backpnsoqty As Double, Backsoqty As Double, Backftsoqty As Double, Backsoamt As Double, Backscheme As Double
        Dim BackGfsoqty As Double, BackGftsoqty As Double, BackGfsoamt As Double
        Dim discountprint As String
        Dim backdisc As Double
        Dim filt4 As String
        Dim ps As Double
        Dim woGr As Double
        Dim grp As String
        Dim prodsupp As Double
        Dim taxprint As String
        Dim taxcol As String
        Dim taxcond As String
        Dim taxcolumn As String
        Dim rowheading As String
        Dim rowperiod As Long
        Dim chk As Boolean
        Dim chkcnt As Double
        Dim chkname As String
        Dim sgst As Double
        Dim igst As Double
        Dim cess As Double
        Dim Companystring As String, sti As Double
        Dim prvrefno As String, reffnd As Boolean, backtaxable As Double, count As Double
        Dim prvcmp As String
        Dim nott As Boolean, oldcomp As String
        Dim backadp As Double, backtax As Double
        Dim backfreight As Double
        Dim totfrt As Double
        Dim grossfrt As Double
        Dim backaddcgst As Double, backaddsgst As Double
        Dim prvingrp As String
        Dim prvprodcode As String
        Dim prvbatch As String
        Dim cnt1 As Double
        Dim flag As Double
        Dim CrStatus() As String

        Dim prevStatus As String
        Dim ConstatusString As String
        Dim CardUsage As Integer


        Dim WithMargin As Integer
        Dim WithoutMargin As Integer
        Dim WithDiffMargin As Integer
        Dim GBoxchk As Integer
        Dim GboxString As String
        Dim WithdiscWOGST As Integer
        Dim Grossval1 As Double
        Dim Grossval2 As Double
        Dim Grosstotqty As Double
        Dim igst1 As Double, cgst As Double, sgst1 As Double, gmarginamt1 As Double
        Dim crStatus1 As String
        Dim Statuscode As String
        Dim Statusdesc As String
        Dim lblStatus As String
        Dim currStatus As String
        Dim lblName As String
        Dim pnoptr As String
        Dim prevcomp As String
        Dim prevpnoptr As String
        Dim entertotal As Boolean
        Dim gtot As Double


        Dim crow As Integer
        Dim ccol As Integer

        Dim rs1 As New ADODB.Recordset
        ' Nothing before this line assigns k, so it still holds its default 0 here and the form is
        ' shown while the grid is being filled.
        If k = 0 Then myform.Show() Else myform.Hide()
        myform.Text = "Company Wise / Supplier Wise Debit Note Register"
        myform.Label3.font = New Font(myform.Label3.font.name.ToString, myform.Label3.font.size, FontStyle.Bold)
        ' This caption is also what WriteUserlog records at the end, cut to its first 200
        ' characters.
        myform.Label3.Text = "Supplier Wise Debit Note Register From : " & Format(ReportFromDate, "dd/MM/yy") & " To " & Format(EndDate, "dd/MM/yy")

        With myform

            Catg1 = ""

            Catg2 = ""
            Catg3 = ""
            Catg4 = ""
            ps = 0

            ' A row of SK_FrmCusparty's first grid counts as ticked when column 1 reads 1. Column
            ' 3 of each ticked row is joined with ':' into prodname, and ps is set to record that
            ' at least one row was ticked. For example, ticked rows whose column 3 holds A and C
            ' give "A:C".
            For rowcnt = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows() - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowcnt, 1) = 1 Then
                    If prodname = "" Then
                        prodname = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowcnt, 3)
                    Else
                        prodname = prodname & ":" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowcnt, 3)
                    End If
                    ps = 1
                End If
            Next
            ' No ticked row is treated as no filter: column 3 of every data row is taken instead,
            ' so an untouched grid reports on all of them.
            If ps = 0 Then
                For rowcnt = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows() - 1

                    If prodname = "" Then
                        prodname = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowcnt, 3)
                    Else
                        prodname = prodname & ":" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowcnt, 3)
                    End If

                Next

            End If
            ps = 0
            ' Column 2 of the same rows is gathered as a comma list of quoted values, with the
            ' same fallback to all rows when none is ticked.
            For rowcnt = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows() - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowcnt, 1) = 1 Then
                    If prod = "" Then
                        prod = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowcnt, 2) & "'"
                    Else
                        prod = prod & ",'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowcnt, 2) & "'"
                    End If
                    ps = 1

                End If
            Next


            If ps = 0 Then
                For rowcnt = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows() - 1


                    If prod = "" Then
                        prod = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowcnt, 2) & "'"
                    Else
                        prod = prod & ",'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowcnt, 2) & "'"
                    End If

                Next
            End If

            ps = 0

            ' The second grid follows the same rule: ticked rows, or all rows if none is ticked,
            ' with column 3 joined by commas into Suppname.
            For rowcnt = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows() - 1
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowcnt, 1) = 1 Then
                    If Suppname = "" Then
                        Suppname = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowcnt, 3)
                    Else
                        Suppname = Suppname & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowcnt, 3)
                    End If
                    ps = 1

                End If

            Next
            If ps = 0 Then
                For rowcnt = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows() - 1


                    If Suppname = "" Then
                        Suppname = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowcnt, 3)
                    Else
                        Suppname = Suppname & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowcnt, 3)
                    End If

                Next
            End If

            ps = 0

            ' Column 2 of the second grid is gathered the same way as a comma list of quoted
            ' values.
            For rowcnt = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows() - 1
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowcnt, 1) = 1 Then
                    If pkd = "" Then
                        pkd = "'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowcnt, 2) & "'"
                    Else
                        pkd = pkd & ",'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowcnt, 2) & "'"
                    End If
                    ps = 1

                End If
            Next
            If ps = 0 Then
                For rowcnt = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows() - 1


                    If pkd = "" Then
                        pkd = "'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowcnt, 2) & "'"
                    Else
                        pkd = pkd & ",'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowcnt, 2) & "'"
                    End If

                Next
            End If

            ps = 0

            ' Because of the all-rows fallback, either list is empty only when its grid has no
            ' data rows. In that case the connection is closed and the grid is left as it was.
            If prodname = "" Or Suppname = "" Then
                conn.Close()
                Exit Sub
            End If

            ' Rows 1, 2 and 3 of the third grid stand for status codes F, B and E when their
            ' column 1 reads 1. Check1 stands for P.
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
                Catg1 = "F"
            Else
                Catg1 = ""
            End If

            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
                Catg2 = "B"
            Else
                Catg2 = ""
            End If

            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(3, 1) = 1 Then
                Catg3 = "E"
            Else
                Catg3 = ""
            End If

            If SK_FrmCusparty.Check1.Checked = True Then
                Catg4 = "P"
            Else
                Catg4 = ""
            End If

            Dim compname As String = ""
            Dim prodstring As String = ""
            CompArr = Split(prod, ":")

            ps = 0

            ' compname repeats the first-grid selection with commas in place of the colons used in
            ' prodname.
            For rowcnt = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows() - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowcnt, 1) = 1 Then
                    If compname = "" Then
                        compname = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowcnt, 3)
                    Else
                        compname = compname & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowcnt, 3)
                    End If
                    ps = 1

                End If
            Next

            If ps = 0 Then
                For rowcnt = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows() - 1

                    If compname = "" Then
                        compname = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowcnt, 3)
                    Else
                        compname = compname & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowcnt, 3)
                    End If

                Next
            End If
            ps = 0

            ' prodstring becomes the pno1 IN list of every query. Its values go into the SQL
            ' exactly as they stand in column 3, with no quotes added.
            For rowcnt = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows() - 1
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowcnt, 1) = 1 Then
                    If prodstring = "" Then
                        prodstring = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowcnt, 3)
                    Else
                        prodstring = prodstring & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowcnt, 3)
                    End If
                    ps = 1

                End If
            Next
            If ps = 0 Then
                For rowcnt = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows() - 1
                    If prodstring = "" Then
                        prodstring = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowcnt, 3)
                    Else
                        prodstring = prodstring & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowcnt, 3)
                    End If

                Next

            End If

            ' ConstatusString is the status IN list. Check1 overrides the grid: when it is ticked,
            ' only 'P' rows are reported, whatever the third grid shows. Otherwise the ticked
            ' codes are joined in F, B, E order; for example, F and E ticked give 'F','E'. When
            ' nothing is ticked the string stays empty and the queries take every status except P.
            ConstatusString = ""
            If Catg4 <> "" Then
                ConstatusString = "'" & Catg4 & "'"
            Else

                ConstatusString = ""
                If Catg1 <> "" Then
                    If ConstatusString = "" Then
                        ConstatusString = "'" & Catg1 & "'"
                    Else
                        ConstatusString = ConstatusString & ",'" & Catg1 & "'"
                    End If
                End If

                If Catg2 <> "" Then
                    If ConstatusString = "" Then
                        ConstatusString = "'" & Catg2 & "'"
                    Else
                        ConstatusString = ConstatusString & ",'" & Catg2 & "'"
                    End If
                End If

                If Catg3 <> "" Then
                    If ConstatusString = "" Then
                        ConstatusString = "'" & Catg3 & "'"
                    Else
                        ConstatusString = ConstatusString & ",'" & Catg3 & "'"
                    End If
                End If

            End If


            With .MSHFlexGrid1

                ' The six columns are name, PNO, batch, quantity, free quantity and amount.
                ' Setting Rows to 2 leaves header row 0 and a blank row 1 before the first
                ' heading.
                .set_Cols(6)
                .Rows = 2
                ' In fast mode repainting stays off while rows are added and is switched back on
                ' once the grand total is written.
                If pmsUseFastMode Then .Redraw = False

                .set_TextMatrix(0, 0, "COMPANY / PRODUCT NAME")
                .set_ColWidth(0, "3500")
                ' Alignment 1 is left-centred; the numeric columns below use 7, right-centred.
                .set_ColAlignment(0, 1)
                .set_ColAlignmentfixed(0, 1)

                .set_TextMatrix(0, 1, "PNO")
                .set_ColWidth(1, "1200")
                .set_ColAlignment(1, 1)
                .set_ColAlignmentfixed(1, 1)


                .set_TextMatrix(0, 2, "BATCH NO")
                .set_ColWidth(2, "1500")
                .set_ColAlignment(2, 1)
                .set_ColAlignmentfixed(2, 1)

                .set_TextMatrix(0, 3, "QTY")
                .set_ColWidth(3, "1000")
                .set_ColAlignment(3, 7)
                .set_ColAlignmentfixed(3, 7)

                .set_TextMatrix(0, 4, "FREE")
                .set_ColWidth(4, "1000")
                .set_ColAlignment(4, 7)
                .set_ColAlignmentfixed(4, 7)

                .set_TextMatrix(0, 5, "AMT")
                .set_ColWidth(5, "1600")
                .set_ColAlignment(5, 7)
                .set_ColAlignmentfixed(5, 7)


                compcodestring = ""

                ' Each element of Arr is one column-3 value from the first grid and drives one
                ' pass of the loop below.
                Dim Arr() As String = Split(prodname, ":")
                Dim ProdArr1() As String = Split(prod, ":")

                ' These per-code totals are zeroed here and again after each code's total row, so
                ' they only ever hold the current code's sums.
                comptotal = 0
                comptotFree = 0
                comptotTotal = 0

                Dim flag2 As Boolean

                ' The progress display's return value is kept in pagenostring and handed to
                ' pmsCloseProcess after the grid is complete.
                If k = 0 Then

                    HDR = "Product Wise / Supplier Wise Debit Note Register From : " & Format(ReportFromDate, "dd/MM/yy") & " To " & Format(EndDate, "dd/MM/yy")

                    pagenostring = pmsSetProcess("Please Wait !!! Preparing Report.....", HDR)

                End If


                For i = LBound(Arr) To UBound(Arr)

                    flag2 = False

                    ' All three filters share the date range, the party code Arr(i), the pno1 list
                    ' and the status condition. They differ only in the date column: creditdate
                    ' for debit notes, and sdate of purchase or transferin for the return lines.
                    ' Dates go between # delimiters in month-first order, and the escaped slashes
                    ' stay literal whatever the regional date separator is.
                    If ConstatusString <> "" Then
                        filt1 = " where debit.creditdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# and debit.pcode in (" & Arr(i) & ") and debitdetail.pno1 in (" & prodstring & ") AND debitdetail.status in (" & ConstatusString & ")"
                        filt2 = " where purchase.sdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# and purchase.pcode in (" & Arr(i) & ") and purreturndetail.pno1 in (" & prodstring & ") AND purreturndetail.status in (" & ConstatusString & ")"
                        filt3 = " where transferin.sdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# and transferin.pcode in (" & Arr(i) & ") and tinreturndetail.pno1 in (" & prodstring & ") AND tinreturndetail.status in (" & ConstatusString & ")"
                    Else
                        filt1 = " where debit.creditdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# and debit.pcode in (" & Arr(i) & ") and debitdetail.pno1 in (" & prodstring & ") AND debitdetail.status <>'P'"
                        filt2 = " where purchase.sdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# and purchase.pcode in (" & Arr(i) & ") and purreturndetail.pno1 in (" & prodstring & ") AND purreturndetail.status <>'P'"
                        filt3 = " where transferin.sdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# and transferin.pcode in (" & Arr(i) & ") and tinreturndetail.pno1 in (" & prodstring & ") AND tinreturndetail.status <>'P'"
                    End If


                    ' Debit note lines are joined to their header by creditno, to product by pno1
                    ' and to party by pcode. The outer joins keep a line even when no matching
                    ' product or party row exists, and the missing names then come back null.
                    Dim strSelect As String = "SELECT batchno, product.pname as ProductName, product.pno as ProdNo, product.pno1 as ProdNo1, " _
                        & " debitdetail.quantity AS TotalQty, debitdetail.amount AS TotalAmount, " _
                        & " debitdetail.quantityfree AS TotalFree, debitdetail.status, party.pname AS SuppName" _
                        & " FROM  ((party RIGHT OUTER JOIN debit ON party.pcode = debit.pcode) LEFT OUTER JOIN (product RIGHT OUTER JOIN debitdetail ON product.pno1 = debitdetail.pno1) " _
                        & " ON debit.creditno = debitdetail.creditno) " & filt1

                    Dim PurRetSql As String
                    ' Purchase return lines are matched to Purchase by sno = creditno. Their
                    ' columns are in the same order and have the same aliases as the debit select,
                    ' so UNION ALL can stack the rows.
                    If PurRet = True Then
                        PurRetSql = "Union All SELECT batchno, product.pname as ProductName, product.pno as ProdNo, product.pno1 as ProdNo1, " _
                        & " PurReturnDetail.quantity AS TotalQty, PurReturnDetail.amount AS TotalAmount, " _
                        & " PurReturnDetail.quantityfree AS TotalFree, PurReturnDetail.status, party.pname AS SuppName" _
                        & " FROM  ((party RIGHT OUTER JOIN Purchase ON party.pcode = Purchase.pcode) LEFT OUTER JOIN (product RIGHT OUTER JOIN PurReturnDetail ON product.pno1 = PurReturnDetail.pno1) " _
                        & " ON Purchase.sno = PurReturnDetail.creditno) " & filt2
                    Else
                        PurRetSql = ""
                    End If

                    Dim tinretSql As String
                    ' Transfer-in return lines are added the same way, matched to Transferin by
                    ' sno = creditno.
                    If tinret = True Then

                        tinretSql = "Union All SELECT batchno, product.pname as ProductName, product.pno as ProdNo, product.pno1 as ProdNo1, " _
                        & " TinReturnDetail.quantity AS TotalQty, TinReturnDetail.amount AS TotalAmount, " _
                        & " TinReturnDetail.quantityfree AS TotalFree, TinReturnDetail.status, party.pname AS SuppName" _
                        & " FROM  ((party RIGHT OUTER JOIN Transferin ON party.pcode = Transferin.pcode) LEFT OUTER JOIN (product RIGHT OUTER JOIN TinReturnDetail ON product.pno1 = TinReturnDetail.pno1) " _
                        & " ON Transferin.sno = TinReturnDetail.creditno) " & filt3

                    Else
                        tinretSql = ""
                    End If

                    ' The outer query sums quantity, amount and free quantity over the union,
                    ' giving one row per batch, product, supplier and status. For example, two B
                    ' lines of the same batch with quantities 5 and 3 become one row with 8.
                    ' Ordering by status within each supplier matters, because the loop below
                    ' opens a new section each time the status changes.
                    compcodestring = "SELECT batchno, ProductName, ProdNo, ProdNo1, sum(TotalQty) as totalQty, sum(TotalAmount) as TotalAmount, " _
                    & " sum(TotalFree) as TotalFree, SuppName, Status FROM ( " & strSelect & " " & PurRetSql & " " & tinretSql & ") Group " _
                    & " By batchno, ProductName, ProdNo, ProdNo1, SuppName, Status ORDER BY SuppName, Status"

                    rs1 = New ADODB.Recordset

                    ' A static cursor makes RecordCount report the real number of grouped rows,
                    ' which the next line and the code total both use.
                    rs1.Open(compcodestring, conn, ADODB.CursorTypeEnum.adOpenStatic)


                    prodtotal = 0
                    prodtotFree = 0
                    prodtotTotal = 0

                    ' A code whose query returns no rows writes nothing to the grid and is not
                    ' counted in ccom.
                    If rs1.RecordCount > 0 Then
                        ccom += 1

                        .Rows = .Rows() + 1


                        ' The heading row, yellow and bold, shows the supplier name from the first
                        ' record of this code's result.
                        .set_TextMatrix(.Rows() - 1, 0, rs1.Fields("SuppName").Value)


                        .Row = .Rows() - 1
                        .Col = 0
                        .CellBackColor = Color.Yellow
                        .CellFontBold = True

                        Statuscode = ""
                        currStatus = ""

                        prodcnt = 0

                        prevStatus = ""


                        While Not rs1.EOF

                            ' A change of status, or the first record when prevStatus is still
                            ' empty, closes the running section and opens a new one.
                            If prevStatus = "" Or prevStatus <> rs1.Fields("status").Value Then

                                ' A subtotal row is written only for a section with more than one
                                ' line; a one-line section gets none. For example, three breakage
                                ' lines give "TOTAL BREAKAGE : 3" followed by their summed
                                ' quantity, free quantity and amount.
                                If prodcnt > 1 Then

                                    .Rows = .Rows() + 1

                                    .set_TextMatrix(.Rows() - 1, 0, "TOTAL " & currStatus & " : " & prodcnt)
                                    ' Making a cell current through Row and Col, then setting
                                    ' CellFontBold, bolds that cell before its value is written.
                                    myform.MSHFlexGrid1.Row = .Rows() - 1
                                    myform.MSHFlexGrid1.Col = 3
                                    myform.MSHFlexGrid1.CellFontBold = True

                                    .set_TextMatrix(.Rows() - 1, 3, prodtotal)

                                    myform.MSHFlexGrid1.Row = .Rows() - 1
                                    myform.MSHFlexGrid1.Col = 4
                                    myform.MSHFlexGrid1.CellFontBold = True

                                    .set_TextMatrix(.Rows() - 1, 4, prodtotFree)

                                    myform.MSHFlexGrid1.Row = .Rows() - 1
                                    myform.MSHFlexGrid1.Col = 5
                                    myform.MSHFlexGrid1.CellFontBold = True

                                    .set_TextMatrix(.Rows() - 1, 5, Format(prodtotTotal, "#0.00"))


                                    .Row = .Rows() - 1
                                    .Col = 0
                                    .CellFontItalic = True

                                End If

                                ' A code other than E, B, F or P leaves currStatus at the label of
                                ' the previous section.
                                Statuscode = rs1.Fields("Status").Value

                                If Statuscode = "E" Then
                                    currStatus = "EXPIRED"
                                End If
                                If Statuscode = "B" Then
                                    currStatus = "BREAKAGE"
                                End If
                                If Statuscode = "F" Then
                                    currStatus = "PURCHASE RETURN"
                                End If
                                If Statuscode = "P" Then
                                    currStatus = "PRICE DIFF"
                                End If

                                ' The section counters restart, so the next subtotal covers only
                                ' the lines of the new status.
                                prodcnt = 0
                                prodtotal = 0
                                prodtotFree = 0
                                prodtotTotal = 0

                                .Rows = .Rows() + 1

                                .set_TextMatrix(.Rows() - 1, 0, currStatus)

                                .Row = .Rows() - 1
                                .Col = 0
                                .CellFontBold = True

                                prevStatus = rs1.Fields("status").Value

                            End If

                            ' Each grouped record becomes one detail line: name, PNO, batch,
                            ' quantity, free quantity and amount to two decimals.
                            .Rows = .Rows() + 1

                            .set_TextMatrix(.Rows() - 1, 0, rs1.Fields("ProductName").Value)

                            .set_TextMatrix(.Rows() - 1, 1, rs1.Fields("ProdNo").Value)

                            .set_TextMatrix(.Rows() - 1, 2, rs1.Fields("batchno").Value)

                            .set_TextMatrix(.Rows() - 1, 3, rs1.Fields("TotalQty").Value)

                            ' Each quantity is added at three levels: the section, the current
                            ' code and the grand total.
                            prodtotal = prodtotal + rs1.Fields("TotalQty").Value
                            comptotal = comptotal + rs1.Fields("TotalQty").Value
                            grosstotal = grosstotal + rs1.Fields("TotalQty").Value

                            .set_TextMatrix(.Rows() - 1, 4, rs1.Fields("totalFree").Value)

                            prodtotFree = prodtotFree + rs1.Fields("totalFree").Value
                            comptotFree = comptotFree + rs1.Fields("totalFree").Value
                            ' Free quantities build up in grosstot, which fills column 4 of the
                            ' grand total row.
                            grosstot = grosstot + rs1.Fields("totalFree").Value

                            .set_TextMatrix(.Rows() - 1, 5, Format(rs1.Fields("totalAmount").Value, "#0.00"))

                            prodtotTotal = prodtotTotal + rs1.Fields("totalAmount").Value
                            comptotTotal = comptotTotal + rs1.Fields("totalAmount").Value
                            ' Amounts build up in comptot, which fills column 5 of the grand total
                            ' row.
                            comptot = comptot + rs1.Fields("totalAmount").Value

                            prodcnt = prodcnt + 1

                            rs1.MoveNext()

                        End While

                        ' The last section of each code has no following status change, so its
                        ' subtotal is written here by the same more-than-one-line rule, without
                        ' bold cells.
                        If prodcnt > 1 Then

                            .Rows = .Rows() + 1

                            .set_TextMatrix(.Rows() - 1, 0, "TOTAL " & currStatus & " : " & prodcnt)

                            .set_TextMatrix(.Rows() - 1, 3, prodtotal)

                            .set_TextMatrix(.Rows() - 1, 4, prodtotFree)

                            .set_TextMatrix(.Rows() - 1, 5, Format(prodtotTotal, "#0.00"))

                            .Row = .Rows() - 1
                            .Col = 0
                            .CellFontItalic = True

                        End If

                        .Rows = .Rows() + 1

                        ' The count shown is rs1.RecordCount, the number of grouped rows for this
                        ' code, not the number of source lines.
                        .set_TextMatrix(.Rows() - 1, 0, "COMPANY TOTAL : " & rs1.RecordCount)

                        myform.MSHFlexGrid1.Row = .Rows() - 1
                        myform.MSHFlexGrid1.Col = 3
                        myform.MSHFlexGrid1.CellFontBold = True

                        .set_TextMatrix(.Rows() - 1, 3, CStr(comptotal))

                        myform.MSHFlexGrid1.Row = .Rows() - 1
                        myform.MSHFlexGrid1.Col = 4
                        myform.MSHFlexGrid1.CellFontBold = True

                        .set_TextMatrix(.Rows() - 1, 4, CStr(comptotFree))

                        myform.MSHFlexGrid1.Row = .Rows() - 1
                        myform.MSHFlexGrid1.Col = 5
                        myform.MSHFlexGrid1.CellFontBold = True

                        .set_TextMatrix(.Rows() - 1, 5, Format(comptotTotal, "#0.00"))

                        ' The code totals are cleared so the next party code starts from zero.
                        comptotal = 0
                        comptotFree = 0
                        comptotTotal = 0

                        .Row = .Rows() - 1
                        .Col = 0
                        .CellFontItalic = True
                        .CellFontBold = True

                        ' Clearing prevStatus makes the next code's first record open a new
                        ' section.
                        prevStatus = ""

                    End If

                Next

                If Not IsNothing(rs1) Then
                    ' State 1 means the recordset is open, so Close is called only when there is
                    ' something to close.
                    If rs1.State = 1 Then

                        rs1.Close()

                    End If
                    rs1 = Nothing

                End If


                ' Three rows are added and the grand total goes in the middle one, leaving a blank
                ' row above and below it.
                .Rows = .Rows() + 3
                ' ccom counts only the party codes that returned at least one row.
                .set_TextMatrix(.Rows() - 2, 0, "G TOTAL : " & ccom)

                .set_TextMatrix(.Rows() - 2, 3, grosstotal)
                .set_TextMatrix(.Rows() - 2, 4, grosstot)

                .set_TextMatrix(.Rows() - 2, 5, Format(comptot, "#0.00"))

                .Row = .Rows() - 2
                .Col = 0
                .CellBackColor = Color.Yellow
                .CellFontBold = True


                .Col = 3
                .CellBackColor = Color.Yellow
                .CellFontBold = True


                .Col = 4
                .CellBackColor = Color.Yellow
                .CellFontBold = True

                .Col = 5
                .CellBackColor = Color.Yellow
                .CellFontBold = True

                ' Only the header row stays fixed, and the current cell moves to row 2, the first
                ' heading row after the blank one.
                .FixedCols = 0
                .FixedRows = 1
                .Col = 0
                .Row = 2
                If pmsUseFastMode Then .Redraw = True

            End With

            ' The log entry takes the window title and at most the first 200 characters of the
            ' Label3 caption.
            Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

            ' This closes the progress display opened before the loop, using the value it
            ' returned.
            pmsCloseProcess(pagenostring)

        End With

        ' The connection opened at the start is closed once the grid is complete.
        conn.Close()

        rs1 = Nothing

        GC.Collect()

    End Sub

End Class
