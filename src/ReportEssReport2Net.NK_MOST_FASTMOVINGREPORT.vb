Partial Public Class ReportEssReport2Net
#Region "FAST MOVING REPORT"
    ''' <summary>
    ''' Fills myform's grid with a ranking of products for the cdt1–cdt2 range. STYPE picks the
    ''' source: 1 is sales, 2 is transfers out, and any other value adds both together. qtype picks
    ''' the ranking measure: 1 is line count, 2 is quantity and 3 is amount. OTYPE 1 ranks every
    ''' product together, and any other value sorts by company name first.
    ''' </summary>
    Public Sub NK_MOST_FASTMOVINGREPORT(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As String, ByVal OTYPE As Object, ByVal STYPE As Object, ByVal P_TPROD1 As Object, ByVal P_TPROD2 As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0) ' FASTMOVING REPORT
        ' Any runtime error is skipped and the next statement runs, so a failed query or field
        ' read leaves a partly filled grid instead of raising an error to the caller.
        On Error Resume Next
        Dim L_ErrorLog As New clsPmsErrorLog
        Dim CN As New ADODB.Connection
        CN.Open(constring)
        Dim l_row As Integer, L_Rec As Integer, l_col As Integer, L_msg As Long, l_process As String, l_mess As String
        Dim L_ProgressId As Integer
        Dim RsReport As New ADODB.Recordset
        Dim PNAME As String, OLDPNAME As String
        Dim NCOUNT As Long, NCOUNT1 As Long, NTOTAL1 As Double, NGTOTAL As Integer, NGTOTAL1 As Double
        Dim NTOTAL2 As Double, NGTOTAL2 As Double, SORTING As String
        Dim RSQUERY As String
        Dim Query As String, Qry1 As String, Qry2 As String
        With myform
            ' Only the style changes to bold. The label keeps its current font name and size.
            .Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
            .Text = "Fast Moving Report"
            .Label3.Text = "Fast Moving Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy") & " As On " & Format(Date.Today, "dd/MM/yy")
            ' Three rows are enough for the header and the empty-report case. Once the record
            ' count is known, the grid is resized.
            .MSHFlexGrid1.Rows = 3
            .MSHFlexGrid1.set_Cols(9)
            ' Row 0 holds the nine column titles set below, in the same order the data loop writes
            ' its columns.
            .MSHFlexGrid1.Fixedrows = 1
            'product 
            l_col = 0
            .MSHFlexGrid1.set_TextMatrix(0, l_col, "PRODUCT NAME")
            .MSHFlexGrid1.set_ColWidth(l_col, 3000)
            .MSHFlexGrid1.set_ColAlignment(l_col, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(l_col, 1)
            'packing
            l_col = l_col + 1
            .MSHFlexGrid1.set_TextMatrix(0, l_col, "PACKING")
            .MSHFlexGrid1.set_ColWidth(l_col, 1100)
            .MSHFlexGrid1.set_ColAlignment(l_col, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(l_col, 1)
            'TRANSACTED 
            l_col = l_col + 1
            .MSHFlexGrid1.set_TextMatrix(0, l_col, "TRANSACTED")
            .MSHFlexGrid1.set_ColWidth(l_col, 1500)
            .MSHFlexGrid1.set_ColAlignment(l_col, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(l_col, 7)
            'QTY
            l_col = l_col + 1
            .MSHFlexGrid1.set_TextMatrix(0, l_col, "QTY")
            .MSHFlexGrid1.set_ColWidth(l_col, 1100)
            .MSHFlexGrid1.set_ColAlignment(l_col, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(l_col, 7)
            'amt
            l_col = l_col + 1
            .MSHFlexGrid1.set_TextMatrix(0, l_col, "AMT")
            .MSHFlexGrid1.set_ColWidth(l_col, 1500)
            .MSHFlexGrid1.set_ColAlignment(l_col, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(l_col, 7)
            'DISC
            l_col = l_col + 1
            .MSHFlexGrid1.set_TextMatrix(0, l_col, "DISC")
            .MSHFlexGrid1.set_ColWidth(l_col, 1500)
            .MSHFlexGrid1.set_ColAlignment(l_col, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(l_col, 7)
            'NET AMT
            l_col = l_col + 1
            .MSHFlexGrid1.set_TextMatrix(0, l_col, "NET AMT")
            .MSHFlexGrid1.set_ColWidth(l_col, 1500)
            .MSHFlexGrid1.set_ColAlignment(l_col, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(l_col, 7)
            l_col = l_col + 1
            .MSHFlexGrid1.set_TextMatrix(0, l_col, "COMPANY")
            .MSHFlexGrid1.set_ColWidth(l_col, 2000)
            .MSHFlexGrid1.set_ColAlignment(l_col, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(l_col, 1)

            'group
            l_col = l_col + 1
            .MSHFlexGrid1.set_TextMatrix(0, l_col, "GROUP")
            .MSHFlexGrid1.set_ColWidth(l_col, 2000)
            .MSHFlexGrid1.set_ColAlignment(l_col, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(l_col, 1)
            l_col = l_col + 1

            ' A LetterFormat of 0 shows the form on screen. Any other value keeps it hidden while
            ' the grid is filled.
            If LetterFormat = 0 Then .Show() Else .Hide()

            ' Each branch sets SORTING and then builds RSQUERY. A qtype outside 1–3 leaves SORTING
            ' empty, so the rows come back in no set order.
            If STYPE = 1 Then
                If qtype = 1 Then
                    If OTYPE = 1 Then
                        ' With OTYPE 1 the list is a single ranking across all companies.
                        ' Otherwise PARTY.PNAME comes first, so each company's products stay
                        ' together for the subtotal logic in the loop.
                        SORTING = " ORDER BY COUNT(saledetail.pno1) DESC"
                    Else
                        SORTING = " ORDER BY PARTY.PNAME,COUNT(saledetail.pno1) DESC"
                    End If
                ElseIf qtype = 2 Then
                    If OTYPE = 1 Then
                        SORTING = " ORDER BY SUM(saledetail.QUANTITY) DESC "
                    Else
                        SORTING = " ORDER BY PARTY.PNAME,SUM(saledetail.QUANTITY) DESC "
                    End If
                ElseIf qtype = 3 Then
                    If OTYPE = 1 Then
                        SORTING = " ORDER BY SUM(saledetail.AMOUNT) DESC "
                    Else
                        SORTING = " ORDER BY PARTY.PNAME,SUM(saledetail.AMOUNT) DESC "
                    End If
                End If
                ' party is joined on product.company, so PNAME here is the company's name and the
                ' product's own name is returned as PRODUCT. P_TPROD2 (companies) and P_TPROD1
                ' (parties on the header) are inserted as written, so they must already be
                ' comma-separated lists that are valid inside IN(...).
                RSQUERY = "SELECT PARTY.PNAME,PRODUCT.PNAME AS PRODUCT," & _
               "product.pack1, PRODUCT.PACK2,product.groupname, " & _
               "SUM(saledetail.amount) AS AMT, " & _
               "SUM(saledetail.discount) AS DIS, " & _
               "SUM(saledetail.quantity) AS QTY,COUNT(saledetail.pno1)AS NCOUNT " & _
               "FROM ((saledetail LEFT JOIN sale " & _
               "ON sale.invno=saledetail.invno)LEFT JOIN product " & _
               "ON product.pno1=saledetail.pno1) LEFT JOIN party " & _
               "ON party.pcode=product.company WHERE " & _
               "product.company IN(" & P_TPROD2 & ")" & _
                       " AND SALE.PCODE IN(" & P_TPROD1 & ") AND SALE.INVDATE BETWEEN ? AND ?" & _
                      " GROUP BY product.pname, product.pack1,product.pack2,party.pname,product.groupname " & SORTING & " "
            ElseIf STYPE = 2 Then
                If qtype = 1 Then
                    If OTYPE = 1 Then
                        SORTING = " ORDER BY COUNT(TRANSFEROUTdetail.pno1) DESC "
                    Else
                        SORTING = " ORDER BY PARTY.PNAME,COUNT(TRANSFEROUTdetail.pno1) DESC "
                    End If
                ElseIf qtype = 2 Then
                    If OTYPE = 1 Then
                        SORTING = " ORDER BY SUM(TRANSFEROUTdetail.QUANTITY) DESC "
                    Else
                        SORTING = " ORDER BY PARTY.PNAME,SUM(TRANSFEROUTdetail.QUANTITY) DESC "
                    End If
                ElseIf qtype = 3 Then
                    If OTYPE = 1 Then
                        SORTING = " ORDER BY SUM(TRANSFEROUTdetail.AMOUNT) DESC "
                    Else
                        SORTING = " ORDER BY PARTY.PNAME,SUM(TRANSFEROUTdetail.AMOUNT) DESC "
                    End If
                End If
                ' This query has the same shape as the sales query, reading TRANSFEROUT and its
                ' detail lines instead, and it also takes two date placeholders.
                RSQUERY = "SELECT PARTY.PNAME,PRODUCT.PNAME AS PRODUCT," & _
               "product.pack1, PRODUCT.PACK2,product.groupname, " & _
               "SUM(TRANSFEROUTdetail.amount) AS AMT, " & _
               "SUM(TRANSFEROUTdetail.discount) AS DIS, " & _
               "SUM(TRANSFEROUTdetail.quantity) AS QTY,COUNT(TRANSFEROUTdetail.pno1)AS NCOUNT " & _
               "FROM ((TRANSFEROUTdetail LEFT JOIN TRANSFEROUT " & _
               "ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno)LEFT JOIN product " & _
               "ON product.pno1=TRANSFEROUTdetail.pno1) LEFT JOIN party " & _
               "ON party.pcode=product.company WHERE " & _
               "product.company IN(" & P_TPROD2 & ")" & _
                       " AND transferout.PCODE IN(" & P_TPROD1 & ") AND TRANSFEROUT.INVDATE BETWEEN ? AND ?" & _
                           " GROUP BY product.pname, product.pack1,product.pack2,party.pname,product.groupname " & SORTING & " "
            Else
                ' For the combined report, the sort uses the summed inner columns (NCOUNT1, QTY1,
                ' AMT1) because it runs in the outer query.
                If qtype = 1 Then
                    If OTYPE = 1 Then
                        SORTING = " ORDER BY SUM(NCOUNT1) DESC"
                    Else
                        SORTING = " ORDER BY PNAME,SUM(NCOUNT1) DESC"
                    End If
                ElseIf qtype = 2 Then
                    If OTYPE = 1 Then
                        SORTING = " ORDER BY SUM(QTY1) DESC"
                    Else
                        SORTING = " ORDER BY PNAME,SUM(QTY1) DESC"
                    End If
                ElseIf qtype = 3 Then
                    If OTYPE = 1 Then
                        SORTING = " ORDER BY SUM(AMT1) DESC"
                    Else
                        SORTING = " ORDER BY PNAME,SUM(AMT1) DESC"
                    End If
                End If
                ' The inner columns carry a 1 suffix so the outer query can sum them again under
                ' the names AMT, DIS, QTY and NCOUNT, which the loop reads.
                Qry1 = "SELECT PARTY.PNAME,PRODUCT.PNAME AS PRODUCT," & _
"product.pack1, PRODUCT.PACK2,product.groupname, " & _
"SUM(saledetail.amount) AS AMT1, " & _
"SUM(saledetail.discount) AS DIS1, " & _
"SUM(saledetail.quantity) AS QTY1,COUNT(saledetail.pno1)AS NCOUNT1 " & _
"FROM ((saledetail LEFT JOIN sale" & _
" ON sale.invno=saledetail.invno)LEFT JOIN product" & _
" ON product.pno1=saledetail.pno1) LEFT JOIN party" & _
" ON party.pcode=product.company WHERE" & _
" product.company IN(" & P_TPROD2 & ")" & _
        " AND SALE.PCODE IN(" & P_TPROD1 & ") AND SALE.INVDATE BETWEEN ? AND ?" & _
" GROUP BY product.pname, product.pack1,product.pack2,party.pname,product.groupname "
                Qry2 = "SELECT PARTY.PNAME,PRODUCT.PNAME AS PRODUCT," & _
                 "product.pack1, PRODUCT.PACK2,product.groupname, " & _
                 "SUM(TRANSFEROUTdetail.amount) AS AMT1, " & _
                 "SUM(TRANSFEROUTdetail.discount) AS DIS1, " & _
                 "SUM(TRANSFEROUTdetail.quantity) AS QTY1,COUNT(TRANSFEROUTdetail.pno1)AS NCOUNT1 " & _
                 "FROM ((TRANSFEROUTdetail LEFT JOIN TRANSFEROUT" & _
                 " ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno)LEFT JOIN product" & _
                 " ON product.pno1=TRANSFEROUTdetail.pno1) LEFT JOIN party" & _
                 " ON party.pcode=product.company WHERE" & _
                 " product.company IN(" & P_TPROD2 & ")" & _
                         " AND transferout.PCODE IN(" & P_TPROD1 & ") AND TRANSFEROUT.INVDATE BETWEEN ? AND ?" & _
                        " GROUP BY product.pname, product.pack1,product.pack2,party.pname,product.groupname"
                ' UNION ALL keeps rows that are equal in both halves. A product with identical
                ' sale and transfer totals is therefore counted twice, not merged.
                QUERY = Qry1 & " UNION ALL " & Qry2
                ' The outer query regroups by product, packing, company and group, so a product
                ' sold and transferred gives one row holding both totals. For example, 10 sold
                ' plus 4 transferred gives QTY 14.
                RSQUERY = "SELECT  PRODUCT,PNAME,PACK1,PACK2,groupname,SUM(AMT1) AS AMT,SUM(DIS1) AS DIS, " & _
                "SUM(QTY1) AS QTY, SUM(NCOUNT1) AS NCOUNT " & _
                 "FROM (" & QUERY & ") GROUP BY PRODUCT,PNAME,PACK1,PACK2,groupname " & SORTING & ""
            End If
            RsReport = Nothing
            RsReport = New ADODB.Recordset
            ' The dates are bound to the ? placeholders in order. The combined query has four
            ' placeholders, two in each half of the union, so the range is passed twice.
            RsReport = If(STYPE = 1 Or STYPE = 2, OpenWithParameters(CN, RSQUERY, cdt1, cdt2), OpenWithParameters(CN, RSQUERY, cdt1, cdt2, cdt1, cdt2))
            ' When no rows come back, the grid keeps only its headers and no total rows are
            ' written.
            If RsReport.RecordCount > 0 Then
                ' There is one row for the header, one for each record and one spare. Every
                ' subtotal or heading row inserted later adds its own row, so record rows never
                ' run past the end.
                .MSHFlexGrid1.Rows = Val(RsReport.RecordCount + 2)
                RsReport.MoveFirst()
                L_Rec = 0
                l_row = 1
                NCOUNT = RsReport.RecordCount
                Do While Not RsReport.EOF
                    ' AbsolutePosition is 1 on the first record, which opens the progress window.
                    ' Every later record asks that window whether the user cancelled.
                    L_msg = (RsReport.AbsolutePosition)
                    NCOUNT1 = L_msg
                    l_process = "Fast Moving Report " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    Select Case Val(NCOUNT1)
                        Case 1
                            L_ProgressId = pmsSetProcess("Please Wait !!! Preparing Report.....", l_process)
                        Case Else
                            ' On cancel, the sub closes the recordset, the connection and the
                            ' window, then returns. The grid stays partly filled and no user-log
                            ' entry is written.
                            If pmsProcessStatus(L_ProgressId, "") = True Then
                                RsReport.Close()
                                RsReport = Nothing
                                CN.Close()
                                Call pmsCloseProcess(L_ProgressId)
                                Exit Sub
                            End If
                    End Select
                    l_mess = "Gathering Information....."
                    ' Only OTYPE 2 inserts company headings and subtotals. OLDPNAME starts empty,
                    ' so the first record always starts a new group.
                    If OTYPE = 2 Then
                        PNAME = RsReport.Fields("PNAME").Value
                        If PNAME <> OLDPNAME Then
                            ' A company with just one product row gets no subtotal row, since its
                            ' total would repeat that row. Columns 4–6 of the subtotal hold
                            ' amount, discount and their difference.
                            If L_Rec > 1 Then
                                .MSHFlexGrid1.set_TextMatrix(l_row, 0, "TOTAL: " & Val(L_Rec))
                                .MSHFlexGrid1.set_TextMatrix(l_row, 4, Format(NTOTAL1, "########0.00"))
                                .MSHFlexGrid1.set_TextMatrix(l_row, 5, Format(NTOTAL2, "########0.00"))
                                .MSHFlexGrid1.set_TextMatrix(l_row, 6, Format(Val(NTOTAL1) - Val(NTOTAL2), "########0.00"))
                                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                                l_row = l_row + 1
                            End If
                            ' The finished group's figures are added to the grand totals even when
                            ' no subtotal row was printed for it. The group counters then reset
                            ' for the new company.
                            NGTOTAL = NGTOTAL + L_Rec
                            NGTOTAL1 = NGTOTAL1 + NTOTAL1
                            NGTOTAL2 = NGTOTAL2 + NTOTAL2
                            L_Rec = 0
                            NTOTAL1 = 0
                            NTOTAL2 = 0
                            ' The heading row shows the company name in column 0 with a yellow
                            ' background. The product row for the same record goes on the next
                            ' row.
                            .MSHFlexGrid1.set_TextMatrix(l_row, 0, RsReport.Fields("PNAME").Value)
                            .MSHFlexGrid1.Row = l_row
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellBackColor = Color.Yellow
                            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                            l_row = l_row + 1
                        End If
                        OLDPNAME = RsReport.Fields("PNAME").Value
                    End If

                    l_col = 0
                    .MSHFlexGrid1.set_TextMatrix(l_row, l_col, RsReport.Fields("PRODUCT").Value)
                    l_col = l_col + 1
                    .MSHFlexGrid1.set_TextMatrix(l_row, l_col, RsReport.Fields("PACK1").Value & "x" & RsReport.Fields("PACK2").Value)
                    l_col = l_col + 1
                    ' The pattern pads to at least two digits, so a count of 5 shows as "05" and
                    ' 123 shows as "123".
                    .MSHFlexGrid1.set_TextMatrix(l_row, l_col, Format(RsReport.Fields("NCOUNT").Value, "######00"))
                    l_col = l_col + 1
                    .MSHFlexGrid1.set_TextMatrix(l_row, l_col, Format(RsReport.Fields("QTY").Value, "#######00"))
                    l_col = l_col + 1
                    .MSHFlexGrid1.set_TextMatrix(l_row, l_col, Format(RsReport.Fields("AMT").Value, "######0.00"))
                    l_col = l_col + 1
                    ' NTOTAL1 and NTOTAL2 collect amount and discount for the current company, or
                    ' for the whole report when OTYPE is not 2.
                    NTOTAL1 = NTOTAL1 + RsReport.Fields("AMT").Value
                    .MSHFlexGrid1.set_TextMatrix(l_row, l_col, Format(RsReport.Fields("DIS").Value, "########0.00"))
                    l_col = l_col + 1
                    NTOTAL2 = NTOTAL2 + RsReport.Fields("DIS").Value
                    ' Net is amount minus discount, with a null discount taken as 0. For example,
                    ' AMT 1000 and DIS 50 give "950.00".
                    .MSHFlexGrid1.set_TextMatrix(l_row, l_col, Format(Val(RsReport.Fields("AMT").Value) - Val(IIf(IsDBNull(RsReport.Fields("DIS").Value), 0, RsReport.Fields("DIS").Value)), "########0.00"))
                    l_col = l_col + 1
                    .MSHFlexGrid1.set_TextMatrix(l_row, l_col, RsReport.Fields("PNAME").Value)
                    l_col = l_col + 1
                    .MSHFlexGrid1.set_TextMatrix(l_row, l_col, RsReport.Fields("GROUPNAME").Value)
                    l_col = l_col + 1
                    L_Rec = L_Rec + 1
                    RsReport.MoveNext()
                    l_row = l_row + 1
                Loop
                ' After the loop, this writes the last company's subtotal, or the overall total
                ' when rows are not grouped, but only if more than one row was counted. l_row
                ' moves on first, so a blank row separates it from the data.
                If L_Rec > 1 Then
                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                    l_row = l_row + 1
                    .MSHFlexGrid1.Row = l_row
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(l_row, 0, "TOTAL : " & Val(L_Rec))

                    .MSHFlexGrid1.Row = l_row
                    .MSHFlexGrid1.Col = 4
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(l_row, 4, Format(NTOTAL1, "########0.00"))

                    .MSHFlexGrid1.Row = l_row
                    .MSHFlexGrid1.Col = 5
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(l_row, 5, Format(NTOTAL2, "########0.00"))

                    .MSHFlexGrid1.Row = l_row
                    .MSHFlexGrid1.Col = 6
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(l_row, 6, Format(Val(NTOTAL1) - Val(NTOTAL2), "########0.00"))
                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                    l_row = l_row + 1
                End If
                ' These additions bring the last group into the grand totals, which the OTYPE 2
                ' grand-total row needs.
                NGTOTAL = NGTOTAL + L_Rec
                NGTOTAL1 = NGTOTAL1 + NTOTAL1
                NGTOTAL2 = NGTOTAL2 + NTOTAL2

                ' The grand-total row goes on the row after the last total and shows the total row
                ' count plus amount, discount and net in columns 4–6.
                If OTYPE = 2 Then
                    .MSHFlexGrid1.set_TextMatrix(l_row, 0, "G TOTAL : " & Val(NGTOTAL))

                    ' CellBackColor paints only the selected cell, so Row and Col are set before
                    ' each colour is applied.
                    .MSHFlexGrid1.Row = l_row
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(l_row, 4, Format(NGTOTAL1, "########0.00"))

                    .MSHFlexGrid1.Row = l_row
                    .MSHFlexGrid1.Col = 4
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(l_row, 5, Format(NGTOTAL2, "########0.00"))

                    .MSHFlexGrid1.Row = l_row
                    .MSHFlexGrid1.Col = 5
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(l_row, 6, Format(Val(NGTOTAL1) - Val(NGTOTAL2), "########0.00"))

                    .MSHFlexGrid1.Row = l_row
                    .MSHFlexGrid1.Col = 6
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                End If
            End If
            RsReport.Close()
            If IsNothing(RsReport) = False Then
                If RsReport.State = ADODB.ObjectStateEnum.adStateOpen Then RsReport.Close()
                RsReport = Nothing
            End If
        End With
        ' The user log gets the form title and at most the first 200 characters of the heading
        ' label.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        ' This closes the progress window opened on the first record.
        Call pmsCloseProcess(L_ProgressId)

        CN.Close()
        RsReport = Nothing
        ' Collection is forced once the connection and recordset references are dropped.
        GC.Collect()
    End Sub
#End Region
End Class
