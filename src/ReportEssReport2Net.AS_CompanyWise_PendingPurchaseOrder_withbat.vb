Partial Public Class ReportEssReport2Net

#Region "Report Functions"

    ''' <summary>
    ''' Builds the pending purchase order grid on myform for orders dated cdt1 to cdt2, limited to
    ''' the party codes in cCode and the product codes in pcode. Each result row shows the ordered
    ''' quantity and amount, what has been received through purchases (plus transfers in when
    ''' includeTin is set), and the pending difference. When grpCmp is set, rows are grouped under a
    ''' heading per company with per-company subtotals. A grand total is added at the end. p_Dt1,
    ''' p_Dt2 and RptMenuPath, RptLegend are not read here.
    ''' </summary>
    Private Sub AS_CompanyWise_PendingPurchaseOrder_withbat(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal cCode As String, ByVal pcode As String, Optional ByVal grpCmp As Boolean = False, Optional ByVal includeTin As Boolean = False, Optional ByVal SearchOn As String = "sdate", Optional ByVal LoginOperator As String = "", Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0, Optional ByVal pmsUseFastMode As Boolean = False)
        ' With Resume Next, a failing statement is skipped and the next one runs, so a bad query
        ' or a missing field leaves cells blank or zero instead of stopping the report.
        On Error Resume Next

        Dim pmsErrlog As New clsPmsErrorLog

        Dim myconn As New ADODB.Connection, i As Integer, rowno As Long, recPos As Integer
        Dim strCurrTaskStatus As String
        Dim lngProcessID1 As Integer
        ' The connection stays open for the whole run and is closed either at the end of the
        ' method or on the early-exit path inside the loop.
        myconn.Open(constring)
        Dim rs As New ADODB.Recordset

        ' LetterFormat 0 shows the form on screen. Any other value keeps it hidden while the grid
        ' is filled, and the same choice is applied again after filling.
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        Dim Query As String
        Dim dataCache As Object
        ' Rebuilds the title font with the label's current face and size so that only the style
        ' changes to bold.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        ' The title differs only in the word "Company Wise". The dates are shown as dd/MM/yy,
        ' while the query below uses a separate MM/dd/yyyy form.
        If grpCmp = True Then
            myform.Label3.Text = "Pending Purchase Order Company Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Else
            myform.Label3.Text = "Pending Purchase Order From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        End If

        myform.Text = "Pending Purchase Order Report"

        With myform
            With .MSHFlexGrid1
                ' In grouped mode row 1 starts as an empty spacer under the header, so the first
                ' company heading lands on row 2. Ungrouped detail rows start straight at row 1.
                If grpCmp = True Then
                    .Rows = 2
                Else
                    .Rows = 1
                End If
                ' Twelve columns, indexed 0 to 11. Index 0 is the company, 1 to 5 identify the
                ' product and batch, 6 to 8 hold quantities and 9 to 11 hold amounts. Every
                ' row-writing call below relies on these indexes.
                .set_Cols(12)

                .set_TextMatrix(0, 0, "COMPANY NAME")
                .set_ColAlignment(0, 1)
                .set_ColAlignmentFixed(0, 1)
                .set_ColWidth(0, 2500)

                .set_TextMatrix(0, 1, "PCODE")
                .set_ColAlignment(1, 1)
                .set_ColAlignmentFixed(1, 1)
                .set_ColWidth(1, 1000)

                .set_TextMatrix(0, 2, "PNO1")
                .set_ColAlignment(2, 1)
                .set_ColAlignmentFixed(2, 1)
                .set_ColWidth(2, 800)

                .set_TextMatrix(0, 3, "PRODUCT NAME")
                .set_ColAlignment(3, 1)
                .set_ColAlignmentFixed(3, 1)
                .set_ColWidth(3, 2500)

                ' This column's heading text comes from BatchName for the current connection
                ' rather than a fixed caption.
                .set_TextMatrix(0, 4, BatchName(constring))
                .set_ColAlignment(4, 1)
                .set_ColWidth(4, 1000)

                .set_TextMatrix(0, 5, "PACKING")
                .set_ColAlignment(5, 1)
                .set_ColAlignmentFixed(5, 1)
                .set_ColWidth(5, 1000)

                .set_TextMatrix(0, 6, "ORD QTY")
                ' Alignment 7 right-aligns the numeric columns 6 to 11. The text columns use 1.
                .set_ColAlignment(6, 7)
                .set_ColAlignmentFixed(6, 7)
                .set_ColWidth(6, 1200)

                .set_TextMatrix(0, 7, "REC QTY")
                .set_ColAlignment(7, 7)
                .set_ColAlignmentFixed(7, 7)
                .set_ColWidth(7, 1200)

                .set_TextMatrix(0, 8, "PEND QTY")
                .set_ColAlignment(8, 7)
                .set_ColAlignmentFixed(8, 7)
                .set_ColWidth(8, 1200)

                .set_TextMatrix(0, 9, "ORD AMT")
                .set_ColAlignment(9, 7)
                .set_ColAlignmentFixed(9, 7)
                .set_ColWidth(9, 1600)

                .set_TextMatrix(0, 10, "REC AMT")
                .set_ColAlignment(10, 7)
                .set_ColAlignmentFixed(10, 7)
                .set_ColWidth(10, 1600)

                .set_TextMatrix(0, 11, "PEND AMT")
                .set_ColAlignment(11, 7)
                .set_ColAlignmentFixed(11, 7)
                .set_ColWidth(11, 1600)

                Dim cb3 As String = ""

                ' The sort order matters: grouping below detects a new company only by comparing
                ' each row's company name with the previous one. Ordering by party name therefore
                ' keeps each company's rows contiguous.
                cb3 = "order by party.pname, product.pname,stock.batchno"

                ' The RIGHT OUTER JOINs keep every order line even when its product or party row
                ' is missing, so CompanyName can be null and is shown as BLANK later. Ordered
                ' quantity adds free quantity, with a null free value counted as 0. The dates are
                ' written as Jet #MM/dd/yyyy# literals, and cCode and pcode are inserted as-is, so
                ' they must already be comma-separated lists that are valid inside IN ( ).
                Query = "SELECT party.pname AS CompanyName, companyorder.pcode, product.pname,stock.batchno, " & _
                        "product.pno1,product.pno,  SUM(companyorderdetail.quantity+iif(isnull(companyorderdetail.free),0,companyorderdetail.free)) AS OrdQty, SUM(companyorderdetail.amount) AS OrdAmt, " & _
                        " product.pack1, product.pack2" & _
                        " FROM ((product RIGHT OUTER JOIN companyorderdetail ON product.pno1 = companyorderdetail.pno1) RIGHT OUTER JOIN " & _
                        "(party RIGHT OUTER JOIN companyorder ON party.pcode = companyorder.pcode) ON companyorderdetail.sno = companyorder.sno) " & _
                        "left join stock on  companyorderdetail.pno1=stock.pno1 and companyorderdetail.batchno=stock.batchno " & _
                        " where companyorder.[date] between #" & Format$(cdt1, "MM\/dd\/yyyy") & _
                        "# and #" & Format$(cdt2, "MM\/dd\/yyyy") & "#" _
                 & " and  companyorder.pcode in (" & cCode & ")" _
                 & " and companyorderdetail.pno1 in (" & pcode & ")" _
                 & " GROUP BY party.pname, companyorder.pcode, product.pname,stock.batchno, product.pno1,product.pno, product.pack1, product.pack2 " _
                 & cb3

                ' Makes sure any earlier recordset is closed before a fresh one is created for
                ' this query.
                If rs.State = 1 Then rs.Close()
                rs = Nothing

                rs = New ADODB.Recordset
                ' A static cursor is used so that RecordCount and AbsolutePosition return real
                ' values; the loop relies on both.
                rs.Open(Query, myconn, ADODB.CursorTypeEnum.adOpenStatic)

                ' The Total* variables are per-company subtotals, reset at each company change.
                ' The Grand* variables accumulate over every detail row. i counts companies when
                ' grouped and detail rows otherwise, and it decides whether a grand total row is
                ' written.
                Dim tComp As String = "", RowCount As Long = 0, TComQty As Long = 0
                Dim TotalReceivedQuantity As Double = 0, TotalPendingQuantity As Double = 0, TotalOrderedAmount As Double = 0, TotalReceivedAmount As Double = 0, TotalPendingAmount As Double = 0
                Dim GrandRowCount As Long = 0, GTComQty As Long = 0
                Dim GrandTotalReceivedQuantity As Double = 0, GrandTotalPendingQuantity As Double = 0, GrandTotalOrderedAmount As Double = 0
                Dim GrandTotalReceivedAmount As Double = 0, GrandTotalPendingAmount As Double = 0

                ' Fast mode suspends grid repainting until the end. It also creates one dictionary
                ' that every cached lookup in this run shares, so repeated lookups can reuse
                ' earlier results.
                If pmsUseFastMode = True Then
                    dataCache = CreateObject("Scripting.Dictionary")
                    .Redraw = False
                End If

                Dim InCoupon As String
                If rs.RecordCount > 0 Then
                    While Not rs.EOF
                        ' AbsolutePosition is 1-based, so the first record opens the progress
                        ' display and every later record polls it instead.
                        recPos = rs.AbsolutePosition
                        rowno = recPos
                        strCurrTaskStatus = "Pending Purchase Order From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                        If Val(rowno) = 1 Then
                            lngProcessID1 = pmsSetProcess("Please Wait !!! Preparing Report.....", strCurrTaskStatus)
                        Else
                            ' A True status ends the report early. The recordset, the connection
                            ' and the progress display are closed, and the rows written so far
                            ' stay in the grid.
                            If pmsProcessStatus(lngProcessID1, "") = True Then
                                rs.Close()
                                myconn.Close()
                                pmsCloseProcess(lngProcessID1)
                                Exit Sub
                            End If
                        End If

                        InCoupon = "Gathering Information....."
                        If grpCmp = True Then
                            ' tComp starts empty, so the first record always gets a heading. After
                            ' that, a heading is added only when the company name, with null
                            ' mapped to BLANK, differs from the last one.
                            If tComp = "" Or tComp <> IIf(IsDBNull(rs("CompanyName").Value) = True, "BLANK", rs("CompanyName").Value) Then
                                .Rows = .Rows + 1
                                ' The heading goes in column 3, the product name column, because
                                ' column 0 is hidden at the end in grouped mode.
                                .set_TextMatrix(.Rows - 1, 3, IIf(IsDBNull(rs("CompanyName").Value) = True, "BLANK", rs("CompanyName").Value))
                                .Row = .Rows - 1
                                .Col = 3
                                .CellBackColor = System.Drawing.Color.Yellow
                                .CellFontBold = True

                                ' Subtotals are also reset at the footer check further down.
                                ' Resetting here as well makes the first group start from zero.
                                tComp = IIf(IsDBNull(rs("CompanyName").Value) = True, "BLANK", rs("CompanyName").Value)
                                RowCount = 0
                                TComQty = 0
                                TotalReceivedQuantity = 0
                                TotalPendingQuantity = 0
                                TotalOrderedAmount = 0
                                TotalReceivedAmount = 0
                                TotalPendingAmount = 0
                                i = i + 1
                            End If
                        End If

                        ' Each record adds exactly one detail row. The row is always the last grid
                        ' row, so every cell below is written at Rows - 1.
                        .Rows = .Rows + 1
                        .set_TextMatrix(.Rows - 1, 0, IIf(IsDBNull(rs("CompanyName").Value) = True, "BLANK", rs("CompanyName").Value))
                        .set_TextMatrix(.Rows - 1, 1, IIf(IsDBNull(rs("pno").Value) = True, "", rs("pno").Value))
                        .set_TextMatrix(.Rows - 1, 2, rs.Fields("pno1").Value)
                        .set_TextMatrix(.Rows - 1, 3, rs.Fields("pname").Value)
                        .set_TextMatrix(.Rows - 1, 4, rs.Fields("batchno").Value.ToString())
                        ' Packing is shown as pack1 X pack2; for example, 10 and 15 show as "10 X
                        ' 15".
                        .set_TextMatrix(.Rows - 1, 5, rs.Fields("pack1").Value & " X " & rs.Fields("pack2").Value)
                        .set_TextMatrix(.Rows - 1, 6, rs.Fields("ordQty").Value)
                        ' TComQty and GTComQty are Long, so adding the ordered quantity to them
                        ' converts it to a whole number. The received and pending totals are
                        ' Double.
                        TComQty = TComQty + rs.Fields("ordqty").Value
                        GTComQty = GTComQty + rs.Fields("ordqty").Value
                        ' The received quantity comes from purchasedetail, summing billed plus
                        ' free quantity with a null free value counted as 0. The cached helper is
                        ' used in fast mode and the plain helper otherwise, and both take the same
                        ' table and SUM expression.
                        Dim SQty As Double = 0
                        If pmsUseFastMode = True Then
                            SQty = AS_GetDataFromPurchaseTIN_withbat_Cached(dataCache, CInt(IsDBNull(rs.Fields("pno1").Value)), CStr(IsDBNull(rs.Fields("batchno").Value)), CInt(IsDBNull(rs.Fields("pcode").Value)), "purchasedetail", "SUM(purchasedetail.qtybilled + iif(isnull(purchasedetail.qtyfree),0,purchasedetail.qtyfree))", SearchOn, constring)
                        Else
                            SQty = AS_GetDataFromPurchaseTIN_withbat(CInt(IsDBNull(rs.Fields("pno1").Value)), CStr(IsDBNull(rs.Fields("batchno").Value)), CInt(IsDBNull(rs.Fields("pcode").Value)), "purchasedetail", "SUM(purchasedetail.qtybilled + iif(isnull(purchasedetail.qtyfree),0,purchasedetail.qtyfree))", SearchOn, constring)
                        End If

                        ' When includeTin is set, the matching transfer-in quantity is added on
                        ' top, so received = purchases + transfers in.
                        If includeTin = True Then
                            If pmsUseFastMode = True Then
                                SQty = SQty + AS_GetDataFromPurchaseTIN_withbat_Cached(dataCache, CInt(IsDBNull(rs.Fields("pno1").Value)), CStr(IsDBNull(rs.Fields("batchno").Value)), CInt(IsDBNull(rs.Fields("pcode").Value)), "transferindetail", "SUM(transferindetail.qtybilled + iif(isnull(transferindetail.qtyfree),0,transferindetail.qtyfree))", SearchOn, constring)
                            Else
                                SQty = SQty + AS_GetDataFromPurchaseTIN_withbat(CInt(IsDBNull(rs.Fields("pno1").Value)), CStr(IsDBNull(rs.Fields("batchno").Value)), CInt(IsDBNull(rs.Fields("pcode").Value)), "transferindetail", "SUM(transferindetail.qtybilled + iif(isnull(transferindetail.qtyfree),0,transferindetail.qtyfree))", SearchOn, constring)
                            End If
                        End If

                        .set_TextMatrix(.Rows - 1, 7, SQty)
                        TotalReceivedQuantity = TotalReceivedQuantity + SQty
                        GrandTotalReceivedQuantity = GrandTotalReceivedQuantity + SQty
                        ' Pending = ordered minus received. For example, 100 ordered and 60
                        ' received shows 40; over-receipt gives a negative figure. The same
                        ' difference is added to both the subtotal and the grand total.
                        .set_TextMatrix(.Rows - 1, 8, rs.Fields("ordQty").Value - SQty)
                        TotalPendingQuantity = TotalPendingQuantity + rs.Fields("ordQty").Value - SQty
                        GrandTotalPendingQuantity = GrandTotalPendingQuantity + rs.Fields("ordQty").Value - SQty
                        ' Amount cells are formatted to two decimals ("#0.00"), while the running
                        ' sums keep full precision.
                        .set_TextMatrix(.Rows - 1, 9, Format(rs.Fields("ordamt").Value, "#0.00"))
                        TotalOrderedAmount = TotalOrderedAmount + rs.Fields("ordamt").Value
                        GrandTotalOrderedAmount = GrandTotalOrderedAmount + rs.Fields("ordamt").Value
                        Dim SAmt As Double

                        ' The received amount follows the same pattern as the quantity but sums
                        ' purchasedetail.total, plus transferindetail.total when includeTin is
                        ' set.
                        If pmsUseFastMode = True Then
                            SAmt = AS_GetDataFromPurchaseTIN_withbat_Cached(dataCache, CInt(IsDBNull(rs.Fields("pno1").Value)), CStr(IsDBNull(rs.Fields("batchno").Value)), CInt(IsDBNull(rs.Fields("pcode").Value)), "purchasedetail", "SUM(purchasedetail.total)", SearchOn, constring)
                        Else
                            SAmt = AS_GetDataFromPurchaseTIN_withbat(CInt(IsDBNull(rs.Fields("pno1").Value)), CStr(IsDBNull(rs.Fields("batchno").Value)), CInt(IsDBNull(rs.Fields("pcode").Value)), "purchasedetail", "SUM(purchasedetail.total)", SearchOn, constring)
                        End If

                        If includeTin = True Then
                            If pmsUseFastMode = True Then
                                SAmt = SAmt + AS_GetDataFromPurchaseTIN_withbat_Cached(dataCache, CInt(IsDBNull(rs.Fields("pno1").Value)), CStr(IsDBNull(rs.Fields("batchno").Value)), CInt(IsDBNull(rs.Fields("pcode").Value)), "transferindetail", "SUM(transferindetail.total)", SearchOn, constring)
                            Else
                                SAmt = SAmt + AS_GetDataFromPurchaseTIN_withbat(CInt(IsDBNull(rs.Fields("pno1").Value)), CStr(IsDBNull(rs.Fields("batchno").Value)), CInt(IsDBNull(rs.Fields("pcode").Value)), "transferindetail", "SUM(transferindetail.total)", SearchOn, constring)
                            End If
                        End If

                        .set_TextMatrix(.Rows - 1, 10, Format(SAmt, "#0.00"))
                        TotalReceivedAmount = TotalReceivedAmount + SAmt
                        GrandTotalReceivedAmount = GrandTotalReceivedAmount + SAmt
                        ' Pending amount = ordered amount minus received amount. For example,
                        ' 5000.00 − 3200.50 shows 1799.50.
                        .set_TextMatrix(.Rows - 1, 11, Format(rs.Fields("ordamt").Value - SAmt, "#0.00"))
                        TotalPendingAmount = TotalPendingAmount + rs.Fields("ordamt").Value - SAmt
                        GrandTotalPendingAmount = GrandTotalPendingAmount + rs.Fields("ordamt").Value - SAmt

                        RowCount = RowCount + 1
                        GrandRowCount = GrandRowCount + 1
                        ' In ungrouped mode i counts detail rows. In grouped mode it was already
                        ' counted once per company heading.
                        If grpCmp = False Then
                            i = i + 1
                        End If

                        ' The cursor moves forward before the group check so that the next
                        ' record's company can be compared with the current one.
                        rs.MoveNext()
                        If grpCmp = True Then
                            Dim sCompName As String = ""

                            ' At the end of the records the next name is set to "". tComp is never
                            ' empty once a heading exists (null names became BLANK), so the last
                            ' company's footer is always triggered.
                            If rs.EOF = True Then
                                sCompName = ""
                            Else
                                sCompName = IIf(IsDBNull(rs("CompanyName").Value) = True, "BLANK", rs("CompanyName").Value)
                            End If

                            If tComp <> sCompName Then
                                ' A subtotal row is written only when the company has two or more
                                ' detail rows. A single-row company gets no footer, but its totals
                                ' are still reset below.
                                If RowCount > 1 Then
                                    .Rows = .Rows + 1
                                    .ROW = .Rows - 1
                                    .col = 3
                                    .cellfontbold = True
                                    .set_TextMatrix(.Rows - 1, 3, "COMP TOTAL : " & CStr(RowCount))

                                    .ROW = .Rows - 1
                                    .col = 6
                                    .cellfontbold = True
                                    .set_TextMatrix(.Rows - 1, 6, CStr(TComQty))

                                    .ROW = .Rows - 1
                                    .col = 7
                                    .cellfontbold = True
                                    .set_TextMatrix(.Rows - 1, 7, CStr(TotalReceivedQuantity))

                                    .ROW = .Rows - 1
                                    .col = 8
                                    .cellfontbold = True
                                    .set_TextMatrix(.Rows - 1, 8, CStr(TotalPendingQuantity))

                                    .ROW = .Rows - 1
                                    .col = 9
                                    .cellfontbold = True
                                    .set_TextMatrix(.Rows - 1, 9, Format(TotalOrderedAmount, "#0.00"))

                                    .ROW = .Rows - 1
                                    .col = 10
                                    .cellfontbold = True
                                    .set_TextMatrix(.Rows - 1, 10, Format(TotalReceivedAmount, "#0.00"))

                                    .ROW = .Rows - 1
                                    .col = 11
                                    .cellfontbold = True
                                    .set_TextMatrix(.Rows - 1, 11, Format(TotalPendingAmount, "#0.00"))

                                    ' The footer's label and figure cells are bold and italic,
                                    ' which sets them apart from the bold yellow heading and
                                    ' grand-total cells.
                                    .Row = .Rows - 1
                                    .Col = 3
                                    .CellFontBold = True
                                    .CellFontItalic = True
                                    .Col = 6
                                    .CellFontItalic = True
                                    .Col = 7
                                    .CellFontItalic = True
                                    .Col = 8
                                    .CellFontItalic = True
                                    .Col = 9
                                    .CellFontItalic = True
                                    .Col = 10
                                    .CellFontItalic = True
                                    .Col = 11
                                    .CellFontItalic = True
                                End If

                                ' Subtotals are cleared whenever the company changes, whether or
                                ' not a footer was written, so nothing carries into the next
                                ' company.
                                RowCount = 0
                                TComQty = 0
                                TotalReceivedQuantity = 0
                                TotalPendingQuantity = 0
                                TotalOrderedAmount = 0
                                TotalReceivedAmount = 0
                                TotalPendingAmount = 0
                            End If
                        End If
                    End While
                End If

                ' A grand total appears only when i exceeds 1, meaning at least two companies in
                ' grouped mode or at least two detail rows otherwise.
                If i > 1 Then
                    ' Three rows are appended and the totals go in the middle one, leaving a blank
                    ' row on each side. For example, Rows 10 becomes 13, with totals on row 11 and
                    ' rows 10 and 12 left empty.
                    .Rows = .Rows + 3
                    If grpCmp = True Then
                        ' In grouped mode the label goes in column 3 because column 0 is about to
                        ' be hidden. Ungrouped, it uses column 0.
                        .set_TextMatrix(.Rows - 2, 3, "G TOTAL : " & CStr(GrandRowCount))
                        .Row = .Rows - 2
                        .Col = 3
                        .CellBackColor = System.Drawing.Color.Yellow
                        .CellFontBold = True
                    Else
                        .set_TextMatrix(.Rows - 2, 0, "G TOTAL : " & CStr(GrandRowCount))
                        .Row = .Rows - 2
                        .Col = 0
                        .CellBackColor = System.Drawing.Color.Yellow
                        .CellFontBold = True
                    End If

                    .set_TextMatrix(.Rows - 2, 6, CStr(GTComQty))
                    .set_TextMatrix(.Rows - 2, 7, CStr(GrandTotalReceivedQuantity))
                    .set_TextMatrix(.Rows - 2, 8, CStr(GrandTotalPendingQuantity))
                    .set_TextMatrix(.Rows - 2, 9, Format(GrandTotalOrderedAmount, "#0.00"))
                    .set_TextMatrix(.Rows - 2, 10, Format(GrandTotalReceivedAmount, "#0.00"))
                    .set_TextMatrix(.Rows - 2, 11, Format(GrandTotalPendingAmount, "#0.00"))

                    ' Each grand-total figure cell is highlighted yellow and bold individually,
                    ' because these cell properties apply only to the current Row/Col.
                    .Row = .Rows - 2
                    .Col = 6
                    .CellBackColor = System.Drawing.Color.Yellow
                    .CellFontBold = True
                    .Col = 7
                    .CellBackColor = System.Drawing.Color.Yellow
                    .CellFontBold = True
                    .Col = 8
                    .CellBackColor = System.Drawing.Color.Yellow
                    .CellFontBold = True
                    .Col = 9
                    .CellBackColor = System.Drawing.Color.Yellow
                    .CellFontBold = True
                    .Col = 10
                    .CellBackColor = System.Drawing.Color.Yellow
                    .CellFontBold = True
                    .Col = 11
                    .CellBackColor = System.Drawing.Color.Yellow
                    .CellFontBold = True
                End If
                If grpCmp = True Then
                    ' Setting the width to 0 hides the company column in grouped mode, where the
                    ' company already appears in the heading rows.
                    .set_ColWidth(0, 0)
                End If
                .FixedCols = 0
                .FixedRows = 1

                ' Puts the selection on the first content row: the first company heading (row 2)
                ' when grouped, or the first detail row (row 1) otherwise.
                If grpCmp = True Then
                    .Col = 3
                    .Row = 2
                Else
                    .Col = 0
                    .Row = 1
                End If
                ' Repainting resumes only if fast mode turned it off, so the finished grid is
                ' drawn once.
                If pmsUseFastMode = True Then .Redraw = True
            End With

            ' Logs the report title and up to the first 200 characters of the caption, which
            ' include the date range, against the operator.
            WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

            ' Closes the progress display opened on the first record. If no records were read,
            ' lngProcessID1 is still 0 here.
            pmsCloseProcess(lngProcessID1)

            If LetterFormat = 0 Then
                myform.Show()
            Else
                myform.Hide()
            End If
        End With

        ' Releases the connection and recordset once the grid is filled. The grid keeps its own
        ' copies of the written values.
        myconn.Close()
        rs = Nothing
        GC.Collect()
    End Sub
#End Region

End Class
