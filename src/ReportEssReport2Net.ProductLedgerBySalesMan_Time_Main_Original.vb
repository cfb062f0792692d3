' Builds a salesman-wise product ledger. It first settles the report date range, using the company
' year or a date dialog. It then shows the shared SK_FrmCusparty selection form, once to choose
' salesmen and options and once more to choose the invoice source and rate type. From those
' choices it builds one SQL string that totals product quantity and value, and calls
' ProductLedgerBySalesMan_Time_Original once for each chosen salesman. The class fields
' ReportFromDate, EndDate and retval11 are shared with other members. The run's parameters are
' pushed onto DispStack/DispRecord, and both are returned through retval11.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class ReportEssReport2Net
	
	''' <summary>
	''' The normal path returns retval11. The early exits end without a Return, so an Object
	''' function gives Nothing there. DispStack and DispRecord are late-bound, so the indexed writes
	''' below depend on what the caller passes in.
	''' </summary>
	Function ProductLedgerBySalesMan_Time_Main_Original( _
                    ByVal myform As Object, _
                    ByVal constring As String, ByVal UseReportDateUniv As Object, _
                    ByVal cddt1 As Date, ByVal cddt2 As Date, _
                    ByVal DispStack As Object, _
                    ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' Runtime errors are suppressed. A failing statement, such as a bad query or a missing
        ' grid cell, is skipped, and the steps after it run with whatever values were left.
        On Error Resume Next
        Dim pp As String
        Dim op As New clsPmsErrorLog
		Dim cn As New ADODB.Connection
		Dim rs As ADODB.Recordset
		Dim fromdate As String
        Dim todate As String
        Dim myString1 As String
        Dim myString2 As String
        Dim myString4 As String
        Dim myString5 As String
        Dim myString6 As String
        Dim myString7 As String
        Dim myString8 As String
        Dim myString9 As String
        Dim myString10 As String
        Dim myString11 As String
        Dim myString12 As String
        Dim myString13 As String
        Dim myString14 As String
        Dim myString16 As String
        Dim myString22 As String
        Dim myString23 As String
        Dim myString37 As String
        Dim myString18 As String
        Dim myString19 As String
        Dim myString20 As String
        Dim myString17 As String
        Dim CusPartyLegend As String
        Dim reportdate As Date
        Dim q As Object
        Dim TotRec As Integer
        Dim Optcom As Integer
        Dim OptPrd As Integer
        Dim OptCross As Integer
        Dim OptAll As Integer
        Dim Counter As Integer
        Dim SalesMan_Nos As String
        Dim SalesMan_ProuctLedgersFromSaleBills As String
        Dim temppurhrate As String
        Dim ss1 As Integer
		' The connection opened here is closed on every exit path below, including each early Exit
		' Function and the reject branches.
		cn.Open(constring)
		' The caller's form is cleared through late binding, so it must expose mshflexgrid1,
		' Label3 and text.
		myform.mshflexgrid1.rows = 0
		myform.mshflexgrid1.set_cols(0)
		myform.Label3.Text = ""
		myform.text = ""
		rs = New ADODB.Recordset
		' The class-level date fields start from the arguments. The fallback branch or the date
		' dialog below may replace them, and everything after that reads the fields rather than
		' the arguments.
		ReportFromDate = cddt1
		EndDate = cddt2
		
        Dim rsdate As ADODB.Recordset
        ' When the universal report date is not in use, the company table supplies the
        ' financial-year bounds to use as defaults.
        If UseReportDateUniv = False Then
            rsdate = New ADODB.Recordset
            myString37 = "SELECT yearfrom, yearto,prefix From company"
            rsdate.Open(myString37, cn, ADODB.CursorTypeEnum.adOpenStatic)

            ' With Option Strict Off, "12:00:00 AM" converts to the default Date value. A date
            ' argument left unset therefore counts as missing, and both bounds fall back to
            ' yearfrom and yearto.
            If (Not (IsDate(ReportFromDate)) Or ReportFromDate = "12:00:00 AM") Or (Not IsDate(EndDate) Or EndDate = "12:00:00 AM") Then
                ReportFromDate = rsdate("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = rsdate("yearto").Value
                ReportFromDate.AddDays(1)
                reportdate = rsdate("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            rsdate.Close()
            ' Unlike the branch below, the date dialog is shown here even when valid dates were
            ' passed. A result of 5 ends the report with the connection closed.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            ' With the universal date, the dialog appears only when a bound is missing or still at
            ' the default value.
            If (Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM") Or (Not IsDate(EndDate) Or EndDate = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If

        ' The escaped slashes stay literal whatever the culture's date separator. The text is
        ' always two-digit month, two-digit day, four-digit year, the month-first order that the
        ' #...# literals in the queries below are read in.
        fromdate = Format(ReportFromDate, "MM\/dd\/yyyy")
        todate = Format(EndDate, "MM\/dd\/yyyy")
        cddt1 = ReportFromDate
        cddt2 = EndDate
        ' These checks are the last guard after the dialog. A non-date in either field ends the
        ' report before any SQL is built.
        If Not IsDate(ReportFromDate) Then
            cn.Close()
            Exit Function
        End If
        If Not IsDate(EndDate) Then
            cn.Close()
            Exit Function
        End If
        ' This query lists salesmen (party accounttype 30) whose status is 'Continue', ordered by
        ' name. The strings after it are the captions, column widths and option lists handed as
        ' they stand to the first selection dialog.
        myString1 = "select party.pname as pname, party.pcode as pcode " & " from party where accounttype = 30 and status='Continue' order by Pname"
        myString2 = "Sales Man, Pcode"
        myString4 = "3000,2000"
        myString5 = "1,1"
        myString6 = "Challan Before Satelment,|SL|Challan After Satelment"
        myString7 = "Report Type"
        myString8 = "3000"
        myString9 = "1"
        myString10 = "Market Lift"
        myString12 = "Select Type"
        myString11 = "|SL|Use Case"
        myString13 = "3000"
        myString14 = "1"

        ' The four grids are cleared so that ticks left from an earlier use of the shared form do
        ' not leak into this selection.
        SK_FrmCusparty.MSHFlexGrid1.Clear()
        SK_FrmCusparty.MSHFlexGrid2.Clear()
        SK_FrmCusparty.MSHFlexGrid3.Clear()
        SK_FrmCusparty.MSHFlexGrid4.Clear()
        CusPartyLegend = "select Salesman Wise Challan Report"

        ' After this call returns, the code reads the form's grids. MSHFlexGrid1 holds a tick in
        ' column 1 and a pcode in column 3 for each salesman. MSHFlexGrid2, MSHFlexGrid3,
        ' MSHFlexGrid4, Check1 and cbCheckReject carry the options.
        Sk_LoadCusparty(myString1, 0, myString2, myString4, myString5, 2, cn, 0, "", "Use Ready Stock", myString6, 1, myString7, myString8, myString9, 2, cn, myString10, 1, myString12, myString13, myString14, 1, cn, myString11, 1, myString12, myString13, myString14, 1, cn, "", 0, 0, 0, 0, 0, 0, 0, False, CusPartyLegend, "", "", False)

        ' A ticked reject box closes the connection. Control then falls to the end of the function
        ' with nothing returned.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()

        Else

            Dim Counter1 As Integer
            Counter1 = 0
            ' A grid with one row holds only its header, so no salesmen were listed.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                cn.Close()
                Exit Function
            End If
            ' The ticked pcodes are joined with commas for SQL IN lists. For example, ticked rows
            ' with pcodes 12 and 15 give "12,15" and TotRec 2.
            For q = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(q, 1) = 1 Then
                    If SalesMan_Nos = "" Then
                        SalesMan_Nos = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(q, 3)
                    Else
                        SalesMan_Nos = ((SalesMan_Nos + ",") & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(q, 3))
                    End If
                    TotRec = TotRec + 1
                    Counter1 = Counter1 + 1
                End If
            Next

            ' When nothing was ticked, every listed salesman is included instead.
            If Counter1 = 0 Then
                For q = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If SalesMan_Nos = "" Then
                        SalesMan_Nos = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(q, 3)
                    Else
                        SalesMan_Nos = ((SalesMan_Nos + ",") & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(q, 3))
                    End If
                    TotRec = TotRec + 1
                Next
            End If


            ' The list is empty only if the pcode cells themselves were empty, since a grid with
            ' no data rows has already exited.
            If SalesMan_Nos = "" Then
                cn.Close()
                Exit Function
            End If

            ' Optcom is 1 only when row 1 of MSHFlexGrid2 is ticked. A tick in row 2 only, or no
            ' tick, leaves it at 0.
            Optcom = 0
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
                Optcom = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
                Optcom = 0
            Else
            End If
            ' OptPrd starts at 1, but the If below always overwrites it. It ends as 1 only when
            ' row 1 of MSHFlexGrid4 is ticked, and OptCross as 1 only when row 1 of MSHFlexGrid3
            ' is.
            OptCross = 0
            OptPrd = 1
            If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(1, 1) = 1 Then
                OptPrd = 1
            Else
                OptPrd = 0
            End If
            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
                OptCross = 1
            Else
            End If
            OptAll = 0
            ' OptAll, set from Check1, decides below whether product lists are drawn from the
            ' order tables as well.
            If SK_FrmCusparty.Check1.Checked = True Then
                OptAll = 1
            End If
            ' The form is closed here because the same form is loaded again for the second dialog.
            SK_FrmCusparty.Close()

            ' An empty return sends the code down the date-range path. A non-empty one selects the
            ' query further below, which takes invoice numbers from the temp table's dstring
            ' column.
            SalesMan_ProuctLedgersFromSaleBills = Sk_SalesmanBillsToTemp(SalesMan_Nos, _
                                        ReportFromDate, EndDate, constring, 0, 0)
            temppurhrate = "PurchaseRate"

            ' The second dialog fills MSHFlexGrid1 with the Sale and Transferout rows and
            ' MSHFlexGrid3 with the six rate rows. These replace the salesman grid that was read
            ' above.
            If SalesMan_ProuctLedgersFromSaleBills = "" Then
                myString17 = "|SL|Sale, Transferout"
                myString18 = "2000"
                myString19 = "1"
                myString20 = "Select Type"
                myString10 = "|SL|PurchaseRate, SaleRate, Mrp, NetRate," & _
                             " TradeRate, InstRate"
                myString12 = "Rate Type"
                myString13 = "2000"
                myString14 = "1"
                CusPartyLegend = "Select Invoice Type"

                Sk_LoadCusparty(myString17, 1, myString20, myString18, myString19, 1, cn, 0, "", _
                                "", "", 0, "", "", "", 0, Nothing, _
                                myString10, 1, myString12, myString13, myString14, 2, cn, _
                                "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, _
                                False, CusPartyLegend, "", "", False)
                ' Rejecting the second dialog ends the report with no record pushed and nothing
                ' returned.
                If SK_FrmCusparty.cbCheckReject.Checked = True Then
                    cn.Close()
                    Exit Function
                End If

                If OptAll = 1 Then
                    myString16 = "SELECT DISTINCT (OrderIndetail.pno1) AS pnO1, " & _
                             "product.pname AS prod, " & _
                             "sum(OrderIndetail.quantity+iif(isnull(OrderIndetail.free),0,OrderIndetail.free)) AS qwe2, " & _
                             "sum((OrderIndetail.quantity+iif(isnull(OrderIndetail.free),0,OrderIndetail.free))* OrderIndetail.rate) AS qwe5, " & _
                             "product.mrp as Msale, " & _
                             "product.noofcase AS noofcase " & _
                             "FROM (OrderIndetail LEFT JOIN OrderIn ON " & _
                             "OrderIn.sno=OrderIndetail.sno) LEFT JOIN product " & _
                             "ON product.pno1=OrderIndetail.pno1 " & _
                             "where OrderIn.salespersonno in (" & SalesMan_Nos & ") and " & _
                             "OrderIn.[date] between # " & fromdate & "#" & _
                             " and # " & todate & "#" & _
                             " group by OrderIndetail.pno1,product.pname,product.mrp,product.noofcase"

                    pp = "select distinct(companyorderdetail.pno1) as pnO1," & _
                             "product.pname as prod," & _
                              "sum(companyorderdetail.quantity+iif(isnull(companyorderdetail.free),0,companyorderdetail.free)) as qwe2, " & _
                              "sum((companyorderdetail.quantity+iif(isnull(companyorderdetail.free),0,companyorderdetail.free))*companyorderdetail.rate) as qwe5,product.mrp as msale,product.noofcase as noofcase " & _
                              "from (companyorder left join companyorderdetail on companyorder.sno=companyorderdetail.sno)left join product on product.pno1=companyorderdetail.pno1 " & _
                              "where companyorder.salespersonno in (" & SalesMan_Nos & ") and " & _
                              "companyorder.[date] between # " & fromdate & "#" & _
                             " and # " & todate & "#" & _
                             " group by companyorderdetail.pno1,product.pname,product.mrp,product.noofcase"
                End If

                ' The range uses the month-first fromdate and todate text built above.
                myString1 = "select saledetail.pno1 as pno1,product.Pname as Prod, " & _
                      "sum(quantity+iif(isnull(freequantity),0,freequantity)+iif(isnull(repqty),0,repqty)) as qwe2," & _
                      "sum((quantity+iif(isnull(freequantity),0,freequantity)+iif(isnull(repqty),0,repqty)) * saledetail.rate) AS qwe5," & _
                      "saledetail.mrp as MSale,Product.NoofCase " & _
                      "from (saledetail left join sale on saledetail.invno = sale.invno)left join Product " & _
                      "on saledetail.pno1 = product.pno1 where (invdate between #" & fromdate & "# and #" & todate & "# and sale.salespersonno in (" & SalesMan_Nos & ")) group by saledetail.pno1,product.pname, saledetail.mrp,noofcase "

                ' Each row totals one product at one MRP. qwe2 adds quantity, free quantity and
                ' replacement quantity, with nulls counted as 0. For example, quantity 10, a null
                ' free quantity and repqty 2 give qwe2 12, and at rate 5 give qwe5 60. Because MRP
                ' is part of the grouping, a product sold at two MRPs yields two rows.
                myString23 = "select transferoutdetail.pno1 as Pno1,product.Pname as Prod, " & _
                      "sum(quantity+iif(isnull(freequantity),0,freequantity)+iif(isnull(repqty),0,repqty)) as qwe2," & _
                      "sum((quantity+iif(isnull(freequantity),0,freequantity)+iif(isnull(repqty),0,repqty)) * transferoutdetail.rate) AS qwe5," & _
                      "transferoutdetail.mrp as MSale,Product.NoofCase " & _
                      "from (transferoutdetail left join transferout on transferoutdetail.invno = transferout.invno)left join Product " & _
                      "on transferoutdetail.pno1 = product.pno1 where (invdate between #" & fromdate & "# and #" & todate & "# and transferout.salespersonno in (" & SalesMan_Nos & ")) group by transferoutdetail.pno1,product.pname, transferoutdetail.mrp,noofcase "


                ' If neither or both of Sale and Transferout are ticked, both sources are combined.
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And _
                    SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0 _
                    Or SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And _
                    SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                    ' With OptAll set and Optcom 0, no totals are built. The query is a
                    ' de-duplicated product list from the order, company order, sale and
                    ' transferout tables for the chosen salesmen, with no date filter.
                    If OptAll = 1 And Optcom = 0 Then

                        myString17 = " select distinct(OrderIndetail.pno1), product.pname AS prod " & _
                                "from (OrderIndetail left join OrderIn on OrderIn.sno=OrderIndetail.sno) LEFT JOIN product ON product.pno1=OrderIndetail.pno1 " & _
                                "where OrderIn.salespersonno in(" & SalesMan_Nos & ")  " & _
                                " union select distinct(companyorderdetail.pno1), product.pname AS prod " & _
                                "from (companyorderdetail left join companyorder on companyorder.sno=companyorderdetail.sno)left join product on product.pno1=companyorderdetail.pno1 " & _
                                "where companyorder.salespersonno in(" & SalesMan_Nos & ")  " & _
                                " union select distinct(saledetail.pno1), product.pname AS prod " & _
                                "from (saledetail left join sale on sale.invno=saledetail.invno)left join Product " & _
                                "on saledetail.pno1 = product.pno1 where sale.salespersonno in(" & SalesMan_Nos & ")  " & _
                                " union select distinct(transferoutdetail.pno1), product.pname AS prod " & _
                                "from (transferoutdetail left join transferout on transferout.invno=transferoutdetail.invno)left join Product " & _
                                "on transferoutdetail.pno1 = product.pno1 where transferout.salespersonno in(" & SalesMan_Nos & ") " & _
                                " order by prod,pno1"
                    Else
                        ' UNION ALL keeps every total row from sales and transfers.
                        myString17 = myString1 & " Union All " & myString23 & "  order by Prod "
                    End If
                    ' ss1 records the chosen source and is passed to the per-salesman routine: 3
                    ' for both sources, 1 for Sale only, 2 for Transferout only. It stays 0 on the
                    ' temp-table path.
                    ss1 = 3
                Else

                    ' Sale ticked alone gives ss1 = 1.
                    If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then

                        ' This is the same product-list variant as above, but the transferout
                        ' table is left out because only Sale is ticked.
                        If OptAll = 1 And Optcom = 0 Then

                            myString17 = "select distinct(OrderIndetail.pno1), product.pname AS prod " & _
                                    "from (OrderIndetail left join OrderIn on OrderIn.sno=OrderIndetail.sno) LEFT JOIN product ON product.pno1=OrderIndetail.pno1 " & _
                                    "where OrderIn.salespersonno in(" & SalesMan_Nos & ")   " & _
                                    " union select distinct(companyorderdetail.pno1), product.pname AS prod " & _
                                    "from (companyorderdetail left join companyorder on companyorder.sno=companyorderdetail.sno)left join product on product.pno1=companyorderdetail.pno1 " & _
                                    "where companyorder.salespersonno in(" & SalesMan_Nos & ")   " & _
                                    " union select distinct(saledetail.pno1), product.pname AS prod " & _
                                    "from (saledetail left join sale on sale.invno=saledetail.invno)left join Product " & _
                                    "on saledetail.pno1 = product.pno1 where sale.salespersonno in(" & SalesMan_Nos & ")   " & _
                                    " order by prod,pno1"
                        Else
                            ' Without the product-list variant, the query is the sale totals
                            ' alone, ordered by product name.
                            myString17 = myString1 & " order by product.pname "
                        End If

                        ss1 = 1
                    ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then

                        ' Transferout alone gets the product-list variant built from orders,
                        ' company orders and transferouts, without sales.
                        If OptAll = 1 And Optcom = 0 Then
                            myString17 = "select distinct(OrderIndetail.pno1), product.pname AS prod " & _
                                    "from (OrderIndetail left join OrderIn on OrderIn.sno=OrderIndetail.sno) LEFT JOIN product ON product.pno1=OrderIndetail.pno1 " & _
                                    "where OrderIn.salespersonno in(" & SalesMan_Nos & ")  " & _
                                    " union select distinct(companyorderdetail.pno1), product.pname AS prod " & _
                                    "from (companyorderdetail left join companyorder on companyorder.sno=companyorderdetail.sno)left join product on product.pno1=companyorderdetail.pno1 " & _
                                    "where companyorder.salespersonno in(" & SalesMan_Nos & ")  " & _
                                    " union select distinct(transferoutdetail.pno1), product.pname AS prod " & _
                                    "from (transferoutdetail left join transferout on transferout.invno=transferoutdetail.invno)left join Product " & _
                                    "on transferoutdetail.pno1 = product.pno1 where transferout.salespersonno in(" & SalesMan_Nos & ") " & _
                                    " order by prod,pno1 "
                        Else
                            ' Otherwise the query is the transferout totals alone, ordered by
                            ' product name.
                            myString17 = myString23 & "  order by product.pname "
                        End If
                        ' ss1 stays 0 if Transferout is also unticked here. That cannot happen,
                        ' because the neither-ticked case took the combined branch.
                        ss1 = 2
                    End If
                End If
                ' Each ticked rate row overwrites the expression, so the last ticked row wins.
                ' With rows 2 and 4 ticked, for example, the result is "netrate". Row 1 maps to
                ' purchaserate+Excise rather than plain PurchaseRate.
                temppurhrate = "PurchaseRate"
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
                    temppurhrate = "purchaserate+Excise"
                End If
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
                    temppurhrate = "salerate"
                End If
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(3, 1) = 1 Then
                    temppurhrate = "mrp"
                End If
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(4, 1) = 1 Then
                    temppurhrate = "netrate"
                End If
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(5, 1) = 1 Then
                    temppurhrate = "traderate"
                End If
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(6, 1) = 1 Then
                    temppurhrate = "instrate"
                End If

            Else

                ' On the bill-list path the totals are limited only by the invoice numbers held in
                ' temp. No date or salesman filter is applied, the rate stays PurchaseRate, and
                ' ss1 stays 0.
                myString17 = "select saledetail.pno1 as PNO1,product.Pname as Prod, sum(quantity+iif(isnull(freequantity),0,freequantity)+iif(isnull(repqty),0,repqty)) as qwe2,sum((quantity+iif(isnull(freequantity),0,freequantity)+iif(isnull(repqty),0,repqty)) * saledetail.rate) AS qwe5,saledetail.mrp as MSale,Product.NoofCase from saledetail left join Product on saledetail.pno1 = product.pno1 where invno in (select dstring from temp) group by saledetail.pno1,product.pname, saledetail.mrp,noofcase "

            End If
            Counter = 0
            cddt1 = ReportFromDate
            cddt2 = EndDate
            ' The comma-separated list is reused to fetch the pcode of each chosen salesman, one
            ' row each, for the loop below.
            myString22 = "select party.pname,party.pcode from party where party.pcode in(" & SalesMan_Nos & ")"
            rs.Open(myString22, cn, ADODB.CursorTypeEnum.adOpenStatic)
            ' The stack pointer is advanced before writing, so this run's parameters go in a new
            ' slot. Entries 0 to 15 hold the tag, the form, the connection string, both date
            ' forms, the salesman list, the options, the SQL, the rate expression, the bill-list
            ' result, ss1 and OptPrd.
            DispStack = DispStack + 1

            DispRecord(DispStack, 0) = "Road Challan|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = fromdate
            DispRecord(DispStack, 4) = todate
            DispRecord(DispStack, 5) = CStr(ReportFromDate)
            DispRecord(DispStack, 6) = CStr(EndDate)
            DispRecord(DispStack, 7) = SalesMan_Nos
            DispRecord(DispStack, 8) = CStr(Optcom)
            DispRecord(DispStack, 9) = CStr(OptCross)
            DispRecord(DispStack, 10) = CStr(OptAll)
            DispRecord(DispStack, 11) = myString17
            DispRecord(DispStack, 12) = temppurhrate
            DispRecord(DispStack, 13) = SalesMan_ProuctLedgersFromSaleBills
            DispRecord(DispStack, 14) = CStr(ss1)
            DispRecord(DispStack, 15) = CStr(OptPrd)
            ' Overwriting SalesMan_Nos with a single pcode is harmless here, because myString17
            ' was already built from the full list. Each pass gives the detail routine one
            ' salesman together with the shared query, rate and flags.
            rs.MoveFirst()
            Do While Not rs.EOF
                SalesMan_Nos = rs("pcode").Value
                rs.MoveNext()
                Call ProductLedgerBySalesMan_Time_Original(myform, constring, fromdate, todate, ReportFromDate, EndDate, SalesMan_Nos, Optcom, OptCross, OptAll, myString17, temppurhrate, SalesMan_ProuctLedgersFromSaleBills, ss1, OptPrd, LoginOperator, RptMenuPath, RptLegend)

            Loop
            rs.Close()

            ' The shared collection is cleared before the stack pointer and the record array are
            ' added under "1" and "2", so entries from a previous run are not mixed in.
            retval11.Clear()

            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)

            cn.Close()
            Return (retval11)


        End If
    End Function

End Class
