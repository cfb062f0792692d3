' Fills a form's flex grid with one line per document in the report date range, drawn from the
' document types the caller lists, grouped by type with per-group counts and, when there are
' several groups, a grand count. The comma-separated type list becomes one UNION query. Each
' branch is tagged with a fixed rank and a type label, and an outer SELECT orders everything by
' that rank and the raw date. While reading the recordset the method appends header, detail and
' total rows, and records their grid indexes in comma lists so the formatting passes at the end
' can bold and colour them. rptType both narrows the query and picks the caption; the caption is
' then logged and the form shown.
Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' myform is late bound and must expose MSHFlexGrid1, Label3, Text and Show. constring opens
    ''' the ADO connection and is also passed to the type lookup and the user log. rptType 0 keeps
    ''' printed rows (printcopy&gt;0), 1 keeps unprinted ones (0 or null), and 2 keeps all. FromTbl
    ''' is a comma list of type names such as SALE,PURCHASE. Names are matched case-insensitively
    ''' but are not trimmed, so a space after a comma makes that name match no branch.
    ''' </summary>
    Public Sub as_invoiceprintingreport_WithGrouping_200911(ByVal myform As Object, ByVal constring As String, ByVal rptType As Integer, ByVal FromTbl As String)
        ' Any runtime error from here on moves execution to the next statement, so a failed open
        ' or query does not stop the method; later steps run against whatever state the failed
        ' step left.
        On Error Resume Next
        Dim clsError As New clsPmsErrorLog
        Dim conn As New ADODB.Connection
        conn.Open(constring)
        ' Counts detail rows in the current type group; it restarts at each new group and decides
        ' whether that group gets a Total line.
        Dim cnt As Long = 0
        Dim ttl As Double = 0
        Dim rcnt As Long = 0
        ' Counts type groups; the grand line is drawn only when this exceeds one.
        Dim cntfd As Integer = 0
        ' Comma list of grid row indexes holding group Total lines, styled italic bold once the
        ' grid is filled.
        Dim fdrow As String = ""
        ' Comma list of grid row indexes holding group header lines, styled bold on yellow at the
        ' end.
        Dim fdtrow As String = ""

        ' The grid is emptied and set to five columns. Fixed rows stay at zero while rows are
        ' added and are restored to one only after all rows exist.
        myform.MSHFlexGrid1.FixedRows = 0
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.FixedCols = 0
        myform.MSHFlexGrid1.Cols = 5

        ' Two rows are added: row 0 takes the column captions (Rows - 2 is 0 here), and row 1
        ' stays blank as a spacer before the first group header.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
        myform.MSHFlexGrid1.TextMatrix(myform.MSHFlexGrid1.Rows - 2, 0) = "NO"
        ' Widths are in twips. Alignment 1 is left-centre for the text columns; 7, used for GROSS
        ' and PRINTED, is right-centre so the numbers line up.
        myform.MSHFlexGrid1.ColWidth(0) = 2200
        myform.MSHFlexGrid1.ColAlignmentHeader(0) = 1
        myform.MSHFlexGrid1.ColAlignment(0) = 1

        myform.MSHFlexGrid1.TextMatrix(myform.MSHFlexGrid1.Rows - 2, 1) = "DATE"
        myform.MSHFlexGrid1.ColWidth(1) = 2500
        myform.MSHFlexGrid1.ColAlignmentHeader(1) = 1
        myform.MSHFlexGrid1.ColAlignment(1) = 1

        myform.MSHFlexGrid1.TextMatrix(myform.MSHFlexGrid1.Rows - 2, 2) = "PARTY NAME"
        myform.MSHFlexGrid1.ColWidth(2) = 3000
        myform.MSHFlexGrid1.ColAlignmentHeader(2) = 1
        myform.MSHFlexGrid1.ColAlignment(2) = 1

        myform.MSHFlexGrid1.TextMatrix(myform.MSHFlexGrid1.Rows - 2, 3) = "GROSS"
        myform.MSHFlexGrid1.ColWidth(3) = 1500
        myform.MSHFlexGrid1.ColAlignmentHeader(3) = 7
        myform.MSHFlexGrid1.ColAlignment(3) = 7


        myform.MSHFlexGrid1.TextMatrix(myform.MSHFlexGrid1.Rows - 2, 4) = "PRINTED"
        myform.MSHFlexGrid1.ColWidth(4) = 1000
        myform.MSHFlexGrid1.ColAlignmentHeader(4) = 7
        myform.MSHFlexGrid1.ColAlignment(4) = 7

        Dim strwhr As String = ""
        ' Each element picks one query branch below. An empty FromTbl matches no branch, so no
        ' query is built and the method takes the early exit.
        Dim strtbl() As String = Split(FromTbl, ",")
        Dim i As Integer = 0
        ' The filter begins with " and" because it is appended after each branch's date condition.
        ' An rptType other than 0, 1 or 2 leaves it empty, which lists all rows like 2 but sets no
        ' caption later.
        If rptType = 0 Then
            strwhr = " and a.printcopy>0 "
        ElseIf rptType = 1 Then
            strwhr = " and (a.printcopy=0 or a.printcopy is null) "
        ElseIf rptType = 2 Then
            strwhr = ""
        End If
        Dim rs As New ADODB.Recordset
        
        ' Display-name to code pairs, separated by commas with a colon between name and code; the
        ' whole string is handed to the lookup for every listed type.
        Dim TypeString As String = "SALE:SALE,TOUT:TOUT,PACKING SLIP:SP,PURCHASE:PURCHASE,TIN:TIN,SAMPLE:SAMPLE," & _
                                    "CREDIT NOTE:CDT,DEBIT NOTE:DBT,MONEY RECEIPT:MONEY RECEIPT,VOUCHER:VOUCHER," & _
                                    "JOURNAL:JOURNAL,MULTI VOUCHER:MULTI VOUCHER,PURCHASE CHALLAN:CHLN," & _
                                    "REPLACEMENT IN:RPLIN,REPLACEMENT OUT:RPLOUT,QUOTATION:QUOT," & _
                                    "PURCHASE ORDER:PORD,SALE ORDER:SORD,BREAKAGE:BREAKAGE,SHORTAGE:SHORTAGE," & _
                                    "SURPLUS:SURPLUS,HOLD:HOLD,RELEASE:RELEASE"
        Dim arrTypeString() As String = Split(TypeString, ",")
        Dim strsql As String = ""
        Dim strTypeValue As String = ""
        Dim strTypeDetail As String = ""
        ' Each pass appends at most one SELECT for strtbl(i).
        For i = LBound(strtbl) To UBound(strtbl)
            strTypeDetail = ""
            ' The lookup result is wrapped as a Jet string literal ending in a hyphen, and each
            ' branch joins it with + to the document number. A result P and invoice 105 give sl =
            ' P-105.
            strTypeDetail = "'" & AS_GetTypeOfTheTable_200911(constring, strtbl(i), TypeString) & "-" & "'"
            strTypeDetail = Trim(strTypeDetail)



            strTypeValue = ""
            ' Literal type column for this branch. It carries strtbl(i) exactly as written, so
            ' "sale" in FromTbl selects the SALE branch but heads its group as "sale".
            strTypeValue = "'" & strtbl(i) & "' as Type" & ","
            ' Names with no branch here add nothing. nos is a fixed rank per type, from 1 for SALE
            ' to 23 for RELEASE, and the outer ORDER BY sorts groups by that rank, not by their
            ' order in FromTbl.
            If UCase(strtbl(i)) = "SALE" Then
                ' Every branch follows this pattern: the first SELECT sets strsql, and later ones
                ' append with " union ". UNION without ALL removes identical rows, so a type
                ' listed twice in FromTbl still shows its rows once.
                If strsql = "" Then
                    ' party is the left table, but the condition on a.invdate drops parties with
                    ' no sale in range, so only sale rows appear. Dates go in as #MM/dd/yyyy#
                    ' because Jet reads date literals month first; the escaped slash stays a slash
                    ' whatever the regional separator.
                    strsql = "Select 1 as Nos, " & strTypeValue & strTypeDetail & "+trim(a.invno) as sl," & _
                             " format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate,b.pname,a.gross,a.printcopy" & _
                             " from party b left outer join sale a on b.pcode=a.pcode where" & _
                             " a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                             Format(EndDate, "MM\/dd\/yyyy") & "# " & strwhr
                Else
                    ' In a UNION the column names come from the first SELECT, so appended branches
                    ' only need to keep the same positions: nos, type, sl, sdate, xdate, pname,
                    ' gross, printcopy.
                    strsql = strsql & " union Select 1 as nos, " & strTypeValue & strTypeDetail & "+trim(a.invno) as sl," & _
                             " format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate,b.pname,a.gross,a.printcopy" & _
                             " from party b left outer join sale a on b.pcode=a.pcode where" & _
                             " a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                             Format(EndDate, "MM\/dd\/yyyy") & "# " & strwhr
                End If
            ElseIf UCase(strtbl(i)) = "TOUT" Then
                If strsql = "" Then
                    ' Transfer-out rows start from transferout, so a document without a matching
                    ' party is still listed, with the null pname shown blank in the grid.
                    strsql = "SELECT 2 as nos," & strTypeValue & strTypeDetail & "+trim(a.invno) as sl," & _
                             " format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname," & _
                             " a.gross, a.PrintCopy FROM (transferout a LEFT OUTER JOIN party b" & _
                             " ON a.pcode = b.pcode) where" & _
                             " a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                             Format(EndDate, "MM\/dd\/yyyy") & "# " & strwhr
                Else
                    strsql = strsql & " union SELECT 2 as nos," & strTypeValue & strTypeDetail & "+trim(a.invno) as sl," & _
                             " format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname," & _
                             " a.gross, a.PrintCopy FROM (transferout a LEFT OUTER JOIN party b" & _
                             " ON a.pcode = b.pcode) where" & _
                             " a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                             Format(EndDate, "MM\/dd\/yyyy") & "# " & strwhr
                End If
            ElseIf UCase(strtbl(i)) = "PACKING SLIP" Then
                If strsql = "" Then
                    ' Packing slips come from the pack table and rank 3, labelled with the name as
                    ' written in FromTbl.
                    strsql = "SELECT 3 as nos," & strTypeValue & strTypeDetail & "+ trim(a.invno) AS sl," & _
                             " format(a.invdate,'dd/mm/yy') AS sdate,a.invdate as xdate, b.pname," & _
                             " a.gross, a.PrintCopy FROM (pack a LEFT OUTER JOIN party b" & _
                             " ON a.pcode = b.pcode) where" & _
                             " a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                             Format(EndDate, "MM\/dd\/yyyy") & "# " & strwhr
                Else
                    strsql = strsql & " union SELECT 3 as nos, " & strTypeValue & strTypeDetail & "+ trim(a.invno) AS sl," & _
                             " format(a.invdate,'dd/mm/yy') AS sdate,a.invdate as xdate, b.pname," & _
                             " a.gross, a.PrintCopy FROM (pack a LEFT OUTER JOIN party b" & _
                             " ON a.pcode = b.pcode) where" & _
                             " a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                             Format(EndDate, "MM\/dd\/yyyy") & "# " & strwhr
                End If
            ElseIf UCase(strtbl(i)) = "PURCHASE" Then
                If strsql = "" Then
                    ' Purchase rows join two numbers and two dates with "::". sl reads
                    ' prefix-sno::invno, and sdate shows the a.sdate text then the a.invdate text.
                    ' The range filter and xdate both use a.sdate.
                    strsql = "SELECT 4 as nos," & strTypeValue & strTypeDetail & "+trim(a.sno) + '::' + trim(a.invno)" & _
                             " AS sl, format(a.sdate, 'dd/MM/yy') + '::' + format(a.invdate, 'dd/MM/yy') AS sdate,a.sdate as xdate," & _
                             " b.pname, a.gross, a.PrintCopy FROM (purchase a LEFT OUTER JOIN" & _
                             " party b ON a.pcode = b.pcode) where" & _
                             " a.sdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                             Format(EndDate, "MM\/dd\/yyyy") & "# " & strwhr
                Else
                    strsql = strsql & " union SELECT 4 as nos," & strTypeValue & strTypeDetail & "+trim(a.sno) + '::' + trim(a.invno)" & _
                             " AS sl, format(a.sdate, 'dd/MM/yy') + '::' + format(a.invdate, 'dd/MM/yy') AS sdate,a.sdate as xdate," & _
                             " b.pname, a.gross, a.PrintCopy FROM (purchase a LEFT OUTER JOIN" & _
                             " party b ON a.pcode = b.pcode) where" & _
                             " a.sdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                             Format(EndDate, "MM\/dd\/yyyy") & "# " & strwhr
                End If
            ElseIf UCase(strtbl(i)) = "TIN" Then
                If strsql = "" Then
                    ' Transfer-in rows are filtered on a.sdate but sorted by a.invdate through
                    ' xdate. sno goes through str(), and trim removes the leading space str()
                    ' gives positive numbers.
                    strsql = "SELECT 5 as nos," & strTypeValue & strTypeDetail & "+trim(str(a.sno)) + '::' + trim(a.invno)" & _
                             " AS sl, format(a.sdate, 'dd/MM/yy') + '::' + format(a.invdate, 'dd/MM/yy') AS sdate,a.invdate as xdate," & _
                             " b.pname, a.gross, a.PrintCopy FROM (transferin a LEFT OUTER JOIN" & _
                             " party b ON a.pcode = b.pcode) where" & _
                             " a.sdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                             Format(EndDate, "MM\/dd\/yyyy") & "# " & strwhr
                Else
                    strsql = strsql & " union SELECT 5 as nos," & strTypeValue & strTypeDetail & "+trim(str(a.sno)) + '::' + trim(a.invno)" & _
                             " AS sl, format(a.sdate, 'dd/MM/yy') + '::' + format(a.invdate, 'dd/MM/yy') AS sdate,a.invdate as xdate," & _
                             " b.pname, a.gross, a.PrintCopy FROM (transferin a LEFT OUTER JOIN" & _
                             " party b ON a.pcode = b.pcode) where" & _
                             " a.sdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                             Format(EndDate, "MM\/dd\/yyyy") & "# " & strwhr
                End If
            ElseIf UCase(strtbl(i)) = "SAMPLE" Then
                If strsql = "" Then
                    ' Sample rows use the same invno and invdate shape as SALE, ranked 6.
                    strsql = "SELECT 6 as nos," & strTypeValue & strTypeDetail & "+trim(a.invno) as sl, format(a.invdate,'dd/mm/yy') as sdate," & _
                             "a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (sample a" & _
                             " LEFT OUTER JOIN party b ON a.pcode = b.pcode) where" & _
                             " a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                             Format(EndDate, "MM\/dd\/yyyy") & "# " & strwhr
                Else
                    strsql = strsql & " union SELECT 6 as nos," & strTypeValue & strTypeDetail & "+trim(a.invno) as sl, format(a.invdate,'dd/mm/yy') as sdate," & _
                             "a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (sample a" & _
                             " LEFT OUTER JOIN party b ON a.pcode = b.pcode) where" & _
                             " a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                             Format(EndDate, "MM\/dd\/yyyy") & "# " & strwhr
                End If
            ElseIf UCase(strtbl(i)) = "CREDIT NOTE" Then
                If strsql = "" Then
                    ' Credit notes are keyed by creditno and creditdate, which supply sl, the
                    ' displayed date, xdate and the range filter.
                    strsql = "SELECT 7 as nos," & strTypeValue & strTypeDetail & "+trim(a.creditno) as sl, format(a.creditdate,'dd/mm/yy') as sdate ," & _
                             " a.creditdate as xdate,b.pname, a.gross, a.PrintCopy" & _
                             " FROM (credit a LEFT OUTER JOIN" & _
                             " party b ON a.pcode = b.pcode)" & _
                             " where a.creditdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                             Format(EndDate, "MM\/dd\/yyyy") & "# " & strwhr
                Else
                    ' This appended branch aliases its date as creditdate. Because the union takes
                    ' names from its first SELECT, the value still lands in the sdate column.
                    strsql = strsql & " union SELECT 7 as nos," & strTypeValue & strTypeDetail & "+trim(a.creditno) as sl, format(a.creditdate,'dd/mm/yy') as creditdate ," & _
                             "a.creditdate as xdate, b.pname, a.gross, a.PrintCopy" & _
                             " FROM (credit a LEFT OUTER JOIN" & _
                             " party b ON a.pcode = b.pcode)" & _
                             " where a.creditdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                             Format(EndDate, "MM\/dd\/yyyy") & "# " & strwhr
                End If
            ElseIf UCase(strtbl(i)) = "DEBIT NOTE" Then
                If strsql = "" Then
                    ' Debit notes read the same creditno and creditdate columns, but from the
                    ' debit table, ranked 8.
                    strsql = "SELECT 8 as nos," & strTypeValue & strTypeDetail & "+trim(a.creditno) as sl, format(a.creditdate,'dd/mm/yy') as sdate ," & _
                             " a.creditdate as xdate,b.pname, a.gross, a.PrintCopy" & _
                             " FROM (debit a LEFT OUTER JOIN" & _
                             " party b ON a.pcode = b.pcode)" & _
                             " where a.creditdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                             Format(EndDate, "MM\/dd\/yyyy") & "# " & strwhr
                Else
                    strsql = strsql & " union SELECT 8 as nos," & strTypeValue & strTypeDetail & "+trim(a.creditno) as sl, format(a.creditdate,'dd/mm/yy') as sdate," & _
                             "a.creditdate as xdate, b.pname, a.gross, a.PrintCopy" & _
                             " FROM (debit a LEFT OUTER JOIN" & _
                             " party b ON a.pcode = b.pcode)" & _
                             " where a.creditdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                             Format(EndDate, "MM\/dd\/yyyy") & "# " & strwhr
                End If
            ElseIf UCase(strtbl(i)) = "PURCHASE CHALLAN" Then
                If strsql = "" Then
                    ' Purchase challans follow the transfer-in shape: filtered on a.sdate, ordered
                    ' by a.invdate, ranked 13.
                    strsql = "SELECT 13 as nos," & strTypeValue & strTypeDetail & "+trim(str(a.sno)) + '::' + trim(a.invno)" & _
                             " AS sl, format(a.sdate, 'dd/mm/yy') + '::' + format(a.invdate, 'dd/mm/yy') AS sdate,a.invdate as xdate," & _
                             " b.pname, a.gross, a.PrintCopy FROM (challan a LEFT OUTER JOIN" & _
                             " party b ON a.pcode = b.pcode) where" & _
                             " a.sdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                             Format(EndDate, "MM\/dd\/yyyy") & "# " & strwhr
                Else
                    strsql = strsql & " union SELECT 13 as nos," & strTypeValue & strTypeDetail & "+trim(str(a.sno)) + '::' + trim(a.invno)" & _
                            " AS sl, format(a.sdate, 'dd/mm/yy') + '::' + format(a.invdate, 'dd/mm/yy') AS sdate,a.invdate as xdate," & _
                            " b.pname, a.gross, a.PrintCopy FROM (challan a LEFT OUTER JOIN" & _
                            " party b ON a.pcode = b.pcode) where" & _
                            " a.sdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                            Format(EndDate, "MM\/dd\/yyyy") & "# " & strwhr
                End If
            ElseIf UCase(strtbl(i)) = "REPLACEMENT IN" Then
                If strsql = "" Then
                    ' Replacement-in rows take creditno through str() and trim, with creditdate
                    ' for the range, ranked 14.
                    strsql = "SELECT 14 as nos," & strTypeValue & strTypeDetail & "+trim(str(a.creditno)) as sl, format(a.creditdate,'dd/mm/yy') as sdate," & _
                             " a.creditdate as xdate,b.pname, a.gross, a.PrintCopy FROM (replacein a LEFT OUTER JOIN" & _
                             " party b ON a.pcode = b.pcode) where" & _
                             " a.creditdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                             Format(EndDate, "MM\/dd\/yyyy") & "# " & strwhr
                Else
                    strsql = strsql & " union SELECT 14 as nos," & strTypeValue & strTypeDetail & "+trim(str(a.creditno)) as sl, format(a.creditdate,'dd/mm/yy') as sdate," & _
                            "a.creditdate as xdate, b.pname, a.gross, a.PrintCopy FROM (replacein a LEFT OUTER JOIN" & _
                            " party b ON a.pcode = b.pcode) where" & _
                            " a.creditdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                            Format(EndDate, "MM\/dd\/yyyy") & "# " & strwhr
                End If
            ElseIf UCase(strtbl(i)) = "REPLACEMENT OUT" Then
                If strsql = "" Then
                    ' Replacement-out numbers pass through str() like the other numeric keys,
                    ' ranked 15.
                    strsql = "SELECT 15 as nos," & strTypeValue & strTypeDetail & "+trim(str(a.invno)) as sl, format(a.invdate,'dd/mm/yy') as sdate," & _
                             "a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (replaceout a LEFT OUTER JOIN" & _
                             " party b ON a.pcode = b.pcode) where" & _
                             " a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                             Format(EndDate, "MM\/dd\/yyyy") & "# " & strwhr
                Else
                    strsql = strsql & " union SELECT 15 as nos," & strTypeValue & strTypeDetail & "+trim(str(a.invno)) as sl, format(a.invdate,'dd/mm/yy') as sdate," & _
                             "a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (replaceout a LEFT OUTER JOIN" & _
                             " party b ON a.pcode = b.pcode) where" & _
                             " a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                             Format(EndDate, "MM\/dd\/yyyy") & "# " & strwhr
                End If
            ElseIf UCase(strtbl(i)) = "QUOTATION" Then
                If strsql = "" Then
                    ' Quotations use invno and invdate directly, ranked 16.
                    strsql = "SELECT 16 as nos," & strTypeValue & strTypeDetail & "+trim(a.invno) as sl, format(a.invdate,'dd/mm/yy') as sdate," & _
                             "a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (quotation a LEFT OUTER JOIN" & _
                             " party b ON a.pcode = b.pcode) where" & _
                             " a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                             Format(EndDate, "MM\/dd\/yyyy") & "# " & strwhr
                Else
                    strsql = strsql & " union SELECT 16 as nos," & strTypeValue & strTypeDetail & "+trim(a.invno) as sl, format(a.invdate,'dd/mm/yy') as sdate," & _
                             "a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (quotation a LEFT OUTER JOIN" & _
                             " party b ON a.pcode = b.pcode) where" & _
                             " a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                             Format(EndDate, "MM\/dd\/yyyy") & "# " & strwhr
                End If
            ElseIf UCase(strtbl(i)) = "PURCHASE ORDER" Then
                If strsql = "" Then
                    ' Purchase orders use a column named date, bracketed because DATE is a Jet
                    ' keyword. sl is the sno alone, with no second number.
                    strsql = "SELECT 17 as nos," & strTypeValue & strTypeDetail & "+trim(str(a.sno)) as sl, format(a.[date],'dd/mm/yy') as sdate," & _
                             "a.[date] as xdate, b.pname, a.gross, a.PrintCopy FROM (companyorder a LEFT OUTER JOIN" & _
                             " party b ON a.pcode = b.pcode) where" & _
                             " a.[date] between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                             Format(EndDate, "MM\/dd\/yyyy") & "# " & strwhr
                Else
                    strsql = strsql & " union SELECT 17 as nos," & strTypeValue & strTypeDetail & "+trim(str(a.sno)) as sl, format(a.[date],'dd/mm/yy') as sdate," & _
                             "a.[date] as xdate, b.pname, a.gross, a.PrintCopy FROM (companyorder a LEFT OUTER JOIN" & _
                             " party b ON a.pcode = b.pcode) where" & _
                             " a.[date] between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                             Format(EndDate, "MM\/dd\/yyyy") & "# " & strwhr
                End If
            ElseIf UCase(strtbl(i)) = "SALE ORDER" Then
                If strsql = "" Then
                    ' Sale orders repeat the purchase-order shape against orderin, ranked 18.
                    strsql = "SELECT 18 as nos," & strTypeValue & strTypeDetail & "+trim(str(a.sno)) as sl, format(a.[date],'dd/mm/yy') as sdate," & _
                             "a.[date] as xdate, b.pname, a.gross, a.PrintCopy FROM (orderin a LEFT OUTER JOIN" & _
                             " party b ON a.pcode = b.pcode) where" & _
                             " a.[date] between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                             Format(EndDate, "MM\/dd\/yyyy") & "# " & strwhr
                Else
                    strsql = strsql & " union SELECT 18 as nos," & strTypeValue & strTypeDetail & "+trim(str(a.sno)) as sl, format(a.[date],'dd/mm/yy') as sdate," & _
                             "a.[date] as xdate, b.pname, a.gross, a.PrintCopy FROM (orderin a LEFT OUTER JOIN" & _
                             " party b ON a.pcode = b.pcode) where" & _
                             " a.[date] between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                             Format(EndDate, "MM\/dd\/yyyy") & "# " & strwhr
                End If
            ElseIf UCase(strtbl(i)) = "BREAKAGE" Then
                If strsql = "" Then
                    ' Breakage, shortage and surplus rows put an empty literal in pname, so their
                    ' PARTY NAME cells are blank even when the party join matches.
                    strsql = "SELECT 19 as nos," & strTypeValue & strTypeDetail & "+trim(str(a.invno)) as sl, format(a.invdate,'dd/mm/yy') as sdate," & _
                             "a.invdate as xdate, '' AS pname, a.gross, a.PrintCopy FROM (breakage a LEFT OUTER JOIN" & _
                             " party b ON a.pcode = b.pcode) where" & _
                             " a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                             Format(EndDate, "MM\/dd\/yyyy") & "# " & strwhr
                Else
                    strsql = strsql & " union SELECT 19 as nos," & strTypeValue & strTypeDetail & "+trim(str(a.invno)) as sl, format(a.invdate,'dd/mm/yy') as sdate," & _
                             "a.invdate as xdate, '' AS pname, a.gross, a.PrintCopy FROM (breakage a LEFT OUTER JOIN" & _
                             " party b ON a.pcode = b.pcode) where" & _
                             " a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                             Format(EndDate, "MM\/dd\/yyyy") & "# " & strwhr
                End If
            ElseIf UCase(strtbl(i)) = "SHORTAGE" Then
                If strsql = "" Then
                    strsql = "SELECT 20 as nos," & strTypeValue & strTypeDetail & "+trim(str(a.invno)) as sl, format(a.invdate,'dd/mm/yy') as sdate," & _
                             "a.invdate as xdate, '' AS pname, a.gross, a.PrintCopy FROM (shortage a LEFT OUTER JOIN" & _
                             " party b ON a.pcode = b.pcode) where" & _
                             " a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                             Format(EndDate, "MM\/dd\/yyyy") & "# " & strwhr
                Else
                    strsql = strsql & " union SELECT 20 as nos," & strTypeValue & strTypeDetail & "+trim(str(a.invno)) as sl, format(a.invdate,'dd/mm/yy') as sdate," & _
                             "a.invdate as xdate, '' AS pname, a.gross, a.PrintCopy FROM (shortage a LEFT OUTER JOIN" & _
                             " party b ON a.pcode = b.pcode) where" & _
                             " a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                             Format(EndDate, "MM\/dd\/yyyy") & "# " & strwhr
                End If
            ElseIf UCase(strtbl(i)) = "SURPLUS" Then
                If strsql = "" Then
                    strsql = "SELECT 21 as nos," & strTypeValue & strTypeDetail & "+trim(str(a.invno)) as sl, format(a.invdate,'dd/mm/yy') as sdate," & _
                             " a.invdate as xdate,'' AS pname, a.gross, a.PrintCopy FROM (surplus a LEFT OUTER JOIN" & _
                             " party b ON a.pcode = b.pcode) where" & _
                             " a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                             Format(EndDate, "MM\/dd\/yyyy") & "# " & strwhr
                Else
                    strsql = strsql & " union SELECT 21 as nos," & strTypeValue & strTypeDetail & "+trim(str(a.invno)) as sl, format(a.invdate,'dd/mm/yy') as sdate," & _
                             "a.invdate as xdate, '' AS pname, a.gross, a.PrintCopy FROM (surplus a LEFT OUTER JOIN" & _
                             " party b ON a.pcode = b.pcode) where" & _
                             " a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                             Format(EndDate, "MM\/dd\/yyyy") & "# " & strwhr
                End If
            ElseIf UCase(strtbl(i)) = "HOLD" Then
                If strsql = "" Then
                    ' Hold and release rows keep the party name and rank 22 and 23.
                    strsql = "SELECT 22 as nos," & strTypeValue & strTypeDetail & "+trim(str(a.invno)) as sl, format(a.invdate,'dd/mm/yy') as sdate," & _
                             "a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (hold " & _
                             " a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where" & _
                             " a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                             Format(EndDate, "MM\/dd\/yyyy") & "# " & strwhr
                Else
                    strsql = strsql & " union SELECT 22 as nos," & strTypeValue & strTypeDetail & "+trim(str(a.invno)) as sl, format(a.invdate,'dd/mm/yy') as sdate," & _
                             "a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (hold " & _
                             " a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where" & _
                             " a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                             Format(EndDate, "MM\/dd\/yyyy") & "# " & strwhr
                End If
            ElseIf UCase(strtbl(i)) = "RELEASE" Then
                If strsql = "" Then
                    strsql = "SELECT 23 as nos," & strTypeValue & strTypeDetail & "+trim(str(a.invno)) as sl, format(a.invdate,'dd/mm/yy') as sdate," & _
                             " a.invdate as xdate,b.pname, a.gross, a.PrintCopy FROM (release a LEFT OUTER JOIN" & _
                             " party b ON a.pcode = b.pcode) where" & _
                             " a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                             Format(EndDate, "MM\/dd\/yyyy") & "# " & strwhr
                Else
                    strsql = strsql & " union SELECT 23 as nos," & strTypeValue & strTypeDetail & "+trim(str(a.invno)) as sl, format(a.invdate,'dd/mm/yy') as sdate," & _
                            "a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (release a LEFT OUTER JOIN" & _
                            " party b ON a.pcode = b.pcode) where" & _
                            " a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                            Format(EndDate, "MM\/dd\/yyyy") & "# " & strwhr
                End If
            ElseIf UCase(strtbl(i)) = "MONEY RECEIPT" Then
                If strsql = "" Then
                    ' Money receipts keep one line per distinct credit detail. The condition
                    ' c.acctype = 'Cr' drops receipts without a credit line, and gross is that
                    ' line's cramount, so a receipt with two different credit lines shows twice.
                    ' No space precedes strwhr here; the filter text supplies its own.
                    strsql = "SELECT DISTINCT 9 as nos," & strTypeValue & strTypeDetail & "+trim(a.mno) AS sl, format(a.mdate,'dd/mm/yy') as sdate," & _
                             "a.mdate as xdate, b.pname,c.cramount as gross, a.PrintCopy " & _
                             " FROM ((party b RIGHT OUTER JOIN" & _
                             " moneydetail c ON b.pcode = c.pcode) RIGHT OUTER JOIN" & _
                             " [money] a ON c.mno = a.mno) WHERE (c.acctype = 'Cr') and" & _
                             " a.mdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                             Format(EndDate, "MM\/dd\/yyyy") & "#" & strwhr
                Else
                    strsql = strsql & " union SELECT DISTINCT 9 as nos," & strTypeValue & strTypeDetail & "+trim(a.mno) AS sl, format(a.mdate,'dd/mm/yy') as sdate," & _
                             "a.mdate as xdate, b.pname,c.cramount as gross, a.PrintCopy " & _
                             " FROM ((party b RIGHT OUTER JOIN" & _
                             " moneydetail c ON b.pcode = c.pcode) RIGHT OUTER JOIN" & _
                             " [money] a ON c.mno = a.mno) WHERE (c.acctype = 'Cr') and" & _
                             " a.mdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                             Format(EndDate, "MM\/dd\/yyyy") & "#" & strwhr
                End If
            ElseIf UCase(strtbl(i)) = "VOUCHER" Then
                If strsql = "" Then
                    ' Vouchers mirror money receipts on the debit side: detail lines with acctype
                    ' 'Dr', and gross taken from dramount.
                    strsql = "SELECT DISTINCT 10 as nos," & strTypeValue & strTypeDetail & "+trim(a.mno) as sl, format(a.mdate,'dd/mm/yy') as sdate," & _
                             "a.mdate as xdate, b.pname, c.dramount as gross, a.PrintCopy FROM " & _
                             "  ((party b RIGHT OUTER JOIN voucherdetail c ON b.pcode = c.pcode) RIGHT OUTER JOIN" & _
                             " voucher a ON c.mno = a.mno) WHERE (c.acctype = 'Dr') and" & _
                             " a.mdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                             Format(EndDate, "MM\/dd\/yyyy") & "#" & strwhr
                Else
                    strsql = strsql & " union SELECT DISTINCT 10 as nos," & strTypeValue & strTypeDetail & "+trim(a.mno) as sl, format(a.mdate,'dd/mm/yy') as sdate," & _
                             "a.mdate as xdate, b.pname, c.dramount as gross, a.PrintCopy FROM " & _
                             "  ((party b RIGHT OUTER JOIN voucherdetail c ON b.pcode = c.pcode) RIGHT OUTER JOIN" & _
                             " voucher a ON c.mno = a.mno) WHERE (c.acctype = 'Dr') and" & _
                             " a.mdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                             Format(EndDate, "MM\/dd\/yyyy") & "#" & strwhr
                End If
            ElseIf UCase(strtbl(i)) = "JOURNAL" Then
                If strsql = "" Then
                    ' Journal rows are grouped by date, party name and print count, so several
                    ' journals for one party on one day collapse into a single line, with first()
                    ' picking the mno and dramount. The conditions on c.acctype and b.accounttype
                    ' (1 or 2) drop journals lacking such a debit line, even though the joins are
                    ' LEFT.
                    strsql = "SELECT 11 as nos," & strTypeValue & strTypeDetail & "+first(trim(a.mno)) as sl, format(a.mdate,'dd/mm/yy') as sdate," & _
                             "a.mdate as xdate, b.pname, first(c.dramount) as gross,a.PrintCopy FROM (journal a LEFT JOIN" & _
                             " journaldetail c ON a.mno = c.mno) LEFT JOIN" & _
                             " party b ON c.pcode = b.pcode where c.acctype='Dr' and b.accounttype in (1,2) and" & _
                             " a.mdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                             Format(EndDate, "MM\/dd\/yyyy") & "# " & strwhr & " group by a.mdate , b.pname, a.PrintCopy"
                Else
                    strsql = strsql & " union SELECT 11 as nos," & strTypeValue & strTypeDetail & "+first(trim(a.mno)) as sl, format(a.mdate,'dd/mm/yy') as sdate," & _
                             "a.mdate as xdate, b.pname, first(c.dramount) as gross,a.PrintCopy FROM (journal a LEFT JOIN" & _
                             " journaldetail c ON a.mno = c.mno) LEFT JOIN" & _
                             " party b ON c.pcode = b.pcode where c.acctype='Dr' and b.accounttype in (1,2) and" & _
                             " a.mdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                             Format(EndDate, "MM\/dd\/yyyy") & "# " & strwhr & " group by a.mdate , b.pname, a.PrintCopy"
                End If
            ElseIf UCase(strtbl(i)) = "MULTI VOUCHER" Then
                If strsql = "" Then
                    ' Multi vouchers use the same grouped, first()-based query against mjournal
                    ' and mjournaldetail, ranked 12.
                    strsql = "SELECT 12 as nos," & strTypeValue & strTypeDetail & "+first(trim(a.mno)) as sl, format(a.mdate,'dd/mm/yy') as sdate," & _
                             "a.mdate as xdate, b.pname, first(c.dramount) as gross,a.PrintCopy FROM (mjournal a LEFT JOIN" & _
                             " mjournaldetail c ON a.mno = c.mno) LEFT JOIN" & _
                             " party b ON c.pcode = b.pcode where c.acctype='Dr' and b.accounttype in (1,2)" & _
                             " and a.mdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                             Format(EndDate, "MM\/dd\/yyyy") & "# " & strwhr & " group by a.mdate , b.pname, a.PrintCopy"
                Else
                    strsql = strsql & " union SELECT 12 as nos," & strTypeValue & strTypeDetail & "+first(trim(a.mno)) as sl, format(a.mdate,'dd/mm/yy') as sdate," & _
                             "a.mdate as xdate, b.pname, first(c.dramount) as gross,a.PrintCopy FROM (mjournal a LEFT JOIN" & _
                             " mjournaldetail c ON a.mno = c.mno) LEFT JOIN" & _
                             " party b ON c.pcode = b.pcode where c.acctype='Dr' and b.accounttype in (1,2)" & _
                             " and a.mdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & _
                             Format(EndDate, "MM\/dd\/yyyy") & "# " & strwhr & " group by a.mdate , b.pname, a.PrintCopy"
                End If
            End If
           
        Next

        ' With no recognised type the query is empty. The connection is closed and the method
        ' returns before the form is shown, leaving only the caption rows in the grid.
        If strsql = "" Then
            If conn.State = ADODB.ObjectStateEnum.adStateOpen Then conn.Close()
            Exit Sub
        End If
        Dim Str As String = ""
        Str = ""
        ' The union becomes a derived table so one ORDER BY covers all branches. nos keeps each
        ' type together in rank order, and xdate, the raw date rather than the dd/mm/yy text,
        ' sorts rows within a group by date.
        Str = "Select nos,type,sl,sdate,xdate,pname,gross,printcopy from (" & strsql & ") order by nos,xdate"

        If rs.State = 1 Then rs.Close()
        ' A static cursor is used because it reports RecordCount, which the row test and the grand
        ' line read.
        rs.Open(Str, conn, ADODB.CursorTypeEnum.adOpenStatic)

        If rs.RecordCount > 0 Then
            Dim tCode As String = ""
            While rs.EOF = False
                ' Rows arrive sorted by rank, so a change in the type text marks a new group.
                ' Before the new group starts, the previous group gets a "Total: n" line only if
                ' it had more than one row, and that line's index is added to fdrow.
                If tCode = "" Or tCode <> rs.Fields("type").Value Then
                    If tCode <> "" Then
                        If cnt > 1 Then
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.TextMatrix(myform.MSHFlexGrid1.Rows - 1, 0) = "Total: " & cnt
                            If fdrow = "" Then
                                fdrow = myform.MSHFlexGrid1.Rows - 1
                            Else
                                ' & binds more loosely than -, so Rows - 1 is computed first. With
                                ' fdrow "7" and 12 rows this gives "7,11".
                                fdrow = fdrow & "," & myform.MSHFlexGrid1.Rows - 1
                            End If
                        End If
                    End If
                    ' Group header line: the type label goes in column 0, and its index is stored
                    ' in fdtrow for the yellow highlight. cnt restarts and cntfd counts the new
                    ' group.
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    myform.MSHFlexGrid1.TextMatrix(myform.MSHFlexGrid1.Rows - 1, 0) = rs.Fields("type").Value
                    If fdtrow = "" Then
                        fdtrow = myform.MSHFlexGrid1.Rows - 1
                    Else
                        fdtrow = fdtrow & "," & myform.MSHFlexGrid1.Rows - 1
                    End If
                    tCode = rs.Fields("type").Value
                    cnt = 0
                    cntfd = cntfd + 1
                End If
                rcnt = rcnt + 1
                ' Detail line: one grid row per record, placed after the current group's header.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                myform.MSHFlexGrid1.TextMatrix(myform.MSHFlexGrid1.Rows - 1, 0) = rs.Fields("sl").Value
                myform.MSHFlexGrid1.TextMatrix(myform.MSHFlexGrid1.Rows - 1, 1) = rs.Fields("sdate").Value
                ' Null party names, as from unmatched joins, become blank; a null print count
                ' below shows as 0.
                myform.MSHFlexGrid1.TextMatrix(myform.MSHFlexGrid1.Rows - 1, 2) = IIf(IsDBNull(rs.Fields("pname").Value), "", rs.Fields("pname").Value)
                ' Gross is shown with two decimals and no thousands grouping, so 1234.5 becomes
                ' 1234.50.
                myform.MSHFlexGrid1.TextMatrix(myform.MSHFlexGrid1.Rows - 1, 3) = Format(rs.Fields("gross").Value, "#0.00")
                myform.MSHFlexGrid1.TextMatrix(myform.MSHFlexGrid1.Rows - 1, 4) = IIf(IsDBNull(rs.Fields("printcopy").Value), 0, rs.Fields("printcopy").Value)
                cnt = cnt + 1
                ttl = ttl + rs.Fields("gross").Value
                rs.MoveNext()
            End While
            ' The last group never meets a type change inside the loop, so its Total line is added
            ' here under the same more-than-one-row rule.
            If cnt > 1 Then
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                myform.MSHFlexGrid1.TextMatrix(myform.MSHFlexGrid1.Rows - 1, 0) = "Total: " & cnt

                If fdrow = "" Then
                    fdrow = myform.MSHFlexGrid1.Rows - 1
                Else
                    fdrow = fdrow & "," & myform.MSHFlexGrid1.Rows - 1
                End If
            End If
            ' The grand line shows rs.RecordCount, the number of detail rows, not a sum of gross.
            ' Three rows are added and the label goes in the middle one: from 20 rows the grid
            ' grows to 23, the label sits in row 21, and rows 20 and 22 stay blank.
            If cntfd > 1 Then
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 3
                myform.MSHFlexGrid1.TextMatrix(myform.MSHFlexGrid1.Rows - 2, 0) = "Grand Total: " & rs.RecordCount
                ' Cell formatting applies to the current cell, so Row and Col are set before the
                ' bold and colour properties.
                myform.MSHFlexGrid1.Row = myform.MSHFlexGrid1.Rows - 2
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            End If
        End If
        ' After this only the row index lists gathered above are needed; the recordset is closed.
        rs.Close()

        Dim v As Long = 0
        Dim rws() As String = Split(fdrow, ",")
        Dim rws1() As String = Split(fdtrow, ",")
        ' Total lines are styled only when at least one group had more than one row. Each stored
        ' index string is assigned back to Row to select that line.
        If fdrow <> "" Then
            For v = LBound(rws) To UBound(rws)
                myform.MSHFlexGrid1.Row = rws(v)
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellFontItalic = True
                myform.MSHFlexGrid1.CellFontBold = True
            Next
        End If
        v = 0
        ' Every group header recorded in fdtrow gets bold text on yellow.
        For v = LBound(rws1) To UBound(rws1)
            myform.MSHFlexGrid1.Row = rws1(v)
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        Next

        ' Row 0 becomes the fixed caption row only now, after every row exists.
        myform.MSHFlexGrid1.FixedRows = 1
        myform.MSHFlexGrid1.FixedCols = 0
        ' Row 1 is the blank spacer, so the cursor starts at row 2, the first group header,
        ' whenever the grid has more than the two caption rows.
        If myform.MSHFlexGrid1.Rows > 2 Then
            myform.MSHFlexGrid1.Row = 2
        Else
            myform.MSHFlexGrid1.Row = 1
        End If
        myform.MSHFlexGrid1.Col = 0

        ' The caption matches the print filter chosen above. With an rptType outside 0 to 2,
        ' Label3 keeps its previous text and font.
        If rptType = 0 Then
            myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
            myform.Label3.Text = "Invoice Print Report (Printed) From: " & Format(ReportFromDate, "dd/MM/yy") & " To: " & Format(EndDate, "dd/MM/yy")
        ElseIf rptType = 1 Then
            myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
            myform.Label3.Text = "Invoice Print Report (Not Printed) From: " & Format(ReportFromDate, "dd/MM/yy") & " To: " & Format(EndDate, "dd/MM/yy")
        ElseIf rptType = 2 Then
            myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
            myform.Label3.Text = "Invoice Print Report (All) From: " & Format(ReportFromDate, "dd/MM/yy") & " To: " & Format(EndDate, "dd/MM/yy")
        End If
        myform.Text = "Invoice Print Report"
        ' The log entry takes the window title and at most the first 200 characters of the
        ' caption.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        myform.Show()
        ' The grid holds its own text copies, so the connection can be closed after the form is
        ' shown.
        If conn.State = ADODB.ObjectStateEnum.adStateOpen Then conn.Close()
    End Sub
End Class
