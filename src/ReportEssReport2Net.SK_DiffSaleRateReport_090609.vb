Imports ADODB
Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Fills myform.MSHFlexGrid1 from one ADO query over sale and transfer-out detail lines for the
    ''' party codes in P_TCOM, laid out as company heading rows followed by product and invoice
    ''' rows. Only the p_Dt1 and p_Dt2 strings filter by date, placed between # marks as Jet/Access
    ''' date literals; cdt1 and cdt2 only feed the caption texts. myform is late bound, so it must
    ''' expose Label3 and MSHFlexGrid1 with the members used here.
    ''' </summary>
    Public Sub SK_DiffSaleRateReport_090609(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_RTYPE As Integer, Optional ByVal P_TCOM As String = "", Optional ByVal LoginOperator As String = "", Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        '*************************************************************************************************
        'Purpose - Prepare List of Products whose Rate Changed in Sale and Transfer Out
        '*************************************************************************************************
        On Error Resume Next

        Dim ii As Integer
        Dim ppr As Integer
        Dim pcn As ADODB.Connection
        Dim daors As ADODB.Recordset
        Dim SK_CN As New clsPmsErrorLog
        pcn = New Connection
        ' pcn stays open for the whole run and is closed both on the early exit inside the loop
        ' and at the end.
        pcn.Open(constring)
        daors = New Recordset

        Dim slQry As String

        Dim slCurrProd As String

        Dim slPrevProd As String

        Dim slCurrComp As String

        Dim slPrevComp As String

        Dim rCount As Integer
        Dim AC As Integer
        Dim dCount As Long
        Dim mTotalQty As Double
        Dim mSchemeQty As Double

        Dim p_name As String
        ' LetterFormat 0 shows the form; any other value hides it, but the grid is still filled
        ' the same way.
        If LetterFormat = 0 Then myform.Show() Else myform.Hide()
        myform.Text = "|| RATE LIST ANALYSIS ||"
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Label3.Text = "List of Products Rate Changed In Sale and Tout From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        With myform
            ' The grid is rebuilt from scratch with 10 columns: column 0 holds company or product
            ' names, columns 1-2 invoice number and date, and columns 3-9 numbers sharing one
            ' alignment setting.
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 1
            .MSHFlexGrid1.set_Cols(10)

            .MSHFlexGrid1.set_TextMatrix(0, 0, "COMPANY / PRODUCT")
            .MSHFlexGrid1.set_ColWidth(0, 3500)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 1, "INV NO")
            .MSHFlexGrid1.set_ColWidth(1, 2000)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 2, "INV DATE")
            .MSHFlexGrid1.set_ColWidth(2, 1200)
            .MSHFlexGrid1.set_ColAlignment(2, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 3, "INV RATE")
            .MSHFlexGrid1.set_ColWidth(3, 1500)
            .MSHFlexGrid1.set_ColAlignment(3, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 4, "SALE RATE")
            .MSHFlexGrid1.set_ColWidth(4, 1500)
            .MSHFlexGrid1.set_ColAlignment(4, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(4, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 5, "MRP")
            .MSHFlexGrid1.set_ColWidth(5, 1000)
            .MSHFlexGrid1.set_ColAlignment(5, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(5, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 6, "TRADE RATE")
            .MSHFlexGrid1.set_ColWidth(6, 1500)
            .MSHFlexGrid1.set_ColAlignment(6, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(6, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 7, "INST RATE")
            .MSHFlexGrid1.set_ColWidth(7, 1500)
            .MSHFlexGrid1.set_ColAlignment(7, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(7, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 8, "QTY+FREE")
            .MSHFlexGrid1.set_ColWidth(8, 1500)
            .MSHFlexGrid1.set_ColAlignment(8, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(8, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 9, "DIFF AMT")
            .MSHFlexGrid1.set_ColWidth(9, 1500)
            .MSHFlexGrid1.set_ColAlignment(9, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(9, 7)


            ' One empty row follows the header, so data starts at row 2; every later row is
            ' appended after the current last row.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
        End With

        Dim p_SelectCriteriaSale As String
        Dim p_SelectCriteriaTOut As String

        Dim p_SelectCriteria As String

        ' First sale arm: each sale line is joined to its product, to its stock batch on both
        ' batch and product number, and to the product's company party; it also requires
        ' Product.Pno1 = 0, and it leads every UNION built below.
        p_SelectCriteriaSale = "SELECT party.pname AS company,product.pname As Product , 'SALE-' + sale.invno As Invno, sale.invdate As Invdate, saledetail.rate As Invrate, Stock.salerate As Srate, Stock.mrp As Mrp, Stock.traderate As Trate, Stock.Instrate As Irate, saledetail.quantity As Qty, saledetail.freequantity As Free FROM (((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) INNER JOIN Stock ON (saledetail.batchno = Stock.batchno) AND (saledetail.pno1 = Stock.pno1)) INNER JOIN party ON product.company = party.pcode Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Product.Pno1 = (0) and party.pcode in (" & P_TCOM & ")"
        ' Sale lines whose invoiced rate equals none of the batch's salerate, Mrp, Traderate and
        ' Instrate; Invno gets a "SALE-" prefix so sale and transfer-out numbers stay apart in one
        ' column.
        p_SelectCriteriaTOut = "SELECT party.pname AS company, product.pname As Product , 'SALE-' + sale.invno As Invno, sale.invdate As Invdate, saledetail.rate As Invrate, Stock.salerate As Srate, Stock.mrp As Mrp, Stock.traderate As Trate, Stock.Instrate As Irate, saledetail.quantity As Qty, saledetail.freequantity As Free FROM (((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) INNER JOIN Stock ON (saledetail.batchno = Stock.batchno) AND (saledetail.pno1 = Stock.pno1)) INNER JOIN party ON product.company = party.pcode  Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And saledetail.rate <> Stock.salerate And saledetail.rate <> Stock.Mrp And saledetail.rate <> Stock.Traderate And saledetail.rate <> Stock.Instrate and party.pcode in (" & P_TCOM & ")"
        ' The same rate test for transfer-out lines, with Invno prefixed "TOUT-".
        p_SelectCriteria = "SELECT party.pname AS company,product.pname As Product , 'TOUT-' + Transferout.invno As Invno, Transferout.invdate As Invdate, Transferoutdetail.rate As Invrate, Stock.salerate As Srate, Stock.mrp As Mrp, Stock.traderate As Trate, Stock.Instrate As Irate, Transferoutdetail.quantity As Qty, Transferoutdetail.freequantity As Free FROM (((Transferout INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) INNER JOIN product ON Transferoutdetail.pno1 = product.pno1) INNER JOIN Stock ON (Transferoutdetail.batchno = Stock.batchno) AND (Transferoutdetail.pno1 = Stock.pno1)) INNER JOIN party ON product.company = party.pcode  Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Transferoutdetail.rate <> Stock.salerate And Transferoutdetail.rate <> Stock.Mrp And Transferoutdetail.rate <> Stock.Traderate And Transferoutdetail.rate <> Stock.Instrate AND party.pcode in (" & P_TCOM & ")"

        ' P_RTYPE 1 joins the first sale arm with rate-differing sales, 2 with rate-differing
        ' transfer-outs, 3 with both; UNION drops duplicate rows across arms. Any other value
        ' leaves slQry empty, the Open fails silently, rCount stays 0 and only the header rows
        ' appear.
        If P_RTYPE = 1 Then
            ' The sort on company, product, date and invoice number matters: the heading logic
            ' below relies on each company's and each product's rows arriving together.
            slQry = p_SelectCriteriaSale & " UNION " & p_SelectCriteriaTOut & " Order By company,Product,Invdate,Invno"
        ElseIf P_RTYPE = 2 Then
            slQry = p_SelectCriteriaSale & " UNION " & p_SelectCriteria & " Order By company,Product,Invdate,Invno"
        ElseIf P_RTYPE = 3 Then
            slQry = p_SelectCriteriaSale & " UNION " & p_SelectCriteriaTOut & " UNION " & p_SelectCriteria & " Order By company,Product,Invdate,Invno"
        End If


        daors = Nothing
        daors = New ADODB.Recordset
        ' A static cursor makes RecordCount and AbsolutePosition return real values, both of which
        ' the loop uses.
        daors.Open(slQry, pcn, CursorTypeEnum.adOpenStatic)

        rCount = daors.RecordCount

        If rCount > 0 Then
            While daors.EOF = False
                ' AbsolutePosition is 1 only for the first record, which is when the progress
                ' display is opened; ppr keeps its handle for the later status checks and the
                ' final close.
                ii = CInt(daors.AbsolutePosition)

                dCount = ii

                p_name = "Rate Changed In Sale And T-Out From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

                If Val(dCount) = 1 Then
                    ppr = pmsSetProcess("Please Wait !!! Preparing Report.....", p_name)
                Else
                    ' On each later record, a True from pmsProcessStatus closes the progress
                    ' display and the connection and leaves at once; rows added so far stay in the
                    ' grid, but the final grid settings and the user log are skipped.
                    If pmsProcessStatus(ppr, "") = True Then pmsCloseProcess(ppr) : pcn.Close() : Exit Sub
                End If

                p_name = "Gathering Information....."

                'Got a New Invoice...
                AC = myform.MSHFlexGrid1.Rows
                ' Each record first appends one row at index AC, the old row count, so its details
                ' always land on the last row.
                myform.MSHFlexGrid1.Rows = AC + 1

                slCurrProd = daors.Fields("Product").Value
                slCurrComp = daors.Fields("company").Value


                'Got a New Manufacturer
                If slCurrComp <> slPrevComp Then
                    With myform
                        .MSHFlexGrid1.set_TextMatrix(AC, 0, daors.Fields("company").Value)
                        .MSHFlexGrid1.Row = AC
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellFontBold = True
                        .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    End With
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    AC = AC + 1
                End If

                ' The product name is written only on the first detail row of a run, compared by
                ' name alone.
                If slCurrProd <> slPrevProd Then
                    With myform
                        .MSHFlexGrid1.set_TextMatrix(AC, 0, daors.Fields("Product").Value)
                    End With
                End If
                slPrevProd = daors.Fields("Product").Value
                slPrevComp = daors.Fields("company").Value


                With myform
                    .MSHFlexGrid1.set_TextMatrix(AC, 1, daors.Fields("Invno").Value)
                    .MSHFlexGrid1.set_TextMatrix(AC, 2, Format(daors.Fields("Invdate").Value, "dd/MM/yy"))
                    .MSHFlexGrid1.set_TextMatrix(AC, 3, Format(daors.Fields("Invrate").Value, "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(AC, 4, Format(daors.Fields("Srate").Value, "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(AC, 5, Format(daors.Fields("mrp").Value, "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(AC, 6, Format(daors.Fields("Trate").Value, "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(AC, 7, Format(daors.Fields("Irate").Value, "########0.00"))
                    ' DBNull.ToString gives "", so a null Qty or Free counts as 0. The Format
                    ' result converts back to Double, rounded to at most four decimals (1.23456
                    ' becomes 1.2346); quantity 12 with free 2 shows "12+2", and free 0 shows just
                    ' "12".
                    If daors.Fields("Qty").Value.ToString <> "" Then
                        mTotalQty = Format(daors.Fields("Qty").Value, "########0.0###")
                    Else
                        mTotalQty = 0
                    End If
                    If daors.Fields("Free").Value.ToString <> "" Then
                        mSchemeQty = Format(daors.Fields("Free").Value, "########0.0###")
                    Else
                        mSchemeQty = 0
                    End If
                    If Val(mSchemeQty) > 0 Then
                        .MSHFlexGrid1.set_TextMatrix(AC, 8, Val(mTotalQty) & "+" & Val(mSchemeQty))
                    Else
                        .MSHFlexGrid1.set_TextMatrix(AC, 8, Val(mTotalQty))
                    End If
                    ' DIFF AMT compares the invoice rate with the batch sale rate only: 105.5
                    ' against 100 gives "5.50", and a lower invoice rate shows negative.
                    .MSHFlexGrid1.set_TextMatrix(AC, 9, Format(daors.Fields("Invrate").Value - daors.Fields("Srate").Value, "########0.00"))
                End With
                daors.MoveNext()
            End While
        End If

        ' State 1 is adStateOpen, so Close is called only on a recordset that actually opened.
        If IsNothing(daors) = False Then
            If daors.State = 1 Then
                daors.Close()
            End If
            daors = Nothing
        End If

        ' Moves the selection to the first data row, appends one trailing empty row and fixes row
        ' 0 as the header.
        With myform
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 0
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.FixedRows = 1
        End With
        ' Records the window title and at most the first 200 characters of the caption under
        ' LoginOperator, using the same connection string.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        pmsCloseProcess(ppr)

        pcn.Close()
        daors = Nothing
        GC.Collect()
    End Sub
End Class
