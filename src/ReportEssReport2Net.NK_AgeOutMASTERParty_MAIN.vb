' Builds the age-outstanding master party-wise report by first settling a date range, then letting
' the user pick parties, then running the report. Dates come from the caller, from the company
' table's yearfrom/yearto, or from Sk_CallDateDialog, and are kept in the class-level
' ReportFromDate and EndDate. The chosen party values are joined into one comma-separated string.
' That string, together with the dates and form, is pushed onto the DispStack/DispRecord display
' stack before NK_AgeOutMASTERParty runs. The stack is handed back through retval11.
Partial Public Class ReportEssReport2Net
    Function NK_AgeOutMASTERParty_MAIN(ByVal myForm As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped and execution carries on, so later steps can run with
        ' whatever values were left in place.
        On Error Resume Next
        Dim I As Object
        Dim J As Object
        Dim pmserrdisp As New clsPmsErrorLog
        Dim Cn As New ADODB.Connection
        Cn.Open(constring)
        myForm.mshflexgrid1.rows = 0
        myForm.mshflexgrid1.cols = 0
        myForm.Label3.text = ""
        myForm.text = ""
        ReportFromDate = cddt1
        EndDate = cddt2
        Dim FromDateFromDB As Date
        If UseReportDateUniv = False Then
            Dim RsComp As New ADODB.Recordset
            Dim qrystr As String
            qrystr = "SELECT yearfrom, yearto,prefix From company"
            RsComp.open(qrystr, Cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' Comparing against "12:00:00 AM" catches a Date holding only the default midnight
            ' value, which is treated as no date given, so the company financial year is used
            ' instead.
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or Not IsDate(EndDate) Or EndDate = "12:00:00 AM" Then
                ReportFromDate = RsComp("yearfrom")
                ReportFromDate.AddDays(-1)
                EndDate = RsComp("yearto")
                ReportFromDate.AddDays(1)
                FromDateFromDB = RsComp("yearfrom")
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            RsComp.Close()
            ' Whichever date path is taken, a dialog result of 5 closes the connection and ends
            ' without a report.
            If Sk_CallDateDialog(constring, 0) = 5 Then Cn.Close() : Exit Function
        Else
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or Not IsDate(EndDate) Or EndDate = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then Cn.Close() : Exit Function
            End If
        End If
        Dim Ourstr2 As String
        Dim Ourstr1 As String
        Ourstr1 = Format(ReportFromDate, "MM\/dd\/yyyy")
        Ourstr2 = Format(EndDate, "MM\/dd\/yyyy")
        cddt1 = ReportFromDate
        cddt2 = EndDate
        If IsDate(ReportFromDate) = False Then Cn.Close() : Exit Function
        If IsDate(EndDate) = False Then Cn.Close() : Exit Function
        Dim cusstring As String
        Dim Ourstr As String
        Dim sparty2 As String
        Ourstr = "SELECT DISTINCT PARTY.PNAME, PARTY.PCODE, MLEDGER.SNO, PARTY.CITY FROM MLEDGER LEFT JOIN PARTY ON PARTY.PCODE=MLEDGER.PCODE ORDER BY PARTY.PNAME"

        cusstring = "Select Party Wise Report"
        ' Shows the party picker over every party that has ledger entries; its selections are read
        ' back from SK_FrmCusparty below.
        Call Sk_LoadCusparty(Ourstr, 0, "PARTY NAME,PARTY PCODE,SNO,CITY", "3000,2000", "1,1", 1, Cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, cusstring, "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            Cn.Close()
            Exit Function
        Else
            ' A grid of one row holds only the header, so there is nothing to report.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                Cn.Close()
                Exit Function

            End If
        End If

        Dim P As Integer
        P = 0
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            Cn.Close()
            Exit Function

        End If


        For J = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            ' A value of 1 in column 1 marks a ticked row; its column 4 value is appended, e.g.
            ' two ticked rows with A01 and B02 give "A01,B02".
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(J, 1) = 1 Then
                If sparty2 = "" Then
                    sparty2 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(J, 4)
                Else
                    sparty2 = sparty2 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(J, 4)
                End If
                I = I + 1
                P = P + 1
            End If

        Next
        ' When nothing was ticked, every row whose column 2 is non-empty is taken instead.
        If P = 0 Then
            For J = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(J, 2) <> "" Then
                    If sparty2 = "" Then
                        sparty2 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(J, 4)
                    Else
                        sparty2 = sparty2 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(J, 4)
                    End If
                End If
                I = I + 1
            Next
        End If
        SK_FrmCusparty.Close()

        If sparty2 = "" Then Cn.Close() : Exit Function

        DispStack = DispStack + 1
        ' Slot 0 packs the report title, "PMS" and 5 with "|" separators; slots 1–9 keep the
        ' arguments needed to rerun the report.
        DispRecord(DispStack, 0) = "AGE OUTSTANDING MASTER PARTY WISE" & "|" & "PMS" & "|" & 5
        DispRecord(DispStack, 1) = myForm
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = Ourstr1
        DispRecord(DispStack, 4) = Ourstr2
        DispRecord(DispStack, 5) = ReportFromDate
        DispRecord(DispStack, 6) = EndDate
        DispRecord(DispStack, 7) = sparty2
        ' After the loop J is one past its last value, i.e. the grid's row count, e.g. 5 for a
        ' header plus four parties.
        DispRecord(DispStack, 8) = CStr(J)
        DispRecord(DispStack, 9) = CStr(FromDateFromDB)
        If sparty2 = "" Then
            Cn.Close()
            Exit Function

        End If

        Call NK_AgeOutMASTERParty(myForm, constring, Ourstr1, Ourstr2, ReportFromDate, EndDate, sparty2, J, FromDateFromDB, LoginOperator, RptMenuPath, RptLegend)

        ' retval11 is reused, so it is cleared first; key "1" holds the stack height and "2" the
        ' record array.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        Cn.close()
        Return retval11
    End Function

End Class
