' Fills a caller-supplied form's flex grid with a two-part replacement register: first the
' replace-in rows, then the replace-out rows, each limited to a date range and a list of party
' codes. ReplInReplOutRegister opens one ADODB connection and queries each table in turn. For
' every row it runs a separate query on that same connection to look up the party's name, address
' and city, and after each section it appends a yellow, bold totals row. PartyCodeListNumeric
' turns the caller's party codes into the comma list used in both IN clauses. A progress dialog is
' opened on the first replace-in row and polled for cancellation during that section, and a
' user-log entry is written once the grid is complete.
Imports System.Drawing
Imports System.Collections.Generic
Imports ADODB

Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' Writes to myform's MSHFlexGrid1, Label3 and Text through late binding, so myform must expose
    ''' those members. cdt1 and cdt2 bound both queries inclusively through BETWEEN, and constring
    ''' opens the single connection that every query shares. Because of On Error Resume Next, a
    ''' failing statement is skipped and execution carries on, so a bad field or a failed query
    ''' shows up as blank cells rather than an exception.
    ''' </summary>
    Public Sub ReplInReplOutRegister(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_Tcode As Object, ByVal LoginOperator As String)
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim r(15) As Object
        Dim rs As New ADODB.Recordset
        Dim rs1 As New ADODB.Recordset
        Dim i, rwcnt As Integer
        Dim paramno As Long
        Dim msg1, msg2 As String
        Dim prnctr As Integer
        Dim myform1 As Object
        Dim pcode As Integer
        Dim tss As Double

        myform1 = myform

        rs1 = Nothing
        rs1 = New ADODB.Recordset

        ' cdt1 and cdt2 are turned into text and cut apart by position, which assumes the text is
        ' in dd/MM/yyyy form. Characters 4-5 become the month, 1-2 the day and 7-10 the year,
        ' giving a #MM-dd-yyyy# literal. Sorting by val(creditno) after the date orders numbers
        ' numerically within a day, so credit 10 follows 9 rather than 1.
        rs1.Open("select replacein.* from replacein where creditdate between #" & Mid$(cdt1, 4, 2) & "-" & Mid$(cdt1, 1, 2) & "-" & Mid$(cdt1, 7, 4) & "# and #" & Mid$(cdt2, 4, 2) & "-" & Mid$(cdt2, 1, 2) & "-" & Mid$(cdt2, 7, 4) & "#  and (pcode in(" & PartyCodeListNumeric(P_Tcode) & ")) order by creditdate,val(creditno)", cn, CursorTypeEnum.adOpenStatic)

        ' The grid starts with two rows: row 0 holds the headings and row 1 stays blank. Every
        ' later step grows Rows before writing, so row pidx always exists.
        myform1.MSHFlexGrid1.Rows = 2
        myform1.MSHFlexGrid1.set_Cols(14)
        myform1.MSHFlexGrid1.fixedRows = 1

        If rs1.RecordCount > 0 Then rs1.MoveFirst()
        myform1.Label3.Font = New Font(myform1.Label3.Font.name.ToString, myform1.Label3.Font.size, FontStyle.Bold)

        myform1.Text = "Replace In And Replace Out Report"
        myform1.Label3.Text = "Replace In And Replace Out Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        r(1) = "RPL NO"
        r(2) = "RPL DATE"
        r(3) = "PARTY NAME"
        r(4) = "ADDRESS"
        r(5) = "CITY"
        r(6) = "AMT"
        r(7) = "DISC"
        r(8) = "TAX"
        r(9) = "CASH DISC"
        r(10) = "OTHER ADJ"
        r(11) = "ROUND OFF"
        r(12) = "GROSS"
        r(13) = "REF NO"
        r(14) = "REMARKS"

        ' r is filled from index 1, so heading r(i + 1) lands in column i.
        For i = 0 To 13
            myform1.MSHFlexGrid1.set_TextMatrix(0, i, r(i + 1))
        Next i
        myform1.MSHFlexGrid1.set_ColWidth(0, 1000)
        myform1.MSHFlexGrid1.set_ColWidth(1, 1100)
        myform1.MSHFlexGrid1.set_ColWidth(2, 3000)
        myform1.MSHFlexGrid1.set_ColWidth(3, 3000)
        myform1.MSHFlexGrid1.set_ColWidth(4, 1500)
        myform1.MSHFlexGrid1.set_ColWidth(5, 1500)
        myform1.MSHFlexGrid1.set_ColWidth(6, 1200)
        myform1.MSHFlexGrid1.set_ColWidth(7, 1500)
        myform1.MSHFlexGrid1.set_ColWidth(8, 1500)
        myform1.MSHFlexGrid1.set_ColWidth(9, 1500)
        myform1.MSHFlexGrid1.set_ColWidth(10, 1500)
        myform1.MSHFlexGrid1.set_ColWidth(11, 1500)
        myform1.MSHFlexGrid1.set_ColWidth(12, 1500)
        myform1.MSHFlexGrid1.set_ColWidth(13, 2500)

        ' In the flex grid, alignment 1 is left-centre and 7 is right-centre. Each is set for both
        ' the data cells and the fixed heading cell, and the amount columns 5 to 11 are the
        ' right-aligned ones. Column 3 keeps the grid default.
        myform1.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform1.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform1.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform1.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
        myform1.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform1.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
        myform1.MSHFlexGrid1.set_ColAlignment(4, 1)
        myform1.MSHFlexGrid1.set_ColAlignmentFixed(4, 1)
        myform1.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform1.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
        myform1.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform1.MSHFlexGrid1.set_ColAlignmentFixed(6, 7)
        myform1.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform1.MSHFlexGrid1.set_ColAlignmentFixed(7, 7)
        myform1.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform1.MSHFlexGrid1.set_ColAlignmentFixed(8, 7)
        myform1.MSHFlexGrid1.set_ColAlignment(9, 7)
        myform1.MSHFlexGrid1.set_ColAlignmentFixed(9, 7)
        myform1.MSHFlexGrid1.set_ColAlignment(10, 7)
        myform1.MSHFlexGrid1.set_ColAlignmentFixed(10, 7)
        myform1.MSHFlexGrid1.set_ColAlignment(11, 7)
        myform1.MSHFlexGrid1.set_ColAlignmentFixed(11, 7)
        myform1.MSHFlexGrid1.set_ColAlignment(12, 1)
        myform1.MSHFlexGrid1.set_ColAlignmentFixed(12, 1)
        myform1.MSHFlexGrid1.set_ColAlignment(13, 1)
        myform1.MSHFlexGrid1.set_ColAlignmentFixed(13, 1)


        ' These are running totals for one section, and they are reset before the replace-out
        ' loop. The replace-in section fills only sumamt, sumless, sumtax, sumround and summamt.
        Dim sumamt As Double
        Dim sumless As Double
        Dim sumtax As Double
        Dim sumltax As Double
        Dim sumround As Double
        Dim summamt As Object
        sumamt = 0
        sumless = 0
        sumtax = 0
        sumltax = 0
        sumround = 0
        summamt = 0
        Dim pidx As Integer
        ' pidx is the grid row written next, and it is kept one below Rows so that writing at pidx
        ' never goes past the last row. Trace: Rows goes from 2 to 3 and pidx from 1 to 2 for the
        ' section title, then Rows becomes 4 and pidx 3 for the first data row.
        pidx = 1
        i = 0
        rs.Index = "party1"

        myform1.MSHFlexGrid1.Rows = myform1.MSHFlexGrid1.Rows + 1

        pidx = pidx + 1
        myform1.MSHFlexGrid1.set_TextMatrix(pidx, 2, "Replace In Report")
        ' Cell colour and bold apply to the grid's current cell, so Row and Col are set first.
        ' Every highlighted cell below follows the same pattern.
        myform1.MSHFlexGrid1.Row = pidx
        myform1.MSHFlexGrid1.Col = 2
        myform1.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform1.MSHFlexGrid1.Rows = myform1.MSHFlexGrid1.Rows + 1
        pidx = pidx + 1
        If rs1.RecordCount > 0 Then rs1.MoveFirst()
        Do While Not rs1.EOF
            ' With the static cursor, AbsolutePosition is 1 on the first record, so the progress
            ' dialog is opened once and every later row only polls it.
            rwcnt = rs1.AbsolutePosition
            paramno = rwcnt
            msg1 = "Replacement Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            If Val(paramno) = 1 Then

                prnctr = pmsSetProcess("Please Wait !!! Preparing Report.....", msg1)
            Else
                ' If pmsProcessStatus reports True, the dialog, recordset and connection are
                ' closed and the method leaves at once. The grid stays partly filled, the form is
                ' not shown and no user-log entry is written. The replace-out loop has no such
                ' check.
                If pmsProcessStatus(prnctr, "") = True Then pmsCloseProcess(prnctr) : rs1.Close() : cn.Close() : Exit Sub
            End If
            msg2 = "Gathering Information....."
            myform1.MSHFlexGrid1.set_TextMatrix(pidx, 0, LTrim(RTrim(rs1.Fields("creditno").Value)))
            myform1.MSHFlexGrid1.set_TextMatrix(pidx, 1, Format(rs1.Fields("creditdate").Value, "dd/MM/yy"))
            pcode = rs1.Fields("pcode").Value
            rs = Nothing
            rs = New ADODB.Recordset
            ' Runs one party query per register row on the shared connection. When no party row
            ' matches, the three party columns get two spaces each.
            rs.Open("select * from party where party.pcode=" & pcode, cn, CursorTypeEnum.adOpenStatic)
            If rs.RecordCount > 0 Then
                myform1.MSHFlexGrid1.set_TextMatrix(pidx, 2, rs.Fields("pname").Value)
                myform1.MSHFlexGrid1.set_TextMatrix(pidx, 3, rs.Fields("address1").Value)
                myform1.MSHFlexGrid1.set_TextMatrix(pidx, 4, rs.Fields("city").Value)
            Else
                myform1.MSHFlexGrid1.set_TextMatrix(pidx, 2, "  ")
                myform1.MSHFlexGrid1.set_TextMatrix(pidx, 3, "  ")
                myform1.MSHFlexGrid1.set_TextMatrix(pidx, 4, "  ")
            End If

            myform1.MSHFlexGrid1.set_TextMatrix(pidx, 5, Format(rs1.Fields("amount").Value, "########0.00"))
            ' Each amount is added as its two-decimal text, which Visual Basic converts back to a
            ' number, so the totals are sums of the displayed values. For example, 10.5 and 4.25
            ' are added as 10.50 and 4.25, giving 14.75.
            sumamt = sumamt + Format(rs1.Fields("amount").Value, "########0.00")

            myform1.MSHFlexGrid1.set_TextMatrix(pidx, 6, Format(rs1.Fields("lessdiscount").Value, "########0.00"))
            sumless = sumless + Format(rs1.Fields("lessdiscount").Value, "########0.00")

            myform1.MSHFlexGrid1.set_TextMatrix(pidx, 7, Format(rs1.Fields("prodtax").Value, "########0.00"))
            sumtax = sumtax + Format(rs1.Fields("prodtax").Value, "########0.00")

            myform1.MSHFlexGrid1.set_TextMatrix(pidx, 10, Format(rs1.Fields("roundedoff").Value, "########0.00"))
            sumround = sumround + Format(rs1.Fields("roundedoff").Value, "########0.00")

            myform1.MSHFlexGrid1.set_TextMatrix(pidx, 11, Format(rs1.Fields("gross").Value, "########0.00"))

            summamt = summamt + Format(rs1.Fields("gross").Value, "########0.00")

            ' The reference number goes to column 12 and remarks to column 13, while columns 8 and
            ' 9 stay empty for replace-in rows.
            myform1.MSHFlexGrid1.set_TextMatrix(pidx, 12, rs1.Fields("refno").Value)
            myform1.MSHFlexGrid1.set_TextMatrix(pidx, 13, (rs1.Fields("remarks").Value).ToString)

            myform1.MSHFlexGrid1.Rows = myform1.MSHFlexGrid1.Rows + 1
            pidx = pidx + 1
            i = i + 1
            rs1.MoveNext()
        Loop
        ' State 1 is adStateOpen, so only a recordset that actually opened gets closed.
        If Not IsNothing(rs1) Then
            If rs1.State = 1 Then rs1.Close()
            rs1 = Nothing
        End If

        ' Growing Rows and pidx together by one leaves the row after the last data row blank and
        ' puts the totals one row lower.
        myform1.MSHFlexGrid1.Rows = myform1.MSHFlexGrid1.Rows + 1
        pidx = pidx + 1

        ' Str puts a leading space before a non-negative number, which the trims remove. Str(12)
        ' is " 12", so the cell reads "Total : 12".
        myform1.MSHFlexGrid1.set_TextMatrix(pidx, 2, "Total : " & LTrim(RTrim(Str(i))))
        myform1.MSHFlexGrid1.Row = pidx
        myform1.MSHFlexGrid1.Col = 2
        myform1.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform1.MSHFlexGrid1.CellFontBold = True

        myform1.MSHFlexGrid1.set_TextMatrix(pidx, 5, Format(sumamt, "########0.00"))
        myform1.MSHFlexGrid1.Row = pidx
        myform1.MSHFlexGrid1.Col = 5
        myform1.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform1.MSHFlexGrid1.CellFontBold = True

        myform1.MSHFlexGrid1.set_TextMatrix(pidx, 6, Format(sumless, "########0.00"))
        myform1.MSHFlexGrid1.Row = pidx
        myform1.MSHFlexGrid1.Col = 6
        myform1.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform1.MSHFlexGrid1.CellFontBold = True

        myform1.MSHFlexGrid1.set_TextMatrix(pidx, 7, Format(sumtax, "########0.00"))
        myform1.MSHFlexGrid1.Row = pidx
        myform1.MSHFlexGrid1.Col = 7
        myform1.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform1.MSHFlexGrid1.CellFontBold = True

        myform1.MSHFlexGrid1.set_TextMatrix(pidx, 10, Format(sumround, "########0.00"))
        myform1.MSHFlexGrid1.Row = pidx
        myform1.MSHFlexGrid1.Col = 10
        myform1.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform1.MSHFlexGrid1.CellFontBold = True

        myform1.MSHFlexGrid1.set_TextMatrix(pidx, 11, Format(summamt, "########0.00"))
        myform1.MSHFlexGrid1.Row = pidx
        myform1.MSHFlexGrid1.Col = 11
        myform1.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform1.MSHFlexGrid1.CellFontBold = True

        ' Adds two more rows: one blank spacer, then the replace-out title row.
        myform1.MSHFlexGrid1.Rows = myform1.MSHFlexGrid1.Rows + 2
        pidx = pidx + 2

        myform1.MSHFlexGrid1.set_TextMatrix(pidx, 2, "Replace Out Report")
        myform1.MSHFlexGrid1.Row = pidx
        myform1.MSHFlexGrid1.Col = 2
        myform1.MSHFlexGrid1.CellBackColor = Color.Yellow

        myform1.MSHFlexGrid1.Rows = myform1.MSHFlexGrid1.Rows + 1
        pidx = pidx + 1

        'Replace Out Report

        rs1 = Nothing
        rs1 = New ADODB.Recordset
        ' Applies the same date and party filter as the replace-in query, but on invdate, ordered
        ' by invdate and then the numeric value of invno.
        rs1.Open("select replaceout.* from replaceout where invdate between #" & Mid$(cdt1, 4, 2) & "-" & Mid$(cdt1, 1, 2) & "-" & Mid$(cdt1, 7, 4) & "# and #" & Mid$(cdt2, 4, 2) & "-" & Mid$(cdt2, 1, 2) & "-" & Mid$(cdt2, 7, 4) & "#  and (pcode in(" & PartyCodeListNumeric(P_Tcode) & ")) order by invdate,val(invno)", cn, CursorTypeEnum.adOpenStatic)
        If rs1.RecordCount > 0 Then rs1.MoveFirst()
        ' All section totals are reset here, including sumltax and tss, which only this section
        ' fills from the cash discount and freight columns.
        sumamt = 0
        sumless = 0
        sumtax = 0
        sumltax = 0
        tss = 0
        sumround = 0
        summamt = 0
        i = 0
        If rs1.RecordCount > 0 Then rs1.MoveFirst()
        Do While Not rs1.EOF
            myform1.MSHFlexGrid1.set_TextMatrix(pidx, 0, LTrim(RTrim(rs1.Fields("invno").Value)))
            myform1.MSHFlexGrid1.set_TextMatrix(pidx, 1, Format(rs1.Fields("invdate").Value, "dd/MM/yy"))
            pcode = rs1.Fields("pcode").Value
            rs = Nothing
            rs = New ADODB.Recordset
            rs.Open("select * from party where party.pcode=" & pcode, cn, CursorTypeEnum.adOpenStatic)
            If rs.RecordCount > 0 Then
                myform1.MSHFlexGrid1.set_TextMatrix(pidx, 2, rs.Fields("pname").Value)
                myform1.MSHFlexGrid1.set_TextMatrix(pidx, 3, rs.Fields("address1").Value)
                myform1.MSHFlexGrid1.set_TextMatrix(pidx, 4, rs.Fields("city").Value)
            Else
                myform1.MSHFlexGrid1.set_TextMatrix(pidx, 2, "  ")
                myform1.MSHFlexGrid1.set_TextMatrix(pidx, 3, "  ")
                myform1.MSHFlexGrid1.set_TextMatrix(pidx, 4, "  ")
            End If
            ' Replace-out rows put total, prodwisediscount and prodwisetax in columns 5 to 7. They
            ' also fill columns 8 and 9, which replace-in rows leave empty.
            myform1.MSHFlexGrid1.set_TextMatrix(pidx, 5, Format(rs1.Fields("total").Value, "########0.00"))
            sumamt = sumamt + Format(rs1.Fields("total").Value, "########0.00")
            myform1.MSHFlexGrid1.set_TextMatrix(pidx, 6, Format(rs1.Fields("prodwisediscount").Value, "########0.00"))
            sumless = sumless + Format(rs1.Fields("prodwisediscount").Value, "########0.00")
            myform1.MSHFlexGrid1.set_TextMatrix(pidx, 7, Format(rs1.Fields("prodwisetax").Value, "########0.00"))
            sumtax = sumtax + Format(rs1.Fields("prodwisetax").Value, "########0.00")

            myform1.MSHFlexGrid1.set_TextMatrix(pidx, 8, Format(rs1.Fields("cashdiscount").Value, "########0.00"))
            sumltax = sumltax + Format(rs1.Fields("cashdiscount").Value, "########0.00")

            myform1.MSHFlexGrid1.set_TextMatrix(pidx, 9, Format(rs1.Fields("frieght").Value, "########0.00"))
            tss = tss + Format(rs1.Fields("frieght").Value, "########0.00")

            myform1.MSHFlexGrid1.set_TextMatrix(pidx, 10, Format(rs1.Fields("roundedoff").Value, "########0.00"))
            sumround = sumround + Format(rs1.Fields("roundedoff").Value, "########0.00")
            myform1.MSHFlexGrid1.set_TextMatrix(pidx, 11, Format(rs1.Fields("gross").Value, "########0.00"))
            summamt = summamt + Format(rs1.Fields("gross").Value, "########0.00")
            myform1.MSHFlexGrid1.set_TextMatrix(pidx, 12, (rs1.Fields("remarks").Value).ToString)
            myform1.MSHFlexGrid1.Rows = myform1.MSHFlexGrid1.Rows + 1
            pidx = pidx + 1
            i = i + 1
            rs1.MoveNext()
        Loop
        If Not IsNothing(rs1) Then
            If rs1.State = 1 Then rs1.Close()
            rs1 = Nothing
        End If

        ' The form is shown only after both sections are filled, so it appears with the data
        ' already in place.
        myform1.Show()
        ' Rows grows by two but pidx by only one. The row at the old pidx stays blank above the
        ' totals, and one extra empty row is left below them.
        myform1.MSHFlexGrid1.Rows = myform1.MSHFlexGrid1.Rows + 2
        pidx = pidx + 1

        myform1.MSHFlexGrid1.set_TextMatrix(pidx, 2, "Total : " & LTrim(RTrim(Str(i))))
        myform1.MSHFlexGrid1.Row = pidx
        myform1.MSHFlexGrid1.Col = 2
        myform1.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform1.MSHFlexGrid1.CellFontBold = True

        myform1.MSHFlexGrid1.set_TextMatrix(pidx, 5, Format(sumamt, "########0.00"))
        myform1.MSHFlexGrid1.Row = pidx
        myform1.MSHFlexGrid1.Col = 5
        myform1.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform1.MSHFlexGrid1.CellFontBold = True

        myform1.MSHFlexGrid1.set_TextMatrix(pidx, 6, Format(sumless, "########0.00"))
        myform1.MSHFlexGrid1.Row = pidx
        myform1.MSHFlexGrid1.Col = 6
        myform1.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform1.MSHFlexGrid1.CellFontBold = True

        myform1.MSHFlexGrid1.set_TextMatrix(pidx, 7, Format(sumtax, "########0.00"))
        myform1.MSHFlexGrid1.Row = pidx
        myform1.MSHFlexGrid1.Col = 7
        myform1.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform1.MSHFlexGrid1.CellFontBold = True

        myform1.MSHFlexGrid1.set_TextMatrix(pidx, 8, Format(sumltax, "########0.00"))
        myform1.MSHFlexGrid1.Row = pidx
        myform1.MSHFlexGrid1.Col = 8
        myform1.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform1.MSHFlexGrid1.CellFontBold = True

        myform1.MSHFlexGrid1.set_TextMatrix(pidx, 9, Format(tss, "########0.00"))
        myform1.MSHFlexGrid1.Row = pidx
        myform1.MSHFlexGrid1.Col = 9
        myform1.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform1.MSHFlexGrid1.CellFontBold = True

        myform1.MSHFlexGrid1.set_TextMatrix(pidx, 10, Format(sumround, "########0.00"))
        myform1.MSHFlexGrid1.Row = pidx
        myform1.MSHFlexGrid1.Col = 10
        myform1.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform1.MSHFlexGrid1.CellFontBold = True

        myform1.MSHFlexGrid1.set_TextMatrix(pidx, 11, Format(summamt, "########0.00"))
        myform1.MSHFlexGrid1.Row = pidx
        myform1.MSHFlexGrid1.Col = 11
        myform1.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform1.MSHFlexGrid1.CellFontBold = True

        ' Closes the progress dialog that was opened on the first replace-in row.
        pmsCloseProcess(prnctr)
        ' Logs the form caption and the first 200 characters of the heading label, which holds the
        ' report title and date range.
        WriteUserlog(myform1.Text, Mid(myform1.Label3.Text, 1, 200), constring, LoginOperator)

        If cn.State = 1 Then
            cn.Close()
        End If
        myform1 = Nothing
        rs = Nothing
        rs1 = Nothing
        ' Drops the object references and forces a garbage collection, which lets the runtime
        ' release the wrappers around the ADODB objects without waiting for a later collection.
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Builds the IN list for both register queries from codes, which may be comma-separated text
    ''' of plain or single-quoted codes. Each piece is stripped of surrounding spaces and single
    ''' quotes, kept only if it parses as a Long, and re-emitted in plain form. Example: "'12', 7
    ''' ,abc" gives "12,7", and the abc piece is dropped. Nothing, or text with no numeric pieces,
    ''' gives an empty string, and duplicates are kept.
    ''' </summary>
    Private Function PartyCodeListNumeric(ByVal codes As Object) As String
        Dim parts As New List(Of String)
        Dim code As Long
        For Each item As String In Convert.ToString(codes).Split(","c)
            ' Long.TryParse uses integer style, so a leading sign is accepted ("-5" is kept as -5)
            ' while decimals such as "12.0" are rejected. code.ToString() drops leading zeros, so
            ' "007" becomes 7.
            If Long.TryParse(item.Trim(" "c, "'"c), code) Then parts.Add(code.ToString())
        Next
        Return String.Join(",", parts.ToArray())
    End Function
End Class
