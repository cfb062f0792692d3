' Builds a replacement-in/replacement-out register for a date range and a set of parties, then
' records the run on a display stack. It clears the form's grid and captions and settles the
' report dates. The dates come from the company year bounds or from the passed dates, with a date
' dialog that can cancel the run. A party picker then supplies codes: checked rows are joined with
' commas, or every listed row if none is checked. The dates and codes are stored at the next
' DispStack slot of DispRecord and passed to ReplInReplOutRegister, and retval11 returns the stack
' index and the record array.
Imports ADODB
Imports System.math
Imports ClsPmsErrorLog

Partial Public Class ReportEssReport2Net

    Public Function ReplInReplOutRegister_MAIN(ByVal myform As Object, ByVal constring As String, _
   ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, _
   ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' Any failing statement from here on, including the connection open, is skipped and
        ' execution continues with the next one.
        On Error Resume Next
        Dim myAdo As New clsPmsErrorLog
        Dim con As New ADODB.Connection
        con.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_Cols(0)
        myform.label3.text = ""

        myform.text = ""

        ' ReportFromDate and EndDate are class-level values seeded from the arguments so the
        ' checks below can test them.
        ReportFromDate = cddt1
        EndDate = cddt2

        Dim lu As ADODB.Recordset
        Dim c, Dt1, Dt2 As String

        Dim totcnt As Integer
        If UseReportDateUniv = False Then
            Dim years As Date

            lu = New ADODB.Recordset
            c = "SELECT yearfrom, yearto,prefix From company"
            lu.Open(c, con, 3)
            ' A non-date or a bare midnight time counts as unset, and the company table's yearfrom
            ' and yearto are used instead.
            If (Not IsDate(ReportFromDate)) Or ReportFromDate = "12:00:00 AM" Or (Not IsDate(EndDate)) Or EndDate = "12:00:00 AM" Then
                ReportFromDate = lu.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = lu.Fields("yearto").Value
                ReportFromDate.AddDays(1)
                years = lu.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            lu.Close()

            ' A dialog result of 5 ends the report after closing the connection.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                con.Close()
                Exit Function
            End If
        Else
            ' In this mode the dialog appears only when a date is unset.
            If (Not IsDate(ReportFromDate)) Or ReportFromDate = "12:00:00 AM" Or (Not IsDate(EndDate)) Or EndDate = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    con.Close()
                    Exit Function
                End If
            End If
        End If

        ' The escaped slashes stay literal, so day 5 of month 3 formats as "03/05/" plus the
        ' four-digit year.
        Dt1 = Format(ReportFromDate, "MM\/dd\/yyyy")
        Dt2 = Format(EndDate, "MM\/dd\/yyyy")

        cddt1 = ReportFromDate
        cddt2 = EndDate

        If Not IsDate(ReportFromDate) Then
            Exit Function
        End If
        If Not IsDate(EndDate) Then
            Exit Function
        End If
        ' Only parties with account type 1 or 2, ordered by name, are offered in the picker.
        c = "select pname,pcode  from party where accounttype= 1 or accounttype= 2 order by pname"
        Dim strhead, strheadCaption, ColwidthList, CheckList As String
        CheckList = "1"
        ColwidthList = "3000,1000"
        strhead = "PARTY NAME,PCODE"
        strheadCaption = "Select Party Wise Report"
        Sk_LoadCusparty(c, 0, strhead, ColwidthList, CheckList, 1, con, 0, "", "Select Party Wise Report", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, strheadCaption, "", "", False)
        Dim cnt As Integer
        Dim j
        Dim prtycodes As String

        ' Rejecting closes the picker and the connection, and the function returns nothing.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_FrmCusparty.Close()
            con.Close()
        Else
            If (SK_FrmCusparty.MSHFlexGrid1.Rows = -1) Then Exit Function

            cnt = 0
            ' One row means only the header is present, so there is nothing to choose.
            If (SK_FrmCusparty.MSHFlexGrid1.Rows = 1) Then SK_FrmCusparty.Close() : con.Close() : Exit Function

            ' Column 1 holds the check flag and column 3 the party code. Checked rows coded A and
            ' B give "A,B".
            For j = 1 To (SK_FrmCusparty.MSHFlexGrid1.Rows - 1)


                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 1) = 1 Then
                    If prtycodes = "" Then
                        prtycodes = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                    Else
                        prtycodes = prtycodes + "," + SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                    End If
                    totcnt = totcnt + 1
                    cnt = cnt + 1

                End If
            Next j

            ' With nothing checked, every row's code is used, joined by comma and space.
            If cnt = 0 Then
                For j = 1 To (SK_FrmCusparty.MSHFlexGrid1.Rows - 1)

                    If prtycodes = "" Then
                        prtycodes = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                    Else
                        prtycodes = prtycodes + ", " + SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                    End If
                    totcnt = totcnt + 1
                Next
            End If

            ' State 1 means the connection is open.
            If con.State = 1 Then con.Close()

            ' Slot layout: 0 menu label, 1 form, 2 connection string, 3–4 dates as text, 5–6
            ' formatted dates, 7 party codes.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "REPLACEMENT REPORTS->RPL IN-RPL OUT REGISTER|PMS|" & 3
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(ReportFromDate)
            DispRecord(DispStack, 4) = CStr(EndDate)
            DispRecord(DispStack, 5) = Dt1
            DispRecord(DispStack, 6) = Dt2
            DispRecord(DispStack, 7) = prtycodes
            Call ReplInReplOutRegister(myform, constring, ReportFromDate, EndDate, Dt1, Dt2, prtycodes, LoginOperator)
            ' retval11 is emptied so the keys "1" and "2" can be added without duplicating earlier
            ' ones.
            retval11.Clear()

            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            Return (retval11)
        End If
    End Function

End Class
