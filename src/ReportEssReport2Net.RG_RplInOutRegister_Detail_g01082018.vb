' Builds a detailed replacement out/in register for chosen parties into the grid of the form
' passed in. It first settles the report dates, taking them from the company year or the shared
' date dialog, and keeps them in Module1 so the dialog and the queries see the same range. Next
' the shared party selector form collects party codes. For each party that has replacement-out
' records in the range, the code writes the out lines, then the in lines linked to those out
' numbers, then subtotals and balances. Grand balances over all parties close the grid.
Imports ADODB

Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' The form is late bound: it must expose MSHFlexGrid1, Label3, Text and Show. cddt1 and cddt2
    ''' only seed the shared dates, and the dialog or the company year may replace them.
    ''' </summary>
    Sub RG_RplInOutRegister_Detail_g01082018(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String)
        ' Any failing statement is skipped and the run goes on with the next one, so a bad query
        ' or field read leaves cells or totals unchanged rather than stopping the report.
        On Error Resume Next
        Dim MyConn As New ADODB.Connection
        MyConn.Open(constring)

        Dim sqlstring As String
        Dim SQLSTRING1 As String
        Dim d1 As String
        Dim d2 As String
        Dim i As Integer
        Dim jCol As Integer
        Dim TmpCol As Integer
        Dim lastpartystatename As String
        Dim TmpPartyName As String

        Dim MSHGrid As ADODB.Recordset
        Dim MSHGrid1 As ADODB.Recordset
        Dim TmpInvNoList As String
        Dim TmpTotInvQty As Double
        Dim TmpTotQty As Double
        Dim TmpTotInvWt As Double
        Dim TmpTotWt As Double

        Dim Allgt1 As Double
        Dim Allgt2 As Double
        Dim Allgt4 As Double
        Dim Allgt5 As Double

        ' The grid is cleared first, so an early exit below leaves it empty rather than showing an
        ' older report.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        ' These module-level dates are shared state: the date dialog and the formatting below both
        ' read them after this point.
        Module1.ReportFromDate = cddt1
        Module1.EndDate = cddt2

        ' In this branch the date dialog is always shown, with the company year as the default
        ' when the passed dates are unset. Otherwise the dialog appears only when a date is unset.
        If UseReportDateUniv = False Then
            Dim id1 As New ADODB.Recordset
            sqlstring = "SELECT yearfrom, yearto,prefix From company"
            ' Only the first company row is read.
            id1.Open(sqlstring, MyConn, CursorTypeEnum.adOpenStatic)
            ' A date equal to the text 12:00:00 AM is treated as not set, the same as a non-date.
            If Not IsDate(Module1.ReportFromDate) Or Module1.ReportFromDate = "12:00:00 AM" Or Not IsDate(Module1.EndDate) Or Module1.EndDate = "12:00:00 AM" Then
                Module1.ReportFromDate = id1.Fields("yearfrom").Value
                Module1.ReportFromDate.AddDays(-1)
                Module1.EndDate = id1.Fields("yearto").Value
                Module1.ReportFromDate.AddDays(1)
                Module1.YearFromDate = id1.Fields("yearfrom").Value
                Module1.ReportFromDate.AddDays(-1)
            Else
                Module1.ReportFromDate = cddt1
                Module1.EndDate = cddt2
            End If
            id1.Close()

            ' A return value of 5 ends the report with the connection closed and the grid still
            ' empty.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                MyConn.Close()
                Exit Sub
            End If
        Else
            If Not IsDate(Module1.ReportFromDate) Or Module1.ReportFromDate = "12:00:00 AM" Or Not IsDate(Module1.EndDate) Or Module1.EndDate = "12:00:00 AM" Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    MyConn.Close()
                    Exit Sub
                End If
            End If
        End If

        ' The escaped slashes stay literal whatever the locale, so the #...# literals in the
        ' queries always get month/day/year order.
        d1 = Format(Module1.ReportFromDate, "MM\/dd\/yyyy")
        d2 = Format(Module1.EndDate, "MM\/dd\/yyyy")

        ' The parameters are ByVal, so this only updates the local copies.
        cddt1 = Module1.ReportFromDate
        cddt2 = Module1.EndDate

        sqlstring = "SELECT Pname,pcode,address1,city,state from party where accounttype=1"

        ' Opens the shared party selector over parties with accounttype=1. Its grid and reject
        ' checkbox are read after this call returns.
        Sk_ModCusparty.Sk_LoadCusparty(sqlstring, 0, "PARTY,CODE,ADDRESS,CITY,STATE", "3000,1000,2500,1500,1000", "1,1,1,1,1", 1, MyConn, 1, _
                                       "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", _
                                       0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' When reject is ticked, only the connection is closed and nothing is drawn.
        If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then
            MyConn.Close()
        Else
            ' A single row is just the header, meaning there are no parties to choose from.
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                MyConn.Close()
                Exit Sub
            End If

            Dim chk_status As Integer
            Dim sttr1 As String


            chk_status = 0
            sttr1 = ""
            ' Joins column 3 of every ticked row into a comma list for the IN clause; ticked codes
            ' 12 and 40 give "12,40". The values are not quoted, so they must be numeric.
            For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then

                    If sttr1 = "" Then
                        sttr1 = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    Else
                        sttr1 = sttr1 & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    End If
                    chk_status = 1
                End If
            Next
            ' When nothing is ticked, every listed party is used.
            If chk_status = 0 Then
                For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1

                    If sttr1 = "" Then
                        sttr1 = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    Else
                        sttr1 = sttr1 & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    End If

                Next
            End If

            MSHGrid = New ADODB.Recordset

            ' Row 0 holds captions, row 1 stays blank and data starts at row 2. Rows is always
            ' kept at jCol+1, so the row about to be written exists.
            myform.MSHFlexGrid1.Rows = 3
            myform.MSHFlexGrid1.set_Cols(8)

            myform.MSHFlexGrid1.FixedCols = 0
            myform.MSHFlexGrid1.fixedRows = 1

            ' Columns 4 to 6 get a different alignment code from the text columns.
            myform.MSHFlexGrid1.set_TextMatrix(0, 0, "Order No")
            myform.MSHFlexGrid1.set_ColAlignment(0, 1)
            myform.MSHFlexGrid1.set_ColWidth(0, 1200)
            myform.MSHFlexGrid1.set_TextMatrix(0, 1, "Date")
            myform.MSHFlexGrid1.set_ColAlignment(1, 1)
            myform.MSHFlexGrid1.set_ColWidth(1, 1400)
            myform.MSHFlexGrid1.set_TextMatrix(0, 2, "Party/Product Name")
            myform.MSHFlexGrid1.set_ColAlignment(2, 1)
            myform.MSHFlexGrid1.set_ColWidth(2, 4000)
            myform.MSHFlexGrid1.set_TextMatrix(0, 3, "Batch No")
            myform.MSHFlexGrid1.set_ColAlignment(3, 1)
            myform.MSHFlexGrid1.set_ColWidth(3, 1600)
            myform.MSHFlexGrid1.set_TextMatrix(0, 4, "Rim Qty")
            myform.MSHFlexGrid1.set_ColAlignment(4, 7)
            myform.MSHFlexGrid1.set_ColWidth(4, 1000)
            myform.MSHFlexGrid1.set_TextMatrix(0, 5, "Fix Qty")
            myform.MSHFlexGrid1.set_ColAlignment(5, 7)
            myform.MSHFlexGrid1.set_ColWidth(5, 1000)
            myform.MSHFlexGrid1.set_TextMatrix(0, 6, "Fix Amt")
            myform.MSHFlexGrid1.set_ColAlignment(6, 7)
            myform.MSHFlexGrid1.set_ColWidth(6, 1500)
            myform.MSHFlexGrid1.set_TextMatrix(0, 7, "Remarks")
            myform.MSHFlexGrid1.set_ColAlignment(7, 1)
            myform.MSHFlexGrid1.set_ColWidth(7, 2000)

            myform.Text = "Rpl In Out Register (Detail)"
            myform.Label3.Text = "Rpl In Out Register Detail From " & Module1.ReportFromDate & " To " & Module1.EndDate
            myform.Show()

            jCol = 2

            ' Lists the selected parties that have at least one replacement out in the range.
            ' DISTINCT covers name and code together, so one name with two codes gives two passes.
            SQLSTRING1 = "select distinct party.pname,party.pcode from replaceout left join party on replaceout.pcode=party.pcode" & _
                                   " where replaceout.invdate" & " between #" & d1 & "#" & " and #" & d2 & "# and party.pcode in (" & sttr1 & ")" & _
                                   " order by party.pname"

            MSHGrid1 = New ADODB.Recordset
            MSHGrid1.Open(SQLSTRING1, MyConn, CursorTypeEnum.adOpenStatic)

            While Not MSHGrid1.EOF = True

                TmpPartyName = MSHGrid1.Fields("pname").Value
                ' A header is written only when the name changes. lastpartystatename starts unset,
                ' so the first party always gets one.
                If Not TmpPartyName = lastpartystatename Then

                    ' The Cell* properties format the current Row/Col, so both must be set before
                    ' them.
                    myform.MSHFlexGrid1.Col = 2
                    myform.MSHFlexGrid1.Row = jCol

                    myform.MSHFlexGrid1.CellFontItalic = True
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow

                    myform.MSHFlexGrid1.set_TextMatrix(jCol, 2, MSHGrid1.Fields("pname").Value)
                    jCol = jCol + 2
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2

                End If
                lastpartystatename = MSHGrid1.Fields("pname").Value

                myform.MSHFlexGrid1.Col = 2
                myform.MSHFlexGrid1.Row = jCol
                myform.MSHFlexGrid1.CellFontBold = True

                myform.MSHFlexGrid1.set_TextMatrix(jCol, 2, "Out Report")

                jCol = jCol + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                ' Per-party accumulators are reset here, while Allgt1..5 keep running across
                ' parties.
                TmpInvNoList = ""
                TmpTotInvQty = 0
                TmpTotInvWt = 0
                TmpTotWt = 0
                TmpTotQty = 0
                TmpCol = 0

                ' The out lines for this party, ordered by the numeric value of invno. The pcode
                ' goes in unquoted.
                sqlstring = "SELECT replaceout.invno, replaceout.invdate, product.pname, replaceoutdetail.batchno, replaceoutdetail.quantity, replaceoutdetail.FixQty, replaceoutdetail.FixRate,replaceout.remarks" & _
                            " FROM (replaceout LEFT JOIN replaceoutdetail ON replaceout.invno = replaceoutdetail.invno) LEFT JOIN product ON replaceoutdetail.pno1 = product.pno1 where replaceout.pcode=" & MSHGrid1.Fields("pcode").Value & _
                            " and replaceout.invdate" & " between #" & d1 & "#" & " and #" & d2 & "#" & _
                            "  order by val(replaceout.invno)"


                ' The recordset is reused, so it is closed first whenever it is still open.
                If MSHGrid.State = 1 Then MSHGrid.Close()
                MSHGrid.Open(sqlstring, MyConn, CursorTypeEnum.adOpenStatic)

                While Not MSHGrid.EOF = True
                    ' Builds a quoted list for the in query, e.g. invoices 7 and 9 give "'7','9'".
                    ' An invoice with several detail lines appears once per line.
                    If TmpInvNoList = "" Then
                        TmpInvNoList = "'" & MSHGrid.Fields("invno").Value & "'"
                    Else
                        TmpInvNoList = TmpInvNoList & ",'" & MSHGrid.Fields("invno").Value & "'"
                    End If

                    myform.MSHFlexGrid1.set_TextMatrix(jCol, 0, MSHGrid.Fields("invno").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(jCol, 1, MSHGrid.Fields("invdate").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(jCol, 2, MSHGrid.Fields("pname").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(jCol, 3, MSHGrid.Fields("batchno").Value)

                    myform.MSHFlexGrid1.set_TextMatrix(jCol, 4, MSHGrid.Fields("quantity").Value)

                    myform.MSHFlexGrid1.set_TextMatrix(jCol, 5, MSHGrid.Fields("FixQty").Value)

                    myform.MSHFlexGrid1.set_TextMatrix(jCol, 6, Format(MSHGrid.Fields("FixRate").Value, "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(jCol, 7, MSHGrid.Fields("remarks").Value)

                    ' TmpTotInvWt sums FixQty and TmpTotInvQty sums FixRate. The quantity written
                    ' in column 4 goes into no total.
                    TmpTotInvWt = TmpTotInvWt + MSHGrid.Fields("FixQty").Value
                    TmpTotInvQty = TmpTotInvQty + MSHGrid.Fields("FixRate").Value


                    TmpCol = TmpCol + 1

                    Allgt1 = Allgt1 + MSHGrid.Fields("FixQty").Value
                    Allgt4 = Allgt4 + MSHGrid.Fields("FixRate").Value

                    jCol = jCol + 1

                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                    MSHGrid.MoveNext()

                End While

                myform.MSHFlexGrid1.Row = jCol
                myform.MSHFlexGrid1.Col = 2

                myform.MSHFlexGrid1.CellFontBold = True

                ' The count shows detail lines, not distinct invoices.
                myform.MSHFlexGrid1.set_TextMatrix(jCol, 2, "Total : " & TmpCol)

                myform.MSHFlexGrid1.Row = jCol
                myform.MSHFlexGrid1.Col = 5

                myform.MSHFlexGrid1.CellFontBold = True

                myform.MSHFlexGrid1.set_TextMatrix(jCol, 5, TmpTotInvWt)

                myform.MSHFlexGrid1.Row = jCol
                myform.MSHFlexGrid1.Col = 6

                myform.MSHFlexGrid1.CellFontBold = True

                myform.MSHFlexGrid1.set_TextMatrix(jCol, 6, Format(TmpTotInvQty, "########0.00"))

                jCol = jCol + 2
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2

                myform.MSHFlexGrid1.Col = 2
                myform.MSHFlexGrid1.Row = jCol
                myform.MSHFlexGrid1.CellFontBold = True

                myform.MSHFlexGrid1.set_TextMatrix(jCol, 2, "In Report")

                jCol = jCol + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                If MSHGrid.State = 1 Then MSHGrid.Close()
                ' Fetches the in lines whose Rploutno is in the out list. VB names ignore case, so
                ' this is the same sqlstring opened below.
                SQLSTRING = "SELECT replacein.Rploutno, replacein.creditdate, product.pname, replaceindetail.batchno, replaceindetail.quantity, " & _
                " replaceindetail.amount,replacein.remarks" & _
                " FROM (replacein LEFT JOIN replaceindetail ON replacein.creditno = replaceindetail.creditno) LEFT JOIN product ON replaceindetail.pno1 = product.pno1" & _
                " where replacein.Rploutno IN (" & TmpInvNoList & ") order by val(replacein.Rploutno)"

                MSHGrid.Open(sqlstring, MyConn, CursorTypeEnum.adOpenStatic)
                TmpCol = 0
                While Not MSHGrid.EOF = True

                    myform.MSHFlexGrid1.set_TextMatrix(jCol, 0, MSHGrid.Fields("Rploutno").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(jCol, 1, MSHGrid.Fields("creditdate").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(jCol, 2, MSHGrid.Fields("pname").Value)

                    myform.MSHFlexGrid1.set_TextMatrix(jCol, 3, MSHGrid.Fields("batchno").Value)
                    ' The in quantity goes in column 5 and the amount in column 6, under the out
                    ' FixQty and FixRate columns they are set against.
                    myform.MSHFlexGrid1.set_TextMatrix(jCol, 5, MSHGrid.Fields("quantity").Value)

                    myform.MSHFlexGrid1.set_TextMatrix(jCol, 6, Format(MSHGrid.Fields("amount").Value, "########0.00"))

                    myform.MSHFlexGrid1.set_TextMatrix(jCol, 7, MSHGrid.Fields("remarks").Value)

                    ' TmpTotWt and TmpTotQty feed the balances; Allgt2 and Allgt5 feed the grand
                    ' balances.
                    TmpTotWt = TmpTotWt + MSHGrid.Fields("quantity").Value
                    TmpTotQty = TmpTotQty + MSHGrid.Fields("amount").Value

                    Allgt2 = Allgt2 + MSHGrid.Fields("quantity").Value
                    Allgt5 = Allgt5 + MSHGrid.Fields("amount").Value

                    TmpCol = TmpCol + 1

                    jCol = jCol + 1

                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                    MSHGrid.MoveNext()

                End While

                myform.MSHFlexGrid1.Row = jCol
                myform.MSHFlexGrid1.Col = 2

                myform.MSHFlexGrid1.CellFontBold = True

                myform.MSHFlexGrid1.set_TextMatrix(jCol, 2, "Total : " & TmpCol)

                myform.MSHFlexGrid1.Row = jCol
                myform.MSHFlexGrid1.Col = 5

                myform.MSHFlexGrid1.CellFontBold = True

                myform.MSHFlexGrid1.set_TextMatrix(jCol, 5, TmpTotWt)

                myform.MSHFlexGrid1.Row = jCol
                myform.MSHFlexGrid1.Col = 6

                myform.MSHFlexGrid1.CellFontBold = True

                myform.MSHFlexGrid1.set_TextMatrix(jCol, 6, Format(TmpTotQty, "########0.00"))

                jCol = jCol + 2
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2

                myform.MSHFlexGrid1.Row = jCol
                myform.MSHFlexGrid1.Col = 2

                myform.MSHFlexGrid1.CellFontBold = True

                ' & binds looser than -, so the subtraction runs first; out FixQty 10 and in
                ' quantity 4 give "Balance Qty. : 6".
                myform.MSHFlexGrid1.set_TextMatrix(jCol, 2, "Balance Qty. : " & TmpTotInvWt - TmpTotWt)

                jCol = jCol + 1

                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                myform.MSHFlexGrid1.Row = jCol
                myform.MSHFlexGrid1.Col = 2

                myform.MSHFlexGrid1.CellFontBold = True

                ' The out FixRate total minus the in amount total, e.g. 250.00 - 100.00 gives
                ' 150.00.
                myform.MSHFlexGrid1.set_TextMatrix(jCol, 2, "Balance Amt. : " & Format(TmpTotInvQty - TmpTotQty, "########0.00"))

                ' Leaves a blank row before the next party's header.
                jCol = jCol + 2
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2

                MSHGrid1.MoveNext()

            End While

            ' The grand lines come after every party, separated by one blank row.
            jCol = jCol + 2
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2

            myform.MSHFlexGrid1.Row = jCol
            myform.MSHFlexGrid1.Col = 2

            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow

            ' The sum over all parties of out FixQty minus in quantity.
            myform.MSHFlexGrid1.set_TextMatrix(jCol, 2, "Total Balance Qty. : " & Allgt1 - Allgt2)

            jCol = jCol + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

            myform.MSHFlexGrid1.Row = jCol
            myform.MSHFlexGrid1.Col = 2

            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow

            myform.MSHFlexGrid1.set_TextMatrix(jCol, 2, "Total Balance Amt. : " & Format(Allgt4 - Allgt5, "########0.00"))

            ' Closed only if still open; State 1 means open.
            If MyConn.State = 1 Then MyConn.Close()
        End If

    End Sub


End Class
