' Builds and shows a register of business documents dated between ReportFromDate and EndDate, with
' the print count of each, in the MSHFlexGrid1 grid of the passed form. The caller names the
' document kinds in a comma-separated list. For each recognised kind one SELECT is appended to a
' growing UNION query, and every SELECT returns the same columns: a fixed group number, a display
' number, a date text, a date and a number for sorting, the party name, an amount and the print
' count. An outer query picks and orders the displayed columns. Its result is bound to the grid
' and a count row is added. The form's title label, caption and user log are then set and the form
' is shown. One ADODB connection, opened from the connection string, serves the whole run and is
' closed on each way out once its state reads open.
Imports ADODB
Imports System.Drawing.Printing

Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' myform must expose MSHFlexGrid1, Label3, Text and Show. rptType picks the print filter: 0
    ''' for printed, 1 for not printed, 2 for all. FromTbl is the list of document kinds, for
    ''' example "SALE,TOUT,VOUCHER".
    ''' </summary>
    Sub as_invoiceprintingreport_WithoutGrouping_200911(ByVal myform As Object, ByVal constring As String, ByVal rptType As Integer, ByVal FromTbl As String)
        Dim LastSlNo As Integer
        ' While this is in force, a statement that raises an error is skipped and the next one
        ' runs. A failed open or query therefore does not stop the method, and later steps work on
        ' whatever state was left behind.
        On Error Resume Next
        Dim MyClsPmsErrorLog As New clsPmsErrorLog
        Dim oclscon As New Connection
        ' The connection is opened before any query text is built. Every exit path below closes it
        ' when its state is still open.
        oclscon.Open(constring)

        With myform
            ' Members used inside this nested With belong to myform.MSHFlexGrid1. Lines after its
            ' End With act on the form itself.
            With .MSHFlexGrid1
                ' Clearing fixed rows and all rows first discards whatever an earlier run left in
                ' the grid, so the header always starts at row 0.
                .FixedRows = 0
                .Rows = 0
                .FixedCols = 0
                .set_Cols(5)
                ' With Rows reset to 0, adding 2 gives rows 0 and 1, so Rows - 2 in the calls that
                ' follow addresses row 0, the header row. The text columns get alignment value 1
                ' and the GROSS and PRINTED columns get 7.
                .Rows = .Rows + 2
                .set_TextMatrix(.Rows - 2, 0, "NO")
                .set_ColWidth(0, 2000)
                .set_ColAlignmentHeader(0, 1)
                .set_ColAlignment(0, 1)
                .set_TextMatrix(.Rows - 2, 1, "DATE")
                .set_ColWidth(1, 2500)
                .set_ColAlignmentHeader(1, 1)
                .set_ColAlignment(1, 1)
                .set_TextMatrix(.Rows - 2, 2, "PARTY NAME")
                .set_ColWidth(2, 2500)
                .set_ColAlignmentHeader(2, 1)
                .set_ColAlignment(2, 1)
                .set_TextMatrix(.Rows - 2, 3, "GROSS")
                .set_ColWidth(3, 1500)
                .set_ColAlignmentHeader(3, 7)
                .set_ColAlignment(3, 7)
                .set_TextMatrix(.Rows - 2, 4, "PRINTED")
                .set_ColWidth(4, 1000)
                .set_ColAlignmentHeader(4, 7)
                .set_ColAlignment(4, 7)
                ' Marking row 0 as fixed keeps the captions as a header once data rows exist below
                ' them.
                .FixedRows = 1

                Dim JatraTable() As String
                ' Entries are later compared through UCase only, without trimming. "sale"
                ' therefore matches SALE, but " TOUT" with a leading space matches nothing and
                ' adds no rows.
                JatraTable = Split(FromTbl, ",")

                Dim i As Integer
                Dim Condi As String
                ' Condi is appended to the WHERE clause of every branch, so one print filter
                ' applies to all document kinds. For a rptType other than 0, 1 or 2 it is never
                ' assigned, concatenates as an empty string and gives the same rows as 2.
                If rptType = 0 Then
                    Condi = " and a.printcopy>0 "
                Else
                    If rptType = 1 Then
                        Condi = " and (a.printcopy=0 or a.printcopy is null) "
                    ElseIf rptType = 2 Then
                        Condi = ""
                    End If
                End If

                ' rsReg is opened on the shared connection further down, and its rows are handed
                ' to the grid.
                Dim rsReg As New ADODB.Recordset
                Dim DbNm As String
                ' Colon-separated pairs of document kind and short code. The whole string is
                ' passed with each list entry to AS_GetTypeOfTheTable_200911.
                DbNm = "SALE:SALE,TOUT:TOUT,PACKING SLIP:SP,PURCHASE:PURCHASE,TIN:TIN,SAMPLE:SAMPLE,CREDIT NOTE:CDT,DEBIT NOTE:DBT,MONEY RECEIPT:MONEY RECEIPT,VOUCHER:VOUCHER,JOURNAL:JOURNAL,MULTI VOUCHER:MULTI VOUCHER,PURCHASE CHALLAN:CHLN,REPLACEMENT IN:RPLIN,REPLACEMENT OUT:RPLOUT,QUOTATION:QUOT,PURCHASE ORDER:PORD,SALE ORDER:SORD,BREAKAGE:BREAKAGE,SHORTAGE:SHORTAGE,SURPLUS:SURPLUS,HOLD:HOLD,RELEASE:RELEASE"
                Dim strAryDbNm() As String
                strAryDbNm = Split(DbNm, ",")
                Dim StrSql As String, StrSql1 As String
                StrSql = ""
                ' Each list entry adds at most one SELECT. The first recognised kind starts StrSql
                ' and every later one is joined with UNION, which is why each branch tests StrSql
                ' = "" before choosing its text. A kind listed twice produces an identical SELECT,
                ' and UNION drops the duplicate rows. Entry order does not decide output order,
                ' because the final ORDER BY sorts on each branch's fixed nos value. Every branch
                ' must keep the same column order, since the UNION takes its column names from the
                ' first SELECT.
                For i = LBound(JatraTable) To UBound(JatraTable)
                    Dim PrefixA As String
                    PrefixA = ""
                    ' The returned value becomes an SQL string literal followed by a hyphen, which
                    ' each branch puts in front of the document number. If it returned S, PrefixA
                    ' would be 'S-' and invoice 125 would show as S-125.
                    PrefixA = "'" & AS_GetTypeOfTheTable_200911(constring, JatraTable(i), DbNm) & "-" & "'"
                    PrefixA = Trim(PrefixA)
                    Dim TypeS As String
                    TypeS = ""
                    ' Adds a constant Type column holding the list entry as typed, so every SELECT
                    ' in the UNION carries the same number of columns in the same positions.
                    TypeS = "'" & JatraTable(i) & "'" & " " & "as Type" & ","
                    ' Only the SALE branch strips a leading part from the number before sorting;
                    ' all other kinds apply val to their whole number column.
                    If UCase(JatraTable(i)) = "SALE" Then
                        Dim InvNoFrom As Integer
                        ' The length returned here is skipped by mid, so ano sorts on what follows
                        ' it. With a length of 3 and invno ABC125, mid starts at position 4 and
                        ' gives 125, and val turns that into the number 125.
                        InvNoFrom = AS_GetBillSeriesLength_210911(constring, "SALE")
                        If StrSql = "" Then
                            ' This branch starts from party and left-joins sale, but the WHERE
                            ' test on a.invdate drops party rows that have no sale, so only sales
                            ' in range remain. Dates are written as #MM/dd/yyyy# literals, with
                            ' the slashes escaped so Format puts literal slashes in, and between
                            ' includes both end dates.
                            StrSql = "Select 1 as Nos, " & TypeS & PrefixA & "+" & "trim(a.invno) as sl,val(mid(a.invno," & InvNoFrom + 1 & ",len(a.invno))) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate,b.pname,a.gross,a.printcopy" & " " & "from party b left outer join sale a on b.pcode=a.pcode where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#" & " " & "and" & " " & "#" & Format(EndDate, "MM\/dd\/yyyy") & "# " & Condi
                        Else
                            StrSql = StrSql & " " & "union " & "Select 1 as nos, " & TypeS & PrefixA & "+" & "trim(a.invno) as sl,val(mid(a.invno," & InvNoFrom + 1 & ",len(a.invno))) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate,b.pname,a.gross,a.printcopy" & " " & "from party b left outer join sale a on b.pcode=a.pcode where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#" & " " & "and" & " " & "#" & Format(EndDate, "MM\/dd\/yyyy") & "# " & Condi
                        End If
                    ElseIf UCase(JatraTable(i)) = "TOUT" Then
                        If StrSql = "" Then
                            ' Rows come from transferout, joined to party so a missing party
                            ' leaves pname empty instead of dropping the row. Group number 2
                            ' places them right after sales, and the whole invno is used as the
                            ' numeric sort key.
                            StrSql = "SELECT 2 as nos," & TypeS & PrefixA & "+ " & "trim(a.invno) as sl, val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (transferout a LEFT OUTER JOIN party b ON a.pcode = b.pcode)" & " " & "where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#" & " " & "and" & " " & "#" & Format(EndDate, "MM\/dd\/yyyy") & "# " & Condi
                        Else
                            StrSql = StrSql & " " & "union " & "SELECT 2 as nos," & TypeS & PrefixA & "+ " & "trim(a.invno) as sl, val(a.invno) as ano,format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (transferout a LEFT OUTER JOIN party b ON a.pcode = b.pcode)" & " " & "where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#" & " " & "and" & " " & "#" & Format(EndDate, "MM\/dd\/yyyy") & "# " & Condi
                        End If
                    ElseIf UCase(JatraTable(i)) = "PACKING SLIP" Then
                        If StrSql = "" Then
                            StrSql = "SELECT 3 as nos," & TypeS & PrefixA & "+ " & "trim(a.invno) AS sl, val(a.invno) as ano,format(a.invdate,'dd/mm/yy') AS sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (pack a LEFT OUTER JOIN party b ON a.pcode = b.pcode)" & " " & "where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#" & " " & "and" & " " & "#" & Format(EndDate, "MM\/dd\/yyyy") & "# " & Condi
                        Else
                            StrSql = StrSql & " " & "union " & "SELECT 3 as nos, " & TypeS & PrefixA & "+ " & "trim(a.invno) AS sl, val(a.invno) as ano,format(a.invdate,'dd/mm/yy') AS sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (pack a LEFT OUTER JOIN party b ON a.pcode = b.pcode)" & " " & "where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#" & " " & "and" & " " & "#" & Format(EndDate, "MM\/dd\/yyyy") & "# " & Condi
                        End If
                    ElseIf UCase(JatraTable(i)) = "PURCHASE" Then
                        'Note : Sort Column must be in first Select List
                        If StrSql = "" Then
                            ' Purchase rows join the two numbers and the two dates with '::' for
                            ' display. They are filtered and ordered on a.sdate, and ano comes
                            ' from sno, so rows on one date sort by sno rather than by invno.
                            StrSql = "SELECT 4 as nos," & TypeS & PrefixA & "+" & "trim(a.sno) + '::' + trim(a.invno) AS sl, val(a.sno) as ano,format(a.sdate, 'dd/MM/yy') + '::' + format(a.invdate, 'dd/MM/yy') AS sdate,a.sdate as xdate, b.pname, a.gross, a.PrintCopy FROM (purchase a LEFT OUTER JOIN party b ON a.pcode = b.pcode)" & " " & "where a.sdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#" & " " & "and" & " " & "#" & Format(EndDate, "MM\/dd\/yyyy") & "# " & Condi
                        Else
                            StrSql = StrSql & " " & "union " & "SELECT 4 as nos," & TypeS & PrefixA & "+" & "trim(a.sno) + '::' + trim(a.invno) AS sl, val(a.sno) as ano,format(a.sdate, 'dd/MM/yy') + '::' + format(a.invdate, 'dd/MM/yy') AS sdate,a.sdate as xdate, b.pname, a.gross, a.PrintCopy FROM (purchase a LEFT OUTER JOIN party b ON a.pcode = b.pcode)" & " " & "where a.sdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#" & " " & "and" & " " & "#" & Format(EndDate, "MM\/dd\/yyyy") & "# " & Condi
                        End If
                    ElseIf UCase(JatraTable(i)) = "TIN" Then
                        If StrSql = "" Then
                            ' Like purchase, transferin rows are filtered on sdate. Here, however,
                            ' xdate comes from invdate, so ordering within the group follows
                            ' invdate while the range test follows sdate. str turns sno into text
                            ' before it is joined with '::'.
                            StrSql = "SELECT 5 as nos," & TypeS & PrefixA & "+" & "trim(str(a.sno) + '::' + a.invno) AS sl,val(a.sno) as ano, format(a.sdate, 'dd/MM/yy') + '::' + format(a.invdate, 'dd/MM/yy') AS sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (transferin a LEFT OUTER JOIN party b ON a.pcode = b.pcode)" & " " & "where a.sdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#" & " " & "and" & " " & "#" & Format(EndDate, "MM\/dd\/yyyy") & "# " & Condi
                        Else
                            StrSql = StrSql & " " & "union " & "SELECT 5 as nos," & TypeS & PrefixA & "+" & "trim(str(a.sno) + '::' + a.invno) AS sl,val(a.sno) as ano, format(a.sdate, 'dd/MM/yy') + '::' + format(a.invdate, 'dd/MM/yy') AS sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (transferin a LEFT OUTER JOIN party b ON a.pcode = b.pcode)" & " " & "where a.sdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#" & " " & "and" & " " & "#" & Format(EndDate, "MM\/dd\/yyyy") & "# " & Condi
                        End If
                    ElseIf UCase(JatraTable(i)) = "SAMPLE" Then
                        If StrSql = "" Then
                            StrSql = "SELECT 6 as nos," & TypeS & PrefixA & "+" & "trim(a.invno) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (sample a LEFT OUTER JOIN party b ON a.pcode = b.pcode)" & " " & "where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#" & " " & "and" & " " & "#" & Format(EndDate, "MM\/dd\/yyyy") & "# " & Condi
                        Else
                            StrSql = StrSql & " " & "union " & "SELECT 6 as nos," & TypeS & PrefixA & "+" & "trim(a.invno) as sl, val(a.invno) as ano,format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (sample a LEFT OUTER JOIN party b ON a.pcode = b.pcode)" & " " & "where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#" & " " & "and" & " " & "#" & Format(EndDate, "MM\/dd\/yyyy") & "# " & Condi
                        End If
                    ElseIf UCase(JatraTable(i)) = "CREDIT NOTE" Then
                        If StrSql = "" Then
                            ' Credit notes are read from the credit table by creditno and
                            ' creditdate. The date text is aliased sdate, the name the outer query
                            ' reads.
                            StrSql = "SELECT 7 as nos," & TypeS & PrefixA & "+" & "trim(a.creditno) as sl, val(a.creditno) as ano,format(a.creditdate,'dd/mm/yy') as sdate , a.creditdate as xdate,b.pname, a.gross, a.PrintCopy FROM (credit a LEFT OUTER JOIN party b ON a.pcode = b.pcode)" & " " & "where a.creditdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#" & " " & "and" & " " & "#" & Format(EndDate, "MM\/dd\/yyyy") & "# " & Condi
                        Else
                            StrSql = StrSql & " " & "union " & "SELECT 7 as nos," & TypeS & PrefixA & "+" & "trim(a.creditno) as sl, val(a.creditno) as ano,format(a.creditdate,'dd/mm/yy') as creditdate ,a.creditdate as xdate, b.pname, a.gross, a.PrintCopy FROM (credit a LEFT OUTER JOIN party b ON a.pcode = b.pcode)" & " " & "where a.creditdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#" & " " & "and" & " " & "#" & Format(EndDate, "MM\/dd\/yyyy") & "# " & Condi
                        End If
                    ElseIf UCase(JatraTable(i)) = "DEBIT NOTE" Then
                        If StrSql = "" Then
                            ' Debit notes use the same column names as credit notes, but from the
                            ' debit table, under group number 8.
                            StrSql = "SELECT 8 as nos," & TypeS & PrefixA & "+" & "trim(a.creditno) as sl, val(a.creditno) as ano,format(a.creditdate,'dd/mm/yy') as sdate , a.creditdate as xdate,b.pname, a.gross, a.PrintCopy FROM (debit a LEFT OUTER JOIN party b ON a.pcode = b.pcode)" & " " & "where a.creditdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#" & " " & "and" & " " & "#" & Format(EndDate, "MM\/dd\/yyyy") & "# " & Condi
                        Else
                            StrSql = StrSql & " " & "union " & "SELECT 8 as nos," & TypeS & PrefixA & "+" & "trim(a.creditno) as sl,val(a.creditno) as ano, format(a.creditdate,'dd/mm/yy') as sdate,a.creditdate as xdate, b.pname, a.gross, a.PrintCopy FROM (debit a LEFT OUTER JOIN party b ON a.pcode = b.pcode)" & " " & "where a.creditdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#" & " " & "and" & " " & "#" & Format(EndDate, "MM\/dd\/yyyy") & "# " & Condi
                        End If
                    ElseIf UCase(JatraTable(i)) = "PURCHASE CHALLAN" Then
                        If StrSql = "" Then
                            ' Challan rows are built like transferin rows, but with group number
                            ' 13. They therefore appear after money receipts, vouchers, journals
                            ' and multi vouchers in the output, although the code lists them after
                            ' debit notes.
                            StrSql = "SELECT 13 as nos," & TypeS & PrefixA & "+" & "trim(str(a.sno) + '::' + a.invno) AS sl,val(a.sno) as ano, format(a.sdate, 'dd/mm/yy') + '::' + format(a.invdate, 'dd/mm/yy') AS sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (challan a LEFT OUTER JOIN party b ON a.pcode = b.pcode)" & " " & "where a.sdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#" & " " & "and" & " " & "#" & Format(EndDate, "MM\/dd\/yyyy") & "# " & Condi
                        Else
                            StrSql = StrSql & " " & "union " & "SELECT 13 as nos," & TypeS & PrefixA & "+" & "trim(str(a.sno) + '::' + a.invno) AS sl,val(a.sno) as ano, format(a.sdate, 'dd/mm/yy') + '::' + format(a.invdate, 'dd/mm/yy') AS sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (challan a LEFT OUTER JOIN party b ON a.pcode = b.pcode)" & " " & "where a.sdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#" & " " & "and" & " " & "#" & Format(EndDate, "MM\/dd\/yyyy") & "# " & Condi
                        End If
                    ElseIf UCase(JatraTable(i)) = "REPLACEMENT IN" Then
                        If StrSql = "" Then
                            ' Replacement rows take their number through str, so a numeric
                            ' creditno or invno becomes text before the prefix is joined on.
                            StrSql = "SELECT 14 as nos," & TypeS & PrefixA & "+" & "trim(str(a.creditno)) as sl,val(a.creditno) as ano, format(a.creditdate,'dd/mm/yy') as sdate, a.creditdate as xdate,b.pname, a.gross, a.PrintCopy FROM (replacein a LEFT OUTER JOIN party b ON a.pcode = b.pcode)" & " " & "where a.creditdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#" & " " & "and" & " " & "#" & Format(EndDate, "MM\/dd\/yyyy") & "# " & Condi
                        Else
                            StrSql = StrSql & " " & "union " & "SELECT 14 as nos," & TypeS & PrefixA & "+" & "trim(str(a.creditno)) as sl,val(a.creditno) as ano, format(a.creditdate,'dd/mm/yy') as sdate,a.creditdate as xdate, b.pname, a.gross, a.PrintCopy FROM (replacein a LEFT OUTER JOIN party b ON a.pcode = b.pcode)" & " " & "where a.creditdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#" & " " & "and" & " " & "#" & Format(EndDate, "MM\/dd\/yyyy") & "# " & Condi
                        End If
                    ElseIf UCase(JatraTable(i)) = "REPLACEMENT OUT" Then
                        If StrSql = "" Then
                            StrSql = "SELECT 15 as nos," & TypeS & PrefixA & "+" & "trim(str(a.invno)) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (replaceout a LEFT OUTER JOIN party b ON a.pcode = b.pcode)" & " " & "where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#" & " " & "and" & " " & "#" & Format(EndDate, "MM\/dd\/yyyy") & "# " & Condi
                        Else
                            StrSql = StrSql & " " & "union " & "SELECT 15 as nos," & TypeS & PrefixA & "+" & "trim(str(a.invno)) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (replaceout a LEFT OUTER JOIN party b ON a.pcode = b.pcode)" & " " & "where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#" & " " & "and" & " " & "#" & Format(EndDate, "MM\/dd\/yyyy") & "# " & Condi
                        End If
                    ElseIf UCase(JatraTable(i)) = "QUOTATION" Then
                        If StrSql = "" Then
                            ' Quotations follow the simple pattern: number and date from invno and
                            ' invdate, group 16.
                            StrSql = "SELECT 16 as nos," & TypeS & PrefixA & "+" & "trim(a.invno) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (quotation a LEFT OUTER JOIN party b ON a.pcode = b.pcode)" & " " & "where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#" & " " & "and" & " " & "#" & Format(EndDate, "MM\/dd\/yyyy") & "# " & Condi
                        Else
                            StrSql = StrSql & " " & "union " & "SELECT 16 as nos," & TypeS & PrefixA & "+" & "trim(a.invno) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (quotation a LEFT OUTER JOIN party b ON a.pcode = b.pcode)" & " " & "where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#" & " " & "and" & " " & "#" & Format(EndDate, "MM\/dd\/yyyy") & "# " & Condi
                        End If
                    ElseIf UCase(JatraTable(i)) = "PURCHASE ORDER" Then
                        If StrSql = "" Then
                            ' Purchase and sale orders use sno and a column named date. The name
                            ' is bracketed so the SQL reads it as a column rather than the Date
                            ' function.
                            StrSql = "SELECT 17 as nos," & TypeS & PrefixA & "+" & "trim(str(a.sno)) as sl,val(a.sno) as ano, format(a.[date],'dd/mm/yy') as sdate,a.[date] as xdate, b.pname, a.gross, a.PrintCopy FROM (companyorder a LEFT OUTER JOIN party b ON a.pcode = b.pcode)" & " " & "where a.[date] between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#" & " " & "and" & " " & "#" & Format(EndDate, "MM\/dd\/yyyy") & "# " & Condi
                        Else
                            StrSql = StrSql & " " & "union " & "SELECT 17 as nos," & TypeS & PrefixA & "+" & "trim(str(a.sno)) as sl,val(a.sno) as ano, format(a.[date],'dd/mm/yy') as sdate,a.[date] as xdate, b.pname, a.gross, a.PrintCopy FROM (companyorder a LEFT OUTER JOIN party b ON a.pcode = b.pcode)" & " " & "where a.[date] between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#" & " " & "and" & " " & "#" & Format(EndDate, "MM\/dd\/yyyy") & "# " & Condi
                        End If
                    ElseIf UCase(JatraTable(i)) = "SALE ORDER" Then
                        If StrSql = "" Then
                            StrSql = "SELECT 18 as nos," & TypeS & PrefixA & "+" & "trim(str(a.sno)) as sl,val(a.sno) as ano, format(a.[date],'dd/mm/yy') as sdate,a.[date] as xdate, b.pname, a.gross, a.PrintCopy FROM (orderin a LEFT OUTER JOIN party b ON a.pcode = b.pcode)" & " " & "where a.[date] between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#" & " " & "and" & " " & "#" & Format(EndDate, "MM\/dd\/yyyy") & "# " & Condi
                        Else
                            StrSql = StrSql & " " & "union " & "SELECT 18 as nos," & TypeS & PrefixA & "+" & "trim(str(a.sno)) as sl,val(a.sno) as ano, format(a.[date],'dd/mm/yy') as sdate,a.[date] as xdate, b.pname, a.gross, a.PrintCopy FROM (orderin a LEFT OUTER JOIN party b ON a.pcode = b.pcode)" & " " & "where a.[date] between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#" & " " & "and" & " " & "#" & Format(EndDate, "MM\/dd\/yyyy") & "# " & Condi
                        End If
                    ElseIf UCase(JatraTable(i)) = "BREAKAGE" Then
                        If StrSql = "" Then
                            ' Breakage, shortage and surplus rows show an empty party name, even
                            ' though party is still joined.
                            StrSql = "SELECT 19 as nos," & TypeS & PrefixA & "+" & "trim(str(a.invno)) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, '' AS pname, a.gross, a.PrintCopy FROM (breakage a LEFT OUTER JOIN party b ON a.pcode = b.pcode)" & " " & "where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#" & " " & "and" & " " & "#" & Format(EndDate, "MM\/dd\/yyyy") & "# " & Condi
                        Else
                            StrSql = StrSql & " " & "union " & "SELECT 19 as nos," & TypeS & PrefixA & "+" & "trim(str(a.invno)) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, '' AS pname, a.gross, a.PrintCopy FROM (breakage a LEFT OUTER JOIN party b ON a.pcode = b.pcode)" & " " & "where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#" & " " & "and" & " " & "#" & Format(EndDate, "MM\/dd\/yyyy") & "# " & Condi
                        End If
                    ElseIf UCase(JatraTable(i)) = "SHORTAGE" Then
                        If StrSql = "" Then
                            StrSql = "SELECT 20 as nos," & TypeS & PrefixA & "+" & "trim(str(a.invno)) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, '' AS pname, a.gross, a.PrintCopy FROM (shortage a LEFT OUTER JOIN party b ON a.pcode = b.pcode)" & " " & "where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#" & " " & "and" & " " & "#" & Format(EndDate, "MM\/dd\/yyyy") & "# " & Condi
                        Else
                            StrSql = StrSql & " " & "union " & "SELECT 20 as nos," & TypeS & PrefixA & "+" & "trim(str(a.invno)) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, '' AS pname, a.gross, a.PrintCopy FROM (shortage a LEFT OUTER JOIN party b ON a.pcode = b.pcode)" & " " & "where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#" & " " & "and" & " " & "#" & Format(EndDate, "MM\/dd\/yyyy") & "# " & Condi
                        End If
                    ElseIf UCase(JatraTable(i)) = "SURPLUS" Then
                        If StrSql = "" Then
                            StrSql = "SELECT 21 as nos," & TypeS & PrefixA & "+" & "trim(str(a.invno)) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate, a.invdate as xdate,'' AS pname, a.gross, a.PrintCopy FROM (surplus a LEFT OUTER JOIN party b ON a.pcode = b.pcode)" & " " & "where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#" & " " & "and" & " " & "#" & Format(EndDate, "MM\/dd\/yyyy") & "# " & Condi
                        Else
                            StrSql = StrSql & " " & "union " & "SELECT 21 as nos," & TypeS & PrefixA & "+" & "trim(str(a.invno)) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, '' AS pname, a.gross, a.PrintCopy FROM (surplus a LEFT OUTER JOIN party b ON a.pcode = b.pcode)" & " " & "where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#" & " " & "and" & " " & "#" & Format(EndDate, "MM\/dd\/yyyy") & "# " & Condi
                        End If
                    ElseIf UCase(JatraTable(i)) = "HOLD" Then
                        If StrSql = "" Then
                            ' Hold and release rows follow the same pattern as replacement out,
                            ' with group numbers 22 and 23 as the last two groups.
                            StrSql = "SELECT 22 as nos," & TypeS & PrefixA & "+" & "trim(str(a.invno)) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (hold  a LEFT OUTER JOIN party b ON a.pcode = b.pcode)" & " " & "where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#" & " " & "and" & " " & "#" & Format(EndDate, "MM\/dd\/yyyy") & "# " & Condi
                        Else
                            StrSql = StrSql & " " & "union " & "SELECT 22 as nos," & TypeS & PrefixA & "+" & "trim(str(a.invno)) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (hold  a LEFT OUTER JOIN party b ON a.pcode = b.pcode)" & " " & "where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#" & " " & "and" & " " & "#" & Format(EndDate, "MM\/dd\/yyyy") & "# " & Condi
                        End If
                    ElseIf UCase(JatraTable(i)) = "RELEASE" Then
                        If StrSql = "" Then
                            StrSql = "SELECT 23 as nos," & TypeS & PrefixA & "+" & "trim(str(a.invno)) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate, a.invdate as xdate,b.pname, a.gross, a.PrintCopy FROM (release a LEFT OUTER JOIN party b ON a.pcode = b.pcode)" & " " & "where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#" & " " & "and" & " " & "#" & Format(EndDate, "MM\/dd\/yyyy") & "# " & Condi
                        Else
                            StrSql = StrSql & " " & "union " & "SELECT 23 as nos," & TypeS & PrefixA & "+" & "trim(str(a.invno)) as sl,val(a.invno) as ano, format(a.invdate,'dd/mm/yy') as sdate,a.invdate as xdate, b.pname, a.gross, a.PrintCopy FROM (release a LEFT OUTER JOIN party b ON a.pcode = b.pcode)" & " " & "where a.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#" & " " & "and" & " " & "#" & Format(EndDate, "MM\/dd\/yyyy") & "# " & Condi
                        End If
                    ElseIf UCase(JatraTable(i)) = "MONEY RECEIPT" Then
                        If StrSql = "" Then
                            ' The query starts from money and keeps only detail lines whose
                            ' acctype is Cr. A receipt with several credit lines therefore gives
                            ' one row per line, each carrying that line's party and cramount as
                            ' gross, and DISTINCT removes lines that match in every selected
                            ' column. Because the WHERE tests c.acctype, a receipt with no Cr
                            ' detail line gives no row.
                            StrSql = "SELECT DISTINCT 9 as nos," & TypeS & PrefixA & "+" & "trim(a.mno) AS sl,val(a.mno) as ano, format(a.mdate,'dd/mm/yy') as sdate,a.mdate as xdate, b.pname,c.cramount as gross, a.PrintCopy  FROM ((party b RIGHT OUTER JOIN moneydetail c ON b.pcode = c.pcode) RIGHT OUTER JOIN [money] a ON c.mno = a.mno) " & "WHERE (c.acctype = '" & "Cr" & "') and a.mdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "#" & Condi
                        Else
                            StrSql = StrSql & " " & "union " & "SELECT DISTINCT 9 as nos," & TypeS & PrefixA & "+" & "trim(a.mno) AS sl,val(a.mno) as ano, format(a.mdate,'dd/mm/yy') as sdate,a.mdate as xdate, b.pname,c.cramount as gross, a.PrintCopy  FROM ((party b RIGHT OUTER JOIN moneydetail c ON b.pcode = c.pcode) RIGHT OUTER JOIN [money] a ON c.mno = a.mno) " & "WHERE (c.acctype = '" & "Cr" & "') and a.mdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "#" & Condi
                        End If
                    ElseIf UCase(JatraTable(i)) = "VOUCHER" Then
                        If StrSql = "" Then
                            ' Vouchers mirror money receipts, but keep Dr detail lines and show
                            ' dramount as gross.
                            StrSql = "SELECT DISTINCT 10 as nos," & TypeS & PrefixA & "+" & "trim(a.mno) as sl,val(a.mno) as ano, format(a.mdate,'dd/mm/yy') as sdate,a.mdate as xdate, b.pname, c.dramount as gross, a.PrintCopy FROM   ((party b RIGHT OUTER JOIN voucherdetail c ON b.pcode = c.pcode) RIGHT OUTER JOIN voucher a ON c.mno = a.mno)" & " " & "WHERE (c.acctype = '" & "Dr" & "') and a.mdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "#" & Condi
                        Else
                            StrSql = StrSql & " " & "union " & "SELECT DISTINCT 10 as nos," & TypeS & PrefixA & "+" & "trim(a.mno) as sl,val(a.mno) as ano, format(a.mdate,'dd/mm/yy') as sdate,a.mdate as xdate, b.pname, c.dramount as gross, a.PrintCopy FROM   ((party b RIGHT OUTER JOIN voucherdetail c ON b.pcode = c.pcode) RIGHT OUTER JOIN voucher a ON c.mno = a.mno)" & " " & "WHERE (c.acctype = '" & "Dr" & "') and a.mdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "#" & Condi
                        End If
                    ElseIf UCase(JatraTable(i)) = "JOURNAL" Then
                        If StrSql = "" Then
                            ' Journal rows are grouped by date, party name and print count.
                            ' Several journals on one day with the same party and print state
                            ' therefore collapse into one row, showing first(mno) and
                            ' first(dramount) of that group. Only debit lines of parties whose
                            ' accounttype is 1 or 2 are included. Condi must come before GROUP BY,
                            ' because it belongs to the WHERE clause.
                            StrSql = "SELECT 11 as nos," & TypeS & PrefixA & "+" & "trim(first(a.mno)) as sl,val(first(a.mno)) as ano, format(a.mdate,'dd/mm/yy') as sdate,a.mdate as xdate, b.pname, first(c.dramount) as gross,a.PrintCopy FROM (journal a LEFT JOIN journaldetail c ON a.mno = c.mno) LEFT JOIN party b ON c.pcode = b.pcode" & " " & "where c.acctype='" & "Dr" & "' and b.accounttype in (1,2) and a.mdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#" & " " & "and" & " " & "#" & Format(EndDate, "MM\/dd\/yyyy") & "# " & Condi & " group by a.mdate , b.pname, a.PrintCopy"
                        Else
                            StrSql = StrSql & " " & "union " & "SELECT 11 as nos," & TypeS & PrefixA & "+" & "trim(first(a.mno)) as sl,val(first(a.mno)) as ano, format(a.mdate,'dd/mm/yy') as sdate,a.mdate as xdate, b.pname, first(c.dramount) as gross,a.PrintCopy FROM (journal a LEFT JOIN journaldetail c ON a.mno = c.mno) LEFT JOIN party b ON c.pcode = b.pcode" & " " & "where c.acctype='" & "Dr" & "' and b.accounttype in (1,2) and a.mdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#" & " " & "and" & " " & "#" & Format(EndDate, "MM\/dd\/yyyy") & "# " & Condi & " group by a.mdate , b.pname, a.PrintCopy"
                        End If
                    ElseIf UCase(JatraTable(i)) = "MULTI VOUCHER" Then
                        If StrSql = "" Then
                            ' Multi vouchers use the same grouping over mjournal and
                            ' mjournaldetail, under group number 12.
                            StrSql = "SELECT 12 as nos," & TypeS & PrefixA & "+" & "trim(first(a.mno)) as sl,val(first(a.mno)) as ano, format(a.mdate,'dd/mm/yy') as sdate,a.mdate as xdate, b.pname, first(c.dramount) as gross,a.PrintCopy FROM (mjournal a LEFT JOIN mjournaldetail c ON a.mno = c.mno) LEFT JOIN party b ON c.pcode = b.pcode" & " " & "where c.acctype='" & "Dr" & "' and b.accounttype in (1,2) and a.mdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#" & " " & "and" & " " & "#" & Format(EndDate, "MM\/dd\/yyyy") & "# " & Condi & " group by a.mdate , b.pname, a.PrintCopy"
                        Else
                            StrSql = StrSql & " " & "union " & "SELECT 12 as nos," & TypeS & PrefixA & "+" & "trim(first(a.mno)) as sl,val(first(a.mno)) as ano, format(a.mdate,'dd/mm/yy') as sdate,a.mdate as xdate, b.pname, first(c.dramount) as gross,a.PrintCopy FROM (mjournal a LEFT JOIN mjournaldetail c ON a.mno = c.mno) LEFT JOIN party b ON c.pcode = b.pcode" & " " & "where c.acctype='" & "Dr" & "' and b.accounttype in (1,2) and a.mdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#" & " " & "and" & " " & "#" & Format(EndDate, "MM\/dd\/yyyy") & "# " & Condi & " group by a.mdate , b.pname, a.PrintCopy"
                        End If
                    End If
                Next
                ' No entry of FromTbl matched a known kind. The grid keeps only its header row,
                ' the form is not shown and no user log is written.
                If StrSql = "" Then
                    If oclscon.State = ADODB.ObjectStateEnum.adStateOpen Then oclscon.Close()
                    Exit Sub
                End If
                Dim StrSQL3 As String
                Dim iFileNo As Integer
                Dim strMsg As String
                Dim plrcnt As Integer
                Dim lngrcnt As Long
                Dim strDesc As String
                StrSQL3 = ""
                ' The whole UNION is wrapped as a derived table, and its columns are renamed to
                ' the grid captions. Sorting by nos, then xdate, then ano orders rows by document
                ' kind from 1 (SALE) to 23 (RELEASE), then by the real date rather than the
                ' dd/mm/yy text, then numerically, so 9 comes before 10. A null printcopy shows as
                ' 0, and gross is given two decimals, so 1234.5 becomes 1234.50.
                StrSQL3 = "Select sl as [NO],sdate as [DATE],pname as [PARTY NAME],format(gross,'#0.00') AS [GROSS],IIF(printcopy IS NULL,0,printcopy) AS [PRINTED] from (" & StrSql & ") order by nos,xdate,ano"

                ' Open Recordset and Print
                If rsReg.State = 1 Then rsReg.Close()
                rsReg.DataSource = Nothing
                If rsReg.State = 1 Then rsReg.Close()
                ' A static cursor is used, which supports the AbsolutePosition read on the next
                ' line.
                rsReg.Open(StrSQL3, oclscon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                ' Right after opening, AbsolutePosition is 1 when the query returned at least one
                ' row. An empty result leaves it at a negative ADODB position value.
                plrcnt = rsReg.AbsolutePosition
                lngrcnt = plrcnt
                strDesc = "Debit Note Register" & " " & ReportFromDate & " " & "To" & " " & EndDate
                ' When rows are present, a progress window is opened through pmsSetProcess with
                ' strDesc as its description. Otherwise pmsProcessStatus is asked, and a True
                ' answer closes the recordset and the connection and leaves before anything is
                ' bound.
                If Val(lngrcnt) = 1 Then
                    iFileNo = pmsSetProcess("Please Wait !!! Preparing Report.....", strDesc)
                Else
                    If pmsProcessStatus(iFileNo, "") Then
                        If rsReg.State = ADODB.ObjectStateEnum.adStateOpen Then rsReg.Close()
                        If oclscon.State = ADODB.ObjectStateEnum.adStateOpen Then oclscon.Close()
                        Exit Sub
                    End If
                End If
                strMsg = "Gathering Information....."
                ' The progress window is closed before binding, on both paths that reach this
                ' line.
                pmsCloseProcess(iFileNo)
                ' Binding fills the grid with one row per record below the single header row. The
                ' row arithmetic below relies on that count.
                .Recordset = rsReg
                rsReg.Close()

                ' Alignments are applied again once the data is bound, and the NO and PARTY NAME
                ' columns are widened to 2200 and 3000 from their earlier 2000 and 2500.
                .set_ColAlignment(0, 1)
                .set_ColWidth(0, 2200)
                .set_ColAlignment(1, 1)
                .set_ColAlignment(2, 1)
                .set_ColWidth(2, 3000)
                .set_ColAlignment(3, 7)
                .set_ColAlignment(4, 7)
                ' A count row is added only when there are at least two data rows. Three rows are
                ' appended, and the text goes into the middle one, leaving a blank row on each
                ' side. With 5 records, Rows goes from 6 to 9, the text lands on row 7 and reads
                ' Total: 5 (9 - 4).
                If .Rows > 2 Then
                    .Rows = .Rows + 3
                    .set_TextMatrix(.Rows - 2, 0, "Total: " & .Rows - 4)
                    ' Col and Row select the cell that CellFontBold and CellBackColor act on, so
                    ' both must be set before those two lines.
                    .Col = 0
                    .Row = .Rows - 2
                    .CellFontBold = True
                    .CellBackColor = Color.Yellow
                End If
                ' With no records only the header row exists. An empty row is added so that
                ' selecting row 1 below is valid.
                If .Rows = 1 Then
                    .Rows = .Rows + 1
                End If
                ' Leaves the current cell on the first data row, in column 0.
                .Row = 1
                .Col = 0
            End With

            ' The title and its bold font depend on rptType, and the title shows the range as
            ' dd/MM/yy. For any other value Label3 keeps its previous text, and that text is also
            ' what the log call below records.
            If rptType = 0 Then
                ' A new Font is built from the label's own name and size with Bold style, so only
                ' the weight changes.
                myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
                .Label3.Text = "Invoice Print Report (Printed)" & " " & "From:" & " " & Format(ReportFromDate, "dd/MM/yy") & " " & "To:" & " " & Format(EndDate, "dd/MM/yy")
            ElseIf rptType = 1 Then
                myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
                .Label3.Text = "Invoice Print Report (Not Printed)" & " " & "From:" & " " & Format(ReportFromDate, "dd/MM/yy") & " " & "To:" & " " & Format(EndDate, "dd/MM/yy")
            ElseIf rptType = 2 Then
                myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
                .Label3.Text = "Invoice Print Report (All)" & " " & "From:" & " " & Format(ReportFromDate, "dd/MM/yy") & " " & "To:" & " " & Format(EndDate, "dd/MM/yy")
            End If
            ' The caption is set before logging because WriteUserlog receives myform.Text.
            .Text = "Invoice Print Report"
            ' Passes the form caption, at most the first 200 characters of the title, the
            ' connection string and LoginOperator to WriteUserlog.
            Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
            ' The form is shown only after the grid, title and caption are all filled.
            .Show()
            ' State 1 is the numeric value of adStateOpen, the same test the earlier exits make by
            ' name.
            If oclscon.State = 1 Then oclscon.Close()
        End With
    End Sub


End Class
