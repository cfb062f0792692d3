' Gathers the date range and filter choices for a sale report by HQtr and product, saves them on a
' display stack, then runs the report. The connection is opened first. The date range comes either
' from the company year and the date dialog, or from the caller's dates, using the dialog only
' when those are unset. A selection form with several grids then supplies the invoice type, two
' code lists and an extra flag. The choices are stored in a new DispRecord slot, passed to
' SaleReportDistrictProduct_Original27032021, and returned with the stack through retval11.
Imports ADODB
Imports System.Math
Imports Microsoft.VisualBasic.Compatibility
Imports Microsoft.VisualBasic
Imports VB = Microsoft.VisualBasic


Partial Public Class ReportEssReport2Net

    Function SaleReportDistrictProduct_Main_Original27032021(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any runtime error moves on to the next statement, so a step that fails leaves its
        ' variables at their earlier values and the function carries on.
        On Error Resume Next
        Dim er As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        Dim ErrNumber As Long
        Dim ErrDescription As String
        cn.Open(constring)
        ' The caller's grid and captions are cleared before any dialog is shown.
        myform.mshflexgrid1.Rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.text = ""
        myform.text = ""
        Dim bselstr, h, ProdCodeLoop, FrDistrict, TServerDate, SequenceStr As String
        Dim reccount, I, J As Integer
        Dim DateVal As Date
        Dim SelPartystr As String
        Dim products As String
        Dim ShowAll As Integer
        Dim RS As ADODB.Recordset
        ''Fetch Range of Dates to be displayed in ReportDateDialog

        Dim sql As String
        Dim txtReportDate1, txtReportDate2 As String
        Dim dbfrdt, AsOnToDate As String
        Dim AsOnFromDate As Date
        products = ""
        h = ""
        ReportFromDate = cddt1
        EndDate = cddt2

        ' A Date left at its default compares equal to "12:00:00 AM", so an unset caller date
        ' falls back to the company yearfrom/yearto row.
        If UseReportDateUniv = False Then
            RS = New ADODB.Recordset
            sql = "SELECT yearfrom, yearto,prefix From company"
            RS.Open((sql), cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            If (Not (IsDate(ReportFromDate))) Or (ReportFromDate = "12:00:00 AM") Or (Not (IsDate(EndDate))) Or (EndDate = "12:00:00 AM") Then
                ReportFromDate = RS.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = RS.Fields("yearto").Value
                ReportFromDate.AddDays(1)
                AsOnFromDate = RS.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            RS.Close()
            ' In this branch the date dialog is always shown, and a return of 5 is handled as
            ' cancel, which closes the connection and exits.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            ''opens the date range only with the universal date dialogue
            If (Not (IsDate(ReportFromDate))) Or (ReportFromDate = "12:00:00 AM") Or (Not (IsDate(EndDate))) Or (EndDate = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then  ''invoke the date dialog	
                    ''cancel button was pressed. Simply Exit Function							
                    cn.Close()
                    Exit Function
                End If									    ''end of if  block just following date dialog					
            End If
        End If
        ''end if for both buttons of UseReportDateUniv = false and not false
        txtReportDate1 = Format(ReportFromDate, "MM\/dd\/yyyy")
        ' The escaped slashes keep "/" as the separator in any locale, so 27 March 2021 becomes
        ' 03/27/2021.
        txtReportDate2 = Format(EndDate, "MM\/dd\/yyyy")
        cddt1 = ReportFromDate
        cddt2 = EndDate

        Dim fridgeinclude As Boolean
        fridgeinclude = False




        Dim dist, Group As String
        Dim Message As String

        ' The pipe-separated text supplies the two choices shown in the first grid, SALE and
        ' TRANSFEROUT.
        Dim SelDistrictSql As String = "|SL|SALE, TRANSFEROUT"
        Dim Districtsql As String = "select district.districtname,district.districtno from district order by districtname"
        Dim Groupsql As String = "select distinct Groupname from product  WHERE saleable=true order by groupname"
        Dim HdrReportHdrSql As String = "Select Invoice Type / HQtr / Group Wise"
        Sk_LoadCusparty(SelDistrictSql, 1, "SELECT TYPE", "2000", "1", 1, cn, 0, "", "", Districtsql, 0, "HQtr Name, HQtr NO", "3000,2000", "1,1", 1, cn, Groupsql, 0, "Group Name, Group Name", "3000", "1", 1, cn, "Show All Credit Note", 1, "Select", "3000", "1", 1, cn, "", 0, 0, 0, 0, 0, 0, 0, False, HdrReportHdrSql, "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked = True Then cn.Close() : Exit Function

        ' Rows 1 and 2 of the first grid are the two types. If both are ticked or neither is,
        ' ShowAll is 3. Row 1 alone gives 1 and row 2 alone gives 2.
        If ((SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1) And (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1)) Or ((SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0) And (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0)) Then
            ShowAll = 3

        ElseIf (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1) Then
            ShowAll = 1
        ElseIf (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1) Then
            ShowAll = 2
        End If

        ' A tick in the first row of the fourth grid turns on fridgeinclude.
        If SK_FrmCusparty.MSHFlexGrid4.TextMatrix(1, 1) = 1 Then
            fridgeinclude = True
        End If



        Dim k As Integer
        Dim index As Object
        Dim indexuse As Integer
        I = 0
        J = 0
        ' A grid with only its header row offers nothing to pick, so the report stops.
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then cn.Close() : Exit Function
        For index = 1 To (SK_FrmCusparty.MSHFlexGrid2.Rows - 1)
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(index, 1) = 1 Then
                If products = "" Then
                    products = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(index, 3)
                Else
                    products = products & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(index, 3)
                End If
                J = J + 1
                I = I + 1
            End If
        Next

        ' When no row is ticked, every row is used, so an empty selection means all.
        If I = 0 Then
            For index = 1 To (SK_FrmCusparty.MSHFlexGrid2.Rows - 1)
                If products = "" Then
                    products = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(index, 3)
                Else
                    products = products & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(index, 3)
                End If
                J = J + 1

            Next
        End If

        I = 0

        If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then cn.Close() : Exit Function
        ' Column 2 values are wrapped in single quotes for use as an SQL list. For example, rows X
        ' and Y give 'X','Y'.
        For index = 1 To (SK_FrmCusparty.MSHFlexGrid3.Rows - 1)
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(index, 1) = 1 Then
                If h = "" Then
                    h = "'" & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(index, 2) & "'"
                Else
                    h = h & ",'" & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(index, 2) & "'"
                End If
                J = J + 1
                I = I + 1
            End If
        Next

        If I = 0 Then
            For index = 1 To (SK_FrmCusparty.MSHFlexGrid3.Rows - 1)
                If h = "" Then
                    h = "'" & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(index, 2) & "'"
                Else
                    h = h & ",'" & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(index, 2) & "'"
                End If
                J = J + 1
            Next
        End If


        ' The form is closed only after all its grids have been read.
        SK_FrmCusparty.Close()
        If products = "" Then cn.Close() : Exit Function
        ' A new stack slot is pushed. Index 0 holds the title tagged "|PMS|5", and indexes 1 to 11
        ' hold the arguments needed to run the report again.
        DispStack = DispStack + 1

        DispRecord(DispStack, 0) = "Sale Report, HQrt Product Wise|PMS|" & 5

        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = txtReportDate1
        DispRecord(DispStack, 4) = txtReportDate2
        DispRecord(DispStack, 5) = CStr(ReportFromDate)
        DispRecord(DispStack, 6) = CStr(EndDate)
        DispRecord(DispStack, 7) = h
        DispRecord(DispStack, 8) = ShowAll
        DispRecord(DispStack, 9) = products
        DispRecord(DispStack, 10) = fridgeinclude
        DispRecord(DispStack, 11) = CStr(AsOnFromDate)




        If products = "" Then cn.Close() : Exit Function

        ' The report itself is built from the collected filters.
        SaleReportDistrictProduct_Original27032021(myform, constring, txtReportDate1, txtReportDate2, ReportFromDate, EndDate, h, ShowAll, products, fridgeinclude, AsOnFromDate, LoginOperator, RptMenuPath, RptLegend, letterformat)

        ' The shared retval11 collection is cleared and refilled so the caller gets the updated
        ' stack position under key "1" and the record array under key "2".
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        cn.Close()
        Return retval11

    End Function

End Class
