Imports ADODB

Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Fills the grid with a Replacement In register for the parties in PartyCode and the status
    ''' codes in STATUSS between cdt1 and cdt2. Each detail line gets one row, with status
    ''' subtotals, and when grp is True each party also gets a heading and a party total. PartyCode
    ''' and STATUSS are pasted into SQL IN lists, so they must arrive as ready list text, with the
    ''' status codes quoted. Every total is summed in one pass over a result sorted so that each
    ''' party and status forms one contiguous block.
    ''' </summary>
    Public Sub NK_ReplaceInOutBillCopy_status(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As DateTime, ByVal cdt2 As DateTime, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal PartyCode As String, _
                                         ByVal rptFrom As Integer, ByVal grp As Boolean, ByVal STATUSS As Object, ByVal LoginOperator As String)
        ' Any failing statement is skipped and the next one runs, so a missing field or a failed
        ' query leaves cells blank or totals unchanged rather than stopping the register.
        On Error Resume Next
        Dim objerrorlog As New clsPmsErrorLog

        Dim conn As New ADODB.Connection
        conn.Open(constring)
        Dim rs As ADODB.Recordset
        Dim sql As String
        Dim SQlString As String
        Dim slmn As String
        Dim Subtitle As String
        Dim rowno As Integer
        Dim col As Integer
        Dim rstatus, rgrouptitle, rgrouptitle1 As String

        ' FixedRows is cleared first so that Rows can be set to 0, which discards any earlier
        ' report in the grid.
        myform.MSHFlexGrid1.FixedRows = 0
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.Cols = 20
        ' Grouped mode keeps row 1 empty under the header, so the first party heading lands on row
        ' 2, the row selected at the end. Ungrouped mode starts with the header row only.
        If grp = True Then
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
        Else
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        End If
        ' Alignment 1 is left-centre for text columns and 7 is right-centre for numbers. The
        ' column indexes set here are the ones every later TextMatrix call writes to.
        myform.MSHFlexGrid1.TextMatrix(0, 0) = "NO"
        myform.MSHFlexGrid1.ColWidth(0) = 1000
        myform.MSHFlexGrid1.ColAlignment(0) = 1

        myform.MSHFlexGrid1.TextMatrix(0, 1) = "DATE"
        myform.MSHFlexGrid1.ColWidth(1) = 1100
        myform.MSHFlexGrid1.ColAlignment(1) = 1

        myform.MSHFlexGrid1.TextMatrix(0, 2) = "PNAME"
        myform.MSHFlexGrid1.ColWidth(2) = 3000
        myform.MSHFlexGrid1.ColAlignment(2) = 1

        myform.MSHFlexGrid1.TextMatrix(0, 3) = "CITY"
        myform.MSHFlexGrid1.ColWidth(3) = 1800
        myform.MSHFlexGrid1.ColAlignment(3) = 1

        myform.MSHFlexGrid1.TextMatrix(0, 4) = "PRODUCT"
        myform.MSHFlexGrid1.ColWidth(4) = 3000
        myform.MSHFlexGrid1.ColAlignment(4) = 1

        myform.MSHFlexGrid1.TextMatrix(0, 5) = "COMPANY"
        myform.MSHFlexGrid1.ColWidth(5) = 2500
        myform.MSHFlexGrid1.ColAlignment(5) = 1

        myform.MSHFlexGrid1.TextMatrix(0, 6) = "BATCH"
        myform.MSHFlexGrid1.ColWidth(6) = 1000
        myform.MSHFlexGrid1.ColAlignment(6) = 1

        myform.MSHFlexGrid1.TextMatrix(0, 7) = "SCHEME"
        myform.MSHFlexGrid1.ColWidth(7) = 1000
        myform.MSHFlexGrid1.ColAlignment(7) = 1
        myform.MSHFlexGrid1.TextMatrix(0, 8) = "QTY"
        myform.MSHFlexGrid1.ColWidth(8) = 1200
        myform.MSHFlexGrid1.ColAlignment(8) = 7

        myform.MSHFlexGrid1.TextMatrix(0, 9) = "FREE"
        myform.MSHFlexGrid1.ColWidth(9) = 1200
        myform.MSHFlexGrid1.ColAlignment(9) = 7

        myform.MSHFlexGrid1.TextMatrix(0, 10) = "TOT QTY"
        myform.MSHFlexGrid1.ColWidth(10) = 1200
        myform.MSHFlexGrid1.ColAlignment(10) = 7

        myform.MSHFlexGrid1.TextMatrix(0, 11) = "MRP"
        myform.MSHFlexGrid1.ColWidth(11) = 1200
        myform.MSHFlexGrid1.ColAlignment(11) = 7


        myform.MSHFlexGrid1.TextMatrix(0, 12) = "MRP VALUE"
        myform.MSHFlexGrid1.ColWidth(12) = 1200
        myform.MSHFlexGrid1.ColAlignment(12) = 7

        myform.MSHFlexGrid1.TextMatrix(0, 13) = "RATE"
        myform.MSHFlexGrid1.ColWidth(13) = 1200
        myform.MSHFlexGrid1.ColAlignment(13) = 7

        myform.MSHFlexGrid1.TextMatrix(0, 14) = "DIS%"
        myform.MSHFlexGrid1.ColWidth(14) = 1000
        myform.MSHFlexGrid1.ColAlignment(14) = 7

        myform.MSHFlexGrid1.TextMatrix(0, 15) = "DIS AMT"
        myform.MSHFlexGrid1.ColWidth(15) = 1200
        myform.MSHFlexGrid1.ColAlignment(15) = 7

        myform.MSHFlexGrid1.TextMatrix(0, 16) = "TAX"
        myform.MSHFlexGrid1.ColWidth(16) = 1000
        myform.MSHFlexGrid1.ColAlignment(16) = 1

        myform.MSHFlexGrid1.TextMatrix(0, 17) = "TAX AMT"
        myform.MSHFlexGrid1.ColWidth(17) = 1200
        myform.MSHFlexGrid1.ColAlignment(17) = 7

        myform.MSHFlexGrid1.TextMatrix(0, 18) = "TOTAL AMT"
        myform.MSHFlexGrid1.ColWidth(18) = 1500
        myform.MSHFlexGrid1.ColAlignment(18) = 7

        myform.MSHFlexGrid1.TextMatrix(0, 19) = "STATUS"
        myform.MSHFlexGrid1.ColWidth(19) = 1200
        myform.MSHFlexGrid1.ColAlignment(19) = 1

        ' Joins each replacement-in detail line to its product, to the product's company (the
        ' party table again, aliased Company) and to the header's party. The outer joins keep
        ' lines whose product or company is missing. The dates are written as MM/dd/yyyy between #
        ' signs, and the backslashes keep the slashes literal whatever the system date separator.
        sql = "SELECT 'Replacement IN' as TblType,replacein.creditno , replacein.creditdate, party.pname, party.city, " & _
         " [product].[pname] AS ProductName, [Company].[pname] AS CompanyName, " & _
         " replaceindetail.batchno, replaceindetail.scheme, replaceindetail.quantity, replaceindetail.quantityfree, " & _
         " replaceindetail.mrp, replaceindetail.rate1 as netrate, replaceindetail.discountper , replaceindetail.discount, " & _
         " replaceindetail.taxtype, replaceindetail.taxamount,replaceindetail.[STATUS], replaceindetail.amount " & _
         "FROM (((product LEFT OUTER JOIN party Company ON [product].[company] = [Company].[pcode]) RIGHT OUTER JOIN replaceindetail ON [product].[pno1] = replaceindetail.pno1) RIGHT OUTER JOIN (replacein LEFT OUTER JOIN party ON replacein.pcode = party.pcode) ON replaceindetail.creditno = replacein.creditno) " & _
         "where replacein.creditdate" & " between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#" & " and replacein.pcode in (" & PartyCode & ") AND replaceindetail.[STATUS] IN(" & STATUSS & ")"

        ' The loop below starts a new party or status block whenever the value changes from the
        ' previous row, so this ordering is what keeps each party and each status in one block.
        ' Grouped mode sorts by party first and ungrouped mode by status first, then by date and
        ' credit number within a block.
        If grp = True Then
            slmn = " order by pname,STATUS,creditdate,creditno"
        Else
            slmn = " order by STATUS,creditdate,creditno"
        End If
        ' The outer SELECT lets the sort use the aliased columns. pname here is the party name,
        ' because the product and company names are renamed ProductName and CompanyName.
        SQlString = "Select tbltype,creditno, creditdate,pname,city,productname,companyname,batchno,scheme,quantity, quantityfree," & _
            "mrp,netrate,discountper,discount,taxtype,taxamount,amount,STATUS from( " & sql & " ) " + slmn

        rs = New ADODB.Recordset
        ' A static cursor is used so RecordCount is known before the loop.
        rs.Open(SQlString, conn, ADODB.CursorTypeEnum.adOpenStatic)
        If rs.RecordCount > 0 Then
            ' Three sets of running totals are kept: names ending in P hold the current party,
            ' names ending in Pg the current status block, and names ending in G the grand total.
            ' vfinlcnt, prtotCnt and VfinlPCnt count credit notes overall, per status block and
            ' per party. VfinlSCnt counts detail lines, and StatusCnt counts status blocks in the
            ' current party.
            Dim VfinlSCnt As Long = 0
            Dim StatusCnt As Integer = 0
            Dim qSVNo As Long = 0
            Dim qSVdt As String = ""
            Dim vCpno As String = ""
            Dim vcity As String = ""
            'Party Total Variables
            Dim QtyP As Double = 0
            Dim FreeQtyP As Double = 0
            Dim ValAP As Double = 0
            Dim TotQtyP As Double = 0
            Dim DisAP As Double = 0
            Dim TaxAMTP As Double = 0
            Dim AmtP As Double = 0
            'Grand Total Variables
            Dim QtyG As Double = 0
            Dim FreeG As Double = 0
            Dim ValG As Double = 0
            Dim totqtyG As Double = 0
            Dim DisG As Double = 0
            Dim TaxAMTG As Double = 0
            Dim AmtG As Double = 0
            'Status Total Variables
            Dim QtyPg As Double = 0
            Dim FreeQtyPg As Double = 0
            Dim ValAPg As Double = 0
            Dim totqtyPg As Double = 0
            Dim DisAPg As Double = 0
            Dim TaxAMTPg As Double = 0
            Dim AmtPg As Double = 0
            Dim vfinlcnt As Long = 0
            Dim prtotCnt As Long = 0
            Dim VfinlPCnt As Long = 0
            rgrouptitle = ""
            Do While Not rs.EOF
                If grp = True Then
                    ' Party break: on the first row, or when the party name changes, the previous
                    ' party's open status block and its party total are written before the new
                    ' heading.
                    If rgrouptitle = "" Or rgrouptitle <> rs.Fields("pname").Value Then
                        If rgrouptitle <> "" Then
                            If rgrouptitle1 <> "" Then
                                ' A status subtotal is written only when the block held more than
                                ' one credit note. Its label uses the raw status code, for example
                                ' "B Total: 3" rather than the mapped name.
                                If prtotCnt > 1 Then
                                    'Add Status Total
                                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                    rowno = myform.MSHFlexGrid1.Rows - 1
                                    If grp Then
                                        myform.MSHFlexGrid1.TextMatrix(rowno, 4) = rgrouptitle1 & " Total: " & prtotCnt
                                    Else
                                        myform.MSHFlexGrid1.TextMatrix(rowno, 2) = rgrouptitle1 & " Total: " & prtotCnt
                                    End If
                                    myform.MSHFlexGrid1.TextMatrix(rowno, 8) = CStr(QtyPg)
                                    myform.MSHFlexGrid1.TextMatrix(rowno, 9) = CStr(FreeQtyPg)
                                    myform.MSHFlexGrid1.TextMatrix(rowno, 10) = CStr(totqtyPg)
                                    myform.MSHFlexGrid1.TextMatrix(rowno, 12) = Format(ValAPg, "#0.00")
                                    myform.MSHFlexGrid1.TextMatrix(rowno, 15) = Format(DisAPg, "#0.00")
                                    myform.MSHFlexGrid1.TextMatrix(rowno, 17) = Format(TaxAMTPg, "#0.00")
                                    myform.MSHFlexGrid1.TextMatrix(rowno, 18) = Format(AmtPg, "#0.00")
                                    ' Cell formatting applies only to the current cell, so each
                                    ' column of the row is selected in turn to make the whole
                                    ' subtotal row italic.
                                    For col = 0 To myform.MSHFlexGrid1.Cols - 1
                                        myform.MSHFlexGrid1.Col = col
                                        myform.MSHFlexGrid1.Row = rowno
                                        myform.MSHFlexGrid1.CellFontItalic = True
                                    Next
                                End If
                                ' The count is cleared even when no subtotal was written, so the
                                ' next block counts from zero.
                                prtotCnt = 0
                            End If
                            ' The party total is written only when the party had more than one
                            ' credit note and more than one status block; with a single status
                            ' block it would repeat the status subtotal just written.
                            If VfinlPCnt > 1 Then
                                If StatusCnt > 1 Then
                                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                    rowno = myform.MSHFlexGrid1.Rows - 1
                                    myform.MSHFlexGrid1.TextMatrix(rowno, 4) = "Party Total: " & VfinlPCnt
                                    myform.MSHFlexGrid1.TextMatrix(rowno, 8) = CStr(QtyP)
                                    myform.MSHFlexGrid1.TextMatrix(rowno, 9) = CStr(FreeQtyP)
                                    myform.MSHFlexGrid1.TextMatrix(rowno, 10) = CStr(TotQtyP)
                                    myform.MSHFlexGrid1.TextMatrix(rowno, 12) = Format(ValAP, "#0.00")
                                    myform.MSHFlexGrid1.TextMatrix(rowno, 15) = Format(DisAP, "#0.00")
                                    myform.MSHFlexGrid1.TextMatrix(rowno, 17) = Format(TaxAMTP, "#0.00")
                                    myform.MSHFlexGrid1.TextMatrix(rowno, 18) = Format(AmtP, "#0.00")
                                    For col = 0 To myform.MSHFlexGrid1.Cols - 1
                                        myform.MSHFlexGrid1.Col = col
                                        myform.MSHFlexGrid1.Row = rowno
                                        myform.MSHFlexGrid1.CellFontItalic = True
                                    Next
                                End If
                            End If
                        End If
                        ' The new party heading goes in the PRODUCT column, in yellow and bold.
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.TextMatrix(myform.MSHFlexGrid1.Rows - 1, 4) = rs.Fields("pname").Value
                        rgrouptitle = rs.Fields("pname").Value
                        myform.MSHFlexGrid1.Col = 4
                        myform.MSHFlexGrid1.Row = myform.MSHFlexGrid1.Rows - 1
                        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                        myform.MSHFlexGrid1.CellFontBold = True

                        ' Clearing rgrouptitle1 forces the status check below to open a new status
                        ' block for the party's first row, even when its status equals the
                        ' previous party's last one. Clearing the remembered number, date, party
                        ' and city makes the party's first line show them.
                        QtyP = 0
                        FreeQtyP = 0
                        ValAP = 0
                        TotQtyP = 0
                        DisAP = 0
                        TaxAMTP = 0
                        AmtP = 0
                        QtyPg = 0
                        FreeQtyPg = 0
                        ValAPg = 0
                        totqtyPg = 0
                        DisAPg = 0
                        TaxAMTPg = 0
                        AmtPg = 0
                        rgrouptitle1 = ""
                        StatusCnt = 0
                        qSVNo = 0
                        qSVdt = ""
                        vCpno = ""
                        vcity = ""
                        VfinlPCnt = 0
                    End If
                    ' This is counted before rgrouptitle1 is updated below, so StatusCnt rises
                    ' once per status block within the party, starting at 1 for the first block.
                    If rgrouptitle = rs.Fields("pname").Value Then
                        If rgrouptitle1 <> rs.Fields("STATUS").Value Then
                            StatusCnt = StatusCnt + 1
                        End If
                    End If

                End If
                ' Status break: the same pattern one level down, closing the previous status block
                ' with its subtotal when it held more than one note.
                If rgrouptitle1 = "" Or rgrouptitle1 <> rs.Fields("STATUS").Value Then
                    If rgrouptitle1 <> "" Then
                        If prtotCnt > 1 Then
                            'Add Status Total
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            rowno = myform.MSHFlexGrid1.Rows - 1
                            If grp Then
                                myform.MSHFlexGrid1.TextMatrix(rowno, 4) = rgrouptitle1 & " Total: " & prtotCnt
                            Else
                                myform.MSHFlexGrid1.TextMatrix(rowno, 2) = rgrouptitle1 & " Total: " & prtotCnt
                            End If
                            myform.MSHFlexGrid1.TextMatrix(rowno, 8) = CStr(QtyPg)
                            myform.MSHFlexGrid1.TextMatrix(rowno, 9) = CStr(FreeQtyPg)
                            myform.MSHFlexGrid1.TextMatrix(rowno, 10) = CStr(totqtyPg)
                            myform.MSHFlexGrid1.TextMatrix(rowno, 12) = Format(ValAPg, "#0.00")
                            myform.MSHFlexGrid1.TextMatrix(rowno, 15) = Format(DisAPg, "#0.00")
                            myform.MSHFlexGrid1.TextMatrix(rowno, 17) = Format(TaxAMTPg, "#0.00")
                            myform.MSHFlexGrid1.TextMatrix(rowno, 18) = Format(AmtPg, "#0.00")
                            For col = 0 To myform.MSHFlexGrid1.Cols - 1
                                myform.MSHFlexGrid1.Col = col
                                myform.MSHFlexGrid1.Row = rowno
                                myform.MSHFlexGrid1.CellFontItalic = True
                            Next
                        End If
                        prtotCnt = 0
                    End If
                    ' The heading maps B to BREAKAGE, E to EXPIRY, and every other code, P
                    ' included, to PRICE DIFF. It goes in column 4 when grouped and column 2
                    ' otherwise.
                    If rgrouptitle1 <> rs.Fields("STATUS").Value Then
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        rowno = 0
                        rowno = myform.MSHFlexGrid1.Rows - 1
                        If rs.Fields("STATUS").Value = "B" Then
                            rstatus = "BREAKAGE"
                        ElseIf rs.Fields("STATUS").Value = "E" Then
                            rstatus = "EXPIRY"
                        ElseIf rs.Fields("STATUS").Value = "P" Then
                            rstatus = "PRICE DIFF"
                        Else
                            rstatus = "PRICE DIFF"
                        End If
                        If grp Then
                            myform.MSHFlexGrid1.TextMatrix(rowno, 4) = rstatus
                            myform.MSHFlexGrid1.Col = 4
                        Else
                            myform.MSHFlexGrid1.TextMatrix(rowno, 2) = rstatus
                            myform.MSHFlexGrid1.Col = 2
                        End If
                        myform.MSHFlexGrid1.Row = rowno
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.CellFontItalic = True
                    End If
                    ' Status totals and the remembered note fields restart, so the block's first
                    ' line shows its credit number, date, party and city.
                    rgrouptitle1 = rs.Fields("STATUS").Value
                    QtyPg = 0
                    FreeQtyPg = 0
                    ValAPg = 0
                    totqtyPg = 0
                    DisAPg = 0
                    TaxAMTPg = 0
                    AmtPg = 0
                    qSVNo = 0
                    qSVdt = ""
                    vCpno = ""
                    vcity = ""
                End If

                ' Each detail line gets its own row. Credit number, date, party and city are
                ' written only when they differ from the line above, so a note of three lines
                ' shows them on its first line only.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                rowno = 0
                rowno = myform.MSHFlexGrid1.Rows - 1
                ' The three note counters rise only when the credit number changes, so they count
                ' notes, not lines. A note whose lines fall in two status blocks is counted in
                ' each block, because the status break clears qSVNo.
                If qSVNo = 0 Or qSVNo <> rs.Fields("creditno").Value Then
                    myform.MSHFlexGrid1.TextMatrix(rowno, 0) = rs.Fields("creditno").Value
                    qSVNo = rs.Fields("creditno").Value
                    qSVdt = ""
                    vCpno = ""
                    vcity = ""
                    vfinlcnt = vfinlcnt + 1
                    prtotCnt = prtotCnt + 1
                    VfinlPCnt = VfinlPCnt + 1
                End If
                ' The date, party and city are also shown again for every new credit note, since
                ' their remembered values are cleared whenever the number changes.
                If qSVdt = "" Or qSVdt <> Format(rs.Fields("creditdate").Value, "dd/MM/yy") Then
                    myform.MSHFlexGrid1.TextMatrix(rowno, 1) = Format(rs.Fields("creditdate").Value, "dd/MM/yy")
                    qSVdt = Format(rs.Fields("creditdate").Value, "dd/MM/yy")
                End If
                If vCpno = "" Or vCpno <> rs.Fields("pname").Value Then
                    myform.MSHFlexGrid1.TextMatrix(rowno, 2) = rs.Fields("pname").Value
                    vCpno = rs.Fields("pname").Value
                End If
                If vcity = "" Or vcity <> IIf(IsDBNull(rs.Fields("city").Value) = True, "", rs.Fields("city").Value) Then
                    myform.MSHFlexGrid1.TextMatrix(rowno, 3) = IIf(IsDBNull(rs.Fields("city").Value) = True, "", rs.Fields("city").Value)
                    vcity = IIf(IsDBNull(rs.Fields("city").Value) = True, "", rs.Fields("city").Value)
                End If
                myform.MSHFlexGrid1.TextMatrix(rowno, 4) = rs.Fields("productname").Value
                myform.MSHFlexGrid1.TextMatrix(rowno, 5) = rs.Fields("companyname").Value
                myform.MSHFlexGrid1.TextMatrix(rowno, 6) = IIf(IsDBNull(rs.Fields("batchno").Value) = True, "", rs.Fields("batchno").Value)
                myform.MSHFlexGrid1.TextMatrix(rowno, 7) = IIf(IsDBNull(rs.Fields("scheme").Value) = True, "", rs.Fields("scheme").Value)
                ' Whole quantities are shown as stored, and fractional ones with one to four
                ' decimals. For example, 2.5 is reformatted because CInt rounds it to 2, which
                ' differs from 2.5.
                If CInt(rs.Fields("quantity").Value) <> CDbl(rs.Fields("quantity").Value) Then
                    myform.MSHFlexGrid1.TextMatrix(rowno, 8) = Format(rs.Fields("quantity").Value, "#0.0###")
                Else
                    myform.MSHFlexGrid1.TextMatrix(rowno, 8) = rs.Fields("quantity").Value
                End If
                ' Each line adds to the party, grand and status totals at once.
                QtyP = QtyP + rs.Fields("quantity").Value
                QtyG = QtyG + rs.Fields("quantity").Value
                QtyPg = QtyPg + rs.Fields("quantity").Value

                If CInt(rs.Fields("quantityfree").Value) <> CDbl(rs.Fields("quantityfree").Value) Then
                    myform.MSHFlexGrid1.TextMatrix(rowno, 9) = Format(rs.Fields("quantityfree").Value, "#0.0###")
                Else
                    myform.MSHFlexGrid1.TextMatrix(rowno, 9) = rs.Fields("quantityfree").Value
                End If
                FreeQtyP = FreeQtyP + rs.Fields("quantityfree").Value
                FreeG = FreeG + rs.Fields("quantityfree").Value
                FreeQtyPg = FreeQtyPg + rs.Fields("quantityfree").Value
                ' TOT QTY is quantity plus free quantity, with a null free quantity counting as 0;
                ' for example, 10 + 2.5 gives 12.5. The sum is written first and then reformatted
                ' from the cell text when it is not whole.
                myform.MSHFlexGrid1.TextMatrix(rowno, 10) = rs.Fields("quantity").Value + IIf(IsDBNull(rs.Fields("quantityfree").Value) = True, 0, rs.Fields("quantityfree").Value)
                If CInt(Val(myform.MSHFlexGrid1.TextMatrix(rowno, 10))) <> Val(myform.MSHFlexGrid1.TextMatrix(rowno, 10)) Then
                    myform.MSHFlexGrid1.TextMatrix(rowno, 10) = Format(Val(myform.MSHFlexGrid1.TextMatrix(rowno, 10)), "#0.0###")
                End If

                ' These totals, like the money totals below, are summed from the cell text with
                ' Val, so each adds exactly the value shown, already rounded to the displayed
                ' decimals.
                TotQtyP = TotQtyP + Val(myform.MSHFlexGrid1.TextMatrix(rowno, 10))
                totqtyG = totqtyG + Val(myform.MSHFlexGrid1.TextMatrix(rowno, 10))
                totqtyPg = totqtyPg + Val(myform.MSHFlexGrid1.TextMatrix(rowno, 10))

                myform.MSHFlexGrid1.TextMatrix(rowno, 11) = Format(rs.Fields("mrp").Value, "#0.00")
                ' MRP VALUE is (quantity + free) × MRP; for example, (10 + 2) × 15.50 gives
                ' 186.00.
                myform.MSHFlexGrid1.TextMatrix(rowno, 12) = Format((rs.Fields("quantity").Value + IIf(IsDBNull(rs.Fields("quantityfree").Value) = True, 0, rs.Fields("quantityfree").Value)) * rs.Fields("mrp").Value, "#0.00")
                ValAP = ValAP + Val(myform.MSHFlexGrid1.TextMatrix(rowno, 12))
                ValG = ValG + Val(myform.MSHFlexGrid1.TextMatrix(rowno, 12))
                ValAPg = ValAPg + Val(myform.MSHFlexGrid1.TextMatrix(rowno, 12))
                myform.MSHFlexGrid1.TextMatrix(rowno, 13) = Format(rs.Fields("netrate").Value, "#0.00")
                myform.MSHFlexGrid1.TextMatrix(rowno, 14) = IIf(IsDBNull(rs.Fields("discountper").Value) = True, "", rs.Fields("discountper").Value)
                myform.MSHFlexGrid1.TextMatrix(rowno, 15) = Format(rs.Fields("discount").Value, "#0.00")
                DisAP = DisAP + Val(myform.MSHFlexGrid1.TextMatrix(rowno, 15))
                DisG = DisG + Val(myform.MSHFlexGrid1.TextMatrix(rowno, 15))
                DisAPg = DisAPg + Val(myform.MSHFlexGrid1.TextMatrix(rowno, 15))
                myform.MSHFlexGrid1.TextMatrix(rowno, 16) = IIf(IsDBNull(rs.Fields("taxtype").Value) = True, "", rs.Fields("taxtype").Value)
                myform.MSHFlexGrid1.TextMatrix(rowno, 17) = Format(rs.Fields("taxamount").Value, "#0.00")
                TaxAMTP = TaxAMTP + Val(myform.MSHFlexGrid1.TextMatrix(rowno, 17))
                TaxAMTG = TaxAMTG + Val(myform.MSHFlexGrid1.TextMatrix(rowno, 17))
                TaxAMTPg = TaxAMTPg + Val(myform.MSHFlexGrid1.TextMatrix(rowno, 17))
                myform.MSHFlexGrid1.TextMatrix(rowno, 18) = Format(rs.Fields("amount").Value, "#0.00")
                AmtP = AmtP + Val(myform.MSHFlexGrid1.TextMatrix(rowno, 18))
                AmtG = AmtG + Val(myform.MSHFlexGrid1.TextMatrix(rowno, 18))
                AmtPg = AmtPg + Val(myform.MSHFlexGrid1.TextMatrix(rowno, 18))
                ' The same status mapping as the block heading is repeated on every line in the
                ' STATUS column.
                If rs.Fields("STATUS").Value = "B" Then
                    rstatus = "BREAKAGE"
                ElseIf rs.Fields("STATUS").Value = "E" Then
                    rstatus = "EXPIRY"
                ElseIf rs.Fields("STATUS").Value = "P" Then
                    rstatus = "PRICE DIFF"
                Else
                    rstatus = "PRICE DIFF"
                End If
                myform.MSHFlexGrid1.TextMatrix(rowno, 19) = rstatus

                ' Counts detail lines; only the ungrouped grand total checks this count.
                VfinlSCnt = VfinlSCnt + 1
                rs.MoveNext()
            Loop

            ' No break follows the last row, so the final status subtotal and, when grouped, the
            ' final party total are written here under the same more-than-one rules.
            If prtotCnt > 1 Then
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                rowno = myform.MSHFlexGrid1.Rows - 1
                If grp Then
                    myform.MSHFlexGrid1.TextMatrix(rowno, 4) = rgrouptitle1 & " Total: " & prtotCnt
                Else
                    myform.MSHFlexGrid1.TextMatrix(rowno, 2) = rgrouptitle1 & " Total: " & prtotCnt
                End If
                myform.MSHFlexGrid1.TextMatrix(rowno, 8) = QtyPg
                myform.MSHFlexGrid1.TextMatrix(rowno, 9) = FreeQtyPg
                myform.MSHFlexGrid1.TextMatrix(rowno, 10) = totqtyPg
                myform.MSHFlexGrid1.TextMatrix(rowno, 12) = Format(ValAPg, "#0.00")
                myform.MSHFlexGrid1.TextMatrix(rowno, 15) = Format(DisAPg, "#0.00")
                myform.MSHFlexGrid1.TextMatrix(rowno, 17) = Format(TaxAMTPg, "#0.00")
                myform.MSHFlexGrid1.TextMatrix(rowno, 18) = Format(AmtPg, "#0.00")
                For col = 0 To myform.MSHFlexGrid1.Cols - 1
                    myform.MSHFlexGrid1.Col = col
                    myform.MSHFlexGrid1.Row = rowno
                    myform.MSHFlexGrid1.CellFontItalic = True
                Next
            End If
            If grp Then
                If VfinlPCnt > 1 Then
                    If StatusCnt > 1 Then
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        rowno = myform.MSHFlexGrid1.Rows - 1
                        myform.MSHFlexGrid1.TextMatrix(rowno, 4) = "Party Total: " & VfinlPCnt
                        myform.MSHFlexGrid1.TextMatrix(rowno, 8) = QtyP
                        myform.MSHFlexGrid1.TextMatrix(rowno, 9) = FreeQtyP
                        myform.MSHFlexGrid1.TextMatrix(rowno, 10) = TotQtyP
                        myform.MSHFlexGrid1.TextMatrix(rowno, 12) = Format(ValAP, "#0.00")
                        myform.MSHFlexGrid1.TextMatrix(rowno, 15) = Format(DisAP, "#0.00")
                        myform.MSHFlexGrid1.TextMatrix(rowno, 17) = Format(TaxAMTP, "#0.00")
                        myform.MSHFlexGrid1.TextMatrix(rowno, 18) = Format(AmtP, "#0.00")
                        For col = 0 To myform.MSHFlexGrid1.Cols - 1
                            myform.MSHFlexGrid1.Col = col
                            myform.MSHFlexGrid1.Row = rowno
                            myform.MSHFlexGrid1.CellFontItalic = True
                        Next
                    End If
                End If

                ' Grand Total
                If vfinlcnt > 0 Then
                    ' Three rows are added and the total goes in the middle one, leaving a blank
                    ' row before and after it. For example, a 20-row grid grows to 23 and the
                    ' total lands on row 21.
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 3
                    rowno = myform.MSHFlexGrid1.Rows - 2
                    myform.MSHFlexGrid1.TextMatrix(rowno, 4) = "Grand Total: " & vfinlcnt
                    myform.MSHFlexGrid1.TextMatrix(rowno, 8) = QtyG
                    myform.MSHFlexGrid1.TextMatrix(rowno, 9) = FreeG
                    myform.MSHFlexGrid1.TextMatrix(rowno, 10) = totqtyG
                    myform.MSHFlexGrid1.TextMatrix(rowno, 12) = Format(ValG, "#0.00")
                    myform.MSHFlexGrid1.TextMatrix(rowno, 15) = Format(DisG, "#0.00")
                    myform.MSHFlexGrid1.TextMatrix(rowno, 17) = Format(TaxAMTG, "#0.00")
                    myform.MSHFlexGrid1.TextMatrix(rowno, 18) = Format(AmtG, "#0.00")

                    ' Only the label cell and the numeric total columns are highlighted yellow and
                    ' bold.
                    myform.MSHFlexGrid1.Row = rowno
                    myform.MSHFlexGrid1.Col = 4
                    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Col = 8
                    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Col = 9
                    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Col = 10
                    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Col = 12
                    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Col = 15
                    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Col = 17
                    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Col = 18
                    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    myform.MSHFlexGrid1.CellFontBold = True
                End If

                ' Grouped mode hides the party and city columns by zero width, since the party
                ' already appears as a heading row.
                myform.MSHFlexGrid1.ColWidth(2) = 0
                myform.MSHFlexGrid1.ColWidth(3) = 0
            Else
                ' The ungrouped grand total puts its label in the party column. It is written
                ' whenever any line was read, and its label shows the credit-note count, not the
                ' line count.
                If VfinlSCnt > 0 Then
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 3
                    rowno = myform.MSHFlexGrid1.Rows - 2
                    myform.MSHFlexGrid1.TextMatrix(rowno, 2) = "Grand Total: " & vfinlcnt
                    myform.MSHFlexGrid1.TextMatrix(rowno, 8) = QtyG
                    myform.MSHFlexGrid1.TextMatrix(rowno, 9) = FreeG
                    myform.MSHFlexGrid1.TextMatrix(rowno, 10) = totqtyG
                    myform.MSHFlexGrid1.TextMatrix(rowno, 12) = Format(ValG, "#0.00")
                    myform.MSHFlexGrid1.TextMatrix(rowno, 15) = Format(DisG, "#0.00")
                    myform.MSHFlexGrid1.TextMatrix(rowno, 17) = Format(TaxAMTG, "#0.00")
                    myform.MSHFlexGrid1.TextMatrix(rowno, 18) = Format(AmtG, "#0.00")
                    myform.MSHFlexGrid1.Row = rowno
                    myform.MSHFlexGrid1.Col = 2
                    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Col = 8
                    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Col = 9
                    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Col = 10
                    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Col = 12
                    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Col = 15
                    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Col = 17
                    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Col = 18
                    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    myform.MSHFlexGrid1.CellFontBold = True
                End If
            End If
        End If
        ' This runs whether or not rows came back, since the recordset was opened in either case.
        rs.Close()
        ' Row 0 becomes the fixed header again once all rows exist.
        myform.MSHFlexGrid1.FixedCols = 0
        myform.MSHFlexGrid1.FixedRows = 1
        ' The starting selection is the first party heading (row 2, column 4) when grouped, and
        ' the first data cell otherwise.
        If grp Then
            myform.MSHFlexGrid1.Col = 4
            myform.MSHFlexGrid1.Row = 2
        Else
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.Row = 1
        End If

        Subtitle = "Replacement In"
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, _
        myform.Label3.Font.size, System.Drawing.FontStyle.Bold)

        ' The label shows cdt1 and cdt2 in dd/MM/yy form; only its first 200 characters go to the
        ' user log.
        myform.Label3.Text = Subtitle & " Bill Copy Register From: " & Format(cdt1, "dd/MM/yy") & " To: " & Format(cdt2, "dd/MM/yy")

        myform.Text = Subtitle & " Bill Copy Register"

        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        myform.Show()
        ' State 1 is adStateOpen, so the connection is closed only if it was opened.
        If conn.State = 1 Then conn.Close()

    End Sub
End Class
