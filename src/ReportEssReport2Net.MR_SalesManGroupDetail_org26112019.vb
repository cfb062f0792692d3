' Fills a form's hierarchical flex grid with every party whose account type is 1 or 3, grouped
' first by account group and then by salesman, and then shows or hides that form. The one method
' opens its own ADO connection and reads the two tax column captions from the parameter table. It
' lays out 27 header columns, then walks one ordered recordset, writing a yellow group heading, a
' yellow salesman heading and one line per party, with count lines at each break and a grand total
' at the end. The form is late-bound, so it must expose MSHFlexGrid1, Label3, Text, Show and Hide.
' When letterformat is 0, a progress window is updated for each record and can cancel the run.
Option Strict Off
Option Explicit On
Imports ADODB
Imports NorneNor.SK_ModGlobal

Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' letterformat is a string but is compared with the number 0, which Option Strict Off allows.
    ''' A value of 0 drives the progress window and shows the form; any other value hides the form.
    ''' cdt1 and cdt2 appear only in the progress caption.
    ''' </summary>
    Public Sub MR_SalesManGroupDetail_org26112019(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TGroup As Object, ByVal P_Tdis As Object, ByVal LoginOperator As String, ByVal RptMenuPath As String, ByVal RptLegend As Object, ByVal letterformat As String)
        ' When any statement fails, such as a read of a field the query did not return, that
        ' statement is skipped and the method carries on. A bad field therefore leaves its cell
        ' unwritten instead of stopping the report.
        On Error Resume Next
        Dim I As Object
        Dim cnt As Integer
        Dim row As Integer
        Dim con As New ADODB.Connection
        con.Open(constring)
        Dim Sqlstring As String
        Dim strComp As String, filterStr As String, diststr As String
        Dim AsOnFlag As Boolean
        Dim sscode As String
        Dim GroupName As String
        Dim fileline As String
        Dim FirmsName As String
        Dim acType As String
        Dim acname As String
        Dim lastValue As String
        Dim lastValue1 As String
        Dim oldvalue As Double
        Dim totqty, totval As Double
        Dim kount As Double
        Dim progressval As Integer
        Dim msrnameblnk, groupnameblnk As String

        Dim rsfetch, xsr1, xsr As New ADODB.Recordset
        Dim var As Double
        Dim totaslper As Double
        Dim ac As String
        Dim totbamt As Double
        Dim Sno As Integer
        Dim diflimit As Double
        Dim totalrecords As Long
        Dim jj As Long
        Dim diffdate As Date
        Sqlstring = "select * from parameter"
        rsfetch = Nothing
        rsfetch = New ADODB.Recordset
        ' Cursor type 3 is a static cursor and lock type -1 is unspecified. The first row of the
        ' parameter table supplies the captions for headers 13 and 14, which sit over the bstno
        ' and cstno columns.
        rsfetch.Open(Sqlstring, con, 3, -1)
        ' Captions are stored from index 1. The last assignment does not advance m, so m ends at
        ' 27, which is both the number of captions and the column count. The header loop below
        ' shifts by one, so ss(1) lands in grid column 0.
        Dim ss(32) As String
        Dim s2 As Integer
        Dim m As Integer
        Dim totalcount As Double
        Dim Totalcount1 As Double
        Dim grandtotal As Double
        m = 1
        ss(m) = "PCODE" : m = m + 1
        ss(m) = "PARTY NAME" : m = m + 1
        ss(m) = "ADDRESS" : m = m + 1
        ss(m) = "CITY" : m = m + 1
        ss(m) = "HQtr" : m = m + 1
        ss(m) = "STATE" : m = m + 1
        ss(m) = "CONTACT PERSON" : m = m + 1
        ss(m) = "PHONE" : m = m + 1
        ss(m) = "FAX" : m = m + 1

        ss(m) = "EMAIL" : m = m + 1

        ss(m) = "TRANSPORT" : m = m + 1
        ss(m) = "DL NO" : m = m + 1
        ss(m) = rsfetch.Fields("LOCALTAXNAME").Value.ToString : m = m + 1
        ss(m) = rsfetch.Fields("CENTRALTAXNAME").Value.ToString : m = m + 1
        ss(m) = "CREDIT LIMIT" : m = m + 1
        ss(m) = "CREDIT DAYS" : m = m + 1
        ss(m) = "CREDIT DATE" : m = m + 1
        ss(m) = "STATUS" : m = m + 1
        ss(m) = "BANK" : m = m + 1
        ss(m) = "REF BY" : m = m + 1
        ss(m) = "BILLING ON" : m = m + 1
        ss(m) = "STATE CODE" : m = m + 1
        ss(m) = "STATE NAME" : m = m + 1
        ss(m) = "PAN CARD" : m = m + 1
        ss(m) = "AADHAR NO" : m = m + 1
        ss(m) = "PARTY TYPE" : m = m + 1
        ss(m) = "SERIES"
        ' Row 0 is the fixed header row. The other two rows are padding, and the grid grows by one
        ' row for each line written later.
        myform.MSHFlexGrid1.Cols = m
        myform.MSHFlexGrid1.Rows = 3
        myform.mshflexgrid1.fixedrows = 1
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.text = "|| Account Group Detail Report Listing ||"
        ' GroupName is only assigned later inside the record loop, so it adds no text here. The
        ' date shown is today's date, not cdt1 or cdt2.
        myform.Label3.text = "Account Group Detail [SalesMan]" & GroupName & " AS ON : " & Format(Now, "dd/MM/yy")


        For I = 0 To m - 1
            myform.MSHFlexGrid1.set_TextMatrix(0, I, ss(I + 1))
        Next

        ' Each block below formats one column, with indexes 0 to 26 in header order. Alignment 1
        ' is left-centre and 7 is right-centre. Right alignment is used for HQtr (4), credit limit
        ' (14), credit days (15) and state code (21).
        s2 = 0
        myform.MSHFlexGrid1.set_ColAlignment(s2, 1)
        myform.MSHFlexGrid1.set_ColWidth(s2, 1000)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(s2, 1)
        s2 = s2 + 1
        myform.MSHFlexGrid1.set_ColAlignment(s2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(s2, 1)
        myform.MSHFlexGrid1.set_ColWidth(s2, 3000)
        s2 = s2 + 1
        myform.MSHFlexGrid1.set_ColAlignment(s2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(s2, 1)
        myform.MSHFlexGrid1.set_ColWidth(s2, 3000)
        s2 = s2 + 1
        myform.MSHFlexGrid1.set_ColAlignment(s2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(s2, 1)
        myform.MSHFlexGrid1.set_ColWidth(s2, 1500)

        s2 = s2 + 1
        myform.MSHFlexGrid1.set_ColAlignment(s2, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(s2, 7)
        myform.MSHFlexGrid1.set_ColWidth(s2, 800)
        s2 = s2 + 1
        myform.MSHFlexGrid1.set_ColAlignment(s2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(s2, 1)
        myform.MSHFlexGrid1.set_ColWidth(s2, 1500)

        s2 = s2 + 1
        myform.MSHFlexGrid1.set_ColAlignment(s2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(s2, 1)
        myform.MSHFlexGrid1.set_ColWidth(s2, 1500)
        s2 = s2 + 1
        myform.MSHFlexGrid1.set_ColAlignment(s2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(s2, 1)
        myform.MSHFlexGrid1.set_ColWidth(s2, 1500)

        s2 = s2 + 1
        myform.MSHFlexGrid1.set_ColAlignment(s2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(s2, 1)
        myform.MSHFlexGrid1.set_ColWidth(s2, 1500)

        s2 = s2 + 1
        myform.MSHFlexGrid1.set_ColAlignment(s2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(s2, 1)
        myform.MSHFlexGrid1.set_ColWidth(s2, 1500)

        s2 = s2 + 1
        myform.MSHFlexGrid1.set_ColAlignment(s2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(s2, 1)
        myform.MSHFlexGrid1.set_ColWidth(s2, 1500)
        s2 = s2 + 1
        myform.MSHFlexGrid1.set_ColAlignment(s2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(s2, 1)
        myform.MSHFlexGrid1.set_ColWidth(s2, 1500)
        s2 = s2 + 1
        myform.MSHFlexGrid1.set_ColAlignment(s2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(s2, 1)
        myform.MSHFlexGrid1.set_ColWidth(s2, 1500)

        s2 = s2 + 1
        myform.MSHFlexGrid1.set_ColAlignment(s2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(s2, 1)
        myform.MSHFlexGrid1.set_ColWidth(s2, 1500)

        s2 = s2 + 1
        myform.MSHFlexGrid1.set_ColAlignment(s2, 7)
        myform.MSHFlexGrid1.set_ColWidth(s2, 1500)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(s2, 7)
        s2 = s2 + 1
        myform.MSHFlexGrid1.set_ColAlignment(s2, 7)
        myform.MSHFlexGrid1.set_ColWidth(s2, 1500)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(s2, 7)

        s2 = s2 + 1
        myform.MSHFlexGrid1.set_ColAlignment(s2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(s2, 1)
        myform.MSHFlexGrid1.set_ColWidth(s2, 1400)
        s2 = s2 + 1
        myform.MSHFlexGrid1.set_ColAlignment(s2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(s2, 1)
        myform.MSHFlexGrid1.set_ColWidth(s2, 1400)
        s2 = s2 + 1
        myform.MSHFlexGrid1.set_ColAlignment(s2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(s2, 1)
        myform.MSHFlexGrid1.set_ColWidth(s2, 1400)
        s2 = s2 + 1
        myform.MSHFlexGrid1.set_ColAlignment(s2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(s2, 1)
        myform.MSHFlexGrid1.set_ColWidth(s2, 1400)
        s2 = s2 + 1
        myform.MSHFlexGrid1.set_ColAlignment(s2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(s2, 1)
        myform.MSHFlexGrid1.set_ColWidth(s2, 1400)

        s2 = s2 + 1
        myform.MSHFlexGrid1.set_ColAlignment(s2, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(s2, 7)
        myform.MSHFlexGrid1.set_ColWidth(s2, 1500)
        s2 = s2 + 1
        myform.MSHFlexGrid1.set_ColAlignment(s2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(s2, 1)
        myform.MSHFlexGrid1.set_ColWidth(s2, 1500)
        s2 = s2 + 1
        myform.MSHFlexGrid1.set_ColAlignment(s2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(s2, 1)
        myform.MSHFlexGrid1.set_ColWidth(s2, 1500)
        s2 = s2 + 1
        myform.MSHFlexGrid1.set_ColAlignment(s2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(s2, 1)
        myform.MSHFlexGrid1.set_ColWidth(s2, 1500)

        s2 = s2 + 1
        myform.MSHFlexGrid1.set_ColAlignment(s2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(s2, 1)
        myform.MSHFlexGrid1.set_ColWidth(s2, 1500)

        s2 = s2 + 1
        myform.MSHFlexGrid1.set_ColAlignment(s2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(s2, 1)
        myform.MSHFlexGrid1.set_ColWidth(s2, 1400)

        s2 = 1
        groupnameblnk = ""
        msrnameblnk = ""
        Totalcount1 = 0
        Sqlstring = "select count(*) as num from msr"
        xsr1 = Nothing
        xsr1 = New ADODB.Recordset
        xsr1.Open(Sqlstring, con, 3, -1)
        Sqlstring = ""
        ' If the salesman table has any rows, salesman names come from it. Otherwise party.msrno
        ' is matched to another party's pcode, and that party's name is used. In both queries a
        ' missing name becomes the literal 'Blank'. Ordering by group and then by salesman name is
        ' what lets the loop find breaks by comparing each record with the previous one.
        If xsr1.Fields("num").Value > 0 Then
            ' The left joins keep parties that have no group, salesman, state, detail or series;
            ' their joined columns come back null.
            Sqlstring = "select iif(isnull(msr.msrname),'Blank',msr.msrname) as msrname,groupaccount.groupname as groupname, party.* as pq,statemaster.statename,billseries.seriesname from ((((party  left join groupaccount on groupaccount.groupaccno = party.accounttype) left join msr on party.msrno=msr.msrno) left join statemaster on party.statecode=statemaster.statecode)Left join partydetail on party.pcode=partydetail.pcode)left join billseries on partydetail.billseries=billseries.SerialNo  where  party.accounttype in (1,3) order by groupname,msr.msrname"
        Else
            Sqlstring = "select iif(isnull(p1.pname),'Blank',p1.pname) as msrname,groupaccount.groupname as groupname, party.* as pq,statemaster.statename,billseries.seriesname from ((((party  left join groupaccount on groupaccount.groupaccno = party.accounttype) left join party as p1  on party.msrno=p1.pcode) left join statemaster on party.statecode=statemaster.statecode)Left join partydetail on party.pcode=partydetail.pcode)left join billseries on partydetail.billseries=billseries.SerialNo  where  party.accounttype in (1,3) order by groupname,p1.pname"
        End If
        xsr = Nothing
        xsr = New ADODB.Recordset
        ' A static cursor makes RecordCount and AbsolutePosition available. AbsolutePosition
        ' drives the progress calls below.
        xsr.Open(Sqlstring, con, 3, -1)
        ' After this step Rows = 4 and s2 = 2, so data starts at row 2 and row 1 stays blank. From
        ' here on Rows stays at s2 + 2, which means row s2 always exists before it is written.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        s2 = s2 + 1
        totalrecords = xsr.RecordCount
        ' Each record first checks for a group break, then a salesman break, then writes the party
        ' line, then counts. cnt counts the parties in the current group and Totalcount1 those in
        ' the current salesman block.
        While Not xsr.EOF
            lastValue = xsr.Fields("groupname").Value
            ' lastValue1 starts as Nothing, and VB compares that as an empty string. So the first
            ' record with a group name opens the first group heading, while the count checks print
            ' nothing because both counters are zero.
            If lastValue <> lastValue1 Then
                ' Clearing msrnameblnk forces the salesman heading to repeat under each new group.
                ' For example, if salesman X closes group A and also opens group B, X gets a
                ' heading again in B.
                groupnameblnk = ""
                msrnameblnk = ""
                ' The salesman count is written before the group count, and a block of one party
                ' gets no total line. Both counts still reach grandtotal and totalcount.
                If Totalcount1 > 1 Then
                    myform.MSHFlexGrid1.set_TextMatrix(s2, 1, "TOTAL : " & Val(Totalcount1))
                    myform.MSHFlexGrid1.Row = s2 : myform.MSHFlexGrid1.col = 1
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    s2 = s2 + 1
                End If
                grandtotal = grandtotal + Totalcount1
                Totalcount1 = 0

                ' Worked example: group A has X with 3 parties and Y with 1, and group B has Z
                ' with 2. At the switch to Y the grid shows TOTAL : 3. At the switch to group B
                ' there is no line for Y's 1 party, but TOTAL : 4 is written for group A. At the
                ' end the grid shows TOTAL : 2 twice and GRAND TOTAL : 6.
                If cnt > 1 Then
                    myform.MSHFlexGrid1.set_TextMatrix(s2, 1, "TOTAL : " & Val(cnt))
                    myform.MSHFlexGrid1.Row = s2 : myform.MSHFlexGrid1.col = 1
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    s2 = s2 + 1
                End If
                totalcount = totalcount + cnt
                cnt = 0
                ' Setting Row and col selects the cell that the following CellBackColor or
                ' CellFontBold applies to. Headings and totals all go in column 1.
                myform.MSHFlexGrid1.set_TextMatrix(s2, 1, xsr.Fields("groupname").Value)
                myform.MSHFlexGrid1.Row = s2 : myform.MSHFlexGrid1.col = 1
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                s2 = s2 + 1
            End If

            lastValue1 = xsr.Fields("groupname").Value
            ' groupnameblnk holds the current record's salesman name. The comparison trims both
            ' names, so surrounding spaces never cause a break. A name that trims to empty prints
            ' no heading right after a group break, because msrnameblnk was just cleared.
            groupnameblnk = xsr.Fields("msrname").Value
            If (LTrim(RTrim(groupnameblnk)) <> LTrim(RTrim(msrnameblnk))) Then
                If Totalcount1 > 1 Then
                    myform.MSHFlexGrid1.set_TextMatrix(s2, 1, "TOTAL : " & Val(Totalcount1))
                    myform.MSHFlexGrid1.Row = s2 : myform.MSHFlexGrid1.col = 1
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    s2 = s2 + 1
                End If
                grandtotal = grandtotal + Totalcount1
                Totalcount1 = 0
                myform.MSHFlexGrid1.set_TextMatrix(s2, 1, xsr.Fields("msrname").Value)
                myform.MSHFlexGrid1.Row = s2 : myform.MSHFlexGrid1.col = 1
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                s2 = s2 + 1
            End If
            msrnameblnk = xsr.Fields("msrname").Value
            If letterformat = 0 Then
                ' AbsolutePosition is 1-based. The first record opens the progress window with a
                ' caption showing the date range. Every later record polls that window's status
                ' instead.
                jj = xsr.AbsolutePosition
                totalrecords = jj
                GroupName = "Account Group Detail From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

                If Val(jj) = 1 Then
                    progressval = pmsSetProcess("Please Wait !!! Preparing Report.....", GroupName)
                Else
                    If pmsProcessStatus(progressval, "") Then
                        ' A True status ends the method at once. The grid keeps the rows written
                        ' so far, and the logging and show steps below do not run.
                        pmsCloseProcess(progressval)
                        con.Close()
                        Exit Sub
                    End If
                End If
                fileline = "Gathering Information....."

            End If
            ' Cells are written by fixed index, in the same order as the captions. HQtr comes from
            ' partydistrict, and the two tax columns come from bstno and cstno.
            myform.MSHFlexGrid1.set_TextMatrix(s2, 0, xsr.Fields("pcode").Value)
            myform.MSHFlexGrid1.set_TextMatrix(s2, 1, xsr.Fields("pname").Value)
            ' Non-empty address parts are joined, and a comma follows any part 1 or 2 that is not
            ' empty. For example, "12 Main St", "" and "Ward 4" give "12 Main St,Ward 4", while
            ' "A", "B" and "" give "A,B,". Only the empty-string test matters here, because
            ' DBNull.ToString gives an empty string.
            myform.MSHFlexGrid1.set_TextMatrix(s2, 2, IIf(IsDBNull(xsr.Fields("address1").Value.ToString) Or xsr.Fields("address1").Value.ToString = "", "", xsr.Fields("address1").Value.ToString & ",") & IIf(IsDBNull(xsr.Fields("address2").Value.ToString) Or xsr.Fields("address2").Value.ToString = "", "", xsr.Fields("address2").Value.ToString & ",") & IIf(IsDBNull(xsr.Fields("address3").Value.ToString) Or xsr.Fields("address3").Value.ToString = "", "", xsr.Fields("address3").Value.ToString))
            myform.MSHFlexGrid1.set_TextMatrix(s2, 3, xsr.Fields("city").Value)
            myform.MSHFlexGrid1.set_TextMatrix(s2, 4, xsr.Fields("partydistrict").Value)
            myform.MSHFlexGrid1.set_TextMatrix(s2, 5, xsr.Fields("state").Value)
            myform.MSHFlexGrid1.set_TextMatrix(s2, 6, xsr.Fields("contactperson").Value)
            ' Phone numbers are joined the same way as the address parts.
            myform.MSHFlexGrid1.set_TextMatrix(s2, 7, IIf(IsDBNull(xsr.Fields("phone1").Value.ToString) Or xsr.Fields("phone1").Value.ToString = "", "", xsr.Fields("phone1").Value.ToString & ",") & IIf(IsDBNull(xsr.Fields("phone2").Value.ToString) Or xsr.Fields("phone2").Value.ToString = "", "", xsr.Fields("phone2").Value.ToString & ",") & IIf(IsDBNull(xsr.Fields("phone3").Value.ToString) Or xsr.Fields("phone3").Value.ToString = "", "", xsr.Fields("phone3").Value.ToString))
            myform.MSHFlexGrid1.set_TextMatrix(s2, 8, xsr.Fields("faxno").Value)
            myform.MSHFlexGrid1.set_TextMatrix(s2, 9, xsr.Fields("email").Value)
            myform.MSHFlexGrid1.set_TextMatrix(s2, 10, xsr.Fields("transport").Value)
            myform.MSHFlexGrid1.set_TextMatrix(s2, 11, xsr.Fields("dlno").Value)
            myform.MSHFlexGrid1.set_TextMatrix(s2, 12, xsr.Fields("bstno").Value)
            myform.MSHFlexGrid1.set_TextMatrix(s2, 13, xsr.Fields("cstno").Value)
            ' The format string gives at least one integer digit and exactly two decimals. For
            ' example, 2500 shows as "2500.00" and 0.5 shows as "0.50".
            myform.MSHFlexGrid1.set_TextMatrix(s2, 14, Format(xsr.Fields("creditlimit").Value, "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(s2, 15, xsr.Fields("creditdays").Value)
            myform.MSHFlexGrid1.set_TextMatrix(s2, 16, Format(xsr.Fields("cdate").Value, "dd/MM/yy"))
            myform.MSHFlexGrid1.set_TextMatrix(s2, 17, xsr.Fields("status").Value)
            myform.MSHFlexGrid1.set_TextMatrix(s2, 18, xsr.Fields("bname").Value)
            myform.MSHFlexGrid1.set_TextMatrix(s2, 19, xsr.Fields("prefby").Value)
            myform.MSHFlexGrid1.set_TextMatrix(s2, 20, xsr.Fields("billingon").Value)
            myform.MSHFlexGrid1.set_TextMatrix(s2, 21, xsr.Fields("statecode").Value)
            myform.MSHFlexGrid1.set_TextMatrix(s2, 22, xsr.Fields("statename").Value)
            myform.MSHFlexGrid1.set_TextMatrix(s2, 23, xsr.Fields("pancardno").Value)
            myform.MSHFlexGrid1.set_TextMatrix(s2, 24, xsr.Fields("Aadhaarno").Value)
            ' partytype codes 0 to 4 map to labels, and any other value leaves the cell blank. Val
            ' turns an empty value into 0, which shows as Regular.
            If Val(xsr.Fields("partytype").Value) = 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(s2, 25, "Regular")
            ElseIf Val(xsr.Fields("partytype").Value) = 1 Then
                myform.MSHFlexGrid1.set_TextMatrix(s2, 25, "Composition")
            ElseIf Val(xsr.Fields("partytype").Value) = 2 Then
                myform.MSHFlexGrid1.set_TextMatrix(s2, 25, "Un Registered")
            ElseIf Val(xsr.Fields("partytype").Value) = 3 Then
                myform.MSHFlexGrid1.set_TextMatrix(s2, 25, "End Type")
            ElseIf Val(xsr.Fields("partytype").Value) = 4 Then
                myform.MSHFlexGrid1.set_TextMatrix(s2, 25, "UIN")
            End If
            myform.MSHFlexGrid1.set_TextMatrix(s2, 26, xsr.Fields("seriesname").Value)

            ' Growing the grid and advancing s2 together keeps Rows at s2 + 2 for the next line.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            s2 = s2 + 1

            ' The counters are only read at the next record's break checks, so it does not matter
            ' that they are incremented after MoveNext.
            xsr.MoveNext()
            cnt = cnt + 1
            Totalcount1 = Totalcount1 + 1

        End While

        ' The recordset can be closed at this point because the trailing totals use only the
        ' counters.
        If Not IsNothing(xsr) Then
            If xsr.State = 1 Then xsr.Close()
            xsr = Nothing
        End If

        ' The final group and salesman blocks have no following record to trigger a break, so
        ' their subtotals and the last salesman count are written here, the salesman's first, the
        ' same order as inside the loop.
        grandtotal = grandtotal + Totalcount1

        If Totalcount1 > 1 Then
            myform.MSHFlexGrid1.set_TextMatrix(s2, 1, "TOTAL : " & Val(Totalcount1))
            myform.MSHFlexGrid1.Row = s2 : myform.MSHFlexGrid1.col = 1
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            s2 = s2 + 1
        End If
        If cnt > 1 Then
            myform.MSHFlexGrid1.set_TextMatrix(s2, 1, "TOTAL : " & Val(cnt))
            myform.MSHFlexGrid1.Row = s2 : myform.MSHFlexGrid1.col = 1
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            s2 = s2 + 1
        End If
        totalcount = totalcount + cnt
        cnt = 0

        ' Because the grid grows by one row and the total goes in row s2 + 1, the empty row s2
        ' stays as a gap above GRAND TOTAL. That figure counts every listed party, including
        ' blocks too small to get their own total line.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.set_TextMatrix(s2 + 1, 1, "GRAND TOTAL : " & grandtotal)
        myform.MSHFlexGrid1.Row = s2 + 1 : myform.MSHFlexGrid1.col = 1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        ' The form is shown or hidden here and again after logging, using the same letterformat
        ' test both times.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        If Not IsNothing(xsr1) Then
            If xsr1.State = 1 Then xsr1.Close()
            xsr1 = Nothing
        End If
        If Not IsNothing(rsfetch) Then
            If rsfetch.State = 1 Then rsfetch.Close()
            rsfetch = Nothing
        End If

        ' This closes the progress window that the first record opened when letterformat is 0.
        pmsCloseProcess(progressval)
        ' The log entry records the window title and the first 200 characters of the caption under
        ' LoginOperator, using the open connection string.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' The connection opened at the start is closed, and the recordset references are released.
        ' A full garbage collection then runs before the method returns.
        con.Close()
        rsfetch = Nothing
        xsr = Nothing
        xsr1 = Nothing
        System.GC.Collect()

    End Sub

End Class
