Imports pmsDataProcessingDll.SK_ModGlobal
Imports ADODB
Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Lists company purchase orders dated cdt1..cdt2 per product, showing ordered, received and
    ''' pending quantity and amount. With grpCmp set, rows get company headings and subtotals; a
    ''' grand total can follow in either mode. cCode and pcode are pasted into SQL IN lists for the
    ''' order party and the product, so each must be a non-empty, comma-separated list in SQL form.
    ''' </summary>
    Private Sub AS_CompanyWise_PendingPurchaseOrder_220511(ByVal myform As Object, ByVal constring As String, _
                                                           ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, _
                                                           ByVal cdt1 As Date, ByVal cdt2 As Date, _
                                                           ByVal cCode As String, ByVal pcode As String, _
                                                           Optional ByVal grpCmp As Boolean = False, _
                                                           Optional ByVal includeTin As Boolean = False, _
                                                           Optional ByVal SearchOn As String = "sdate", _
                                                           Optional ByVal LoginOperator As String = "", _
                                                           Optional ByVal RptMenuPath As String = "", _
                                                           Optional ByVal RptLegend As String = "", _
                                                           Optional ByVal LetterFormat As Int32 = 0)
        On Error Resume Next
        Dim pmsErrHnd As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim rsc As New ADODB.Recordset
        ' LetterFormat 0 shows the form. Any other value keeps the form hidden while the grid is
        ' still filled.
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, _
                                      myform.Label3.Font.size, FontStyle.Bold)
        If grpCmp = True Then
            myform.Label3.Text = "Pending Purchase Order Company Wise" & _
                " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Else
            myform.Label3.Text = "Pending Purchase Order" & _
                " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        End If
        Dim msg As String
        Dim p As Integer
        Dim imax As Integer
        Dim strsql As String
        myform.Text = "Pending Purchase Order Report"
        With myform.MSHFlexGrid1
            ' Grouped mode starts with Rows = 2, leaving row 1 blank before the first company
            ' heading. Ungrouped mode starts with Rows = 1, so data begins on row 1. The selection
            ' at the end follows the same split.
            If grpCmp = True Then
                .Rows = 2
            Else
                .Rows = 1
            End If
            .Cols = 11
            .TextMatrix(0, 0) = "COMPANY NAME" : .ColAlignment(0) = 1 : .ColAlignmentFixed(0) = 1 : .ColWidth(0) = 2000
            .TextMatrix(0, 1) = "PCODE" : .ColAlignment(1) = 1 : .ColAlignmentFixed(1) = 1 : .ColWidth(1) = 1000
            .TextMatrix(0, 2) = "PNO1" : .ColAlignment(2) = 1 : .ColAlignmentFixed(2) = 1 : .ColWidth(2) = 800
            .TextMatrix(0, 3) = "COMPANY / PRODUCT" : .ColAlignment(3) = 1 : .ColAlignmentFixed(3) = 1 : .ColWidth(3) = 2500
            .TextMatrix(0, 4) = "PACKING" : .ColAlignment(4) = 1 : .ColAlignmentFixed(4) = 1 : .ColWidth(4) = 1000
            .TextMatrix(0, 5) = "ORD QTY" : .ColAlignment(5) = 7 : .ColAlignmentFixed(5) = 7 : .ColWidth(5) = 1200
            .TextMatrix(0, 6) = "REC QTY" : .ColAlignment(6) = 7 : .ColAlignmentFixed(6) = 7 : .ColWidth(6) = 1200
            .TextMatrix(0, 7) = "PEND QTY" : .ColAlignment(7) = 7 : .ColAlignmentFixed(7) = 7 : .ColWidth(7) = 1200
            .TextMatrix(0, 8) = "ORD AMT" : .ColAlignment(8) = 7 : .ColAlignmentFixed(8) = 7 : .ColWidth(8) = 1600
            .TextMatrix(0, 9) = "REC AMT" : .ColAlignment(9) = 7 : .ColAlignmentFixed(9) = 7 : .ColWidth(9) = 1600
            .TextMatrix(0, 10) = "PEND AMT" : .ColAlignment(10) = 7 : .ColAlignmentFixed(10) = 7 : .ColWidth(10) = 1600


            Dim SortByDate As String = ""
            SortByDate = "order by party.pname, product.pname"

            ' Ordered quantity is order quantity plus free quantity, with a null free counted as
            ' 0. It is summed together with amount per company, party code and product. Rows are
            ' sorted by company name and then product, so each company's rows are contiguous for
            ' the break test.
            strsql = "SELECT party.pname AS CompanyName, companyorder.pcode, product.pname, product.pno1,product.pno, " & _
               " SUM(companyorderdetail.quantity+iif(isnull(companyorderdetail.free),0,companyorderdetail.free)) AS OrdQty, SUM(companyorderdetail.amount) AS OrdAmt, " & _
               " product.pack1, product.pack2 " & _
               "FROM ((product RIGHT OUTER JOIN companyorderdetail ON product.pno1 = companyorderdetail.pno1) " & _
               "RIGHT OUTER JOIN (party RIGHT OUTER JOIN companyorder ON party.pcode = " & _
               "companyorder.pcode) ON companyorderdetail.sno = companyorder.sno) " & _
               "where companyorder.[date] between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & _
               "# and " & _
               " companyorder.pcode in (" & cCode & ") and companyorderdetail.pno1 in (" & pcode & ") " & _
               "GROUP BY party.pname, companyorder.pcode, product.pname, product.pno1,product.pno, product.pack1, product.pack2 " & SortByDate

            If rsc.State = 1 Then rsc.Close()
            rsc = Nothing
            rsc = New ADODB.Recordset
            rsc.Open(strsql, cn, CursorTypeEnum.adOpenStatic)
            Dim bCompany As String = ""
            Dim ctTot, cOrdQty As Long
            Dim cRecQty, cPendQty, cOrdAmt, cRecAmt, cPendAmt As Double
            Dim GctTot, GtOrdQty As Long
            Dim GtRecQty, GtPendQty, GtOrdAmt, GtRecAmt, GtPendAmt As Double
            ctTot = 0 : cOrdQty = 0
            cRecQty = 0 : cPendQty = 0 : cOrdAmt = 0 : cRecAmt = 0 : cPendAmt = 0
            GctTot = 0 : GtOrdQty = 0
            GtRecQty = 0 : GtPendQty = 0 : GtOrdAmt = 0 : GtRecAmt = 0 : GtPendAmt = 0
            ' AbsolutePosition is 1-based, so record 1 opens the progress window and every later
            ' record polls it. A cancel closes the window, the recordset and the connection, then
            ' leaves before any totals are written.
            If rsc.RecordCount > 0 Then
                Do While Not rsc.EOF
                    Dim i As Integer = rsc.AbsolutePosition
                    Dim X As Long = i
                    msg = "Pending Purchase Order From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    If Val(X) = 1 Then
                        p = pmsSetProcess("Please Wait !!! Preparing Report.....", msg)
                    Else
                        If pmsProcessStatus(p, "") Then
                            pmsCloseProcess(p)
                            If rsc.State = ADODB.ObjectStateEnum.adStateOpen Then rsc.Close()
                            cn.Close()
                            rsc = Nothing
                            Exit Sub
                        End If
                    End If
                    Dim myStr As String
                    myStr = "Gathering Information....."
                    If grpCmp = True Then
                        ' A null company name is read as "BLANK" everywhere, so all nulls form one
                        ' group. A new name adds a yellow bold heading in column 3, resets the
                        ' company accumulators and counts one more company in imax.
                        If bCompany = "" Or bCompany <> IIf(IsDBNull(rsc.Fields("CompanyName").Value), "BLANK", rsc.Fields("CompanyName").Value) Then
                            .Rows = .Rows + 1
                            .TextMatrix(.Rows - 1, 3) = IIf(IsDBNull(rsc.Fields("CompanyName").Value), "BLANK", rsc.Fields("CompanyName").Value)
                            .Row = .Rows - 1 : .Col = 3
                            .CellBackColor = Color.Yellow
                            .CellFontBold = True
                            bCompany = IIf(IsDBNull(rsc.Fields("CompanyName").Value), "BLANK", rsc.Fields("CompanyName").Value)
                            ctTot = 0 : cOrdQty = 0
                            cRecQty = 0 : cPendQty = 0 : cOrdAmt = 0 : cRecAmt = 0 : cPendAmt = 0
                            imax += 1
                        End If
                    End If
                    ' Each detail row shows the company, pno, pno1, name and packing as "pack1 X
                    ' pack2" in columns 0 to 4. Ordered quantity and amount are added to both the
                    ' company and the grand totals.
                    .Rows = .Rows + 1
                    .TextMatrix(.Rows - 1, 0) = IIf(IsDBNull(rsc.Fields("CompanyName").Value), "BLANK", rsc.Fields("CompanyName").Value)
                    .TextMatrix(.Rows - 1, 1) = IIf(IsDBNull(rsc.Fields("pno").Value), "", rsc.Fields("pno").Value)
                    .TextMatrix(.Rows - 1, 2) = rsc.Fields("pno1").Value
                    .TextMatrix(.Rows - 1, 3) = rsc.Fields("pname").Value
                    .TextMatrix(.Rows - 1, 4) = rsc.Fields("pack1").Value & " X " & rsc.Fields("pack2").Value
                    .TextMatrix(.Rows - 1, 5) = rsc.Fields("ordQty").Value
                    cOrdQty += rsc.Fields("ordqty").Value
                    GtOrdQty += rsc.Fields("ordqty").Value
                    Dim rowRecQty As Double = 0
                    ' Received quantity comes from AS_GetDataFromPurchaseTIN_220511 for this
                    ' product and party, using the billed-plus-free sum over purchasedetail. With
                    ' includeTin, the same sum over transferindetail is added. SearchOn is passed
                    ' through unchanged.
                    rowRecQty = AS_GetDataFromPurchaseTIN_220511(rsc.Fields("pno1").Value, rsc.Fields("pcode").Value, _
                                                               "purchasedetail", "SUM(purchasedetail.qtybilled + iif(isnull(purchasedetail.qtyfree),0,purchasedetail.qtyfree))", _
                                                               SearchOn, constring)
                    If includeTin = True Then
                        rowRecQty += AS_GetDataFromPurchaseTIN_220511(rsc.Fields("pno1").Value, rsc.Fields("pcode").Value, _
                                                                    "transferindetail", "SUM(transferindetail.qtybilled + iif(isnull(transferindetail.qtyfree),0,transferindetail.qtyfree))", _
                                                                    SearchOn, constring)
                    End If
                    .TextMatrix(.Rows - 1, 6) = rowRecQty
                    cRecQty += rowRecQty
                    GtRecQty += rowRecQty
                    ' Pending quantity is ordered minus received. For example, 90 ordered plus 10
                    ' free gives 100, and 60 received leaves 40. The result goes negative when
                    ' more was received than ordered.
                    .TextMatrix(.Rows - 1, 7) = rsc.Fields("ordQty").Value - rowRecQty
                    cPendQty = cPendQty + rsc.Fields("ordQty").Value - rowRecQty
                    GtPendQty = GtPendQty + rsc.Fields("ordQty").Value - rowRecQty
                    .TextMatrix(.Rows - 1, 8) = Format(rsc.Fields("ordamt").Value, "#0.00")
                    cOrdAmt += rsc.Fields("ordamt").Value
                    GtOrdAmt += rsc.Fields("ordamt").Value
                    Dim cRectk As Double
                    ' Received amount is fetched the same way from the summed detail total.
                    ' Pending amount is order amount minus received amount, for example 1500.00 -
                    ' 900.00 = 600.00.
                    cRectk = AS_GetDataFromPurchaseTIN_220511(rsc.Fields("pno1").Value, rsc.Fields("pcode").Value, _
                                                               "purchasedetail", "SUM(purchasedetail.total)", _
                                                               SearchOn, constring)
                    If includeTin = True Then
                        cRectk += AS_GetDataFromPurchaseTIN_220511(rsc.Fields("pno1").Value, rsc.Fields("pcode").Value, _
                                                                    "transferindetail", "SUM(transferindetail.total)", _
                                                                    SearchOn, constring)
                    End If
                    .TextMatrix(.Rows - 1, 9) = Format(cRectk, "#0.00")
                    cRecAmt += cRectk
                    GtRecAmt += cRectk
                    .TextMatrix(.Rows - 1, 10) = Format(rsc.Fields("ordamt").Value - cRectk, "#0.00")
                    cPendAmt = cPendAmt + rsc.Fields("ordamt").Value - cRectk
                    GtPendAmt = GtPendAmt + rsc.Fields("ordamt").Value - cRectk

                    ctTot += 1 : GctTot += 1
                    ' imax counts companies in grouped mode and rows otherwise; both feed the
                    ' grand-total test below.
                    If grpCmp = False Then imax = imax + 1
                    rsc.MoveNext()
                    ' After MoveNext, the next company is peeked (empty at EOF) so the current
                    ' company's subtotal is written while its totals are still held. The subtotal
                    ' row appears only for companies with more than one product row, but the
                    ' accumulators reset on every change.
                    If grpCmp = True Then
                        Dim nbCompany As String = ""
                        If rsc.EOF = True Then
                            nbCompany = ""
                        Else
                            nbCompany = IIf(IsDBNull(rsc.Fields("CompanyName").Value), "BLANK", rsc.Fields("CompanyName").Value)
                        End If
                        If Not bCompany = nbCompany Then
                            If ctTot > 1 Then
                                .Rows = .Rows + 1
                                .ROW = .Rows - 1
                                .col = 3 : .cellfontbold = True
                                .TextMatrix(.Rows - 1, 3) = "COMP TOTAL : " & ctTot
                                .ROW = .Rows - 1
                                .col = 5 : .cellfontbold = True
                                .TextMatrix(.Rows - 1, 5) = CStr(cOrdQty)
                                .ROW = .Rows - 1
                                .col = 6 : .cellfontbold = True
                                .TextMatrix(.Rows - 1, 6) = CStr(cRecQty)
                                .ROW = .Rows - 1
                                .col = 7 : .cellfontbold = True
                                .TextMatrix(.Rows - 1, 7) = CStr(cPendQty)
                                .ROW = .Rows - 1
                                .col = 8 : .cellfontbold = True
                                .TextMatrix(.Rows - 1, 8) = Format(cOrdAmt, "#0.00")
                                .ROW = .Rows - 1
                                .col = 9 : .cellfontbold = True
                                .TextMatrix(.Rows - 1, 9) = Format(cRecAmt, "#0.00")
                                .ROW = .Rows - 1
                                .col = 10 : .cellfontbold = True
                                .TextMatrix(.Rows - 1, 10) = Format(cPendAmt, "#0.00")
                                .Row = .Rows - 1
                                .Col = 3
                                .CellFontBold = True
                                .CellFontItalic = True
                                .Col = 5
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
                            End If
                            ctTot = 0 : cOrdQty = 0
                            cRecQty = 0 : cPendQty = 0 : cOrdAmt = 0 : cRecAmt = 0 : cPendAmt = 0
                        End If
                    End If
                Loop
            End If
            ' The grand total is written only when there is more than one company (grouped) or
            ' more than one row (ungrouped). Three rows are added and the middle one is used. Its
            ' label goes in column 3 in grouped mode, because column 0 is hidden there, and in
            ' column 0 otherwise.
            If imax > 1 Then
                .Rows = .Rows + 3
                If grpCmp = True Then
                    .TextMatrix(.Rows - 2, 3) = "G TOTAL : " & GctTot
                    .Row = .Rows - 2 : .Col = 3
                    .CellBackColor = Color.Yellow
                    .CellFontBold = True
                Else
                    .TextMatrix(.Rows - 2, 0) = "G TOTAL : " & GctTot
                    .Row = .Rows - 2 : .Col = 0
                    .CellBackColor = Color.Yellow
                    .CellFontBold = True
                End If
                .TextMatrix(.Rows - 2, 5) = CStr(GtOrdQty)
                .TextMatrix(.Rows - 2, 6) = CStr(GtRecQty)
                .TextMatrix(.Rows - 2, 7) = CStr(GtPendQty)
                .TextMatrix(.Rows - 2, 8) = Format(GtOrdAmt, "#0.00")
                .TextMatrix(.Rows - 2, 9) = Format(GtRecAmt, "#0.00")
                .TextMatrix(.Rows - 2, 10) = Format(GtPendAmt, "#0.00")
                .Row = .Rows - 2 : .Col = 5
                .CellBackColor = Color.Yellow
                .CellFontBold = True
                .Col = 6
                .CellBackColor = Color.Yellow
                .CellFontBold = True
                .Col = 7
                .CellBackColor = Color.Yellow
                .CellFontBold = True
                .Col = 8
                .CellBackColor = Color.Yellow
                .CellFontBold = True
                .Col = 9
                .CellBackColor = Color.Yellow
                .CellFontBold = True
                .Col = 10
                .CellBackColor = Color.Yellow
                .CellFontBold = True
            End If
            ' Grouped mode hides column 0 by giving it zero width, since each company already has
            ' its own heading row.
            If grpCmp = True Then
                .ColWidth(0) = 0
            End If
            .FixedCols = 0
            .FixedRows = 1
            If grpCmp = True Then
                .Col = 3
                .Row = 2
            Else
                .Col = 0
                .Row = 1
            End If
        End With
        ' The form title and the first 200 characters of the label are logged under LoginOperator.
        ' The progress window and the connection are then closed.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        pmsCloseProcess(p)
        cn.Close()
        rsc = Nothing
        GC.Collect()
    End Sub

End Class
