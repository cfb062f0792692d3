Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class ReportEssReport2Net
	
    ''' <summary>
    ''' Fills the grid on the passed form with every replacement-in record for the chosen parties
    ''' and date range, then adds a highlighted totals row. A query joins replacein to PARTY on the
    ''' party code. It filters creditdate between p_Dt1 and p_Dt2 and pcode within the list P_TCOM,
    ''' and orders by date and then by the numeric value of creditno. Each record becomes one grid
    ''' row starting at row 1, while five running sums and a record count feed the totals row. cdt1
    ''' and cdt2 only format the caption and the progress text. After filling, the caption is
    ''' written to the user log, the progress display closes and the connection is closed.
    ''' </summary>
    Public Sub ReplInRegister(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TCOM As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        Dim cmd As ADODB.Command
        Dim rsExample As ADODB.Recordset
        Dim I As Integer
        Dim cn As ADODB.Connection
        ' From here on a failing statement is skipped and execution carries on with the next one,
        ' so a failed open or field read leaves cells or totals unchanged instead of stopping the
        ' report.
        On Error Resume Next
        Dim PubDBCn As ADODB.Connection
        Dim ClosePubDBCn As Boolean
        Dim P As Integer
        Dim tDealer As String
        Dim tdlrname As String
        Dim currentdate As String
        Dim Startdate As String
        Dim stdate As Date
        Dim Enddate As Date
        Dim PRNTYPE As String
        Dim Errpos As String
        Dim reccnt As Integer
        Dim scdate As String
        Dim sedate As String
        Dim TPRAMT As Double
        Dim TDEAMT As Double
        Dim TPRTAX As Double
        Dim TRNDOFF As Double
        Dim TGROSS As Double
        Dim TSMNOS As Double
        Dim trow As Integer
        Dim tcol As Integer
        Dim TNOOFDEALBTwSTICKER As String
        Dim Ttotal As String
        Dim Rptname As String
        Dim tmsg As Int32
        Dim LegRowInd As Integer
        Dim RecCt As Long
        Dim RmOperator As String
        Dim UserLogComputerName, UserLogIPAddress As String

        Dim cn1 As ADODB.Connection
        Dim clsErrLog As clsPmsErrorLog
        clsErrLog = New clsPmsErrorLog

        cn1 = New ADODB.Connection

        ' This one connection serves the single query below and is closed at the end of the
        ' method.
        cn1.Open(constring)

        Dim rssettings As ADODB.Recordset
        rssettings = New ADODB.Recordset

        'Replace  In Report All

        Rptname = "select replacein.creditno AS CREDITNO,replacein.creditdate,replacein.AMOUNT AS AMOUNT," & _
                  "replacein.lessdiscount,REPLACEIN.prodtax,REPLACEIN.roundedoff,REPLACEIN.GROSS," & _
                  "REPLACEIN.refno as refno,replacein.remarks as remarks,PARTY.PNAME AS PNAME, PARTY.ADDRESS1 AS ADDRESS1," & _
                  " PARTY.CITY AS CITY from (replacein LEFT JOIN PARTY " & _
                  "ON PARTY.PCODE=REPLACEIN.PCODE) where replacein.creditdate between # " & p_Dt1 & _
                  "# and # " & p_Dt2 & "#  and replacein.pcode in(" & P_TCOM & ") order by creditdate,val(creditno)"


        ' The SQL above pastes p_Dt1 and p_Dt2 between # delimiters and P_TCOM inside IN(), so the
        ' dates must render in a form the provider reads as dates, and P_TCOM must already be a
        ' comma-separated list of pcode values, quoted if the codes are text.
        rsExample = Nothing
        rsExample = New ADODB.Recordset
        ' Cursor type 3 is a static cursor, so RecordCount holds the real row count that the
        ' MoveFirst checks rely on.
        rsExample.Open(Rptname, cn1, 3, -1, -1)

        ' Starts with the fixed header row 0 plus row 1 for the first record, across 12 columns
        ' numbered 0 to 11.
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.set_Cols(12)
        myform.MSHFlexGrid1.Fixedrows = 1

        If (rsExample.RecordCount > 0) Then rsExample.MoveFirst()

        ' letterformat 0 shows the form and the progress message; any other value fills the hidden
        ' form without the progress display.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If


        myform.Text = "Replace In Report All"

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString(), CType(myform.Label3.Font.size, Single), FontStyle.Bold)
        myform.Label3.Text = "Replace In Report All From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        Dim SPARATOR As String

        ' titles is filled from index 1, so the loop writes titles(I1 + 1) into column I1 of
        ' header row 0.
        Dim titles(15) As String

        Dim I1 As Integer

        titles(1) = "RPL NO"
        titles(2) = "RPL DATE"
        titles(3) = "PARTY NAME"
        titles(4) = "ADDRESS"
        titles(5) = "CITY"
        titles(6) = "AMT"
        titles(7) = "DISC"
        titles(8) = "TAX"
        titles(9) = "ROUND OFF"
        titles(10) = "GROSS"
        titles(11) = "REF NO"
        titles(12) = "REMARKS"
        For I1 = 0 To 11
            myform.MSHFlexGrid1.set_TextMatrix(0, I1, titles(I1 + 1))
        Next

        ' Widths follow the same column order as the titles.
        myform.MSHFlexGrid1.set_ColWidth(0, 1000)
        myform.MSHFlexGrid1.set_ColWidth(1, 1100)
        myform.MSHFlexGrid1.set_ColWidth(2, 3000)
        myform.MSHFlexGrid1.set_ColWidth(3, 3000)
        myform.MSHFlexGrid1.set_ColWidth(4, 2000)
        myform.MSHFlexGrid1.set_ColWidth(5, 1700)
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)
        myform.MSHFlexGrid1.set_ColWidth(7, 1500)
        myform.MSHFlexGrid1.set_ColWidth(8, 1600)
        myform.MSHFlexGrid1.set_ColWidth(9, 1800)
        myform.MSHFlexGrid1.set_ColWidth(10, 2000)
        myform.MSHFlexGrid1.set_ColWidth(11, 2500)



        ' Text columns 0 to 4 and 11 share one alignment value and the money columns 5 to 10
        ' another, each applied to both data and header cells.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 1)
        myform.MSHFlexGrid1.set_ColAlignment(4, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 1)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 7)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(7, 7)
        myform.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(8, 7)
        myform.MSHFlexGrid1.set_ColAlignment(9, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(9, 7)
        myform.MSHFlexGrid1.set_ColAlignment(10, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(10, 7)
        myform.MSHFlexGrid1.set_ColAlignment(11, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(11, 1)

        ' trow is the grid row for the next record and tcol counts the records written.
        TPRAMT = 0
        TDEAMT = 0
        TPRTAX = 0
        TRNDOFF = 0
        TGROSS = 0
        TSMNOS = 0
        trow = 1
        tcol = 0

        Errpos = "Replace In Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        If letterformat = 0 Then
            tmsg = pmsSetProcess("Please Wait !!! Preparing Report.....", Errpos)
        End If

        ' RecCt keeps the count, but the loop itself stops on EOF.
        If (rsExample.RecordCount > 0) Then rsExample.MoveFirst()
        RecCt = rsExample.RecordCount
        Do While Not rsExample.EOF
            myform.MSHFlexGrid1.set_TextMatrix(trow, 0, LTrim(RTrim(rsExample.Fields("creditno").Value)))
            myform.MSHFlexGrid1.set_TextMatrix(trow, 1, Format(rsExample.Fields("creditdate").Value, "dd/MM/yy"))
            myform.MSHFlexGrid1.set_TextMatrix(trow, 2, rsExample.Fields("pname").Value)
            myform.MSHFlexGrid1.set_TextMatrix(trow, 3, rsExample.Fields("address1").Value)
            myform.MSHFlexGrid1.set_TextMatrix(trow, 4, rsExample.Fields("city").Value)

            myform.MSHFlexGrid1.set_TextMatrix(trow, 5, Format(rsExample.Fields("amount").Value, "########0.00"))

            ' The total adds the same two-decimal string that is displayed, so totals sum rounded
            ' values: amounts 1.004 and 1.004 show as 1.00 each and total 2.00, not 2.01.
            TPRAMT = TPRAMT + Format(rsExample.Fields("amount").Value, "########0.00")

            myform.MSHFlexGrid1.set_TextMatrix(trow, 6, Format(rsExample.Fields("lessdiscount").Value, "########0.00"))
            TDEAMT = TDEAMT + Format(rsExample.Fields("lessdiscount").Value, "########0.00")
            myform.MSHFlexGrid1.set_TextMatrix(trow, 7, Format(rsExample.Fields("prodtax").Value, "########0.00"))
            TPRTAX = TPRTAX + Format(rsExample.Fields("prodtax").Value, "########0.00")
            myform.MSHFlexGrid1.set_TextMatrix(trow, 8, Format(rsExample.Fields("roundedoff").Value, "########0.00"))
            TRNDOFF = TRNDOFF + Format(rsExample.Fields("roundedoff").Value, "########0.00")
            myform.MSHFlexGrid1.set_TextMatrix(trow, 9, Format(rsExample.Fields("gross").Value, "########0.00"))
            TGROSS = TGROSS + Format(rsExample.Fields("gross").Value, "########0.00")
            myform.MSHFlexGrid1.set_TextMatrix(trow, 10, rsExample.Fields("refno").Value)
            ' remarks passes through ToString, while the other text fields go in as raw field
            ' values.
            myform.MSHFlexGrid1.set_TextMatrix(trow, 11, rsExample.Fields("remarks").Value.ToString)


            ' The grid grows by one row before trow advances, so the row for the next record
            ' always exists when it is written.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            trow = trow + 1
            tcol = tcol + 1
            rsExample.MoveNext()
        Loop

        ' The recordset is closed only if still open and is released either way before the totals
        ' are written.
        If (Not IsNothing(rsExample)) Then
            If rsExample.State = ADODB.ObjectStateEnum.adStateOpen Then
                rsExample.Close()
            End If
            rsExample = Nothing
        End If
        ' After the loop, trow points at the empty row left by the last increment. This adds one
        ' more row and moves trow onto it, leaving one blank row above the totals. For example,
        ' with 3 records the data fills rows 1 to 3, row 4 stays blank and the totals land in row
        ' 5. With no records, row 1 is blank and the totals go in row 2.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        trow = trow + 1
        ' CellBackColor acts on the current cell, so Row and Col are set before each coloring. The
        ' label in the party name column shows tcol, the number of records listed.
        myform.MSHFlexGrid1.Row = trow
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(trow, 2, "Total : " & LTrim(RTrim(Str(tcol))))

        myform.MSHFlexGrid1.Row = trow
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(trow, 5, Format(TPRAMT, "########0.00"))

        myform.MSHFlexGrid1.Row = trow
        myform.MSHFlexGrid1.Col = 6
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(trow, 6, Format(TDEAMT, "########0.00"))

        myform.MSHFlexGrid1.Row = trow
        myform.MSHFlexGrid1.Col = 7
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(trow, 7, Format(TPRTAX, "########0.00"))

        myform.MSHFlexGrid1.Row = trow
        myform.MSHFlexGrid1.Col = 8
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(trow, 8, Format(TRNDOFF, "########0.00"))

        myform.MSHFlexGrid1.Row = trow
        myform.MSHFlexGrid1.Col = 9
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(trow, 9, Format(TGROSS, "########0.00"))

        ' Leaves one empty row below the totals.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        ' The log entry holds the form title and at most the first 200 characters of the caption.
        WriteUserlog(myform.Text, Mid(CStr(myform.Label3.Text), 1, 200), constring, LoginOperator)


        ' tmsg holds what pmsSetProcess returned, or 0 when letterformat was not 0 and no progress
        ' display was opened.
        Call pmsCloseProcess(tmsg)
        ' The form was passed ByVal, so this clears only the local reference and leaves the
        ' caller's form as it is.
        myform = Nothing
        cn1.Close()

        cn1 = Nothing

        GC.Collect()


    End Sub

End Class
