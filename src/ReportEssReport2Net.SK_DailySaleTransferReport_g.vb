' Builds a daily sale and/or transfer-out report into a grid on a late-bound form, reading the
' database through ADO with Jet/Access SQL syntax (# date literals, Format inside queries). It
' first lists the product groups found in the date range. Each group gets a quantity and amount
' column pair, placed after four fixed invoice columns and before seven summary columns. It then
' walks the range one day at a time, writing a date heading, one row per invoice with per-group
' figures from separate sum queries, and a day total row when the day has two or more invoices.
' Day sums and whole-range sums are kept side by side, so a grand total row can follow when more
' than one day had invoices.
Partial Public Class ReportEssReport2Net



    ''' <summary>
    ''' Fills myform.MSHFlexGrid1 for the inclusive day range cdt1 to cdt2. P_RTYPE 1 reads Sale, 2
    ''' reads Transferout and 3 merges both, and constring opens the ADO connection. letterformat 0
    ''' shows the form afterwards and any other value hides it. myform is late bound, so at run time
    ''' it must expose Label3, MSHFlexGrid1, Text, Show and Hide.
    ''' </summary>
    Public Sub SK_DailySaleTransferReport_g(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Integer, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' From here on any failing statement is skipped and the next one runs, so a bad query or
        ' missing field does not stop the report; the code simply continues with whatever cells,
        ' totals or recordset state were left behind.
        On Error Resume Next
        Dim cn As New ADODB.Connection
        ' This one connection serves every recordset below and is closed only at the end of the
        ' method, when its State is 1 (open).
        cn.Open(constring)
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        ' The heading shows two-digit years, while the SQL below builds four-digit ones; the two
        ' formats are independent of each other.
        myform.Label3.Text = "Daily Sale/Transferout Report From " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Text = "Daily Sale/Transferout Report"
        Dim FP As Integer
        Dim S As Object
        Dim SK_MSH1_Col As Integer
        Dim SK_GroupCount As Integer
        Dim PrcID As Integer
        Dim SQL, SQL1 As String
        Dim Rowval, Colval As Integer
        ' rs is reused for several jobs: the group list first, then the Parameter row, then every
        ' per-group sum query. rs1 holds each day's invoice list.
        Dim rs, rs1, rs2, rs3 As New ADODB.Recordset
        rs = New ADODB.Recordset
        rs1 = New ADODB.Recordset
        rs2 = New ADODB.Recordset
        ' P_RTYPE picks the source tables; any value other than 1, 2 or 3 leaves SQL and SQL1
        ' unset. The MM\/dd\/yyyy pattern escapes the slashes so they stay literal in any culture,
        ' giving the month-first form that Jet/Access #...# date literals read.
        If P_RTYPE = 1 Then
            SQL = "Select Distinct Product.Groupname As PGroup From Sale , Saledetail,Product Where Sale.Invno = Saledetail.Invno And Saledetail.Pno1 = Product.Pno1 And Sale.Invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# And #" & Format(cdt2, "MM\/dd\/yyyy") & "# Order By Product.Groupname"
        ElseIf P_RTYPE = 2 Then
            SQL = "Select Distinct Product.Groupname As PGroup From Transferout , Transferoutdetail,Product Where Transferout.Invno = Transferoutdetail.Invno And Transferoutdetail.Pno1 = Product.Pno1 And Transferout.Invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# And #" & Format(cdt2, "MM\/dd\/yyyy") & "# Order By Product.Groupname"
        ElseIf P_RTYPE = 3 Then
            ' Union drops duplicates, so a group found in both Sale and Transferout appears once,
            ' and Order By names the PGroup alias so the merged list is sorted as a whole.
            SQL = "Select Distinct Product.Groupname As PGroup From Sale , Saledetail,Product Where Sale.Invno = Saledetail.Invno And Saledetail.Pno1 = Product.Pno1 And Sale.Invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# And #" & Format(cdt2, "MM\/dd\/yyyy") & "# Union Select Distinct Product.Groupname As PGroup From Transferout , Transferoutdetail,Product Where Transferout.Invno = Transferoutdetail.Invno And Transferoutdetail.Pno1 = Product.Pno1 And Transferout.Invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# And #" & Format(cdt2, "MM\/dd\/yyyy") & "# Order By PGroup"
        End If
        ' The grid starts with a header row and one empty row. Columns 0 to 3 are the fixed
        ' invoice columns, and every later column is appended after them.
        myform.MSHFlexGrid1.Clear()
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.set_Cols(4)
        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "INV NO")
        myform.MSHFlexGrid1.set_ColWidth(0, 2000)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

        myform.MSHFlexGrid1.set_TextMatrix(0, 1, "PARTY NAME")
        myform.MSHFlexGrid1.set_ColWidth(1, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)

        myform.MSHFlexGrid1.set_TextMatrix(0, 2, "CITY")
        myform.MSHFlexGrid1.set_ColWidth(2, 2000)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)

        myform.MSHFlexGrid1.set_TextMatrix(0, 3, "INV TYPE")
        myform.MSHFlexGrid1.set_ColWidth(3, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 1)

        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        If rs.State = 1 Then rs.Close()
        ' A static cursor makes RecordCount give the real number of groups, and that count sizes
        ' the arrays below.
        rs.Open(SQL, cn, ADODB.CursorTypeEnum.adOpenStatic)
        SK_GroupCount = rs.RecordCount
        ' With no groups the count is raised to 1 so each array gets one element and the For loops
        ' over them still run once, on an empty group entry.
        If SK_GroupCount = 0 Then SK_GroupCount = 1
        ' All five arrays share the group index S. GroupArr holds names in query order, which is
        ' also the left-to-right order of the group column pairs.
        Dim SK_Product_GroupArr(SK_GroupCount - 1) As Object
        Dim SK_Product_QtyArr(SK_GroupCount - 1) As Object
        Dim SK_Product_ValArr(SK_GroupCount - 1) As Object
        Dim SK_Product_FreeArr(SK_GroupCount - 1) As Object
        Dim SK_Product_DisArr(SK_GroupCount - 1) As Object
        Dim PMSProductGroupD As String
        FP = 0
        Do While Not rs.EOF
            SK_Product_GroupArr(FP) = rs.Fields("Pgroup").Value.ToString
            PMSProductGroupD = rs.Fields("Pgroup").Value
            ' get_Cols returns the current column count, which is the index of the column about to
            ' be added, so growing by one and writing at that index appends. Each group adds a (Q)
            ' column then an AMT column, putting group S at columns 4 + 2*S and 5 + 2*S.
            SK_MSH1_Col = myform.MSHFlexGrid1.get_Cols()
            myform.MSHFlexGrid1.set_Cols(SK_MSH1_Col + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, SK_MSH1_Col, PMSProductGroupD & "(Q)")
            myform.MSHFlexGrid1.set_ColWidth(SK_MSH1_Col, 1500)
            ' Number columns use alignment 7 and text columns use 1; headers are set with
            ' ColAlignmentFixed separately from the cells below.
            myform.MSHFlexGrid1.set_ColAlignment(SK_MSH1_Col, 7) ' Right Justify
            myform.MSHFlexGrid1.set_ColAlignmentFixed(SK_MSH1_Col, 1)

            SK_MSH1_Col = myform.MSHFlexGrid1.get_Cols()
            myform.MSHFlexGrid1.set_Cols(SK_MSH1_Col + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, SK_MSH1_Col, "AMT")
            myform.MSHFlexGrid1.set_ColWidth(SK_MSH1_Col, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(SK_MSH1_Col, 7) ' Right Justify
            myform.MSHFlexGrid1.set_ColAlignmentFixed(SK_MSH1_Col, 1)
            FP = FP + 1
            rs.MoveNext()
        Loop
        rs.Close()

        ' The seven summary columns follow the group pairs. With 3 groups, the group columns are 4
        ' to 9, TOTAL(Q) is 10, AMT 11, CASH DIS 12, OTHER ADJ 13, ROUNDED-OFF 14, GROSS 15 and
        ' REMARKS 16. These match the Colval offsets 0 to 6 used when rows are filled.
        SK_MSH1_Col = myform.MSHFlexGrid1.get_Cols()
        myform.MSHFlexGrid1.set_Cols(SK_MSH1_Col + 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, SK_MSH1_Col, "TOTAL(Q)")
        myform.MSHFlexGrid1.set_ColWidth(SK_MSH1_Col, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(SK_MSH1_Col, 7) ' Right Justify
        myform.MSHFlexGrid1.set_ColAlignmentFixed(SK_MSH1_Col, 1)

        SK_MSH1_Col = myform.MSHFlexGrid1.get_Cols()
        myform.MSHFlexGrid1.set_Cols(SK_MSH1_Col + 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, SK_MSH1_Col, "AMT")
        myform.MSHFlexGrid1.set_ColWidth(SK_MSH1_Col, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(SK_MSH1_Col, 7) ' Right Justify
        myform.MSHFlexGrid1.set_ColAlignmentFixed(SK_MSH1_Col, 1)

        SK_MSH1_Col = myform.MSHFlexGrid1.get_Cols()
        myform.MSHFlexGrid1.set_Cols(SK_MSH1_Col + 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, SK_MSH1_Col, "CASH DIS")
        myform.MSHFlexGrid1.set_ColWidth(SK_MSH1_Col, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(SK_MSH1_Col, 7) ' Right Justify
        myform.MSHFlexGrid1.set_ColAlignmentFixed(SK_MSH1_Col, 1)

        SK_MSH1_Col = myform.MSHFlexGrid1.get_Cols()
        myform.MSHFlexGrid1.set_Cols(SK_MSH1_Col + 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, SK_MSH1_Col, "OTHER ADJ")
        myform.MSHFlexGrid1.set_ColWidth(SK_MSH1_Col, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(SK_MSH1_Col, 7) ' Right Justify
        myform.MSHFlexGrid1.set_ColAlignmentFixed(SK_MSH1_Col, 1)

        SK_MSH1_Col = myform.MSHFlexGrid1.get_Cols()
        myform.MSHFlexGrid1.set_Cols(SK_MSH1_Col + 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, SK_MSH1_Col, "ROUNDED-OFF")
        myform.MSHFlexGrid1.set_ColWidth(SK_MSH1_Col, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(SK_MSH1_Col, 7) ' Right Justify
        myform.MSHFlexGrid1.set_ColAlignmentFixed(SK_MSH1_Col, 1)

        SK_MSH1_Col = myform.MSHFlexGrid1.get_Cols()
        myform.MSHFlexGrid1.set_Cols(SK_MSH1_Col + 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, SK_MSH1_Col, "GROSS")
        myform.MSHFlexGrid1.set_ColWidth(SK_MSH1_Col, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(SK_MSH1_Col, 7) ' Right Justify
        myform.MSHFlexGrid1.set_ColAlignmentFixed(SK_MSH1_Col, 1)

        SK_MSH1_Col = myform.MSHFlexGrid1.get_Cols()
        myform.MSHFlexGrid1.set_Cols(SK_MSH1_Col + 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, SK_MSH1_Col, "REMARKS")
        myform.MSHFlexGrid1.set_ColWidth(SK_MSH1_Col, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(SK_MSH1_Col, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(SK_MSH1_Col, 1)
        Dim SK_Product_Qty As Double
        Dim SK_Product_Rate As Double
        Dim SK_Product_Free As Double
        Dim SK_Product_Dis As Double
        Dim SK_Product_Dis2 As Double
        Dim SK_Product_Val As Double
        Dim SK_Product_Free1, SK_Product_Val1, SK_Product_Dis1 As Double
        Dim SK_Amt, SK_Amt1, SK_Amt2 As Double
        Dim SK_Total_Q, SK_Total_Val As Double
        Dim SK_Invno As String
        Dim SK_Type As String

        ' Plain names hold the current day's sums and are cleared at the start of each day. Names
        ' ending in 2 are never cleared and feed the grand total row.
        Dim SK_CSD, SK_CSD2, SK_ADJ, SK_ADJ2, SK_ROUNDEDOFF, SK_ROUNDEDOFF2 As Double
        Dim SK_GROSS, SK_GROSS2 As Double
        Dim InvoiceNo, InvoiceNo1 As String
        Dim FromDate, ToDate As String
        Dim PMSProcessMsg, PMSProcessInfo As String
        Dim P As Integer
        Dim PMSProgressValue As Long
        Dim PPrt As Integer
        Dim S3 As Integer
        Dim SK_MSH1_Rows As Integer
        Dim SK_RecCount As Integer

        If rs.State = 1 Then rs.Close()
        ' Only the current record of Parameter, the first one after Open, is read for the two
        ' invoice number prefixes.
        rs.Open("Select * From Parameter", cn, ADODB.CursorTypeEnum.adOpenStatic)
        If rs.Fields("SaleReportWord").Value.ToString <> "" Then
            ' The prefix becomes a quoted SQL literal with its embedded quotes doubled and a dash
            ' added, so a word S turns Sale number 12 into S-12 in Invno1. An empty word gives the
            ' literal '' and leaves the bare number.
            InvoiceNo = "'" & Replace(rs.Fields("SaleReportWord").Value, "'", "''") & "-'"
        Else
            InvoiceNo = "''"
        End If
        If rs.Fields("ToutReportWord").Value.ToString <> "" Then
            InvoiceNo1 = "'" & Replace(rs.Fields("ToutReportWord").Value, "'", "''") & "-'"
        Else
            InvoiceNo1 = "''"
        End If
        rs.Close()

        ' FromDate is a dd/MM/yyyy string that serves as the loop counter and also matches the
        ' Format(invdate,'dd/MM/yyyy') text in the day query. CDate reads it back by the current
        ' culture, so the loop relies on a culture that parses the day first.
        FromDate = Format(cdt1, "dd/MM/yyyy")
        ToDate = Format(cdt2, "dd/MM/yyyy")
        ' Runs once per calendar day including both ends, so a three-day range makes three passes
        ' whether or not a day has invoices.
        Do Until CDate(FromDate) > CDate(ToDate)
            ' S3 flags whether this day's date heading row has been written, and the totals and
            ' row count restart for each day.
            S3 = 0
            SK_Total_Q = 0
            SK_Total_Val = 0
            SK_MSH1_Rows = 0
            ' Only the day arrays are cleared here. SK_Product_ValArr and SK_Product_DisArr keep
            ' building over all days for the grand total.
            For S = LBound(SK_Product_GroupArr) To UBound(SK_Product_GroupArr)
                SK_Product_QtyArr(S) = 0
                SK_Product_FreeArr(S) = 0
            Next
            SK_CSD = 0 : SK_ADJ = 0 : SK_ROUNDEDOFF = 0 : SK_GROSS = 0

            If P_RTYPE = 1 Then
                ' Lists this day's invoices with party name and city and the header-level
                ' discount, adjustment, rounding, gross and remarks. Party is joined with INNER
                ' JOIN, so an invoice whose Pcode has no Party row is left out.
                SQL1 = "Select " & InvoiceNo & " + Sale.Invno As Invno1,Sale.Invno As Invno,Sale.Type As Type,Sale.InvoiceType As InvType, Party.Pname As Party ,Party.City As City, Sale.Cashdiscount As CSDisc , Sale.Otheradj As Adj , " & _
                        "Sale.Roundedoff As Rounded,Sale.Gross As Gross,Sale.Remarks As Remarks From Sale INNER JOIN Party On Sale.Pcode = Party.Pcode " & _
                        "Where Format(Sale.invdate,'dd/MM/yyyy') = '" & FromDate & "' Order By Sale.Invdate,Len(Sale.Invno),Sale.Invno"
            ElseIf P_RTYPE = 2 Then
                SQL1 = "Select " & InvoiceNo1 & " + Transferout.Invno As Invno1,Transferout.Invno As Invno ,Transferout.Type As Type,Transferout.InvoiceType As InvType, Party.Pname As Party ,Party.City As City,Transferout.Cashdiscount As CSDisc , Transferout.Otheradj As Adj , " & _
                        "Transferout.Roundedoff As Rounded,Transferout.Gross As Gross,Transferout.Remarks As Remarks From Transferout INNER JOIN Party On Transferout.Pcode = Party.Pcode " & _
                        "Where Format(Transferout.invdate,'dd/MM/yyyy') = '" & FromDate & "' Order By Transferout.Invdate,Len(Transferout.Invno),Transferout.Invno"
            ElseIf P_RTYPE = 3 Then
                ' LInv lets the merged rows be ordered by number length before the text. This puts
                ' 9 before 10, which plain text order would not do. Src keeps a sale row and a
                ' transfer row apart even when every other field matches.
                SQL1 = "Select " & InvoiceNo & " + Sale.Invno As Invno1,Sale.Invno As Invno,Len(Sale.Invno) As LInv,Sale.Type As Type,Sale.InvoiceType As InvType,1 As Src, Party.Pname As Party,Party.City As City,Sale.Cashdiscount As CSDisc , Sale.Otheradj As Adj , " & _
                        "Sale.Roundedoff As Rounded,Sale.Gross As Gross,Sale.Remarks As Remarks From Sale INNER JOIN Party On Sale.Pcode = Party.Pcode " & _
                        "Where Format(Sale.invdate,'dd/MM/yyyy') = '" & FromDate & "' " & _
                        "Union Select " & InvoiceNo1 & " + Transferout.Invno As Invno1,Transferout.Invno As Invno,Len(Transferout.Invno) As LInv,Transferout.Type As Type,Transferout.InvoiceType As InvType,2 As Src, Party.Pname As Party,Party.City As City,Transferout.Cashdiscount As CSDisc , Transferout.Otheradj As Adj , " & _
                        "Transferout.Roundedoff As Rounded,Transferout.Gross As Gross,Transferout.Remarks As Remarks From Transferout INNER JOIN Party On Transferout.Pcode = Party.Pcode " & _
                        "Where Format(Transferout.invdate,'dd/MM/yyyy') = '" & FromDate & "'" & _
                        "Order By Type,Linv,Invno"
            End If
            If rs1.State = 1 Then rs1.Close()
            ' A static cursor is needed so that RecordCount and AbsolutePosition below return real
            ' values.
            rs1.Open(SQL1, cn, ADODB.CursorTypeEnum.adOpenStatic)
            SK_RecCount = rs1.RecordCount

            ' Days without invoices add no rows at all, not even the date heading or the blank
            ' separator.
            If SK_RecCount > 0 Then
                ' PPrt counts the days that had invoices; the grand total row needs more than one.
                PPrt = Val(PPrt) + 1
                Do While Not rs1.EOF
                    ' AbsolutePosition is 1 at the day's first invoice, which starts a new
                    ' progress process and keeps its id in PrcID. Each later invoice asks
                    ' pmsProcessStatus with that id, and a True answer ends the method at once,
                    ' before the remaining days and totals are written.
                    P = rs1.AbsolutePosition : PMSProgressValue = P
                    PMSProcessMsg = "Daily Sale/Transferout Report " & cdt1 & " To " & cdt2
                    If Val(PMSProgressValue) = 1 Then
                        PrcID = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", PMSProcessMsg)
                    Else
                        If SK_ModGlobal.pmsProcessStatus(PrcID, "") Then Exit Sub
                    End If
                    PMSProcessInfo = "Gathering Information....."
                    ' pmsCloseProcess is called with PrcID for each invoice and once more at the
                    ' end of the method.
                    SK_ModGlobal.pmsCloseProcess(PrcID)

                    ' The date heading goes above the day's first invoice row, and setting S3 to 5
                    ' only marks it as done. CellBackColor acts on the current cell, so Row and
                    ' Col are set first to color just column 0 yellow.
                    If S3 = 0 Then
                        Rowval = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = Rowval + 1
                        myform.MSHFlexGrid1.set_TextMatrix(Rowval, 0, "DATE: " & Format(Convert.ToDateTime(FromDate), "dd/MM/yy"))
                        myform.MSHFlexGrid1.Row = Rowval
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        S3 = 5
                    End If

                    ' Each invoice takes a new row appended at the bottom, and Rowval is its
                    ' index.
                    Rowval = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = Rowval + 1
                    ' Null Type and Invno become empty strings because both are spliced into the
                    ' sum queries below.
                    If rs1.Fields("Type").Value.ToString <> "" Then
                        SK_Type = rs1.Fields("Type").Value
                    Else
                        SK_Type = ""
                    End If
                    If rs1.Fields("Invno").Value.ToString <> "" Then
                        SK_Invno = rs1.Fields("Invno").Value
                    Else
                        SK_Invno = ""
                    End If
                    myform.MSHFlexGrid1.set_TextMatrix(Rowval, 0, rs1.Fields("Invno1").Value)

                    myform.MSHFlexGrid1.set_TextMatrix(Rowval, 1, rs1.Fields("Party").Value)

                    If rs1.Fields("City").Value.ToString <> "" Then
                        myform.MSHFlexGrid1.set_TextMatrix(Rowval, 2, rs1.Fields("City").Value)
                    End If

                    ' InvoiceType 1 shows CASH and 2 shows CREDIT; any other value leaves the cell
                    ' blank.
                    If rs1.Fields("Invtype").Value = 1 Then
                        myform.MSHFlexGrid1.set_TextMatrix(Rowval, 3, "CASH")
                    End If
                    If rs1.Fields("Invtype").Value = 2 Then
                        myform.MSHFlexGrid1.set_TextMatrix(Rowval, 3, "CREDIT")
                    End If
                    ' Colval starts at the first group's quantity column and moves by two per
                    ' group, matching the header layout.
                    Colval = 4
                    SK_Total_Q = 0
                    SK_Total_Val = 0
                    ' Runs one summary query per group for each invoice. It sums quantity,
                    ' quantity times rate and discount over the detail lines of this invoice
                    ' number and type that belong to the group.
                    For S = LBound(SK_Product_GroupArr) To UBound(SK_Product_GroupArr)
                        If P_RTYPE = 1 Then
                            If rs.State = 1 Then rs.Close()
                            rs.Open("Select Sum(Saledetail.quantity) As Qty , Sum(Saledetail.quantity * Saledetail.Rate) As Amount,Sum(Saledetail.discount) As discount From Sale,Saledetail,Product Where Sale.Invno = Saledetail.Invno And Saledetail.Pno1 = Product.Pno1 And Product.Groupname = '" & Replace(SK_Product_GroupArr(S), "'", "''") & "' And Sale.Invno = '" & Replace(SK_Invno, "'", "''") & "' And Sale.Type = '" & Replace(SK_Type, "'", "''") & "'", cn, ADODB.CursorTypeEnum.adOpenStatic)
                            ' A sum over no matching lines returns Null, whose ToString is empty,
                            ' so a group the invoice lacks gets a quantity and amount of 0.
                            If rs.Fields("Qty").Value.ToString <> "" Then
                                SK_Product_Qty = rs.Fields("Qty").Value
                            Else
                                SK_Product_Qty = 0
                            End If
                            If rs.Fields("Amount").Value.ToString <> "" Then
                                SK_Product_Val = rs.Fields("Amount").Value
                            Else
                                SK_Product_Val = 0
                            End If
                            If rs.Fields("discount").Value.ToString <> "" Then
                                SK_Product_Dis = rs.Fields("discount").Value
                            Else
                                SK_Product_Dis = 0
                            End If
                            ' The shown amount is net of line discounts. Lines of 3 at 10 and 1 at
                            ' 5 with discounts totalling 2 give Qty 4, Amount 35 and SK_Amt 33.
                            SK_Amt = Val(SK_Product_Val) - Val(SK_Product_Dis)
                            rs.Close()
                        ElseIf P_RTYPE = 2 Then
                            If rs.State = 1 Then rs.Close()
                            rs.Open("Select Sum(Transferoutdetail.quantity) As Qty , Sum(Transferoutdetail.quantity * Transferoutdetail.Rate) As Amount,Sum(Transferoutdetail.discount) As discount From Transferout,Transferoutdetail,Product Where Transferout.Invno = Transferoutdetail.Invno And Transferoutdetail.Pno1 = Product.Pno1 And Product.Groupname = '" & Replace(SK_Product_GroupArr(S), "'", "''") & "' And Transferout.Invno = '" & Replace(SK_Invno, "'", "''") & "' And Transferout.Type = '" & Replace(SK_Type, "'", "''") & "'", cn, ADODB.CursorTypeEnum.adOpenStatic)
                            If rs.Fields("Qty").Value.ToString <> "" Then
                                SK_Product_Qty = rs.Fields("Qty").Value
                            Else
                                SK_Product_Qty = 0
                            End If
                            If rs.Fields("Amount").Value.ToString <> "" Then
                                SK_Product_Val = rs.Fields("Amount").Value
                            Else
                                SK_Product_Val = 0
                            End If
                            If rs.Fields("discount").Value.ToString <> "" Then
                                SK_Product_Dis = rs.Fields("discount").Value
                            Else
                                SK_Product_Dis = 0
                            End If
                            SK_Amt = Val(SK_Product_Val) - Val(SK_Product_Dis)
                            rs.Close()
                        ElseIf P_RTYPE = 3 Then
                            If rs.State = 1 Then rs.Close()
                            ' For both sources, the Sale lines and the Transferout lines that
                            ' match this Invno and Type are both read, and the row's Src picks one.
                            rs.Open("Select Sum(Saledetail.quantity) As Qty , Sum(Saledetail.quantity * Saledetail.Rate) As Amount,Sum(Saledetail.discount) As discount From Sale,Saledetail,Product Where Sale.Invno = Saledetail.Invno And Saledetail.Pno1 = Product.Pno1 And Product.Groupname = '" & Replace(SK_Product_GroupArr(S), "'", "''") & "' And Sale.Invno = '" & Replace(SK_Invno, "'", "''") & "' And Sale.Type = '" & Replace(SK_Type, "'", "''") & "'", cn, ADODB.CursorTypeEnum.adOpenStatic)
                            ' The Sale results go into SK_Product_Free, SK_Product_Rate and
                            ' SK_Product_Dis2 as the names stand, and their net goes into SK_Amt2.
                            If rs.Fields("Qty").Value.ToString <> "" Then
                                SK_Product_Free = rs.Fields("Qty").Value
                            Else
                                SK_Product_Free = 0
                            End If
                            If rs.Fields("Amount").Value.ToString <> "" Then
                                SK_Product_Rate = rs.Fields("Amount").Value
                            Else
                                SK_Product_Rate = 0
                            End If
                            If rs.Fields("discount").Value.ToString <> "" Then
                                SK_Product_Dis2 = rs.Fields("discount").Value
                            Else
                                SK_Product_Dis2 = 0
                            End If
                            SK_Amt2 = Val(SK_Product_Rate) - Val(SK_Product_Dis2)
                            rs.Close()

                            If rs.State = 1 Then rs.Close()
                            rs.Open("Select Sum(Transferoutdetail.quantity) As Qty , Sum(Transferoutdetail.quantity * Transferoutdetail.Rate) As Amount,Sum(Transferoutdetail.discount) As discount From Transferout,Transferoutdetail,Product Where Transferout.Invno = Transferoutdetail.Invno And Transferoutdetail.Pno1 = Product.Pno1 And Product.Groupname = '" & Replace(SK_Product_GroupArr(S), "'", "''") & "' And Transferout.Invno = '" & Replace(SK_Invno, "'", "''") & "' And Transferout.Type = '" & Replace(SK_Type, "'", "''") & "'", cn, ADODB.CursorTypeEnum.adOpenStatic)
                            ' The Transferout results go into the variables ending in 1, with
                            ' their net in SK_Amt1.
                            If rs.Fields("Qty").Value.ToString <> "" Then
                                SK_Product_Free1 = rs.Fields("Qty").Value
                            Else
                                SK_Product_Free1 = 0
                            End If
                            If rs.Fields("Amount").Value.ToString <> "" Then
                                SK_Product_Val1 = rs.Fields("Amount").Value
                            Else
                                SK_Product_Val1 = 0
                            End If
                            If rs.Fields("discount").Value.ToString <> "" Then
                                SK_Product_Dis1 = rs.Fields("discount").Value
                            Else
                                SK_Product_Dis1 = 0
                            End If
                            SK_Amt1 = Val(SK_Product_Val1) - Val(SK_Product_Dis1)
                            rs.Close()
                            ' Quantity and net amount come from the row's own source, Sale or
                            ' Transferout.
                            SK_Product_Qty = If(Val(rs1.Fields("Src").Value) = 1, Val(SK_Product_Free), Val(SK_Product_Free1))
                            SK_Amt = If(Val(rs1.Fields("Src").Value) = 1, Val(SK_Amt2), Val(SK_Amt1))
                        End If
                        ' Writes the quantity cell for group S, then updates four accumulators.
                        ' QtyArr adds this quantity for the day and ValArr for the whole range;
                        ' FreeArr adds the net amount for the day and DisArr for the whole range.
                        myform.MSHFlexGrid1.set_TextMatrix(Rowval, Colval, SK_Product_Qty)
                        SK_Product_QtyArr(S) = Val(SK_Product_QtyArr(S)) + Val(SK_Product_Qty)
                        SK_Product_ValArr(S) = Val(SK_Product_ValArr(S)) + Val(SK_Product_Qty)
                        SK_Total_Q = Val(SK_Total_Q) + Val(SK_Product_Qty)
                        ' Amounts are shown with two decimals, and the leading # signs allow any
                        ' number of digits without padding.
                        myform.MSHFlexGrid1.set_TextMatrix(Rowval, Colval + 1, Format(Val(SK_Amt), "########0.00"))
                        SK_Product_FreeArr(S) = Val(SK_Product_FreeArr(S)) + Val(SK_Amt)
                        SK_Product_DisArr(S) = Val(SK_Product_DisArr(S)) + Val(SK_Amt)
                        SK_Total_Val = Val(SK_Total_Val) + Val(SK_Amt)
                        Colval = Colval + 2
                    Next S

                    ' This is TOTAL(Q) and its AMT for the invoice. Both are cleared before each
                    ' invoice's groups, so these cells carry the invoice's own sum.
                    myform.MSHFlexGrid1.set_TextMatrix(Rowval, Colval, SK_Total_Q)
                    myform.MSHFlexGrid1.set_TextMatrix(Rowval, Colval + 1, Format(Val(SK_Total_Val), "########0.00"))
                    ' Header-level figures are written as two-decimal text and then read back from
                    ' the cell with Val, so the day and range sums add the values as shown rather
                    ' than the raw fields.
                    myform.MSHFlexGrid1.set_TextMatrix(Rowval, Colval + 2, Format(rs1.Fields("CSDisc").Value, "########0.00"))

                    ' SK_CSD is the day sum and SK_CSD2 the range sum; the same pairing holds for
                    ' ADJ, ROUNDEDOFF and GROSS below.
                    SK_CSD = Val(SK_CSD) + Val(myform.MSHFlexGrid1.get_TextMatrix(Rowval, Colval + 2))
                    SK_CSD2 = Val(SK_CSD2) + Val(myform.MSHFlexGrid1.get_TextMatrix(Rowval, Colval + 2))
                    myform.MSHFlexGrid1.set_TextMatrix(Rowval, Colval + 3, Format(rs1.Fields("Adj").Value, "########0.00"))

                    SK_ADJ = Val(SK_ADJ) + Val(myform.MSHFlexGrid1.get_TextMatrix(Rowval, Colval + 3))
                    SK_ADJ2 = Val(SK_ADJ2) + Val(myform.MSHFlexGrid1.get_TextMatrix(Rowval, Colval + 3))
                    myform.MSHFlexGrid1.set_TextMatrix(Rowval, Colval + 4, Format(rs1.Fields("Rounded").Value, "########0.00"))

                    SK_ROUNDEDOFF = Val(SK_ROUNDEDOFF) + Val(myform.MSHFlexGrid1.get_TextMatrix(Rowval, Colval + 4))
                    SK_ROUNDEDOFF2 = Val(SK_ROUNDEDOFF2) + Val(myform.MSHFlexGrid1.get_TextMatrix(Rowval, Colval + 4))
                    myform.MSHFlexGrid1.set_TextMatrix(Rowval, Colval + 5, Format(rs1.Fields("Gross").Value, "########0.00"))

                    SK_GROSS = Val(SK_GROSS) + Val(myform.MSHFlexGrid1.get_TextMatrix(Rowval, Colval + 5))
                    SK_GROSS2 = Val(SK_GROSS2) + Val(myform.MSHFlexGrid1.get_TextMatrix(Rowval, Colval + 5))
                    ' Remarks land in the REMARKS column, offset 6 from TOTAL(Q).
                    myform.MSHFlexGrid1.set_TextMatrix(Rowval, Colval + 6, Format(rs1.Fields("remarks").Value, "########0.00"))

                    ' SK_MSH1_Rows counts the invoice rows written today and decides whether a day
                    ' total row is added.
                    SK_MSH1_Rows = Val(SK_MSH1_Rows) + 1
                    rs1.MoveNext()

                Loop
                ' A day total is added only when the day has two or more invoices. Its label
                ' carries the invoice count, so 4 invoices give TOTAL  4.
                If Val(SK_MSH1_Rows) > 1 Then
                    Rowval = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = Rowval + 1
                    myform.MSHFlexGrid1.set_TextMatrix(Rowval, 0, "TOTAL  " & SK_MSH1_Rows)
                    Colval = 4
                    SK_Total_Q = 0
                    SK_Total_Val = 0
                    ' Group cells here come from QtyArr and FreeArr, the day arrays cleared at the
                    ' start of each pass.
                    For S = LBound(SK_Product_GroupArr) To UBound(SK_Product_GroupArr)
                        myform.MSHFlexGrid1.set_TextMatrix(Rowval, Colval, SK_Product_QtyArr(S))
                        ' The per-invoice sums are thrown away here. The day totals come again
                        ' from the per-group arrays.
                        SK_Total_Q = Val(SK_Total_Q) + Val(myform.MSHFlexGrid1.get_TextMatrix(Rowval, Colval))
                        myform.MSHFlexGrid1.set_TextMatrix(Rowval, Colval + 1, Format(Val(SK_Product_FreeArr(S)), "########0.00"))
                        SK_Total_Val = Val(SK_Total_Val) + Val(myform.MSHFlexGrid1.get_TextMatrix(Rowval, Colval + 1))
                        Colval = Colval + 2
                    Next S

                    ' These summary cells use the day sums, and the REMARKS cell stays empty.
                    myform.MSHFlexGrid1.set_TextMatrix(Rowval, Colval, SK_Total_Q)
                    myform.MSHFlexGrid1.set_TextMatrix(Rowval, Colval + 1, Format(Val(SK_Total_Val), "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(Rowval, Colval + 2, Format(Val(SK_CSD), "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(Rowval, Colval + 3, Format(Val(SK_ADJ), "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(Rowval, Colval + 4, Format(Val(SK_ROUNDEDOFF), "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(Rowval, Colval + 5, Format(Val(SK_GROSS), "########0.00"))
                End If

                ' A blank row separates each day that had invoices from the next.
                Rowval = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = Rowval + 1
            End If
            rs1.Close()
            ' FromDate moves one day forward through DateAdd and goes back into the same
            ' dd/MM/yyyy text that the loop test and the day query expect.
            FromDate = Format(DateAdd("d", 1, CDate(FromDate)), "dd/MM/yyyy")
        Loop

        ' The grand total is written only when more than one day had invoices, and it is
        ' highlighted yellow cell by cell.
        If Val(PPrt) > 1 Then
            Rowval = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = Rowval + 1
            myform.MSHFlexGrid1.set_TextMatrix(Rowval, 0, "GRAND TOTAL")
            myform.MSHFlexGrid1.Row = Rowval
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            Colval = 4
            SK_Total_Q = 0
            SK_Total_Val = 0
            ' Group cells here come from ValArr (quantities) and DisArr (net amounts), the two
            ' arrays never cleared between days.
            For S = LBound(SK_Product_GroupArr) To UBound(SK_Product_GroupArr)
                ' Each cell is selected through Row and Col before CellBackColor because the color
                ' applies only to the current cell.
                myform.MSHFlexGrid1.Row = Rowval
                myform.MSHFlexGrid1.Col = Colval
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(Rowval, Colval, SK_Product_ValArr(S))

                SK_Total_Q = Val(SK_Total_Q) + Val(myform.MSHFlexGrid1.get_TextMatrix(Rowval, Colval))
                myform.MSHFlexGrid1.Row = Rowval
                myform.MSHFlexGrid1.Col = Colval + 1
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(Rowval, Colval + 1, Format(Val(SK_Product_DisArr(S)), "########0.00"))
                SK_Total_Val = Val(SK_Total_Val) + Val(myform.MSHFlexGrid1.get_TextMatrix(Rowval, Colval + 1))
                Colval = Colval + 2
            Next S
            myform.MSHFlexGrid1.Row = Rowval
            myform.MSHFlexGrid1.Col = Colval
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            ' The grand summary cells use the variables ending in 2, which span every day of the
            ' range.
            myform.MSHFlexGrid1.set_TextMatrix(Rowval, Colval, SK_Total_Q)

            myform.MSHFlexGrid1.Row = Rowval
            myform.MSHFlexGrid1.Col = Colval + 1
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(Rowval, Colval + 1, Format(Val(SK_Total_Val), "########0.00"))
            myform.MSHFlexGrid1.Row = Rowval
            myform.MSHFlexGrid1.Col = Colval + 1
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(Rowval, Colval + 2, Format(Val(SK_CSD2), "########0.00"))
            myform.MSHFlexGrid1.Row = Rowval
            myform.MSHFlexGrid1.Col = Colval + 2
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(Rowval, Colval + 3, Format(Val(SK_ADJ2), "########0.00"))
            myform.MSHFlexGrid1.Row = Rowval
            myform.MSHFlexGrid1.Col = Colval + 3
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(Rowval, Colval + 4, Format(Val(SK_ROUNDEDOFF2), "########0.00"))
            myform.MSHFlexGrid1.Row = Rowval
            myform.MSHFlexGrid1.Col = Colval + 4
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(Rowval, Colval + 5, Format(Val(SK_GROSS2), "########0.00"))
            myform.MSHFlexGrid1.Row = Rowval
            myform.MSHFlexGrid1.Col = Colval + 5
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        End If
        ' A trailing empty row is added. FixedRows = 1 keeps the header row fixed, and the current
        ' cell moves to the first data row, column 0.
        Rowval = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = Rowval + 1
        myform.MSHFlexGrid1.FixedRows = 1
        myform.MSHFlexGrid1.Row = 1
        myform.MSHFlexGrid1.Col = 0
        ' letterformat 0 shows the filled form; any other value hides it, leaving the grid filled
        ' for the caller.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' The progress process and the connection are closed last, and the State check runs Close
        ' only on a connection that is open.
        SK_ModGlobal.pmsCloseProcess(PrcID)
        If cn.State = 1 Then cn.Close()


    End Sub
End Class
