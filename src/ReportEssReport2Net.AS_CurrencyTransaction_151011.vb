Option Strict Off
Option Explicit On

Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Builds the currency transaction grid on the passed form. It reads document-number prefixes
    ''' and unions one collection query per requested document type. It then sorts the rows to match
    ''' the chosen grouping and writes one grid row per collection, with note counts for money
    ''' received and refunded. It inserts group headings and subtotal rows where groups break, then
    ''' writes a grand total, sets the form captions and logs the run. Bytype groups by invtype,
    ''' Byparty groups by party name, and both together nest parties inside types.
    ''' </summary>
    Private Sub AS_CurrencyTransaction_151011(ByVal myform As Object, ByVal constring As String, ByVal InvType As String, ByVal pcode As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal Bytype As Boolean, ByVal Byparty As Boolean, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")

        ' With On Error Resume Next, any statement that raises is skipped and the next one runs,
        ' so bad data shows up as blank cells or zero amounts rather than as an exception; several
        ' steps below depend on this, such as short or empty detail strings.
        On Error Resume Next
        Dim Obj1 As New clsPmsErrorLog
        Dim MyCon As New ADODB.Connection
        ' The connection is opened once and shared by both recordsets; it is closed either when
        ' the progress poll stops the report inside the loop or at the end of the routine.
        MyCon.Open(constring)
        Dim i, r As Integer
        Dim rsInv As New ADODB.Recordset
        Dim rsdocword As New ADODB.Recordset
        Dim RetVal As Integer
        ' Str1 to Str5 each hold the SELECT for one document type, Str6 collects the requested
        ' ones joined with union, and strsql wraps Str6 with the sort order.
        Dim Str1, Str2, Str3, Str4, Str5, Str6, PartyTitle, StrGroupTitle, conDocWord, strsql As String
        Dim ArrDetail() As Object
        ' SQL fragments, each a quoted prefix followed by +, that put a document-number prefix in
        ' front of the number column; sng_Str is the fixed one used for pack documents.
        Dim GsaleDoc, GTinDoc, GToutDoc, GpurchDoc, sng_Str As String

        ' Running totals of document gross and collected amount. The type, party and GT levels are
        ' all updated for every row; the type and party levels are cleared when a new type or
        ' party heading is written, and GT is never cleared, so it spans the whole report.
        Dim sngTotTypeGrossG, sngTotPartyGrossG, sngTotGrossGT As Double
        Dim sngTotTypeCollG, sngTotPartyCollG, sngTotcollGT As Double

        ' Received note counts per denomination. Suffix T is the per-type level, cleared on a new
        ' type heading, G the per-party level, cleared on a new party heading, and GT the grand
        ' level; the refund counts and amount totals below follow the same pattern.
        Dim sngTot1000T, sngTot1000G, sngTot1000GT As Long
        Dim sngTot500T, sngTot500G, sngTot500GT As Long
        Dim sngTot100T, sngTot100G, sngTot100GT As Long
        Dim sngTot50T, sngTot50G, sngTot50GT As Long
        Dim sngTot20T, sngTot20G, sngTot20GT As Long
        Dim sngTot10T, sngTot10G, sngTot10GT As Long
        Dim sngTot5T, sngTot5G, sngTot5GT As Long
        Dim sngTot2T, sngTot2G, sngTot2GT As Long
        Dim sngTot1T, sngTot1G, sngTot1GT As Long

        ' Number shown in the grand total label: groups when grouped, records when not; the grand
        ' total row is only written when this exceeds 1.
        Dim lngGTotal As Long

        ' Refunded note counts per denomination at the same three levels, filled only from rows
        ' whose refund detail is neither null nor empty.
        Dim sngTotRet1000T, sngTotRet1000G, sngTotRet1000GT As Long
        Dim sngTotRet500T, sngTotRet500G, sngTotRet500GT As Long
        Dim sngTotRet100T, sngTotRet100G, sngTotRet100GT As Long
        Dim sngTotRet50T, sngTotRet50G, sngTotRet50GT As Long
        Dim sngTotRet20T, sngTotRet20G, sngTotRet20GT As Long
        Dim sngTotRet10T, sngTotRet10G, sngTotRet10GT As Long
        Dim sngTotRet5T, sngTotRet5G, sngTotRet5GT As Long
        Dim sngTotRet2T, sngTotRet2G, sngTotRet2GT As Long
        Dim sngTotRet1T, sngTotRet1G, sngTotRet1GT As Long

        ' Received value (G), refunded value (Ret) and received minus refunded (Bal), each kept
        ' per type, per party and for the whole report.
        Dim sngTotTypeG, sngTotPartyG, sngTotG As Double
        Dim sngTotTypeRet, sngTotPartyRet, sngTotRet As Double
        Dim sngTotTypeBal, sngTotPartyBal, sngTotBal As Double
        ' Key of the current type and party group, compared with each record and with the
        ' look-ahead record to find where a group starts and ends; empty means no group has
        ' started yet.
        Dim LastTypeID, LastPartyname As String

        ' lngTotal3 counts type groups and lngTotal2 party groups; lngTotal1 counts detail rows in
        ' the current type and lngTotal detail rows in the current party, and these row counts
        ' decide whether a subtotal row is written.
        Dim lngTotal3 As Long
        Dim lngTotal2 As Long
        Dim lngTotal1 As Long
        Dim lngTotal As Long

        Dim StrProcess, StrReportTitle As String
        'Form Grid
        Dim dblStock As Double
        ' Split results: document type codes from InvType, received note counts and refunded note
        ' counts of the current record.
        Dim SubDetail(), MSRSubDetail(), I_SubDetail() As String
        Dim j As Integer
        Dim dblRefund As Double

        ' The form is reached through late binding, so it must expose MSHFlexGrid1, Label3 and
        ' Text for the calls below to work.
        Dim Frmreport As Object = myform
        With Frmreport.MSHFlexGrid1
            ' 28 columns: 0 to 6 hold document number, date, party, address, city, gross and
            ' collected amount; 7 to 15 the received counts for notes of 1000 down to 1; 16 the
            ' received value; 17 to 25 the refunded counts in the same order; 26 the refunded
            ' value; 27 the balance.
            .set_Cols(28)

            ' Setting Rows to 0 discards any earlier report on the grid; adding one row leaves
            ' only header row 0 for the captions that follow.
            .Rows = 0
            .Rows = .Rows + 1
            .FixedCols = 0
            .set_TextMatrix(0, 0, "INVNO")
            .set_ColWidth(0, 1500)
            ' Alignment 1 is left centred and 7 right centred in the MSHFlexGrid alignment values,
            ' so text columns sit left and amount columns right.
            .set_ColAlignment(0, 1)
            .set_ColAlignmentFixed(0, 1)

            .set_TextMatrix(0, 1, "INV DATE")
            .set_ColWidth(1, 1100)
            .set_ColAlignment(1, 1)
            .set_ColAlignmentFixed(1, 1)

            .set_TextMatrix(0, 2, "PARTY NAME")
            .set_ColWidth(2, 3000)
            .set_ColAlignment(2, 1)
            .set_ColAlignmentFixed(2, 1)

            .set_TextMatrix(0, 3, "ADDRESS")
            .set_ColWidth(3, 2000)
            .set_ColAlignment(3, 1)
            .set_ColAlignmentFixed(3, 1)

            .set_TextMatrix(0, 4, "CITY")
            .set_ColWidth(4, 1500)
            .set_ColAlignment(4, 1)
            .set_ColAlignmentFixed(4, 1)

            .set_TextMatrix(0, 5, "GROSS")
            .set_ColWidth(5, 1400)
            .set_ColAlignment(5, 7)
            .set_ColAlignmentFixed(5, 7)

            .set_TextMatrix(0, 6, "COLL AMT")
            .set_ColWidth(6, 1400)
            .set_ColAlignment(6, 7)
            .set_ColAlignmentFixed(6, 7)

            ' The denomination columns set only cell alignment, so their captions keep the grid's
            ' default alignment for the fixed row.
            .set_TextMatrix(0, 7, "1000")
            .set_ColWidth(7, 1000)
            .set_ColAlignment(7, 7)

            .set_TextMatrix(0, 8, "500")
            .set_ColWidth(8, 900)
            .set_ColAlignment(8, 7)

            .set_TextMatrix(0, 9, "100")
            .set_ColWidth(9, 800)
            .set_ColAlignment(9, 7)

            .set_TextMatrix(0, 10, "50")
            .set_ColWidth(10, 700)
            .set_ColAlignment(10, 7)

            .set_TextMatrix(0, 11, "20")
            .set_ColWidth(11, 700)
            .set_ColAlignment(11, 7)

            .set_TextMatrix(0, 12, "10")
            .set_ColWidth(12, 700)
            .set_ColAlignment(12, 7)

            .set_TextMatrix(0, 13, "5")
            .set_ColWidth(13, 600)
            .set_ColAlignment(13, 7)

            .set_TextMatrix(0, 14, "2")
            .set_ColWidth(14, 600)
            .set_ColAlignment(14, 7)

            .set_TextMatrix(0, 15, "1")
            .set_ColWidth(15, 600)
            .set_ColAlignment(15, 7)

            .set_TextMatrix(0, 16, "TOT REC")
            .set_ColWidth(16, 1300)
            .set_ColAlignment(16, 7)
            .set_ColAlignmentFixed(16, 7)

            .set_TextMatrix(0, 17, "1000")
            .set_ColWidth(17, 1000)
            .set_ColAlignment(17, 7)

            .set_TextMatrix(0, 18, "500")
            .set_ColWidth(18, 900)
            .set_ColAlignment(18, 7)

            .set_TextMatrix(0, 19, "100")
            .set_ColWidth(19, 800)
            .set_ColAlignment(19, 7)

            .set_TextMatrix(0, 20, "50")
            .set_ColWidth(20, 700)
            .set_ColAlignment(20, 7)

            .set_TextMatrix(0, 21, "20")
            .set_ColWidth(21, 700)
            .set_ColAlignment(21, 7)

            .set_TextMatrix(0, 22, "10")
            .set_ColWidth(22, 700)
            .set_ColAlignment(22, 7)

            .set_TextMatrix(0, 23, "5")
            .set_ColWidth(23, 600)
            .set_ColAlignment(23, 7)

            .set_TextMatrix(0, 24, "2")
            .set_ColWidth(24, 600)
            .set_ColAlignment(24, 7)

            .set_TextMatrix(0, 25, "1")
            .set_ColWidth(25, 600)
            .set_ColAlignment(25, 7)

            .set_TextMatrix(0, 26, "TOT REFUND")
            .set_ColWidth(26, 1500)
            .set_ColAlignment(26, 7)
            .set_ColAlignmentFixed(26, 7)

            .set_TextMatrix(0, 27, "BALANCE")
            .set_ColWidth(27, 1500)
            .set_ColAlignment(27, 7)
            .set_ColAlignmentFixed(27, 7)

            ' In grouped modes a blank row 1 is left under the header before the first group
            ' heading.
            If Byparty = True Or Bytype = True Then
                .Rows = .Rows + 1
            End If

            Str1 = ""
            PartyTitle = ""
            Str3 = ""
            Str4 = ""
            Str5 = ""
            Str6 = ""
            conDocWord = ""

            GsaleDoc = ""
            GTinDoc = ""
            GToutDoc = ""
            GpurchDoc = ""
            ' Pack documents get this fixed prefix instead of one read from the parameter table.
            sng_Str = "'PACK-'+"

            ' Each prefix word is read with a hyphen appended, and below it is wrapped as a quoted
            ' SQL literal followed by +, so it can stand directly in front of the number column.
            ' For a sale word S the query gets 'S-'+sale.invno, and invoice 1234 shows as S-1234.
            conDocWord = "Select salereportword+'-' as sP,tinreportword+'-' as tinP,toutreportword+'-' as toutP,purchasereportword+'-' as pP from parameter"
            rsdocword = Nothing
            rsdocword = New ADODB.Recordset
            ' A static cursor is used so RecordCount returns the real row count; ADO reports -1
            ' for a forward-only cursor.
            rsdocword.Open(conDocWord, MyCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            ' Only the first parameter row is read. If the table has no rows the prefixes stay
            ' empty, and the queries then select the bare number as TextInvNo.
            If rsdocword.RecordCount > 0 Then
                GsaleDoc = "'" & rsdocword.Fields("sp").Value & "'+"
                GTinDoc = "'" & rsdocword.Fields("tinp").Value & "'+"

                GToutDoc = "'" & rsdocword.Fields("toutp").Value & "'+"
                GpurchDoc = "'" & rsdocword.Fields("pp").Value & "'+"

            End If
            ' The prefix recordset is closed as soon as the prefixes are copied, before the main
            ' query is opened.
            If Not IsNothing(rsdocword) Then
                If rsdocword.State = 1 Then
                    rsdocword.Close()
                End If
                rsdocword = Nothing
            End If


            ' Each document query joins its table to RsCollectionDetail on the number and filters
            ' on the document date, so a collection row appears only when a document of that type
            ' matched. Dates go in as #MM/dd/yyyy# literals, the Access SQL form; the backslashes
            ' keep the slashes literal whatever the regional date separator. pcode is placed
            ' verbatim inside IN ( ), so the caller must pass a ready SQL list.
            Str1 = "SELECT " & GsaleDoc & "sale.invno as TextInvNo, sale.invno, sale.invdate, party.pname, sale.address1, sale.address2, party.city, " _
            & " party.state, sale.gross, RsCollectionDetail.Detail, RsCollectionDetail.CAmount, " _
            & " RsCollectionDetail.detailrefund,rscollectiondetail.invtype" _
            & " FROM (sale RIGHT JOIN RsCollectionDetail ON sale.invno = RsCollectionDetail.Invno) LEFT JOIN party ON sale.pcode = party.pcode" _
            & " where RsCollectionDetail.invtype='SALE' and sale.invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "#" _
            & " and #" & Format(cdt2, "MM\/dd\/yyyy") & "#" _
            & " and sale.pcode in (" & pcode & ")"

            ' Same shape as the sale query, for transfer-out documents; every part of the union
            ' must return the same thirteen columns in the same order.
            Str2 = "SELECT " & GToutDoc & "transferout.invno as TextInvNo, transferout.invno, transferout.invdate, party.pname, transferout.address1, transferout.address2, party.city, " _
            & " party.state, transferout.gross, RsCollectionDetail.Detail, RsCollectionDetail.CAmount, " _
            & " RsCollectionDetail.detailrefund,rscollectiondetail.invtype" _
            & " FROM (transferout RIGHT JOIN RsCollectionDetail ON transferout.invno = RsCollectionDetail.Invno) LEFT JOIN party ON transferout.pcode = party.pcode" _
            & " where RsCollectionDetail.invtype='TOUT' and transferout.invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "#" _
            & " and #" & Format(cdt2, "MM\/dd\/yyyy") & "#" _
            & " and transferout.pcode in (" & pcode & ")"

            Str3 = "SELECT " & sng_Str & "PACK.invno as TextInvNo, PACK.invno, PACK.invdate, party.pname, pack.address1, pack.address2, party.city, " _
            & " party.state, PACK.gross, RsCollectionDetail.Detail, RsCollectionDetail.CAmount, " _
            & " RsCollectionDetail.detailrefund,rscollectiondetail.invtype" _
            & " FROM (PACK RIGHT JOIN RsCollectionDetail ON PACK.invno = RsCollectionDetail.Invno) LEFT JOIN party ON PACK.pcode = party.pcode" _
            & " where RsCollectionDetail.invtype='PACK' and PACK.invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "#" _
            & " and #" & Format(cdt2, "MM\/dd\/yyyy") & "#" _
            & " and PACK.pcode in (" & pcode & ")"

            ' Transfer-in and purchase documents keep their number and date in sno and sdate, so
            ' these are aliased to invno and invdate. Their address comes from the party table
            ' rather than the document, which keeps the column list equal to the other queries.
            Str4 = "SELECT " & GTinDoc & "transferin.sno as TextInvNo, transferin.sno as invno, transferin.sdate as invdate, party.pname, party.address1, party.address2, party.city, " _
            & " party.state, transferin.gross, RsCollectionDetail.Detail, RsCollectionDetail.CAmount, " _
            & " RsCollectionDetail.detailrefund,rscollectiondetail.invtype" _
            & " FROM (transferin RIGHT JOIN RsCollectionDetail ON transferin.sno = RsCollectionDetail.INVNO) LEFT JOIN party ON transferin.pcode = party.pcode" _
            & " where RsCollectionDetail.invtype='TIN' and transferin.sdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "#" _
            & " and #" & Format(cdt2, "MM\/dd\/yyyy") & "#" _
            & " and transferin.pcode in (" & pcode & ")"

            Str5 = "SELECT " & GpurchDoc & "purchase.sno as TextInvNo, purchase.sno as invno, purchase.sdate as invdate, party.pname, party.address1, party.address2, party.city, " _
            & " party.state, purchase.gross, RsCollectionDetail.Detail, RsCollectionDetail.CAmount, " _
            & " RsCollectionDetail.detailrefund,rscollectiondetail.invtype" _
            & " FROM (purchase RIGHT JOIN RsCollectionDetail ON purchase.sno = RsCollectionDetail.invno)" _
            & " LEFT JOIN party ON purchase.pcode = party.pcode where RsCollectionDetail.invtype='PUR' and purchase.sdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "#" _
            & " and #" & Format(cdt2, "MM\/dd\/yyyy") & "#" _
            & " and purchase.pcode in (" & pcode & ")"


            ' InvType is a colon-separated list such as SALE:PUR, and each recognised code appends
            ' its query to Str6 with union, in the order listed. SALE:TIN gives Str1 union Str4;
            ' unknown codes are ignored. If no code matches, Str6 stays empty and the query cannot
            ' open, so Rcnt stays 0 and the grid keeps only its header.
            SubDetail = Split(InvType, ":")
            For j = LBound(SubDetail) To UBound(SubDetail)
                If SubDetail(j) = "SALE" Then
                    If Str6 = "" Then
                        Str6 = Str1
                    Else
                        Str6 = Str6 & " union " & Str1
                    End If
                End If
                If SubDetail(j) = "TOUT" Then
                    If Str6 = "" Then
                        Str6 = Str2
                    Else
                        Str6 = Str6 & " union " & Str2
                    End If
                End If

                If SubDetail(j) = "PACK" Then
                    If Str6 = "" Then
                        Str6 = Str3
                    Else
                        Str6 = Str6 & " union " & Str3
                    End If
                End If

                If SubDetail(j) = "TIN" Then
                    If Str6 = "" Then
                        Str6 = Str4
                    Else
                        Str6 = Str6 & " union " & Str4
                    End If
                End If

                If SubDetail(j) = "PUR" Then
                    If Str6 = "" Then
                        Str6 = Str5
                    Else
                        Str6 = Str6 & " union " & Str5
                    End If
                End If


            Next

            ' The sort order puts the grouping keys first so each type and each party forms one
            ' contiguous block; the break detection in the loop relies on this, so any new
            ' grouping needs a matching order by.
            If Byparty = True And Bytype = False Then
                strsql = "select * from (" & Str6 & ") order by pname,invdate,invno"
            ElseIf Byparty = False And Bytype = True Then

                strsql = "select * from (" & Str6 & ") order by invtype,invdate,invno"
            ElseIf Byparty = True And Bytype = True Then
                strsql = "select * from (" & Str6 & ") order by invtype,pname,invdate,invno"
            Else
                strsql = "select * from (" & Str6 & ") order by invdate,invno"

            End If


            ' All totals start at zero here; inside the loop they are only cleared again when a
            ' group heading is written.
            sngTotTypeGrossG = 0
            sngTotPartyGrossG = 0
            sngTotGrossGT = 0
            sngTotTypeCollG = 0
            sngTotPartyCollG = 0
            sngTotcollGT = 0

            sngTot1000T = 0
            sngTot1000G = 0
            sngTot1000GT = 0
            sngTot500T = 0
            sngTot500G = 0
            sngTot500GT = 0
            sngTot100T = 0
            sngTot100G = 0
            sngTot100GT = 0
            sngTot50T = 0
            sngTot50G = 0
            sngTot50GT = 0
            sngTot20T = 0
            sngTot20G = 0
            sngTot20GT = 0
            sngTot10T = 0
            sngTot10G = 0
            sngTot10GT = 0
            sngTot5T = 0
            sngTot5G = 0
            sngTot5GT = 0
            sngTot2T = 0
            sngTot2G = 0
            sngTot2GT = 0
            sngTot1T = 0
            sngTot1G = 0
            sngTot1GT = 0

            sngTotRet1000T = 0
            sngTotRet1000G = 0
            sngTotRet1000GT = 0
            sngTotRet500T = 0
            sngTotRet500G = 0
            sngTotRet500GT = 0
            sngTotRet100T = 0
            sngTotRet100G = 0
            sngTotRet100GT = 0
            sngTotRet50T = 0
            sngTotRet50G = 0
            sngTotRet50GT = 0
            sngTotRet20T = 0
            sngTotRet20G = 0
            sngTotRet20GT = 0
            sngTotRet10T = 0
            sngTotRet10G = 0
            sngTotRet10GT = 0
            sngTotRet5T = 0
            sngTotRet5G = 0
            sngTotRet5GT = 0
            sngTotRet2T = 0
            sngTotRet2G = 0
            sngTotRet2GT = 0
            sngTotRet1T = 0
            sngTotRet1G = 0
            sngTotRet1GT = 0

            sngTotTypeG = 0
            sngTotPartyG = 0
            sngTotG = 0
            sngTotTypeRet = 0
            sngTotPartyRet = 0
            sngTotRet = 0
            sngTotTypeBal = 0
            sngTotPartyBal = 0
            sngTotBal = 0

            LastTypeID = ""
            LastPartyname = ""

            lngTotal3 = 0
            lngTotal2 = 0
            lngTotal1 = 0
            lngTotal = 0


            rsInv = Nothing
            rsInv = New ADODB.Recordset
            ' The static cursor again makes RecordCount and AbsolutePosition valid for the
            ' empty-result test and the progress check.
            rsInv.Open(strsql, MyCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            ' Rcnt guards the loop against an empty result and is also the grand-total count in
            ' ungrouped mode.
            Dim Rcnt As Long = 0
            Rcnt = rsInv.RecordCount

            ' Title for Label3 at the end; its grouping suffix follows the same flag combinations
            ' as the sort chosen above.
            StrGroupTitle = "Currency Transaction Report"

            If Byparty = True And Bytype = False Then
                StrGroupTitle = "Currency Transaction Report (Party Wise)"
            ElseIf Byparty = False And Bytype = True Then
                StrGroupTitle = "Currency Transaction Report (Type Wise)"
                ' In type-only and ungrouped modes column 0 is widened from 1500 to 2200.
                myform.MSHFlexGrid1.set_ColWidth(0, 2200)

            ElseIf Byparty = True And Bytype = True Then
                StrGroupTitle = "Currency Transaction Report (Type/Party Wise)"

            Else
                myform.MSHFlexGrid1.set_ColWidth(0, 2200)

            End If

            Dim GTotalCount As Long = Rcnt + 1
            Dim cntr As Long = 1
            If Val(ArrDetail) > 0 Then
                rsInv.Close()

            End If

            Dim factor As Long = 0


            ' One pass over the sorted records. Each pass writes a heading for any new group and
            ' then the record's detail row. It then looks at the next record and writes a subtotal
            ' row for any group that ends here.
            If Rcnt > 0 Then
                Do While Not rsInv.EOF
                    ' AbsolutePosition is 1 for the first record, which opens the progress
                    ' display. On every later record the display is polled, and a True result
                    ' stops the report: the display, recordset and connection are closed and the
                    ' grid is left partly filled.
                    r = rsInv.AbsolutePosition
                    cntr = r
                    ' This title is only used by the progress display opened on the first record.
                    StrReportTitle = "Currency Transaction Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    If Val(cntr) = 1 Then
                        RetVal = pmsSetProcess("Please Wait !!! Preparing Report.....", StrReportTitle)
                    ElseIf pmsProcessStatus(RetVal, "") Then
                        Call pmsCloseProcess(RetVal)
                        rsInv.Close()
                        MyCon.Close()
                        Exit Sub
                    End If
                    StrProcess = "Gathering Information....."

                    factor += 1


                    ' Type-only mode: when invtype differs from the previous record, a yellow bold
                    ' heading row with the type name is added and the per-type note counts, values
                    ' and row count are zeroed, so the next subtotal covers only this type.
                    If Bytype = True And Byparty = False Then


                        If LastTypeID = "" Or LastTypeID <> rsInv.Fields("invtype").Value Then
                            .Rows = .Rows + 1
                            .set_TextMatrix(.Rows - 1, 0, rsInv.Fields("invtype").Value)

                            LastTypeID = rsInv.Fields("invtype").Value
                            lngTotal3 = lngTotal3 + 1

                            sngTot1000T = 0
                            sngTot500T = 0
                            sngTot100T = 0
                            sngTot50T = 0
                            sngTot20T = 0
                            sngTot10T = 0
                            sngTot5T = 0
                            sngTot2T = 0
                            sngTot1T = 0

                            sngTotRet1000T = 0
                            sngTotRet500T = 0
                            sngTotRet100T = 0
                            sngTotRet50T = 0
                            sngTotRet20T = 0
                            sngTotRet10T = 0
                            sngTotRet5T = 0
                            sngTotRet2T = 0
                            sngTotRet1T = 0

                            sngTotTypeG = 0
                            lngTotal1 = 0
                            sngTotTypeRet = 0
                            sngTotTypeBal = 0
                            sngTotTypeGrossG = 0
                            sngTotTypeG = 0

                            ' Cell formatting acts on the current Row and Col, so both are pointed
                            ' at the new heading cell before colour and bold are set.
                            .Row = .Rows - 1
                            .Col = 0
                            .CellBackColor = Color.Yellow
                            .CellFontBold = True

                        End If

                    End If

                    ' Party-only mode does the same for pname, zeroing the per-party accumulators
                    ' and the party row count.
                    If Bytype = False And Byparty = True Then
                        If LastPartyname = "" Or LastPartyname <> rsInv.Fields("pname").Value Then
                            .Rows = .Rows + 1
                            .set_TextMatrix(.Rows - 1, 0, rsInv.Fields("pname").Value)

                            LastPartyname = rsInv.Fields("pname").Value
                            lngTotal2 = lngTotal2 + 1

                            sngTot1000G = 0
                            sngTot500G = 0
                            sngTot100G = 0
                            sngTot50G = 0
                            sngTot20G = 0
                            sngTot10G = 0
                            sngTot5G = 0
                            sngTot2G = 0
                            sngTot1G = 0

                            sngTotRet1000G = 0
                            sngTotRet500G = 0
                            sngTotRet100G = 0
                            sngTotRet50G = 0
                            sngTotRet20G = 0
                            sngTotRet10G = 0
                            sngTotRet5G = 0
                            sngTotRet2G = 0
                            sngTotRet1G = 0

                            sngTotPartyG = 0
                            lngTotal = 0
                            sngTotPartyRet = 0
                            sngTotPartyBal = 0
                            sngTotPartyGrossG = 0
                            sngTotPartyG = 0

                            .Row = .Rows - 1
                            .Col = 0
                            .CellBackColor = Color.Yellow
                            .CellFontBold = True

                        End If
                    End If

                    ' Combined mode checks the type first and the party second, so a new type
                    ' heading comes before the first party heading within it; the party heading
                    ' here is bold but not shaded.
                    If Bytype = True And Byparty = True Then

                        If LastTypeID = "" Or LastTypeID <> rsInv.Fields("invtype").Value Then
                            .Rows = .Rows + 1
                            .set_TextMatrix(.Rows - 1, 0, rsInv.Fields("invtype").Value)

                            LastTypeID = rsInv.Fields("invtype").Value
                            lngTotal3 = lngTotal3 + 1

                            sngTot1000T = 0
                            sngTot500T = 0
                            sngTot100T = 0
                            sngTot50T = 0
                            sngTot20T = 0
                            sngTot10T = 0
                            sngTot5T = 0
                            sngTot2T = 0
                            sngTot1T = 0

                            sngTotRet1000T = 0
                            sngTotRet500T = 0
                            sngTotRet100T = 0
                            sngTotRet50T = 0
                            sngTotRet20T = 0
                            sngTotRet10T = 0
                            sngTotRet5T = 0
                            sngTotRet2T = 0
                            sngTotRet1T = 0

                            sngTotTypeG = 0
                            lngTotal1 = 0
                            sngTotTypeRet = 0
                            sngTotTypeBal = 0
                            sngTotTypeGrossG = 0
                            sngTotTypeG = 0

                            .Row = .Rows - 1
                            .Col = 0
                            .CellBackColor = Color.Yellow
                            .CellFontBold = True

                        End If


                        If LastPartyname = "" Or LastPartyname <> rsInv.Fields("pname").Value Then
                            .Rows = .Rows + 1
                            .set_TextMatrix(.Rows - 1, 0, rsInv.Fields("pname").Value)

                            LastPartyname = rsInv.Fields("pname").Value
                            lngTotal2 = lngTotal2 + 1

                            sngTot1000G = 0
                            sngTot500G = 0
                            sngTot100G = 0
                            sngTot50G = 0
                            sngTot20G = 0
                            sngTot10G = 0
                            sngTot5G = 0
                            sngTot2G = 0
                            sngTot1G = 0

                            sngTotRet1000G = 0
                            sngTotRet500G = 0
                            sngTotRet100G = 0
                            sngTotRet50G = 0
                            sngTotRet20G = 0
                            sngTotRet10G = 0
                            sngTotRet5G = 0
                            sngTotRet2G = 0
                            sngTotRet1G = 0

                            sngTotPartyG = 0
                            lngTotal = 0
                            sngTotPartyRet = 0
                            sngTotPartyBal = 0
                            sngTotPartyGrossG = 0
                            sngTotPartyG = 0

                            .Row = .Rows - 1
                            .Col = 0
                            .CellFontBold = True

                        End If
                    End If


                    ' Detail row: column 0 shows the prefixed number and the date is shown as
                    ' dd/MM/yy.
                    .Rows = .Rows + 1
                    .set_TextMatrix(.Rows - 1, 0, rsInv.Fields("TextInvNo").Value)
                    .set_TextMatrix(.Rows - 1, 1, Format(rsInv.Fields("invdate").Value, "dd/MM/yy"))
                    .set_TextMatrix(.Rows - 1, 2, rsInv.Fields("pname").Value)
                    ' Joins address1 and address2, each followed by a comma and left out when
                    ' empty, so Main Road and an empty second line give Main Road,.
                    .set_TextMatrix(.Rows - 1, 3, IIf(IsDBNull(rsInv.Fields("address1").Value.ToString()) Or rsInv.Fields("address1").Value.ToString() = "", "", rsInv.Fields("address1").Value.ToString() & ",") & IIf(IsDBNull(rsInv.Fields("address2").Value.ToString()) Or rsInv.Fields("address2").Value.ToString() = "", "", rsInv.Fields("address2").Value.ToString() & ","))
                    ' City is blank when the field is null.
                    .set_TextMatrix(.Rows - 1, 4, IIf(IsDBNull(rsInv.Fields("city").Value), "", rsInv.Fields("city").Value))
                    .set_TextMatrix(.Rows - 1, 5, Format(rsInv.Fields("gross").Value, "#0.00"))

                    ' Gross and collected amount are added at all three levels for every row,
                    ' whatever the mode; the mode only decides which levels are printed.
                    sngTotTypeGrossG = sngTotTypeGrossG + rsInv.Fields("gross").Value
                    sngTotPartyGrossG = sngTotPartyGrossG + rsInv.Fields("gross").Value
                    sngTotGrossGT = sngTotGrossGT + rsInv.Fields("gross").Value

                    .set_TextMatrix(.Rows - 1, 6, Format(rsInv.Fields("camount").Value, "#0.00"))
                    sngTotTypeCollG = sngTotTypeCollG + rsInv.Fields("camount").Value
                    sngTotPartyCollG = sngTotPartyCollG + rsInv.Fields("camount").Value
                    sngTotcollGT = sngTotcollGT + rsInv.Fields("camount").Value


                    ' The detail field holds nine space-separated note counts, for 1000, 500, 100,
                    ' 50, 20, 10, 5, 2 and 1, shown in columns 7 to 15. Only the ends are trimmed,
                    ' so a double space inside gives an empty element and shifts later counts. A
                    ' null detail yields one empty element; indexes 1 to 8 then fail, and those
                    ' statements are skipped.
                    MSRSubDetail = Split(Trim(IIf(IsDBNull(rsInv.Fields("detail").Value), "", rsInv.Fields("detail").Value)), " ")

                    .set_TextMatrix(.Rows - 1, 7, MSRSubDetail(0))
                    sngTot1000T = sngTot1000T + Val(MSRSubDetail(0))
                    sngTot1000G = sngTot1000G + Val(MSRSubDetail(0))
                    sngTot1000GT = sngTot1000GT + Val(MSRSubDetail(0))

                    .set_TextMatrix(.Rows - 1, 8, MSRSubDetail(1))
                    sngTot500T = sngTot500T + Val(MSRSubDetail(1))
                    sngTot500G = sngTot500G + Val(MSRSubDetail(1))
                    sngTot500GT = sngTot500GT + Val(MSRSubDetail(1))

                    .set_TextMatrix(.Rows - 1, 9, MSRSubDetail(2))
                    sngTot100T = sngTot100T + Val(MSRSubDetail(2))
                    sngTot100G = sngTot100G + Val(MSRSubDetail(2))
                    sngTot100GT = sngTot100GT + Val(MSRSubDetail(2))

                    .set_TextMatrix(.Rows - 1, 10, MSRSubDetail(3))
                    sngTot50T = sngTot50T + Val(MSRSubDetail(3))
                    sngTot50G = sngTot50G + Val(MSRSubDetail(3))
                    sngTot50GT = sngTot50GT + Val(MSRSubDetail(3))

                    .set_TextMatrix(.Rows - 1, 11, MSRSubDetail(4))
                    sngTot20T = sngTot20T + Val(MSRSubDetail(4))
                    sngTot20G = sngTot20G + Val(MSRSubDetail(4))
                    sngTot20GT = sngTot20GT + Val(MSRSubDetail(4))

                    .set_TextMatrix(.Rows - 1, 12, MSRSubDetail(5))
                    sngTot10T = sngTot10T + Val(MSRSubDetail(5))
                    sngTot10G = sngTot10G + Val(MSRSubDetail(5))
                    sngTot10GT = sngTot10GT + Val(MSRSubDetail(5))

                    .set_TextMatrix(.Rows - 1, 13, MSRSubDetail(6))
                    sngTot5T = sngTot5T + Val(MSRSubDetail(6))
                    sngTot5G = sngTot5G + Val(MSRSubDetail(6))
                    sngTot5GT = sngTot5GT + Val(MSRSubDetail(6))

                    .set_TextMatrix(.Rows - 1, 14, MSRSubDetail(7))
                    sngTot2T = sngTot2T + Val(MSRSubDetail(7))
                    sngTot2G = sngTot2G + Val(MSRSubDetail(7))
                    sngTot2GT = sngTot2GT + Val(MSRSubDetail(7))

                    .set_TextMatrix(.Rows - 1, 15, MSRSubDetail(8))
                    sngTot1T = sngTot1T + Val(MSRSubDetail(8))
                    sngTot1G = sngTot1G + Val(MSRSubDetail(8))
                    sngTot1GT = sngTot1GT + Val(MSRSubDetail(8))

                    ' Received value is the sum of count times face value: 2 1 0 0 0 0 0 0 3 gives
                    ' 2×1000 + 1×500 + 3×1 = 2503. It is zeroed first because a missing count
                    ' makes the whole expression fail and be skipped, and dblStock must then read
                    ' 0 rather than the previous row's value.
                    dblStock = 0
                    dblStock = (Val(MSRSubDetail(0)) * 1000) + (Val(MSRSubDetail(1)) * 500) + (Val(MSRSubDetail(2)) * 100) + (Val(MSRSubDetail(3)) * 50) + (Val(MSRSubDetail(4)) * 20) + (Val(MSRSubDetail(5)) * 10) + (Val(MSRSubDetail(6)) * 5) + (Val(MSRSubDetail(7)) * 2) + (Val(MSRSubDetail(8)) * 1)

                    ' The received value is also added to the type, party and grand totals that
                    ' fill column 16 of the subtotal and grand total rows.
                    .set_TextMatrix(.Rows - 1, 16, Format(dblStock, "#0.00"))
                    sngTotTypeG = sngTotTypeG + dblStock
                    sngTotPartyG = sngTotPartyG + dblStock
                    sngTotG = sngTotG + dblStock

                    ' A null or empty refund detail leaves columns 17 to 26 blank and adds nothing
                    ' to the refund totals; otherwise the refund string is parsed the same way as
                    ' the received detail.
                    If IsDBNull(rsInv.Fields("detailrefund").Value) Then
                    ElseIf rsInv.Fields("detailrefund").Value = "" Then
                    Else
                        I_SubDetail = Split(Trim(rsInv.Fields("detailrefund").Value), " ")

                        .set_TextMatrix(.Rows - 1, 17, I_SubDetail(0))
                        sngTotRet1000T = sngTotRet1000T + Val(I_SubDetail(0))
                        sngTotRet1000G = sngTotRet1000G + Val(I_SubDetail(0))
                        sngTotRet1000GT = sngTotRet1000GT + Val(I_SubDetail(0))

                        .set_TextMatrix(.Rows - 1, 18, I_SubDetail(1))
                        sngTotRet500T = sngTotRet500T + Val(I_SubDetail(1))
                        sngTotRet500G = sngTotRet500G + Val(I_SubDetail(1))
                        sngTotRet500GT = sngTotRet500GT + Val(I_SubDetail(1))

                        .set_TextMatrix(.Rows - 1, 19, I_SubDetail(2))
                        sngTotRet100T = sngTotRet100T + Val(I_SubDetail(2))
                        sngTotRet100G = sngTotRet100G + Val(I_SubDetail(2))
                        sngTotRet100GT = sngTotRet100GT + Val(I_SubDetail(2))

                        .set_TextMatrix(.Rows - 1, 20, I_SubDetail(3))
                        sngTotRet50T = sngTotRet50T + Val(I_SubDetail(3))
                        sngTotRet50G = sngTotRet50G + Val(I_SubDetail(3))
                        sngTotRet50GT = sngTotRet50GT + Val(I_SubDetail(3))

                        .set_TextMatrix(.Rows - 1, 21, I_SubDetail(4))
                        sngTotRet20T = sngTotRet20T + Val(I_SubDetail(4))
                        sngTotRet20G = sngTotRet20G + Val(I_SubDetail(4))
                        sngTotRet20GT = sngTotRet20GT + Val(I_SubDetail(4))

                        .set_TextMatrix(.Rows - 1, 22, I_SubDetail(5))
                        sngTotRet10T = sngTotRet10T + Val(I_SubDetail(5))
                        sngTotRet10G = sngTotRet10G + Val(I_SubDetail(5))
                        sngTotRet10GT = sngTotRet10GT + Val(I_SubDetail(5))

                        .set_TextMatrix(.Rows - 1, 23, I_SubDetail(6))
                        sngTotRet5T = sngTotRet5T + Val(I_SubDetail(6))
                        sngTotRet5G = sngTotRet5G + Val(I_SubDetail(6))
                        sngTotRet5GT = sngTotRet5GT + Val(I_SubDetail(6))

                        .set_TextMatrix(.Rows - 1, 24, I_SubDetail(7))
                        sngTotRet2T = sngTotRet2T + Val(I_SubDetail(7))
                        sngTotRet2G = sngTotRet2G + Val(I_SubDetail(7))
                        sngTotRet2GT = sngTotRet2GT + Val(I_SubDetail(7))

                        .set_TextMatrix(.Rows - 1, 25, I_SubDetail(8))
                        sngTotRet1T = sngTotRet1T + Val(I_SubDetail(8))
                        sngTotRet1G = sngTotRet1G + Val(I_SubDetail(8))
                        sngTotRet1GT = sngTotRet1GT + Val(I_SubDetail(8))

                        ' Refund value uses the same face-value weights; 0 1 0 0 0 0 0 0 0 gives
                        ' 500.
                        dblRefund = 0
                        dblRefund = (Val(I_SubDetail(0)) * 1000) + (Val(I_SubDetail(1)) * 500) + (Val(I_SubDetail(2)) * 100) + (Val(I_SubDetail(3)) * 50) + (Val(I_SubDetail(4)) * 20) + (Val(I_SubDetail(5)) * 10) + (Val(I_SubDetail(6)) * 5) + (Val(I_SubDetail(7)) * 2) + (Val(I_SubDetail(8)) * 1)

                        .set_TextMatrix(.Rows - 1, 26, Format(dblRefund, "#0.00"))
                        sngTotTypeRet = sngTotTypeRet + dblRefund
                        sngTotPartyRet = sngTotPartyRet + dblRefund
                        sngTotRet = sngTotRet + dblRefund

                    End If

                    ' Balance reads the refund back from cell 26 instead of using dblRefund,
                    ' because dblRefund still holds the previous row's refund when this row had
                    ' none; a blank cell gives Val 0. With 2503 received and 500 refunded the
                    ' balance is 2003.00.
                    .set_TextMatrix(.Rows - 1, 27, Format(dblStock - Val(.get_TextMatrix(.Rows - 1, 26)), "#0.00"))

                    sngTotTypeBal = sngTotTypeBal + (dblStock - Val(.get_TextMatrix(.Rows - 1, 26)))
                    sngTotPartyBal = sngTotPartyBal + (dblStock - Val(.get_TextMatrix(.Rows - 1, 26)))
                    sngTotBal = sngTotBal + (dblStock - Val(.get_TextMatrix(.Rows - 1, 26)))

                    ' Each detail row counts toward both the current type and the current party,
                    ' and these counts decide whether a subtotal appears.
                    lngTotal1 = lngTotal1 + 1
                    lngTotal = lngTotal + 1

                    ' Advancing before writing subtotals lets the code compare the current group
                    ' key with the next record's key; at end of file both keys become empty, so
                    ' every open group ends.
                    rsInv.MoveNext()

                    Dim strtyp, strpname As String
                    strtyp = ""
                    strpname = ""
                    If rsInv.EOF Then
                        strpname = ""
                        strtyp = ""

                    Else

                        strpname = rsInv.Fields("pname").Value
                        strtyp = rsInv.Fields("invtype").Value
                    End If

                    i = 0
                    If Bytype = True And Byparty = False Then

                        ' A type subtotal is written only when the type ends and held more than
                        ' one row; a type with a single invoice gets no total row, as its detail
                        ' row already carries those figures.
                        If LastTypeID <> strtyp Then
                            If lngTotal1 > 1 Then
                                .Rows = .Rows + 1

                                ' The label includes the number of detail rows in the group, for
                                ' example Type Total: 3.
                                .set_TextMatrix(.Rows - 1, 0, "Type Total: " & lngTotal1)
                                .set_TextMatrix(.Rows - 1, 5, Format(sngTotTypeGrossG, "#0.00"))
                                .set_TextMatrix(.Rows - 1, 6, Format(sngTotTypeCollG, "#0.00"))

                                .set_TextMatrix(.Rows - 1, 7, CStr(sngTot1000T))
                                .set_TextMatrix(.Rows - 1, 8, CStr(sngTot500T))
                                .set_TextMatrix(.Rows - 1, 9, CStr(sngTot100T))
                                .set_TextMatrix(.Rows - 1, 10, CStr(sngTot50T))
                                .set_TextMatrix(.Rows - 1, 11, CStr(sngTot20T))
                                .set_TextMatrix(.Rows - 1, 12, CStr(sngTot10T))
                                .set_TextMatrix(.Rows - 1, 13, CStr(sngTot5T))
                                .set_TextMatrix(.Rows - 1, 14, CStr(sngTot2T))
                                .set_TextMatrix(.Rows - 1, 15, CStr(sngTot1T))

                                .set_TextMatrix(.Rows - 1, 16, Format(sngTotTypeG, "#0.00"))
                                .set_TextMatrix(.Rows - 1, 17, CStr(sngTotRet1000T))
                                .set_TextMatrix(.Rows - 1, 18, CStr(sngTotRet500T))
                                .set_TextMatrix(.Rows - 1, 19, CStr(sngTotRet100T))
                                .set_TextMatrix(.Rows - 1, 20, CStr(sngTotRet50T))
                                .set_TextMatrix(.Rows - 1, 21, CStr(sngTotRet20T))
                                .set_TextMatrix(.Rows - 1, 22, CStr(sngTotRet10T))
                                .set_TextMatrix(.Rows - 1, 23, CStr(sngTotRet5T))
                                .set_TextMatrix(.Rows - 1, 24, CStr(sngTotRet2T))
                                .set_TextMatrix(.Rows - 1, 25, CStr(sngTotRet1T))

                                .set_TextMatrix(.Rows - 1, 26, Format(sngTotTypeRet, "#0.00"))
                                .set_TextMatrix(.Rows - 1, 27, Format(sngTotTypeBal, "#0.00"))

                                .Row = .Rows - 1

                                ' CellFontBold applies only to the current cell, so Col is stepped
                                ' across every column to bold the whole subtotal row.
                                For i = 0 To .get_Cols - 1
                                    .Col = i
                                    .CellFontBold = True
                                Next
                                i = 0

                            End If
                        End If

                    ElseIf Bytype = False And Byparty = True Then

                        ' Party-only mode ends a party group the same way, using the per-party
                        ' totals and the party row count.
                        If LastPartyname <> strpname Then
                            If lngTotal > 1 Then
                                .Rows = .Rows + 1
                                .set_TextMatrix(.Rows - 1, 0, "Party Total: " & lngTotal)

                                .set_TextMatrix(.Rows - 1, 5, Format(sngTotPartyGrossG, "#0.00"))
                                .set_TextMatrix(.Rows - 1, 6, Format(sngTotPartyCollG, "#0.00"))

                                .set_TextMatrix(.Rows - 1, 7, CStr(sngTot1000G))
                                .set_TextMatrix(.Rows - 1, 8, CStr(sngTot500G))
                                .set_TextMatrix(.Rows - 1, 9, CStr(sngTot100G))
                                .set_TextMatrix(.Rows - 1, 10, CStr(sngTot50G))
                                .set_TextMatrix(.Rows - 1, 11, CStr(sngTot20G))
                                .set_TextMatrix(.Rows - 1, 12, CStr(sngTot10G))
                                .set_TextMatrix(.Rows - 1, 13, CStr(sngTot5G))
                                .set_TextMatrix(.Rows - 1, 14, CStr(sngTot2G))
                                .set_TextMatrix(.Rows - 1, 15, CStr(sngTot1G))

                                .set_TextMatrix(.Rows - 1, 16, Format(sngTotPartyG, "#0.00"))
                                .set_TextMatrix(.Rows - 1, 17, CStr(sngTotRet1000G))
                                .set_TextMatrix(.Rows - 1, 18, CStr(sngTotRet500G))
                                .set_TextMatrix(.Rows - 1, 19, CStr(sngTotRet100G))
                                .set_TextMatrix(.Rows - 1, 20, CStr(sngTotRet50G))
                                .set_TextMatrix(.Rows - 1, 21, CStr(sngTotRet20G))
                                .set_TextMatrix(.Rows - 1, 22, CStr(sngTotRet10G))
                                .set_TextMatrix(.Rows - 1, 23, CStr(sngTotRet5G))
                                .set_TextMatrix(.Rows - 1, 24, CStr(sngTotRet2G))
                                .set_TextMatrix(.Rows - 1, 25, CStr(sngTotRet1G))

                                .set_TextMatrix(.Rows - 1, 26, Format(sngTotPartyRet, "#0.00"))
                                .set_TextMatrix(.Rows - 1, 27, Format(sngTotPartyBal, "#0.00"))
                                .Row = .Rows - 1

                                For i = 0 To .get_Cols - 1
                                    .Col = i
                                    .CellFontBold = True
                                Next
                                i = 0
                            End If
                        End If

                    ElseIf Bytype = True And Byparty = True Then
                        ' In combined mode the party subtotal is written before the type subtotal
                        ' and is set in italics, while the type total below uses bold.
                        If LastPartyname <> strpname Then
                            If lngTotal > 1 Then
                                .Rows = .Rows + 1
                                .set_TextMatrix(.Rows - 1, 0, "Party Total: " & lngTotal)

                                .set_TextMatrix(.Rows - 1, 5, Format(sngTotPartyGrossG, "#0.00"))
                                .set_TextMatrix(.Rows - 1, 6, Format(sngTotPartyCollG, "#0.00"))

                                .set_TextMatrix(.Rows - 1, 7, CStr(sngTot1000G))
                                .set_TextMatrix(.Rows - 1, 8, CStr(sngTot500G))
                                .set_TextMatrix(.Rows - 1, 9, CStr(sngTot100G))
                                .set_TextMatrix(.Rows - 1, 10, CStr(sngTot50G))
                                .set_TextMatrix(.Rows - 1, 11, CStr(sngTot20G))
                                .set_TextMatrix(.Rows - 1, 12, CStr(sngTot10G))
                                .set_TextMatrix(.Rows - 1, 13, CStr(sngTot5G))
                                .set_TextMatrix(.Rows - 1, 14, CStr(sngTot2G))
                                .set_TextMatrix(.Rows - 1, 15, CStr(sngTot1G))

                                .set_TextMatrix(.Rows - 1, 16, Format(sngTotPartyG, "#0.00"))
                                .set_TextMatrix(.Rows - 1, 17, CStr(sngTotRet1000G))
                                .set_TextMatrix(.Rows - 1, 18, CStr(sngTotRet500G))
                                .set_TextMatrix(.Rows - 1, 19, CStr(sngTotRet100G))
                                .set_TextMatrix(.Rows - 1, 20, CStr(sngTotRet50G))
                                .set_TextMatrix(.Rows - 1, 21, CStr(sngTotRet20G))
                                .set_TextMatrix(.Rows - 1, 22, CStr(sngTotRet10G))
                                .set_TextMatrix(.Rows - 1, 23, CStr(sngTotRet5G))
                                .set_TextMatrix(.Rows - 1, 24, CStr(sngTotRet2G))
                                .set_TextMatrix(.Rows - 1, 25, CStr(sngTotRet1G))

                                .set_TextMatrix(.Rows - 1, 26, Format(sngTotPartyRet, "#0.00"))
                                .set_TextMatrix(.Rows - 1, 27, Format(sngTotPartyBal, "#0.00"))
                                .Row = .Rows - 1

                                For i = 0 To .get_Cols - 1
                                    .Col = i
                                    .CellFontItalic = True
                                Next
                                i = 0
                            End If

                        End If


                        ' The combined-mode type subtotal is written when the type ends and
                        ' lngTotal2, the party group count, exceeds 1; it then zeroes the party
                        ' row, type row and party group counters.
                        If LastTypeID <> strtyp Then
                            If lngTotal2 > 1 Then
                                .Rows = .Rows + 1

                                ' The label shows lngTotal1, the number of detail rows counted for
                                ' this type.
                                .set_TextMatrix(.Rows - 1, 0, "Type Total : " & lngTotal1)
                                .set_TextMatrix(.Rows - 1, 5, Format(sngTotTypeGrossG, "#0.00"))
                                .set_TextMatrix(.Rows - 1, 6, Format(sngTotTypeCollG, "#0.00"))

                                .set_TextMatrix(.Rows - 1, 7, CStr(sngTot1000T))
                                .set_TextMatrix(.Rows - 1, 8, CStr(sngTot500T))
                                .set_TextMatrix(.Rows - 1, 9, CStr(sngTot100T))
                                .set_TextMatrix(.Rows - 1, 10, CStr(sngTot50T))
                                .set_TextMatrix(.Rows - 1, 11, CStr(sngTot20T))
                                .set_TextMatrix(.Rows - 1, 12, CStr(sngTot10T))
                                .set_TextMatrix(.Rows - 1, 13, CStr(sngTot5T))
                                .set_TextMatrix(.Rows - 1, 14, CStr(sngTot2T))
                                .set_TextMatrix(.Rows - 1, 15, CStr(sngTot1T))

                                .set_TextMatrix(.Rows - 1, 16, Format(sngTotTypeG, "#0.00"))
                                .set_TextMatrix(.Rows - 1, 17, CStr(sngTotRet1000T))
                                .set_TextMatrix(.Rows - 1, 18, CStr(sngTotRet500T))
                                .set_TextMatrix(.Rows - 1, 19, CStr(sngTotRet100T))
                                .set_TextMatrix(.Rows - 1, 20, CStr(sngTotRet50T))
                                .set_TextMatrix(.Rows - 1, 21, CStr(sngTotRet20T))
                                .set_TextMatrix(.Rows - 1, 22, CStr(sngTotRet10T))
                                .set_TextMatrix(.Rows - 1, 23, CStr(sngTotRet5T))
                                .set_TextMatrix(.Rows - 1, 24, CStr(sngTotRet2T))
                                .set_TextMatrix(.Rows - 1, 25, CStr(sngTotRet1T))

                                .set_TextMatrix(.Rows - 1, 26, Format(sngTotTypeRet, "#0.00"))
                                .set_TextMatrix(.Rows - 1, 27, Format(sngTotTypeBal, "#0.00"))

                                .Row = .Rows - 1

                                For i = 0 To .get_Cols - 1
                                    .Col = i
                                    .CellFontBold = True
                                Next
                                i = 0
                                lngTotal = 0
                                lngTotal1 = 0
                                lngTotal2 = 0
                            End If
                        End If

                    End If

                    If Val(ArrDetail) > 0 Then rsInv.Close()
                Loop
            End If

            ' Count for the grand total label: party groups in party-only mode, type groups
            ' whenever grouping by type, and records when ungrouped.
            lngGTotal = 0
            If Byparty = True And Bytype = False Then
                lngGTotal = lngTotal2
            ElseIf Byparty = False And Bytype = True Then
                lngGTotal = lngTotal3
            ElseIf Byparty = True And Bytype = True Then
                lngGTotal = lngTotal3
            Else
                lngGTotal = Rcnt
            End If
            ' Three rows are added and the total goes in the middle one, leaving a blank row
            ' before and after it. With two parties in party-only mode lngGTotal is 2 and the row
            ' appears; with one party it does not.
            If lngGTotal > 1 Then
                .Rows = .Rows + 3
                .set_TextMatrix(.Rows - 2, 0, "G Total : " & lngGTotal)

                .set_TextMatrix(.Rows - 2, 5, Format(sngTotGrossGT, "#0.00"))
                .set_TextMatrix(.Rows - 2, 6, Format(sngTotcollGT, "#0.00"))

                .set_TextMatrix(.Rows - 2, 7, CStr(sngTot1000GT))
                .set_TextMatrix(.Rows - 2, 8, CStr(sngTot500GT))
                .set_TextMatrix(.Rows - 2, 9, CStr(sngTot100GT))
                .set_TextMatrix(.Rows - 2, 10, CStr(sngTot50GT))
                .set_TextMatrix(.Rows - 2, 11, CStr(sngTot20GT))
                .set_TextMatrix(.Rows - 2, 12, CStr(sngTot10GT))
                .set_TextMatrix(.Rows - 2, 13, CStr(sngTot5GT))
                .set_TextMatrix(.Rows - 2, 14, CStr(sngTot2GT))
                .set_TextMatrix(.Rows - 2, 15, CStr(sngTot1GT))

                .set_TextMatrix(.Rows - 2, 16, Format(sngTotG, "#0.00"))
                .set_TextMatrix(.Rows - 2, 17, CStr(sngTotRet1000GT))
                .set_TextMatrix(.Rows - 2, 18, CStr(sngTotRet500GT))
                .set_TextMatrix(.Rows - 2, 19, CStr(sngTotRet100GT))
                .set_TextMatrix(.Rows - 2, 20, CStr(sngTotRet50GT))
                .set_TextMatrix(.Rows - 2, 21, CStr(sngTotRet20GT))
                .set_TextMatrix(.Rows - 2, 22, CStr(sngTotRet10GT))
                .set_TextMatrix(.Rows - 2, 23, CStr(sngTotRet5GT))
                .set_TextMatrix(.Rows - 2, 24, CStr(sngTotRet2GT))
                .set_TextMatrix(.Rows - 2, 25, CStr(sngTotRet1GT))

                .set_TextMatrix(.Rows - 2, 26, Format(sngTotRet, "#0.00"))
                .set_TextMatrix(.Rows - 2, 27, Format(sngTotBal, "#0.00"))
                ' Row is pointed at the grand total row so the loop below formats its cells.
                .Row = .Rows - 2

                For i = 0 To .get_Cols - 1
                    ' Only column 0 and columns 6 to 27 are bolded and shaded yellow; columns 1 to
                    ' 5 keep plain formatting.
                    If i < 1 Or i > 5 Then
                        .Col = i
                        .CellFontBold = True
                        .CellBackColor = Color.Yellow
                    End If
                Next

            End If

            ' Row 0 is frozen as the header once all rows exist.
            .FixedRows = 1
            .FixedCols = 0
            .Col = 0

            If Byparty = True Or Bytype = True Then

                ' When grouping by party, columns 2 to 5 (party name, address, city, gross) are
                ' hidden by setting their width to 0; their values stay in the grid.
                If Byparty = True Then
                    .set_ColWidth(2, 0)
                    .set_ColWidth(3, 0)
                    .set_ColWidth(4, 0)
                    .set_ColWidth(5, 0)
                End If

                ' Puts the current row on row 2, the first row after the blank spacer, when that
                ' row exists.
                If .Rows > 2 Then
                    .Row = 2
                Else
                    .Row = 1
                End If


            Else
                .Row = 1
            End If
        End With
        ' Makes Label3 bold while keeping its font family and size.
        Frmreport.Label3.Font = New System.Drawing.Font(Frmreport.Label3.Font.name.ToString, CType(Frmreport.Label3.Font.size, Single), System.Drawing.FontStyle.Bold)
        ' Label3 shows the grouping title and the date range as dd/MM/yy.
        Frmreport.Label3.Text = StrGroupTitle & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Frmreport.Text = "Currency Transaction Report"
        ' The run is logged with the form caption and at most the first 200 characters of the
        ' label text.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        ' Closes the progress display opened on the first record.
        Call pmsCloseProcess(RetVal)
        Frmreport = Nothing
        ' Closes the connection and drops the recordset references before forcing a garbage
        ' collection.
        MyCon.Close()
        rsInv = Nothing
        rsdocword = Nothing
        GC.Collect()
    End Sub
End Class
