Imports ADODB

Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' Builds the same product grid grouped by product group rather than company, with group header
    ''' rows, per-group totals and a grand total. rr supplies the group names, and the company name
    ''' moves to column 4. p_Dt1, p_Dt2, RptMenuPath and RptLegend are not read. The dates appear
    ''' only in titles.
    ''' </summary>
    Public Sub ProdReportGroup(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal rr As Object, ByVal LoginOperator As String, ByVal RptMenuPath As String, ByVal RptLegend As Object, ByVal letterformat As String)
        ' Any statement that raises an error is skipped and the next one runs. A failing field
        ' read or grid call leaves that cell empty, and the report continues.
        On Error Resume Next

        Dim MyErr As New clsPmsErrorLog


        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim Sql As String
        Dim head As String
        Dim Proce As String
        Dim HCol As Integer
        Dim MyP As Integer
        Dim Rec As Long
        Dim PrevGroup As String
        Dim CurGroup As String
        Dim xRow As Integer
        Dim xCount As Integer
        Dim GTot As Integer
        Dim xtotal As Integer
        Dim arrHead(20) As String
        Dim Rs As New ADODB.Recordset

        ' "0" in letterformat shows the form, and other numeric text hides it. The grid is built
        ' either way.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If


        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.text = "|| Product Report By Group Wise Listing ||"
        ' The date range is display text only. The query filters on group name alone.
        myform.Label3.TEXT = "List Of Product By Group Wise From : " & Format$(cdt1, "dd/MM/yy") & " To " & Format$(cdt2, "dd/MM/yy")

        ' The group names in rr are bound as parameters, one "?" per name.
        Dim groupValues As System.Collections.Generic.List(Of Object)
        groupValues = PartyCodeValues(rr)
        ' Sorting by groupname first keeps each group's products together, which the group-break
        ' test in the loop needs. Within a group, rows follow company code and then product name.
        ' The left joins keep products whose company or unit has no match.
        Sql = "select product.*,party.pname as compan ,unit.unitname as unitname ,product.groupname as groupname " + _
        "from (product left join party on party.pcode=product.company) left join unit on unit.unitno = product.unit where " + _
        "groupname in(" + String.Join(",", System.Linq.Enumerable.Repeat("?", groupValues.Count)) + ") order by product.groupname ,company,product.pname"


        ' A Command lets AppendPartyParams attach parameters in placeholder order. groupValues
        ' must match the "?" marks in count and order, so three groups give "groupname in(?,?,?)".
        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = cn
        cmd.CommandText = Sql
        AppendPartyParams(cmd, groupValues)
        Rs = Nothing
        Rs = New ADODB.Recordset
        ' Cursor type 3 is adOpenStatic, which supports RecordCount and the AbsolutePosition
        ' values the progress logic uses.
        Rs.Open(cmd, , 3)

        ' Titles start at index 1, so after the sixteenth HCol is 16. That sets the column count,
        ' and title k lands in grid column k - 1.
        HCol = 1
        arrHead(HCol) = "NO"
        HCol = HCol + 1
        arrHead(HCol) = "GROUP / PRODUCT"
        HCol = HCol + 1
        arrHead(HCol) = "PACKING"
        HCol = HCol + 1
        arrHead(HCol) = "PACK"
        HCol = HCol + 1
        arrHead(HCol) = "COMPANY"
        HCol = HCol + 1
        arrHead(HCol) = "PURCHASERATE"
        HCol = HCol + 1
        arrHead(HCol) = "SALERATE"
        HCol = HCol + 1
        arrHead(HCol) = "MRP"
        HCol = HCol + 1
        arrHead(HCol) = "PCODE"
        HCol = HCol + 1
        arrHead(HCol) = "HSN"
        HCol = HCol + 1
        arrHead(HCol) = "PRODUCT TYPE"
        HCol = HCol + 1
        arrHead(HCol) = "PRODUCT CATEGORY"

        HCol = HCol + 1
        arrHead(HCol) = "PURTAXRETAIL"
        HCol = HCol + 1
        arrHead(HCol) = "SALETAXRETAIL"

        HCol = HCol + 1
        arrHead(HCol) = "ITC ELIGIBLE"
        HCol = HCol + 1
        arrHead(HCol) = "DEEMEDEXPORT"

        ' Row 0 is the fixed header and row 1 stays blank, so data starts at row 2. Every written
        ' row adds another grid row, which keeps spare rows below.
        myform.MSHFlexGrid1.Rows = 4
        myform.MSHFlexGrid1.fixedrows = 1

        myform.MSHFlexGrid1.SET_Cols(HCol)

        For xRow = 1 To HCol
            myform.MSHFlexGrid1.SET_TextMatrix(0, xRow - 1, arrHead(xRow))
        Next
        ' Column widths are in twips. The group/product and company columns get the widest
        ' setting.
        myform.MSHFlexGrid1.SET_ColWidth(0, 800)
        myform.MSHFlexGrid1.SET_ColWidth(1, 2500)
        myform.MSHFlexGrid1.SET_ColWidth(2, 1000)
        myform.MSHFlexGrid1.SET_ColWidth(3, 1500)
        myform.MSHFlexGrid1.SET_ColWidth(4, 2500)

        myform.MSHFlexGrid1.SET_ColWidth(5, 1550)
        myform.MSHFlexGrid1.SET_ColWidth(6, 1200)
        myform.MSHFlexGrid1.SET_ColWidth(7, 1200)
        myform.MSHFlexGrid1.SET_ColWidth(8, 1200)
        myform.MSHFlexGrid1.SET_ColWidth(9, 1100)
        myform.MSHFlexGrid1.SET_ColWidth(10, 1600)
        myform.MSHFlexGrid1.SET_ColWidth(11, 1800)

        myform.MSHFlexGrid1.SET_ColWidth(12, 1500)
        myform.MSHFlexGrid1.SET_ColWidth(13, 1600)
        myform.MSHFlexGrid1.SET_ColWidth(14, 1700)
        myform.MSHFlexGrid1.SET_ColWidth(15, 1700)

        ' Alignment 1 is left and 7 is right. Purchase rate, sale rate and MRP in columns 5 to 7
        ' are right-aligned, and the other columns set here are left-aligned.
        myform.MSHFlexGrid1.SET_ColAlignment(0, 1)
        myform.MSHFlexGrid1.SET_ColAlignmentfixed(0, 1)
        myform.MSHFlexGrid1.SET_ColAlignment(1, 1)
        myform.MSHFlexGrid1.SET_ColAlignmentFixed(1, 1)
        myform.MSHFlexGrid1.SET_ColAlignment(2, 1)
        myform.MSHFlexGrid1.SET_ColAlignmentFixed(2, 1)
        myform.MSHFlexGrid1.SET_ColAlignment(3, 1)
        myform.MSHFlexGrid1.SET_ColAlignmentFixed(3, 1)
        myform.MSHFlexGrid1.SET_ColAlignment(4, 1)
        myform.MSHFlexGrid1.SET_ColAlignmentFixed(4, 1)

        myform.MSHFlexGrid1.SET_ColAlignment(5, 7)
        myform.MSHFlexGrid1.SET_ColAlignmentFixed(5, 7)
        myform.MSHFlexGrid1.SET_ColAlignment(6, 7)
        myform.MSHFlexGrid1.SET_ColAlignmentFixed(6, 7)
        myform.MSHFlexGrid1.SET_ColAlignment(7, 7)
        myform.MSHFlexGrid1.SET_ColAlignmentFixed(7, 7)

        myform.MSHFlexGrid1.SET_ColAlignment(8, 1)
        myform.MSHFlexGrid1.SET_ColAlignmentFixed(8, 1)

        ' xRow now holds the next grid row to fill.
        xRow = 2

        If Rs.RecordCount > 0 Then
            Rs.MoveFirst()
        End If
        Do While Not Rs.EOF
            ' AbsolutePosition is 1-based, so record 1 opens the progress window and later records
            ' poll it. A True status closes the window, recordset and connection, then exits with
            ' a partial grid, no totals and no log entry.
            xCount = Rs.AbsolutePosition
            Rec = xCount
            Proce = "Product Listing Group Wise From : " & Format$(cdt1, "dd/MM/yy") & " To " & Format$(cdt2, "dd/MM/yy")
            If Val(Rec) = 1 Then
                MyP = pmsSetProcess("Please Wait !!! Preparing Report.....", Proce)
            Else
                If pmsProcessStatus(MyP, "") Then
                    Call pmsCloseProcess(MyP)
                    Rs.Close()
                    cn.Close()
                    Exit Sub
                End If
            End If
            head = "Gathering Information....."

            CurGroup = Rs("groupname").Value

            ' PrevGroup starts as Nothing, which VB compares equal to an empty string. So the
            ' first record opens a header row unless its group name is empty.
            If CurGroup <> PrevGroup Then
                ' A bold TOTAL row closes the previous group only if it had two or more products.
                ' A single-product group gets no TOTAL row, but its count still reaches GTot.
                If xtotal > 1 Then
                    myform.MSHFlexGrid1.SET_TextMatrix(xRow, 1, "TOTAL : " & Val(xtotal))
                    myform.MSHFlexGrid1.Row = xRow
                    myform.MSHFlexGrid1.col = 1
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    xRow = xRow + 1
                End If

                GTot = GTot + xtotal
                xtotal = 0

                ' The group name goes in column 1 of its own row. Row and col are set first
                ' because CellBackColor paints the current cell.
                myform.MSHFlexGrid1.SET_TextMatrix(xRow, 1, Rs("groupname").Value)
                myform.MSHFlexGrid1.Row = xRow
                myform.MSHFlexGrid1.col = 1
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                xRow = xRow + 1
            End If

            PrevGroup = Rs("groupname").Value



            myform.MSHFlexGrid1.SET_TextMatrix(xRow, 0, Rs("pno1").Value)

            myform.MSHFlexGrid1.SET_TextMatrix(xRow, 1, Rs("pname").Value)

            ' The trims remove the leading space Str gives positive numbers, so pack1 6 and pack2
            ' 10 become "6 * 10".
            myform.MSHFlexGrid1.SET_TextMatrix(xRow, 2, LTrim$(RTrim$(Str$(Rs("pack1").Value))) & " * " & LTrim$(RTrim$(Str$(Rs("pack2").Value))))
            myform.MSHFlexGrid1.SET_TextMatrix(xRow, 3, Rs("unitname").Value)
            myform.MSHFlexGrid1.SET_TextMatrix(xRow, 4, Rs("compan").Value)

            ' A null rate leaves the cell blank. Otherwise the rate gets two decimals, so 45 shows
            ' as "45.00". MRP below uses the same format without a null check.
            If Not IsDBNull(Rs("purchaserate").Value) Then
                myform.MSHFlexGrid1.SET_TextMatrix(xRow, 5, Format$(Rs("purchaserate").Value, "########0.00"))
            End If

            If Not IsDBNull(Rs("salerate").Value) Then
                myform.MSHFlexGrid1.SET_TextMatrix(xRow, 6, Format$(Rs("salerate").Value, "########0.00"))
            End If
            myform.MSHFlexGrid1.SET_TextMatrix(xRow, 7, Format$(Rs("mrp").Value, "########0.00"))
            ' Column 8 gets pno. Column 9, headed HSN, is filled later from PRODPACK.
            myform.MSHFlexGrid1.SET_TextMatrix(xRow, 8, Rs("pno").Value)

            ' G or g shows Goods, and S or s shows Service. A null or any other type leaves column
            ' 10 blank.
            If Not IsDBNull(Rs("producttype").Value) Then
                If UCase(Rs("producttype").Value) = "G" Then
                    myform.MSHFlexGrid1.SET_TextMatrix(xRow, 10, "Goods")
                Else
                    If UCase(Rs("producttype").Value) = "S" Then
                        myform.MSHFlexGrid1.SET_TextMatrix(xRow, 10, "Service")
                    End If
                End If
            End If

            If Not IsDBNull(Rs("PURTAXRETAIL").Value) Then
                myform.MSHFlexGrid1.SET_TextMatrix(xRow, 12, Rs("PURTAXRETAIL").Value)
            End If

            myform.MSHFlexGrid1.SET_TextMatrix(xRow, 13, Rs("SaleTaxRetail").Value)

            ' Codes 0 and 1 both read Gst Applicable, and 2 to 5 read Nil Rated, Exempted, Non Gst
            ' and Zero Rated. Val gives 0 for non-numeric text, so such text also reads Gst
            ' Applicable. Other numbers leave column 11 blank.
            If Val(Rs("gstProdCategory").Value) = 0 Then

                myform.MSHFlexGrid1.SET_TextMatrix(xRow, 11, "Gst Applicable")
            ElseIf Val(Rs("gstProdCategory").Value) = 1 Then
                myform.MSHFlexGrid1.SET_TextMatrix(xRow, 11, "Gst Applicable")
            ElseIf Val(Rs("gstProdCategory").Value) = 2 Then
                myform.MSHFlexGrid1.SET_TextMatrix(xRow, 11, "Nil Rated")
            ElseIf Val(Rs("gstProdCategory").Value) = 3 Then
                myform.MSHFlexGrid1.SET_TextMatrix(xRow, 11, "Exempted")
            ElseIf Val(Rs("gstProdCategory").Value) = 4 Then
                myform.MSHFlexGrid1.SET_TextMatrix(xRow, 11, "Non Gst")
            ElseIf Val(Rs("gstProdCategory").Value) = 5 Then
                myform.MSHFlexGrid1.SET_TextMatrix(xRow, 11, "Zero Rated")
            End If

            ' The two flags use opposite encodings. DEEMEDEXPORT uses 0 for False and 1 for True,
            ' while ITC uses 1 for True and 2 for False. Other values leave the cell empty.
            If Val(Rs("DEEMEDEXPORT").Value) = 0 Then
                myform.MSHFlexGrid1.SET_TextMatrix(xRow, 15, "False")
            ElseIf Val(Rs("DEEMEDEXPORT").Value) = 1 Then
                myform.MSHFlexGrid1.SET_TextMatrix(xRow, 15, "True")
            End If

            If Val(Rs("ITC").Value) = 1 Then
                myform.MSHFlexGrid1.SET_TextMatrix(xRow, 14, "True")
            ElseIf Val(Rs("ITC").Value) = 2 Then
                myform.MSHFlexGrid1.SET_TextMatrix(xRow, 14, "False")
            End If

            myform.MSHFlexGrid1.SET_TextMatrix(xRow, 9, Rs("PRODPACK").Value)

            ' Each product adds a grid row, counts toward its group total and moves xRow down one
            ' row.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            xtotal = xtotal + 1
            xRow = xRow + 1
            Rs.MoveNext()
        Loop
        ' State 1 means open. The recordset is released before the totals, which need only the
        ' counters.
        If IsNothing(Rs) = False Then
            If Rs.State = 1 Then Rs.Close()
            Rs = Nothing
        End If
        ' Trace for group X with two products and Y with one. Header X goes on row 2, X's products
        ' on rows 3 and 4, TOTAL : 2 on row 5, header Y on row 6 and Y's product on row 7. Y gets
        ' no TOTAL row, GTot reaches 3, row 8 stays blank and G TOTAL goes on row 9.
        If xtotal > 1 Then
            myform.MSHFlexGrid1.SET_TextMatrix(xRow, 1, "TOTAL : " & Val(xtotal))
            myform.MSHFlexGrid1.Row = xRow
            myform.MSHFlexGrid1.col = 1
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            xRow = xRow + 1
        End If

        GTot = GTot + xtotal
        xtotal = 0

        ' Skipping a row leaves a blank line before the grand total. With no records, the G TOTAL
        ' line shows 0 on row 3.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        xRow = xRow + 1

        myform.MSHFlexGrid1.SET_TextMatrix(xRow, 1, "G TOTAL : ")
        myform.MSHFlexGrid1.Row = xRow
        myform.MSHFlexGrid1.col = 1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        ' The total count sits in column 2 beside the label, and both cells are painted yellow.
        myform.MSHFlexGrid1.SET_TextMatrix(xRow, 2, Val(GTot))

        myform.MSHFlexGrid1.Row = xRow
        myform.MSHFlexGrid1.col = 2
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow


        ' Counting back from the 16 columns, these calls left-align columns 9 through 15 for both
        ' data and header cells.
        myform.MSHFlexGrid1.SET_ColAlignment(myform.MSHFlexGrid1.GET_Cols - 7, 1)
        myform.MSHFlexGrid1.SET_ColAlignmentFixed(myform.MSHFlexGrid1.GET_Cols - 7, 1)
        myform.MSHFlexGrid1.SET_ColAlignment(myform.MSHFlexGrid1.GET_Cols - 6, 1)
        myform.MSHFlexGrid1.SET_ColAlignmentFixed(myform.MSHFlexGrid1.GET_Cols - 6, 1)
        myform.MSHFlexGrid1.SET_ColAlignment(myform.MSHFlexGrid1.GET_Cols - 5, 1)
        myform.MSHFlexGrid1.SET_ColAlignmentFixed(myform.MSHFlexGrid1.GET_Cols - 5, 1)
        myform.MSHFlexGrid1.SET_ColAlignment(myform.MSHFlexGrid1.GET_Cols - 4, 1)
        myform.MSHFlexGrid1.SET_ColAlignmentFixed(myform.MSHFlexGrid1.GET_Cols - 4, 1)
        myform.MSHFlexGrid1.SET_ColAlignment(myform.MSHFlexGrid1.GET_Cols - 3, 1)
        myform.MSHFlexGrid1.SET_ColAlignmentFixed(myform.MSHFlexGrid1.GET_Cols - 3, 1)
        myform.MSHFlexGrid1.SET_ColAlignment(myform.MSHFlexGrid1.GET_Cols - 2, 1)
        myform.MSHFlexGrid1.SET_ColAlignmentFixed(myform.MSHFlexGrid1.GET_Cols - 2, 1)
        myform.MSHFlexGrid1.SET_ColAlignment(myform.MSHFlexGrid1.GET_Cols - 1, 1)
        myform.MSHFlexGrid1.SET_ColAlignmentFixed(myform.MSHFlexGrid1.GET_Cols - 1, 1)

        ' Closes the progress window opened by the first record. If the query returned nothing,
        ' MyP is still 0 and no window was opened here.
        Call pmsCloseProcess(MyP)

        ' Records the window title and up to 200 characters of the heading for the login operator.
        WriteUserlog(myform.Text, Mid$(myform.Label3.Text, 1, 200), constring, LoginOperator)

        cn.Close()
        Rs = Nothing
        System.GC.Collect()
    End Sub
End Class
