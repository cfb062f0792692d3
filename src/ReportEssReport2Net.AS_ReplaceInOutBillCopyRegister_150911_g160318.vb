Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' Fills myform's MSHFlexGrid1 with one row per detail line of each replacement bill dated cdt1
    ''' to cdt2 for the parties in PartyCode, then shows the form. rptFrom picks the bills: 1 means
    ''' in only, 2 means out only, and any other value means both. grp groups the rows under party
    ''' headings. Besides detail rows, the grid can hold heading rows, subtotal rows per bill type,
    ''' party totals and a grand total, all built in one pass over the sorted records.
    ''' </summary>
    Public Sub AS_ReplaceInOutBillCopyRegister_150911_g160318(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal PartyCode As String, ByVal rptFrom As Integer, ByVal grp As Boolean, ByVal LoginOperator As String)
        ' With this in effect, a statement that raises an error is passed over and the next one
        ' runs, so the grid can end up partly built instead of the routine stopping.
        On Error Resume Next
        Dim cn As New ADODB.Connection
        Dim dbSql1 As String = ""
        Dim dbSql2 As String = ""
        Dim dbSql3 As String = ""
        Dim tmpStr1 As String = ""

        cn.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        Dim Mtitle As String
        With myform.MSHFlexGrid1
            ' Clearing rows and fixed rows first lets the 19 columns (0 to 18) be set up on an
            ' empty grid.
            .FixedRows = 0
            .Rows = 0
            .Cols = 19
            If grp = True Then
                .Rows = .Rows + 2
            Else
                .Rows = .Rows + 1
            End If

            ' Row 0 is the header. Widths are in twips. Alignment 1 is left-centre and is used for
            ' the text columns 0 to 7.
            .TextMatrix(0, 0) = "NO"
            .ColWidth(0) = 1000
            .ColAlignment(0) = 1
            .TextMatrix(0, 1) = "DATE"
            .ColWidth(1) = 1100
            .ColAlignment(1) = 1
            .TextMatrix(0, 2) = "PNAME"
            .ColWidth(2) = 3000
            .ColAlignment(2) = 1
            .TextMatrix(0, 3) = "CITY"
            .ColWidth(3) = 1800
            .ColAlignment(3) = 1

            .TextMatrix(0, 4) = "PRODUCT"
            .ColWidth(4) = 3000
            .ColAlignment(4) = 1
            .TextMatrix(0, 5) = "COMPANY"
            .ColWidth(5) = 2500
            .ColAlignment(5) = 1
            .TextMatrix(0, 6) = "BATCH"
            .ColWidth(6) = 1000
            .ColAlignment(6) = 1
            .TextMatrix(0, 7) = "SCHEME"
            .ColWidth(7) = 1000
            .ColAlignment(7) = 1


            ' Alignment 7 is right-centre, so the numeric columns line up. TAX (column 16) stays
            ' left because it holds the tax type field, not an amount.
            .TextMatrix(0, 8) = "QTY"
            .ColWidth(8) = 1200
            .ColAlignment(8) = 7

            .TextMatrix(0, 9) = "FREE"
            .ColWidth(9) = 1200
            .ColAlignment(9) = 7

            .TextMatrix(0, 10) = "TOT QTY"
            .ColWidth(10) = 1200
            .ColAlignment(10) = 7

            .TextMatrix(0, 11) = "MRP"
            .ColWidth(11) = 1200
            .ColAlignment(11) = 7

            .TextMatrix(0, 12) = "MRP VALUE"
            .ColWidth(12) = 1200
            .ColAlignment(12) = 7

            .TextMatrix(0, 13) = "RATE"
            .ColWidth(13) = 1200
            .ColAlignment(13) = 7

            .TextMatrix(0, 14) = "DIS%"
            .ColWidth(14) = 1000
            .ColAlignment(14) = 7

            .TextMatrix(0, 15) = "DIS AMT"
            .ColWidth(15) = 1200
            .ColAlignment(15) = 7

            .TextMatrix(0, 16) = "TAX"
            .ColWidth(16) = 1000
            .ColAlignment(16) = 1

            .TextMatrix(0, 17) = "TAX AMT"
            .ColWidth(17) = 1200
            .ColAlignment(17) = 7

            .TextMatrix(0, 18) = "TOTAL AMT"
            .ColWidth(18) = 1500
            .ColAlignment(18) = 7

            Dim lstRow As Integer

            ' Returns in-bill detail rows. Product is joined to party a second time, as Company,
            ' through product.company. The right outer joins keep a detail line with no matching
            ' product, and a replacein header with no detail lines, with their missing fields
            ' null. The dates go in as # literals in MM/dd/yyyy and Between includes both ends.
            ' PartyCode is placed inside IN (...) exactly as passed.
            dbSql1 = "SELECT 'Replacement IN' as TblType,replacein.creditno , replacein.creditdate, party.pname, party.city, " & _
            " [product].[pname] AS ProductName, [Company].[pname] AS CompanyName, " & _
            " replaceindetail.batchno, replaceindetail.scheme, replaceindetail.quantity, replaceindetail.quantityfree, " & _
            " replaceindetail.mrp, replaceindetail.rate1 as netrate, replaceindetail.discountper , replaceindetail.discount, " & _
            " replaceindetail.taxtype, replaceindetail.taxamount, replaceindetail.amount" & _
            " FROM (((product LEFT OUTER JOIN party Company ON [product].[company] = [Company].[pcode]) RIGHT OUTER JOIN replaceindetail ON [product].[pno1] = replaceindetail.pno1)" & _
            " RIGHT OUTER JOIN (replacein LEFT OUTER JOIN party ON replacein.pcode = party.pcode) ON replaceindetail.creditno = replacein.creditno) where replacein.creditdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and replacein.pcode in (" & PartyCode & ")"


            ' Same shape as dbSql1 for out-bills. Each column is aliased to the in-bill name
            ' (invno as creditno, invdate as creditdate, freequantity as quantityfree, rate as
            ' netrate, taxper as taxtype, tax as taxamount). This lets Union All match them by
            ' position and lets the loop read one set of field names.
            dbSql2 = "SELECT 'Replacement OUT' as tbltype,replaceout.invno as creditno, replaceout.invdate as creditdate, party.pname, party.city, " & _
     " [product].[pname] AS ProductName, Company.pname AS CompanyName, replaceoutdetail.batchno, " & _
     " replaceoutdetail.scheme, replaceoutdetail.quantity, replaceoutdetail.freequantity as quantityfree, " & _
     " replaceoutdetail.mrp, replaceoutdetail.rate as netrate,replaceoutdetail.discountper , replaceoutdetail.discount, " & _
           " replaceoutdetail.taxper AS taxtype ,replaceoutdetail.tax as taxamount,replaceoutdetail.amount" & _
           " FROM  (((product LEFT OUTER JOIN party Company ON [product].[company] = [Company].[pcode]) RIGHT OUTER JOIN replaceoutdetail ON [product].[pno1] = replaceoutdetail.pno1) " & _
           "RIGHT OUTER JOIN (replaceout LEFT OUTER JOIN party ON replaceout.pcode = party.pcode) ON replaceoutdetail.invno = replaceout.invno)" & _
           " where replaceout.invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and replaceout.pcode in (" & PartyCode & ")"


            ' The loop finds a new group only when a value differs from the row before, so rows of
            ' one party and one bill type must be next to each other. In grouped mode pname sorts
            ' first. 'Replacement IN' sorts before 'Replacement OUT', so in-bills come first.
            If grp = True Then
                tmpStr1 = " order by pname,tbltype,creditdate,creditno"
            Else
                tmpStr1 = " order by tbltype,creditdate,creditno"
            End If
            ' The outer Select fixes the column list and applies the sort to whichever inner query
            ' or union rptFrom picks.
            If rptFrom = 1 Then
                dbSql3 = "Select tbltype,creditno, creditdate,pname,city,productname,companyname,batchno,scheme,quantity, quantityfree,mrp,netrate,discountper,discount,taxtype,taxamount,amount from( " & dbSql1 & " ) " & tmpStr1
            ElseIf rptFrom = 2 Then
                dbSql3 = "Select tbltype,creditno, creditdate,pname,city,productname,companyname,batchno,scheme,quantity, quantityfree,mrp,netrate,discountper,discount,taxtype,taxamount,amount from( " & dbSql2 & " ) " & tmpStr1
            Else
                dbSql3 = "Select tbltype,creditno, creditdate,pname,city,productname,companyname,batchno,scheme,quantity, quantityfree,mrp,netrate,discountper,discount,taxtype,taxamount,amount from( " & dbSql1 & " union all " & dbSql2 & " ) " & tmpStr1
            End If

            Dim rs1 As ADODB.Recordset
            rs1 = New ADODB.Recordset

            ' A static cursor gives a real RecordCount. A forward-only ADO cursor reports -1,
            ' which would fail the > 0 test.
            rs1.Open(dbSql3, cn, ADODB.CursorTypeEnum.adOpenStatic)

            ' With no records, the grid keeps only its header (plus the blank row when grouped)
            ' and gets no total rows.
            If rs1.RecordCount > 0 Then
                Dim k As Integer
                Dim lngCnt As Long
                Dim tmpPartyCount As Integer
                Dim lngPre As Long
                Dim strDate As String
                Dim strPname As String
                Dim strCity As String
                Dim tmppname As String
                Dim tmptblType As String

                ' Per-party sums for the Party Total row. They are reset at each new party
                ' heading.
                Dim grpTotQtyTotal As Double
                Dim grpTotQtyFreeTotal As Double
                Dim grpTotMRPTotal As Double
                Dim grpTotTotQtyTotal As Double
                Dim grpTotDisTotal As Double
                Dim grpTotaxAmtTotal As Double
                Dim grpTotAmtTotal As Double

                ' Grand totals. They are never reset inside the loop.
                Dim QtyTotal As Double
                Dim QtyFreeTotal As Double
                Dim MRPValueTotal As Double
                Dim TotQtyTotal As Double
                Dim DisAmtTotal As Double
                Dim TaxAmtTotal As Double
                Dim TotalAmtTotal As Double

                ' Per-section sums, one section being a run of one bill type. They are reset at
                ' each type change and at each new party.
                Dim dblQtyTotal As Double
                Dim dblQtyFreeTotal As Double
                Dim dblMRPTotal As Double
                Dim dblTotQtyTotal As Double
                Dim dblDisTotal As Double
                Dim dblTaxAmtTotal As Double
                Dim dblTotAmtTotal As Double

                ' lngBillNo counts all bills for the grand total. PnameCount counts bills in the
                ' current type section. PartyBillCount counts bills for the current party.
                Dim lngBillNo As Long
                Dim PnameCount As Long
                Dim PartyBillCount As Long

                lngCnt = 0
                tmpPartyCount = 0
                lngPre = 0
                strDate = ""
                strPname = ""
                strCity = ""

                grpTotQtyTotal = 0
                grpTotQtyFreeTotal = 0
                grpTotMRPTotal = 0
                grpTotTotQtyTotal = 0
                grpTotDisTotal = 0
                grpTotaxAmtTotal = 0
                grpTotAmtTotal = 0

                QtyTotal = 0
                QtyFreeTotal = 0
                MRPValueTotal = 0
                TotQtyTotal = 0
                DisAmtTotal = 0
                TaxAmtTotal = 0
                TotalAmtTotal = 0

                dblQtyTotal = 0
                dblQtyFreeTotal = 0
                dblMRPTotal = 0
                dblTotQtyTotal = 0
                dblDisTotal = 0
                dblTaxAmtTotal = 0
                dblTotAmtTotal = 0

                lngBillNo = 0
                PnameCount = 0
                PartyBillCount = 0
                tmppname = ""

                Do While rs1.EOF = False

                    If grp = True Then
                        ' A new party closes the previous party's open blocks before its heading
                        ' is written. First comes the pending type subtotal, then the party total.
                        If (tmppname = "" Or tmppname <> rs1.Fields("pname").Value) Then

                            If tmppname <> "" Then
                                If tmptblType <> "" Then
                                    ' A subtotal is written only for a section with more than one
                                    ' bill. With one bill it would just repeat that bill's
                                    ' figures.
                                    If PnameCount > 1 Then
                                        .Rows = .Rows + 1
                                        lstRow = .Rows - 1
                                        If grp = True Then
                                            .TextMatrix(lstRow, 4) = tmptblType & " Total: " & PnameCount
                                        Else
                                            .TextMatrix(lstRow, 2) = tmptblType & " Total: " & PnameCount
                                        End If
                                        .TextMatrix(lstRow, 8) = dblQtyTotal
                                        .TextMatrix(lstRow, 9) = CStr(dblQtyFreeTotal)
                                        .TextMatrix(lstRow, 10) = dblTotQtyTotal
                                        .TextMatrix(lstRow, 12) = Format(dblMRPTotal, "#0.00")
                                        .TextMatrix(lstRow, 15) = Format(dblDisTotal, "#0.00")
                                        .TextMatrix(lstRow, 17) = Format(dblTaxAmtTotal, "#0.00")
                                        .TextMatrix(lstRow, 18) = Format(dblTotAmtTotal, "#0.00")

                                        For k = 0 To .Cols - 1
                                            .Col = k
                                            .Row = lstRow
                                            .CellFontItalic = True
                                        Next k
                                    End If
                                    PnameCount = 0
                                End If
                                ' The party total needs more than one bill and more than one type
                                ' section, meaning the party has both in- and out-bills. Example:
                                ' 2 IN bills and 1 OUT bill give an "Replacement IN Total: 2" row,
                                ' no OUT subtotal, then "Party Total: 3".
                                If PartyBillCount > 1 Then
                                    If tmpPartyCount > 1 Then
                                        .Rows = .Rows + 1
                                        lstRow = .Rows - 1
                                        .TextMatrix(lstRow, 4) = "Party Total: " & PartyBillCount
                                        .TextMatrix(lstRow, 8) = grpTotQtyTotal
                                        .TextMatrix(lstRow, 9) = CStr(grpTotQtyFreeTotal)
                                        .TextMatrix(lstRow, 10) = grpTotTotQtyTotal
                                        .TextMatrix(lstRow, 12) = Format(grpTotMRPTotal, "#0.00")
                                        .TextMatrix(lstRow, 15) = Format(grpTotDisTotal, "#0.00")
                                        .TextMatrix(lstRow, 17) = Format(grpTotaxAmtTotal, "#0.00")
                                        .TextMatrix(lstRow, 18) = Format(grpTotAmtTotal, "#0.00")

                                        For k = 0 To .Cols - 1
                                            .Col = k
                                            .Row = lstRow
                                            .CellFontItalic = True
                                        Next k
                                    End If
                                End If
                            End If

                            ' The party heading goes in column 4 because columns 2 and 3 (party
                            ' and city) are hidden in grouped mode at the end.
                            .Rows = .Rows + 1
                            .TextMatrix(.Rows - 1, 4) = rs1.Fields("pname").Value
                            tmppname = rs1.Fields("pname").Value
                            .Col = 4
                            .Row = .Rows - 1
                            .CellBackColor = Color.Yellow
                            .CellFontBold = True

                            grpTotQtyTotal = 0
                            grpTotQtyFreeTotal = 0
                            grpTotMRPTotal = 0
                            grpTotTotQtyTotal = 0
                            grpTotDisTotal = 0
                            grpTotaxAmtTotal = 0
                            grpTotAmtTotal = 0
                            dblQtyTotal = 0
                            dblQtyFreeTotal = 0
                            dblMRPTotal = 0
                            dblTotQtyTotal = 0
                            dblDisTotal = 0
                            dblTaxAmtTotal = 0
                            dblTotAmtTotal = 0
                            tmptblType = ""
                            tmpPartyCount = 0
                            ' lngPre = 0 makes the first row of the new party show its bill number
                            ' and count as a new bill, even if the number matches the last bill of
                            ' the previous party.
                            lngPre = 0
                            strDate = ""
                            strPname = ""
                            strCity = ""
                            PartyBillCount = 0
                        End If
                        If tmppname = rs1.Fields("pname").Value Then
                            If tmptblType <> rs1.Fields("tbltype").Value Then
                                tmpPartyCount = tmpPartyCount + 1
                            End If
                        End If
                    End If

                    ' A type change closes the current section with the same more-than-one-bill
                    ' rule, then opens a new one.
                    If (tmptblType = "" Or tmptblType <> rs1.Fields("tblType").Value) Then
                        If tmptblType <> "" Then

                            If PnameCount > 1 Then
                                .Rows = .Rows + 1
                                lstRow = .Rows - 1

                                If grp = True Then
                                    .TextMatrix(lstRow, 4) = tmptblType & " Total: " & PnameCount
                                Else
                                    .TextMatrix(lstRow, 2) = tmptblType & " Total: " & PnameCount
                                End If

                                .TextMatrix(lstRow, 8) = dblQtyTotal
                                .TextMatrix(lstRow, 9) = dblQtyFreeTotal
                                .TextMatrix(lstRow, 10) = dblTotQtyTotal
                                .TextMatrix(lstRow, 12) = Format(dblMRPTotal, "#0.00")
                                .TextMatrix(lstRow, 15) = Format(dblDisTotal, "#0.00")
                                .TextMatrix(lstRow, 17) = Format(dblTaxAmtTotal, "#0.00")
                                .TextMatrix(lstRow, 18) = Format(dblTotAmtTotal, "#0.00")

                                For k = 0 To .Cols - 1
                                    .Col = k
                                    .Row = lstRow
                                    .CellFontItalic = True
                                Next k
                            End If
                            PnameCount = 0
                        End If

                        ' Section headings (the tbltype text, bold italic) appear only when
                        ' rptFrom is 3, where both types share the grid. The heading goes in
                        ' column 4 when grouped and column 2 otherwise.
                        If rptFrom = 3 Then
                            .Rows = .Rows + 1
                            lstRow = 0
                            lstRow = .Rows - 1
                            If grp = True Then
                                .TextMatrix(lstRow, 4) = rs1.Fields("tbltype").Value
                                .Col = 4
                            Else
                                .TextMatrix(lstRow, 2) = rs1.Fields("tbltype").Value
                                .Col = 2
                            End If

                            .Row = lstRow
                            .CellFontBold = True
                            .CellFontItalic = True
                        End If
                        tmptblType = rs1.Fields("tbltype").Value

                        ' Resetting lngPre and the remembered date, party and city means the first
                        ' row of the section shows all of them. It also means in-bill 5 and
                        ' out-bill 5 count as two bills.
                        dblQtyTotal = 0
                        dblQtyFreeTotal = 0
                        dblMRPTotal = 0
                        dblTotQtyTotal = 0
                        dblDisTotal = 0
                        dblTaxAmtTotal = 0
                        dblTotAmtTotal = 0
                        lngPre = 0
                        strDate = ""
                        strPname = ""
                        strCity = ""
                    End If

                    ' Each record adds exactly one detail row. The heading and total rows above
                    ' are extra.
                    .Rows = .Rows + 1
                    lstRow = 0
                    lstRow = .Rows - 1

                    ' A bill is detected by a change in creditno from the row before. Its number
                    ' is printed only on its first row, and the three bill counters go up once.
                    ' Example: creditno 12, 12, 15 gives 2 bills, and 12 is shown once.
                    If lngPre = 0 Or lngPre <> rs1.Fields("creditno").Value Then
                        .TextMatrix(lstRow, 0) = rs1.Fields("creditno").Value
                        lngPre = rs1.Fields("creditno").Value
                        strDate = ""
                        strPname = ""
                        strCity = ""
                        lngBillNo = lngBillNo + 1
                        PnameCount = PnameCount + 1
                        PartyBillCount = PartyBillCount + 1
                    End If
                    ' Date, party and city are written only when they differ from the last value
                    ' shown within the bill, so repeated lines of a bill leave these cells blank.
                    If strDate = "" Or strDate <> Format(rs1.Fields("creditdate").Value, "dd/MM/yy") Then
                        .TextMatrix(lstRow, 1) = Format(rs1.Fields("creditdate").Value, "dd/MM/yy")
                        strDate = Format(rs1.Fields("creditdate").Value, "dd/MM/yy")
                    End If
                    If strPname = "" Or strPname <> rs1.Fields("pname").Value Then
                        .TextMatrix(lstRow, 2) = rs1.Fields("pname").Value
                        strPname = rs1.Fields("pname").Value
                    End If
                    ' A null city is treated as "" both for the comparison and for the cell, so it
                    ' never reaches TextMatrix as DBNull.
                    If strCity = "" Or strCity <> IIf(IsDBNull(rs1.Fields("city").Value), "", rs1.Fields("city").Value) Then
                        .TextMatrix(lstRow, 3) = IIf(IsDBNull(rs1.Fields("city").Value), "", rs1.Fields("city").Value)
                        strCity = IIf(IsDBNull(rs1.Fields("city").Value), "", rs1.Fields("city").Value)
                    End If

                    .TextMatrix(lstRow, 4) = rs1.Fields("productname").Value
                    .TextMatrix(lstRow, 5) = rs1.Fields("companyname").Value
                    .TextMatrix(lstRow, 6) = IIf(IsDBNull(rs1.Fields("batchno").Value), "", rs1.Fields("batchno").Value)
                    .TextMatrix(lstRow, 7) = IIf(IsDBNull(rs1.Fields("scheme").Value), "", rs1.Fields("scheme").Value)


                    ' A whole quantity is shown as is. A fractional one is shown with up to four
                    ' decimals. Example: 3 shows "3" and 2.25 shows "2.25", because CInt(2.25) = 2
                    ' differs from 2.25.
                    If CInt(rs1.Fields("quantity").Value) <> CDbl(rs1.Fields("quantity").Value) Then
                        .TextMatrix(lstRow, 8) = Format(rs1.Fields("quantity").Value, "#0.0###")
                    Else
                        .TextMatrix(lstRow, 8) = rs1.Fields("quantity").Value
                    End If
                    ' Each quantity is added to the party, grand and section sums at once, so all
                    ' three levels stay in step.
                    grpTotQtyTotal = grpTotQtyTotal + rs1.Fields("quantity").Value
                    QtyTotal = QtyTotal + rs1.Fields("quantity").Value
                    dblQtyTotal = dblQtyTotal + rs1.Fields("quantity").Value

                    If CInt(rs1.Fields("quantityfree").Value) <> CDbl(rs1.Fields("quantityfree").Value) Then
                        .TextMatrix(lstRow, 9) = Format(rs1.Fields("quantityfree").Value, "#0.0###")
                    Else
                        .TextMatrix(lstRow, 9) = rs1.Fields("quantityfree").Value
                    End If
                    grpTotQtyFreeTotal = grpTotQtyFreeTotal + rs1.Fields("quantityfree").Value
                    QtyFreeTotal = QtyFreeTotal + rs1.Fields("quantityfree").Value
                    dblQtyFreeTotal = dblQtyFreeTotal + rs1.Fields("quantityfree").Value

                    ' Total quantity is quantity plus free, with a null free counted as 0.
                    ' Example: 10 + 2.5 writes 12.5. CInt gives 12, which differs, so the cell is
                    ' reformatted to "12.5".
                    .TextMatrix(lstRow, 10) = rs1.Fields("quantity").Value + IIf(IsDBNull(rs1.Fields("quantityfree").Value) = True, 0, rs1.Fields("quantityfree").Value)
                    If CInt(Val(.TextMatrix(lstRow, 10))) <> Val(.TextMatrix(lstRow, 10)) Then
                        .TextMatrix(lstRow, 10) = Format(Val(.TextMatrix(lstRow, 10)), "#0.0###")
                    End If
                    ' The sums read the cell text back through Val, so they add exactly the value
                    ' shown in the cell.
                    grpTotTotQtyTotal = grpTotTotQtyTotal + Val(.TextMatrix(lstRow, 10))
                    TotQtyTotal = TotQtyTotal + Val(.TextMatrix(lstRow, 10))
                    dblTotQtyTotal = dblTotQtyTotal + Val(.TextMatrix(lstRow, 10))


                    .TextMatrix(lstRow, 11) = Format(rs1.Fields("mrp").Value, "#0.00")

                    ' MRP value is (quantity + free) × mrp, rounded to two places. Example: (10 +
                    ' 2) × 15.5 = "186.00". The totals below add the rounded cell values, so a
                    ' column total matches the sum of its visible cells.
                    .TextMatrix(lstRow, 12) = Format((rs1.Fields("quantity").Value + IIf(IsDBNull(rs1.Fields("quantityfree").Value) = True, 0, rs1.Fields("quantityfree").Value)) * rs1.Fields("mrp").Value, "#0.00")
                    grpTotMRPTotal = grpTotMRPTotal + Val(.TextMatrix(lstRow, 12))
                    MRPValueTotal = MRPValueTotal + Val(.TextMatrix(lstRow, 12))
                    dblMRPTotal = dblMRPTotal + Val(.TextMatrix(lstRow, 12))


                    .TextMatrix(lstRow, 13) = Format(rs1.Fields("netrate").Value, "#0.00")
                    ' A null discount percent shows as blank rather than 0.
                    .TextMatrix(lstRow, 14) = IIf(IsDBNull(rs1.Fields("discountper").Value), "", rs1.Fields("discountper").Value)

                    .TextMatrix(lstRow, 15) = Format(rs1.Fields("discount").Value, "#0.00")

                    grpTotDisTotal = grpTotDisTotal + Val(.TextMatrix(lstRow, 15))
                    DisAmtTotal = DisAmtTotal + Val(.TextMatrix(lstRow, 15))
                    dblDisTotal = dblDisTotal + Val(.TextMatrix(lstRow, 15))

                    ' For out-bills this column holds taxper, because dbSql2 aliases it to
                    ' taxtype.
                    .TextMatrix(lstRow, 16) = IIf(IsDBNull(rs1.Fields("taxtype").Value), "", rs1.Fields("taxtype").Value)

                    .TextMatrix(lstRow, 17) = Format(rs1.Fields("taxamount").Value, "#0.00")
                    grpTotaxAmtTotal = grpTotaxAmtTotal + Val(.TextMatrix(lstRow, 17))
                    TaxAmtTotal = TaxAmtTotal + Val(.TextMatrix(lstRow, 17))
                    dblTaxAmtTotal = dblTaxAmtTotal + Val(.TextMatrix(lstRow, 17))

                    .TextMatrix(lstRow, 18) = Format(rs1.Fields("amount").Value, "#0.00")
                    grpTotAmtTotal = grpTotAmtTotal + Val(.TextMatrix(lstRow, 18))
                    TotalAmtTotal = TotalAmtTotal + Val(.TextMatrix(lstRow, 18))
                    dblTotAmtTotal = dblTotAmtTotal + Val(.TextMatrix(lstRow, 18))

                    ' lngCnt counts records, not bills. Only the ungrouped grand total check uses
                    ' it.
                    lngCnt = lngCnt + 1
                    rs1.MoveNext()

                Loop

                ' The loop closes a section only when the next record changes type or party, so
                ' the last section's subtotal has to be written here, under the same
                ' more-than-one-bill rule.
                If PnameCount > 1 Then
                    .Rows = .Rows + 1
                    lstRow = .Rows - 1
                    If grp = True Then
                        .TextMatrix(lstRow, 4) = tmptblType & " Total: " & PnameCount
                    Else
                        .TextMatrix(lstRow, 2) = tmptblType & " Total: " & PnameCount
                    End If
                    .TextMatrix(lstRow, 8) = dblQtyTotal
                    .TextMatrix(lstRow, 9) = dblQtyFreeTotal
                    .TextMatrix(lstRow, 10) = dblTotQtyTotal
                    .TextMatrix(lstRow, 12) = Format(dblMRPTotal, "#0.00")
                    .TextMatrix(lstRow, 15) = Format(dblDisTotal, "#0.00")
                    .TextMatrix(lstRow, 17) = Format(dblTaxAmtTotal, "#0.00")
                    .TextMatrix(lstRow, 18) = Format(dblTotAmtTotal, "#0.00")

                    For k = 0 To .Cols - 1
                        .Col = k
                        .Row = lstRow
                        .CellFontItalic = True
                    Next k
                End If

                ' The last party is closed here under the same two conditions used at a party
                ' change inside the loop.
                If grp = True Then
                    If PartyBillCount > 1 Then
                        If tmpPartyCount > 1 Then
                            .Rows = .Rows + 1
                            lstRow = .Rows - 1
                            .TextMatrix(lstRow, 4) = "Party Total: " & PartyBillCount
                            .TextMatrix(lstRow, 8) = CStr(grpTotQtyTotal)
                            .TextMatrix(lstRow, 9) = grpTotQtyFreeTotal
                            .TextMatrix(lstRow, 10) = CStr(grpTotTotQtyTotal)
                            .TextMatrix(lstRow, 12) = Format(grpTotMRPTotal, "#0.00")
                            .TextMatrix(lstRow, 15) = Format(grpTotDisTotal, "#0.00")
                            .TextMatrix(lstRow, 17) = Format(grpTotaxAmtTotal, "#0.00")
                            .TextMatrix(lstRow, 18) = Format(grpTotAmtTotal, "#0.00")

                            For k = 0 To .Cols - 1
                                .Col = k
                                .Row = lstRow
                                .CellFontItalic = True
                            Next k
                        End If
                    End If

                    ' Adding three rows and writing to the middle one leaves a blank row before
                    ' and after the grand total. Its label shows the number of bills (lngBillNo),
                    ' not records.
                    If lngBillNo > 0 Then
                        .Rows = .Rows + 3
                        lstRow = .Rows - 2
                        .TextMatrix(lstRow, 4) = "Grand Total: " & lngBillNo
                        .TextMatrix(lstRow, 8) = QtyTotal
                        .TextMatrix(lstRow, 9) = QtyFreeTotal
                        .TextMatrix(lstRow, 10) = TotQtyTotal
                        .TextMatrix(lstRow, 12) = Format(MRPValueTotal, "#0.00")
                        .TextMatrix(lstRow, 15) = Format(DisAmtTotal, "#0.00")
                        .TextMatrix(lstRow, 17) = Format(TaxAmtTotal, "#0.00")
                        .TextMatrix(lstRow, 18) = Format(TotalAmtTotal, "#0.00")

                        ' Only the label cell and the summed columns 8, 9, 10, 12, 15, 17 and 18
                        ' are highlighted yellow and bold. Setting Row and Col selects the cell
                        ' that the Cell properties change.
                        .Row = lstRow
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
                    ' Width 0 hides party and city in grouped mode, where the party name already
                    ' appears in each heading row.
                    .ColWidth(2) = 0
                    .ColWidth(3) = 0
                Else
                    ' This is the ungrouped grand total. The label goes in column 2, since column
                    ' 2 is still visible in this mode.
                    If lngCnt > 0 Then
                        .Rows = .Rows + 3
                        lstRow = .Rows - 2
                        .TextMatrix(lstRow, 2) = "Grand Total: " & lngBillNo
                        .TextMatrix(lstRow, 8) = QtyTotal
                        .TextMatrix(lstRow, 9) = QtyFreeTotal
                        .TextMatrix(lstRow, 10) = TotQtyTotal
                        .TextMatrix(lstRow, 12) = Format(MRPValueTotal, "#0.00")
                        .TextMatrix(lstRow, 15) = Format(DisAmtTotal, "#0.00")
                        .TextMatrix(lstRow, 17) = Format(TaxAmtTotal, "#0.00")
                        .TextMatrix(lstRow, 18) = Format(TotalAmtTotal, "#0.00")

                        .Row = lstRow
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
            rs1.Close()

            ' One fixed row keeps the header in view while scrolling. There are no fixed columns.
            .FixedCols = 0
            .FixedRows = 1
            ' This puts the cursor on the first party heading (row 2) when grouped, or on the
            ' first detail row (row 1) otherwise.
            If grp = True Then
                .Col = 4
                .Row = 2
            Else
                .Col = 0
                .Row = 1
            End If
        End With

        ' The title uses the same rptFrom mapping as the query choice above, so any value other
        ' than 1 or 2 is labelled In/Out.
        If rptFrom = 1 Then
            Mtitle = "Replacement In"
        ElseIf rptFrom = 2 Then
            Mtitle = "Replacement Out"
        Else
            Mtitle = "Replacement In/Out"
        End If
        ' The caption shows the range as dd/MM/yy, while the queries used MM/dd/yyyy.
        myform.Label3.Text = Mtitle & " Bill Copy Register From: " & Format(cdt1, "dd/MM/yy") & " To: " & Format(cdt2, "dd/MM/yy")
        myform.Text = Mtitle & " Bill Copy Register"

        myform.Show()

        ' The connection opened at the start is closed only here, after the form is shown. Its
        ' state is checked first because the open may have failed and been passed over.
        If cn.State = 1 Then
            cn.Close()
        End If
    End Sub


End Class
