' Runs the state-wise, age-wise outstanding report. AgeOutState_main_Fast wraps AgeOutState_main
' and pauses grid repainting while it runs. AgeOutState_main settles the report date range, lets
' the user pick states, and hands the range and state list to AgeOutState_g29042019. It then
' records the request on the caller's display stack and returns that stack in the shared retval11
' collection. Cancelling at any prompt closes the connection and returns Nothing.
Imports System.Collections.Specialized
Imports PmsReportProcessingNet.Module1
Imports SK_ModCusparty
Imports sk

Partial Public Class ReportEssReport2Net

    Public Function AgeOutState_main_Fast(ByVal myForm As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, _
                                        ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, _
                                        ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", _
                                        Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' Because errors resume at the next statement, Redraw is turned back on even if the inner
        ' call fails.
        On Error Resume Next
        Dim retval As Object
        myForm.MSHFlexGrid1.Redraw = False
        retval = AgeOutState_main(myForm, constring, UseReportDateUniv, cddt1, cddt2, DispStack, DispRecord, LoginOperator, RptMenuPath, RptLegend, letterformat)
        myForm.MSHFlexGrid1.Redraw = True
        Return retval
    End Function

    Public Function AgeOutState_main(ByVal myForm As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, _
                                        ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, _
                                        ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", _
                                        Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' A runtime error here does not stop the method; execution carries on with the next
        ' statement, so later steps still run after a failed step.
        On Error Resume Next
        Dim tdate, TDate1 As Object
        Dim recno As Object

        Dim loopcount, reccount, I, J, K, reccount2 As Integer
        Dim L, L1, L2, L3, L4, L5 As Integer
        Dim a1, a2, a3, a4, [cstr], billstr, billstr2 As String
        Dim Startdate, EndDateText, SQLStr, Msg, Msg2 As String
        Dim SQLListstring, SQLcolwidthstring, SQLAlignSring As String
        Dim retval As Object
        Dim endidate, trialbalDate As Date
        Dim obdtstr, cbdtstr As String
        Dim obval, obval1, totalamt As Double
        Dim PmsErrorLog As New clsPmsErrorLog
        Dim fldsum As Double
        Dim AutoChkTrnsCodeFlag As Integer
        Dim ChkTrnsCodeFlag As Integer
        Dim billstr1 As String
        Dim ShowIsLedgWiseDetail As Integer
        Dim strRowNo, strstocktype As String
        Dim column As String
        Dim RecObj As ADODB.Recordset
        Dim Newforecolor As Integer
        Dim ReportName As String
        Dim FoundOut As Integer
        Dim ArrState, stateNo As String
        Dim CellValue As String
        Dim ObjAgeOutState As Object
        Dim DistrictName As String
        Dim retrive As Integer
        Dim lrptflxgrid As Object
        Dim cn As ADODB.Connection
        Dim ReportShortname As String
        Dim TotalObamt As Double
        Dim ServerDate As Date
        Dim ObjAgeOutGodown As Object
        Dim DateDisplayBeforeProcess As Integer
        Dim optgroupname As String
        Dim searchfield1 As String
        Dim loadstmt As Boolean
        Dim Scriptstock, ScriptBill As String
        Dim Str1 As String
        cn = New ADODB.Connection
        cn.Open(constring)


        ' Clears the form's grid and captions so no output from an earlier run stays visible.
        myForm.MSHFlexGrid1.rows = 0
        myForm.MSHFlexGrid1.set_cols(0)

        myForm.label3.text = ""
        myForm.text = ""

        ' The range is kept in the shared ReportFromDate and EndDate fields, not in locals;
        ' everything after the date step reads it back from these fields.
        ReportFromDate = cddt1
        EndDate = cddt2

        If UseReportDateUniv = False Then
            Dim RecCompany As ADODB.Recordset
            RecCompany = New ADODB.Recordset
            Msg = "SELECT yearfrom, yearto,prefix From company"
            RecCompany.Open(Msg, cn, 3, -1)
            ' A Date that was never set shows as "12:00:00 AM". In that case, or when either value
            ' is not a date, the company's financial year bounds are used instead of the passed
            ' range.
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or Not IsDate(EndDate) Or EndDate = "12:00:00 AM" Then
                ReportFromDate = RecCompany.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = RecCompany.Fields("yearto").Value
                ReportFromDate.AddDays(1)
                trialbalDate = RecCompany.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            RecCompany.Close()
            ' A dialog result of 5 cancels the whole report.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                GoTo CancelLoop
            End If
        Else
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or Not IsDate(EndDate) Or EndDate = "12:00:00 AM" Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    GoTo CancelLoop
                End If
            End If
        End If
        ' The escaped slashes keep "/" as the separator whatever the machine's locale date
        ' separator is. For example, 1 April 2019 becomes "04/01/2019".
        Startdate = Format(ReportFromDate, "MM\/dd\/yyyy")
        EndDateText = Format(EndDate, "MM\/dd\/yyyy")

        cddt1 = ReportFromDate
        cddt2 = EndDate

        ' This is the final guard: without a valid start and end date the report is not built.
        If Not IsDate(ReportFromDate) Then GoTo CancelLoop
        If Not IsDate(EndDate) Then GoTo CancelLoop

        ' Search state
        SQLStr = "SELECT DISTINCT state.statename,state.stateno FROM district INNER JOIN (area INNER JOIN state ON area.stateno = state.stateno) ON district.areano = area.areano ORDER BY state.statename"
        ' Column captions, widths and alignments are passed as parallel comma-separated lists, one
        ' entry for each column the query returns.
        SQLListstring = "STATE NAME, STATE NO" : SQLcolwidthstring = "3500,1500" : SQLAlignSring = "1,1"
        Sk_LoadCusparty(SQLStr, 0, SQLListstring, SQLcolwidthstring, SQLAlignSring, 1, cn, 0, _
                    "", "", "", False, "", "", "", False, Nothing, "", False, "", "", "", False, Nothing, "", False, "", "", "", False, Nothing, "", False, False, False, False, _
                    False, False, False, False, "Select State Wise Report")
        ' Ticking the picker's reject box cancels the report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            GoTo CancelLoop
        End If

        loopcount = 0
        ' A picker grid with one row holds only its header, so there are no states to report.
        If SK_FrmCusparty.MSHFlexGrid1.rows = 1 Then
            GoTo CancelLoop
        End If
        For recno = 1 To (SK_FrmCusparty.MSHFlexGrid1.rows - 1)

            ' Column 1 holds the tick flag and column 3 holds the state number. If the rows for
            ' states 4 and 7 are ticked, stateNo becomes "4,7".
            If CDbl(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(recno, 1)) = 1 Then
                If stateNo = "" Then
                    stateNo = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(recno, 3)
                Else
                    stateNo = stateNo & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(recno, 3)
                End If
                reccount2 = reccount2 + 1
                loopcount = loopcount + 1
            End If
        Next
        ' When nothing is ticked, every listed state is joined into stateNo, so the report covers
        ' all states.
        If loopcount = 0 Then

            For recno = 1 To (SK_FrmCusparty.MSHFlexGrid1.rows - 1)
                If stateNo = "" Then
                    stateNo = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(recno, 3)
                Else
                    stateNo = stateNo & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(recno, 3)
                End If
                reccount2 = reccount2 + 1
            Next
        End If
        ' From here on the method uses only constring and the values it has collected; it does not
        ' use the connection again.
        SK_FrmCusparty.Close()
        cn.Close()

        ' Each run pushes one entry onto the display stack. Slot 0 holds the caption string, slot
        ' 1 the form, and slots 2 to 7 the connection string, both date formats and the state
        ' list.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "State Wise Age Wise Outstanding" & "|" & "PMS|" & 5
        DispRecord(DispStack, 1) = myForm
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = Startdate
        DispRecord(DispStack, 4) = EndDateText
        DispRecord(DispStack, 5) = CStr(ReportFromDate)
        DispRecord(DispStack, 6) = CStr(EndDate)
        DispRecord(DispStack, 7) = stateNo

        ' Builds the report output from the final date range and the comma-separated state list.
        Call AgeOutState_g29042019(myForm, constring, Startdate, EndDateText, ReportFromDate, EndDate, stateNo, LoginOperator, RptMenuPath, RptLegend)

        ' retval11 is a shared collection that is cleared and refilled on each successful run. Key
        ' "1" carries the new stack depth and key "2" carries the record array.
        Call retval11.Clear()
        Call retval11.Add("1", DispStack)
        Call retval11.Add("2", DispRecord)
        Return retval11

' Every cancel happens before the connection is closed at the normal exit, so it is closed here
' instead.
CancelLoop:    'Code to handle the escape out way
        cn.Close()

        ' retval is never assigned in this method, so a cancelled run returns Nothing.
        Return retval

    End Function


End Class
