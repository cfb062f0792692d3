Imports System.Data.SqlTypes
Imports System.Data.OleDb

Imports VB = Microsoft.VisualBasic

Partial Public Class ReportEssReport2Net

    Private Sub AS_ProductWise_ProductOrder_200511_g170318(ByVal myform As Object, ByVal constring As String, ByVal cCode As String, ByVal pcode As String, Optional ByVal grp As Boolean = False)
        ' Every failing statement is skipped and the next one runs, so the method never throws; a
        ' failed open or query leaves the grid with headers only.
        On Error Resume Next
        Dim coloum7total As Object
        Dim cn1 As New ADODB.Connection
        cn1.Open(constring)

        Dim RC As Object

        ' The grid is emptied first so rows from an earlier report are not kept when it is
        ' rebuilt.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        RC = myform

        With RC.MSHFlexGrid1

            ' Grouped mode keeps a blank row under the header, above the first company heading.
            If grp = True Then
                .Rows = 2
            Else
                .Rows = 1
            End If

            ' Alignment 1 left-aligns the name column and 7 right-aligns the three numeric
            ' columns.
            .set_Cols(4)
            .set_TextMatrix(0, 0, "PRODUCT NAME")
            .set_ColAlignment(0, 1)
            .set_ColWidth(0, 2500)
            .set_TextMatrix(0, 1, "QTY")
            .set_ColAlignment(1, 7)
            .set_ColWidth(1, 1000)
            .set_TextMatrix(0, 2, "FREE")
            .set_ColAlignment(2, 7)
            .set_ColWidth(2, 1000)
            .set_TextMatrix(0, 3, "AMOUNT")
            .set_ColAlignment(3, 7)
            .set_ColWidth(3, 1700)

            Dim strcrl As String
            Dim Rs As New ADODB.Recordset
            Dim ichk As Boolean
            Dim xCode As String
            ichk = AS_CheckIfAnyItemIsSelectedInGrid_200511(SK_FrmCusparty.MSHFlexGrid2)

            ' When the check returns False, ",0" is appended to the company list before it goes
            ' into the IN clause.
            If ichk = False Then
                xCode = cCode + ",0"
            Else
                xCode = cCode
            End If

            Dim ordtxt As String = ""

            ' Grouped rows must come sorted by company first, because the loop detects company
            ' breaks by comparing consecutive rows.
            If grp = True Then ordtxt = "order by party.pname, product.pname" Else ordtxt = "order by product.pname"

            ' Dates go in as #MM/dd/yyyy# literals for the database. cCode and pcode are placed
            ' into the IN lists as given, so they must already be comma-separated lists the query
            ' accepts.
            strcrl = "SELECT product.pname, party.pname AS Company,  sum(companyorderdetail.quantity) as TotQty, sum(companyorderdetail.free) as TotFree,  sum(companyorderdetail.amount) as TotAmt" & _
                    " FROM ((party RIGHT OUTER JOIN companyorder ON party.pcode = companyorder.pcode)" & _
                    " LEFT OUTER JOIN (product RIGHT OUTER JOIN companyorderdetail ON product.pno1 = companyorderdetail.pno1)" & _
                    " ON companyorder.sno = companyorderdetail.sno)" & _
                    " WHERE (companyorder.[date] BETWEEN #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# AND #" & Format(EndDate, "MM\/dd\/yyyy") & "#) " & _
                    " AND (companyorder.pcode IN (" & xCode & "))" & _
                    " AND (companyorderdetail.pno1 IN (" & pcode & "))" & _
                    " Group by product.pname, party.pname " & ordtxt

            ' A static cursor makes RecordCount return the real count; a forward-only cursor would
            ' report -1.
            Rs.Open(strcrl, cn1, ADODB.CursorTypeEnum.adOpenStatic)

            Dim companyname As String
            ' The c-suffixed totals belong to the current company and are reset at each break.
            ' totalquantc, totalfreegt and totalamount3 hold report-wide sums. totalfreec and
            ' totalfreea count rows, per company and overall, for the total labels.
            Dim totalqtyc, totalquantc, totalleftc As Long
            Dim coloumnsubtotal3 As Double
            Dim totalamount3 As Double
            Dim totalfreea, totalfreec, totalfreegt As Long
            companyname = ""
            totalqtyc = 0
            totalquantc = 0
            totalfreea = 0
            totalfreec = 0
            totalamount3 = 0.0
            totalfreegt = 0
            coloumnsubtotal3 = 0.0
            If Rs.RecordCount > 0 Then
                Do While Not Rs.EOF
                    If grp = True Then
                        ' A change of company key starts a yellow, bold heading row. Null
                        ' companies map to "BLANK", so they form one group.
                        If companyname = "" Or companyname <> IIf(IsDBNull(Rs.Fields("company").Value) = True, "BLANK", Rs.Fields("company").Value) Then
                            .Rows = .Rows + 1
                            .set_TextMatrix(.Rows - 1, 0, IIf(IsDBNull(Rs.Fields("company").Value) = True, "BLANK", Rs.Fields("company").Value))
                            .Row = .Rows - 1
                            .Col = 0
                            .CellBackColor = System.Drawing.Color.Yellow
                            .CellFontBold = True
                            companyname = IIf(IsDBNull(Rs.Fields("company").Value) = True, "BLANK", Rs.Fields("company").Value)
                            totalfreec = 0
                            coloumnsubtotal3 = 0
                            totalqtyc = 0
                            totalleftc = 0
                            ' coloum7total counts company headings when grouped and detail rows
                            ' otherwise, so the grand total appears only when there is more than
                            ' one of them.
                            coloum7total = coloum7total + 1
                        End If
                    End If
                    .Rows = .Rows + 1
                    .set_TextMatrix(.Rows - 1, 0, Rs.Fields("pname").Value)
                    .set_TextMatrix(.Rows - 1, 1, Rs.Fields("totQty").Value)

                    totalqtyc = totalqtyc + Rs.Fields("totQty").Value
                    totalquantc = totalquantc + Rs.Fields("totQty").Value
                    .set_TextMatrix(.Rows - 1, 2, Rs.Fields("totfree").Value)
                    totalleftc = totalleftc + Rs.Fields("totfree").Value
                    totalfreegt = totalfreegt + Rs.Fields("totfree").Value
                    .set_TextMatrix(.Rows - 1, 3, Format(Rs.Fields("totAmt").Value, "#0.00"))

                    coloumnsubtotal3 = coloumnsubtotal3 + Rs.Fields("totAmt").Value
                    totalamount3 = totalamount3 + Rs.Fields("totAmt").Value
                    totalfreec = totalfreec + 1
                    totalfreea = totalfreea + 1
                    If grp = False Then coloum7total = coloum7total + 1
                    ' The recordset moves forward before the break check, so the next row's
                    ' company can be compared with the current group.
                    Rs.MoveNext()

                    'Put Company Wise total

                    If grp = True Then
                        Dim MYSTR As String = ""
                        ' At end of data an empty string is used. It differs from "BLANK" and any
                        ' non-empty name, so the last group is closed.
                        If Rs.EOF Then MYSTR = "" Else MYSTR = IIf(IsDBNull(Rs.Fields("company").Value) = True, "BLANK", Rs.Fields("company").Value)
                        If companyname <> MYSTR Then
                            ' A company with only one row gets no subtotal, because it would
                            ' repeat that row, but its counters are still reset.
                            If totalfreec > 1 Then
                                .Rows = .Rows + 1
                                .set_TextMatrix(.Rows - 1, 0, "COMP TOTAL: " & totalfreec)
                                .set_TextMatrix(.Rows - 1, 1, totalqtyc)
                                .set_TextMatrix(.Rows - 1, 2, totalleftc)
                                .set_TextMatrix(.Rows - 1, 3, Format(coloumnsubtotal3, "#0.00"))

                                ' Cell formatting applies only to the current cell, so each column
                                ' of the subtotal row is selected in turn.
                                .Row = .Rows - 1
                                .Col = 0
                                .CellFontItalic = True
                                .Col = 1
                                .CellFontItalic = True
                                .Col = 2
                                .CellFontItalic = True
                                .Col = 3
                                .CellFontItalic = True

                            End If
                            totalfreec = 0
                            totalqtyc = 0
                            totalleftc = 0
                            coloumnsubtotal3 = 0
                        End If
                    End If

                Loop
            End If

            ' Three rows are added and the total goes in the middle one, leaving a blank row on
            ' each side. For example, 10 rows become 13, with the total at index 11.
            If coloum7total > 1 Then
                .Rows = .Rows + 3
                .set_TextMatrix(.Rows - 2, 0, "GRAND TOTAL: " & totalfreea)
                .set_TextMatrix(.Rows - 2, 1, totalquantc)
                .set_TextMatrix(.Rows - 2, 2, totalfreegt)
                .set_TextMatrix(.Rows - 2, 3, Format(totalamount3, "#0.00"))

                .Row = .Rows - 2
                .Col = 0
                .CellBackColor = System.Drawing.Color.Yellow
                .CellFontBold = True
                .Col = 1
                .CellBackColor = System.Drawing.Color.Yellow
                .CellFontBold = True
                .Col = 2
                .CellBackColor = System.Drawing.Color.Yellow
                .CellFontBold = True
                .Col = 3
                .CellBackColor = System.Drawing.Color.Yellow
                .CellFontBold = True

            End If

            ' The header row is fixed only now, once the grid holds more rows than that.
            .FixedCols = 0
            .FixedRows = 1


            ' When grouped, row 0 is the header and row 1 is blank, so the cursor starts on row 2,
            ' the first company heading.
            If grp = True Then
                .Col = 0
                .Row = 2
            Else
                .Col = 0
                .Row = 1
            End If

        End With

        ' The title shows the dates as dd/MM/yy, separate from the month-first format used in the
        ' query.
        If grp = True Then
            RC.Label3.Text = "Purchase Order Product Wise Company Wise From " & Format(ReportFromDate, "dd/MM/yy") & " to " & Format(EndDate, "dd/MM/yy")
        Else
            RC.Label3.Text = "Purchase Order Product Wise From " & Format(ReportFromDate, "dd/MM/yy") & " to " & Format(EndDate, "dd/MM/yy")
        End If

        RC.Text = "Purchse Order Report"
        RC.Show()

        ' The connection is closed only if it is open, since a failed open at the start is passed
        ' over.
        If cn1.State = ADODB.ObjectStateEnum.adStateOpen Then cn1.Close()

        RC = Nothing

    End Sub

End Class
