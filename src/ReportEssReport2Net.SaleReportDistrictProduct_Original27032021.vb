Option Strict Off
Option Explicit On
Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports System.Drawing.Font
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Fills the caller's form grid with a district-by-product sales summary for the date range.
    ''' For each district, then each product, it sums sale lines when qtype is 1 or 3, transfer-out
    ''' lines when qtype is 2 or 3, and credit-note lines for every qtype. It writes one row per
    ''' active product, with group, district and grand total rows around them. p_Dt1 and p_Dt2 are
    ''' month-first strings placed inside #...# SQL date literals, while cdt1 and cdt2 only feed the
    ''' captions. gpnme must be a quoted list and p_tprod1 an unquoted list of district numbers,
    ''' because both are pasted straight into IN clauses.
    ''' </summary>
    Public Sub SaleReportDistrictProduct_Original27032021(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal gpnme As String, ByVal qtype As Integer, ByVal p_tprod1 As String, ByVal allcr As Boolean, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Errors are resumed, so a failed query or grid call does not stop the report. The
        ' affected figures keep their last values, which are mostly the zeros set before each
        ' product, and the loops carry on. Bad input therefore shows up as missing or zero figures
        ' rather than as an exception.
        On Error Resume Next

        Dim mylog As New clsPmsErrorLog                                                 ' for logging error
        Dim p_CN As New ADODB.Connection                                                ' Object For Data Connection
        ' Every query below shares this one connection. It is closed at the end, or earlier on the
        ' progress-box exit inside the district loop.
        p_CN.Open(constring)                                         ' Opeing Data Connection
        Dim stitle As String                                                            ' topic string of progress
        Dim smsg As String                                                              ' message string of progress
        Dim strtempdate As String                                                       ' Temporary group name
        Dim strcommissiontempdate As String                                             ' previous group name
        Dim p_iProgressNo As Integer                                                    ' identification no for progress
        Dim vdb As Integer                                                              ' row no of flexgrid
        ' The TOT variables are grand totals over all districts. They are only ever added to, from
        ' a district's sums after that district's total row has been written.
        Dim TOTQty, TOTsret, TOTtin, TOTramt, TOTdisct, TOTNetamt, TOTalloc1, TOTcratio, TOTalloc As Double
        ' These variables total the current product group within one district and feed its group
        ' total row. They are reset on every group change and again at the start of each district.
        Dim v_groupqty, v_groupsret, v_grouptin, v_grouprate, v_groupamt, v_groupsqty, v_grouptout, v_groupcramt As Double
        ' The ssstot variables total one district. They are added into the TOT grand totals and
        ' then cleared once that district's block is finished.
        Dim ssstotQty, ssstotsret, ssstottin, ssstotramt, ssstotdisct, ssstotnetnetamt, ssstotalloc1, ssstotcratio, ssstotNetamt As Double
        ' The excess and short pairs exist at three levels: TOT for the whole report, vqty for the
        ' current group and vdist for the current district. All three are filled by splitting the
        ' text of the cases column.
        Dim TOTqtyexcess, TOTqtyshort, vqtyexcess, vqtyshort, vdistqtyexcess, vdistqtyshort As Double
        Dim strsqlstring As String
        Dim vjhpno1 As String
        ' vqty1 to vqty5 take the sale sums of quantity, free quantity, replacement quantity,
        ' amount and discount. vfqty1 to vfqty5 take the same five sums from transfer-out lines,
        ' and vf takes the credit amount.
        Dim vqty1, vqty2, vqty3, vqty4, vqty5 As Double
        Dim vfqty1, vfqty2, vfqty3, vfqty4, vfqty5, vf As Double
        Dim dblqty, dblfreeqty, dblrplqty, dblamount, dblcrvalue As Double

        Dim Total1, Total2 As Double
        Dim vgrpsy As Integer
        Dim vgrpdistrictno As Integer                                                   ' district no
        Dim dblamtofdiscount As Double                                                  ' Amount Of Discount
        Dim strcaseqty As String
        Dim StrPno As String = ""
        Dim RsProd As New ADODB.Recordset
        Dim RsDist As New ADODB.Recordset
        Dim RsCr As New ADODB.Recordset
        Dim RsTrans As New ADODB.Recordset
        Dim RsSale_Qty As New ADODB.Recordset
        Dim Rs_Trout_Qty As New ADODB.Recordset

        ' Index 0 of the array is not filled. columnhead(n) becomes the header of grid column n-1,
        ' so the twelve entries label columns 0 to 11.
        Dim columnhead(15) As String

        '*********FOR PROGRESS BAR********************
        stitle = "|| Sale Report, HQtr Product Wise ||"
        ' The caption shows the dates day-first through Format, while the SQL strings use the
        ' month-first text in p_Dt1 and p_Dt2.
        smsg = "Sale Report, HQtr Product Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = stitle
        myform.Label3.Text = smsg
        ' With letterformat 0 the form is shown while it fills. Any other value fills the form
        ' hidden.
        If letterformat = 0 Then myform.Show() Else myform.Hide()
        '**********************************************

        columnhead(1) = "PNO"
        columnhead(2) = "HQtr / GROUP / PRODUCT"
        columnhead(3) = "QTY"
        columnhead(4) = "FREE"
        columnhead(5) = "RPL"
        columnhead(6) = "AMT"
        columnhead(7) = "DISC"
        columnhead(8) = "NET AMT"
        columnhead(9) = "CR QTY"
        columnhead(10) = "CR AMT"
        columnhead(11) = "NET QTY"
        columnhead(12) = "CASES"

        'column heading define start
        myform.MSHFlexGrid1.Rows = 3
        ' Twelve columns are used: PNO, name, QTY, FREE, RPL, AMT, DISC, NET AMT, CR QTY, CR AMT,
        ' NET QTY and CASES, in that order. Every set_TextMatrix call below uses these column
        ' numbers.
        myform.MSHFlexGrid1.set_Cols(12)
        myform.mshflexgrid1.fixedrows = 1
        For vdb = 1 To 12
            ' Subtracting 1 maps array slots 1 to 12 onto grid columns 0 to 11.
            myform.MSHFlexGrid1.set_TextMatrix(0, vdb - 1, columnhead(vdb))
        Next vdb
        'column heading define end
        myform.MSHFlexGrid1.set_ColWidth(0, 800)
        myform.MSHFlexGrid1.set_ColWidth(1, 3000)
        myform.MSHFlexGrid1.set_ColWidth(2, 1000)
        myform.MSHFlexGrid1.set_ColWidth(3, 1000)
        myform.MSHFlexGrid1.set_ColWidth(4, 800)
        myform.MSHFlexGrid1.set_ColWidth(5, 1500)
        myform.MSHFlexGrid1.set_ColWidth(6, 1000)
        myform.MSHFlexGrid1.set_ColWidth(7, 1500)
        myform.MSHFlexGrid1.set_ColWidth(8, 1200)
        myform.MSHFlexGrid1.set_ColWidth(9, 1500)
        myform.MSHFlexGrid1.set_ColWidth(10, 1200)
        myform.MSHFlexGrid1.set_ColWidth(11, 1000)

        ' Alignment 1 is left-centre and 7 is right-centre in the flex grid's alignment values.
        ' The number and name columns are left-aligned, and every figure column from 2 onward is
        ' right-aligned.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(2, 7)
        myform.MSHFlexGrid1.set_ColAlignment(3, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(3, 7)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(4, 7)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(5, 7)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(6, 7)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(7, 7)
        myform.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(8, 7)
        myform.MSHFlexGrid1.set_ColAlignment(9, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(9, 7)
        myform.MSHFlexGrid1.set_ColAlignment(10, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(10, 7)
        myform.MSHFlexGrid1.set_ColAlignment(11, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(11, 7)

        ssstotQty = 0
        ssstotramt = 0
        ssstotnetnetamt = 0
        ssstotdisct = 0
        Total1 = 0
        Total2 = 0
        TOTQty = 0
        TOTsret = 0
        TOTtin = 0
        TOTramt = 0
        TOTdisct = 0
        TOTNetamt = 0
        TOTalloc1 = 0
        TOTcratio = 0
        TOTalloc = 0
        ssstotNetamt = 0
        strtempdate = ""
        strcommissiontempdate = ""
        vgrpsy = 0
        v_groupqty = 0
        v_groupsret = 0
        v_grouptin = 0
        v_grouprate = 0
        v_groupamt = 0
        v_groupsqty = 0
        v_grouptout = 0
        v_groupcramt = 0
        ' vdb is the next grid row to write. Row 0 is the fixed header and row 1 is left blank, so
        ' the first write lands on row 2. Rows is raised ahead of vdb so each write falls inside
        ' the grid.
        vdb = 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        vdb = vdb + 1

        Dim groupsale
        '---------------------------------------------------------------

        'Taking party no in a string with comma separator for those available in the frmparty database
        Dim strSqlTrans As String

        ' allcr adds the credit tables to both discovery queries below. A product or district that
        ' had only credit notes in the range can then still be picked up. Otherwise only sale and
        ' transfer-out documents are searched.
        If allcr = True Then
            ' The UNION gathers the distinct product numbers of detail lines on sale, transfer-out
            ' and credit documents dated in the range, and the outer DISTINCT select wraps it.
            ' Parties from every district count here, not only the chosen ones.
            strSqlTrans = "select distinct pno1 from sale left join saledetail on sale.invno=saledetail.invno where sale.invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#  and pno1<>null " & " union select distinct pno1 from transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno where transferout.invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# and pno1<>null " & " union  Select distinct pno1 from Credit left join Creditdetail on Credit.Creditno=Creditdetail.Creditno where Credit.Creditdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#  and pno1<>null"
            groupsale = ""
            groupsale = "Select distinct pno1 from(" & strSqlTrans & ")"
        Else
            strSqlTrans = "select distinct pno1 from sale left join saledetail on sale.invno=saledetail.invno where sale.invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#  and pno1<>null " & " union select distinct pno1 from transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno where transferout.invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# and pno1<>null "
            groupsale = ""
            groupsale = "Select distinct pno1 from(" & strSqlTrans & ")"
        End If

        RsTrans = Nothing
        RsTrans = New ADODB.Recordset
        RsTrans.Open(groupsale, p_CN, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ' Seeding the list with "0" keeps the later IN clause valid even when no product moved in
        ' the range. Two moved products would give "0,12,15", for example.
        StrPno = "0"
        Do While RsTrans.EOF = False
            If StrPno = "" Then
                StrPno = RsTrans.Fields("pno1").Value
            Else
                StrPno = StrPno & "," & RsTrans.Fields("pno1").Value
            End If
            RsTrans.MoveNext()
        Loop

        ' RsTrans is closed and cleared so that the same variable can open the district discovery
        ' query next.
        If Not IsNothing(RsTrans) Then
            If RsTrans.State = ADODB.ObjectStateEnum.adStateOpen Then
                RsTrans.Close()
            End If
            RsTrans = Nothing
        End If

        'for getting  selected distrtict list
        If allcr = True Then
            ' This query finds the party district of every sale and transfer-out document in the
            ' range, plus credit documents when allcr is set. It keeps a district only if the
            ' district is in the p_tprod1 list.
            strSqlTrans = "select distinct partydistrict from sale left join party on sale.pcode=party.pcode where partydistrict in(" & p_tprod1 & ") and sale.invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# " & " union select distinct partydistrict from transferout left join party on transferout.pcode=party.pcode where partydistrict in(" & p_tprod1 & ") and transferout.invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# " & " union  select distinct partydistrict from Credit left join party on Credit.pcode=party.pcode where partydistrict in(" & p_tprod1 & ") and Credit.creditdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# "
            groupsale = ""
            groupsale = " select distinct partydistrict from (" & strSqlTrans & ")"
        Else
            strSqlTrans = "select distinct partydistrict from sale left join party on sale.pcode=party.pcode where partydistrict in(" & p_tprod1 & ") and sale.invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# " & " union select distinct partydistrict from transferout left join party on transferout.pcode=party.pcode where partydistrict in(" & p_tprod1 & ") and transferout.invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# "
            groupsale = ""
            groupsale = " select distinct partydistrict from (" & strSqlTrans & ")"
        End If

        RsTrans = Nothing
        RsTrans = New ADODB.Recordset
        RsTrans.Open(groupsale, p_CN, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        Dim StrPnoDist As String
        ' The district list uses the same "0" seed, giving for example "0,3,7". The district query
        ' below therefore always has a non-empty IN list.
        StrPnoDist = "0"
        Do While RsTrans.EOF = False
            If StrPnoDist = "" Then
                StrPnoDist = RsTrans.Fields("partydistrict").Value
            Else
                StrPnoDist = StrPnoDist & "," & RsTrans.Fields("partydistrict").Value
            End If
            RsTrans.MoveNext()
        Loop

        If Not IsNothing(RsTrans) Then
            If RsTrans.State = ADODB.ObjectStateEnum.adStateOpen Then
                RsTrans.Close()
            End If
            RsTrans = Nothing
        End If

        ' Now Original code for report process

        '-------------------------------------------------------------
        strsqlstring = "Select product.* from product " _
                        & " WHERE saleable=True " _
                        & "And groupname In (" & gpnme & ") " _
                        & "And pno1 In (" & StrPno & ") " _
                        & "order by groupname,pname"

        ' The products kept are saleable, in the chosen groups and in the moved-product list. They
        ' are ordered by group and then name, and the group-change test in the product loop relies
        ' on this order to keep each group together.
        RsProd = Nothing
        RsProd = New ADODB.Recordset
        ' A static cursor makes RecordCount available, and it lets this one product recordset be
        ' rewound with MoveFirst for every district.
        RsProd.Open(strsqlstring, p_CN, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ' Districts come back ordered by name, and this order sets the order of the district
        ' blocks in the report.
        strsqlstring = "Select district.districtname,district.districtno from district" & _
                        " where district.districtno In(" & StrPnoDist & ")" & _
                        " order by districtname"
        RsDist = Nothing
        RsDist = New ADODB.Recordset
        RsDist.Open(strsqlstring, p_CN, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        Dim cntDist As Long
        ' With no matching districts, nothing is written below the headers and no progress box is
        ' opened. The user log is still written at the end.
        If RsDist.RecordCount > 0 Then
            RsDist.MoveFirst()
            cntDist = RsDist.RecordCount

            Do Until RsDist.EOF = True

                ' The group tracking is reset for each district. The first written product of
                ' every district therefore opens a new group heading, even when its group matches
                ' the last group of the previous district.
                strtempdate = ""
                strcommissiontempdate = ""
                vgrpsy = 0
                v_groupqty = 0
                v_groupsret = 0
                v_grouptin = 0
                v_grouprate = 0
                v_groupamt = 0
                v_groupsqty = 0
                v_grouptout = 0
                v_groupcramt = 0

                Dim p_cntuser As Long     'for progress box
                Dim s As Integer          'for progress box
                '************For Progress Bar object Implementaion*********************

                s = RsDist.AbsolutePosition

                ' AbsolutePosition is 1 for the first district, which opens the progress box and
                ' keeps its number. Every later district first calls pmsProcessStatus. A True
                ' result closes the box, the recordsets and the connection, and leaves the grid
                ' with the rows written so far.
                p_cntuser = s
                stitle = "Sale Report, HQtr Product Wise From  " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                If Val(p_cntuser) = 1 Then
                    p_iProgressNo = pmsSetProcess("Please Wait !!! Preparing Report.....", stitle)
                Else
                    If pmsProcessStatus(p_iProgressNo, "") = True Then
                        pmsCloseProcess(p_iProgressNo)
                        RsProd.Close()
                        RsDist.Close()
                        p_CN.Close()
                        Exit Sub
                    End If
                End If
                smsg = "Gathering Information....."

                '*****************************************************************************************************

                Dim i2 As Integer
                ' i2 marks that this district's heading is still pending. The heading is written
                ' once, just before the first product row that passes the activity test, so a
                ' district with no written rows gets no heading.
                i2 = 1

                vgrpdistrictno = RsDist.Fields("districtno").Value

                ''for product list
                If RsProd.RecordCount > 0 Then
                    ' The product recordset is rewound for each district. The RecordCount check
                    ' avoids calling MoveFirst on an empty recordset.
                    RsProd.MoveFirst()
                End If

                Do While RsProd.EOF = False
                    ' All per-product figures are reset here. A skipped query, or a sum that comes
                    ' back Null, then leaves zero rather than the previous product's values.
                    vqty1 = 0
                    vqty2 = 0
                    vqty3 = 0
                    vqty4 = 0
                    vqty5 = 0
                    ssstotNetamt = 0
                    vfqty1 = 0
                    vfqty2 = 0
                    vfqty3 = 0
                    vfqty4 = 0
                    vfqty5 = 0
                    vjhpno1 = RsProd.Fields("pno1").Value

                    ''---------------------------------------------------------------------------------

                    If qtype = 1 Or qtype = 3 Then
                        ' The query sums the detail lines of this product whose invoice is a sale
                        ' dated in the range to a party in this district. Amount is computed as
                        ' quantity*rate, and discount is summed separately. Str puts a leading
                        ' space before a positive number, so the trims give a bare number in the
                        ' SQL.
                        strsqlstring = "select sum(quantity) as ss,sum(freequantity) as ssfree,sum(repqty) as ssrepl,sum(quantity*rate) as sss,sum(discount) as sssdis from saledetail " & _
                                        "where invno in (select sale.invno from sale where ((invdate between # " & p_Dt1 & "#" & " And # " & p_Dt2 & "# ) " & _
                                        "And pcode in(select party.pcode from party where partydistrict=" & Microsoft.VisualBasic.LTrim(RTrim(Str(vgrpdistrictno))) & ")" & _
                                        ")) And pno1= " & Microsoft.VisualBasic.LTrim(RTrim(Str(vjhpno1)))

                        '**************************************************************************

                        RsSale_Qty = Nothing
                        RsSale_Qty = New ADODB.Recordset
                        RsSale_Qty.Open(strsqlstring, p_CN, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                        ' SUM over no matching lines returns Null. These checks keep the figure at
                        ' zero when the product had no sale in this district.
                        If IsDBNull(RsSale_Qty.Fields("ss").Value) = False Then
                            vqty1 = RsSale_Qty.Fields("ss").Value
                        End If

                        If IsDBNull(RsSale_Qty.Fields("ssfree").Value) = False Then
                            vqty2 = RsSale_Qty.Fields("ssfree").Value
                        End If
                        If IsDBNull(RsSale_Qty.Fields("ssrepl").Value) = False Then
                            vqty3 = RsSale_Qty.Fields("ssrepl").Value
                        End If
                        If IsDBNull(RsSale_Qty.Fields("SSS").Value) = False Then     'for Amount
                            vqty4 = RsSale_Qty.Fields("SSS").Value                    '---------------
                        End If

                        If IsDBNull(RsSale_Qty.Fields("sssdis").Value) = False Then
                            vqty5 = RsSale_Qty.Fields("sssdis").Value
                        End If

                        If Not IsNothing(RsSale_Qty) Then
                            If RsSale_Qty.State = ADODB.ObjectStateEnum.adStateOpen Then
                                RsSale_Qty.Close()
                            End If
                            RsSale_Qty = Nothing
                        End If

                    End If
                    '-------------------------------------------------------------------------------
                    If qtype = 2 Or qtype = 3 Then
                        ' This query has the same shape as the sale query, but it reads
                        ' transfer-out documents. Its five sums go into the vfqty variables
                        ' instead of vqty.
                        strsqlstring = "select sum(quantity) as ss,sum(freequantity) as ssfree,sum(repqty) as ssrepl,sum(quantity*rate) as sss,sum(discount) as sssdis from transferoutdetail where invno in (select transferout.invno from transferout where ((invdate between # " & p_Dt1 & "#" & " And # " & p_Dt2 & "# ) " & _
                                        "And pcode in(select party.pcode from party where partydistrict=" & Microsoft.VisualBasic.LTrim(RTrim(Str(vgrpdistrictno))) & "))" & " ) And pno1= " & Microsoft.VisualBasic.LTrim(RTrim(Str(vjhpno1)))

                        '************************************************************************

                        Rs_Trout_Qty = Nothing
                        Rs_Trout_Qty = New ADODB.Recordset
                        Rs_Trout_Qty.Open(strsqlstring, p_CN, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                        If IsDBNull(Rs_Trout_Qty.Fields("ss").Value) = False Then
                            vfqty1 = Rs_Trout_Qty.Fields("ss").Value
                        End If

                        If IsDBNull(Rs_Trout_Qty.Fields("ssfree").Value) = False Then
                            vfqty2 = Rs_Trout_Qty.Fields("ssfree").Value
                        End If
                        If IsDBNull(Rs_Trout_Qty.Fields("ssrepl").Value) = False Then
                            vfqty3 = Rs_Trout_Qty.Fields("ssrepl").Value
                        End If
                        If IsDBNull(Rs_Trout_Qty.Fields("SSS").Value) = False Then     'for Amount
                            vfqty4 = Rs_Trout_Qty.Fields("SSS").Value                    '---------------
                        End If

                        If IsDBNull(Rs_Trout_Qty.Fields("sssdis").Value) = False Then
                            vfqty5 = Rs_Trout_Qty.Fields("sssdis").Value
                        End If

                        If Not IsNothing(Rs_Trout_Qty) Then
                            If Rs_Trout_Qty.State = ADODB.ObjectStateEnum.adStateOpen Then
                                Rs_Trout_Qty.Close()
                            End If
                            Rs_Trout_Qty = Nothing
                        End If
                        '***********************************************************************
                    End If
                    ''---------------------------------------------------------------------------------

                    strsqlstring = "select sum(quantity+iif(isnull(quantityfree),0,quantityfree)) as ss, sum((amount)-discount) as sss from creditdetail where creditno in (select credit.creditno from credit where ((creditdate between # " & p_Dt1 & "#" & " And # " & p_Dt2 & "# ) " & _
                                "And pcode in(select party.pcode from party where partydistrict =" & Microsoft.VisualBasic.LTrim(RTrim(Str(vgrpdistrictno))) & ")" & _
                                ")) And (pno1= " & Microsoft.VisualBasic.LTrim(RTrim(Str(vjhpno1))) & " And status<>'P'" & ")"

                    ' In the credit query, ss adds quantity and free quantity, counting a null
                    ' free quantity as 0, and sss is amount less discount. Lines with status 'P'
                    ' are left out. RsCr stays open until after the row is written, because both
                    ' sums are read again further down.
                    RsCr = Nothing
                    RsCr = New ADODB.Recordset
                    RsCr.Open(strsqlstring, p_CN, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                    ' vf holds the credit amount, which is used only in the activity test. A
                    ' product row is written when any sale or transfer quantity, free figure or
                    ' replacement figure is above zero, or when this credit amount is above zero.
                    ' Amount, discount or credit quantity alone does not qualify a product.
                    vf = 0

                    If IsDBNull(RsCr.Fields("SSS").Value) = False Then     'for credit Amount
                        vf = RsCr.Fields("SSS").Value                    '---------------
                    End If
                    ''------------------------------------------------------------

                    If vqty1 > 0 Or vqty2 > 0 Or vqty3 > 0 Or vfqty1 > 0 Or vfqty2 > 0 Or vfqty3 > 0 Or vf > 0 Then

                        '---------------------------------------------------------
                        If i2 > 0 Then

                            myform.MSHFlexGrid1.Row = vdb
                            myform.MSHFlexGrid1.Col = 1
                            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                            myform.MSHFlexGrid1.set_TextMatrix(vdb, 1, RsDist.Fields("districtname").Value)
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                            vdb = vdb + 1

                            i2 = 0
                        End If

                        ' strtempdate holds the current product's group name and
                        ' strcommissiontempdate the previous one. UCase makes the comparison
                        ' case-insensitive, so two spellings that differ only in case count as one
                        ' group.
                        strtempdate = RsProd.Fields("groupname").Value
                        If UCase(strtempdate) <> UCase(strcommissiontempdate) Then

                            ' vgrpsy counts the product rows written for the previous group. A
                            ' total row is written only when that group had two or more rows, so a
                            ' group with one product gets just its heading and that row.
                            If vgrpsy >= 2 Then

                                'Group TOTAL Row ********************************************************************************
                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                myform.MSHFlexGrid1.Row = vdb
                                myform.MSHFlexGrid1.Col = 1
                                myform.MSHFlexGrid1.CellFontBold = True
                                ' Val(vgrpsy) shows the product count in the label, for example
                                ' "GROUP TOTAL : 3".
                                myform.MSHFlexGrid1.set_TextMatrix(vdb, 1, "GROUP TOTAL : " & Val(vgrpsy))

                                myform.MSHFlexGrid1.Row = vdb
                                myform.MSHFlexGrid1.Col = 2
                                myform.MSHFlexGrid1.CellFontBold = True
                                ' The group total columns are filled in order: v_groupqty as
                                ' quantity, v_groupsret as free, v_grouptin as replacement,
                                ' v_grouprate as amount, v_groupamt as discount, v_groupsqty as
                                ' net amount, v_grouptout as credit quantity and v_groupcramt as
                                ' credit amount.
                                myform.MSHFlexGrid1.set_TextMatrix(vdb, 2, v_groupqty)

                                myform.MSHFlexGrid1.Row = vdb
                                myform.MSHFlexGrid1.Col = 3
                                myform.MSHFlexGrid1.CellFontBold = True
                                myform.MSHFlexGrid1.set_TextMatrix(vdb, 3, v_groupsret)

                                myform.MSHFlexGrid1.Row = vdb
                                myform.MSHFlexGrid1.Col = 4
                                myform.MSHFlexGrid1.CellFontBold = True
                                myform.MSHFlexGrid1.set_TextMatrix(vdb, 4, v_grouptin)

                                myform.MSHFlexGrid1.Row = vdb
                                myform.MSHFlexGrid1.Col = 5
                                myform.MSHFlexGrid1.CellFontBold = True
                                myform.MSHFlexGrid1.set_TextMatrix(vdb, 5, Format(v_grouprate, "########0.00"))

                                myform.MSHFlexGrid1.Row = vdb
                                myform.MSHFlexGrid1.Col = 6
                                myform.MSHFlexGrid1.CellFontBold = True
                                myform.MSHFlexGrid1.set_TextMatrix(vdb, 6, Format(v_groupamt, "########0.00"))
                                '-added in revision here---------------------30/08/2019
                                myform.MSHFlexGrid1.Row = vdb
                                myform.MSHFlexGrid1.Col = 7
                                myform.MSHFlexGrid1.CellFontBold = True
                                myform.MSHFlexGrid1.set_TextMatrix(vdb, 7, Format(v_groupsqty, "########0.00"))
                                '--------------------------------------------

                                myform.MSHFlexGrid1.Row = vdb
                                myform.MSHFlexGrid1.Col = 8
                                myform.MSHFlexGrid1.CellFontBold = True
                                myform.MSHFlexGrid1.set_TextMatrix(vdb, 8, Format(v_grouptout, "########0.00"))

                                myform.MSHFlexGrid1.Row = vdb
                                myform.MSHFlexGrid1.Col = 9
                                myform.MSHFlexGrid1.CellFontBold = True
                                myform.MSHFlexGrid1.set_TextMatrix(vdb, 9, Format(v_groupcramt, "########0.00"))

                                myform.MSHFlexGrid1.Row = vdb
                                myform.MSHFlexGrid1.Col = 10
                                myform.MSHFlexGrid1.CellFontBold = True
                                ' Net quantity uses the same formula as the product rows: quantity
                                ' plus free plus replacement minus credit quantity.
                                myform.MSHFlexGrid1.set_TextMatrix(vdb, 10, Format(v_groupqty + v_groupsret + v_grouptin - v_grouptout, "########0.00"))

                                myform.MSHFlexGrid1.Row = vdb
                                myform.MSHFlexGrid1.Col = 11
                                myform.MSHFlexGrid1.CellFontBold = True
                                ' The group's excess and short case figures are joined with a
                                ' dash, for example "5-2".
                                myform.MSHFlexGrid1.set_TextMatrix(vdb, 11, CStr(vqtyexcess) & "-" & CStr(vqtyshort))
                                vdb = vdb + 1

                            End If
                            '****************************************************************************************************

                            myform.MSHFlexGrid1.Row = vdb
                            myform.MSHFlexGrid1.Col = 1
                            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                            ' This writes the yellow heading for the new group. The group
                            ' accumulators, including the group excess and short figures, are then
                            ' cleared so the next total row covers only this group.
                            myform.MSHFlexGrid1.set_TextMatrix(vdb, 1, RsProd.Fields("groupname").Value)
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                            vdb = vdb + 1

                            vgrpsy = 0
                            v_groupqty = 0
                            v_groupsret = 0
                            v_grouptin = 0
                            v_grouprate = 0
                            v_groupamt = 0
                            v_groupsqty = 0
                            v_grouptout = 0
                            v_groupcramt = 0
                            vqtyexcess = 0
                            vqtyshort = 0
                        End If
                        'For check group changes
                        strcommissiontempdate = RsProd.Fields("groupname").Value
                        ' The previous-group name is updated only after the change test. vgrpsy
                        ' then counts this product row toward the current group.
                        vgrpsy = vgrpsy + 1

                        myform.MSHFlexGrid1.set_TextMatrix(vdb, 0, RsProd.Fields("pno1").Value)

                        myform.MSHFlexGrid1.set_TextMatrix(vdb, 1, RsProd.Fields("pname").Value)

                        dblqty = 0

                        'DECALRE quantity
                        If vqty1 > 0 Then

                            ' Only positive sums are added. A sale quantity of 10 and a transfer
                            ' quantity of 5 give 15, while a negative sum from either source is
                            ' not counted.
                            dblqty = dblqty + vqty1
                        End If

                        If vfqty1 > 0 Then

                            dblqty = dblqty + vfqty1
                        End If

                        myform.MSHFlexGrid1.set_TextMatrix(vdb, 2, dblqty)

                        ' Each column figure is added to the district total and to the group
                        ' total. Grand totals receive these district totals only after the
                        ' district's total row.
                        ssstotQty = ssstotQty + dblqty
                        v_groupqty = v_groupqty + dblqty

                        dblfreeqty = 0
                        'DECLARE free quantity
                        If vqty2 > 0 Then

                            dblfreeqty = dblfreeqty + vqty2
                        End If

                        If vfqty2 > 0 Then

                            dblfreeqty = dblfreeqty + vfqty2
                        End If

                        myform.MSHFlexGrid1.set_TextMatrix(vdb, 3, dblfreeqty)

                        ssstotsret = ssstotsret + dblfreeqty
                        v_groupsret = v_groupsret + dblfreeqty

                        ' REPLACE QUANTITY STRAT 

                        dblrplqty = 0
                        If vqty3 > 0 Then

                            dblrplqty = dblrplqty + vqty3
                        End If

                        If vfqty3 > 0 Then

                            dblrplqty = dblrplqty + vfqty3
                        End If

                        myform.MSHFlexGrid1.set_TextMatrix(vdb, 4, dblrplqty)

                        ssstottin = ssstottin + dblrplqty
                        v_grouptin = v_grouptin + dblrplqty

                        dblamount = 0
                        dblamtofdiscount = 0
                        'DECLARE Amount
                        If vqty4 > 0 Then

                            dblamount = dblamount + vqty4
                        End If
                        If vfqty4 > 0 Then

                            dblamount = dblamount + vfqty4
                        End If

                        ' Amount is the sale quantity*rate plus the transfer-out quantity*rate.
                        ' Net amount is then amount less discount: an amount of 1000 with a
                        ' discount of 50 gives 950 in column 7 and in both running totals.
                        myform.MSHFlexGrid1.set_TextMatrix(vdb, 5, Format(dblamount, "########0.00"))

                        ssstotramt = ssstotramt + dblamount
                        v_grouprate = v_grouprate + dblamount

                        'DECLARE Amount Of Discount
                        If vqty5 > 0 Then

                            dblamtofdiscount = dblamtofdiscount + vqty5
                        End If
                        If vfqty5 > 0 Then

                            dblamtofdiscount = dblamtofdiscount + vfqty5
                        End If

                        myform.MSHFlexGrid1.set_TextMatrix(vdb, 6, Format(dblamtofdiscount, "########0.00"))

                        ssstotdisct = ssstotdisct + dblamtofdiscount
                        v_groupamt = v_groupamt + dblamtofdiscount
                        ssstotnetnetamt = ssstotnetnetamt + (dblamount - dblamtofdiscount)
                        v_groupsqty = v_groupsqty + (dblamount - dblamtofdiscount)

                        myform.MSHFlexGrid1.set_TextMatrix(vdb, 7, Format(dblamount - dblamtofdiscount, "########0.00"))

                        ''-------------------------------------------------------------------------
                        dblcrvalue = 0
                        ' dblcrvalue is used twice. First it holds the credit quantity for column
                        ' 8 and for the net quantity. It is then reloaded with the credit amount
                        ' for column 9 and for the credit amount totals.
                        If IsDBNull(RsCr.Fields("ss").Value) = False Then

                            dblcrvalue = RsCr.Fields("ss").Value
                        End If

                        ssstotalloc1 = ssstotalloc1 + dblcrvalue
                        v_grouptout = v_grouptout + dblcrvalue

                        myform.MSHFlexGrid1.set_TextMatrix(vdb, 8, Format(dblcrvalue, "########0.00"))

                        ' Net quantity is quantity plus free plus replacement minus credit
                        ' quantity: 15 + 2 + 1 - 3 = 15.
                        myform.MSHFlexGrid1.set_TextMatrix(vdb, 10, Format(dblqty + dblfreeqty + dblrplqty - dblcrvalue, "########0.00"))

                        ssstotNetamt = ssstotNetamt + (dblqty + dblfreeqty + dblrplqty - dblcrvalue)

                        dblcrvalue = 0
                        If IsDBNull(RsCr.Fields("SSS").Value) = False Then

                            dblcrvalue = RsCr.Fields("SSS").Value
                        End If

                        myform.MSHFlexGrid1.set_TextMatrix(vdb, 9, Format(dblcrvalue, "########0.00"))

                        '------------Below code is for calculating case qty------------------start----4/02/2020
                        Dim dblcaseQty As Double
                        dblcaseQty = 0
                        strcaseqty = ""

                        ' The product's noofcase and the row quantity are passed to CaseConv, and
                        ' its text goes into the cases column. That text is read back from column
                        ' Cols-1, which is the same column 11, so that it can be split below.
                        dblcaseQty = RsProd.Fields("noofcase").Value
                        myform.MSHFlexGrid1.set_TextMatrix(vdb, 11, CaseConv((dblcaseQty), (dblqty), 0))

                        strcaseqty = myform.MSHFlexGrid1.get_TextMatrix(vdb, myform.MSHFlexGrid1.get_Cols - 1)
                        'Split the values at from first "-" sign and assign
                        ' Get the cases symbol position
                        If InStr(strcaseqty, "-", CompareMethod.Binary) > 1 Then
                            ' The text is split at the first dash. "3-4" adds 3 to the excess
                            ' total and 4 to the short total. The part before the dash counts only
                            ' when the dash is past the first character, so "-4" adds only 4. With
                            ' no dash, InStr gives 0 and Mid from position 1 returns the whole
                            ' text, which all goes to the short total.
                            TOTqtyexcess = TOTqtyexcess + Val(Mid(strcaseqty, 1, InStr(strcaseqty, "-", CompareMethod.Binary) - 1))
                        End If

                        TOTqtyshort = TOTqtyshort + Val(Mid(strcaseqty, InStr(strcaseqty, "-", CompareMethod.Binary) + 1))

                        If InStr(strcaseqty, "-", CompareMethod.Binary) > 1 Then
                            vqtyexcess = vqtyexcess + Val(Mid(strcaseqty, 1, InStr(strcaseqty, "-", CompareMethod.Binary) - 1))
                        End If

                        ' The same split feeds the group-level pair, which the group total row
                        ' shows.
                        vqtyshort = vqtyshort + Val(Mid(strcaseqty, InStr(strcaseqty, "-", CompareMethod.Binary) + 1))

                        If InStr(strcaseqty, "-", CompareMethod.Binary) > 1 Then
                            vdistqtyexcess = vdistqtyexcess + Val(Mid(strcaseqty, 1, InStr(strcaseqty, "-", CompareMethod.Binary) - 1))
                        End If

                        ' The same split feeds the district-level pair, which the district TOTAL
                        ' row shows.
                        vdistqtyshort = vdistqtyshort + Val(Mid(strcaseqty, InStr(strcaseqty, "-", CompareMethod.Binary) + 1))

                        '------------Below code is for calculating case qty------------------end----

                        ssstotcratio = ssstotcratio + dblcrvalue
                        ' The credit amount just loaded into dblcrvalue is added to the district
                        ' and group credit-amount totals.
                        v_groupcramt = v_groupcramt + dblcrvalue

                        'Rows Increase Command
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        vdb = vdb + 1
                    End If

                    ' The credit recordset is closed once per product, whether or not a row was
                    ' written, so the next product reopens it with its own query.
                    If Not IsNothing(RsCr) Then
                        If RsCr.State = ADODB.ObjectStateEnum.adStateOpen Then
                            RsCr.Close()
                        End If
                        RsCr = Nothing
                    End If

                    RsProd.MoveNext()
                Loop
                ' ********* FOR DISPLAY GROUP WISE TOTAL *********************************
                If vgrpsy > 1 Then

                    ' After the last product of a district, the final group's total row is written
                    ' under the same two-row rule, since vgrpsy > 1 matches vgrpsy >= 2.
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    myform.MSHFlexGrid1.Row = vdb
                    myform.MSHFlexGrid1.Col = 1
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(vdb, 1, "GROUP TOTAL : " & Val(vgrpsy))

                    myform.MSHFlexGrid1.Row = vdb
                    myform.MSHFlexGrid1.Col = 2
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(vdb, 2, v_groupqty)

                    myform.MSHFlexGrid1.Row = vdb
                    myform.MSHFlexGrid1.Col = 3
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(vdb, 3, v_groupsret)

                    myform.MSHFlexGrid1.Row = vdb
                    myform.MSHFlexGrid1.Col = 4
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(vdb, 4, v_grouptin)

                    myform.MSHFlexGrid1.Row = vdb
                    myform.MSHFlexGrid1.Col = 5
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(vdb, 5, Format(v_grouprate, "########0.00"))

                    myform.MSHFlexGrid1.Row = vdb
                    myform.MSHFlexGrid1.Col = 6
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(vdb, 6, Format(v_groupamt, "########0.00"))
                    '-added in revision here---------------------30/08/2019
                    myform.MSHFlexGrid1.Row = vdb
                    myform.MSHFlexGrid1.Col = 7
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(vdb, 7, Format(v_groupsqty, "########0.00"))
                    '--------------------------------------------

                    myform.MSHFlexGrid1.Row = vdb
                    myform.MSHFlexGrid1.Col = 8
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(vdb, 8, Format(v_grouptout, "########0.00"))

                    myform.MSHFlexGrid1.Row = vdb
                    myform.MSHFlexGrid1.Col = 9
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(vdb, 9, Format(v_groupcramt, "########0.00"))

                    myform.MSHFlexGrid1.Row = vdb
                    myform.MSHFlexGrid1.Col = 10
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(vdb, 10, Format(v_groupqty + v_groupsret + v_grouptin - v_grouptout, "########0.00"))

                    myform.MSHFlexGrid1.Row = vdb
                    myform.MSHFlexGrid1.Col = 11
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(vdb, 11, CStr(vqtyexcess) & "-" & CStr(vqtyshort))
                    vdb = vdb + 1

                End If

                ''*********END 1st WHILE LOOP PNO ************************
                If ssstotQty > 0 Or ssstotsret > 0 Or ssstottin > 0 Or ssstotramt > 0 Or ssstotdisct > 0 Or ssstotnetnetamt > 0 Or ssstotcratio > 0 Then
                    ' The district TOTAL row is written only when one of these district sums is
                    ' positive. Credit quantity on its own does not trigger it.
                    myform.MSHFlexGrid1.Row = vdb
                    myform.MSHFlexGrid1.Col = 1
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(vdb, 1, "TOTAL : ")

                    myform.MSHFlexGrid1.Row = vdb
                    myform.MSHFlexGrid1.Col = 2
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(vdb, 2, ssstotQty)

                    myform.MSHFlexGrid1.Row = vdb
                    myform.MSHFlexGrid1.Col = 3
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(vdb, 3, ssstotsret)

                    myform.MSHFlexGrid1.Row = vdb
                    myform.MSHFlexGrid1.Col = 4
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(vdb, 4, ssstottin)

                    myform.MSHFlexGrid1.Row = vdb
                    myform.MSHFlexGrid1.Col = 5
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(vdb, 5, Format(ssstotramt, "########0.00"))

                    myform.MSHFlexGrid1.Row = vdb
                    myform.MSHFlexGrid1.Col = 6
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(vdb, 6, Format(ssstotdisct, "########0.00"))

                    myform.MSHFlexGrid1.Row = vdb
                    myform.MSHFlexGrid1.Col = 7
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(vdb, 7, Format(ssstotnetnetamt, "########0.00"))

                    myform.MSHFlexGrid1.Row = vdb
                    myform.MSHFlexGrid1.Col = 8
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(vdb, 8, Format(ssstotalloc1, "########0.00"))

                    myform.MSHFlexGrid1.Row = vdb
                    myform.MSHFlexGrid1.Col = 9
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(vdb, 9, Format(ssstotcratio, "########0.00"))

                    myform.MSHFlexGrid1.Row = vdb
                    myform.MSHFlexGrid1.Col = 10
                    myform.MSHFlexGrid1.CellFontBold = True
                    ' The district's net quantity uses the same quantity plus free plus
                    ' replacement minus credit quantity formula as the product and group rows.
                    myform.MSHFlexGrid1.set_TextMatrix(vdb, 10, Format(ssstotQty + ssstotsret + ssstottin - ssstotalloc1, "########0.00"))

                    myform.MSHFlexGrid1.Row = vdb
                    myform.MSHFlexGrid1.Col = 11
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(vdb, 11, CStr(vdistqtyexcess) & "-" & CStr(vdistqtyshort))

                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    vdb = vdb + 1

                    myform.MSHFlexGrid1.Row = vdb
                    myform.MSHFlexGrid1.Col = 8
                    myform.MSHFlexGrid1.CellFontBold = True
                    ' The "Less Cr :" row shows net amount minus credit amount. A district with a
                    ' net amount of 950 and credit notes worth 200 shows 750.
                    myform.MSHFlexGrid1.set_TextMatrix(vdb, 8, "Less Cr :")

                    myform.MSHFlexGrid1.Row = vdb
                    myform.MSHFlexGrid1.Col = 9
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(vdb, 9, Format(ssstotnetnetamt - ssstotcratio, "########0.00"))

                    ''*******GRAND TOTAL TILL RECORD FOR DISTRICT LOOP**********
                    TOTalloc = TOTalloc + ssstotNetamt
                    ' The district's sums are added into the grand totals only when its TOTAL row
                    ' was written.
                    TOTQty = TOTQty + ssstotQty
                    TOTsret = TOTsret + ssstotsret
                    TOTtin = TOTtin + ssstottin
                    TOTramt = TOTramt + ssstotramt
                    TOTdisct = TOTdisct + ssstotdisct
                    TOTNetamt = TOTNetamt + ssstotnetnetamt
                    TOTalloc1 = TOTalloc1 + ssstotalloc1
                    TOTcratio = TOTcratio + ssstotcratio
                End If

                ' The district sums and excess/short figures are cleared for the next district,
                ' whether or not a TOTAL row was written.
                vdistqtyexcess = 0
                vdistqtyshort = 0
                ssstotQty = 0
                ssstotsret = 0
                ssstottin = 0
                ssstotramt = 0
                ssstotdisct = 0
                ssstotnetnetamt = 0
                ssstotalloc1 = 0
                ssstotcratio = 0
                ssstotNetamt = 0

                RsDist.MoveNext()
            Loop

            If Not IsNothing(RsProd) Then
                If RsProd.State = ADODB.ObjectStateEnum.adStateOpen Then

                    ' The product recordset is closed only after all districts, because each
                    ' district rewinds and rereads it.
                    RsProd.Close()

                End If
                RsProd = Nothing
            End If

            '//-----------------------------------------------------------------------------
            'grand total

            If TOTQty > 0 Or TOTsret > 0 Or TOTtin > 0 Or TOTramt > 0 Or TOTdisct > 0 Or TOTNetamt > 0 Or TOTcratio > 0 Then

                ' Two rows are added and vdb skips one, so a blank row separates the grand total
                ' from the last district block.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
                vdb = vdb + 2

                myform.MSHFlexGrid1.Row = vdb
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(vdb, 1, "GRAND TOTAL : ")

                myform.MSHFlexGrid1.Row = vdb
                myform.MSHFlexGrid1.Col = 2
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(vdb, 2, TOTQty)

                myform.MSHFlexGrid1.Row = vdb
                myform.MSHFlexGrid1.Col = 3
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(vdb, 3, TOTsret)

                myform.MSHFlexGrid1.Row = vdb
                myform.MSHFlexGrid1.Col = 4
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(vdb, 4, TOTtin)

                myform.MSHFlexGrid1.set_TextMatrix(vdb, 5, Format(TOTramt, "########0.00"))

                myform.MSHFlexGrid1.Row = vdb
                myform.MSHFlexGrid1.Col = 5
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(vdb, 6, Format(TOTdisct, "########0.00"))

                myform.MSHFlexGrid1.Row = vdb
                myform.MSHFlexGrid1.Col = 6
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(vdb, 7, Format(TOTNetamt, "########0.00"))

                myform.MSHFlexGrid1.Row = vdb
                myform.MSHFlexGrid1.Col = 7
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(vdb, 8, Format(TOTalloc1, "########0.00"))

                myform.MSHFlexGrid1.Row = vdb
                myform.MSHFlexGrid1.Col = 8
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(vdb, 9, Format(TOTcratio, "########0.00"))

                myform.MSHFlexGrid1.Row = vdb
                myform.MSHFlexGrid1.Col = 9
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(vdb, 10, Format(TOTQty + TOTsret + TOTtin - TOTalloc1, "########0.00"))

                myform.MSHFlexGrid1.Row = vdb
                myform.MSHFlexGrid1.Col = 10
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow

                myform.MSHFlexGrid1.Row = vdb
                myform.MSHFlexGrid1.Col = 11
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                ' The grand excess and short figures are summed from every product row's cases
                ' text, not from the district rows.
                myform.MSHFlexGrid1.set_TextMatrix(vdb, 11, CStr(TOTqtyexcess) & "-" & CStr(TOTqtyshort))

                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                vdb = vdb + 1

                myform.MSHFlexGrid1.Row = vdb
                myform.MSHFlexGrid1.Col = 8
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                ' The grand "Less Cr :" row is net amount minus credit amount over all districts,
                ' with the same arithmetic as each district's row.
                myform.MSHFlexGrid1.set_TextMatrix(vdb, 8, "Less Cr :")

                myform.MSHFlexGrid1.Row = vdb
                myform.MSHFlexGrid1.Col = 9
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(vdb, 9, Format(TOTNetamt - TOTcratio, "########0.00"))

            End If
            ''*********END 1st WHILE LOOP DIST************************
            If Not IsNothing(RsDist) Then
                If RsDist.State = ADODB.ObjectStateEnum.adStateOpen Then

                    RsDist.Close()

                End If
                RsDist = Nothing
            End If
            ' The progress box is closed here. This runs only when districts existed, since only
            ' then was the box opened.
            pmsCloseProcess(p_iProgressNo)
        End If
        '****************Write User Log***********************
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        ' The log entry above takes the form caption and the first 200 characters of the label,
        ' and it is written before the connection is closed.
        p_CN.Close()
        RsProd = Nothing
        RsDist = Nothing
        RsCr = Nothing
        RsTrans = Nothing
        RsSale_Qty = Nothing
        Rs_Trout_Qty = Nothing
        ' All recordset and connection references have been cleared by this point. The forced
        ' collection lets their COM wrappers be finalized now rather than later.
        System.GC.Collect()

    End Sub
End Class
