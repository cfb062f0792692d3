' Builds the input for a product-wise register report for a chosen set of parties and hands it to
' ProdwiseRInROutegister. It first settles the date range, then shows the party picker, then turns
' the picked rows into a comma-separated code list. Before running the report it pushes a record
' of its arguments onto DispRecord. It returns retval11 holding the new stack depth and the record
' array. Because On Error Resume Next is active, a failing statement does not stop the function.
Imports ADODB
Imports System.Collections.Specialized
Partial Public Class ReportEssReport2Net
    Function ProdwiseRInROutegister_MAIN(ByVal myform As Object, _
                                            ByVal constring As String, _
                                           ByVal UseReportDateUniv As Boolean, _
                                            ByVal cddt1 As Date, _
                                            ByVal cddt2 As Date, _
                                            ByVal DispStack As Integer, _
                                            ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)

        ' From here on, any statement that raises an error is skipped and the next one runs.
        On Error Resume Next
        Dim j As Object
        Dim aerr As New clsPmsErrorLog
        Dim creportstion As New Connection
        creportstion.Open(constring)
        ' The form's grid, label and caption are blanked before any data is loaded.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        myform.label3.text = ""
        myform.text = ""
        Dim astr As String, astr1 As String = ""
        Dim dtyearfrom As Date
        Dim tempFileName As String = ""
        Dim phyFileName As String = ""
        Dim anvalueint3 As Integer = 0
        Dim int As Integer = 0
        Dim anitemserial As Integer = 0
        Dim partywisevalueprint As Integer = 0
        ReportFromDate = cddt1
        EndDate = cddt2
        If UseReportDateUniv = False Then
            Dim memtab As New Recordset
            astr = "SELECT yearfrom, yearto,prefix From company"
            memtab.Open(astr, creportstion, CursorTypeEnum.adOpenStatic)
            ' If either date is not a valid date or equals midnight with no day part, the
            ' company's year bounds replace both dates. dtyearfrom is set only in this branch and
            ' otherwise keeps its default.
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or (IsDate(EndDate) = False Or EndDate = "12:00:00 AM") Then
                ReportFromDate = memtab.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = memtab.Fields("yearto").Value
                ReportFromDate.AddDays(1)
                dtyearfrom = memtab.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            memtab.Close()
            ' A dialog result of 5 closes the connection and leaves without running the report.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                creportstion.Close()
                Exit Function
            End If
        Else
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or (IsDate(EndDate) = False Or EndDate = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    creportstion.Close()
                    Exit Function
                End If
            End If
        End If
        Dim startdate As String = ""
        Dim enddatetext As String = ""
        ' The dates are fixed to month/day/year text with literal slashes, whatever the locale.
        startdate = Format(ReportFromDate, "MM\/dd\/yyyy")
        enddatetext = Format(EndDate, "MM\/dd\/yyyy")
        cddt1 = ReportFromDate
        cddt2 = EndDate

        Dim cusvalue1, cusvalue2, cusvalue3, cusvalue4, cusvalue5 As String

        ' The picker lists parties with account type 1 or 2, ordered by name. Column widths, flags
        ' and headers are passed as matching comma lists.
        cusvalue1 = "select party.PNAME,PARTY.PCODE from party where accounttype=1 or accounttype=2 ORDER BY PNAME"
        cusvalue2 = "5000,2000"
        cusvalue3 = "1,1"
        cusvalue4 = "PARTY NAME, PCODE"
        cusvalue5 = "Select Party Wise Report"
        Call Sk_LoadCusparty(cusvalue1, 0, cusvalue4, cusvalue2, cusvalue3, 1, creportstion, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, cusvalue5, "", "", False)
        ' When the reject box is ticked, no Return runs, so the function ends with its default
        ' result of Nothing.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_FrmCusparty.Close()
            creportstion.Close()

        Else
            anitemserial = 0
            ' The loops start at row 1, so a grid with one row has no parties to pick.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                SK_FrmCusparty.Close()
                creportstion.Close()
                Exit Function
            End If
            ' A row counts as picked when column 1 holds 1, and its column 3 code is appended. For
            ' example, picked codes A1 and B2 give "A1,B2" and a count of 2.
            For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 1) = 1 Then
                    If astr1 = "" Then
                        astr1 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                    Else
                        astr1 = astr1 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                    End If
                    anvalueint3 = anvalueint3 + 1
                    anitemserial = anitemserial + 1
                End If
            Next
            ' If nothing was picked, every row's code is used instead.
            If anitemserial = 0 Then

                For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If astr1 = "" Then
                        astr1 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                    Else
                        astr1 = astr1 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                    End If
                    anvalueint3 = anvalueint3 + 1
                Next

            End If
            SK_FrmCusparty.Close()

            creportstion.Close()

            ' DispStack is passed by value, so the raised depth reaches the caller only through
            ' retval11. DispRecord is an array reference, so the rows written here are shared with
            ' the caller.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "HQtr / Party Wise Sale Report|" & "PMS" & "|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = startdate
            DispRecord(DispStack, 4) = enddatetext
            DispRecord(DispStack, 5) = CStr(ReportFromDate)
            DispRecord(DispStack, 6) = CStr(EndDate)
            DispRecord(DispStack, 7) = tempFileName
            DispRecord(DispStack, 8) = CStr(partywisevalueprint)
            DispRecord(DispStack, 9) = CStr(dtyearfrom)

            Call ProdwiseRInROutegister(myform, constring, startdate, enddatetext, ReportFromDate, EndDate, astr1, partywisevalueprint, dtyearfrom, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
            ' retval11 is cleared and refilled under keys "1" and "2" on each call, so earlier
            ' results are replaced.
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            Return retval11
        End If
    End Function
End Class
