' Collects the options for a most-fast-moving report through two passes of the shared
' SK_FrmCusparty selection dialog, then records them and passes them to
' NK_MOST_FASTMOVINGREPORT_g160318. It opens an ADO connection and settles the date range, taking
' it from the company table's year bounds when universal report dates are off and no valid dates
' were given. The first dialog pass picks SALE, TRANSFEROUT or both, and that choice decides which
' tables feed the party lists shown in the second pass. The second pass also picks ranking and
' grouping. Ticked party codes are joined into comma lists and an entry is pushed onto DispRecord
' before the report routine runs.
Option Strict Off
Option Explicit On
Imports ADODB
Imports VB = Microsoft.VisualBasic
Partial Public Class ReportEssReport2Net
    'Main Sub for MOST FAST MOVING REPORT
    Sub NK_MOST_FASTMOVINGREPORT_Main_g160318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Any failing step, such as a query or a grid read, is passed over silently, and the
        ' routine carries on with whatever values were already set.
        On Error Resume Next
        Dim grp As Object
        Dim YearFromDate As Date
        Dim NdDateFrm As String
        Dim NdDateTo As String
        Dim NoMostTransact As Integer
        Dim NoMostSaleQty As Integer
        Dim NoMostSaleAmt As Integer
        Dim RefRecordNo As Integer

        AdoConnectionString = constring ' HERE ASSIGNING CONSTRING TO A GLOBAL VARIABLE IN A MODULE
        Dim DB1 As ADODB.Connection
        DB1 = New ConnectionClass
        DB1.Open(constring)

        ' The host form's grid is emptied before any dialog appears, so it stays empty if the run
        ' ends early at a Reject or an empty-list exit.
        myform.mshflexgrid1.Rows = 0
        myform.mshflexgrid1.set_cols(0)

        ' The dialog's grids are cleared so that the first Sk_LoadCusparty pass starts from empty
        ' lists.
        SK_FrmCusparty.MSHFlexGrid2.Clear()
        SK_FrmCusparty.MSHFlexGrid1.Clear()

        ' ReportFromDate and EndDate are shared fields and are read again after the date checks,
        ' so they are seeded from the arguments first.
        ReportFromDate = cddt1
        EndDate = cddt2

        Dim QueryS As String
        Dim RS1 As ADODB.Recordset
        ' With universal dates off, the company row's yearfrom and yearto replace the range only
        ' when either date is invalid or equals the default Date value. For example, a cddt1
        ' passed as Nothing compares equal to "12:00:00 AM", so the year bounds are used.
        If UseReportDateUniv = False Then
            RS1 = New ADODB.Recordset
            QueryS = "SELECT yearfrom, yearto,prefix From company"
            RS1.Open(QueryS, DB1, ADODB.CursorTypeEnum.adOpenStatic)
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or Not IsDate(EndDate) Or EndDate = "12:00:00 AM" Then
                ReportFromDate = RS1.Fields("yearfrom").Value

                ReportFromDate.AddDays(-1)

                EndDate = RS1.Fields("yearto").Value
                ReportFromDate.AddDays(1)

                YearFromDate = RS1.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            RS1.Close()
            ' On this branch Sk_CallDateDialog runs every time. On the universal-date branch it
            ' runs only when a date is invalid or left at its default.
            Sk_CallDateDialog(constring, 0)
        Else
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or Not IsDate(EndDate) Or EndDate = "12:00:00 AM" Then
                Sk_CallDateDialog(constring, 0)
            End If
        End If

        ' The escaped slash stays literal whatever the culture's date separator is, so 5 March
        ' 2018 becomes "03/05/2018", the month-first text placed inside the # date literals of the
        ' queries below.
        NdDateFrm = Format(ReportFromDate, "MM\/dd\/yyyy")
        NdDateTo = Format(EndDate, "MM\/dd\/yyyy")

        cddt1 = ReportFromDate
        cddt2 = EndDate

        'LOADING CUSTOMER-PARTY
        Dim QueryW As String
        Dim SelCol1 As String
        Dim ColWidth1 As String
        ' The comma-separated items after the "|SL|" prefix become the selectable rows of the
        ' first pass, SALE as row 1 and TRANSFEROUT as row 2, shown in one tick column 3000 wide.
        QueryS = "|SL|SALE, TRANSFEROUT"
        QueryW = "SELECT TYPE"
        SelCol1 = "1"
        ColWidth1 = "3000"
        Sk_LoadCusparty(QueryS, 1, QueryW, ColWidth1, SelCol1, 1, DB1, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        'END OF LOADING
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            DB1.Close()
            Exit Sub
        End If
        ' Column 1 of each row holds its tick. Both ticked or neither ticked gives 3, meaning both
        ' sources. Only SALE gives 1 and only TRANSFEROUT gives 2. For example, SALE=0 and
        ' TRANSFEROUT=1 give 2.
        If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0) Then
            NoMostSaleAmt = 3
        Else
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                NoMostSaleAmt = 1
            Else
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                    NoMostSaleAmt = 2
                End If
            End If
        End If

        ' All four grids are cleared so that ticks from the first pass cannot carry over into the
        ' second.
        SK_FrmCusparty.MSHFlexGrid1.Clear()
        SK_FrmCusparty.MSHFlexGrid2.Clear()
        SK_FrmCusparty.MSHFlexGrid3.Clear()
        SK_FrmCusparty.MSHFlexGrid4.Clear()

        'LOADING CUSTOMER-PARTY
        Dim QueryS2 As String
        Dim QueryW2 As String
        Dim QueryO1 As String
        Dim QueryO2 As String
        Dim QueryR1 As String
        Dim QueryR2 As String
        Dim SelCol2 As String
        Dim SelCol3 As String
        Dim SelCol4 As String
        Dim ColWidth2 As String
        Dim ColWidth3 As String
        Dim ColWidth4 As String
        QueryS = "|SL|MOST TRANSATED, MOST SALE QTY, MOST SALE AMT"
        QueryS2 = "|SL|PRODUCT WISE, COMPANY WISE"
        ' QueryR1 lists customer parties (accounttype 1) with invoices in the range. QueryR2 lists
        ' company parties (accounttype 2) whose products appear on detail lines of invoices in the
        ' range. For choice 3, UNION merges the sale and transfer-out lists and drops duplicate
        ' rows, and the trailing ORDER BY sorts the merged result.
        If NoMostSaleAmt = 1 Then
            QueryR1 = "SELECT DISTINCT party.pname,party.pcode FROM SALE LEFT JOIN PARTY ON PARTY.PCODE=SALE.PCODE WHERE party.accounttype=1 and sale.invdate between # " & NdDateFrm & "# and # " & NdDateTo & "#  ORDER BY PARTY.PNAME"
            QueryR2 = "SELECT DISTINCT party.pname,party.pcode FROM (((party INNER JOIN product ON product.company=party.pcode) INNER JOIN saledetail ON saledetail.pno1=product.pno1) INNER JOIN sale ON SALE.invno=saledetail.invno) WHERE party.accounttype=2 and sale.invdate between # " & NdDateFrm & "# and # " & NdDateTo & "# ORDER BY party.pname"
        ElseIf NoMostSaleAmt = 2 Then
            QueryR1 = "SELECT DISTINCT party.pname,party.pcode FROM TRANSFEROUT LEFT JOIN PARTY ON PARTY.PCODE=TRANSFEROUT.PCODE WHERE party.accounttype=1 and TRANSFEROUT.invdate between # " & NdDateFrm & "# and # " & NdDateTo & "#  ORDER BY PARTY.PNAME"
            QueryR2 = "SELECT DISTINCT party.pname,party.pcode FROM (((party INNER JOIN product ON product.company=party.pcode) INNER JOIN TRANSFEROUTdetail ON TRANSFEROUTdetail.pno1=product.pno1) INNER JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) WHERE party.accounttype=2 and TRANSFEROUT.invdate between # " & NdDateFrm & "# and # " & NdDateTo & "# ORDER BY party.pname"
        Else
            QueryR1 = "SELECT DISTINCT party.pname,party.pcode FROM SALE LEFT JOIN PARTY ON PARTY.PCODE=SALE.PCODE WHERE party.accounttype=1 and sale.invdate between # " & NdDateFrm & "# and # " & NdDateTo & "# "
            QueryR1 = QueryR1 & " UNION SELECT DISTINCT party.pname,party.pcode FROM TRANSFEROUT LEFT JOIN PARTY ON PARTY.PCODE=TRANSFEROUT.PCODE WHERE party.accounttype=1 and TRANSFEROUT.invdate between # " & NdDateFrm & "# and # " & NdDateTo & "#  ORDER BY PARTY.PNAME"
            QueryR2 = "SELECT DISTINCT party.pname,party.pcode FROM (((party INNER JOIN product ON product.company=party.pcode) INNER JOIN saledetail ON saledetail.pno1=product.pno1) INNER JOIN sale ON SALE.invno=saledetail.invno) WHERE party.accounttype=2 and sale.invdate between # " & NdDateFrm & "# and # " & NdDateTo & "# "
            QueryR2 = QueryR2 & " UNION SELECT DISTINCT party.pname,party.pcode FROM (((party INNER JOIN product ON product.company=party.pcode) INNER JOIN TRANSFEROUTdetail ON TRANSFEROUTdetail.pno1=product.pno1) INNER JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) WHERE party.accounttype=2 and TRANSFEROUT.invdate between # " & NdDateFrm & "# and # " & NdDateTo & "# ORDER BY party.pname"
        End If
        QueryW = "SELECT TYPE"
        QueryO1 = "SELECT ORDER"
        QueryO2 = "SELECT CUSTOMER NAME, PCODE"
        QueryW2 = "SELECT PARTY NAME, PCODE"
        SelCol1 = "1"
        SelCol2 = "1"
        SelCol3 = "1,1"
        SelCol4 = "1,1"
        ColWidth1 = "3000"
        ColWidth2 = "3000"
        ColWidth3 = "3500,1000"
        ColWidth4 = "3500,1000"
        ' The second pass fills grid 1 with ranking choices, grid 2 with product or company
        ' grouping, grid 3 with the customer list from QueryR1 and grid 4 with the company list
        ' from QueryR2, each with a name column and a code column, as the reads below rely on.
        Sk_LoadCusparty(QueryS, 1, QueryW, ColWidth1, SelCol1, 2, DB1, 0, "", "", QueryS2, 1, QueryO1, ColWidth2, SelCol2, 2, DB1, QueryR1, 0, QueryO2, ColWidth3, SelCol3, 1, DB1, QueryR2, 0, QueryW2, ColWidth4, SelCol4, 1, DB1, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        'End of loading
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            DB1.Close()
            Exit Sub
        End If
        ' The first ticked row wins. If nothing is ticked, NoMostTransact keeps its initial 0, and
        ' the same holds for NoMostSaleQty below.
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
            NoMostTransact = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
            NoMostTransact = 2
        ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(3, 1) = 1 Then
            NoMostTransact = 3
        End If

        If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
            NoMostSaleQty = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
            NoMostSaleQty = 2
        End If
        Dim SelLocation As String
        Dim Selcount As Integer
        SelLocation = ""
        Selcount = 0
        ' A grid holding only its header row means no customer had activity in the range, so no
        ' report is produced.
        If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
            DB1.Close()
            Exit Sub
        End If
        ' Column 3 holds the party code, after the tick and name columns. Ticked codes 12 and 40
        ' give "12,40".
        For grp = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(grp, 1) = 1 Then
                If SelLocation = "" Then
                    SelLocation = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(grp, 3)
                Else
                    SelLocation = SelLocation & "," & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(grp, 3)
                End If
                RefRecordNo = RefRecordNo + 1
                Selcount = Selcount + 1
            End If
        Next
        ' When no customer is ticked, every listed customer is taken.
        If Selcount = 0 Then
            For grp = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If SelLocation = "" Then
                    SelLocation = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(grp, 3)
                Else
                    SelLocation = SelLocation & "," & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(grp, 3)
                End If
                RefRecordNo = RefRecordNo + 1
            Next
        End If
        Dim SelBinNo As String
        SelBinNo = ""
        Selcount = 0
        ' The company list follows the same rules: a header-only grid ends the run, ticked codes
        ' are joined, and no ticks means all rows are taken.
        If SK_FrmCusparty.MSHFlexGrid4.Rows = 1 Then
            DB1.Close()
            Exit Sub
        End If
        For grp = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(grp, 1) = 1 Then
                If SelBinNo = "" Then
                    SelBinNo = SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(grp, 3)
                Else
                    SelBinNo = SelBinNo & "," & SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(grp, 3)
                End If
                RefRecordNo = RefRecordNo + 1
                Selcount = Selcount + 1
            End If
        Next
        If Selcount = 0 Then
            For grp = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                If SelBinNo = "" Then
                    SelBinNo = SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(grp, 3)
                Else
                    SelBinNo = SelBinNo & "," & SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(grp, 3)
                End If
                RefRecordNo = RefRecordNo + 1
            Next
        End If
        ' The connection is closed here because the report routine receives constring instead.
        DB1.Close()
        ' Either list can still be empty if the code cells are blank, and then the run ends
        ' without a report.
        If SelLocation = "" Or SelBinNo = "" Then
            Exit Sub
        End If
        ' One DispRecord row stores this run's title, form, connection string, date text and
        ' values, option codes and party lists. Slot 7 and NoMostSaleAmt are not stored here.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "MOST FAST MOVING REPORT"
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = NdDateFrm
        DispRecord(DispStack, 4) = NdDateTo
        DispRecord(DispStack, 5) = CStr(ReportFromDate)
        DispRecord(DispStack, 6) = CStr(EndDate)
        DispRecord(DispStack, 8) = CStr(NoMostTransact)
        DispRecord(DispStack, 9) = CStr(NoMostSaleQty)
        DispRecord(DispStack, 10) = SelLocation
        DispRecord(DispStack, 11) = SelBinNo
        ' NoMostSaleAmt reaches the report only through this call, together with the two party
        ' code lists and the formatted dates.
        NK_MOST_FASTMOVINGREPORT_g160318(myform, constring, NdDateFrm, NdDateTo, ReportFromDate, EndDate, NoMostTransact, NoMostSaleQty, NoMostSaleAmt, SelLocation, SelBinNo, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
    End Sub

End Class
