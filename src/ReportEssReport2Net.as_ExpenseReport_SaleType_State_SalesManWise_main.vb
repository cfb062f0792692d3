' Collects a date range, four sets of filter picks and a grouping order, then passes them to
' as_ExpenseReport_SaleType_State_SalesManWise and records that call on a display stack. It opens
' an ADO connection, settles the dates from the company year or through Sk_CallDateDialog, and
' builds the month labels. It then shows SK_FrmCusparty twice: first with four pick grids, then
' with two grouping options. The ticks become comma lists, the connection is closed, and the
' arguments are saved in a new DispRecord row. The new stack depth and the array come back through
' retval11, while a cancel at any step closes the connection and leaves with no return value.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Math
Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' DispStack is passed ByVal, so the new depth reaches the caller only through the returned
    ''' retval11. The early Exit Function paths return Nothing instead.
    ''' </summary>
    Function as_ExpenseReport_SaleType_State_SalesManWise_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any statement that fails is skipped and execution goes on. A failed open or query
        ' therefore leaves empty strings or default values rather than stopping the run.
        On Error Resume Next
        Dim i As Object
        Dim cON As ADODB.Connection
        Dim ClsErrPms As New clsPmsErrorLog
        cON = New ADODB.Connection
        cON.Open(constring)
        ' The target form's grid, label and caption are blanked before anything else, so they stay
        ' empty if the run is cancelled later.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_Cols(0)
        myform.Label3.Text = ""
        myform.Text = ""

        Dim RSCOMP As New ADODB.Recordset
        Dim RSTEMP11 As New ADODB.Recordset
        Dim RSTEMP12 As New ADODB.Recordset
        Dim sqlstr As String
        Dim LgridStr As String, LgridTitle As String, LSQLSTRING As String
        Dim LGridCols As String, LGRIDSALETYPENAME As String
        Dim LGRIDSTATENAME As String
        Dim LGRIDSTATENAME1 As String
        Dim LGRIDSALESMANNAME As String
        Dim LGRIDSALESMANNAME1 As String
        Dim LGRIDROWSHOW As String
        Dim LGRIDSTR3 As String
        Dim LGRIDSTR2 As String
        Dim LGRIDLISTNAME As String
        Dim LGRIDLISTNAME2 As String
        Dim LGridCols2 As String
        Dim LGRIDSTR22 As String
        Dim LSQLSTRING3 As String
        Dim LGRIDLISTNAME3 As String
        Dim LGridCols3 As String
        Dim LGRIDSTR23 As String
        Dim Lheight As String
        Dim LGRIDROWSHOW11 As String
        Dim LGRIDSTRING3 As String
        Dim LGRIDMONTH As String, DT2 As Date
        Dim LGRIDCODE As String
        Dim Myform1 As Object = myform

        ReportFromDate = cddt1
        EndDate = cddt2

        ' When UseReportDateUniv is False, the company year fills in missing dates and the date
        ' dialog is always shown. Otherwise the dialog appears only when a date is missing.
        If UseReportDateUniv = False Then
            Dim RsCompyear As ADODB.Recordset
            RsCompyear = New ADODB.Recordset
            sqlstr = "SELECT yearfrom, yearto,prefix From company"
            RsCompyear.Open(sqlstr, cON)

            ' A Date that was never set holds its zero value, whose time-only text is midnight.
            ' Comparing with "12:00:00 AM" therefore treats it as missing.
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or Not IsDate(EndDate) Or EndDate = "12:00:00 AM" Then

                ReportFromDate = RsCompyear("yearfrom").Value
                ReportFromDate.AddDays(-1)
                EndDate = RsCompyear("yearto").Value
                ReportFromDate.AddDays(1)
                DT2 = RsCompyear("yearfrom").Value
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            RsCompyear.Close()
            ' A dialog result of 5 ends the run; the connection is closed first so it is not left
            ' open.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                If cON.State = ADODB.ObjectStateEnum.adStateOpen Then cON.Close()
                Exit Function
            End If
        Else
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or Not IsDate(EndDate) Or EndDate = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    If cON.State = ADODB.ObjectStateEnum.adStateOpen Then cON.Close()
                    Exit Function
                End If
            End If
        End If
        Dim STARTDATE1 As String
        Dim enddate1 As String
        ' The backslash makes the slash a literal character, so these strings use slashes whatever
        ' the system date separator is. They are handed on unchanged to the report call and
        ' DispRecord.
        STARTDATE1 = Format(ReportFromDate, "MM\/dd\/yyyy")
        enddate1 = Format(EndDate, "MM\/dd\/yyyy")

        ' cddt1 and cddt2 are ByVal, so these assignments change only the local copies.
        cddt1 = ReportFromDate
        cddt2 = EndDate

        If Not IsDate(ReportFromDate) Then Exit Function
        If Not IsDate(EndDate) Then Exit Function

        RSCOMP.Open("select * from company", cON)

        ' If the start date is unset, the start falls back to the company YEARFROM.
        If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Then
            ReportFromDate = RSCOMP("YEARFROM").Value
        End If
        ' The loop builds one uppercase "MMM yy" label per month step, starting from the start
        ' date's day. A start on the 15th of one month and an end on the 10th two months later
        ' gives two labels, because the third step lands past the end. After the loop dtwork holds
        ' that first step past EndDate, and this is the value passed on below.
        Dim dtwork As Date
        dtwork = ReportFromDate
        While dtwork <= EndDate
            If LGRIDSTRING3 = "" Then
                LGRIDSTRING3 = UCase(Format(dtwork, "MMM yy"))
            Else
                LGRIDSTRING3 = LGRIDSTRING3 + "," + UCase(Format(dtwork, "MMM yy"))
            End If
            dtwork = DateAdd("M", 1, dtwork)
        End While

        'STARTGRID SALETYPE

        LGRIDROWSHOW11 = "1"
        Lheight = "3600"
        LGRIDROWSHOW = ""
        ' DISTINCT gives one row per sale type even when many PARTYDETAIL rows refer to it. The
        ' LEFT JOIN to PARTY adds no filter.
        LSQLSTRING = "SELECT DISTINCT SALETYPE.SALETYPE,SALETYPE.SNO FROM (SALETYPE INNER JOIN PARTYDETAIL ON SALETYPE.SNO=PARTYDETAIL.SALETYPE) LEFT JOIN PARTY ON PARTYDETAIL.PCODE=PARTY.PCODE"
        LGridCols = "3600,3600"
        LGRIDLISTNAME = "SALE TYPE,CODE"
        LGRIDSTR2 = "1,1"
        'STARTGRID STATE

        LGRIDSTR3 = "SELECT STATENAME,STATENO FROM STATE ORDER BY STATENAME"
        LGridCols2 = "3600,3600"
        LGRIDLISTNAME2 = "STATE,CODE"
        LGRIDSTR22 = "1,1"
        'STARTGRID SALESMAN

        LSQLSTRING3 = "SELECT 'BLANK' AS PNAME,0 AS PCODE FROM PARTY UNION SELECT PNAME,PCODE FROM PARTY WHERE ACCOUNTTYPE=30 ORDER BY PNAME"
        LGridCols3 = "3600,3600"
        LGRIDLISTNAME3 = "SALESMAN NAME,CODE"
        LGRIDSTR23 = "1,1"

        LgridTitle = "Select Month Wise / Invoice Type Report"

        ' The month labels and three query groups (SQL, headings, widths, flags, connection) are
        ' shown for picking. The code below reads MSHFlexGrid1 as sale types, MSHFlexGrid2 as
        ' states, MSHFlexGrid3 as salesmen and MSHFlexGrid4 as months.
        Call Sk_LoadCusparty(LGRIDSTRING3, 1, "", Lheight, "1", 1, cON, 0, "", "", LSQLSTRING, 0, LGRIDLISTNAME, LGridCols, LGRIDSTR2, 1, cON, LGRIDSTR3 _
        , 0, LGRIDLISTNAME2, LGridCols2, LGRIDSTR22, 1, cON, LSQLSTRING3, 0, LGRIDLISTNAME3, LGridCols3, LGRIDSTR23, 1, cON, "", 0, 0, 0, 0, 0, 0, 0, False, LgridTitle, "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            If cON.State = ADODB.ObjectStateEnum.adStateOpen Then cON.Close()
            Exit Function
        End If
        ' A grid of one row has only its header, so there is nothing to report on.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            If cON.State = ADODB.ObjectStateEnum.adStateOpen Then cON.Close()
            Exit Function
        End If
        Dim FOUND As Integer
        FOUND = 0
        ' Column 1 = 1 marks a ticked row. If nothing is ticked, every row is taken, so an empty
        ' choice means all. Values from column 2 are quoted for an SQL list; in the sale type, state
        ' and salesman names apostrophes are doubled. Values from column 3 are joined without quotes.
        For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If CDbl(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1)) = 1 Then
                ' Sale type values are wrapped in quotes, but their apostrophes are not doubled.
                ' Ticked rows with column 2 values A and B give 'A','B'.
                If LGRIDSALETYPENAME = "" Then
                    LGRIDSALETYPENAME = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2) & "'"
                Else
                    LGRIDSALETYPENAME = LGRIDSALETYPENAME & ",'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2) & "'"
                End If
                FOUND = 1
            End If
        Next
        If FOUND = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If LGRIDSALETYPENAME = "" Then
                    LGRIDSALETYPENAME = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2) & "'"
                Else
                    LGRIDSALETYPENAME = LGRIDSALETYPENAME & ",'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2) & "'"
                End If
            Next
        End If

        ' The state list is built twice: here from column 3 without quotes (such as 5,9), and
        ' again below from column 2 with quotes and doubled apostrophes.
        FOUND = 0
        For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If CDbl(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1)) = 1 Then
                If LGRIDSTATENAME = "" Then
                    LGRIDSTATENAME = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                Else
                    LGRIDSTATENAME = LGRIDSTATENAME & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                End If
                FOUND = 1
            End If
        Next
        If FOUND = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If LGRIDSTATENAME = "" Then
                    LGRIDSTATENAME = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                Else
                    LGRIDSTATENAME = LGRIDSTATENAME & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                End If
            Next
        End If

        FOUND = 0
        For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If CDbl(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1)) = 1 Then
                If LGRIDSTATENAME1 = "" Then
                    LGRIDSTATENAME1 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "'"
                Else
                    LGRIDSTATENAME1 = LGRIDSTATENAME1 & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "'"
                End If
                FOUND = 1
            End If
        Next
        If FOUND = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If LGRIDSTATENAME1 = "" Then
                    LGRIDSTATENAME1 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "'"
                Else
                    LGRIDSTATENAME1 = LGRIDSTATENAME1 & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "'"
                End If
            Next
        End If

        ' Salesmen follow the same two-pass pattern as states, so a ticked BLANK row contributes
        ' its column values like any other row.
        FOUND = 0
        For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
            If CDbl(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 1)) = 1 Then
                If LGRIDSALESMANNAME = "" Then
                    LGRIDSALESMANNAME = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                Else
                    LGRIDSALESMANNAME = LGRIDSALESMANNAME & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                End If
                FOUND = 1
            End If
        Next
        If FOUND = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If LGRIDSALESMANNAME = "" Then
                    LGRIDSALESMANNAME = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                Else
                    LGRIDSALESMANNAME = LGRIDSALESMANNAME & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                End If
            Next
        End If

        FOUND = 0
        For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
            If CDbl(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 1)) = 1 Then
                If LGRIDSALESMANNAME1 = "" Then
                    LGRIDSALESMANNAME1 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 2), "'", "''") & "'"
                Else
                    LGRIDSALESMANNAME1 = LGRIDSALESMANNAME1 & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 2), "'", "''") & "'"
                End If
                FOUND = 1
            End If
        Next
        If FOUND = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If LGRIDSALESMANNAME1 = "" Then
                    LGRIDSALESMANNAME1 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 2), "'", "''") & "'"
                Else
                    LGRIDSALESMANNAME1 = LGRIDSALESMANNAME1 & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 2), "'", "''") & "'"
                End If
            Next
        End If

        ' The month picks give LGRIDMONTH from column 3 and LGRIDCODE from column 2 in quotes.
        ' Both default to every row when none are ticked.
        FOUND = 0
        For i = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
            If CDbl(SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 1)) = 1 Then
                If LGRIDMONTH = "" Then
                    LGRIDMONTH = SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 3)
                Else
                    LGRIDMONTH = LGRIDMONTH & "," & SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 3)
                End If
                FOUND = 1
            End If
        Next
        If FOUND = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                If LGRIDMONTH = "" Then
                    LGRIDMONTH = SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 3)
                Else
                    LGRIDMONTH = LGRIDMONTH & "," & SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 3)
                End If
            Next
        End If

        FOUND = 0
        For i = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
            If CDbl(SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 1)) = 1 Then
                If LGRIDCODE = "" Then
                    LGRIDCODE = "'" & Replace(SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 2), "'", "''") & "'"
                Else
                    LGRIDCODE = LGRIDCODE & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 2), "'", "''") & "'"
                End If
                FOUND = 1
            End If
        Next
        If FOUND = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                If LGRIDCODE = "" Then
                    LGRIDCODE = "'" & Replace(SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 2), "'", "''") & "'"
                Else
                    LGRIDCODE = LGRIDCODE & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 2), "'", "''") & "'"
                End If
            Next
        End If

        ' The pick form is closed before the same form is loaded again for the grouping choice.
        SK_FrmCusparty.Close()

        ' Each comma-separated text after the "|SL|" prefix becomes one choosable row. Row 1 is
        ' the state-then-salesman-then-month order and row 2 is the state-then-month-then-salesman
        ' order.
        LgridStr = "|SL|GROUP IN WAY: SALE TYPE > STATE > SALESMAN > MONTH,GROUP IN WAY: SALE TYPE > STATE > MONTH > SALESMAN"
        LGRIDROWSHOW11 = "1"
        Lheight = "7500"
        LGRIDROWSHOW = ""
        Call Sk_LoadCusparty(LgridStr, 1, "", Lheight, "1", 2, cON, 1, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            If cON.State = ADODB.ObjectStateEnum.adStateOpen Then cON.Close()
            Exit Function
        End If

        Dim R1 As Integer
        ' R1 stays 0 if neither row is ticked. If both are ticked, row 2 wins because it is
        ' checked last.
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            R1 = 1
        End If

        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
            R1 = 2
        End If
        SK_FrmCusparty.Close()
        ' Only the local alias is cleared; myform is still stored and passed below.
        Myform1 = Nothing

        ' State 1 is adStateOpen. The report call receives constring rather than this connection.
        If cON.State = 1 Then cON.Close()


        ' Columns 3 to 15 of the new row hold the same values, in the same order, as the arguments
        ' of the call below. Column 0 holds the caption text.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Sale type wise Report|PMS|" & 3
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(ReportFromDate)
        DispRecord(DispStack, 4) = CStr(EndDate)
        DispRecord(DispStack, 5) = STARTDATE1
        DispRecord(DispStack, 6) = enddate1
        DispRecord(DispStack, 7) = CStr(R1)
        DispRecord(DispStack, 8) = LGRIDCODE
        DispRecord(DispStack, 9) = LGRIDMONTH
        DispRecord(DispStack, 10) = LGRIDSALESMANNAME1
        DispRecord(DispStack, 11) = LGRIDSALESMANNAME
        DispRecord(DispStack, 12) = LGRIDSTATENAME1
        DispRecord(DispStack, 13) = LGRIDSTATENAME
        DispRecord(DispStack, 14) = LGRIDSALETYPENAME
        DispRecord(DispStack, 15) = CStr(dtwork)
        Call as_ExpenseReport_SaleType_State_SalesManWise(myform, constring, ReportFromDate, EndDate, STARTDATE1, enddate1, R1, LGRIDCODE, LGRIDMONTH _
, LGRIDSALESMANNAME1, LGRIDSALESMANNAME, LGRIDSTATENAME1, LGRIDSTATENAME, LGRIDSALETYPENAME, dtwork, LoginOperator)
        ' The collection is cleared and refilled on every run, so it carries only this run's stack
        ' depth and record array.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11

    End Function
End Class
