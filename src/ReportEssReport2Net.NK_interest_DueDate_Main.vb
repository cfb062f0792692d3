' Gathers the settings for an outstanding-interest report and hands them to one of two report
' routines. It first settles the date range from the caller, the company's financial year or a
' date dialog. It then shows a party-selection dialog and reads the user's choices from that
' dialog's grids. Those choices become a report type, a comma-separated party code list and flags,
' which are recorded as a new DispRecord entry. The updated stack depth and record array go back
' to the caller through retval11. The range is held in Module1.ReportFromDate and Module1.EndDate,
' which are set before the date dialog runs and read again after it.
Imports System.Math
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.Win32
Imports System.Runtime.InteropServices

Partial Public Class ReportEssReport2Net
    Function NK_interest_DueDate_Main(ByVal myform As Object, ByVal constring As Object, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Any failing statement is skipped and execution continues, so an out-of-range TextMatrix
        ' read or a failed query does not stop the function.
        On Error Resume Next
        Dim slct As String
        Dim cr1 As New clsPmsErrorLog

        Dim con As New ADODB.Connection
        Dim rs As New ADODB.Recordset
        con.Open(constring)

        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        myform.label3.text = ""
        myform.text = ""

        Dim cfromdate, ctodate, CCPartyName, ChkFlag, ChkInvSqno, ChkRepType, ChkInterestType, InterestLegend As String
        Dim vr, cnt, cnt2, cnt4, RepType, ChkTransDate As Integer
        Dim cmpdate As Date
        ' The caller's dates are stored first, so the date checks below and the dialogs work on
        ' the shared module values.
        Module1.ReportFromDate = cddt1
        Module1.EndDate = cddt2

        If UseReportDateUniv = False Then

            Dim rsdate As New ADODB.Recordset
            slct = "SELECT yearfrom, yearto,prefix From company"
            rsdate.Open(slct, con, 3, -1)
            ' A time-only string such as "12:00:00 AM" converts to the default Date, so this
            ' comparison treats a date that was never set as missing.
            If IsDate(Module1.ReportFromDate) = False Or Module1.ReportFromDate = "12:00:00 AM" Or IsDate(Module1.EndDate) = False Or Module1.EndDate = "12:00:00 AM" Then
                Module1.ReportFromDate = rsdate.Fields("yearfrom").Value
                Module1.ReportFromDate.AddDays(-1)
                Module1.EndDate = rsdate.Fields("yearto").Value
                Module1.ReportFromDate.AddDays(1)
                ' cmpdate keeps the financial-year start only on this path. It is later stored in
                ' slot 10 and passed to NK_interest_DueDate.
                cmpdate = rsdate.Fields("yearfrom").Value
                Module1.ReportFromDate.AddDays(-1)
            Else
                Module1.ReportFromDate = cddt1
                Module1.EndDate = cddt2
            End If
            rsdate.Close()
            SK_ModGlobal.Sk_CallDateDialog(constring, 0)

        Else
            If IsDate(Module1.ReportFromDate) = False Or Module1.ReportFromDate = "12:00:00 AM" Or IsDate(Module1.EndDate) = False Or Module1.EndDate = "12:00:00 AM" Then
                SK_ModGlobal.Sk_CallDateDialog(constring, 0)
            End If

        End If

        ' The slash is escaped so the output always uses a literal "/" whatever the culture's date
        ' separator, for example 04/01/2023.
        cfromdate = Format(Module1.ReportFromDate, "MM\/dd\/yyyy")
        ctodate = Format(Module1.EndDate, "MM\/dd\/yyyy")

        ' The dialog may have changed the module dates, so the parameters are reloaded from them.
        cddt1 = Module1.ReportFromDate
        cddt2 = Module1.EndDate

        vr = 1

        ' The "|SL|" prefixed strings and the party query define the option lists the selection
        ' dialog displays.
        ChkFlag = "|SL|Sale, Transferout"
        ChkInvSqno = "Select type"
        CCPartyName = "2000"
        ChkRepType = "1"
        slct = "select party.pname as pname, party.pcode as pcode from party where party.accounttype=1 order by pname"
        ChkInterestType = "|SL|SIMPLE INTEREST, COMPOUND INTEREST"
        InterestLegend = "SELECT INTEREST"

        ' The dialog is shown here. Everything below reads the user's choices from
        ' SK_FrmCusparty's controls after it returns.
        Sk_ModCusparty.Sk_LoadCusparty(ChkFlag, 1, ChkInvSqno, CCPartyName, ChkRepType, 1, con, 0, _
                                       "", "Include Journal", slct, 0, _
                                       "PARTY NAME, PARTY CODE", "3000,2000", "1,1", 1, con, _
                                       ChkInterestType, 1, InterestLegend, "3000", "1", 2, con, _
                                       "|SL|DETAIL,SUMMARY", 1, "", "3000", "1", 2, con, "", 0, 0, 0, 0, 0, 0, 0, True, "Select Invoice Type Party Wise Report", "", "", False)

        ' When the dialog is rejected, only the connection is closed and nothing is assigned to
        ' the return value.
        If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then
            con.Close()

        ElseIf Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            Exit Function
        Else
            ' If rows 1 and 2 are both ticked or both unticked, RepType is 3. If only row 1 is
            ' ticked it is 1, and if only row 2 is ticked it is 2.
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Or Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0 Then
                RepType = 3
            Else
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                    RepType = 1
                ElseIf Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                    RepType = 2
                End If
            End If
            cnt4 = 0
            Dim j As Object
            Dim PartyList As String
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                con.Close()
                Exit Function
            Else
                ' Column 1 holds the tick (1) and column 3 holds the party code. With codes A, B,
                ' C and only A and C ticked, PartyList becomes "A,C" and cnt is 2.
                For j = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 1) = 1 Then
                        If PartyList = "" Then
                            PartyList = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 3)
                        Else
                            PartyList = PartyList + "," + Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 3)
                        End If
                        cnt = cnt + 1
                        cnt4 = cnt4 + 1 'to check whether the user has selected party
                    End If
                Next
            End If
            ' If no party is ticked, every listed party is included instead, so an empty selection
            ' means all parties.
            If cnt4 = 0 Then
                For j = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If PartyList = "" Then
                        PartyList = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 3)
                    Else
                        PartyList = PartyList + "," + Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 3)
                    End If
                    cnt = cnt + 1
                Next
            End If
            ' ChkTransDate is 1 or 2 depending on which of the first two rows is ticked. It stays
            ' 0 if neither is ticked.
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
                ChkTransDate = 1
            ElseIf Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
                ChkTransDate = 2
            End If
            ' An empty party list means the grid had no usable codes, so no report is produced.
            If PartyList = "" Then
                Exit Function
            End If

            If PartyList = "" Then
                Exit Function
            End If
            cnt2 = 0
            ' cnt2 carries Check1's state as 0 or 1 and is passed only to the detail routine.
            If Sk_ModCusparty.SK_FrmCusparty.Check1.Checked = True Then
                cnt2 = 1
            End If


            ' Row 1 of MSHFlexGrid4 selects RG_PartyPaymentDetail_Interest. Otherwise
            ' NK_interest_DueDate is used.
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.TextMatrix(1, 1) = 1 Then

                ' DispStack is passed ByVal, so the caller sees the new depth only through
                ' retval11. DispRecord is an array, so element writes reach the caller directly.
                DispStack = DispStack + 1
                DispRecord(DispStack, 0) = "OUTSTANDING INTEREST CALCULATION [ MSG PRINTING ]" + "|PMS|" + CStr(5)

                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = constring

                DispRecord(DispStack, 3) = cfromdate
                DispRecord(DispStack, 4) = ctodate
                DispRecord(DispStack, 5) = CStr(Module1.ReportFromDate)
                DispRecord(DispStack, 6) = CStr(Module1.EndDate)
                DispRecord(DispStack, 7) = CStr(RepType)
                DispRecord(DispStack, 8) = PartyList
                DispRecord(DispStack, 9) = CStr(ChkTransDate)

                DispRecord(DispStack, 10) = CStr(cnt2)

                ' Both branches store the same fields in slots 0 to 9. Slot 10 holds cnt2 here and
                ' cmpdate in the other branch.
                RG_PartyPaymentDetail_Interest(myform, constring, cfromdate, ctodate, Module1.ReportFromDate, Module1.EndDate, RepType, PartyList, ChkTransDate, cnt2, LoginOperator)
            Else

                DispStack = DispStack + 1
                DispRecord(DispStack, 0) = "OUTSTANDING INTEREST CALCULATION [ MSG PRINTING ]" + "|PMS|" + CStr(5)

                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = constring

                DispRecord(DispStack, 3) = cfromdate
                DispRecord(DispStack, 4) = ctodate
                DispRecord(DispStack, 5) = CStr(Module1.ReportFromDate)
                DispRecord(DispStack, 6) = CStr(Module1.EndDate)
                DispRecord(DispStack, 7) = CStr(RepType)
                DispRecord(DispStack, 8) = PartyList
                DispRecord(DispStack, 9) = CStr(ChkTransDate)
                ' cmpdate is still the default Date unless the financial-year path ran.
                DispRecord(DispStack, 10) = CStr(cmpdate)

                NK_interest_DueDate(myform, constring, cfromdate, ctodate, Module1.ReportFromDate, Module1.EndDate, RepType, PartyList, ChkTransDate, cmpdate, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
            End If
            ' Key "1" holds the new stack depth and key "2" holds the record array, which is how
            ' the caller gets both back.
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            con.Close()
            ' The result is assigned only on the path that reaches a report routine. The early
            ' exits return Nothing.
            NK_interest_DueDate_Main = retval11
        End If
    End Function
End Class
