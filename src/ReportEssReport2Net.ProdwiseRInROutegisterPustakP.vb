Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' Fills myform.MSHFlexGrid1 with two sections: replace-in sums per product, then replace-out
    ''' sums per product. Each section ends with a yellow total row. p_Dt1 and p_Dt2 are spliced
    ''' into Jet #...# literals, and P_TCOM goes into an IN list, so P_TCOM must be a
    ''' comma-separated list of party codes such as "a,b,c".
    ''' </summary>
    Public Sub ProdwiseRInROutegisterPustakP(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TCOM As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' With this in force, any failing call, such as a bad query or a missing field, is skipped
        ' and the next line runs, so the grid can end up part-filled instead of raising an error.
        On Error Resume Next
        Dim g As New clsPmsErrorLog
        Dim p_con As New ADODB.Connection
        p_con.Open(constring)

        Dim p_cmd As New ADODB.Recordset
        Dim i, j As Integer

        Dim P_qry, p_rptHeading As String
        Dim P_CHECK As Integer
        Dim p_qty1, p_qty2, p_qty3, p_qty4, p_qty6, p_qty5, P_qty7 As Double
        Dim p_ProgressVal As Long

        Dim F33 As String
        Dim F44 As Integer

        With myform

            ' The WHERE test on replacein drops detail rows whose header falls outside the period
            ' or the party list. Each product gets one row of summed quantity, free quantity and
            ' amount.
            P_qry = "select product.pno1 as pno1,product.pname as pname,product.noofcase as noofcase,sum(replaceindetail.quantity) as ss, sum(replaceindetail.quantityfree) as ssfree, sum(replaceindetail.amount) as ssamt from (replaceindetail left join product on product.pno1=replaceindetail.pno1)left join replacein on replacein.creditno=replaceindetail.creditno  where replacein.creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and replacein.pcode in(" & P_TCOM & ") GROUP BY PRODUCT.PNO1, product.pname, product.noofcase"

            p_cmd = Nothing
            p_cmd = New ADODB.Recordset
            p_cmd.Open(P_qry, p_con, ADODB.CursorTypeEnum.adOpenStatic)
            ' Row 0 is the fixed header. Row 1 stays blank because the section label is written
            ' one row further down.
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(6)
            .MSHFlexGrid1.Fixedrows = 1

            If p_cmd.RecordCount > 0 Then
                p_cmd.MoveFirst()
            End If
            .Label3.Font = New Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)
            .Text = "Replace In Product Wise Report"

            .Label3.Text = "Replace In Product Wise Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")


            Dim p_som(15) As String
            p_som(1) = "PNO"
            p_som(2) = "PRODUCT NAME"
            p_som(3) = "QTY"
            p_som(4) = "FREE"
            p_som(5) = "AMT"
            p_som(6) = "RIM"


            Dim mcol_fs As Integer
            ' Headings sit in p_som(1) to p_som(6), so column c takes p_som(c + 1).
            For mcol_fs = 0 To 5

                .MSHFlexGrid1.set_TextMatrix(0, mcol_fs, p_som(mcol_fs + 1))
            Next

            .MSHFlexGrid1.set_ColWidth(0, 1000)
            .MSHFlexGrid1.set_ColWidth(1, 3000)
            .MSHFlexGrid1.set_ColWidth(2, 1000)
            .MSHFlexGrid1.set_ColWidth(3, 1000)
            .MSHFlexGrid1.set_ColWidth(4, 1500)
            .MSHFlexGrid1.set_ColWidth(5, 1500)


            ' Alignment 1 is left-centre and 7 is right-centre, so text columns 0 and 1 read left
            ' and numeric columns 2 to 5 read right, in both body and header.
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
            .MSHFlexGrid1.set_ColAlignment(2, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 7)
            .MSHFlexGrid1.set_ColAlignment(3, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
            .MSHFlexGrid1.set_ColAlignment(4, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
            .MSHFlexGrid1.set_ColAlignment(5, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
            p_qty1 = 0
            p_qty2 = 0
            p_qty3 = 0
            p_qty4 = 0
            p_qty5 = 0
            p_qty6 = 0
            P_qty7 = 0
            i = 1
            j = 0
            ' A letterformat other than 0 fills the grid on a hidden form.
            If letterformat = 0 Then
                myform.Show()
            Else
                myform.Hide()
            End If
            ' The grid grows before writing so that row i exists: i becomes 2, the yellow section
            ' label goes there, and the first product lands on row 3.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            i = i + 1
            .MSHFlexGrid1.Row = i
            .MSHFlexGrid1.Col = 1
            ' Setting Row and Col first picks the single cell that CellBackColor colours.
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(i, 1, "Replace In Products")

            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            i = i + 1

            If p_cmd.RecordCount > 0 Then
                p_cmd.MoveFirst()
            End If
            p_ProgressVal = p_cmd.RecordCount
            Do While Not p_cmd.EOF
                ' AbsolutePosition is 1-based, so the progress window opens on the first record
                ' and each later record checks it.
                P_CHECK = p_cmd.AbsolutePosition
                p_ProgressVal = P_CHECK
                p_rptHeading = "Replacement Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                If Val(p_ProgressVal) = 1 Then
                    F44 = pmsSetProcess("Please Wait !!! Preparing Report.....", p_rptHeading)
                Else
                    ' When the status call returns True, the method stops at once and closes the
                    ' window, recordset and connection. The grid keeps only the rows written so
                    ' far, with no total and no log entry.
                    If pmsProcessStatus(F44, "") = True Then
                        pmsCloseProcess(F44)
                        p_cmd.Close()
                        p_con.Close()
                        Exit Sub
                    End If
                End If
                F33 = "Gathering Information....."

                .MSHFlexGrid1.set_TextMatrix(i, 0, LTrim(RTrim(p_cmd.Fields("pno1").Value)))
                .MSHFlexGrid1.set_TextMatrix(i, 1, p_cmd.Fields("pname").Value)
                .MSHFlexGrid1.set_TextMatrix(i, 2, p_cmd.Fields("ss").Value)
                .MSHFlexGrid1.set_TextMatrix(i, 3, p_cmd.Fields("ssfree").Value)
                ' The pattern keeps at least one whole digit and two decimals, so 1234.5 shows as
                ' "1234.50" and 0.5 as "0.50".
                .MSHFlexGrid1.set_TextMatrix(i, 4, Format(p_cmd.Fields("ssamt").Value, "########0.00"))
                P_qty7 = 0
                ' Column 5 is (quantity + free) times noofcase. For example, 10 plus 2 free with
                ' noofcase 12 gives 144.00. That product also feeds the section total p_qty1,
                ' while ssamt feeds p_qty5.
                P_qty7 = p_cmd.Fields("ss").Value + p_cmd.Fields("ssfree").Value
                .MSHFlexGrid1.set_TextMatrix(i, 5, Format(P_qty7 * p_cmd.Fields("noofcase").Value, "########0.00"))
                p_qty1 = p_qty1 + (P_qty7 * p_cmd.Fields("noofcase").Value)
                p_qty5 = p_qty5 + p_cmd.Fields("ssamt").Value


                ' Each record adds one row after writing, so after n records i points at the empty
                ' row past the last product.
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                i = i + 1
                j = j + 1
                p_cmd.MoveNext()

            Loop
            If Not IsNothing(p_cmd) Then
                If p_cmd.State = 1 Then p_cmd.Close()
                p_cmd = Nothing

            End If

            ' Stepping past the trailing empty row leaves one blank row between the products and
            ' the total. With 4 products on rows 3 to 6, row 7 stays blank and the total goes on
            ' row 8.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            i = i + 1

            .MSHFlexGrid1.Row = i
            .MSHFlexGrid1.Col = 1
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            ' j counts the records written, so the total row shows the product count in column 1
            ' and the summed amount and RIM values in columns 4 and 5.
            .MSHFlexGrid1.set_TextMatrix(i, 1, "Total : " & LTrim(RTrim(Str(j))))

            .MSHFlexGrid1.Row = i
            .MSHFlexGrid1.Col = 4
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(i, 4, Format(p_qty5, "########0.00"))

            .MSHFlexGrid1.Row = i
            .MSHFlexGrid1.Col = 5
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(i, 5, Format(p_qty1, "########0.00"))



            ' Two more rows leave one blank row before the replace-out label.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 2
            i = i + 2
            .MSHFlexGrid1.set_TextMatrix(i, 1, "Replace Out Report")


            .MSHFlexGrid1.Row = i
            .MSHFlexGrid1.Col = 1
            .MSHFlexGrid1.CellBackColor = Color.Yellow

            ' Replace-out products start on the row straight after their label.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            i = i + 1

            ' This has the same shape as the replace-in query but runs over replaceout by invoice
            ' date, with freequantity in place of quantityfree, so the loop below can fill the
            ' same six columns.
            P_qry = "select PRODUCT.PNAME,PRODUCT.pno1,PRODUCT.noofcase,sum(replaceoutdetail.quantity) as ss, sum(replaceoutdetail.freequantity) as ssfree, sum(replaceoutdetail.amount) as ssamt from (replaceoutdetail left join replaceout on replaceout.invno=replaceoutdetail.invno)LEFT JOIN PRODUCT ON PRODUCT.PNO1=REPLACEOUTDETAIL.PNO1  where replaceout.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and replaceout.pcode in (" & P_TCOM & ")  group by PRODUCT.PNAME,PRODUCT.pno1,PRODUCT.noofcase"
            p_cmd = Nothing
            p_cmd = New ADODB.Recordset
            p_cmd.Open(P_qry, p_con, ADODB.CursorTypeEnum.adOpenStatic)
            If p_cmd.RecordCount > 0 Then
                p_cmd.MoveFirst()
            End If
            ' Totals and the count restart so the replace-out total row covers only this section.
            p_qty1 = 0
            p_qty2 = 0
            p_qty3 = 0
            p_qty4 = 0
            p_qty5 = 0
            p_qty6 = 0
            P_qty7 = 0
            j = 0

            If p_cmd.RecordCount > 0 Then
                p_cmd.MoveFirst()
            End If
            ' This loop never checks the progress window, so it cannot be stopped part way.
            Do While Not p_cmd.EOF

                .MSHFlexGrid1.set_TextMatrix(i, 0, LTrim(RTrim(p_cmd.Fields("pno1").Value)))
                .MSHFlexGrid1.set_TextMatrix(i, 1, p_cmd.Fields("pname").Value)
                .MSHFlexGrid1.set_TextMatrix(i, 2, p_cmd.Fields("ss").Value)
                .MSHFlexGrid1.set_TextMatrix(i, 3, p_cmd.Fields("ssfree").Value)
                .MSHFlexGrid1.set_TextMatrix(i, 4, Format(p_cmd.Fields("ssamt").Value, "########0.00"))
                P_qty7 = 0
                P_qty7 = p_cmd.Fields("ss").Value + p_cmd.Fields("ssfree").Value
                .MSHFlexGrid1.set_TextMatrix(i, 5, Format(P_qty7 * p_cmd.Fields("noofcase").Value, "########0.00"))
                p_qty1 = p_qty1 + (P_qty7 * p_cmd.Fields("noofcase").Value)
                p_qty5 = p_qty5 + p_cmd.Fields("ssamt").Value

                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                i = i + 1
                j = j + 1
                p_cmd.MoveNext()
            Loop
            If Not IsNothing(p_cmd) Then
                If p_cmd.State = 1 Then p_cmd.Close()
                p_cmd = Nothing

            End If

            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            i = i + 1


            .MSHFlexGrid1.Row = i
            .MSHFlexGrid1.Col = 1
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(i, 1, "Total : " & LTrim(RTrim(Str(j))))

            .MSHFlexGrid1.Row = i
            .MSHFlexGrid1.Col = 4
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(i, 4, Format(p_qty5, "########0.00"))

            .MSHFlexGrid1.Row = i
            .MSHFlexGrid1.Col = 5
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(i, 5, Format(p_qty1, "########0.00"))

            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            i = i + 1

            ' F44 is the handle set on the first replace-in record. If that section had no rows,
            ' F44 is still 0.
            pmsCloseProcess(F44)

            ' Only the first 200 characters of the heading go to the user log.
            WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
        End With

        p_con.Close()
        p_cmd = Nothing
        GC.Collect()
    End Sub

End Class
