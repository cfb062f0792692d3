' Builds a debit note register in myform.MSHFlexGrid1, grouped first by company and then by
' status, for the dates ReportFromDate to EndDate. The selection comes from the grids on
' Sk_ModCusparty.SK_FrmCusparty: companies from MSHFlexGrid1, the pno1 list from MSHFlexGrid2, and
' status flags from MSHFlexGrid3 and Check1. For each company value it builds one Access-style SQL
' query and runs it over ADODB. That query covers debit notes and, when requested, purchase
' returns and transfer-in returns joined with UNION ALL. Rows are written in one pass with running
' sums at three levels: status group, company and grand total.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Data.SqlClient
Imports NorneNor.SK_Modules
Imports NorneNor.SK_ModDBFunc
Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' PurRet and tinret each add a UNION ALL branch to every company query. pmsUseFastMode turns
    ''' grid redraw off while rows are added and back on at the end. constring opens the ADODB
    ''' connection used by every query. The method returns nothing: all output goes into
    ''' myform.MSHFlexGrid1 and the user log.
    ''' </summary>
    Public Sub AS_ProductWiseDebitNoteRegister_INVGroup_100311(ByVal myform As Object, ByVal constring As String,
     Optional ByVal PurRet As Boolean = False, Optional ByVal tinret As Boolean = False, Optional ByVal Simple As Boolean = True, Optional ByVal pmsUseFastMode As Boolean = False)
        ' With Resume Next, a runtime error on any line skips only that line, so that cell write
        ' or sum is left undone and the next line runs.
        On Error Resume Next
        Dim i As Object
        Dim j, m, no As Integer
        Dim reportname As String
        Dim bstr, str, str1, pstr, cstr1, sstr, itemcond As String
        Dim bp1, bp2, bp3, bpc1, bpc2, flx1, flx2, flx3, flx4, purretcstr, tinretstr As String
        Dim pcode1(), pcodeCoArr() As String

        Dim oDBC As clsPmsErrorLog

        oDBC = New clsPmsErrorLog

        Dim myconnection As New ADODB.Connection

        ' This connection is closed on the early exit when a selection list is empty, and again at
        ' the end.
        myconnection.Open(constring)

        ' These are the per-status-group sums. They are cleared at each status change and at the
        ' start of each company, and are shown in the "TOTAL <status>" rows.
        Dim qsum, freeqty, amtsum, amtdiffsum, taxsum As Double
        ' QtyLOC, QtyLOC2, AmtLOC, withouttax and amtdiffsum2 hold grand totals over all companies
        ' and are never reset. taxsum1 is a company-level sum that is cleared after each company
        ' total row. rate12diffrence holds the value for a single row.
        Dim QtyLOC, QtyLOC2, AmtLOC, taxsum1, withouttax, amtdiffsum2, rate12diffrence As Double

        Dim myrecordset As New ADODB.Recordset
        ' flg acts as a 0/1 marker that records whether any row in the grid being scanned has its
        ' column 1 set to 1.
        Dim flg As Double
        Dim CntAt As Integer

        ' m is not assigned anywhere in this method, so it stays 0: the form is shown here and the
        ' progress indicator below is always started.
        If m = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If


        myform.Text = "Company Wise / Supplier Wise Debit Note Register"
        ' Builds a new Font from Label3's current name and size so that only the style changes to
        ' bold.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        myform.Label3.Text = "Company Wise Debit Note Register (Grouped By Invoice) " & "From : " & Format(ReportFromDate, "dd/MM/yy") & " To " & Format(EndDate, "dd/MM/yy")
        With myform
            flx1 = ""
            flx2 = ""
            flx3 = ""
            flx4 = ""

            flg = 0
            ' bp1 joins column 3 of every checked company row (column 1 = 1) with ":". If no row
            ' is checked, the loop after this one takes every row instead. For example, checked
            ' rows holding A and B give "A:B". The colon matters because bp1 is later split into
            ' one query per company.
            For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                    If bp1 = "" Then
                        bp1 = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    Else
                        bp1 = bp1 & ":" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    End If
                    flg = 1
                End If
            Next
            If flg = 0 Then
                For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If bp1 = "" Then
                        bp1 = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    Else
                        bp1 = bp1 & ":" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    End If
                Next
            End If

            flg = 0
            ' bpc1 holds column 2 of the same company rows, each in single quotes and comma
            ' separated, for example 'A','B'. The same fallback applies: all rows when none are
            ' checked.
            For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                    If bpc1 = "" Then
                        bpc1 = "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2) & "'"
                    Else
                        bpc1 = bpc1 & ",'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2) & "'"
                    End If
                    flg = 1
                End If
            Next
            If flg = 0 Then
                For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If bpc1 = "" Then
                        bpc1 = "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2) & "'"
                    Else
                        bpc1 = bpc1 & ",'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2) & "'"
                    End If
                Next
            End If

            flg = 0
            ' bp2 joins column 3 of the checked rows of MSHFlexGrid2 with commas, or of all rows
            ' when none are checked. Here it only takes part in the emptiness check below.
            For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then
                    If bp2 = "" Then
                        bp2 = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    Else
                        bp2 = bp2 & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    End If
                    flg = 1
                End If
            Next
            If flg = 0 Then
                For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If bp2 = "" Then
                        bp2 = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    Else
                        bp2 = bp2 & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    End If
                Next
            End If

            flg = 0
            ' bpc2 quotes and comma-joins column 2 of MSHFlexGrid2, using the same checked-or-all
            ' rule.
            For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then
                    If bpc2 = "" Then
                        bpc2 = "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) & "'"
                    Else
                        bpc2 = bpc2 & ",'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) & "'"
                    End If
                    flg = 1
                End If
            Next
            If flg = 0 Then
                For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If bpc2 = "" Then
                        bpc2 = "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) & "'"
                    Else
                        bpc2 = bpc2 & ",'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) & "'"
                    End If
                Next
            End If


            ' A list stays empty only when its grid has no data rows or blank code cells,
            ' because an empty selection falls back to all rows.
            If bp1 = "" Or bp2 = "" Then
                myconnection.Close()
                Exit Sub
            End If

            ' Rows 1 to 3 of MSHFlexGrid3 switch on the status codes F, B and E. Check1 switches
            ' on P. These letters go into the SQL status filter and are decoded again when group
            ' headers are labelled.
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
                flx1 = "F"
            Else
                flx1 = ""
            End If

            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
                flx2 = "B"
            Else
                flx2 = ""
            End If
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(3, 1) = 1 Then
                flx3 = "E"
            Else
                flx3 = ""
            End If

            If Sk_ModCusparty.SK_FrmCusparty.Check1.Checked = True Then
                flx4 = "P"
            Else
                flx4 = ""
            End If

            ' pstr is built like bp1 but with commas. bp3 repeats the MSHFlexGrid2 column 3 list
            ' and is pasted unquoted into "pno1 in (...)" in every WHERE clause, so its values
            ' become SQL text exactly as they are stored in the grid.
            pstr = ""
            bp3 = ""
            flg = 0
            For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                    If pstr = "" Then
                        pstr = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    Else
                        pstr = pstr & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    End If
                    flg = 1
                End If
            Next
            If flg = 0 Then
                For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If pstr = "" Then
                        pstr = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    Else
                        pstr = pstr & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    End If
                Next
            End If


            flg = 0
            For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then
                    If bp3 = "" Then
                        bp3 = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    Else
                        bp3 = bp3 & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    End If
                    flg = 1
                End If
            Next
            If flg = 0 Then
                For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If bp3 = "" Then
                        bp3 = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    Else
                        bp3 = bp3 & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    End If
                Next
            End If


            itemcond = ""
            ' When Check1 is set, only 'P' rows are requested and the grid flags are ignored.
            ' Otherwise the checked flags are quoted and joined: rows 1 and 3 checked give
            ' "'F','E'". If nothing is checked, itemcond stays empty and the queries use status <>
            ' 'P' instead.
            If flx4 <> "" Then
                itemcond = "'" & flx4 & "'"
            Else
                itemcond = ""
                If flx1 <> "" Then
                    If itemcond = "" Then
                        itemcond = "'" & flx1 & "'"
                    Else
                        itemcond = itemcond & ",'" & flx1 & "'"
                    End If
                End If
                If flx2 <> "" Then
                    If itemcond = "" Then
                        itemcond = "'" & flx2 & "'"
                    Else
                        itemcond = itemcond & ",'" & flx2 & "'"
                    End If
                End If
                If flx3 <> "" Then
                    If itemcond = "" Then
                        itemcond = "'" & flx3 & "'"
                    Else
                        itemcond = itemcond & ",'" & flx3 & "'"
                    End If
                End If
            End If


            With .MSHFlexGrid1
                ' Resets the report grid to 16 columns with header row 0 and an empty row 1. Every
                ' later row is appended by raising Rows, so output starts at row 2.
                .set_Cols(16)
                .Rows = 1 + 1
                ' Redraw is turned off only in fast mode, and is switched back on just before the
                ' With block ends.
                If pmsUseFastMode Then .Redraw = False
                .set_TextMatrix(0, 0, "COMPANY / PRODUCT NAME")
                .set_ColWidth(0, "3500")
                ' Column widths are in twips. Alignment 1 is left-center and is used for text
                ' columns; alignment 7 is right-center and is used for numeric columns.
                .set_ColAlignment(0, 1)
                .set_ColAlignmentfixed(0, 1)

                .set_TextMatrix(0, 1, "PNO")
                .set_ColWidth(1, "1500")
                .set_ColAlignment(1, 1)
                .set_ColAlignmentfixed(1, 1)

                .set_TextMatrix(0, 2, "BATCH NO")
                .set_ColWidth(2, "1500")
                .set_ColAlignment(2, 1)
                .set_ColAlignmentfixed(2, 1)

                .set_TextMatrix(0, 3, "NO")
                .set_ColWidth(3, "1500")
                .set_ColAlignment(3, 1)
                .set_ColAlignmentfixed(3, 1)

                .set_TextMatrix(0, 4, "DATE")
                .set_ColWidth(4, "1100")
                .set_ColAlignment(4, 1)
                .set_ColAlignmentfixed(4, 1)

                .set_TextMatrix(0, 5, "PARTY NAME")
                .set_ColWidth(5, "2500")
                .set_ColAlignment(5, 1)
                .set_ColAlignmentfixed(5, 1)


                .set_TextMatrix(0, 6, "QTY")
                .set_ColWidth(6, "1000")
                .set_ColAlignment(6, 7)
                .set_ColAlignmentfixed(6, 7)

                .set_TextMatrix(0, 7, "FREE")
                .set_ColWidth(7, "1000")
                .set_ColAlignment(7, 7)
                ' Column 7 keeps its header left-aligned (1) while its cells are right-aligned
                ' (7).
                .set_ColAlignmentfixed(7, 1)

                .set_TextMatrix(0, 8, "AMT")
                .set_ColWidth(8, "1500")
                .set_ColAlignment(8, 7)
                .set_ColAlignmentfixed(8, 7)

                .set_TextMatrix(0, 9, "MRP")
                .set_ColWidth(9, "1500")
                .set_ColAlignment(9, 7)
                .set_ColAlignmentfixed(9, 7)


                .set_TextMatrix(0, 10, "RATE-1")
                .set_ColWidth(10, "1500")
                .set_ColAlignment(10, 7)
                .set_ColAlignmentfixed(10, 7)

                .set_TextMatrix(0, 11, "RATE-2")
                .set_ColWidth(11, "1500")
                .set_ColAlignment(11, 7)
                .set_ColAlignmentfixed(11, 7)

                .set_TextMatrix(0, 12, "TAX")
                .set_ColWidth(12, "1200")
                .set_ColAlignment(12, 7)
                .set_ColAlignmentfixed(12, 7)

                .set_TextMatrix(0, 13, "AMT DIFF")
                .set_ColWidth(13, "1500")
                .set_ColAlignment(13, 7)
                .set_ColAlignmentfixed(13, 7)


                ' Columns 14 and 15 are filled only for purchase-return and transfer-in-return
                ' rows, from their INo and IDate fields. Debit note rows leave them blank.
                .set_TextMatrix(0, 14, "INV NO")
                .set_ColWidth(14, "1800")
                .set_ColAlignment(14, 1)
                .set_ColAlignmentfixed(14, 1)

                .set_TextMatrix(0, 15, "INV DATE")
                .set_ColWidth(15, "1300")
                .set_ColAlignment(15, 1)
                .set_ColAlignmentfixed(15, 1)

            End With

            str = ""

            ' pcode1 has one element per company value in bp1, and the loop below runs a separate
            ' query for each one. Because bp1 is non-empty at this point, the split always yields
            ' at least one element.
            pcode1 = Split(bp1, ":")
            pcodeCoArr = Split(bpc1, ":")
            ' Qty1, Qty2, Amt1 and amtdiffsum1 are company-level sums shown in each "COMPANY
            ' TOTAL" row and reset right after it.
            Dim Qty1 As Double = 0
            Dim Qty2 As Double = 0
            Dim Amt1 As Double = 0
            Dim amtdiffsum1 As Double = 0
            ' pmsSetProcess returns a handle kept in CntAt, which pmsCloseProcess uses at the end
            ' to close the same progress display.
            If m = 0 Then
                reportname = "Product Wise / Supplier Wise Debit Note Register From : " & Format(ReportFromDate, "dd/MM/yy") & " To " & Format(EndDate, "dd/MM/yy")
                CntAt = pmsSetProcess("Please Wait !!! Preparing Report.....", reportname)
            End If

            For j = LBound(pcode1) To UBound(pcode1)

                If itemcond <> "" Then
                    ' Each branch uses the same date range, company and pno1 filters on its own
                    ' table. Dates are written as #MM/dd/yyyy# Jet literals. The backslash makes
                    ' each slash literal, so the culture's date separator cannot replace it, and
                    ' BETWEEN includes both end dates.
                    cstr1 = " where debit.creditdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# and product.company in (" & pcode1(j) & ") and debitdetail.pno1 in (" & bp3 & ") AND debitdetail.status in (" & itemcond & ")"

                    bstr = " where purchase.sdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# and product.company in (" & pcode1(j) & ") and purreturndetail.pno1 in (" & bp3 & ") AND purreturndetail.status in (" & itemcond & ")"

                    sstr = " where transferin.sdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# and product.company in (" & pcode1(j) & ") and tinreturndetail.pno1 in (" & bp3 & ") AND tinreturndetail.status in (" & itemcond & ")"

                Else

                    ' With no status selected, every status except P (price difference) is
                    ' included.
                    cstr1 = " where debit.creditdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# and product.company in (" & pcode1(j) & ") and debitdetail.pno1 in (" & bp3 & ") AND debitdetail.status <>'P'"

                    bstr = " where purchase.sdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# and product.company in (" & pcode1(j) & ") and purreturndetail.pno1 in (" & bp3 & ")" & " AND purreturndetail.status <>'P'"

                    sstr = " where transferin.sdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# and product.company in (" & pcode1(j) & ") and tinreturndetail.pno1 in (" & bp3 & ")" & " AND tinreturndetail.status <>'P'"

                End If

                ' party is joined twice: once through product.company to give CompanyName, and
                ' once as party_1 through the note header's pcode to give PartyName. The 'DBT-'
                ' prefix on InvNo marks debit note rows, and the row loop tells sources apart by
                ' these prefixes.
                str = "SELECT batchno, product.pname,product.pno,party_1.pname as PartyName, 'DBT-' + debitdetail.creditno as InvNo, debit.creditdate as InvDate,debitdetail.quantity, " &
                      " party.pname AS CompanyName, debitdetail.status, debitdetail.mrp, debitdetail.rate1, " &
                     " debitdetail.rate2, debitdetail.taxamount , debitdetail.amount, debitdetail.discount, " &
                     " debitdetail.discountper,debitdetail.quantityfree, debit.creditno as INo, debit.creditdate as IDate " &
                     " FROM ((((product LEFT OUTER JOIN party ON product.company = party.pcode) RIGHT OUTER JOIN" &
                     " debitdetail ON product.pno1 = debitdetail.pno1) RIGHT OUTER JOIN debit ON debitdetail.creditno = debit.creditno) LEFT JOIN" &
                     " party AS party_1 ON debit.pcode = party_1.pcode) " & cstr1

                purretcstr = ""
                tinretstr = ""
                If PurRet = True Then
                    ' The text starts with the Union keyword so it can be appended directly after
                    ' the debit note query. UNION matches columns by position, so these 19 columns
                    ' must stay in the same order as the first SELECT. UNION ALL keeps rows that
                    ' are identical in every column.
                    purretcstr = "Union All SELECT batchno,product.pname,product.pno,party_1.pname as PartyName, 'PURRET-' + PurReturnDetail.creditno as InvNo, Purchase.Sdate as InvDate, PurReturnDetail.quantity, " &
                    " party.pname AS CompanyName,  PurReturnDetail.status, PurReturnDetail.mrp, PurReturnDetail.rate1, PurReturnDetail.rate2, " &
                    " PurReturnDetail.taxamount , PurReturnDetail.amount, PurReturnDetail.discount, PurReturnDetail.discountper,PurReturnDetail.quantityfree, Purchase.invno as INo, purchase.Invdate as IDate" &
                    " FROM ((((product LEFT OUTER JOIN party ON product.company = party.pcode) RIGHT OUTER JOIN" &
                    " PurReturnDetail ON product.pno1 = PurReturnDetail.pno1) RIGHT OUTER JOIN Purchase ON PurReturnDetail.creditno = Purchase.sno) LEFT JOIN party AS party_1 ON Purchase.pcode = party_1.pcode) " & bstr
                End If

                If tinret = True Then
                    ' This branch has the same shape as the purchase-return branch: 19 columns in
                    ' the same order, with InvNo prefixed 'TINRET-' and INo and IDate taken from
                    ' the transferin header.
                    tinretstr = "Union All SELECT batchno, product.pname,product.pno,party_1.pname as PartyName, 'TINRET-' + TinReturnDetail.creditno as InvNo, transferin.sdate as InvDate, TinReturnDetail.quantity, " &
                                "party.pname AS CompanyName,  TinReturnDetail.status, TinReturnDetail.mrp, TinReturnDetail.rate1, TinReturnDetail.rate2,  " &
                                "TinReturnDetail.taxamount , TinReturnDetail.amount, TinReturnDetail.discount, TinReturnDetail.discountper,TinReturnDetail.quantityfree, TransferIn.InvNo as INo, TransferIn.InvDate as IDate " &
                                " FROM ((((product LEFT OUTER JOIN party ON product.company = party.pcode) RIGHT OUTER JOIN" &
                                " TinReturnDetail ON product.pno1 = TinReturnDetail.pno1) RIGHT OUTER JOIN transferin ON TinReturnDetail.creditno = transferin.sno) LEFT JOIN party AS party_1 ON transferin.pcode = party_1.pcode) " & sstr
                End If

                str1 = ""

                ' Wrapping the union lets one ORDER BY sort all sources together. Sorting by
                ' status first keeps each status in one consecutive run, which the group-break
                ' logic below depends on. Within a status, text ordering of InvNo puts DBT- rows
                ' before PURRET- and then TINRET- rows.
                str1 = "Select batchno, pname, pno, partyname,InvNo,InvDate,quantity,companyname,status,mrp,rate1,rate2, taxamount,amount,discount,discountper,quantityfree, INo, Idate from (" & str & " " & purretcstr & " " & tinretstr & ") order by status, InvNo, InvDate"
                ' The previous company's recordset is closed before the variable is reused for the
                ' next query.
                If myrecordset.State = 1 Then
                    myrecordset.Close()
                End If
                myrecordset = Nothing
                myrecordset = New ADODB.Recordset
                ' Cursor type 3 is a static cursor, so RecordCount reports the real row count. A
                ' company with no matching rows adds nothing to the grid.
                myrecordset.Open(str1, myconnection, 3)


                ' The group sums start at zero for each company so that the first status group
                ' does not carry sums over from the previous company.
                qsum = 0
                freeqty = 0
                amtsum = 0
                amtdiffsum = 0
                taxsum = 0

                If myrecordset.RecordCount > 0 Then

                    ' no counts only companies that returned rows, and it is shown in the G TOTAL
                    ' row.
                    no = no + 1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    ' The company header takes CompanyName from the first record. All rows share
                    ' the same product.company filter, and the header row gets a yellow
                    ' background.
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 0, myrecordset.Fields("CompanyName").Value)
                    myform.MSHFlexGrid1.Row = myform.MSHFlexGrid1.Rows - 1
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.CellFontBold = True

                    Dim status, tempstr As String
                    Dim xamt As Double
                    Dim rgd, invno, invdate As String
                    Dim pname2 As String

                    rgd = ""
                    status = ""
                    xamt = 0
                    tempstr = ""
                    invno = ""
                    invdate = ""
                    pname2 = ""
                    Do While Not myrecordset.EOF
                        ' A status break happens on the first row (tempstr empty) and whenever the
                        ' status differs from the previous row. The previous group's subtotal is
                        ' written only when it had more than one line. For example, statuses B, B,
                        ' E give a BREAKAGE header, two lines, "TOTAL BREAKAGE : 2", then an
                        ' EXPIRED header and one line with no total row.
                        If tempstr = "" Or tempstr <> myrecordset.Fields("status").Value Then
                            If xamt > 1 Then
                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 0, "TOTAL " & status & " : " & xamt)
                                myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 6, qsum)
                                myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 7, IIf(freeqty > 0, CStr(freeqty), ""))
                                myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 8, IIf(amtsum > 0, Format(amtsum, "#0.00"), ""))
                                myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 12, IIf(taxsum > 0, Format(taxsum, "#0.00"), ""))
                                myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 13, IIf(amtdiffsum > 0, Format(amtdiffsum, "#0.00"), ""))

                                myform.MSHFlexGrid1.Row = myform.MSHFlexGrid1.Rows - 1
                                myform.MSHFlexGrid1.Col = 0
                                myform.MSHFlexGrid1.CellFontItalic = True
                            End If
                            ' Only E, B, F and P have labels. Any other code leaves status holding
                            ' the text from the last labelled group.
                            rgd = myrecordset.Fields("Status").Value

                            If rgd = "E" Then status = "EXPIRED"
                            If rgd = "B" Then status = "BREAKAGE"
                            If rgd = "F" Then status = "PURCHASE RETURN"
                            If rgd = "P" Then status = "PRICE DIFF."
                            ' The group counter and sums are cleared before the new group's header
                            ' row is written.
                            xamt = 0
                            qsum = 0
                            freeqty = 0
                            amtsum = 0
                            amtdiffsum = 0
                            taxsum = 0
                            invno = ""
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 0, status)
                            myform.MSHFlexGrid1.Row = myform.MSHFlexGrid1.Rows - 1
                            myform.MSHFlexGrid1.Col = 0
                            myform.MSHFlexGrid1.CellFontBold = True


                            tempstr = myrecordset.Fields("status").Value
                        End If

                        ' Each record adds one detail row under the current status header.
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1


                        myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 0, myrecordset.Fields("pname").Value)

                        myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 1, myrecordset.Fields("pno").Value)
                        myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 2, myrecordset.Fields("batchno").Value)
                        myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 3, myrecordset.Fields("InvNo").Value)
                        invno = myrecordset.Fields("InvNo").Value
                        myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 4, Format(myrecordset.Fields("InvDate").Value, "dd/MM/yy"))
                        invdate = myrecordset.Fields("InvDate").Value
                        myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 5, myrecordset.Fields("PartyName").Value)

                        ' Zero or negative quantities show as a blank cell but are still added
                        ' into every sum.
                        myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 6, IIf(myrecordset.Fields("quantity").Value > 0, myrecordset.Fields("quantity").Value, ""))

                        qsum = qsum + myrecordset.Fields("quantity").Value

                        ' Each quantity, free quantity, amount and tax value is added at three
                        ' levels: the status group, the company (Qty1/Qty2/Amt1/taxsum1) and the
                        ' grand total (QtyLOC/QtyLOC2/AmtLOC/withouttax).
                        Qty1 = Qty1 + myrecordset.Fields("quantity").Value
                        QtyLOC = QtyLOC + myrecordset.Fields("quantity").Value

                        myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 7, IIf(myrecordset.Fields("quantityfree").Value > 0, myrecordset.Fields("quantityfree").Value, ""))
                        freeqty = freeqty + myrecordset.Fields("quantityfree").Value

                        Qty2 = Qty2 + myrecordset.Fields("quantityfree").Value
                        QtyLOC2 = QtyLOC2 + myrecordset.Fields("quantityfree").Value

                        myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 8, IIf(myrecordset.Fields("amount").Value > 0, Format(myrecordset.Fields("amount").Value, "#0.00"), ""))
                        amtsum = amtsum + myrecordset.Fields("amount").Value

                        Amt1 = Amt1 + myrecordset.Fields("amount").Value
                        AmtLOC = AmtLOC + myrecordset.Fields("amount").Value

                        myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 9, IIf(myrecordset.Fields("mrp").Value > 0, Format(myrecordset.Fields("mrp").Value, "#0.00"), ""))

                        myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 10, IIf(myrecordset.Fields("rate1").Value > 0, Format(myrecordset.Fields("rate1").Value, "#0.00"), ""))
                        myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 11, IIf(myrecordset.Fields("rate2").Value > 0, Format(myrecordset.Fields("rate2").Value, "#0.00"), ""))
                        myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 12, IIf(myrecordset.Fields("taxamount").Value > 0, Format(myrecordset.Fields("taxamount").Value, "#0.00"), ""))
                        taxsum = taxsum + myrecordset.Fields("taxamount").Value

                        taxsum1 = taxsum1 + myrecordset.Fields("taxamount").Value
                        withouttax = withouttax + myrecordset.Fields("taxamount").Value

                        ' The difference is computed only when rate2 is positive, as rate1×qty −
                        ' rate2×qty. For example, rate1 10, rate2 8 and qty 5 give 50 − 40 =
                        ' 10.00. Rows with rate2 ≤ 0 leave column 13 blank and add nothing.
                        If myrecordset.Fields("rate2").Value > 0 Then
                            rate12diffrence = 0
                            rate12diffrence = (myrecordset.Fields("rate1").Value * myrecordset.Fields("quantity").Value - (myrecordset.Fields("rate2").Value * myrecordset.Fields("quantity").Value))
                            myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 13, Format(rate12diffrence, "#0.00"))
                            amtdiffsum = amtdiffsum + rate12diffrence
                            amtdiffsum1 = amtdiffsum1 + rate12diffrence
                            amtdiffsum2 = amtdiffsum2 + rate12diffrence
                        End If

                        ' The seven-character prefixes come from the SQL. Only returns carry a
                        ' separate invoice reference to show.
                        If Left(myrecordset.Fields("InvNo").Value, 7) = "PURRET-" Or Left(myrecordset.Fields("InvNo").Value, 7) = "TINRET-" Then
                            myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 14, myrecordset.Fields("INo").Value)
                            myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 15, Format(myrecordset.Fields("IDate").Value, "dd/MM/yy"))
                        End If

                        ' xamt counts the lines in the current status group. It feeds both the ">
                        ' 1" subtotal rule and the count shown in the subtotal text.
                        xamt = xamt + 1
                        myrecordset.MoveNext()
                    Loop

                    ' The last group of a company has no following break, so its subtotal is
                    ' written here under the same more-than-one-line rule.
                    If xamt > 1 Then

                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 0, "TOTAL " & status & " : " & xamt)
                        myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 6, qsum)
                        myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 7, IIf(freeqty > 0, CStr(freeqty), ""))
                        myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 8, IIf(amtsum > 0, Format(amtsum, "#0.00"), ""))
                        myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 12, IIf(taxsum > 0, Format(taxsum, "#0.00"), ""))
                        myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 13, IIf(amtdiffsum > 0, Format(amtdiffsum, "#0.00"), ""))

                        myform.MSHFlexGrid1.Row = myform.MSHFlexGrid1.Rows - 1
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.CellFontItalic = True

                        invno = ""
                    End If


                    ' RecordCount is the number of detail lines just written for this company,
                    ' because the loop read every record.
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 0, "COMPANY TOTAL : " & myrecordset.RecordCount)
                    myform.MSHFlexGrid1.Row = myform.MSHFlexGrid1.Rows - 1

                    myform.MSHFlexGrid1.Col = 6
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 6, Qty1)

                    myform.MSHFlexGrid1.Row = myform.MSHFlexGrid1.Rows - 1
                    myform.MSHFlexGrid1.Col = 7
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 7, IIf(Qty2 > 0, Qty2, ""))

                    myform.MSHFlexGrid1.Row = myform.MSHFlexGrid1.Rows - 1
                    myform.MSHFlexGrid1.Col = 8
                    myform.MSHFlexGrid1.CellFontBold = True
                    ' A positive Amt1 is formatted to two decimals. A zero or negative Amt1 is
                    ' written as the raw number instead of a blank.
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 8, IIf(Amt1 > 0, Format(Amt1, "#0.00"), Amt1))

                    myform.MSHFlexGrid1.Row = myform.MSHFlexGrid1.Rows - 1
                    myform.MSHFlexGrid1.Col = 12
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 12, IIf(taxsum1 > 0, Format(taxsum1, "#0.00"), ""))

                    myform.MSHFlexGrid1.Row = myform.MSHFlexGrid1.Rows - 1
                    myform.MSHFlexGrid1.Col = 13
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 13, IIf(amtdiffsum1 > 0, Format(amtdiffsum1, "#0.00"), ""))

                    ' Clearing tempstr makes the next company start with its own status header,
                    ' even when its first status matches this company's last one.
                    Qty1 = 0
                    Qty2 = 0
                    Amt1 = 0
                    amtdiffsum1 = 0
                    taxsum1 = 0
                    myform.MSHFlexGrid1.Row = myform.MSHFlexGrid1.Rows - 1
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.CellFontItalic = True
                    myform.MSHFlexGrid1.CellFontBold = True
                    tempstr = ""
                End If

            Next

            ' The last recordset opened in the loop is released here. Earlier ones were closed
            ' before each reuse.
            If Not IsNothing(myrecordset) Then
                If myrecordset.State = ADODB.ObjectStateEnum.adStateOpen Then
                    myrecordset.Close()
                End If
                myrecordset = Nothing
            End If

            ' After the For loop ends, j equals UBound(pcode1) + 1, so it is above zero whenever
            ' the loop ran. Rows grows by 3 and the total goes in Rows - 2, which leaves one blank
            ' row on each side. For example, 20 rows become 23, with the total in row 21.
            If j > 0 Then
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 3
                myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 0, "G TOTAL : " & no)
                myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 6, QtyLOC)
                myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 7, QtyLOC2)
                myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 8, Format(AmtLOC, "#0.00"))
                ' withouttax holds the sum of taxamount over all rows.
                myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 12, Format(withouttax, "#0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 13, Format(amtdiffsum2, "#0.00"))

                myform.MSHFlexGrid1.Row = myform.MSHFlexGrid1.Rows - 2
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.CellFontBold = True

                myform.MSHFlexGrid1.Col = 6
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.CellFontBold = True

                myform.MSHFlexGrid1.Col = 7
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.CellFontBold = True

                myform.MSHFlexGrid1.Col = 8
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.CellFontBold = True

                myform.MSHFlexGrid1.Col = 12
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.CellFontBold = True

                myform.MSHFlexGrid1.Col = 13
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.CellFontBold = True
            End If

            ' One fixed row keeps the header in place while scrolling. Row 2 is the first row
            ' after the empty row 1, which is the first company header when any company returned
            ' data.
            myform.MSHFlexGrid1.FixedCols = 0
            myform.MSHFlexGrid1.FixedRows = 1
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.Row = 2
            ' Redraw is turned back on only in fast mode, where it was turned off.
            If pmsUseFastMode Then myform.MSHFlexGrid1.Redraw = True
        End With


        ' The log entry records the form title and at most the first 200 characters of the label,
        ' which includes the date range.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        ' Closes the progress display opened with pmsSetProcess, using the handle CntAt.
        pmsCloseProcess(CntAt)

        ' The shared connection is closed only after the last query.
        myconnection.Close()

        myrecordset = Nothing
        GC.Collect()

    End Sub


End Class
