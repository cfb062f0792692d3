' Builds a sale and transfer-out report from user choices. It first settles the date range from
' the arguments, the company year or the date dialog. It then lists the parties whose products
' appear in either kind of invoice and lets the user pick invoice types and parties. Finally it
' runs SK_SaleTransferInvLossReport_GPartyColumnAdded04022021. The selection form's grids and
' check boxes are read after Sk_LoadCusparty returns, and the form is closed only after every
' read. The chosen parameters are pushed onto DispStack/DispRecord, and both are returned in
' retval11.
Imports ADODB
Imports System.Collections.Specialized


Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' cddt1, cddt2 and DispStack are passed ByVal, so the later reassignments and the increment do
    ''' not reach the caller's variables. The new stack depth comes back only through the returned
    ''' collection.
    ''' </summary>
    Function SK_SaleTransferInvLossReport_Main_GPartyColumnAdded04022021(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' With Resume Next, a failing query, grid read or dialog call is skipped and execution
        ' continues with whatever values the variables already held.
        On Error Resume Next
        Dim r As New clsPmsErrorLog
        Dim Cn As New ADODB.Connection
        Cn.Open(constring)

        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        myform.label3.text = ""
        myform.text = ""

        Dim rs As New ADODB.Recordset
        ' These dates start from the arguments and may be replaced below. They feed the query text
        ' and the values stored for redisplay.
        ReportFromDate = cddt1
        EndDate = cddt2
        Dim qry As String
        Dim cdate1 As String
        Dim cdate2 As String
        Dim qry4 As String
        Dim qry5 As String
        Dim coln As String
        Dim colw As String
        Dim cola As String
        Dim hed As String
        Dim typ As Integer
        Dim dt1 As Date
        If UseReportDateUniv = False Then
            Dim rscompany As New ADODB.Recordset
            qry = "SELECT yearfrom, yearto,prefix From company"
            rscompany.Open(qry, Cn, ADODB.CursorTypeEnum.adOpenStatic)
            ' A date whose text equals "12:00:00 AM" is the default Date value, so it counts as
            ' unset, just like a non-date. Either date being unset makes the company year the
            ' range.
            If Not (IsDate(ReportFromDate) And ReportFromDate <> "12:00:00 AM") Or Not (IsDate(EndDate) And EndDate <> "12:00:00 AM") Then
                ReportFromDate = rscompany.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = rscompany.Fields("yearto").Value
                ReportFromDate.AddDays(1)
                dt1 = rscompany.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            rscompany.Close()

            ' A dialog result of 5 closes the connection and leaves without a return value, so
            ' nothing is pushed onto the display stack.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then Cn.Close() : Exit Function
        Else

            If Not (IsDate(ReportFromDate) And ReportFromDate <> "12:00:00 AM") Or Not (IsDate(EndDate) And EndDate <> "12:00:00 AM") Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then Cn.Close() : Exit Function
            End If

        End If

        ' The escaped slashes keep "/" as the separator in any locale. The text is month first, as
        ' the # date literals in the queries expect.
        cdate1 = Format(ReportFromDate, "MM\/dd\/yyyy")
        cdate2 = Format(EndDate, "MM\/dd\/yyyy")

        cddt1 = ReportFromDate
        cddt2 = EndDate

        ' UNION drops parties found in both sales and transfers, so each party appears once,
        ' ordered by name. A party is reached through the product's company code, not through the
        ' invoice's customer.
        qry4 = "SELECT DISTINCT party.pname, party.pcode FROM ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN product ON saledetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.PCODE WHERE SALE.INVDATE between # " & cdate1 & "# and # " & cdate2 & "#  UNION SELECT DISTINCT party.pname, party.pcode FROM ((TRANSFEROUT INNER JOIN TRANSFEROUTdetail ON TRANSFEROUT.invno = TRANSFEROUTdetail.invno) INNER JOIN product ON TRANSFEROUTdetail.pno1 = product.pno1) INNER JOIN party ON product.company = party.PCODE WHERE TRANSFEROUT.INVDATE between # " & cdate1 & "# and # " & cdate2 & "# ORDER BY PARTY.PNAME"

        coln = "3000,1000"
        colw = "1,1"
        cola = "SELECT COMPANY,PCODE"
        hed = "Select Invoice Type Company Wise Report"

        Sk_ModCusparty.Sk_LoadCusparty("|SL|SALE, TRANSFEROUT", 1, "SELECT TYPE", "2000", "1", 1, Cn, 0, "", "GROUP BY COMPANY", qry4, 0, qry5, coln, colw, 1, Cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, True, hed, "", "", False)

        ' Rejecting the selection closes the form and the connection and exits before anything is
        ' pushed or run.
        If SK_FrmCusparty.cbCheckReject.Checked Then SK_FrmCusparty.Close() : Cn.Close() : Exit Function

        ' Column 1 of rows 1 and 2 holds a 1 when that row is ticked. Both ticked or both clear
        ' give typ 3. Only row 1 ticked gives 1, and only row 2 ticked gives 2.
        If ((SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0)) Then
            typ = 3
        Else
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                typ = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                typ = 2
            End If
        End If
        Dim CountPartyStatus As Integer, q As Object, qs As Integer
        Dim PartyValue As String
        CountPartyStatus = 0
        ' A grid with only its header row offers no parties, so the method exits.
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then SK_FrmCusparty.Close() : Cn.Close() : Exit Function
        ' Codes in column 3 of ticked rows are joined with commas. For example, with rows A, B and
        ' C and only B and C ticked, the result is "B,C".
        For q = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(q, 1) = 1 Then
                If PartyValue = "" Then
                    PartyValue = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(q, 3)
                Else
                    PartyValue = PartyValue & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(q, 3)
                End If
                qs = qs + 1
                CountPartyStatus = CountPartyStatus + 1
            End If

        Next
        ' When no party is ticked, every listed party is included, just as if all were ticked.
        If CountPartyStatus = 0 Then
            For q = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If PartyValue = "" Then
                    PartyValue = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(q, 3)
                Else
                    PartyValue = PartyValue & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(q, 3)
                End If
                qs = qs + 1
            Next
        End If
        Dim Ch1 As Integer
        If SK_FrmCusparty.Check1.Checked = True Then
            Ch1 = 1
        Else
            Ch1 = 0
        End If
        SK_FrmCusparty.Close()

        ' Slot DispStack of DispRecord keeps the title, form, connection string, both date forms,
        ' typ, the party list and Ch1. This lets the same report be rebuilt later with identical
        ' arguments.
        DispStack += 1
        DispRecord(DispStack, 0) = "PARTY PRODUCT BY INVOICE|" & "PMS" & "|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = cdate1 'Date1
        DispRecord(DispStack, 4) = cdate2 'Date2
        DispRecord(DispStack, 5) = CStr(ReportFromDate)
        DispRecord(DispStack, 6) = CStr(EndDate)
        DispRecord(DispStack, 7) = CStr(typ)
        DispRecord(DispStack, 8) = PartyValue
        DispRecord(DispStack, 9) = CStr(Ch1)

        SK_SaleTransferInvLossReport_GPartyColumnAdded04022021(myform, constring, cdate1, cdate2, ReportFromDate, EndDate, CStr(typ), PartyValue, Ch1, LoginOperator, RptMenuPath, RptLegend, letterformat)
        ' The collection is cleared first, so it holds only this call's stack depth under "1" and
        ' the record array under "2".
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Cn.Close()
        Return retval11

    End Function


End Class
