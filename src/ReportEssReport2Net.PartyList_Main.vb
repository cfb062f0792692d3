' Runs the party list report: it clears the form's grid and captions, settles the report date
' range, records the run on a display stack, and then hands off to PartyList. The dates come from
' the caller. When UseReportDateUniv is False and those dates are unset, they come from the
' company year range instead. The date dialog can end the run before anything is recorded. The new
' stack counter and record array go back through retval11, because both arguments are passed by
' value.
Option Strict Off
Option Explicit On

Partial Public Class ReportEssReport2Net

    Function PartyList_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next

        Dim o As New clsPmsErrorLog
        Dim mycn As New ADODB.Connection
        mycn.Open(constring)
        ' Zero rows and zero columns leave an empty grid for PartyList to fill.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.Text = ""

        Dim rptnum As String = 0
        Dim tempstring As String
        Dim startdate As String
        Dim reportenddate As String
        Dim yearfromdate As Date
        Dim counthot As Integer = 0

        ReportFromDate = cddt1
        EndDate = cddt2

        '******************* handle start and end dates
        '1. check for valid start date and use date/time
        '2. else, run dialog to get a valid start date
        If UseReportDateUniv = False Then
            tempstring = "SELECT yearfrom, yearto,prefix From company"
            Dim mycompany As New ADODB.Recordset
            mycompany.Open(tempstring, mycn, ADODB.CursorTypeEnum.adOpenStatic)
            ' A date that reads as "12:00:00 AM" counts as unset, so an empty range falls back to
            ' the company's yearfrom and yearto.
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or Not IsDate(EndDate) Or EndDate = "12:00:00 AM" Then
                ReportFromDate = mycompany.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = mycompany.Fields("yearto").Value
                ReportFromDate.AddDays(1)
                yearfromdate = mycompany.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            mycompany.Close()
            ' A dialog result of 5 closes the connection and returns without calling PartyList.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                mycn.Close()
                Exit Function
            End If
        Else
            ' On this path the dialog opens only when a passed date is unset.
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or Not IsDate(EndDate) Or EndDate = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    mycn.Close()
                    Exit Function
                End If
            End If
        End If

        ' The backslashes keep "/" literal, so the fifth of March always becomes "03/05/" before
        ' the year, whatever separator the locale uses.
        startdate = Format(ReportFromDate, "MM\/dd\/yyyy") 'MM/dd/yyyy
        reportenddate = Format(EndDate, "MM\/dd\/yyyy")
        cddt1 = ReportFromDate
        cddt2 = EndDate
        '******************* handle start and end dates
        DispStack = DispStack + 1
        ' Each run adds one row: the report tag, the form, the connection string, and the date
        ' range in two text forms.
        DispRecord(DispStack, 0) = "Account Group List|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = startdate
        DispRecord(DispStack, 4) = reportenddate
        DispRecord(DispStack, 5) = CStr(ReportFromDate)
        DispRecord(DispStack, 6) = CStr(EndDate)

        Call PartyList(myform, constring, startdate, reportenddate, ReportFromDate, EndDate, LoginOperator, RptMenuPath, RptLegend, letterformat)
        ' Clearing first lets keys "1" and "2" be added again on every call.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        mycn.Close()

        Return retval11

    End Function
End Class
