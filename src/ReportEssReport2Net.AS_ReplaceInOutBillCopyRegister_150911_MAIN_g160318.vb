' Prepares a replace-in/replace-out register by working out the reporting date range, listing the
' parties that have replacein credits or replaceout invoices in that range in a selection dialog,
' and reading back the chosen parties, direction and detail option. It then passes them to
' AS_ReplaceInOutBillCopyRegister_150911_g160318, which builds the report. ReportFromDate, EndDate
' and YearFromDate are shared with the rest of the partial class, and the local connection is
' closed before the method exits or hands off.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic

Partial Public Class ReportEssReport2Net
#Region "P64 LOCKED Ac ReplaceInOutBillCopyRegister g150911, h140211 MODULES"
    Public Sub AS_ReplaceInOutBillCopyRegister_150911_MAIN_g160318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Errors are ignored from here on, so a failed query or a missing control leaves values
        ' unchanged and execution continues with the next line.
        On Error Resume Next

        Dim conn As New ADODB.Connection
        Dim rs As New ADODB.Recordset
        conn.Open(constring)

        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.Cols = 0

        Dim Startdate, Todate

        On Error Resume Next
        Dim fname As Object

        fname = myform
        ReportFromDate = cddt1
        EndDate = cddt2
        Dim tstr As String
        Dim utstr As String
        ' Without the universal report date, an unset date (not a date, or only "12:00:00 AM") is
        ' filled from the company's financial year, yearfrom to yearto.
        If UseReportDateUniv = False Then
            Dim rs2 As New ADODB.Recordset

            Dim RSS As Object = "SELECT yearfrom, yearto,prefix From company"

            rs2.Open(RSS, conn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            If (Not IsDate(ReportFromDate) = True Or ReportFromDate = "12:00:00 AM") Or (Not IsDate(EndDate) = True Or EndDate = "12:00:00 AM") Then

                ReportFromDate = rs2.Fields("yearfrom").Value 'Current Financial Year Start Date.
                ReportFromDate.AddDays(-1)
                EndDate = rs2.Fields("yearto").Value 'Current Financial Year End Date.
                ReportFromDate.AddDays(1)
                YearFromDate = rs2.Fields("yearfrom").Value 'Current Financial Year Start Date.
                ReportFromDate.AddDays(-1)

            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            rs2.Close()

            Call SK_ModGlobal.Sk_CallDateDialog(constring, 0)
        Else
            ' With the universal report date, the date dialog is called only when either date is
            ' still unset.
            If (Not IsDate(ReportFromDate) = True Or ReportFromDate = "12:00:00 AM") Or (Not IsDate(EndDate) = True Or EndDate = "12:00:00 AM") Then
                Call SK_ModGlobal.Sk_CallDateDialog(constring, 0)
            End If
        End If

        ' Dates are formatted month first because the queries use them inside #...# date literals.
        Startdate = Format(ReportFromDate, "MM\/dd\/yyyy")
        Todate = Format(EndDate, "MM\/dd\/yyyy")
        cddt1 = ReportFromDate
        cddt2 = EndDate
        ' If either date is still invalid after the dialog, nothing is listed.
        If Not IsDate(ReportFromDate) Then conn.Close() : Exit Sub
        If Not IsDate(EndDate) Then conn.Close() : Exit Sub

        ' The two queries are joined with Union All, and the outer query in utstr applies
        ' Distinct, so a party found in both tables is listed once, ordered by name.
        tstr = "SELECT  party.pname, party.pcode FROM replacein LEFT JOIN party ON replacein.pcode = party.pcode where replacein.creditdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "# Union All SELECT  party.pname, party.pcode FROM replaceout LEFT JOIN party ON replaceout.pcode = party.pcode  where replaceout.invdate between #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and #" & Format(EndDate, "MM\/dd\/yyyy") & "#"
        utstr = "Select distinct pname,pcode from (" & tstr & ") order by pname"
        ' The dialog's second grid gets two rows, REPLACE IN and REPLACE OUT, which are read back
        ' later as the direction choice.
        Call Sk_ModCusparty.Sk_LoadCusparty(utstr, 0, "PARTY NAME,CODE", "3600", "0", 1, conn, 1, "", "Group By Party", "REPLACE IN,REPLACE OUT", 1, "", "3600", "0", 1, conn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)


        Dim PartyCode As String
        Dim Flagcount As Object
        With Sk_ModCusparty.SK_FrmCusparty
            ' A checked reject box cancels the report: the dialog and the connection are closed
            ' and nothing else runs.
            If .cbCheckReject.Checked Then
                .Close()
                conn.Close()
            Else

                If .MSHFlexGrid1.Rows = -1 Then .Close() : conn.Close() : Exit Sub

                Dim FlagCheck As Integer = 3
                Dim DetailFlag As Boolean = False
                Dim PartySelected As Object = 0

                ' Rows whose column 1 holds 1 are ticked. Their column 3 codes are joined with
                ' commas, so ticking codes A1 and B2 gives "A1,B2".
                For Flagcount = 1 To .MSHFlexGrid1.Rows - 1
                    If .MSHFlexGrid1.TextMatrix(Flagcount, 1) = 1 Then
                        If PartyCode = "" Then
                            PartyCode = .MSHFlexGrid1.TextMatrix(Flagcount, 3)
                        Else
                            PartyCode = PartyCode & "," & .MSHFlexGrid1.TextMatrix(Flagcount, 3)
                        End If
                        PartySelected = 1
                    End If
                Next

                ' If no row is ticked, every listed party is included.
                If PartySelected = 0 Then
                    For Flagcount = 1 To .MSHFlexGrid1.Rows - 1
                        If PartyCode = "" Then
                            PartyCode = .MSHFlexGrid1.TextMatrix(Flagcount, 3)
                        Else
                            PartyCode = PartyCode & "," & .MSHFlexGrid1.TextMatrix(Flagcount, 3)
                        End If
                    Next
                End If

                ' FlagCheck is 1 when only REPLACE IN is ticked, 2 when only REPLACE OUT is
                ' ticked, and 3 when both are ticked. If neither is ticked, its starting value of
                ' 3 stays.
                If .MSHFlexGrid2.TextMatrix(1, 1) = 1 And .MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
                    FlagCheck = 3
                ElseIf .MSHFlexGrid2.TextMatrix(1, 1) = 1 And .MSHFlexGrid2.TextMatrix(2, 1) = 0 Then
                    FlagCheck = 1
                ElseIf .MSHFlexGrid2.TextMatrix(1, 1) = 0 And .MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
                    FlagCheck = 2
                End If


                If .Check1.Checked = True Then
                    DetailFlag = True
                End If

                ' An empty code list, such as a grid with only its header row, ends the method
                ' without a report.
                If PartyCode = "" Then .Close() : conn.Close() : Exit Sub
                .Close()

                ' The report method receives only constring, not this connection, so the
                ' connection is closed before the hand-off.
                fname = Nothing
                If conn.State = 1 Then
                    conn.Close()
                End If
                AS_ReplaceInOutBillCopyRegister_150911_g160318(myform, constring, ReportFromDate, EndDate, Startdate, Todate, PartyCode, FlagCheck, DetailFlag, LoginOperator)

            End If
        End With

    End Sub

#End Region
End Class
