' Opens the shortage/surplus register by settling a date range, saving the report's parameters on
' a display stack the caller passes in, and then handing off to Sk_ShortageSurplusBillwise. The
' dates come from the caller. When UseReportDateUniv is False and the given dates are unset, they
' come from the company table's yearfrom and yearto instead. A date dialog can cancel the run.
' ReportFromDate, EndDate and retval11 are shared state outside this method.
Option Strict Off
Option Explicit On
Imports ADODB
Imports VB = Microsoft.VisualBasic
Partial Public Class ReportEssReport2Net
    Function Sk_ShortageSurplusBillwise_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim t As New clsPmsErrorLog
        Dim conn As New ADODB.Connection, rs As ADODB.Recordset
        conn.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_Cols(0)
        myform.Label3.Text = ""
        myform.text = ""

        ReportFromDate = cddt1
        EndDate = cddt2
        Dim SDate As String, EDate As String
        If UseReportDateUniv = False Then
            Dim sql As String
            sql = "SELECT yearfrom, yearto,prefix From company"
            rs = New ADODB.Recordset
            rs.Open(sql, conn, ADODB.CursorTypeEnum.adOpenStatic)
            Dim dtyfrom As Date
            ' A date that equals "12:00:00 AM" is treated as not given, the same as a value that
            ' is not a date.
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                ReportFromDate = (rs.Fields("yearfrom").Value)
                ReportFromDate.AddDays(-1)
                EndDate = (rs.Fields("yearto").Value)
                ReportFromDate.AddDays(1)
                dtyfrom = (rs.Fields("yearfrom").Value)
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            rs.Close()
            ' A dialog result of 5 closes the connection and ends the run without building the
            ' report.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then conn.Close() : Exit Function
        Else
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then conn.Close() : Exit Function
            End If
        End If
        ' The escaped slashes keep a literal "/" whatever the locale, giving month/day/year text
        ' such as 04/05/yyyy.
        SDate = Format$(ReportFromDate, "MM\/dd\/yyyy")
        EDate = Format$(EndDate, "MM\/dd\/yyyy")

        cddt1 = ReportFromDate
        cddt2 = EndDate
        If Not IsDate(ReportFromDate) Then conn.Close() : Exit Function
        If Not IsDate(EndDate) Then conn.Close() : Exit Function

        ' The connection is only needed for the date lookup; the builder gets the connection
        ' string instead.
        If conn.State = 1 Then conn.Close()

        Const RptID As String = "SHORTAGE/SURPLUS REGISTER"
        Const RptLevel As Integer = 3
        ' DispStack is raised before writing, so slots 0 to 6 of the new row hold "ID|PMS|level",
        ' the form, the connection string, and the raw and formatted dates.
        DispStack += 1 : DispRecord(DispStack, 0) = RptID & "|PMS|" & CStr(RptLevel)
        DispRecord(DispStack, 1) = myform : DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(ReportFromDate) : DispRecord(DispStack, 4) = CStr(EndDate) : DispRecord(DispStack, 5) = SDate : DispRecord(DispStack, 6) = EDate
        Sk_ShortageSurplusBillwise(myform, constring, ReportFromDate, EndDate, SDate, EDate, LoginOperator)
        ' retval11 is cleared each call and keyed "1" for the stack depth and "2" for the record
        ' array.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
    End Function
End Class
