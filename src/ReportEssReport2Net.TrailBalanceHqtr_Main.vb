' Runs the headquarters-wise trial balance report. It first settles the report date range, then
' shows a selection dialog for headquarters and a Dr/Cr type. The checked headquarters are written
' to the temp table and also joined into a comma-separated list. When at least one row is checked,
' the function pushes the run's parameters onto the caller's display stack, calls TrailBalanceHqtr
' and returns the stack through retval11. ReportFromDate, EndDate and retval11 are shared with the
' rest of the class.
Imports System.Collections.Specialized

Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Returns retval11 with key "1" holding the new stack depth and key "2" holding the record
    ''' array. It does this only when the report runs; every other path returns the default Nothing.
    ''' </summary>
    Function TrailBalanceHqtr_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, _
    ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' Any statement that fails is skipped and execution carries on, so a failed open or query
        ' does not stop the flow.
        On Error Resume Next
        Dim ctr1

        Dim EOR_1 As New clsPmsErrorLog

        Dim con1 As New ADODB.Connection
        Call con1.Open(constring)

        'code added for HD51183 as on 31/3/2010
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_Cols(0)
        myform.Label3.Text = ""
        myform.text = ""


        Dim rs As New ADODB.Recordset
        Dim rs2 As New ADODB.Recordset

        ReportFromDate = cddt1
        EndDate = cddt2

        Dim dddt As Date
        Dim dt1, dt2 As String
        Dim nctr1, nctr2 As Integer
        Dim flag As Integer
        Dim dbadr As String
        Dim ssstring As String

        If UseReportDateUniv = False Then
            Dim rs11 As New ADODB.Recordset
            Dim ssql1 As String
            ssql1 = "SELECT yearfrom, yearto,prefix From company"
            Call rs11.Open(ssql1, con1, 3, -1)
            ' A Date left unset compares equal to "12:00:00 AM", so a missing bound falls back to
            ' the company's yearfrom and yearto.
            If Not (IsDate(ReportFromDate)) Or ReportFromDate = "12:00:00 AM" Or Not (IsDate(EndDate)) Or EndDate = "12:00:00 AM" Then
                ReportFromDate = rs11("yearfrom")
                ReportFromDate.AddDays(-1)
                EndDate = rs11("yearto")
                ReportFromDate.AddDays(1)
                dddt = rs11("yearfrom")
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            rs11.Close()
            ' A result of 5 from the date dialog ends the run, and the connection is closed before
            ' leaving.
            If Sk_CallDateDialog(constring, 0) = 5 Then con1.Close() : Exit Function
        Else
            If Not (IsDate(ReportFromDate)) Or ReportFromDate = "12:00:00 AM" Or Not (IsDate(EndDate)) Or EndDate = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then con1.Close() : Exit Function
            End If
        End If

        ' The backslashes make the slashes literal, so the output is unaffected by the culture's
        ' date separator; day 5 of month 1 becomes "01/05/" followed by the four-digit year.
        dt1 = Format(ReportFromDate, "MM\/dd\/yyyy")
        dt2 = Format(EndDate, "MM\/dd\/yyyy")

        cddt1 = ReportFromDate
        cddt2 = EndDate

        If Not (IsDate(ReportFromDate)) Then
            Exit Function
        End If
        If Not (IsDate(EndDate)) Then
            Exit Function
        End If

        rs = Nothing
        rs = New ADODB.Recordset
        ' The temp table is emptied first, so it holds only this run's headquarters.
        Call rs.Open("delete * from temp", con1, 2, -1)

        Dim sbstorenetgrid As String
        Dim sglloc As String
        Dim didlen As String
        Dim scustselected As String

        'code added for HD51183 as on 31/3/2010
        scustselected = ""


        sglloc = "select districtname as [HQtr Name],districtno as [HQtr No] from district order by districtname"
        didlen = "2500"
        sbstorenetgrid = "Select HQtr Wise Report"
        ' The dialog lists the headquarters from the district table, plus a second list with the
        ' options All, Only Dr and Only Cr.
        Call Sk_LoadCusparty(sglloc, 0, dbadr, didlen, ssstring, 1, con1, 0, "", "", "|SL| All,Only Dr,Only Cr", 1, "Select Type", "3000", "1", 2, con1, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, sbstorenetgrid, "", "", False)

        ' When cbCheckReject is ticked, nothing further runs and control drops to the final
        ' connection close.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
        Else

            ' A single row is only the header, so there are no headquarters to choose from.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                con1.Close()
                Exit Function
            End If

            flag = 0
            ' Column 1 holds 1 for a checked row and column 3 supplies the value that is joined;
            ' checked rows holding 12 and 7 give "12,7".
            For ctr1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1

                If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ctr1, 1)) = 1 Then

                    If scustselected = "" Then
                        'code added for HD51183 as on 31/3/2010
                        scustselected = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ctr1, 3)
                    Else
                        'code added for HD51183 as on 31/3/2010
                        scustselected = scustselected & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ctr1, 3)
                    End If
                    flag = 1
                End If

            Next ctr1

            ' When no row is checked, every row's column 3 is joined instead.
            If flag = 0 Then
                For ctr1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If scustselected = "" Then
                        scustselected = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ctr1, 3)
                    Else
                        scustselected = scustselected & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ctr1, 3)
                    End If
                Next ctr1
            End If

            'code added for HD51183 as on 31/3/2010
            nctr1 = 0
            nctr2 = 0
            ' Column 2 of each checked row goes into temp, with single quotes doubled so the SQL
            ' literal stays intact; nctr1 counts these inserts.
            For ctr1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ctr1, 1) = 1 Then
                    rs2 = Nothing
                    rs2 = New ADODB.Recordset
                    Call rs2.Open("insert into temp (dstring ) values( '" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(ctr1, 2), "'", "''") & "' )", con1, 3, -1)
                    nctr1 = nctr1 + 1
                    nctr2 = nctr2 + 1
                Else
                End If
            Next ctr1

            Dim dtypeflg As Integer = 0
            ' The first checked row of the type grid wins: row 1 gives 0, row 2 gives 1, and
            ' anything else gives 2.
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
                dtypeflg = 0
            ElseIf SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
                dtypeflg = 1
            Else
                dtypeflg = 2
            End If

            rs2 = Nothing
            rs2 = New ADODB.Recordset
            Call rs2.Open("select * from temp", con1, 3, -1)
            If Not IsNothing(rs2) Then
                If rs2.State = ADODB.ObjectStateEnum.adStateOpen Then rs2.Close()
                rs2 = Nothing
            End If
            ' With no checked rows the report does not run, even though scustselected already
            ' lists all rows.
            If nctr1 = 0 Then
                MsgBox("Pls Select HQtr...!!! ")
            Else
                SK_FrmCusparty.Close()
                ' The new stack slot keeps everything needed to rerun the report: slot 0 holds the
                ' title with "|PMS|" and 3, and slots 1 to 8 hold the inputs.
                DispStack = DispStack + 1
                DispRecord(DispStack, 0) = "ACCOUNT SPECIAL PARTY SUMMARY (HQtr)" & "|PMS|" & 3
                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = CStr(ReportFromDate)
                DispRecord(DispStack, 4) = CStr(EndDate)
                DispRecord(DispStack, 5) = dt1
                DispRecord(DispStack, 6) = dt2
                DispRecord(DispStack, 7) = scustselected
                DispRecord(DispStack, 8) = CStr(dtypeflg)
                Call TrailBalanceHqtr(myform, constring, ReportFromDate, EndDate, dt1, dt2, scustselected, dtypeflg, LoginOperator)
                ' retval11 is cleared first, so it carries only this call's stack depth and
                ' records.
                retval11.Clear()
                retval11.Add("1", DispStack)
                retval11.Add("2", DispRecord)
                Call con1.Close()
                Return retval11
            End If
        End If
        ' Paths that did not return still close the connection here.
        If con1.State = ADODB.ObjectStateEnum.adStateOpen Then con1.Close()

    End Function

End Class
