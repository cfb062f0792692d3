Imports ADODB
Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' Builds a district-wise EMI due report in myform's grid. Each row is one EMI with
    ''' installments due between p_Dt1 and p_Dt2, grouped under district headings. Next to each EMI
    ''' sit its party's count and total of earlier unpaid installments. Two queries run first:
    ''' earlier dues go into rsemi1 and current dues into rsemi. The loop then walks rsemi and looks
    ''' up the matching rsemi1 row by filter.
    ''' </summary>
    Public Sub MR_EmiDueListHqtr_Summary(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal pcode As String, ByVal acpcode As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' With On Error Resume Next, a failing statement is skipped instead of ending the report,
        ' so a bad field or cell write leaves that value unset or blank and the loop carries on.
        On Error Resume Next
        Dim str As Object
        Dim rsbkla As Object
        Dim i As Object
        Dim tempdistrict As Object
        Dim tempsrvc As Object
        Dim tempPcode As Object
        Dim temppcode1, tempdistno1 As Object
        Dim j As Object
        Dim tempdistno, prevdistno As Object
        Dim cnt As Object
        Dim bGTotalInt As Object
        ' This one connection serves the company lookup and both EMI queries; the cancel paths and
        ' the normal end both close it.
        Dim oconn As New ADODB.Connection
        oconn.Open(constring)
        ' Names ending in 1 hold grand totals over the whole report and are never reset. The
        ' others are per-district subtotals, cleared at each district change. GTotalemicount sums
        ' TOTEMIAMT, GTotalColl sums TOTDUEAMT and GTotalLoan sums earlier dues.
        Dim GTotalemicount, GTotalColl, GTotalEmi1, GTotalColl1, GTotalLoan, GTotalLoan1 As Double
        Dim fdt As Date
        Dim firstdt As String
        Dim tilldt As String
        Dim rsemi As New ADODB.Recordset
        Dim rsemi1 As New ADODB.Recordset
        ' The yearfrom field of the first company row sets the lower bound of the earlier-dues
        ' query.
        str = "select * from company"
        rsbkla = Nothing
        rsbkla = New ADODB.Recordset
        rsbkla.Open(str, oconn, ADODB.CursorTypeEnum.adOpenStatic)
        fdt = rsbkla.Fields("yearfrom").Value
        If rsbkla.State = 1 Then rsbkla.Close()
        ' The escaped slash forces a literal "/" whatever the culture, giving month/day/year text
        ' for the #...# date literals built below.
        firstdt = Format(fdt, "MM\/dd\/yy")
        ' The earlier-dues window ends the day before cdt1 when the year began earlier. For
        ' example, yearfrom 1 April and cdt1 1 July give 04/01/yy to 06/30/yy. If yearfrom is on
        ' or after cdt1, the window ends at cdt1 itself.
        If fdt < cdt1 Then
            tilldt = Format(cdt1.AddDays(-1), "MM\/dd\/yy")
        Else
            tilldt = Format(cdt1, "MM\/dd\/yy")
        End If
        JK_Modprogress.JK_ShowProgressbar("EMI Due List Interest Calculation ", "Preparing...", myform, 0, 0, "")
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, CSng(myform.Label3.Font.size), FontStyle.Bold)
        myform.Text = "|| Hqtr Wise EMI Due List Interest Calculation ||"
        myform.Label3.Text = "Hqtr Wise EMI Due List From : " & Format(cdt1, "dd/MM/yy") & " To : " & Format(cdt2, "dd/MM/yy")
        myform.Show()
        i = 0
        ' The header defines nine columns, and the loop below writes cells by the same indexes 0
        ' to 8. Reordering headers here means reordering those writes too.
        myform.MSHFlexGrid1.Clear()
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(9)
        myform.mshflexgrid1.fixedrows = 1
        myform.MSHFlexGrid1.set_TextMatrix(0, i, "EMINO")
        myform.MSHFlexGrid1.set_ColWidth(i, 800)
        myform.MSHFlexGrid1.set_ColAlignment(i, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 1)
        i = i + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, i, "PARTY / HQTR ")
        myform.MSHFlexGrid1.set_ColWidth(i, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(i, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 1)
        i = i + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, i, "INVNO")
        myform.MSHFlexGrid1.set_ColWidth(i, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(i, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 1)
        i = i + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, i, "MOBILE")
        myform.MSHFlexGrid1.set_ColWidth(i, 1300)
        myform.MSHFlexGrid1.set_ColAlignment(i, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 1)
        i = i + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, i, "LOAN AMT")
        myform.MSHFlexGrid1.set_ColWidth(i, 1300)
        myform.MSHFlexGrid1.set_ColAlignment(i, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7)
        i = i + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, i, "EMI AMT DUE")
        myform.MSHFlexGrid1.set_ColWidth(i, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(i, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7)
        i = i + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, i, "COLL AMT")
        myform.MSHFlexGrid1.set_ColWidth(i, 1300)
        myform.MSHFlexGrid1.set_ColAlignment(i, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7)
        i = i + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, i, "NO OF PREV DUES")
        myform.MSHFlexGrid1.set_ColWidth(i, 1900)
        myform.MSHFlexGrid1.set_ColAlignment(i, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7)
        i = i + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, i, "PREV DUES")
        myform.MSHFlexGrid1.set_ColWidth(i, 1300)
        myform.MSHFlexGrid1.set_ColAlignment(i, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7)
        ' The party codes in pcode are bound as parameters, one "?" per code.
        Dim partyValues As System.Collections.Generic.List(Of Object)
        partyValues = PartyCodeValues(pcode)
        ' This query gathers earlier dues per party and district. The innermost level nets each
        ' installment against its summed adjustvalue rows, with a missing adjustment counting as
        ' 0. The middle level keeps only installment months whose amount exceeds their
        ' adjustments. The outer level counts those months as EMICOUNT and sums their net due as
        ' TOTDUE, ordered by district then party.
        str = "select PARTYNAME,PCODE,DISTRICTNAME,COUNT(EMINO) AS EMICOUNT,SUM(TOTDUEAMT) AS TOTDUE FROM (select EMINO,INVNO,PARTYNAME,ADDRESS1,CITY,[DISTRICT] AS DISTRICTNAME,MOBILENO,STATENAME,PCODE,LOANAMOUNT,EMIMONTH,sum(EMIAMOUNT) AS TOTEMIAMT,SUM(PAID) AS TOTPAID, SUM(ADJAMT) AS TOTADJAMT, SUM(DUEAMT) AS TOTDUEAMT " & _
                " from (select EMI.EMINO,EMI.INVNO,EMI.PARTYNAME,PARTY.ADDRESS1,PARTY.CITY,iif(district.districtname is null or len(district.districtname)<=0,'BLANK',district.districtname) as [DISTRICT],EMI.MOBILENO," & _
                "STATEMASTER.STATENAME,EMI.PCODE,EMI.LOANAMOUNT,EMIDETAIL.EMIMONTH,EMIDETAIL.EMIAMOUNT,EMIDETAIL.PAID,SUM(IIF(adjustvalue.AMOUNT IS NULL,0,adjustvalue.AMOUNT)) AS ADJAMT,(EMIDETAIL.EMIAMOUNT-SUM(IIF(adjustvalue.AMOUNT IS NULL,0,adjustvalue.AMOUNT))) AS DUEAMT  " & _
                " from ((((EMI left join EMIDETAIL ON EMI.EMINO=EMIDETAIL.EMINO)left join party on emi.pcode=party.pcode)left join district on party.partydistrict=district.districtno)LEFT JOIN STATEMASTER ON PARTY.STATECODE=STATEMASTER.STATECODE)left join adjustvalue on emidetail.jrlno=adjustvalue.TOno " & _
                " Where emidetail.emimonth BETWEEN # " & firstdt & "# and # " & tilldt & " # " & _
                "  and party.pcode in (" & String.Join(",", System.Linq.Enumerable.Repeat("?", partyValues.Count)) & ")  " & _
                " GROUP BY EMI.EMINO,EMI.INVNO,EMI.PARTYNAME,PARTY.ADDRESS1,PARTY.CITY,DISTRICT.DISTRICTNAME,EMI.MOBILENO,STATEMASTER.STATENAME,EMI.PCODE,EMI.LOANAMOUNT,EMIDETAIL.EMIMONTH,EMIDETAIL.EMIAMOUNT,EMIDETAIL.PAID  " & _
                " order by EMI.PARTYNAME)  GROUP BY EMINO,INVNO,PARTYNAME,ADDRESS1,CITY,[DISTRICT],MOBILENO,STATENAME,PCODE,LOANAMOUNT,EMIMONTH HAVING sum(EMIAMOUNT)>SUM(ADJAMT)  ORDER BY PARTYNAME) GROUP BY PARTYNAME,PCODE,DISTRICTNAME ORDER BY DISTRICTNAME,PARTYNAME"
        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = oconn
        cmd.CommandText = str
        ' The parameters must match the "?" marks in number and order; both are taken from
        ' partyValues.
        AppendPartyParams(cmd, partyValues)
        rsemi1 = Nothing
        rsemi1 = New ADODB.Recordset
        rsemi1.Open(cmd, , ADODB.CursorTypeEnum.adOpenStatic)
        ' A True return from JK_ReSetProgressbar is treated as a cancel. The progress bar,
        ' recordsets and connection are closed and the method exits, leaving whatever rows the
        ' grid already holds.
        If JK_Modprogress.JK_ReSetProgressbar("EMI Due List Interest Calculation ", "Preparing...", 0, 0, "", -1) = True Then
            JK_Modprogress.JK_CloseProgressbar()
            If rsemi.State = 1 Then rsemi.Close()
            If rsemi1.State = ADODB.ObjectStateEnum.adStateOpen Then rsemi1.Close()
            oconn.Close()
            Exit Sub
        End If
        ' This query gets current dues per EMI for p_Dt1 to p_Dt2, using the same netting and
        ' month filter as the first query. It then sums across months per EMI and keeps EMIs whose
        ' total still exceeds total adjustments. The loop's district grouping relies on the
        ' DISTRICTNAME, PARTYNAME order.
        str = "select EMINO,INVNO,PARTYNAME,ADDRESS1,CITY,DISTRICTNAME,MOBILENO,STATENAME,PCODE,LOANAMOUNT,sum(TOTEMIAMT1) AS TOTEMIAMT,SUM(TOTPAID1) AS TOTPAID, SUM(TOTADJAMT1) AS TOTADJAMT, SUM(TOTDUEAMT1) AS TOTDUEAMT " & _
            "FROM (select EMINO,INVNO,PARTYNAME,ADDRESS1,CITY,[DISTRICT] AS DISTRICTNAME,MOBILENO,STATENAME,PCODE,LOANAMOUNT,EMIMONTH,sum(EMIAMOUNT2) AS TOTEMIAMT1,SUM(PAID2) AS TOTPAID1, SUM(ADJAMT2) AS TOTADJAMT1, SUM(DUEAMT2) AS TOTDUEAMT1 " & _
            " from (select EMI.EMINO,EMI.INVNO,EMI.PARTYNAME,PARTY.ADDRESS1,PARTY.CITY,iif(district.districtname is null or len(district.districtname)<=0,'BLANK',district.districtname) as [DISTRICT],EMI.MOBILENO,STATEMASTER.STATENAME,EMI.PCODE,EMI.LOANAMOUNT," & _
            "EMIDETAIL.EMIMONTH,EMIDETAIL.EMIAMOUNT AS EMIAMOUNT2,EMIDETAIL.PAID as PAID2,SUM(IIF(adjustvalue.AMOUNT IS NULL,0,adjustvalue.AMOUNT)) AS ADJAMT2,(EMIDETAIL.EMIAMOUNT-SUM(IIF(adjustvalue.AMOUNT IS NULL,0,adjustvalue.AMOUNT))) AS DUEAMT2  " & _
            "from ((((EMI left join EMIDETAIL ON EMI.EMINO=EMIDETAIL.EMINO)left join party on emi.pcode=party.pcode)left join district on party.partydistrict=district.districtno)LEFT JOIN STATEMASTER ON PARTY.STATECODE=STATEMASTER.STATECODE)left join adjustvalue on emidetail.jrlno=adjustvalue.TOno " & _
            "Where emidetail.emimonth BETWEEN # " & p_Dt1 & "# and # " & p_Dt2 & " # " & _
            "  and party.pcode in (" & String.Join(",", System.Linq.Enumerable.Repeat("?", partyValues.Count)) & ")  " & _
           " GROUP BY EMI.EMINO,EMI.INVNO,EMI.PARTYNAME,PARTY.ADDRESS1,PARTY.CITY,DISTRICT.DISTRICTNAME,EMI.MOBILENO,STATEMASTER.STATENAME,EMI.PCODE,EMI.LOANAMOUNT,EMIDETAIL.EMIMONTH,EMIDETAIL.EMIAMOUNT,EMIDETAIL.PAID  " & _
           " order by EMI.PARTYNAME) GROUP BY EMINO,INVNO,PARTYNAME,ADDRESS1,CITY,[DISTRICT],MOBILENO,STATENAME,PCODE,LOANAMOUNT,EMIMONTH HAVING sum(EMIAMOUNT2)>SUM(ADJAMT2)  ORDER BY PARTYNAME) " & _
                "GROUP BY EMINO,INVNO,PARTYNAME,ADDRESS1,CITY,DISTRICTNAME,MOBILENO,STATENAME,PCODE,LOANAMOUNT HAVING sum(TOTEMIAMT1)>SUM(TOTADJAMT1)  ORDER BY DISTRICTNAME,PARTYNAME "
        cmd = New ADODB.Command
        cmd.ActiveConnection = oconn
        cmd.CommandText = str
        AppendPartyParams(cmd, partyValues)
        rsemi = Nothing
        rsemi = New ADODB.Recordset
        rsemi.Open(cmd, , ADODB.CursorTypeEnum.adOpenStatic)
        If JK_Modprogress.JK_ReSetProgressbar("EMI Due List Interest Calculation ", "Preparing...", 0, 0, "", -1) = True Then
            JK_Modprogress.JK_CloseProgressbar()
            If rsemi.State = ADODB.ObjectStateEnum.adStateOpen Then rsemi.Close()
            If rsemi1.State = ADODB.ObjectStateEnum.adStateOpen Then rsemi1.Close()
            oconn.Close()
            Exit Sub
        End If
        ' tempPcode collects ",code," entries so that each party's earlier dues enter the totals
        ' only once.
        tempdistrict = ""
        tempsrvc = ""
        tempPcode = ""
        tempPcode = ""
        temppcode1 = 0
        tempdistno1 = 0
        ' Rows was set to 3, so row 1 stays blank and writing starts at row 2. From here on, j
        ' points at the last, still-empty grid row.
        j = 2
        While Not rsemi.EOF
            If JK_Modprogress.JK_ReSetProgressbar("EMI Due List Interest Calculation ", "Preparing...", 0, 0, "", -1) = True Then
                JK_Modprogress.JK_CloseProgressbar()
                If rsemi.State = ADODB.ObjectStateEnum.adStateOpen Then rsemi.Close()
                If rsemi1.State = ADODB.ObjectStateEnum.adStateOpen Then rsemi1.Close()
                oconn.Close()
                Exit Sub
            End If
            tempdistno = rsemi.Fields("DISTRICTNAME").Value
            ' A change of district closes the previous group. Its subtotal row is written only
            ' when the group had more than one EMI, so a single-EMI district gets none. The new
            ' district name then goes on its own yellow row.
            If tempdistno <> prevdistno Then
                If cnt > 1 Then
                    myform.MSHFlexGrid1.Row = j
                    myform.MSHFlexGrid1.Col = 1
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(j, 1, "Total " & Val(cnt))
                    myform.MSHFlexGrid1.Row = j
                    myform.MSHFlexGrid1.Col = 4
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(j, 4, Format(GTotalemicount, "########0.00"))
                    myform.MSHFlexGrid1.Row = j
                    myform.MSHFlexGrid1.Col = 5
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(j, 5, Format(GTotalColl, "########0.00"))
                    If GTotalLoan > 0 Then
                        myform.MSHFlexGrid1.Row = j
                        myform.MSHFlexGrid1.Col = 8
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.set_TextMatrix(j, 8, Format(GTotalLoan, "########0.00"))
                    End If
                    ' The pattern used throughout: take the current row count as the next row
                    ' index, then add one row, so j is again a fresh empty row at the bottom.
                    j = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                End If
                GTotalemicount = 0
                GTotalColl = 0
                GTotalLoan = 0
                ' bGTotalInt adds up each finished district's EMI count.
                bGTotalInt = bGTotalInt + cnt
                cnt = 0
                myform.MSHFlexGrid1.Row = j
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(j, 1, rsemi.Fields("DISTRICTNAME").Value)
                j = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            End If
            prevdistno = rsemi.Fields("DISTRICTNAME").Value
            i = 0
            ' Columns 4 to 6 receive TOTEMIAMT, TOTDUEAMT and TOTPAID; the first two also feed the
            ' subtotals and grand totals.
            myform.MSHFlexGrid1.set_TextMatrix(j, i, rsemi.Fields("emino").Value)
            i = i + 1
            myform.MSHFlexGrid1.set_TextMatrix(j, i, rsemi.Fields("partyname").Value)
            i = i + 1
            myform.MSHFlexGrid1.set_TextMatrix(j, i, rsemi.Fields("invno").Value)
            i = i + 1
            myform.MSHFlexGrid1.set_TextMatrix(j, i, rsemi.Fields("mobileno").Value)
            i = i + 1
            myform.MSHFlexGrid1.set_TextMatrix(j, i, Format(rsemi.Fields("TOTEMIAMT").Value, "########0.00"))
            i = i + 1
            GTotalemicount = GTotalemicount + Val(rsemi.Fields("TOTEMIAMT").Value.ToString)
            GTotalEmi1 = GTotalEmi1 + Val(rsemi.Fields("TOTEMIAMT").Value.ToString)
            myform.MSHFlexGrid1.set_TextMatrix(j, i, Format(rsemi.Fields("TOTDUEAMT").Value, "########0.00"))
            i = i + 1
            myform.MSHFlexGrid1.set_TextMatrix(j, i, Format(rsemi.Fields("TOTPAID").Value, "########0.00"))
            i = i + 1
            GTotalColl = GTotalColl + Val(rsemi.Fields("TOTDUEAMT").Value.ToString)
            GTotalColl1 = GTotalColl1 + Val(rsemi.Fields("TOTDUEAMT").Value.ToString)
            If rsemi1.State = 1 Then
                If rsemi1.RecordCount > 0 Then
                    ' The filter narrows rsemi1 to this party and district, and RecordCount then
                    ' counts only the matching rows. PCODE goes in unquoted, and DISTRICTNAME has
                    ' its apostrophes doubled so a name containing one still parses.
                    rsemi1.Filter = "PCODE=" & rsemi.Fields("pcode").Value & " and DISTRICTNAME='" & Replace(rsemi.Fields("DISTRICTNAME").Value.ToString, "'", "''") & "'"
                    If rsemi1.RecordCount > 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(j, i, rsemi1.Fields("EMICOUNT").Value)
                        i = i + 1
                        myform.MSHFlexGrid1.set_TextMatrix(j, i, Format(rsemi1.Fields("TOTDUE").Value, "########0.00"))
                        ' Earlier-dues cells repeat on every EMI row of a party, but the amount is
                        ' added to the totals only the first time. The surrounding commas keep
                        ' codes distinct: ",112," does not contain ",12,", so party 12 is still
                        ' counted once.
                        If InStr(tempPcode, "," & rsemi.Fields("pcode").Value & ",") = 0 Then
                            GTotalLoan = GTotalLoan + Val(rsemi1.Fields("TOTDUE").Value.ToString)
                            GTotalLoan1 = GTotalLoan1 + Val(rsemi1.Fields("TOTDUE").Value.ToString)
                            tempPcode = tempPcode & "," & rsemi.Fields("pcode").Value & ","
                        End If
                    End If
                    ' Clearing the filter restores the full rsemi1 for the next row's lookup.
                    rsemi1.Filter = ADODB.FilterGroupEnum.adFilterNone
                End If
            End If
            If JK_Modprogress.JK_ReSetProgressbar("EMI Due List Interest Calculation ", "Preparing...", 0, 0, "", -1) = True Then
                JK_Modprogress.JK_CloseProgressbar()
                If rsemi.State = ADODB.ObjectStateEnum.adStateOpen Then rsemi.Close()
                If rsemi1.State = ADODB.ObjectStateEnum.adStateOpen Then rsemi1.Close()
                oconn.Close()
                Exit Sub
            End If
            ' cnt counts EMI rows in the current district; it supplies the "Total n" label and the
            ' more-than-one test.
            cnt = cnt + 1
            j = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            rsemi.MoveNext()
        End While
        ' This closes the last district the same way the loop closes earlier ones, since no later
        ' district change triggers it. The label here reads "Total : n".
        bGTotalInt = bGTotalInt + cnt
        If cnt > 1 Then
            myform.MSHFlexGrid1.Row = j
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(j, 1, "Total : " & Val(cnt))
            myform.MSHFlexGrid1.Row = j
            myform.MSHFlexGrid1.Col = 4
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(j, 4, Format(GTotalemicount, "########0.00"))
            myform.MSHFlexGrid1.Row = j
            myform.MSHFlexGrid1.Col = 5
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(j, 5, Format(GTotalColl, "########0.00"))
            If GTotalLoan > 0 Then
                myform.MSHFlexGrid1.Row = j
                myform.MSHFlexGrid1.Col = 8
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(j, 8, Format(GTotalLoan, "########0.00"))
            End If
            j = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        End If
        ' Advancing j once more leaves the loop's empty row as a spacer, so a blank row always
        ' precedes the grand total row.
        j = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.Row = j
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(j, 1, "G Total : ")
        myform.MSHFlexGrid1.Row = j
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        ' The grand totals come from the 1-suffixed sums, which accumulate across every district.
        myform.MSHFlexGrid1.set_TextMatrix(j, 4, Format(GTotalEmi1, "########0.00"))
        myform.MSHFlexGrid1.Row = j
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(j, 5, Format(GTotalColl1, "########0.00"))
        If GTotalLoan1 > 0 Then
            myform.MSHFlexGrid1.Row = j
            myform.MSHFlexGrid1.Col = 8
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(j, 8, Format(GTotalLoan1, "########0.00"))
        End If
        j = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        JK_Modprogress.JK_CloseProgressbar()
        If rsemi.State = ADODB.ObjectStateEnum.adStateOpen Then rsemi.Close()
        If oconn.State = 1 Then oconn.Close()
    End Sub

End Class
