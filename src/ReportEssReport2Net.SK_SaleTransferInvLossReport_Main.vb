' Prepares and launches a company-wise loss report over sale and transfer-out invoices. It settles
' a date range, lists in a picker form the companies whose products appear on invoices in that
' range, and reads back the invoice type, chosen companies and two option flags. It then records
' these parameters in a new DispRecord frame, runs SK_SaleTransferInvLossReport with them, and
' returns the stack depth and record through retval11.
Imports VB = Microsoft.VisualBasic
Imports System.Drawing.Printing
Imports ADODB
Imports NorneNor.ClsMain.Temp
Imports NorneNor.Sk_ModCusparty
Imports NorneNor.clsPmsErrorLog
Partial Public Class ReportEssReport2Net

#Region "SALE TRANSFER INV LOSS REPORT"
    Function SK_SaleTransferInvLossReport_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped and execution goes on with the next one, so later steps
        ' run even after an earlier error.
        On Error Resume Next
        Dim tcon As clsPmsErrorLog = New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        myform.mshflexgrid1.Rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.Text = ""
        myform.Text = ""

        Dim rs As New ADODB.Recordset
        Dim sql, cmdt, cmdt1, Companylist, mstr, mstr1, mstr2, companySelect As String
        Dim i, j, resp, resp11 As Integer
        Dim k As Object
        Dim cb21 As String
        ReportFromDate = cddt1
        EndDate = cddt2

        If UseReportDateUniv = False Then
            'chk db
            Dim rstcompany As New ADODB.Recordset
            sql = "SELECT yearfrom, yearto,prefix From company"
            rstcompany.Open(sql, cn, 3)
            ' Comparing a Date with "12:00:00 AM" matches the default, unset Date value, so an
            ' empty parameter also falls back to the first company row's yearfrom and yearto.
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                ReportFromDate = rstcompany.Fields.Item("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = rstcompany.Fields.Item("yearto").Value
                ReportFromDate.AddDays(1)
                Dim cdt3 As Date
                cdt3 = rstcompany.Fields.Item("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            rstcompany.Close()

            ' A dialog result of 5 ends the function after closing the connection, with no report
            ' and no return value.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            ' With universal report dates, the dialog is shown only when a date is missing or
            ' unset.
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If


        ' The escaped slashes keep a literal "/" whatever the culture's date separator is, so the
        ' text fits the # # date literals in the queries below.
        cmdt = Format(ReportFromDate, "MM\/dd\/yyyy")
        cmdt1 = Format(EndDate, "MM\/dd\/yyyy")

        cddt1 = ReportFromDate
        cddt2 = EndDate

        ' The UNION merges companies from both invoice kinds, dropping duplicates, and orders them
        ' by party name. Companies are matched through product.company.
        Companylist = "SELECT DISTINCT party.pname, party.pcode FROM ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.PCODE WHERE SALE.INVDATE between # " & cmdt & "# and # " & cmdt1 & "#  " _
         & "UNION SELECT DISTINCT party.pname, party.pcode FROM ((TRANSFEROUT INNER JOIN TRANSFEROUTdetail ON TRANSFEROUT.invno = TRANSFEROUTdetail.invno) INNER JOIN product ON TRANSFEROUTdetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.PCODE WHERE TRANSFEROUT.INVDATE between # " & cmdt & "# and # " & cmdt1 & "# ORDER BY PARTY.PNAME"


        mstr1 = "3000,1000"
        mstr2 = "1,1"

        Dim messg As String
        companySelect = "SELECT COMPANY,PCODE"
        messg = "Select Invoice Type Company Wise Report"
        Sk_ModCusparty.Sk_LoadCusparty("|SL|SALE, TRANSFEROUT", 1, "SELECT TYPE", "2000", "1", 1, cn, 0, "", "GROUP BY COMPANY", Companylist, 0, mstr, mstr1, mstr2, 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, True, messg, "", "SHOW PARTY DETAIL", False)

        Dim ii As Integer
        ' A ticked reject box cancels the whole report.
        If SK_FrmCusparty.cbCheckReject.Checked Then
            SK_FrmCusparty.Close()
            cn.Close()
            Exit Function
        End If

        ' ii is 3 when both type rows carry the same flag (both ticked or neither), 1 when only
        ' row 1 is ticked, and 2 when only row 2 is.
        If (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0) Then
            ii = 3
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            ii = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
            ii = 2
        End If
        i = 0
        ' A grid with only its header row means no company had invoices in the range.
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            SK_FrmCusparty.Close()
            cn.Close()
            Exit Function
        End If
        ' Column 1 holds the tick flag and column 3 the company code. For example, ticked rows
        ' with codes C1 and C4 give cb21 = "C1,C4".
        For k = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(k, 1) = 1 Then
                If cb21 = "" Then
                    cb21 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(k, 3)
                Else
                    cb21 = cb21 & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(k, 3)
                End If
                j = j + 1
                i = i + 1
            End If
        Next

        ' With nothing ticked, every listed company is joined in, the same as ticking all of them.
        If i = 0 Then  'SELECT ALL
            For k = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If cb21 = "" Then
                    cb21 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(k, 3)
                Else
                    cb21 = cb21 & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(k, 3)
                End If
                j = j + 1
            Next
        End If


        ' resp and resp11 pass the two checkbox options on as 0 or 1.
        If SK_FrmCusparty.Check1.Checked Then
            resp = 1
        Else
            resp = 0
        End If

        If SK_FrmCusparty.Check2.Checked Then
            resp11 = 1
        Else
            resp11 = 0
        End If

        ' The form is closed only after all of its grids and checkboxes have been read.
        SK_FrmCusparty.Close()


        ' Slots 3 to 10 of the new frame hold, as text, the same values that are passed to the
        ' report call below.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "PARTY PRODUCT BY INVOICE" & "|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring

        DispRecord(DispStack, 3) = cmdt
        DispRecord(DispStack, 4) = cmdt1
        DispRecord(DispStack, 5) = CStr(ReportFromDate)
        DispRecord(DispStack, 6) = CStr(EndDate)
        DispRecord(DispStack, 7) = CStr(ii)
        DispRecord(DispStack, 8) = cb21
        DispRecord(DispStack, 9) = CStr(resp)
        DispRecord(DispStack, 10) = CStr(resp11)

        Call SK_SaleTransferInvLossReport(myform, constring, cmdt, cmdt1, ReportFromDate, EndDate, ii, cb21, resp, resp11, LoginOperator, RptMenuPath, RptLegend, letterformat)

        ' DispStack is passed by value, so the caller gets the new depth only from key "1" here,
        ' and the record from key "2".
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        cn.Close()
        Return retval11

    End Function
#End Region


End Class
