Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Builds a two-part grid on myform: replacein records ("Replace In Report") first, then
    ''' replaceout records ("Replace Out Report") for the same dates and party codes, each section
    ''' followed by a yellow, bold totals row. With On Error Resume Next, any failing statement (a
    ''' bad query, a null field in Format or a sum) is skipped and the rest still runs, so a section
    ''' can come out partly filled.
    ''' </summary>
    Public Sub ReplInReplOutRegister_g160318(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_Tcode As Object, ByVal LoginOperator As String)
        On Error Resume Next
        Dim Cn As New ADODB.Connection
        Cn.Open(constring)
        ' Clearing rows and columns first keeps an earlier report's cells from surviving into this
        ' one.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        ' Header captions are stored at indices 1 to 14 and copied to grid columns 0 to 13, so
        ' index 0 stays unused.
        Dim dwxcl(15)
        Dim rs, Rs1 As New ADODB.Recordset
        ' Dates go in as #MM/dd/yyyy# literals and P_Tcode is pasted inside IN(...) exactly as
        ' given. val(creditno) sorts numbers by value, so "9" comes before "10".
        rs.Open("select replacein.* from replacein where creditdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#  and (pcode in(" & P_Tcode & ")) order by creditdate,val(creditno)", Cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        Dim Cll As Integer
        With myform
            ' Row 0 holds the captions and row 1 stays blank; Ctr starts at 1 and is raised before
            ' every write, so Ctr always names the row about to be filled.
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(14)
            ' With no fixed columns, the REPL NO. column scrolls with the rest.
            .MSHFlexGrid1.FixedCols = 0
            If rs.recordcount > 0 Then
                rs.MoveFirst()
            End If
            .Text = "Replace In And Replace Out Report"
            .Label3.Text = "Replace In And Replace Out Report  From " & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy")
            dwxcl(1) = "REPL NO." : dwxcl(2) = "REPL DATE" : dwxcl(3) = "PARTY" : dwxcl(4) = "ADDRESS" : dwxcl(5) = "CITY" : dwxcl(6) = "AMT" : dwxcl(7) = "DIS." : dwxcl(8) = "TAX" : dwxcl(9) = "CASH DIS." : dwxcl(10) = "OTHER ADJ." : dwxcl(11) = "ROUND OFF" : dwxcl(12) = "GROSS" : dwxcl(13) = "REF. NO." : dwxcl(14) = "REMARKS"
            For Cll = 0 To 13
                .MSHFlexGrid1.set_TextMatrix(0, Cll, dwxcl(Cll + 1))
            Next
            .MSHFlexGrid1.set_ColWidth(0, 1300)
            .MSHFlexGrid1.set_ColWidth(1, 1200)
            .MSHFlexGrid1.set_ColWidth(2, 3000)
            .MSHFlexGrid1.set_ColWidth(3, 3000)
            .MSHFlexGrid1.set_ColWidth(4, 2600)
            .MSHFlexGrid1.set_ColWidth(5, 2000)
            .MSHFlexGrid1.set_ColWidth(6, 2000)
            .MSHFlexGrid1.set_ColWidth(7, 1600)
            .MSHFlexGrid1.set_ColWidth(8, 1500)
            .MSHFlexGrid1.set_ColWidth(9, 1500)
            .MSHFlexGrid1.set_ColWidth(10, 1500)
            .MSHFlexGrid1.set_ColWidth(11, 2000)
            .MSHFlexGrid1.set_ColWidth(12, 2000)
            .MSHFlexGrid1.set_ColWidth(13, 2000)

            ' In the flex grid, alignment 1 is left-centre and 7 is right-centre, so text columns
            ' sit left and most amount columns sit right.
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignment(2, 1)
            .MSHFlexGrid1.set_ColAlignment(4, 1)
            .MSHFlexGrid1.set_ColAlignment(5, 7)
            .MSHFlexGrid1.set_ColAlignment(6, 7)
            .MSHFlexGrid1.set_ColAlignment(7, 7)
            .MSHFlexGrid1.set_ColAlignment(8, 7)
            .MSHFlexGrid1.set_ColAlignment(10, 7)
            .MSHFlexGrid1.set_ColAlignment(11, 7)
            .MSHFlexGrid1.set_ColAlignment(12, 1)
            .MSHFlexGrid1.set_ColAlignment(13, 1)


            ' Each total is reset to 0 before its section. Adding a Format result (a string) to a
            ' number converts it back under Option Strict Off, so every value is rounded to two
            ' places before it is summed.
            Dim tot, lessdis, ot1, ot2, ot3, tot2, Ctr As Object
            tot = 0
            lessdis = 0
            ot1 = 0
            ot2 = 0
            ot3 = 0
            tot2 = 0
            Ctr = 1
            Cll = 0
            Rs1.Index = "party1"
            ' Trace: Rows goes from 2 to 3 and the section title lands in row 2, column 2; the
            ' next increment makes row 3 the first data row.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            Ctr = Ctr + 1
            .MSHFlexGrid1.set_TextMatrix(Ctr, 2, "Replace In Report")
            .MSHFlexGrid1.Row = Ctr
            .MSHFlexGrid1.Col = 2
            ' Setting Row and Col picks the current cell, and CellBackColor and CellFontBold then
            ' apply only to that cell.
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            Ctr = Ctr + 1
            If rs.recordcount > 0 Then
                rs.MoveFirst()
            End If
            ' With no records EOF is already true, so the section shows only its title and a
            ' "Total-0" row with 0.00 amounts.
            While rs.EOF <> True
                .MSHFlexGrid1.set_TextMatrix(Ctr, 0, LTrim(RTrim(rs.Fields("creditno").Value)))
                .MSHFlexGrid1.set_TextMatrix(Ctr, 1, Format(rs.Fields("creditdate").Value, "dd/MM/yy"))
                Dim pcode1 As Object
                pcode1 = rs.Fields("pcode").Value
                ' Rs1 is reused for every record's party lookup, so it must be closed before it is
                ' opened again.
                If Rs1.State = 1 Then Rs1.Close()
                Rs1.Open("select * from party where party.pcode=" & pcode1, Cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                ' When no party matches the code, columns 2 to 4 get two spaces instead of staying
                ' empty.
                If Rs1.recordcount > 0 Then
                    .MSHFlexGrid1.set_TextMatrix(Ctr, 2, Rs1.Fields("pname").Value)
                    .MSHFlexGrid1.set_TextMatrix(Ctr, 3, Rs1.Fields("address1").Value)
                    .MSHFlexGrid1.set_TextMatrix(Ctr, 4, Rs1.Fields("city").Value)
                Else
                    .MSHFlexGrid1.set_TextMatrix(Ctr, 2, "  ")
                    .MSHFlexGrid1.set_TextMatrix(Ctr, 3, "  ")
                    .MSHFlexGrid1.set_TextMatrix(Ctr, 4, "  ")
                End If
                .MSHFlexGrid1.set_TextMatrix(Ctr, 5, Format(rs.Fields("amount").Value, "########0.00"))
                ' Example: amounts 100.5 and 20 show as "100.50" and "20.00", and tot becomes
                ' 120.5, printed as "120.50".
                tot = tot + Format(rs.Fields("amount").Value, "########0.00")
                .MSHFlexGrid1.set_TextMatrix(Ctr, 6, Format(rs.Fields("lessdiscount").Value, "########0.00"))
                lessdis = lessdis + Format(rs.Fields("lessdiscount").Value, "########0.00")
                .MSHFlexGrid1.set_TextMatrix(Ctr, 7, Format(rs.Fields("prodtax").Value, "########0.00"))
                ot1 = ot1 + Format(rs.Fields("prodtax").Value, "########0.00")
                ' Replace In rows leave columns 8 and 9 empty; roundedoff goes under ROUND OFF and
                ' gross under GROSS.
                .MSHFlexGrid1.set_TextMatrix(Ctr, 10, Format(rs.Fields("roundedoff").Value, "########0.00"))
                ot3 = ot3 + Format(rs.Fields("roundedoff").Value, "########0.00")
                .MSHFlexGrid1.set_TextMatrix(Ctr, 11, Format(rs.Fields("gross").Value, "########0.00"))
                tot2 = tot2 + Format(rs.Fields("gross").Value, "########0.00")
                .MSHFlexGrid1.set_TextMatrix(Ctr, 12, rs.Fields("refno").Value)
                .MSHFlexGrid1.set_TextMatrix(Ctr, 13, rs.Fields("remarks").Value)
                ' A row is added after each record, so the grid always ends with one empty row
                ' below the last record.
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                Ctr = Ctr + 1
                ' Cll counts the records in the current section and feeds the "Total-N" caption.
                Cll = Cll + 1
                rs.MoveNext()
            End While
            ' Ctr first points at the trailing empty row, so stepping one more leaves that row
            ' blank between the data and the total. Trace: three records in rows 3 to 5 leave row
            ' 6 empty and put the total in row 7.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            Ctr = Ctr + 1
            ' Str puts a leading space before a positive number, which the trims remove, giving
            ' for example "Total-3".
            .MSHFlexGrid1.set_TextMatrix(Ctr, 2, "Total-" & LTrim(RTrim(Str(Cll))))

            .MSHFlexGrid1.Row = Ctr
            .MSHFlexGrid1.Col = 2
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.CellFontBold = True
            .MSHFlexGrid1.set_TextMatrix(Ctr, 5, Format(tot, "########0.00"))
            .MSHFlexGrid1.Row = Ctr
            .MSHFlexGrid1.Col = 5
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.CellFontBold = True
            .MSHFlexGrid1.set_TextMatrix(Ctr, 6, Format(lessdis, "########0.00"))
            .MSHFlexGrid1.Row = Ctr
            .MSHFlexGrid1.Col = 6
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.CellFontBold = True
            .MSHFlexGrid1.set_TextMatrix(Ctr, 7, Format(ot1, "########0.00"))
            .MSHFlexGrid1.Row = Ctr
            .MSHFlexGrid1.Col = 7
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.CellFontBold = True
            .MSHFlexGrid1.set_TextMatrix(Ctr, 10, Format(ot3, "########0.00"))
            .MSHFlexGrid1.Row = Ctr
            .MSHFlexGrid1.Col = 10
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.CellFontBold = True
            .MSHFlexGrid1.set_TextMatrix(Ctr, 11, Format(tot2, "########0.00"))
            .MSHFlexGrid1.Row = Ctr
            .MSHFlexGrid1.Col = 11
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.CellFontBold = True
            ' Two more rows leave one blank row after the totals, and the Replace Out title goes
            ' on the second.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 2
            Ctr = Ctr + 2
            .MSHFlexGrid1.set_TextMatrix(Ctr, 2, "Replace Out Report")
            .MSHFlexGrid1.Row = Ctr
            .MSHFlexGrid1.Col = 2
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            Ctr = Ctr + 1
            If rs.State = 1 Then rs.Close()
            ' Same date range and party filter as the first query, but on invdate, ordered by
            ' invdate and the numeric value of invno.
            rs.Open("select replaceout.* from replaceout where invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#  and (pcode in(" & P_Tcode & ")) order by invdate,val(invno)", Cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If rs.recordcount > 0 Then
                rs.MoveFirst()
            End If
            ' Every running total is zeroed so that the Replace Out sums do not include Replace In
            ' values; tot3 is added for freight.
            tot = 0
            lessdis = 0
            ot1 = 0
            ot2 = 0
            Dim tot3 As Object
            tot3 = 0
            ot3 = 0
            tot2 = 0
            Cll = 0
            If rs.recordcount > 0 Then
                rs.MoveFirst()
            End If
            While rs.EOF <> True
                .MSHFlexGrid1.set_TextMatrix(Ctr, 0, LTrim(RTrim(rs.Fields("invno").Value)))
                .MSHFlexGrid1.set_TextMatrix(Ctr, 1, Format(rs.Fields("invdate").Value, "dd/MM/yy"))
                Dim pcode1 As Object
                pcode1 = rs.Fields("pcode").Value
                If Rs1.State = 1 Then Rs1.Close()
                Rs1.Open("select * from party where party.pcode=" & pcode1, Cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                If Rs1.recordcount > 0 Then
                    .MSHFlexGrid1.set_TextMatrix(Ctr, 2, Rs1.Fields("pname").Value)
                    .MSHFlexGrid1.set_TextMatrix(Ctr, 3, Rs1.Fields("address1").Value)
                    .MSHFlexGrid1.set_TextMatrix(Ctr, 4, Rs1.Fields("city").Value)
                Else
                    .MSHFlexGrid1.set_TextMatrix(Ctr, 2, "  ")
                    .MSHFlexGrid1.set_TextMatrix(Ctr, 3, "  ")
                    .MSHFlexGrid1.set_TextMatrix(Ctr, 4, "  ")
                End If
                .MSHFlexGrid1.set_TextMatrix(Ctr, 5, Format(rs.Fields("total").Value, "########0.00"))
                tot = tot + Format(rs.Fields("total").Value, "########0.00")
                .MSHFlexGrid1.set_TextMatrix(Ctr, 6, Format(rs.Fields("prodwisediscount").Value, "########0.00"))
                lessdis = lessdis + Format(rs.Fields("prodwisediscount").Value, "########0.00")
                .MSHFlexGrid1.set_TextMatrix(Ctr, 7, Format(rs.Fields("prodwisetax").Value, "########0.00"))
                ot1 = ot1 + Format(rs.Fields("prodwisetax").Value, "########0.00")
                ' Replace Out fills columns 8 and 9 as well: cash discount under CASH DIS. and
                ' frieght under OTHER ADJ.
                .MSHFlexGrid1.set_TextMatrix(Ctr, 8, Format(rs.Fields("cashdiscount").Value, "########0.00"))
                ot2 = ot2 + Format(rs.Fields("cashdiscount").Value, "########0.00")
                .MSHFlexGrid1.set_TextMatrix(Ctr, 9, Format(rs.Fields("frieght").Value, "########0.00"))
                tot3 = tot3 + Format(rs.Fields("frieght").Value, "########0.00")
                .MSHFlexGrid1.set_TextMatrix(Ctr, 10, Format(rs.Fields("roundedoff").Value, "########0.00"))
                ot3 = ot3 + Format(rs.Fields("roundedoff").Value, "########0.00")
                .MSHFlexGrid1.set_TextMatrix(Ctr, 11, Format(rs.Fields("gross").Value, "########0.00"))
                tot2 = tot2 + Format(rs.Fields("gross").Value, "########0.00")
                .MSHFlexGrid1.set_TextMatrix(Ctr, 12, rs.Fields("remarks").Value)
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                Ctr = Ctr + 1
                Cll = Cll + 1
                rs.MoveNext()
            End While
            ' The form is shown before the Replace Out totals row is written, so those cells are
            ' filled while it is already visible.
            .Show()
            ' Ctr points at the trailing empty row E. Adding three rows and moving Ctr by two
            ' leaves rows E and E+1 blank, puts the total in E+2 and leaves E+3 as a blank last
            ' row.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 3
            Ctr = Ctr + 2
            .MSHFlexGrid1.set_TextMatrix(Ctr, 2, "Total-" & LTrim(RTrim(Str(Cll))))
            .MSHFlexGrid1.Row = Ctr
            .MSHFlexGrid1.Col = 2
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.CellFontBold = True
            .MSHFlexGrid1.set_TextMatrix(Ctr, 5, Format(tot, "########0.00"))
            .MSHFlexGrid1.Row = Ctr
            .MSHFlexGrid1.Col = 5
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.CellFontBold = True
            .MSHFlexGrid1.set_TextMatrix(Ctr, 6, Format(lessdis, "########0.00"))
            .MSHFlexGrid1.Row = Ctr
            .MSHFlexGrid1.Col = 6
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.CellFontBold = True
            .MSHFlexGrid1.set_TextMatrix(Ctr, 7, Format(ot1, "########0.00"))
            .MSHFlexGrid1.Row = Ctr
            .MSHFlexGrid1.Col = 7
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.CellFontBold = True
            .MSHFlexGrid1.set_TextMatrix(Ctr, 8, Format(ot2, "########0.00"))
            .MSHFlexGrid1.Row = Ctr
            .MSHFlexGrid1.Col = 8
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.CellFontBold = True
            .MSHFlexGrid1.set_TextMatrix(Ctr, 9, Format(tot3, "########0.00"))
            .MSHFlexGrid1.Row = Ctr
            .MSHFlexGrid1.Col = 9
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.CellFontBold = True
            .MSHFlexGrid1.set_TextMatrix(Ctr, 10, Format(ot3, "########0.00"))
            .MSHFlexGrid1.Row = Ctr
            .MSHFlexGrid1.Col = 10
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.CellFontBold = True
            .MSHFlexGrid1.set_TextMatrix(Ctr, 11, Format(tot2, "########0.00"))
            .MSHFlexGrid1.Row = Ctr
            .MSHFlexGrid1.Col = 11
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.CellFontBold = True
        End With
        ' Only the connection is closed here; the grid keeps the finished report for the caller.
        If Cn.State = 1 Then Cn.Close()
    End Sub
End Class
