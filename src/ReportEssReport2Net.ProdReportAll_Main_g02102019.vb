' Asks the user, through a selection dialog, which grouping of the product report to run, and
' turns the first ticked row into a numeric choice. It then pushes an entry onto the display stack
' and runs the report. The connection is opened for the dialog and closed on both the cancel path
' and the normal path. The updated stack depth and record array are handed back through retval11.
Imports ADODB
Imports ParkSqlApilib

Partial Public Class ReportEssReport2Net

    Function ProdReportAll_Main_g02102019(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' With this in force, any runtime error moves on to the next statement, so a failed open
        ' or grid read does not stop the function.
        On Error Resume Next
        Dim cn As New Connection
        cn.Open(constring)
        ' The caller's grid and captions are emptied before the dialog appears, so a cancel leaves
        ' them blank.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.Text = ""
        Dim cuscode As String
        Dim comboeArr As String = "|SL|All,Rack Wise,Group Wise,Company Wise,Potential Wise"

        Dim CHK = "1"
        Dim WIDTH = "2000"
        Dim WHERESQL = "SELECT:"

        Dim NEWCUSPARTY As String = "Select Invoice Wise Report"
        Call Sk_LoadCusparty(comboeArr, 1, WHERESQL, WIDTH, CHK, 2, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, NEWCUSPARTY, "", "", False)

        Dim SLBINBROKERCLIENTNOFLAG As Integer

        ' Cancelling returns Nothing without touching the display stack.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_FrmCusparty.Close()
            cn.Close()
            Exit Function
        Else
            ' Rows are tested from the top, and the first cell equal to 1 wins; if none is, the
            ' flag keeps its default of 0.
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                SLBINBROKERCLIENTNOFLAG = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                SLBINBROKERCLIENTNOFLAG = 2
            ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(3, 1) = 1 Then
                SLBINBROKERCLIENTNOFLAG = 3
            ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(4, 1) = 1 Then
                SLBINBROKERCLIENTNOFLAG = 4
            ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(5, 1) = 1 Then
                SLBINBROKERCLIENTNOFLAG = 5
            End If

            SK_FrmCusparty.Close()
        End If

        ' The new entry stores the title, form, connection string, codes, dates and flag in slots
        ' 0 to 7, with the dates and flag as strings.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "List Of The All Product|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = cuscode
        DispRecord(DispStack, 4) = cuscode
        DispRecord(DispStack, 5) = CStr(ReportFromDate)
        DispRecord(DispStack, 6) = CStr(EndDate)
        DispRecord(DispStack, 7) = CStr(SLBINBROKERCLIENTNOFLAG)

        Call ProdReportAll_g02102019(myform, constring, cuscode, cuscode, ReportFromDate, EndDate, SLBINBROKERCLIENTNOFLAG, LoginOperator, RptMenuPath, RptLegend, letterformat)


        ' Key "1" holds the new stack depth and key "2" holds the record array.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        cn.Close()
        Return retval11


    End Function

End Class
