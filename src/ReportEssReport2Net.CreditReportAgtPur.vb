' Lists sale lines and transfer-out lines in a date range whose computed net selling rate is below
' the net rate stored in the stock table for the same product and batch, and writes them into a
' grid on the passed form. For each line it runs a stock query for that product and batch,
' compares the rates, and for each line that qualifies it looks up the earliest purchase or
' transfer-in document of that batch to show where the stock came from. The sale and transfer-out
' sections fill the same grid in turn, each ending with a highlighted total of rate differences. A
' running row counter shared by both sections decides where each row is written. A PARAMETER
' recordset stays open throughout to supply document prefixes.
Imports ADODB

Partial Public Class ReportEssReport2Net


    ''' <summary>
    ''' Fills myform.MSHFlexGrid1 and captions myform.Label3, both reached late-bound through an
    ''' Object, so the form must expose those members. cdt1 and cdt2 are used only for caption text.
    ''' p_Dt1 and p_Dt2 are spliced into the SQL as date literals, so they must already be in a form
    ''' the database accepts. SALE = 1 and TOUT = 1 each turn on one section of the report.
    ''' </summary>
    Public Sub CreditReportAgtPur(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal SALE As Integer, ByVal TOUT As Integer, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Any failing statement is skipped and execution carries on at the next line. A null
        ' field, a missing PARAMETER column or a failed query therefore leaves earlier values or
        ' blank cells in place instead of stopping the report.
        On Error Resume Next
        Dim c_ErrLog As New clsPmsErrorLog
        ' Every query in the method runs on this one connection. It is closed at the end, or early
        ' when the user cancels from the progress window.
        Dim con As New ADODB.Connection
        con.Open(constring)
        Dim rec1 As ADODB.Recordset
        Dim rec2 As ADODB.Recordset
        Dim rec3 As ADODB.Recordset
        Dim rec4 As ADODB.Recordset
        Dim rec5 As ADODB.Recordset
        Dim rec6 As ADODB.Recordset
        Dim rec7 As ADODB.Recordset
        Dim rec8 As ADODB.Recordset
        Dim p_sql As String
        Dim sql As String
        Dim p_Uid As Integer
        Dim p_Row As Integer
        Dim p_RowPoint As Long
        Dim p_IntPoint As Integer
        Dim p_GrpCaption As String
        Dim p_cption As String
        Dim DISPg() As String
        Dim p_vardis As Double
        rec1 = New ADODB.Recordset
        rec2 = New ADODB.Recordset
        rec3 = New ADODB.Recordset
        rec4 = New ADODB.Recordset
        rec5 = New ADODB.Recordset
        rec6 = New ADODB.Recordset
        rec7 = New ADODB.Recordset
        rec8 = New ADODB.Recordset
        Dim phk As Double
        Dim pdis As Double
        Dim pfnet As Double
        Dim psp As Double
        Dim psamt As Double
        Dim patot
        Dim p_dis As Double
        Dim ppramt, ptamt As Double
        Dim ppr As Double
        Dim ppt As Double
        Dim pspr As Double
        Dim pint As Integer
        Dim ptflg As String
        Dim puid1 As Integer
        Dim pscm As Double
        Dim ppsp As Double
        Dim pfr As Double
        Dim ppspr As Double
        Dim DISPgnext()
        Dim puid As Integer

        ' LetterFormat 0 shows the form on screen; any other value fills the grid on a hidden
        ' form.
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| RATE LIST ANALYSIS ||"
        ' The heading uses two-digit-year dates. The same text, cut to 200 characters, is later
        ' written to the user log.
        myform.Label3.Text = "RATE DIFF ANALYSIS FROM : " & Format(cdt1, "dd/MM/yy") & " To" & Format(cdt2, "dd/MM/yy")
        With myform
            p_sql = "SELECT * FROM PARAMETER"
            rec5 = Nothing
            rec5 = New ADODB.Recordset
            ' A static cursor is opened on PARAMETER and kept open until the end of the method.
            ' Its current (first) row supplies the tinreportword and toutreportword prefixes used
            ' in the document columns.
            rec5.Open(p_sql, con, ADODB.CursorTypeEnum.adOpenStatic)
            ' Slot 0 is left empty so that entries 1 to 22 map onto grid columns 0 to 21 in the
            ' loop below. The batch column heading comes from BatchName.
            DISPg = {Nothing, "INV NO", "INV DATE", "PARTY", "PRODUCT", "COMPANY", BatchName(constring), "QTY", "FREE", "SALE NET", "S AMT", "PUR NET", "P AMT", "DIFF AMT", "SALE RATE", "AMT", "PUR RATE", "AMT", "TRADE", "RECEIPT NO", "RECEIPT DATE", "P INV NO", "P INV DATE"}
            p_IntPoint = 0
            ' Row 0 is the fixed header. Two spare rows are kept beyond the data, and the final
            ' trim removes them again.
            .MSHFlexGrid1.Rows = 3
            .MSHFlexGrid1.set_Cols(22)

            .MSHFlexGrid1.Fixedrows = 1

            ' Writes header text: column p_IntPoint - 1 takes DISPg(p_IntPoint).
            For p_IntPoint = 1 To 22
                .MSHFlexGrid1.set_TextMatrix(0, p_IntPoint - 1, DISPg(p_IntPoint))
            Next p_IntPoint
            ' Column widths are in twips, the unit MSHFlexGrid uses.
            .MSHFlexGrid1.set_ColWidth(0, 1200)
            .MSHFlexGrid1.set_ColWidth(1, 1100)
            .MSHFlexGrid1.set_ColWidth(2, 2500)
            .MSHFlexGrid1.set_ColWidth(3, 2500)
            .MSHFlexGrid1.set_ColWidth(4, 2500)
            .MSHFlexGrid1.set_ColWidth(5, 1500)
            .MSHFlexGrid1.set_ColWidth(6, 1200)
            .MSHFlexGrid1.set_ColWidth(7, 1200)
            .MSHFlexGrid1.set_ColWidth(8, 1500)
            .MSHFlexGrid1.set_ColWidth(9, 1500)
            .MSHFlexGrid1.set_ColWidth(10, 1500)
            .MSHFlexGrid1.set_ColWidth(11, 1500)
            .MSHFlexGrid1.set_ColWidth(12, 1500)
            .MSHFlexGrid1.set_ColWidth(13, 1500)
            .MSHFlexGrid1.set_ColWidth(14, 1500)
            .MSHFlexGrid1.set_ColWidth(15, 1500)
            .MSHFlexGrid1.set_ColWidth(16, 1500)
            .MSHFlexGrid1.set_ColWidth(17, 1300)
            .MSHFlexGrid1.set_ColWidth(18, 1500)
            .MSHFlexGrid1.set_ColWidth(19, 1700)
            .MSHFlexGrid1.set_ColWidth(20, 1300)
            .MSHFlexGrid1.set_ColWidth(21, 1400)

            ' Alignment 1 is left-centre, used for the text columns 0-5 and the document columns
            ' 18-21. Alignment 7 is right-centre, used for the numeric columns 6-17. Each column
            ' is set for both its data cells and its header cell.
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(0, 1)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(1, 1)
            .MSHFlexGrid1.set_ColAlignment(2, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(2, 1)
            .MSHFlexGrid1.set_ColAlignment(3, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(3, 1)
            .MSHFlexGrid1.set_ColAlignment(4, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(4, 1)
            .MSHFlexGrid1.set_ColAlignment(5, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(5, 1)
            .MSHFlexGrid1.set_ColAlignment(6, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(6, 7)
            .MSHFlexGrid1.set_ColAlignment(7, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(7, 7)
            .MSHFlexGrid1.set_ColAlignment(8, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(8, 7)
            .MSHFlexGrid1.set_ColAlignment(9, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(9, 7)
            .MSHFlexGrid1.set_ColAlignment(10, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(10, 7)
            .MSHFlexGrid1.set_ColAlignment(11, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(11, 7)
            .MSHFlexGrid1.set_ColAlignment(12, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(12, 7)
            .MSHFlexGrid1.set_ColAlignment(13, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(13, 7)
            .MSHFlexGrid1.set_ColAlignment(14, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(14, 7)
            .MSHFlexGrid1.set_ColAlignment(15, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(15, 7)
            .MSHFlexGrid1.set_ColAlignment(16, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(16, 7)
            .MSHFlexGrid1.set_ColAlignment(17, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(17, 7)
            .MSHFlexGrid1.set_ColAlignment(18, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(18, 1)
            .MSHFlexGrid1.set_ColAlignment(19, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(19, 1)
            .MSHFlexGrid1.set_ColAlignment(20, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(20, 1)
            .MSHFlexGrid1.set_ColAlignment(21, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(21, 1)
            ' p_IntPoint is the next grid row to write. Both sections share it, so transfer-out
            ' rows continue below the sale rows and their total.
            p_IntPoint = 1

            Dim pamt As Double
            ' Running sum of the rounded difference amounts (column 12) for the current section.
            pamt = 0
            If SALE = 1 Then
                ' Each sale line with positive quantity in the date range, ordered by date and
                ' then csno. The left joins keep a line even when its party, product or company
                ' row is missing; those cells then get a null.
                p_sql = ("SELECT saledetail.pno1,saledetail.batchno,saledetail.invno,saledetail.rate,saledetail.quantity,saledetail.freequantity,saledetail.discountper,saledetail.discount,saledetail.discountrs,sale.invdate,PARTY1.pname AS PNAME1, product.pname AS PRODUCTNAME,PARTY2.pname AS COMPANY1,sale.csno FROM ((((saledetail INNER JOIN sale ON sale.invno=saledetail.invno)LEFT JOIN party AS PARTY1  ON party1.pcode=sale.pcode)LEFT JOIN product ON product.pno1=saledetail.pno1)LEFT JOIN party AS PARTY2 ON PARTY2.pcode=product.company)where sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and quantity>0 order by sale.invdate,sale.csno")
                rec3 = Nothing
                rec3 = New ADODB.Recordset
                rec3.Open(p_sql, con, ADODB.CursorTypeEnum.adOpenStatic)

                ' The static cursor makes RecordCount exact, so this test and the later total-row
                ' test reflect the real number of lines.
                If rec3.RecordCount > 0 Then

                    rec3.MoveFirst()
                End If
                Dim recless As Boolean
                Dim i As Long
                Dim totcols As Long
                Dim totcol As Integer
                totcols = rec3.RecordCount
                While Not rec3.EOF
                    Dim vatper As Double
                    ' AbsolutePosition is 1-based. The first record opens the progress window and
                    ' stores its handle in puid. Each later record first asks whether the user has
                    ' cancelled.
                    totcol = rec3.AbsolutePosition
                    i = totcol
                    Dim rptword As String
                    rptword = " Rate List Analysis , Rate Diff From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    If Val(i) = 1 Then
                        puid = pmsSetProcess("Please Wait !!! Preparing Report.....", rptword)
                    Else
                        ' On cancel the progress window and the connection are closed and the
                        ' method returns. The rows already written stay in the grid, and no total
                        ' row is added.
                        If pmsProcessStatus(puid, "") Then
                            Call pmsCloseProcess(puid)
                            con.Close()
                            Exit Sub
                        End If
                    End If
                    Dim wword As String
                    Dim pcol As String
                    Dim ppcode As String
                    Dim pinvno As String
                    Dim pbatchno As String
                    Dim gno1 As Double
                    wword = "Gathering Information....."
                    gno1 = (rec3.Fields("pno1").Value)
                    pbatchno = rec3.Fields("batchno").Value
                    pinvno = rec3.Fields("invno").Value
                    ' Str gives a leading space for positive numbers, which LTrim/RTrim remove.
                    ' Single quotes in the batch number are doubled so it stays a valid SQL string
                    ' literal.
                    p_sql = "select stock.* from stock where pno1=" & LTrim(RTrim(Str(gno1))) & " and batchno='" & Replace(LTrim(RTrim(pbatchno)), "'", "''") & "'"
                    rec6 = Nothing
                    rec6 = New ADODB.Recordset
                    rec6.Open(p_sql, con, ADODB.CursorTypeEnum.adOpenStatic)

                    If rec6.RecordCount > 0 Then

                        rec6.MoveFirst()
                    End If
                    Dim netrate, srat As Double
                    netrate = 0
                    ' The rate is rounded to two decimals through Format, and the string is
                    ' converted back to Double. The line amount is then built from this rounded
                    ' rate.
                    srat = Format(rec3.Fields("rate").Value, "########0.00")
                    Dim qty, free As Double
                    qty = (rec3.Fields("quantity").Value)
                    free = rec3.Fields("freequantity").Value
                    qty = qty

                    Dim srate1, amt, spcl, ad As Double
                    amt = srat * qty
                    Dim dispc, disc As Double
                    dispc = (rec3.Fields("discountper").Value)
                    disc = (rec3.Fields("discount").Value)
                    ad = 0
                    ' With a percentage discount, the discount is the rounded percentage of the
                    ' amount plus the fixed discountrs. Example: rate 10, qty 10, discountper 5,
                    ' discountrs 3 gives amt 100 and ad 5.00 + 3 = 8.00.
                    If dispc <> 0 Then
                        ad = Format((amt * dispc / 100), "########0.00")
                        ad = Format(ad + rec3.Fields("discountrs").Value, "#######0.00")
                    Else
                        ' With no percentage discount, ad takes p_dis. Nothing in this method
                        ' assigns p_dis, so it stays 0, and discountrs is not applied on this
                        ' path.
                        p_vardis = 0
                        ad = p_dis
                    End If
                    Dim sp As Double
                    sp = 0
                    ' Free quantity spreads the discounted value over all units given. From the
                    ' example above with free 2: (100 + 0 - 8) / (10 + 2) = 7.6667, shown as 7.67.
                    ' The query's quantity>0 filter keeps qty above zero.
                    netrate = ((amt + sp - ad) / (qty + free))
                    ' Only the first stock row for this product and batch is compared. Lines with
                    ' no stock row, or selling at or above the stock net rate, add nothing to the
                    ' grid.
                    If rec6.RecordCount > 0 AndAlso netrate < rec6.Fields("netrate").Value Then
                        ' Column 0 carries "Dist-" followed by the trimmed sale invoice number.
                        .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 0, "Dist-" & LTrim(RTrim(rec3.Fields("invno").Value)))
                        .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 1, Format(rec3.Fields("invdate").Value, "dd/MM/yy"))
                        .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 2, rec3.Fields("pname1").Value)
                        .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 3, rec3.Fields("pRODUCTNAME").Value)
                        .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 4, rec3.Fields("COMPANY1").Value)
                        .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 5, rec3.Fields("batchno").Value)
                        .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 6, rec3.Fields("quantity").Value)
                        .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 7, Format(rec3.Fields("freequantity").Value, "########0.0"))
                        .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 8, Format(netrate, "########0.00"))
                        .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 9, Format(netrate * rec3.Fields("quantity").Value, "########0.00"))
                        .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 10, Format(rec6.Fields("netrate").Value, "########0.00"))
                        .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 11, Format(rec6.Fields("netrate").Value * rec3.Fields("quantity").Value, "########0.00"))
                        ' The difference uses quantity without free goods. Example: stock net rate
                        ' 9 and qty 10 give 90 - 76.67 = 13.33.
                        .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 12, Format((rec3.Fields("quantity").Value * rec6.Fields("netrate").Value) - (netrate * rec3.Fields("quantity").Value), "########0.00"))

                        ' Format returns a string, which is converted back to Double for the
                        ' addition. The total is therefore the sum of the same two-decimal values
                        ' shown in column 12.
                        pamt = pamt + Format((rec3.Fields("quantity").Value * rec6.Fields("netrate").Value) - (netrate * rec3.Fields("quantity").Value), "########0.00")
                        .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 13, Format(rec3.Fields("rate").Value, "########0.00"))
                        .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 14, Format(rec3.Fields("rate").Value * rec3.Fields("quantity").Value, "########0.00"))
                        .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 15, Format(rec6.Fields("purchaserate").Value, "########0.00"))
                        .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 16, Format(rec6.Fields("purchaserate").Value * rec3.Fields("quantity").Value, "########0.00"))
                        ' Column 17 is left blank when the stock row has no trade rate.
                        If IsDBNull(rec6.Fields("traderate").Value) = False Then
                            .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 17, Format(rec6.Fields("traderate").Value, "########0.00"))
                        End If

                        Dim pc1 As Integer
                        pc1 = 0

                        ' Finds purchases of this batch ordered by purchase sno. Only the first
                        ' row, the lowest sno, fills columns 18-21 as "Pur-" plus that sno.
                        p_sql = "select purchase.sno,purchase.sdate,purchase.invno,purchase.invdate from (purchasedetail INNER JOIN PURCHASE ON purchase.sno=purchasedetail.sno) where pno1=" & LTrim(RTrim(Str(gno1))) & " and batchno='" & Replace(LTrim(RTrim(pbatchno)), "'", "''") & "' order by PURCHASE.sno"

                        rec7 = Nothing
                        rec7 = New ADODB.Recordset
                        rec7.Open(p_sql, con, ADODB.CursorTypeEnum.adOpenStatic)

                        If rec7.RecordCount > 0 Then

                            rec7.MoveFirst()
                            .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 18, "Pur-" & LTrim(RTrim(rec7.Fields("sno").Value)))
                            .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 19, Format(rec7.Fields("sdate").Value, "dd/MM/yy"))
                            .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 20, rec7.Fields("invno").Value)
                            .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 21, Format(rec7.Fields("invdate").Value, "dd/MM/yy"))

                            pc1 = 1
                        End If

                        ' Each lookup recordset is closed and released straight away, since a new
                        ' one is created for every qualifying line.
                        If IsNothing(rec7) = False Then
                            If rec7.State = 1 Then
                                rec7.Close()
                            End If
                            rec7 = Nothing
                        End If

                        ' The transfer-in lookup runs after the purchase lookup. When both exist,
                        ' the transfer-in data overwrites columns 18-21.
                        p_sql = "select transferindetail.*,TRANSFERIN.SDATE,transferin.invno,TRANSFERIN.INVDATE from transferindetail INNER JOIN TRANSFERIN ON TRANSFERIN.SNO=TRANSFERINDETAIL.SNO where pno1=" & LTrim(RTrim(Str(gno1))) & " and batchno='" & Replace(LTrim(RTrim(pbatchno)), "'", "''") & "' order by TRANSFERIN.sno"
                        rec8 = Nothing
                        rec8 = New ADODB.Recordset
                        rec8.Open(p_sql, con, ADODB.CursorTypeEnum.adOpenStatic)

                        If rec8.RecordCount > 0 Then

                            rec8.MoveFirst()
                            .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 18, rec5.Fields("tinreportword").Value + "-" + LTrim(RTrim(rec8.Fields("sno").Value)))
                            .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 19, Format(rec8.Fields("sdate").Value, "dd/MM/yy"))
                            .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 20, rec8.Fields("invno").Value)
                            .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 21, Format(rec8.Fields("invdate").Value, "dd/MM/yy"))
                            pc1 = 1
                        End If
                        If IsNothing(rec8) = False Then
                            If rec8.State = 1 Then
                                rec8.Close()
                            End If
                            rec8 = Nothing
                        End If
                        ' pc1 stays 0 only when neither a purchase nor a transfer-in exists for
                        ' the batch, so the stock is marked as opening stock.
                        If pc1 = 0 Then
                            .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 18, "Opening Stock")
                        End If
                        rec6.MoveNext()
                        ' A row is added before the counter moves on. This keeps one spare row
                        ' beyond the last written row.
                        .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                        p_IntPoint = p_IntPoint + 1
                    End If
                    ' The stock recordset is closed for every source line, whether or not that
                    ' line qualified.
                    If IsNothing(rec6) = False Then
                        If rec6.State = 1 Then
                            rec6.Close()
                        End If
                        rec6 = Nothing
                    End If
                    rec3.MoveNext()
                End While
                ' Trace with N qualifying lines: Rows is N+3 and p_IntPoint is N+1. Here Rows
                ' becomes N+4 and the total goes in row N+2, leaving row N+1 blank. The block runs
                ' whenever there were sale lines, even if none qualified.
                If rec3.RecordCount > 0 Then
                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                    p_IntPoint = p_IntPoint + 1
                    ' Setting row and col first selects the cell that cellbackcolor then colours.
                    .MSHFlexGrid1.row = p_IntPoint
                    .MSHFlexGrid1.col = 11
                    .MSHFlexGrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 11, "TOTAL AMT : ")
                    .MSHFlexGrid1.row = p_IntPoint
                    .MSHFlexGrid1.col = 12
                    .MSHFlexGrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 12, Format(Val(pamt), "########0.00"))
                    ' Two more rows are added and the counter moves two rows on, so any
                    ' transfer-out rows start after one blank row and the final trim removes the
                    ' surplus.
                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 2
                    p_IntPoint = p_IntPoint + 2

                End If
                If IsNothing(rec3) = False Then
                    If rec3.State = 1 Then
                        rec3.Close()
                    End If
                    rec3 = Nothing
                End If
            End If


            Dim convdays As Integer
            If TOUT = 1 Then
                ' The total is reset so the transfer-out total counts only transfer-out lines.
                pamt = 0
                ' Same column set as the sale query, taken from transfer-out tables and ordered by
                ' invoice number, product and csno.
                p_sql = "SELECT transferoutdetail.pno1,transferoutdetail.batchno,transferoutdetail.invno,transferoutdetail.rate,transferoutdetail.quantity,transferoutdetail.freequantity,transferoutdetail.discountper,transferoutdetail.discount,transferoutdetail.discountrs,transferout.invdate,PARTY1.pname AS PNAME1, product.pname AS PRODUCTNAME,PARTY2.pname AS COMPANY1,transferout.csno FROM ((((transferoutdetail INNER JOIN transferout ON transferout.invno=transferoutdetail.invno)LEFT JOIN party AS PARTY1  ON party1.pcode=transferout.pcode)LEFT JOIN product ON product.pno1=transferoutdetail.pno1)LEFT JOIN party AS PARTY2 ON PARTY2.pcode=product.company) where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and quantity>0 order by TRANSFEROUT.invno,transferoutdetail.pno1,transferout.csno"

                rec4 = Nothing
                rec4 = New ADODB.Recordset
                rec4.Open(p_sql, con, ADODB.CursorTypeEnum.adOpenStatic)

                If rec4.RecordCount > 0 Then

                    rec4.MoveFirst()
                End If

                Dim gno1 As Double

                ' This loop does not check the progress window for a cancel request, so the
                ' transfer-out section always runs to the end.
                Do While rec4.EOF = False

                    Dim wword As String
                    Dim pcol As String
                    Dim ppcode As String
                    Dim ptin As String
                    Dim pinvno As String
                    Dim pd As String
                    Dim pbatchno As String
                    gno1 = (rec4.Fields("pno1").Value)
                    pbatchno = rec4.Fields("batchno").Value
                    pinvno = rec4.Fields("invno").Value
                    p_sql = "select stock.* from stock where pno1=" & LTrim(RTrim(Str(gno1))) & " and batchno='" & Replace(LTrim(RTrim(pbatchno)), "'", "''") & "'"
                    rec6 = Nothing
                    rec6 = New ADODB.Recordset
                    rec6.Open(p_sql, con, ADODB.CursorTypeEnum.adOpenStatic)

                    If rec6.RecordCount > 0 Then

                        rec6.MoveFirst()
                    End If
                    Dim netrate, srat As Double
                    netrate = 0
                    srat = Format(rec4.Fields("rate").Value, "########0.00")
                    Dim qty, free As Double
                    qty = (rec4.Fields("quantity").Value)
                    free = rec4.Fields("freequantity").Value
                    qty = qty

                    Dim srate1, amt, spcl, ad As Double
                    amt = srat * qty
                    Dim dispc, disc As Double
                    dispc = (rec4.Fields("discountper").Value)
                    disc = (rec4.Fields("discount").Value)
                    ad = 0
                    If dispc <> 0 Then
                        ad = Format((amt * dispc / 100), "########0.00")
                        ad = Format(ad + rec4.Fields("discountrs").Value, "#######0.00")
                    Else
                        p_vardis = 0
                        ad = p_dis
                    End If
                    Dim sp As Double
                    sp = 0
                    ' Same net-rate formula as the sale section, with the same two-decimal
                    ' rounding and the same discount rule.
                    netrate = ((amt + sp - ad) / (qty + free))
                    If rec6.RecordCount > 0 AndAlso netrate < rec6.Fields("netrate").Value Then
                        ' Column 0 prefixes the transfer-out number with the toutreportword value
                        ' from PARAMETER.
                        .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 0, rec5.Fields("toutreportword").Value + "-" + LTrim(RTrim(Str(rec4.Fields("invno").Value))))
                        .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 1, rec4.Fields("invdate").Value)
                        .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 2, rec4.Fields("pname1").Value)
                        .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 3, rec4.Fields("PRODUCTNAME").Value)
                        .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 4, rec4.Fields("COMPANY1").Value)
                        .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 5, rec4.Fields("batchno").Value)
                        .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 6, rec4.Fields("quantity").Value)
                        .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 7, Format(Val(rec4.Fields("freequantity").Value), "########0.0"))
                        .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 8, Format(netrate, "########0.00"))
                        .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 9, Format(netrate * Val(rec4.Fields("quantity").Value), "########0.00"))
                        .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 10, Format(rec6.Fields("netrate").Value, "########0.00"))
                        .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 11, Format(rec6.Fields("netrate").Value * rec4.Fields("quantity").Value, "########0.00"))
                        .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 12, Format((rec4.Fields("quantity").Value * rec6.Fields("netrate").Value) - (netrate * rec4.Fields("quantity").Value), "########0.00"))
                        pamt = pamt + Format((rec4.Fields("quantity").Value * rec6.Fields("netrate").Value) - (netrate * rec4.Fields("quantity").Value), "########0.00")
                        .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 13, Format(rec4.Fields("rate").Value, "########0.00"))
                        .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 14, Format(rec4.Fields("rate").Value * rec4.Fields("quantity").Value, "########0.00"))
                        .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 15, Format(rec6.Fields("purchaserate").Value, "########0.00"))
                        .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 16, Format(rec6.Fields("purchaserate").Value * rec4.Fields("quantity").Value, "########0.00"))
                        If IsDBNull(rec6.Fields("traderate").Value) = False Then
                            .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 17, Format(rec6.Fields("traderate").Value, "########0.00"))
                        End If
                        ' Transfer-out lines look up only transfer-in documents, not purchases.
                        p_sql = "select transferindetail.*,TRANSFERIN.INVNO,TRANSFERIN.SDATE,TRANSFERIN.INVDATE from transferindetail INNER JOIN TRANSFERIN ON TRANSFERIN.SNO=TRANSFERINDETAIL.SNO where pno1=" & LTrim(RTrim(Str(gno1))) & " and batchno='" & Replace(LTrim(RTrim(pbatchno)), "'", "''") & "' order by TRANSFERIN.sno"
                        rec7 = Nothing
                        rec7 = New ADODB.Recordset
                        rec7.Open(p_sql, con, ADODB.CursorTypeEnum.adOpenStatic)

                        If rec7.RecordCount > 0 Then

                            rec7.MoveFirst()
                            .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 18, rec5.Fields("tinreportword").Value + "-" + LTrim(RTrim(rec7.Fields("sno").Value)))
                            .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 19, Format(rec7.Fields("sdate").Value, "dd/MM/yy"))
                            .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 20, rec7.Fields("invno").Value)
                            .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 21, Format(rec7.Fields("invdate").Value, "dd/MM/yy"))
                        Else
                            .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 18, "Opening Stock")
                        End If
                        If IsNothing(rec7) = False Then
                            If rec7.State = 1 Then
                                rec7.Close()
                            End If
                            rec7 = Nothing
                        End If
                        rec6.MoveNext()
                        .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                        p_IntPoint = p_IntPoint + 1
                    End If
                    If IsNothing(rec6) = False Then
                        If rec6.State = 1 Then
                            rec6.Close()
                        End If
                        rec6 = Nothing
                    End If
                    rec4.MoveNext()

                Loop
                ' Unlike the sale total, p_IntPoint is not moved past the two extra rows added
                ' here. The final trim still removes those rows.
                If rec4.RecordCount > 0 Then
                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                    p_IntPoint = p_IntPoint + 1
                    .MSHFlexGrid1.row = p_IntPoint
                    .MSHFlexGrid1.col = 11
                    .MSHFlexGrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 11, "TOTAL AMT : ")
                    .MSHFlexGrid1.row = p_IntPoint
                    .MSHFlexGrid1.col = 12
                    .MSHFlexGrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(p_IntPoint, 12, Format(pamt, "########0.00"))
                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 2
                End If
            End If
            ' Removes the two spare rows. When neither section is enabled, Rows drops from 3 to 1,
            ' leaving only the header row. When a section has no source lines, its rows are
            ' unchanged and only the header remains for that section.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows - 2
            p_IntPoint = p_IntPoint - 2
            ' The PARAMETER recordset is released only after both sections, since both read its
            ' report words.
            If IsNothing(rec5) = False Then
                If rec5.State = 1 Then
                    rec5.Close()
                End If
                rec5 = Nothing
            End If

            If IsNothing(rec4) = False Then
                If rec4.State = 1 Then
                    rec4.Close()
                End If
                rec4 = Nothing
            End If

            ' Records the caption and the first 200 characters of the heading against the
            ' operator.
            WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        End With

        ' The progress window is opened only in the sale loop, so it is closed here only when the
        ' sale section was requested.
        If SALE = 1 Then


            pmsCloseProcess(puid)


        End If
        ' Releases the connection and all recordsets. It then forces a garbage collection so the
        ' ADO objects are freed promptly.
        con.Close()
        rec1 = Nothing
        rec2 = Nothing
        rec3 = Nothing
        rec4 = Nothing
        rec5 = Nothing
        rec6 = Nothing
        rec7 = Nothing
        rec8 = Nothing
        GC.Collect()
    End Sub


End Class
