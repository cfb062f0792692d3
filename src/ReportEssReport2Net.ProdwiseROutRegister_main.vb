' Gathers a date range and a party selection, then runs the product-wise replace-out register for
' those parties. The dates come from the caller, from the company's financial year or from a date
' dialog. The party codes come from a checklist grid in SK_FrmCusparty. The chosen arguments are
' pushed onto the caller's display stack before ProdwiseROutRegister runs, so the report can be
' rebuilt later from the stack.
Imports Microsoft.VisualBasic.Compatibility
Imports ADODB
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Microsoft.VisualBasic.Compatibility.VB6
Imports NorneNor.ReportEssReport2Net
Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Returns retval11 holding the new stack depth under key "1" and the updated DispRecord array
    ''' under key "2". It returns early, with no value, when the user cancels.
    ''' </summary>
    Public Function ProdwiseROutRegister_main(ByVal myform As System.Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' With this in effect, any failing statement is skipped and execution continues at the
        ' next line.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog

        Dim conn As New Connection
        conn.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""

        Dim fromdate As Date
        Dim dt1str As String = ""
        Dim dt2str As String = ""
        Dim partycode As String = ""

        Dim totalparty As Integer = 0

        Dim RecChk As Integer = 0

        Dim ReportType As Integer = 0

        ' ReportFromDate and EndDate are not declared here. They are read again after the date
        ' dialog, so whatever they hold at that point decides the range.
        ReportFromDate = cddt1
        EndDate = cddt2

        Dim rset As Recordset
        Dim strsql As String
        ' A date equal to "12:00:00 AM" holds only a time part, which is treated as unset. In that
        ' case the company's yearfrom and yearto become the range.
        If UseReportDateUniv = False Then
            rset = New Recordset
            strsql = "SELECT yearfrom, yearto,prefix From company"
            rset.Open(strsql, conn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or _
            IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                ReportFromDate = rset.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = rset.Fields("yearto").Value
                ReportFromDate.AddDays(1)
                fromdate = rset.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            rset.Close()

            ' A dialog result of 5 abandons the report, and the connection is closed before
            ' leaving.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                conn.Close()
                Exit Function
            End If
        Else
            ' Here the dialog appears only when a date is unset.
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or _
            IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    conn.Close()
                    Exit Function
                End If
            End If

        End If
        ' The slashes are escaped, so they stay literal "/" whatever the current culture's date
        ' separator is.
        dt1str = Format(ReportFromDate, "MM\/dd\/yyyy")
        dt2str = Format(EndDate, "MM\/dd\/yyyy")
        cddt1 = ReportFromDate
        cddt2 = EndDate

        Dim sqlstring As String
        Dim ColWidth As String
        Dim Alignment As String
        Dim Header As String
        Dim label As String

        ' The picker lists parties of account type 1 or 2 by name, showing the name and the code.
        sqlstring = "select party.PNAME,PARTY.PCODE from party where accounttype=1 or accounttype=2 ORDER BY PNAME"
        ColWidth = "5000,2000"
        Alignment = "1,1"
        Header = "PARTY NAME, PCODE"
        label = "Select Party Wise Report"
        Call Sk_LoadCusparty(sqlstring, 0, Header, ColWidth, Alignment, 1, conn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, label, "", "", False)

        ' Ticking the reject box cancels the whole report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_FrmCusparty.Close()
            conn.Close()
            Exit Function
        End If

        Dim i1 As Object
        RecChk = 0
        ' A single row is only the header, so there are no parties to choose from.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            SK_FrmCusparty.Close()
            conn.Close()
            Exit Function
        End If
        ' Column 1 holds "1" for a ticked row and column 3 holds the code. Ticking codes A and B
        ' gives partycode "A,B" and totalparty 2.
        For i1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i1, 1) = 1 Then
                If partycode = "" Then
                    partycode = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i1, 3)
                Else
                    partycode = partycode & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i1, 3)
                End If
                totalparty = totalparty + 1
                RecChk = RecChk + 1
            End If
        Next i1

        ' When nothing is ticked, every listed party is included.
        If RecChk = 0 Then
            For i1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If partycode = "" Then
                    partycode = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i1, 3)
                Else
                    partycode = partycode & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i1, 3)
                End If
                totalparty = totalparty + 1
            Next i1
        End If

        SK_FrmCusparty.Close()
        conn.Close()

        ' Slot 0 holds the title with "|PMS|5" appended. Slots 1 to 9 keep the report arguments in
        ' the same order they are passed below.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Replace Out Product Wise Report" & "|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = dt1str
        DispRecord(DispStack, 4) = dt2str
        DispRecord(DispStack, 5) = CStr(ReportFromDate)
        DispRecord(DispStack, 6) = CStr(EndDate)
        DispRecord(DispStack, 7) = partycode
        DispRecord(DispStack, 8) = CStr(ReportType)
        DispRecord(DispStack, 9) = CStr(fromdate)

        ProdwiseROutRegister(myform, constring, dt1str, dt2str, ReportFromDate, EndDate, partycode, ReportType, fromdate, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
        ' retval11 is cleared first, so only the two current entries are returned.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
    End Function
End Class
