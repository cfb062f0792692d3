' Builds a bill-wise purchase report in the form's MSHFlexGrid1, with one extra amount column per
' party whose account type is 12. The party list is read first, because it supplies both the extra
' column headers and the comma list PartyCodeStr that filters the tax query. Next, the bill query
' chosen by P_RTYPE is pasted into the grid, and one column per party is appended after the nine
' bill columns; c1 marks the last bill column. A second grouped query then supplies per-bill,
' per-party amounts, which are matched to columns by header text. Last come a grand-total row and
' a user-log entry.
Imports System.Text
Imports System.Drawing
Partial Public Class ReportEssReport2Net
    Sub PurchaseReportAll(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal IN_PRETURN As String, ByVal LoginOperator As String)
        ' Any run-time error skips to the next statement, so a failed query or grid call leaves
        ' the report partly filled rather than stopping it.
        On Error Resume Next
        Dim sto As Object
        Dim totrow1 As Object
        Dim rowstr As Object
        Dim qty As Object
        Dim ErrLog As New clsPmsErrorLog
        Dim RsConn As New ADODB.Connection
        ' The connection is opened before the With block, and every early exit below closes it
        ' before leaving.
        RsConn.Open(constring, "", "", -1)
        Dim x, i, j, k As Integer
        Dim srch_Str, str1y, PartyCodeStr As String
        Dim rcnt, t, d As Long
        Dim ind, ind1, c1 As Integer
        Dim Rsdt As New ADODB.Recordset
        Dim Rsd1 As New ADODB.Recordset
        Dim Rs3 As New ADODB.Recordset

        With myform

            If sto = 0 Then
                .Show()
            Else
                .Hide()
            End If


            ' Rebuilds the font with the same name and size so that only the style changes to
            ' bold.
            .Label3.Font = New Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)
            .Text = "|| Purchase Report Bill Wise All ||"
            ' cdt1 and cdt2 only drive this heading; the SQL below uses the string forms p_Dt1 and
            ' p_Dt2 inside Access #date# literals, so those must already be in a form Access
            ' parses as a date.
            .Label3.Text = "Purchase Report, Bill Wise All From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

            ' The bar opened here is closed at the end of the With block, or by any of the cancel
            ' checks that exit early.
            JK_Modprogress.JK_ShowProgressbar("Purchase Report Bill Wise All ", "Preparing...", myform, 0, 0, "")

            PartyCodeStr = ""
            ' Ordering by pcode fixes the left-to-right order of the party columns added further
            ' down.
            srch_Str = "select party.pname,pcode from party where accounttype=12 order by pcode"
            Rsdt = Nothing
            Rsdt = New ADODB.Recordset
            ' Cursor type 3 is a static cursor, which gives a usable RecordCount and allows
            ' MoveFirst after the loop.
            Rsdt.Open(srch_Str, RsConn, 3, -1)
            t = 0
            While Rsdt.EOF = False
                ' This check recurs through the method: when the progress call returns True, the
                ' bar and connection are closed and the report is abandoned where it stands.
                If JK_Modprogress.JK_ReSetProgressbar("Purchase Report Bill Wise All", "Preparing...", 0, 0, "", -1) = True Then JK_Modprogress.JK_CloseProgressbar() : RsConn.Close() : Exit Sub
                ' Produces an unquoted list, for example codes 101 and 105 give "101,105", which
                ' is spliced into the IN (...) clauses of the tax queries.
                If PartyCodeStr = "" Then
                    PartyCodeStr = Rsdt.Fields("pcode").Value
                Else
                    PartyCodeStr = PartyCodeStr & "," & Rsdt.Fields("pcode").Value
                End If
                ' t ends as the number of parties, which is also the number of party columns the
                ' fill loop walks per bill.
                t = t + 1
                Rsdt.MoveNext()
            End While
            If Rsdt.RecordCount > 0 Then Rsdt.MoveFirst()
            x = Rsdt.RecordCount

            ' Mode 3 unions purchases with transfers-in and has no ORDER BY, while modes 1 and 2
            ' each read one source ordered by date and then number.
            If P_RTYPE = 3 Then
                If JK_Modprogress.JK_ReSetProgressbar("Purchase Report Bill Wise All", "Preparing...", 0, 0, "", -1) = True Then JK_Modprogress.JK_CloseProgressbar() : RsConn.Close() : Exit Sub

                ' MrpVal sums each detail line's billed, free and replacement quantities, with
                ' nulls counted as 0, times Mrp; billed 10, free null, replacement 2 at Mrp 5
                ' gives 60. The trailing type column exists only for filtering and is hidden
                ' later.
                srch_Str = " SELECT purchase.type +'-'+ purchase.sno AS SNO,FORMAT(purchase.sdate,'dd/MM/yy') as [DATE],purchase.invno AS [INV NO],FORMAT(purchase.invdate,'dd/MM/yy') AS [INV DATE], PARTY.PNAME AS COMPANY,FORMAT(purchase.gross,'#########0.00') AS GROSS,FORMAT(purchase.invamt,'#########0.00') AS INV_AMT, iif(purchase.InvoiceType=1,'Cash','Credit') as [Inv Type], sum((purchasedetail.qtybilled+iif(isnull(purchasedetail.qtyfree),0,purchasedetail.qtyfree)+iif(isnull(purchasedetail.qtyrepl),0,purchasedetail.qtyrepl))* Mrp) as MrpVal,purchase.type  FROM ((purchase LEFT JOIN party ON party.pcode=purchase.pcode)left join purchasedetail on purchase.sno=purchasedetail.sno) WHERE PURCHASE.SDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# group by purchase.type ,purchase.sno ,purchase.sdate,purchase.invno ,purchase.invdate ,Party.Pname,purchase.gross,purchase.invamt,  purchase.InvoiceType,purchase.type "

                ' Same ten columns in the same order as the purchase half, which UNION ALL
                ' requires.
                srch_Str = srch_Str & " UNION ALL SELECT TRANSFERIN.type +'-'+ TRANSFERIN.sno AS SNO,FORMAT(TRANSFERIN.sdate,'dd/MM/yy') as [DATE],TRANSFERIN.invno AS [INV NO], FORMAT(TRANSFERIN.invdate,'dd/MM/yy') AS [INV DATE],PARTY.PNAME AS COMPANY,FORMAT(TRANSFERIN.gross,'#########0.00') AS GROSS,FORMAT(TRANSFERIN.invamt,'#########0.00') AS INV_AMT, iif(TRANSFERIN.InvoiceType=1,'Cash','Credit') as [Inv Type], sum((TRANSFERINdetail.qtybilled+iif(isnull(TRANSFERINdetail.qtyfree),0,TRANSFERINdetail.qtyfree)+iif(isnull(TRANSFERINdetail.qtyrepl),0,TRANSFERINdetail.qtyrepl))* Mrp) as MrpVal,TRANSFERIN.type FROM (TRANSFERIN LEFT JOIN party ON party.pcode=TRANSFERIN.pcode)left join TRANSFERINdetail on TRANSFERIN.sno=TRANSFERINdetail.sno WHERE TRANSFERIN.SDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  group by TRANSFERIN.type ,TRANSFERIN.sno ,TRANSFERIN.sdate,TRANSFERIN.invno ,TRANSFERIN.invdate ,Party.Pname,TRANSFERIN.gross,TRANSFERIN.invamt,  TRANSFERIN.InvoiceType,TRANSFERIN.type"

            ElseIf P_RTYPE = 1 Then
                If JK_Modprogress.JK_ReSetProgressbar("Purchase Report Bill Wise All", "Preparing...", 0, 0, "", -1) = True Then JK_Modprogress.JK_CloseProgressbar() : RsConn.Close() : Exit Sub
                ' SNO is the bill type and number joined by a dash, the same form the tax query
                ' produces, so the two can be matched in the fill loop.
                srch_Str = "SELECT purchase.type +'-'+ purchase.sno AS SNO,FORMAT(purchase.sdate,'dd/MM/yy') as [DATE],purchase.invno AS [INV NO],FORMAT(purchase.invdate,'dd/MM/yy') AS [INV DATE], PARTY.PNAME AS COMPANY,FORMAT(purchase.gross,'#########0.00') AS GROSS,FORMAT(purchase.invamt,'#########0.00') AS INV_AMT, iif(purchase.InvoiceType=1,'Cash','Credit') as [INV TYPE], sum((purchasedetail.qtybilled+iif(isnull(purchasedetail.qtyfree),0,purchasedetail.qtyfree)+iif(isnull(purchasedetail.qtyrepl),0,purchasedetail.qtyrepl))* Mrp) as MrpVal,purchase.type  FROM ((purchase LEFT JOIN party ON party.pcode=purchase.pcode)left join purchasedetail on purchase.sno=purchasedetail.sno) WHERE PURCHASE.SDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# group by purchase.type ,purchase.sno ,purchase.sdate,purchase.invno ,purchase.invdate ,Party.Pname,purchase.gross,purchase.invamt,  purchase.InvoiceType,purchase.type ORDER BY PURCHASE.sdate,PURCHASE.SNO"


            ElseIf P_RTYPE = 2 Then
                If JK_Modprogress.JK_ReSetProgressbar("Purchase Report Bill Wise All", "Preparing...", 0, 0, "", -1) = True Then JK_Modprogress.JK_CloseProgressbar() : RsConn.Close() : Exit Sub
                ' Same column layout as mode 1, so the grid code below does not need to know which
                ' mode ran.
                srch_Str = "SELECT TRANSFERIN.type +'-'+ TRANSFERIN.sno AS SNO,FORMAT(TRANSFERIN.sdate,'dd/MM/yy') as [DATE],TRANSFERIN.invno AS [INV NO], FORMAT(TRANSFERIN.invdate,'dd/MM/yy') AS [INV DATE],PARTY.PNAME AS COMPANY,FORMAT(TRANSFERIN.gross,'#########0.00') AS GROSS,FORMAT(TRANSFERIN.invamt,'#########0.00') AS INV_AMT, iif(TRANSFERIN.InvoiceType=1,'Cash','Credit') as [INV TYPE], sum((TRANSFERINdetail.qtybilled+iif(isnull(TRANSFERINdetail.qtyfree),0,TRANSFERINdetail.qtyfree)+iif(isnull(TRANSFERINdetail.qtyrepl),0,TRANSFERINdetail.qtyrepl))* Mrp) as MrpVal,TRANSFERIN.type FROM (TRANSFERIN LEFT JOIN party ON party.pcode=TRANSFERIN.pcode)left join TRANSFERINdetail on TRANSFERIN.sno=TRANSFERINdetail.sno WHERE TRANSFERIN.SDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  group by TRANSFERIN.type ,TRANSFERIN.sno ,TRANSFERIN.sdate,TRANSFERIN.invno ,TRANSFERIN.invdate ,Party.Pname,TRANSFERIN.gross,TRANSFERIN.invamt,  TRANSFERIN.InvoiceType,TRANSFERIN.type ORDER BY TRANSFERIN.sdate,TRANSFERIN.SNO"

            End If

            Rsd1 = Nothing
            Rsd1 = New ADODB.Recordset
            ' Rsd1 drives both the grid body and the fill loop; the grid rows are pasted in this
            ' recordset's order.
            Rsd1.Open(srch_Str, RsConn, 3, -1)

            Dim strtot As Double, strtot2 As Double, strtot1 As Double

            If Not Rsd1 Is Nothing Then
                totrow1 = Rsd1.RecordCount
                ' Row 0 is the header, so the grid gets one row per bill plus one.
                .MSHFlexGrid1.rows = Rsd1.RecordCount + 1
                ' The whole result is taken as one clip string, with line breaks stripped, for a
                ' single paste into the grid instead of a cell-by-cell copy.
                rowstr = Rsd1.GetString(2, Rsd1.RecordCount, "", "", "").Replace(vbCrLf, "")
                .MSHFlexGrid1.set_Cols(Rsd1.Fields.Count)

                For i = 0 To Rsd1.Fields.Count - 1
                    ' Header cells take the SQL aliases, such as SNO, DATE and INV NO, as column
                    ' titles.
                    .MSHFlexGrid1.set_TextMatrix(0, i, Rsd1.Fields(i).Name)
                    .MSHFlexGrid1.set_colwidth(i, 1700)
                Next
                ' Row 0 is fixed as the header before the body is pasted.
                .MSHFlexGrid1.fixedrows = 1
                .MSHFlexGrid1.row = 1
                .MSHFlexGrid1.col = 0
                .MSHFlexGrid1.rowsel = .MSHFlexGrid1.rows - 1
                .MSHFlexGrid1.colsel = .MSHFlexGrid1.get_cols - 1
                ' Selecting from row 1, column 0 to the last row and column makes the Clip
                ' assignment fill the whole body in one step.
                .MSHFlexGrid1.clip = rowstr
                ' Collapses the selection back to a single cell so that later Row/Col settings act
                ' on one cell only.
                .MSHFlexGrid1.rowsel = .MSHFlexGrid1.row
                .MSHFlexGrid1.colsel = .MSHFlexGrid1.col
            End If
            i = .MSHFlexGrid1.rows

            ' Adds one spare row below the bills, so the grand-total row later lands after a blank
            ' line.
            .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 1

            ' The bill count is kept here for the total row, because Rsd1 is walked to EOF before
            ' then.
            qty = Rsd1.RecordCount


            ' Drops the last column, the raw type field, from view; Rsd1 still holds it for the
            ' Filter below. With ten fields the grid goes to nine columns, indexes 0 to 8.
            .MSHFlexGrid1.set_Cols(.MSHFlexGrid1.get_Cols - 1)

            i = Val(.MSHFlexGrid1.get_Cols)
            ' c1 is the index of the last bill column, MrpVal at 8, and party columns start at c1
            ' + 1.
            c1 = i - 1

            If Rsdt.RecordCount > 0 Then
                Rsdt.MoveFirst()
                ' Each pass adds one column at index i, so with three parties the columns 9, 10
                ' and 11 get the party names in pcode order.
                While Rsdt.EOF = False
                    .MSHFlexGrid1.set_Cols(.MSHFlexGrid1.get_Cols + 1)
                    .MSHFlexGrid1.set_ColWidth(i, 1900)
                    ' In MSFlexGrid, alignment 7 is right-centre and 1 is left-centre; amounts are
                    ' right-aligned and text is left-aligned.
                    .MSHFlexGrid1.set_ColAlignment(i, 7)
                    .MSHFlexGrid1.set_ColAlignmentfixed(i, 7)
                    .MSHFlexGrid1.set_TextMatrix(0, i, Rsdt.Fields("pname").Value)
                    i = i + 1
                    Rsdt.MoveNext()
                End While
            End If

            ' These widths assume the nine-column bill layout of the queries above; a change to
            ' the SELECT lists has to keep these indexes in step.
            .MSHFlexGrid1.set_ColWidth(0, 1000)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(0, 1)
            .MSHFlexGrid1.set_ColWidth(1, 1100)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(1, 1)
            .MSHFlexGrid1.set_ColWidth(2, 1200)
            .MSHFlexGrid1.set_ColAlignment(2, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(2, 1)
            .MSHFlexGrid1.set_ColWidth(3, 1100)
            .MSHFlexGrid1.set_ColAlignment(3, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(3, 1)
            .MSHFlexGrid1.set_ColWidth(4, 1500)
            .MSHFlexGrid1.set_ColAlignment(4, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(4, 1)
            .MSHFlexGrid1.set_ColWidth(5, 1500)
            ' Columns 5, 6 and 8 are GROSS, INV_AMT and MrpVal, the only bill columns shown
            ' right-aligned and the ones totalled at the end.
            .MSHFlexGrid1.set_ColAlignment(5, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(5, 7)
            .MSHFlexGrid1.set_ColWidth(6, 1500)
            .MSHFlexGrid1.set_ColAlignment(6, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(6, 7)
            .MSHFlexGrid1.set_ColWidth(7, 1200)
            .MSHFlexGrid1.set_ColAlignment(7, 1)
            .MSHFlexGrid1.set_ColAlignmentfixed(7, 1)
            .MSHFlexGrid1.set_ColWidth(8, 1500)
            .MSHFlexGrid1.set_ColAlignment(8, 7)
            .MSHFlexGrid1.set_ColAlignmentfixed(8, 7)

            i = 1
            j = 0
            k = 0

            ' Rewinds Rsd1, which GetString moved to its end, so the fill loop starts at the first
            ' bill.
            If Rsd1.RecordCount > 0 Then Rsd1.MoveFirst()

            rcnt = Rsd1.RecordCount

            .MSHFlexGrid1.fixedrows = 1

            If P_RTYPE = 1 Then
                If JK_Modprogress.JK_ReSetProgressbar("Purchase Report Bill Wise All", "Preparing...", 0, 0, "", -1) = True Then JK_Modprogress.JK_CloseProgressbar() : RsConn.Close() : Exit Sub
                ' Per bill and tax-plan party, it sums total plus excisecstamt minus
                ' discountamount, so 1000 + 50 − 30 gives 1020. The union takes lines whose tax
                ' plan has a structure row with gsttype not 0, plus lines whose tax-plan account
                ' has no structure row at all; the outer query merges both into one amount per
                ' bill and party.
                srch_Str = "select sum(ntp) as amt,pname,sno,sno2,type from (" &
                            "select sum((purchasedetail.total+excisecstamt)-discountamount) as ntp," &
                            "party.pname, purchase.type &'-'& purchasedetail.sno as sno,purchase.type,purchasedetail.sno as sno2 from " &
                            "(((purchasedetail left join purchase on purchasedetail.sno=purchase.sno) left join taxplan on purchasedetail.taxper=taxplan.taxname)" &
                            "left join party on taxplan.taxplanaccount=party.pcode) left join taxplanstructure on taxplan.account=taxplanstructure.accountno where PURCHASE.SDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " &
                            " and party.pcode in(" & PartyCodeStr & ")" &
                            " and taxplanstructure.gsttype<>0 group by party.pname,purchasedetail.sno,purchase.type" &
                            " union all  select sum((purchasedetail.total+excisecstamt)-discountamount) as ntp,party.pname,purchase.type &'-'& purchasedetail.sno as sno,purchase.type, purchasedetail.sno as sno2 from " &
                            "(((purchasedetail left join purchase on purchasedetail.sno=purchase.sno) left join taxplan on purchasedetail.taxper=taxplan.taxname)left join party" &
                            " on taxplan.taxplanaccount=party.pcode)  where PURCHASE.SDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " &
                            " and party.pcode in(" & PartyCodeStr & ") " &
                            "  and taxplan.account not in(select accountno from taxplanstructure)group by party.pname,purchasedetail.sno,purchase.type)" &
                            " group by pname,sno,sno2,type order by val(sno2),pname"
            ElseIf P_RTYPE = 2 Then
                If JK_Modprogress.JK_ReSetProgressbar("Purchase Report Bill Wise All", "Preparing...", 0, 0, "", -1) = True Then JK_Modprogress.JK_CloseProgressbar() : RsConn.Close() : Exit Sub
                srch_Str = "select sum(ntp) as amt,pname,sno,sno2,type from (" &
                            "select sum((Transferindetail.total+excisecstamt)-discountamount) as ntp," &
                            "party.pname, Transferin.type &'-'& Transferindetail.sno as sno,Transferin.type,Transferindetail.sno as sno2 from " &
                            "(((Transferindetail left join Transferin on Transferindetail.sno=Transferin.sno) left join taxplan on Transferindetail.taxper=taxplan.taxname)" &
                            "left join party on taxplan.taxplanaccount=party.pcode) left join taxplanstructure on taxplan.account=taxplanstructure.accountno " &
                            "where Transferin.SDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " &
                            " and party.pcode in(" & PartyCodeStr & ")" &
                            "    and taxplanstructure.gsttype<>0 group by party.pname,Transferindetail.sno,Transferin.type" &
                            " union all  select sum((Transferindetail.total+excisecstamt)-discountamount) as ntp,party.pname,Transferin.type &'-'& Transferindetail.sno as sno,Transferin.type, Transferindetail.sno as sno2 from " &
                            "(((Transferindetail left join Transferin on Transferindetail.sno=Transferin.sno) left join taxplan on Transferindetail.taxper=taxplan.taxname)left join party" &
                            " on taxplan.taxplanaccount=party.pcode) " &
                            " where Transferin.SDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " &
                            " and party.pcode in(" & PartyCodeStr & ") " &
                            "  and taxplan.account not in(select accountno from taxplanstructure)group by party.pname,Transferindetail.sno,Transferin.type)" &
                            " group by pname,sno,sno2,type order by val(sno2),pname"
            ElseIf P_RTYPE = 3 Then
                If JK_Modprogress.JK_ReSetProgressbar("Purchase Report Bill Wise All", "Preparing...", 0, 0, "", -1) = True Then JK_Modprogress.JK_CloseProgressbar() : RsConn.Close() : Exit Sub
                ' The inner columns are aliased so that the outer query in mode 3 can regroup
                ' purchase and transfer-in rows and rename them back.
                str1y = "select sum(ntp) as amt2,pname as pname2,sno as sno1,sno2 as sno3,type as type1 from (" &
                            "select sum((purchasedetail.total+excisecstamt)-discountamount) as ntp," &
                            "party.pname, purchase.type &'-'& purchasedetail.sno as sno,purchase.type,purchasedetail.sno as sno2 from " &
                            "(((purchasedetail left join purchase on purchasedetail.sno=purchase.sno) left join taxplan on purchasedetail.taxper=taxplan.taxname)" &
                            "left join party on taxplan.taxplanaccount=party.pcode) left join taxplanstructure on taxplan.account=taxplanstructure.accountno where PURCHASE.SDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " &
                            " and party.pcode in(" & PartyCodeStr & ")" &
                            "    and taxplanstructure.gsttype<>0 group by party.pname,purchasedetail.sno,purchase.type" &
                            " union all  select sum((purchasedetail.total+excisecstamt)-discountamount) as ntp,party.pname,purchase.type &'-'& purchasedetail.sno as sno,purchase.type, purchasedetail.sno as sno2 from " &
                            "(((purchasedetail left join purchase on purchasedetail.sno=purchase.sno) left join taxplan on purchasedetail.taxper=taxplan.taxname)left join party" &
                            " on taxplan.taxplanaccount=party.pcode)  where PURCHASE.SDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " &
                            " and party.pcode in(" & PartyCodeStr & ") " &
                            "  and taxplan.account not in(select accountno from taxplanstructure)group by party.pname,purchasedetail.sno,purchase.type)" &
                            " group by pname,sno,sno2,type "

                ' Same shape as the purchase subquery above, so the two can be combined with UNION
                ' ALL.
                Dim str2y As String = "select sum(ntp) as amt2,pname as pname2,sno as sno1,sno2 as sno3,type as type1 from (" &
                            "select sum((Transferindetail.total+excisecstamt)-discountamount) as ntp," &
                            "party.pname, Transferin.type &'-'& Transferindetail.sno as sno,Transferin.type,Transferindetail.sno as sno2 from " &
                            "(((Transferindetail left join Transferin on Transferindetail.sno=Transferin.sno) left join taxplan on Transferindetail.taxper=taxplan.taxname)" &
                            "left join party on taxplan.taxplanaccount=party.pcode) left join taxplanstructure on taxplan.account=taxplanstructure.accountno " &
                            "where Transferin.SDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " &
                            " and party.pcode in(" & PartyCodeStr & ")" &
                            "    and taxplanstructure.gsttype<>0 group by party.pname,Transferindetail.sno,Transferin.type" &
                            " union all  select sum((Transferindetail.total+excisecstamt)-discountamount) as ntp,party.pname,Transferin.type &'-'& Transferindetail.sno as sno,Transferin.type, Transferindetail.sno as sno2 from " &
                            "(((Transferindetail left join Transferin on Transferindetail.sno=Transferin.sno) left join taxplan on Transferindetail.taxper=taxplan.taxname)left join party" &
                            " on taxplan.taxplanaccount=party.pcode) " &
                            " where Transferin.SDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# " &
                            " and party.pcode in(" & PartyCodeStr & ") " &
                            "  and taxplan.account not in(select accountno from taxplanstructure)group by party.pname,Transferindetail.sno,Transferin.type)" &
                            " group by pname,sno,sno2,type "
                ' Returns the same column names as modes 1 and 2 (amt, pname, sno, sno2, type), so
                ' the fill loop reads Rs3 the same way in every mode.
                srch_Str = " select sum(amt2) as amt,pname2 as pname,sno1 as sno,sno3 as sno2,type1 as type from (" &
                        str1y & " union all " & str2y & ") group by pname2,sno1,sno3,type1 order by val(sno3),pname2"
            End If


            Rs3 = Nothing
            Rs3 = New ADODB.Recordset
            ' A static cursor is again needed, so that RecordCount reflects the Filter set in the
            ' loop.
            Rs3.Open(srch_Str, RsConn, 3, -1)

            i = 0
            While Rsd1.EOF = False
                If JK_Modprogress.JK_ReSetProgressbar("Purchase Report Bill Wise All", "Preparing...", 0, 0, "", -1) = True Then JK_Modprogress.JK_CloseProgressbar() : RsConn.Close() : Exit Sub

                ' Each bill restarts its column walk at the first party column, c1 + 1, and its
                ' counter at zero.
                ind = c1
                ind1 = 1
                d = 0

                ' Rewinds Rs3 before the new filter; the filter is cleared at the end of each
                ' pass, so every bill filters the full set.
                If Rs3.BOF = False Then Rs3.MoveFirst()
                ' Matches on both the type-dash-number string and the type, taken from the current
                ' bill row.
                Rs3.Filter = "sno='" & Rsd1.Fields("sno").Value & "' and type='" & Rsd1.Fields("type").Value & "'"
                If Rs3.RecordCount > 0 Then
                    ' AbsolutePosition is 1-based and grid row 0 is the header, so the nth bill
                    ' record fills grid row n, the same row the paste put it in.
                    i = Rsd1.AbsolutePosition
                    ' Walks all t party columns, from c1 + 1 to c1 + t, for the current bill.
                    While d < t
                        If JK_Modprogress.JK_ReSetProgressbar("Purchase Report Bill Wise All", "Preparing...", 0, 0, "", -1) = True Then JK_Modprogress.JK_CloseProgressbar() : RsConn.Close() : Exit Sub
                        ' Columns are matched by trimmed header text against the Rs3 party name,
                        ' not by position, so the pcode order of the columns and the name order of
                        ' Rs3 need not agree.
                        If LTrim(RTrim(.MSHFlexGrid1.get_TextMatrix(0, ind + ind1))) = LTrim(RTrim(Rs3.Fields("pname").Value)) Then
                            ' The amount is formatted with two decimals and no grouping separator.
                            .MSHFlexGrid1.set_TextMatrix(i, ind + ind1, Format(Val(Rs3.Fields("amt").Value), "######0.00"))
                        End If
                        d = d + 1
                        ind1 = ind1 + 1
                    End While
                End If
                ' The bill amounts come back as formatted strings, and Val reads their leading
                ' number; with no thousands separators, values such as "1234.50" parse in full.
                strtot = strtot + Val(Rsd1.Fields("gross").Value)
                strtot1 = strtot1 + Val(Rsd1.Fields("inv_amt").Value)
                strtot2 = strtot2 + Val(Rsd1.Fields("Mrpval").Value)
                ' Clears the filter so that the next bill's MoveFirst and Filter start from every
                ' row.
                Rs3.Filter = ADODB.FilterGroupEnum.adFilterNone
                Rsd1.MoveNext()
            End While
            ' The party recordset is no longer needed once all columns and amounts are placed.
            If Not IsNothing(Rsdt) Then
                If Rsdt.State = 1 Then Rsdt.Close()
                Rsdt = Nothing
            End If
            ' The total row goes after the spare blank row added earlier.
            i = .MSHFlexGrid1.Rows

            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            ' Each highlighted cell is set by moving Row and Col first, because CellBackColor
            ' applies to the current cell.
            .MSHFlexGrid1.set_TextMatrix(i, 1, "G Total : ")
            .MSHFlexGrid1.Row = i
            .MSHFlexGrid1.Col = 1
            ' The same pattern colours the count, gross, invoice-amount and MrpVal cells of this
            ' row.
            .MSHFlexGrid1.CellBackColor = Color.Yellow

            ' Column 2 in the total row shows the number of bills rather than an invoice number.
            .MSHFlexGrid1.set_TextMatrix(i, 2, Val(qty))
            .MSHFlexGrid1.Row = i
            .MSHFlexGrid1.Col = 2
            .MSHFlexGrid1.CellBackColor = Color.Yellow

            ' The three running sums land under GROSS, INV_AMT and MrpVal, at columns 5, 6 and 8.
            .MSHFlexGrid1.set_TextMatrix(i, 5, Format(strtot, "########0.00"))
            .MSHFlexGrid1.Row = i

            .MSHFlexGrid1.Col = 5
            .MSHFlexGrid1.CellBackColor = Color.Yellow

            .MSHFlexGrid1.Row = i
            .MSHFlexGrid1.Col = 6
            .MSHFlexGrid1.CellBackColor = Color.Yellow

            .MSHFlexGrid1.set_TextMatrix(i, 6, Format(strtot1, "########0.00"))

            .MSHFlexGrid1.Row = i

            .MSHFlexGrid1.Col = 8
            .MSHFlexGrid1.CellBackColor = Color.Yellow

            .MSHFlexGrid1.set_TextMatrix(i, 8, Format(strtot2, "########0.00"))

            ' Leaves one more empty row below the totals.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1

            ' Rsd1 is released only after the totals, because qty and the sums were taken from it.
            If Not IsNothing(Rsd1) Then
                If Rsd1.State = 1 Then Rsd1.Close()
                Rsd1 = Nothing
            End If


            ' This closes the bar on the normal path; the early exits close it themselves.
            JK_Modprogress.JK_CloseProgressbar()

        End With

        ' Logs the report title with the heading, cut to its first 200 characters, under the given
        ' operator.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        RsConn.Close()
        Rs3 = Nothing
        Rsdt = Nothing
        Rsd1 = Nothing
        ' The recordset references are set to Nothing first, so the forced collection can reclaim
        ' their wrappers.
        GC.Collect()
    End Sub
End Class
