' Gathers the parameters for a replacement stock ledger report and passes them to
' NK_ReplacementStockLedger_g160318. It settles the date range from the caller, the company year
' or a date dialog. It then fills the shared SK_FrmCusparty selection form with products that have
' replacement movements and reads back the ticked products and option flags. The chosen values are
' pushed onto DispRecord before the report routine runs, and the connection opened here is closed
' on each exit path that follows its opening.
Imports ADODB
Imports System.Drawing.Printing

Partial Public Class ReportEssReport2Net

    Sub NK_ReplacementStockLedger_main_g160318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean,
                                                ByVal cddt1 As Date, ByVal cddt2 As Date, _
                        ByVal DispStack As Integer, ByVal DispRecord(,) As Object, _
                        ByVal LoginOperator As String, _
                        Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)

        ' A failing statement is skipped and execution carries on, so a failed query or grid read
        ' leaves earlier values in place instead of stopping the routine.
        On Error Resume Next
        Dim sssql, dt0, dt1, dt2 As String

        Dim propname, sectionname, valuetype, value As String
        Dim sk_group As String

        Dim AGroup As String
        Dim r1 As Integer

        AdoConnectionString = constring
        Dim DocConnection As New ADODB.ConnectionClass
        DocConnection.Open(constring)

        ' Both the caller's grid and the selection form's grids are emptied so rows from a
        ' previous run are not mixed into this one.
        myform.mshflexgrid1.rows = 0

        myform.mshflexgrid1.set_cols(0)

        SK_FrmCusparty.MSHFlexGrid2.clear()
        SK_FrmCusparty.MSHFlexGrid1.clear()

        ReportFromDate = cddt1 : EndDate = cddt2
        If Not UseReportDateUniv Then
            Dim dt4 As New ADODB.RecordsetClass
            dt0 = "SELECT yearfrom, yearto,prefix From company"
            dt4.Open(dt0, DocConnection, 3)
            ' Comparing with "12:00:00 AM" catches a Date left at its default value; when either
            ' bound is unset, the range falls back to the company's yearfrom and yearto.
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or Not IsDate(EndDate) Or EndDate = "12:00:00 AM" Then
                ReportFromDate = dt4.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = dt4.Fields("yearto").Value
                ReportFromDate.AddDays(+1)
                Dim dtFrom As Date
                dtFrom = dt4.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1 : EndDate = cddt2
            End If
            dt4.Close()
            ' In this branch the date dialog is shown whatever the dates are, while the branch
            ' below shows it only when a bound is unset.
            Sk_CallDateDialog(constring, 0)
        Else
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or Not IsDate(EndDate) Or EndDate = "12:00:00 AM" Then
                Sk_CallDateDialog(constring, 0)
            End If
        End If

        ' The escaped slash keeps a literal "/" whatever the culture's date separator, giving
        ' month, day and four-digit year.
        dt1 = Format(ReportFromDate, "MM\/dd\/yyyy")
        dt2 = Format(EndDate, "MM\/dd\/yyyy")
        cddt1 = ReportFromDate : cddt2 = EndDate

        ' Each UNION arm lists products found in one detail table with a positive replacement
        ' quantity, but the replaceindetail and replaceoutdetail arms take every row; UNION drops
        ' duplicate pairs, so each product appears once, sorted by name.
        sssql = "select product.pname,product.pno1 from product inner join saledetail on " _
                & "saledetail.pno1=product.pno1 where saledetail.repqty >0 union select product.pname" _
                & ",product.pno1 from product inner join TRANSFERoutdetail on TRANSFERoutdetail.pno1=product.pno1 where transferoutdetail.repqty > 0 union select " _
                & "product.pname,product.pno1 from product inner join purchasedetail on " _
                & "purchasedetail.pno1=product.pno1 where purchasedetail.qtyrepl >0 " _
                & "union select product.pname,product.pno1 from product inner join " _
                & "TRANSFERindetail on TRANSFERindetail.pno1=product.pno1 where transferindetail.qtyrepl>0 union select " _
                & "product.pname,product.pno1 from product inner join replaceindetail on " _
                & " replaceindetail.pno1=product.pno1 union select " _
                & "product.pname,product.pno1 from product inner join replaceoutdetail on " _
                & " replaceoutdetail.pno1=product.pno1 union select product.pname,product.pno1 from product inner join packdetail " _
                & "on product.pno1=packdetail.pno1 where packdetail.repqty>0"

        sssql = sssql & " union select product.pname,product.pno1 from product inner join sampledetail " _
                & "on product.pno1=sampledetail.pno1 where sampledetail.repqty>0 order by product.pname"

        propname = "Select Product, Pno1"
        sectionname = "3000,1800"
        valuetype = "1,1"
        value = "INCLUDE WEIGHT, INCLUDE CASE"
        sk_group = "SELECT TYPE"
        ' Fills and shows the selection form with these products and options; its grids and check
        ' boxes are read back below.
        Call Sk_LoadCusparty(sssql, 0, propname, sectionname, valuetype, 1, DocConnection, 0, "", _
                                 "INCLUDE ALL TRANSACTION", value, 1, sk_group, _
                                 "3000", "1", 1, DocConnection, "", 0, "", _
                                  "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' When the reject box is ticked, the routine stops without producing a report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            DocConnection.Close()
            Exit Sub
        End If
        Dim cnt0, a1 As Integer
        cnt0 = 0
        ' One row is only the header, so there is nothing to choose from.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            DocConnection.Close()
            Exit Sub
        End If
        ' A ticked row holds 1 in column 1, and the column 3 values of ticked rows are joined with
        ' commas: ticking rows 1 and 3 whose values are A and C gives "A,C".
        For a1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(a1, 1) = 1 Then
                If AGroup = "" Then
                    AGroup = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(a1, 3)
                Else
                    AGroup = AGroup & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(a1, 3)
                End If
                r1 = r1 + 1
                cnt0 = cnt0 + 1
            End If
        Next

        ' With nothing ticked, every listed row is taken, so an empty selection means the whole
        ' list.
        If cnt0 = 0 Then
            For a1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If AGroup = "" Then
                    AGroup = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(a1, 3)
                Else
                    AGroup = AGroup & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(a1, 3)
                End If
                r1 = r1 + 1
            Next
        End If

        Dim rr01 As Integer
        ' rr01, rr02 and rr03 are passed on as 1 or 0, taken from Check1 and the first two rows of
        ' the options grid.
        If SK_FrmCusparty.Check1.Checked = True Then
            rr01 = 1
        Else
            rr01 = 0
        End If
        Dim rr02 As Integer
        rr02 = 0

        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then  'NAME
            rr02 = 1
        End If
        Dim rr03 As Integer
        rr03 = 0
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then  'noncode
            rr03 = 1
        End If
        ' Closing before the empty-selection check means that exit also leaves the connection
        ' closed.
        DocConnection.Close()
        If AGroup = "" Then Exit Sub

        ' Arrays are reference types, so these writes reach the caller's array: slot 0 holds the
        ' title, 1 the form, 2 the connection string, 4 and 5 the formatted bounds, and 6 the
        ' selection list.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "REPLACEMENT STOCK LEDGER "
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(ReportFromDate)
        DispRecord(DispStack, 4) = CStr(EndDate)
        DispRecord(DispStack, 4) = dt1
        DispRecord(DispStack, 5) = dt2
        DispRecord(DispStack, 6) = AGroup
        ' Both the formatted date strings and the Date values are passed, together with the flags
        ' and the comma-separated selection.
        NK_ReplacementStockLedger_g160318(myform, constring, dt1, dt2, ReportFromDate, EndDate, rr01, AGroup, rr02, rr03, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
    End Sub

End Class
