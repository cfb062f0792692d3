Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' HQtr Wise Party [Detail] Company Sale Report: the detail form of
    ''' SK_SaleReportCompHqrPartySuMMary with the same selection. P_TCOMP holds the company pcodes
    ''' and P_THQR the HQtr (district) numbers, each joined with commas (an empty P_THQR takes every
    ''' HQtr); P_RTYPE is 1 sale, 2 transferout, 3 both. Under each HQtr and party it lists the
    ''' product lines of the bills dated cdt1 to cdt2, amount = quantity * rate - discount, with
    ''' party, HQtr and grand totals. h_cdt1 is not used.
    ''' </summary>
    Public Sub SK_SaleReportCompHqrPartyDetail(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TCOMP As String, ByVal P_THQR As String, ByVal P_RTYPE As Integer, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim rs As New ADODB.Recordset
        Dim sel, sql, cmarks, hmarks, hq As String, lasthq As String = "", lastparty As String = ""
        Dim comps() As String = Split(P_TCOMP, ",")
        Dim hqrs() As String = Split(P_THQR, ",")
        Dim i, p, nr, xitemno As Integer
        Dim qty, rate, amt As Double
        ' Index 0 is the party, 1 the HQtr and 2 the grand total; (n, 0) is quantity, (n, 1) amount.
        Dim tot(2, 1) As Double

        With myform
            .Label3.Font = New Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)
            .Text = "|| HQtr Wise Party [Detail] Company Sale Report ||"
            .Label3.Text = "HQtr Party Wise Sale Report [Detail] From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            ' With LetterFormat other than 0, the form stays hidden, yet the grid is still filled
            ' and logged as usual.
            If LetterFormat = 0 Then
                .Show()
            Else
                .Hide()
            End If
            ' The grid is reset to just the header row and eight columns before any data arrives,
            ' so rows from an earlier run are gone.
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 1
            .MSHFlexGrid1.set_Cols(8)
            Dim heads() As String = {"HQtr / PARTY NAME", "INV NO", "DATE", "COMPANY", "PRODUCT", "QTY", "RATE", "AMOUNT"}
            Dim widths() As Integer = {3000, 1500, 1100, 2500, 3000, 1200, 1200, 1500}
            For i = 0 To 7
                .MSHFlexGrid1.set_TextMatrix(0, i, heads(i))
                .MSHFlexGrid1.set_ColWidth(i, widths(i))
                ' The three numeric columns, 5 to 7, get alignment setting 7 for both data and
                ' header cells; the text columns get setting 1.
                .MSHFlexGrid1.set_ColAlignment(i, IIf(i >= 5, 7, 1))
                .MSHFlexGrid1.set_ColAlignmentFixed(i, IIf(i >= 5, 7, 1))
            Next
        End With

        ' There is one ? mark per company code: P_TCOMP "12,15,20" gives "?,?,?". hmarks is built
        ' the same way from P_THQR but is used only when P_THQR is not blank.
        cmarks = ""
        For i = 0 To UBound(comps)
            cmarks = cmarks & IIf(i = 0, "?", ",?")
        Next
        hmarks = ""
        For i = 0 To UBound(hqrs)
            hmarks = hmarks & IIf(i = 0, "?", ",?")
        Next
        ' {T} is replaced by Sale or Transferout below, so both halves have the same columns. The
        ' LEFT JOIN keeps parties with no matching district, shown as BLANK HQR, unless the HQtr
        ' filter drops them.
        sel = "Select District.Districtname As District,Party_1.Pname As Party,Party_1.Pcode As Pcode,{T}.Type As Type,{T}.Invno As Invno,{T}.Invdate As Invdate," &
              "Party.Pname As Company,Product.Pname As Product,{T}detail.Quantity As Qty,{T}detail.Rate As Rate,{T}detail.Discount As Discount" &
              " From (((({T} INNER JOIN {T}detail On {T}.Invno = {T}detail.Invno) INNER JOIN Product On {T}detail.Pno1 = Product.Pno1)" &
              " INNER JOIN Party On Product.Company = Party.Pcode) INNER JOIN Party As Party_1 On {T}.Pcode = Party_1.Pcode)" &
              " LEFT JOIN District On Party_1.Partydistrict = District.Districtno" &
              " Where {T}.Invdate Between ? And ? And Party.Pcode In (" & cmarks & ")"
        If Trim(P_THQR) <> "" Then sel = sel & " And District.Districtno In (" & hmarks & ")"
        sql = ""
        ' P_RTYPE 1 takes only the Sale select, 2 only the Transferout select, and 3 both, joined
        ' with Union All so that neither side's lines are merged away.
        If P_RTYPE <> 2 Then sql = Replace(sel, "{T}", "Sale")
        If P_RTYPE <> 1 Then sql = sql & IIf(sql = "", "", " Union All ") & Replace(sel, "{T}", "Transferout")
        ' The ordering applies to the whole union. The grid loop depends on it: all lines of one
        ' HQtr, and within it of one party code, must arrive together for the total rows to break
        ' at the right place.
        sql = sql & " Order By District,Party,Pcode,Invdate,Invno,Company,Product"
        ' Values must follow the order of the ? marks: dates, companies, then HQtrs, once per
        ' select. With 3 companies, 2 HQtrs and P_RTYPE 3, that is 2 x (2 + 3 + 2) = 14 values.
        Dim vals As New List(Of Object)
        For p = 1 To IIf(P_RTYPE = 3, 2, 1)
            vals.Add(cdt1)
            vals.Add(cdt2)
            For i = 0 To UBound(comps)
                ' Val turns each code text into a number; text that is not numeric becomes 0.
                vals.Add(Val(comps(i)))
            Next
            If Trim(P_THQR) <> "" Then
                For i = 0 To UBound(hqrs)
                    vals.Add(Val(hqrs(i)))
                Next
            End If
        Next
        rs = OpenWithParameters(cn, sql, vals.ToArray())

        With myform.MSHFlexGrid1
            While Not rs.EOF
                ' The first record opens the progress display. On every later record, a True from
                ' pmsProcessStatus ends the report, leaving the rows already written.
                If rs.AbsolutePosition = 1 Then
                    xitemno = pmsSetProcess("Please Wait !!! Preparing Report.....", "HQtr Wise Party [Detail] Company Sale")
                ElseIf pmsProcessStatus(xitemno, "") Then
                    pmsCloseProcess(xitemno)
                    cn.Close()
                    Exit Sub
                End If
                ' Appending "" turns a null district into an empty string, which then gets the
                ' BLANK HQR label.
                hq = rs.Fields("District").Value & ""
                If hq = "" Then hq = "BLANK HQR"
                ' A new HQtr gets a yellow row, a new party a bold row.
                If rs.AbsolutePosition = 1 OrElse hq <> lasthq Then
                    nr = .Rows
                    .Rows = nr + 1
                    .set_TextMatrix(nr, 0, hq)
                    .Row = nr
                    .Col = 0
                    .CellBackColor = Color.Yellow
                    ' HQtr totals restart with each new HQtr.
                    tot(1, 0) = 0 : tot(1, 1) = 0
                End If
                ' A party row also starts whenever the HQtr changes. Parties are told apart by
                ' Pcode, so two parties with the same name get separate blocks.
                If rs.AbsolutePosition = 1 OrElse hq <> lasthq OrElse CStr(rs.Fields("Pcode").Value) <> lastparty Then
                    nr = .Rows
                    .Rows = nr + 1
                    .set_TextMatrix(nr, 0, rs.Fields("Party").Value & "")
                    .Row = nr
                    .Col = 0
                    .CellFontBold = True
                    tot(0, 0) = 0 : tot(0, 1) = 0
                End If
                ' A null quantity, rate or discount counts as 0. The amount is quantity * rate -
                ' discount: 10 at 12.50 with a discount of 5 gives 120.00.
                qty = 0 : rate = 0 : amt = 0
                If Not IsDBNull(rs.Fields("Qty").Value) Then qty = rs.Fields("Qty").Value
                If Not IsDBNull(rs.Fields("Rate").Value) Then rate = rs.Fields("Rate").Value
                If Not IsDBNull(rs.Fields("Discount").Value) Then amt = -rs.Fields("Discount").Value
                amt = amt + qty * rate
                nr = .Rows
                .Rows = nr + 1
                ' The invoice cell joins the record type and number, so Sale and Transferout bills
                ' with the same number stay apart.
                .set_TextMatrix(nr, 1, rs.Fields("Type").Value & "-" & rs.Fields("Invno").Value)
                .set_TextMatrix(nr, 2, Format(rs.Fields("Invdate").Value, "dd/MM/yy"))
                .set_TextMatrix(nr, 3, rs.Fields("Company").Value & "")
                .set_TextMatrix(nr, 4, rs.Fields("Product").Value & "")
                .set_TextMatrix(nr, 5, Format(qty, "########0.##"))
                .set_TextMatrix(nr, 6, Format(rate, "########0.00"))
                .set_TextMatrix(nr, 7, Format(amt, "########0.00"))
                For i = 0 To 2
                    tot(i, 0) = tot(i, 0) + qty
                    tot(i, 1) = tot(i, 1) + amt
                Next
                lasthq = hq
                lastparty = CStr(rs.Fields("Pcode").Value)
                ' The next record is read now so the code can tell whether this was the last line
                ' of its party or HQtr before writing the totals.
                rs.MoveNext()
                ' After a party's last line comes its total; after a HQtr's last party the HQtr's
                ' total and one blank row.
                hq = ""
                ' The next HQtr name is worked out exactly as above, so the comparison with lasthq
                ' matches.
                If Not rs.EOF Then
                    hq = rs.Fields("District").Value & ""
                    If hq = "" Then hq = "BLANK HQR"
                End If
                If rs.EOF OrElse hq <> lasthq OrElse CStr(rs.Fields("Pcode").Value) <> lastparty Then
                    nr = .Rows
                    .Rows = nr + 1
                    .set_TextMatrix(nr, 0, "PARTY TOTAL : ")
                    .set_TextMatrix(nr, 5, Format(tot(0, 0), "########0.##"))
                    .set_TextMatrix(nr, 7, Format(tot(0, 1), "########0.00"))
                    .Row = nr
                    .Col = 0
                    .CellFontBold = True
                    ' A HQtr total follows the party total only when the HQtr changes or the
                    ' records end. Adding two rows leaves an empty spacer row after it.
                    If rs.EOF OrElse hq <> lasthq Then
                        nr = .Rows
                        .Rows = nr + 2
                        .set_TextMatrix(nr, 0, "HQtr TOTAL : ")
                        .set_TextMatrix(nr, 5, Format(tot(1, 0), "########0.##"))
                        .set_TextMatrix(nr, 7, Format(tot(1, 1), "########0.00"))
                        For Each i In New Integer() {0, 5, 7}
                            .Row = nr
                            .Col = i
                            .CellFontBold = True
                        Next
                    End If
                End If
            End While
            ' The grand total is always written; with no records it shows zeros.
            nr = .Rows
            .Rows = nr + 2
            .set_TextMatrix(nr, 0, "G TOTAL : ")
            .set_TextMatrix(nr, 5, Format(tot(2, 0), "########0.##"))
            .set_TextMatrix(nr, 7, Format(tot(2, 1), "########0.00"))
            For Each i In New Integer() {0, 5, 7}
                .Row = nr
                .Col = i
                .CellBackColor = Color.Yellow
            Next
            ' Row 0 stays fixed as the header, and the current cell moves to the first data row.
            .FixedRows = 1
            .Row = 1
            .Col = 0
        End With
        rs.Close()
        pmsCloseProcess(xitemno)
        ' The log gets the caption and at most the first 200 characters of the label.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        cn.Close()
        rs = Nothing
        GC.Collect()
    End Sub

End Class
