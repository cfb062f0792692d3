' Gathers the date range, invoice-type choice, company list and two option flags for a sale
' outstanding report by company and month, then passes them to NK_SALEOUTSTANDING_COMPANY_MONTH.
' The dates come from the caller or the company table, the choices from a selection form.
' ReportFromDate, EndDate and retval11 are class members shared with other code, not locals. Each
' run's parameters are pushed as one row onto the caller's DispRecord stack, and retval11 returns
' the new depth and the array. The Fast variant only forwards with fast mode on.
Imports ADODB
Imports System.Collections.Specialized 'ListDictionary

Partial Public Class ReportEssReport2Net

#Region "SALE OUTSTANDING REPORT (COMPANY + MONTH) FAST"
    ''' <summary>
    ''' Forwards every argument unchanged and forces pmsUseFastMode to True, so callers of this
    ''' entry point cannot turn fast mode off.
    ''' </summary>
    Public Function NK_SALEOUTSTANDING_COMPANY_MONTH_Main_Fast(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        Return NK_SALEOUTSTANDING_COMPANY_MONTH_Main(myform, constring, UseReportDateUniv, cddt1, cddt2, DispStack, DispRecord, LoginOperator, RptMenuPath, RptLegend, LetterFormat, True)
    End Function
    ''' <summary>
    ''' With no As clause the function returns Object: retval11 on the full path, and Nothing on
    ''' each Exit Function branch, such as a cancelled dialog, a rejected form or no companies.
    ''' </summary>
    Public Function NK_SALEOUTSTANDING_COMPANY_MONTH_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0, Optional ByVal pmsUseFastMode As Boolean = False)
        ' A runtime error moves on to the next statement, so a failed step leaves its variables
        ' unchanged; for example, an empty company table leaves the caller's dates in place.
        On Error Resume Next
        Dim j As Object
        Dim selectstr As String
        Dim ReportName As String
        Dim wheresaleflag As String
        Dim Label01 As String
        Dim wtype As Integer
        Dim cashretail As Integer
        Dim agentsat As Integer
        Dim countmatrix As Integer
        Dim cn As ADODB.Connection
        Dim companyCount As Integer
        Dim companyCodes As String
        Dim rs As Recordset
        Dim sql As String
        Dim AccountDate As Date

        Dim clsObj As New clsPmsErrorLog
        cn = New ADODB.Connection
        cn.Open(constring)
        ReportFromDate = cddt1
        EndDate = cddt2
        If UseReportDateUniv = False Then
            'Get the Year From Field from the Company table for SELECT query below
            rs = New Recordset
            sql = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(sql, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            ' Comparing a Date with "12:00:00 AM" matches the default Date value, so an unset date
            ' falls back to the first company row's yearfrom and yearto.
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                ReportFromDate = CDate(rs.Fields("yearfrom").Value)
                ReportFromDate.AddDays(-1)
                EndDate = CDate(rs.Fields("yearto").Value)
                ReportFromDate.AddDays(+1)
                AccountDate = CDate(rs.Fields("yearfrom").Value)
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            rs.Close()
            ' A dialog result of 5 ends the report before any selection is shown.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else 'Universal report_date is used
            ' With the universal report date, the dialog opens only when a date is unset.
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If
        Dim FromDate As String, Todate As String
        ' The escaped slashes keep "/" whatever the culture, as the #MM/dd/yyyy# literals in the
        ' SQL below need.
        FromDate = Format(ReportFromDate, "MM\/dd\/yyyy") 'style for the selectstr
        Todate = Format(EndDate, "MM\/dd\/yyyy") 'style for the selectstr
        cddt1 = ReportFromDate
        cddt2 = EndDate

        ReportName = "Select Invoice Type / Party Wise Report"
        wheresaleflag = "|SL|SALE, TRANSFEROUT"
        ' Lists parties with accounttype 2 that appear as product.company on unpaid sales (GROSS >
        ' PAID, not cancelled with 'Y') or unpaid transfers out in the range; UNION removes
        ' companies found in both.
        selectstr = "SELECT DISTINCT party.pname AS PNAME, party.pcode AS PCODE FROM ((sale INNER JOIN saledetail ON sale.invno=saledetail.invno)INNER JOIN product ON product.pno1=saledetail.pno1)INNER JOIN party ON party.pcode=product.company WHERE party.accounttype=2 AND SALE.invdate between # " & FromDate & "# and # " & Todate & "# AND SALE.GROSS > SALE.PAID And (Sale.Cancel Is Null Or Sale.Cancel <> 'Y')"
        selectstr = selectstr & " union SELECT DISTINCT party.pname AS PNAME, party.pcode AS PCODE FROM ((transferout INNER JOIN transferoutdetail ON transferout.invno=transferoutdetail.invno)INNER JOIN product ON product.pno1=transferoutdetail.pno1)INNER JOIN party ON party.pcode=product.company WHERE party.accounttype=2 AND transferout.invdate between # " & FromDate & "# and # " & Todate & "# AND TRANSFEROUT.GROSS > TRANSFEROUT.PAID ORDER BY pname"
        Label01 = "INCLUDE CREDIT, INCLUDE DETAIL"

        Dim tmpPanelInfo As String = "SELECT TYPE"
        ' The selection form is filled in three grids: invoice types from wheresaleflag, companies
        ' from selectstr with PCODE in column 3, and options from Label01.
        Call Sk_LoadCusparty(wheresaleflag, 1, "SELECT TYPE", "3000", "1", 1, cn, 0, "", "", selectstr, 0, "PARTY NAME, PCODE", "5000,1000", "1,1", 1, cn, Label01, 1, tmpPanelInfo, "3000", "1", 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, ReportName, "", "", False)

        If Sk_FrmCusparty.cbCheckReject.Checked = True Then

            cn.Close()
            Exit Function

        Else
            ' And binds tighter than Or, so ticking both rows or neither gives wtype 3; only row 1
            ' ticked gives 1, only row 2 gives 2.
            If Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Or Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0 Then
                wtype = 3
            Else
                If Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                    wtype = 1
                ElseIf Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                    wtype = 2
                End If
            End If

            countmatrix = 0
            ' One row means only the header row, so no company had outstanding invoices in the
            ' range.
            If Sk_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                cn.Close()
                Exit Function
            End If
            ' Column 1 holds the tick and column 3 the code; ticking A01 and B02 builds "A01,B02"
            ' with companyCount 2.
            For j = 1 To Sk_FrmCusparty.MSHFlexGrid2.Rows - 1
                If Sk_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 1) = 1 Then
                    If companyCodes = "" Then
                        companyCodes = Sk_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 3)
                    Else
                        companyCodes = companyCodes & "," & Sk_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 3)
                    End If
                    companyCount = companyCount + 1
                    countmatrix = countmatrix + 1
                End If
            Next
            'No company selected: take all companies
            If countmatrix = 0 Then
                For j = 1 To Sk_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If companyCodes = "" Then
                        companyCodes = Sk_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 3)
                    Else
                        companyCodes = companyCodes & "," & Sk_FrmCusparty.MSHFlexGrid2.TextMatrix(j, 3)
                    End If
                    companyCount = companyCount + 1
                Next
            End If
            If companyCodes = "" Then
                cn.Close()
                Exit Function
            End If

            ' The first option row sets cashretail and the second sets agentsat, each as 1 or 0.
            If Sk_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = "1" Then
                cashretail = 1
            Else
                cashretail = 0
            End If
            If Sk_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = "1" Then
                agentsat = 1
            Else
                agentsat = 0
            End If

            ' The connection is closed before the builder runs; only constring is handed on.
            If cn.State = 1 Then
                cn.Close()
            End If
            ' DispRecord needs room for row DispStack + 1 and columns 0 to 11; slot 0 holds a tag,
            ' and slots 1 to 11 hold the values passed to the builder.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "SALE OUTSTANDING REPORT|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = FromDate
            DispRecord(DispStack, 4) = Todate
            DispRecord(DispStack, 5) = CStr(ReportFromDate)
            DispRecord(DispStack, 6) = CStr(EndDate)
            DispRecord(DispStack, 7) = CStr(wtype)
            DispRecord(DispStack, 8) = companyCodes
            DispRecord(DispStack, 9) = CStr(cashretail)
            DispRecord(DispStack, 10) = CStr(agentsat)
            ' AccountDate is set only when company yearfrom replaced unset dates; otherwise it
            ' holds the default Date.
            DispRecord(DispStack, 11) = CStr(AccountDate)

            Call NK_SALEOUTSTANDING_COMPANY_MONTH(myform, constring, FromDate, Todate, ReportFromDate, EndDate _
                                              , wtype, companyCodes, cashretail, agentsat, AccountDate, LoginOperator, RptMenuPath, RptLegend, LetterFormat, pmsUseFastMode)
        End If
        ' retval11 is reused across calls, so clearing it first leaves only key "1" (stack depth)
        ' and key "2" (record array).
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11

    End Function
#End Region

End Class
