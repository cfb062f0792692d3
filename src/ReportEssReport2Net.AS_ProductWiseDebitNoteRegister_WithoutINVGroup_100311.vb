' Builds a debit note register in the form's MSHFlexGrid1 from an ADO connection opened on the
' given connection string, with a section for each selected company that has matching lines. The
' selections come from the grids and check box of SK_FrmCusparty: the checked companies and
' products (or every row when none is checked) and the status codes to include. For each company
' code it runs one SQL query that sums debit note lines per product, batch and status, and it can
' also add purchase return and transfer-in return lines. Grid rows are written as a company
' heading, then status headings, product lines and status subtotals, then a company total.
' Section, company and grand totals build up in parallel, and a grand total row closes the grid. A
' progress process is opened before the company loop and closed after it, and a user log entry is
' written at the end.
Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' PurRet adds purchase return lines and tinret adds transfer-in return lines to every
    ''' company's query. pmsUseFastMode switches grid redrawing off while rows are added. The date
    ''' range comes from ReportFromDate and EndDate, and the log operator from LoginOperator.
    ''' </summary>
    Public Sub AS_ProductWiseDebitNoteRegister_WithoutINVGroup_100311(myform As Object, constring As String, _
                                                           Optional PurRet As Boolean = False, Optional tinret As Boolean = False, _
                                                  Optional Simple As Boolean = True, Optional pmsUseFastMode As Boolean = False)


        ' Any runtime error is skipped and execution resumes at the next statement, so a failing
        ' query or cell write does not stop the report before the closing steps at the end.
        On Error Resume Next

        Dim i As Object

        Dim myObj As New clsPmsErrorLog

        Dim u As Integer

        Dim Flag As Integer

        Dim intLoop As Integer

        Dim conn As New ADODB.Connection

        ' The connection stays open for the whole method and is closed either at the early exit or
        ' after the grid is complete.
        conn.Open(constring)

        Dim P As Double

        ' Grand totals of free quantity (u1), quantity (u2) and amount (u5) across all companies.
        ' They are never reset and are written in the G TOTAL row.
        Dim u1, u2, u5 As Double

        ' One recordset variable is reused, with a fresh Recordset created for each company's
        ' query.
        Dim recct1 As New ADODB.Recordset


        ' Flag is still 0 here, so the form is shown before the grid is filled.
        If Flag = 0 Then

            myform.Show()

        Else

            myform.Hide()

        End If

        myform.Text = "Company Wise / Supplier Wise Debit Note Register"

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)

        ' The same label text is logged at the end, cut to its first 200 characters.
        myform.Label3.Text = "Company Wise Debit Note Register From : " & Format(ReportFromDate, "dd/MM/yy") & " To " & Format(EndDate, "dd/MM/yy")



        Dim wherestring, wherestring1, wherestring3, wherestring2 As String

        Dim debitwhere, purwhere, tinwhere As String

        Dim tositem, fromitem As String

        Dim tohsn, fromhsn As String

        Dim prods() As String

        Dim mystr() As String


        Dim finstatus As Integer

        Dim finperiod As Boolean


        With myform

            tositem = ""

            fromitem = ""

            tohsn = ""

            fromhsn = ""


            P = 0

            ' Column 1 holds 1 for a checked row. Column 3 of each checked row is joined with
            ' colons, so checked codes 12 and 15 give "12:15". That string is split later so each
            ' code gets its own query.
            For i = 1 To (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1)

                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then

                    If wherestring = "" Then

                        wherestring = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)

                    Else

                        wherestring = wherestring & ":" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)

                    End If

                    P = 1

                End If

            Next i


            ' When no row was checked, every data row is taken, so an empty selection means all
            ' companies. A grid with no data rows leaves the string empty, which triggers the
            ' early exit below.
            If P = 0 Then

                For i = 1 To (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1)

                    If wherestring = "" Then

                        wherestring = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)

                    Else

                        wherestring = wherestring & ":" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)

                    End If

                Next i


            End If


            P = 0


            ' Builds a second list from column 2 of the same checked rows, with each value quoted,
            ' e.g. 'A','B'.
            For i = 1 To (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1)

                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then

                    If wherestring1 = "" Then

                        wherestring1 = "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2) & "'"

                    Else

                        wherestring1 = wherestring1 & ",'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2) & "'"

                    End If

                    P = 1

                End If

            Next i


            If P = 0 Then

                For i = 1 To (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1)


                    If wherestring1 = "" Then

                        wherestring1 = "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2) & "'"

                    Else

                        wherestring1 = wherestring1 & ",'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2) & "'"

                    End If

                Next i

            End If


            P = 0

            ' MSHFlexGrid2 is read the same way for products. Its column 3 values are joined with
            ' commas, and an empty result stops the report.
            For i = 1 To (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1)

                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then

                    If wherestring2 = "" Then

                        wherestring2 = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)

                    Else

                        wherestring2 = wherestring2 & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)

                    End If


                    P = 1

                End If

            Next i


            If P = 0 Then

                For i = 1 To (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1)


                    If wherestring2 = "" Then

                        wherestring2 = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)

                    Else

                        wherestring2 = wherestring2 & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)

                    End If

                Next i

            End If


            P = 0


            ' Builds a quoted list from column 2 of the checked product rows, falling back to all
            ' rows like the other lists.
            For i = 1 To (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1)

                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then

                    If wherestring3 = "" Then

                        wherestring3 = "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) & "'"

                    Else

                        wherestring3 = wherestring3 & ",'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) & "'"

                    End If

                    P = 1

                End If

            Next i


            If P = 0 Then

                For i = 1 To (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1)

                    If wherestring3 = "" Then

                        wherestring3 = "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) & "'"

                    Else

                        wherestring3 = wherestring3 & ",'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) & "'"

                    End If

                Next i

            End If


            ' The report stops before touching the grid when either grid gives no company or
            ' product code.
            If wherestring = "" Or wherestring2 = "" Then

                ' The connection must be closed here because this return bypasses the Close at the
                ' end of the method.
                conn.Close()

                Exit Sub

            End If


            ' Rows 1 to 3 of MSHFlexGrid3 select the status codes F, B and E, and Check1 selects
            ' P. These letters are compared with the status columns of the detail tables and
            ' mapped to section labels further down.
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then

                tositem = "F"

            Else

                tositem = ""

            End If

            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then

                fromitem = "B"

            Else

                fromitem = ""

            End If

            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(3, 1) = 1 Then

                tohsn = "E"

            Else

                tohsn = ""

            End If

            If Sk_ModCusparty.SK_FrmCusparty.Check1.Checked = True Then

                fromhsn = "P"

            Else

                fromhsn = ""

            End If


            Dim TPnoIn, cpnoIn As String

            TPnoIn = ""

            cpnoIn = ""

            mystr = Split(wherestring1, ":")


            P = 0

            For i = 1 To (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1)

                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then

                    If TPnoIn = "" Then

                        TPnoIn = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)

                    Else

                        TPnoIn = TPnoIn & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)

                    End If


                    P = 1

                End If

            Next i


            If P = 0 Then

                For i = 1 To (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1)

                    If TPnoIn = "" Then

                        TPnoIn = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)

                    Else

                        TPnoIn = TPnoIn & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)

                    End If

                Next i

            End If

            ' cpnoIn repeats the product selection as an unquoted comma list, e.g. 101,205. It
            ' goes directly into every pno1 in (...) filter, with all rows taken when none is
            ' checked.
            P = 0

            For i = 1 To (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1)

                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then

                    If cpnoIn = "" Then

                        cpnoIn = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)

                    Else

                        cpnoIn = cpnoIn & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)

                    End If


                    P = 1

                End If

            Next i


            If P = 0 Then

                For i = 1 To (Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1)

                    If cpnoIn = "" Then

                        cpnoIn = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)

                    Else

                        cpnoIn = cpnoIn & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)

                    End If

                Next i


            End If


            Dim str As String = ""

            ' P excludes the other codes: when Check1 is ticked the filter is only 'P'. Otherwise
            ' the ticked codes are listed, so ticking rows 1 and 3 gives 'F','E'. If nothing is
            ' ticked, str stays empty and the where clauses switch to status <> 'P'.
            If fromhsn <> "" Then

                str = "'" & fromhsn & "'"

            Else

                str = ""

                If tositem <> "" Then

                    If str = "" Then

                        str = "'" & tositem & "'"

                    Else

                        str = str & ",'" & tositem & "'"

                    End If

                End If

                If fromitem <> "" Then

                    If str = "" Then

                        str = "'" & fromitem & "'"

                    Else

                        str = str & ",'" & fromitem & "'"

                    End If

                End If

                If tohsn <> "" Then

                    If str = "" Then

                        str = "'" & tohsn & "'"

                    Else

                        str = str & ",'" & tohsn & "'"

                    End If

                End If

            End If


            'Query changed to left outer join this changes is made on 20/11/06 to include No BatchWise Item products

            With .MSHFlexGrid1

                ' Six columns: name, PNO, batch, quantity, free quantity and amount.
                .set_Cols(6)

                ' Shrinking to two rows drops every earlier report row, leaving header row 0 and
                ' row 1, after which the first company heading is added.
                .Rows = 2

                If pmsUseFastMode Then
                    ' Redrawing is switched off only in fast mode and is switched back on once the
                    ' grid is complete.
                    .Redraw = False
                End If


                .set_TextMatrix(0, 0, "COMPANY / PRODUCT NAME")

                .set_ColWidth(0, "3500")

                ' Alignment 1 left-centres the text columns and alignment 7 right-centres the
                ' numeric columns, for both body and header cells.
                .set_ColAlignment(0, 1)

                .set_ColAlignmentFixed(0, 1)

                .set_TextMatrix(0, 1, "PNO")

                .set_ColWidth(1, "1500")

                .set_ColAlignment(1, 1)

                .set_ColAlignmentFixed(1, 1)


                .set_TextMatrix(0, 2, "BATCH NO")

                .set_ColWidth(2, "1500")

                .set_ColAlignment(2, 1)

                .set_ColAlignmentFixed(2, 1)


                .set_TextMatrix(0, 3, "QTY")

                .set_ColWidth(3, "1000")

                .set_ColAlignment(3, 7)

                .set_ColAlignmentFixed(3, 7)


                .set_TextMatrix(0, 4, "FREE")

                .set_ColWidth(4, "1000")

                .set_ColAlignment(4, 7)

                .set_ColAlignmentFixed(4, 7)


                .set_TextMatrix(0, 5, "AMT")

                .set_ColWidth(5, "1600")

                .set_ColAlignment(5, 7)

                .set_ColAlignmentFixed(5, 7)


                Dim strsql As String = ""

                ' Each element of prods is a single company code, and each one drives one pass of
                ' the loop below.
                prods = Split(wherestring, ":")

                Dim str1() As String

                str1 = Split(wherestring1, ":")


                ' val, val1 and val2 are the current company's quantity, free and amount totals.
                ' They are cleared after each COMPANY TOTAL row.
                Dim val As Double = 0


                Dim val1 As Double = 0

                Dim val2 As Double = 0


                If Flag = 0 Then

                    Dim msgtxt As String

                    msgtxt = "Company Wise / Supplier Wise Debit Note Register From : " & Format(ReportFromDate, "dd/MM/yy") & " To " & Format(EndDate, "dd/MM/yy")

                    ' The value returned here is kept so that pmsCloseProcess can close the same
                    ' process after the loop.
                    finstatus = pmsSetProcess("Please Wait !!! Preparing Report.....", msgtxt)

                End If

                ' One query and at most one grid section for each company code.
                For intLoop = LBound(prods) To UBound(prods)


                    finperiod = False
                    ' The section letter for each status comes from this same status column, so
                    ' the filter decides which section headings can appear.
                    If str <> "" Then

                        ' Dates are written as #MM/dd/yyyy# literals, with the slashes escaped so
                        ' the culture's date separator is not substituted. The company code is
                        ' placed unquoted as the only member of the in list.
                        debitwhere = " where debit.creditdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# and product.company in (" & prods(intLoop) & ") and debitdetail.pno1 in (" & cpnoIn & ") AND debitdetail.status in (" & str & ")"

                        purwhere = " where purchase.sdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# and product.company in (" & prods(intLoop) & ") and purreturndetail.pno1 in (" & cpnoIn & ") AND purreturndetail.status in (" & str & ")"

                        tinwhere = " where transferin.sdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# and product.company in (" & prods(intLoop) & ") and tinreturndetail.pno1 in (" & cpnoIn & ") AND tinreturndetail.status in (" & str & ")"
                    Else


                        ' With no status chosen, every status except price difference is included.
                        debitwhere = " where debit.creditdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# and product.company in (" & prods(intLoop) & ") and debitdetail.pno1 in (" & cpnoIn & ") AND debitdetail.status <>'P'"

                        purwhere = " where purchase.sdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# and product.company in (" & prods(intLoop) & ") and purreturndetail.pno1 in (" & cpnoIn & ") AND purreturndetail.status <>'P'"

                        tinwhere = " where transferin.sdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# and product.company in (" & prods(intLoop) & ") and tinreturndetail.pno1 in (" & cpnoIn & ") AND tinreturndetail.status <>'P'"
                    End If

                    'Debit Note Query 
                    Dim strquery As String

                    ' Each branch of the union must return the same nine columns in the same
                    ' order, because the outer query groups and sums them by the names taken from
                    ' this first SELECT.
                    strquery = "SELECT batchno,product.pname, product.pno, product.pno1, debitdetail.quantity AS TotalQty, " & _
                        "debitdetail.amount AS TotalAmount, debitdetail.quantityfree AS TotalFree, party.pname AS companyName, debitdetail.status FROM (((product LEFT OUTER JOIN " & _
                        "party ON product.company = party.pcode) RIGHT OUTER JOIN debitdetail ON " & _
                        "product.pno1 = debitdetail.pno1) RIGHT OUTER JOIN debit ON " & _
                        "debitdetail.creditno = debit.creditno) " & debitwhere

                    'Purchase Return Query
                    Dim strquery1, strquery3 As String

                    ' Purchase return lines are added only when PurRet is set. Otherwise nothing
                    ' is appended for them.
                    If PurRet = True Then

                        ' UNION ALL keeps rows that match in every column, so the outer sums
                        ' count each line.
                        strquery1 = "Union All " & _
                        "SELECT batchno,product.pname, product.pno, product.pno1, PurReturnDetail.quantity AS TotalQty, " & _
                        " PurReturnDetail.amount AS totalAmount, PurReturnDetail.quantityfree AS TotalFree, " & _
                        "party.pname AS companyName, PurReturnDetail.status FROM ((purchase INNER JOIN " & _
                        "PurReturnDetail ON purchase.sno = PurReturnDetail.creditno) LEFT JOIN product ON " & _
                        "PurReturnDetail.pno1 = product.pno1) LEFT JOIN party ON product.company = " & _
                        "party.pcode " & purwhere

                    Else

                        strquery3 = ""

                    End If


                    Dim strquery2 As String

                    ' Transfer-in return lines are added only when tinret is set, with the same
                    ' column layout and filters as the other branches.
                    If tinret = True Then


                        strquery2 = "Union All " & _
                        "SELECT batchno, product.pname, product.pno, product.pno1, tinReturnDetail.quantity AS TotalQty, " & _
                        " tinReturnDetail.amount AS totalAmount, tinReturnDetail.quantityfree AS TotalFree, " & _
                        "party.pname AS companyName, tinreturndetail.status " & _
                        "FROM (((transferin INNER JOIN " & _
                        "TinReturnDetail ON transferin.sno = TinReturnDetail.creditno) LEFT JOIN product ON " & _
                        "TinReturnDetail.pno1 = product.pno1) LEFT JOIN party ON product.company = " & _
                        "party.pcode) " & tinwhere


                    Else

                        strquery2 = ""

                    End If


                    ' The outer query sums lines per batch, product, company and status. For
                    ' example, a debit line with quantity 5 and a purchase return line with
                    ' quantity 3 for the same batch and status E become one row with TotalQty 8.
                    ' Ordering by status first keeps each status in one contiguous block, which
                    ' the section-break test below relies on.
                    strsql = "SELECT batchno, pname, pno, pno1, sum(TotalQty) as TotalQty, Sum(totalAmount) as TotalAmount, " & _
                                        "sum(totalFree) as TotalFree, CompanyName, Status FROM ( " & strquery & " " & strquery1 & " " & strquery2 & ") GROUP BY batchno,pname, " & _
                                        "pno, pno1, companyname, status order by status, pname"

                    ' State 1 is adStateOpen, so the previous company's recordset is closed before
                    ' it is replaced.
                    If recct1.State = 1 Then recct1.Close()
                    recct1 = Nothing
                    recct1 = New ADODB.Recordset
                    ' A static cursor is opened so that RecordCount gives a real count for the
                    ' empty test and the COMPANY TOTAL label.
                    recct1.Open(strsql, conn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                    ' Running totals for the current status section. They are cleared each time a
                    ' new section starts.
                    Dim stQty, stFree, stAmount As Double

                    stQty = 0
                    stFree = 0
                    stAmount = 0

                    ' A company with no matching lines adds no rows and is not counted in u.
                    If recct1.RecordCount > 0 Then

                        u = u + 1

                        .Rows = .Rows + 1

                        ' Every line of this query belongs to one company code, so the first
                        ' record's CompanyName serves as the heading for the whole section.
                        .set_TextMatrix(.Rows - 1, 0, recct1.Fields("CompanyName").Value)


                        .Row = .Rows - 1

                        .Col = 0

                        .CellBackColor = System.Drawing.Color.Yellow

                        .CellFontBold = True

                        Dim status, tell As String

                        status = ""
                        tell = ""
                        Dim count As Double

                        count = 0

                        Dim pstatus As String = ""


                        While (recct1.EOF = False)


                            ' A status change, or the first row while pstatus is still empty,
                            ' closes the previous section and opens a new one with a bold label
                            ' row.
                            If pstatus = "" Or pstatus <> recct1.Fields("status").Value Then

                                ' A subtotal is written only for sections of two or more lines,
                                ' because a one-line section's totals equal that line.
                                If count > 1 Then

                                    .Rows = .Rows + 1

                                    .set_TextMatrix(.Rows - 1, 0, "TOTAL " & tell & " : " & count)


                                    .set_TextMatrix(.Rows - 1, 3, stQty)

                                    .set_TextMatrix(.Rows - 1, 4, stFree)

                                    .set_TextMatrix(.Rows - 1, 5, Format(stAmount, "#0.00"))

                                    .Row = .Rows - 1

                                    .Col = 0

                                    .CellFontItalic = True

                                End If

                                ' Maps the status letter to its label. A code other than E, B, F
                                ' or P leaves tell at its previous value.
                                status = recct1.Fields("Status").Value

                                If status = "E" Then

                                    tell = "EXPIRED"

                                End If


                                If status = "B" Then

                                    tell = "BREAKAGE"

                                End If


                                If status = "F" Then

                                    tell = "PURCHASE RETURN"

                                End If


                                If status = "P" Then

                                    tell = "PRICE DIFF"

                                End If


                                ' The section totals are cleared only after the previous subtotal
                                ' row has been written from them.
                                count = 0
                                stQty = 0
                                stFree = 0
                                stAmount = 0


                                .Rows = .Rows + 1

                                .set_TextMatrix(.Rows - 1, 0, tell)


                                .Row = .Rows - 1

                                .Col = 0

                                .CellFontBold = True


                                pstatus = recct1.Fields("status").Value


                            End If

                            ' One grid row for each grouped product, batch and status line.
                            .Rows = .Rows + 1

                            .set_TextMatrix(.Rows - 1, 0, recct1.Fields("pname").Value)

                            .set_TextMatrix(.Rows - 1, 1, recct1.Fields("pno").Value)

                            .set_TextMatrix(.Rows - 1, 2, recct1.Fields("batchno").Value)

                            .set_TextMatrix(.Rows - 1, 3, recct1.Fields("TotalQty").Value)


                            ' Each line's quantity is added to three totals at once: the section
                            ' (stQty), the company (val) and the grand total (u2). Free quantity
                            ' uses stFree, val1 and u1, and amount uses stAmount, val2 and u5.
                            stQty = stQty + recct1.Fields("TotalQty").Value
                            val = val + recct1.Fields("TotalQty").Value

                            u2 = u2 + recct1.Fields("TotalQty").Value

                            .set_TextMatrix(.Rows - 1, 4, recct1.Fields("totalFree").Value)

                            stFree = stFree + recct1.Fields("totalFree").Value
                            val1 = val1 + recct1.Fields("totalFree").Value

                            u1 = u1 + recct1.Fields("totalFree").Value

                            ' "#0.00" always shows two decimals and a leading digit, so 0.5 shows
                            ' as 0.50.
                            .set_TextMatrix(.Rows - 1, 5, Format(recct1.Fields("totalAmount").Value, "#0.00"))

                            stAmount = stAmount + recct1.Fields("totalAmount").Value
                            val2 = val2 + recct1.Fields("totalAmount").Value
                            u5 = u5 + recct1.Fields("totalAmount").Value


                            count = count + 1

                            recct1.MoveNext()

                        End While

                        ' The last section of a company has no following status change to trigger
                        ' its subtotal, so it is written here.
                        If count > 1 Then

                            .Rows = .Rows + 1

                            .set_TextMatrix(.Rows - 1, 0, "TOTAL " & tell & " : " & count)


                            .set_TextMatrix(.Rows - 1, 3, stQty)

                            .set_TextMatrix(.Rows - 1, 4, stFree)

                            .set_TextMatrix(.Rows - 1, 5, Format(stAmount, "#0.00"))


                            .Row = .Rows - 1

                            .Col = 0

                            .CellFontItalic = True


                        End If

                        .Rows = .Rows + 1


                        ' The count is RecordCount, the number of grouped product, batch and
                        ' status lines, not the number of debit notes.
                        .set_TextMatrix(.Rows - 1, 0, "COMPANY TOTAL : " & recct1.RecordCount)

                        ' myform.MSHFlexGrid1 is the grid in the With block, so setting Row and
                        ' Col here chooses which cell CellFontBold affects.
                        myform.MSHFlexGrid1.Row = .Rows - 1

                        myform.MSHFlexGrid1.Col = 3

                        myform.MSHFlexGrid1.CellFontBold = True

                        .set_TextMatrix(.Rows - 1, 3, val)

                        myform.MSHFlexGrid1.Row = .Rows - 1

                        myform.MSHFlexGrid1.Col = 4

                        myform.MSHFlexGrid1.CellFontBold = True

                        .set_TextMatrix(.Rows - 1, 4, val1)

                        myform.MSHFlexGrid1.Row = .Rows - 1

                        myform.MSHFlexGrid1.Col = 5

                        myform.MSHFlexGrid1.CellFontBold = True

                        .set_TextMatrix(.Rows - 1, 5, Format(val2, "#0.00"))


                        ' Clearing the company totals here keeps the next company's totals from
                        ' including this one's.
                        val = 0
                        val1 = 0
                        val2 = 0


                        .Row = .Rows - 1

                        .Col = 0

                        .CellFontItalic = True

                        .CellFontBold = True


                        pstatus = ""


                    End If

                Next intLoop

                ' Releases the last company's recordset once all companies are done.
                If Not IsNothing(recct1) Then

                    If recct1.State = 1 Then recct1.Close()

                    recct1 = Nothing

                End If

                ' Adds three rows and writes the grand total in the middle one, so a blank row
                ' sits on each side. If Rows was 20, it becomes 23, with totals in row 21 and rows
                ' 20 and 22 left empty.
                .Rows = .Rows + 3

                ' u counts only companies whose query returned lines.
                .set_TextMatrix(.Rows - 2, 0, "G TOTAL : " & u)

                .set_TextMatrix(.Rows - 2, 3, u2)

                .set_TextMatrix(.Rows - 2, 4, u1)

                .set_TextMatrix(.Rows - 2, 5, Format(u5, "#0.00"))

                .Row = .Rows - 2

                .Col = 0

                .CellBackColor = System.Drawing.Color.Yellow

                .CellFontBold = True

                .Col = 3

                .CellBackColor = System.Drawing.Color.Yellow

                .CellFontBold = True

                .Col = 4

                .CellBackColor = System.Drawing.Color.Yellow

                .CellFontBold = True

                .Col = 5

                .CellBackColor = System.Drawing.Color.Yellow

                .CellFontBold = True


                .FixedCols = 0


                ' Row 0 stays fixed as the header while the body scrolls.
                .FixedRows = 1


                .Col = 0

                ' Row 2 is the first row after blank row 1, which is the first company heading
                ' when any data was found.
                .Row = 2

                If pmsUseFastMode Then
                    .Redraw = True
                End If

            End With

            If Not IsNothing(recct1) Then

                If recct1.State = ADODB.ObjectStateEnum.adStateOpen Then recct1.Close()

                recct1 = Nothing

            End If


            ' Logs the report title and up to 200 characters of the date-range label.
            WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)


            ' Closes the progress process opened before the company loop.
            pmsCloseProcess(finstatus)


        End With

        ' Closes the connection opened at the start. The early exit closes it separately.
        conn.Close()


        recct1 = Nothing


        ' Requests a garbage collection now that the recordset and connection references are no
        ' longer used.
        GC.Collect()

    End Sub

End Class
