Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' Builds a return-to-supplier grid. Each supplier party gets a yellow heading row, followed by
    ''' one row per product debited in the date range, with columns for the F, B and E status
    ''' quantities, their total, the replacement quantity and the balance. p_tprod is the comma list
    ''' of party codes, and p_Dt1 and p_Dt2 are MM/dd/yyyy strings placed between # marks. qtype 1,
    ''' 2 or 3 selects purchase plus transfer-in, purchase only, or transfer-in only as the
    ''' replacement source. In fast mode every quantity comes from three dictionaries filled by
    ''' grouped queries before the party loop; otherwise each product cell runs its own SUM query.
    ''' </summary>
    Sub NK_PRODUCT_WISE_RETURN_SUPPLIER(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Integer, ByVal p_tprod As String, ByVal IN_CLUDERETURN As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0, Optional ByVal pmsUseFastMode As Boolean = False)
        ' Any failing statement is skipped and execution continues with the next one, so a failed
        ' query or missing field does not stop the report.
        On Error Resume Next
        Dim Pmserror As New clsPmsErrorLog
        Dim SQLConn As New ADODB.Connection
        SQLConn.Open(constring)
        Dim r As Integer, S As Integer
        Dim p_Query, p_Query1, p_Query2, pTitle, p_pos As String
        Dim pmsProgressStatusVar As Integer
        Dim rsprt As New ADODB.Recordset
        Dim rsreport As New ADODB.Recordset
        Dim rsparty As New ADODB.Recordset
        Dim rs As New ADODB.Recordset
        Dim p_counter As Integer, p_count As Long
        Dim p_TotInward As Double, p_ProdArr1 As Object = Nothing, p_ProdArr2 As Object = Nothing, p_ProdArr3 As Object = Nothing
        Dim p_ProdArrKey As String
        Dim p_Grp_Received_Ret As Double
        Dim p_Grp_Balance_Ret As Double
        Dim p_Grp_Expiry_Ret As Double
        Dim p_Grp_Total_Ret As Double
        Dim p_ColTotal(6) As Double
        With myform
            ' Row 0 is the fixed header. The eight headers below leave r at 8; the two text
            ' columns share one alignment code and the six quantity columns share another.
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(8)
            .MSHFlexGrid1.Fixedrows = 1
            .Label3.Font = New Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)
            .Text = "Return To Supplier Product Wise"
            .Label3.Text = "Return To Supplier Product Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            r = 0
            .MSHFlexGrid1.set_TextMatrix(0, r, "PNO1") : .MSHFlexGrid1.set_ColAlignment(r, 1) : .MSHFlexGrid1.set_ColWidth(r, 1000) : .MSHFlexGrid1.set_ColAlignmentFixed(r, 1)
            r = r + 1
            .MSHFlexGrid1.set_TextMatrix(0, r, "PRODUCT NAME") : .MSHFlexGrid1.set_ColAlignment(r, 1) : .MSHFlexGrid1.set_ColWidth(r, 3000) : .MSHFlexGrid1.set_ColAlignmentFixed(r, 1)
            r = r + 1
            .MSHFlexGrid1.set_TextMatrix(0, r, "SALES RETURN") : .MSHFlexGrid1.set_ColAlignment(r, 7) : .MSHFlexGrid1.set_ColWidth(r, 1600) : .MSHFlexGrid1.set_ColAlignmentFixed(r, 7)
            r = r + 1
            .MSHFlexGrid1.set_TextMatrix(0, r, "BREAKAGE") : .MSHFlexGrid1.set_ColAlignment(r, 7) : .MSHFlexGrid1.set_ColWidth(r, 1600) : .MSHFlexGrid1.set_ColAlignmentFixed(r, 7)
            r = r + 1
            .MSHFlexGrid1.set_TextMatrix(0, r, "EXPIRY") : .MSHFlexGrid1.set_ColAlignment(r, 7) : .MSHFlexGrid1.set_ColWidth(r, 1500) : .MSHFlexGrid1.set_ColAlignmentFixed(r, 7)
            r = r + 1
            .MSHFlexGrid1.set_TextMatrix(0, r, "TOTAL") : .MSHFlexGrid1.set_ColAlignment(r, 7) : .MSHFlexGrid1.set_ColWidth(r, 1600) : .MSHFlexGrid1.set_ColAlignmentFixed(r, 7)
            r = r + 1
            .MSHFlexGrid1.set_TextMatrix(0, r, "P RPL") : .MSHFlexGrid1.set_ColAlignment(r, 7) : .MSHFlexGrid1.set_ColWidth(r, 1500) : .MSHFlexGrid1.set_ColAlignmentFixed(r, 7)
            r = r + 1
            .MSHFlexGrid1.set_TextMatrix(0, r, "BALANCE ") : .MSHFlexGrid1.set_ColAlignment(r, 7) : .MSHFlexGrid1.set_ColWidth(r, 1600) : .MSHFlexGrid1.set_ColAlignmentFixed(r, 7)
            r = r + 1
            '-----------------------------------------------
            S = 0
            '-----------------------------------------------
            '===Fast Mode Begin
            If pmsUseFastMode = True Then
                ' Repainting stays off while the whole grid fills; both the cancel path and the
                ' normal end turn it back on.
                .MSHFlexGrid1.Redraw = False
                '===Debit
                p_ProdArr1 = CreateObject("Scripting.Dictionary")
                p_ProdArr2 = CreateObject("Scripting.Dictionary")

                p_ProdArr3 = CreateObject("Scripting.Dictionary")

                rs = Nothing
                rs = New ADODB.Recordset

                ' Grouping by product and status gives one total per pair; a null free quantity
                ' counts as 0, so a line with quantity 10 and free 2 adds 12.
                p_Query = "select debitdetail.pno1, debitdetail.status, sum(debitdetail.quantity+iif(isnull(debitdetail.quantityfree),0,debitdetail.quantityfree)) as qty from debitdetail left join debit on debit.creditno=debitdetail.creditno where debit.creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# group by debitdetail.pno1, debitdetail.status"
                rs.Open(p_Query, SQLConn, ADODB.CursorTypeEnum.adOpenStatic, , -1)
                With rs
                    Do While Not .EOF
                        ' Rows with no product or no status are skipped, and the status is
                        ' upper-cased so the later lookups with "F", "B" and "E" can match it.
                        If IsDBNull(.Fields("pno1").Value) = False And IsDBNull(.Fields("status").Value) = False Then
                            p_ProdArrKey = CStr(.Fields("pno1").Value) & "|" & UCase(.Fields("status").Value)
                            ' Assigning through the dictionary's default item adds the key when it
                            ' is missing; a null sum is stored as 0.
                            p_ProdArr1(p_ProdArrKey) = IIf(IsDBNull(.Fields("qty").Value) = False, .Fields("qty").Value, 0)
                        End If
                        .MoveNext()
                    Loop
                    If .State = 1 Then .Close()
                End With

                '===Purchase
                rs = Nothing
                rs = New ADODB.Recordset
                ' Only qtyrepl is summed, giving one total per product over purchases dated in the
                ' range.
                p_Query = "SELECT purchasedetail.pno1, SUM(purchasedetail.qtyrepl) AS QTY FROM purchasedetail LEFT JOIN purchase ON purchase.sno=purchasedetail.sno where PURCHASE.SDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# group by purchasedetail.pno1"
                rs.Open(p_Query, SQLConn, ADODB.CursorTypeEnum.adOpenStatic, , -1)
                With rs
                    Do While Not .EOF
                        If IsDBNull(.Fields("pno1").Value) = False Then p_ProdArr2(CStr(.Fields("pno1").Value)) = IIf(IsDBNull(.Fields("QTY").Value) = False, .Fields("QTY").Value, 0)

                        .MoveNext()
                    Loop
                    If .State = 1 Then .Close()
                End With

                '===TRANSFER IN
                rs = Nothing
                rs = New ADODB.Recordset
                ' Same shape as the purchase query, but over transfer-in lines and their dates.
                p_Query = "SELECT TRANSFERINdetail.pno1, SUM(TRANSFERINdetail.qtyrepl) AS QTY FROM TRANSFERINdetail LEFT JOIN TRANSFERIN ON TRANSFERIN.sno=TRANSFERINdetail.sno where TRANSFERIN.SDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# group by TRANSFERINdetail.pno1"

                rs.Open(p_Query, SQLConn, ADODB.CursorTypeEnum.adOpenStatic, , -1)
                With rs
                    Do While Not .EOF


                        If IsDBNull(.Fields("pno1").Value) = False Then p_ProdArr3(CStr(.Fields("pno1").Value)) = IIf(IsDBNull(.Fields("QTY").Value) = False, .Fields("QTY").Value, 0)


                        .MoveNext()
                    Loop
                    If .State = 1 Then .Close()
                End With
            End If
            '===Fast Mode End

            S = S + 1
            '----------------------------------------------------
            '----------------------------------------------------
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            ' p_tprod is pasted straight into IN(...), so it must be a comma list of codes such as
            ' "12,45"; only account type 2 parties are listed, sorted by name.
            p_Query = "SELECT party.pname,party.pcode FROM party WHERE party.accounttype=2 AND party.pcode in(" & p_tprod & ") ORDER BY party.pname"
            rsparty = Nothing
            rsparty = New ADODB.Recordset
            ' A static cursor is used so RecordCount and AbsolutePosition return real values for
            ' the progress checks.
            rsparty.Open(p_Query, SQLConn, ADODB.CursorTypeEnum.adOpenStatic, , -1)
            If rsparty.RecordCount > 0 Then
                Do While rsparty.EOF = False
                    ' AbsolutePosition is 1-based, so the first party gets p_count 1.
                    p_counter = CInt(rsparty.AbsolutePosition)
                    p_count = p_counter
                    pTitle = "Return to Supplier Product Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    ' The first party opens the progress window. In normal mode every later party
                    ' polls it; in fast mode only every 25th party and the last one do, so with 60
                    ' parties that is positions 25, 50 and 60.
                    If Val(p_count) = 1 Then
                        pmsProgressStatusVar = pmsSetProcess("Please Wait !!! Preparing Report.....", pTitle)
                    ElseIf (pmsUseFastMode = False OrElse (Val(p_count) Mod 25 = 0 OrElse Val(p_count) = Val(rsparty.RecordCount))) Then
                        ' A True result ends the run early: repaint is restored, the party
                        ' recordset and the progress window are closed, and the rows built so far
                        ' stay in the grid.
                        If pmsProcessStatus(pmsProgressStatusVar, "") = True Then
                            If pmsUseFastMode = True Then
                                .MSHFlexGrid1.Redraw = True
                            End If
                            If rsparty.State = ADODB.ObjectStateEnum.adStateOpen Then rsparty.Close()
                            pmsCloseProcess(pmsProgressStatusVar)
                            SQLConn.Close()
                            Exit Sub
                        End If
                    End If
                    p_pos = "Gathering Information....."
                    ' Products come from debit lines dated in the range whose product company
                    ' equals the current party code; DISTINCT keeps one row per product, ordered
                    ' by name.
                    p_Query = "select distinct product.pname,product.pno1 from (product RIGHT JOIN DEBITDETAIL ON DEBITDETAIL.PNO1=PRODUCT.PNO1)RIGHT JOIN DEBIT ON DEBIT.CREDITNO=DEBITDETAIL.CREDITNO where product.company in (" & rsparty.Fields("pcode").Value & ") AND DEBIT.CREDITDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# order by product.pname"
                    rsreport = Nothing
                    rsreport = New ADODB.Recordset
                    rsreport.Open(p_Query, SQLConn, ADODB.CursorTypeEnum.adOpenStatic, , -1)
                    ' A heading row is added only when the party has at least one such product.
                    ' Because S was set to 1 earlier, the first heading lands on row 2 and row 1
                    ' stays empty.
                    If rsreport.RecordCount > 0 Then
                        S = S + 1
                        .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                        ' The yellow back colour goes on column 1 of the heading row, the same
                        ' cell that receives the party name.
                        .MSHFlexGrid1.Row = S : .MSHFlexGrid1.Col = 1 : .MSHFlexGrid1.CellBackColor = Color.Yellow 'Yellow
                        .MSHFlexGrid1.set_TextMatrix(S, 1, rsparty.Fields("PNAME").Value)
                    End If
                    Do While rsreport.EOF = False
                        ' Each product row starts with a zero total and column index; r then walks
                        ' across columns 0 to 7 as each value is written.
                        p_TotInward = 0 : r = 0 : S = S + 1
                        .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                        .MSHFlexGrid1.set_TextMatrix(S, r, rsreport.Fields("PNO1").Value) : r = r + 1
                        .MSHFlexGrid1.set_TextMatrix(S, r, rsreport.Fields("PNAME").Value) : r = r + 1
                        '--------------------------------------------------------------
                        '--------------------------------------------------------------
                        If pmsUseFastMode = True Then

                            ' A product with no "pno1|F" entry shows 0 in this column.
                            p_Grp_Received_Ret = 0
                            p_ProdArrKey = CStr(rsreport.Fields("PNO1").Value) & "|" & "F"

                            If p_ProdArr1.Exists(p_ProdArrKey) Then p_Grp_Received_Ret = p_ProdArr1(p_ProdArrKey)
                            .MSHFlexGrid1.set_TextMatrix(S, r, CStr(p_Grp_Received_Ret))

                            r = r + 1

                            p_TotInward = p_TotInward + p_Grp_Received_Ret
                        Else
                            ' In normal mode the F quantity is summed for this one product. A null
                            ' sum is written as the null value's text, which is empty, and adds
                            ' nothing to the total.
                            p_Query = "select sum(debitdetail.quantity+iif(isnull(debitdetail.quantityfree),0,debitdetail.quantityfree)) as qty from (debitdetail left join debit on debit.creditno=debitdetail.creditno) where debit.creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND PNO1 IN (" & rsreport.Fields("PNO1").Value & ") and status='F'"
                            rs = Nothing
                            rs = New ADODB.Recordset
                            rs.Open(p_Query, SQLConn, ADODB.CursorTypeEnum.adOpenStatic, , -1)
                            .MSHFlexGrid1.set_TextMatrix(S, r, rs.Fields("QTY").Value.ToString) : r = r + 1
                            If IsDBNull(rs.Fields("QTY").Value) = False Then
                                p_TotInward = p_TotInward + rs.Fields("QTY").Value
                            End If
                            If IsNothing(rs) = False Then If rs.State = 1 Then rs.Close()
                            rs = Nothing
                        End If
                        '--------------------------------------------------------------
                        If pmsUseFastMode = True Then
                            p_Grp_Balance_Ret = 0
                            ' Same lookup as the F column, using status B.
                            p_ProdArrKey = CStr(rsreport.Fields("PNO1").Value) & "|" & "B"

                            If p_ProdArr1.Exists(p_ProdArrKey) Then p_Grp_Balance_Ret = p_ProdArr1(p_ProdArrKey)
                            .MSHFlexGrid1.set_TextMatrix(S, r, p_Grp_Balance_Ret)

                            r = r + 1

                            p_TotInward = p_TotInward + p_Grp_Balance_Ret
                        Else
                            p_Query = "select sum(debitdetail.quantity+iif(isnull(debitdetail.quantityfree),0,debitdetail.quantityfree)) as qty from (debitdetail left join debit on debit.creditno=debitdetail.creditno) where debit.creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND PNO1 IN (" & rsreport.Fields("PNO1").Value & ") and status='B'"
                            rs = Nothing
                            rs = New ADODB.Recordset
                            rs.Open(p_Query, SQLConn, ADODB.CursorTypeEnum.adOpenStatic, , -1)
                            ' A null B sum is shown as "0.00" and leaves the total unchanged.
                            If IsDBNull(rs.Fields("QTY").Value) = False Then
                                .MSHFlexGrid1.set_TextMatrix(S, r, rs.Fields("QTY").Value) : r = r + 1
                                p_TotInward = p_TotInward + rs.Fields("QTY").Value
                            Else
                                .MSHFlexGrid1.set_TextMatrix(S, r, "0.00") : r = r + 1
                            End If
                            If IsNothing(rs) = False Then If rs.State = 1 Then rs.Close()
                            rs = Nothing
                        End If
                        '-----------------------------------------------------------------
                        If pmsUseFastMode = True Then
                            p_Grp_Expiry_Ret = 0
                            ' Expiry looks up status E and, unlike the two columns before it, is
                            ' formatted with two decimals.
                            p_ProdArrKey = CStr(rsreport.Fields("PNO1").Value) & "|" & "E"

                            If p_ProdArr1.Exists(p_ProdArrKey) Then p_Grp_Expiry_Ret = p_ProdArr1(p_ProdArrKey)
                            p_TotInward = p_TotInward + p_Grp_Expiry_Ret
                            .MSHFlexGrid1.set_TextMatrix(S, r, Format(p_Grp_Expiry_Ret, "########0.00"))
                            r = r + 1
                        Else
                            p_Query = "select sum(debitdetail.quantity+iif(isnull(debitdetail.quantityfree),0,debitdetail.quantityfree)) as qty from (debitdetail left join debit on debit.creditno=debitdetail.creditno) where debit.creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND PNO1 IN (" & rsreport.Fields("PNO1").Value & ") and status='E'"
                            rs = Nothing
                            rs = New ADODB.Recordset
                            rs.Open(p_Query, SQLConn, ADODB.CursorTypeEnum.adOpenStatic, , -1)
                            If IsDBNull(rs.Fields("QTY").Value) = False Then
                                p_TotInward = p_TotInward + rs.Fields("QTY").Value
                                .MSHFlexGrid1.set_TextMatrix(S, r, Format(rs.Fields("QTY").Value, "########0.00")) : r = r + 1
                            Else
                                ' A null E sum is shown as "0".
                                .MSHFlexGrid1.set_TextMatrix(S, r, "0") : r = r + 1
                            End If
                            If IsNothing(rs) = False Then If rs.State = 1 Then rs.Close()
                            rs = Nothing
                        End If
                        ' TOTAL is the sum of the three status columns; F 10, B 2 and E 3 show as
                        ' 15.00.
                        .MSHFlexGrid1.set_TextMatrix(S, r, Format(p_TotInward, "########0.00")) : r = r + 1
                        '--------------------------------------------------------------------------------------
                        If pmsUseFastMode = True Then
                            p_Grp_Total_Ret = 0
                            ' qtype 1 adds both purchase and transfer-in replacement, qtype 2 adds
                            ' only purchase, and qtype 3 adds only transfer-in; a product missing
                            ' from a dictionary adds nothing.
                            If qtype = 1 Or qtype = 2 Then
                                If p_ProdArr2.Exists(CStr(rsreport.Fields("PNO1").Value)) Then p_Grp_Total_Ret = p_Grp_Total_Ret + p_ProdArr2(CStr(rsreport.Fields("PNO1").Value))
                            End If
                            If qtype = 1 Or qtype = 3 Then
                                If p_ProdArr3.Exists(CStr(rsreport.Fields("PNO1").Value)) Then p_Grp_Total_Ret = p_Grp_Total_Ret + p_ProdArr3(CStr(rsreport.Fields("PNO1").Value))
                            End If

                            .MSHFlexGrid1.set_TextMatrix(S, r, p_Grp_Total_Ret)

                            r = r + 1


                            ' BALANCE is TOTAL minus replacement. With a total of 15 and
                            ' replacements of 4 and 1 under qtype 1, P RPL is 5 and BALANCE is 10.
                            .MSHFlexGrid1.set_TextMatrix(S, r, p_TotInward - p_Grp_Total_Ret) : r = r + 1
                        Else

                            If qtype = 1 Then
                                p_Query1 = "SELECT SUM(purchasedetail.qtyrepl) AS QTY1 FROM (purchasedetail LEFT JOIN purchase ON purchase.sno=purchasedetail.sno) where PURCHASE.SDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND PNO1 IN (" & rsreport.Fields("PNO1").Value & ")"
                                p_Query2 = "SELECT SUM(TRANSFERINdetail.qtyrepl) AS QTY1 FROM (TRANSFERINdetail LEFT JOIN TRANSFERIN ON TRANSFERIN.sno=TRANSFERINdetail.sno) where TRANSFERIN.SDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND PNO1 IN (" & rsreport.Fields("PNO1").Value & ") "
                                ' For qtype 1, each half returns one SUM row and the outer query
                                ' adds the two. SUM ignores a half whose value is null, so the
                                ' result is null only when both halves are null.
                                p_Query = "SELECT SUM(QTY1) AS QTY FROM (" & p_Query1 & " UNION ALL " & p_Query2 & ")"
                            ElseIf qtype = 2 Then
                                p_Query = "SELECT SUM(purchasedetail.qtyrepl) AS QTY FROM (purchasedetail LEFT JOIN purchase ON purchase.sno=purchasedetail.sno) where PURCHASE.SDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND PNO1 IN (" & rsreport.Fields("PNO1").Value & ")"
                            ElseIf qtype = 3 Then
                                p_Query = "SELECT SUM(TRANSFERINdetail.qtyrepl) AS QTY FROM (TRANSFERINdetail LEFT JOIN TRANSFERIN ON TRANSFERIN.sno=TRANSFERINdetail.sno) where TRANSFERIN.SDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND PNO1 IN (" & rsreport.Fields("PNO1").Value & ")"
                            End If
                            rs = Nothing
                            rs = New ADODB.Recordset
                            rs.Open(p_Query, SQLConn, ADODB.CursorTypeEnum.adOpenStatic, , -1)
                            ' A null replacement sum shows "0", and BALANCE then equals the total.
                            If IsDBNull(rs.Fields("QTY").Value) = False Then
                                .MSHFlexGrid1.set_TextMatrix(S, r, rs.Fields("QTY").Value) : r = r + 1
                                .MSHFlexGrid1.set_TextMatrix(S, r, p_TotInward - rs.Fields("QTY").Value) : r = r + 1
                            Else
                                .MSHFlexGrid1.set_TextMatrix(S, r, "0") : r = r + 1
                                ' r is not advanced after this write because BALANCE is the last
                                ' column.
                                .MSHFlexGrid1.set_TextMatrix(S, r, p_TotInward)
                            End If
                            If IsNothing(rs) = False Then If rs.State = 1 Then rs.Close()
                            rs = Nothing
                        End If
                        '--------------------------------------------------------------------
                        rsreport.MoveNext()
                    Loop
                    ' The product recordset is closed before moving to the next party, which opens
                    ' a fresh one.
                    If IsNothing(rsreport) = False Then If rsreport.State = 1 Then rsreport.Close()
                    rsreport = Nothing
                    rsparty.MoveNext()
                Loop
            End If
            ' After the last party, the party recordset is closed, repaint is restored, the form
            ' is shown and the progress window is closed.
            If IsNothing(rsparty) = False Then If rsparty.State = 1 Then rsparty.Close()
            rsparty = Nothing
            If pmsUseFastMode = True Then .MSHFlexGrid1.Redraw = True
            .Show()
            pmsCloseProcess(pmsProgressStatusVar)

            ' The run is logged with the form title and at most the first 200 characters of the
            ' heading label.
            WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
        End With
        SQLConn.Close()
        rs = Nothing
        rsreport = Nothing
        rsparty = Nothing
        rsprt = Nothing

        ' Forces a garbage collection after all the recordset references have been dropped.
        GC.Collect()

    End Sub

End Class
