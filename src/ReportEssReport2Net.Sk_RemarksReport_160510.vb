' Fills a flex grid on the passed form with a bill-wise remarks report: one row per invoice from
' the caller's query, grouped under yellow party heading rows, with per-party and grand totals.
' The caller's SQL gets an ordering by party, date and invoice number appended, so each party's
' records arrive as one block that the loop finds by comparing each party with the previous one. A
' progress window opens on the first record and is polled on later ones so the user can stop the
' run. At the end the run is written to the user log.
Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports System.Drawing.Color
Partial Public Class ReportEssReport2Net
    Public Sub Sk_RemarksReport_160510(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_Sql As Object, ByVal P_TParty As Object, ByVal P_Sl As Object, ByVal LoginOperator As String)
        ' With Resume Next, any failing statement is skipped and execution continues with the next
        ' one, so a failure can leave a partly filled grid rather than raising.
        On Error Resume Next
        Dim ErrFlag As Object
        Dim oApp As clsPmsErrorLog
        Dim oRs As Recordset
        Dim oRsAdjust As Recordset
        Dim oCn As Connection
        oApp = New clsPmsErrorLog
        oCn = New Connection
        oCn.Open(constring)
        oRs = New Recordset
        oRsAdjust = New Recordset
        If ErrFlag = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        myform.Label3.Text = "Bill Wise Remarks Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        myform.Text = "Bill Wise Remarks Report"
        With (myform)

            Dim RowCnt As Double
            Dim TmpParty As String
            Dim TmpPgStatus As String
            Dim PartyCount As Integer
            Dim GtCount As Integer
            Dim ProcessHandler As Integer
            Dim PgNo As Integer
            Dim tot1, tot2 As Double
            Dim DisplayMsg As String
            Dim ProcessMargin As Long
            Dim ProcessId As Long
            Dim i As Integer
            ' The counter i is still 0 here, so all four header captions go into the fixed row 0.
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(4)
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.set_TextMatrix(i, 0, "PARTY NAME / INV NO")
            .MSHFlexGrid1.set_ColWidth(0, 3000)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

            .MSHFlexGrid1.set_TextMatrix(i, 1, "INV DATE")
            .MSHFlexGrid1.set_ColWidth(1, 1100)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)

            .MSHFlexGrid1.set_TextMatrix(i, 2, "GROSS")
            .MSHFlexGrid1.set_ColWidth(2, 1500)
            .MSHFlexGrid1.set_ColAlignment(2, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 7)

            .MSHFlexGrid1.set_TextMatrix(i, 3, "REMARKS")
            .MSHFlexGrid1.set_ColWidth(3, 3000)
            .MSHFlexGrid1.set_ColAlignment(3, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 1)

            If (oRs.State = ADODB.ObjectStateEnum.adStateOpen) Then oRs.Close()
            ' The Order By text is appended directly, so P_Sql must end where an Order By clause
            ' may follow. The static cursor is what lets RecordCount below return the real number
            ' of rows.
            oRs.Open("" & P_Sql & " Order By Party,Invdate,Invno", oCn, ADODB.CursorTypeEnum.adOpenStatic)

            RowCnt = oRs.RecordCount
            ProcessMargin = RowCnt + 3
            ProcessId = 1
            DisplayMsg = "Gathering Information"

            If RowCnt > 0 Then
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                i = i + 1
                While oRs.EOF = False
                    PgNo = oRs.AbsolutePosition
                    ProcessId = PgNo
                    DisplayMsg = "Bill Wise Remarks Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

                    ' AbsolutePosition is 1 only for the first record, so the progress window is
                    ' created once and its handle is reused by the status polls on every later
                    ' record.
                    If Val(ProcessId) = 1 Then
                        ProcessHandler = pmsSetProcess("Please Wait !!! Preparing Report.....", DisplayMsg)
                    Else
                        ' A True status means the user chose to stop: the recordset, connection
                        ' and progress window are closed and the grid keeps whatever rows were
                        ' already written.
                        If pmsProcessStatus(ProcessHandler, "") = True Then
                            If (oRs.State = ADODB.ObjectStateEnum.adStateOpen) Then oRs.Close()
                            oRs = Nothing
                            oCn.Close()
                            Call pmsCloseProcess(ProcessHandler)
                            Exit Sub
                        End If
                    End If
                    DisplayMsg = "Gathering Information....."

                    TmpParty = oRs("Party").Value
                    ' TmpPgStatus starts empty, so the first record always opens a new party
                    ' block.
                    If TmpParty <> TmpPgStatus Then
                        ' A subtotal row is written only for parties with two or more invoices; a
                        ' party with a single invoice gets no TOTAL line.
                        If PartyCount > 1 Then
                            i = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = i + 1
                            .MSHFlexGrid1.Row = i
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(i, 0, "TOTAL : " & Val(PartyCount))
                            .MSHFlexGrid1.Row = i
                            .MSHFlexGrid1.Col = 2
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(i, 2, Format(Val(tot1), "########0.00"))
                        End If
                        ' For the first party PartyCount is 0 and i is still 1, so Rows becomes 2
                        ' and drops the extra row added before the loop. The party name then goes
                        ' in row 2 and its first invoice in row 3. For later parties i is the
                        ' current row count, which adds one blank spacer row before the heading.
                        If PartyCount > 0 Then
                            i = .MSHFlexGrid1.Rows
                        End If
                        .MSHFlexGrid1.Rows = i + 1

                        i = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = i + 1
                        'Party Name
                        .MSHFlexGrid1.set_TextMatrix(i, 0, oRs.Fields("Party").Value)
                        .MSHFlexGrid1.Row = i
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellBackColor = Yellow
                        PartyCount = 0
                        tot1 = 0
                    End If

                    TmpPgStatus = oRs("Party").Value
                    i = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = i + 1

                    .MSHFlexGrid1.set_TextMatrix(i, 0, oRs.Fields("Invno").Value)

                    .MSHFlexGrid1.set_TextMatrix(i, 1, Format(oRs.Fields("Invdate").Value, "dd/MM/yy"))

                    .MSHFlexGrid1.set_TextMatrix(i, 2, Format(oRs.Fields("Gross").Value, "########0.00"))

                    ' Both totals add the value read back from the formatted cell, so they sum
                    ' amounts already rounded to two decimals. tot1 is reset for each party, while
                    ' tot2 runs over the whole report.
                    tot1 = Val(tot1) + Val(.MSHFlexGrid1.get_TextMatrix(i, 2))
                    tot2 = Val(tot2) + Val(.MSHFlexGrid1.get_TextMatrix(i, 2))

                    ' A null remark is shown as an empty cell.
                    .MSHFlexGrid1.set_TextMatrix(i, 3, IIf(Not IsDBNull(oRs.Fields("Remarks").Value), oRs.Fields("Remarks").Value, ""))


                    PartyCount = PartyCount + 1
                    GtCount = GtCount + 1
                    oRs.MoveNext()
                End While

                If Not IsNothing(oRsAdjust) Then
                    If (oRs.State = ADODB.ObjectStateEnum.adStateOpen) Then oRs.Close()
                    oRs = Nothing
                End If

                ' The loop writes a party's subtotal only when the next party begins, so the last
                ' party's subtotal is written here, under the same rule of more than one invoice.
                If PartyCount > 1 Then
                    i = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = i + 1
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(i, 0, "TOTAL : " & Val(PartyCount))
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 2
                    .MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(i, 2, Format(Val(tot1), "########0.00"))
                End If

                ' The grand total needs at least two invoices in the whole report. It follows a
                ' blank row and carries the invoice count and tot2, with both cells highlighted
                ' yellow.
                If GtCount > 1 Then

                    i = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = i + 1

                    i = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = i + 1
                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellBackColor = Yellow
                    .MSHFlexGrid1.set_TextMatrix(i, 0, "G TOTAL : " & Val(GtCount))

                    .MSHFlexGrid1.Row = i
                    .MSHFlexGrid1.Col = 2
                    .MSHFlexGrid1.CellBackColor = Yellow

                    .MSHFlexGrid1.set_TextMatrix(i, 2, Format(Val(tot2), "########0.00"))

                End If

            End If

            ' One trailing empty row is added, and the current cell is moved to row 1, column 0,
            ' just below the header.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 0
            Call pmsCloseProcess(ProcessHandler)
            ' The log entry takes the window title and at most the first 200 characters of the
            ' heading label, which include the report's date range.
            Call WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
            oCn.Close()
            oRs = Nothing
            oRsAdjust = Nothing
            GC.Collect()
        End With
    End Sub

End Class
