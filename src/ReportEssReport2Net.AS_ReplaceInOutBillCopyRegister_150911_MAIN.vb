' Runs a replacement bill-copy register for a date range and a chosen set of parties. The range
' comes from the caller, the company year bounds or a date dialog. Parties with replace-in or
' replace-out entries in that range are loaded into a selection form. The ticked party codes,
' in/out choice and checkbox flag are then recorded in the next DispRecord slot and passed to
' AS_ReplaceInOutBillCopyRegister_150911. The DispStack count and the record array are returned
' through retval11.
Imports VB = Microsoft.VisualBasic
Imports System.Drawing.Printing
Imports NorneNor.ModDefaultPrinter

Partial Public Class ReportEssReport2Net

#Region " ES_AS_REPLACEIN OUT BILL COPY "

    Function AS_ReplaceInOutBillCopyRegister_150911_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' With On Error Resume Next, any failing statement is skipped, so later steps can run on
        ' unset values.
        On Error Resume Next
        Dim RS As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        Dim rs_company As New ADODB.Recordset
        cn.Open(constring)
        myform.mshflexgrid1.rows = 0 'To clear flex
        myform.mshflexgrid1.set_Cols(0) 'Clear all columns data 
        On Error Resume Next
        Dim FpyCode As String
        Dim FpyType As Integer
        Dim h_select As Boolean
        Dim sql, SqlAll, sql1, SqlAll1, DispMsg, DispPayDt, dispInvDt, DispFpyName, DispFpyCode, DispRejStatus, DispStdate, DispLdate, DispInvtype As String
        Dim DispFpytype, DispRefType, DispRate_value_div, DispState_value_div, DispCountry_value_div, DispOpr_value_div, DispPytype As Integer
        Dim DispProduct As Integer
        Dim MyForm1 As Object = myform
        Dim RefType As String

        ReportFromDate = cddt1 'dayDatePicker with no time so that if there any record then it should shows exact entry
        EndDate = cddt2

        If UseReportDateUniv = False Then
            Dim rs_year As New ADODB.Recordset
            sql = "SELECT yearfrom, yearto,prefix From company"
            rs_year.Open(sql, cn, ADODB.CursorTypeEnum.adOpenStatic)
            ' If either date is invalid or is a bare midnight value, the company year bounds
            ' replace both ends of the range. Otherwise the passed dates are kept.
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or Not IsDate(EndDate) Or EndDate = "12:00:00 AM" Then
                ReportFromDate = rs_year!yearfrom
                ReportFromDate.AddDays(-1)
                EndDate = rs_year!yearto
                ReportFromDate.AddDays(1)
                YearFromDate = rs_year!yearfrom
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            rs_year.Close()

            ' A return of 5 from the date dialog ends the function with the connection closed and
            ' nothing returned.
            If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
        Else


            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or Not IsDate(EndDate) Or EndDate = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
            End If
        End If
        ' The backslash before each slash keeps it literal whatever the locale, so 3 January 2015
        ' becomes "01/03/2015".
        DispStdate = Format(ReportFromDate, "MM\/dd\/yyyy")
        DispLdate = Format(EndDate, "MM\/dd\/yyyy")
        ' cddt1 and cddt2 are ByVal, so these assignments change only the local copies.
        cddt1 = ReportFromDate
        cddt2 = EndDate
        If Not IsDate(ReportFromDate) Then Exit Function
        If Not IsDate(EndDate) Then Exit Function


        Dim replacein1 As String
        ' The # delimiters mark date literals for the database, and between includes both end
        ' dates.
        replacein1 = "SELECT  party.pname, party.pcode FROM replacein LEFT JOIN party ON replacein.pcode = party.pcode where replacein.creditdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "#"
        Dim replaceout1 As String
        replaceout1 = "SELECT  party.pname, party.pcode FROM replaceout LEFT JOIN party ON replaceout.pcode = party.pcode  where replaceout.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "#"

        Dim replace1 As String
        ' Union All may list a party twice. The Select distinct below keeps one row per name and
        ' code pair and sorts by name.
        replace1 = replacein1 & " Union All " & replaceout1

        Dim replace2 As String
        replace2 = "Select distinct pname,pcode from (" & replace1 & ") order by pname"


        ' Shows the party picker with a second list of two options, REPLACE IN and REPLACE OUT.
        Call Sk_LoadCusparty(replace2, 0, "PARTY NAME,CODE", "3600", "0", 1, cn, 1, "", "Group By Party", "REPLACE IN,REPLACE OUT", 1, "", "3600", "0", 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)


        ' When this box is ticked, control jumps to Lineprint, which closes the form and
        ' connection and returns without running the report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            GoTo Lineprint
        End If

        If SK_FrmCusparty.MSHFlexGrid1.Rows = -1 Then cn.Close() : Exit Function

        Dim i As Object
        Dim fpyc1 As Integer
        Dim h_pytype As Integer
        Dim H_fpy As String
        h_pytype = 3
        h_select = False
        Dim s2 As Integer = 0
        ' Row 0 is skipped. A 1 in column 1 marks a ticked row, and column 3 supplies its code, so
        ' ticked codes A1 and B2 give "A1,B2".
        For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                If H_fpy = "" Then
                    H_fpy = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                Else
                    H_fpy = H_fpy & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                End If
                s2 = 1
            End If
        Next
        ' With nothing ticked, every listed party's code is used instead.
        If s2 = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1

                If H_fpy = "" Then
                    H_fpy = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                Else
                    H_fpy = H_fpy & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                End If
            Next
        End If
        ' Both options ticked give 3, only the first gives 1, and only the second gives 2. Neither
        ' ticked leaves the default of 3 set earlier.
        If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
            h_pytype = 3
        ElseIf SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 0 Then
            h_pytype = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
            h_pytype = 2
        End If
        If SK_FrmCusparty.Check1.Checked = True Then
            h_select = True
        End If
        ' An empty code list means the picker had no parties, so the function exits.
        If H_fpy = "" Then SK_FrmCusparty.Close() : cn.Close() : Exit Function

        SK_FrmCusparty.Close()

        MyForm1 = Nothing
        ' The report call gets the connection string rather than this connection, so the
        ' connection is closed first.
        If cn.State = 1 Then cn.Close()
        ' The next stack slot stores the menu label and every argument passed to the report call.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "REPLACEMENT REPORTS->BILL COPY|PMS|" & 3
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(ReportFromDate)
        DispRecord(DispStack, 4) = CStr(EndDate)
        DispRecord(DispStack, 5) = DispStdate
        DispRecord(DispStack, 6) = DispLdate
        DispRecord(DispStack, 7) = H_fpy
        DispRecord(DispStack, 8) = CStr(h_pytype)
        DispRecord(DispStack, 9) = CStr(h_select)

        AS_ReplaceInOutBillCopyRegister_150911(myform, constring, ReportFromDate, EndDate, DispStdate, DispLdate, H_fpy, h_pytype, h_select, LoginOperator)

        ' Key "1" holds the new stack count, and key "2" holds the record array.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
' Reached only through the reject checkbox. The function returns nothing.
Lineprint:
        SK_FrmCusparty.Close()
        If cn.State = ADODB.ObjectStateEnum.adStateOpen Then cn.Close()
        Exit Function
    End Function
#End Region
End Class
