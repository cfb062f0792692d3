Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.Compatibility
Imports System.Drawing.Printing
Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Fills myform's grid with meetings in the cdt1 to cdt2 range. Rows are filtered by the comma
    ''' lists ACNo (group account codes) and PartyCode (party codes), both placed directly inside
    ''' SQL IN clauses, and by TagType (0 all, 1 continuing, 2 discontinued). The meetings are
    ''' listed under a heading row for each group, with counts per group and overall. p_Dt1, p_Dt2
    ''' and tempField play no part in the result.
    ''' </summary>
    Public Sub As_ImportantDateAndMeetingReport_240511(ByVal myform As Object, ByVal constring As String, _
                        ByVal p_Dt1 As String, ByVal p_Dt2 As String, _
                        ByVal cdt1 As Date, ByVal cdt2 As Date, _
                        ByVal TagType As Object, _
                        ByVal ACNo As Object, ByVal PartyCode As Object, _
                        ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")
        ' Any failing statement is skipped and the next one runs, so a bad query leaves the grid
        ' with only its headers.
        On Error Resume Next
        Dim pmsErrorLog As New clsPmsErrorLog
        Dim pmscon As New ADODB.Connection
        pmscon.Open(constring)
        Dim intptr As Integer
        Dim FndQry As String, OldGroupName As String
        Dim LotSrlNo As Integer, AppStockValue As Integer, ProcTitle As Integer, sSql As String, titlestr As String
        Dim rcds As New ADODB.Recordset
        Dim ACcessPath, ACessQry As String, pstdesc As String, Actstk As Double, TotRec As String, TotRec2 As Long, flgMRec As String
        Dim TotQty As Double
        Dim tempField As Long
        With myform

            ' Row 0 takes the titles and row 1 stays blank, because every data row is appended by
            ' growing Rows.
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(7)

            .MSHFlexGrid1.set_TextMatrix(0, 0, "DATE")
            ' The value 1 is passed as the alignment for all seven columns, both fixed and normal.
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColWidth(0, 1100)
            .MSHFlexGrid1.set_ColAlignmentfixed(0, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 1, "ACCOUNT NAME")
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColWidth(1, 2200)
            .MSHFlexGrid1.set_ColAlignmentfixed(1, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 2, "ADDRESS")
            .MSHFlexGrid1.set_ColAlignment(2, 1)
            .MSHFlexGrid1.set_ColWidth(2, 2000)
            .MSHFlexGrid1.set_ColAlignmentfixed(2, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 3, "CITY")
            .MSHFlexGrid1.set_ColAlignment(3, 1)
            .MSHFlexGrid1.set_ColWidth(3, 1300)
            .MSHFlexGrid1.set_ColAlignmentfixed(3, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 4, "PHONE")
            .MSHFlexGrid1.set_ColAlignment(4, 1)
            .MSHFlexGrid1.set_ColWidth(4, 1500)
            .MSHFlexGrid1.set_ColAlignmentfixed(4, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 5, "MESSAGE")
            .MSHFlexGrid1.set_ColAlignment(5, 1)
            .MSHFlexGrid1.set_ColWidth(5, 3000)
            .MSHFlexGrid1.set_ColAlignmentfixed(5, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 6, "STATUS")
            .MSHFlexGrid1.set_ColAlignment(6, 1)
            .MSHFlexGrid1.set_ColWidth(6, 1600)
            .MSHFlexGrid1.set_ColAlignmentfixed(6, 1)


            sSql = ""
            pstdesc = " "
            ' TagType 1 keeps only rows where continue is true and 2 only rows where it is false.
            ' Any other value adds no condition, since pstdesc stays a single space.
            If TagType = 1 Then
                'Continue
                pstdesc = " and [meeting].[continue]=true "
            ElseIf TagType = 2 Then
                'Dis Continue
                pstdesc = " and [meeting].[continue]=false "
            End If
            ' Dates are written as month-first literals between # signs. The ordering by group
            ' name, then party name, then date is what makes the heading and total rows below
            ' correct, because a group break is detected only by comparing neighbouring rows.
            sSql = "SELECT [groupaccount].[groupname], [Meeting].[mdate], [party].[pname], [party].[address1],  [party].[address2], [party].[city], [party].[phone1], [party].[phone2], [party].[phone3], [Meeting].[narration], [Meeting].[Continue] " _
                    & "FROM ([Meeting] LEFT JOIN [party] ON [Meeting].[pcode] = [party].[pcode]) LEFT JOIN [groupaccount] " _
                    & " ON [party].[accounttype] = [groupaccount].[groupaccno] where [meeting].[mdate] between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#" _
                    & " and [groupaccount].[groupaccno] in (" & ACNo & ") " _
                    & " and [party].[pcode] in (" & PartyCode & ") " & pstdesc _
                    & " order by [groupaccount].[groupname], [party].[pname],[meeting].[mdate]"

            rcds = Nothing
            rcds = New ADODB.Recordset
            ' Cursor type 3 is a static cursor, so RecordCount is known before the loop and
            ' AbsolutePosition gives each row's 1-based position.
            rcds.Open(sSql, pmscon, 3)
            Dim AcTotal As Long
            Dim GroupTotal As Long

            AcTotal = 0
            GroupTotal = 0
            TotQty = 0

            TotRec = rcds.RecordCount + 1
            TotRec2 = 1
            If rcds.RecordCount > 0 Then
                While Not rcds.EOF

                    ' The first row opens the progress window. On every later row pmsProcessStatus
                    ' is polled, and a true result closes the recordset, connection and window and
                    ' leaves the grid partly filled.
                    intptr = rcds.AbsolutePosition
                    TotRec2 = intptr

                    titlestr = "Important Date && Meeting Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    If Val(TotRec2) = 1 Then
                        ProcTitle = pmsSetProcess("Please Wait !!! Preparing Report.....", titlestr)
                    Else
                        If pmsProcessStatus(ProcTitle, "") Then
                            rcds.Close()
                            pmscon.Close()
                            pmsCloseProcess(ProcTitle)
                            Exit Sub
                        End If
                    End If

                    flgMRec = "Gathering Information....."
                    ' A null group name is treated as "BLANK". Whenever the name differs from the
                    ' previous row's, a yellow bold heading row is added in column 1, the
                    ' per-group count restarts and the group count rises by one.
                    If OldGroupName = "" Or OldGroupName <> IIf(IsDBNull(rcds("groupname").Value), "BLANK", rcds("groupname").Value) Then
                        .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                        .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 1, IIf(IsDBNull(rcds("groupname").Value), "BLANK", rcds("groupname").Value))
                        .MSHFlexGrid1.Row = .MSHFlexGrid1.Rows - 1
                        .MSHFlexGrid1.Col = 1
                        .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                        .MSHFlexGrid1.CellFontBold = True
                        OldGroupName = IIf(IsDBNull(rcds("groupname").Value), "BLANK", rcds("groupname").Value)

                        AcTotal = 0
                        GroupTotal = GroupTotal + 1
                    End If

                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 0, Format(rcds("mdate").Value, "dd/MM/yy"))
                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 1, IIf(IsDBNull(rcds("pname").Value), "", rcds("pname").Value))
                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 2, IIf(IsDBNull(rcds("address1").Value), "", rcds("address1").Value))
                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 3, IIf(IsDBNull(rcds("city").Value), "", rcds("city").Value))
                    ' The three phone fields are joined with commas and empty ones are skipped.
                    ' For example, "111", "" and "333" give "111,111"→ no: "111" becomes "111,",
                    ' the empty phone2 adds nothing, and "333" is appended, giving "111,333".
                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 4, IIf(IsDBNull(rcds("phone1").Value.ToString) Or rcds("phone1").Value.ToString = "", "", rcds("phone1").Value.ToString & ",") & IIf(IsDBNull(rcds("phone2").Value.ToString) Or rcds("phone2").Value.ToString = "", "", rcds("phone2").Value.ToString & ",") & IIf(IsDBNull(rcds("phone3").Value.ToString) Or rcds("phone3").Value.ToString = "", "", rcds("phone3").Value.ToString))
                    .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 5, IIf(IsDBNull(rcds("narration").Value), "", rcds("narration").Value))
                    ' Only a value equal to True shows "Continue". Every other value shows
                    ' "Dis-Continue".
                    If rcds("continue").Value = True Then
                        .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 6, "Continue")
                    Else
                        .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 6, "Dis-Continue")
                    End If
                    AcTotal = AcTotal + 1
                    ' After moving on, the next row's group name is read for comparison. At the
                    ' end of the data it is "", so the last group still gets its closing check.
                    rcds.MoveNext()

                    Dim ForOldGroupName As String = ""
                    If rcds.EOF Then
                        ForOldGroupName = ""
                    Else
                        ForOldGroupName = IIf(IsDBNull(rcds("groupname").Value), "BLANK", rcds("groupname").Value)
                    End If

                    If OldGroupName <> ForOldGroupName Then
                        ' A group total row appears only for groups with two or more meetings. A
                        ' group with 3 rows gets "GROUP TOTAL : 3", while a group with one row
                        ' gets no total line.
                        If AcTotal > 1 Then
                            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                            .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 1, 1, "GROUP TOTAL : " & AcTotal)
                            .MSHFlexGrid1.Row = .MSHFlexGrid1.Rows - 1
                            .MSHFlexGrid1.Col = 1
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.CellFontItalic = True
                        End If
                        AcTotal = 0
                    End If
                End While

            End If

            If IsNothing(rcds) = False Then
                If rcds.State = 1 Then rcds.Close()
                rcds = Nothing
            End If
            If Val(tempField) > 0 Then
                rcds.Close()
            End If

            ' The group count is shown only when more than one group was listed. Three rows are
            ' added and the text goes in the middle one, leaving a blank row before and after it.
            If GroupTotal > 1 Then
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 3
                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.Rows - 2, 1, "G TOTAL : " & GroupTotal)
                .MSHFlexGrid1.Row = .MSHFlexGrid1.Rows - 2
                .MSHFlexGrid1.Col = 1
                .MSHFlexGrid1.CellFontBold = True
                .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            End If
            ' Only row 0 stays fixed, so the title row stays in place while scrolling.
            .MSHFlexGrid1.FixedCols = 0
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Col = 1
            ' Rows - 2 is the grand total row when one was written. Otherwise it is simply the
            ' second-last row.
            .MSHFlexGrid1.Row = .MSHFlexGrid1.Rows - 2

            Dim pstatus As String

            ' This text only labels the caption. A TagType outside 0 to 2 leaves it empty, giving
            ' "[]".
            If TagType = 0 Then
                pstatus = "ALL"
            ElseIf TagType = 1 Then
                pstatus = "Continue"
            ElseIf TagType = 2 Then
                pstatus = "Dis-Continue"

            End If
            ' A bold copy of the label's current font is created, keeping its name and size.
            .Label3.Font = New Font(.Label3.Font.name.ToString, CType(.Label3.Font.size, Single), FontStyle.Bold)
            ' In label text "&&" is displayed as a single ampersand. The window caption below uses
            ' one "&" directly.
            .Label3.Text = "Important Date && Meeting Report  [" & pstatus & "]  From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            .Text = "Important Date & Meeting Report"

            ' The log entry holds the caption and at most the first 200 characters of the label.
            Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
            pmsCloseProcess(ProcTitle)
            .Show()

        End With

        pmscon.Close()
        rcds = Nothing

        GC.Collect()
    End Sub

End Class
