' Runs an interactive party listing by account group: it settles the report period, lets the user
' tick account groups and a grouping mode in a selection form, and for one mode also asks for
' headquarters, then passes the choices to one of three report routines. Without caller-fixed
' dates, the company table's yearfrom/yearto fill in any unset bound and a date dialog follows,
' which can cancel the run. Ticked grid rows are joined into comma-separated key lists that feed
' SQL IN clauses. Each completed run pushes its parameters onto DispStack/DispRecord and returns
' both through retval11.
Partial Public Class ReportEssReport2Net


    ''' <summary>
    ''' On success the result is retval11, with key "1" holding the new stack depth and key "2" the
    ''' record table; the cancel and empty-grid exits leave the function without setting a return
    ''' value.
    ''' </summary>
    Function PartyListGroupDetail_Main_org26112019(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        Dim i As Object
        ' From here any runtime error is skipped and execution continues with the next statement,
        ' so a failed query or missing grid cell leaves variables at their previous or default
        ' values instead of stopping the report.
        On Error Resume Next

        Dim cn As New ADODB.Connection
        cn.Open(constring)

        ' The target grid and captions are cleared before any selection, so a cancelled run leaves
        ' the form empty.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.Text = ""
        ReportFromDate = cddt1
        EndDate = cddt2
        Dim Str As String
        ' The "12:00:00 AM" comparisons match an unset Date, which VB shows as midnight of the
        ' zero date; such a bound is replaced by the company year bounds.
        If UseReportDateUniv = False Then
            Dim rd As New ADODB.Recordset
            Str = "SELECT yearfrom, yearto,prefix From company"
            rd.Open(Str, cn, ADODB.CursorTypeEnum.adOpenStatic)
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                ReportFromDate = CDate(rd.Fields.Item("yearfrom").Value)
                ReportFromDate.AddDays(-1)
                EndDate = CDate(rd.Fields.Item("yearto").Value)
                ReportFromDate.AddDays(+1)
                Dim SalesEndDate As Date
                SalesEndDate = CDate(rd.Fields.Item("yearfrom").Value)
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            rd.Close()
            ' On this path the date dialog always appears; an Ignore answer closes the connection
            ' and abandons the report.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = DialogResult.Ignore Then
                cn.Close()
                Exit Function
            End If
        Else
            ' With caller-supplied dates the dialog appears only when one of the bounds is unset.
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = DialogResult.Ignore Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If


        Dim dd1, dd2 As String
        ' The escaped slash keeps the separator literal whatever the locale, so 3 April 2019
        ' always becomes 04/03/2019.
        dd1 = Format(ReportFromDate, "MM\/dd\/yyyy")
        dd2 = Format(EndDate, "MM\/dd\/yyyy")
        ' cddt1 and cddt2 are ByVal, so these assignments change only the local copies.
        cddt1 = ReportFromDate
        cddt2 = EndDate
        Dim GridkeyStr, GridWidthStr As String
        Dim Query_Count As String
        Dim GridkeyFieldStr, GridkeyCaptionstr, FindLevelStr, ReportTitlte As String
        Dim LineStr As String

        GridkeyStr = "1"
        GridWidthStr = "3000,1000"

        GridkeyFieldStr = "SELECT GROUPNAME,GROUPACCOUNT"
        ' Rows of the second grid are read back below as the mode: a tick in row 1 leads to the
        ' salesman report, in row 2 to the headquarters step.
        GridkeyCaptionstr = "SalesMan Wise, HQtr Wise, |SL|None"
        FindLevelStr = "1"
        LineStr = "3000"
        Query_Count = "SELECT:"
        ReportTitlte = "Select Group Wise / Salesman Or HQtr Wise"

        Dim STR_SalesMan, STR_Hqtr As String

        Str = "select groupname,groupaccno from groupaccount order by groupname"


        ' Opens the selection form loaded with every account group; its grids and reject checkbox
        ' are inspected once it returns.
        Call Sk_ModCusparty.Sk_LoadCusparty(Str, 0, GridkeyFieldStr, GridWidthStr, GridkeyStr, 1, cn, 0, "", "",
                                           GridkeyCaptionstr, 1, Query_Count, LineStr, FindLevelStr, 2, cn, "",
                                           0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, ReportTitlte, "", "", False)

        ' Rejecting closes the form and the connection, and control falls through to End Function.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_FrmCusparty.Close()
            cn.Close()
        Else

            Dim TotSel As Integer
            Dim TotCount As Integer
            TotSel = 0

            ' A grid holding only its header row means there was nothing to pick, so the run ends.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                SK_FrmCusparty.Close()
                cn.Close()
                Exit Function
            End If

            ' Column 1 holds the tick (1 when selected) and column 3 the value joined into the
            ' list; ticked values 4 and 7 give "4,7".
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1

                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then

                    If STR_SalesMan = "" Then
                        STR_SalesMan = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    Else
                        STR_SalesMan = STR_SalesMan & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    End If

                    TotCount = TotCount + 1

                    TotSel = TotSel + 1
                End If

            Next i

            ' No ticks means every row: all column 3 values are joined with ", " separators, which
            ' the IN clause accepts just the same.
            If TotSel = 0 Then

                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1

                    If STR_SalesMan = "" Then
                        STR_SalesMan = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    Else
                        STR_SalesMan = STR_SalesMan & ", " & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    End If
                    TotCount = TotCount + 1
                Next i

            End If

            Dim Flg_HQ As Integer
            Flg_HQ = 0
            ' A tick in row 1 takes precedence over row 2; with neither ticked Flg_HQ stays 0 and
            ' the plain group listing runs.
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
                Flg_HQ = 1
            Else
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
                    Flg_HQ = 2
                End If
            End If

            SK_FrmCusparty.Close()

            If Flg_HQ = 2 Then

                SK_FrmCusparty.Close()

                ' Lists the distinct districts of parties whose account type is among the chosen
                ' groups; the left joins keep parties without a district, shown as BLANK with
                ' number 0 and selectable like any other.
                Str = "select distinct iif(isnull(district.districtname),'BLANK',district.districtname) as districtname ,iif(isnull(district.districtno),'0',district.districtno)  from ((party left join district on district.districtno = party.partydistrict) left join groupaccount on groupaccount.groupaccno = party.accounttype) where accounttype in (" & STR_SalesMan & ")"

                GridkeyFieldStr = "Select HQtr Name, HQtr No"

                GridkeyStr = "1"
                GridWidthStr = "3000,1000"

                ReportTitlte = "Select HQtr Wise"

                Call Sk_ModCusparty.Sk_LoadCusparty(Str, 0, GridkeyFieldStr, GridWidthStr, GridkeyStr, 1, cn, 0, "", "",
                                                   "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, ReportTitlte, "", "", False)


                If SK_FrmCusparty.cbCheckReject.Checked = True Then
                    SK_FrmCusparty.Close()
                    cn.Close()
                    Exit Function
                End If

                ' TotSel restarts for the headquarters pick, while TotCount keeps counting across
                ' both selection steps.
                TotSel = 0

                ' As with the groups, an empty headquarters grid or a reject ends the run after
                ' closing the form and connection.
                If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                    SK_FrmCusparty.Close()
                    cn.Close()
                    Exit Function
                End If

                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1

                    If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then

                        If STR_Hqtr = "" Then
                            STR_Hqtr = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                        Else
                            STR_Hqtr = STR_Hqtr & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                        End If

                        TotCount = TotCount + 1

                        TotSel = TotSel + 1
                    End If

                Next i

                ' With no headquarters ticked, every listed district is used.
                If TotSel = 0 Then

                    For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1

                        If STR_Hqtr = "" Then
                            STR_Hqtr = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                        Else
                            STR_Hqtr = STR_Hqtr & ", " & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                        End If

                        TotCount = TotCount + 1

                    Next i

                End If



                SK_FrmCusparty.Close()

            End If


            ' Each branch pushes one stack entry: slot 0 the title tag, 1 and 2 the form and
            ' connection string, 3 and 4 the formatted dates, 5 and 6 the dates as text, 7 the
            ' group list and 8 a second list.
            If Flg_HQ = 0 Then

                DispStack = DispStack + 1
                DispRecord(DispStack, 0) = "Account Group Listing" & "|PMS|" & CStr(5)
                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = dd1
                DispRecord(DispStack, 4) = dd2
                DispRecord(DispStack, 5) = CStr(ReportFromDate)
                DispRecord(DispStack, 6) = CStr(EndDate)
                DispRecord(DispStack, 7) = STR_SalesMan

                Call PartyListGroupDetail_org26112019(myform, constring, dd1, dd2, ReportFromDate, EndDate, STR_SalesMan, LoginOperator, RptMenuPath, RptLegend, letterformat)

            ElseIf Flg_HQ = 2 Then

                DispStack = DispStack + 1
                DispRecord(DispStack, 0) = "Account Group Listing" & "|PMS|" & CStr(5)
                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = dd1
                DispRecord(DispStack, 4) = dd2
                DispRecord(DispStack, 5) = CStr(ReportFromDate)
                DispRecord(DispStack, 6) = CStr(EndDate)
                DispRecord(DispStack, 7) = STR_SalesMan
                DispRecord(DispStack, 8) = STR_Hqtr

                Call MR_PartyListGroupDetail_org26112019(myform, constring, dd1, dd2, ReportFromDate, EndDate, STR_SalesMan, STR_Hqtr, LoginOperator, RptMenuPath, RptLegend, letterformat)

            ElseIf Flg_HQ = 1 Then

                DispStack = DispStack + 1
                DispRecord(DispStack, 0) = "Account Group Listing" & "|PMS|" & CStr(5)
                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = dd1
                DispRecord(DispStack, 4) = dd2
                DispRecord(DispStack, 5) = CStr(ReportFromDate)
                DispRecord(DispStack, 6) = CStr(EndDate)
                DispRecord(DispStack, 7) = STR_SalesMan
                DispRecord(DispStack, 8) = STR_SalesMan

                Call MR_SalesManGroupDetail_org26112019(myform, constring, dd1, dd2, ReportFromDate, EndDate, STR_SalesMan, STR_Hqtr, LoginOperator, RptMenuPath, RptLegend, letterformat)

            End If

            ' retval11 is cleared before refilling, so its two entries describe only this run.
            Call retval11.Clear()
            Call retval11.Add("1", DispStack)
            Call retval11.Add("2", DispRecord)

            cn.Close()
            Return retval11

        End If

    End Function


End Class
