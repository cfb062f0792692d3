' Lets the user pick parties for a replacement-out register, then runs that report and records how
' to rerun it. It settles the report period first, from the passed dates, the company's financial
' year or a date dialog. Next it loads the parties of account type 1 or 2 into the SK_FrmCusparty
' picker and collects the chosen codes into a comma-separated string. It then adds an entry to the
' caller's DispRecord stack, calls ReplOutRegister and returns the stack position and array in
' retval11.
Imports ADODB
Imports System.Collections.Specialized

Partial Public Class ReportEssReport2Net

    Public Function ReplOutRegister_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Any runtime error from here on is skipped and execution moves to the next statement.
        On Error Resume Next

        Dim Erlog1 As New clsPmsErrorLog
        Dim cnx As New Connection
        cnx.Open(constring)

        ' Empties the caller's grid and captions before the report fills them.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""

        Dim SqlCommon As String, FromDt As String, ToDt As String, DtFrom As Date
        Dim pcode_str As String = ""

        Dim pcodeused As String = ""
        Dim fieldsused As String = ""
        Dim fieldwidthused As String = ""
        Dim cnti, cntb, cntg, cntPurchase As Integer
        cnti = 0
        cntb = 0
        cntg = 0
        cntPurchase = 0

        ' ReportFromDate and EndDate are class-level fields. Their values after the date step are
        ' what build FromDt, ToDt and the stack entry.
        ReportFromDate = cddt1
        EndDate = cddt2
        Dim Rs As Recordset
        If Not UseReportDateUniv Then
            Rs = New Recordset
            SqlCommon = "SELECT yearfrom, yearto,prefix From company"
            Rs.Open(SqlCommon, cnx, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' CDate("12:00:00 AM") has the same value as an unset Date, so a missing start or end
            ' date makes the company year bounds the period.
            If Not IsDate(ReportFromDate) Or ReportFromDate = CDate("12:00:00 AM") Or Not IsDate(EndDate) Or EndDate = CDate("12:00:00 AM") Then
                ReportFromDate = CDate(Rs.Fields("yearfrom").Value)
                ReportFromDate.AddDays(-1)
                EndDate = Rs.Fields("yearto").Value
                ReportFromDate.AddDays(1)
                DtFrom = Rs.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            Rs.Close()
            If Sk_CallDateDialog(constring, 0) = 5 Then cnx.Close() : Exit Function

        Else
            If Not IsDate(ReportFromDate) Or ReportFromDate = CDate("12:00:00 AM") Or Not IsDate(EndDate) Or EndDate = CDate("12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then cnx.Close() : Exit Function
            End If
        End If

        ' The escaped slash stays a literal "/" whatever the culture, so both dates always come
        ' out as MM/dd/yyyy.
        FromDt = Format(ReportFromDate, "MM\/dd\/yyyy")
        ToDt = Format(EndDate, "MM\/dd\/yyyy")

        cddt1 = ReportFromDate
        cddt2 = EndDate

        fieldsused = "5000,2000"
        fieldwidthused = "1,1"
        SqlCommon = "select party.PNAME,PARTY.PCODE from party where accounttype=1 or accounttype=2 ORDER BY PNAME"


        Dim fname = "PARTY NAME, PCODE"
        Dim mFormTitle As String


        mFormTitle = "Select Party Wise Report "
        Call Sk_LoadCusparty(SqlCommon, 0, fname, fieldsused, fieldwidthused, 1, cnx, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, mFormTitle, "", "", False)

        ' If the picker was rejected, control jumps to Label1 and the function returns Nothing
        ' without running the report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then SK_FrmCusparty.Close() : cnx.Close() : GoTo Label1

        Dim j
        cntg = 0
        ' A grid holding only its header row has no parties, so there is nothing to report.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then SK_FrmCusparty.Close() : cnx.Close() : Exit Function
        For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            ' Rows holding 1 in column 1 add their column 3 code. With codes A, B and C and only B
            ' marked, pcode_str is "B".
            If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 1)) = 1 Then
                If pcode_str = "" Then
                    pcode_str = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                Else
                    pcode_str = pcode_str & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                End If

                cnti = cnti + 1
                cntg = cntg + 1
            End If
        Next j

        ' If no row was marked, every party's code is taken, giving "A,B,C" in the example above.
        If cntg = 0 Then
            For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If pcode_str = "" Then
                    pcode_str = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                Else
                    pcode_str = pcode_str & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                End If

                cnti = cnti + 1
            Next j
        End If

        Call SK_FrmCusparty.Close()

        cnx.Close()

        ' The writes reach the caller's array because arrays are reference types. DispStack itself
        ' is a copy, so the new position is handed back through retval11.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Replace Out Report All|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = FromDt
        DispRecord(DispStack, 4) = ToDt
        DispRecord(DispStack, 5) = CStr(ReportFromDate)
        DispRecord(DispStack, 6) = CStr(EndDate)
        DispRecord(DispStack, 7) = pcode_str
        DispRecord(DispStack, 8) = CStr(cntPurchase)
        DispRecord(DispStack, 9) = CStr(DtFrom)

        ' Gets exactly the values stored in the stack entry, so a rerun from that entry gives the
        ' same report.
        Call ReplOutRegister(myform, constring, FromDt, ToDt, ReportFromDate, EndDate, pcode_str, cntPurchase, DtFrom, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
        ' retval11 is shared class state and is cleared so that keys "1" and "2" can be added
        ' again.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
' Reached only from the reject path. With no Return, the function yields Nothing.
Label1:
    End Function

End Class
