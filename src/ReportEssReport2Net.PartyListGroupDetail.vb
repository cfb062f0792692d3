' Fills a form's grid with a party listing for the chosen account groups: one row per party, under
' yellow group-name header rows, with bold count rows closing each block. PartyListGroupDetail
' first reads two tax captions from the parameter table and lays out 27 caption columns. It then
' runs one joined query over party and its lookup tables, ordered by group name, registration
' label and party name. While walking the records it remembers the previous group name and the
' previous group/label/account-type key, which decide when to close a block with a count and open
' the next. When r or u is 1, each group is split further into Registered and UnRegistered
' subsections with their own counts. It ends with a grand count, closes the progress display,
' writes a user log entry and closes the connection.
Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports System.Drawing
Imports System.Drawing.Color
Imports PrintingFunctions
Imports System.Drawing.Printing
Imports System.Windows.Forms
Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' myform is late-bound, so it must expose Label3, MSHFlexGrid1, Text, Show and Hide at run
    ''' time. constring opens the ADODB connection used for both queries. P_TGroup supplies the
    ''' account-type list. cdt1 and cdt2 only appear in the progress caption. r and u switch on the
    ''' registration subsections.
    ''' </summary>
    Public Sub PartyListGroupDetail(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TGroup As Object, ByVal r As Integer, ByVal u As Integer, ByVal LoginOperator As String, ByVal RptMenuPath As String, ByVal RptLegend As Object, ByVal letterformat As String)
        ' A statement that throws is skipped and the next one runs, so the report carries on past
        ' a failing field read, cell write or query instead of stopping.
        On Error Resume Next
        Dim j, i As Object
        Dim MyErr As New clsPmsErrorLog
        Dim MyConn As New ADODB.Connection
        MyConn.Open(constring)
        Dim MySqlStr, aa, bb, ReportTitle1, ProcessLabel, ReportTitle2 As String
        Dim NRecs, LC As Long
        Dim PrevNRecs, TotalAmt As Integer
        Dim PrevQty As Integer
        Dim PB As Integer
        Dim GTotalAmt As Integer
        Dim CurrAcType, Pacctypes As String
        Dim PrevAcctype As String
        Dim GrandTotalQty As Integer
        Dim rptfontname, p, selopt As String
        Dim yr, yr1, ym As String
        Dim Rs, Rs1 As New ADODB.Recordset
        Dim MyArr(32) As String
        Dim QV() As String
        Dim AT As Integer
        ' letterformat is compared numerically with 0. "0" shows the form, and later the progress
        ' display. Any other value hides the form while the grid is still filled.
        If letterformat = 0 Then : myform.Show() : Else : myform.Hide() : End If
        myform.Label3.Font() = New System.Drawing.Font(myform.Label3.Font.name.ToString(), myform.Label3.Font.size, Drawing.FontStyle.Bold)
        myform.text = "|| Account Group Detail Report Listing ||"
        myform.Label3.text = "Account Group Detail" & ym & " AS ON : " & Format(Now, "dd/MM/yy")
        ' Only the current (first) row of parameter is read, and only for the captions of grid
        ' columns 12 and 13.
        MySqlStr = "select * from parameter"
        Rs = Nothing
        Rs = New ADODB.Recordset
        Rs.Open(MySqlStr, MyConn, 3, -1)
        ' Captions go into MyArr(1) to MyArr(27). The loop below writes caption i+1 into grid
        ' column i, so MyArr(0) stays empty.
        AT = 1
        MyArr(AT) = "PCODE"
        AT = AT + 1
        MyArr(AT) = "A/c GROUP NAME"
        AT = AT + 1
        MyArr(AT) = "ADDRESS"
        AT = AT + 1
        MyArr(AT) = "CITY"
        AT = AT + 1
        MyArr(AT) = "HQtr"
        AT = AT + 1
        MyArr(AT) = "STATE"
        AT = AT + 1
        MyArr(AT) = "CONTACT PERSON"
        AT = AT + 1
        MyArr(AT) = "PHONE"
        AT = AT + 1
        MyArr(AT) = "FAX"
        AT = AT + 1
        MyArr(AT) = "EMAIL"
        AT = AT + 1
        MyArr(AT) = "TRANSPORT"
        AT = AT + 1
        MyArr(AT) = "DL NO"
        AT = AT + 1
        ' These two captions sit over columns 12 and 13, which each data row fills from bstno and
        ' cstno.
        MyArr(AT) = Rs.Fields("LOCALTAXNAME").Value.ToString()
        AT = AT + 1
        MyArr(AT) = Rs.Fields("CENTRALTAXNAME").Value.ToString()
        AT = AT + 1
        MyArr(AT) = "CREDIT LIMIT"
        AT = AT + 1
        MyArr(AT) = "CREDIT DAYS"
        AT = AT + 1
        MyArr(AT) = "CREDIT DATE"
        AT = AT + 1
        MyArr(AT) = "STATUS"
        AT = AT + 1
        MyArr(AT) = "BANK"
        AT = AT + 1
        MyArr(AT) = "REF BY"
        AT = AT + 1
        MyArr(AT) = "BILLING ON"
        AT = AT + 1
        MyArr(AT) = "STATE CODE"
        AT = AT + 1
        MyArr(AT) = "STATE NAME"
        AT = AT + 1
        MyArr(AT) = "PAN CARD"
        AT = AT + 1
        MyArr(AT) = "AADHAR NO"
        AT = AT + 1
        MyArr(AT) = "PARTY TYPE"
        AT = AT + 1
        MyArr(AT) = "SERIES"
        ' AT is 27 here, the caption count, so the grid gets columns 0 to 26. Three rows with one
        ' fixed row leaves rows 1 and 2 empty.
        myform.MSHFlexGrid1.set_Cols(AT)
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.fixedRows = 1
        For i = 0 To AT - 1
            myform.MSHFlexGrid1.set_TextMatrix(0, i, MyArr(i + 1))
        Next
        ' AT is reused as a column index from 0 to 26. In the flex grid's alignment constants, 1
        ' is left-centre and 7 is right-centre, so HQtr, credit limit, credit days and state code
        ' are right-aligned. Widths are in twips.
        AT = 0
        myform.MSHFlexGrid1.set_ColAlignment(AT, 1)
        myform.MSHFlexGrid1.set_ColWidth(AT, 1000)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(AT, 1)
        AT = AT + 1
        myform.MSHFlexGrid1.set_ColAlignment(AT, 1)
        myform.MSHFlexGrid1.set_ColWidth(AT, 4000)
        AT = AT + 1
        myform.MSHFlexGrid1.set_ColAlignment(AT, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(AT, 1)
        myform.MSHFlexGrid1.set_ColWidth(AT, 3000)
        AT = AT + 1
        myform.MSHFlexGrid1.set_ColAlignment(AT, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(AT, 1)
        myform.MSHFlexGrid1.set_ColWidth(AT, 2000)
        AT = AT + 1
        myform.MSHFlexGrid1.set_ColAlignment(AT, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(AT, 7)
        myform.MSHFlexGrid1.set_ColWidth(AT, 800)
        AT = AT + 1
        myform.MSHFlexGrid1.set_ColAlignment(AT, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(AT, 1)
        myform.MSHFlexGrid1.set_ColWidth(AT, 1500)
        AT = AT + 1
        myform.MSHFlexGrid1.set_ColAlignment(AT, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(AT, 1)
        myform.MSHFlexGrid1.set_ColWidth(AT, 1800)
        AT = AT + 1
        myform.MSHFlexGrid1.set_ColAlignment(AT, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(AT, 1)
        myform.MSHFlexGrid1.set_ColWidth(AT, 1500)
        AT = AT + 1
        myform.MSHFlexGrid1.set_ColAlignment(AT, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(AT, 1)
        myform.MSHFlexGrid1.set_ColWidth(AT, 1500)
        AT = AT + 1
        myform.MSHFlexGrid1.set_ColAlignment(AT, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(AT, 1)
        myform.MSHFlexGrid1.set_ColWidth(AT, 1500)
        AT = AT + 1
        myform.MSHFlexGrid1.set_ColAlignment(AT, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(AT, 1)
        myform.MSHFlexGrid1.set_ColWidth(AT, 1500)
        AT = AT + 1
        myform.MSHFlexGrid1.set_ColAlignment(AT, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(AT, 1)
        myform.MSHFlexGrid1.set_ColWidth(AT, 3000)
        AT = AT + 1
        myform.MSHFlexGrid1.set_ColAlignment(AT, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(AT, 1)
        myform.MSHFlexGrid1.set_ColWidth(AT, 2000)
        AT = AT + 1
        myform.MSHFlexGrid1.set_ColAlignment(AT, 1)
        myform.MSHFlexGrid1.set_ColWidth(AT, 2000)
        AT = AT + 1
        myform.MSHFlexGrid1.set_ColAlignment(AT, 7)
        myform.MSHFlexGrid1.set_ColWidth(AT, 1500)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(AT, 7)
        AT = AT + 1
        myform.MSHFlexGrid1.set_ColAlignment(AT, 7)
        myform.MSHFlexGrid1.set_ColWidth(AT, 1500)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(AT, 7)
        AT = AT + 1
        myform.MSHFlexGrid1.set_ColAlignment(AT, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(AT, 1)
        myform.MSHFlexGrid1.set_ColWidth(AT, 1400)
        AT = AT + 1
        myform.MSHFlexGrid1.set_ColAlignment(AT, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(AT, 1)
        myform.MSHFlexGrid1.set_ColWidth(AT, 1400)
        AT = AT + 1
        myform.MSHFlexGrid1.set_ColAlignment(AT, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(AT, 1)
        myform.MSHFlexGrid1.set_ColWidth(AT, 1400)
        AT = AT + 1
        myform.MSHFlexGrid1.set_ColAlignment(AT, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(AT, 1)
        myform.MSHFlexGrid1.set_ColWidth(AT, 1400)
        AT = AT + 1
        myform.MSHFlexGrid1.set_ColAlignment(AT, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(AT, 1)
        myform.MSHFlexGrid1.set_ColWidth(AT, 1400)
        AT = AT + 1
        myform.MSHFlexGrid1.set_ColAlignment(AT, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(AT, 7)
        myform.MSHFlexGrid1.set_ColWidth(AT, 1500)
        AT = AT + 1
        myform.MSHFlexGrid1.set_ColAlignment(AT, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(AT, 1)
        myform.MSHFlexGrid1.set_ColWidth(AT, 1500)
        AT = AT + 1
        myform.MSHFlexGrid1.set_ColAlignment(AT, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(AT, 1)
        myform.MSHFlexGrid1.set_ColWidth(AT, 1500)
        AT = AT + 1
        myform.MSHFlexGrid1.set_ColAlignment(AT, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(AT, 1)
        myform.MSHFlexGrid1.set_ColWidth(AT, 1500)
        AT = AT + 1
        myform.MSHFlexGrid1.set_ColAlignment(AT, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(AT, 1)
        myform.MSHFlexGrid1.set_ColWidth(AT, 1500)
        AT = AT + 1
        myform.MSHFlexGrid1.set_ColAlignment(AT, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(AT, 1)
        myform.MSHFlexGrid1.set_ColWidth(AT, 1400)
        ' From here on AT is the grid row that the next write goes to.
        AT = 1
        ' For accounttype up to 2, gst is 'Registered' when bstno is non-empty and partytype is 0
        ' or 1, otherwise 'UnRegistered'. Other account types get an empty label. The regex keeps
        ' only digits, commas, whitespace, hyphens and dots from P_TGroup, so "'3','5'" becomes
        ' "3,5". The sort keys match the grouping logic below.
        MySqlStr = "select party.* as pq,district.districtname as districtname,groupaccount.groupname as groupname,statemaster.statename,billseries.SeriesName, " & _
            " iif (party.accounttype<=2,iif(len(party.bstno)>0 and party.partytype<=1 ,'Registered','UnRegistered'),'') as gst  from ((((party left join district on district.districtno = party.partydistrict)  left join groupaccount on groupaccount.groupaccno = party.accounttype)  left join statemaster on party.statecode=statemaster.statecode) Left join partydetail on party.pcode=partydetail.pcode) left join billseries on partydetail.billseries=billseries.SerialNo " & _
            "  where   accounttype in (" & System.Text.RegularExpressions.Regex.Replace(Convert.ToString(P_TGroup), "[^0-9,\s\-\.]", "") & ") order by groupname,iif (party.accounttype<=2,iif(len(party.bstno)>0 and party.partytype<=1 ,'Registered','UnRegistered'),''),pname"
        Rs1 = Nothing
        Rs1 = New ADODB.Recordset
        ' Cursor type 3 is a static cursor. That is what makes RecordCount and AbsolutePosition
        ' return real values.
        Rs1.Open(MySqlStr, MyConn, 3, -1)
        ' Rows becomes 4 and AT becomes 2. The grid always keeps at least one row past AT, so
        ' every write lands on an existing row.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        AT = AT + 1
        NRecs = Rs1.RecordCount
        Dim L_r As Integer
        Dim l_U As Integer
        Dim l_Temp As String
        Dim PrevGroupCode, PresentGroupCode As String
        Dim rw As Integer
        ' GroupTotal adds up each finished group's PrevNRecs and ends as the grand count.
        ' PrevNRecs counts the records of the group in progress, rw counts those of the current
        ' subsection, and l_Temp holds the previous record's group/label/account-type key.
        Dim GroupTotal As Integer
        Dim GTotal As Integer
        l_Temp = ""
        rw = 0
        While Not (Rs1.EOF = True)
            CurrAcType = Rs1.Fields("groupname").Value
            ' PrevAcctype starts as Nothing, which VB string comparison treats as "", so any
            ' non-empty group name opens the first header.
            If CurrAcType <> PrevAcctype Then
                ' A subsection still open from the previous group is closed here, in the spare row
                ' at AT. This resets rw before the subsection check below.
                If rw > 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(AT, 1, "TOTAL : " & CStr(Val(rw)))
                    myform.MSHFlexGrid1.Row = AT
                    myform.MSHFlexGrid1.col = 1
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    AT = AT + 1
                    rw = 0
                End If
                ' A group with only one party gets no TOTAL row, but its count is still added to
                ' GroupTotal.
                If PrevNRecs > 1 Then
                    myform.MSHFlexGrid1.set_TextMatrix(AT, 1, "TOTAL : " & CStr(Val(PrevNRecs)))
                    myform.MSHFlexGrid1.Row = AT
                    myform.MSHFlexGrid1.col = 1
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    AT = AT + 1
                End If
                GroupTotal = GroupTotal + PrevNRecs
                PrevNRecs = 0
                ' Taking AT from Rows skips the spare row and leaves it blank as a separator. For
                ' example, with AT 6 and Rows 7, the header goes to row 7, Rows becomes 9 and the
                ' first party of the group is written at 8.
                AT = myform.MSHFlexGrid1.rows
                myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
                myform.MSHFlexGrid1.set_TextMatrix(AT, 1, Rs1.Fields("groupname").Value)
                myform.MSHFlexGrid1.Row = AT
                myform.MSHFlexGrid1.col = 1
                myform.MSHFlexGrid1.CellBackColor = Drawing.Color.Yellow
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                AT = AT + 1
            End If
            ' Without r or u set to 1, rw stays 0, so no subsection headers or subsection TOTAL
            ' rows appear.
            If r = 1 Or u = 1 Then
                ' Account types above 2 have an empty label. They never open a subsection and are
                ' not counted in rw.
                If Rs1.Fields("gst").Value <> "" Then
                    PresentGroupCode = Rs1.Fields("groupname").Value.ToString().Trim() & "_" & Rs1.Fields("gst").Value.ToString().Trim() & "_" & Rs1.Fields("accounttype").Value.ToString().Trim()
                    ' The key includes accounttype, so two account types sharing a group name and
                    ' label still get separate subsection headers.
                    If l_Temp <> PresentGroupCode Then
                        If rw > 0 Then
                            AT = myform.MSHFlexGrid1.rows
                            myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
                            ' rw counts the accounts of the subsection just ended. Straight after a
                            ' group header it is 0 and no total row is written.
                            myform.MSHFlexGrid1.set_TextMatrix(AT, 1, "TOTAL : " & CStr(Val(rw)))
                            myform.MSHFlexGrid1.Row = AT
                            myform.MSHFlexGrid1.col = 1
                            myform.MSHFlexGrid1.CellFontBold = True
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            AT = AT + 1
                            rw = 0
                        End If
                        AT = myform.MSHFlexGrid1.rows
                        myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
                        myform.MSHFlexGrid1.set_TextMatrix(AT, 1, Rs1.Fields("gst").Value)
                        myform.MSHFlexGrid1.Row = AT
                        myform.MSHFlexGrid1.col = 1
                        myform.MSHFlexGrid1.CellBackColor = Drawing.Color.Yellow
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        AT = AT + 1
                    End If
                    rw = rw + 1
                End If
            End If
            ' l_Temp is refreshed for every record, labelled or not. A labelled record that
            ' follows an unlabelled one therefore always sees a different key and opens a header.
            l_Temp = Rs1.Fields("groupname").Value.ToString().Trim() & "_" & Rs1.Fields("gst").Value.ToString().Trim() & "_" & Rs1.Fields("accounttype").Value.ToString().Trim()
            PrevAcctype = Rs1.Fields("groupname").Value
            ' Progress is shown only when letterformat is 0. The first record (AbsolutePosition 1)
            ' starts the progress display, and each later record polls it. A true poll result ends
            ' the Sub after closing the recordset, the connection and the progress display: rows
            ' written so far stay, and the user log below is not written.
            If letterformat = 0 Then
                ' With the static cursor, AbsolutePosition is 1 for the first record. That is the
                ' position that starts the progress display.
                PB = Rs1.AbsolutePosition
                LC = PB
                ReportTitle2 = "Account Group Detail From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                If Val(LC) = 1 Then
                    PrevQty = pmsSetProcess("Please Wait !!! Preparing Report.....", ReportTitle2)
                Else

                    If pmsProcessStatus(PrevQty, "") Then : Rs1.Close() : MyConn.Close() : pmsCloseProcess(PrevQty) : Exit Sub : End If
                End If
                ProcessLabel = "Gathering Information....."
            End If

            ' Columns 0 to 26 are filled in caption order, at the row AT that was kept spare for
            ' the party.
            myform.MSHFlexGrid1.set_TextMatrix(AT, 0, Rs1.Fields("pcode").Value.ToString())
            myform.MSHFlexGrid1.set_TextMatrix(AT, 1, Rs1.Fields("pname").Value.ToString())
            ' Non-empty address parts are joined. Parts 1 and 2 are followed by a comma, and part
            ' 3 never is. For example, "12 Main", "" and "Sector 4" give "12 Main,Sector 4".
            myform.MSHFlexGrid1.set_TextMatrix(AT, 2, IIf(IsDBNull(Rs1.Fields("address1").Value.ToString()) Or Rs1.Fields("address1").Value.ToString() = "", "", Rs1.Fields("address1").Value.ToString() & ",") & IIf(IsDBNull(Rs1.Fields("address2").Value.ToString()) Or Rs1.Fields("address2").Value.ToString() = "", "", Rs1.Fields("address2").Value.ToString() & ",") & IIf(IsDBNull(Rs1.Fields("address3").Value.ToString()) Or Rs1.Fields("address3").Value.ToString() = "", "", Rs1.Fields("address3").Value.ToString()))
            myform.MSHFlexGrid1.set_TextMatrix(AT, 3, Rs1.Fields("city").Value.ToString())
            myform.MSHFlexGrid1.set_TextMatrix(AT, 4, Rs1.Fields("partydistrict").Value.ToString())
            myform.MSHFlexGrid1.set_TextMatrix(AT, 5, Rs1.Fields("state").Value.ToString())
            myform.MSHFlexGrid1.set_TextMatrix(AT, 6, Rs1.Fields("contactperson").Value.ToString())
            ' Phones are joined by the same rule as the address parts.
            myform.MSHFlexGrid1.set_TextMatrix(AT, 7, IIf(IsDBNull(Rs1.Fields("phone1").Value.ToString()) Or Rs1.Fields("phone1").Value.ToString() = "", "", Rs1.Fields("phone1").Value.ToString() & ",") & IIf(IsDBNull(Rs1.Fields("phone2").Value.ToString()) Or Rs1.Fields("phone2").Value.ToString() = "", "", Rs1.Fields("phone2").Value.ToString() & ",") & IIf(IsDBNull(Rs1.Fields("phone3").Value.ToString()) Or Rs1.Fields("phone3").Value.ToString() = "", "", Rs1.Fields("phone3").Value.ToString()))
            myform.MSHFlexGrid1.set_TextMatrix(AT, 8, Rs1.Fields("faxno").Value.ToString())
            myform.MSHFlexGrid1.set_TextMatrix(AT, 9, Rs1.Fields("email").Value.ToString())
            myform.MSHFlexGrid1.set_TextMatrix(AT, 10, Rs1.Fields("transport").Value.ToString())
            myform.MSHFlexGrid1.set_TextMatrix(AT, 11, Rs1.Fields("dlno").Value.ToString())
            myform.MSHFlexGrid1.set_TextMatrix(AT, 12, Rs1.Fields("bstno").Value.ToString())
            myform.MSHFlexGrid1.set_TextMatrix(AT, 13, Rs1.Fields("cstno").Value.ToString())
            ' The credit limit is shown with two decimals, so 2500 is shown as "2500.00" and 0 as
            ' "0.00".
            myform.MSHFlexGrid1.set_TextMatrix(AT, 14, Format(Rs1.Fields("creditlimit").Value, "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(AT, 15, Rs1.Fields("creditdays").Value.ToString())
            ' A null credit date leaves the cell empty rather than formatted.
            If Not IsDBNull(Rs1.Fields("cdate").Value) Then
                myform.MSHFlexGrid1.set_TextMatrix(AT, 16, Format(Rs1.Fields("cdate").Value, "dd/MM/yy"))
            End If
            myform.MSHFlexGrid1.set_TextMatrix(AT, 17, Rs1.Fields("status").Value.ToString())
            myform.MSHFlexGrid1.set_TextMatrix(AT, 18, Rs1.Fields("bname").Value.ToString())
            myform.MSHFlexGrid1.set_TextMatrix(AT, 19, Rs1.Fields("prefby").Value.ToString())
            myform.MSHFlexGrid1.set_TextMatrix(AT, 20, Rs1.Fields("billingon").Value.ToString())
            myform.MSHFlexGrid1.set_TextMatrix(AT, 21, Rs1.Fields("statecode").Value.ToString())
            myform.MSHFlexGrid1.set_TextMatrix(AT, 22, Rs1.Fields("statename").Value.ToString())
            myform.MSHFlexGrid1.set_TextMatrix(AT, 23, Rs1.Fields("pancardno").Value.ToString())
            myform.MSHFlexGrid1.set_TextMatrix(AT, 24, Rs1.Fields("Aadhaarno").Value.ToString())
            ' partytype values 0 to 4 map to the five labels. Any other value leaves the cell
            ' empty.
            If Val(Rs1.Fields("partytype").Value) = 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(AT, 25, "Regular")
            ElseIf Val(Rs1.Fields("partytype").Value) = 1 Then
                myform.MSHFlexGrid1.set_TextMatrix(AT, 25, "Composition")
            ElseIf Val(Rs1.Fields("partytype").Value) = 2 Then
                myform.MSHFlexGrid1.set_TextMatrix(AT, 25, "Un Registered")
            ElseIf Val(Rs1.Fields("partytype").Value) = 3 Then
                myform.MSHFlexGrid1.set_TextMatrix(AT, 25, "End Type")
            ElseIf Val(Rs1.Fields("partytype").Value) = 4 Then
                myform.MSHFlexGrid1.set_TextMatrix(AT, 25, "UIN")
            End If
            If Not IsDBNull(Rs1.Fields("seriesname").Value) Then
                myform.MSHFlexGrid1.set_TextMatrix(AT, 26, Rs1.Fields("seriesname").Value.ToString())
            End If
            ' A new spare row is added after every party, keeping one empty row at AT.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            AT = AT + 1
            Rs1.MoveNext()
            ' The party just written is counted for its group. This count feeds both the group
            ' TOTAL row and GroupTotal.
            PrevNRecs = PrevNRecs + 1
        End While
        ' State 1 means the recordset is open. It is closed only then, before the closing totals
        ' are written.
        If Not IsNothing(Rs1) Then
            If Rs1.State = 1 Then Rs1.Close()
            Rs1 = Nothing
        End If
        ' After the last record, the open subsection and the last group are closed in the same way
        ' as at a group change.
        If rw > 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(AT, 1, "TOTAL : " & CStr(Val(rw)))
            myform.MSHFlexGrid1.Row = AT
            myform.MSHFlexGrid1.col = 1
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            AT = AT + 1
            rw = 0
        End If
        If PrevNRecs > 1 Then
            myform.MSHFlexGrid1.set_TextMatrix(AT, 1, "TOTAL : " & CStr(Val(PrevNRecs)))
            myform.MSHFlexGrid1.Row = AT
            myform.MSHFlexGrid1.col = 1
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            AT = AT + 1
        End If
        ' The last group's count is added here. For example, groups of 3, 1 and 2 parties give
        ' GroupTotal 6, with TOTAL rows only for the groups of 3 and 2.
        GroupTotal = GroupTotal + PrevNRecs
        PrevNRecs = 0
        ' The grand total goes at AT+1, leaving row AT blank. For example, with AT 20 and Rows 21,
        ' Rows becomes 22, G TOTAL goes to row 21, Rows becomes 23 and AT becomes 21.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.set_TextMatrix(AT + 1, 1, "G TOTAL : " & CStr(Val(GroupTotal)))
        myform.MSHFlexGrid1.Row = AT + 1
        myform.MSHFlexGrid1.col = 1
        myform.MSHFlexGrid1.CellBackColor = Drawing.Color.Yellow
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        AT = AT + 1
        ' PrevQty stays 0 when letterformat was not 0 and no progress display was started.
        pmsCloseProcess(PrevQty)
        ' The log entry holds the form caption and at most the first 200 characters of the Label3
        ' heading. It is written only when the loop ran to the end, not when the user stopped it
        ' early.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        MyConn.Close()
        Rs = Nothing : Rs1 = Nothing
        GC.Collect()

    End Sub
End Class
