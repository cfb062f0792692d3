Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class ReportEssReport2Net


    ''' <summary>
    ''' This fills the same seven-column grid from the same outstanding-EMI query. It writes a
    ''' heading row per district, a HQTR Total after each district with more than one line, and a
    ''' grand total row that also shows the total line count. There are no per-party subtotals.
    ''' </summary>
    Public Sub MR_EmiDueListHqtr_Detail_Backup(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, ByVal cdt1 As Date, ByVal cdt2 As Date _
                                  , ByVal pcode As String, ByVal chkbx As Integer, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Int32 = 0)
        ' All runtime errors are suppressed, and execution continues at the next statement. No
        ' exception from the query or the grid reaches the caller.
        On Error Resume Next
        Dim SQLstring, retcol, retcol1, retcol2, rowsbalcol, emino, columns, partyname As Object

        Dim prevstatus, MOBILENO As Object
        Dim districtname, districtprevstatus As Object
        Dim cn1 As New ADODB.Connection
        ' amt_tot_due and amt_tot_paid hold the current district's sums of TOTEMIAMT and
        ' TOTDUEAMT, and amt_tall2 and amt_tall3 hold the same sums for the whole report.
        Dim amt_tot_due, amt_tot_paid, amt_tall2, amt_tall3 As Double
        Dim rs1 As New ADODB.Recordset
        Dim rs_temp1 As New ADODB.Recordset

        ' District_Tot_Count counts the lines in the current district, and partyhqtr_totcount
        ' accumulates those counts for the grand total. Both start unset and are treated as 0 in
        ' the arithmetic and comparisons below.
        Dim District_Tot_Count, partyhqtr_totcount, gtotcount As Object
        cn1.Open(constring)
        amt_tot_due = 0
        amt_tot_paid = 0
        JK_Modprogress.JK_ShowProgressbar("EMI Due List Interest Calculation ", "Preparing...", myform, 0, 0, "")
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, CType(myform.Label3.Font.size, Single), FontStyle.Bold)
        myform.Text = "|| Hqtr Wise EMI Due List Interest Calculation ||"
        myform.Label3.Text = "Hqtr Wise EMI Due List From : " & Format(cdt1, "dd/MM/yy") & " To : " & Format(cdt2, "dd/MM/yy")
        myform.Show()

        columns = 0

        ' Row 0 is the fixed header and row 1 stays empty. Data starts at row 2, because gtotcount
        ' is set to 2 further down.
        myform.MSHFlexGrid1.Clear()
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(7)
        myform.mshflexgrid1.fixedrows = 1

        ' The loop writes values in this header order by incrementing columns, so any column
        ' change must be made in both places.
        myform.MSHFlexGrid1.set_TextMatrix(0, columns, "EMINO")

        myform.MSHFlexGrid1.set_ColWidth(columns, 800)
        myform.MSHFlexGrid1.set_ColAlignment(columns, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(columns, 1)

        columns = columns + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, columns, "PARTY ")
        myform.MSHFlexGrid1.set_ColWidth(columns, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(columns, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(columns, 1)

        columns = columns + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, columns, "INVNO")
        myform.MSHFlexGrid1.set_ColWidth(columns, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(columns, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(columns, 1)

        columns = columns + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, columns, "MOBILE")
        myform.MSHFlexGrid1.set_ColWidth(columns, 1300)
        myform.MSHFlexGrid1.set_ColAlignment(columns, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(columns, 1)

        columns = columns + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, columns, "EMI MONTH")
        myform.MSHFlexGrid1.set_ColWidth(columns, 1300)
        myform.MSHFlexGrid1.set_ColAlignment(columns, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(columns, 1)

        columns = columns + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, columns, "LOAN AMT")
        myform.MSHFlexGrid1.set_ColWidth(columns, 1300)
        myform.MSHFlexGrid1.set_ColAlignment(columns, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(columns, 7)


        columns = columns + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, columns, "EMI AMT DUE")
        myform.MSHFlexGrid1.set_ColWidth(columns, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(columns, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(columns, 7)

        ' The party codes in pcode are bound as parameters, one "?" per code.
        Dim partyValues As System.Collections.Generic.List(Of Object)
        ' AppendPartyParams must add the values in the same order as the "?" placeholders built
        ' from this list.
        partyValues = PartyCodeValues(pcode)
        ' This is the same query as in MR_EmiDueListHqtr_Detail. It returns one row per EMI and
        ' month whose EMI amount exceeds its summed adjustments, with DUEAMT = EMIAMOUNT minus
        ' adjustments, sorted by district name and then party name.
        SQLstring = "select EMINO,INVNO,PARTYNAME,ADDRESS1,CITY,[DISTRICT] AS DISTRICTNAME,MOBILENO,STATENAME,PCODE,LOANAMOUNT,EMIMONTH," & _
               "sum(EMIAMOUNT) AS TOTEMIAMT,SUM(PAID) AS TOTPAID, SUM(ADJAMT) AS TOTADJAMT, SUM(DUEAMT) AS TOTDUEAMT from (select EMI.EMINO,EMI.INVNO,EMI.PARTYNAME,PARTY.ADDRESS1,PARTY.CITY," & _
               "iif(DISTRICT.DISTRICTNAME is null or len(DISTRICT.DISTRICTNAME)<=0,'BLANK',DISTRICT.DISTRICTNAME) as [DISTRICT]," & _
               "EMI.MOBILENO,STATEMASTER.STATENAME,EMI.PCODE,EMI.LOANAMOUNT,EMIDETAIL.EMIMONTH,EMIDETAIL.EMIAMOUNT,EMIDETAIL.PAID," & _
               "SUM(IIF(adjustvalue.AMOUNT IS NULL,0,adjustvalue.AMOUNT)) AS ADJAMT," & _
               "(EMIDETAIL.EMIAMOUNT-SUM(IIF(adjustvalue.AMOUNT IS NULL,0,adjustvalue.AMOUNT))) AS DUEAMT " & _
               " from ((((EMI left join EMIDETAIL ON EMI.EMINO=EMIDETAIL.EMINO)" & _
               "left join party on emi.pcode=party.pcode)left join district on party.partydistrict=district.districtno)" & _
               "LEFT JOIN STATEMASTER ON PARTY.STATECODE=STATEMASTER.STATECODE)left join adjustvalue on emidetail.jrlno=adjustvalue.TOno " & _
               "Where emidetail.emimonth BETWEEN # " & p_Dt1 & "# and # " & p_Dt2 & " #   and party.pcode in (" & String.Join(",", System.Linq.Enumerable.Repeat("?", partyValues.Count)) & ")  " & _
               " GROUP BY EMI.EMINO,EMI.INVNO,EMI.PARTYNAME,PARTY.ADDRESS1,PARTY.CITY," & _
               "DISTRICT.DISTRICTNAME,EMI.MOBILENO,STATEMASTER.STATENAME,EMI.PCODE,EMI.LOANAMOUNT,EMIDETAIL.EMIMONTH,EMIDETAIL.EMIAMOUNT,EMIDETAIL.PAID  " & _
               " order by EMI.PARTYNAME) GROUP BY EMINO,INVNO,PARTYNAME,ADDRESS1,CITY,[DISTRICT]," & _
               "MOBILENO,STATENAME,PCODE,LOANAMOUNT,EMIMONTH HAVING sum(EMIAMOUNT)>SUM(ADJAMT)" & _
               "  ORDER BY [DISTRICT],PARTYNAME"

        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = cn1
        cmd.CommandText = SQLstring
        AppendPartyParams(cmd, partyValues)
        rs1 = Nothing
        rs1 = New Recordset
        ' 3 and -1 are the numeric ADO values of adOpenStatic and adLockUnspecified.
        rs1.Open(cmd, , 3, -1)

        ' A True result closes the progress bar, recordset and connection, then jumps to
        ' EndProcess, which simply ends the method.
        If JK_Modprogress.JK_ReSetProgressbar("EMI Due List Interest Calculation ", "Preparing...", 0, 0, "", -1) = True Then JK_CloseProgressbar() : rs1.Close() : cn1.Close() : GoTo EndProcess

        ' These trackers hold the previous record's values. Starting them empty or zero ensures
        ' the first record's EMI number, party name and mobile number are written.
        partyname = ""
        retcol = ""
        retcol1 = ""
        rowsbalcol = ""
        MOBILENO = ""
        MOBILENO = ""
        emino = 0
        prevstatus = 0
        gtotcount = 2

        Do While rs1.EOF = False

            If JK_ReSetProgressbar("EMI Due List Interest Calculation ", "Preparing...", 0, 0, "", -1) = True Then JK_CloseProgressbar() : rs1.Close() : cn1.Close() : Exit Sub
            districtname = rs1.Fields("DISTRICTNAME").Value

            ' On the first record districtprevstatus is unset, and the query never returns an
            ' empty district name, so a district heading is always written first.
            If districtname <> districtprevstatus Then

                ' A district's HQTR Total row is written only when it had at least two lines. It
                ' shows that line count and the district's two sums.
                If District_Tot_Count > 1 Then


                    myform.MSHFlexGrid1.Row = gtotcount
                    myform.MSHFlexGrid1.Col = 1
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(gtotcount, 1, "HQTR Total " & Val(District_Tot_Count))

                    myform.MSHFlexGrid1.Row = gtotcount
                    myform.MSHFlexGrid1.Col = 5
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(gtotcount, 5, Format(amt_tot_due, "########0.00"))


                    myform.MSHFlexGrid1.Row = gtotcount
                    myform.MSHFlexGrid1.Col = 6
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(gtotcount, 6, Format(amt_tot_paid, "########0.00"))
                    gtotcount = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                End If
                amt_tot_due = 0
                amt_tot_paid = 0

                ' The finished district's line count is added to the grand count before being
                ' reset. A district of one line still counts toward the grand total.
                partyhqtr_totcount = partyhqtr_totcount + District_Tot_Count

                District_Tot_Count = 0

                ' The district name sits alone on a highlighted row, and the district's records
                ' follow on the next row.
                myform.MSHFlexGrid1.Row = gtotcount
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(gtotcount, 1, rs1.Fields("DISTRICTNAME").Value)
                gtotcount = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            End If
            districtprevstatus = rs1.Fields("DISTRICTNAME").Value

            columns = 0
            emino = rs1.Fields("emino").Value

            ' The EMI number is written only when it changes from the previous record. columns
            ' advances either way, keeping later values in fixed columns.
            If emino <> prevstatus Then
                myform.MSHFlexGrid1.set_TextMatrix(gtotcount, columns, rs1.Fields("emino").Value)

                columns = columns + 1
            Else
                columns = columns + 1
            End If

            prevstatus = rs1.Fields("emino").Value

            partyname = rs1.Fields("partyname").Value
            ' The party name is written only on the first line of each run of the same party.
            If partyname <> retcol Then

                myform.MSHFlexGrid1.set_TextMatrix(gtotcount, columns, rs1.Fields("partyname").Value)

                columns = columns + 1
            Else
                columns = columns + 1
            End If

            retcol = rs1.Fields("partyname").Value

            myform.MSHFlexGrid1.set_TextMatrix(gtotcount, columns, rs1.Fields("invno").Value)
            columns = columns + 1

            MOBILENO = rs1.Fields("mobileno").Value
            ' The mobile number is suppressed whenever it repeats the previous record's,
            ' regardless of party.
            If MOBILENO <> retcol2 Then
                myform.MSHFlexGrid1.set_TextMatrix(gtotcount, columns, rs1.Fields("mobileno").Value)
                columns = columns + 1
            Else
                columns = columns + 1
            End If
            retcol2 = rs1.Fields("mobileno").Value

            myform.MSHFlexGrid1.set_TextMatrix(gtotcount, columns, Format(CDate(rs1.Fields("emimonth").Value), "dd MMM yy"))
            columns = columns + 1

            myform.MSHFlexGrid1.set_TextMatrix(gtotcount, columns, Format(rs1.Fields("TOTEMIAMT").Value, "########0.00"))
            columns = columns + 1

            ' Val of ToString turns a null amount into 0 before it is added to the district and
            ' grand sums.
            amt_tot_due = amt_tot_due + Val(rs1.Fields("TOTEMIAMT").Value.ToString)
            amt_tall2 = amt_tall2 + Val(rs1.Fields("TOTEMIAMT").Value.ToString)

            myform.MSHFlexGrid1.set_TextMatrix(gtotcount, columns, Format(rs1.Fields("TOTDUEAMT").Value, "########0.00"))

            amt_tot_paid = amt_tot_paid + Val(rs1.Fields("TOTDUEAMT").Value.ToString)
            amt_tall3 = amt_tall3 + Val(rs1.Fields("TOTDUEAMT").Value.ToString)

            ' This counts the line toward the district's count.
            District_Tot_Count = District_Tot_Count + 1

            If JK_ReSetProgressbar("EMI Due List Interest Calculation ", "Preparing...", 0, 0, "", -1) = True Then JK_CloseProgressbar() : rs1.Close() : cn1.Close() : Exit Sub
            ' gtotcount moves to the grid's last row, and one row is added, so the next record or
            ' total goes into a fresh row with an empty row always trailing.
            gtotcount = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

            rs1.MoveNext()

        Loop

        ' The final district's count is added here, because no further district change will do it.
        partyhqtr_totcount = partyhqtr_totcount + District_Tot_Count

        ' The last district gets its HQTR Total under the same more-than-one-line rule used inside
        ' the loop.
        If District_Tot_Count > 1 Then


            myform.MSHFlexGrid1.Row = gtotcount
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(gtotcount, 1, "HQTR Total : " & Val(District_Tot_Count))

            myform.MSHFlexGrid1.Row = gtotcount
            myform.MSHFlexGrid1.Col = 5
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(gtotcount, 5, Format(amt_tot_due, "########0.00"))

            myform.MSHFlexGrid1.Row = gtotcount
            myform.MSHFlexGrid1.Col = 6
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(gtotcount, 6, Format(amt_tot_paid, "########0.00"))
            gtotcount = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        End If

        ' Moving to a newly added row leaves the trailing empty row as a blank gap before the
        ' grand total.
        gtotcount = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.Row = gtotcount
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True
        ' The grand total label carries the total number of lines. For example, districts of 3
        ' lines and 1 line give "G Total : 4".
        myform.MSHFlexGrid1.set_TextMatrix(gtotcount, 1, "G Total : " & Val(partyhqtr_totcount))

        myform.MSHFlexGrid1.Row = gtotcount
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(gtotcount, 5, Format(amt_tall2, "########0.00"))


        myform.MSHFlexGrid1.Row = gtotcount
        myform.MSHFlexGrid1.Col = 6
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(gtotcount, 6, Format(amt_tall3, "########0.00"))
        gtotcount = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        JK_CloseProgressbar()

        ' Each object is closed only when its State is 1, so an early failure that left them
        ' closed does not stop the method from reaching its end.
        If rs1.State = 1 Then rs1.Close()
        If cn1.State = 1 Then cn1.Close()
EndProcess:
    End Sub


End Class
