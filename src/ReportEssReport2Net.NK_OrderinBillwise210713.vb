Partial Public Class ReportEssReport2Net




    Public Sub NK_OrderinBillwise210713(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any statement that raises an error is skipped and execution continues with the next one,
        ' so a failed step leaves a partly filled grid rather than an exception.
        On Error Resume Next
        Dim Pms_ErrorLog As New clsPmsErrorLog

        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim r0 As Integer, c0 As Integer, ds As String, prevParty As String

        ' db0, DB1 and db2 hold the per-party sums of total, otheradj and gross. db3, db4 and db5
        ' collect them into grand totals. lnTotal counts orders per party and lnGTotal counts all
        ' orders.
        Dim db0 As Double = 0, DB1 As Double = 0, db2 As Double = 0, db3 As Double = 0, db4 As Double = 0, db5 As Double = 0
        Dim lnGTotal As Long = 0, lnTotal As Long = 0
        Dim cstr1 As String, Sqlstr1 As String, PDate As String, Tmp As String
        Dim re As Long, n As Long
        Dim P As Integer
        Dim rssub As New ADODB.Recordset


        ' letterformat 0 shows the form; any other value hides it while the grid is still filled.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' Label3 switches to bold, keeping its current font name and size.
        myform.Label3.font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| Sale Order Bill Wise Report ||"
        myform.Label3.Text = "Sale Order Bill Wise Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy") & " AS ON : " & Format(Now.Date, "dd/MM/yy")

        ' Row 0 is fixed as the heading row. Detail writing starts at r0 = 2, so row 1 stays
        ' blank.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.Fixedrows = 1
        myform.MSHFlexGrid1.set_Cols(10)

        c0 = 0

        myform.MSHFlexGrid1.set_TextMatrix(0, c0, "ORD NO")
        myform.MSHFlexGrid1.set_ColWidth(c0, 900)
        myform.MSHFlexGrid1.set_ColAlignment(c0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(c0, 1)
        c0 = c0 + 1

        ' Column 1 holds the party name on group rows and the order date on detail rows.
        myform.MSHFlexGrid1.set_TextMatrix(0, c0, "PARTY / ORD DATE")
        myform.MSHFlexGrid1.set_ColWidth(c0, 2500)
        myform.MSHFlexGrid1.set_ColAlignment(c0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(c0, 1)
        c0 = c0 + 1

        myform.MSHFlexGrid1.set_TextMatrix(0, c0, "ITEMS")
        myform.MSHFlexGrid1.set_ColWidth(c0, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(c0, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(c0, 7)
        c0 = c0 + 1

        myform.MSHFlexGrid1.set_TextMatrix(0, c0, "AMT")
        myform.MSHFlexGrid1.set_ColWidth(c0, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(c0, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(c0, 7)
        c0 = c0 + 1

        myform.MSHFlexGrid1.set_TextMatrix(0, c0, "OTHER ADJ")
        myform.MSHFlexGrid1.set_ColWidth(c0, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(c0, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(c0, 7)
        c0 = c0 + 1

        myform.MSHFlexGrid1.set_TextMatrix(0, c0, "GROSS AMT")
        myform.MSHFlexGrid1.set_ColWidth(c0, 1600)
        myform.MSHFlexGrid1.set_ColAlignment(c0, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(c0, 7)
        c0 = c0 + 1

        myform.MSHFlexGrid1.set_TextMatrix(0, c0, "REMARKS")
        myform.MSHFlexGrid1.set_ColWidth(c0, 2500)
        myform.MSHFlexGrid1.set_ColAlignment(c0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(c0, 1)
        c0 = c0 + 1

        myform.MSHFlexGrid1.set_TextMatrix(0, c0, "HEADER")
        myform.MSHFlexGrid1.set_ColWidth(c0, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(c0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(c0, 1)
        c0 = c0 + 1

        myform.MSHFlexGrid1.set_TextMatrix(0, c0, "FOOTER")
        myform.MSHFlexGrid1.set_ColWidth(c0, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(c0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(c0, 1)
        c0 = c0 + 1


        myform.MSHFlexGrid1.set_TextMatrix(0, c0, "M ORDER NO")
        myform.MSHFlexGrid1.set_ColWidth(c0, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(c0, 1)


        myform.MSHFlexGrid1.set_ColAlignmentFixed(c0, 1)

        c0 = c0 + 1
        ' c0 is reset to 0 after the heading loop, so the detail writer counts columns from the
        ' left again.
        c0 = 0


        ' The query returns all order columns plus the party name, filtered by the party-code list
        ' and the date range. p_Dt1 and p_Dt2 go inside # delimiters, so they must be text the
        ' database reads as dates. Rows are ordered by party name, then date, then order number,
        ' so each party's orders arrive together for the grouping below.
        Sqlstr1 = "SELECT OrderIn.*,party.pname FROM (OrderIn LEFT JOIN party ON party.pcode=OrderIn.pcode)WHERE ORDERIN.PCODE IN (" & P_TPROD1 & ")AND ORDERIN.[DATE]between # " & p_Dt1 & "# and # " & p_Dt2 & "#  ORDER BY pname, ORDERIN.[DATE],ORDERIN.SNO"

        rssub = Nothing
        rssub = New ADODB.Recordset
        ' A static cursor is opened so that RecordCount and AbsolutePosition are available.
        rssub.Open(Sqlstr1, cn, ADODB.CursorTypeEnum.adOpenStatic)

        If rssub.RecordCount > 0 Then
            rssub.MoveFirst()
            r0 = 2
            re = rssub.RecordCount
            Do While Not rssub.EOF

                ' AbsolutePosition starts at 1. On the first record a progress window opens and
                ' returns a handle in P. On each later record, if pmsProcessStatus returns true,
                ' the report stops: the progress window, recordset and connection are closed and
                ' the rows written so far remain.
                Tmp = rssub.AbsolutePosition
                n = Tmp
                cstr1 = "Godown Transfer Product Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                If Val(n) = 1 Then
                    P = pmsSetProcess("Please Wait !!! Preparing Report.....", cstr1)
                Else
                    If pmsProcessStatus(P, "") Then
                        Call pmsCloseProcess(P)
                        rssub.Close()
                        cn.Close()
                        Exit Sub
                    End If
                End If
                PDate = "Gathering Information....."

                ds = rssub.Fields("pname").Value

                ' When the party changes, the previous party's subtotal is written (only if it had
                ' more than one order). Its sums then go into the grand totals, and a bold yellow
                ' party row starts the new group.
                If ds <> prevParty Then
                    If lnTotal > 1 Then
                        ' Row and col are set before each CellFontBold because formatting applies
                        ' only to the current cell.
                        myform.MSHFlexGrid1.Row = r0
                        myform.MSHFlexGrid1.col = 1

                        myform.MSHFlexGrid1.CellFontBold = True
                        ' For example, orders with totals 1000 and 500, other adjustments 20 and
                        ' 0, and gross 1020 and 500 print TOTAL : 2, 1500.00, 20.00 and 1520.00.
                        myform.MSHFlexGrid1.set_TextMatrix(r0, 1, "TOTAL : " & Val(lnTotal))
                        myform.MSHFlexGrid1.col = 3
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.set_TextMatrix(r0, 3, Format(Val(db0), "#######0.00"))

                        myform.MSHFlexGrid1.col = 4
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.set_TextMatrix(r0, 4, Format(Val(DB1), "#######0.00"))

                        myform.MSHFlexGrid1.col = 5
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.set_TextMatrix(r0, 5, Format(Val(db2), "#######0.00"))


                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        r0 = r0 + 1
                    End If
                    lnGTotal = lnGTotal + lnTotal
                    lnTotal = 0
                    db3 = db3 + db0
                    db0 = 0
                    db4 = db4 + DB1
                    DB1 = 0
                    db5 = db5 + db2
                    db2 = 0
                    myform.MSHFlexGrid1.Row = r0
                    myform.MSHFlexGrid1.col = 1
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(r0, 1, rssub.Fields("pname").Value)
                    ' CellAlignment 7 right-aligns the party name in its cell.
                    myform.MSHFlexGrid1.CellAlignment = 7

                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    r0 = r0 + 1
                End If

                prevParty = rssub.Fields("pname").Value
                c0 = 0
                ' The detail row starts at column 0 with the order number, then the date in column
                ' 1.
                myform.MSHFlexGrid1.set_TextMatrix(r0, c0, rssub.Fields("sno").Value)
                c0 = c0 + 1

                myform.MSHFlexGrid1.set_TextMatrix(r0, c0, Format(rssub.Fields("date").Value, "dd/MM/yy"))
                c0 = c0 + 1

                ' With an empty format string, Format returns the item count in its general text
                ' form.
                myform.MSHFlexGrid1.set_TextMatrix(r0, c0, Format(rssub.Fields("noofitem").Value, ""))
                c0 = c0 + 1

                myform.MSHFlexGrid1.set_TextMatrix(r0, c0, Format(rssub.Fields("total").Value, "######0.00"))
                c0 = c0 + 1


                ' The running sums are updated right after each value is written, so the subtotals
                ' match the printed rows.
                db0 = db0 + rssub.Fields("total").Value

                myform.MSHFlexGrid1.set_TextMatrix(r0, c0, Format(rssub.Fields("otheradj").Value, "#####0.00"))
                c0 = c0 + 1

                DB1 = DB1 + rssub.Fields("otheradj").Value

                myform.MSHFlexGrid1.set_TextMatrix(r0, c0, Format(rssub.Fields("gross").Value, "#####0.00"))
                c0 = c0 + 1

                db2 = db2 + rssub.Fields("gross").Value
                myform.MSHFlexGrid1.set_TextMatrix(r0, c0, rssub.Fields("narration").Value)
                c0 = c0 + 1

                myform.MSHFlexGrid1.set_TextMatrix(r0, c0, rssub.Fields("header").Value)
                c0 = c0 + 1


                myform.MSHFlexGrid1.set_TextMatrix(r0, c0, rssub.Fields("footer").Value)
                c0 = c0 + 1

                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                r0 = r0 + 1
                lnTotal = lnTotal + 1
                rssub.MoveNext()
            Loop
            ' The last party has no following change to trigger its subtotal, so it is written
            ' here, again only if it has more than one order.
            If lnTotal > 1 Then
                myform.MSHFlexGrid1.Row = r0
                myform.MSHFlexGrid1.col = 1
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(r0, 1, "TOTAL : " & Val(lnTotal))
                myform.MSHFlexGrid1.col = 3
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(r0, 3, Format(Val(db0), "#######0.00"))

                myform.MSHFlexGrid1.col = 4
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(r0, 4, Format(Val(DB1), "#######0.00"))

                myform.MSHFlexGrid1.col = 5
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(r0, 5, Format(Val(db2), "#######0.00"))


                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                r0 = r0 + 1
            End If
            ' The last party's sums go into the grand totals.
            lnGTotal = lnGTotal + lnTotal
            lnTotal = 0
            db3 = db3 + db0
            db0 = 0
            db4 = db4 + DB1
            DB1 = 0
            db5 = db5 + db2
            db2 = 0
            ' One blank row separates the last subtotal from the grand total.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            r0 = r0 + 1

            ' The grand total row writes the order count and the three amount sums in columns 1,
            ' 3, 4 and 5, each bold and yellow.
            myform.MSHFlexGrid1.Row = r0
            myform.MSHFlexGrid1.col = 1
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(r0, 1, "G TOTAL : " & Val(lnGTotal))
            myform.MSHFlexGrid1.col = 3
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(r0, 3, Format(Val(db3), "#######0.00"))

            myform.MSHFlexGrid1.col = 4
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(r0, 4, Format(Val(db4), "#######0.00"))

            myform.MSHFlexGrid1.col = 5
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(r0, 5, Format(Val(db5), "#######0.00"))


            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            r0 = r0 + 1

            ' The user log receives the form title and at most the first 200 characters of the
            ' heading label. This happens only when orders were found.
            WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

            ' The progress window opened on the first record is closed.
            Call pmsCloseProcess(P)
        End If


        ' The recordset is closed only if it is still open, then released along with the
        ' connection.
        If Not IsNothing(rssub) Then
            If rssub.State = 1 Then rssub.Close()
            rssub = Nothing
        End If
        cn.Close()
        rssub = Nothing
        ' A full garbage collection is requested after the references are dropped.
        GC.Collect()
    End Sub
End Class
