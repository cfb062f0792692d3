' Builds a per-order summary of company orders in the date range ReportFromDate to EndDate and
' shows it in the MSHFlexGrid1 of the form passed in. It runs one grouped ADODB query that counts
' and sums detail lines for the given party and product codes, then writes one grid row per order.
' When grp is set, orders are sorted by party name and each party gets a yellow header row, plus
' an italic subtotal row if it has more than one order. A grand total row follows when the counter
' PCount exceeds one. The method opens its own connection and closes it after showing the form.
Imports ADODB
Imports NorneNor.SK_MODULE
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports System.Data.OleDb
Imports System.Windows.Forms.Form

Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' cCode and pcode are comma-separated code lists pasted directly into SQL IN clauses. grp
    ''' switches between the flat layout and the grouped-by-party layout.
    ''' </summary>
    Private Sub AS_BillWise_ProductOrder_200511_g170318(myform As Object, constring As String, cCode As String, pcode As String, Optional ByVal grp As Boolean = False)
        ' Any failing statement is skipped and execution continues with the next one, so the loop
        ' and the final connection close still run after a bad field.
        On Error Resume Next
        ' PCount counts party groups when grp is set and orders otherwise, and it decides whether
        ' the grand total row is drawn.
        Dim PCount As Object
        Dim C As Long
        Dim itemcount As Long
        Dim grantTQty As Long
        Dim grantTAmt As Double
        Dim CON2 As New Connection

        CON2.Open(constring)

        ' Clearing rows and columns first removes any earlier report from the grid before the new
        ' layout is built.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        With myform
            With .MSHFlexGrid1

                ' In grouped mode a blank row 1 is kept under the header, which is why the final
                ' selection goes to row 2.
                If grp = True Then .Rows = 2 Else .Rows = 1
                .set_Cols(8)
                .set_TextMatrix(0, 0, "ORDER NO")
                ' Alignment 1 is left-centre for text columns and 7 is right-centre for the
                ' numeric ITEMS and AMT columns.
                .set_ColAlignment(0, 1)
                .set_ColWidth(0, 1200)

                If grp = True Then
                    .set_TextMatrix(0, 1, "ORDER DATE")
                    .set_ColAlignment(1, 1)
                    .set_ColWidth(1, 2000)
                Else
                    .set_TextMatrix(0, 1, "ORDER DATE")
                    .set_ColAlignment(1, 1)
                    .set_ColWidth(1, 1300)
                End If

                .set_TextMatrix(0, 2, "COMPANY NAME")
                .set_ColAlignment(2, 1)
                .set_ColWidth(2, 2500)

                .set_TextMatrix(0, 3, "ITEMS")
                .set_ColAlignment(3, 7)
                .set_ColWidth(3, 1000)

                .set_TextMatrix(0, 4, "AMT")
                .set_ColAlignment(4, 7)
                .set_ColWidth(4, 1700)

                .set_TextMatrix(0, 5, "REMARKS")
                .set_ColAlignment(5, 1)
                .set_ColWidth(5, 3000)

                .set_TextMatrix(0, 6, "HEADER")
                .set_ColAlignment(6, 1)
                .set_ColWidth(6, 2500)

                .set_TextMatrix(0, 7, "FOOTER")
                .set_ColAlignment(7, 1)
                .set_ColWidth(7, 2500)

                Dim str As String
                Dim rs As Recordset
                rs = New Recordset
                Dim ChkSelect As Boolean
                ChkSelect = AS_CheckIfAnyItemIsSelectedInGrid_200511(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2)
                Dim strPcode As String
                ' If nothing is selected in the party grid, code 0 is added to the list, so "5,9"
                ' becomes "5,9,0" and orders with party code 0 are included.
                If ChkSelect = False Then
                    strPcode = cCode & ",0"
                Else
                    strPcode = cCode
                End If

                Dim cGroupBy As String = ""

                ' Sorting by party name first keeps each party's orders next to each other, and
                ' the group-break checks below depend on that order.
                If grp = True Then
                    cGroupBy = "order by party.pname, companyorder.sno"
                Else
                    cGroupBy = "order by companyorder.sno"
                End If


                ' The pno1 filter in WHERE drops orders that have no matching detail line, so
                ' TotalItem and totalAmt count only lines for the requested products. Dates are
                ' written as Access #MM/dd/yyyy# literals.
                str = "SELECT  companyorder.sno, companyorder.[date], party.pname, companyorder.header,companyorder.footer,companyorder.narration,COUNT(companyorderdetail.pno1) AS TotalItem, " &
                        " SUM(companyorderdetail.amount)  AS totalAmt" &
                      " FROM ((companyorder LEFT OUTER JOIN party ON companyorder.pcode = party.pcode)" &
                      " LEFT OUTER JOIN companyorderdetail ON companyorder.sno = companyorderdetail.sno) " &
                      " WHERE (companyorder.[date]" &
                      " BETWEEN #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# AND #" & Format(EndDate, "MM\/dd\/yyyy") & "#) " &
                      " AND (companyorder.pcode IN (" & strPcode & ")) AND (companyorderdetail.pno1 IN (" & pcode & "))" &
                      " GROUP BY companyorder.sno, companyorder.[date],companyorder.header,companyorder.footer,companyorder.narration, party.pname " & cGroupBy


                If rs.State = 1 Then rs.Close()
                ' A static cursor is opened so that RecordCount holds a real count for the check
                ' below.
                rs.Open(str, CON2, CursorTypeEnum.adOpenStatic)
                Dim pname As String = ""
                Dim tQty As Long = 0
                Dim tAmt As Double = 0


                If rs.RecordCount > 0 Then
                    Do While rs.EOF = False

                        If grp = True Then
                            ' A null party name is compared as "BLANK", so consecutive orders with
                            ' no party form one group instead of starting a new header each time.
                            If pname = "" Or pname <> IIf(IsDBNull(rs.Fields("pname").Value) = True, "BLANK", rs.Fields("pname").Value) Then
                                .Rows = .Rows + 1
                                .set_TextMatrix(.Rows - 1, 1, IIf(IsDBNull(rs.Fields("pname").Value) = True, "BLANK", rs.Fields("pname").Value))
                                .Row = .Rows - 1
                                .Col = 1
                                .CellBackColor = Color.Yellow
                                .CellFontBold = True
                                pname = IIf(IsDBNull(rs.Fields("pname").Value) = True, "BLANK", rs.Fields("pname").Value)
                                ' Starting a new party resets the per-group order count and
                                ' totals.
                                C = 0
                                tAmt = 0
                                tQty = 0
                                PCount = PCount + 1
                            End If
                        End If

                        .Rows = .Rows + 1
                        .set_TextMatrix(.Rows - 1, 0, rs.Fields("sno").Value)
                        .set_TextMatrix(.Rows - 1, 1, Format(rs.Fields("date").Value, "dd/MM/yy"))
                        .set_TextMatrix(.Rows - 1, 2, IIf(IsDBNull(rs.Fields("pname").Value) = True, "", rs.Fields("pname").Value))
                        .set_TextMatrix(.Rows - 1, 3, rs.Fields("TotalItem").Value)
                        tQty = tQty + rs.Fields("TotalItem").Value
                        ' tQty and tAmt hold the current party's subtotal, while the grant totals
                        ' run across all rows.
                        grantTQty = grantTQty + rs.Fields("TotalItem").Value
                        .set_TextMatrix(.Rows - 1, 4, Format(rs.Fields("totalAmt").Value, "#0.00"))
                        tAmt = tAmt + rs.Fields("totalAmt").Value
                        grantTAmt = grantTAmt + rs.Fields("totalAmt").Value

                        .set_TextMatrix(.Rows - 1, 5, IIf(IsDBNull(rs.Fields("narration").Value) = True, " ", CStr(rs.Fields("narration").Value)))
                        .set_TextMatrix(.Rows - 1, 6, IIf(IsDBNull(rs.Fields("header").Value) = True, " ", CStr(rs.Fields("header").Value)))
                        .set_TextMatrix(.Rows - 1, 7, IIf(IsDBNull(rs.Fields("footer").Value) = True, " ", CStr(rs.Fields("footer").Value)))
                        C = C + 1
                        itemcount = itemcount + 1
                        If grp = False Then PCount = PCount + 1

                        ' After moving to the next record, the next row's party is compared with
                        ' the current one. At EOF p2name is "", which differs from any set pname
                        ' because null names become "BLANK", so the last group is always closed.
                        rs.MoveNext()
                        If grp = True Then
                            Dim p2name As String = ""
                            If rs.EOF = True Then
                                p2name = ""
                            Else
                                p2name = IIf(IsDBNull(rs.Fields("pname").Value) = True, "BLANK", rs.Fields("pname").Value)
                            End If

                            If pname <> p2name Then
                                ' A subtotal appears only for parties with two or more orders. For
                                ' example, three orders with 2, 4 and 1 items give "COMP TOTAL: 3"
                                ' with 7 items.
                                If C > 1 Then
                                    .Rows = .Rows + 1
                                    If grp = False Then
                                        .set_TextMatrix(.Rows - 1, 1, "C. TOTAL: " & C)
                                    Else
                                        .set_TextMatrix(.Rows - 1, 1, "COMP TOTAL: " & C)
                                    End If
                                    .set_TextMatrix(.Rows - 1, 3, tQty)
                                    .set_TextMatrix(.Rows - 1, 4, Format(Val(tAmt), "#0.00"))
                                    .Row = .Rows - 1

                                    .Col = 1
                                    .CellFontItalic = True

                                    .Col = 3
                                    .CellFontItalic = True

                                    .Col = 4
                                    .CellFontItalic = True
                                End If

                                ' The counters reset at every party change, including for
                                ' single-order parties that get no subtotal row.
                                C = 0
                                tQty = 0
                                tAmt = 0
                            End If
                        End If
                    Loop

                End If

                ' The grand total needs two or more parties in grouped mode, or two or more orders
                ' in flat mode. Adding three rows and writing at Rows-2 leaves one blank row
                ' before the total and one after it.
                If PCount > 1 Then
                    .Rows = .Rows + 3
                    .set_TextMatrix(.Rows - 2, 1, "G.TOTAL:" & itemcount)
                    .set_TextMatrix(.Rows - 2, 3, grantTQty)
                    .set_TextMatrix(.Rows - 2, 4, Format(Val(grantTAmt), "#0.00"))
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

                ' In grouped mode the company column is hidden because the name already appears in
                ' each party header row.
                If grp = True Then .set_ColWidth(2, 0)
                .FixedCols = 0
                .FixedRows = 1
                ' The initial selection is placed on the first data row, skipping the blank spacer
                ' row in grouped mode.
                If grp = True Then
                    .Col = 1
                    .Row = 2
                Else
                    .Col = 0
                    .Row = 1
                End If
            End With

            If grp = True Then
                ' The caption repeats the date range in dd/MM/yy form and says whether the view is
                ' grouped by company.
                .Label3.Text = "Purchase Order Bill Wise Company Wise From " & Format(ReportFromDate, "dd/MM/yy") & " to " & Format(EndDate, "dd/MM/yy")
            Else
                .Label3.Text = "Purchase Order Bill Wise From " & Format(ReportFromDate, "dd/MM/yy") & " to " & Format(EndDate, "dd/MM/yy")
            End If


            .Text = "Purchse Order Report [Bill Wise]"
            .Show()

            ' The connection is closed only after the form is shown, and only if it is still open
            ' (state 1).
            If CON2.State = 1 Then CON2.Close()
        End With

    End Sub


End Class
