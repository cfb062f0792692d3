' Builds a day-by-day report grid on the passed form from sale invoices, transfer-out invoices or
' both, as P_RTYPE 1, 2 or 3 selects. A first query finds the product group names used in the date
' range and turns each one into a quantity/amount column pair, between four fixed invoice columns
' on the left and seven total and detail columns on the right. A loop then walks every calendar
' day from cdt1 to cdt2. For each invoice of the day it fills one row, taking each group's
' quantity and net amount from a per-invoice detail query, or in fast mode from two dictionaries
' loaded once before the loop. Per-day arrays and scalars are reset at the start of each day and
' feed a TOTAL row, while run-wide ones keep summing and feed a final G TOTAL row. SK_ParseDayText
' reads back the dd/MM/yyyy day text that the loop and the queries share.
Imports VB = Microsoft.VisualBasic

Partial Public Class ReportEssReport2Net


    ''' <summary>
    ''' Fills myform's MSHFlexGrid1, Label3 and caption through late binding, so myform must expose
    ''' those members and Show/Hide. p_Dt1 and p_Dt2 are pasted as text between # marks in the group
    ''' query and the fast-mode dictionary queries, so they must already be in a form the database
    ''' reads as date literals. cdt1 and cdt2 drive the day loop and the heading. In this method
    ''' letterformat only decides whether the finished form is shown or hidden. pmsUseFastMode swaps
    ''' the per-cell detail queries for dictionary lookups and turns off the progress bar and grid
    ''' redraw while the grid is filled.
    ''' </summary>
    Public Sub SK_DailySaleTransferReport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, _
                                          ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Integer, ByVal LoginOperator As String, _
                                          Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0, Optional ByVal pmsUseFastMode As Boolean = False)
        ' With this handler in force, a failing statement does not stop the report. Execution
        ' carries on with the next statement, so a variable that failed to load keeps whatever it
        ' held before.
        On Error Resume Next
        Dim MyComm As New clsPmsErrorLog
        Dim cnSql As New ADODB.Connection
        ' The connection is shared by every query below and is closed on each Exit Sub path as
        ' well as at the normal end.
        cnSql.Open(constring)
        Dim sql As String
        Dim sstr As String = ""
        ' cCsDis, cRound, cOthAdj and cGross are never cleared inside the day loop, so they add up
        ' every invoice of the whole run and feed the G TOTAL row.
        Dim cCsDis As Double
        Dim cRound As Double
        Dim cOthAdj As Double
        Dim cGross As Double
        ' cGrandTotCD, cGrandTotOA, cGrandTotRO and cGrandGross are cleared at the start of every
        ' day and hold that day's sums for its TOTAL row.
        Dim cGrandTotCD As Double
        Dim cGrandTotOA As Double
        Dim cGrandTotRO As Double
        Dim cGrandGross As Double
        ' bTotalln is reused. It holds the quantity total of one invoice row, and later it is
        ' rebuilt from cell text for a TOTAL or G TOTAL row. cGrandNetperRec plays the same double
        ' role for net amounts.
        Dim bTotalln As Double
        Dim cGrandNetperRec As Double
        ' Counts the invoices written for the current day. A day TOTAL row is added only when this
        ' ends above one.
        Dim bTotalSaleBill As Integer
        ' Counts the days that had at least one invoice. The G TOTAL row is added only when this
        ' ends above one.
        Dim iTotalBn As Integer
        ' iDay holds a grid row index. Each time, it is read from Rows just before Rows grows by
        ' one, so it names the row that was just appended.
        Dim iDay As Integer
        ' cline is only tested for zero. The first invoice of a day sets it to 5 after writing the
        ' day's date heading row, and it is cleared again at the start of the next day.
        Dim cline As Integer
        ' cGrpCols is the column cursor for one row. It starts at 4 and steps by 2 for each group,
        ' so after the group loop it points at the TOTAL(Q) column.
        Dim cGrpCols As Integer
        Dim cInvPrefix As String
        Dim cInvPrefixTo As String
        Dim cInvType As String
        Dim cSqInvno As String
        ' cQty, cGrpAmt, cGrpCD and cGrpNet are the quantity, amount, discount and net (amount
        ' minus discount) for one group of one invoice. The cS and cT sets below hold the same
        ' figures from the sale side and the transfer side for type 3.
        Dim cQty As Double
        Dim cGrpAmt As Double
        Dim cGrpCD As Double
        Dim cGrpNet As Double
        Dim cSQty As Double
        Dim cSGrpAmt As Double
        Dim cSGrpCD As Double
        Dim cSGrpNet As Double
        Dim cTQty As Double
        Dim cTGrpAmt As Double
        Dim cTGrpCD As Double
        Dim cTGrpNet As Double

        sql = ""

        With myform
            Dim rs1 As New ADODB.Recordset
            Dim rs2 As New ADODB.Recordset
            Dim rs3 As New ADODB.Recordset
            Dim rs4 As New ADODB.Recordset

            'for groups  
            If P_RTYPE = 1 Then
                ' Type 1 takes the distinct group names from sale detail lines dated in the range,
                ' sorted by name. This list fixes the group columns and their order for the whole
                ' report. For a P_RTYPE other than 1, 2 or 3, sql stays empty.
                sql = "Select Distinct Product.Groupname As PGroup " & _
                      "From Sale , Saledetail,Product " & _
                      "Where Sale.Invno = Saledetail.Invno And " & _
                      "Saledetail.Pno1 = Product.Pno1 And " & _
                      "Sale.Invdate between  #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By Product.Groupname"
            ElseIf P_RTYPE = 2 Then
                ' Type 2 builds the same list from the transfer-out detail lines.
                sql = "Select Distinct Product.Groupname As PGroup " & _
                      "From Transferout , Transferoutdetail,Product " & _
                      "Where Transferout.Invno = Transferoutdetail.Invno And " & _
                      "Transferoutdetail.Pno1 = Product.Pno1 And " & _
                      "Transferout.Invdate between  #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By Product.Groupname"
            ElseIf P_RTYPE = 3 Then
                ' Union drops duplicate names, so a group that appears in both sales and transfers
                ' gets a single column pair. The ordering uses the PGroup alias because it applies
                ' to the combined result.
                sql = "Select Distinct Product.Groupname As PGroup " & _
                      "From Sale , Saledetail,Product " & _
                      "Where Sale.Invno = Saledetail.Invno And " & _
                      "Saledetail.Pno1 = Product.Pno1 And " & _
                      "Sale.Invdate between  #" & p_Dt1 & "# And #" & p_Dt2 & "# " & _
                      "Union Select Distinct Product.Groupname As PGroup " & _
                      "From Transferout , Transferoutdetail,Product " & _
                      "Where Transferout.Invno = Transferoutdetail.Invno And " & _
                      "Transferoutdetail.Pno1 = Product.Pno1 And " & _
                      "Transferout.Invdate between  #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By PGroup"
            End If

            ' The heading shows cdt1 and cdt2 with two-digit years. The same label text, cut to
            ' 200 characters, is later passed to WriteUserlog.
            .Label3.Font = New Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)
            .Label3.Text = "Daily Sale/TransferOut Report From : " & Format$(cdt1, "dd/MM/yy") & " To " & Format$(cdt2, "dd/MM/yy")
            .Text = "|| Daily Sale/Transferout Report ||"
            ' After Clear, Rows = 2 leaves row 0 for headers and row 1 blank. Every later row is
            ' appended by reading Rows, so the first data row is row 2. The four fixed left
            ' columns hold the invoice number, party, city and invoice type.
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(4)
            .MSHFlexGrid1.set_TextMatrix(0, 0, "DATE / INV NO")
            .MSHFlexGrid1.set_ColWidth(0, 2000)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 1, "PARTY NAME")
            .MSHFlexGrid1.set_ColWidth(1, 2500)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 2, "CITY")
            .MSHFlexGrid1.set_ColWidth(2, 1500)
            .MSHFlexGrid1.set_ColAlignment(2, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 3, "INV TYPE")
            .MSHFlexGrid1.set_ColWidth(3, 1000)
            .MSHFlexGrid1.set_ColAlignment(3, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 1)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            ' In fast mode the grid stops repainting while it is filled. Redraw is turned back on
            ' after the last row is added.
            If pmsUseFastMode Then .MSHFlexGrid1.Redraw = False

            rs1 = Nothing
            rs1 = New ADODB.Recordset
            ' Cursor type 3 is a static cursor, which gives a real RecordCount. That count sizes
            ' the group arrays just below.
            rs1.Open(sql, cnSql, 3)

            Dim intRecCnt As Integer
            intRecCnt = rs1.RecordCount
            ' With no groups in the range, the count is raised to 1 so that each array below still
            ' has one element.
            If intRecCnt = 0 Then intRecCnt = 1
            ' The five arrays are indexed by group position, in column order. cGrpTotal and
            ' cGroupBillTotal hold one day's quantity and net and are reset each day. cGrpTotal2
            ' and cGrpNetBillTotal hold the same figures summed over the whole run for G TOTAL.
            Dim cGrp(intRecCnt - 1) 'row headers
            Dim cGrpTotal(intRecCnt - 1) 'total row wise
            Dim cGrpTotal2(intRecCnt - 1) 'decider for adding to total
            Dim cGroupBillTotal(intRecCnt - 1) 'total bill-wise vertical
            Dim cGrpNetBillTotal(intRecCnt - 1) 'total bill-wise vertical
            ' DynCtr indexes cGrp in step with the column pairs added in the loop, so cGrp(k)
            ' names the group whose columns are 4+2k and 5+2k.
            Dim DynCtr As Integer = 0
            Dim RGName As String
            Dim cGrpCtr As Object
            Dim es1 As Integer
            ' Each group adds two right-aligned columns: the group name with "(Q)" for quantity,
            ' then "AMT" for net amount. With groups A and B, A(Q) is column 4, its AMT is 5, B(Q)
            ' is 6 and its AMT is 7.
            While Not rs1.EOF
                cGrp(DynCtr) = rs1.Fields("Pgroup").Value
                RGName = rs1.Fields("Pgroup").Value

                ' The current column count is read each time, so the new column's index equals the
                ' count before it is increased.
                es1 = .MSHFlexGrid1.get_Cols()
                .MSHFlexGrid1.set_Cols(es1 + 1)
                .MSHFlexGrid1.set_TextMatrix(0, es1, RGName & "(Q)")
                .MSHFlexGrid1.set_ColWidth(es1, 1500)
                .MSHFlexGrid1.set_ColAlignment(es1, 7)
                .MSHFlexGrid1.set_ColAlignmentFixed(es1, 7)

                es1 = .MSHFlexGrid1.get_Cols()
                .MSHFlexGrid1.set_Cols(es1 + 1)
                .MSHFlexGrid1.set_TextMatrix(0, es1, "AMT")
                .MSHFlexGrid1.set_ColWidth(es1, 1500)
                .MSHFlexGrid1.set_ColAlignment(es1, 7)
                .MSHFlexGrid1.set_ColAlignmentFixed(es1, 7)
                DynCtr = DynCtr + 1
                rs1.MoveNext()
            End While
            ' rs1 is closed here and recreated before its next use. The per-cell detail queries
            ' later reopen the same variable.
            If IsNothing(rs1) = False Then
                If rs1.State = 1 Then rs1.Close()
                rs1 = Nothing
            End If


            '---------------------------------------------------------------
            'load new rpt vars dict here 
            Dim pmsVNCRD As Object, pmsVNSRD As Object
            Dim pmsSQLnewrptsearchdict As String
            Dim pmsRSnewrptsearchdict As ADODB.Recordset
            Dim pmsKeynewrptsearchdict As String
            Dim pmsValnewrptsearchdict As Object
            ' Fast mode loads the detail sums for the whole range once, keyed by invoice, type and
            ' group. The day loop then only does dictionary lookups instead of one query per
            ' invoice per group. pmsVNCRD holds sale sums and pmsVNSRD holds transfer sums; both
            ' are created whatever P_RTYPE is.
            If pmsUseFastMode = True Then
                pmsVNCRD = CreateObject("Scripting.Dictionary")
                pmsVNSRD = CreateObject("Scripting.Dictionary")
                ' Sale sums are needed for type 1, and also for type 3, where a row's Src decides
                ' which dictionary applies.
                If P_RTYPE = 1 Or P_RTYPE = 3 Then
                    ' Grouping by invoice number, type and group name gives one row per key.
                    ' Amount is the sum of quantity times rate over the matching detail lines, and
                    ' Discount is the sum of their discounts.
                    pmsSQLnewrptsearchdict = "Select Sale.Invno As Invno,Sale.Type As Type,Product.Groupname As PGroup," & _
                         "Sum(Saledetail.quantity) As Qty,Sum(Saledetail.quantity * Saledetail.Rate) As Amount,Sum(Saledetail.discount) As Discount " & _
                         "From Sale,Saledetail,Product " & _
                         "Where Sale.Invno = Saledetail.Invno And " & _
                         "Saledetail.Pno1 = Product.Pno1 " & _
                         "And Sale.Invdate between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & _
                         " Group By Sale.Invno,Sale.Type,Product.Groupname"
                    pmsRSnewrptsearchdict = New ADODB.Recordset
                    pmsRSnewrptsearchdict.Open(pmsSQLnewrptsearchdict, cnSql, 3)
                    While Not pmsRSnewrptsearchdict.EOF
                        ' The key joins invoice number, type and group name with the character
                        ' Chr(30) between them. The lookups in the day loop build the key the same
                        ' way, so they find these entries.
                        pmsKeynewrptsearchdict = CStr(pmsRSnewrptsearchdict.Fields("Invno").Value) & VB.Chr(30) & _
                                                 CStr(pmsRSnewrptsearchdict.Fields("Type").Value) & VB.Chr(30) & _
                                                 CStr(pmsRSnewrptsearchdict.Fields("PGroup").Value)
                        ' Each entry is a three-element array: quantity, amount and discount. Val
                        ' on the ToString of a Null sum turns it into 0. Assigning through the key
                        ' adds the entry, or replaces it if the key is already present.
                        pmsVNCRD(pmsKeynewrptsearchdict) = New Double() {Val(pmsRSnewrptsearchdict.Fields("Qty").Value.ToString), _
                                                                         Val(pmsRSnewrptsearchdict.Fields("Amount").Value.ToString), _
                                                                         Val(pmsRSnewrptsearchdict.Fields("Discount").Value.ToString)}
                        pmsRSnewrptsearchdict.MoveNext()
                    End While
                    ' The recordset is closed and released so the transfer load below can reuse
                    ' the same variable.
                    If IsNothing(pmsRSnewrptsearchdict) = False Then
                        If pmsRSnewrptsearchdict.State = 1 Then pmsRSnewrptsearchdict.Close()
                        pmsRSnewrptsearchdict = Nothing
                    End If
                End If
                ' Transfer sums are needed for types 2 and 3.
                If P_RTYPE = 2 Or P_RTYPE = 3 Then
                    ' Same grouping and sums as the sale load, but from transfer-out detail lines
                    ' dated in the range.
                    pmsSQLnewrptsearchdict = "Select Transferout.Invno As Invno,Transferout.Type As Type,Product.Groupname As PGroup," & _
                     "Sum(Transferoutdetail.quantity) As Qty,Sum(Transferoutdetail.quantity * Transferoutdetail.Rate) As Amount,Sum(Transferoutdetail.discount) As Discount " & _
                     "From Transferout,Transferoutdetail,Product " & _
                     "Where Transferout.Invno = Transferoutdetail.Invno And " & _
                     "Transferoutdetail.Pno1 = Product.Pno1 " & _
                     "And Transferout.Invdate between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & _
                     " Group By Transferout.Invno,Transferout.Type,Product.Groupname"

                    pmsRSnewrptsearchdict = New ADODB.Recordset
                    pmsRSnewrptsearchdict.Open(pmsSQLnewrptsearchdict, cnSql, 3)
                    While Not pmsRSnewrptsearchdict.EOF
                        ' This key has the same three-part form as the sale key, so type 3 can
                        ' look up one key in both dictionaries.
                        pmsKeynewrptsearchdict = CStr(pmsRSnewrptsearchdict.Fields("Invno").Value) & VB.Chr(30) & _
                                                 CStr(pmsRSnewrptsearchdict.Fields("Type").Value) & VB.Chr(30) & _
                                                 CStr(pmsRSnewrptsearchdict.Fields("PGroup").Value)
                        ' Stored in the same quantity, amount, discount order that the type 2 and
                        ' type 3 lookups read back.
                        pmsVNSRD(pmsKeynewrptsearchdict) = New Double() {Val(pmsRSnewrptsearchdict.Fields("Qty").Value.ToString), _
                                                                         Val(pmsRSnewrptsearchdict.Fields("Amount").Value.ToString), _
                                                                         Val(pmsRSnewrptsearchdict.Fields("Discount").Value.ToString)}
                        pmsRSnewrptsearchdict.MoveNext()
                    End While
                    If IsNothing(pmsRSnewrptsearchdict) = False Then
                        If pmsRSnewrptsearchdict.State = 1 Then pmsRSnewrptsearchdict.Close()
                        pmsRSnewrptsearchdict = Nothing
                    End If
                End If
            End If
            '-------------------------------------------------------------------------------



            'following total for last
            es1 = .MSHFlexGrid1.get_Cols()
            ' Seven columns follow the group pairs: TOTAL(Q), AMT, CASH DISC, OTHER ADJ,
            ' ROUNDED-OFF, GROSS and REMARKS. With G groups they start at column 4+2G, which is
            ' where cGrpCols stands after each group loop. With two groups they are columns 8 to
            ' 14, and the grid has 15 columns.
            .MSHFlexGrid1.set_Cols(es1 + 1)
            .MSHFlexGrid1.set_TextMatrix(0, es1, "TOTAL(Q)")
            .MSHFlexGrid1.set_ColWidth(es1, 1500)
            .MSHFlexGrid1.set_ColAlignment(es1, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(es1, 7)
            es1 = .MSHFlexGrid1.get_Cols()
            .MSHFlexGrid1.set_Cols(es1 + 1)
            .MSHFlexGrid1.set_TextMatrix(0, es1, "AMT")
            .MSHFlexGrid1.set_ColWidth(es1, 1500)
            .MSHFlexGrid1.set_ColAlignment(es1, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(es1, 7)
            es1 = .MSHFlexGrid1.get_Cols()
            .MSHFlexGrid1.set_Cols(es1 + 1)
            .MSHFlexGrid1.set_TextMatrix(0, es1, "CASH DISC")
            .MSHFlexGrid1.set_ColWidth(es1, 1500)
            .MSHFlexGrid1.set_ColAlignment(es1, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(es1, 7)
            es1 = .MSHFlexGrid1.get_Cols()
            .MSHFlexGrid1.set_Cols(es1 + 1)
            .MSHFlexGrid1.set_TextMatrix(0, es1, "OTHER ADJ")
            .MSHFlexGrid1.set_ColWidth(es1, 1500)
            .MSHFlexGrid1.set_ColAlignment(es1, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(es1, 7)
            es1 = .MSHFlexGrid1.get_Cols()
            .MSHFlexGrid1.set_Cols(es1 + 1)
            .MSHFlexGrid1.set_TextMatrix(0, es1, "ROUNDED-OFF")
            .MSHFlexGrid1.set_ColWidth(es1, 1500)
            .MSHFlexGrid1.set_ColAlignment(es1, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(es1, 7)
            es1 = .MSHFlexGrid1.get_Cols()
            .MSHFlexGrid1.set_Cols(es1 + 1)
            .MSHFlexGrid1.set_TextMatrix(0, es1, "GROSS")
            .MSHFlexGrid1.set_ColWidth(es1, 1500)
            .MSHFlexGrid1.set_ColAlignment(es1, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(es1, 7)
            es1 = .MSHFlexGrid1.get_Cols()
            .MSHFlexGrid1.set_Cols(es1 + 1)
            .MSHFlexGrid1.set_TextMatrix(0, es1, "REMARKS")
            .MSHFlexGrid1.set_ColWidth(es1, 3000)
            .MSHFlexGrid1.set_ColAlignment(es1, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(es1, 1)


            rs1 = Nothing
            rs1 = New ADODB.Recordset
            ' Only the first Parameter row is read. Each report word becomes a quoted SQL text
            ' literal with a hyphen appended and any single quote doubled. The invoice queries
            ' prepend it to Invno to form Invno1, so word AB and invoice 12 display as AB-12.
            rs1.Open("Select * From Parameter", cnSql, 3)
            If rs1.Fields("SaleReportWord").Value <> "" Then
                cInvPrefix = "'" & Replace(rs1.Fields("SaleReportWord").Value & "", "'", "''") & "-'"
            Else
                ' With no word set, the literal is '' and Invno1 shows the plain invoice number.
                cInvPrefix = "''"
            End If
            If rs1.Fields("ToutReportWord").Value <> "" Then
                cInvPrefixTo = "'" & Replace(rs1.Fields("ToutReportWord").Value & "", "'", "''") & "-'"
            Else
                cInvPrefixTo = "''"
            End If
            ' rs1 is closed here so the non-fast detail queries in the day loop can reopen it.
            rs1.Close()

            Dim DtTs1 As String
            Dim DtTs2 As String

            ' The day loop goes back and forth between this text and a Date. The text is read
            ' back with the same dd/MM/yyyy pattern.
            DtTs1 = Format$(cdt1, "dd/MM/yyyy")
            DtTs2 = Format$(cdt2, "dd/MM/yyyy")

            ' The progress bar exists only outside fast mode. Every check of it below is guarded
            ' by that same condition.
            If pmsUseFastMode = False Then JK_Modprogress.JK_ShowProgressbar("SalesMan Group Wise Report ", "Preparing...", myform)

            ' One pass per calendar day, from cdt1 through cdt2 inclusive. Formatting to
            ' dd/MM/yyyy drops any time of day, so the comparison is on whole days. When cdt1 is
            ' later than cdt2, no pass runs.
            Do While Not SK_ParseDayText(DtTs1) > SK_ParseDayText(DtTs2)
                ' When this returns True, the method returns at once. The grid is left as far as
                ' it was built, and the later steps are skipped: showing the form and writing the
                ' user log.
                If pmsUseFastMode = False AndAlso JK_Modprogress.JK_ReSetProgressbar(("Sales Man/Group Wise Report "), "Preparing...") Then
                    If pmsUseFastMode Then .MSHFlexGrid1.Redraw = True
                    JK_Modprogress.JK_CloseProgressbar()
                    cnSql.Close()
                    Exit Sub
                End If
                ' These per-row and per-day counters restart for each day. The run-wide totals are
                ' left alone.
                cline = 0 : bTotalln = 0 : cGrandNetperRec = 0
                bTotalSaleBill = 0
                'initialize to 0 to begin anew for a new day
                For cGrpCtr = LBound(cGrp) To UBound(cGrp) Step 1
                    cGrpTotal(cGrpCtr) = 0
                    cGroupBillTotal(cGrpCtr) = 0
                Next
                ' These day-level sums feed only this day's TOTAL row. The run-wide cCsDis,
                ' cOthAdj, cRound and cGross carry on across days.
                cGrandTotCD = 0
                cGrandTotOA = 0
                cGrandTotRO = 0
                cGrandGross = 0
                If P_RTYPE = 1 Then 'sale 
                    If pmsUseFastMode Then
                        ' Fast mode selects the day with a date literal, using the same day as
                        ' both ends. The escaped slashes make Format$ write literal slashes in
                        ' month/day/year order. Rows are sorted by date, then by invoice number
                        ' length, then by invoice number, so invoice 9 comes before invoice 10.
                        sstr = "Select " & cInvPrefix & " + Sale.Invno As Invno1,Sale.Invno As Invno,Sale.Type As Type,Sale.InvoiceType As InvType, " & _
                                 "Party.Pname As Party ,Party.City As City, " & _
                                 "Sale.Cashdiscount As CSDisc , Sale.Otheradj As Adj , " & _
                                 "Sale.Roundedoff As Rounded,Sale.Gross As Gross,Sale.Remarks As Remarks " & _
                                 "From Sale INNER JOIN Party On Sale.Pcode = Party.Pcode " & _
                                 "Where Sale.invdate between #" & Format$(SK_ParseDayText(DtTs1), "MM\/dd\/yyyy") & "# And #" & Format$(SK_ParseDayText(DtTs1), "MM\/dd\/yyyy") & "# " & _
                                 "Order By Sale.Invdate,Len(Sale.Invno),Sale.Invno"
                    Else
                        ' The normal mode asks the database to format each invoice date as
                        ' dd/MM/yyyy text and compares it with DtTs1. The columns and sort order
                        ' are the same as in fast mode.
                        sstr = "Select " & cInvPrefix & " + Sale.Invno As Invno1,Sale.Invno As Invno,Sale.Type As Type,Sale.InvoiceType As InvType, " & _
                                                        "Party.Pname As Party ,Party.City As City, " & _
                                                        "Sale.Cashdiscount As CSDisc , Sale.Otheradj As Adj , " & _
                                                        "Sale.Roundedoff As Rounded,Sale.Gross As Gross,Sale.Remarks As Remarks " & _
                               "From Sale INNER JOIN Party On Sale.Pcode = Party.Pcode " & _
                               "Where Format(Sale.invdate,'dd/MM/yyyy') = '" & DtTs1 & "' " & _
                               "Order By Sale.Invdate,Len(Sale.Invno),Sale.Invno"
                    End If
                ElseIf P_RTYPE = 2 Then 'transferout
                    ' Transfer-out version of the fast-mode day query. It uses the transfer report
                    ' word as the prefix.
                    If pmsUseFastMode Then
                        sstr = "Select " & cInvPrefixTo & " + Transferout.Invno As Invno1,Transferout.Invno As Invno ," & _
                             "Transferout.Type As Type,Transferout.InvoiceType As InvType, " & _
                             "Party.Pname As Party ,Party.City As City," & _
                             "Transferout.Cashdiscount As CSDisc , Transferout.Otheradj As Adj , " & _
                             "Transferout.Roundedoff As Rounded,Transferout.Gross As Gross,Transferout.Remarks As Remarks " & _
                         "From Transferout INNER JOIN Party On Transferout.Pcode = Party.Pcode " & _
                         "Where Transferout.invdate between #" & Format$(SK_ParseDayText(DtTs1), "MM\/dd\/yyyy") & "# And #" & Format$(SK_ParseDayText(DtTs1), "MM\/dd\/yyyy") & "# " & _
                         "Order By Transferout.Invdate,Len(Transferout.Invno),Transferout.Invno"
                    Else
                        ' Transfer-out version of the normal-mode day query, matching the
                        ' formatted date text.
                        sstr = "Select " & cInvPrefixTo & " + Transferout.Invno As Invno1,Transferout.Invno As Invno ," & _
                         "Transferout.Type As Type,Transferout.InvoiceType As InvType, " & _
                         "Party.Pname As Party ,Party.City As City," & _
                         "Transferout.Cashdiscount As CSDisc , Transferout.Otheradj As Adj , " & _
                         "Transferout.Roundedoff As Rounded,Transferout.Gross As Gross,Transferout.Remarks As Remarks " & _
                     "From Transferout INNER JOIN Party On Transferout.Pcode = Party.Pcode " & _
                     "Where Format(Transferout.invdate,'dd/MM/yyyy') = '" & DtTs1 & "' " & _
                     "Order By Transferout.Invdate,Len(Transferout.Invno),Transferout.Invno"
                    End If
                ElseIf P_RTYPE = 3 Then 'both
                    If pmsUseFastMode Then
                        ' Type 3 combines both sources. Src is 1 for sale rows and 2 for transfer
                        ' rows, and it later chooses which detail sums go into the group cells.
                        ' The result is sorted by Type, then by the selected LInv length column,
                        ' then by Invno, so sales and transfers are interleaved rather than kept
                        ' in separate blocks.
                        sstr = "Select " & cInvPrefix & " + Sale.Invno As Invno1,Sale.Invno As Invno,Len(Sale.Invno) As LInv,Sale.Type As Type,Sale.InvoiceType As InvType,1 As Src, " & _
                                                             "Party.Pname As Party,Party.City As City," & _
                                                             "Sale.Cashdiscount As CSDisc , Sale.Otheradj As Adj , " & _
                                                             "Sale.Roundedoff As Rounded,Sale.Gross As Gross,Sale.Remarks As Remarks " & _
                                                             "From Sale INNER JOIN Party On Sale.Pcode = Party.Pcode " & _
                                                             "Where Sale.invdate between #" & Format$(SK_ParseDayText(DtTs1), "MM\/dd\/yyyy") & "# And #" & Format$(SK_ParseDayText(DtTs1), "MM\/dd\/yyyy") & "# " & _
                                                             "Union Select " & cInvPrefixTo & " + Transferout.Invno As Invno1,Transferout.Invno As Invno,Len(Transferout.Invno) As LInv,Transferout.Type As Type,Transferout.InvoiceType As InvType,2 As Src, " & _
                                                             "Party.Pname As Party,Party.City As City,Transferout.Cashdiscount As CSDisc , Transferout.Otheradj As Adj , " & _
                                                             "Transferout.Roundedoff As Rounded,Transferout.Gross As Gross,Transferout.Remarks As Remarks " & _
                                                             "From Transferout INNER JOIN Party On Transferout.Pcode = Party.Pcode " & _
                                                             "Where Transferout.invdate between #" & Format$(SK_ParseDayText(DtTs1), "MM\/dd\/yyyy") & "# And #" & Format$(SK_ParseDayText(DtTs1), "MM\/dd\/yyyy") & "# " & _
                                                             "Order By Type,Linv,Invno"
                    Else
                        ' The Src column keeps a sale row and a transfer row apart even when every
                        ' other selected column matches.
                        sstr = "Select " & cInvPrefix & " + Sale.Invno As Invno1,Sale.Invno As Invno,Len(Sale.Invno) As LInv,Sale.Type As Type,Sale.InvoiceType As InvType,1 As Src, " & _
                                     "Party.Pname As Party,Party.City As City," & _
                                     "Sale.Cashdiscount As CSDisc , Sale.Otheradj As Adj , " & _
                                     "Sale.Roundedoff As Rounded,Sale.Gross As Gross,Sale.Remarks As Remarks " & _
                                     "From Sale INNER JOIN Party On Sale.Pcode = Party.Pcode " & _
                                     "Where Format(Sale.invdate,'dd/MM/yyyy') = '" & DtTs1 & "' Union Select " & cInvPrefixTo & " + Transferout.Invno As Invno1,Transferout.Invno As Invno,Len(Transferout.Invno) As LInv,Transferout.Type As Type,Transferout.InvoiceType As InvType,2 As Src, " & _
                                     "Party.Pname As Party,Party.City As City,Transferout.Cashdiscount As CSDisc , Transferout.Otheradj As Adj , " & _
                                     "Transferout.Roundedoff As Rounded,Transferout.Gross As Gross,Transferout.Remarks As Remarks " & _
                                     "From Transferout INNER JOIN Party On Transferout.Pcode = Party.Pcode " & _
                                     "Where Format(Transferout.invdate,'dd/MM/yyyy') = '" & DtTs1 & "'" & _
                                 "Order By Type,Linv,Invno"
                    End If
                End If
                ' rs2 is recreated for every day and opened with a static cursor so that
                ' RecordCount below is reliable.
                rs2 = Nothing : rs2 = New ADODB.Recordset
                rs2.Open(sstr, cnSql, 3)
                Dim lcnt As Integer
                lcnt = rs2.RecordCount
                If lcnt > 0 Then
                    ' A day counts toward iTotalBn only if it returned at least one invoice.
                    iTotalBn = Val(iTotalBn) + 1
                    Do While Not rs2.EOF
                        If pmsUseFastMode = False And JK_Modprogress.JK_ReSetProgressbar(("SalesMan Group Wise Report "), "Preparing...") Then
                            If pmsUseFastMode Then .MSHFlexGrid1.Redraw = True
                            JK_Modprogress.JK_CloseProgressbar()
                            cnSql.Close()
                            Exit Sub
                        End If
                        ' The first invoice of the day adds a date heading row with a yellow first
                        ' cell. Setting cline keeps later invoices of the same day from adding
                        ' another heading.
                        If cline = 0 Then
                            iDay = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = iDay + 1
                            .MSHFlexGrid1.set_TextMatrix(iDay, 0, "DATE : " & Format$(SK_ParseDayText(DtTs1), "dd/MM/yy"))
                            .MSHFlexGrid1.Row = iDay : .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellBackColor = Color.Yellow
                            cline = 5
                        End If
                        ' Each invoice gets its own new row, just below the heading or the
                        ' previous invoice.
                        iDay = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = iDay + 1
                        ' The invoice's type and plain number are kept as text. Both are part of
                        ' the detail lookup, whether by dictionary key or by query filter.
                        If rs2.Fields("Type").Value <> "" Then
                            cInvType = rs2.Fields("Type").Value
                        Else
                            cInvType = ""
                        End If
                        If rs2.Fields("Invno").Value <> "" Then
                            cSqInvno = rs2.Fields("Invno").Value
                        Else
                            cSqInvno = ""
                        End If
                        ' Column 0 gets the prefixed number, column 1 the party, and column 2 the
                        ' city when it is not empty.
                        .MSHFlexGrid1.set_TextMatrix(iDay, 0, rs2.Fields("Invno1").Value)
                        .MSHFlexGrid1.set_TextMatrix(iDay, 1, rs2.Fields("Party").Value)
                        If rs2.Fields("City").Value <> "" Then
                            .MSHFlexGrid1.set_TextMatrix(iDay, 2, rs2.Fields("City").Value)
                        End If

                        ' InvType 1 shows CASH and 2 shows CREDIT. Any other value leaves the INV
                        ' TYPE cell blank.
                        If rs2.Fields("Invtype").Value = 1 Then
                            .MSHFlexGrid1.set_TextMatrix(iDay, 3, "CASH")
                        End If
                        If rs2.Fields("Invtype").Value = 2 Then
                            .MSHFlexGrid1.set_TextMatrix(iDay, 3, "CREDIT")
                        End If
                        '-------added for display
                        cGrpCols = 4  'bcos we fill in INVNO in col0 and PARTY in COL1 and so on
                        ' The per-row quantity and net totals start from zero for each invoice.
                        bTotalln = 0 : cGrandNetperRec = 0
                        ' Walks the groups in cGrp order, which is the order in which their
                        ' columns were created, so each pass writes into the next column pair.
                        For cGrpCtr = LBound(cGrp) To UBound(cGrp) Step 1
                            If pmsUseFastMode = False And JK_Modprogress.JK_ReSetProgressbar(("SalesMan Group Wise Report "), "Preparing...") Then
                                If pmsUseFastMode Then .MSHFlexGrid1.Redraw = True
                                JK_Modprogress.JK_CloseProgressbar()
                                cnSql.Close()
                                Exit Sub
                            End If
                            If P_RTYPE = 1 Then 'sale
                                If pmsUseFastMode Then
                                    ' A missing key means this invoice has no detail line in this
                                    ' group, so the cells show zero quantity and 0.00.
                                    pmsKeynewrptsearchdict = cSqInvno & VB.Chr(30) & cInvType & VB.Chr(30) & CStr(cGrp(cGrpCtr))
                                    If pmsVNCRD.Exists(pmsKeynewrptsearchdict) Then
                                        pmsValnewrptsearchdict = pmsVNCRD(pmsKeynewrptsearchdict)
                                        cQty = pmsValnewrptsearchdict(0)
                                        cGrpAmt = pmsValnewrptsearchdict(1)
                                        cGrpCD = pmsValnewrptsearchdict(2)
                                    Else
                                        cQty = 0 : cGrpAmt = 0 : cGrpCD = 0
                                    End If
                                    ' The net is the amount minus the discount. For example, 3
                                    ' units at rate 50 with a discount of 10 give amount 150 and a
                                    ' net of 140.00.
                                    cGrpNet = Val(cGrpAmt) - Val(cGrpCD)
                                Else
                                    ' Normal mode runs one query per invoice per group, matched on
                                    ' group name, invoice number and type, with single quotes
                                    ' doubled in each value. When no lines match, the sums come
                                    ' back Null, and the checks below turn them into zero.
                                    rs1.Open("Select Sum(Saledetail.quantity) As Qty , Sum(Saledetail.quantity * Saledetail.Rate) As Amount,Sum(Saledetail.discount) As discount From Sale,Saledetail,Product " & _
                                        "Where Sale.Invno = Saledetail.Invno And " & _
                                        "Saledetail.Pno1 = Product.Pno1 And Product.Groupname = '" & Replace(cGrp(cGrpCtr) & "", "'", "''") & "' And Sale.Invno = '" & Replace(cSqInvno, "'", "''") & "' And Sale.Type = '" & Replace(cInvType, "'", "''") & "'")

                                    If rs1.Fields("Qty").Value.ToString <> "" Then
                                        cQty = rs1.Fields("Qty").Value
                                    Else
                                        cQty = 0
                                    End If
                                    If rs1.Fields("Amount").Value.ToString <> "" Then
                                        cGrpAmt = rs1.Fields("Amount").Value
                                    Else
                                        cGrpAmt = 0
                                    End If
                                    If rs1.Fields("discount").Value.ToString <> "" Then
                                        cGrpCD = rs1.Fields("discount").Value
                                    Else
                                        cGrpCD = 0
                                    End If
                                    cGrpNet = Val(cGrpAmt) - Val(cGrpCD)
                                    ' Closing here lets the next group's pass reopen rs1.
                                    rs1.Close()
                                End If
                            ElseIf P_RTYPE = 2 Then 'transferout
                                If pmsUseFastMode Then
                                    ' Same lookup as for sales, but against the transfer
                                    ' dictionary.
                                    pmsKeynewrptsearchdict = cSqInvno & VB.Chr(30) & cInvType & VB.Chr(30) & CStr(cGrp(cGrpCtr))
                                    If pmsVNSRD.Exists(pmsKeynewrptsearchdict) Then
                                        pmsValnewrptsearchdict = pmsVNSRD(pmsKeynewrptsearchdict)
                                        cQty = pmsValnewrptsearchdict(0)
                                        cGrpAmt = pmsValnewrptsearchdict(1)
                                        cGrpCD = pmsValnewrptsearchdict(2)
                                    Else
                                        cQty = 0 : cGrpAmt = 0 : cGrpCD = 0
                                    End If
                                    cGrpNet = Val(cGrpAmt) - Val(cGrpCD)
                                Else
                                    ' Transfer-out version of the per-group detail query. Empty
                                    ' sums are again turned into zero.
                                    rs1.Open("Select Sum(Transferoutdetail.quantity) As Qty , Sum(Transferoutdetail.quantity * Transferoutdetail.Rate) As Amount,Sum(Transferoutdetail.discount) As discount From Transferout,Transferoutdetail,Product " & _
                                             "Where Transferout.Invno = Transferoutdetail.Invno And " & _
                                             "Transferoutdetail.Pno1 = Product.Pno1 And Product.Groupname = '" & Replace(cGrp(cGrpCtr) & "", "'", "''") & "' And Transferout.Invno = '" & Replace(cSqInvno, "'", "''") & "' And Transferout.Type = '" & Replace(cInvType, "'", "''") & "'")

                                    If rs1.Fields("Qty").Value.ToString <> "" Then
                                        cQty = rs1.Fields("Qty").Value
                                    Else
                                        cQty = 0
                                    End If
                                    If rs1.Fields("Amount").Value.ToString <> "" Then
                                        cGrpAmt = rs1.Fields("Amount").Value
                                    Else
                                        cGrpAmt = 0
                                    End If
                                    If rs1.Fields("discount").Value.ToString <> "" Then
                                        cGrpCD = rs1.Fields("discount").Value
                                    Else
                                        cGrpCD = 0
                                    End If
                                    cGrpNet = Val(cGrpAmt) - Val(cGrpCD)
                                    ' rs1 is closed so the next group's pass can reopen it.
                                    rs1.Close()
                                End If
                            ElseIf P_RTYPE = 3 Then ''both

                                'ADD TO BOTH SEPERATE AND PICK BY SOURCE

                                If pmsUseFastMode Then
                                    ' The same key is looked up on both sides because the row's
                                    ' Src, and not the key, decides which side's figures appear.
                                    pmsKeynewrptsearchdict = cSqInvno & VB.Chr(30) & cInvType & VB.Chr(30) & CStr(cGrp(cGrpCtr))
                                    If pmsVNCRD.Exists(pmsKeynewrptsearchdict) Then
                                        pmsValnewrptsearchdict = pmsVNCRD(pmsKeynewrptsearchdict)
                                        cSQty = pmsValnewrptsearchdict(0)
                                        cSGrpAmt = pmsValnewrptsearchdict(1)
                                        cSGrpCD = pmsValnewrptsearchdict(2)
                                    Else
                                        cSQty = 0 : cSGrpAmt = 0 : cSGrpCD = 0
                                    End If
                                    cSGrpNet = Val(cSGrpAmt) - Val(cSGrpCD)
                                    ' A missing transfer entry gives zeros, like a missing sale
                                    ' entry.
                                    If pmsVNSRD.Exists(pmsKeynewrptsearchdict) Then
                                        pmsValnewrptsearchdict = pmsVNSRD(pmsKeynewrptsearchdict)
                                        cTQty = pmsValnewrptsearchdict(0)
                                        cTGrpAmt = pmsValnewrptsearchdict(1)
                                        cTGrpCD = pmsValnewrptsearchdict(2)
                                    Else
                                        cTQty = 0 : cTGrpAmt = 0 : cTGrpCD = 0
                                    End If
                                    cTGrpNet = Val(cTGrpAmt) - Val(cTGrpCD)
                                Else
                                    'case for sale ok
                                    rs1.Open("Select Sum(Saledetail.quantity) As Qty , Sum(Saledetail.quantity * Saledetail.Rate) As Amount,Sum(Saledetail.discount) As discount From Sale,Saledetail,Product " & _
                                        "Where Sale.Invno = Saledetail.Invno And " & _
                                        "Saledetail.Pno1 = Product.Pno1 And Product.Groupname = '" & Replace(cGrp(cGrpCtr) & "", "'", "''") & "' And Sale.Invno = '" & Replace(cSqInvno, "'", "''") & "' And Sale.Type = '" & Replace(cInvType, "'", "''") & "'")

                                    ' A Null sale sum from a group with no matching lines becomes
                                    ' zero here, as in types 1 and 2.
                                    If rs1.Fields("Qty").Value.ToString <> "" Then
                                        cSQty = rs1.Fields("Qty").Value
                                    Else
                                        cSQty = 0
                                    End If
                                    If rs1.Fields("Amount").Value.ToString <> "" Then
                                        cSGrpAmt = rs1.Fields("Amount").Value
                                    Else
                                        cSGrpAmt = 0
                                    End If
                                    If rs1.Fields("discount").Value.ToString <> "" Then
                                        cSGrpCD = rs1.Fields("discount").Value
                                    Else
                                        cSGrpCD = 0
                                    End If
                                    cSGrpNet = Val(cSGrpAmt) - Val(cSGrpCD)
                                    ' Type 3 in normal mode runs both the sale and the transfer
                                    ' query for every group of every row. Closing here lets the
                                    ' transfer query reuse rs1.
                                    rs1.Close()

                                    'case for transferout ok
                                    rs1.Open("Select Sum(Transferoutdetail.quantity) As Qty , Sum(Transferoutdetail.quantity * Transferoutdetail.Rate) As Amount,Sum(Transferoutdetail.discount) As discount From Transferout,Transferoutdetail,Product " & _
                                             "Where Transferout.Invno = Transferoutdetail.Invno And " & _
                                             "Transferoutdetail.Pno1 = Product.Pno1 And Product.Groupname = '" & Replace(cGrp(cGrpCtr) & "", "'", "''") & "' And Transferout.Invno = '" & Replace(cSqInvno, "'", "''") & "' And Transferout.Type = '" & Replace(cInvType, "'", "''") & "'")
                                    If rs1.Fields("Qty").Value.ToString <> "" Then
                                        cTQty = rs1.Fields("Qty").Value
                                    Else
                                        cTQty = 0
                                    End If
                                    If rs1.Fields("Amount").Value.ToString <> "" Then
                                        cTGrpAmt = rs1.Fields("Amount").Value
                                    Else
                                        cTGrpAmt = 0
                                    End If
                                    If rs1.Fields("discount").Value.ToString <> "" Then
                                        cTGrpCD = rs1.Fields("discount").Value
                                    Else
                                        cTGrpCD = 0
                                    End If
                                    cTGrpNet = Val(cTGrpAmt) - Val(cTGrpCD)
                                    rs1.Close()

                                End If

                                ' In type 3, each group cell takes the detail sums from the
                                ' source of this row, sale or transfer.
                                cQty = If(Val(rs2.Fields("Src").Value) = 1, Val(cSQty), Val(cTQty))
                                ' Only the quantity and the net are chosen by Src. A row with Src
                                ' 2 shows cTQty and cTGrpNet, whatever the sale side held.
                                cGrpNet = If(Val(rs2.Fields("Src").Value) = 1, Val(cSGrpNet), Val(cTGrpNet))

                            End If
                            ' The quantity is written as it comes and the net with two decimals.
                            ' Both also go into the day arrays, the run arrays and this row's
                            ' totals.
                            .MSHFlexGrid1.set_TextMatrix(iDay, cGrpCols, cQty)
                            cGrpTotal(cGrpCtr) = Val(cGrpTotal(cGrpCtr)) + Val(cQty)
                            cGrpTotal2(cGrpCtr) = Val(cGrpTotal2(cGrpCtr)) + Val(cQty)
                            bTotalln = Val(bTotalln) + Val(cQty)
                            .MSHFlexGrid1.set_TextMatrix(iDay, cGrpCols + 1, Format$(Val(cGrpNet), "########0.00"))
                            cGroupBillTotal(cGrpCtr) = Val(cGroupBillTotal(cGrpCtr)) + Val(cGrpNet)
                            cGrpNetBillTotal(cGrpCtr) = Val(cGrpNetBillTotal(cGrpCtr)) + Val(cGrpNet)
                            cGrandNetperRec = Val(cGrandNetperRec) + Val(cGrpNet)
                            ' Moves to the next group's pair. After the last group this leaves
                            ' cGrpCols on the TOTAL(Q) column.
                            cGrpCols = cGrpCols + 2
                        Next
                        ' The row's totals across all groups. For example, group quantities 3 and
                        ' 2 with nets 140 and 60 give TOTAL(Q) 5 and AMT 200.00.
                        .MSHFlexGrid1.set_TextMatrix(iDay, cGrpCols, bTotalln)
                        .MSHFlexGrid1.set_TextMatrix(iDay, cGrpCols + 1, Format$(Val(cGrandNetperRec), "########0.00"))
                        ' The invoice-level figures are written with two decimals. Each is then
                        ' summed by reading the cell text back with Val, into a day total and a
                        ' run total, so a cash discount of 12.346 is written as 12.35 and added as
                        ' 12.35.
                        .MSHFlexGrid1.set_TextMatrix(iDay, cGrpCols + 2, Format$(rs2.Fields("CSDisc").Value, "########0.00"))
                        cGrandTotCD = Val(cGrandTotCD) + Val(.MSHFlexGrid1.get_TextMatrix(iDay, cGrpCols + 2))
                        cCsDis = Val(cCsDis) + Val(.MSHFlexGrid1.get_TextMatrix(iDay, cGrpCols + 2))
                        ' Other adjustment follows the same write-then-read-back pattern into its
                        ' day and run totals.
                        .MSHFlexGrid1.set_TextMatrix(iDay, cGrpCols + 3, Format$(rs2.Fields("Adj").Value, "########0.00"))
                        cGrandTotOA = Val(cGrandTotOA) + Val(.MSHFlexGrid1.get_TextMatrix(iDay, cGrpCols + 3))
                        cOthAdj = Val(cOthAdj) + Val(.MSHFlexGrid1.get_TextMatrix(iDay, cGrpCols + 3))
                        ' The rounding amount follows the same pattern.
                        .MSHFlexGrid1.set_TextMatrix(iDay, cGrpCols + 4, Format$(rs2.Fields("Rounded").Value, "########0.00"))
                        cGrandTotRO = Val(cGrandTotRO) + Val(.MSHFlexGrid1.get_TextMatrix(iDay, cGrpCols + 4))
                        cRound = Val(cRound) + Val(.MSHFlexGrid1.get_TextMatrix(iDay, cGrpCols + 4))
                        ' Gross follows the same pattern. It is the last figure summed for the
                        ' row.
                        .MSHFlexGrid1.set_TextMatrix(iDay, cGrpCols + 5, Format$(rs2.Fields("Gross").Value, "########0.00"))
                        cGrandGross = Val(cGrandGross) + Val(.MSHFlexGrid1.get_TextMatrix(iDay, cGrpCols + 5))
                        cGross = Val(cGross) + Val(.MSHFlexGrid1.get_TextMatrix(iDay, cGrpCols + 5))
                        ' The remarks text is copied as it is, into the last column.
                        .MSHFlexGrid1.set_TextMatrix(iDay, cGrpCols + 6, rs2.Fields("remarks").Value)
                        bTotalSaleBill = Val(bTotalSaleBill) + 1
                        rs2.MoveNext()
                    Loop

                    ' A day with a single invoice gets no TOTAL row, because that invoice's row
                    ' already shows the same figures.
                    If Val(bTotalSaleBill) > 1 Then
                        If pmsUseFastMode = False AndAlso JK_Modprogress.JK_ReSetProgressbar(("SalesMan Group Wise Report "), "Preparing...") Then
                            If pmsUseFastMode Then .MSHFlexGrid1.Redraw = True
                            JK_Modprogress.JK_CloseProgressbar()
                            cnSql.Close()
                            Exit Sub
                        End If
                        iDay = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = iDay + 1
                        .MSHFlexGrid1.row = iDay : .MSHFlexGrid1.col = 0
                        .MSHFlexGrid1.cellfontbold = True
                        ' The label carries that day's invoice count, for example "TOTAL : 3".
                        .MSHFlexGrid1.set_TextMatrix(iDay, 0, "TOTAL : " & CStr(bTotalSaleBill))
                        cGrpCols = 4
                        bTotalln = 0
                        cGrandNetperRec = 0
                        ' Group cells come from the day arrays. The row totals are rebuilt by
                        ' reading each written cell back, so they match what the grid shows.
                        For cGrpCtr = LBound(cGrp) To UBound(cGrp) Step 1
                            .MSHFlexGrid1.set_TextMatrix(iDay, cGrpCols, cGrpTotal(cGrpCtr))
                            bTotalln = Val(bTotalln) + Val(.MSHFlexGrid1.get_TextMatrix(iDay, cGrpCols))
                            .MSHFlexGrid1.row = iDay : .MSHFlexGrid1.col = cGrpCols + 1
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(iDay, cGrpCols + 1, Format$(Val(cGroupBillTotal(cGrpCtr)), "########0.00"))
                            cGrandNetperRec = Val(cGrandNetperRec) + Val(.MSHFlexGrid1.get_TextMatrix(iDay, cGrpCols + 1))
                            cGrpCols = cGrpCols + 2
                        Next

                        ' The total and invoice-level cells of the TOTAL row are made bold one by
                        ' one, because setting the font to bold applies only to the current cell.
                        .MSHFlexGrid1.row = iDay : .MSHFlexGrid1.col = cGrpCols
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(iDay, cGrpCols, bTotalln)
                        .MSHFlexGrid1.row = iDay : .MSHFlexGrid1.col = cGrpCols + 1
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(iDay, cGrpCols + 1, Format$(Val(cGrandNetperRec), "########0.00"))
                        .MSHFlexGrid1.row = iDay : .MSHFlexGrid1.col = cGrpCols + 2
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(iDay, cGrpCols + 2, Format$(Val(cGrandTotCD), "########0.00"))
                        .MSHFlexGrid1.row = iDay : .MSHFlexGrid1.col = cGrpCols + 3
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(iDay, cGrpCols + 3, Format$(Val(cGrandTotOA), "########0.00"))
                        .MSHFlexGrid1.row = iDay : .MSHFlexGrid1.col = cGrpCols + 4
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(iDay, cGrpCols + 4, Format$(Val(cGrandTotRO), "########0.00"))
                        .MSHFlexGrid1.row = iDay : .MSHFlexGrid1.col = cGrpCols + 5
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(iDay, cGrpCols + 5, Format$(Val(cGrandGross), "########0.00"))
                    End If
                    ' A blank row follows every day that had invoices. Days without invoices add
                    ' no rows.
                    iDay = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = iDay + 1
                End If
                ' The day's recordset is closed before the loop moves on to the next day.
                If IsNothing(rs2) = False Then
                    If rs2.State = 1 Then rs2.Close()
                    rs2 = Nothing
                End If
                ' The next day is stored back as dd/MM/yyyy text, the same form the queries and
                ' the loop test read.
                DtTs1 = Format$(DateAdd("d", 1, SK_ParseDayText(DtTs1)), "dd/MM/yyyy")
            Loop
            ' G TOTAL appears only when invoices were found on more than one day. It uses the
            ' run-wide arrays cGrpTotal2 and cGrpNetBillTotal and the run-wide scalars, none of
            ' which are reset per day.
            If Val(iTotalBn) > 1 Then
                If pmsUseFastMode = False AndAlso JK_Modprogress.JK_ReSetProgressbar(("SalesMan Group Wise Report "), "Preparing...") Then
                    If pmsUseFastMode Then .MSHFlexGrid1.Redraw = True
                    JK_Modprogress.JK_CloseProgressbar()
                    cnSql.Close()
                    Exit Sub
                End If
                iDay = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = iDay + 1
                ' The grand total row has a yellow label cell, like the day heading rows.
                .MSHFlexGrid1.set_TextMatrix(iDay, 0, "G TOTAL : ")
                .MSHFlexGrid1.Row = iDay : .MSHFlexGrid1.Col = 0
                .MSHFlexGrid1.CellBackColor = Color.Yellow
                cGrpCols = 4
                bTotalln = 0
                cGrandNetperRec = 0

                ' Same column walk as the day TOTAL row, but reading the run-wide arrays. The row
                ' totals are again rebuilt from the cell text.
                For cGrpCtr = LBound(cGrp) To UBound(cGrp) Step 1
                    .MSHFlexGrid1.Row = iDay : .MSHFlexGrid1.Col = cGrpCols
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(iDay, cGrpCols, cGrpTotal2(cGrpCtr))
                    bTotalln = Val(bTotalln) + Val(.MSHFlexGrid1.get_TextMatrix(iDay, cGrpCols))
                    .MSHFlexGrid1.Row = iDay : .MSHFlexGrid1.Col = cGrpCols + 1
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(iDay, cGrpCols + 1, Format$(Val(cGrpNetBillTotal(cGrpCtr)), "########0.00"))
                    cGrandNetperRec = Val(cGrandNetperRec) + Val(.MSHFlexGrid1.get_TextMatrix(iDay, cGrpCols + 1))
                    cGrpCols = cGrpCols + 2
                Next

                .MSHFlexGrid1.Row = iDay : .MSHFlexGrid1.Col = cGrpCols
                .MSHFlexGrid1.CellBackColor = Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(iDay, cGrpCols, bTotalln)
                .MSHFlexGrid1.Row = iDay : .MSHFlexGrid1.Col = cGrpCols + 1
                .MSHFlexGrid1.CellBackColor = Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(iDay, cGrpCols + 1, Format$(Val(cGrandNetperRec), "########0.00"))

                .MSHFlexGrid1.Row = iDay : .MSHFlexGrid1.Col = cGrpCols + 1
                .MSHFlexGrid1.CellBackColor = Color.Yellow
                ' Cash discount, other adjustment, rounding and gross are taken from the run-wide
                ' scalars filled at each invoice row.
                .MSHFlexGrid1.set_TextMatrix(iDay, cGrpCols + 2, Format$(Val(cCsDis), "########0.00"))

                .MSHFlexGrid1.Row = iDay : .MSHFlexGrid1.Col = cGrpCols + 2
                .MSHFlexGrid1.CellBackColor = Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(iDay, cGrpCols + 3, Format$(Val(cOthAdj), "########0.00"))

                .MSHFlexGrid1.Row = iDay : .MSHFlexGrid1.Col = cGrpCols + 3
                .MSHFlexGrid1.CellBackColor = Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(iDay, cGrpCols + 4, Format$(Val(cRound), "########0.00"))

                .MSHFlexGrid1.Row = iDay : .MSHFlexGrid1.Col = cGrpCols + 4
                .MSHFlexGrid1.CellBackColor = Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(iDay, cGrpCols + 5, Format$(Val(cGross), "########0.00"))

                .MSHFlexGrid1.Row = iDay : .MSHFlexGrid1.Col = cGrpCols + 5
                .MSHFlexGrid1.CellBackColor = Color.Yellow
            End If
            ' A trailing blank row is added. Only the header row stays fixed, and the current cell
            ' is moved to the first cell below it.
            iDay = .MSHFlexGrid1.Rows
            .MSHFlexGrid1.Rows = iDay + 1
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1 : .MSHFlexGrid1.Col = 0
            If pmsUseFastMode Then .MSHFlexGrid1.Redraw = True

            ' The report is built in either case. letterformat only decides whether the form is
            ' shown or hidden afterwards.
            If letterformat = 0 Then myform.Show() Else myform.Hide()
            ' Logs the form caption and at most the first 200 characters of the heading, together
            ' with the connection string and the operator.
            WriteUserlog(.Text(), Mid(CStr(.Label3.Text()), 1, 200), constring, LoginOperator)
            If pmsUseFastMode = False Then
                JK_Modprogress.JK_CloseProgressbar()
            End If
            ' This is the normal exit. The progress bar was closed just above, and here the shared
            ' connection is closed.
            cnSql.Close()
            rs1 = Nothing : rs2 = Nothing
            ' Asks the .NET runtime for a collection now, after the recordset references have been
            ' dropped.
            System.GC.Collect()
        End With
    End Sub

    ''' <summary>
    ''' Turns the dd/MM/yyyy day text back into a Date. The slash in the pattern stands for the
    ''' current culture's date separator, as it does in the Format$ calls that write the text, so
    ''' both sides agree under the same culture. Text that does not fit the pattern makes ParseExact
    ''' throw a FormatException.
    ''' </summary>
    Private Shared Function SK_ParseDayText(ByVal dayText As String) As Date
        Return Date.ParseExact(dayText, "dd/MM/yyyy", System.Globalization.CultureInfo.CurrentCulture)
    End Function
End Class
