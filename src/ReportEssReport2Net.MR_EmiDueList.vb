' Builds an EMI due-list report by walking the user through a date range, a district pick and a
' party pick, then handing the chosen party codes to one of four report routines. Each pick runs
' an SQL query over emi and emidetail rows whose emimonth falls in the range and shows the rows in
' SK_FrmCusparty. The grid ticks on that form are read back after it returns. Whether any district
' was ticked chooses the plain or Hqtr routine, and the form's Check1 box chooses detail or
' summary. The chosen parameters are pushed onto DispRecord at the new DispStack level, and both
' are returned in retval11.
Imports ADODB
Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' Returns the retval11 collection, with the new stack depth under key "1" and the record array
    ''' under key "2". It returns Nothing when it exits early on cancel or when there are no rows.
    ''' </summary>
    Function MR_EmiDueList(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, _
                          ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, _
                          ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", _
                          Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)


        ' With On Error Resume Next, any failing statement below, including Conn.Open or a query,
        ' is skipped and execution moves on, so no exception reaches the caller.
        On Error Resume Next
        Dim clsPmserror As New clsPmsErrorLog
        Dim Conn As New ADODB.Connection
        Conn.Open(constring)
        ' Empties the caller's grid and captions before any dialog appears, so an early exit
        ' leaves the form blank.
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.Cols = 0
        myform.Label3.text = ""
        myform.Text = ""

        Dim rs4 As New ADODB.Recordset

        ReportFromDate = cddt1
        EndDate = cddt2
        Dim SqlStr As String = ""
        Dim qs As Integer
        Dim PcodeList As String = ""
        Dim DateString As String
        Dim DateString3 As String = ""
        Dim RepTitleName As String
        Dim REportTitle As String
        Dim ReportmaxRows As Integer
        Dim DistCondStr As String = ""
        Dim DistCount As Integer = 0
        ' When the universal report date is not in use, missing dates fall back to the company's
        ' yearfrom and yearto before the date dialog is shown; otherwise the dialog is shown only
        ' when a date is missing.
        If UseReportDateUniv = False Then
            Dim Rsdatecheck As New ADODB.Recordset
            Dim datecheckstr As String
            datecheckstr = "SELECT yearfrom, yearto,prefix From company"
            Rsdatecheck.Open(datecheckstr, Conn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' A date equal to 12:00:00 AM compares equal to the Date default value, which is how
            ' an unset date is recognised here.
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                ReportFromDate = Rsdatecheck.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = Rsdatecheck.Fields("yearto").Value
                ReportFromDate.AddDays(1)
                Dim onedaybefore As Date
                onedaybefore = Rsdatecheck.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            Rsdatecheck.Close()
            ' A return of 5 from the date dialog is treated as cancel: the connection is closed
            ' and no report is produced.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                Conn.Close()
                Exit Function
            End If
        Else
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    Conn.Close()
                    Exit Function
                End If
            End If
        End If
        ' Escaping the slashes keeps the separator literal under any regional setting, giving
        ' month-first strings for the # date literals in the queries below.
        DateString = Format(ReportFromDate, "MM\/dd\/yyyy")
        DateString3 = Format(EndDate, "MM\/dd\/yyyy")
        cddt1 = ReportFromDate
        cddt2 = EndDate
        Dim DistrictCondtition As String = ""
        Dim REpcheck As Integer = 0
        Dim TrCount As Integer = 0
        SqlStr = ""
        ' Lists each distinct district that has an EMI instalment month in the range, showing null
        ' or empty names as BLANK so they can still be picked; the left joins keep EMIs whose
        ' party or district is missing.
        SqlStr = "select DISTINCT iif(district.districtname is null or len(district.districtname)<=0,'BLANK',district.districtname) as [DISTRICT],district.districtno " & _
                 "AS [CODE]  from ((emi left join emidetail on emi.emino=emidetail.emino)left join party on emi.pcode=party.pcode)" & _
                 "left join district on party.partydistrict=district.districtno where emidetail.emimonth " & _
                 "BETWEEN # " & DateString & "# and # " & DateString3 & " # order by iif(district.districtname is null or len(district.districtname)<=0,'BLANK',district.districtname),district.districtno "
        RepTitleName = "Select District  "
        Dim ColWidthString As String
        Dim ColSelectionString As String
        ColWidthString = "4000,800"
        ColSelectionString = "1,1"
        REportTitle = "District Selection"
        Call Sk_LoadCusparty(SqlStr, 0, RepTitleName, ColWidthString, ColSelectionString, _
                                  1, Conn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", _
                                  0, 0, 0, 0, 0, 0, 0, False, REportTitle, "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            Conn.Close()
            Exit Function
        End If
        ' A grid with only one row has no data rows under its header, so there is nothing to pick.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            Conn.Close()
            Exit Function
        End If
        ' Column 1 holds the tick flag and column 2 the district name. Named districts are quoted
        ' with apostrophes doubled for the IN list; a ticked BLANK row adds a null-or-empty clause
        ' instead.
        For qs = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(qs, 1) = 1 Then
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(qs, 2) <> "BLANK" Then
                    If DistCondStr = "" Then
                        DistCondStr = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(qs, 2), "'", "''") & "'"
                    Else
                        DistCondStr = DistCondStr & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(qs, 2), "'", "''") & "'"
                    End If
                End If
                ' The joining word depends on order: a BLANK ticked before any name gets "and",
                ' which switches to "or" once a name follows. For example, BLANK then North ends
                ' as in ('North') or (null-or-empty), while BLANK alone filters to unnamed
                ' districts only.
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(qs, 2) = "BLANK" And DistCondStr <> "" Then
                    DistrictCondtition = " or (district.districtname is null or Len(district.districtname)<=0)"
                ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(qs, 2) = "BLANK" And DistCondStr = "" Then
                    DistrictCondtition = " and (district.districtname is null or Len(district.districtname)<=0)"
                ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(qs, 2) <> "BLANK" And DistrictCondtition <> "" And DistCondStr <> "" Then
                    DistrictCondtition = " or (district.districtname is null or Len(district.districtname)<=0)"
                End If
                DistCount = DistCount + 1
                ReportmaxRows = 5
            End If
        Next
        ' With no district ticked, TrCount becomes 1, which drops the district filter from the
        ' party query and later routes to the non-Hqtr routines.
        If DistCount = 0 Then
            TrCount = 1
        End If
        ' The same SK_FrmCusparty form is reused for the party pick, so it is closed here after
        ' its ticks have been read.
        SK_FrmCusparty.Close()  'close for the first selection
        DistCount = 0
        If TrCount = 1 Then
            ' Lists distinct parties from emi rows in the range without joining party or district,
            ' so every party with a due month is offered.
            SqlStr = "select DISTINCT emi.partyname,emi.pcode,emi.mobileno from emi left join emidetail on emi.emino=emidetail.emino" & _
                     " where emidetail.emimonth BETWEEN # " & DateString & "# and # " & DateString3 & " # order by partyname "
        Else
            ' One branch matches whenever a district was ticked, because a ticked row sets either
            ' the IN list or the BLANK clause.
            If DistCondStr <> "" And DistrictCondtition <> "" Then
                SqlStr = "select DISTINCT emi.partyname,emi.pcode,emi.mobileno from ((emi left join emidetail on emi.emino=emidetail.emino)left join party on emi.pcode=party.pcode)" & _
                      "left join district on party.partydistrict=district.districtno where emidetail.emimonth " & _
                      "BETWEEN # " & DateString & "# and # " & DateString3 & " # and (district.districtname in (" & DistCondStr & ") " & DistrictCondtition & ") order by partyname "
            ElseIf DistCondStr <> "" And DistrictCondtition = "" Then
                SqlStr = "select DISTINCT emi.partyname,emi.pcode,emi.mobileno from ((emi left join emidetail on emi.emino=emidetail.emino)left join party on emi.pcode=party.pcode)" & _
                     "left join district on party.partydistrict=district.districtno where emidetail.emimonth " & _
                     "BETWEEN # " & DateString & "# and # " & DateString3 & " # and district.districtname in (" & DistCondStr & ") order by partyname "
            ElseIf DistCondStr = "" And DistrictCondtition <> "" Then
                SqlStr = "select DISTINCT emi.partyname,emi.pcode,emi.mobileno from ((emi left join emidetail on emi.emino=emidetail.emino)left join party on emi.pcode=party.pcode)" & _
                     "left join district on party.partydistrict=district.districtno where emidetail.emimonth " & _
                     "BETWEEN # " & DateString & "# and # " & DateString3 & " # " & DistrictCondtition & " order by partyname "
            End If
        End If

        ColWidthString = "4000,800,3500"
        ColSelectionString = "1,1,1"
        RepTitleName = "Select Party  "
        REportTitle = "Party Selection"
        Call Sk_LoadCusparty(SqlStr, 0, RepTitleName, ColWidthString, ColSelectionString, _
                                  1, Conn, 0, "", "Detail", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", _
                                  0, 0, 0, 0, 0, 0, 0, False, REportTitle, "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            Conn.Close()
            Exit Function
        End If

        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            Conn.Close()
            Exit Function
        End If
        ' Column 3 holds the party code; ticked codes are joined with commas, unquoted.
        For qs = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(qs, 1) = 1 Then
                If PcodeList = "" Then
                    PcodeList = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(qs, 3)
                Else
                    PcodeList = PcodeList & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(qs, 3) & ""
                End If
                DistCount = DistCount + 1
                ReportmaxRows = 5
            End If
        Next
        ' Ticking no party means all listed parties, so every data row's code is collected.
        If DistCount = 0 Then
            For qs = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If PcodeList = "" Then
                    PcodeList = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(qs, 3)
                Else
                    PcodeList = PcodeList & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(qs, 3) & ""
                End If
                ReportmaxRows = 5
            Next
        End If
        ' If no code was collected, a message is shown and the function stops.
        If PcodeList = "" Then
            MsgBox("No Party Found!!, Exiting...")
            Conn.Close()
            Exit Function
        End If
        ' Check1 on the party form chooses the detail report (1) or the summary (0); it is read
        ' before the form is closed.
        If SK_FrmCusparty.Check1.Checked = True Then
            REpcheck = 1
        Else
            REpcheck = 0
        End If
        SK_FrmCusparty.Close()
        ' Pushes a new level onto the display stack. Slot 0 holds the report key, and slots 1 to 8
        ' hold the form, connection string, formatted and raw dates, party codes and the detail
        ' flag, enough to run the same report again. DispStack is passed ByVal, so the new depth
        ' reaches the caller only through the returned collection.
        DispStack += 1
        DispRecord(DispStack, 0) = "EMI Due List Interest Calculation|" & "PMS|" & CStr(5)
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = DateString
        DispRecord(DispStack, 4) = DateString3
        DispRecord(DispStack, 5) = CStr(ReportFromDate)
        DispRecord(DispStack, 6) = CStr(EndDate)
        DispRecord(DispStack, 7) = PcodeList
        DispRecord(DispStack, 8) = CStr(REpcheck)
        ' Four routines cover the combinations: TrCount picks plain (no district ticked) or Hqtr,
        ' and REpcheck picks detail or summary.
        If REpcheck = 1 Then
            If TrCount = 1 Then
                MR_EmiDueList_Detail(myform, constring, DateString, DateString3, ReportFromDate, EndDate, PcodeList, REpcheck, LoginOperator, RptMenuPath, RptLegend, letterformat)
            Else
                MR_EmiDueListHqtr_Detail(myform, constring, DateString, DateString3, ReportFromDate, EndDate, PcodeList, REpcheck, LoginOperator, RptMenuPath, RptLegend, letterformat)
            End If
        Else
            If TrCount = 1 Then
                MR_EmiDueList_Summary(myform, constring, DateString, DateString3, ReportFromDate, EndDate, PcodeList, REpcheck, LoginOperator, RptMenuPath, RptLegend, letterformat)
            Else
                MR_EmiDueListHqtr_Summary(myform, constring, DateString, DateString3, ReportFromDate, EndDate, PcodeList, REpcheck, LoginOperator, RptMenuPath, RptLegend, letterformat)
            End If
        End If
        ' retval11 is cleared first so it carries only this call's depth and record array.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Conn.Close()
        Return retval11
    End Function
End Class
