' Runs two report commands that share one flow: settle the date range, let the user choose
' parties, and hand off to a detail routine that builds the report. Dates come from the caller or
' from the company row, and then go through Sk_CallDateDialog. The shared ReportFromDate and
' EndDate fields carry the range through these steps. Party choices are read from the
' SK_FrmCusparty grid after Sk_LoadCusparty fills it. Each run pushes a seven-slot record onto
' DispRecord and returns the new stack depth and the array in the shared retval11 collection.
Imports System.Data.OleDb
Imports ADODB
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports NorneNor.SK_ModGlobal
Imports VB = Microsoft.VisualBasic

Partial Public Class ReportEssReport2Net


    ''' <summary>
    ''' Same as the full method with pmsUseFastMode set to True, which is passed on unchanged to
    ''' RG_RplInOutRegister_Detailsub.
    ''' </summary>
    Public Function RG_RplInOutRegister_Detail_Fast(myform As Object, ByVal constring As String, UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String)
        Return RG_RplInOutRegister_Detail(myform, constring, UseReportDateUniv, cddt1, cddt2, DispStack, DispRecord, LoginOperator, True)
    End Function

    ''' <summary>
    ''' Because of On Error Resume Next, a failing statement is skipped and the method carries on
    ''' with whatever state it has. When the user cancels, the method exits early and returns
    ''' Nothing, because it is an untyped function. DispStack is ByVal, so the caller sees its new
    ''' value only through the returned collection. DispRecord is an array, so writes to its
    ''' elements reach the caller directly.
    ''' </summary>
    Public Function RG_RplInOutRegister_Detail(myform As Object, ByVal constring As String, UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal pmsUseFastMode As Boolean = False)
        On Error Resume Next
        Dim pmsErrorLog As New clsPmsErrorLog
        Dim Sql As String
        Dim Vfdate As String
        Dim Vtdate As String
        Dim RecAdoPrint As New ADODB.Connection
        RecAdoPrint.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        myform.Label3.Text = ""
        myform.text = ""

        ' These are shared fields, so the next steps and the date dialog work on the same range.
        ReportFromDate = cddt1
        EndDate = cddt2
        If UseReportDateUniv = False Then
            Dim myrs1 As New ADODB.Recordset
            Sql = "SELECT yearfrom, yearto,prefix From company"
            myrs1.Open(Sql, RecAdoPrint, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)

            ' For a Date, IsDate is always true. The real test is the comparison with midnight,
            ' which matches a Date left at its default value. An unset start or end therefore
            ' falls back to the company's year bounds.
            If Not (IsDate(ReportFromDate)) Or ReportFromDate = "12:00:00 AM" Or Not (IsDate(EndDate)) Or EndDate = "12:00:00 AM" Then
                ReportFromDate = myrs1.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = myrs1.Fields("yearto").Value
                ReportFromDate.AddDays(1)
                ' YearFromDate is set only on this fallback path. Otherwise it keeps whatever
                ' value it had before.
                YearFromDate = myrs1.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            myrs1.Close()
            ' The dialog is called on both branches. A return value of 5 closes the connection and
            ' exits before any party picker is shown.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                RecAdoPrint.Close()
                Exit Function
            End If
        Else
            ' With UseReportDateUniv true, the dialog is shown only if a date is unset.
            If Not (IsDate(ReportFromDate)) Or ReportFromDate = "12:00:00 AM" Or Not (IsDate(EndDate)) Or EndDate = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    RecAdoPrint.Close()
                    Exit Function
                End If
            End If
        End If
        ' The escaped slashes give literal separators whatever the regional settings are. The
        ' output is always two-digit month, two-digit day and four-digit year, for example 03/05/
        ' followed by the year.
        Vfdate = Format(ReportFromDate, "MM\/dd\/yyyy")
        Vtdate = Format(EndDate, "MM\/dd\/yyyy")
        cddt1 = ReportFromDate
        cddt2 = EndDate

        ' Only parties with accounttype 1 are offered. Each comma list below has one entry per
        ' selected column, five in all.
        Sql = "SELECT Pname,pcode,address1,city,state from party where accounttype=1"
        Dim lstr As String
        Dim llen As String
        Dim SqlStr1 As String
        Dim lDistinct As Integer
        Dim FindPartyStr As String

        lstr = "PARTY,CODE,ADDRESS,CITY,STATE"
        llen = "3000,1000,2500,1500,1000"
        SqlStr1 = "1,1,1,1,1"
        lDistinct = 1
        FindPartyStr = "Select Party Name"
        Call Sk_LoadCusparty(Sql, 0, lstr, llen, SqlStr1, 1, RecAdoPrint, lDistinct, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, FindPartyStr, "", "", False)


        ' The picker's reject checkbox is treated as a cancel: the form is closed, the connection
        ' is closed, and Nothing is returned.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then

            SK_FrmCusparty.Close()
            If RecAdoPrint.State = ADODB.ObjectStateEnum.adStateOpen Then
                RecAdoPrint.Close()
            End If
            Exit Function

        Else

            Dim CheckPartyFlag As Integer

            CheckPartyFlag = 0

            Dim partystr As String
            partystr = ""
            ' Row 0 is skipped as the heading row. A row counts as chosen when column 1 holds 1,
            ' and column 3 of each chosen row is added to a comma list. For example, if rows A, B
            ' and C exist and B and C are ticked, partystr is "B,C" and CheckPartyFlag is 1.
            For pc = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(pc, 1) = 1 Then
                    If partystr = "" Then
                        partystr = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(pc, 3)
                    Else
                        partystr = partystr & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(pc, 3)
                    End If
                    CheckPartyFlag = 1
                End If
            Next

            ' If nothing is ticked, every row's column 3 value is joined, giving "A,B,C" in the
            ' example. CheckPartyFlag stays 0, so the detail routine can tell "all parties" from
            ' an explicit choice.
            If CheckPartyFlag = 0 Then
                For pc = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If partystr = "" Then
                        partystr = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(pc, 3)
                    Else
                        partystr = partystr & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(pc, 3)
                    End If
                Next
            End If


            ' The grid is read before this line; once the form is closed, its contents are no
            ' longer used.
            SK_FrmCusparty.Close()


            ' A state of 1 is ADO's open state. The connection is closed here because the detail
            ' routine is given only the connection string.
            If RecAdoPrint.State = 1 Then
                RecAdoPrint.Close()
            End If

            ' Slot 0 holds the title text joined to "|PMS|" and 3. Slots 1 to 6 hold the form, the
            ' connection string, both dates and both formatted strings. The party selection is not
            ' stored in the record.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Rpl In Out Register (Detail)" & "|PMS|" & 3
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = ReportFromDate
            DispRecord(DispStack, 4) = EndDate
            DispRecord(DispStack, 5) = Vfdate
            DispRecord(DispStack, 6) = Vtdate

            RG_RplInOutRegister_Detailsub(myform, constring, ReportFromDate, EndDate, Vfdate, Vtdate, CheckPartyFlag, partystr, LoginOperator, pmsUseFastMode)

            ' The collection is cleared first so that results from an earlier run do not stay in
            ' it.
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            Return retval11
        End If
    End Function

    ''' <summary>
    ''' Follows the same steps as RG_RplInOutRegister_Detail, from date fallback and dialog through
    ''' party picking and the pushed display record. It has no fast-mode parameter. It ends by
    ''' calling FnProductionConversionReport_Detailsub.
    ''' </summary>
    Public Function FnProductionConversionReport(myform As Object, ByVal constring As String, UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String)
        On Error Resume Next
        Dim pmsErrorLog As New clsPmsErrorLog
        Dim Sql As String
        Dim Vfdate As String
        Dim Vtdate As String
        Dim RecAdoPrint As New ADODB.Connection
        RecAdoPrint.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        myform.Label3.Text = ""
        myform.text = ""

        ReportFromDate = cddt1
        EndDate = cddt2
        If UseReportDateUniv = False Then
            Dim myrs1 As New ADODB.Recordset
            Sql = "SELECT yearfrom, yearto,prefix From company"
            myrs1.Open(Sql, RecAdoPrint, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)

            ' As in the register method, a Date at its default midnight value falls back to the
            ' company's yearfrom and yearto.
            If Not (IsDate(ReportFromDate)) Or ReportFromDate = "12:00:00 AM" Or Not (IsDate(EndDate)) Or EndDate = "12:00:00 AM" Then
                ReportFromDate = myrs1.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = myrs1.Fields("yearto").Value
                ReportFromDate.AddDays(1)
                YearFromDate = myrs1.Fields("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            myrs1.Close()
            If Sk_CallDateDialog(constring, 0) = 5 Then
                RecAdoPrint.Close()
                Exit Function
            End If
        Else
            If Not (IsDate(ReportFromDate)) Or ReportFromDate = "12:00:00 AM" Or Not (IsDate(EndDate)) Or EndDate = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    RecAdoPrint.Close()
                    Exit Function
                End If
            End If
        End If
        Vfdate = Format(ReportFromDate, "MM\/dd\/yyyy")
        Vtdate = Format(EndDate, "MM\/dd\/yyyy")
        cddt1 = ReportFromDate
        cddt2 = EndDate

        Sql = "SELECT Pname,pcode,address1,city,state from party where accounttype=1"
        Dim lstr As String
        Dim llen As String
        Dim SqlStr1 As String
        Dim lDistinct As Integer
        Dim FindPartyStr As String

        lstr = "PARTY,CODE,ADDRESS,CITY,STATE"
        llen = "3000,1000,2500,1500,1000"
        SqlStr1 = "1,1,1,1,1"
        lDistinct = 1
        FindPartyStr = "Select Party Name"
        Call Sk_LoadCusparty(Sql, 0, lstr, llen, SqlStr1, 1, RecAdoPrint, lDistinct, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, FindPartyStr, "", "", False)


        ' A ticked reject box closes both the picker and the connection and returns Nothing.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then

            SK_FrmCusparty.Close()
            If RecAdoPrint.State = ADODB.ObjectStateEnum.adStateOpen Then
                RecAdoPrint.Close()
            End If
            Exit Function

        Else

            Dim CheckPartyFlag As Integer

            CheckPartyFlag = 0

            Dim partystr As String
            partystr = ""
            For pc = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(pc, 1) = 1 Then
                    If partystr = "" Then
                        partystr = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(pc, 3)
                    Else
                        partystr = partystr & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(pc, 3)
                    End If
                    CheckPartyFlag = 1
                End If
            Next

            ' If no row is ticked, every party is sent and the flag stays 0.
            If CheckPartyFlag = 0 Then
                For pc = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If partystr = "" Then
                        partystr = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(pc, 3)
                    Else
                        partystr = partystr & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(pc, 3)
                    End If
                Next
            End If


            SK_FrmCusparty.Close()


            If RecAdoPrint.State = 1 Then
                RecAdoPrint.Close()
            End If

            DispStack = DispStack + 1
            ' The record uses the same seven-slot layout and the same title text as the register
            ' method.
            DispRecord(DispStack, 0) = "Rpl In Out Register (Detail)" & "|PMS|" & 3
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = ReportFromDate
            DispRecord(DispStack, 4) = EndDate
            DispRecord(DispStack, 5) = Vfdate
            DispRecord(DispStack, 6) = Vtdate

            ' The connection is already closed, so the routine receives the connection string
            ' together with both date forms.
            FnProductionConversionReport_Detailsub(myform, constring, ReportFromDate, EndDate, Vfdate, Vtdate, CheckPartyFlag, partystr, LoginOperator)

            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            Return retval11
        End If
    End Function


End Class
