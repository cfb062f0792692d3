Imports ADODB

Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' Fills myform's grid with a reconciliation of replacement-in against replacement-out for the
    ''' given names and date range. P_RT = 1 groups by party name and any other value groups by
    ''' district name. S_RT = 1 prices lines at rate1/rate and any other value prices them at mrp.
    ''' P_RTYPE picks which out sources join the replaceout rows. Each product gets a row with in,
    ''' out and difference columns. A group with two or more product rows gets a bold subtotal, and
    ''' more than one group adds a grand total. The work ends with a user-log entry.
    ''' </summary>
    Sub Sk_RplOutReport(ByVal myform As Object, _
                        ByVal constring As String, _
                        ByVal p_Dt1 As String, _
                        ByVal p_Dt2 As String, _
                        ByVal cdt1 As Date, _
                        ByVal cdt2 As Date, _
                        ByVal P_TName As Object, _
                        ByVal P_RTYPE As Integer, _
                        ByVal P_RT As Integer, _
                        ByVal S_RT As Integer, _
                        ByVal LoginOperator As String, _
                        Optional ByVal RptMenuPath As String = "", _
                        Optional ByVal RptLegend As String = "", _
                        Optional ByVal letterformat As Integer = 0, _
                        Optional ByVal pmsUseFastMode As Boolean = False)
        ' Any failing statement is skipped and execution carries on. If the connection or query
        ' fails, the grid keeps only its header and the rest of the steps still run.
        On Error Resume Next
        Dim expErrLog As New clsPmsErrorLog
        Dim conn1 As New ADODB.Connection
        ' This connection serves the one report query and is closed at the end or when the
        ' progress check ends the run early.
        conn1.Open(constring)
        Dim SQL As String
        ' RowsCount holds the query's record count, and X holds the 1-based position of the
        ' current record for the progress logic.
        Dim RowsCount As Double, X As Long
        Dim CntRow As Integer

        Dim RptTitle1, RptTitle2 As String
        Dim SQLI As String
        Dim SQLII As String
        ' Sumou is the report-wide out quantity shown in the grand total. Sumexp accumulates the
        ' report-wide E amount.
        Dim Sumou As Double, Sumexp As Double
        ' Tot1 is the current group's B quantity. Tot2 and Tot3 are the group's total in quantity
        ' and in amount over B, E and F. All three are zeroed at each group break.
        Dim Tot1, Tot2, Tot3 As Double
        Dim SQLIII, SQLIV, SQLV, SQLVI As String
        ' Processrow holds the handle returned by pmsSetProcess on the first record. Later status
        ' checks and the final close are passed this handle.
        Dim Processrow As Integer
        ' MRow is the grid row being written. X1 counts the groups seen, and the grand total
        ' appears only when X1 exceeds 1.
        Dim MRow As Integer, X1 As Integer = 0
        ' T7 and T6 are the current product's in quantity and in amount, shown in columns 4 and 5.
        ' T1 is the report-wide B quantity, and t11 is the report-wide F quantity. T9 is the
        ' group's out amount, and T12 is the report-wide out amount. T8 and t3 sum the group's F
        ' and B amounts.
        Dim T1 As Double, T2 As Double, t3 As Double, t4 As Double, t5 As Double, T6 As Double, T7 As Double, T8 As Double, T9 As Double, t11 As Double, T12 As Double
        Dim xName1 As String
        ' xold1 keeps the previous record's group name and oldto the previous product name.
        ' Comparing the current record against them drives the group and product breaks.
        Dim xold1 As String, xold2 As String
        Dim oldto As String
        ' nrow counts the product rows written in the current group. It is 0 right after a group
        ' header, which forces a fresh product row.
        Dim nrow As Integer
        ' t32 and t52 hold the current record's quantity and amount. t62 is the report-wide E
        ' quantity for the grand total. t42 and T72 sum the group's E amount and the report-wide F
        ' amount.
        Dim t32 As Double, t42 As Double, t52 As Double, t62 As Double, T72 As Double, nrx As Integer

        ' totine, totinr and totouto are the group's E, F and out quantities, shown in the
        ' subtotal row. totdifqty and totdifamt are the report-wide in quantity and in amount for
        ' the grand total.
        Dim totinr As Double, totine As Double, totouto As Double, totdifamt As Double, totdifqty As Double

        Dim Rec3 As New ADODB.Recordset

        ' A letterformat of 0 shows the form on screen. Any other value keeps it hidden while the
        ' grid is still filled.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "Breakage/Expiry, Rpl/Breakage Reconcilation"
        ' The caption shows both dates as day/month/two-digit year, whatever order p_Dt1 and p_Dt2
        ' use in the SQL.
        myform.Label3.Text = "Rpl-Breakage Reconcilation Breakage-Expiry From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        ' Members starting with a dot refer to myform, which is late bound as Object. Its grid and
        ' label members are resolved only at run time.
        With myform
            ' The four query sets differ only in the grouping column (party name or district name)
            ' and the price column (rate1/rate or mrp). Their shape and tags are identical.
            If P_RT = 1 Then
                If S_RT = 1 Then
                    ' P_TName is pasted inside IN ( ), so it must already be a comma-separated
                    ' list of quoted names such as 'A','B'. p_Dt1 and p_Dt2 go between # marks, so
                    ' they must be date text the database reads in that form. Each line's amount
                    ' is quantity × rate1 − discount, summed per name and product. For example, 3
                    ' × 10 − 2 gives 28.
                    SQLI = "SELECT 'B' As Type1,party.pname As Type,Product.Pname As Product, Sum(replaceindetail.quantity) As Qty, Sum(replaceindetail.quantity * replaceindetail.rate1 - replaceindetail.discount) As Amt FROM (((replacein LEFT JOIN replaceindetail ON replacein.creditno = replaceindetail.creditno) LEFT JOIN product ON replaceindetail.pno1 = product.pno1) LEFT JOIN party ON replacein.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno WHERE party.pname In (" & P_TName & ") And Replacein.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And replaceindetail.status = 'B' Group By Party.Pname ,Product.Pname"
                    ' This query repeats SQLI with status 'E' and tags its rows 'E'. Those rows
                    ' feed the IN(E) column.
                    SQLII = "SELECT 'E' As Type1,party.pname As Type,Product.Pname As Product, Sum(replaceindetail.quantity) As Qty, Sum(replaceindetail.quantity * replaceindetail.rate1 - replaceindetail.discount) As Amt FROM (((replacein LEFT JOIN replaceindetail ON replacein.creditno = replaceindetail.creditno) LEFT JOIN product ON replaceindetail.pno1 = product.pno1) LEFT JOIN party ON replacein.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno WHERE party.pname In (" & P_TName & ") And Replacein.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And replaceindetail.status = 'E' Group By Party.Pname ,Product.Pname"
                    ' This query repeats SQLI with status 'F' and tags its rows 'F'. Those rows
                    ' feed the IN(S) column.
                    SQLIII = "SELECT 'F' As Type1,party.pname As Type,Product.Pname As Product, Sum(replaceindetail.quantity) As Qty, Sum(replaceindetail.quantity * replaceindetail.rate1 - replaceindetail.discount) As Amt FROM (((replacein LEFT JOIN replaceindetail ON replacein.creditno = replaceindetail.creditno) LEFT JOIN product ON replaceindetail.pno1 = product.pno1) LEFT JOIN party ON replacein.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno WHERE party.pname In (" & P_TName & ") And Replacein.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And replaceindetail.status = 'F' Group By Party.Pname ,Product.Pname"
                    ' Every replaceout detail line in range is tagged 'O' with no status filter.
                    ' Its quantity and amount feed the OUT columns.
                    SQLIV = "SELECT 'O' As Type1,party.pname As Type, product.pname As Product, Sum(replaceoutdetail.quantity) As Qty, Sum(replaceoutdetail.quantity * replaceoutdetail.rate - replaceoutdetail.discount) AS Amt FROM (((replaceout LEFT JOIN replaceoutdetail ON replaceout.invno = replaceoutdetail.invno) LEFT JOIN product ON replaceoutdetail.pno1 = product.pno1) LEFT JOIN party ON replaceout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno Where party.pname In (" & P_TName & ") And Replaceout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# GROUP BY party.pname, product.pname"
                    ' Sale lines contribute their repqty as extra 'O' rows. Because they share the
                    ' tag, the loop adds them to the same OUT cells as replaceout rows for the
                    ' same name and product.
                    SQLV = "SELECT 'O' As Type1,party.pname As Type, product.pname As Product, Sum(Saledetail.repqty) As Qty, Sum(Saledetail.repqty * Saledetail.rate - Saledetail.discount) AS Amt FROM (((Sale LEFT JOIN Saledetail ON Sale.invno = Saledetail.invno) LEFT JOIN product ON Saledetail.pno1 = product.pno1) LEFT JOIN party ON Sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno Where party.pname In (" & P_TName & ") And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And VAl(Saledetail.repqty) > '0' GROUP BY party.pname, product.pname"
                    ' Transfer-out lines contribute their repqty as 'O' rows in the same way as
                    ' the sale query.
                    SQLVI = "SELECT 'O' As Type1,party.pname As Type, product.pname As Product, Sum(Transferoutdetail.repqty) As Qty, Sum(Transferoutdetail.repqty * Transferoutdetail.rate - Transferoutdetail.discount) AS Amt FROM (((Transferout LEFT JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) LEFT JOIN product ON Transferoutdetail.pno1 = product.pno1) LEFT JOIN party ON Transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno Where party.pname In (" & P_TName & ") And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And VAl(Transferoutdetail.repqty) > '0' GROUP BY party.pname, product.pname"
                Else
                    ' In this branch every amount uses mrp in place of rate1 (in) or rate (out).
                    ' The filters and grouping match the branch above.
                    SQLI = "SELECT 'B' As Type1,party.pname As Type,Product.Pname As Product, Sum(replaceindetail.quantity) As Qty, Sum(replaceindetail.quantity * replaceindetail.mrp - replaceindetail.discount) As Amt FROM (((replacein LEFT JOIN replaceindetail ON replacein.creditno = replaceindetail.creditno) LEFT JOIN product ON replaceindetail.pno1 = product.pno1) LEFT JOIN party ON replacein.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno WHERE party.pname In (" & P_TName & ") And Replacein.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And replaceindetail.status = 'B' Group By Party.Pname ,Product.Pname"
                    SQLII = "SELECT 'E' As Type1,party.pname As Type,Product.Pname As Product, Sum(replaceindetail.quantity) As Qty, Sum(replaceindetail.quantity * replaceindetail.mrp - replaceindetail.discount) As Amt FROM (((replacein LEFT JOIN replaceindetail ON replacein.creditno = replaceindetail.creditno) LEFT JOIN product ON replaceindetail.pno1 = product.pno1) LEFT JOIN party ON replacein.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno WHERE party.pname In (" & P_TName & ") And Replacein.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And replaceindetail.status = 'E' Group By Party.Pname ,Product.Pname"
                    SQLIII = "SELECT 'F' As Type1,party.pname As Type,Product.Pname As Product, Sum(replaceindetail.quantity) As Qty, Sum(replaceindetail.quantity * replaceindetail.mrp - replaceindetail.discount) As Amt FROM (((replacein LEFT JOIN replaceindetail ON replacein.creditno = replaceindetail.creditno) LEFT JOIN product ON replaceindetail.pno1 = product.pno1) LEFT JOIN party ON replacein.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno WHERE party.pname In (" & P_TName & ") And Replacein.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And replaceindetail.status = 'F' Group By Party.Pname ,Product.Pname"
                    SQLIV = "SELECT 'O' As Type1,party.pname As Type, product.pname As Product, Sum(replaceoutdetail.quantity) As Qty, Sum(replaceoutdetail.quantity * replaceoutdetail.mrp - replaceoutdetail.discount) AS Amt FROM (((replaceout LEFT JOIN replaceoutdetail ON replaceout.invno = replaceoutdetail.invno) LEFT JOIN product ON replaceoutdetail.pno1 = product.pno1) LEFT JOIN party ON replaceout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno Where party.pname In (" & P_TName & ") And Replaceout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# GROUP BY party.pname, product.pname"
                    SQLV = "SELECT 'O' As Type1,party.pname As Type, product.pname As Product, Sum(Saledetail.repqty) As Qty, Sum(Saledetail.repqty * Saledetail.mrp - Saledetail.discount) AS Amt FROM (((Sale LEFT JOIN Saledetail ON Sale.invno = Saledetail.invno) LEFT JOIN product ON Saledetail.pno1 = product.pno1) LEFT JOIN party ON Sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno Where party.pname In (" & P_TName & ") And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And VAl(Saledetail.repqty) > '0' GROUP BY party.pname, product.pname"
                    SQLVI = "SELECT 'O' As Type1,party.pname As Type, product.pname As Product, Sum(Transferoutdetail.repqty) As Qty, Sum(Transferoutdetail.repqty * Transferoutdetail.mrp - Transferoutdetail.discount) AS Amt FROM (((Transferout LEFT JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) LEFT JOIN product ON Transferoutdetail.pno1 = product.pno1) LEFT JOIN party ON Transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno Where party.pname In (" & P_TName & ") And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And VAl(Transferoutdetail.repqty) > '0' GROUP BY party.pname, product.pname"
                End If
            Else
                If S_RT = 1 Then
                    ' District grouping filters and groups on district.districtname. P_TName must
                    ' therefore hold quoted district names rather than party names.
                    SQLI = "SELECT 'B' As Type1,district.districtname As Type,Product.Pname As Product, Sum(replaceindetail.quantity) As Qty, Sum(replaceindetail.quantity * replaceindetail.rate1 - replaceindetail.discount) As Amt FROM (((replacein LEFT JOIN replaceindetail ON replacein.creditno = replaceindetail.creditno) LEFT JOIN product ON replaceindetail.pno1 = product.pno1) LEFT JOIN party ON replacein.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno WHERE district.districtname In (" & P_TName & ") And Replacein.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And replaceindetail.status = 'B' Group By district.districtname ,Product.Pname"
                    SQLII = "SELECT 'E' As Type1,district.districtname As Type,Product.Pname As Product, Sum(replaceindetail.quantity) As Qty, Sum(replaceindetail.quantity * replaceindetail.rate1 - replaceindetail.discount) As Amt FROM (((replacein LEFT JOIN replaceindetail ON replacein.creditno = replaceindetail.creditno) LEFT JOIN product ON replaceindetail.pno1 = product.pno1) LEFT JOIN party ON replacein.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno WHERE district.districtname In (" & P_TName & ") And Replacein.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And replaceindetail.status = 'E' Group By district.districtname ,Product.Pname"
                    SQLIII = "SELECT 'F' As Type1,district.districtname As Type,Product.Pname As Product, Sum(replaceindetail.quantity) As Qty, Sum(replaceindetail.quantity * replaceindetail.rate1 - replaceindetail.discount) As Amt FROM (((replacein LEFT JOIN replaceindetail ON replacein.creditno = replaceindetail.creditno) LEFT JOIN product ON replaceindetail.pno1 = product.pno1) LEFT JOIN party ON replacein.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno WHERE district.districtname In (" & P_TName & ") And Replacein.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And replaceindetail.status = 'F' Group By district.districtname ,Product.Pname"
                    SQLIV = "SELECT 'O' As Type1,district.districtname As Type, product.pname As Product, Sum(replaceoutdetail.quantity) As Qty, Sum(replaceoutdetail.quantity * replaceoutdetail.rate - replaceoutdetail.discount) AS Amt FROM (((replaceout LEFT JOIN replaceoutdetail ON replaceout.invno = replaceoutdetail.invno) LEFT JOIN product ON replaceoutdetail.pno1 = product.pno1) LEFT JOIN party ON replaceout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno Where district.districtname In (" & P_TName & ") And Replaceout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# GROUP BY district.districtname, product.pname"
                    SQLV = "SELECT 'O' As Type1,district.districtname As Type, product.pname As Product, Sum(Saledetail.repqty) As Qty, Sum(Saledetail.repqty * Saledetail.rate - Saledetail.discount) AS Amt FROM (((Sale LEFT JOIN Saledetail ON Sale.invno = Saledetail.invno) LEFT JOIN product ON Saledetail.pno1 = product.pno1) LEFT JOIN party ON Sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno Where district.districtname In (" & P_TName & ") And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And VAl(Saledetail.repqty) > '0' GROUP BY district.districtname, product.pname"
                    SQLVI = "SELECT 'O' As Type1,district.districtname As Type, product.pname As Product, Sum(Transferoutdetail.repqty) As Qty, Sum(Transferoutdetail.repqty * Transferoutdetail.rate - Transferoutdetail.discount) AS Amt FROM (((Transferout LEFT JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) LEFT JOIN product ON Transferoutdetail.pno1 = product.pno1) LEFT JOIN party ON Transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno Where district.districtname In (" & P_TName & ") And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And VAl(Transferoutdetail.repqty) > '0' GROUP BY district.districtname, product.pname"
                Else
                    SQLI = "SELECT 'B' As Type1,district.districtname As Type,Product.Pname As Product, Sum(replaceindetail.quantity) As Qty, Sum(replaceindetail.quantity * replaceindetail.mrp - replaceindetail.discount) As Amt FROM (((replacein LEFT JOIN replaceindetail ON replacein.creditno = replaceindetail.creditno) LEFT JOIN product ON replaceindetail.pno1 = product.pno1) LEFT JOIN party ON replacein.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno WHERE district.districtname In (" & P_TName & ") And Replacein.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And replaceindetail.status = 'B' Group By district.districtname ,Product.Pname"
                    SQLII = "SELECT 'E' As Type1,district.districtname As Type,Product.Pname As Product, Sum(replaceindetail.quantity) As Qty, Sum(replaceindetail.quantity * replaceindetail.mrp - replaceindetail.discount) As Amt FROM (((replacein LEFT JOIN replaceindetail ON replacein.creditno = replaceindetail.creditno) LEFT JOIN product ON replaceindetail.pno1 = product.pno1) LEFT JOIN party ON replacein.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno WHERE district.districtname In (" & P_TName & ") And Replacein.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And replaceindetail.status = 'E' Group By district.districtname ,Product.Pname"
                    SQLIII = "SELECT 'F' As Type1,district.districtname As Type,Product.Pname As Product, Sum(replaceindetail.quantity) As Qty, Sum(replaceindetail.quantity * replaceindetail.mrp - replaceindetail.discount) As Amt FROM (((replacein LEFT JOIN replaceindetail ON replacein.creditno = replaceindetail.creditno) LEFT JOIN product ON replaceindetail.pno1 = product.pno1) LEFT JOIN party ON replacein.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno WHERE district.districtname In (" & P_TName & ") And Replacein.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And replaceindetail.status = 'F' Group By district.districtname ,Product.Pname"
                    SQLIV = "SELECT 'O' As Type1,district.districtname As Type, product.pname As Product, Sum(replaceoutdetail.quantity) As Qty, Sum(replaceoutdetail.quantity * replaceoutdetail.mrp - replaceoutdetail.discount) AS Amt FROM (((replaceout LEFT JOIN replaceoutdetail ON replaceout.invno = replaceoutdetail.invno) LEFT JOIN product ON replaceoutdetail.pno1 = product.pno1) LEFT JOIN party ON replaceout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno Where district.districtname In (" & P_TName & ") And Replaceout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# GROUP BY district.districtname, product.pname"
                    SQLV = "SELECT 'O' As Type1,district.districtname As Type, product.pname As Product, Sum(Saledetail.repqty) As Qty, Sum(Saledetail.repqty * Saledetail.mrp - Saledetail.discount) AS Amt FROM (((Sale LEFT JOIN Saledetail ON Sale.invno = Saledetail.invno) LEFT JOIN product ON Saledetail.pno1 = product.pno1) LEFT JOIN party ON Sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno Where district.districtname In (" & P_TName & ") And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And VAl(Saledetail.repqty) > '0' GROUP BY district.districtname, product.pname"
                    SQLVI = "SELECT 'O' As Type1,district.districtname As Type, product.pname As Product, Sum(Transferoutdetail.repqty) As Qty, Sum(Transferoutdetail.repqty * Transferoutdetail.mrp - Transferoutdetail.discount) AS Amt FROM (((Transferout LEFT JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) LEFT JOIN product ON Transferoutdetail.pno1 = product.pno1) LEFT JOIN party ON Transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno Where district.districtname In (" & P_TName & ") And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And VAl(Transferoutdetail.repqty) > '0' GROUP BY district.districtname, product.pname"
                End If
            End If

            ' P_RTYPE 1 adds sale replacement rows, 2 adds transfer-out rows and 3 adds both. Any
            ' other value leaves SQL empty, so the open fails and is skipped, RowsCount stays 0
            ' and only the header is shown. SQLI unioned with itself keeps SQLI's distinct rows,
            ' and the later UNION ALL parts keep all of their rows.
            If P_RTYPE = 1 Then
                ' The loop below depends on this ORDER BY. Rows for one name must arrive together
                ' and, within the name, rows for one product together, or the group and product
                ' breaks fire again.
                SQL = SQLI & " UNION " & SQLI & " UNION ALL " & SQLII & " UNION ALL " & SQLIII & " UNION ALL " & SQLIV & " UNION ALL " & SQLV & " Order By Type,Product,Type1"
            ElseIf P_RTYPE = 2 Then
                SQL = SQLI & " UNION " & SQLI & " UNION ALL " & SQLII & " UNION ALL " & SQLIII & " UNION ALL " & SQLIV & " UNION ALL " & SQLVI & " Order By Type,Product,Type1"
            ElseIf P_RTYPE = 3 Then
                SQL = SQLI & " UNION " & SQLI & " UNION ALL " & SQLII & " UNION ALL " & SQLIII & " UNION ALL " & SQLIV & " UNION ALL " & SQLV & " UNION ALL " & SQLVI & " Order By Type,Product,Type1"
            End If
            ' The grid is cleared and set to ten columns so every column index used below exists.
            ' Row 0 becomes the header row.
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(10)
            ' Column 0's header follows P_RT, matching the grouping column chosen in the queries.
            If P_RT = 1 Then
                .MSHFlexGrid1.set_TextMatrix(0, 0, "PARTY / PRODUCT")
            Else
                .MSHFlexGrid1.set_TextMatrix(0, 0, "HQtr / PRODUCT")
            End If

            ' Alignment code 1 is left-centre and 7 is right-centre in the flex grid's alignment
            ' values, so column 0 and column 1 are left-aligned and the rest right-aligned.
            .MSHFlexGrid1.set_ColWidth(0, 3000)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)


            .MSHFlexGrid1.set_TextMatrix(0, 1, "IN(B)")
            .MSHFlexGrid1.set_ColWidth(1, 1000)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)


            .MSHFlexGrid1.set_TextMatrix(0, 2, "IN(E)")
            .MSHFlexGrid1.set_ColWidth(2, 1000)
            .MSHFlexGrid1.set_ColAlignment(2, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 3, "IN(S)")
            .MSHFlexGrid1.set_ColWidth(3, 1000)
            .MSHFlexGrid1.set_ColAlignment(3, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 7)

            ' TOTAL IN is the sum of the three in-columns B, E and S for the row.
            .MSHFlexGrid1.set_TextMatrix(0, 4, "TOTAL IN")
            .MSHFlexGrid1.set_ColWidth(4, 1200)
            .MSHFlexGrid1.set_ColAlignment(4, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(4, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 5, "TOTAL IN AMT")
            .MSHFlexGrid1.set_ColWidth(5, 1500)
            .MSHFlexGrid1.set_ColAlignment(5, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(5, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 6, "OUT QTY")
            .MSHFlexGrid1.set_ColWidth(6, 1500)
            .MSHFlexGrid1.set_ColAlignment(6, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(6, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 7, "OUT AMT")
            .MSHFlexGrid1.set_ColWidth(7, 1500)
            .MSHFlexGrid1.set_ColAlignment(7, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(7, 7)

            ' DIFF(OUT-IN) is OUT QTY minus TOTAL IN, and DIFF AMT is OUT AMT minus TOTAL IN AMT.
            ' Both are recomputed from the row's cells after every record.
            .MSHFlexGrid1.set_TextMatrix(0, 8, "DIFF(OUT-IN)")
            .MSHFlexGrid1.set_ColWidth(8, 1500)
            .MSHFlexGrid1.set_ColAlignment(8, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(8, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 9, "DIFF AMT")
            .MSHFlexGrid1.set_ColWidth(9, 1500)
            .MSHFlexGrid1.set_ColAlignment(9, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(9, 7)

            ' MRow is still 0 here, so this shrinks the grid to the header row alone, undoing the
            ' two rows set earlier. MRow then becomes 1 for the first group break.
            .MSHFlexGrid1.Rows = MRow + 1
            MRow = MRow + 1
            ' The recordset is replaced with a new one so the query always runs on an unopened
            ' object.
            Rec3 = Nothing
            Rec3 = New ADODB.Recordset
            ' A static cursor is used so RecordCount returns the real number of rows, which the
            ' progress check compares against the current position.
            Rec3.Open(SQL, conn1, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            RowsCount = Rec3.RecordCount
            If RowsCount > 0 Then
                ' In fast mode repainting is suspended while rows are added. It is switched back
                ' on after the loop or before an early exit.
                If pmsUseFastMode Then .MSHFlexGrid1.Redraw = False
                ' Loop for the Record.....
                While Not Rec3.EOF
                    ' AbsolutePosition is 1-based, so X is 1 on the first record and equals
                    ' RowsCount on the last.
                    CntRow = Rec3.AbsolutePosition
                    X = CntRow
                    RptTitle1 = "Rpl/Breakage Reconcilation, Breakage/Expiry From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    If Val(X) = 1 Then
                        ' The progress display is opened on the first record only, and its handle
                        ' is kept for every later check.
                        Processrow = pmsSetProcess("Please Wait !!! Preparing Report.....", RptTitle1)
                    Else
                        ' The status is polled on every record outside fast mode. In fast mode it
                        ' is polled only on every 25th record and on the last one. For 60 records
                        ' in fast mode the checks fall at 25, 50 and 60.
                        If Not (pmsUseFastMode AndAlso Val(X) Mod 25 <> 0) OrElse Val(X) = Val(RowsCount) Then
                            ' When the status check returns True, the report stops where it is.
                            ' Redraw is restored, the recordset and connection are closed, and the
                            ' progress display is closed before leaving, so the grid keeps only
                            ' the rows written so far.
                            If pmsProcessStatus(Processrow, "") Then
                                If pmsUseFastMode Then .MSHFlexGrid1.Redraw = True
                                Rec3.Close()
                                conn1.Close()
                                Call pmsCloseProcess(Processrow)
                                Exit Sub
                            End If
                        End If
                    End If

                    RptTitle2 = "Gathering Information....."
                    ' The Type column carries the party or district name, which is the group key.
                    xName1 = Rec3.Fields("Type").Value
                    ' A change of name closes the previous group and opens a new one. On the first
                    ' record xold1 is still empty, so a group always opens and no subtotal is
                    ' written.
                    If xName1 <> xold1 Then
                        ' The subtotal is written only when the finished group had at least two
                        ' product rows. A group with one product gets no subtotal row, since it
                        ' would repeat that row.
                        If nrow > 1 Then
                            MRow = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = MRow + 1
                            .mshflexgrid1.row = MRow
                            .mshflexgrid1.col = 0
                            .mshflexgrid1.cellfontbold = True
                            ' The subtotal row shows the group's B, E and S quantities, its in
                            ' quantity and amount, and its out quantity and amount. The two
                            ' differences are computed from the cells just written.
                            .MSHFlexGrid1.set_TextMatrix(MRow, 0, "TOTAL : ")
                            .mshflexgrid1.row = MRow
                            .mshflexgrid1.col = 1
                            .mshflexgrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(MRow, 1, Val(Tot1))
                            .mshflexgrid1.row = MRow
                            .mshflexgrid1.col = 2
                            .mshflexgrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(MRow, 2, Val(totine))
                            .mshflexgrid1.row = MRow
                            .mshflexgrid1.col = 3
                            .mshflexgrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(MRow, 3, Val(totinr))
                            .mshflexgrid1.row = MRow
                            .mshflexgrid1.col = 4
                            .mshflexgrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(MRow, 4, Val(Tot2))
                            .mshflexgrid1.row = MRow
                            .mshflexgrid1.col = 5
                            .mshflexgrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(MRow, 5, Format(Val(Tot3), "########0.00"))
                            .mshflexgrid1.row = MRow
                            .mshflexgrid1.col = 6
                            .mshflexgrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(MRow, 6, Val(totouto))
                            .mshflexgrid1.row = MRow
                            .mshflexgrid1.col = 7
                            .mshflexgrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(MRow, 7, Format(Val(T9), "########0.00"))
                            .mshflexgrid1.row = MRow
                            .mshflexgrid1.col = 8
                            .mshflexgrid1.cellfontbold = True
                            ' The quantity difference is computed from this row's cells 6 and 4,
                            ' so it matches the group totals shown. For example, out 7 and in 5
                            ' give 2.
                            .MSHFlexGrid1.set_TextMatrix(MRow, 8, Val(.MSHFlexGrid1.get_TextMatrix(MRow, 6)) - Val(.MSHFlexGrid1.get_TextMatrix(MRow, 4)))
                            .mshflexgrid1.row = MRow
                            .mshflexgrid1.col = 9
                            .mshflexgrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(MRow, 9, Val(.MSHFlexGrid1.get_TextMatrix(MRow, 7)) - Val(.MSHFlexGrid1.get_TextMatrix(MRow, 5)))
                            .mshflexgrid1.row = MRow
                            .mshflexgrid1.col = 9
                            .mshflexgrid1.cellfontbold = True
                            ' Column 9 is rewritten in two-decimal form after the subtraction, so
                            ' -3.5 is shown as -3.50.
                            .MSHFlexGrid1.set_TextMatrix(MRow, 9, Format(Val(.MSHFlexGrid1.get_TextMatrix(MRow, 9)), "########0.00"))
                        End If
                        ' After any earlier group, MRow moves to the grid's end. On the first
                        ' group it stays at 1, so the first header lands at row 2 and row 1 stays
                        ' blank.
                        If nrow > 0 Then
                            MRow = .MSHFlexGrid1.Rows
                        End If
                        ' One blank spacer row is added, then a row for the group header. The name
                        ' goes in column 0 with a yellow background.
                        .MSHFlexGrid1.Rows = MRow + 1
                        MRow = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = MRow + 1
                        .MSHFlexGrid1.set_TextMatrix(MRow, 0, Rec3.Fields("Type").Value)
                        .MSHFlexGrid1.Row = MRow
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellBackColor = Color.Yellow
                        ' The group counter rises, and every per-group total is zeroed so the new
                        ' group's subtotal starts from nothing.
                        X1 = X1 + 1
                        nrow = 0
                        Tot1 = 0
                        t3 = 0
                        totine = 0
                        t42 = 0
                        totinr = 0
                        T8 = 0
                        Tot2 = 0
                        Tot3 = 0
                        totouto = 0
                        T9 = 0
                    End If
                    ' The current name is kept so the next record can tell whether the group has
                    ' changed.
                    xold1 = Rec3.Fields("Type").Value

                    xold2 = Rec3.Fields("Product").Value
                    ' A new product row starts when the product name changes or when a group has
                    ' just opened. So a product that ends one group and begins the next still gets
                    ' its own row in the new group.
                    If xold2 <> oldto OrElse nrow = 0 Then
                        MRow = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = MRow + 1
                        .MSHFlexGrid1.set_TextMatrix(MRow, 0, Rec3.Fields("Product").Value)
                        nrow = nrow + 1
                        T7 = 0
                        T6 = 0
                        t5 = 0
                        t4 = 0
                        t32 = 0
                        t52 = 0
                        ' Columns 1 to 9 are set to 0 so the additions below can read each cell
                        ' with Val and add to it. The product's running in and out totals are also
                        ' zeroed.
                        For nrx = 1 To .MSHFlexGrid1.get_Cols() - 1
                            .MSHFlexGrid1.set_TextMatrix(MRow, nrx, 0)
                        Next
                    End If
                    oldto = Rec3.Fields("Product").Value

                    ' A Null sum arrives as DBNull, whose ToString is empty, so it counts as 0 and
                    ' leaves the totals unchanged.
                    If Rec3.Fields("Qty").Value.ToString <> "" Then
                        t32 = Rec3.Fields("Qty").Value
                    Else
                        t32 = 0
                    End If

                    If Rec3.Fields("Amt").Value.ToString <> "" Then
                        t52 = Rec3.Fields("Amt").Value
                    Else
                        t52 = 0
                    End If

                    ' Type1 decides which column and which totals the record feeds. Records tagged
                    ' B, E or F add to the product's in totals, the group's in totals and the
                    ' report-wide in totals. Records tagged O add only to out totals, and any
                    ' other tag is ignored.
                    If Rec3.Fields("Type1").Value = "B" Then
                        ' The B quantity is added to the cell rather than assigned. Because of the
                        ' UNION ALL parts, more than one B record can arrive for the same product.
                        .MSHFlexGrid1.set_TextMatrix(MRow, 1, Val(.MSHFlexGrid1.get_TextMatrix(MRow, 1)) + Val(t32))
                        T7 = Val(T7) + Val(t32)
                        T6 = Val(T6) + Val(t52)
                        Tot1 = Val(Tot1) + Val(t32)
                        t3 = Val(t3) + Val(t52)
                        T1 = Val(T1) + Val(t32)
                        T2 = Val(T2) + Val(t52)
                        Tot2 = Val(Tot2) + Val(t32)
                        Tot3 = Val(Tot3) + Val(t52)
                        totdifqty = Val(totdifqty) + Val(t32)
                        totdifamt = Val(totdifamt) + Val(t52)
                    Else
                        If Rec3.Fields("Type1").Value = "E" Then
                            ' The E quantity goes to column 2. The group total is totine and the
                            ' report-wide quantity is t62, which is shown in the grand total.
                            .MSHFlexGrid1.set_TextMatrix(MRow, 2, Val(.MSHFlexGrid1.get_TextMatrix(MRow, 2)) + Val(t32))
                            T7 = Val(T7) + Val(t32)
                            T6 = Val(T6) + Val(t52)
                            totine = Val(totine) + Val(t32)
                            t42 = Val(t42) + Val(t52)
                            t62 = Val(t62) + Val(t32)
                            Sumexp = Val(Sumexp) + Val(t52)
                            Tot2 = Val(Tot2) + Val(t32)
                            Tot3 = Val(Tot3) + Val(t52)
                            totdifqty = Val(totdifqty) + Val(t32)
                            totdifamt = Val(totdifamt) + Val(t52)
                        Else
                            If Rec3.Fields("Type1").Value = "F" Then
                                ' The F quantity goes to the IN(S) column. The group total is
                                ' totinr and the report-wide quantity is t11.
                                .MSHFlexGrid1.set_TextMatrix(MRow, 3, Val(.MSHFlexGrid1.get_TextMatrix(MRow, 3) + Val(t32)))
                                T7 = Val(T7) + Val(t32)
                                T6 = Val(T6) + Val(t52)
                                totinr = Val(totinr) + Val(t32)
                                T8 = Val(T8) + Val(t52)
                                t11 = Val(t11) + Val(t32)
                                T72 = Val(T72) + Val(t52)
                                Tot2 = Val(Tot2) + Val(t32)
                                Tot3 = Val(Tot3) + Val(t52)
                                totdifqty = Val(totdifqty) + Val(t32)
                                totdifamt = Val(totdifamt) + Val(t52)
                            Else
                                If Rec3.Fields("Type1").Value = "O" Then
                                    ' Out quantities from replaceout, sales and transfers all add
                                    ' into columns 6 and 7 of the same product row. The amount is
                                    ' then reformatted to two decimals.
                                    .MSHFlexGrid1.set_TextMatrix(MRow, 6, Val(.MSHFlexGrid1.get_TextMatrix(MRow, 6) + Val(t32)))
                                    .MSHFlexGrid1.set_TextMatrix(MRow, 7, Val(.MSHFlexGrid1.get_TextMatrix(MRow, 7) + Val(t52)))
                                    .MSHFlexGrid1.set_TextMatrix(MRow, 7, Format(Val(.MSHFlexGrid1.get_TextMatrix(MRow, 7)), "########0.00"))
                                    t5 = Val(t5) + Val(t32)
                                    t4 = Val(t4) + Val(t52)
                                    totouto = Val(totouto) + Val(t32)
                                    T9 = Val(T9) + Val(t52)
                                    Sumou = Val(Sumou) + Val(t32)
                                    T12 = Val(T12) + Val(t52)

                                End If

                            End If

                        End If

                    End If

                    ' Columns 4 and 5 are set from the product's running in totals, and the two
                    ' differences are recomputed. For example, B 4/40, E 1/10 and O 6/55 give
                    ' TOTAL IN 5, in amount 50.00, DIFF 1 and DIFF AMT 5.00.
                    .MSHFlexGrid1.set_TextMatrix(MRow, 4, Val(T7))
                    .MSHFlexGrid1.set_TextMatrix(MRow, 5, Format(Val(T6), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(MRow, 8, Val(.MSHFlexGrid1.get_TextMatrix(MRow, 6) - Val(.MSHFlexGrid1.get_TextMatrix(MRow, 4))))
                    .MSHFlexGrid1.set_TextMatrix(MRow, 9, Val(.MSHFlexGrid1.get_TextMatrix(MRow, 7) - Val(.MSHFlexGrid1.get_TextMatrix(MRow, 5))))

                    ' The amount difference is rewritten as two-decimal text after the
                    ' subtraction.
                    .MSHFlexGrid1.set_TextMatrix(MRow, 9, Format(Val(.MSHFlexGrid1.get_TextMatrix(MRow, 9)), "########0.00"))
                    ' The next record is read. Reaching EOF ends the loop and the last group is
                    ' closed below.
                    Rec3.MoveNext()
                End While
                If pmsUseFastMode Then .MSHFlexGrid1.Redraw = True
                ' Footer Total
                If nrow > 1 Then
                    ' The loop writes a subtotal only when the next group starts, so the last
                    ' group's subtotal is written here under the same two-row rule.
                    MRow = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = MRow + 1
                    .mshflexgrid1.row = MRow
                    .mshflexgrid1.col = 0
                    .mshflexgrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(MRow, 0, "TOTAL : ")
                    .mshflexgrid1.row = MRow
                    .mshflexgrid1.col = 1
                    .mshflexgrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(MRow, 1, Val(Tot1))
                    .mshflexgrid1.row = MRow
                    .mshflexgrid1.col = 2
                    .mshflexgrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(MRow, 2, Val(totine))
                    .mshflexgrid1.row = MRow
                    .mshflexgrid1.col = 3
                    .mshflexgrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(MRow, 3, Val(totinr))
                    .mshflexgrid1.row = MRow
                    .mshflexgrid1.col = 4
                    .mshflexgrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(MRow, 4, Val(Tot2))
                    .mshflexgrid1.row = MRow
                    .mshflexgrid1.col = 5
                    .mshflexgrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(MRow, 5, Format(Val(Tot3), "########0.00"))
                    .mshflexgrid1.row = MRow
                    .mshflexgrid1.col = 6
                    .mshflexgrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(MRow, 6, Val(totouto))
                    .mshflexgrid1.row = MRow
                    .mshflexgrid1.col = 7
                    .mshflexgrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(MRow, 7, Format(Val(T9), "########0.00"))
                    .mshflexgrid1.row = MRow
                    .mshflexgrid1.col = 8
                    .mshflexgrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(MRow, 8, Val(.MSHFlexGrid1.get_TextMatrix(MRow, 6)) - Val(.MSHFlexGrid1.get_TextMatrix(MRow, 4)))
                    .mshflexgrid1.row = MRow
                    .mshflexgrid1.col = 9
                    .mshflexgrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(MRow, 9, Val(.MSHFlexGrid1.get_TextMatrix(MRow, 7)) - Val(.MSHFlexGrid1.get_TextMatrix(MRow, 5)))
                    .mshflexgrid1.row = MRow
                    .mshflexgrid1.col = 9
                    .mshflexgrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(MRow, 9, Format(Val(.MSHFlexGrid1.get_TextMatrix(MRow, 9)), "########0.00"))
                End If
                ' Footer Grand Total
                If X1 > 1 Then
                    ' The grand total appears only when there were at least two groups. A blank
                    ' row is added first, then a row with every cell in yellow.
                    MRow = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = MRow + 1
                    MRow = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = MRow + 1
                    .mshflexgrid1.row = MRow
                    .mshflexgrid1.col = 0
                    .mshflexgrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(MRow, 0, "GRAND TOTAL : ")
                    .mshflexgrid1.row = MRow
                    .mshflexgrid1.col = 1
                    .mshflexgrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(MRow, 1, Val(T1))
                    .mshflexgrid1.row = MRow
                    .mshflexgrid1.col = 2
                    .mshflexgrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(MRow, 2, Val(t62))
                    .mshflexgrid1.row = MRow
                    .mshflexgrid1.col = 3
                    .mshflexgrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(MRow, 3, Val(t11))
                    .mshflexgrid1.row = MRow
                    .mshflexgrid1.col = 4
                    .mshflexgrid1.cellbackcolor = Color.Yellow
                    ' The grand in quantity and amount are totdifqty and totdifamt, which gather
                    ' B, E and F records across all groups. The differences are taken from this
                    ' row's cells like the other totals.
                    .MSHFlexGrid1.set_TextMatrix(MRow, 4, Val(totdifqty))
                    .mshflexgrid1.row = MRow
                    .mshflexgrid1.col = 5
                    .mshflexgrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(MRow, 5, Format(Val(totdifamt), "########0.00"))
                    .mshflexgrid1.row = MRow
                    .mshflexgrid1.col = 6
                    .mshflexgrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(MRow, 6, Val(Sumou))
                    .mshflexgrid1.row = MRow
                    .mshflexgrid1.col = 7
                    .mshflexgrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(MRow, 7, Format(Val(T12), "########0.00"))
                    .mshflexgrid1.row = MRow
                    .mshflexgrid1.col = 8
                    .mshflexgrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(MRow, 8, Val(.MSHFlexGrid1.get_TextMatrix(MRow, 6)) - Val(.MSHFlexGrid1.get_TextMatrix(MRow, 4)))
                    .mshflexgrid1.row = MRow
                    .mshflexgrid1.col = 9
                    .mshflexgrid1.cellbackcolor = Color.Yellow

                    .MSHFlexGrid1.set_TextMatrix(MRow, 9, Val(.MSHFlexGrid1.get_TextMatrix(MRow, 7)) - Val(.MSHFlexGrid1.get_TextMatrix(MRow, 5)))
                    .mshflexgrid1.row = MRow
                    .mshflexgrid1.col = 9
                    .mshflexgrid1.cellbackcolor = Color.Yellow

                    .MSHFlexGrid1.set_TextMatrix(MRow, 9, Format(Val(.MSHFlexGrid1.get_TextMatrix(MRow, 9)), "########0.00"))
                End If

            End If
            ' State 1 means open. The recordset is closed only if the query actually opened it.
            If Not IsNothing(Rec3) Then
                If Rec3.State = 1 Then
                    Rec3.Close()
                End If
            End If
            ' One empty row is added at the end. FixedRows = 1 keeps the header row in place when
            ' the grid scrolls.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.FixedRows = 1
            ' The current cell is set to row 1, column 1, which is the blank row below the header
            ' when any group was written.
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 1

            ' The progress display is closed with the handle from the first record. With no
            ' records, Processrow is still 0.
            Call pmsCloseProcess(Processrow)

            ' The log entry records the form caption and at most the first 200 characters of the
            ' label text, together with the operator.
            Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        End With

        ' The connection is closed, the recordset reference is dropped, and a garbage collection
        ' is run as the last step.
        conn1.Close()
        Rec3 = Nothing
        GC.Collect()
    End Sub

End Class
