' Builds the supplier-wise purchase and transfer-in bill report. It settles the report period from
' the passed dates, the company year or a date dialog, then asks through the party selection form
' whether Purchase, TransferIn or both are wanted. It titles the host form and pushes a
' display-stack entry describing the report. It then hands the dates, formats and chosen kind to
' SK_PartyPurchTranSferInReport. Because On Error Resume Next is in force, a failing step is
' skipped and execution continues rather than aborting.
Imports ADODB

Partial Public Class ReportEssReport2Net

    Function SK_PartyPurchTranSferInReport_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim clserror As New clsPmsErrorLog
        Dim rstemp As New ADODB.Connection
        ' This connection is closed on every exit path below, and is also passed to
        ' Sk_LoadCusparty for its lookups.
        rstemp.Open(constring)
        Dim RetVal As Object
        Dim fdt1 As String
        Dim tdt1 As String
        Dim sql As String
        Dim ReportFormat As String
        ' The host form is blanked first, so a cancelled run leaves an empty grid and caption
        ' rather than the previous report.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.Cols = 0
        myform.Label3.Text = ""
        myform.text = ""
        Dim MyFrMhd As Object
        MyFrMhd = myform
        ReportFromDate = cddt1
        EndDate = cddt2
        If UseReportDateUniv = False Then
            Dim rsdate As New ADODB.Recordset
            sql = "SELECT yearfrom, yearto,prefix From company"
            rsdate.Open(sql, rstemp, CursorTypeEnum.adOpenStatic)
            ' CDate("12:00:00 AM") equals an unset Date value, so a caller that passed no dates
            ' gets the company's yearfrom to yearto period instead.
            If IsDate(ReportFromDate) = False Or ReportFromDate = CDate("12:00:00 AM") Or IsDate(EndDate) = False Or EndDate = CDate("12:00:00 AM") Then
                ReportFromDate = rsdate!yearfrom
                ReportFromDate.AddDays(-1)
                EndDate = rsdate!yearto
                ReportFromDate.AddDays(1)

                Dim cddt As Date
                cddt = rsdate!yearfrom
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            rsdate.Close()
            ' In this branch the date dialog is always shown. A return value of 5 cancels the
            ' whole report.
            RetVal = Sk_CallDateDialog(constring, 0)
            If RetVal = 5 Then
                rstemp.Close()
                Exit Function
            End If

        Else
            ' When the universal report date is in use, the dialog appears only if either date is
            ' unset.
            If IsDate(ReportFromDate) = False Or ReportFromDate = CDate("12:00:00 AM") Or IsDate(EndDate) = False Or EndDate = CDate("12:00:00 AM") Then
                RetVal = Sk_CallDateDialog(constring, 0)
                If RetVal = 5 Then
                    rstemp.Close()
                    Exit Function
                End If
            End If

        End If
        ' The backslashes force literal slashes, so fdt1 and tdt1 stay month-first whatever the
        ' locale's date separator is, for example 03/31/2024.
        fdt1 = Format(ReportFromDate, "MM\/dd\/yyyy")
        tdt1 = Format(EndDate, "MM\/dd\/yyyy")
        cddt1 = ReportFromDate
        cddt2 = EndDate
        If IsDate(ReportFromDate) = False Then rstemp.Close() : Exit Function
        If IsDate(EndDate) = False Then rstemp.Close() : Exit Function
        Dim selstr As String
        Dim otherparam As String
        Dim selitem As String
        Dim ProductType As String
        selstr = "|SL|Purchase,TransferIn"
        otherparam = "3600"
        ProductType = "1"
        selitem = "Select Invoice Type Report"
        ' This shows SK_FrmCusparty with the two choices Purchase and TransferIn listed in selstr.
        ' Its grid and reject checkbox are read back below.
        Sk_LoadCusparty(selstr, 1, "", otherparam, ProductType, 1, rstemp, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, selitem, "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_FrmCusparty.Close()
        Else
            ' A grid holding only its header row means nothing was offered, so the run ends
            ' without a report.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then SK_FrmCusparty.Close() : rstemp.Close() : Exit Function
            Dim totcount As String
            Dim i As Integer
            totcount = "0"
            ' Column 1 holds the tick flag, and a value of 1 counts as selected.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1)) = 1 Then
                    totcount = Val(totcount) + 1
                End If
            Next
            If totcount > 0 Then
                MyFrMhd.Label3.Font = New System.Drawing.Font(MyFrMhd.Label3.Font.name.ToString, MyFrMhd.Label3.Font.size, FontStyle.Bold)
                ' Row 1 is Purchase and row 2 is TransferIn. Row 1 ticked alone gives "Purchase",
                ' row 2 alone gives "TransferIn", and both ticked give "Both".
                If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1)) = 1 Then
                    If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 1 Then
                        ReportFormat = "Both"
                        MyFrMhd.Text = "|| Supplier Wise Bill Detail Accounts Special ||"
                        MyFrMhd.Label3.Text = "Purchase And TransferIn Detail From : " & Format(CDate(ReportFromDate), "dd/MM/yy") & " To " & Format(CDate(EndDate), "dd/MM/yy")
                    Else
                        ReportFormat = "Purchase"
                        MyFrMhd.Text = "|| Supplier Wise Bill Detail Accounts Special ||"
                        MyFrMhd.Label3.Text = "Purchase Detail From : " & Format(CDate(ReportFromDate), "dd/MM/yy") & " To " & Format(CDate(EndDate), "dd/MM/yy")
                    End If
                Else
                    If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1)) = 1 Then
                        If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1)) = 1 Then
                            ReportFormat = "Both"
                            MyFrMhd.Label3.Text = "Purchase And TransferIn Detail From : " & Format(CDate(ReportFromDate), "dd/MM/yy") & " To " & Format(CDate(EndDate), "dd/MM/yy")
                        Else
                            MyFrMhd.Text = "|| Supplier Wise Bill Detail Accounts Special ||"
                            ReportFormat = "TransferIn"
                            MyFrMhd.Label3.Text = "TransferIn Detail From : " & Format(CDate(ReportFromDate), "dd/MM/yy") & " To " & Format(CDate(EndDate), "dd/MM/yy")
                        End If
                    End If
                End If
            Else
                ' With nothing ticked, both kinds are reported.
                ReportFormat = "Both"
                MyFrMhd.Text = "|| Supplier Wise Bill Detail Accounts Special ||"
                MyFrMhd.Label3.Text = "Purchase And TransferIn Detail From : " & Format(CDate(ReportFromDate), "dd/MM/yy") & " To " & Format(CDate(EndDate), "dd/MM/yy")
            End If
            myform.Show()
            MyFrMhd = Nothing

            SK_FrmCusparty.Close()
            ' DispStack is passed ByVal, so the incremented depth reaches the caller only through
            ' retval11 below.
            DispStack = DispStack + 1
            ' Columns 1 to 7 record the form, connection string, both date forms and the report
            ' kind.
            DispRecord(DispStack, 0) = "SUPPLIER WISE BILL DETAIL|PMS|" & 3
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(ReportFromDate)
            DispRecord(DispStack, 4) = CStr(EndDate)
            DispRecord(DispStack, 5) = fdt1
            DispRecord(DispStack, 6) = tdt1
            DispRecord(DispStack, 7) = ReportFormat

            ' The report is filled only after the stack entry is written, and it receives both the
            ' Date values and the month-first strings.
            SK_PartyPurchTranSferInReport(myform, constring, ReportFromDate, EndDate, fdt1, tdt1, ReportFormat, LoginOperator)
            retval11.Clear()
            ' retval11 is cleared and then refilled with the new stack depth and array as the
            ' function's result.
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            rstemp.Close()
            Return retval11
        End If
        ' A rejected selection reaches this point and returns without a value.
        rstemp.Close()
        Exit Function
    End Function

End Class
