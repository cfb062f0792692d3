' Fills a form's flex grid with party records from an ADO database, grouped by account group and
' then by district, with a heading row for each group and district, a bold count row after each
' one that holds more than one party, and a grand total at the end. The method opens one
' connection and reads the tax column captions from the parameter table. It then sets up 27 headed
' columns and builds the party query, passing the district list through PartyGroupDistrictNoList
' first. Records are handled in query order by control-break logic that shares one grid row
' cursor, cnt, and three counters. When letterformat is 0, a progress window is opened on the
' first record and checked on each later record, and the form is shown at the end; otherwise the
' form is hidden. The method finishes by writing a user log entry.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class ReportEssReport2Net
	Public Sub MR_PartyListGroupDetail_org26112019(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TGroup As Object, ByVal P_Tdis As Object, ByVal LoginOperator As String, ByVal RptMenuPath As String, ByVal RptLegend As Object, ByVal letterformat As String)
        ' Under this statement a failing step is skipped and execution goes on with the next line,
        ' so a bad field value or grid call leaves that cell or step undone and does not stop the
        ' report.
        On Error Resume Next
        Dim dsname As ADODB.Connection
        Dim getRptDefault As String
        Dim p_constring As String
        Dim rsfetch As New ADODB.Recordset
        Dim rs As New ADODB.Recordset
        Dim I As Integer
        Dim JtHead(32) As String
        Dim gAsOn As String
        Dim p_groupname As String
        Dim p_districtname As String
        Dim pp_districtname As String
        Dim cnt As Integer
        Dim groupsum As Integer
        Dim prevgroup As String
        Dim gcnt As Integer
        Dim discnt As Integer
        Dim distotal As Integer
        Dim ps As Integer
        Dim totrecord As Long
        Dim prevdistrict As String
        Dim procLabel1 As String
        Dim counter As Object
        Dim xh As Long
        dsname = New ADODB.Connection
        dsname.Open(constring)

        ' Only the first row of the parameter table is read: its LOCALTAXNAME and CENTRALTAXNAME
        ' values become the captions of the two tax-number columns.
        getRptDefault = "select * from parameter"
        rs = Nothing
        rs = New ADODB.Recordset
        rs.Open(getRptDefault, dsname, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ' JtHead is filled from index 1, so cnt ends at 27 here, which is the number of grid
        ' columns.
        cnt = 1
        JtHead(cnt) = "PCODE"
        cnt = cnt + 1
        JtHead(cnt) = "PARTY / HQtr"
        cnt = cnt + 1
        JtHead(cnt) = "ADDRESS"
        cnt = cnt + 1
        JtHead(cnt) = "CITY"
        cnt = cnt + 1
        JtHead(cnt) = "HQtr"
        cnt = cnt + 1
        JtHead(cnt) = "STATE"
        cnt = cnt + 1
        JtHead(cnt) = "CONTACT PERSON"
        cnt = cnt + 1
        JtHead(cnt) = "PHONE"
        cnt = cnt + 1
        JtHead(cnt) = "FAX"
        cnt = cnt + 1
        JtHead(cnt) = "EMAIL"
        cnt = cnt + 1
        JtHead(cnt) = "TRANSPORT"
        cnt = cnt + 1
        JtHead(cnt) = "DL NO"
        cnt = cnt + 1
        JtHead(cnt) = rs.Fields("LOCALTAXNAME").Value.ToString
        cnt = cnt + 1
        JtHead(cnt) = rs.Fields("CENTRALTAXNAME").Value.ToString
        cnt = cnt + 1
        JtHead(cnt) = "CREDIT LIMIT"
        cnt = cnt + 1
        JtHead(cnt) = "CREDIT DAYS"
        cnt = cnt + 1
        JtHead(cnt) = "CREDIT DATE"
        cnt = cnt + 1
        JtHead(cnt) = "STATUS"
        cnt = cnt + 1
        JtHead(cnt) = "BANK"
        cnt = cnt + 1
        JtHead(cnt) = "REF BY"
        cnt = cnt + 1
        JtHead(cnt) = "BILLING ON"
        cnt = cnt + 1
        JtHead(cnt) = "STATE CODE"
        cnt = cnt + 1
        JtHead(cnt) = "STATE NAME"
        cnt = cnt + 1
        JtHead(cnt) = "PAN CARD"
        cnt = cnt + 1
        JtHead(cnt) = "AADHAR NO"
        cnt = cnt + 1
        JtHead(cnt) = "PARTY TYPE"
        cnt = cnt + 1
        JtHead(cnt) = "SERIES"


        ' cnt is 27 at this point, one column per caption.
        myform.MSHFlexGrid1.set_Cols(cnt)

        ' Row 0 is the fixed caption row. Data rows are added one at a time as the loop writes
        ' them.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.fixedRows = 1

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.text = "|| Account Group Report Listing ||"
        myform.Label3.text = "Account Group Detail [HQtr], " & gAsOn & " AS ON : " & Format(Now, "dd/MM/yy")

        ' JtHead starts at index 1 but grid columns start at 0, hence counter + 1.
        For counter = 0 To cnt - 1
            myform.MSHFlexGrid1.set_TextMatrix(0, counter, JtHead(counter + 1))
        Next

        cnt = 0
        ' The alignment value 1 is left-centre and 7 is right-centre in the flex grid's alignment
        ' settings. Right-centre is used for HQtr, CREDIT LIMIT, CREDIT DAYS and STATE CODE
        ' (columns 4, 14, 15 and 21). Each block that follows moves cnt on by one, so columns 0 to
        ' 26 are all set.
        myform.MSHFlexGrid1.set_ColAlignment(cnt, 1)
        myform.MSHFlexGrid1.set_ColWidth(cnt, 1000)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(cnt, 1)


        cnt = cnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(cnt, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(cnt, 1)
        myform.MSHFlexGrid1.set_ColWidth(cnt, 3000)

        cnt = cnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(cnt, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(cnt, 1)
        myform.MSHFlexGrid1.set_ColWidth(cnt, 3000)

        cnt = cnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(cnt, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(cnt, 1)
        myform.MSHFlexGrid1.set_ColWidth(cnt, 1200)

        cnt = cnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(cnt, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(cnt, 7)
        myform.MSHFlexGrid1.set_ColWidth(cnt, 800)

        cnt = cnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(cnt, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(cnt, 1)
        myform.MSHFlexGrid1.set_ColWidth(cnt, 1500)

        cnt = cnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(cnt, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(cnt, 1)
        myform.MSHFlexGrid1.set_ColWidth(cnt, 1500)

        cnt = cnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(cnt, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(cnt, 1)
        myform.MSHFlexGrid1.set_ColWidth(cnt, 1500)

        cnt = cnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(cnt, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(cnt, 1)
        myform.MSHFlexGrid1.set_ColWidth(cnt, 1500)

        cnt = cnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(cnt, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(cnt, 1)
        myform.MSHFlexGrid1.set_ColWidth(cnt, 1500)

        cnt = cnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(cnt, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(cnt, 1)
        myform.MSHFlexGrid1.set_ColWidth(cnt, 1500)

        cnt = cnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(cnt, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(cnt, 1)
        myform.MSHFlexGrid1.set_ColWidth(cnt, 1500)

        cnt = cnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(cnt, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(cnt, 1)
        myform.MSHFlexGrid1.set_ColWidth(cnt, 1500)

        cnt = cnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(cnt, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(cnt, 1)
        myform.MSHFlexGrid1.set_ColWidth(cnt, 1500)

        cnt = cnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(cnt, 7)
        myform.MSHFlexGrid1.set_ColWidth(cnt, 1500)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(cnt, 7)

        cnt = cnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(cnt, 7)
        myform.MSHFlexGrid1.set_ColWidth(cnt, 1500)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(cnt, 7)

        cnt = cnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(cnt, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(cnt, 1)
        myform.MSHFlexGrid1.set_ColWidth(cnt, 1400)

        cnt = cnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(cnt, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(cnt, 1)
        myform.MSHFlexGrid1.set_ColWidth(cnt, 1400)

        cnt = cnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(cnt, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(cnt, 1)
        myform.MSHFlexGrid1.set_ColWidth(cnt, 1400)

        cnt = cnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(cnt, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(cnt, 1)
        myform.MSHFlexGrid1.set_ColWidth(cnt, 1400)

        cnt = cnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(cnt, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(cnt, 1)
        myform.MSHFlexGrid1.set_ColWidth(cnt, 1400)

        cnt = cnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(cnt, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(cnt, 7)
        myform.MSHFlexGrid1.set_ColWidth(cnt, 1500)

        cnt = cnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(cnt, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(cnt, 1)
        myform.MSHFlexGrid1.set_ColWidth(cnt, 1500)

        cnt = cnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(cnt, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(cnt, 1)
        myform.MSHFlexGrid1.set_ColWidth(cnt, 1500)

        cnt = cnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(cnt, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(cnt, 1)
        myform.MSHFlexGrid1.set_ColWidth(cnt, 1500)

        cnt = cnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(cnt, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(cnt, 1)
        myform.MSHFlexGrid1.set_ColWidth(cnt, 1500)

        cnt = cnt + 1
        myform.MSHFlexGrid1.set_ColAlignment(cnt, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(cnt, 1)
        myform.MSHFlexGrid1.set_ColWidth(cnt, 1400)

        ' cnt becomes the grid row cursor. After the Rows + 1 and cnt + 1 below, Rows is 4 and cnt
        ' is 2, so row 1 stays blank and Rows stays two ahead of cnt for as long as each write
        ' adds one row.
        cnt = 1
        p_districtname = ""
        pp_districtname = ""
        discnt = 0

        ' The grouping below depends on the ORDER BY clause. Rows must arrive sorted by group and
        ' then district, or a group or district would appear more than once with its count split.
        ' The WHERE clause on district.districtno keeps only parties whose district is in the
        ' list, and only account types 1 and 3.
        p_constring = "select party.* as pq,district.districtname as districtname,groupaccount.groupname as groupname,statemaster.statename,billseries.seriesname from ((((party left join district on district.districtno = party.partydistrict) left join groupaccount on groupaccount.groupaccno = party.accounttype)left join statemaster on party.statecode=statemaster.statecode)Left join partydetail on party.pcode=partydetail.pcode)left join billseries on partydetail.billseries=billseries.SerialNo " & _
                  " where district.districtno in (" & PartyGroupDistrictNoList(P_Tdis) & ") and  accounttype in (1,3) order by groupname, district.districtname,pname"

        rsfetch = Nothing
        rsfetch = New ADODB.Recordset
        rsfetch.Open(p_constring, dsname, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        cnt = cnt + 1
        xh = rsfetch.RecordCount
        ' Control-break loop. On a new group, it closes the open district and group with their
        ' totals and writes the group heading. On a new district, it closes the open district and
        ' writes the district heading. It then writes the party row.
        Do While Not rsfetch.EOF
            ' prevgroup receives the current record's group, and p_groupname holds the group of
            ' the record before. On the first record p_groupname is still unset, so a heading is
            ' written at once and both counters are 0, so no totals are written.
            prevgroup = rsfetch.Fields("groupname").Value
            If prevgroup <> p_groupname Then
                ' The count row for the district still open is written before the group count and
                ' before the new group heading. Both rows read "TOTAL : n", so the two can be told
                ' apart only by where they sit. A district or group with a single party gets no
                ' count row.
                If discnt > 1 Then
                    myform.MSHFlexGrid1.set_TextMatrix(cnt, 1, "TOTAL : " & CStr(Val(discnt)))
                    myform.MSHFlexGrid1.Row = cnt
                    myform.MSHFlexGrid1.col = 1
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    cnt = cnt + 1
                End If
                ' The closing district's count goes into distotal before discnt is reset, so the
                ' grand total still includes it. The district check below then adds 0.
                distotal = distotal + discnt
                discnt = 0
                pp_districtname = ""
                If groupsum > 1 Then
                    myform.MSHFlexGrid1.set_TextMatrix(cnt, 1, "TOTAL : " & CStr(Val(groupsum)))
                    myform.MSHFlexGrid1.Row = cnt
                    myform.MSHFlexGrid1.col = 1
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    cnt = cnt + 1
                End If
                gcnt = gcnt + groupsum
                groupsum = 0
                ' The group heading takes one yellow row of its own in column 1, and cnt moves
                ' past it.
                myform.MSHFlexGrid1.set_TextMatrix(cnt, 1, rsfetch.Fields("groupname").Value)
                myform.MSHFlexGrid1.Row = cnt
                myform.MSHFlexGrid1.col = 1
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                cnt = cnt + 1
            End If

            p_groupname = rsfetch.Fields("groupname").Value
            p_districtname = rsfetch.Fields("districtname").Value

            ' Districts are compared by trimmed name only. pp_districtname is cleared at a group
            ' change, so a new group's first district always gets its own heading and count.
            If LTrim(RTrim(p_districtname)) <> LTrim(RTrim(pp_districtname)) Then
                ' Worked example: group A has district X with 2 parties and district Y with 1, and
                ' group B has district Z with 3. The grid reads A, X, two parties, TOTAL : 2, Y,
                ' one party, then TOTAL : 3 for group A (Y alone gets no count), B, Z, three
                ' parties. After the loop it adds TOTAL : 3, TOTAL : 3 and GRAND TOTAL : 6.
                If discnt > 1 Then
                    myform.MSHFlexGrid1.set_TextMatrix(cnt, 1, "TOTAL : " & CStr(Val(discnt)))
                    myform.MSHFlexGrid1.Row = cnt
                    myform.MSHFlexGrid1.col = 1
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    cnt = cnt + 1
                End If
                distotal = distotal + discnt
                discnt = 0
                myform.MSHFlexGrid1.set_TextMatrix(cnt, 1, rsfetch.Fields("districtname").Value)
                myform.MSHFlexGrid1.Row = cnt
                myform.MSHFlexGrid1.col = 1
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                cnt = cnt + 1
            End If

            pp_districtname = rsfetch.Fields("districtname").Value
            ' letterformat is a String compared with a number, which Option Strict Off allows.
            ' Only when it is 0 is the progress window used.
            If letterformat = 0 Then

                I = rsfetch.AbsolutePosition
                totrecord = I
                ' prevdistrict is used here only as the caption of the progress window, built from
                ' the two report dates.
                prevdistrict = "Account Group Detail From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")


                ' AbsolutePosition is 1 only for the first record, so the progress window is
                ' opened once and its handle ps is reused on every later record.
                If Val(totrecord) = 1 Then
                    ps = pmsSetProcess("Please Wait !!! Preparing Report.....", prevdistrict)
                Else
                    ' If this returns True, the method ends at once. Showing the form and the
                    ' user log below are then skipped.
                    If pmsProcessStatus(ps, "") Then
                        rsfetch.Close()
                        rs.Close()
                        pmsCloseProcess(ps)
                        dsname.Close()
                        Exit Sub
                    End If
                End If

                procLabel1 = "Gathering Information....."


            End If

            ' The party columns follow the caption order set above. Column 4 (HQtr) shows the
            ' district name, and columns 12 and 13 hold bstno and cstno under the tax captions
            ' read from the parameter table.
            myform.MSHFlexGrid1.set_TextMatrix(cnt, 0, rsfetch.Fields("pcode").Value)
            myform.MSHFlexGrid1.set_TextMatrix(cnt, 1, rsfetch.Fields("pname").Value)
            ' Address parts that are not empty are joined, with a comma after the first and
            ' second. For example, "A", "" and "C" give "A,C", while "A", "B" and "" give "A,B,".
            ' The phone column below is built the same way from phone1 to phone3.
            myform.MSHFlexGrid1.set_TextMatrix(cnt, 2, IIf(IsDBNull(rsfetch.Fields("address1").Value.ToString) Or _
                               rsfetch.Fields("address1").Value.ToString = "", "", rsfetch.Fields("address1").Value.ToString + ",") & _
                               IIf(IsDBNull(rsfetch.Fields("address2").Value.ToString) Or _
                               rsfetch.Fields("address2").Value.ToString = "", "", rsfetch.Fields("address2").Value.ToString + ",") & _
                               IIf(IsDBNull(rsfetch.Fields("address3").Value.ToString) Or _
                               rsfetch.Fields("address3").Value.ToString = "", "", rsfetch.Fields("address3").Value.ToString))
            myform.MSHFlexGrid1.set_TextMatrix(cnt, 3, rsfetch.Fields("city").Value)
            myform.MSHFlexGrid1.set_TextMatrix(cnt, 4, rsfetch.Fields("districtname").Value)
            myform.MSHFlexGrid1.set_TextMatrix(cnt, 5, rsfetch.Fields("state").Value)
            myform.MSHFlexGrid1.set_TextMatrix(cnt, 6, rsfetch.Fields("contactperson").Value)
            myform.MSHFlexGrid1.set_TextMatrix(cnt, 7, IIf(IsDBNull(rsfetch.Fields("phone1").Value.ToString) Or _
                               rsfetch.Fields("phone1").Value.ToString = "", "", rsfetch.Fields("phone1").Value.ToString + ",") & _
                               IIf(IsDBNull(rsfetch.Fields("phone2").Value.ToString) Or _
                               rsfetch.Fields("phone2").Value.ToString = "", "", rsfetch.Fields("phone2").Value.ToString + ",") & _
                               IIf(IsDBNull(rsfetch.Fields("phone3").Value.ToString) Or _
                               rsfetch.Fields("phone3").Value.ToString = "", "", rsfetch.Fields("phone3").Value.ToString))
            myform.MSHFlexGrid1.set_TextMatrix(cnt, 8, rsfetch.Fields("faxno").Value)
            myform.MSHFlexGrid1.set_TextMatrix(cnt, 9, rsfetch.Fields("email").Value)
            myform.MSHFlexGrid1.set_TextMatrix(cnt, 10, rsfetch.Fields("transport").Value)
            myform.MSHFlexGrid1.set_TextMatrix(cnt, 11, rsfetch.Fields("dlno").Value)
            myform.MSHFlexGrid1.set_TextMatrix(cnt, 12, rsfetch.Fields("bstno").Value)
            myform.MSHFlexGrid1.set_TextMatrix(cnt, 13, rsfetch.Fields("cstno").Value)
            ' With "########0.00", 1500 shows as "1500.00" and 0 shows as "0.00".
            myform.MSHFlexGrid1.set_TextMatrix(cnt, 14, Format(rsfetch.Fields("creditlimit").Value, "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(cnt, 15, rsfetch.Fields("creditdays").Value)
            myform.MSHFlexGrid1.set_TextMatrix(cnt, 16, Format(rsfetch.Fields("cdate").Value, "dd/MM/yy"))
            myform.MSHFlexGrid1.set_TextMatrix(cnt, 17, rsfetch.Fields("status").Value)
            myform.MSHFlexGrid1.set_TextMatrix(cnt, 18, rsfetch.Fields("bname").Value)
            myform.MSHFlexGrid1.set_TextMatrix(cnt, 19, rsfetch.Fields("prefby").Value)
            myform.MSHFlexGrid1.set_TextMatrix(cnt, 20, rsfetch.Fields("billingon").Value)
            myform.MSHFlexGrid1.set_TextMatrix(cnt, 21, rsfetch.Fields("statecode").Value)
            myform.MSHFlexGrid1.set_TextMatrix(cnt, 22, rsfetch.Fields("statename").Value)
            myform.MSHFlexGrid1.set_TextMatrix(cnt, 23, rsfetch.Fields("pancardno").Value)
            myform.MSHFlexGrid1.set_TextMatrix(cnt, 24, rsfetch.Fields("Aadhaarno").Value)

            ' Party types 0 to 4 map to the five labels. Any other value leaves column 25 empty.
            If Val(rsfetch.Fields("partytype").Value) = 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(cnt, 25, "Regular")
            ElseIf Val(rsfetch.Fields("partytype").Value) = 1 Then
                myform.MSHFlexGrid1.set_TextMatrix(cnt, 25, "Composition")
            ElseIf Val(rsfetch.Fields("partytype").Value) = 2 Then
                myform.MSHFlexGrid1.set_TextMatrix(cnt, 25, "Un Registered")
            ElseIf Val(rsfetch.Fields("partytype").Value) = 3 Then
                myform.MSHFlexGrid1.set_TextMatrix(cnt, 25, "End Type")
            ElseIf Val(rsfetch.Fields("partytype").Value) = 4 Then
                myform.MSHFlexGrid1.set_TextMatrix(cnt, 25, "UIN")
            End If

            myform.MSHFlexGrid1.set_TextMatrix(cnt, 26, rsfetch.Fields("seriesname").Value)

            ' Adding one row for each row written keeps Rows ahead of cnt. Both counters go up
            ' only after the party row is written, so the totals count party rows and never
            ' heading rows.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            cnt = cnt + 1
            rsfetch.MoveNext()
            groupsum = groupsum + 1
            discnt = discnt + 1
        Loop

        ' The party recordset is closed here because the trailing totals need only the counters.
        If Not IsNothing(rsfetch) Then
            If rsfetch.State = ADODB.ObjectStateEnum.adStateOpen Then
                rsfetch.Close()
            End If
            rsfetch = Nothing
        End If


        ''This block will be execute when the last record break


        distotal = distotal + discnt

        ' The records have run out without a final change of group, so the last district's count
        ' is added to distotal above and its count row and the group's are written here. The same
        ' one-party rule applies.
        If discnt > 1 Then
            ' This writes the totals for the district and group still open when the records run
            ' out. The district total comes before the group total.
            myform.MSHFlexGrid1.set_TextMatrix(cnt, 1, "TOTAL : " & CStr(Val(discnt)))
            myform.MSHFlexGrid1.Row = cnt
            myform.MSHFlexGrid1.col = 1
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            cnt = cnt + 1
        End If

        If groupsum > 1 Then
            myform.MSHFlexGrid1.set_TextMatrix(cnt, 1, "TOTAL : " & CStr(Val(groupsum)))
            myform.MSHFlexGrid1.Row = cnt
            myform.MSHFlexGrid1.col = 1
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            cnt = cnt + 1
        End If

        gcnt = gcnt + groupsum
        groupsum = 0


        ' One extra row is added and the grand total goes to cnt + 1, which leaves row cnt blank
        ' as a spacer. distotal equals the number of party rows written, since each discnt is
        ' added into it before every reset and once more after the loop.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        myform.MSHFlexGrid1.set_TextMatrix(cnt + 1, 1, "GRAND TOTAL : " & CStr(Val(distotal)))
        myform.MSHFlexGrid1.Row = cnt + 1
        myform.MSHFlexGrid1.col = 1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        ' The form is shown only when letterformat is 0, which is also the case in which the
        ' progress window was used.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        If Not IsNothing(rs) Then
            If rs.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs.Close()
            End If
            rs = Nothing
        End If
        ' The progress window is closed before the log is written. ps keeps its start value when
        ' letterformat is not 0.
        pmsCloseProcess(ps)
        ' The log entry takes the form caption and at most the first 200 characters of the heading
        ' label.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        dsname.Close()
        rs = Nothing
        rsfetch = Nothing
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Turns the comma-separated district list into a safe numeric list for the IN clause. Each
    ''' token that parses as a Long is rewritten as a plain invariant-culture integer, and any other
    ''' token is dropped, so for example "3, 7,x,12" becomes "3,7,12". When ids is Nothing or no
    ''' token parses, it returns "NULL", which keeps the SQL valid and, as "in (NULL)", matches no
    ''' rows.
    ''' </summary>
    Private Function PartyGroupDistrictNoList(ByVal ids As Object) As String
        Dim parts As New System.Collections.Generic.List(Of String)
        Dim n As Long
        For Each token As String In Convert.ToString(ids).Split(","c)
            If Long.TryParse(token.Trim(), n) Then
                parts.Add(n.ToString(System.Globalization.CultureInfo.InvariantCulture))
            End If
        Next
        If parts.Count = 0 Then
            Return "NULL"
        End If
        Return String.Join(",", parts.ToArray())
    End Function
End Class
