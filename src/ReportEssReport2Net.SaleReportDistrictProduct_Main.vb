' Builds the HQtr and product-group sale report. It settles the report date range, then shows a
' selection form for invoice type, HQtrs, groups and a credit-note option. It turns those choices
' into filter strings, records them on a display stack and draws the report. The _Fast wrapper
' only suspends grid redraw around the main routine. The class fields ReportFromDate and EndDate
' hold the range used both for formatting and for the report call.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports VB6 = Microsoft.VisualBasic.Compatibility
Partial Public Class ReportEssReport2Net


    ''' <summary>
    ''' Turning redraw off stops the grid repainting as each cell is filled. Because of On Error
    ''' Resume Next, Redraw is set back to True even if the main routine fails.
    ''' </summary>
    Function SaleReportDistrictProduct_Main_Fast(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        On Error Resume Next
        myform.MSHFlexGrid1.Redraw = False
        SaleReportDistrictProduct_Main_Fast = SaleReportDistrictProduct_Main(myform, constring, UseReportDateUniv, cddt1, cddt2, DispStack, DispRecord, LoginOperator, RptMenuPath, RptLegend, letterformat)
        myform.MSHFlexGrid1.Redraw = True
    End Function

    Public Function SaleReportDistrictProduct_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' Any failing statement is skipped rather than stopping the report. Each early Exit
        ' Function leaves the return value as Nothing.
        On Error Resume Next
        Dim ErrObj As New clsPmsErrorLog
        Dim con As New ADODB.Connection
        con.Open(constring)
        ' The grid, label and caption are blanked before any prompt, so a cancelled run leaves an
        ' empty form.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""
        Dim j As Integer
        Dim ji As Integer
        Dim Namewhere As String = ""
        Dim filters As String = ""
        Dim lyrfrom As Date
        ReportFromDate = cddt1
        EndDate = cddt2
        ' When the universal report date is not used, the company's financial year supplies the
        ' default range.
        If UseReportDateUniv = False Then
            Dim rssy As Recordset = New Recordset
            Dim strsty As String
            strsty = "SELECT yearfrom, yearto,prefix From company"
            rssy.Open(strsty, con, 3, -1)
            ' Comparing against "12:00:00 AM" catches an unset Date: its default value is midnight
            ' of the minimum date, which equals that string once converted. Such a date is treated
            ' as missing, the same as an invalid one.
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or Not IsDate(EndDate) Or EndDate = "12:00:00 AM" Then
                ReportFromDate = rssy.Fields.Item("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = rssy.Fields.Item("yearto").Value
                ReportFromDate.AddDays(1)
                ' lyrfrom is set only on this path. Otherwise it keeps the default Date and is
                ' passed to the report that way.
                lyrfrom = rssy.Fields.Item("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            rssy.Close()
            ' A result of 5 from the date dialog ends the run without a report.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                con.Close()
                Exit Function
            End If
        Else
            ' With the universal date, the dialog appears only when the range is missing.
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or Not IsDate(EndDate) Or EndDate = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    con.Close()
                    Exit Function
                End If
            End If
        End If
        ' The escaped slash stays literal whatever the culture's date separator is, so both
        ' strings always read month/day/year.
        Dim strcdt1 As String = Format(ReportFromDate, "MM\/dd\/yyyy")
        Dim strcdt2 As String = Format(EndDate, "MM\/dd\/yyyy")
        cddt1 = ReportFromDate
        cddt2 = EndDate
        Dim ShowTotalAmountForDetailTicketFlag As Boolean = False
        Dim sstrTypeOfBill As String
        sstrTypeOfBill = "|SL|SALE, TRANSFEROUT"
        Dim CommandDist As String
        CommandDist = "select district.districtname,district.districtno from district order by districtname"
        Dim CommanGroup As String
        CommanGroup = "select distinct Groupname from product  WHERE saleable=true order by groupname"
        Dim Gtitle As String
        Gtitle = "Select Invoice Type / HQtr / Group Wise"
        ' Opens the selection form. It shows the bill types, the district query, the saleable
        ' product groups and a single "Show All Credit Note" row; the answers are read back from
        ' SK_FrmCusparty's four grids.
        Sk_LoadCusparty(sstrTypeOfBill, 1, "SELECT TYPE", "2000", "1", 1, con, 0, "", "", CommandDist, 0, "HQtr Name, HQtr NO", "3000,2000", "1,1", 1, con, CommanGroup, 0, "Group Name, Group Name", "3000", "1", 1, con, "Show All Credit Note", 1, "Select", "3000", "1", 1, con, "", 0, 0, 0, 0, 0, 0, 0, False, Gtitle, "", "", False)
        Dim iTypeOfBill As Integer
        Dim l
        ' The reject checkbox acts as cancel: the form and connection are closed and nothing is
        ' returned.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_FrmCusparty.Close()
            con.Close()
        Else
            With SK_FrmCusparty
                ' Invoice type: if rows 1 and 2 are both checked or both clear, the code uses 3;
                ' if only row 1 is checked, 1; if only row 2, 2.
                If (.MSHFlexGrid1.TextMatrix(1, 1) = 1 And .MSHFlexGrid1.TextMatrix(2, 1) = 1) Or (.MSHFlexGrid1.TextMatrix(1, 1) = 0 And .MSHFlexGrid1.TextMatrix(2, 1) = 0) Then
                    iTypeOfBill = 3

                Else
                    If .MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                        iTypeOfBill = 1
                    Else
                        If .MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                            iTypeOfBill = 2
                        End If
                    End If
                End If


                ' Row 1 of the fourth grid is the credit-note option, and it sets the flag passed
                ' to the report.
                If .MSHFlexGrid4.TextMatrix(1, 1) = 1 Then
                    ShowTotalAmountForDetailTicketFlag = True
                End If

                j = 0
                ji = 0
                ' A grid with one row holds only its header, so there is nothing to choose and the
                ' run ends.
                If .MSHFlexGrid2.Rows = 1 Then
                    SK_FrmCusparty.Close()
                    con.Close()
                    Exit Function
                End If
                ' Column 3 of each checked HQtr row is joined unquoted; for example, checked
                ' values A and B give "A,B".
                For l = 1 To .MSHFlexGrid2.Rows - 1
                    If .MSHFlexGrid2.TextMatrix(l, 1) = 1 Then
                        If Namewhere = "" Then
                            Namewhere = .MSHFlexGrid2.TextMatrix(l, 3)
                        Else
                            Namewhere = Namewhere & "," & .MSHFlexGrid2.TextMatrix(l, 3)
                        End If
                        ji = ji + 1
                        j = j + 1
                    End If
                Next
                ' If no HQtr was checked, every row is taken, so an empty selection means all
                ' HQtrs.
                If j = 0 Then
                    For l = 1 To .MSHFlexGrid2.Rows - 1
                        If Namewhere = "" Then
                            Namewhere = .MSHFlexGrid2.TextMatrix(l, 3)
                        Else
                            Namewhere = Namewhere & "," & .MSHFlexGrid2.TextMatrix(l, 3)
                        End If
                        ji = ji + 1
                    Next
                End If
                j = 0
                If .MSHFlexGrid3.Rows = 1 Then
                    SK_FrmCusparty.Close()
                    con.Close()
                    Exit Function
                End If

                ' Column 2 of each checked group is wrapped in single quotes; for example, X and Y
                ' give "'X','Y'". As with HQtrs, no check means all groups.
                For l = 1 To .MSHFlexGrid3.Rows - 1
                    If .MSHFlexGrid3.TextMatrix(l, 1) = 1 Then
                        If filters = "" Then
                            filters = "'" & .MSHFlexGrid3.TextMatrix(l, 2) & "'"
                        Else
                            filters = filters & ",'" & .MSHFlexGrid3.TextMatrix(l, 2) & "'"
                        End If
                        ji = ji + 1
                        j = j + 1
                    End If

                Next
                If j = 0 Then
                    For l = 1 To .MSHFlexGrid3.Rows - 1
                        If filters = "" Then
                            filters = "'" & .MSHFlexGrid3.TextMatrix(l, 2) & "'"
                        Else
                            filters = filters & ",'" & .MSHFlexGrid3.TextMatrix(l, 2) & "'"
                        End If
                        ji = ji + 1
                    Next
                End If
                .Close()
            End With
            ' An HQtr list that is still empty, for example from blank cells, ends the run without
            ' a report.
            If Namewhere = "" Then
                con.Close()
                Exit Function
            End If

            ' Pushes a stack entry. Column 0 holds the title, "PMS" and 5 joined by pipes; columns
            ' 1 to 11 hold the form, the connection string, both date forms and the filter values
            ' also passed to the report call below.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Sale Report, HQrt Product Wise" & "|" & "PMS" & "|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = strcdt1
            DispRecord(DispStack, 4) = strcdt2
            DispRecord(DispStack, 5) = CStr(ReportFromDate)
            DispRecord(DispStack, 6) = CStr(EndDate)
            DispRecord(DispStack, 7) = filters
            DispRecord(DispStack, 8) = iTypeOfBill
            DispRecord(DispStack, 9) = Namewhere
            DispRecord(DispStack, 10) = ShowTotalAmountForDetailTicketFlag
            DispRecord(DispStack, 11) = CStr(lyrfrom)
            If Namewhere = "" Then
                Exit Function
            End If

            ' Draws the report into myform using the filters just gathered.
            SaleReportDistrictProduct(myform, constring, strcdt1, strcdt2, ReportFromDate, EndDate, filters, iTypeOfBill, Namewhere, ShowTotalAmountForDetailTicketFlag, lyrfrom, LoginOperator, RptMenuPath, RptLegend, letterformat)
            ' Because DispStack is passed ByVal, the caller learns the new stack index only
            ' through retval11: the index goes under key "1" and the record array under key "2".
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            con.Close()
            SaleReportDistrictProduct_Main = retval11
        End If
    End Function

End Class
