' Builds the supplier purchase and transfer-in report. It settles the date range, then uses the
' party selection form to ask which of the two transaction kinds to include, records the request
' on the display stack and runs the detail report. The range lives in the shared ReportFromDate
' and EndDate fields, which the date dialog may change, so the MM/dd/yyyy strings are built only
' after it. The connection is closed before the detail report runs, and the caller gets the stack
' depth and record array back through retval11.
Imports ADODB

Partial Public Class ReportEssReport2Net

#Region "mainreport"

    Function SK_PartyPurchTranSferInReport_Main_210318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As DateTime, ByVal cddt2 As DateTime, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim rferr As New clsPmsErrorLog
        Dim i As Integer
        Dim cfrom, rdt1, rdt2, REpType, REpmode, REpSubCategory As String
        Dim cn11 As New ADODB.Connection
        cn11.Open(constring)
        Dim ff As Object
        ' The host form's grid is emptied first so the detail report fills a blank grid.
        myform.mshflexgrid1.rows = 0 : myform.mshflexgrid1.set_Cols(0)
        ff = myform
        ReportFromDate = cddt1 : EndDate = cddt2
        If UseReportDateUniv = False Then
            Dim rs2 As New ADODB.Recordset
            cfrom = "SELECT yearfrom, yearto,prefix From company"
            rs2.Open(cfrom, cn11, 3)
            ' A date equal to "12:00:00 AM" is treated as unset, just like a non-date, and then
            ' the company table's yearfrom and yearto become the default range.
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or Not IsDate(EndDate) Or EndDate = "12:00:00 AM" Then
                ReportFromDate = rs2("yearfrom").Value : ReportFromDate.AddDays(-1)
                EndDate = rs2("yearto").Value : ReportFromDate.AddDays(1)
                YearFromDate = CDate(rs2("yearfrom").Value) : ReportFromDate.AddDays(-1)

            Else
                ReportFromDate = cddt1 : EndDate = cddt2
            End If
            rs2.Close()
            ' On this path the date dialog is always shown; a result of 5 closes the connection
            ' and ends the report with nothing returned.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then cn11.Close() : Exit Function
        Else
            ' With the shared report dates in use, the dialog appears only when a date is missing
            ' or unset.
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or Not IsDate(EndDate) Or EndDate = "12:00:00 AM" Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then cn11.Close() : Exit Function
            End If
        End If
        ' The escaped slashes keep a literal "/" whatever the regional date separator, so 5 March
        ' 2021 becomes "03/05/2021".
        rdt1 = Format(ReportFromDate, "MM\/dd\/yyyy")
        rdt2 = Format(EndDate, "MM\/dd\/yyyy")
        cddt1 = ReportFromDate : cddt2 = EndDate
        If IsDate(ReportFromDate) = False Then cn11.Close() : Exit Function
        If IsDate(EndDate) = False Then cn11.Close() : Exit Function
        Dim rrtmode As String = Nothing
        REpType = "Purchase,TransferIn"
        REpmode = "3600" 'Supplier
        REpSubCategory = "1"

        ' The rows read below treat row 1 as Purchase and row 2 as TransferIn, with column 1
        ' holding 1 for a ticked row.
        Sk_ModCusparty.Sk_LoadCusparty(REpType, 1, "", REpmode, REpSubCategory, 1, cn11, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        With Sk_ModCusparty.SK_FrmCusparty
            ' Rejecting the selection closes the form and the connection, and the function then
            ' returns Nothing.
            If .cbCheckReject.Checked = True Then
                .Close()
                cn11.Close()
            Else
                ' A grid with only its header row offers nothing to choose, so the report ends
                ' here.
                If .MSHFlexGrid1.Rows = 1 Then .Close() : cn11.Close() : Exit Function
                Dim CUstomerSelectedCount As String = "0"
                For i = 1 To .MSHFlexGrid1.Rows - 1
                    If Val(.MSHFlexGrid1.TextMatrix(i, 1)) = 1 Then
                        CUstomerSelectedCount = Val(CUstomerSelectedCount) + 1
                    End If
                Next
                ' Ticking only row 1 gives "Purchase", only row 2 gives "TransferIn" and both give
                ' "Both". With nothing ticked the count stays 0 and both kinds are reported.
                If CUstomerSelectedCount > 0 Then
                    If Val(.MSHFlexGrid1.TextMatrix(1, 1)) = 1 Then
                        If Val(.MSHFlexGrid1.TextMatrix(2, 1)) = 1 Then
                            rrtmode = "Both"
                            ff.Label3.Text = "PURCHASE AND TRANSFER IN DETAIL FROM " & Format(ReportFromDate, "dd/MM/yyyy") & " TO " & Format(EndDate, "dd/MM/yyyy")
                        Else
                            rrtmode = "Purchase"
                            ff.Label3.Text = "PURCHASE DETAIL FROM " & Format(ReportFromDate, "dd/MM/yyyy") & " TO " & Format(EndDate, "dd/MM/yyyy")
                        End If
                    Else
                        If Val(.MSHFlexGrid1.TextMatrix(2, 1)) = 1 Then
                            If Val(.MSHFlexGrid1.TextMatrix(1, 1)) = 1 Then
                                rrtmode = "Both"
                                ff.Label3.Text = "PURCHASE AND TRANSFER IN DETAIL FROM " & Format(ReportFromDate, "dd/MM/yyyy") & " TO " & Format(EndDate, "dd/MM/yyyy")
                            Else
                                rrtmode = "TransferIn"
                                ff.Label3.Text = "TRANSFER IN DETAIL FROM " & Format(ReportFromDate, "dd/MM/yyyy") & " TO " & Format(EndDate, "dd/MM/yyyy")
                            End If
                        End If
                    End If
                Else
                    rrtmode = "Both"
                    ff.Label3.Text = "PURCHASE AND TRANSFER IN DETAIL FROM " & Format(ReportFromDate, "dd/MM/yyyy") & " TO " & Format(EndDate, "dd/MM/yyyy")
                End If
                .Close()
                ff = Nothing
                ' DispStack is passed by value, so the new depth reaches the caller only through
                ' retval11 key "1". DispRecord is an array, so the entries written here are seen
                ' by the caller.
                If cn11.State = 1 Then cn11.Close()
                DispStack = DispStack + 1
                DispRecord(DispStack, 0) = "SUPPLIER WISE BILL DETAIL|PMS|" & 3
                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = CStr(ReportFromDate)
                DispRecord(DispStack, 4) = CStr(EndDate)
                DispRecord(DispStack, 5) = rdt1
                DispRecord(DispStack, 6) = rdt2
                DispRecord(DispStack, 7) = rrtmode
                ' The detail report gets exactly the dates, date strings and mode stored in the
                ' pushed entry.
                SK_PartyPurchTranSferInReport_210318(myform, constring, ReportFromDate, EndDate, rdt1, rdt2, rrtmode, LoginOperator)
                retval11.Clear()
                retval11.Add("1", DispStack)
                retval11.Add("2", DispRecord)
                Return retval11
            End If
        End With
    End Function

#End Region
End Class
