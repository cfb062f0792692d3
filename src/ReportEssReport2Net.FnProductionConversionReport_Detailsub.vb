Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Partial Public Class ReportEssReport2Net
    
    ''' <summary>
    ''' Builds an in/out register in the form's grid from two passes over the same party list. The
    ''' summary pass groups each party's out and in detail lines by product and works out a
    ''' remaining quantity for each out product. The detail pass lists every out and in line, with
    ''' party balances and grand totals. p_Dt1 and p_Dt2 go between # marks as SQL date literals.
    ''' pcode goes inside an IN list unquoted, so it must already be comma-separated codes that the
    ''' SQL accepts.
    ''' </summary>
    Public Sub FnProductionConversionReport_Detailsub(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_CNT As Object, ByVal pcode As Object, ByVal LoginOperator As String)
        ' Every failing statement, such as the connection open, a query or a cell conversion, is
        ' passed over and the next statement runs. The grid can therefore end up partly filled
        ' instead of the sub stopping.
        On Error Resume Next
        Dim I As Object
        Dim srow As Object
        Dim setcolors As Object
        Dim recPos As Object
        Dim mymainbar As Object
        Dim mycaption3 As Object
        Dim Oerror As New clsPmsErrorLog
        Dim mycaption2 As String
        Dim dbCollection As New ADODB.Connection
        dbCollection.Open(constring)

        ' Emptying the grid to zero rows and columns first means nothing from an earlier report
        ' survives the resize below.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        Dim rsprod As New ADODB.Recordset
        Dim dtbl2 As DataTable = Nothing
        ' Row 0 is the fixed header and row 1 stays blank. Row 2 receives the summary heading,
        ' which is why srow starts at 2.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(10)
        myform.MSHFlexGrid1.FixedCols = 0
        myform.MSHFlexGrid1.fixedRows = 1

        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "Order No")
        myform.MSHFlexGrid1.set_ColWidth(0, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

        myform.MSHFlexGrid1.set_TextMatrix(0, 1, "Date")
        myform.MSHFlexGrid1.set_ColWidth(1, 1400)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)

        myform.MSHFlexGrid1.set_TextMatrix(0, 2, "Party/Product Name")
        myform.MSHFlexGrid1.set_ColWidth(2, 4000)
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
        myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 5)

        myform.MSHFlexGrid1.set_TextMatrix(0, 6, "Fix Amt")
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 7)

        myform.MSHFlexGrid1.set_TextMatrix(0, 7, "Amt")
        myform.MSHFlexGrid1.set_ColWidth(7, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(7, 7)


        myform.MSHFlexGrid1.set_TextMatrix(0, 8, "Remaining Qty")
        myform.MSHFlexGrid1.set_ColWidth(8, 2000)
        myform.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(8, 7)

        myform.MSHFlexGrid1.set_TextMatrix(0, 9, "Remarks")
        myform.MSHFlexGrid1.set_ColWidth(9, 2000)
        myform.MSHFlexGrid1.set_ColAlignment(9, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(9, 1)

        ' The label keeps its font name and size but is made bold.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString(), CSng(myform.Label3.Font.size), System.Drawing.FontStyle.Bold)
        myform.Text = "Rpl In Out Register (Detail)"
        myform.Label3.Text = "Rpl In Out Register Detail From " & cdt1 & " To " & cdt2
        myform.Show()

        If setcolors Then
            myform.MSHFlexGrid1.Redraw = False
        End If

        ' srow is the next grid row to write. Each step that advances srow also adds the same
        ' number of rows, so Rows stays at srow + 1 and the row at srow always exists before it is
        ' written. For example, Rows is 4 once the summary heading moves srow to 3.
        srow = 2
        ' Lists each party with out records in the date range whose code is in pcode, sorted by
        ' name. The recordset is read to its end by the summary pass and then reopened for the
        ' detail pass.
        Dim strsql = "select distinct party.pname,party.pcode from replaceout left join party on replaceout.pcode=party.pcode where replaceout.invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# and party.pcode in (" & pcode & ") order by party.pname"
        ' Setting Row and Col selects one cell, and the CellFontBold and CellBackColor assignments
        ' that follow style only that cell. This is why Row and Col are set again before each
        ' styled cell throughout the method.
        myform.MSHFlexGrid1.Row = srow
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.set_TextMatrix(srow, 2, "Summery View.")
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.LightGreen
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        srow = srow + 1

        Dim rscl As Object = Nothing
        rscl = New ADODB.Recordset
        rscl.Open(strsql, dbCollection, ADODB.CursorTypeEnum.adOpenStatic)
        Dim strsql2 As Object
        ' Loads a conversion table once for the whole run. Each row pairs an in product and its
        ' quantity from batchtabledetail2 with the out product and quantity from batchtabledetail1
        ' that share the same sno. The summary pass uses it to turn in quantities into out-product
        ' quantities.
        strsql2 = " SELECT b2.pname as inProd,b2.quantity as inQty, b1.pname as outProd,b1.quantity as outQty " &
                  "FROM (SELECT b2.sno, p.pname ,b2.quantity FROM batchtabledetail2 AS b2  LEFT JOIN product AS p ON b2.pno = p.pno1)  AS b2 " &
                  "LEFT JOIN (SELECT b1.sno, p.pname  ,b1.quantity FROM batchtabledetail1 AS b1  LEFT JOIN product AS p ON b1.pno = p.pno1)  AS b1 ON b2.sno = b1.sno; " &
                  " "
        dtbl2 = New DataTable
        ' The adapter reads through its own OleDb connection, built from the same connection
        ' string as the ADODB connection. Fill opens that connection and closes it again when it
        ' finds it closed.
        Using d As Object = New OleDb.OleDbDataAdapter(strsql2, New OleDb.OleDbConnection(dbCollection.ConnectionString))
            d.Fill(dtbl2)
        End Using

        Dim OpCode As Object
        Dim oOpCode As Object

        OpCode = ""
        oOpCode = ""

        Dim strprod As String
        Dim tAmt As Double
        Dim tQty As Double
        Dim taQty As Double
        Dim taAmt As Double
        Dim gTQty As Double
        Dim gTaQty As Double
        Dim gTAmt As Double
        Dim gTaAmt As Double
        Dim Scount As Object

        While rscl.EOF = False

            ' OpCode holds the previous party name, so a yellow party heading is written only when
            ' the name changes. Two parties with the same name but different codes share one
            ' heading, and both of their sections follow it.
            oOpCode = rscl.Fields("pname").Value
            If oOpCode <> OpCode Then
                myform.MSHFlexGrid1.Col = 2
                myform.MSHFlexGrid1.Row = srow
                myform.MSHFlexGrid1.CellFontItalic = True
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(srow, 2, rscl.Fields("pname").Value)


                ' Moving two rows leaves a blank line under the heading.
                srow = srow + 2
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
            End If
            OpCode = rscl.Fields("pname").Value


            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.Row = srow
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(srow, 2, "Out Report")
            srow = srow + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

            ' These running totals and the product count belong to one party and restart for each
            ' party.
            strprod = ""
            tAmt = 0
            tQty = 0
            taQty = 0
            taAmt = 0
            Scount = 0

            ' Sorting by product name keeps all of one product's lines together, which the
            ' grouping loop below relies on.
            strsql2 = "SELECT replaceout.invno, replaceout.invdate, product.pname, replaceoutdetail.batchno, replaceoutdetail.quantity, replaceoutdetail.FixQty, replaceoutdetail.FixRate,replaceout.remarks FROM (replaceout LEFT JOIN replaceoutdetail ON replaceout.invno = replaceoutdetail.invno) LEFT JOIN product ON replaceoutdetail.pno1 = product.pno1 where replaceout.pcode=" & rscl.Fields("pcode").Value & " and replaceout.invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#  order by product.pname"

            rsprod = Nothing
            rsprod = New ADODB.Recordset
            rsprod.Open(strsql2, dbCollection, ADODB.CursorTypeEnum.adOpenStatic)         '----------

            ' A freshly opened recordset that holds rows is at position 1, so a progress window is
            ' opened for each such party. For any other position the existing window is asked for
            ' its status, and True closes it and the connection and ends the sub.
            recPos = rsprod.AbsolutePosition
            I = recPos
            mycaption2 = "Rpl In Out Register (Detail) " & cdt1 & " To " & cdt2

            If Val(I) = 1 Then
                mymainbar = pmsSetProcess("Please Wait !!! Preparing Report.....", mycaption2)
            ElseIf pmsProcessStatus(mymainbar, "") = True Then
                pmsCloseProcess(mymainbar)
                dbCollection.Close()
                Exit Sub
            End If
            mycaption3 = "Gathering Information....."
            Dim listt As New List(Of String)
            Dim listt1 As New List(Of String)
            Dim currentprod = ""
            Dim previousprod = ""

            ' Each run of equal product names becomes one grid row. A new name writes the row with
            ' zeros in columns 4, 5 and 7, and each record then adds into the row at srow - 1. For
            ' example, two lines of the same product with quantities 10 and 5 leave 15 in column
            ' 4.
            While Not rsprod.EOF
                currentprod = rsprod.Fields("pname").Value
                If strprod = "" Then
                    ' Collects every out invoice number as a quoted list, for example '12','15'.
                    ' The in query uses this list to match returns. A number repeats once for each
                    ' of its detail lines.
                    strprod = "'" & rsprod.Fields("invno").Value & "'"
                Else
                    strprod = strprod & ",'" & rsprod.Fields("invno").Value & "'"
                End If
                If currentprod <> previousprod Then
                    myform.MSHFlexGrid1.set_TextMatrix(srow, 2, rsprod.Fields("pname").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(srow, 4, 0)
                    myform.MSHFlexGrid1.set_TextMatrix(srow, 5, 0)
                    myform.MSHFlexGrid1.set_TextMatrix(srow, 7, 0)
                    ' Entries take the form "row,4,product". The later steps split them to find
                    ' the product's grid row, the column holding its out quantity, and the name
                    ' used to match the conversion table.
                    listt.Add(srow.ToString + ",4," + rsprod.Fields("pname").Value)
                    Scount = Scount + 1
                    srow = srow + 1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                End If
                myform.MSHFlexGrid1.set_TextMatrix(srow - 1, 4, Convert.ToDouble(myform.MSHFlexGrid1.get_TextMatrix(srow - 1, 4)) + rsprod.Fields("quantity").Value)
                myform.MSHFlexGrid1.set_TextMatrix(srow - 1, 5, Convert.ToDouble(myform.MSHFlexGrid1.get_TextMatrix(srow - 1, 5)) + rsprod.Fields("FixQty").Value)
                ' The format always prints at least one whole digit and exactly two decimals. For
                ' example, 1234.5 becomes 1234.50 and 0.456 becomes 0.46.
                myform.MSHFlexGrid1.set_TextMatrix(srow - 1, 7, Format(Convert.ToDouble(myform.MSHFlexGrid1.get_TextMatrix(srow - 1, 7)) + rsprod.Fields("FixRate").Value, "########0.00"))
                tQty = tQty + rsprod.Fields("FixQty").Value
                tAmt = tAmt + rsprod.Fields("FixRate").Value

                previousprod = rsprod.Fields("pname").Value
                rsprod.MoveNext()
            End While

            myform.MSHFlexGrid1.Row = srow
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.CellFontBold = True
            ' In this pass Scount counts product rows, not detail lines. The total row shows the
            ' summed FixQty under Fix Qty and the summed FixRate under Amt.
            myform.MSHFlexGrid1.set_TextMatrix(srow, 2, "Total : " & Scount)
            myform.MSHFlexGrid1.Row = srow
            myform.MSHFlexGrid1.Col = 5
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(srow, 5, tQty)
            myform.MSHFlexGrid1.Row = srow
            myform.MSHFlexGrid1.Col = 7
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(srow, 7, Format(tAmt, "########0.00"))
            srow = srow + 2
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2

            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.Row = srow
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(srow, 2, "In Report")
            srow = srow + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

            If rsprod.State = 1 Then
                rsprod.Close()
            End If
            ' Fetches the in lines whose Rploutno is one of this party's out invoices, sorted by
            ' product name so that each product's lines group together as in the out loop.
            strsql2 = "SELECT replacein.Rploutno, replacein.creditdate, product.pname, replaceindetail.batchno, replaceindetail.quantity, replaceindetail.rate2, replaceindetail.amount,replacein.remarks FROM (replacein LEFT JOIN replaceindetail ON replacein.creditno = replaceindetail.creditno) LEFT JOIN product ON replaceindetail.pno1 = product.pno1 where replacein.Rploutno IN (" & strprod & ") order by product.pname"
            rsprod = Nothing
            rsprod = New ADODB.Recordset
            rsprod.Open(strsql2, dbCollection, ADODB.CursorTypeEnum.adOpenStatic)         '----------

            Scount = 0
            currentprod = ""
            previousprod = ""
            ' Uses the same grouping as the out loop, with entries "row,5,product" kept in listt1.
            ' Column 5 sums quantity, column 6 sums amount, and column 7 sums rate2 times
            ' quantity. For example, rate2 2.5 and quantity 4 add 10.00 to column 7.
            While Not rsprod.EOF
                currentprod = rsprod.Fields("pname").Value
                If currentprod <> previousprod Then
                    myform.MSHFlexGrid1.set_TextMatrix(srow, 2, rsprod.Fields("pname").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(srow, 5, 0)
                    myform.MSHFlexGrid1.set_TextMatrix(srow, 6, 0)
                    myform.MSHFlexGrid1.set_TextMatrix(srow, 7, 0)
                    listt1.Add(srow.ToString + ",5," + rsprod.Fields("pname").Value)
                    Scount = Scount + 1
                    srow = srow + 1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                End If
                taQty = taQty + rsprod.Fields("quantity").Value
                taAmt = taAmt + rsprod.Fields("amount").Value

                myform.MSHFlexGrid1.set_TextMatrix(srow - 1, 7, Format(Convert.ToDouble(myform.MSHFlexGrid1.get_TextMatrix(srow - 1, 7)) + (rsprod.Fields("rate2").Value * rsprod.Fields("quantity").Value), "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(srow - 1, 6, Format(Convert.ToDouble(myform.MSHFlexGrid1.get_TextMatrix(srow - 1, 6)) + rsprod.Fields("amount").Value, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(srow - 1, 5, Convert.ToDouble(myform.MSHFlexGrid1.get_TextMatrix(srow - 1, 5)) + rsprod.Fields("quantity").Value)
                previousprod = rsprod.Fields("pname").Value
                rsprod.MoveNext()
            End While

            ' The Remaining Qty column of each out product row starts as that row's out quantity,
            ' taken from the column stored in the list entry.
            For Each listtItem In listt
                Dim s As String() = listtItem.Split(",")
                myform.MSHFlexGrid1.set_TextMatrix(s(0), 8, myform.MSHFlexGrid1.get_TextMatrix(s(0), s(1)))
            Next
            ' Scrolls the grid so the row being written is at the top.
            myform.MSHFlexGrid1.topRow = srow

            For Each listt2Item In listt1
                ' The split is limited to three parts so that a product name containing commas
                ' stays whole in the third part.
                Dim s2 As String() = listt2Item.Split(New Char() {","c}, 3)
                Dim inQty As Double = myform.MSHFlexGrid1.get_TextMatrix(s2(0), s2(1))
                ' Single quotes in the name are doubled to fit the DataTable.Select filter syntax.
                ' Every conversion row for this in product is then tried against the out product
                ' rows.
                For Each Dtrow As DataRow In dtbl2.Select("inProd='" & s2(2).Replace("'", "''") & "'")
                    For Each listtItem In listt
                        Dim s As String() = listtItem.Split(New Char() {","c}, 3)
                        If Dtrow("outProd") = s(2) Then
                            ' Scales the in quantity by the table's out-to-in ratio. For example,
                            ' a row converting 2 in to 3 out with an in quantity of 10 gives 15,
                            ' so a remaining quantity of 40 drops to 25. Exit For stops at the
                            ' first out row with a matching name.
                            Dim rtnqty As Double = Dtrow("outqty") / Dtrow("inqty") * inQty
                            ' Format returns text with four decimals, which becomes a Double again
                            ' on assignment. For example, 3.333333 becomes 3.3333.
                            rtnqty = Format(rtnqty, "0.0000")
                            myform.MSHFlexGrid1.set_TextMatrix(s(0), 8, myform.MSHFlexGrid1.get_TextMatrix(s(0), 8) - rtnqty)
                            Exit For
                        End If
                    Next
                Next
            Next

            myform.MSHFlexGrid1.Row = srow
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.CellFontBold = True
            ' The in total row shows the summed quantity under Fix Qty and the summed amount under
            ' Fix Amt.
            myform.MSHFlexGrid1.set_TextMatrix(srow, 2, "Total : " & Scount)
            myform.MSHFlexGrid1.Row = srow
            myform.MSHFlexGrid1.Col = 5
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(srow, 5, taQty)
            myform.MSHFlexGrid1.Row = srow
            myform.MSHFlexGrid1.Col = 6
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(srow, 6, Format(taAmt, "########0.00"))
            srow = srow + 2
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2

            rscl.MoveNext()
        End While
        ' The summary pass left rscl at its end, so the same party query is opened again for the
        ' detail pass.
        rscl = Nothing
        rscl = New ADODB.Recordset
        rscl.Open(strsql, dbCollection, ADODB.CursorTypeEnum.adOpenStatic)
        OpCode = ""
        oOpCode = ""

        myform.MSHFlexGrid1.Row = srow
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.set_TextMatrix(srow, 2, "Detail View.")
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.LightGreen
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        srow = srow + 1

        ' The detail pass writes one grid row for each out line and each in line of a party,
        ' followed by subtotals and balance lines. Unlike the party totals, the g-prefixed grand
        ' totals are never reset, so they add up across all parties.
        While rscl.EOF = False
            oOpCode = rscl.Fields("pname").Value

            If oOpCode <> OpCode Then
                myform.MSHFlexGrid1.Col = 2
                myform.MSHFlexGrid1.Row = srow
                myform.MSHFlexGrid1.CellFontItalic = True
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(srow, 2, rscl.Fields("pname").Value)
                srow = srow + 2
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
            End If
            OpCode = rscl.Fields("pname").Value

            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.Row = srow
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(srow, 2, "Out Report")
            srow = srow + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            strprod = ""
            tAmt = 0
            tQty = 0
            taQty = 0
            taAmt = 0
            Scount = 0

            ' val() sorts invoice numbers as numbers, so 9 comes before 10 rather than after it.
            strsql2 = "SELECT replaceout.invno, replaceout.invdate, product.pname, replaceoutdetail.batchno, replaceoutdetail.quantity, replaceoutdetail.FixQty, replaceoutdetail.FixRate,replaceout.remarks FROM (replaceout LEFT JOIN replaceoutdetail ON replaceout.invno = replaceoutdetail.invno) LEFT JOIN product ON replaceoutdetail.pno1 = product.pno1 where replaceout.pcode=" & rscl.Fields("pcode").Value & " and replaceout.invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#  order by val(replaceout.invno)"
            rsprod = Nothing
            rsprod = New ADODB.Recordset
            rsprod.Open(strsql2, dbCollection, ADODB.CursorTypeEnum.adOpenStatic)         '----------
            While Not rsprod.EOF
                ' Here the position is checked on every out record. Position 1 opens the progress
                ' window, and a True status from the window closes it and the connection and
                ' leaves the sub.
                recPos = rsprod.AbsolutePosition
                I = recPos
                mycaption2 = "Rpl In Out Register (Detail) " & cdt1 & " To " & cdt2
                If Val(I) = 1 Then
                    mymainbar = pmsSetProcess("Please Wait !!! Preparing Report.....", mycaption2)
                Else
                    If (setcolors = False OrElse Val(I) Mod 25 = 0) AndAlso pmsProcessStatus(mymainbar, "") = True Then
                        If setcolors Then
                            myform.MSHFlexGrid1.Redraw = True
                        End If
                        pmsCloseProcess(mymainbar)
                        dbCollection.Close()
                        Exit Sub
                    End If
                End If
                mycaption3 = "Gathering Information....."

                If strprod = "" Then
                    strprod = "'" & rsprod.Fields("invno").Value & "'"
                Else
                    strprod = strprod & ",'" & rsprod.Fields("invno").Value & "'"
                End If

                ' One row per out line: invoice, date, product, batch, quantity under Rim Qty,
                ' FixQty under Fix Qty, FixRate under Fix Amt with two decimals, and remarks.
                myform.MSHFlexGrid1.set_TextMatrix(srow, 0, rsprod.Fields("invno").Value)
                myform.MSHFlexGrid1.set_TextMatrix(srow, 1, rsprod.Fields("invdate").Value)
                myform.MSHFlexGrid1.set_TextMatrix(srow, 2, rsprod.Fields("pname").Value)
                myform.MSHFlexGrid1.set_TextMatrix(srow, 3, rsprod.Fields("batchno").Value)
                myform.MSHFlexGrid1.set_TextMatrix(srow, 4, rsprod.Fields("quantity").Value)
                myform.MSHFlexGrid1.set_TextMatrix(srow, 5, rsprod.Fields("FixQty").Value)
                myform.MSHFlexGrid1.set_TextMatrix(srow, 6, Format(rsprod.Fields("FixRate").Value, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(srow, 9, rsprod.Fields("remarks").Value)

                tQty = tQty + rsprod.Fields("FixQty").Value
                tAmt = tAmt + rsprod.Fields("FixRate").Value
                Scount = Scount + 1
                gTQty = gTQty + rsprod.Fields("FixQty").Value
                gTAmt = gTAmt + rsprod.Fields("FixRate").Value
                srow = srow + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                rsprod.MoveNext()
            End While

            myform.MSHFlexGrid1.Row = srow
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(srow, 2, "Total : " & Scount)
            myform.MSHFlexGrid1.Row = srow
            myform.MSHFlexGrid1.Col = 5
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(srow, 5, tQty)
            myform.MSHFlexGrid1.Row = srow
            myform.MSHFlexGrid1.Col = 6
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(srow, 6, Format(tAmt, "########0.00"))
            srow = srow + 2
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2

            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.Row = srow
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(srow, 2, "In Report")
            srow = srow + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

            If rsprod.State = 1 Then
                rsprod.Close()
            End If
            ' In lines for this party's out invoices, sorted by the out invoice number as a number
            ' so that they follow the out section's order.
            strsql2 = "SELECT replacein.Rploutno, replacein.creditdate, product.pname, replaceindetail.batchno, replaceindetail.quantity,  replaceindetail.amount,replacein.remarks FROM (replacein LEFT JOIN replaceindetail ON replacein.creditno = replaceindetail.creditno) LEFT JOIN product ON replaceindetail.pno1 = product.pno1 where replacein.Rploutno IN (" & strprod & ") order by val(replacein.Rploutno)"
            rsprod = Nothing
            rsprod = New ADODB.Recordset
            rsprod.Open(strsql2, dbCollection, ADODB.CursorTypeEnum.adOpenStatic)         '----------
            Scount = 0
            While Not rsprod.EOF
                ' In rows show the out invoice number and credit date in the first two columns,
                ' and leave Rim Qty empty.
                myform.MSHFlexGrid1.set_TextMatrix(srow, 0, rsprod.Fields("Rploutno").Value)
                myform.MSHFlexGrid1.set_TextMatrix(srow, 1, rsprod.Fields("creditdate").Value)
                myform.MSHFlexGrid1.set_TextMatrix(srow, 2, rsprod.Fields("pname").Value)
                myform.MSHFlexGrid1.set_TextMatrix(srow, 3, rsprod.Fields("batchno").Value)
                myform.MSHFlexGrid1.set_TextMatrix(srow, 5, rsprod.Fields("quantity").Value)
                myform.MSHFlexGrid1.set_TextMatrix(srow, 6, Format(rsprod.Fields("amount").Value, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(srow, 9, rsprod.Fields("remarks").Value)

                taQty = taQty + rsprod.Fields("quantity").Value
                taAmt = taAmt + rsprod.Fields("amount").Value
                gTaQty = gTaQty + rsprod.Fields("quantity").Value
                gTaAmt = gTaAmt + rsprod.Fields("amount").Value
                Scount = Scount + 1
                srow = srow + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                rsprod.MoveNext()
            End While
            ' The progress window is closed after each party.
            pmsCloseProcess(mymainbar)
            myform.MSHFlexGrid1.Row = srow
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(srow, 2, "Total : " & Scount)
            myform.MSHFlexGrid1.Row = srow
            myform.MSHFlexGrid1.Col = 5
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(srow, 5, taQty)
            myform.MSHFlexGrid1.Row = srow
            myform.MSHFlexGrid1.Col = 6
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(srow, 6, Format(taAmt, "########0.00"))
            srow = srow + 2
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2

            myform.MSHFlexGrid1.Row = srow
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.CellFontBold = True
            ' Party balances subtract in from out. For example, FixQty totalling 50 against
            ' returned quantity 30 prints "Balance Qty. : 20". The amount balance is summed
            ' FixRate minus summed amount.
            myform.MSHFlexGrid1.set_TextMatrix(srow, 2, "Balance Qty. : " + CStr(tQty - taQty))
            srow = srow + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.Row = srow
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(srow, 2, "Balance Amt. : " + Format(tAmt - taAmt, "########0.00"))
            srow = srow + 2
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2

            rscl.MoveNext()

        End While
        ' A gap of two rows separates the last party from the grand totals.
        srow = srow + 2
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2

        myform.MSHFlexGrid1.Row = srow
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        ' Grand balances over all parties, worked the same way as the party balances from the
        ' never-reset g totals.
        myform.MSHFlexGrid1.set_TextMatrix(srow, 2, "Total Balance Qty. : " & CStr(gTQty - gTaQty))
        srow = srow + 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        myform.MSHFlexGrid1.Row = srow
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(srow, 2, "Total Balance Amt. : " + Format(gTAmt - gTaAmt, "########0.00"))
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        ' Only an open recordset is closed here.
        If IsNothing(rscl) = False Then
            If rscl.State = 1 Then
                rscl.Close()
                rscl = Nothing
            End If
        End If

        ' Logs the report title and at most the first 200 characters of the caption before the
        ' connection is closed.
        WriteUserlog(myform.Text(), Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        dbCollection.Close()
    End Sub


End Class
