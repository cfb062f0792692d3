' Fills the grid of a form passed in with parties whose birth date, important date, or either one
' falls on the chosen days and months, and then captions and shows that form. The day, month and
' group lists are checked first and then placed into the IN clauses of a query. The query is
' wrapped in an outer SELECT that sorts on day/month text. One static ADO recordset is read in
' order, appending a grid row per party. With grouping on, a header row goes before each group and
' a count row after it. A progress window runs during the loop, and a user-log entry is written
' once the form is shown.
Imports System.Drawing.Printing
Imports VB = Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Partial Public Class ReportEssReport2Net
    Public Sub As_PartyBirthDateAndImportantDateReport_040611(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal xDate As Date, ByVal Monthlist As String, ByVal ToDate As Date, ByVal groupBy As Boolean, ByVal groupName As String, ByVal rptType As Integer, ByVal ReportFor As String, ByVal dayy As String, ByVal loginoperator As String)
        ' Any runtime error from here on is skipped and execution continues with the next
        ' statement, so a failing step leaves the grid partly built rather than stopping the
        ' method.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim asConnection As New ADODB.Connection
        asConnection.Open(constring)

        Dim asCount As Integer
        Dim ascount1 As Integer
        Dim asGroupName As String
        Dim asSqlstr As String
        Dim asCode As String
        Dim asGrpCount As Double
        Dim nveBalAmt As Double

        Dim asRecordset As New ADODB.Recordset
        Dim ReportTitle As String
        Dim ReportName As String
        Dim ReportFilters As String
        Dim processKey As Integer
        Dim asSqlstring As String
        Dim asIndex As Long
        Dim asGroup As String

        Dim mfg1 As Object
        mfg1 = myform.MSHFlexGrid1
        ' Rows starts at the header row plus one spare row, or two spare rows when grouping. Every
        ' party, group header and total row is appended below these.
        If groupBy = True Then
            mfg1.Rows = 3
        Else
            mfg1.Rows = 2

        End If
        mfg1.Cols = 14

        mfg1.TextMatrix(0, 0) = "BIRTH DATE"
        ' For MSHFlexGrid, alignment 1 is left-centre and 7 is right-centre, which is why only AGE
        ' is right-aligned.
        mfg1.ColAlignment(0) = 1
        mfg1.ColAlignmentfixed(0) = 1
        mfg1.ColWidth(0) = 1300
        mfg1.TextMatrix(0, 1) = "IMP DATE"
        mfg1.ColAlignment(1) = 1
        mfg1.ColAlignmentfixed(1) = 1
        mfg1.ColWidth(1) = 1300

        mfg1.TextMatrix(0, 2) = "AGE"
        mfg1.ColAlignment(2) = 7
        mfg1.ColAlignmentfixed(2) = 7
        mfg1.ColWidth(2) = 700
        mfg1.TextMatrix(0, 3) = "NAME"
        mfg1.ColAlignment(3) = 1
        mfg1.ColAlignmentfixed(3) = 1
        mfg1.ColWidth(3) = 3000

        mfg1.TextMatrix(0, 4) = "ADDRESS"
        mfg1.ColAlignment(4) = 1
        mfg1.ColAlignmentfixed(4) = 1
        mfg1.ColWidth(4) = 2000

        mfg1.TextMatrix(0, 5) = "PHONE"
        mfg1.ColAlignment(5) = 1
        mfg1.ColAlignmentfixed(5) = 1
        mfg1.ColWidth(5) = 1500

        mfg1.TextMatrix(0, 6) = "CONTACT PERSON"
        mfg1.ColAlignment(6) = 1
        mfg1.ColAlignmentfixed(6) = 1
        mfg1.ColWidth(6) = 2000

        mfg1.TextMatrix(0, 7) = "PINCODE"
        mfg1.ColAlignment(7) = 1
        mfg1.ColAlignmentfixed(7) = 1
        mfg1.ColWidth(7) = 1300

        mfg1.TextMatrix(0, 8) = "CITY"
        mfg1.ColAlignment(8) = 1
        mfg1.ColAlignmentfixed(8) = 1
        mfg1.ColWidth(8) = 1300

        mfg1.TextMatrix(0, 9) = "STATE"
        mfg1.ColAlignment(9) = 1
        mfg1.ColAlignmentfixed(9) = 1
        mfg1.ColWidth(9) = 1300

        mfg1.TextMatrix(0, 10) = "EMAIL"
        mfg1.ColAlignment(10) = 1
        mfg1.ColAlignmentfixed(10) = 1
        mfg1.ColWidth(10) = 2000

        mfg1.TextMatrix(0, 11) = "STATUS"
        mfg1.ColAlignment(11) = 1
        mfg1.ColAlignmentfixed(11) = 1
        mfg1.ColWidth(11) = 1600

        ' Columns 12 and 13 repeat the dates in full dd/MM/yy form, while columns 0 and 1 show
        ' only day and month.
        mfg1.TextMatrix(0, 12) = "DOB"
        mfg1.ColAlignment(12) = 1
        mfg1.ColAlignmentfixed(12) = 1
        mfg1.ColWidth(12) = 1300

        mfg1.TextMatrix(0, 13) = "IMPDATE"
        mfg1.ColAlignment(13) = 1
        mfg1.ColAlignmentfixed(13) = 1
        mfg1.ColWidth(13) = 1300


        Dim sortstring As String
        sortstring = ""
        ' Any ReportFor value other than "B" or "I" sorts the same way as "B".
        If ReportFor = "B" Then
            sortstring = " xdob,pname"
        ElseIf ReportFor = "I" Then
            sortstring = " ximpdate, pname"
        Else
            sortstring = " xdob,pname"
        End If

        asSqlstr = ""
        asGroup = " order by " & sortstring
        If groupBy = True Then
            asGroup = " order by groupname, " & sortstring
        End If
        ' Keeps the day and month lists to digits, commas and spaces so they can sit inside IN
        ' (...). Input such as "5a" becomes "0", and because day() and month() never return 0,
        ' that case matches no rows.
        If dayy Like "*[!0-9, ]*" Then dayy = "0"
        If Monthlist Like "*[!0-9, ]*" Then Monthlist = "0"
        ' Anything that is not a list of literals becomes NULL, and "accounttype in (NULL)" is
        ' never true, so the report comes back empty.
        If Not IsSqlLiteralList(groupName) Then groupName = "NULL"
        ' This combined form is kept only when ReportFor is neither "B" nor "I". AND binds tighter
        ' than OR, so a party qualifies if either its birth date or its important date matches.
        ' For example, dayy "5, 6" and Monthlist "3" match dates on 5 or 6 March.
        asCode = " where (day(partydetail.dob) in (" & dayy & ") and month(partydetail.dob) in (" & Monthlist & ") or day(partydetail.impdate) in (" & dayy & ") and month (partydetail.impdate) in (" & Monthlist & ")) "
        If ReportFor = "B" Then
            asCode = " where (day(partydetail.dob) in (" & dayy & ") and month(partydetail.dob) in (" & Monthlist & "))"
        ElseIf ReportFor = "I" Then
            asCode = " where (day(partydetail.impdate) in (" & dayy & ") and month (partydetail.impdate) in (" & Monthlist & ")) "
        End If

        asGrpCount = 0
        nveBalAmt = 0

        ' xDob and xImpDate are 'dd/mm' text and serve as the sort keys. Sorted as text, day comes
        ' before month, so "02/12" sorts ahead of "05/03".
        asSqlstr = "SELECT groupaccount.groupname, party.pcode, party.pname, party.address1, " & _
         " party.address2, party.city, party.state, party.email, party.status, party.phone1, " _
         & " party.phone2, party.phone3, party.pincode, PartyDetail.dob, PartyDetail.impdate,party.contactperson, format(partydetail.dob,'dd/mm') as xDob,format(partydetail.impdate,'dd/mm') as xImpDate " _
         & " FROM (party INNER JOIN PartyDetail ON party.pcode = PartyDetail.pcode) " _
         & " INNER JOIN groupaccount ON party.accounttype = groupaccount.groupaccno" & asCode & " and party.accounttype in (" & groupName & ")"

        ' The outer SELECT wraps the join so the ORDER BY built above can use the xdob and
        ' ximpdate aliases.
        asSqlstring = "SELECT groupname, pcode, pname, address1, " & _
         " address2, city, [state], [email], [status], phone1, " _
         & " phone2, phone3, pincode, dob, impdate,contactperson,xdob,ximpdate FROM (" & asSqlstr & ") " & asGroup

        asRecordset = Nothing
        asRecordset = New ADODB.Recordset
        ' Cursor type 3 is a static cursor, which gives RecordCount and AbsolutePosition real
        ' values for the checks below.
        asRecordset.Open(asSqlstring, asConnection, 3)
        If asRecordset.RecordCount > 0 Then
            While Not asRecordset.EOF
                ' AbsolutePosition is 1-based, so the first record is the one that opens the
                ' progress window.
                ascount1 = asRecordset.AbsolutePosition
                asIndex = ascount1

                ReportTitle = "Party Birth Date && Important Date Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                ' The progress window opens on the first record. When a later status check returns
                ' True, the method closes the recordset, the connection and the progress window
                ' and exits, skipping the display and logging below.
                If Val(asIndex) = 1 Then
                    processKey = pmsSetProcess("Please Wait !!! Preparing Report.....", ReportTitle)
                Else
                    If pmsProcessStatus(processKey, "") Then
                        asRecordset.Close()
                        asConnection.Close()
                        pmsCloseProcess(processKey)
                        Exit Sub
                    End If
                End If

                ReportFilters = "Gathering Information....."

                If groupBy = True Then
                    ' asGroupName starts as Nothing, which VB treats as equal to "", so the first
                    ' record always gets a header row. Null group names are shown and compared as
                    ' "BLANK".
                    If asGroupName = "" Or asGroupName <> IIf(IsDBNull(asRecordset.Fields("groupname").Value), "BLANK", asRecordset.Fields("groupname").Value) Then
                        mfg1.Rows = mfg1.Rows + 1
                        mfg1.TextMatrix(mfg1.Rows - 1, 3) = IIf(IsDBNull(asRecordset.Fields("groupname").Value), "BLANK", asRecordset.Fields("groupname").Value)
                        mfg1.Row = mfg1.Rows - 1
                        mfg1.Col = 3
                        mfg1.CellBackColor = Color.Yellow
                        mfg1.CellFontBold = True
                        asGroupName = IIf(IsDBNull(asRecordset.Fields("groupname").Value), "BLANK", asRecordset.Fields("groupname").Value)
                        asGrpCount = 0

                    End If

                End If
                mfg1.Rows = mfg1.Rows + 1
                mfg1.TextMatrix(mfg1.Rows - 1, 0) = IIf(IsDBNull(asRecordset.Fields("xdob").Value), "", asRecordset.Fields("xdob").Value)
                mfg1.TextMatrix(mfg1.Rows - 1, 1) = IIf(IsDBNull(asRecordset.Fields("ximpdate").Value), "", asRecordset.Fields("ximpdate").Value)
                If IsDBNull(asRecordset.Fields("dob").Value) = False Then
                    Dim dife As Long
                    ' DateDiff with "yyyy" counts year boundaries crossed, not completed years. A
                    ' birth date of 20/12/1990 on 01/06/2024 gives 34 even though the birthday has
                    ' not passed. The age cell is left empty when the result is 0 or less.
                    dife = DateDiff("yyyy", Format(asRecordset.Fields("dob").Value, "dd/MM/yyyy"), Format(Now, "dd/MM/yyyy"))
                    If dife > 0 Then
                        mfg1.TextMatrix(mfg1.Rows - 1, 2) = CStr(dife)
                    End If
                End If
                mfg1.TextMatrix(mfg1.Rows - 1, 3) = asRecordset.Fields("pname").Value
                mfg1.TextMatrix(mfg1.Rows - 1, 4) = IIf(IsDBNull(asRecordset.Fields("address1").Value), "", asRecordset.Fields("address1").Value)
                mfg1.TextMatrix(mfg1.Rows - 1, 5) = IIf(IsDBNull(asRecordset.Fields("phone1").Value), "", asRecordset.Fields("phone1").Value)
                mfg1.TextMatrix(mfg1.Rows - 1, 6) = IIf(IsDBNull(asRecordset.Fields("contactperson").Value), "", asRecordset.Fields("contactperson").Value)
                mfg1.TextMatrix(mfg1.Rows - 1, 7) = IIf(IsDBNull(asRecordset.Fields("pincode").Value), "", asRecordset.Fields("pincode").Value)
                mfg1.TextMatrix(mfg1.Rows - 1, 8) = IIf(IsDBNull(asRecordset.Fields("city").Value), "", asRecordset.Fields("city").Value)
                mfg1.TextMatrix(mfg1.Rows - 1, 9) = IIf(IsDBNull(asRecordset.Fields("state").Value), "", asRecordset.Fields("state").Value)
                mfg1.TextMatrix(mfg1.Rows - 1, 10) = IIf(IsDBNull(asRecordset.Fields("email").Value), "", asRecordset.Fields("email").Value)
                mfg1.TextMatrix(mfg1.Rows - 1, 11) = IIf(IsDBNull(asRecordset.Fields("status").Value), "", asRecordset.Fields("status").Value)
                mfg1.TextMatrix(mfg1.Rows - 1, 12) = IIf(IsDBNull(asRecordset.Fields("dob").Value), "", Format(asRecordset.Fields("dob").Value, "dd/MM/yy"))
                mfg1.TextMatrix(mfg1.Rows - 1, 13) = IIf(IsDBNull(asRecordset.Fields("impdate").Value), "", Format(asRecordset.Fields("impdate").Value, "dd/MM/yy"))

                asCount = asCount + 1
                asGrpCount = asGrpCount + 1
                asRecordset.MoveNext()
                ' After MoveNext, the next record's group name is read ahead. At EOF it is "",
                ' which never equals a real or "BLANK" name, so the last group is always closed.
                If groupBy = True Then
                    Dim xgrp As String
                    xgrp = ""
                    If asRecordset.EOF = True Then
                        xgrp = ""
                    Else
                        xgrp = IIf(IsDBNull(asRecordset.Fields("groupname").Value), "BLANK", asRecordset.Fields("groupname").Value)
                    End If
                    If asGroupName <> xgrp Then
                        ' A count row is written only for groups with more than one party, but the
                        ' counter resets on every group change.
                        If asGrpCount > 1 Then
                            mfg1.Rows = mfg1.Rows + 1
                            mfg1.TextMatrix(mfg1.Rows - 1, 3) = "GROUP TOTAL : " & asGrpCount
                            mfg1.Row = mfg1.Rows - 1
                            mfg1.Col = 3
                            mfg1.CellFontBold = True
                            mfg1.CellFontItalic = True
                        End If
                        asGrpCount = 0
                    End If
                End If
            End While

        End If

        ' The grand total appears only for two or more records. Three rows are added and the total
        ' goes in the middle one, which leaves a blank row on each side.
        If asCount > 1 Then
            mfg1.Rows = mfg1.Rows + 3
            mfg1.TextMatrix(mfg1.Rows - 2, 3) = "G TOTAL : " & asCount
            mfg1.Row = mfg1.Rows - 2
            mfg1.Col = 3
            mfg1.CellFontBold = True
            mfg1.CellBackColor = Color.Yellow
        End If

        mfg1.FixedCols = 0
        mfg1.FixedRows = 1
        ' Both branches leave the cursor on row 1. Grouped output starts it in the NAME column,
        ' where group headers are written.
        If groupBy = True Then
            mfg1.Col = 3
            If mfg1.Rows = 1 Then
                mfg1.Row = 1
            Else
                mfg1.Row = 1
            End If
        Else
            mfg1.Col = 0
            mfg1.Row = 1
        End If


        ' From here the grid is reached through myform directly, since the local reference has
        ' been released.
        mfg1 = Nothing
        Dim ReportTitle1 As String
        ReportTitle1 = ""
        If ReportFor = "B" Then
            ReportName = "Party Birth Date Wise Report"

            ' A zero width hides the IMP DATE column for birth-date reports. The important-date
            ' branch hides BIRTH DATE the same way.
            myform.MSHFlexGrid1.ColWidth(1) = 0
            ReportTitle1 = "Party Birth Date Report"
        ElseIf ReportFor = "I" Then
            ReportName = "Party Important Date Wise Report"
            ReportTitle1 = "Party Important Date Report"
            myform.MSHFlexGrid1.ColWidth(0) = 0
        Else
            ReportName = "Party Birth Date && Important Date Wise Report"
            ReportTitle1 = "Party Birth Date And Important Date Report"
        End If
        Dim MonthName As String
        MonthName = ""
        ' rptType 1, 2 and 3 only add a 7-, 15- or 30-day note from cdt1 to the label. Other
        ' values add nothing, and none of them affect the query.
        If rptType = 1 Then
            MonthName = " For 7 Days From " & VB.Format(cdt1, "dd/MM")
        ElseIf rptType = 2 Then
            MonthName = " For 15 Days From " & VB.Format(cdt1, "dd/MM")
        ElseIf rptType = 3 Then
            MonthName = " For 30 Days From " & VB.Format(cdt1, "dd/MM")
        End If
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Label3.Text = ReportName & MonthName
        myform.Text = "Cap & upa Report"
        ' This second assignment is the caption that remains and that is passed to WriteUserlog
        ' below.
        myform.Text = ReportTitle1
        myform.Show()
        ' The log entry takes the form caption and at most the first 200 characters of the label
        ' text.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, loginoperator)
        pmsCloseProcess(processKey)
        asConnection.Close()
        asRecordset = Nothing
        GC.Collect()

    End Sub

    ''' <summary>
    ''' Accepts a comma-separated list of literals: numbers with an optional minus and decimals, or
    ''' single- or double-quoted strings where a doubled quote escapes one. For example, "1,
    ''' 2,'a''b'" passes, while Nothing, an empty string or a trailing comma fail.
    ''' </summary>
    Private Shared Function IsSqlLiteralList(ByVal value As String) As Boolean
        If value Is Nothing Then Return False
        Dim item As String = "(?:-?\d+(?:\.\d+)?|'(?:[^']|'')*'|""(?:[^""]|"""")*"")"
        Return Regex.IsMatch(value, "^\s*" & item & "(?:\s*,\s*" & item & ")*\s*$")
    End Function

End Class
