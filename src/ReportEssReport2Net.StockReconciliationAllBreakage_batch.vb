Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Breakage/Expiry Reconcilation All [Batchwise]: the batch-wise form of
    ''' StockReconciliationAllBreakage, with the columns of StockReconciliationAllBreakageComp_Batch
    ''' but every product and no company rows. One row per product and batch (product left joined
    ''' to stock, by name), then a GRAND TOTAL row. Opening: credit, replacement-in, sale, pack
    ''' (not converted) and tout returns of status B or E, plus breakage, less debits, dated before
    ''' cdt1. Period cdt1 to cdt2: those credits split by status B (breakage) and E (expiry), the
    ''' breakage (qty + free) and the debits. Closing = opening + credits + breakage - debits.
    ''' btch is the caller's batch-wise choice; p_Dt1, p_Dt2, RptMenuPath and RptLegend are not read.
    ''' </summary>
    Public Sub StockReconciliationAllBreakage_batch(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal btch As Boolean, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0, Optional ByVal pmsUseFastMode As Boolean = False)
        On Error Resume Next
        Dim errLog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        ' Detail table, header table, header key, header date, detail key, extra header condition.
        ' Row 5 is the debits, row 6 the breakage.
        Dim src(,) As String = {{"creditdetail", "credit", "creditno", "creditdate", "creditno", ""}, _
                                {"replaceindetail", "replacein", "creditno", "creditdate", "creditno", ""}, _
                                {"salesreturndetail", "sale", "invno", "invdate", "creditno", ""}, _
                                {"packreturndetail", "pack", "invno", "invdate", "creditno", " and convert=false"}, _
                                {"toutreturndetail", "transferout", "invno", "invdate", "creditno", ""}, _
                                {"debitdetail", "debit", "creditno", "creditdate", "creditno", ""}, _
                                {"breakagedetail", "breakage", "invno", "invdate", "invno", ""}}
        ' Per "pno1|batchno": 0 op qty, 1 op amt, 2 cr qty(br), 3 cr qty(ex), 4 credit amt,
        ' 5 breakage qty, 6 breakage amt, 7 deb qty(br), 8 deb qty(ex), 9 debit amt.
        Dim mv As New Dictionary(Of String, Double())
        Dim x() As Double
        Dim rs As ADODB.Recordset
        Dim s, per, b, c, n, Pbar, r As Integer
        Dim sql, key As String
        Dim q, a As Double
        For s = 0 To 6
            For per = 0 To 1
                If s = 6 Then
                    ' The breakage counts quantity and freequantity, in the opening as in the period.
                    sql = "select d.pno1 as pno1, d.batchno as batchno, 'B' as st, sum(d.quantity+iif(isnull(d.freequantity),0,d.freequantity)) as q, sum(d.quantity*d.rate) as a"
                Else
                    sql = "select d.pno1 as pno1, d.batchno as batchno, d.status as st, sum(d.quantity+iif(isnull(d.quantityfree),0,d.quantityfree)) as q, sum(d.amount) as a"
                End If
                sql = sql & " from " & src(s, 0) & " as d where d." & src(s, 4) & " in (select " & src(s, 1) & "." & src(s, 2) & " from " & src(s, 1) & " where (" & src(s, 1) & "." & src(s, 3) & IIf(per = 0, " < ?", " between ? and ?") & ")" & src(s, 5) & ")" & _
                      IIf(s = 6, " group by d.pno1, d.batchno", " and (d.status = 'B' or d.status = 'E') group by d.pno1, d.batchno, d.status")
                rs = Nothing
                If per = 0 Then
                    rs = OpenWithParameters(cn, sql, cdt1)
                Else
                    rs = OpenWithParameters(cn, sql, cdt1, cdt2)
                End If
                ' A failed open leaves rs Nothing and the source is skipped.
                If rs Is Nothing Then Continue For
                Do While Not rs.EOF
                    key = rs.Fields("pno1").Value & "|" & rs.Fields("batchno").Value
                    If Not mv.TryGetValue(key, x) Then
                        x = New Double(9) {}
                        mv.Add(key, x)
                    End If
                    q = PmsNumOrZero(rs.Fields("q").Value)
                    a = PmsNumOrZero(rs.Fields("a").Value)
                    If per = 0 Then
                        If s = 5 Then
                            q = -q
                            a = -a
                        End If
                        x(0) = x(0) + q
                        x(1) = x(1) + a
                    ElseIf s = 6 Then
                        x(5) = x(5) + q
                        x(6) = x(6) + a
                    Else
                        b = IIf(s = 5, 7, 2)
                        If rs.Fields("st").Value = "B" Then x(b) = x(b) + q Else x(b + 1) = x(b + 1) + q
                        x(b + 2) = x(b + 2) + a
                    End If
                    rs.MoveNext()
                Loop
                rs.Close()
            Next
        Next

        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString(), myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "Breakage-Expiry, Reconcilation All"
        myform.Label3.Text = "Breakage-Expiry, Reconcilation All [Batchwise] From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Dim hd() As String = {"NO", "PRODUCT NAME", "BATCH", "PACKING", "OP QTY", "OP AMT", "CR QTY(BR)", "CR QTY(EX)", "CREDIT AMT", "G EX/BR QTY", "G EX/BR AMT", "TOTAL QTY", "TOTAL AMT", "DEB QTY(BR)", "DEB QTY(EX)", "DEBIT AMT", "TOTAL QTY", "TOTAL AMT", "CL QTY", "CL AMT"}
        Dim amtCols() As Integer = {5, 8, 10, 12, 15, 17, 19}
        myform.MSHFlexGrid1.Rows = 1
        myform.MSHFlexGrid1.set_Cols(20)
        For c = 0 To 19
            myform.MSHFlexGrid1.set_TextMatrix(0, c, hd(c))
            myform.MSHFlexGrid1.set_ColWidth(c, IIf(c = 1, 3000, IIf(c < 4, 1200, 1500)))
            myform.MSHFlexGrid1.set_ColAlignment(c, IIf(c < 4, 1, 7))
        Next

        Dim v(19), gt(19) As Double
        rs = New ADODB.Recordset
        rs.Open("select distinct product.pno1 as pno1, product.pname as pname, product.pack1 as pack1, product.pack2 as pack2, stock.batchno as batchno from product left join stock on product.pno1 = stock.pno1 order by product.pname, product.pno1, stock.batchno", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If pmsUseFastMode Then myform.MSHFlexGrid1.Redraw = False
        Do While rs.State = ADODB.ObjectStateEnum.adStateOpen AndAlso Not rs.EOF
            If letterformat = 0 Then
                If rs.AbsolutePosition = 1 Then
                    Pbar = pmsSetProcess("Please Wait !!! Preparing Report.....", myform.Label3.Text)
                ElseIf pmsUseFastMode = False OrElse rs.AbsolutePosition Mod 25 = 0 Then
                    If pmsProcessStatus(Pbar, "") Then
                        If pmsUseFastMode Then myform.MSHFlexGrid1.Redraw = True
                        pmsCloseProcess(Pbar)
                        cn.Close()
                        Exit Sub
                    End If
                End If
            End If
            key = rs.Fields("pno1").Value & "|" & rs.Fields("batchno").Value
            If Not mv.TryGetValue(key, x) Then x = New Double(9) {}
            For c = 0 To 6
                v(c + 4) = x(c)
            Next
            v(11) = x(2) + x(3) + x(5)
            v(12) = x(4) + x(6)
            v(13) = x(7)
            v(14) = x(8)
            v(15) = x(9)
            v(16) = x(7) + x(8)
            v(17) = x(9)
            v(18) = x(0) + v(11) - v(16)
            v(19) = x(1) + v(12) - v(17)
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            r = myform.MSHFlexGrid1.Rows - 1
            myform.MSHFlexGrid1.set_TextMatrix(r, 0, CStr(rs.Fields("pno1").Value))
            myform.MSHFlexGrid1.set_TextMatrix(r, 1, rs.Fields("pname").Value & "")
            myform.MSHFlexGrid1.set_TextMatrix(r, 2, rs.Fields("batchno").Value & "")
            myform.MSHFlexGrid1.set_TextMatrix(r, 3, rs.Fields("pack1").Value & " X " & rs.Fields("pack2").Value)
            For c = 4 To 19
                myform.MSHFlexGrid1.set_TextMatrix(r, c, Format(v(c), IIf(Array.IndexOf(amtCols, c) >= 0, "########0.00", "########0.###")))
                gt(c) = gt(c) + v(c)
            Next
            n = n + 1
            rs.MoveNext()
        Loop
        rs.Close()

        ' A blank row, then the grand total in yellow bold.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
        r = myform.MSHFlexGrid1.Rows - 1
        myform.MSHFlexGrid1.set_TextMatrix(r, 1, "GRAND TOTAL : " & n)
        For c = 4 To 19
            myform.MSHFlexGrid1.set_TextMatrix(r, c, Format(gt(c), IIf(Array.IndexOf(amtCols, c) >= 0, "########0.00", "########0.###")))
        Next
        myform.MSHFlexGrid1.Row = r
        For c = 1 To 19
            myform.MSHFlexGrid1.Col = c
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True
        Next
        If pmsUseFastMode Then myform.MSHFlexGrid1.Redraw = True
        myform.MSHFlexGrid1.FixedRows = 1

        pmsCloseProcess(Pbar)
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        cn.Close()
    End Sub

End Class
