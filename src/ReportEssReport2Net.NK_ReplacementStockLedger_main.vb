' Does two separate jobs: computing an item's tax from a tax-plan table, and running the
' replacement stock ledger report. TaxCal opens its own connection and walks the plan's rows in
' orderby order, carrying running bases from row to row so that later rows can tax earlier tax.
' The report entry point settles the date range, using the company year and a date dialog when
' needed. It then lets the user pick products on SK_FrmCusparty, records the chosen parameters on
' the caller's display stack and hands them to the report builder. The report path shares the
' class-level ReportFromDate, EndDate and retval11.
Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Returns 0 when the plan has no rows, or when acname is positive but no row's account matches
    ''' it. Otherwise it returns cc when acname &gt; 0 (the tax of matching rows) and bal4 (the
    ''' total tax) when it is not. Example: one row with taxonrate 1, percent 12 and afterbefore 1,
    ''' with Rate 10, Qty 5, Dis1 10 and ddd 0, gives a base of 50, disc 5.00 and a result of (50 -
    ''' 5) × 12 / 100 = 5.4.
    ''' </summary>
    Function TaxCal(ByVal constring As String, ByVal Rate1 As Double, ByVal Mrp1 As Double, ByVal Qty1 As Double, ByVal Free1 As Double, ByVal Dis1 As Single, ByVal TaxPlan1 As String, _
   ByVal Addl As Object, ByVal acname As Integer, _
   ByVal ddd As Double, ByVal RsDis As Double) As Object

        'taxcal calculates the tax for passed rate,mrp,qty,free 
        On Error Resume Next
        ' Because of On Error Resume Next, a failing open or query does not raise; execution
        ' carries on with the next statement.
        Dim PErr As New clsPmsErrorLog
        Dim TCon As New ADODB.Connection
        TCon.Open(constring)

        ' bal3, bal4 and balbt carry across plan rows. bal4 is the running tax total, bal3 the
        ' base used by calculateon 3 rows, and balbt the previous row's tax.
        Dim cc, retval, bp, bal, balt, balt2, bal1, bal2, bal3, bal4, balbt, disc As Double
        Dim taxr, taxf, cal, lessperonamt, x, y As Object
        Dim f As Integer
        Dim Tr As ADODB.Recordset
        bal3 = 0
        bal4 = 0
        balbt = 0
        cc = 0
        Tr = Nothing
        Tr = New ADODB.Recordset
        Dim TCmd As New ADODB.Command
        TCmd.ActiveConnection = TCon
        TCmd.CommandText = "select taxplan.* from taxplan where (taxname = ?) order by orderby"
        ' The plan name is passed as a parameter, with its leading and trailing spaces trimmed.
        TCmd.Parameters.Append(TCmd.CreateParameter("taxname", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 255, LTrim(RTrim(TaxPlan1))))
        Tr.Open(TCmd, , ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        TaxCal = 0
        If Tr.RecordCount = 0 Then Tr.Close() : TCon.Close() : Exit Function

        'this will give tax as on 'acname' field value

        If acname > 0 Then

            ' f counts the plan rows whose account equals acname; with none, cc could only stay 0,
            ' so the function returns 0 at once.
            f = 0
            If Tr.RecordCount > 0 Then
                Tr.MoveFirst()
                While Tr.EOF = False
                    If Tr.Fields("account").Value = acname Then
                        f = f + 1
                    End If
                    Tr.MoveNext()
                End While
            End If
            If f = 0 Then
                TaxCal = 0
                Tr.Close() : TCon.Close()
                Exit Function
            End If
        End If


        ' Rewind after the account scan so that the tax pass sees every row in orderby order.
        If Tr.RecordCount > 0 Then Tr.MoveFirst()
        While Tr.EOF = False
            y = Tr.Fields("taxsur").Value
            x = Tr.Fields("afterbefore").Value
            taxr = Tr.Fields("taxonrate").Value
            taxf = Tr.Fields("taxonfree").Value
            cal = Tr.Fields("calculateon").Value
            lessperonamt = Tr.Fields("LessPerOnAmt").Value
            ' taxonrate picks the base. 1 uses Rate, 2 uses MRP, and 3 uses MRP with the row's
            ' percent taken out (MRP 112 at 12% gives 100 / 112 × 112 = 100). Free quantity is
            ' included only when taxonfree is set. Any other code keeps balt from the previous
            ' row.
            If taxr = 1 Then
                If taxf = False Then
                    balt = Rate1 * (Qty1)
                    balt2 = Rate1 * (Qty1)
                Else
                    balt = Rate1 * (Qty1 + Free1)
                    balt2 = Rate1 * (Qty1 + Free1)
                End If


                ' A positive ddd is an absolute discount that replaces the Dis1 percentage, and
                ' RsDis is added on top. The Format call rounds to two decimals, so 50 at 10%
                ' gives 5.00.
                If ddd > 0 Then
                    disc = ddd
                Else
                    disc = Format(balt2 * Dis1 / 100, "#########0.00")
                End If

                If RsDis > 0 Then disc = disc + RsDis

            Else
                If taxr = 2 Then
                    If taxf = False Then
                        balt = Mrp1 * (Qty1)
                    Else
                        balt = Mrp1 * (Qty1 + Free1)
                    End If
                    disc = 0
                Else
                    If taxr = 3 Then
                        If taxf = False Then
                            balt = (100 / (100 + Val(Tr.Fields("percent").Value))) * Mrp1 * (Qty1)
                        Else
                            balt = (100 / (100 + Val(Tr.Fields("percent").Value))) * Mrp1 * (Qty1 + Free1)
                        End If
                        disc = 0
                    End If

                End If
            End If
            ' calculateon 2 keeps the base as computed. calculateon 3 adds bal3 for taxsur 1 and
            ' replaces the base with bal3 for taxsur 2. Every other case adds the running tax
            ' bal4, so a later row is charged on the earlier tax as well.
            If cal = 2 Then 'bill 
            Else
                If cal = 3 And y = 1 Then ' surcharge
                    balt = balt + bal3
                Else
                    If cal = 3 And y = 2 Then
                        balt = bal3
                    Else
                        balt = balt + bal4
                    End If
                End If
            End If

            'less per on amt processing
            If lessperonamt <> 0 Then balt = balt - ((balt * lessperonamt) / 100)
            'Addl processing
            If taxr = 1 Then 'rate
                ' Addl is a per-unit amount, added only on rate-based rows.
                If Addl <> 0 Then
                    balt = balt + (Addl * Qty1)
                End If
            End If

            ' This must run before balbt is reset below, because it uses the tax produced by the
            ' previous row.
            If balbt > 0 Then disc = disc - balbt * Dis1 / 100    'PERCENT DISCOUNT PROVIDED IN DELNMT TOO, SO DEDUCTION NEEDED IN DELNMT

            ' bp and balbt restart for each row, while balt2 and bal start from this row's
            ' adjusted base.
            bp = 0
            balbt = 0
            balt2 = balt
            bal = balt2


            ' Rows with a zero or blank percent add nothing and leave every running total
            ' unchanged.
            If Val(Tr.Fields("percent").Value) <> 0 Then
                ' Surcharge rows tax earlier totals instead of the item base. calculateon 2 uses
                ' bal1 (the first tax total), calculateon 3 uses bal3, and anything else uses
                ' bal2.
                If Tr.Fields("taxsur").Value = 2 Then 'Surcharge

                    If cal = 2 Then 'bill 
                        bal = bal1
                    Else
                        If cal = 3 Then
                            bal = bal3
                        Else
                            bal = bal2
                        End If
                    End If
                End If

                ' With afterbefore 1 the percent applies to bal - disc; otherwise bal4 and balbt
                ' use the undiscounted bal, while balt2 still uses the discounted amount. taxsur 3
                ' rows go to retval and are subtracted from balt2, so they never reach bal4 or the
                ' returned total.
                If Tr.Fields("afterbefore").Value = 1 Then 'adjust previous balances

                    If Tr.Fields("taxsur").Value = 3 Then
                        bp = bp + ((bal2 - bp) - ((bal - disc) * Tr.Fields("percent").Value / 100))
                        retval = retval + (((bal - disc) * Tr.Fields("percent").Value / 100))
                        balt2 = balt2 - (((bal - disc) * Tr.Fields("percent").Value / 100))
                    Else
                        bal2 = bp + ((bal - bp) - ((bal - disc) * Tr.Fields("percent").Value / 100))
                        bal4 = bal4 + (((bal - disc) * Tr.Fields("percent").Value / 100))
                        balbt = (((bal - disc) * Tr.Fields("percent").Value / 100)) 'PERCENT DISCOUNT PROVIDED IN DELNMT TOO, SO DEDUCTION NEEDED IN DELNMT
                        balt2 = balt2 + (((bal - disc) * Tr.Fields("percent").Value / 100))
                    End If
                Else
                    If Tr.Fields("taxsur").Value = 3 Then
                        bp = bp + ((bal2 - bp) - ((bal - disc) * Tr.Fields("percent").Value / 100))
                        retval = retval + ((bal2) * Tr.Fields("percent").Value / 100)
                        balt2 = balt2 - (((bal - disc) * Tr.Fields("percent").Value / 100))
                    Else
                        bp = bp + ((bal) * Tr.Fields("percent").Value / 100)
                        bal4 = bal4 + ((bal) * Tr.Fields("percent").Value / 100)
                        balbt = ((bal) * Tr.Fields("percent").Value / 100)
                        balt2 = balt2 + (((bal - disc) * Tr.Fields("percent").Value / 100))
                    End If
                End If

                ' bal1 is fixed at the first non-zero running total. bal3 follows bal4 except on
                ' calculateon 3 rows, which keeps their own base stable.
                If bal1 = 0 Then bal1 = bal4
                If cal <> 3 Then bal3 = bal4
                If Tr.Fields("taxsur").Value = 1 Then 'adjust previous balances
                    bal = balt2
                Else
                    If Tr.Fields("taxsur").Value = 3 Then
                        bal = balt2
                    End If
                End If
                ' Only rows whose account matches add their tax to cc; this is the amount returned
                ' when acname > 0.
                If Tr.Fields("account").Value = acname Then cc = cc + balbt
            End If


            Tr.MoveNext()
        End While
        If Not IsNothing(Tr) Then
            ' State 1 is adStateOpen; the recordset is closed only if it is still open.
            If Tr.State = 1 Then Tr.Close() : Tr = Nothing
        End If
        If IsDBNull(bal4) Then bal4 = 0

        If acname > 0 Then

            If TCon.State = 1 Then TCon.Close()
            TaxCal = Val(cc)
        Else
            If TCon.State = 1 Then TCon.Close()

            TaxCal = bal4
        End If
    End Function

    ''' <summary>
    ''' Passes every argument through unchanged and adds pmsUseFastMode = True.
    ''' </summary>
    Function NK_ReplacementStockLedger_main_Fast(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, ByVal Optional RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0) As Object
        'function added for all reports that will call main report with pmsUseFastMode=True.
        Return NK_ReplacementStockLedger_main(myform, constring, UseReportDateUniv, cddt1, cddt2, DispStack, DispRecord, LoginOperator, RptMenuPath, RptLegend, LetterFormat, True)
    End Function

    ''' <summary>
    ''' Any early exit (a cancelled dialog, a rejected or empty selection) returns Nothing. A
    ''' completed run returns retval11 after the report builder has run.
    ''' </summary>
    Function NK_ReplacementStockLedger_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, ByVal Optional RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0, Optional ByVal pmsUseFastMode As Boolean = False) As Object

        'replacement stock ledger
        On Error Resume Next
        Dim PErr As New clsPmsErrorLog
        Dim TCon As New ADODB.Connection
        TCon.Open(constring)

        ' Clears the target form's grid and captions before the dialogs run.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0

        myform.Label3.Text = ""
        myform.Text = ""
        ReportFromDate = cddt1 : EndDate = cddt2

        ' With UseReportDateUniv off, unset dates fall back to the company's yearfrom/yearto and
        ' the date dialog is then always shown. With it on, the dialog appears only when a date is
        ' unset. In both cases a dialog result of 5 closes the connection and exits.
        If UseReportDateUniv = False Then
            Dim cmpy As New ADODB.Recordset
            Dim user As String
            user = "SELECT yearfrom, yearto,prefix From company"
            cmpy.Open(user, TCon, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

            ' A date equal to 12:00:00 AM is treated as unset.
            If (IsDate(ReportFromDate) = False) Or (ReportFromDate = "12:00:00 AM") Or (IsDate(EndDate) = False) Or (EndDate = "12:00:00 AM") Then
                ReportFromDate = cmpy.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = cmpy.Fields("yearto").Value
                ReportFromDate.AddDays(+1)
                Dim pdt1 As Date
                pdt1 = cmpy.Fields("yearfrom").Value
                pdt1.AddDays(-1)

            Else
                ReportFromDate = cddt1 : EndDate = cddt2
            End If
            cmpy.Close()


            If Sk_CallDateDialog(constring, 0) = 5 Then TCon.Close() : Exit Function
        Else
            If (IsDate(ReportFromDate) = False) Or (ReportFromDate = "12:00:00 AM") Or (IsDate(EndDate) = False) Or (EndDate = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then TCon.Close() : Exit Function
            End If
        End If

        Dim cdtb1, cdtb2 As String
        ' The escaped slashes force a literal "/" separator whatever the locale, so 5 March 2024
        ' becomes 03/05/2024.
        cdtb1 = Format(ReportFromDate, "MM\/dd\/yyyy")
        cdtb2 = Format(EndDate, "MM\/dd\/yyyy")

        cddt1 = ReportFromDate


        cddt2 = EndDate

        Dim sql, sql1, docname, comm, col, colwidth, colalign, formula, record, rptname, subhead, constr, slctproducts As String
        Dim reccount, slctdrcd, reccount1, slctdrcd1, dls, slctproducts1, sCode, rstk, chngwt, i, chngbt1, chngbt2 As Integer

        ' The union lists each product that has replacement quantities in sale, transfer-out,
        ' purchase, transfer-in, pack or sample details, or any replace-in/replace-out row. UNION
        ' drops duplicates, and the final ORDER BY sorts the whole union by name.
        sql = "select product.pname,product.pno1 from product inner join saledetail on saledetail.pno1=product.pno1 where saledetail.repqty >0 union"

        sql = sql & " select product.pname,product.pno1 from product inner join TRANSFERoutdetail on TRANSFERoutdetail.pno1=product.pno1 where transferoutdetail.repqty > 0 union"
        sql = sql & " select product.pname,product.pno1 from product inner join purchasedetail on purchasedetail.pno1=product.pno1 where purchasedetail.qtyrepl >0 union"
        sql = sql & " select product.pname,product.pno1 from product inner join TRANSFERindetail on TRANSFERindetail.pno1=product.pno1 where transferindetail.qtyrepl>0 union"
        sql = sql & " select product.pname,product.pno1 from product inner join replaceindetail on  replaceindetail.pno1=product.pno1 union"
        sql = sql & " select product.pname,product.pno1 from product inner join replaceoutdetail on  replaceoutdetail.pno1=product.pno1 union"
        sql = sql & " select product.pname,product.pno1 from product inner join packdetail on product.pno1=packdetail.pno1 where packdetail.repqty>0"

        sql1 = sql & " union select product.pname,product.pno1 from product inner join sampledetail on product.pno1=sampledetail.pno1 where sampledetail.repqty>0 order by product.pname"
        docname = "Product Name, Pno1"
        comm = "3000,1800"
        colwidth = "1,1"
        colalign = "INCLUDE WEIGHT, INCLUDE CASE"
        formula = "SELECT TYPE"
        record = "1"
        col = "3000"

        subhead = "Select Product Wise Report"
        ' The strings above are passed by position, so their meaning comes from where they sit in
        ' this call, not from the variable names.
        Sk_LoadCusparty(sql1, 0, docname, comm, colwidth, 1, TCon, 0, "", "INCLUDE ALL TRANSACTION", colalign, 1, formula, col, record, 1, TCon, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, subhead, "", "", False)

        ' A ticked reject box on the selection form cancels the report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then SK_FrmCusparty.Close() : TCon.Close() : Exit Function

        reccount = 0
        reccount1 = 0
        slctproducts = ""
        ' A grid with only its header row means no products, so the report stops.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then SK_FrmCusparty.Close() : TCon.Close() : Exit Function
        ' Column 1 equal to 1 marks a ticked row, and column 3 supplies the product code. Ticks on
        ' codes 101 and 205 give "101,205".
        For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                If slctproducts = "" Then
                    slctproducts = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                Else
                    slctproducts = slctproducts & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                End If
                slctdrcd = slctdrcd + 1
                reccount = reccount + 1
            End If
        Next
        ' When nothing is ticked, every listed product is used.
        If reccount = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If slctproducts = "" Then
                    slctproducts = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                Else
                    slctproducts = slctproducts & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                End If
                slctdrcd = slctdrcd + 1
            Next
        End If

        ' The option flags are read before the form is closed: Check1, and column 1 of rows 1 and
        ' 2 of MSHFlexGrid2.
        If SK_FrmCusparty.Check1.Checked = True Then chngbt1 = 1 Else chngbt1 = 0

        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then chngbt2 = 1 Else chngbt2 = 0

        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then rstk = 1 Else rstk = 0

        ' Both the form and the connection close before the report builder runs; the builder
        ' receives the connection string rather than this connection.
        SK_FrmCusparty.Close()
        TCon.Close()
        If slctproducts = "" Then Exit Function

        ' The new stack slot records the title, tagged "|PMS|5", in position 0 and the builder's
        ' parameters in positions 1–10, in the same order as the call below. DispRecord is an
        ' array, so element writes reach the caller even though it is passed ByVal.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "REPLACEMENT STOCK LEDGER" & "|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = cdtb1
        DispRecord(DispStack, 4) = cdtb2
        DispRecord(DispStack, 5) = ReportFromDate
        DispRecord(DispStack, 6) = EndDate
        DispRecord(DispStack, 7) = chngbt1
        DispRecord(DispStack, 8) = slctproducts
        DispRecord(DispStack, 9) = chngbt2
        DispRecord(DispStack, 10) = rstk

        NK_ReplacementStockLedger_g160318(myform, constring, cdtb1, cdtb2, ReportFromDate, EndDate, chngbt1, slctproducts, chngbt2, rstk, LoginOperator, RptMenuPath, RptLegend, LetterFormat)

        'Return DISP STACK ARRAY IF FUNCTION HAS BEEN CALLED FROM MAIN PMS PROGRAM ol.
        retval11.Clear()
        ' DispStack is passed ByVal, so the caller can see the increased depth only through this
        ' collection.
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        Return retval11 'ITEM 1 giving stack number of array object,item 2 giving array object to be returned

    End Function
End Class
