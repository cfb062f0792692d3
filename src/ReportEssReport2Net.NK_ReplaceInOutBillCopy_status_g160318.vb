Imports ADODB
Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' Fills myform's MSHFlexGrid1 with replacement-in detail lines for the chosen parties and
    ''' status codes dated between cdt1 and cdt2. It adds a heading and subtotal per status block, a
    ''' heading and total per party when grp is True, and a grand total at the end, then sets the
    ''' form's captions and shows the form.
    ''' </summary>
    Public Sub NK_ReplaceInOutBillCopy_status_g160318(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal PartyCode As String, ByVal rptFrom As Integer, ByVal grp As Boolean, ByVal STATUSS As Object, ByVal LoginOperator As String)
        ' Under On Error Resume Next any failing statement is skipped and the next one runs, so
        ' errors never reach the caller and the grid can end up only partly filled.
        On Error Resume Next
        Dim RType As String
        Dim ss As New ADODB.Connection
        ' ss stays open for the whole method, runs the command below and is closed only at the
        ' very end.
        ss.Open(constring)

        Dim OLDSTATUS As String
        Dim oldparty As String
        Dim E As Object

        ' The grid is cleared first so nothing from an earlier report is left in it.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        With myform.MSHFlexGrid1
            .FixedRows = 0
            .Rows = 0
            .set_Cols(20)
            ' With grp the grid starts with header row 0 plus a blank row 1, so party blocks begin
            ' at row 2. Without grp, data begins at row 1. The starting cell chosen near the end
            ' follows the same split.
            If grp Then
                .Rows += 2
            Else
                .Rows += 1
            End If

            ' There are twenty columns, 0 to 19. Widths are in twips, alignment 1 is left-centre
            ' for text and alignment 7 is right-centre for the numeric columns.
            .set_TextMatrix(0, 0, "NO")
            .set_ColWidth(0, 1000)
            .set_ColAlignment(0, 1)

            .set_TextMatrix(0, 1, "DATE") 'date
            .set_ColWidth(1, 1100)
            .set_ColAlignment(1, 1)

            .set_TextMatrix(0, 2, "PNAME")
            .set_ColWidth(2, 3000)
            .set_ColAlignment(2, 1)

            .set_TextMatrix(0, 3, "CITY")
            .set_ColWidth(3, 1800)
            .set_ColAlignment(3, 1)

            .set_TextMatrix(0, 4, "PRODUCT") 'product
            .set_ColWidth(4, 3000)
            .set_ColAlignment(4, 1)

            .set_TextMatrix(0, 5, "COMPANY")
            .set_ColWidth(5, 2500)
            .set_ColAlignment(5, 1)

            .set_TextMatrix(0, 6, "BATCH")
            .set_ColWidth(6, 1000)
            .set_ColAlignment(6, 1)

            .set_TextMatrix(0, 7, "SCHEME")
            .set_ColWidth(7, 1000)
            .set_ColAlignment(7, 1)

            ' Columns 8 to 18 receive the detail figures and every subtotal and grand total
            ' figure. Inserting a column here means moving every set_TextMatrix index that
            ' follows.
            .set_TextMatrix(0, 8, "QTY")
            .set_ColWidth(8, 1200)
            .set_ColAlignment(8, 7)

            .set_TextMatrix(0, 9, "FREE")
            .set_ColWidth(9, 1200)
            .set_ColAlignment(9, 7)

            .set_TextMatrix(0, 10, "TOT QTY")
            .set_ColWidth(10, 1200)
            .set_ColAlignment(10, 7)

            .set_TextMatrix(0, 11, "MRP")
            .set_ColWidth(11, 1200)
            .set_ColAlignment(11, 7)

            .set_TextMatrix(0, 12, "MRP VALUE") 'mrp value
            .set_ColWidth(12, 1200)
            .set_ColAlignment(12, 7)

            .set_TextMatrix(0, 13, "RATE")
            .set_ColWidth(13, 1200)
            .set_ColAlignment(13, 7)

            .set_TextMatrix(0, 14, "DIS%")
            .set_ColWidth(14, 1000)
            .set_ColAlignment(14, 7)


            .set_TextMatrix(0, 15, "DIS AMT")
            .set_ColWidth(15, 1200)
            .set_ColAlignment(15, 7)

            .set_TextMatrix(0, 16, "TAX")
            .set_ColWidth(16, 1000)
            .set_ColAlignment(16, 1)

            .set_TextMatrix(0, 17, "TAX AMT")
            .set_ColWidth(17, 1200)
            .set_ColAlignment(17, 7)

            .set_TextMatrix(0, 18, "TOTAL AMT")
            .set_ColWidth(18, 1500)
            .set_ColAlignment(18, 7)

            .set_TextMatrix(0, 19, "STATUS")
            .set_ColWidth(19, 1200)
            .set_ColAlignment(19, 1)

            Dim partyValues As System.Collections.Generic.List(Of Object)
            ' PartyCodeValues turns PartyCode into bind values. The Count of that list sets how
            ' many markers partyIn holds, so the values and the markers always match in number.
            partyValues = PartyCodeValues(PartyCode)
            Dim statusValues As System.Collections.Generic.List(Of Object)
            ' STATUSS goes through the same helper and supplies the values for the status IN list.
            statusValues = PartyCodeValues(STATUSS)
            ' One "?" per value, e.g. three values give "?,?,?".
            Dim partyIn As String = String.Join(",", System.Linq.Enumerable.Repeat("?", partyValues.Count))
            Dim statusIn As String = String.Join(",", System.Linq.Enumerable.Repeat("?", statusValues.Count))

            ' The right outer joins keep every replaceindetail row even when its product is
            ' missing, and every replacein bill even when it has no detail rows. Product and
            ' company names come from product and from a second join of party aliased Company.
            ' BETWEEN on creditdate includes both end dates.
            Dim sql As String = "SELECT 'Replacement IN' as TblType,replacein.creditno , replacein.creditdate, party.pname, party.city, " & _
                     " [product].[pname] AS ProductName, [Company].[pname] AS CompanyName, " & _
                     " replaceindetail.batchno, replaceindetail.scheme, replaceindetail.quantity, replaceindetail.quantityfree, " & _
                     " replaceindetail.mrp, replaceindetail.rate1 as netrate, replaceindetail.discountper , replaceindetail.discount, " & _
                     " replaceindetail.taxtype, replaceindetail.taxamount,replaceindetail.[STATUS], replaceindetail.amount" & _
                     " FROM (((product LEFT OUTER JOIN party Company ON [product].[company] = [Company].[pcode]) RIGHT OUTER JOIN replaceindetail" & _
                     " ON [product].[pno1] = replaceindetail.pno1) RIGHT OUTER JOIN (replacein LEFT OUTER JOIN party ON replacein.pcode = party.pcode)" & _
                     " ON replaceindetail.creditno = replacein.creditno) where replacein.creditdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and replacein.pcode in (" & partyIn & ") AND replaceindetail.[STATUS] IN(" & statusIn & ")"

            ' The loop below finds group breaks only by comparing each row with the one before it,
            ' so it depends on this order. It sorts by party then status when grp is True, by
            ' status alone otherwise, then by date and bill number inside each block. Another
            ' ORDER BY would split blocks and repeat headings.
            Dim grouping As String
            If grp Then
                grouping = " order by pname,STATUS,creditdate,creditno"
            Else
                grouping = " order by STATUS,creditdate,creditno"
            End If


            Dim s1 As String
            ' The outer SELECT wraps the query as a derived table, fixes the column set and
            ' applies the chosen ORDER BY. tbltype is fetched but never written to the grid.
            s1 = "Select tbltype,creditno, creditdate,pname,city,productname,companyname,batchno,scheme,quantity, quantityfree,mrp,netrate,discountper,discount,taxtype,taxamount,amount,STATUS from( " & sql & " ) " & grouping


            Dim cmd As New ADODB.Command
            cmd.ActiveConnection = ss
            ' adCmdText makes ADO send s1 as SQL text, with its "?" markers filled from the
            ' appended parameters.
            cmd.CommandType = ADODB.CommandTypeEnum.adCmdText
            cmd.CommandText = s1
            ' Jet binds "?" markers by position: the party values first, then the status values.
            AppendPartyParams(cmd, partyValues)
            AppendPartyParams(cmd, statusValues)

            Dim Rs As New Recordset

            ' A static cursor lets RecordCount give the real number of rows, which the next test
            ' relies on. When there are no rows, the grid keeps only its header rows. The
            ' connection argument is left missing because cmd already carries ss.
            Rs.Open(cmd, Type.Missing, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If Rs.RecordCount > 0 Then

                Dim intRows As Integer
                Dim recno As Integer = 0
                Dim lngRecNo As Long = 0
                Dim maincnt As Integer = 0
                Dim pname As String = ""
                ' The TOT sums run over the whole report for the grand total row. TOTAMOUNT holds
                ' the sum of column 10, the total quantity, not a money amount.
                Dim TOTQUANTITY, TOTFREEQUANTITY, TOTAMOUNT, TOTMRPVALUE, TOTDISAMT, TOTTAXAMT, TOTAMT As Double
                Dim nowdate As String = ""
                Dim ODESC As String = ""
                Dim iREC, jrec As Integer


                'ONLY FOR STATUS
                Dim TRANTOTQUANTITY, TRANTOTFREEQUANTITY, TRANTOTAMOUNT, TRANTOTMRPVALUE, TRANTOTDISAMOUNT, TRANTOTTAXAMOUNT, TRANTOTNETAMOUNT As Double
                ' The PTRAN sums cover the current party and are reset at each party heading. The
                ' TRAN sums cover the current status block and are reset at every status break.
                Dim PTRANTOTQUANTITY, PTRANTOTFREEQUANTITY, PTRANTOTAMOUNT, PTRANTOTMRPVALUE, PTRANTOTDISAMOUNT, PTRANTOTTAXAMOUNT, PTRANTOTNETAMOUNT As Double
                Dim GRNDTRANTOTQUANTITY, GRNDTRANTOTFREEQUANTITY, GRNDTRANTOTAMOUNT, GRNDTRANTOTMRPVALUE, GRNDTRANTOTDISAMOUNT, GRNDTRANTOTTAXAMOUNT, GRNDTRANTOTNETAMOUNT As Double
                ' oldinv holds the previous bill number, and 0 means no bill has been seen yet in
                ' the current block.
                Dim oldinv As Long
                ' CNT counts bills for the "Grand Total:" label.
                Dim CNT As Long


                ' CNT1 counts bills in the current status block and CNT2 counts bills in the
                ' current party. CNT3 counts the status blocks within the current party.
                Dim CNT1, CNT2 As Long
                Dim CNT3 As Integer

                oldparty = ""
                jrec = 0

                ' Each pass may first close the previous status block and party, then add a party
                ' heading and a status heading, and always ends with one detail row, in that
                ' order.
                Do While Not Rs.EOF

                    'only for status

                    If grp Then
                        ' A new party starts on the first row and whenever pname differs from the
                        ' last one. The previous party's open totals are written before its state
                        ' is reset.
                        If oldparty = "" Or oldparty <> Rs.Fields("pname").Value Then
                            ' The empty branch is the first party, which has nothing before it to
                            ' close.
                            If oldparty = "" Then
                            Else
                                If OLDSTATUS = "" Then
                                Else

                                    ' A status subtotal is written only when its block held more
                                    ' than one bill. For example, bills 101 and 102 under code E
                                    ' give "E Total: 2", while a block with a single bill gets no
                                    ' subtotal row.
                                    If CNT1 > 1 Then

                                        .Rows += 1
                                        intRows = .Rows - 1


                                        If grp Then
                                            .set_TextMatrix(intRows, 4, OLDSTATUS & " Total: " & CNT1)
                                        Else
                                            .set_TextMatrix(intRows, 2, OLDSTATUS & " Total: " & CNT1)
                                        End If
                                        .set_TextMatrix(intRows, 8, CStr(TRANTOTQUANTITY)) 'ORDQTY
                                        .set_TextMatrix(intRows, 9, CStr(TRANTOTFREEQUANTITY)) 'ORDFREEQTY
                                        .set_TextMatrix(intRows, 10, CStr(TRANTOTAMOUNT)) 'TOTQTY
                                        .set_TextMatrix(intRows, 12, Format(TRANTOTMRPVALUE, "#0.00")) 'MRPVALUE
                                        .set_TextMatrix(intRows, 15, Format(TRANTOTDISAMOUNT, "#0.00")) 'DISAMT
                                        .set_TextMatrix(intRows, 17, Format(TRANTOTTAXAMOUNT, "#0.00")) 'TAXAMT
                                        .set_TextMatrix(intRows, 18, Format(TRANTOTNETAMOUNT, "#0.00")) 'NETAMT

                                        ' Cell font properties act on the current cell, so Col and
                                        ' Row step across every column to make the whole subtotal
                                        ' row italic.
                                        For iREC = 0 To .get_Cols() - 1
                                            .Col = iREC
                                            .Row = intRows
                                            .CellFontItalic = True
                                        Next

                                    End If
                                    CNT1 = 0
                                End If
                                ' A party total appears only when the party has more than one bill
                                ' and more than one status block. With a single block, its status
                                ' subtotal already holds the same figures, because the party sums
                                ' and the status sums started on the same row.
                                If CNT2 > 1 Then
                                    If CNT3 > 1 Then
                                        .Rows += 1
                                        intRows = .Rows - 1

                                        .set_TextMatrix(intRows, 4, "Party Total: " & CNT2)

                                        .set_TextMatrix(intRows, 8, CStr(PTRANTOTQUANTITY)) 'ORDQTY
                                        .set_TextMatrix(intRows, 9, CStr(PTRANTOTFREEQUANTITY)) 'ORDFREEQTY
                                        .set_TextMatrix(intRows, 10, CStr(PTRANTOTAMOUNT)) 'TOTQTY
                                        .set_TextMatrix(intRows, 12, Format(PTRANTOTMRPVALUE, "#0.00")) 'MRPVALUE
                                        .set_TextMatrix(intRows, 15, Format(PTRANTOTDISAMOUNT, "#0.00")) 'DISAMT
                                        .set_TextMatrix(intRows, 17, Format(PTRANTOTTAXAMOUNT, "#0.00")) 'TAXAMT
                                        .set_TextMatrix(intRows, 18, Format(PTRANTOTNETAMOUNT, "#0.00")) 'NETAMT

                                        For iREC = 0 To .get_Cols() - 1
                                            .Col = iREC
                                            .Row = intRows
                                            .CellFontItalic = True
                                        Next

                                    End If
                                End If
                            End If
                            ' The party heading row puts the party name in column 4 and makes only
                            ' that cell yellow and bold.
                            .Rows += 1
                            .set_TextMatrix(.Rows - 1, 4, Rs.Fields("pname").Value)
                            oldparty = Rs.Fields("pname").Value

                            .Col = 4
                            .Row = .Rows - 1
                            .CellBackColor = Color.Yellow
                            .CellFontBold = True
                            jrec = 0
                            maincnt += 1

                            'only for status

                            PTRANTOTQUANTITY = 0
                            PTRANTOTFREEQUANTITY = 0
                            PTRANTOTMRPVALUE = 0
                            PTRANTOTAMOUNT = 0
                            PTRANTOTDISAMOUNT = 0
                            PTRANTOTTAXAMOUNT = 0
                            PTRANTOTNETAMOUNT = 0

                            ' The status sums reset here as well, since a new party always opens a
                            ' new status block.
                            TRANTOTQUANTITY = 0
                            TRANTOTFREEQUANTITY = 0
                            TRANTOTMRPVALUE = 0
                            TRANTOTAMOUNT = 0
                            TRANTOTDISAMOUNT = 0
                            TRANTOTTAXAMOUNT = 0
                            TRANTOTNETAMOUNT = 0

                            recno = 0
                            ' OLDSTATUS is cleared so the party's first row always opens a status
                            ' heading, even when its code matches the last code of the previous
                            ' party.
                            OLDSTATUS = ""
                            CNT3 = 0
                            oldinv = 0
                            nowdate = ""
                            pname = ""
                            ODESC = ""
                            ' CNT2 and CNT3 restart for the new party.
                            CNT2 = 0
                        End If

                        ' This check runs before OLDSTATUS is updated below, so it counts every
                        ' status change inside the party. After the reset above, the party's first
                        ' row always counts. For example, a party with E rows then B rows ends
                        ' with CNT3 = 2.
                        If oldparty = Rs.Fields("pname").Value Then
                            If OLDSTATUS <> Rs.Fields("STATUS").Value Then
                                CNT3 = CNT3 + 1
                            End If
                        End If
                    End If

                    'only for status
                    If OLDSTATUS = "" Or OLDSTATUS <> Rs.Fields("STATUS").Value Then
                        If OLDSTATUS = "" Then
                        Else
                            ' The same rule as in the party branch applies: the subtotal is
                            ' written only when the block held more than one bill.
                            If CNT1 > 1 Then

                                .Rows += 1
                                intRows = .Rows - 1

                                ' With grp, labels go in column 4 because columns 2 and 3 are
                                ' hidden at the end. Otherwise they go in column 2.
                                If grp Then
                                    .set_TextMatrix(intRows, 4, OLDSTATUS & " Total: " & CNT1)

                                Else
                                    .set_TextMatrix(intRows, 2, OLDSTATUS & " Total: " & CNT1)

                                End If
                                .set_TextMatrix(intRows, 8, CStr(TRANTOTQUANTITY)) 'ORDQTY
                                .set_TextMatrix(intRows, 9, CStr(TRANTOTFREEQUANTITY)) 'ORDFREEQTY
                                .set_TextMatrix(intRows, 10, CStr(TRANTOTAMOUNT)) 'TOTQTY
                                .set_TextMatrix(intRows, 12, Format(TRANTOTMRPVALUE, "#0.00")) 'MRPVALUE
                                .set_TextMatrix(intRows, 15, Format(TRANTOTDISAMOUNT, "#0.00")) 'DISAMT
                                .set_TextMatrix(intRows, 17, Format(TRANTOTTAXAMOUNT, "#0.00")) 'TAXAMT
                                .set_TextMatrix(intRows, 18, Format(TRANTOTNETAMOUNT, "#0.00")) 'NETAMT

                                For iREC = 0 To .get_Cols() - 1
                                    .Col = iREC
                                    .Row = intRows
                                    .CellFontItalic = True
                                Next

                            End If
                            CNT1 = 0
                        End If
                        If OLDSTATUS <> Rs.Fields("STATUS").Value Then
                            .Rows += 1
                            intRows = 0
                            intRows = .Rows - 1
                            ' The heading shows a label for the status code. B, E and P have their
                            ' own branches, and any other code falls to the Else label.
                            If Rs.Fields("STATUS").Value = "B" Then
                                E = "BREAKAGE"
                            ElseIf Rs.Fields("STATUS").Value = "E" Then
                                E = "EXPIRY"
                            ElseIf Rs.Fields("STATUS").Value = "P" Then
                                E = "PRICE DIFF"
                            Else
                                E = "PRICE DIFF"
                            End If
                            If grp Then
                                .set_TextMatrix(intRows, 4, E)
                                .Col = 4
                            Else
                                .set_TextMatrix(intRows, 2, E)
                                .Col = 2
                            End If
                            .Row = intRows
                            .CellFontBold = True
                            .CellFontItalic = True
                        End If
                        ' OLDSTATUS stores the raw code, so the later "Total:" labels show the
                        ' code rather than the label.
                        OLDSTATUS = Rs.Fields("STATUS").Value

                        ' The status sums and the per-bill memory reset here. The first detail
                        ' line of the new block then shows its bill number, date, party and city
                        ' again, even when the bill carried over from the block before.
                        TRANTOTQUANTITY = 0
                        TRANTOTFREEQUANTITY = 0
                        TRANTOTMRPVALUE = 0
                        TRANTOTAMOUNT = 0
                        TRANTOTDISAMOUNT = 0
                        TRANTOTTAXAMOUNT = 0
                        TRANTOTNETAMOUNT = 0

                        recno = 0
                        oldinv = 0
                        nowdate = ""
                        pname = ""
                        ODESC = ""
                    End If

                    ' Every record gets its own detail row, below any heading rows added above.
                    .Rows += 1
                    intRows = 0
                    intRows = .Rows - 1

                    ' The bill number is written only on the first line of each bill, and the
                    ' three bill counters rise once per bill. Because oldinv is cleared at every
                    ' status break, a bill with both E and B lines is counted in each block, so
                    ' CNT rises by 2 for that bill.
                    If oldinv = 0 Or oldinv <> Rs.Fields("creditno").Value Then
                        .set_TextMatrix(intRows, 0, Rs.Fields("creditno").Value)
                        oldinv = Rs.Fields("creditno").Value
                        nowdate = ""
                        pname = ""
                        ODESC = ""
                        CNT += 1
                        CNT1 += 1
                        CNT2 += 1
                    End If
                    ' The date is compared as its dd/MM/yy text and is cleared for each new bill,
                    ' so it appears on each bill's first line and again only if it changes within
                    ' the bill.
                    If nowdate = "" Or nowdate <> Format(Rs.Fields("creditdate").Value, "dd/MM/yy") Then
                        .set_TextMatrix(intRows, 1, Format(Rs.Fields("creditdate").Value, "dd/MM/yy"))
                        nowdate = Format(Rs.Fields("creditdate").Value, "dd/MM/yy")
                    End If

                    ' The party name is written only when it changes within a bill, and it is
                    ' always written on the bill's first line.
                    If pname = "" Or pname <> Rs.Fields("pname").Value Then

                        .set_TextMatrix(intRows, 2, Rs.Fields("pname").Value)
                        pname = Rs.Fields("pname").Value
                    End If
                    ' A null city is treated as an empty string, both for the comparison and for
                    ' the cell text.
                    If ODESC = "" Or ODESC <> IIf(IsDBNull(Rs.Fields("city").Value), "", Rs.Fields("city").Value) Then

                        .set_TextMatrix(intRows, 3, IIf(IsDBNull(Rs.Fields("city").Value), "", Rs.Fields("city").Value))
                        ODESC = IIf(IsDBNull(Rs.Fields("city").Value), "", Rs.Fields("city").Value)
                    End If
                    .set_TextMatrix(intRows, 4, Rs.Fields("productname").Value)

                    .set_TextMatrix(intRows, 5, Rs.Fields("companyname").Value)
                    .set_TextMatrix(intRows, 6, IIf(IsDBNull(Rs.Fields("batchno").Value), "", Rs.Fields("batchno").Value))
                    .set_TextMatrix(intRows, 7, IIf(IsDBNull(Rs.Fields("scheme").Value), "", Rs.Fields("scheme").Value))

                    ' A whole quantity is written as it is, and a fractional one is written with
                    ' up to four decimals. CInt rounds, so 2.5 gives 2, which differs from 2.5,
                    ' and the cell shows "2.5". A quantity of 3 stays "3".
                    If CInt(Rs.Fields("quantity").Value) <> CDbl(Rs.Fields("quantity").Value) Then
                        .set_TextMatrix(intRows, 8, Format(Rs.Fields("quantity").Value, "#0.0###"))
                    Else
                        .set_TextMatrix(intRows, 8, Rs.Fields("quantity").Value)
                    End If

                    ' Each row's quantity is added to the party sum, the grand sum and the status
                    ' sum together.
                    PTRANTOTQUANTITY += Rs.Fields("quantity").Value
                    TOTQUANTITY += Rs.Fields("quantity").Value
                    TRANTOTQUANTITY += Rs.Fields("quantity").Value

                    If CInt(Rs.Fields("quantityfree").Value) <> CDbl(Rs.Fields("quantityfree").Value) Then
                        .set_TextMatrix(intRows, 9, Format(Rs.Fields("quantityfree").Value, "#0.0###"))
                    Else
                        .set_TextMatrix(intRows, 9, Rs.Fields("quantityfree").Value)
                    End If
                    PTRANTOTFREEQUANTITY += Rs.Fields("quantityfree").Value
                    TOTFREEQUANTITY += Rs.Fields("quantityfree").Value
                    TRANTOTFREEQUANTITY += Rs.Fields("quantityfree").Value
                    ' Column 10 adds the free quantity to the quantity, with a null free quantity
                    ' counting as 0. For example, 10 plus 2 gives 12, and a fractional result is
                    ' reformatted just below.
                    .set_TextMatrix(intRows, 10, Rs.Fields("quantity").Value + IIf(IsDBNull(Rs.Fields("quantityfree").Value) = True, 0, Rs.Fields("quantityfree").Value))
                    If CInt(Val(.get_TextMatrix(intRows, 10))) <> Val(.get_TextMatrix(intRows, 10)) Then
                        .set_TextMatrix(intRows, 10, Format(Val(.get_TextMatrix(intRows, 10)), "#0.0###"))
                    End If

                    ' The three total-quantity sums add back, through Val, the text just written
                    ' to column 10 rather than the field values.
                    PTRANTOTAMOUNT = (PTRANTOTAMOUNT + Val(.get_TextMatrix(intRows, 10)))
                    TOTAMOUNT = (TOTAMOUNT + Val(.get_TextMatrix(intRows, 10)))
                    TRANTOTAMOUNT = (TRANTOTAMOUNT + Val(.get_TextMatrix(intRows, 10)))

                    .set_TextMatrix(intRows, 11, Format(Rs.Fields("mrp").Value, "#0.00"))
                    ' The MRP value is (quantity + free) × mrp with two decimals. For example, 2 +
                    ' 1 at 12.5 gives "37.50".
                    .set_TextMatrix(intRows, 12, Format((Rs.Fields("quantity").Value + IIf(IsDBNull(Rs.Fields("quantityfree").Value) = True, 0, Rs.Fields("quantityfree").Value)) * Rs.Fields("mrp").Value, "#0.00"))

                    ' The money sums add Val of the two-decimal text, so each row is rounded
                    ' before it is summed.
                    PTRANTOTMRPVALUE = (PTRANTOTMRPVALUE + Val(.get_TextMatrix(intRows, 12)))
                    TOTMRPVALUE = (TOTMRPVALUE + Val(.get_TextMatrix(intRows, 12)))
                    TRANTOTMRPVALUE = (TRANTOTMRPVALUE + Val(.get_TextMatrix(intRows, 12)))

                    .set_TextMatrix(intRows, 13, Format(Rs.Fields("netrate").Value, "#0.00"))

                    ' The discount percent is shown as stored, with null shown as blank.
                    .set_TextMatrix(intRows, 14, IIf(IsDBNull(Rs.Fields("discountper").Value), "", Rs.Fields("discountper").Value))
                    .set_TextMatrix(intRows, 15, Format(Rs.Fields("discount").Value, "#0.00"))

                    PTRANTOTDISAMOUNT = (PTRANTOTDISAMOUNT + Val(.get_TextMatrix(intRows, 15)))
                    TOTDISAMT = (TOTDISAMT + Val(.get_TextMatrix(intRows, 15)))
                    TRANTOTDISAMOUNT = (TRANTOTDISAMOUNT + Val(.get_TextMatrix(intRows, 15)))

                    .set_TextMatrix(intRows, 16, IIf(IsDBNull(Rs.Fields("taxtype").Value), "", Rs.Fields("taxtype").Value))
                    .set_TextMatrix(intRows, 17, Format(Rs.Fields("taxamount").Value, "#0.00"))

                    PTRANTOTTAXAMOUNT = (PTRANTOTTAXAMOUNT + Val(.get_TextMatrix(intRows, 17)))
                    TOTTAXAMT = (TOTTAXAMT + Val(.get_TextMatrix(intRows, 17)))
                    TRANTOTTAXAMOUNT = (TRANTOTTAXAMOUNT + Val(.get_TextMatrix(intRows, 17)))

                    ' The net amount comes straight from the amount field and feeds the three
                    ' NETAMT sums.
                    .set_TextMatrix(intRows, 18, Format(Rs.Fields("amount").Value, "#0.00"))
                    PTRANTOTNETAMOUNT = (PTRANTOTNETAMOUNT + Val(.get_TextMatrix(intRows, 18)))
                    TOTAMT = (TOTAMT + Val(.get_TextMatrix(intRows, 18)))
                    TRANTOTNETAMOUNT = (TRANTOTNETAMOUNT + Val(.get_TextMatrix(intRows, 18)))

                    ' Column 19 uses the same code-to-label mapping as the status heading.
                    If Rs.Fields("STATUS").Value = "B" Then
                        E = "BREAKAGE"
                    ElseIf Rs.Fields("STATUS").Value = "E" Then
                        E = "EXPIRY"
                    ElseIf Rs.Fields("STATUS").Value = "P" Then
                        E = "PRICE DIFF"
                    Else
                        E = "PRICE DIFF"
                    End If
                    .set_TextMatrix(intRows, 19, E)

                    ' jrec and recno count rows within the current block. lngRecNo counts every
                    ' detail row and later decides whether the non-grouped grand total is written.
                    jrec = jrec + 1
                    lngRecNo += 1
                    recno += 1

                    Rs.MoveNext()
                Loop


                'ONLY FOR STATUS IF STATUS ORDER
                If CNT1 > 1 Then
                    .Rows += 1
                    intRows = .Rows - 1

                    If grp Then
                        .set_TextMatrix(intRows, 4, OLDSTATUS & " Total: " & CNT1)
                    Else
                        .set_TextMatrix(intRows, 2, OLDSTATUS & " Total: " & CNT1)
                    End If
                    .set_TextMatrix(intRows, 8, TRANTOTQUANTITY) 'ORDQTY
                    .set_TextMatrix(intRows, 9, TRANTOTFREEQUANTITY) 'ORDFREEQTY
                    .set_TextMatrix(intRows, 10, TRANTOTAMOUNT) 'TOTQTY
                    .set_TextMatrix(intRows, 12, Format(TRANTOTMRPVALUE, "#0.00")) 'MRPVALUE
                    .set_TextMatrix(intRows, 15, Format(TRANTOTDISAMOUNT, "#0.00")) 'DISAMT
                    .set_TextMatrix(intRows, 17, Format(TRANTOTTAXAMOUNT, "#0.00")) 'TAXAMT
                    .set_TextMatrix(intRows, 18, Format(TRANTOTNETAMOUNT, "#0.00")) 'NETAMT

                    For iREC = 0 To .get_Cols() - 1
                        .Col = iREC
                        .Row = intRows
                        .CellFontItalic = True
                    Next

                End If


                ' The last party's total is likewise written after the loop, only in grp mode and
                ' only under the same two conditions.
                If grp Then
                    If CNT2 > 1 Then
                        If CNT3 > 1 Then
                            .Rows += 1
                            intRows = .Rows - 1

                            .set_TextMatrix(intRows, 4, "Party Total: " & CNT2)

                            .set_TextMatrix(intRows, 8, PTRANTOTQUANTITY) 'ORDQTY
                            .set_TextMatrix(intRows, 9, PTRANTOTFREEQUANTITY) 'ORDFREEQTY
                            .set_TextMatrix(intRows, 10, PTRANTOTAMOUNT) 'TOTQTY
                            .set_TextMatrix(intRows, 12, Format(PTRANTOTMRPVALUE, "#0.00")) 'MRPVALUE
                            .set_TextMatrix(intRows, 15, Format(PTRANTOTDISAMOUNT, "#0.00")) 'DISAMT
                            .set_TextMatrix(intRows, 17, Format(PTRANTOTTAXAMOUNT, "#0.00")) 'TAXAMT
                            .set_TextMatrix(intRows, 18, Format(PTRANTOTNETAMOUNT, "#0.00")) 'NETAMT
                            For iREC = 0 To .get_Cols() - 1
                                .Col = iREC
                                .Row = intRows
                                .CellFontItalic = True
                            Next

                        End If
                    End If

                    If CNT > 0 Then
                        ' Adding three rows and writing at .Rows - 2 leaves one blank row before
                        ' and after the grand total. For example, 40 rows become 43 and the total
                        ' goes in row 41.
                        .Rows += 3
                        intRows = .Rows - 2

                        .set_TextMatrix(intRows, 4, "Grand Total: " & CNT)
                        .set_TextMatrix(intRows, 8, TOTQUANTITY) 'ORDQTY
                        .set_TextMatrix(intRows, 9, TOTFREEQUANTITY) 'ORDFREEQTY
                        .set_TextMatrix(intRows, 10, TOTAMOUNT) 'TOTQTY
                        .set_TextMatrix(intRows, 12, Format(TOTMRPVALUE, "#0.00")) 'MRPVALUE
                        .set_TextMatrix(intRows, 15, Format(TOTDISAMT, "#0.00")) 'DISAMT
                        .set_TextMatrix(intRows, 17, Format(TOTTAXAMT, "#0.00")) 'TAXAMT
                        .set_TextMatrix(intRows, 18, Format(TOTAMT, "#0.00")) 'NETAMT

                        ' Only the label cell and the seven figure cells turn yellow and bold,
                        ' each reached by moving Col along row intRows.
                        .Row = intRows
                        .Col = 4
                        .CellBackColor = Color.Yellow
                        .CellFontBold = True

                        .Col = 8
                        .CellBackColor = Color.Yellow
                        .CellFontBold = True

                        .Col = 9
                        .CellBackColor = Color.Yellow
                        .CellFontBold = True

                        .Col = 10
                        .CellBackColor = Color.Yellow
                        .CellFontBold = True

                        .Col = 12
                        .CellBackColor = Color.Yellow
                        .CellFontBold = True

                        .Col = 15
                        .CellBackColor = Color.Yellow
                        .CellFontBold = True

                        .Col = 17
                        .CellBackColor = Color.Yellow
                        .CellFontBold = True

                        .Col = 18
                        .CellBackColor = Color.Yellow
                        .CellFontBold = True
                    End If

                    ' In grp mode the PNAME and CITY columns are hidden by a width of 0, because
                    ' the party name already sits in its heading. The cells keep their text.
                    .set_ColWidth(2, 0)
                    .set_ColWidth(3, 0)
                Else
                    ' Without grouping, the grand total depends on lngRecNo instead of CNT, and
                    ' its label goes in column 2.
                    If lngRecNo > 0 Then
                        .Rows += 3
                        intRows = .Rows - 2

                        .set_TextMatrix(intRows, 2, "Grand Total: " & CNT)
                        .set_TextMatrix(intRows, 8, TOTQUANTITY) 'ORDQTY
                        .set_TextMatrix(intRows, 9, TOTFREEQUANTITY) 'ORDFREEQTY
                        .set_TextMatrix(intRows, 10, TOTAMOUNT) 'TOTQTY
                        .set_TextMatrix(intRows, 12, Format(TOTMRPVALUE, "#0.00")) 'MRPVALUE
                        .set_TextMatrix(intRows, 15, Format(TOTDISAMT, "#0.00")) 'DISAMT
                        .set_TextMatrix(intRows, 17, Format(TOTTAXAMT, "#0.00")) 'TAXAMT
                        .set_TextMatrix(intRows, 18, Format(TOTAMT, "#0.00")) 'NETAMT

                        .Row = intRows
                        .Col = 2
                        .CellBackColor = Color.Yellow
                        .CellFontBold = True

                        .Col = 8
                        .CellBackColor = Color.Yellow
                        .CellFontBold = True

                        .Col = 9
                        .CellBackColor = Color.Yellow
                        .CellFontBold = True

                        .Col = 10
                        .CellBackColor = Color.Yellow
                        .CellFontBold = True

                        .Col = 12
                        .CellBackColor = Color.Yellow
                        .CellFontBold = True

                        .Col = 15
                        .CellBackColor = Color.Yellow
                        .CellFontBold = True

                        .Col = 17
                        .CellBackColor = Color.Yellow
                        .CellFontBold = True

                        .Col = 18
                        .CellBackColor = Color.Yellow
                        .CellFontBold = True
                    End If
                End If

            End If
            ' Rs is closed whether or not it returned rows.
            Rs.Close()

            .FixedCols = 0
            ' Only row 0 stays fixed. The starting cell is row 2, column 4 (the first party
            ' heading) with grp, and row 1, column 0 otherwise.
            .FixedRows = 1
            If grp Then
                .Col = 4
                .Row = 2
            Else
                .Col = 0
                .Row = 1
            End If

        End With


        RType = "Replacement In"
        With myform
            ' Both captions use dd/MM/yy for the period, built from cdt1 and cdt2 rather than from
            ' the p_Dt strings.
            .Label3.Text = RType & " Bill Copy Register From: " & Format(cdt1, "dd/MM/yy") & " To: " & Format(cdt2, "dd/MM/yy")
            .Text = RType & " Bill Copy Register"
            ' Show runs only after the grid is complete, so the form opens with the finished
            ' report.
            .Show()
        End With

        ' State 1 is adStateOpen, so the connection is closed only if it actually opened.
        If ss.State = 1 Then ss.Close()

    End Sub
End Class
