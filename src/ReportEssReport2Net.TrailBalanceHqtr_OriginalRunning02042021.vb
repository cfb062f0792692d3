' Builds a headquarters-wise trial balance in the grid of the passed form, grouping parties under
' each district name read from the temp table. For every district it lists that district's parties
' in name order. For each party it shows an opening balance from ReturnBalance, the debit and
' credit movements between cdt1 and cdt2, and the closing balance that results. Movements come
' from sales, purchases, transfers, credit and debit notes, and money, voucher and journal
' details, while a few fixed party codes instead collect period-wide totals or values from the
' ReturnOpeningStockValueTotal, ReturnRound, ReturnDiscount and ReturnFreight helpers. Each
' district ends with a bold total row, and those totals are carried into a yellow grand total row
' at the bottom. A progress window opened by pmsSetProcess can cancel the run between districts,
' and a finished run is recorded through WriteUserlog.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' Fills myform.MSHFlexGrid1 in place and returns nothing. myform is late bound, so it must
    ''' expose Show, Hide, Text, Label3 and MSHFlexGrid1 with the members used below. The connection
    ''' opened from constring belongs to this call alone and is closed both on the normal path and
    ''' on the cancel path. cdt1 and cdt2 bound every period query inclusively, and cdt1 also dates
    ''' the opening balance.
    ''' </summary>
    Public Sub TrailBalanceHqtr_OriginalRunning02042021(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal dCode As Object, ByVal LoginOperator As String)

        '~~~ Modification History
        'Modified on 02-04-2021
        'Updated Running Balance Calculation
        '~~~

        On Error Resume Next

        Dim e, g As Object
        Dim pitem As New clsPmsErrorLog
        ' Every query in the method shares this one connection. With On Error Resume Next in
        ' force, a statement that fails is skipped and the next one runs, so a failed Open or
        ' field read does not stop the report.
        Dim cn As New ADODB.Connection
        cn.Open(constring)

        Dim tmpdate As Date
        ' Per-party figures: ccAmt1 feeds the DEBIT AMT column and ocldAmt the CREDIT AMT column.
        ' PartyBalance starts at the opening balance and ends as the closing balance. tbalAmt
        ' collects the closing balances of the current district.
        Dim ocldAmt, ccAmt1, PartyBalance, tbalAmt As Double
        Dim cdatefrom, cdateto As Date
        ' ldamt, ldcr, ldclamt and tmpagrandbalance carry the opening, debit, credit and closing
        ' totals across all districts for the grand total row. Rndtot is scratch space for one
        ' helper result at a time.
        Dim ldamt, ldclamt, tmpagrandbalance, ldcr, Rndtot As Double
        Dim linearflag As Integer
        Dim tmpvar As Double
        Dim vyear, vcstitle, vaddress1 As String
        ' Operator1 keeps the party's opening balance for column 4 after PartyBalance has moved on
        ' to the closing figure.
        Dim totpclamt, Operator1, totcramt, totdbamt As Double
        ' z is set to 1 by the branches that take their figures from a helper function, which
        ' keeps the money, voucher and journal totals out of that party's row.
        Dim z, Operator2, vsptno As Integer
        Dim pcPartyName, pDistrictNm As String
        ' Each recordset is set to Nothing and re-created just before its query, so nothing
        ' carries over from one party to the next.
        Dim rspcmSale As New ADODB.Recordset
        Dim rspMto As New ADODB.Recordset
        Dim rspcmWsale As New ADODB.Recordset
        Dim rspcmTrin As New ADODB.Recordset
        Dim rspcmSIssueOut As New ADODB.Recordset
        Dim rspcmTrout As New ADODB.Recordset
        Dim rspVto As New ADODB.Recordset
        Dim rspMto1 As New ADODB.Recordset
        Dim rspMfrom1 As New ADODB.Recordset
        Dim rspMfrom As New ADODB.Recordset
        Dim rspcm As New ADODB.Recordset
        Dim rspty As New ADODB.Recordset
        Dim rspyt As New ADODB.Recordset
        Dim rspcmPurchase As New ADODB.Recordset
        Dim rspcmTransferIn As New ADODB.Recordset
        Dim rspcmCredit As New ADODB.Recordset
        Dim rspcmSaleP As New ADODB.Recordset
        Dim rspcmWSaleP As New ADODB.Recordset
        Dim rspcmTransferOut As New ADODB.Recordset
        Dim rspcmDebit As New ADODB.Recordset
        Dim rsop As New ADODB.Recordset
        Dim rspcmPur As New ADODB.Recordset
        Dim rspcmSIssue As New ADODB.Recordset
        Dim rsparty As New ADODB.Recordset
        Dim rscurrinv As New ADODB.Recordset
        ' Sized 0 to 15, but only indices 1 to 12 are filled, one per grid column.
        Dim FixedColTitle(15) As String

        If e = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        myform.Text = "|| Account Special Party Summary (Special Report) ||"
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        ' Both period dates appear in the heading as day/month/two-digit year.
        myform.Label3.Text = "HQtr Trial Balance Report " & LTrim(RTrim(vcstitle)) & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        ' Row 0 is the fixed header row. Data rows start at row 1, and the grid is grown one row
        ' at a time as the report is written.
        myform.MSHFlexGrid1.Rows = 2

        ' Twelve columns, numbered 0 to 11, matching the twelve titles below.
        myform.MSHFlexGrid1.set_cols(12)

        myform.MSHFlexGrid1.fixedRows = 1
        tbalAmt = 0

        ' tmpcounter is the grid row to write next. Every time Rows grows by one, tmpcounter grows
        ' by one too, so Rows stays at tmpcounter + 1 and the row being written always exists.
        Dim tmpcounter As Integer
        FixedColTitle(1) = "PCODE"
        FixedColTitle(2) = "HQtr / PARTY"
        FixedColTitle(3) = "ADDRESS"
        FixedColTitle(4) = "CITY"
        FixedColTitle(5) = "OP BALANCE"
        FixedColTitle(6) = "DEBIT AMT"
        FixedColTitle(7) = "CREDIT AMT"
        FixedColTitle(8) = "CL BALANCE"
        FixedColTitle(9) = "CONTACT PERSON"
        FixedColTitle(10) = "PHONE"
        FixedColTitle(11) = "TRANSPORT"
        FixedColTitle(12) = "CREATION DT"

        Dim vpcode As Integer
        Dim mydstring, vcstring As String
        Dim iRetBarNo, i As Integer
        Dim icount As Long

        ' The titles were stored from index 1, so column g takes title g + 1.
        For g = 0 To 11
            myform.MSHFlexGrid1.set_TextMatrix(0, g, FixedColTitle(g + 1))
        Next
        ' The widths are in grid units (twips for this control). The name, the address and the
        ' balance-related columns get the widest space.
        myform.MSHFlexGrid1.set_ColWidth(0, 1000)
        myform.MSHFlexGrid1.set_ColWidth(1, 3000)
        myform.MSHFlexGrid1.set_ColWidth(2, 2000)
        myform.MSHFlexGrid1.set_ColWidth(3, 1500)
        myform.MSHFlexGrid1.set_ColWidth(4, 2000)
        myform.MSHFlexGrid1.set_ColWidth(5, 1500)
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)
        myform.MSHFlexGrid1.set_ColWidth(7, 2000)
        myform.MSHFlexGrid1.set_ColWidth(8, 2000)
        myform.MSHFlexGrid1.set_ColWidth(9, 1500)
        myform.MSHFlexGrid1.set_ColWidth(10, 1500)
        myform.MSHFlexGrid1.set_ColWidth(11, 1500)

        ' Alignment 1 is left-centre and 7 is right-centre. Only the four amount columns, 4 to 7,
        ' are right-aligned, in both the header and the body.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 1)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 7)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(7, 7)
        myform.MSHFlexGrid1.set_ColAlignment(8, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(8, 1)
        myform.MSHFlexGrid1.set_ColAlignment(9, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(9, 1)

        myform.MSHFlexGrid1.set_ColAlignment(10, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(10, 1)
        myform.MSHFlexGrid1.set_ColAlignment(11, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(11, 1)

        rspcm = Nothing
        rspcm = New ADODB.Recordset
        ' Cursor type 3 is a static cursor, which makes RecordCount and AbsolutePosition usable.
        ' Each temp row holds one district name in dstring, and sorting on it sets the order of
        ' the district blocks.
        rspcm.Open("select * from temp order by temp.dstring", cn, 3, -1)
        If rspcm.RecordCount > 0 Then rspcm.MoveFirst()

        '---------Gross Variables---------
        '/totdbamt --> Gross OP Balance Column (Temp Variable)
        '/totcramt --> Gross Debit Amt Column (Temp Variable)
        '/totpclamt --> Gross Credit Amt Column (Temp Variable)
        '---------Gross Variables---------

        tmpcounter = 1

        totdbamt = 0
        totcramt = 0
        totpclamt = 0
        tbalAmt = 0

        ' One pass per district name: look up the district, list its parties, then write its total
        ' row.
        Do Until rspcm.EOF

            ' AbsolutePosition counts from 1. The first pass creates the progress window, and each
            ' later pass asks it whether the user has cancelled.
            i = rspcm.AbsolutePosition
            icount = i
            mydstring = "HQtr Wise Trail Balance From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            If Val(icount) = 1 Then
                iRetBarNo = pmsSetProcess("Please Wait !!! Preparing Report.....", mydstring)
            Else
                ' On cancel, the progress window, the district list and the connection are closed
                ' and the method returns at once. Rows already written stay in the grid, but no
                ' grand total is shown and no user log entry is made.
                If pmsProcessStatus(iRetBarNo, "") Then
                    pmsCloseProcess(iRetBarNo)
                    If rspcm.State = ADODB.ObjectStateEnum.adStateOpen Then rspcm.Close()
                    cn.Close()
                    Exit Sub
                End If
            End If
            vcstring = "Gathering Information....."

            rspty = Nothing
            rspty = New ADODB.Recordset
            ' Any single quote in the name is doubled so the SQL string literal stays closed.
            rspty.Open("select * from district where district.districtname='" & Replace(rspcm.Fields("dstring").Value.ToString, "'", "''") & "'", cn, 3, -1)
            ' A name with no district row is skipped, so it does not list the previous district again.
            If rspty.RecordCount = 0 Then
                rspty.Close()
                rspcm.MoveNext()
                Continue Do
            End If
            ' The district number links party.partydistrict to this district.
            vsptno = rspty.Fields("districtno").Value

            rsparty = Nothing
            rsparty = New ADODB.Recordset
            ' Parties are ordered by name and then by code, so parties with the same name still
            ' come out in a fixed order.
            rsparty.Open("select party.* from party where partydistrict =" & LTrim(RTrim(Str(vsptno))) & "  order by pname,pcode", cn, 3, -1)
            ' The yellow heading row appears only when the district has parties. Tracing from the
            ' start: tmpcounter 1 becomes 2 for the heading, then 3 for the first party, so row 1
            ' stays blank.
            If rsparty.RecordCount > 0 Then
                rsparty.MoveFirst()
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                tmpcounter = tmpcounter + 1

                myform.MSHFlexGrid1.row = tmpcounter
                myform.MSHFlexGrid1.col = 1
                ' Cell colour and boldness act on the current cell, so row and col are set before
                ' each such property throughout the method.
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(tmpcounter, 1, "HQtr : " + rspcm.Fields("dstring").Value)
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                tmpcounter = tmpcounter + 1

            End If
            ' A district with no parties skips this loop, but it still gets a total row, showing
            ' 0.00 amounts and 0.00 Cr.
            Do While rsparty.EOF <> True

                ' The per-party figures are reset here, while tbalAmt keeps running across the
                ' district.
                ocldAmt = 0
                ccAmt1 = 0
                PartyBalance = 0
                z = 0
                vpcode = rsparty.Fields("pcode").Value
                rspyt = Nothing
                rspyt = New ADODB.Recordset
                ' Re-reads the party by its code to get its district number and name.
                rspyt.Open("select * from party where party.pcode=" & vpcode, cn, 3, -1)

                pDistrictNm = Space(1)

                If rspyt.RecordCount > 0 Then
                    rspty = Nothing
                    rspty = New ADODB.Recordset
                    ' Finds the district name, falling back to a single space when the district
                    ' row is missing.
                    rspty.Open("select * from district where district.districtno=" & rspyt.Fields("partydistrict").Value, cn, 3, -1)
                    If rspty.RecordCount > 0 Then
                        pDistrictNm = rspty.Fields("districtname").Value
                    Else
                        pDistrictNm = Space(1)
                    End If
                    If Not IsNothing(rspty) Then
                        If rspty.State = ADODB.ObjectStateEnum.adStateOpen Then rspty.Close()
                        rspty = Nothing
                    End If


                    '~~~ Finds PartyBalance at Current Row
                    PartyBalance = ReturnBalance(vpcode, cdt1, constring)

                    '~~~ Adding PartyBalance to Column AllTotal_of_ClosingBalance_of_all_Party_till_Current_Row
                    tbalAmt = tbalAmt + PartyBalance

                    '~~~ Keeping PartyBalance as Opening Balance
                    Operator1 = PartyBalance
                    ' ReturnBalance above is asked for the balance as at cdt1, and its value seeds
                    ' PartyBalance. As a result, closing = opening + debits − credits, with a
                    ' positive result meaning Dr.
                    pcPartyName = rspyt.Fields("pname").Value
                Else
                    ' The message box waits for the user, and the party's row is still written
                    ' afterwards.
                    MsgBox("Party Not Found...")
                End If
                If IsNothing(rspyt) = False Then
                    If rspyt.State = ADODB.ObjectStateEnum.adStateOpen Then rspyt.Close()
                    rspyt = Nothing
                End If

                ' Party code 2 takes period-wide totals with no party filter: every purchase's
                ' invamt in the range goes to the debit column and raises the balance.
                If vpcode = 2 Then
                    rspcmPurchase = Nothing
                    rspcmPurchase = New ADODB.Recordset
                    ' The date literal is written month first whatever the culture, so 5 March
                    ' 2021 becomes #03/05/2021#. The same pattern is used in every query below.
                    rspcmPurchase.Open("select sum(purchase.invamt) as puractot from purchase where sdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#", cn, 3, -1)
                    If IsDBNull(rspcmPurchase.Fields("puractot").Value) = False Then
                        ccAmt1 = ccAmt1 + rspcmPurchase.Fields("puractot").Value
                        PartyBalance = PartyBalance + rspcmPurchase.Fields("puractot").Value
                        tbalAmt = tbalAmt + rspcmPurchase.Fields("puractot").Value
                    End If
                    If IsNothing(rspcmPurchase) = False Then
                        If rspcmPurchase.State = ADODB.ObjectStateEnum.adStateOpen Then rspcmPurchase.Close()
                        rspcmPurchase = Nothing
                    End If

                    ' Only transfer-ins with postinginaccount true count, and they are added on
                    ' the same side as purchases.
                    rspcmTransferIn = Nothing
                    rspcmTransferIn = New ADODB.Recordset
                    rspcmTransferIn.Open("select sum(transferin.invamt) as puractot from transferin where sdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and postinginaccount = true ", cn, 3, -1)
                    If IsDBNull(rspcmTransferIn.Fields("puractot").Value) = False Then
                        ccAmt1 = ccAmt1 + rspcmTransferIn.Fields("puractot").Value
                        PartyBalance = PartyBalance + rspcmTransferIn.Fields("puractot").Value
                        tbalAmt = tbalAmt + rspcmTransferIn.Fields("puractot").Value
                    End If
                    If IsNothing(rspcmTransferIn) = False Then
                        If rspcmTransferIn.State = ADODB.ObjectStateEnum.adStateOpen Then rspcmTransferIn.Close()
                        rspcmTransferIn = Nothing
                    End If
                ElseIf vpcode = 7 Then


                    ' For party code 7, credit notes count at amount less lessdiscount, posted
                    ' ones only, on the debit side.
                    rspcmCredit = Nothing
                    rspcmCredit = New ADODB.Recordset
                    rspcmCredit.Open("select sum(credit.amount - credit.lessdiscount) as puractot from credit where creditdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and postinginaccount = true", cn, 3, -1)

                    If IsDBNull(rspcmCredit.Fields("puractot").Value) = False Then
                        ccAmt1 = ccAmt1 + rspcmCredit.Fields("puractot").Value
                        PartyBalance = PartyBalance + rspcmCredit.Fields("puractot").Value
                        tbalAmt = tbalAmt + rspcmCredit.Fields("puractot").Value
                    End If
                    If IsNothing(rspcmCredit) = False Then
                        If rspcmCredit.State = ADODB.ObjectStateEnum.adStateOpen Then rspcmCredit.Close()
                        rspcmCredit = Nothing
                    End If
                ElseIf vpcode = 3 Then

                    ' For party code 3, retail sales net of prodwisediscount go to the credit
                    ' column and lower the balance. For example, a total of 5000 with a discount
                    ' of 200 credits 4800.
                    rspcmSaleP = Nothing
                    rspcmSaleP = New ADODB.Recordset
                    rspcmSaleP.Open("select sum(sale.total - sale.prodwisediscount) as saleactot from sale where invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#", cn, 3, -1)

                    If IsDBNull(rspcmSaleP.Fields("saleactot").Value) = False Then
                        ocldAmt = ocldAmt + rspcmSaleP.Fields("saleactot").Value
                        PartyBalance = PartyBalance - rspcmSaleP.Fields("saleactot").Value
                        tbalAmt = tbalAmt - rspcmSaleP.Fields("saleactot").Value
                    End If
                    If IsNothing(rspcmSaleP) = False Then
                        If rspcmSaleP.State = ADODB.ObjectStateEnum.adStateOpen Then rspcmSaleP.Close()
                        rspcmSaleP = Nothing
                    End If

                    rspcmWSaleP = Nothing
                    rspcmWSaleP = New ADODB.Recordset
                    ' Wholesale is netted the same way and added to the same credit figure.
                    rspcmWSaleP.Open("select sum(wholesale.total - wholesale.prodwisediscount) as saleactot from wholesale where invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#", cn, 3, -1)

                    If IsDBNull(rspcmWSaleP.Fields("saleactot").Value) = False Then
                        ocldAmt = ocldAmt + rspcmWSaleP.Fields("saleactot").Value
                        PartyBalance = PartyBalance - rspcmWSaleP.Fields("saleactot").Value
                        tbalAmt = tbalAmt - rspcmWSaleP.Fields("saleactot").Value
                    End If
                    If IsNothing(rspcmWSaleP) = False Then
                        If rspcmWSaleP.State = ADODB.ObjectStateEnum.adStateOpen Then rspcmWSaleP.Close()
                        rspcmWSaleP = Nothing
                    End If

                    rspcmTransferOut = Nothing
                    rspcmTransferOut = New ADODB.Recordset
                    ' Posted transfer-outs, netted the same way, complete the credit side for
                    ' party code 3.
                    rspcmTransferOut.Open("select sum(transferout.total - transferout.prodwisediscount) as saleactot from transferout where invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and postinginaccount = true ", cn, 3, -1)

                    If IsDBNull(rspcmTransferOut.Fields("saleactot").Value) = False Then
                        ocldAmt = ocldAmt + rspcmTransferOut.Fields("saleactot").Value
                        PartyBalance = PartyBalance - rspcmTransferOut.Fields("saleactot").Value
                        tbalAmt = tbalAmt - rspcmTransferOut.Fields("saleactot").Value
                    End If
                    If IsNothing(rspcmTransferOut) = False Then
                        If rspcmTransferOut.State = ADODB.ObjectStateEnum.adStateOpen Then rspcmTransferOut.Close()
                        rspcmTransferOut = Nothing
                    End If
                ElseIf vpcode = 6 Then

                    ' For party code 6, the gross of posted debit notes goes to the credit column
                    ' and lowers the balance.
                    rspcmDebit = Nothing
                    rspcmDebit = New ADODB.Recordset
                    rspcmDebit.Open("select sum(debit.gross) as saleactot from debit where creditdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and postinginaccount = true", cn, 3, -1)

                    If IsDBNull(rspcmDebit.Fields("saleactot").Value) = False Then
                        ocldAmt = ocldAmt + rspcmDebit.Fields("saleactot").Value
                        PartyBalance = PartyBalance - rspcmDebit.Fields("saleactot").Value
                        tbalAmt = tbalAmt - rspcmDebit.Fields("saleactot").Value
                    End If
                    If IsNothing(rspcmDebit) = False Then
                        If rspcmDebit.State = ADODB.ObjectStateEnum.adStateOpen Then rspcmDebit.Close()
                        rspcmDebit = Nothing
                    End If
                ElseIf vpcode = 4 Then

                    ' For party code 4, the helper's mode 2 value goes to the debit column. The
                    ' mode 3 value is negated before it is credited.
                    tmpvar = 0
                    tmpvar = ReturnOpeningStockValueTotal(constring, cdt1, cdt2, 2)
                    ccAmt1 = ccAmt1 + tmpvar
                    PartyBalance = PartyBalance + tmpvar

                    tbalAmt = tbalAmt + tmpvar

                    tmpvar = 0
                    tmpvar = ReturnOpeningStockValueTotal(constring, cdt1, cdt2, 3)

                    ' Negating first means a mode 3 result of −500 adds 500 to the credit column
                    ' and lowers the balance by 500.
                    ocldAmt = ocldAmt + (tmpvar * -1)
                    PartyBalance = PartyBalance - (tmpvar * -1)
                    tbalAmt = tbalAmt - (tmpvar * -1)
                ElseIf vpcode = 8 Then

                    ' Party code 8 uses ReturnRound: mode 1 is debited and mode 2 is negated and
                    ' credited, the same pattern as code 4. Formatting to "0.00" yields a string
                    ' that, with Option Strict Off, is converted back to Double, which rounds each
                    ' value to two decimals (10.456 becomes 10.46).
                    z = 1
                    cdatefrom = cdt1
                    cdateto = cdt2
                    Rndtot = 0
                    tmpvar = ReturnRound(constring, vpcode, cdatefrom, cdateto, 1)
                    Rndtot = Rndtot + Format(tmpvar, "##########0.00")
                    ccAmt1 = ccAmt1 + Format(Rndtot, "#########0.00")
                    PartyBalance = PartyBalance + Format(Rndtot, "##########0.00")
                    tbalAmt = tbalAmt + Format(Rndtot, "##########0.00")

                    Rndtot = 0

                    tmpvar = ReturnRound(constring, vpcode, cdatefrom, cdateto, 2)
                    Rndtot = Rndtot + Format(tmpvar, "##########0.00")
                    ocldAmt = ocldAmt + Format(Rndtot * -1, "#########0.00")
                    PartyBalance = PartyBalance - Format(Rndtot * -1, "##########0.00")
                    tbalAmt = tbalAmt - Format(Rndtot * -1, "#########0.00")
                ElseIf vpcode = 9 Then
                    ' Party code 9 follows the same round-and-post pattern with ReturnDiscount.
                    z = 1
                    cdatefrom = cdt1
                    cdateto = cdt2
                    Rndtot = 0
                    tmpvar = ReturnDiscount(constring, vpcode, cdatefrom, cdateto, 1)
                    Rndtot = Rndtot + Format(tmpvar, "##########0.00")
                    ccAmt1 = ccAmt1 + Format(Rndtot, "#########0.00")
                    PartyBalance = PartyBalance + Format(Rndtot, "##########0.00")
                    tbalAmt = tbalAmt + Format(Rndtot, "##########0.00")

                    Rndtot = 0
                    tmpvar = ReturnDiscount(constring, vpcode, cdatefrom, cdateto, 2)
                    Rndtot = Rndtot + Format(tmpvar, "##########0.00")
                    ocldAmt = ocldAmt + Format(Rndtot * -1, "#########0.00")
                    PartyBalance = PartyBalance - Format(Rndtot * -1, "##########0.00")
                    tbalAmt = tbalAmt - Format(Rndtot * -1, "#########0.00")
                ElseIf vpcode = 10 Then
                    ' Party code 10 uses ReturnFreight the same way but adds the raw values
                    ' without rounding to two decimals.
                    z = 1
                    cdatefrom = cdt1
                    cdateto = cdt2


                    Rndtot = 0
                    tmpvar = ReturnFreight(constring, vpcode, cdatefrom, cdateto, 1)
                    Rndtot = Rndtot + tmpvar
                    ccAmt1 = ccAmt1 + Rndtot
                    PartyBalance = PartyBalance + Rndtot
                    tbalAmt = tbalAmt + Rndtot


                    Rndtot = 0
                    tmpvar = ReturnFreight(constring, vpcode, cdatefrom, cdateto, 2)
                    Rndtot = Rndtot + tmpvar
                    ocldAmt = ocldAmt + Rndtot * -1
                    PartyBalance = PartyBalance - Rndtot * -1
                    tbalAmt = tbalAmt - Rndtot * -1
                End If
                ' The same two-step pattern with ReturnTax, guarded by Operator2 rather than by
                ' the party code.
                If Operator2 = 20 Then
                    z = 1
                    cdatefrom = cdt1
                    cdateto = cdt2
                    Rndtot = 0
                    tmpvar = ReturnTax(constring, vpcode, cdatefrom, cdateto, 1)
                    Rndtot = Rndtot + Format(tmpvar, "##########0.00")
                    ccAmt1 = ccAmt1 + Format(Rndtot, "#########0.00")
                    PartyBalance = PartyBalance + Format(Rndtot, "##########0.00")
                    tbalAmt = tbalAmt + Format(Rndtot, "##########0.00")
                    Rndtot = 0

                    tmpvar = ReturnTax(constring, vpcode, cdatefrom, cdateto, 2)
                    Rndtot = Rndtot + Format(tmpvar, "##########0.00")
                    ocldAmt = ocldAmt + Format(Rndtot * -1, "#########0.00")
                    PartyBalance = PartyBalance - Format(Rndtot * -1, "##########0.00")
                    tbalAmt = tbalAmt - Format(Rndtot * -1, "#########0.00")
                End If

                rspcmSale = Nothing
                rspcmSale = New ADODB.Recordset
                ' Per-party totals for every party start here. Str puts a leading space before a
                ' positive number, and LTrim removes it, so 15 becomes "15" in the SQL.
                rspcmSale.Open("select sum(sale.gross) as saletot from sale where invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and pcode = " & LTrim(Str(vpcode)), cn, 3, -1)


                rspcmWsale = Nothing
                rspcmWsale = New ADODB.Recordset
                rspcmWsale.Open("select sum(wholesale.gross) as saletot from wholesale where invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and pcode = " & LTrim(Str(vpcode)), cn, 3, -1)


                rspcmTrout = Nothing
                rspcmTrout = New ADODB.Recordset
                ' Only transfer-outs with postinginaccount true are summed for the party.
                rspcmTrout.Open("select sum(transferout.gross) as saletot from transferout where invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and postinginaccount = true and pcode = " & LTrim(Str(vpcode)), cn, 3, -1)


                rspMfrom = Nothing
                rspMfrom = New ADODB.Recordset
                ' In moneydetail, cramount sums go to the credit side and dramount sums go to the
                ' debit side.
                rspMfrom.Open("select sum(moneydetail.cramount) as mtotfrom from moneydetail where mdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and pcode = " & LTrim(Str(vpcode)), cn, 3, -1)


                rspMto = Nothing
                rspMto = New ADODB.Recordset
                rspMto.Open("select sum(moneydetail.dramount) as mtotto from moneydetail where mdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and pcode = " & LTrim(Str(vpcode)), cn, 3, -1)

                rspcmPurchase = Nothing
                rspcmPurchase = New ADODB.Recordset
                ' rspcmPurchase is reused here for voucherdetail credits. Its mtotfrom field is
                ' read in the z = 0 block below.
                rspcmPurchase.Open("select sum(voucherdetail.cramount) as mtotfrom from voucherdetail where mdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and pcode = " & LTrim(Str(vpcode)), cn, 3, -1)

                rspVto = Nothing
                rspVto = New ADODB.Recordset
                rspVto.Open("select sum(voucherdetail.dramount) as mtotto from voucherdetail where mdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and pcode = " & LTrim(Str(vpcode)), cn, 3, -1)


                rspMfrom1 = Nothing
                rspMfrom1 = New ADODB.Recordset
                ' Journal details are split into credit and debit sums in the same way as money
                ' details.
                rspMfrom1.Open("select sum(journaldetail.cramount) as mtotfrom from journaldetail where mdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and pcode = " & LTrim(Str(vpcode)), cn, 3, -1)


                rspMto1 = Nothing
                rspMto1 = New ADODB.Recordset
                rspMto1.Open("select sum(journaldetail.dramount) as mtotto from journaldetail where mdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and pcode = " & LTrim(Str(vpcode)), cn, 3, -1)


                rspcmPur = Nothing
                rspcmPur = New ADODB.Recordset
                ' The party's purchases go to the credit column.
                rspcmPur.Open("select sum(purchase.invamt) as purtot from purchase where sdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and pcode = " & LTrim(Str(vpcode)), cn, 3, -1)
                rspcmTrin = Nothing
                rspcmTrin = New ADODB.Recordset
                rspcmTrin.Open("select sum(transferin.invamt) as purtot from transferin where sdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and postinginaccount = true and pcode = " & LTrim(Str(vpcode)), cn, 3, -1)

                rspcmSIssue = Nothing
                rspcmSIssue = New ADODB.Recordset
                ' The party's posted credit notes at gross also go to the credit column.
                rspcmSIssue.Open("select sum(credit.gross) as credittot from credit where creditdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and pcode = " & LTrim(Str(vpcode)) & " and postinginaccount = true", cn, 3, -1)
                rspcmSIssueOut = Nothing

                rspcmSIssueOut = New ADODB.Recordset
                ' The party's posted debit notes at gross go to the debit column.
                rspcmSIssueOut.Open("select sum(debit.gross) as credittot from debit where creditdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and postinginaccount = true and pcode = " & LTrim(Str(vpcode)), cn, 3, -1)
                ' Money, voucher and journal entries count only for parties that none of the
                ' helper-based branches handled.
                If z = 0 Then
                    ' SUM over no matching rows gives NULL, so each IsDBNull check leaves the
                    ' figures unchanged when the party has no entries of that kind.
                    If IsDBNull((rspMto.Fields("mtotto").Value)) = False Then
                        ccAmt1 = ccAmt1 + rspMto.Fields("mtotto").Value
                        PartyBalance = PartyBalance + rspMto.Fields("mtotto").Value
                        tbalAmt = tbalAmt + rspMto.Fields("mtotto").Value
                    End If
                    If IsDBNull((rspMfrom.Fields("mtotfrom").Value)) = False Then
                        ocldAmt = ocldAmt + rspMfrom.Fields("mtotfrom").Value
                        PartyBalance = PartyBalance - rspMfrom.Fields("mtotfrom").Value
                        tbalAmt = tbalAmt - rspMfrom.Fields("mtotfrom").Value
                    End If

                    If IsDBNull((rspVto.Fields("mtotto").Value)) = False Then
                        ccAmt1 = ccAmt1 + rspVto.Fields("mtotto").Value
                        PartyBalance = PartyBalance + rspVto.Fields("mtotto").Value
                        tbalAmt = tbalAmt + rspVto.Fields("mtotto").Value
                    End If
                    If IsDBNull((rspcmPurchase.Fields("mtotfrom").Value)) = False Then
                        ocldAmt = ocldAmt + rspcmPurchase.Fields("mtotfrom").Value
                        PartyBalance = PartyBalance - rspcmPurchase.Fields("mtotfrom").Value
                        tbalAmt = tbalAmt - rspcmPurchase.Fields("mtotfrom").Value
                    End If

                    If IsDBNull((rspMto1.Fields("mtotto").Value)) = False Then
                        ccAmt1 = ccAmt1 + rspMto1.Fields("mtotto").Value
                        PartyBalance = PartyBalance + rspMto1.Fields("mtotto").Value
                        tbalAmt = tbalAmt + rspMto1.Fields("mtotto").Value
                    End If
                    If IsDBNull((rspMfrom1.Fields("mtotfrom").Value)) = False Then
                        ocldAmt = ocldAmt + rspMfrom1.Fields("mtotfrom").Value
                        PartyBalance = PartyBalance - rspMfrom1.Fields("mtotfrom").Value
                        tbalAmt = tbalAmt - rspMfrom1.Fields("mtotfrom").Value
                    End If
                End If
                ' Sale, wholesale and posted transfer-out gross count for every party, whatever z
                ' is.
                If IsDBNull(rspcmSale.Fields("saletot").Value) = False Then
                    ccAmt1 = ccAmt1 + rspcmSale.Fields("saletot").Value
                    PartyBalance = PartyBalance + rspcmSale.Fields("saletot").Value
                    tbalAmt = tbalAmt + rspcmSale.Fields("saletot").Value
                End If

                If IsDBNull(rspcmWsale.Fields("saletot").Value) = False Then
                    ccAmt1 = ccAmt1 + rspcmWsale.Fields("saletot").Value
                    PartyBalance = PartyBalance + rspcmWsale.Fields("saletot").Value
                    tbalAmt = tbalAmt + rspcmWsale.Fields("saletot").Value
                End If
                If IsDBNull(rspcmTrout.Fields("saletot").Value) = False Then
                    ccAmt1 = ccAmt1 + rspcmTrout.Fields("saletot").Value
                    PartyBalance = PartyBalance + rspcmTrout.Fields("saletot").Value
                    tbalAmt = tbalAmt + rspcmTrout.Fields("saletot").Value
                End If
                ' Purchases and posted transfer-ins lower the balance.
                If IsDBNull(rspcmPur.Fields("purtot").Value) = False Then
                    ocldAmt = ocldAmt + rspcmPur.Fields("purtot").Value
                    PartyBalance = PartyBalance - rspcmPur.Fields("purtot").Value
                    tbalAmt = tbalAmt - rspcmPur.Fields("purtot").Value
                End If
                If IsDBNull(rspcmTrin.Fields("purtot").Value) = False Then
                    ocldAmt = ocldAmt + rspcmTrin.Fields("purtot").Value
                    PartyBalance = PartyBalance - rspcmTrin.Fields("purtot").Value
                    tbalAmt = tbalAmt - rspcmTrin.Fields("purtot").Value
                End If

                ' Posted credit notes lower the balance.
                If IsDBNull(rspcmSIssue.Fields("credittot").Value) = False Then
                    ocldAmt = ocldAmt + rspcmSIssue.Fields("credittot").Value
                    PartyBalance = PartyBalance - rspcmSIssue.Fields("credittot").Value
                    tbalAmt = tbalAmt - rspcmSIssue.Fields("credittot").Value
                End If

                ' Posted debit notes raise the balance.
                If IsDBNull(rspcmSIssueOut.Fields("credittot").Value) = False Then
                    ccAmt1 = ccAmt1 + rspcmSIssueOut.Fields("credittot").Value
                    PartyBalance = PartyBalance + rspcmSIssueOut.Fields("credittot").Value
                    tbalAmt = tbalAmt + rspcmSIssueOut.Fields("credittot").Value
                End If

                ' Each recordset is closed only if it is open, then released before the next party
                ' re-creates it.
                If IsNothing(rspcmSale) = False Then
                    If rspcmSale.State = ADODB.ObjectStateEnum.adStateOpen Then rspcmSale.Close()
                    rspcmSale = Nothing
                End If

                If IsNothing(rspcmPurchase) = False Then
                    If rspcmPurchase.State = ADODB.ObjectStateEnum.adStateOpen Then rspcmPurchase.Close()
                    rspcmPurchase = Nothing
                End If

                If IsNothing(rspcmTrout) = False Then
                    If rspcmTrout.State = ADODB.ObjectStateEnum.adStateOpen Then rspcmTrout.Close()
                    rspcmTrout = Nothing
                End If

                If IsNothing(rspMfrom) = False Then
                    If rspMfrom.State = ADODB.ObjectStateEnum.adStateOpen Then rspMfrom.Close()
                    rspMfrom = Nothing
                End If

                If IsNothing(rspcmTrin) = False Then
                    If rspcmTrin.State = ADODB.ObjectStateEnum.adStateOpen Then rspcmTrin.Close()
                    rspcmTrin = Nothing
                End If

                If IsNothing(rspcmPur) = False Then
                    If rspcmPur.State = ADODB.ObjectStateEnum.adStateOpen Then rspcmPur.Close()
                    rspcmPur = Nothing
                End If

                If IsNothing(rspcmSIssueOut) = False Then
                    If rspcmSIssueOut.State = ADODB.ObjectStateEnum.adStateOpen Then rspcmSIssueOut.Close()
                    rspcmSIssueOut = Nothing
                End If

                If IsNothing(rspcmSIssue) = False Then
                    If rspcmSIssue.State = ADODB.ObjectStateEnum.adStateOpen Then rspcmSIssue.Close()
                    rspcmSIssue = Nothing
                End If

                If IsNothing(rspVto) = False Then
                    If rspVto.State = ADODB.ObjectStateEnum.adStateOpen Then rspVto.Close()
                    rspVto = Nothing
                End If

                If IsNothing(rspMto) = False Then
                    If rspMto.State = ADODB.ObjectStateEnum.adStateOpen Then rspMto.Close()
                    rspMto = Nothing
                End If

                If IsNothing(rspMfrom1) = False Then
                    If rspMfrom1.State = ADODB.ObjectStateEnum.adStateOpen Then rspMfrom1.Close()
                    rspMfrom1 = Nothing
                End If

                If IsNothing(rspcmWsale) = False Then
                    If rspcmWsale.State = ADODB.ObjectStateEnum.adStateOpen Then rspcmWsale.Close()
                    rspcmWsale = Nothing
                End If

                If IsNothing(rspMto1) = False Then
                    If rspMto1.State = ADODB.ObjectStateEnum.adStateOpen Then rspMto1.Close()
                    rspMto1 = Nothing
                End If

                ' Code and name come from the district's party list rather than from the re-read
                ' party row.
                myform.MSHFlexGrid1.set_TextMatrix(tmpcounter, 0, LTrim(RTrim(Str(rsparty.Fields("pcode").Value))))
                myform.MSHFlexGrid1.set_TextMatrix(tmpcounter, 1, LTrim(RTrim(rsparty.Fields("pname").Value)))

                vaddress1 = ""
                ' address1 and address2 are joined with a space. If only address2 has text, the
                ' result starts with a space.
                If Len(LTrim(RTrim(rsparty.Fields("address1").Value.ToString))) > 0 Then
                    vaddress1 = rsparty.Fields("address1").Value
                End If

                If Len(LTrim(RTrim(rsparty.Fields("address2").Value.ToString))) > 0 Then
                    vaddress1 = vaddress1 + " " + rsparty.Fields("address2").Value
                End If
                myform.MSHFlexGrid1.set_TextMatrix(tmpcounter, 2, vaddress1)

                myform.MSHFlexGrid1.set_TextMatrix(tmpcounter, 3, LTrim(RTrim(rsparty.Fields("city").Value.ToString)))

                ' The opening balance is shown with Str rather than a fixed format, so it has no
                ' set number of decimals. Zero counts as Cr. For example, −250 is shown as " 250
                ' Cr.".
                If Operator1 > 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(tmpcounter, 4, Str(Operator1) & " Dr.")
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(tmpcounter, 4, Str(Operator1 * -1) & " Cr.")
                End If
                ' The signed opening balance is added, so Dr and Cr parties offset each other in
                ' the district total.
                totdbamt = totdbamt + Operator1

                ' Debit and credit columns are always non-negative sums shown to two decimals, and
                ' each is added to its district total.
                myform.MSHFlexGrid1.set_TextMatrix(tmpcounter, 5, Format(ccAmt1, "########0.00"))
                totcramt = totcramt + ccAmt1
                myform.MSHFlexGrid1.set_TextMatrix(tmpcounter, 6, Format(ocldAmt, "########0.00"))
                totpclamt = totpclamt + ocldAmt
                ' Example: opening 1000, debits 400 and credits 1500 give 1000 + 400 − 1500 =
                ' −100, which is shown as "100.00 Cr.".
                If PartyBalance > 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(tmpcounter, 7, Format(PartyBalance, "########0.00") & " Dr.")
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(tmpcounter, 7, Format(PartyBalance * -1, "########0.00") & " Cr.")
                End If


                myform.MSHFlexGrid1.set_TextMatrix(tmpcounter, 8, rsparty.Fields("contactperson").Value)
                ' Non-empty phone numbers are joined with commas. For example, phones "111", ""
                ' and "333" give "111,333".
                myform.MSHFlexGrid1.set_TextMatrix(tmpcounter, 9, IIf(IsDBNull(rsparty.Fields("phone1").Value.ToString) = True Or rsparty.Fields("phone1").Value.ToString = "", "", rsparty.Fields("phone1").Value.ToString & ",") & IIf(IsDBNull(rsparty.Fields("phone2").Value.ToString) = True Or rsparty.Fields("phone2").Value.ToString = "", "", rsparty.Fields("phone2").Value.ToString & ",") & IIf(IsDBNull(rsparty.Fields("phone3").Value.ToString) = True Or rsparty.Fields("phone3").Value.ToString = "", "", rsparty.Fields("phone3").Value.ToString))
                myform.MSHFlexGrid1.set_TextMatrix(tmpcounter, 10, rsparty.Fields("transport").Value)

                ' The creation date is shown as an abbreviated month and a two-digit year, and a
                ' NULL date leaves the cell empty.
                If Not IsDBNull(rsparty.Fields("cdate").Value) Then
                    myform.MSHFlexGrid1.set_TextMatrix(tmpcounter, 11, Format(rsparty.Fields("cdate").Value, "MMM/yy"))
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(tmpcounter, 11, "")
                End If

                ' Moves to a fresh row for the next party.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                tmpcounter = tmpcounter + 1

                tmpdate = cdt1
                linearflag = 0


                rsparty.MoveNext()
            Loop

            ' The party list is closed before the district's total row is written.
            If IsNothing(rsparty) = False Then
                If rsparty.State = ADODB.ObjectStateEnum.adStateOpen Then rsparty.Close()
                rsparty = Nothing
            End If


            ' This increment skips the row left free after the last party, so a blank row comes
            ' before TOTAL. With one party on row 3, the total goes on row 5.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            tmpcounter = tmpcounter + 1

            ' The district's opening total is added to the grand total before the district totals
            ' are reset below.
            ldamt = ldamt + totdbamt

            myform.MSHFlexGrid1.row = tmpcounter
            myform.MSHFlexGrid1.col = 1
            myform.MSHFlexGrid1.cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(tmpcounter, 1, "TOTAL : ")

            If totdbamt > 0 Then
                myform.MSHFlexGrid1.row = tmpcounter
                myform.MSHFlexGrid1.col = 4
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(tmpcounter, 4, Format(totdbamt, "########0.00") & " Dr.")
            Else
                myform.MSHFlexGrid1.row = tmpcounter
                myform.MSHFlexGrid1.col = 4
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(tmpcounter, 4, Format(totdbamt * -1, "########0.00") & " Cr.")
            End If
            myform.MSHFlexGrid1.row = tmpcounter
            myform.MSHFlexGrid1.col = 5
            myform.MSHFlexGrid1.cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(tmpcounter, 5, Format(totcramt, "########0.00"))

            ' The district's debit total is carried into the grand debit total.
            ldcr = ldcr + totcramt

            myform.MSHFlexGrid1.row = tmpcounter
            myform.MSHFlexGrid1.col = 6
            myform.MSHFlexGrid1.cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(tmpcounter, 6, Format(totpclamt, "########0.00"))

            ' The credit total is carried the same way. tbalAmt was changed in step with every
            ' change to PartyBalance, so it equals the sum of the parties' closing balances. For
            ' example, 300 Dr and 100 Cr give 200, shown as "200.00 Dr.".
            ldclamt = ldclamt + totpclamt
            tmpagrandbalance = tmpagrandbalance + tbalAmt

            If tbalAmt > 0 Then
                myform.MSHFlexGrid1.row = tmpcounter
                myform.MSHFlexGrid1.col = 7
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(tmpcounter, 7, Format(tbalAmt, "########0.00") & " Dr.")
            Else
                myform.MSHFlexGrid1.row = tmpcounter
                myform.MSHFlexGrid1.col = 7
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(tmpcounter, 7, Format(tbalAmt * -1, "########0.00") & " Cr.")
            End If

            ' The four district totals are cleared so the next district starts from zero, while
            ' the ld values and tmpagrandbalance keep the grand figures.
            totdbamt = 0  'Reset Member Level

            totcramt = 0    'Reset Member Level

            totpclamt = 0  'Reset Member Level

            tbalAmt = 0  'Reset Member Level

            ' Leaves a spare row after the total, so the next heading is separated by a blank
            ' line.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

            tmpcounter = tmpcounter + 1

            ' Advances to the next district name.
            rspcm.MoveNext()
        Loop

        ' rspty is closed after the loop because a district lookup can leave it open.
        If IsNothing(rspty) = False Then
            If rspty.State = ADODB.ObjectStateEnum.adStateOpen Then rspty.Close()
            rspty = Nothing
        End If

        If IsNothing(rspcm) = False Then
            If rspcm.State = ADODB.ObjectStateEnum.adStateOpen Then rspcm.Close()
            rspcm = Nothing
        End If
        ' The grand total row goes after the last district block.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        tmpcounter = tmpcounter + 1


        myform.MSHFlexGrid1.row = tmpcounter
        myform.MSHFlexGrid1.col = 1
        myform.MSHFlexGrid1.cellbackcolor = Color.Yellow

        myform.MSHFlexGrid1.set_TextMatrix(tmpcounter, 1, "GRAND TOTAL : ")

        ' The grand opening total uses the same Dr./Cr. split as the party rows, but formatted to
        ' two decimals.
        If ldamt > 0 Then
            myform.MSHFlexGrid1.row = tmpcounter
            myform.MSHFlexGrid1.col = 4
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(tmpcounter, 4, Format(ldamt, "########0.00") & " Dr.")
        Else
            myform.MSHFlexGrid1.row = tmpcounter
            myform.MSHFlexGrid1.col = 4
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(tmpcounter, 4, Format(ldamt * -1, "########0.00") & " Cr.")
        End If
        myform.MSHFlexGrid1.row = tmpcounter
        myform.MSHFlexGrid1.col = 5
        myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
        ' Grand debit and credit totals are plain two-decimal sums.
        myform.MSHFlexGrid1.set_TextMatrix(tmpcounter, 5, Format(ldcr, "########0.00"))

        myform.MSHFlexGrid1.row = tmpcounter
        myform.MSHFlexGrid1.col = 6
        myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(tmpcounter, 6, Format(ldclamt, "########0.00"))

        If Not IsDBNull(tmpagrandbalance) And Not IsNothing(tmpagrandbalance) Then

            ' A zero grand balance is shown as 0.00 Cr., like the other balance cells.
            If tmpagrandbalance > 0 Then
                myform.MSHFlexGrid1.row = tmpcounter
                myform.MSHFlexGrid1.col = 7
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(tmpcounter, 7, Format(tmpagrandbalance, "########0.00") & " Dr.")
            Else
                myform.MSHFlexGrid1.row = tmpcounter
                myform.MSHFlexGrid1.col = 7
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(tmpcounter, 7, Format(tmpagrandbalance * -1, "########0.00") & " Cr.")
            End If
        Else

        End If

        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        tmpcounter = tmpcounter + 1

        ' Only the first 200 characters of the heading are passed to the user log.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        ' The progress window is closed only on the normal path here, since the cancel path closes
        ' its own.
        pmsCloseProcess(iRetBarNo)

        '~~~ Closing & Disposing Object
        cn.Close()
        ' Every recordset reference is dropped after the connection is closed.
        rspcmSale = Nothing
        rspMto = Nothing
        rspcmWsale = Nothing
        rspcmTrin = Nothing
        rspcmSIssueOut = Nothing
        rspcmTrout = Nothing
        rspVto = Nothing
        rspMto1 = Nothing
        rspMfrom1 = Nothing
        rspMfrom = Nothing
        rspcm = Nothing
        rspty = Nothing
        rspyt = Nothing
        rspcmPurchase = Nothing
        rspcmTransferIn = Nothing
        rspcmCredit = Nothing
        rspcmSaleP = Nothing
        rspcmWSaleP = Nothing
        rspcmTransferOut = Nothing
        rspcmDebit = Nothing
        rsop = Nothing
        rspcmPur = Nothing
        rspcmSIssue = Nothing
        rsparty = Nothing
        rscurrinv = Nothing
        ' Forces a garbage collection so the released recordset wrappers can be finalised without
        ' waiting.
        GC.Collect()
    End Sub


End Class
