' Builds a headquarters-wise trial balance in a grid, using one ADODB connection opened from
' constring for every recordset in the method. A list of district names in table temp drives an
' outer loop over districts, and a party query drives an inner loop. Each party's amounts become
' one row, and a few fixed party codes also draw totals across a whole ledger or from helper
' functions. The grid heading comes first. Each district then adds a yellow heading when it has
' parties, the rows the stype filter keeps, and a bold TOTAL row, and a GRAND TOTAL row follows
' the last district. District subtotals reset after each TOTAL row once the grand totals have
' taken them, so the order of these steps matters, and a finished run writes a user-log entry
' before it closes the progress window and the connection.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class ReportEssReport2Net
	
    '=============================================================================Account Special Party Summary (Special Report)
    Public Sub TrailBalanceHqtr(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal dCode As Object, ByVal stype As Integer, ByVal LoginOperator As String)
        ' Builds the district-wise trial balance into MSHFlexGrid1 on myform for cdt1 to cdt2,
        ' with both ends included by the BETWEEN filters. For every party, closing balance =
        ' opening balance at cdt1 + debits - credits. Debits fill column 5 and credits fill column
        ' 6. Example: opening 500, debits 200, credits 800 gives 500 + 200 - 800 = -100, shown as
        ' "100.00 Cr.". stype 0 lists every party, 1 those whose closing balance is above zero and
        ' 2 those below zero. With On Error Resume Next, every failing statement is skipped and the
        ' next one runs. A query or field read that fails leaves its amount out, and the variables
        ' keep whatever they held before.
        On Error Resume Next
        ' cc is declared Object and serves only as the column index in the heading loop, running
        ' from 0 to 11; late binding under Option Strict Off lets it index both the grid and arr.
        Dim cc As Object
        Dim objprofile As New clsPmsErrorLog
        Dim cn As New Connection
        ' This one connection serves every recordset and the district Command below. It is closed
        ' either on cancel inside the district loop or after the grand total.
        cn.Open(constring)
        Dim lastcdate As Date
        Dim tdate As Date
        Dim trdate As Date
        Dim pro_sales As Double = Nothing
        ' Each of these recordsets holds one query at a time. Before every Open the code sets the
        ' variable to Nothing and makes a fresh object, so a recordset left from a previous party
        ' or district is not carried into the next query.
        Dim arec As ADODB.Recordset = New ADODB.Recordset
        Dim brec As ADODB.Recordset = New ADODB.Recordset
        Dim crec As ADODB.Recordset = New ADODB.Recordset
        Dim drec As ADODB.Recordset = New ADODB.Recordset
        Dim erec As ADODB.Recordset = New ADODB.Recordset
        Dim frec As ADODB.Recordset = New ADODB.Recordset
        Dim grec As ADODB.Recordset = New ADODB.Recordset
        Dim hrec As ADODB.Recordset = New ADODB.Recordset
        Dim irec As ADODB.Recordset = New ADODB.Recordset
        Dim jrec As ADODB.Recordset = New ADODB.Recordset
        Dim krec As ADODB.Recordset = New ADODB.Recordset
        Dim lrec As ADODB.Recordset = New ADODB.Recordset
        Dim mrec As ADODB.Recordset = New ADODB.Recordset
        Dim nrec As ADODB.Recordset = New ADODB.Recordset
        Dim orec As ADODB.Recordset = New ADODB.Recordset
        Dim prec As ADODB.Recordset = New ADODB.Recordset
        Dim qrec As ADODB.Recordset = New ADODB.Recordset
        Dim rrec As ADODB.Recordset = New ADODB.Recordset
        Dim srec As ADODB.Recordset = New ADODB.Recordset
        Dim vrec As ADODB.Recordset = New ADODB.Recordset
        Dim wrec As ADODB.Recordset = New ADODB.Recordset
        Dim xrec As ADODB.Recordset = New ADODB.Recordset
        Dim yrec As ADODB.Recordset = New ADODB.Recordset
        Dim zrec As ADODB.Recordset = New ADODB.Recordset
        Dim xrec1 As ADODB.Recordset = New ADODB.Recordset
        ' arr has upper bound 15, but only slots 1 to 12 get headings; slot 0 stays empty because
        ' the heading loop reads arr(cc + 1).
        Dim arr(15) As String
        Dim i As Integer
        Dim disordercode As Integer
        Dim disamt As Double = Nothing
        Dim ddistname As String = Nothing
        Dim cname As String
        ' The brackets let a keyword serve as a variable name. gettype is reset to 0 for each
        ' party and set to 1 by party codes 8, 9 and 10 and by the tax branch; while it is 1, the
        ' money, voucher and journal sums are left out of that party's amounts.
        Dim [gettype] As Integer
        Dim taxtype As Integer
        Dim getrate As Double = Nothing
        ' opbalance keeps the opening balance from ReturnBalance for column 4 and for the subtotal
        ' dramount. disamt starts from the same value but then changes with every debit and
        ' credit, so it cannot supply the opening figure.
        Dim opbalance As Double = Nothing
        Dim i9 As Double
        Dim fname As String
        Dim totalacc As String
        Dim gltotalvat As Double
        Dim grant_cramount As Double
        Dim grant_ptotal As Double
        Dim totaldrtotal As Double
        Dim dramount As Double = Nothing
        Dim cramount As Double = Nothing
        ' flexgrowtotal collects a party's period debits for column 5, and pro_sales collects its
        ' credits for column 6. Both start at 0 for each party.
        Dim flexgrowtotal As Double = Nothing
        Dim vatvalue As Double = Nothing
        Dim textmsg As String = Nothing
        Dim chksaleorder As Integer
        ' totalpartydr is the district's running closing total. Every amount added to or taken
        ' from disamt is applied to it as well, and parties the stype filter drops are taken back
        ' out, so it matches the sum of the listed closing balances.
        Dim totalpartydr As Double = Nothing
        Dim partycode As Integer
        Dim Process As Integer = Nothing
        Dim recordposition As Integer
        Dim rccount As Long
        Dim subhead As String
        Dim process_msg As String = Nothing
        ' dCode is compared late-bound under Option Strict Off; 0 shows the form while it fills,
        ' and any other value keeps it hidden.
        If dCode = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' The caption set here is also the first argument of WriteUserlog at the end of the run.
        myform.Text = "|| Account Special Party Summary (Special Report) ||"
        ' Only the style changes; the label keeps its current font name and size.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        ' Both dates show as day/month/two-digit year, and up to 200 characters of this text later
        ' go into the user log.
        myform.Label3.Text = "HQtr Trial Balance Report " & LTrim(RTrim(totalacc)) & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        ' Rows = 2 gives the fixed heading row 0 and one empty body row, row 1. No later step
        ' writes to row 1, because every write is preceded by advancing i past it.
        myform.MSHFlexGrid1.Rows = 2
        ' Twelve columns, 0 to 11, match the twelve headings in arr(1) to arr(12).
        myform.MSHFlexGrid1.set_Cols(12)
        myform.MSHFlexGrid1.fixedRows = 1
        totalpartydr = 0
        ' i first serves as the heading index into arr. It is reset to 1 before the district loop,
        ' where it becomes the grid row.
        i = 1
        arr(i) = "PCODE"
        i = i + 1
        arr(i) = "HQtr / PARTY"
        i = i + 1
        arr(i) = "ADDRESS"
        i = i + 1
        arr(i) = "CITY"
        i = i + 1
        arr(i) = "OP BALANCE"
        i = i + 1
        arr(i) = "DEBIT AMT"
        i = i + 1
        arr(i) = "CREDIT AMT"
        i = i + 1
        arr(i) = "CL BALANCE"
        i = i + 1
        arr(i) = "CONTACT PERSON"
        i = i + 1
        arr(i) = "PHONE"
        i = i + 1
        arr(i) = "TRANSPORT"
        i = i + 1
        arr(i) = "CREATION DT"
        ' Heading n + 1 in arr goes to column n of row 0, so arr(1) "PCODE" lands in column 0 and
        ' arr(12) "CREATION DT" in column 11.
        For cc = 0 To 11
            myform.MSHFlexGrid1.set_TextMatrix(0, cc, arr(cc + 1))
        Next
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
        ' Each column gets the same alignment value for its body cells and its fixed heading. The
        ' amount columns 4 to 7 use 7, and every text column uses 1.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(3, 1)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(4, 7)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(5, 7)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(6, 7)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(7, 7)
        myform.MSHFlexGrid1.set_ColAlignment(8, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(8, 1)
        myform.MSHFlexGrid1.set_ColAlignment(9, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(9, 1)
        myform.MSHFlexGrid1.set_ColAlignment(10, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(10, 1)
        myform.MSHFlexGrid1.set_ColAlignment(11, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(11, 1)
        brec = Nothing
        brec = New ADODB.Recordset
        ' The temp table supplies the district names in dstring, and ordering by dstring sets the
        ' order of the district blocks in the grid. The static cursor makes RecordCount and
        ' AbsolutePosition usable.
        brec.Open("select * from temp order by temp.dstring", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        ' With no rows, EOF is already true and the district loop is skipped. The grid then gets
        ' only the heading row, the empty row 1 and a GRAND TOTAL row of zeros.
        If brec.RecordCount > 0 Then
            brec.MoveFirst()
        End If
        ' From here Rows stays equal to i + 1, so row i is always the grid's last row. Every step
        ' below grows Rows and i together, and a blank row appears wherever i is advanced twice
        ' before a write.
        i = 1
        ' dramount, cramount, vatvalue and totalpartydr are the district subtotals; they are
        ' zeroed here and again after each TOTAL row. gltotalvat, grant_cramount, grant_ptotal and
        ' totaldrtotal are never zeroed and start from a local Double's default of 0.
        dramount = 0
        cramount = 0
        vatvalue = 0
        totalpartydr = 0
        While brec.EOF = False
            ' The first district opens the progress window. On later districts, if
            ' pmsProcessStatus returns True the method closes the progress window and the
            ' connection and leaves. The grid keeps the rows built so far, and the user log at
            ' the end is not reached.
            recordposition = brec.AbsolutePosition
            ' AbsolutePosition counts from 1, so the first district makes rccount 1.
            rccount = recordposition
            subhead = "HQtr Wise Trail Balance From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            If Val(rccount) = 1 Then
                ' Process keeps the handle that pmsProcessStatus and pmsCloseProcess receive
                ' later. The subheading repeats the report period.
                Process = pmsSetProcess("Please Wait !!! Preparing Report.....", subhead)
            Else
                If pmsProcessStatus(Process, "") Then
                    brec.Close()
                    pmsCloseProcess(Process)
                    cn.Close()
                    Exit Sub
                End If
            End If
            process_msg = "Gathering Information....."
            drec = Nothing
            drec = New ADODB.Recordset
            ' The district name comes from stored data, so it is passed as a parameter of up to
            ' 255 wide characters instead of being pasted into the SQL text.
            Dim districtcmd As New ADODB.Command
            districtcmd.ActiveConnection = cn
            districtcmd.CommandText = "select * from district where district.districtname=?"
            districtcmd.Parameters.Append(districtcmd.CreateParameter("districtname", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 255, brec.Fields("dstring").Value))
            ' With a Command as the source, the connection argument is left out, because the
            ' Command already carries cn as its ActiveConnection.
            drec.Open(districtcmd, , CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' A name with no district row is skipped, so it does not list the previous district again.
            If drec.RecordCount = 0 Then
                drec.Close()
                brec.MoveNext()
                Continue While
            End If
            ' districtno is the key that party.partydistrict refers to, and it selects this
            ' district's parties below. If several district rows share the name, only the number
            ' of the first one returned is used.
            disordercode = drec.Fields("districtno").Value
            srec = Nothing
            srec = New ADODB.Recordset
            ' Str puts a leading space before a non-negative number, which LTrim removes, so
            ' district 12 becomes "partydistrict =12". Parties come out by name, with pcode
            ' breaking ties between equal names.
            srec.Open("select party.* from party where partydistrict =" & LTrim(RTrim(Str(disordercode))) & "  order by pname,pcode", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' The yellow HQtr heading is written only when the district has parties. The TOTAL row
            ' after the party loop is written in either case, so an empty district still shows a
            ' TOTAL row of zeros.
            If srec.RecordCount > 0 Then
                srec.MoveFirst()
                ' At the first district, i = 1 and Rows = 2, so this makes Rows 3 and i 2. The
                ' heading goes to row 2, and the step below moves on so the first party lands on
                ' row 3.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                i = i + 1
                myform.MSHFlexGrid1.row = i
                myform.MSHFlexGrid1.col = 1
                ' cellbackcolor colours the cell at the current row and col, so both are set
                ' first; only column 1 of the heading row turns yellow.
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(i, 1, "HQtr : " + brec.Fields("dstring").Value)
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                i = i + 1
            End If
            While srec.EOF = False
                ' The per-party amounts start from zero here, because the Select Case and the sums
                ' below only add to them.
                pro_sales = 0
                flexgrowtotal = 0
                disamt = 0
                [gettype] = 0
                partycode = srec.Fields("pcode").Value
                yrec = Nothing
                yrec = New ADODB.Recordset
                ' The party row is read again by pcode. Its pname goes into cname, and its
                ' partydistrict feeds the district lookup that follows.
                yrec.Open("select * from party where party.pcode=" & partycode, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                ddistname = " "
                If yrec.RecordCount > 0 Then
                    drec = Nothing
                    drec = New ADODB.Recordset
                    ' drec is reused for this lookup and is closed and cleared right after, so the
                    ' next district's lookup starts from a fresh object.
                    drec.Open("select * from district where district.districtno=" & yrec.Fields("partydistrict").Value, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                    If drec.RecordCount > 0 Then
                        ddistname = drec.Fields("districtname").Value
                    Else
                        ddistname = " "
                    End If
                    If IsNothing(drec) = False Then
                        If drec.State = 1 Then
                            drec.Close()
                        End If
                        drec = Nothing
                    End If
                    ' ReturnBalance gives the balance as at cdt1, taken as the opening balance.
                    ' disamt and the district total totalpartydr both start from it, and the
                    ' period movements below are added to or taken from disamt.
                    disamt = ReturnBalance(partycode, CDate(cdt1), constring)
                    totalpartydr = totalpartydr + disamt
                    opbalance = disamt
                    cname = yrec.Fields("pname").Value
                Else
                    ' A missing party row pauses the run with a message box until the user closes
                    ' it. The loop then still runs the transaction sums for this pcode, with
                    ' disamt starting from 0.
                    MsgBox("Party Not Found...")
                End If
                If IsNothing(yrec) = False Then
                    If yrec.State = 1 Then
                        yrec.Close()
                    End If
                    yrec = Nothing
                End If
                ' A few fixed party codes get ledger-wide totals that are not filtered by pcode.
                ' Amounts that raise disamt go to the debit column, and amounts that lower it go
                ' to the credit column; any other code skips this block.
                Select Case partycode
                    ' Party 2 takes all purchases and all posted transfers-in of the period as
                    ' debits. Example: a purchase total of 1,000 and a transfer-in total of 250
                    ' give a debit of 1,250 and raise disamt by 1,250.
                    Case 2
                        mrec = Nothing
                        mrec = New ADODB.Recordset
                        ' Each date literal is written month first whatever the culture, as
                        ' #MM/dd/yyyy#. Every query below builds its range the same way.
                        mrec.Open("select sum(purchase.invamt) as puractot from purchase where sdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                        ' SUM over no matching rows yields NULL, so the amount is added only when
                        ' a value came back; otherwise the party's totals stay as they were.
                        If Not IsDBNull(mrec.Fields("puractot").Value) Then
                            flexgrowtotal = flexgrowtotal + mrec.Fields("puractot").Value
                            disamt = disamt + mrec.Fields("puractot").Value
                            totalpartydr = totalpartydr + mrec.Fields("puractot").Value
                        End If
                        If IsNothing(mrec) = False Then
                            If mrec.State = 1 Then
                                mrec.Close()
                            End If
                            mrec = Nothing
                        End If
                        prec = Nothing
                        prec = New ADODB.Recordset
                        prec.Open("select sum(transferin.invamt) as puractot from transferin where sdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and postinginaccount = true ", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                        If Not IsDBNull(prec.Fields("puractot").Value) Then
                            flexgrowtotal = flexgrowtotal + prec.Fields("puractot").Value
                            disamt = disamt + prec.Fields("puractot").Value
                            totalpartydr = totalpartydr + prec.Fields("puractot").Value
                        End If
                        If IsNothing(prec) = False Then
                            If prec.State = 1 Then
                                prec.Close()
                            End If
                            prec = Nothing
                        End If
                    ' Party 7 takes every posted credit row of the period, amount less
                    ' lessdiscount, as a debit.
                    Case 7
                        nrec = Nothing
                        nrec = New ADODB.Recordset
                        nrec.Open("select sum(credit.amount - credit.lessdiscount) as puractot from credit where creditdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and postinginaccount = true", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                        If Not IsDBNull(nrec.Fields("puractot").Value) Then
                            flexgrowtotal = flexgrowtotal + nrec.Fields("puractot").Value
                            disamt = disamt + nrec.Fields("puractot").Value
                            totalpartydr = totalpartydr + nrec.Fields("puractot").Value
                        End If
                        If IsNothing(nrec) = False Then
                            If nrec.State = 1 Then
                                nrec.Close()
                            End If
                            nrec = Nothing
                        End If
                    ' Party 3 takes net sales from sale and wholesale (total less
                    ' prodwisediscount) and posted transfers-out as credits, so each one lowers
                    ' disamt. Example: 900 of sales and 100 of wholesale give credits of 1,000 and
                    ' lower disamt by 1,000.
                    Case 3
                        frec = Nothing
                        frec = New ADODB.Recordset
                        frec.Open("select sum(sale.total - sale.prodwisediscount) as saleactot from sale where invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                        If Not IsDBNull(frec.Fields("saleactot").Value) Then
                            pro_sales = pro_sales + frec.Fields("saleactot").Value
                            disamt = disamt - frec.Fields("saleactot").Value
                            totalpartydr = totalpartydr - frec.Fields("saleactot").Value
                        End If
                        If IsNothing(frec) = False Then
                            If frec.State = 1 Then
                                frec.Close()
                            End If
                            frec = Nothing
                        End If
                        erec = Nothing
                        erec = New ADODB.Recordset

                        erec.Open("select sum(wholesale.total - wholesale.prodwisediscount) as saleactot from wholesale" & " where invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                        If Not IsDBNull(erec.Fields("saleactot").Value) Then
                            pro_sales = pro_sales + erec.Fields("saleactot").Value
                            disamt = disamt - erec.Fields("saleactot").Value
                            totalpartydr = totalpartydr - erec.Fields("saleactot").Value
                        End If
                        If IsNothing(erec) = False Then
                            If erec.State = 1 Then
                                erec.Close()
                            End If
                            erec = Nothing
                        End If
                        lrec = Nothing
                        lrec = New ADODB.Recordset
                        lrec.Open("select sum(transferout.total - transferout.prodwisediscount) as saleactot from transferout where invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and postinginaccount = true ", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                        If Not IsDBNull(lrec.Fields("saleactot").Value) Then
                            pro_sales = pro_sales + lrec.Fields("saleactot").Value
                            disamt = disamt - lrec.Fields("saleactot").Value
                            totalpartydr = totalpartydr - lrec.Fields("saleactot").Value
                        End If
                        If IsNothing(lrec) = False Then
                            If lrec.State = 1 Then
                                lrec.Close()
                            End If
                            lrec = Nothing
                        End If
                    ' Party 6 takes the gross of every posted debit row of the period as a credit.
                    Case 6
                        orec = Nothing
                        orec = New ADODB.Recordset
                        orec.Open("select sum(debit.gross) as saleactot from debit where creditdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and postinginaccount = true", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                        If Not IsDBNull(orec.Fields("saleactot").Value) Then
                            pro_sales = pro_sales + orec.Fields("saleactot").Value
                            disamt = disamt - orec.Fields("saleactot").Value
                            totalpartydr = totalpartydr - orec.Fields("saleactot").Value
                        End If
                        If IsNothing(orec) = False Then
                            If orec.State = 1 Then
                                orec.Close()
                            End If
                            orec = Nothing
                        End If
                    Case 4
                        i9 = 0
                        ' i9 is a Double, so each stock value keeps its fractions. The value from
                        ' the first call goes to debits. The second is
                        ' negated before it is added to credits, so a second value of 300 lowers
                        ' the credit column by 300 and raises the balance by 300.
                        i9 = ReturnOpeningStockValueTotal(constring, cdt1, cdt2, 2)
                        flexgrowtotal = flexgrowtotal + i9
                        disamt = disamt + i9
                        totalpartydr = totalpartydr + i9
                        i9 = 0
                        i9 = ReturnOpeningStockValueTotal(constring, cdt1, cdt2, 3)
                        pro_sales = pro_sales + (i9 * -1)
                        disamt = disamt - (i9 * -1)
                        totalpartydr = totalpartydr - (i9 * -1)

                    ' Party 8 gets its two amounts from ReturnRound, with 1 and then 2 as the last
                    ' argument. It sets gettype so that the money, voucher and journal sums are
                    ' skipped for it.
                    Case 8
                        [gettype] = 1
                        tdate = cdt1
                        trdate = cdt2
                        getrate = 0
                        i9 = ReturnRound(constring, partycode, tdate, trdate, 1)
                        ' Format returns text rounded to two decimals, and Option Strict Off
                        ' converts it back to a number when it is added, so each amount is rounded
                        ' before use. Example: 12.346 becomes "12.35" and adds 12.35.
                        getrate = getrate + Format(i9, "##########0.00")
                        flexgrowtotal = flexgrowtotal + Format(getrate, "#########0.00")
                        disamt = disamt + Format(getrate, "##########0.00")
                        totalpartydr = totalpartydr + Format(getrate, "##########0.00")
                        getrate = 0
                        i9 = ReturnRound(constring, partycode, tdate, trdate, 2)
                        getrate = getrate + Format(i9, "##########0.00")
                        ' The second amount is negated before it goes to credits, so it lowers
                        ' pro_sales and raises disamt. Example: a second value of 40 makes
                        ' pro_sales 40 lower and disamt 40 higher.
                        pro_sales = pro_sales + Format(getrate * -1, "#########0.00")
                        disamt = disamt - Format(getrate * -1, "##########0.00")
                        totalpartydr = totalpartydr - Format(getrate * -1, "#########0.00")
                    ' Party 9 follows the same two-call pattern with ReturnDiscount, including the
                    ' rounding through Format.
                    Case 9
                        [gettype] = 1
                        tdate = cdt1
                        trdate = cdt2
                        getrate = 0
                        i9 = ReturnDiscount(constring, partycode, tdate, trdate, 1)
                        getrate = getrate + Format(i9, "##########0.00")
                        flexgrowtotal = flexgrowtotal + Format(getrate, "#########0.00")
                        disamt = disamt + Format(getrate, "##########0.00")
                        totalpartydr = totalpartydr + Format(getrate, "##########0.00")
                        getrate = 0
                        i9 = ReturnDiscount(constring, partycode, tdate, trdate, 2)
                        getrate = getrate + Format(i9, "##########0.00")
                        pro_sales = pro_sales + Format(getrate * -1, "#########0.00")
                        disamt = disamt - Format(getrate * -1, "##########0.00")
                        totalpartydr = totalpartydr - Format(getrate * -1, "#########0.00")
                    ' Party 10 follows the same pattern with ReturnFreight but adds the values
                    ' unrounded.
                    Case (10)
                        [gettype] = 1
                        tdate = cdt1
                        trdate = cdt2
                        getrate = 0
                        i9 = ReturnFreight(constring, partycode, tdate, trdate, 1)
                        getrate = getrate + i9
                        flexgrowtotal = flexgrowtotal + getrate
                        disamt = disamt + getrate
                        totalpartydr = totalpartydr + getrate
                        getrate = 0
                        i9 = ReturnFreight(constring, partycode, tdate, trdate, 2)
                        getrate = getrate + i9
                        pro_sales = pro_sales + (getrate * -1)
                        disamt = disamt - (getrate * -1)
                        totalpartydr = totalpartydr - (getrate * -1)
                End Select
                ' The same two-call pattern with ReturnTax runs only when taxtype equals 20. It
                ' applies to whichever party is current, not to one party code.
                If taxtype = 20 Then
                    [gettype] = 1
                    tdate = cdt1
                    trdate = cdt2
                    getrate = 0
                    i9 = ReturnTax(constring, partycode, tdate, trdate, 1)
                    getrate = getrate + Format(i9, "##########0.00")
                    flexgrowtotal = flexgrowtotal + Format(getrate, "#########0.00")
                    disamt = disamt + Format(getrate, "##########0.00")
                    totalpartydr = totalpartydr + Format(getrate, "##########0.00")
                    getrate = 0
                    i9 = ReturnTax(constring, partycode, tdate, trdate, 2)
                    getrate = getrate + Format(i9, "##########0.00")
                    pro_sales = pro_sales + Format(getrate * -1, "#########0.00")
                    disamt = disamt - Format(getrate * -1, "##########0.00")
                    totalpartydr = totalpartydr - Format(getrate * -1, "#########0.00")
                End If
                ' All eleven per-party sums are opened before any is read. Each filters on pcode
                ' and the same inclusive date range, and transferout, transferin, credit and debit
                ' rows count only when postinginaccount is true.
                arec = Nothing
                arec = New ADODB.Recordset
                ' Gross sales, wholesale and posted transfers-out, the dramount of moneydetail,
                ' voucherdetail and journaldetail, and debit.gross go to the debit side. Purchases
                ' and transfers-in (invamt), the three detail tables' cramount and credit.gross go
                ' to the credit side.
                arec.Open("select sum(sale.gross) as saletot from sale where invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and pcode = " & LTrim(Str(partycode)), cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                crec = Nothing
                crec = New ADODB.Recordset
                crec.Open("select sum(wholesale.gross) as saletot from wholesale where invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and pcode = " & LTrim(Str(partycode)), cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                irec = Nothing
                irec = New ADODB.Recordset
                irec.Open("select sum(transferout.gross) as saletot from transferout where invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and postinginaccount = true and pcode = " & LTrim(Str(partycode)), cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                krec = Nothing
                krec = New ADODB.Recordset
                krec.Open("select sum(moneydetail.cramount) as mtotfrom from moneydetail where mdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and pcode = " & LTrim(Str(partycode)), cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                grec = Nothing
                grec = New ADODB.Recordset
                grec.Open("select sum(moneydetail.dramount) as mtotto from moneydetail where mdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and pcode = " & LTrim(Str(partycode)), cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                mrec = Nothing
                mrec = New ADODB.Recordset
                mrec.Open("select sum(voucherdetail.cramount) as mtotfrom from voucherdetail where mdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and pcode = " & LTrim(Str(partycode)), cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                jrec = Nothing
                jrec = New ADODB.Recordset
                jrec.Open("select sum(voucherdetail.dramount) as mtotto from voucherdetail where mdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and pcode = " & LTrim(Str(partycode)), cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                xrec = Nothing
                xrec = New ADODB.Recordset
                xrec.Open("select sum(journaldetail.cramount) as mtotfrom from journaldetail where mdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and pcode = " & LTrim(Str(partycode)), cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                wrec = Nothing
                wrec = New ADODB.Recordset
                wrec.Open("select sum(journaldetail.dramount) as mtotto from journaldetail where mdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and pcode = " & LTrim(Str(partycode)), cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                vrec = Nothing
                vrec = New ADODB.Recordset
                vrec.Open("select sum(purchase.invamt) as purtot from purchase where sdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and pcode = " & LTrim(Str(partycode)), cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                hrec = Nothing
                hrec = New ADODB.Recordset
                hrec.Open("select sum(transferin.invamt) as purtot from transferin where sdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and postinginaccount = true and pcode = " & LTrim(Str(partycode)), cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                zrec = Nothing
                zrec = New ADODB.Recordset
                zrec.Open("select sum(credit.gross) as credittot from credit where creditdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and pcode = " & LTrim(Str(partycode)) & " and postinginaccount = true", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                xrec1 = Nothing
                xrec1 = New ADODB.Recordset
                xrec1.Open("select sum(debit.gross) as credittot from debit where creditdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "# and postinginaccount = true and pcode = " & LTrim(Str(partycode)), cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                ' For gettype 0 the detail-table sums count. Their dramount totals raise disamt
                ' and their cramount totals lower it. Example: opening 500, dramount 300 and
                ' cramount 200 give debit 300, credit 200 and disamt 600.
                If [gettype] = 0 Then
                    If Not IsDBNull(grec.Fields("mtotto").Value) Then
                        flexgrowtotal = flexgrowtotal + grec.Fields("mtotto").Value
                        disamt = disamt + grec.Fields("mtotto").Value
                        totalpartydr = totalpartydr + grec.Fields("mtotto").Value
                    End If
                    If Not IsDBNull(krec.Fields("mtotfrom").Value) Then
                        pro_sales = pro_sales + krec.Fields("mtotfrom").Value
                        disamt = disamt - krec.Fields("mtotfrom").Value
                        totalpartydr = totalpartydr - krec.Fields("mtotfrom").Value
                    End If
                    If Not IsDBNull(jrec.Fields("mtotto").Value) Then
                        flexgrowtotal = flexgrowtotal + jrec.Fields("mtotto").Value
                        disamt = disamt + jrec.Fields("mtotto").Value
                        totalpartydr = totalpartydr + jrec.Fields("mtotto").Value
                    End If
                    If Not IsDBNull(mrec.Fields("mtotfrom").Value) Then
                        pro_sales = pro_sales + mrec.Fields("mtotfrom").Value
                        disamt = disamt - mrec.Fields("mtotfrom").Value
                        totalpartydr = totalpartydr - mrec.Fields("mtotfrom").Value
                    End If
                    If Not IsDBNull(wrec.Fields("mtotto").Value) Then
                        flexgrowtotal = flexgrowtotal + wrec.Fields("mtotto").Value
                        disamt = disamt + wrec.Fields("mtotto").Value
                        totalpartydr = totalpartydr + wrec.Fields("mtotto").Value
                    End If
                    If Not IsDBNull(xrec.Fields("mtotfrom").Value) Then
                        pro_sales = pro_sales + xrec.Fields("mtotfrom").Value
                        disamt = disamt - xrec.Fields("mtotfrom").Value
                        totalpartydr = totalpartydr - xrec.Fields("mtotfrom").Value
                    End If
                End If
                ' The remaining sums count for every party, whatever gettype holds.
                If Not IsDBNull(arec.Fields("saletot").Value) Then
                    flexgrowtotal = flexgrowtotal + arec.Fields("saletot").Value
                    disamt = disamt + arec.Fields("saletot").Value
                    totalpartydr = totalpartydr + arec.Fields("saletot").Value
                End If
                If Not IsDBNull(crec.Fields("saletot").Value) Then
                    flexgrowtotal = flexgrowtotal + crec.Fields("saletot").Value
                    disamt = disamt + crec.Fields("saletot").Value
                    totalpartydr = totalpartydr + crec.Fields("saletot").Value
                End If
                If Not IsDBNull(irec.Fields("saletot").Value) Then
                    flexgrowtotal = flexgrowtotal + irec.Fields("saletot").Value
                    disamt = disamt + irec.Fields("saletot").Value
                    totalpartydr = totalpartydr + irec.Fields("saletot").Value
                End If
                ' Purchases and transfers-in for this party are credits: they add to pro_sales and
                ' lower disamt.
                If Not IsDBNull(vrec.Fields("purtot").Value) Then
                    pro_sales = pro_sales + vrec.Fields("purtot").Value
                    disamt = disamt - vrec.Fields("purtot").Value
                    totalpartydr = totalpartydr - vrec.Fields("purtot").Value
                End If
                If Not IsDBNull(hrec.Fields("purtot").Value) Then
                    pro_sales = pro_sales + hrec.Fields("purtot").Value
                    disamt = disamt - hrec.Fields("purtot").Value
                    totalpartydr = totalpartydr - hrec.Fields("purtot").Value
                End If
                If Not IsDBNull(zrec.Fields("credittot").Value) Then
                    pro_sales = pro_sales + zrec.Fields("credittot").Value
                    disamt = disamt - zrec.Fields("credittot").Value
                    totalpartydr = totalpartydr - zrec.Fields("credittot").Value
                End If
                ' A posted debit row for this party counts the opposite way from a credit row: its
                ' gross is a debit and raises disamt.
                If Not IsDBNull(xrec1.Fields("credittot").Value) Then
                    flexgrowtotal = flexgrowtotal + xrec1.Fields("credittot").Value
                    disamt = disamt + xrec1.Fields("credittot").Value
                    totalpartydr = totalpartydr + xrec1.Fields("credittot").Value
                End If
                ' Each per-party recordset is closed only if its State is open (1) and is then
                ' cleared, so one whose Open failed is simply dropped.
                If IsNothing(arec) = False Then
                    If arec.State = 1 Then
                        arec.Close()
                    End If
                    arec = Nothing
                End If
                If IsNothing(mrec) = False Then
                    If mrec.State = 1 Then
                        mrec.Close()
                    End If
                    mrec = Nothing
                End If
                If IsNothing(irec) = False Then
                    If irec.State = 1 Then
                        irec.Close()
                    End If
                    irec = Nothing
                End If
                If IsNothing(krec) = False Then
                    If krec.State = 1 Then
                        krec.Close()
                    End If
                    krec = Nothing
                End If
                If IsNothing(hrec) = False Then
                    If hrec.State = 1 Then
                        hrec.Close()
                    End If
                    hrec = Nothing
                End If
                If IsNothing(vrec) = False Then
                    If vrec.State = 1 Then
                        vrec.Close()
                    End If
                    vrec = Nothing
                End If
                If IsNothing(xrec1) = False Then
                    If xrec1.State = 1 Then
                        xrec1.Close()
                    End If
                    xrec1 = Nothing
                End If
                If IsNothing(zrec) = False Then
                    If zrec.State = 1 Then
                        zrec.Close()
                    End If
                    zrec = Nothing
                End If
                If IsNothing(jrec) = False Then
                    If jrec.State = 1 Then
                        jrec.Close()
                    End If
                    jrec = Nothing
                End If
                If IsNothing(grec) = False Then
                    If grec.State = 1 Then
                        grec.Close()
                    End If
                    grec = Nothing
                End If
                If IsNothing(xrec) = False Then
                    If xrec.State = 1 Then
                        xrec.Close()
                    End If
                    xrec = Nothing
                End If
                If IsNothing(crec) = False Then
                    If crec.State = 1 Then
                        crec.Close()
                    End If
                    crec = Nothing
                End If
                If IsNothing(wrec) = False Then
                    If wrec.State = 1 Then
                        wrec.Close()
                    End If
                    wrec = Nothing
                End If
                ' Only rows actually written add to the district subtotals dramount, cramount,
                ' vatvalue and totalpartydr, and only they advance i and Rows. stype 0 (All) writes every party, 1
                ' (Only Dr) a debit balance and 2 (Only Cr) a credit balance.
                If stype = 0 Or (stype = 1 And disamt > 0) Then
                    ' Str leaves a leading space before a non-negative pcode, which the trims
                    ' remove.
                    myform.MSHFlexGrid1.set_TextMatrix(i, 0, LTrim(RTrim(Str(srec.Fields("pcode").Value))))
                    myform.MSHFlexGrid1.set_TextMatrix(i, 1, LTrim(RTrim(srec.Fields("pname").Value)))
                    textmsg = ""
                    ' ToString turns a database NULL into an empty string for the length test, so
                    ' a NULL or blank address1 or address2 is left out. When both are present they
                    ' are joined with one space.
                    If Len(LTrim(RTrim(srec.Fields("address1").Value.ToString))) > 0 Then
                        textmsg = srec.Fields("address1").Value
                    End If
                    If Len(LTrim(RTrim(srec.Fields("address2").Value.ToString))) > 0 Then
                        textmsg = textmsg + " " + srec.Fields("address2").Value
                    End If
                    myform.MSHFlexGrid1.set_TextMatrix(i, 2, textmsg)
                    myform.MSHFlexGrid1.set_TextMatrix(i, 3, LTrim(RTrim(srec.Fields("city").Value.ToString)))
                    ' Only a positive opening balance is marked Dr.; zero and negative balances
                    ' are marked Cr. with the sign removed. Str, unlike Format, keeps no fixed
                    ' decimals and puts a leading space before the number, so -75 shows as " 75
                    ' Cr." and 1234.5 shows as " 1234.5 Dr.".
                    If opbalance > 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(i, 4, Str(opbalance) & " Dr.")
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(i, 4, Str(opbalance * -1) & " Cr.")
                    End If
                    ' The district subtotals take signed values. An opening balance of -75 lowers
                    ' dramount by 75 even though its cell shows " 75 Cr.".
                    dramount = dramount + opbalance
                    myform.MSHFlexGrid1.set_TextMatrix(i, 5, Format(flexgrowtotal, "########0.00"))
                    cramount = cramount + flexgrowtotal
                    myform.MSHFlexGrid1.set_TextMatrix(i, 6, Format(pro_sales, "########0.00"))
                    vatvalue = vatvalue + pro_sales
                    ' The closing balance uses Format with two decimals, and a zero balance shows
                    ' as "0.00 Cr.".
                    If disamt > 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(i, 7, Format(disamt, "########0.00") & " Dr.")
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(i, 7, Format(disamt * -1, "########0.00") & " Cr.")
                    End If
                    myform.MSHFlexGrid1.set_TextMatrix(i, 8, srec.Fields("contactperson").Value)
                    ' Each non-empty phone except phone3 is followed by a comma. Example: phone1
                    ' "111", an empty phone2 and phone3 "333" give "111,333".
                    myform.MSHFlexGrid1.set_TextMatrix(i, 9, IIf(IsDBNull(srec.Fields("phone1").Value.ToString) Or srec.Fields("phone1").Value.ToString = "", "", srec.Fields("phone1").Value.ToString & ",") & IIf(IsDBNull(srec.Fields("phone2").Value.ToString) Or srec.Fields("phone2").Value.ToString = "", "", srec.Fields("phone2").Value.ToString & ",") & IIf(IsDBNull(srec.Fields("phone3").Value.ToString) Or srec.Fields("phone3").Value.ToString = "", "", srec.Fields("phone3").Value.ToString))
                    myform.MSHFlexGrid1.set_TextMatrix(i, 10, srec.Fields("transport").Value)
                    If Not IsDBNull(srec.Fields("cdate").Value) Then
                        ' The creation date shows as abbreviated month and two-digit year; a NULL
                        ' date leaves the cell empty.
                        myform.MSHFlexGrid1.set_TextMatrix(i, 11, Format(srec.Fields("cdate").Value, "MMM/yy"))
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(i, 11, "")
                    End If
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    i = i + 1
                ElseIf stype = 2 Then
                    If disamt < 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(i, 0, LTrim(RTrim(Str(srec.Fields("pcode").Value))))
                        myform.MSHFlexGrid1.set_TextMatrix(i, 1, LTrim(RTrim(srec.Fields("pname").Value)))
                        textmsg = ""
                        If Len(LTrim(RTrim(srec.Fields("address1").Value.ToString))) > 0 Then
                            textmsg = srec.Fields("address1").Value
                        End If
                        If Len(LTrim(RTrim(srec.Fields("address2").Value.ToString))) > 0 Then
                            textmsg = textmsg + " " + srec.Fields("address2").Value
                        End If
                        myform.MSHFlexGrid1.set_TextMatrix(i, 2, textmsg)
                        myform.MSHFlexGrid1.set_TextMatrix(i, 3, LTrim(RTrim(srec.Fields("city").Value.ToString)))
                        If opbalance > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(i, 4, Str(opbalance) & " Dr.")
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(i, 4, Str(opbalance * -1) & " Cr.")
                        End If
                        dramount = dramount + opbalance
                        myform.MSHFlexGrid1.set_TextMatrix(i, 5, Format(flexgrowtotal, "########0.00"))
                        cramount = cramount + flexgrowtotal
                        myform.MSHFlexGrid1.set_TextMatrix(i, 6, Format(pro_sales, "########0.00"))
                        vatvalue = vatvalue + pro_sales
                        If disamt > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(i, 7, Format(disamt, "########0.00") & " Dr.")
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(i, 7, Format(disamt * -1, "########0.00") & " Cr.")
                        End If
                        myform.MSHFlexGrid1.set_TextMatrix(i, 8, srec.Fields("contactperson").Value)
                        myform.MSHFlexGrid1.set_TextMatrix(i, 9, IIf(IsDBNull(srec.Fields("phone1").Value.ToString) Or srec.Fields("phone1").Value.ToString = "", "", srec.Fields("phone1").Value.ToString & ",") & IIf(IsDBNull(srec.Fields("phone2").Value.ToString) Or srec.Fields("phone2").Value.ToString = "", "", srec.Fields("phone2").Value.ToString & ",") & IIf(IsDBNull(srec.Fields("phone3").Value.ToString) Or srec.Fields("phone3").Value.ToString = "", "", srec.Fields("phone3").Value.ToString))
                        myform.MSHFlexGrid1.set_TextMatrix(i, 10, srec.Fields("transport").Value)
                        If Not IsDBNull(srec.Fields("cdate").Value) Then
                            myform.MSHFlexGrid1.set_TextMatrix(i, 11, Format(srec.Fields("cdate").Value, "MMM/yy"))
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(i, 11, "")
                        End If
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        i = i + 1
                    Else
                        ' A party with a zero or debit balance is left out of Only Cr, so its
                        ' closing balance is taken back out of the district total. Example: a
                        ' party closing at 150 Dr. had raised totalpartydr by 150, and this lowers
                        ' it by 150.
                        totalpartydr = totalpartydr - disamt
                    End If
                Else
                    ' A party left out of Only Dr leaves the closing totals too.
                    totalpartydr = totalpartydr - disamt
                End If

                lastcdate = cdt1
                chksaleorder = 0
                srec.MoveNext()
            End While
            ' srec is closed after the last party of this district, so the next district reopens
            ' it fresh.
            If Not IsNothing(srec) Then
                If srec.State = 1 Then
                    srec.Close()
                End If
                srec = Nothing
            End If
            ' The district's TOTAL row comes two rows below the last party, with one blank row
            ' between, because i already pointed at the empty row after that party.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            i = i + 1
            ' gltotalvat adds up the district opening-balance subtotals for column 4 of the grand
            ' total. grant_cramount, grant_ptotal and totaldrtotal collect columns 5, 6 and 7 the
            ' same way.
            gltotalvat = gltotalvat + dramount
            myform.MSHFlexGrid1.row = i
            myform.MSHFlexGrid1.col = 1
            ' cellfontbold, like cellbackcolor, acts only on the current row and col, so row and
            ' col are set again before each bold cell.
            myform.MSHFlexGrid1.cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(i, 1, "TOTAL : ")
            ' A positive subtotal is marked Dr.; zero or negative is marked Cr. with the sign
            ' removed, the same rule the party rows use.
            If dramount > 0 Then
                myform.MSHFlexGrid1.row = i
                myform.MSHFlexGrid1.col = 4
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(i, 4, Format(dramount, "########0.00") & " Dr.")
            Else
                myform.MSHFlexGrid1.row = i
                myform.MSHFlexGrid1.col = 4
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(i, 4, Format(dramount * -1, "########0.00") & " Cr.")
            End If
            myform.MSHFlexGrid1.row = i
            myform.MSHFlexGrid1.col = 5
            myform.MSHFlexGrid1.cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(i, 5, Format(cramount, "########0.00"))
            grant_cramount = grant_cramount + cramount
            myform.MSHFlexGrid1.row = i
            myform.MSHFlexGrid1.col = 6
            myform.MSHFlexGrid1.cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(i, 6, Format(vatvalue, "########0.00"))
            grant_ptotal = grant_ptotal + vatvalue
            totaldrtotal = totaldrtotal + totalpartydr
            If totalpartydr > 0 Then
                myform.MSHFlexGrid1.row = i
                myform.MSHFlexGrid1.col = 7
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(i, 7, Format(totalpartydr, "########0.00") & " Dr.")
            Else
                myform.MSHFlexGrid1.row = i
                myform.MSHFlexGrid1.col = 7
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(i, 7, Format(totalpartydr * -1, "########0.00") & " Cr.")
            End If
            ' The subtotals reset so that the next district starts from zero; the grand totals
            ' have already taken this district's values above.
            dramount = 0
            cramount = 0
            vatvalue = 0
            totalpartydr = 0
            ' This leaves an empty last row. The next district's heading step advances again, so
            ' one blank row separates this TOTAL from the next heading.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            i = i + 1
            brec.MoveNext()
        End While

        ' drec is still open here when the last district listed no parties, because only the party
        ' loop reopens and closes it.
        If IsNothing(drec) = False Then
            If drec.State = 1 Then
                drec.Close()
            End If
            drec = Nothing
        End If
        If IsNothing(brec) = False Then
            If brec.State = 1 Then
                brec.Close()
            End If
            brec = Nothing
        End If
        ' The grand total goes on a fresh row below the blank row left after the last TOTAL, and
        ' its label and amount cells turn yellow.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        i = i + 1
        myform.MSHFlexGrid1.row = i
        myform.MSHFlexGrid1.col = 1
        myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(i, 1, "GRAND TOTAL : ")
        ' Column 4 shows the sum of the district opening subtotals, marked Dr. when positive and
        ' Cr. otherwise.
        If gltotalvat > 0 Then
            myform.MSHFlexGrid1.row = i
            myform.MSHFlexGrid1.col = 4
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(i, 4, Format(gltotalvat, "########0.00") & " Dr.")
        Else
            myform.MSHFlexGrid1.row = i
            myform.MSHFlexGrid1.col = 4
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(i, 4, Format(gltotalvat * -1, "########0.00") & " Cr.")
        End If
        myform.MSHFlexGrid1.row = i
        myform.MSHFlexGrid1.col = 5
        myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(i, 5, Format(grant_cramount, "########0.00"))
        myform.MSHFlexGrid1.row = i
        myform.MSHFlexGrid1.col = 6
        myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(i, 6, Format(grant_ptotal, "########0.00"))
        ' Column 7 shows totaldrtotal, the sum of the districts' closing totals, with the same
        ' Dr./Cr. rule.
        If Not IsDBNull(totaldrtotal) And Not IsNothing(totaldrtotal) Then
            If totaldrtotal > 0 Then
                myform.MSHFlexGrid1.row = i
                myform.MSHFlexGrid1.col = 7
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(i, 7, Format(totaldrtotal, "########0.00") & " Dr.")
            Else
                myform.MSHFlexGrid1.row = i
                myform.MSHFlexGrid1.col = 7
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(i, 7, Format(totaldrtotal * -1, "########0.00") & " Cr.")
            End If
        End If
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        i = i + 1
        ' Only a run that finishes the district loop reaches this log call. It records the caption
        ' and at most the first 200 characters of the report title.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        ' The progress window closes first, then the connection, both after the log entry is
        ' written.
        pmsCloseProcess(Process)
        cn.Close()
        ' Every recordset reference is dropped, and GC.Collect asks the runtime for an immediate
        ' collection before the method returns.
        crec = Nothing
        brec = Nothing
        arec = Nothing
        irec = Nothing
        jrec = Nothing
        krec = Nothing
        lrec = Nothing
        mrec = Nothing
        nrec = Nothing
        orec = Nothing
        prec = Nothing
        qrec = Nothing
        rrec = Nothing
        srec = Nothing
        vrec = Nothing
        wrec = Nothing
        xrec = Nothing
        xrec1 = Nothing
        yrec = Nothing
        zrec = Nothing
        frec = Nothing
        erec = Nothing
        drec = Nothing
        grec = Nothing
        hrec = Nothing
        GC.Collect()
    End Sub
End Class
