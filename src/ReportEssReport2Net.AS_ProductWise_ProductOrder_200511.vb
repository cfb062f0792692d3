Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class ReportEssReport2Net
	
    ''' <summary>
    ''' Fills myform's MSHFlexGrid1 with a purchase order summary: one row per product and company,
    ''' showing summed quantity, free quantity and amount for orders dated from ReportFromDate to
    ''' EndDate, limited to the given party codes and product numbers. When grp is True, rows are
    ''' ordered by company. Each company gets a yellow bold heading row, and a company with more
    ''' than one product also gets a bold italic subtotal row. A yellow grand total row follows when
    ''' more than one company (grp) or product row (not grp) was counted. A progress dialog opens on
    ''' the first record, and a cancel there closes the recordset and connection and exits early;
    ''' otherwise the method sets the captions, shows the form and writes a user log entry.
    ''' </summary>
    Private Sub AS_ProductWise_ProductOrder_200511(ByVal myform As Object, constring As String, cCode As String, pcode As String, Optional ByVal grp As Boolean = False)
        ' With On Error Resume Next, a failing statement is skipped and execution carries on with
        ' the next one, so no error reaches the caller.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog

        Dim mcn As New ADODB.Connection
        mcn.Open(constring)
        Dim sqlstr As String
        Dim rsRecord As New ADODB.Recordset
        Dim intRowPointer As Integer, i As Integer
        Dim rowcounter As Integer
        Dim mPartyString As String
        Dim mGroupBy As String
        Dim mIsAnyItemSelected As Boolean
        Dim mcompany As Double
        Dim mExp1 As Double, mExp2 As Double
        Dim mClosingQty As Double
        Dim mExp4 As Double, mExp5 As Double, mExp6 As Double
        Dim mClosingfree As Double
        Dim m2Pname As String
        Dim mTitle As String
        Dim lngRowCounter As Long

        ' In grouped mode a blank row sits under the header, so data starts at row 2, which
        ' matches the row selected near the end.
        If grp = True Then
            myform.MSHFlexGrid1.Rows = 2
        Else
            myform.MSHFlexGrid1.Rows = 1
        End If


        myform.MSHFlexGrid1.Cols = 4
        myform.MSHFlexGrid1.TextMatrix(0, 0) = "COMPANY / PRODUCT"
        myform.MSHFlexGrid1.ColAlignment(0) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(0) = 1
        myform.MSHFlexGrid1.ColWidth(0) = 2500

        myform.MSHFlexGrid1.TextMatrix(0, 1) = "QTY"
        myform.MSHFlexGrid1.ColAlignment(1) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(1) = 7
        myform.MSHFlexGrid1.ColWidth(1) = 1000

        myform.MSHFlexGrid1.TextMatrix(0, 2) = "FREE"
        myform.MSHFlexGrid1.ColAlignment(2) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(2) = 7
        myform.MSHFlexGrid1.ColWidth(2) = 1000

        myform.MSHFlexGrid1.TextMatrix(0, 3) = "AMT"
        myform.MSHFlexGrid1.ColAlignment(3) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(3) = 7
        myform.MSHFlexGrid1.ColWidth(3) = 1700

        ' When the party grid has no selection, ",0" is appended to the IN list, so cCode "5,7"
        ' becomes "5,7,0"; cCode must already be a comma-separated list that can be spliced into
        ' the SQL.
        mIsAnyItemSelected = AS_CheckIfAnyItemIsSelectedInGrid_200511(SK_FrmCusparty.MSHFlexGrid2)
        If mIsAnyItemSelected = False Then
            mPartyString = cCode & ",0"
        Else
            mPartyString = cCode
        End If

        mGroupBy = ""
        ' Sorting by company first keeps each company's rows together, and the company-break check
        ' after MoveNext depends on that order.
        If grp = True Then
            mGroupBy = "order by party.pname, product.pname"
        Else
            mGroupBy = "order by product.pname"
        End If
        ' Grouping by both product and company name makes each result row one product under one
        ' company, so in ungrouped mode a product bought from two companies appears twice. Dates
        ' are written as MM/dd/yyyy inside # delimiters for the date literal, and pcode is spliced
        ' in as an IN list.
        sqlstr = "SELECT product.pname, party.pname AS Company, " _
            & " sum(companyorderdetail.quantity) as TotQty, sum(companyorderdetail.free) as TotFree, " _
            & " sum(companyorderdetail.amount) as TotAmt " _
            & "FROM ((party RIGHT OUTER JOIN companyorder ON party.pcode = companyorder.pcode) " _
            & "LEFT OUTER JOIN (product RIGHT OUTER JOIN companyorderdetail ON product.pno1 = companyorderdetail.pno1) " _
            & "ON companyorder.sno = companyorderdetail.sno) " _
            & "WHERE (companyorder.[date] BETWEEN #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# AND #" & Format(EndDate, "MM\/dd\/yyyy") & "#) " _
            & " AND (companyorder.pcode IN (" & mPartyString & ")) " _
            & "AND (companyorderdetail.pno1 IN (" & pcode & ")) " _
            & "Group by product.pname, party.pname " & mGroupBy

        ' CursorType 3 (adOpenStatic) gives a usable RecordCount and AbsolutePosition, which the
        ' loop relies on.
        rsRecord.Open(sqlstr, mcn, 3)

        Dim mycomp As String = ""
        mcompany = 0
        mExp1 = 0
        mExp2 = 0
        mExp4 = 0
        mClosingQty = 0
        mExp5 = 0
        mExp6 = 0
        mClosingfree = 0
        If rsRecord.RecordCount > 0 Then
            Do While rsRecord.EOF <> True
                ' AbsolutePosition is 1-based: record 1 opens the progress dialog and stores its
                ' handle in i, and every later record polls that handle for a cancel.
                intRowPointer = rsRecord.AbsolutePosition
                lngRowCounter = intRowPointer
                mTitle = "Purchase Order Report [Product Wise] Form : " & Format(ReportFromDate, "dd/MM/yy") & " To " & Format(EndDate, "dd/MM/yy")
                If Val(lngRowCounter) = 1 Then
                    i = pmsSetProcess("Please Wait !!! Preparing Report.....", mTitle)
                Else
                    If pmsProcessStatus(i, "") = True Then
                        pmsCloseProcess(i)
                        rsRecord.Close()
                        mcn.Close()
                        Exit Sub
                    End If
                End If
                m2Pname = "Gathering Information....."
                If grp = True Then
                    ' A null company name is mapped to "BLANK" here and at each later read, so
                    ' heading detection and the next-company peek compare the same text.
                    If mycomp = "" Or mycomp <> IIf(IsDBNull(rsRecord!company.Value), "BLANK", rsRecord!company.Value) Then
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.TextMatrix(myform.MSHFlexGrid1.Rows - 1, 0) = IIf(IsDBNull(rsRecord!company.Value), "BLANK", rsRecord!company.Value)
                        myform.MSHFlexGrid1.Row = myform.MSHFlexGrid1.Rows - 1
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.CellFontBold = True
                        mycomp = IIf(IsDBNull(rsRecord!company.Value), "BLANK", rsRecord!company.Value)
                        ' mcompany, mExp1, mExp4 and mExp2 hold the current company's product
                        ' count, quantity, free and amount; they restart at each new heading.
                        mcompany = 0
                        mExp2 = 0
                        mExp1 = 0
                        mExp4 = 0

                        ' In grouped mode rowcounter counts companies, not product rows.
                        rowcounter = rowcounter + 1
                    End If
                End If
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                myform.MSHFlexGrid1.TextMatrix(myform.MSHFlexGrid1.Rows - 1, 0) = rsRecord!pname.Value
                myform.MSHFlexGrid1.TextMatrix(myform.MSHFlexGrid1.Rows - 1, 1) = rsRecord!totQty.Value
                ' mExp1, mExp4 and mExp2 are per-company sums, while mExp5, mClosingfree and mExp6
                ' are grand totals that are never reset; mClosingQty counts all product rows for
                ' the grand total label.
                mExp1 = mExp1 + rsRecord!totQty.Value
                mExp5 = mExp5 + rsRecord!totQty.Value
                myform.MSHFlexGrid1.TextMatrix(myform.MSHFlexGrid1.Rows - 1, 2) = rsRecord!totfree.Value
                mExp4 = mExp4 + rsRecord!totfree.Value
                mClosingfree = mClosingfree + rsRecord!totfree.Value
                myform.MSHFlexGrid1.TextMatrix(myform.MSHFlexGrid1.Rows - 1, 3) = Format(rsRecord!totAmt.Value, "#0.00")
                mExp2 = mExp2 + rsRecord!totAmt.Value
                mExp6 = mExp6 + rsRecord!totAmt.Value
                mcompany = mcompany + 1
                mClosingQty = mClosingQty + 1
                ' In ungrouped mode rowcounter counts product rows instead.
                If grp = False Then rowcounter = rowcounter + 1
                ' The cursor moves first so the following block can peek at the next record's
                ' company and decide whether the current company has ended.
                rsRecord.MoveNext()
                If grp = True Then
                    Dim nextComp As String = ""
                    ' At end of data nextComp is empty, which never equals mycomp (at least
                    ' "BLANK"), so the last company is always closed.
                    If rsRecord.EOF = True Then
                        nextComp = ""
                    Else
                        nextComp = IIf(IsDBNull(rsRecord!company.Value), "BLANK", rsRecord!company.Value)
                    End If
                    If mycomp <> nextComp Then
                        ' A subtotal appears only for two or more products: a company with one
                        ' product shows just its heading and product row, while one with three
                        ' ends with "COMP TOTAL : 3".
                        If mcompany > 1 Then
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            myform.MSHFlexGrid1.row = myform.MSHFlexGrid1.Rows - 1
                            myform.MSHFlexGrid1.col = 0
                            myform.MSHFlexGrid1.cellfontbold = True
                            myform.MSHFlexGrid1.TextMatrix(myform.MSHFlexGrid1.Rows - 1, 0) = "COMP TOTAL : " & mcompany
                            myform.MSHFlexGrid1.row = myform.MSHFlexGrid1.Rows - 1
                            myform.MSHFlexGrid1.col = 1
                            myform.MSHFlexGrid1.cellfontbold = True
                            myform.MSHFlexGrid1.TextMatrix(myform.MSHFlexGrid1.Rows - 1, 1) = mExp1
                            myform.MSHFlexGrid1.row = myform.MSHFlexGrid1.Rows - 1
                            myform.MSHFlexGrid1.col = 2
                            myform.MSHFlexGrid1.cellfontbold = True
                            myform.MSHFlexGrid1.TextMatrix(myform.MSHFlexGrid1.Rows - 1, 2) = mExp4
                            myform.MSHFlexGrid1.row = myform.MSHFlexGrid1.Rows - 1
                            myform.MSHFlexGrid1.col = 3
                            myform.MSHFlexGrid1.cellfontbold = True
                            myform.MSHFlexGrid1.TextMatrix(myform.MSHFlexGrid1.Rows - 1, 3) = Format(mExp2, "#0.00")

                            myform.MSHFlexGrid1.Row = myform.MSHFlexGrid1.Rows - 1
                            myform.MSHFlexGrid1.Col = 0
                            myform.MSHFlexGrid1.CellFontItalic = True
                            myform.MSHFlexGrid1.Col = 1
                            myform.MSHFlexGrid1.CellFontItalic = True
                            myform.MSHFlexGrid1.Col = 2
                            myform.MSHFlexGrid1.CellFontItalic = True
                            myform.MSHFlexGrid1.Col = 3
                            myform.MSHFlexGrid1.CellFontItalic = True
                        End If
                        ' The counters reset on every company change, even when no subtotal row
                        ' was written.
                        mcompany = 0
                        mExp1 = 0
                        mExp4 = 0
                        mExp2 = 0
                    End If
                End If
            Loop
        End If

        ' For example, an ungrouped report with a single product row leaves rowcounter at 1 and
        ' gets no grand total. Three rows are added and the totals go into the second-to-last,
        ' leaving a blank row before and after.
        If rowcounter > 1 Then
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 3
            myform.MSHFlexGrid1.TextMatrix(myform.MSHFlexGrid1.Rows - 2, 0) = "G TOTAL : " & mClosingQty

            myform.MSHFlexGrid1.TextMatrix(myform.MSHFlexGrid1.Rows - 2, 1) = mExp5
            myform.MSHFlexGrid1.TextMatrix(myform.MSHFlexGrid1.Rows - 2, 2) = mClosingfree
            myform.MSHFlexGrid1.TextMatrix(myform.MSHFlexGrid1.Rows - 2, 3) = Format(mExp6, "#0.00")

            myform.MSHFlexGrid1.Row = myform.MSHFlexGrid1.Rows - 2
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True

            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True

            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True

            myform.MSHFlexGrid1.Col = 3
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True
        End If

        ' One fixed row keeps the header visible while scrolling, and no columns are fixed.
        myform.MSHFlexGrid1.FixedCols = 0
        myform.MSHFlexGrid1.FixedRows = 1
        ' The cursor is placed on the first data row, which is row 2 in grouped mode because of
        ' the blank spacer row.
        If grp = True Then
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.Row = 2
        Else
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.Row = 1
        End If

        With myform.Label3
            .Font = New Font(myform.Label3.Font.name.ToString(), myform.Label3.Font.size, FontStyle.Regular Or FontStyle.Bold)
        End With
        If grp = True Then
            myform.Label3.Text = "Purchase Order Product Wise Company Wise From : " & Format(ReportFromDate, "dd/MM/yy") & " To " & Format(EndDate, "dd/MM/yy")
        Else
            myform.Label3.Text = "Purchase Order Product Wise From : " & Format(ReportFromDate, "dd/MM/yy") & " To " & Format(EndDate, "dd/MM/yy")
        End If

        myform.Text = "Purchase Order Report"

        myform.Show()
        ' The label text is cut to its first 200 characters for the log entry.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)


        ' Closes the progress dialog whose handle was obtained on the first record.
        pmsCloseProcess(i)



        ' myform is passed ByVal, so this clears only the local reference; the shown form stays
        ' open.
        myform = Nothing
        mcn.Close()
        rsRecord = Nothing
        GC.Collect()
    End Sub

End Class
