' Builds a purchase-order summary in a flex grid on the passed form, for the report date range and
' the chosen companies and products. Order-detail lines are summed per product, batch and company
' by a single query, and the loop writes one grid row per result row with quantity, free quantity
' and amount. With grp set, rows appear under a yellow header row for each company, and a bold
' subtotal row closes each company that has more than one line. A yellow grand-total row is added
' at the end when there is more than one company (grouped) or more than one row (ungrouped).
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports ADODB
Imports System.Drawing.Color
Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' cCode and pcode are placed as they stand inside the SQL IN lists, so each must be a
    ''' comma-separated list of codes.
    ''' </summary>
    Private Sub AS_ProductWise_ProductOrder_withbat(ByVal myform As Object, ByVal constring As String, ByVal cCode As String, ByVal pcode As String, Optional ByVal grp As Boolean = False)
        ' Runtime errors are ignored from here on, and execution continues with the next
        ' statement.
        On Error Resume Next
        Dim mcode As Object

        Dim myerror As New clsPmsErrorLog
        Dim mcon As New ADODB.Connection
        mcon.Open(constring)

        Dim m As Integer
        Dim mtot_qty, mtot_mqty, qty_tot, f_tot, a_tot, gtot_qty, gtot_free, gtot_amt As Double
        Dim sqlstring As String
        Dim companycode, orderby As String
        Dim RS As New Recordset

        If mcode = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.Name.ToString, myform.Label3.Font.Size, Drawing.FontStyle.Bold)
        If grp = True Then
            myform.Label3.Text = "Purchase Order Product Wise Company Wise From : " & Format(ReportFromDate, "dd/MM/yy") & " To " & Format(EndDate, "dd/MM/yy")
        Else
            myform.Label3.Text = "Purchase Order Product Wise From : " & Format(ReportFromDate, "dd/MM/yy") & " To " & Format(EndDate, "dd/MM/yy")
        End If
        myform.Text = "Purchase Order Report"

        With myform.MSHFlexGrid1
            ' In grouped mode the grid starts with a blank row under the header, so the first
            ' company header lands on row 2 and its first product on row 3.
            If grp = True Then
                .Rows = 2
            Else
                .Rows = 1
            End If
            .set_Cols(5)
            .set_TextMatrix(0, 0, "COMPANY / PRODUCT")
            .set_ColAlignment(0, 1)
            .set_ColAlignmentFixed(0, 1)
            .set_ColWidth(0, 2500)
            ' The batch column's heading text comes from BatchName rather than a fixed string.
            .set_TextMatrix(0, 1, BatchName(constring))
            .set_ColAlignment(1, 1)
            .set_ColWidth(1, 1000)
            .set_TextMatrix(0, 2, "QTY")
            .set_ColAlignment(2, 7)
            .set_ColAlignmentFixed(2, 7)
            .set_ColWidth(2, 1000)
            .set_TextMatrix(0, 3, "FREE")
            .set_ColAlignment(3, 7)
            .set_ColWidth(3, 1000)
            .set_ColAlignmentFixed(3, 7)
            .set_TextMatrix(0, 4, "AMT")
            .set_ColAlignment(4, 7)
            .set_ColAlignmentFixed(4, 7)
            .set_ColWidth(4, 1700)

            Dim i As Boolean
            ' When nothing is selected in that grid, a 0 code is added to the company list, so
            ' "12,15" becomes "12,15,0".
            i = AS_CheckIfAnyItemIsSelectedInGrid_200511(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2)

            If i = False Then
                companycode = cCode & ",0"
            Else
                companycode = cCode
            End If
            orderby = ""

            ' Grouped mode sorts by company first, so all of a company's rows arrive together; the
            ' header and subtotal logic below depends on this order.
            If grp = True Then
                orderby = "order by party.pname, product.pname,stock.batchno"
            Else
                orderby = "order by product.pname,stock.batchno"
            End If

            ' The outer joins keep detail lines whose product, company or stock batch has no
            ' match, so those name columns can be Null. Dates are written as #MM/dd/yyyy#
            ' literals, and the escaped slash stays a literal slash whatever the culture.
            sqlstring = "SELECT product.pname,stock.batchno, party.pname AS Company,  sum(companyorderdetail.quantity) as TotQty, sum(companyorderdetail.free) as TotFree,  sum(companyorderdetail.amount) as TotAmt FROM ((party RIGHT OUTER JOIN companyorder ON party.pcode = companyorder.pcode) LEFT OUTER JOIN (product RIGHT OUTER JOIN companyorderdetail ON product.pno1 = companyorderdetail.pno1) ON companyorder.sno = companyorderdetail.sno) left join stock on  companyorderdetail.pno1=stock.pno1 and companyorderdetail.batchno=stock.batchno  WHERE (companyorder.[date] BETWEEN #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# AND #" & Format(EndDate, "MM\/dd\/yyyy") & "#)  AND (companyorder.pcode IN (" & companycode & ")) AND (companyorderdetail.pno1 IN (" & pcode & "))  Group by product.pname,stock.batchno, party.pname " & orderby

            ' A static cursor is used so that RecordCount gives the real row count.
            RS.Open(sqlstring, mcon, CursorTypeEnum.adOpenStatic)

            Dim mproduct As String
            mproduct = ""
            mtot_mqty = 0
            qty_tot = 0
            a_tot = 0
            gtot_free = 0
            mtot_qty = 0
            gtot_qty = 0
            gtot_amt = 0
            f_tot = 0
            If RS.RecordCount > 0 Then
                Do While RS.EOF = False
                    If grp = True Then
                        ' A new header row starts when the company changes, and a Null company is
                        ' shown as "BLANK". The per-company totals reset, and m counts companies
                        ' in this mode.
                        If mproduct = "" Or mproduct <> IIf(IsDBNull(RS("company").Value), "BLANK", RS("company").Value) Then
                            .Rows = .Rows + 1
                            .set_TextMatrix(.Rows - 1, 0, IIf(IsDBNull(RS("company").Value), "BLANK", RS("company").Value))
                            .Row = .Rows - 1
                            .Col = 0
                            .CellBackColor = Yellow
                            .CellFontBold = True
                            mproduct = IIf(IsDBNull(RS("company").Value), "BLANK", RS("company").Value)
                            mtot_mqty = 0
                            a_tot = 0
                            qty_tot = 0
                            gtot_free = 0
                            m += 1
                        End If
                    End If

                    ' Each result row adds one product line, and the batch cell stays empty when
                    ' batchno is Null.
                    .Rows = .Rows + 1

                    .set_TextMatrix(.Rows - 1, 0, RS.Fields("pname").Value)

                    If Not IsDBNull(RS("batchno").Value) Then
                        .set_TextMatrix(.Rows - 1, 1, RS.Fields("batchno").Value)
                    End If

                    .set_TextMatrix(.Rows - 1, 2, RS.Fields("totQty").Value)
                    ' Two levels of totals are kept: qty_tot, gtot_free and a_tot hold the current
                    ' company's totals, while gtot_qty, f_tot and gtot_amt hold the grand totals.
                    qty_tot = qty_tot + RS.Fields("totQty").Value
                    gtot_qty = gtot_qty + RS.Fields("totQty").Value
                    .set_TextMatrix(.Rows - 1, 3, RS.Fields("totfree").Value)
                    gtot_free = gtot_free + RS.Fields("totfree").Value
                    f_tot = f_tot + RS.Fields("totfree").Value
                    .set_TextMatrix(.Rows - 1, 4, Format(RS.Fields("totAmt").Value, "#0.00"))
                    a_tot = a_tot + RS.Fields("totAmt").Value
                    gtot_amt = gtot_amt + RS.Fields("totAmt").Value
                    ' mtot_mqty counts lines in the current company, and mtot_qty counts all lines
                    ' for the grand-total label.
                    mtot_mqty = mtot_mqty + 1
                    mtot_qty = mtot_qty + 1
                    ' Without grouping, m counts product lines instead of companies.
                    If grp = False Then
                        m += 1
                    End If
                    RS.MoveNext()

                    ' The next row's company is read after MoveNext. At EOF it becomes "", which
                    ' never equals mproduct because a Null company is stored as "BLANK", so the
                    ' last company is always closed.
                    If grp = True Then
                        Dim mcompany As String = ""
                        If RS.EOF = True Then
                            mcompany = ""
                        Else
                            mcompany = IIf(IsDBNull(RS("company").Value), "BLANK", RS("company").Value)
                        End If

                        If mproduct <> mcompany Then
                            ' A subtotal row is written only when the company had two or more
                            ' lines. For example, a company with a single product gets no
                            ' subtotal, but its counters are still reset.
                            If mtot_mqty > 1 Then
                                'enter total
                                .Rows = .Rows + 1
                                .row = .Rows - 1
                                .col = 0
                                .cellfontbold = True
                                .set_TextMatrix(.Rows - 1, 0, "COMP TOTAL : " & mtot_mqty)
                                .row = .Rows - 1
                                .col = 2
                                .cellfontbold = True
                                .set_TextMatrix(.Rows - 1, 2, qty_tot)
                                .row = .Rows - 1
                                .col = 3
                                .cellfontbold = True
                                .set_TextMatrix(.Rows - 1, 3, gtot_free)
                                .row = .Rows - 1
                                .col = 4
                                .cellfontbold = True
                                .set_TextMatrix(.Rows - 1, 4, Format(a_tot, "#0.00"))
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
                            mtot_mqty = 0
                            qty_tot = 0
                            gtot_free = 0
                            a_tot = 0
                        End If
                    End If
                Loop
            End If
            ' Three rows are added and the total goes in the middle one, leaving a blank row above
            ' and below. For example, 10 rows become 13, with the total on row 11.
            If m > 1 Then
                .Rows = .Rows + 3
                .set_TextMatrix(.Rows - 2, 0, "G TOTAL : " & mtot_qty)
                .set_TextMatrix(.Rows - 2, 2, gtot_qty)
                .set_TextMatrix(.Rows - 2, 3, f_tot)
                .set_TextMatrix(.Rows - 2, 4, Format(gtot_amt, "#0.00"))
                .Row = .Rows - 2
                .Col = 0
                .CellBackColor = Yellow
                .CellFontBold = True
                .Col = 2
                .CellBackColor = Yellow
                .CellFontBold = True
                .Col = 3
                .CellBackColor = Yellow
                .CellFontBold = True
                .Col = 4
                .CellBackColor = Yellow
                .CellFontBold = True
            End If
            .FixedCols = 0
            ' Only the heading row stays fixed, so the company and product column can scroll.
            .FixedRows = 1
            ' The current cell is set to the first product line, which is row 3 in grouped mode
            ' (header, blank, company header) and row 1 otherwise.
            If grp = True Then
                .Col = 0
                .Row = 3
            Else
                .Col = 0
                .Row = 1
            End If
        End With
        ' The connection is closed and the recordset reference released once the grid is filled.
        mcon.Close()
        RS = Nothing
        GC.Collect()
    End Sub
End Class
