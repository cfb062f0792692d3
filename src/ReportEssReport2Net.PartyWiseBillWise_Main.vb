' Runs a party-wise, bill-wise report for the caller's form. It opens an ADODB connection from the
' given string and clears the form's grid. It then settles the report date range in the shared
' ReportFromDate and EndDate fields and lets the user choose options on SK_FrmCusparty. Finally it
' passes month-first date strings and the chosen flag to PartyWiseBillWise.
Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class ReportEssReport2Net


    ''' <summary>
    ''' Stores the flag in the shared UseDateInDMY field and always returns 0.
    ''' </summary>
    Public Function setUseDateInDMY(ByVal dFormateType As Boolean) As Integer


        UseDateInDMY = dFormateType

        Return (0)

    End Function
    Function PartyWiseBillWise_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String) As Object
        ' With errors skipped, a failing step falls through to the next line instead of leaving
        ' the function.
        On Error Resume Next
        Dim FROMDATE As Object, TODATE As Object
        Dim rs2 As New ADODB.Recordset, cn As New ADODB.Connection

        cn.Open(constring)
        myform.MSHFlexGrid1.Rows() = 0
        myform.MSHFlexGrid1.set_Cols(0)
        ''changed on 04/10/2006

        ReportFromDate = cddt1
        EndDate = cddt2

        Dim aa1 As Short


        Dim sql As Object
        ' When the universal report date is off, the company table's yearfrom and yearto supply
        ' the range whenever either date is not a date or is only midnight.
        If UseReportDateUniv = False Then
            Dim rs As New ADODB.Recordset
            sql = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(sql, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If (IsDate(ReportFromDate) = False) Or (ReportFromDate = "12:00:00 AM") = True Or (IsDate(EndDate) = False) Or (EndDate = "12:00:00 AM") = True Then
                ReportFromDate = CDate(rs!yearfrom)
                ReportFromDate.AddDays(-1)

                EndDate = CDate(rs!yearto)
                ReportFromDate.AddDays(1)


                '... HISTORY DATE
                YearFromDate = CDate(rs!yearfrom)
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            rs.Close()

            ' A dialog result of 5 closes the connection and ends the report early, so the
            ' function returns Nothing.
            If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function


        Else
            If (IsDate(ReportFromDate) = False) Or (ReportFromDate = "12:00:00 AM") = True Or (IsDate(EndDate) = False) Or (EndDate = "12:00:00 AM") = True Then
                If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function

            End If
        End If

        ' Formats as two-digit month, two-digit day and four-digit year, with the backslashes
        ' forcing literal slashes.
        FROMDATE = Format(ReportFromDate, "MM\/dd\/yyyy")
        TODATE = Format(EndDate, "MM\/dd\/yyyy")
        cddt1 = ReportFromDate ''Set Date variables to Local variables
        cddt2 = EndDate ''ReportFromDate & EndDate variables are Global variables


        Dim ss2 As Object
        Dim strsortorder As String, strreporttype As String, strFieldSelection As String
        Dim strcntr11 As Object
        aa1 = 0
        ss2 = "BILL WISE ASCENDING"
        strsortorder = "2500"
        strreporttype = "1"
        strFieldSelection = "SELECT TYPE"

        ' Opens the selection form with the bill-wise ascending sort, sort order 2500 and report
        ' type 1; its grid and reject checkbox are read next.
        Sk_LoadCusparty(ss2, 1, strFieldSelection, strsortorder, strreporttype, 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        ' A checked reject box ends here without running the report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then '18/10/2006    Opening of Reject Stock Report
            cn.Close()
            Exit Function
        End If

        ' Row 0 is skipped, and aa1 becomes 1 if any later row's column 1 holds 1, otherwise it
        ' stays 0.
        If SK_FrmCusparty.MSHFlexGrid1.Rows > 0 Then
            For strcntr11 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(strcntr11, 1) = 1 Then
                    aa1 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(strcntr11, 1)
                    Exit For
                End If
            Next strcntr11
        End If
        Call PartyWiseBillWise(myform, constring, FROMDATE, TODATE, LoginOperator, aa1)
        If cn.State = 1 Then cn.Close()
        ' retval11 is cleared before it is returned, so the caller receives it empty.
        retval11.Clear()
        Return retval11     '' Disp of Party Sales in Mtrs

    End Function

End Class
