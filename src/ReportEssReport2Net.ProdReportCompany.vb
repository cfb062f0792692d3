Imports ADODB
Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Builds a product listing grid on myform for the companies in cc, with each company's
    ''' products under a company header row. cc is placed directly into the SQL IN list, so it must
    ''' already be comma-separated company codes in SQL syntax. p_Dt1, p_Dt2, RptMenuPath and
    ''' RptLegend are not read. cdt1 and cdt2 appear only in titles.
    ''' </summary>
    Sub ProdReportCompany(ByVal myform As Object, ByVal constring As String, p_Dt1 As String, p_Dt2 As String, cdt1 As Date, cdt2 As Date, cc As Object, LoginOperator As String, RptMenuPath As String, RptLegend As Object, letterformat As String)
        ' With this handler, any statement that raises an error is skipped and the next line runs.
        ' A failing field read or grid call leaves that cell empty, and the report carries on.
        On Error Resume Next

        Dim pms As New clsPmsErrorLog

        Dim cnReport As New ADODB.Connection
        cnReport.Open(constring)
        Dim pms_Sql1 As String
        Dim rdReport As New ADODB.Recordset
        Dim ItemCnt As Long, Status As String, errProcessCtrl As Integer
        Dim RecordCnt As Integer, ColCnt As Integer
        Dim slinebar As Integer, ColTitle(20) As String

        Dim OldCompany As String
        Dim chkcompany As String
        ' letterformat is a String compared with 0. "0" shows the form, and other numeric text
        ' hides it. The grid is filled either way.
        If letterformat = 0 Then
            myform.Show()

        Else
            myform.Hide()
        End If

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.text = "|| Product Report By Company Wise Listing ||"
        ' The date range appears only in this heading and in the progress title. The query below
        ' has no date condition.
        myform.Label3.text = "List Of The Product By Company Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        ' Rows are sorted by company name, then group, then product name. The company-break test
        ' in the loop depends on this, because each company's products must arrive together. The
        ' left joins keep products that have no matching unit or company row.
        pms_Sql1 = "select product.*,unit.unitname as unitname ,party.pname as companyname from " + _
        " (product left join unit on unit.unitno=product.unit) left join party on party.pcode=product.company " + _
        " where company in (" + cc + ") order by party.pname,groupname,product.pname,party.pname"
        rdReport = Nothing
        rdReport = New ADODB.Recordset
        ' A static cursor supports RecordCount and AbsolutePosition, and the progress logic below
        ' keys on AbsolutePosition.
        rdReport.Open(pms_Sql1, cnReport, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ' ColTitle is filled from index 1, so after the sixteenth title ColCnt is 16. That becomes
        ' the grid's column count, and title k lands in grid column k - 1.
        ColCnt = 1
        ColTitle(ColCnt) = "NO"
        ColCnt = ColCnt + 1
        ColTitle(ColCnt) = "COMPANY / PRODUCT"
        ColCnt = ColCnt + 1
        ColTitle(ColCnt) = "PACKING"
        ColCnt = ColCnt + 1
        ColTitle(ColCnt) = "PACK"
        ColCnt = ColCnt + 1
        ColTitle(ColCnt) = "GROUP"
        ColCnt = ColCnt + 1
        ColTitle(ColCnt) = "PURCHASERATE"
        ColCnt = ColCnt + 1
        ColTitle(ColCnt) = "SALERATE"
        ColCnt = ColCnt + 1
        ColTitle(ColCnt) = "MRP"
        ColCnt = ColCnt + 1
        ColTitle(ColCnt) = "PCODE"
        ColCnt = ColCnt + 1
        ColTitle(ColCnt) = "HSN"
        ColCnt = ColCnt + 1
        ColTitle(ColCnt) = "PRODUCT TYPE"
        ColCnt = ColCnt + 1
        ColTitle(ColCnt) = "PRODUCT CATEGORY"
        ColCnt = ColCnt + 1
        ColTitle(ColCnt) = "PURTAXRETAIL"
        ColCnt = ColCnt + 1
        ColTitle(ColCnt) = "SALETAXRETAIL"
        ColCnt = ColCnt + 1
        ColTitle(ColCnt) = "ITC ELIGIBLE"
        ColCnt = ColCnt + 1
        ColTitle(ColCnt) = "DEEMEDEXPORT"
        ' Row 0 is the fixed header and row 1 stays blank, so data starts at row 2. Every row
        ' written adds one more grid row, which keeps spare rows below the last write.
        myform.MSHFlexGrid1.Rows = 4
        myform.MSHFlexGrid1.fixedRows = 1
        myform.MSHFlexGrid1.set_Cols(ColCnt)
        For slinebar = 1 To ColCnt
            myform.MSHFlexGrid1.set_TextMatrix(0, slinebar - 1, ColTitle(slinebar))
        Next
        ' MSHFlexGrid column widths are in twips.
        myform.MSHFlexGrid1.set_ColWidth(0, 800)
        myform.MSHFlexGrid1.set_ColWidth(1, 2500)
        myform.MSHFlexGrid1.set_ColWidth(2, 1000)
        myform.MSHFlexGrid1.set_ColWidth(3, 1300)
        myform.MSHFlexGrid1.set_ColWidth(4, 1800)
        myform.MSHFlexGrid1.set_ColWidth(5, 1600)
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)
        myform.MSHFlexGrid1.set_ColWidth(7, 1200)
        myform.MSHFlexGrid1.set_ColWidth(8, 1200)
        myform.MSHFlexGrid1.set_ColWidth(9, 1100)
        myform.MSHFlexGrid1.set_ColWidth(10, 1600)
        myform.MSHFlexGrid1.set_ColWidth(11, 1800)
        myform.MSHFlexGrid1.set_ColWidth(12, 1500)
        myform.MSHFlexGrid1.set_ColWidth(13, 1600)
        myform.MSHFlexGrid1.set_ColWidth(14, 1700)
        myform.MSHFlexGrid1.set_ColWidth(15, 1700)
        ' Alignment 1 is left and 7 is right. Columns 0 to 4 and 8 are left-aligned, and the rate
        ' and MRP columns 5 to 7 are right-aligned, for both data and header cells.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(3, 1)
        myform.MSHFlexGrid1.set_ColAlignment(4, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(4, 1)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(5, 7)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(6, 7)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(7, 7)
        myform.MSHFlexGrid1.set_ColAlignment(8, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(8, 1)

        ' From here on, ColCnt holds the next grid row to write, not a column count.
        ColCnt = 2

        If rdReport.RecordCount > 0 Then
            rdReport.MoveFirst()
        End If

        ' ColBal counts the products under the current company. SubColBal adds up those counts for
        ' the grand total.
        Dim ColBal As Integer
        Dim SubColBal As Integer
        ColBal = 0
        SubColBal = 0

        Do While Not rdReport.EOF
            chkcompany = (rdReport!companyname)
            ' OldCompany starts as Nothing, which VB compares equal to an empty string. So the
            ' first record opens a company block unless its company name is empty.
            If chkcompany <> OldCompany Then
                ' The previous company gets a bold TOTAL row only if it held two or more products.
                ' A one-product company gets no TOTAL row, but its count still goes into
                ' SubColBal.
                If ColBal > 1 Then
                    myform.MSHFlexGrid1.set_TextMatrix(ColCnt, 1, "TOTAL : " & Val(ColBal))
                    myform.MSHFlexGrid1.Row = ColCnt
                    myform.MSHFlexGrid1.col = 1
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    ColCnt = ColCnt + 1
                End If
                SubColBal = SubColBal + ColBal
                ColBal = 0

                ' The company name goes in column 1 of its own row with a yellow background. Row
                ' and col are set first because CellBackColor paints the current cell.
                myform.MSHFlexGrid1.set_TextMatrix(ColCnt, 1, rdReport!companyname)
                myform.MSHFlexGrid1.Row = ColCnt
                myform.MSHFlexGrid1.col = 1
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                ColCnt = ColCnt + 1
            End If
            OldCompany = rdReport!companyname
            ' AbsolutePosition is 1-based, so record 1 opens the progress window and every later
            ' record polls it. A True status closes everything and exits, leaving a partial grid
            ' with no totals and no user-log entry.
            RecordCnt = rdReport.AbsolutePosition
            ItemCnt = RecordCnt
            Dim psgtitle As String
            psgtitle = "Product Listing Company wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            If Val(ItemCnt) = 1 Then
                errProcessCtrl = pmsSetProcess("Please Wait !!! Preparing Report.....", psgtitle)
            ElseIf pmsProcessStatus(errProcessCtrl, "") Then
                Call pmsCloseProcess(errProcessCtrl)
                rdReport.Close()
                cnReport.Close()
                Exit Sub
            End If
            Status = "Gathering Information....."
            myform.MSHFlexGrid1.set_TextMatrix(ColCnt, 0, rdReport!pno1)
            myform.MSHFlexGrid1.set_TextMatrix(ColCnt, 1, rdReport!pname)
            ' Str puts a leading space before positive numbers, and the trims remove it. So pack1
            ' 10 and pack2 15 give "10 * 15".
            myform.MSHFlexGrid1.set_TextMatrix(ColCnt, 2, LTrim(RTrim(Str(rdReport!pack1))) & " * " & LTrim(RTrim(Str(rdReport!pack2))))
            myform.MSHFlexGrid1.set_TextMatrix(ColCnt, 3, rdReport!unitname)
            myform.MSHFlexGrid1.set_TextMatrix(ColCnt, 4, rdReport!groupname)
            ' Purchase and sale rates go through DecimalUpto24Num. MRP is formatted to two
            ' decimals, so 12.5 shows as "12.50".
            myform.MSHFlexGrid1.set_TextMatrix(ColCnt, 5, DecimalUpto24Num(rdReport!purchaserate))
            myform.MSHFlexGrid1.set_TextMatrix(ColCnt, 6, DecimalUpto24Num(rdReport!salerate))
            myform.MSHFlexGrid1.set_TextMatrix(ColCnt, 7, Format(rdReport!mrp, "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(ColCnt, 8, rdReport!pno)
            ' G shows Goods and S shows Service, in either case. A null or any other type leaves
            ' column 10 blank.
            If Not IsDBNull(rdReport!producttype) Then
                If UCase(rdReport!producttype) = "G" Then
                    myform.MSHFlexGrid1.set_TextMatrix(ColCnt, 10, "Goods")
                ElseIf UCase(rdReport!producttype) = "S" Then
                    myform.MSHFlexGrid1.set_TextMatrix(ColCnt, 10, "Service")
                End If
            End If
            If Not IsDBNull(rdReport!PURTAXRETAIL) Then
                myform.MSHFlexGrid1.set_TextMatrix(ColCnt, 12, rdReport!PURTAXRETAIL)
            End If
            If Not IsDBNull(rdReport!SaleTaxRetail) Then
                myform.MSHFlexGrid1.set_TextMatrix(ColCnt, 13, rdReport!SaleTaxRetail)
            End If

            ' Codes 0 and 1 both show Gst Applicable, and 2 to 5 show Nil Rated, Exempted, Non Gst
            ' and Zero Rated. Val returns 0 for non-numeric text, so such text also shows Gst
            ' Applicable. Other numbers leave column 11 blank.
            If Val(rdReport!gstProdCategory) = 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(ColCnt, 11, "Gst Applicable")
            ElseIf Val(rdReport!gstProdCategory) = 1 Then
                myform.MSHFlexGrid1.set_TextMatrix(ColCnt, 11, "Gst Applicable")
            ElseIf Val(rdReport!gstProdCategory) = 2 Then
                myform.MSHFlexGrid1.set_TextMatrix(ColCnt, 11, "Nil Rated")
            ElseIf Val(rdReport!gstProdCategory) = 3 Then
                myform.MSHFlexGrid1.set_TextMatrix(ColCnt, 11, "Exempted")
            ElseIf Val(rdReport!gstProdCategory) = 4 Then
                myform.MSHFlexGrid1.set_TextMatrix(ColCnt, 11, "Non Gst")
            ElseIf Val(rdReport!gstProdCategory) = 5 Then
                myform.MSHFlexGrid1.set_TextMatrix(ColCnt, 11, "Zero Rated")
            End If

            ' DEEMEDEXPORT uses 0 for False and 1 for True, but ITC below uses 1 for True and 2
            ' for False. Any other value leaves the cell blank.
            If Val(rdReport!DEEMEDEXPORT) = 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(ColCnt, 15, "False")
            ElseIf Val(rdReport!DEEMEDEXPORT) = 1 Then
                myform.MSHFlexGrid1.set_TextMatrix(ColCnt, 15, "True")
            End If
            If Val(rdReport!ITC) = 1 Then
                myform.MSHFlexGrid1.set_TextMatrix(ColCnt, 14, "True")
            ElseIf Val(rdReport!ITC) = 2 Then
                myform.MSHFlexGrid1.set_TextMatrix(ColCnt, 14, "False")
            End If
            ' Column 9, headed HSN, is filled from PRODPACK.
            myform.MSHFlexGrid1.set_TextMatrix(ColCnt, 9, rdReport!PRODPACK)
            ' Each product adds a grid row, counts toward its company total and moves ColCnt down
            ' one row.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            ColBal = ColBal + 1
            ColCnt = ColCnt + 1

            rdReport.MoveNext()
        Loop

        ' State 1 means the recordset is open. It is released before the final totals, which use
        ' only the counters.
        If Not IsNothing(rdReport) Then
            If rdReport.State = 1 Then
                rdReport.Close()
            End If
            rdReport = Nothing
        End If
        ' Trace for company A with three products and B with one. Header A goes on row 2, A's
        ' products on rows 3 to 5, TOTAL : 3 on row 6, header B on row 7 and B's product on row 8.
        ' B gets no TOTAL row, SubColBal becomes 4, row 9 stays blank and G TOTAL goes on row 10.
        If ColBal > 1 Then
            myform.MSHFlexGrid1.set_TextMatrix(ColCnt, 1, "TOTAL : " & Val(ColBal))
            myform.MSHFlexGrid1.Row = ColCnt
            myform.MSHFlexGrid1.col = 1
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            ColCnt = ColCnt + 1
        End If
        SubColBal = SubColBal + ColBal

        ColBal = 0
        ' Advancing here leaves one blank row before the grand total line. With no records, G
        ' TOTAL lands on row 3 with 0.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        ColCnt = ColCnt + 1
        myform.MSHFlexGrid1.set_TextMatrix(ColCnt, 1, "G TOTAL : ")
        myform.MSHFlexGrid1.Row = ColCnt
        myform.MSHFlexGrid1.col = 1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        ' The grand total count goes in column 2 beside the label, and both cells are painted
        ' yellow.
        myform.MSHFlexGrid1.set_TextMatrix(ColCnt, 2, Val(SubColBal))
        myform.MSHFlexGrid1.Row = ColCnt
        myform.MSHFlexGrid1.col = 2
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        ' With 16 columns, these offsets reach columns 9 to 15 and left-align HSN through
        ' DEEMEDEXPORT for data and header cells.
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.GET_Cols - 7, 1)
        myform.MSHFlexGrid1.SET_ColAlignmentFixed(myform.MSHFlexGrid1.GET_Cols - 7, 1)
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.GET_Cols - 6, 1)
        myform.MSHFlexGrid1.SET_ColAlignmentFixed(myform.MSHFlexGrid1.GET_Cols - 6, 1)
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.GET_Cols - 5, 1)
        myform.MSHFlexGrid1.SET_ColAlignmentFixed(myform.MSHFlexGrid1.GET_Cols - 5, 1)
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.GET_Cols - 4, 1)
        myform.MSHFlexGrid1.SET_ColAlignmentFixed(myform.MSHFlexGrid1.GET_Cols - 4, 1)
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.GET_Cols - 3, 1)
        myform.MSHFlexGrid1.SET_ColAlignmentFixed(myform.MSHFlexGrid1.GET_Cols - 3, 1)
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.GET_Cols - 2, 1)
        myform.MSHFlexGrid1.SET_ColAlignmentFixed(myform.MSHFlexGrid1.GET_Cols - 2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.GET_Cols - 1, 1)
        myform.MSHFlexGrid1.SET_ColAlignmentFixed(myform.MSHFlexGrid1.GET_Cols - 1, 1)
        ' Closes the progress window that the first record opened. With an empty recordset, no
        ' window was opened here.
        Call pmsCloseProcess(errProcessCtrl)

        ' Logs the window title and at most 200 characters of the heading for the login operator.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        cnReport.Close()
        rdReport = Nothing
        GC.Collect()
    End Sub


End Class
