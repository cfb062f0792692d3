' Runs a date-ranged statistical report on the given form, taking the period from the arguments,
' the company's year range or a date dialog, then letting SK_StatReportDatewise fill the form. The
' chosen period is pushed onto the caller's display stack, and the new stack depth and record
' array come back in retval11.
Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports System.Collections.Specialized
Partial Public Class ReportEssReport2Net

Public Function SK_StatReportDatewise_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
    '----------------------------------------------------------------------------
    'function: sk_statReportdate
    'purpose: It produce Statistical Reports as mention in report format and they have property that direct dates input
    '----------------------------------------------------------------------------
    On Error Resume Next
    Dim myerro As New clsPmsErrorLog
    Dim mycon As New ADODB.Connection

    mycon.Open(constring)

    myform.mshflexgrid1.rows = 0
    myform.mshflexgrid1.set_cols(0)
    myform.label3.text = ""
    myform.text = ""

    ReportFromDate = cddt1
    EndDate = cddt2
    Dim sSQL1 As String
    Dim fdt As String
    Dim tdt As String

    If UseReportDateUniv = False Then
        Dim yearfr As Date
        Dim sRs As New ADODB.Recordset
        sSQL1 = "SELECT yearfrom, yearto,prefix From company"
        sRs.Open(sSQL1, mycon, ADODB.CursorTypeEnum.adOpenStatic)
        ' A date equal to bare midnight counts as unset, so a blank pair falls back to the
        ' company's yearfrom to yearto range.
        If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or (Not IsDate(EndDate) Or EndDate = "12:00:00 AM") Then
            ReportFromDate = sRs.Fields("yearfrom").Value
            Call ReportFromDate.AddDays(-1)
            EndDate = sRs.Fields("yearto").Value
            Call ReportFromDate.AddDays(+1)
            yearfr = sRs.Fields("yearfrom").Value
            Call ReportFromDate.AddDays(-1)
        Else
            ReportFromDate = cddt1
            EndDate = cddt2
        End If
        sRs.Close()
        ' A dialog result of 5 ends the report: the connection is closed and the function returns
        ' Nothing.
        If Sk_CallDateDialog(constring, 0) = 5 Then mycon.Close() : Exit Function
    Else
        If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or (Not IsDate(EndDate) Or EndDate = "12:00:00 AM") Then
            If Sk_CallDateDialog(constring, 0) = 5 Then mycon.Close() : Exit Function
        End If
    End If
    ' The escaped slashes give a literal "/" whatever the locale, so 1 April 2023 becomes
    ' "04/01/2023".
    fdt = Format(ReportFromDate, "MM\/dd\/yyyy")
    tdt = Format(EndDate, "MM\/dd\/yyyy")
    cddt1 = ReportFromDate
    cddt2 = EndDate
    If Not IsDate(ReportFromDate) Then
        Exit Function
    End If
    If Not IsDate(EndDate) Then
        Exit Function
    End If

    ' DispStack is ByVal, so the caller sees the new depth only through the returned collection.
    DispStack = DispStack + 1
    DispRecord(DispStack, 0) = "Daily Check LIST" & "|"c & "PMS" & "|" & CStr(3)
    DispRecord(DispStack, 1) = myform
    DispRecord(DispStack, 2) = constring
    DispRecord(DispStack, 3) = CStr(ReportFromDate)
    DispRecord(DispStack, 4) = CStr(EndDate)
    DispRecord(DispStack, 5) = fdt
    DispRecord(DispStack, 6) = tdt


    Call SK_StatReportDatewise(myform, constring, ReportFromDate, EndDate, fdt, tdt, LoginOperator)
    ' retval11 is reused across calls, so it is cleared first. Key "1" then carries the depth and
    ' key "2" the records.
    retval11.Clear()
    retval11.Add("1", DispStack)
    retval11.Add("2", DispRecord)
    mycon.Close()
    Return retval11

End Function
End Class
