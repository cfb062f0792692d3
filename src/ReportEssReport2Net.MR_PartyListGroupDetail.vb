' Builds a party listing in a flex grid on the passed form, grouped first by account group and
' then by district, with subtotal rows and a grand total. It reads tax captions from the parameter
' table and uses them as two column headers. It then walks one ordered party query, detecting
' group and district changes against the previous row's values. Counters tgrp, tdis and gtdis, the
' row cursor SrlNo and the grid's Rows count move together through the loop. The optional progress
' dialog can end the run early. Otherwise it finishes with the closing totals, a user log entry
' and closing the connection.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic

Imports Microsoft.VisualBasic.Compatibility
Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' myform is late bound, so it must expose Show, Hide, Text, Label3 and MSHFlexGrid1. constring
    ''' opens the connection and P_Tdis supplies the district filter. cdt1 and cdt2 only appear in
    ''' the progress title, letterformat picks the visible or hidden mode, and LoginOperator goes to
    ''' the user log.
    ''' </summary>
    Public Sub MR_PartyListGroupDetail(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TGroup As Object, ByVal P_Tdis As Object, ByVal r As Integer, ByVal u As Integer, ByVal LoginOperator As String, ByVal RptMenuPath As String, ByVal RptLegend As Object, ByVal letterformat As String)
        ' Any failing statement is skipped and the next one runs. A bad field read or a failed
        ' cell write therefore leaves that cell empty rather than stopping the report.
        On Error Resume Next

        Dim I As Object
        Dim objPmsErr As New clsPmsErrorLog
        Dim cn1 As New ADODB.Connection

        ' The connection stays open for both recordsets and is closed either at the end or on the
        ' early exit from the progress check.
        cn1.Open(constring)

        Dim rsParty As New ADODB.Recordset
        Dim rsGroup As New ADODB.Recordset

        Dim Y As Integer
        Dim st As Integer

        Dim s As String, cgroup As String
        Dim pgroup As String
        Dim cdist As String
        Dim pdist As String
        Dim Title As String
        Dim ProcesBarNo As Integer
        Dim TotalItems As Long
        Dim SrlNo As Integer
        Dim FieldCnt As Integer

        Dim Fld() As String
        ' Header captions are stored from index 1, so slots 1 to 27 are used and index 0 stays
        ' empty.
        ReDim Fld(32)

        Dim tgrp As Integer
        Dim tdis As Integer
        Dim gtgrp As Integer
        Dim gtdis As Integer

        Dim cmpName As String

        ' With Option Strict Off the string is compared as a number. A value of "0" shows the form
        ' and also turns on the progress dialog further down, and any other value keeps the form
        ' hidden with no progress dialog.
        If letterformat = 0 Then
            myform.Show
        Else
            myform.Hide
        End If

        myform.Label3.Font = New Font(myform.Label3.Font.name.toString, myform.Label3.Font.size, FontStyle.Bold)
        myform.text = "|| Account Group Report Listing ||"

        myform.Label3.text = "Account Group Detail [HQtr], " & cmpName & " AS ON : " & Format(Now, "dd/MM/yy")

        s = "select * from parameter"

        rsGroup = Nothing
        rsGroup = New ADODB.Recordset
        ' Only the current, first row of the parameter table is read, and only for the local and
        ' central tax caption names used as headers 13 and 14.
        rsGroup.Open(s, cn1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        Y = 1

        Fld(Y) = "PCODE"
        Y += 1 : Fld(Y) = "PARTY / HQtr"
        Y += 1 : Fld(Y) = "ADDRESS"
        Y += 1 : Fld(Y) = "CITY"
        Y += 1 : Fld(Y) = "HQtr"
        Y += 1 : Fld(Y) = "STATE"
        Y += 1 : Fld(Y) = "CONTACT PERSON"
        Y += 1 : Fld(Y) = "PHONE"
        Y += 1 : Fld(Y) = "FAX"
        Y += 1 : Fld(Y) = "EMAIL"
        Y += 1 : Fld(Y) = "TRANSPORT"
        Y += 1 : Fld(Y) = "DL NO"
        Y += 1 : Fld(Y) = rsGroup.Fields("LOCALTAXNAME").Value.ToString
        Y += 1 : Fld(Y) = rsGroup.Fields("CENTRALTAXNAME").Value.ToString

        Y += 1 : Fld(Y) = "CREDIT LIMIT"
        Y += 1 : Fld(Y) = "CREDIT DAYS"
        Y += 1 : Fld(Y) = "CREDIT DATE"
        Y += 1 : Fld(Y) = "STATUS"
        Y += 1 : Fld(Y) = "BANK"
        Y += 1 : Fld(Y) = "REF BY"
        Y += 1 : Fld(Y) = "BILLING ON"
        Y += 1 : Fld(Y) = "STATE CODE"
        Y += 1 : Fld(Y) = "STATE NAME"
        Y += 1 : Fld(Y) = "PAN CARD"
        Y += 1 : Fld(Y) = "AADHAR NO"
        Y += 1 : Fld(Y) = "PARTY TYPE"
        Y += 1 : Fld(Y) = "SERIES"
        ' Y has reached 27 here, so the grid gets 27 columns, numbered 0 to 26. Row 0 is the fixed
        ' header row.
        myform.MSHFlexGrid1.set_Cols(Y)
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.fixedRows = 1
        For I = 0 To Y - 1
            myform.MSHFlexGrid1.set_TextMatrix(0, I, Fld(I + 1))
        Next I


        ' Y is reused as a column index from 0. Alignment 1 is left-centre and 7 is right-centre,
        ' so HQtr, credit limit, credit days and state code are right aligned. Widths are in
        ' twips.
        Y = 0

        myform.MSHFlexGrid1.set_ColAlignment(Y, 1) 'party code
        myform.MSHFlexGrid1.set_ColWidth(Y, 1000)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(Y, 1) : Y = Y + 1
        myform.MSHFlexGrid1.set_ColAlignment(Y, 1) 'party
        myform.MSHFlexGrid1.set_ColAlignmentfixed(Y, 1)
        myform.MSHFlexGrid1.set_ColWidth(Y, 3000) : Y = Y + 1
        myform.MSHFlexGrid1.set_ColAlignment(Y, 1) 'address
        myform.MSHFlexGrid1.set_ColAlignmentfixed(Y, 1)
        myform.MSHFlexGrid1.set_ColWidth(Y, 3000) : Y = Y + 1
        myform.MSHFlexGrid1.set_ColAlignment(Y, 1) 'city
        myform.MSHFlexGrid1.set_ColAlignmentfixed(Y, 1)
        myform.MSHFlexGrid1.set_ColWidth(Y, 1200) : Y = Y + 1
        myform.MSHFlexGrid1.set_ColAlignment(Y, 7) 'HQtr
        myform.MSHFlexGrid1.set_ColAlignmentfixed(Y, 7)
        myform.MSHFlexGrid1.set_ColWidth(Y, 800) : Y = Y + 1
        myform.MSHFlexGrid1.set_ColAlignment(Y, 1) 'state
        myform.MSHFlexGrid1.set_ColAlignmentfixed(Y, 1)
        myform.MSHFlexGrid1.set_ColWidth(Y, 1500) : Y = Y + 1
        myform.MSHFlexGrid1.set_ColAlignment(Y, 1) 'contact person
        myform.MSHFlexGrid1.set_ColAlignmentfixed(Y, 1)
        myform.MSHFlexGrid1.set_ColWidth(Y, 1500) : Y = Y + 1
        myform.MSHFlexGrid1.set_ColAlignment(Y, 1) 'phone
        myform.MSHFlexGrid1.set_ColAlignmentfixed(Y, 1)
        myform.MSHFlexGrid1.set_ColWidth(Y, 1500) : Y = Y + 1
        myform.MSHFlexGrid1.set_ColAlignment(Y, 1) 'fax
        myform.MSHFlexGrid1.set_ColAlignmentfixed(Y, 1)
        myform.MSHFlexGrid1.set_ColWidth(Y, 1500) : Y = Y + 1
        myform.MSHFlexGrid1.set_ColAlignment(Y, 1) 'email
        myform.MSHFlexGrid1.set_ColAlignmentfixed(Y, 1)
        myform.MSHFlexGrid1.set_ColWidth(Y, 1500) : Y = Y + 1
        myform.MSHFlexGrid1.set_ColAlignment(Y, 1) 'transport
        myform.MSHFlexGrid1.set_ColAlignmentfixed(Y, 1)
        myform.MSHFlexGrid1.set_ColWidth(Y, 1500) : Y = Y + 1
        myform.MSHFlexGrid1.set_ColAlignment(Y, 1) 'DL no
        myform.MSHFlexGrid1.set_ColAlignmentfixed(Y, 1)
        myform.MSHFlexGrid1.set_ColWidth(Y, 1500) : Y = Y + 1
        myform.MSHFlexGrid1.set_ColAlignment(Y, 1) 'local tax no
        myform.MSHFlexGrid1.set_ColAlignmentfixed(Y, 1)
        myform.MSHFlexGrid1.set_ColWidth(Y, 1500) : Y = Y + 1
        myform.MSHFlexGrid1.set_ColAlignment(Y, 1) 'central tax no
        myform.MSHFlexGrid1.set_ColAlignmentfixed(Y, 1)
        myform.MSHFlexGrid1.set_ColWidth(Y, 1500) : Y = Y + 1
        myform.MSHFlexGrid1.set_ColAlignment(Y, 7) 'credit limit
        myform.MSHFlexGrid1.set_ColWidth(Y, 1500)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(Y, 7) : Y = Y + 1
        myform.MSHFlexGrid1.set_ColAlignment(Y, 7) 'credit days
        myform.MSHFlexGrid1.set_ColWidth(Y, 1500)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(Y, 7) : Y = Y + 1
        myform.MSHFlexGrid1.set_ColAlignment(Y, 1) 'credit date
        myform.MSHFlexGrid1.set_ColAlignmentfixed(Y, 1)
        myform.MSHFlexGrid1.set_ColWidth(Y, 1400) : Y = Y + 1
        myform.MSHFlexGrid1.set_ColAlignment(Y, 1) 'status
        myform.MSHFlexGrid1.set_ColAlignmentfixed(Y, 1)
        myform.MSHFlexGrid1.set_ColWidth(Y, 1400) : Y = Y + 1
        myform.MSHFlexGrid1.set_ColAlignment(Y, 1) 'bank
        myform.MSHFlexGrid1.set_ColAlignmentfixed(Y, 1)
        myform.MSHFlexGrid1.set_ColWidth(Y, 1400) : Y = Y + 1
        myform.MSHFlexGrid1.set_ColAlignment(Y, 1) 'ref by
        myform.MSHFlexGrid1.set_ColAlignmentfixed(Y, 1)
        myform.MSHFlexGrid1.set_ColWidth(Y, 1400) : Y = Y + 1
        myform.MSHFlexGrid1.set_ColAlignment(Y, 1) 'billing on
        myform.MSHFlexGrid1.set_ColAlignmentfixed(Y, 1)
        myform.MSHFlexGrid1.set_ColWidth(Y, 1400) : Y = Y + 1
        myform.MSHFlexGrid1.set_ColAlignment(Y, 7) 'state code
        myform.MSHFlexGrid1.set_ColAlignmentfixed(Y, 7)
        myform.MSHFlexGrid1.set_ColWidth(Y, 1500) : Y = Y + 1
        myform.MSHFlexGrid1.set_ColAlignment(Y, 1) 'state name
        myform.MSHFlexGrid1.set_ColAlignmentfixed(Y, 1)
        myform.MSHFlexGrid1.set_ColWidth(Y, 1500) : Y = Y + 1
        myform.MSHFlexGrid1.set_ColAlignment(Y, 1) 'PAN No
        myform.MSHFlexGrid1.set_ColAlignmentfixed(Y, 1)
        myform.MSHFlexGrid1.set_ColWidth(Y, 1500) : Y = Y + 1
        myform.MSHFlexGrid1.set_ColAlignment(Y, 1) 'Aadhaar No
        myform.MSHFlexGrid1.set_ColAlignmentfixed(Y, 1)
        myform.MSHFlexGrid1.set_ColWidth(Y, 1500) : Y = Y + 1
        myform.MSHFlexGrid1.set_ColAlignment(Y, 1) 'party type
        myform.MSHFlexGrid1.set_ColAlignmentfixed(Y, 1)
        myform.MSHFlexGrid1.set_ColWidth(Y, 1500) : Y = Y + 1
        myform.MSHFlexGrid1.set_ColAlignment(Y, 1) 'series
        myform.MSHFlexGrid1.set_ColAlignmentfixed(Y, 1)
        myform.MSHFlexGrid1.set_ColWidth(Y, 1400)

        ' SrlNo is the grid row that the next line of output will be written to.
        SrlNo = 1

        cdist = ""
        pdist = ""
        tdis = 0

        ' P_Tdis is pasted into the IN list as it is, so it must be a comma-separated list of
        ' district numbers. Only account types 1 and 3 are included. The ORDER BY on group,
        ' district and party name is what lets the loop find group and district changes by
        ' comparing each row with the previous one. Each matching partydetail row produces its own
        ' line.
        s = "select party.* as pq,district.districtname as districtname,groupaccount.groupname as groupname,statemaster.statename,billseries.seriesname from ((((party left join district on district.districtno = party.partydistrict) left join groupaccount on groupaccount.groupaccno = party.accounttype)left join statemaster on party.statecode=statemaster.statecode)Left join partydetail on party.pcode=partydetail.pcode)left join billseries on partydetail.billseries=billseries.SerialNo  where district.districtno in (" & P_Tdis & ") And  accounttype in (1,3) order by groupname, district.districtname,pname"

        rsParty = Nothing
        rsParty = New ADODB.Recordset
        rsParty.Open(s, cn1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ' Rows becomes 4 while SrlNo becomes 2, which leaves row 1 blank. From here every written
        ' line adds one row and one to SrlNo, so Rows stays at SrlNo + 2.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        SrlNo = SrlNo + 1 '(+1) is required for blank row after header in excel.

        ' With a static cursor RecordCount holds the full count, but in the visible mode this
        ' value is replaced by the current position on each record.
        TotalItems = rsParty.RecordCount

        Title = ""
        FieldCnt = 0

        Do While rsParty.EOF = False

            ' A null group name cannot be converted to String. The error is skipped, so cgroup
            ' keeps the previous group and that row is treated as part of it. On the first row
            ' pgroup is Nothing, so any non-empty group name counts as a change.
            cgroup = rsParty.Fields("groupname").Value
            If cgroup <> pgroup Then

                ' A subtotal is written only when the finished group has more than one party, so a
                ' one-party group gets no TOTAL line. The first group has a count of 0, so nothing
                ' is written before its heading. The last district of the finished group gets its
                ' subtotal first, so it stays in its own group.
                If tdis > 1 Then
                    myform.MSHFlexGrid1.set_TextMatrix(SrlNo, 1, "TOTAL : " & Val(tdis))
                    myform.MSHFlexGrid1.Row = SrlNo
                    myform.MSHFlexGrid1.col = 1
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    SrlNo = SrlNo + 1
                End If
                gtdis = gtdis + tdis
                tdis = 0
                pdist = ""

                ' tgrp counts every party line written since the last group heading, across all of
                ' its districts.
                If tgrp > 1 Then
                    myform.MSHFlexGrid1.set_TextMatrix(SrlNo, 1, "TOTAL : " & Val(tgrp))
                    myform.MSHFlexGrid1.Row = SrlNo
                    myform.MSHFlexGrid1.col = 1
                    myform.MSHFlexGrid1.CellFontBold = True

                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    SrlNo = SrlNo + 1
                End If

                gtgrp = gtgrp + tgrp
                tgrp = 0

                ' Group headings go in column 1 with a yellow background, and subtotal lines use
                ' bold text in the same column.
                myform.MSHFlexGrid1.set_TextMatrix(SrlNo, 1, rsParty.Fields("groupname").Value)
                myform.MSHFlexGrid1.Row = SrlNo
                myform.MSHFlexGrid1.col = 1
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow

                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                SrlNo = SrlNo + 1
            End If

            pgroup = rsParty.Fields("groupname").Value

            ' pdist is cleared when the group changes, so a district that runs on across a group
            ' boundary gets a new heading and a fresh count.
            cdist = rsParty.Fields("districtname").Value
            ' Both names are trimmed before comparing, so names that differ only by leading or
            ' trailing spaces count as the same district. Because pdist was cleared on a group
            ' change, this branch always runs right after a new group heading, when tdis is
            ' already 0.
            If LTrim(RTrim(cdist)) <> LTrim(RTrim(pdist)) Then
                If tdis > 1 Then
                    myform.MSHFlexGrid1.set_TextMatrix(SrlNo, 1, "TOTAL : " & Val(tdis))
                    myform.MSHFlexGrid1.Row = SrlNo
                    myform.MSHFlexGrid1.col = 1
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    SrlNo = SrlNo + 1
                End If
                gtdis = gtdis + tdis
                tdis = 0
                myform.MSHFlexGrid1.set_TextMatrix(SrlNo, 1, rsParty.Fields("districtname").Value)
                myform.MSHFlexGrid1.Row = SrlNo
                myform.MSHFlexGrid1.col = 1
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                SrlNo = SrlNo + 1
            End If

            pdist = rsParty.Fields("districtname").Value

            ' AbsolutePosition is 1 on the first record, which opens the progress dialog and
            ' stores its handle in st. Every later record polls that dialog instead.
            If letterformat = 0 Then
                ProcesBarNo = rsParty.AbsolutePosition
                TotalItems = ProcesBarNo
                Title = "Account Group Detail From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

                If Val(TotalItems) = 1 Then
                    st = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", Title)
                Else
                    ' When the status call returns True, the dialog and connection are closed and
                    ' the routine ends. The grid keeps the lines written so far, with no closing
                    ' totals and no user log entry.
                    If SK_ModGlobal.pmsProcessStatus(st, "") = True Then SK_ModGlobal.pmsCloseProcess(st) : cn1.Close() : Exit Sub
                End If

                s = "Gathering Information....."
            End If

            ' Party lines fill columns 0 to 26 in the same order as the header captions.
            myform.MSHFlexGrid1.set_TextMatrix(SrlNo, 0, rsParty.Fields("pcode").Value)
            myform.MSHFlexGrid1.set_TextMatrix(SrlNo, 1, rsParty.Fields("pname").Value)

            ' DBNull.ToString gives an empty string, so missing parts drop out. Each non-empty
            ' first or second part gets a comma after it. Example: "12 Main", "" and "Town" give
            ' "12 Main,Town", while "12 Main", "Road" and "" give "12 Main,Road,". The phone
            ' numbers below are joined the same way.
            myform.MSHFlexGrid1.set_TextMatrix(SrlNo, 2, IIf(IsDBNull(rsParty.Fields("address1").Value.ToString) Or rsParty.Fields("address1").Value.ToString = "", "", rsParty.Fields("address1").Value.ToString & ",") & IIf(IsDBNull(rsParty.Fields("address2").Value.ToString) Or rsParty.Fields("address2").Value.ToString = "", "", rsParty.Fields("address2").Value.ToString & ",") & IIf(IsDBNull(rsParty.Fields("address3").Value.ToString) Or rsParty.Fields("address3").Value.ToString = "", "", rsParty.Fields("address3").Value.ToString))
            myform.MSHFlexGrid1.set_TextMatrix(SrlNo, 3, rsParty.Fields("city").Value.ToString)
            ' The HQtr column shows the district number stored on the party, not the district
            ' name.
            myform.MSHFlexGrid1.set_TextMatrix(SrlNo, 4, rsParty.Fields("partydistrict").Value)
            ' These fields are passed without ToString. A null value can make the cell write fail,
            ' and the skipped error leaves that cell empty.
            myform.MSHFlexGrid1.set_TextMatrix(SrlNo, 5, rsParty.Fields("state").Value)
            myform.MSHFlexGrid1.set_TextMatrix(SrlNo, 6, rsParty.Fields("contactperson").Value)
            myform.MSHFlexGrid1.set_TextMatrix(SrlNo, 7, IIf(IsDBNull(rsParty.Fields("phone1").Value.ToString) Or rsParty.Fields("phone1").Value.ToString = "", "", rsParty.Fields("phone1").Value.ToString & ",") & IIf(IsDBNull(rsParty.Fields("phone2").Value.ToString) Or rsParty.Fields("phone2").Value.ToString = "", "", rsParty.Fields("phone2").Value.ToString & ",") & IIf(IsDBNull(rsParty.Fields("phone3").Value.ToString) Or rsParty.Fields("phone3").Value.ToString = "", "", rsParty.Fields("phone3").Value.ToString))
            myform.MSHFlexGrid1.set_TextMatrix(SrlNo, 8, rsParty.Fields("faxno").Value)
            myform.MSHFlexGrid1.set_TextMatrix(SrlNo, 9, rsParty.Fields("email").Value)
            myform.MSHFlexGrid1.set_TextMatrix(SrlNo, 10, rsParty.Fields("transport").Value)
            myform.MSHFlexGrid1.set_TextMatrix(SrlNo, 11, rsParty.Fields("dlno").Value)
            myform.MSHFlexGrid1.set_TextMatrix(SrlNo, 12, rsParty.Fields("bstno").Value)
            myform.MSHFlexGrid1.set_TextMatrix(SrlNo, 13, rsParty.Fields("cstno").Value)
            ' This format always gives two decimals and at least one integer digit. For example,
            ' 1500 becomes "1500.00" and 0.5 becomes "0.50".
            myform.MSHFlexGrid1.set_TextMatrix(SrlNo, 14, Format(rsParty.Fields("creditlimit").Value, "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(SrlNo, 15, rsParty.Fields("creditdays").Value)
            myform.MSHFlexGrid1.set_TextMatrix(SrlNo, 16, Format(rsParty.Fields("cdate").Value, "dd/MM/yy"))
            myform.MSHFlexGrid1.set_TextMatrix(SrlNo, 17, rsParty.Fields("status").Value)
            myform.MSHFlexGrid1.set_TextMatrix(SrlNo, 18, rsParty.Fields("bname").Value)
            myform.MSHFlexGrid1.set_TextMatrix(SrlNo, 19, rsParty.Fields("prefby").Value)
            myform.MSHFlexGrid1.set_TextMatrix(SrlNo, 20, rsParty.Fields("billingon").Value)
            myform.MSHFlexGrid1.set_TextMatrix(SrlNo, 21, rsParty.Fields("statecode").Value)
            myform.MSHFlexGrid1.set_TextMatrix(SrlNo, 22, rsParty.Fields("statename").Value)
            myform.MSHFlexGrid1.set_TextMatrix(SrlNo, 23, rsParty.Fields("pancardno").Value.ToString)
            myform.MSHFlexGrid1.set_TextMatrix(SrlNo, 24, rsParty.Fields("Aadhaarno").Value.ToString)
            ' Codes 0 to 4 map to the five labels. Any other value leaves column 25 empty.
            If Val(rsParty.Fields("partytype").Value) = 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(SrlNo, 25, "Regular")
            Else
                If Val(rsParty.Fields("partytype").Value) = 1 Then
                    myform.MSHFlexGrid1.set_TextMatrix(SrlNo, 25, "Composition")
                Else
                    If Val(rsParty.Fields("partytype").Value) = 2 Then
                        myform.MSHFlexGrid1.set_TextMatrix(SrlNo, 25, "Un Registered")
                    Else
                        If Val(rsParty.Fields("partytype").Value) = 3 Then
                            myform.MSHFlexGrid1.set_TextMatrix(SrlNo, 25, "End Type")
                        Else
                            If Val(rsParty.Fields("partytype").Value) = 4 Then
                                myform.MSHFlexGrid1.set_TextMatrix(SrlNo, 25, "UIN")
                            End If
                        End If

                    End If

                End If

            End If
            ' A party with no partydetail row, or whose series number does not match a billseries
            ' row, gets an empty series cell.
            myform.MSHFlexGrid1.set_TextMatrix(SrlNo, 26, rsParty.Fields("seriesname").Value.ToString)
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            SrlNo = SrlNo + 1
            rsParty.MoveNext()

            ' Both counters go up only after the party line is written. A group or district that
            ' changes on the next record therefore sees the full count of lines already shown.
            tgrp = tgrp + 1
            tdis = tdis + 1
        Loop

        ' State 1 means the recordset is open, so only an open recordset is closed.
        If Not IsNothing(rsParty) Then
            If rsParty.State = 1 Then rsParty.Close()
            rsParty = Nothing
        End If
        ' After the loop, the last district's subtotal is written before the last group's
        ' subtotal. The same more-than-one rule applies to both.
        ' The last district run is added here, because no district change follows it inside the
        ' loop.
        gtdis = gtdis + tdis

        If tdis > 1 Then


            myform.MSHFlexGrid1.set_TextMatrix(SrlNo, 1, "TOTAL : " & Val(tdis))
            myform.MSHFlexGrid1.Row = SrlNo
            myform.MSHFlexGrid1.col = 1
            myform.MSHFlexGrid1.CellFontBold = True

            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            SrlNo = SrlNo + 1
        End If
        If tgrp > 1 Then


            myform.MSHFlexGrid1.set_TextMatrix(SrlNo, 1, "TOTAL : " & Val(tgrp))
            myform.MSHFlexGrid1.Row = SrlNo
            myform.MSHFlexGrid1.col = 1
            myform.MSHFlexGrid1.CellFontBold = True

            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            SrlNo = SrlNo + 1
        End If

        gtgrp = gtgrp + tgrp
        tgrp = 0

        ' The extra row leaves row SrlNo blank, and the grand total lands on SrlNo + 1. Example:
        ' group A has district X with 2 parties and Y with 1, and group B has district Z with 3.
        ' That writes A, X, two parties, "TOTAL : 2", Y, one party, "TOTAL : 3" for A, then B, Z,
        ' three parties, "TOTAL : 3" for Z and "TOTAL : 3" for B. The grand total shown is "G
        ' TOTAL : 6".
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.set_TextMatrix(SrlNo + 1, 1, "G TOTAL : " & Val(gtdis))
        myform.MSHFlexGrid1.Row = SrlNo + 1
        myform.MSHFlexGrid1.col = 1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        If Not IsNothing(rsGroup) Then
            If rsGroup.State = 1 Then rsGroup.Close()
            rsGroup = Nothing
        End If

        ' This is called in both modes. In the hidden mode st was never set and is still 0.
        SK_ModGlobal.pmsCloseProcess(st)

        ' The log gets the form caption and at most the first 200 characters of the title line.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        cn1.Close()
        rsParty = Nothing
        rsGroup = Nothing
        GC.Collect()

    End Sub

End Class
