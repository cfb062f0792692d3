Imports NorneNor.SK_ModDeclaration
Imports ADODB

Partial Public Class ReportEssReport2Net


    ''' <summary>
    ''' Fills the grid on myform with a currency transaction report for one date range. It runs one
    ''' query per invoice type named in InvType, joins each with its note-denomination collection
    ''' details, and writes one grid row per record. Each row shows counts of notes received and
    ''' refunded for the denominations 1000, 500, 100, 50, 20, 10, 5, 2 and 1. Optional group
    ''' headers, group totals and a grand total follow. myform is late-bound and must expose
    ''' MSHFlexGrid1, Label3 and Text.
    ''' </summary>
    Private Sub AS_CurrencyTransaction_151011_g10052019(ByVal myform As Object, ByVal constring As String, ByVal InvType As String, ByVal pcode As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As DateTime, ByVal cdt2 As DateTime, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")
        ' With this in force, any statement that raises an error is skipped and execution
        ' continues with the next one. A bad field value, a missing array element or a failed
        ' query therefore leaves cells blank instead of stopping the report.
        On Error Resume Next
        Dim g As Integer
        Dim slevel As Integer
        Dim RptName As String
        Dim rsT As Adodb.Recordset
        Dim counter As Integer
        Dim tempint As Long
        Dim totrows As Long
        Dim rowcounter As Long
        Dim GCount As Long
        ' Conn is opened from constring and runs the main report query. The parameter lookup
        ' further down uses G_con instead, so the two can point at different databases.
        Dim Conn As New Adodb.Connection
        Dim Partywise As Boolean
        Dim SectionTot As Boolean
        Dim srecord As Long
        Dim tempstr As String
        Dim prevstr As String
        Dim PrevType As String
        Dim PrevParty As String
        Dim Sql As String
        Dim rs As New Adodb.Recordset
        Dim scolumn As String
        Dim ScolumnT As String
        Dim ScolumnR As String
        Dim ScolumnP As String
        Dim ScolumnTin As String
        Dim ScolumnTOut As String
        Dim ScolumnPack As String
        Dim ScolumnPur As String
        Dim SearchCriteria As String
        Dim PackCol As String
        Dim TINCol As String
        Dim tOUTCol As String
        Dim purCol As String
        Dim A() As String
        Dim messageval() As Object
        Dim progressval As Double
        ' Conn is closed in two places: at the end of the method, and on the early exit taken when
        ' pmsProcessStatus returns True.
        Conn.Open(constring)

        ' The gross and collected-amount sums are kept at three levels. GTotal1 and GTotal4 are
        ' per type, GTotal2 and GTotal5 are per party, and GTotal3 and GTotal6 are for the whole
        ' report. A type or party header resets only the sums for its own level.
        Dim GTotal1 As Double
        Dim GTotal2 As Double
        Dim GTotal3 As Double
        Dim GTotal4 As Double
        Dim GTotal5 As Double
        Dim GTotal6 As Double
        ' The gtot counters hold grand totals of note counts. Counters 1 to 9 cover the received
        ' denominations in grid columns 8 to 16, and counters 10 to 18 cover the refunded
        ' denominations in columns 18 to 26. They are Long, so each Val result is converted when
        ' it is added.
        Dim gtot1Leve As Long
        Dim gtot2Leve As Long
        Dim gtot3Leve As Long
        Dim gtot4Leve As Long
        Dim gtot5Leve As Long
        Dim gtot6Leve As Long
        Dim gtot7Leve As Long
        Dim gtot8Leve As Long
        Dim gtot9Leve As Long
        Dim gtot10Leve As Long
        Dim gtot11Leve As Long
        Dim gtot12Leve As Long
        Dim gtot13Leve As Long
        Dim gtot14Leve As Long
        Dim gtot15Leve As Long
        Dim gtot16Leve As Long
        Dim gtot17Leve As Long
        Dim gtot18Leve As Long
        ' The ptot counters have the same 18-slot layout as the gtot ones but are per party. A
        ' party header resets them to zero, and the party total rows print them.
        Dim ptot1Leve As Long
        Dim ptot2Leve As Long
        Dim ptot3Leve As Long
        Dim ptot4Leve As Long
        Dim ptot5Leve As Long
        Dim ptot6Leve As Long
        Dim ptot7Leve As Long
        Dim ptot8Leve As Long
        Dim ptot9Leve As Long
        Dim ptot10Leve As Long
        Dim ptot11Leve As Long
        Dim ptot12Leve As Long
        Dim ptot13Leve As Long
        Dim ptot14Leve As Long
        Dim ptot15Leve As Long
        Dim ptot16Leve As Long
        Dim ptot17Leve As Long
        Dim ptot18Leve As Long
        ' The itot counters have the same 18-slot layout but are per type. A type header resets
        ' them, and the type total rows print them.
        Dim itot1Leve As Long
        Dim itot2Leve As Long
        Dim itot3Leve As Long
        Dim itot4Leve As Long
        Dim itot5Leve As Long
        Dim itot6Leve As Long
        Dim itot7Leve As Long
        Dim itot8Leve As Long
        Dim itot9Leve As Long
        Dim itot10Leve As Long
        Dim itot11Leve As Long
        Dim itot12Leve As Long
        Dim itot13Leve As Long
        Dim itot14Leve As Long
        Dim itot15Leve As Long
        Dim itot16Leve As Long
        Dim itot17Leve As Long
        Dim itot18Leve As Long

        ' The sstot values are money totals. sstot1, 2 and 3 hold the received value (type, party,
        ' grand), sstot4, 5 and 6 the refund value, and sstot7, 8 and 9 the balance, which is
        ' received minus refunded.
        Dim sstot1 As Double
        Dim sstot2 As Double
        Dim sstot3 As Double
        Dim sstot4 As Double
        Dim sstot5 As Double
        Dim sstot6 As Double
        Dim sstot7 As Double
        Dim sstot8 As Double
        Dim sstot9 As Double
        ' TypeCnt and PartyCnt count the group headers written. TypeRecCnt and PartyRecCnt count
        ' the detail rows in the current type or party group. The record counts decide whether a
        ' group total row is written at all.
        Dim TypeCnt As Long
        Dim PartyCnt As Long
        Dim TypeRecCnt As Long
        Dim PartyRecCnt As Long

        With myform
            With .MSHFlexGrid1
                ' The grid has 29 columns, indexed 0 to 28. Every column index used below has to
                ' stay inside that range.
                .set_Cols(29)
                ' Setting Rows to 0 removes whatever an earlier run left in the grid. The next
                ' line then creates row 0, which becomes the header row.
                .Rows = 0
                .Rows = .Rows + 1
                .FixedCols = 0
                .set_TextMatrix(0, 0, "INVNO")
                .set_ColWidth(0, 1500)
                ' Alignment 1 left-aligns a text column. The numeric columns below use 7, which
                ' right-aligns them so the amounts line up.
                .set_ColAlignment(0, 1)
                .set_TextMatrix(0, 1, "INV DATE")
                .set_ColWidth(1, 1100)
                .set_ColAlignment(1, 1)
                .set_TextMatrix(0, 2, "PARTY NAME")
                .set_ColWidth(2, 3000)
                .set_ColAlignment(2, 1)
                .set_TextMatrix(0, 3, "ADDRESS 1")
                .set_ColWidth(3, 2000)
                .set_ColAlignment(3, 1)
                .set_TextMatrix(0, 4, "ADDRESS 2")
                .set_ColWidth(4, 2000)
                .set_ColAlignment(4, 1)
                .set_TextMatrix(0, 5, "CITY")
                .set_ColWidth(5, 1500)
                .set_ColAlignment(5, 1)
                .set_TextMatrix(0, 6, "GROSS")
                .set_ColWidth(6, 1400)
                .set_ColAlignment(6, 7)
                .set_ColAlignmentFixed(6, 7)
                .set_TextMatrix(0, 7, "COLL AMT")
                .set_ColWidth(7, 1400)
                .set_ColAlignment(7, 7)
                .set_ColAlignmentFixed(7, 7)
                ' Columns 8 to 16 are the received note counts, from 1000 down to 1. The order
                ' must match the order of the space-separated counts in the Detail field and the
                ' multipliers used to compute the received value.
                .set_TextMatrix(0, 8, "1000")
                .set_ColWidth(8, 1000)
                .set_ColAlignment(8, 7)
                .set_TextMatrix(0, 9, "500")
                .set_ColWidth(9, 900)
                .set_ColAlignment(9, 7)
                .set_TextMatrix(0, 10, "100")
                .set_ColWidth(10, 800)
                .set_ColAlignment(10, 7)
                .set_TextMatrix(0, 11, "50")
                .set_ColWidth(11, 700)
                .set_ColAlignment(11, 7)
                .set_TextMatrix(0, 12, "20")
                .set_ColWidth(12, 700)
                .set_ColAlignment(12, 7)
                .set_TextMatrix(0, 13, "10")
                .set_ColWidth(13, 700)
                .set_ColAlignment(13, 7)
                .set_TextMatrix(0, 14, "5")
                .set_ColWidth(14, 600)
                .set_ColAlignment(14, 7)
                .set_TextMatrix(0, 15, "2")
                .set_ColWidth(15, 600)
                .set_ColAlignment(15, 7)
                .set_TextMatrix(0, 16, "1")
                .set_ColWidth(16, 600)
                .set_ColAlignment(16, 7)
                .set_TextMatrix(0, 17, "TOT REC")
                .set_ColWidth(17, 1300)
                .set_ColAlignment(17, 7)
                .set_ColAlignmentFixed(17, 7)
                ' Columns 18 to 26 are the refunded note counts, in the same denomination order as
                ' columns 8 to 16. They are read from the detailrefund field.
                .set_TextMatrix(0, 18, "1000")
                .set_ColWidth(18, 1000)
                .set_ColAlignment(18, 7)
                .set_TextMatrix(0, 19, "500")
                .set_ColWidth(19, 900)
                .set_ColAlignment(19, 7)
                .set_TextMatrix(0, 20, "100")
                .set_ColWidth(20, 800)
                .set_ColAlignment(20, 7)
                .set_TextMatrix(0, 21, "50")
                .set_ColWidth(21, 700)
                .set_ColAlignment(21, 7)
                .set_TextMatrix(0, 22, "20")
                .set_ColWidth(22, 700)
                .set_ColAlignment(22, 7)
                .set_TextMatrix(0, 23, "10")
                .set_ColWidth(23, 700)
                .set_ColAlignment(23, 7)
                .set_TextMatrix(0, 24, "5")
                .set_ColWidth(24, 600)
                .set_ColAlignment(24, 7)
                .set_TextMatrix(0, 25, "2")
                .set_ColWidth(25, 600)
                .set_ColAlignment(25, 7)
                .set_TextMatrix(0, 26, "1")
                .set_ColWidth(26, 600)
                .set_ColAlignment(26, 7)
                .set_TextMatrix(0, 27, "TOT REFUND")
                .set_ColWidth(27, 1500)
                .set_ColAlignment(27, 7)
                .set_ColAlignmentFixed(27, 7)
                .set_TextMatrix(0, 28, "BALANCE")
                .set_ColWidth(28, 1500)
                .set_ColAlignment(28, 7)
                .set_ColAlignmentFixed(28, 7)
                ' In either grouped mode an empty spacer row 1 is added under the header. This is
                ' why the final selection goes to row 2 in those modes.
                If Partywise = True Or SectionTot = True Then
                    .Rows = .Rows + 1
                End If

                ScolumnT = ""
                ScolumnR = ""
                ScolumnPack = ""
                ScolumnTOut = ""
                ScolumnPur = ""
                ScolumnP = ""
                scolumn = ""
                PackCol = ""
                TINCol = ""
                tOUTCol = ""
                purCol = ""
                ' PACK invoice numbers always get the fixed prefix 'PACK-'. The other types take
                ' their prefix from the parameter table.
                SearchCriteria = "'PACK-'+"
                ' This reads the per-type report words from parameter, each with a hyphen
                ' appended. The results become string-literal SQL prefixes such as 'X-'+, which
                ' are concatenated onto the invoice number in each type query.
                scolumn = "Select salereportword+'-' as sP,tinreportword+'-' as tinP,toutreportword+'-' as toutP,purchasereportword+'-' as pP from parameter"
                rs.Open(scolumn, G_con, CursorTypeEnum.adOpenStatic)
                ' If parameter has no row, the prefixes stay empty strings. Each SELECT then
                ' starts directly at its invoice number column, so the query text is still valid
                ' and TextInvNo is simply the bare number.
                If rs.RecordCount > 0 Then
                    ' Despite its name, PackCol is built from the sale report word and is used
                    ' only in the SALE query.
                    PackCol = "'" & rs.Fields("sp").Value & "'+"
                    TINCol = "'" & rs.Fields("tinp").Value & "'+"
                    tOUTCol = "'" & rs.Fields("toutp").Value & "'+"
                    purCol = "'" & rs.Fields("pp").Value & "'+"
                End If
                rs.Close()

                ' This is the SALE query. The RIGHT JOIN starts from the collection rows, but the
                ' WHERE clause tests sale.invdate and sale.pcode, which are null when no sale
                ' matches. Only collection rows with a matching sale in the date range and party
                ' list therefore survive.
                ScolumnT = "SELECT " & PackCol & "sale.invno as TextInvNo, sale.invno, sale.invdate, party.pname, sale.address1, sale.address2, party.city, " & _
                          " party.state, sale.gross, RsCollectionDetail.Detail, RsCollectionDetail.CAmount, " & _
                          " RsCollectionDetail.detailrefund,rscollectiondetail.invtype FROM (sale RIGHT JOIN RsCollectionDetail ON sale.invno = " & _
                          "RsCollectionDetail.Invno) LEFT JOIN party ON sale.pcode = party.pcode where RsCollectionDetail.invtype='SALE' and sale.invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and " & _
                          "#" & Format(cdt2, "MM\/dd\/yyyy") & "# and sale.pcode in (" & pcode & ")"

                ' ScolumnTin holds the transfer-out query with the tout prefix, and the token TOUT
                ' selects it. Every type query returns the same 13 columns in the same order,
                ' which the UNION that combines them depends on.
                ScolumnTin = "SELECT " & tOUTCol & "transferout.invno as TextInvNo, transferout.invno, transferout.invdate, party.pname, transferout.address1, transferout.address2, party.city, " & _
                      " party.state, transferout.gross, RsCollectionDetail.Detail, RsCollectionDetail.CAmount, " & _
                      " RsCollectionDetail.detailrefund,rscollectiondetail.invtype FROM (transferout RIGHT JOIN RsCollectionDetail ON transferout.invno = " & _
                      "RsCollectionDetail.Invno) LEFT JOIN party ON transferout.pcode = party.pcode where RsCollectionDetail.invtype='TOUT' and transferout.invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and " & _
                      "#" & Format(cdt2, "MM\/dd\/yyyy") & "# and transferout.pcode in (" & pcode & ")"


                ' This is the PACK query, built the same way as the SALE query but over the pack
                ' table with the fixed 'PACK-' prefix.
                ScolumnPack = "SELECT " & SearchCriteria & "PACK.invno as TextInvNo, PACK.invno, PACK.invdate, party.pname, pack.address1, pack.address2, party.city, " & _
                              " party.state, PACK.gross, RsCollectionDetail.Detail, RsCollectionDetail.CAmount, " & _
                              " RsCollectionDetail.detailrefund,rscollectiondetail.invtype FROM (PACK RIGHT JOIN RsCollectionDetail ON PACK.invno = " & _
                              "RsCollectionDetail.Invno) LEFT JOIN party ON PACK.pcode = party.pcode where RsCollectionDetail.invtype='PACK' and PACK.invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and " & _
                              "#" & Format(cdt2, "MM\/dd\/yyyy") & "# and PACK.pcode in (" & pcode & ")"

                ' ScolumnTOut holds the transfer-in query with the tin prefix, and the token TIN
                ' selects it. The transfer-in and purchase tables use sno and sdate, which are
                ' aliased to invno and invdate so that the UNION columns and the ORDER BY line up.
                ' The address also comes from party instead of the document.
                ScolumnTOut = "SELECT " & TINCol & "transferin.sno as TextInvNo, transferin.sno as invno, transferin.sdate as invdate, party.pname, party.address1, party.address2, party.city, " & _
                            " party.state, transferin.gross, RsCollectionDetail.Detail, RsCollectionDetail.CAmount, " & _
                            " RsCollectionDetail.detailrefund,rscollectiondetail.invtype FROM (transferin RIGHT JOIN RsCollectionDetail ON transferin.sno = " & _
                            "RsCollectionDetail.INVNO) LEFT JOIN party ON transferin.pcode = party.pcode where RsCollectionDetail.invtype='TIN' and transferin.sdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and " & _
                            "#" & Format(cdt2, "MM\/dd\/yyyy") & "# and transferin.pcode in (" & pcode & ")"

                ' This is the purchase query, matched to the collection rows by sno and filtered
                ' on sdate and purchase.pcode.
                ScolumnPur = "SELECT " & purCol & "purchase.sno as TextInvNo, purchase.sno as invno, purchase.sdate as invdate, party.pname, party.address1, party.address2, party.city, " & _
                           " party.state, purchase.gross, RsCollectionDetail.Detail, RsCollectionDetail.CAmount, " & _
                           " RsCollectionDetail.detailrefund,rscollectiondetail.invtype FROM (purchase RIGHT JOIN RsCollectionDetail ON purchase.sno = " & _
                           "RsCollectionDetail.invno) LEFT JOIN party ON purchase.pcode = party.pcode where RsCollectionDetail.invtype='PUR' and purchase.sdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and " & _
                           "#" & Format(cdt2, "MM\/dd\/yyyy") & "# and purchase.pcode in (" & pcode & ")"

                ' InvType is a colon-separated list of tokens. For example, SALE:PUR builds the
                ' sale query UNION the purchase query. Tokens are compared exactly and
                ' case-sensitively, so unknown tokens are ignored. At least one recognised token
                ' is needed for ScolumnP to hold a query.
                A = Split(InvType, ":")
                For counter = LBound(A) To UBound(A)
                    ' The first matching token starts ScolumnP and each later one is appended with
                    ' UNION. A plain UNION removes rows that are identical across or within the
                    ' parts.
                    If A(counter) = "SALE" Then
                        If ScolumnP = "" Then
                            ScolumnP = ScolumnT
                        Else
                            ScolumnP = ScolumnP + " union " + ScolumnT
                        End If
                    End If
                    ' TOUT appends the transfer-out query held in ScolumnTin.
                    If A(counter) = "TOUT" Then
                        If ScolumnP = "" Then
                            ScolumnP = ScolumnTin
                        Else
                            ScolumnP = ScolumnP + " union " + ScolumnTin
                        End If
                    End If
                    If A(counter) = "PACK" Then
                        If ScolumnP = "" Then
                            ScolumnP = ScolumnPack
                        Else
                            ScolumnP = ScolumnP + " union " + ScolumnPack
                        End If
                    End If

                    ' TIN appends the transfer-in query held in ScolumnTOut.
                    If A(counter) = "TIN" Then
                        If ScolumnP = "" Then
                            ScolumnP = ScolumnTOut
                        Else
                            ScolumnP = ScolumnP + " union " + ScolumnTOut
                        End If
                    End If

                    If A(counter) = "PUR" Then
                        If ScolumnP = "" Then
                            ScolumnP = ScolumnPur
                        Else
                            ScolumnP = ScolumnP + " union " + ScolumnPur
                        End If
                    End If
                Next

                ' The sort order has to match the grouping mode. The loop detects a new group only
                ' by comparing each row's invtype or pname with the previous row's. If the rows
                ' were not sorted by those keys, the same group would be split into several
                ' headers and totals.
                If Partywise = True And SectionTot = False Then
                    Sql = "select * from (" + ScolumnP + ") order by pname,invdate,invno"
                ElseIf Partywise = False And SectionTot = True Then
                    Sql = "select * from (" + ScolumnP + ") order by invtype,invdate,invno"
                ElseIf Partywise = True And SectionTot = True Then
                    Sql = "select * from (" + ScolumnP + ") order by invtype,pname,invdate,invno"
                Else
                    Sql = "select * from (" + ScolumnP + ") order by invdate,invno"
                End If
                ' All totals are zeroed before the loop. The grand-level values are never reset
                ' after this point, so they cover every row written.
                GTotal1 = 0
                GTotal2 = 0
                GTotal3 = 0
                GTotal4 = 0
                GTotal5 = 0
                GTotal6 = 0

                itot1Leve = 0
                ptot1Leve = 0
                gtot1Leve = 0
                itot2Leve = 0
                ptot2Leve = 0
                gtot2Leve = 0
                itot3Leve = 0
                ptot3Leve = 0
                gtot3Leve = 0
                itot4Leve = 0
                ptot4Leve = 0
                gtot4Leve = 0
                itot5Leve = 0
                ptot5Leve = 0
                gtot5Leve = 0
                itot6Leve = 0
                ptot6Leve = 0
                gtot6Leve = 0
                itot7Leve = 0
                ptot7Leve = 0
                gtot7Leve = 0
                itot8Leve = 0
                ptot8Leve = 0
                gtot8Leve = 0
                itot9Leve = 0
                ptot9Leve = 0
                gtot9Leve = 0

                itot10Leve = 0
                ptot10Leve = 0
                gtot10Leve = 0
                itot11Leve = 0
                ptot11Leve = 0
                gtot11Leve = 0
                itot12Leve = 0
                ptot12Leve = 0
                gtot12Leve = 0
                itot13Leve = 0
                ptot13Leve = 0
                gtot13Leve = 0
                itot14Leve = 0
                ptot14Leve = 0
                gtot14Leve = 0
                itot15Leve = 0
                ptot15Leve = 0
                gtot15Leve = 0
                itot16Leve = 0
                ptot16Leve = 0
                gtot16Leve = 0
                itot17Leve = 0
                ptot17Leve = 0
                gtot17Leve = 0
                itot18Leve = 0
                ptot18Leve = 0
                gtot18Leve = 0

                sstot1 = 0
                sstot2 = 0
                sstot3 = 0
                sstot4 = 0
                sstot5 = 0
                sstot6 = 0
                sstot7 = 0
                sstot8 = 0
                sstot9 = 0
                ' An empty PrevType or PrevParty makes the first record always open a new group
                ' header.
                PrevType = ""
                PrevParty = ""
                TypeCnt = 0
                PartyCnt = 0
                TypeRecCnt = 0
                PartyRecCnt = 0

                rsT = New Adodb.Recordset
                ' A static cursor makes RecordCount return the real number of rows. tempint relies
                ' on that to decide whether to enter the loop and to supply the grand-total count
                ' in plain mode.
                rsT.Open(Sql, Conn, CursorTypeEnum.adOpenStatic)
                tempint = 0
                tempint = rsT.RecordCount
                RptName = "Currency Transaction Report"
                ' The report title follows the grouping mode. In type-wise and plain modes, column
                ' 0 is widened to 2200 because it holds the longer prefixed invoice numbers and,
                ' in type-wise mode, the type names.
                If Partywise = True And SectionTot = False Then
                    RptName = "Currency Transaction Report (Party Wise)"
                ElseIf Partywise = False And SectionTot = True Then
                    RptName = "Currency Transaction Report (Type Wise)"
                    myform.MSHFlexGrid1.set_ColWidth(0, 2200)
                ElseIf Partywise = True And SectionTot = True Then
                    RptName = "Currency Transaction Report (Type/Party Wise)"
                Else
                    myform.MSHFlexGrid1.set_ColWidth(0, 2200)
                End If
                totrows = tempint + 1
                rowcounter = 1

                ' The title line is built with two-digit-year dd/MM/yy dates. It is used as the
                ' text of the progress display.
                tempstr = RptName + " from: " + Format(cdt1, "dd/MM/yy") + " to " + Format(cdt2, "dd/MM/yy")
                prevstr = "Gathering Information....."
                ' pmsSetProcess returns the handle slevel. The same handle is passed to
                ' pmsProcessStatus on every record and to pmsCloseProcess at both exits.
                If progressval = 0 Then slevel = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", tempstr)
                If Val(messageval) > 0 Then
                    rsT.Close()
                    pmsCloseProcess(slevel)
                End If
                srecord = 0
                ' When the query returns no rows the loop is skipped. The grid keeps only its
                ' header (plus the spacer row in grouped modes), and no grand total is written
                ' because GCount is 0.
                If tempint > 0 Then
                    While rsT.EOF = False
                        ' When pmsProcessStatus returns True, the recordset, the progress handle
                        ' and the connection are all released before leaving. The rows already
                        ' written stay in the grid.
                        If pmsProcessStatus(slevel, "") Then
                            rsT.Close()
                            pmsCloseProcess(slevel)
                            If (Conn.State = ObjectStateEnum.adStateOpen) Then
                                Conn.Close()
                            End If
                            Exit Sub
                        End If

                        srecord = srecord + 1
                        ' These locals are declared inside the loop. In VB.NET such a variable
                        ' keeps its value from the previous pass unless it is assigned, which is
                        ' why stot1 and stot2 are explicitly zeroed before each use.
                        Dim DetailArr() As String
                        Dim RefundArr() As String
                        Dim stot1 As Double
                        Dim stot2 As Double
                        Dim tempstr1 As String
                        Dim tempstr2 As String
                        ' In type-only mode, a change of invtype writes a yellow bold header row
                        ' with the type name. It also resets the type-level counters, the
                        ' received, refund and balance totals, the type gross and the record count
                        ' before the new group's first row is added.
                        If SectionTot = True And Partywise = False Then
                            If PrevType = "" Or PrevType <> rsT.Fields("invtype").Value Then

                                .Rows = .Rows + 1
                                .set_TextMatrix(.Rows - 1, 0, rsT.Fields("invtype").Value)
                                PrevType = rsT.Fields("invtype").Value
                                TypeCnt = TypeCnt + 1
                                itot1Leve = 0
                                itot2Leve = 0
                                itot3Leve = 0
                                itot4Leve = 0
                                itot5Leve = 0
                                itot6Leve = 0
                                itot7Leve = 0
                                itot8Leve = 0
                                itot9Leve = 0
                                itot10Leve = 0
                                itot11Leve = 0
                                itot12Leve = 0
                                itot13Leve = 0
                                itot14Leve = 0
                                itot15Leve = 0
                                itot16Leve = 0
                                itot17Leve = 0
                                itot18Leve = 0
                                sstot1 = 0
                                TypeRecCnt = 0
                                sstot4 = 0
                                sstot7 = 0
                                GTotal1 = 0
                                sstot1 = 0
                                .Row = .Rows - 1
                                .Col = 0
                                .CellBackColor = Color.Yellow
                                .CellFontBold = True
                            End If
                        End If
                        ' In party-only mode, a change of pname writes a yellow bold header row
                        ' and resets the party-level counters and totals in the same way.
                        If SectionTot = False And Partywise = True Then
                            If PrevParty = "" Or PrevParty <> rsT.Fields("pname").Value Then
                                .Rows = .Rows + 1
                                .set_TextMatrix(.Rows - 1, 0, rsT.Fields("pname").Value)
                                PrevParty = rsT.Fields("pname").Value
                                PartyCnt = PartyCnt + 1
                                ptot1Leve = 0
                                ptot2Leve = 0
                                ptot3Leve = 0
                                ptot4Leve = 0
                                ptot5Leve = 0
                                ptot6Leve = 0
                                ptot7Leve = 0
                                ptot8Leve = 0
                                ptot9Leve = 0
                                ptot10Leve = 0
                                ptot11Leve = 0
                                ptot12Leve = 0
                                ptot13Leve = 0
                                ptot14Leve = 0
                                ptot15Leve = 0
                                ptot16Leve = 0
                                ptot17Leve = 0
                                ptot18Leve = 0
                                sstot2 = 0
                                PartyRecCnt = 0
                                sstot5 = 0
                                sstot8 = 0
                                GTotal2 = 0
                                sstot2 = 0
                                .Row = .Rows - 1
                                .Col = 0
                                .CellBackColor = Color.Yellow
                                .CellFontBold = True
                            End If
                        End If

                        ' In the combined mode a type header is checked first and then a party
                        ' header. A party header is added only when pname differs from the
                        ' previous record's, so it depends on the previous value even across a
                        ' type change.
                        If SectionTot = True And Partywise = True Then
                            If PrevType = "" Or PrevType <> rsT.Fields("invtype").Value Then

                                .Rows = .Rows + 1
                                .set_TextMatrix(.Rows - 1, 0, rsT.Fields("invtype").Value)
                                PrevType = rsT.Fields("invtype").Value
                                TypeCnt = TypeCnt + 1
                                itot1Leve = 0
                                itot2Leve = 0
                                itot3Leve = 0
                                itot4Leve = 0
                                itot5Leve = 0
                                itot6Leve = 0
                                itot7Leve = 0
                                itot8Leve = 0
                                itot9Leve = 0
                                itot10Leve = 0
                                itot11Leve = 0
                                itot12Leve = 0
                                itot13Leve = 0
                                itot14Leve = 0
                                itot15Leve = 0
                                itot16Leve = 0
                                itot17Leve = 0
                                itot18Leve = 0
                                sstot1 = 0
                                TypeRecCnt = 0
                                sstot4 = 0
                                sstot7 = 0
                                GTotal1 = 0
                                sstot1 = 0
                                .Row = .Rows - 1
                                .Col = 0
                                .CellBackColor = Color.Yellow
                                .CellFontBold = True
                            End If
                            ' Here the party header is bold but has no yellow background. This
                            ' keeps it visually below the yellow type header.
                            If PrevParty = "" Or PrevParty <> rsT.Fields("pname").Value Then
                                .Rows = .Rows + 1
                                .set_TextMatrix(.Rows - 1, 0, rsT.Fields("pname").Value)
                                PrevParty = rsT.Fields("pname").Value
                                PartyCnt = PartyCnt + 1
                                ptot1Leve = 0
                                ptot2Leve = 0
                                ptot3Leve = 0
                                ptot4Leve = 0
                                ptot5Leve = 0
                                ptot6Leve = 0
                                ptot7Leve = 0
                                ptot8Leve = 0
                                ptot9Leve = 0
                                ptot10Leve = 0
                                ptot11Leve = 0
                                ptot12Leve = 0
                                ptot13Leve = 0
                                ptot14Leve = 0
                                ptot15Leve = 0
                                ptot16Leve = 0
                                ptot17Leve = 0
                                ptot18Leve = 0
                                sstot2 = 0
                                PartyRecCnt = 0
                                sstot5 = 0
                                sstot8 = 0
                                GTotal2 = 0
                                sstot2 = 0
                                .Row = .Rows - 1
                                .Col = 0
                                .CellFontBold = True
                            End If
                        End If

                        ' Each record adds one detail row. Column 0 shows TextInvNo, the invoice
                        ' number with its type prefix.
                        .Rows = .Rows + 1
                        .set_TextMatrix(.Rows - 1, 0, rsT.Fields("TextInvNo").Value)
                        .set_TextMatrix(.Rows - 1, 1, Format(rsT.Fields("invdate").Value, "dd/MM/yy"))
                        .set_TextMatrix(.Rows - 1, 2, rsT.Fields("pname").Value)
                        ' Null address and city values become empty strings before they go into
                        ' the grid cells.
                        .set_TextMatrix(.Rows - 1, 3, IIf(IsDBNull(rsT.Fields("address1").Value) = True, "", rsT.Fields("address1").Value))
                        .set_TextMatrix(.Rows - 1, 4, IIf(IsDBNull(rsT.Fields("address2").Value) = True, "", rsT.Fields("address2").Value))
                        .set_TextMatrix(.Rows - 1, 5, IIf(IsDBNull(rsT.Fields("city").Value) = True, "", rsT.Fields("city").Value))
                        ' Gross is added to all three levels at once (type, party, grand). The
                        ' collected amount on the following lines is handled the same way with
                        ' GTotal4, 5 and 6.
                        .set_TextMatrix(.Rows - 1, 6, Format(rsT.Fields("gross").Value, "#0.00"))
                        GTotal1 = GTotal1 + (rsT.Fields("gross").Value)
                        GTotal2 = GTotal2 + (rsT.Fields("gross").Value)
                        GTotal3 = GTotal3 + (rsT.Fields("gross").Value)
                        .set_TextMatrix(.Rows - 1, 7, Format(rsT.Fields("camount").Value, "#0.00"))
                        GTotal4 = GTotal4 + (rsT.Fields("camount").Value)
                        GTotal5 = GTotal5 + (rsT.Fields("camount").Value)
                        GTotal6 = GTotal6 + (rsT.Fields("camount").Value)

                        ' Detail holds nine counts separated by single spaces, in denomination
                        ' order. Trim removes outer spaces so the first element is not empty. Two
                        ' spaces in a row would give an empty element, which Val reads as 0, and
                        ' would shift the later counts one column to the right.
                        DetailArr = Split(Trim(rsT.Fields("detail").Value), " ")
                        ' Element i goes to grid column 8+i and is added to counter i+1 at the
                        ' type, party and grand levels. The cell keeps the raw text while the
                        ' totals use its numeric value from Val.
                        .set_TextMatrix(.Rows - 1, 8, DetailArr(0))
                        itot1Leve = itot1Leve + Val(DetailArr(0))
                        ptot1Leve = ptot1Leve + Val(DetailArr(0))
                        gtot1Leve = gtot1Leve + Val(DetailArr(0))

                        .set_TextMatrix(.Rows - 1, 9, DetailArr(1))
                        itot2Leve = itot2Leve + Val(DetailArr(1))
                        ptot2Leve = ptot2Leve + Val(DetailArr(1))
                        gtot2Leve = gtot2Leve + Val(DetailArr(1))

                        .set_TextMatrix(.Rows - 1, 10, DetailArr(2))
                        itot3Leve = itot3Leve + Val(DetailArr(2))
                        ptot3Leve = ptot3Leve + Val(DetailArr(2))
                        gtot3Leve = gtot3Leve + Val(DetailArr(2))

                        .set_TextMatrix(.Rows - 1, 11, DetailArr(3))
                        itot4Leve = itot4Leve + Val(DetailArr(3))
                        ptot4Leve = ptot4Leve + Val(DetailArr(3))
                        gtot4Leve = gtot4Leve + Val(DetailArr(3))

                        .set_TextMatrix(.Rows - 1, 12, DetailArr(4))
                        itot5Leve = itot5Leve + Val(DetailArr(4))
                        ptot5Leve = ptot5Leve + Val(DetailArr(4))
                        gtot5Leve = gtot5Leve + Val(DetailArr(4))

                        .set_TextMatrix(.Rows - 1, 13, DetailArr(5))
                        itot6Leve = itot6Leve + Val(DetailArr(5))
                        ptot6Leve = ptot6Leve + Val(DetailArr(5))
                        gtot6Leve = gtot6Leve + Val(DetailArr(5))

                        .set_TextMatrix(.Rows - 1, 14, DetailArr(6))
                        itot7Leve = itot7Leve + Val(DetailArr(6))
                        ptot7Leve = ptot7Leve + Val(DetailArr(6))
                        gtot7Leve = gtot7Leve + Val(DetailArr(6))

                        .set_TextMatrix(.Rows - 1, 15, DetailArr(7))
                        itot8Leve = itot8Leve + Val(DetailArr(7))
                        ptot8Leve = ptot8Leve + Val(DetailArr(7))
                        gtot8Leve = gtot8Leve + Val(DetailArr(7))

                        .set_TextMatrix(.Rows - 1, 16, DetailArr(8))
                        itot9Leve = itot9Leve + Val(DetailArr(8))
                        ptot9Leve = ptot9Leve + Val(DetailArr(8))
                        gtot9Leve = gtot9Leve + Val(DetailArr(8))
                        stot1 = 0
                        ' The received value is the sum of each count times its note value. For
                        ' example, counts 2 1 3 0 0 0 0 0 4 give 2×1000 + 1×500 + 3×100 + 4×1 =
                        ' 2804.
                        stot1 = (Val(DetailArr(0)) * 1000) + (Val(DetailArr(1)) * 500) + (Val(DetailArr(2)) * 100) + (Val(DetailArr(3)) * 50) + (Val(DetailArr(4)) * 20) + (Val(DetailArr(5)) * 10) + (Val(DetailArr(6)) * 5) + (Val(DetailArr(7)) * 2) + (Val(DetailArr(8)) * 1)
                        .set_TextMatrix(.Rows - 1, 17, Format(stot1, "#0.00"))
                        ' The received value is added to the type, party and grand money totals.
                        sstot1 = sstot1 + stot1
                        sstot2 = sstot2 + stot1
                        sstot3 = sstot3 + stot1

                        ' A null or empty detailrefund jumps straight to the balance step. Columns
                        ' 18 to 27 of this row stay blank, and no refund totals change.
                        If IsDBNull(rsT.Fields("detailrefund").Value) = True Then GoTo skip1
                        If rsT.Fields("detailrefund").Value = "" Then GoTo skip1

                        ' The refund counts are parsed like Detail. Element i goes to column 18+i
                        ' and to counter i+10 at each level.
                        RefundArr = Split(Trim(rsT.Fields("detailrefund").Value), " ")
                        .set_TextMatrix(.Rows - 1, 18, RefundArr(0))
                        itot10Leve = itot10Leve + Val(RefundArr(0))
                        ptot10Leve = ptot10Leve + Val(RefundArr(0))
                        gtot10Leve = gtot10Leve + Val(RefundArr(0))

                        .set_TextMatrix(.Rows - 1, 19, RefundArr(1))
                        itot11Leve = itot11Leve + Val(RefundArr(1))
                        ptot11Leve = ptot11Leve + Val(RefundArr(1))
                        gtot11Leve = gtot11Leve + Val(RefundArr(1))

                        .set_TextMatrix(.Rows - 1, 20, RefundArr(2))
                        itot12Leve = itot12Leve + Val(RefundArr(2))
                        ptot12Leve = ptot12Leve + Val(RefundArr(2))
                        gtot12Leve = gtot12Leve + Val(RefundArr(2))

                        .set_TextMatrix(.Rows - 1, 21, RefundArr(3))
                        itot13Leve = itot13Leve + Val(RefundArr(3))
                        ptot13Leve = ptot13Leve + Val(RefundArr(3))
                        gtot13Leve = gtot13Leve + Val(RefundArr(3))

                        .set_TextMatrix(.Rows - 1, 22, RefundArr(4))
                        itot14Leve = itot14Leve + Val(RefundArr(4))
                        ptot14Leve = ptot14Leve + Val(RefundArr(4))
                        gtot14Leve = gtot14Leve + Val(RefundArr(4))

                        .set_TextMatrix(.Rows - 1, 23, RefundArr(5))
                        itot15Leve = itot15Leve + Val(RefundArr(5))
                        ptot15Leve = ptot15Leve + Val(RefundArr(5))
                        gtot15Leve = gtot15Leve + Val(RefundArr(5))

                        .set_TextMatrix(.Rows - 1, 24, RefundArr(6))
                        itot16Leve = itot16Leve + Val(RefundArr(6))
                        ptot16Leve = ptot16Leve + Val(RefundArr(6))
                        gtot16Leve = gtot16Leve + Val(RefundArr(6))

                        .set_TextMatrix(.Rows - 1, 25, RefundArr(7))
                        itot17Leve = itot17Leve + Val(RefundArr(7))
                        ptot17Leve = ptot17Leve + Val(RefundArr(7))
                        gtot17Leve = gtot17Leve + Val(RefundArr(7))

                        .set_TextMatrix(.Rows - 1, 26, RefundArr(8))
                        itot18Leve = itot18Leve + Val(RefundArr(8))
                        ptot18Leve = ptot18Leve + Val(RefundArr(8))
                        gtot18Leve = gtot18Leve + Val(RefundArr(8))

                        stot2 = 0
                        ' The refund value uses the same multipliers as the received value. For
                        ' example, counts 0 1 0 2 0 0 0 0 0 give 500 + 2×50 = 600.
                        stot2 = (Val(RefundArr(0)) * 1000) + (Val(RefundArr(1)) * 500) + (Val(RefundArr(2)) * 100) + (Val(RefundArr(3)) * 50) + (Val(RefundArr(4)) * 20) + (Val(RefundArr(5)) * 10) + (Val(RefundArr(6)) * 5) + (Val(RefundArr(7)) * 2) + (Val(RefundArr(8)) * 1)
                        .set_TextMatrix(.Rows - 1, 27, Format(stot2, "#0.00"))
                        sstot4 = sstot4 + stot2
                        sstot5 = sstot5 + stot2
                        sstot6 = sstot6 + stot2
' The balance reads the refund total back from column 27 of the current row instead of from stot2.
' When the refund step was skipped that cell is blank, so Val gives 0 and the balance equals the
' received value. For example, 2804 received with 600 refunded gives 2204.
skip1:
                        .set_TextMatrix(.Rows - 1, 28, Format(stot1 - Val(.get_TextMatrix(.Rows - 1, 27)), "#0.00"))
                        ' The same balance is added to the type, party and grand balance totals.
                        sstot7 = sstot7 + (stot1 - Val(.get_TextMatrix(.Rows - 1, 27)))
                        sstot8 = sstot8 + (stot1 - Val(.get_TextMatrix(.Rows - 1, 27)))
                        sstot9 = sstot9 + (stot1 - Val(.get_TextMatrix(.Rows - 1, 27)))
                        ' The group record counts go up once per detail row. They are used both as
                        ' the label numbers on total rows and as the threshold for writing a total
                        ' row.
                        TypeRecCnt = TypeRecCnt + 1
                        PartyRecCnt = PartyRecCnt + 1

                        ' The recordset advances before the group-end checks. Those checks need to
                        ' see the next record's keys to know whether the current group has just
                        ' ended.
                        rsT.MoveNext()

                        tempstr1 = ""
                        tempstr2 = ""
                        ' At end of file both peek values become empty strings. These can never
                        ' equal a real previous key, so the last open group is always closed.
                        If rsT.EOF = True Then
                            tempstr2 = ""
                            tempstr1 = ""
                        Else
                            tempstr2 = rsT.Fields("pname").Value
                            tempstr1 = rsT.Fields("invtype").Value
                        End If
                        g = 0
                        ' In type-only mode, a type total row is written when the next record's
                        ' invtype differs. It appears only if the group had more than one record,
                        ' so a single-record type gets no total row.
                        If SectionTot = True And Partywise = False Then
                            If PrevType <> tempstr1 Then
                                If TypeRecCnt > 1 Then
                                    .Rows = .Rows + 1
                                    ' The total row shows the record count in column 0, the type
                                    ' gross and collected amount in columns 6 and 7, the counters
                                    ' and money totals in their matching columns, and the balance
                                    ' total in column 28.
                                    .set_TextMatrix(.Rows - 1, 0, "Type Total: " & TypeRecCnt)
                                    .set_TextMatrix(.Rows - 1, 6, Format(GTotal1, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 7, Format(GTotal4, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 8, CStr(itot1Leve))
                                    .set_TextMatrix(.Rows - 1, 9, CStr(itot2Leve))
                                    .set_TextMatrix(.Rows - 1, 10, CStr(itot3Leve))
                                    .set_TextMatrix(.Rows - 1, 11, CStr(itot4Leve))
                                    .set_TextMatrix(.Rows - 1, 12, CStr(itot5Leve))
                                    .set_TextMatrix(.Rows - 1, 13, CStr(itot6Leve))
                                    .set_TextMatrix(.Rows - 1, 14, CStr(itot7Leve))
                                    .set_TextMatrix(.Rows - 1, 15, CStr(itot8Leve))
                                    .set_TextMatrix(.Rows - 1, 16, CStr(itot9Leve))
                                    .set_TextMatrix(.Rows - 1, 17, Format(sstot1, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 18, CStr(itot10Leve))
                                    .set_TextMatrix(.Rows - 1, 19, CStr(itot11Leve))
                                    .set_TextMatrix(.Rows - 1, 20, CStr(itot12Leve))
                                    .set_TextMatrix(.Rows - 1, 21, CStr(itot13Leve))
                                    .set_TextMatrix(.Rows - 1, 22, CStr(itot14Leve))
                                    .set_TextMatrix(.Rows - 1, 23, CStr(itot15Leve))
                                    .set_TextMatrix(.Rows - 1, 24, CStr(itot16Leve))
                                    .set_TextMatrix(.Rows - 1, 25, CStr(itot17Leve))
                                    .set_TextMatrix(.Rows - 1, 26, CStr(itot18Leve))
                                    .set_TextMatrix(.Rows - 1, 27, Format(sstot4, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 28, Format(sstot7, "#0.00"))
                                    .Row = .Rows - 1
                                    ' Every cell of the total row is set to bold, one column at a
                                    ' time, because the grid's cell formatting applies only to the
                                    ' current Row and Col.
                                    For g = 0 To .get_Cols - 1
                                        .Col = g
                                        .CellFontBold = True
                                    Next
                                    g = 0
                                End If
                            End If
                        ElseIf SectionTot = False And Partywise = True Then
                            ' In party-only mode, the party total row follows the same rules using
                            ' the party-level values. It is written only when the party had more
                            ' than one record.
                            If PrevParty <> tempstr2 Then
                                If PartyRecCnt > 1 Then
                                    .Rows = .Rows + 1
                                    .set_TextMatrix(.Rows - 1, 0, "Party Total: " & PartyRecCnt)
                                    .set_TextMatrix(.Rows - 1, 6, Format(GTotal2, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 7, Format(GTotal5, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 8, CStr(ptot1Leve))
                                    .set_TextMatrix(.Rows - 1, 9, CStr(ptot2Leve))
                                    .set_TextMatrix(.Rows - 1, 10, CStr(ptot3Leve))
                                    .set_TextMatrix(.Rows - 1, 11, CStr(ptot4Leve))
                                    .set_TextMatrix(.Rows - 1, 12, CStr(ptot5Leve))
                                    .set_TextMatrix(.Rows - 1, 13, CStr(ptot6Leve))
                                    .set_TextMatrix(.Rows - 1, 14, CStr(ptot7Leve))
                                    .set_TextMatrix(.Rows - 1, 15, CStr(ptot8Leve))
                                    .set_TextMatrix(.Rows - 1, 16, CStr(ptot9Leve))
                                    .set_TextMatrix(.Rows - 1, 17, Format(sstot2, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 18, CStr(ptot10Leve))
                                    .set_TextMatrix(.Rows - 1, 19, CStr(ptot11Leve))
                                    .set_TextMatrix(.Rows - 1, 20, CStr(ptot12Leve))
                                    .set_TextMatrix(.Rows - 1, 21, CStr(ptot13Leve))
                                    .set_TextMatrix(.Rows - 1, 22, CStr(ptot14Leve))
                                    .set_TextMatrix(.Rows - 1, 23, CStr(ptot15Leve))
                                    .set_TextMatrix(.Rows - 1, 24, CStr(ptot16Leve))
                                    .set_TextMatrix(.Rows - 1, 25, CStr(ptot17Leve))
                                    .set_TextMatrix(.Rows - 1, 26, CStr(ptot18Leve))
                                    .set_TextMatrix(.Rows - 1, 27, Format(sstot5, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 28, Format(sstot8, "#0.00"))
                                    .Row = .Rows - 1
                                    For g = 0 To .get_Cols - 1
                                        .Col = g
                                        .CellFontBold = True
                                    Next
                                    g = 0
                                End If
                            End If
                        ElseIf SectionTot = True And Partywise = True Then
                            ' In the combined mode the party total is written first, so it sits
                            ' inside its type group. It is set in italic instead of bold to keep
                            ' it apart from the type total that may follow.
                            If PrevParty <> tempstr2 Then
                                If PartyRecCnt > 1 Then
                                    .Rows = .Rows + 1
                                    .set_TextMatrix(.Rows - 1, 0, "Party Total: " & PartyRecCnt)
                                    .set_TextMatrix(.Rows - 1, 6, Format(GTotal2, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 7, Format(GTotal5, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 8, CStr(ptot1Leve))
                                    .set_TextMatrix(.Rows - 1, 9, CStr(ptot2Leve))
                                    .set_TextMatrix(.Rows - 1, 10, CStr(ptot3Leve))
                                    .set_TextMatrix(.Rows - 1, 11, CStr(ptot4Leve))
                                    .set_TextMatrix(.Rows - 1, 12, CStr(ptot5Leve))
                                    .set_TextMatrix(.Rows - 1, 13, CStr(ptot6Leve))
                                    .set_TextMatrix(.Rows - 1, 14, CStr(ptot7Leve))
                                    .set_TextMatrix(.Rows - 1, 15, CStr(ptot8Leve))
                                    .set_TextMatrix(.Rows - 1, 16, CStr(ptot9Leve))
                                    .set_TextMatrix(.Rows - 1, 17, Format(sstot2, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 18, CStr(ptot10Leve))
                                    .set_TextMatrix(.Rows - 1, 19, CStr(ptot11Leve))
                                    .set_TextMatrix(.Rows - 1, 20, CStr(ptot12Leve))
                                    .set_TextMatrix(.Rows - 1, 21, CStr(ptot13Leve))
                                    .set_TextMatrix(.Rows - 1, 22, CStr(ptot14Leve))
                                    .set_TextMatrix(.Rows - 1, 23, CStr(ptot15Leve))
                                    .set_TextMatrix(.Rows - 1, 24, CStr(ptot16Leve))
                                    .set_TextMatrix(.Rows - 1, 25, CStr(ptot17Leve))
                                    .set_TextMatrix(.Rows - 1, 26, CStr(ptot18Leve))
                                    .set_TextMatrix(.Rows - 1, 27, Format(sstot5, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 28, Format(sstot8, "#0.00"))
                                    .Row = .Rows - 1
                                    For g = 0 To .get_Cols - 1
                                        .Col = g
                                        .CellFontItalic = True
                                    Next
                                    g = 0
                                End If
                            End If
                            ' The combined-mode type total is written only when PartyCnt exceeds
                            ' 1, that is, when more than one party header has been counted since
                            ' the last reset. The label uses TypeRecCnt.
                            If PrevType <> tempstr1 Then
                                If PartyCnt > 1 Then
                                    .Rows = .Rows + 1
                                    .set_TextMatrix(.Rows - 1, 0, "Type Total: " & TypeRecCnt)
                                    .set_TextMatrix(.Rows - 1, 6, Format(GTotal1, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 7, Format(GTotal4, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 8, CStr(itot1Leve))
                                    .set_TextMatrix(.Rows - 1, 9, CStr(itot2Leve))
                                    .set_TextMatrix(.Rows - 1, 10, CStr(itot3Leve))
                                    .set_TextMatrix(.Rows - 1, 11, CStr(itot4Leve))
                                    .set_TextMatrix(.Rows - 1, 12, CStr(itot5Leve))
                                    .set_TextMatrix(.Rows - 1, 13, CStr(itot6Leve))
                                    .set_TextMatrix(.Rows - 1, 14, CStr(itot7Leve))
                                    .set_TextMatrix(.Rows - 1, 15, CStr(itot8Leve))
                                    .set_TextMatrix(.Rows - 1, 16, CStr(itot9Leve))
                                    .set_TextMatrix(.Rows - 1, 17, Format(sstot1, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 18, CStr(itot10Leve))
                                    .set_TextMatrix(.Rows - 1, 19, CStr(itot11Leve))
                                    .set_TextMatrix(.Rows - 1, 20, CStr(itot12Leve))
                                    .set_TextMatrix(.Rows - 1, 21, CStr(itot13Leve))
                                    .set_TextMatrix(.Rows - 1, 22, CStr(itot14Leve))
                                    .set_TextMatrix(.Rows - 1, 23, CStr(itot15Leve))
                                    .set_TextMatrix(.Rows - 1, 24, CStr(itot16Leve))
                                    .set_TextMatrix(.Rows - 1, 25, CStr(itot17Leve))
                                    .set_TextMatrix(.Rows - 1, 26, CStr(itot18Leve))
                                    .set_TextMatrix(.Rows - 1, 27, Format(sstot4, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 28, Format(sstot7, "#0.00"))
                                    .Row = .Rows - 1
                                    For g = 0 To .get_Cols - 1
                                        .Col = g
                                        .CellFontBold = True
                                    Next
                                    g = 0
                                    ' These counters are reset only inside this block. If no type
                                    ' total is written, PartyRecCnt, TypeRecCnt and PartyCnt keep
                                    ' counting into the next type.
                                    PartyRecCnt = 0
                                    TypeRecCnt = 0
                                    PartyCnt = 0
                                End If
                            End If
                        End If

                        If Val(messageval) > 0 Then rsT.Close()
                    End While


                End If

                ' The number shown on the grand total depends on the mode. It is the party header
                ' count in party-only mode, the type header count in either type mode, and the
                ' total record count in plain mode.
                GCount = 0

                If Partywise = True And SectionTot = False Then
                    GCount = PartyCnt
                ElseIf Partywise = False And SectionTot = True Then
                    GCount = TypeCnt
                ElseIf Partywise = True And SectionTot = True Then
                    GCount = TypeCnt
                Else
                    GCount = tempint
                End If

                ' A grand total is written only when GCount is above 1. A report with a single
                ' group or a single record ends without one.
                If GCount > 1 Then
                    ' Three rows are added and the totals go into the middle one, leaving an empty
                    ' row before and after the grand total.
                    .Rows = .Rows + 3
                    .set_TextMatrix(.Rows - 2, 0, "G Total: " & GCount)
                    .set_TextMatrix(.Rows - 2, 6, Format(GTotal3, "#0.00"))
                    .set_TextMatrix(.Rows - 2, 7, Format(GTotal6, "#0.00"))
                    .set_TextMatrix(.Rows - 2, 8, CStr(gtot1Leve))
                    .set_TextMatrix(.Rows - 2, 9, CStr(gtot2Leve))
                    .set_TextMatrix(.Rows - 2, 10, CStr(gtot3Leve))
                    .set_TextMatrix(.Rows - 2, 11, CStr(gtot4Leve))
                    .set_TextMatrix(.Rows - 2, 12, CStr(gtot5Leve))
                    .set_TextMatrix(.Rows - 2, 13, CStr(gtot6Leve))
                    .set_TextMatrix(.Rows - 2, 14, CStr(gtot7Leve))
                    .set_TextMatrix(.Rows - 2, 15, CStr(gtot8Leve))
                    .set_TextMatrix(.Rows - 2, 16, CStr(gtot9Leve))
                    .set_TextMatrix(.Rows - 2, 17, Format(sstot3, "#0.00"))
                    .set_TextMatrix(.Rows - 2, 18, CStr(gtot10Leve))
                    .set_TextMatrix(.Rows - 2, 19, CStr(gtot11Leve))
                    .set_TextMatrix(.Rows - 2, 20, CStr(gtot12Leve))
                    .set_TextMatrix(.Rows - 2, 21, CStr(gtot13Leve))
                    .set_TextMatrix(.Rows - 2, 22, CStr(gtot14Leve))
                    .set_TextMatrix(.Rows - 2, 23, CStr(gtot15Leve))
                    .set_TextMatrix(.Rows - 2, 24, CStr(gtot16Leve))
                    .set_TextMatrix(.Rows - 2, 25, CStr(gtot17Leve))
                    .set_TextMatrix(.Rows - 2, 26, CStr(gtot18Leve))
                    .set_TextMatrix(.Rows - 2, 27, Format(sstot6, "#0.00"))
                    .set_TextMatrix(.Rows - 2, 28, Format(sstot9, "#0.00"))
                    .Row = .Rows - 2

                    ' Columns 1 to 5 are skipped, so the bold and yellow highlight covers only
                    ' column 0 and the numeric columns 6 to 28.
                    For g = 0 To .get_Cols - 1
                        If g >= 1 And g <= 5 Then
                        Else
                            .Col = g
                            .CellFontBold = True
                            .CellBackColor = Color.Yellow
                        End If
                    Next

                End If

                ' Making row 0 fixed keeps the column captions visible while the grid scrolls.
                .FixedRows = 1
                .FixedCols = 0
                .Col = 0
                If Partywise = True Or SectionTot = True Then
                    ' In party modes the party name and address columns are hidden by setting
                    ' their width to 0. The party name already appears in each group header.
                    If Partywise = True Then
                        .set_ColWidth(2, 0)
                        .set_ColWidth(3, 0)
                        .set_ColWidth(4, 0)
                        .set_ColWidth(5, 0)
                    End If
                    ' In grouped modes the selection goes to row 2, skipping the empty spacer row
                    ' 1, when the grid has such a row. Otherwise it falls back to row 1.
                    If .Rows > 2 Then
                        .Row = 2
                    Else
                        .Row = 1
                    End If
                Else
                    .Row = 1
                End If
            End With

            ' A new bold Font is built from the label's current name and size, because a font's
            ' style cannot be changed on the existing object.
            .Label3.Font = New Font(.Label3.Font.name.ToString, CSng(.Label3.Font.size), FontStyle.Bold)
            ' The caption repeats the mode-specific report name with the date range in dd/MM/yy
            ' form.
            .Label3.Text = RptName + " from " + Format(cdt1, "dd/MM/yy") + " to " + Format(cdt2, "dd/MM/yy")
            .Text = "Currency Transaction Report"
            ' The progress handle from pmsSetProcess is closed before the connection, matching the
            ' order used on the early exit inside the loop.
            pmsCloseProcess(slevel)
            ' The connection is closed only if it is still open. This covers the case where
            ' Conn.Open failed and was skipped.
            If (Conn.State = ObjectStateEnum.adStateOpen) Then
                Conn.Close()
            End If
        End With
    End Sub

End Class
