' Builds a report of invoices that have no LR number within a date range and shows it in a flex
' grid on the form passed in. The main method chooses SQL from P_RTYPE: 1 reads the Sale table, 2
' reads Transferout, and 3 reads both. The private helper then binds the parsed start and end
' dates to every pair of ? placeholders in that SQL. Rows are appended from a static recordset,
' with case and gross totals summed from the grid cell text. A grand total row is added, the form
' is shown, and the connection opened at the start is closed. Option Strict Off allows the
' late-bound calls on myform.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' Only p_Dt1 and p_Dt2 filter the query; cdt1 and cdt2 appear only in the caption. Because of
    ''' On Error Resume Next, any runtime error moves on to the next statement instead of stopping
    ''' the report.
    ''' </summary>
    Public Sub SK_SaleWithoutLrnoReport_g160318(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_RTYPE As Object, ByVal LoginOperator As String)
        On Error Resume Next
        ' A date wrapped as #...# becomes the bare text inside, which is the form Date.Parse in
        ' the helper expects.
        p_Dt1 = Replace(p_Dt1, "#", "")
        p_Dt2 = Replace(p_Dt2, "#", "")
        Dim mcn As New ADODB.Connection
        Dim rs As New ADODB.Recordset
        Dim rs4 As New ADODB.Recordset
        Dim rs3 As New ADODB.Recordset
        Dim sql As Object, sql1 As Object, sql2 As Object, sql3 As Object, sql4 As Object
        Dim reccount As Object
        Dim irec As Object
        Dim myinv As Object
        Dim myitmname As Object
        Dim mytype As Object
        Dim TotalQty As Object
        Dim TotalGross As Object
        ' Counts the data rows written. It decides whether a grand total row is added.
        Dim I_Row As Object
        mcn.Open(constring)
        ' Clears the grid completely so nothing from an earlier report is left behind before the
        ' columns are rebuilt.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = "Bill wise Report for Not Having Lr No. from :" & cdt1 & " To :" & cdt2
        With myform.MSHFlexGrid1
            ' Row 0 holds the headers and row 1 stays blank. Data rows are appended at index Rows,
            ' so the first record lands in row 2.
            .Rows = 2
            .set_Cols(12)
            .set_TextMatrix(0, 0, "INV. NO")
            .set_ColWidth(0, 2000)
            ' Alignment 1 is left-centre in the flex grid. Only the numeric columns N. CASES and
            ' GROSS use 7, which is right-centre.
            .set_ColAlignmentFixed(0, 1)
            .set_ColAlignment(0, 1)
            .set_TextMatrix(0, 1, "INV. DATE")
            .set_ColWidth(1, 1200)
            .set_ColAlignmentFixed(1, 1)
            .set_ColAlignment(1, 1)
            .set_TextMatrix(0, 2, "PARTY NAME")
            .set_ColWidth(2, 3000)
            .set_ColAlignmentFixed(2, 1)
            .set_ColAlignment(2, 1)
            .set_TextMatrix(0, 3, "CITY")
            .set_ColWidth(3, 2000)
            .set_ColAlignmentFixed(3, 1)
            .set_ColAlignment(3, 1)
            .set_TextMatrix(0, 4, "HEAD QTR.")
            .set_ColWidth(4, 2000)
            .set_ColAlignmentFixed(4, 1)
            .set_ColAlignment(4, 1)
            .set_TextMatrix(0, 5, "CHALLAN NO.")
            .set_ColWidth(5, 2000)
            .set_ColAlignmentFixed(5, 1)
            .set_ColAlignment(5, 1)
            .set_TextMatrix(0, 6, "CH. DATE")
            .set_ColWidth(6, 1100)
            .set_ColAlignmentFixed(6, 1)
            .set_ColAlignment(6, 1)
            .set_TextMatrix(0, 7, "N. CASES")
            .set_ColWidth(7, 1100)
            .set_ColAlignmentFixed(7, 7)
            .set_ColAlignment(7, 7)
            .set_TextMatrix(0, 8, "ROAD PERMIT")
            .set_ColWidth(8, 2000)
            .set_ColAlignmentFixed(8, 1)
            .set_ColAlignment(8, 1)
            .set_TextMatrix(0, 9, "TRANSPORT")
            .set_ColWidth(9, 2000)
            .set_ColAlignmentFixed(9, 1)
            .set_ColAlignment(9, 1)
            .set_TextMatrix(0, 10, "PVT. MARK")
            .set_ColWidth(10, 2000)
            .set_ColAlignmentFixed(10, 1)
            .set_ColAlignment(10, 1)
            .set_TextMatrix(0, 11, "GROSS")
            .set_ColWidth(11, 1500)
            .set_ColAlignmentFixed(11, 7)
            .set_ColAlignment(11, 7)
        End With
        If P_RTYPE = 1 Then
            ' A NULL Lrno gives NULL from len(), so the trimmed-length test in sql2 cannot match
            ' it. That is why the NULL case needs its own query. Union merges the two results and
            ' drops duplicate rows. Each half has two ? placeholders, so the helper binds two date
            ' pairs.
            sql1 = "Select Sale.Type As Type,Sale.Invno As Invno ,Sale.Invdate As Invdate ,Party.Pname As Party , Party.City As City, District.Districtname As HQR,Sale.Challanno As Challanno,Sale.Challandate As Challandate,Sale.nofcases As nofcases,Sale.Rdpermit As Rdpermit,Sale.Transport As Transport,Sale.Privatemark As Privatemark,Sale.Gross As Gross  From Sale INNER JOIN (Party INNER JOIN District On Party.Partydistrict = District.Districtno) On Sale.Pcode = Party.Pcode Where Sale.invdate between ? And ? And Sale.Lrno is Null "
            ' Matches an Lrno that is empty or holds only spaces after trimming.
            sql2 = "Select Sale.Type As Type,Sale.Invno As Invno ,Sale.Invdate As Invdate ,Party.Pname As Party , Party.City As City, District.Districtname As HQR,Sale.Challanno As Challanno,Sale.Challandate As Challandate,Sale.nofcases As nofcases,Sale.Rdpermit As Rdpermit,Sale.Transport As Transport,Sale.Privatemark As Privatemark,Sale.Gross As Gross  From Sale INNER JOIN (Party INNER JOIN District On Party.Partydistrict = District.Districtno) On Sale.Pcode = Party.Pcode Where Sale.invdate between ? And ? And len(ltrim(rtrim(Sale.Lrno))) = '0'"
            sql = "" & sql1 & " Union " & sql2 & " Order By Invdate,invno"
        Else
            If P_RTYPE = 2 Then
                ' Same pair of queries as the Sale case, run against Transferout with the same
                ' output columns, so the grid-filling loop handles both sources alike.
                sql1 = "Select Transferout.Type As Type,Transferout.Invno As Invno ,Transferout.Invdate As Invdate ,Party.Pname As Party , Party.City As City, District.Districtname As HQR,Transferout.Challanno As Challanno,Transferout.Challandate As Challandate,Transferout.nofcases As nofcases,Transferout.Rdpermit As Rdpermit,Transferout.Transport As Transport,Transferout.Privatemark As Privatemark,Transferout.Gross As Gross  From Transferout INNER JOIN (Party INNER JOIN District On Party.Partydistrict = District.Districtno) On Transferout.Pcode = Party.Pcode Where Transferout.invdate between ? And ? And Transferout.Lrno is Null"
                sql2 = "Select Transferout.Type As Type,Transferout.Invno As Invno ,Transferout.Invdate As Invdate ,Party.Pname As Party , Party.City As City, District.Districtname As HQR,Transferout.Challanno As Challanno,Transferout.Challandate As Challandate,Transferout.nofcases As nofcases,Transferout.Rdpermit As Rdpermit,Transferout.Transport As Transport,Transferout.Privatemark As Privatemark,Transferout.Gross As Gross  From Transferout INNER JOIN (Party INNER JOIN District On Party.Partydistrict = District.Districtno) On Transferout.Pcode = Party.Pcode Where Transferout.invdate between ? And ? And len(ltrim(rtrim(Transferout.Lrno))) = '0'"
                sql = "" & sql1 & " Union " & sql2 & " Order By Invdate,invno"
            Else
                If P_RTYPE = 3 Then
                    sql1 = "Select Sale.Type As Type,Sale.Invno As Invno ,Sale.Invdate As Invdate ,Party.Pname As Party , Party.City As City, District.Districtname As HQR,Sale.Challanno As Challanno,Sale.Challandate As Challandate,Sale.nofcases As nofcases,Sale.Rdpermit As Rdpermit,Sale.Transport As Transport,Sale.Privatemark As Privatemark,Sale.Gross As Gross  From Sale INNER JOIN (Party INNER JOIN District On Party.Partydistrict = District.Districtno) On Sale.Pcode = Party.Pcode Where Sale.invdate between ? And ? And Sale.Lrno is Null "
                    sql2 = "Select Sale.Type As Type,Sale.Invno As Invno ,Sale.Invdate As Invdate ,Party.Pname As Party , Party.City As City, District.Districtname As HQR,Sale.Challanno As Challanno,Sale.Challandate As Challandate,Sale.nofcases As nofcases,Sale.Rdpermit As Rdpermit,Sale.Transport As Transport,Sale.Privatemark As Privatemark,Sale.Gross As Gross  From Sale INNER JOIN (Party INNER JOIN District On Party.Partydistrict = District.Districtno) On Sale.Pcode = Party.Pcode Where Sale.invdate between ? And ? And len(ltrim(rtrim(Sale.Lrno))) = '0'"
                    sql3 = "Select Transferout.Type As Type,Transferout.Invno As Invno ,Transferout.Invdate As Invdate ,Party.Pname As Party , Party.City As City, District.Districtname As HQR,Transferout.Challanno As Challanno,Transferout.Challandate As Challandate,Transferout.nofcases As nofcases,Transferout.Rdpermit As Rdpermit,Transferout.Transport As Transport,Transferout.Privatemark As Privatemark,Transferout.Gross As Gross  From Transferout INNER JOIN (Party INNER JOIN District On Party.Partydistrict = District.Districtno) On Transferout.Pcode = Party.Pcode Where Transferout.invdate between ? And ? And Transferout.Lrno is Null"
                    sql4 = "Select Transferout.Type As Type,Transferout.Invno As Invno ,Transferout.Invdate As Invdate ,Party.Pname As Party , Party.City As City, District.Districtname As HQR,Transferout.Challanno As Challanno,Transferout.Challandate As Challandate,Transferout.nofcases As nofcases,Transferout.Rdpermit As Rdpermit,Transferout.Transport As Transport,Transferout.Privatemark As Privatemark,Transferout.Gross As Gross  From Transferout INNER JOIN (Party INNER JOIN District On Party.Partydistrict = District.Districtno) On Transferout.Pcode = Party.Pcode Where Transferout.invdate between ? And ? And len(ltrim(rtrim(Transferout.Lrno))) = '0'"
                    ' Four queries give eight ? placeholders, so the helper appends four start/end
                    ' pairs. This variant sorts by Invdate only, not by invno.
                    sql = "" & sql1 & " Union " & sql2 & " Union " & sql3 & " Union " & sql4 & " Order By Invdate"
                End If
            End If
        End If
        ' Parameters are positional, so each "between ? And ?" receives start then end in the
        ' order the placeholders appear.
        Dim cmd4 As ADODB.Command = SK_DateRangeCommand_g160318(mcn, sql, p_Dt1, p_Dt2)
        ' A static cursor is opened so that RecordCount returns a real count. A forward-only
        ' cursor can report -1 instead.
        rs4.Open(cmd4, , ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        reccount = rs4.RecordCount
        If reccount > 0 Then
            While Not rs4.EOF
                ' The current row count is the index of the new last row. With Rows at 2, irec is
                ' 2 and Rows becomes 3.
                irec = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = irec + 1
                myinv = rs4.Fields("Invno").Value
                mytype = rs4.Fields("Type").Value
                ' The first column joins type and number, so Type "S" with Invno 12 shows as
                ' "S-12".
                myitmname = mytype & "-" & myinv
                myform.MSHFlexGrid1.set_TextMatrix(irec, 0, myitmname)
                myform.MSHFlexGrid1.set_TextMatrix(irec, 1, Format(rs4.Fields("Invdate").Value, "dd/MM/yy"))
                If Not IsDBNull(rs4.Fields("Party").Value) Then myform.MSHFlexGrid1.set_TextMatrix(irec, 2, rs4.Fields("Party").Value)
                If Not IsDBNull(rs4.Fields("City").Value) Then myform.MSHFlexGrid1.set_TextMatrix(irec, 3, rs4.Fields("City").Value)
                If Not IsDBNull(rs4.Fields("HQR").Value) Then myform.MSHFlexGrid1.set_TextMatrix(irec, 4, rs4.Fields("HQR").Value)
                If Not IsDBNull(rs4.Fields("Challanno").Value) Then myform.MSHFlexGrid1.set_TextMatrix(irec, 5, rs4.Fields("Challanno").Value)
                If Not IsDBNull(rs4.Fields("Challandate").Value) Then myform.MSHFlexGrid1.set_TextMatrix(irec, 6, Format(rs4.Fields("Challandate").Value, "dd/MM/yy"))
                If Not IsDBNull(rs4.Fields("nofcases").Value) Then myform.MSHFlexGrid1.set_TextMatrix(irec, 7, rs4.Fields("nofcases").Value)
                ' The total is read back from the cell text through Val. A NULL nofcases leaves
                ' the cell blank, which adds 0.
                TotalQty = Val(TotalQty) + Val(myform.MSHFlexGrid1.get_TextMatrix(irec, 7))
                If Not IsDBNull(rs4.Fields("rdpermit").Value) Then myform.MSHFlexGrid1.set_TextMatrix(irec, 8, rs4.Fields("rdpermit").Value)
                If Not IsDBNull(rs4.Fields("transport").Value) Then myform.MSHFlexGrid1.set_TextMatrix(irec, 9, rs4.Fields("transport").Value)
                If Not IsDBNull(rs4.Fields("Privatemark").Value) Then myform.MSHFlexGrid1.set_TextMatrix(irec, 10, rs4.Fields("Privatemark").Value)
                ' The format has no thousands separator, so Val can read the whole number back.
                ' For example, 1234.5 is shown as "1234.50" and Val adds 1234.5.
                If Not IsDBNull(rs4.Fields("gross").Value) Then myform.MSHFlexGrid1.set_TextMatrix(irec, 11, Format(rs4.Fields("gross").Value, "########0.00"))
                TotalGross = Val(TotalGross) + Val(myform.MSHFlexGrid1.get_TextMatrix(irec, 11))
                I_Row = I_Row + 1
                rs4.MoveNext()
            End While
            ' Totals appear only for two or more records. For three records in rows 2 to 4, Rows
            ' is 5, row 5 stays a blank spacer, and row 6 holds the totals, leaving Rows at 7.
            If Val(I_Row) > 1 Then
                irec = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = irec + 1
                irec = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = irec + 1
                myform.MSHFlexGrid1.set_TextMatrix(irec, 0, "GRAND TOTAL")
                ' CellBackColor and CellFontBold act on the current cell, so Row and Col must be
                ' set before each pair of style lines. Otherwise the style lands on whichever cell
                ' was current.
                myform.MSHFlexGrid1.Row = irec
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(irec, 7, Val(TotalQty))
                myform.MSHFlexGrid1.Row = irec
                myform.MSHFlexGrid1.Col = 7
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(irec, 11, Format(Val(TotalGross), "########0.00"))
                myform.MSHFlexGrid1.Row = irec
                myform.MSHFlexGrid1.Col = 11
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.CellFontBold = True
            End If
        End If
        ' A blank row is always appended after the data and any totals.
        rs4.Close()
        irec = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = irec + 1
        ' FixedRows = 1 freezes the header row. The else branch first makes sure a row exists
        ' below the header.
        If myform.MSHFlexGrid1.Rows > 1 Then
            myform.MSHFlexGrid1.FixedRows = 1
        Else
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.FixedRows = 1
        End If
        ' Freezes the invoice-number column while the other columns scroll.
        If myform.MSHFlexGrid1.get_Cols() > 1 Then myform.MSHFlexGrid1.FixedCols = 1
        myform.Show()
        ' A State of 1 means the connection is open, so Close is called only on an open
        ' connection.
        If mcn.State = 1 Then mcn.Close()
    End Sub

    ''' <summary>
    ''' Returns an unexecuted text command on mcn with one start/end date pair for every two ? in
    ''' sql. The caller opens it into a recordset.
    ''' </summary>
    Private Function SK_DateRangeCommand_g160318(ByVal mcn As ADODB.Connection, ByVal sql As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String) As ADODB.Command
        Dim cmd As New ADODB.Command
        ' Parsing with the invariant culture means the day and month order does not depend on the
        ' machine's regional settings. Text that cannot be parsed raises an error here.
        Dim d1 As Date = Date.Parse(p_Dt1, System.Globalization.CultureInfo.InvariantCulture)
        Dim d2 As Date = Date.Parse(p_Dt2, System.Globalization.CultureInfo.InvariantCulture)
        ' The drop in length when ? characters are removed equals the number of ? characters.
        ' Integer division by 2 gives the number of pairs, so four ? give 2 pairs.
        Dim pairs As Integer = (Len(sql) - Len(Replace(sql, "?", ""))) \ 2
        cmd.ActiveConnection = mcn
        cmd.CommandType = ADODB.CommandTypeEnum.adCmdText
        cmd.CommandText = sql
        For i As Integer = 1 To pairs
            ' Unnamed input parameters are matched by position. Appending d1 before d2 in each
            ' pass fills the placeholders as start, end, start, end, and so on.
            cmd.Parameters.Append(cmd.CreateParameter("", ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, , d1))
            cmd.Parameters.Append(cmd.CreateParameter("", ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, , d2))
        Next
        Return cmd
    End Function
End Class
