Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class ReportEssReport2Net

''' <summary>
''' Builds the same rate-change grid with the same three queries, P_RTYPE choices and row layout as
''' SK_DiffSaleRateReport_090609, but without a progress display, form title or user-log entry, and
''' with "PRODUCT NAME" as the column 0 header. P_RTYPE is typed Object and compared late bound
''' under Option Strict Off.
''' </summary>
Public Sub SK_DiffSaleRateReport_090609_g24092018(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_RTYPE As Object, Optional ByVal P_TCOM As String = "", Optional ByVal LoginOperator As String = "", Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Any failing step, such as opening the connection, running the query or reading a field,
        ' is skipped, so bad input gives an empty or partial grid rather than an exception.
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim SqlStr As String
        Dim SqlStr1 As String
        Dim SqlStr2 As String
        Dim RecCount As Integer
        Dim rst As New ADODB.Recordset
        Dim I As Integer
        Dim Freedecimalplaces As Double
        Dim ffrDecimalplaces As Double
        Dim FinalSql As String
        Dim Chkproduct As String
        Dim Chkcompany As String
        ' LetterFormat 0 shows the form; any other value hides it while the grid is still filled.
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Label3.Text = "List of Products Rate Changed In Sale/Tout From - " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        With myform
            ' No empty row is added after the header here, so the first record lands on row 1.
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 1
            .MSHFlexGrid1.Cols = 10
            .MSHFlexGrid1.TextMatrix(0, 0) = "PRODUCT NAME"
            .MSHFlexGrid1.ColWidth(0) = 3500
            .MSHFlexGrid1.ColAlignment(0) = 1
            .MSHFlexGrid1.ColAlignmentFixed(0) = 1
            .MSHFlexGrid1.TextMatrix(0, 1) = "INV NO"
            .MSHFlexGrid1.ColWidth(1) = 2000
            .MSHFlexGrid1.ColAlignment(1) = 1
            .MSHFlexGrid1.ColAlignmentFixed(1) = 1
            .MSHFlexGrid1.TextMatrix(0, 2) = "INV DATE"
            .MSHFlexGrid1.ColWidth(2) = 1200
            .MSHFlexGrid1.ColAlignment(2) = 1
            .MSHFlexGrid1.ColAlignmentFixed(2) = 1
            .MSHFlexGrid1.TextMatrix(0, 3) = "INV RATE"
            .MSHFlexGrid1.ColWidth(3) = 1500
            .MSHFlexGrid1.ColAlignment(3) = 7
            .MSHFlexGrid1.ColAlignmentFixed(3) = 7
            .MSHFlexGrid1.TextMatrix(0, 4) = "SALE RATE"
            .MSHFlexGrid1.ColWidth(4) = 1500
            .MSHFlexGrid1.ColAlignment(4) = 7
            .MSHFlexGrid1.ColAlignmentFixed(4) = 7
            .MSHFlexGrid1.TextMatrix(0, 5) = "MRP"
            .MSHFlexGrid1.ColWidth(5) = 1000
            .MSHFlexGrid1.ColAlignment(5) = 7
            .MSHFlexGrid1.ColAlignmentFixed(5) = 7
            .MSHFlexGrid1.TextMatrix(0, 6) = "TRADE RATE"
            .MSHFlexGrid1.ColWidth(6) = 1500
            .MSHFlexGrid1.ColAlignment(6) = 7
            .MSHFlexGrid1.ColAlignmentFixed(6) = 7
            .MSHFlexGrid1.TextMatrix(0, 7) = "INST RATE"
            .MSHFlexGrid1.ColWidth(7) = 1500
            .MSHFlexGrid1.ColAlignment(7) = 7
            .MSHFlexGrid1.ColAlignmentFixed(7) = 7
            .MSHFlexGrid1.TextMatrix(0, 8) = "QTY+FREE"
            .MSHFlexGrid1.ColWidth(8) = 1500
            .MSHFlexGrid1.ColAlignment(8) = 7
            .MSHFlexGrid1.ColAlignmentFixed(8) = 7
            .MSHFlexGrid1.TextMatrix(0, 9) = "DIFF AMT"
            .MSHFlexGrid1.ColWidth(9) = 1500
            .MSHFlexGrid1.ColAlignment(9) = 7
            .MSHFlexGrid1.ColAlignmentFixed(9) = 7
            ' First sale arm: sale lines joined to product, stock batch (on batch and product
            ' number) and company party, with Product.Pno1 = 0 required. p_Dt1 and p_Dt2 go
            ' between # marks as Jet/Access date literals, and P_TCOM is spliced into IN (...)
            ' unchanged, so it must already be a comma-separated list of party codes.
            SqlStr = "SELECT party.pname AS company,product.pname As Product , 'SALE-' + sale.invno As Invno, " & _
                     "sale.invdate As Invdate, saledetail.rate As Invrate, Stock.salerate As Srate, Stock.mrp As Mrp, " & _
                     "Stock.traderate As Trate, Stock.Instrate As Irate, saledetail.quantity As Qty, saledetail.freequantity As Free " & _
                     "FROM (((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON " & _
                     "saledetail.pno1 = product.pno1) INNER JOIN Stock ON (saledetail.batchno = Stock.batchno) AND (saledetail.pno1 = Stock.pno1)) " & _
                     "INNER JOIN party ON product.company = party.pcode " & _
                     "Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Product.Pno1 = (0) and party.pcode in (" & P_TCOM & ")"

            ' Sale lines whose rate equals none of the batch's salerate, Mrp, Traderate and
            ' Instrate; the "SALE-" prefix keeps sale numbers apart from transfer-outs.
            SqlStr1 = "SELECT party.pname AS company, product.pname As Product , 'SALE-' + sale.invno As Invno, " & _
                      "sale.invdate As Invdate, saledetail.rate As Invrate, Stock.salerate As Srate, Stock.mrp As Mrp, " & _
                      "Stock.traderate As Trate, Stock.Instrate As Irate, saledetail.quantity As Qty, saledetail.freequantity As Free " & _
                      "FROM (((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON " & _
                      "saledetail.pno1 = product.pno1) INNER JOIN Stock ON (saledetail.batchno = Stock.batchno) AND (saledetail.pno1 = Stock.pno1)) " & _
                      "INNER JOIN party ON product.company = party.pcode  Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And saledetail.rate <> Stock.salerate And saledetail.rate <> Stock.Mrp And saledetail.rate <> Stock.Traderate And saledetail.rate <> Stock.Instrate and party.pcode in (" & P_TCOM & ")"

            ' The same rate test for transfer-out lines, prefixed "TOUT-".
            SqlStr2 = "SELECT party.pname AS company,product.pname As Product , 'TOUT-' + Transferout.invno As Invno, " & _
                      "Transferout.invdate As Invdate, Transferoutdetail.rate As Invrate, Stock.salerate As Srate, Stock.mrp As Mrp, " & _
                      "Stock.traderate As Trate, Stock.Instrate As Irate, Transferoutdetail.quantity As Qty, Transferoutdetail.freequantity As Free " & _
                      "FROM (((Transferout INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) INNER JOIN product ON " & _
                      "Transferoutdetail.pno1 = product.pno1) INNER JOIN Stock ON (Transferoutdetail.batchno = Stock.batchno) AND (Transferoutdetail.pno1 = Stock.pno1)) " & _
                      "INNER JOIN party ON product.company = party.pcode  Where Transferout.Invdate Between #" & p_Dt1 & "# And " & _
                      "#" & p_Dt2 & "# And Transferoutdetail.rate <> Stock.salerate And Transferoutdetail.rate <> Stock.Mrp And Transferoutdetail.rate <> Stock.Traderate And Transferoutdetail.rate <> Stock.Instrate AND party.pcode in (" & P_TCOM & ")"

            ' 1 adds rate-differing sales, 2 rate-differing transfer-outs, 3 both, and UNION drops
            ' duplicate rows. Any other value leaves FinalSql empty, the Open fails silently,
            ' RecCount stays 0 and only the header plus one trailing row appear.
            If P_RTYPE = 1 Then
                FinalSql = SqlStr & " UNION " & SqlStr1 & " Order By company,Product,Invdate,Invno"
            Else
                If P_RTYPE = 2 Then
                    FinalSql = SqlStr & " UNION " & SqlStr2 & " Order By company,Product,Invdate,Invno"
                Else
                    If P_RTYPE = 3 Then
                        FinalSql = SqlStr & " UNION " & SqlStr1 & " UNION " & SqlStr2 & " Order By company,Product,Invdate,Invno"
                    End If
                End If
            End If
            ' A static cursor gives a real RecordCount; the lock type of -1 leaves locking
            ' unspecified, so the provider's default applies.
            rst.Open(FinalSql, cn, CursorTypeEnum.adOpenStatic, -1)
            RecCount = rst.RecordCount
            I = 0
            If RecCount > 0 Then
                Do While Not rst.EOF
                    I = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = I + 1
                    Dim ssf1 As String
                    Dim ssf2 As String
                    ssf1 = rst.Fields("Product").Value
                    ssf2 = rst.Fields("company").Value
                    If ssf2 <> Chkcompany Then
                        .MSHFlexGrid1.TextMatrix(I, 0) = rst.Fields("company").Value
                        .MSHFlexGrid1.Row = I
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellFontBold = True
                        .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                        .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                        I = I + 1
                    End If
                    ' The product name appears only on the first row of a run, matched by name
                    ' alone; repeat rows leave column 0 blank.
                    If ssf1 <> Chkproduct Then .MSHFlexGrid1.TextMatrix(I, 0) = rst.Fields("Product").Value
                    Chkproduct = rst.Fields("Product").Value
                    Chkcompany = rst.Fields("company").Value
                    .MSHFlexGrid1.TextMatrix(I, 1) = rst.Fields("Invno").Value
                    .MSHFlexGrid1.TextMatrix(I, 2) = Format(rst.Fields("Invdate").Value, "dd/MM/yy")
                    .MSHFlexGrid1.TextMatrix(I, 3) = Format(rst.Fields("Invrate").Value, "########0.00")
                    .MSHFlexGrid1.TextMatrix(I, 4) = Format(rst.Fields("Srate").Value, "########0.00")
                    .MSHFlexGrid1.TextMatrix(I, 5) = Format(rst.Fields("mrp").Value, "########0.00")
                    .MSHFlexGrid1.TextMatrix(I, 6) = Format(rst.Fields("Trate").Value, "########0.00")
                    .MSHFlexGrid1.TextMatrix(I, 7) = Format(rst.Fields("Irate").Value, "########0.00")
                    ' A null field gives "" through ToString and counts as 0; otherwise the Format
                    ' round-trip keeps up to four decimals, so 2.5 with free 0.5 shows "2.5+0.5",
                    ' and free 0 shows only "2.5".
                    If rst.Fields("Qty").Value.ToString <> vbNullString Then
                        ffrDecimalplaces = Format(rst.Fields("Qty").Value, "########0.0###")
                    Else
                        ffrDecimalplaces = 0
                    End If
                    If rst.Fields("Free").Value.ToString <> vbNullString Then
                        Freedecimalplaces = Format(rst.Fields("Free").Value, "########0.0###")
                    Else
                        Freedecimalplaces = 0
                    End If
                    If Val(Freedecimalplaces) > 0 Then
                        .MSHFlexGrid1.TextMatrix(I, 8) = Val(ffrDecimalplaces) & "+" & Val(Freedecimalplaces)
                    Else
                        .MSHFlexGrid1.TextMatrix(I, 8) = Val(ffrDecimalplaces)
                    End If
                    ' DIFF AMT is the invoice rate minus the batch sale rate: 98 against 100 gives
                    ' "-2.00".
                    .MSHFlexGrid1.TextMatrix(I, 9) = Format((rst.Fields("Invrate").Value - rst.Fields("Srate").Value), "########0.00")
                    rst.MoveNext()
                Loop
            End If
            ' The recordset and connection close before the grid is finished; if the Open had
            ' failed, the error from this Close is skipped.
            rst.Close()
            cn.Close()
            ' Selects the first data row, appends one trailing empty row and keeps row 0 fixed as
            ' the header.
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 0
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.FixedRows = 1
            ' Closes the connection only if the earlier Close failed and left it open.
            If cn.State = ObjectStateEnum.adStateOpen Then cn.Close()
        End With
    End Sub
End Class
