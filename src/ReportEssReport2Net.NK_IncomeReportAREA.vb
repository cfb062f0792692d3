Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Builds a collection grid for the areas listed in P_TCOM, a comma list of area numbers pasted
    ''' into an IN clause. Each area is written with its name, then its districts. Under each
    ''' district come the money receipts dated p_Dt1 to p_Dt2 for parties of account type 1. Each
    ''' receipt row shows its amount, payment mode, linked invoices, narration and bank party.
    ''' Totals are written per district, per area and overall, each only when its group has more
    ''' than one member.
    ''' </summary>
    Public Sub NK_IncomeReportAREA(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TCOM As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' Any failing statement is skipped and the report continues.
        On Error Resume Next
        Dim PmsErr As New clsPmsErrorLog
        Dim cn3 As New ADODB.Connection
        cn3.Open(constring)
        Dim rs3 As New ADODB.Recordset
        Dim rsAdjust As New ADODB.Recordset
        Dim rs1, rs2, rs As ADODB.Recordset
        Dim locsql As Object
        Dim print_row, NewGroup, IncomAreaName As String
        Dim I As Object
        Dim Cnt As Integer
        Dim TtlAmount As Object
        Dim Sr As Object
        Dim Area_ttl As Double
        Dim file_no, file_path, line As String
        Dim pagno, G_tot, A_ttl, dist_ttl, ii As Object
        Dim ttlpg, rws, tttt As Object
        Dim arrfld(13) As String
        Dim rs5 As New ADODB.Recordset
        ' form refers to the same object as myform; most grid work below goes through form.
        Dim form As Object = myform
        Dim areano1, districtname, mno1, NarrationA, Bankname As Object
        Dim cnt1, cntpos As Long
        Dim tmpamount, mno, ADJ As Object
        Dim rs15 As ADODB.Recordset
        Dim inls, invno, ttlinvamt As Object
        Dim past, pendlimit As Object
        Dim inllimit, strLine, line1, fromtono As Object

        G_tot = 0
        pagno = 0
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        A_ttl = tttt + 4
        ttlpg = 11
        form.Label3.Font = New System.Drawing.Font(form.Label3.Font.name.ToString, form.Label3.Font.size, System.Drawing.FontStyle.Bold)
        form.Text = "Collection Report Area Wise"
        form.Label3.Text = "Collection Report Area Wise" & " " & "From " & Format(cdt1, "long date") & " " & "To : " & Format(cdt2, "long date")
        ' Twelve columns, the first two fixed, so Date and Particulars stay in view when the grid
        ' scrolls sideways.
        form.MSHFlexGrid1.Rows = 2
        form.MSHFlexGrid1.set_Cols(12)
        form.MSHFlexGrid1.FixedCols = 2
        form.MSHFlexGrid1.Fixedrows = 1
        ' arrfld is filled from index 1. The loop below writes arrfld(I + 1) into column I, so
        ' "Date" lands in column 0 and "Bank Name" in column 11.
        arrfld(1) = "Date"
        arrfld(2) = "Particulars"
        arrfld(3) = "M. No."
        arrfld(4) = "Amount"
        arrfld(5) = "Pay. Mode"
        arrfld(6) = "DD/CH No."
        arrfld(7) = "DD/CH Date"
        arrfld(8) = "Agt. Inv."
        arrfld(9) = "Inv. Date"
        arrfld(10) = "Inv. Amt."
        arrfld(11) = "Narration"
        arrfld(12) = "Bank Name"

        For I = 0 To 11
            form.MSHFlexGrid1.set_TextMatrix(0, I, arrfld(I + 1))
            form.MSHFlexGrid1.set_ColWidth(I, 1500)
        Next I

        ' These widths override the 1500 set in the loop for the name, invoice, narration and bank
        ' columns.
        form.MSHFlexGrid1.set_ColWidth(0, 1200)
        form.MSHFlexGrid1.set_ColWidth(1, 3000)
        form.MSHFlexGrid1.set_ColWidth(7, 1500)
        form.MSHFlexGrid1.set_ColWidth(8, 1500)
        form.MSHFlexGrid1.set_ColWidth(9, 1500)
        form.MSHFlexGrid1.set_ColWidth(10, 3000)
        form.MSHFlexGrid1.set_ColWidth(11, 3000)
        form.MSHFlexGrid1.set_ColAlignment(0, 1)
        form.MSHFlexGrid1.set_ColAlignment(1, 1)
        form.MSHFlexGrid1.set_ColAlignment(2, 1)
        ' Only column 3, Amount, is right-aligned (7); all the others are left-aligned (1).
        form.MSHFlexGrid1.set_ColAlignment(3, 7)
        form.MSHFlexGrid1.set_ColAlignment(4, 1)
        form.MSHFlexGrid1.set_ColAlignment(5, 1)
        form.MSHFlexGrid1.set_ColAlignment(6, 1)
        form.MSHFlexGrid1.set_ColAlignment(7, 1)
        form.MSHFlexGrid1.set_ColAlignment(8, 1)
        form.MSHFlexGrid1.set_ColAlignment(9, 1)
        form.MSHFlexGrid1.set_ColAlignment(10, 1)
        form.MSHFlexGrid1.set_ColAlignment(11, 1)

        rs = New ADODB.Recordset
        Sr = 0
        dist_ttl = 0
        ' rws is the last used row. Each block advances it before writing, so the first area name
        ' lands in row 2 and row 1 stays blank.
        rws = 1
        rs1 = New ADODB.Recordset
        rs2 = New ADODB.Recordset
        rs15 = New ADODB.Recordset


        ' Areas are read in name order, and each becomes one block of the report.
        locsql = "select area.* from area where area.areano in (" & P_TCOM & ") order by area.areaname"

        rs15.Open(locsql, cn3, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rs15.RecordCount > 0 Then
            rs15.MoveFirst()
        End If

        cnt1 = rs15.RecordCount

        ' One pass per area; rs2 is opened at the top of each pass and closed at the bottom.
        Do While rs15.EOF = False
            If letterformat = 0 Then
                ii = rs15.AbsolutePosition
                cntpos = ii
                pendlimit = "Income Report Area Wise From " & cdt1 & " To " & cdt2
                If Val(cntpos) = 1 Then
                Else
                End If
                NewGroup = "Gathering Information....."

            End If
            Sr = 0
            dist_ttl = 0
            ' P_TCOM is reused to hold the current area number. It is a ByVal parameter and the
            ' area query has already run, so neither the caller nor this loop is affected.
            P_TCOM = rs15.Fields("areano").Value

            locsql = "SELECT district.districtname,district.districtno FROM district where district.AREANO in(" & P_TCOM & ") ORDER BY districtname"
            rs2.Open(locsql, cn3, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' An area with no districts writes nothing at all, not even its name.
            If rs2.RecordCount > 0 Then
                rs2.MoveFirst()
                ' Moving rws before writing the area name leaves one blank row after the previous
                ' block's last line.
                rws = rws + 1
                form.MSHFlexGrid1.Rows = form.MSHFlexGrid1.Rows + 1
                form.MSHFlexGrid1.set_TextMatrix(rws, 1, rs15.Fields("areaname").Value)
                form.MSHFlexGrid1.Row = rws
                form.MSHFlexGrid1.Col = 1
                form.MSHFlexGrid1.CellBackColor = Color.Yellow
                rws = rws + 1
                form.MSHFlexGrid1.Rows = form.MSHFlexGrid1.Rows + 1

                Do While rs2.EOF = False
                    ' districtname holds the district number, and that number is what the receipt
                    ' query filters on.
                    districtname = rs2.Fields("districtno").Value
                    ' rs1 is reused for every district, so it is closed first if it is still open
                    ' (State 1).
                    If rs1.State = 1 Then rs1.Close()
                    ' The query picks moneydetail lines in the date range whose party has
                    ' accounttype 1 and belongs to this district, ordered by date and then by
                    ' numeric receipt number. Str puts a leading space before positive numbers,
                    ' which LTrim removes, e.g. 12 gives " 12" and then "12".
                    locsql = "select moneydetail.*,[MONEY].MOP,[MONEY].MOPNO,[MONEY].MOPDATE,party.pname,[MONEY].NARRATION from (moneydetail left join party on party.pcode=moneydetail.pcode) left join [money] ON [money].mno=moneydetail.mno where  (moneydetail.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and moneydetail.pcode in (select party.pcode from party where accounttype=1 and partydistrict=" & LTrim(RTrim(Str(districtname))) & ")) order by moneydetail.mdate,val(moneydetail.mno)"


                    rs1.Open(locsql, cn3, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    ' A district with no receipts gets no heading and no rows.
                    If rs1.RecordCount > 0 Then
                        rs1.MoveFirst()
                        form.MSHFlexGrid1.set_TextMatrix(rws, 1, rs2.Fields("districtnAME").Value)
                        form.MSHFlexGrid1.Row = rws
                        form.MSHFlexGrid1.Col = 1
                        form.MSHFlexGrid1.CellFontBold = True
                        rws = rws + 1
                        form.MSHFlexGrid1.Rows = form.MSHFlexGrid1.Rows + 1
                        Do While rs1.EOF = False
                            ' Sr counts the receipt rows of the current district for its total
                            ' line.
                            Sr = Sr + 1
                            form.MSHFlexGrid1.set_TextMatrix(rws, 0, Format(rs1.Fields("mdate").Value, "dd/MM/yy"))
                            form.MSHFlexGrid1.set_TextMatrix(rws, 1, rs1.Fields("pname").Value)
                            mno1 = rs1.Fields("mno").Value
                            If rs.State = 1 Then rs.Close()
                            ' The Amount shown is not the line's own value: it is the sum of
                            ' dramount over lines with the same receipt number in the date range
                            ' whose party has accounttype 16 or 17. Single quotes are doubled for
                            ' the SQL literal, e.g. O'K becomes O''K.
                            locsql = "select sum(dramount) as qa from moneydetail where  (mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and (pcode in (select party.pcode from party where (accounttype=16 or accounttype=17)) and mno='" & Replace(LTrim(RTrim(mno1)), "'", "''") & "'))"
                            rs.Open(locsql, cn3, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                            form.MSHFlexGrid1.set_TextMatrix(rws, 3, Format(rs.Fields("qa").Value, "########0.00"))
                            TtlAmount = TtlAmount + rs.Fields("qa").Value
                            ' Column 2 shows the trimmed receipt number after "MRT -", e.g. "MRT
                            ' -45".
                            form.MSHFlexGrid1.set_TextMatrix(rws, 2, "MRT -" & LTrim(RTrim(rs1.Fields("mno").Value)))

                            ' Mode C shows Cash, D shows Draft, and H shows Chq. Only D and H also
                            ' fill the number and date columns; any other code leaves columns 4 to
                            ' 6 blank.
                            If rs1.Fields("mop").Value = "C" Then
                                form.MSHFlexGrid1.set_TextMatrix(rws, 4, "Cash")
                            ElseIf rs1.Fields("mop").Value = "D" Then
                                form.MSHFlexGrid1.set_TextMatrix(rws, 4, "Draft")
                                form.MSHFlexGrid1.set_TextMatrix(rws, 5, rs1.Fields("mopno").Value)
                                form.MSHFlexGrid1.set_TextMatrix(rws, 6, Format(rs1.Fields("mopdate").Value, "dd/MM/yy"))
                            ElseIf rs1.Fields("mop").Value = "H" Then
                                form.MSHFlexGrid1.set_TextMatrix(rws, 4, "Chq.")
                                form.MSHFlexGrid1.set_TextMatrix(rws, 5, rs1.Fields("mopno").Value)
                                form.MSHFlexGrid1.set_TextMatrix(rws, 6, Format(rs1.Fields("mopdate").Value, "dd/MM/yy"))
                            End If

                            ' Invoice links are looked up only when the line's paid value is above
                            ' zero; otherwise columns 7 to 9 stay empty.
                            If rs1.Fields("paid").Value > 0 Then
                                inls = ""
                                invno = ""
                                ttlinvamt = ""
                                If rsAdjust.State = 1 Then rsAdjust.Close()
                                ' Adjustments link to this receipt two ways. Type 11 rows have the
                                ' receipt in tono and the invoice in fromno; type 15 rows have the
                                ' receipt in fromno and the invoice in tono.
                                locsql = "select adjustvalue.* from adjustvalue where ((tono ='" & Replace(LTrim(RTrim(mno1)), "'", "''") & "' and type=11) or (fromno ='" & Replace(LTrim(RTrim(mno1)), "'", "''") & "' and type=15)) order by orderby"
                                rsAdjust.Open(locsql, cn3, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                                If rsAdjust.RecordCount > 0 Then
                                    rsAdjust.MoveFirst()
                                End If

                                ' Three parallel comma lists are built per receipt. inls collects
                                ' invoice references, ttlinvamt collects their dates and invno
                                ' collects the adjusted amounts.
                                Do While rsAdjust.EOF = False
                                    If rsAdjust.Fields("type").Value = 11 Then
                                        ' A comma goes before every entry but the first. For
                                        ' example, type 11 rows of Distribution 101 for 500 and
                                        ' Opening 7 for 20 give inls "D101,O7" and invno
                                        ' "500.00,20.00".
                                        If Len(LTrim(RTrim(inls))) > 0 Then
                                            inls = inls + ","
                                        End If
                                        If Len(LTrim(RTrim(ttlinvamt))) > 0 Then
                                            ttlinvamt = ttlinvamt + ","
                                        End If
                                        If rsAdjust.Fields("totype").Value = "Opening" Then
                                            inls = inls + "O" + LTrim(RTrim(rsAdjust.Fields("fromno").Value))
                                            fromtono = rsAdjust.Fields("fromno").Value

                                            If rs5.State = 1 Then rs5.Close()
                                            ' For an Opening link, the date is read from
                                            ' openingbalance, keyed on the receipt number mno1
                                            ' with type 'Distribution'.
                                            locsql = "select openingbalance.* from openingbalance where no1='" & Replace(LTrim(RTrim(mno1)), "'", "''") & "' and type='Distribution'"

                                            rs5.Open(locsql, cn3, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                                            If rs5.RecordCount > 0 Then rs5.MoveFirst()
                                            ttlinvamt = ttlinvamt + Format(rs5.Fields("date").Value, "dd/MM/yy")

                                        ElseIf rsAdjust.Fields("totype").Value = "Distribution" Then
                                            inls = inls + "D" + LTrim(RTrim(rsAdjust.Fields("fromno").Value))
                                            If rs5.State = 1 Then rs5.Close()
                                            ' For a Distribution link, the date is the SALE
                                            ' invdate of that invoice number. Appending "" turns a
                                            ' null number into text before Replace.
                                            locsql = "SELECT SALE.* FROM SALE WHERE SALE.INVNO='" & Replace(rsAdjust.Fields("fromno").Value & "", "'", "''") & "'"

                                            rs5.Open(locsql, cn3, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                                            If rs5.RecordCount > 0 Then rs5.MoveFirst()
                                            ttlinvamt = ttlinvamt + Format(rs5.Fields("invdate").Value, "dd/MM/yy")
                                        Else
                                            ' Any other totype adds only the bare number, with no
                                            ' prefix and no date.
                                            inls = inls + LTrim(RTrim(rsAdjust.Fields("fromno").Value))
                                        End If
                                        If Len(LTrim(RTrim(invno))) > 0 Then
                                            invno = invno + ","
                                        End If
                                        invno = invno + Format(rsAdjust.Fields("amount").Value, "0.00")
                                    ElseIf rsAdjust.Fields("type").Value = 15 Then
                                        If Len(LTrim(RTrim(inls))) > 0 Then
                                            inls = inls + ","
                                        End If
                                        If Len(LTrim(RTrim(ttlinvamt))) > 0 Then
                                            ttlinvamt = ttlinvamt + ","
                                        End If
                                        If rsAdjust.Fields("totype").Value = "Opening" Then
                                            inls = inls + "O" + LTrim(RTrim(rsAdjust.Fields("tono").Value))
                                            fromtono = rsAdjust.Fields("tono").Value
                                            If rs5.State = 1 Then rs5.Close()
                                            locsql = "select openingbalance.* from openingbalance where no1='" & Replace(LTrim(RTrim(mno1)), "'", "''") & "' and type='Distribution'"

                                            rs5.Open(locsql, cn3, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                                            If rs5.RecordCount > 0 Then rs5.MoveFirst()
                                            ttlinvamt = ttlinvamt + Format(rs5.Fields("date").Value, "dd/MM/yy")
                                        ElseIf rsAdjust.Fields("totype").Value = "Distribution" Then
                                            inls = inls + "D" + LTrim(RTrim(rsAdjust.Fields("tono").Value))
                                            If rs5.State = 1 Then rs5.Close()
                                            locsql = "SELECT SALE.* FROM SALE WHERE SALE.INVNO='" & Replace(rsAdjust.Fields("tono").Value & "", "'", "''") & "'"

                                            rs5.Open(locsql, cn3, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                                            ' For type 15 Distribution links, a date is appended
                                            ' only when the sale row is found.
                                            If rs5.RecordCount > 0 Then
                                                ttlinvamt = ttlinvamt + Format(rs5.Fields("invdate").Value, "dd/MM/yy")
                                            End If
                                        Else
                                            inls = inls + LTrim(RTrim(rsAdjust.Fields("tono").Value))
                                        End If
                                        If Len(LTrim(RTrim(invno))) > 0 Then
                                            invno = invno + ","
                                        End If
                                        invno = invno + Format(rsAdjust.Fields("amount").Value, "0.00")
                                    End If
                                    rsAdjust.MoveNext()
                                Loop
                                ' The three lists fill the Agt. Inv., Inv. Date and Inv. Amt.
                                ' columns of the receipt row.
                                form.MSHFlexGrid1.set_TextMatrix(rws, 7, inls)
                                form.MSHFlexGrid1.set_TextMatrix(rws, 8, ttlinvamt)
                                form.MSHFlexGrid1.set_TextMatrix(rws, 9, invno)
                            End If
                            form.MSHFlexGrid1.set_TextMatrix(rws, 10, rs1.Fields("narration").Value)

                            If rs5.State = 1 Then rs5.Close()
                            ' The Bank Name column shows the party name of a line with the same
                            ' receipt number whose party has accounttype 17; if there are several,
                            ' the first row returned is used.
                            locsql = "select moneydetail.*,PARTY.PNAME from (moneydetail LEFT JOIN PARTY ON PARTY.PCODE=MONEYDETAIL.PCODE) where (mno ='" & Replace(LTrim(RTrim(mno1)), "'", "''") & "' and moneydetail.pcode in (select party.pcode from party where accounttype=17))"
                            rs5.Open(locsql, cn3, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                            If rs5.RecordCount > 0 Then
                                form.MSHFlexGrid1.set_TextMatrix(rws, 11, rs5.Fields("pname").Value)
                            End If
                            ' Each receipt row grows the grid by one, so rws always points at an
                            ' empty row.
                            rws = rws + 1
                            form.MSHFlexGrid1.Rows = form.MSHFlexGrid1.Rows + 1
                            rs1.MoveNext()
                        Loop
                    End If

                    ' A district total row is written only when the district had more than one
                    ' receipt. Str(Sr) keeps its leading space, e.g. "Total : 3".
                    If rs1.RecordCount > 1 Then
                        form.MSHFlexGrid1.Row = rws
                        form.MSHFlexGrid1.Col = 1
                        form.MSHFlexGrid1.CellFontBold = True
                        form.MSHFlexGrid1.set_TextMatrix(rws, 1, "Total :" + Str(Sr))
                        form.MSHFlexGrid1.Row = rws
                        form.MSHFlexGrid1.Col = 3
                        form.MSHFlexGrid1.CellFontBold = True
                        form.MSHFlexGrid1.set_TextMatrix(rws, 3, Format(TtlAmount, "#########0.00"))
                        form.MSHFlexGrid1.Row = rws
                        rws = rws + 1
                        form.MSHFlexGrid1.Rows = form.MSHFlexGrid1.Rows + 1
                    End If
                    ' The district's amount joins the area sum even when no total row was printed;
                    ' the count and amount are then reset for the next district.
                    dist_ttl = dist_ttl + TtlAmount
                    Sr = 0
                    TtlAmount = 0
                    rs2.MoveNext()

                Loop
                ' The yellow Area Total appears only when the area has more than one district. Col
                ' 3 is styled on the row still selected from column 1.
                If rs2.RecordCount > 1 Then
                    form.MSHFlexGrid1.set_TextMatrix(rws, 1, "Area Total")
                    form.MSHFlexGrid1.Row = rws
                    form.MSHFlexGrid1.Col = 1
                    form.MSHFlexGrid1.CellBackColor = Color.Yellow
                    form.MSHFlexGrid1.set_TextMatrix(rws, 3, Format(dist_ttl, "#########0.00"))
                    form.MSHFlexGrid1.Col = 3
                    form.MSHFlexGrid1.CellBackColor = Color.Yellow
                    rws = rws + 1
                    form.MSHFlexGrid1.Rows = form.MSHFlexGrid1.Rows + 1

                End If

                ' Area_ttl carries every area's sum into the grand total.
                Area_ttl = Area_ttl + dist_ttl
                dist_ttl = 0
            End If

            ' rs2 is closed on every pass so that it can be reopened for the next area.
            rs2.Close()

            rs15.MoveNext()
        Loop

        ' The Grand Total row is written only when more than one area was read.
        If rs15.RecordCount > 1 Then
            form.MSHFlexGrid1.set_TextMatrix(rws, 1, "Grand Total")
            form.MSHFlexGrid1.Row = rws
            form.MSHFlexGrid1.Col = 1
            form.MSHFlexGrid1.CellBackColor = Color.Yellow
            form.MSHFlexGrid1.CellFontBold = True
            form.MSHFlexGrid1.set_TextMatrix(rws, 3, Format(Area_ttl, "#########0.00"))
            form.MSHFlexGrid1.Row = rws
            form.MSHFlexGrid1.Col = 3
            form.MSHFlexGrid1.CellBackColor = Color.Yellow
            form.MSHFlexGrid1.CellFontBold = True
            rws = rws + 1
            form.MSHFlexGrid1.Rows = form.MSHFlexGrid1.Rows + 1

        End If
        ' Only the alias is cleared; the log and show/hide calls below still use myform.
        form = Nothing
        ' The log gets the form title and the first 200 characters of the heading.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)


        ' The form is shown or hidden again by the same letterformat rule used at the start.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        ' The connection is closed only if it is still open (State 1).
        If cn3.State = 1 Then cn3.Close()
        Resume Next

    End Sub
End Class
