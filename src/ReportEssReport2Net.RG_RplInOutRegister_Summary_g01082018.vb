' Builds a two-part replacement register in the caller's grid for a date range. The first part
' lists the out orders (replaceout with their detail lines and product names) dated in the range.
' The second lists the in records whose Rploutno points back to those same orders, followed by
' quantity and amount balances. The out pass builds the quoted order list that drives the in
' query, so it must run first. Report dates are kept in class-level fields rather than locals, and
' grid rows are appended one at a time as Index advances.
Partial Public Class ReportEssReport2Net
    Public Sub RG_RplInOutRegister_Summary_g01082018(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object(,), ByVal LoginOperator As String)
        ' With On Error Resume Next, any failing statement, such as a bad query or a null field
        ' written to the grid, is skipped and execution continues at the next line, so the grid
        ' can end up partly filled instead of the method raising.
        On Error Resume Next
        Dim cn As New ADODB.Connection 'Connection opened here
        ' One connection serves the company lookup and both report queries; it is closed at the
        ' end or right after the dialog returns 5.
        cn.Open(constring)
        ' Zeroing rows and columns clears any earlier report before the layout is rebuilt below.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_Cols(0)
        ReportFromDate = cddt1 : EndDate = cddt2
        ' When the universal report date is not in use, the company row supplies the year bounds
        ' and the date dialog is always shown; otherwise the dialog appears only when a passed
        ' date is unusable.
        If UseReportDateUniv = False Then
            Dim rs As New ADODB.Recordset
            Dim q As String
            q = "SELECT yearfrom, yearto,prefix From company"
            ' Cursor type 3 is a static cursor, which lets RecordCount report a real count; both
            ' report queries use the same mode.
            rs.Open(q, cn, 3, -1)
            ' A date equal to the midnight default is treated as not supplied, so the company
            ' yearfrom and yearto replace both ends of the range.
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or Not IsDate(EndDate) Or EndDate = "12:00:00 AM" Then
                ReportFromDate = rs.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = rs.Fields("yearto").Value
                ReportFromDate.AddDays(1)
                YearFromDate = rs.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            rs.Close()
            ' A return of 5 ends the run with the connection closed and the grid left empty.
            If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Sub
        Else
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or Not IsDate(EndDate) Or EndDate = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Sub
            End If
        End If
        ' Dates are written month-first and wrapped in # below, the date literal form Jet/Access
        ' SQL expects; for example 1 Aug 2018 becomes #08/01/2018#.
        Dim GetFromDate = Format(ReportFromDate, "MM\/dd\/yyyy")
        Dim GetToDate = Format(EndDate, "MM\/dd\/yyyy")
        cddt1 = ReportFromDate : cddt2 = EndDate

        Dim rs1 As New ADODB.Recordset
        Dim mysql As String
        ' Row 0 holds headers, row 1 stays blank and row 2 gets the yellow Out Report heading, so
        ' data starts at row 3.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(7)
        myform.MSHFlexGrid1.FixedCols = 0
        myform.MSHFlexGrid1.Fixedrows = 1
        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "Order No")
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColWidth(0, 1200)
        myform.MSHFlexGrid1.set_TextMatrix(0, 1, "Date")
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColWidth(1, 1400)
        myform.MSHFlexGrid1.set_TextMatrix(0, 2, "Product Name")
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColWidth(2, 3500)
        myform.MSHFlexGrid1.set_TextMatrix(0, 3, "Batch No")
        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColWidth(3, 1600)
        myform.MSHFlexGrid1.set_TextMatrix(0, 4, "Rim Qty")
        ' Alignment 7 right-aligns the two quantity columns; the others use 1.
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColWidth(4, 1000)
        myform.MSHFlexGrid1.set_TextMatrix(0, 5, "Fix Qty")
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColWidth(5, 1000)
        myform.MSHFlexGrid1.set_TextMatrix(0, 6, "Fix Amt")
        myform.MSHFlexGrid1.set_ColAlignment(6, 1)
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)
        ' Index is the next row to write; Rows is kept one past it so every set_TextMatrix targets
        ' an existing row.
        Dim Index As Integer = 2

        myform.MSHFlexGrid1.Col = 2 : myform.MSHFlexGrid1.Row = 2 : myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(2, 2, "Out Report")
        Index = Index + 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        myform.Text = "Rpl In Out Register (Summary)"
        myform.Label3.Text = "Rpl In Out Register Summary From " & ReportFromDate & " To " & EndDate
        myform.Show()

        ' Only out orders dated inside the range are read, and val() sorts order numbers
        ' numerically, so 9 comes before 10.
        mysql = "SELECT replaceout.invno, replaceout.invdate, product.pname, replaceoutdetail.batchno, replaceoutdetail.quantity, replaceoutdetail.FixQty, replaceoutdetail.FixRate FROM (replaceout LEFT JOIN replaceoutdetail ON replaceout.invno = replaceoutdetail.invno) LEFT JOIN product ON replaceoutdetail.pno1 = product.pno1 where replaceout.invdate between #" & GetFromDate & "# and #" & GetToDate & "# order by val(replaceout.invno)"
        rs1.Open(mysql, cn, 3, -1)
        Dim OrderNumberString As String = ""
        Dim TotalFixAmt As Double
        Dim TotalFixQty As Double
        Do While rs1.EOF = False
            ' Each fetched row adds its order number to a comma list for the In query, quoted with
            ' inner quotes doubled; for example, 12 and O'5 give '12','O''5'. An order with
            ' several detail lines is listed once per line, which IN accepts.
            If OrderNumberString = "" Then
                OrderNumberString = "'" & Replace(CStr(rs1.Fields("invno").Value), "'", "''") & "'"
            Else
                OrderNumberString = OrderNumberString & ",'" & Replace(CStr(rs1.Fields("invno").Value), "'", "''") & "'"
            End If

            myform.MSHFlexGrid1.set_TextMatrix(Index, 0, rs1.Fields("invno").Value)
            myform.MSHFlexGrid1.set_TextMatrix(Index, 1, rs1.Fields("invdate").Value)
            myform.MSHFlexGrid1.set_TextMatrix(Index, 2, rs1.Fields("pname").Value)
            myform.MSHFlexGrid1.set_TextMatrix(Index, 3, rs1.Fields("batchno").Value)
            myform.MSHFlexGrid1.set_TextMatrix(Index, 4, rs1.Fields("quantity").Value)

            myform.MSHFlexGrid1.set_TextMatrix(Index, 5, rs1.Fields("FixQty").Value)
            myform.MSHFlexGrid1.set_TextMatrix(Index, 6, Format(rs1.Fields("FixRate").Value, "########0.00"))
            ' FixRate is summed as stored, not multiplied by FixQty, so the Fix Amt total is the
            ' sum of the column shown.
            TotalFixQty = TotalFixQty + rs1.Fields("FixQty").Value
            TotalFixAmt = TotalFixAmt + rs1.Fields("FixRate").Value
            Index = Index + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            rs1.MoveNext()
        Loop
        myform.MSHFlexGrid1.Row = Index : myform.MSHFlexGrid1.Col = 2 : myform.MSHFlexGrid1.CellFontBold = True
        ' RecordCount counts fetched rows, that is detail lines, not distinct orders.
        myform.MSHFlexGrid1.set_TextMatrix(Index, 2, "Total : " & rs1.RecordCount)
        myform.MSHFlexGrid1.Row = Index : myform.MSHFlexGrid1.Col = 5 : myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(Index, 5, TotalFixQty)
        myform.MSHFlexGrid1.Row = Index : myform.MSHFlexGrid1.Col = 6 : myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(Index, 6, Format(TotalFixAmt, "########0.00"))
        ' Skipping two rows leaves one blank row between the out totals and the In Report heading.
        Index = Index + 2
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
        myform.MSHFlexGrid1.Col = 2 : myform.MSHFlexGrid1.Row = Index : myform.MSHFlexGrid1.CellFontBold = True : myform.MSHFlexGrid1.CellBackColor = Color.Yellow : myform.MSHFlexGrid1.set_TextMatrix(Index, 2, "In Report")

        Index = Index + 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        If rs1.State = 1 Then rs1.Close()
        ' With no out rows there is no order list, so the In query is not run and only its heading
        ' is shown.
        If OrderNumberString = "" Then
        Else
            ' In rows are matched to the out orders above by Rploutno, not by date, so an in
            ' record dated outside the range still appears if its out order is inside it.
            mysql = "SELECT replacein.Rploutno, replacein.creditdate, product.pname, replaceindetail.batchno, replaceindetail.quantity,  replaceindetail.amount FROM (replacein LEFT JOIN replaceindetail ON replacein.creditno = replaceindetail.creditno) LEFT JOIN product ON replaceindetail.pno1 = product.pno1 where replacein.Rploutno IN (" & OrderNumberString & ") order by val(replacein.Rploutno)"
            rs1.Open(mysql, cn, 3, -1)

            Dim AddTotalCreditQty As Double
            Dim TotalAmount As Double
            Do While rs1.EOF = False
                myform.MSHFlexGrid1.set_TextMatrix(Index, 0, rs1.Fields("Rploutno").Value)
                myform.MSHFlexGrid1.set_TextMatrix(Index, 1, rs1.Fields("creditdate").Value)
                myform.MSHFlexGrid1.set_TextMatrix(Index, 2, rs1.Fields("pname").Value)
                myform.MSHFlexGrid1.set_TextMatrix(Index, 3, rs1.Fields("batchno").Value)
                ' In quantities go into the Fix Qty column so both sections' totals line up for
                ' the balance rows.
                myform.MSHFlexGrid1.set_TextMatrix(Index, 5, rs1.Fields("quantity").Value)
                myform.MSHFlexGrid1.set_TextMatrix(Index, 6, Format(rs1.Fields("amount").Value, "########0.00"))
                AddTotalCreditQty = AddTotalCreditQty + rs1.Fields("quantity").Value
                TotalAmount = TotalAmount + rs1.Fields("amount").Value
                Index = Index + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                rs1.MoveNext()
            Loop

            myform.MSHFlexGrid1.Row = Index : myform.MSHFlexGrid1.Col = 2 : myform.MSHFlexGrid1.CellFontBold = True : myform.MSHFlexGrid1.set_TextMatrix(Index, 2, "Total : " & rs1.RecordCount)
            myform.MSHFlexGrid1.Row = Index : myform.MSHFlexGrid1.Col = 5 : myform.MSHFlexGrid1.CellFontBold = True : myform.MSHFlexGrid1.set_TextMatrix(Index, 5, AddTotalCreditQty)
            myform.MSHFlexGrid1.Row = Index : myform.MSHFlexGrid1.Col = 6 : myform.MSHFlexGrid1.CellFontBold = True : myform.MSHFlexGrid1.set_TextMatrix(Index, 6, Format(TotalAmount, "########0.00"))
            Index = Index + 2
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2

            ' The balance is out fix quantity minus in quantity; for example, 10 fixed and 4
            ' received gives Balance Qty. : 6.
            myform.MSHFlexGrid1.Row = Index : myform.MSHFlexGrid1.Col = 2 : myform.MSHFlexGrid1.CellBackColor = Color.Yellow : myform.MSHFlexGrid1.set_TextMatrix(Index, 2, "Balance Qty. : " & TotalFixQty - AddTotalCreditQty)

            Index = Index + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
            ' The amount balance is the summed FixRate of the out rows minus the summed in
            ' amounts; for example, 1500.00 - 600.00 gives 900.00.
            myform.MSHFlexGrid1.Row = Index : myform.MSHFlexGrid1.Col = 2 : myform.MSHFlexGrid1.CellBackColor = Color.Yellow : myform.MSHFlexGrid1.set_TextMatrix(Index, 2, "Balance Amt. : " & Format(TotalFixAmt - TotalAmount, "########0.00"))
        End If

        ' State 1 is the open state, so Close runs only on an open connection.
        If cn.State = 1 Then cn.Close()
    End Sub
End Class
