' Builds a bill-wise purchase report in a grid on the passed form. It lists one row per purchase
' and/or transfer-in bill dated between the two date strings, then adds one column per party with
' account type 12, showing that bill's net detail amount for the tax names mapped to that party in
' taxplan, and ends with a grand-total row. The same static bill recordset is walked twice: the
' first pass copies its six fields into rows from 1, and the second fills the party columns, so
' both passes rely on the same row order. A progress window is opened on the first bill of the
' second pass and polled on every later bill.
Imports ADODB
Imports System.Data.SqlClient
Imports NorneNor.NumberProcessor.Helper
Imports NorneNor.SK_ModGlobal
Partial Public Class ReportEssReport2Net
    ''' <summary>
    ''' P_RTYPE picks the bill source: 1 purchase, 2 transfer-in, 3 both joined by UNION ALL. p_Dt1
    ''' and p_Dt2 go into the SQL text, while cdt1 and cdt2 only feed the captions.
    ''' </summary>
    Public Sub PurchaseReportAll_Original(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, _
            ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal IN_PRETURN As String, ByVal LoginOperator As String)
        ' From here any failing statement is skipped and execution resumes at the next one, so a
        ' failed query leaves the grid partly filled instead of raising.
        On Error Resume Next
        Dim i As Integer, j As Integer, k As Integer, x As Integer, u As Integer
        Dim SqlStr As String, MyStr As String

        Dim cn As New ADODB.Connection
        Dim ID1 As String, ID2 As String, consignee As String
        Dim ROWCOUNT As Long, prow As Long
        Dim rr As Integer, m As Integer, plot As Integer
        Dim cr As New ADODB.Recordset
        Dim cr1 As New ADODB.Recordset
        Dim crt As New ADODB.Recordset

        cn.Open(constring)

        ' Party order by pcode fixes the column order for both the headers and the amounts. The
        ' static cursor gives a usable RecordCount and lets MoveFirst rewind the set for every
        ' bill.
        SqlStr = "select party.* from party where accounttype=12 order by pcode"
        cr = Nothing : cr = New ADODB.Recordset
        cr.Open(SqlStr, cn, CursorTypeEnum.adOpenStatic)
        i = cr.RecordCount
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "Purchase Report Bill wise All"
        myform.Label3.Text = "Purchase Report, Bill Wise All From - " + Format$(cdt1, "dd/MM/yy") + " To " + Format$(cdt2, "dd/MM/yy")
        If P_RTYPE = 3 Then
            ' Dates sit between # delimiters as Jet date literals, and BETWEEN includes both ends.
            ' Both halves alias the same six columns so the UNION lines up.
            SqlStr = "SELECT purchase.type +'-'+ purchase.sno AS SNO,FORMAT(purchase.sdate,'dd/MM/yy') as [SDATE ],purchase.invno AS [INV NO],FORMAT(purchase.invdate,'dd/MM/yy') AS [INV DATE],PARTY.PNAME AS COMPANY,FORMAT(purchase.invamt,'#########0.00') AS GROSS FROM (purchase LEFT JOIN party ON party.pcode=purchase.pcode) WHERE PURCHASE.SDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            SqlStr = SqlStr & " UNION ALL SELECT TRANSFERIN.type +'-'+ TRANSFERIN.sno AS SNO,FORMAT(TRANSFERIN.sdate,'dd/MM/yy') as [SDATE ],TRANSFERIN.invno AS [INV NO],FORMAT(TRANSFERIN.invdate,'dd/MM/yy') AS [INV DATE],PARTY.PNAME AS COMPANY,FORMAT(TRANSFERIN.invamt,'##########0.00') AS GROSS FROM (TRANSFERIN LEFT JOIN party ON party.pcode=TRANSFERIN.pcode) WHERE TRANSFERIN.SDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  ORDER BY Sdate,SNO"
        ElseIf P_RTYPE = 1 Then
            SqlStr = "SELECT purchase.type +'-'+ purchase.sno AS SNO,FORMAT(purchase.sdate,'dd/MM/yy') as [DATE],purchase.invno AS [INV NO],FORMAT(purchase.invdate,'dd/MM/yy') AS [INV DATE],PARTY.PNAME AS COMPANY,FORMAT(purchase.invamt,'##########0.00') AS GROSS FROM (purchase LEFT JOIN party ON party.pcode=purchase.pcode) WHERE PURCHASE.SDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  ORDER BY sdate,SNO"
        ElseIf P_RTYPE = 2 Then
            SqlStr = "SELECT TRANSFERIN.type +'-'+ TRANSFERIN.sno AS SNO,FORMAT(TRANSFERIN.sdate,'dd/MM/yy') as [DATE],TRANSFERIN.invno AS [INV NO],FORMAT(TRANSFERIN.invdate,'dd/MM/yy') AS [INV DATE],PARTY.PNAME AS COMPANY,FORMAT(TRANSFERIN.invamt,'#########0.00') AS GROSS FROM (TRANSFERIN LEFT JOIN party ON party.pcode=TRANSFERIN.pcode) WHERE TRANSFERIN.SDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  ORDER BY sdate,SNO"
        End If
        cr1 = Nothing : cr1 = New ADODB.Recordset
        cr1.Open(SqlStr, cn, CursorTypeEnum.adOpenStatic)
        ' Rows starts at 2 and grows by one per bill, so one empty row always trails the bills:
        ' with 3 bills Rows ends at 5 and row 4 is blank.
        myform.MSHFlexGrid1.rows = 2
        myform.MSHFlexGrid1.set_Cols(cr1.Fields.Count)
        Dim TGRX As Double

        For j = 0 To cr1.Fields.Count - 1
            myform.MSHFlexGrid1.set_TextMatrix(0, j, cr1.Fields(j).Name)
        Next
        j = 1

        Do While cr1.EOF = False
            For k = 0 To cr1.Fields.Count - 1
                ' Null fields are left as empty cells.
                If Not IsDBNull(cr1.Fields(k).Value) Then
                    myform.MSHFlexGrid1.set_TextMatrix(j, k, cr1.Fields(k).Value)
                End If
            Next
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            j = j + 1
            cr1.MoveNext()
        Loop

        myform.Show()


        ' Party columns start at index 6, straight after bill columns 0 to 5, and each one is
        ' headed with the party name.
        j = 6

        If cr.RecordCount > 0 Then
            cr.MoveFirst()
            Do While cr.EOF = False
                myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 1)
                myform.MSHFlexGrid1.set_ColWidth(j, 1900)
                ' Width is in twips, and alignment 7 is the grid's right-centre constant, 1 its
                ' left-centre one.
                myform.MSHFlexGrid1.set_ColAlignment(j, 7)
                myform.MSHFlexGrid1.set_ColAlignmentfixed(j, 7)
                myform.MSHFlexGrid1.set_TextMatrix(0, j, cr.Fields("pname").Value)
                j = j + 1
                cr.MoveNext()
            Loop

        End If
        myform.MSHFlexGrid1.set_ColWidth(0, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(0, 1)

        myform.MSHFlexGrid1.set_ColWidth(1, 1100)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(1, 1)

        myform.MSHFlexGrid1.set_ColWidth(2, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(2, 1)

        myform.MSHFlexGrid1.set_ColWidth(3, 1100)
        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(3, 1)

        myform.MSHFlexGrid1.set_ColWidth(4, 1800)
        myform.MSHFlexGrid1.set_ColAlignment(4, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(4, 1)

        myform.MSHFlexGrid1.set_ColWidth(5, 1500)
        ' Of the bill columns only GROSS is right-aligned.
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(5, 7)

        ' j restarts at 1 so each bill's amounts land on the row the first pass wrote it to.
        j = 1 : rr = 0 : m = 0

        If cr1.RecordCount > 0 Then
            cr1.MoveFirst()
        End If

        ROWCOUNT = cr1.RecordCount
        myform.MSHFlexGrid1.fixedrows = 1

        Do While cr1.EOF = False
            ' AbsolutePosition is 1-based, so the progress window is created on the first bill
            ' only and its handle u is reused afterwards.
            prow = cr1.AbsolutePosition
            x = prow
            MyStr = "Purchase Report Bill Will All From - " + Format$(cdt1, "dd/MM/yy") + " To " + Format$(cdt2, "dd/MM/yy")
            If Val(x) = 1 Then
                u = pmsSetProcess("Please Wait !!! Preparing Report.....", MyStr) : 'update progress bar
            Else
                ' When the status call returns True, the recordset, progress window and connection
                ' are closed and the method leaves before the total row is written.
                If pmsProcessStatus(u, "") = True Then
                    cr1.Close()
                    pmsCloseProcess(u)
                    cn.Close()
                    Exit Sub
                End If : 'update progress bar
            End If
            consignee = "Gathering Information....."
            ' plot + rr starts at 6 and steps once per party in pcode order, matching the headers.
            ' With parties pcode 10 and 20, the pcode 10 sum goes to column 6 and the pcode 20 sum
            ' to column 7.
            plot = 5 : rr = 1
            ' ID1 holds the combined type-sno text, so the detail queries prefix their bare sno
            ' with the same tag before comparing.
            ID1 = cr1.Fields("sno").Value
            If cr.RecordCount > 0 Then
                cr.MoveFirst()
            End If
            Do While cr.EOF = False
                ID2 = cr.Fields("pcode").Value
                If Left(cr1.Fields("SNO").Value, 4) = "PUR-" Then
                    ' Sums total plus excisecstamt minus discountamount over the bill's lines
                    ' whose taxper is one of this party's tax names. Str puts a leading sign space
                    ' before a positive number, which LTrim strips, so 12 becomes "12".
                    SqlStr = "select sum((total+excisecstamt)-discountamount) as ntp from purchasedetail where 'PUR-'+ sno = '" + ID1 + "' and taxper in(select distinct taxplan.taxname from taxplan where taxplanaccount = " + LTrim(Str(ID2)) + ")"
                    MyStr = "select sum((QUANTITY+RATE1)-discount) as ntp from pur where 'PUR-'+ sno = '" + ID1 + "' and taxper in(select distinct taxplan.taxname from taxplan where taxplanaccount = " + LTrim(Str(ID2)) + ")"
                ElseIf Left(cr1.Fields("SNO").Value, 4) = "TIN-" Then
                    SqlStr = "select sum((total+excisecstamt)-discountamount)as ntp from transferindetail where 'TIN-'+ sno = '" + ID1 + "' and taxper in(select distinct taxplan.taxname from taxplan where taxplanaccount = " + LTrim(Str(ID2)) + ")"
                End If
                crt = Nothing : crt = New ADODB.Recordset
                crt.Open(SqlStr, cn, CursorTypeEnum.adOpenStatic)
                crt.MoveFirst()
                ' SUM over no matching lines yields Null, which is shown as 0.
                If Not IsDBNull(crt.Fields("ntp").Value) Then
                    myform.MSHFlexGrid1.set_TextMatrix(j, plot + rr, Format(Val(crt.Fields("ntp").Value), "######0.00"))
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(j, plot + rr, 0)
                End If

                ' Each per-party recordset is closed before the next party's query reuses crt.
                If IsNothing(crt) = False Then
                    If crt.State = ObjectStateEnum.adStateOpen Then
                        crt.Close()
                        crt = Nothing
                    End If
                End If
                cr.MoveNext()
                rr = rr + 1
            Loop
            ' GROSS arrives as two-decimal text and is converted to a number when added to the
            ' running total.
            TGRX = TGRX + cr1.Fields("GROSS").Value
            j = j + 1
            m = m + 1
            cr1.MoveNext()
        Loop

        If IsNothing(cr) = False Then
            If cr.State = ObjectStateEnum.adStateOpen Then
                cr.Close()
                cr = Nothing
            End If
        End If

        ' The total goes at the current Rows index, leaving the trailing blank row between it and
        ' the bills: with 3 bills the total lands on row 5 and row 4 stays empty.
        j = myform.MSHFlexGrid1.Rows

        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        myform.MSHFlexGrid1.set_TextMatrix(j, 1, "G Total")

        ' CellBackColor acts on the current cell, so Row and Col must be set before each
        ' colouring.
        myform.MSHFlexGrid1.Row = j
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        ' Column 2 of the total row shows the number of bills.
        myform.MSHFlexGrid1.set_TextMatrix(j, 2, Val(cr1.RecordCount))


        myform.MSHFlexGrid1.Row = j
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow


        myform.MSHFlexGrid1.set_TextMatrix(j, 5, Format$(TGRX, "########0.00"))
        myform.MSHFlexGrid1.Row = j
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        ' One more empty row is added below the total.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.Show()
        ' cr1 stays open until now because its RecordCount is read for the total row.
        If IsNothing(cr1) = False Then
            If cr1.State = ObjectStateEnum.adStateOpen Then
                cr1.Close()
                cr1 = Nothing
            End If
        End If
        pmsCloseProcess(u) : 'close progress bar
        If cn.State = ObjectStateEnum.adStateOpen Then
            cn.Close()
        End If
    End Sub

End Class
