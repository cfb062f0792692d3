' Builds the replacement in/out summary in a late-bound form's grid. Outgoing replacement lines
' dated between the two text dates are listed first, with totals. Incoming lines whose out-order
' number matches any of those outgoing orders are listed next, with their own totals. Two balance
' rows (out minus in) close the report. The order numbers gathered in the first query drive the
' second query's IN list, and the four running totals carry across both sections into the balance
' rows.
Imports NorneNor.ClsUpdateTables
Imports NorneNor.SK_ModGlobal

Partial Public Class ReportEssReport2Net

    Public Sub RG_RplInOutRegister_Summarysub(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any runtime error sends execution to the next statement, so a failed open, field read or
        ' grid call does not stop the report.
        On Error Resume Next
        Dim j, i, k, pid As Object
        Dim WRow As New clsPmsErrorLog
        Dim str, str1 As Object
        Dim strTitle As String
        Dim cn As New ADODB.Connection, Bal_Qtyc, Bal_Qtyk As Double, Bal_Amtc, Bal_Amtk As Double
        cn.Open(constring)
        ' Clearing to zero rows and columns before resizing drops any cells left from an earlier
        ' run on the same form.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_Cols(0)
        ' Row 0 is the fixed header, row 1 stays blank and row 2 holds the "Out Report" caption.
        ' Alignment 1 is left and 7 is right, and widths are in twips.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(7)
        myform.MSHFlexGrid1.FixedCols = 0
        myform.MSHFlexGrid1.Fixedrows = 1
        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "Order No")
        myform.MSHFlexGrid1.set_ColWidth(0, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, 1, "Date")
        myform.MSHFlexGrid1.set_ColWidth(1, 1400)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, 2, "Product Name")
        myform.MSHFlexGrid1.set_ColWidth(2, 3500)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, 3, "Batch No")
        myform.MSHFlexGrid1.set_ColWidth(3, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, 4, "Rim Qty")
        myform.MSHFlexGrid1.set_ColWidth(4, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
        myform.MSHFlexGrid1.set_TextMatrix(0, 5, "Fix Qty")
        myform.MSHFlexGrid1.set_ColWidth(5, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
        myform.MSHFlexGrid1.set_TextMatrix(0, 6, "Fix Amt")
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 7)

        j = 2
        ' CellFontBold and CellBackColor act on the current Row/Col, so the cell is selected
        ' first; later total and caption cells follow the same pattern.
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.Row = 2
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(2, 2, "Out Report")

        j = j + 1
        ' Rows is grown one step ahead of j, so row j always exists before it is written. Here
        ' Rows becomes 4 for the first data row at index 3.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "Rpl In Out Register (Summary)"
        ' cdt1 and cdt2 appear only in captions. The query filters on the p_Dt1 and p_Dt2 strings.
        myform.Label3.Text = "Rpl In Out Register Summary From " & cdt1 & " To " & cdt2


        myform.Show()
        Dim rsout As Object
        Dim outorderno As String
        Dim outOrderList As New List(Of String)
        Dim outOrderValue As String
        Dim inPlaceholders As String
        Dim cmdOut As New ADODB.Command
        Dim cmdIn As New ADODB.Command
        ' Order numbers are sorted by numeric value rather than as text, so "9" comes before "10".
        str = "SELECT replaceout.invno, replaceout.invdate, product.pname, replaceoutdetail.batchno, replaceoutdetail.quantity, replaceoutdetail.FixQty, replaceoutdetail.FixRate " & _
                    "FROM (replaceout LEFT JOIN replaceoutdetail ON replaceout.invno = replaceoutdetail.invno) LEFT JOIN product ON replaceoutdetail.pno1 = product.pno1 " & _
                    "where replaceout.invdate between ? and ? order by val(replaceout.invno)"
        cmdOut.ActiveConnection = cn
        cmdOut.CommandText = str
        AppendRplTextParameter(cmdOut, p_Dt1)
        AppendRplTextParameter(cmdOut, p_Dt2)
        rsout = Nothing
        rsout = New ADODB.Recordset
        rsout.CursorType = ADODB.CursorTypeEnum.adOpenStatic
        rsout.Open(cmdOut)
        ' The "c" totals collect the outgoing section and the "k" totals collect the incoming
        ' section, and both pairs are subtracted at the end.
        Bal_Qtyc = 0 : Bal_Qtyk = 0 : Bal_Amtc = 0 : Bal_Amtk = 0
        outorderno = ""
        While rsout.EOF = False
            ' The comma-joined string is only checked for emptiness later. The distinct list below
            ' is what feeds the second query.
            If outorderno = "" Then
                outorderno = rsout.Fields("invno").Value
            Else
                outorderno = outorderno & "," & rsout.Fields("invno").Value
            End If
            outOrderValue = Convert.ToString(rsout.Fields("invno").Value)
            ' One order can have several detail lines, so duplicates are skipped. Each order
            ' therefore gets a single IN placeholder.
            If Not outOrderList.Contains(outOrderValue) Then outOrderList.Add(outOrderValue)
            myform.MSHFlexGrid1.set_TextMatrix(j, 0, rsout.Fields("invno").Value)
            myform.MSHFlexGrid1.set_TextMatrix(j, 1, rsout.Fields("invdate").Value)
            myform.MSHFlexGrid1.set_TextMatrix(j, 2, rsout.Fields("pname").Value)
            myform.MSHFlexGrid1.set_TextMatrix(j, 3, rsout.Fields("batchno").Value)
            myform.MSHFlexGrid1.set_TextMatrix(j, 4, rsout.Fields("quantity").Value)
            myform.MSHFlexGrid1.set_TextMatrix(j, 5, rsout.Fields("FixQty").Value)
            myform.MSHFlexGrid1.set_TextMatrix(j, 6, Format(rsout.Fields("FixRate").Value, "########0.00"))
            ' Only FixQty and FixRate are totalled. The Rim Qty column (quantity) is shown but not
            ' summed.
            Bal_Qtyc = Bal_Qtyc + rsout.Fields("FixQty").Value
            Bal_Amtc = Bal_Amtc + rsout.Fields("FixRate").Value
            j = j + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            rsout.MoveNext()
        End While
        myform.MSHFlexGrid1.Row = j
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.CellFontBold = True
        ' RecordCount works because the cursor is static, and it counts detail rows rather than
        ' distinct orders.
        myform.MSHFlexGrid1.set_TextMatrix(j, 2, "Total : " & rsout.RecordCount)

        myform.MSHFlexGrid1.Row = j
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(j, 5, Bal_Qtyc)
        myform.MSHFlexGrid1.Row = j
        myform.MSHFlexGrid1.Col = 6
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(j, 6, Format(Bal_Amtc, "########0.00"))
        ' Adding 2 leaves one blank row between the out totals and the "In Report" caption.
        j = j + 2
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2

        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.Row = j
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(j, 2, "In Report")
        j = j + 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        If IsNothing(rsout) = False Then
            If rsout.State = ADODB.ObjectStateEnum.adStateOpen Then
                rsout.Close()
                rsout = Nothing
            End If
        End If
        ' With no outgoing rows, the report stops after the "In Report" caption. No incoming query
        ' runs and no user log is written.
        If outorderno = "" Then
            cn.Close()
            Exit Sub
        End If
        inPlaceholders = ""
        ' ADODB parameters are positional, so each value is appended in the same order as its "?"
        ' is added. For example, orders 12 and 15 give "?,?" with p0=12 and p1=15.
        For Each outOrderValue In outOrderList
            If inPlaceholders = "" Then
                inPlaceholders = "?"
            Else
                inPlaceholders = inPlaceholders & ",?"
            End If
            AppendRplTextParameter(cmdIn, outOrderValue)
        Next
        str = "SELECT replacein.Rploutno, replacein.creditdate, product.pname, replaceindetail.batchno, replaceindetail.quantity, " & _
                    " replaceindetail.amount FROM (replacein LEFT JOIN replaceindetail ON replacein.creditno = replaceindetail.creditno) LEFT JOIN product ON replaceindetail.pno1 = product.pno1 " & _
                    "where replacein.Rploutno IN (" & inPlaceholders & ") order by val(replacein.Rploutno)"
        cmdIn.ActiveConnection = cn
        cmdIn.CommandText = str
        rsout = Nothing
        rsout = New ADODB.Recordset
        rsout.CursorType = ADODB.CursorTypeEnum.adOpenStatic
        rsout.Open(cmdIn)
        While rsout.EOF = False
            ' AbsolutePosition is 1 on the first row, which opens the progress display. On every
            ' later row the status call is checked, and a True result closes the recordset,
            ' progress display and connection and returns early.
            i = rsout.AbsolutePosition : k = i
            strTitle = "Rpl In Out Register (Summary) " & cdt1 & " To " & cdt2

            If Val(k) = 1 Then
                pid = pmsSetProcess("Please Wait !!! Preparing Report.....", strTitle)
            ElseIf pmsProcessStatus(pid, "") Then
                rsout.Close()
                rsout = Nothing
                pmsCloseProcess(pid)
                cn.Close()
                Exit Sub
            End If

            str1 = "Gathering Information....."
            myform.MSHFlexGrid1.set_TextMatrix(j, 0, rsout.Fields("Rploutno").Value)
            myform.MSHFlexGrid1.set_TextMatrix(j, 1, rsout.Fields("creditdate").Value)
            myform.MSHFlexGrid1.set_TextMatrix(j, 2, rsout.Fields("pname").Value)
            myform.MSHFlexGrid1.set_TextMatrix(j, 3, rsout.Fields("batchno").Value)
            ' Incoming quantity goes into the Fix Qty column (5), lining up with the outgoing
            ' FixQty totals it is compared against.
            myform.MSHFlexGrid1.set_TextMatrix(j, 5, rsout.Fields("quantity").Value)
            myform.MSHFlexGrid1.set_TextMatrix(j, 6, Format(rsout.Fields("amount").Value, "########0.00"))
            Bal_Qtyk = Bal_Qtyk + rsout.Fields("quantity").Value
            Bal_Amtk = Bal_Amtk + rsout.Fields("amount").Value
            j = j + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            rsout.MoveNext()
        End While
        myform.MSHFlexGrid1.Row = j
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(j, 2, "Total : " & rsout.RecordCount)
        myform.MSHFlexGrid1.Row = j
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(j, 5, Bal_Qtyk)
        myform.MSHFlexGrid1.Row = j
        myform.MSHFlexGrid1.Col = 6
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(j, 6, Format(Bal_Amtk, "########0.00"))
        j = j + 2
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
        myform.MSHFlexGrid1.Row = j
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        ' Example: outgoing FixQty 10 and 5 give 15, incoming quantity 12 gives 12, so the row
        ' reads "Balance Qty. : 3".
        myform.MSHFlexGrid1.set_TextMatrix(j, 2, "Balance Qty. : " & Bal_Qtyc - Bal_Qtyk)
        j = j + 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        ' Rows grows by 3 in total here, while only the row at j is written next.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
        myform.MSHFlexGrid1.Row = j
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        ' The amount balance is outgoing FixRate total minus incoming amount total. Format gives
        ' two decimals, so 250 - 75.5 shows as "174.50".
        myform.MSHFlexGrid1.set_TextMatrix(j, 2, "Balance Amt. : " & Format(Bal_Amtc - Bal_Amtk, "########0.00"))
        ' The log entry takes the form title and at most the first 200 characters of the caption
        ' label.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        pmsCloseProcess(pid)

        If IsNothing(rsout) = False Then
            If rsout.State = ADODB.ObjectStateEnum.adStateOpen Then
                rsout.Close()
                rsout = Nothing
            End If
        End If
        cn.Close()

    End Sub

    ''' <summary>
    ''' Appends one positional Unicode-text input parameter named p0, p1, and so on from the current
    ''' count. The size is the string length but at least 1, so "1024" gets size 4 and an empty
    ''' string gets size 1.
    ''' </summary>
    Private Sub AppendRplTextParameter(ByVal cmd As ADODB.Command, ByVal value As String)
        Dim size As Integer = Math.Max(1, Len(value))
        cmd.Parameters.Append(cmd.CreateParameter("p" & cmd.Parameters.Count, ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, size, value))
    End Sub
End Class
