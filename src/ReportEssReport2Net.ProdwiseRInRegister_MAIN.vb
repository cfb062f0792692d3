' Collects a date range and a set of parties, then runs the party-wise register report and records
' its inputs on a display stack. The code opens an ADO connection and clears the form's grid. It
' takes dates from the company year or the date dialog, then shows a party picker of account types
' 1 and 2 and joins the chosen party codes into one comma list. It then closes the picker and
' connection, stores the inputs in DispRecord and calls ProdwiseRInRegister. It returns retval11,
' or Nothing when the run is cancelled.
Partial Public Class ReportEssReport2Net

    Public Function ProdwiseRInRegister_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, _
                                        ByVal cddt1 As Date, _
                                        ByVal cddt2 As Date, _
                                        ByVal DispStack As Object, _
                                        ByVal DispRecord As Object(,), _
                                        ByVal LoginOperator As String, _
                                        Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0) As Object

        ' Any later error is skipped, so a failed query or grid read leaves variables at their
        ' defaults instead of stopping the run.
        On Error Resume Next
        Dim FromDate As String
        Dim ToDate As String
        Dim u As Date
        Dim bcd As String
        Dim cde As String
        Dim ptyp As String
        Dim stype As String
        Dim reportname As String
        Dim frmflag As String
        Dim pr As Integer
        Dim pp As Integer
        Dim jh As Object

        Dim pmserr As New clsPmsErrorLog

        Dim cn As New ADODB.Connection
        cn.Open(constring)

        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        myform.label3.text = ""
        myform.text = ""

        ' ReportFromDate and EndDate are class-level fields holding the range; the branches below
        ' may replace them.
        ReportFromDate = cddt1
        EndDate = cddt2


        If Not UseReportDateUniv Then 'Company date is used
            Dim Rs_deno1 As ADODB.Recordset
            Dim denosalestring As String

            Rs_deno1 = New ADODB.Recordset
            denosalestring = "SELECT yearfrom, yearto,prefix From company"

            Rs_deno1.Open(denosalestring, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            ' A date equal to midnight, the default Date value, counts as unset, so the range
            ' falls back to the company's yearfrom and yearto.
            If (Not IsDate(ReportFromDate)) Or (ReportFromDate = CDate("12:00:00 AM")) Or (Not IsDate(EndDate)) Or (EndDate = CDate("12:00:00 AM")) Then

                ReportFromDate = CDate(Rs_deno1.Fields("yearfrom").Value)
                ReportFromDate.AddDays(-1)
                EndDate = CDate(Rs_deno1.Fields("yearto").Value)
                ReportFromDate.AddDays(1)

                ' u keeps the company year start and is passed to the report; it stays at its
                ' default when dates were supplied or UseReportDateUniv is True.
                u = CDate(Rs_deno1.Fields("yearfrom").Value)
                ReportFromDate.AddDays(-1)

            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If

            Rs_deno1.Close()


            ' A dialog result of 5 closes the connection and returns Nothing without running the
            ' report.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function

            End If

        Else

            If (Not IsDate(ReportFromDate)) Or (ReportFromDate = CDate("12:00:00 AM")) Or (Not IsDate(EndDate)) Or (EndDate = CDate("12:00:00 AM")) Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If

        End If

        ' The escaped slashes keep a literal "/" separator whatever the locale's date separator
        ' is.
        FromDate = Format(ReportFromDate, "MM\/dd\/yyyy")
        ToDate = Format(EndDate, "MM\/dd\/yyyy")

        cddt1 = ReportFromDate
        cddt2 = EndDate

        bcd = "select party.PNAME,PARTY.PCODE from party where accounttype=1 or accounttype=2 ORDER BY PNAME"
        cde = "5000,2000"
        stype = "1,1"
        ptyp = "SELECT PARTY, PCODE"
        reportname = "Select Party Wise Report"

        Call Sk_LoadCusparty(bcd, 0, ptyp, cde, stype, 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, reportname, "", "", False)

        ' Ticking reject closes the picker and connection, and the function then returns Nothing.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_FrmCusparty.Close()
            cn.Close()
        Else

            Dim x As Integer

            x = 0

            ' A grid holding only its header row lists no parties, so nothing is run.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                SK_FrmCusparty.Close()
                cn.Close()
                Exit Function
            End If

            For jh = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1

                ' Column 1 is the tick flag and column 3 the party code; ticked codes are joined
                ' with commas, so A1 and B2 give "A1,B2". x records whether any row was ticked.
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(jh, 1) = 1 Then

                    If frmflag = "" Then

                        frmflag = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(jh, 3)
                    Else
                        frmflag = frmflag & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(jh, 3)
                    End If

                    pp = pp + 1
                    x = x + 1

                End If

            Next

            ' With nothing ticked, every listed party code is used, so an empty selection means
            ' all parties.
            If x = 0 Then

                For jh = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If frmflag = "" Then

                        frmflag = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(jh, 3)
                    Else
                        frmflag = frmflag & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(jh, 3)
                    End If

                    pp = pp + 1

                Next

            End If

            SK_FrmCusparty.Close()
            cn.Close()

            ' The inputs go into a new row of DispRecord: title tag, form, connection string,
            ' formatted and raw dates, party list, pr and u. pr is never assigned here, so it is
            ' 0.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "HQtr/Party Wise Sale Report" & "|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = FromDate
            DispRecord(DispStack, 4) = ToDate
            DispRecord(DispStack, 5) = CStr(ReportFromDate)
            DispRecord(DispStack, 6) = CStr(EndDate)
            DispRecord(DispStack, 7) = frmflag
            DispRecord(DispStack, 8) = CStr(pr)
            DispRecord(DispStack, 9) = CStr(u)

            Call Me.ProdwiseRInRegister(myform, constring, FromDate, ToDate, ReportFromDate, EndDate, frmflag, pr, u, LoginOperator, RptMenuPath, RptLegend, LetterFormat)

            ' retval11 is refilled under keys "1" and "2" so the caller gets back the incremented
            ' stack index and the record array.
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            Return retval11

        End If

    End Function

End Class
