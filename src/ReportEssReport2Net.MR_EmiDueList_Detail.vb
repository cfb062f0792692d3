Imports ADODB

Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' Builds a detail EMI due report in myform's grid, grouped by party name with subtotals and a
    ''' grand total. Each row is one installment month, between p_Dt1 and p_Dt2, that is not fully
    ''' adjusted. EMI number, party and mobile appear only when they differ from the row above. A
    ''' True return from JK_ReSetProgressbar, checked after the query and at each row, cancels the
    ''' report. It closes the progress bar, recordset and connection and exits.
    ''' </summary>
    Sub MR_EmiDueList_Detail(ByVal myform As Object, ByVal constring As String, _
                 ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, ByVal cdt1 As Date, ByVal cdt2 As Date, _
                 ByVal pcode As String, ByVal chkbx As Integer, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Errors skip the failing statement instead of stopping the report, so a bad value leaves
        ' its cell blank.
        On Error Resume Next
        Dim cellcnt, sqlstring, curpartyname, lastpartyname, nxtpartyname, prevpartyname As Object
        Dim prevemino, nxtemino, prevmobno, nxtmobno As Object
        Dim crow, grpcnt, totgrpcnt As Object
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim totempiamt As Double, totempidue As Double, G_empitotal As Double, G_empidue As Double
        Dim r_Rs As New ADODB.Recordset, Rs1 As New ADODB.Recordset
        JK_ShowProgressbar("EMI Due List Interest Calculation ", "Preparing...", myform, 0, 0, "")
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| EMI Due List Interest Calculation ||"
        myform.Label3.Text = "EMI Due List From : " & Format(cdt1, "dd/MM/yy") & " To : " & Format(cdt2, "dd/MM/yy")
        myform.Show()
        cellcnt = 0
        myform.MSHFlexGrid1.Clear()
        ' Two rows with one fixed header make row 1 the first data row, which matches crow = 1
        ' below.
        myform.MSHFlexGrid1.Rows = 2
        ' The loop fills the seven columns by index. They are 0 EMI number, 1 party, 2 invoice, 3
        ' mobile, 4 month, 5 TOTEMIAMT and 6 TOTDUEAMT.
        myform.MSHFlexGrid1.set_Cols(7)
        myform.mshflexgrid1.fixedrows = 1
        myform.MSHFlexGrid1.set_TextMatrix(0, cellcnt, "EMINO") : myform.MSHFlexGrid1.set_ColWidth(cellcnt, 800) : myform.MSHFlexGrid1.set_ColAlignment(cellcnt, 7) : myform.MSHFlexGrid1.set_ColAlignmentFixed(cellcnt, 1)
        cellcnt = cellcnt + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, cellcnt, "PARTY ") : myform.MSHFlexGrid1.set_ColWidth(cellcnt, 3000) : myform.MSHFlexGrid1.set_ColAlignment(cellcnt, 1) : myform.MSHFlexGrid1.set_ColAlignmentFixed(cellcnt, 1)
        cellcnt = cellcnt + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, cellcnt, "INVNO") : myform.MSHFlexGrid1.set_ColWidth(cellcnt, 1000) : myform.MSHFlexGrid1.set_ColAlignment(cellcnt, 1) : myform.MSHFlexGrid1.set_ColAlignmentFixed(cellcnt, 1)
        cellcnt = cellcnt + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, cellcnt, "MOBILE") : myform.MSHFlexGrid1.set_ColWidth(cellcnt, 1300) : myform.MSHFlexGrid1.set_ColAlignment(cellcnt, 1) : myform.MSHFlexGrid1.set_ColAlignmentFixed(cellcnt, 1)
        cellcnt = cellcnt + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, cellcnt, "EMI MONTH") : myform.MSHFlexGrid1.set_ColWidth(cellcnt, 1300) : myform.MSHFlexGrid1.set_ColAlignment(cellcnt, 1) : myform.MSHFlexGrid1.set_ColAlignmentFixed(cellcnt, 1)
        cellcnt = cellcnt + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, cellcnt, "LOAN AMT") : myform.MSHFlexGrid1.set_ColWidth(cellcnt, 1300) : myform.MSHFlexGrid1.set_ColAlignment(cellcnt, 7) : myform.MSHFlexGrid1.set_ColAlignmentFixed(cellcnt, 7)
        cellcnt = cellcnt + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, cellcnt, "EMI AMT DUE") : myform.MSHFlexGrid1.set_ColWidth(cellcnt, 1500) : myform.MSHFlexGrid1.set_ColAlignment(cellcnt, 7) : myform.MSHFlexGrid1.set_ColAlignmentFixed(cellcnt, 7)

        ' The party codes in pcode are bound as parameters, one "?" per code.
        Dim partyValues As System.Collections.Generic.List(Of Object)
        partyValues = PartyCodeValues(pcode)
        ' The innermost level nets each installment against its summed adjustvalue rows, with null
        ' counting as 0. The outer level groups per EMI and month and keeps the months whose
        ' amount exceeds their adjustments. The ORDER BY covers PARTYNAME only, which is what the
        ' party group breaks depend on.
        sqlstring = "select EMINO,INVNO,PARTYNAME,ADDRESS1,CITY,MOBILENO,STATENAME,PCODE,LOANAMOUNT,EMIMONTH,sum(EMIAMOUNT) AS TOTEMIAMT,SUM(PAID) AS TOTPAID, SUM(ADJAMT) AS TOTADJAMT, SUM(DUEAMT) AS TOTDUEAMT from (select EMI.EMINO,EMI.INVNO,EMI.PARTYNAME,PARTY.ADDRESS1,PARTY.CITY,EMI.MOBILENO,STATEMASTER.STATENAME,EMI.PCODE,EMI.LOANAMOUNT,EMIDETAIL.EMIMONTH,EMIDETAIL.EMIAMOUNT,EMIDETAIL.PAID,SUM(IIF(adjustvalue.AMOUNT IS NULL,0,adjustvalue.AMOUNT)) AS ADJAMT,(EMIDETAIL.EMIAMOUNT-SUM(IIF(adjustvalue.AMOUNT IS NULL,0,adjustvalue.AMOUNT))) AS DUEAMT " & _
                        " from (((EMI left join EMIDETAIL ON EMI.EMINO=EMIDETAIL.EMINO)left join party on emi.pcode=party.pcode)LEFT JOIN STATEMASTER ON PARTY.STATECODE=STATEMASTER.STATECODE)left join adjustvalue on emidetail.jrlno=adjustvalue.TOno Where" & _
                        " emidetail.emimonth BETWEEN # " & p_Dt1 & "# and # " & p_Dt2 & " #   and party.pcode in (" & String.Join(",", System.Linq.Enumerable.Repeat("?", partyValues.Count)) & ")  " & _
                        " GROUP BY EMI.EMINO,EMI.INVNO,EMI.PARTYNAME,PARTY.ADDRESS1,PARTY.CITY,EMI.MOBILENO,STATEMASTER.STATENAME,EMI.PCODE,EMI.LOANAMOUNT,EMIDETAIL.EMIMONTH,EMIDETAIL.EMIAMOUNT,EMIDETAIL.PAID  " & _
                        " order by EMI.PARTYNAME) GROUP BY EMINO,INVNO,PARTYNAME,ADDRESS1,CITY,MOBILENO,STATENAME,PCODE,LOANAMOUNT,EMIMONTH HAVING sum(EMIAMOUNT)>SUM(ADJAMT)  ORDER BY PARTYNAME"
        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = cn
        cmd.CommandText = sqlstring
        ' The placeholder count and the parameters come from the same partyValues list, so they
        ' agree in number and order.
        AppendPartyParams(cmd, partyValues)
        r_Rs = Nothing
        r_Rs = New ADODB.Recordset
        r_Rs.Open(cmd, , CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If JK_ReSetProgressbar("EMI Due List Interest Calculation ", "Preparing...", 0, 0, "", -1) = True Then JK_CloseProgressbar() : r_Rs.Close() : cn.Close() : Exit Sub
        ' These prev, nxt and last variables carry the previous row's values, for the group break
        ' and for blanking repeated cells.
        curpartyname = ""
        lastpartyname = ""
        nxtpartyname = ""
        prevpartyname = ""
        prevmobno = ""
        prevmobno = ""
        prevemino = 0
        nxtemino = 0
        crow = 1
        Do While Not r_Rs.EOF
            If JK_ReSetProgressbar("EMI Due List Interest Calculation ", "Preparing...", 0, 0, "", -1) = True Then JK_CloseProgressbar() : r_Rs.Close() : cn.Close() : Exit Sub
            nxtpartyname = r_Rs.Fields("partyname").Value
            ' A change of party name closes the previous group. The yellow "Total n" row appears
            ' only if that group had more than one row, and the per-party sums then restart.
            If nxtpartyname <> prevpartyname Then
                If grpcnt > 1 Then
                    myform.MSHFlexGrid1.Row = crow
                    myform.MSHFlexGrid1.Col = 3
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(crow, 3, "Total " & Val(grpcnt))
                    myform.MSHFlexGrid1.Row = crow
                    myform.MSHFlexGrid1.Col = 5
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(crow, 5, Format(totempiamt, "########0.00"))
                    myform.MSHFlexGrid1.Row = crow
                    myform.MSHFlexGrid1.Col = 6
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(crow, 6, Format(totempidue, "########0.00"))
                    crow = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                End If
                totempiamt = 0
                totempidue = 0
                totgrpcnt = totgrpcnt + grpcnt
                grpcnt = 0
            End If
            prevpartyname = r_Rs.Fields("partyname").Value
            cellcnt = 0
            prevemino = r_Rs.Fields("emino").Value
            ' A cell is written only when its value differs from the previous row, but cellcnt
            ' still advances so later columns stay aligned. For example, EMI 5 due in two
            ' consecutive months shows only invoice, month and amounts on its second row. The
            ' mobile check compares with the previous row even across a party change.
            If nxtemino <> prevemino Then
                myform.MSHFlexGrid1.set_TextMatrix(crow, cellcnt, r_Rs.Fields("emino").Value)
                cellcnt = cellcnt + 1
            Else
                cellcnt = cellcnt + 1
            End If
            nxtemino = r_Rs.Fields("emino").Value
            curpartyname = r_Rs.Fields("partyname").Value
            If curpartyname <> lastpartyname Then
                myform.MSHFlexGrid1.set_TextMatrix(crow, cellcnt, r_Rs.Fields("partyname").Value)
                cellcnt = cellcnt + 1
            Else
                cellcnt = cellcnt + 1
            End If
            lastpartyname = r_Rs.Fields("partyname").Value
            myform.MSHFlexGrid1.set_TextMatrix(crow, cellcnt, r_Rs.Fields("invno").Value)
            cellcnt = cellcnt + 1
            prevmobno = r_Rs.Fields("mobileno").Value
            If nxtmobno <> prevmobno Then
                myform.MSHFlexGrid1.set_TextMatrix(crow, cellcnt, r_Rs.Fields("mobileno").Value)
                cellcnt = cellcnt + 1
            Else
                cellcnt = cellcnt + 1
            End If
            nxtmobno = r_Rs.Fields("mobileno").Value

            myform.MSHFlexGrid1.set_TextMatrix(crow, cellcnt, Format(CDate(r_Rs.Fields("emimonth").Value), "dd MMM yy"))
            cellcnt = cellcnt + 1
            myform.MSHFlexGrid1.set_TextMatrix(crow, cellcnt, Format(r_Rs.Fields("TOTEMIAMT").Value, "########0.00"))
            cellcnt = cellcnt + 1
            ' totempiamt and totempidue are per-party sums, reset at each break; the G_ sums run
            ' across the whole report.
            totempiamt = totempiamt + Val(r_Rs.Fields("TOTEMIAMT").Value.ToString)
            G_empitotal = G_empitotal + Val(r_Rs.Fields("TOTEMIAMT").Value.ToString)
            myform.MSHFlexGrid1.set_TextMatrix(crow, cellcnt, Format(r_Rs.Fields("TOTDUEAMT").Value, "########0.00"))
            totempidue = totempidue + Val(r_Rs.Fields("TOTDUEAMT").Value.ToString)
            G_empidue = G_empidue + Val(r_Rs.Fields("TOTDUEAMT").Value.ToString)
            grpcnt = grpcnt + 1
            ' The next row index is taken as the current row count before adding one row, so crow
            ' always points at an empty bottom row.
            crow = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            r_Rs.MoveNext()
        Loop
        ' This closes the final party group, which no later name change would trigger.
        totgrpcnt = totgrpcnt + grpcnt
        If grpcnt > 1 Then
            myform.MSHFlexGrid1.Row = crow
            myform.MSHFlexGrid1.Col = 3
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(crow, 3, "Total : " & Val(grpcnt))
            myform.MSHFlexGrid1.Row = crow
            myform.MSHFlexGrid1.Col = 5
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(crow, 5, Format(totempiamt, "########0.00"))
            myform.MSHFlexGrid1.Row = crow
            myform.MSHFlexGrid1.Col = 6
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(crow, 6, Format(totempidue, "########0.00"))
            crow = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        End If
        ' Advancing crow again leaves a blank spacer row before the grand total, whose label shows
        ' the total number of rows listed.
        crow = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.Row = crow
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(crow, 1, "G Total : " & Val(totgrpcnt))
        myform.MSHFlexGrid1.Row = crow
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(crow, 5, Format(G_empitotal, "########0.00"))
        myform.MSHFlexGrid1.Row = crow
        myform.MSHFlexGrid1.Col = 6
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(crow, 6, Format(G_empidue, "########0.00"))
        crow = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        JK_CloseProgressbar()
        If r_Rs.State = ObjectStateEnum.adStateOpen Then r_Rs.Close()
        If cn.State = ObjectStateEnum.adStateOpen Then cn.Close()
    End Sub
End Class
