' Produces the party birth-date and important-date report. It first settles the start and end
' dates, either from the company year in the company table or through a date dialog. It then shows
' the SK_FrmCusparty selection form and turns the ticked date types, day window and groups into
' codes and comma lists. It closes the form and connection, pushes the inputs onto the display
' stack, calls As_PartyBirthDateAndImportantDateReport_040611, and returns the stack through
' retval11. The grids can only be read after Sk_LoadCusparty has loaded the form, and every cancel
' path jumps to a1 and returns Nothing.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class ReportEssReport2Net


    ''' <summary>
    ''' cddt1 and cddt2 are the requested start and end dates. DispStack and DispRecord are the
    ''' caller's back-navigation stack, which comes back through the returned collection.
    ''' </summary>
    Function As_PartyBirthDateAndImportantDateReport_040611_MAIN(ByVal myForm As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) 'Report Date Univarsal
        ' Any runtime error, such as a failed query or grid read, is skipped, and the code carries
        ' on with whatever values the variables already hold.
        On Error Resume Next
        Dim k As Object
        Dim errlog As New clsPmsErrorLog
        Dim con As New Connection
        Dim tmpGroupAccno As String
        Dim tmp4 As String
        Dim tmp5 As String
        Dim tpamt As String
        Dim tpamt2 As String
        Dim tipamt As String
        Dim tempTodate As Date 'Report ToDate Afjuster
        Dim yearfrom As Date 'Report AutoDateAdjuster

        con.Open(constring)

        ' myForm is late-bound, so its grid and labels are reached by name at run time.
        myForm.mshflexgrid1.Rows = 0
        myForm.mshflexgrid1.Cols = 0

        myForm.Label3.Text = ""
        myForm.Text = ""
        Dim globstr As String
        Dim tmpstr As String
        Dim query As String
        Dim ReportOn As String
        Dim ReportTitle As String
        Dim fdate As String
        Dim tdate2 As String
        Dim selectparty As String
        Dim Parties As String
        Dim Parties2 As String
        Dim monthstr As String = ""
        Dim formname As Object

        formname = myForm
        ReportFromDate = cddt1
        EndDate = cddt2

        If UseReportDateUniv = False Then
            Dim rs1 As Recordset
            rs1 = New Recordset
            globstr = "SELECT yearfrom, yearto,prefix From company"
            rs1.Open(globstr, con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            ' A Date equal to CDate("12:00:00 AM") is the default, never-set value, so either date
            ' being unset falls back to the company yearfrom and yearto.
            If Not IsDate(ReportFromDate) Or ReportFromDate = CDate("12:00:00 AM") Or (Not IsDate(EndDate) Or EndDate = CDate("12:00:00 AM")) Then
                'Report FromDate Afjuster
                ReportFromDate = rs1.Fields("yearfrom").Value

                'Report FromDate Afjuster
                ReportFromDate.AddDays(-1)

                'Report ToDate Afjuster
                EndDate = rs1.Fields("yearto").Value
                ReportFromDate.AddDays(1)

                ' Report FromDate Adjuster
                yearfrom = rs1.Fields("yearfrom").Value

                'Report FromDate Afjuster
                ReportFromDate.AddDays(-1)
            Else
                ' Both dates were supplied, so the caller's range is kept as given.
                ReportFromDate = cddt1
                EndDate = cddt2
            End If

            rs1.Close()

            ' A dialog result of 5 abandons the report through a1.
            If Sk_CallDateDialog(constring, 0) = 5 Then GoTo a1
        Else
            ' With the universal report date on, the dialog only appears when a date is still
            ' unset.
            If Not IsDate(ReportFromDate) Or ReportFromDate = CDate("12:00:00 AM") Or (Not IsDate(EndDate) Or EndDate = CDate("12:00:00 AM")) Then

                If Sk_CallDateDialog(constring, 0) = 5 Then GoTo a1
            End If
        End If
        ' The escaped slashes keep a literal "/" whatever the machine's date separator is.
        fdate = Format(ReportFromDate, "MM\/dd\/yyyy")
        tdate2 = Format(EndDate, "MM\/dd\/yyyy")
        cddt1 = ReportFromDate
        cddt2 = EndDate

        If Not IsDate(ReportFromDate) Then
            Exit Function
        End If

        If Not IsDate(EndDate) Then
            Exit Function
        End If

        Dim rs2 As New Recordset
        Parties = "BIRTH DATE,IMPORTANT DATE"
        tmpstr = ""
        tmp4 = "3600"
        tmpGroupAccno = "0"

        Dim parameter1 As String
        ' Builds the three window captions, each stamped with the start date in dd/MM/yy form, for
        ' example "IN 7 DAYS FROM " followed by that date.
        parameter1 = "|SL|IN 7 DAYS FROM " & Format(ReportFromDate, "dd/MM/yy") & ",IN 15 DAYS FROM " & Format(ReportFromDate, "dd/MM/yy") & ",IN 30 DAYS FROM " & Format(ReportFromDate, "dd/MM/yy")



        selectparty = ""
        tipamt = "3600"
        tpamt = "0"
        query = "Select groupname, groupaccno from groupaccount order by groupname"
        Parties2 = "GROUP NAME,GROUP CODE"
        tmp5 = "3600"
        tpamt2 = "0"
        ReportTitle = "Select Invoice Type / Days Wise Report"
        ' Loads the selection form with the two date types, the day-window captions and the
        ' groupaccount list, in that order.
        Sk_LoadCusparty(Parties, 1, tmpstr, tmp4, tmpGroupAccno, 1, con, 0, "", "", parameter1, 1, selectparty, tipamt, tpamt, 2, con, query, 0, Parties2, tmp5, tpamt2, 1, con, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, ReportTitle, "", "", False)
        ' A ticked reject box means the user cancelled.
        If SK_FrmCusparty.cbCheckReject.Checked Then SK_FrmCusparty.Close() : GoTo a1

        ' A grid with only its header row has no date types to choose from.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then SK_FrmCusparty.Close() : GoTo a1
        Dim count As Integer
        count = 1
        Dim x As Boolean
        x = AS_CheckItemIsSelectedInGrid_040611(SK_FrmCusparty.MSHFlexGrid3)
        Dim totcode As Double
        Dim codestr As String
        Dim groupstr As String
        Dim tempdate As Date

        'code start
        totcode = 0
        ' Column 1 holds the tick flag (1 means ticked) and column 3 holds the group code, so
        ' ticked codes are joined into a comma list.
        For k = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(k, 1) = 1 Then
                If codestr = "" Then
                    codestr = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(k, 3)
                Else
                    codestr = codestr & "," & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(k, 3)
                End If
                totcode = 1
            End If
        Next
        ' When no group is ticked, every listed group code is used instead.
        If totcode = 0 Then
            For k = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If codestr = "" Then
                    codestr = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(k, 3)
                Else
                    codestr = codestr & "," & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(k, 3)
                End If
            Next
        End If

        ' When both date types or neither are ticked, both are reported as "B,I".
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0 Then
            ReportOn = "B"
        ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
            ReportOn = "I"
        ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
            ReportOn = "B,I"
        Else
            ReportOn = "B,I"
        End If

        ' The first ticked window wins. If none is ticked, count keeps its initial value of 1,
        ' which is the 7-day window.
        If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
            count = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
            count = 2
        ElseIf SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(3, 1) = 1 Then
            count = 3
        End If

        ' Check1 overrides the grid-selection result and forces x to True.
        If SK_FrmCusparty.Check1.Checked = True Then
            x = True
        End If

        ' The end date includes the start day. Adding 6 gives 7 days and 14 gives 15, while adding
        ' 30 gives 31 days.
        If count = 1 Then
            tempTodate = DateAdd("d", 6, ReportFromDate)
        ElseIf count = 2 Then
            tempTodate = DateAdd("d", 14, ReportFromDate)
        ElseIf count = 3 Then
            tempTodate = DateAdd("d", 30, ReportFromDate)
        End If

        tempdate = ReportFromDate
        ' Despite its name, groupstr collects day-of-month numbers. Starting on the 28th of a
        ' 30-day month with count 1, it becomes "28,29,30,1,2,3,4", and each day's month is passed
        ' to AddMonthToList. On exit, tempdate is one day past tempTodate.
        Do While tempdate <= tempTodate
            If groupstr = "" Then
                groupstr = tempdate.Day
            Else
                groupstr = groupstr & "," & tempdate.Day
            End If

            monthstr = AddMonthToList(Month(tempdate), monthstr)
            tempdate = DateAdd("d", 1, tempdate)


        Loop

        'code end
        SK_FrmCusparty.Close()
        formname = Nothing
        If con.State = 1 Then con.Close()
        ' DispStack is passed ByVal, so the new depth reaches the caller only through retval11.
        DispStack = DispStack + 1
        ' Slots 0 to 14 keep the inputs needed to run this report again on back-navigation.
        DispRecord(DispStack, 0) = "OTHER REPORT->PARTY BIRTH DAY/IMP. DAY REPORT|PMS|" & 5

        DispRecord(DispStack, 1) = myForm
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(ReportFromDate)
        DispRecord(DispStack, 4) = CStr(EndDate)
        DispRecord(DispStack, 5) = fdate
        DispRecord(DispStack, 6) = tdate2
        DispRecord(DispStack, 7) = CStr(tempdate)
        DispRecord(DispStack, 8) = monthstr
        DispRecord(DispStack, 9) = CStr(tempTodate)
        DispRecord(DispStack, 10) = CStr(x)
        DispRecord(DispStack, 11) = CStr(count)
        DispRecord(DispStack, 12) = ReportOn
        DispRecord(DispStack, 13) = groupstr
        DispRecord(DispStack, 14) = codestr
        ' The worker receives every value derived above, matching slots 2 to 14 of the stack
        ' entry.
        As_PartyBirthDateAndImportantDateReport_040611(myForm, constring, ReportFromDate, EndDate, fdate, tdate2, tempdate, monthstr, tempTodate, x, codestr, count, ReportOn, groupstr, LoginOperator)
        ' Clearing first stops entries from an earlier run from clashing with keys "1" and "2".
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        Return retval11

a1:
        ' The abort path never assigns a return value, so the caller receives Nothing.
        If con.State = ADODB.ObjectStateEnum.adStateOpen Then con.Close()
        Exit Function

    End Function

End Class
