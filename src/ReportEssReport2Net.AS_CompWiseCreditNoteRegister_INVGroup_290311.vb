Imports ADODB

Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Fills the caller's report form grid with a credit-note register for the period cdt1 to cdt2.
    ''' It builds one SQL statement that unions credit notes with sales returns (if SaleRet) and
    ''' transfer-out returns (if Tout), and sums the detail lines in the database. It then makes a
    ''' single pass over the sorted result, writing a heading row whenever company, party or note
    ''' status changes. Group totals are written by looking ahead one record. Finally it sets the
    ''' form caption and heading label and writes a usage log entry.
    ''' </summary>
    Public Sub AS_CompWiseCreditNoteRegister_INVGroup_290311(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, Optional ByVal SaleRet As Boolean = False, Optional ByVal Tout As Boolean = False, Optional ByVal PartyCode As String = "", Optional ByVal PartyName As String = "", Optional ByVal GroupBySupp As Boolean = False, Optional ByVal GroupByCompany As Boolean = False, Optional ByVal ProductCode As String = "", Optional ByVal ProductName As String = "", Optional ByVal CompCode As String = "", Optional ByVal pmsUseFastMode As Boolean = False)
        ' With On Error Resume Next, any failing statement below is skipped and execution
        ' continues at the next statement, so the method never raises to its caller. This covers
        ' the connection open, the queries and every grid call.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim cn As New Connection
        ' This one connection serves the main query and the per-row product lookups. It stays open
        ' until the end of the method, or until the user cancels through the progress window.
        cn.Open(constring)
        Dim GrandTotalWeight As Double, InvoiceTotalCases As Double, GrandTotalDifference As Double
        Dim StrHead As String, ProcStr1 As String
        Dim ProcStr2 As Integer, RowNo As Integer, Totalrecord As Integer
        Dim lngtmp As Long
        ' Totalqty, totalqtyf, Totalamt and Totaltaxamt are run-wide sums that no group break
        ' resets, and they feed the GRAND TOTAL row.
        Dim qtyfinal As Double, Totalamt As Double, Totaltaxamt As Double, totalqtyf As Double, Totalqty As Double
        Dim curPartyName As String, RecPartyName As String, invno As String, Invstatus As String
        ' CompCnt counts company headings; the grand total is written only when it exceeds one.
        Dim CompCnt As Double
        Dim RecCount As Long, RecPartyCnt As Long, RecordCnt As Long
        ' The Comp* sums belong to the current company and are zeroed each time a new company
        ' heading is written.
        Dim Compqty As Integer, Compqtyf As Integer
        Dim Compamt As Double, Comptaxamt As Double, TotalDiffFinal As Double
        Dim CompanyWiseCnt As Integer
        Dim CompanyWeight As Double
        ' The P* sums belong to the current party, or to the whole company when party grouping is
        ' off. They are zeroed at both company and party headings.
        Dim PQty As Integer, PQtyf As Integer
        Dim PAmount As Double, PTaxAmt As Double, PDiscountAmount As Double
        Dim SuppPartywiseCnt As Integer
        Dim PartyWeight As Double
        Dim innertout As String, innersales As String, OrderByStr As String, strcreditnote As String
        Dim SQLstring As String = ""
        Dim MainSqlstring As String = ""
        Dim crdit As String, sales As String, toutstr As String
        Dim InvType1 As String = ""
        Dim rs As ADODB.Recordset = New Recordset
        Dim frm_Report As Object = myform
        Dim invinclude1 As String = ""
        Dim invinclude2 As String = ""
        Dim invinclude3 As String = ""
        Dim invinclude4 As String = ""

        ' Three cells of the selection grid on the party form choose note statuses F, B and E; a
        ' cell equal to 1 means that status is wanted.
        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
            invinclude1 = "F"
        Else
            invinclude1 = ""
        End If
        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
            invinclude2 = "B"
        Else
            invinclude2 = ""
        End If
        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(3, 1) = 1 Then
            invinclude3 = "E"
        Else
            invinclude3 = ""
        End If
        ' Check1 asks for status P. When it is ticked it overrides the three grid choices, so the
        ' report then holds only P rows.
        If Sk_ModCusparty.SK_FrmCusparty.Check1.Checked = True Then
            invinclude4 = "P"
        Else
            invinclude4 = ""
        End If

        ' InvType1 becomes a quoted, comma-separated list for an SQL IN clause. For example, grid
        ' rows 1 and 3 ticked with Check1 clear gives 'F','E'. With nothing chosen it stays empty,
        ' which later switches the filter to every status except P.
        If invinclude4 <> "" Then
            InvType1 = "'" & invinclude4 & "'"
        Else
            InvType1 = ""
            ' Each branch adds a leading comma only when the list already has an entry, so the
            ' list never starts or ends with a comma.
            If invinclude1 <> "" Then
                If InvType1 = "" Then
                    InvType1 = "'" & invinclude1 & "'"
                Else
                    InvType1 = InvType1 & ",'" & invinclude1 & "'"
                End If
            End If
            If invinclude2 <> "" Then
                If InvType1 = "" Then
                    InvType1 = "'" & invinclude2 & "'"
                Else
                    InvType1 = InvType1 & ",'" & invinclude2 & "'"
                End If
            End If
            If invinclude3 <> "" Then
                If InvType1 = "" Then
                    InvType1 = "'" & invinclude3 & "'"
                Else
                    InvType1 = InvType1 & ",'" & invinclude3 & "'"
                End If
            End If
        End If

        ' Header row 0 is laid out first. Setting Rows = 2 discards any earlier report and leaves
        ' one empty row 1, after which all later rows are appended.
        With frm_Report.MSHFlexGrid1
            ' The two extra columns for invoice number and date exist only when grouping by
            ' supplier.
            If GroupBySupp = True Then
                .set_Cols(17)
            Else
                .set_Cols(15)
            End If
            .Rows = 2
            .set_TextMatrix(0, 0, "COMPANY / PRODUCT ")
            .set_ColWidth(0, "2500")
            ' In the flex grid, alignment 1 is left-center and 7 is right-center, so text columns
            ' sit left and numeric columns sit right.
            .set_ColAlignment(0, 1)
            .set_ColAlignmentFixed(0, 1)

            .set_TextMatrix(0, 1, "PNO")
            .set_ColWidth(1, "1000")
            .set_ColAlignment(1, 1)
            .set_ColAlignmentFixed(1, 1)

            .set_TextMatrix(0, 2, "NO")
            .set_ColWidth(2, "1800")
            .set_ColAlignment(2, 1)
            .set_ColAlignmentFixed(2, 1)

            .set_TextMatrix(0, 3, "DATE")
            .set_ColWidth(3, "1100")
            .set_ColAlignment(3, 1)
            .set_ColAlignmentFixed(3, 1)

            .set_TextMatrix(0, 4, "PARTY NAME")
            .set_ColWidth(4, "2500")
            .set_ColAlignment(4, 1)
            .set_ColAlignmentFixed(4, 1)

            .set_TextMatrix(0, 5, "QTY")
            .set_ColWidth(5, "1000")
            .set_ColAlignment(5, 7)
            .set_ColAlignmentFixed(5, 7)

            .set_TextMatrix(0, 6, "FREE")
            .set_ColWidth(6, "1000")
            .set_ColAlignment(6, 7)
            .set_ColAlignmentFixed(6, 7)

            .set_TextMatrix(0, 7, "AMT")
            .set_ColWidth(7, "1500")
            .set_ColAlignment(7, 7)
            .set_ColAlignmentFixed(7, 7)

            .set_TextMatrix(0, 8, "MRP")
            .set_ColWidth(8, "1500")
            .set_ColAlignment(8, 7)
            .set_ColAlignmentFixed(8, 7)

            .set_TextMatrix(0, 9, "RATE-1")
            .set_ColWidth(9, "1500")
            .set_ColAlignment(9, 7)
            .set_ColAlignmentFixed(9, 7)

            .set_TextMatrix(0, 10, "RATE-2")
            .set_ColWidth(10, "1500")
            .set_ColAlignment(10, 7)
            .set_ColAlignmentFixed(10, 7)

            .set_TextMatrix(0, 11, "TAX")
            .set_ColWidth(11, "1200")
            .set_ColAlignment(11, 7)
            .set_ColAlignmentFixed(11, 7)

            .set_TextMatrix(0, 12, "AMT DIFF")
            .set_ColWidth(12, "1500")
            .set_ColAlignment(12, 7)
            .set_ColAlignmentFixed(12, 7)

            .set_TextMatrix(0, 13, "CASES")
            .set_ColWidth(13, "800")
            .set_ColAlignment(13, 1)
            .set_ColAlignmentFixed(13, 1)

            .set_TextMatrix(0, 14, "WEIGHT")
            .set_ColWidth(14, "1500")
            .set_ColAlignment(14, 7)
            .set_ColAlignmentFixed(14, 7)

            If GroupBySupp = True Then
                .set_TextMatrix(0, 15, "INV NO")
                .set_ColWidth(15, "1200")
                .set_ColAlignment(15, 1)
                .set_ColAlignmentFixed(15, 1)

                .set_TextMatrix(0, 16, "INV DATE")
                .set_ColWidth(16, "1100")
                .set_ColAlignment(16, 1)
                .set_ColAlignmentFixed(16, 1)
            End If

            ' Each source table gets one WHERE fragment of the same pattern: a date range as
            ' Access-style #MM/dd/yy# literals, then product, status and party filters. The
            ' backslashes in the format string keep a literal slash whatever the locale separator,
            ' so 5 March 2011 becomes #03/05/11#. ProductCode and PartyCode are pasted verbatim
            ' inside IN (...), so the caller must pass ready-made comma-separated lists.
            If InvType1 <> "" Then
                crdit = " where credit.creditdate between #" & Format(cdt1, "MM\/dd\/yy") & "# and #" & Format(cdt2, "MM\/dd\/yy") & "# and creditdetail.pno1 in (" & ProductCode & ") AND creditdetail.status in (" & InvType1 & ")  and credit.pcode in (" & PartyCode & ")"
                sales = " where sale.invdate between #" & Format(cdt1, "MM\/dd\/yy") & "# and #" & Format(cdt2, "MM\/dd\/yy") & "# and salesreturndetail.pno1 in (" & ProductCode & ") AND salesreturndetail.status in (" & InvType1 & ")  and sale.pcode in (" & PartyCode & ")"
                toutstr = " where transferout.invdate between #" & Format(cdt1, "MM\/dd\/yy") & "# and #" & Format(cdt2, "MM\/dd\/yy") & "# and toutreturndetail.pno1 in (" & ProductCode & ") AND toutreturndetail.status in (" & InvType1 & ")  and transferout.pcode in (" & PartyCode & ")"
            Else
                ' With no status chosen, every status except P is included for all three sources.
                crdit = " where credit.creditdate between #" & Format(cdt1, "MM\/dd\/yy") & "# and #" & Format(cdt2, "MM\/dd\/yy") & "# and creditdetail.pno1 in (" & ProductCode & ") AND creditdetail.status <>'P' and credit.pcode in (" & PartyCode & ")"
                sales = " where sale.invdate between #" & Format(cdt1, "MM\/dd\/yy") & "# and #" & Format(cdt2, "MM\/dd\/yy") & "# and salesreturndetail.pno1 in (" & ProductCode & ") AND salesreturndetail.status <>'P'  and sale.pcode in (" & PartyCode & ")"
                toutstr = " where transferout.invdate between #" & Format(cdt1, "MM\/dd\/yy") & "# and #" & Format(cdt2, "MM\/dd\/yy") & "# and toutreturndetail.pno1 in (" & ProductCode & ") AND toutreturndetail.status <>'P'  and transferout.pcode in (" & PartyCode & ")"
            End If

            ' Credit notes are always in the report, and their numbers get a CDT- prefix so they
            ' stay distinct from the return sources in the combined list. The company name comes
            ' through product.company, while party_1 supplies the customer from the note header.
            ' CompCode is another verbatim IN list.
            MainSqlstring = "SELECT [product].[pname],[product].[pno],[product].[pno1],party_1.pname as PartyName, 'CDT-' + creditdetail.creditno as InvNo, credit.creditdate as InvDate,creditdetail.quantity,  party.pname AS CompanyName, creditdetail.status, creditdetail.mrp, creditdetail.rate1,  creditdetail.rate2, creditdetail.taxamount , creditdetail.amount, creditdetail.discount,  creditdetail.discountper,creditdetail.quantityfree, credit.creditno as INo, credit.creditdate as IDate " & _
                            " FROM ((((product LEFT OUTER JOIN party ON [product].[company] = party.pcode) RIGHT OUTER JOIN creditdetail ON [product].[pno1] = creditdetail.pno1) RIGHT OUTER JOIN credit ON creditdetail.creditno = credit.creditno) LEFT JOIN party AS party_1 ON credit.pcode = party_1.pcode) " & _
                            crdit & " and [product].[company] in (" & CompCode & ")"
            innersales = ""
            innertout = ""

            ' Sales returns join the union only when SaleRet is set. Their numbers carry a
            ' SALERET- prefix, and the date filter and header columns come from the sale row
            ' matched on creditno = invno.
            If SaleRet = True Then
                innersales = "Union All SELECT [product].[pname],[product].[pno],[product].[pno1], party_1.pname as PartyName, 'SALERET-' + salesReturnDetail.creditno as InvNo, sale.invdate as InvDate, salesReturnDetail.quantity,  party.pname AS CompanyName,  salesReturnDetail.status, salesReturnDetail.mrp, salesReturnDetail.rate1, salesReturnDetail.rate2,  salesReturnDetail.taxamount , salesReturnDetail.amount, salesReturnDetail.discount, salesReturnDetail.discountper,salesReturnDetail.quantityfree, sale.invno as INo, sale.Invdate as IDate " & _
                        "FROM ((((product LEFT OUTER JOIN party ON [product].[company] = party.pcode) RIGHT OUTER JOIN salesReturnDetail ON [product].[pno1] = salesReturnDetail.pno1) RIGHT OUTER JOIN Sale ON salesReturnDetail.creditno = Sale.invno) LEFT JOIN party AS party_1 ON sale.pcode = party_1.pcode) " & _
                        sales & " and [product].[company] in (" & CompCode & ")"
            End If
            ' Transfer-out returns join only when Tout is set, with a TOUTRET- prefix. Every union
            ' branch must keep the same column count and order as the credit-note SELECT, because
            ' the outer query reads them by position.
            If Tout = True Then
                innertout = "Union All SELECT [product].[pname],[product].[pno],[product].[pno1], party_1.pname as PartyName, 'TOUTRET-' +  toutReturnDetail.creditno as InvNo, transferout.invdate as InvDate, ToutReturnDetail.quantity, party.pname AS CompanyName,  ToutReturnDetail.status, ToutReturnDetail.mrp, ToutReturnDetail.rate1, ToutReturnDetail.rate2,  ToutReturnDetail.taxamount , ToutReturnDetail.amount, ToutReturnDetail.discount, ToutReturnDetail.discountper,ToutReturnDetail.quantityfree, Transferout.InvNo as INo, Transferout.InvDate as IDate " & _
                        " FROM ((((product LEFT OUTER JOIN party ON [product].[company] = party.pcode) RIGHT OUTER JOIN ToutReturnDetail ON [product].[pno1] = ToutReturnDetail.pno1) RIGHT OUTER JOIN transferout ON ToutReturnDetail.creditno= transferout.invno) LEFT JOIN party AS party_1 ON transferout.pcode = party_1.pcode) " & _
                        toutstr & " and [product].[company] in (" & CompCode & ")"
            End If

            ' The loop detects group breaks by comparing neighbouring rows. This ordering is what
            ' makes each company, party and status form one contiguous block, and party is placed
            ' second only when party grouping is on.
            If GroupByCompany = True Then
                OrderByStr = "Order by Maintable.CompanyName,MainTable.PartyName,MainTable.status, MainTable.invno,maintable.invdate"
            Else
                OrderByStr = "Order by Maintable.companyname, MainTable.status, MainTable.invno,maintable.invdate"
            End If

            ' The outer query collapses detail lines that agree on product, note, party, company,
            ' status, MRP and both rates into one row, summing quantity, free quantity, tax and
            ' amount. Example: two lines of one product on CDT-15 at equal rates with quantities 4
            ' and 6 become one row of 10.
            SQLstring = "SELECT pname, pno, pno1, PartyName, InvNo, InvDate, SUM(quantity) AS quantity, CompanyName, status, mrp, " & _
                        " rate1, rate2, SUM(taxamount) AS taxamount, SUM(amount) AS amount, SUM(quantityfree) AS quantityfree from (" & _
                        MainSqlstring & " " & innersales & " " & innertout & ") MainTable " & _
                        "GROUP BY pname, pno, pno1, PartyName, InvNo, InvDate, CompanyName, status, mrp, rate1, rate2 " & _
                        OrderByStr

            rs = Nothing
            rs = New ADODB.Recordset
            ' A static cursor is used because RecordCount and AbsolutePosition are read below; a
            ' forward-only cursor would not give a usable record count.
            rs.Open(SQLstring, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            ' With no rows, the grid keeps only its header and one empty row, and no totals are
            ' written.
            If rs.RecordCount > 0 Then
                ' RecPartyName holds the current company, curPartyName the current party and
                ' strcreditnote the current status. An empty value forces a heading on the next
                ' row.
                Invstatus = ""
                invno = ""
                strcreditnote = ""
                curPartyName = ""
                RecPartyName = ""
                PartyWeight = 0
                GrandTotalWeight = 0
                CompanyWeight = 0
                curPartyName = ""
                RecPartyName = ""
                RecordCnt = 0
                CompCnt = 0
                RecPartyCnt = 0

                RecCount = rs.RecordCount

                ' In fast mode, painting is switched off while rows are added. It is switched back
                ' on after the loop or on cancel.
                If pmsUseFastMode Then .Redraw = False
                Do While Not rs.EOF
                    ' AbsolutePosition is 1-based, so the first record opens the progress window
                    ' with the heading text, and later records poll it for cancellation.
                    Totalrecord = rs.AbsolutePosition
                    lngtmp = Totalrecord

                    StrHead = " Product Company Wise, Breakage Expiry From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    If Val(lngtmp) = 1 Then
                        ProcStr2 = pmsSetProcess("Please Wait !!! Preparing Report.....", StrHead)
                    Else
                        ' In fast mode the cancel check runs only on every 25th record and on the
                        ' last one; with 60 records it runs at 25, 50 and 60. Other records jump
                        ' straight to the row-writing code.
                        If pmsUseFastMode AndAlso Val(lngtmp) Mod 25 <> 0 AndAlso Val(lngtmp) <> Val(rs.RecordCount) Then GoTo ProcLoop
                        ' When pmsProcessStatus returns true, the report stops where it is. Redraw
                        ' is restored, the recordset, connection and progress window are closed,
                        ' and the method returns with the rows written so far left in the grid.
                        If pmsProcessStatus(ProcStr2, "") Then
                            If pmsUseFastMode Then .Redraw = True
                            rs.Close()
                            cn.Close()
                            pmsCloseProcess(ProcStr2)
                            Exit Sub
                        End If
                    End If

ProcLoop:

                    ProcStr1 = "Gathering Information....."
                    ' RowNo counts detail rows over the whole run and becomes the count shown on
                    ' the GRAND TOTAL line.
                    RowNo = RowNo + 1

                    ' A new company starts a yellow bold heading and zeros every company and party
                    ' accumulator. Clearing curPartyName and strcreditnote forces fresh party and
                    ' status headings under it, even when they equal the previous company's last
                    ' ones.
                    If (RecPartyName = "" Or RecPartyName <> rs.Fields("companyname").Value) Then
                        .Rows = .Rows + 1
                        .set_TextMatrix(.Rows - 1, 0, rs.Fields("companyname").Value)
                        RecPartyName = rs.Fields("companyname").Value
                        PQty = 0
                        PQtyf = 0
                        PAmount = 0
                        PTaxAmt = 0
                        PDiscountAmount = 0
                        SuppPartywiseCnt = 0
                        PartyWeight = 0
                        Compqty = 0
                        Compqtyf = 0
                        Compamt = 0
                        Comptaxamt = 0
                        InvoiceTotalCases = 0
                        CompanyWiseCnt = 0
                        CompanyWeight = 0
                        TotalDiffFinal = 0
                        .Row = .Rows - 1
                        .col = 0
                        .CellBackColor = Color.Yellow
                        .CellFontBold = True
                        RecordCnt = 0
                        curPartyName = ""
                        strcreditnote = ""
                        CompCnt = CompCnt + 1
                        RecPartyCnt = 0
                    End If

                    ' Party headings appear only with party grouping, since only then is the data
                    ' sorted by party within each company. Each one zeros the party sums and
                    ' counts the party in RecPartyCnt. It also clears strcreditnote so the status
                    ' heading repeats under each party.
                    If GroupByCompany = True Then
                        If (curPartyName = "" Or curPartyName <> rs.Fields("partyname").Value) Then
                            .Rows = .Rows + 1
                            .set_TextMatrix(.Rows - 1, 0, rs.Fields("partyname").Value)
                            curPartyName = rs.Fields("partyname").Value
                            PQty = 0
                            PQtyf = 0
                            PAmount = 0
                            PTaxAmt = 0
                            PDiscountAmount = 0
                            PartyWeight = 0
                            .Row = .Rows - 1
                            .col = 0
                            .CellFontItalic = True
                            .CellBackColor = Color.Yellow
                            RecPartyCnt = RecPartyCnt + 1
                            SuppPartywiseCnt = 0
                            RecordCnt = 0
                            strcreditnote = ""
                        End If
                    End If

                    ' A bold status heading is written whenever the status differs from the
                    ' previous row's, naming the note type: E as EXPIRED, B as BREAKAGE, F as SALE
                    ' RETURN and P as PRICE DIFF.
                    If strcreditnote = "" Or strcreditnote <> rs.Fields("status").Value Then

                        Invstatus = rs.Fields("Status").Value
                        If Invstatus = "E" Then
                            invno = "EXPIRED"
                        End If

                        If Invstatus = "B" Then
                            invno = "BREAKAGE"
                        End If

                        If Invstatus = "F" Then
                            invno = "SALE RETURN"
                        End If

                        If Invstatus = "P" Then
                            invno = "PRICE DIFF"
                        End If

                        .Rows = .Rows + 1
                        .set_TextMatrix(.Rows - 1, 0, invno)
                        .Row = .Rows - 1
                        .col = 0
                        .CellFontBold = True
                        strcreditnote = rs.Fields("status").Value
                    End If

                    .Rows = .Rows + 1
                    ' Column 0 shows the product name and pno1 joined by a hyphen; a database null
                    ' in pno shows as a blank cell.
                    .set_TextMatrix(.Rows - 1, 0, rs.Fields("pname").Value & "-" & rs.Fields("pno1").Value)
                    .set_TextMatrix(.Rows - 1, 1, IIf(IsDBNull(rs.Fields("pno").Value), "", rs.Fields("pno").Value))

                    Dim invno1 As String = ""
                    .set_TextMatrix(.Rows - 1, 2, rs.Fields("InvNo").Value)
                    invno1 = rs.Fields("InvNo").Value

                    ' The note date is shown as dd/MM/yy, the same style used in the report
                    ' heading.
                    .set_TextMatrix(.Rows - 1, 3, Format(rs.Fields("InvDate").Value, "dd/MM/yy"))
                    Dim invdate1 As String = ""
                    invdate1 = rs.Fields("InvDate").Value

                    .set_TextMatrix(.Rows - 1, 4, rs.Fields("PartyName").Value)
                    ' Quantities that are not positive show as blank, yet every value is still
                    ' added to the company, party and run totals.
                    .set_TextMatrix(.Rows - 1, 5, IIf(rs.Fields("quantity").Value > 0, rs.Fields("quantity").Value, ""))
                    Compqty = Compqty + rs.Fields("quantity").Value
                    PQty = PQty + rs.Fields("quantity").Value
                    Totalqty = Totalqty + rs.Fields("quantity").Value
                    qtyfinal = qtyfinal + rs.Fields("quantity").Value

                    .set_TextMatrix(.Rows - 1, 6, IIf(rs.Fields("quantityfree").Value > 0, rs.Fields("quantityfree").Value, ""))
                    Compqtyf = Compqtyf + rs.Fields("quantityfree").Value
                    PQtyf = PQtyf + rs.Fields("quantityfree").Value
                    totalqtyf = totalqtyf + rs.Fields("quantityfree").Value

                    ' Money columns use #0.00, so 12.5 shows as 12.50, and they follow the same
                    ' blank-when-not-positive rule.
                    .set_TextMatrix(.Rows - 1, 7, IIf(rs.Fields("amount").Value > 0, Format(rs.Fields("amount").Value, "#0.00"), ""))
                    Compamt = Compamt + rs.Fields("amount").Value
                    PAmount = PAmount + rs.Fields("amount").Value
                    Totalamt = Totalamt + rs.Fields("amount").Value

                    .set_TextMatrix(.Rows - 1, 8, IIf(rs.Fields("mrp").Value > 0, Format(rs.Fields("mrp").Value, "#0.00"), ""))
                    .set_TextMatrix(.Rows - 1, 9, IIf(rs.Fields("rate1").Value > 0, Format(rs.Fields("rate1").Value, "#0.00"), ""))
                    .set_TextMatrix(.Rows - 1, 10, IIf(rs.Fields("rate2").Value > 0, Format(rs.Fields("rate2").Value, "#0.00"), ""))
                    .set_TextMatrix(.Rows - 1, 11, IIf(rs.Fields("taxamount").Value > 0, Format(rs.Fields("taxamount").Value, "#0.00"), ""))
                    Comptaxamt = Comptaxamt + rs.Fields("taxamount").Value
                    PTaxAmt = PTaxAmt + rs.Fields("taxamount").Value
                    Totaltaxamt = Totaltaxamt + rs.Fields("taxamount").Value

                    ' The amount difference is filled only when rate2 is positive, as rate1 ×
                    ' quantity − rate2 × quantity. Example: rate1 10, rate2 8 and quantity 5 give
                    ' 50 − 40 = 10.00, which is added to the party, company and grand differences.
                    If rs.Fields("rate2").Value > 0 Then
                        Dim Dif As Double = 0

                        Dif = ((rs.Fields("rate1").Value * rs.Fields("quantity").Value) - (rs.Fields("rate2").Value * rs.Fields("quantity").Value))

                        .set_TextMatrix(.Rows - 1, 12, Format(Dif, "#0.00"))
                        PDiscountAmount = PDiscountAmount + Dif
                        TotalDiffFinal = TotalDiffFinal + Dif
                        GrandTotalDifference = GrandTotalDifference + Dif
                    End If

                    ' For each row, a second query on the shared connection reads the product's
                    ' weight and case size. pno1 is pasted without quotes, so it must be a numeric
                    ' value for the statement to be valid.
                    Dim ds As New ADODB.Recordset
                    Dim strSql As String = ""
                    strSql = "Select weight,noofcase from product where pno1=" & rs.Fields("pno1").Value
                    If ds.State = 1 Then ds.Close()
                    ds.Open(strSql, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                    If ds.RecordCount > 0 Then
                        ' Case figures need a positive case size. A null or zero noofcase leaves
                        ' CASES and WEIGHT blank, which also keeps the division and Mod below away
                        ' from zero.
                        If IIf(IsDBNull(ds.Fields("noofcase").Value), 0, ds.Fields("noofcase").Value) > 0 Then
                            Dim int1 As Integer
                            Dim Int2 As Integer
                            ' Cases are shown as whole cases and loose units. Example: quantity 27
                            ' with 12 per case gives 27 \ 12 = 2 and 27 Mod 12 = 3, shown as 2-3.
                            int1 = rs.Fields("quantity").Value \ ds.Fields("noofcase").Value
                            Int2 = rs.Fields("quantity").Value Mod ds.Fields("noofcase").Value
                            .set_TextMatrix(.Rows - 1, 13, int1 & "-" & Int2)
                            If ds.Fields("weight").Value > 0 Then
                                ' Weight is quantity × unit weight, so 27 × 0.5 gives 13.5; it is
                                ' written only when the unit weight is positive.
                                .set_TextMatrix(.Rows - 1, 14, CStr(rs.Fields("quantity").Value * ds.Fields("weight").Value))
                            End If
                        End If
                    End If
                    If ds.State = ADODB.ObjectStateEnum.adStateOpen Then ds.Close()
                    ' The three weight sums read back the WEIGHT cell just written. Val of a blank
                    ' cell is 0, so rows without a weight add nothing.
                    PartyWeight = PartyWeight + Val(.get_TextMatrix(.Rows - 1, 14))
                    GrandTotalWeight = GrandTotalWeight + Val(.get_TextMatrix(.Rows - 1, 14))
                    CompanyWeight = CompanyWeight + Val(.get_TextMatrix(.Rows - 1, 14))

                    ' These count the rows of the current group. RecordCnt and SuppPartywiseCnt
                    ' restart at party or company headings, while CompanyWiseCnt restarts only at
                    ' company headings.
                    RecordCnt = RecordCnt + 1
                    CompanyWiseCnt = CompanyWiseCnt + 1
                    SuppPartywiseCnt = SuppPartywiseCnt + 1
                    ' After the move, the next row's party and company are peeked to decide
                    ' whether the current group ends here. At end of data both are empty, so the
                    ' open groups close on the last row.
                    rs.MoveNext()

                    Dim strsupplier As String
                    Dim strinvoice As String
                    If rs.EOF = True Then
                        strsupplier = ""
                        strinvoice = ""
                    Else
                        strsupplier = rs.Fields("partyname").Value
                        strinvoice = rs.Fields("companyname").Value
                    End If
                    ' With party grouping, a company change adds a blank row and then the party
                    ' total. The total is written only if the party had more than one row, so a
                    ' single-row party gets no total line.
                    If GroupByCompany = True Then
                        If strinvoice <> RecPartyName Then

                            .Rows = .Rows + 1
                            ' This test is true for any value, so on a company change only the row
                            ' count decides whether the party total appears.
                            If (strsupplier <> curPartyName Or strsupplier = curPartyName) Then
                                If SuppPartywiseCnt > 1 Then
                                    .Rows = .Rows + 1
                                    .row = .Rows - 1
                                    .col = 0
                                    .cellbackcolor = Color.Yellow
                                    .set_TextMatrix(.Rows - 1, 0, "PARTY TOTAL : " & SuppPartywiseCnt)
                                    .row = .Rows - 1
                                    .col = 5
                                    .cellbackcolor = Color.Yellow
                                    .set_TextMatrix(.Rows - 1, 5, CStr(PQty))
                                    .row = .Rows - 1
                                    .col = 6
                                    .cellbackcolor = Color.Yellow
                                    .set_TextMatrix(.Rows - 1, 6, CStr(PQtyf))
                                    .row = .Rows - 1
                                    .col = 7
                                    .cellbackcolor = Color.Yellow
                                    .set_TextMatrix(.Rows - 1, 7, Format(PAmount, "#0.00"))
                                    .row = .Rows - 1
                                    .col = 11
                                    .cellbackcolor = Color.Yellow
                                    .set_TextMatrix(.Rows - 1, 11, Format(PTaxAmt, "#0.00"))
                                    .row = .Rows - 1
                                    .col = 12
                                    .cellbackcolor = Color.Yellow
                                    .set_TextMatrix(.Rows - 1, 12, Format(PDiscountAmount, "#0.00"))
                                    .row = .Rows - 1
                                    .col = 14
                                    .cellbackcolor = Color.Yellow
                                    .set_TextMatrix(.Rows - 1, 14, CStr(PartyWeight))
                                    ' Rows grows by one after each total, leaving a blank
                                    ' separator line. The italic and bold settings act on
                                    ' whichever cell .Row and .col point at when they are set.
                                    .Rows = .Rows + 1
                                    .col = 0
                                    .CellFontItalic = True
                                    .col = 5
                                    .CellFontItalic = True
                                    .CellFontBold = True
                                    .col = 6
                                    .CellFontItalic = True
                                    .col = 7
                                    .CellFontItalic = True
                                    .col = 12
                                    .CellFontItalic = True
                                    .col = 11
                                    .CellFontItalic = True
                                    .col = 12
                                    .CellFontItalic = True
                                    .col = 14
                                    .CellFontItalic = True
                                End If
                            End If
                        Else
                            ' Within the same company, a party change closes the previous party
                            ' with a total, again only if it had more than one row. Unlike the
                            ' company-change path, these total cells are not coloured yellow.
                            If strsupplier <> curPartyName Then
                                If SuppPartywiseCnt > 1 Then
                                    .Rows = .Rows + 1
                                    .set_TextMatrix(.Rows - 1, 0, "PARTY TOTAL : " & SuppPartywiseCnt)
                                    .set_TextMatrix(.Rows - 1, 5, CStr(PQty))
                                    .set_TextMatrix(.Rows - 1, 6, CStr(PQtyf))
                                    .set_TextMatrix(.Rows - 1, 7, Format(PAmount, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 11, Format(PTaxAmt, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 12, Format(PDiscountAmount, "#0.00"))
                                    .set_TextMatrix(.Rows - 1, 14, CStr(PartyWeight))

                                    .Rows = .Rows + 1
                                    .col = 0
                                    .CellFontItalic = True
                                    .col = 5
                                    .CellFontItalic = True
                                    .CellFontBold = True
                                    .col = 6
                                    .CellFontItalic = True
                                    .col = 7
                                    .CellFontItalic = True
                                    .col = 12
                                    .CellFontItalic = True
                                    .col = 11
                                    .CellFontItalic = True
                                    .col = 12
                                    .CellFontItalic = True
                                    .col = 14
                                    .CellFontItalic = True
                                End If
                            End If
                        End If
                    End If

                    ' The company total is written at a company change. With party grouping it
                    ' needs more than one party in the company; otherwise it needs more than one
                    ' detail row. Its label shows CompanyWiseCnt, the number of detail rows in
                    ' that company.
                    If strinvoice <> RecPartyName Then
                        If GroupByCompany = True Then
                            If RecPartyCnt > 1 Then
                                .Rows = .Rows + 1
                                .set_TextMatrix(.Rows - 1, 0, "COMPANY TOTAL : " & CompanyWiseCnt)
                                .set_TextMatrix(.Rows - 1, 5, CStr(Compqty))
                                .set_TextMatrix(.Rows - 1, 6, CStr(Compqtyf))
                                .set_TextMatrix(.Rows - 1, 7, Format(Compamt, "#0.00"))
                                .set_TextMatrix(.Rows - 1, 11, Format(Comptaxamt, "#0.00"))
                                .set_TextMatrix(.Rows - 1, 12, Format(TotalDiffFinal, "#0.00"))
                                .set_TextMatrix(.Rows - 1, 14, CStr(CompanyWeight))
                                .Rows = .Rows + 1
                                .col = 0
                                .CellFontBold = True
                                .col = 5
                                .CellFontBold = True
                                .col = 6
                                .CellFontBold = True
                                .col = 7
                                .CellFontBold = True
                                .col = 12
                                .CellFontBold = True
                                .col = 11
                                .CellFontBold = True
                                .col = 12
                                .CellFontBold = True
                                .col = 14
                                .CellFontBold = True
                            End If
                        Else
                            If CompanyWiseCnt > 1 Then
                                .Rows = .Rows + 1
                                .set_TextMatrix(.Rows - 1, 0, "COMPANY TOTAL : " & CompanyWiseCnt)
                                .set_TextMatrix(.Rows - 1, 5, CStr(Compqty))
                                .set_TextMatrix(.Rows - 1, 6, CStr(Compqtyf))
                                .set_TextMatrix(.Rows - 1, 7, Format(Compamt, "#0.00"))
                                .set_TextMatrix(.Rows - 1, 11, Format(Comptaxamt, "#0.00"))
                                .set_TextMatrix(.Rows - 1, 12, Format(TotalDiffFinal, "#0.00"))
                                .set_TextMatrix(.Rows - 1, 14, CStr(CompanyWeight))
                                .Rows = .Rows + 1
                                .col = 0
                                .CellFontBold = True
                                .col = 5
                                .CellFontBold = True
                                .col = 6
                                .CellFontBold = True
                                .col = 7
                                .CellFontBold = True
                                .col = 12
                                .CellFontBold = True
                                .col = 11
                                .CellFontBold = True
                                .col = 12
                                .CellFontBold = True
                                .col = 14
                                .CellFontBold = True
                            End If
                        End If
                    End If
                Loop

                If pmsUseFastMode Then .Redraw = True
            End If

            ' Three rows are added and the grand total goes in the middle one, so there is a blank
            ' row on each side. A single company gets no grand total, since its company total
            ' already covers every row.
            If CompCnt > 1 Then
                .Rows = .Rows + 3
                .row = .Rows - 2
                .col = 0
                .cellbackcolor = Color.Yellow
                .set_TextMatrix(.Rows - 2, 0, "GRAND TOTAL : " & RowNo)
                .row = .Rows - 2
                .col = 5
                .cellbackcolor = Color.Yellow
                .set_TextMatrix(.Rows - 2, 5, CStr(Totalqty))
                .row = .Rows - 2
                .col = 6
                .cellbackcolor = Color.Yellow
                .set_TextMatrix(.Rows - 2, 6, CStr(totalqtyf))
                .row = .Rows - 2
                .col = 7
                .cellbackcolor = Color.Yellow
                .set_TextMatrix(.Rows - 2, 7, Format(Totalamt, "#0.00"))
                .row = .Rows - 2
                .col = 11
                .cellbackcolor = Color.Yellow
                .set_TextMatrix(.Rows - 2, 11, Format(Totaltaxamt, "#0.00"))
                .row = .Rows - 2
                .col = 12
                .cellbackcolor = Color.Yellow
                .set_TextMatrix(.Rows - 2, 12, Format(GrandTotalDifference, "#0.00"))
                .row = .Rows - 2
                .col = 14
                .cellbackcolor = Color.Yellow
                .set_TextMatrix(.Rows - 2, 14, CStr(GrandTotalWeight))
            End If

            ' Row 0 stays fixed as the header. When the loop added rows, the current cell moves to
            ' row 2, the first one after the empty row left by Rows = 2.
            If .Rows > 2 Then
                .FixedRows = 1
                .col = 0
                .Row = 2
            Else
                .FixedRows = 1
                .col = 0
                .Row = 1
            End If

            ' With party grouping the party name already appears as a heading row, so the PARTY
            ' NAME column is hidden by giving it zero width.
            If GroupByCompany = True Then
                .set_ColWidth(4, 0)
            End If
        End With
        ' The main recordset is closed here only if still open, since the cancel path returns
        ' earlier after closing it itself.
        If IsNothing(rs) = False Then
            If rs.State = 1 Then rs.Close()
            rs = Nothing
        End If

        ' Label3 is rebuilt in bold with its existing font name and size. Its text repeats the
        ' report heading with both dates as dd/MM/yy.
        frm_Report.Label3.Font = New System.Drawing.Font(frm_Report.Label3.Font.name.ToString, frm_Report.Label3.Font.size, FontStyle.Bold)
        frm_Report.text = "Company Wise Credit Note Register"
        frm_Report.Label3.text = " Product Company Wise, Breakage Expiry From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        pmsCloseProcess(ProcStr2)
        ' The usage log receives the form caption, at most the first 200 characters of the heading
        ' label, the connection string and LoginOperator.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        frm_Report = Nothing
        ' On the normal path the connection opened at the start is closed here; the cancel path
        ' closes it before returning.
        cn.Close()
        rs = Nothing
        ' GC.Collect requests an immediate garbage collection, so the ADO and font objects dropped
        ' above are reclaimed now rather than at some later collection.
        GC.Collect()
        Exit Sub

    End Sub

End Class
