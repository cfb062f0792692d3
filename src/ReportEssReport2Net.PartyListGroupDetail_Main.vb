' Gathers the choices for an account group listing through a series of pick dialogs on
' SK_FrmCusparty, then runs one of three report routines and records that run on the caller's
' display stack. The first dialog lists group accounts and sets the report mode. An optional HQtr
' dialog follows, and a Type grid collects the Registered/UnRegistered flags. The user's choices
' are read straight from that form's grids and cbCheckReject after each Sk_LoadCusparty call, so
' the form stays open until every read is done. Cancelling, or a grid with no data rows, closes
' the form and the connection and leaves the function without a return value.
Partial Public Class ReportEssReport2Net

    Function PartyListGroupDetail_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As DateTime, ByVal cddt2 As DateTime, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' Any runtime error below, such as a failed open, a missing grid cell or a late-bound
        ' member, moves on to the next statement, so later values can stay at their defaults.
        On Error Resume Next
        Dim i As Object
        Dim errlog As New clsPmsErrorLog

        ' One ADODB connection serves every dialog query, and each exit path below closes it.
        Dim mcmd As New ADODB.Connection
        mcmd.Open(constring)
        ' The caller's grid, label and caption are cleared through late-bound calls before any new
        ' report output.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""

        myform.Text = ""

        Dim catg As String
        Dim catg1 As String

        Dim newline As String
        Dim SQLStmt, fields, widths, captions, rstitle As String
        Dim mpic As String
        ' The query lists group name and number in number order. The captions string feeds the
        ' dialog's second grid, and rows 1 and 2 of that grid later set reportwise.
        SQLStmt = "select groupname,groupaccno from groupaccount order by groupaccno"
        mpic = "1"
        newline = "3000,2000"
        fields = "GroupName,GroupAccNo"
        captions = "SalesMan Wise, HQtr Wise, |SL|None"
        widths = "3000"

        rstitle = "Select Group Wise / Salesman Or HQtr Wise"
        Call Sk_LoadCusparty(SQLStmt, 0, fields, newline, mpic, 1, mcmd, 1, "", "", captions, 1, "SELECT:", widths, "1", 2, mcmd, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, rstitle, "", "", False)

        Dim cdt1, cdt2 As String
        Dim reportwise, j, group, i1 As Integer
        Dim accounttype As String
        Dim err1, err2 As Integer
        ' Ticking the reject box on the dialog aborts the whole report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_FrmCusparty.Close()
            mcmd.Close()
            Exit Function
        End If
        group = 0

        ' A single row is only the header, so there is nothing to pick.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            SK_FrmCusparty.Close()
            mcmd.Close()
            Exit Function
        End If

        ' Column 1 holds 1 for a ticked row. Column 3 goes into catg, which later becomes a SQL IN
        ' list against party.accounttype, and column 2 goes into accounttype. For example, ticked
        ' rows with numbers 4 and 9 give catg "4,9" and group 2.
        For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1) Then
                If (catg = "") Then
                    catg = (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3))
                Else
                    catg = catg & "," & (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3))
                End If
                '---Select Account type
                If (accounttype = "") Then
                    accounttype = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2)
                Else
                    accounttype = accounttype & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2)
                End If
                i1 = i1 + 1
                group = group + 1
            End If
        Next i
        ' When no row is ticked, every row is taken. The ", " separator still forms a valid IN
        ' list, and accounttype is only searched with Contains, so its separator does not matter.
        If group = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If (catg = "") Then
                    catg = (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3))
                Else
                    catg = catg & ", " & (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3))
                End If
                '---Select Account type
                If (accounttype = "") Then
                    accounttype = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2)
                Else
                    accounttype = accounttype & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2)
                End If
                i1 = i1 + 1
            Next i
        End If

        '----2) Hqtr Wise
        reportwise = 0
        ' Row 1 ticked sets reportwise to 1, for the salesman routine. Row 2 ticked sets it to 2,
        ' for the HQtr dialog and routine. Neither gives 0, the plain listing. If both rows are
        ' ticked, row 1 wins.
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
            reportwise = 1
        Else
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
                reportwise = 2
            End If
        End If

        '--Registered / UnRegistered
        j = 0
        ' j takes 0, 1 or 2 from the tick flags in rows 1 and 2 of the first dialog's main grid.
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            j = 1
        Else
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                j = 2
            End If
        End If
        If j = -1 Then
            SQLStmt = "Registered,UnRegistered"
            mpic = "1"
            newline = "3000,1000"
            fields = "Select:"
            rstitle = "Registered / UnRegistered For Group A/c"
            Call Sk_LoadCusparty(SQLStmt, 1, fields, newline, mpic, 1, mcmd, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, rstitle, "", "", False)

            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                SK_FrmCusparty.Close()
                mcmd.Close()
                Exit Function
            End If
            group = 0
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                SK_FrmCusparty.Close()
                mcmd.Close()
                Exit Function
            End If

            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1) Then
                    If (catg1 = "") Then
                        catg1 = (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3))
                    Else
                        catg1 = catg1 & "," & (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3))
                    End If
                    i1 = i1 + 1
                    group = group + 1
                End If
            Next i
            If group = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If (catg1 = "") Then
                        catg1 = (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3))
                    Else
                        catg1 = catg1 & ", " & (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3))
                    End If
                    i1 = i1 + 1
                Next i
            End If
        End If


        ' Both flags stay 0 unless a Type choice below sets them to 1. They are then passed to the
        ' plain and HQtr report routines.
        err1 = 0 : err2 = 0
        captions = "Registered, UnRegistered"

        ' iif/isnull turns parties with no district into 'BLANK' with number '0', so they can
        ' still be picked. The left joins keep parties that have no matching district or group
        ' row, and the IN list limits the result to the chosen groups.
        If reportwise = 2 Then
            '2.1) HqtrWise
            SQLStmt = "select distinct iif(isnull(district.districtname),'BLANK',district.districtname) as districtname ,iif(isnull(district.districtno),'0',district.districtno)  " & _
            "from ((party left join district on district.districtno = party.partydistrict) left join groupaccount on groupaccount.groupaccno = party.accounttype) where accounttype in (" & catg & ")"
            mpic = "1"
            newline = "3000,1000"
            fields = "Select HQtr Name, HQtr No"
            rstitle = "Select HQtr Wise"
            ' The Type grid with Registered/UnRegistered is added only when the chosen group names
            ' include one of these two strings. Contains is a case-sensitive substring match on
            ' the joined names.
            If accounttype.Contains("PARTY(Sundry Deb)") Or accounttype.Contains("COMPANY(Sundry Cre)") Then
                Call Sk_LoadCusparty(SQLStmt, 0, fields, newline, mpic, 1, mcmd, 1, "", "", captions, 1, "Type", "2000", "1", 1, mcmd, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, rstitle, "", "", False)
            Else
                Call Sk_LoadCusparty(SQLStmt, 0, fields, newline, mpic, 1, mcmd, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, rstitle, "", "", False)
            End If

            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                SK_FrmCusparty.Close()
                mcmd.Close()
                Exit Function
            End If
            ' Ticked HQtr numbers from column 3 collect into catg1 by the same rule as the group
            ' selection: all rows are taken when none is ticked.
            group = 0

            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                SK_FrmCusparty.Close()
                mcmd.Close()
                Exit Function
            End If

            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1) Then
                    If (catg1 = "") Then
                        catg1 = (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3))
                    Else
                        catg1 = catg1 & "," & (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3))
                    End If
                    i1 = i1 + 1
                    group = group + 1
                End If
            Next i
            If group = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If (catg1 = "") Then
                        catg1 = (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3))
                    Else
                        catg1 = catg1 & ", " & (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3))
                    End If
                    i1 = i1 + 1
                Next i
            End If
            ' In this path the Type choices are on the HQtr dialog's second grid, rows 1 and 2.
            If accounttype.Contains("PARTY(Sundry Deb)") Or accounttype.Contains("COMPANY(Sundry Cre)") Then
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
                    err1 = 1 '---Registered
                End If
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
                    err2 = 1 '---Unregistered
                End If
            End If
        Else
            ' Without the HQtr step, a separate Type dialog is shown, and its flags are read from
            ' the main grid's rows 1 and 2.
            If accounttype.Contains("PARTY(Sundry Deb)") Or accounttype.Contains("COMPANY(Sundry Cre)") Then
                'Registered / UnRegistered
                Call Sk_LoadCusparty(captions, 1, "Type", "2000", "1", 1, mcmd, 1, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, rstitle, "", "", False)
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                    err1 = 1 '---Registered
                End If
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                    err2 = 1 '---Unregistered
                End If
            End If
        End If

        ' This covers a reject on whichever dialog was shown last.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_FrmCusparty.Close()
            mcmd.Close()
            Exit Function
        End If

        ' The dialog is closed only after all of its grids have been read.
        SK_FrmCusparty.Close()

        ' Each branch writes one DispRecord row at DispStack+1. For example, a DispStack of 3
        ' fills row 4, and 4 is handed back. Slots 0 to 7 hold the title tag, form, connection
        ' string, cdt1, cdt2, the class's ReportFromDate and EndDate as strings, and catg. Only
        ' this branch stores EndDate in slot 8 and catg in slot 9.
        If reportwise = 0 Then
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Account Group Listing" & "|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = cdt1
            DispRecord(DispStack, 4) = cdt2
            DispRecord(DispStack, 5) = CStr(ReportFromDate)
            DispRecord(DispStack, 6) = CStr(EndDate)
            DispRecord(DispStack, 7) = catg
            DispRecord(DispStack, 8) = CStr(EndDate)
            DispRecord(DispStack, 9) = catg
            Call PartyListGroupDetail(myform, constring, cdt1, cdt2, ReportFromDate, EndDate, catg, err1, err2, LoginOperator, RptMenuPath, RptLegend, CStr(letterformat))

        ElseIf reportwise = 2 Then
            ' The HQtr branch stores catg in slot 8 and sends both the group list and the HQtr
            ' list to the report.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Account Group Listing" & "|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = cdt1
            DispRecord(DispStack, 4) = cdt2
            DispRecord(DispStack, 5) = CStr(ReportFromDate)
            DispRecord(DispStack, 6) = CStr(EndDate)
            DispRecord(DispStack, 7) = catg
            DispRecord(DispStack, 8) = catg
            Call MR_PartyListGroupDetail(myform, constring, cdt1, cdt2, ReportFromDate, EndDate, catg, catg1, err1, err2, LoginOperator, RptMenuPath, RptLegend, CStr(letterformat))
        ElseIf reportwise = 1 Then
            ' The salesman branch takes no Registered/UnRegistered flags. catg1 is passed as it
            ' stands after the earlier steps.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Account Group Listing" & "|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = cdt1
            DispRecord(DispStack, 4) = cdt2
            DispRecord(DispStack, 5) = CStr(ReportFromDate)
            DispRecord(DispStack, 6) = CStr(EndDate)
            DispRecord(DispStack, 7) = catg
            DispRecord(DispStack, 8) = catg
            Call MR_SalesManGroupDetail(myform, constring, cdt1, cdt2, ReportFromDate, EndDate, catg, catg1, LoginOperator, RptMenuPath, RptLegend, CStr(letterformat))
        End If
        ' retval11 is a shared class collection that is cleared and refilled under keys "1" and
        ' "2". DispStack is passed ByVal, so the caller sees the new stack count only through this
        ' collection.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        ' The connection is closed only after the chosen report routine returns.
        mcmd.Close()
        Return retval11

    End Function
End Class
