' Builds a party-wise replacement report. It settles the report date range, from the caller or
' from the company year, and asks a date dialog to confirm it. It then lists parties that have
' replacein or replaceout activity in that range and lets the user pick from them. The picked
' party codes are pushed as a new row onto the caller's display stack, and the report is drawn on
' myform. The stack depth and array are returned in retval11.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class ReportEssReport2Net

    Public Function ProdwiseRInROutegisterPustakP_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0) As Object
        ' With this in force, any failing statement is skipped and execution carries on, so later
        ' steps still run after a failed open or query.
        On Error Resume Next

        Dim clf As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        ' Empties the target form's grid, label and caption before the report is drawn into it.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""


        ' ReportFromDate and EndDate are fields outside this method; the date dialog and later
        ' steps read them instead of cddt1/cddt2.
        ReportFromDate = cddt1
        EndDate = cddt2
        If UseReportDateUniv = False Then
            Dim rs2 As New ADODB.Recordset
            Dim yearfromdate As Date
            Dim sql1 As String
            sql1 = "SELECT yearfrom, yearto,prefix From company"
            rs2.Open(sql1, cn, CursorTypeEnum.adOpenStatic)
            ' Under Option Strict Off the string converts to a Date equal to the default Date
            ' value, so an unset date falls back to the company's yearfrom/yearto.
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or Not IsDate(EndDate) Or EndDate = "12:00:00 AM" Then
                ReportFromDate = rs2!yearfrom
                ReportFromDate.AddDays(-1)
                EndDate = rs2!yearto
                ReportFromDate.AddDays(1)
                yearfromdate = rs2!yearfrom
                ReportFromDate.AddDays(-1)
            Else
                ReportFromDate = cddt1
                EndDate = cddt2
            End If
            rs2.Close()
            ' A return of 5 closes the connection and exits, so the function returns Nothing.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            If Not IsDate(ReportFromDate) Or ReportFromDate = "12:00:00 AM" Or Not IsDate(EndDate) Or EndDate = "12:00:00 AM" Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If

        End If
        Dim firstdate As String
        ' The escaped slash keeps a literal "/" in any culture, because these strings sit inside #
        ' date delimiters in the query.
        firstdate = Format(ReportFromDate, "MM\/dd\/yyyy")
        Dim lastdate As String
        lastdate = Format(EndDate, "MM\/dd\/yyyy")
        cddt1 = ReportFromDate
        cddt2 = EndDate

        Dim sql10 As String


        ' UNION removes duplicates, so a party with both replacein credits and replaceout invoices
        ' in range appears once.
        sql10 = "SELECT  party.pname AS PNAME, party.pcode AS PCODE FROM party RIGHT JOIN replacein ON replacein.pcode=party.pcode WHERE party.accounttype IN(1,2)AND replacein.CREDITDATE between # " & firstdate & "# and # " & lastdate & "# union SELECT  party.pname AS PNAME, party.pcode AS PCODE FROM party RIGHT JOIN replaceout ON replaceout.pcode=party.pcode WHERE party.accounttype IN(1,2)AND replaceout.INVDATE between # " & firstdate & "# and # " & lastdate & "#  ORDER BY PNAME"
        Dim headerstring, colsize, colformat As String
        headerstring = "PARTY NAME, PCODE"
        colsize = "3500,1500"
        colformat = "1,1"
        Dim spcap As String
        spcap = "Select Party Wise Report"


        Call Sk_ModCusparty.Sk_LoadCusparty(sql10, 0, headerstring, colsize, colformat, 1, cn, False, "", "", "", False, "", "", "", False, Nothing, "", False, "", "", "", False, Nothing, "", False, "", "", "", False, Nothing, "", False, 0, 0, 0, 0, 0, 0, False, spcap, "", "", False)
        ' When the picker is rejected, the function falls through and returns Nothing.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SK_FrmCusparty.Close()
            cn.Close()
        Else
            Dim chk2 As Integer = 0
            Dim jcount As Integer
            ' A single row means the picker holds only its header, so no party matched.
            If SK_FrmCusparty.MSHFlexGrid1.rows = 1 Then
                SK_FrmCusparty.Close()
                cn.Close()
                Exit Function
            End If
            Dim cncombo As String
            Dim cnt As Integer
            ' Rows with column 1 equal to 1 count as ticked, and their column 3 text is joined;
            ' for example, ticked codes A1 and B2 give "A1,B2".
            For jcount = 1 To SK_FrmCusparty.MSHFlexGrid1.rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(jcount, 1) = 1 Then
                    If cncombo = vbNullString Then
                        cncombo = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(jcount, 3)
                    Else
                        cncombo = cncombo & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(jcount, 3)
                    End If
                    cnt = cnt + 1
                    chk2 = chk2 + 1
                End If
            Next
            ' If nothing was ticked, every listed party is used.
            If chk2 = 0 Then
                For jcount = 1 To SK_FrmCusparty.MSHFlexGrid1.rows - 1
                    If cncombo = vbNullString Then
                        cncombo = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(jcount, 3)
                    Else
                        cncombo = cncombo & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(jcount, 3)
                    End If
                    cnt = cnt + 1
                Next
            End If
            SK_FrmCusparty.Close()
            cn.Close()

            If cncombo = vbNullString Then
                Exit Function
            End If
            ' DispStack is ByVal, so the caller learns the new depth only through retval11, while
            ' writes into the DispRecord array reach the caller's array.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Replace In Product Wise Report|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = firstdate
            DispRecord(DispStack, 4) = lastdate
            DispRecord(DispStack, 5) = CStr(ReportFromDate)
            DispRecord(DispStack, 6) = CStr(EndDate)
            DispRecord(DispStack, 7) = cncombo
            Call ProdwiseRInROutegisterPustakP(myform, constring, firstdate, lastdate, ReportFromDate, EndDate, cncombo, LoginOperator, RptMenuPath, RptLegend, LetterFormat)

            ' retval11 is shared state; it is cleared so that only key "1" (depth) and key "2"
            ' (stack array) are returned.
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            Return retval11
        End If


    End Function
End Class
