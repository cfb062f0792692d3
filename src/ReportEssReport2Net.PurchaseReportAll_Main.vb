' Prepares and runs the bill-wise purchase report. It opens a connection and clears the caller's
' grid, then settles the date range and asks the user which invoice types to include. The choice
' is turned into a numeric code, and a new display-stack entry records every argument of the run.
' The work is then handed to PurchaseReportAll, and the stack depth and records come back in
' retval11. On Error Resume Next lets any failing step fall through to the next line.
Imports ADODB

Partial Public Class ReportEssReport2Net

#Region "PurchaseReportAll"

    Public Function PurchaseReportAll_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")
        On Error Resume Next
        Dim log As New clsPmsErrorLog
        Dim sSql As String
        Dim sdate As String
        Dim edate As String
        Dim LPurchase As Integer
        Dim pccn As New ADODB.Connection
        pccn.Open(constring)
        ' The grid is emptied of rows and columns so the report starts from a blank grid.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        ReportFromDate = cddt1
        EndDate = cddt2

        Dim Balance As Double
        Dim BILLDT As DateTime
        ' If UseReportDateUniv is False and either supplied date is unset, the company table's
        ' yearfrom and yearto fill the range; otherwise the supplied dates are kept.
        If UseReportDateUniv = False Then
            Dim apcrs6 As New ADODB.Recordset

            sSql = "SELECT yearfrom, yearto,prefix From company"
            apcrs6.Open(sSql, pccn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' An unset Date equals the literal "12:00:00 AM", so this comparison catches dates
            ' that were never assigned.
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or (Not IsDate(EndDate) Or EndDate = "12:00:00 AM") Then
                ReportFromDate = CDate(apcrs6.Fields("yearfrom").Value)
                ReportFromDate.AddDays(-1)
                EndDate = CDate(apcrs6.Fields("yearto").Value)
                ReportFromDate.AddDays(1)
                BILLDT = CDate(apcrs6.Fields("yearfrom").Value)
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If

            apcrs6.Close()
            ' A return of 5 from the date dialog closes the connection and ends the function
            ' without building the report.
            If Sk_CallDateDialog(constring, 0) = 5 Then pccn.Close() : Exit Function
        Else
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or (Not IsDate(EndDate) Or EndDate = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then pccn.Close() : Exit Function
            End If
        End If
        ' The escaped slashes keep a literal "/" whatever the locale, giving month/day/year text.
        sdate = Format(CDate(ReportFromDate), "MM\/dd\/yyyy")
        edate = Format(CDate(EndDate), "MM\/dd\/yyyy")

        cddt1 = ReportFromDate
        cddt2 = EndDate

        sSql = "|SL|PURCHASE,TRANSFER IN"

        Sk_LoadCusparty(sSql, 1, "", "3000", "1", 1, pccn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Invoice Type Report", "", "", False)

        '---------------------------------- Accept / Reject Cusparty code Start
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_FrmCusparty.Close()
            pccn.Close()
            Exit Function
        End If

        ' Rows 1 and 2 of the selection grid carry the two choices. Both or neither checked gives
        ' 3, only row 1 gives 1, and only row 2 gives 2.
        If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0) Then
            LPurchase = 3
        Else
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                LPurchase = 1
            Else
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                    LPurchase = 2
                End If
            End If
        End If

        '---------------------------------- Accept / Reject Cusparty code End

        pccn.Close()
        ' Slot 0 labels the entry, and slots 1 to 8 hold this run's form, connection string, dates
        ' and type code.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Purchase Report, Bill Wise All|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = sdate
        DispRecord(DispStack, 4) = edate
        DispRecord(DispStack, 5) = CStr(ReportFromDate)
        DispRecord(DispStack, 6) = CStr(EndDate)
        DispRecord(DispStack, 7) = CStr(LPurchase)
        DispRecord(DispStack, 8) = CStr(Balance)

        Call PurchaseReportAll(myform, constring, sdate, edate, ReportFromDate, EndDate, LPurchase, CStr(Balance), LoginOperator)
        ' Clearing first means the collection holds only key "1" (stack depth) and key "2"
        ' (records).
        retval11.Clear()
        retval11.Add("1", DispStack)       ' No. Of Files Create
        retval11.Add("2", DispRecord)
        Return (retval11)
    End Function
#End Region

End Class
