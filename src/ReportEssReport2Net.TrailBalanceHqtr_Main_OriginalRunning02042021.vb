' Runs the headquarters-wise trial balance report. It opens an ADODB connection and settles the
' date range from the arguments, the company year or a date dialog. It then empties table temp and
' shows the picker form SK_FrmCusparty. The checked HQtr numbers become a comma list and the
' checked names are written into temp. It then pushes an entry onto DispStack/DispRecord, calls
' TrailBalanceHqtr_OriginalRunning02042021 and returns retval11 holding the stack index and record
' array.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Math
Imports System.Data.SqlClient

Imports VB = Microsoft.VisualBasic

Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Returns retval11 only on the full path. Every early exit leaves the return value unset, so
    ''' the caller gets Nothing.
    ''' </summary>
    Function TrailBalanceHqtr_Main_OriginalRunning02042021(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)


        Dim reportname As String
        ' Any runtime error from here on skips to the next statement instead of raising, so later
        ' steps run even after a failed query.
        On Error Resume Next

        Dim counter1 As Integer
        Dim xml As Object
        Dim cs As Object
        Dim document As Object
        Dim ds As System.Data.DataSet
        Dim r As New clsPmsErrorLog

        Dim strsql, wstr As String
        Dim wdate1 As Date
        Dim wdate2 As Date


        Dim cnn As Connection
        cnn = New ADODB.Connection
        cnn.Open(constring)

        ' myform is late-bound, so it must expose mshflexgrid1, Label3 and text. They are blanked
        ' before the new report fills them.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_Cols(0)
        myform.Label3.Text = ""
        myform.text = ""


        Dim rs As New ADODB.Recordset
        Dim rs1 As New ADODB.Recordset

        Dim i


        ' ReportFromDate and EndDate are not declared here; they take the arguments first and are
        ' then overwritten by the fallbacks below.
        ReportFromDate = cddt1
        EndDate = cddt2

        If UseReportDateUniv = False Then
            Dim rscp As ADODB.Recordset
            rscp = New ADODB.Recordset
            strsql = "SELECT yearfrom, yearto,prefix From company"

            rscp.Open(strsql, cnn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' An unset Date prints as "12:00:00 AM", so that comparison catches a missing
            ' argument. For example, an empty cddt1 makes the company's yearfrom the start date.
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                ReportFromDate = rscp.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = rscp.Fields("yearto").Value
                ReportFromDate.AddDays(1)
                wdate1 = rscp.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            rscp.Close()

            Dim dvals As Object
            ' A dialog result of 5 closes the connection and ends the report.
            dvals = Sk_CallDateDialog(constring, 0)
            If dvals = 5 Then
                cnn.Close()
                Exit Function
            End If
        Else

            ' With UseReportDateUniv true, the dialog appears only when either date is missing.
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                Dim dvals As Object
                dvals = Sk_CallDateDialog(constring, 0)
                If dvals = 5 Then
                    cnn.Close()
                    Exit Function
                End If
            End If
        End If


        wstr = ""
        wdate1 = ReportFromDate
        wdate2 = EndDate

        Dim wwdate1, wwdate2 As String
        ' The escaped slashes keep a literal "/" whatever the culture's date separator, so 3 Feb
        ' 2021 gives "02/03/2021".
        wwdate1 = Format(ReportFromDate, "MM\/dd\/yyyy")
        wwdate2 = Format(EndDate, "MM\/dd\/yyyy")

        cddt1 = ReportFromDate
        cddt2 = EndDate

        If IsDate(ReportFromDate) = False Then Exit Function
        If IsDate(EndDate) = False Then Exit Function
        rs = Nothing
        rs = New ADODB.Recordset
        ' temp is emptied each run so it holds only this run's HQtr selection.
        rs.Open("delete * from temp", cnn, 2, -1)
        Dim WHQTR As String
        WHQTR = ""
        Dim str As String
        str = "select districtname as [HQtr Name],districtno as [HQtr No] from district order by districtname"

        Dim wWidth As String
        wWidth = "2500"

        Dim wTitle As String
        wTitle = "Select HQtr Wise Report"

        ' The picker lists every district, sorted by name, under the title "Select HQtr Wise
        ' Report", with a column width of 2500.
        Call Sk_LoadCusparty(str, 0, , wWidth, , 1, cnn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, wTitle, "", "", False)

        ' A checked reject box closes the connection and falls through to the end without a return
        ' value.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cnn.Close()
        Else
            ' A grid of one row holds only the header, so there is no HQtr to choose.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                cnn.Close()
                Exit Function
            End If

            Dim j As Integer
            j = 0

            ' Column 1 holds 1 for a checked row and column 3 the HQtr number. Checked rows
            ' numbered 4 and 9 give WHQTR = "4,9".
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1)) = 1 Then
                    If WHQTR = "" Then
                        WHQTR = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    Else
                        WHQTR = WHQTR & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    End If
                    j = 1
                End If
            Next

            ' With no row checked, every HQtr number is listed. chk still stays 0 below, though,
            ' so the function exits before WHQTR is used.
            If j = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If WHQTR = "" Then
                        WHQTR = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    Else
                        WHQTR = WHQTR & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    End If
                Next
            End If
            Dim chk As Integer
            chk = 0
            Dim k As Integer
            k = 0

            Dim rs2 As New ADODB.Recordset

            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1)) = 1 Then
                    rs2 = Nothing
                    rs2 = New ADODB.Recordset
                    ' Apostrophes are doubled for the SQL literal, so "St John's" is stored as 'St
                    ' John''s'.
                    rs2.Open("insert into temp (dstring ) values( '" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "' )", cnn, 3, -1)
                    chk = chk + 1
                    k = k + 1

                End If
            Next

            rs2 = Nothing
            rs2 = New ADODB.Recordset
            rs2.Open("select * from temp", cnn, 3, -1)
            If IsNothing(rs2) = False Then
                If rs2.State = 1 Then rs2.Close()
                rs2 = Nothing
            End If

            If chk = 0 Then
                MsgBox("Pls Select HQtr...!!! ")

                cnn.Close()
                Exit Function
            End If


            SK_FrmCusparty.Close()

            ' The new stack slot keeps the title, form, connection string, both date forms and the
            ' HQtr list, indexed 0 to 7.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "ACCOUNT SPECIAL PARTY SUMMARY (HQtr)" & "|" & "PMS" & "|" & 3
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(ReportFromDate)
            DispRecord(DispStack, 4) = CStr(EndDate)

            DispRecord(DispStack, 5) = wwdate1
            DispRecord(DispStack, 6) = wwdate2
            DispRecord(DispStack, 7) = WHQTR
            ' The builder gets the dates both as Date values and as MM/dd/yyyy strings, plus the
            ' comma-separated HQtr numbers. temp is already filled by then.
            TrailBalanceHqtr_OriginalRunning02042021(myform, constring, ReportFromDate, EndDate, wwdate1, wwdate2, WHQTR, LoginOperator)

            ' retval11 is shared, so it is cleared before "1" (stack index) and "2" (record array)
            ' are added again.
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)

            cnn.Close()

            TrailBalanceHqtr_Main_OriginalRunning02042021 = retval11
            Exit Function


        End If

    End Function

End Class
