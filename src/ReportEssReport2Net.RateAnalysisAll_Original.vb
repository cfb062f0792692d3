' Fills a grid on the caller's form with one row per product that has any sale line of positive
' quantity, showing that product's most recent sale: batch, rate, scheme, discount, tax, invoice
' and party. An outer static recordset walks every product by name, and for each one an inner
' query fetches its sale lines newest first; only the first inner row is used. A progress dialog
' opens on the first product and is polled on each later one. If polling returns True, the routine
' closes its recordsets and connection and returns without showing the form.
Option Strict Off
Option Explicit On
Imports AxMSHierarchicalFlexGridLib
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class ReportEssReport2Net
    Public Sub RateAnalysisAll_Original(ByVal myform As Object, ByVal constring As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Because of Resume Next, a failed open, query or grid call does not stop the routine;
        ' execution simply continues with the next statement.
        On Error Resume Next

        Dim mymain As New ADODB.Connection
        mymain.Open((constring))

        Dim m1rs, m2rs As ADODB.Recordset
        Dim rowCount As Integer
        Dim sqlStr As String
        Dim strTitle As String
        Dim strStatus As String
        Dim sT As Integer
        Dim y1 As Integer
        Dim lCur As Integer
        Dim lCtr As Long
        ' Index 0 is unused, so entries 1 to 11 land in grid columns 0 to 10 through the loop
        ' below.
        Dim hA(11) As String

        m1rs = New ADODB.Recordset
        m2rs = New ADODB.Recordset
        hA(1) = "NO"
        hA(2) = "PRODUCT"
        hA(3) = "COMPANY"
        hA(4) = BatchName((constring))
        hA(5) = "RATE"
        hA(6) = "SCHEME"
        hA(7) = "DISC %"
        hA(8) = "TAX"
        hA(9) = "INV NO"
        hA(10) = "INV DATE"
        hA(11) = "PARTY NAME"
        myform.Text = "||RATE LIST ANALYSIS||"
        myform.Label3.Text = "Latest Business Rate List For All Party"
        ' Row 0 is the fixed header, and row 1 is the empty row that y1 fills first.
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.set_Cols(11)
        myform.MSHFlexGrid1.Fixedrows = 1

        For y1 = 1 To 11
            myform.MSHFlexGrid1.set_TextMatrix(0, y1 - 1, hA(y1))
        Next

        myform.MSHFlexGrid1.set_ColWidth(0, 800)
        myform.MSHFlexGrid1.set_ColWidth(1, 3000)
        myform.MSHFlexGrid1.set_ColWidth(2, 2000)
        myform.MSHFlexGrid1.set_ColWidth(3, 1200)
        myform.MSHFlexGrid1.set_ColWidth(4, 1200)
        myform.MSHFlexGrid1.set_ColWidth(5, 1200)
        myform.MSHFlexGrid1.set_ColWidth(6, 1200)
        myform.MSHFlexGrid1.set_ColWidth(7, 1200)
        myform.MSHFlexGrid1.set_ColWidth(8, 1200)
        myform.MSHFlexGrid1.set_ColWidth(9, 1100)
        myform.MSHFlexGrid1.set_ColWidth(10, 2500)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(3, 1)
        ' Columns 4 to 7 (rate, scheme, discount, tax) get alignment 7, while the text columns get
        ' 1.
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(4, 7)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(5, 7)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(6, 7)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(7, 7)
        myform.MSHFlexGrid1.set_ColAlignment(8, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(8, 1)
        myform.MSHFlexGrid1.set_ColAlignment(9, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(9, 1)
        myform.MSHFlexGrid1.set_ColAlignment(10, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(10, 1)
        y1 = 1
        sqlStr = "select " & _
                 "product.*, " & _
                 "party.pname AS COMPANY1 " & _
                 "from product LEFT JOIN party ON party.pcode=product.company order by PRODUCT.pname"
        m2rs = Nothing
        m2rs = New ADODB.Recordset
        ' A static cursor makes RecordCount and AbsolutePosition reliable, and the progress check
        ' depends on both.
        m2rs.Open(sqlStr, mymain, ADODB.CursorTypeEnum.adOpenStatic)

        If (m2rs.RecordCount > 0) Then
            m2rs.MoveFirst()
        End If

        rowCount = m2rs.RecordCount
        Do While Not m2rs.EOF
            sT = m2rs.AbsolutePosition
            lCtr = sT
            strTitle = "Rate List All Report"

            ' AbsolutePosition is 1-based, so the dialog is created on the first product. Every
            ' later product polls it through lCur.
            If Val(lCtr) = 1 Then
                lCur = pmsSetProcess("Please Wait !!! Preparing Report.....", strTitle)
            ElseIf pmsProcessStatus(lCur, "") Then
                pmsCloseProcess(lCur)
                m2rs.Close()
                mymain.Close()
                Exit Sub
            End If

            strStatus = "Gathering Information....."
            Dim pno As Long
            pno = m2rs.Fields!pno1.Value
            ' Str puts a leading space before positive numbers, so the trims are needed to build a
            ' clean literal. The date-then-invoice descending order makes row one the latest sale:
            ' with invoices 105 and 108 on the same day, 108's figures are shown.
            sqlStr = "select saledetail.batchno,saledetail.rate,saledetail.scheme,saledetail.discountper,saledetail.taxper,saledetail.invno,sale.invdate,party.pname AS PARTY from ((saledetail inner join sale on saledetail.invno=sale.invno) LEFT JOIN party ON party.pcode=sale.pcode) Where quantity >0 and pno1 =" & (LTrim(RTrim(Str(pno)))) & " order by SALE.invdate desc,sale.invno desc"
            m1rs = Nothing
            m1rs = New ADODB.Recordset
            m1rs.Open(sqlStr, mymain, ADODB.CursorTypeEnum.adOpenStatic)

            ' A product with no qualifying sale adds no row. As a result, the NO column holds pno1
            ' rather than a running count.
            If (m1rs.RecordCount > 0) Then
                myform.MSHFlexGrid1.set_TextMatrix(y1, 0, (Str(m2rs.Fields!pno1.Value)))
                myform.MSHFlexGrid1.set_TextMatrix(y1, 1, m2rs.Fields!pname.Value)
                myform.MSHFlexGrid1.set_TextMatrix(y1, 2, m2rs.Fields!COMPANY1.Value)
                myform.MSHFlexGrid1.set_TextMatrix(y1, 3, m1rs.Fields!batchno.Value)
                myform.MSHFlexGrid1.set_TextMatrix(y1, 4, (DecimalUpto24Num((m1rs.Fields!rate.Value))))
                myform.MSHFlexGrid1.set_TextMatrix(y1, 5, m1rs.Fields!scheme.Value)
                ' Val turns a blank or null discount into 0, which is shown as "0.00", while 12.5
                ' is shown as "12.50".
                myform.MSHFlexGrid1.set_TextMatrix(y1, 6, (VB.Format(Val(m1rs.Fields!discountper.Value), "########0.00")))
                myform.MSHFlexGrid1.set_TextMatrix(y1, 7, m1rs.Fields!taxper.Value)
                myform.MSHFlexGrid1.set_TextMatrix(y1, 8, m1rs.Fields!invno.Value)
                myform.MSHFlexGrid1.set_TextMatrix(y1, 9, (VB.Format(m1rs.Fields!invdate.Value, "dd/MM/yy")))
                myform.MSHFlexGrid1.set_TextMatrix(y1, 10, m1rs.Fields!pARTY.Value)
                y1 = y1 + 1

                ' The next row is added only after a fill. This keeps y1 pointing at an existing
                ' row and leaves one blank row at the end of the grid.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            End If

            ' Each product's inner recordset is closed before the next query is opened, so only
            ' one inner recordset is open at a time.
            If Not (IsNothing(m1rs)) Then

                If m1rs.State = 1 Then
                    m1rs.Close()
                End If

                m1rs = Nothing
            End If

            m2rs.MoveNext()
        Loop
        If Not (IsNothing(m2rs)) Then

            If m2rs.State = 1 Then
                m2rs.Close()
            End If

            m2rs = Nothing
        End If

        ' A LetterFormat of 0 displays the form. Any other value hides it, but the grid stays
        ' filled for the caller to use.
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        ' This point is reached only when the loop finishes without a cancel request, because the
        ' cancel path has already closed the connection and returned.
        pmsCloseProcess(lCur)
        mymain.Close()
        m1rs = Nothing
        m2rs = Nothing
        GC.Collect()
    End Sub

End Class
