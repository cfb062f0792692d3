' Prepares and runs the account master hierarchy report. It clears the form's grid, settles the
' report date range, pushes a display-stack entry, and then calls PartyHierarchy to fill the form.
' Dates come from the caller, from the company table's yearfrom/yearto when unset, or from a date
' dialog that can cancel the run. The updated stack counter and record array are returned together
' in retval11.
Imports ADODB
Imports Microsoft.VisualBasic.Compatibility.VB6
Imports Microsoft.VisualBasic.ControlChars

Partial Public Class ReportEssReport2Net

    Function PartyHierarchy_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any runtime error is skipped and execution continues with the next line, so a failed
        ' open or query does not stop the report.
        On Error Resume Next
        Dim errno As clsPmsErrorLog = New clsPmsErrorLog()

        Dim l_connection As Connection = New Connection
        l_connection.Open(constring)

        ' Empties the grid and its columns before the report fills it again.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""

        myform.Text = ""

        ' Shared module fields hold the range, and the date dialog and the later steps read them
        ' from there.
        Module1.ReportFromDate = cddt1
        Module1.EndDate = cddt2

        Dim l_yearfrom As Date

        Dim cdt1str As String
        Dim cdt2str As String

        '<codep>
        If UseReportDateUniv = False Then
            Dim rs11 As Recordset = New Recordset
            Dim sql11 As String
            sql11 = "SELECT yearfrom, yearto,prefix From company"


            rs11.Open(sql11, l_connection, CursorTypeEnum.adOpenStatic)

            ' A Date equal to bare midnight, the value an unassigned Date holds, counts as
            ' missing, so the company's financial year is used instead.
            If Not IsDate(Module1.ReportFromDate) Or Module1.ReportFromDate = "12:00:00 AM" Or (Not IsDate(Module1.EndDate) Or Module1.EndDate = "12:00:00 AM") Then
                Module1.ReportFromDate = CType(rs11.Fields("yearfrom").Value, Date) 'get date range from company
                Module1.ReportFromDate.AddDays(-1)
                Module1.EndDate = CType(rs11.Fields("yearto").Value, Date)
                Module1.ReportFromDate.AddDays(1)
                l_yearfrom = CType(rs11.Fields("yearfrom").Value, Date)
                Module1.ReportFromDate.AddDays(-1)


            Else
                Module1.ReportFromDate = cddt1
                Module1.EndDate = cddt2
            End If
            rs11.Close()
            ' A dialog result of 5 cancels the run: the connection is closed and the function
            ' returns without a result.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                l_connection.Close()
                Exit Function
            End If
        Else
            If Not IsDate(Module1.ReportFromDate) Or Module1.ReportFromDate = "12:00:00 AM" Or (Not IsDate(Module1.EndDate) Or Module1.EndDate = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    l_connection.Close()
                    Exit Function
                End If
            End If
        End If

        ' The escaped slashes keep a literal "/" as the separator whatever the locale.
        cdt1str = Format(Module1.ReportFromDate, "MM\/dd\/yyyy")
        cdt2str = Format(Module1.EndDate, "MM\/dd\/yyyy")

        cddt1 = Module1.ReportFromDate
        cddt2 = Module1.EndDate

        ' Pushes one display-stack row: the title tagged "|PMS|3", the form, the connection
        ' string, and both dates as text.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Account Master Hierarchy Listing" & "|PMS|" & 3
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(Module1.ReportFromDate)
        DispRecord(DispStack, 4) = CStr(Module1.EndDate)

        '</codep>

        PartyHierarchy(myform, constring, LoginOperator, RptMenuPath, RptLegend, CStr(letterformat))


        ' DispStack and DispRecord arrive ByVal, so the caller gets their new values back under
        ' keys "1" and "2".
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        l_connection.Close()
        PartyHierarchy_Main = retval11
        Exit Function
    End Function
End Class
