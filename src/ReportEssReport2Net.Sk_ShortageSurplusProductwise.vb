' Runs the product-wise shortage/surplus register: it settles the report dates from the arguments,
' the company year or a date dialog, pushes a record describing the report onto DispRecord, calls
' Sk_ShortageSurplusProductwisesub, and returns the stack depth and records through retval11.
Option Strict Off
Option Explicit On
Imports ADODB
Imports System.Data.SqlClient
Imports System.Data.DataSet
Imports VB = Microsoft.VisualBasic


Partial Public Class ReportEssReport2Net


#Region "Shortage / Surplus Register Product wise"

    Public Function Sk_ShortageSurplusProductwise(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing step, such as opening the connection or a query, is skipped silently and
        ' execution goes on to the next line.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim scon As New ADODB.Connection
        scon.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.text = ""
        Dim s1 As String
        Dim rs As New ADODB.Recordset
        Dim rs1 As New ADODB.Recordset

        ReportFromDate = cddt1
        EndDate = cddt2
        If UseReportDateUniv = False Then

            Dim rsddt As New ADODB.Recordset
            Dim wyearfrom As Date
            s1 = "SELECT yearfrom, yearto,prefix From company"
            rsddt.Open(s1, scon, ADODB.CursorTypeEnum.adOpenStatic)
            ' A date reading only "12:00:00 AM" counts as unset, so the company's yearfrom and
            ' yearto are used instead.
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or Not IsDate(EndDate) Or EndDate = "12:00:00 AM" Then

                ReportFromDate = rsddt.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = rsddt.Fields("yearto").Value
                ReportFromDate.AddDays(1)
                wyearfrom = rsddt.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            rsddt.Close()
            ' A dialog result of 5 cancels the report, closing the connection and returning
            ' Nothing.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                scon.Close()
                Exit Function
            End If
        Else
            ' Here the dialog appears only when a date is missing or midnight-only.
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or Not IsDate(EndDate) Or EndDate = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    scon.Close()
                    Exit Function
                End If
            End If
        End If 'usreportUniv
        Dim fd As String, td As String
        ' The escaped slashes keep "/" whatever the locale, so 5 April 2024 becomes "04/05/2024".
        fd = Format(ReportFromDate, "MM\/dd\/yyyy")
        td = Format(EndDate, "MM\/dd\/yyyy")
        cddt1 = ReportFromDate
        cddt2 = EndDate
        ' The index is raised before writing, so slot DispStack holds this report's title, form,
        ' connection string and dates in columns 0 to 6.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "SHORTAGE/SURPLUS REGISTER(PRODUCT WISE)|PMS|" & 3
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(ReportFromDate)
        DispRecord(DispStack, 4) = CStr(EndDate)
        DispRecord(DispStack, 5) = fd
        DispRecord(DispStack, 6) = td
        Sk_ShortageSurplusProductwisesub(myform, constring, ReportFromDate, EndDate, fd, td, LoginOperator, RptMenuPath, RptLegend, letterformat)

        ' Key "1" carries the new stack depth and key "2" the record array back to the caller.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        scon.Close()
        Return retval11

    End Function
#End Region

End Class
