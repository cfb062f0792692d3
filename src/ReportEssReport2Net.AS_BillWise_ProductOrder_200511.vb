Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Fills MSHFlexGrid1 of myform with the purchase orders dated ReportFromDate to EndDate for
    ''' the suppliers in cCode and the products in pcode, one row per order. When grp is True, it
    ''' adds a heading row for each party, subtotals and a wider name column. myform is late-bound,
    ''' so it must expose MSHFlexGrid1 and Label3, as ReportWindow does.
    ''' </summary>
    Private Sub AS_BillWise_ProductOrder_200511(ByVal myform As Object, ByVal constring As String, ByVal cCode As String, ByVal pcode As String, Optional ByVal grp As Boolean = False)
        ' Any statement that fails is skipped and the next one runs, so no error reaches the
        ' caller.
        On Error Resume Next
        Dim e As Object

        Dim pmserrorlog As New clsPmsErrorLog
        Dim con1 As New ADODB.Connection
        Dim Str1, Label1Text, strCuspartyCode, strr As String
        Dim cont, rec, ID As Integer
        Dim TmpFile1 As Long

        Dim rs As New ADODB.Recordset

        con1.Open(constring)


        ' e holds Nothing here, which a late-bound comparison treats as 0, so the window is shown
        ' before the grid is filled.
        If e = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' Rebuilds Label3's font with the same name and size, but bold.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        If grp = True Then
            myform.Label3.Text = "Purchase Order Bill Wise Company Wise From : " & Format(ReportFromDate, "dd/MM/yy") & " To " & Format(EndDate, "dd/MM/yy")
        Else
            myform.Label3.Text = "Purchase Order Bill Wise From : " & Format(ReportFromDate, "dd/MM/yy") & " To " & Format(EndDate, "dd/MM/yy")
        End If

        myform.Text = "Purchase Order Report [Bill Wise]"

        With myform
        With .MSHFlexGrid1
            ' In grouped mode, two rows leave row 1 blank above the first party heading. That
            ' heading row is the one selected at the end.
            If grp = True Then
                .Rows = 2
            Else
                .Rows = 1
            End If
            .set_Cols(8)

            .set_TextMatrix(0, 0, "ORD NO")
            ' Alignment 1 is left-centred and 7 (used for QTY and AMT) is right-centred; the Fixed
            ' call aligns the header cell the same way.
            .set_ColAlignment(0, 1)
            .set_ColAlignmentFixed(0, 1)
            .set_ColWidth(0, 1000)
            ' Column 1 is wider in grouped mode because it also holds the party headings and the
            ' total labels.
            If grp = True Then
                .set_TextMatrix(0, 1, "COMPANY / ORD DATE")
                .set_ColAlignment(1, 1)
                .set_ColAlignmentFixed(1, 1)
                .set_ColWidth(1, 2300)
            Else
                .set_TextMatrix(0, 1, "ORD DATE")
                .set_ColAlignment(1, 1)
                .set_ColAlignmentFixed(1, 1)
                .set_ColWidth(1, 1700)
            End If
            .set_TextMatrix(0, 2, "COMPANY NAME")
            .set_ColAlignment(2, 1)
            .set_ColAlignmentFixed(2, 1)
            .set_ColWidth(2, 2500)

            .set_TextMatrix(0, 3, "QTY")
            .set_ColAlignment(3, 7)
            .set_ColAlignmentFixed(3, 7)
            .set_ColWidth(3, 1000)

            .set_TextMatrix(0, 4, "AMT")
            .set_ColAlignment(4, 7)
            .set_ColAlignmentFixed(4, 7)
            .set_ColWidth(4, 1700)

            .set_TextMatrix(0, 5, "REMARKS")
            .set_ColAlignment(5, 1)
            .set_ColAlignmentFixed(5, 1)
            .set_ColWidth(5, 3000)

            .set_TextMatrix(0, 6, "HEADER")
            .set_ColAlignment(6, 1)
            .set_ColAlignmentFixed(6, 1)
            .set_ColWidth(6, 2500)

            .set_TextMatrix(0, 7, "FOOTER")
            .set_ColAlignment(7, 1)
            .set_ColAlignmentFixed(7, 1)
            .set_ColWidth(7, 2500)

            Dim tmpCpaty As Boolean
            ' Supplier selection is read from the selection dialog's second grid. When nothing is
            ' ticked there, 0 is added to the IN list so orders with pcode 0 also match.
            tmpCpaty = AS_CheckIfAnyItemIsSelectedInGrid_200511(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2)
            If tmpCpaty = False Then
                strCuspartyCode = cCode & ",0"
            Else
                strCuspartyCode = cCode
            End If
            Dim tmpOrder As String = ""
            ' Sorting by party name first puts each party's orders side by side. The heading and
            ' subtotal logic needs this because it only compares a row with the next one.
            If grp = True Then
                tmpOrder = "order by party.pname, companyorder.sno"
            Else
                tmpOrder = "order by companyorder.sno"
            End If
            ' cCode and pcode go into IN() as given, so each must be a non-empty comma list. The
            ' escaped slashes keep the month-first # literals free of the culture's date
            ' separator. Because pno1 is filtered in WHERE, TotalItem and totalAmt cover only
            ' lines for the chosen products, and orders with none of them drop out.
            Str1 = "SELECT  companyorder.sno, companyorder.[date], party.pname, companyorder.header,companyorder.footer,companyorder.narration," & _
               "COUNT(companyorderdetail.pno1) AS TotalItem,  SUM(companyorderdetail.amount)  AS totalAmt " & _
               "FROM ((companyorder LEFT OUTER JOIN party ON companyorder.pcode = party.pcode) " & _
               "LEFT OUTER JOIN companyorderdetail ON companyorder.sno = companyorderdetail.sno) " & _
               " WHERE (companyorder.[date] BETWEEN #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# AND #" & Format(EndDate, "MM\/dd\/yyyy") & "#) " & _
               " AND (companyorder.pcode IN (" & strCuspartyCode & ")) AND (companyorderdetail.pno1 IN (" & pcode & ")) GROUP BY companyorder.sno, companyorder.[date],companyorder.header,companyorder.footer,companyorder.narration, party.pname " & tmpOrder

            If rs.State = 1 Then rs.Close()
            ' Cursor type 3 is a static cursor, so RecordCount and AbsolutePosition give real
            ' values.
            rs.Open(Str1, con1, 3)

            Dim tmpComp As String = ""
            Dim Rate_Sum, qty_sum, SubStoreQty_sum, CompSumAmt As Double
            Rate_Sum = 0
            qty_sum = 0
            SubStoreQty_sum = 0
            CompSumAmt = 0
            Dim GrandSum, GrndSum As Double
            GrandSum = 0
            GrndSum = 0
            If rs.RecordCount > 0 Then

                While rs.EOF = False
                    rec = rs.AbsolutePosition
                    TmpFile1 = rec
                    Label1Text = "Purchase Order Report Form : " & Format(ReportFromDate, "dd/MM/yy") & " To " & Format(EndDate, "dd/MM/yy")
                    ' AbsolutePosition is 1 on the first record, which opens the progress window,
                    ' and every later record polls it. If pmsProcessStatus returns True, the
                    ' window is closed and the method returns, leaving the rows built so far in
                    ' the grid.
                    If Val(TmpFile1) = 1 Then
                        ID = pmsSetProcess("Please Wait !!! Preparing Report.....", Label1Text)
                    Else
                        If pmsProcessStatus(ID, "") Then
                            pmsCloseProcess(ID)
                            rs.Close()
                            con1.Close()
                            Exit Sub
                        End If
                    End If

                    strr = "Gathering Information....."
                    If grp = True Then
                        ' A new party heading, with a yellow bold cell in column 1, is added
                        ' whenever the name changes. A null name counts as BLANK, so all such
                        ' orders share one group.
                        If tmpComp = "" Or tmpComp <> IIf(IsDBNull(rs.Fields("pname").Value), "BLANK", rs.Fields("pname").Value) Then
                            .Rows = .Rows + 1
                            .set_TextMatrix(.Rows - 1, 1, IIf(IsDBNull(rs.Fields("pname").Value), "BLANK", rs.Fields("pname").Value))
                            .Row = .Rows - 1
                            .Col = 1
                            .CellBackColor = Color.Yellow
                            .CellFontBold = True
                            tmpComp = IIf(IsDBNull(rs.Fields("pname").Value), "BLANK", rs.Fields("pname").Value)
                            Rate_Sum = 0
                            CompSumAmt = 0
                            qty_sum = 0
                            ' In grouped mode cont counts parties; in flat mode it counts orders
                            ' instead.
                            cont = cont + 1
                        End If
                    End If

                    .Rows = .Rows + 1

                    .set_TextMatrix(.Rows - 1, 0, rs.Fields("sno").Value)

                    .set_TextMatrix(.Rows - 1, 1, Format(rs.Fields("date").Value, "dd/MM/yy"))

                    .set_TextMatrix(.Rows - 1, 2, IIf(IsDBNull(rs.Fields("pname").Value), "", rs.Fields("pname").Value))

                    .set_TextMatrix(.Rows - 1, 3, rs.Fields("TotalItem").Value)

                    ' Each order adds to the group sums (qty_sum, CompSumAmt) and to the grand
                    ' sums (GrandSum, SubStoreQty_sum). TotalItem is a count of detail lines, not
                    ' a quantity.
                    qty_sum = qty_sum + rs.Fields("TotalItem").Value
                    GrandSum = GrandSum + rs.Fields("TotalItem").Value

                    .set_TextMatrix(.Rows - 1, 4, Format(rs.Fields("totalAmt").Value, "#0.00"))
                    CompSumAmt = CompSumAmt + rs.Fields("totalAmt").Value
                    SubStoreQty_sum = SubStoreQty_sum + rs.Fields("totalAmt").Value
                    .set_TextMatrix(.Rows - 1, 5, IIf(IsDBNull(rs.Fields("narration").Value), " ", CStr(rs.Fields("narration").Value)))
                    .set_TextMatrix(.Rows - 1, 6, IIf(IsDBNull(rs.Fields("header").Value), " ", CStr(rs.Fields("header").Value)))
                    .set_TextMatrix(.Rows - 1, 7, IIf(IsDBNull(rs.Fields("footer").Value), " ", CStr(rs.Fields("footer").Value)))


                    ' Rate_Sum counts the current group's orders, and GrndSum counts all orders.
                    Rate_Sum = Rate_Sum + 1

                    GrndSum = GrndSum + 1
                    If grp = False Then cont = cont + 1

                    rs.MoveNext()

                    ' After MoveNext, the next record's name is compared with the current group.
                    ' At EOF the empty name always differs, so the last group is closed.
                    If grp = True Then
                        Dim Tmpcomp2 As String = ""
                        If rs.EOF = True Then
                            Tmpcomp2 = ""
                        Else
                            Tmpcomp2 = IIf(IsDBNull(rs.Fields("pname").Value), "BLANK", rs.Fields("pname").Value)
                        End If
                        If tmpComp <> Tmpcomp2 Then
                            ' A group with only one order gets no subtotal row.
                            If Rate_Sum > 1 Then

                                .Rows = .Rows + 1
                                If grp = False Then
                                    .set_TextMatrix(.Rows - 1, 1, "C. TOTAL : " & Rate_Sum)
                                Else
                                    .ROW = .Rows - 1
                                    .col = 1
                                    .cellfontbold = True
                                    .set_TextMatrix(.Rows - 1, 1, "COMP TOTAL : " & Rate_Sum)
                                End If

                                .ROW = .Rows - 1
                                .col = 3
                                .cellfontbold = True
                                .set_TextMatrix(.Rows - 1, 3, qty_sum)
                                .ROW = .Rows - 1
                                .col = 4
                                .cellfontbold = True
                                .set_TextMatrix(.Rows - 1, 4, Format(Val(CompSumAmt), "#0.00"))

                                .Row = .Rows - 1
                                .Col = 1
                                .CellFontItalic = True
                                .Col = 3
                                .CellFontItalic = True
                                .Col = 4
                                .CellFontItalic = True
                                ' A blank row follows each subtotal row.
                                .Rows = .Rows + 1

                            End If
                            ' The group sums reset at every party change, whether or not a
                            ' subtotal row was written.
                            Rate_Sum = 0
                            qty_sum = 0
                            CompSumAmt = 0
                        End If
                    End If
                End While
            End If
            ' Grouped example: party A has orders of 2 items at 100 and 3 items at 50.50, and
            ' party B has one order of 1 item at 20. Row 2 heads A, rows 3 and 4 hold its orders,
            ' row 5 shows COMP TOTAL : 2, 5, 150.50, and row 6 is blank. Row 7 heads B and row 8
            ' holds its order. cont is 2, so three rows are added and row 10 shows G.TOTAL : 3, 6,
            ' 170.50.
            If cont > 1 Then

                .Rows = .Rows + 3
                .set_TextMatrix(.Rows - 2, 1, "G.TOTAL : " & GrndSum)
                .set_TextMatrix(.Rows - 2, 3, GrandSum)
                .set_TextMatrix(.Rows - 2, 4, Format(Val(SubStoreQty_sum), "#0.00"))
                .Row = .Rows - 2
                .Col = 1
                .CellBackColor = Color.Yellow
                .CellFontBold = True

                .Col = 3
                .CellBackColor = Color.Yellow
                .CellFontBold = True
                .Col = 4
                .CellBackColor = Color.Yellow
                .CellFontBold = True
            End If


            ' Column 2 is hidden in grouped mode because the party name already sits in the
            ' heading row.
            If grp = True Then .set_ColWidth(2, 0)

            ' Only row 0 stays fixed as a header; no columns are fixed.
            .FixedCols = 0
            .FixedRows = 1
            If grp = True Then
                .Col = 1
                .Row = 2
            Else
                .Col = 0
                .Row = 1
            End If


        End With

        ' Logs the window title and at most the first 200 characters of the period label.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        ' ID is still 0 here if no record was read, because the progress window is only opened on
        ' the first record.
        Call pmsCloseProcess(ID)
        End With

        con1.Close()

        rs = Nothing
        System.GC.Collect()

    End Sub


End Class
