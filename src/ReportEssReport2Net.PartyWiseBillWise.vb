Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.Compatibility
Imports Microsoft.VisualBasic
Imports System
Imports ADODB

Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Fills myform.MSHFlexGrid1 with one row per sale invoice dated from p_Dt1 to p_Dt2, with the
    ''' party's details and four amounts. With BillAsc 0 the rows are grouped by party name, and
    ''' each party gets a yellow heading and, when it has two or more invoices, a TOTAL row. With
    ''' BillAsc 1 the rows run in invoice number order with no headings. It returns 0 when the grid
    ''' is complete and Nothing when the progress display asks to stop.
    ''' </summary>
    Public Function PartyWiseBillWise(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal LoginOperator As String, Optional ByVal BillAsc As Short = 0) As Object
        Dim strQry As Object
        Dim PName As String = String.Empty
        Dim lb_Names As String = String.Empty
        Dim oCn As New ADODB.Connection
        Dim icntr As Integer
        Dim ors As Object = Nothing
        oCn.Open(constring)

        ' The block below resets Cols to 11 and Rows to 2. Row 0 holds the headers and row 1 stays
        ' empty. Every later row is appended by raising Rows and writing at Rows - 1.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(0)
        myform.MSHFlexGrid1.FixedRows = 1

        'action :: Added Condition 1  For BillWise
        With myform.MSHFlexGrid1
            ' Columns run from 0 to 10. Alignment 1 is left-centre and 7 is right-centre, so only
            ' the four amount columns are right-aligned.
            .set_Cols(11)
            .Rows = 2
            .set_TextMatrix(0, 0, "SNO")
            .set_ColWidth(0, 1000)
            .set_ColAlignmentFixed(0, 1)
            .set_ColAlignment(0, 1)

            .set_TextMatrix(0, 1, "PARTY NAME")
            .set_ColWidth(1, 2000)
            .set_ColAlignmentFixed(1, 1)
            .set_ColAlignment(1, 1)

            .set_TextMatrix(0, 2, "RANK")
            .set_ColWidth(2, 2000)
            .set_ColAlignmentFixed(2, 1)
            .set_ColAlignment(2, 1)

            .set_TextMatrix(0, 3, "ORGANIZATION")
            .set_ColWidth(3, 1600)
            .set_ColAlignmentFixed(3, 1)
            .set_ColAlignment(3, 1)

            .set_TextMatrix(0, 4, "JOB STATUS")
            .set_ColWidth(4, 2000)
            .set_ColAlignmentFixed(4, 1)
            .set_ColAlignment(4, 1)

            .set_TextMatrix(0, 5, "INVOICE NO ")
            .set_ColWidth(5, 1500)
            .set_ColAlignmentFixed(5, 1)
            .set_ColAlignment(5, 1)

            .set_TextMatrix(0, 6, "DATE OF INVOICE")
            .set_ColWidth(6, 2000)
            .set_ColAlignmentFixed(6, 1)
            .set_ColAlignment(6, 1)

            .set_TextMatrix(0, 7, "INV AMT.")
            .set_ColWidth(7, 1800)
            .set_ColAlignmentFixed(7, 7)
            .set_ColAlignment(7, 7)

            .set_TextMatrix(0, 8, "GST AMT.")
            .set_ColWidth(8, 1500)
            .set_ColAlignmentFixed(8, 7)
            .set_ColAlignment(8, 7)

            .set_TextMatrix(0, 9, "GST REBATE AMT.")
            .set_ColWidth(9, 2000)
            .set_ColAlignmentFixed(9, 7)
            .set_ColAlignment(9, 7)

            .set_TextMatrix(0, 10, "GROSS AMT.")
            .set_ColWidth(10, 1800)
            .set_ColAlignmentFixed(10, 7)
            .set_ColAlignment(10, 7)

            ' The inner query takes each party with its PartyDetail row. It looks up three names
            ' in JobStatusMaster, with JobStatusTypeNo 1, 2 and 3, for rank, organisation and job
            ' status, then joins the party's sales. Because the WHERE tests Sale.invdate, only
            ' parties with an invoice in the range appear. Any # in the dates is removed before
            ' they are wrapped as # literals. intinvno strips the series prefix: with seriesname
            ' "AB" and invno "AB15", right takes the last 4 - 2 = 2 characters, and Val gives 15.
            strQry = "Select a.Pcode,a.Pname,a.PartyRank,a.PartyOrg,a.PartyServRet,a.invno,a.invdate,a.total,a.prodwisetax,a.prodwisediscount,a.gross from " & _
                "(Select distinct ppd.Pcode,ppd.Pname,ppd.PartyRank,ppd.PartyOrg,ppd.PartyServRet,sale.invno,sale.invdate,sale.total,sale.prodwisetax,sale.prodwisediscount,sale.gross," & _
                "iif(len(seriesname)>0,Val(right(sale.invno,len(sale.invno) -len(seriesname))),sale.invno) as intinvno  from ((SELECT p.Pcode,p.Pname,(Select distinct Name from JobStatusMaster " & _
                "WHERE JobStatusTypeNo = 1 and SerialNo = pd.PartyRankId ) as PartyRank,(Select distinct Name from JobStatusMaster WHERE JobStatusTypeNo = 2 and SerialNo = pd.PartyOrgId ) as " & _
                "PartyOrg,(Select distinct Name from JobStatusMaster WHERE JobStatusTypeNo = 3 and SerialNo = pd.PartyServRetId ) as PartyServRet from party as p left join PartyDetail as pd on " & _
                "p.Pcode = pd.pcode) as ppd left join sale on ppd.pcode = sale.pcode)  WHERE Sale.invdate between #" & Replace(p_Dt1, "#", "") & "# and #" & Replace(p_Dt2, "#", "") & "#) as a "
            ' BillAsc 0 sorts by party name and then by invoice number, which the party break
            ' below relies on. BillAsc 1 sorts by invoice number alone. Any other value adds no
            ' ORDER BY and also gets no party headings.
            If BillAsc = 0 Then
                strQry = strQry & " order by a.Pname, Val(a.intinvno) ASc;"
            ElseIf BillAsc = 1 Then
                strQry = strQry & " order by Val(a.intinvno) ASc;"
            End If

            ors = New ADODB.Recordset
            ors.Open(strQry, oCn, ADODB.CursorTypeEnum.adOpenStatic)

            ' Amounts are kept at three levels: the current row, the current party (p prefix) and
            ' the whole report (t prefix).
            Dim totalamt As Double = 0.0
            Dim tdgstamt As Double = 0.0
            Dim discountpr As Double = 0.0
            Dim Gamt As Double = 0.0
            Dim ptotalamt As Double = 0.0
            Dim ptdgstamt As Double = 0.0
            Dim pdiscountpr As Double = 0.0
            Dim pGamt As Double = 0.0
            Dim ttotalamt As Double = 0.0
            Dim ttdgstamt As Double = 0.0
            Dim tdiscountpr As Double = 0.0
            Dim tGamt As Double = 0.0
            ' The progress display opens before the record count is checked, so it is shown even
            ' when no invoice matches.
            JK_ShowProgressbar("Sale Report, Party Wise Bill Wise", "Preparing...Plz Wait...", myform, 0, 0, "")
            Dim rcnt As Double = 0.0
            ' With no matching rows the grid keeps only its header row and no G TOTAL line is
            ' written. The title and user log below are still written.
            If ors.RecordCount > 0 Then
                ors.MoveFirst()
                While Not ors.EOF
                    icntr = icntr + 1
                    ' A True result jumps to Bye. That skips the title, the user log and the
                    ' Return, so the caller gets Nothing and the grid keeps the rows written so
                    ' far.
                    If (JK_ReSetProgressbar("Sale Report, Party Wise Bill Wise", "Preparing...Plz Wait...", ors.RecordCount, icntr, "", -1)) Then GoTo Bye
                    ' A Null name becomes "". Because lb_Names starts as "", a first party with no
                    ' name gets no heading row.
                    PName = IIf(IsDBNull(ors.Fields("Pname").Value), "", ors.Fields("Pname").Value.ToString)
                    ' rcnt counts the rows of the current party, and this increment includes the
                    ' row being read.
                    rcnt = rcnt + 1
                    '1 If BillWise
                    If Not PName = lb_Names AndAlso BillAsc = 0 Then
                        rcnt = rcnt - 1
                        ' On a party change rcnt was first stepped back, so here it holds the
                        ' previous party's row count. Example: party A has two invoices and B
                        ' follows. At B's first row rcnt goes from 2 to 3 and back to 2, so A gets
                        ' a TOTAL row. On the very first record icntr is 1, so no TOTAL is
                        ' written.
                        If icntr <> 1 AndAlso rcnt > 1 Then
                            .Rows = .Rows + 1
                            .set_TextMatrix(.Rows - 1, 1, "TOTAL :")
                            .set_TextMatrix(.Rows - 1, 7, Format(ptotalamt, "#0.00"))
                            .set_TextMatrix(.Rows - 1, 8, Format(ptdgstamt, "#0.00"))
                            .set_TextMatrix(.Rows - 1, 9, Format(pdiscountpr, "#0.00"))
                            .set_TextMatrix(.Rows - 1, 10, Format(pGamt, "#0.00"))

                            .Row = .Rows - 1
                            .Col = 1
                            .CellFontBold = True

                            .Col = 7
                            .CellFontBold = True

                            .Col = 8
                            .CellFontBold = True

                            .Col = 9
                            .CellFontBold = True

                            .Col = 10
                            .CellFontBold = True
                        End If
                        ' rcnt restarts at 1 to count the current row, which is written just after
                        ' this heading.
                        rcnt = 1.0
                        .Rows = .Rows + 1
                        .set_TextMatrix(.Rows - 1, 1, IIf(IsDBNull(ors.Fields("Pname").Value), "", ors.Fields("Pname").Value.ToString))

                        .Row = .Rows - 1
                        .Col = 1
                        .CellBackColor = System.Drawing.Color.Yellow
                        .CellFontBold = True

                        ' Party sums are reset only here, after any TOTAL row for the previous
                        ' party has used them.
                        ptotalamt = 0.0
                        ptdgstamt = 0.0
                        pdiscountpr = 0.0
                        pGamt = 0.0

                    End If
                    .Rows = .Rows + 1
                    ' SNO takes icntr, which runs across the whole report and does not restart for
                    ' each party.
                    .set_TextMatrix(.Rows - 1, 0, icntr)
                    .set_TextMatrix(.Rows - 1, 1, IIf(IsDBNull(ors.Fields("Pname").Value), "", ors.Fields("Pname").Value.ToString))
                    .set_TextMatrix(.Rows - 1, 2, IIf(IsDBNull(ors.Fields("PartyRank").Value), "", ors.Fields("PartyRank").Value.ToString))
                    .set_TextMatrix(.Rows - 1, 3, IIf(IsDBNull(ors.Fields("PartyOrg").Value), "", ors.Fields("PartyOrg").Value.ToString))
                    .set_TextMatrix(.Rows - 1, 4, IIf(IsDBNull(ors.Fields("PartyServRet").Value), "", ors.Fields("PartyServRet").Value.ToString))

                    .set_TextMatrix(.Rows - 1, 5, IIf(IsDBNull(ors.Fields("invno").Value), "", ors.Fields("invno").Value.ToString))
                    .set_TextMatrix(.Rows - 1, 6, IIf(IsDBNull(ors.Fields("invdate").Value), "", ors.Fields("invdate").Value.ToString))

                    ' Format gives a string with two decimals, which is converted back to Double.
                    ' Each amount is therefore rounded to two decimals before it is summed, and a
                    ' Null amount counts as 0. The same holds for the three amounts below.
                    totalamt = IIf(IsDBNull(ors.Fields("total").Value), 0, Format(ors.Fields("total").Value, "########0.00"))
                    ptotalamt = ptotalamt + totalamt
                    ttotalamt = ttotalamt + totalamt
                    .set_TextMatrix(.Rows - 1, 7, Format(totalamt, "#0.00"))

                    tdgstamt = IIf(IsDBNull(ors.Fields("prodwisetax").Value), 0, Format(ors.Fields("prodwisetax").Value, "########0.00"))
                    .set_TextMatrix(.Rows - 1, 8, Format(tdgstamt, "#0.00"))
                    ptdgstamt = ptdgstamt + tdgstamt
                    ttdgstamt = ttdgstamt + tdgstamt

                    discountpr = IIf(IsDBNull(ors.Fields("prodwisediscount").Value), 0, Format(ors.Fields("prodwisediscount").Value, "########0.00"))
                    .set_TextMatrix(.Rows - 1, 9, Format(discountpr, "#0.00"))
                    pdiscountpr = pdiscountpr + discountpr
                    tdiscountpr = tdiscountpr + discountpr

                    Gamt = IIf(IsDBNull(ors.Fields("gross").Value), 0, Format(ors.Fields("gross").Value, "########0.00"))
                    .set_TextMatrix(.Rows - 1, 10, Format(Gamt, "#0.00"))
                    pGamt = pGamt + Gamt
                    tGamt = tGamt + Gamt

                    ' Stored after the row is written, so the next record's name is compared with
                    ' this one.
                    lb_Names = IIf(IsDBNull(ors.Fields("Pname").Value), "", ors.Fields("Pname").Value.ToString)

                    ors.MoveNext()
                End While
                '1 If BillWise
                If rcnt > 1.0 Then
                    ' This closes the last party, which the loop leaves without a TOTAL because no
                    ' later name follows it. With BillAsc 1, rcnt counts every row and the party
                    ' sums are never reset. With two or more rows, this line then holds the sums
                    ' of all rows.
                    .Rows = .Rows + 1
                    .set_TextMatrix(.Rows - 1, 1, "TOTAL :")
                    .set_TextMatrix(.Rows - 1, 7, Format(ptotalamt, "#0.00"))
                    .set_TextMatrix(.Rows - 1, 8, Format(ptdgstamt, "#0.00"))
                    .set_TextMatrix(.Rows - 1, 9, Format(pdiscountpr, "#0.00"))
                    .set_TextMatrix(.Rows - 1, 10, Format(pGamt, "#0.00"))

                    .Row = .Rows - 1
                    .Col = 1
                    .CellFontBold = True

                    .Col = 7
                    .CellFontBold = True

                    .Col = 8
                    .CellFontBold = True

                    .Col = 9
                    .CellFontBold = True

                    .Col = 10
                    .CellFontBold = True

                    ptotalamt = 0.0
                    ptdgstamt = 0.0
                    pdiscountpr = 0.0
                    pGamt = 0.0

                End If
                ' Raising Rows by two leaves one blank row between the last row and the G TOTAL
                ' line.
                .Rows = .Rows + 2
                'Action Craeted For Total Amount 
                .set_TextMatrix(.Rows - 1, 1, "G TOTAL :")

                .set_TextMatrix(.Rows - 1, 7, Format(ttotalamt, "#0.00"))
                .set_TextMatrix(.Rows - 1, 8, Format(ttdgstamt, "#0.00"))
                .set_TextMatrix(.Rows - 1, 9, Format(tdiscountpr, "#0.00"))
                .set_TextMatrix(.Rows - 1, 10, Format(tGamt, "#0.00"))

                .Row = .Rows - 1
                .Col = 1
                .CellFontBold = True
                .CellBackColor = System.Drawing.Color.Yellow

                .Col = 7
                .CellFontBold = True
                .CellBackColor = System.Drawing.Color.Yellow

                .Col = 8
                .CellFontBold = True
                .CellBackColor = System.Drawing.Color.Yellow

                .Col = 9
                .CellFontBold = True
                .CellBackColor = System.Drawing.Color.Yellow

                .Col = 10
                .CellFontBold = True
                .CellBackColor = System.Drawing.Color.Yellow

                ptotalamt = 0.0
                ptdgstamt = 0.0
                pdiscountpr = 0.0
                pGamt = 0.0
            End If

            ' The title and heading are set only on the normal path, after the grid is filled.
            myform.Text = "Party Wise Bill Wise"
            myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.Name.ToString, myform.Label3.Font.Size, System.Drawing.FontStyle.Bold)
            myform.Label3.Text = "Party Wise Bill Wise" & " From : " & p_Dt1 & " To " & p_Dt2
            ' WriteUserlog gets the form title and at most 200 characters of the heading.
            WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

            JK_CloseProgressbar()
        End With
        oCn.Close()
        ors = Nothing
        GC.Collect()
        ' The normal path returns 0. The Bye path falls off the end of the function and so returns
        ' Nothing.
        Return (0)
Bye:
        ' Reached only when the progress display signals a stop. It closes the progress display
        ' and the connection.
        JK_CloseProgressbar()
        oCn.Close()
    End Function
End Class
