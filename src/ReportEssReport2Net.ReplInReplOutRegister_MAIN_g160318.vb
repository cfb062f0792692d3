' Runs a register report for a date range and a set of chosen parties. It reads the backup name
' stored for the DEFAULT payroll and works out the report dates from the caller, from the company
' year or from a date dialog. It then lets the user pick parties on a selection form and passes
' the dates and the picked party codes to ReplInReplOutRegister_g160318. It sets class- or
' module-level values (db_bkname, ReportFromDate, EndDate, YearFromDate) before that call. Because
' of On Error Resume Next, a step that fails moves on to the next one instead of stopping.
Imports ADODB
Imports System.Data.SqlClient
Partial Public Class ReportEssReport2Net


    Public Sub ReplInReplOutRegister_MAIN_g160318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next

        Sk_ModGlobal.Set_clientid()      'date 130817
        Dim Rs0_rs_dbbackupset As New ADODB.Recordset 'date 130817 
        ' The recordset uses a static cursor (3), and only the first row is read, so if several
        ' rows match DEFAULT, the first one wins.
        Rs0_rs_dbbackupset.Open("select dbbackupname from  db_backup_set where PAYROLLNAME = 'DEFAULT'", Sk_ModGlobal.cn4, 3, -1) 'date 130817
        db_bkname = Rs0_rs_dbbackupset.Fields("dbbackupname").Value  'date 130817
        Rs0_rs_dbbackupset.Close()        'date 130817
        Rs0_rs_dbbackupset = Nothing  'date 130817

        'date 130817
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        If g_rptview_userid = 1 Then
            g_rptview_userid = 1
        End If
        ' Clears the calling form's grid before the report fills it again.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_Cols(0)

        'date 130817
        Dim rsdate As New ADODB.Recordset
        Dim date1 As Object
        Dim date2 As Object
        ' [29/06] Start
        ReportFromDate = cddt1
        EndDate = cddt2
        ' A date that compares equal to "12:00:00 AM" is treated as missing, because that is how
        ' an unset Date shows when turned into text.
        If UseReportDateUniv = False Then
            date1 = String.Empty
            date2 = String.Empty
            rsdate = New ADODB.Recordset
            Dim nsql9 As Object = "SELECT yearfrom, yearto,prefix From company"
            rsdate.Open(nsql9, cn, 3, -1)
            ' [29/06] End
            '[29/06] Start
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                ' When the dates are missing, the company year bounds are used: yearfrom becomes
                ' the start and yearto the end.
                ReportFromDate = rsdate.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = rsdate.Fields("yearto").Value
                ReportFromDate.AddDays(1)
                YearFromDate = rsdate.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            rsdate.Close()
            SK_ModGlobal.Sk_CallDateDialog(constring, 0)
        Else
            '[29/06] End
            If IsDate(ReportFromDate) = False Or ReportFromDate = "12:00:00 AM" Or IsDate(EndDate) = False Or EndDate = "12:00:00 AM" Then
                SK_ModGlobal.Sk_CallDateDialog(constring, 0)
            End If
        End If
        ' The slashes are escaped so they stay as slashes whatever date separator the culture
        ' uses; 5 March 2018 becomes "03/05/2018".
        date1 = Format(ReportFromDate, "MM\/dd\/yyyy")
        date2 = Format(EndDate, "MM\/dd\/yyyy")
        cddt1 = ReportFromDate
        cddt2 = EndDate
        ' Checked after the dialog, so the method ends quietly if no usable range came back.
        If Not (IsDate(ReportFromDate)) Then Exit Sub
        If Not (IsDate(EndDate)) Then Exit Sub
        Dim nsql11 As Object 'date 130817
        Dim otherrflag1 As String 'date 130817
        Dim otherrflag As String 'date 130817
        Dim namefld As String  'date 130817
        Dim cc As Object
        Dim xc As Object
        Dim cuspar1 As Object
        Dim xs As Object

        'date 130817
        nsql11 = "select pname,pcode  from party where accounttype= 1 or accounttype= 2 order by pname"
        otherrflag1 = "1"
        otherrflag = "3000,1000"
        namefld = "SELECT PNAME,PCODE"

        ' Shows the party selection form, whose grid is read below, so the form stays open until
        ' the codes have been gathered.
        Sk_ModCusparty.Sk_LoadCusparty(nsql11, 0, namefld, otherrflag, otherrflag1, 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        ' A ticked reject box cancels the report and closes the form and the connection.
        If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then
            Sk_ModCusparty.SK_FrmCusparty.Close()
            cn.Close()
            Exit Sub
        Else

            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = -1 Then
                Exit Sub
            Else
                cc = 0
                ' A grid with one row holds only the header, so there are no parties to report on.
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                    Sk_ModCusparty.SK_FrmCusparty.Close()
                    cn.Close()
                    Exit Sub
                Else

                    ' Column 1 holds 1 for ticked rows and column 3 holds the party code; if P01
                    ' and P07 are ticked, cuspar1 becomes "P01,P07".
                    For xc = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(xc, 1) = 1 Then
                            If cuspar1 = "" Then
                                cuspar1 = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(xc, 3)
                            Else
                                cuspar1 = cuspar1 & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(xc, 3)
                            End If
                            xs = xs + 1
                            cc = cc + 1
                        End If
                    Next
                    ' If nothing was ticked, every listed party is used, joined by a comma and a
                    ' space.
                    If cc = 0 Then
                        For xc = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                            If cuspar1 = "" Then
                                cuspar1 = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(xc, 3)
                            Else
                                cuspar1 = cuspar1 & ", " & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(xc, 3)
                            End If
                            xs = xs + 1
                        Next

                    End If
                End If
            End If
        End If
        ' State 1 means open; the connection is closed only if it is still open at this point.
        If cn.State = 1 Then cn.Close()
        ReplInReplOutRegister_g160318(myform, constring, ReportFromDate, EndDate, date1, date2, cuspar1, LoginOperator) ''130817

    End Sub
End Class
