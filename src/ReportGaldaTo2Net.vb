Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Builds a credit-note register in the grid of myform, grouped by party, optionally by
    ''' company, then by status, from credit notes and optionally from sale and transfer-out return
    ''' details. ProductCode and PartyCode go straight into SQL IN (...) lists, so callers must pass
    ''' non-empty lists already formatted as SQL values. The date range comes from ReportFromDate
    ''' and EndDate, and the status choice comes from SK_FrmCusparty, which must still be open when
    ''' this runs. This method closes that form.
    ''' </summary>
    Public Sub AS_PartyWiseCreditNoteRegister_WithoutINVGroup_290311(ByVal myform As Object, ByVal constring As String, Optional ByVal SaleRet As Boolean = False, Optional ByVal Tout As Boolean = False, Optional ByVal PartyCode As String = "", Optional ByVal PartyName As String = "", Optional ByVal GroupBySupp As Boolean = False, Optional ByVal GroupByCompany As Boolean = False, Optional ByVal ProductCode As String = "", Optional ByVal ProductName As String = "", Optional ByVal pmsUseFastMode As Boolean = False)

        ' From here on, any runtime error lets execution continue at the next statement. A failed
        ' query or a missing field therefore does not reach the caller; the grid is just left
        ' partly filled.
        On Error Resume Next
        Dim pmsLogClass As New clsPmsErrorLog
        Dim PmsMainCon As New ADODB.Connection
        ' This one connection serves the single query below. It is closed both on the normal path
        ' and in the cancel path inside the loop.
        PmsMainCon.Open(constring)
        Dim pmsMainQuery As String = ""
        Dim LoopStatus As String
        Dim pmsStatusCode As String
        Dim pmsLoopRec As Integer
        Dim pmsLoopSap As Integer
        Dim pmsStatusRowCount As Integer
        Dim pmsStatusFinalCount As Integer
        Dim LoopCounter As Long
        Dim PartyInvRow As Integer
        Dim CompanyInvRow As Long
        Dim TotalQty As Double
        Dim TotalFree As Double
        Dim TotalAmount As Double

        Dim SubExpQty As Long
        Dim SubExpFree As Long
        Dim subExpAmt As Double
        Dim PartySubExpQty As Long
        Dim PartySubExpFree As Long
        Dim PartysubExpAmt As Double

        Dim pmsQuery As String
        Dim pmsQuerySaleRet As String
        Dim pmsQueryTout As String
        Dim pmsStatusString As String
        Dim pmsStatus As String
        Dim pmsQueryRange As String
        Dim pmsQuerySaleRetRange As String
        Dim pmsQueryToutRange As String
        Dim pmsPartyGroup As String
        Dim pmsCurrentGroup As String
        Dim pmsCurrentComGroup As String
        Dim pmsStatusFinalSelection As String

        Dim pmsProgId2 As Integer
        Dim pmsStatus2 As String
        Dim pmsRs As New ADODB.Recordset

        Dim myform1 As Object
        myform1 = myform

        Dim nlStatus As String = ""
        Dim blStatus As String = ""
        Dim expStatus As String = ""
        Dim pwdStatus As String = ""
        ' Rows 1 to 3 in column 1 of the selection grid each switch one status code on when the
        ' cell holds 1. The codes are F, B and E, in that order.
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
            nlStatus = "F"
        Else
            nlStatus = ""
        End If
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
            blStatus = "B"
        Else
            blStatus = ""
        End If
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(3, 1) = 1 Then
            expStatus = "E"
        Else
            expStatus = ""
        End If
        '''''''''
        If SK_FrmCusparty.Check1.Checked = True Then
            pwdStatus = "P"
        Else
            pwdStatus = ""
        End If

        ' Builds a quoted, comma-separated list for a SQL IN clause. When Check1 is checked, the
        ' list is only 'P' and the grid is ignored. Otherwise, with rows 1 and 3 marked, the list
        ' becomes 'F','E'.
        pmsStatusFinalSelection = ""
        If pwdStatus <> "" Then
            pmsStatusFinalSelection = "'" & pwdStatus & "'"
        Else
            pmsStatusFinalSelection = ""

            ' Each code is appended with a leading comma only when the list already has an entry,
            ' so the list never starts with a comma.
            If nlStatus <> "" Then
                If pmsStatusFinalSelection = "" Then
                    pmsStatusFinalSelection = "'" & nlStatus & "'"
                Else
                    pmsStatusFinalSelection = pmsStatusFinalSelection & "," & "'" & nlStatus & "'"
                End If
            End If

            If blStatus <> "" Then
                If pmsStatusFinalSelection = "" Then
                    pmsStatusFinalSelection = "'" & blStatus & "'"
                Else
                    pmsStatusFinalSelection = pmsStatusFinalSelection & "," & "'" & blStatus & "'"
                End If
            End If

            If expStatus <> "" Then
                If pmsStatusFinalSelection = "" Then
                    pmsStatusFinalSelection = "'" & expStatus & "'"
                Else
                    pmsStatusFinalSelection = pmsStatusFinalSelection & "," & "'" & expStatus & "'"
                End If
            End If

        End If

        ' Every row added below goes through this grid. Headers, detail lines and totals are all
        ' appended by raising .Rows by one and then writing to .Rows - 1.
        With myform1.MSHFlexGrid1

            '''''''''
            .set_Cols(5)
            ' Row 0 holds the column captions and row 1 stays blank. Report rows therefore start
            ' at row 2, which is where the cursor is placed at the end.
            .Rows = 2
            .set_TextMatrix(0, 0, "PARTY / PRODUCT")
            .set_ColWidth(0, "3000")
            .set_ColAlignment(0, 1) 'Left Justify
            .set_ColAlignmentfixed(0, 1)

            .set_TextMatrix(0, 1, "PNO")
            .set_ColWidth(1, "1000")
            .set_ColAlignment(1, 1) 'Left Justify
            .set_ColAlignmentfixed(1, 1)

            .set_TextMatrix(0, 2, "QTY")
            .set_ColWidth(2, "1000")
            .set_ColAlignment(2, 7) 'Right Justify
            .set_ColAlignmentfixed(2, 7)

            .set_TextMatrix(0, 3, "FREE")
            .set_ColWidth(3, "1000")
            .set_ColAlignment(3, 7) 'Right Justify
            .set_ColAlignmentfixed(3, 7)

            .set_TextMatrix(0, 4, "AMT")
            .set_ColWidth(4, "1500")
            .set_ColAlignment(4, 7) 'Right Justify
            .set_ColAlignmentfixed(4, 7)

            ' The WHERE clause is built three times, once per source table, so each union branch
            ' filters on its own date, status, product and party columns. Dates are written as
            ' month-first #...# literals for the date comparison.
            If pmsStatusFinalSelection <> "" Then
                pmsQueryRange = " where credit.creditdate between #" & Format(ReportFromDate, "MM\/dd\/yy") & "# and #" & Format(EndDate, "MM\/dd\/yy") & "#  and creditdetail.pno1 in (" & ProductCode & ") AND creditdetail.status in (" & pmsStatusFinalSelection & ") and credit.pcode in (" & PartyCode & ")"
                pmsQuerySaleRetRange = " where sale.invdate between #" & Format(ReportFromDate, "MM\/dd\/yy") & "# and #" & Format(EndDate, "MM\/dd\/yy") & "# and SalesReturnDetail.pno1 in (" & ProductCode & ") AND SalesReturnDetail.status in (" & pmsStatusFinalSelection & ") and sale.pcode in (" & PartyCode & ")"
                pmsQueryToutRange = " where transferout.invdate between #" & Format(ReportFromDate, "MM\/dd\/yy") & "# and #" & Format(EndDate, "MM\/dd\/yy") & "# and toutreturndetail.pno1 in (" & ProductCode & ") AND toutreturndetail.status in (" & pmsStatusFinalSelection & ") and Transferout.pcode in (" & PartyCode & ")"
            Else
                ' With no status selected at all, every status except P is included rather than
                ' none.
                pmsQueryRange = " where credit.creditdate between #" & Format(ReportFromDate, "MM\/dd\/yy") & "# and #" & Format(EndDate, "MM\/dd\/yy") & "# and creditdetail.pno1 in (" & ProductCode & ") AND creditdetail.status <>'P' and credit.pcode in (" & PartyCode & ")"
                pmsQuerySaleRetRange = " where sale.invdate between #" & Format(ReportFromDate, "MM\/dd\/yy") & "# and #" & Format(EndDate, "MM\/dd\/yy") & "# and  SalesReturnDetail.pno1 in (" & ProductCode & ") AND SalesReturnDetail.status <>'P' and sale.pcode in (" & PartyCode & ")"
                pmsQueryToutRange = " where transferout.invdate between #" & Format(ReportFromDate, "MM\/dd\/yy") & "# and #" & Format(EndDate, "MM\/dd\/yy") & "# and toutreturndetail.pno1 in (" & ProductCode & ") AND toutreturndetail.status <>'P' and transferout.pcode in (" & PartyCode & ")"
            End If
            '"Credit" pmsQueryRange

            '"salesreturndetail"  pmsQuerySaleRetRange
            '"toutreturndetail" pmsQueryToutRange

            pmsQuery = "" _
                    & "SELECT product.pname, product.pno, product.pno1, creditdetail.quantity AS TotalQty, creditdetail.amount AS TotalAmount, creditdetail.quantityfree AS TotalFree, " _
                    & " creditdetail.status, PartyTbl.pname AS PartyName, Company.pname AS companyName " _
                    & "FROM ((creditdetail LEFT OUTER JOIN (product LEFT OUTER JOIN party Company ON product.company = Company.pcode) ON creditdetail.pno1 = product.pno1) RIGHT OUTER JOIN (party PartyTbl RIGHT OUTER JOIN credit ON PartyTbl.pcode = credit.pcode) ON creditdetail.creditno = credit.creditno) " & pmsQueryRange


            ' The sale-return branch is added with UNION ALL, so lines identical to credit-note
            ' lines are kept and summed, not merged. Its columns follow the same order as the
            ' first branch, which the union requires.
            If SaleRet = True Then
                pmsQuerySaleRet = "" _
                    & " Union All SELECT [product].[pname],[product].[pno], [product].[pno1], salesreturndetail.quantity AS TotalQty, salesreturndetail.amount AS totalAmount, " _
                    & " salesreturndetail.quantityfree AS TotalFree, salesreturndetail.status, PartyTbl.pname AS PartyName, Company.pname AS companyName" _
                    & " FROM ((party Company RIGHT OUTER JOIN product ON [Company].[pcode] = [product].[company]) RIGHT OUTER JOIN ((sale LEFT OUTER JOIN salesreturndetail ON sale.invno = salesreturndetail.creditno) LEFT OUTER JOIN party PartyTbl ON sale.pcode = PartyTbl.pcode)" _
                    & " ON product.pno1 = salesreturndetail.pno1) " & pmsQuerySaleRetRange
            Else
                pmsQuerySaleRet = ""
            End If


            ' The transfer-out branch is built the same way over transferout and toutreturndetail.
            ' It aliases product as product_1 but returns the same nine columns in the same order.
            If Tout = True Then
                pmsQueryTout = "" _
                    & " Union All SELECT product_1.pname, product_1.pno, product_1.pno1, " _
                    & " toutreturndetail.quantity AS TotalQty, toutreturndetail.amount AS totalAmount, " _
                    & " toutreturndetail.quantityfree AS TotalFree, toutreturndetail.status, " _
                    & " PartyTbl.pname AS PartyName, Company.pname AS companyName" _
                    & " FROM ((party Company RIGHT OUTER JOIN " _
                    & " product product_1 ON Company.pcode = product_1.company) RIGHT OUTER JOIN ((transferout LEFT OUTER JOIN toutreturndetail ON transferout.invno = toutreturndetail.creditno) LEFT OUTER JOIN party PartyTbl ON transferout.pcode = PartyTbl.pcode)" _
                    & " ON product_1.pno1 = toutreturndetail.pno1) " & pmsQueryToutRange
            Else
                pmsQueryTout = ""
            End If

            ' Every ordering starts with Partyname, so each party's rows arrive together and the
            ' party break logic in the loop works. With GroupByCompany, CompanyName comes next so
            ' that company headers are not repeated within a party.
            If GroupByCompany = True And GroupBySupp = True Then
                pmsPartyGroup = "Order by Partyname, CompanyName,status, pname"
            ElseIf GroupByCompany = True And GroupBySupp = False Then
                pmsPartyGroup = "Order by Partyname, CompanyName,status, pname"
            ElseIf GroupByCompany = False And GroupBySupp = True Then
                pmsPartyGroup = "Order by Partyname,status, pname"
            Else
                pmsPartyGroup = "Order by Partyname, status, pname"
            End If

            ' The outer query sums quantity, free quantity and amount across all branches per
            ' party, product, company and status. A product returned under two statuses by one
            ' party therefore yields two lines.
            pmsMainQuery = "SELECT PartyName, pname, pno, pno1, " _
                    & " SUM(TotalQty) AS TotalQty, SUM(TotalAmount) AS TotalAmount, " _
                    & " SUM(TotalFree) AS TotalFree, companyName, " _
                    & " status FROM  " _
                    & " (" & pmsQuery & " " & pmsQuerySaleRet & " " & pmsQueryTout & ")" _
                    & " GROUP BY PartyName, pname, pno, pno1, companyName, status " _
                    & pmsPartyGroup

            ' A static cursor is used so that RecordCount and AbsolutePosition hold real values
            ' for the progress logic.
            pmsRs = Nothing
            pmsRs = New ADODB.Recordset
            pmsRs.Open(pmsMainQuery, PmsMainCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' With no records, nothing is added below the blank row. The grand total is then also
            ' skipped, because pmsLoopSap stays 0.
            If pmsRs.RecordCount > 0 Then
                pmsCurrentGroup = ""
                pmsCurrentComGroup = ""
                PartyInvRow = 0
                pmsLoopSap = 0
                ' Fast mode turns repainting off for the whole fill. It is turned back on after
                ' the loop or in the cancel path.
                Select Case pmsUseFastMode
                    Case True
                        .Redraw = False
                End Select
                Do While pmsRs.EOF = False
                    ' AbsolutePosition is 1-based, so LoopCounter is 1 only on the first record.
                    ' That is when the progress display is created.
                    pmsProgId2 = CInt(pmsRs.AbsolutePosition)
                    LoopCounter = pmsProgId2
                    ' This is the same text later written to Label3. Here it is only the progress
                    ' caption.
                    LoopStatus = "Product Company Wise Breakage Expiry From" & " : " & Format(ReportFromDate, "dd/MM/yy") & " " & "To" & " " & Format(EndDate, "dd/MM/yy")
                    Select Case Val(LoopCounter)
                        Case 1
                            ' pmsLoopRec holds the handle returned for the progress display. Later
                            ' checks and the final close both use it.
                            pmsLoopRec = pmsSetProcess("Please Wait !!! Preparing Report.....", LoopStatus)
                        Case Else
                            Select Case pmsUseFastMode
                                Case True
                                    ' In fast mode, the cancel check runs only every 25th record
                                    ' and on the last one. With 60 records, the checks fall at 25,
                                    ' 50 and 60; all other records jump straight to ChkPoint.
                                    If Val(LoopCounter) Mod 25 <> 0 And Val(LoopCounter) <> Val(pmsRs.RecordCount) Then GoTo ChkPoint
                            End Select
                            ' A True result ends the report early. The recordset, the progress
                            ' display and the connection are closed, and the sub exits without
                            ' closing SK_FrmCusparty or writing the user log.
                            Select Case pmsProcessStatus(pmsLoopRec, "")
                                Case True
                                    Select Case pmsUseFastMode
                                        Case True
                                            .Redraw = True
                                    End Select
                                    pmsRs.Close()
                                    pmsCloseProcess(pmsLoopRec)
                                    PmsMainCon.Close()
                                    Exit Sub
                            End Select
                    End Select
ChkPoint:
                    pmsStatus2 = "Gathering Information....."


                    ' A new party name adds a bold yellow header row. It also resets the party
                    ' subtotals and clears the status and company trackers, so both headers are
                    ' written again under the new party.
                    If pmsCurrentGroup = "" Or pmsCurrentGroup <> pmsRs.Fields("partyname").Value Then
                        .Rows = .Rows + 1
                        .set_TextMatrix(.Rows - 1, 0, pmsRs.Fields("partyname").Value)
                        .Row = .Rows - 1
                        .col = 0
                        .CellFontBold = True
                        .CellBackColor = Color.Yellow
                        PartySubExpQty = 0
                        PartySubExpFree = 0
                        PartysubExpAmt = 0
                        pmsStatus = ""
                        pmsCurrentGroup = pmsRs.Fields("partyname").Value
                        pmsCurrentComGroup = ""
                        ' This counts distinct parties seen. The grand total appears only when it
                        ' exceeds 1.
                        pmsLoopSap = pmsLoopSap + 1
                    End If



                    ' Company headers and company subtotal resets happen only when grouping by
                    ' company. CompanyInvRow is still counted in either case.
                    If GroupByCompany = True Then
                        If pmsCurrentComGroup = "" Or pmsCurrentComGroup <> pmsRs.Fields("companyname").Value Then
                            .Rows = .Rows + 1
                            .set_TextMatrix(.Rows - 1, 0, pmsRs.Fields("companyname").Value)
                            .Row = .Rows - 1
                            .col = 0
                            .CellFontItalic = True
                            .CellBackColor = Color.Yellow
                            SubExpQty = 0
                            SubExpFree = 0
                            subExpAmt = 0
                            ' Clearing pmsStatus forces a status header under every new company,
                            ' even when the status matches the previous company's last one.
                            pmsStatus = ""
                            pmsCurrentComGroup = ""
                            pmsCurrentComGroup = pmsRs.Fields("companyname").Value
                        End If
                    End If

                    ' A status header is written each time the status changes within the current
                    ' party or company. The codes map to the captions shown; for example, B
                    ' becomes BREAKAGE.
                    If pmsStatus = "" Or pmsStatus <> pmsRs.Fields("status").Value Then
                        pmsStatusCode = pmsRs.Fields("Status").Value
                        If pmsStatusCode = "E" Then pmsStatusString = "EXPIRED"
                        If pmsStatusCode = "B" Then pmsStatusString = "BREAKAGE"
                        If pmsStatusCode = "F" Then pmsStatusString = "SALE RETURN"
                        If pmsStatusCode = "P" Then pmsStatusString = "PRICE DIFF"
                        pmsStatusRowCount = 0
                        .Rows = .Rows + 1
                        .set_TextMatrix(.Rows - 1, 0, pmsStatusString)
                        .Row = .Rows - 1
                        .col = 0
                        .CellFontBold = True
                        pmsStatus = pmsRs.Fields("status").Value
                    End If

                    .Rows = .Rows + 1

                    ' The product cell joins name and pno1 with a dash. A null pno is shown as an
                    ' empty cell instead of failing.
                    .set_TextMatrix(.Rows - 1, 0, pmsRs.Fields("pname").Value & "-" & pmsRs.Fields("pno1").Value)
                    .set_TextMatrix(.Rows - 1, 1, IIf(IsDBNull(pmsRs.Fields("pno").Value), "", pmsRs.Fields("pno").Value))

                    ' Zero or negative quantities show as blank cells, but they are still added to
                    ' all three running totals below.
                    .set_TextMatrix(.Rows - 1, 2, IIf(pmsRs.Fields("TotalQty").Value > 0, pmsRs.Fields("TotalQty").Value, ""))

                    ' Each value feeds three accumulators: company, party and grand. The company
                    ' and party ones are reset only when their header is written, not when their
                    ' total row is printed.
                    SubExpQty = SubExpQty + pmsRs.Fields("TotalQty").Value
                    PartySubExpQty = PartySubExpQty + pmsRs.Fields("TotalQty").Value
                    TotalQty = TotalQty + pmsRs.Fields("TotalQty").Value

                    .set_TextMatrix(.Rows - 1, 3, IIf(pmsRs.Fields("totalFree").Value > 0, pmsRs.Fields("totalFree").Value, ""))
                    SubExpFree = SubExpFree + pmsRs.Fields("totalFree").Value
                    PartySubExpFree = PartySubExpFree + pmsRs.Fields("totalFree").Value
                    TotalFree = TotalFree + pmsRs.Fields("totalFree").Value

                    ' Amounts display with two decimals, so 12.5 shows as 12.50. Non-positive
                    ' amounts are left blank.
                    .set_TextMatrix(.Rows - 1, 4, IIf(pmsRs.Fields("totalAmount").Value > 0, Format(pmsRs.Fields("totalAmount").Value, "#0.00"), ""))
                    subExpAmt = subExpAmt + pmsRs.Fields("totalAmount").Value
                    PartysubExpAmt = PartysubExpAmt + pmsRs.Fields("totalAmount").Value
                    TotalAmount = TotalAmount + pmsRs.Fields("totalAmount").Value

                    ' CompanyInvRow and PartyInvRow count detail lines per group and label the
                    ' total rows. pmsStatusFinalCount counts all detail lines for the grand total.
                    pmsStatusRowCount = pmsStatusRowCount + 1
                    CompanyInvRow = CompanyInvRow + 1
                    pmsStatusFinalCount = pmsStatusFinalCount + 1

                    PartyInvRow = PartyInvRow + 1

                    ' Group totals are decided after moving ahead, by comparing the next record
                    ' with the groups just filled. A total row therefore lands right after the
                    ' group's last detail line.
                    pmsRs.MoveNext()

                    ' At the end of data, the last company and party totals are flushed here,
                    ' because there is no next record to trigger them.
                    If pmsRs.EOF = True Then


                        ' A group with only one detail line gets no total row. The same
                        ' more-than-one rule applies to party totals.
                        If GroupByCompany = True Then
                            If CompanyInvRow > 1 Then
                                .Rows = .Rows + 1
                                .set_TextMatrix(.Rows - 1, 0, "COMPANY TOTAL : " & CompanyInvRow)
                                .set_TextMatrix(.Rows - 1, 2, CStr(SubExpQty))
                                .set_TextMatrix(.Rows - 1, 3, CStr(SubExpFree))
                                .set_TextMatrix(.Rows - 1, 4, Format(subExpAmt, "#0.00"))
                                .Row = .Rows - 1 'PNAME
                                .col = 0
                                .CellFontItalic = True
                                .Cellfontbold = True
                                .col = 2
                                .CellFontItalic = True
                                .col = 3
                                .CellFontItalic = True
                                .col = 4
                                .CellFontItalic = True
                            End If
                        End If

                        If PartyInvRow > 1 Then
                            .Rows = .Rows + 1
                            .set_TextMatrix(.Rows - 1, 0, "PARTY TOTAL : " & PartyInvRow)
                            .set_TextMatrix(.Rows - 1, 2, CStr(PartySubExpQty))

                            .set_TextMatrix(.Rows - 1, 3, CStr(PartySubExpFree))
                            .set_TextMatrix(.Rows - 1, 4, Format(PartysubExpAmt, "#0.00"))
                            .Row = .Rows - 1 'PNAME
                            .col = 0
                            .CellFontItalic = True
                            .CellFontBold = True
                            .col = 2
                            .CellFontItalic = True
                            .CellFontBold = True
                            .col = 3
                            .CellFontItalic = True
                            .CellFontBold = True
                            .col = 4
                            .CellFontItalic = True
                            .CellFontBold = True

                        End If
                    Else
                        ' A company total is due when either the company or the party changes. A
                        ' new party always closes the open company group, even if the company name
                        ' repeats.
                        If pmsRs.Fields("companyname").Value <> pmsCurrentComGroup Or pmsRs.Fields("partyname").Value <> pmsCurrentGroup Then

                            If CompanyInvRow > 1 Then
                                If GroupByCompany = True Then
                                    .Rows = .Rows + 1
                                    .set_TextMatrix(.Rows - 1, 0, "COMPANY TOTAL : " & CompanyInvRow)
                                    .set_TextMatrix(.Rows - 1, 2, CStr(SubExpQty))
                                    .set_TextMatrix(.Rows - 1, 3, CStr(SubExpFree))
                                    .set_TextMatrix(.Rows - 1, 4, Format(subExpAmt, "#0.00"))
                                    .Row = .Rows - 1 'PNAME
                                    .col = 0
                                    .CellFontItalic = True
                                    .Cellfontbold = True
                                    .col = 2
                                    .CellFontItalic = True
                                    .col = 3
                                    .CellFontItalic = True
                                    .col = 4
                                    .CellFontItalic = True

                                End If
                            End If
                            ' The company line counter is reset on any company or party break,
                            ' whether or not a total row was printed.
                            CompanyInvRow = 0
                        End If

                        ' A party total is printed only on a party change, and always after any
                        ' company total for that party.
                        If pmsRs.Fields("partyname").Value <> pmsCurrentGroup Then

                            If PartyInvRow > 1 Then
                                .Rows = .Rows + 1
                                .set_TextMatrix(.Rows - 1, 0, "PARTY TOTAL : " & PartyInvRow)
                                .set_TextMatrix(.Rows - 1, 2, CStr(PartySubExpQty))
                                .set_TextMatrix(.Rows - 1, 3, CStr(PartySubExpFree))
                                .set_TextMatrix(.Rows - 1, 4, Format(PartysubExpAmt, "#0.00"))
                                .Row = .Rows - 1 'PNAME
                                .col = 0
                                .CellFontItalic = True
                                .CellFontBold = True
                                .col = 2
                                .CellFontItalic = True
                                .CellFontBold = True
                                .col = 3
                                .CellFontItalic = True
                                .CellFontBold = True
                                .col = 4
                                .CellFontItalic = True
                                .CellFontBold = True
                            End If
                            ' The party line counter is reset here. The party amount sums are
                            ' reset when the next party's header is written.
                            PartyInvRow = 0

                        End If
                    End If


                Loop


                Select Case pmsUseFastMode
                    Case True
                        .Redraw = True
                End Select

            End If


            ' A grand total needs more than one party. Three rows are added and the middle one is
            ' written, which leaves a blank row on each side.
            If pmsLoopSap > 1 Then
                .Rows = .Rows + 3
                .set_TextMatrix(.Rows - 2, 0, "GRAND TOTAL : " & pmsStatusFinalCount)
                .set_TextMatrix(.Rows - 2, 2, CStr(TotalQty))
                .set_TextMatrix(.Rows - 2, 3, CStr(TotalFree))
                .set_TextMatrix(.Rows - 2, 4, Format(TotalAmount, "#0.00"))
                .Row = .Rows - 2 'PNAME
                .col = 0
                .CellBackColor = Color.Yellow
                .CellFontBold = True
                .col = 2
                .CellBackColor = Color.Yellow
                .col = 3
                .CellBackColor = Color.Yellow
                .col = 4
                .CellBackColor = Color.Yellow

            End If


            ' The first row is fixed as the caption row, and the cursor is placed on row 2, the
            ' first report row.
            .FixedRows = 1
            .col = 0
            .Row = 2

        End With
        ' State 1 is adStateOpen, so the recordset is closed only if the query actually opened it.
        If IsNothing(pmsRs) = False Then
            If pmsRs.State = 1 Then
                pmsRs.Close()
            End If
            pmsRs = Nothing
        End If

        ''''''''''''''''''''''
        SK_FrmCusparty.Close()

        ''''''''''''
        myform1.Label3.Font = New System.Drawing.Font(myform1.Label3.Font.name.ToString, myform1.Label3.Font.size, FontStyle.Bold)
        ' The caption and label are set after the grid is filled. The label text is also what gets
        ' written to the user log below.
        myform1.text = "Breakage Expiry, Product Companny"
        myform1.Label3.text = "Product Company Wise Breakage Expiry From" & " : " & Format(ReportFromDate, "dd/MM/yy") & " " & "To" & " " & Format(EndDate, "dd/MM/yy")

        ' The progress display opened on the first record is closed with the same handle.
        pmsCloseProcess(pmsLoopRec)
        myform1 = Nothing
        ' Only the first 200 characters of the label text are logged. myform is used here because
        ' myform1 has just been set to Nothing, and both refer to the same form.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        PmsMainCon.Close()
        pmsRs = Nothing
        ' A full collection is forced once the ADO objects are released.
        GC.Collect()
    End Sub


End Class
