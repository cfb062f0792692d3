' Runs a salesman-wise sales report. It opens an ADO connection, settles the report date range
' from the arguments, the company year or a date dialog, and reads the sale and transfer-out
' prefix words from Parameter. It then uses the shared SK_FrmCusparty dialog up to twice: first to
' pick invoice types, salesmen and the HQ option, then to pick load bill numbers and HQs. Only
' when the HQ option is ticked does it push the choices onto DispRecord and call
' Sk_SalesmanSaleReport_250310. The stack is returned in retval11. Fast_Main is the same path with
' fast mode forced on.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Collections.Specialized
Imports ADODB
Partial Public Class ReportEssReport2Net



    Public Function Sk_SalesmanSaleReport_250310_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0, Optional ByVal pmsUseFastMode As Boolean = False) As Object
        ' Any runtime error is skipped and the next statement runs, so a failed connection, query
        ' or grid read leaves values empty instead of raising.
        On Error Resume Next
        Dim objErrorLog As New clsPmsErrorLog
        Dim Adocn As New ADODB.Connection
        ' This connection is closed at Lab1 on every path, including the cancel paths that jump
        ' there.
        Adocn.Open(constring)
        ' The caller's grid is cut to zero rows and columns, and its label and caption are blanked
        ' before any dialog appears.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0

        myform.Label3.Text = ""
        myform.text = ""

        Dim SaleReportWord As String
        Dim ToutReportWord As String
        Dim rssaleword As New ADODB.Recordset

        Dim sql4 As String
        Dim Pmsg, locstr As String
        Dim hqrlocstr As String
        Dim i, wordyes As Integer
        Dim str As String


        Dim temp, tempstr, tempstr1 As String
        Dim recstring, recstring1 As String
        Dim aord_locnamestr, aord_partynamestr As String
        Dim frtyp_no As Integer
        Dim hqnames As Integer
        Dim hqstr, salemname, SaleOptionWord, tmp As String
        Dim tempd As String
        Dim rdp As Integer
        Dim pmsUniSql1, OptionReportTitle As String

        Dim rsinvodet As ADODB.Recordset

        ' ReportFromDate and EndDate are not declared in this method. They are written here before
        ' any date dialog and read back after it.
        ReportFromDate = cddt1
        EndDate = cddt2
        Dim callDialogResult As Object


        ' With UseReportDateUniv False the date dialog is always shown, seeded with the company
        ' year when either passed date is unset. Otherwise the dialog appears only when a date is
        ' missing.
        If UseReportDateUniv = False Then

            Dim pdate As Date
            Dim rsCompany As New ADODB.Recordset

            pmsUniSql1 = "SELECT yearfrom, yearto,prefix From company"
            ' Cursor type 3 and lock -1 are the ADO static cursor and unspecified lock.
            rsCompany.Open(pmsUniSql1, Adocn, 3, -1)

            ' A date equal to "12:00:00 AM" counts as unset.
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                ReportFromDate = rsCompany.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = rsCompany.Fields("yearto").Value
                ReportFromDate.AddDays(1)
                pdate = rsCompany.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            rsCompany.Close()
            callDialogResult = Sk_CallDateDialog(constring, 0)
            ' A dialog result of 5 jumps past the return assignment, so the function returns
            ' Nothing.
            If callDialogResult = 5 Then GoTo Lab1
        Else
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                callDialogResult = Sk_CallDateDialog(constring, 0)
                If callDialogResult = 5 Then GoTo Lab1
            End If
        End If

        ''invoice date range in string**************
        Dim rp_fromdate, rp_todate As String
        ' The escaped slashes keep a literal "/" whatever the locale separator, for use inside
        ' #...# SQL date literals. 5 March 2024 becomes "03/05/2024".
        rp_fromdate = Format(ReportFromDate, "MM\/dd\/yyyy")
        rp_todate = Format(EndDate, "MM\/dd\/yyyy")
        ' cddt1 and cddt2 are ByVal, so these assignments change only the local copies.
        cddt1 = ReportFromDate
        cddt2 = EndDate


        rssaleword = Nothing
        rssaleword = New ADODB.Recordset
        ' Only the first row of Parameter is read.
        rssaleword.Open("Select * From Parameter", Adocn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' The word is wrapped as a quoted SQL literal with a trailing hyphen, so "INV" becomes
        ' 'INV-'. A NULL gives ''.
        If IsDBNull(rssaleword.Fields("SaleReportWord").Value) = False Then
            SaleReportWord = "'" & rssaleword.Fields("SaleReportWord").Value & "-" & "'"
        Else
            SaleReportWord = "''"
        End If
        If IsDBNull(rssaleword.Fields("ToutReportWord").Value) = False Then
            ToutReportWord = "'" & rssaleword.Fields("ToutReportWord").Value & "-" & "'"
        Else
            ToutReportWord = "''"
        End If
        If IsNothing(rssaleword) = False Then
            If rssaleword.State = 1 Then rssaleword.Close()
            rssaleword = Nothing
        End If

        ' These arguments configure the first dialog. Its answers are read back from three grids:
        ' rows 1 and 2 of MSHFlexGrid1 as the two invoice types, MSHFlexGrid2 as salesmen (parties
        ' of accounttype 30), and row 1 of MSHFlexGrid3 as the HQ option.
        str = "|SL|DISTRIBUTION,TRANSFEROUT"

        tempstr = "SELECT"
        recstring = "3000"
        temp = "1"
        sql4 = "Select Party.Pname From Party Where Party.accounttype = (30) Order By Party.Pname"
        tempstr1 = "SALESMAN"
        recstring1 = "3500"
        temp = "1"
        Pmsg = "|SL|LOAD WISE SELECTION"
        locstr = "HQtr"
        hqrlocstr = "3500"
        tempd = "1"
        OptionReportTitle = "Select Invoice Type / SalesMan Wise Report"

        Sk_LoadCusparty(str, 1, tempstr, recstring, temp, 1, Adocn, 0, "", "INCLUDE PRODUCT WISE SALE DETAIL", sql4, 0, tempstr1, recstring1, temp, 1, Adocn, Pmsg, 1, locstr, hqrlocstr, tempd, 1, Adocn, "", 0, "", "", "", 0, Nothing, "Saleman Wise Analysis", 1, 1, 0, 1, 0, 0, 1, False, OptionReportTitle, "", "", False)

        ' Rejecting the dialog, or a grid holding only its header row, ends the run with nothing
        ' built.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            GoTo Lab1
        Else
            If (SK_FrmCusparty.MSHFlexGrid1.Rows) = 1 Then
                GoTo Lab1
            Else
                ' Only the first type ticked gives 1, only the second gives 2, and both or neither
                ' give 3.
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                    If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                        frtyp_no = 3
                    Else
                        frtyp_no = 1
                    End If
                Else
                    If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                        frtyp_no = 2
                    Else
                        frtyp_no = 3
                    End If
                End If
                ' wordyes becomes 5 as soon as any salesman is ticked. The next loop then takes
                ' only ticked rows, or every row when none is ticked. SaleOptionWord is "YES" only
                ' in the ticked case.
                wordyes = 0
                For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then
                        wordyes = 5
                        SaleOptionWord = "YES"
                        Exit For
                    End If
                Next i
                For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If wordyes = 0 Or SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then
                        ' Names are quoted with inner quotes doubled for SQL, while salemname
                        ' keeps them raw, joined by ":$:". Ticking B and O'Neil gives
                        ' 'B','O''Neil' and B:$:O'Neil.
                        If aord_partynamestr = "" Then
                            aord_partynamestr = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2), "'", "''") & "'"
                        Else
                            aord_partynamestr = aord_partynamestr & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2), "'", "''") & "'"
                        End If
                        If salemname = "" Then
                            salemname = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2)
                        Else
                            salemname = salemname & ":$:" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2)
                        End If
                    End If
                Next i

                ' rdp carries the Check1 choice through to the report call.
                If SK_FrmCusparty.Check1.Checked = True Then
                    rdp = 1
                Else
                    rdp = 0
                End If

                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
                    hqnames = 1 ''hq report apply
                Else
                    hqnames = 0
                End If

                ' The form is closed here because the same SK_FrmCusparty is opened again below
                ' for the second selection.
                SK_FrmCusparty.Close()
                ' Everything after this, including the report itself, runs only when the HQ option
                ' was ticked. Otherwise retval11 returns DispStack and DispRecord without a new
                ' entry.
                If Val(hqnames) > 0 Then
                    If frtyp_no = 1 Then '' sale
                        tmp = "'SALE'"
                    End If
                    If frtyp_no = 2 Then '' tout
                        tmp = "'TOUT'"
                    End If
                    If frtyp_no = 3 Then '' sale+tout
                        tmp = "'SALE','TOUT'"
                    End If

                    ' With salesmen ticked, an inner join limits orders to those names. Otherwise
                    ' a left join keeps every order in range, including orders with no matching
                    ' salesman.
                    If LTrim(RTrim(SaleOptionWord)) <> "" Then
                        rsinvodet = Nothing
                        rsinvodet = New ADODB.Recordset
                        rsinvodet.Open("SELECT Distinct companyorder.sno As Sno FROM (companyorder INNER JOIN CompanyOrderbilldetails ON companyorder.sno = CompanyOrderbilldetails.sno) INNER JOIN Party On Companyorder.Salespersonno = Party.Pcode Where Party.Pname In (" & aord_partynamestr & ") And companyorder.date Between #" & rp_fromdate & "# And #" & rp_todate & "# And CompanyOrderbilldetails.Type In (" & tmp & ") Order BY companyorder.sno", Adocn, 3, -1)
                    Else
                        rsinvodet = Nothing
                        rsinvodet = New ADODB.Recordset
                        rsinvodet.Open("SELECT Distinct companyorder.sno As Sno FROM (companyorder INNER JOIN CompanyOrderbilldetails ON companyorder.sno = CompanyOrderbilldetails.sno) LEFT JOIN Party On Companyorder.Salespersonno = Party.Pcode Where companyorder.date Between #" & rp_fromdate & "# And #" & rp_todate & "# And CompanyOrderbilldetails.Type In (" & tmp & ") Order BY companyorder.sno", Adocn, 3, -1)
                    End If

                    ' i is zeroed first so that, if reading RecordCount fails and is skipped, the
                    ' count stays 0 instead of keeping the last loop index.
                    i = 0
                    i = rsinvodet.RecordCount
                    ' When no order matches, the second dialog is skipped and hqstr and
                    ' aord_locnamestr stay empty, but the report still runs.
                    If i > 0 Then

                        If LTrim(RTrim(SaleOptionWord)) <> "" Then
                            ' The same query text becomes the list source for the second dialog,
                            ' shown under LOAD-BILL NO.
                            str = "SELECT Distinct companyorder.sno As Sno FROM (companyorder INNER JOIN CompanyOrderbilldetails ON companyorder.sno = CompanyOrderbilldetails.sno) INNER JOIN Party On Companyorder.Salespersonno = Party.Pcode Where Party.Pname In (" & aord_partynamestr & ") And companyorder.date Between #" & rp_fromdate & "# And #" & rp_todate & "# And CompanyOrderbilldetails.Type In (" & tmp & ") Order BY companyorder.sno"
                        Else
                            str = "SELECT Distinct companyorder.sno As Sno FROM (companyorder INNER JOIN CompanyOrderbilldetails ON companyorder.sno = CompanyOrderbilldetails.sno) LEFT JOIN Party On Companyorder.Salespersonno = Party.Pcode Where companyorder.date Between #" & rp_fromdate & "# And #" & rp_todate & "# And CompanyOrderbilldetails.Type In (" & tmp & ") Order BY companyorder.sno"
                        End If

                        tempstr = "LOAD-BILL NO"
                        recstring = "3000"
                        temp = "1"
                        sql4 = "Select Party.Pname From Party Where Party.accounttype = (30) Order By Party.Pname"
                        tempstr1 = "SALESMAN"
                        recstring1 = "3500"
                        temp = "1"
                        OptionReportTitle = "Select Invoice Type / SalesMan Wise Report"

                        Sk_LoadCusparty(str, 0, tempstr, recstring, temp, 1, Adocn, 0, "", "", sql4, 0, tempstr1, recstring1, temp, 1, Adocn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, OptionReportTitle, "", "", False)

                        ' The recordset is closed before each early exit, because Lab1 closes only
                        ' the connection.
                        If SK_FrmCusparty.cbCheckReject.Checked = True Then
                            If rsinvodet.State = ADODB.ObjectStateEnum.adStateOpen Then rsinvodet.Close()
                            GoTo Lab1
                        Else

                            If (SK_FrmCusparty.MSHFlexGrid1.Rows) = 1 Then
                                If rsinvodet.State = ADODB.ObjectStateEnum.adStateOpen Then rsinvodet.Close()
                                GoTo Lab1
                            Else
                                ' Bill numbers follow the same ticked-or-all rule, but are joined
                                ' unquoted, for example 12,15.
                                wordyes = 0
                                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                                    If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                                        wordyes = 5
                                        Exit For
                                    End If
                                Next i

                                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                                    If wordyes = 0 Or SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                                        If aord_locnamestr = "" Then
                                            aord_locnamestr = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2)
                                        Else
                                            aord_locnamestr = aord_locnamestr & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 2)
                                        End If
                                    End If
                                Next i

                                ' HQs are taken only from ticked rows, with no fall-back to all,
                                ' and are quoted like the salesman names.
                                For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                                    If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then
                                        If hqstr = "" Then
                                            hqstr = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2), "'", "''") & "'"
                                        Else
                                            hqstr = hqstr & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2), "'", "''") & "'"
                                        End If
                                    End If
                                Next i
                                SK_FrmCusparty.Close()
                            End If
                        End If
                    End If
                    If IsNothing(rsinvodet) = False Then
                        If rsinvodet.State = 1 Then rsinvodet.Close()
                        rsinvodet = Nothing
                    End If
                    ' DispStack is ByVal, so the new depth reaches the caller only through
                    ' retval11. Columns 1 to 15 hold the same values passed to
                    ' Sk_SalesmanSaleReport_250310 below, and column 0 carries the title text.
                    DispStack = DispStack + 1
                    DispRecord(DispStack, 0) = " SalesMan Summary" & "|" & "PMS" & "|" & 3
                    DispRecord(DispStack, 1) = myform
                    DispRecord(DispStack, 2) = constring
                    DispRecord(DispStack, 3) = CStr(ReportFromDate)
                    DispRecord(DispStack, 4) = CStr(EndDate)
                    DispRecord(DispStack, 5) = rp_fromdate
                    DispRecord(DispStack, 6) = rp_todate
                    DispRecord(DispStack, 7) = hqstr
                    DispRecord(DispStack, 8) = aord_locnamestr
                    DispRecord(DispStack, 9) = CStr(frtyp_no)
                    DispRecord(DispStack, 10) = salemname
                    DispRecord(DispStack, 11) = aord_partynamestr
                    DispRecord(DispStack, 12) = SaleOptionWord
                    DispRecord(DispStack, 13) = CStr(hqnames)

                    DispRecord(DispStack, 14) = SaleReportWord
                    DispRecord(DispStack, 15) = ToutReportWord

                    Sk_SalesmanSaleReport_250310(myform, constring, ReportFromDate, EndDate, rp_fromdate, rp_todate, hqstr, aord_locnamestr, frtyp_no, salemname, aord_partynamestr, SaleOptionWord, hqnames, SaleReportWord, ToutReportWord, LoginOperator, rdp, pmsUseFastMode)

                End If
            End If
        End If

        ' retval11 is not declared here. It is cleared and refilled on each call, so every caller
        ' receives the same collection instance.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Sk_SalesmanSaleReport_250310_Main = retval11
' Reached both after a normal run and from every cancel jump, so the connection is always closed
' here.
Lab1:
        Adocn.Close()
        Adocn = Nothing

    End Function

    ''' <summary>
    ''' Forwards every argument to the main routine with pmsUseFastMode forced to True, so it takes
    ''' the same dialogs and return shape.
    ''' </summary>
    Public Function Sk_SalesmanSaleReport_250310_Fast_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        Sk_SalesmanSaleReport_250310_Fast_Main = Sk_SalesmanSaleReport_250310_Main(myform, constring, UseReportDateUniv, cddt1, cddt2, DispStack, DispRecord, LoginOperator, RptMenuPath, RptLegend, letterformat, True)
    End Function

End Class
