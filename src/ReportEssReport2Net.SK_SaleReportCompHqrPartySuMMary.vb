Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports VB6 = Microsoft.VisualBasic.Compatibility
Imports Microsoft.VisualBasic.Compatibility


Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Builds a cross-tab of sale amounts. There is one column per company found by the p_qry4
    ''' query and a last TOTAL column. Under each yellow HQtr row there is one row per party, whose
    ''' cells add up the grouped amounts from p_qry3. Both queries place p_Dt1, p_Dt2, P_TCOMP and
    ''' P_THQR directly into the SQL text. HQtr totals and a grand total come from two per-column
    ''' arrays kept alongside the grid.
    ''' </summary>
    Public Sub SK_SaleReportCompHqrPartySuMMary(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TCOMP As String, ByVal P_THQR As String, ByVal P_RTYPE As Integer, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        On Error Resume Next
        Dim Ijk As Object
        Dim errlog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim p_qry1 As String, p_qry2 As String, p_qry6 As String, p_qry10 As String, p_qry11 As String, p_qry12 As String, p_qry3 As String, p_qry4 As String
        Dim L_uname As String, p_pname As String, p_pcode As String, tmp_mssg As String, p_Party As String, p_Compo As String
        Dim full_chr_umvat As Double, p_Amount As Double, nt As Double, top_chr_umvat As Double
        Dim N1 As Integer, k As Integer, N2 As Integer, nr As Integer, nc As Integer, ct As Integer
        Dim CHK_colval_name As String
        Dim row_no As Long
        Dim Tot_colsval_nameamt() As Double
        Dim Tot_colsvalamt() As Double
        Dim rs1 As New ADODB.Recordset
        ''''''''''''''''''form change''''''''''''''''''
        With myform
            .Label3.Font = New Drawing.Font(.Label3.Font.name.ToString, .Label3.Font.size, Drawing.FontStyle.Bold)
            .Text = "|| HQtr Wise Party [Summary] Company Sale Report ||"
            If cdt1 = h_cdt1 Then
                .Label3.Text = "HQtr Party Wise Sale Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            Else
                .Label3.Text = "HQtr Party Wise Sale Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            End If
            ' LetterFormat other than 0 keeps the form hidden while the grid is still built.
            If LetterFormat = 0 Then
                .Show()
            Else
                .Hide()
            End If
            ' The progress bar opens before the queries. A True from JK_ReSetProgressbar stops the
            ' report here, on each record and once after the loop.
            JK_ShowProgressbar("HQtr Wise Party [Summary] Company Sale", "Preparing...", myform, 0, 0, "")
            If JK_ReSetProgressbar("HQtr Wise Party [Summary] Company Sale", "Preparing...", 0, 0, "", -1) = True Then
                JK_CloseProgressbar()
                cn.Close()
                Exit Sub
            Else : End If
        End With
        ' Every working variable starts cleared; an empty L_uname and k = 0 mark that no HQtr row
        ' has been written yet.
        p_qry1 = "" : p_qry2 = "" : p_qry6 = "" : p_qry10 = "" : p_qry11 = "" : p_qry12 = "" : p_qry3 = "" : L_uname = "" : p_qry4 = "" : p_pname = "" : p_pcode = "" : tmp_mssg = "" : p_Party = "" : p_Compo = ""
        N1 = 0 : k = 0 : N2 = 0 : nr = 0 : nc = 0 : ct = 0
        full_chr_umvat = 0 : p_Amount = 0 : top_chr_umvat = 0 : nt = 0
        ' With HQtr codes given, every query uses inner joins and filters on the district numbers,
        ' so parties without a matching district are left out. With P_THQR blank, the else branch
        ' uses left joins and no district filter, so such parties stay in with a null district.
        If Not LTrim(RTrim(P_THQR)) = "" Then
            ' p_qry1 and p_qry2 sum Sale lines per company, HQtr and party; p_qry1 carries one
            ' more condition on Product.Pno1. The dates go between # marks as date literals.
            ' P_TCOMP and P_THQR are placed into In lists as given, so they must be
            ' comma-separated numbers.
            p_qry1 = "Select Party.Pname As Company,Party.Pcode As Compno,district.districtname As district,Party_1.Pname As Party" & _
                     " ,Sum(Saledetail.Quantity * Saledetail.rate - Saledetail.discount) As Amount " & _
                     "From ((((Sale INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno" & _
                     ") INNER JOIN Product On Saledetail.Pno1 = Product.Pno1) INNER JOIN Party On Prod" & _
                     "uct.Company = Party.Pcode) INNER JOIN Party As Party_1 On Sale.Pcode = Party_1.P" & _
                     "code) INNER JOIN district On Party_1.Partydistrict = district.districtno Where S" & _
                     "ale.Invdate Between #" & p_Dt1 & "#" & " And #" & p_Dt2 & "# And Party.PCODE In (" & P_TCOMP & ")" & " And district.districtnO In (" & P_THQR & ")" & " And val(Product.Pno1) = '0' Group By Party.Pname,Party.Pcode,district.districtname,Party_1.Pname"
            p_qry2 = "Select Party.Pname As Company,Party.Pcode As Compno,district.districtname As district,Party_1.Pname As Party" & _
                     " ,Sum(Saledetail.Quantity * Saledetail.rate - Saledetail.discount) As Amount " & _
                     "From ((((Sale INNER JOIN Saledetail On Sale.Invno = Saledetail.Invno" & _
                     ") INNER JOIN Product On Saledetail.Pno1 = Product.Pno1) INNER JOIN Party On Prod" & _
                     "uct.Company = Party.Pcode) INNER JOIN Party As Party_1 On Sale.Pcode = Party_1.P" & _
                     "code) INNER JOIN district On Party_1.Partydistrict = district.districtno" & _
                     " Where Sale.Invdate Between #" & p_Dt1 & "#" & " And #" & p_Dt2 & "# And Party.PCODE In (" & P_TCOMP & ")" & " And district.districtnO In (" & P_THQR & ")" & " Group By Party.Pname,Party.Pcode,district.districtname,Party_1.Pname"


            ' p_qry6 is the same grouping over Transferout and its detail lines.
            p_qry6 = "Select Party.Pname As Company,Party.Pcode As Compno,district.districtname As district,Party_1.Pname As Party" & _
                    ",Sum(Transferoutdetail.Quantity * Transferoutdetail.rate - Transferoutdetail.discount) As Amount " & _
                   "From ((((Transferout INNER JOIN Transferoutdetail On Transfer" & _
                     "out.Invno = Transferoutdetail.Invno) INNER JOIN Product On Transferoutdetail.Pno" & _
                     "1 = Product.Pno1) INNER JOIN Party On Product.Company = Party.Pcode) INNER JOIN " & _
                     "Party As Party_1 On Transferout.Pcode = Party_1.Pcode) INNER JOIN district On Pa" & _
                     "rty_1.Partydistrict = district.districtno" & _
                               " Where Transferout.Invdate Between #" & p_Dt1 & "#" & " And #" & p_Dt2 & "# And Party.PCODE In (" & P_TCOMP & ")" & " And district.districtnO In (" & P_THQR & ")" & " Group By Party.Pname,Party.Pcode,district.districtname,Party_1.Pname"


            ' p_qry10 to p_qry12 list the distinct companies (the Party alias joined through
            ' Product.Company) that become the grid columns. p_qry10 has no company or district
            ' filter.
            p_qry10 = "Select Distinct Party.Pname As Party,Party.Pcode As Pcode From ((((Sale INNER JOIN Sal" & _
                     "edetail On Sale.Invno = Saledetail.Invno) INNER JOIN Product On Saledetail.Pno1 " & _
                     "= Product.Pno1) INNER JOIN Party On Product.Company = Party.Pcode) INNER JOIN Pa" & _
                     "rty As Party_1 On Sale.Pcode = Party_1.Pcode) INNER JOIN district On Party_1.Par" & _
                     "tydistrict = district.districtno" & _
                             " Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Val(Product.Pno1) = '0'"
            p_qry11 = "Select Distinct Party.Pname As Party,Party.Pcode As Pcode From ((((Sale INNER JOIN Sal" & _
                     "edetail On Sale.Invno = Saledetail.Invno) INNER JOIN Product On Saledetail.Pno1 " & _
                     "= Product.Pno1) INNER JOIN Party On Product.Company = Party.Pcode) INNER JOIN Pa" & _
                     "rty As Party_1 On Sale.Pcode = Party_1.Pcode) INNER JOIN district On Party_1.Par" & _
                     "tydistrict = district.districtno" & _
                             " Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And Party.PCODE In (" & P_TCOMP & ")" & " And district.districtnO In (" & P_THQR & ")"
            p_qry12 = "Select Distinct Party.Pname As Party,Party.Pcode As Pcode From ((((Transferout INNER JOIN " & _
                     "Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) INNER JOIN Pro" & _
                     "duct On Transferoutdetail.Pno1 = Product.Pno1) INNER JOIN Party On Product.Compa" & _
                     "ny = Party.Pcode) INNER JOIN Party As Party_1 On Transferout.Pcode = Party_1.Pco" & _
                     "de) INNER JOIN district On Party_1.Partydistrict = district.districtno" & _
                             " Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And Party.PCODE In (" & P_TCOMP & ")" & " And district.districtnO In (" & P_THQR & ")"

        Else
            p_qry1 = "Select Party.Pname As Company,Party.Pcode As Compno,district.districtname As district,Party_1.Pname As Party" & _
                     " ,Sum(Saledetail.Quantity * Saledetail.rate - Saledetail.discount) As Amount From " & _
                     "((((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno" & _
                     ") LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1) LEFT JOIN Party On Prod" & _
                     "uct.Company = Party.Pcode) LEFT JOIN Party As Party_1 On Sale.Pcode = Party_1.P" & _
                     "code) LEFT JOIN district On Party_1.Partydistrict = district.districtno" & _
                     " Where Sale.Invdate Between #" & p_Dt1 & "#" & " And #" & p_Dt2 & "# And Party.PCODE In (" & P_TCOMP & ")" & " And val(Product.Pno1) = '0' Group By Party.Pname,Party.Pcode,district.districtname,Party_1.Pname"
            p_qry2 = "Select Party.Pname As Company,Party.Pcode As Compno,district.districtname As district,Party_1.Pname As Party" & _
                     " ,Sum(Saledetail.Quantity * Saledetail.rate - Saledetail.discount) As Amount " & _
                     "From ((((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno" & _
                     ") LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1) LEFT JOIN Party On Prod" & _
                     "uct.Company = Party.Pcode) LEFT JOIN Party As Party_1 On Sale.Pcode = Party_1.P" & _
                     "code) LEFT JOIN district On Party_1.Partydistrict = district.districtno" & _
                     " Where Sale.Invdate Between #" & p_Dt1 & "#" & " And #" & p_Dt2 & "# And Party.PCODE In (" & P_TCOMP & ")" & " Group By Party.Pname,Party.Pcode,district.districtname,Party_1.Pname"


            p_qry6 = "Select Party.Pname As Company,Party.Pcode As Compno,district.districtname As district,Party_1.Pname As Party,Sum(Transferoutdetail.Quantity * Transferoutdetail.rate - Transferoutdetail.discount) As Amount " & _
                       "From ((((Transferout LEFT JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) LEFT JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Product.Company = Party.Pcode) LEFT JOIN Party As Party_1 On Transferout.Pcode = Party_1.Pcode) LEFT JOIN district On Party_1.Partydistrict = district.districtno" & _
                                  " Where Transferout.Invdate Between #" & p_Dt1 & "#" & " And #" & p_Dt2 & "# And Party.PCODE In (" & P_TCOMP & ")" & " Group By Party.Pname,Party.Pcode,district.districtname,Party_1.Pname"

            p_qry10 = "Select Distinct Party.Pname As Party,Party.Pcode As Pcode From ((((Sal" & _
                     "e LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Sa" & _
                     "ledetail.Pno1 = Product.Pno1) LEFT JOIN Party On Product.Company = Party.Pcode) " & _
                     "LEFT JOIN Party As Party_1 On Sale.Pcode = Party_1.Pcode) LEFT JOIN district On " & _
                     "Party_1.Partydistrict = district.districtno" & _
                             " Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And Val(Product.Pno1) = '0'"
            p_qry11 = "Select Distinct Party.Pname As Party,Party.Pcode As Pcode From ((((Sal" & _
                     "e LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Sa" & _
                     "ledetail.Pno1 = Product.Pno1) LEFT JOIN Party On Product.Company = Party.Pcode) " & _
                     "LEFT JOIN Party As Party_1 On Sale.Pcode = Party_1.Pcode) LEFT JOIN district On " & _
                     "Party_1.Partydistrict = district.districtno" & _
                             " Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And Party.PCODE In (" & P_TCOMP & ")"
            p_qry12 = "Select Distinct Party.Pname As Party,Party.Pcode As Pcode From ((((Trans" & _
                     "ferout LEFT JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Inv" & _
                     "no) LEFT JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) LEFT JOIN Party " & _
                     "On Product.Company = Party.Pcode) LEFT JOIN Party As Party_1 On Transferout.Pcod" & _
                     "e = Party_1.Pcode) LEFT JOIN district On Party_1.Partydistrict = district.distri" & _
                     "ctno" & _
                             " Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & " And Party.PCODE In (" & P_TCOMP & ")"
        End If
        ' UNION drops rows equal in all columns, so a group that p_qry1 and p_qry2 both return
        ' with the same amount appears only once. Each choice starts from p_qry1, a Sale query,
        ' and adds p_qry2 for type 1, p_qry6 for type 2 and both for type 3. The company lists
        ' follow the same pattern.
        If P_RTYPE = 1 Then
            p_qry3 = p_qry1 & " UNION " & p_qry2 & " Order By district,Party,Company"
            p_qry4 = p_qry10 & " UNION " & p_qry11 & " Order By Party"
        ElseIf P_RTYPE = 2 Then
            p_qry3 = p_qry1 & " UNION " & p_qry6 & " Order By district,Party,Company"
            p_qry4 = p_qry10 & " UNION " & p_qry12 & " Order By Party"
        ElseIf P_RTYPE = 3 Then
            p_qry3 = p_qry1 & " UNION " & p_qry2 & " UNION " & p_qry6 & " Order By district,Party,Company"
            p_qry4 = p_qry10 & " UNION " & p_qry11 & " UNION " & p_qry12 & " Order By Party"
        End If
        ' The company list is read first so that every column exists before any amount is placed.
        rs1 = Nothing : rs1 = New ADODB.Recordset : rs1.Open(p_qry4, cn, CursorTypeEnum.adOpenStatic)

        ' The grid starts with a single header column that holds the HQtr and party names.
        myform.MSHFlexGrid1.Clear()
        myform.MSHFlexGrid1.Rows = 1
        myform.MSHFlexGrid1.set_Cols(1)
        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "HQtr / PARTY NAME")
        myform.MSHFlexGrid1.set_ColWidth(0, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        ' Each company becomes a column headed by its name, with its code kept as ColData so that
        ' amounts can find it later; N1 counts these columns.
        While Not rs1.EOF
            nc = myform.MSHFlexGrid1.get_Cols()
            myform.MSHFlexGrid1.set_Cols(nc + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, nc, rs1("Party").Value)
            myform.MSHFlexGrid1.set_ColData(nc, rs1("Pcode").Value)
            myform.MSHFlexGrid1.set_ColWidth(nc, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(nc, 7) ' 7=center alignment
            myform.MSHFlexGrid1.set_ColAlignmentFixed(nc, 7)
            N1 = N1 + 1
            rs1.MoveNext()
        End While

        ' Row 1 is added here and left empty; the first HQtr row goes below it.
        nr = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = nr + 1
        If Not IsNothing(rs1) Then
            If rs1.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs1.Close()
            End If
            rs1 = Nothing
        End If


        ' The TOTAL column is always last, so the company columns run from 1 to Cols - 2.
        nc = myform.MSHFlexGrid1.get_Cols()
        myform.MSHFlexGrid1.set_Cols(nc + 1)

        myform.MSHFlexGrid1.set_TextMatrix(0, nc, "TOTAL")
        myform.MSHFlexGrid1.set_ColWidth(nc, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(nc, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(nc, 7)

        ' With 4 companies, in columns 1 to 4 with TOTAL in column 5, N1 becomes 5 and each array
        ' runs from 0 to 5, which is enough for index column - 1.
        If N1 > 0 Then
            N1 = N1 + 1
        End If
        ReDim Tot_colsval_nameamt(N1)
        ReDim Tot_colsvalamt(N1)
        ' The static cursor gives a record count. With no records, no data, HQtr or grand total
        ' rows are written.
        rs1 = Nothing : rs1 = New ADODB.Recordset : rs1.Open(p_qry3, cn, CursorTypeEnum.adOpenStatic)
        ct = rs1.RecordCount
        row_no = rs1.RecordCount
        If ct > 0 Then

            ' Each record is one company, HQtr and party group from p_qry3, arriving in HQtr,
            ' party, company order.
            While Not rs1.EOF
                If JK_ReSetProgressbar("HQtr Wise Party [Summary] Company Sale", "Preparing...", 0, 0, "", -1) = True Then
                    JK_CloseProgressbar()
                    rs1.Close()
                    cn.Close()
                    Exit Sub
                Else : End If
                ' A null or empty district is shown as BLANK HQR, the same label L_uname gets
                ' below, so the change test compares like with like.
                If Not IsDBNull(rs1.Fields("district").Value) AndAlso rs1.Fields("district").Value <> "" Then
                    p_pname = rs1.Fields("district").Value
                Else
                    p_pname = "BLANK HQR"
                End If
                ' A new HQtr first closes the previous one. k counts the party rows written under
                ' the current HQtr, so its total row appears only when it had more than one party.
                If p_pname <> L_uname Then
                    If k > 1 Then
                        nr = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = nr + 1
                        myform.MSHFlexGrid1.row = nr
                        myform.MSHFlexGrid1.col = 0
                        myform.MSHFlexGrid1.cellfontbold = True ' Bold
                        myform.MSHFlexGrid1.set_TextMatrix(nr, 0, "HQtr TOTAL : ")
                        full_chr_umvat = 0
                        ' Company columns take their totals from Tot_colsval_nameamt. The TOTAL
                        ' cell adds the formatted two-decimal texts, so it sums rounded figures.
                        For Ijk = 1 To myform.MSHFlexGrid1.get_Cols() - 2
                            myform.MSHFlexGrid1.row = nr
                            myform.MSHFlexGrid1.col = Ijk
                            myform.MSHFlexGrid1.cellfontbold = True ' Bold
                            ' Column Ijk reads array slot Ijk - 1; with 3 companies, slots 0 to 2
                            ' fill columns 1 to 3.
                            myform.MSHFlexGrid1.set_TextMatrix(nr, Ijk, Format(Val(Tot_colsval_nameamt(Ijk - 1)), "########0.00"))
                            full_chr_umvat = Val(full_chr_umvat) + Val(myform.MSHFlexGrid1.get_TextMatrix(nr, Ijk))
                        Next Ijk
                        top_chr_umvat = myform.MSHFlexGrid1.get_Cols() - 1
                        myform.MSHFlexGrid1.row = nr
                        myform.MSHFlexGrid1.col = top_chr_umvat
                        myform.MSHFlexGrid1.cellfontbold = True ' Bold
                        myform.MSHFlexGrid1.set_TextMatrix(nr, top_chr_umvat, Format(Val(full_chr_umvat), "########0.00"))
                    End If
                    ' For the first HQtr, k is 0 and nr still holds 1 from before the loop, so the
                    ' grid stays at 2 rows and the HQtr name lands in row 2. Later HQtrs first
                    ' gain an empty spacer row.
                    If k > 0 Then
                        nr = myform.MSHFlexGrid1.Rows
                    End If
                    myform.MSHFlexGrid1.Rows = nr + 1
                    nr = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = nr + 1
                    ' N2 counts HQtr rows for the grand total test below.
                    myform.MSHFlexGrid1.set_TextMatrix(nr, 0, p_pname)
                    N2 = N2 + 1
                    myform.MSHFlexGrid1.Row = nr
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.CellBackColor = Drawing.Color.Yellow
                    ' Clearing k, the last party name and the HQtr totals starts the new HQtr
                    ' fresh, while Tot_colsvalamt keeps running for the grand total.
                    k = 0
                    p_Party = ""
                    p_pcode = ""
                    For Ijk = LBound(Tot_colsval_nameamt) To UBound(Tot_colsval_nameamt)
                        Tot_colsval_nameamt(Ijk) = 0

                    Next
                End If
                If Not IsDBNull(rs1.Fields("district").Value) AndAlso rs1.Fields("district").Value <> "" Then
                    L_uname = rs1.Fields("district").Value
                Else
                    L_uname = "BLANK HQR"
                End If
                ' p_pcode holds the previous record's party name, not a code. Records for the same
                ' party share one row. A new name opens a row with 0.00 in every company column
                ' and in TOTAL.
                p_Party = rs1.Fields("Party").Value
                If p_Party <> p_pcode Then
                    nr = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = nr + 1
                    myform.MSHFlexGrid1.set_TextMatrix(nr, 0, rs1("Party").Value)
                    k = k + 1
                    For Ijk = 1 To myform.MSHFlexGrid1.get_Cols() - 1
                        myform.MSHFlexGrid1.set_TextMatrix(nr, Ijk, "0.00")
                    Next Ijk
                End If

                p_pcode = rs1.Fields("Party").Value
                p_Compo = rs1.Fields("Compno").Value
                ' A null amount, or one of 0 or below, adds nothing.
                If Not IsDBNull(rs1("Amount").Value) AndAlso rs1("Amount").Value > 0 Then
                    p_Amount = rs1("Amount").Value
                Else
                    p_Amount = 0
                End If

                ' The company column is found by matching ColData to the numeric company code, and
                ' the first match wins.
                For Ijk = 1 To myform.MSHFlexGrid1.get_Cols() - 1
                    If myform.MSHFlexGrid1.get_ColData(Ijk) = Val(p_Compo) Then
                        top_chr_umvat = Ijk
                        Exit For
                    End If
                Next
                ' The cell is added to and then reformatted to two decimals: 150.00 plus 49.5
                ' shows 199.50.
                myform.MSHFlexGrid1.set_TextMatrix(nr, top_chr_umvat, Val(myform.MSHFlexGrid1.get_TextMatrix(nr, top_chr_umvat)) + Val(p_Amount))
                myform.MSHFlexGrid1.set_TextMatrix(nr, top_chr_umvat, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(nr, top_chr_umvat)), "########0.00"))
                ' The same amount goes into the HQtr total and the grand total at index column -
                ' 1.
                Tot_colsval_nameamt(top_chr_umvat - 1) = Val(Tot_colsval_nameamt(top_chr_umvat - 1)) + Val(p_Amount)

                Tot_colsvalamt(top_chr_umvat - 1) = Val(Tot_colsvalamt(top_chr_umvat - 1)) + Val(p_Amount)

                ' Each amount also adds to the party's TOTAL cell in the last column.
                top_chr_umvat = myform.MSHFlexGrid1.get_Cols() - 1
                myform.MSHFlexGrid1.set_TextMatrix(nr, top_chr_umvat, Val(myform.MSHFlexGrid1.get_TextMatrix(nr, top_chr_umvat)) + Val(p_Amount))
                myform.MSHFlexGrid1.set_TextMatrix(nr, top_chr_umvat, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(nr, top_chr_umvat)), "########0.00"))

                CHK_colval_name = p_pname & "-" & p_Party
                rs1.MoveNext()
            End While
            ' One more cancel check runs after the last record, before the closing totals.
            If JK_ReSetProgressbar("HQtr Wise Party [Summary] Company Sale", "Preparing...", 0, 0, "", -1) = True Then
                JK_CloseProgressbar()
                rs1.Close()
                cn.Close()
                Exit Sub
            Else : End If
            ' The last HQtr gets its total here, under the same more-than-one-party rule as above.
            If k > 1 Then
                nr = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = nr + 1
                myform.MSHFlexGrid1.row = nr
                myform.MSHFlexGrid1.col = 0
                myform.MSHFlexGrid1.cellfontbold = True ' Bold
                myform.MSHFlexGrid1.set_TextMatrix(nr, 0, "HQtr TOTAL : ")
                full_chr_umvat = 0
                For Ijk = 1 To myform.MSHFlexGrid1.get_Cols() - 2
                    myform.MSHFlexGrid1.row = nr
                    myform.MSHFlexGrid1.col = Ijk
                    myform.MSHFlexGrid1.cellfontbold = True ' Bold
                    myform.MSHFlexGrid1.set_TextMatrix(nr, Ijk, Format(Val(Tot_colsval_nameamt(Ijk - 1)), "########0.00"))
                    full_chr_umvat = Val(full_chr_umvat) + Val(myform.MSHFlexGrid1.get_TextMatrix(nr, Ijk))
                Next Ijk
                top_chr_umvat = myform.MSHFlexGrid1.get_Cols() - 1
                myform.MSHFlexGrid1.row = nr
                myform.MSHFlexGrid1.col = top_chr_umvat
                myform.MSHFlexGrid1.cellfontbold = True ' Bold
                myform.MSHFlexGrid1.set_TextMatrix(nr, top_chr_umvat, Format(Val(full_chr_umvat), "########0.00"))
            End If
            ' The grand total appears only when more than one HQtr was written. Two rows are added
            ' so that an empty row separates it, and its cells are yellow rather than bold.
            If N2 > 1 Then
                nr = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = nr + 1
                nr = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = nr + 1
                myform.MSHFlexGrid1.row = nr
                myform.MSHFlexGrid1.col = 0
                myform.MSHFlexGrid1.cellbackcolor = Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(nr, 0, "G TOTAL : ")
                full_chr_umvat = 0
                ' Columns read Tot_colsvalamt, and the TOTAL cell again adds the formatted company
                ' figures.
                For Ijk = 1 To myform.MSHFlexGrid1.get_Cols() - 2
                    myform.MSHFlexGrid1.row = nr
                    myform.MSHFlexGrid1.col = Ijk
                    myform.MSHFlexGrid1.cellbackcolor = Drawing.Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(nr, Ijk, Format(Val(Tot_colsvalamt(Ijk - 1)), "########0.00"))
                    full_chr_umvat = Val(full_chr_umvat) + Val(myform.MSHFlexGrid1.get_TextMatrix(nr, Ijk))
                Next Ijk

                top_chr_umvat = myform.MSHFlexGrid1.get_Cols() - 1
                myform.MSHFlexGrid1.row = nr
                myform.MSHFlexGrid1.col = top_chr_umvat
                myform.MSHFlexGrid1.cellbackcolor = Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(nr, top_chr_umvat, Format(Val(full_chr_umvat), "########0.00"))
            End If
        End If

        ' rs1 is closed here only if still open; the cancel exits above close it themselves.
        If Not IsNothing(rs1) Then
            If rs1.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs1.Close()
            End If
            rs1 = Nothing
        End If
        ' An extra empty row goes at the end, and row 0 stays fixed as the header.
        myform.MSHFlexGrid1.Row = 1
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.FixedRows = 1
        JK_CloseProgressbar()
        ' The log gets the caption and up to 200 characters of the label text.
        WriteUserlog(myform.Text, Mid(CStr(myform.Label3.Text), 1, 200), constring, LoginOperator)
        cn.Close()
        rs1 = Nothing : GC.Collect()
    End Sub

End Class
