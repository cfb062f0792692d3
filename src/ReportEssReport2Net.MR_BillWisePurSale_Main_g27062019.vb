' Collects the report's inputs from the user and then runs the bill-wise purchase and sale report.
' First it settles a date range, taking it from the caller, from the company table's year bounds,
' or from the date dialog. It then shows a list of parties that have purchases in that range, and
' after that a list of their bills together with a choice of rate for the sale amount. The chosen
' party codes (s2), the quoted bill numbers (s3) and the rate flag are stored as one entry on the
' DispRecord display stack and passed to MR_BillWisePurSale_g27062019. The function returns
' retval11, which holds the updated stack depth and the stack.
Option Explicit On
Imports ADODB
Imports System.Collections.Specialized
Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Every early exit closes Cn and leaves the function without setting a return value, so the
    ''' caller gets Nothing instead of retval11.
    ''' </summary>
    Public Function MR_BillWisePurSale_Main_g27062019(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "") As Object

        'This report  :                 (Report Level BILL Wise)
        '                                Purchase/Sales

        'For Error
        On Error Resume Next
        ' With On Error Resume Next in force, a failed open or query does not stop the function;
        ' execution simply moves on to the next line.
        Dim Cn As New ADODB.Connection
        Dim Rs As ADODB.Recordset
        'connection string
        Cn.Open(constring)
        'making grid blank
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0

        Dim c As Object
        Dim ctext As String
        Dim cmbl1, cmbh1, cmbs1, cmbr1, cmbl2, cmbh2 As String
        Dim s2, s3 As Object
        Dim rowCount As Integer
        Dim porw As Boolean
        Dim yearfrm As Date
        Dim fsdate1 As String

        Dim Lookupval As Integer

        myform.label3.Text = ""
        myform.Text = ""
        Lookupval = 0
        porw = True
        Dim cbeRetMebrSlNo As Boolean = False

        Module1.ReportFromDate = cddt1
        Module1.EndDate = cddt2
        Dim sqlstr1 As String

        ' When UseReportDateUniv is False, the date dialog is always shown. When it is True, the
        ' dialog is shown only if a date is missing.
        If UseReportDateUniv = False Then
            Rs = New ADODB.Recordset
            sqlstr1 = "SELECT yearfrom, yearto,prefix From company"
            Rs.Open(sqlstr1, Cn, ADODB.CursorTypeEnum.adOpenStatic)
            ' A Date whose value equals "12:00:00 AM" has no date part, so it is treated the same
            ' as an unset date.
            If Not IsDate(Module1.ReportFromDate) Or Module1.ReportFromDate = "12:00:00 AM" Or (Not IsDate(Module1.EndDate) Or Module1.EndDate = "12:00:00 AM") Then
                Module1.ReportFromDate = Rs.Fields("yearfrom").Value
                Module1.ReportFromDate.AddDays(-1)
                Module1.EndDate = Rs.Fields("yearto").Value
                Module1.ReportFromDate.AddDays(1)

                yearfrm = Rs.Fields("yearfrom").Value
                Module1.ReportFromDate.AddDays(-1)
            Else
                Module1.ReportFromDate = cddt1
                Module1.EndDate = cddt2
            End If
            Rs.Close()
            ' A dialog result of 5 ends the report with nothing pushed onto the stack.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                Cn.Close()
                Exit Function
            End If
        Else
            If Not IsDate(Module1.ReportFromDate) Or Module1.ReportFromDate = "12:00:00 AM" Or (Not IsDate(Module1.EndDate) Or Module1.EndDate = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    Cn.Close()
                    Exit Function
                End If
            End If
        End If

        Dim fsdate2 As String

        ' The escaped slashes keep literal "/" separators whatever the culture, which matches the
        ' #...# date literals in the SQL. For example, 5 April 2019 becomes 04/05/2019.
        fsdate1 = Format(Module1.ReportFromDate, "MM\/dd\/yyyy")
        fsdate2 = Format(Module1.EndDate, "MM\/dd\/yyyy")
        cddt1 = Module1.ReportFromDate
        cddt2 = Module1.EndDate
        c = 0

        sqlstr1 = "Select distinct Party.pname,Party.pcode from purchase left join  party on purchase.pcode=party.pcode where sdate between #"

        sqlstr1 = sqlstr1 & fsdate1 & "# and #" & fsdate2 & "#"

        sqlstr1 = sqlstr1 & " ORDER BY Party.pname"

        ctext = "1,1"

        cmbl1 = "3000,800"
        cmbh1 = "Company,Code"

        ' This call takes the party list query, two column headers with widths 3000 and 800, and a
        ' window title. The code below then reads the user's choices back from SK_FrmCusparty.
        Sk_LoadCusparty(sqlstr1, 0, cmbh1, cmbl1, ctext, 2, Cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            Cn.Close()
            Exit Function

        End If

        rowCount = 0
        s2 = ""

        Dim mNode As Object
        ' A grid with exactly one row contains only its header row, so there is nothing to choose
        ' from.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            Cn.Close()
            Exit Function
        End If

        ' Column 1 holds 1 for a ticked row, and column 3 holds the party code. Ticked codes 12
        ' and 40 give the unquoted list "12,40", which is then used in an IN clause.
        For mNode = 1 To (SK_FrmCusparty.MSHFlexGrid1.Rows - 1) Step 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(mNode, 1) = 1 Then
                If s2 = "" Then
                    s2 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(mNode, 3)
                Else
                    s2 = s2 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(mNode, 3)
                End If
                rowCount = rowCount + 1
            End If
        Next
        ' When no party is ticked, the first listed party is used.
        If rowCount = 0 Then
            If s2 = "" Then
                s2 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 3)
            Else
                s2 = s2 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 3)
            End If
        End If

        If s2 = "" Then
            MsgBox("No Company Selected!!, Exiting")
            Cn.Close()
            Exit Function
        End If

        ' Bills are sorted by date and then by the numeric value of sno, so bill "9" comes before
        ' bill "10".
        sqlstr1 = "Select sno,Format(sdate,'dd/MM/yy') from purchase where sdate between #" & fsdate1 & "# and #" & fsdate2 & "#" & " and purchase.pcode in(" & s2 & ") " _
                  & " ORDER BY SDATE,VAL(SNO)"

        ctext = "1,1"
        cmbl1 = "1800,1400"
        cmbh1 = "Bill No,Date"

        ' This sets up a second selector headed "Sale Amt On:" that offers Purchase Rate or Sale
        ' Rate.
        cmbs1 = "|SL|Purchase Rate,Sale Rate"
        cmbr1 = "1"

        cmbl2 = "2000"
        cmbh2 = "Sale Amt On:"

        Sk_LoadCusparty(sqlstr1, 0, cmbh1, cmbl1, ctext, 2, Cn, 0, "", "", cmbs1, 1, cmbh2, cmbl2, cmbr1, 2, Cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            Cn.Close()
            Exit Function
        End If

        s3 = ""
        rowCount = 0
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            Cn.Close()
            Exit Function
        End If

        For mNode = 1 To (SK_FrmCusparty.MSHFlexGrid1.Rows - 1) Step 1
            ' Bill numbers come from column 2 and are quoted, for example 'A1','A2', because sno
            ' is compared as text.
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(mNode, 1) = 1 Then
                If s3 = "" Then
                    s3 = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(mNode, 2) & "'"
                Else
                    s3 = s3 & ",'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(mNode, 2) & "'"
                End If
                rowCount = rowCount + 1
            End If
        Next
        ' A value of 1 in the first row of the second grid sets the flag to False, and any other
        ' value sets it to True.
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
            cbeRetMebrSlNo = False
        Else
            cbeRetMebrSlNo = True
        End If
        ' Unlike the party list, no default bill is picked when nothing is ticked.
        If s3 = "" Then
            MsgBox("NO Bill Selected!!, Exiting")
            Cn.Close()
            Exit Function
        End If

        ' The connection is closed before the report runs. The report function receives constring
        ' and handles its own connection.
        Cn.Close()
        SK_FrmCusparty.Close()

        ' Slots 0 to 9 hold the title tagged "|PMS|5", the form, the connection string, both date
        ' forms, both lists and the flag, which together are enough to run the same report again.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = " Bill Wise Purchase & Sale Report" & "|PMS|" & CStr(5)
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = fsdate1
        DispRecord(DispStack, 4) = fsdate2

        DispRecord(DispStack, 5) = CStr(Module1.ReportFromDate)
        DispRecord(DispStack, 6) = CStr(Module1.EndDate)
        DispRecord(DispStack, 7) = CStr(s2)
        DispRecord(DispStack, 8) = CStr(s3)
        DispRecord(DispStack, 9) = cbeRetMebrSlNo

        MR_BillWisePurSale_g27062019(myform, constring, fsdate1, fsdate2, Module1.ReportFromDate, Module1.EndDate, s2, s3, cbeRetMebrSlNo, LoginOperator, RptMenuPath, RptLegend)
        ' retval11 is not declared in this method. It is cleared and refilled on each call, so
        ' earlier results are lost.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
    End Function

End Class
