' Offers seven kinds of rate report, or takes the kind straight from rptname, then runs one report
' routine for that kind. Before the routine runs, the function collects its inputs (party codes,
' sale or transfer-out flags, a date range) through the shared SK_FrmCusparty picker and
' Sk_CallDateDialog. For kinds 3 to 7 it first writes a row at DispRecord(DispStack + 1) holding
' the title, form, connection string, dates and options. The new stack count and the array are
' returned through retval11. A single ADODB connection, opened at the start, serves the picker
' queries and is closed before each Exit Function and before the final return.
Partial Public Class ReportEssReport2Net
    Public Function Form11RateList_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0, Optional ByVal rptname As Integer = 0)
        ' After any runtime error, execution carries on with the next statement, so callers never
        ' see an exception from this function and later steps still run.
        On Error Resume Next
        Dim mypack As New clsPmsErrorLog
        Dim mycon1 As New ADODB.Connection
        mycon1.Open(constring)
        ' myform is late-bound, so whatever form is passed must expose mshflexgrid1 and Label3;
        ' its grid and captions are emptied before the chosen report fills them.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.Text = ""
        Dim mystring, cWhere1, myinvtype, myinvname, myinvcode, myagtname As String

        Dim myimportrest As Boolean = False

        Dim iCtr1 As Object
        Dim iCtr, iCtr3, iCtr4, iCtr5 As Integer
        Dim mydt1, mydt2 As String
        Dim firstdt As Date
        Dim Rs1 As New ADODB.Recordset
        Dim Field1 As Integer
        ' If no picker row is ticked, Field1 stays 0, no branch below runs, and the function
        ' returns the stack count it was given with DispRecord unchanged.
        Field1 = 0
        ' A nonzero rptname skips the picker and picks the branch directly; only values 1 to 7
        ' match a branch.
        If rptname = 0 Then
            mystring = "|SL|ALL, PARTY, RATE DIFFERENCE, SALE ON DIFFERENCE RATE, RATE CHANGED SALE/TOUT, SALE RATE/MRP CHANGED TODAY, BLOCKED PRODUCT LIST"
            myinvtype = "SELECT TYPE"
            myinvname = "3500"
            myinvcode = "1"
            myagtname = "Select Invoice Type Report "
            ' The seven comma-separated labels in mystring line up, in order, with Field1 values 1
            ' to 7 below. The user's ticks are read back from SK_FrmCusparty's grids after the
            ' call.
            Sk_LoadCusparty(mystring, 1, myinvtype, myinvname, myinvcode, 2, mycon1, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, myagtname, "", "", False)
            ' A checked reject box ends the function without reaching the Return, so the caller
            ' gets Nothing instead of retval11.
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                mycon1.Close()
                Exit Function
            End If
            ' A grid with a single row has no option rows to read, so there is nothing to run.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then mycon1.Close() : Exit Function
            ' Column 1 holds the tick, and the first ticked row wins. For example, with rows 2 and
            ' 5 both ticked, Field1 becomes 2 and row 5 is ignored.
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                Field1 = 1
            Else
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                    Field1 = 2
                Else
                    If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(3, 1) = 1 Then
                        Field1 = 3
                    Else
                        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(4, 1) = 1 Then
                            Field1 = 4
                        Else
                            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(5, 1) = 1 Then
                                Field1 = 5
                            Else
                                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(6, 1) = 1 Then
                                    Field1 = 6
                                Else
                                    If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(7, 1) = 1 Then
                                        Field1 = 7
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Else
            Field1 = rptname
        End If

        If Field1 = 1 Then
            RateAnalysisAll(myform, constring, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
        ElseIf Field1 = 2 Then
            ' The LEFT JOIN keeps parties with no sales, and DISTINCT collapses the duplicate rows
            ' the join produces for parties with many sales.
            mystring = "SELECT DISTINCT party.pname,party.pcode FROM PARTY LEFT JOIN SALE ON SALE.PCODE=party.pcode WHERE PARTY.ACCOUNTTYPE=1 ORDER BY party.pname"
            myinvtype = "SELECT PARTY, PCODE"
            myinvname = "3000,2000"
            myinvcode = "1,1"
            myagtname = "Select Party Wise Report"
            Sk_LoadCusparty(mystring, 0, myinvtype, myinvname, myinvcode, 1, mycon1, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, myagtname, "", "", False)
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                mycon1.Close()
                Exit Function
            End If
            iCtr = 0
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then mycon1.Close() : Exit Function
            ' Builds a comma-separated list from column 3 of each ticked row. For example, ticked
            ' rows holding A1 and B7 give "A1,B7".
            For iCtr1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(iCtr1, 1) = 1 Then
                    ' cWhere1 starts as Nothing, which VB treats as equal to "", so the first
                    ' value is added without a leading comma.
                    If cWhere1 = "" Then
                        cWhere1 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(iCtr1, 3)
                    Else
                        cWhere1 = cWhere1 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(iCtr1, 3)
                    End If
                    iCtr3 = iCtr3 + 1
                    iCtr = iCtr + 1
                End If
            Next iCtr1
            ' If no row was ticked, every row's column 3 value goes into the list, so the report
            ' covers all listed parties.
            If iCtr = 0 Then
                For iCtr1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If cWhere1 = "" Then
                        cWhere1 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(iCtr1, 3)
                    Else
                        cWhere1 = cWhere1 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(iCtr1, 3)
                    End If
                    iCtr3 = iCtr3 + 1
                Next iCtr1
            End If
            RateAnalysisAllParty(myform, constring, cWhere1, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
        ElseIf Field1 = 3 Then
            ' ReportFromDate and EndDate are not declared here. They start from the caller's dates
            ' and are then read back as the range for the report.
            ReportFromDate = cddt1
            EndDate = cddt2
            ' Without the universal report date, the company table's yearfrom and yearto are
            ' loaded and used whenever either incoming date is unset. The date dialog is then
            ' shown in every case on this path.
            If UseReportDateUniv = False Then
                mystring = "SELECT yearfrom, yearto,prefix From company"
                Rs1.Open(mystring, mycon1, 3, -1)
                ' Comparing a Date to "12:00:00 AM" converts the string to midnight of the default
                ' date, so this test catches a Date that was never assigned.
                If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                    ReportFromDate = Rs1.Fields("yearfrom").Value
                    ReportFromDate.AddDays(-1)
                    EndDate = Rs1.Fields("yearto").Value
                    ReportFromDate.AddDays(1)
                    firstdt = Rs1.Fields("yearfrom").Value
                    ReportFromDate.AddDays(-1)
                Else
                    ReportFromDate = cddt1
                    EndDate = cddt2
                End If
                ' The recordset is closed before the dialog so that Rs1 can be opened again by a
                ' later call.
                Rs1.Close()
                ' A dialog result of 5 ends the function, and the connection is closed first.
                If Sk_CallDateDialog(constring, 0) = 5 Then mycon1.Close() : Exit Function
            Else
                ' With the universal report date, the dialog only appears when one of the dates is
                ' unset; otherwise the caller's range is used as given.
                If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                    If Sk_CallDateDialog(constring, 0) = 5 Then mycon1.Close() : Exit Function
                End If
            End If
            ' The escaped slashes force a literal "/" whatever the culture's date separator is.
            ' For example, the fifth of March formats as "03/05/" followed by the four-digit year.
            mydt1 = Format(ReportFromDate, "MM\/dd\/yyyy")
            mydt2 = Format(EndDate, "MM\/dd\/yyyy")
            cddt1 = ReportFromDate
            cddt2 = EndDate
            mystring = "|SL|SALE, TRANSFEROUT"
            myinvtype = "SELECT TYPE"
            myinvname = "3000"
            myinvcode = "1"
            Dim myinvtype1, myinvname1, myinvname_2, myinvcode1 As Object
            myinvtype1 = "Batch With Different Rate"
            myinvname_2 = "SELECT:"
            myinvname1 = "3000"
            myinvcode1 = "1"
            myagtname = "Select Invoice Type For Report"
            ' This call adds a second grid with the single option "Batch With Different Rate". A
            ' tick in its first row sets myimportrest.
            Sk_LoadCusparty(mystring, 1, myinvtype, myinvname, myinvcode, 1, mycon1, 0, "", "", myinvtype1, 1, myinvname_2, myinvname1, myinvcode1, 1, mycon1, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, myagtname, "", "", False)

            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                mycon1.Close()
                Exit Function
            End If
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
                myimportrest = True
            End If

            ' Rows 1 and 2 of the first grid match SALE and TRANSFEROUT in mystring. Each tick
            ' becomes a 1 in iCtr4 or iCtr5, and an unticked row leaves it at 0.
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                iCtr4 = 1
            End If
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                iCtr5 = 1
            End If
            ' All picker values have been read into locals at this point, so the form can be
            ' closed before the report runs.
            SK_FrmCusparty.Close()


            ' DispStack arrives ByVal, so the incremented count reaches the caller only through
            ' retval11. DispRecord is an array and so a reference type, which means these writes
            ' land in the caller's array. The title becomes "Analysis Rate List|PMS|3".
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Analysis Rate List" & "|PMS|" & 3
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            ' Columns 3 and 4 hold the range as text, columns 5 and 6 the MM/dd/yyyy forms, and
            ' columns 7 and 8 the SALE and TRANSFEROUT flags.
            DispRecord(DispStack, 3) = CStr(ReportFromDate)
            DispRecord(DispStack, 4) = CStr(EndDate)
            DispRecord(DispStack, 5) = mydt1
            DispRecord(DispStack, 6) = mydt2
            DispRecord(DispStack, 7) = CStr(iCtr4)
            DispRecord(DispStack, 8) = CStr(iCtr5)
            If myimportrest = True Then
                CreditReportAgtPur(myform, constring, ReportFromDate, EndDate, mydt1, mydt2, iCtr4, iCtr5, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
            Else
                CreditReportAgtPur(myform, constring, ReportFromDate, EndDate, mydt1, mydt2, iCtr4, iCtr5, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
            End If
        ElseIf Field1 = 4 Then
            ReportFromDate = cddt1
            EndDate = cddt2
            If UseReportDateUniv = False Then
                mystring = "SELECT yearfrom, yearto,prefix From company"
                Rs1.Open(mystring, mycon1, 3, -1)
                If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                    ReportFromDate = Rs1.Fields("yearfrom").Value
                    ReportFromDate.AddDays(-1)
                    EndDate = Rs1.Fields("yearto").Value
                    ReportFromDate.AddDays(1)
                    firstdt = Rs1.Fields("yearfrom").Value
                    ReportFromDate.AddDays(-1)
                Else
                    ReportFromDate = cddt1
                    EndDate = cddt2
                End If
                Rs1.Close()
                If Sk_CallDateDialog(constring, 0) = 5 Then mycon1.Close() : Exit Function
            Else
                If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                    If Sk_CallDateDialog(constring, 0) = 5 Then mycon1.Close() : Exit Function
                End If
            End If
            mydt1 = Format(ReportFromDate, "MM\/dd\/yyyy")
            mydt2 = Format(EndDate, "MM\/dd\/yyyy")
            cddt1 = ReportFromDate : cddt2 = EndDate
            mystring = "|SL|SALE, TRANSFEROUT"
            myinvtype = "SELECT TYPE"
            myinvname = "3000"
            myinvcode = "1"
            myagtname = "Select Invoice Type Report"
            Sk_LoadCusparty(mystring, 1, myinvtype, myinvname, myinvcode, 1, mycon1, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, myagtname, "", "", False)
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                mycon1.Close()
                Exit Function
            End If
            Dim myitem As String
            ' And binds tighter than Or, so this reads as "both ticked, or neither ticked". In
            ' either case the report covers both types.
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0 Then
                myitem = "Both"
            Else
                ' Exactly one row is ticked here. For example, row 1 ticked and row 2 not gives
                ' "Distribution".
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                    myitem = "Distribution"
                Else
                    If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                        myitem = "TransferOut"
                    End If
                End If
            End If
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Analysis Rate List" & "|PMS|" & 3
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(ReportFromDate)
            DispRecord(DispStack, 4) = CStr(EndDate)
            DispRecord(DispStack, 5) = mydt1
            DispRecord(DispStack, 6) = mydt2
            ' Column 7 stores the type word that is also handed to SK_disttoutreportratecompare.
            DispRecord(DispStack, 7) = myitem
            SK_disttoutreportratecompare(myform, constring, ReportFromDate, EndDate, mydt1, mydt2, myitem, LoginOperator, RptMenuPath, RptLegend, LetterFormat)

        ElseIf Field1 = 5 Then
            ReportFromDate = cddt1
            EndDate = cddt2
            If UseReportDateUniv = False Then
                mystring = "SELECT yearfrom, yearto,prefix From company"
                Rs1.Open(mystring, mycon1, 3, -1)
                If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                    ReportFromDate = Rs1.Fields("yearfrom").Value
                    ReportFromDate.AddDays(-1)
                    EndDate = Rs1.Fields("yearto").Value
                    ReportFromDate.AddDays(1)
                    firstdt = Rs1.Fields("yearfrom").Value
                    ReportFromDate.AddDays(-1)
                Else
                    ReportFromDate = cddt1
                    EndDate = cddt2
                End If
                Rs1.Close()
                If Sk_CallDateDialog(constring, 0) = 5 Then mycon1.Close() : Exit Function
            Else
                If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                    If Sk_CallDateDialog(constring, 0) = 5 Then mycon1.Close() : Exit Function
                End If
            End If

            mydt1 = Format(ReportFromDate, "MM\/dd\/yyyy")
            mydt2 = Format(EndDate, "MM\/dd\/yyyy")
            cddt1 = ReportFromDate
            cddt2 = EndDate
            mystring = "|SL|SALE, TRANSFEROUT"
            myinvtype = "SELECT TYPE"
            myinvname = "3000"
            myinvcode = "1"

            Dim myinvtype1, myinvname1, myinvname_2, myinvcode1 As String
            ' The second grid lists parties with accounttype 2, ordered by name.
            myinvtype1 = "SELECT pname,pcode from party where accounttype=2 order by pname"
            myinvname1 = "PNAME,PCODE"
            myinvcode1 = "3000,1000"
            myinvname_2 = "1,1"

            myagtname = "Select Invoice Type Party Wise Report"
            Sk_LoadCusparty(mystring, 1, myinvtype, myinvname, myinvcode, 1, mycon1, 1, "", "", myinvtype1, 0, myinvname1, myinvcode1, myinvname_2, 1, mycon1, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, myagtname, "", "", False)
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                mycon1.Close()
                Exit Function
            End If
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then mycon1.Close() : Exit Function
            ' The same tick logic as the previous branch, expressed as a number: 3 for both or
            ' neither, 1 for row 1 only, 2 for row 2 only.
            Dim myitem As Integer
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0 Then
                myitem = 3
            Else
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                    myitem = 1
                Else
                    If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                        myitem = 2
                    End If
                End If
            End If
            iCtr = 0
            ' An empty party grid ends the function before any DispRecord row is written.
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then mycon1.Close() : Exit Function
            ' Party codes from column 3 of the second grid are gathered the same way as in the
            ' PARTY branch, and every party is taken when none is ticked.
            For iCtr1 = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(iCtr1, 1) = 1 Then
                    If cWhere1 = "" Then
                        cWhere1 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(iCtr1, 3)
                    Else
                        cWhere1 = cWhere1 & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(iCtr1, 3)
                    End If
                    iCtr = iCtr + 1
                End If
            Next iCtr1
            If iCtr = 0 Then
                For iCtr1 = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If cWhere1 = "" Then
                        cWhere1 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(iCtr1, 3)
                    Else
                        cWhere1 = cWhere1 & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(iCtr1, 3)
                    End If
                Next iCtr1
            End If


            DispStack = DispStack + 1
            ' This branch titles its row "RATE LIST|PMS|3". Column 7 holds the type number and
            ' column 8 the comma-separated party codes.
            DispRecord(DispStack, 0) = "RATE LIST" & "|PMS|" & 3
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(ReportFromDate)
            DispRecord(DispStack, 4) = CStr(EndDate)
            DispRecord(DispStack, 5) = mydt1
            DispRecord(DispStack, 6) = mydt2
            DispRecord(DispStack, 7) = CStr(myitem)
            DispRecord(DispStack, 8) = cWhere1
            SK_DiffSaleRateReport_090609(myform, constring, ReportFromDate, EndDate, mydt1, mydt2, myitem, cWhere1, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
        ElseIf Field1 = 6 Then
            ReportFromDate = cddt1
            EndDate = cddt2
            ' The date range is chosen by the same rules as in the earlier branches, but no picker
            ' follows, so only the range reaches the report.
            If UseReportDateUniv = False Then
                mystring = "SELECT yearfrom, yearto,prefix From company"
                Rs1.Open(mystring, mycon1, 3, -1)
                If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                    ReportFromDate = Rs1.Fields("yearfrom").Value
                    ReportFromDate.AddDays(-1)
                    EndDate = Rs1.Fields("yearto").Value
                    ReportFromDate.AddDays(1)
                    firstdt = Rs1.Fields("yearfrom").Value
                    ReportFromDate.AddDays(-1)
                Else
                    ReportFromDate = cddt1
                    EndDate = cddt2
                End If
                Rs1.Close()
                If Sk_CallDateDialog(constring, 0) = 5 Then mycon1.Close() : Exit Function
            Else
                If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                    If Sk_CallDateDialog(constring, 0) = 5 Then mycon1.Close() : Exit Function
                End If
            End If

            mydt1 = Format(ReportFromDate, "MM\/dd\/yyyy")
            mydt2 = Format(EndDate, "MM\/dd\/yyyy")
            cddt1 = ReportFromDate
            cddt2 = EndDate
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Analysis Rate List" & "|PMS|" & 3
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(ReportFromDate)
            DispRecord(DispStack, 4) = CStr(EndDate)
            DispRecord(DispStack, 5) = mydt1
            DispRecord(DispStack, 6) = mydt2
            Sk_ProdRateChanged_090609(myform, constring, ReportFromDate, EndDate, mydt1, mydt2, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
        ElseIf Field1 = 7 Then
            ' No date prompt runs in this branch, so columns 3 and 4 record whatever
            ' ReportFromDate and EndDate already hold; the report call itself takes no dates.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Analysis Rate List" & "|PMS|" & 3
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(ReportFromDate)
            DispRecord(DispStack, 4) = CStr(EndDate)

            SK_BlockedProductList_090609(myform, constring, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
        End If

        ' retval11 is one shared object that is cleared on each call. A caller still holding the
        ' object from an earlier call will see it emptied and refilled with this call's two
        ' entries.
        retval11.Clear()
        ' The first entry is the updated stack count and the second is the record array.
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        mycon1.Close()
        Return retval11
    End Function
End Class
