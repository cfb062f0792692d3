' Collects the inputs for the replacement bill-copy status-wise report, runs it, and returns the
' updated display stack. It fixes the date range from the company year, the given dates or a date
' dialog. It then lists the parties that have replacement-in or replacement-out rows in that
' range, and shows them with four status types on SK_FrmCusparty. The ticked choices are turned
' into comma lists, stored as a new row of DispRecord and passed to
' NK_ReplaceInOutBillCopy_status. Cancel, reject and empty-selection paths close the connection
' and return Nothing.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class ReportEssReport2Net

    Public Function NK_ReplaceInOutBillCopy_status_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' With On Error Resume Next, a failing step such as the connection open or a query does
        ' not stop the function; execution goes on at the next line.
        On Error Resume Next

        Dim errlog As New clsPmsErrorLog
        Dim mycn As New ADODB.Connection
        mycn.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_Cols(0)

        On Error Resume Next
        Dim selpartycodes As String
        Dim curr As Object
        Dim cnt As Object
        Dim idealsql As String
        Dim myrs As New ADODB.Recordset
        Dim idealsql1 As String


        curr = myform
        ReportFromDate = cddt1
        EndDate = cddt2

        Dim fromdate1 As String
        Dim todate1 As String



        ' When the universal report date is not used, a missing date is replaced by the yearfrom
        ' and yearto fields from the company table.
        If UseReportDateUniv = False Then

            Dim rs As New Recordset
            Dim str1 As String
            str1 = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(str1, mycn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' An unset Date holds the time-only value 12:00:00 AM, so comparing against that
            ' string treats it as missing, like a non-date.
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or (Not IsDate(EndDate) Or EndDate = "12:00:00 AM") Then
                ReportFromDate = rs.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = rs.Fields("yearto").Value
                ReportFromDate.AddDays(1)
                YearFromDate = rs.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If

            rs.Close()
            ' A result of 5 from Sk_CallDateDialog ends the function after closing the connection,
            ' so it returns Nothing.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                If mycn.State = 1 Then mycn.Close()
                Exit Function
            End If


        Else
            ' Under the universal date, the dialog is shown only when a date is missing; otherwise
            ' the passed dates are kept.
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or (Not IsDate(EndDate) Or EndDate = "12:00:00 AM") Then

                If Sk_CallDateDialog(constring, 0) = 5 Then
                    If mycn.State = ADODB.ObjectStateEnum.adStateOpen Then mycn.Close()
                    Exit Function
                End If
            End If
        End If

        ' The escaped slashes keep "/" as a literal separator whatever the culture, matching the
        ' #MM/dd/yyyy# literals used in the SQL below.
        fromdate1 = Format(ReportFromDate, "MM\/dd\/yyyy")
        todate1 = Format(EndDate, "MM\/dd\/yyyy")
        cddt1 = ReportFromDate
        cddt2 = EndDate
        ' Both dates are checked again here because the dialog may have left them unusable; an
        ' invalid one ends the function with the connection still open.
        If (Not IsDate(ReportFromDate)) Then
            Exit Function
        End If

        If (Not IsDate(EndDate)) Then
            Exit Function
        End If

        ' Union All joins parties with replacement-in credit dates and replacement-out invoice
        ' dates in range. The outer distinct then keeps each name and code pair once, so a party
        ' with two in rows and one out row is listed a single time.
        idealsql1 = "SELECT  party.pname, party.pcode FROM replacein LEFT JOIN party ON replacein.pcode = party.pcode where replacein.creditdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# Union All SELECT  party.pname, party.pcode FROM replaceout LEFT JOIN party ON replaceout.pcode = party.pcode  where replaceout.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "#"
        idealsql = "Select distinct pname,pcode from (" & idealsql1 & ") order by pname"


        Dim Ititle As String
        Ititle = idealsql
        ' These are the caption and width lists for the party grid; rtitle gives the captions for
        ' the four status rows of the second grid.
        Dim Ivar As String = "PARTY NAME,CODE"
        Dim Ivarl As String = "3600"
        Dim Ivarh As String = "0"
        Dim rtitle As String = "EXPIRY, BREAKAGE,PRICEDIFF,SALES RETURN"
        Dim RvarL As String = "3000,1000"
        Dim ExpformT As String = "1,1"
        Dim HtitleExp As String = "SELECT STATUS TYPE"
        Call Sk_LoadCusparty(Ititle, 0, Ivar, Ivarl, Ivarh, 1, mycn, 0, "", "Group By Party", rtitle, 1, HtitleExp, RvarL, ExpformT, 1, mycn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)


        ' If the reject box is ticked, the form and connection are closed and Nothing is returned.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_FrmCusparty.Close()
            If mycn.State = ADODB.ObjectStateEnum.adStateOpen Then mycn.Close()
        Else

            If SK_FrmCusparty.MSHFlexGrid1.Rows = -1 Then
                Exit Function
            End If

            Dim selstatus As String
            Dim selechk As Integer
            Dim delchk As Boolean
            Dim selcheck As String
            selstatus = 0
            ' Column 1 holding 1 marks a ticked row, and column 3 holds its party code. For
            ' example, ticked rows with codes A01 and B07 give "A01,B07".
            For cnt = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt, 1) = 1 Then
                    If selpartycodes = "" Then
                        selpartycodes = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt, 3)
                    Else
                        selpartycodes = selpartycodes & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt, 3)
                    End If
                    selstatus = 1
                End If
            Next
            ' When no row is ticked, every listed party code is used.
            If selstatus = 0 Then
                For cnt = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If selpartycodes = "" Then
                        selpartycodes = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt, 3)
                    Else
                        selpartycodes = selpartycodes & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt, 3)
                    End If
                Next
            End If


            selechk = 3

            If SK_FrmCusparty.Check1.Checked = True Then
                delchk = True
            Else
                delchk = False
            End If

            selcheck = ""
            ' Rows 1 to 4 of the second grid map to E, B, P and F, in the same order as the rtitle
            ' captions. Each code is quoted for an SQL IN list, so ticking rows 2 and 4 gives
            ' "'B','F'". If none is ticked, all four are used.
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
                selcheck = "'E'"
            End If
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
                If selcheck = "" Then
                    selcheck = "'B'"
                Else
                    selcheck = selcheck & ",'B'"
                End If
            End If

            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(3, 1) = 1 Then
                If selcheck = "" Then
                    selcheck = "'P'"
                Else
                    selcheck = selcheck & ",'P'"
                End If
            End If

            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(4, 1) = 1 Then
                If selcheck = "" Then
                    selcheck = "'F'"
                Else
                    selcheck = selcheck & ",'F'"
                End If
            End If

            If selcheck = "" Then
                selcheck = "'E','B','P','F'"
            End If

            ' An empty code list happens only when the party grid has no data rows.
            If selpartycodes = "" Then
                SK_FrmCusparty.Close()
                If mycn.State = ADODB.ObjectStateEnum.adStateOpen Then mycn.Close()
                Exit Function
            End If

            SK_FrmCusparty.Close()
            curr = Nothing
            If mycn.State = ADODB.ObjectStateEnum.adStateOpen Then mycn.Close()
            ' DispStack is incremented before use. The new row holds the report key, which ends in
            ' "|PMS|3", and every parameter in slots 0 to 10, in the same order as the call below.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "REPLACEMENT REPORTS-BILL COPY STATUS WISE|PMS|" & 3 & ""
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(ReportFromDate)
            DispRecord(DispStack, 4) = CStr(EndDate)
            DispRecord(DispStack, 5) = fromdate1
            DispRecord(DispStack, 6) = todate1

            DispRecord(DispStack, 7) = selpartycodes
            DispRecord(DispStack, 8) = CStr(selechk)
            DispRecord(DispStack, 9) = CStr(delchk)

            DispRecord(DispStack, 10) = selcheck


            Call NK_ReplaceInOutBillCopy_status(myform, constring, ReportFromDate, EndDate, fromdate1, todate1, selpartycodes, selechk, delchk, selcheck, LoginOperator)

            ' retval11 is cleared, then given key "1" for the new stack index and key "2" for the
            ' record array.
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)

            Return retval11
        End If


    End Function

End Class
