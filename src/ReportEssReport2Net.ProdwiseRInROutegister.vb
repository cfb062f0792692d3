Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Builds a two-part grid for one date range and one party list: per-product replace-in sums,
    ''' then per-product replace-out sums, each closed by a yellow row with the record count and
    ''' amount total. P_TCOM is pasted as text inside SQL IN(...), so it must already be a list the
    ''' query accepts, such as "12, 30"; p_Dt1 and p_Dt2 are pasted between # delimiters and must be
    ''' date text the database reads.
    ''' </summary>
    Sub ProdwiseRInROutegister(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TCOM As Object, ByVal P_RT As Object, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)

        On Error Resume Next
        Dim mErrMsg As New clsPmsErrorLog
        Dim Cmn As ADODB.Connection
        Cmn = New ADODB.Connection
        Cmn.Open(constring)


        Dim Rst As ADODB.Recordset
        Rst = New ADODB.Recordset
        Dim FHead(15) As String
        Dim id As Integer
        Dim k As Integer
        Dim hd As Integer
        k = 0
        Dim J As Integer
        Dim cqr As String
        Dim pgnam As String
        Dim statusMsg As String
        Dim i As Long
        Dim tot, tot_prac_oil, tot_prac_pet, tot_ess_pet, tot_ess_var, tot_prac_var As Double
        tot = 0 : tot_prac_oil = 0 : tot_prac_pet = 0 : tot_ess_pet = 0 : tot_ess_var = 0 : tot_prac_var = 0
        cqr = ""
        pgnam = ""
        With myform

            ' Sums quantity, free quantity and amount per product for credit notes whose pcode is
            ' in P_TCOM and whose creditdate is in range, sorted by product name.
            cqr = "select PRODUCT.PNAME,REPLACEINDETAIL.pno1,sum(replaceindetail.quantity) as ss, sum(quantityfree) as ssfree, sum(replaceindetail.amount) as ssamt from (replaceindetail LEFT JOIN replacein ON replacein.creditno=replaceindetail.creditno)LEFT JOIN product ON product.pno1=replaceindetail.pno1 WHERE pcode in(" & P_TCOM & ")" & " AND REPLACEIN.CREDITDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  GROUP BY REPLACEINDETAIL.pno1,product.pname ORDER BY product.pname"
            Rst = Nothing
            Rst = New ADODB.Recordset
            ' Cursor type 3 is static and lock type -1 is unspecified; a static cursor supplies
            ' the RecordCount and AbsolutePosition used below.
            Rst.Open(cqr, Cmn, 3, -1)
            ' With Rows at 2, the additions below leave row 0 as the header, row 1 blank, row 2 as
            ' the yellow section title, and data starting at row 3.
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.Cols = 5
            .MSHFlexGrid1.FixedCols = 0
            If Rst.RecordCount > 0 Then Rst.MoveFirst()
            .Text = "Replace In Product Wise Report"
            .Label3.Font = New Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)
            If cdt1 = h_cdt1 Then
                .Label3.Text = "Replace In Product Wise Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            Else
                .Label3.Text = "Replace In Product Wise Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            End If
            FHead(1) = "PNO"
            FHead(2) = "PRODUCT NAME"
            FHead(3) = "QTY"
            FHead(4) = "FREE"
            FHead(5) = "AMT"
            ' FHead is filled from index 1, so column k takes FHead(k + 1) and FHead(0) is never
            ' used.
            For k = 0 To 4
                .MSHFlexGrid1.TextMatrix(0, k) = FHead(k + 1)
            Next k
            .MSHFlexGrid1.ColWidth(0) = 1000
            .MSHFlexGrid1.ColWidth(1) = 3500
            .MSHFlexGrid1.ColWidth(2) = 1000
            .MSHFlexGrid1.ColWidth(3) = 1000
            .MSHFlexGrid1.ColWidth(4) = 1500
            .MSHFlexGrid1.ColAlignment(0) = 1
            .MSHFlexGrid1.ColAlignmentFixed(0) = 1
            .MSHFlexGrid1.ColAlignment(1) = 1
            .MSHFlexGrid1.ColAlignmentFixed(1) = 1
            .MSHFlexGrid1.ColAlignment(2) = 7
            .MSHFlexGrid1.ColAlignmentFixed(2) = 7
            .MSHFlexGrid1.ColAlignment(3) = 7
            .MSHFlexGrid1.ColAlignmentFixed(3) = 7
            .MSHFlexGrid1.ColAlignment(4) = 7
            .MSHFlexGrid1.ColAlignmentFixed(4) = 7
            tot = 0 : tot_prac_oil = 0 : tot_prac_pet = 0 : tot_ess_pet = 0 : tot_ess_var = 0 : tot_prac_var = 0
            J = 1
            k = 0
            ' A nonzero LetterFormat hides the form; the grid is still filled the same way.
            If LetterFormat = 0 Then myform.Show() Else myform.Hide()
            J = .MSHFlexGrid1.Rows
            .MSHFlexGrid1.Rows = J + 1
            .MSHFlexGrid1.Row = J
            .MSHFlexGrid1.Col = 1
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.TextMatrix(J, 1) = "Replace In Products"
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            J = J + 1
            If Rst.RecordCount > 0 Then Rst.MoveFirst()
            While Rst.EOF = False
                ' AbsolutePosition 1 marks the first record, which opens the progress window. Each
                ' later record polls it, and a true status closes the recordset and connection and
                ' leaves without totals.
                hd = Rst.AbsolutePosition
                i = hd
                pgnam = "Replace In Product Wise Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                If Val(i) = 1 Then
                    id = pmsSetProcess("Please Wait !!! Preparing Report.....", pgnam)
                Else
                    If pmsProcessStatus(id, "") Then
                        pmsCloseProcess(id)
                        Rst.Close()
                        Cmn.Close()
                        Exit Sub
                    End If
                End If
                statusMsg = "Gathering Information....."
                .MSHFlexGrid1.TextMatrix(J, 0) = LTrim(RTrim(Rst.Fields("pno1").Value))
                .MSHFlexGrid1.TextMatrix(J, 1) = Rst.Fields("pname").Value
                .MSHFlexGrid1.TextMatrix(J, 2) = Rst.Fields("ss").Value
                .MSHFlexGrid1.TextMatrix(J, 3) = Rst.Fields("ssfree").Value
                ' The cell shows two decimals, while tot adds the unrounded amount.
                .MSHFlexGrid1.TextMatrix(J, 4) = Format(Rst.Fields("ssamt").Value, "########0.00")
                tot = tot + Rst.Fields("ssamt").Value
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                J = J + 1
                k = k + 1
                Rst.MoveNext()
            End While
            If Not IsNothing(Rst) Then
                If Rst.State = 1 Then Rst.Close()
                Rst = Nothing
            End If


            ' After n records J sits on the blank row last added, so the total goes there.
            ' Example: with n = 2, data fills rows 3 and 4 and the total lands on row 5.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.Row = J
            .MSHFlexGrid1.Col = 1
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.TextMatrix(J, 1) = "Total-" & LTrim(RTrim(Str(k)))

            .MSHFlexGrid1.Row = J
            .MSHFlexGrid1.Col = 4
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.TextMatrix(J, 4) = Format(tot, "########0.00")

            ' Leaves one blank row after the total; with n = 2 the replace-out title lands on row
            ' 7 and its data starts on row 8.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 2
            J = J + 2
            .MSHFlexGrid1.Row = J
            .MSHFlexGrid1.Col = 1
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.TextMatrix(J, 1) = "Replace Out Report"
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            J = J + 1

            ' Same sums from the replace-out tables, filtered by invdate and pcode; with no ORDER
            ' BY the rows come in whatever order the database returns them.
            cqr = "select PRODUCT.PNAME,replaceoutdetail.pno1,sum(quantity) as ss, sum(freequantity) as ssfree, sum(replaceoutdetail.amount) as ssamt from (replaceoutdetail LEFT JOIN replaceout ON replaceout.invno=replaceoutdetail.invno)LEFT JOIN product ON product.pno1=replaceoutdetail.pno1 WHERE replaceout.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  AND replaceout.pcode IN(" & P_TCOM & ")" & " GROUP BY replaceoutdetail.pno1,product.pname"
            Rst = Nothing
            Rst = New ADODB.Recordset
            Rst.Open(cqr, Cmn, 3, -1)
            If Rst.RecordCount > 0 Then Rst.MoveFirst()
            ' Count and total are reset so the second total row covers replace-out records only.
            tot = 0 : tot_prac_oil = 0 : tot_prac_pet = 0 : tot_ess_pet = 0 : tot_ess_var = 0 : tot_prac_var = 0
            k = 0
            If Rst.RecordCount > 0 Then Rst.MoveFirst()
            While Rst.EOF = False
                .MSHFlexGrid1.TextMatrix(J, 0) = LTrim(RTrim(Rst.Fields("pno1").Value))
                .MSHFlexGrid1.TextMatrix(J, 1) = Rst.Fields("pname").Value
                .MSHFlexGrid1.TextMatrix(J, 2) = Rst.Fields("ss").Value
                .MSHFlexGrid1.TextMatrix(J, 3) = Rst.Fields("ssfree").Value
                .MSHFlexGrid1.TextMatrix(J, 4) = Format(Rst.Fields("ssamt").Value, "########0.00")
                tot = tot + Rst.Fields("ssamt").Value
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                J = J + 1
                k = k + 1
                Rst.MoveNext()
            End While
            If Not IsNothing(Rst) Then
                If Rst.State = 1 Then Rst.Close()
                Rst = Nothing
            End If


            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1

            ' Keeps row 0 fixed as the header while the grid scrolls.
            myform.MSHFlexGrid1.FixedRows = 1
            ' After the loop J is already on a blank row, so this step leaves one empty row before
            ' the second total, unlike the first section. Example: with 2 replace-out records on
            ' rows 8 and 9, the total lands on row 11.
            J = J + 1
            .MSHFlexGrid1.Row = J
            .MSHFlexGrid1.Col = 1
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.TextMatrix(J, 1) = "Total : " & LTrim(RTrim(Str(k)))

            .MSHFlexGrid1.Row = J
            .MSHFlexGrid1.Col = 4
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.TextMatrix(J, 4) = Format(tot, "########0.00")

            ' Logs the form caption and the first 200 characters of the label, which holds the
            ' date range.
            WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
            pmsCloseProcess(id)
        End With
        Cmn.Close()
        Rst = Nothing
        GC.Collect()

    End Sub

End Class
