' Builds a sales report for a user-chosen date range and selection. The connection is opened and
' the caller's grid is cleared. The date range is settled next, falling back to the company's year
' dates or a date dialog when needed. A selection form for SALE and TRANSFEROUT is then shown, and
' its first two checkbox rows become a stock flag. Finally the connection is closed and everything
' is passed to SK_SaleWithoutLrnoReport_g160318.
Partial Public Class ReportEssReport2Net
    Public Sub SK_SaleWithoutLrnoReport_Main_g160318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any runtime error is skipped and execution continues, so the IsDate checks below are the
        ' only guard against a failed date setup.
        On Error Resume Next

        Dim startdate, enddateText, startCurr, endCurr, rangeTitle
        Dim mycon As New ADODB.Connection

        Dim Sqlstr

        Dim stockflag

        mycon.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_Cols(0)
        Dim myform1 = myform

        ReportFromDate = cddt1
        EndDate = cddt2
        ' Without the universal date, an invalid or time-only date pair is replaced by the
        ' company's yearfrom and yearto, and the date dialog is shown in either case.
        If UseReportDateUniv = False Then      ' we don not care about universal date


            Dim rs As New ADODB.Recordset
            Sqlstr = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(Sqlstr, mycon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or (Not IsDate(EndDate) Or EndDate = "12:00:00 AM") Then
                ReportFromDate = (rs.Fields("yearfrom").Value)
                ReportFromDate.AddDays(-1)


                EndDate = rs.Fields("yearto").Value
                ReportFromDate.AddDays(1)


                YearFromDate = rs.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            rs.Close()
            Call Sk_CallDateDialog(constring, 0)
        Else
            ' With the universal date, the dialog appears only when either date is missing or
            ' holds only a time.
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or (Not IsDate(EndDate) Or EndDate = "12:00:00 AM") Then
                Call Sk_CallDateDialog(constring, 0)
            End If
        End If
        ' The escaped slashes keep "/" literal whatever the locale's date separator.
        startdate = Format(ReportFromDate, "MM\/dd\/yyyy")
        enddateText = Format(EndDate, "MM\/dd\/yyyy")
        cddt1 = ReportFromDate
        cddt2 = EndDate
        If Not IsDate(ReportFromDate) Then
            mycon.Close()
            Exit Sub
        End If
        If Not IsDate(EndDate) Then
            mycon.Close()
            Exit Sub
        End If

        Sqlstr = "|SL|SALE,TRANSFEROUT"
        startCurr = "1"
        endCurr = "3000"
        rangeTitle = "SELECT THE RANGE"
        Sk_LoadCusparty(Sqlstr, 1, rangeTitle, endCurr, startCurr, 1, mycon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' Ticking the reject box on the selection form ends the method without a report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            mycon.Close()
            Exit Sub
        Else
            If SK_FrmCusparty.MSHFlexGrid1.Rows = -1 Then
            Else
                ' For example, if rows 1 and 2 of column 1 are both 1 or both 0, the flag is 3; if
                ' only row 1 is 1, it is 1; if only row 2 is 1, it is 2.
                If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0) Then
                    stockflag = 3
                ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                    stockflag = 1
                ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                    stockflag = 2
                End If
                myform1 = Nothing
                ' A State of 1 means the connection is open; the callee gets only the connection
                ' string.
                If mycon.State = 1 Then
                    mycon.Close()
                End If


                Call SK_SaleWithoutLrnoReport_g160318(myform, constring, ReportFromDate, EndDate, CStr(startdate), CStr(enddateText), stockflag, LoginOperator)
            End If
        End If
    End Sub
End Class
