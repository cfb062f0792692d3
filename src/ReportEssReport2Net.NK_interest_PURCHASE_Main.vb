' Collects the date range and report choices for a purchase interest report, runs the report, and
' records the request on a display stack. Dates come from the caller, the company year row or
' Sk_CallDateDialog, and they are kept in the class-level ReportFromDate and EndDate.
' Sk_LoadCusparty then shows three selection grids on SK_FrmCusparty: invoice type, party and
' interest type. The checked rows there become an invoice-type code, a comma list of party codes
' and an interest code. These values are stored in DispRecord at the next stack slot and passed to
' NK_interest_PURCHASE. The stack index and records go back through retval11.
Partial Public Class ReportEssReport2Net

    Public Function NK_interest_PURCHASE_Main(myform As Object, constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional LetterFormat As Integer = 0)
        ' With this in force, a runtime error moves execution to the next statement, so a failed
        ' query or grid read does not stop the function.
        On Error Resume Next
        Dim objError As New clsPmsErrorLog
        Dim objEssReportBuss As New ADODB.Connection
        objEssReportBuss.Open(constring)
        ' Empties the form's grid, label and caption so no output from an earlier report stays
        ' visible while choices are made.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        myform.label3.text = ""
        myform.text = ""
        Dim Date1 As Date
        Dim A_Isusername, A_Isusername1 As String
        Dim DsplyType, DsplyType1 As String
        Dim Legend As String
        Dim d_ord1, d_ordwid1, d_ordprec1 As String
        Dim d_rec, d_rec1 As String
        Dim SelectField As String
        Dim Dsply, Dsply1 As String
        Dim FromDate, ToDate As String
        Dim NOPart As String
        Dim cnt As Integer
        Dim Part As Integer
        Dim SimpleIntDec As Integer
        Dim substringd As Integer
        Dim Invtypeall As Integer
        Dim i

        Dim rs As New ADODB.Recordset

        ReportFromDate = cddt1
        EndDate = cddt2

        Dim rsCompany As ADODB.Recordset
        ' A date equal to "12:00:00 AM" is what an unset Date holds, so it counts as missing here.
        ' In this branch the company year fills both ends in that case. Date1 is set only on that
        ' path and otherwise keeps its default value.
        If UseReportDateUniv = False Then
            rsCompany = New ADODB.Recordset
            d_rec = "SELECT yearfrom, yearto,prefix From company"
            rsCompany.Open(d_rec, objEssReportBuss, ADODB.CursorTypeEnum.adOpenStatic)
            If Not IsDate(ReportFromDate) Or ReportFromDate = CDate("12:00:00 AM") Or (Not IsDate(EndDate) Or EndDate = CDate("12:00:00 AM")) Then
                ReportFromDate = CDate(rsCompany.Fields("yearfrom").Value)
                ReportFromDate.AddDays(-1)
                EndDate = CDate(rsCompany.Fields("yearto").Value)
                ReportFromDate.AddDays(1)
                Date1 = CDate(rsCompany.Fields("yearfrom").Value)
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            rsCompany.Close()
            ' On this path Sk_CallDateDialog is always called, but in the Else branch only when a
            ' date is missing. A return of 5 in either case closes the connection and ends the
            ' function with no result.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                objEssReportBuss.Close()
                Exit Function
            End If
        Else
            If Not IsDate(ReportFromDate) Or ReportFromDate = CDate("12:00:00 AM") Or (Not IsDate(EndDate) Or EndDate = CDate("12:00:00 AM")) Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    objEssReportBuss.Close()
                    Exit Function
                End If
            End If
        End If
        ' The escaped slashes are written as literal "/" whatever the culture, so 1 April 2023
        ' becomes "04/01/2023".
        FromDate = Format(ReportFromDate, "MM\/dd\/yyyy")
        ToDate = Format(EndDate, "MM\/dd\/yyyy")
        ' cddt1 and cddt2 are ByVal, so these assignments change only the local copies.
        cddt1 = ReportFromDate
        cddt2 = EndDate

        cnt = 1

        d_rec = "|SL|PURCHASE, TRANSFERIN"
        A_Isusername = "SELECT TYPE"
        DsplyType = "3500"
        DsplyType1 = "1"
        ' Only parties with accounttype 2 are offered, sorted by name, and the party code comes
        ' from the second column.
        A_Isusername1 = "select party.pname as pname, party.pcode as pcode from party where party.accounttype=2 order by pname"
        d_ord1 = "PARTY NAME, PARTY CODE"
        d_ordwid1 = "3500,2000"
        d_ordprec1 = "1,1"
        d_rec1 = "|SL|SIMPLE INTEREST, COMPOUND INTEREST"
        SelectField = "SELECT INTEREST"
        Dsply = "3500"
        Dsply1 = "1"
        Legend = " Select Invoice Type Party Wise "

        Sk_LoadCusparty(d_rec, 1, A_Isusername, DsplyType, DsplyType1, 1, objEssReportBuss, 0, "", "", A_Isusername1, 0, d_ord1, d_ordwid1, DsplyType1, 1, objEssReportBuss, d_rec1 _
        , 1, SelectField, Dsply, Dsply1, 2, objEssReportBuss, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, Legend, "", "", False)

        ' A rejected dialog closes the connection and returns Nothing.
        If (SK_FrmCusparty.cbCheckReject.Checked = True) Then

            objEssReportBuss.Close()
            Exit Function

        Else
            ' Invtypeall is 3 when rows 1 and 2 are both checked or both unchecked. Otherwise it
            ' is 1 for row 1 alone and 2 for row 2 alone.
            If (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0) Then
                Invtypeall = 3
            Else
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                    Invtypeall = 1
                ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                    Invtypeall = 2
                End If
            End If
            Part = 0

            ' A party grid with only its header row means there is nothing to report on.
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then objEssReportBuss.Close() : Exit Function
            ' Column 3 of each checked row is added to a comma list, so checked codes P1 and P7
            ' give "P1,P7", and Part counts those rows.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If (SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1) Then
                    If NOPart = "" Then
                        NOPart = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    Else
                        NOPart = NOPart & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    End If
                    Part = Part + 1
                    SimpleIntDec = SimpleIntDec + 1
                End If
            Next

            ' When no party is checked, every listed party code is included.
            If Part = 0 Then

                For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If NOPart = "" Then
                        NOPart = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    Else
                        NOPart = NOPart & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    End If
                    SimpleIntDec = SimpleIntDec + 1
                Next

            End If
            ' Row 1 takes precedence when both interest rows are checked. If neither is checked,
            ' substringd stays 0.
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
                substringd = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
                substringd = 2
            End If
            If NOPart = "" Then objEssReportBuss.Close() : Exit Function
            ' The array parameter refers to the caller's array, so these element writes are
            ' visible to the caller. DispStack is ByVal and reaches the caller only through
            ' retval11.
            DispStack = DispStack + 1
            ' Slot 0 holds the title, the "PMS" tag and 5, joined by "|". Slots 1 to 10 keep every
            ' argument needed to run the report again.
            DispRecord(DispStack, 0) = "COMPANY WISE DUE DATE INTEREST" & "|" & "PMS" & "|" & CStr(5)
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = FromDate
            DispRecord(DispStack, 4) = ToDate
            DispRecord(DispStack, 5) = CStr(ReportFromDate)
            DispRecord(DispStack, 6) = CStr(EndDate)
            DispRecord(DispStack, 7) = CStr(Invtypeall)
            DispRecord(DispStack, 8) = NOPart
            DispRecord(DispStack, 9) = CStr(substringd)
            DispRecord(DispStack, 10) = CStr(Date1)

            If IsDBNull(NOPart) Or NOPart = "" Then
                Exit Function
            End If
            NK_interest_PURCHASE(myform, constring, CStr(FromDate), CStr(ToDate), ReportFromDate, EndDate, Invtypeall, NOPart, substringd, Date1, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
            ' Key "1" carries the new stack index and key "2" the record array, so the caller can
            ' refresh its own copies.
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            objEssReportBuss.Close()

            Return retval11
        End If
    End Function
End Class
