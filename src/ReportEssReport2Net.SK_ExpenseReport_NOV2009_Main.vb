' Runs a group-wise expense report: it settles the report period, lets the user pick group
' accounts, records the run on a display stack and hands off to SK_ExpenseReport_NOV2009. Dates
' pass through ReportFromDate and EndDate before being formatted as MM/dd/yyyy strings. The
' picker's grid must be read before SK_FrmCusparty is closed. The result is a collection with the
' new stack depth and record array, or Nothing when the run stops early.
Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Partial Public Class ReportEssReport2Net
    Function SK_ExpenseReport_NOV2009_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' Any runtime error, including a failed connection or query, moves on to the next
        ' statement instead of stopping the report.
        On Error Resume Next

        Dim myerr As New clsPmsErrorLog
        Dim cn_pms As New ADODB.Connection
        cn_pms.Open(constring)
        ' Clearing the grid and labels first leaves the form empty if the run is cancelled.
        myform.mshflexgrid1.rows = 0 : myform.mshflexgrid1.cols = 0
        myform.label3.text = ""
        myform.text = ""
        Dim tsql As String, DTFORM As String, DTTO As String, dummy12 As String
        Dim rs As New ADODB.Recordset
        Dim rs_comp As New ADODB.Recordset
        Dim d2 As Date

        Dim cform As Object
        cform = myform

        ReportFromDate = cddt1
        EndDate = cddt2

        ' Without the universal report date, missing dates fall back to the company's yearfrom and
        ' yearto, and the date dialog always appears; otherwise the dialog appears only when a
        ' date is missing.
        If UseReportDateUniv = False Then
            Dim RSyear As New ADODB.Recordset
            tsql = "SELECT yearfrom, yearto,prefix From company"
            RSyear.Open(tsql, cn_pms, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' A Date that was never set equals midnight, so it counts as missing here.
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or Not IsDate(EndDate) Or EndDate = "12:00:00 AM" Then
                ReportFromDate = RSyear.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = RSyear.Fields("yearto").Value
                ReportFromDate.AddDays(1)
                d2 = RSyear.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            RSyear.Close()
            ' DISPLAY DIALOGUE BOXES
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                cn_pms.Close()
                Return Nothing
            End If
        Else
            ' DISPLAY DIALOGUE BOXES
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or Not IsDate(EndDate) Or EndDate = "12:00:00 AM" Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    cn_pms.Close()
                    Return Nothing
                End If
            End If
        End If

        ' The backslash keeps the slash literal, so 3 Nov 2009 becomes 11/03/2009 whatever the
        ' regional separator.
        DTFORM = Format(ReportFromDate, "MM\/dd\/yyyy")
        DTTO = Format(EndDate, "MM\/dd\/yyyy")
        cddt1 = ReportFromDate : cddt2 = EndDate
        ' end display dialogue boxes

        If IsDate(ReportFromDate) = False Then
            Return Nothing
        End If

        If IsDate(EndDate) = False Then
            Return Nothing
        End If

        tsql = "Select groupname, groupaccno From groupaccount order By groupname"

        Dim sfld As String, fldw As String, tleft As String
        sfld = "Group Name" ' feilds to display
        fldw = "3000,1000" 'width of each feild 
        tleft = "1,1" 'values 1/0 if left alignment else right
        Dim head As String

        head = "Select Group Wise Report"
        ' additional param with count - valuefields -feilds to check supressing -selected field values
        Sk_ModCusparty.Sk_LoadCusparty(tsql, 0, sfld, fldw, tleft, 1, cn_pms, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, head, "", "", False)
        ' Rejecting the picker closes it and the connection, and the function ends without a
        ' return, giving Nothing.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_FrmCusparty.Close()
            cn_pms.Close()
          Else
            ' A grid with only its header row has no groups to report.
            If SK_FrmCusparty.MSHFlexGrid1.rows = 1 Then
                SK_FrmCusparty.Close()
                cn_pms.Close()
                Return Nothing
            End If
            Dim k As Integer
            k = 0

            Dim J As Object
            ' k becomes 5 as soon as any row's column 1 holds 1, and stays 0 otherwise.
            For J = 1 To SK_FrmCusparty.MSHFlexGrid1.rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(J, 1) = 1 Then
                    k = 5
                    Exit For
                End If
            Next J
            ' With nothing ticked (k = 0) every group is taken; column 2 values are quoted and
            ' joined, e.g. 'Food','Rent', and names containing an apostrophe are skipped so the
            ' quoting stays intact.
            For J = 1 To SK_FrmCusparty.MSHFlexGrid1.rows - 1
                If k = 0 Or SK_FrmCusparty.MSHFlexGrid1.TextMatrix(J, 1) = 1 Then
                    If InStr(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(J, 2), "'") = 0 Then
                        If dummy12 = "" Then
                            dummy12 = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(J, 2) & "'"
                        Else
                            dummy12 = dummy12 & "," & "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(J, 2) & "'"
                        End If
                    End If
                End If
            Next J
            SK_FrmCusparty.Close()

            ' DispStack is passed by value, so the new depth reaches the caller only through the
            ' returned collection, while writes into the DispRecord array are seen directly.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Expense Monthly Accounts Special|PMS|" & CStr(3)
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(ReportFromDate)
            DispRecord(DispStack, 4) = CStr(EndDate)
            DispRecord(DispStack, 5) = DTFORM
            DispRecord(DispStack, 6) = DTTO
            DispRecord(DispStack, 7) = CStr(k)
            DispRecord(DispStack, 8) = dummy12

            SK_ExpenseReport_NOV2009(myform, constring, ReportFromDate, EndDate, DTFORM, DTTO, k, dummy12, LoginOperator)
            cform = Nothing
            ' Clearing retval11 leaves only key "1" (stack depth) and key "2" (record array).
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            cn_pms.Close()
            Return retval11
        End If
    End Function
End Class
