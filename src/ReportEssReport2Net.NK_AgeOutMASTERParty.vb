Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' AGE OUTSTANDING MASTER PARTY WISE: the unpaid sale and transferout bills dated cdt1 to cdt2
    ''' of the parties that the chosen mledger entries name, party by party, each bill's balance
    ''' (gross - paid) put in an age column by its days from the bill date to cdt2. The age limits
    ''' are parameter.outstandingage1-3, as in AgeOutState_g29042019. P_TSNO holds the chosen
    ''' mledger.sno values (text) joined with commas; P_ROWS (the selection grid's row count) and h_cdt1
    ''' are not used.
    ''' </summary>
    Public Sub NK_AgeOutMASTERParty(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TSNO As String, ByVal P_ROWS As Object, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")
        On Error Resume Next
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim rs As New ADODB.Recordset
        Dim sel, sql, marks, party As String
        Dim codes() As String = Split(P_TSNO, ",")
        Dim age1, age2, age3 As Integer
        Dim i, p, nr, col, xitemno As Integer
        Dim lastpcode As Object = Nothing
        Dim bal As Double
        Dim ptot(9), gtot(9) As Double

        ' Val of the value joined to "" turns a NULL limit into 0, so a missing limit moves that
        ' age band down to zero days.
        rs.Open("select outstandingage1, outstandingage2, outstandingage3 from parameter", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        age1 = Val(rs.Fields("outstandingage1").Value & "")
        age2 = Val(rs.Fields("outstandingage2").Value & "")
        age3 = Val(rs.Fields("outstandingage3").Value & "")
        rs.Close()

        With myform
            .Show()
            .Label3.Font = New Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)
            .Text = "|| Age Outstanding Master Party Wise ||"
            .Label3.Text = "Age Wise OutStanding Master Party Wise From : " & Format(cdt1, "dd/MM/yy") & " To:" & Format(cdt2, "dd/MM/yy") & " As On:" & Format(cdt2, "dd/MM/yy")
            ' Clearing and setting Rows to 1 leaves only the header row, so each run starts from
            ' an empty grid before rows are appended at .Rows.
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 1
            .MSHFlexGrid1.set_Cols(10)
            .MSHFlexGrid1.FixedCols = 1
            ' With limits 30, 60 and 90 the age headers read "30 Days", "31-60 Days", "61-90 Days"
            ' and "> 90 Days".
            Dim heads() As String = {"PARTY INFO", "INV NO", "DATE", "DUEDATE", "GROSS", age1 & " Days", (age1 + 1) & "-" & age2 & " Days", (age2 + 1) & "-" & age3 & " Days", "> " & age3 & " Days", "TOTAL"}
            For i = 0 To 9
                .MSHFlexGrid1.set_TextMatrix(0, i, heads(i))
                .MSHFlexGrid1.set_ColWidth(i, IIf(i = 0, 3500, 1500))
                .MSHFlexGrid1.set_ColAlignment(i, IIf(i >= 4, 7, 1))
                .MSHFlexGrid1.set_ColAlignmentFixed(i, IIf(i >= 4, 7, 1))
            Next
        End With

        ' One placeholder per selected sno, for example three codes give "?,?,?". An empty P_TSNO
        ' still splits into one empty code and gives a single "?".
        marks = ""
        For i = 0 To UBound(codes)
            marks = marks & IIf(i = 0, "?", ",?")
        Next
        ' {T} stands for the bill table. Both halves share this text, so Sale and Transferout rows
        ' get the same date range, unpaid test and party filter.
        sel = "Select Party.Pcode As Pcode,Party.Pname As Pname,Party.City As City,{T}.Type As Type,{T}.Invno As Invno,{T}.Invdate As Invdate,{T}.Duedate As Duedate,{T}.Gross As Gross,{T}.Paid As Paid" &
              " From {T} INNER JOIN Party On {T}.Pcode = Party.Pcode" &
              " Where {T}.Invdate Between ? And ? And {T}.Paid < {T}.Gross And {T}.Pcode In (Select Mledger.Pcode From Mledger Where Mledger.Sno In (" & marks & "))"
        ' Sorting by Pname and then Pcode keeps each party's bills together, even when two parties
        ' share a name, which the party-change checks below rely on.
        sql = Replace(sel, "{T}", "Sale") & " Union All " & Replace(sel, "{T}", "Transferout") & " Order By Pname,Pcode,Invdate,Invno"
        Dim vals As New List(Of Object)
        ' The values follow the placeholders in order. Each half of the union needs cdt1, cdt2 and
        ' then every code, so the list is filled twice. For example, two codes give eight values.
        For p = 1 To 2
            vals.Add(cdt1)
            vals.Add(cdt2)
            For i = 0 To UBound(codes)
                vals.Add(Trim(codes(i)))
            Next
        Next
        rs = OpenWithParameters(cn, sql, vals.ToArray())

        With myform.MSHFlexGrid1
            While Not rs.EOF
                ' The first record opens the progress display and each later record polls it. A
                ' True status ends the method at once, so the grid keeps only the rows written so
                ' far, with no grand total and no log entry.
                If rs.AbsolutePosition = 1 Then
                    xitemno = pmsSetProcess("Please Wait !!! Preparing Report.....", "Age Outstanding Master Party Wise")
                ElseIf pmsProcessStatus(xitemno, "") Then
                    pmsCloseProcess(xitemno)
                    cn.Close()
                    Exit Sub
                End If
                ' A new party starts with its name (and city) on a yellow row.
                If rs.AbsolutePosition = 1 OrElse rs.Fields("Pcode").Value <> lastpcode Then
                    party = rs.Fields("Pname").Value & ""
                    If Len(Trim(rs.Fields("City").Value & "")) > 0 Then party = party & ", " & rs.Fields("City").Value
                    nr = .Rows
                    .Rows = nr + 1
                    .set_TextMatrix(nr, 0, party)
                    .Row = nr
                    .Col = 0
                    .CellBackColor = Color.Yellow
                    ' Only the age and total columns, 5 to 9, carry money, so only those party
                    ' totals are reset for the new party.
                    For i = 5 To 9
                        ptot(i) = 0
                    Next
                End If
                bal = rs.Fields("Gross").Value - IIf(IsDBNull(rs.Fields("Paid").Value), 0, rs.Fields("Paid").Value)
                ' Days from the bill date to cdt2: up to age1 is column 5, up to age2 column 6, up
                ' to age3 column 7, older column 8.
                Select Case DateDiff(DateInterval.Day, CDate(rs.Fields("Invdate").Value), cdt2)
                    ' With limits 30, 60 and 90, a bill dated 45 days before cdt2 fails the first
                    ' case and matches <= 60, so it lands in column 6.
                    Case Is <= age1 : col = 5
                    Case Is <= age2 : col = 6
                    Case Is <= age3 : col = 7
                    Case Else : col = 8
                End Select
                nr = .Rows
                .Rows = nr + 1
                ' The bill is identified by its Type and its number joined with a dash.
                .set_TextMatrix(nr, 1, rs.Fields("Type").Value & "-" & rs.Fields("Invno").Value)
                .set_TextMatrix(nr, 2, Format(rs.Fields("Invdate").Value, "dd/MM/yy"))
                If Not IsDBNull(rs.Fields("Duedate").Value) Then .set_TextMatrix(nr, 3, Format(rs.Fields("Duedate").Value, "dd/MM/yy"))
                .set_TextMatrix(nr, 4, Format(rs.Fields("Gross").Value, "########0.00"))
                ' The balance appears twice in the row, once in its age column and once in the
                ' TOTAL column, so each row's age cells add up to its total.
                .set_TextMatrix(nr, col, Format(bal, "########0.00"))
                .set_TextMatrix(nr, 9, Format(bal, "########0.00"))
                ' Party and grand totals grow in the same age column and in column 9, so a party
                ' total row's columns 5 to 8 add up to its column 9.
                ptot(col) = ptot(col) + bal
                ptot(9) = ptot(9) + bal
                gtot(col) = gtot(col) + bal
                gtot(9) = gtot(9) + bal
                ' The code is saved before MoveNext so the check below compares the next record,
                ' or EOF, against the bill just written.
                lastpcode = rs.Fields("Pcode").Value
                rs.MoveNext()
                ' The party's total row follows its last bill, then one blank row.
                If rs.EOF OrElse rs.Fields("Pcode").Value <> lastpcode Then
                    nr = .Rows
                    .Rows = nr + 2
                    .set_TextMatrix(nr, 2, "Total")
                    For i = 5 To 9
                        .set_TextMatrix(nr, i, Format(ptot(i), "########0.00"))
                    Next
                    .Row = nr
                    .Col = 9
                    .CellBackColor = Color.Yellow
                End If
            End While
            ' The grand total row is written even when no bill matched, and then it shows 0.00 in
            ' every column.
            nr = .Rows
            .Rows = nr + 2
            .set_TextMatrix(nr, 2, "G. Total")
            For i = 5 To 9
                .set_TextMatrix(nr, i, Format(gtot(i), "########0.00"))
            Next
            .Row = nr
            .Col = 9
            .CellBackColor = Color.Yellow
            .FixedRows = 1
        End With
        rs.Close()
        pmsCloseProcess(xitemno)
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        cn.Close()
        rs = Nothing
        GC.Collect()
    End Sub

End Class
