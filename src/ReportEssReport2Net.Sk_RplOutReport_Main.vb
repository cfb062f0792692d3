' Gathers the settings for a breakage and expiry replacement report and then runs it. It opens an
' ADODB connection and clears the host form. It settles the date range from the passed dates, the
' company year or a date dialog. Two Sk_LoadCusparty dialogs then pick the invoice type, party or
' HQtr mode and the codes. The codes are joined into a quoted list, the settings are pushed onto
' the DispStack/DispRecord stack, and Sk_RplOutReport builds the report; the stack is returned
' through retval11. Each cancel path closes the connection and exits with no return value.
Imports ADODB

Partial Public Class ReportEssReport2Net

    Public Function Sk_RplOutReport_Main(ByVal myform As Object, ByVal constring As String,
                                ByVal UseReportDateUniv As Object, ByVal cddt1 As Date,
                                ByVal cddt2 As Date, ByVal DispStack As Object,
                                ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0,
                                Optional pmsUseFastMode As Boolean = False) As Object

        ' With On Error Resume Next, a failing statement, such as a missing parameter row or form
        ' member, is skipped and the rest still runs with whatever values the variables already
        ' hold.
        On Error Resume Next
        Dim Pmserror As clsPmsErrorLog
        Pmserror = New clsPmsErrorLog
        Dim cn As ADODB.Connection
        cn = New ADODB.Connection
        cn.Open(constring)

        ' myform is late bound, so it must expose mshflexgrid1, Label3 and Text at run time; zero
        ' rows and columns wipe any earlier report from the grid.
        DirectCast(myform, Object).mshflexgrid1.rows = 0
        DirectCast(myform, Object).mshflexgrid1.set_cols(0)
        DirectCast(myform, Object).Label3.Text = ""
        DirectCast(myform, Object).Text = ""
        Dim strfromdate As String
        Dim strtodate As String
        Dim buyer As String
        Dim frmtitle As String

        Dim branch As String

        Dim bcode As String
        Dim bcode1 As String
        Dim dr1 As String
        Dim cnt4 As Integer

        Dim sk_rs As ADODB.Recordset
        sk_rs = New ADODB.Recordset
        Dim strQuery As String
        Dim billserieslen As String
        strQuery = "select * from parameter"
        sk_rs = Nothing
        sk_rs = New ADODB.Recordset
        ' Cursor type 3 opens a static recordset, and billseriessize is read from its first row.
        sk_rs.Open(strQuery, cn, 3)
        billserieslen = sk_rs("billseriessize").Value
        If Not IsNothing(sk_rs) Then
            If (sk_rs.State = ObjectStateEnum.adStateOpen) Then
                sk_rs.Close()
            End If
            sk_rs = Nothing
        End If

        ReportFromDate = cddt1
        EndDate = cddt2
        ' When UseReportDateUniv is False and either date is unset, the company's yearfrom and
        ' yearto take its place. A default Date turns into a time-only string, so comparing it to
        ' "12:00:00 AM" catches it.
        If UseReportDateUniv = False Then
            Dim rsyear As ADODB.Recordset
            rsyear = New ADODB.Recordset
            strQuery = "SELECT yearfrom, yearto,prefix From company"
            rsyear.Open(strQuery, cn, 3)
            If (Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM") Or (Not IsDate(EndDate) Or EndDate = "12:00:00 AM") Then
                ReportFromDate = rsyear.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = rsyear.Fields("yearto").Value
                ReportFromDate.AddDays(1)
                strfromdate = rsyear.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If

            rsyear.Close()
            ' A return of 5 from the date dialog ends the report here, and the connection is
            ' closed first.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            If (Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM") Or (Not IsDate(EndDate) Or EndDate = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If

        ' The escaped slash stays a literal slash under any culture, and month and day are padded
        ' to two digits.
        strfromdate = Format(ReportFromDate, "MM\/dd\/yyyy")
        strtodate = Format(EndDate, "MM\/dd\/yyyy")

        ' cddt1 and cddt2 are ByVal, so these assignments do not reach the caller.
        cddt1 = ReportFromDate
        cddt2 = EndDate

        ' These option texts fill the first dialog: invoice types in its first grid and the Party
        ' or HQtr choice in its second.
        buyer = "|SL|Distribution, TransferOut"
        branch = "|SL|Party, HQtr"
        Dim accttype As String
        Dim accstype As String
        Dim dispstr As String
        Dim itemstrname As String
        frmtitle = "Select type"
        accstype = "2000"
        dispstr = "1"

        Dim cusname As String

        cusname = "Select Invoice Type Party, HQtr Wise"

        Call Sk_LoadCusparty(buyer, 1, frmtitle, accstype, dispstr, 1, cn, 0, "", "", branch, 1, frmtitle, accstype, dispstr, 2, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, cusname, "", "", False)

        ' A ticked reject box means the dialog was cancelled.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_FrmCusparty.Close()
            cn.Close()
            Exit Function
        End If
        Dim seldisb As Integer
        Dim selbra As Integer
        Dim seldisp As String
        ' And binds tighter than Or. Both rows ticked, or neither, gives 3; only row 1 gives 1;
        ' only row 2 gives 2.
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Or (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0) Then
            seldisb = 3
        Else
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                seldisb = 1
            Else
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                    seldisb = 2
                End If
            End If
        End If
        ' Row 1 of the second grid gives selbra 1 (party) and row 2 gives 2 (HQtr). If neither is
        ' ticked, selbra stays 0.
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
            selbra = 1
        Else
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
                selbra = 2
            End If
        End If

        If selbra = 1 Then
            buyer = "SELECT party.pname, party.pcode FROM party WHERE party.accounttype=1 ORDER BY pname"
            frmtitle = "SELECT PARTY NAME, PCODE"
        Else
            If selbra = 2 Then
                buyer = "SELECT district.districtname,district.districtno FROM district ORDER BY districtname"
                frmtitle = "SELECT HQtr NAME, HQtr NO"

            End If
        End If

        dispstr = "1,1"
        accstype = "3000,1000"
        seldisp = "1"
        accttype = "2000"
        itemstrname = "SELECT SALE TYPE"

        branch = "|SL|SALE RATE, NET RATE"
        ' Clearing both grids keeps the first dialog's ticks out of the second dialog's results.
        SK_FrmCusparty.MSHFlexGrid2.Clear()
        SK_FrmCusparty.MSHFlexGrid1.Clear()

        cusname = "Select HQtr Invoice Wise Report "
        Sk_LoadCusparty(buyer, 0, frmtitle, accstype, dispstr, 1, cn, 0, "", "", branch, 1, itemstrname, accttype, seldisp, 2, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, cusname, "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_FrmCusparty.Close()
            cn.Close()
            Exit Function
        End If

        ' Ticked rows add their column 2 code to bcode as a quoted, comma separated list, with
        ' each quote doubled for SQL. Codes A1 and O'K give 'A1','O''K'.
        Dim totitem As Integer = 0
        Dim cnt3 As Integer
        cnt3 = SK_FrmCusparty.MSHFlexGrid1.Rows
        ' A single row is only the header, so there is nothing to report.
        If cnt3 = 1 Then SK_FrmCusparty.Close() : cn.Close() : Exit Function
        Dim sno1 As Integer
        For sno1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If (CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(sno1, 1)) = 1) Then
                If bcode = "" Then
                    bcode = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(sno1, 2), "'", "''") & "'"
                Else
                    bcode = bcode & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(sno1, 2), "'", "''") & "'"
                End If
                cnt4 += 1
                totitem = totitem + 1
            End If


        Next sno1
        ' If no row is ticked, every listed code is taken, so an empty selection means all
        ' entries.
        If totitem = 0 Then
            For sno1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If bcode = "" Then
                    bcode = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(sno1, 2), "'", "''") & "'"
                Else
                    bcode = bcode & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(sno1, 2), "'", "''") & "'"
                End If
                cnt4 += 1

            Next
        End If
        bcode1 = bcode

        Dim cartage_option As Integer
        ' cartage_option comes from the SALE RATE (1) and NET RATE (2) rows of the second dialog.
        ' It stays 0 if neither row is ticked.
        If CDbl(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1)) = 1 Then
            cartage_option = 1
        Else
            If CDbl(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1)) = 1 Then
                cartage_option = 2
            End If
        End If

        SK_FrmCusparty.Close()
        If bcode = "" Then
            cn.Close()
            Exit Function
        End If

        ' Each run pushes one entry onto the display stack. DispRecord must be a two-dimensional
        ' array with at least 12 columns. Slot 0 holds the title, slots 1 to 4 the form,
        ' connection string and formatted dates, slots 5 to 7 ReportFromDate, and slots 8 to 11
        ' the codes and selections.
        DispStack = DispStack + 1
        dr1 = "BREAKAGE-EXPIRY RPL BREAKAGE |PMS|" & 5
        DispRecord(DispStack, 0) = dr1
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = strfromdate
        DispRecord(DispStack, 4) = strtodate
        DispRecord(DispStack, 5) = CStr(ReportFromDate)
        DispRecord(DispStack, 6) = CStr(ReportFromDate)
        DispRecord(DispStack, 7) = CStr(ReportFromDate)
        DispRecord(DispStack, 8) = bcode1
        DispRecord(DispStack, 9) = CStr(seldisb)
        DispRecord(DispStack, 10) = CStr(selbra)
        DispRecord(DispStack, 11) = CStr(cartage_option)


        ' The report builder receives the settled dates, the code list and the three selection
        ' numbers.
        Sk_RplOutReport(myform, constring, strfromdate, strtodate, ReportFromDate, EndDate, bcode1, seldisb, selbra, cartage_option, LoginOperator, RptMenuPath, RptLegend, letterformat, pmsUseFastMode)


        ' DispStack is passed ByVal, so the raised count and the record reach the caller only
        ' through retval11, under keys "1" and "2".
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        cn.Close()

        Return retval11
    End Function

    Public Function Sk_RplOutReport_Fast_Main(ByVal myform As Object, ByVal constring As String,
                               ByVal UseReportDateUniv As Object, ByVal cddt1 As Date,
                               ByVal cddt2 As Date, ByVal DispStack As Object,
                               ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' Forwards every argument unchanged and turns pmsUseFastMode on.
        Return Sk_RplOutReport_Main(myform, constring, UseReportDateUniv, cddt1, cddt2, DispStack, DispRecord, LoginOperator, RptMenuPath, RptLegend, letterformat, True)
    End Function

End Class
