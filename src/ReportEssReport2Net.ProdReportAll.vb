' Fills a flex grid on a caller-supplied form with one row per product, read through ADODB from
' the product table joined to its unit and company, then adds a grand-total row and logs the run.
' The stype argument picks the sort order (name, rack, group, company or Potancil). For stype 2 to
' 5 it also inserts a highlighted heading row each time the sort key changes. A progress window
' opened on the first record is polled on every later record so the user can cancel. The form is
' late-bound, so it must expose MSHFlexGrid1, Label3, Text, Show and Hide.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports System.Math
Partial Public Class ReportEssReport2Net
	
    ''' <summary>
    ''' Of the parameters, only myform, constring, stype, LoginOperator and letterformat are read.
    ''' The date, menu-path and legend arguments are not used by this body. stype must be 1 to 5,
    ''' since only those values build a query. letterformat 0 leaves the form shown at the end, and
    ''' any other value hides it.
    ''' </summary>
    Public Sub ProdReportAll(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal stype As Integer, ByVal LoginOperator As String, ByVal RptMenuPath As String, ByVal RptLegend As String, ByVal letterformat As Integer)
        ' Every runtime error is skipped. A missing column, a failed conversion or a grid call
        ' that throws leaves that cell blank and moves on instead of aborting the report.
        On Error Resume Next
        Dim strsql As String
        Dim sjtfile As String
        Dim k As Integer
        Dim icol As Integer
        Dim sdate As String
        Dim edate As String
        Dim tdate As Date
        Dim fdate As Date
        Dim recentaldays As Long
        Dim recentaldays2 As Long
        Dim days As Integer
        Dim objerrlog As New clsPmsErrorLog
        Dim strcmd As String
        Dim strConnection As ADODB.Connection
        strConnection = New ADODB.Connection
        strConnection.Open((constring))
        Dim rs1 As String
        Dim flag As Integer
        Dim hu As String
        Dim i As Integer
        Dim iii As Integer
        Dim hoa As String
        Dim hod As String
        Dim msg As String
        Dim msg1 As String
        Dim msg3 As String
        Dim gcnt As Long
        Dim lcnt As Long
        Dim idx As Integer
        Dim cndx As Long
        Dim responses As Single
        Dim rs As ADODB.Recordset
        rs = New ADODB.Recordset
        ' Slots 1 to 23 hold the header captions in grid column order: slot n becomes column n-1.
        ' After the last assignment i is 23, and that count sets the number of grid columns.
        Dim labelname(25) As String
        i = 1
        labelname(i) = "NO"
        i = i + 1
        labelname(i) = "COMPANY / GROUP / ALL PRODUCT"
        i = i + 1
        labelname(i) = "PACKING"
        i = i + 1
        labelname(i) = "PACK"
        i = i + 1
        labelname(i) = "GROUP"
        i = i + 1
        labelname(i) = "COMPANY"
        i = i + 1
        labelname(i) = "MFG BY"
        i = i + 1
        labelname(i) = "PUR RATE"
        i = i + 1
        labelname(i) = "SALE RATE"
        i = i + 1
        labelname(i) = "MRP"
        i = i + 1
        labelname(i) = "TRADE RATE"
        i = i + 1
        labelname(i) = "INST RATE"
        i = i + 1
        labelname(i) = "MSR RATE"
        i = i + 1
        labelname(i) = "P CODE"
        i = i + 1
        labelname(i) = "RACK"
        i = i + 1
        labelname(i) = "HSN"
        i = i + 1
        labelname(i) = "PRODUCT TYPE"
        i = i + 1
        labelname(i) = "PRODUCT CATEGORY"
        i = i + 1
        labelname(i) = "PURTAXRETAIL"
        i = i + 1
        labelname(i) = "SALETAXRETAIL"
        i = i + 1
        labelname(i) = "ITC ELIGIBLE"
        i = i + 1
        labelname(i) = "DEEMEDEXPORT"
        i = i + 1
        labelname(i) = "PRODUCT IMGPATH"
        ' Row 0 is the fixed header row. Three rows to start gives the header plus room for the
        ' first data row at row 1 or row 2. Rows are then added one at a time as the loop writes.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(i)
        myform.mshflexgrid1.fixedrows = 1
        ' The caption array is 1-based and the grid columns are 0-based, hence Col = icol - 1. For
        ' example, "NO" lands in column 0 and "PRODUCT IMGPATH" in column 22.
        For icol = 1 To i
            myform.MSHFlexGrid1.Col = icol - 1
            myform.MSHFlexGrid1.Row = 0
            myform.MSHFlexGrid1.Text = labelname(icol)
        Next icol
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
        ' Columns 0 to 6 are aligned with value 1 and the rate columns 7 to 12 with value 7. In
        ' the MSHFlexGrid alignment constants, 1 is left-centre and 7 is right-centre, so text
        ' sits left and amounts line up on the right. Column 13 uses 1 for its body and 7 for its
        ' fixed cell.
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


        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        myform.Text = ("|| Product Report All Listing ||")
        myform.Label3.Text = (" List Of The All Product Report ")

        rs1 = ""
        rs = Nothing
        rs = New ADODB.Recordset
        rs.Open(("select product.* from product order by pname"), (strConnection), ADODB.CursorTypeEnum.adOpenStatic)
        ' All five queries return the same columns: product.*, unitname from unit and the party
        ' name as company1. Left joins keep products that have no unit or company, so unitname and
        ' company1 can be null and are checked before use. Only the ORDER BY differs, and it must
        ' match the key that the heading logic below compares.
        If stype = 1 Then
            rs1 = ("select product.*,unit.unitname as unitname,party.pname as company1 from (product left join unit on unit.unitno=product.unit) left join party on party.pcode = product.company order by product.pname")
        ElseIf stype = 2 Then
            rs1 = ("select product.*,unit.unitname as unitname,party.pname as company1 from (product left join unit on unit.unitno=product.unit) left join party on party.pcode = product.company order by rack,product.pname")
        ElseIf stype = 3 Then
            rs1 = ("select product.*,unit.unitname as unitname,party.pname as company1 from (product left join unit on unit.unitno=product.unit) left join party on party.pcode = product.company order by groupname,product.pname")
        ElseIf stype = 4 Then
            rs1 = ("select product.*,unit.unitname as unitname,party.pname as company1 from (product left join unit on unit.unitno=product.unit) left join party on party.pcode = product.company order by party.pname,product.pname")
        ElseIf stype = 5 Then
            rs1 = ("select product.*,unit.unitname as unitname,party.pname as company1 from (product left join unit on unit.unitno=product.unit) left join party on party.pcode = product.company order by product.Potancil,product.pname")
        End If
        rs = Nothing
        rs = New ADODB.Recordset
        ' A static cursor is requested so that RecordCount and AbsolutePosition return real
        ' values. The loop relies on both for the first-record check.
        rs.Open(rs1, (strConnection), ADODB.CursorTypeEnum.adOpenStatic)

        ' i is the grid row written next. The plain listing starts at row 1, while grouped
        ' listings start at row 2 and leave row 1 empty above the first heading.
        If stype = 1 Then
            i = 1
        Else
            i = 2
        End If
        ' hoa holds the current record's group key and hod the previous one. Starting both empty
        ' means the first non-empty key always differs and produces the first heading.
        hoa = ""
        hod = ""
        If rs.RecordCount > 0 Then
            rs.MoveFirst()
        End If
        cndx = rs.RecordCount
        ' Each pass writes at most one heading row and exactly one product row. Every row written
        ' is matched by Rows + 1 and i + 1, so row i always exists. For stype 1, Rows stays i + 2,
        ' and for other types i + 1.
        Do While Not rs.EOF
            idx = rs.AbsolutePosition
            lcnt = idx
            hu = "List Of The All Product"
            ' AbsolutePosition is 1 only on the first record. That is where the progress window is
            ' opened and its handle kept in flag.
            If (Val((lcnt)) = 1) Then
                flag = pmsSetProcess(("Please Wait !!! Preparing Report....."), (hu))
            Else
                ' On every later record, a True result from pmsProcessStatus is treated as a
                ' cancel. The recordset, the progress window and the connection are closed, and
                ' the sub exits without adding the total row or writing the user log.
                If (pmsProcessStatus((flag), (""))) Then rs.Close() : pmsCloseProcess(flag) : strConnection.Close() : Exit Sub
            End If
            msg = ("Gathering Information.....")
            myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
            ' This runs on every record, before the stype branches. stype 3, 4 and 5 overwrite it
            ' with their own title, but for stype 1 and 2 the rack title stays. That caption is
            ' later passed to WriteUserlog.
            myform.Text = ("|| Product All Rack Listing ||")
            myform.Label3.Text = (" Product All Rack Listing ")
            If stype = 1 Then
            ElseIf stype = 2 Then
                'Product All Rack Listing
                If IsDBNull(rs.Fields(("rack")).Value) = False Then
                    hoa = (rs.Fields(("rack")).Value)
                End If
                ' A heading row is written only when the key changes. Because the query sorts on
                ' the same key, each distinct rack, group, company or Potancil value gets one
                ' bold, underlined, yellow heading in column 1, above its products.
                If hoa <> hod Then
                    myform.MSHFlexGrid1.set_TextMatrix(i, 1, rs.Fields(("rack")).Value)
                    myform.MSHFlexGrid1.Row = i
                    myform.MSHFlexGrid1.Col = 1
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    myform.MSHFlexGrid1.CellFontUnderline = True
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    i = i + 1
                End If
                ' For racks, hoa is only refreshed when the rack is not null. A product with a
                ' null rack therefore keeps the previous rack in hoa. hod is stored as text, so
                ' the comparison is always string against string.
                hod = rs.Fields(("rack")).Value.ToString
            ElseIf stype = 3 Then
                'Product All Group Listing
                myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
                myform.Text = ("|| Product All Group Listing ||")
                myform.Label3.Text = (" Product All Group Listing ")
                ' The group name is read without a null check. With On Error Resume Next, a null
                ' value does not stop the loop.
                hoa = rs.Fields(("groupname")).Value
                If hoa <> hod Then
                    myform.MSHFlexGrid1.set_TextMatrix(i, 1, rs.Fields(("groupname")).Value)
                    myform.MSHFlexGrid1.Row = i
                    myform.MSHFlexGrid1.Col = 1
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    myform.MSHFlexGrid1.CellFontUnderline = True
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    i = i + 1
                End If
                hod = rs.Fields(("groupname")).Value
            ElseIf stype = 4 Then
                'Product All Company Listing
                myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
                myform.Text = ("|| Product All Company Listing ||")
                myform.Label3.Text = (" Product All Company Listing ")
                ' company1 comes from the party join, so it is null for a product without a
                ' matching party.
                hoa = rs.Fields(("company1")).Value
                If hoa <> hod Then
                    myform.MSHFlexGrid1.set_TextMatrix(i, 1, rs.Fields(("company1")).Value)
                    myform.MSHFlexGrid1.Row = i
                    myform.MSHFlexGrid1.Col = 1
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    myform.MSHFlexGrid1.CellFontUnderline = True
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    i = i + 1
                End If
                hod = rs.Fields(("company1")).Value
            ElseIf stype = 5 Then
                'Product All Potential Listing
                myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
                myform.Text = ("|| Product All Potential Listing ||")
                myform.Label3.Text = (" Product All Potential Listing ")
                ' Potancil is converted with ToString before the comparison, so numeric or null
                ' values are compared as text. A null becomes an empty string.
                hoa = rs.Fields(("Potancil")).Value.ToString
                If hoa <> hod Then
                    myform.MSHFlexGrid1.set_TextMatrix(i, 1, rs.Fields(("Potancil")).Value)
                    myform.MSHFlexGrid1.Row = i
                    myform.MSHFlexGrid1.Col = 1
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    myform.MSHFlexGrid1.CellFontUnderline = True
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    i = i + 1
                End If
                hod = rs.Fields(("Potancil")).Value.ToString
            End If

            ' The product row goes into row i, which is the row just after any heading written
            ' above. Column 0 gets pno1 and column 13 gets pno.
            myform.MSHFlexGrid1.set_TextMatrix(i, 0, rs.Fields(("pno1")).Value)
            myform.MSHFlexGrid1.set_TextMatrix(i, 1, rs.Fields(("pname")).Value)
            ' Str puts a leading space before non-negative numbers, which is why each part is
            ' trimmed. For example, pack1 10 and pack2 15 become "10 * 15".
            myform.MSHFlexGrid1.set_TextMatrix(i, 2, LTrim(RTrim(Str(rs.Fields(("pack1")).Value))) & " * " & LTrim(RTrim(Str(rs.Fields(("pack2")).Value))))
            If IsDBNull(rs.Fields(("unitname")).Value) = False Then
                myform.MSHFlexGrid1.set_TextMatrix(i, 3, rs.Fields(("unitname")).Value)
            End If
            myform.MSHFlexGrid1.set_TextMatrix(i, 4, rs.Fields(("groupname")).Value)
            If IsDBNull(rs.Fields(("company1")).Value) = False Then
                myform.MSHFlexGrid1.set_TextMatrix(i, 5, rs.Fields(("company1")).Value)
            End If
            ' The purchase rate sits inside the mfg check. Column 7 is filled only for products
            ' whose mfg is not null, even when purchaserate has a value.
            If IsDBNull(rs.Fields(("mfg")).Value) = False Then
                myform.MSHFlexGrid1.set_TextMatrix(i, 6, rs.Fields(("mfg")).Value)
                If IsDBNull(rs.Fields(("purchaserate")).Value) = False Then
                    myform.MSHFlexGrid1.set_TextMatrix(i, 7, DecimalUpto24Num(rs.Fields(("purchaserate")).Value))
                End If
            End If
            If IsDBNull(rs.Fields(("salerate")).Value) = False Then
                myform.MSHFlexGrid1.set_TextMatrix(i, 8, DecimalUpto24Num(rs.Fields(("salerate")).Value))
            End If
            ' MRP is always shown with two decimals. For example, 12.5 becomes "12.50" and 0
            ' becomes "0.00".
            myform.MSHFlexGrid1.set_TextMatrix(i, 9, Format(rs.Fields(("mrp")).Value, "########0.00"))
            If IsDBNull(rs.Fields(("traderate")).Value) = False Then
                myform.MSHFlexGrid1.set_TextMatrix(i, 10, DecimalUpto24Num(rs.Fields(("traderate")).Value))
            End If
            If IsDBNull(rs.Fields(("instrate")).Value) = False Then
                myform.MSHFlexGrid1.set_TextMatrix(i, 11, DecimalUpto24Num(rs.Fields(("instrate")).Value))
            End If
            If IsDBNull(rs.Fields(("msrrate")).Value) = False Then
                myform.MSHFlexGrid1.set_TextMatrix(i, 12, DecimalUpto24Num(rs.Fields(("msrrate")).Value))
            End If
            If IsDBNull(rs.Fields(("pno")).Value) = False Then
                myform.MSHFlexGrid1.set_TextMatrix(i, 13, rs.Fields(("pno")).Value)
            End If

            If IsDBNull(rs.Fields(("Rack")).Value) = False Then
                myform.MSHFlexGrid1.set_TextMatrix(i, 14, rs.Fields(("Rack")).Value)
            End If
            ' Only G and S, in either case, are mapped to Goods and Service. Any other code leaves
            ' column 16 blank.
            If IsDBNull(rs.Fields(("producttype")).Value) = False Then
                If UCase(rs.Fields(("producttype")).Value) = "G" Then
                    myform.MSHFlexGrid1.set_TextMatrix(i, 16, "Goods")
                Else
                    If UCase(rs.Fields(("producttype")).Value) = "S" Then
                        myform.MSHFlexGrid1.set_TextMatrix(i, 16, "Service")
                    End If
                End If
            End If
            If IsDBNull(rs.Fields(("PURTAXRETAIL")).Value) = False Then
                myform.MSHFlexGrid1.set_TextMatrix(i, 18, rs.Fields(("PURTAXRETAIL")).Value)
            End If
            If IsDBNull(rs.Fields(("SaleTaxRetail")).Value) = False Then
                myform.MSHFlexGrid1.set_TextMatrix(i, 19, rs.Fields(("SaleTaxRetail")).Value)
            End If
            ' Categories 0 and 1 both show "Gst Applicable", and 2 to 5 map to their own labels. A
            ' value outside 0 to 5 leaves column 17 blank.
            If Val(rs.Fields(("gstProdCategory")).Value) = 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(i, 17, "Gst Applicable")
            ElseIf Val(rs.Fields(("gstProdCategory")).Value) = 1 Then
                myform.MSHFlexGrid1.set_TextMatrix(i, 17, "Gst Applicable")
            ElseIf Val(rs.Fields(("gstProdCategory")).Value) = 2 Then
                myform.MSHFlexGrid1.set_TextMatrix(i, 17, "Nil Rated")
            ElseIf Val(rs.Fields(("gstProdCategory")).Value) = 3 Then
                myform.MSHFlexGrid1.set_TextMatrix(i, 17, "Exempted")
            ElseIf Val(rs.Fields(("gstProdCategory")).Value) = 4 Then
                myform.MSHFlexGrid1.set_TextMatrix(i, 17, "Non Gst")
            ElseIf Val(rs.Fields(("gstProdCategory")).Value) = 5 Then
                myform.MSHFlexGrid1.set_TextMatrix(i, 17, "Zero Rated")
            End If
            ' Column 21 shows False for 0 and True for 1, and stays blank for anything else.
            If Val(rs.Fields(("DEEMEDEXPORT")).Value) = 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(i, 21, "False")
            ElseIf Val(rs.Fields(("DEEMEDEXPORT")).Value) = 1 Then
                myform.MSHFlexGrid1.set_TextMatrix(i, 21, "True")
            End If
            If IsDBNull(rs.Fields(("ImgProductPath")).Value) = False Then
                myform.MSHFlexGrid1.set_TextMatrix(i, 22, rs.Fields(("ImgProductPath")).Value)
            End If
            ' The ITC codes differ from DEEMEDEXPORT: 1 shows True and 2 shows False, so an ITC
            ' value of 0 leaves column 20 blank.
            If Val(rs.Fields(("ITC")).Value) = 1 Then
                myform.MSHFlexGrid1.set_TextMatrix(i, 20, "True")
            ElseIf Val(rs.Fields(("ITC")).Value) = 2 Then
                myform.MSHFlexGrid1.set_TextMatrix(i, 20, "False")
            End If

            ' Column 15 has the HSN header but is filled from the prodpack field.
            If IsDBNull(rs.Fields(("prodpack")).Value) = False Then
                myform.MSHFlexGrid1.set_TextMatrix(i, 15, rs.Fields(("PRODPACK")).Value)
            End If
            ' The row is added before i advances, so the next heading or product row always has a
            ' row to write into.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            i = i + 1
            rs.MoveNext()
        Loop
        ' Reaching this point means the loop ran to EOF, or never entered it on an empty result.
        ' The recordset is closed only if it is still open.
        If IsNothing(rs) = False Then
            If rs.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs.Close()
            End If
            rs = Nothing
        End If
        ' One extra row is added before the total, so one row stays empty between the last product
        ' and the total. Example for stype 1 with 3 products: i ends the loop at 4 with Rows 6.
        ' This step makes Rows 7 and i 5, so rows 1 to 3 hold data, row 4 is empty and row 5 is
        ' the total.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        i = i + 1
        myform.MSHFlexGrid1.set_TextMatrix(i, 1, "G TOTAL : ")
        myform.MSHFlexGrid1.Row = i
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True
        ' The value is i - 2, computed from the row index rather than from a record count. In the
        ' stype 1 example above, that is 5 - 2 = 3, matching the three products.
        myform.MSHFlexGrid1.set_TextMatrix(i, 2, i - 2)
        myform.MSHFlexGrid1.Row = i
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True
        ' The columns are counted from the right end. With 23 columns, Cols - 7 to Cols - 1 cover
        ' columns 16 to 22, which are set to alignment 1 after the data has been written.
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.get_Cols - 7, 1)
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.get_Cols - 7, 1)
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.get_Cols - 6, 1)
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.get_Cols - 6, 1)
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.get_Cols - 5, 1)
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.get_Cols - 5, 1)
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.get_Cols - 4, 1)
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.get_Cols - 4, 1)
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.get_Cols - 3, 1)
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.get_Cols - 3, 1)
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.get_Cols - 2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.get_Cols - 2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.get_Cols - 1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(myform.MSHFlexGrid1.get_Cols - 1, 1)
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        i = i + 1
        ' The show or hide choice is made here and repeated after logging. Whatever WriteUserlog
        ' or pmsCloseProcess does to the form, it ends in the state that letterformat asks for.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' The progress window opened on the first record is closed here. For an empty result it
        ' was never opened, and flag is still its default of 0.
        pmsCloseProcess(flag)
        ' The log entry uses the final window caption and at most the first 200 characters of
        ' Label3. Both depend on stype, as set inside the loop.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' The connection is closed only here or on the cancel path. On a normal run it stays open
        ' until all grid writing and logging are done.
        strConnection.Close()
        rs = Nothing
        System.GC.Collect()
    End Sub

End Class
