' Builds an EMI listing on the form's flex grid. It opens the database, settles the report date
' range, logs the run, loads EMI rows created in that range into the grid, and reformats two
' columns. The dates come from the caller, from the company table's yearfrom and yearto, or from
' the date dialog, and are held in the class-level ReportFromDate and EndDate. A progress bar is
' shown before loading and polled on each grid row. Cancelling it closes the connection and ends
' the function early.
Partial Public Class ReportEssReport2Net

    Public Function MR_EmiList(ByVal myform As Object, ByVal constring As String, _
    ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any runtime error is ignored and execution continues with the next statement, so a
        ' failing step does not stop the report.
        On Error Resume Next


        Dim errLog As New clsPmsErrorLog
        Dim cndb As New ADODB.Connection
        Dim cmd As String
        Dim rs As ADODB.Recordset
        Dim sdt1 As String
        Dim sdt2 As String
        Dim i As Integer
        Dim j As Integer
        Dim Rcd As Object

        ''Open Microsoft Access Database Connection''
        cndb.Open(constring)

        ''clear flexgrid''
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.set_Cols(0)

        myform.Label3.Text = ""
        myform.Text = ""
        rs = New ADODB.Recordset
        ReportFromDate = cddt1
        EndDate = cddt2
        If UseReportDateUniv = False Then
            Dim cndt1 As Date
            Dim rscom As New ADODB.Recordset

            ''Current start Year & End Year Parameter''
            cmd = "SELECT yearfrom, yearto,prefix From company"
            rscom.Open(cmd, cndb, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
            ' A date counts as missing when it isn't a date or equals the unset Date value, which
            ' compares equal to midnight with no date part.
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                ReportFromDate = rscom.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = rscom.Fields("yearto").Value
                ReportFromDate.AddDays(1)
                cndt1 = rscom.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            rscom.Close()

            ' In this branch the dialog is always shown. A return value of 5 closes the connection
            ' and ends the report before anything is drawn.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cndb.Close()
                Exit Function
            End If
        Else
            ' With UseReportDateUniv set, the dialog appears only when either date is missing.
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cndb.Close()
                    Exit Function
                End If
            End If
        End If

        ''change Date Format to databases Format''
        sdt1 = Format(ReportFromDate, "MM\/dd\/yyyy")
        sdt2 = Format(EndDate, "MM\/dd\/yyyy")

        cddt1 = ReportFromDate
        cddt2 = EndDate


        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| EMI Listing Interest Calculation ||"
        myform.Label3.Text = "EMI Listing From : " & Format(ReportFromDate, "dd/MM/yy") & " To  " & Format(EndDate, "dd/MM/yy")
        ' Only the first 200 characters of the range label are logged.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        myform.Show()
        JK_ShowProgressbar("EMI Listing Report ", "Preparing...", myform)
        If JK_ReSetProgressbar("EMI Listing Report ", "Preparing...") = True Then JK_CloseProgressbar() : cndb.Close() : Exit Function






        ''Display Data Into flexGrid''
        I = 0

        myform.MSHFlexGrid1.Clear()
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(30)
        myform.mshflexgrid1.fixedrows = 1

        ' BETWEEN includes both end dates.
        cmd = "select emi.* from emi where createdate between # " & sdt1 & "# and # " & sdt2 & " #"

        rs = Nothing
        rs = New ADODB.Recordset
        rs.Open(cmd, cndb, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)


        Rcd = myform.MSHFlexGrid1.Rows
        ''Display Data Into flexGrid''
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        ' With records, the grid takes the recordset's field count and record count plus two rows
        ' before binding. With none, it keeps the 30 columns and 3 + 1 = 4 rows set above.
        If rs.RecordCount > 0 Then
            myform.MSHFlexGrid1.set_Cols(rs.Fields.Count)
            myform.MSHFlexGrid1.Rows = rs.RecordCount + 2
            myform.MSHFlexGrid1.Recordset = rs
        End If

        I = 0
        j = 0

        ' Every row, the fixed header included, is visited. Column 8 becomes an abbreviated month
        ' with a two-digit year, and column 9 gets a percent sign. A cell that isn't a date leaves
        ' column 8 as it was, because errors are resumed.
        While (I <= myform.MSHFlexGrid1.Rows - 1)
            ' Checking on each row lets a cancel stop formatting midway and still release the
            ' recordset and connection.
            If JK_ReSetProgressbar("EMI Listing Report ", "Preparing...") = True Then
                JK_CloseProgressbar()
                If rs.state = 1 Then rs.Close()
                cndb.Close()
                Exit Function
            End If
            j = 0

            ''MSHflexgrid ko loan ko column lai desired formate''
            myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(CDate(myform.MSHFlexGrid1.get_TextMatrix(I, 8)), "MMM yy"))
            myform.MSHFlexGrid1.set_TextMatrix(I, 9, myform.MSHFlexGrid1.get_TextMatrix(I, 9) & "%")

            I = I + 1
        End While
        ''..........................''
        If IsNothing(rs) = False Then
            If rs.state = 1 Then rs.Close()
            rs = Nothing
        End If

        Rcd = myform.MSHFlexGrid1.Rows

        ''Display Data Into flexGrid''
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1


        JK_CloseProgressbar()

        cndb.Close()

        rs = Nothing

        ' Forces a collection once the ADO objects have been released.
        GC.Collect()
    End Function

End Class
