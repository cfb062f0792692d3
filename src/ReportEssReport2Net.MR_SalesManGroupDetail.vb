' Fills the form's MSHFlexGrid with a 27-column listing of parties whose account type is 1 or 3,
' grouped by account group and then by salesman name. The header row uses fixed captions plus two
' tax captions read from the parameter table. The party query joins group, salesman, state and
' bill-series names and sorts by group and salesman, and the row loop depends on that order to
' detect breaks. Shared counters and a moving grid-row pointer produce yellow heading rows, bold
' TOTAL rows and a final G TOTAL. When letterformat is 0 the form is shown and a progress window
' is kept, and polling that window can end the method early.
Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' myform is late-bound and must expose Label3, MSHFlexGrid1, Text, Show and Hide. Of the date
    ''' arguments, cdt1 and cdt2 appear only in the progress message and do not filter the query.
    ''' </summary>
    Public Sub MR_SalesManGroupDetail(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TGroup As Object, ByVal P_Tdis As Object, ByVal LoginOperator As String, ByVal RptMenuPath As String, ByVal RptLegend As Object, ByVal letterformat As String)
        ' Under On Error Resume Next, a failing statement is skipped and the next one runs. A
        ' field that cannot be read or converted therefore leaves a blank cell or an unchanged
        ' variable, and the report carries on.
        On Error Resume Next
        Dim i As Object
        Dim errlog As New clsPmsErrorLog
        Dim company As Integer
        Dim con As New ADODB.Connection
        ' This connection is closed either at the end of the method or at the early exit taken
        ' from progress polling inside the row loop.
        con.Open(constring)

        Dim Process As String, msg As String, HrchyLocation As String
        Dim NewHead As String, OldHead As String, OldLocation As String, sqlstring As String
        ' ExNo counts parties under the current salesman and SNo counts parties under the current
        ' group. PrintRec first counts captions, then serves as a column index during layout, and
        ' after that holds the grid row being written.
        Dim sr_cust As Long, PrintRec As Integer, SNo As Integer, ExNo As Integer
        Dim IBall As Long
        ' c_total collects each finished group's SNo, so it ends up holding the figure shown as G
        ' TOTAL.
        Dim c_total As Integer, l_total As Integer
        Dim PMStatusID As Integer

        Dim rs_Parameter As New ADODB.Recordset
        Dim rs_MSR As New ADODB.Recordset
        Dim rs_PARTY As New ADODB.Recordset


        ' letterformat is a string compared with the number 0 by VB's implicit conversion. The
        ' same test later turns the progress window on or off.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.text = "|| Account Group Detail Report Listing ||"
        ' The heading ends with today's date in dd/MM/yy form, for example 05/03/24.
        myform.Label3.text = "Account Group Detail " & "[SalesMan]" & NewHead & " AS ON : " & Format(Now, "dd/MM/yy")

        sqlstring = "select * from parameter"
        rs_Parameter = Nothing
        rs_Parameter = New ADODB.Recordset
        ' The tax captions for columns 12 and 13 come from the current (first) record of this
        ' recordset.
        rs_Parameter.Open(sqlstring, con, ADODB.CursorTypeEnum.adOpenStatic)

        ' Only indexes 1 to 27 are filled. Index 0 stays unused because the copy loop reads
        ' strHead(i + 1).
        Dim strHead(32) As String

        PrintRec = 1
        strHead(PrintRec) = "PCODE"
        PrintRec = PrintRec + 1
        strHead(PrintRec) = "PARTY NAME"
        PrintRec = PrintRec + 1
        strHead(PrintRec) = "ADDRESS"
        PrintRec = PrintRec + 1
        strHead(PrintRec) = "CITY"
        PrintRec = PrintRec + 1
        strHead(PrintRec) = "HQtr"
        PrintRec = PrintRec + 1
        strHead(PrintRec) = "STATE"
        PrintRec = PrintRec + 1
        strHead(PrintRec) = "CONTACT PERSON"
        PrintRec = PrintRec + 1
        strHead(PrintRec) = "PHONE"
        PrintRec = PrintRec + 1
        strHead(PrintRec) = "FAX"
        PrintRec = PrintRec + 1
        strHead(PrintRec) = "EMAIL"
        PrintRec = PrintRec + 1
        strHead(PrintRec) = "TRANSPORT"
        PrintRec = PrintRec + 1
        strHead(PrintRec) = "DL NO"
        PrintRec = PrintRec + 1
        ' These two captions depend on the parameter table's data, so their header text can differ
        ' between databases.
        strHead(PrintRec) = rs_Parameter.Fields("LOCALTAXNAME").Value.ToString
        PrintRec = PrintRec + 1
        strHead(PrintRec) = rs_Parameter.Fields("CENTRALTAXNAME").Value.ToString
        PrintRec = PrintRec + 1
        strHead(PrintRec) = "CREDIT LIMIT"
        PrintRec = PrintRec + 1
        strHead(PrintRec) = "CREDIT DAYS"
        PrintRec = PrintRec + 1
        strHead(PrintRec) = "CREDIT DATE"
        PrintRec = PrintRec + 1
        strHead(PrintRec) = "STATUS"
        PrintRec = PrintRec + 1
        strHead(PrintRec) = "BANK"
        PrintRec = PrintRec + 1
        strHead(PrintRec) = "REF BY"
        PrintRec = PrintRec + 1
        strHead(PrintRec) = "BILLING ON"
        PrintRec = PrintRec + 1
        strHead(PrintRec) = "STATE CODE"
        PrintRec = PrintRec + 1
        strHead(PrintRec) = "STATE NAME"
        PrintRec = PrintRec + 1
        strHead(PrintRec) = "PAN CARD"
        PrintRec = PrintRec + 1
        strHead(PrintRec) = "AADHAR NO"
        PrintRec = PrintRec + 1
        strHead(PrintRec) = "PARTY TYPE"


        PrintRec = PrintRec + 1
        strHead(PrintRec) = "SERIES"

        ' After the last increment PrintRec is 27, which becomes the column count. Grid columns 0
        ' to 26 receive strHead(1) to strHead(27).
        myform.MSHFlexGrid1.set_Cols(PrintRec)
        ' Three rows with one fixed row: row 0 holds the captions, and rows 1 and 2 are the first
        ' data rows.
        myform.MSHFlexGrid1.Rows = 3
        myform.mshflexgrid1.fixedrows = 1

        For i = 0 To PrintRec - 1
            myform.MSHFlexGrid1.set_TextMatrix(0, i, strHead(i + 1))
        Next
        ' PrintRec is reused here as a column index, stepping from 0 to 26 in the same order as
        ' the captions. Each column gets an alignment, a fixed-row alignment and a width.
        PrintRec = 0


        ' Column 0 (PCODE) is the narrowest at 1000 apart from HQtr. The name and address columns
        ' that follow are 3000 wide.
        myform.MSHFlexGrid1.set_ColAlignment(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColWidth(PrintRec, 1000)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(PrintRec, 1)

        PrintRec = PrintRec + 1
        myform.MSHFlexGrid1.set_ColAlignment(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColAlignmentfixed(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColWidth(PrintRec, 3000)
        PrintRec = PrintRec + 1
        myform.MSHFlexGrid1.set_ColAlignment(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColAlignmentfixed(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColWidth(PrintRec, 3000)
        PrintRec = PrintRec + 1
        myform.MSHFlexGrid1.set_ColAlignment(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColAlignmentfixed(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColWidth(PrintRec, 1500)
        ' Column 4 (HQtr) uses alignment value 7, like columns 14, 15 and 21. Every other column
        ' uses 1.
        PrintRec = PrintRec + 1
        myform.MSHFlexGrid1.set_ColAlignment(PrintRec, 7)

        myform.MSHFlexGrid1.set_ColAlignmentfixed(PrintRec, 7)

        myform.MSHFlexGrid1.set_ColWidth(PrintRec, 800)
        PrintRec = PrintRec + 1
        myform.MSHFlexGrid1.set_ColAlignment(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColAlignmentfixed(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColWidth(PrintRec, 1500)
        PrintRec = PrintRec + 1
        myform.MSHFlexGrid1.set_ColAlignment(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColAlignmentfixed(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColWidth(PrintRec, 1500)
        PrintRec = PrintRec + 1
        myform.MSHFlexGrid1.set_ColAlignment(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColAlignmentfixed(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColWidth(PrintRec, 1500)

        PrintRec = PrintRec + 1
        myform.MSHFlexGrid1.set_ColAlignment(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColAlignmentfixed(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColWidth(PrintRec, 1500)
        PrintRec = PrintRec + 1
        myform.MSHFlexGrid1.set_ColAlignment(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColAlignmentfixed(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColWidth(PrintRec, 1500)
        PrintRec = PrintRec + 1
        myform.MSHFlexGrid1.set_ColAlignment(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColAlignmentfixed(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColWidth(PrintRec, 1500)
        PrintRec = PrintRec + 1
        myform.MSHFlexGrid1.set_ColAlignment(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColAlignmentfixed(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColWidth(PrintRec, 1500)
        PrintRec = PrintRec + 1
        myform.MSHFlexGrid1.set_ColAlignment(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColAlignmentfixed(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColWidth(PrintRec, 1500)
        PrintRec = PrintRec + 1
        myform.MSHFlexGrid1.set_ColAlignment(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColAlignmentfixed(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColWidth(PrintRec, 1500)

        ' Columns 14 and 15 hold credit limit and credit days.
        PrintRec = PrintRec + 1
        myform.MSHFlexGrid1.set_ColAlignment(PrintRec, 7)

        myform.MSHFlexGrid1.set_ColWidth(PrintRec, 1500)

        myform.MSHFlexGrid1.set_ColAlignmentFixed(PrintRec, 7)
        PrintRec = PrintRec + 1
        myform.MSHFlexGrid1.set_ColAlignment(PrintRec, 7)

        myform.MSHFlexGrid1.set_ColWidth(PrintRec, 1500)

        myform.MSHFlexGrid1.set_ColAlignmentFixed(PrintRec, 7)
        PrintRec = PrintRec + 1
        myform.MSHFlexGrid1.set_ColAlignment(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColAlignmentfixed(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColWidth(PrintRec, 1400)
        PrintRec = PrintRec + 1
        myform.MSHFlexGrid1.set_ColAlignment(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColAlignmentfixed(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColWidth(PrintRec, 1400)

        PrintRec = PrintRec + 1
        myform.MSHFlexGrid1.set_ColAlignment(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColAlignmentfixed(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColWidth(PrintRec, 1400)
        PrintRec = PrintRec + 1
        myform.MSHFlexGrid1.set_ColAlignment(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColAlignmentfixed(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColWidth(PrintRec, 1400)
        PrintRec = PrintRec + 1
        myform.MSHFlexGrid1.set_ColAlignment(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColAlignmentfixed(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColWidth(PrintRec, 1400)

        ' Column 21 holds the state code.
        PrintRec = PrintRec + 1
        myform.MSHFlexGrid1.set_ColAlignment(PrintRec, 7)

        myform.MSHFlexGrid1.set_ColAlignmentfixed(PrintRec, 7)

        myform.MSHFlexGrid1.set_ColWidth(PrintRec, 1500)
        PrintRec = PrintRec + 1
        myform.MSHFlexGrid1.set_ColAlignment(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColAlignmentfixed(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColWidth(PrintRec, 1500)
        PrintRec = PrintRec + 1
        myform.MSHFlexGrid1.set_ColAlignment(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColAlignmentfixed(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColWidth(PrintRec, 1500)

        PrintRec = PrintRec + 1
        myform.MSHFlexGrid1.set_ColAlignment(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColAlignmentfixed(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColWidth(PrintRec, 1500)
        PrintRec = PrintRec + 1
        myform.MSHFlexGrid1.set_ColAlignment(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColAlignmentfixed(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColWidth(PrintRec, 1500)
        ' Column 26 is the series column, the last of the 27, which matches the SERIES caption.
        PrintRec = PrintRec + 1
        myform.MSHFlexGrid1.set_ColAlignment(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColAlignmentfixed(PrintRec, 1)

        myform.MSHFlexGrid1.set_ColWidth(PrintRec, 1400)

        ' PrintRec becomes a row pointer again. It is raised to 2 before any data is written, so
        ' row 1 stays blank under the caption row.
        PrintRec = 1
        NewHead = ""
        OldHead = ""
        ExNo = 0

        ' The row count of msr decides which of the two queries below supplies the salesman names.
        sqlstring = "select count(*) as num from msr"
        rs_MSR = Nothing
        rs_MSR = New ADODB.Recordset
        rs_MSR.Open(sqlstring, con, ADODB.CursorTypeEnum.adOpenStatic)


        sqlstring = ""

        ' With msr rows present, names come from msr through msrno. Otherwise msrno is matched to
        ' another party's pcode and that party's pname is used. A null name becomes 'Blank', so
        ' parties without a salesman form their own run under a Blank heading. Sorting by group
        ' and then name makes each group and each salesman within it one contiguous run, which the
        ' break tests below depend on.
        If rs_MSR.Fields("num").Value > 0 Then

            sqlstring = "select iif(isnull(msr.msrname),'Blank',msr.msrname) as msrname,groupaccount.groupname as groupname, party.* as pq,statemaster.statename,billseries.seriesname from ((((party  left join groupaccount on groupaccount.groupaccno = party.accounttype) left join msr on party.msrno=msr.msrno) left join statemaster on party.statecode=statemaster.statecode)Left join partydetail on party.pcode=partydetail.pcode)left join billseries on partydetail.billseries=billseries.SerialNo  where  party.accounttype in (1,3) order by groupname,msr.msrname"
        Else
            sqlstring = "select iif(isnull(p1.pname),'Blank',p1.pname) as msrname,groupaccount.groupname as groupname, party.* as pq,statemaster.statename,billseries.seriesname from ((((party  left join groupaccount on groupaccount.groupaccno = party.accounttype) left join party as p1  on party.msrno=p1.pcode) left join statemaster on party.statecode=statemaster.statecode)Left join partydetail on party.pcode=partydetail.pcode)left join billseries on partydetail.billseries=billseries.SerialNo  where  party.accounttype in (1,3) order by groupname,p1.pname"
        End If
        rs_PARTY = Nothing
        rs_PARTY = New ADODB.Recordset
        rs_PARTY.Open(sqlstring, con, ADODB.CursorTypeEnum.adOpenStatic)


        ' Rows goes from 3 to 4 and PrintRec from 1 to 2. From here on, every written row adds one
        ' grid row and advances PrintRec, keeping Rows equal to PrintRec + 2. The row being
        ' written therefore always exists, with one spare row after it.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        PrintRec = PrintRec + 1

        sr_cust = rs_PARTY.RecordCount

        While rs_PARTY.EOF = False


            ' OldLocation starts as Nothing, which VB string comparison treats as equal to "". The
            ' first non-empty group name therefore opens a group heading.
            HrchyLocation = CType(rs_PARTY.Fields("groupname").Value, String)
            If HrchyLocation <> OldLocation Then
                ' Clearing OldHead forces a salesman heading at the start of each new group, even
                ' when the name matches the last salesman of the previous group.
                NewHead = ""
                OldHead = ""
                ' The last salesman of the finished group gets his total first, so it stays in
                ' his own group.
                If ExNo > 1 Then
                    myform.MSHFlexGrid1.set_TextMatrix(PrintRec, 1, "TOTAL : " & Val(ExNo))
                    myform.MSHFlexGrid1.Row = PrintRec
                    myform.MSHFlexGrid1.col = 1
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    PrintRec = PrintRec + 1
                End If
                l_total = l_total + ExNo
                ExNo = 0
                ' A group total is written only when the group has more than one party. A group of
                ' exactly 1 gets no TOTAL row, but its count still goes into c_total on the next
                ' step.
                If SNo > 1 Then
                    myform.MSHFlexGrid1.set_TextMatrix(PrintRec, 1, "TOTAL : " & Val(SNo))
                    myform.MSHFlexGrid1.Row = PrintRec
                    myform.MSHFlexGrid1.col = 1
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    PrintRec = PrintRec + 1
                End If
                c_total = c_total + SNo
                SNo = 0

                ' The group heading is written in column 1 with a yellow cell, and it takes a row
                ' of its own.
                myform.MSHFlexGrid1.set_TextMatrix(PrintRec, 1, rs_PARTY.Fields("groupname").Value)
                myform.MSHFlexGrid1.Row = PrintRec
                myform.MSHFlexGrid1.col = 1
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                PrintRec = PrintRec + 1
            End If
            OldLocation = CType(rs_PARTY.Fields("groupname").Value, String)
            NewHead = CType(rs_PARTY.Fields("msrname").Value, String)

            ' Names are compared after trimming both sides, so "Ravi " and "Ravi" stay under one
            ' heading. The heading shows the untrimmed value of the first record in the run.
            If LTrim(RTrim(NewHead)) <> LTrim(RTrim(OldHead)) Then
                'gonna print total
                If ExNo > 1 Then

                    ' When the salesman changes within the same group, the previous salesman's
                    ' total row is written only if that salesman had more than one party.
                    myform.MSHFlexGrid1.set_TextMatrix(PrintRec, 1, "TOTAL : " & Val(ExNo))
                    myform.MSHFlexGrid1.Row = PrintRec
                    myform.MSHFlexGrid1.col = 1
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                    PrintRec = PrintRec + 1
                End If
                l_total = l_total + ExNo
                ExNo = 0

                ' The salesman heading is a yellow row in column 1, placed directly above that
                ' salesman's parties.
                myform.MSHFlexGrid1.set_TextMatrix(PrintRec, 1, rs_PARTY.Fields("msrname").Value)
                myform.MSHFlexGrid1.Row = PrintRec
                myform.MSHFlexGrid1.col = 1
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                PrintRec = PrintRec + 1
            End If
            OldHead = CType(rs_PARTY.Fields("msrname").Value, String)
            If letterformat = 0 Then
                ' The record at AbsolutePosition 1 creates the progress window. Every later record
                ' polls it, and a True result from pmsProcessStatus closes the window and the
                ' connection and leaves the method with only the rows written so far.
                company = rs_PARTY.AbsolutePosition
                IBall = company
                msg = "Account Group Detail From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                If Val(IBall) = 1 Then
                    PMStatusID = pmsSetProcess("Please Wait !!! Preparing Report.....", msg)
                Else
                    If pmsProcessStatus(PMStatusID, "") Then pmsCloseProcess(PMStatusID) : con.Close() : Exit Sub
                End If
                Process = "Gathering Information....."

            End If

            ' The detail row fills columns 0 to 26 in the same order as the captions.
            myform.MSHFlexGrid1.set_TextMatrix(PrintRec, 0, rs_PARTY.Fields("pcode").Value)
            myform.MSHFlexGrid1.set_TextMatrix(PrintRec, 1, rs_PARTY.Fields("pname").Value)
            ' Each non-empty address part is followed by a comma, except address3. For example,
            ' "12 Main St", "" and "Ward 4" give "12 Main St,Ward 4", while "A", "B" and "" give
            ' "A,B,".
            myform.MSHFlexGrid1.set_TextMatrix(PrintRec, 2, IIf(IsDBNull((rs_PARTY.Fields("address1").Value).ToString) Or (rs_PARTY.Fields("address1").Value).ToString = "", "", (rs_PARTY.Fields("address1").Value).ToString & ",") _
                                                                                                & IIf(IsDBNull((rs_PARTY.Fields("address2").Value).ToString) Or (rs_PARTY.Fields("address2").Value).ToString = "", "", (rs_PARTY.Fields("address2").Value).ToString & ",") _
                                                                                                & IIf(IsDBNull((rs_PARTY.Fields("address3").Value).ToString) Or (rs_PARTY.Fields("address3").Value).ToString = "", "", (rs_PARTY.Fields("address3").Value).ToString))
            myform.MSHFlexGrid1.set_TextMatrix(PrintRec, 3, (rs_PARTY.Fields("city").Value).ToString)
            myform.MSHFlexGrid1.set_TextMatrix(PrintRec, 4, rs_PARTY.Fields("partydistrict").Value)
            myform.MSHFlexGrid1.set_TextMatrix(PrintRec, 5, (rs_PARTY.Fields("state").Value).ToString)
            myform.MSHFlexGrid1.set_TextMatrix(PrintRec, 6, (rs_PARTY.Fields("contactperson").Value).ToString)
            ' The phone numbers are joined with the same rule as the address, so only non-empty
            ' numbers appear, separated by commas.
            myform.MSHFlexGrid1.set_TextMatrix(PrintRec, 7, IIf(IsDBNull((rs_PARTY.Fields("phone1").Value).ToString) Or (rs_PARTY.Fields("phone1").Value).ToString = "", "", (rs_PARTY.Fields("phone1").Value).ToString & ",") _
                                                                                        & IIf(IsDBNull((rs_PARTY.Fields("phone2").Value).ToString) Or (rs_PARTY.Fields("phone2").Value).ToString = "", "", (rs_PARTY.Fields("phone2").Value).ToString & ",") _
                                                                                        & IIf(IsDBNull((rs_PARTY.Fields("phone3").Value).ToString) Or (rs_PARTY.Fields("phone3").Value).ToString = "", "", (rs_PARTY.Fields("phone3").Value).ToString))
            myform.MSHFlexGrid1.set_TextMatrix(PrintRec, 8, (rs_PARTY.Fields("faxno").Value).ToString)
            myform.MSHFlexGrid1.set_TextMatrix(PrintRec, 9, (rs_PARTY.Fields("email").Value).ToString)
            myform.MSHFlexGrid1.set_TextMatrix(PrintRec, 10, (rs_PARTY.Fields("transport").Value).ToString)
            myform.MSHFlexGrid1.set_TextMatrix(PrintRec, 11, (rs_PARTY.Fields("dlno").Value).ToString)
            myform.MSHFlexGrid1.set_TextMatrix(PrintRec, 12, (rs_PARTY.Fields("bstno").Value).ToString)
            myform.MSHFlexGrid1.set_TextMatrix(PrintRec, 13, (rs_PARTY.Fields("cstno").Value).ToString)
            ' The credit limit is shown with two decimals and no thousands separator, so 2500
            ' gives "2500.00" and 0 gives "0.00".
            myform.MSHFlexGrid1.set_TextMatrix(PrintRec, 14, Format(rs_PARTY.Fields("creditlimit").Value, "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(PrintRec, 15, (rs_PARTY.Fields("creditdays").Value).ToString)
            myform.MSHFlexGrid1.set_TextMatrix(PrintRec, 16, Format(rs_PARTY.Fields("cdate").Value, "dd/MM/yy"))
            myform.MSHFlexGrid1.set_TextMatrix(PrintRec, 17, (rs_PARTY.Fields("status").Value).ToString)
            myform.MSHFlexGrid1.set_TextMatrix(PrintRec, 18, (rs_PARTY.Fields("bname").Value).ToString)
            myform.MSHFlexGrid1.set_TextMatrix(PrintRec, 19, (rs_PARTY.Fields("prefby").Value).ToString)
            myform.MSHFlexGrid1.set_TextMatrix(PrintRec, 20, (rs_PARTY.Fields("billingon").Value).ToString)
            myform.MSHFlexGrid1.set_TextMatrix(PrintRec, 21, (rs_PARTY.Fields("statecode").Value).ToString)
            myform.MSHFlexGrid1.set_TextMatrix(PrintRec, 22, (rs_PARTY.Fields("statename").Value).ToString)
            myform.MSHFlexGrid1.set_TextMatrix(PrintRec, 23, (rs_PARTY.Fields("pancardno").Value).ToString)
            myform.MSHFlexGrid1.set_TextMatrix(PrintRec, 24, (rs_PARTY.Fields("Aadhaarno").Value).ToString)
            ' Party types 0 to 4 map to labels. Any other value leaves column 25 empty for that
            ' row.
            If Val((rs_PARTY.Fields("partytype").Value)) = 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(PrintRec, 25, "Regular")
            ElseIf Val((rs_PARTY.Fields("partytype").Value)) = 1 Then
                myform.MSHFlexGrid1.set_TextMatrix(PrintRec, 25, "Composition")
            ElseIf Val((rs_PARTY.Fields("partytype").Value)) = 2 Then
                myform.MSHFlexGrid1.set_TextMatrix(PrintRec, 25, "Un Registered")
            ElseIf Val((rs_PARTY.Fields("partytype").Value)) = 3 Then
                myform.MSHFlexGrid1.set_TextMatrix(PrintRec, 25, "End Type")
            ElseIf Val((rs_PARTY.Fields("partytype").Value)) = 4 Then
                myform.MSHFlexGrid1.set_TextMatrix(PrintRec, 25, "UIN")
            End If
            'From Billseries--
            myform.MSHFlexGrid1.set_TextMatrix(PrintRec, 26, (rs_PARTY.Fields("seriesname").Value).ToString)
            'From Billseries end--
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            ' The counters are advanced after MoveNext, so they include the record just written.
            ' For example, a salesman with three parties ends the run with ExNo = 3.
            PrintRec = PrintRec + 1
            rs_PARTY.MoveNext()
            SNo = SNo + 1
            ExNo = ExNo + 1
        End While

        ' The party recordset is closed before the closing totals because those totals need only
        ' the counters and PrintRec.
        If Not IsNothing(rs_PARTY) Then
            If (rs_PARTY.State = 1) Then rs_PARTY.Close()
            rs_PARTY = Nothing
        End If

        ' After the loop, the last salesman's total is written before the last group's total, the
        ' same order as inside the loop.
        If ExNo > 1 Then
            myform.MSHFlexGrid1.set_TextMatrix(PrintRec, 1, "TOTAL : " & Val(ExNo))
            myform.MSHFlexGrid1.Row = PrintRec
            myform.MSHFlexGrid1.col = 1
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            PrintRec = PrintRec + 1
        End If
        l_total = l_total + 1
        ' The last group's total follows the last salesman's total, and is again written only for
        ' more than one party.
        If SNo > 1 Then
            myform.MSHFlexGrid1.set_TextMatrix(PrintRec, 1, "TOTAL : " & Val(SNo))
            myform.MSHFlexGrid1.Row = PrintRec
            myform.MSHFlexGrid1.col = 1
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

            PrintRec = PrintRec + 1
        End If
        ' With groups of 3, 1 and 2 parties, c_total is 3 + 1 + 2 = 6, which matches the number of
        ' detail rows written.
        c_total = c_total + SNo
        SNo = 0

        ' Rows becomes PrintRec + 3, and G TOTAL goes to row PrintRec + 1. Row PrintRec stays
        ' blank as a spacer above it.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.set_TextMatrix(PrintRec + 1, 1, "G TOTAL : " & c_total)
        myform.MSHFlexGrid1.Row = PrintRec + 1
        myform.MSHFlexGrid1.col = 1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        If Not IsNothing(rs_MSR) Then
            If (rs_MSR.State = 1) Then rs_MSR.Close()
            rs_MSR = Nothing
        End If

        If Not IsNothing(rs_Parameter) Then
            If (rs_Parameter.State = 1) Then rs_Parameter.Close()
            rs_Parameter = Nothing
        End If
        pmsCloseProcess(PMStatusID)
        ' The log entry records the form caption and the first 200 characters of the heading,
        ' together with the connection string and the operator.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        con.Close()
        rs_Parameter = Nothing
        rs_PARTY = Nothing
        rs_MSR = Nothing
        System.GC.Collect()
    End Sub
End Class
