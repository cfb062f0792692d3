' Builds the query and options for a salesman-wise product report over a date range, then passes
' them to ProductLedgerBySalesMan_Time_Original to display. The date range comes from the caller,
' from the company's year row, or from Sk_CallDateDialog. Salespeople and options are read back
' from the SK_FrmCusparty grids after each Sk_LoadCusparty call. Product numbers are split so each
' product is counted under the first source it appears in, in the order sale, transferout, company
' order, order-in, and one aggregating query is built from those lists. Every parameter is
' recorded in a new DispRecord row, and DispStack and DispRecord are returned together in
' retval11.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.Compatibility
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Windows.Forms

Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Returns retval11 holding DispStack under key "1" and DispRecord under key "2". Each early
    ''' Exit Function returns Nothing, because the function value is only assigned at the end.
    ''' DispStack is an Object passed ByVal, so the caller sees the incremented count only through
    ''' the returned collection.
    ''' </summary>
    Function ProductLedgerBySalesMan_Time_Main(myform As Object, constring As String, UseReportDateUniv As Object, cddt1 As Date, cddt2 As Date, DispStack As Object, DispRecord As Object, LoginOperator As String, Optional RptMenuPath As String = "", Optional RptLegend As String = "", Optional letterformat As Integer = 0)
        ' Any runtime error moves on to the next statement. A failed query or missing grid cell
        ' therefore leaves its variables empty or unchanged instead of stopping the report.
        On Error Resume Next
        Dim eLog As New clsPmsErrorLog

        ' The ADODB connection serves the company and party recordsets and is passed to both
        ' selection dialogs. Every early exit path after it is opened closes it first.
        Dim Mconn As New ADODB.Connection
        Mconn.Open(constring)

        ' Empties the target form's grid, caption label and title before anything new is loaded,
        ' so a cancelled run leaves a blank form.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.text = ""


        Dim rs2 As New ADODB.Recordset
        Dim rs As New ADODB.Recordset
        Dim tmpDataTable As New DataTable
        Dim y1, y2 As String


        Dim salepart As String = ""
        Dim salepart1 As String = ""
        Dim SalePart3 As String = ""
        Dim COPart44 As String = ""
        Dim ReOrderPart1 As String = ""
        Dim RoadPart56 As String = ""


        ReportFromDate = cddt1
        EndDate = cddt2

        ' Without the universal report date, missing dates default to the company year and the
        ' date dialog is always shown. With it, the dialog appears only when a date is missing.
        If UseReportDateUniv = False Then
            Dim rs3 As New ADODB.Recordset
            Dim y11, y22
            y11 = "SELECT yearfrom, yearto,prefix From company"
            rs3.Open(y11, Mconn, 3, -1)
            ' A Date that is not valid or equals "12:00:00 AM" (the default Date value, midnight
            ' of day one) counts as not set. In that case the first company row's yearfrom and
            ' yearto replace both ends of the range.
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or Not IsDate(EndDate) Or EndDate = "12:00:00 AM" Then
                ReportFromDate = rs3("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = rs3("yearto").Value
                ReportFromDate.AddDays(1)
                Dim d2 As Date = rs3("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            rs3.Close()

            ' A return value of 5 from the date dialog ends the report, after closing the
            ' connection.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                Mconn.Close()
                Exit Function
            End If
        Else
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or Not IsDate(EndDate) Or EndDate = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    Mconn.Close()
                    Exit Function
                End If
            End If
        End If
        ' The escaped slashes keep a literal "/" whatever the culture's date separator is. The
        ' month-first text is placed inside the Access #...# date literals below, so the fifth of
        ' March becomes 03/05 followed by the year.
        y1 = Format(ReportFromDate, "MM\/dd\/yyyy")
        y2 = Format(EndDate, "MM\/dd\/yyyy")
        cddt1 = ReportFromDate
        cddt2 = EndDate
        ' Stops here if the dates still cannot be read as dates after the defaults and the dialog.
        If Not IsDate(ReportFromDate) Then
            Exit Function
        End If
        If Not IsDate(EndDate) Then
            Exit Function
        End If

        Dim s1 As String
' Control returns here when the user picked no salesperson and chose OK, which rebuilds and
' reshows the selection dialog.
TryAgain1:
        ' Lists party rows with accounttype 30 and status 'Continue', sorted by name. Each shows
        ' name and pcode, and the pcode later goes into the IN lists.
        s1 = "select party.pname as pname, party.pcode as pcode  from party where accounttype = 30 and status='Continue' order by Pname"
        Dim Headers, ColWidths, ColTypes, msg As String
        Dim ColCount = 2
        Headers = "Sales Man, Pcode"
        ColWidths = "3000,2000"
        ColTypes = "1,1"
        Dim Head1 As String
        Dim HEADER2 As String
        Dim Width1 As String
        Dim skip1 As String

        Dim Headers2 As String
        Dim Head2 As String
        Dim Width2 As String
        Dim skip2 As String
        Dim Headers3 As String
        Dim Head3 As String
        Dim Width3 As String
        Dim skip3 As String
        Dim letterhead As String

        ' The three option groups are passed to Sk_LoadCusparty by position. Going by their
        ' values, each Head variable holds the "|SL|"-prefixed choices, the Width variable a
        ' caption, the skip variable a width and the last variable a flag.
        Head1 = "Order Challan,|SL|All Data"
        Width1 = "Report Type"
        skip1 = "3000"
        HEADER2 = "1"

        Head2 = "|SL|Sales Return"
        Width2 = "Select Type"
        skip2 = "3000"
        Headers2 = "1"

        Head3 = "|SL|Use Case"
        Width3 = "Select Type"
        skip3 = "3000"
        Headers3 = "1"

        letterhead = "select Salesman Wise Challan Report"

        ' After this call, the choices are read from SK_FrmCusparty's grids and check boxes, so
        ' the form must stay open until they have all been read.
        Sk_LoadCusparty(s1, 0, Headers, ColWidths, ColTypes, 2, Mconn, 0, "", "Use Ready Stock", Head1, 1, Width1, skip1, HEADER2, 2, Mconn, Head2, 1, Width2, skip2, Headers2, 1, Mconn, Head3, 1, Width2, skip2, Headers3, 1, Mconn, "", 0, 0, 0, 0, 0, 0, 0, False, letterhead, "", "", False)

        ' A ticked cbCheckReject is treated as cancel.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            Mconn.Close()
            Exit Function
        End If

        Dim SalesPersonPcodes As String

        Dim I1 As Integer
        Dim SelectedCount As Integer
        Dim cokh As Integer = 0
        ' A grid with only its header row means no salesperson was listed, so there is nothing to
        ' choose from.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            Mconn.Close()
            Exit Function
        End If
        ' Row 0 is the header. A row counts as chosen when column 1 holds 1, and its pcode from
        ' column 3 is joined into a comma list; chosen rows with pcodes 12 and 40 give "12,40".
        For I1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(I1, 1) = 1 Then
                If SalesPersonPcodes = "" Then
                    SalesPersonPcodes = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(I1, 3)
                Else
                    SalesPersonPcodes = SalesPersonPcodes & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(I1, 3)
                End If
                SelectedCount = SelectedCount + 1
                cokh = cokh + 1
            End If
        Next
        Dim msg1 As MsgBoxResult
        Dim message As String
        ' An empty list would produce "in ()" in every query. OK closes the form and reshows the
        ' dialog, and Cancel ends the report.
        If SalesPersonPcodes = "" Then
            message = "No SalesPerson Selected!!, " & vbCrLf & " Select Cancel to Exit..."
            msg1 = MsgBox(message, MsgBoxStyle.OkCancel Or MsgBoxStyle.Question, "Information")
            If msg1 = MsgBoxResult.Ok Then
                SK_FrmCusparty.Close()
                GoTo TryAgain1
            Else
                Mconn.Close()
                Exit Function
            End If
        End If

        ' ODFlag is 1 only when the first row of MSHFlexGrid2 is ticked; otherwise it stays 0.
        Dim ODFlag As Integer = 0
        If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
            ODFlag = 1
        Else
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
                ODFlag = 0
            End If
        End If

        Dim RejFlag As Integer = 0
        Dim InvTypeFlag As Integer

        ' ColNumFlag is 1 only when the first row of MSHFlexGrid4 is ticked. It is stored with the
        ' other parameters and passed on unchanged.
        Dim ColNumFlag As Integer = 1

        If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(1, 1) = 1 Then
            ColNumFlag = 1
        Else
            ColNumFlag = 0
        End If

        ' RejFlag is set only from the first row of MSHFlexGrid3 and is stored and passed on
        ' without being used here.
        If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
            RejFlag = 1
        End If

        Dim CheckFlag As Integer = 0

        If SK_FrmCusparty.Check1.Checked = True Then
            CheckFlag = 1
        Else
            CheckFlag = 0
        End If

        ' The form is closed only after all its grids and check boxes have been read.
        ' Sk_LoadCusparty is called again later for the invoice and rate choices.
        SK_FrmCusparty.Close()
        Dim tempTable As String = ""

        ' An empty result from Sk_SalesmanBillsToTemp selects the four-source query path below. A
        ' non-empty result selects the sale query joined to the temp table.
        tempTable = Sk_SalesmanBillsToTemp(SalesPersonPcodes, ReportFromDate, EndDate, constring, 0, 0)

        ' When both flags are set, ODFlag wins. The query branches below then see at most one of
        ' CheckFlag = 1 And ODFlag = 0 or CheckFlag = 0 And ODFlag = 1.
        If CheckFlag = 1 And ODFlag = 1 Then
            CheckFlag = 0
        End If

        ' These four subqueries list product numbers sold, transferred out, ordered in, or on
        ' company orders for the chosen salespeople in the date range. Their union becomes
        ' salepart1, the full set the narrower lists are drawn from.
        s1 = "select saledetail.pno1 as pno1 from (saledetail left join sale on saledetail.invno = sale.invno) where Sale.invdate between  # " & y1 & "# and # " & y2 & "# and sale.salespersonno in (" & SalesPersonPcodes & ")  "
        Head1 = "select transferoutdetail.pno1 as Pno1 from (transferoutdetail left join transferout on transferoutdetail.invno = transferout.invno) where Transferout.invdate between  # " & y1 & "# and # " & y2 & "# and transferout.salespersonno in (" & SalesPersonPcodes & ") "
        Dim s1and As String = "SELECT OrderIndetail.pno1 AS pnO1 FROM (OrderIndetail LEFT JOIN OrderIn ON OrderIn.sno=OrderIndetail.sno)  where OrderIn.salespersonno in (" & SalesPersonPcodes & ") and OrderIn.[date] between # " & y1 & "# and # " & y2 & "# "
        Dim s2and As String = "select companyorderdetail.pno1 as pnO1 from (companyorder left join companyorderdetail on companyorder.sno=companyorderdetail.sno) where companyorder.salespersonno in (" & SalesPersonPcodes & ") and companyorder.[date] between # " & y1 & "# and # " & y2 & "# "


        'end of order sale

        s1 = "Select distinct pno1 from (" & s1 & " Union " & Head1 & " Union " & s1and & " Union " & s2and & ")"


        ' This block always runs; it holds all query building and the call that shows the report.
        If True Then

            tmpDataTable.Clear()

            ' Fill opens the new OLE DB connection and closes it again when done. The Using block
            ' disposes only the adapter.
            Using odbcAdpt As New OleDb.OleDbDataAdapter(s1, New OleDb.OleDbConnection(constring.ToString))
                odbcAdpt.Fill(tmpDataTable)
            End Using
            ' Joins the pno1 column into a comma list for later IN clauses; an empty result gives
            ' "".
            salepart = String.Join(",", (From row In tmpDataTable.Rows
            Select row.item("pno1")).ToArray())
            salepart1 = salepart.ToString
            tmpDataTable.Dispose()

            ' SalePart3 holds every product that appears in the chosen salespeople's sales within
            ' the date range.
            s1 = "select distinct saledetail.pno1 as pno1 from (saledetail left join sale on saledetail.invno = sale.invno) where Sale.invdate between  # " & y1 & "# and # " & y2 & "# and sale.salespersonno in (" & SalesPersonPcodes & ") and saledetail.pno1 in(" & salepart1 & ") "

            tmpDataTable.Clear()

            Using odbcAdpt As New OleDb.OleDbDataAdapter(s1, New OleDb.OleDbConnection(constring.ToString))
                odbcAdpt.Fill(tmpDataTable)
            End Using
            salepart = String.Join(",", (From row In tmpDataTable.Rows
            Select row.item("pno1")).ToArray())
            SalePart3 = salepart.ToString
            tmpDataTable.Dispose()


            ' RoadPart56 holds products from transferouts that are not already in SalePart3. The
            ' NOT IN is added only when SalePart3 has entries.
            s1 = "select distinct transferoutdetail.pno1 as Pno1 from (transferoutdetail left join transferout on transferoutdetail.invno = transferout.invno) where Transferout.invdate between  # " & y1 & "# and # " & y2 & "# and transferout.salespersonno in (" & SalesPersonPcodes & ") and transferoutdetail.pno1 in(" & salepart1 & ") " & If(SalePart3 <> "", " and transferoutdetail.pno1 not in(" & SalePart3 & ")", "")
            tmpDataTable.Clear()

            Using odbcAdpt As New OleDb.OleDbDataAdapter(s1, New OleDb.OleDbConnection(constring.ToString))
                odbcAdpt.Fill(tmpDataTable)
            End Using
            salepart = String.Join(",", (From row In tmpDataTable.Rows
            Select row.item("pno1")).ToArray())
            RoadPart56 = salepart.ToString
            tmpDataTable.Dispose()


            ' A NOT IN with an empty list is not valid SQL, so each exclusion is added only when
            ' its list is non-empty. When SalePart3 and RoadPart56 are both empty, no exclusion
            ' is added.
            If SalePart3 <> "" And RoadPart56 <> "" Then
                ' COPart44 holds company-order products found in neither SalePart3 nor RoadPart56.
                s1 = "select distinct companyorderdetail.pno1 as pnO1 from (companyorder left join companyorderdetail on companyorder.sno=companyorderdetail.sno) where companyorder.salespersonno in (" & SalesPersonPcodes & ") and companyorder.[date] between # " & y1 & "# and # " & y2 & "# and companyorderdetail.pno1 in(" & salepart1 & ") and companyorderdetail.pno1 not in(" & SalePart3 & ") and companyorderdetail.pno1 not in(" & RoadPart56 & ")"
            Else
                If SalePart3 <> "" Then
                    s1 = "select distinct companyorderdetail.pno1 as pnO1 from (companyorder left join companyorderdetail on companyorder.sno=companyorderdetail.sno) where companyorder.salespersonno in (" & SalesPersonPcodes & ") and companyorder.[date] between # " & y1 & "# and # " & y2 & "# and companyorderdetail.pno1 in(" & salepart1 & ") and companyorderdetail.pno1 not in(" & SalePart3 & ") "

                Else
                    If RoadPart56 <> "" Then
                        s1 = "select distinct companyorderdetail.pno1 as pnO1 from (companyorder left join companyorderdetail on companyorder.sno=companyorderdetail.sno) where companyorder.salespersonno in (" & SalesPersonPcodes & ") and companyorder.[date] between # " & y1 & "# and # " & y2 & "# and companyorderdetail.pno1 in(" & salepart1 & ") and companyorderdetail.pno1 not in(" & RoadPart56 & ") "
                    Else
                        s1 = "select distinct companyorderdetail.pno1 as pnO1 from (companyorder left join companyorderdetail on companyorder.sno=companyorderdetail.sno) where companyorder.salespersonno in (" & SalesPersonPcodes & ") and companyorder.[date] between # " & y1 & "# and # " & y2 & "# and companyorderdetail.pno1 in(" & salepart1 & ") "
                    End If
                End If
            End If
            tmpDataTable.Clear()

            Using odbcAdpt As New OleDb.OleDbDataAdapter(s1, New OleDb.OleDbConnection(constring.ToString))
                odbcAdpt.Fill(tmpDataTable)
            End Using
            salepart = String.Join(",", (From row In tmpDataTable.Rows
            Select row.item("pno1")).ToArray())
            COPart44 = salepart.ToString
            tmpDataTable.Dispose()
            ' These branches cover every non-empty mix of the three earlier lists, so no NOT IN
            ' gets an empty list. When all three are empty, no exclusion is added.
            If COPart44 <> "" And SalePart3 <> "" And RoadPart56 <> "" Then
                ' ReOrderPart1 holds order-in products in none of the three earlier lists. Because
                ' of this order, a product that was both sold and ordered in is counted only under
                ' sale, while one that was only ordered in lands here.
                s1 = "SELECT distinct OrderIndetail.pno1 AS pnO1 FROM (OrderIndetail LEFT JOIN OrderIn ON OrderIn.sno=OrderIndetail.sno)  where OrderIn.salespersonno in (" & SalesPersonPcodes & ") and OrderIn.[date] between # " & y1 & "# and # " & y2 & "# and Orderindetail.pno1 in(" & salepart1 & ") and Orderindetail.pno1 not in(" & SalePart3 & ") and Orderindetail.pno1 not in(" & RoadPart56 & ") and Orderindetail.pno1 not in(" & COPart44 & ")"
            Else
                If COPart44 <> "" And SalePart3 <> "" Then
                    s1 = "SELECT distinct OrderIndetail.pno1 AS pnO1 FROM (OrderIndetail LEFT JOIN OrderIn ON OrderIn.sno=OrderIndetail.sno)  where OrderIn.salespersonno in (" & SalesPersonPcodes & ") and OrderIn.[date] between # " & y1 & "# and # " & y2 & "# and Orderindetail.pno1 in(" & salepart1 & ") and Orderindetail.pno1 not in(" & SalePart3 & ") and Orderindetail.pno1 not in(" & COPart44 & ")"
                Else
                    If COPart44 <> "" And RoadPart56 <> "" Then
                        s1 = "SELECT distinct OrderIndetail.pno1 AS pnO1 FROM (OrderIndetail LEFT JOIN OrderIn ON OrderIn.sno=OrderIndetail.sno)  where OrderIn.salespersonno in (" & SalesPersonPcodes & ") and OrderIn.[date] between # " & y1 & "# and # " & y2 & "# and Orderindetail.pno1 in(" & salepart1 & ") and Orderindetail.pno1 not in(" & RoadPart56 & ") and Orderindetail.pno1 not in(" & COPart44 & ")"
                    Else
                        If SalePart3 <> "" And RoadPart56 <> "" Then
                            s1 = "SELECT distinct OrderIndetail.pno1 AS pnO1 FROM (OrderIndetail LEFT JOIN OrderIn ON OrderIn.sno=OrderIndetail.sno)  where OrderIn.salespersonno in (" & SalesPersonPcodes & ") and OrderIn.[date] between # " & y1 & "# and # " & y2 & "# and Orderindetail.pno1 in(" & salepart1 & ") and Orderindetail.pno1 not in(" & SalePart3 & ") and Orderindetail.pno1 not in(" & RoadPart56 & ")"
                        Else
                            If SalePart3 <> "" Then
                                s1 = "SELECT distinct OrderIndetail.pno1 AS pnO1 FROM (OrderIndetail LEFT JOIN OrderIn ON OrderIn.sno=OrderIndetail.sno)  where OrderIn.salespersonno in (" & SalesPersonPcodes & ") and OrderIn.[date] between # " & y1 & "# and # " & y2 & "# and Orderindetail.pno1 in(" & salepart1 & ") and Orderindetail.pno1 not in(" & SalePart3 & ") "
                            Else
                                If RoadPart56 <> "" Then
                                    s1 = "SELECT distinct OrderIndetail.pno1 AS pnO1 FROM (OrderIndetail LEFT JOIN OrderIn ON OrderIn.sno=OrderIndetail.sno)  where OrderIn.salespersonno in (" & SalesPersonPcodes & ") and OrderIn.[date] between # " & y1 & "# and # " & y2 & "# and Orderindetail.pno1 in(" & salepart1 & ") and Orderindetail.pno1 not in(" & RoadPart56 & ") "
                                Else
                                    If COPart44 <> "" Then
                                        s1 = "SELECT distinct OrderIndetail.pno1 AS pnO1 FROM (OrderIndetail LEFT JOIN OrderIn ON OrderIn.sno=OrderIndetail.sno)  where OrderIn.salespersonno in (" & SalesPersonPcodes & ") and OrderIn.[date] between # " & y1 & "# and # " & y2 & "# and Orderindetail.pno1 in(" & salepart1 & ") and Orderindetail.pno1 not in(" & COPart44 & ") "
                                    Else
                                        s1 = "SELECT distinct OrderIndetail.pno1 AS pnO1 FROM (OrderIndetail LEFT JOIN OrderIn ON OrderIn.sno=OrderIndetail.sno)  where OrderIn.salespersonno in (" & SalesPersonPcodes & ") and OrderIn.[date] between # " & y1 & "# and # " & y2 & "# and Orderindetail.pno1 in(" & salepart1 & ") "
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            ' Runs the order-in query chosen above, the last of the four narrowing steps.
            tmpDataTable.Clear()

            Using odbcAdpt As New OleDb.OleDbDataAdapter(s1, New OleDb.OleDbConnection(constring.ToString))
                odbcAdpt.Fill(tmpDataTable)
            End Using
            salepart = String.Join(",", (From row In tmpDataTable.Rows
            Select row.item("pno1")).ToArray())
            ReOrderPart1 = salepart.ToString
            tmpDataTable.Dispose()


            ' Empty lists become "0" so the IN clauses in the final queries still get a non-empty
            ' list.
            If SalePart3 = "" Then
                SalePart3 = "0"
            End If

            If RoadPart56 = "" Then
                RoadPart56 = "0"
            End If

            If COPart44 = "" Then
                COPart44 = "0"
            End If

            If ReOrderPart1 = "" Then
                ReOrderPart1 = "0"
            End If

            ' PurchaseRate is the rate column used when the temp-table path skips the rate dialog,
            ' or when no rate row is ticked.
            Dim RateColumn As String = "PurchaseRate"

            ' This path asks for invoice type (Sale, Transferout) and rate type in a second
            ' dialog. Ticking it off with cbCheckReject ends the report.
            If tempTable = "" Then
                s1 = "|SL|Sale, Transferout"
                ColWidths = "2000"
                ColTypes = "1"
                Head3 = "Select Type"
                skip3 = "|SL|PurchaseRate, SaleRate, Mrp, NetRate, TradeRate, InstRate"
                Headers3 = "Rate Type"
                Width3 = "2000"
                HEADER2 = "1"
                letterhead = "Select Invoice Type"

                Sk_LoadCusparty(s1, 1, Head3, ColWidths, ColTypes, 1, Mconn, 0, "", "", "", 0, "", "", "", 0, Nothing, skip3, 1, Headers3, Width3, HEADER2, 2, Mconn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, letterhead, "", "", False)
                If SK_FrmCusparty.cbCheckReject.Checked = True Then
                    Mconn.Close()
                    Exit Function
                End If

                ' Groups sales by product, product name, MRP and NoofCase, treating null
                ' freequantity and repqty as 0. For example, quantity 10, no free, repqty 2 and
                ' rate 5 give qwe22 = 12 and qwe55 = 60. The co and ord columns are zero so all
                ' four queries share one shape.
                Dim SaleQuery As String = "select saledetail.pno1 as pno1,product.Pname as Prod, sum(quantity+iif(isnull(freequantity),0,freequantity)+iif(isnull(repqty),0,repqty)) as qwe22,sum((quantity+iif(isnull(freequantity),0,freequantity)+iif(isnull(repqty),0,repqty)) * saledetail.rate) AS qwe55,saledetail.mrp as MSale2,0 as coqwe22,0 as coqwe55,0 as coMSale2,0 as ordqwe22,0 as ordqwe55,0 as ordMSale2,Product.NoofCase from (saledetail left join sale on saledetail.invno = sale.invno)left join Product on saledetail.pno1 = product.pno1 where Sale.invdate between  # " & y1 & "# and # " & y2 & "# and sale.salespersonno in (" & SalesPersonPcodes & ") and saledetail.pno1 in(" & SalePart3 & ") group by saledetail.pno1,product.pname, saledetail.mrp,noofcase "

                ' Head1 is reused for the transferout part, limited to RoadPart56 and filling the
                ' same sale columns.
                Head1 = "select transferoutdetail.pno1 as Pno1,product.Pname as Prod, sum(quantity+iif(isnull(freequantity),0,freequantity)+iif(isnull(repqty),0,repqty)) as qwe22,sum((quantity+iif(isnull(freequantity),0,freequantity)+iif(isnull(repqty),0,repqty)) * transferoutdetail.rate) AS qwe55,transferoutdetail.mrp as MSale2,0 as coqwe22,0 as coqwe55,0 as coMSale2,0 as ordqwe22,0 as ordqwe55,0 as ordMSale2,Product.NoofCase from (transferoutdetail left join transferout on transferoutdetail.invno = transferout.invno)left join Product on transferoutdetail.pno1 = product.pno1 where Transferout.invdate between  # " & y1 & "# and # " & y2 & "# and transferout.salespersonno in (" & SalesPersonPcodes & ") and transferoutdetail.pno1 in(" & RoadPart56 & ") group by transferoutdetail.pno1,product.pname, transferoutdetail.mrp,noofcase "

                ' Order-in rows fill only the ord columns, with a null free quantity treated as 0,
                ' and are limited to ReOrderPart1.
                s1and = "SELECT OrderIndetail.pno1 AS pnO1, product.pname AS prod,0 as qwe22,0 as qwe55,0 as MSale2,0 as coqwe22,0 as coqwe55,0 as coMSale2, sum(OrderIndetail.quantity+iif(isnull(OrderIndetail.free),0,OrderIndetail.free)) AS ordqwe22, sum((OrderIndetail.quantity+iif(isnull(OrderIndetail.free),0,OrderIndetail.free))* OrderIndetail.rate) AS ordqwe55, OrderIndetail.mrp as ordMsale2, product.noofcase AS noofcase FROM (OrderIndetail LEFT JOIN OrderIn ON OrderIn.sno=OrderIndetail.sno) LEFT JOIN product ON product.pno1=OrderIndetail.pno1 where OrderIn.salespersonno in (" & SalesPersonPcodes & ") and OrderIn.[date] between # " & y1 & "# and # " & y2 & "# and OrderIndetail.pno1 in(" & ReOrderPart1 & ") group by OrderIndetail.pno1,product.pname,OrderIndetail.mrp,product.noofcase"

                ' Company-order rows fill only the co columns and are limited to COPart44. The
                ' variant used when ODFlag is 1 drops that limit and takes every company-order
                ' product in range.
                s2and = "select companyorderdetail.pno1 as pnO1,product.pname as prod,0 as qwe22,0 as qwe55,0 as MSale2,sum(companyorderdetail.quantity+iif(isnull(companyorderdetail.free),0,companyorderdetail.free)) as coqwe22, sum((companyorderdetail.quantity+iif(isnull(companyorderdetail.free),0,companyorderdetail.free))*companyorderdetail.rate) as coqwe55,companyorderdetail.mrp as comsale2,0 as ordqwe22,0 as ordqwe55,0 as ordMSale2,product.noofcase as noofcase from (companyorder left join companyorderdetail on companyorder.sno=companyorderdetail.sno)left join product on product.pno1=companyorderdetail.pno1 where companyorder.salespersonno in (" & SalesPersonPcodes & ") and companyorder.[date] between # " & y1 & "# and # " & y2 & "# and companyorderdetail.pno1 in(" & COPart44 & ") group by companyorderdetail.pno1,product.pname,companyorderdetail.mrp,product.noofcase"
                'End Of Co Query

                Dim s2and99 As String = "select companyorderdetail.pno1 as pnO1,product.pname as prod,0 as qwe22,0 as qwe55,0 as MSale2,sum(companyorderdetail.quantity+iif(isnull(companyorderdetail.free),0,companyorderdetail.free)) as coqwe22, sum((companyorderdetail.quantity+iif(isnull(companyorderdetail.free),0,companyorderdetail.free))*companyorderdetail.rate) as coqwe55,companyorderdetail.mrp as comsale2,0 as ordqwe22,0 as ordqwe55,0 as ordMSale2,product.noofcase as noofcase from (companyorder left join companyorderdetail on companyorder.sno=companyorderdetail.sno)left join product on product.pno1=companyorderdetail.pno1 where companyorder.salespersonno in (" & SalesPersonPcodes & ") and companyorder.[date] between # " & y1 & "# and # " & y2 & "#  group by companyorderdetail.pno1,product.pname,companyorderdetail.mrp,product.noofcase"

                ' When neither or both of Sale (row 1) and Transferout (row 2) are ticked, all four
                ' sources are used and InvTypeFlag is 3.
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0 Or SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then

                    ' With CheckFlag set, s1 becomes a plain product list (pno1, name) from all
                    ' four sources for the chosen salespeople. It has no date filter and is sorted
                    ' by name, then number.
                    If CheckFlag = 1 And ODFlag = 0 Then
                        s1 = " select distinct(OrderIndetail.pno1), product.pname AS prod from (OrderIndetail left join OrderIn on OrderIn.sno=OrderIndetail.sno) LEFT JOIN product ON product.pno1=OrderIndetail.pno1 where OrderIn.salespersonno in(" & SalesPersonPcodes & ")   union select distinct(companyorderdetail.pno1), product.pname AS prod from (companyorderdetail left join companyorder on companyorder.sno=companyorderdetail.sno)left join product on product.pno1=companyorderdetail.pno1 where companyorder.salespersonno in(" & SalesPersonPcodes & ")   union select distinct(saledetail.pno1), product.pname AS prod from (saledetail left join sale on sale.invno=saledetail.invno)left join Product on saledetail.pno1 = product.pno1 where sale.salespersonno in(" & SalesPersonPcodes & ")   union select distinct(transferoutdetail.pno1), product.pname AS prod from (transferoutdetail left join transferout on transferout.invno=transferoutdetail.invno)left join Product on transferoutdetail.pno1 = product.pno1 where transferout.salespersonno in(" & SalesPersonPcodes & ")  order by prod,pno1"

                    Else
                        If CheckFlag = 0 And ODFlag = 1 Then

                            ' With ODFlag set, only company orders are summed, without the
                            ' first-source narrowing.
                            s1 = "Select PNO1,Prod, sum(qwe22) as qwe2,sum(qwe55) AS qwe5,MSale2 as MSale,sum(coqwe22) as coqwe2,sum(coqwe55) as coqwe5,coMSale2 as coMSale,sum(ordqwe22) as ordqwe2,sum(ordqwe55) as ordqwe5,ordMSale2 as ordMSale,NoofCase from (" & s2and99 & ") group by PNO1,Prod,MSale2,coMSale2,ordMSale2,NoofCase  order by Prod "
                        Else

                            ' The outer query sums the zero-padded columns per product, MRP
                            ' columns and NoofCase. A product that falls in one list thus yields
                            ' rows carrying only that source's figures.
                            s1 = "Select PNO1,Prod, sum(qwe22) as qwe2,sum(qwe55) AS qwe5,MSale2 as MSale,sum(coqwe22) as coqwe2,sum(coqwe55) as coqwe5,coMSale2 as coMSale,sum(ordqwe22) as ordqwe2,sum(ordqwe55) as ordqwe5,ordMSale2 as ordMSale,NoofCase from (" & SaleQuery & " Union " & Head1 & " Union " & s1and & " Union " & s2and & ") group by PNO1,Prod,MSale2,coMSale2,ordMSale2,NoofCase  order by Prod "


                        End If
                    End If
                    ' InvTypeFlag 3 marks the all-sources case. It is 1 for sale without
                    ' transferout, 2 for transferout without sale, and 0 on the temp-table path,
                    ' where it is never assigned.
                    InvTypeFlag = 3

                Else
                    ' With only Sale ticked, every query variant here leaves out the transferout
                    ' source.
                    If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then

                        If CheckFlag = 1 And ODFlag = 0 Then
                            s1 = "select distinct(OrderIndetail.pno1), product.pname AS prod from (OrderIndetail left join OrderIn on OrderIn.sno=OrderIndetail.sno) LEFT JOIN product ON product.pno1=OrderIndetail.pno1 where OrderIn.salespersonno in(" & SalesPersonPcodes & ")   " & _
                            " union select distinct(companyorderdetail.pno1), product.pname AS prod from (companyorderdetail left join companyorder on companyorder.sno=companyorderdetail.sno)left join product on product.pno1=companyorderdetail.pno1 where companyorder.salespersonno in(" & SalesPersonPcodes & ")    union select distinct(saledetail.pno1), product.pname AS prod from (saledetail left join sale on sale.invno=saledetail.invno)left join Product on saledetail.pno1 = product.pno1 where sale.salespersonno in(" & SalesPersonPcodes & ")    order by prod,pno1"
                        Else
                            If CheckFlag = 0 And ODFlag = 1 Then
                                s1 = "Select PNO1,Prod, sum(qwe22) as qwe2,sum(qwe55) AS qwe5,MSale2 as MSale,sum(coqwe22) as coqwe2,sum(coqwe55) as coqwe5,coMSale2 as coMSale,sum(ordqwe22) as ordqwe2,sum(ordqwe55) as ordqwe5,ordMSale2 as ordMSale,NoofCase from (" & s2and99 & ") group by PNO1,Prod,MSale2,coMSale2,ordMSale2,NoofCase  order by Prod "
                            Else
                                s1 = "Select PNO1,Prod, sum(qwe22) as qwe2,sum(qwe55) AS qwe5,MSale2 as MSale,sum(coqwe22) as coqwe2,sum(coqwe55) as coqwe5,coMSale2 as coMSale,sum(ordqwe22) as ordqwe2,sum(ordqwe55) as ordqwe5,ordMSale2 as ordMSale,NoofCase from (" & SaleQuery & " Union " & s1and & " Union " & s2and & ") group by PNO1,Prod,MSale2,coMSale2,ordMSale2,NoofCase  order by Prod "

                            End If
                        End If
                        InvTypeFlag = 1
                    Else
                        ' With only Transferout ticked, every query variant here leaves out the
                        ' sale source.
                        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then

                            If CheckFlag = 1 And ODFlag = 0 Then


                                s1 = "select distinct(OrderIndetail.pno1), product.pname AS prod from (OrderIndetail left join OrderIn on OrderIn.sno=OrderIndetail.sno) LEFT JOIN product ON product.pno1=OrderIndetail.pno1 where OrderIn.salespersonno in(" & SalesPersonPcodes & ")   union select distinct(companyorderdetail.pno1), product.pname AS prod from (companyorderdetail left join companyorder on companyorder.sno=companyorderdetail.sno)left join product on product.pno1=companyorderdetail.pno1 where companyorder.salespersonno in(" & SalesPersonPcodes & ")   union select distinct(transferoutdetail.pno1), product.pname AS prod from (transferoutdetail left join transferout on transferout.invno=transferoutdetail.invno)left join Product on transferoutdetail.pno1 = product.pno1 where transferout.salespersonno in(" & SalesPersonPcodes & ")  order by prod,pno1 "
                            Else
                                If CheckFlag = 0 And ODFlag = 1 Then

                                    s1 = "Select PNO1,Prod, sum(qwe22) as qwe2,sum(qwe55) AS qwe5,MSale2 as MSale,sum(coqwe22) as coqwe2,sum(coqwe55) as coqwe5,coMSale2 as coMSale,sum(ordqwe22) as ordqwe2,sum(ordqwe55) as ordqwe5,ordMSale2 as ordMSale,NoofCase from (" & s2and99 & ") group by PNO1,Prod,MSale2,coMSale2,ordMSale2,NoofCase  order by Prod "
                                Else

                                    s1 = "Select PNO1,Prod, sum(qwe22) as qwe2,sum(qwe55) AS qwe5,MSale2 as MSale,sum(coqwe22) as coqwe2,sum(coqwe55) as coqwe5,coMSale2 as coMSale,sum(ordqwe22) as ordqwe2,sum(ordqwe55) as ordqwe5,ordMSale2 as ordMSale,NoofCase from (" & Head1 & " Union " & s1and & " Union " & s2and & ") group by PNO1,Prod,MSale2,coMSale2,ordMSale2,NoofCase  order by Prod "
                                End If
                            End If
                            InvTypeFlag = 2

                        End If
                    End If
                End If

                ' Rows of MSHFlexGrid3 are checked in order, so a later ticked row overrides an
                ' earlier one. Ticking rows 2 and 4 gives "netrate".
                RateColumn = "PurchaseRate"
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
                    RateColumn = "purchaserate+Excise"
                End If
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
                    RateColumn = "salerate"
                End If
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(3, 1) = 1 Then
                    RateColumn = "mrp"
                End If
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(4, 1) = 1 Then
                    RateColumn = "netrate"
                End If
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(5, 1) = 1 Then
                    RateColumn = "traderate"
                End If
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(6, 1) = 1 Then
                    RateColumn = "instrate"
                End If


            Else
                ' On the temp-table path, only sales whose invno matches a non-empty temp.dstring
                ' are summed. The co and ord columns are zero, and the column names already match
                ' the outer query's aliases.
                s1 = "select saledetail.pno1 as PNO1,product.Pname as Prod, sum(quantity+iif(isnull(freequantity),0,freequantity)+iif(isnull(repqty),0,repqty)) as qwe2,sum((quantity+iif(isnull(freequantity),0,freequantity)+iif(isnull(repqty),0,repqty)) * saledetail.rate) AS qwe5,saledetail.mrp as MSale,0 as coqwe2,0 as coqwe5,0 as coMSale,0 as ordqwe2,0 as ordqwe5,0 as ordMSale,Product.NoofCase from ((temp left join sale on temp.dstring=sale.invno) left join saledetail on sale.invno=saledetail.invno) left join Product on saledetail.pno1 = product.pno1 where temp.dstring<>'' group by saledetail.pno1,product.pname, saledetail.mrp,noofcase "

            End If


            Dim selectedcriteria As Integer = 0  'where condition
            Dim lbl As Object
            Dim counter As Integer
            Dim report As Object
            cddt1 = ReportFromDate
            cddt2 = EndDate
            Dim clientname As String

            Dim ts1 As String
            ' Loads the chosen salespeople's names and pcodes into rs2 with a static cursor. Only
            ' its first row is used before the report call.
            ts1 = "select party.pname,party.pcode from party where party.pcode in(" & SalesPersonPcodes & ")"

            rs2.Open(ts1, Mconn, 3, -1)
TryAgain:
            ' Adds one row to the display stack with 16 entries (0 to 15): a tag, the form, the
            ' connection string, both date forms, the pcode list, the flags, the final query, the
            ' rate column and the temp table name. DispRecord must already be sized to take row
            ' DispStack and these columns.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Road Challan|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = y1
            DispRecord(DispStack, 4) = y2
            DispRecord(DispStack, 5) = CStr(ReportFromDate)
            DispRecord(DispStack, 6) = CStr(EndDate)
            DispRecord(DispStack, 7) = SalesPersonPcodes
            DispRecord(DispStack, 8) = CStr(ODFlag)
            DispRecord(DispStack, 9) = CStr(RejFlag)
            DispRecord(DispStack, 10) = CStr(CheckFlag)
            DispRecord(DispStack, 11) = s1
            DispRecord(DispStack, 12) = RateColumn
            DispRecord(DispStack, 13) = tempTable
            DispRecord(DispStack, 14) = CStr(InvTypeFlag)
            DispRecord(DispStack, 15) = CStr(ColNumFlag)


            ' DispRecord already holds the full pcode list. The report call below receives only
            ' the pcode from rs2's first row.
            rs2.MoveFirst()
            SalesPersonPcodes = rs2.Fields.Item("pcode").Value
            ' Everything prepared above, including the query in s1 and the chosen rate column,
            ' goes to ProductLedgerBySalesMan_Time_Original, which shows the result on myform.
            ProductLedgerBySalesMan_Time_Original(myform, constring, y1, y2, ReportFromDate, EndDate, SalesPersonPcodes, ODFlag, RejFlag, CheckFlag, s1, RateColumn, tempTable, InvTypeFlag, ColNumFlag, LoginOperator, RptMenuPath, RptLegend)
            rs2.Close()

        End If


        ' The collection is cleared before the two entries are added, so stale keys from an
        ' earlier run cannot clash with "1" and "2".
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)


        Mconn.Close()
        ProductLedgerBySalesMan_Time_Main = retval11
    End Function



End Class
