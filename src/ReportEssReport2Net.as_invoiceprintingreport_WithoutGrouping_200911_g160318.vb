' Builds and shows a grid report that lists transactions from one or more transaction types within
' the report date range, filtered by whether they have been printed. The caller's form supplies
' the grid, a title label and its own caption. The comma-separated type list is turned into one
' SELECT per recognised type, and the SELECTs are joined with UNION into a single query. An outer
' query renames the columns, formats the amounts and sorts the rows, and the result is bound to
' the grid. A yellow total row is then appended, and the form is shown.
Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' myform is late-bound and must expose MSHFlexGrid1, Label3, Text and Show. rptType picks the
    ''' print filter: 0 for printed, 1 for not printed, 2 for all. FromTbl holds type names such as
    ''' "SALE,TOUT", and each name must match a branch below exactly apart from letter case. The
    ''' date range comes from ReportFromDate and EndDate, not from parameters.
    ''' </summary>
    Sub as_invoiceprintingreport_WithoutGrouping_200911_g160318(ByVal myform As Object, ByVal constring As String, ByVal rptType As Integer, ByVal FromTbl As String)
        ' Any failing statement is skipped and execution carries on with the next one. A failed
        ' connection or query therefore still reaches the grid setup and Show, but with an empty
        ' or partial grid and no error raised.
        On Error Resume Next
        ' A fresh connection is opened for each call and closed on both exit paths below, so the
        ' caller must not expect it to stay open.
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        ' The grid is cleared through the late-bound form first, so no row or column from a
        ' previous report survives into this one.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.Cols = 0

        With myform
            With .MSHFlexGrid1
                ' FixedRows is dropped to 0 before Rows is set to 0, because a grid cannot hold
                ' fewer rows than it has fixed rows.
                .FixedRows = 0
                .Rows = 0
                .FixedCols = 0
                ' There are five columns, matching the five aliased columns of the outer query:
                ' NO, DATE, PARTY NAME, GROSS and PRINTED.
                .Cols = 5

                'SET WIDTH
                .Rows = .Rows + 2
                ' Two rows are added, and the captions go into row Rows-2, which is row 0 here, so
                ' the header row is filled before any data arrives.
                .TextMatrix(.Rows - 2, 0) = "NO"
                .ColWidth(0) = 2000
                ' In the grid's alignment constants, 1 is left-centred and 7 is right-centred, so
                ' the text columns sit left and the two numeric columns sit right.
                .ColAlignmentHeader(0) = 1 : .ColAlignment(0) = 1

                .TextMatrix(.Rows - 2, 1) = "DATE"
                .ColWidth(1) = 2500
                .ColAlignmentHeader(1) = 1 : .ColAlignment(1) = 1

                .TextMatrix(.Rows - 2, 2) = "PARTY NAME"
                .ColWidth(2) = 2500
                .ColAlignmentHeader(2) = 1 : .ColAlignment(2) = 1

                .TextMatrix(.Rows - 2, 3) = "GROSS"
                .ColWidth(3) = 1500
                .ColAlignmentHeader(3) = 7 : .ColAlignment(3) = 7

                .TextMatrix(.Rows - 2, 4) = "PRINTED"
                .ColWidth(4) = 1000
                .ColAlignmentHeader(4) = 7 : .ColAlignment(4) = 7

                ' With one fixed row, row 0 stays as the header while the body scrolls.
                .FixedRows = 1

                Dim strline() As String
                ' Split on "," with no trimming, so "SALE, TOUT" gives " TOUT", which matches no
                ' branch and is silently dropped. An empty FromTbl gives a single empty element,
                ' which also matches nothing.
                strline = Split(FromTbl, ",")

                Dim i As Integer
                Dim w1 As String
                ' w1 is pasted verbatim after each SELECT's date test. Any rptType other than 0, 1
                ' or 2 leaves w1 as Nothing, which concatenates as an empty string, so every row
                ' is listed, but no title is set further down.
                If rptType = 0 Then
                    ' A printcopy above zero counts as printed, so a null printcopy is excluded by
                    ' this test.
                    w1 = " and a.printcopy>0 "
                ElseIf rptType = 1 Then
                    ' Not printed covers both 0 and null, matching the outer query's IIF that
                    ' shows null as 0.
                    w1 = " and (a.printcopy=0 or a.printcopy is null) "
                ElseIf rptType = 2 Then
                    w1 = ""
                End If


                Dim rs As New ADODB.Recordset

                ' Each entry has the form "display name:code". The whole list is handed to
                ' AS_GetTypeOfTheTable_200911 together with the type name for every selected type.
                Dim TList As String = "SALE:SALE,TOUT:TOUT,PACKING SLIP:SP,PURCHASE:PURCHASE,TIN:TIN,SAMPLE:SAMPLE,CREDIT NOTE:CDT,DEBIT NOTE:DBT,MONEY RECEIPT:MONEY RECEIPT,VOUCHER:VOUCHER,JOURNAL:JOURNAL,MULTI VOUCHER:MULTI VOUCHER,PURCHASE CHALLAN:CHLN,REPLACEMENT IN:RPLIN,REPLACEMENT OUT:RPLOUT,QUOTATION:QUOT,PURCHASE ORDER:PORD,SALE ORDER:SORD,BREAKAGE:BREAKAGE,SHORTAGE:SHORTAGE,SURPLUS:SURPLUS,HOLD:HOLD,RELEASE:RELEASE"
                Dim tstr() As String = Split(TList, ",")
                Dim wstr As String : wstr = ""
                Dim sl As String

                ' Each selected name adds at most one SELECT to wstr. The first found starts the
                ' string and each later one is prefixed with " union ", so the order of names in
                ' FromTbl has no effect on the output order.
                For i = LBound(strline) To UBound(strline)
                    sl = ""
                    ' The lookup result is wrapped as a quoted literal ending in "-", for example
                    ' 'X-'. Concatenating that literal with the document number gives the NO
                    ' column, such as X-123.
                    sl = "'" & AS_GetTypeOfTheTable_200911(constring, strline(i), TList) & "-'"
                    sl = Trim(sl)
                    Dim TranType As String : TranType = ""
                    ' TranType adds a Type column holding the raw name as typed, so every branch
                    ' yields the same column list for the UNION.
                    TranType = "'" & strline(i) & "' as Type,"
                    ' Each branch tags its rows with a fixed nos number, 1 to 23, and the outer
                    ' ORDER BY sorts on it. The type blocks therefore always appear in that
                    ' numbering order, not in the order of FromTbl.
                    If UCase(strline(i)) = "SALE" Then
                        Dim SeuiesLen As Integer : SeuiesLen = 0
                        ' The series length is the count of leading characters of the sale invoice
                        ' number to skip before reading its numeric part.
                        SeuiesLen = AS_GetBillSeriesLength_210911(constring, "SALE")
                        If wstr = "" Then
                            ' The ano column drives the final sort within a date. With a series
                            ' length of 2 and invno "AB123", mid starts at position 3, giving
                            ' "123" and 123. Dates are formatted as #MM/dd/yyyy# because Jet date
                            ' literals are month-first, and the escaped slashes stay literal
                            ' whatever the system date separator is. Here party is the left side
                            ' of the outer join, unlike the other branches.
                            wstr = "Select 1 as Nos, " & TranType & sl & "+trim(a.invno) as sl,val(mid(a.invno," & SeuiesLen + 1 & ",len(a.invno))) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate,b.pname,a.gross,a.printcopy from party b left outer join sale a on b.pcode=a.pcode where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & w1
                        Else
                            wstr = wstr + " union Select 1 as nos, " & TranType & sl & "+trim(a.invno) as sl,val(mid(a.invno," & SeuiesLen + 1 & ",len(a.invno))) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate,b.pname,a.gross,a.printcopy from party b left outer join sale a on b.pcode=a.pcode where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & w1
                        End If
                    ElseIf UCase(strline(i)) = "TOUT" Then
                        If wstr = "" Then
                            ' Transfer-out rows read their number straight with val(invno),
                            ' assuming no series prefix. The party join keeps rows whose pcode has
                            ' no matching party, with a null pname.
                            wstr = "SELECT 2 as nos," & TranType & sl & "+ trim(a.invno) as sl, val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (transferout a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & w1
                        Else
                            wstr = wstr + " union SELECT 2 as nos," & TranType & sl & "+ trim(a.invno) as sl, val(a.invno) as ano,format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (transferout a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & w1
                        End If
                    ElseIf UCase(strline(i)) = "PACKING SLIP" Then
                        If wstr = "" Then
                            wstr = "SELECT 3 as nos," & TranType & sl & "+ trim(a.invno) AS sl, val(a.invno) as ano,format(a.invdate,'dd/mm/yy') AS sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (pack a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & w1
                        Else
                            wstr = wstr + " union SELECT 3 as nos, " & TranType & sl & "+ trim(a.invno) AS sl, val(a.invno) as ano,format(a.invdate,'dd/mm/yy') AS sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (pack a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & w1
                        End If
                    ElseIf UCase(strline(i)) = "PURCHASE" Then
                        If wstr = "" Then
                            ' Purchases show two numbers and two dates joined by "::". The
                            ' internal sno comes first, then the supplier's invno, and the filter,
                            ' xdate and ano all use sno and sdate rather than invno and invdate.
                            wstr = "SELECT 4 as nos," & TranType & sl & "+trim(a.sno) + '::' + trim(a.invno) AS sl, val(a.sno) as ano,format(a.sdate, 'dd/MM/yy') + '::' + format(a.invdate, 'dd/MM/yy') AS sdate,a.sdate as xdate, b.pname, a.gross, a.PrintCopy FROM (purchase a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.sdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & w1
                        Else
                            wstr = wstr + " union SELECT 4 as nos," & TranType & sl & "+trim(a.sno) + '::' + trim(a.invno) AS sl, val(a.sno) as ano,format(a.sdate, 'dd/MM/yy') + '::' + format(a.invdate, 'dd/MM/yy') AS sdate,a.sdate as xdate, b.pname, a.gross, a.PrintCopy FROM (purchase a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.sdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & w1
                        End If
                    ElseIf UCase(strline(i)) = "TIN" Then
                        If wstr = "" Then
                            ' The range test uses sdate while xdate is invdate, so within this
                            ' block rows are sorted by the invoice date even though selection is
                            ' by sdate.
                            wstr = "SELECT 5 as nos," & TranType & sl & "+trim(str(a.sno) + '::' + a.invno) AS sl,val(a.sno) as ano, format(a.sdate, 'dd/MM/yy') + '::' + format(a.invdate, 'dd/MM/yy') AS sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (transferin a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.sdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & w1
                        Else
                            wstr = wstr + " union SELECT 5 as nos," & TranType & sl & "+trim(str(a.sno) + '::' + a.invno) AS sl,val(a.sno) as ano, format(a.sdate, 'dd/MM/yy') + '::' + format(a.invdate, 'dd/MM/yy') AS sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (transferin a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.sdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & w1
                        End If
                    ElseIf UCase(strline(i)) = "SAMPLE" Then
                        If wstr = "" Then
                            wstr = "SELECT 6 as nos," & TranType & sl & "+trim(a.invno) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (sample a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & w1
                        Else
                            wstr = wstr + " union SELECT 6 as nos," & TranType & sl & "+trim(a.invno) as sl, val(a.invno) as ano,format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (sample a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & w1
                        End If
                    ElseIf UCase(strline(i)) = "CREDIT NOTE" Then
                        If wstr = "" Then
                            ' Credit and debit notes use creditno and creditdate in place of invno
                            ' and invdate. The columns keep the same positions, so the UNION lines
                            ' up by position.
                            wstr = "SELECT 7 as nos," & TranType & sl & "+trim(a.creditno) as sl, val(a.creditno) as ano,format(a.creditdate,'dd/mm/yy') as sdate , a.creditdate as xdate,b.pname, a.gross, a.PrintCopy FROM (credit a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.creditdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & w1
                        Else
                            ' UNION matches columns by position, so the different alias in this
                            ' branch does not change the column the outer query reads as sdate.
                            ' The outer query takes its names from the first SELECT.
                            wstr = wstr + " union SELECT 7 as nos," & TranType & sl & "+trim(a.creditno) as sl, val(a.creditno) as ano,format(a.creditdate,'dd/mm/yy') as creditdate ,a.creditdate as xdate, b.pname, a.gross, a.PrintCopy FROM (credit a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.creditdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & w1
                        End If
                    ElseIf UCase(strline(i)) = "DEBIT NOTE" Then
                        If wstr = "" Then
                            wstr = "SELECT 8 as nos," & TranType & sl & "+trim(a.creditno) as sl, val(a.creditno) as ano,format(a.creditdate,'dd/mm/yy') as sdate , a.creditdate as xdate,b.pname, a.gross, a.PrintCopy FROM (debit a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.creditdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & w1
                        Else
                            wstr = wstr + " union SELECT 8 as nos," & TranType & sl & "+trim(a.creditno) as sl,val(a.creditno) as ano, format(a.creditdate,'dd/mm/yy') as sdate,a.creditdate as xdate, b.pname, a.gross, a.PrintCopy FROM (debit a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.creditdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & w1
                        End If
                    ElseIf UCase(strline(i)) = "PURCHASE CHALLAN" Then
                        If wstr = "" Then
                            ' Purchase challans follow the transfer-in pattern: the filter is on
                            ' sdate, the order is by invdate, and the shown number is sno::invno.
                            wstr = "SELECT 13 as nos," & TranType & sl & "+trim(str(a.sno) + '::' + a.invno) AS sl,val(a.sno) as ano, format(a.sdate, 'dd/mm/yy') + '::' + format(a.invdate, 'dd/mm/yy') AS sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (challan a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.sdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & w1
                        Else
                            wstr = wstr + " union SELECT 13 as nos," & TranType & sl & "+trim(str(a.sno) + '::' + a.invno) AS sl,val(a.sno) as ano, format(a.sdate, 'dd/mm/yy') + '::' + format(a.invdate, 'dd/mm/yy') AS sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (challan a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.sdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & w1
                        End If
                    ElseIf UCase(strline(i)) = "REPLACEMENT IN" Then
                        If wstr = "" Then
                            wstr = "SELECT 14 as nos," & TranType & sl & "+trim(str(a.creditno)) as sl,val(a.creditno) as ano, format(a.creditdate,'dd/mm/yy') as sdate, a.creditdate as xdate,b.pname, a.gross, a.PrintCopy FROM (replacein a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.creditdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & w1
                        Else
                            wstr = wstr + " union SELECT 14 as nos," & TranType & sl & "+trim(str(a.creditno)) as sl,val(a.creditno) as ano, format(a.creditdate,'dd/mm/yy') as sdate,a.creditdate as xdate, b.pname, a.gross, a.PrintCopy FROM (replacein a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.creditdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & w1
                        End If
                    ElseIf UCase(strline(i)) = "REPLACEMENT OUT" Then
                        If wstr = "" Then
                            wstr = "SELECT 15 as nos," & TranType & sl & "+trim(str(a.invno)) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (replaceout a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & w1
                        Else
                            wstr = wstr + " union SELECT 15 as nos," & TranType & sl & "+trim(str(a.invno)) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (replaceout a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & w1
                        End If
                    ElseIf UCase(strline(i)) = "QUOTATION" Then
                        If wstr = "" Then
                            wstr = "SELECT 16 as nos," & TranType & sl & "+trim(a.invno) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (quotation a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & w1
                        Else
                            wstr = wstr + " union SELECT 16 as nos," & TranType & sl & "+trim(a.invno) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (quotation a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & w1
                        End If
                    ElseIf UCase(strline(i)) = "PURCHASE ORDER" Then
                        If wstr = "" Then
                            ' Both order types keep their date in a field named date. It is
                            ' bracketed because the name clashes with a reserved word.
                            wstr = "SELECT 17 as nos," & TranType & sl & "+trim(str(a.sno)) as sl,val(a.sno) as ano, format(a.[date],'dd/mm/yy') as sdate,a.[date] as xdate, b.pname, a.gross, a.PrintCopy FROM (companyorder a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.[date] between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & w1
                        Else
                            wstr = wstr + " union SELECT 17 as nos," & TranType & sl & "+trim(str(a.sno)) as sl,val(a.sno) as ano, format(a.[date],'dd/mm/yy') as sdate,a.[date] as xdate, b.pname, a.gross, a.PrintCopy FROM (companyorder a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.[date] between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & w1
                        End If
                    ElseIf UCase(strline(i)) = "SALE ORDER" Then
                        If wstr = "" Then
                            wstr = "SELECT 18 as nos," & TranType & sl & "+trim(str(a.sno)) as sl,val(a.sno) as ano, format(a.[date],'dd/mm/yy') as sdate,a.[date] as xdate, b.pname, a.gross, a.PrintCopy FROM (orderin a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.[date] between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & w1
                        Else
                            wstr = wstr + " union SELECT 18 as nos," & TranType & sl & "+trim(str(a.sno)) as sl,val(a.sno) as ano, format(a.[date],'dd/mm/yy') as sdate,a.[date] as xdate, b.pname, a.gross, a.PrintCopy FROM (orderin a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.[date] between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & w1
                        End If
                    ElseIf UCase(strline(i)) = "BREAKAGE" Then
                        If wstr = "" Then
                            ' Breakage, shortage and surplus always show an empty party name, even
                            ' though the party join is still present.
                            wstr = "SELECT 19 as nos," & TranType & sl & "+trim(str(a.invno)) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, '' AS pname, a.gross, a.PrintCopy FROM (breakage a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & w1
                        Else
                            wstr = wstr + " union SELECT 19 as nos," & TranType & sl & "+trim(str(a.invno)) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, '' AS pname, a.gross, a.PrintCopy FROM (breakage a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & w1
                        End If
                    ElseIf UCase(strline(i)) = "SHORTAGE" Then
                        If wstr = "" Then
                            wstr = "SELECT 20 as nos," & TranType & sl & "+trim(str(a.invno)) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, '' AS pname, a.gross, a.PrintCopy FROM (shortage a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & w1
                        Else
                            wstr = wstr + " union SELECT 20 as nos," & TranType & sl & "+trim(str(a.invno)) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, '' AS pname, a.gross, a.PrintCopy FROM (shortage a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & w1
                        End If
                    ElseIf UCase(strline(i)) = "SURPLUS" Then
                        If wstr = "" Then
                            wstr = "SELECT 21 as nos," & TranType & sl & "+trim(str(a.invno)) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate, a.invdate as xdate,'' AS pname, a.gross, a.PrintCopy FROM (surplus a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & w1
                        Else
                            wstr = wstr + " union SELECT 21 as nos," & TranType & sl & "+trim(str(a.invno)) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, '' AS pname, a.gross, a.PrintCopy FROM (surplus a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & w1
                        End If
                    ElseIf UCase(strline(i)) = "HOLD" Then
                        If wstr = "" Then
                            wstr = "SELECT 22 as nos," & TranType & sl & "+trim(str(a.invno)) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (hold  a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & w1
                        Else
                            wstr = wstr + " union SELECT 22 as nos," & TranType & sl & "+trim(str(a.invno)) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (hold  a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & w1
                        End If
                    ElseIf UCase(strline(i)) = "RELEASE" Then
                        If wstr = "" Then
                            wstr = "SELECT 23 as nos," & TranType & sl & "+trim(str(a.invno)) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate, a.invdate as xdate,b.pname, a.gross, a.PrintCopy FROM (release a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & w1
                        Else
                            wstr = wstr + " union SELECT 23 as nos," & TranType & sl & "+trim(str(a.invno)) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (release a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & w1
                        End If
                    ElseIf UCase(strline(i)) = "MONEY RECEIPT" Then
                        If wstr = "" Then
                            ' A money receipt can have several detail lines, so only credit lines
                            ' are kept and gross is the credited amount. DISTINCT collapses
                            ' identical rows. Unlike the other branches, w1 follows the closing #
                            ' with no space of its own, which works because each non-empty w1
                            ' starts with a space.
                            wstr = "SELECT DISTINCT 9 as nos," & TranType & sl & "+trim(a.mno) AS sl,val(a.mno) as ano, format(a.mdate,'dd/mm/yy') as sdate,a.mdate as xdate, b.pname,c.cramount as gross, a.PrintCopy  FROM ((party b RIGHT OUTER JOIN moneydetail c ON b.pcode = c.pcode) RIGHT OUTER JOIN [money] a ON c.mno = a.mno) WHERE (c.acctype = 'Cr') and a.mdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "#" & w1
                        Else
                            wstr = wstr + " union SELECT DISTINCT 9 as nos," & TranType & sl & "+trim(a.mno) AS sl,val(a.mno) as ano, format(a.mdate,'dd/mm/yy') as sdate,a.mdate as xdate, b.pname,c.cramount as gross, a.PrintCopy  FROM ((party b RIGHT OUTER JOIN moneydetail c ON b.pcode = c.pcode) RIGHT OUTER JOIN [money] a ON c.mno = a.mno) WHERE (c.acctype = 'Cr') and a.mdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "#" & w1
                        End If
                    ElseIf UCase(strline(i)) = "VOUCHER" Then
                        If wstr = "" Then
                            ' Vouchers mirror money receipts but keep debit lines and the debited
                            ' amount.
                            wstr = "SELECT DISTINCT 10 as nos," & TranType & sl & "+trim(a.mno) as sl,val(a.mno) as ano, format(a.mdate,'dd/mm/yy') as sdate,a.mdate as xdate, b.pname, c.dramount as gross, a.PrintCopy FROM   ((party b RIGHT OUTER JOIN voucherdetail c ON b.pcode = c.pcode) RIGHT OUTER JOIN voucher a ON c.mno = a.mno) WHERE (c.acctype = 'Dr') and a.mdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "#" & w1
                        Else
                            wstr = wstr + " union SELECT DISTINCT 10 as nos," & TranType & sl & "+trim(a.mno) as sl,val(a.mno) as ano, format(a.mdate,'dd/mm/yy') as sdate,a.mdate as xdate, b.pname, c.dramount as gross, a.PrintCopy FROM   ((party b RIGHT OUTER JOIN voucherdetail c ON b.pcode = c.pcode) RIGHT OUTER JOIN voucher a ON c.mno = a.mno) WHERE (c.acctype = 'Dr') and a.mdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "#" & w1
                        End If
                    ElseIf UCase(strline(i)) = "JOURNAL" Then
                        If wstr = "" Then
                            ' Journal rows are grouped by date, party name and print count, and
                            ' first() picks a single number and debit amount from each group.
                            ' Several entries for the same party on the same day therefore show as
                            ' one row. Only parties with accounttype 1 or 2 are kept.
                            wstr = "SELECT 11 as nos," & TranType & sl & "+trim(first(a.mno)) as sl,val(first(a.mno)) as ano, format(a.mdate,'dd/mm/yy') as sdate,a.mdate as xdate, b.pname, first(c.dramount) as gross,a.PrintCopy FROM (journal a LEFT JOIN journaldetail c ON a.mno = c.mno) LEFT JOIN party b ON c.pcode = b.pcode where c.acctype='Dr' and b.accounttype in (1,2) and a.mdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & w1 & " group by a.mdate , b.pname, a.PrintCopy"
                        Else
                            wstr = wstr + " union SELECT 11 as nos," & TranType & sl & "+trim(first(a.mno)) as sl,val(first(a.mno)) as ano, format(a.mdate,'dd/mm/yy') as sdate,a.mdate as xdate, b.pname, first(c.dramount) as gross,a.PrintCopy FROM (journal a LEFT JOIN journaldetail c ON a.mno = c.mno) LEFT JOIN party b ON c.pcode = b.pcode where c.acctype='Dr' and b.accounttype in (1,2) and a.mdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & w1 & " group by a.mdate , b.pname, a.PrintCopy"
                        End If
                    ElseIf UCase(strline(i)) = "MULTI VOUCHER" Then
                        If wstr = "" Then
                            ' Multi vouchers use the same grouping as journals over the mjournal
                            ' tables.
                            wstr = "SELECT 12 as nos," & TranType & sl & "+trim(first(a.mno)) as sl,val(first(a.mno)) as ano, format(a.mdate,'dd/mm/yy') as sdate,a.mdate as xdate, b.pname, first(c.dramount) as gross,a.PrintCopy FROM (mjournal a LEFT JOIN mjournaldetail c ON a.mno = c.mno) LEFT JOIN party b ON c.pcode = b.pcode where c.acctype='Dr' and b.accounttype in (1,2) and a.mdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & w1 & " group by a.mdate , b.pname, a.PrintCopy"
                        Else
                            wstr = wstr + " union SELECT 12 as nos," & TranType & sl & "+trim(first(a.mno)) as sl,val(first(a.mno)) as ano, format(a.mdate,'dd/mm/yy') as sdate,a.mdate as xdate, b.pname, first(c.dramount) as gross,a.PrintCopy FROM (mjournal a LEFT JOIN mjournaldetail c ON a.mno = c.mno) LEFT JOIN party b ON c.pcode = b.pcode where c.acctype='Dr' and b.accounttype in (1,2) and a.mdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & w1 & " group by a.mdate , b.pname, a.PrintCopy"
                        End If
                    End If
                Next

                ' When no name in FromTbl matched a branch, there is no query to run. The
                ' connection is closed and the method returns before the title is set or the form
                ' is shown.
                If wstr = "" Then
                    If cn.State = ADODB.ObjectStateEnum.adStateOpen Then cn.Close()
                    Exit Sub
                End If
                Dim ts As String : ts = ""

                ' The outer query renames columns for the grid headers. It renders gross with two
                ' decimals, so 1234.5 becomes "1234.50", and turns a null printcopy into 0. It
                ' then orders by type block, then real date, then numeric number, because the
                ' formatted dd/mm/yy text would not sort chronologically.
                ts = "Select sl as [NO],sdate as [DATE],pname as [PARTY NAME],format(gross,'#0.00') AS [GROSS],IIF(printcopy IS NULL,0,printcopy) AS [PRINTED] from (" & wstr & ") order by nos,xdate,ano"

                ' A state of 1 is open. Closing first lets the same recordset object be reopened.
                If rs.State = 1 Then rs.Close()
                rs.DataSource = Nothing
                ' A static cursor gives a fixed snapshot with a known row count for binding to the
                ' grid.
                rs.Open(ts, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                ' Assigning the recordset fills the grid and replaces the header row built above
                ' with the aliased field names. Closing the recordset right after relies on the
                ' grid having read the rows during this assignment.
                .Recordset = rs
                rs.Close()

                ' Widths and alignments are applied again after binding. Column 0 is widened to
                ' 2200 and column 2 to 3000, compared with the 2000 and 2500 set for the header.
                .ColAlignment(0) = 1
                .ColWidth(0) = 2200
                .ColAlignment(1) = 1
                .ColAlignment(2) = 1
                .ColWidth(2) = 3000
                .ColAlignment(3) = 7
                .ColAlignment(4) = 7

                ' After binding, Rows is the header plus one per record, so the total row is added
                ' only when there are at least two records. Three rows are appended: a blank
                ' spacer, the total row and a blank row after it.
                If .Rows > 2 Then
                    .Rows = .Rows + 3
                    ' This works back to the record count. With 10 records Rows goes from 11 to
                    ' 14, the label lands in row 12, and 14 - 4 = 10.
                    .TextMatrix(.Rows - 2, 0) = "Total: " & (.Rows - 4)

                    ' CellFontBold and CellBackColor affect only the current cell, so Col and Row
                    ' must select the label cell before they are set.
                    .Col = 0
                    .Row = .Rows - 2
                    .CellFontBold = True
                    .CellBackColor = Color.Yellow
                End If

                ' With no records only the fixed header row remains. A blank row is added so that
                ' row 1 exists for the selection below.
                If .Rows = 1 Then
                    .Rows = .Rows + 1
                End If

                ' The selection is placed on the first body row.
                .Row = 1
                .Col = 0

            End With
            ' The title names the filter chosen by rptType and shows the date range in day-first
            ' form, although the SQL used month-first literals.
            If rptType = 0 Then
                .Label3.Text = "Invoice Print Report (Printed) From: " & Format(ReportFromDate, "dd/MM/yy") & " To: " & Format(EndDate, "dd/MM/yy")
            ElseIf rptType = 1 Then
                .Label3.Text = "Invoice Print Report (Not Printed) From: " & Format(ReportFromDate, "dd/MM/yy") & " To: " & Format(EndDate, "dd/MM/yy")
            ElseIf rptType = 2 Then
                .Label3.Text = "Invoice Print Report (All) From: " & Format(ReportFromDate, "dd/MM/yy") & " To: " & Format(EndDate, "dd/MM/yy")
            End If

            ' The caption and Show run only on the path that built a query, even if it returned no
            ' rows.
            .Text = "Invoice Print Report"
            .Show()
            ' Checks for state 1 (open), because with errors being skipped the connection may
            ' never have opened.
            If cn.State = 1 Then cn.Close()
        End With
    End Sub
End Class
