Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.Compatibility
Imports ADODB
Partial Public Class ReportEssReport2Net


    ''' <summary>
    ''' Fills a nine-column grid with one row per loan that still has instalments in the p_Dt1 to
    ''' p_Dt2 range whose amount exceeds their adjustments. Each party's rows also show the count
    ''' and total of earlier dues, from the company year start up to just before cdt1. A grand total
    ''' row ends the grid.
    ''' </summary>
    Public Sub MR_EmiDueList_Summary(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal pcode As String, ByVal acpcode As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Int32 = 0)
        On Error Resume Next

        Dim sqlstr, Rs_Company, i As Object
        Dim EmiAmt, DueAmt, TotEmiAmt, TotDueAmt, PrevDueAmt, TotPrevDueAmt As Double
        Dim sreqdate As Date
        Dim DMODulefDT, DMODulefDTn As String
        Dim bCn As New ADODB.Connection
        bCn.Open(constring)
        Dim Rs As New ADODB.Recordset
        Dim Rs2 As New ADODB.Recordset
        sqlstr = "select * from company"
        Rs_Company = Nothing
        Rs_Company = New ADODB.Recordset

        Rs_Company.Open(sqlstr, bCn, 3)
        ' The company year start is the first day of the earlier-dues window used by the first
        ' query.
        sreqdate = Rs_Company.Fields("yearfrom").Value
        If Rs_Company.State = ADODB.ObjectStateEnum.adStateOpen Then Rs_Company.Close()


        ' The window bounds use month-first text with a two-digit year because they go into Jet
        ' #...# literals. The end is the day before cdt1 when the year start is earlier than cdt1,
        ' and cdt1 itself otherwise. For example, a year start of 1 Apr 2024 and cdt1 of 10 Jun
        ' 2024 give "04/01/24" to "06/09/24".
        DMODulefDT = Format(sreqdate, "MM\/dd\/yy")
        If sreqdate < cdt1 Then
            DMODulefDTn = Format(cdt1.AddDays(-1), "MM\/dd\/yy")
        Else
            DMODulefDTn = Format(cdt1, "MM\/dd\/yy")
        End If

        ' The progress bar is shown before the queries run. Each later JK_ReSetProgressbar call
        ' that returns True closes it and the open objects, then ends the report.
        JK_Modprogress.JK_ShowProgressbar("EMI Due List Interest Calculation ", "Preparing...",
                  myform, 0, 0, "")

        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        myform.Text = "|| EMI Due List Interest Calculation ||"
        myform.Label3.Text = "EMI Due List From : " & Format(cdt1, "dd/MM/yy") & " To : " & Format(cdt2, "dd/MM/yy")
        myform.Show()

        i = 0
        myform.MSHFlexGrid1.Clear()
        ' Row 0 is the fixed header and row 1 is the first data row, which is why startrow begins
        ' at 1 below.
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.set_Cols(9)
        myform.mshflexgrid1.fixedrows = 1

        myform.MSHFlexGrid1.set_TextMatrix(0, i, "EMINO") : myform.MSHFlexGrid1.set_ColWidth(i, 800) : myform.MSHFlexGrid1.set_ColAlignment(i, 7) : myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 1)
        i = i + 1 : myform.MSHFlexGrid1.set_TextMatrix(0, i, "PARTY ") : myform.MSHFlexGrid1.set_ColWidth(i, 3000) : myform.MSHFlexGrid1.set_ColAlignment(i, 1) : myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 1)
        i = i + 1 : myform.MSHFlexGrid1.set_TextMatrix(0, i, "INVNO") : myform.MSHFlexGrid1.set_ColWidth(i, 1000) : myform.MSHFlexGrid1.set_ColAlignment(i, 1) : myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 1)
        i = i + 1 : myform.MSHFlexGrid1.set_TextMatrix(0, i, "MOBILE") : myform.MSHFlexGrid1.set_ColWidth(i, 1300) : myform.MSHFlexGrid1.set_ColAlignment(i, 1) : myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 1)
        i = i + 1 : myform.MSHFlexGrid1.set_TextMatrix(0, i, "LOAN AMT") : myform.MSHFlexGrid1.set_ColWidth(i, 1300) : myform.MSHFlexGrid1.set_ColAlignment(i, 7) : myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7)
        i = i + 1 : myform.MSHFlexGrid1.set_TextMatrix(0, i, "EMI AMT DUE") : myform.MSHFlexGrid1.set_ColWidth(i, 1500) : myform.MSHFlexGrid1.set_ColAlignment(i, 7) : myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7)
        i = i + 1 : myform.MSHFlexGrid1.set_TextMatrix(0, i, "COLL AMT") : myform.MSHFlexGrid1.set_ColWidth(i, 1300) : myform.MSHFlexGrid1.set_ColAlignment(i, 7) : myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7)
        i = i + 1 : myform.MSHFlexGrid1.set_TextMatrix(0, i, "NO OF PREV DUES") : myform.MSHFlexGrid1.set_ColWidth(i, 1900) : myform.MSHFlexGrid1.set_ColAlignment(i, 7) : myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7)
        i = i + 1 : myform.MSHFlexGrid1.set_TextMatrix(0, i, "PREV DUES") : myform.MSHFlexGrid1.set_ColWidth(i, 1300) : myform.MSHFlexGrid1.set_ColAlignment(i, 7) : myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7)


        ' The party codes in pcode are bound as parameters, one "?" per code.
        Dim partyValues As System.Collections.Generic.List(Of Object)
        ' The same value list is bound to both commands, so both queries are limited to the same
        ' parties.
        partyValues = PartyCodeValues(pcode)
        ' From the innermost query outward: it sums each instalment's adjustments, counting a
        ' missing adjustment as 0, and takes the due as the EMI amount minus that sum. The middle
        ' query groups by loan and month and keeps only months whose EMI exceeds their
        ' adjustments. The outer query groups by party, so EMICOUNT is the number of such
        ' loan-months and TOTDUE is their summed due.
        sqlstr = "select PARTYNAME,PCODE,COUNT(EMINO) AS EMICOUNT,SUM(TOTDUEAMT) AS TOTDUE " &
          "FROM (select EMINO,INVNO,PARTYNAME,ADDRESS1,CITY,MOBILENO,STATENAME,PCODE,LOANAMOUNT,EMIMONTH,sum(EMIAMOUNT) AS TOTEMIAMT," &
          "SUM(PAID) AS TOTPAID, SUM(ADJAMT) AS TOTADJAMT, SUM(DUEAMT) AS TOTDUEAMT  " &
          "from (select EMI.EMINO,EMI.INVNO,EMI.PARTYNAME,PARTY.ADDRESS1,PARTY.CITY,EMI.MOBILENO,STATEMASTER.STATENAME,EMI.PCODE,EMI.LOANAMOUNT," &
          "EMIDETAIL.EMIMONTH,EMIDETAIL.EMIAMOUNT,EMIDETAIL.PAID,SUM(IIF(adjustvalue.AMOUNT IS NULL,0,adjustvalue.AMOUNT)) AS ADJAMT,(EMIDETAIL.EMIAMOUNT-SUM(IIF(adjustvalue.AMOUNT IS NULL,0,adjustvalue.AMOUNT))) AS DUEAMT   " &
          "from (((EMI left join EMIDETAIL ON EMI.EMINO=EMIDETAIL.EMINO)left join party on emi.pcode=party.pcode)LEFT JOIN STATEMASTER ON PARTY.STATECODE=STATEMASTER.STATECODE)left join adjustvalue on emidetail.jrlno=adjustvalue.TOno  " &
          "Where emidetail.emimonth BETWEEN # " & DMODulefDT & "# and # " & DMODulefDTn & " #   and party.pcode in (" & String.Join(",", System.Linq.Enumerable.Repeat("?", partyValues.Count)) & ")   " &
          "GROUP BY EMI.EMINO,EMI.INVNO,EMI.PARTYNAME,PARTY.ADDRESS1,PARTY.CITY,EMI.MOBILENO,STATEMASTER.STATENAME,EMI.PCODE,EMI.LOANAMOUNT,EMIDETAIL.EMIMONTH,EMIDETAIL.EMIAMOUNT,EMIDETAIL.PAID   " &
          "order by EMI.PARTYNAME)  " &
          "GROUP BY EMINO,INVNO,PARTYNAME,ADDRESS1,CITY,MOBILENO,STATENAME,PCODE,LOANAMOUNT,EMIMONTH HAVING sum(EMIAMOUNT)>SUM(ADJAMT)  " &
          "ORDER BY PARTYNAME) " &
          "GROUP BY PARTYNAME,PCODE"
        ' Parameters are appended in the order of the "?" markers. The query has a single IN list,
        ' so one set of values fills it.
        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = bCn
        cmd.CommandText = sqlstr
        AppendPartyParams(cmd, partyValues)
        Rs2 = Nothing
        Rs2 = New ADODB.Recordset
        ' Cursor type 3 is a static cursor, which is what lets RecordCount and Filter work on Rs2
        ' inside the loop.
        Rs2.Open(cmd, , 3)

        ' The nesting matches the first query with one more level, grouping per loan. A loan is
        ' kept only when its total EMI exceeds its total adjustments. p_Dt1 and p_Dt2 are placed
        ' as given, so they must already be text that Jet accepts between # marks.
        sqlstr = "select EMINO,INVNO,PARTYNAME,ADDRESS1,CITY,MOBILENO,STATENAME,PCODE,LOANAMOUNT," &
            "sum(TOTEMIAMT1) AS TOTEMIAMT,SUM(TOTPAID1) AS TOTPAID, SUM(TOTADJAMT1) AS TOTADJAMT, SUM(TOTDUEAMT1) AS TOTDUEAMT " &
            "FROM (select EMINO,INVNO,PARTYNAME,ADDRESS1,CITY,MOBILENO,STATENAME,PCODE,LOANAMOUNT,EMIMONTH,sum(EMIAMOUNT2) AS TOTEMIAMT1," &
            "SUM(PAID2) AS TOTPAID1, SUM(ADJAMT2) AS TOTADJAMT1, SUM(DUEAMT2) AS TOTDUEAMT1  " &
            "from (select EMI.EMINO,EMI.INVNO,EMI.PARTYNAME,PARTY.ADDRESS1,PARTY.CITY,EMI.MOBILENO,STATEMASTER.STATENAME,EMI.PCODE,EMI.LOANAMOUNT," &
            "EMIDETAIL.EMIMONTH,EMIDETAIL.EMIAMOUNT AS EMIAMOUNT2,EMIDETAIL.PAID as PAID2,SUM(IIF(adjustvalue.AMOUNT IS NULL,0,adjustvalue.AMOUNT)) AS ADJAMT2,(EMIDETAIL.EMIAMOUNT-SUM(IIF(adjustvalue.AMOUNT IS NULL,0,adjustvalue.AMOUNT))) AS DUEAMT2  " &
            "from (((EMI left join EMIDETAIL ON EMI.EMINO=EMIDETAIL.EMINO)left join party on emi.pcode=party.pcode)LEFT JOIN STATEMASTER ON PARTY.STATECODE=STATEMASTER.STATECODE)left join adjustvalue on emidetail.jrlno=adjustvalue.TOno Where emidetail.emimonth BETWEEN # " &
            p_Dt1 & "# and # " & p_Dt2 & " #   and party.pcode in (" & String.Join(",", System.Linq.Enumerable.Repeat("?", partyValues.Count)) & ")  " &
            " GROUP BY EMI.EMINO,EMI.INVNO,EMI.PARTYNAME,PARTY.ADDRESS1,PARTY.CITY,EMI.MOBILENO,STATEMASTER.STATENAME,EMI.PCODE,EMI.LOANAMOUNT,EMIDETAIL.EMIMONTH,EMIDETAIL.EMIAMOUNT,EMIDETAIL.PAID   " &
            "order by EMI.PARTYNAME) " &
            "GROUP BY EMINO,INVNO,PARTYNAME,ADDRESS1,CITY,MOBILENO,STATENAME,PCODE,LOANAMOUNT,EMIMONTH HAVING sum(EMIAMOUNT2)>SUM(ADJAMT2)  " &
            "ORDER BY PARTYNAME) " &
            "GROUP BY EMINO,INVNO,PARTYNAME,ADDRESS1,CITY,MOBILENO,STATENAME,PCODE,LOANAMOUNT HAVING sum(TOTEMIAMT1)>SUM(TOTADJAMT1)  ORDER BY PARTYNAME "
        ' A new Command is used so the second query receives only its own parameter set, not one
        ' added after the first.
        cmd = New ADODB.Command
        cmd.ActiveConnection = bCn
        cmd.CommandText = sqlstr
        AppendPartyParams(cmd, partyValues)
        Rs = Nothing
        Rs = New ADODB.Recordset
        Rs.Open(cmd, , 3)
        ' This gives a chance to cancel after both queries have run and before any grid row is
        ' written.
        If JK_ReSetProgressbar("EMI Due List Interest Calculation ", "Preparing...",
              0, 0, "", -1) = True Then
            JK_CloseProgressbar()
            If (Rs.State = ADODB.ObjectStateEnum.adStateOpen) Then Rs.Close()
            If (Rs2.State = ADODB.ObjectStateEnum.adStateOpen) Then Rs2.Close()
            bCn.Close()
            Exit Sub
        End If
        ' newname1 records the party codes whose earlier dues are already in the totals. Each code
        ' is stored wrapped in commas.
        Dim newname, newname1, newname2 As Object
        newname = ""
        newname1 = ""
        newname2 = ""
        newname2 = ""
        Dim CntDBTCR, CntDBTCR2 As Object
        CntDBTCR = 0
        CntDBTCR2 = 0
        Dim startrow As Object
        startrow = 1
        Dim RecCnt, TotRecCnt As Object
        ' Each Rs row is one loan, written to startrow. Columns 4 to 6 get its EMI total, due
        ' total and paid total.
        While Not Rs.EOF
            If JK_ReSetProgressbar("EMI Due List Interest Calculation ", "Preparing...",
                  0, 0, "", -1) = True Then
                JK_CloseProgressbar()
                If (Rs.State = ADODB.ObjectStateEnum.adStateOpen) Then Rs.Close()
                If (Rs2.State = ADODB.ObjectStateEnum.adStateOpen) Then Rs2.Close()
                bCn.Close()
                Exit Sub
            End If
            i = 0

            myform.MSHFlexGrid1.set_TextMatrix(startrow, i, Rs.Fields("emino").Value) : i = i + 1
            myform.MSHFlexGrid1.set_TextMatrix(startrow, i, Rs.Fields("partyname").Value) : i = i + 1
            myform.MSHFlexGrid1.set_TextMatrix(startrow, i, Rs.Fields("invno").Value) : i = i + 1
            myform.MSHFlexGrid1.set_TextMatrix(startrow, i, Rs.Fields("mobileno").Value) : i = i + 1
            myform.MSHFlexGrid1.set_TextMatrix(startrow, i, Format(Rs.Fields("TOTEMIAMT").Value, "########0.00")) : i = i + 1
            ' Val on the field's text turns a Null amount into 0 instead of failing the sum.
            EmiAmt = EmiAmt + Val(Rs.Fields("TOTEMIAMT").Value.ToString) : TotEmiAmt = TotEmiAmt + Val(Rs.Fields("TOTEMIAMT").Value.ToString)
            myform.MSHFlexGrid1.set_TextMatrix(startrow, i, Format(Rs.Fields("TOTDUEAMT").Value, "########0.00")) : i = i + 1
            myform.MSHFlexGrid1.set_TextMatrix(startrow, i, Format(Rs.Fields("TOTPAID").Value, "########0.00")) : i = i + 1
            DueAmt = DueAmt + Val(Rs.Fields("TOTDUEAMT").Value.ToString) : TotDueAmt = TotDueAmt + Val(Rs.Fields("TOTDUEAMT").Value.ToString)
            ' Filtering Rs2 on the loan's party code leaves at most that party's summary row, so
            ' RecordCount then tells whether the party has earlier dues. The code goes in
            ' unquoted, so it is matched as a number.
            If Rs2.State = ADODB.ObjectStateEnum.adStateOpen Then
                If Rs2.RecordCount > 0 Then
                    Rs2.Filter = "PCODE=" & (Rs.Fields("pcode").Value)
                    If Rs2.RecordCount > 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(startrow, i, Rs2.Fields("EMICOUNT").Value) : i = i + 1
                        myform.MSHFlexGrid1.set_TextMatrix(startrow, i, Format(Rs2.Fields("TOTDUE").Value, "########0.00")) : i = i + 1
                        ' Earlier dues appear on every loan row of a party but are added to the
                        ' totals once per party. The comma wrapping stops code 1 from matching
                        ' inside ",12,".
                        If InStr(newname1, "," & Rs.Fields("pcode").Value & ",") = 0 Then
                            PrevDueAmt = PrevDueAmt + Val(Rs2.Fields("TOTDUE").Value.ToString)
                            TotPrevDueAmt = TotPrevDueAmt + Val(Rs2.Fields("TOTDUE").Value.ToString)
                            newname1 = newname1 & "," & Rs.Fields("pcode").Value & ","
                        End If
                    End If
                    ' The filter is cleared so the next loan's RecordCount check sees every party
                    ' row again.
                    Rs2.Filter = ADODB.FilterGroupEnum.adFilterNone
                End If
            End If
            RecCnt = RecCnt + 1
            ' startrow moves to the row just added, so an empty row always remains after the last
            ' written one.
            startrow = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

            Rs.MoveNext()
        End While

        TotRecCnt = TotRecCnt + RecCnt
        ' Moving past that empty row leaves one blank row between the data and the total. For
        ' example, with one loan the rows grow from 2 to 3, then to 4, and the total lands on row
        ' 3. With no loans the total lands on row 2.
        startrow = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        myform.MSHFlexGrid1.Row = startrow
        ' Only columns 1, 4 and 5 always get totals. Column 7 gets none.
        myform.MSHFlexGrid1.Col = 1 : myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow : myform.MSHFlexGrid1.CellFontBold = True : myform.MSHFlexGrid1.set_TextMatrix(startrow, 1, "G Total : ")
        myform.MSHFlexGrid1.Row = startrow
        myform.MSHFlexGrid1.Col = 4 : myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow : myform.MSHFlexGrid1.set_TextMatrix(startrow, 4, Format(TotEmiAmt, "########0.00"))
        myform.MSHFlexGrid1.Row = startrow
        myform.MSHFlexGrid1.Col = 5 : myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow : myform.MSHFlexGrid1.set_TextMatrix(startrow, 5, Format(TotDueAmt, "########0.00"))
        ' The earlier-dues total is written only when it is above 0, so column 8 of the total row
        ' stays blank otherwise.
        If TotPrevDueAmt > 0 Then
            myform.MSHFlexGrid1.Row = startrow
            myform.MSHFlexGrid1.Col = 8 : myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow : myform.MSHFlexGrid1.set_TextMatrix(startrow, 8, Format(TotPrevDueAmt, "########0.00"))
        End If
        ' One more row is added after the total row.
        startrow = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        JK_CloseProgressbar()
        ' The state checks close only objects that are still open.
        If (Rs.State = ADODB.ObjectStateEnum.adStateOpen) Then Rs.Close()
        If (bCn.State = ADODB.ObjectStateEnum.adStateOpen) Then bCn.Close()
    End Sub
End Class
