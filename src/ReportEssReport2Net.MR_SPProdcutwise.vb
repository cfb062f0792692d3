Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Company/Product Wise Debit Register: what the salesmen in P_TSalesman (party codes, e.g.
    ''' "12,15") sold between cdt1 and cdt2, one row per product under its company heading, with a
    ''' TOTAL row per company and a GRAND TOTAL row. BST 1 takes sales and transfers out, 2 sales
    ''' only, 3 transfers out only. A line's salesman is its own salespersonno, or the invoice's
    ''' when that is null or 0, as in the selection dialog. ptype2 (sales) and PType3 (transfers
    ''' out) take off the returns booked against the chosen salesmen's invoices of the period
    ''' (invoice salesman). PType1 0 counts free in the net weight; allPName 1 shows the net
    ''' quantity as cases-loose. P_TGroupNames, given by MR_SPGroupProdcutwise as quoted group
    ''' names, keeps only those product groups and heads the rows by group; empty names keep all
    ''' groups. p_Dt1, p_Dt2 and origDate are not read.
    ''' </summary>
    Public Sub MR_SPProdcutwise(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TSalesman As String, ByVal PType1 As Double, ByVal ptype2 As Double, ByVal PType3 As Double, ByVal BST As Integer, ByVal allPName As Integer, ByVal origDate As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0, Optional ByVal pmsUseFastMode As Boolean = False, Optional ByVal P_TGroupNames As String = "")
        On Error Resume Next
        Dim errLog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim t, c, n, Pbar As Integer
        Dim tbl() As String = {"sale", "transferout"}
        Dim retTbl() As String = {"salesreturndetail", "toutreturndetail"}
        Dim useRet() As Boolean = {ptype2 = 1 And BST <> 3, PType3 = 1 And BST <> 2}
        Dim grpMode As Boolean = (P_TGroupNames <> "")

        Dim codes As List(Of Object) = PartyCodeValues(P_TSalesman)
        ' A salesman list that is not plain codes (PartyCodeValues throws) gives no report.
        If codes Is Nothing Then Exit Sub
        Dim marks As String = ""
        For c = 1 To codes.Count
            marks = marks & IIf(c = 1, "?", ",?")
        Next
        Dim groups As New List(Of Object)
        Dim grpMarks As String = ""
        Dim names As List(Of Object) = Nothing
        If grpMode Then names = PartyCodeValues(P_TGroupNames)
        If Not names Is Nothing Then
            For Each g As Object In names
                If CStr(g) <> "" Then
                    groups.Add(CStr(g))
                    grpMarks = grpMarks & IIf(grpMarks = "", "?", ",?")
                End If
            Next
        End If

        ' Returns: the chosen salesmen's invoices of the period go into Temp (dlong 1 sale, 2
        ' tout), and each product's returned quantity and amount against them are totalled.
        Dim retQty As New Dictionary(Of Long, Double)
        Dim retAmt As New Dictionary(Of Long, Double)
        Dim rs As New ADODB.Recordset
        If useRet(0) Or useRet(1) Then
            rs.Open("Delete From Temp", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            For t = 0 To 1
                If useRet(t) Then
                    Dim tc As New ADODB.Command
                    tc.ActiveConnection = cn
                    tc.CommandText = "INSERT INTO Temp (dstring, dlong) SELECT h.invno, " & (t + 1) & " FROM " & tbl(t) & " AS h WHERE h.invdate Between ? And ? And h.salespersonno In (" & marks & ")"
                    tc.Parameters.Append(tc.CreateParameter("", ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, 0, cdt1))
                    tc.Parameters.Append(tc.CreateParameter("", ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, 0, cdt2))
                    AppendPartyParams(tc, codes)
                    rs = New ADODB.Recordset
                    rs.Open(tc, , ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    PmsLoadSalesmanProductReturnTotals(cn, "SELECT r.pno1 AS pno1, Sum(r.quantity) AS ss, Sum(r.amount) AS sss FROM " & retTbl(t) & " AS r WHERE r.creditno In (SELECT temp.dstring FROM temp WHERE temp.dlong = " & (t + 1) & ") GROUP BY r.pno1", retQty, retAmt)
                End If
            Next
        End If

        ' Sales: one row per heading and product, from the sale and/or transfer-out lines.
        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = cn
        Dim parts As String = ""
        For t = 0 To 1
            If BST = 1 Or BST = t + 2 Then
                If parts <> "" Then parts = parts & " UNION ALL "
                parts = parts & "SELECT d.pno1 AS pno1, d.quantity AS qty, d.freequantity AS free, d.amount AS amt FROM " & tbl(t) & "detail AS d INNER JOIN " & tbl(t) & " AS h ON d.invno = h.invno WHERE h.invdate Between ? And ? And IIf(IsNull(d.salespersonno) Or d.salespersonno = 0, h.salespersonno, d.salespersonno) In (" & marks & ")"
                cmd.Parameters.Append(cmd.CreateParameter("", ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, 0, cdt1))
                cmd.Parameters.Append(cmd.CreateParameter("", ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, 0, cdt2))
                AppendPartyParams(cmd, codes)
            End If
        Next
        Dim headFld As String = IIf(grpMode, "product.groupname", "party.pname")
        Dim grpWhere As String = ""
        If groups.Count > 0 Then
            grpWhere = " WHERE product.groupname In (" & grpMarks & ")"
            AppendPartyParams(cmd, groups)
        End If
        cmd.CommandText = "SELECT " & headFld & " AS head, x.pno1 AS pno1, product.pname AS pname, product.weight AS weight, product.noofcase AS noofcase, Sum(x.qty) AS qty, Sum(x.free) AS free, Sum(x.amt) AS amt" & _
                          " FROM ((" & parts & ") AS x LEFT JOIN product ON x.pno1 = product.pno1) LEFT JOIN party ON product.company = party.pcode" & grpWhere & _
                          " GROUP BY " & headFld & ", x.pno1, product.pname, product.weight, product.noofcase ORDER BY " & headFld & ", product.pname, x.pno1"

        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString(), myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "Company/Product Wise Debit Register"
        myform.Label3.Text = IIf(grpMode, "Group", "Company") & "/Product Wise Debit Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Dim hd() As String = {"PRODUCT", "QTY", "FREE", "RET QTY", "NET QTY", "CASES", "NET WT", "AMOUNT", "RET AMT", "NET AMT"}
        myform.MSHFlexGrid1.Rows = 1
        myform.MSHFlexGrid1.set_Cols(10)
        For c = 0 To 9
            myform.MSHFlexGrid1.set_TextMatrix(0, c, hd(c))
            myform.MSHFlexGrid1.set_ColWidth(c, IIf(c = 0, 3000, 1200))
            myform.MSHFlexGrid1.set_ColAlignment(c, IIf(c = 0, 1, 7))
        Next

        rs = New ADODB.Recordset
        rs.Open(cmd, , ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        Dim v(9), tot(9), gt(9) As Double
        Dim head As String = Nothing
        Dim h As String
        If pmsUseFastMode Then myform.MSHFlexGrid1.Redraw = False
        Do While rs.State = ADODB.ObjectStateEnum.adStateOpen AndAlso Not rs.EOF
            If letterformat = 0 Then
                If rs.AbsolutePosition = 1 Then
                    Pbar = pmsSetProcess("Please Wait !!! Preparing Report.....", myform.Label3.Text)
                ElseIf pmsUseFastMode = False OrElse rs.AbsolutePosition Mod 25 = 0 Then
                    If pmsProcessStatus(Pbar, "") Then
                        If pmsUseFastMode Then myform.MSHFlexGrid1.Redraw = True
                        pmsCloseProcess(Pbar)
                        cn.Close()
                        Exit Sub
                    End If
                End If
            End If
            h = IIf(IsDBNull(rs.Fields("head").Value), "BLANK", rs.Fields("head").Value)
            If head Is Nothing OrElse h <> head Then
                If Not head Is Nothing Then
                    PmsDebitRegisterRow(myform, "TOTAL : ", tot, "", True)
                    Array.Clear(tot, 0, 10)
                End If
                head = h
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 0, h)
                myform.MSHFlexGrid1.Row = myform.MSHFlexGrid1.Rows - 1
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.CellFontBold = True
            End If
            v(1) = PmsNumOrZero(rs.Fields("qty").Value)
            v(2) = PmsNumOrZero(rs.Fields("free").Value)
            v(7) = PmsNumOrZero(rs.Fields("amt").Value)
            PmsGetSalesmanProductReturnTotal(CLng(rs.Fields("pno1").Value), retQty, retAmt, v(3), v(8))
            v(4) = v(1) - v(3)
            v(6) = (v(4) + IIf(PType1 = 0, v(2), 0)) * PmsNumOrZero(rs.Fields("weight").Value)
            v(9) = v(7) - v(8)
            PmsDebitRegisterRow(myform, rs.Fields("pname").Value & "", v, IIf(allPName = 1, CaseConvFull(PmsNumOrZero(rs.Fields("noofcase").Value), v(4)), ""), False)
            For c = 1 To 9
                tot(c) = tot(c) + v(c)
                gt(c) = gt(c) + v(c)
            Next
            n = n + 1
            rs.MoveNext()
        Loop
        If Not head Is Nothing Then
            PmsDebitRegisterRow(myform, "TOTAL : ", tot, "", True)
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            PmsDebitRegisterRow(myform, "GRAND TOTAL : " & n, gt, "", True)
        End If
        If pmsUseFastMode Then myform.MSHFlexGrid1.Redraw = True
        myform.MSHFlexGrid1.FixedRows = 1
        rs.Close()
        pmsCloseProcess(Pbar)
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        cn.Close()
    End Sub

    ''' <summary>
    ''' Adds one row: the caption in column 0, quantities (1 to 4) without trailing zeros, the
    ''' cases text in 5, the weight and amounts (6 to 9) with two decimals. Total rows are bold.
    ''' </summary>
    Private Sub PmsDebitRegisterRow(ByVal myform As Object, ByVal caption As String, ByVal v() As Double, ByVal cases As String, ByVal bold As Boolean)
        On Error Resume Next
        Dim c As Integer
        Dim r As Integer = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = r + 1
        myform.MSHFlexGrid1.set_TextMatrix(r, 0, caption)
        For c = 1 To 9
            If c = 5 Then
                myform.MSHFlexGrid1.set_TextMatrix(r, c, cases)
            Else
                myform.MSHFlexGrid1.set_TextMatrix(r, c, Format(v(c), IIf(c < 5, "########0.###", "########0.00")))
            End If
        Next
        If bold Then
            myform.MSHFlexGrid1.Row = r
            For c = 0 To 9
                myform.MSHFlexGrid1.Col = c
                myform.MSHFlexGrid1.CellFontBold = True
            Next
        End If
    End Sub

    ''' <summary>A database value as a Double, with Null (or nothing) as 0.</summary>
    Private Function PmsNumOrZero(ByVal x As Object) As Double
        If x Is Nothing OrElse IsDBNull(x) Then Return 0
        Return CDbl(x)
    End Function

End Class
