Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports ADODB
Partial Public Class ReportEssReport2Net
    Public Sub MR_EmiDueListHqtr_Detail(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal pcode As String, chkbx As Integer, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Every runtime error in this method is suppressed and execution resumes at the next
        ' statement. A failed open, a missing field or a bad grid call therefore raises nothing to
        ' the caller, and the rest of the method keeps running with whatever values were left.
        On Error Resume Next
        Dim RowNo As Object, ColNo As Object, sql As Object
        Dim PARTYNAME As Object, address1 As Object, city As Object, DISTRICT As Object, MOBILENO As Object
        Dim EMINO As Object, invno As Object
        Dim VName As Object, VEmino As Object, Vmob As Object

        Dim tcon As New ADODB.Connection
        ' The connection opened here is closed on each of the three early returns and again at the
        ' end, after the recordset is closed.
        tcon.Open(constring)

        Dim STARTDATE1, NEXTPAYMENTDATE1 As Date
        Dim totdueamt, tototdueamt, totnetpay, totemiamt, tototemiamt As Double
        Dim tototnetpay As Object


        Dim rsmrreg1 As New ADODB.Recordset, rsmrreg As New ADODB.Recordset

        ' The progress bar is shown before the query runs. JK_ReSetProgressbar is then polled with
        ' the same title and text at each check below.
        Call JK_ShowProgressbar("EMI Due List Interest Calculation ", "Preparing...", myform, 0, 0, "")

        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString(), myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        myform.Text = "|| Hqtr Wise EMI Due List Interest Calculation ||"
        ' The heading shows cdt1 and cdt2, but the query filters on p_Dt1 and p_Dt2. The heading
        ' matches the data only when callers pass the same range in both pairs.
        myform.Label3.Text = "Hqtr Wise EMI Due List From : " & Format(cdt1, "dd/MM/yy") & " To : " & Format(cdt2, "dd/MM/yy") & ""
        myform.Show()

        ColNo = 0


        ' The grid is reset to three rows and seven columns, with row 0 as the fixed header. Row 1
        ' is left empty, and data writing starts at row 2 (RowNo is set to 2 further down).
        myform.MSHFlexGrid1.Clear()
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(7)
        myform.mshflexgrid1.fixedrows = 1


        ' The headers are laid out left to right by bumping ColNo. The record loop fills cells in
        ' this same column order, so adding or moving a column means changing both places.
        myform.MSHFlexGrid1.set_TextMatrix(0, ColNo, "EMINO")
        myform.MSHFlexGrid1.set_ColWidth(ColNo, 800)
        myform.MSHFlexGrid1.set_ColAlignment(ColNo, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(ColNo, 1)
        ColNo = ColNo + 1

        myform.MSHFlexGrid1.set_TextMatrix(0, ColNo, "PARTY ")
        myform.MSHFlexGrid1.set_ColWidth(ColNo, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(ColNo, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(ColNo, 1)
        ColNo = ColNo + 1

        myform.MSHFlexGrid1.set_TextMatrix(0, ColNo, "INVNO")
        myform.MSHFlexGrid1.set_ColWidth(ColNo, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(ColNo, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(ColNo, 1)
        ColNo = ColNo + 1

        myform.MSHFlexGrid1.set_TextMatrix(0, ColNo, "MOBILE")
        myform.MSHFlexGrid1.set_ColWidth(ColNo, 1300)
        myform.MSHFlexGrid1.set_ColAlignment(ColNo, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(ColNo, 1)
        ColNo = ColNo + 1

        myform.MSHFlexGrid1.set_TextMatrix(0, ColNo, "EMI MONTH")
        myform.MSHFlexGrid1.set_ColWidth(ColNo, 1300)
        myform.MSHFlexGrid1.set_ColAlignment(ColNo, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(ColNo, 1)
        ColNo = ColNo + 1

        myform.MSHFlexGrid1.set_TextMatrix(0, ColNo, "LOAN AMT")
        myform.MSHFlexGrid1.set_ColWidth(ColNo, 1300)
        myform.MSHFlexGrid1.set_ColAlignment(ColNo, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(ColNo, 7)
        ColNo = ColNo + 1

        myform.MSHFlexGrid1.set_TextMatrix(0, ColNo, "EMI AMT DUE")
        myform.MSHFlexGrid1.set_ColWidth(ColNo, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(ColNo, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(ColNo, 7)




        ' The party codes in pcode are bound as parameters, one "?" per code.
        Dim partyValues As System.Collections.Generic.List(Of Object)
        ' One "?" is emitted per entry of partyValues, and AppendPartyParams must append the
        ' parameters in the same order. The placeholder count and the parameter count therefore
        ' always come from the same list.
        partyValues = PartyCodeValues(pcode)
        ' The inner query yields one row per EMI detail line. It sums every matching adjustvalue
        ' amount, with NULL counted as 0, into ADJAMT, and sets DUEAMT = EMIAMOUNT - ADJAMT. The
        ' outer query sums these per EMI and month and keeps only groups whose EMI amount exceeds
        ' the adjustments. For example, EMIAMOUNT 1000 with adjustments 300 and 200 gives ADJAMT
        ' 500, DUEAMT 500, and the row is kept; adjustments totalling 1000 drop it. A missing or
        ' empty district name becomes 'BLANK', and rows are sorted by district, then party name.
        sql = "select EMINO,INVNO,PARTYNAME,ADDRESS1,CITY,[DISTRICT] AS DISTRICTNAME,MOBILENO,STATENAME,PCODE,LOANAMOUNT,EMIMONTH,sum(EMIAMOUNT) AS TOTEMIAMT,SUM(PAID) AS TOTPAID, SUM(ADJAMT) AS TOTADJAMT, SUM(DUEAMT) AS TOTDUEAMT from (select EMI.EMINO,EMI.INVNO,EMI.PARTYNAME,PARTY.ADDRESS1,PARTY.CITY,iif(DISTRICT.DISTRICTNAME is null or len(DISTRICT.DISTRICTNAME)<=0,'BLANK',DISTRICT.DISTRICTNAME) as [DISTRICT],EMI.MOBILENO,STATEMASTER.STATENAME,EMI.PCODE,EMI.LOANAMOUNT,EMIDETAIL.EMIMONTH,EMIDETAIL.EMIAMOUNT,EMIDETAIL.PAID,SUM(IIF(adjustvalue.AMOUNT IS NULL,0,adjustvalue.AMOUNT)) AS ADJAMT,(EMIDETAIL.EMIAMOUNT-SUM(IIF(adjustvalue.AMOUNT IS NULL,0,adjustvalue.AMOUNT))) AS DUEAMT  from ((((EMI left join EMIDETAIL ON EMI.EMINO=EMIDETAIL.EMINO)left join party on emi.pcode=party.pcode)left join district on party.partydistrict=district.districtno)LEFT JOIN STATEMASTER ON PARTY.STATECODE=STATEMASTER.STATECODE)left join adjustvalue on emidetail.jrlno=adjustvalue.TOno Where emidetail.emimonth BETWEEN # " & p_Dt1 & "# and # " & p_Dt2 & " #   and party.pcode in (" & String.Join(",", System.Linq.Enumerable.Repeat("?", partyValues.Count)) & ")  " & " GROUP BY EMI.EMINO,EMI.INVNO,EMI.PARTYNAME,PARTY.ADDRESS1,PARTY.CITY,DISTRICT.DISTRICTNAME,EMI.MOBILENO,STATEMASTER.STATENAME,EMI.PCODE,EMI.LOANAMOUNT,EMIDETAIL.EMIMONTH,EMIDETAIL.EMIAMOUNT,EMIDETAIL.PAID   order by EMI.PARTYNAME) GROUP BY EMINO,INVNO,PARTYNAME,ADDRESS1,CITY,[DISTRICT],MOBILENO,STATENAME,PCODE,LOANAMOUNT,EMIMONTH HAVING sum(EMIAMOUNT)>SUM(ADJAMT)  ORDER BY [DISTRICT],PARTYNAME"

        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = tcon
        cmd.CommandText = sql
        AppendPartyParams(cmd, partyValues)
        rsmrreg = Nothing
        rsmrreg = New ADODB.Recordset
        ' A static cursor is used, so the loop below can walk the full result with MoveNext.
        rsmrreg.Open(cmd, , ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)


        ' When JK_ReSetProgressbar returns True, the method closes the progress bar, recordset and
        ' connection and returns before any row or total is written.
        If JK_ReSetProgressbar("EMI Due List Interest Calculation ", "Preparing...", 0, 0, "", -1) = True Then
            JK_CloseProgressbar()
            If rsmrreg.State = 1 Then rsmrreg.Close()
            tcon.Close()
            Exit Sub
        End If

        ' These trackers hold the previous record's values. Because they start empty or zero, the
        ' first record's EMI number, party name and mobile number differ from them and are
        ' written.
        PARTYNAME = ""
        VName = ""
        invno = ""
        DISTRICT = ""
        MOBILENO = ""

        MOBILENO = ""

        EMINO = 0
        VEmino = 0
        RowNo = 2
        ' ekgtotc counts the parties seen in the current district (it rises on each party change).
        ' ekgtotb counts the lines printed for the current party. Both decide whether subtotal
        ' rows are written.
        Dim ekgtotc, ekgtotb, pmtotc, pmtotb As Object
        ekgtotc = 0
        ekgtotb = 0

        Dim J As Object
        Dim all_disttotamt As Object

        Dim totlsigstr, cisignstr As Object
        ' pmctotamt and pmbtotamt sum TOTEMIAMT and TOTDUEAMT for the current party. totemiamt and
        ' totdueamt hold the same sums for the current district, and tototemiamt and tototdueamt
        ' hold them for the whole report.
        Dim ekgctotamt, ekgbtotamt, pmctotamt, pmbtotamt As Double


        ' The change checks below depend on the query's ORDER BY district, party name. Each
        ' district and each party must arrive as one contiguous run of records.
        While Not rsmrreg.EOF

            If JK_ReSetProgressbar("EMI Due List Interest Calculation ", "Preparing...", 0, 0, "", -1) = True Then
                JK_CloseProgressbar()
                If rsmrreg.State = ADODB.ObjectStateEnum.adStateOpen Then rsmrreg.Close()
                tcon.Close()
                Exit Sub
            End If


            ' On the first record all_disttotamt is still unset, and the query never returns an
            ' empty district name (it substitutes 'BLANK'). So the first record always opens a
            ' district block.
            J = rsmrreg.Fields("DISTRICTNAME").Value
            If J <> all_disttotamt Then
                ' This closes the previous district when it had more than one party. The pending
                ' party subtotal is written first, only if that party had more than one line, then
                ' the HQTR Total row with the party count and the district sums.
                If ekgtotc > 1 Then
                    If ekgtotb > 1 Then
                        myform.MSHFlexGrid1.Row = RowNo
                        myform.MSHFlexGrid1.Col = 3
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.set_TextMatrix(RowNo, 3, "Total " & Val(ekgtotb))

                        myform.MSHFlexGrid1.Row = RowNo
                        myform.MSHFlexGrid1.Col = 5
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.set_TextMatrix(RowNo, 5, Format(pmctotamt, "########0.00"))

                        myform.MSHFlexGrid1.Row = RowNo
                        myform.MSHFlexGrid1.Col = 6
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.set_TextMatrix(RowNo, 6, Format(pmbtotamt, "########0.00"))
                        RowNo = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    End If


                    myform.MSHFlexGrid1.Row = RowNo
                    myform.MSHFlexGrid1.Col = 1
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(RowNo, 1, "HQTR Total " & Val(ekgtotc))


                    myform.MSHFlexGrid1.Row = RowNo
                    myform.MSHFlexGrid1.Col = 5
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(RowNo, 5, Format(totemiamt, "########0.00"))


                    myform.MSHFlexGrid1.Row = RowNo
                    myform.MSHFlexGrid1.Col = 6
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(RowNo, 6, Format(totdueamt, "########0.00"))
                    RowNo = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                End If
                ' For a district with a single party, no HQTR Total is written. The party's
                ' subtotal still appears when it had two or more lines.
                If ekgtotb > 1 And ekgtotc < 2 Then
                    myform.MSHFlexGrid1.Row = RowNo
                    myform.MSHFlexGrid1.Col = 3
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(RowNo, 3, "Total " & Val(ekgtotb))

                    myform.MSHFlexGrid1.Row = RowNo
                    myform.MSHFlexGrid1.Col = 5
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(RowNo, 5, Format(pmctotamt, "########0.00"))


                    myform.MSHFlexGrid1.Row = RowNo
                    myform.MSHFlexGrid1.Col = 6
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(RowNo, 6, Format(pmbtotamt, "########0.00"))
                    RowNo = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                End If

                ' Resetting ekgtotb here stops the party-change block below from writing the same
                ' party subtotal a second time for the first record of the new district.
                totemiamt = 0
                totdueamt = 0
                tototnetpay = tototnetpay + ekgtotc
                ekgtotc = 0
                pmctotamt = 0
                pmbtotamt = 0
                ekgtotb = 0

                ' The district name goes into column 1 on its own highlighted row, and the
                ' record's data then starts on the next row.
                myform.MSHFlexGrid1.Row = RowNo
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(RowNo, 1, rsmrreg.Fields("DISTRICTNAME").Value)
                RowNo = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            End If


            all_disttotamt = rsmrreg.Fields("DISTRICTNAME").Value

            ColNo = 0

            PARTYNAME = rsmrreg.Fields("partyname").Value
            ' On a party change, the previous party's subtotal is written only when it had at
            ' least two lines. For example, a party with EMI lines for three months gets "Total 3"
            ' with its two sums, while a one-line party gets none.
            If PARTYNAME <> VName Then
                If ekgtotb > 1 Then
                    myform.MSHFlexGrid1.Row = RowNo
                    myform.MSHFlexGrid1.Col = 3
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(RowNo, 3, "Total " & Val(ekgtotb))

                    myform.MSHFlexGrid1.Row = RowNo
                    myform.MSHFlexGrid1.Col = 5
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(RowNo, 5, Format(pmctotamt, "########0.00"))

                    myform.MSHFlexGrid1.Row = RowNo
                    myform.MSHFlexGrid1.Col = 6
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(RowNo, 6, Format(pmbtotamt, "########0.00"))
                    RowNo = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                End If
                ' The new party is counted toward the district's party count, and its per-party
                ' sums start again from zero.
                ekgtotc = ekgtotc + 1
                pmctotamt = 0
                pmbtotamt = 0
                tototnetpay = tototnetpay + ekgtotb
                ekgtotb = 0
            End If

            EMINO = rsmrreg.Fields("emino").Value
            ' The EMI number is written only when it differs from the previous record's. ColNo
            ' still advances when it is skipped, so later values stay in their fixed columns. For
            ' example, EMI 15 due in two months shows its number on the first line only.
            If EMINO <> VEmino Then
                myform.MSHFlexGrid1.set_TextMatrix(RowNo, ColNo, rsmrreg.Fields("emino").Value)
                ColNo = ColNo + 1
            Else
                ColNo = ColNo + 1
            End If

            VEmino = rsmrreg.Fields("emino").Value
            ' The party name is likewise suppressed on repeat lines, leaving column 1 blank under
            ' the first line of each party.
            If PARTYNAME <> VName Then
                myform.MSHFlexGrid1.set_TextMatrix(RowNo, ColNo, rsmrreg.Fields("partyname").Value)
                ColNo = ColNo + 1
            Else
                ColNo = ColNo + 1
            End If

            VName = rsmrreg.Fields("partyname").Value


            ' The invoice number is written on every line, without repeat suppression.
            myform.MSHFlexGrid1.set_TextMatrix(RowNo, ColNo, rsmrreg.Fields("invno").Value)
            ColNo = ColNo + 1


            MOBILENO = rsmrreg.Fields("mobileno").Value
            ' The mobile number is suppressed when it equals the previous record's, even across
            ' different parties that share a number.
            If MOBILENO <> Vmob Then
                myform.MSHFlexGrid1.set_TextMatrix(RowNo, ColNo, rsmrreg.Fields("mobileno").Value)
                ColNo = ColNo + 1
            Else
                ColNo = ColNo + 1
            End If

            Vmob = rsmrreg.Fields("mobileno").Value
            ' emimonth is converted with CDate and shown as day, short month name and two-digit
            ' year.
            myform.MSHFlexGrid1.set_TextMatrix(RowNo, ColNo, Format(CDate(rsmrreg.Fields("emimonth").Value), "dd MMM yy"))
            ColNo = ColNo + 1


            ' Column 5 receives TOTEMIAMT, the summed EMIAMOUNT for this EMI and month.
            myform.MSHFlexGrid1.set_TextMatrix(RowNo, ColNo, Format(rsmrreg.Fields("TOTEMIAMT").Value, "########0.00"))
            ColNo = ColNo + 1


            ' Val of the field's ToString turns a DBNull amount into 0, so a null adds nothing to
            ' any of the three running sums.
            totemiamt = totemiamt + Val(rsmrreg.Fields("TOTEMIAMT").Value.ToString())
            pmctotamt = pmctotamt + Val(rsmrreg.Fields("TOTEMIAMT").Value.ToString())
            tototemiamt = tototemiamt + Val(rsmrreg.Fields("TOTEMIAMT").Value.ToString())

            ' Column 6 receives TOTDUEAMT, the EMI amount left after adjustments.
            myform.MSHFlexGrid1.set_TextMatrix(RowNo, ColNo, Format(rsmrreg.Fields("TOTDUEAMT").Value, "########0.00"))


            totdueamt = totdueamt + Val(rsmrreg.Fields("TOTDUEAMT").Value.ToString())
            pmbtotamt = pmbtotamt + Val(rsmrreg.Fields("TOTDUEAMT").Value.ToString())
            tototdueamt = tototdueamt + Val(rsmrreg.Fields("TOTDUEAMT").Value.ToString())

            ' This counts the line for the current party, so a later subtotal is shown only when
            ' the count reaches 2 or more.
            ekgtotb = ekgtotb + 1


            If JK_ReSetProgressbar("EMI Due List Interest Calculation ", "Preparing...", 0, 0, "", -1) = True Then
                JK_CloseProgressbar()
                If rsmrreg.State = ADODB.ObjectStateEnum.adStateOpen Then rsmrreg.Close()
                tcon.Close()
                Exit Sub
            End If


            ' RowNo takes the index of the current last row, and then the grid grows by one. Each
            ' record lands in a fresh row, and one empty row always trails the data.
            RowNo = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

            rsmrreg.MoveNext()
        End While
        tototnetpay = tototnetpay + ekgtotc


        ' After the loop, the last party and last district are closed with the same more-than-one
        ' rules used inside the loop. Here the party subtotal does not depend on the district's
        ' party count.
        If ekgtotb > 1 Then
            myform.MSHFlexGrid1.Row = RowNo
            myform.MSHFlexGrid1.Col = 3
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(RowNo, 3, "Total : " & Val(ekgtotb))

            myform.MSHFlexGrid1.Row = RowNo
            myform.MSHFlexGrid1.Col = 5
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(RowNo, 5, Format(pmctotamt, "########0.00"))

            myform.MSHFlexGrid1.Row = RowNo
            myform.MSHFlexGrid1.Col = 6
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(RowNo, 6, Format(pmbtotamt, "########0.00"))
            RowNo = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        End If

        If ekgtotc > 1 Then

            myform.MSHFlexGrid1.Row = RowNo
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(RowNo, 1, "HQTR Total : " & Val(ekgtotc))


            myform.MSHFlexGrid1.Row = RowNo
            myform.MSHFlexGrid1.Col = 5
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(RowNo, 5, Format(totemiamt, "########0.00"))


            myform.MSHFlexGrid1.Row = RowNo
            myform.MSHFlexGrid1.Col = 6
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(RowNo, 6, Format(totdueamt, "########0.00"))
            RowNo = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1


        End If

        ' Moving RowNo to a newly added row leaves the previous trailing empty row blank, as a gap
        ' above the grand total.
        RowNo = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        myform.MSHFlexGrid1.Row = RowNo
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.set_TextMatrix(RowNo, 1, "G Total ")

        myform.MSHFlexGrid1.Row = RowNo
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        ' The grand totals are the sums of every displayed line. They do not depend on whether any
        ' subtotal rows were written.
        myform.MSHFlexGrid1.set_TextMatrix(RowNo, 5, Format(tototemiamt, "########0.00"))

        myform.MSHFlexGrid1.Row = RowNo
        myform.MSHFlexGrid1.Col = 6
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(RowNo, 6, Format(tototdueamt, "########0.00"))
        RowNo = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        Call JK_CloseProgressbar()

        ' The recordset is closed only if it is open, and the connection only if its State is 1.
        If rsmrreg.State = ADODB.ObjectStateEnum.adStateOpen Then rsmrreg.Close()
        If tcon.State = 1 Then tcon.Close()

    End Sub
End Class
