' Builds a clearing-date report for money receipts, vouchers and journals. It settles the date
' range from the arguments, the company year or a date dialog. It collects party codes used in
' those detail tables and shows a selection form for type, clearance option and party. It then
' reads the ticks off that form's grids and passes them to K_Report_AllClear. The same arguments
' are recorded in the next DispRecord row, and DispStack and DispRecord are returned together in
' retval11.
Imports ADODB
Imports NorneNor.SK_ModGlobal
Imports NorneNor.SK_ModReport

Partial Public Class ReportEssReport2Net

    Public Function K_Report_AllClear_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement below is skipped and execution carries on with the next one, so
        ' later steps can run on values an earlier step never set.
        On Error Resume Next

        Dim log1 As New clsPmsErrorLog
        Dim MainConnection As New ADODB.Connection
        MainConnection.Open(constring)
        ' Empties the caller's grid, label and caption before anything is loaded.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""

        Dim SelectAfter As String
        Dim Rec As New ADODB.Recordset

        Dim rsprefix As ADODB.Recordset
        Dim selection As String
        Dim YearFrom As Date

        ' The module-level dates are the ones every later step reads; the cddt1/cddt2 arguments
        ' only seed them here.
        Module1.ReportFromDate = cddt1
        Module1.EndDate = cddt2

        If UseReportDateUniv = False Then

            rsprefix = New ADODB.Recordset
            selection = "SELECT yearfrom, yearto,prefix From company"
            rsprefix.Open(selection, MainConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            ' An unset Date equals the time-only literal "12:00:00 AM", so this is true when
            ' either bound is missing; the company's year limits are then used instead.
            If IsDate(Module1.ReportFromDate) = False Or Module1.ReportFromDate = "12:00:00 AM" Or (IsDate(Module1.EndDate) = False Or Module1.EndDate = "12:00:00 AM") Then
                Module1.ReportFromDate = rsprefix.Fields("yearfrom").Value
                Module1.ReportFromDate.AddDays(-1)
                Module1.EndDate = rsprefix.Fields("yearto").Value
                Module1.ReportFromDate.AddDays(1)
                YearFrom = rsprefix.Fields("yearfrom").Value
                Module1.ReportFromDate.AddDays(-1)

            Else

                Module1.ReportFromDate = cddt1
                Module1.EndDate = cddt2

            End If
            rsprefix.Close()

            ' A dialog result of 5 ends the function with no report, closing the connection first.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                MainConnection.Close()
                Exit Function
            End If

        Else

            ' When UseReportDateUniv is set, the company table is skipped and the dialog opens
            ' only if a bound is missing.
            If IsDate(Module1.ReportFromDate) = False Or Module1.ReportFromDate = "12:00:00 AM" Or (IsDate(Module1.EndDate) = False Or Module1.EndDate = "12:00:00 AM") Then

                If Sk_CallDateDialog(constring, 0) = 5 Then
                    MainConnection.Close()
                    Exit Function

                End If


            End If


        End If

        Dim SD As String
        Dim ED As String

        ' ED receives the start date and SD the end date, both as MM/dd/yyyy text, e.g.
        ' 04/01/2023.
        ED = Format(Module1.ReportFromDate, "MM\/dd\/yyyy")
        SD = Format(Module1.EndDate, "MM\/dd\/yyyy")

        ' Copies the possibly replaced dates back into the ByVal parameters; the caller's
        ' variables are unchanged.
        cddt1 = Module1.ReportFromDate
        cddt2 = Module1.EndDate
        If Not IsDate(Module1.ReportFromDate) Then
            Exit Function

        End If

        If Not IsDate(Module1.EndDate) Then
            Exit Function


        End If


        SelectAfter = "|SL|Money Receipt,Voucher,Journal"

        Dim ChkClearance As String

        ChkClearance = "|SL|Transaction Having Clearing Date,Transaction Not Having Clearing Date,Clearing Date In Range,To Be Deposit/Withdraw Date"

        Dim TitleModule1 As String
        Dim strTitleConPCode As String
        Dim strTitleCon4 As String
        Dim ssSQLTitle As String
        Dim PCodeTitle As String

        TitleModule1 = "Select Type"
        strTitleConPCode = "3000"
        strTitleCon4 = "1"
        ' UNION removes duplicates, so each pcode appears once across the three detail tables.
        ssSQLTitle = "select pcode from moneydetail union select distinct(pcode) from journaldetail union select distinct(pcode) from voucherdetail"
        Rec = Nothing
        Rec = New ADODB.Recordset
        Rec.Open(ssSQLTitle, MainConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        If Rec.RecordCount > 0 Then

            While Not Rec.EOF

                ' Joins the codes as a comma list for the IN clause below, e.g. rows 12 and 40
                ' give "12,40"; CLng strips any fractional or padded form.
                If PCodeTitle = "" Then
                    PCodeTitle = CStr(CLng(Rec.Fields("pcode").Value))
                Else
                    PCodeTitle = PCodeTitle & "," & CLng(Rec.Fields("pcode").Value)
                End If

                Rec.MoveNext()
            End While


        End If

        Dim ssSQLPName As String
        ssSQLPName = "select pname,pcode  from party where pcode in(" & PCodeTitle & ") and accounttype=17 order by pname"


        Dim tmode As String

        tmode = "Select Invoice Type Party Wise Report"

        ' Shows SK_FrmCusparty with the type list, the four clearance options and the party query;
        ' the grids read next hold its ticks in column 1.
        Sk_LoadCusparty(SelectAfter, 1, TitleModule1, strTitleConPCode, strTitleCon4, 1, MainConnection, 0, "", "", ChkClearance, 1, "Select Type ", "3000", "1", 2, MainConnection, ssSQLPName, 0, "Select Party ", "2500,1000", "1,1", 2, MainConnection, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, tmode, "", "", False)

        Dim PartyName As String
        Dim p As Object

        ' When the reject box is ticked, the form and connection are closed and the function
        ' returns without a value.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_FrmCusparty.Close()
            MainConnection.Close()
        Else

            ' Collects the grid row numbers of ticked types, e.g. rows 1 and 3 give "1,3,".
            For p = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(p, 1) = 1 Then
                    PartyName = PartyName & p & ","
                End If
            Next

            ' With nothing ticked, every row is taken, e.g. "1,2,3,".
            If PartyName = "" Then
                For p = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    PartyName = PartyName & p & ","
                Next
            End If
            ' Drops the trailing comma before splitting into an array.
            PartyName = Mid(PartyName, 1, Len(PartyName) - 1)
            Dim Param11Array() As Object
            Param11Array = Split(PartyName, ",")

            Dim AL1 As String

            ' The four checks run in order, so the last ticked option wins; AL1 becomes its
            ' zero-based index, e.g. only row 3 ticked gives 2.
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
                AL1 = 0
            End If

            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
                AL1 = 1
            End If

            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(3, 1) = 1 Then
                AL1 = 2
            End If

            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(4, 1) = 1 Then
                AL1 = 3
            End If

            Dim ss As String


            ' Same order as AL1, so ss names the option whose index AL1 holds.
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
                ss = "Transaction Having Clearing Date"
            End If

            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
                ss = "Transaction Not Having Clearing Date"
            End If

            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(3, 1) = 1 Then
                ss = "Clearing Date In Range"
            End If

            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(4, 1) = 1 Then
                ss = "To Be Deposit/Withdraw Date"
            End If


            Dim SS1 As String

            Dim q As Object

            SS1 = ""
            ' Only one party is kept: column 3 of the last ticked row.
            For q = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(q, 1) = 1 Then
                    SS1 = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(q, 3)
                End If
            Next

            ' Without a ticked party the report cannot run, so the user is told and the function
            ' ends.
            If SS1 = "" Then
                MsgBox("Select Party First" & " !!!")
                SK_FrmCusparty.Close()
                MainConnection.Close()
                Exit Function
            End If

            SK_FrmCusparty.Close()
            ' Takes the next DispRecord row; slot 0 holds a title string, and slots 1 to 12 hold
            ' the arguments passed to K_Report_AllClear below, in the same order.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "CLEAR DATE REPORT" & "|" & "PMS" & "|" & 3

            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(Module1.ReportFromDate)
            DispRecord(DispStack, 4) = CStr(Module1.EndDate)
            DispRecord(DispStack, 5) = ED
            DispRecord(DispStack, 6) = SD
            DispRecord(DispStack, 7) = AL1
            DispRecord(DispStack, 8) = ss
            DispRecord(DispStack, 9) = PCodeTitle
            DispRecord(DispStack, 10) = PartyName
            DispRecord(DispStack, 11) = Param11Array
            DispRecord(DispStack, 12) = SS1

            ' SS1 is converted to Long here, so column 3 of the party grid must hold a number.
            K_Report_AllClear(myform, constring, Module1.ReportFromDate, Module1.EndDate, ED, SD, CInt(AL1), ss, PCodeTitle, PartyName, Param11Array, CLng(SS1), LoginOperator)
            retval11.Clear()
            ' DispStack is a ByVal argument, so its new value reaches the caller only through this
            ' collection, under key "1".
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            MainConnection.Close()
            Return retval11

        End If

    End Function

End Class
