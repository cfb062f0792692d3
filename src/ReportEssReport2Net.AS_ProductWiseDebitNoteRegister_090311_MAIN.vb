' Builds a product-wise register of debit entries for a chosen date range. The main function first
' settles the date range. It then runs two selection dialogs through Sk_LoadCusparty and reads the
' user's choices back from the grids on SK_FrmCusparty. Finally it records the run on the caller's
' display stack and hands off to one of four report builders. The first dialog picks company-wise
' or supplier-wise and two include options. The second lists the companies or suppliers and
' products to choose from and offers a price-difference option. CaseConv_g170318 is a standalone
' helper that splits a quantity into full cases and loose units.
Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility

Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' Splits qty into full cases of noofcase units and a loose remainder. It returns
    ''' "cases-loose", cases only, or loose only, depending on ReturnType.
    ''' </summary>
    Function CaseConv_g170318(ByVal noofcase As Double, ByVal qty As Double, Optional ReturnType As Integer = 0)

        'Return Type: 0-Both Full Case - Loose Description,1-Full Case Only,2-Loose Description Only
        On Error Resume Next
        Dim retval As String = ""
        ' Assigning the Double to an Integer rounds a fractional case size to a whole number, so
        ' 12.6 units per case is treated as 13.
        Dim noofcase1 As Integer = 0
        Dim qty1 As Object
        noofcase1 = noofcase
        qty1 = qty
        ' A zero quantity or a case size that is not positive returns "0" in every mode, including
        ' loose-only.
        If Not qty1 = 0 And noofcase1 > 0 Then
            If ReturnType = 0 Then
                ' Str puts a leading space before non-negative numbers and LTrim removes it. For
                ' qty 25 and noofcase 12, Int(25/12) gives "2" and 25 Mod 12 adds "-1", giving
                ' "2-1". For qty 24 the result is "2-0".
                retval = LTrim(Str(Int(qty1 / noofcase1)))
                If Int(qty1 Mod noofcase1) > 0 Then
                    retval = retval & "-" & LTrim(Str((Int(qty1 Mod noofcase1))))
                Else
                    retval = retval & "-0"
                End If
            ElseIf ReturnType = 1 Then  'Full Case Only
                retval = LTrim(Str(Int(qty1 / noofcase1)))
            ElseIf ReturnType = 2 Then  'Loose Description Only
                ' With no loose units, loose-only mode leaves the result as "" rather than "0". A
                ' ReturnType other than 0, 1 or 2 also returns "".
                If Int(qty1 Mod noofcase1) > 0 Then
                    retval = LTrim(Str((Int(qty1 Mod noofcase1))))
                End If
            End If
        Else
            retval = "0"
        End If
        ' The function has no As clause, so the string is returned as an Object.
        CaseConv_g170318 = retval
    End Function

    Function AS_ProductWiseDebitNoteRegister_090311_Fast_MAIN(ByVal myForm As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Same path as the main function, with only the fast-mode flag forced on.
        Return AS_ProductWiseDebitNoteRegister_090311_MAIN(myForm, constring, UseReportDateUniv, cddt1, cddt2, DispStack, DispRecord, LoginOperator, RptMenuPath, RptLegend, letterformat, True)
    End Function
    Function AS_ProductWiseDebitNoteRegister_090311_MAIN(ByVal myForm As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0, Optional ByVal pmsUseFastMode As Boolean = False)
        ' Any failing statement is skipped and execution continues with the next one.
        On Error Resume Next
        Dim clsObj As New clsPmsErrorLog
        Dim con As New ADODB.Connection
        ' The connection stays open through both dialogs. It is closed on each cancel path and
        ' again before returning.
        con.Open(constring)
        ' The target grid and captions are blanked before any prompt, so a cancelled run leaves
        ' the form empty.
        myForm.mshflexgrid1.rows = 0
        myForm.mshflexgrid1.set_cols(0)
        myForm.Label3.Text = ""
        myForm.Text = ""
        Dim rptform1 = myForm
        Dim sfromdate As String
        Dim stodate As String
        Dim cdt3 As Date
        Dim blnIsSuppWiseReport As Boolean
        Dim blnInvGrpReport As Boolean
        Dim blnIncTaxDetail As Boolean
        ' These are class-level fields. The builders called below get no date parameters, so the
        ' chosen range reaches them through these fields and the DispRecord entry.
        ReportFromDate = cddt1
        EndDate = cddt2
        ' Unless the universal report date is in use, the company table's yearfrom and yearto
        ' become the fallback range.
        If UseReportDateUniv = False Then
            Dim Rs_ReportDateFromCompany As New ADODB.Recordset
            Dim otherdetail As String
            otherdetail = "SELECT yearfrom, yearto,prefix From company"
            Rs_ReportDateFromCompany.Open(otherdetail, con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' Comparing a Date to "12:00:00 AM" matches the default, unset Date value. An unset
            ' start or end date therefore also triggers the fallback.
            If (Not IsDate(ReportFromDate)) Or (ReportFromDate = "12:00:00 AM") Or (Not IsDate(EndDate)) Or (EndDate = "12:00:00 AM") Then
                ReportFromDate = Rs_ReportDateFromCompany.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = Rs_ReportDateFromCompany.Fields("yearto").Value
                ReportFromDate.AddDays(1)
                cdt3 = Rs_ReportDateFromCompany.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            Rs_ReportDateFromCompany.Close()
            ' A date-dialog result of 5 aborts the report and closes the connection.
            If Sk_CallDateDialog(constring, 0) = 5 Then con.Close() : Exit Function
        Else
            ' With the universal date in use, the dialog is shown only when a date is unset.
            If (Not IsDate(ReportFromDate)) Or (ReportFromDate = "12:00:00 AM") Or (Not IsDate(EndDate)) Or (EndDate = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then con.Close() : Exit Function
            End If
        End If

        ' The escaped slashes keep "/" literal whatever the culture's date separator is. This
        ' matches the #MM/dd/yyyy# literals built into the SQL below.
        sfromdate = Format(ReportFromDate, "MM\/dd\/yyyy")
        stodate = Format(EndDate, "MM\/dd\/yyyy")
        cddt1 = ReportFromDate
        cddt2 = EndDate
        If Not IsDate(ReportFromDate) Then
            Exit Function
        End If
        If Not IsDate(EndDate) Then
            Exit Function
        End If
        Dim sql2 As String
        Dim caption2 As String
        Dim caption2width As String
        Dim captionrequired2 As String
        Dim captionwidth2 As String
        Dim othercaption As String
        Dim othersql As String
        Dim otherwidth As String
        Dim othercolformat As String
        Dim captionrequiredother As String
        Dim Other As String
        Dim captionrequired As String
        Dim grpsql As String
        Dim grpColCaption As String
        Dim seccaption As String
        Dim secWidth As String
        Dim Seccolformat As String

        ' Sets up the first dialog. The grid rows it fills are read back below by position.
        sql2 = "|SL|COMPANY WISE,SUPPLIER WISE"
        caption2 = ""
        caption2width = "3500"
        captionrequired2 = "1"
        othersql = "INCLUDE PURCHASE RETURN,INCLUDE TIN RETURN"
        othercaption = ""
        otherwidth = "3500"
        othercolformat = "1"
        Other = "Select Invoice Type Wise Report"
        Sk_LoadCusparty(sql2, 1, caption2, caption2width, captionrequired2, 2, con, 0, "", "", othersql, 1, othercaption, otherwidth, othercolformat, 1, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, Other, "", "", False)
        ' A ticked reject box, or a grid holding only its header row, means the user cancelled.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            con.Close()
            Exit Function
        End If
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then con.Close() : Exit Function
        blnInvGrpReport = True
        blnIsSuppWiseReport = False
        blnIncTaxDetail = False
        ' Row 2 of the first grid flagged 1 selects the supplier-wise path. Any other value keeps
        ' the company-wise path.
        If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 1 Then
            blnInvGrpReport = False
        Else
            blnInvGrpReport = True
        End If
        ' Grid2 rows follow the order of othersql. Row 1 sets blnIsSuppWiseReport and row 2 sets
        ' blnIncTaxDetail. On the supplier path these flags add the purchase and transferin
        ' unions.
        If CDbl(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1)) = 1 Then
            blnIsSuppWiseReport = True
        Else
            blnIsSuppWiseReport = False
        End If
        If CDbl(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1)) = 1 Then blnIncTaxDetail = True Else blnIncTaxDetail = False
        Dim blnCompProductWise As String = ""
        If blnInvGrpReport = False Then
            blnCompProductWise = "Supp"
        Else
            blnCompProductWise = "Comp"
        End If
        If blnCompProductWise = "" Then Exit Function
        ' The dialog is closed here so Sk_LoadCusparty can load it again for the second stage.
        SK_FrmCusparty.Close()



        ' In company mode the lists come straight from the master tables: every party with
        ' accounttype 2 and every product, with no date filter.
        If blnInvGrpReport = True Then
            sql2 = "Select pname, pcode From party where accounttype=2 Order By pname"
            caption2 = "COMPANY NAME,COMPANY CODE"
            caption2width = "3600"
            captionrequired2 = "1,1"
            othersql = "select pname,pno1,company" & _
                        " from product order by pname"
            othercaption = "PRODUCT NAME,PRODUCT NO"
            otherwidth = "3600"
            othercolformat = "1,1,1"
        Else
            Dim MnStr As String
            ' In supplier mode only parties with debit rows inside the range are listed. Parties
            ' with purchase or transferin rows are added when those options are on.
            MnStr = "SELECT DISTINCT party.pname,debit.pcode" & _
                    " FROM (debit LEFT OUTER JOIN party ON debit.pcode = party.pcode)" & _
                    " WHERE debit.creditdate BETWEEN #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# AND #" & Format(EndDate, "MM\/dd\/yyyy") & "#" & _
                    " ORDER BY party.pname"
            If blnIsSuppWiseReport = True Then
                MnStr = MnStr & vbCrLf & " Union " & _
                                " SELECT DISTINCT party_1.pname,purchase.pcode" & _
                                " FROM (purchase LEFT OUTER JOIN party party_1 ON purchase.pcode = party_1.pcode)" & _
                                " WHERE purchase.invdate BETWEEN #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# AND #" & Format(EndDate, "MM\/dd\/yyyy") & "#" & _
                                " ORDER BY party.pname"
            End If
            If blnIncTaxDetail = True Then
                MnStr = MnStr & vbCrLf & " Union " & _
                                " SELECT DISTINCT party_2.pname,transferin.pcode" & _
                                " FROM (transferin LEFT OUTER JOIN party party_2 ON transferin.pcode = party_2.pcode)" & _
                                " WHERE transferin.invdate BETWEEN #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# AND #" & Format(EndDate, "MM\/dd\/yyyy") & "#" & _
                                " ORDER BY party.pname"
            End If
            Dim TempStr As String = ""
            ' The outer DISTINCT merges parties that appear in more than one union branch and
            ' sorts the combined list by name.
            TempStr = "Select distinct Pname, Pcode from (" & MnStr & ") order by pname"
            sql2 = TempStr
            caption2 = "SUPPLIER NAME,SUPPLIER CODE"
            caption2width = "3600"
            captionrequired2 = "1,1"

            ' The third column, pcode, ties each product to a supplier, so a product appears once
            ' per supplier that had debit lines for it in the range. othercolformat has three
            ' entries to match the three columns.
            othersql = "SELECT DISTINCT product.pname, debitdetail.pno1, debit.pcode" & _
                    " FROM ((debit LEFT OUTER JOIN debitdetail ON debit.creditno = debitdetail.creditno)" & _
                    " LEFT OUTER JOIN product ON debitdetail.pno1 = product.pno1)" & _
                    " WHERE (debit.creditdate BETWEEN #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# AND #" & Format(EndDate, "MM\/dd\/yyyy") & "#)"
            If blnIsSuppWiseReport = True Then
                othersql = othersql & vbCrLf & " Union " & _
                        "SELECT DISTINCT product_1.pname, PurReturnDetail.pno1, Purchase.Pcode" & _
                        " FROM  ((purchase INNER JOIN PurReturnDetail ON purchase.sno = PurReturnDetail.creditno)" & _
                        " LEFT OUTER JOIN product product_1 ON PurReturnDetail.pno1 = product_1.pno1)" & _
                        " WHERE (purchase.sdate BETWEEN #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# AND #" & Format(EndDate, "MM\/dd\/yyyy") & "#)"
            End If
            If blnIncTaxDetail = True Then
                othersql = othersql & vbCrLf & " Union " & _
                        "SELECT DISTINCT product_2.pname, TinReturnDetail.pno1, TransferIn.Pcode" & _
                        " FROM ((transferin INNER JOIN TinReturnDetail ON transferin.sno = TinReturnDetail.creditno)" & _
                        " INNER JOIN product product_2 ON TinReturnDetail.pno1 = product_2.pno1)" & _
                        " WHERE (transferin.sdate BETWEEN #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# AND #" & Format(EndDate, "MM\/dd\/yyyy") & "#) ORDER BY product.pname"
            End If
            othercaption = "PRODUCT NAME,PRODUCT NO"
            otherwidth = "3600"
            othercolformat = "1,1,1"
        End If
        ' These labels and widths configure the extra option grids of the second dialog.
        captionrequiredother = "PURCHASE RETURN,BREKAGE,EXPIRED"
        captionrequired = ""
        captionwidth2 = "3500"
        grpsql = "2"
        grpColCaption = "GROUP BY INVOICE"
        seccaption = ""
        secWidth = "3500"
        ' This overrides the "2" assigned a few lines above, so the dialog receives "1".
        grpsql = "1"
        Other = "Select Company / Product Wise Report "
        ' The tenth argument labels the "Only Price Difference" option, whose answer is read back
        ' from MSHFlexGrid4.
        Sk_LoadCusparty(sql2, 0, caption2, caption2width, captionrequired2, 1, con, 0, "", "Only Price Difference", othersql, 0, othercaption, otherwidth, othercolformat, 1, con, captionrequiredother, 1, captionrequired, captionwidth2, grpsql, 1, con, grpColCaption, 1, seccaption, secWidth, Seccolformat, 1, con, "", 0, 0, 0, 0, 0, 0, 0, False, Other, "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            con.Close()
            Exit Function
        End If
        ' A header-only product or party grid again ends the run.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then con.Close() : Exit Function
        Dim blnOnlyPriceDiff As Boolean
        ' A flag of 1 chooses the INVGroup builders. Anything else chooses the WithoutINVGroup
        ' builders.
        If CDbl(SK_FrmCusparty.MSHFlexGrid4.TextMatrix(1, 1)) = 1 Then
            blnOnlyPriceDiff = True
        Else
            blnOnlyPriceDiff = False
        End If

        ' Two flags pick the builder. No price difference with company mode calls
        ' WithoutINVGroup_100311, and with supplier mode calls SuppWise_WithoutINVGroup_120311.
        ' Price difference with company mode calls INVGroup_100311, and with supplier mode calls
        ' SuppWise_INVGroup_110311.
        If blnOnlyPriceDiff = False Then

            If blnInvGrpReport = True Then

                ' DispStack is passed ByVal, so the caller sees this increment only through the
                ' returned collection. Columns 0 to 6 of the new row hold the label, the form, the
                ' connection string, the two flags and the two dates, all stored as strings except
                ' the form.
                DispStack = DispStack + 1
                DispRecord(DispStack, 0) = "PURCHASE RETURN PRODUCT WISE/COMPANY WISE|PMS|" & 5
                DispRecord(DispStack, 1) = myForm
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = CStr(blnIsSuppWiseReport)
                DispRecord(DispStack, 4) = CStr(blnIncTaxDetail)
                DispRecord(DispStack, 5) = CStr(ReportFromDate)
                DispRecord(DispStack, 6) = CStr(EndDate)
                ' Every builder call passes True as the fifth argument and forwards the fast-mode
                ' flag unchanged.
                Call AS_ProductWiseDebitNoteRegister_WithoutINVGroup_100311(myForm, constring, blnIsSuppWiseReport, blnIncTaxDetail, True, pmsUseFastMode)

            Else

                DispStack = DispStack + 1
                DispRecord(DispStack, 0) = "PURCHASE RETURN PRODUCT WISE/COMPANY WISE|PMS|" & 5
                DispRecord(DispStack, 1) = myForm
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = CStr(blnIsSuppWiseReport)
                DispRecord(DispStack, 4) = CStr(blnIncTaxDetail)
                DispRecord(DispStack, 5) = CStr(ReportFromDate)
                DispRecord(DispStack, 6) = CStr(EndDate)
                Call AS_ProductWiseDebitNoteRegisterSuppWise_WithoutINVGroup_120311(myForm, constring, blnIsSuppWiseReport, blnIncTaxDetail, True, pmsUseFastMode)

            End If
        Else
            If blnInvGrpReport = True Then

                DispStack = DispStack + 1
                DispRecord(DispStack, 0) = "PURCHASE RETURN PRODUCT WISE/COMPANY WISE|PMS|" & 5
                DispRecord(DispStack, 1) = myForm
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = CStr(blnIsSuppWiseReport)
                DispRecord(DispStack, 4) = CStr(blnIncTaxDetail)
                DispRecord(DispStack, 5) = CStr(ReportFromDate)
                DispRecord(DispStack, 6) = CStr(EndDate)
                Call AS_ProductWiseDebitNoteRegister_INVGroup_100311(myForm, constring, blnIsSuppWiseReport, blnIncTaxDetail, True, pmsUseFastMode)

            Else

                DispStack = DispStack + 1
                DispRecord(DispStack, 0) = "PURCHASE RETURN PRODUCT WISE/COMPANY WISE|PMS|" & 5
                DispRecord(DispStack, 1) = myForm
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = CStr(blnIsSuppWiseReport)
                DispRecord(DispStack, 4) = CStr(blnIncTaxDetail)
                DispRecord(DispStack, 5) = CStr(ReportFromDate)
                DispRecord(DispStack, 6) = CStr(EndDate)
                Call AS_ProductWiseDebitNoteRegisterSuppWise_INVGroup_110311(myForm, constring, blnIsSuppWiseReport, blnIncTaxDetail, True, pmsUseFastMode)

            End If
        End If
        ' The dialog is closed only after the builder has run, and the form is shown after that.
        SK_FrmCusparty.Close()
        rptform1.Show()
        ' A state of 1 is adStateOpen, so only an open connection is closed.
        If con.State = 1 Then
            con.Close()
        End If
        rptform1 = Nothing
        ' retval11 is a class-level collection that is cleared and refilled on each successful
        ' run. Key "1" holds the new stack depth and key "2" the record array. Every early exit
        ' returns Nothing instead.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
    End Function
End Class
