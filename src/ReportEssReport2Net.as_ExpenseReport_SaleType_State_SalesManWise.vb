Imports VB = Microsoft.VisualBasic
Imports System.Drawing.Printing
Imports ADODB
Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' Builds a cross-tab expense report in the form's grid, with one column per expense party, a
    ''' TOTAL column, and rows nested by sale type, state, salesman and month. A first query finds
    ''' the parties that become the header columns. A second query fetches the grouped amounts,
    ''' sorted by the layout that groupType picks. A single control-break pass over that recordset
    ''' writes group header rows, detail rows and subtotal rows. Four arrays, indexed by grid
    ''' column, hold the running totals. The columns must exist before the amounts are read, because
    ''' each amount is placed by matching its party name against the header text.
    ''' </summary>
    Sub as_ExpenseReport_SaleType_State_SalesManWise(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal groupType As Integer, ByVal asSMName As String, ByVal asSMCode As String, ByVal asStateName As String, ByVal asStateCode As String, ByVal asSaleTypeName As String, ByVal asSaleTypeCode As String, ByVal mName As String, ByVal adt As Date, ByVal Loginoperator As String)
        ' A failing statement moves on to the next line. For example, if the main query fails,
        ' reading RecordCount also fails, mRunnoOfRecord keeps its 0, and the grid falls back to
        ' the empty layout at the end.
        On Error Resume Next
        Dim u, j As Object
        Dim errlog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        Dim rs As New ADODB.Recordset

        cn.Open(constring)
        Dim mQry, PartyName, PartyName1, FirstGroup, mCondition1 As String
        Dim mRunNo As Long
        Dim abc As Double
        Dim proBar As Integer
        Dim mRecNo As Integer
        Dim mRec, SecondGroup, ThirdGroup, FourthGroup As String
        Dim FirstGroupTtl, SecondGroupTtl, ThirdGroupTtl As String
        Dim mcol1, mNo1 As Long
        Dim mgrouptitle, mStatus2 As String
        Dim mcol, mPartyCount As Long
        Dim myGrandArray(), mySecGroupTotal(), mygrouptotal(), mygrandtotal() As Object
        Dim col, shoAbc, mSecCount, mgroup, i As Long
        Dim amount As Double
        Dim mlastname, mCName As String
        ' Row 0 is kept fixed for the party headers. Setting the columns to 0 clears any earlier
        ' report before new columns are added.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(0)
        myform.MSHFlexGrid1.Fixedrows = 1
        myform.Text = "Expense Report (Sale Type/State/Salesman/Month Wise)"
        myform.Label3.Font = New Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, Drawing.FontStyle.Bold)
        myform.Label3.Text = "Expense Report (Sale Type/State/Salesman/Month Wise)"

        ' u is not set before this test, so its default of Nothing compares equal to 0 and the
        ' form is shown while the grid is being filled.
        If u = 0 Then
            myform.show()
        Else
            myform.hide()
        End If

        ' The caller's lists are bound as parameters, one "?" per value.
        Dim monthValues, saleTypeValues, stateValues, smValues As System.Collections.Generic.List(Of Object)
        monthValues = PartyCodeValues(mName)
        saleTypeValues = PartyCodeValues(asSaleTypeName)
        stateValues = PartyCodeValues(asStateName)
        smValues = PartyCodeValues(asSMName)
        Dim monthIn, saleTypeIn, stateIn, smIn As String
        monthIn = String.Join(",", System.Linq.Enumerable.Repeat("?", monthValues.Count))
        saleTypeIn = String.Join(",", System.Linq.Enumerable.Repeat("?", saleTypeValues.Count))
        stateIn = String.Join(",", System.Linq.Enumerable.Repeat("?", stateValues.Count))
        smIn = String.Join(",", System.Linq.Enumerable.Repeat("?", smValues.Count))

        ' The columns are the debit-side parties of journal and voucher entries whose credit side
        ' is a party with accounttype 30, limited to the chosen months. UNION, not UNION ALL,
        ' drops pairs found in both halves, so each name and code pair gives one column.
        mQry = "SELECT distinct party.pname,party.pcode FROM (((journal INNER JOIN journaldetail AS CRParty ON journal.mno = CRParty.mno) INNER JOIN journaldetail AS DRParty ON journal.mno = DRParty.mno) INNER JOIN party AS SMParty ON CRParty.pcode = SMParty.pcode) INNER JOIN party ON DRParty.pcode = party.pcode" & " WHERE CRParty.acctype='Cr' and " & _
                     " (((DRParty.acctype)='Dr') AND ((SMParty.accounttype)=30)) and ucase(format(journal.mdate,'MMM yy')) in (" & monthIn & ")" & _
                     " union " & _
                      " SELECT distinct party.pname,party.pcode FROM (((voucher INNER JOIN voucherdetail AS CRParty ON voucher.mno = CRParty.mno) INNER JOIN voucherdetail AS DRParty ON voucher.mno = DRParty.mno) INNER JOIN party AS SMParty ON CRParty.pcode = SMParty.pcode) INNER JOIN party ON DRParty.pcode = party.pcode" & " WHERE  DRParty.acctype='Dr' and " & _
                     " (((CRParty.acctype)='Cr') AND ((SMParty.accounttype)=30)) and ucase(format(voucher.mdate,'MMM yy')) in (" & monthIn & ")"

        mPartyCount = 0

        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = cn
        cmd.CommandText = mQry
        ' Jet binds "?" by position: the months of the journal half, then of the voucher half.
        AppendPartyParams(cmd, monthValues)
        AppendPartyParams(cmd, monthValues)
        rs = Nothing
        rs = New ADODB.Recordset
        ' Cursor type 3 is adOpenStatic, which makes RecordCount return the real row count. That
        ' count sizes the arrays and the grid columns just below.
        rs.Open(cmd, , 3)
        mPartyCount = rs.RecordCount
        ' Each array has slots 0 to mPartyCount+1, and the loops use 1 to UBound-1, the party
        ' columns. For example, with 3 parties UBound is 4, the loops cover columns 1 to 3, and
        ' column 4 is TOTAL.
        ReDim myGrandArray(mPartyCount + 1)
        ReDim mySecGroupTotal(mPartyCount + 1)
        ReDim mygrouptotal(mPartyCount + 1)
        ReDim mygrandtotal(mPartyCount + 1)
        col = 0
        shoAbc = 0
        mSecCount = 0
        mgroup = 0
        PartyName = ""
        PartyName1 = ""
        mNo1 = 0
        ' With no parties found, no columns are added here. Column 0 gets no label and the grid
        ' keeps the zero columns set above.
        If mPartyCount > 0 Then
            myform.MSHFlexGrid1.Rows = 2
            ' The column count is the label column, plus one column per party, plus TOTAL. For
            ' example, 3 parties give 5 columns, numbered 0 to 4.
            myform.MSHFlexGrid1.set_Cols(1 + mPartyCount + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, mNo1, "SALE TYPE/STATE/SALESMAN/MONTH")
            myform.MSHFlexGrid1.set_ColWidth(mNo1, 3000)
            myform.MSHFlexGrid1.set_ColAlignment(mNo1, 1)
            ' Each header cell holds the party's pname. The amount loop later finds a column by
            ' comparing ExpenseParty with this text.
            While rs.EOF = False
                mNo1 = mNo1 + 1
                myform.MSHFlexGrid1.set_TextMatrix(0, mNo1, rs.Fields("pname").Value)
                myform.MSHFlexGrid1.set_ColWidth(mNo1, 2000)
                myform.MSHFlexGrid1.set_ColAlignment(mNo1, 7)
                If PartyName = "" Then
                    PartyName = "'" & rs.Fields("pname").Value & "'"
                    PartyName1 = rs.Fields("pcode").Value
                Else
                    PartyName = PartyName & ",'" & rs.Fields("pname").Value & "'"
                    PartyName1 = PartyName1 & "," & rs.Fields("pcode").Value

                End If
                rs.MoveNext()
            End While

            ' TOTAL is always the last column. The loops below reach it as get_Cols - 1.
            mNo1 = mNo1 + 1
            myform.MSHFlexGrid1.set_TextMatrix(0, mNo1, "TOTAL")
            myform.MSHFlexGrid1.set_ColWidth(mNo1, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(mNo1, 7)

        End If
        ' The column recordset is closed before the data query reuses rs.
        If IsNothing(rs) = False Then
            If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
            rs = Nothing
        End If

        Dim mstring1 As String

        mstring1 = "SELECT Saletype.Saletype , state.statename, DRParty.pname AS SMName, DRParty.pcode AS SMCode, format(journal.mdate,'MMM yy') as MName, val(format(journal.mdate,'MM')) as MOnthNo,val(format(journal.mdate,'yyyy')) as YearNo, ExpenseAccountParty.pname AS ExpenseParty, sum(JournalDetailCRSide.cramount) as ExpAmount " & _
                " FROM ((((((((journal LEFT JOIN journaldetail AS JournalDetailDRSide ON journal.mno = JournalDetailDRSide.mno) LEFT JOIN party AS DRParty ON JournalDetailDRSide.pcode = DRParty.pcode) LEFT JOIN district ON DRParty.partydistrict = district.districtno) LEFT JOIN area ON district.areano = area.areano) LEFT JOIN state ON area.stateno = state.stateno) INNER JOIN journaldetail AS JournalDetailCRSide ON journal.mno = JournalDetailCRSide.mno) LEFT JOIN party AS ExpenseAccountParty ON JournalDetailCRSide.pcode = ExpenseAccountParty.pcode) LEFT JOIN PartyDetail ON DRParty.pcode = PartyDetail.pcode) LEFT JOIN Saletype ON PartyDetail.saletype = Saletype.Sno " & _
        "WHERE (((JournalDetailCRSide.acctype)='Cr') AND ((JournalDetailDRSide.acctype)='Dr') AND ((DRParty.accounttype)=30)) and ucase(format(journal.mdate,'MMM yy')) in (" & monthIn & ") and saletype.saletype in (" & saleTypeIn & ") and  state.statename in (" & stateIn & ") and drparty.pname in (" & smIn & ") " & _
        " group by Saletype.Saletype, state.statename, DRParty.pname, DRParty.pcode, format(journal.mdate,'MMM yy'), val(format(journal.mdate,'MM')),val(format(journal.mdate,'yyyy')), ExpenseAccountParty.pname"
        ' Journal amounts are summed from the debit side, whose party names the expense column.
        ' The credit-side party must have accounttype 30; its district, area and state give the
        ' state, and its PartyDetail gives the sale type. Rows are grouped per sale type, state,
        ' salesman, month and expense party.
        mstring1 = "SELECT Saletype.Saletype , state.statename, DRParty.pname AS SMName, DRParty.pcode AS SMCode, format(journal.mdate,'MMM yy') as MName, val(format(journal.mdate,'MM')) as MOnthNo,val(format(journal.mdate,'yyyy')) as YearNo, ExpenseAccountParty.pname AS ExpenseParty, Sum(JournalDetailDRSide.dramount) AS ExpAmount " & _
                    " FROM (((journal LEFT JOIN journaldetail AS JournalDetailDRSide ON journal.mno = JournalDetailDRSide.mno) INNER JOIN journaldetail AS JournalDetailCRSide ON journal.mno = JournalDetailCRSide.mno) LEFT JOIN party AS ExpenseAccountParty ON JournalDetailDRSide.pcode = ExpenseAccountParty.pcode) LEFT JOIN (((((party AS DRParty LEFT JOIN district ON DRParty.partydistrict = district.districtno) LEFT JOIN area ON district.areano = area.areano) LEFT JOIN state ON area.stateno = state.stateno) LEFT JOIN PartyDetail ON DRParty.pcode = PartyDetail.pcode) LEFT JOIN Saletype ON PartyDetail.saletype = Saletype.Sno) ON JournalDetailCRSide.pcode = DRParty.pcode " & _
                    "WHERE (((JournalDetailCRSide.acctype)='Cr') AND ((JournalDetailDRSide.acctype)='Dr') AND ((DRParty.accounttype)=30)) and ucase(format(journal.mdate,'MMM yy')) in (" & monthIn & ") and saletype.saletype in (" & saleTypeIn & ") and  state.statename in (" & stateIn & ") and drparty.pname in (" & smIn & ") " & _
                    " group by Saletype.Saletype, state.statename, DRParty.pname, DRParty.pcode, format(journal.mdate,'MMM yy'), val(format(journal.mdate,'MM')),val(format(journal.mdate,'yyyy')), ExpenseAccountParty.pname"

        'Voucher part
        Dim mstring2 As String

        ' The voucher half has the same shape and output columns as the journal half. This lets
        ' the outer query join the two with UNION ALL.
        mstring2 = "SELECT Saletype.Saletype, state.statename, DRParty.pname AS SMName, DRParty.pcode AS SMCode, format(voucher.mdate,'MMM yy') as MName, val(format(voucher.mdate,'MM')) as MOnthNo,val(format(voucher.mdate,'yyyy')) as YearNo, ExpenseAccountParty.pname AS ExpenseParty, Sum(JournalDetailDRSide.dramount) AS ExpAmount " & _
                   " FROM (((voucher LEFT JOIN voucherdetail AS JournalDetailDRSide ON voucher.mno = JournalDetailDRSide.mno) INNER JOIN voucherdetail AS JournalDetailCRSide ON voucher.mno = JournalDetailCRSide.mno) LEFT JOIN (((((party AS DRParty LEFT JOIN district ON DRParty.partydistrict = district.districtno) LEFT JOIN area ON district.areano = area.areano) LEFT JOIN state ON area.stateno = state.stateno) LEFT JOIN PartyDetail ON DRParty.pcode = PartyDetail.pcode) LEFT JOIN Saletype ON PartyDetail.saletype = Saletype.Sno) ON JournalDetailCRSide.pcode = DRParty.pcode) LEFT JOIN party AS ExpenseAccountParty ON JournalDetailDRSide.pcode = ExpenseAccountParty.pcode" & _
           " WHERE (((JournalDetailCRSide.acctype)='Cr') AND ((JournalDetailDRSide.acctype)='Dr') AND ((DRParty.accounttype)=30)) and ucase(format(voucher.mdate,'MMM yy')) in (" & monthIn & ") and saletype.saletype in (" & saleTypeIn & ")" & _
           " and  state.statename in (" & stateIn & ") and drparty.pname in (" & smIn & ") " & _
           " group by Saletype.Saletype, state.statename, DRParty.pname, DRParty.pcode, format(voucher.mdate,'MMM yy'), val(format(voucher.mdate,'MM')),val(format(voucher.mdate,'yyyy')), ExpenseAccountParty.pname"


        Dim mRunnoOfRecord As Long
        mRunnoOfRecord = 0

        ' groupType 1 nests months under each salesman, and groupType 2 nests salesmen under each
        ' month. The aliases FirstGroup to FourthGroup let one loop handle both layouts.
        If groupType = 1 Then
            'Sort by Saletype, state then salesman        wise
            FirstGroup = "Select saletype as FirstGroup,StateName as SecondGroup,SMName as ThirdGroup,MName as FourthGroup "
            ' Months sort by yearno and monthno, not by MName text. Text order would put "APR 11"
            ' before "JAN 11", and "JAN 12" before "MAR 11".
            mCondition1 = " Order by saletype,statename,smname,yearno,monthno"
            FirstGroupTtl = "Sale Type"
            SecondGroupTtl = "State"
            ThirdGroupTtl = "Salesman"
        ElseIf groupType = 2 Then
            'Sort by Saletype then state then Month wise
            FirstGroup = "Select saletype as FirstGroup,StateName as SecondGroup,MName as ThirdGroup ,SMName as FourthGroup"
            mCondition1 = " Order by saletype,statename,yearno,monthno,smname"
            FirstGroupTtl = "Sale Type"
            SecondGroupTtl = "State"
            ThirdGroupTtl = "Month"

        End If

        ' The outer query sums ExpAmount again across the journal and voucher halves. A salesman,
        ' month and party found in both becomes one row, then it is sorted by mCondition1.
        mQry = FirstGroup & ", smcode,monthno,yearno,ExpenseParty,sum(ExpAmount) as Amt" & _
        " from (" & mstring1 & " union all " & mstring2 & ")  group by saletype,statename,smname,smcode,mname,monthno,yearno, ExpenseParty " & mCondition1

        cmd = New ADODB.Command
        cmd.ActiveConnection = cn
        cmd.CommandText = mQry
        ' Each half (mstring1, then mstring2) takes the months, sale types, states and salesmen.
        AppendPartyParams(cmd, monthValues)
        AppendPartyParams(cmd, saleTypeValues)
        AppendPartyParams(cmd, stateValues)
        AppendPartyParams(cmd, smValues)
        AppendPartyParams(cmd, monthValues)
        AppendPartyParams(cmd, saleTypeValues)
        AppendPartyParams(cmd, stateValues)
        AppendPartyParams(cmd, smValues)
        rs = Nothing
        rs = New ADODB.Recordset
        ' Static cursor again, so mRunnoOfRecord holds the true number of rows for the branch
        ' below.
        rs.Open(cmd, , 3)
        mRunnoOfRecord = rs.RecordCount
        If mRunnoOfRecord > 0 Then

            mRec = ""
            SecondGroup = ""
            ThirdGroup = ""
            FourthGroup = ""
            mcol1 = 0
            i = 0
            ' On a freshly opened recordset AbsolutePosition is 1, so the progress window opens
            ' with the dated title. If pmsProcessStatus returns True instead, the Sub ends before
            ' any row is written.
            mRecNo = rs.AbsolutePosition
            mcol = mRecNo
            mgrouptitle = "Expense Report (Sale Type/State/Salesman/Month Wise)" & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            If Val(mcol) = 1 Then
                proBar = pmsSetProcess("Please Wait !!! Preparing Report.....", mgrouptitle)
            Else
                If pmsProcessStatus(proBar, "") = True Then Exit Sub
            End If
            mStatus2 = "Gathering Information....."
            mRunNo = 0
            abc = 0
            ' Control-break pass. col counts detail rows in the current third group, shoAbc counts
            ' third groups in the current second group, and mSecCount counts second groups in the
            ' current first group. mgroup counts first groups.
            While rs.EOF = False
                ' On a new first group, the subtotals still open for the previous group are
                ' written from the innermost level outward, then all three group arrays are reset.
                If mRec = "" Or mRec <> rs.Fields("FirstGroup").Value Then
                    ' A subtotal row is written only when the group had more than one child. For
                    ' example, in groupType 1 a salesman with January and February gets a
                    ' "Salesman Total" row, but one with only January does not, since that row
                    ' would repeat the detail.
                    If col > 1 Then

                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        mcol1 = myform.MSHFlexGrid1.Rows - 1
                        myform.MSHFlexGrid1.set_TextMatrix(mcol1, 0, ThirdGroupTtl & " Total")
                        abc = 0
                        ' Each subtotal cell is formatted first. The row's TOTAL then sums the
                        ' shown two-decimal values read back with Val, so it matches the visible
                        ' cells.
                        For i = 1 To UBound(mygrouptotal) - 1
                            myform.MSHFlexGrid1.set_TextMatrix(mcol1, i, Format(Val(mygrouptotal(i)), "#######0.00"))
                            abc = abc + Val(myform.MSHFlexGrid1.get_TextMatrix(mcol1, i))
                        Next i
                        'Add the last figure
                        myform.MSHFlexGrid1.set_TextMatrix(mcol1, myform.MSHFlexGrid1.get_Cols - 1, Format(abc, "#######0.00"))

                    End If

                    ' The second-level subtotal is written only when that group had two or more
                    ' third groups. Its cells are italic.
                    If shoAbc > 1 Then

                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        mcol1 = myform.MSHFlexGrid1.Rows - 1
                        myform.MSHFlexGrid1.set_TextMatrix(mcol1, 0, SecondGroupTtl & " Total")
                        abc = 0
                        For i = 1 To UBound(mySecGroupTotal) - 1
                            myform.MSHFlexGrid1.set_TextMatrix(mcol1, i, Format(Val(mySecGroupTotal(i)), "#######0.00"))
                            abc = abc + Val(myform.MSHFlexGrid1.get_TextMatrix(mcol1, i))
                        Next i
                        'Add the last figure
                        myform.MSHFlexGrid1.set_TextMatrix(mcol1, myform.MSHFlexGrid1.get_Cols - 1, Format(abc, "#######0.00"))
                        For i = 0 To myform.MSHFlexGrid1.get_Cols - 1
                            myform.MSHFlexGrid1.Col = i
                            myform.MSHFlexGrid1.Row = mcol1
                            myform.MSHFlexGrid1.CellFontItalic = True
                        Next i

                    End If

                    ' The first-level subtotal uses myGrandArray and is bold. It is written only
                    ' when the first group spanned two or more second groups.
                    If mSecCount > 1 Then 'end of first group

                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        mcol1 = myform.MSHFlexGrid1.Rows - 1
                        myform.MSHFlexGrid1.set_TextMatrix(mcol1, 0, FirstGroupTtl & " Total ")
                        abc = 0
                        For i = 1 To UBound(myGrandArray) - 1
                            myform.MSHFlexGrid1.set_TextMatrix(mcol1, i, Format(Val(myGrandArray(i)), "#######0.00"))
                            abc = abc + Val(myform.MSHFlexGrid1.get_TextMatrix(mcol1, i))
                        Next i
                        'Add the last figure
                        myform.MSHFlexGrid1.set_TextMatrix(mcol1, myform.MSHFlexGrid1.get_Cols - 1, Format(abc, "#######0.00"))
                        For i = 0 To myform.MSHFlexGrid1.get_Cols - 1
                            myform.MSHFlexGrid1.Col = i
                            myform.MSHFlexGrid1.Row = mcol1
                            myform.MSHFlexGrid1.CellFontBold = True
                        Next i
                    End If

                    ' mygrandtotal is not reset here, so it keeps adding up over the whole run for
                    ' the final "G Total" row.
                    For j = 1 To UBound(mygrouptotal) - 1
                        mygrouptotal(j) = 0
                    Next j
                    For j = 1 To UBound(mySecGroupTotal) - 1
                        mySecGroupTotal(j) = 0
                    Next j
                    For j = 1 To UBound(myGrandArray) - 1
                        myGrandArray(j) = 0
                    Next j

                    col = 0
                    shoAbc = 0
                    mSecCount = 0
                    SecondGroup = ""
                    ThirdGroup = ""
                    FourthGroup = ""
                    ' The first-group header row has its label cell yellow and bold. Amounts are
                    ' never written in this row.
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    mcol1 = myform.MSHFlexGrid1.Rows - 1
                    myform.MSHFlexGrid1.set_TextMatrix(mcol1, 0, rs.Fields("FirstGroup").Value)
                    myform.MSHFlexGrid1.Row = mcol1
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.CellBackColor = Drawing.Color.Yellow
                    myform.MSHFlexGrid1.CellFontBold = True
                    mRec = rs.Fields("FirstGroup").Value
                    mgroup = mgroup + 1
                End If


                ' After a first-group change, SecondGroup is "" and col and shoAbc are 0. This
                ' block therefore always runs next, but writes no subtotal, only the new
                ' second-group header.
                If (SecondGroup = "" Or SecondGroup <> (rs.Fields("SecondGroup").Value)) Then
                    If col > 1 Then

                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        mcol1 = myform.MSHFlexGrid1.Rows - 1
                        myform.MSHFlexGrid1.set_TextMatrix(mcol1, 0, ThirdGroupTtl & " Total")
                        abc = 0
                        For i = 1 To UBound(mygrouptotal) - 1
                            myform.MSHFlexGrid1.set_TextMatrix(mcol1, i, Format(Val(mygrouptotal(i)), "#######0.00"))
                            abc = abc + Val(myform.MSHFlexGrid1.get_TextMatrix(mcol1, i))
                        Next i
                        'Add the last figure
                        myform.MSHFlexGrid1.set_TextMatrix(mcol1, myform.MSHFlexGrid1.get_Cols - 1, Format(abc, "#######0.00"))

                    End If

                    If shoAbc > 1 Then

                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        mcol1 = myform.MSHFlexGrid1.Rows - 1
                        myform.MSHFlexGrid1.set_TextMatrix(mcol1, 0, SecondGroupTtl & " Total")
                        abc = 0
                        For i = 1 To UBound(mySecGroupTotal) - 1
                            myform.MSHFlexGrid1.set_TextMatrix(mcol1, i, Format(Val(mySecGroupTotal(i)), "#######0.00"))
                            abc = abc + Val(myform.MSHFlexGrid1.get_TextMatrix(mcol1, i))
                        Next i
                        'Add the last figure
                        myform.MSHFlexGrid1.set_TextMatrix(mcol1, myform.MSHFlexGrid1.get_Cols - 1, Format(abc, "#######0.00"))
                        For i = 0 To myform.MSHFlexGrid1.get_Cols - 1
                            myform.MSHFlexGrid1.Col = i
                            myform.MSHFlexGrid1.Row = mcol1
                            myform.MSHFlexGrid1.CellFontItalic = True
                        Next i

                    End If

                    ' Only the inner two arrays are reset here. myGrandArray keeps adding up until
                    ' the first group changes.
                    For j = 1 To UBound(mygrouptotal) - 1
                        mygrouptotal(j) = 0
                    Next j
                    For j = 1 To UBound(mySecGroupTotal) - 1
                        mySecGroupTotal(j) = 0
                    Next j

                    col = 0
                    shoAbc = 0
                    ThirdGroup = ""
                    FourthGroup = ""
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    mcol1 = myform.MSHFlexGrid1.Rows - 1
                    myform.MSHFlexGrid1.set_TextMatrix(mcol1, 0, rs.Fields("SecondGroup").Value)
                    myform.MSHFlexGrid1.Row = mcol1
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.CellFontItalic = True
                    myform.MSHFlexGrid1.CellFontBold = True
                    SecondGroup = rs.Fields("SecondGroup").Value
                    mSecCount = mSecCount + 1

                End If

                ' A new third group closes the previous one's subtotal under the same col > 1
                ' rule. It then opens a bold header row and adds 1 to shoAbc.
                If (ThirdGroup = "" Or ThirdGroup <> rs.Fields("ThirdGroup").Value) Then
                    If col > 1 Then

                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        mcol1 = myform.MSHFlexGrid1.Rows - 1
                        myform.MSHFlexGrid1.set_TextMatrix(mcol1, 0, ThirdGroupTtl & " Total")
                        abc = 0
                        For i = 1 To UBound(mygrouptotal) - 1
                            myform.MSHFlexGrid1.set_TextMatrix(mcol1, i, Format(Val(mygrouptotal(i)), "#######0.00"))
                            abc = abc + Val(myform.MSHFlexGrid1.get_TextMatrix(mcol1, i))
                        Next i
                        'Add the last figure
                        myform.MSHFlexGrid1.set_TextMatrix(mcol1, myform.MSHFlexGrid1.get_Cols - 1, Format(abc, "#######0.00"))

                    End If

                    For j = 1 To UBound(mygrouptotal) - 1
                        mygrouptotal(j) = 0
                    Next j

                    col = 0
                    FourthGroup = ""
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    mcol1 = myform.MSHFlexGrid1.Rows - 1
                    myform.MSHFlexGrid1.set_TextMatrix(mcol1, 0, rs.Fields("ThirdGroup").Value)
                    myform.MSHFlexGrid1.Row = mcol1
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.CellFontBold = True
                    ThirdGroup = rs.Fields("ThirdGroup").Value
                    shoAbc = shoAbc + 1
                End If

                With myform.MSHFlexGrid1
                    ' A new detail row starts only when the fourth-group value changes. The outer
                    ' query's rows for one month or salesman, one per expense party, then fill
                    ' different columns of the same row.
                    If FourthGroup = "" Or FourthGroup <> rs.Fields("FourthGroup").Value Then
                        .Rows = .Rows + 1
                        mcol1 = .Rows - 1
                        col = col + 1
                        abc = 0
                    End If

                    .set_TextMatrix(mcol1, 0, rs.Fields("FourthGroup").Value)
                    FourthGroup = rs.Fields("FourthGroup").Value
                    amount = 0
                    mCName = ""
                    amount = rs.Fields("Amt").Value
                    ' abc is a Double, so the formatted text is converted back to a number rounded
                    ' to two decimals. That number is then added to the row's TOTAL.
                    abc = Format(amount, "#######0.00")

                    mCName = rs.Fields("ExpenseParty").Value

                    ' The amount goes into the first column whose header equals ExpenseParty. An
                    ' amount whose party matches no header is neither shown nor counted in any
                    ' total.
                    For j = 1 To .get_Cols - 1
                        If .get_TextMatrix(0, j) = mCName Then
                            .set_TextMatrix(mcol1, j, Format(amount, "#######0.00"))
                            ' The TOTAL cell adds up the parties placed in this row. For example,
                            ' 100.00 then 50.50 leaves 150.50.
                            .set_TextMatrix(mcol1, .get_Cols - 1, Format(Val(.get_TextMatrix(mcol1, .get_Cols - 1)) + Val(Format(abc, "#######0.00")), "#######0.00"))
                            ' The shown cell value is added to all four levels at once. Each level
                            ' is reset only when its own group closes.
                            myGrandArray(j) = Val(myGrandArray(j)) + Val(.get_TextMatrix(mcol1, j))
                            mySecGroupTotal(j) = Val(mySecGroupTotal(j)) + Val(.get_TextMatrix(mcol1, j))
                            mygrouptotal(j) = Val(mygrouptotal(j)) + Val(.get_TextMatrix(mcol1, j))
                            mygrandtotal(j) = Val(mygrandtotal(j)) + Val(.get_TextMatrix(mcol1, j))
                            Exit For
                        End If
                    Next j
                End With

                mlastname = mRec & " - " & SecondGroup & "-" & ThirdGroup & "-" & FourthGroup
                mRunNo = mRunNo + 1
                rs.MoveNext()
            End While

            ' After the last record, the groups still open are closed in the same order and under
            ' the same more-than-one-child rules as inside the loop.
            If col > 1 Then

                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                mcol1 = myform.MSHFlexGrid1.Rows - 1
                myform.MSHFlexGrid1.set_TextMatrix(mcol1, 0, ThirdGroupTtl & " Total")
                abc = 0
                For i = 1 To UBound(mygrouptotal) - 1
                    myform.MSHFlexGrid1.set_TextMatrix(mcol1, i, Format(Val(mygrouptotal(i)), "#######0.00"))
                    abc = abc + Val(myform.MSHFlexGrid1.get_TextMatrix(mcol1, i))
                Next i
                'Add the last figure
                myform.MSHFlexGrid1.set_TextMatrix(mcol1, myform.MSHFlexGrid1.get_Cols - 1, Format(abc, "#######0.00"))

            End If

            If shoAbc > 1 Then

                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                mcol1 = myform.MSHFlexGrid1.Rows - 1
                myform.MSHFlexGrid1.set_TextMatrix(mcol1, 0, SecondGroupTtl & " Total")
                abc = 0
                For i = 1 To UBound(mySecGroupTotal) - 1
                    myform.MSHFlexGrid1.set_TextMatrix(mcol1, i, Format(Val(mySecGroupTotal(i)), "#######0.00"))
                    abc = abc + Val(myform.MSHFlexGrid1.get_TextMatrix(mcol1, i))
                Next i
                'Add the last figure
                myform.MSHFlexGrid1.set_TextMatrix(mcol1, myform.MSHFlexGrid1.get_Cols - 1, Format(abc, "#######0.00"))
                For i = 0 To myform.MSHFlexGrid1.get_Cols - 1
                    myform.MSHFlexGrid1.Col = i
                    myform.MSHFlexGrid1.Row = mcol1
                    myform.MSHFlexGrid1.CellFontItalic = True
                Next i

            End If

            ' This writes the closing subtotal of the last first group, which is written only if
            ' it held two or more second groups.
            If mSecCount > 1 Then 'end of first group

                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                mcol1 = myform.MSHFlexGrid1.Rows - 1
                myform.MSHFlexGrid1.set_TextMatrix(mcol1, 0, FirstGroupTtl & " Total")
                abc = 0
                For i = 1 To UBound(myGrandArray) - 1
                    myform.MSHFlexGrid1.set_TextMatrix(mcol1, i, Format(Val(myGrandArray(i)), "#######0.00"))
                    abc = abc + Val(myform.MSHFlexGrid1.get_TextMatrix(mcol1, i))
                Next i
                'Add the last figure
                myform.MSHFlexGrid1.set_TextMatrix(mcol1, myform.MSHFlexGrid1.get_Cols - 1, Format(abc, "#######0.00"))
                For i = 0 To myform.MSHFlexGrid1.get_Cols - 1
                    myform.MSHFlexGrid1.Col = i
                    myform.MSHFlexGrid1.Row = mcol1
                    myform.MSHFlexGrid1.CellFontBold = True
                Next i

            End If

            'Final total
            If mgroup > 1 Then

                ' Three rows are added and the grand total is written to the middle one, leaving a
                ' blank row before and after it. For example, Rows 10 becomes 13, with the total
                ' in row 11. It is written only when there were two or more first groups.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 3
                mcol1 = myform.MSHFlexGrid1.Rows - 2
                myform.MSHFlexGrid1.set_TextMatrix(mcol1, 0, "G Total : ")
                abc = 0
                For i = 1 To UBound(mygrandtotal) - 1
                    myform.MSHFlexGrid1.set_TextMatrix(mcol1, i, Format(Val(mygrandtotal(i)), "#######0.00"))
                    abc = abc + Val(myform.MSHFlexGrid1.get_TextMatrix(mcol1, i))
                Next i
                'Add the last figure
                myform.MSHFlexGrid1.set_TextMatrix(mcol1, myform.MSHFlexGrid1.get_Cols - 1, Format(abc, "#######0.00"))
                For i = 0 To myform.MSHFlexGrid1.get_Cols - 1
                    myform.MSHFlexGrid1.Col = i
                    myform.MSHFlexGrid1.Row = mcol1
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.CellBackColor = Drawing.Color.Yellow
                Next i

            End If

            ' Freezing column 0 keeps the group labels in view while the party columns scroll.
            myform.MSHFlexGrid1.Row = 2
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.FixedCols = 1

        Else
            ' With no data rows, the grid is reduced to one header row and one data row in a
            ' single column.
            myform.MSHFlexGrid1.Rows = 2
            myform.MSHFlexGrid1.set_Cols(1)

            myform.MSHFlexGrid1.set_ColWidth(0, 1000)
            myform.MSHFlexGrid1.Row = 1
        End If
        ' The log gets the form title and at most the first 200 characters of the heading label.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, Loginoperator)
        pmsCloseProcess(proBar)
        ' myform is passed ByVal, so this clears only the local reference. The caller's form stays
        ' open and filled.
        myform = Nothing
        cn.Close()
        rs = Nothing
        GC.Collect()
    End Sub

End Class
