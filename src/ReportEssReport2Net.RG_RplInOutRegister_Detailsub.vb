Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Fills myform's grid with a replacement out and in register for the parties in the comma list
    ''' pcode. Only parties that have out invoices dated between the p_Dt1 and p_Dt2 texts are
    ''' included. For each party it writes a heading, the Out lines with their totals, then the In
    ''' lines that refer to those out invoice numbers with their totals, followed by quantity and
    ''' amount balances. Grand balance rows for all parties come at the end. A progress dialog is
    ''' opened for each party and can stop the run part way. cdt1 and cdt2 appear only in the
    ''' titles, and each completed run is written to the user log.
    ''' </summary>
    Sub RG_RplInOutRegister_Detailsub(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_CNT As Object, ByVal pcode As Object, ByVal LoginOperator As String, Optional ByVal pmsUseFastMode As Boolean = False)
        ' Any statement that raises a runtime error is skipped and execution carries on with the
        ' next statement.
        On Error Resume Next
        Dim sno, pn As Object
        Dim recopen, cnt1, pprocess As Object
        Dim processId, processMsg As Object
        ' tot and tot1 hold the out FixQty and FixRate sums across every party. They are never
        ' reset, so they feed the grand balance rows at the end.
        Dim totalamt, totalqty, tot, tot1 As Double
        Dim totalrecord As Object



        Dim q, q1 As Object
        ' tqty and tamt hold the in quantity and amount sums across every party. Like tot and
        ' tot1, they are never reset.
        Dim tqty, tamt As Double
        ' totpqty and totpamt are the in totals for the current party only, and they are cleared
        ' at the start of each party.
        Dim totpqty As Double
        Dim totpamt As Double
        ' invno builds up this party's out invoice numbers as a quoted comma list, which becomes
        ' the IN filter of the In query.
        Dim invno As String


        Dim errlog As New clsPmsErrorLog

        Dim dbConnection As New ADODB.Connection
        dbConnection.Open(constring)
        Dim processTitle As String

        ' Clears the grid so that a rerun starts from an empty layout.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        Dim rs1 As New ADODB.Recordset

        ' Row 0 is the header and row 1 stays blank; the first party heading goes on row 2, which
        ' is where sno starts.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(8)
        myform.MSHFlexGrid1.FixedCols = 0
        ' The header row is fixed, so ColAlignmentFixed is set as well to give the header cells
        ' the same alignment as their column.
        myform.MSHFlexGrid1.fixedRows = 1

        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "Order No")
        myform.MSHFlexGrid1.set_ColWidth(0, 1200)
        ' Alignment 1 is left-centre and 7 is right-centre, so the quantity and amount columns
        ' line up on the right.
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
        myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)

        myform.MSHFlexGrid1.set_TextMatrix(0, 6, "Fix Amt")
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 7)

        myform.MSHFlexGrid1.set_TextMatrix(0, 7, "Remarks")
        myform.MSHFlexGrid1.set_ColWidth(7, 2000)
        myform.MSHFlexGrid1.set_ColAlignment(7, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(7, 1)

        ' Rebuilds the label font with the same name and size but bold, since a font's style
        ' cannot be changed on its own.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "Rpl In Out Register (Detail)"
        myform.Label3.Text = "Rpl In Out Register Detail From " & cdt1 & " To " & cdt2
        myform.Show()

        Dim pnam As Object

        ' Each later step grows Rows by exactly as much as sno advances, so Rows stays sno + 1 and
        ' the row about to be written always exists.
        sno = 2
        ' pcode is inserted unquoted, as in "101,102", and the date texts go straight inside #
        ' literals, so the caller has to supply them in a form the database reads as dates.
        q = "select distinct party.pname,party.pcode from replaceout left join party on replaceout.pcode=party.pcode where replaceout.invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# and party.pcode in (" & pcode & ") order by party.pname"
        recopen = Nothing
        recopen = New ADODB.Recordset
        ' 3 opens a static cursor, which is what makes AbsolutePosition available further down.
        recopen.Open(q, dbConnection, 3)
        While recopen.EOF = False
            pn = recopen.Fields("pname").Value
            ' pnam starts as Nothing, so the first party always gets a heading. After that, a
            ' party whose name equals the one before gets no new heading and its blocks run on
            ' under the earlier one.
            If pn <> pnam Then
                myform.MSHFlexGrid1.Col = 2
                myform.MSHFlexGrid1.Row = sno
                myform.MSHFlexGrid1.CellFontItalic = True
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(sno, 2, recopen.Fields("pname").Value)
                sno = sno + 2
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
            End If
            pnam = recopen.Fields("pname").Value


            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.Row = sno
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(sno, 2, "Out Report")
            sno = sno + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1


            invno = ""
            totalamt = 0
            totalqty = 0
            totpqty = 0
            totpamt = 0
            totalrecord = 0
            ' LEFT JOIN keeps an out invoice that has no detail lines, and val() sorts invoice
            ' numbers numerically, so 9 comes before 10.
            q1 = "SELECT replaceout.invno, replaceout.invdate, product.pname, replaceoutdetail.batchno, replaceoutdetail.quantity, replaceoutdetail.FixQty, replaceoutdetail.FixRate,replaceout.remarks " & _
            "FROM (replaceout LEFT JOIN replaceoutdetail ON replaceout.invno = replaceoutdetail.invno) " & _
            "LEFT JOIN product ON replaceoutdetail.pno1 = product.pno1 where replaceout.pcode=" & recopen.Fields("pcode").Value & " and replaceout.invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# " & _
            " order by val(replaceout.invno)"
            ' A new recordset is created for each query instead of reopening the old one.
            rs1 = Nothing
            rs1 = New ADODB.Recordset
            rs1.Open(q1, dbConnection, 3)
            Do While rs1.EOF = False


                ' AbsolutePosition counts from 1 within this party's out rows. The first row opens
                ' the progress dialog. After that the status is polled on every row, or in fast
                ' mode only on rows 25, 50, 75 and so on.
                pprocess = rs1.AbsolutePosition
                cnt1 = pprocess
                processTitle = "Rpl In Out Register (Detail) " & cdt1 & " To " & cdt2
                If Val(cnt1) = 1 Then
                    processId = pmsSetProcess("Please Wait !!! Preparing Report.....", processTitle)
                Else
                    If Not pmsUseFastMode OrElse Val(cnt1) Mod 25 = 0 Then
                        ' When pmsProcessStatus returns True, the run stops at once: the dialog,
                        ' recordsets and connection are closed, and the grid keeps whatever rows
                        ' were already written.
                        If pmsProcessStatus(processId, "") Then
                            If pmsUseFastMode Then myform.MSHFlexGrid1.Redraw = True
                            Call pmsCloseProcess(processId)
                            If rs1.State = ADODB.ObjectStateEnum.adStateOpen Then rs1.Close()
                            If recopen.State = ADODB.ObjectStateEnum.adStateOpen Then recopen.Close()
                            If dbConnection.State = ADODB.ObjectStateEnum.adStateOpen Then dbConnection.Close()
                            Exit Sub
                        End If
                    End If
                End If
                processMsg = "Gathering Information....."

                ' An invoice with several detail lines is added once per line, for example
                ' "'12','12','13'".
                If invno = "" Then
                    invno = "'" & rs1.Fields("invno").Value & "'"
                Else
                    invno = invno & ",'" & rs1.Fields("invno").Value & "'"
                End If

                myform.MSHFlexGrid1.set_TextMatrix(sno, 0, rs1.Fields("invno").Value)
                myform.MSHFlexGrid1.set_TextMatrix(sno, 1, rs1.Fields("invdate").Value)
                myform.MSHFlexGrid1.set_TextMatrix(sno, 2, rs1.Fields("pname").Value)
                myform.MSHFlexGrid1.set_TextMatrix(sno, 3, rs1.Fields("batchno").Value)
                myform.MSHFlexGrid1.set_TextMatrix(sno, 4, rs1.Fields("quantity").Value)
                myform.MSHFlexGrid1.set_TextMatrix(sno, 5, rs1.Fields("FixQty").Value)
                myform.MSHFlexGrid1.set_TextMatrix(sno, 6, Format(rs1.Fields("FixRate").Value, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(sno, 7, rs1.Fields("remarks").Value)

                ' The out totals add FixQty and FixRate, not quantity, so the Rim Qty column is
                ' shown but never totalled.
                totalqty = totalqty + rs1.Fields("FixQty").Value
                totalamt = totalamt + rs1.Fields("FixRate").Value
                totalrecord = totalrecord + 1
                tot = tot + rs1.Fields("FixQty").Value
                tot1 = tot1 + rs1.Fields("FixRate").Value
                sno = sno + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                rs1.MoveNext()
            Loop

            myform.MSHFlexGrid1.Row = sno
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(sno, 2, "Total : " & totalrecord)
            myform.MSHFlexGrid1.Row = sno
            myform.MSHFlexGrid1.Col = 5
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(sno, 5, totalqty)
            myform.MSHFlexGrid1.Row = sno
            myform.MSHFlexGrid1.Col = 6
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(sno, 6, Format(totalamt, "########0.00"))
            sno = sno + 2
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.Row = sno
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(sno, 2, "In Report")
            sno = sno + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

            If rs1.State = 1 Then rs1.Close()
            ' Returns are matched to this party's out invoices by Rploutno, not by credit date, so
            ' a return dated outside the range still counts when it refers to an out invoice
            ' inside it.
            q1 = "SELECT replacein.Rploutno, replacein.creditdate, product.pname, replaceindetail.batchno, replaceindetail.quantity, " & _
    " replaceindetail.amount,replacein.remarks FROM (replacein LEFT JOIN replaceindetail ON replacein.creditno = replaceindetail.creditno) " & _
    "LEFT JOIN product ON replaceindetail.pno1 = product.pno1 where replacein.Rploutno IN (" & invno & ") order by val(replacein.Rploutno)"
            rs1 = Nothing
            rs1 = New ADODB.Recordset
            rs1.Open(q1, dbConnection, 3)

            totalrecord = 0
            While rs1.EOF = False
                myform.MSHFlexGrid1.set_TextMatrix(sno, 0, rs1.Fields("Rploutno").Value)
                myform.MSHFlexGrid1.set_TextMatrix(sno, 1, rs1.Fields("creditdate").Value)
                myform.MSHFlexGrid1.set_TextMatrix(sno, 2, rs1.Fields("pname").Value)
                myform.MSHFlexGrid1.set_TextMatrix(sno, 3, rs1.Fields("batchno").Value)
                ' The returned quantity goes into column 5, beside Fix Qty, and column 4 stays
                ' empty for In rows.
                myform.MSHFlexGrid1.set_TextMatrix(sno, 5, rs1.Fields("quantity").Value)
                myform.MSHFlexGrid1.set_TextMatrix(sno, 6, Format(rs1.Fields("amount").Value, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(sno, 7, rs1.Fields("remarks").Value)

                totpqty = totpqty + rs1.Fields("quantity").Value
                totpamt = totpamt + rs1.Fields("amount").Value

                tqty = tqty + rs1.Fields("quantity").Value
                tamt = tamt + rs1.Fields("amount").Value

                totalrecord = totalrecord + 1
                sno = sno + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                rs1.MoveNext()
            End While
            If rs1.State = ADODB.ObjectStateEnum.adStateOpen Then rs1.Close()

            ' The progress dialog is closed after each party, and the next party's first out row
            ' opens it again.
            Call pmsCloseProcess(processId)

            myform.MSHFlexGrid1.Row = sno
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(sno, 2, "Total : " & totalrecord)
            myform.MSHFlexGrid1.Row = sno
            myform.MSHFlexGrid1.Col = 5
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(sno, 5, totpqty)
            myform.MSHFlexGrid1.Row = sno
            myform.MSHFlexGrid1.Col = 6
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(sno, 6, Format(totpamt, "########0.00"))
            sno = sno + 2

            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
            myform.MSHFlexGrid1.Row = sno
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.CellFontBold = True
            ' Arithmetic binds tighter than &, so the subtraction happens before the text is
            ' joined. For example, out 10 and in 4 gives "Balance Qty. : 6".
            myform.MSHFlexGrid1.set_TextMatrix(sno, 2, "Balance Qty. : " & totalqty - totpqty)
            sno = sno + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.Row = sno
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(sno, 2, "Balance Amt. : " & Format(totalamt - totpamt, "########0.00"))
            sno = sno + 2
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
            recopen.MoveNext()

        End While
        ' Two blank rows separate the last party from the grand balance rows, which are
        ' highlighted yellow like the party headings.
        sno = sno + 2
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
        myform.MSHFlexGrid1.Row = sno
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        ' This is the out FixQty summed over all parties minus the in quantity summed over all
        ' parties.
        myform.MSHFlexGrid1.set_TextMatrix(sno, 2, "Total Balance Qty. : " & tot - tqty)
        sno = sno + 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.Row = sno
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(sno, 2, "Total Balance Amt. : " & Format(tot1 - tamt, "########0.00"))

        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        If Not IsNothing(recopen) Then
            If recopen.State = 1 Then
                recopen.Close()
                recopen = Nothing
            End If
        End If
        If dbConnection.State = ADODB.ObjectStateEnum.adStateOpen Then dbConnection.Close()

        If pmsUseFastMode Then myform.MSHFlexGrid1.Redraw = True
        ' Records the report title and at most the first 200 characters of its date caption
        ' against LoginOperator.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)


    End Sub


End Class
