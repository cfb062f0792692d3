' Collects the parameters for the Important Date & Meeting report, runs the report and records the
' run on a display stack. It first settles the report period in the shared Module1 dates, using
' the caller's dates, the company table's yearfrom/yearto, or a date dialog. It then asks the user
' for group codes, account codes and a status choice through the SK_FrmCusparty selection form,
' and turns the checked grid rows into comma-separated code lists. A reject, a dialog result of 5,
' or an empty grid closes the connection and returns without running the report. Otherwise it
' writes the parameters into the next DispRecord row, calls
' As_ImportantDateAndMeetingReport_240511, and returns DispStack and DispRecord inside retval11.
Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports Velrarel_Smart
Imports System.Collections.Specialized
Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Returns retval11 with the incremented stack depth under key "1" and DispRecord under key
    ''' "2". DispRecord must have room for row DispStack+1 and columns 0 to 9.
    ''' </summary>
    Public Function As_ImportantDateAndMeetingReport_240511_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, _
        ByVal cddt1 As Date, ByVal cddt2 As Date, _
        ByVal DispStack As Integer, ByVal DispRecord(,) As Object, _
          ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")

        On Error Resume Next

        Dim cslog As New clsPmsErrorLog

        Dim con As New ADODB.Connection
        con.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0

        myform.Label3.Text = ""

        myform.Text = ""

        ' The Module1 dates are shared state that the date dialog and the report read, so they are
        ' seeded with the caller's dates before any fallback.
        Module1.ReportFromDate = cddt1
        Module1.EndDate = cddt2

        Dim MethodParameter As String
        Dim Rs1 As Recordset
        If UseReportDateUniv = False Then
            Rs1 = New Recordset
            MethodParameter = "SELECT yearfrom, yearto,prefix From company"
            Rs1.Open(MethodParameter, con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' A missing date, or one that equals bare midnight ("12:00:00 AM"), counts as unset
            ' and is replaced from the company row.
            If IsDate(Module1.ReportFromDate) = False Or Module1.ReportFromDate = "12:00:00 AM" Or IsDate(Module1.EndDate) = False Or Module1.EndDate = "12:00:00 AM" Then
                Module1.ReportFromDate = CDate(Rs1.Fields("yearfrom").Value)
                Module1.ReportFromDate.AddDays(-1)
                Module1.EndDate = CDate(Rs1.Fields("yearto").Value)
                Module1.ReportFromDate.AddDays(1)
                Dim sdate1 As Date
                sdate1 = CDate(Rs1.Fields("yearfrom").Value)
                Module1.ReportFromDate.AddDays(-1)

            Else
                Module1.ReportFromDate = cddt1
                Module1.EndDate = cddt2
            End If
            Rs1.Close()

            ' A dialog result of 5 ends the run here, before the selection form is opened and
            ' before anything is pushed onto the stack.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                con.Close()
                Exit Function
            End If
        Else
            ' With UseReportDateUniv set, the company row is not read, and the dialog appears only
            ' when a shared date is unset.
            If IsDate(Module1.ReportFromDate) = False Or Module1.ReportFromDate = "12:00:00 AM" Or IsDate(Module1.EndDate) = False Or Module1.EndDate = "12:00:00 AM" Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    con.Close()
                    Exit Function
                End If
            End If
        End If

        Dim Startdate As String
        Dim EndDateText As String
        ' The escaped slashes keep "/" literal whatever the locale separator is, so 5 March 2024
        ' becomes "03/05/2024".
        Startdate = VB.Format(Module1.ReportFromDate, "MM\/dd\/yyyy")
        EndDateText = VB.Format(Module1.EndDate, "MM\/dd\/yyyy")

        cddt1 = Module1.ReportFromDate
        cddt2 = Module1.EndDate

        Dim grpsql As String
        Dim grpstrSql1 As String
        Dim grpdtwidth1 As String
        Dim grpfrmwidth1 As String
        Dim grfrmwidth1 As String
        Dim grdtwidth1 As String

        Dim grstrsql As String
        Dim grstrSql1 As String
        Dim grmstrFrm1 As String

        Dim PtrstrSql1 As String
        Dim frmwidth1 As String
        Dim dtwidth1 As String

        Dim Party As Integer
        Dim cnt As Object

        ' The first list (group name, code) fills grid 1 and the second (account name, code) fills
        ' grid 2. The text of each header string supplies that grid's column captions.
        grpsql = "SELECT groupname, groupacCno from groupaccount order by groupname"
        grpstrSql1 = "GROUP,CODE"
        grpdtwidth1 = "3600,1000"
        grpfrmwidth1 = "0,0"
        grstrsql = "SELECT pname, pcode, accounttype from party order by pname::2=1"
        grstrSql1 = "ACCOUNT,CODE"

        grmstrFrm1 = "|SL|ALL,CONTINUE,DIS-CONTINUE"

        grdtwidth1 = "3600,1000"
        grfrmwidth1 = "0,0"

        PtrstrSql1 = ""
        dtwidth1 = "3600"
        frmwidth1 = "0"
        Dim xcaption As String
        xcaption = "Select Group Type / Account Wise Report "
        ' This call shows the selection form. The results are read back from that form's three
        ' grids after it returns.
        Sk_ModCusparty.Sk_LoadCusparty(grpsql, 0, grpstrSql1, grpdtwidth1, grpfrmwidth1, 1, con, 0, _
            "", "", grstrsql, 0, grstrSql1, grdtwidth1, grfrmwidth1, 1, con, grmstrFrm1 _
            , 1, PtrstrSql1, dtwidth1, frmwidth1, 2, Nothing, "", 0, "", "", "", 0, Nothing, "" _
            , 0, 0, 0, 0, 0, 0, 0, False, xcaption, "", "", False)
        ' A rejected selection closes both the form and the connection, so no report runs.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_FrmCusparty.Close()
            con.Close()
            Exit Function
        End If
        Dim str1 As String
        Dim str2 As String
        Dim ok As Integer
        str1 = ""
        str2 = ""
        Party = 1
        ok = 0
        ' A grid with one row holds only its header, which leaves nothing to choose.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            SK_FrmCusparty.Close()
            con.Close()
            Exit Function
        End If
        ' Column 1 holds the check flag and column 3 the code. With rows A, B and C where only A
        ' and C are checked, str1 becomes "A,C".
        For cnt = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt, 1)) = 1 Then
                If str1 = "" Then
                    str1 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt, 3)
                Else
                    str1 = str1 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt, 3)

                End If
                ok = 1
            End If
        Next
        ' When no row is checked, every code is taken, so the example above would give "A,B,C".
        If ok = 0 Then
            For cnt = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If str1 = "" Then
                    str1 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt, 3)
                Else
                    str1 = str1 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt, 3)
                End If
            Next

        End If
        ok = 0
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            SK_FrmCusparty.Close()
            con.Close()
            Exit Function
        End If
        For cnt = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If CDbl(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(cnt, 1)) = 1 Then
                If str2 = "" Then
                    str2 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(cnt, 3)
                Else
                    str2 = str2 & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(cnt, 3)

                End If
                ok = 1
            End If
        Next
        If ok = 0 Then
            For cnt = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If str2 = "" Then
                    str2 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(cnt, 3)
                Else
                    str2 = str2 & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(cnt, 3)
                End If
            Next

        End If
        ' The first checked row among rows 1 to 3 sets Party to 0, 1 or 2. If none of those rows
        ' is checked, Party keeps its default of 1.
        If CDbl(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1)) = 1 Then
            Party = 0
        Else
            If CDbl(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1)) = 1 Then
                Party = 1
            Else
                If CDbl(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(3, 1)) = 1 Then
                    Party = 2
                End If
            End If
        End If
        ' Either code list being empty closes the form and the connection and stops the run.
        If str1 = "" Then
            SK_FrmCusparty.Close()
            con.Close()
            Exit Function
        End If
        If str2 = "" Then
            SK_FrmCusparty.Close()
            con.Close()
            Exit Function
        End If
        ' The form is closed only after all three grids are read, because its grids are the sole
        ' source of the selection.
        SK_FrmCusparty.Close()
        con.Close()
        ' Columns 0 to 9 of the pushed row hold the title/module tag, form, connection string,
        ' both date texts, both dates, Party and the two code lists, in that order.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Important Date && Meeting Report" & "|" & "PMS" & "|" & CStr(5)
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = Startdate
        DispRecord(DispStack, 4) = EndDateText
        DispRecord(DispStack, 5) = CStr(Module1.ReportFromDate)
        DispRecord(DispStack, 6) = CStr(Module1.EndDate)
        DispRecord(DispStack, 7) = CStr(Party)
        DispRecord(DispStack, 8) = str1
        DispRecord(DispStack, 9) = str2
        As_ImportantDateAndMeetingReport_240511(myform, constring, Startdate, EndDateText, Module1.ReportFromDate, Module1.EndDate, Party, str1, str2, LoginOperator, RptMenuPath, RptLegend)
        ' retval11 is cleared before it is refilled, so each call returns only the two entries
        ' added here.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
    End Function

End Class
