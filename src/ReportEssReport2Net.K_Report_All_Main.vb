' Runs the bank clearing-date report: it settles the report date range, lets the user pick invoice
' types and one clearing-date mode in the shared selection form, records those choices as a new
' entry on the caller's display stack, then hands everything to K_Report_All to fill the grid. The
' range comes from the arguments or, when they are unset, from the company year, and
' Sk_CallDateDialog can still cancel the run. The new stack entry and counter are passed back
' together in retval11.
Imports ADODB

Partial Public Class ReportEssReport2Net
    Public Function K_Report_All_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped and execution carries on, so a failed query or missing
        ' grid cell does not stop the report; results must be checked rather than exceptions
        ' expected.
        On Error Resume Next
        Dim i As Long
        Dim ff As Long
        Dim xrow As Long
        Dim cnt As Long
        Dim sqlstr As String
        Dim stepH As Long
        Dim stepV As Long
        Dim stepR As Long
        Dim adcn As Double
        Dim Y, M, D, myday As Integer
        Dim FYStartDt2, FYEndDt2 As Date
        Dim ittotalFound As Boolean

        Dim Invoice_Type_list As String
        Dim Invoice_Type As Object
        Dim sindex As Integer
        Dim RetSindex As Integer
        Dim RetInvoice_Type_name As String
        Dim rk As Long

        Dim AllInvoice As Boolean
        Dim RetAllInvoice As Object

        Dim by_clear_transaction As Boolean

        Dim by_clear_transaction_1 As Object

        Dim mychk As Boolean

        Dim selectto As String
        Dim selectnotto As String
        Dim Cleardatein As String
        Dim CleardateTitle As String

        Dim retaryc As Object
        Dim DisptypeSIndex As Object
        Dim DispRetInvoice_Type_name As Object

        Dim retaryd As Object
        Dim DispVNO As Object

        Dim Tday As Date
        Dim Fday As Date

        Dim DispFday As Object
        Dim DispTday As Object

        Dim retInvoice_Type_list As Object

        Dim DispInvoice_Type_list As Object

        Dim DispByClearTransaction As Object
        Dim DispByClearTransaction2 As Object

        Dim retArySindexByClearTransaction2 As Object
        Dim RetSindexByClearTransaction2 As Object

        Dim TransClearDate As Object

        Dim retalf As Object
        Dim atf As Integer
        Dim rssub As Object
        Dim inti As Integer

        Dim strValueSindexByClearTransaction2 As String

        Dim DispAccNo As String

        Dim eflg As Object

        Dim objErrtrack As clsPmsErrorLog
        objErrtrack = New clsPmsErrorLog

        Dim DbTest As ADODB.Connection
        DbTest = New ADODB.Connection
        DbTest.Open(constring)

        ' Clears the target form's grid and captions before the new report is drawn into it.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_Cols(0)
        myform.label3.Text = ""
        myform.Text = ""

        Dim rs As New Recordset
        rs = Nothing
        rs = New Recordset
        rs.Open("select * from party", DbTest, CursorTypeEnum.adOpenStatic)

        ReportFromDate = cddt1
        EndDate = cddt2
        If UseReportDateUniv = False Then
            Dim rscompd As New Recordset
            sqlstr = "SELECT yearfrom, yearto,prefix From company"
            rscompd.Open(sqlstr, DbTest, CursorTypeEnum.adOpenStatic)

            ' Comparing with "12:00:00 AM" catches an unset Date, because that string converts to
            ' the Date default value; in that case the company's yearfrom and yearto become the
            ' range.
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or (IsDate(EndDate) = False Or EndDate = "12:00:00 AM") Then

                ReportFromDate = CDate(rscompd("yearfrom").Value)
                ReportFromDate.AddDays(-1)
                EndDate = CDate(rscompd("yearto").Value)
                ReportFromDate.AddDays(1)
                FYStartDt2 = CDate(rscompd("yearfrom").Value)
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            rscompd.Close()
            ' A return value of 5 from the date dialog cancels the run: the connection is closed
            ' and Nothing is returned instead of retval11.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                DbTest.Close()
                Return Nothing
            End If
        Else
            ' In this branch the date dialog is shown only when a date is unset; valid argument
            ' dates go straight through.
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or (IsDate(EndDate) = False Or EndDate = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    DbTest.Close()
                    Return Nothing
                End If
            End If
        End If
        Dim fromDate As String
        Dim toDate As String

        ' The escaped slashes keep "/" as a literal separator, giving month/day/year whatever the
        ' culture's date separator is.
        fromDate = Format(ReportFromDate, "MM\/dd\/yyyy")
        toDate = Format(EndDate, "MM\/dd\/yyyy")

        Dim ari As String
        cddt1 = ReportFromDate
        cddt2 = EndDate
        If IsDate(ReportFromDate) = False Then
            Exit Function
        End If
        If IsDate(EndDate) = False Then
            Exit Function
        End If

        ' The |SL| strings are option lists for the selection form's two grids: invoice types for
        ' the first, clearing-date modes for the second, with CleardateTitle as its heading.
        sqlstr = "|SL|Money Receipt,Voucher,Journal"
        Cleardatein = "|SL|Transaction Having Clearing Date,Transaction Not Having Clearing Date,Clearing Date In Range,To Be Deposit/Withdrow Date"
        DispAccNo = "1"
        selectto = "3000"
        selectnotto = "SELECT TYPE"
        CleardateTitle = "Select Invoice Type Transacted Clearing Date"
        Sk_LoadCusparty(sqlstr, 1, selectnotto, selectto, DispAccNo, 1, DbTest, 0, "", "", Cleardatein, 1, selectnotto, selectto, DispAccNo, 2, DbTest, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, CleardateTitle, "", "", False)
        ' A ticked reject box means the user cancelled the selection, so the report stops here.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            DbTest.Close()
            Exit Function
        End If

        If SK_FrmCusparty.MSHFlexGrid1.Rows = -1 Then
            Exit Function
        End If
        ' Collects the row numbers whose column 1 holds 1, starting after the header row; with
        ' rows 1 and 3 ticked ari becomes "1,3,".
        For inti = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1 Step 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(inti, 1) = 1 Then
                ari = ari & inti & ","
            End If
        Next
        ' No ticked row means every invoice type: with 3 data rows ari becomes "1,2,3,".
        If ari = "" Then
            For inti = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1 Step 1
                ari = ari & inti & ","
            Next
        End If
        ' Drops the trailing comma; retalf then holds the row numbers as strings, for example "1"
        ' and "3".
        ari = Mid(ari, 1, Len(ari) - 1)
        retalf = Split(ari, ",")
        ' Only one clearing-date mode is kept: if several rows are ticked the last one wins, and
        ' if none is ticked atf stays 0 so rssub is read from row 0.
        For inti = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1 Step 1
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(inti, 1) = 1 Then
                atf = inti
            End If

        Next
        rssub = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(atf, 2)

        ' Pushes a new entry; slot 0 holds the report title and slots 1 to 10 hold the form,
        ' connection string, dates and selections exactly as they are passed to K_Report_All.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "OTHER REPORT-BANK(CLEAR DATE/TRANS. DATE)|PMS|3"
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(ReportFromDate)
        DispRecord(DispStack, 4) = CStr(EndDate)
        DispRecord(DispStack, 5) = fromDate
        DispRecord(DispStack, 6) = toDate
        DispRecord(DispStack, 7) = ari
        DispRecord(DispStack, 8) = retalf
        DispRecord(DispStack, 9) = CStr(atf)
        DispRecord(DispStack, 10) = CStr(rssub)

        K_Report_All(myform, constring, ReportFromDate, EndDate, fromDate, toDate, ari, retalf, atf, rssub, LoginOperator)

        ' DispStack was passed ByVal, so the incremented counter reaches the caller only through
        ' retval11 under key "1", with the records under key "2".
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        DbTest.Close()
        Return retval11
    End Function
End Class
