' Builds a daily accounts status report on a caller-supplied form by running a caller-supplied
' query and writing its rows into the form's MSHFlexGrid. Records are walked in date, Type1, Tpno,
' Sno and Party order. Date changes and Type changes act as group breaks that emit TOTAL, DAY
' TOTAL and heading rows. Records whose Type1 is "L" are rolled up into one row per party instead
' of one row per record. A progress display shown on the first record lets the loop end early. The
' run finishes with a user-log entry.
Option Strict Off
Option Explicit On

Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Only myform, constring, cdt1, cdt2, P_Rsource and LoginOperator are read here. The form must
    ''' expose Label3, Text and MSHFlexGrid1, since every access is late-bound.
    ''' </summary>
    Public Sub SK_DailyStatusReport(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_Rsource As Object, ByVal P_SWORD As Object, ByVal P_TWORD As Object, ByVal P_PWORD As Object, ByVal P_NWORD As Object, ByVal P_Sname As Object, ByVal P_Sl As Object, ByVal LoginOperator As String)


        ' With this in effect, a failing statement (a bad connection string, a missing field, a
        ' null value) is skipped and execution continues at the next line, so a partial grid can
        ' result instead of an exception.
        On Error Resume Next
        Dim MyPmsErrorLog As New clsPmsErrorLog
        Dim cnt As New ADODB.Connection
        ' The same connection serves the report query and is closed on both the cancel path and
        ' the normal end.
        cnt.Open(constring)

        Dim rs_CostMast As New ADODB.Recordset
        Dim mDisplay As Object
        Dim myStatus As Integer


        If mDisplay = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        ' Rebuilds Label3's font with the same name and size but bold, because a Font's style
        ' cannot be changed in place.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)

        ' The date range in the heading uses two-digit years, e.g. 5 March 2024 shows as 05/03/24.
        myform.Label3.Text = "Daily Accounts Status Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.text = "|| Daily Cheque List Accounts Special ||"
        With myform
            ' Clear empties cell text. Setting Rows to 2 leaves header row 0 plus one empty row 1,
            ' so the first appended row lands at index 2.
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(5)
            .MSHFlexGrid1.set_TextMatrix(0, 0, "DATE / TYPE / INVNO")
            ' Widths are in twips: 2500, 2500, 1500, 1500 and 3000 for the five columns.
            .MSHFlexGrid1.set_ColWidth(0, 2500)
            ' Alignment 1 is left-centre. The amount columns below use 7, right-centre, for both
            ' data and fixed cells.
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 1, "PARTY NAME")
            .MSHFlexGrid1.set_ColWidth(1, 2500)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 2, "DR AMT")
            .MSHFlexGrid1.set_ColWidth(2, 1500)
            .MSHFlexGrid1.set_ColAlignment(2, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 3, "CR AMT")
            .MSHFlexGrid1.set_ColWidth(3, 1500)
            .MSHFlexGrid1.set_ColAlignment(3, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 4, "REMARKS")
            .MSHFlexGrid1.set_ColWidth(4, 3000)
            .MSHFlexGrid1.set_ColAlignment(4, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(4, 1)

            rs_CostMast = Nothing
            rs_CostMast = New ADODB.Recordset
            ' P_Rsource is expected to be a SELECT with no ORDER BY of its own, since the sort
            ' clause is appended directly. Cursor type 3 is a static cursor, which gives
            ' RecordCount a real value.
            rs_CostMast.Open("" & P_Rsource & " Order By Sdate,Type1,Tpno,Sno,Party", cnt, 3)

            Dim mrowcount As Double
            Dim myCount As Double
            Dim mrowcount1, myCount1 As Double
            ' An empty result skips all grid building, but the closing steps after this block
            ' still run.
            mrowcount = rs_CostMast.RecordCount
            If mrowcount > 0 Then
                Dim mrow As Integer
                Dim mPosition As Integer
                Dim EmpName As String
                Dim ChequeNo As Integer
                Dim ChequeDate As Date
                Dim TransCode As String, BillNo As String, S_fields() As String, S_Type() As String, S_printing() As String
                Dim BankName As String, BankCity As String
                Dim IssueInFavouring As String
                Dim Narration As String
                Dim payname As String, amt As Double
                Dim myflag As Boolean
                Dim Type1, CType1 As String
                Dim Sno As String, [CType] As String
                Dim Nature As String
                Dim Party As String, CParty As String
                Dim DrAmount As Double, CrAmount As Double
                Dim VType As String, CVType As String
                Dim TNo As String, CTNo As String
                Dim FCno As Double, CFCno As Double
                Dim FDno As Double, CFDno As Double
                Dim SName As String, CSName As String
                Dim Sdate As String, CSDate As String
                Dim TotDrAmt As Double, TotCrAmt As Double, TotAmt As Double
                Dim DAY_DrAmt As Double, DAY_CrAmt As Double
                Dim GRAND_DrAmt As Double, GRAND_CrAmt As Double
                Dim mRecno As Long, MyTime As String
                Dim DayCount As Integer, BeginNo As Integer
                Dim DayCount1 As Integer, BeginNo1 As Integer
                Dim DateCount As Integer


                ' Grouping below depends on the appended sort. All records of one date arrive
                ' together, and within a date all records of one Type1 arrive together.
                Do While Not rs_CostMast.EOF

                    ' AbsolutePosition is 1-based, so the first record opens the progress display
                    ' and every later record polls it.
                    mPosition = rs_CostMast.AbsolutePosition
                    mRecno = mPosition

                    MyTime = "Daily Account Status Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    If Val(mRecno) = 1 Then
                        myStatus = pmsSetProcess("Please Wait !!! Preparing Report.....", MyTime)
                    Else
                        ' A True result closes the recordset, the connection and the progress
                        ' display and ends the method here. The user log is not written.
                        If pmsProcessStatus(myStatus, "") Then
                            rs_CostMast.Close()
                            cnt.Close()
                            Call pmsCloseProcess(myStatus)
                            Exit Sub
                        End If
                    End If

                    payname = "Gathering Information....."
                    ' Sdate is compared as text. CSDate starts empty, so the first record always
                    ' takes the date-break branch, and with DayCount at 0 no totals are written
                    ' for it.
                    Sdate = rs_CostMast.Fields("Sdate").Value
                    If UCase(Sdate) <> UCase(CSDate) Then

                        ' Closes the previous Type group before the new date starts. A group with
                        ' a single row gets no TOTAL line. For example, rows of 100 and 250.5 give
                        ' TOTAL 350.50.
                        If DayCount > 1 Then

                            mrow = .MSHFlexGrid1.Rows
                            ' For an "L" group the grid always carries one empty trailing row. The
                            ' TOTAL goes into column 1 of that row instead of a new row, which is
                            ' why mrow steps back by one.
                            If LTrim(RTrim(Type1)) <> "L" Then .MSHFlexGrid1.Rows = mrow + 1
                            If LTrim(RTrim(Type1)) = "L" Then mrow = mrow - 1
                            If LTrim(RTrim(Type1)) = "L" Then
                                .MSHFlexGrid1.set_TextMatrix(mrow, 1, "TOTAL :")
                            Else
                                .MSHFlexGrid1.set_TextMatrix(mrow, 0, "TOTAL : ")
                            End If

                            .MSHFlexGrid1.row = mrow
                            .MSHFlexGrid1.col = 0
                            .MSHFlexGrid1.cellfontbold = True

                            .MSHFlexGrid1.row = mrow
                            .MSHFlexGrid1.col = 1
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(mrow, 2, Format(Val(TotDrAmt), "########0.00"))

                            .MSHFlexGrid1.row = mrow
                            .MSHFlexGrid1.col = 2
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(mrow, 3, Format(Val(TotCrAmt), "########0.00"))

                            .MSHFlexGrid1.row = mrow
                            .MSHFlexGrid1.col = 3
                            .MSHFlexGrid1.cellfontbold = True

                        End If

                        ' Type1 still holds the previous record's value here. The day total covers
                        ' only non-L rows, and only when the day had more than one non-L Type
                        ' group (DayCount1).
                        If LTrim(RTrim(Type1)) <> "L" Then
                            If DayCount1 > 1 Then

                                mrow = .MSHFlexGrid1.Rows
                                .MSHFlexGrid1.Rows = mrow + 1

                                .MSHFlexGrid1.row = mrow
                                .MSHFlexGrid1.col = 0
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(mrow, 0, "DAY TOTAL : ")

                                .MSHFlexGrid1.row = mrow
                                .MSHFlexGrid1.col = 2
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(mrow, 2, Format(Val(DAY_DrAmt), "########0.00"))

                                .MSHFlexGrid1.row = mrow
                                .MSHFlexGrid1.col = 3
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(mrow, 3, Format(Val(DAY_CrAmt), "########0.00"))

                            End If
                        End If

                        ' Adds the date heading row with a yellow first cell, e.g. 05/03/24.
                        mrow = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = mrow + 1
                        .MSHFlexGrid1.set_TextMatrix(mrow, 0, Format(rs_CostMast.Fields("Sdate").Value, "dd/MM/yy"))
                        .MSHFlexGrid1.Row = mrow
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellBackColor = Color.Yellow

                        ' Every per-date accumulator is reset. Clearing CVType forces the
                        ' Type-heading branch on this same record even when its Type matches the
                        ' last record of the previous date.
                        TotDrAmt = 0
                        TotCrAmt = 0
                        DayCount = 0
                        DAY_DrAmt = 0
                        DAY_CrAmt = 0
                        DayCount1 = 0
                        [CType] = ""
                        CVType = ""
                        ' DateCount counts dates whose first record is not "L". The GRAND TOTAL at
                        ' the end appears only when this exceeds 1.
                        If rs_CostMast.Fields("Type1").Value <> "L" Then DateCount = DateCount + 1
                    End If

                    CSDate = rs_CostMast.Fields("Sdate").Value

                    '--------------------------------------

                    [CType] = rs_CostMast.Fields("Type").Value
                    ' Type changes are compared case-insensitively, like dates and parties.
                    If UCase([CType]) <> UCase(CVType) Then
                        ' Same TOTAL logic as at the date break, for a Type change within one
                        ' date.
                        If DayCount > 1 Then

                            mrow = .MSHFlexGrid1.Rows
                            If LTrim(RTrim(Type1)) <> "L" Then .MSHFlexGrid1.Rows = mrow + 1
                            If LTrim(RTrim(Type1)) = "L" Then mrow = mrow - 1
                            If LTrim(RTrim(Type1)) = "L" Then
                                .MSHFlexGrid1.set_TextMatrix(mrow, 1, "TOTAL : ")
                            Else
                                .MSHFlexGrid1.set_TextMatrix(mrow, 0, "TOTAL : ")
                            End If

                            .MSHFlexGrid1.row = mrow
                            .MSHFlexGrid1.col = 0
                            .MSHFlexGrid1.cellfontbold = True

                            .MSHFlexGrid1.row = mrow
                            .MSHFlexGrid1.col = 1
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(mrow, 2, Format(Val(TotDrAmt), "########0.00"))

                            .MSHFlexGrid1.row = mrow
                            .MSHFlexGrid1.col = 2
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(mrow, 3, Format(Val(TotCrAmt), "########0.00"))

                            .MSHFlexGrid1.row = mrow
                            .MSHFlexGrid1.col = 3
                            .MSHFlexGrid1.cellfontbold = True

                        End If
                        ' This tests the incoming record, not the previous one. When a day moves
                        ' into its "L" section, the DAY TOTAL of the non-L groups is written
                        ' before the "L" heading.
                        If rs_CostMast.Fields("Type1").Value = "L" Then
                            If DayCount1 > 1 Then
                                mrow = .MSHFlexGrid1.Rows
                                .MSHFlexGrid1.Rows = mrow + 1

                                .MSHFlexGrid1.row = mrow
                                .MSHFlexGrid1.col = 0
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(mrow, 0, "DAY TOTAL : ")

                                .MSHFlexGrid1.row = mrow
                                .MSHFlexGrid1.col = 2
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(mrow, 2, Format(Val(DAY_DrAmt), "########0.00"))

                                .MSHFlexGrid1.row = mrow
                                .MSHFlexGrid1.col = 3
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(mrow, 3, Format(Val(DAY_CrAmt), "########0.00"))

                            End If
                        End If

                        ' An extra blank spacer row separates an "L" section from what precedes
                        ' it.
                        If rs_CostMast.Fields("Type1").Value = "L" Then
                            mrow = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = mrow + 1
                        End If

                        ' The Type value becomes a bold heading in column 0. For "L" records the
                        ' first party's figures are later written into this same row.
                        mrow = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = mrow + 1
                        .MSHFlexGrid1.set_TextMatrix(mrow, 0, rs_CostMast.Fields("Type").Value)
                        .MSHFlexGrid1.Row = mrow
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellFontBold = True

                        ' Clearing CParty guarantees the first "L" record after a heading starts a
                        ' new party row.
                        TotDrAmt = 0
                        TotCrAmt = 0
                        DayCount = 0
                        CParty = ""
                        ' DayCount1 counts non-L Type groups in the current date and gates the DAY
                        ' TOTAL row.
                        If rs_CostMast.Fields("Type1").Value <> "L" Then DayCount1 = DayCount1 + 1

                    End If

                    CVType = rs_CostMast.Fields("Type").Value

                    '-------------------------------------

                    If rs_CostMast.Fields("Type1").Value <> "L" Then

                        ' Non-L records get one grid row each: Sno, Party, debit, credit and
                        ' Remarks.
                        mrow = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = mrow + 1

                        .MSHFlexGrid1.set_TextMatrix(mrow, 0, rs_CostMast.Fields("Sno").Value)
                        .MSHFlexGrid1.set_TextMatrix(mrow, 1, rs_CostMast.Fields("Party").Value)
                        .MSHFlexGrid1.set_TextMatrix(mrow, 2, Format(Val(rs_CostMast.Fields("Dramount").Value), "########0.00"))

                        ' Totals are summed from the grid text just written, so they add the
                        ' two-decimal values as displayed. Only non-L rows feed the day and grand
                        ' totals.
                        DAY_DrAmt = Val(DAY_DrAmt) + Val(.MSHFlexGrid1.get_TextMatrix(mrow, 2))
                        TotDrAmt = Val(TotDrAmt) + Val(.MSHFlexGrid1.get_TextMatrix(mrow, 2))
                        GRAND_DrAmt = Val(GRAND_DrAmt) + Val(.MSHFlexGrid1.get_TextMatrix(mrow, 2))

                        .MSHFlexGrid1.set_TextMatrix(mrow, 3, Format(Val(rs_CostMast.Fields("Cramount").Value), "########0.00"))

                        DAY_CrAmt = Val(DAY_CrAmt) + Val(.MSHFlexGrid1.get_TextMatrix(mrow, 3))
                        TotCrAmt = Val(TotCrAmt) + Val(.MSHFlexGrid1.get_TextMatrix(mrow, 3))
                        GRAND_CrAmt = Val(GRAND_CrAmt) + Val(.MSHFlexGrid1.get_TextMatrix(mrow, 3))

                        ' A null Remarks leaves column 4 empty.
                        If Not IsDBNull(rs_CostMast.Fields("Remarks").Value) Then
                            .MSHFlexGrid1.set_TextMatrix(mrow, 4, rs_CostMast.Fields("Remarks").Value)
                        End If

                        ' DayCount counts detail rows in the current Type group, so a TOTAL
                        ' appears only for groups of two or more.
                        DayCount = Val(DayCount) + 1

                    Else

                        ' "L" records are merged per party. Their amounts feed only the Type
                        ' TOTAL, never DAY_ or GRAND_ totals, and Remarks are not shown.
                        Party = rs_CostMast.Fields("Party").Value
                        If UCase(Party) <> UCase(CParty) Then

                            ' Adding a row and then stepping back one writes the party into the
                            ' row that was the trailing row. The new empty row becomes the next
                            ' trailing row, keeping one blank at the end.
                            mrow = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = mrow + 1
                            mrow = mrow - 1

                            .MSHFlexGrid1.set_TextMatrix(mrow, 1, rs_CostMast.Fields("Party").Value)

                            .MSHFlexGrid1.set_TextMatrix(mrow, 2, Format(Val(rs_CostMast.Fields("Dramount").Value), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(mrow, 3, Format(Val(rs_CostMast.Fields("Cramount").Value), "########0.00"))

                            TotCrAmt = Val(TotCrAmt) + Val(.MSHFlexGrid1.get_TextMatrix(mrow, 3))
                            TotDrAmt = Val(TotDrAmt) + Val(.MSHFlexGrid1.get_TextMatrix(mrow, 2))

                            DayCount = Val(DayCount) + 1
                        Else

                            ' Same party as the previous "L" record: amounts are added into the
                            ' row still held in mrow from that party's first record.
                            CrAmount = rs_CostMast.Fields("Cramount").Value
                            DrAmount = rs_CostMast.Fields("Dramount").Value

                            ' The sum is stored as a plain number rather than through the
                            ' two-decimal Format. For example, 100.00 plus 50.5 shows as 150.5.
                            .MSHFlexGrid1.set_TextMatrix(mrow, 2, Val(.MSHFlexGrid1.get_TextMatrix(mrow, 2)) + Val(DrAmount))
                            .MSHFlexGrid1.set_TextMatrix(mrow, 3, Val(.MSHFlexGrid1.get_TextMatrix(mrow, 3)) + Val(CrAmount))

                            TotCrAmt = Val(TotCrAmt) + Val(CrAmount)
                            TotDrAmt = Val(TotDrAmt) + Val(DrAmount)

                        End If

                        ' CParty and the Type1 below carry this record's values into the next
                        ' iteration's break tests.
                        CParty = rs_CostMast.Fields("Party").Value

                    End If

                    Type1 = rs_CostMast.Fields("Type1").Value

                    rs_CostMast.MoveNext()
                Loop
                ' After the last record, closes the final Type group, using the same rules as
                ' inside the loop.
                If DayCount > 1 Then

                    mrow = .MSHFlexGrid1.Rows
                    If LTrim(RTrim(Type1)) = "L" Then
                        mrow = mrow - 1
                        .MSHFlexGrid1.set_TextMatrix(mrow, 1, "TOTAL : ")
                    Else
                        .MSHFlexGrid1.Rows = mrow + 1
                        .MSHFlexGrid1.set_TextMatrix(mrow, 0, "TOTAL : ")
                    End If

                    .MSHFlexGrid1.row = mrow
                    .MSHFlexGrid1.col = 0
                    .MSHFlexGrid1.cellfontbold = True

                    .MSHFlexGrid1.row = mrow
                    .MSHFlexGrid1.col = 1
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(mrow, 2, Format(Val(TotDrAmt), "########0.00"))

                    .MSHFlexGrid1.row = mrow
                    .MSHFlexGrid1.col = 2
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(mrow, 3, Format(Val(TotCrAmt), "########0.00"))

                    .MSHFlexGrid1.row = mrow
                    .MSHFlexGrid1.col = 3
                    .MSHFlexGrid1.cellfontbold = True

                End If
                ' Closes the final day when its last group was non-L. A final "L" group's day
                ' total was already written at its heading.
                If LTrim(RTrim(Type1)) <> "L" Then
                    If DayCount1 > 1 Then

                        mrow = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = mrow + 1

                        .MSHFlexGrid1.row = mrow
                        .MSHFlexGrid1.col = 0
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(mrow, 0, "DAY TOTAL : ")

                        .MSHFlexGrid1.row = mrow
                        .MSHFlexGrid1.col = 2
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(mrow, 2, Format(Val(DAY_DrAmt), "########0.00"))

                        .MSHFlexGrid1.row = mrow
                        .MSHFlexGrid1.col = 3
                        .MSHFlexGrid1.cellfontbold = True
                        .MSHFlexGrid1.set_TextMatrix(mrow, 3, Format(Val(DAY_CrAmt), "########0.00"))

                    End If
                End If
                ' Skips a blank row, then writes the grand total in yellow. Its figures include
                ' only non-L rows across all dates.
                If DateCount > 1 Then
                    mrow = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = mrow + 1
                    ' Rows is read again after growing, so the grand total lands one row below the
                    ' blank.
                    mrow = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = mrow + 1
                    .MSHFlexGrid1.row = mrow
                    .MSHFlexGrid1.col = 0
                    .MSHFlexGrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(mrow, 0, "GRAND TOTAL : ")

                    .MSHFlexGrid1.row = mrow
                    .MSHFlexGrid1.col = 2
                    .MSHFlexGrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(mrow, 2, Format(Val(GRAND_DrAmt), "########0.00"))

                    .MSHFlexGrid1.row = mrow
                    .MSHFlexGrid1.col = 3
                    .MSHFlexGrid1.cellbackcolor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(mrow, 3, Format(Val(GRAND_CrAmt), "########0.00"))
                End If

            End If

            ' Closes the recordset only if it is still open (State 1). On the cancel path it was
            ' already closed earlier.
            If Not IsNothing(rs_CostMast) Then
                If rs_CostMast.State = 1 Then
                    rs_CostMast.Close()
                End If
                rs_CostMast = Nothing
            End If

            ' Appends one more empty row at the bottom, then keeps row 0 as the fixed header and
            ' places the cursor on the first data cell.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 0

            ' Logs the form caption and at most the first 200 characters of the heading for the
            ' operator. The early-exit path never reaches this.
            WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
            ' Closes the progress display opened on the first record. myStatus stays 0 if there
            ' were no records.
            Call pmsCloseProcess(myStatus)
        End With
        cnt.Close()

        rs_CostMast = Nothing

        ' Forces a collection so the released ADO COM objects are finalised promptly.
        Call System.GC.Collect()

    End Sub
End Class
