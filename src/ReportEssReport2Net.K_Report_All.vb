' Builds a bank clear-date listing on the passed form. It picks up to three SQL queries from the
' report number and the source selectors, runs them on one ADO connection, and writes one grid row
' for each matched record. Rows are always appended in a fixed order: money receipts first, then
' vouchers, then journals. Each row also gets the amount from the first qualifying detail line and
' the name of that line's party. A progress window opens on the first money receipt and is closed
' at the end, and the run is then written to the user log.
Imports ADODB
Imports Microsoft.VisualBasic.Compatibility

Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' myform is used late-bound through Object, so it must expose Label3, Text, Show, Hide and
    ''' MSHFlexGrid1, or those calls fail silently under the error handler. k_sllist1 must be an
    ''' array whose elements are 1, 2 or 3; each value selects the money, voucher or journal source.
    ''' Elements with other values are ignored, and duplicates only rebuild the same query.
    ''' </summary>
    Public Sub K_Report_All(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal K_SlList As String, ByVal k_sllist1 As Object, ByVal K_RepNo As Integer, ByVal K_reptitle As String, ByVal LoginOperator As String)
        ' Every failing statement is skipped and the next one runs. For example, if the connection
        ' cannot open, each later Open and field read fails quietly, and the form keeps only the
        ' header and the blank row.
        On Error Resume Next


        Dim Mo As Object
        Dim i As Object
        Dim exlr As New clsPmsErrorLog
        Dim Mod_cn As New Connection
        ' This one connection serves the three main queries and every per-row detail and party
        ' lookup. It is closed either at the end or on the cancel exit.
        Mod_cn.Open(constring)
        Dim Mrs_DDCH As Recordset
        Dim Mrs_Mone As Recordset
        Dim Mrs_Money As Recordset
        Dim p_mrp As Long

        Dim Mdt5 As String
        Dim Mdt7 As String
        Dim Mdt9 As String
        Dim Mdt6 As String
        Dim Mdt8 As String
        Dim Mdt10 As String
        Dim Mdt11 As String
        Dim A As Integer
        Dim Mrnd As Integer
        Dim m_Memo As String
        Dim M_RecNo As Integer
        Dim M_Process As Integer
        Dim Mstring As String, Mstring1 As String
        ' Index 0, 1 and 2 stand for money, voucher and journal. True means that source was not
        ' requested, so its recordset is dropped and its fill loop below is skipped.
        Dim M_C(2) As Boolean
        Dim mcyr As Boolean
        Dim p_Dt11 As Date
        Dim p_Dt12 As Date
        Dim Qredt1 As String
        Dim Qredt2 As String
        Dim mrepname As String
        Dim Mrepname1 As String
        Dim Mrepname2 As String
        Dim Rs_DDCH As Recordset
        Dim Rs_Money As Recordset
        Dim Rs_Money1 As Recordset
        Dim Rs_Money2 As Recordset
        Dim Rs_Mone As Recordset

        Rs_DDCH = New Recordset
        Rs_Money = New Recordset
        Rs_Money1 = New Recordset
        Rs_Money2 = New Recordset
        Rs_Mone = New Recordset

        Mrs_DDCH = New Recordset
        Mrs_Mone = New Recordset
        Mrs_Money = New Recordset

        If Mo = 0 Then myform.Show() Else myform.Hide()

        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        myform.Text = "|| Bank Clear Date (Other Report) ||"

        ' This caption is reused at the end as the user-log detail, cut to 200 characters.
        myform.Label3.Text = K_reptitle & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        p_Dt11 = cdt1
        p_Dt12 = cdt2

        ' Any # wrappers are stripped so that callers may pass the dates bare or already wrapped.
        ' Each query adds exactly one # on each side, as Access date literals need.
        p_Dt1 = Replace(p_Dt1, "#", "")
        p_Dt2 = Replace(p_Dt2, "#", "")

        ' K_RepNo picks the filter. 1 means cleared within the range. 2 means entry date (mdate)
        ' in the range and not yet cleared. 3 means clear date in the range, with nulls dropped by
        ' BETWEEN. 4 means mopdate in the range, with no ordering. Any other value builds no
        ' query, so the query strings stay Nothing and compare equal to "" below.
        If K_RepNo = 1 Then

            ' UBound needs k_sllist1 to be an array. With On Error Resume Next, a non-array input
            ' skips the loop and leaves every source unrequested.
            For i = 0 To UBound(k_sllist1)

                A = k_sllist1(i)

                If A = 1 Then


                    ' The explicit "Is Not null" repeats what BETWEEN already enforces. Ordering
                    ' by val(mno) sorts entry numbers numerically, so "9" comes before "10", where
                    ' a text sort would put "10" first.
                    Qredt1 = "select [money].* from [money]" & _
                             " where mop in('H','D')" & _
                             " and  [money].cleardate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#" & _
                             " And cleardate Is Not null order by val(mno)"


                ElseIf A = 2 Then

                    Qredt2 = "Select voucher.* from voucher" & _
                            " where mop In('H','D') and  voucher.cleardate between #" & p_Dt1 & "# And #" & p_Dt2 & "# and cleardate is not null order by val(mno)"

                ElseIf A = 3 Then

                    Mrepname1 = "select journal.* from journal where mop in('H','D') and  journal.cleardate between #" & p_Dt1 & "# And #" & p_Dt2 & "# and cleardate is not null order by val(mno)"

                End If
            Next i

        ElseIf K_RepNo = 2 Then

            For i = 0 To UBound(k_sllist1)

                A = k_sllist1(i)

                If A = 1 Then

                    ' For the pending case the range is tested on mdate, because cleardate is null
                    ' for every row this query returns.
                    Qredt1 = "select [money].* from [money] where mop in('H','D') and  [money].mdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# and cleardate is null" & _
                             " order by val(mno)"

                ElseIf A = 2 Then

                    Qredt2 = "select voucher.* from voucher" & _
                             " where mop in('H','D') and  voucher.mdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# and cleardate is null" & _
                             " order by val(mno)"
                ElseIf A = 3 Then

                    Mrepname1 = "select journal.* from journal" & _
                             " where mop in('H','D') and  journal.mdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# and cleardate is null" & _
                             " order by val(mno)"
                End If
            Next i


        ElseIf K_RepNo = 3 Then

            For i = 0 To UBound(k_sllist1)

                A = k_sllist1(i)

                If A = 1 Then

                    Qredt1 = "select [money].* from [money] where mop in('H','D') and  [money].cleardate between #" & p_Dt1 & "# And #" & p_Dt2 & "# order by val(mno)"

                ElseIf A = 2 Then

                    Qredt2 = "select voucher.* from voucher" & _
                            " where mop in('H','D') and  voucher.cleardate between #" & p_Dt1 & "# And #" & p_Dt2 & "# order by val(mno)"

                ElseIf A = 3 Then

                    Mrepname1 = "select journal.* from journal" & _
                            " where mop in('H','D') and  journal.cleardate between #" & p_Dt1 & "# And #" & p_Dt2 & "# order by val(mno)"

                End If
            Next i

        ElseIf K_RepNo = 4 Then

            For i = 0 To UBound(k_sllist1)

                A = k_sllist1(i)

                If A = 1 Then

                    ' Unlike the other report numbers, these queries have no ORDER BY, so rows
                    ' come in whatever order the provider returns.
                    Qredt1 = "select [money].* from [money] where mop in('H','D') and  [money].mopdate between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

                ElseIf A = 2 Then

                    Qredt2 = "select voucher.* from voucher" & _
                            " where mop in('H','D') and  voucher.mopdate between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

                ElseIf A = 3 Then

                    Mrepname1 = "select journal.* from journal" & _
                            " where mop in('H','D') and  journal.mopdate between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

                End If
            Next i

        End If

        With myform
            ' Row 0 is a fixed header over nine columns. Row 1 starts blank and is where the first
            ' data record lands.
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(9)
            .MSHFlexGrid1.fixedrows = 1

            .MSHFlexGrid1.set_ColWidth(0, 1800)
            .MSHFlexGrid1.set_ColWidth(1, 800)
            .MSHFlexGrid1.set_ColWidth(2, 1100)
            .MSHFlexGrid1.set_ColWidth(3, 1400)
            .MSHFlexGrid1.set_ColWidth(4, 1300)
            .MSHFlexGrid1.set_ColWidth(5, 2500)
            .MSHFlexGrid1.set_ColWidth(6, 1500)
            .MSHFlexGrid1.set_ColWidth(7, 1500)
            .MSHFlexGrid1.set_ColWidth(8, 1500)

            ' Alignment 1 is left-centre and 7 is right-centre in the flex grid's alignment
            ' constants. Only the amount column (6) is right-aligned, in both its data and fixed
            ' cells.
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignment(2, 1)
            .MSHFlexGrid1.set_ColAlignment(3, 1)
            .MSHFlexGrid1.set_ColAlignment(4, 1)
            .MSHFlexGrid1.set_ColAlignment(5, 1)
            .MSHFlexGrid1.set_ColAlignment(6, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(6, 7)
            .MSHFlexGrid1.set_ColAlignment(7, 1)
            .MSHFlexGrid1.set_ColAlignment(8, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 0, "TYPE OF")
            .MSHFlexGrid1.set_TextMatrix(0, 1, "NO")
            .MSHFlexGrid1.set_TextMatrix(0, 2, "DATE")
            .MSHFlexGrid1.set_TextMatrix(0, 3, "DD/CH NO")
            .MSHFlexGrid1.set_TextMatrix(0, 4, "CLEAR DATE")
            .MSHFlexGrid1.set_TextMatrix(0, 5, "PARTY NAME")
            .MSHFlexGrid1.set_TextMatrix(0, 6, "AMT")
            .MSHFlexGrid1.set_TextMatrix(0, 7, "BANK NAME")
            .MSHFlexGrid1.set_TextMatrix(0, 8, "DD/CH DATE")

            .MSHFlexGrid1.set_TextMatrix(1, 0, "")
            .MSHFlexGrid1.set_TextMatrix(1, 1, "")
            .MSHFlexGrid1.set_TextMatrix(1, 2, "")
            .MSHFlexGrid1.set_TextMatrix(1, 3, "")
            .MSHFlexGrid1.set_TextMatrix(1, 4, "")
            .MSHFlexGrid1.set_TextMatrix(1, 5, "")
            .MSHFlexGrid1.set_TextMatrix(1, 6, "")
            .MSHFlexGrid1.set_TextMatrix(1, 7, "")
            .MSHFlexGrid1.set_TextMatrix(1, 8, "")
        End With

        With myform
            .MSHFlexGrid1.set_TextMatrix(1, 0, "")
            .MSHFlexGrid1.set_TextMatrix(1, 1, "")
            .MSHFlexGrid1.set_TextMatrix(1, 2, "")
            .MSHFlexGrid1.set_TextMatrix(1, 3, "")
            .MSHFlexGrid1.set_TextMatrix(1, 4, "")
            .MSHFlexGrid1.set_TextMatrix(1, 5, "")
            .MSHFlexGrid1.set_TextMatrix(1, 6, "")
            .MSHFlexGrid1.set_TextMatrix(1, 7, "")
            .MSHFlexGrid1.set_TextMatrix(1, 8, "")
        End With

        '**********************************************************************************************
        '********** Report For Money Receipts ***********
        '***********************************************************************************************
        If Qredt1 = "" Then

            ' No query was built for money receipts, so the recordset is dropped, and the flag
            ' makes the fill loop skip any access to it.
            Mrs_Mone = Nothing
            M_C(0) = True

        Else

            ' A static cursor is needed because the fill loop relies on RecordCount and
            ' AbsolutePosition, which a forward-only cursor does not report.
            Mrs_Mone.Open(Qredt1, Mod_cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            M_C(0) = False
            Mstring = "MONEY RECEIPT"

        End If

        '*************** Report For Voucher *************
        If Qredt2 = "" Then

            Rs_Money1 = Nothing
            M_C(1) = True

        Else

            ' The voucher and journal recordsets are opened the same way. Their RecordCount guards
            ' the loops below.
            Rs_Money1.Open(Qredt2, Mod_cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            M_C(1) = False
            Mstring1 = "VOUCHER"

        End If

        ' *************** Report For Journal ************
        If Mrepname1 = "" Then

            Rs_Money2 = Nothing
            M_C(2) = True

        Else

            Rs_Money2.Open(Mrepname1, Mod_cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            M_C(2) = False
            Mrepname2 = "JOURNAL"

        End If

        With myform

            ' Rows is reset to 2 before filling, so the first appended record overwrites blank row
            ' 1.
            .MSHFlexGrid1.Rows = 2

            If M_C(0) = False Then

                ' An empty result skips the loop, so M_Process stays unset, and no progress window
                ' is ever opened when there are no money receipts.
                If Mrs_Mone.RecordCount > 0 Then

                    Mrs_Mone.MoveFirst()
                    mcyr = True

                    Do While Not Mrs_Mone.EOF
                        ' AbsolutePosition is 1-based, so p_mrp is 1 only for the first record.
                        ' That makes the progress window open exactly once.
                        M_RecNo = Mrs_Mone.AbsolutePosition
                        p_mrp = M_RecNo

                        mrepname = "Bank Clear Date From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

                        ' On later rows, if pmsProcessStatus returns True the sub leaves at once.
                        ' The grid stays as filled so far; the process window and connection are
                        ' closed, and the user log below is not reached. This check runs only in the
                        ' money receipt loop.
                        If Val(p_mrp) = 1 Then
                            M_Process = pmsSetProcess("Please Wait !!! Preparing Report.....", mrepname)
                        ElseIf pmsProcessStatus(M_Process, "") Then
                            pmsCloseProcess(M_Process)
                            Mod_cn.Close()
                            Exit Sub
                        End If

                        m_Memo = "Gathering Information....."

                        ' Each record adds a row and then writes to Rows - 2. This keeps one blank
                        ' row at the bottom. Starting from Rows = 2, the first record makes Rows 3
                        ' and writes row 1. After n records, rows 1 to n hold data and row n+1 is
                        ' blank.
                        .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                        Mrnd = .MSHFlexGrid1.Rows - 2

                        .MSHFlexGrid1.set_TextMatrix(Mrnd, 0, Mstring)
                        .MSHFlexGrid1.set_TextMatrix(Mrnd, 1, Mrs_Mone.Fields("mno").Value)

                        ' Dates are shown two-digit-year as dd/MM/yy, the same as the caption.
                        Mdt5 = Format(Mrs_Mone.Fields("mdate").Value, "dd/MM/yy")


                        .MSHFlexGrid1.set_TextMatrix(Mrnd, 2, IIf(Not IsDBNull(Mdt5), Mdt5, ""))
                        .MSHFlexGrid1.set_TextMatrix(Mrnd, 3, IIf(Not IsDBNull(Mrs_Mone.Fields("mopno").Value), Mrs_Mone.Fields("mopno").Value, ""))

                        Mdt7 = Format(Mrs_Mone.Fields("cleardate").Value, "dd/MM/yy")

                        .MSHFlexGrid1.set_TextMatrix(Mrnd, 4, IIf(Not IsDBNull(Mdt7), Mdt7, ""))

                        ' A fresh recordset is created for each row, because the previous one was
                        ' closed and released at the end of the last iteration.
                        Mrs_DDCH = Nothing
                        Mrs_DDCH = New Recordset

                        ' The entry number is trimmed and any single quote is doubled, so a value
                        ' such as O'1 becomes 'O''1' inside the SQL literal. Only the first detail
                        ' line with a positive credit amount is used for the amount and the party.
                        Mrs_DDCH.Open("select moneydetail.* from moneydetail where cramount>0 and mno='" & Replace(LTrim(RTrim(Mrs_Mone.Fields("mno").Value)), "'", "''") & "'", Mod_cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                        ' With no positive detail line, columns 5 and 6 of this row stay blank.
                        If Mrs_DDCH.RecordCount > 0 Then

                            Mrs_DDCH.MoveFirst()

                            ' The format gives at least one integer digit and exactly two
                            ' decimals. For example, 1234.5 shows as 1234.50 and 0.5 shows as
                            ' 0.50.
                            .MSHFlexGrid1.set_TextMatrix(Mrnd, 6, Format(Mrs_DDCH.Fields("cramount").Value, "#######0.00"))
                            Mrs_Money = Nothing
                            Mrs_Money = New Recordset
                            ' pcode goes through Val, so it is placed in the SQL as a number. A
                            ' non-numeric code becomes 0 and matches whatever party has code 0.
                            Mrs_Money.Open("select * from party where party.pcode=" & Val(Mrs_DDCH.Fields("pcode").Value), Mod_cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                            If Mrs_Money.RecordCount > 0 Then
                                .MSHFlexGrid1.set_TextMatrix(Mrnd, 5, Mrs_Money.Fields("pname").Value)
                            Else
                                .MSHFlexGrid1.set_TextMatrix(Mrnd, 5, "")
                            End If

                            ' State 1 is the ADO open state. The party recordset is closed and
                            ' released inside the detail branch, because it is only opened there.
                            If Not IsNothing(Mrs_Money) Then

                                If Mrs_Money.State = 1 Then
                                    Mrs_Money.Close()
                                End If
                                Mrs_Money = Nothing

                            End If

                        End If

                        ' The detail recordset is closed after every row, whether or not it had
                        ' lines. This keeps at most one detail cursor open on the shared
                        ' connection.
                        If Not IsNothing(Mrs_DDCH) Then

                            If Mrs_DDCH.State = 1 Then
                                Mrs_DDCH.Close()
                            End If
                            Mrs_DDCH = Nothing
                        End If

                        ' The bank and instrument-date columns come from the header record, not
                        ' the detail line.
                        .MSHFlexGrid1.set_TextMatrix(Mrnd, 7, IIf(Not IsDBNull(Mrs_Mone.Fields("mopbank").Value), Mrs_Mone.Fields("mopbank").Value, ""))


                        Mdt6 = Format(Mrs_Mone.Fields("mopdate").Value, "dd/MM/yy")

                        .MSHFlexGrid1.set_TextMatrix(Mrnd, 8, IIf(Not IsDBNull(Mdt6), Mdt6, ""))

                        Mrs_Mone.MoveNext()

                    Loop
                End If
            End If


            '*************************** For Voucher **************************
            If M_C(1) = False Then

                If Rs_Money1.RecordCount > 0 Then

                    Rs_Money1.MoveFirst()

                    mcyr = True

                    ' Voucher rows are appended after all money receipt rows. They follow the same
                    ' row arithmetic, and no cancel check is made inside this loop.
                    Do While Not Rs_Money1.EOF

                        .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                        Mrnd = .MSHFlexGrid1.Rows - 2
                        .MSHFlexGrid1.set_TextMatrix(Mrnd, 0, Mstring1)
                        .MSHFlexGrid1.set_TextMatrix(Mrnd, 1, Rs_Money1.Fields("mno").Value)

                        Mdt8 = Format(Rs_Money1.Fields("mdate").Value, "dd/MM/yy")

                        .MSHFlexGrid1.set_TextMatrix(Mrnd, 2, IIf(Not IsDBNull(Mdt8), Mdt8, ""))
                        .MSHFlexGrid1.set_TextMatrix(Mrnd, 3, Rs_Money1.Fields("mopno").Value)

                        Mdt10 = Format(Rs_Money1.Fields("cleardate").Value, "dd/MM/yy")

                        .MSHFlexGrid1.set_TextMatrix(Mrnd, 4, IIf(Not IsDBNull(Mdt10), Mdt10, ""))

                        Rs_DDCH = Nothing
                        Rs_DDCH = New Recordset

                        ' Vouchers take their amount from the first detail line with a positive
                        ' debit amount, unlike money receipts and journals, which use credit
                        ' amounts.
                        Rs_DDCH.Open("select voucherdetail.* from voucherdetail where dramount>0 and mno='" & Replace(LTrim(RTrim(Rs_Money1.Fields("mno").Value)), "'", "''") & "'", Mod_cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                        If Rs_DDCH.RecordCount > 0 Then
                            Rs_DDCH.MoveFirst()
                            .MSHFlexGrid1.set_TextMatrix(Mrnd, 6, Format(Rs_DDCH.Fields("dramount").Value, "#######0.00"))

                            Mrs_Money = Nothing
                            Mrs_Money = New Recordset
                            Mrs_Money.Open("select * from party where party.pcode=" & Val(Rs_DDCH.Fields("pcode").Value), Mod_cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                            If Mrs_Money.RecordCount > 0 Then

                                .MSHFlexGrid1.set_TextMatrix(Mrnd, 5, Mrs_Money.Fields("pname").Value)
                            Else

                                .MSHFlexGrid1.set_TextMatrix(Mrnd, 5, "")
                            End If

                            If Not IsNothing(Mrs_Money) Then

                                If Mrs_Money.State = 1 Then
                                    Mrs_Money.Close()
                                End If
                                Mrs_Money = Nothing
                            End If

                        End If

                        If Not IsNothing(Rs_DDCH) Then
                            If Rs_DDCH.State = 1 Then
                                Rs_DDCH.Close()
                            End If
                            Rs_DDCH = Nothing
                        End If

                        .MSHFlexGrid1.set_TextMatrix(Mrnd, 7, IIf(Not IsDBNull(Rs_Money1.Fields("mopbank").Value), Rs_Money1.Fields("mopbank").Value, ""))

                        Mdt9 = Format(Rs_Money1.Fields("mopdate").Value, "dd/MM/yy")

                        .MSHFlexGrid1.set_TextMatrix(Mrnd, 8, IIf(Not IsDBNull(Mdt9), Mdt9, ""))

                        Rs_Money1.MoveNext()
                    Loop
                End If
            End If

            ' '************************************** For Journal ************************
            If M_C(2) = False Then
                ' Journal rows come last. Their detail lookup uses cramount, the same as money
                ' receipts.
                If Rs_Money2.RecordCount > 0 Then
                    Rs_Money2.MoveFirst()
                    mcyr = True
                    Do While Not Rs_Money2.EOF
                        .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                        Mrnd = .MSHFlexGrid1.Rows - 2

                        .MSHFlexGrid1.set_TextMatrix(Mrnd, 0, Mrepname2)
                        .MSHFlexGrid1.set_TextMatrix(Mrnd, 1, Rs_Money2.Fields("mno").Value)
                        ' Here the dates and mopno are written straight from Format and the field,
                        ' without the IIf guards the other loops use.
                        .MSHFlexGrid1.set_TextMatrix(Mrnd, 2, Format(Rs_Money2.Fields("mdate").Value, "dd/MM/yy"))
                        .MSHFlexGrid1.set_TextMatrix(Mrnd, 3, Rs_Money2.Fields("mopno").Value)
                        .MSHFlexGrid1.set_TextMatrix(Mrnd, 4, Format(Rs_Money2.Fields("cleardate").Value, "dd/MM/yy"))

                        Mrs_DDCH = Nothing
                        Mrs_DDCH = New Recordset

                        ' Each journal row gets its own query. Mrs_DDCH is shared with the money
                        ' loop, which closed and released it before this point.
                        Mrs_DDCH.Open("select journaldetail.* from journaldetail where cramount>0 and mno='" & Replace(LTrim(RTrim(Rs_Money2.Fields("mno").Value)), "'", "''") & "'", Mod_cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)


                        If Mrs_DDCH.RecordCount > 0 Then
                            Mrs_DDCH.MoveFirst()
                            .MSHFlexGrid1.set_TextMatrix(Mrnd, 6, Format(Mrs_DDCH.Fields("cramount").Value, "#######0.00"))

                            Mrs_Money = Nothing
                            Mrs_Money = New Recordset
                            Mrs_Money.Open("select * from party where party.pcode=" & Val(Mrs_DDCH.Fields("pcode").Value), Mod_cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                            If Mrs_Money.RecordCount > 0 Then

                                .MSHFlexGrid1.set_TextMatrix(Mrnd, 5, Mrs_Money.Fields("pname").Value)
                            Else

                                .MSHFlexGrid1.set_TextMatrix(Mrnd, 5, "")
                            End If

                            If Not IsNothing(Mrs_Money) Then
                                If Mrs_Money.State = 1 Then
                                    Mrs_Money.Close()
                                End If
                                Mrs_Money = Nothing
                            End If

                        End If


                        If Not IsNothing(Mrs_DDCH) Then
                            If Mrs_DDCH.State = 1 Then
                                Mrs_DDCH.Close()
                            End If
                            Mrs_DDCH = Nothing
                        End If

                        .MSHFlexGrid1.set_TextMatrix(Mrnd, 7, IIf(Not IsDBNull(Rs_Money2.Fields("mopbank").Value), Rs_Money2.Fields("mopbank").Value, ""))

                        Mdt11 = Format(Rs_Money2.Fields("mopdate").Value, "dd/MM/yy")

                        .MSHFlexGrid1.set_TextMatrix(Mrnd, 8, IIf(Not IsDBNull(Mdt11), Mdt11, ""))

                        Rs_Money2.MoveNext()

                    Loop
                End If
            End If

            ' This is reached only when the money loop was not cancelled. It closes the progress
            ' window opened on the first money receipt.
            pmsCloseProcess(M_Process)

            ' The log entry uses the window title as the action and the report caption, cut to its
            ' first 200 characters, as the detail.
            WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)

        End With

        ' The cancel exit inside the money loop returns before this point. On that path, only the
        ' connection is closed and these references are not cleared here.
        Mod_cn.Close()
        Mrs_DDCH = Nothing
        Mrs_Mone = Nothing
        Mrs_Money = Nothing

        Rs_Mone = Nothing
        Rs_DDCH = Nothing
        Rs_Money = Nothing
        Rs_Money1 = Nothing
        Rs_Money2 = Nothing

        ' This requests a full collection after every recordset reference has been set to Nothing,
        ' so the dropped ADO wrappers can be reclaimed.
        GC.Collect()

    End Sub

End Class
