' Prepares the date range for the "REPLACE IN / OUT REGISTER SUMMARY" report, records its
' parameters on a display stack, then calls RG_RplInOutRegister_Summarysub to build it. Dates come
' from cddt1 and cddt2 when both are set. Otherwise, when UseReportDateUniv is False, they come
' from the company year bounds, and the date dialog may cancel. The function uses the shared
' ReportFromDate, EndDate, YearFromDate and retval11.
Option Strict Off
Option Explicit On

Imports ADODB
Imports Microsoft.VisualBasic.Compatibility
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Specialized
Imports System.Windows.Forms

Partial Public Class ReportEssReport2Net

    Function RG_RplInOutRegister_Summary(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, _
                                          ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object(,), ByVal LoginOperator As String)

        '31.7.09
        'MATRIX 1036  Print/View button

        On Error Resume Next
        Dim extraText1, extraText2, extraLevel
        Dim clsErrLog As New clsPmsErrorLog
        Dim cn22 As New ADODB.Connection
        Dim RecSource$
        cn22.Open(constring)

        ' Empties the grid, both rows and columns, before the report fills it again.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_Cols(0)    '24.6.10

        myform.Label3.Text = ""
        myform.text = ""
        ReportFromDate = cddt1
        EndDate = cddt2
        If UseReportDateUniv = False Then
            Dim cn00 As New ADODB.Recordset
            RecSource = "SELECT yearfrom, yearto,prefix From company"
            cn00.Open(RecSource, cn22, ADODB.CursorTypeEnum.adOpenStatic, -1)

            '22.09.09
            If IsDate(ReportFromDate) = False Or ReportFromDate = CDate("12:00:00 AM") Or IsDate(EndDate) = False Or EndDate = CDate("12:00:00 AM") Then

                ' A date equal to bare midnight counts as unset, so both dates are taken from the
                ' first company row.
                ReportFromDate = cn00("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = cn00("yearto").Value
                ReportFromDate.AddDays(1)
                YearFromDate = cn00("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else  '29.10.2013
                ReportFromDate = cddt1
                EndDate = cddt2

            End If  '29.10.2013

            cn00.Close()

            ' A dialog result of 5 closes the connection and leaves without recording anything, so
            ' the function returns Nothing.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then cn22.Close() : Exit Function
        Else

            If IsDate(ReportFromDate) = False Or ReportFromDate = CDate("12:00:00 AM") Or IsDate(EndDate) = False Or EndDate = CDate("12:00:00 AM") Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then cn22.Close() : Exit Function
            End If
        End If

        Dim cd1, cd2 As String

        ' The escaped slashes keep "/" whatever the locale: 5 March 2010 becomes "03/05/2010".
        cd1 = Format$(ReportFromDate, "MM\/dd\/yyyy")
        cd2 = Format$(EndDate, "MM\/dd\/yyyy")

        '==============================added on 29.10.2013======================    
        cddt1 = ReportFromDate
        cddt2 = EndDate


        If cn22.State = 1 Then cn22.Close()
        ' DispStack is passed ByVal, so the new index reaches the caller only through retval11.
        ' Slots 0 to 6 hold the title, form, connection string, raw dates and formatted dates.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "REPLACE IN / OUT REGISTER SUMMARY" + "|" + "PMS" + "|" + CStr(3)
        DispRecord(DispStack, 1) = myform

        DispRecord(DispStack, 2) = CStr(constring)

        DispRecord(DispStack, 3) = CStr(ReportFromDate)
        DispRecord(DispStack, 4) = CStr(EndDate)

        DispRecord(DispStack, 5) = cd1
        DispRecord(DispStack, 6) = cd2
        Call RG_RplInOutRegister_Summarysub(myform, constring, ReportFromDate, EndDate, cd1, cd2, LoginOperator, extraText1, extraText2, extraLevel)

        ' Key "1" returns the new stack index and key "2" returns the filled array.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        Return retval11
    End Function

End Class
