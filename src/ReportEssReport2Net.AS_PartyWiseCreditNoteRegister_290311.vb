' Gathers the filters for a party-wise credit note register, then hands them to one of two
' register builders. The dates go into class-level fields. Candidate parties and products for the
' date range come from two helper functions as comma-separated code lists, which feed the SQL of a
' shared selection form, SK_FrmCusparty. The form's grids and checkboxes are read before it
' closes. The form is then loaded a second time to choose grouping by invoice, and that choice
' decides whether the INVGroup or the WithoutINVGroup builder receives the collected strings and
' flags.
Partial Public Class ReportEssReport2Net



    ''' <summary>
    ''' The mode flag is passed unchanged to whichever builder runs. The dates are used both for the
    ''' candidate lookups and as the stored report range.
    ''' </summary>
    Sub AS_PartyWiseCreditNoteRegister_290311(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, Optional ByVal pmsUseFastMode As Boolean = False)
        ' Any runtime error is skipped and the next statement runs, so a failed step does not stop
        ' the flow and only the explicit checks below end it early.
        On Error Resume Next
        Dim K As Object
        Dim ERR As New clsPmsErrorLog
        Dim mycon As New ADODB.Connection
        mycon.Open(constring)
        ' The range is kept in class-level fields so it outlives this call.
        ReportFromDate = cdt1
        EndDate = cdt2
        Dim Fsql, mtitle, mysqlstring, myPnameStr, mypnamezerostr, SSql2, createtablesql As String


        Dim CheckSub As String
        Dim ColumnField As String
        Dim myColWidth As String
        Dim mycolformat As String
        Dim CheckSubtotal As String
        Dim Checksub2 As String
        Dim Rowheight1 As String
        Dim Rowheight2 As String
        Dim mylockfield As String
        Dim MySelectionField As String
        Dim rptstring As String
        Dim mform As Object = myform
        Dim mypartystr As String = ""
        Dim myporductstr As String = ""

        ' The returned codes are pasted straight into the IN list, so the string must already be
        ' valid SQL list syntax.
        mypartystr = AS_ReturnPartyForPartyWiseCreditNoteREgister_060411(constring, cdt1, cdt2)
        Dim partystr() As String = Split(mypartystr, ",")
        SSql2 = "Select pname, pcode From party where pcode in (" & mypartystr & ") Order By pname"
        ' UBound of the split array is one less than the number of entries, so one is added to
        ' show the number of codes in the header.
        ColumnField = "PARTY NAME (" & (UBound(partystr) + 1) & "),PARTY CODE"
        myColWidth = "3600"
        mycolformat = "1,1"

        myporductstr = AS_GetProductNameUsedInDate_060411(constring, cdt1, cdt2)
        Dim productstr() As String = Split(myporductstr, ",")

        mysqlstring = "Select distinct pname,pno1 from product where pno1 in (" & myporductstr & ") order by pname"
        ' If the product helper returns "7,9,12", UBound is 2 and the header reads "PRODUCT NAME
        ' (3)".
        Fsql = "PRODUCT NAME (" & (UBound(productstr) + 1) & "),PRODUCT NO,COMPANY"
        myColWidth = "3600"
        mylockfield = ""
        MySelectionField = "INCLUDE SALE RETURN,INCLUDE TOUT RETURN"
        mtitle = ""
        Rowheight1 = "3500"
        CheckSub = "1"
        Checksub2 = "GROUP BY COMPANY"
        createtablesql = ""
        Rowheight2 = "3500"
        CheckSubtotal = "1"

        rptstring = "Select Party Product Wise Report"

        ' One call configures the party grid, the product grid, the two selection options and the
        ' subtotal grouping. Everything below reads the user's choices back from the form's
        ' controls.
        Call Sk_ModCusparty.Sk_LoadCusparty(SSql2, 0, ColumnField, myColWidth, mycolformat, 1, mycon, 0, "", "", mysqlstring, 0, Fsql, myColWidth, mylockfield, 1, mycon, _
        MySelectionField, 1, mtitle, Rowheight1, CheckSub, 1, mycon, Checksub2, 1, createtablesql, Rowheight2, CheckSubtotal, 1, mycon, "", 0, , , , , , , , False, rptstring)
        Dim myProductName As String
        Dim myprodfield As String
        Dim mypfl As Boolean
        Dim mysubTotalDifference As Boolean
        Dim mysubTotalVATDetails As Boolean
        ' A ticked reject box means the user cancelled, so the form and connection are closed and
        ' no report is built.
        If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then Sk_ModCusparty.SK_FrmCusparty.Close() : mycon.Close() : Exit Sub

        Dim tempcount As Integer = 0
        ' A single row is only the header, so there is nothing to select and the method exits.
        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then Sk_ModCusparty.SK_FrmCusparty.Close() : mycon.Close() : Exit Sub
        ' A value of 1 in column 1 marks a checked row. Columns 3 and 2 of checked rows are joined
        ' in grid order; for example, checked rows 2 and 4 give "c2,c4".
        For K = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(K, 1) = 1 Then
                If myProductName = "" Then
                    myProductName = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(K, 3)
                Else
                    myProductName = myProductName & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(K, 3)
                End If
                If myprodfield = "" Then
                    myprodfield = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(K, 2)
                Else
                    myprodfield = myprodfield & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(K, 2)
                End If
                tempcount = tempcount + 1
            End If
        Next
        ' No checked product rows is treated as selecting every product row.
        If tempcount = 0 Then
            For K = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If myProductName = "" Then
                    myProductName = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(K, 3)
                Else
                    myProductName = myProductName & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(K, 3)
                End If
                If myprodfield = "" Then
                    myprodfield = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(K, 2)
                Else
                    myprodfield = myprodfield & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(K, 2)
                End If
            Next
        End If


        ' An empty product list here means the grid yielded no values, so the method exits before
        ' building anything.
        If myProductName = "" Then
            Sk_ModCusparty.SK_FrmCusparty.Close()
            mycon.Close()
            Exit Sub
        End If
        tempcount = 0
        ' Parties from MSHFlexGrid1 follow the same rule: checked rows first, and all rows if none
        ' are checked.
        For K = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(K, 1) = 1 Then
                If myPnameStr = "" Then
                    myPnameStr = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(K, 3)
                Else
                    myPnameStr = myPnameStr & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(K, 3)
                End If
                If mypnamezerostr = "" Then
                    mypnamezerostr = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(K, 2)
                Else
                    mypnamezerostr = mypnamezerostr & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(K, 2)
                End If
                tempcount = tempcount + 1
            End If
        Next
        If tempcount = 0 Then
            For K = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If myPnameStr = "" Then
                    myPnameStr = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(K, 3)
                Else
                    myPnameStr = myPnameStr & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(K, 3)
                End If
                If mypnamezerostr = "" Then
                    mypnamezerostr = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(K, 2)
                Else
                    mypnamezerostr = mypnamezerostr & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(K, 2)
                End If
            Next
        End If

        mypfl = False
        mysubTotalDifference = False
        mysubTotalVATDetails = False
        ' The option flags come from fixed cells: row 1 of MSHFlexGrid4, and rows 1 and 2 of
        ' MSHFlexGrid3. These follow the order the options were passed to the form.
        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.TextMatrix(1, 1) = 1 Then
            mysubTotalDifference = True
        End If
        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
            mypfl = True


        Else
            mypfl = False

        End If


        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
            mysubTotalVATDetails = True
        Else
            mysubTotalVATDetails = False
        End If
        Dim MyServiceFl As Boolean = False
        If Sk_ModCusparty.SK_FrmCusparty.Check1.Checked = True Then MyServiceFl = True
        ' Every value needed from the first pass has been copied out before closing, because the
        ' same form object is reloaded below.
        Sk_ModCusparty.SK_FrmCusparty.Close()

        SSql2 = "" : ColumnField = "" : myColWidth = "" : mycolformat = "" : mysqlstring = "" : Fsql = "" : myColWidth = "" : mylockfield = ""
        ' The second pass offers three invoice types and a single "GROUP BY INVOICE" option. The
        ' old values are reset so nothing from the first pass leaks into this load.
        SSql2 = "SALE RETURN,BREAKAGE,EXPIRED" : ColumnField = "" : myColWidth = "3500" : mycolformat = "2" : mysqlstring = "GROUP BY INVOICE" : Fsql = "" : myColWidth = "3500" : mylockfield = "1"
        rptstring = "Select Invoice Type, Price Difference"
        Call Sk_ModCusparty.Sk_LoadCusparty(SSql2, 1, ColumnField, myColWidth, mycolformat, 1, mycon, 0, "", "Only Price Difference", mysqlstring, 1, Fsql, myColWidth, mylockfield, 1, mycon, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, , , , , , , , False, rptstring)
        ' Cancelling the second pass also ends the method without building a report.
        If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then Sk_ModCusparty.SK_FrmCusparty.Close() : mycon.Close() : Exit Sub
        Dim Myoption As Boolean
        ' Row 1, column 1 of MSHFlexGrid2 on the reloaded form decides the grouping. A value of 1
        ' selects the invoice-grouped builder.
        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
            Myoption = True
        Else
            Myoption = False
        End If
        If Myoption = False Then
            ' Both builders take the same arguments, so the grouping choice is the only difference
            ' between the two paths.
            Call AS_PartyWiseCreditNoteRegister_WithoutINVGroup_290311(myform, constring, mypfl, mysubTotalVATDetails, myPnameStr, mypnamezerostr, MyServiceFl, mysubTotalDifference, myProductName, myprodfield, pmsUseFastMode)
        Else
            Call AS_PartyWiseCreditNoteRegister_INVGroup_290311(myform, constring, mypfl, mysubTotalVATDetails, myPnameStr, mypnamezerostr, MyServiceFl, mysubTotalDifference, myProductName, myprodfield, pmsUseFastMode)
        End If
        ' The calling form is shown again, and the connection is closed only if it is still open;
        ' state 1 means open in ADO.
        Sk_ModCusparty.SK_FrmCusparty.Close()
        mform.Show()
        mform = Nothing
        If mycon.State = 1 Then mycon.Close()
    End Sub


End Class
