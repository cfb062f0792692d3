Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Sale Report, Area Bill Wise: the bills of the period whose party's HQtr lies in one of the
    ''' chosen areas, grouped by area. P_RTYPE is SaleReportBillArea_Main's RtypeFv: 1 sale and
    ''' transferout, 2 sale only, 3 transferout only. P_TAREA holds the area numbers joined with
    ''' commas, e.g. "4,7,12". h_cdt1 (the company's year start) is not used.
    ''' </summary>
    Public Sub SaleReportBillArea(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Integer, ByVal P_TAREA As String, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any runtime error is skipped and execution continues with the next statement.
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim rs As New ADODB.Recordset
        Dim sel, sql, marks, areaname As String, lastarea As String = ""
        ' Each comma-separated entry becomes one area number below; entries are converted with
        ' Val, so text that is not a number counts as 0.
        Dim codes() As String = Split(P_TAREA, ",")
        Dim i, p, nr, xitemno As Integer
        Dim gross, areatot, gtot As Double

        With myform
            If letterformat = 0 Then
                .Show()
            Else
                .Hide()
            End If
            .Label3.Font = New Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)
            .Text = "|| Sale Report Area Bill Wise ||"
            .Label3.Text = "Sale Report, Area Bill Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 1
            .MSHFlexGrid1.set_Cols(5)
            Dim heads() As String = {"INV. NO", "INV. DATE", "PARTY NAME", "HEAD QTR.", "GROSS"}
            Dim widths() As Integer = {2000, 1100, 3500, 2000, 1500}
            ' Alignment 1 is left-centre; only the GROSS column is right-centre (7).
            For i = 0 To 4
                .MSHFlexGrid1.set_TextMatrix(0, i, heads(i))
                .MSHFlexGrid1.set_ColWidth(i, widths(i))
                .MSHFlexGrid1.set_ColAlignment(i, IIf(i = 4, 7, 1))
                .MSHFlexGrid1.set_ColAlignmentFixed(i, IIf(i = 4, 7, 1))
            Next
        End With

        ' One ? per area number; each SELECT of the union takes the two dates, then the areas.
        marks = ""
        ' For "4,7,12" the three codes give "?,?,?".
        For i = 0 To UBound(codes)
            marks = marks & IIf(i = 0, "?", ",?")
        Next
        ' {T} is swapped for the bill table. The inner joins drop any bill whose party, district
        ' or area row is missing, so such bills appear in neither an area nor the grand total.
        sel = "Select Area.Areaname As Areaname,{T}.Type As Type,{T}.Invno As Invno,{T}.Invdate As Invdate,Party.Pname As Party,District.Districtname As HQR,{T}.Gross As Gross" &
              " From (({T} INNER JOIN Party On {T}.Pcode = Party.Pcode) INNER JOIN District On Party.Partydistrict = District.Districtno) INNER JOIN Area On District.Areano = Area.Areano" &
              " Where {T}.Invdate Between ? And ? And Area.Areano In (" & marks & ")"
        sql = ""
        ' Type 3 leaves out the Sale query and type 2 leaves out the Transferout query; type 1
        ' keeps both, joined with Union All.
        If P_RTYPE <> 3 Then sql = Replace(sel, "{T}", "Sale")
        If P_RTYPE <> 2 Then sql = sql & IIf(sql = "", "", " Union All ") & Replace(sel, "{T}", "Transferout")
        ' Sorting by area name first keeps each area's bills together, which the area breaks in
        ' the loop depend on.
        sql = sql & " Order By Areaname,Invdate,Invno"

        Dim vals As New List(Of Object)
        ' Values follow placeholder order, one set per SELECT: for type 1 and "4,7,12" that is
        ' cdt1, cdt2, 4, 7, 12, then the same five again, ten in all.
        For p = 1 To IIf(P_RTYPE = 1, 2, 1)
            vals.Add(cdt1)
            vals.Add(cdt2)
            For i = 0 To UBound(codes)
                vals.Add(Val(codes(i)))
            Next
        Next
        rs = OpenWithParameters(cn, sql, vals.ToArray())

        With myform.MSHFlexGrid1
            While Not rs.EOF
                ' The first record opens the progress display; every later record polls it, and a
                ' True status stops the report with the grid as filled so far.
                If rs.AbsolutePosition = 1 Then
                    xitemno = pmsSetProcess("Please Wait !!! Preparing Report.....", "Sale Report, Area Bill Wise")
                ElseIf pmsProcessStatus(xitemno, "") Then
                    pmsCloseProcess(xitemno)
                    cn.Close()
                    Exit Sub
                End If
                ' A new area starts with its name on a yellow row.
                areaname = rs.Fields("Areaname").Value & ""
                ' lastarea starts empty, so the first-record test is needed to give a heading to
                ' an area whose name is blank.
                If rs.AbsolutePosition = 1 OrElse areaname <> lastarea Then
                    nr = .Rows
                    .Rows = nr + 1
                    .set_TextMatrix(nr, 0, areaname)
                    .Row = nr
                    .Col = 0
                    .CellBackColor = Color.Yellow
                    .CellFontBold = True
                    areatot = 0
                End If
                nr = .Rows
                .Rows = nr + 1
                .set_TextMatrix(nr, 0, rs.Fields("Type").Value & "-" & rs.Fields("Invno").Value)
                .set_TextMatrix(nr, 1, Format(rs.Fields("Invdate").Value, "dd/MM/yy"))
                .set_TextMatrix(nr, 2, rs.Fields("Party").Value & "")
                .set_TextMatrix(nr, 3, rs.Fields("HQR").Value & "")
                gross = 0
                If Not IsDBNull(rs.Fields("Gross").Value) Then gross = rs.Fields("Gross").Value
                .set_TextMatrix(nr, 4, Format(gross, "########0.00"))
                areatot = areatot + gross
                gtot = gtot + gross
                lastarea = areaname
                ' Moving on before the check lets the loop look at the next bill's area; OrElse
                ' keeps Fields from being read once EOF is reached.
                rs.MoveNext()
                ' The area's total follows its last bill, then one blank row.
                If rs.EOF OrElse (rs.Fields("Areaname").Value & "") <> lastarea Then
                    nr = .Rows
                    ' Adding two rows leaves a blank line after the total; the area total cells
                    ' are bold but not coloured.
                    .Rows = nr + 2
                    .set_TextMatrix(nr, 2, "AREA TOTAL : ")
                    .set_TextMatrix(nr, 4, Format(areatot, "########0.00"))
                    .Row = nr
                    .Col = 2
                    .CellFontBold = True
                    .Col = 4
                    .CellFontBold = True
                End If
            End While
            ' The grand total comes last, in yellow, even when no bill was found.
            nr = .Rows
            .Rows = nr + 2
            .set_TextMatrix(nr, 2, "G TOTAL : ")
            .set_TextMatrix(nr, 4, Format(gtot, "########0.00"))
            .Row = nr
            .Col = 2
            .CellBackColor = Color.Yellow
            .Col = 4
            .CellBackColor = Color.Yellow
            .FixedRows = 1
            ' Setting Row to 1 and Col to 0 puts the current cell on the first data row rather
            ' than on the coloured total.
            .Row = 1
            .Col = 0
        End With
        rs.Close()
        pmsCloseProcess(xitemno)
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        cn.Close()
        ' The recordset reference is dropped and a collection is forced after the connection is
        ' closed, so the ADO COM objects can be released.
        rs = Nothing
        GC.Collect()
    End Sub

End Class
