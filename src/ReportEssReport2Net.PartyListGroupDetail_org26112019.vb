' Fills the MSHFlexGrid on the form passed as myform with one row per party whose account type is
' in P_TGroup, grouped under yellow account-group headings and followed by per-group and grand
' totals. The parameter table supplies two column headings, the widths and alignments of all 27
' columns are set next, and then one joined query is walked record by record. Four locals carry
' state through that walk: l is the next grid row to write, rec counts parties in the current
' group, tqty accumulates finished groups and myData1 holds the previous group name. When
' letterformat is 0, a progress window is opened on the first record and polled on every later
' one; the form is then shown, otherwise hidden.
Imports ADODB
Partial Public Class ReportEssReport2Net
    Sub PartyListGroupDetail_org26112019(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, _
    ByVal P_TGroup As Object, ByVal LoginOperator As String, ByVal RptMenuPath As String, ByVal RptLegend As Object, ByVal letterformat As String)
        ' Any failing statement is skipped and the next one runs, so a missing column or a failed
        ' conversion leaves that grid cell unchanged instead of stopping the report.
        On Error Resume Next

        Dim I As Object

        Dim cn As New ADODB.Connection

        cn.Open(constring)

        Dim city, myData, topHeading, fromPage, ReportHeading, myData1 As String
        Dim mycount, totpages As Long
        Dim tqty, pageno, rec, showprocessid, l As Integer
        Dim rs As New Recordset
        Dim rs1 As New Recordset

        ' Only slots 1 to 27 are filled; slot 0 stays unused because the heading loop reads
        ' Header(I + 1).
        Dim Header(32) As String

        myData = "select * from parameter"

        rs = Nothing
        rs = New ADODB.Recordset
        ' Only the first row of parameter is read here, to name the two tax-number columns below.
        rs.Open(myData, cn, CursorTypeEnum.adOpenStatic)


        l = 1

        Header(l) = "PCODE"
        l = l + 1
        Header(l) = "A/c GROUP NAME"
        l = l + 1
        Header(l) = "ADDRESS"
        l = l + 1
        Header(l) = "CITY"
        l = l + 1
        Header(l) = "HQtr"
        l = l + 1
        Header(l) = "STATE"
        l = l + 1
        Header(l) = "CONTACT PERSON"
        l = l + 1
        Header(l) = "PHONE"
        l = l + 1
        Header(l) = "FAX"
        l = l + 1
        Header(l) = "EMAIL"
        l = l + 1
        Header(l) = "TRANSPORT"
        l = l + 1
        Header(l) = "DL NO"

        l = l + 1

        ' Columns 12 and 13 hold bstno and cstno, so their headings are taken from the configured
        ' LOCALTAXNAME and CENTRALTAXNAME rather than fixed text.
        Header(l) = rs(CStr("LOCALTAXNAME")).Value.ToString
        l = l + 1
        Header(l) = rs(CStr("CENTRALTAXNAME")).Value.ToString

        l = l + 1
        Header(l) = "CREDIT LIMIT"
        l = l + 1
        Header(l) = "CREDIT DAYS"
        l = l + 1
        Header(l) = "CREDIT DATE"
        l = l + 1
        Header(l) = "STATUS"
        l = l + 1
        Header(l) = "BANK"
        l = l + 1
        Header(l) = "REF BY"

        l = l + 1
        Header(l) = "BILLING ON"

        l = l + 1
        Header(l) = "STATE CODE"
        l = l + 1
        Header(l) = "STATE NAME"

        l = l + 1
        Header(l) = "PAN CARD"
        l = l + 1
        Header(l) = "AADHAR NO"
        l = l + 1
        Header(l) = "PARTY TYPE"
        l = l + 1
        Header(l) = "SERIES"


        ' l is 27 at this point, one per heading, so the grid gets columns 0 to 26, which is
        ' exactly the range the data loop writes.
        myform.MSHFlexGrid1.set_Cols(l)
        ' Row 0 is the fixed heading row; rows 1 and 2 start empty and more are appended as data
        ' arrives.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.fixedRows = 1
        ' Keeps Label3's font name and size and changes only the style to bold.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, CType(CType(myform.Label3.Font.size, Single), Single), FontStyle.Bold)

        myform.text = "|| Account Group Detail Report Listing ||"
        ' The caption carries today's date; cdt1 and cdt2 appear only in the progress window
        ' heading.
        myform.Label3.Text = "Account Group Detail" & fromPage & " AS ON : " & Format(Now, "dd/MM/yy")

        For I = 0 To l - 1
            myform.MSHFlexGrid1.set_TextMatrix(0, I, Header(I + 1))
        Next

        ' In MSHFlexGrid, alignment 1 is left-centre and 7 is right-centre; 7 is used for columns
        ' 4, 14, 15 and 21, the rest are left-aligned.
        l = 0
        myform.MSHFlexGrid1.set_ColAlignment(l, 1)
        myform.MSHFlexGrid1.set_ColWidth(l, 1000)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(l, 1)

        l = l + 1
        myform.MSHFlexGrid1.set_ColAlignment(l, 1)
        myform.MSHFlexGrid1.set_ColWidth(l, 3000)

        l = l + 1
        myform.MSHFlexGrid1.set_ColAlignment(l, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(l, 1)
        myform.MSHFlexGrid1.set_ColWidth(l, 3000)

        l = l + 1
        myform.MSHFlexGrid1.set_ColAlignment(l, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(l, 1)
        myform.MSHFlexGrid1.set_ColWidth(l, 1500)

        l = l + 1
        myform.MSHFlexGrid1.set_ColAlignment(l, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(l, 7)
        myform.MSHFlexGrid1.set_ColWidth(l, 800)

        l = l + 1
        myform.MSHFlexGrid1.set_ColAlignment(l, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(l, 1)
        myform.MSHFlexGrid1.set_ColWidth(l, 1500)

        l = l + 1
        myform.MSHFlexGrid1.set_ColAlignment(l, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(l, 1)
        myform.MSHFlexGrid1.set_ColWidth(l, 1800)

        l = l + 1
        myform.MSHFlexGrid1.set_ColAlignment(l, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(l, 1)
        myform.MSHFlexGrid1.set_ColWidth(l, 1500)

        l = l + 1
        myform.MSHFlexGrid1.set_ColAlignment(l, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(l, 1)
        myform.MSHFlexGrid1.set_ColWidth(l, 1500)

        l = l + 1
        myform.MSHFlexGrid1.set_ColAlignment(l, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(l, 1)
        myform.MSHFlexGrid1.set_ColWidth(l, 1500)

        l = l + 1
        myform.MSHFlexGrid1.set_ColAlignment(l, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(l, 1)
        myform.MSHFlexGrid1.set_ColWidth(l, 1500)

        l = l + 1
        myform.MSHFlexGrid1.set_ColAlignment(l, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(l, 1)
        myform.MSHFlexGrid1.set_ColWidth(l, 1500)

        l = l + 1
        myform.MSHFlexGrid1.set_ColAlignment(l, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(l, 1)
        myform.MSHFlexGrid1.set_ColWidth(l, 2000)

        l = l + 1
        myform.MSHFlexGrid1.set_ColAlignment(l, 1)
        myform.MSHFlexGrid1.set_ColWidth(l, 2000)

        l = l + 1
        myform.MSHFlexGrid1.set_ColAlignment(l, 7)
        myform.MSHFlexGrid1.set_ColWidth(l, 1500)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(l, 7)

        l = l + 1
        myform.MSHFlexGrid1.set_ColAlignment(l, 7)
        myform.MSHFlexGrid1.set_ColWidth(l, 1500)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(l, 7)

        l = l + 1
        myform.MSHFlexGrid1.set_ColAlignment(l, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(l, 1)
        myform.MSHFlexGrid1.set_ColWidth(l, 1400)

        l = l + 1
        myform.MSHFlexGrid1.set_ColAlignment(l, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(l, 1)
        myform.MSHFlexGrid1.set_ColWidth(l, 1400)

        l = l + 1
        myform.MSHFlexGrid1.set_ColAlignment(l, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(l, 1)
        myform.MSHFlexGrid1.set_ColWidth(l, 1400)

        l = l + 1
        myform.MSHFlexGrid1.set_ColAlignment(l, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(l, 1)
        myform.MSHFlexGrid1.set_ColWidth(l, 1400)

        l = l + 1
        myform.MSHFlexGrid1.set_ColAlignment(l, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(l, 1)
        myform.MSHFlexGrid1.set_ColWidth(l, 1400)

        l = l + 1
        myform.MSHFlexGrid1.set_ColAlignment(l, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(l, 7)
        myform.MSHFlexGrid1.set_ColWidth(l, 1500)

        l = l + 1
        myform.MSHFlexGrid1.set_ColAlignment(l, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(l, 1)
        myform.MSHFlexGrid1.set_ColWidth(l, 1500)

        l = l + 1
        myform.MSHFlexGrid1.set_ColAlignment(l, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(l, 1)
        myform.MSHFlexGrid1.set_ColWidth(l, 1500)

        l = l + 1
        myform.MSHFlexGrid1.set_ColAlignment(l, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(l, 1)
        myform.MSHFlexGrid1.set_ColWidth(l, 1500)

        l = l + 1
        myform.MSHFlexGrid1.set_ColAlignment(l, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(l, 1)
        myform.MSHFlexGrid1.set_ColWidth(l, 1500)

        l = l + 1
        myform.MSHFlexGrid1.set_ColAlignment(l, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(l, 1)
        myform.MSHFlexGrid1.set_ColWidth(l, 1400)

        ' With l = 1 here and the increment below, the first group heading lands on row 2, so row
        ' 1 stays blank under the headings.
        l = 1
        ' The order by groupname, pname makes each group's parties contiguous, which the
        ' group-break test in the loop depends on. P_TGroup is placed as text inside the IN list,
        ' so it must already be a comma-separated list of account-type values.
        myData = "select party.* as pq,district.districtname as districtname,groupaccount.groupname as groupname,statemaster.statename,billseries.SeriesName from ((((party left join district on district.districtno = party.partydistrict) left join groupaccount on groupaccount.groupaccno = party.accounttype) left join statemaster on party.statecode=statemaster.statecode)Left join partydetail on party.pcode=partydetail.pcode)left join billseries on partydetail.billseries=billseries.SerialNo  where   accounttype in (" & P_TGroup & ") order by groupname,pname"

        rs1 = Nothing
        rs1 = New ADODB.Recordset
        ' A static cursor supplies the AbsolutePosition read in the loop.
        rs1.Open(myData, cn, CursorTypeEnum.adOpenStatic)

        ' Rows is kept one ahead of l so that the row l always exists before it is written; at
        ' this point Rows is 4 and l becomes 2.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        l = l + 1
        mycount = rs1.RecordCount
        While Not rs1.EOF
            city = rs1("groupname").Value

            ' myData1 starts out empty, so the first record with a non-empty group name opens a
            ' heading; after that a heading appears each time the group name changes.
            If city <> myData1 Then
                ' A group with a single party gets no TOTAL row, but its party is still counted
                ' into tqty on the next line.
                If rec > 1 Then
                    myform.MSHFlexGrid1.set_TextMatrix(l, 1, "TOTAL : " & CStr(Val(rec)))
                    ' Setting Row and col selects the cell so that CellFontBold applies to the
                    ' TOTAL label only.
                    myform.MSHFlexGrid1.Row = l
                    myform.MSHFlexGrid1.col = 1


                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                    l = l + 1
                End If

                ' Folds the finished group's count into the grand total before rec restarts at 0;
                ' for a first heading rec is still 0, so nothing is added.
                tqty = tqty + rec
                rec = 0
                myform.MSHFlexGrid1.set_TextMatrix(l, 1, rs1("groupname").Value)


                ' Selects the heading cell so that the yellow background lands on the group name
                ' in column 1.
                myform.MSHFlexGrid1.Row = l
                myform.MSHFlexGrid1.col = 1
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow

                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                l = l + 1


            End If
            myData1 = rs1("groupname").Value


            If letterformat = 0 Then
                ' AbsolutePosition counts from 1, so the first record opens the progress window
                ' and every later record checks it for cancellation.
                pageno = rs1.AbsolutePosition
                totpages = pageno
                topHeading = "Account Group Detail From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                If (Val(totpages) = 1) Then
                    showprocessid = pmsSetProcess("Please Wait !!! Preparing Report.....", topHeading)
                Else
                    ' A True result ends the sub at once. The final TOTAL, GRAND TOTAL and user-log
                    ' entry below are then never reached.
                    If pmsProcessStatus(showprocessid, "") Then
                        Call pmsCloseProcess(showprocessid)
                        If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
                        If rs1.State = 1 Then rs1.Close()
                        cn.Close()
                        Exit Sub
                    End If
                End If

                ReportHeading = "Gathering Information....."
            End If

            myform.MSHFlexGrid1.set_TextMatrix(l, 0, rs1("pcode").Value)
            myform.MSHFlexGrid1.set_TextMatrix(l, 1, rs1("pname").Value)
            myform.MSHFlexGrid1.set_TextMatrix(l, 2, IIf((IsDBNull(rs1("address1").Value.ToString) Or rs1("address1").Value.ToString = ""), "", rs1("address1").Value.ToString & ",") & IIf((IsDBNull(rs1("address2").Value.ToString) Or rs1("address2").Value.ToString = ""), "", rs1("address2").Value.ToString & ",") & IIf((IsDBNull(rs1("address3").Value.ToString) Or rs1("address3").Value.ToString = ""), "", rs1("address3").Value.ToString))
            myform.MSHFlexGrid1.set_TextMatrix(l, 3, rs1("city").Value)
            myform.MSHFlexGrid1.set_TextMatrix(l, 4, rs1("districtname").Value)
            myform.MSHFlexGrid1.set_TextMatrix(l, 5, rs1("state").Value)
            myform.MSHFlexGrid1.set_TextMatrix(l, 6, rs1("contactperson").Value)
            myform.MSHFlexGrid1.set_TextMatrix(l, 7, IIf((IsDBNull(rs1("phone1").Value.ToString) Or rs1("phone1").Value.ToString = ""), "", rs1("phone1").Value.ToString & ",") & IIf((IsDBNull(rs1("phone2").Value.ToString) Or rs1("phone2").Value.ToString = ""), "", rs1("phone2").Value.ToString & ",") & IIf((IsDBNull(rs1("phone3").Value.ToString) Or rs1("phone3").Value.ToString = ""), "", rs1("phone3").Value.ToString))
            myform.MSHFlexGrid1.set_TextMatrix(l, 8, rs1("faxno").Value)
            myform.MSHFlexGrid1.set_TextMatrix(l, 9, rs1("email").Value)
            myform.MSHFlexGrid1.set_TextMatrix(l, 10, rs1("transport").Value)
            myform.MSHFlexGrid1.set_TextMatrix(l, 11, rs1("dlno").Value)
            myform.MSHFlexGrid1.set_TextMatrix(l, 12, rs1("bstno").Value)
            myform.MSHFlexGrid1.set_TextMatrix(l, 13, rs1("cstno").Value)


            ' Gives two decimals with no grouping, e.g. 1500 shows as 1500.00 and 0 as 0.00.
            myform.MSHFlexGrid1.set_TextMatrix(l, 14, Format(rs1("creditlimit").Value, "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(l, 15, rs1("creditdays").Value)
            myform.MSHFlexGrid1.set_TextMatrix(l, 16, Format(rs1("cdate").Value, "dd/MM/yy"))
            myform.MSHFlexGrid1.set_TextMatrix(l, 17, rs1("status").Value)
            myform.MSHFlexGrid1.set_TextMatrix(l, 18, rs1("bname").Value)
            myform.MSHFlexGrid1.set_TextMatrix(l, 19, rs1("prefby").Value)

            myform.MSHFlexGrid1.set_TextMatrix(l, 20, rs1("billingon").Value)


            myform.MSHFlexGrid1.set_TextMatrix(l, 21, rs1("statecode").Value)
            myform.MSHFlexGrid1.set_TextMatrix(l, 22, rs1("statename").Value)
            myform.MSHFlexGrid1.set_TextMatrix(l, 23, rs1("pancardno").Value)
            myform.MSHFlexGrid1.set_TextMatrix(l, 24, rs1("Aadhaarno").Value)
            ' Codes 0 to 4 map to the five party-type labels; any other value leaves column 25
            ' blank.
            If Val(rs1("partytype").Value) = 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(l, 25, "Regular")
            ElseIf Val(rs1("partytype").Value) = 1 Then
                myform.MSHFlexGrid1.set_TextMatrix(l, 25, "Composition")
            ElseIf Val(rs1("partytype").Value) = 2 Then
                myform.MSHFlexGrid1.set_TextMatrix(l, 25, "Un Registered")
            ElseIf Val(rs1("partytype").Value) = 3 Then
                myform.MSHFlexGrid1.set_TextMatrix(l, 25, "End Type")
            ElseIf Val(rs1("partytype").Value) = 4 Then
                myform.MSHFlexGrid1.set_TextMatrix(l, 25, "UIN")
            End If
            myform.MSHFlexGrid1.set_TextMatrix(l, 26, rs1("seriesname").Value)
            ' Appends the next empty row and advances l, so every party takes exactly one row and
            ' Rows stays one ahead of l.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            l = l + 1
            rs1.MoveNext()
            ' rec is counted after the row is written, so at a group change it holds the number of
            ' parties already listed in the previous group.
            rec = rec + 1


        End While

        If Not IsNothing(rs1) Then
            If rs1.State = ADODB.ObjectStateEnum.adStateOpen Then rs1.Close()
            rs1 = Nothing
        End If
        ' Closes the last group the same way the loop closes earlier groups, since no further
        ' group change triggers it.
        If rec > 1 Then
            myform.MSHFlexGrid1.set_TextMatrix(l, 1, "TOTAL : " & CStr(Val(rec)))
            myform.MSHFlexGrid1.Row = l
            myform.MSHFlexGrid1.col = 1


            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            l = l + 1
        End If


        ' Adds the last group's count; e.g. groups of 3 and 1 parties give a GRAND TOTAL of 4 even
        ' though only the first group shows a TOTAL row.
        tqty = tqty + rec
        rec = 0
        ' After this extra row the GRAND TOTAL goes on row l + 1, which leaves row l blank above
        ' it.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.set_TextMatrix(l + 1, 1, "GRAND TOTAL : " & CStr(Val(tqty)))

        myform.MSHFlexGrid1.Row = l + 1
        myform.MSHFlexGrid1.col = 1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' Closes the progress window that was opened on the first record; the title and the first
        ' 200 characters of the caption are then written to the user log.
        Call pmsCloseProcess(showprocessid)
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' Closes the connection only after every recordset read is finished, because rs1 was
        ' closed right after the loop.
        cn.Close()

        rs = Nothing
        rs1 = Nothing

        GC.Collect()

    End Sub
End Class
