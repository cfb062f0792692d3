' Fills the form's MSHFlexGrid with a register of replacement-in and replacement-out bill lines
' for a date range and a list of party codes, then titles the form, logs the run and shows it.
' AS_ReplaceInOutBillCopyRegister_150911 builds a query with #-delimited date literals and a party
' filter made of ? placeholders. PartyCodeValues parses the codes and AppendPartyParams binds
' them, once per query half, in placeholder order. The sorted rows are then walked as a
' control-break report: party headings when grouped, a heading per in/out section, each bill
' number shown once, italic subtotal rows and a yellow grand total. Three sets of running totals
' (per party, per section, whole report) are updated together on every detail row and reset at
' their own breaks.
Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Math
Imports Microsoft.VisualBasic.Compatibility

Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' Reads myform.MSHFlexGrid1 and myform.Label3 and sets myform.Text, so myform must expose
    ''' those members. cdt1 and cdt2 bound both the date filter and the heading. rptFrom picks the
    ''' source: 1 is in, 2 is out, and any other value gives both. grp switches on party grouping.
    ''' </summary>
    Public Sub AS_ReplaceInOutBillCopyRegister_150911(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal PartyCode As String, ByVal rptFrom As Integer, ByVal grp As Boolean, ByVal LoginOperator As String)
        ' Any runtime error makes execution continue at the next statement instead of reaching the
        ' caller, so later steps cannot assume that earlier ones succeeded.
        On Error Resume Next
        Dim RisLog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        Dim I As Integer
        Dim hdg As String
        Dim sql1, sql2, sql As String
        cn.Open(constring)
        With myform.MSHFlexGrid1
            ' FixedRows is cleared first so the row count can drop to 0, which empties the grid of
            ' any earlier report before the headings are written.
            .FixedRows = 0
            .Rows = 0
            .set_Cols(19)
            ' Grouped mode adds row 1 as an empty spacer under heading row 0, which is why the
            ' final cursor goes to row 2 in that mode and to row 1 otherwise.
            If grp Then
                .Rows = .Rows + 2
            Else
                .Rows = .Rows + 1
            End If
            .set_TextMatrix(0, 0, "NO")
            .set_ColWidth(0, 500 * 2)
            ' In the FlexGrid alignment values, 1 is left-centre and 7 (used for the numeric
            ' columns below) is right-centre.
            .set_ColAlignment(0, 1)

            .set_TextMatrix(0, 1, "DATE")
            .set_ColWidth(1, 550 * 2)
            .set_ColAlignment(1, 1)

            .set_TextMatrix(0, 2, "PNAME")
            .set_ColWidth(2, 1500 * 2)
            .set_ColAlignment(2, 1)

            .set_TextMatrix(0, 3, "CITY")
            .set_ColWidth(3, 900 * 2)
            .set_ColAlignment(3, 1)

            .set_TextMatrix(0, 4, "PRODUCT")
            .set_ColWidth(4, 1500 * 2)
            .set_ColAlignment(4, 1)

            .set_TextMatrix(0, 5, "COMPANY")
            .set_ColWidth(5, 1250 * 2)
            .set_ColAlignment(5, 1)

            .set_TextMatrix(0, 6, "BATCH")
            .set_ColWidth(6, 500 * 2)
            .set_ColAlignment(6, 1)

            .set_TextMatrix(0, 7, "SCHEME")
            .set_ColWidth(7, 500 * 2)
            .set_ColAlignment(7, 1)

            .set_TextMatrix(0, 8, "QTY")
            .set_ColWidth(8, 600 * 2)
            .set_ColAlignment(8, 7)

            .set_TextMatrix(0, 9, "FREE")
            .set_ColWidth(9, 600 * 2)
            .set_ColAlignment(9, 7)

            .set_TextMatrix(0, 10, "TOT QTY")
            .set_ColWidth(10, 600 * 2)
            .set_ColAlignment(10, 7)

            .set_TextMatrix(0, 11, "MRP")
            .set_ColWidth(11, 600 * 2)
            .set_ColAlignment(11, 7)

            .set_TextMatrix(0, 12, "MRP VALUE")
            .set_ColWidth(12, 600 * 2)
            .set_ColAlignment(12, 7)

            .set_TextMatrix(0, 13, "RATE")
            .set_ColWidth(13, 600 * 2)
            .set_ColAlignment(13, 7)

            .set_TextMatrix(0, 14, "DIS%")
            .set_ColWidth(14, 500 * 2)
            .set_ColAlignment(14, 7)

            .set_TextMatrix(0, 15, "DIS AMT")
            .set_ColWidth(15, 600 * 2)
            .set_ColAlignment(15, 7)

            .set_TextMatrix(0, 16, "TAX")
            .set_ColWidth(16, 500 * 2)
            .set_ColAlignment(16, 1)

            .set_TextMatrix(0, 17, "TAX AMT")
            .set_ColWidth(17, 600 * 2)
            .set_ColAlignment(17, 7)

            .set_TextMatrix(0, 18, "TOTAL AMT")
            .set_ColWidth(18, 750 * 2)
            .set_ColAlignment(18, 7)
        End With

        Dim partyValues As System.Collections.Generic.List(Of Object)
        ' The party filter becomes one ? placeholder per parsed code, so the codes never enter the
        ' SQL text; for example "'A1','B2',7" yields three values and partyIn "?,?,?".
        partyValues = PartyCodeValues(PartyCode)
        Dim partyIn As String
        partyIn = ""
        Dim P As Integer
        For P = 0 To partyValues.Count - 1
            If P > 0 Then partyIn = partyIn & ","
            partyIn = partyIn & "?"
        Next

        ' The joins keep every replacement-in header in the date range, its detail lines when
        ' present, and product and company names when they match. The backslash-escaped slashes in
        ' the date format give literal '/' characters, so the month-first literal is the same
        ' under any locale.
        sql1 = "SELECT 'Replacement IN' as TblType,replacein.creditno , replacein.creditdate, party.pname, party.city, " & _
        " [product].[pname] AS ProductName, [Company].[pname] AS CompanyName, " & _
        " replaceindetail.batchno, replaceindetail.scheme, replaceindetail.quantity, replaceindetail.quantityfree, " & _
        " replaceindetail.mrp, replaceindetail.rate1 as netrate, replaceindetail.discountper , replaceindetail.discount, " & _
        " replaceindetail.taxtype, replaceindetail.taxamount, replaceindetail.amount" & _
        " FROM (((product LEFT OUTER JOIN party Company ON [product].[company] = [Company].[pcode]) RIGHT OUTER JOIN replaceindetail ON [product].[pno1] = replaceindetail.pno1)" & _
        " RIGHT OUTER JOIN (replacein LEFT OUTER JOIN party ON replacein.pcode = party.pcode) ON replaceindetail.creditno = replacein.creditno)" & _
        " where replacein.creditdate between #" & VB.Format(cdt1, "MM\/dd\/yyyy") & "# and #" & VB.Format(cdt2, "MM\/dd\/yyyy") & "# and replacein.pcode in (" & partyIn & ")"

        ' Mirrors sql1 for replacement-out. It aliases invno, invdate, freequantity, rate, taxper
        ' and tax to the sql1 names, so the two halves line up column for column in the union and
        ' the outer select can name them.
        sql2 = "SELECT 'Replacement OUT' as tbltype,replaceout.invno as creditno, replaceout.invdate as creditdate, party.pname, party.city, " & _
        " [product].[pname] AS ProductName, Company.pname AS CompanyName, replaceoutdetail.batchno, " & _
        " replaceoutdetail.scheme, replaceoutdetail.quantity, replaceoutdetail.freequantity as quantityfree, " & _
        " replaceoutdetail.mrp, replaceoutdetail.rate as netrate,replaceoutdetail.discountper , replaceoutdetail.discount, " & _
        " replaceoutdetail.taxper AS taxtype ,replaceoutdetail.tax as taxamount,replaceoutdetail.amount" & _
        " FROM  (((product LEFT OUTER JOIN party Company ON [product].[company] = [Company].[pcode]) RIGHT OUTER JOIN replaceoutdetail ON [product].[pno1] = replaceoutdetail.pno1)" & _
        " RIGHT OUTER JOIN (replaceout LEFT OUTER JOIN party ON replaceout.pcode = party.pcode) ON replaceoutdetail.invno = replaceout.invno)" & _
        " where replaceout.invdate between #" & VB.Format(cdt1, "MM\/dd\/yyyy") & "# and #" & VB.Format(cdt2, "MM\/dd\/yyyy") & "# and replaceout.pcode in (" & partyIn & ")"

        Dim orderby As String
        ' Grouping sorts by party name first so all rows of one party are adjacent, which the
        ' party-break logic in the loop depends on. Within that, type, date and number keep each
        ' bill's lines together for the bill-number break.
        If grp Then
            orderby = " order by pname,tbltype,creditdate,creditno"
        Else
            orderby = " order by tbltype,creditdate,creditno"
        End If
        ' Each branch wraps the chosen query in a derived table so one ORDER BY sorts the whole
        ' result, including both halves of the union.
        If rptFrom = 1 Then
            sql = _
           "Select tbltype,creditno, creditdate,pname,city,productname,companyname,batchno,scheme,quantity, quantityfree,mrp,netrate,discountper,discount,taxtype,taxamount,amount from( " & sql1 & " ) " & orderby

        ElseIf rptFrom = 2 Then
            sql = _
        "Select tbltype,creditno, creditdate,pname,city,productname,companyname,batchno,scheme,quantity, quantityfree,mrp,netrate,discountper,discount,taxtype,taxamount,amount from( " & sql2 & " ) " & orderby

        Else
            ' UNION ALL keeps every row of both halves, including identical lines within one
            ' half. The tbltype column tells the halves apart.
            sql = _
        "Select tbltype,creditno, creditdate,pname,city,productname,companyname,batchno,scheme,quantity, quantityfree,mrp,netrate,discountper,discount,taxtype,taxamount,amount from( " & sql1 & " union all " & sql2 & " ) " & orderby
        End If

        ' Parameters go through a command object. The ? markers are positional, so values must be
        ' appended in the order the markers appear in the SQL text.
        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = cn
        cmd.CommandType = ADODB.CommandTypeEnum.adCmdText
        cmd.CommandText = sql
        ' The union holds two IN lists, sql1's first and then sql2's, so the same values are
        ' appended a second time for it; a single-source query gets one set.
        AppendPartyParams(cmd, partyValues)
        If rptFrom <> 1 And rptFrom <> 2 Then
            AppendPartyParams(cmd, partyValues)
        End If
        Dim rs As New ADODB.Recordset
        ' A static cursor is opened so that RecordCount reports the actual number of rows, which
        ' the next check relies on.
        rs.Open(cmd, Type.Missing, ADODB.CursorTypeEnum.adOpenStatic)
        Dim pName As String
        ' Holds the in/out type of the current section. It starts as Nothing, which VB string
        ' comparison treats as "", so the first row always opens a section.
        Dim tbltyP As String
        If rs.RecordCount > 0 Then
            Dim K As Integer
            K = 0
            Dim No As Long
            No = 0
            Dim batchY, scheY As Integer
            batchY = 0 : scheY = 0
            Dim CrN As Long
            CrN = 0
            Dim cDat, cptyname, crcity As String
            cDat = "" : cptyname = "" : crcity = ""
            Dim tqty, tfree, tmrpval, ttotqty As Double
            Dim tdisc, ttax As Double
            Dim tamt As Double
            Dim tsqty, tsfree, tsmrpval, tstotqty As Double
            Dim tsdisc, tstax As Double
            Dim tsamt As Double
            Dim tpqty, tpfree, tpmrpval, tptotqty As Double
            Dim tpdisc, tptax As Double
            Dim tpamt As Double
            ' GrNo counts bills in the whole report, SrNo bills in the current section and PSrNo
            ' bills in the current party; these are the numbers printed after "Total:". The t*
            ' totals cover a party and are reset at each party heading, ts* cover the report, and
            ' tp* cover the current section.
            Dim GrNo, SrNo, PSrNo As Long
            GrNo = 0 : SrNo = 0 : PSrNo = 0
            pName = ""
            Dim tblty As Integer
            tblty = 0
            Dim J As Integer
            Do While rs.EOF = False
                If grp Then
                    ' On a party change the still-open section and party are closed first. Then a
                    ' yellow bold heading row is written and every per-party and per-section total
                    ' and marker is reset.
                    If pName = "" Or pName <> rs.Fields("pname").Value Then
                        If pName <> "" Then
                            ' Repeats the section-subtotal step below. Clearing tbltyP further
                            ' down then lets that later step open the new section without printing
                            ' the subtotal twice.
                            If tbltyP <> "" Then
                                If SrNo > 1 Then
                                    With myform.MSHFlexGrid1
                                        .Rows = .Rows + 1 : I = .Rows - 1
                                        If grp Then
                                            .set_TextMatrix(I, 4, tbltyP & " Total: " & SrNo)
                                        Else
                                            .set_TextMatrix(I, 2, tbltyP & " Total: " & SrNo)
                                        End If
                                        .set_TextMatrix(I, 8, (tpqty))
                                        .set_TextMatrix(I, 9, CStr(tpfree))
                                        .set_TextMatrix(I, 10, (tptotqty))
                                        .set_TextMatrix(I, 12, Format(tpmrpval, "#0.00"))
                                        .set_TextMatrix(I, 15, Format(tpdisc, "#0.00"))
                                        .set_TextMatrix(I, 17, Format(tptax, "#0.00"))
                                        .set_TextMatrix(I, 18, Format(tpamt, "#0.00"))
                                        For J = 0 To .get_Cols() - 1
                                            .Col = J : .Row = I : .CellFontItalic = True
                                        Next
                                    End With
                                End If
                                SrNo = 0
                            End If
                            ' A party total is printed only when the party had more than one bill
                            ' and scheY shows it spanned more than one section, for example two In
                            ' bills and one Out bill. A party with only In bills gets just its
                            ' section subtotal.
                            If PSrNo > 1 Then
                                If scheY > 1 Then
                                    With myform.MSHFlexGrid1
                                        .Rows = .Rows + 1 : I = .Rows - 1
                                        .set_TextMatrix(I, 4, "Party Total: " & PSrNo)
                                        .set_TextMatrix(I, 8, (tqty))
                                        .set_TextMatrix(I, 9, CStr(tfree))
                                        .set_TextMatrix(I, 10, (ttotqty))
                                        .set_TextMatrix(I, 12, Format(tmrpval, "#0.00"))
                                        .set_TextMatrix(I, 15, Format(tdisc, "#0.00"))
                                        .set_TextMatrix(I, 17, Format(ttax, "#0.00"))
                                        .set_TextMatrix(I, 18, Format(tamt, "#0.00"))
                                        For J = 0 To .get_Cols() - 1
                                            .Col = J : .Row = I : .CellFontItalic = True
                                        Next
                                    End With
                                End If
                            End If
                        End If
                        ' The heading goes into column 4 because columns 2 and 3 (party and city)
                        ' are given zero width in grouped mode at the end.
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 4, rs.Fields("pname").Value)
                        pName = rs.Fields("pname").Value
                        myform.MSHFlexGrid1.Col = 4 : myform.MSHFlexGrid1.Row = myform.MSHFlexGrid1.Rows - 1 : myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.CellFontBold = True
                        tblty = 0
                        K = K + 1
                        tqty = 0 : tfree = 0 : tmrpval = 0 : ttotqty = 0
                        tdisc = 0 : ttax = 0 : tamt = 0
                        tpqty = 0 : tpfree = 0 : tpmrpval = 0 : tptotqty = 0
                        tpdisc = 0 : tptax = 0 : tpamt = 0

                        batchY = 0 : tbltyP = ""
                        scheY = 0 : CrN = 0
                        cDat = "" : cptyname = "" : crcity = ""
                        PSrNo = 0
                    End If
                    ' scheY counts section starts within the party. It rises on the party's first
                    ' row, because tbltyP was just cleared, and again on each later change of
                    ' type.
                    If pName = rs.Fields("pname").Value Then
                        If tbltyP <> rs.Fields("tbltype").Value Then
                            scheY = scheY + 1
                        End If
                    End If
                End If

                ' Section break: the previous section's subtotal is closed, a section heading is
                ' written if wanted, and the section totals and the bill, date, party and city
                ' markers are reset. The reset makes the first line of the new section show all of
                ' those values.
                If tbltyP = "" Or tbltyP <> rs.Fields("tblType").Value Then
                    If tbltyP <> "" Then
                        ' A subtotal needs more than one bill in the section; with a single bill
                        ' its own lines already show the figures.
                        If SrNo > 1 Then
                            With myform.MSHFlexGrid1
                                .Rows = .Rows + 1 : I = .Rows - 1
                                If grp Then
                                    .set_TextMatrix(I, 4, tbltyP & " Total: " & SrNo)
                                Else
                                    .set_TextMatrix(I, 2, tbltyP & " Total: " & SrNo)
                                End If
                                .set_TextMatrix(I, 8, (tpqty))
                                .set_TextMatrix(I, 9, (tpfree))
                                .set_TextMatrix(I, 10, (tptotqty))
                                .set_TextMatrix(I, 12, Format(tpmrpval, "#0.00"))
                                .set_TextMatrix(I, 15, Format(tpdisc, "#0.00"))
                                .set_TextMatrix(I, 17, Format(tptax, "#0.00"))
                                .set_TextMatrix(I, 18, Format(tpamt, "#0.00"))
                                For J = 0 To .get_Cols() - 1
                                    .Col = J : .Row = I : .CellFontItalic = True
                                Next
                            End With

                        End If
                        SrNo = 0
                    End If

                    ' Only rptFrom = 3 gets the bold italic section heading rows; other values
                    ' outside 1 and 2 run the combined query without them.
                    If rptFrom = 3 Then
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1 : I = 0
                        I = myform.MSHFlexGrid1.Rows - 1
                        If grp Then
                            myform.MSHFlexGrid1.set_TextMatrix(I, 4, rs.Fields("tbltype").Value)
                            myform.MSHFlexGrid1.Col = 4
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(I, 2, rs.Fields("tbltype").Value)
                            myform.MSHFlexGrid1.Col = 2
                        End If
                        myform.MSHFlexGrid1.Row = I
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.CellFontItalic = True
                    End If
                    tbltyP = rs.Fields("tbltype").Value
                    tpqty = 0 : tpfree = 0 : tpmrpval = 0 : tptotqty = 0
                    tpdisc = 0 : tptax = 0 : tpamt = 0
                    batchY = 0 : CrN = 0
                    cDat = "" : cptyname = "" : crcity = ""
                End If

                ' Each detail record appends one grid row. CrN, cDat, cptyname and crcity hold the
                ' last values shown, so a repeated bill number, date, party or city is left blank
                ' on the following lines of the same bill.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1 : I = 0
                I = myform.MSHFlexGrid1.Rows - 1
                ' A new bill number raises all three bill counters and clears the date, party and
                ' city markers, so the checks below reprint those values for the new bill.
                If CrN = 0 Or CrN <> rs.Fields("creditno").Value Then
                    myform.MSHFlexGrid1.set_TextMatrix(I, 0, rs.Fields("creditno").Value)
                    CrN = rs.Fields("creditno").Value
                    cDat = "" : cptyname = "" : crcity = ""
                    GrNo = GrNo + 1 : SrNo = SrNo + 1 : PSrNo = PSrNo + 1
                End If
                If cDat = "" Or cDat <> Format(rs.Fields("creditdate").Value, "dd/MM/yy") Then
                    myform.MSHFlexGrid1.set_TextMatrix(I, 1, (Format(rs.Fields("creditdate").Value, "dd/MM/yy")))
                    cDat = Format(rs.Fields("creditdate").Value, "dd/MM/yy")
                End If
                If cptyname = "" Or cptyname <> rs.Fields("pname").Value Then
                    myform.MSHFlexGrid1.set_TextMatrix(I, 2, rs.Fields("pname").Value)
                    cptyname = rs.Fields("pname").Value
                End If
                ' A null city is turned into "" both for the comparison and for the cell, so both
                ' use the same text.
                If crcity = "" Or crcity <> IIf(IsDBNull(rs.Fields("city").Value), "", rs.Fields("city").Value) Then
                    myform.MSHFlexGrid1.set_TextMatrix(I, 3, IIf(IsDBNull(rs.Fields("city").Value), "", rs.Fields("city").Value))
                    crcity = IIf(IsDBNull(rs.Fields("city").Value), "", rs.Fields("city").Value)
                End If
                myform.MSHFlexGrid1.set_TextMatrix(I, 4, rs.Fields("productname").Value)
                myform.MSHFlexGrid1.set_TextMatrix(I, 5, rs.Fields("companyname").Value)
                myform.MSHFlexGrid1.set_TextMatrix(I, 6, IIf(IsDBNull(rs.Fields("batchno").Value), "", rs.Fields("batchno").Value))
                myform.MSHFlexGrid1.set_TextMatrix(I, 7, IIf(IsDBNull(rs.Fields("scheme").Value), "", rs.Fields("scheme").Value))
                ' A fractional quantity such as 2.25 fails the CInt check (CInt gives 2) and is
                ' shown through "#0.0###" as "2.25". A whole quantity such as 3 is written as it
                ' comes.
                If CInt(rs.Fields("quantity").Value) <> CDbl(rs.Fields("quantity").Value) Then
                    myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(rs.Fields("quantity").Value, "#0.0###"))
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(I, 8, rs.Fields("quantity").Value)
                End If
                '------------------------
                tqty = tqty + rs.Fields("quantity").Value
                ' Each figure is added to the party (t*), report (ts*) and section (tp*) totals at
                ' the same point, so all three stay in step with the lines printed.
                tsqty = tsqty + rs.Fields("quantity").Value
                tpqty = tpqty + rs.Fields("quantity").Value
                '------------------------
                If CInt(rs.Fields("quantityfree").Value) <> CDbl(rs.Fields("quantityfree").Value) Then 'Free
                    myform.MSHFlexGrid1.set_TextMatrix(I, 9, Format(rs.Fields("quantityfree").Value, "#0.0###"))
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(I, 9, rs.Fields("quantityfree").Value)
                End If
                tfree = tfree + rs.Fields("quantityfree").Value
                tsfree = tsfree + rs.Fields("quantityfree").Value
                tpfree = tpfree + rs.Fields("quantityfree").Value
                ' Total quantity is quantity plus free quantity, with a null free quantity counted
                ' as 0; for example, 10 and 2 give 12. The value is then read back from the cell
                ' with Val and reformatted only when it is fractional.
                myform.MSHFlexGrid1.set_TextMatrix(I, 10, rs.Fields("quantity").Value + IIf(IsDBNull(rs.Fields("quantityfree").Value) = True, 0, rs.Fields("quantityfree").Value))
                If CInt(Val(myform.MSHFlexGrid1.get_TextMatrix(I, 10))) <> Val(myform.MSHFlexGrid1.get_TextMatrix(I, 10)) Then
                    myform.MSHFlexGrid1.set_TextMatrix(I, 10, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(I, 10)), "#0.0###"))
                End If
                ' The totals add the cell text read back with Val, so they sum the figures exactly
                ' as displayed.
                ttotqty = ttotqty + Val(myform.MSHFlexGrid1.get_TextMatrix(I, 10))
                tstotqty = tstotqty + Val(myform.MSHFlexGrid1.get_TextMatrix(I, 10))
                tptotqty = tptotqty + Val(myform.MSHFlexGrid1.get_TextMatrix(I, 10))
                myform.MSHFlexGrid1.set_TextMatrix(I, 11, Format(rs.Fields("mrp").Value, "#0.00"))
                ' MRP value is total quantity times MRP; for example, 12 units at 25.50 give
                ' "306.00". Like the other money columns, it is summed from its two-decimal cell
                ' text.
                myform.MSHFlexGrid1.set_TextMatrix(I, 12, Format((rs.Fields("quantity").Value + IIf(IsDBNull(rs.Fields("quantityfree").Value) = True, 0, rs.Fields("quantityfree").Value)) * rs.Fields("mrp").Value, "#0.00"))
                tmrpval = tmrpval + Val(myform.MSHFlexGrid1.get_TextMatrix(I, 12))
                tsmrpval = tsmrpval + Val(myform.MSHFlexGrid1.get_TextMatrix(I, 12))
                tpmrpval = tpmrpval + Val(myform.MSHFlexGrid1.get_TextMatrix(I, 12))
                myform.MSHFlexGrid1.set_TextMatrix(I, 13, Format(rs.Fields("netrate").Value, "#0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(I, 14, IIf(IsDBNull(rs.Fields("discountper").Value), "", rs.Fields("discountper").Value))
                myform.MSHFlexGrid1.set_TextMatrix(I, 15, Format(rs.Fields("discount").Value, "#0.00"))
                tdisc = tdisc + Val(myform.MSHFlexGrid1.get_TextMatrix(I, 15))
                tsdisc = tsdisc + Val(myform.MSHFlexGrid1.get_TextMatrix(I, 15))
                tpdisc = tpdisc + Val(myform.MSHFlexGrid1.get_TextMatrix(I, 15))
                myform.MSHFlexGrid1.set_TextMatrix(I, 16, IIf(IsDBNull(rs.Fields("taxtype").Value), "", rs.Fields("taxtype").Value))
                myform.MSHFlexGrid1.set_TextMatrix(I, 17, Format(rs.Fields("taxamount").Value, "#0.00"))
                ttax = ttax + Val(myform.MSHFlexGrid1.get_TextMatrix(I, 17))
                tstax = tstax + Val(myform.MSHFlexGrid1.get_TextMatrix(I, 17))
                tptax = tptax + Val(myform.MSHFlexGrid1.get_TextMatrix(I, 17))
                ' Rate, discount, tax and amount are shown as stored, not recomputed from quantity
                ' and rate.
                myform.MSHFlexGrid1.set_TextMatrix(I, 18, Format(rs.Fields("amount").Value, "#0.00"))
                tamt = tamt + Val(myform.MSHFlexGrid1.get_TextMatrix(I, 18))
                tsamt = tsamt + Val(myform.MSHFlexGrid1.get_TextMatrix(I, 18))
                tpamt = tpamt + Val(myform.MSHFlexGrid1.get_TextMatrix(I, 18))

                ' No counts every detail line and decides whether the ungrouped grand total is
                ' written.
                tblty = tblty + 1
                No = No + 1
                batchY = batchY + 1
                rs.MoveNext()
            Loop
            ' After the last row, the final section is closed under the same more-than-one-bill
            ' rule used at each break.
            If SrNo > 1 Then
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                I = myform.MSHFlexGrid1.Rows - 1
                If grp Then
                    myform.MSHFlexGrid1.set_TextMatrix(I, 4, tbltyP & " Total: " & SrNo)
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(I, 2, tbltyP & " Total: " & SrNo)
                End If
                myform.MSHFlexGrid1.set_TextMatrix(I, 8, (tpqty))
                myform.MSHFlexGrid1.set_TextMatrix(I, 9, (tpfree))
                myform.MSHFlexGrid1.set_TextMatrix(I, 10, (tptotqty))
                myform.MSHFlexGrid1.set_TextMatrix(I, 12, Format(tpmrpval, "#0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(I, 15, Format(tpdisc, "#0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(I, 17, Format(tptax, "#0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(I, 18, Format(tpamt, "#0.00"))
                For J = 0 To myform.MSHFlexGrid1.get_Cols() - 1
                    myform.MSHFlexGrid1.Col = J : myform.MSHFlexGrid1.Row = I : myform.MSHFlexGrid1.CellFontItalic = True
                Next
            End If

            ' Grouped mode also closes the last party, then writes the grand total labelled with
            ' the report-wide bill count.
            If grp Then
                '----------------------Party--------------------
                If PSrNo > 1 Then
                    If scheY > 1 Then
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        I = myform.MSHFlexGrid1.Rows - 1
                        myform.MSHFlexGrid1.set_TextMatrix(I, 4, "Party Total: " & PSrNo)
                        myform.MSHFlexGrid1.set_TextMatrix(I, 8, CStr(tqty))
                        myform.MSHFlexGrid1.set_TextMatrix(I, 9, (tfree))
                        myform.MSHFlexGrid1.set_TextMatrix(I, 10, CStr(ttotqty))
                        myform.MSHFlexGrid1.set_TextMatrix(I, 12, Format(tmrpval, "#0.00"))
                        myform.MSHFlexGrid1.set_TextMatrix(I, 15, Format(tdisc, "#0.00"))
                        myform.MSHFlexGrid1.set_TextMatrix(I, 17, Format(ttax, "#0.00"))
                        myform.MSHFlexGrid1.set_TextMatrix(I, 18, Format(tamt, "#0.00"))
                        For J = 0 To myform.MSHFlexGrid1.get_Cols() - 1
                            myform.MSHFlexGrid1.Col = J : myform.MSHFlexGrid1.Row = I : myform.MSHFlexGrid1.CellFontItalic = True
                        Next
                    End If
                End If
                ' The grand total cells are styled one at a time because FlexGrid formatting
                ' applies to the cell at the current Row and Col.
                If GrNo > 0 Then
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 3  'a blank row
                    I = myform.MSHFlexGrid1.Rows - 2     'a total row
                    myform.MSHFlexGrid1.set_TextMatrix(I, 4, "Grand Total: " & GrNo)

                    myform.MSHFlexGrid1.set_TextMatrix(I, 8, (tsqty))
                    myform.MSHFlexGrid1.set_TextMatrix(I, 9, (tsfree))
                    myform.MSHFlexGrid1.set_TextMatrix(I, 10, (tstotqty))
                    myform.MSHFlexGrid1.set_TextMatrix(I, 12, Format(tsmrpval, "#0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(I, 15, Format(tsdisc, "#0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(I, 17, Format(tstax, "#0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(I, 18, Format(tsamt, "#0.00"))

                    myform.MSHFlexGrid1.Row = I
                    myform.MSHFlexGrid1.Col = 4 : myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Col = 8 : myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Col = 9 : myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Col = 10 : myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Col = 12 : myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Col = 15 : myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Col = 17 : myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Col = 18 : myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.CellFontBold = True
                End If
                ' Party and city are hidden by zero width in grouped mode, since each party
                ' already appears as its own heading row.
                myform.MSHFlexGrid1.set_ColWidth(2, 0)
                myform.MSHFlexGrid1.set_ColWidth(3, 0)
            Else
                ' The ungrouped grand total sits in column 2, where the party column is still
                ' visible.
                If No > 0 Then
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 3  'a blank row
                    I = myform.MSHFlexGrid1.Rows - 2     'a total row
                    myform.MSHFlexGrid1.set_TextMatrix(I, 2, "Grand Total: " & GrNo)
                    myform.MSHFlexGrid1.set_TextMatrix(I, 8, (tsqty))
                    myform.MSHFlexGrid1.set_TextMatrix(I, 9, tsfree)
                    myform.MSHFlexGrid1.set_TextMatrix(I, 10, (tstotqty))
                    myform.MSHFlexGrid1.set_TextMatrix(I, 12, Format(tsmrpval, "#0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(I, 15, Format(tsdisc, "#0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(I, 17, Format(tstax, "#0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(I, 18, Format(tsamt, "#0.00"))

                    myform.MSHFlexGrid1.Row = I
                    myform.MSHFlexGrid1.Col = 2 : myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Col = 8 : myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Col = 9 : myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Col = 10 : myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Col = 12 : myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Col = 15 : myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Col = 17 : myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Col = 18 : myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.CellFontBold = True
                End If
            End If
        End If
        ' Also reached when the query returned no rows, leaving only the heading row or rows in
        ' the grid.
        rs.Close()
        ' Once the grid is filled, row 0 becomes the frozen header and no column is frozen.
        myform.MSHFlexGrid1.FixedCols = 0
        myform.MSHFlexGrid1.FixedRows = 1
        ' Moves the current cell to the first body row: row 2 in grouped mode, past the spacer
        ' row, and row 1 otherwise.
        If grp Then
            myform.MSHFlexGrid1.Col = 4
            myform.MSHFlexGrid1.Row = 2
        Else
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.Row = 1
        End If

        If rptFrom = 1 Then
            hdg = "Replacement In"
        ElseIf rptFrom = 2 Then
            hdg = "Replacement Out"
        Else
            hdg = "Replacement In/Out"
        End If
        ' Keeps Label3's font family and size and makes it bold.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Label3.Text = hdg & " Bill Copy Register From: " & VB.Format(cdt1, "dd/MM/yy") & " To: " & VB.Format(cdt2, "dd/MM/yy")
        myform.Text = hdg & " Bill Copy Register"

        ' The log entry carries the form title and at most the first 200 characters of the
        ' heading.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        myform.Show()
        ' State 1 is the ADO open state, so the connection is closed only if it is open.
        If cn.State = 1 Then cn.Close()
    End Sub

    ''' <summary>
    ''' Parses a comma-separated list of party codes into typed values. Quoted items become strings;
    ''' they may use single or double quotes, and a doubled quote inside stands for one. Bare items
    ''' are parsed as invariant-culture numbers and become Doubles; for example, "'A1', 'O''K' ,
    ''' 12.5" gives "A1", "O'K" and 12.5. Empty input, an unterminated quote, a non-number, a
    ''' missing comma or a trailing comma throws ArgumentException.
    ''' </summary>
    Private Function PartyCodeValues(ByVal PartyCode As String) As System.Collections.Generic.List(Of Object)
        Dim values As New System.Collections.Generic.List(Of Object)
        Dim pos As Integer = 0
        Dim n As Integer = PartyCode.Length
        Do
            ' Whitespace before each item is skipped; reaching the end here means an item is
            ' missing, for example after a trailing comma.
            While pos < n AndAlso Char.IsWhiteSpace(PartyCode(pos))
                pos += 1
            End While
            If pos >= n Then Throw New ArgumentException("PartyCode")
            Dim q As Char = PartyCode(pos)
            ' Inside quotes, commas and spaces are kept as part of the code.
            If q = "'"c OrElse q = """"c Then
                Dim sb As New System.Text.StringBuilder
                pos += 1
                Do
                    If pos >= n Then Throw New ArgumentException("PartyCode")
                    If PartyCode(pos) = q Then
                        ' Two quote characters in a row append one quote and continue; a single
                        ' one ends the item.
                        If pos + 1 < n AndAlso PartyCode(pos + 1) = q Then
                            sb.Append(q)
                            pos += 2
                        Else
                            pos += 1
                            Exit Do
                        End If
                    Else
                        sb.Append(PartyCode(pos))
                        pos += 1
                    End If
                Loop
                values.Add(sb.ToString())
            Else
                ' A bare item runs to the next comma or to the end of the input, and the spaces
                ' around it are trimmed before parsing.
                Dim e As Integer = PartyCode.IndexOf(","c, pos)
                If e < 0 Then e = n
                Dim num As Double
                If Not Double.TryParse(PartyCode.Substring(pos, e - pos).Trim(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, num) Then
                    Throw New ArgumentException("PartyCode")
                End If
                values.Add(num)
                ' pos is left on the comma, or at the end, for the separator check below.
                pos = e
            End If
            While pos < n AndAlso Char.IsWhiteSpace(PartyCode(pos))
                pos += 1
            End While
            If pos >= n Then Exit Do
            ' Only a comma may follow an item, so "12 'A'" or "'A' 'B'" is rejected.
            If PartyCode(pos) <> ","c Then Throw New ArgumentException("PartyCode")
            pos += 1
        Loop
        Return values
    End Function

    ''' <summary>
    ''' Appends one input parameter per value, named from the current parameter count. A second call
    ''' therefore continues the numbering: after three values, p0 to p2, the next are p3, p4 and p5.
    ''' </summary>
    Private Sub AppendPartyParams(ByVal cmd As ADODB.Command, ByVal values As System.Collections.Generic.List(Of Object))
        For Each v As Object In values
            Dim pn As String = "p" & cmd.Parameters.Count
            If TypeOf v Is String Then
                ' Strings bind as adVarWChar sized to their length, with a minimum of 1 so an
                ' empty code still gets a positive size.
                cmd.Parameters.Append(cmd.CreateParameter(pn, ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(1, Len(v)), v))
            Else
                ' Numbers bind as adDouble, a fixed-size type, so the size argument is 0.
                cmd.Parameters.Append(cmd.CreateParameter(pn, ADODB.DataTypeEnum.adDouble, ADODB.ParameterDirectionEnum.adParamInput, 0, v))
            End If
        Next
    End Sub
End Class
