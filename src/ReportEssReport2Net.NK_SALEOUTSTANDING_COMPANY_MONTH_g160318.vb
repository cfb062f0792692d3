Imports ADODB


Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Builds a grid of unpaid sale and transfer amounts with one block per company in P_TPROD1,
    ''' one row per customer under it and one column group per month. p_Dt1 and p_Dt2 are
    ''' month-first date strings placed inside #...# literals in the SQL, while cdt1 and cdt2 are
    ''' used only in the headings. qtype 1 reads sales, 2 reads transfers and 3 reads both. W_DETAIL
    ''' 1 adds SALE and PAID columns beside each month's DUES column.
    ''' </summary>
    Sub NK_SALEOUTSTANDING_COMPANY_MONTH_g160318(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Object, ByVal P_TPROD1 As Object, ByVal IN_CREDIT As Object, ByVal W_DETAIL As Object, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Any runtime error is passed over, so later steps carry on with whatever values were set
        ' before it.
        On Error Resume Next
        Dim r As Object, c As Object, STRCODE As Object, sG As Object, sF As Object, sD As Object, sX As Object, sy As Object, sT As Double, sD1 As Object, sT1 As Object, S1C As Long, sP As Double
        Dim cn As New ADODB.Connection
        AdoConnectionString = constring
        cn.Open(constring)
        ' Setting rows and columns to zero clears any earlier report from the grid before the new
        ' header is built.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        Dim rs, rss, rsd, rst As ADODB.Recordset
        myform.Text = "SALE OUTSTANDING COMPANY MONTH WISE"
        myform.Label3.Text = "SALE OUTSTANDING COMPANY MONTH WISE FORM: " & Format(cdt1, "dd/MM/yyyy") & " To:" & Format(cdt2, "dd/MM/yyyy") & " As On:" & Format(Date.Today, "dd/MM/yyyy")
        ' LetterFormat 0 shows the form on screen. Any other value fills the grid while the form
        ' stays hidden.
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' Row 0 is the header and data starts at row 2 (r = 2 below), so row 1 stays blank. Rows
        ' grows by one each time a row is written.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(1)
        ' c is the next free column. Column 0 holds company and customer names.
        c = 0
        myform.MSHFlexGrid1.set_TextMatrix(0, c, "PARTY/COMPANY NAME")
        myform.MSHFlexGrid1.set_ColWidth(c, 3500)
        myform.MSHFlexGrid1.set_ColAlignment(c, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(c, 1)
        c = c + 1


        rs = New ADODB.Recordset
        ' Lists each month in range that has an unpaid sale or transfer for the chosen companies,
        ' labelled like "Apr-24". Sorting on the two-digit year and then the month puts Dec-23
        ' before Jan-24. This recordset is walked again for every customer and every company
        ' total, so its order fixes the column order everywhere.
        STRCODE = "select distinct format(sale.invdate,'MMM-yy') aS INVDATE, format(sale.invdate,'yy') as ye ,format(sale.invdate,'MM') as mo from (sale left join saledetail on saledetail.invno=sale.invno) left join product on product.pno1=saledetail.pno1 where product.company in(" & P_TPROD1 & ") and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and sale.gross>sale.paid UNION select FORMAT(transferout.invdate,'MMM-YY') AS INVDATE,format(transferout.invdate,'yy') as ye, format(transferout.invdate,'MM') as mo from (transferout left join transferoutdetail on transferoutdetail.invno=transferout.invno) left join product on product.pno1=transferoutdetail.pno1 where product.company in(" & P_TPROD1 & ") and transferout.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and transferout.gross>transferout.paid ORDER BY ye, mo"
        rs.Open(STRCODE, cn, 3, -1)
        ' With no months there are no columns to build, so the sub ends before any rows are
        ' written.
        If rs.RecordCount > 0 Then
            rs.MoveFirst()
        Else
            rs.Close()
            cn.Close()
            Exit Sub
        End If
        Do While Not rs.EOF
            ' With detail, each month adds three columns (SALE, PAID, DUES); otherwise it adds one
            ' DUES column. For example, two months with detail fill columns 1 to 6, and TOTAL
            ' lands in column 7.
            If W_DETAIL = 1 Then
                myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 3)
                myform.MSHFlexGrid1.set_TextMatrix(0, c, rs.Fields("invdate").Value & "-SALE")
                myform.MSHFlexGrid1.set_ColWidth(c, 1500)
                myform.MSHFlexGrid1.set_ColAlignment(c, 7)
                myform.MSHFlexGrid1.set_ColAlignmentFixed(c, 7)
                c = c + 1
                myform.MSHFlexGrid1.set_TextMatrix(0, c, rs.Fields("invdate").Value & "-PAID")
                myform.MSHFlexGrid1.set_ColWidth(c, 1500)
                myform.MSHFlexGrid1.set_ColAlignment(c, 7)
                c = c + 1

                myform.MSHFlexGrid1.set_TextMatrix(0, c, rs.Fields("invdate").Value & "-DUES")
                myform.MSHFlexGrid1.set_ColWidth(c, 1500)
                myform.MSHFlexGrid1.set_ColAlignment(c, 7)
                c = c + 1
            Else
                myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
                myform.MSHFlexGrid1.set_TextMatrix(0, c, rs.Fields("invdate").Value & "-DUES")
                myform.MSHFlexGrid1.set_ColWidth(c, 1500)
                myform.MSHFlexGrid1.set_ColAlignment(c, 7)
                c = c + 1
            End If

            rs.MoveNext()
        Loop

        ' The sum arrays are indexed by grid column, so they need room up to c, which is the TOTAL
        ' column's index at this point. Their slots start as Nothing, which counts as zero when a
        ' number is added to it.
        ReDim sG(c)
        ReDim sF(c)
        ReDim sD(c)
        ' The last column holds each row's total dues across all months.
        myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, c, "TOTAL")
        myform.MSHFlexGrid1.set_ColWidth(c, 1800)
        myform.MSHFlexGrid1.set_ColAlignment(c, 7)
        c = c + 1

        r = 2

        rss = New ADODB.Recordset
        rsd = New ADODB.Recordset
        rst = New ADODB.Recordset

        Dim dt1 As Object, dt2 As Object

        ' P_TPROD1 is a comma-joined list of codes placed straight into IN(...), e.g. "C1,C2".
        ' Each company found here becomes one block of rows.
        STRCODE = "select party.pname,party.pcode from party where party.pcode in(" & P_TPROD1 & ")"
        rss.Open(STRCODE, cn, 3, -1)
        If rss.RecordCount > 0 Then
            rss.MoveFirst()
        Else
            rss.Close()
            rs.Close()
            cn.Close()
            Exit Sub
        End If
        S1C = rss.RecordCount
        sy = "OUTSTANDING COMPANY MONTH WISE FROM " & cdt1 & " To " & cdt2
        Do While Not rss.EOF
            If LetterFormat = 0 Then
            End If
            ' The company row shows only its name, in bold on yellow in column 0. Its other cells
            ' stay empty.
            myform.MSHFlexGrid1.set_TextMatrix(r, 0, rss.Fields("PNAME").Value)
            myform.MSHFlexGrid1.Row = r
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            r = r + 1
            sT1 = rss.Fields("PCODE").Value
            ' Customers are parties with accounttype 1 that have an unpaid sale or transfer for
            ' this company's products. This query has no date filter, so a customer can get a row
            ' whose amounts are all zero for the chosen range.
            If qtype = 3 Then
                STRCODE = "select distinct party.pname, party.pcode from ((party inner join sale on sale.pcode=party.pcode) inner join saledetail on saledetail.invno=sale.invno)inner join product on product.pno1=saledetail.pno1 where party.accounttype=1 and product.company=" & sT1 & " AND SALE.GROSS > SALE.PAID union select distinct party.pname, party.pcode from ((party inner join transferout on transferout.pcode=party.pcode) inner join transferoutdetail on transferoutdetail.invno=transferout.invno)inner join product on product.pno1=transferoutdetail.pno1 where party.accounttype=1 and product.company=" & sT1 & " AND TRANSFEROUT.GROSS > TRANSFEROUT.PAID order by party.pname "
            ElseIf qtype = 1 Then
                STRCODE = "select distinct party.pname, party.pcode from ((party inner join sale on sale.pcode=party.pcode) inner join saledetail on saledetail.invno=sale.invno)inner join product on product.pno1=saledetail.pno1 where party.accounttype=1 and product.company=" & sT1 & " AND SALE.GROSS > SALE.PAID order by party.pname"
            ElseIf qtype = 2 Then
                STRCODE = "select distinct party.pname, party.pcode from ((party inner join transferout on transferout.pcode=party.pcode) inner join transferoutdetail on transferoutdetail.invno=transferout.invno)inner join product on product.pno1=transferoutdetail.pno1 where party.accounttype=1 and product.company=" & sT1 & " AND TRANSFEROUT.GROSS > TRANSFEROUT.PAID order by party.pname "
            End If
            rsd.Open(STRCODE, cn, 3, -1)
            If rsd.RecordCount > 0 Then
                rsd.MoveFirst()
            End If
            Do While Not rsd.EOF
                sD1 = rsd.Fields("PCODE").Value
                ' c is reset to 1 for each customer so that the values line up under the month
                ' columns built above.
                c = 1
                myform.MSHFlexGrid1.set_TextMatrix(r, 0, rsd.Fields("PNAME").Value)
                If rs.RecordCount > 0 Then
                    rs.MoveFirst()
                End If
                Do While Not rs.EOF
                    ' For each month, one aggregate query reads this customer's gross, paid and
                    ' due sums for the company's products. IIF with ISNULL turns a sum over no
                    ' rows into 0, so each month still yields one row.
                    dt1 = rs.Fields("invdate").Value
                    STRCODE = "SELECT IIF(ISNULL(SUM(sale.gross))=FALSE,SUM(sale.gross),0) AS GROSS, IIF(ISNULL(SUM(sale.paid))=FALSE,SUM(sale.paid),0) AS PAID,IIF(ISNULL(SUM(sale.gross-sale.paid))=FALSE,SUM(sale.gross-sale.paid),0) AS DUEAMT from ((sale INNER JOIN saledetail ON sale.invno=saledetail.invno)LEFT JOIN product ON product.pno1=saledetail.pno1) where FORMAT(SALE.INVDATE,'MMm-yy')='" & dt1 & "' and sale.pcode= " & sD1 & " AND PRODUCT.COMPANY IN (" & sT1 & ") AND SALE.GROSS > SALE.PAID and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
                    sX = "SELECT IIF(ISNULL(SUM(transferout.gross))=FALSE,SUM(transferout.gross),0) AS GROSS, IIF(ISNULL(SUM(transferout.paid))=FALSE,SUM(transferout.paid),0) AS PAID,IIF(ISNULL(SUM(transferout.gross-transferout.paid))=FALSE,SUM(transferout.gross-transferout.paid),0) AS DUEAMT from ((transferout INNER JOIN transferoutdetail ON transferout.invno=transferoutdetail.invno)LEFT JOIN product ON product.pno1=transferoutdetail.pno1) where FORMAT(transferout.INVDATE,'MMM-yy')='" & dt1 & "' and transferout.pcode= " & sD1 & " AND PRODUCT.COMPANY IN (" & sT1 & ") AND TRANSFEROUT.GROSS > TRANSFEROUT.PAID and transferout.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
                    If qtype = 1 Then
                        rst.Open(STRCODE, cn, 3, -1)
                    ElseIf qtype = 2 Then
                        rst.Open(sX, cn, 3, -1)
                    ElseIf qtype = 3 Then
                        ' For both types, the two selects are joined with UNION ALL, so rows from
                        ' sale and transferout are both kept. An outer query then sums them into a
                        ' single row.
                        sX = STRCODE & " union all " & sX
                        STRCODE = "SELECT IIF(ISNULL(SUM(gross))=FALSE,SUM(gross),0) AS GROSS, IIF(ISNULL(SUM(paid))=FALSE,SUM(paid),0) AS PAID,IIF(ISNULL(SUM(gross-paid))=FALSE,SUM(gross-paid),0) AS DUEAMT from (" & sX & ")"
                        rst.Open(STRCODE, cn, 3, -1)
                    End If
                    ' sG, sF and sD add up each column across the company's customers. sP adds
                    ' this customer's dues across months for the row total. For example, dues of
                    ' 100 in Apr and 50 in May give 150 in TOTAL.
                    If rst.RecordCount > 0 Then
                        If W_DETAIL = 1 Then
                            myform.MSHFlexGrid1.set_TextMatrix(r, c, rst.Fields("GROSS").Value)
                            sG(c) = sG(c) + rst.Fields("GROSS").Value
                            c = c + 1
                            myform.MSHFlexGrid1.set_TextMatrix(r, c, rst.Fields("PAID").Value)
                            sF(c) = sF(c) + rst.Fields("PAID").Value
                            c = c + 1
                        End If
                        myform.MSHFlexGrid1.set_TextMatrix(r, c, rst.Fields("DUEAMT").Value)
                        sD(c) = sD(c) + rst.Fields("DUEAMT").Value
                        c = c + 1
                        sP = sP + rst.Fields("DUEAMT").Value
                        rst.Close()
                    End If
                    rs.MoveNext()
                Loop
                ' sT gathers the company's grand total. sP is cleared so that the next customer
                ' starts from zero.
                myform.MSHFlexGrid1.set_TextMatrix(r, c, Format(sP, "#####0.00"))
                sT = sT + sP
                sP = 0
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                r = r + 1
                rsd.MoveNext()
            Loop
            rsd.Close()

            ' The company total row walks the months in the same column order as the header. It
            ' writes each column sum and resets it to 0, so the next company starts fresh.
            dt1 = cdt1
            dt2 = Format(cdt2, "dd/MM/YYYY")
            c = 1
            myform.MSHFlexGrid1.set_TextMatrix(r, 0, "C Total-")
            myform.MSHFlexGrid1.Row = r
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.CellFontBold = True
            If rs.RecordCount > 0 Then
                rs.MoveFirst()
            End If
            Do While Not rs.EOF
                dt1 = rs.Fields("invdate").Value
                If W_DETAIL = 1 Then
                    myform.MSHFlexGrid1.set_TextMatrix(r, c, sG(c))
                    sG(c) = 0
                    myform.MSHFlexGrid1.Row = r
                    myform.MSHFlexGrid1.Col = c
                    myform.MSHFlexGrid1.CellFontBold = True
                    c = c + 1
                    myform.MSHFlexGrid1.set_TextMatrix(r, c, sF(c))
                    sF(c) = 0
                    myform.MSHFlexGrid1.Row = r
                    myform.MSHFlexGrid1.Col = c
                    myform.MSHFlexGrid1.CellFontBold = True
                    c = c + 1
                End If
                myform.MSHFlexGrid1.set_TextMatrix(r, c, sD(c))
                sD(c) = 0
                myform.MSHFlexGrid1.Row = r
                myform.MSHFlexGrid1.Col = c
                myform.MSHFlexGrid1.CellFontBold = True
                c = c + 1
                rs.MoveNext()
            Loop
            ' The TOTAL cell of this row is the sum of the customers' row totals. sT is cleared
            ' for the next company.
            myform.MSHFlexGrid1.set_TextMatrix(r, c, Format(sT, "#####0.00"))
            myform.MSHFlexGrid1.Row = r
            myform.MSHFlexGrid1.Col = c
            myform.MSHFlexGrid1.CellFontBold = True
            sT = 0
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            r = r + 1
            rss.MoveNext()
        Loop
        rss.Close()

        ' State 1 is adStateOpen.
        If cn.State = 1 Then
            cn.Close()
        End If

    End Sub
End Class
