Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports System.Math
Imports ADODB
Imports System.Text.RegularExpressions
Imports System.Data.SqlClient

Partial Public Class ReportEssReport2Net

    '***************************************************************************************
    'FAST MOVING ENTRIES REPORT
    Sub NK_MOST_FASTMOVINGREPORT_g160318(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, _
                                        ByVal cdt2 As Date, ByVal qtype As String, ByVal OTYPE As Object, ByVal STYPE As Object, ByVal P_TPROD1 As Object, ByVal P_TPROD2 As Object, ByVal LoginOperator As String, _
                                        Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Any statement that raises an error is skipped and execution continues with the next one.
        ' A failed query therefore shows up as a grid with headings only, not as an exception, and
        ' the method still reaches the close calls at the end.
        On Error Resume Next

        Dim Adocmd2 As New ADODB.Connection
        ' The connection string is also stored in AdoConnectionString, which is not declared in
        ' this method. Other code that reads it then sees the database used for this report.
        AdoConnectionString = constring
        Adocmd2.Open(constring)

        ' Setting rows and columns to zero clears whatever report the form's grid held before the
        ' new layout is built.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Text = "FAST MOVING REPORT"
        myform.Label3.Text = "FAST MOVING REPORT FROM:" + Format(cdt1, "dd/MM/yyyy") + " To:" + Format(cdt2, "dd/MM/yyyy") + " As On:" + Format(Date.Today, "dd/MM/yyyy")

        ' Row 0 holds the headings, and detail writing starts at row 1 (j = 1). Rows are added as
        ' the report grows.
        myform.MSHFlexGrid1.Rows = 3 ' Add Blank Row For Heading
        ' There are nine columns. The col counter below walks them 0 to 8, and the data loop
        ' writes each record in the same order, so headings and values stay aligned.
        myform.MSHFlexGrid1.set_Cols(9)
        Dim adoaccess As New ADODB.Recordset
        Dim col As Integer = 0

        myform.MSHFlexGrid1.set_TextMatrix(0, col, "PRODUCT NAME")
        myform.MSHFlexGrid1.set_ColWidth(col, 3000)
        ' Text columns use alignment 1 (left centre). The numeric columns further down use 7
        ' (right centre).
        myform.MSHFlexGrid1.set_ColAlignment(col, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(col, 1)
        col += 1

        myform.MSHFlexGrid1.set_TextMatrix(0, col, "PACKING")
        myform.MSHFlexGrid1.set_ColWidth(col, 1100)
        myform.MSHFlexGrid1.set_ColAlignment(col, 1)
        col += 1

        myform.MSHFlexGrid1.set_TextMatrix(0, col, "TRANSACTED")
        myform.MSHFlexGrid1.set_ColWidth(col, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(col, 7)
        col += 1

        myform.MSHFlexGrid1.set_TextMatrix(0, col, "QTY")
        myform.MSHFlexGrid1.set_ColWidth(col, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(col, 7)
        col += 1

        myform.MSHFlexGrid1.set_TextMatrix(0, col, "AMOUNT")
        myform.MSHFlexGrid1.set_ColWidth(col, 2000)
        myform.MSHFlexGrid1.set_ColAlignment(col, 7)
        col += 1

        myform.MSHFlexGrid1.set_TextMatrix(0, col, "DISCOUNT")
        myform.MSHFlexGrid1.set_ColWidth(col, 1800)
        myform.MSHFlexGrid1.set_ColAlignment(col, 7)
        col += 1

        myform.MSHFlexGrid1.set_TextMatrix(0, col, "NET AMT")
        myform.MSHFlexGrid1.set_ColWidth(col, 1800)
        myform.MSHFlexGrid1.set_ColAlignment(col, 7)
        col += 1

        myform.MSHFlexGrid1.set_TextMatrix(0, col, "COMPANY")
        myform.MSHFlexGrid1.set_ColWidth(col, 2000)
        myform.MSHFlexGrid1.set_ColAlignment(col, 1)
        col += 1

        myform.MSHFlexGrid1.set_TextMatrix(0, col, "GROUP")
        myform.MSHFlexGrid1.set_ColWidth(col, 2000)
        myform.MSHFlexGrid1.set_ColAlignment(col, 1)
        col += 1

        ' LetterFormat 0 shows the form. Any other value hides it, but the grid is still filled
        ' the same way.
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If


        'Build SQL
        Dim SQL1 As String, SQL2 As String, SQLU As String

        ' SearchOrder depends on qtype and OTYPE. qtype picks the ranking measure: 1 is the number
        ' of detail lines, 2 is total quantity, 3 is total amount. OTYPE 1 ranks products across
        ' all companies; any other OTYPE orders by company name first. If qtype is outside 1 to 3,
        ' SearchOrder stays Nothing, which concatenates as empty text, so the query has no ORDER
        ' BY.
        Dim SearchOrder As Object
        ' STYPE 1 reports sale lines only and STYPE 2 transfer-out lines only. Any other value
        ' adds both sources together in the last branch.
        If STYPE = 1 Then
            If qtype = 1 Then
                If OTYPE = 1 Then
                    SearchOrder = " ORDER BY COUNT(saledetail.pno1) DESC"
                Else
                    SearchOrder = " ORDER BY PARTY.PNAME,COUNT(saledetail.pno1) DESC"
                End If
            ElseIf qtype = 2 Then
                If OTYPE = 1 Then
                    SearchOrder = " ORDER BY SUM(saledetail.QUANTITY) DESC "
                Else
                    SearchOrder = " ORDER BY PARTY.PNAME,SUM(saledetail.QUANTITY) DESC "
                End If
            ElseIf qtype = 3 Then
                If OTYPE = 1 Then
                    SearchOrder = " ORDER BY SUM(saledetail.AMOUNT) DESC "
                Else
                    SearchOrder = " ORDER BY PARTY.PNAME,SUM(saledetail.AMOUNT) DESC "
                End If
            End If

            ' Party is joined through product.company, so PNAME here is the product's company, not
            ' the buyer. P_TPROD2 and P_TPROD1 are spliced in as text, so each must already be a
            ' comma-separated list the SQL IN clause accepts. The two ? placeholders take cdt1 and
            ' cdt2 in that order.
            SQL1 = "SELECT PARTY.PNAME,PRODUCT.PNAME AS PRODUCT,product.pack1, PRODUCT.PACK2,product.groupname, " & _
                   "SUM(saledetail.amount) AS AMT, " & _
                   "SUM(saledetail.discount) AS DIS, " & _
                   "SUM(saledetail.quantity) AS QTY,COUNT(saledetail.pno1)AS NCOUNT FROM " + _
                   "((saledetail LEFT JOIN sale ON sale.invno=saledetail.invno)LEFT JOIN product ON product.pno1=saledetail.pno1) " + _
                   "LEFT JOIN party ON party.pcode=product.company " + _
                   "WHERE product.company IN(" & P_TPROD2 & ") AND SALE.PCODE IN(" & P_TPROD1 & ") AND SALE.INVDATE BETWEEN ? AND ? " + _
                   "GROUP BY product.pname, product.pack1,product.pack2,party.pname,product.groupname " & SearchOrder & " "

        ElseIf STYPE = 2 Then

            If qtype = 1 Then
                If OTYPE = 1 Then
                    SearchOrder = " ORDER BY COUNT(TRANSFEROUTdetail.pno1) DESC "
                Else
                    SearchOrder = " ORDER BY PARTY.PNAME,COUNT(TRANSFEROUTdetail.pno1) DESC "
                End If
            ElseIf qtype = 2 Then
                If OTYPE = 1 Then
                    SearchOrder = " ORDER BY SUM(TRANSFEROUTdetail.QUANTITY) DESC "
                Else
                    SearchOrder = " ORDER BY PARTY.PNAME,SUM(TRANSFEROUTdetail.QUANTITY) DESC "
                End If
            ElseIf qtype = 3 Then
                If OTYPE = 1 Then
                    SearchOrder = " ORDER BY SUM(TRANSFEROUTdetail.AMOUNT) DESC "
                Else
                    SearchOrder = " ORDER BY PARTY.PNAME,SUM(TRANSFEROUTdetail.AMOUNT) DESC "
                End If
            End If

            ' This is the same aggregation as the sale branch, read from the transfer-out header
            ' and detail tables. The result column names are identical, so the display loop reads
            ' both the same way.
            SQL1 = "SELECT PARTY.PNAME,PRODUCT.PNAME AS PRODUCT,product.pack1, PRODUCT.PACK2,product.groupname, " & _
                   "SUM(TRANSFEROUTdetail.amount) AS AMT, " & _
                   "SUM(TRANSFEROUTdetail.discount) AS DIS, " & _
                   "SUM(TRANSFEROUTdetail.quantity) AS QTY,COUNT(TRANSFEROUTdetail.pno1)AS NCOUNT FROM " + _
                   "((TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno)LEFT JOIN product ON product.pno1=TRANSFEROUTdetail.pno1) " + _
                   "LEFT JOIN party ON party.pcode=product.company " + _
                   "WHERE product.company IN(" & P_TPROD2 & ") AND transferout.PCODE IN(" & P_TPROD1 & ") AND TRANSFEROUT.INVDATE BETWEEN ? AND ? " + _
                   "GROUP BY product.pname, product.pack1,product.pack2,party.pname,product.groupname " & SearchOrder & " "


        Else

            ' In the combined case, the ordering refers to the outer query's columns. Those are
            ' the summed NCOUNT1, QTY1 and AMT1 values and the PNAME column of the inner result.
            If qtype = 1 Then
                If OTYPE = 1 Then
                    SearchOrder = " ORDER BY SUM(NCOUNT1) DESC"
                Else
                    SearchOrder = " ORDER BY PNAME,SUM(NCOUNT1) DESC"
                End If
            ElseIf qtype = 2 Then
                If OTYPE = 1 Then
                    SearchOrder = " ORDER BY SUM(QTY1) DESC"
                Else
                    SearchOrder = " ORDER BY PNAME,SUM(QTY1) DESC"
                End If
            ElseIf qtype = 3 Then
                If OTYPE = 1 Then
                    SearchOrder = " ORDER BY SUM(AMT1) DESC"
                Else
                    SearchOrder = " ORDER BY PNAME,SUM(AMT1) DESC"
                End If
            End If

            ' The inner aliases end in 1 so the outer query can sum them back under the names AMT,
            ' DIS, QTY and NCOUNT, which the display loop reads.
            SQL1 = "SELECT PARTY.PNAME,PRODUCT.PNAME AS PRODUCT,product.pack1, PRODUCT.PACK2,product.groupname, " & _
                   "SUM(saledetail.amount) AS AMT1, " & _
                   "SUM(saledetail.discount) AS DIS1, " & _
                   "SUM(saledetail.quantity) AS QTY1,COUNT(saledetail.pno1)AS NCOUNT1 FROM " + _
                   "((saledetail LEFT JOIN sale ON sale.invno=saledetail.invno)LEFT JOIN product ON product.pno1=saledetail.pno1) " + _
                   "LEFT JOIN party ON party.pcode=product.company " + _
                   "WHERE product.company IN(" & P_TPROD2 & ") AND SALE.PCODE IN(" & P_TPROD1 & ") AND SALE.INVDATE BETWEEN ? AND ? " + _
                   "GROUP BY product.pname, product.pack1,product.pack2,party.pname,product.groupname "

            SQL2 = "SELECT PARTY.PNAME,PRODUCT.PNAME AS PRODUCT,product.pack1, PRODUCT.PACK2,product.groupname, " & _
                   "SUM(TRANSFEROUTdetail.amount) AS AMT1, " & _
                   "SUM(TRANSFEROUTdetail.discount) AS DIS1, " & _
                   "SUM(TRANSFEROUTdetail.quantity) AS QTY1,COUNT(TRANSFEROUTdetail.pno1)AS NCOUNT1 FROM " + _
                   "((TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno)LEFT JOIN product ON product.pno1=TRANSFEROUTdetail.pno1) " + _
                   "LEFT JOIN party ON party.pcode=product.company " + _
                   "WHERE product.company IN(" & P_TPROD2 & ") AND transferout.PCODE IN(" & P_TPROD1 & ") AND TRANSFEROUT.INVDATE BETWEEN ? AND ? " + _
                   "GROUP BY product.pname, product.pack1,product.pack2,party.pname,product.groupname"

            ' UNION ALL keeps rows from both sources even when they are identical, so a product
            ' that was both sold and transferred out contributes two rows. The outer GROUP BY then
            ' adds them. For example, 3 sale lines with quantity 10 plus 2 transfer lines with
            ' quantity 5 give NCOUNT 5 and QTY 15.
            SQLU = SQL1 & " UNION ALL " & SQL2
            SQL1 = "SELECT  PRODUCT,PNAME,PACK1,PACK2,groupname,SUM(AMT1) AS AMT,SUM(DIS1) AS DIS, SUM(QTY1) AS QTY, SUM(NCOUNT1) AS NCOUNT FROM (" & SQLU & ") GROUP BY PRODUCT,PNAME,PACK1,PACK2,groupname " & SearchOrder & ""
        End If

        ' The single-source queries have two placeholders. The union has four, two per half, so
        ' the dates are passed twice, in the same start-then-end order as they appear in the SQL
        ' text.
        adoaccess = If(STYPE = 1 Or STYPE = 2, OpenWithParameters(Adocmd2, SQL1, cdt1, cdt2), OpenWithParameters(Adocmd2, SQL1, cdt1, cdt2, cdt1, cdt2))
        ' The grid is filled only when the recordset reports a positive count. Otherwise it keeps
        ' just the heading row.
        If adoaccess.RecordCount > 0 Then
            Dim j As Integer
            Dim kj As Long
            Dim Gcount As Integer
            Dim CLIENT As String
            Dim jx As Integer
            Dim Tamt As Double, Tnamt As Double
            Dim TAMT1, TNAMT1 As Double
            Dim OLDFILTER As String
            Dim ReportTitle As String
            ' The grid is pre-sized to the record count plus 5. Each company header and subtotal
            ' row also adds one row, so the grid keeps spare rows as it writes.
            myform.mshflexgrid1.rows = Val(adoaccess.RecordCount + 5)
            adoaccess.MoveFirst()
            ' jx counts detail rows in the current company group, and j is the next grid row to
            ' write.
            jx = 0
            j = 1
            kj = adoaccess.RecordCount

            ReportTitle = "MOST FAST MOVING PRODUCT REPORT " & cdt1 & " To " & cdt2

            If LetterFormat = 0 Then

            End If

            Do While adoaccess.EOF = False

                If LetterFormat = 0 Then

                End If
                ' Company headers and subtotals appear only for OTYPE 2. They rely on the query
                ' ordering by company name first, so each company's rows arrive together. For any
                ' OTYPE other than 1 or 2, the rows are ordered by company but printed without
                ' headers.
                If OTYPE = 2 Then
                    CLIENT = adoaccess!PNAME
                    ' On the first record OLDFILTER has not been set yet, so a non-empty company
                    ' name starts the first group.
                    If CLIENT <> OLDFILTER Then
                        ' A subtotal row is written only when the finished group had more than one
                        ' line. For example, two lines with amounts 100 and 50 and discounts 10
                        ' and 5 print TOTAL: 2, 150.00, 15.00 and 135.00.
                        If jx > 1 Then
                            myform.MSHFlexGrid1.set_TextMatrix(j, 0, "TOTAL: " & Val(jx))
                            myform.MSHFlexGrid1.set_TextMatrix(j, 4, Format(Tamt, "########0.00"))
                            myform.MSHFlexGrid1.set_TextMatrix(j, 5, Format(Tnamt, "########0.00"))
                            myform.MSHFlexGrid1.set_TextMatrix(j, 6, Format(Val(Tamt) - Val(Tnamt), "########0.00"))
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            j = j + 1
                        End If

                        ' The finished group's counts and sums go into the grand totals whether or
                        ' not a subtotal row was printed. Only then are they reset for the next
                        ' company.
                        Gcount = Gcount + jx
                        TAMT1 = TAMT1 + Tamt
                        TNAMT1 = TNAMT1 + Tnamt
                        jx = 0
                        Tamt = 0
                        Tnamt = 0
                        ' The company header goes in column 0. Row and Col are set first because
                        ' CellBackColor colours only the current cell.
                        myform.MSHFlexGrid1.set_TextMatrix(j, 0, adoaccess!PNAME)
                        myform.MSHFlexGrid1.Row = j
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        j = j + 1
                    End If
                    OLDFILTER = adoaccess!PNAME
                End If


                col = 0
                myform.MSHFlexGrid1.set_TextMatrix(j, col, adoaccess!PRODUCT)
                col = col + 1
                ' Packing is shown as PACK1 x PACK2; for example, 10 and 15 give "10x15".
                myform.MSHFlexGrid1.set_TextMatrix(j, col, adoaccess!PACK1 & "x" & adoaccess!PACK2)
                col = col + 1
                ' The trailing zeros in the format pad the value to at least two digits, so 7
                ' shows as "07".
                myform.MSHFlexGrid1.set_TextMatrix(j, col, Format(adoaccess!NCOUNT, "######00"))
                col = col + 1
                myform.MSHFlexGrid1.set_TextMatrix(j, col, Format(adoaccess!QTY, "#######00"))
                col = col + 1

                myform.MSHFlexGrid1.set_TextMatrix(j, col, Format(adoaccess!AMT, "######0.00"))
                col = col + 1
                ' Tamt collects amounts and Tnamt collects discounts for the current group.
                Tamt = Tamt + adoaccess!AMT
                myform.MSHFlexGrid1.set_TextMatrix(j, col, Format(adoaccess!DIS, "########0.00"))
                col = col + 1
                Tnamt = Tnamt + adoaccess!DIS
                ' NET AMT is amount minus discount; for example, 250 and 20 give 230.00.
                myform.MSHFlexGrid1.set_TextMatrix(j, col, Format(Val(adoaccess!AMT) - Val(adoaccess!DIS), "########0.00"))

                col = col + 1

                myform.MSHFlexGrid1.set_TextMatrix(j, col, adoaccess!PNAME)
                col = col + 1
                myform.MSHFlexGrid1.set_TextMatrix(j, col, adoaccess!GROUPNAME)
                col = col + 1
                ' The row counter grows before the cursor moves, so the subtotal logic sees the
                ' number of lines already printed in the group.
                jx = jx + 1
                adoaccess.MoveNext()
                j = j + 1
            Loop
            ' The last group has no following company change to trigger its subtotal, so it is
            ' written here. When OTYPE is not 2, jx has counted every row, and this prints one
            ' overall TOTAL row if there is more than one row.
            If jx > 1 Then
                myform.MSHFlexGrid1.set_TextMatrix(j, 0, "TOTAL: " & Val(jx))
                myform.MSHFlexGrid1.set_TextMatrix(j, 4, Format(Tamt, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(j, 5, Format(Tnamt, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(j, 6, Format(Val(Tamt) - Val(Tnamt), "########0.00"))
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                j = j + 1
            End If
            ' The last group is added to the grand totals.
            Gcount = Gcount + jx
            TAMT1 = TAMT1 + Tamt
            TNAMT1 = TNAMT1 + Tnamt

            ' The grand total row is written only in company-grouped mode. Each of columns 0, 4, 5
            ' and 6 is made current before being coloured yellow.
            If OTYPE = 2 Then
                myform.MSHFlexGrid1.set_TextMatrix(j, 0, "G TOTAL: " & Val(Gcount))
                myform.MSHFlexGrid1.Row = j
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow


                myform.MSHFlexGrid1.set_TextMatrix(j, 4, Format(TAMT1, "########0.00"))
                myform.MSHFlexGrid1.Row = j
                myform.MSHFlexGrid1.Col = 4
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow


                myform.MSHFlexGrid1.set_TextMatrix(j, 5, Format(TNAMT1, "########0.00"))
                myform.MSHFlexGrid1.Row = j
                myform.MSHFlexGrid1.Col = 5

                myform.MSHFlexGrid1.CellBackColor = Color.Yellow

                myform.MSHFlexGrid1.set_TextMatrix(j, 6, Format(Val(TAMT1) - Val(TNAMT1), "########0.00"))

                myform.MSHFlexGrid1.Row = j
                myform.MSHFlexGrid1.Col = 6
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                j = j + 1
            End If
        End If

        ' The recordset and connection are closed here. State 1 means the connection is open.
        adoaccess.Close()

        If Adocmd2.State = 1 Then Adocmd2.Close()

    End Sub


    '**********************END OF FAST MOVING REPORT 160318

End Class
