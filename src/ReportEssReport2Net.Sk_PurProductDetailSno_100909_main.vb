' Gathers the settings for a purchase product-wise detail report through a series of dialogs, runs
' the report, and saves those settings on a stack supplied by the caller. The date range comes
' from the company year or from a date dialog. The user then picks purchase and/or transfer-in
' types and chooses from the matching bill numbers. The shared form SK_FrmCusparty carries each
' choice between steps, so its grid must be read before the next load replaces it. Cancelling any
' dialog jumps to ExitPro, and the report is not run.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Math
Imports System.Data.Common
Imports NorneNor.SK_ModCusparty
Imports NorneNor.ModProgress1
Imports NorneNor.SK_ModGlobal
Imports NorneNor.SK_ModSrno

Imports VB = Microsoft.VisualBasic
Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' On success, returns retval11 with the new stack depth under key "1" and DispRecord under key
    ''' "2"; the cancel paths exit without setting a return value.
    ''' </summary>
    Public Function Sk_PurProductDetailSno_100909_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = Nothing) As Object

        ' Under On Error Resume Next, a failing statement is skipped and execution carries on with
        ' the next line.
        On Error Resume Next
        Dim o As New clsPmsErrorLog()
        Dim cn As New ADODB.Connection
        Dim s As String, e As String
        Dim SqlStr As String
        Dim casestr As String


        cn.Open(constring)


        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.Text = ""
        myform.text = ""


        ' ReportFromDate and EndDate are class-level values, so the checks and dialogs below work
        ' on these shared copies.
        ReportFromDate = cddt1 : EndDate = cddt2


        If UseReportDateUniv = False Then
            Dim RetValue As Date
            Dim rsComp As New ADODB.Recordset
            SqlStr = "SELECT yearfrom, yearto,prefix From company"
            rsComp.Open(SqlStr, cn, 3, -1)
            ' A date equal to midnight ("12:00:00 AM") counts as unset, and the company's yearfrom
            ' and yearto then fill both ends of the range.
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or (IsDate(EndDate) = False Or EndDate = "12:00:00 AM") Then
                ReportFromDate = CDate(rsComp.Fields("yearfrom").Value)
                ReportFromDate.AddDays(-1)
                EndDate = CDate(rsComp.Fields("yearto").Value)
                ReportFromDate.AddDays(1)
                RetValue = CDate(rsComp.Fields("yearfrom").Value)
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            rsComp.Close()
            ' A dialog result of 5 stops the function without running the report.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then GoTo ExitPro
        Else
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or (IsDate(EndDate) = False Or EndDate = "12:00:00 AM") Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then GoTo ExitPro
            End If
        End If

        ' s and e keep literal slashes in month/day/year order whatever the regional settings are.
        s = Format(ReportFromDate, "MM\/dd\/yyyy") : e = Format(EndDate, "MM\/dd\/yyyy")

        cddt1 = ReportFromDate : cddt2 = EndDate


        SqlStr = ""
        ' Here SqlStr holds a literal option string naming the two sources instead of a SELECT
        ' statement.
        SqlStr = "|SL|PURCHASE, TRANSFERIN"

        Dim stxt1 As String, svar1 As String, sstyle1 As String, scriteria As String

        stxt1 = "Select type"
        svar1 = "2000"
        sstyle1 = "1"
        scriteria = "Select Invoice Type Report"
        SK_ModCusparty.Sk_LoadCusparty(SqlStr, 1, stxt1, svar1, sstyle1, 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, scriteria, "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked = True Then GoTo ExitPro

        Dim vrowsafe As Integer = 0

        '**************************srno selection*************************
        Dim LimitSrNoChars = 0
        ' Column 1 of grid rows 1 and 2 marks PURCHASE and TRANSFERIN. Both ticked or neither
        ' lists bills from both tables with LimitSrNoChars 3; purchase alone gives 1, and
        ' transfer-in alone gives 2.
        If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0) Then
            LimitSrNoChars = 3
            ' Each bill shows as Type-Sno, so type "P" with Sno "12" gives "P-12". Sorting by Sno
            ' length first puts "P-9" before "P-10".
            SqlStr = "Select Type + '-' + Sno As [No],Len(Sno) As Linv,Type As Type From Purchase UNION Select Type + '-' + Sno As [No],Len(Sno) As Linv,Type As Type From Transferin Order By Type,Linv,[No]"
        ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
            LimitSrNoChars = 1
            SqlStr = "Select Type + '-' + Sno As [No],Len(Sno) As Linv From Purchase Order By Type,Len(Sno),Sno"
        ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
            LimitSrNoChars = 2
            SqlStr = "Select Type + '-' + Sno As [No],Len(Sno) As Linv From Transferin Order By Type,Len(Sno),Sno"
        End If


        stxt1 = "BILL WISE"
        svar1 = "3000"
        sstyle1 = "1"
        scriteria = "Select Bill Wise Report"


        SK_ModCusparty.Sk_LoadCusparty(SqlStr, 0, stxt1, svar1, sstyle1, 1, cn, 0, "Extra Character", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, scriteria, "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            GoTo ExitPro
        End If
        Dim vcntrow As Integer = 0
        Dim vrow As Integer

        ' A grid holding only its header row has no bills, so the report is abandoned.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then GoTo ExitPro
        ' The column 2 values of ticked rows are joined as a quoted list: P-1 and P-2 become
        ' 'P-1','P-2'.
        For vrow = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(vrow, 1) = 1 Then
                If casestr = "" Then
                    casestr = "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(vrow, 2) & "'"
                Else
                    casestr = casestr & "," & "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(vrow, 2) & "'"
                End If
                vcntrow = vcntrow + 1 : vrowsafe = vrowsafe + 1


            End If
        Next
        ' If no row is ticked, every listed bill goes into casestr.
        If vcntrow = 0 Then
            For vrow = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If casestr = "" Then
                    casestr = "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(vrow, 2) & "'"
                Else
                    casestr = casestr & "," & "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(vrow, 2) & "'"
                End If
                vrowsafe = vrowsafe + 1
            Next
        End If


        Dim userlenbillwise As Double = 0
        ' The number typed beside "Extra Character" becomes userlenbillwise. Empty text leaves 0,
        ' and Val("12abc") gives 12.
        If SK_FrmCusparty.Text1.Text <> "" Then
            userlenbillwise = Val(SK_FrmCusparty.Text1.Text)
        End If
        SK_FrmCusparty.Close()
        cn.Close() : cn = Nothing


        ' Pushes a new frame. Slot 0 holds the title tagged with the report type, followed by the
        ' form, the connection string, both date forms and the three bill selections. DispRecord
        ' must have room for this index and columns 0 to 9.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Purchase Product Wise Report|PMS|" & PmsReportType.Product_Wise_Detailed_Master
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = s
        DispRecord(DispStack, 4) = e
        DispRecord(DispStack, 5) = CStr(ReportFromDate)
        DispRecord(DispStack, 6) = CStr(EndDate)
        DispRecord(DispStack, 7) = CStr(LimitSrNoChars)
        DispRecord(DispStack, 8) = casestr
        DispRecord(DispStack, 9) = CStr(userlenbillwise)
        Sk_PurProductDetailSno_100909(myform, constring, s, e, ReportFromDate, EndDate, LimitSrNoChars, casestr, userlenbillwise, LoginOperator, RptMenuPath, RptLegend, LetterFormat)

        ' retval11 is shared outside this function and is cleared before its two entries are
        ' added.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11


ExitPro:
        cn.Close()
        Exit Function
    End Function

End Class
