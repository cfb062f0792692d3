' Fills a grid on a caller-supplied form with every product, one grid row per product across 23
' columns, optionally split into headed sections. stype picks the SQL sort order and the field
' whose change starts a new section. The loop walks a static ADODB recordset: it writes a
' highlighted heading row when that field changes, then the product's cells. A progress window is
' opened on the first record and polled on each later one, and the poll can end the run early.
' Afterwards a yellow grand-total row is added, the form is shown or hidden by letterformat, the
' run is logged and the connection closed.
Imports VB = Microsoft.VisualBasic
Imports System.Drawing
Imports ADODB

Partial Public Class ReportEssReport2Net


    ''' <summary>
    ''' myform is typed Object, so every MSHFlexGrid1, Label3, Text and Show/Hide member below is
    ''' resolved by late binding at run time. stype is expected to be 1 to 5, and letterformat 0
    ''' means the form is shown.
    ''' </summary>
    Public Sub ProdReportAll_g02102019(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal stype As Integer, ByVal LoginOperator As String, ByVal RptMenuPath As String, ByVal RptLegend As String, ByVal letterformat As Integer)
        ' With On Error Resume Next any failing statement is skipped and the next one runs. For
        ' example, assigning a null groupname to strTemp1 fails, so strTemp1 keeps the previous
        ' group and no heading is written for that row.
        On Error Resume Next
        Dim rpcn As New ADODB.Connection
        ' This one connection serves both queries. It is closed on the early-exit path and at the
        ' end of the sub.
        rpcn.Open(constring)


        Dim rs As New Recordset, strsql As String, intPrg As Long, intI As Integer, intJ As Integer

        Dim strTemp3 As String
        Dim strTemp1 As String, strTemp2 As String
        Dim prgProcess As Integer
        Dim intcount As Long
        Dim i1st As Integer
        ' Headers are stored from index 1, so the header of grid column k is arrHead(k + 1). When
        ' the list is done, intJ is 23, which is also used as the column count.
        Dim arrHead(25) As String

        intJ = 1
        arrHead(intJ) = "NO"
        intJ += 1
        arrHead(intJ) = "COMPANY / GROUP / ALL PRODUCT"
        intJ += 1
        arrHead(intJ) = "PACKING"
        intJ += 1
        arrHead(intJ) = "PACK"
        intJ += 1
        arrHead(intJ) = "GROUP"
        intJ += 1
        arrHead(intJ) = "COMPANY"
        intJ += 1
        arrHead(intJ) = "MFG BY"
        intJ += 1
        arrHead(intJ) = "PUR RATE"
        intJ += 1
        arrHead(intJ) = "SALE RATE"
        intJ += 1
        arrHead(intJ) = "MRP"
        intJ += 1
        arrHead(intJ) = "TRADE RATE"
        intJ += 1
        arrHead(intJ) = "INST RATE"
        intJ += 1
        arrHead(intJ) = "MSR RATE"
        intJ += 1
        arrHead(intJ) = "P CODE"
        intJ += 1
        arrHead(intJ) = "RACK"
        intJ += 1
        arrHead(intJ) = "HSN"
        intJ += 1
        arrHead(intJ) = "PRODUCT TYPE"
        intJ += 1
        arrHead(intJ) = "PRODUCT CATEGORY"
        intJ += 1
        arrHead(intJ) = "PURTAXRETAIL"
        intJ += 1
        arrHead(intJ) = "SALETAXRETAIL"
        intJ += 1
        arrHead(intJ) = "ITC ELIGIBLE"
        intJ += 1
        arrHead(intJ) = "DEEMEDEXPORT"
        intJ += 1
        arrHead(intJ) = "PRODUCT IMGPATH"

        ' The grid starts with three rows: fixed header row 0 plus room ahead of intI. Each later
        ' write grows Rows by one, so Rows stays ahead of the row being filled. With stype 1, for
        ' example, intI is 1 while Rows is 3.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(intJ)

        myform.mshflexgrid1.fixedrows = 1



        ' Writes arrHead(1) through arrHead(23) into row 0, columns 0 to 22.
        For intI = 1 To intJ
            myform.MSHFlexGrid1.Col = intI - 1
            myform.MSHFlexGrid1.Row = 0
            myform.MSHFlexGrid1.Text = arrHead(intI)
        Next
        ' Widths are in twips. Column 1, which holds product names and section headings, is the
        ' widest.
        myform.MSHFlexGrid1.set_ColWidth(0, 800)
        myform.MSHFlexGrid1.set_ColWidth(1, 3800)
        myform.MSHFlexGrid1.set_ColWidth(2, 1200)
        myform.MSHFlexGrid1.set_ColWidth(3, 1500)
        myform.MSHFlexGrid1.set_ColWidth(4, 2000)
        myform.MSHFlexGrid1.set_ColWidth(5, 2500)
        myform.MSHFlexGrid1.set_ColWidth(6, 2500)
        myform.MSHFlexGrid1.set_ColWidth(7, 1500)
        myform.MSHFlexGrid1.set_ColWidth(8, 1500)
        myform.MSHFlexGrid1.set_ColWidth(9, 1500)
        myform.MSHFlexGrid1.set_ColWidth(10, 1500)
        myform.MSHFlexGrid1.set_ColWidth(11, 1500)
        myform.MSHFlexGrid1.set_ColWidth(12, 1500)
        myform.MSHFlexGrid1.set_ColWidth(13, 1500)
        myform.MSHFlexGrid1.set_ColWidth(14, 2000)
        myform.MSHFlexGrid1.set_ColWidth(15, 1100)
        myform.MSHFlexGrid1.set_ColWidth(16, 1600)
        myform.MSHFlexGrid1.set_ColWidth(17, 1900)
        myform.MSHFlexGrid1.set_ColWidth(18, 1500)
        myform.MSHFlexGrid1.set_ColWidth(19, 1600)
        myform.MSHFlexGrid1.set_ColWidth(20, 1700)
        myform.MSHFlexGrid1.set_ColWidth(21, 1700)
        myform.MSHFlexGrid1.set_ColWidth(22, 2200)


        ' In the flex grid's alignment constants, 1 is left-centre and 7 is right-centre. Columns
        ' 0 to 6 are left-aligned and the rate columns 7 to 12 right-aligned. Column 13's cells
        ' are left-aligned while its header is right-aligned.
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
        myform.MSHFlexGrid1.set_ColAlignment(5, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(5, 1)
        myform.MSHFlexGrid1.set_ColAlignment(6, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(6, 1)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(7, 7)
        myform.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(8, 7)
        myform.MSHFlexGrid1.set_ColAlignment(9, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(9, 7)
        myform.MSHFlexGrid1.set_ColAlignment(10, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(10, 7)
        myform.MSHFlexGrid1.set_ColAlignment(11, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(11, 7)
        myform.MSHFlexGrid1.set_ColAlignment(12, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(12, 7)
        myform.MSHFlexGrid1.set_ColAlignment(13, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(13, 7)
        ' A Font's style cannot be changed in place, so a new bold Font is built with Label3's
        ' current name and size.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = ("|| Product Report All Listing ||")

        myform.Label3.Text = " List Of The All Product Report "

        strsql = ""


        rs = Nothing
        rs = New Recordset
        rs.Open("select product.* from product order by pname", rpcn, 3, -1)

        ' The ORDER BY chosen here is what the section logic below relies on: 1 sorts by product
        ' name only, 2 by rack, 3 by groupname, and 4 and 5 by company name (party.pname), each
        ' then by product name. The left joins keep products with no unit or no company, which
        ' leaves unitname or company1 null.
        If stype = 1 Then
            strsql = "select product.*,unit.unitname as unitname,party.pname as company1 from (product left join unit on unit.unitno=product.unit) left join party on party.pcode = product.company order by product.pname"
        ElseIf stype = 2 Then
            strsql = "select product.*,unit.unitname as unitname,party.pname as company1 from (product left join unit on unit.unitno=product.unit) left join party on party.pcode = product.company order by rack,product.pname"
        ElseIf stype = 3 Then
            strsql = "select product.*,unit.unitname as unitname,party.pname as company1 from (product left join unit on unit.unitno=product.unit) left join party on party.pcode = product.company order by groupname,product.pname"
        ElseIf stype = 4 Then
            strsql = "select product.*,unit.unitname as unitname,party.pname as company1 from (product left join unit on unit.unitno=product.unit) left join party on party.pcode = product.company order by party.pname,product.pname"
        ElseIf stype = 5 Then
            strsql = "select product.*,unit.unitname as unitname,party.pname as company1 from (product left join unit on unit.unitno=product.unit) left join party on party.pcode = product.company order by party.pname,product.pname"
        End If
        rs = Nothing
        rs = New Recordset
        ' Cursor type 3 is adOpenStatic and lock type -1 is adLockUnspecified. A static cursor
        ' gives real RecordCount and AbsolutePosition values, which the loop uses.
        rs.Open(strsql, rpcn, 3, -1)


        ' The plain list starts at row 1, right under the header. The grouped lists start at row
        ' 2, leaving row 1 empty above the first heading.
        If stype = 1 Then
            intI = 1
        Else
            intI = 2
        End If
        ' strTemp1 holds the current row's section key and strTemp2 the previous row's. Both start
        ' empty, so the first non-empty key always produces a heading.
        strTemp1 = ""
        strTemp2 = ""

        ' An empty result leaves EOF true, so the loop never runs and no progress window is
        ' opened.
        If rs.RecordCount > 0 Then
            rs.MoveFirst()
        End If
        intcount = rs.RecordCount
        Do While rs.EOF = False
            ' AbsolutePosition is 1-based, so the first record opens the progress window and every
            ' later record polls it.
            i1st = rs.AbsolutePosition
            intPrg = i1st

            strTemp3 = "List Of The All Product"
            If Val(intPrg) = 1 Then
                prgProcess = pmsSetProcess("Please Wait !!! Preparing Report.....", strTemp3)
            Else
                ' When pmsProcessStatus returns True, the recordset, progress window and
                ' connection are closed. The sub then returns before the total row, the show/hide
                ' and the user log.
                If pmsProcessStatus(prgProcess, "") Then
                    rs.Close()
                    pmsCloseProcess(prgProcess)
                    rpcn.Close()
                    Exit Sub
                End If
            End If
            strTemp3 = "Gathering Information....."

            If stype = 1 Then
            ElseIf stype = 2 Then

                ' A null rack leaves strTemp1 unchanged, while strTemp2 below becomes DBNull's
                ' ToString, an empty string. So if null-rack rows come first, each compares "" to
                ' "" and gets no heading.
                If Not IsDBNull(rs.Fields("rack").Value) Then strTemp1 = rs.Fields("rack").Value

                ' A heading takes its own row: the key goes in column 1, styled bold, underlined
                ' and yellow, and intI moves past it. For example, racks A, A, B give the rows:
                ' heading A, product, product, heading B, product.
                If strTemp1 <> strTemp2 Then

                    myform.MSHFlexGrid1.set_TextMatrix(intI, 1, rs.Fields("rack").Value)
                    myform.MSHFlexGrid1.Row = intI
                    myform.MSHFlexGrid1.Col = 1

                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.CellFontUnderline = True

                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                    intI = intI + 1

                End If
                strTemp2 = rs.Fields("rack").Value.ToString
            ElseIf stype = 3 Then

                strTemp1 = rs.Fields("groupname").Value
                If strTemp1 <> strTemp2 Then

                    myform.MSHFlexGrid1.set_TextMatrix(intI, 1, rs.Fields("groupname").Value)
                    myform.MSHFlexGrid1.Row = intI
                    myform.MSHFlexGrid1.Col = 1

                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.CellFontUnderline = True

                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                    intI = intI + 1

                End If
                strTemp2 = rs.Fields("groupname").Value
            ElseIf stype = 4 Then
                strTemp1 = rs.Fields("company1").Value
                If strTemp1 <> strTemp2 Then

                    myform.MSHFlexGrid1.set_TextMatrix(intI, 1, rs.Fields("company1").Value)
                    myform.MSHFlexGrid1.Row = intI
                    myform.MSHFlexGrid1.Col = 1

                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.CellFontUnderline = True

                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                    intI = intI + 1

                End If
                strTemp2 = rs.Fields("company1").Value
            ElseIf stype = 5 Then

                ' For stype 5 the sort is by company, but headings follow Potancil. A heading
                ' appears wherever Potancil differs between adjacent rows. ToString turns a null
                ' into "", as with rack.
                strTemp1 = rs.Fields("Potancil").Value.ToString
                If strTemp1 <> strTemp2 Then

                    myform.MSHFlexGrid1.set_TextMatrix(intI, 1, rs.Fields("Potancil").Value)
                    myform.MSHFlexGrid1.Row = intI
                    myform.MSHFlexGrid1.Col = 1

                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.CellFontUnderline = True

                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                    intI = intI + 1

                End If
                strTemp2 = rs.Fields("Potancil").Value.ToString
            End If

            ' Column 0 takes pno1 and column 13 takes pno. The product name shares column 1 with
            ' the section headings but sits on its own row.
            myform.MSHFlexGrid1.set_TextMatrix(intI, 0, rs.Fields("pno1").Value)

            myform.MSHFlexGrid1.set_TextMatrix(intI, 1, rs.Fields("pname").Value)

            ' Str puts a leading space before positive numbers, so the trims are needed. For
            ' example, pack1 10 and pack2 15 give "10 * 15".
            myform.MSHFlexGrid1.set_TextMatrix(intI, 2, LTrim(RTrim(Str(rs.Fields("pack1").Value))) & " * " & LTrim(RTrim(Str(rs.Fields("pack2").Value))))

            If Not IsDBNull(rs.Fields("unitname").Value) Then
                myform.MSHFlexGrid1.set_TextMatrix(intI, 3, rs.Fields("unitname").Value)
            End If
            myform.MSHFlexGrid1.set_TextMatrix(intI, 4, rs.Fields("groupname").Value)
            If Not IsDBNull(rs.Fields("company1").Value) Then
                myform.MSHFlexGrid1.set_TextMatrix(intI, 5, rs.Fields("company1").Value)
            End If
            ' The purchase rate in column 7 is nested inside the mfg test, so it is written only
            ' when mfg is not null.
            If Not IsDBNull(rs.Fields("mfg").Value) Then
                myform.MSHFlexGrid1.set_TextMatrix(intI, 6, rs.Fields("mfg").Value)
                If Not IsDBNull(rs.Fields("purchaserate").Value) Then
                    myform.MSHFlexGrid1.set_TextMatrix(intI, 7, DecimalUpto24Num(rs.Fields("purchaserate").Value))
                End If
            End If
            If Not IsDBNull(rs.Fields("salerate").Value) Then
                myform.MSHFlexGrid1.set_TextMatrix(intI, 8, DecimalUpto24Num(rs.Fields("salerate").Value))
            End If
            ' The format always shows two decimals and at least one integer digit: 12.5 becomes
            ' "12.50" and 0.3 becomes "0.30".
            myform.MSHFlexGrid1.set_TextMatrix(intI, 9, Format(rs.Fields("mrp").Value, "########0.00"))
            If Not IsDBNull(rs.Fields("traderate").Value) Then
                myform.MSHFlexGrid1.set_TextMatrix(intI, 10, DecimalUpto24Num(rs.Fields("traderate").Value))
            End If
            If Not IsDBNull(rs.Fields("instrate").Value) Then
                myform.MSHFlexGrid1.set_TextMatrix(intI, 11, DecimalUpto24Num(rs.Fields("instrate").Value))
            End If
            If Not IsDBNull(rs.Fields("msrrate").Value) Then
                myform.MSHFlexGrid1.set_TextMatrix(intI, 12, DecimalUpto24Num(rs.Fields("msrrate").Value))
            End If
            If Not IsDBNull(rs.Fields("pno").Value) Then
                myform.MSHFlexGrid1.set_TextMatrix(intI, 13, rs.Fields("pno").Value)
            End If
            If Not IsDBNull(rs.Fields("Rack").Value) Then
                myform.MSHFlexGrid1.set_TextMatrix(intI, 14, rs.Fields("Rack").Value)
            End If
            If Not IsDBNull(rs.Fields("producttype").Value) Then
                ' UCase makes the match case-insensitive, so "g" also shows Goods. Any code other
                ' than G or S leaves column 16 empty.
                If UCase(rs.Fields("producttype").Value) = "G" Then
                    myform.MSHFlexGrid1.set_TextMatrix(intI, 16, "Goods")
                ElseIf UCase(rs.Fields("producttype").Value) = "S" Then
                    myform.MSHFlexGrid1.set_TextMatrix(intI, 16, "Service")
                End If

            End If
            If Not IsDBNull(rs.Fields("PURTAXRETAIL").Value) Then
                myform.MSHFlexGrid1.set_TextMatrix(intI, 18, rs.Fields("PURTAXRETAIL").Value)
            End If
            If Not IsDBNull(rs.Fields("SaleTaxRetail").Value) Then
                myform.MSHFlexGrid1.set_TextMatrix(intI, 19, rs.Fields("SaleTaxRetail").Value)
            End If

            ' Val turns the stored value into a number. Categories 0 and 1 both show "Gst
            ' Applicable", and any value outside 0 to 5 leaves column 17 empty.
            If Val(rs.Fields("gstProdCategory").Value) = 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(intI, 17, "Gst Applicable")
            ElseIf Val(rs.Fields("gstProdCategory").Value) = 1 Then
                myform.MSHFlexGrid1.set_TextMatrix(intI, 17, "Gst Applicable")
            ElseIf Val(rs.Fields("gstProdCategory").Value) = 2 Then
                myform.MSHFlexGrid1.set_TextMatrix(intI, 17, "Nil Rated")
            ElseIf Val(rs.Fields("gstProdCategory").Value) = 3 Then
                myform.MSHFlexGrid1.set_TextMatrix(intI, 17, "Exempted")
            ElseIf Val(rs.Fields("gstProdCategory").Value) = 4 Then
                myform.MSHFlexGrid1.set_TextMatrix(intI, 17, "Non Gst")
            ElseIf Val(rs.Fields("gstProdCategory").Value) = 5 Then
                myform.MSHFlexGrid1.set_TextMatrix(intI, 17, "Zero Rated")
            End If
            ' Deemed export maps 0 to False and 1 to True. ITC below maps 1 to True and 2 to
            ' False, so an ITC of 0 leaves column 20 empty.
            If Val(rs.Fields("DEEMEDEXPORT").Value) = 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(intI, 21, "False")
            ElseIf Val(rs.Fields("DEEMEDEXPORT").Value) = 1 Then
                myform.MSHFlexGrid1.set_TextMatrix(intI, 21, "True")
            End If

            If Not IsDBNull(rs.Fields("ImgProductPath").Value) Then
                myform.MSHFlexGrid1.set_TextMatrix(intI, 22, rs.Fields("ImgProductPath").Value)
            End If

            If Val(rs.Fields("ITC").Value) = 1 Then
                myform.MSHFlexGrid1.set_TextMatrix(intI, 20, "True")
            ElseIf Val(rs.Fields("ITC").Value) = 2 Then
                myform.MSHFlexGrid1.set_TextMatrix(intI, 20, "False")
            End If

            ' Column 15, whose header is HSN, receives the prodpack field.
            If Not IsDBNull(rs.Fields("prodpack").Value) Then
                myform.MSHFlexGrid1.set_TextMatrix(intI, 15, rs.Fields("PRODPACK").Value)
            End If
            ' Grows the grid and moves to the next row for every product, keeping Rows ahead of
            ' intI.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            intI = intI + 1
            rs.MoveNext()
        Loop

        'total
        If Not IsNothing(rs) Then
            ' State 1 is adStateOpen, so the recordset is closed only if it is still open.
            If rs.State = 1 Then rs.Close()
            rs = Nothing
        End If
        ' Rows and intI both advance once more, which leaves one empty row between the last
        ' product and the total.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        intI = intI + 1
        myform.MSHFlexGrid1.set_TextMatrix(intI, 1, "GRAND TOTAL : ")
        myform.MSHFlexGrid1.Row = intI
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True

        ' The count is intI - 2. With stype 1 and three products, intI goes 1 to 4, then 5, and 3
        ' is shown. In grouped lists intI starts at 2 and also advanced past each heading, so the
        ' figure there is products plus headings plus one.
        myform.MSHFlexGrid1.set_TextMatrix(intI, 2, intI - 2)

        myform.MSHFlexGrid1.Row = intI
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True

        ' Positions are counted back from the column count. With 23 columns these calls left-align
        ' columns 16 to 22, which the earlier block did not set.
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.get_Cols() - 7, 1)
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.get_Cols() - 7, 1)
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.get_Cols() - 6, 1)
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.get_Cols() - 6, 1)
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.get_Cols() - 5, 1)
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.get_Cols() - 5, 1)
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.get_Cols() - 4, 1)
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.get_Cols() - 4, 1)
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.get_Cols() - 3, 1)
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.get_Cols() - 3, 1)
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.get_Cols() - 2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.get_Cols() - 2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.get_Cols() - 1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.get_Cols() - 1, 1)

        ' letterformat 0 shows the form and any other value hides it. The same choice is made
        ' again after logging.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        pmsCloseProcess(prgProcess)
        ' Logs the form caption and at most the first 200 characters of Label3's text. Mid returns
        ' the whole string when it is shorter.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        ' Closes the connection opened at the top and drops the recordset reference before forcing
        ' a garbage collection.
        Call rpcn.Close()
        rs = Nothing

        GC.Collect()
    End Sub


End Class
