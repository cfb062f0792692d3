' Fills a six-column flex grid on a caller-supplied form with a state, area, district and party
' listing from one joined query, then adds a grand-total row. Records arrive sorted, and three
' "previous name" variables hold the last state, area and district seen, so a heading row is
' written only when one of those levels changes. A party row follows whenever the record carries a
' party code. Counters for states, areas, districts and parties grow as their rows are written and
' are printed at the end. A progress window opened on the first record is polled on each later
' record, and a cancel there closes the connection and shows the partly filled grid.
Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' The form is late bound, so it must expose Label3, MSHFlexGrid1, Text, Show and Hide; the
    ''' connection string opens the connection here and is also passed on for the user log.
    ''' </summary>
    Public Sub PartyHierarchy(ByVal myform As Object, ByVal constring As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As String = "")

        ' Any statement that raises an error is skipped and execution resumes at the next one, so
        ' a failing field read or grid call leaves that cell as it was instead of ending the
        ' report.
        On Error Resume Next
        Dim g As New clsPmsErrorLog
        Dim xproddb As New ADODB.Connection
        xproddb.Open(constring)
        Dim xi As Integer
        Dim xj As Integer
        Dim xk As Integer
        Dim cap As String
        Dim xcodeno As String
        Dim xPcode As String
        Dim xyear As String
        Dim xdeptname As String
        Dim xcatname As String
        Dim xloc As String
        Dim xlength As Double
        Dim xarr(10) As String
        Dim xname As String
        Dim xitemno As Integer
        Dim xtitle As String
        Dim xmessage As String
        Dim xrs As New ADODB.Recordset

        ' A zero format shows the form while the grid fills; any other value keeps it hidden until
        ' the Show call after the totals.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString(), myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| ACCOUNT MASTER HIERARCHY LISTING ||"
        myform.Label3.Text = "[ ACCOUNT HIERARCHY LISTING ]"
        ' Row 0 is the fixed header, and starting with two rows means row 1 already exists for the
        ' first data write.
        myform.MSHFlexGrid1.set_Cols(6)
        myform.MSHFlexGrid1.Rows = 2
        myform.mshflexgrid1.fixedrows = 1
        xarr(0) = "NO"
        xarr(1) = "STATE"
        xarr(2) = "AREA"
        xarr(3) = "DISTRICT"
        xarr(4) = "PARTY NAME"
        xarr(5) = "MSR NAME"
        For xlength = 0 To 5
            myform.MSHFlexGrid1.set_TextMatrix(0, xlength, xarr(xlength))
            myform.MSHFlexGrid1.set_ColWidth(xlength, 1500)
        Next xlength


        ' The right joins keep every state, area and district even when no party points to it,
        ' which yields records with null party fields. The left join keeps parties that have no
        ' msr. The ORDER BY groups records by level, and the change checks below depend on that.
        cap = " select party.pname,party.pcode,state.statename as statename,state.stateno,area.areaname as areaname1,area.areano as areano1,district.districtname,district.districtno,msr.msrname  from (((party right join district on district.districtno=party.partydistrict) right join area on district.areano=area.areano)right join state on state.stateno=area.stateno) left join msr on party.msrno=msr.msrno order by state.statename,area.areaname,district.districtname,party.pname"
        xrs = Nothing
        xrs = New ADODB.Recordset
        ' A static cursor gives a usable RecordCount and AbsolutePosition, which the progress
        ' logic reads.
        xrs.Open(cap, xproddb, ADODB.CursorTypeEnum.adOpenStatic)
        If xrs.RecordCount > 0 Then
            xrs.MoveFirst()
        End If
        Dim xtdist As Integer
        Dim xtarea As Integer
        Dim cntlen As Long
        cntlen = xrs.RecordCount
        Dim recpos As Integer
        xi = 1
        Dim inx As Long
        While Not xrs.EOF

            ' AbsolutePosition counts from 1, so only the first record opens the progress window,
            ' and later records query it for a cancel.
            recpos = xrs.AbsolutePosition
            inx = recpos
            xtitle = "Account Master Hierarchy"
            If Val(inx) = 1 Then
                xitemno = pmsSetProcess("Please Wait !!! Preparing Report.....", xtitle)
            Else
                If pmsProcessStatus(xitemno, "") Then
                    xrs.Close()
                    xproddb.Close()
                    pmsCloseProcess(xitemno)
                    myform.Show()
                    Exit Sub
                End If
            End If

            xmessage = "Gathering Information....."

            ' These current names are compared with the values saved at the bottom of the previous
            ' pass.
            xcatname = xrs.Fields("statename").Value
            xname = xrs.Fields("areaname1").Value
            xPcode = xrs.Fields("districtname").Value
            ' For example, with records (S1,A1,D1,P1), (S1,A1,D1,P2), (S1,A2,D3,P5), the first
            ' writes state, area, district and party rows, the second writes only a party row, and
            ' the third enters the area branch and writes area, district and party rows.
            If xcatname <> xyear Then
                If Not IsDBNull(xrs.Fields("statename").Value) Then
                    myform.MSHFlexGrid1.set_TextMatrix(xi, 0, "STATE-" & LTrim(Str(xrs.Fields("stateno").Value)))
                    myform.MSHFlexGrid1.set_TextMatrix(xi, 1, xrs.Fields("statename").Value)
                    myform.MSHFlexGrid1.Row = xi
                    myform.MSHFlexGrid1.Col = 1
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    ' Every written row adds one grid row, so xi always indexes the empty last
                    ' row, and Rows stays at xi plus one.
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    xi = xi + 1
                    xk = xk + 1
                End If
                If Not IsDBNull(xrs.Fields("areano1").Value) Then
                    myform.MSHFlexGrid1.set_TextMatrix(xi, 0, "AREA-" & LTrim(Str(xrs.Fields("areano1").Value)))
                    myform.MSHFlexGrid1.set_TextMatrix(xi, 2, xrs.Fields("areaname1").Value)
                    myform.MSHFlexGrid1.Row = xi
                    myform.MSHFlexGrid1.Col = 2
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    xi = xi + 1
                    xtarea = xtarea + 1
                End If

                If Not IsDBNull(xrs.Fields("districtno").Value) Then
                    myform.MSHFlexGrid1.set_TextMatrix(xi, 0, "DISTRICT-" & LTrim(Str(xrs.Fields("districtno").Value)))
                    myform.MSHFlexGrid1.set_TextMatrix(xi, 3, xrs.Fields("districtname").Value)
                    myform.MSHFlexGrid1.Row = xi
                    myform.MSHFlexGrid1.Col = 3
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    xi = xi + 1
                    xtdist = xtdist + 1
                End If

            ElseIf xname <> xdeptname Then
                ' The state is unchanged but the area differs, so the area and district headings
                ' are written without a new state row.
                If Not IsDBNull(xrs.Fields("areano1").Value) Then
                    myform.MSHFlexGrid1.set_TextMatrix(xi, 0, "AREA-" & LTrim(Str(xrs.Fields("areano1").Value)))
                    myform.MSHFlexGrid1.set_TextMatrix(xi, 2, xrs.Fields("areaname1").Value)
                    myform.MSHFlexGrid1.Row = xi
                    myform.MSHFlexGrid1.Col = 2
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    xi = xi + 1
                    xtarea = xtarea + 1
                End If

                If Not IsDBNull(xrs.Fields("districtno").Value) Then
                    myform.MSHFlexGrid1.set_TextMatrix(xi, 0, "DISTRICT-" & LTrim(Str(xrs.Fields("districtno").Value)))
                    myform.MSHFlexGrid1.set_TextMatrix(xi, 3, xrs.Fields("districtname").Value)
                    myform.MSHFlexGrid1.Row = xi
                    myform.MSHFlexGrid1.Col = 3
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    xi = xi + 1
                    xtdist = xtdist + 1
                End If

            ElseIf xPcode <> xloc Then
                ' Only the district changed within the same area, so just its heading is written
                ' and counted.
                myform.MSHFlexGrid1.set_TextMatrix(xi, 0, "DISTRICT-" & LTrim(Str(xrs.Fields("districtno").Value)))
                myform.MSHFlexGrid1.set_TextMatrix(xi, 3, xrs.Fields("districtname").Value)
                myform.MSHFlexGrid1.Row = xi
                myform.MSHFlexGrid1.Col = 3
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                xi = xi + 1
                xtdist = xtdist + 1
            End If
            ' A district that has no parties comes back with a null pcode and gets only its
            ' heading row. Column 4 is widened each time a party is written.
            If Not IsDBNull(xrs.Fields("pcode").Value) Then
                myform.MSHFlexGrid1.set_TextMatrix(xi, 0, "PARTY-" & LTrim(Str(xrs.Fields("pcode").Value)))
                myform.MSHFlexGrid1.set_TextMatrix(xi, 4, xrs.Fields("pname").Value)
                myform.MSHFlexGrid1.set_colwidth(4, 3000)
                xj = xj + 1
                If Not IsDBNull(xrs.Fields("msrname").Value) Then
                    myform.MSHFlexGrid1.set_TextMatrix(xi, 5, xrs.Fields("msrname").Value)
                End If
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                xi = xi + 1
            End If
            ' The names are saved only after all rows for this record are written, so the next
            ' record is compared against this one.
            xloc = xrs.Fields("districtname").Value
            xdeptname = xrs.Fields("areaname1").Value
            xyear = xrs.Fields("statename").Value

            xrs.MoveNext()
        End While
        If Not IsNothing(xrs) Then
            If xrs.State = 1 Then xrs.Close()
            xrs = Nothing
        End If
        ' Skipping one index leaves a blank row before the totals. Rows grows by two so that the
        ' new xi exists, and one spare blank row follows it.
        xi = xi + 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
        myform.MSHFlexGrid1.set_TextMatrix(xi, 0, "GRAND TOTAL : ")
        myform.MSHFlexGrid1.Row = xi
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        ' The state, area, district and party counters fill columns 1 to 4 of the total row, each
        ' with the same alignment and yellow shading.
        myform.MSHFlexGrid1.set_TextMatrix(xi, 1, xk)
        myform.MSHFlexGrid1.Row = xi
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.set_Colalignment(1, 1)
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        myform.MSHFlexGrid1.set_TextMatrix(xi, 2, xtarea)
        myform.MSHFlexGrid1.Row = xi
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.set_Colalignment(2, 1)
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        myform.MSHFlexGrid1.set_TextMatrix(xi, 3, xtdist)
        myform.MSHFlexGrid1.Row = xi
        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.set_Colalignment(3, 1)
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        myform.MSHFlexGrid1.set_TextMatrix(xi, 4, xj)
        myform.MSHFlexGrid1.Row = xi
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.set_Colalignment(4, 1)
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        ' The form is shown in both formats, the progress window is closed, and a log entry is
        ' written using the title and at most the first 200 characters of the label.
        myform.Show()
        pmsCloseProcess(xitemno)
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        xproddb.Close()
        xrs = Nothing
        GC.Collect()
    End Sub
End Class
