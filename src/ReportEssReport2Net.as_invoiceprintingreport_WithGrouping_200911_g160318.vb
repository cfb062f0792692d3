' Fills a hierarchical flex grid on a caller-supplied form with a date-ranged list of documents of
' several kinds, grouped by kind and filtered by whether each has been printed. The single method
' builds one Access SQL SELECT per requested kind, joins them with UNION, and orders the combined
' rows by a fixed kind number and then by date. It then walks the static ADODB recordset once,
' inserting a highlighted header row whenever the kind changes and a count row after each group of
' two or more. Row indexes of headers and count rows are collected as comma-separated strings
' during the walk and styled in a second pass, because the grid only grows row by row while
' reading. The date range comes from ReportFromDate and EndDate, which the method reads but does
' not set, and the form is reached late-bound, so it must expose mshflexgrid1, label3, Text and
' Show.
Imports ADODB
Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' FromTbl is a comma-separated list of kind names such as SALE,TOUT,CREDIT NOTE, and rptType
    ''' picks printed (0), not printed (1) or all (2) documents. The connection is opened here and
    ''' closed again on both exit paths.
    ''' </summary>
    Public Sub as_invoiceprintingreport_WithGrouping_200911_g160318(ByVal myform As Object, ByVal constring As String, ByVal rptType As Integer, ByVal FromTbl As String)
        'sale>>tout>>packingslip>>purchase>>tin>>sample>>creditnote>>debitnote>>purchasechalan>>replacementin>>replacementout>>quotation>>purchaseorder>>saleorder>>breakage>>shortage>>surplus> 
        'hold>>release>>moneyreceipt>>voucher>>journal>>multivoucher

        On Error Resume Next
        Dim mconn As New ADODB.Connection
        mconn.Open(constring)
        ' Clearing rows and columns first discards whatever an earlier run left in the grid.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        Dim cnt As Long = 0
        Dim grosstotal As Double = 0
        Dim childcnt As Long = 0
        Dim maincnt As Integer = 0
        ' Comma-separated grid row indexes of the group header rows, filled during the read loop
        ' and styled bold on yellow afterwards.
        Dim mainlevelrows As String = ""
        ' Comma-separated grid row indexes of the Total count rows, styled bold italic afterwards.
        Dim chilelevelrows As String = ""
        With myform.mshflexgrid1
            .FixedRows = 0
            .Rows = 0
            .FixedCols = 0
            .Cols = 5
            ' Two rows are added: row 0 gets the column captions and row 1 stays blank as a
            ' spacer, so data starts at row 2. Row 0 becomes the fixed header only at the end.
            .Rows = .Rows + 2
            '1 cell i.e. the first cell in the row 
            'columns can be resized or autosized according to our wish
            .TextMatrix(.Rows - 2, 0) = "NO"
            ' Widths are in twips. Alignment 1 is left-centre for the text columns, while GROSS
            ' and PRINTED use 7, right-centre, so amounts with a fixed two decimals line up.
            .ColWidth(0) = 2200
            .ColAlignmentHeader(0) = 1
            .ColAlignment(0) = 1
            '2 cell i.e. the second cell in the row 
            'columns can be resized or autosized according to our wish
            .TextMatrix(.Rows - 2, 1) = "DATE"
            .ColWidth(1) = 2500
            .ColAlignmentHeader(1) = 1
            .ColAlignment(1) = 1
            '3 cell i.e. the third cell in the row 
            'columns can be resized or autosized according to our wish
            .TextMatrix(.Rows - 2, 2) = "PARTY NAME"
            .ColWidth(2) = 3000
            .ColAlignmentHeader(2) = 1
            .ColAlignment(2) = 1
            '4 cell i.e. the fourth cell in the row 
            'columns can be resized or autosized according to our wish
            .TextMatrix(.Rows - 2, 3) = "GROSS"
            .ColWidth(3) = 1500
            .ColAlignmentHeader(3) = 7
            .ColAlignment(3) = 7
            '5 cell i.e. the fifth cell in the row 
            'columns can be resized or autosized according to our wish
            .TextMatrix(.Rows - 2, 4) = "PRINTED"
            .ColWidth(4) = 1000
            .ColAlignmentHeader(4) = 7
            .ColAlignment(4) = 7
        End With
        Dim GREFCOL As String()
        ' Tokens are compared below only after UCase, without trimming, so ' TOUT' with a leading
        ' space matches no branch. A token that matches no kind adds nothing to the query.
        GREFCOL = Split(FromTbl, ",")
        Dim i As Integer
        Dim WHR As String
        ' The filter is appended inside each branch's WHERE, so it applies to each kind
        ' separately, and a null printcopy counts as not printed. For an rptType other than 0 to
        ' 2, WHR stays Nothing, which & treats as empty text, so the rows are the same as for 2.
        If rptType = 0 Then
            WHR = " and a.printcopy>0 "
        ElseIf rptType = 1 Then
            WHR = " and (a.printcopy=0 or a.printcopy is null) "
        ElseIf rptType = 2 Then
            WHR = ""
        End If

        Dim MRST1 As New ADODB.Recordset
        Dim clmnheadertext As String
        Dim clmnheaders As String()
        ' Colon-separated pairs passed to AS_GetTypeOfTheTable_200911 for each requested kind. The
        ' text before each colon matches one of the tokens tested in the loop below.
        clmnheadertext = "SALE:SALE,TOUT:TOUT,PACKING SLIP:SP,PURCHASE:PURCHASE,TIN:TIN,SAMPLE:SAMPLE,CREDIT NOTE:CDT,DEBIT NOTE:DBT,MONEY RECEIPT:MONEY RECEIPT,VOUCHER:VOUCHER,JOURNAL:JOURNAL,MULTI VOUCHER:MULTI VOUCHER,PURCHASE CHALLAN:CHLN,REPLACEMENT IN:RPLIN,REPLACEMENT OUT:RPLOUT,QUOTATION:QUOT,PURCHASE ORDER:PORD,SALE ORDER:SORD,BREAKAGE:BREAKAGE,SHORTAGE:SHORTAGE,SURPLUS:SURPLUS,HOLD:HOLD,RELEASE:RELEASE"
        clmnheaders = Split(clmnheadertext, ",")
        Dim SQL0 As String = ""
        ' Each pass appends one SELECT for one token. The first one starts SQL0 and later ones are
        ' prefixed with ' union ', so every branch must return the same eight columns in the same
        ' order: nos, Type, sl, sdate, xdate, pname, gross, printcopy. UNION matches columns by
        ' position, takes their names from the first branch and removes duplicate rows, so listing
        ' a kind twice adds no extra rows.
        For i = LBound(GREFCOL) To UBound(GREFCOL)
            Dim clm As String = ""
            Dim ClmStr As String = ""
            ' The returned value is wrapped as a quoted SQL literal with a trailing hyphen and put
            ' in front of each document number. If it returned ABC, an invoice numbered 105 would
            ' show as ABC-105.
            clm = AS_GetTypeOfTheTable_200911(constring, GREFCOL(i), clmnheadertext)
            clm = Trim("'" & clm & "-" & "'")

            ' The token is written as given, so its own spelling and case become the group header
            ' text, while the branch choice below uses the upper-cased form.
            ClmStr = "'" & GREFCOL(i) & "' as Type,"
            ' nos is a fixed number per kind and drives the final sort. Groups therefore appear in
            ' that numeric order (SALE 1, TOUT 2, CREDIT NOTE 7, MONEY RECEIPT 9 and so on),
            ' whatever order FromTbl lists them in.
            If UCase(GREFCOL(i)) = "SALE" Then
                If SQL0 = "" Then
                    ' Date literals use the #...# form, and the escaped slashes in MM\/dd\/yyyy
                    ' keep a literal slash whatever the regional separator, giving the month-first
                    ' order these literals are read in. BETWEEN includes both ends of the range.
                    ' Party is on the left of the join, but the WHERE on a.invdate drops parties
                    ' with no sale, so only sale rows remain.
                    SQL0 = "Select 1 as Nos, " & ClmStr & clm & "+trim(a.invno) as sl, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate,b.pname,a.gross,a.printcopy from party b left outer join sale a on b.pcode=a.pcode where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & WHR
                Else
                    SQL0 = SQL0 & " union Select 1 as nos, " & ClmStr & clm & "+trim(a.invno) as sl, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate,b.pname,a.gross,a.printcopy from party b left outer join sale a on b.pcode=a.pcode where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & WHR
                End If
            ElseIf UCase(GREFCOL(i)) = "TOUT" Then
                If SQL0 = "" Then
                    SQL0 = "SELECT 2 as nos," & ClmStr & clm & "+trim(a.invno) as sl, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (transferout a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & WHR
                Else
                    SQL0 = SQL0 & " union SELECT 2 as nos," & ClmStr & clm & "+trim(a.invno) as sl, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (transferout a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & WHR
                End If
            ElseIf UCase(GREFCOL(i)) = "PACKING SLIP" Then
                If SQL0 = "" Then
                    SQL0 = "SELECT 3 as nos," & ClmStr & clm & "+ trim(a.invno) AS sl, format(a.invdate,'dd/mm/yy') AS sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (pack a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & WHR
                Else
                    SQL0 = SQL0 & " union SELECT 3 as nos, " & ClmStr & clm & "+ trim(a.invno) AS sl, format(a.invdate,'dd/mm/yy') AS sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (pack a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & WHR
                End If
            ElseIf UCase(GREFCOL(i)) = "PURCHASE" Then
                If SQL0 = "" Then
                    ' sl joins the serial number and the supplier's invoice number with '::', and
                    ' sdate joins both dates the same way, so serial 12 with invoice A7 gives the
                    ' prefix followed by 12::A7. The range is tested on a.sdate, which is also the
                    ' sort date.
                    SQL0 = "SELECT 4 as nos," & ClmStr & clm & "+trim(a.sno) + '::' + trim(a.invno) AS sl, format(a.sdate, 'dd/MM/yy') + '::' + format(a.invdate, 'dd/MM/yy') AS sdate,a.sdate as xdate, b.pname, a.gross, a.PrintCopy FROM (purchase a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.sdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & WHR
                Else
                    SQL0 = SQL0 & " union SELECT 4 as nos," & ClmStr & clm & "+trim(a.sno) + '::' + trim(a.invno) AS sl, format(a.sdate, 'dd/MM/yy') + '::' + format(a.invdate, 'dd/MM/yy') AS sdate,a.sdate as xdate, b.pname, a.gross, a.PrintCopy FROM (purchase a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.sdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & WHR
                End If
            ElseIf UCase(GREFCOL(i)) = "TIN" Then
                If SQL0 = "" Then
                    ' Here str() turns the numeric sno into text before the join. Rows are
                    ' filtered on a.sdate but sorted within the group by a.invdate through xdate.
                    SQL0 = "SELECT 5 as nos," & ClmStr & clm & "+trim(str(a.sno)) + '::' + trim(a.invno) AS sl, format(a.sdate, 'dd/MM/yy') + '::' + format(a.invdate, 'dd/MM/yy') AS sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (transferin a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.sdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & WHR
                Else
                    SQL0 = SQL0 & " union SELECT 5 as nos," & ClmStr & clm & "+trim(str(a.sno)) + '::' + trim(a.invno) AS sl, format(a.sdate, 'dd/MM/yy') + '::' + format(a.invdate, 'dd/MM/yy') AS sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (transferin a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.sdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & WHR
                End If
            ElseIf UCase(GREFCOL(i)) = "SAMPLE" Then
                If SQL0 = "" Then
                    SQL0 = "SELECT 6 as nos," & ClmStr & clm & "+trim(a.invno) as sl, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (sample a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & WHR
                Else
                    SQL0 = SQL0 & " union SELECT 6 as nos," & ClmStr & clm & "+trim(a.invno) as sl, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (sample a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & WHR
                End If
            ElseIf UCase(GREFCOL(i)) = "CREDIT NOTE" Then
                If SQL0 = "" Then
                    ' Credit and debit notes keep their number and date in creditno and
                    ' creditdate, which supply sl, the display date, the sort date and the range
                    ' test.
                    SQL0 = "SELECT 7 as nos," & ClmStr & clm & "+trim(a.creditno) as sl, format(a.creditdate,'dd/mm/yy') as sdate , a.creditdate as xdate,b.pname, a.gross, a.PrintCopy FROM (credit a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.creditdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & WHR
                Else
                    ' The display date is aliased creditdate here, but this form is only used
                    ' after another branch, and UNION takes column names from the first branch, so
                    ' the outer query still reads it as sdate.
                    SQL0 = SQL0 & " union SELECT 7 as nos," & ClmStr & clm & "+trim(a.creditno) as sl, format(a.creditdate,'dd/mm/yy') as creditdate ,a.creditdate as xdate, b.pname, a.gross, a.PrintCopy FROM (credit a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.creditdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & WHR
                End If
            ElseIf UCase(GREFCOL(i)) = "DEBIT NOTE" Then
                If SQL0 = "" Then
                    SQL0 = "SELECT 8 as nos," & ClmStr & clm & "+trim(a.creditno) as sl, format(a.creditdate,'dd/mm/yy') as sdate , a.creditdate as xdate,b.pname, a.gross, a.PrintCopy FROM (debit a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.creditdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & WHR
                Else
                    SQL0 = SQL0 & " union SELECT 8 as nos," & ClmStr & clm & "+trim(a.creditno) as sl, format(a.creditdate,'dd/mm/yy') as sdate,a.creditdate as xdate, b.pname, a.gross, a.PrintCopy FROM (debit a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.creditdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & WHR
                End If
            ElseIf UCase(GREFCOL(i)) = "PURCHASE CHALLAN" Then
                If SQL0 = "" Then
                    ' Same layout as the TIN branch: filtered on sdate, sorted by invdate.
                    SQL0 = "SELECT 13 as nos," & ClmStr & clm & "+trim(str(a.sno)) + '::' + trim(a.invno) AS sl, format(a.sdate, 'dd/mm/yy') + '::' + format(a.invdate, 'dd/mm/yy') AS sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (challan a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.sdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & WHR
                Else
                    SQL0 = SQL0 & " union SELECT 13 as nos," & ClmStr & clm & "+trim(str(a.sno)) + '::' + trim(a.invno) AS sl, format(a.sdate, 'dd/mm/yy') + '::' + format(a.invdate, 'dd/mm/yy') AS sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (challan a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.sdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & WHR
                End If
            ElseIf UCase(GREFCOL(i)) = "REPLACEMENT IN" Then
                If SQL0 = "" Then
                    SQL0 = "SELECT 14 as nos," & ClmStr & clm & "+trim(str(a.creditno)) as sl, format(a.creditdate,'dd/mm/yy') as sdate, a.creditdate as xdate,b.pname, a.gross, a.PrintCopy FROM (replacein a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.creditdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & WHR
                Else
                    SQL0 = SQL0 & " union SELECT 14 as nos," & ClmStr & clm & "+trim(str(a.creditno)) as sl, format(a.creditdate,'dd/mm/yy') as sdate,a.creditdate as xdate, b.pname, a.gross, a.PrintCopy FROM (replacein a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.creditdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & WHR
                End If
            ElseIf UCase(GREFCOL(i)) = "REPLACEMENT OUT" Then
                If SQL0 = "" Then
                    SQL0 = "SELECT 15 as nos," & ClmStr & clm & "+trim(str(a.invno)) as sl, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (replaceout a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & WHR
                Else
                    SQL0 = SQL0 & " union SELECT 15 as nos," & ClmStr & clm & "+trim(str(a.invno)) as sl, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (replaceout a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & WHR
                End If
            ElseIf UCase(GREFCOL(i)) = "QUOTATION" Then
                If SQL0 = "" Then
                    SQL0 = "SELECT 16 as nos," & ClmStr & clm & "+trim(a.invno) as sl, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (quotation a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & WHR
                Else
                    SQL0 = SQL0 & " union SELECT 16 as nos," & ClmStr & clm & "+trim(a.invno) as sl, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (quotation a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & WHR
                End If
            ElseIf UCase(GREFCOL(i)) = "PURCHASE ORDER" Then
                If SQL0 = "" Then
                    ' Orders keep their date in a column named date, bracketed because date is a
                    ' reserved word in Access SQL. sl holds only the serial number.
                    SQL0 = "SELECT 17 as nos," & ClmStr & clm & "+trim(str(a.sno)) as sl, format(a.[date],'dd/mm/yy') as sdate,a.[date] as xdate, b.pname, a.gross, a.PrintCopy FROM (companyorder a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.[date] between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & WHR
                Else
                    SQL0 = SQL0 & " union SELECT 17 as nos," & ClmStr & clm & "+trim(str(a.sno)) as sl, format(a.[date],'dd/mm/yy') as sdate,a.[date] as xdate, b.pname, a.gross, a.PrintCopy FROM (companyorder a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.[date] between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & WHR
                End If
            ElseIf UCase(GREFCOL(i)) = "SALE ORDER" Then
                If SQL0 = "" Then
                    SQL0 = "SELECT 18 as nos," & ClmStr & clm & "+trim(str(a.sno)) as sl, format(a.[date],'dd/mm/yy') as sdate,a.[date] as xdate, b.pname, a.gross, a.PrintCopy FROM (orderin a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.[date] between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & WHR
                Else
                    SQL0 = SQL0 & " union SELECT 18 as nos," & ClmStr & clm & "+trim(str(a.sno)) as sl, format(a.[date],'dd/mm/yy') as sdate,a.[date] as xdate, b.pname, a.gross, a.PrintCopy FROM (orderin a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.[date] between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & WHR
                End If
            ElseIf UCase(GREFCOL(i)) = "BREAKAGE" Then
                If SQL0 = "" Then
                    ' Stock adjustment kinds return an empty pname, so the PARTY NAME column stays
                    ' blank even though party is joined.
                    SQL0 = "SELECT 19 as nos," & ClmStr & clm & "+trim(str(a.invno)) as sl, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, '' AS pname, a.gross, a.PrintCopy FROM (breakage a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & WHR
                Else
                    SQL0 = SQL0 & " union SELECT 19 as nos," & ClmStr & clm & "+trim(str(a.invno)) as sl, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, '' AS pname, a.gross, a.PrintCopy FROM (breakage a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & WHR
                End If
            ElseIf UCase(GREFCOL(i)) = "SHORTAGE" Then
                If SQL0 = "" Then
                    SQL0 = "SELECT 20 as nos," & ClmStr & clm & "+trim(str(a.invno)) as sl, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, '' AS pname, a.gross, a.PrintCopy FROM (shortage a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & WHR
                Else
                    SQL0 = SQL0 & " union SELECT 20 as nos," & ClmStr & clm & "+trim(str(a.invno)) as sl, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, '' AS pname, a.gross, a.PrintCopy FROM (shortage a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & WHR
                End If
            ElseIf UCase(GREFCOL(i)) = "SURPLUS" Then
                If SQL0 = "" Then
                    SQL0 = "SELECT 21 as nos," & ClmStr & clm & "+trim(str(a.invno)) as sl, format(a.invdate,'dd/mm/yy') as sdate, a.invdate as xdate,'' AS pname, a.gross, a.PrintCopy FROM (surplus a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & WHR
                Else
                    SQL0 = SQL0 & " union SELECT 21 as nos," & ClmStr & clm & "+trim(str(a.invno)) as sl, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, '' AS pname, a.gross, a.PrintCopy FROM (surplus a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & WHR
                End If
            ElseIf UCase(GREFCOL(i)) = "HOLD" Then
                If SQL0 = "" Then
                    ' HOLD and RELEASE follow the sale layout, with the invoice number turned into
                    ' text by str().
                    SQL0 = "SELECT 22 as nos," & ClmStr & clm & "+trim(str(a.invno)) as sl, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (hold  a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & WHR
                Else
                    SQL0 = SQL0 & " union SELECT 22 as nos," & ClmStr & clm & "+trim(str(a.invno)) as sl, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (hold  a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & WHR
                End If
            ElseIf UCase(GREFCOL(i)) = "RELEASE" Then
                If SQL0 = "" Then
                    SQL0 = "SELECT 23 as nos," & ClmStr & clm & "+trim(str(a.invno)) as sl, format(a.invdate,'dd/mm/yy') as sdate, a.invdate as xdate,b.pname, a.gross, a.PrintCopy FROM (release a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & WHR
                Else
                    SQL0 = SQL0 & " union SELECT 23 as nos," & ClmStr & clm & "+trim(str(a.invno)) as sl, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (release a LEFT OUTER JOIN party b ON a.pcode = b.pcode) where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & WHR
                End If
          ElseIf UCase(GREFCOL(i)) = "MONEY RECEIPT" Then
            If SQL0 = "" Then
              ' Receipts are read from the header table a, with moneydetail lines c and party b
              ' joined through right outer joins. Only credit lines pass the WHERE, and each
              ' line's cramount becomes gross. A receipt with credit lines for two parties
              ' therefore gives two rows with the same sl, and DISTINCT removes only exact
              ' repeats.
              SQL0 = "SELECT DISTINCT 9 as nos," & ClmStr & clm & "+trim(a.mno) AS sl, format(a.mdate,'dd/mm/yy') as sdate,a.mdate as xdate, b.pname,c.cramount as gross, a.PrintCopy  FROM ((party b RIGHT OUTER JOIN moneydetail c ON b.pcode = c.pcode) RIGHT OUTER JOIN [money] a ON c.mno = a.mno) WHERE (c.acctype = 'Cr') and a.mdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "#" & WHR
            Else
              SQL0 = SQL0 & " union SELECT DISTINCT 9 as nos," & ClmStr & clm & "+trim(a.mno) AS sl, format(a.mdate,'dd/mm/yy') as sdate,a.mdate as xdate, b.pname,c.cramount as gross, a.PrintCopy  FROM ((party b RIGHT OUTER JOIN moneydetail c ON b.pcode = c.pcode) RIGHT OUTER JOIN [money] a ON c.mno = a.mno) WHERE (c.acctype = 'Cr') and a.mdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "#" & WHR
            End If
          ElseIf UCase(GREFCOL(i)) = "VOUCHER" Then
            If SQL0 = "" Then
              ' Vouchers mirror receipts but keep only debit lines and show dramount as gross.
              SQL0 = "SELECT DISTINCT 10 as nos," & ClmStr & clm & "+trim(a.mno) as sl, format(a.mdate,'dd/mm/yy') as sdate,a.mdate as xdate, b.pname, c.dramount as gross, a.PrintCopy FROM   ((party b RIGHT OUTER JOIN voucherdetail c ON b.pcode = c.pcode) RIGHT OUTER JOIN voucher a ON c.mno = a.mno) WHERE (c.acctype = 'Dr') and a.mdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "#" & WHR
            Else
              SQL0 = SQL0 & " union SELECT DISTINCT 10 as nos," & ClmStr & clm & "+trim(a.mno) as sl, format(a.mdate,'dd/mm/yy') as sdate,a.mdate as xdate, b.pname, c.dramount as gross, a.PrintCopy FROM   ((party b RIGHT OUTER JOIN voucherdetail c ON b.pcode = c.pcode) RIGHT OUTER JOIN voucher a ON c.mno = a.mno) WHERE (c.acctype = 'Dr') and a.mdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "#" & WHR
            End If
          ElseIf UCase(GREFCOL(i)) = "JOURNAL" Then
            If SQL0 = "" Then
              ' Gives one row per combination of date, party name and printcopy. Detail lines are
              ' limited to debit lines for parties whose accounttype is 1 or 2, and first() picks
              ' one number and one debit amount from each group, so two journals for the same
              ' party on the same day collapse into one row. WHR sits before GROUP BY because it
              ' filters single rows, not groups.
              SQL0 = "SELECT 11 as nos," & ClmStr & clm & "+first(trim(a.mno)) as sl, format(a.mdate,'dd/mm/yy') as sdate,a.mdate as xdate, b.pname, first(c.dramount) as gross,a.PrintCopy FROM (journal a LEFT JOIN journaldetail c ON a.mno = c.mno) LEFT JOIN party b ON c.pcode = b.pcode where c.acctype='Dr' and b.accounttype in (1,2) and a.mdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & WHR & " group by a.mdate , b.pname, a.PrintCopy"
            Else
              SQL0 = SQL0 & " union SELECT 11 as nos," & ClmStr & clm & "+first(trim(a.mno)) as sl, format(a.mdate,'dd/mm/yy') as sdate,a.mdate as xdate, b.pname, first(c.dramount) as gross,a.PrintCopy FROM (journal a LEFT JOIN journaldetail c ON a.mno = c.mno) LEFT JOIN party b ON c.pcode = b.pcode where c.acctype='Dr' and b.accounttype in (1,2) and a.mdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & WHR & " group by a.mdate , b.pname, a.PrintCopy"
            End If
          ElseIf UCase(GREFCOL(i)) = "MULTI VOUCHER" Then
            If SQL0 = "" Then
              ' Same grouping as JOURNAL, read from mjournal and mjournaldetail.
              SQL0 = "SELECT 12 as nos," & ClmStr & clm & "+first(trim(a.mno)) as sl, format(a.mdate,'dd/mm/yy') as sdate,a.mdate as xdate, b.pname, first(c.dramount) as gross,a.PrintCopy FROM (mjournal a LEFT JOIN mjournaldetail c ON a.mno = c.mno) LEFT JOIN party b ON c.pcode = b.pcode where c.acctype='Dr' and b.accounttype in (1,2) and a.mdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & WHR & " group by a.mdate , b.pname, a.PrintCopy"
            Else
              SQL0 = SQL0 & " union SELECT 12 as nos," & ClmStr & clm & "+first(trim(a.mno)) as sl, format(a.mdate,'dd/mm/yy') as sdate,a.mdate as xdate, b.pname, first(c.dramount) as gross,a.PrintCopy FROM (mjournal a LEFT JOIN mjournaldetail c ON a.mno = c.mno) LEFT JOIN party b ON c.pcode = b.pcode where c.acctype='Dr' and b.accounttype in (1,2) and a.mdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# " & WHR & " group by a.mdate , b.pname, a.PrintCopy"
            End If
          End If
        Next i
        ' No token matched a kind. The grid keeps only its caption row and blank spacer, and the
        ' form is neither relabelled nor shown.
        If SQL0 = "" Then
            mconn.Close()
            Exit Sub
        End If
        Dim SQL As String = ""
        ' Wrapping the union in a derived table lets one ORDER BY sort all branches: first by nos,
        ' which keeps each kind together, then by xdate, the real date value. sdate is text in
        ' dd/mm/yy form and would sort by day first.
        SQL = "Select nos,type,sl,sdate,xdate,pname,gross,printcopy from " & "(" & SQL0 & ")" & " order by nos,xdate"
        ' A static cursor makes RecordCount return the real row count used by the check below and
        ' by the grand total. A forward-only cursor would report -1.
        MRST1.Open(SQL, mconn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If MRST1.RecordCount > 0 Then
            Dim ckstr As String = ""
            While Not MRST1.EOF
                ' A new group begins whenever the Type value differs from the previous row's.
                ' Because rows are sorted by nos, each kind arrives as one unbroken run.
                If (ckstr = "" Or ckstr <> MRST1.Fields("type").Value) Then
                    If (ckstr <> "") Then
                        ' Before the new group opens, the previous one gets a 'Total: n' row, but
                        ' only when it held more than one document, and n counts rows, not
                        ' amounts. A group of 3 sales adds a row reading Total: 3, while a group
                        ' of 1 adds none.
                        If (childcnt > 1) Then
                            myform.mshflexgrid1.Rows = myform.mshflexgrid1.Rows + 1
                            myform.mshflexgrid1.TextMatrix(myform.mshflexgrid1.Rows - 1, 0) = "Total: " & childcnt & ""
                            If (chilelevelrows = "") Then
                                ' The new row's index is Rows - 1, appended to the list for
                                ' styling after the loop.
                                chilelevelrows = myform.mshflexgrid1.Rows - 1
                            Else
                                chilelevelrows = chilelevelrows & "," & myform.mshflexgrid1.Rows - 1
                            End If
                        End If
                    End If
                    ' The header row shows the kind name in column 0 only, and its index goes into
                    ' mainlevelrows. With the caption at row 0 and the spacer at row 1, the first
                    ' header lands at row 2 and its first document at row 3.
                    myform.mshflexgrid1.Rows = myform.mshflexgrid1.Rows + 1
                    myform.mshflexgrid1.TextMatrix(myform.mshflexgrid1.Rows - 1, 0) = MRST1.Fields("type").Value
                    If (mainlevelrows = "") Then
                        mainlevelrows = myform.mshflexgrid1.Rows - 1
                    Else
                        mainlevelrows = mainlevelrows & "," & myform.mshflexgrid1.Rows - 1
                    End If
                    ckstr = MRST1.Fields("type").Value
                    ' childcnt restarts for the new group. maincnt counts groups and later decides
                    ' whether a grand total is shown.
                    childcnt = 0
                    maincnt = maincnt + 1
                End If
                cnt = cnt + 1
                myform.mshflexgrid1.Rows = myform.mshflexgrid1.Rows + 1
                myform.mshflexgrid1.TextMatrix(myform.mshflexgrid1.Rows - 1, 0) = MRST1.Fields("sl").Value
                myform.mshflexgrid1.TextMatrix(myform.mshflexgrid1.Rows - 1, 1) = MRST1.Fields("sdate").Value
                ' A document with no matching party has a null pname, shown as blank. A null
                ' printcopy is shown as 0, in line with the not-printed filter.
                myform.mshflexgrid1.TextMatrix(myform.mshflexgrid1.Rows - 1, 2) = IIf(IsDBNull(MRST1.Fields("pname").Value), "", MRST1.Fields("pname").Value)
                ' gross always shows two decimals, so 1234.5 becomes 1234.50.
                myform.mshflexgrid1.TextMatrix(myform.mshflexgrid1.Rows - 1, 3) = Format(MRST1.Fields("gross").Value, "#0.00")
                myform.mshflexgrid1.TextMatrix(myform.mshflexgrid1.Rows - 1, 4) = IIf(IsDBNull(MRST1.Fields("printcopy").Value), 0, MRST1.Fields("printcopy").Value)
                childcnt = childcnt + 1
                grosstotal = grosstotal + MRST1.Fields("gross").Value
                MRST1.MoveNext()
            End While
            ' The loop only closes a group when the next one starts, so the last group's count row
            ' is added here, under the same more-than-one rule.
            If (childcnt > 1) Then
                myform.mshflexgrid1.Rows = myform.mshflexgrid1.Rows + 1
                myform.mshflexgrid1.TextMatrix(myform.mshflexgrid1.Rows - 1, 0) = "Total: " & childcnt & ""
                If (chilelevelrows = "") Then
                    chilelevelrows = myform.mshflexgrid1.Rows - 1
                Else
                    chilelevelrows = chilelevelrows & "," & myform.mshflexgrid1.Rows - 1
                End If
            End If
            ' A grand total is added only when there are at least two groups. Three rows are added
            ' and the text goes in the middle one, leaving a blank row on each side. The figure is
            ' RecordCount, the number of documents across all groups, and the cell is styled at
            ' once because its index is not kept in mainlevelrows.
            If (maincnt > 1) Then
                myform.mshflexgrid1.Rows = myform.mshflexgrid1.Rows + 3
                myform.mshflexgrid1.TextMatrix(myform.mshflexgrid1.Rows - 2, 0) = "Grand Total: " & MRST1.RecordCount & ""
                myform.mshflexgrid1.Row = myform.mshflexgrid1.Rows - 2
                myform.mshflexgrid1.Col = 0
                myform.mshflexgrid1.CellFontBold = True
                myform.mshflexgrid1.CellBackColor = Color.Yellow
            End If
        End If
        MRST1.Close()
        Dim j As Long = 0
        Dim myarr As String()
        ' Cell styling needs Row and Col set to pick a cell first, so it is done here after all
        ' rows exist. The indexes come back as strings and are converted when assigned to Row.
        myarr = Split(chilelevelrows, ",")
        Dim Myarr1 As String()
        Myarr1 = Split(mainlevelrows, ",")
        ' Split of an empty string still yields one empty element, so this check stops an empty
        ' entry from being set as Row when no group held more than one document.
        If chilelevelrows <> "" Then
            For j = LBound(myarr) To UBound(myarr)
                myform.mshflexgrid1.Row = myarr(j)
                myform.mshflexgrid1.Col = 0
                myform.mshflexgrid1.CellFontItalic = True
                myform.mshflexgrid1.CellFontBold = True
            Next j
        End If
        j = 0
        ' Each group header is made bold on yellow. With mainlevelrows '2,6', rows 2 and 6 are
        ' styled.
        For j = LBound(Myarr1) To UBound(Myarr1)
            myform.mshflexgrid1.Row = Myarr1(j)
            myform.mshflexgrid1.Col = 0
            myform.mshflexgrid1.CellFontBold = True
            myform.mshflexgrid1.CellBackColor = Color.Yellow
        Next j
        ' Freezing row 0 as the header is done last, once all rows are in place. Fixed columns
        ' stay at zero so every column scrolls.
        myform.mshflexgrid1.FixedRows = 1
        myform.mshflexgrid1.FixedCols = 0
        ' Selects row 2, the first group header, when data exists, and otherwise the blank spacer
        ' row 1.
        If myform.mshflexgrid1.Rows > 2 Then
            myform.mshflexgrid1.Row = 2
        Else
            myform.mshflexgrid1.Row = 1
        End If
        myform.mshflexgrid1.Col = 0
        ' The caption names the same filter chosen for WHR and shows the range day first, unlike
        ' the month-first form used in the SQL.
        If rptType = 0 Then
            myform.label3.Text = "Invoice Print Report (Printed) From: " & Format(ReportFromDate, "dd/MM/yy") & " To: " & Format(EndDate, "dd/MM/yy")
        ElseIf rptType = 1 Then
            myform.label3.Text = "Invoice Print Report (Not Printed) From: " & Format(ReportFromDate, "dd/MM/yy") & " To: " & Format(EndDate, "dd/MM/yy")
        ElseIf rptType = 2 Then
            myform.label3.Text = "Invoice Print Report (All) From: " & Format(ReportFromDate, "dd/MM/yy") & " To: " & Format(EndDate, "dd/MM/yy")
        End If
        myform.Text = "Invoice Print Report"
        ' The form is shown before the connection is closed. The recordset was already closed
        ' after the read.
        myform.Show()
        ' The state check avoids calling Close on a connection whose Open failed and was passed
        ' over by On Error Resume Next.
        If mconn.State = ADODB.ObjectStateEnum.adStateOpen Then
            mconn.Close()
        End If
    End Sub
End Class
