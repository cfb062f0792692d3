Imports ADODB
Imports System.Data.OleDb
Partial Public Class ReportEssReport2Net


    ''' <summary>
    ''' Fills MSHFlexGrid1 on myform with meetings dated cdt1 to cdt2 inclusive, together with each
    ''' meeting's party and account group, and then shows the form. TagType 1 keeps only continuing
    ''' meetings, 2 keeps only discontinued ones, and any other value keeps both. ACNo and PartyCode
    ''' are pasted into the SQL text as IN lists.
    ''' </summary>
    Public Sub As_ImportantDateAndMeetingReport_240511_g10052019(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal TagType As Object, ByVal ACNo As Object, ByVal PartyCode As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")

        ' Any failing statement is skipped and the method carries on, so a failed open or query
        ' still shows a grid with headers only.
        On Error Resume Next

        ' GNAME starts as Nothing, which VB compares equal to "", so the first record always
        ' writes a group header.
        Dim GNAME As String
        Dim titleData As String
        Dim bg_tagtype As String

        Dim cn As New ADODB.Connection

        cn.Open(constring)

        Dim MyGrid As Object
        MyGrid = myform

        Dim rstSource As New ADODB.Recordset
        Dim RecStr1 As String
        Dim BytProcClose As Integer


        With MyGrid.MSHFlexGrid1

            ' Row 0 holds the headers, and data rows are appended after one blank row.
            .Rows = 2
            .set_Cols(10)

            .set_TextMatrix(0, 0, "DATE")
            ' Alignment 1 is left-centre, and every column uses it.
            .set_ColAlignment(0, 1)
            .set_ColWidth(0, 1100)

            .set_TextMatrix(0, 1, "ACCOUNT NAME")
            .set_ColAlignment(1, 1)
            .set_ColWidth(1, 2200)

            .set_TextMatrix(0, 2, "ADDRESS-1")
            .set_ColAlignment(2, 1)
            .set_ColWidth(2, 2000)

            .set_TextMatrix(0, 3, "ADDRESS-2")
            .set_ColAlignment(3, 1)
            .set_ColWidth(3, 2000)

            .set_TextMatrix(0, 4, "CITY")
            .set_ColAlignment(4, 1)
            .set_ColWidth(4, 1300)

            .set_TextMatrix(0, 5, "PHONE-1")
            .set_ColAlignment(5, 1)
            .set_ColWidth(5, 1500)

            .set_TextMatrix(0, 6, "PHONE-2")
            .set_ColAlignment(6, 1)
            .set_ColWidth(6, 1500)

            .set_TextMatrix(0, 7, "PHONE-3")
            .set_ColAlignment(7, 1)
            .set_ColWidth(7, 1500)

            .set_TextMatrix(0, 8, "MESSAGE")
            .set_ColAlignment(8, 1)
            .set_ColWidth(8, 3000)

            .set_TextMatrix(0, 9, "STATUS")
            .set_ColAlignment(9, 1)
            .set_ColWidth(9, 1600)


            RecStr1 = ""
            Dim rsCriteria2 As String

            rsCriteria2 = " "
            ' Values of TagType other than 1 and 2 leave the criterion as a single space, so no
            ' continue filter is applied.
            If TagType = 1 Then
                rsCriteria2 = " and [meeting].[continue]=true "
            ElseIf TagType = 2 Then
                rsCriteria2 = " and [meeting].[continue]=false "
            End If

            ' Rows must be ordered by group name because group headers and totals are written only
            ' when the name changes between consecutive rows. The dates become Access #MM/dd/yyyy#
            ' literals, and BETWEEN includes both ends. The WHERE clause tests party and
            ' groupaccount columns, so meetings with no matching party or group drop out despite
            ' the LEFT JOINs.
            RecStr1 = "SELECT [groupaccount].[groupname], [Meeting].[mdate], [party].[pname], [party].[address1], " & _
                      " [party].[address2], [party].[city], [party].[phone1], [party].[phone2], [party].[phone3]," & _
                      " [Meeting].[narration], [Meeting].[Continue] FROM ([Meeting] LEFT JOIN [party] ON [Meeting].[pcode] =" & _
                      " [party].[pcode]) LEFT JOIN [groupaccount]  ON [party].[accounttype] = [groupaccount].[groupaccno]" & _
                      " where [meeting].[mdate] between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#" & _
                      " and [groupaccount].[groupaccno] in (" & ACNo & ") " & _
                      " and [party].[pcode] in (" & PartyCode & ") " & _
                      rsCriteria2 & _
                      " order by [groupaccount].[groupname], [party].[pname],[meeting].[mdate]"


            If rstSource.State = 1 Then rstSource.Close()
            ' A static cursor gives a real RecordCount and AbsolutePosition, which the loop below
            ' relies on.
            rstSource.Open(RecStr1, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            Dim GTOTAL1 As Long
            Dim GTOTAL2 As Long
            Dim STOTAL As Long
            Dim p_ProcessMsg1 As String

            Dim V_RecCount As Long

            GTOTAL1 = 0
            GTOTAL2 = 0
            STOTAL = 0
            V_RecCount = rstSource.RecordCount + 1

            Dim V_CurPos As Long
            V_CurPos = 1
            Dim bytProcType As Integer

            If rstSource.RecordCount > 0 Then

                Do Until rstSource.EOF

                    Dim cSetPercent As Integer
                    ' AbsolutePosition is 1-based. The progress window opens on the first record.
                    ' When a later status check returns True, the recordset, the connection and
                    ' the window are closed and the method exits before anything is shown.
                    cSetPercent = CInt(rstSource.AbsolutePosition)
                    V_CurPos = cSetPercent

                    titleData = "Important Date && Meeting Report From " & CStr(cdt1) & " To " & CStr(cdt2)

                    If Val(V_CurPos) = 1 Then
                        bytProcType = pmsSetProcess("Please Wait !!! Preparing Report.....", titleData)
                    Else
                        If pmsProcessStatus(bytProcType, "") Then
                            If rstSource.State = ADODB.ObjectStateEnum.adStateOpen Then rstSource.Close()
                            If cn.State = 1 Then cn.Close()
                            pmsCloseProcess(bytProcType)
                            Exit Sub
                        End If
                    End If

                    p_ProcessMsg1 = "Gathering Information....."


                    ' A null group name is shown and compared as "BLANK". The header goes in
                    ' column 1 with a yellow background and bold font.
                    If GNAME = "" Or GNAME <> IIf(IsDBNull(rstSource.Fields("groupname").Value), "BLANK", rstSource.Fields("groupname").Value) Then

                        .Rows = .Rows + 1
                        .set_TextMatrix(.Rows - 1, 1, IIf(IsDBNull(rstSource.Fields("groupname").Value), "BLANK", rstSource.Fields("groupname").Value))
                        .Row = .Rows - 1
                        .Col = 1
                        .CellBackColor = Color.Yellow
                        .CellFontBold = True

                        GNAME = IIf(IsDBNull(rstSource.Fields("groupname").Value), "BLANK", rstSource.Fields("groupname").Value)
                        GTOTAL1 = 0
                        ' GTOTAL2 counts groups, not records. For example, three groups give "G
                        ' TOTAL: 3".
                        GTOTAL2 = GTOTAL2 + 1

                    End If

                    .Rows = .Rows + 1

                    ' The meeting date is shown as dd/MM/yy, so 5 March 2024 appears as 05/03/24.
                    .set_TextMatrix(.Rows - 1, 0, Format(rstSource.Fields("mdate").Value, "dd/MM/yy"))
                    .set_TextMatrix(.Rows - 1, 1, IIf(IsDBNull(rstSource.Fields("pname").Value), "", rstSource.Fields("pname").Value))
                    .set_TextMatrix(.Rows - 1, 2, IIf(IsDBNull(rstSource.Fields("address1").Value), "", rstSource.Fields("address1").Value))
                    .set_TextMatrix(.Rows - 1, 3, IIf(IsDBNull(rstSource.Fields("address2").Value), "", rstSource.Fields("address2").Value))
                    .set_TextMatrix(.Rows - 1, 4, IIf(IsDBNull(rstSource.Fields("city").Value), "", rstSource.Fields("city").Value))
                    .set_TextMatrix(.Rows - 1, 5, IIf(IsDBNull(rstSource.Fields("phone1").Value), "", rstSource.Fields("phone1").Value))
                    .set_TextMatrix(.Rows - 1, 6, IIf(IsDBNull(rstSource.Fields("phone2").Value), "", rstSource.Fields("phone2").Value))

                    .set_TextMatrix(.Rows - 1, 7, IIf(IsDBNull(rstSource.Fields("phone3").Value), "", rstSource.Fields("phone3").Value))

                    .set_TextMatrix(.Rows - 1, 8, IIf(IsDBNull(rstSource.Fields("narration").Value), "", rstSource.Fields("narration").Value))

                    ' The STATUS column shows "Continue" when the continue flag is True and
                    ' "Dis-Continue" otherwise.
                    If rstSource.Fields("continue").Value = True Then .set_TextMatrix(.Rows - 1, 9, "Continue") Else .set_TextMatrix(.Rows - 1, 9, "Dis-Continue")

                    GTOTAL1 = GTOTAL1 + 1


                    ' The recordset is advanced before the group check so the next row's group can
                    ' be compared with the current one.
                    rstSource.MoveNext()
                    Dim GNAME2 As String = ""
                    ' At the end of the data, an empty name forces the last group to close.
                    If rstSource.EOF = True Then
                        GNAME2 = ""
                    Else
                        GNAME2 = IIf(IsDBNull(rstSource.Fields("groupname").Value), "BLANK", rstSource.Fields("groupname").Value)
                    End If

                    If GNAME <> GNAME2 Then
                        ' A group with a single meeting gets no total row.
                        If GTOTAL1 > 1 Then

                            .Rows = .Rows + 1
                            .set_TextMatrix(.Rows - 1, 1, "GROUP TOTAL: " & GTOTAL1)
                            .Row = .Rows - 1
                            .Col = 1
                            .CellFontBold = True
                            .CellFontItalic = True

                        End If
                        GTOTAL1 = 0
                    End If

                Loop
                pmsCloseProcess(bytProcType)

            End If

            If Val(BytProcClose) > 0 Then
                rstSource.Close()

            End If

            ' The grand total is written only for more than one group. It goes in the middle of
            ' three added rows, leaving a blank row on each side.
            If GTOTAL2 > 1 Then

                .Rows = .Rows + 3
                .set_TextMatrix(.Rows - 2, 1, "G TOTAL: " & GTOTAL2)
                .Row = .Rows - 2
                .Col = 1
                .CellFontBold = True
                .CellBackColor = Color.Yellow
            End If

            .FixedCols = 0
            ' Only the header row stays fixed, and the selection starts at column 1 of the first
            ' data row.
            .FixedRows = 1
            .Col = 1
            .Row = 2
        End With


        ' The label shows the filter in words. A TagType other than 0, 1 or 2 leaves the brackets
        ' empty.
        If TagType = 0 Then
            bg_tagtype = "ALL"
        ElseIf TagType = 1 Then
            bg_tagtype = "Continue"
        ElseIf TagType = 2 Then
            bg_tagtype = "Dis-Continue"
        End If


        ' The connection is closed here because the grid is already filled and the display below
        ' needs no data.
        If cn.State = ADODB.ObjectStateEnum.adStateOpen Then cn.Close()

        MyGrid.Label3.Font = New System.Drawing.Font(MyGrid.Label3.Font.name.ToString, MyGrid.Label3.Font.size, System.Drawing.FontStyle.Bold)
        ' In the label, "&&" shows a single ampersand, while the form caption at the next line
        ' uses a plain "&".
        MyGrid.Label3.Text = "Important Date && Meeting Report  [" & bg_tagtype & "]  From " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        MyGrid.Text = "Important Date & Meeting Report"
        MyGrid.Show()
        ' Only the local reference is cleared, and the form stays open.
        MyGrid = Nothing


    End Sub



End Class
