' Works out the date range for the datewise statistics report and passes it to
' SK_StatReportDatewise. The given dates go into the shared ReportFromDate and EndDate fields.
' When UseReportDateUniv is False, a missing date is replaced by the company year bounds, and
' Sk_CallDateDialog is then always called. Otherwise Sk_CallDateDialog is called only when a date
' is missing. Both dates are formatted as month/day/year strings, and the report runs only if both
' fields still hold dates.
Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class ReportEssReport2Net

    Public Sub SK_StatReportDatewise_main_g210318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement, such as a failed open or a missing company row, is passed over
        ' and the next line runs.
        On Error Resume Next
        Dim oo_main As Object
        Dim StartDt As Object
        Dim cdt1new As Object
        Dim cdt2new As Object

        '' OPEN CONNECTION AND DEFINE RECORDSET
        Dim db As New ADODB.Connection
        Dim rs_c As ADODB.Recordset

        oo_main = myform

        db.Open(constring)


        ''INITIALIZE FLEX GRID
        myform.mshflexgrid1.Rows = 0
        ' Together with the row reset, this leaves the grid empty before the report fills it.
        myform.mshflexgrid1.set_Cols(0)

        ReportFromDate = cddt1      ''26SEP08
        EndDate = cddt2

        ' call calendar to take input of "from" and "to" date from the user
        If UseReportDateUniv = False Then
            rs_c = New Recordset
            StartDt = "SELECT yearfrom, yearto,prefix From company"
            rs_c.Open(StartDt, db, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' A date counts as missing when it is not a date or equals the bare time 12:00:00 AM.
            If (IsDate(ReportFromDate) = False) Or (ReportFromDate = "12:00:00 AM") Or (IsDate(EndDate) = False) Or (EndDate = "12:00:00 AM") Then
                ReportFromDate = rs_c.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = rs_c.Fields("yearto").Value
                ReportFromDate.AddDays(1)

                YearFromDate = rs_c.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)


            Else        ''26SEP08
                ReportFromDate = cddt1        ''26SEP08
                EndDate = cddt2        ''26SEP08
            End If      ''26SEP08
            rs_c.Close()

            Call Sk_CallDateDialog(constring, 0)
        Else
            If (IsDate(ReportFromDate) = False) Or (ReportFromDate = "12:00:00 AM") Or (IsDate(EndDate) = False) Or (EndDate = "12:00:00 AM") Then
                Call Sk_CallDateDialog(constring, 0)

            End If
        End If

        ' The escaped slashes stay literal whatever the locale's date separator, so 5 March 2021
        ' becomes "03/05/2021".
        cdt1new = Format(ReportFromDate, "MM\/dd\/yyyy")
        cdt2new = Format(EndDate, "MM\/dd\/yyyy")

        cddt1 = ReportFromDate      ''26SEP08
        cddt2 = EndDate

        If IsDate(ReportFromDate) = False Then
            Exit Sub
        End If
        If IsDate(EndDate) = False Then
            Exit Sub
        End If

        ' The report is handed only the connection string, so this connection is closed first.
        If db.State = ADODB.ObjectStateEnum.adStateOpen Then db.Close()

        '' CALL WITH START AND END DATE FROM THE USERS

        Call SK_StatReportDatewise(myform, constring, ReportFromDate, EndDate, CStr(cdt1new), CStr(cdt2new), LoginOperator)

    End Sub

End Class
